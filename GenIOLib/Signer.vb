Imports System.Security.Cryptography

''' <summary>
''' The board micros and their firmware files: a signed file ends in 32 bytes of SHA-256 over
''' the app type byte, the micro byte and the rest of the file.
''' </summary>
Public Module Signer
    Public Enum ARQUITECTURES As Byte
        MICRO_UNKNOWN = 0
        STM32F4 = 1
        STM32H7 = 2
    End Enum

    Public Enum APP_TYPES As Byte
        APP = 0
        BOOTLOADER = 1
    End Enum

    Public Enum ERRORES
        SIN_ERROR
        FIRMA_INCORRECTA
    End Enum

    Private Const SignatureLength As Integer = 32

    ''' <summary>".bin" for a micro whose files are not signed, ".sbin" for a signed one.</summary>
    Public Function TargetExtension(micro As ARQUITECTURES) As String
        Return If(micro = ARQUITECTURES.STM32H7, ".sbin", ".bin")
    End Function

    Public Function ValidateSignature(appType As APP_TYPES, micro As ARQUITECTURES, fileName As String) As ERRORES
        Dim bytes = File.ReadAllBytes(fileName)
        If bytes.Length < SignatureLength Then Return ERRORES.FIRMA_INCORRECTA
        Dim signed As New List(Of Byte) From {appType, micro}
        signed.AddRange(bytes.Take(bytes.Length - SignatureLength))
        Using sha = SHA256.Create()
            Dim hash = sha.ComputeHash(signed.ToArray())
            Return If(hash.SequenceEqual(bytes.Skip(bytes.Length - SignatureLength)), ERRORES.SIN_ERROR, ERRORES.FIRMA_INCORRECTA)
        End Using
    End Function
End Module
