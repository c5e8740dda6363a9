Public Class Icon

    Public Const Impersonate = "zenbetraImpersonate"

    ''' <summary>
    ''' The private constructor keeps Icon from being instantiated; it only holds constants.
    ''' </summary>
    Private Sub New()
    End Sub

End Class
