' Persists feeder options in a plain text file, FeederSettings.dat, in the application's
' directory, one value per line. Constructing the object loads the file if it exists; otherwise
' the property defaults stand. WriteToFile rewrites all ten lines. The index each property is read
' from must match the order in which WriteToFile writes it.
Imports System.IO

Namespace VStudioClass
Public Class FeederSettings

    Public Property FeederBascula As Boolean = True
    Public Property VerifyBreak As Long
    Public Property WasteTolerance As Long
    Public Property MailTo As String = ""
    Public Property FoglioSeparatore As Boolean = False
    Public Property RotatedSheet As Boolean = False
    Public Property FeederBasculaMDB As Boolean = True
    Public Property FoglioSeparatoreMDB As Boolean = False
    Public Property PausaCambioProgetto As Boolean = False
    Public Property ExtraCorsaScarico As Boolean = False

    Public Sub New()

        ' The first four entries are parsed without a guard. A file with fewer than four lines, or
        ' a value that CBool or CLng cannot convert, makes the constructor throw.
        If File.Exists(My.Application.Info.DirectoryPath & "\FeederSettings.dat") Then
            Dim FeederSett() As String = File.ReadAllLines(My.Application.Info.DirectoryPath & "\FeederSettings.dat")
            FeederBascula = CBool(FeederSett(0))
            VerifyBreak = CLng(FeederSett(1))
            WasteTolerance = CLng(FeederSett(2))
            MailTo = FeederSett(3)
            ' Each entry from index 4 onward is optional. If the index is past the end or the
            ' value cannot be converted, the exception is swallowed and the property keeps its
            ' default.
            Try
                FoglioSeparatore = CBool(FeederSett(4))
            Catch ex As Exception

            End Try
            Try
                RotatedSheet = CBool(FeederSett(5))
            Catch ex As Exception

            End Try
            Try
                FeederBasculaMDB = CBool(FeederSett(6))
            Catch ex As Exception
                ' With no seventh entry, the MDB flag copies the value just loaded for
                ' FeederBascula. For example, a six-line file starting with True gives
                ' FeederBasculaMDB True.
                FeederBasculaMDB = FeederBascula
            End Try
            Try
                FoglioSeparatoreMDB = CBool(FeederSett(7))
            Catch ex As Exception
                FoglioSeparatoreMDB = FoglioSeparatore
            End Try
            Try
                PausaCambioProgetto = CBool(FeederSett(8))
            Catch ex As Exception

            End Try
            Try
                ExtraCorsaScarico = CBool(FeederSett(9))
            Catch ex As Exception

            End Try

        End If


    End Sub

    Public Sub WriteToFile()
        ' WriteAllText truncates the file and writes the first value. Each later call appends one
        ' CRLF-terminated line, giving ten lines in the order the constructor reads them.
        File.WriteAllText(My.Application.Info.DirectoryPath & "\FeederSettings.dat", FeederBascula.ToString & vbCrLf)
        File.AppendAllText(My.Application.Info.DirectoryPath & "\FeederSettings.dat", VerifyBreak.ToString & vbCrLf)
        File.AppendAllText(My.Application.Info.DirectoryPath & "\FeederSettings.dat", WasteTolerance.ToString & vbCrLf)
        File.AppendAllText(My.Application.Info.DirectoryPath & "\FeederSettings.dat", MailTo.ToString & vbCrLf)
        File.AppendAllText(My.Application.Info.DirectoryPath & "\FeederSettings.dat", FoglioSeparatore.ToString & vbCrLf)
        File.AppendAllText(My.Application.Info.DirectoryPath & "\FeederSettings.dat", RotatedSheet.ToString & vbCrLf)
        File.AppendAllText(My.Application.Info.DirectoryPath & "\FeederSettings.dat", FeederBasculaMDB.ToString & vbCrLf)
        File.AppendAllText(My.Application.Info.DirectoryPath & "\FeederSettings.dat", FoglioSeparatoreMDB.ToString & vbCrLf)
        File.AppendAllText(My.Application.Info.DirectoryPath & "\FeederSettings.dat", PausaCambioProgetto.ToString & vbCrLf)
        File.AppendAllText(My.Application.Info.DirectoryPath & "\FeederSettings.dat", ExtraCorsaScarico.ToString & vbCrLf)

    End Sub


End Class
End Namespace
