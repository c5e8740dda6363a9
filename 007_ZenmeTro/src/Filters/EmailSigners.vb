Imports System.Text.RegularExpressions
Imports Zenbetra.API.Model.Core.V1.SyncedUserCheckin

Namespace Global.Zenbetra.Outlook.Filters.Signature

    ''' <summary>
    ''' Puts the settings' signature into a body: before the quoted earlier message that the regex
    ''' finds when Position is "top", else at the end of the body.
    ''' </summary>
    Public MustInherit Class EmailSigner
        Private ReadOnly _signature As Zenbetra.API.Model.Core.V1.SyncedUserCheckin.Signature
        Private ReadOnly _contentKey As String

        ''' <summary>
        ''' contentKey picks which entry of the signature's Content dictionary this signer uses:
        ''' "text" for the plain signer, "html" for the HTML one.
        ''' </summary>
        Protected Sub New(signature As Zenbetra.API.Model.Core.V1.SyncedUserCheckin.Signature, contentKey As String)
            _signature = signature
            _contentKey = contentKey
        End Sub

        Protected MustOverride Function AtEnd(body As String, text As String) As String

        Public Function SignEmail(body As String, quoteRegex As Regex) As String
            Dim text As String = Nothing
            ' The body comes back unchanged when there is no signature, no content, or no entry
            ' for this signer's key. For example, an HTML signer whose Content holds only "text"
            ' adds nothing.
            If _signature Is Nothing OrElse _signature.Content Is Nothing OrElse Not _signature.Content.TryGetValue(_contentKey, text) Then Return body
            Dim quote = quoteRegex.Match(body)
            ' Top placement needs Position "top" (in any letter case) and a regex match. The text
            ' goes straight in at the match's start, with no separator. "top" with no match falls
            ' through to the end placement.
            If String.Equals(_signature.Position, "top", StringComparison.OrdinalIgnoreCase) AndAlso quote.Success Then
                Return body.Insert(quote.Index, text)
            End If
            Return AtEnd(body, text)
        End Function
    End Class

    Public Class PlainTextEmailSigner
        Inherits EmailSigner

        Public Sub New(signature As Zenbetra.API.Model.Core.V1.SyncedUserCheckin.Signature)
            MyBase.New(signature, "text")
        End Sub

        Protected Overrides Function AtEnd(body As String, text As String) As String
            Return body & vbCrLf & text
        End Function
    End Class

    Public Class HTMLEmailSigner
        Inherits EmailSigner

        Public Sub New(signature As Zenbetra.API.Model.Core.V1.SyncedUserCheckin.Signature)
            MyBase.New(signature, "html")
        End Sub

        Protected Overrides Function AtEnd(body As String, text As String) As String
            ' Uses the last "</body>", found in any case, so "<p>Hi</p></body></html>" becomes
            ' "<p>Hi</p>SIG</body></html>". A body without the tag gets the signature appended.
            Dim close = body.LastIndexOf("</body>", StringComparison.OrdinalIgnoreCase)
            Return If(close >= 0, body.Insert(close, text), body & text)
        End Function
    End Class

End Namespace
