' Stores the mapping from colours to cut types as plain-text files beside the executable, with one
' colour per line. ReadFromFile and WriteToFile use the same fixed set of file names. Crop-mark
' mode uses a single file with no cut type. Pen mode uses one file per cut type, so the file a
' colour sits in decides its cut type. WriteToFile deletes the chosen mode's files and appends
' each entry to the file for its cut type, so a later ReadFromFile returns the saved colours
' grouped in file order rather than in saved order.
Imports System.IO
Imports System.Windows.Media
Imports VStudioClass

Public Class Colori
    ''' <summary>
    ''' Display name of the cut type. WriteToFile turns it back into an enum code through
    ''' Utility.GeEnumtCode to pick the target file, and ReadFromFile leaves it empty in crop-mark
    ''' mode.
    ''' </summary>
    Private _CutType As String
    ''' <summary>
    ''' WPF colour, written out with Color.ToString and parsed back through Utility.Hex2RGB.
    ''' </summary>
    Private _ColorCode As Color

    Public Property CutType() As String
        Get
            Return _CutType
        End Get
        Set(ByVal value As String)
            _CutType = value
        End Set
    End Property

    Public Property ColorCode() As Color
        Get
            Return Me._ColorCode
        End Get
        Set(ByVal value As Color)
            Me._ColorCode = value
        End Set
    End Property

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Builds the colour list for the chosen mode, turning each file line into one Colori. The list
    ''' keeps file order, then line order, so in pen mode the NOCUT colours come first and the
    ''' AGGRESSIVE_CUT colours last. A missing file adds nothing, and the result is an empty list
    ''' when no file of the mode exists.
    ''' </summary>
    Public Shared Function ReadFromFile(ModeCropMark As Boolean) As List(Of Colori)
        Dim retlista As New List(Of Colori)


        ' Reused for every line, but a new instance is created before each Add, so no two list
        ' entries share an object.
        Dim col As Colori
        If ModeCropMark Then
            ' Any exception, whether from a missing file or from Hex2RGB rejecting a line, ends
            ' only this file's loop. Colours already added from earlier lines of the file stay in
            ' the list.
            Try
                For Each l In IO.File.ReadAllLines(My.Application.Info.DirectoryPath & "\CropMarkColor.ini")
                    col = New Colori
                    ' Crop-mark colours carry no cut type, and WriteToFile's crop-mark branch
                    ' never reads CutType.
                    col.CutType = ""
                    col.ColorCode = Utility.Hex2RGB(l)
                    retlista.Add(col)
                Next
            Catch ex As Exception

            End Try
        Else

            ' Pen mode reads each cut type's file inside its own Try, so one unreadable file does
            ' not stop the files after it from loading.
            Try
                For Each l In IO.File.ReadAllLines(My.Application.Info.DirectoryPath & "\PenBlack.ini")
                    col = New Colori
                    ' The name stored here must be one that Utility.GeEnumtCode maps back to a
                    ' code handled in WriteToFile. Otherwise that save finds no matching case and
                    ' does not write the colour.
                    col.CutType = Utility.GetCutTypeName(EnumClass.TypeOfCut.NOCUT)
                    col.ColorCode = Utility.Hex2RGB(l)
                    retlista.Add(col)
                Next
            Catch ex As Exception

            End Try

            Try
                For Each l In IO.File.ReadAllLines(My.Application.Info.DirectoryPath & "\PenRed.ini")
                    col = New Colori
                    col.CutType = Utility.GetCutTypeName(EnumClass.TypeOfCut.CUTTING)
                    col.ColorCode = Utility.Hex2RGB(l)
                    retlista.Add(col)
                Next
            Catch ex As Exception

            End Try

            Try
                For Each l In IO.File.ReadAllLines(My.Application.Info.DirectoryPath & "\PenGreen.ini")
                    col = New Colori
                    col.CutType = Utility.GetCutTypeName(EnumClass.TypeOfCut.MARKING)
                    col.ColorCode = Utility.Hex2RGB(l)
                    retlista.Add(col)
                Next
            Catch ex As Exception

            End Try

            Try
                For Each l In IO.File.ReadAllLines(My.Application.Info.DirectoryPath & "\PenBlue.ini")
                    col = New Colori
                    col.CutType = Utility.GetCutTypeName(EnumClass.TypeOfCut.ENGRAVING)
                    col.ColorCode = Utility.Hex2RGB(l)
                    retlista.Add(col)
                Next
            Catch ex As Exception

            End Try

            Try
                For Each l In IO.File.ReadAllLines(My.Application.Info.DirectoryPath & "\PenYellow.ini")
                    col = New Colori
                    col.CutType = Utility.GetCutTypeName(EnumClass.TypeOfCut.COMPRA)
                    col.ColorCode = Utility.Hex2RGB(l)
                    retlista.Add(col)
                Next
            Catch ex As Exception

            End Try

            Try
                For Each l In IO.File.ReadAllLines(My.Application.Info.DirectoryPath & "\PenBrown.ini")
                    col = New Colori
                    col.CutType = Utility.GetCutTypeName(EnumClass.TypeOfCut.DRILL)
                    col.ColorCode = Utility.Hex2RGB(l)
                    retlista.Add(col)
                Next
            Catch ex As Exception

            End Try

            Try
                For Each l In IO.File.ReadAllLines(My.Application.Info.DirectoryPath & "\PenCyan.ini")
                    col = New Colori
                    col.CutType = Utility.GetCutTypeName(EnumClass.TypeOfCut.TAGLIO_INCIDE_AG_DISC)
                    col.ColorCode = Utility.Hex2RGB(l)
                    retlista.Add(col)
                Next
            Catch ex As Exception

            End Try

            Try
                For Each l In IO.File.ReadAllLines(My.Application.Info.DirectoryPath & "\PenMagenta.ini")
                    col = New Colori
                    col.CutType = Utility.GetCutTypeName(EnumClass.TypeOfCut.INCISIONE_AG_DISC)
                    col.ColorCode = Utility.Hex2RGB(l)
                    retlista.Add(col)
                Next
            Catch ex As Exception

            End Try

            Try
                For Each l In IO.File.ReadAllLines(My.Application.Info.DirectoryPath & "\PenOrange.ini")
                    col = New Colori
                    col.CutType = Utility.GetCutTypeName(EnumClass.TypeOfCut.ENGRAVING_INC_TG)
                    col.ColorCode = Utility.Hex2RGB(l)
                    retlista.Add(col)
                Next
            Catch ex As Exception

            End Try

            Try
                For Each l In IO.File.ReadAllLines(My.Application.Info.DirectoryPath & "\PenPink.ini")
                    col = New Colori
                    col.CutType = Utility.GetCutTypeName(EnumClass.TypeOfCut.OscillatingCut)
                    col.ColorCode = Utility.Hex2RGB(l)
                    retlista.Add(col)
                Next
            Catch ex As Exception

            End Try

            Try
                For Each l In IO.File.ReadAllLines(My.Application.Info.DirectoryPath & "\PenIndigo.ini")
                    col = New Colori
                    col.CutType = Utility.GetCutTypeName(EnumClass.TypeOfCut.INNER_CUT_SPONCES)
                    col.ColorCode = Utility.Hex2RGB(l)
                    retlista.Add(col)
                Next
            Catch ex As Exception

            End Try

            Try
                For Each l In IO.File.ReadAllLines(My.Application.Info.DirectoryPath & "\PenViolet.ini")
                    col = New Colori
                    col.CutType = Utility.GetCutTypeName(EnumClass.TypeOfCut.INNER_CUT_QUOTES)
                    col.ColorCode = Utility.Hex2RGB(l)
                    retlista.Add(col)
                Next
            Catch ex As Exception

            End Try

            Try
                For Each l In IO.File.ReadAllLines(My.Application.Info.DirectoryPath & "\PenGray.ini")
                    col = New Colori
                    col.CutType = Utility.GetCutTypeName(EnumClass.TypeOfCut.CHAMFER)
                    col.ColorCode = Utility.Hex2RGB(l)
                    retlista.Add(col)
                Next
            Catch ex As Exception

            End Try

            Try
                ' PenRed2.ini is read last, so AGGRESSIVE_CUT colours end the returned list.
                For Each l In IO.File.ReadAllLines(My.Application.Info.DirectoryPath & "\PenRed2.ini")
                    col = New Colori
                    col.CutType = Utility.GetCutTypeName(EnumClass.TypeOfCut.AGGRESSIVE_CUT)
                    col.ColorCode = Utility.Hex2RGB(l)
                    retlista.Add(col)
                Next
            Catch ex As Exception

            End Try
        End If

        ' Never Nothing. Because failures are swallowed, a caller cannot tell a missing file from
        ' an empty one.
        Return retlista
    End Function
    ''' <summary>
    ''' Overwrites the files of one mode with the given list and leaves the other mode's files
    ''' untouched. No exception is caught here, so a failing delete or append reaches the caller,
    ''' possibly after some files have already been deleted or partly rewritten.
    ''' </summary>
    Public Shared Sub WriteToFile(ByVal lista As List(Of Colori), ByVal ModeCropMark As Boolean)

        If ModeCropMark Then
            ' Deleting first turns the appends below into a full rewrite. File.Delete does not
            ' fail when the file is absent, so a first save also works. With an empty list the
            ' file is simply removed, and ReadFromFile then returns no crop-mark colours.
            File.Delete(My.Application.Info.DirectoryPath & "\CropMarkColor.ini")
            For i = 0 To lista.Count - 1
                ' Each colour is written as its Color.ToString text, which for a WPF Color is a
                ' #AARRGGBB string, followed by a line break. ReadAllLines yields no empty element
                ' for the final break, so reading back gives one entry per saved colour.
                File.AppendAllText(My.Application.Info.DirectoryPath & "\CropMarkColor.ini", lista(i).ColorCode.ToString & vbNewLine)
            Next
        Else


            ' Every pen file is removed before any is written. A cut type with no colours in the
            ' list therefore ends up with no file at all instead of keeping its old lines.
            File.Delete(My.Application.Info.DirectoryPath & "\PenBlack.ini")
            File.Delete(My.Application.Info.DirectoryPath & "\PenRed.ini")
            File.Delete(My.Application.Info.DirectoryPath & "\PenGreen.ini")
            File.Delete(My.Application.Info.DirectoryPath & "\PenBlue.ini")
            File.Delete(My.Application.Info.DirectoryPath & "\PenYellow.ini")
            File.Delete(My.Application.Info.DirectoryPath & "\PenBrown.ini")
            File.Delete(My.Application.Info.DirectoryPath & "\PenCyan.ini")
            File.Delete(My.Application.Info.DirectoryPath & "\PenMagenta.ini")
            File.Delete(My.Application.Info.DirectoryPath & "\PenOrange.ini")
            File.Delete(My.Application.Info.DirectoryPath & "\PenPink.ini")
            File.Delete(My.Application.Info.DirectoryPath & "\PenIndigo.ini")
            File.Delete(My.Application.Info.DirectoryPath & "\PenViolet.ini")
            File.Delete(My.Application.Info.DirectoryPath & "\PenGray.ini")
            File.Delete(My.Application.Info.DirectoryPath & "\PenRed2.ini")
            ' Each AppendAllText call opens, writes and closes its file, and creates the file on
            ' the first colour of that cut type.
            For i = 0 To lista.Count - 1

                ' Converts the cut-type name back to its enum code. An entry whose code matches
                ' none of the cases below is written nowhere, so it is missing on the next read.
                Select Case Utility.GeEnumtCode(lista.Item(i).CutType)
                    Case EnumClass.TypeOfCut.NOCUT
                        File.AppendAllText(My.Application.Info.DirectoryPath & "\PenBlack.ini", lista.Item(i).ColorCode.ToString & vbNewLine)
                    Case EnumClass.TypeOfCut.CUTTING
                        File.AppendAllText(My.Application.Info.DirectoryPath & "\PenRed.ini", lista.Item(i).ColorCode.ToString & vbNewLine)
                    Case EnumClass.TypeOfCut.MARKING
                        File.AppendAllText(My.Application.Info.DirectoryPath & "\PenGreen.ini", lista.Item(i).ColorCode.ToString & vbNewLine)
                    Case EnumClass.TypeOfCut.ENGRAVING
                        File.AppendAllText(My.Application.Info.DirectoryPath & "\PenBlue.ini", lista.Item(i).ColorCode.ToString & vbNewLine)
                    Case EnumClass.TypeOfCut.COMPRA
                        File.AppendAllText(My.Application.Info.DirectoryPath & "\PenYellow.ini", lista.Item(i).ColorCode.ToString & vbNewLine)
                    Case EnumClass.TypeOfCut.DRILL
                        File.AppendAllText(My.Application.Info.DirectoryPath & "\PenBrown.ini", lista.Item(i).ColorCode.ToString & vbNewLine)
                    Case EnumClass.TypeOfCut.TAGLIO_INCIDE_AG_DISC
                        File.AppendAllText(My.Application.Info.DirectoryPath & "\PenCyan.ini", lista.Item(i).ColorCode.ToString & vbNewLine)
                    Case EnumClass.TypeOfCut.INCISIONE_AG_DISC
                        File.AppendAllText(My.Application.Info.DirectoryPath & "\PenMagenta.ini", lista.Item(i).ColorCode.ToString & vbNewLine)
                    Case EnumClass.TypeOfCut.ENGRAVING_INC_TG
                        File.AppendAllText(My.Application.Info.DirectoryPath & "\PenOrange.ini", lista.Item(i).ColorCode.ToString & vbNewLine)
                    Case 10
                        File.AppendAllText(My.Application.Info.DirectoryPath & "\PenPink.ini", lista.Item(i).ColorCode.ToString & vbNewLine)
                    Case EnumClass.TypeOfCut.INNER_CUT_SPONCES
                        File.AppendAllText(My.Application.Info.DirectoryPath & "\PenIndigo.ini", lista.Item(i).ColorCode.ToString & vbNewLine)
                    Case EnumClass.TypeOfCut.INNER_CUT_QUOTES
                        File.AppendAllText(My.Application.Info.DirectoryPath & "\PenViolet.ini", lista.Item(i).ColorCode.ToString & vbNewLine)
                    Case EnumClass.TypeOfCut.CHAMFER
                        File.AppendAllText(My.Application.Info.DirectoryPath & "\PenGray.ini", lista.Item(i).ColorCode.ToString & vbNewLine)
                    Case EnumClass.TypeOfCut.AGGRESSIVE_CUT
                        File.AppendAllText(My.Application.Info.DirectoryPath & "\PenRed2.ini", lista.Item(i).ColorCode.ToString & vbNewLine)

                End Select
            Next


        End If
    End Sub

End Class
