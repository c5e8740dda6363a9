''' <summary>
''' Lists the addresses the service names with a tick box each. Mode 1 asks the user to confirm
''' the recipients (all must be ticked); mode 0 lets the user pick the addresses to add. OK sets
''' userResponse ("yes" or "add") and, in mode 0, yes_and_add_response to the ticked addresses;
''' closing the box leaves userResponse empty.
''' </summary>
Public Class AddressSelect
    Inherits System.Windows.Forms.Form

    Public userResponse As String = String.Empty
    Public yes_and_add_response As New List(Of String)

    Private ReadOnly _mode As Integer
    Private ReadOnly addressList As New System.Windows.Forms.CheckedListBox With {.Dock = System.Windows.Forms.DockStyle.Fill, .CheckOnClick = True}
    Private WithEvents okButton As New System.Windows.Forms.Button With {.Dock = System.Windows.Forms.DockStyle.Bottom, .Text = "OK"}

    Public Sub New(addresses As List(Of String), logId As String, product As String, userName As String, mode As Integer)
        _mode = mode
        Text = If(mode = 1, "Zenbetra - Confirm the recipients", "Zenbetra - Choose the addresses to add")
        ClientSize = New Size(400, 300)
        addressList.Items.AddRange(addresses.Cast(Of Object).ToArray())
        Controls.Add(addressList)
        Controls.Add(okButton)
    End Sub

    Private Sub okButton_Click(sender As Object, e As EventArgs) Handles okButton.Click
        If _mode = 1 Then
            If addressList.CheckedItems.Count < addressList.Items.Count Then Return
            userResponse = "yes"
        Else
            yes_and_add_response = addressList.CheckedItems.Cast(Of String).ToList()
            userResponse = "add"
        End If
        Close()
    End Sub
End Class
