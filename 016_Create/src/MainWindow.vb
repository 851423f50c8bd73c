' Builds vector text from glyph files, keeps a bounded list of undo snapshots, and spaces the
' current selection evenly. SelnovelFontText reads one .ff file per character from a font folder
' under the settings path. It joins their polylines into a single PathGeometry and moves a
' horizontal offset forward after each glyph. addStepToUndoRedoList rebuilds the global
' Passepartout and its elements into a new object and stores it in a list capped at MaxUndoRedo
' entries. SpaziaFigure sorts the selection and moves each element a fixed gap past the one before
' it. It then restores the selection and refreshes the position boxes and the interface.
Imports System.IO
Imports System.IO.IsolatedStorage
Imports System.Windows
Imports System.Windows.Markup
Imports System.Windows.Ink
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports VStudio.iniFile
Imports VectorEngine.CutFile
Imports VectorEngine.Screenlayer
Imports VectorEngine.msg
Imports VectorEngine.Mes
Imports pco
Imports VectorEngine.OneCutFiles
Imports VectorEngine.CutFileToPolyline
Imports VectorEngine.PathFile
Imports VectorEngine.CreateBitmap
Imports System.Security.AccessControl
Imports VectorEngine.ReorderPath
Imports VStudioClass.EnumClass
Imports VectorEngine.CrnFile
Imports System.Windows.Threading
Imports System.Windows.Shell
Imports MyTextBox
Imports filexml
Imports System.Printing


Partial Public Class MainWindow
    Inherits System.Windows.Window
#Region "variabili"


#End Region
#Region "FUNZIONI ZONA"
    ''' <summary>
    ''' extraX is added to the X of every point of the current glyph, so characters are laid out
    ''' left to right. A character whose file is not found adds no outline and does not move extraX.
    ''' </summary>
    Private Function SelnovelFontText(ByVal t As String, ByVal font As String) As PathGeometry
        Dim extraX As Single

        Dim path As String

        Dim myFind As Integer

        Dim myCar As String

        Dim isSpace As Boolean = False

        ' sB is 5 mm in the program's units. It is the gap after each glyph, and three times it is
        ' the width of a space.
        Dim sB As Double = FunzioniGeneriche.ConvertUM("mm", 5)

        Dim letto As String

        Dim newgeo As New PathGeometry()
        Dim ScaleFactorDxf As Single = VariabiliGlobali.VSettings.ConvertFactor * VariabiliGlobali.VSettings.RatioPLTUI

        ' Mid and Len are 1-based, so myFind runs from 1 to the length of t. An empty string
        ' returns an empty geometry.
        For myFind = 1 To Len(t)

            myCar = Mid(t, myFind, 1)

            ' A space (code 32) loads no file and only advances extraX by 3 * sB, which is 15 mm.
            If Asc(myCar) = 32 Then
                extraX += 3 * CSng(sB)
                isSpace = True
            Else
                isSpace = False
                Select Case myCar
                    Case """"
                        path = "apici.ff"
                    Case "!"
                        path = "escl.ff"
                    Case "$"
                        path = "dollar.ff"
                    Case "%"
                        path = "perc.ff"
                    Case "&"
                        path = "ec.ff"
                    Case "/"
                        path = "slash.ff"
                    Case "("
                        path = "open.ff"
                    Case ")"
                        path = "close.ff"
                    Case "="
                        path = "uguale.ff"
                    Case "?"
                        path = "int.ff"
                    Case "€"
                        path = "euro.ff"
                    Case "+"
                        path = "plus.ff"
                    Case "'"
                        path = "apice.ff"
                    Case "@"
                        path = "at.ff"
                    Case "#"
                        path = "canc.ff"
                    Case ","
                        path = "comma.ff"
                    Case ";"
                        path = "pv.ff"
                    Case ":"
                        path = "2p.ff"
                    Case "."
                        path = "dot.ff"
                    Case "-"
                        path = "minus.ff"
                    Case "_"
                        path = "und.ff"
                    Case "<"
                        path = "min.ff"
                    Case ">"
                        path = "mag.ff"

                    Case "£"
                        path = "£.ff"
                    Case "æ"
                        path = "ae.ff"
                    Case "Æ"
                        path = "ae_U.ff"
                    Case "ø"
                        path = "os.ff"
                    Case "Ø"
                        path = "os_U.ff"
                    Case "å"
                        path = "ap.ff"
                    Case "Å"
                        path = "ap_U.ff"

                    Case Else

                        ' Uppercase ASCII letters get a "_U" suffix, so "A" reads A_U.ff. Digits
                        ' and lowercase letters use the character itself, so "a" reads a.ff. Every
                        ' other unlisted character gets the name xxxxx.
                        If Asc(myCar) >= 65 And Asc(myCar) <= 90 Then
                            path = myCar + "_U.ff"
                        ElseIf (Asc(myCar) >= 48 And Asc(myCar) <= 57) Or (Asc(myCar) >= 97 And Asc(myCar) <= 122) Then
                            path = myCar + ".ff"
                        Else
                            path = "xxxxx"
                        End If

                End Select
            End If

            If isSpace = False Then

                ' SL_ fonts load from singlelinefonts, all others from selnovelfonts, each in a
                ' folder named after the font.
                If font.StartsWith("SL_") = True Then
                    path = VariabiliGlobali.PathSettings + "\fonts\singlelinefonts\" + font + "\" + path
                Else
                    path = VariabiliGlobali.PathSettings + "\fonts\selnovelfonts\" + font + "\" + path
                End If

                ' If the file is not there, nothing is drawn and extraX is not updated, so the
                ' next glyph starts at the same offset.
                If System.IO.File.Exists(path) Then

                    Dim fileID As Integer = FreeFile()
                    FileOpen(fileID, path, OpenMode.Input)
                    ' A file can hold several figures, each between a <begin> line and an <end>
                    ' line. Each pass of this loop reads one figure into its own PathFigure.
                    While (EOF(fileID) = False)
                        letto = ""
                        While letto <> "<begin>"
                            letto = LineInput(fileID)

                        End While

                        Dim pkk As New PathFigure

                        Dim X0, X1, X2, X3, X4, X5 As Double
                        Dim Y0, Y1, Y2, Y3, Y4, Y5 As Double

                        ' The four lines after <begin> are discarded, and the fifth holds the
                        ' start X.
                        letto = LineInput(fileID)
                        letto = LineInput(fileID)
                        letto = LineInput(fileID)
                        letto = LineInput(fileID)
                        letto = LineInput(fileID)

                        ' Each value is multiplied by 25.4 and then converted as millimetres, so
                        ' file values are read as inches: 0.5 becomes 12.7 mm before conversion.
                        X0 = FunzioniGeneriche.ConvertUM("mm", Val(letto) * 25.4)
                        letto = LineInput(fileID)
                        Y0 = FunzioniGeneriche.ConvertUM("mm", Val(letto) * 25.4)

                        ' The start point is kept in X1/Y1 so that the figure can be closed after
                        ' <end>.
                        X1 = X0
                        Y1 = Y0

                        pkk.StartPoint = New Point(X0 + extraX, Y0)
                        ' After the start point, X and Y lines come in pairs until <end>. Each
                        ' pair adds a straight segment shifted by extraX. Val gives 0 for text
                        ' that is not numeric.
                        While letto <> "<end>"

                            letto = LineInput(fileID)
                            If letto <> "<end>" Then
                                X2 = FunzioniGeneriche.ConvertUM("mm", Val(letto) * 25.4)
                                letto = LineInput(fileID)
                                Y2 = FunzioniGeneriche.ConvertUM("mm", Val(letto) * 25.4)
                                Dim LineSeg As New LineSegment(New Point(X2 + extraX, Y2), True)
                                pkk.Segments.Add(LineSeg)
                            End If

                        End While
                        ' Fonts not starting with SL_ get a last segment back to the start point,
                        ' which closes each outline. SL_ single-line fonts stay as open strokes.
                        If font.StartsWith("SL_") = False Then
                            Dim LineSeg As New LineSegment(New Point(X1 + extraX, Y1), True)
                            pkk.Segments.Add(LineSeg)
                        End If

                        newgeo.Figures.Add(pkk)
                    End While
                    FileClose(fileID)
                    ' The next glyph starts sB past the right edge of the whole geometry built so
                    ' far, not just this glyph. For example, a right edge of 40 with sB 5 gives
                    ' extraX 45.
                    extraX = newgeo.Bounds.Right + sB

                End If
            Else
                isSpace = False
            End If

        Next
        Return newgeo
    End Function
    ''' <summary>
    ''' Does nothing unless UNDO is on and MyPassP exists. Passing False keeps ActualUndoStep as it
    ''' is.
    ''' </summary>
    Private Sub addStepToUndoRedoList(Optional ByVal UpdateActualStep As Boolean = True)


        If VariabiliGlobali.UNDO = True Then
            If Not VariabiliGlobali.MyPassP Is Nothing Then
                ' Recording a new step clears the after-undo and after-redo flags. With
                ' UpdateActualStep, the current step index is set to -1000.
                AfterUndo = False
                AfterRedo = False
                If UpdateActualStep = True Then ActualUndoStep = -1000
                ' When the list holds MaxUndoRedo snapshots, each entry moves down one and the
                ' oldest at index 0 is overwritten. The new snapshot then replaces the last entry.
                If ListForUndoRedo.Count = MaxUndoRedo Then
                    ' With MaxUndoRedo 3 and the list [A,B,C], this loop gives [B,C,C], and the
                    ' new snapshot N then makes it [B,C,N].
                    For i = 0 To MaxUndoRedo - 2
                        ListForUndoRedo(i) = ListForUndoRedo(i + 1)
                    Next
                End If
                ' The snapshot has the same size as the live passepartout and is attached to
                ' CanvasPP. Its elements are new PassElement objects, not the live ones.
                Dim newPassp As New Passepartout(VariabiliGlobali.MyPassP.Width, VariabiliGlobali.MyPassP.Height)
                newPassp.MyCanvas = CanvasPP 'assegno al canvas
                For Each cel In VariabiliGlobali.MyPassP.PassElements
                    'copio il vecchio in uno nuovo
                    Dim newAperture As New List(Of Int16)
                    Dim newCutType As New List(Of EnumClass.TypeOfCut)
                    Dim newUtensileCode As New List(Of String)
                    With cel
                        ' Each aperture gives its layer, cut type and tool code to three lists at
                        ' the same index. These lists go to the PassElement constructor together
                        ' with a cloned template.
                        For i = 0 To .Apertures.Count - 1
                            newAperture.Add(.Apertures(i).Layer)
                            newCutType.Add(.Apertures(i).CutType)
                            newUtensileCode.Add(.Apertures(i).UtensileCode)
                        Next
                        'crea un nuovo element
                        Dim newPasselemnt As New PassElement(.ObjTemplate.clone, newAperture, newCutType, newUtensileCode)

                        newPasselemnt.RotationAngle = cel.RotationAngle
                        newPasselemnt.InfoLabel = cel.InfoLabel
                        newPasselemnt.CutIndex = cel.CutIndex
                        newPasselemnt.OvalOvercut = cel.OvalOvercut
                        ' The new element gets its own Groups list, and the entries are added as
                        ' they are.
                        For i = 0 To .Groups.Count - 1
                            newPasselemnt.Groups.Add(cel.Groups(i))
                        Next
                        Dim newPPG As New List(Of PathGeometry)
                        newPassp.PassElements.Add(newPasselemnt)
                    End With

                Next
                ' At capacity, the last slot, already shifted down, takes the snapshot. Below
                ' capacity the snapshot is appended, so the count stops at MaxUndoRedo.
                If ListForUndoRedo.Count = MaxUndoRedo Then
                    ListForUndoRedo(MaxUndoRedo - 1) = newPassp
                Else
                    ListForUndoRedo.Add(newPassp)
                End If
            End If
        End If

    End Sub


    ''' <summary>
    ''' x &gt; 0 spaces the elements horizontally with gap x, and y &gt; 0 spaces them vertically
    ''' with gap y. Both passes can run in one call, and a zero or negative value skips that
    ''' direction.
    ''' </summary>
    Private Sub SpaziaFigure(ByVal x As Double, ByVal y As Double)

        ' The selection is copied first because sorting reorders selectedElements and DeselectAll
        ' empties it. The copy is used later to reselect in the original order.
        Dim old As New List(Of UIElement)
        For Each el As System.Windows.UIElement In VariabiliGlobali.selectedElements
            old.Add(el)
        Next

        Dim x1, y1 As Double


        If VariabiliGlobali.VSettings.ReferencedLayer = "Top" Then

            Dim xc As Double = (MultiSelectBoundReal(False).Right + MultiSelectBoundReal(False).Left) / 2
            Dim yc As Double = (MultiSelectBoundReal(False).Top + MultiSelectBoundReal(False).Bottom) / 2
        Else

            Dim xc As Double = (MultiSelectBottomBoundReal(False).Right + MultiSelectBottomBoundReal(False).Left) / 2
            Dim yc As Double = (MultiSelectBottomBoundReal(False).Top + MultiSelectBottomBoundReal(False).Bottom) / 2
        End If


        If x > 0 Then
            ' After sorting by left edge, element 0 stays where it is. Each later element is
            ' measured against the previous one, which the prior iteration has already moved.
            VariabiliGlobali.selectedElements.Sort(Function(ui1, ui2) DrGr(ui1).Bounds.Left.CompareTo(DrGr(ui2).Bounds.Left))
            For i = 1 To VariabiliGlobali.selectedElements.Count - 1

                Dim PrevBound As Rect
                Dim ActualBound As Rect
                If VariabiliGlobali.VSettings.ReferencedLayer = "Top" Then
                    PrevBound = MultiSelectBoundRealFromList(GetListPassElementInUiElement(VariabiliGlobali.selectedElements(i - 1)))
                    ActualBound = MultiSelectBoundRealFromList(GetListPassElementInUiElement(VariabiliGlobali.selectedElements(i)))
                    ' On the Top layer, the left edge goes to the previous right edge plus x and
                    ' the top is kept: previous right 100 with gap 5 gives 105. Format rounds to
                    ' the configured format string, and the text is converted back to Double.
                    x1 = Format(PrevBound.Right + x, VariabiliGlobali.VSettings.FormatString)
                    y1 = Format(ActualBound.Top, VariabiliGlobali.VSettings.FormatString)

                Else
                    PrevBound = MultiSelectBottomBoundRealFromList(GetListPassElementInUiElement(VariabiliGlobali.selectedElements(i - 1)))
                    ActualBound = MultiSelectBottomBoundRealFromList(GetListPassElementInUiElement(VariabiliGlobali.selectedElements(i)))
                    Dim ActualBound2 As Rect = MultiSelectBoundRealFromList(GetListPassElementInUiElement(VariabiliGlobali.selectedElements(i)))
                    ' On the other layer, the gap is measured between bottom-layer bounds, and the
                    ' point is shifted by the offset between this element's bottom and main
                    ' bounds. Previous bottom right 100, x 5, bottom left 12 and main left 10 give
                    ' 103. y1 reduces to the main bound's top.
                    x1 = Format(PrevBound.Right + x - (ActualBound.Left - ActualBound2.Left), VariabiliGlobali.VSettings.FormatString)
                    y1 = Format(ActualBound.Top - (ActualBound.Top - ActualBound2.Top), VariabiliGlobali.VSettings.FormatString)

                End If
                PosizionaUiEl(VariabiliGlobali.selectedElements(i), New Point(x1, y1))
            Next
        End If

        If y > 0 Then
            ' With x at 0 or -1, the elements are sorted by bottom edge, largest first. When the
            ' horizontal pass ran, its left-to-right order is kept.
            If x = 0 Or x = -1 Then
                VariabiliGlobali.selectedElements.Sort(Function(ui1, ui2) DrGr(ui2).Bounds.Bottom.CompareTo(DrGr(ui1).Bounds.Bottom))
            End If
            For i = 1 To VariabiliGlobali.selectedElements.Count - 1

                Dim PrevBound As Rect
                Dim ActualBound As Rect

                If VariabiliGlobali.VSettings.ReferencedLayer = "Top" Then
                    PrevBound = MultiSelectBoundRealFromList(GetListPassElementInUiElement(VariabiliGlobali.selectedElements(i - 1)))
                    ActualBound = MultiSelectBoundRealFromList(GetListPassElementInUiElement(VariabiliGlobali.selectedElements(i)))
                    x1 = Format(ActualBound.Left, VariabiliGlobali.VSettings.FormatString)
                    ' The top goes to the previous bottom plus y, and the left edge is kept.
                    y1 = Format(PrevBound.Bottom + y, VariabiliGlobali.VSettings.FormatString)
                Else
                    Dim PrevBound2 = MultiSelectBottomBoundRealFromList(GetListPassElementInUiElement(VariabiliGlobali.selectedElements(i - 1)))
                    Dim ActualBound2 = MultiSelectBottomBoundRealFromList(GetListPassElementInUiElement(VariabiliGlobali.selectedElements(i)))
                    Dim ActualBound3 = MultiSelectBoundRealFromList(GetListPassElementInUiElement(VariabiliGlobali.selectedElements(i)))
                    ' x1 reduces to the main bound's left edge. y1 applies the bottom-layer gap,
                    ' corrected by the offset between the bottom and main tops.
                    x1 = Format(ActualBound2.Left - (ActualBound2.Left - ActualBound3.Left), VariabiliGlobali.VSettings.FormatString)
                    y1 = Format(PrevBound2.Bottom + y - (ActualBound2.Top - ActualBound3.Top), VariabiliGlobali.VSettings.FormatString)
                End If

                PosizionaUiEl(VariabiliGlobali.selectedElements(i), New Point(x1, y1))
            Next
        End If

        ' Reselecting from the saved copy rebuilds the selection after the moves, so the bounds
        ' below cover the new positions.
        DeselectAll()

        For Each el As System.Windows.UIElement In old
            SelectUIElement(el, False)
        Next
        Dim ULX, ULY As Double
        ' The upper-left corner of the restored selection is written into the position boxes of
        ' the active layer. updPosY_ButtonClick is then called with no event arguments.
        If VariabiliGlobali.VSettings.ReferencedLayer = "Top" Then
            ULX = MultiSelectBoundReal(False).Left
            ULY = MultiSelectBoundReal(False).Top
            updPosX.Text = ULX
            updPosY.Text = ULY
        Else
            ULX = MultiSelectBottomBoundReal(False).Left
            ULY = MultiSelectBottomBoundReal(False).Top
            updPosXBottom.Text = ULX
            updPosYBottom.Text = ULY
        End If
        updPosY_ButtonClick(Me, Nothing)

        SetZindex()
        AggiornaInterfaccia()


    End Sub
#End Region

End Class
