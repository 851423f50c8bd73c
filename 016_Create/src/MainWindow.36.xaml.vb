' Applies bevel effects to the images on CanvasPP and to the drawing groups inside them, and
' handles the corner and parameter controls of the main window. setBevel walks the canvas images
' and hands each nested drawing tree to setBevelRec. In that tree, a group with opacity exactly
' 0.99 has its child groups bevelled, and other groups are searched deeper. RebuildCorners reads
' the nine parameter boxes and the corner texts, builds C999 objects, and stores them on the
' template of a PassElement. The corner button highlights the chosen corner and then refreshes the
' parameters of the first selected element.
#Region "Imports"

Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports Xceed.Wpf.Toolkit
Imports System.Windows.Media
Imports System.Windows.Input
Imports System.Windows.Media.Effects
Imports Microsoft.Win32
Imports System.Drawing.Printing
Imports System.Printing
Imports System.Windows.Xps
Imports System.Windows.Xps.Packaging
Imports System.Windows.Markup
Imports System.Xml.XPath
Imports System.Windows.Media.Animation
Imports _0_WPFLibrary

#End Region

Partial Public Class MainWindow
    Inherits Window

#Region "Functions"
    ''' <summary>
    ''' Adds bevel effects when setBevel is True and removes them when it is False. An effect that
    ''' already exists is kept, so calling this twice in a row does not stack or replace effects.
    ''' </summary>
    Private Sub setBevel(ByVal setBevel As Boolean)
        For Each el As UIElement In CanvasPP.Children
            If TypeOf el Is Image Then
                ' Images tagged "MISURINO" never get a bevel: their own effect and the effects of
                ' their top-level drawing groups are always cleared, and the rest of the loop is
                ' skipped for them.
                If CType(el, Image).Tag = "MISURINO" Then
                    el.BitmapEffect = Nothing
                    For Each dg As DrawingGroup In DrGr(el).Children
                        dg.BitmapEffect = Nothing
                    Next
                    Continue For
                End If

                If setBevel Then
                    If el.BitmapEffect Is Nothing Then
                        el.BitmapEffect = FunzioniGrafiche.Bevel(0, 250)
                    End If
                Else
                    el.BitmapEffect = Nothing
                End If
                ' Opacity equal to exactly 0.99 marks the group whose direct children get the
                ' finer bevel. Any other value, even 0.98, sends the group to the recursive search
                ' instead.
                If DrGr(el).Opacity = 0.99 Then
                    For Each dg As DrawingGroup In DrGr(el).Children
                        ' se è impostato setBevel
                        If setBevel Then
                            If dg.BitmapEffect Is Nothing Then
                                dg.BitmapEffect = FunzioniGrafiche.Bevel(1.2, 250, 0.12, 0.5)
                            End If
                        Else
                            dg.BitmapEffect = Nothing
                        End If
                    Next
                Else
                    setBevelRec(DrGr(el), setBevel)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Recursive form of the drawing-group step in setBevel. It stops at the first group with
    ''' opacity 0.99 on each branch, so groups nested below a marked group are not visited.
    ''' </summary>
    Private Sub setBevelRec(ByVal el As DrawingGroup, ByVal setBevel As Boolean)
        If el.Opacity = 0.99 Then
            For Each dg As DrawingGroup In el.Children
                ' se è impostato setBevel
                If setBevel Then
                    If dg.BitmapEffect Is Nothing Then
                        dg.BitmapEffect = FunzioniGrafiche.Bevel(1.2, 250, 0.12, 0.5)
                    End If
                Else
                    dg.BitmapEffect = Nothing
                    dg.BitmapEffect = Nothing
                    dg.BitmapEffect = Nothing
                End If
            Next
        Else
            ' Non-group drawings, such as a GeometryDrawing, are skipped. Only DrawingGroup
            ' children can hold further marked groups.
            For Each dg As Drawing In el.Children
                If TypeOf dg Is DrawingGroup Then
                    setBevelRec(DirectCast(dg, DrawingGroup), setBevel)
                End If
            Next
        End If

    End Sub

#End Region

#Region "Events"


    Private Sub cmdZoom_Click(sender As Object, e As RoutedEventArgs) Handles cmdZoom.Click
        sldZoom.Value = 1
    End Sub

    ''' <summary>
    ''' The corner number comes from the sender's late-bound text. Text from 1 to 4 makes that
    ''' corner's image fully opaque, dims the other three to 0.6, and moves the glow onto its text
    ''' box. Other values change nothing visible.
    ''' </summary>
    Private Sub UpdActiveCorner_ButtonClick(sender As Object, e As RoutedEventArgs) Handles UpdActiveCorner.ButtonClick
        Dim oglow As New OuterGlowBitmapEffect
        oglow.GlowColor = Hex2RGB("#FFB3CA27")
        oglow.GlowSize = 2.9

        Select Case sender.text
            Case 1
                ImgC1.Opacity = 1.0
                ImgC2.Opacity = 0.6
                ImgC3.Opacity = 0.6
                ImgC4.Opacity = 0.6
                txtC1.BitmapEffect = oglow
                txtC2.BitmapEffect = Nothing
                txtC3.BitmapEffect = Nothing
                txtC4.BitmapEffect = Nothing
            Case 2
                ImgC1.Opacity = 0.6
                ImgC2.Opacity = 1.0
                ImgC3.Opacity = 0.6
                ImgC4.Opacity = 0.6
                txtC1.BitmapEffect = Nothing
                txtC2.BitmapEffect = oglow
                txtC3.BitmapEffect = Nothing
                txtC4.BitmapEffect = Nothing
            Case 3
                ImgC1.Opacity = 0.6
                ImgC2.Opacity = 0.6
                ImgC3.Opacity = 1.0
                ImgC4.Opacity = 0.6
                txtC1.BitmapEffect = Nothing
                txtC2.BitmapEffect = Nothing
                txtC3.BitmapEffect = oglow
                txtC4.BitmapEffect = Nothing
            Case 4
                ImgC1.Opacity = 0.6
                ImgC2.Opacity = 0.6
                ImgC3.Opacity = 0.6
                ImgC4.Opacity = 1.0
                txtC1.BitmapEffect = Nothing
                txtC2.BitmapEffect = Nothing
                txtC3.BitmapEffect = Nothing
                txtC4.BitmapEffect = oglow
        End Select
        ' Needs at least one selected PassElement, because index 0 is read without a check.
        Parameters(SelectedPassElements(0))
    End Sub


    Private Sub UpdP1_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles UpdP1.KeyDown, UpdP2.KeyDown, UpdP3.KeyDown, UpdP4.KeyDown, UpdP5.KeyDown, UpdP6.KeyDown, UpdP7.KeyDown, UpdP8.KeyDown, UpdP9.KeyDown, updP10.KeyDown

        ' Enter or Tab applies the edited parameter values. Both keys are handled the same way.
        If e.Key = Key.Enter Or e.Key = Key.Tab Then
            GestioneVariazioneParametri()
        End If


        If e.Key = Key.F1 Then
            Lingua.OpenHelp(23)
        End If

    End Sub

    ''' <summary>
    ''' Corner 0 means the choice comes from the window: all four corners if chkAllCorner is
    ''' checked, otherwise the one in UpdActiveCorner. A corner from 1 to 4 rebuilds only that
    ''' corner and ignores the checkbox.
    ''' </summary>
    Private Sub RebuildCorners(ByVal pel As PassElement, Optional ByVal Corner As Integer = 0)
        Dim DistanceList As New List(Of Double)

        DistanceList = RiempiListaDistanze()


        Dim AbsVertLines As Integer = NumeroLayerAttivi()


        ' Each box that is not numeric becomes 0. For example, UpdP1 holding "abc" gives x1 = 0,
        ' while "12,5" is converted under the current culture. IIf evaluates both branches, so the
        ' text is converted only when it is selected.
        Dim x1 As Double = IIf(IsNumeric(UpdP1.Text), UpdP1.Text, 0) ' Width
        Dim y1 As Double = IIf(IsNumeric(UpdP2.Text), UpdP2.Text, 0)
        Dim zArco1 As Double = IIf(IsNumeric(UpdP3.Text), UpdP3.Text, 0) 'prof
        Dim s1 As Double = IIf(IsNumeric(UpdP4.Text), UpdP4.Text, 0)
        Dim xArco1 As Double = IIf(IsNumeric(UpdP5.Text), UpdP5.Text, 0)
        Dim yArco1 As Double = IIf(IsNumeric(UpdP6.Text), UpdP6.Text, 0)
        Dim z1 As Double = IIf(IsNumeric(UpdP7.Text), UpdP7.Text, 0)
        Dim gola1 As Double = IIf(IsNumeric(UpdP8.Text), UpdP8.Text, 0)
        Dim b1 As Double = IIf(IsNumeric(UpdP9.Text), UpdP9.Text, 0)

        ' An unchecked or indeterminate checkbox (Nothing) counts as False in the If below, so
        ' only one corner is rebuilt.
        Dim AllCorners As Boolean? = If(Corner = 0, chkAllCorner.IsChecked, False)
        If AllCorners Then
            Dim C1 As C999 = Nothing
            Dim C2 As C999 = Nothing
            Dim C3 As C999 = Nothing
            Dim C4 As C999 = Nothing

            ' A blank corner text leaves that corner Nothing, and the template's corner is then
            ' cleared rather than kept.
            If txtC1.Text.Trim <> "" Then C1 = New C999(txtC1.Text, AbsVertLines, DistanceList, x1, y1, zArco1, s1, xArco1, yArco1, z1, gola1, b1, 0)
            If txtC2.Text.Trim <> "" Then C2 = New C999(txtC2.Text, AbsVertLines, DistanceList, x1, y1, zArco1, s1, xArco1, yArco1, z1, gola1, b1, 0)
            If txtC3.Text.Trim <> "" Then C3 = New C999(txtC3.Text, AbsVertLines, DistanceList, x1, y1, zArco1, s1, xArco1, yArco1, z1, gola1, b1, 0)
            If txtC4.Text.Trim <> "" Then C4 = New C999(txtC4.Text, AbsVertLines, DistanceList, x1, y1, zArco1, s1, xArco1, yArco1, z1, gola1, b1, 0)

            pelObjTemplate(pel).C1 = C1
            pelObjTemplate(pel).C2 = C2
            pelObjTemplate(pel).C3 = C3
            pelObjTemplate(pel).C4 = C4
        Else
            If Corner = 0 Then
                Corner = UpdActiveCorner.Text
            End If
            ' The integer Corner is compared with string cases through numeric conversion. For
            ' example, Corner 3 matches "3". Values outside 1 to 4 leave the template unchanged.
            Select Case Corner
                Case "1"
                    Dim C1 As C999 = Nothing

                    If txtC1.Text.Trim <> "" Then C1 = New C999(txtC1.Text, AbsVertLines, DistanceList, x1, y1, zArco1, s1, xArco1, yArco1, z1, gola1, b1, 0)
                    pelObjTemplate(pel).C1 = C1
                Case "2"
                    Dim C2 As C999 = Nothing
                    If txtC2.Text.Trim <> "" Then C2 = New C999(txtC2.Text, AbsVertLines, DistanceList, x1, y1, zArco1, s1, xArco1, yArco1, z1, gola1, b1, 0)
                    pelObjTemplate(pel).C2 = C2
                Case "3"
                    Dim C3 As C999 = Nothing
                    If txtC3.Text.Trim <> "" Then C3 = New C999(txtC3.Text, AbsVertLines, DistanceList, x1, y1, zArco1, s1, xArco1, yArco1, z1, gola1, b1, 0)
                    pelObjTemplate(pel).C3 = C3
                Case "4"
                    Dim C4 As C999 = Nothing
                    If txtC4.Text.Trim <> "" Then C4 = New C999(txtC4.Text, AbsVertLines, DistanceList, x1, y1, zArco1, s1, xArco1, yArco1, z1, gola1, b1, 0)
                    pelObjTemplate(pel).C4 = C4
            End Select
        End If



    End Sub

#End Region


End Class
