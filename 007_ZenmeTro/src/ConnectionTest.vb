Public Class ConnectionTest
    Implements Zenbetra.Outlook.WPF.Models.IConnectionTest

    Public Sub RunConnectionTest() Implements Zenbetra.Outlook.WPF.Models.IConnectionTest.RunConnectionTest
        ' Opens the connection test window with sendLogs set to False.
        Dim connectionTestWin = New ConnectionTestUI()
        connectionTestWin.sendLogs = False
        ' Blocks the caller until the test window is closed.
        connectionTestWin.ShowDialog()
    End Sub
End Class
