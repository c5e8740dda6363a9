Imports System.IO
Imports System.Text

''' <summary>
''' Tells whether an attachment's content is password protected: a PDF with an encryption
''' dictionary, or an Office file saved encrypted (an OLE compound file holding an
''' EncryptedPackage stream). The stream is read from its start and left there.
''' </summary>
Public Class AttachmentTest

    Public Shared Function isPasswordProtectedPDF(stream As Stream) As Boolean
        Return Contains(ReadAll(stream), Encoding.ASCII.GetBytes("/Encrypt"))
    End Function

    Public Shared Function IsPasswordProtected(stream As Stream) As Boolean
        Dim bytes = ReadAll(stream)
        Dim oleSignature As Byte() = {&HD0, &HCF, &H11, &HE0, &HA1, &HB1, &H1A, &HE1}
        Return bytes.Length >= 8 AndAlso bytes.Take(8).SequenceEqual(oleSignature) AndAlso Contains(bytes, Encoding.Unicode.GetBytes("EncryptedPackage"))
    End Function

    Private Shared Function ReadAll(stream As Stream) As Byte()
        stream.Position = 0
        Using copy As New MemoryStream()
            stream.CopyTo(copy)
            stream.Position = 0
            Return copy.ToArray()
        End Using
    End Function

    Private Shared Function Contains(bytes As Byte(), pattern As Byte()) As Boolean
        For i = 0 To bytes.Length - pattern.Length
            Dim j = 0
            While j < pattern.Length AndAlso bytes(i + j) = pattern(j)
                j += 1
            End While
            If j = pattern.Length Then Return True
        Next
        Return False
    End Function

End Class
