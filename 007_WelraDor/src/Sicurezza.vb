Imports System.Text
Imports System.Security.Cryptography
Imports Microsoft.VisualBasic

''' <summary>
''' Holds the shared current user and a fixed key and IV for AES-128 string encryption. Overloads
''' take a caller-supplied key and IV instead.
''' </summary>
Module Sicurezza
    Public utente As New Utente
    '16 caratteri
    Private chiave As String = "KEY_PLACEHOLDER_"
    ''' <summary>
    ''' Key and IV must each stay exactly 16 ASCII characters, because they are converted to bytes
    ''' and assigned as 128-bit values.
    ''' </summary>
    Private iv As String = "IV_PLACEHOLDER__"


    ''' <summary>
    ''' Encrypts UTF-8 text and returns Base64. Because the IV is fixed, equal inputs always give
    ''' equal outputs. A 5-byte input pads to one 16-byte block, which gives 24 Base64 characters.
    ''' </summary>
    Public Function Encode(ByVal S As String) As String
        Dim AES As New RijndaelManaged
        AES.KeySize = 128
        AES.BlockSize = 128
        AES.Key = UTF8Encoding.ASCII.GetBytes(Sicurezza.chiave)
        AES.IV = UTF8Encoding.ASCII.GetBytes(Sicurezza.iv)
        Dim Buffer() As Byte = UTF8Encoding.UTF8.GetBytes(S)
        Dim Encoded As String = _
            Convert.ToBase64String(AES.CreateEncryptor.TransformFinalBlock(Buffer, 0, Buffer.Length))
        Return Encoded
    End Function

    ''' <summary>
    ''' Reverses Encode. S is untyped, so whatever value is passed is converted when it reaches
    ''' FromBase64String.
    ''' </summary>
    Public Function Decode(ByVal S) As String
        Dim AES As New RijndaelManaged
        AES.KeySize = 128
        AES.BlockSize = 128
        AES.Key = UTF8Encoding.ASCII.GetBytes(Sicurezza.chiave)
        AES.IV = UTF8Encoding.ASCII.GetBytes(Sicurezza.iv)
        Try
            Dim Buffer() As Byte = Convert.FromBase64String(S)
            Dim Decoded() As Byte = _
                AES.CreateDecryptor.TransformFinalBlock(Buffer, 0, Buffer.Length)
            Return UTF8Encoding.UTF8.GetString(Decoded)
        Catch ex As Exception
            ' On bad Base64, a wrong key or bad padding, the input comes back unchanged, so
            ' callers cannot tell a failure from text that was never encrypted.
            Return S
        End Try
    End Function

    'Le seguenti funzioni permettono di criptare utilizzando una chiave e una iv differenti
    Public Function Encode(ByVal S As String, ByVal Chiave As String, ByVal iv As String) As String
        ' Forces the key to exactly 16 characters: longer keys are cut, shorter ones padded with
        ' "A". For example, "abc" becomes "abc" followed by 13 "A"s. The IV gets the same
        ' treatment.
        If Chiave.Length > 16 Then
            Chiave = Left(Chiave, 16)
        End If

        If iv.Length > 16 Then
            iv = Left(iv, 16)
        End If

        If Chiave.Length < 16 Then
            Chiave += New String("A", 16 - Chiave.Length)
        End If

        If iv.Length < 16 Then
            iv += New String("A", 16 - iv.Length)
        End If

        Dim AES As New RijndaelManaged
        AES.KeySize = 128
        AES.BlockSize = 128
        ' ASCII turns every non-ASCII character into "?", so different keys can map to the same
        ' bytes. A null Chiave or iv throws earlier, at Length.
        AES.Key = UTF8Encoding.ASCII.GetBytes(Chiave)
        AES.IV = UTF8Encoding.ASCII.GetBytes(iv)

        Dim Buffer() As Byte = UTF8Encoding.UTF8.GetBytes(S)
        Dim Encoded As String = _
            Convert.ToBase64String(AES.CreateEncryptor.TransformFinalBlock(Buffer, 0, Buffer.Length))
        Return Encoded
    End Function

    ''' <summary>
    ''' Must normalize the key and IV exactly as the matching Encode overload does, so the same
    ''' arguments decrypt what it produced.
    ''' </summary>
    Public Function Decode(ByVal S As String, ByVal Chiave As String, ByVal iv As String) As String

        If Chiave.Length > 16 Then
            Chiave = Left(Chiave, 16)
        End If

        If iv.Length > 16 Then
            iv = Left(iv, 16)
        End If

        If Chiave.Length < 16 Then
            Chiave += New String("A", 16 - Chiave.Length)
        End If

        If iv.Length < 16 Then
            iv += New String("A", 16 - iv.Length)
        End If
        Dim AES As New RijndaelManaged
        AES.KeySize = 128
        AES.BlockSize = 128
        AES.Key = UTF8Encoding.ASCII.GetBytes(Chiave)
        AES.IV = UTF8Encoding.ASCII.GetBytes(iv)
        Try
            Dim Buffer() As Byte = Convert.FromBase64String(S)
            Dim Decoded() As Byte = _
                AES.CreateDecryptor.TransformFinalBlock(Buffer, 0, Buffer.Length)
            Return UTF8Encoding.UTF8.GetString(Decoded)
        Catch ex As Exception
            ' As in the fixed-key Decode, any failure returns the input unchanged.
            Return S
        End Try
    End Function

End Module
