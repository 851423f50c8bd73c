Imports System.Windows.Threading
Imports _0_WPFLibrary
Imports System.Windows
Imports System.Windows.Media
Imports System.IO.Ports
Imports System.Net.Sockets
Imports Microsoft.Win32
Imports WinForms = System.Windows.Forms
Imports System.Windows.Xps.Packaging
Imports System.Windows.Xps
Imports System.Printing
Imports System.Windows.Documents
Imports System.Security.Cryptography
Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region "Rebuild dell'oggetto senza cambio trasfo e secondo la distanza pre impostata negli update panel"

    ''' <summary>
    ''' Resizes template in place to W by H. It chooses between the panel distances and the
    ''' template's stored distances, computes the new origin p0x, p0y, and calls the type's own
    ''' Redraw. template is ByRef, but this method only calls Redraw on it and never assigns a new
    ''' object.
    ''' </summary>
    Public Sub ReBuildObjectTemplate(ByRef template As Object, Optional ByVal ConsiderOlDistances As Boolean = True, Optional PosX As Double = -1, Optional PosY As Double = -1, Optional W As Double = -1, Optional H As Double = -1, Optional ConsiderOldLayer As Boolean = False, Optional ByVal scala As ScaleTransform = Nothing)

        ' -1 is the "not given" sentinel. Both W and H must be -1 for the opening panels to be
        ' read. If only one is -1, that -1 is passed to Redraw as a real size.
        If W = -1 And H = -1 Then
            ' The Text is converted to Double implicitly, using the current culture's decimal
            ' separator. Text that is not a number throws InvalidCastException before anything is
            ' redrawn.
            W = updOpeningW.Text
            ' H is converted the same way as W. W and H are ByVal copies, so replacing them from
            ' the panels changes nothing the caller holds. If updOpeningH fails to convert, only
            ' the local W has changed and nothing has been redrawn.
            H = updOpeningH.Text
        End If

        ' pos is shared by every Case. Each Case that reads pos assigns it from the template's
        ' Position first, so its default (0, 0) never enters a formula. The Testo and V000 Cases
        ' do not use it.
        Dim pos As Point
        ' The type name is uppercased, so a class named Testo matches "TESTO". A type whose name
        ' matches no Case falls through, and nothing is redrawn and no error is raised.
        Select Case template.GetType.Name.ToUpper
            ' S001 is the base pattern that many of the Cases below repeat. e and n are chosen
            ' first, then the origin, then a single Redraw call.
            Case "S001"
                ' c is the same object as template, typed as S001 so that Position, Width and
                ' Height can be read directly. The later CType(template, S001) expressions act on
                ' this same object.
                Dim c As S001 = CType(template, S001)
                Dim e As List(Of Double) = New List(Of Double)
                ' By default the distances come from the panels. They are replaced below only when
                ' ConsiderOldLayer is True.
                e = RiempiListaDistanze()
                ' The layer count defaults to the active layers. It does not have to match e.Count
                ' + 1 unless ConsiderOldLayer replaces both.
                Dim n = NumeroLayerAttivi()
                ' When True, both the distances and the layer count come from the template itself,
                ' so the panels have no effect on this shape.
                If ConsiderOldLayer = True Then
                    ' Clear acts on the list RiempiListaDistanze returned, because e is only
                    ' repointed on the next line. Swapping these two lines would clear whatever
                    ' list Distances returns just before it is handed to Redraw.
                    e.Clear()
                    ' From here, e holds the reference the Distances getter returned, and that
                    ' reference is the distance list Redraw receives.
                    e = CType(template, S001).Distances
                    ' A layer count is one more than the distance count, so three stored distances
                    ' give n = 4. With no distances stored, n is 1.
                    n = CType(template, S001).Distances.Count + 1
                End If
                ' totale starts at zero. A template with no distances, or an empty e, therefore
                ' leaves only the position and centring terms in the origin.
                Dim totale As Double = 0
                ' Every path through the If below assigns both p0x and p0y before Redraw reads
                ' them.
                Dim p0x, p0y As Double
                ' Both PosX and PosY must be -1 to keep the current position. If only one is -1,
                ' the explicit branch runs and uses -1 as a real coordinate.
                If PosX = -1 And PosY = -1 Then
                    ' False sums the template's stored distances even when e holds panel values.
                    ' True sums e. When ConsiderOldLayer is also True, both give the same total.
                    If ConsiderOlDistances = False Then
                        ' The number of distances summed is the template's own count here. The
                        ' branches that sum e stop at e's count when e is shorter.
                        For i = 0 To CType(template, S001).Distances.Count - 1
                            ' The stored distances are added in list order, so {10, 20, 5} gives
                            ' totale 35. When Distances is empty, the upper bound is -1 and the
                            ' loop body never runs.
                            totale += CType(template, S001).Distances(i)
                        Next
                        ' Position is read before Redraw is called, so the origin is based on the
                        ' shape as it stands when this method starts.
                        pos = c.Position
                        ' Subtracting half the size change keeps the shape's centre where it was.
                        ' For example, Position.X 100, old distances {10, 20} and old width 800
                        ' resized to 600 give 100 + 30 + 100 = 230. Growing to 1000 gives a term
                        ' of -100 instead.
                        p0x = pos.X + totale + ((c.Width - W) / 2)
                        ' This second read of Position returns the same value as the first,
                        ' because nothing between the two reads touches the template.
                        pos = c.Position
                        ' The same totale is added to Y as to X, so distances shift the origin
                        ' equally along both axes. With the numbers above, Position.Y 50 and
                        ' height 400 resized to 300 give 50 + 30 + 50 = 130.
                        p0y = pos.Y + totale + ((c.Height - H) / 2)
                    Else
                        ' The values come from e, up to the template's Distances count, so a
                        ' shorter e (fewer active layers) is summed in full and a longer e has
                        ' its extra entries ignored. When ConsiderOldLayer is set, e was taken
                        ' from Distances, so the counts agree.
                        For i = 0 To Math.Min(CType(template, S001).Distances.Count, e.Count) - 1
                            ' Each pass adds one distance value. Order does not matter, since only
                            ' the total is used.
                            totale += e(i)
                        Next
                        ' Here totale reflects the panel distances, not the stored ones. With e
                        ' {5, 5, 5} from the panels and two stored distances, only e(0) and e(1)
                        ' are added, so totale is 10.
                        pos = c.Position
                        ' The formula matches the False branch, and only the source of totale
                        ' differs. Position.X 100, totale 10 and a width kept at 800 give 110,
                        ' because the centring term is 0 when the width does not change.
                        p0x = pos.X + totale + ((c.Width - W) / 2)
                        pos = c.Position
                        ' Height 300 resized to 500 makes the centring term (300 - 500) / 2 =
                        ' -100. The origin then moves 100 toward smaller Y, which keeps the centre
                        ' where it was.
                        p0y = pos.Y + totale + ((c.Height - H) / 2)

                    End If
                Else
                    ' With an explicit position the sum always comes from e, whatever
                    ' ConsiderOlDistances says.
                    For i = 0 To Math.Min(CType(template, S001).Distances.Count, e.Count) - 1
                        ' When e is empty, or the template stores no distances, Math.Min gives 0.
                        ' The loop is then skipped and totale stays 0.
                        totale += e(i)
                    Next
                    ' No centring term here, because the caller gives the position directly. PosX
                    ' 50 with totale 30 gives p0x 80.
                    p0x = PosX + totale
                    ' The same totale is added on both axes, so PosY 20 with totale 30 gives p0y
                    ' 50.
                    p0y = PosY + totale
                End If

                ' Redraw receives the new size, the layer count, the distance list and the origin.
                ' Any change to how p0x and p0y are built must keep Redraw's order of arguments.
                CType(template, S001).Redraw(W, H, n, e, p0x, p0y)

            ' Same steps as S001.
            Case "S002"
                ' c is the template typed as S002. Position, Width and Height are read from it in
                ' the branches below.
                Dim c As S002 = CType(template, S002)
                Dim e As List(Of Double) = New List(Of Double)
                e = RiempiListaDistanze()
                ' n starts as the active layer count, whatever the number of entries in e.
                Dim n = NumeroLayerAttivi()
                ' With ConsiderOldLayer True, e and n both come from this S002. Two stored
                ' distances give n = 3.
                If ConsiderOldLayer = True Then
                    e.Clear()
                    e = CType(template, S002).Distances
                    n = CType(template, S002).Distances.Count + 1
                End If
                Dim totale As Double = 0
                Dim p0x, p0y As Double
                If PosX = -1 And PosY = -1 Then
                    If ConsiderOlDistances = False Then
                        For i = 0 To CType(template, S002).Distances.Count - 1
                            ' The stored list {12, 8} gives totale 20.
                            totale += CType(template, S002).Distances(i)
                        Next
                        pos = c.Position
                        ' Position.X 40, totale 20 and width 500 resized to 700 give 40 + 20 - 100
                        ' = -40. A shape that grows can therefore get a negative origin.
                        p0x = pos.X + totale + ((c.Width - W) / 2)
                        pos = c.Position
                        ' Position.Y 60, totale 20 and height kept at 200 give 60 + 20 + 0 = 80.
                        p0y = pos.Y + totale + ((c.Height - H) / 2)
                    Else
                        ' The loop stops at the smaller of the two counts, so neither e nor
                        ' Distances is read past its end.
                        For i = 0 To Math.Min(CType(template, S002).Distances.Count, e.Count) - 1
                            totale += e(i)
                        Next
                        pos = c.Position
                        ' Panel e {3, 7} with three stored distances gives Min 2 and totale 10.
                        ' Position.X 40 and width 500 resized to 400 then give 40 + 10 + 50 = 100.
                        p0x = pos.X + totale + ((c.Width - W) / 2)
                        pos = c.Position
                        ' Position.Y 60, totale 10 and height 200 resized to 100 give 60 + 10 + 50
                        ' = 120.
                        p0y = pos.Y + totale + ((c.Height - H) / 2)
                    End If
                Else
                    ' The sum comes from e here, so with ConsiderOldLayer False the panel
                    ' distances decide the shift even for an explicit position.
                    For i = 0 To Math.Min(CType(template, S002).Distances.Count, e.Count) - 1
                        totale += e(i)
                    Next
                    ' An explicit PosX 0 counts as a coordinate, because only both values at -1
                    ' select the default branch. With totale 20, p0x is 20.
                    p0x = PosX + totale
                    p0y = PosY + totale
                End If
                ' S002's Redraw takes the same six arguments, in the same order, as S001's.
                CType(template, S002).Redraw(W, H, n, e, p0x, p0y)

            ' S003 positions by OffsetOriginPosition instead of a distance sum, and
            ' ConsiderOlDistances has no effect. e and n still follow ConsiderOldLayer.
            Case "S003"
                ' c is the S003 whose Position, size and OffsetOriginPosition set the origin
                ' below.
                Dim c As S003 = CType(template, S003)
                Dim e As List(Of Double) = New List(Of Double)
                e = RiempiListaDistanze()
                Dim n = NumeroLayerAttivi()
                ' When True, the template's own layers are kept: stored distances {4, 4} give n =
                ' 3, with e set to those distances.
                If ConsiderOldLayer = True Then
                    e.Clear()
                    e = CType(template, S003).Distances
                    n = CType(template, S003).Distances.Count + 1
                End If
                Dim the_new As S003 = New S003(W, H, n, e)
                ' Both values are assigned in each branch of the If below.
                Dim p0x, p0y As Double

                ' Both -1 keeps the shape centred on its old centre, shifted by the stored offset.
                If PosX = -1 And PosY = -1 Then
                    ' No distance sum is computed for S003. The distances in e reach only Redraw,
                    ' not the origin.
                    pos = c.Position
                    ' OffsetOriginPosition is a Size: Width is added to X and Height to Y. For
                    ' example, Position.X 100, offset width 15 and width 800 resized to 600 give
                    ' 100 + 15 + 100 = 215.
                    p0x = pos.X + c.OffsetOriginPosition.Width + ((c.Width - W) / 2)
                    pos = c.Position
                    ' Position.Y 50, offset height 10 and height 400 resized to 300 give 50 + 10 +
                    ' 50 = 110.
                    p0y = pos.Y + c.OffsetOriginPosition.Height + ((c.Height - H) / 2)
                Else
                    ' With an explicit position only the offset is added, with no centring. PosX
                    ' 40 with offset width 15 gives 55.
                    p0x = PosX + c.OffsetOriginPosition.Width
                    ' The offset is read from the template before Redraw, so an explicit PosY 20
                    ' with offset height 10 gives 30.
                    p0y = PosY + c.OffsetOriginPosition.Height
                End If

                ' The position comes from the existing template's offset, not from the_new.
                CType(template, S003).Redraw(W, H, n, e, p0x, p0y)
            ' Same steps as S003.
            Case "S004"
                ' c is the S004 being resized. Its current Position, size and offset feed the
                ' origin.
                Dim c As S004 = CType(template, S004)
                Dim e As List(Of Double) = New List(Of Double)
                e = RiempiListaDistanze()
                Dim n = NumeroLayerAttivi()
                ' Two stored distances give n = 3 here, whatever the panels show.
                If ConsiderOldLayer = True Then
                    e.Clear()
                    e = CType(template, S004).Distances
                    n = CType(template, S004).Distances.Count + 1
                End If
                Dim the_new As S004 = New S004(W, H, n, e)
                Dim p0x, p0y As Double

                ' Both coordinates must be -1 for the current position to be kept.
                If PosX = -1 And PosY = -1 Then
                    pos = c.Position
                    ' Position.X 0, offset width 25 and width 300 resized to 100 give 0 + 25 + 100
                    ' = 125.
                    p0x = pos.X + c.OffsetOriginPosition.Width + ((c.Width - W) / 2)
                    pos = c.Position
                    ' With the height unchanged, the centring term is 0, so Position.Y 80 and
                    ' offset height 0 give 80.
                    p0y = pos.Y + c.OffsetOriginPosition.Height + ((c.Height - H) / 2)
                Else
                    ' An explicit PosX 10 with offset width 25 gives 35, with no centring for any
                    ' W.
                    p0x = PosX + c.OffsetOriginPosition.Width
                    p0y = PosY + c.OffsetOriginPosition.Height
                End If

                ' S004's Redraw receives the distances in e even though they play no part in p0x
                ' and p0y.
                CType(template, S004).Redraw(W, H, n, e, p0x, p0y)
            ' Same steps as S003.
            Case "S005"
                ' c is the S005 being resized. The origin uses its offset rather than a distance
                ' sum.
                Dim c As S005 = CType(template, S005)
                Dim e As List(Of Double) = New List(Of Double)
                e = RiempiListaDistanze()
                Dim n = NumeroLayerAttivi()
                ' With ConsiderOldLayer True, both n and e describe the template's stored
                ' layering, and the panels are ignored for this shape.
                If ConsiderOldLayer = True Then
                    e.Clear()
                    e = CType(template, S005).Distances
                    n = CType(template, S005).Distances.Count + 1
                End If
                Dim the_new As S005 = New S005(W, H, n, e)
                Dim p0x, p0y As Double

                ' PosX -1 with PosY 0 takes the Else branch, so -1 is used as a real X coordinate.
                If PosX = -1 And PosY = -1 Then
                    pos = c.Position
                    ' Position.X 200, offset width -10 and width 100 resized to 140 give 200 - 10
                    ' - 20 = 170. A negative offset shifts the origin the other way.
                    p0x = pos.X + c.OffsetOriginPosition.Width + ((c.Width - W) / 2)
                    pos = c.Position
                    ' Position.Y 0, offset height 30 and height kept at 60 give 30.
                    p0y = pos.Y + c.OffsetOriginPosition.Height + ((c.Height - H) / 2)
                Else
                    p0x = PosX + c.OffsetOriginPosition.Width
                    ' PosY 100 with offset height 30 gives 130.
                    p0y = PosY + c.OffsetOriginPosition.Height
                End If

                ' The six arguments follow the same order as the other single-list Cases: size,
                ' layers, distances, origin.
                CType(template, S005).Redraw(W, H, n, e, p0x, p0y)
            ' Same steps as S003.
            Case "S006"
                ' c is the S006 being resized, and its offset is applied in both branches.
                Dim c As S006 = CType(template, S006)
                Dim e As List(Of Double) = New List(Of Double)
                e = RiempiListaDistanze()
                Dim n = NumeroLayerAttivi()
                ' Three stored distances give n = 4 when this flag is set.
                If ConsiderOldLayer = True Then
                    e.Clear()
                    e = CType(template, S006).Distances
                    n = CType(template, S006).Distances.Count + 1
                End If
                Dim the_new As S006 = New S006(W, H, n, e)
                Dim p0x, p0y As Double

                ' Any other pair of values, including a single -1, is treated as an explicit
                ' position.
                If PosX = -1 And PosY = -1 Then
                    pos = c.Position
                    ' Position.X 10, offset width 5 and width 50 resized to 40 give 10 + 5 + 5 =
                    ' 20.
                    p0x = pos.X + c.OffsetOriginPosition.Width + ((c.Width - W) / 2)
                    pos = c.Position
                    ' Position.Y 10, offset height 5 and height 90 resized to 100 give 10 + 5 - 5
                    ' = 10.
                    p0y = pos.Y + c.OffsetOriginPosition.Height + ((c.Height - H) / 2)
                Else
                    p0x = PosX + c.OffsetOriginPosition.Width
                    ' PosY 0 with offset height 5 gives 5.
                    p0y = PosY + c.OffsetOriginPosition.Height
                End If

                ' The origin passed here already includes the template's own offset.
                CType(template, S006).Redraw(W, H, n, e, p0x, p0y)
            ' Same steps as S003.
            Case "S007"
                ' c is the S007 being resized. Position, size and offset are read from it.
                Dim c As S007 = CType(template, S007)
                Dim e As List(Of Double) = New List(Of Double)
                e = RiempiListaDistanze()
                Dim n = NumeroLayerAttivi()
                ' With no stored distances, n becomes 1 and e is the template's empty list.
                If ConsiderOldLayer = True Then
                    e.Clear()
                    e = CType(template, S007).Distances
                    n = CType(template, S007).Distances.Count + 1
                End If
                Dim the_new As S007 = New S007(W, H, n, e)
                Dim p0x, p0y As Double

                ' Default placement keeps the centre of the shape fixed while the size changes.
                If PosX = -1 And PosY = -1 Then
                    pos = c.Position
                    ' Position.X 300, offset width 0 and width 1200 resized to 1000 give 300 + 0 +
                    ' 100 = 400.
                    p0x = pos.X + c.OffsetOriginPosition.Width + ((c.Width - W) / 2)
                    pos = c.Position
                    ' Position.Y 120, offset height 20 and height 600 resized to 800 give 120 + 20
                    ' - 100 = 40.
                    p0y = pos.Y + c.OffsetOriginPosition.Height + ((c.Height - H) / 2)
                Else
                    ' PosX 50 with offset width 0 gives exactly 50.
                    p0x = PosX + c.OffsetOriginPosition.Width
                    p0y = PosY + c.OffsetOriginPosition.Height
                End If

                ' n and e reach Redraw, but the origin computed above depends only on position,
                ' offset and size.
                CType(template, S007).Redraw(W, H, n, e, p0x, p0y)
            ' Same steps as S001, with the summed distances and the centring term.
            Case "S008"
                ' c is the S008 being resized. It uses the summed distances rather than an offset.
                Dim c As S008 = CType(template, S008)
                Dim e As List(Of Double) = New List(Of Double)
                e = RiempiListaDistanze()
                Dim n = NumeroLayerAttivi()
                ' The flag makes e and n come from the template, so the panel layering is not
                ' applied to this S008.
                If ConsiderOldLayer = True Then
                    e.Clear()
                    e = CType(template, S008).Distances
                    n = CType(template, S008).Distances.Count + 1
                End If
                ' totale collects the distance sum that shifts both coordinates.
                Dim totale As Double = 0
                Dim p0x, p0y As Double
                If PosX = -1 And PosY = -1 Then
                    If ConsiderOlDistances = False Then
                        ' The loop bound comes from the template's own list, so all stored
                        ' distances are summed.
                        For i = 0 To CType(template, S008).Distances.Count - 1
                            totale += CType(template, S008).Distances(i)
                        Next
                        pos = c.Position
                        ' Position.X 20, stored {40} and width 640 resized to 480 give 20 + 40 +
                        ' 80 = 140.
                        p0x = pos.X + totale + ((c.Width - W) / 2)
                        pos = c.Position
                        ' Position.Y 20, totale 40 and height 480 resized to 640 give 20 + 40 - 80
                        ' = -20.
                        p0y = pos.Y + totale + ((c.Height - H) / 2)
                    Else
                        ' Panel e {10, 10, 10} against one stored distance adds only e(0), so
                        ' totale is 10.
                        For i = 0 To Math.Min(CType(template, S008).Distances.Count, e.Count) - 1
                            totale += e(i)
                        Next
                        pos = c.Position
                        ' Position.X 20, totale 10 and width 640 kept give 30.
                        p0x = pos.X + totale + ((c.Width - W) / 2)
                        pos = c.Position
                        p0y = pos.Y + totale + ((c.Height - H) / 2)
                    End If
                Else
                    ' A longer e has its extra entries ignored, because the bound is the smaller
                    ' count.
                    For i = 0 To Math.Min(CType(template, S008).Distances.Count, e.Count) - 1
                        totale += e(i)
                    Next
                    ' PosX 100 with totale 40 gives 140.
                    p0x = PosX + totale
                    p0y = PosY + totale
                End If

                ' S008's Redraw takes size, layers, distances and origin in that order.
                CType(template, S008).Redraw(W, H, n, e, p0x, p0y)
            ' Same steps as S001.
            Case "S009"
                ' c is the S009 being resized. Its stored distances may feed totale.
                Dim c As S009 = CType(template, S009)
                Dim e As List(Of Double) = New List(Of Double)
                e = RiempiListaDistanze()
                Dim n = NumeroLayerAttivi()
                ' Stored distances {15, 15, 15} give n = 4 under this flag.
                If ConsiderOldLayer = True Then
                    e.Clear()
                    e = CType(template, S009).Distances
                    n = CType(template, S009).Distances.Count + 1
                End If
                Dim totale As Double = 0
                Dim p0x, p0y As Double
                If PosX = -1 And PosY = -1 Then
                    If ConsiderOlDistances = False Then
                        ' The stored list {15, 15, 15} gives totale 45.
                        For i = 0 To CType(template, S009).Distances.Count - 1
                            totale += CType(template, S009).Distances(i)
                        Next
                        pos = c.Position
                        ' Position.X 0, totale 45 and width kept at 900 give 45.
                        p0x = pos.X + totale + ((c.Width - W) / 2)
                        pos = c.Position
                        ' Position.Y 100, totale 45 and height 450 resized to 350 give 100 + 45 +
                        ' 50 = 195.
                        p0y = pos.Y + totale + ((c.Height - H) / 2)
                    Else
                        ' When ConsiderOldLayer is also True, e is the stored list, so this loop
                        ' gives the same 45 as the False branch.
                        For i = 0 To Math.Min(CType(template, S009).Distances.Count, e.Count) - 1
                            totale += e(i)
                        Next
                        pos = c.Position
                        ' Same formula as above, with totale taken from e.
                        p0x = pos.X + totale + ((c.Width - W) / 2)
                        pos = c.Position
                        p0y = pos.Y + totale + ((c.Height - H) / 2)
                    End If
                Else
                    ' With an empty panel list, totale stays 0 and the origin is exactly PosX,
                    ' PosY.
                    For i = 0 To Math.Min(CType(template, S009).Distances.Count, e.Count) - 1
                        totale += e(i)
                    Next
                    p0x = PosX + totale
                    ' PosY 5 with totale 45 gives 50.
                    p0y = PosY + totale
                End If

                ' The origin passed here includes the distance sum, counted once on each axis.
                CType(template, S009).Redraw(W, H, n, e, p0x, p0y)
            ' Same steps as S001.
            Case "S010"
                ' c is the S010 being resized, and Position, Width and Height are read from it.
                Dim c As S010 = CType(template, S010)
                Dim e As List(Of Double) = New List(Of Double)
                e = RiempiListaDistanze()
                Dim n = NumeroLayerAttivi()
                ' Two stored distances give n = 3 when this flag is set.
                If ConsiderOldLayer = True Then
                    e.Clear()
                    e = CType(template, S010).Distances
                    n = CType(template, S010).Distances.Count + 1
                End If
                Dim totale As Double = 0
                Dim p0x, p0y As Double
                If PosX = -1 And PosY = -1 Then
                    If ConsiderOlDistances = False Then
                        ' Stored {25, 25} gives totale 50.
                        For i = 0 To CType(template, S010).Distances.Count - 1
                            totale += CType(template, S010).Distances(i)
                        Next
                        pos = c.Position
                        ' Position.X 75, totale 50 and width 1000 resized to 1200 give 75 + 50 -
                        ' 100 = 25.
                        p0x = pos.X + totale + ((c.Width - W) / 2)
                        pos = c.Position
                        ' Position.Y 75, totale 50 and height 700 resized to 600 give 75 + 50 + 50
                        ' = 175.
                        p0y = pos.Y + totale + ((c.Height - H) / 2)
                    Else
                        ' Panel e {30} with two stored distances gives Min 1, so totale is 30.
                        For i = 0 To Math.Min(CType(template, S010).Distances.Count, e.Count) - 1
                            totale += e(i)
                        Next
                        pos = c.Position
                        ' Position.X 75, totale 30 and width 1000 kept give 105.
                        p0x = pos.X + totale + ((c.Width - W) / 2)
                        pos = c.Position
                        p0y = pos.Y + totale + ((c.Height - H) / 2)
                    End If
                Else
                    ' The explicit branch uses e regardless of ConsiderOlDistances.
                    For i = 0 To Math.Min(CType(template, S010).Distances.Count, e.Count) - 1
                        totale += e(i)
                    Next
                    ' PosX 0 with totale 50 gives 50.
                    p0x = PosX + totale
                    p0y = PosY + totale
                End If
                ' Redraw gets the same e that was summed, or the panel list when ConsiderOldLayer
                ' is False.
                CType(template, S010).Redraw(W, H, n, e, p0x, p0y)
            ' Same steps as S003, with the offset and the centring term.
            Case "S011"
                ' c is the S011 being resized. Placement uses its offset and the centring term.
                Dim c As S011 = CType(template, S011)
                Dim e As List(Of Double) = New List(Of Double)
                e = RiempiListaDistanze()
                Dim n = NumeroLayerAttivi()
                ' With this flag set, stored distances {8} give n = 2.
                If ConsiderOldLayer = True Then
                    e.Clear()
                    e = CType(template, S011).Distances
                    n = CType(template, S011).Distances.Count + 1
                End If
                Dim the_new As S011 = New S011(W, H, n, e)
                Dim p0x, p0y As Double


                ' Both -1 keeps the current placement, adjusted for the new size.
                If PosX = -1 And PosY = -1 Then
                    pos = c.Position
                    ' Position.X 60, offset width 40 and width 360 resized to 300 give 60 + 40 +
                    ' 30 = 130.
                    p0x = pos.X + c.OffsetOriginPosition.Width + ((c.Width - W) / 2)
                    pos = c.Position
                    ' Position.Y 30, offset height 20 and height 240 resized to 300 give 30 + 20 -
                    ' 30 = 20.
                    p0y = pos.Y + c.OffsetOriginPosition.Height + ((c.Height - H) / 2)
                Else
                    ' PosX 0 with offset width 40 gives 40.
                    p0x = PosX + c.OffsetOriginPosition.Width
                    p0y = PosY + c.OffsetOriginPosition.Height
                End If

                ' S011's Redraw receives the origin with the offset already added.
                CType(template, S011).Redraw(W, H, n, e, p0x, p0y)
            ' Same steps as S001.
            Case "S999"
                ' c is the S999 being resized. It follows the distance-sum pattern.
                Dim c As S999 = CType(template, S999)
                Dim e As List(Of Double) = New List(Of Double)
                e = RiempiListaDistanze()
                Dim n = NumeroLayerAttivi()
                ' With no stored distances, n is 1 under this flag.
                If ConsiderOldLayer = True Then
                    e.Clear()
                    e = CType(template, S999).Distances
                    n = CType(template, S999).Distances.Count + 1
                End If
                Dim totale As Double = 0
                Dim p0x, p0y As Double
                If PosX = -1 And PosY = -1 Then
                    If ConsiderOlDistances = False Then
                        ' With an empty Distances list this loop is skipped and totale is 0.
                        For i = 0 To CType(template, S999).Distances.Count - 1
                            totale += CType(template, S999).Distances(i)
                        Next
                        pos = c.Position
                        ' Position.X 500, totale 0 and width 100 resized to 50 give 500 + 0 + 25 =
                        ' 525.
                        p0x = pos.X + totale + ((c.Width - W) / 2)
                        pos = c.Position
                        ' Position.Y 500, totale 0 and height 100 resized to 200 give 500 - 50 =
                        ' 450.
                        p0y = pos.Y + totale + ((c.Height - H) / 2)
                    Else
                        ' The bound uses the stored count, so an empty stored list adds nothing
                        ' even when the panels hold distances.
                        For i = 0 To Math.Min(CType(template, S999).Distances.Count, e.Count) - 1
                            totale += e(i)
                        Next
                        pos = c.Position
                        ' Same formula as the False branch, with totale from e.
                        p0x = pos.X + totale + ((c.Width - W) / 2)
                        pos = c.Position
                        p0y = pos.Y + totale + ((c.Height - H) / 2)
                    End If
                Else
                    ' Here too, an empty stored list leaves totale at 0, whatever e holds.
                    For i = 0 To Math.Min(CType(template, S999).Distances.Count, e.Count) - 1
                        totale += e(i)
                    Next
                    ' PosX 300 with totale 0 gives 300.
                    p0x = PosX + totale
                    p0y = PosY + totale
                End If

                ' S999's Redraw receives the same six arguments as S001's.
                CType(template, S999).Redraw(W, H, n, e, p0x, p0y)
            ' Same steps as S001.
            Case "S998"
                ' c is the S998 being resized, placed by the distance sum.
                Dim c As S998 = CType(template, S998)
                Dim e As List(Of Double) = New List(Of Double)
                e = RiempiListaDistanze()
                Dim n = NumeroLayerAttivi()
                ' Stored {2, 3, 5} give n = 4 under this flag.
                If ConsiderOldLayer = True Then
                    e.Clear()
                    e = CType(template, S998).Distances
                    n = CType(template, S998).Distances.Count + 1
                End If
                Dim totale As Double = 0
                Dim p0x, p0y As Double
                If PosX = -1 And PosY = -1 Then
                    If ConsiderOlDistances = False Then
                        ' Stored {2, 3, 5} gives totale 10.
                        For i = 0 To CType(template, S998).Distances.Count - 1
                            totale += CType(template, S998).Distances(i)
                        Next
                        pos = c.Position
                        ' Position.X 10, totale 10 and width 400 resized to 420 give 10 + 10 - 10
                        ' = 10.
                        p0x = pos.X + totale + ((c.Width - W) / 2)
                        pos = c.Position
                        ' Position.Y 10, totale 10 and height 300 resized to 280 give 10 + 10 + 10
                        ' = 30.
                        p0y = pos.Y + totale + ((c.Height - H) / 2)
                    Else
                        ' Panel e {1, 1} with three stored distances gives Min 2 and totale 2.
                        For i = 0 To Math.Min(CType(template, S998).Distances.Count, e.Count) - 1
                            totale += e(i)
                        Next
                        pos = c.Position
                        ' Position.X 10, totale 2 and width 400 kept give 12.
                        p0x = pos.X + totale + ((c.Width - W) / 2)
                        pos = c.Position
                        p0y = pos.Y + totale + ((c.Height - H) / 2)
                    End If
                Else
                    ' The smaller count bounds the loop in the explicit branch as well.
                    For i = 0 To Math.Min(CType(template, S998).Distances.Count, e.Count) - 1
                        totale += e(i)
                    Next
                    p0x = PosX + totale
                    ' PosY 0 with totale 10 gives 10.
                    p0y = PosY + totale
                End If

                ' The origin sent here includes the sum once per axis.
                CType(template, S998).Redraw(W, H, n, e, p0x, p0y)
            ' Text takes no layers or distances, only size and, optionally, a position.
            Case "TESTO"
                ' Both -1 uses the overload without a position, so Testo keeps its own placement.
                If PosX = -1 And PosY = -1 Then
                    ' W and H are either the caller's values or, when both were -1, the panel
                    ' values read at the top.
                    CType(template, Testo).Redraw(W, H)
                Else
                    ' PosX and PosY go through unchanged, with no offset or distance sum added.
                    CType(template, Testo).Redraw(W, H, PosX, PosY)
                End If

            ' V000 has no layers or distances. The scale reaches Redraw only when an explicit
            ' position is given.
            Case "V000"
                ' V000 uses neither pos nor the panel distances. Only W and H, plus the position
                ' and scale in the Else branch, reach Redraw.
                If PosX = -1 And PosY = -1 Then
                    ' The two omitted arguments take Redraw's own optional defaults, and Nothing
                    ' is passed in place of scala even if a scale was supplied.
                    CType(template, V000).Redraw(W, H, , , Nothing)
                Else
                    ' The caller's scala, possibly Nothing, is passed through with the explicit
                    ' position.
                    CType(template, V000).Redraw(W, H, PosX, PosY, scala)
                End If
            ' Same steps as S001.
            Case "C000"
                ' c is the C000 being resized, placed by the distance sum like S001.
                Dim c As C000 = CType(template, C000)
                Dim e As List(Of Double) = New List(Of Double)
                e = RiempiListaDistanze()
                Dim n = NumeroLayerAttivi()
                ' Stored distances {6, 6} give n = 3 under this flag.
                If ConsiderOldLayer = True Then
                    e.Clear()
                    e = CType(template, C000).Distances
                    n = CType(template, C000).Distances.Count + 1
                End If
                Dim totale As Double = 0
                Dim p0x, p0y As Double
                ' Both -1 selects the centring formulas below.
                If PosX = -1 And PosY = -1 Then
                    If ConsiderOlDistances = False Then
                        ' The stored list {50} gives totale 50.
                        For i = 0 To CType(template, C000).Distances.Count - 1
                            totale += CType(template, C000).Distances(i)
                        Next
                        pos = c.Position
                        ' Position.X 150, totale 50 and width 300 resized to 200 give 150 + 50 +
                        ' 50 = 250.
                        p0x = pos.X + totale + ((c.Width - W) / 2)
                        pos = c.Position
                        ' Position.Y 150, totale 50 and height kept at 300 give 200.
                        p0y = pos.Y + totale + ((c.Height - H) / 2)
                    Else
                        ' Panel e {20, 20, 20} with one stored distance adds only 20.
                        For i = 0 To Math.Min(CType(template, C000).Distances.Count, e.Count) - 1
                            totale += e(i)
                        Next
                        pos = c.Position
                        ' Position.X 150, totale 20 and width 300 kept give 170.
                        p0x = pos.X + totale + ((c.Width - W) / 2)
                        pos = c.Position
                        p0y = pos.Y + totale + ((c.Height - H) / 2)
                    End If
                Else
                    ' An explicit position still uses e, bounded by the stored count.
                    For i = 0 To Math.Min(CType(template, C000).Distances.Count, e.Count) - 1
                        totale += e(i)
                    Next
                    ' PosX 10 with totale 50 gives 60.
                    p0x = PosX + totale
                    p0y = PosY + totale
                End If

                ' C000's Redraw takes size, layers, distances and origin.
                CType(template, C000).Redraw(W, H, n, e, p0x, p0y)
            ' The X templates that follow add their own P values. These are read from the current
            ' template and passed back unchanged, so only size, layers and position change.
            Case "X001"
                ' chr is the X001 being resized. Its P values, Position, size and Distances are
                ' all read from this one object before Redraw.
                Dim chr = CType(template, X001)
                ' P1 to P3 are captured before Redraw, which receives them as separate arguments.
                Dim x1 = chr.P1
                ' P2 and P3 are read in the same way as P1, before any distances are gathered.
                Dim x2 = chr.P2
                Dim x3 = chr.P3
                Dim e As List(Of Double) = New List(Of Double)
                e = RiempiListaDistanze()
                Dim n = NumeroLayerAttivi()
                ' Two stored distances give n = 3 under this flag, so the panels do not change the
                ' layering of this X001.
                If ConsiderOldLayer = True Then
                    e.Clear()
                    e = CType(template, X001).Distances
                    n = CType(template, X001).Distances.Count + 1
                End If
                Dim totale As Double = 0
                Dim p0x, p0y As Double
                If PosX = -1 And PosY = -1 Then
                    If ConsiderOlDistances = False Then
                        ' All stored distances are summed, whatever the panel count.
                        For i = 0 To CType(template, X001).Distances.Count - 1
                            totale += CType(template, X001).Distances(i)
                        Next
                        pos = chr.Position
                        ' Position.X 100, stored {20, 20} and width 500 resized to 300 give 100 +
                        ' 40 + 100 = 240.
                        p0x = pos.X + totale + ((chr.Width - W) / 2)
                        pos = chr.Position
                        ' Position.Y 0, totale 40 and height 200 resized to 100 give 0 + 40 + 50 =
                        ' 90.
                        p0y = pos.Y + totale + ((chr.Height - H) / 2)
                    Else
                        ' Panel e {15} against two stored distances gives Min 1, so totale is 15.
                        For i = 0 To Math.Min(CType(template, X001).Distances.Count, e.Count) - 1
                            totale += e(i)
                        Next
                        pos = chr.Position
                        ' Position.X 100, totale 15 and width 500 kept give 115.
                        p0x = pos.X + totale + ((chr.Width - W) / 2)
                        pos = chr.Position
                        p0y = pos.Y + totale + ((chr.Height - H) / 2)
                    End If
                Else
                    ' The explicit branch sums e up to the smaller count, with no centring.
                    For i = 0 To Math.Min(CType(template, X001).Distances.Count, e.Count) - 1
                        totale += e(i)
                    Next
                    ' PosX 0 with totale 40 gives 40.
                    p0x = PosX + totale
                    p0y = PosY + totale
                End If

                ' P1 to P3 sit between e and the position. Each X or M type's Redraw has its own
                ' count of P arguments, so they cannot be shared between Cases.
                CType(template, X001).Redraw(W, H, n, e, x1, x2, x3, p0x, p0y)
            ' Same steps as X001, with P1 to P3.
            Case "X002"
                ' chr is the X002 being resized. Its P1 to P3 are passed back unchanged.
                Dim chr = CType(template, X002)

                ' The P values are captured before Redraw, so Redraw receives the values the
                ' template held on entry.
                Dim x1 = chr.P1
                Dim x2 = chr.P2
                Dim x3 = chr.P3
                Dim e As List(Of Double) = New List(Of Double)
                e = RiempiListaDistanze()
                Dim n = NumeroLayerAttivi()
                ' Stored {10} gives n = 2 under this flag.
                If ConsiderOldLayer = True Then
                    e.Clear()
                    e = CType(template, X002).Distances
                    n = CType(template, X002).Distances.Count + 1
                End If
                Dim totale As Double = 0
                Dim p0x, p0y As Double
                If PosX = -1 And PosY = -1 Then
                    If ConsiderOlDistances = False Then
                        ' The stored list {10} gives totale 10.
                        For i = 0 To CType(template, X002).Distances.Count - 1
                            totale += CType(template, X002).Distances(i)
                        Next
                        pos = chr.Position
                        ' Position.X 30, totale 10 and width 80 resized to 100 give 30 + 10 - 10 =
                        ' 30.
                        p0x = pos.X + totale + ((chr.Width - W) / 2)
                        pos = chr.Position
                        ' Position.Y 30, totale 10 and height 80 resized to 60 give 30 + 10 + 10 =
                        ' 50.
                        p0y = pos.Y + totale + ((chr.Height - H) / 2)

                    Else
                        ' With ConsiderOldLayer False, e holds the panel distances, and only as
                        ' many as the template stores are summed.
                        For i = 0 To Math.Min(CType(template, X002).Distances.Count, e.Count) - 1
                            totale += e(i)
                        Next
                        pos = chr.Position
                        ' Same formula as the False branch.
                        p0x = pos.X + totale + ((chr.Width - W) / 2)
                        pos = chr.Position
                        p0y = pos.Y + totale + ((chr.Height - H) / 2)

                    End If
                Else
                    ' Empty e or empty Distances leaves totale at 0.
                    For i = 0 To Math.Min(CType(template, X002).Distances.Count, e.Count) - 1
                        totale += e(i)
                    Next
                    p0x = PosX + totale
                    ' PosY 70 with totale 10 gives 80.
                    p0y = PosY + totale
                End If

                ' X002 gets the same argument order as X001: size, layers, distances, P1 to P3,
                ' then the origin.
                CType(template, X002).Redraw(W, H, n, e, x1, x2, x3, p0x, p0y)
            ' Same steps as X001, with P1 to P4.
            Case "X003"
                ' chr is the X003 being resized. It has one more P value than X001.
                Dim chr = CType(template, X003)

                Dim x1 = chr.P1
                Dim x2 = chr.P2
                Dim x3 = chr.P3
                ' P4 is the extra value X003's Redraw expects after P3.
                Dim x4 = chr.P4
                ' The distance list starts as the panel values, after all four P values have been
                ' read.
                Dim e As List(Of Double) = New List(Of Double)
                e = RiempiListaDistanze()
                Dim n = NumeroLayerAttivi()
                ' Stored {5, 5} gives n = 3 under this flag.
                If ConsiderOldLayer = True Then
                    e.Clear()
                    e = CType(template, X003).Distances
                    n = CType(template, X003).Distances.Count + 1
                End If
                Dim totale As Double = 0
                Dim p0x, p0y As Double
                If PosX = -1 And PosY = -1 Then
                    If ConsiderOlDistances = False Then
                        ' The stored list {5, 5} gives totale 10.
                        For i = 0 To CType(template, X003).Distances.Count - 1
                            totale += CType(template, X003).Distances(i)
                        Next
                        pos = chr.Position
                        ' Position.X 0, totale 10 and width 1000 resized to 800 give 0 + 10 + 100
                        ' = 110.
                        p0x = pos.X + totale + ((chr.Width - W) / 2)
                        pos = chr.Position
                        ' Position.Y 0, totale 10 and height 500 resized to 600 give 0 + 10 - 50 =
                        ' -40.
                        p0y = pos.Y + totale + ((chr.Height - H) / 2)

                    Else
                        ' Panel e {4, 4, 4} against two stored distances gives Min 2 and totale 8.
                        For i = 0 To Math.Min(CType(template, X003).Distances.Count, e.Count) - 1
                            totale += e(i)
                        Next
                        pos = chr.Position
                        ' Position.X 0, totale 8 and width 1000 kept give 8.
                        p0x = pos.X + totale + ((chr.Width - W) / 2)
                        pos = chr.Position
                        p0y = pos.Y + totale + ((chr.Height - H) / 2)

                    End If

                Else
                    ' The explicit branch sums e, bounded by the stored count.
                    For i = 0 To Math.Min(CType(template, X003).Distances.Count, e.Count) - 1
                        totale += e(i)
                    Next
                    ' PosX 25 with totale 10 gives 35.
                    p0x = PosX + totale
                    p0y = PosY + totale
                End If
                ' The ten arguments run in this order: size, layers, distances, P1 to P4, origin.
                CType(template, X003).Redraw(W, H, n, e, x1, x2, x3, x4, p0x, p0y)
            ' Same steps as X001, with only P1.
            Case "X004"
                ' chr is the X004 being resized. Only P1 is passed back.
                Dim chr = CType(template, X004)

                ' P1 is the only extra value X004's Redraw needs.
                Dim x1 = chr.P1
                Dim e As List(Of Double) = New List(Of Double)
                e = RiempiListaDistanze()
                Dim n = NumeroLayerAttivi()
                ' Stored {100} gives n = 2 under this flag.
                If ConsiderOldLayer = True Then
                    e.Clear()
                    e = CType(template, X004).Distances
                    n = CType(template, X004).Distances.Count + 1
                End If
                Dim totale As Double = 0
                Dim p0x, p0y As Double
                If PosX = -1 And PosY = -1 Then
                    If ConsiderOlDistances = False Then
                        ' The stored list {100} gives totale 100.
                        For i = 0 To CType(template, X004).Distances.Count - 1
                            totale += CType(template, X004).Distances(i)
                        Next
                        pos = chr.Position
                        ' Position.X 250, totale 100 and width kept at 600 give 350.
                        p0x = pos.X + totale + ((chr.Width - W) / 2)
                        pos = chr.Position
                        ' Position.Y 250, totale 100 and height 600 resized to 400 give 250 + 100
                        ' + 100 = 450.
                        p0y = pos.Y + totale + ((chr.Height - H) / 2)

                    Else
                        ' Panel e {50, 50} against one stored distance adds only 50.
                        For i = 0 To Math.Min(CType(template, X004).Distances.Count, e.Count) - 1
                            totale += e(i)
                        Next
                        pos = chr.Position
                        ' Position.X 250, totale 50 and width 600 kept give 300.
                        p0x = pos.X + totale + ((chr.Width - W) / 2)
                        pos = chr.Position
                        p0y = pos.Y + totale + ((chr.Height - H) / 2)

                    End If
                Else
                    ' The explicit branch sums e here as well.
                    For i = 0 To Math.Min(CType(template, X004).Distances.Count, e.Count) - 1
                        totale += e(i)
                    Next
                    p0x = PosX + totale
                    ' PosY 0 with totale 100 gives 100.
                    p0y = PosY + totale
                End If

                ' Only P1 goes between e and the position for X004.
                CType(template, X004).Redraw(W, H, n, e, x1, p0x, p0y)
            ' Same steps as X004, with only P1.
            Case "X005"
                ' chr is the X005 being resized. Only P1 is passed back.
                Dim chr = CType(template, X005)

                ' P1 is captured before Redraw and passed back unchanged.
                Dim x1 = chr.P1
                Dim e As List(Of Double) = New List(Of Double)
                e = RiempiListaDistanze()
                Dim n = NumeroLayerAttivi()
                ' Stored {6, 6} gives n = 3 under this flag.
                If ConsiderOldLayer = True Then
                    e.Clear()
                    e = CType(template, X005).Distances
                    n = CType(template, X005).Distances.Count + 1
                End If
                Dim totale As Double = 0
                Dim p0x, p0y As Double
                If PosX = -1 And PosY = -1 Then
                    If ConsiderOlDistances = False Then
                        ' The stored list {6, 6} gives totale 12.
                        For i = 0 To CType(template, X005).Distances.Count - 1
                            totale += CType(template, X005).Distances(i)
                        Next
                        pos = chr.Position
                        ' Position.X 12, totale 12 and width 48 resized to 24 give 12 + 12 + 12 =
                        ' 36.
                        p0x = pos.X + totale + ((chr.Width - W) / 2)
                        pos = chr.Position
                        ' Position.Y 12, totale 12 and height 48 resized to 72 give 12 + 12 - 12 =
                        ' 12.
                        p0y = pos.Y + totale + ((chr.Height - H) / 2)

                    Else
                        ' Panel e {3} with two stored distances gives totale 3.
                        For i = 0 To Math.Min(CType(template, X005).Distances.Count, e.Count) - 1
                            totale += e(i)
                        Next
                        pos = chr.Position
                        ' Position.X 12, totale 3 and width 48 kept give 15.
                        p0x = pos.X + totale + ((chr.Width - W) / 2)
                        pos = chr.Position
                        p0y = pos.Y + totale + ((chr.Height - H) / 2)

                    End If
                Else
                    ' Both the stored count and e's count bound this loop.
                    For i = 0 To Math.Min(CType(template, X005).Distances.Count, e.Count) - 1
                        totale += e(i)
                    Next
                    ' PosX 8 with totale 12 gives 20.
                    p0x = PosX + totale
                    p0y = PosY + totale
                End If
                ' X005 takes P1 between e and the origin, as X004 does.
                CType(template, X005).Redraw(W, H, n, e, x1, p0x, p0y)
            ' Same steps as X001, with P1 to P3.
            Case "X006"
                ' chr is the X006 being resized. P1 to P3 are read from it first.
                Dim chr = CType(template, X006)
                Dim x1 = chr.P1
                Dim x2 = chr.P2
                Dim x3 = chr.P3
                Dim e As List(Of Double) = New List(Of Double)
                e = RiempiListaDistanze()
                Dim n = NumeroLayerAttivi()
                ' Stored {30, 10} gives n = 3 under this flag.
                If ConsiderOldLayer = True Then
                    e.Clear()
                    e = CType(template, X006).Distances
                    n = CType(template, X006).Distances.Count + 1
                End If
                Dim totale As Double = 0
                Dim p0x, p0y As Double
                If PosX = -1 And PosY = -1 Then
                    If ConsiderOlDistances = False Then
                        ' The stored list {30, 10} gives totale 40.
                        For i = 0 To CType(template, X006).Distances.Count - 1
                            totale += CType(template, X006).Distances(i)
                        Next
                        pos = chr.Position
                        ' Position.X 400, totale 40 and width 220 resized to 200 give 400 + 40 +
                        ' 10 = 450.
                        p0x = pos.X + totale + ((chr.Width - W) / 2)
                        pos = chr.Position
                        ' Position.Y 100, totale 40 and height 120 resized to 200 give 100 + 40 -
                        ' 40 = 100.
                        p0y = pos.Y + totale + ((chr.Height - H) / 2)

                    Else
                        ' Panel e {5, 5, 5} against two stored distances gives totale 10.
                        For i = 0 To Math.Min(CType(template, X006).Distances.Count, e.Count) - 1
                            totale += e(i)
                        Next
                        pos = chr.Position
                        ' Position.X 400, totale 10 and width 220 kept give 410.
                        p0x = pos.X + totale + ((chr.Width - W) / 2)
                        pos = chr.Position
                        p0y = pos.Y + totale + ((chr.Height - H) / 2)

                    End If
                Else
                    ' The explicit branch sums e with the same bound.
                    For i = 0 To Math.Min(CType(template, X006).Distances.Count, e.Count) - 1
                        totale += e(i)
                    Next
                    ' PosX 0 with totale 40 gives 40.
                    p0x = PosX + totale
                    p0y = PosY + totale
                End If
                ' Argument order for X006: size, layers, distances, P1 to P3, origin.
                CType(template, X006).Redraw(W, H, n, e, x1, x2, x3, p0x, p0y)
            ' Same steps as X001, with P1 to P3.
            Case "X007"
                ' chr is the X007 being resized, and P1 to P3 come from it.
                Dim chr = CType(template, X007)
                Dim x1 = chr.P1
                Dim x2 = chr.P2
                Dim x3 = chr.P3
                Dim e As List(Of Double) = New List(Of Double)
                e = RiempiListaDistanze()
                Dim n = NumeroLayerAttivi()
                ' Stored {1, 2, 3, 4} gives n = 5 under this flag.
                If ConsiderOldLayer = True Then
                    e.Clear()
                    e = CType(template, X007).Distances
                    n = CType(template, X007).Distances.Count + 1
                End If
                Dim totale As Double = 0
                Dim p0x, p0y As Double
                If PosX = -1 And PosY = -1 Then
                    If ConsiderOlDistances = False Then
                        ' The stored list {1, 2, 3, 4} gives totale 10.
                        For i = 0 To CType(template, X007).Distances.Count - 1
                            totale += CType(template, X007).Distances(i)
                        Next
                        pos = chr.Position
                        ' Position.X 5, totale 10 and width kept at 10 give 15.
                        p0x = pos.X + totale + ((chr.Width - W) / 2)
                        pos = chr.Position
                        ' Position.Y 5, totale 10 and height 20 resized to 10 give 5 + 10 + 5 =
                        ' 20.
                        p0y = pos.Y + totale + ((chr.Height - H) / 2)

                    Else
                        ' Panel e {2, 2} against four stored distances gives Min 2 and totale 4.
                        For i = 0 To Math.Min(CType(template, X007).Distances.Count, e.Count) - 1
                            totale += e(i)
                        Next
                        pos = chr.Position
                        ' Position.X 5, totale 4 and width 10 kept give 9.
                        p0x = pos.X + totale + ((chr.Width - W) / 2)
                        pos = chr.Position
                        p0y = pos.Y + totale + ((chr.Height - H) / 2)

                    End If
                Else
                    ' With an explicit position, e is summed up to the smaller count.
                    For i = 0 To Math.Min(CType(template, X007).Distances.Count, e.Count) - 1
                        totale += e(i)
                    Next
                    ' PosY 0 with totale 10 gives 10.
                    p0x = PosX + totale
                    p0y = PosY + totale
                End If
                ' X007's Redraw receives P1 to P3 between e and the origin.
                CType(template, X007).Redraw(W, H, n, e, x1, x2, x3, p0x, p0y)
            ' Same steps as X001, with P1 to P3.
            Case "X008"
                ' chr is the X008 being resized. Its P1 to P3 are reused.
                Dim chr = CType(template, X008)
                Dim x1 = chr.P1
                Dim x2 = chr.P2
                Dim x3 = chr.P3
                Dim e As List(Of Double) = New List(Of Double)
                e = RiempiListaDistanze()
                Dim n = NumeroLayerAttivi()
                ' An empty stored list gives n = 1 under this flag.
                If ConsiderOldLayer = True Then
                    e.Clear()
                    e = CType(template, X008).Distances
                    n = CType(template, X008).Distances.Count + 1
                End If
                Dim totale As Double = 0
                Dim p0x, p0y As Double
                If PosX = -1 And PosY = -1 Then
                    If ConsiderOlDistances = False Then
                        ' With no stored distances the loop is skipped and totale stays 0.
                        For i = 0 To CType(template, X008).Distances.Count - 1
                            totale += CType(template, X008).Distances(i)
                        Next
                        pos = chr.Position
                        ' Position.X 1000, totale 0 and width 300 resized to 500 give 1000 - 100 =
                        ' 900.
                        p0x = pos.X + totale + ((chr.Width - W) / 2)
                        pos = chr.Position
                        ' Position.Y 1000, totale 0 and height 300 resized to 100 give 1000 + 100
                        ' = 1100.
                        p0y = pos.Y + totale + ((chr.Height - H) / 2)

                    Else
                        ' An empty stored list makes Min 0, so the panel distances add nothing
                        ' here either.
                        For i = 0 To Math.Min(CType(template, X008).Distances.Count, e.Count) - 1
                            totale += e(i)
                        Next
                        pos = chr.Position
                        ' Same formula with totale from e.
                        p0x = pos.X + totale + ((chr.Width - W) / 2)
                        pos = chr.Position
                        p0y = pos.Y + totale + ((chr.Height - H) / 2)
                    End If
                Else
                    ' Same bound in the explicit branch.
                    For i = 0 To Math.Min(CType(template, X008).Distances.Count, e.Count) - 1
                        totale += e(i)
                    Next
                    ' PosX 500 with totale 0 gives 500.
                    p0x = PosX + totale
                    p0y = PosY + totale
                End If

                ' Argument order: size, layers, distances, P1 to P3, origin.
                CType(template, X008).Redraw(W, H, n, e, x1, x2, x3, p0x, p0y)
            ' X009 follows the offset pattern of S003 and passes P1 back.
            Case "X009"
                ' P1 is read before chr is assigned. Both read the same template, so the order
                ' does not matter here.
                Dim x1 = CType(template, X009).P1
                ' chr is the X009 being resized. Its offset, not a distance sum, places it.
                Dim chr = CType(template, X009)
                Dim e As List(Of Double) = New List(Of Double)
                e = RiempiListaDistanze()
                Dim n = NumeroLayerAttivi()
                ' Stored {9, 9} gives n = 3 under this flag.
                If ConsiderOldLayer = True Then
                    e.Clear()
                    e = CType(template, X009).Distances
                    n = CType(template, X009).Distances.Count + 1
                End If
                Dim the_new As X009 = New X009(W, H, n, e, x1)
                ' Both coordinates are assigned in each branch below.
                Dim p0x, p0y As Double


                ' Both -1 keeps the centre in place, shifted by the stored offset.
                If PosX = -1 And PosY = -1 Then
                    pos = chr.Position
                    ' Position.X 80, offset width 20 and width 400 resized to 300 give 80 + 20 +
                    ' 50 = 150.
                    p0x = pos.X + chr.OffsetOriginPosition.Width + ((chr.Width - W) / 2)
                    pos = chr.Position
                    ' Position.Y 80, offset height -20 and height kept at 400 give 60.
                    p0y = pos.Y + chr.OffsetOriginPosition.Height + ((chr.Height - H) / 2)
                Else
                    ' PosX 0 with offset width 20 gives 20.
                    p0x = PosX + chr.OffsetOriginPosition.Width
                    p0y = PosY + chr.OffsetOriginPosition.Height
                End If

                ' X009's Redraw takes P1 between e and the origin.
                CType(template, X009).Redraw(W, H, n, e, x1, p0x, p0y)
            ' X010 follows the offset pattern of S003 and passes P1 to P3 back.
            Case "X010"
                ' P1 to P3 are read straight from template before chr is assigned. All refer to
                ' the same object.
                Dim x1 = CType(template, X010).P1
                Dim x2 = CType(template, X010).P2
                Dim x3 = CType(template, X010).P3
                ' chr gives typed access to Position, size and offset below.
                Dim chr = CType(template, X010)
                Dim e As List(Of Double) = New List(Of Double)
                e = RiempiListaDistanze()
                Dim n = NumeroLayerAttivi()
                ' Stored {7} gives n = 2 under this flag.
                If ConsiderOldLayer = True Then
                    e.Clear()
                    e = CType(template, X010).Distances
                    n = CType(template, X010).Distances.Count + 1
                End If
                Dim the_new As X010 = New X010(W, H, n, e, x1, x2, x3)
                Dim p0x, p0y As Double


                ' No distance sum is used for X010. The origin depends on position, offset and
                ' size only.
                If PosX = -1 And PosY = -1 Then
                    pos = chr.Position
                    ' Position.X 0, offset width 10 and width 100 resized to 300 give 0 + 10 - 100
                    ' = -90.
                    p0x = pos.X + chr.OffsetOriginPosition.Width + ((chr.Width - W) / 2)
                    pos = chr.Position
                    ' Position.Y 0, offset height 10 and height 100 resized to 50 give 0 + 10 + 25
                    ' = 35.
                    p0y = pos.Y + chr.OffsetOriginPosition.Height + ((chr.Height - H) / 2)
                Else
                    ' PosX 40 with offset width 10 gives 50.
                    p0x = PosX + chr.OffsetOriginPosition.Width
                    p0y = PosY + chr.OffsetOriginPosition.Height
                End If

                ' X010's Redraw receives P1 to P3 after e, then the origin.
                CType(template, X010).Redraw(W, H, n, e, x1, x2, x3, p0x, p0y)
            ' Same steps as X001, with the summed distances, the centring and P1 to P3.
            Case "X011"
                ' chr is the X011 being resized. It uses the distance-sum pattern with P1 to P3.
                Dim chr = CType(template, X011)
                Dim x1 = chr.P1
                Dim x2 = chr.P2
                Dim x3 = chr.P3
                Dim e As List(Of Double) = New List(Of Double)
                e = RiempiListaDistanze()
                Dim n = NumeroLayerAttivi()
                ' Stored {25, 25, 50} gives n = 4 under this flag.
                If ConsiderOldLayer = True Then
                    e.Clear()
                    e = CType(template, X011).Distances
                    n = CType(template, X011).Distances.Count + 1
                End If
                Dim totale As Double = 0
                Dim p0x, p0y As Double
                If PosX = -1 And PosY = -1 Then
                    If ConsiderOlDistances = False Then
                        ' The stored list {25, 25, 50} gives totale 100.
                        For i = 0 To CType(template, X011).Distances.Count - 1
                            totale += CType(template, X011).Distances(i)
                        Next
                        pos = chr.Position
                        ' Position.X 200, totale 100 and width 600 resized to 500 give 200 + 100 +
                        ' 50 = 350.
                        p0x = pos.X + totale + ((chr.Width - W) / 2)
                        pos = chr.Position
                        ' Position.Y 200, totale 100 and height 400 resized to 440 give 200 + 100
                        ' - 20 = 280.
                        p0y = pos.Y + totale + ((chr.Height - H) / 2)
                    Else
                        ' Panel e {10, 10} against three stored distances gives totale 20.
                        For i = 0 To Math.Min(CType(template, X011).Distances.Count, e.Count) - 1
                            totale += e(i)
                        Next
                        pos = chr.Position
                        ' Position.X 200, totale 20 and width 600 kept give 220.
                        p0x = pos.X + totale + ((chr.Width - W) / 2)
                        pos = chr.Position
                        p0y = pos.Y + totale + ((chr.Height - H) / 2)
                    End If
                Else
                    ' The explicit branch sums e with the same bound.
                    For i = 0 To Math.Min(CType(template, X011).Distances.Count, e.Count) - 1
                        totale += e(i)
                    Next
                    ' PosX 0 with totale 100 gives 100.
                    p0x = PosX + totale
                    p0y = PosY + totale
                End If

                ' X011's Redraw takes size, layers, distances, P1 to P3 and the origin.
                CType(template, X011).Redraw(W, H, n, e, x1, x2, x3, p0x, p0y)

            ' X012 follows the offset pattern of S003 and passes P1 back.
            Case "X012"


                ' P1 is read before chr is assigned, from the same template.
                Dim x1 = CType(template, X012).P1
                ' chr gives typed access to Position, size and OffsetOriginPosition.
                Dim chr = CType(template, X012)
                Dim e As List(Of Double) = New List(Of Double)
                e = RiempiListaDistanze()
                Dim n = NumeroLayerAttivi()
                ' Stored {12} gives n = 2 under this flag.
                If ConsiderOldLayer = True Then
                    e.Clear()
                    e = CType(template, X012).Distances
                    n = CType(template, X012).Distances.Count + 1
                End If
                Dim the_new As X012 = New X012(W, H, n, e, x1)
                Dim p0x, p0y As Double

                ' Both -1 keeps the centre in place.
                If PosX = -1 And PosY = -1 Then
                    pos = chr.Position
                    ' Position.X 45, offset width 5 and width 90 resized to 60 give 45 + 5 + 15 =
                    ' 65.
                    p0x = pos.X + chr.OffsetOriginPosition.Width + ((chr.Width - W) / 2)
                    pos = chr.Position
                    ' Position.Y 45, offset height 5 and height 90 resized to 120 give 45 + 5 - 15
                    ' = 35.
                    p0y = pos.Y + chr.OffsetOriginPosition.Height + ((chr.Height - H) / 2)
                Else
                    ' PosX 10 with offset width 5 gives 15.
                    p0x = PosX + chr.OffsetOriginPosition.Width
                    p0y = PosY + chr.OffsetOriginPosition.Height
                End If

                ' X012's Redraw takes P1 between e and the origin.
                CType(template, X012).Redraw(W, H, n, e, x1, p0x, p0y)

            ' X013 uses the offset pattern but has no centring term.
            Case "X013"


                ' P1 and P2 are read first and passed back unchanged.
                Dim x1 = CType(template, X013).P1
                Dim x2 = CType(template, X013).P2
                ' chr gives typed access to Position and OffsetOriginPosition.
                Dim chr = CType(template, X013)
                Dim e As List(Of Double) = New List(Of Double)
                e = RiempiListaDistanze()
                Dim n = NumeroLayerAttivi()
                ' Stored {3, 3} gives n = 3 under this flag.
                If ConsiderOldLayer = True Then
                    e.Clear()
                    e = CType(template, X013).Distances
                    n = CType(template, X013).Distances.Count + 1
                End If
                Dim the_new As X013 = New X013(W, H, n, e, x1, x2)
                Dim p0x, p0y As Double

                ' With no centring, a resized X013 stays anchored at its current Position plus
                ' offset. Position.X 100 with offset width 15 gives 115 whatever W is.
                If PosX = -1 And PosY = -1 Then
                    pos = chr.Position
                    p0x = pos.X + chr.OffsetOriginPosition.Width
                    pos = chr.Position
                    ' Position.Y 40 with offset height 5 gives 45, and H has no effect on the
                    ' origin.
                    p0y = pos.Y + chr.OffsetOriginPosition.Height
                Else
                    ' PosX 0 with offset width 15 gives 15, the same rule as the default branch
                    ' but from a given point.
                    p0x = PosX + chr.OffsetOriginPosition.Width
                    p0y = PosY + chr.OffsetOriginPosition.Height
                End If

                ' X013's Redraw takes P1 and P2 between e and the origin.
                CType(template, X013).Redraw(W, H, n, e, x1, x2, p0x, p0y)

            ' X015 follows the offset pattern of S003, with the centring term, and passes P1 and
            ' P2 back.
            Case "X015"


                ' P1 and P2 are read first and passed back unchanged.
                Dim x1 = CType(template, X015).P1
                Dim x2 = CType(template, X015).P2
                ' chr provides Position, size and offset for the origin.
                Dim chr = CType(template, X015)
                Dim e As List(Of Double) = New List(Of Double)
                e = RiempiListaDistanze()
                Dim n = NumeroLayerAttivi()
                ' Stored {20, 20} gives n = 3 under this flag.
                If ConsiderOldLayer = True Then
                    e.Clear()
                    e = CType(template, X015).Distances
                    n = CType(template, X015).Distances.Count + 1
                End If
                Dim the_new As X015 = New X015(W, H, n, e, x1, x2)
                Dim p0x, p0y As Double

                ' Both -1 keeps the centre in place, shifted by the offset.
                If PosX = -1 And PosY = -1 Then
                    pos = chr.Position
                    ' Position.X 100, offset width 0 and width 250 resized to 150 give 100 + 0 +
                    ' 50 = 150.
                    p0x = pos.X + chr.OffsetOriginPosition.Width + ((chr.Width - W) / 2)
                    pos = chr.Position
                    ' Position.Y 100, offset height 12 and height kept at 250 give 112.
                    p0y = pos.Y + chr.OffsetOriginPosition.Height + ((chr.Height - H) / 2)
                Else
                    ' PosX 5 with offset width 0 gives 5.
                    p0x = PosX + chr.OffsetOriginPosition.Width
                    p0y = PosY + chr.OffsetOriginPosition.Height
                End If

                ' X015's Redraw takes P1 and P2 between e and the origin.
                CType(template, X015).Redraw(W, H, n, e, x1, x2, p0x, p0y)
            ' Same steps as X015.
            Case "X016"


                ' P1 and P2 are captured before Redraw.
                Dim x1 = CType(template, X016).P1
                Dim x2 = CType(template, X016).P2
                Dim chr = CType(template, X016)
                Dim e As List(Of Double) = New List(Of Double)
                e = RiempiListaDistanze()
                Dim n = NumeroLayerAttivi()
                ' Stored {11} gives n = 2 under this flag.
                If ConsiderOldLayer = True Then
                    e.Clear()
                    e = CType(template, X016).Distances
                    n = CType(template, X016).Distances.Count + 1
                End If
                Dim the_new As X016 = New X016(W, H, n, e, x1, x2)
                Dim p0x, p0y As Double

                ' The default branch keeps the centre fixed.
                If PosX = -1 And PosY = -1 Then
                    pos = chr.Position
                    ' Position.X 300, offset width 30 and width 100 resized to 160 give 300 + 30 -
                    ' 30 = 300.
                    p0x = pos.X + chr.OffsetOriginPosition.Width + ((chr.Width - W) / 2)
                    pos = chr.Position
                    ' Position.Y 300, offset height 30 and height 100 resized to 40 give 300 + 30
                    ' + 30 = 360.
                    p0y = pos.Y + chr.OffsetOriginPosition.Height + ((chr.Height - H) / 2)
                Else
                    ' PosX 100 with offset width 30 gives 130.
                    p0x = PosX + chr.OffsetOriginPosition.Width
                    p0y = PosY + chr.OffsetOriginPosition.Height
                End If

                ' Argument order: size, layers, distances, P1, P2, origin.
                CType(template, X016).Redraw(W, H, n, e, x1, x2, p0x, p0y)
            ' Same steps as X015.
            Case "X017"


                ' P1 and P2 are captured before Redraw.
                Dim x1 = CType(template, X017).P1
                Dim x2 = CType(template, X017).P2
                Dim chr = CType(template, X017)
                Dim e As List(Of Double) = New List(Of Double)
                e = RiempiListaDistanze()
                Dim n = NumeroLayerAttivi()
                ' Stored {2, 2, 2} gives n = 4 under this flag.
                If ConsiderOldLayer = True Then
                    e.Clear()
                    e = CType(template, X017).Distances
                    n = CType(template, X017).Distances.Count + 1
                End If
                Dim the_new As X017 = New X017(W, H, n, e, x1, x2)
                Dim p0x, p0y As Double

                ' Both -1 selects the centring branch.
                If PosX = -1 And PosY = -1 Then
                    pos = chr.Position
                    ' Position.X 0, offset width 50 and width 500 resized to 400 give 0 + 50 + 50
                    ' = 100.
                    p0x = pos.X + chr.OffsetOriginPosition.Width + ((chr.Width - W) / 2)
                    pos = chr.Position
                    ' Position.Y 0, offset height 50 and height 500 resized to 700 give 0 + 50 -
                    ' 100 = -50.
                    p0y = pos.Y + chr.OffsetOriginPosition.Height + ((chr.Height - H) / 2)
                Else
                    ' PosX 20 with offset width 50 gives 70.
                    p0x = PosX + chr.OffsetOriginPosition.Width
                    p0y = PosY + chr.OffsetOriginPosition.Height
                End If

                ' X017's Redraw takes P1 and P2 between e and the origin.
                CType(template, X017).Redraw(W, H, n, e, x1, x2, p0x, p0y)
            ' Same steps as X015.
            Case "X018"


                ' P1 and P2 are captured before Redraw.
                Dim x1 = CType(template, X018).P1
                Dim x2 = CType(template, X018).P2
                Dim chr = CType(template, X018)
                Dim e As List(Of Double) = New List(Of Double)
                e = RiempiListaDistanze()
                Dim n = NumeroLayerAttivi()
                ' Stored {14} gives n = 2 under this flag.
                If ConsiderOldLayer = True Then
                    e.Clear()
                    e = CType(template, X018).Distances
                    n = CType(template, X018).Distances.Count + 1
                End If
                Dim the_new As X018 = New X018(W, H, n, e, x1, x2)
                Dim p0x, p0y As Double

                ' Both -1 keeps the centre in place.
                If PosX = -1 And PosY = -1 Then
                    pos = chr.Position
                    ' Position.X 60, offset width 8 and width 120 resized to 100 give 60 + 8 + 10
                    ' = 78.
                    p0x = pos.X + chr.OffsetOriginPosition.Width + ((chr.Width - W) / 2)
                    pos = chr.Position
                    ' Position.Y 60, offset height 8 and height 120 resized to 140 give 60 + 8 -
                    ' 10 = 58.
                    p0y = pos.Y + chr.OffsetOriginPosition.Height + ((chr.Height - H) / 2)
                Else
                    ' PosX 0 with offset width 8 gives 8.
                    p0x = PosX + chr.OffsetOriginPosition.Width
                    p0y = PosY + chr.OffsetOriginPosition.Height
                End If

                ' Argument order: size, layers, distances, P1, P2, origin.
                CType(template, X018).Redraw(W, H, n, e, x1, x2, p0x, p0y)
            ' Same steps as X015.
            Case "X019"


                ' P1 and P2 are captured before Redraw.
                Dim x1 = CType(template, X019).P1
                Dim x2 = CType(template, X019).P2
                Dim chr = CType(template, X019)
                Dim e As List(Of Double) = New List(Of Double)
                e = RiempiListaDistanze()
                Dim n = NumeroLayerAttivi()
                ' Stored {10, 20} gives n = 3 under this flag.
                If ConsiderOldLayer = True Then
                    e.Clear()
                    e = CType(template, X019).Distances
                    n = CType(template, X019).Distances.Count + 1
                End If
                Dim the_new As X019 = New X019(W, H, n, e, x1, x2)
                Dim p0x, p0y As Double

                ' Both -1 keeps the centre in place.
                If PosX = -1 And PosY = -1 Then
                    pos = chr.Position
                    ' Position.X 150, offset width 25 and width kept at 350 give 175.
                    p0x = pos.X + chr.OffsetOriginPosition.Width + ((chr.Width - W) / 2)
                    pos = chr.Position
                    ' Position.Y 150, offset height 25 and height 350 resized to 250 give 150 + 25
                    ' + 50 = 225.
                    p0y = pos.Y + chr.OffsetOriginPosition.Height + ((chr.Height - H) / 2)
                Else
                    p0x = PosX + chr.OffsetOriginPosition.Width
                    ' PosY 10 with offset height 25 gives 35.
                    p0y = PosY + chr.OffsetOriginPosition.Height
                End If

                ' X019's Redraw takes P1 and P2 between e and the origin.
                CType(template, X019).Redraw(W, H, n, e, x1, x2, p0x, p0y)
            ' Same steps as X015.
            Case "X020"


                ' P1 and P2 are captured before Redraw.
                Dim x1 = CType(template, X020).P1
                Dim x2 = CType(template, X020).P2
                Dim chr = CType(template, X020)
                Dim e As List(Of Double) = New List(Of Double)
                e = RiempiListaDistanze()
                Dim n = NumeroLayerAttivi()
                ' An empty stored list gives n = 1 under this flag.
                If ConsiderOldLayer = True Then
                    e.Clear()
                    e = CType(template, X020).Distances
                    n = CType(template, X020).Distances.Count + 1
                End If
                Dim the_new As X020 = New X020(W, H, n, e, x1, x2)
                Dim p0x, p0y As Double

                ' Both -1 selects the centring branch.
                If PosX = -1 And PosY = -1 Then
                    pos = chr.Position
                    ' Position.X 20, offset width 2 and width 44 resized to 40 give 20 + 2 + 2 =
                    ' 24.
                    p0x = pos.X + chr.OffsetOriginPosition.Width + ((chr.Width - W) / 2)
                    pos = chr.Position
                    ' Position.Y 20, offset height 2 and height 44 resized to 48 give 20 + 2 - 2 =
                    ' 20.
                    p0y = pos.Y + chr.OffsetOriginPosition.Height + ((chr.Height - H) / 2)
                Else
                    ' PosX 0 with offset width 2 gives 2.
                    p0x = PosX + chr.OffsetOriginPosition.Width
                    p0y = PosY + chr.OffsetOriginPosition.Height
                End If

                ' Argument order: size, layers, distances, P1, P2, origin.
                CType(template, X020).Redraw(W, H, n, e, x1, x2, p0x, p0y)
            ' Same steps as X015.
            Case "X021"


                ' P1 and P2 are captured before Redraw.
                Dim x1 = CType(template, X021).P1
                Dim x2 = CType(template, X021).P2
                Dim chr = CType(template, X021)
                Dim e As List(Of Double) = New List(Of Double)
                e = RiempiListaDistanze()
                Dim n = NumeroLayerAttivi()
                ' Stored {50, 50} gives n = 3 under this flag.
                If ConsiderOldLayer = True Then
                    e.Clear()
                    e = CType(template, X021).Distances
                    n = CType(template, X021).Distances.Count + 1
                End If
                Dim the_new As X021 = New X021(W, H, n, e, x1, x2)
                Dim p0x, p0y As Double

                ' Both -1 keeps the centre in place.
                If PosX = -1 And PosY = -1 Then
                    pos = chr.Position
                    ' Position.X 700, offset width 100 and width 1400 resized to 1000 give 700 +
                    ' 100 + 200 = 1000.
                    p0x = pos.X + chr.OffsetOriginPosition.Width + ((chr.Width - W) / 2)
                    pos = chr.Position
                    ' Position.Y 700, offset height 100 and height kept at 1400 give 800.
                    p0y = pos.Y + chr.OffsetOriginPosition.Height + ((chr.Height - H) / 2)
                Else
                    ' PosX 0 with offset width 100 gives 100.
                    p0x = PosX + chr.OffsetOriginPosition.Width
                    p0y = PosY + chr.OffsetOriginPosition.Height
                End If

                ' X021's Redraw takes P1 and P2 between e and the origin.
                CType(template, X021).Redraw(W, H, n, e, x1, x2, p0x, p0y)
            ' X022, like X013, uses the offset without a centring term, and ConsiderOlDistances
            ' has no effect.
            Case "X022"


                ' P1 and P2 are captured before Redraw.
                Dim x1 = CType(template, X022).P1
                Dim x2 = CType(template, X022).P2
                ' chr provides Position and offset. Its Width and Height are not used here.
                Dim chr = CType(template, X022)
                Dim e As List(Of Double) = New List(Of Double)
                e = RiempiListaDistanze()
                Dim n = NumeroLayerAttivi()
                ' Stored {5} gives n = 2 under this flag.
                If ConsiderOldLayer = True Then
                    e.Clear()
                    e = CType(template, X022).Distances
                    n = CType(template, X022).Distances.Count + 1
                End If

                ' Both coordinates are assigned in each branch below.
                Dim p0x, p0y As Double


                ' With the default position, the shape stays anchored at Position plus offset, and
                ' a change in W or H grows it from that point.
                If PosX = -1 And PosY = -1 Then
                    pos = chr.Position
                    ' Position.X 90 with offset width 10 gives 100 for any W.
                    p0x = pos.X + chr.OffsetOriginPosition.Width
                    pos = chr.Position
                    ' Position.Y 90 with offset height 0 gives 90 for any H.
                    p0y = pos.Y + chr.OffsetOriginPosition.Height
                Else
                    ' PosX 50 with offset width 10 gives 60, by the same rule as the default
                    ' branch.
                    p0x = PosX + chr.OffsetOriginPosition.Width
                    p0y = PosY + chr.OffsetOriginPosition.Height
                End If

                ' X022's Redraw takes P1 and P2 between e and the origin.
                CType(template, X022).Redraw(W, H, n, e, x1, x2, p0x, p0y)
            ' Same steps as X001, with P1 to P3.
            Case "X023"
                ' P1 to P3 are read first and passed back unchanged.
                Dim x1 = CType(template, X023).P1
                Dim x2 = CType(template, X023).P2
                Dim x3 = CType(template, X023).P3
                ' chr provides Position and size for the centring formulas.
                Dim chr = CType(template, X023)
                Dim e As List(Of Double) = New List(Of Double)
                e = RiempiListaDistanze()
                Dim n = NumeroLayerAttivi()
                ' Stored {10, 20} gives n = 3 under this flag.
                If ConsiderOldLayer = True Then
                    e.Clear()
                    e = CType(template, X023).Distances
                    n = CType(template, X023).Distances.Count + 1
                End If
                Dim totale As Double = 0
                Dim p0x, p0y As Double
                If PosX = -1 And PosY = -1 Then
                    If ConsiderOlDistances = False Then
                        ' The stored list {10, 20} gives totale 30.
                        For i = 0 To CType(template, X023).Distances.Count - 1
                            totale += CType(template, X023).Distances(i)
                        Next
                        pos = chr.Position
                        ' Position.X 50, totale 30 and width 300 resized to 200 give 50 + 30 + 50
                        ' = 130.
                        p0x = pos.X + totale + ((chr.Width - W) / 2)
                        pos = chr.Position
                        ' Position.Y 50, totale 30 and height 300 resized to 360 give 50 + 30 - 30
                        ' = 50.
                        p0y = pos.Y + totale + ((chr.Height - H) / 2)

                    Else
                        ' Panel e {8} against two stored distances gives totale 8.
                        For i = 0 To Math.Min(CType(template, X023).Distances.Count, e.Count) - 1
                            totale += e(i)
                        Next
                        pos = chr.Position
                        ' Position.X 50, totale 8 and width 300 kept give 58.
                        p0x = pos.X + totale + ((chr.Width - W) / 2)
                        pos = chr.Position
                        p0y = pos.Y + totale + ((chr.Height - H) / 2)

                    End If
                Else
                    ' The explicit branch sums e up to the smaller count.
                    For i = 0 To Math.Min(CType(template, X023).Distances.Count, e.Count) - 1
                        totale += e(i)
                    Next
                    ' PosX 0 with totale 30 gives 30.
                    p0x = PosX + totale
                    p0y = PosY + totale
                End If

                ' Argument order: size, layers, distances, P1 to P3, origin.
                CType(template, X023).Redraw(W, H, n, e, x1, x2, x3, p0x, p0y)
            ' Same steps as X001, with P1 to P5.
            Case "X024"
                ' P1 to P5 are all read before any distances are gathered.
                Dim x1 = CType(template, X024).P1
                Dim x2 = CType(template, X024).P2
                Dim x3 = CType(template, X024).P3
                Dim x4 = CType(template, X024).P4
                Dim x5 = CType(template, X024).P5
                ' chr provides Position and size for the centring formulas.
                Dim chr = CType(template, X024)
                Dim e As List(Of Double) = New List(Of Double)
                e = RiempiListaDistanze()
                Dim n = NumeroLayerAttivi()
                ' Stored {40, 60} gives n = 3 under this flag.
                If ConsiderOldLayer = True Then
                    e.Clear()
                    e = CType(template, X024).Distances
                    n = CType(template, X024).Distances.Count + 1
                End If
                Dim totale As Double = 0
                Dim p0x, p0y As Double
                If PosX = -1 And PosY = -1 Then
                    If ConsiderOlDistances = False Then
                        ' The stored list {40, 60} gives totale 100.
                        For i = 0 To CType(template, X024).Distances.Count - 1
                            totale += CType(template, X024).Distances(i)
                        Next
                        pos = chr.Position
                        ' Position.X 0, totale 100 and width 800 resized to 1000 give 0 + 100 -
                        ' 100 = 0.
                        p0x = pos.X + totale + ((chr.Width - W) / 2)
                        pos = chr.Position
                        ' Position.Y 0, totale 100 and height 800 resized to 600 give 0 + 100 +
                        ' 100 = 200.
                        p0y = pos.Y + totale + ((chr.Height - H) / 2)

                    Else
                        ' Panel e {25, 25, 25} against two stored distances gives totale 50.
                        For i = 0 To Math.Min(CType(template, X024).Distances.Count, e.Count) - 1
                            totale += e(i)
                        Next
                        pos = chr.Position
                        ' Position.X 0, totale 50 and width 800 kept give 50.
                        p0x = pos.X + totale + ((chr.Width - W) / 2)
                        pos = chr.Position
                        p0y = pos.Y + totale + ((chr.Height - H) / 2)

                    End If
                Else
                    ' The explicit branch sums e with the same bound.
                    For i = 0 To Math.Min(CType(template, X024).Distances.Count, e.Count) - 1
                        totale += e(i)
                    Next
                    ' PosX 10 with totale 100 gives 110.
                    p0x = PosX + totale
                    p0y = PosY + totale
                End If

                ' X024's Redraw takes P1 to P5 between e and the origin.
                CType(template, X024).Redraw(W, H, n, e, x1, x2, x3, x4, x5, p0x, p0y)
            ' X025 takes nine P values and positions by offset only, with no distance sum and no
            ' centring.
            Case "X025"
                ' P1 to P8 pass through as read. P9 is converted to Integer at the Redraw call.
                Dim x1 = CType(template, X025).P1
                ' P2 to P8 are read the same way and passed back unchanged.
                Dim x2 = CType(template, X025).P2
                Dim x3 = CType(template, X025).P3
                Dim x4 = CType(template, X025).P4
                Dim x5 = CType(template, X025).P5
                Dim x6 = CType(template, X025).P6
                Dim x7 = CType(template, X025).P7
                Dim x8 = CType(template, X025).P8
                Dim x9 = CType(template, X025).P9
                Dim e As List(Of Double) = New List(Of Double)
                e = RiempiListaDistanze()
                Dim n = NumeroLayerAttivi()
                ' Stored {1, 1} gives n = 3 under this flag.
                If ConsiderOldLayer = True Then
                    e.Clear()
                    e = CType(template, X025).Distances
                    n = CType(template, X025).Distances.Count + 1
                End If

                ' Both coordinates are assigned in each branch below.
                Dim p0x, p0y As Double
                ' With the default position, the shape stays anchored at Position plus offset,
                ' whatever W and H become.
                If PosX = -1 And PosY = -1 Then
                    ' Position is read through CType each time rather than through a typed local,
                    ' but from the same template.
                    pos = CType(template, X025).Position
                    ' Position.X 30 with offset width 70 gives 100 for any W.
                    p0x = pos.X + CType(template, X025).OffsetOriginPosition.Width
                    pos = CType(template, X025).Position
                    ' Position.Y 30 with offset height 0 gives 30 for any H.
                    p0y = pos.Y + CType(template, X025).OffsetOriginPosition.Height
                Else
                    ' PosX 0 with offset width 70 gives 70.
                    p0x = PosX + CType(template, X025).OffsetOriginPosition.Width
                    ' PosY 5 with offset height 0 gives 5.
                    p0y = PosY + CType(template, X025).OffsetOriginPosition.Height
                End If

                ' CInt rounds P9 half to even (2.5 becomes 2, 3.5 becomes 4) and throws
                ' OverflowException outside the Integer range. X025 receives it as a whole number,
                ' unlike the other P values.
                CType(template, X025).Redraw(W, H, n, e, x1, x2, x3, x4, x5, x6, x7, x8, CInt(x9), p0x, p0y)
            ' Same steps as X015, with the offset, the centring term, and P1 and P2.
            Case "X026"


                ' P1 and P2 are captured before Redraw.
                Dim x1 = CType(template, X026).P1
                Dim x2 = CType(template, X026).P2
                ' chr provides Position, size and offset for the origin.
                Dim chr = CType(template, X026)
                Dim e As List(Of Double) = New List(Of Double)
                e = RiempiListaDistanze()
                Dim n = NumeroLayerAttivi()
                ' Stored {16, 16} gives n = 3 under this flag.
                If ConsiderOldLayer = True Then
                    e.Clear()
                    e = CType(template, X026).Distances
                    n = CType(template, X026).Distances.Count + 1
                End If
                Dim the_new As X026 = New X026(W, H, n, e, x1, x2)
                Dim p0x, p0y As Double

                ' Both -1 keeps the centre in place.
                If PosX = -1 And PosY = -1 Then
                    pos = chr.Position
                    ' Position.X 64, offset width 16 and width 128 resized to 64 give 64 + 16 + 32
                    ' = 112.
                    p0x = pos.X + chr.OffsetOriginPosition.Width + ((chr.Width - W) / 2)
                    pos = chr.Position
                    ' Position.Y 64, offset height 16 and height 128 resized to 192 give 64 + 16 -
                    ' 32 = 48.
                    p0y = pos.Y + chr.OffsetOriginPosition.Height + ((chr.Height - H) / 2)
                Else
                    ' PosX 0 with offset width 16 gives 16.
                    p0x = PosX + chr.OffsetOriginPosition.Width
                    p0y = PosY + chr.OffsetOriginPosition.Height
                End If

                ' X026's Redraw takes P1 and P2 between e and the origin.
                CType(template, X026).Redraw(W, H, n, e, x1, x2, p0x, p0y)
            ' X027 uses the offset without a centring term and builds the_new because the
            ' explicit-position branch reads the_new's offset.
            Case "X027"
                ' P1 is captured before the_new is built, so both the_new and Redraw receive the
                ' same P1.
                Dim x1 = CType(template, X027).P1


                ' chr provides the current Position and offset for the default branch.
                Dim chr = CType(template, X027)
                Dim e As List(Of Double) = New List(Of Double)
                e = RiempiListaDistanze()
                Dim n = NumeroLayerAttivi()
                ' Stored {4} gives n = 2 under this flag, and the_new is built with that n and e.
                If ConsiderOldLayer = True Then
                    e.Clear()
                    e = CType(template, X027).Distances
                    n = CType(template, X027).Distances.Count + 1
                End If
                ' the_new is built from the same W, H, n, e and P1 that Redraw receives, so its
                ' offset reflects the new size.
                Dim the_new As X027 = New X027(W, H, n, e, x1)
                ' Both coordinates are assigned in each branch below.
                Dim p0x, p0y As Double

                ' The default position uses the existing template's offset, with no centring.
                If PosX = -1 And PosY = -1 Then
                    ' Position is read from the existing template, not from the_new.
                    pos = chr.Position
                    ' Position.X 10 with the existing offset width 3 gives 13 for any W.
                    p0x = pos.X + chr.OffsetOriginPosition.Width
                    pos = chr.Position
                    ' Like X, Y uses the existing template's offset with no centring term.
                    p0y = pos.Y + chr.OffsetOriginPosition.Height
                Else
                    ' Here the explicit-position branch takes OffsetOriginPosition from the_new, a
                    ' fresh X027 built at the new W, H, n, e and P1. The default branch above uses
                    ' the offset of the existing template instead, so the two branches can apply
                    ' different offsets.
                    p0x = PosX + the_new.OffsetOriginPosition.Width
                    ' PosY 20 with an offset height of 4 on the_new gives 24.
                    p0y = PosY + the_new.OffsetOriginPosition.Height
                End If

                ' X027's Redraw takes P1 between e and the origin.
                CType(template, X027).Redraw(W, H, n, e, x1, p0x, p0y)

            ' The M templates combine both schemes: the origin adds OffsetOriginPosition and the
            ' distance sum, plus the centring term when no position is given.
            Case "M001"
                ' chr is the M001 being resized. It supplies P1 to P3, Position, size, offset and
                ' Distances.
                Dim chr = CType(template, M001)
                ' P1 to P3 are captured before Redraw and passed back unchanged.
                Dim x1 = chr.P1
                Dim x2 = chr.P2
                Dim x3 = chr.P3
                Dim e As List(Of Double) = New List(Of Double)
                e = RiempiListaDistanze()
                Dim n = NumeroLayerAttivi()
                ' Stored {10, 20} gives n = 3 under this flag.
                If ConsiderOldLayer = True Then
                    e.Clear()
                    e = CType(template, M001).Distances
                    n = CType(template, M001).Distances.Count + 1
                End If
                ' totale is added on top of the offset in every branch below.
                Dim totale As Double = 0
                Dim p0x, p0y As Double
                If PosX = -1 And PosY = -1 Then
                    If ConsiderOlDistances = False Then
                        ' All stored distances are summed here, whatever the panel count.
                        For i = 0 To CType(template, M001).Distances.Count - 1
                            totale += CType(template, M001).Distances(i)
                        Next
                        pos = chr.Position
                        ' For example, Position.X 100, offset width 15, distances summing to 30
                        ' and width 800 resized to 600 give 100 + 15 + 30 + 100 = 245.
                        p0x = pos.X + chr.OffsetOriginPosition.Width + totale + ((chr.Width - W) / 2)
                        pos = chr.Position
                        ' Position.Y 50, offset height 10, sum 30 and height 400 resized to 300
                        ' give 50 + 10 + 30 + 50 = 140.
                        p0y = pos.Y + chr.OffsetOriginPosition.Height + totale + ((chr.Height - H) / 2)

                    Else
                        ' Panel e {15} against two stored distances gives totale 15.
                        For i = 0 To Math.Min(CType(template, M001).Distances.Count, e.Count) - 1
                            totale += e(i)
                        Next
                        pos = chr.Position
                        ' Position.X 0, offset width 20, totale 15 and width 200 resized to 100
                        ' give 0 + 20 + 15 + 50 = 85.
                        p0x = pos.X + chr.OffsetOriginPosition.Width + totale + ((chr.Width - W) / 2)
                        pos = chr.Position
                        ' Position.Y 0, offset height 20, totale 15 and height kept at 200 give
                        ' 35.
                        p0y = pos.Y + chr.OffsetOriginPosition.Height + totale + ((chr.Height - H) / 2)

                    End If
                Else
                    ' The explicit branch sums e up to the smaller count.
                    For i = 0 To Math.Min(CType(template, M001).Distances.Count, e.Count) - 1
                        totale += e(i)
                    Next
                    ' An explicit position adds the offset and the sum but no centring. PosX 40
                    ' with offset 15 and sum 30 gives 85.
                    p0x = PosX + chr.OffsetOriginPosition.Width + totale
                    ' PosY 10 with offset height 10 and sum 30 gives 50.
                    p0y = PosY + chr.OffsetOriginPosition.Height + totale
                End If
                ' Argument order: size, layers, distances, P1 to P3, origin.
                CType(template, M001).Redraw(W, H, n, e, x1, x2, x3, p0x, p0y)
            ' Same steps as M001, with P1 to P3.
            Case "M002"
                ' chr is the M002 being resized. It combines the offset and the distance sum.
                Dim chr = CType(template, M002)

                Dim x1 = chr.P1
                Dim x2 = chr.P2
                Dim x3 = chr.P3
                Dim e As List(Of Double) = New List(Of Double)
                e = RiempiListaDistanze()
                Dim n = NumeroLayerAttivi()
                ' Stored {30, 30} gives n = 3 under this flag.
                If ConsiderOldLayer = True Then
                    e.Clear()
                    e = CType(template, M002).Distances
                    n = CType(template, M002).Distances.Count + 1
                End If
                Dim totale As Double = 0
                Dim p0x, p0y As Double
                If PosX = -1 And PosY = -1 Then
                    If ConsiderOlDistances = False Then
                        ' The stored list {30, 30} gives totale 60.
                        For i = 0 To CType(template, M002).Distances.Count - 1
                            totale += CType(template, M002).Distances(i)
                        Next
                        pos = chr.Position
                        ' Position.X 100, offset width 0, totale 60 and width kept at 600 give
                        ' 160.
                        p0x = pos.X + chr.OffsetOriginPosition.Width + totale + ((chr.Width - W) / 2)
                        pos = chr.Position
                        ' Position.Y 100, offset height 10, totale 60 and height 300 resized to
                        ' 200 give 100 + 10 + 60 + 50 = 220.
                        p0y = pos.Y + chr.OffsetOriginPosition.Height + totale + ((chr.Height - H) / 2)

                    Else
                        ' Panel e {5, 5, 5} against two stored distances gives totale 10.
                        For i = 0 To Math.Min(CType(template, M002).Distances.Count, e.Count) - 1
                            totale += e(i)
                        Next
                        pos = chr.Position
                        ' Position.X 100, offset width 0, totale 10 and width 600 kept give 110.
                        p0x = pos.X + chr.OffsetOriginPosition.Width + totale + ((chr.Width - W) / 2)
                        pos = chr.Position
                        p0y = pos.Y + chr.OffsetOriginPosition.Height + totale + ((chr.Height - H) / 2)

                    End If
                Else
                    ' The explicit branch sums e with the same bound.
                    For i = 0 To Math.Min(CType(template, M002).Distances.Count, e.Count) - 1
                        totale += e(i)
                    Next
                    ' PosX 0 with offset width 0 and sum 60 gives 60.
                    p0x = PosX + chr.OffsetOriginPosition.Width + totale
                    p0y = PosY + chr.OffsetOriginPosition.Height + totale
                End If
                ' Argument order: size, layers, distances, P1 to P3, origin.
                CType(template, M002).Redraw(W, H, n, e, x1, x2, x3, p0x, p0y)
            ' Same steps as M001, with P1 to P3.
            Case "M003"
                ' chr is the M003 being resized, placed by offset plus sum.
                Dim chr = CType(template, M003)
                Dim x1 = chr.P1
                Dim x2 = chr.P2
                Dim x3 = chr.P3
                Dim e As List(Of Double) = New List(Of Double)
                e = RiempiListaDistanze()
                Dim n = NumeroLayerAttivi()
                ' Stored {10} gives n = 2 under this flag.
                If ConsiderOldLayer = True Then
                    e.Clear()
                    e = CType(template, M003).Distances
                    n = CType(template, M003).Distances.Count + 1
                End If
                Dim totale As Double = 0
                Dim p0x, p0y As Double
                If PosX = -1 And PosY = -1 Then
                    If ConsiderOlDistances = False Then
                        ' The stored list {10} gives totale 10.
                        For i = 0 To CType(template, M003).Distances.Count - 1
                            totale += CType(template, M003).Distances(i)
                        Next
                        pos = chr.Position
                        ' Position.X 10, offset width 10, totale 10 and width 100 resized to 80
                        ' give 10 + 10 + 10 + 10 = 40.
                        p0x = pos.X + chr.OffsetOriginPosition.Width + totale + ((chr.Width - W) / 2)
                        pos = chr.Position
                        ' Position.Y 10, offset height 10, totale 10 and height 100 resized to 120
                        ' give 10 + 10 + 10 - 10 = 20.
                        p0y = pos.Y + chr.OffsetOriginPosition.Height + totale + ((chr.Height - H) / 2)

                    Else
                        ' Panel e {2, 2} against one stored distance gives totale 2.
                        For i = 0 To Math.Min(CType(template, M003).Distances.Count, e.Count) - 1
                            totale += e(i)
                        Next
                        pos = chr.Position
                        ' Position.X 10, offset width 10, totale 2 and width 100 kept give 22.
                        p0x = pos.X + chr.OffsetOriginPosition.Width + totale + ((chr.Width - W) / 2)
                        pos = chr.Position
                        p0y = pos.Y + chr.OffsetOriginPosition.Height + totale + ((chr.Height - H) / 2)

                    End If
                Else
                    ' The explicit branch sums e with the same bound.
                    For i = 0 To Math.Min(CType(template, M003).Distances.Count, e.Count) - 1
                        totale += e(i)
                    Next
                    ' PosX 5 with offset width 10 and sum 10 gives 25.
                    p0x = PosX + chr.OffsetOriginPosition.Width + totale
                    p0y = PosY + chr.OffsetOriginPosition.Height + totale
                End If
                ' M003's Redraw takes P1 to P3 between e and the origin.
                CType(template, M003).Redraw(W, H, n, e, x1, x2, x3, p0x, p0y)
            ' Same steps as M001, with P1 to P4.
            Case "M004"
                ' chr is the M004 being resized. P1 to P4 are read from it.
                Dim chr = CType(template, M004)
                Dim x1 = chr.P1
                Dim x2 = chr.P2
                Dim x3 = chr.P3
                ' P4 is the extra value M004's Redraw expects after P3.
                Dim x4 = chr.P4
                Dim e As List(Of Double) = New List(Of Double)
                e = RiempiListaDistanze()
                Dim n = NumeroLayerAttivi()
                ' Stored {25, 25} gives n = 3 under this flag.
                If ConsiderOldLayer = True Then
                    e.Clear()
                    e = CType(template, M004).Distances
                    n = CType(template, M004).Distances.Count + 1
                End If
                Dim totale As Double = 0
                Dim p0x, p0y As Double
                If PosX = -1 And PosY = -1 Then
                    If ConsiderOlDistances = False Then
                        ' The stored list {25, 25} gives totale 50.
                        For i = 0 To CType(template, M004).Distances.Count - 1
                            totale += CType(template, M004).Distances(i)
                        Next
                        pos = chr.Position
                        ' Position.X 500, offset width -50, totale 50 and width 1000 resized to
                        ' 800 give 500 - 50 + 50 + 100 = 600.
                        p0x = pos.X + chr.OffsetOriginPosition.Width + totale + ((chr.Width - W) / 2)
                        pos = chr.Position
                        ' Position.Y 500, offset height 50, totale 50 and height kept at 1000 give
                        ' 600.
                        p0y = pos.Y + chr.OffsetOriginPosition.Height + totale + ((chr.Height - H) / 2)

                    Else
                        ' Panel e {40, 40, 40} against two stored distances gives totale 80.
                        For i = 0 To Math.Min(CType(template, M004).Distances.Count, e.Count) - 1
                            totale += e(i)
                        Next
                        pos = chr.Position
                        ' Position.X 500, offset width -50, totale 80 and width 1000 kept give
                        ' 530.
                        p0x = pos.X + chr.OffsetOriginPosition.Width + totale + ((chr.Width - W) / 2)
                        pos = chr.Position
                        p0y = pos.Y + chr.OffsetOriginPosition.Height + totale + ((chr.Height - H) / 2)

                    End If
                Else
                    ' The explicit branch sums e with the same bound.
                    For i = 0 To Math.Min(CType(template, M004).Distances.Count, e.Count) - 1
                        totale += e(i)
                    Next
                    ' PosX 0 with offset width -50 and sum 50 gives 0.
                    p0x = PosX + chr.OffsetOriginPosition.Width + totale
                    p0y = PosY + chr.OffsetOriginPosition.Height + totale
                End If
                ' Argument order: size, layers, distances, P1 to P4, origin.
                CType(template, M004).Redraw(W, H, n, e, x1, x2, x3, x4, p0x, p0y)
            ' Same steps as M001, with P1 to P5.
            Case "M005"

                ' chr is the M005 being resized. P1 to P5 are read from it.
                Dim chr = CType(template, M005)
                Dim x1 = chr.P1
                Dim x2 = chr.P2
                Dim x3 = chr.P3
                Dim x4 = chr.P4
                Dim x5 = chr.P5
                Dim e As List(Of Double) = New List(Of Double)
                e = RiempiListaDistanze()
                Dim n = NumeroLayerAttivi()
                ' Stored {25} gives n = 2 under this flag.
                If ConsiderOldLayer = True Then
                    e.Clear()
                    e = CType(template, M005).Distances
                    n = CType(template, M005).Distances.Count + 1
                End If
                Dim totale As Double = 0
                Dim p0x, p0y As Double
                If PosX = -1 And PosY = -1 Then
                    If ConsiderOlDistances = False Then
                        ' The stored list {25} gives totale 25.
                        For i = 0 To CType(template, M005).Distances.Count - 1
                            totale += CType(template, M005).Distances(i)
                        Next
                        pos = chr.Position
                        ' Position.X 0, offset width 0, totale 25 and width 150 resized to 50 give
                        ' 0 + 0 + 25 + 50 = 75.
                        p0x = pos.X + chr.OffsetOriginPosition.Width + totale + ((chr.Width - W) / 2)
                        pos = chr.Position
                        ' Position.Y 0, offset height 5, totale 25 and height 150 resized to 250
                        ' give 0 + 5 + 25 - 50 = -20.
                        p0y = pos.Y + chr.OffsetOriginPosition.Height + totale + ((chr.Height - H) / 2)

                    Else
                        ' Panel e {10, 10} against one stored distance gives totale 10.
                        For i = 0 To Math.Min(CType(template, M005).Distances.Count, e.Count) - 1
                            totale += e(i)
                        Next
                        pos = chr.Position
                        ' Position.X 0, offset width 0, totale 10 and width 150 kept give 10.
                        p0x = pos.X + chr.OffsetOriginPosition.Width + totale + ((chr.Width - W) / 2)
                        pos = chr.Position
                        p0y = pos.Y + chr.OffsetOriginPosition.Height + totale + ((chr.Height - H) / 2)

                    End If
                Else
                    ' The explicit branch sums e with the same bound.
                    For i = 0 To Math.Min(CType(template, M005).Distances.Count, e.Count) - 1
                        totale += e(i)
                    Next
                    ' PosX 20 with offset width 0 and sum 25 gives 45.
                    p0x = PosX + chr.OffsetOriginPosition.Width + totale
                    p0y = PosY + chr.OffsetOriginPosition.Height + totale
                End If
                ' M005's Redraw takes P1 to P5 between e and the origin.
                CType(template, M005).Redraw(W, H, n, e, x1, x2, x3, x4, x5, p0x, p0y)
            ' Same steps as M001, with P1 to P7.
            Case "M006"
                ' chr is the M006 being resized. P1 to P7 are read from it.
                Dim chr = CType(template, M006)
                Dim x1 = chr.P1
                Dim x2 = chr.P2
                Dim x3 = chr.P3
                Dim x4 = chr.P4
                Dim x5 = chr.P5
                Dim x6 = chr.P6
                Dim x7 = chr.P7
                Dim e As List(Of Double) = New List(Of Double)
                e = RiempiListaDistanze()
                Dim n = NumeroLayerAttivi()
                ' Stored {20, 20} gives n = 3 under this flag.
                If ConsiderOldLayer = True Then
                    e.Clear()
                    e = CType(template, M006).Distances
                    n = CType(template, M006).Distances.Count + 1
                End If
                Dim totale As Double = 0
                Dim p0x, p0y As Double
                If PosX = -1 And PosY = -1 Then
                    If ConsiderOlDistances = False Then
                        ' The stored list {20, 20} gives totale 40.
                        For i = 0 To CType(template, M006).Distances.Count - 1
                            totale += CType(template, M006).Distances(i)
                        Next
                        pos = chr.Position
                        ' Position.X 200, offset width 20, totale 40 and width 300 resized to 260
                        ' give 200 + 20 + 40 + 20 = 280.
                        p0x = pos.X + chr.OffsetOriginPosition.Width + totale + ((chr.Width - W) / 2)
                        pos = chr.Position
                        ' Position.Y 100, offset height 20, totale 40 and height 300 resized to
                        ' 340 give 100 + 20 + 40 - 20 = 140.
                        p0y = pos.Y + chr.OffsetOriginPosition.Height + totale + ((chr.Height - H) / 2)

                    Else
                        ' Panel e {5} against two stored distances gives totale 5.
                        For i = 0 To Math.Min(CType(template, M006).Distances.Count, e.Count) - 1
                            totale += e(i)
                        Next
                        pos = chr.Position
                        ' Position.X 200, offset width 20, totale 5 and width 300 kept give 225.
                        p0x = pos.X + chr.OffsetOriginPosition.Width + totale + ((chr.Width - W) / 2)
                        pos = chr.Position
                        p0y = pos.Y + chr.OffsetOriginPosition.Height + totale + ((chr.Height - H) / 2)

                    End If
                Else
                    ' The explicit branch sums e with the same bound.
                    For i = 0 To Math.Min(CType(template, M006).Distances.Count, e.Count) - 1
                        totale += e(i)
                    Next
                    ' PosX 0 with offset width 20 and sum 40 gives 60.
                    p0x = PosX + chr.OffsetOriginPosition.Width + totale
                    p0y = PosY + chr.OffsetOriginPosition.Height + totale
                End If
                ' Argument order: size, layers, distances, P1 to P7, origin.
                CType(template, M006).Redraw(W, H, n, e, x1, x2, x3, x4, x5, x6, x7, p0x, p0y)
            ' Same steps as M001, with P1 to P7.
            Case "M007"
                ' chr is the M007 being resized. P1 to P7 are read from it.
                Dim chr = CType(template, M007)
                Dim x1 = chr.P1
                Dim x2 = chr.P2
                Dim x3 = chr.P3
                Dim x4 = chr.P4
                Dim x5 = chr.P5
                Dim x6 = chr.P6
                Dim x7 = chr.P7
                Dim e As List(Of Double) = New List(Of Double)
                e = RiempiListaDistanze()
                Dim n = NumeroLayerAttivi()
                ' An empty stored list gives n = 1 under this flag.
                If ConsiderOldLayer = True Then
                    e.Clear()
                    e = CType(template, M007).Distances
                    n = CType(template, M007).Distances.Count + 1
                End If
                Dim totale As Double = 0
                Dim p0x, p0y As Double
                If PosX = -1 And PosY = -1 Then
                    If ConsiderOlDistances = False Then
                        ' With no stored distances the loop is skipped and totale stays 0.
                        For i = 0 To CType(template, M007).Distances.Count - 1
                            totale += CType(template, M007).Distances(i)
                        Next
                        pos = chr.Position
                        ' Position.X 80, offset width 0, totale 0 and width 160 resized to 80 give
                        ' 80 + 40 = 120.
                        p0x = pos.X + chr.OffsetOriginPosition.Width + totale + ((chr.Width - W) / 2)
                        pos = chr.Position
                        ' Position.Y 80, offset height 0, totale 0 and height kept at 160 give 80.
                        p0y = pos.Y + chr.OffsetOriginPosition.Height + totale + ((chr.Height - H) / 2)

                    Else
                        ' An empty stored list makes Min 0, so the panel distances add nothing.
                        For i = 0 To Math.Min(CType(template, M007).Distances.Count, e.Count) - 1
                            totale += e(i)
                        Next
                        pos = chr.Position
                        ' Same formula with totale from e.
                        p0x = pos.X + chr.OffsetOriginPosition.Width + totale + ((chr.Width - W) / 2)
                        pos = chr.Position
                        p0y = pos.Y + chr.OffsetOriginPosition.Height + totale + ((chr.Height - H) / 2)

                    End If
                Else
                    ' Same bound in the explicit branch.
                    For i = 0 To Math.Min(CType(template, M007).Distances.Count, e.Count) - 1
                        totale += e(i)
                    Next
                    ' PosX 30 with offset width 0 and sum 0 gives 30.
                    p0x = PosX + chr.OffsetOriginPosition.Width + totale
                    p0y = PosY + chr.OffsetOriginPosition.Height + totale
                End If
                ' M007's Redraw takes P1 to P7 between e and the origin.
                CType(template, M007).Redraw(W, H, n, e, x1, x2, x3, x4, x5, x6, x7, p0x, p0y)
            ' Same steps as M001, with P1 and P2.
            Case "M008"
                ' chr is the M008 being resized. Only P1 and P2 are read from it.
                Dim chr = CType(template, M008)
                Dim x1 = chr.P1
                Dim x2 = chr.P2
                Dim e As List(Of Double) = New List(Of Double)
                e = RiempiListaDistanze()
                Dim n = NumeroLayerAttivi()
                ' Stored {30} gives n = 2 under this flag.
                If ConsiderOldLayer = True Then
                    e.Clear()
                    e = CType(template, M008).Distances
                    n = CType(template, M008).Distances.Count + 1
                End If
                Dim totale As Double = 0
                Dim p0x, p0y As Double
                If PosX = -1 And PosY = -1 Then
                    If ConsiderOlDistances = False Then
                        ' The stored list {30} gives totale 30.
                        For i = 0 To CType(template, M008).Distances.Count - 1
                            totale += CType(template, M008).Distances(i)
                        Next
                        pos = chr.Position
                        ' Position.X 30, offset width 30, totale 30 and width 90 resized to 30
                        ' give 30 + 30 + 30 + 30 = 120.
                        p0x = pos.X + chr.OffsetOriginPosition.Width + totale + ((chr.Width - W) / 2)
                        pos = chr.Position
                        ' Position.Y 30, offset height 30, totale 30 and height 90 resized to 150
                        ' give 30 + 30 + 30 - 30 = 60.
                        p0y = pos.Y + chr.OffsetOriginPosition.Height + totale + ((chr.Height - H) / 2)

                    Else
                        ' Panel e {10, 10} against one stored distance gives totale 10.
                        For i = 0 To Math.Min(CType(template, M008).Distances.Count, e.Count) - 1
                            totale += e(i)
                        Next
                        pos = chr.Position
                        ' Position.X 30, offset width 30, totale 10 and width 90 kept give 70.
                        p0x = pos.X + chr.OffsetOriginPosition.Width + totale + ((chr.Width - W) / 2)
                        pos = chr.Position
                        p0y = pos.Y + chr.OffsetOriginPosition.Height + totale + ((chr.Height - H) / 2)

                    End If
                Else
                    ' The explicit branch sums e with the same bound.
                    For i = 0 To Math.Min(CType(template, M008).Distances.Count, e.Count) - 1
                        totale += e(i)
                    Next
                    ' PosX 0 with offset width 30 and sum 30 gives 60.
                    p0x = PosX + chr.OffsetOriginPosition.Width + totale
                    p0y = PosY + chr.OffsetOriginPosition.Height + totale
                End If
                ' Argument order: size, layers, distances, P1, P2, origin.
                CType(template, M008).Redraw(W, H, n, e, x1, x2, p0x, p0y)
            ' Same steps as M001, with P1 and P2.
            Case "M009"
                ' chr is the M009 being resized. P1 and P2 are read from it.
                Dim chr = CType(template, M009)
                Dim x1 = chr.P1
                Dim x2 = chr.P2
                Dim e As List(Of Double) = New List(Of Double)
                e = RiempiListaDistanze()
                Dim n = NumeroLayerAttivi()
                ' Stored {1, 2} gives n = 3 under this flag.
                If ConsiderOldLayer = True Then
                    e.Clear()
                    e = CType(template, M009).Distances
                    n = CType(template, M009).Distances.Count + 1
                End If
                Dim totale As Double = 0
                Dim p0x, p0y As Double
                If PosX = -1 And PosY = -1 Then
                    If ConsiderOlDistances = False Then
                        ' The stored list {1, 2} gives totale 3.
                        For i = 0 To CType(template, M009).Distances.Count - 1
                            totale += CType(template, M009).Distances(i)
                        Next
                        pos = chr.Position
                        ' Position.X 1, offset width 2, totale 3 and width 10 resized to 6 give 1
                        ' + 2 + 3 + 2 = 8.
                        p0x = pos.X + chr.OffsetOriginPosition.Width + totale + ((chr.Width - W) / 2)
                        pos = chr.Position
                        ' Position.Y 1, offset height 2, totale 3 and height 10 resized to 14 give
                        ' 1 + 2 + 3 - 2 = 4.
                        p0y = pos.Y + chr.OffsetOriginPosition.Height + totale + ((chr.Height - H) / 2)

                    Else
                        ' Panel e {1} against two stored distances gives totale 1.
                        For i = 0 To Math.Min(CType(template, M009).Distances.Count, e.Count) - 1
                            totale += e(i)
                        Next
                        pos = chr.Position
                        ' Position.X 1, offset width 2, totale 1 and width 10 kept give 4.
                        p0x = pos.X + chr.OffsetOriginPosition.Width + totale + ((chr.Width - W) / 2)
                        pos = chr.Position
                        p0y = pos.Y + chr.OffsetOriginPosition.Height + totale + ((chr.Height - H) / 2)

                    End If
                Else
                    ' The explicit branch sums e with the same bound.
                    For i = 0 To Math.Min(CType(template, M009).Distances.Count, e.Count) - 1
                        totale += e(i)
                    Next
                    ' PosX 0 with offset width 2 and sum 3 gives 5.
                    p0x = PosX + chr.OffsetOriginPosition.Width + totale
                    p0y = PosY + chr.OffsetOriginPosition.Height + totale
                End If
                ' M009's Redraw takes P1 and P2 between e and the origin.
                CType(template, M009).Redraw(W, H, n, e, x1, x2, p0x, p0y)
            ' Same steps as M001, with P1 to P7.
            Case "M010"
                ' chr is the M010 being resized. P1 to P7 are read from it.
                Dim chr = CType(template, M010)
                Dim x1 = chr.P1
                Dim x2 = chr.P2
                Dim x3 = chr.P3
                Dim x4 = chr.P4
                Dim x5 = chr.P5
                Dim x6 = chr.P6
                Dim x7 = chr.P7
                Dim e As List(Of Double) = New List(Of Double)
                e = RiempiListaDistanze()
                Dim n = NumeroLayerAttivi()
                ' Stored {40, 40} gives n = 3 under this flag.
                If ConsiderOldLayer = True Then
                    e.Clear()
                    e = CType(template, M010).Distances
                    n = CType(template, M010).Distances.Count + 1
                End If
                Dim totale As Double = 0
                Dim p0x, p0y As Double
                If PosX = -1 And PosY = -1 Then
                    If ConsiderOlDistances = False Then
                        ' The stored list {40, 40} gives totale 80.
                        For i = 0 To CType(template, M010).Distances.Count - 1
                            totale += CType(template, M010).Distances(i)
                        Next
                        pos = chr.Position
                        ' Position.X 400, offset width 40, totale 80 and width 800 resized to 600
                        ' give 400 + 40 + 80 + 100 = 620.
                        p0x = pos.X + chr.OffsetOriginPosition.Width + totale + ((chr.Width - W) / 2)
                        pos = chr.Position
                        ' Position.Y 400, offset height 40, totale 80 and height 800 resized to
                        ' 1000 give 400 + 40 + 80 - 100 = 420.
                        p0y = pos.Y + chr.OffsetOriginPosition.Height + totale + ((chr.Height - H) / 2)

                    Else
                        ' Panel e {10, 10, 10} against two stored distances gives totale 20.
                        For i = 0 To Math.Min(CType(template, M010).Distances.Count, e.Count) - 1
                            totale += e(i)
                        Next
                        pos = chr.Position
                        ' Position.X 400, offset width 40, totale 20 and width 800 kept give 460.
                        p0x = pos.X + chr.OffsetOriginPosition.Width + totale + ((chr.Width - W) / 2)
                        pos = chr.Position
                        p0y = pos.Y + chr.OffsetOriginPosition.Height + totale + ((chr.Height - H) / 2)

                    End If
                Else
                    ' The explicit branch sums e with the same bound.
                    For i = 0 To Math.Min(CType(template, M010).Distances.Count, e.Count) - 1
                        totale += e(i)
                    Next
                    ' PosX 0 with offset width 40 and sum 80 gives 120.
                    p0x = PosX + chr.OffsetOriginPosition.Width + totale
                    p0y = PosY + chr.OffsetOriginPosition.Height + totale
                End If
                ' Argument order: size, layers, distances, P1 to P7, origin.
                CType(template, M010).Redraw(W, H, n, e, x1, x2, x3, x4, x5, x6, x7, p0x, p0y)
            ' Same steps as M001, with P1 to P7.
            Case "M011"
                ' chr is the M011 being resized. P1 to P7 are read from it.
                Dim chr = CType(template, M011)
                Dim x1 = chr.P1
                Dim x2 = chr.P2
                Dim x3 = chr.P3
                Dim x4 = chr.P4
                Dim x5 = chr.P5
                Dim x6 = chr.P6
                Dim x7 = chr.P7
                Dim e As List(Of Double) = New List(Of Double)
                e = RiempiListaDistanze()
                Dim n = NumeroLayerAttivi()
                ' An empty stored list gives n = 1 under this flag.
                If ConsiderOldLayer = True Then
                    e.Clear()
                    e = CType(template, M011).Distances
                    n = CType(template, M011).Distances.Count + 1
                End If
                Dim totale As Double = 0
                Dim p0x, p0y As Double
                If PosX = -1 And PosY = -1 Then
                    If ConsiderOlDistances = False Then
                        ' With no stored distances totale stays 0.
                        For i = 0 To CType(template, M011).Distances.Count - 1
                            totale += CType(template, M011).Distances(i)
                        Next
                        pos = chr.Position
                        ' Position.X 0, offset width 100, totale 0 and width 200 resized to 400
                        ' give 0 + 100 - 100 = 0.
                        p0x = pos.X + chr.OffsetOriginPosition.Width + totale + ((chr.Width - W) / 2)
                        pos = chr.Position
                        ' Position.Y 0, offset height 100, totale 0 and height 200 resized to 100
                        ' give 0 + 100 + 50 = 150.
                        p0y = pos.Y + chr.OffsetOriginPosition.Height + totale + ((chr.Height - H) / 2)

                    Else
                        ' An empty stored list makes Min 0, whatever the panels hold.
                        For i = 0 To Math.Min(CType(template, M011).Distances.Count, e.Count) - 1
                            totale += e(i)
                        Next
                        pos = chr.Position
                        ' Same formula with totale from e.
                        p0x = pos.X + chr.OffsetOriginPosition.Width + totale + ((chr.Width - W) / 2)
                        pos = chr.Position
                        p0y = pos.Y + chr.OffsetOriginPosition.Height + totale + ((chr.Height - H) / 2)

                    End If
                Else
                    ' Same bound in the explicit branch.
                    For i = 0 To Math.Min(CType(template, M011).Distances.Count, e.Count) - 1
                        totale += e(i)
                    Next
                    ' PosX 50 with offset width 100 and sum 0 gives 150.
                    p0x = PosX + chr.OffsetOriginPosition.Width + totale
                    p0y = PosY + chr.OffsetOriginPosition.Height + totale
                End If
                ' M011's Redraw takes P1 to P7 between e and the origin.
                CType(template, M011).Redraw(W, H, n, e, x1, x2, x3, x4, x5, x6, x7, p0x, p0y)
            ' Same steps as M001, with P1 to P5.
            Case "M012"
                ' chr is the M012 being resized. P1 to P5 are read from it.
                Dim chr = CType(template, M012)
                Dim x1 = chr.P1
                Dim x2 = chr.P2
                Dim x3 = chr.P3
                Dim x4 = chr.P4
                Dim x5 = chr.P5
                Dim e As List(Of Double) = New List(Of Double)
                e = RiempiListaDistanze()
                Dim n = NumeroLayerAttivi()
                ' Stored {20, 30} gives n = 3 under this flag.
                If ConsiderOldLayer = True Then
                    e.Clear()
                    e = CType(template, M012).Distances
                    n = CType(template, M012).Distances.Count + 1
                End If
                Dim totale As Double = 0
                Dim p0x, p0y As Double
                If PosX = -1 And PosY = -1 Then
                    If ConsiderOlDistances = False Then
                        ' The stored list {20, 30} gives totale 50.
                        For i = 0 To CType(template, M012).Distances.Count - 1
                            totale += CType(template, M012).Distances(i)
                        Next
                        pos = chr.Position
                        ' Position.X 120, offset width 30, totale 50 and width kept at 240 give
                        ' 200.
                        p0x = pos.X + chr.OffsetOriginPosition.Width + totale + ((chr.Width - W) / 2)
                        pos = chr.Position
                        ' Position.Y 120, offset height 30, totale 50 and height 240 resized to
                        ' 200 give 120 + 30 + 50 + 20 = 220.
                        p0y = pos.Y + chr.OffsetOriginPosition.Height + totale + ((chr.Height - H) / 2)

                    Else
                        ' Panel e {5, 5, 5} against two stored distances gives totale 10.
                        For i = 0 To Math.Min(CType(template, M012).Distances.Count, e.Count) - 1
                            totale += e(i)
                        Next
                        pos = chr.Position
                        ' Position.X 120, offset width 30, totale 10 and width 240 kept give 160.
                        p0x = pos.X + chr.OffsetOriginPosition.Width + totale + ((chr.Width - W) / 2)
                        pos = chr.Position
                        p0y = pos.Y + chr.OffsetOriginPosition.Height + totale + ((chr.Height - H) / 2)

                    End If
                Else
                    ' The explicit branch sums e with the same bound.
                    For i = 0 To Math.Min(CType(template, M012).Distances.Count, e.Count) - 1
                        totale += e(i)
                    Next
                    ' PosX 0 with offset width 30 and sum 50 gives 80.
                    p0x = PosX + chr.OffsetOriginPosition.Width + totale
                    p0y = PosY + chr.OffsetOriginPosition.Height + totale
                End If
                ' Argument order: size, layers, distances, P1 to P5, origin.
                CType(template, M012).Redraw(W, H, n, e, x1, x2, x3, x4, x5, p0x, p0y)
            ' Same steps as M001, with P1 to P4.
            Case "M013"
                ' chr is the M013 being resized. P1 to P4 are read from it.
                Dim chr = CType(template, M013)
                Dim x1 = chr.P1
                Dim x2 = chr.P2
                Dim x3 = chr.P3
                Dim x4 = chr.P4
                Dim e As List(Of Double) = New List(Of Double)
                e = RiempiListaDistanze()
                Dim n = NumeroLayerAttivi()
                ' Stored {6, 6} gives n = 3 under this flag.
                If ConsiderOldLayer = True Then
                    e.Clear()
                    e = CType(template, M013).Distances
                    n = CType(template, M013).Distances.Count + 1
                End If
                Dim totale As Double = 0
                Dim p0x, p0y As Double
                If PosX = -1 And PosY = -1 Then
                    If ConsiderOlDistances = False Then
                        ' The stored list {6, 6} gives totale 12.
                        For i = 0 To CType(template, M013).Distances.Count - 1
                            totale += CType(template, M013).Distances(i)
                        Next
                        pos = chr.Position
                        ' Position.X 60, offset width 6, totale 12 and width 48 resized to 36 give
                        ' 60 + 6 + 12 + 6 = 84.
                        p0x = pos.X + chr.OffsetOriginPosition.Width + totale + ((chr.Width - W) / 2)
                        pos = chr.Position
                        ' Position.Y 60, offset height 6, totale 12 and height 48 resized to 60
                        ' give 60 + 6 + 12 - 6 = 72.
                        p0y = pos.Y + chr.OffsetOriginPosition.Height + totale + ((chr.Height - H) / 2)

                    Else
                        ' Panel e {4} against two stored distances gives totale 4.
                        For i = 0 To Math.Min(CType(template, M013).Distances.Count, e.Count) - 1
                            totale += e(i)
                        Next
                        pos = chr.Position
                        ' Position.X 60, offset width 6, totale 4 and width 48 kept give 70.
                        p0x = pos.X + chr.OffsetOriginPosition.Width + totale + ((chr.Width - W) / 2)
                        pos = chr.Position
                        p0y = pos.Y + chr.OffsetOriginPosition.Height + totale + ((chr.Height - H) / 2)

                    End If
                Else
                    ' The explicit branch sums e with the same bound.
                    For i = 0 To Math.Min(CType(template, M013).Distances.Count, e.Count) - 1
                        totale += e(i)
                    Next
                    ' PosX 0 with offset width 6 and sum 12 gives 18.
                    p0x = PosX + chr.OffsetOriginPosition.Width + totale
                    p0y = PosY + chr.OffsetOriginPosition.Height + totale
                End If
                ' M013's Redraw takes P1 to P4 between e and the origin.
                CType(template, M013).Redraw(W, H, n, e, x1, x2, x3, x4, p0x, p0y)
            ' Same steps as M001, with P1 to P4.
            Case "M014"
                ' chr is the M014 being resized. P1 to P4 are read from it.
                Dim chr = CType(template, M014)
                Dim x1 = chr.P1
                Dim x2 = chr.P2
                Dim x3 = chr.P3
                Dim x4 = chr.P4
                Dim e As List(Of Double) = New List(Of Double)
                e = RiempiListaDistanze()
                Dim n = NumeroLayerAttivi()
                ' Stored {25, 50} gives n = 3 under this flag.
                If ConsiderOldLayer = True Then
                    e.Clear()
                    e = CType(template, M014).Distances
                    n = CType(template, M014).Distances.Count + 1
                End If
                Dim totale As Double = 0
                Dim p0x, p0y As Double
                If PosX = -1 And PosY = -1 Then
                    If ConsiderOlDistances = False Then
                        ' The stored list {25, 50} gives totale 75.
                        For i = 0 To CType(template, M014).Distances.Count - 1
                            totale += CType(template, M014).Distances(i)
                        Next
                        pos = chr.Position
                        ' Position.X 250, offset width 25, totale 75 and width 500 resized to 600
                        ' give 250 + 25 + 75 - 50 = 300.
                        p0x = pos.X + chr.OffsetOriginPosition.Width + totale + ((chr.Width - W) / 2)
                        pos = chr.Position
                        ' Position.Y 250, offset height 25, totale 75 and height 500 resized to
                        ' 400 give 250 + 25 + 75 + 50 = 400.
                        p0y = pos.Y + chr.OffsetOriginPosition.Height + totale + ((chr.Height - H) / 2)

                    Else
                        ' Panel e {10, 10, 10} against two stored distances gives totale 20.
                        For i = 0 To Math.Min(CType(template, M014).Distances.Count, e.Count) - 1
                            totale += e(i)
                        Next
                        pos = chr.Position
                        ' Position.X 250, offset width 25, totale 20 and width 500 kept give 295.
                        p0x = pos.X + chr.OffsetOriginPosition.Width + totale + ((chr.Width - W) / 2)
                        pos = chr.Position
                        p0y = pos.Y + chr.OffsetOriginPosition.Height + totale + ((chr.Height - H) / 2)

                    End If
                Else
                    ' The explicit branch sums e with the same bound.
                    For i = 0 To Math.Min(CType(template, M014).Distances.Count, e.Count) - 1
                        totale += e(i)
                    Next
                    ' PosX 0 with offset width 25 and sum 75 gives 100.
                    p0x = PosX + chr.OffsetOriginPosition.Width + totale
                    p0y = PosY + chr.OffsetOriginPosition.Height + totale
                End If
                ' Argument order: size, layers, distances, P1 to P4, origin.
                CType(template, M014).Redraw(W, H, n, e, x1, x2, x3, x4, p0x, p0y)
            ' Same steps as M001, with P1 to P6.
            Case "M015"
                ' chr is the M015 being resized. P1 to P6 are read from it.
                Dim chr = CType(template, M015)
                Dim x1 = chr.P1
                Dim x2 = chr.P2
                Dim x3 = chr.P3
                Dim x4 = chr.P4
                Dim x5 = chr.P5
                Dim x6 = chr.P6
                Dim e As List(Of Double) = New List(Of Double)
                e = RiempiListaDistanze()
                Dim n = NumeroLayerAttivi()
                ' Stored {40} gives n = 2 under this flag.
                If ConsiderOldLayer = True Then
                    e.Clear()
                    e = CType(template, M015).Distances
                    n = CType(template, M015).Distances.Count + 1
                End If
                Dim totale As Double = 0
                Dim p0x, p0y As Double
                If PosX = -1 And PosY = -1 Then
                    If ConsiderOlDistances = False Then
                        ' The stored list {40} gives totale 40.
                        For i = 0 To CType(template, M015).Distances.Count - 1
                            totale += CType(template, M015).Distances(i)
                        Next
                        pos = chr.Position
                        ' Position.X 10, offset width 0, totale 40 and width 100 resized to 60
                        ' give 10 + 40 + 20 = 70.
                        p0x = pos.X + chr.OffsetOriginPosition.Width + totale + ((chr.Width - W) / 2)
                        pos = chr.Position
                        ' Position.Y 10, offset height 0, totale 40 and height 100 resized to 140
                        ' give 10 + 40 - 20 = 30.
                        p0y = pos.Y + chr.OffsetOriginPosition.Height + totale + ((chr.Height - H) / 2)

                    Else
                        ' Panel e {15, 15} against one stored distance gives totale 15.
                        For i = 0 To Math.Min(CType(template, M015).Distances.Count, e.Count) - 1
                            totale += e(i)
                        Next
                        pos = chr.Position
                        ' Position.X 10, offset width 0, totale 15 and width 100 kept give 25.
                        p0x = pos.X + chr.OffsetOriginPosition.Width + totale + ((chr.Width - W) / 2)
                        pos = chr.Position
                        p0y = pos.Y + chr.OffsetOriginPosition.Height + totale + ((chr.Height - H) / 2)

                    End If
                Else
                    ' The explicit branch sums e with the same bound.
                    For i = 0 To Math.Min(CType(template, M015).Distances.Count, e.Count) - 1
                        totale += e(i)
                    Next
                    ' PosX 0 with offset width 0 and sum 40 gives 40.
                    p0x = PosX + chr.OffsetOriginPosition.Width + totale
                    p0y = PosY + chr.OffsetOriginPosition.Height + totale
                End If
                ' M015's Redraw takes P1 to P6 between e and the origin.
                CType(template, M015).Redraw(W, H, n, e, x1, x2, x3, x4, x5, x6, p0x, p0y)
            ' Same steps as M001, with P1 to P6.
            Case "M016"
                ' chr is the M016 being resized. P1 to P6 are read from it.
                Dim chr = CType(template, M016)
                Dim x1 = chr.P1
                Dim x2 = chr.P2
                Dim x3 = chr.P3
                Dim x4 = chr.P4
                Dim x5 = chr.P5
                Dim x6 = chr.P6
                Dim e As List(Of Double) = New List(Of Double)
                e = RiempiListaDistanze()
                Dim n = NumeroLayerAttivi()
                ' Stored {15, 30} gives n = 3 under this flag.
                If ConsiderOldLayer = True Then
                    e.Clear()
                    e = CType(template, M016).Distances
                    n = CType(template, M016).Distances.Count + 1
                End If
                Dim totale As Double = 0
                Dim p0x, p0y As Double
                If PosX = -1 And PosY = -1 Then
                    If ConsiderOlDistances = False Then
                        ' The stored list {15, 30} gives totale 45.
                        For i = 0 To CType(template, M016).Distances.Count - 1
                            totale += CType(template, M016).Distances(i)
                        Next
                        pos = chr.Position
                        ' Position.X 0, offset width 15, totale 45 and width kept at 300 give 60.
                        p0x = pos.X + chr.OffsetOriginPosition.Width + totale + ((chr.Width - W) / 2)
                        pos = chr.Position
                        ' Position.Y 0, offset height 15, totale 45 and height 300 resized to 200
                        ' give 0 + 15 + 45 + 50 = 110.
                        p0y = pos.Y + chr.OffsetOriginPosition.Height + totale + ((chr.Height - H) / 2)

                    Else
                        ' Panel e {5} against two stored distances gives totale 5.
                        For i = 0 To Math.Min(CType(template, M016).Distances.Count, e.Count) - 1
                            totale += e(i)
                        Next
                        pos = chr.Position
                        ' Position.X 0, offset width 15, totale 5 and width 300 kept give 20.
                        p0x = pos.X + chr.OffsetOriginPosition.Width + totale + ((chr.Width - W) / 2)
                        pos = chr.Position
                        p0y = pos.Y + chr.OffsetOriginPosition.Height + totale + ((chr.Height - H) / 2)

                    End If
                Else
                    ' The explicit branch sums e with the same bound.
                    For i = 0 To Math.Min(CType(template, M016).Distances.Count, e.Count) - 1
                        totale += e(i)
                    Next
                    ' PosX 10 with offset width 15 and sum 45 gives 70.
                    p0x = PosX + chr.OffsetOriginPosition.Width + totale
                    p0y = PosY + chr.OffsetOriginPosition.Height + totale
                End If
                ' Argument order: size, layers, distances, P1 to P6, origin.
                CType(template, M016).Redraw(W, H, n, e, x1, x2, x3, x4, x5, x6, p0x, p0y)
            ' Same steps as M001, with P1 to P6.
            Case "M017"
                ' chr is the M017 being resized. P1 to P6 are read from it.
                Dim chr = CType(template, M017)
                Dim x1 = chr.P1
                Dim x2 = chr.P2
                Dim x3 = chr.P3
                Dim x4 = chr.P4
                Dim x5 = chr.P5
                Dim x6 = chr.P6
                Dim e As List(Of Double) = New List(Of Double)
                e = RiempiListaDistanze()
                Dim n = NumeroLayerAttivi()
                ' Stored {10, 10} gives n = 3 under this flag.
                If ConsiderOldLayer = True Then
                    e.Clear()
                    e = CType(template, M017).Distances
                    n = CType(template, M017).Distances.Count + 1
                End If
                Dim totale As Double = 0
                Dim p0x, p0y As Double
                If PosX = -1 And PosY = -1 Then
                    If ConsiderOlDistances = False Then
                        ' The stored list {10, 10} gives totale 20.
                        For i = 0 To CType(template, M017).Distances.Count - 1
                            totale += CType(template, M017).Distances(i)
                        Next
                        pos = chr.Position
                        ' Position.X 90, offset width 10, totale 20 and width 180 resized to 120
                        ' give 90 + 10 + 20 + 30 = 150.
                        p0x = pos.X + chr.OffsetOriginPosition.Width + totale + ((chr.Width - W) / 2)
                        pos = chr.Position
                        ' Position.Y 90, offset height 10, totale 20 and height 180 resized to 240
                        ' give 90 + 10 + 20 - 30 = 90.
                        p0y = pos.Y + chr.OffsetOriginPosition.Height + totale + ((chr.Height - H) / 2)

                    Else
                        ' Panel e {3, 3, 3} against two stored distances gives totale 6.
                        For i = 0 To Math.Min(CType(template, M017).Distances.Count, e.Count) - 1
                            totale += e(i)
                        Next
                        pos = chr.Position
                        ' Position.X 90, offset width 10, totale 6 and width 180 kept give 106.
                        p0x = pos.X + chr.OffsetOriginPosition.Width + totale + ((chr.Width - W) / 2)
                        pos = chr.Position
                        p0y = pos.Y + chr.OffsetOriginPosition.Height + totale + ((chr.Height - H) / 2)

                    End If
                Else
                    ' The explicit branch sums e with the same bound.
                    For i = 0 To Math.Min(CType(template, M017).Distances.Count, e.Count) - 1
                        totale += e(i)
                    Next
                    ' PosX 0 with offset width 10 and sum 20 gives 30.
                    p0x = PosX + chr.OffsetOriginPosition.Width + totale
                    p0y = PosY + chr.OffsetOriginPosition.Height + totale
                End If
                ' M017's Redraw takes P1 to P6 between e and the origin.
                CType(template, M017).Redraw(W, H, n, e, x1, x2, x3, x4, x5, x6, p0x, p0y)
            ' Same steps as M001, with P1 to P8.
            Case "M018"
                ' chr is the M018 being resized. P1 to P8 are read from it.
                Dim chr = CType(template, M018)
                Dim x1 = chr.P1
                Dim x2 = chr.P2
                Dim x3 = chr.P3
                Dim x4 = chr.P4
                Dim x5 = chr.P5
                Dim x6 = chr.P6
                Dim x7 = chr.P7
                ' P8 is the last extra value M018's Redraw expects before the origin.
                Dim x8 = chr.P8
                Dim e As List(Of Double) = New List(Of Double)
                e = RiempiListaDistanze()
                Dim n = NumeroLayerAttivi()
                ' Stored {44, 44} gives n = 3 under this flag.
                If ConsiderOldLayer = True Then
                    e.Clear()
                    e = CType(template, M018).Distances
                    n = CType(template, M018).Distances.Count + 1
                End If
                Dim totale As Double = 0
                Dim p0x, p0y As Double
                If PosX = -1 And PosY = -1 Then
                    If ConsiderOlDistances = False Then
                        ' The stored list {44, 44} gives totale 88.
                        For i = 0 To CType(template, M018).Distances.Count - 1
                            totale += CType(template, M018).Distances(i)
                        Next
                        pos = chr.Position
                        ' Position.X 300, offset width 12, totale 88 and width 400 resized to 300
                        ' give 300 + 12 + 88 + 50 = 450.
                        p0x = pos.X + chr.OffsetOriginPosition.Width + totale + ((chr.Width - W) / 2)
                        pos = chr.Position
                        ' Position.Y 300, offset height 12, totale 88 and height kept at 400 give
                        ' 400.
                        p0y = pos.Y + chr.OffsetOriginPosition.Height + totale + ((chr.Height - H) / 2)

                    Else
                        ' Panel e {8} against two stored distances gives totale 8.
                        For i = 0 To Math.Min(CType(template, M018).Distances.Count, e.Count) - 1
                            totale += e(i)
                        Next
                        pos = chr.Position
                        ' Position.X 300, offset width 12, totale 8 and width 400 kept give 320.
                        p0x = pos.X + chr.OffsetOriginPosition.Width + totale + ((chr.Width - W) / 2)
                        pos = chr.Position
                        p0y = pos.Y + chr.OffsetOriginPosition.Height + totale + ((chr.Height - H) / 2)

                    End If
                Else
                    ' The explicit branch sums e with the same bound.
                    For i = 0 To Math.Min(CType(template, M018).Distances.Count, e.Count) - 1
                        totale += e(i)
                    Next
                    ' PosX 0 with offset width 12 and sum 88 gives 100.
                    p0x = PosX + chr.OffsetOriginPosition.Width + totale
                    p0y = PosY + chr.OffsetOriginPosition.Height + totale
                End If
                ' Argument order: size, layers, distances, P1 to P8, origin.
                CType(template, M018).Redraw(W, H, n, e, x1, x2, x3, x4, x5, x6, x7, x8, p0x, p0y)
            ' Same steps as M001, with P1 to P6.
            Case "M019"
                ' chr is the M019 being resized. P1 to P6 are read from it.
                Dim chr = CType(template, M019)
                Dim x1 = chr.P1
                Dim x2 = chr.P2
                Dim x3 = chr.P3
                Dim x4 = chr.P4
                Dim x5 = chr.P5
                Dim x6 = chr.P6
                Dim e As List(Of Double) = New List(Of Double)
                e = RiempiListaDistanze()
                Dim n = NumeroLayerAttivi()
                ' Stored {5} gives n = 2 under this flag.
                If ConsiderOldLayer = True Then
                    e.Clear()
                    e = CType(template, M019).Distances
                    n = CType(template, M019).Distances.Count + 1
                End If
                Dim totale As Double = 0
                Dim p0x, p0y As Double
                If PosX = -1 And PosY = -1 Then
                    If ConsiderOlDistances = False Then
                        ' The stored list {5} gives totale 5.
                        For i = 0 To CType(template, M019).Distances.Count - 1
                            totale += CType(template, M019).Distances(i)
                        Next
                        pos = chr.Position
                        ' Position.X 5, offset width 5, totale 5 and width 30 resized to 20 give 5
                        ' + 5 + 5 + 5 = 20.
                        p0x = pos.X + chr.OffsetOriginPosition.Width + totale + ((chr.Width - W) / 2)
                        pos = chr.Position
                        ' Position.Y 5, offset height 5, totale 5 and height 30 resized to 50 give
                        ' 5 + 5 + 5 - 10 = 5.
                        p0y = pos.Y + chr.OffsetOriginPosition.Height + totale + ((chr.Height - H) / 2)

                    Else
                        ' Panel e {2, 2} against one stored distance gives totale 2.
                        For i = 0 To Math.Min(CType(template, M019).Distances.Count, e.Count) - 1
                            totale += e(i)
                        Next
                        pos = chr.Position
                        ' Position.X 5, offset width 5, totale 2 and width 30 kept give 12.
                        p0x = pos.X + chr.OffsetOriginPosition.Width + totale + ((chr.Width - W) / 2)
                        pos = chr.Position
                        p0y = pos.Y + chr.OffsetOriginPosition.Height + totale + ((chr.Height - H) / 2)

                    End If
                Else
                    ' The explicit branch sums e with the same bound.
                    For i = 0 To Math.Min(CType(template, M019).Distances.Count, e.Count) - 1
                        totale += e(i)
                    Next
                    ' PosX 0 with offset width 5 and sum 5 gives 10.
                    p0x = PosX + chr.OffsetOriginPosition.Width + totale
                    p0y = PosY + chr.OffsetOriginPosition.Height + totale
                End If
                ' M019's Redraw takes P1 to P6 between e and the origin.
                CType(template, M019).Redraw(W, H, n, e, x1, x2, x3, x4, x5, x6, p0x, p0y)
            ' Same steps as M001, with P1 to P3.
            Case "M020"
                ' chr is the M020 being resized. P1 to P3 are read from it.
                Dim chr = CType(template, M020)
                Dim x1 = chr.P1
                Dim x2 = chr.P2
                Dim x3 = chr.P3
                Dim e As List(Of Double) = New List(Of Double)
                e = RiempiListaDistanze()
                Dim n = NumeroLayerAttivi()
                ' Stored {50, 50} gives n = 3 under this flag.
                If ConsiderOldLayer = True Then
                    e.Clear()
                    e = CType(template, M020).Distances
                    n = CType(template, M020).Distances.Count + 1
                End If
                Dim totale As Double = 0
                Dim p0x, p0y As Double
                If PosX = -1 And PosY = -1 Then
                    If ConsiderOlDistances = False Then
                        ' The stored list {50, 50} gives totale 100.
                        For i = 0 To CType(template, M020).Distances.Count - 1
                            totale += CType(template, M020).Distances(i)
                        Next
                        pos = chr.Position
                        ' Position.X 1000, offset width 0, totale 100 and width 2000 resized to
                        ' 1600 give 1000 + 100 + 200 = 1300.
                        p0x = pos.X + chr.OffsetOriginPosition.Width + totale + ((chr.Width - W) / 2)
                        pos = chr.Position
                        ' Position.Y 1000, offset height 0, totale 100 and height kept at 2000
                        ' give 1100.
                        p0y = pos.Y + chr.OffsetOriginPosition.Height + totale + ((chr.Height - H) / 2)

                    Else
                        ' Panel e {25, 25, 25} against two stored distances gives totale 50.
                        For i = 0 To Math.Min(CType(template, M020).Distances.Count, e.Count) - 1
                            totale += e(i)
                        Next
                        pos = chr.Position
                        ' Position.X 1000, offset width 0, totale 50 and width 2000 kept give
                        ' 1050.
                        p0x = pos.X + chr.OffsetOriginPosition.Width + totale + ((chr.Width - W) / 2)
                        pos = chr.Position
                        p0y = pos.Y + chr.OffsetOriginPosition.Height + totale + ((chr.Height - H) / 2)

                    End If
                Else
                    ' The explicit branch sums e with the same bound.
                    For i = 0 To Math.Min(CType(template, M020).Distances.Count, e.Count) - 1
                        totale += e(i)
                    Next
                    ' PosX 0 with offset width 0 and sum 100 gives 100.
                    p0x = PosX + chr.OffsetOriginPosition.Width + totale
                    p0y = PosY + chr.OffsetOriginPosition.Height + totale
                End If
                ' Argument order: size, layers, distances, P1 to P3, origin.
                CType(template, M020).Redraw(W, H, n, e, x1, x2, x3, p0x, p0y)
            ' Same steps as M001, with P1 to P9. Here P9 is passed as read, unlike X025's CInt.
            Case "M021"
                ' chr is the M021 being resized. P1 to P9 are read from it.
                Dim chr = CType(template, M021)
                Dim x1 = chr.P1
                Dim x2 = chr.P2
                Dim x3 = chr.P3
                Dim x4 = chr.P4
                Dim x5 = chr.P5
                Dim x6 = chr.P6
                Dim x7 = chr.P7
                Dim x8 = chr.P8
                ' x9 keeps whatever type P9 has and reaches Redraw without conversion.
                Dim x9 = chr.P9
                Dim e As List(Of Double) = New List(Of Double)
                e = RiempiListaDistanze()
                Dim n = NumeroLayerAttivi()
                ' Stored {8, 8} gives n = 3 under this flag.
                If ConsiderOldLayer = True Then
                    e.Clear()
                    e = CType(template, M021).Distances
                    n = CType(template, M021).Distances.Count + 1
                End If
                Dim totale As Double = 0
                Dim p0x, p0y As Double
                If PosX = -1 And PosY = -1 Then
                    If ConsiderOlDistances = False Then
                        ' The stored list {8, 8} gives totale 16.
                        For i = 0 To CType(template, M021).Distances.Count - 1
                            totale += CType(template, M021).Distances(i)
                        Next
                        pos = chr.Position
                        ' Position.X 40, offset width 4, totale 16 and width 80 resized to 40 give
                        ' 40 + 4 + 16 + 20 = 80.
                        p0x = pos.X + chr.OffsetOriginPosition.Width + totale + ((chr.Width - W) / 2)
                        pos = chr.Position
                        ' Position.Y 40, offset height 4, totale 16 and height 80 resized to 120
                        ' give 40 + 4 + 16 - 20 = 40.
                        p0y = pos.Y + chr.OffsetOriginPosition.Height + totale + ((chr.Height - H) / 2)

                    Else
                        ' Panel e {6} against two stored distances gives totale 6.
                        For i = 0 To Math.Min(CType(template, M021).Distances.Count, e.Count) - 1
                            totale += e(i)
                        Next
                        pos = chr.Position
                        ' Position.X 40, offset width 4, totale 6 and width 80 kept give 50.
                        p0x = pos.X + chr.OffsetOriginPosition.Width + totale + ((chr.Width - W) / 2)
                        pos = chr.Position
                        p0y = pos.Y + chr.OffsetOriginPosition.Height + totale + ((chr.Height - H) / 2)

                    End If
                Else
                    ' The explicit branch sums e with the same bound.
                    For i = 0 To Math.Min(CType(template, M021).Distances.Count, e.Count) - 1
                        totale += e(i)
                    Next
                    ' PosX 0 with offset width 4 and sum 16 gives 20.
                    p0x = PosX + chr.OffsetOriginPosition.Width + totale
                    p0y = PosY + chr.OffsetOriginPosition.Height + totale
                End If
                ' Argument order: size, layers, distances, P1 to P9, origin.
                CType(template, M021).Redraw(W, H, n, e, x1, x2, x3, x4, x5, x6, x7, x8, x9, p0x, p0y)
            ' X014 mixes both schemes depending on ConsiderOlDistances, and passes P1 and P2 back.
            Case "X014"
                ' chr is the X014 being resized. Its Position, size, offset and Distances feed the
                ' branches below.
                Dim chr = CType(template, X014)
                Dim x1 = chr.P1
                ' P1 and P2 are captured before Redraw and passed back unchanged.
                Dim x2 = chr.P2

                Dim e As List(Of Double) = New List(Of Double)
                e = RiempiListaDistanze()
                Dim n = NumeroLayerAttivi()
                ' Stored {20, 20} gives n = 3 under this flag.
                If ConsiderOldLayer = True Then
                    e.Clear()
                    e = CType(template, X014).Distances
                    n = CType(template, X014).Distances.Count + 1
                End If
                Dim totale As Double = 0
                Dim p0x, p0y As Double
                ' Both -1 selects one of two placement schemes, chosen by ConsiderOlDistances.
                If PosX = -1 And PosY = -1 Then
                    If ConsiderOlDistances = False Then
                        ' Only this branch of X014 reads the stored distances for the origin.
                        For i = 0 To CType(template, X014).Distances.Count - 1
                            totale += CType(template, X014).Distances(i)
                        Next
                        pos = chr.Position
                        ' Position.X 60, stored sum 40 and width 200 resized to 100 give 60 + 40 +
                        ' 50 = 150, with no offset.
                        p0x = pos.X + totale + ((chr.Width - W) / 2)
                        pos = chr.Position
                        ' Position.Y 60, sum 40 and height 200 resized to 300 give 60 + 40 - 50 =
                        ' 50.
                        p0y = pos.Y + totale + ((chr.Height - H) / 2)
                    Else
                        ' Unlike the other cases with a distance sum, X014 with
                        ' ConsiderOlDistances True ignores the distances and places by
                        ' OffsetOriginPosition plus the centring term. Only the False branch adds
                        ' the summed old distances.
                        pos = chr.Position
                        ' Position.X 60, offset width 15 and width 200 resized to 100 give 60 + 15
                        ' + 50 = 125, with no distance sum.
                        p0x = pos.X + chr.OffsetOriginPosition.Width + ((chr.Width - W) / 2)
                        pos = chr.Position
                        ' Position.Y 60, offset height 15 and height 200 resized to 300 give 60 +
                        ' 15 - 50 = 25.
                        p0y = pos.Y + chr.OffsetOriginPosition.Height + ((chr.Height - H) / 2)
                    End If
                Else
                    ' The explicit position uses the offset only. The distances in e affect Redraw
                    ' but not the origin.
                    p0x = PosX + chr.OffsetOriginPosition.Width
                    ' PosY 10 with offset height 15 gives 25.
                    p0y = PosY + chr.OffsetOriginPosition.Height
                End If
                ' Argument order: size, layers, distances, P1, P2, origin.
                CType(template, X014).Redraw(W, H, n, e, x1, x2, p0x, p0y)
            ' Same steps as S001.
            Case "P014"
                ' c is the P014 being resized, placed by the distance sum like S001.
                Dim c As P014 = CType(template, P014)
                Dim e As List(Of Double) = New List(Of Double)
                e = RiempiListaDistanze()
                Dim n = NumeroLayerAttivi()
                ' Stored {10, 20} gives n = 3 under this flag.
                If ConsiderOldLayer = True Then
                    e.Clear()
                    e = CType(template, P014).Distances
                    n = CType(template, P014).Distances.Count + 1
                End If
                Dim totale As Double = 0
                Dim p0x, p0y As Double
                If PosX = -1 And PosY = -1 Then
                    If ConsiderOlDistances = False Then
                        ' The stored list {10, 20} gives totale 30.
                        For i = 0 To CType(template, P014).Distances.Count - 1
                            totale += CType(template, P014).Distances(i)
                        Next
                        pos = c.Position
                        ' Position.X 20, totale 30 and width 140 resized to 100 give 20 + 30 + 20
                        ' = 70.
                        p0x = pos.X + totale + ((c.Width - W) / 2)
                        pos = c.Position
                        ' Position.Y 20, totale 30 and height 140 resized to 180 give 20 + 30 - 20
                        ' = 30.
                        p0y = pos.Y + totale + ((c.Height - H) / 2)
                    Else
                        ' Panel e {5, 5, 5} against two stored distances gives totale 10.
                        For i = 0 To Math.Min(CType(template, P014).Distances.Count, e.Count) - 1
                            totale += e(i)
                        Next
                        pos = c.Position
                        ' Position.X 20, totale 10 and width 140 kept give 30.
                        p0x = pos.X + totale + ((c.Width - W) / 2)
                        pos = c.Position
                        p0y = pos.Y + totale + ((c.Height - H) / 2)
                    End If
                Else
                    ' The explicit branch sums e with the same bound.
                    For i = 0 To Math.Min(CType(template, P014).Distances.Count, e.Count) - 1
                        totale += e(i)
                    Next
                    ' PosX 0 with totale 30 gives 30.
                    p0x = PosX + totale
                    p0y = PosY + totale
                End If
                ' P014's Redraw takes the same six arguments as S001's.
                CType(template, P014).Redraw(W, H, n, e, p0x, p0y)
            ' Same steps as S001.
            Case "P015"
                ' c is the P015 being resized, placed by the distance sum.
                Dim c As P015 = CType(template, P015)
                Dim e As List(Of Double) = New List(Of Double)
                e = RiempiListaDistanze()
                Dim n = NumeroLayerAttivi()
                ' Stored {10} gives n = 2 under this flag.
                If ConsiderOldLayer = True Then
                    e.Clear()
                    e = CType(template, P015).Distances
                    n = CType(template, P015).Distances.Count + 1
                End If
                Dim totale As Double = 0
                Dim p0x, p0y As Double
                If PosX = -1 And PosY = -1 Then
                    If ConsiderOlDistances = False Then
                        ' The stored list {10} gives totale 10.
                        For i = 0 To CType(template, P015).Distances.Count - 1
                            totale += CType(template, P015).Distances(i)
                        Next
                        pos = c.Position
                        ' Position.X 70, totale 10 and width 60 resized to 90 give 70 + 10 - 15 =
                        ' 65.
                        p0x = pos.X + totale + ((c.Width - W) / 2)
                        pos = c.Position
                        ' Position.Y 70, totale 10 and height 60 resized to 30 give 70 + 10 + 15 =
                        ' 95.
                        p0y = pos.Y + totale + ((c.Height - H) / 2)
                    Else
                        ' Panel e {4, 4} against one stored distance gives totale 4.
                        For i = 0 To Math.Min(CType(template, P015).Distances.Count, e.Count) - 1
                            totale += e(i)
                        Next
                        pos = c.Position
                        ' Position.X 70, totale 4 and width 60 kept give 74.
                        p0x = pos.X + totale + ((c.Width - W) / 2)
                        pos = c.Position
                        p0y = pos.Y + totale + ((c.Height - H) / 2)
                    End If
                Else
                    ' The explicit branch sums e with the same bound.
                    For i = 0 To Math.Min(CType(template, P015).Distances.Count, e.Count) - 1
                        totale += e(i)
                    Next
                    ' PosX 0 with totale 10 gives 10.
                    p0x = PosX + totale
                    p0y = PosY + totale
                End If
                ' P015's Redraw takes size, layers, distances and origin.
                CType(template, P015).Redraw(W, H, n, e, p0x, p0y)
            ' F000 follows the offset pattern with centring and also passes a copy of its corner
            ' path.
            Case "F000"
                ' chr is the F000 being resized. P1, P2, the corner path, Position, size and
                ' offset are read from it.
                Dim chr = CType(template, F000)
                ' P1 and P2 are captured before Redraw and passed back unchanged.
                Dim x1 = chr.P1
                Dim x2 = chr.P2
                ' Freezable.Clone gives a deep, modifiable copy. Redraw therefore gets its own
                ' geometry and works from OriginalCornerPath rather than from a previously resized
                ' path.
                Dim scalare As PathGeometry = chr.OriginalCornerPath.Clone()
                Dim e As List(Of Double) = New List(Of Double)
                e = RiempiListaDistanze()
                Dim n = NumeroLayerAttivi()
                ' Stored {12} gives n = 2 under this flag.
                If ConsiderOldLayer = True Then
                    e.Clear()
                    e = CType(template, F000).Distances
                    n = CType(template, F000).Distances.Count + 1
                End If

                ' F000 uses no distance sum, so no totale is declared for it.
                Dim p0x, p0y As Double
                ' Both -1 keeps the centre in place, shifted by the offset.
                If PosX = -1 And PosY = -1 Then
                    pos = chr.Position
                    ' Position.X 100, offset width 20 and width 300 resized to 200 give 100 + 20 +
                    ' 50 = 170.
                    p0x = pos.X + chr.OffsetOriginPosition.Width + ((chr.Width - W) / 2)
                    pos = chr.Position
                    ' Position.Y 100, offset height 20 and height 300 resized to 400 give 100 + 20
                    ' - 50 = 70.
                    p0y = pos.Y + chr.OffsetOriginPosition.Height + ((chr.Height - H) / 2)
                Else
                    ' PosX 0 with offset width 20 gives 20, with no centring.
                    p0x = PosX + chr.OffsetOriginPosition.Width
                    ' PosY 30 with offset height 20 gives 50.
                    p0y = PosY + chr.OffsetOriginPosition.Height
                End If


                ' F000's Redraw takes P1, P2 and the path before n and e, an order different from
                ' every other Case.
                CType(template, F000).Redraw(W, H, x1, x2, scalare, n, e, p0x, p0y)
        End Select

    End Sub

#End Region
End Class
