''' <summary>
''' Keeps a colour palette in small text files beside the executable, one colour per line, with each
''' colour tagged by the name of a pen cut type. ReadFromFile builds the list. It reads one file per
''' pen, or a single crop-mark file, turns each line into a Color with Hex2RGB, and labels it
''' through GetCutTypeName. WriteToFile does the reverse: it deletes those files and appends each
''' colour's ToString text to the file chosen by mapping its CutType back through GeEnumtCode. The
''' file-to-pen pairing is written out in both methods, so the two tables must agree for a saved
''' colour to load again under the same cut type.
''' </summary>
Public Class Colori
    ''' <summary>
    ''' Holds the name returned by FunzioniGeneriche.GetCutTypeName, not the enum value, and
    ''' WriteToFile turns it back with GeEnumtCode to pick the target file. Crop-mark entries carry
    ''' an empty string.
    ''' </summary>
    Public Property CutType As String
    ''' <summary>
    ''' Saved with Color.ToString, which for a WPF Color gives #AARRGGBB text, and read back line by
    ''' line through FunzioniGrafiche.Hex2RGB.
    ''' </summary>
    Public Property ColorCode As Windows.Media.Color
    ''' <summary>
    ''' Parameterless so ReadFromFile can create an entry and then fill both properties.
    ''' </summary>
    Sub New()
    End Sub

    ''' <summary>
    ''' Returns a new list, which is empty if no file can be read. Entries follow the file order
    ''' Black, Red, Green, Blue, Yellow, Brown, Cyan, Magenta, Orange, Pink, Indigo, Violet, Gray,
    ''' Red2, which is not the TC_PEN number order, and within a file they follow line order.
    ''' </summary>
    Public Shared Function ReadFromFile(ModeCropMark As Boolean) As List(Of Colori)
        Dim l As New List(Of Colori)
        Dim c As Colori
        ' False reads the fourteen pen files and True reads only the crop-mark file.
        If Not ModeCropMark Then
            ' Each file has its own Try, so a missing or unreadable file skips only that pen.
            ' ReadAllLines reads the whole file before the loop, so a missing file adds nothing.
            ' If Hex2RGB throws on a line, colours from earlier lines of that file stay in the
            ' list and the remaining lines are dropped.
            Try
                ' Every line, including a blank one, is passed to Hex2RGB; how a blank line is
                ' handled is decided there.
                For Each line As String In IO.File.ReadAllLines(My.Application.Info.DirectoryPath & "\PenBlack.ini")
                    c = New Colori
                    ' The Black file maps to TC_PEN0, but pen numbers do not follow file order:
                    ' Red is TC_PEN4 and Brown is TC_PEN1. WriteToFile's Select Case uses the same
                    ' pairs.
                    c.CutType = FunzioniGeneriche.GetCutTypeName(VStudioClass.EnumClass.TypeOfCut.TC_PEN0)
                    c.ColorCode = FunzioniGrafiche.Hex2RGB(line)
                    l.Add(c)
                Next
            Catch ex As Exception

            End Try

            Try
                For Each line As String In IO.File.ReadAllLines(My.Application.Info.DirectoryPath & "\PenRed.ini")
                    c = New Colori
                    c.CutType = FunzioniGeneriche.GetCutTypeName(VStudioClass.EnumClass.TypeOfCut.TC_PEN4)
                    c.ColorCode = FunzioniGrafiche.Hex2RGB(line)
                    l.Add(c)
                Next
            Catch ex As Exception

            End Try

            Try
                For Each line As String In IO.File.ReadAllLines(My.Application.Info.DirectoryPath & "\PenGreen.ini")
                    c = New Colori
                    c.CutType = FunzioniGeneriche.GetCutTypeName(VStudioClass.EnumClass.TypeOfCut.TC_PEN6)
                    c.ColorCode = FunzioniGrafiche.Hex2RGB(line)
                    l.Add(c)
                Next
            Catch ex As Exception

            End Try

            Try
                For Each line As String In IO.File.ReadAllLines(My.Application.Info.DirectoryPath & "\PenBlue.ini")
                    c = New Colori
                    c.CutType = FunzioniGeneriche.GetCutTypeName(VStudioClass.EnumClass.TypeOfCut.TC_PEN3)
                    c.ColorCode = FunzioniGrafiche.Hex2RGB(line)
                    l.Add(c)
                Next
            Catch ex As Exception

            End Try

            Try
                For Each line As String In IO.File.ReadAllLines(My.Application.Info.DirectoryPath & "\PenYellow.ini")
                    c = New Colori
                    c.CutType = FunzioniGeneriche.GetCutTypeName(VStudioClass.EnumClass.TypeOfCut.TC_PEN7)
                    c.ColorCode = FunzioniGrafiche.Hex2RGB(line)
                    l.Add(c)
                Next
            Catch ex As Exception

            End Try

            Try
                For Each line As String In IO.File.ReadAllLines(My.Application.Info.DirectoryPath & "\PenBrown.ini")
                    c = New Colori
                    c.CutType = FunzioniGeneriche.GetCutTypeName(VStudioClass.EnumClass.TypeOfCut.TC_PEN1)
                    c.ColorCode = FunzioniGrafiche.Hex2RGB(line)
                    l.Add(c)
                Next
            Catch ex As Exception

            End Try

            Try
                For Each line As String In IO.File.ReadAllLines(My.Application.Info.DirectoryPath & "\PenCyan.ini")
                    c = New Colori
                    c.CutType = FunzioniGeneriche.GetCutTypeName(VStudioClass.EnumClass.TypeOfCut.TC_PEN9)
                    c.ColorCode = FunzioniGrafiche.Hex2RGB(line)
                    l.Add(c)
                Next
            Catch ex As Exception

            End Try

            Try
                For Each line As String In IO.File.ReadAllLines(My.Application.Info.DirectoryPath & "\PenMagenta.ini")
                    c = New Colori
                    c.CutType = FunzioniGeneriche.GetCutTypeName(VStudioClass.EnumClass.TypeOfCut.TC_PEN5)
                    c.ColorCode = FunzioniGrafiche.Hex2RGB(line)
                    l.Add(c)
                Next
            Catch ex As Exception

            End Try

            Try
                For Each line As String In IO.File.ReadAllLines(My.Application.Info.DirectoryPath & "\PenOrange.ini")
                    c = New Colori
                    c.CutType = FunzioniGeneriche.GetCutTypeName(VStudioClass.EnumClass.TypeOfCut.TC_PEN2)
                    c.ColorCode = FunzioniGrafiche.Hex2RGB(line)
                    l.Add(c)
                Next
            Catch ex As Exception

            End Try

            Try
                For Each line As String In IO.File.ReadAllLines(My.Application.Info.DirectoryPath & "\PenPink.ini")
                    c = New Colori
                    c.CutType = FunzioniGeneriche.GetCutTypeName(VStudioClass.EnumClass.TypeOfCut.TC_PEN10)
                    c.ColorCode = FunzioniGrafiche.Hex2RGB(line)
                    l.Add(c)
                Next
            Catch ex As Exception

            End Try

            Try
                For Each line As String In IO.File.ReadAllLines(My.Application.Info.DirectoryPath & "\PenIndigo.ini")
                    c = New Colori
                    c.CutType = FunzioniGeneriche.GetCutTypeName(VStudioClass.EnumClass.TypeOfCut.TC_PEN8)
                    c.ColorCode = FunzioniGrafiche.Hex2RGB(line)
                    l.Add(c)
                Next
            Catch ex As Exception

            End Try

            Try
                For Each line As String In IO.File.ReadAllLines(My.Application.Info.DirectoryPath & "\PenViolet.ini")
                    c = New Colori
                    c.CutType = FunzioniGeneriche.GetCutTypeName(VStudioClass.EnumClass.TypeOfCut.TC_PEN11)
                    c.ColorCode = FunzioniGrafiche.Hex2RGB(line)
                    l.Add(c)
                Next
            Catch ex As Exception

            End Try

            Try
                For Each line As String In IO.File.ReadAllLines(My.Application.Info.DirectoryPath & "\PenGray.ini")
                    c = New Colori
                    c.CutType = FunzioniGeneriche.GetCutTypeName(VStudioClass.EnumClass.TypeOfCut.TC_PEN12)
                    c.ColorCode = FunzioniGrafiche.Hex2RGB(line)
                    l.Add(c)
                Next
            Catch ex As Exception

            End Try

            ' Red2 pairs with TC_PEN13; a pen number with no file in this list is never loaded.
            Try
                For Each line As String In IO.File.ReadAllLines(My.Application.Info.DirectoryPath & "\PenRed2.ini")
                    c = New Colori
                    c.CutType = FunzioniGeneriche.GetCutTypeName(VStudioClass.EnumClass.TypeOfCut.TC_PEN13)
                    c.ColorCode = FunzioniGrafiche.Hex2RGB(line)
                    l.Add(c)
                Next
            Catch ex As Exception

            End Try

        Else
            ' Crop-mark mode reads only CropMarkColor.ini, with the same partial-failure behaviour
            ' as the pen files.
            Try
                For Each line As String In IO.File.ReadAllLines(My.Application.Info.DirectoryPath & "\CropMarkColor.ini")
                    c = New Colori
                    ' Crop-mark colours are not tied to a pen, and WriteToFile ignores CutType in
                    ' this mode.
                    c.CutType = ""
                    c.ColorCode = FunzioniGrafiche.Hex2RGB(line)
                    l.Add(c)
                Next
            Catch ex As Exception

            End Try
        End If

        Return l
    End Function

    ''' <summary>
    ''' Rewrites rather than merges: the target files are deleted first, then each colour is
    ''' appended on its own line. The files end up holding exactly the list's entries in list order,
    ''' duplicates included. Nothing here catches exceptions, so an IO error goes to the caller,
    ''' possibly after some files have already been deleted.
    ''' </summary>
    Public Shared Sub WriteToFile(lista As List(Of Colori), ModeCropMark As Boolean)
        If ModeCropMark Then
            ' File.Delete raises no error when the file is absent, so a first save works, and
            ' AppendAllText then creates the file. With an empty list the file stays deleted, and
            ' ReadFromFile later treats that as no colours.
            IO.File.Delete(My.Application.Info.DirectoryPath & "\CropMarkColor.ini")
            For i As Integer = 0 To lista.Count - 1
                IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\CropMarkColor.ini", lista(i).ColorCode.ToString & vbNewLine)
            Next
        Else
            ' All fourteen pen files are removed before any writing, even for pens with no colours
            ' in the list, so a pen whose colours were all removed loses its file.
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

            ' Example: an entry whose CutType is the name of TC_PEN4 is appended as one line to
            ' PenRed.ini. On the next ReadFromFile that line comes back as a Colori with the same
            ' CutType name.
            For i As Integer = 0 To lista.Count - 1
                ' A CutType whose code matches none of these cases is skipped without error. That
                ' colour is therefore missing after the next load.
                Select Case FunzioniGeneriche.GeEnumtCode(lista(i).CutType)
                    Case VStudioClass.EnumClass.TypeOfCut.TC_PEN0
                        IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\PenBlack.ini", lista(i).ColorCode.ToString & vbNewLine)

                    Case VStudioClass.EnumClass.TypeOfCut.TC_PEN4
                        IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\PenRed.ini", lista(i).ColorCode.ToString & vbNewLine)

                    Case VStudioClass.EnumClass.TypeOfCut.TC_PEN6
                        IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\PenGreen.ini", lista(i).ColorCode.ToString & vbNewLine)

                    Case VStudioClass.EnumClass.TypeOfCut.TC_PEN3
                        IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\PenBlue.ini", lista(i).ColorCode.ToString & vbNewLine)

                    Case VStudioClass.EnumClass.TypeOfCut.TC_PEN7
                        IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\PenYellow.ini", lista(i).ColorCode.ToString & vbNewLine)

                    Case VStudioClass.EnumClass.TypeOfCut.TC_PEN1
                        IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\PenBrown.ini", lista(i).ColorCode.ToString & vbNewLine)

                    Case VStudioClass.EnumClass.TypeOfCut.TC_PEN9
                        IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\PenCyan.ini", lista(i).ColorCode.ToString & vbNewLine)

                    Case VStudioClass.EnumClass.TypeOfCut.TC_PEN5
                        IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\PenMagenta.ini", lista(i).ColorCode.ToString & vbNewLine)

                    Case VStudioClass.EnumClass.TypeOfCut.TC_PEN2
                        IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\PenOrange.ini", lista(i).ColorCode.ToString & vbNewLine)

                    Case VStudioClass.EnumClass.TypeOfCut.TC_PEN10
                        IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\PenPink.ini", lista(i).ColorCode.ToString & vbNewLine)

                    Case VStudioClass.EnumClass.TypeOfCut.TC_PEN8
                        IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\PenIndigo.ini", lista(i).ColorCode.ToString & vbNewLine)

                    Case VStudioClass.EnumClass.TypeOfCut.TC_PEN11
                        IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\PenViolet.ini", lista(i).ColorCode.ToString & vbNewLine)

                    Case VStudioClass.EnumClass.TypeOfCut.TC_PEN12
                        IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\PenGray.ini", lista(i).ColorCode.ToString & vbNewLine)

                    Case VStudioClass.EnumClass.TypeOfCut.TC_PEN13
                        IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\PenRed2.ini", lista(i).ColorCode.ToString & vbNewLine)
                End Select
            Next
        End If
    End Sub
End Class
