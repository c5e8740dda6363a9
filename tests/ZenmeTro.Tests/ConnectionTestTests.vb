Imports System.Threading
Imports System.Windows.Forms

''' <summary>
''' The support form's connection test as Outlook shows it: its window on an STA thread with a
''' message loop, against the stand-in service with its default settings (a Sashimi extractor).
''' </summary>
Public Class ConnectionTestTests

    <Fact>
    Public Sub TheConnectionTestWindowShowsItsSummaryWithoutHangingOutlook()
        StandIn.UseStandIn()
        ' The settings the add-in fetches at its start: the stand-in's Sashimi extractor and host.
        Module1.updateProcess()
        Dim summary As String = Nothing
        Dim outlook As New Thread(Sub()
                                      Dim window As New ConnectionTestUI()
                                      Dim box = window.Controls.OfType(Of TextBox)().Single()
                                      AddHandler box.TextChanged, Sub()
                                                                      summary = box.Text
                                                                      window.Close()
                                                                  End Sub
                                      Application.Run(window)
                                  End Sub) With {.IsBackground = True}
        outlook.SetApartmentState(ApartmentState.STA)
        outlook.Start()

        Assert.True(outlook.Join(60000), "Outlook's thread hangs in the connection test")
        Assert.Contains("Test 9 - Proxy Settings (10000, 2): PASS", summary)
        Assert.DoesNotContain("FAIL", summary)
    End Sub

End Class
