Imports System.Security.Cryptography
Imports System.Text
Imports Redemption
Imports Zenbetra.Common.Logging

Module Hash
    Public Class HashManager

        ''' <summary>
        ''' Hashes the UTF-8 text followed by the salt, then returns Base64 of the digest followed
        ''' by that same salt, so VerifyHash can recover the salt from the tail. For example, MD5
        ''' with a 6-byte salt gives 16+6=22 bytes, which is 32 Base64 characters.
        ''' </summary>
        Public Shared Function ComputeHash(ByVal plainText As String, ByVal hashAlgorithm As String, ByVal saltBytes As Byte()) As String

            If saltBytes Is Nothing Then

                Dim minSaltSize As Integer = 4

                Dim maxSaltSize As Integer = 8

                ' Random.Next excludes its upper bound, so a generated salt is 4 to 7 bytes long.
                Dim saltSize As Integer = (New Random()).[Next](minSaltSize, maxSaltSize)

                saltBytes = New Byte(saltSize - 1) {}

                Dim rng As New RNGCryptoServiceProvider()

                ' A salt generated here never contains zero bytes. A caller-supplied salt is used
                ' as given, and an empty one means the text is hashed alone.
                rng.GetNonZeroBytes(saltBytes)

                rng.Dispose()

            End If

            Dim plainTextBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(plainText)

            Dim plainTextWithSaltBytes As Byte() = New Byte(plainTextBytes.Length + saltBytes.Length - 1) {}

            Dim i As Integer

            For i = 0 To plainTextBytes.Length - 1

                plainTextWithSaltBytes(i) = plainTextBytes(i)

            Next

            For i = 0 To saltBytes.Length - 1

                plainTextWithSaltBytes(plainTextBytes.Length + i) = saltBytes(i)

            Next

            ' A null or unrecognised name falls through to MD5 below. VerifyHash maps the same
            ' names to digest sizes, so the two selects must stay in step.
            If hashAlgorithm Is Nothing Then

                hashAlgorithm = String.Empty

            End If

            Dim hash As HashAlgorithm

            Select Case hashAlgorithm.ToUpper()

                Case "SHA1"

                    hash = New SHA1Managed()

                Case "SHA256"

                    hash = New SHA256Managed()

                Case "SHA384"

                    hash = New SHA384Managed()

                Case "SHA512"

                    hash = New SHA512Managed()

                Case Else

                    hash = New MD5CryptoServiceProvider()

            End Select

            Dim hashBytes As Byte()

            Try

                hashBytes = hash.ComputeHash(plainTextWithSaltBytes)

            Finally

                ' Clear runs even if hashing throws, releasing the algorithm object.
                hash.Clear()

            End Try

            Dim hashWithSaltBytes As Byte() = New Byte(hashBytes.Length + saltBytes.Length - 1) {}

            For i = 0 To hashBytes.Length - 1

                hashWithSaltBytes(i) = hashBytes(i)

            Next

            For i = 0 To saltBytes.Length - 1

                hashWithSaltBytes(hashBytes.Length + i) = saltBytes(i)

            Next

            Return Convert.ToBase64String(hashWithSaltBytes)

        End Function

        Public Shared Function VerifyHash(ByVal plainText As String, ByVal hashAlgorithm As String, ByVal hashValue As String) As Boolean

            Dim hashWithSaltBytes As Byte()

            Try

                ' A value that is not valid Base64 is logged and counts as a mismatch instead of
                ' raising an exception.
                hashWithSaltBytes = Convert.FromBase64String(hashValue)

            Catch ex As Exception

                createLogEntry(LogEntryType.Error, "VerifyHash", String.Empty, ex, "", "")

                Return False

            End Try

            Dim hashSizeInBits As Integer

            If hashAlgorithm Is Nothing Then

                hashAlgorithm = String.Empty

            End If

            Select Case hashAlgorithm.ToUpper()

                Case "SHA1"

                    hashSizeInBits = 160

                Case "SHA256"

                    hashSizeInBits = 256

                Case "SHA384"

                    hashSizeInBits = 384

                Case "SHA512"

                    hashSizeInBits = 512

                Case Else

                    hashSizeInBits = 128

            End Select

            ' Every size is a multiple of 8, so the division is exact; MD5 gives 16 bytes.
            Dim hashSizeInBytes As Integer = CInt(hashSizeInBits / 8)

            ' Shorter input cannot hold a digest. Input of exactly the digest length leaves an
            ' empty salt, which ComputeHash hashes without adding a random one.
            If hashWithSaltBytes.Length < hashSizeInBytes Then

                Return False

            End If

            Dim saltBytes As Byte() = New Byte(hashWithSaltBytes.Length - hashSizeInBytes - 1) {}

            For i As Integer = 0 To saltBytes.Length - 1

                saltBytes(i) = hashWithSaltBytes(hashSizeInBytes + i)

            Next

            ' Rehashing with the recovered salt reproduces the same digest-plus-salt layout, so a
            ' plain comparison of the Base64 strings decides the match.
            Dim expectedHashString As String = ComputeHash(plainText, hashAlgorithm, saltBytes)

            Return hashValue = expectedHashString

        End Function

        ''' <summary>
        ''' Reads the X-ZenmeTroUpload named property through Redemption and checks it as an MD5
        ''' hash of CR_Domain. A missing or blank value gives False.
        ''' </summary>
        Public Shared Function VerifyHashForMessage(ByVal msg As RDOMail) As Boolean
            Dim result As Boolean = False

            Dim propArray As Array = msg.GetProps(New Object() {"http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-ZenmeTroUpload"})

            If (propArray IsNot Nothing) AndAlso (propArray.Length > 0) Then
                'this is an X-Header upload email
                Dim hashText As String = CStr(propArray.GetValue(0))

                If Not String.IsNullOrWhiteSpace(hashText) Then
                    result = Hash.HashManager.VerifyHash(CR_Domain, "MD5", hashText)
                End If
            End If

            Return result
        End Function
    End Class
End Module
