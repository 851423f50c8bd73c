' Loads and saves the pen colours used for each cut type, kept as .ini files in the application
' folder with one colour per line. In crop-mark mode a single file holds plain colours with no cut
' type. Otherwise each of fourteen pen files belongs to one TypeOfCut value: the file decides the
' cut type on reading, and the cut type decides the file on writing. ReadFromFile and WriteToFile
' are the two halves of this layout. A colour survives a save and reload only if Hex2RGB accepts
' the text that Color.ToString writes.
Imports System.Windows.Media
Imports VStudioClass.EnumClass
Imports VStudioWDLL.FunzioniESub


''' <summary>
''' Pairs one colour with the name of the cut type it marks. Several entries may share a cut type,
''' one per line of that cut type's file.
''' </summary>
Public Class Colori
    ''' <summary>
    ''' Holds the text from GetCutTypeName, which WriteToFile turns back into a TypeOfCut with
    ''' GeEnumtCode to pick the file. It is empty for crop-mark colours.
    ''' </summary>
    Public Property CutType As String
    Public Property ColorCode As Color

    ''' <summary>
    ''' Returns the colours of the chosen mode, with files in a fixed order and lines in file order.
    ''' Each file has its own Try, so a missing or unreadable file is skipped without stopping the
    ''' rest. A line that Hex2RGB cannot parse ends that file at that line, keeping the colours
    ''' added before it.
    ''' </summary>
    Public Shared Function ReadFromFile(ModeCropMark As Boolean) As List(Of Colori)
        Dim temp As New List(Of Colori)

        If ModeCropMark Then
            Try
                ' Crop-mark mode reads only this file and gives every colour an empty cut type.
                Dim fileContent As String() = IO.File.ReadAllLines(My.Application.Info.DirectoryPath & "\CropMarkColor.ini")

                For Each line As String In fileContent
                    Dim c1 As New Colori
                    ' In crop-mark mode WriteToFile ignores CutType, so the empty value is never
                    ' used to pick a file.
                    c1.CutType = ""
                    c1.ColorCode = Hex2RGB(line)
                    temp.Add(c1)
                Next
            Catch ex As Exception

            End Try
        Else

            ' Each block below reads one pen file and stamps each of its colours with that file's
            ' cut type. The same file-to-cut-type pairs appear in WriteToFile and must stay
            ' matched, or saved colours come back under another cut type.
            Try
                Dim fileContent As String() = IO.File.ReadAllLines(My.Application.Info.DirectoryPath & "\PenBlack.ini")

                For Each line As String In fileContent
                    Dim c1 As New Colori
                    c1.CutType = GetCutTypeName(TypeOfCut.degra)
                    c1.ColorCode = Hex2RGB(line)
                    temp.Add(c1)
                Next
            Catch ex As Exception

            End Try
            Try
                Dim fileContent As String() = IO.File.ReadAllLines(My.Application.Info.DirectoryPath & "\PenRed.ini")

                For Each line As String In fileContent
                    Dim c1 As New Colori
                    c1.CutType = GetCutTypeName(TypeOfCut.carta)
                    c1.ColorCode = Hex2RGB(line)
                    temp.Add(c1)
                Next
            Catch ex As Exception

            End Try
            Try
                Dim fileContent As String() = IO.File.ReadAllLines(My.Application.Info.DirectoryPath & "\PenGreen.ini")

                For Each line As String In fileContent
                    Dim c1 As New Colori
                    c1.CutType = GetCutTypeName(TypeOfCut.cartaL)
                    c1.ColorCode = Hex2RGB(line)
                    temp.Add(c1)
                Next
            Catch ex As Exception

            End Try
            Try
                Dim fileContent As String() = IO.File.ReadAllLines(My.Application.Info.DirectoryPath & "\PenBlue.ini")

                For Each line As String In fileContent
                    Dim c1 As New Colori
                    c1.CutType = GetCutTypeName(TypeOfCut.CICLO1)
                    c1.ColorCode = Hex2RGB(line)
                    temp.Add(c1)
                Next
            Catch ex As Exception

            End Try
            Try
                Dim fileContent As String() = IO.File.ReadAllLines(My.Application.Info.DirectoryPath & "\PenYellow.ini")

                For Each line As String In fileContent
                    Dim c1 As New Colori
                    c1.CutType = GetCutTypeName(TypeOfCut.targa)
                    c1.ColorCode = Hex2RGB(line)
                    temp.Add(c1)
                Next
            Catch ex As Exception

            End Try
            Try
                Dim fileContent As String() = IO.File.ReadAllLines(My.Application.Info.DirectoryPath & "\PenBrown.ini")

                For Each line As String In fileContent
                    Dim c1 As New Colori
                    c1.CutType = GetCutTypeName(TypeOfCut.paraurti)
                    c1.ColorCode = Hex2RGB(line)
                    temp.Add(c1)
                Next
            Catch ex As Exception

            End Try

            Try
                Dim fileContent As String() = IO.File.ReadAllLines(My.Application.Info.DirectoryPath & "\PenCyan.ini")

                For Each line As String In fileContent
                    Dim c1 As New Colori
                    c1.CutType = GetCutTypeName(TypeOfCut.solapp)
                    c1.ColorCode = Hex2RGB(line)
                    temp.Add(c1)
                Next
            Catch ex As Exception

            End Try

            Try
                Dim fileContent As String() = IO.File.ReadAllLines(My.Application.Info.DirectoryPath & "\PenMagenta.ini")

                For Each line As String In fileContent
                    Dim c1 As New Colori
                    c1.CutType = GetCutTypeName(TypeOfCut.mensola)
                    c1.ColorCode = Hex2RGB(line)
                    temp.Add(c1)
                Next
            Catch ex As Exception

            End Try
            Try
                Dim fileContent As String() = IO.File.ReadAllLines(My.Application.Info.DirectoryPath & "\PenOrange.ini")

                For Each line As String In fileContent
                    Dim c1 As New Colori
                    c1.CutType = GetCutTypeName(TypeOfCut.cappello)
                    c1.ColorCode = Hex2RGB(line)
                    temp.Add(c1)
                Next
            Catch ex As Exception

            End Try
            Try
                Dim fileContent As String() = IO.File.ReadAllLines(My.Application.Info.DirectoryPath & "\PenPink.ini")

                For Each line As String In fileContent
                    Dim c1 As New Colori
                    c1.CutType = GetCutTypeName(TypeOfCut.tondino)
                    c1.ColorCode = Hex2RGB(line)
                    temp.Add(c1)
                Next
            Catch ex As Exception

            End Try
            ' The last four files feed CICLO3 to CICLO6. Their read order here sets their order in
            ' the returned list.
            Try
                Dim fileContent As String() = IO.File.ReadAllLines(My.Application.Info.DirectoryPath & "\PenIndigo.ini")

                For Each line As String In fileContent
                    Dim c1 As New Colori
                    c1.CutType = GetCutTypeName(TypeOfCut.CICLO3)
                    c1.ColorCode = Hex2RGB(line)
                    temp.Add(c1)
                Next
            Catch ex As Exception

            End Try
            Try
                Dim fileContent As String() = IO.File.ReadAllLines(My.Application.Info.DirectoryPath & "\PenViolet.ini")

                For Each line As String In fileContent
                    Dim c1 As New Colori
                    c1.CutType = GetCutTypeName(TypeOfCut.CICLO4)
                    c1.ColorCode = Hex2RGB(line)
                    temp.Add(c1)
                Next
            Catch ex As Exception

            End Try
            Try
                Dim fileContent As String() = IO.File.ReadAllLines(My.Application.Info.DirectoryPath & "\PenGray.ini")

                For Each line As String In fileContent
                    Dim c1 As New Colori
                    c1.CutType = GetCutTypeName(TypeOfCut.CICLO5)
                    c1.ColorCode = Hex2RGB(line)
                    temp.Add(c1)
                Next
            Catch ex As Exception

            End Try
            ' PenRed2.ini is a separate file from PenRed.ini and carries CICLO6 colours, not carta
            ' ones.
            Try
                Dim fileContent As String() = IO.File.ReadAllLines(My.Application.Info.DirectoryPath & "\PenRed2.ini")

                For Each line As String In fileContent
                    Dim c1 As New Colori
                    c1.CutType = GetCutTypeName(TypeOfCut.CICLO6)
                    c1.ColorCode = Hex2RGB(line)
                    temp.Add(c1)
                Next
            Catch ex As Exception

            End Try
        End If
        ' The list is never Nothing; with no readable files it is empty.
        Return temp
    End Function
    ''' <summary>
    ''' Rewrites the colour files of the chosen mode from lista, replacing what was there. Crop-mark
    ''' mode touches only CropMarkColor.ini; the other mode touches only the fourteen pen files.
    ''' </summary>
    Public Shared Sub WriteToFile(lista As List(Of Colori), ModeCropMark As Boolean)
        If ModeCropMark Then
            ' Delete runs first because the loop appends; without it the new colours would follow
            ' the old ones.
            IO.File.Delete(My.Application.Info.DirectoryPath & "\CropMarkColor.ini")
            For i As Integer = 0 To lista.Count - 1
                ' Color.ToString writes the colour as hex text, the form ReadFromFile passes back
                ' to Hex2RGB.
                IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\CropMarkColor.ini", lista(i).ColorCode.ToString & vbCrLf)
            Next
        Else
            ' All fourteen pen files are cleared before any is written, so a cut type with no
            ' entry in lista ends up with no file and reads back with no colours.
            IO.File.Delete(My.Application.Info.DirectoryPath & "\PenBlack.ini")
            IO.File.Delete(My.Application.Info.DirectoryPath & "\PenRed.ini")
            IO.File.Delete(My.Application.Info.DirectoryPath & "\PenGreen.ini")
            IO.File.Delete(My.Application.Info.DirectoryPath & "\PenBlue.ini")
            IO.File.Delete(My.Application.Info.DirectoryPath & "\PenYellow.ini")
            IO.File.Delete(My.Application.Info.DirectoryPath & "\PenBrown.ini")
            IO.File.Delete(My.Application.Info.DirectoryPath & "\PenCyan.ini")
            IO.File.Delete(My.Application.Info.DirectoryPath & "\PenMagenta.ini")
            IO.File.Delete(My.Application.Info.DirectoryPath & "\PenOrange.ini")
            IO.File.Delete(My.Application.Info.DirectoryPath & "\PenPink.ini")
            IO.File.Delete(My.Application.Info.DirectoryPath & "\PenIndigo.ini")
            IO.File.Delete(My.Application.Info.DirectoryPath & "\PenViolet.ini")
            IO.File.Delete(My.Application.Info.DirectoryPath & "\PenGray.ini")
            IO.File.Delete(My.Application.Info.DirectoryPath & "\PenRed2.ini")

            ' For example, two carta colours and one degra colour write two lines to PenRed.ini
            ' and one to PenBlack.ini, leaving the other twelve files absent. ReadFromFile then
            ' returns the degra colour first and the carta ones after, because it follows file
            ' order rather than the order of lista.
            For i As Integer = 0 To lista.Count - 1
                ' A CutType whose enum value matches none of these cases is written to no file, so
                ' that colour is not saved.
                Select Case GeEnumtCode(lista(i).CutType)
                    Case TypeOfCut.degra
                        ' Each case appends one line to its cut type's file. The file names must
                        ' match the ones ReadFromFile opens for the same cut type.
                        IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\PenBlack.ini", lista(i).ColorCode.ToString & vbCrLf)
                    Case TypeOfCut.carta
                        IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\PenRed.ini", lista(i).ColorCode.ToString & vbCrLf)
                    Case TypeOfCut.cartaL
                        IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\PenGreen.ini", lista(i).ColorCode.ToString & vbCrLf)
                    Case TypeOfCut.CICLO1
                        IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\PenBlue.ini", lista(i).ColorCode.ToString & vbCrLf)
                    Case TypeOfCut.targa
                        IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\PenYellow.ini", lista(i).ColorCode.ToString & vbCrLf)
                    Case TypeOfCut.paraurti
                        IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\PenBrown.ini", lista(i).ColorCode.ToString & vbCrLf)
                    Case TypeOfCut.solapp
                        IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\PenCyan.ini", lista(i).ColorCode.ToString & vbCrLf)
                    Case TypeOfCut.mensola
                        IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\PenMagenta.ini", lista(i).ColorCode.ToString & vbCrLf)
                    Case TypeOfCut.cappello
                        IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\PenOrange.ini", lista(i).ColorCode.ToString & vbCrLf)
                    Case TypeOfCut.tondino
                        IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\PenPink.ini", lista(i).ColorCode.ToString & vbCrLf)
                    Case TypeOfCut.CICLO3
                        IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\PenIndigo.ini", lista(i).ColorCode.ToString & vbCrLf)
                    Case TypeOfCut.CICLO4
                        IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\PenViolet.ini", lista(i).ColorCode.ToString & vbCrLf)
                    Case TypeOfCut.CICLO5
                        IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\PenGray.ini", lista(i).ColorCode.ToString & vbCrLf)
                    Case TypeOfCut.CICLO6
                        IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\PenRed2.ini", lista(i).ColorCode.ToString & vbCrLf)
                End Select
            Next
        End If
    End Sub
End Class
