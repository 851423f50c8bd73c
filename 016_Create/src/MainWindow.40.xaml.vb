' Lays out a grid of copies of the selected board elements (pelForArrayL) and builds each copy.
' The total, row and column fields are kept consistent by the click and key handlers. Each
' accepted change shows imgWait and calls DrawArray. RiempiListaPos turns the counts, spacings and
' margins into offsets based on the selection's bounding rectangle. BuildArray clones every
' selected element into MyPassP, merges their drawings into one group and moves that group to a
' given point.
Imports System.Security.Permissions
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports System.Windows.Media.Media3D
Imports System.Windows.Ink
Imports System.Windows.Forms
Imports System.Windows.Input
Imports VStudioClass
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports System.Printing
Imports System.Windows.Threading
Imports pco
Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region " Dichiarazioni Variabili e Costanti "
#End Region

    ''' <summary>
    ''' Returns one offset per grid cell, ordered with j in the outer loop. The cell pitch is the
    ''' selection's bound size plus the spacing field. For example, width 10, X spacing 2 and left
    ''' offset 5 give X values 5, 17, 29 for i = 0, 1, 2. The loop limits are the Double field
    ''' values minus one, converted to Integer.
    ''' </summary>
    Private Function RiempiListaPos() As List(Of Point)
        Dim ListArrayPos As New List(Of Point)
        Dim pOffLeft As Double = CType(updLeftB.Text, Double)
        Dim pOffBottom As Double = CType(updBottomB.Text, Double)
        Dim rr As Rect
        ' The bound is taken from the layer named in VSettings.ReferencedLayer, so the pitch
        ' follows that side of the board.
        If VSettings.ReferencedLayer = "Top" Then rr = MultiSelectBoundRealFromList(pelForArrayL) Else rr = MultiSelectBottomBoundRealFromList(pelForArrayL)    'contains the double sided board
        For j As Integer = 0 To CType(updNColonne.Text, Double) - 1
            For i As Integer = 0 To CType(updNRighe.Text, Double) - 1
                Dim p As New Point
                p.X = i * rr.Width + i * CType(updSpaceXArray.Text, Double) + pOffLeft
                p.Y = j * rr.Height + j * CType(updSpaceYArray.Text, Double) + pOffBottom
                ListArrayPos.Add(p)
            Next
        Next
        Return ListArrayPos
    End Function

    Private Sub updNFigureArray_ButtonClick(sender As Object, e As RoutedEventArgs)
        ' Picks the columns as floor(sqrt(total)) and adds just enough rows to hold the remainder.
        ' For a total of 10: col 3, rmn 1 ≤ 3, so 4 rows (12 cells). For 14: rmn 5 > 3, so 5 rows
        ' (15 cells). rmn can reach 2·col, so col+2 rows always suffice.
        Dim col As Integer = Math.Floor(Math.Sqrt(CType(updNFigureArray.Text, Double)))
        updNColonne.Text = col
        Dim rmn As Integer = CType(updNFigureArray.Text, Integer) - (col * col)
        Select Case rmn
            Case 0
                updNRighe.Text = col
            Case Is > 0
                If rmn <= col Then
                    updNRighe.Text = col + 1
                Else
                    updNRighe.Text = col + 2
                End If
        End Select
        imgWait.Visibility = Windows.Visibility.Visible
        DrawArray()
    End Sub

    Private Sub updNFigureArray_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles updNFigureArray.KeyDown
        ' Same row and column split as the button handler, run only when Enter or Tab confirms the
        ' value.
        If e.Key = Key.Enter Or e.Key = Key.Tab Then
            Dim col As Integer = Math.Floor(Math.Sqrt(CType(updNFigureArray.Text, Double)))
            updNColonne.Text = col
            Dim rmn As Integer = CType(updNFigureArray.Text, Integer) - (col * col)
            Select Case rmn
                Case 0
                    updNRighe.Text = col
                Case Is > 0
                    If rmn <= col Then updNRighe.Text = col + 1 Else updNRighe.Text = col + 2
            End Select
            imgWait.Visibility = Windows.Visibility.Visible
            DrawArray()
        End If
        ' F1 opens help topic 9, like the other array fields.
        If e.Key = Key.F1 Then OpenHelp(9)

    End Sub

    Private Sub updNRighe_ButtonClick(sender As Object, e As RoutedEventArgs) Handles updNRighe.ButtonClick
        ' A total of "0" means no total is set yet, so it is filled from rows × columns. Otherwise
        ' the total is kept and the columns are refitted. For example, total 10 with 3 rows gives
        ' ceiling(3.33) = 4 columns.
        If updNFigureArray.Text = "0" Then
            updNFigureArray.Text = CType(updNRighe.Text, Integer) * CType(updNColonne.Text, Integer)
        Else
            updNColonne.Text = Math.Ceiling(CType(updNFigureArray.Text, Integer) / CType(updNRighe.Text, Integer))
        End If

        imgWait.Visibility = Windows.Visibility.Visible
        DrawArray()
    End Sub

    Private Sub updCol_ButtonClick(sender As Object, e As RoutedEventArgs) Handles updNColonne.ButtonClick
        ' Mirror of the row handler: with a total set, the rows are refitted from the column
        ' count.
        If updNFigureArray.Text = "0" Then
            updNFigureArray.Text = CType(updNRighe.Text, Integer) * CType(updNColonne.Text, Integer)
        Else
            updNRighe.Text = Math.Ceiling(CType(updNFigureArray.Text, Integer) / CType(updNColonne.Text, Integer))
        End If

        imgWait.Visibility = Windows.Visibility.Visible
        DrawArray()
    End Sub

    Private Sub updNRighe_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles updNRighe.KeyDown
        ' The fields are recomputed on every key press, but the array is redrawn only on Enter or
        ' Tab.
        If updNFigureArray.Text = "0" Then
            updNFigureArray.Text = CType(updNRighe.Text, Integer) * CType(updNColonne.Text, Integer)
        Else
            updNColonne.Text = Math.Ceiling(CType(updNFigureArray.Text, Integer) / CType(updNRighe.Text, Integer))
        End If

        If e.Key = Key.Enter Or e.Key = Key.Tab Then
            imgWait.Visibility = Windows.Visibility.Visible
            DrawArray()
        End If
        If e.Key = Key.F1 Then OpenHelp(9)
    End Sub

    Private Sub updNCol_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles updNColonne.KeyDown
        If updNFigureArray.Text = "0" Then
            updNFigureArray.Text = CType(updNRighe.Text, Integer) * CType(updNColonne.Text, Integer)
        Else
            updNRighe.Text = Math.Ceiling(CType(updNFigureArray.Text, Integer) / CType(updNColonne.Text, Integer))
        End If

        If e.Key = Key.Enter Or e.Key = Key.Tab Then
            imgWait.Visibility = Windows.Visibility.Visible
            DrawArray()
        End If
        If e.Key = Key.F1 Then OpenHelp(9)
    End Sub

    ''' <summary>
    ''' Shared by both spacing fields. Spacing changes no count, so only an unset total is filled
    ''' before redrawing.
    ''' </summary>
    Private Sub updSpaceXArray_ButtonClick(sender As Object, e As RoutedEventArgs) Handles updSpaceYArray.ButtonClick, updSpaceXArray.ButtonClick
        If updNFigureArray.Text = "0" Then updNFigureArray.Text = CType(updNRighe.Text, Integer) * CType(updNColonne.Text, Integer)
        imgWait.Visibility = Windows.Visibility.Visible
        DrawArray()
    End Sub

    Private Sub updSpaceXArray_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles updSpaceXArray.KeyDown, updSpaceYArray.KeyDown
        If e.Key = Key.Enter Or e.Key = Key.Tab Then
            imgWait.Visibility = Windows.Visibility.Visible
            DrawArray()
        End If
        If e.Key = Key.F1 Then OpenHelp(9)
    End Sub

    Private Sub BuildArray(p As Point)
        ' With nothing selected there is nothing to copy; UNDO is left as it was.
        If pelForArrayL.Count = 0 Then Exit Sub
        ' UNDO is held False while the copies and the temporary images are added and removed, and
        ' it is set back to True before the final move.
        UNDO = False
        ' After the per-copy images are removed, the child at this index is the first one added
        ' and kept during the build, and it is moved to p at the end.
        Dim lastChildrenCount As Integer = CanvasPP.Children.Count
        Dim GroupsL As New List(Of DrawingGroup)
        Dim ImgArrayL As New List(Of Image)
        ' Copied group codes are shifted to start one above MaxCodeGroup's result. For example, if
        ' it returns 4, original groups 0 and 2 become 5 and 7.
        Dim MaxCodeGroupBasePass As Integer = MaxCodeGroup(MyPassP.PassElements) + 1
        For Each PE As PassElement In pelForArrayL
            Dim position As New Point(PE.ObjTemplate.position.x, PE.ObjTemplate.position.y)
            Dim ApList As New List(Of Int16)
            Dim CTypeList As New List(Of EnumClass.TypeOfCut)
            Dim UtensileList As New List(Of String)
            With PE
                ' The aperture layer, cut type and tool code are gathered into parallel lists by
                ' aperture index for the PassElement constructor.
                For ii As Integer = 0 To .Apertures.Count - 1
                    ApList.Add(.Apertures(ii).Layer)      'holds the apertures layer in ApList
                    CTypeList.Add(.Apertures(ii).CutType)        'holds the cutTypes in CTypeList
                    UtensileList.Add(.Apertures(ii).UtensileCode)  'holds the utensilecodes in UtensileList
                Next
            End With
            Dim arr = PE.ObjTemplate.clone
            Dim addPE_ As New PassElement(arr, ApList, CTypeList, UtensileList) 'copy pe to the new one
            addPE_.UpdatePositionAndBounds()
            addPE_.RotationAngle = PE.RotationAngle
            addPE_.InfoLabel = PE.InfoLabel
            addPE_.LiftBlade = PE.LiftBlade
            addPE_.CutIndex = PE.CutIndex
            addPE_.OvalOvercut = PE.OvalOvercut
            For iii As Integer = 0 To PE.Groups.Count - 1
                addPE_.Groups.Add(PE.Groups.Item(iii) + MaxCodeGroupBasePass)
            Next
            addPE_.Draw(CanvasPP, updMatW.Text, updMatH.Text, VSettings.ShowPelLabel, True)
            MyPassP.PassElements.Add(addPE_)
            If PE.RotationAngle <> 0 Or PE.TemplateCode.ToUpper = "V000" Then   'devo riposizionarle
                PosizionaUiEl(CanvasPP.Children(CanvasPP.Children.Count - 1), position)
                addPE_.UpdatePositionAndBounds()
            End If
            GroupsL.Add(CType(CType(CanvasPP.Children(CanvasPP.Children.Count - 1), Image).Source, DrawingImage).Drawing)
            ImgArrayL.Add(CanvasPP.Children(CanvasPP.Children.Count - 1))
        Next
        ' The collected drawings are handed to CreateGroup. The single images are then removed, if
        ' still present, so that each copy is shown only through the group.
        CreateGroup(GroupsL)
        For Each doDelImage As Image In ImgArrayL
            If CanvasPP.Children.Contains(doDelImage) Then CanvasPP.Children.Remove(doDelImage)
        Next
        UNDO = True
        PosizionaUiEl(CanvasPP.Children(lastChildrenCount), p)

    End Sub

End Class
