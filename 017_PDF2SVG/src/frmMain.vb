Imports Spire.Pdf

Public Class frmMain
    ''' <summary>
    ''' All work runs in Load, and End stops the process, so the form is never shown.
    ''' </summary>
    Private Sub frmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Object PDF
        Dim objPDF As PdfDocument

        Dim FichierPDF As String = ""

        ' Index 0 is the program path, so the PDF path is the next argument.
        Dim CMDArgs As String() = Environment.GetCommandLineArgs()

        ' Vérification si un fichier PDF a été passé en argument.
        If (CMDArgs.Count > 1) Then
            FichierPDF = CMDArgs(1)
        End If

        If FichierPDF <> "" Then
            ' A missing or empty path ends the program with no output or message.
            If IO.File.Exists(FichierPDF) Then
                ' Chargement objet PDF2SVG
                objPDF = New Spire.Pdf.PdfDocument

                ' Chargement du fichier PDF :
                objPDF.LoadFromFile(FichierPDF)
                ' This overwrites any earlier Import.svg in the program folder.
                objPDF.SaveToFile(My.Application.Info.DirectoryPath & "\Import.svg", FileFormat.SVG)

                ' Nombre de pages dans le fichier PDF
                Dim NbPagePDF As Integer = objPDF.Pages.Count
                ' Dimensions de la page
                Dim DimW As Double = objPDF.Pages(0).ActualSize.Width
                Dim DimH As Double = objPDF.Pages(0).ActualSize.Height
                ' Ici 0 représente les dimensions de la première page (0: Premiere Page / 1 : seconde Page / 2: Troisième page , etc..)

                ' Modif du fichier :
                ' ----------------------------
                ' Reouverture du fichier :
                If NbPagePDF = 1 Then
                    Dim lstFile As List(Of String) = IO.File.ReadAllLines(My.Application.Info.DirectoryPath & "\Import.svg").ToList
                    ' On cherche la première ouverture du SVG <svg ... >: 
                    lstFile(2) = lstFile(2).Substring(0, lstFile(2).LastIndexOf("width")) & " width=""" & Str(Format(DimW, "0.0000")).Trim & """ height=""" & Str(Format(DimH, "0.0000")).Trim & """ > "
                    ' On rajoute à la fin :
                    lstFile.Add("<!-- VSTUDIO  #" & Str(DimW) & "#" & Str(DimH) & "# -->")
                    ' Str adds a leading space, so a 595.5 by 842 page gives the marker "# 595.5#
                    ' 842#".
                    IO.File.WriteAllLines(My.Application.Info.DirectoryPath & "\Import.svg", lstFile.ToArray)

                Else
                    ' Multi Pages
                    For i As Integer = 1 To NbPagePDF
                        DimW = objPDF.Pages(i - 1).ActualSize.Width
                        DimH = objPDF.Pages(i - 1).ActualSize.Height
                        ' Pages are read as Import_1.SVG to Import_N.SVG, counted from 1. A
                        ' missing file makes ReadAllLines throw.
                        Dim lstFile As List(Of String) = IO.File.ReadAllLines(My.Application.Info.DirectoryPath & "\Import_" & i & ".SVG").ToList
                        ' On cherche la première ouverture du SVG <svg ... >: 
                        lstFile(2) = lstFile(2).Substring(0, lstFile(2).LastIndexOf("width")) & " width=""" & Str(Format(DimW, "0.0000")).Trim & """ height=""" & Str(Format(DimH, "0.0000")).Trim & """ > "
                        ' On rajoute à la fin :
                        lstFile.Add("<!-- VSTUDIO  #" & Str(DimW) & "#" & Str(DimH) & "# -->")
                        IO.File.WriteAllLines(My.Application.Info.DirectoryPath & "\Import_" & i & ".SVG", lstFile.ToArray)
                    Next
                End If
            End If

        End If

        End
    End Sub
End Class
