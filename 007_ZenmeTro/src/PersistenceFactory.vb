' Singleton factory that picks the persistence helper. A nonzero DB setting always selects
' database persistence; otherwise the item's runtime type selects the Outlook object model or the
' Redemption implementation.
Imports Microsoft.Office.Interop

Public Class PersistenceFactory
    Implements IPersistenceFactory

    Private Shared _Instance As New PersistenceFactory
    Private Sub New()
    End Sub

    Public Shared ReadOnly Property Instance As PersistenceFactory
        Get
            Return _Instance
        End Get
    End Property

    Public Function GetPersistenceHelper(mailItem As Object) As IPersistence Implements IPersistenceFactory.GetPersistenceHelper
        If Settings.DBSetting <> 0 Then
            Return New DBPersistence
        ElseIf TypeOf mailItem Is Outlook.MailItem Then
            Return New COMPersistence
        ElseIf TypeOf mailItem Is Redemption.RDOMail Then
            Return New RDOPersistence
        Else
            ' With a zero DB setting, any other object type yields Nothing instead of a helper.
            Return Nothing
        End If
    End Function
End Class
