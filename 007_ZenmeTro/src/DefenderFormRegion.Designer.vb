<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DefenderFormRegion
    Inherits AddinExpress.OL.ADXOlForm

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        ElementHost = New System.Windows.Forms.Integration.ElementHost()
        Me.Matrioshka = New ZenmeTro.Matrioshka()
        Me.SuspendLayout()
        '
        'ElementHost
        '
        ElementHost.Dock = System.Windows.Forms.DockStyle.Fill
        ElementHost.Location = New System.Drawing.Point(0, 0)
        ElementHost.Name = "ElementHost"
        ElementHost.Size = New System.Drawing.Size(860, 440)
        ElementHost.TabIndex = 0
        ElementHost.Text = "ElementHost"
        ElementHost.Child = Me.Matrioshka
        '
        'DefenderFormRegion
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(13.0!, 26.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(860, 440)
        Me.Controls.Add(ElementHost)
        Me.Icon = My.Resources.Resources.transparent
        Me.Location = New System.Drawing.Point(0, 0)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "DefenderFormRegion"
        Me.Text = "Zenbetra"
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents ElementHost As System.Windows.Forms.Integration.ElementHost

    Friend Matrioshka As Matrioshka
End Class
