Imports System.Security.Cryptography
Imports System.Transactions
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography.SHA256


''' <summary>
''' Provides geometry helpers for WPF points, a length-unit converter and a licence check against a
''' hardware dongle through the SDX_ functions. The helpers share no state. _CheckLicence first
''' builds a Vkey, whose constructor has already read the dongle. It then reads a separate block and
''' decrypts it with AES. It accepts the licence only when that plaintext number equals the Vkey
''' serial.
''' </summary>
Module FunzioniAccessorie

    ''' <summary>
    ''' Returns the direction from p1 to p2 in degrees in [0, 360), with smaller Y counting as
    ''' upward. Axis-aligned cases are set first, and the Atan branches handle only points that
    ''' differ in both coordinates.
    ''' </summary>
    Function _AngleBetween(ByVal p1 As Windows.Point, ByVal p2 As Windows.Point) As Double
        If p2.X = p1.X Then
            If p2.Y > p1.Y Then _AngleBetween = 270
            If p2.Y < p1.Y Then _AngleBetween = 90
        End If

        If p2.Y = p1.Y Then
            If p2.X >= p1.X Then _AngleBetween = 0
            If p2.X < p1.X Then _AngleBetween = 180
        End If

        If p2.X = p1.X And p2.Y = p1.Y Then _AngleBetween = 0

        Dim Value As Double
        ' Value stays 0 when either coordinate matches, but every quadrant test below also needs
        ' both coordinates to differ, so it is never used then.
        If p1.X <> p2.X And p1.Y <> p2.Y Then Value = System.Math.Atan((p2.Y - p1.Y) / (p2.X - p1.X))

        ' Example: p1 (0,0) and p2 (1,1) give Atan(1) = 45°, so the result is 360 - 45 = 315; p2
        ' (1,-1) gives -(-45) = 45.
        If p2.Y > p1.Y And p2.X > p1.X Then _
            _AngleBetween = 360 - Value * 180 / 3.141592653589793
        If p2.Y < p1.Y And p2.X > p1.X Then _
            _AngleBetween = -(Value * 180 / 3.141592653589793)
        ' Example: p2 (-1,-1) gives Atan(1) = 45, so 180 - 45 = 135; p2 (-1,1) gives Atan(-1) =
        ' -45, so 225.
        If p2.Y < p1.Y And p2.X < p1.X Then _
            _AngleBetween = 180 - Value * 180 / 3.141592653589793
        If p2.Y > p1.Y And p2.X < p1.X Then _
            _AngleBetween = 180 - Value * 180 / 3.141592653589793
    End Function

    ''' <summary>
    ''' Euclidean distance, narrowed to Single.
    ''' </summary>
    Function _Distanza(ByVal p1 As Windows.Point, ByVal p2 As Windows.Point) As Single
        Return CSng(Math.Sqrt(Math.Pow(p1.X - p2.X, 2) + Math.Pow(p1.Y - p2.Y, 2)))
    End Function

    ''' <summary>
    ''' Scales the value to millimetres and divides by the millimetre factor of the target unit. For
    ''' example, 2 inch to cm is 25.4 / 10 * 2 = 5.08. Format rounds to four decimals as a string,
    ''' which is converted back to Double. An unrecognised source unit returns 0.
    ''' </summary>
    Function _ConvertUM(ByVal UnitToConvert As String, ByVal ResultUnit As String, ByVal Value As Double) As Double
        Dim M As Double
        Select Case ResultUnit.ToLower
            Case "inch"
                M = 25.4
            Case "mm"
                M = 1
            Case "cm"
                M = 10
        End Select
        Select Case UnitToConvert.ToLower
            Case "inch"
                Return Format(25.4 / M * Value, "0.0000")
            Case "mm"
                Return Format(1 / M * Value, "0.0000")
            Case "cm"
                Return Format(10 / M * Value, "0.0000")
        End Select
        Return 0
    End Function

    ''' <summary>
    ''' Returns True at once on one fixed computer name. Otherwise the dongle is checked only when
    ''' two digits of the Vkey serial exceed 15. Every error path and exception shows a message and
    ''' returns False.
    ''' </summary>
    Function _CheckLicence() As Boolean
        If My.Computer.Name.ToUpper = "DEVSTATION01" Then Return True
        Try
            Dim V As New Vkey
            Dim accesso As String = V.Matricola
            ' The two digits start five characters from the end: a serial ending "18345" yields 18
            ' and is checked, one ending "12345" yields 12 and passes unchecked. When Vkey was
            ' built under a debugger Matricola is Nothing, so Length throws and the outer Catch
            ' returns False.
            If CLng(accesso.Substring(accesso.Length - 5, 2)) > 15 Then
                Dim ret As Integer
                ret = SDX_Find()
                If ret < 0 Then
                    MsgBox("Opticrop licence dongle reading error ", MsgBoxStyle.Critical)
                    Return False
                End If
                ' A zero result from SDX_Find means no dongle was found, which is treated as a
                ' failure like a negative one.
                If ret = 0 Then
                    MsgBox("Opticrop licence dongle reading error ", MsgBoxStyle.Critical)
                    Return False
                End If

                Dim handle As Integer = Val("-715411607")  '| &H80000000        
                Dim ID As Integer
                ret = SDX_Open(1, handle, ID)
                If ret < 0 Then
                    MsgBox("Opticrop licence dongle reading error ", MsgBoxStyle.Critical)
                    Return False
                End If
                ' A non-negative SDX_Open result is the handle that the read below uses.
                Dim M1 As Integer = ret
                Dim Buffer As New String(vbNullChar, 512)
                ret = SDX_Read(M1, 2, Buffer)
                If ret < 0 Then
                    MsgBox("Opticrop licence dongle reading error ", MsgBoxStyle.Critical)
                    Return False
                End If
                ' The first three characters hold the record length plus 20. A header of "064"
                ' therefore takes the next 44 characters as Base64 text.
                Dim Size As Integer = Left(Buffer.ToString, 3) - 20
                Dim Contenuto As String = Buffer.ToString.Substring(3, Size)
                Dim CodeCode As String = "XkH*3315WrS098_$"
                Dim ivCode As String = CodeCode

                ''Decrypt
                Dim m_aes = New System.Security.Cryptography.RijndaelManaged()
                m_aes.KeySize = 128
                m_aes.BlockSize = 128
                m_aes.Key = System.Text.Encoding.ASCII.GetBytes(CodeCode)
                m_aes.IV = System.Text.Encoding.ASCII.GetBytes(ivCode)

                Dim data As Byte()
                Try
                    Dim plainBytes As Byte() = Convert.FromBase64String(Contenuto)
                    data = m_aes.CreateDecryptor().TransformFinalBlock(plainBytes, 0, plainBytes.Length)
                    ' Both sides are compared as Long, so leading zeros or formatting differences
                    ' in the decrypted text do not matter.
                    If CLng(System.Text.Encoding.UTF8.GetString(data)) <> CLng(accesso) Then
                        MsgBox("Opticrop licence not found", MsgBoxStyle.Critical)
                        Return False
                    End If
                Catch ex As Exception
                    MsgBox("Opticrop licence dongle reading error ", MsgBoxStyle.Critical)
                    Return False
                End Try
            End If
        Catch ex As Exception
            MsgBox("Opticrop licence dongle reading error ", MsgBoxStyle.Critical)
            Return False
        End Try
        Return True
    End Function


End Module
