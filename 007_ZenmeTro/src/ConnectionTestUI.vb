''' <summary>
''' The support form's connection test: runs NetworkUtilities.ConnectionTestAsync on the thread pool
''' when shown (its tests block on calls that need this window's thread), with its progress on a
''' bar, and shows the summary it returns.
''' </summary>
Public Class ConnectionTestUI
    Inherits System.Windows.Forms.Form

    Public sendLogs As Boolean

    Private ReadOnly progressBar As New System.Windows.Forms.ProgressBar With {.Dock = System.Windows.Forms.DockStyle.Top}
    Private ReadOnly summaryBox As New System.Windows.Forms.TextBox With {.Dock = System.Windows.Forms.DockStyle.Fill, .Multiline = True, .ReadOnly = True, .ScrollBars = System.Windows.Forms.ScrollBars.Vertical}
    Private WithEvents closeButton As New System.Windows.Forms.Button With {.Dock = System.Windows.Forms.DockStyle.Bottom, .Text = "Close"}

    Public Sub New()
        Text = "Zenbetra Connection Test"
        ClientSize = New Size(480, 360)
        Controls.Add(summaryBox)
        Controls.Add(progressBar)
        Controls.Add(closeButton)
    End Sub

    Private Async Sub ConnectionTestUI_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Dim progress As New Progress(Of Integer())(Sub(p) progressBar.Value = Math.Min(p(0), 100))
        summaryBox.Text = Await Task.Run(Function() NetworkUtilities.ConnectionTestAsync(progress, sendLogs))
    End Sub

    Private Sub closeButton_Click(sender As Object, e As EventArgs) Handles closeButton.Click
        Close()
    End Sub
End Class
