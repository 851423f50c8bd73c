Imports System.Windows
Imports System.Security.Cryptography
Imports System.Text

Module FunzioniAccessorie

    ''' <summary>
    ''' Returns the direction from p1 to p2 in degrees, in the range 0 up to but not including 360.
    ''' Angles run counterclockwise on a screen whose Y axis grows downward: right is 0, up (smaller
    ''' Y) is 90, left is 180 and down is 270. Coincident points give 0.
    ''' </summary>
    Public Function _AngleBetween(ByVal p1 As Point, ByVal p2 As Point) As Double
        Dim Result As Double
        Dim Tang As Double
        If p2.X = p1.X Then
            If p2.Y > p1.Y Then Result = 270
            If p2.Y < p1.Y Then Result = 90
        End If
        If p2.Y = p1.Y Then
            If p2.X >= p1.X Then Result = 0
            If p2.X < p1.X Then Result = 180
        End If
        If p2.X = p1.X And p2.Y = p1.Y Then Result = 0
        ' Tang is computed only off the axes, so the division never has a zero denominator.
        ' Example: p2 one unit right and one unit up (dx 1, dy -1) gives Tang -45°, and the second
        ' branch below turns that into 45.
        If p1.X <> p2.X And p1.Y <> p2.Y Then Tang = Math.Atan((p2.Y - p1.Y) / (p2.X - p1.X))
        If p2.Y > p1.Y And p2.X > p1.X Then Result = 360 - Tang * 180 / Math.PI
        If p2.Y < p1.Y And p2.X > p1.X Then Result = -(Tang * 180 / Math.PI)
        If p2.Y < p1.Y And p2.X < p1.X Then Result = 180 - Tang * 180 / Math.PI
        ' Both left-hand quadrants use the same formula. dx -1, dy 1 gives Tang -45° and a result
        ' of 225; dx -1, dy -1 gives Tang 45° and 135.
        If p2.Y > p1.Y And p2.X < p1.X Then Result = 180 - Tang * 180 / Math.PI
        Return Result
    End Function

    Public Function _Distanza(ByVal p1 As Point, ByVal p2 As Point) As Single
        Return Math.Sqrt(Math.Pow(p1.X - p2.X, 2) + Math.Pow(p1.Y - p2.Y, 2))
    End Function

    ''' <summary>
    ''' WUnitArrIn is the size of the target unit in millimetres. The source branch multiplies Value
    ''' by its own millimetre size and divides by WUnitArrIn. Example: 2 inch to cm is 25.4 / 10 * 2
    ''' = 5.08.
    ''' </summary>
    Public Function _ConvertUM(ByVal UnitToConvert As String, ByVal ResultUnit As String, ByVal Value As Double) As Double
        Dim WUnitArrIn As Double

        Select Case ResultUnit.ToLower
            Case "inch"
                WUnitArrIn = 25.4
            Case "mm"
                WUnitArrIn = 1
            Case "cm"
                WUnitArrIn = 10
        End Select

        ' The result is rounded through a four-decimal string, then converted back to Double on
        ' return. An unrecognised source unit falls through to 0.
        Select Case UnitToConvert.ToLower
            Case "inch"
                Return (Format(CDbl(25.4 / WUnitArrIn * Value), "0.0000"))
            Case "mm"
                Return (Format(CDbl(1 / WUnitArrIn * Value), "0.0000"))
            Case "cm"
                Return (Format(CDbl(10 / WUnitArrIn * Value), "0.0000"))
        End Select
        Return 0
    End Function

    ''' <summary>
    ''' The Vkey constructor reads the serial from block 0. This method then reads block 2 and
    ''' checks it against that serial, showing a message box on each failing path.
    ''' </summary>
    Public Function _CheckLicence() As Boolean
        Try
            Dim DongleKey As New Vkey
            Dim Matricola As String = DongleKey.Matricola
            Dim Key As String = New String(Chr(0), 512)

            ' Two digits taken five places from the end of the serial decide whether block 2 is
            ' checked at all. A serial ending in 12345 gives 12, which is at most 15, so the
            ' method returns True at once. A Nothing serial throws here, and the outer Catch
            ' returns False.
            If CLng(Matricola.Substring(Matricola.Length - 5, 2)) <= 15 Then
                Return True
            End If


            Dim nkey As Integer
            Dim hid As Integer
            Dim nkey2 As Integer
            Dim Handle As Integer

            nkey = SDX.SDX_Find()
            If nkey < 0 Then
                MsgBox("Opticrop licence dongle reading error ", MsgBoxStyle.Critical)
                Return False
            End If
            If nkey = 0 Then
                MsgBox("Opticrop licence dongle reading error ", MsgBoxStyle.Critical)
                Return False
            End If
            Dim uid As Integer = Val("-715411607")
            nkey = SDX.SDX_Open(1, uid, hid)
            If nkey < 0 Then
                MsgBox("Opticrop licence dongle reading error ", MsgBoxStyle.Critical)
                Return False
            Else
                Handle = nkey

                Key = New String(Chr(0), 512)
                nkey2 = SDX.SDX_Read(Handle, 2, Key)
                If nkey2 < 0 Then
                    MsgBox("Opticrop licence dongle reading error ", MsgBoxStyle.Critical)
                    Return False
                End If
            End If

            Dim Size As Integer
            Dim Base64String As String
            ' Block 2 begins with a three-digit decimal length, and the Base64 payload starts at
            ' index 3 with that length minus 20. Example: a prefix of 064 reads 44 characters.
            Size = Microsoft.VisualBasic.Left(Key.ToString, 3) - 20
            Base64String = Key.ToString.Substring(3, Size)
            Dim Chiave As String = "KEY2_PLACEHOLDER"
            Dim iv As String = "KEY2_PLACEHOLDER"

            ' Key and IV are the ASCII bytes of the two strings. A length the algorithm rejects
            ' throws, and the outer Catch reports it.
            Dim RMCrypto As New RijndaelManaged()
            RMCrypto.KeySize = 128
            RMCrypto.BlockSize = 128
            RMCrypto.Key = ASCIIEncoding.ASCII.GetBytes(Chiave)
            RMCrypto.IV = ASCIIEncoding.ASCII.GetBytes(iv)
            Try
                Dim DecBuffer() As Byte
                Dim StrBuffer() As Byte
                StrBuffer = Convert.FromBase64String(Base64String)
                DecBuffer = RMCrypto.CreateDecryptor().TransformFinalBlock(StrBuffer, 0, StrBuffer.Length)
                ' The decrypted text must parse as the same number as the serial. Text that is not
                ' numeric throws, and is reported as a reading error rather than a missing
                ' licence.
                If CLng(UTF8Encoding.UTF8.GetString(DecBuffer)) <> CLng(Matricola) Then
                    MsgBox("Opticrop licence not found", MsgBoxStyle.Critical)
                    Return False
                End If
            Catch ex As Exception
                MsgBox("Opticrop licence dongle reading error ", MsgBoxStyle.Critical)
                Return False
            End Try
        Catch ex As Exception
            MsgBox("Opticrop licence dongle reading error ", MsgBoxStyle.Critical)
            Return False
        End Try
        Return True
    End Function


End Module
