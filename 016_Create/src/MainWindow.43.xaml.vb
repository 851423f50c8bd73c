' Main-window handlers for editing pass elements and window settings. SplitText replaces the
' selected text pass element with one pass element per visible character, placing each glyph where
' it sat in the original geometry. It reads glyph figures from SelectedTest and apertures from
' SelectedPassElements(0), which it then removes. The other members swap opening or material width
' and height and reapply them, add a default opening size, keep a recent-files list of at most ten
' paths, and open the large V-groove form before drawing from it.
Imports WinForms = System.Windows.Forms
Imports System
Imports System.IO
Imports System.Xml.Serialization
Imports System.Windows
Imports System.Windows.Media
Imports VStudioClass.TypeExtensions
Imports VStudioClass
Imports System.Collections.Generic
Imports _0_WPFLibrary
Imports System.Windows.Controls
Imports System.Drawing
Imports System.Linq
Imports System.Windows.Documents
Imports Microsoft.Win32
Imports System.Drawing.Imaging
Imports System.Windows.Media.Effects
Imports System.Printing
Imports System.ComponentModel


Partial Public Class MainWindow
    Inherits Window


    Private Sub SplitText()

        ' An undo step is saved before anything changes. UNDO is held False while the elements are
        ' rebuilt and is set True again at the end of the method.
        addStepToUndoRedoList(True)
        UNDO = False
        ' Position and template geometry of the original element are refreshed before its settings
        ' are copied to the new elements.
        SelectedPassElements(0).UpdatePositionAndBounds()
        SelectedPassElements(0).UpdateTemplateGeometry()
        Dim lift As Boolean = SelectedPassElements(0).LiftBlade
        Dim idxcut As Integer = SelectedPassElements(0).CutIndex
        Dim oval As Double = SelectedPassElements(0).OvalOvercut
        Dim pos As System.Windows.Point = SelectedTest.Position
        Dim IW As Double = SelectedTest.InitialWidth
        Dim IH As Double = SelectedTest.InitialHeight
        Dim Fdim As Double = SelectedTest.DimensioneFont
        Dim Fname As String = SelectedTest.NomeFont
        Dim Ffam As Integer = SelectedTest.FontFamily
        Dim M As Integer = SelectedTest.InternalMode
        ' Leading spaces are removed so that T.First is the first visible character, for example "
        ' AB" becomes "AB". A text made only of spaces is kept as it is.
        Dim T As String = If(SelectedTest.Testo.Trim(" "c) = "", SelectedTest.Testo, SelectedTest.Testo.TrimStart(" "c))
        ' This is the ratio of current size to initial size, and it is applied to every new glyph
        ' so each one matches the stretched original. For example, a Width of 200 with an
        ' InitialWidth of 100 gives an X scale of 2.
        Dim Stransfor As New ScaleTransform(SelectedTest.Width / IW, SelectedTest.Height / IH)
        Dim Testo0 As Testo 'primo carattere
        Dim Testo1 As Testo
        Dim Testo2 As Testo 'carattere
        Dim ListT As New List(Of Testo)
        Dim Xprec As Double
        Dim MinY As Double
        Dim Yat As Double
        Dim APcount As Integer
        Dim Spessaspazio As Double
        Dim i As Integer

        ' When Ffam is 0, glyphs are built with the font-size constructor. Any other value builds
        ' them from SelnovelFontText geometry, and Ffam 2 also marks each new glyph as not
        ' Cuttable.
        If Ffam = 0 Then
            Testo0 = New Testo(Fdim, 0, 0, T.First.ToString, Fname, Ffam, M)
            MinY = 1000000

            ' The first character's figure count tells how many leading figures of the selected
            ' text's last geometry belong to it. The lowest Y among their start and segment points
            ' is its top edge. The For Each casts every segment to LineSegment, so any other
            ' segment type throws.
            For i = 0 To Testo0.pathgeo(Testo0.pathgeo.Count - 1).Figures.Count - 1
                MinY = Math.Min(MinY, SelectedTest.pathgeo(SelectedTest.pathgeo.Count - 1).Figures(i).StartPoint.Y)
                For Each seg As LineSegment In SelectedTest.pathgeo(SelectedTest.pathgeo.Count - 1).Figures(i).Segments
                    MinY = Math.Min(MinY, seg.Point.Y)
                Next
            Next

            ' Yat is the glyph's vertical offset from the text position, so each character keeps
            ' its own height in the line.
            Yat = MinY - pos.Y

            ListT.Add(New Testo(Fdim, pos.X, pos.Y + Yat, T.First.ToString, Fname, Ffam, M))
            ' APcount is the number of selected-geometry figures already matched to characters.
            ' The next character's figures start at this index.
            APcount = Testo0.pathgeo(Testo0.pathgeo.Count - 1).Figures.Count
        Else
            Dim PGParticola = SelnovelFontText(T.First.ToString, Fname)
            Testo0 = New Testo(PGParticola, 0, 0, 0, T.Substring(0, 1), Fname, Ffam, M)
            MinY = 1000000
            For i = 0 To Testo0.pathgeo(Testo0.pathgeo.Count - 1).Figures.Count - 1
                MinY = Math.Min(MinY, SelectedTest.pathgeo(SelectedTest.pathgeo.Count - 1).Figures(i).StartPoint.Y)
                For Each seg As LineSegment In SelectedTest.pathgeo(SelectedTest.pathgeo.Count - 1).Figures(i).Segments
                    MinY = Math.Min(MinY, seg.Point.Y)
                Next
            Next

            Yat = MinY - pos.Y

            ListT.Add(New Testo(PGParticola, 0, pos.X, pos.Y + Yat, T.First.ToString, Fname, Ffam, M))
            If Ffam = 2 Then
                ListT.Last.Cuttable = False
            End If
            APcount = Testo0.pathgeo(Testo0.pathgeo.Count - 1).Figures.Count
        End If

        'la scala è la stessa del testo precedente 
        ListT.Last.Scale(Stransfor)
        ' Xprec is the right edge of the last placed character. Each following character starts
        ' after it, plus the gap measured below.
        Xprec = pos.X + ListT.Last.PathGeo(ListT.Last.pathgeo.Count - 1).Bounds.Width

        ' idxC is a 1-based position. A space creates no element; its width ends up inside the gap
        ' of the next visible character.
        For idxC As Integer = 2 To T.Length
            If T.Substring(idxC - 1, 1) <> " " Then
                If Ffam = 0 Then

                    ' k walks back over spaces to the previous visible character, so
                    ' T.Substring(idxC - k, k) runs from that character to the current one. For "A
                    ' B" at idxC 3, k becomes 3 and the span is "A B". The walk stops because T
                    ' has no leading spaces.
                    Dim k As Integer = 2
                    Do While T.Substring(idxC - k, 1) = " "
                        k += 1
                    Loop
                    Testo0 = New Testo(Fdim, 0, 0, T.Substring(idxC - k, k), Fname, Ffam, M)
                    Testo1 = New Testo(Fdim, 0, 0, T.Substring(idxC - k, 1), Fname, Ffam, M)
                    Testo0.Scale(Stransfor)
                    Testo1.Scale(Stransfor)
                    Testo2 = New Testo(Fdim, 0, 0, T.Substring(idxC - 1, 1), Fname, Ffam, M)
                    Testo2.Scale(Stransfor)

                    MinY = 1000000
                    ' This is the same top-edge search as for the first character, over this
                    ' character's figures starting at APcount.
                    For i = APcount To APcount + Testo2.pathgeo(Testo2.pathgeo.Count - 1).Figures.Count - 1
                        MinY = Math.Min(MinY, SelectedTest.pathgeo(SelectedTest.pathgeo.Count - 1).Figures(i).StartPoint.Y)
                        For Each seg As LineSegment In SelectedTest.pathgeo(SelectedTest.pathgeo.Count - 1).Figures(i).Segments
                            MinY = Math.Min(MinY, seg.Point.Y)
                        Next
                    Next

                    Yat = MinY - pos.Y

                    ' The gap is the span's width minus the widths of the previous and current
                    ' characters alone, which leaves the spaces and spacing between them. For
                    ' example, a span of 30 with widths 10 and 12 gives 8.
                    Spessaspazio = Testo0.pathgeo(Testo0.pathgeo.Count - 1).Bounds.Width - Testo1.pathgeo(Testo1.pathgeo.Count - 1).Bounds.Width - Testo2.pathgeo(Testo2.pathgeo.Count - 1).Bounds.Width
                    ListT.Add(New Testo(Fdim, Xprec + Spessaspazio, pos.Y + Yat, Testo2.Testo, Fname, Ffam, M))
                    ListT.Last.Scale(Stransfor)
                    APcount += Testo2.pathgeo(Testo2.pathgeo.Count - 1).Figures.Count

                Else

                    Dim PGParticola As PathGeometry
                    Dim k As Integer = 2
                    Do While T.Substring(idxC - k, 1) = " "
                        k += 1
                    Loop
                    ' Measurement works as in the branch above, but each piece's glyph geometry
                    ' comes from SelnovelFontText.
                    PGParticola = SelnovelFontText(T.Substring(idxC - k, k), Fname)
                    Testo0 = New Testo(PGParticola, Fdim, 0, 0, T.Substring(idxC - k, k), Fname, Ffam, M)
                    PGParticola = SelnovelFontText(T.Substring(idxC - k, 1), Fname)
                    Testo1 = New Testo(PGParticola, Fdim, 0, 0, T.Substring(idxC - k, 1), Fname, Ffam, M)
                    Testo0.Scale(Stransfor)
                    Testo1.Scale(Stransfor)
                    PGParticola = SelnovelFontText(T.Substring(idxC - 1, 1), Fname)
                    Testo2 = New Testo(PGParticola, Fdim, 0, 0, T.Substring(idxC - 1, 1), Fname, Ffam, M)
                    Testo2.Scale(Stransfor)
                    MinY = 1000000

                    For i = APcount To APcount + Testo2.pathgeo(Testo2.pathgeo.Count - 1).Figures.Count - 1
                        MinY = Math.Min(MinY, SelectedTest.pathgeo(SelectedTest.pathgeo.Count - 1).Figures(i).StartPoint.Y)
                        For Each seg As LineSegment In SelectedTest.pathgeo(SelectedTest.pathgeo.Count - 1).Figures(i).Segments
                            MinY = Math.Min(MinY, seg.Point.Y)
                        Next
                    Next

                    Yat = MinY - pos.Y

                    Spessaspazio = Testo0.pathgeo(Testo0.pathgeo.Count - 1).Bounds.Width - Testo1.pathgeo(Testo1.pathgeo.Count - 1).Bounds.Width - Testo2.pathgeo(Testo2.pathgeo.Count - 1).Bounds.Width
                    PGParticola = SelnovelFontText(T.ElementAt(idxC - 1), Fname)
                    ListT.Add(New Testo(PGParticola, Fdim, Xprec + Spessaspazio, pos.Y + Yat, T.Substring(idxC - 1, 1), Fname, Ffam, M))
                    ListT.Last.Scale(Stransfor)
                    If Ffam = 2 Then
                        ListT.Last.Cuttable = False
                    End If
                    APcount += Testo2.pathgeo(Testo2.pathgeo.Count - 1).Figures.Count

                End If

                ' Xprec moves past the gap and then past the new character's width.
                Xprec += Spessaspazio
                Xprec += ListT.Last.PathGeo(ListT.Last.pathgeo.Count - 1).Bounds.Width
            End If
        Next

        'cancella oggetto selezionato
        CanvasPP.Children.Remove(selectedElement)

        'inserisce i nuovi caratteri
        Dim DXF = SelectedPassElements(0).Apertures(0).Layer
        ' The original element is removed from the pass list, but SelectedPassElements(0) is still
        ' read below for its apertures.
        MyPassP.PassElements.Remove(SelectedPassElements(0))
        For i = 0 To ListT.Count - 1
            Dim Layers As New List(Of Short)
            ' A character with two geometries takes the values of both apertures. A character with
            ' one geometry takes the second aperture when the original had two, otherwise the
            ' first. The layer, cut type and tool code lists all follow this rule.
            If ListT(i).PathGeo.Count = 2 Then
                Layers.Add(SelectedPassElements(0).Apertures(0).Layer)
                Layers.Add(SelectedPassElements(0).Apertures(1).Layer)
            ElseIf SelectedPassElements(0).Apertures.Count = 2 Then
                Layers.Add(SelectedPassElements(0).Apertures(1).Layer)
            Else
                Layers.Add(SelectedPassElements(0).Apertures(0).Layer)
            End If
            Dim cutTypes As New List(Of EnumClass.TypeOfCut)

            If ListT(i).PathGeo.Count = 2 Then
                cutTypes.Add(SelectedPassElements(0).Apertures(0).CutType)
                cutTypes.Add(SelectedPassElements(0).Apertures(1).CutType)
            ElseIf SelectedPassElements(0).Apertures.Count = 2 Then
                cutTypes.Add(SelectedPassElements(0).Apertures(1).CutType)
            Else
                cutTypes.Add(SelectedPassElements(0).Apertures(0).CutType)
            End If
            Dim UtCodes As New List(Of String)
            If ListT(i).PathGeo.Count = 2 Then
                UtCodes.Add(SelectedPassElements(0).Apertures(0).UtensileCode)
                UtCodes.Add(SelectedPassElements(0).Apertures(1).UtensileCode)
            ElseIf SelectedPassElements(0).Apertures.Count = 2 Then
                UtCodes.Add(SelectedPassElements(0).Apertures(1).UtensileCode)
            Else
                UtCodes.Add(SelectedPassElements(0).Apertures(0).UtensileCode)
            End If
            Dim Pass As New PassElement(ListT(i), Layers, cutTypes, UtCodes)
            ' Blade lift, cut index and oval overcut are copied from the original so each
            ' character cuts with the same settings.
            Pass.LiftBlade = lift
            Pass.CutIndex = idxcut
            Pass.OvalOvercut = oval
            'disegna il testo
            Pass.Draw(CanvasPP, updMatW.Text, updMatH.Text, VSettings.ShowPelLabel, True)
            Pass.UpdatePositionAndBounds()
            Pass.UpdateTemplateGeometry()
            MyPassP.PassElements.Add(Pass)
        Next
        DeselectAll()
        AggiornaInterfaccia()
        SetZindex()

        UNDO = True

    End Sub


    Private Sub cmdSplitText_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdSplitText.Click
        SplitText()
    End Sub

    Private Sub addLocalDefaultOpenSize(sender As Object, e As RoutedEventArgs)
        ' The text is converted to Double implicitly, so text that is not numeric throws.
        Dim w As Double = updOpeningW.Text
        Dim h As Double = updOpeningH.Text
        Dim nsize As New DefaultSizes
        nsize.Description = w & " X " & h
        nsize.SizeX = w
        nsize.SizeY = h
        nsize.IsDefault = True
        nsize.Um = VSettings.UM
        ' The default flag is cleared on every existing entry, so the new size is the only
        ' default.
        For Each F In DefaultOpeningSizes
            If F.IsDefault Then F.IsDefault = False
        Next
        DefaultOpeningSizes.Add(nsize)

        cboDefOpenSizes.Text = "Standard Sizes"
        cboDefOpenSizes.Items.Clear()
        ' The combo box is rebuilt, and the size of the default entry, which is the new one, is
        ' written back to the text boxes.
        For Each F In DefaultOpeningSizes
            cboDefOpenSizes.Items.Add(F.Description)
            If F.IsDefault Then
                updOpeningW.Text = F.SizeX
                updOpeningH.Text = F.SizeY
            End If
        Next

    End Sub

    Private Sub cmdSwapOpening_Click(sender As Object, e As RoutedEventArgs) Handles cmdSwapOpening.Click
        ' The swap is skipped only when the template code is V000 and the geometry is a line.
        ' Otherwise width and height are exchanged and reapplied through the width button handler.
        If SelectedPassElements(0).TemplateCode <> "V000" OrElse Not islinea(SelectedPassElements(0).ObjTemplate.pathgeo) Then
            Dim tmp As Double = updOpeningW.Text
            updOpeningW.Text = updOpeningH.Text
            updOpeningH.Text = tmp
            updOpeningW_ButtonClick(Me, Nothing)
        End If
    End Sub
    ''' <summary>
    ''' Material width and height are exchanged and reapplied through updMatW_ButtonClick.
    ''' </summary>
    Private Sub cmdSwapMat_Click(sender As Object, e As RoutedEventArgs) Handles cmdSwapMat.Click
        Dim tmp As Double = updMatW.Text
        updMatW.Text = updMatH.Text
        updMatH.Text = tmp
        updMatW_ButtonClick(Me, Nothing)
    End Sub

    Private Sub addTo10Recent(pathPassP As String)
        Dim tmparray As String()
        Dim newext As Integer
        Dim recent As String = PathSettings & "\Recents.dat"
        ' The file is created empty on first use so the reads below find it.
        If Not File.Exists(recent) Then
            File.AppendAllText(recent, "")
        End If
        ReDim tmparray(File.ReadAllLines(recent).Count)
        tmparray = File.ReadAllLines(recent)
        ' Any earlier copy of the path is dropped from the old entries.
        tmparray = tmparray.Where(Function(s) s <> pathPassP).ToArray()
        ' The file is rewritten with the new path on the first line and older entries after it, so
        ' the list runs from newest to oldest.
        File.Delete(recent)
        File.AppendAllText(recent, pathPassP)
        ' At most nine old entries (indices 0 to 8) are kept, making ten in all. A path that is
        ' already in the list is removed from the old entries, so it appears only once.
        newext = 8
        ' With fewer than nine old entries, all of them are kept: three give newext 2, and an
        ' empty file gives -1 so the loop does not run.
        If tmparray.Count < 9 Then newext = tmparray.Count - 1
        For i As Integer = 0 To newext
            File.AppendAllText(recent, vbCrLf & tmparray(i))
        Next

    End Sub

    Private Sub cmdLargeVGroove_Click(sender As Object, e As RoutedEventArgs) Handles cmdLargeVGroove.Click
        Dim frm As New frmLarveVgroove
        ' The form is opened with zero values and template code S001, then passed to DrawLargeVG.
        frm.Open(0, 0, 0, 0, 0, "S001")
        DrawLargeVG(frm)
    End Sub


End Class
