' Copy of 004_EasyBox/src/Sicurezza.vb (Decode/Encode of the dongle's data; Dongle).
Imports System.Text
Imports System.Security.Cryptography

Module Sicurezza

    Public Dongle As Vkey

    Private chiaveDefault As String = "CHANGE_ME_KEY_16"
    Private iv As String = "CHANGE_ME_IV__16"

    Public Function Encode(S As String) As String
        Dim rDel As New RijndaelManaged()
        rDel.KeySize = 128
        rDel.BlockSize = 128
        rDel.Key = ASCIIEncoding.ASCII.GetBytes(chiaveDefault)
        rDel.IV = ASCIIEncoding.ASCII.GetBytes(iv)

        Dim dt As Byte() = UTF8Encoding.UTF8.GetBytes(S)
        Return Convert.ToBase64String(rDel.CreateEncryptor().TransformFinalBlock(dt, 0, dt.Length))
    End Function

    Public Function Decode(S) As String
        Dim rDel As New RijndaelManaged()
        rDel.KeySize = 128
        rDel.BlockSize = 128
        rDel.Key = ASCIIEncoding.ASCII.GetBytes(chiaveDefault)
        rDel.IV = ASCIIEncoding.ASCII.GetBytes(iv)

        Try
            Dim en_dt As Byte() = Convert.FromBase64String(S)
            Dim dt As Byte() = rDel.CreateDecryptor().TransformFinalBlock(en_dt, 0, en_dt.Length)

            Return UTF8Encoding.UTF8.GetString(dt)
        Catch ex As Exception
            Return S
        End Try
    End Function


    Public Function Encode(S As String, Chiave As String, iv As String) As String
        If Chiave.Length > 16 Then Chiave = Left(Chiave, 16)
        If iv.Length > 16 Then iv = Left(iv, 16)
        If Chiave.Length < 16 Then Chiave &= New String("A", 16 - Chiave.Length)
        If iv.Length < 16 Then iv &= New String("A", 16 - iv.Length)

        Dim rDel As New RijndaelManaged()
        rDel.KeySize = 128
        rDel.BlockSize = 128
        rDel.Key = ASCIIEncoding.ASCII.GetBytes(Chiave)
        rDel.IV = ASCIIEncoding.ASCII.GetBytes(iv)

        Dim dt As Byte() = UTF8Encoding.UTF8.GetBytes(S)
        Return Convert.ToBase64String(rDel.CreateEncryptor().TransformFinalBlock(dt, 0, dt.Length))
    End Function

    Public Function Decode(S As String, Chiave As String, iv As String) As String
        If Chiave.Length > 16 Then Chiave = Left(Chiave, 16)
        If iv.Length > 16 Then iv = Left(iv, 16)
        If Chiave.Length < 16 Then Chiave &= New String("A", 16 - Chiave.Length)
        If iv.Length < 16 Then iv &= New String("A", 16 - iv.Length)

        Dim rDel As New RijndaelManaged()
        rDel.KeySize = 128
        rDel.BlockSize = 128
        rDel.Key = ASCIIEncoding.ASCII.GetBytes(Chiave)
        rDel.IV = ASCIIEncoding.ASCII.GetBytes(iv)

        Try
            Dim en_dt As Byte() = Convert.FromBase64String(S)
            Dim dt As Byte() = rDel.CreateDecryptor().TransformFinalBlock(en_dt, 0, en_dt.Length)

            Return UTF8Encoding.UTF8.GetString(dt)
        Catch ex As Exception
            Return S
        End Try
    End Function

End Module
