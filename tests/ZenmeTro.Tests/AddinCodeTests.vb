Imports System.Drawing
Imports System.Resources
Imports System.Text
Imports System.Text.RegularExpressions
Imports NLog
Imports NLog.Targets
Imports Zenbetra.API.Model.Core.V1.SyncedUserCheckin
Imports Zenbetra.Common.Logging
Imports Zenbetra.Outlook.Filters.Signature

Public Class AddinCodeTests

    <Fact>
    Public Sub LogEntriesReachTheLocalLoggerInTheSharedShape()
        ' The layout writes each entry as "level|message", so every assertion below checks both
        ' the level and the exact text.
        Dim target As New MemoryTarget() With {.Layout = "${level}|${message}"}
        ' Logging is configured at Trace so that entries written at Debug, such as the DB entry,
        ' are also captured; target.Logs keeps them in the order they were written.
        NLog.Config.SimpleConfigurator.ConfigureForTargetLogging(target, LogLevel.Trace)

        ' Traced through the expected text: the tracking id "track-1" comes first in brackets, the
        ' value "42" follows ", value: ", and "|12ms" ends as ", 12ms".
        Module1.createLogEntry(LogEntryType.Error, "upload failed", "42", Nothing, "|12ms", "track-1")
        ' Only the prefix is checked because text from the passed exception follows the message.
        Module1.createLogEntry(LogEntryType.Warning, "constraint", e:=New InvalidOperationException("x"))
        ' Every kind of entry is written at the level it names.
        Module1.createLogEntry(LogEntryType.ErrorNotify, "notified")
        Module1.createLogEntry(LogEntryType.Information, "told")
        Module1.createLogEntry(LogEntryType.DB, "stored")

        Assert.Equal("Error|[track-1] upload failed, value: 42, 12ms", target.Logs(0))
        Assert.StartsWith("Warn|constraint", target.Logs(1))
        ' Skip(2) drops the first two entries, so this asserts the level mapping: ErrorNotify maps
        ' to Error, Information to Info and DB to Debug.
        Assert.Equal({"Error|notified", "Info|told", "Debug|stored"}, target.Logs.Skip(2))
    End Sub

    <Fact>
    Public Sub TheResourcesTheCodeReadsAreShipped()
        ' GetObject gives Nothing for a name that is not in the resources, so Assert.IsType also
        ' fails when the resource is missing.
        Dim resources As New ResourceManager("ZenmeTro.Resources", GetType(Module1).Assembly)
        Assert.IsType(Of Bitmap)(resources.GetObject("zenbetra"))
        Assert.IsType(Of Bitmap)(resources.GetObject("sync_now"))
        Assert.IsType(Of System.Drawing.Icon)(resources.GetObject("transparent"))

        Dim ribbon As New ResourceManager("ZenmeTro.AddinModule", GetType(Module1).Assembly)
        Dim images As New System.Windows.Forms.ImageList()
        ' The ribbon's image list is rebuilt from the streamer stored in the AddinModule
        ' resources, and it must hold exactly 11 images.
        images.ImageStream = CType(ribbon.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Assert.Equal(11, images.Images.Count)
    End Sub

    <Theory>
    <InlineData("someone@example.com", True)>
    <InlineData("some one@example.com", False)>
    <InlineData("someone@localhost", False)>
    <InlineData("", False)>
    Public Sub EmailAddressesAreRecognised(address As String, expected As Boolean)
        ' The false cases are a space in the local part, a host with no dot, and the empty string.
        Assert.Equal(expected, Module1.isEmailAddress(address))
    End Sub

    <Fact>
    Public Sub FolderNamesLoseTheCharactersAFolderCantHold()
        ' Both "/" and the NUL character are replaced by "_", so the output keeps the length of
        ' the input.
        Assert.Equal("a_b_c", Module1.FixIllegalFolderName("a/b" & ChrW(0) & "c"))
    End Sub

    <Fact>
    Public Sub TheSignatureGoesAboveTheQuotedMailOnlyWhenItsPositionIsTop()
        ' Matches the start of a quoted header block: a "From: " line at the start or after a line
        ' feed, followed by a line that begins with a capitalised field name and ": ".
        Dim quoted As New Regex("(" & vbLf & "|^)From: .+" & vbLf & "([A-Z][a-z]+: )")
        Dim body = "Hi" & vbLf & "From: a@b.c" & vbLf & "Sent: today"
        Dim content As New Dictionary(Of String, String) From {{"text", "--sig--"}, {"html", "<p>sig</p>"}}

        ' For "top", the signature text is inserted where the match begins, with no separator, so
        ' "Hi" is followed directly by "--sig--" and then the quoted header. For "bottom", the
        ' signature is appended after a CRLF.
        Assert.Equal("Hi--sig--" & vbLf & "From: a@b.c" & vbLf & "Sent: today", New PlainTextEmailSigner(New Signature(content, "top", False)).SignEmail(body, quoted))
        Assert.Equal(body & vbCrLf & "--sig--", New PlainTextEmailSigner(New Signature(content, "bottom", False)).SignEmail(body, quoted))
        ' The HTML signer puts the "html" content just before "</body>". With no content at all,
        ' the body comes back unchanged.
        Assert.Equal("<body>x<p>sig</p></body>", New HTMLEmailSigner(New Signature(content, "bottom", False)).SignEmail("<body>x</body>", quoted))
        Assert.Equal("x", New HTMLEmailSigner(New Signature(New Dictionary(Of String, String), "top", False)).SignEmail("x", quoted))
    End Sub

    <Fact>
    Public Sub PasswordProtectionIsSeenInPdfsAndEncryptedOfficeFiles()
        Dim pdf = Encoding.ASCII.GetBytes("%PDF-1.7" & vbLf & "trailer << /Encrypt 5 0 R >>")
        ' The two byte arrays share the same eight-byte header and differ only in the UTF-16
        ' stream name that follows it.
        Dim ole = New Byte() {&HD0, &HCF, &H11, &HE0, &HA1, &HB1, &H1A, &HE1}.Concat(Encoding.Unicode.GetBytes("EncryptedPackage")).ToArray()
        Dim plain = New Byte() {&HD0, &HCF, &H11, &HE0, &HA1, &HB1, &H1A, &HE1}.Concat(Encoding.Unicode.GetBytes("WordDocument")).ToArray()

        ' For PDFs, a trailer that names /Encrypt counts as protected; a trailer with only /Root
        ' does not.
        Assert.True(AttachmentTest.isPasswordProtectedPDF(New MemoryStream(pdf)))
        Assert.False(AttachmentTest.isPasswordProtectedPDF(New MemoryStream(Encoding.ASCII.GetBytes("%PDF-1.7 trailer << /Root 1 0 R >>"))))
        Assert.True(AttachmentTest.IsPasswordProtected(New MemoryStream(ole)))
        Assert.False(AttachmentTest.IsPasswordProtected(New MemoryStream(plain)))
        ' The stream name alone, without the eight-byte header, is not treated as protected.
        Assert.False(AttachmentTest.IsPasswordProtected(New MemoryStream(Encoding.Unicode.GetBytes("EncryptedPackage"))))
    End Sub

End Class
