Imports System.Security.Cryptography

''' <summary>Encrypts and decrypts parameter files with AES, the key derived from a password.</summary>
Public Module Crypter
    Private ReadOnly Salt As Byte() = Encoding.ASCII.GetBytes("GenIO parameters")

    Private Function CreateAes(password As String) As Aes
        Dim aes = Security.Cryptography.Aes.Create()
        Using derived As New Rfc2898DeriveBytes(password, Salt, 10000)
            aes.Key = derived.GetBytes(32)
            aes.IV = derived.GetBytes(16)
        End Using
        Return aes
    End Function

    Public Sub EncryptFile(inputFile As String, outputFile As String, password As String)
        Using aes = CreateAes(password), output = File.Create(outputFile), crypto As New CryptoStream(output, aes.CreateEncryptor(), CryptoStreamMode.Write)
            Dim plain = File.ReadAllBytes(inputFile)
            crypto.Write(plain, 0, plain.Length)
        End Using
    End Sub

    ''' <summary>Throws CryptographicException when the password is not the one the file was encrypted with.</summary>
    Public Sub DecryptFile(inputFile As String, outputFile As String, password As String)
        Dim plain As New MemoryStream()
        Using aes = CreateAes(password), input = File.OpenRead(inputFile), crypto As New CryptoStream(input, aes.CreateDecryptor(), CryptoStreamMode.Read)
            crypto.CopyTo(plain)
        End Using
        File.WriteAllBytes(outputFile, plain.ToArray())
    End Sub
End Module
