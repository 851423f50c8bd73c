Imports System.Security.Cryptography

Module Sicurezza
    ''' <summary>
    ''' This field is module-level, so every part of the program shares this one reference; nothing
    ''' in this module assigns it.
    ''' </summary>
    Public Dongle As VStudio.Vkey

    ''' <summary>
    ''' The single-argument Encode and Decode use these two values. With KeySize and BlockSize at
    ''' 128 bits, each must encode to exactly 16 ASCII bytes, or setting Key or IV throws.
    ''' </summary>
    Private chiave As String = "KEY_PLACEHOLDER_"
    Private iv As String = "KEY_PLACEHOLDER_"

    ''' <summary>
    ''' The text is turned into UTF-8 bytes and encrypted with the RijndaelManaged defaults, CBC
    ''' mode and PKCS7 padding, then returned as Base64. A 5-byte input pads to one 16-byte block,
    ''' giving 24 Base64 characters; a 16-byte input gains a full padding block, giving 32 bytes and
    ''' 44 characters.
    ''' </summary>
    Public Function Encode(ByVal S As String) As String
        Dim I_Bytes As Byte()
        Dim O_Bytes As Byte()

        Dim ocmsb As System.Security.Cryptography.RijndaelManaged = New System.Security.Cryptography.RijndaelManaged()
        ocmsb.KeySize = 128
        ocmsb.BlockSize = 128
        ocmsb.Key = System.Text.Encoding.ASCII.GetBytes(chiave)
        ocmsb.IV = System.Text.Encoding.ASCII.GetBytes(iv)
        I_Bytes = System.Text.Encoding.UTF8.GetBytes(S)
        O_Bytes = ocmsb.CreateEncryptor().TransformFinalBlock(I_Bytes, 0, I_Bytes.Length)
        Return Convert.ToBase64String(O_Bytes)
    End Function

    ''' <summary>
    ''' S is untyped here, so Convert.FromBase64String receives it by late binding.
    ''' </summary>
    Public Function Decode(ByVal S) As String
        Dim O_Bytes As Byte()

        Dim ocmsb As System.Security.Cryptography.RijndaelManaged = New System.Security.Cryptography.RijndaelManaged()
        ocmsb.KeySize = 128
        ocmsb.BlockSize = 128
        ocmsb.Key = System.Text.Encoding.ASCII.GetBytes(chiave)
        ocmsb.IV = System.Text.Encoding.ASCII.GetBytes(iv)

        Try
            Dim I_Bytes() As Byte
            I_Bytes = Convert.FromBase64String(S)
            O_Bytes = ocmsb.CreateDecryptor().TransformFinalBlock(I_Bytes, 0, I_Bytes.Length)
            Return System.Text.Encoding.UTF8.GetString(O_Bytes)
        Catch ex As Exception
            Return S
        End Try

    End Function

    Public Function Encode(ByVal S As String, ByVal Chiave As String, ByVal iv As String) As String
        ' Key and IV are forced to exactly 16 characters: longer values are cut and shorter ones
        ' padded with "A". For example "abc" becomes "abc" followed by 13 A's. Any non-ASCII
        ' character becomes one "?" byte, so the length stays 16 bytes.
        If Chiave.Length > 16 Then Chiave = Left(Chiave, 16)
        If iv.Length > 16 Then iv = Left(iv, 16)
        If Chiave.Length < 16 Then Chiave = Chiave & New String("A"c, 16 - Chiave.Length)
        If iv.Length < 16 Then iv = iv & New String("A"c, 16 - iv.Length)

        Dim I_Bytes As Byte()
        Dim O_Bytes As Byte()

        Dim ocmsb As System.Security.Cryptography.RijndaelManaged = New System.Security.Cryptography.RijndaelManaged()
        ocmsb.KeySize = 128
        ocmsb.BlockSize = 128
        ocmsb.Key = System.Text.Encoding.ASCII.GetBytes(Chiave)
        ocmsb.IV = System.Text.Encoding.ASCII.GetBytes(iv)
        I_Bytes = System.Text.Encoding.UTF8.GetBytes(S)
        O_Bytes = ocmsb.CreateEncryptor().TransformFinalBlock(I_Bytes, 0, I_Bytes.Length)
        Return Convert.ToBase64String(O_Bytes)
    End Function

    ''' <summary>
    ''' Decoding works only with the Chiave and iv given to the matching Encode call. Because both
    ''' apply the same cut-and-pad rule, "abc" and "abcAAAAAAAAAAAAA" act as the same key.
    ''' </summary>
    Public Function Decode(ByVal S As String, ByVal Chiave As String, ByVal iv As String) As String
        If Chiave.Length > 16 Then Chiave = Left(Chiave, 16)
        If iv.Length > 16 Then iv = Left(iv, 16)
        If Chiave.Length < 16 Then Chiave = Chiave & New String("A"c, 16 - Chiave.Length)
        If iv.Length < 16 Then iv = iv & New String("A"c, 16 - iv.Length)

        Dim O_Bytes As Byte()

        Dim ocmsb As System.Security.Cryptography.RijndaelManaged = New System.Security.Cryptography.RijndaelManaged()
        ocmsb.KeySize = 128
        ocmsb.BlockSize = 128
        ocmsb.Key = System.Text.Encoding.ASCII.GetBytes(Chiave)
        ocmsb.IV = System.Text.Encoding.ASCII.GetBytes(iv)

        Try
            Dim I_Bytes() As Byte
            I_Bytes = Convert.FromBase64String(S)
            O_Bytes = ocmsb.CreateDecryptor().TransformFinalBlock(I_Bytes, 0, I_Bytes.Length)
            Return System.Text.Encoding.UTF8.GetString(O_Bytes)
        Catch ex As Exception
            Return S
        End Try

    End Function

End Module
