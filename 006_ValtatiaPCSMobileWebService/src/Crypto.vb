Imports System
Imports System.Collections.Generic
Imports System.IO
Imports System.Security
Imports System.Linq
Imports System.Security.Cryptography

Public MustInherit Class Crypto
    ''' <summary>
    ''' MustInherit with a private constructor blocks both instances and subclasses, so only the
    ''' shared functions are used.
    ''' </summary>
    Private Sub New()
    End Sub

    ' !!!IMPORTANT!!!
    ' Change these values to your own unique values.
    Private Shared ms_abytKey() As Byte = New Byte() {&H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0}
    ''' <summary>
    ''' Encrypt and Decrypt share this IV and the key above, so a round trip works only while both
    ''' arrays stay unchanged.
    ''' </summary>
    Private Shared ms_abytIV() As Byte = New Byte() {&H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0}

    ''' <summary>
    ''' Aes.Create defaults to CBC with PKCS7 padding, so the output is the input rounded up to a
    ''' full 16-byte block, with a whole extra block when already aligned: 20 bytes give 32, and 16
    ''' give 32.
    ''' </summary>
    Public Shared Function Encrypt(abytPlainText() As Byte) As Byte()
        Dim abytEncrypted() As Byte

        Using msEncrypted As MemoryStream = New MemoryStream()

            Using alg As Aes = Aes.Create()
                Using csEncrypted As CryptoStream = New CryptoStream(msEncrypted, alg.CreateEncryptor(ms_abytKey, ms_abytIV), CryptoStreamMode.Write)

                    Using msPlainText As MemoryStream = New System.IO.MemoryStream(abytPlainText)
                        msPlainText.CopyTo(csEncrypted)
                    End Using
                End Using
            End Using
            ' Read only after the CryptoStream is disposed, which flushes the final padded block
            ' and closes msEncrypted; ToArray still works on a closed MemoryStream.
            abytEncrypted = msEncrypted.ToArray()
        End Using

        Return abytEncrypted
    End Function

    ''' <summary>
    ''' Padding is stripped when the CryptoStream is disposed, and input whose padding does not
    ''' check out throws CryptographicException at that point.
    ''' </summary>
    Public Shared Function Decrypt(abytCipherText() As Byte) As Byte()
        Dim abytDecrypted() As Byte

        Using msDecrypted As New MemoryStream()
            Using alg As Aes = Aes.Create()
                Using csDecrypted As New CryptoStream(msDecrypted, alg.CreateDecryptor(ms_abytKey, ms_abytIV), CryptoStreamMode.Write)

                    Using msWriter As MemoryStream = New MemoryStream(abytCipherText)
                        msWriter.CopyTo(csDecrypted)
                    End Using
                End Using
            End Using
            abytDecrypted = msDecrypted.ToArray()
        End Using

        Return abytDecrypted
    End Function
End Class
