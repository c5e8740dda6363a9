Imports Zenbetra.Outlook.WPF
Imports Zenbetra.Outlook.WPF.ViewModels

''' <summary>
''' The support form (Zenbetra.Outlook.WPF's SupportFormUI) the tray menu opens. Kept apart from
''' Module1 so that only code that touches the form loads the WPF assemblies.
''' </summary>
Public Module SupportFormLink

    Public SupportForm As SupportFormUI

    Public ReadOnly Property SupportFormVisible As Boolean
        Get
            Return SupportForm IsNot Nothing AndAlso SupportForm.IsVisible
        End Get
    End Property

    ''' <summary>
    ''' Opens the form and fills its diagnostics in the background.
    ''' </summary>
    Public Sub ShowSupportForm()
        Dim vm As New SupportFormVM With {.DoReportCallback = New SubmitSupportReport(), .ConnectionCallback = New ConnectionTest()}
        SupportForm = New SupportFormUI With {.CurrentSupportFormVM = vm}
        Dim extractor As New System.Threading.Thread(AddressOf SupportFormInfoExtractor.Run) With {.IsBackground = True}
        extractor.Start(vm)
        SupportForm.Show()
    End Sub

End Module
