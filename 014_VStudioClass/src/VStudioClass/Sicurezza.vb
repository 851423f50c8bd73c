Imports System.Security.Cryptography

Namespace VStudioClass
''' <summary>
''' Encrypts text with AES-128 and returns Base64, using either the module's fixed key and IV or a
''' pair supplied by the caller.
''' </summary>
Public Module Sicurezza

    Private chiave As String = "PLACEHOLDER_KEY1"
    Private iv As String = "PLACEHOLDER_IV01"
    Public Dongle As VStudioClass.Vkey

    Function Encode(ByVal S As String) As String
        Dim AES As New RijndaelManaged
        AES.KeySize = 128
        AES.BlockSize = 128
        ' ASCII gives one byte per character, so these 16-character strings yield the 16-byte key
        ' and IV that a 128-bit size requires.
        AES.Key = System.Text.ASCIIEncoding.ASCII.GetBytes(chiave)
        AES.IV = System.Text.ASCIIEncoding.ASCII.GetBytes(iv)
        Dim DESEncrypter As ICryptoTransform = AES.CreateEncryptor
        ' Text is encoded as UTF-8 before encryption and decoded the same way in Decode, so
        ' non-ASCII characters round-trip.
        Dim Buffer() As Byte = System.Text.ASCIIEncoding.UTF8.GetBytes(S)
        ' TransformFinalBlock pads the last block, so the ciphertext length is the next multiple
        ' of 16 bytes above the input length. For example, 5 bytes become 16 and 16 bytes become
        ' 32.
        Encode = Convert.ToBase64String(DESEncrypter.TransformFinalBlock(Buffer, 0, Buffer.Length))
    End Function
    ''' <summary>
    ''' Takes Object so that values such as DataRow items can be passed in directly; S is converted
    ''' to String for the Base64 step.
    ''' </summary>
    Function Decode(ByVal S As Object) As String
        Dim AES As New RijndaelManaged
        AES.KeySize = 128
        AES.BlockSize = 128
        AES.Key = System.Text.ASCIIEncoding.ASCII.GetBytes(chiave)
        AES.IV = System.Text.ASCIIEncoding.ASCII.GetBytes(iv)
        Try


            Dim input() As Byte = Convert.FromBase64String(S)
            Dim output() As Byte = AES.CreateDecryptor().TransformFinalBlock(input, 0, input.Length)
            Return System.Text.ASCIIEncoding.UTF8.GetString(output)

        Catch ex As Exception
            ' Any failure, such as input that isn't Base64 or doesn't decrypt under this key,
            ' returns the input unchanged. Plain text therefore passes through, and callers can't
            ' tell it apart from decrypted text.
            Return S
        End Try
    End Function
    ''' <summary>
    ''' Key and IV are forced to exactly 16 characters: longer ones are cut and shorter ones are
    ''' padded with "A", so "abc" becomes "abc" followed by 13 A's. Decode applies the same rule, so
    ''' both must be given the same strings.
    ''' </summary>
    Public Function Encode(ByVal S As String, Chiave As String, iv As String) As String
        If (Chiave.Length() > 16) Then Chiave = Left(Chiave, 16)
        If (iv.Length() > 16) Then iv = Left(iv, 16)
        If (Chiave.Length() < 16) Then Chiave += New String("A"c, 16 - Chiave.Length())
        If (iv.Length() < 16) Then iv += New String("A"c, 16 - iv.Length())

        Dim AES As New RijndaelManaged
        AES.KeySize = 128
        AES.BlockSize = 128
        AES.Key = System.Text.ASCIIEncoding.ASCII.GetBytes(Chiave)
        AES.IV = System.Text.ASCIIEncoding.ASCII.GetBytes(iv)
        Dim DESEncrypter As ICryptoTransform = AES.CreateEncryptor
        Dim Buffer() As Byte = System.Text.ASCIIEncoding.UTF8.GetBytes(S)
        Encode = Convert.ToBase64String(DESEncrypter.TransformFinalBlock(Buffer, 0, Buffer.Length))
    End Function
    Public Function Decode(ByVal S As String, Chiave As String, iv As String) As String
        If (Chiave.Length() > 16) Then Chiave = Left(Chiave, 16)
        If (iv.Length() > 16) Then iv = Left(iv, 16)
        If (Chiave.Length() < 16) Then Chiave += New String("A"c, 16 - Chiave.Length())
        If (iv.Length() < 16) Then iv += New String("A"c, 16 - iv.Length())

        Dim AES As New RijndaelManaged
        AES.KeySize = 128
        AES.BlockSize = 128
        AES.Key = System.Text.ASCIIEncoding.ASCII.GetBytes(Chiave)
        AES.IV = System.Text.ASCIIEncoding.ASCII.GetBytes(iv)

        Try


            Dim input() As Byte = Convert.FromBase64String(S)
            Dim output() As Byte = AES.CreateDecryptor().TransformFinalBlock(input, 0, input.Length)
            Return System.Text.ASCIIEncoding.UTF8.GetString(output)

        Catch ex As Exception
            Return S
        End Try
    End Function
End Module
End Namespace
