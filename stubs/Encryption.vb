' Stand-in for the maker's Encryption module, which can't be had here. Encryption uses AES-GCM with
' a key derived from the password by PBKDF2; Compression uses GZip.
Imports System.IO
Imports System.IO.Compression
Imports System.Security.Cryptography
Imports SelviRex.Modules.Logging

Namespace Encryption

    ''' <summary>
    ''' Encrypts with a password. The output holds salt, nonce, tag and cipher text in this order.
    ''' </summary>
    Public Class Encryption
        Private Const SALT_SIZE As Integer = 16
        Private Const NONCE_SIZE As Integer = 12
        Private Const TAG_SIZE As Integer = 16
        Private Const KEY_ITERATIONS As Integer = 100000

        Private ReadOnly _Password As String

        Public Sub New(LogConfig As LogConfig, Password As String)
            _Password = Password
        End Sub

        Public Function Encrypt(Data As Byte()) As Byte()
            Dim Salt = RandomNumberGenerator.GetBytes(SALT_SIZE)
            Dim Nonce = RandomNumberGenerator.GetBytes(NONCE_SIZE)
            Dim Tag(TAG_SIZE - 1) As Byte
            Dim Cipher(Data.Length - 1) As Byte
            Using Aes As New AesGcm(DeriveKey(Salt), TAG_SIZE)
                Aes.Encrypt(Nonce, Data, Cipher, Tag)
            End Using
            Return Salt.Concat(Nonce).Concat(Tag).Concat(Cipher).ToArray
        End Function

        ''' <summary>
        ''' Throws a CryptographicException when the password or the data is wrong
        ''' </summary>
        Public Function Decrypt(Data As Byte()) As Byte()
            Dim Salt = Data.Take(SALT_SIZE).ToArray
            Dim Nonce = Data.Skip(SALT_SIZE).Take(NONCE_SIZE).ToArray
            Dim Tag = Data.Skip(SALT_SIZE + NONCE_SIZE).Take(TAG_SIZE).ToArray
            Dim Cipher = Data.Skip(SALT_SIZE + NONCE_SIZE + TAG_SIZE).ToArray
            Dim Plain(Cipher.Length - 1) As Byte
            Using Aes As New AesGcm(DeriveKey(Salt), TAG_SIZE)
                Aes.Decrypt(Nonce, Cipher, Tag, Plain)
            End Using
            Return Plain
        End Function

        Private Function DeriveKey(Salt As Byte()) As Byte()
            Return Rfc2898DeriveBytes.Pbkdf2(_Password, Salt, KEY_ITERATIONS, HashAlgorithmName.SHA256, 32)
        End Function
    End Class

    ''' <summary>
    ''' Compresses with GZip
    ''' </summary>
    Public Class Compression
        Public Sub New(LogConfig As LogConfig)
        End Sub

        Public Function Compress(Data As Byte()) As Byte()
            Using Output As New MemoryStream
                Using Zip As New GZipStream(Output, CompressionLevel.Optimal)
                    Zip.Write(Data, 0, Data.Length)
                End Using
                Return Output.ToArray
            End Using
        End Function

        Public Function Decompress(Data As Byte()) As Byte()
            Using Zip As New GZipStream(New MemoryStream(Data), CompressionMode.Decompress), Output As New MemoryStream
                Zip.CopyTo(Output)
                Return Output.ToArray
            End Using
        End Function
    End Class

End Namespace
