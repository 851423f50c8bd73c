' Collects the settings for a cutting job: a source file path, the number of columns and pieces,
' and the X and Y spacing. The caller reads the public fields after the window closes. On load,
' the form reads the first line of RecentsImg.dat as the default path and LastDima.dat for the
' numbers. Confirming writes those numbers back, so the next opening starts from the last values
' used.
Imports System.Windows
Imports System.Windows.Forms
Imports VStudioClass.SharedLingua
Imports VStudioWDLL.LavorazioneShared

Public Class frmDIMA
    'descrizione: form di selezione immagine o file da utilizzare nella lavorazione
    Public ok As Boolean = False
    Public Path As String = ""
    Public Colonne As Integer = 0
    Public Righe As Integer = 0
    Public NumeroPezzi As Integer = 0
    Public SpazioX As Double = 0
    Public SpazioY As Double = 0
    Private Sub cmdOk_Click(sender As Object, e As RoutedEventArgs) Handles cmdOk.Click
        ' An empty path is the only input rejected; the numeric fields are taken as they are.
        If txtPath.Text = "" Then
            MsgBox(MLingua(10000, "Set path"), MsgBoxStyle.Critical)
        Else
            ok = True
            Path = txtPath.Text
            Colonne = updColumns.Text
            NumeroPezzi = updQty.Text
            ' The rows are the pieces divided by the columns, rounded up: 10 pieces in 3 columns
            ' give Ceiling(3.33) = 4 rows.
            Righe = Math.Ceiling(NumeroPezzi / Colonne)
            SpazioX = updSpaceX.Text
            SpazioY = updSpaceY.Text
            IO.File.WriteAllText(PathSettings & "\LastFileType.dat", "D")
            ' Str adds a leading space to positive numbers and always writes a period as the
            ' decimal point, and Val in Window_Loaded skips that space and reads the period, so
            ' the saved values read back the same whatever the regional settings.
            IO.File.WriteAllText(PathSettings & "\LastDima.dat", Str(Colonne) & ";" & Str(NumeroPezzi) & ";" & Str(SpazioX) & ";" & Str(SpazioY))
            Me.Close()
        End If
    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As RoutedEventArgs) Handles cmdCancel.Click
        ok = False
        Me.Close()
    End Sub

    Private Sub cmdPath_Click(sender As Object, e As RoutedEventArgs) Handles cmdPath.Click
        Dim ofd As New OpenFileDialog
        ofd.Filter = "SVG files|*.SVG|DXF files|*.DXF|CFF2 files|*.CF2|Caldera files|*.XML|Selnovel VXML files|*.VXML|PDF files|*.PDF"

        Dim fileSave As String = PathSettings + "\RecentsImg.dat"
        If IO.File.Exists(fileSave) = True Then
            Try
                Dim recenti() As String = IO.File.ReadAllLines(fileSave)

                ' The starting folder is the text of the first recent entry up to its last
                ' backslash; any failure here (for example, an empty file or no backslash) deletes
                ' RecentsImg.dat.
                ofd.InitialDirectory = recenti(0).Substring(0, recenti(0).LastIndexOf("\"))
                Dim estensione As String = recenti(0).Substring(recenti(0).LastIndexOf(".") + 1).Replace("/n", "").ToUpper
                ' FilterIndex is 1-based and follows the order of the entries in Filter.
                Select Case estensione
                    Case "SVG"
                        ofd.FilterIndex = 1
                    Case "DXF"
                        ofd.FilterIndex = 2
                    Case "CF2"
                        ofd.FilterIndex = 3
                    Case "XML"
                        ofd.FilterIndex = 4
                    Case "VXML"
                        ofd.FilterIndex = 5
                    Case "PDF"
                        ofd.FilterIndex = 6
                End Select
            Catch ex As Exception
                IO.File.Delete(fileSave)
            End Try

        Else
            ofd.InitialDirectory = CRSettings.SVGDefaultPath

        End If
        ofd.ShowDialog()
        ' A cancelled dialog leaves FileName empty, so the current path is kept; VXML names pass
        ' because they end in XML.
        If ofd.FileName = "" Or _
            (ofd.FileName.ToUpper.EndsWith("SVG") = False And _
         ofd.FileName.ToUpper.EndsWith("DXF") = False And
             ofd.FileName.ToUpper.EndsWith("PDF") = False And
             ofd.FileName.ToUpper.EndsWith("CF2") = False And
             ofd.FileName.ToUpper.EndsWith("XML") = False) Then

        Else
            txtPath.Text = ofd.FileName
        End If
    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        Call Lingua.ImpostaLingua(Me, Me.Title)
        Dim recenti() As String = {}
        If IO.File.Exists(PathSettings + "\RecentsImg.dat") = True Then
            recenti = IO.File.ReadAllLines(PathSettings + "\RecentsImg.dat")
        End If
        If recenti.Count > 0 Then
            ' If the last recent file no longer exists, this exits before LastDima.dat is read, so
            ' the numeric fields also keep their defaults.
            If IO.File.Exists(recenti(0).Replace("/r", "").Replace("/n", "")) = False Then
                Exit Sub
            End If
            txtPath.Text = recenti(0).Replace("/r", "").Replace("/n", "")
        End If
        If IO.File.Exists(PathSettings & "\LastDima.dat") = True Then
            ' Expects the four fields in the order written by cmdOk_Click: columns, pieces, space
            ' X, space Y.
            Dim tmp() As String = Split(IO.File.ReadAllText(PathSettings & "\LastDima.dat"), ";")
            updColumns.Text = Val(tmp(0))
            updQty.Text = Val(tmp(1))
            updSpaceX.Text = Val(tmp(2))
            updSpaceY.Text = Val(tmp(3))
        End If

    End Sub


End Class
