' Keeps one placed template on a canvas as a list of Apertura objects, one for each PathGeometry
' in the late-bound template's pathgeo list. Each aperture holds its geometry twice: GeoDraw in
' real coordinates and GeoDrawVideo in canvas coordinates. New or ReBuild creates the apertures.
' Draw, Redraw and the RedrawWireFrame methods convert real geometry to canvas geometry and paint
' it. Shift, MoveTo, Rotate, Mirror and RotatePassepartout change one side and convert to the
' other, and UpdatePositionAndBounds then re-derives Position and the four bounds rectangles from
' the last aperture (top) and the first (bottom), writing Position back into the template.
Imports System.IO
Imports System.Printing
Imports System.Printing.Interop
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media

Imports _0_WPFLibrary.GalileoOperations
Imports Create.MeasureLabelAdorner
Imports Create.LabelAdorner
Imports SharpVectors.Rendering.Wpf
Imports SharpVectors.Converters
Imports System.Windows.MessageBox
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media.Effects


Public Class PassElement
    Private _Id As String
    Private _Name As String
    Private _CutIndex As Integer
    Private _InfoLabel As String = ""
    Private _VCutAlignment As Boolean
    ''' <summary>
    ''' Starts at -1 and is only stored and returned here.
    ''' </summary>
    Private _OvalOvercut As Double = -1
    Private _isSpacingReference As Boolean
    ''' <summary>
    ''' OriginalTopSize and OriginalBottomSize are zero-sized after the parameterless constructor
    ''' and 100000000 by 100000000 after the template constructor; they are not read anywhere in
    ''' this class.
    ''' </summary>
    Public OriginalTopSize As Size = New Size()
    Public OriginalBottomSize As Size = New Size()
    Public OriginalPosition As New System.Windows.Point()
    ''' <summary>
    ''' The template is used late-bound. The code reads and writes its position, pathgeo, largeVG,
    ''' width and height members, so any object passed in must expose them.
    ''' </summary>
    Private _ObjTemplate As Object
    Private _TemplateCode As String

    Property Id() As String
        Get
            Return _Id
        End Get
        Set(ByVal value As String)
            _Id = value
        End Set
    End Property

    Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            _Name = value
        End Set
    End Property

    Property CutIndex() As Integer
        Get
            Return _CutIndex
        End Get
        Set(ByVal value As Integer)
            _CutIndex = value
        End Set
    End Property

    Property InfoLabel() As String
        Get
            Return _InfoLabel
        End Get
        Set(ByVal value As String)
            _InfoLabel = value
        End Set
    End Property

    Property VCutAlignment() As Boolean
        Get
            Return _VCutAlignment
        End Get
        Set(ByVal value As Boolean)
            _VCutAlignment = value
        End Set
    End Property

    Property OvalOvercut() As Double
        Get
            Return _OvalOvercut
        End Get
        Set(ByVal value As Double)
            _OvalOvercut = value
        End Set
    End Property

    Property isSpacingReference() As Boolean
        Get
            Return _isSpacingReference
        End Get
        Set(ByVal value As Boolean)
            _isSpacingReference = value
        End Set
    End Property

    ''' <summary>
    ''' Label font size used by both Draw and RefreshInfoLabel when they build the LAbelAdorner;
    ''' defaults to 16.
    ''' </summary>
    Private _FontLabelSize As Double = 16

    Property FontLabelSize() As Double
        Get
            Return _FontLabelSize
        End Get
        Set(ByVal value As Double)
            _FontLabelSize = value
        End Set
    End Property

    ''' <summary>
    ''' Leaves Apertures empty. Most methods index Apertures(Count - 1) and Apertures(0), so one of
    ''' the building methods must run before they are called.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Layers, CutTypes and Utensili are read by the same index as the template's pathgeo list, so
    ''' each needs at least as many entries as there are geometries, or the loop throws.
    ''' </summary>
    Sub New(ByVal Template As Object, ByVal Layers As List(Of Short), ByVal CutTypes As List(Of VStudioClass.EnumClass.TypeOfCut), ByVal Utensili As List(Of String))
        _MyType = ""
        _ObjTemplate = Template

        ' The position member is converted to a Point here, so the template must return something
        ' castable to System.Windows.Point.
        _Position = CType(Template.position, System.Windows.Point)
        ' The template's runtime class name becomes the code tested everywhere below ("V000",
        ' "TESTO", "S999", "S998").
        _TemplateCode = Template.GetType().Name

        ''''
        ''''Cut Alignment
        ''''
        _TopBounds = CType(_ObjTemplate.pathgeo, List(Of PathGeometry))(CType(_ObjTemplate.pathgeo, List(Of PathGeometry)).Count - 1).Bounds
        ' The last geometry in pathgeo defines the top bounds and the first defines the bottom.
        ' Both video and real bounds start equal to the raw template bounds until a draw converts
        ' them.
        _BottomBounds = CType(_ObjTemplate.pathgeo, List(Of PathGeometry))(0).Bounds
        _TopBoundsReal = CType(_ObjTemplate.pathgeo, List(Of PathGeometry))(CType(_ObjTemplate.pathgeo, List(Of PathGeometry)).Count - 1).Bounds
        _BottomBoundsReal = CType(_ObjTemplate.pathgeo, List(Of PathGeometry))(0).Bounds


        ' For S999 and S998 the first cut type is overwritten in the caller's own list, so the
        ' caller's CutTypes(0) changes too.
        If _TemplateCode = "S999" Or _TemplateCode = "S998" Then
            CutTypes(0) = VStudioClass.EnumClass.TypeOfCut.MySpecies
        End If
        Dim conta = 0
        For Each geo As PathGeometry In CType(_ObjTemplate.pathgeo, List(Of PathGeometry))
            ' The last argument is the 1-based position of the geometry, e.g. the third geometry
            ' gets 3.
            Dim appcut As New Apertura(geo, Layers(conta), _ObjTemplate, CutTypes(conta), Utensili(conta), conta + 1)
            ' V000, TESTO and templates with largeVG set use RedrawForCCW(1); all others use
            ' RedrawForCCW(2). RedrawWireFrame repeats the same rule, so the two must stay in
            ' step.
            If TemplateCode.ToUpper() = "V000" Or TemplateCode.ToUpper() = "TESTO" Or ObjTemplate.largeVG Then
                appcut.RedrawForCCW(1)
            Else
                appcut.RedrawForCCW(2)
            End If

            Apertures.Add(appcut)
            conta += 1
        Next

        OriginalTopSize.Width = 100000000
        OriginalTopSize.Height = 100000000

        OriginalBottomSize.Width = 100000000
        OriginalBottomSize.Height = 100000000
    End Sub


    ''' <summary>
    ''' Same derivation as the constructor, but it empties Apertures first and does not touch
    ''' _MyType or the Original sizes. The same list-length rule applies to Layers, CutTypes and
    ''' Utensili.
    ''' </summary>
    Public Overridable Sub ReBuild(ByVal Template As Object, ByVal Layers As List(Of Short), ByVal CutTypes As List(Of VStudioClass.EnumClass.TypeOfCut), ByVal Utensili As List(Of String))
        _ObjTemplate = Template

        _Position = CType(Template.position, System.Windows.Point)
        _TemplateCode = Template.GetType().Name

        _TopBounds = CType(_ObjTemplate.pathgeo, List(Of PathGeometry))(CType(_ObjTemplate.pathgeo, List(Of PathGeometry)).Count - 1).Bounds
        _BottomBounds = CType(_ObjTemplate.pathgeo, List(Of PathGeometry))(0).Bounds
        _TopBoundsReal = CType(_ObjTemplate.pathgeo, List(Of PathGeometry))(CType(_ObjTemplate.pathgeo, List(Of PathGeometry)).Count - 1).Bounds
        _BottomBoundsReal = CType(_ObjTemplate.pathgeo, List(Of PathGeometry))(0).Bounds

        If _TemplateCode = "S999" Or _TemplateCode = "S998" Then
            CutTypes(0) = VStudioClass.EnumClass.TypeOfCut.MySpecies
        End If
        Dim conta = 0
        Apertures.Clear()
        For Each geo As PathGeometry In CType(_ObjTemplate.pathgeo, List(Of PathGeometry))
            Dim appcut As New Apertura(geo, Layers(conta), _ObjTemplate, CutTypes(conta), Utensili(conta), conta + 1)
            If TemplateCode.ToUpper() = "V000" Or TemplateCode.ToUpper() = "TESTO" Or ObjTemplate.largeVG Then
                appcut.RedrawForCCW(1)
            Else
                appcut.RedrawForCCW(2)
            End If
            Apertures.Add(appcut)
            conta += 1
        Next

    End Sub

    ''' <summary>
    ''' Refreshes the template, position and bounds but keeps the existing apertures, only asking
    ''' each to redraw for cutting; no apertures are created or removed.
    ''' </summary>
    Public Overridable Sub ReBuildForCut(ByVal Template As Object, ByVal Layers As List(Of Short), ByVal CutTypes As List(Of VStudioClass.EnumClass.TypeOfCut), ByVal Utensili As List(Of String))

        _ObjTemplate = Template

        _Position = CType(Template.position, System.Windows.Point)
        _TemplateCode = Template.GetType().Name

        _TopBounds = CType(_ObjTemplate.pathgeo, List(Of PathGeometry))(CType(_ObjTemplate.pathgeo, List(Of PathGeometry)).Count - 1).Bounds
        _BottomBounds = CType(_ObjTemplate.pathgeo, List(Of PathGeometry))(0).Bounds
        _TopBoundsReal = CType(_ObjTemplate.pathgeo, List(Of PathGeometry))(CType(_ObjTemplate.pathgeo, List(Of PathGeometry)).Count - 1).Bounds
        _BottomBoundsReal = CType(_ObjTemplate.pathgeo, List(Of PathGeometry))(0).Bounds

        For Each apert In Apertures

            apert.RedrawForCut()
        Next

    End Sub

    ''' <summary>
    ''' Group indices for this element. Draw and RefreshInfoLabel add the info label only while this
    ''' list is empty.
    ''' </summary>
    Property Groups() As List(Of Integer)
        Get
            Return _Groups
        End Get
        Set(value As List(Of Integer))
            _Groups = value
        End Set
    End Property
    ''' <summary>
    ''' Holds the most recent label adorner created by Draw or RefreshInfoLabel.
    ''' </summary>
    Dim ra As LabelAdorner.LAbelAdorner
    ''' <summary>
    ''' Builds one Image from all apertures and adds it to DrawCanvas. When Rebuilded is True and
    ''' the code is not V000, it first applies the stored mirror flags and rotation angle to the
    ''' geometry. Because the results are written back into GeoDraw, each such call applies them
    ''' again to the stored geometry.
    ''' </summary>
    Public Sub Draw(ByRef DrawCanvas As Canvas, RealXcanv As Double, RealYcanv As Double, ShowLabel As Boolean, Optional Rebuilded As Boolean = True)

        Dim imgdraw As New DrawingGroup
        '=====================================Sort Appertures=============================0
        'Sort And draw the figure
        '=================================================================================

        For cont = Apertures.Count - 1 To 0 Step -1

            Dim app As Apertura = Apertures(cont)

            ' Canvas geometry is always recomputed from the real geometry here, so a previous
            ' canvas transform is not kept.
            app.GeoDrawVideo.Geometry = FunzioniGrafiche.PathGeometryToVideoCoord(app.GeoDraw.Geometry, DrawCanvas, RealXcanv, RealYcanv)

            Dim dg1 As New DrawingGroup
            dg1.Children.Add(app.GeoDrawVideo)

            imgdraw.Children.Add(dg1)

        Next
        imgdraw.Opacity = 0.99
        ' Bounds must be current before the mirror axes below are computed from TopBounds.
        UpdatePositionAndBounds()

        'Position,bounds, mirror 
        '======================================
        If TemplateCode.ToUpper <> "V000" And Rebuilded = True Then

            If _VMirrored Then
                ' The axis is the vertical midpoint of TopBounds, e.g. Top 10 and Bottom 50 gives
                ' 50 + (10 - 50) / 2 = 30.
                TrasformGeo.Mirror(imgdraw, TopBounds.Bottom + (TopBounds.Top - TopBounds.Bottom) / 2, "Verticale")
            End If

            If _OMirrored Then
                TrasformGeo.Mirror(imgdraw, TopBounds.Left + ((TopBounds.Right - TopBounds.Left) / 2), "Orizzontale")
            End If


            ' Real geometry is rebuilt from the canvas geometry after mirroring, because Rotate
            ' below and later bounds read GeoDraw.
            For cont = Apertures.Count - 1 To 0 Step -1

                Dim app As Apertura = Apertures(cont)
                app.GeoDraw.Geometry = FunzioniGrafiche.PathGeometryToRealCoord(app.GeoDrawVideo.Geometry, DrawCanvas, RealXcanv, RealYcanv)

            Next


            ' Rotate converts back to real coordinates with the canvas and size in
            ' VariabiliGlobali.MyPassP, not with DrawCanvas and the sizes passed here.
            If _RotationAngle <> 0 And TemplateCode.ToUpper <> "TESTO" Then
                Rotate(_RotationAngle)
            End If


        End If

        If TemplateCode.ToUpper <> "S999" And TemplateCode.ToUpper <> "S998" Then
            For Each dg As DrawingGroup In imgdraw.Children
                dg.BitmapEffect = FunzioniGrafiche.Bevel(1.2, 250, 0.12, 0.5)
            Next
        End If

        Dim source As DrawingImage = New DrawingImage()
        source.Drawing = imgdraw

        Dim appImg As Image = New Image()
        appImg.Source = source

        appImg.BitmapEffect = FunzioniGrafiche.Bevel(0, 250, 0, 0)
        ' Templates S999 and S998 are tagged "MISURINO" and drawn without any bevel effect.
        If TemplateCode.ToUpper = "S999" Or TemplateCode.ToUpper = "S998" Then
            appImg.Tag = "MISURINO"
            appImg.BitmapEffect = Nothing
        End If
        DrawCanvas.Children.Add(appImg)
        Dim bolVerif As Boolean = False
        ' Regenerates the label only when it is empty or looks like "number X number". "300 X 200"
        ' splits into two numeric parts and is rebuilt from the template size. "300 x 200"
        ' contains X only after upper-casing, so the case-sensitive Split returns a single part
        ' and the text is kept.
        If InfoLabel.ToUpper.Contains("X") Then

            Dim infolabels() = Split(InfoLabel, "X")
            If infolabels.Count = 2 And IsNumeric(infolabels(0).Trim) And IsNumeric(infolabels(1).Trim) Then
                bolVerif = True
            End If
        End If

        If InfoLabel = "" Or bolVerif Then
            ' The label text is the template width and height formatted with the global format
            ' string, joined by " X ".
            InfoLabel = Format(ObjTemplate.width, VariabiliGlobali.VSettings.FormatString) & " X " & Format(ObjTemplate.height, VariabiliGlobali.VSettings.FormatString)
        End If

        If TemplateCode.ToUpper <> "TESTO" And TemplateCode.ToUpper <> "S999" And TemplateCode.ToUpper <> "S998" Then
            If Groups.Count = 0 Then
                If ShowLabel Then
                    ' GetAdornerLayer returns Nothing unless DrawCanvas has an adorner layer among
                    ' its ancestors, so the canvas must sit under one for the label to be added.
                    Dim adLayer As AdornerLayer = AdornerLayer.GetAdornerLayer(appImg)
                    Dim lbl As Label = New Label()
                    lbl.FontSize = FontLabelSize
                    lbl.Content = InfoLabel
                    ra = New LabelAdorner.LAbelAdorner(appImg, lbl)

                    adLayer.Add(ra)
                End If
            End If
        End If
        ' S999 and S998 get a measure adorner with the template size instead of the info label,
        ' passing "R" for S999 and "L" for S998.
        If TemplateCode.ToUpper = "S999" Then
            Dim adLayer As AdornerLayer = AdornerLayer.GetAdornerLayer(appImg)
            Dim Merla As New MeasureLabelAdorner.MeasureLabelAdorner(appImg, ObjTemplate.width, ObjTemplate.height, VariabiliGlobali.VSettings.FormatString, "R")
            adLayer.Add(Merla)
        End If
        If TemplateCode.ToUpper = "S998" Then
            Dim adLayer As AdornerLayer = AdornerLayer.GetAdornerLayer(appImg)
            Dim Merla As New MeasureLabelAdorner.MeasureLabelAdorner(appImg, ObjTemplate.width, ObjTemplate.height, VariabiliGlobali.VSettings.FormatString, "L")
            adLayer.Add(Merla)
        End If
        ' The image is placed at Position in canvas coordinates. The top edge is lifted by the
        ' converted height of the real top bounds.
        Canvas.SetLeft(appImg, FunzioniGrafiche.XVideo(_Position.X, DrawCanvas, RealXcanv))
        Canvas.SetTop(appImg, FunzioniGrafiche.YVideo(_Position.Y, DrawCanvas, RealYcanv) - FunzioniGrafiche.YVideoTop(TopBoundsreal.Height, DrawCanvas, RealYcanv))

        ' Video bounds are taken from the freshly converted canvas geometry so later mirror and
        ' rotate calls use on-screen extents.
        _TopBounds = Apertures(Apertures.Count - 1).GeoDrawVideo.Bounds
        _BottomBounds = Apertures(0).GeoDrawVideo.Bounds

    End Sub
    ''' <summary>
    ''' Moves only the real geometry by (x, y) and updates Position and the template position.
    ''' Canvas geometry is not moved, so TopBounds and BottomBounds keep their old values until a
    ''' redraw recomputes GeoDrawVideo.
    ''' </summary>
    Public Sub Shift(ByVal x As Double, ByVal y As Double)

        For Each app As Apertura In Apertures
            app.GeoDraw.Geometry = TrasformGeo.AddValToPoint(app.GeoDraw.Geometry, x, y)
        Next
        _Position.X += x
        _Position.Y += y
        _ObjTemplate.position = _Position


        _TopBoundsReal = Apertures(Apertures.Count - 1).GeoDraw.Geometry.Bounds
        ' Bottom real bounds come from the drawing's Bounds rather than its geometry's Bounds,
        ' unlike the top line above.
        _BottomBoundsReal = Apertures(0).GeoDraw.Bounds

        _TopBounds = Apertures(Apertures.Count - 1).GeoDrawVideo.Bounds
        _BottomBounds = Apertures(0).GeoDrawVideo.Bounds


    End Sub

    ''' <summary>
    ''' Rotates the canvas geometry about the centre of TopBounds and then rebuilds the real
    ''' geometry from it, using the canvas and size in VariabiliGlobali.MyPassP. TopBounds must
    ''' therefore describe the current canvas geometry before the call.
    ''' </summary>
    Public Sub Rotate(ByVal Ang As Double)

        'Rotate geometries in the current canvas
        Dim centerpointRX As Double = (_TopBoundsReal.Left + _TopBoundsReal.Right) / 2
        Dim centerpointRY As Double = (_TopBoundsReal.Top + _TopBoundsReal.Bottom) / 2
        Dim rotateT1 As New RotateTransform(Ang, centerpointRX, centerpointRY)

        Dim centerpointX As Double = (_TopBounds.Left + _TopBounds.Right) / 2
        Dim centerpointY As Double = (_TopBounds.Top + _TopBounds.Bottom) / 2
        Dim rotateT As New RotateTransform(Ang, centerpointX, centerpointY)

        For zz = 0 To Apertures.Count - 1

            ' RotateTransform turns clockwise on screen for positive angles, because the canvas Y
            ' axis points down.
            Apertures(zz).GeoDrawVideo.Geometry = TrasformGeo.RotateGeometry(Apertures(zz).GeoDrawVideo.Geometry, rotateT)
            Apertures(zz).GeoDraw.Geometry = FunzioniGrafiche.PathGeometryToRealCoord(Apertures(zz).GeoDrawVideo.Geometry, VariabiliGlobali.MyPassP.MyCanvas, VariabiliGlobali.MyPassP.Width, VariabiliGlobali.MyPassP.Height)
        Next
        UpdatePositionAndBounds()

    End Sub

    ''' <summary>
    ''' "V" mirrors across the vertical midpoint of TopBounds and "O" across its horizontal
    ''' midpoint; any other value only re-derives real geometry. The VMirrored and OMirrored flags
    ''' are not changed, so Draw does not reapply this mirror.
    ''' </summary>
    Public Sub Mirror(ByVal Direzione As String)
        Dim imgdraw As New DrawingGroup

        For cont = Apertures.Count - 1 To 0 Step -1

            Dim app As Apertura = Apertures(cont)
            Dim dg1 As New DrawingGroup
            dg1.Children.Add(app.GeoDrawVideo)

            imgdraw.Children.Add(dg1)

        Next

        If Direzione = "V" Then
            TrasformGeo.Mirror(imgdraw, TopBounds.Bottom + (TopBounds.Top - TopBounds.Bottom) / 2, "Verticale")
        End If
        If Direzione = "O" Then
            TrasformGeo.Mirror(imgdraw, TopBounds.Left + ((TopBounds.Right - TopBounds.Left) / 2), "Orizzontale")
        End If


        For cont = Apertures.Count - 1 To 0 Step -1

            Dim app As Apertura = Apertures(cont)
            ' Real geometry is derived from the mirrored canvas geometry through the global
            ' passepartout canvas and size.
            app.GeoDraw.Geometry = FunzioniGrafiche.PathGeometryToRealCoord(app.GeoDrawVideo.Geometry, VariabiliGlobali.MyPassP.MyCanvas, VariabiliGlobali.MyPassP.Width, VariabiliGlobali.MyPassP.Height)

        Next
        UpdatePositionAndBounds()


    End Sub

    ''' <summary>
    ''' When OnCenterPass is True, the pivot is the passepartout centre converted to canvas
    ''' coordinates; otherwise it is the centre of TopBounds. For V000 and TESTO, the new real
    ''' geometry is also cloned into the template's pathgeo so the template matches what is shown.
    ''' </summary>
    Public Sub Rotate(ByVal Ang As Double, ByVal MyPassp As Passepartout, ByVal OnCenterPass As Boolean)

        Dim centerpointX As Double
        Dim centerpointY As Double
        If OnCenterPass Then
            centerpointX = FunzioniGrafiche.XVideo(MyPassp.Width / 2, MyPassp.MyCanvas, MyPassp.Width)
            centerpointY = FunzioniGrafiche.YVideo(MyPassp.Height / 2, MyPassp.MyCanvas, MyPassp.Height)

        Else
            centerpointX = (_TopBounds.Left + _TopBounds.Right) / 2
            centerpointY = (_TopBounds.Top + _TopBounds.Bottom) / 2
        End If

        Dim rotateT As New RotateTransform(Ang, centerpointX, centerpointY)

        For zz = 0 To Apertures.Count - 1

            Apertures(zz).GeoDrawVideo.Geometry = TrasformGeo.RotateGeometry(Apertures(zz).GeoDrawVideo.Geometry, rotateT)

            Apertures(zz).GeoDraw.Geometry = FunzioniGrafiche.PathGeometryToRealCoord(Apertures(zz).GeoDrawVideo.Geometry, MyPassp.MyCanvas, MyPassp.Width, MyPassp.Height)

            If TemplateCode.ToUpper = "V000" Or TemplateCode.ToUpper = "TESTO" Then
                ' The template is cast to V000 even when the code is TESTO, so a TESTO template
                ' must be that type or derive from it.
                CType(ObjTemplate, _0_WPFLibrary.V000).pathgeo(zz) = Apertures(zz).GeoDraw.Geometry.Clone
            End If

        Next
        ' The template's width and height are exchanged after each call whatever the angle, e.g.
        ' 300 by 200 becomes 200 by 300.
        Dim tmp As Double = ObjTemplate.width
        ObjTemplate.width = ObjTemplate.height
        ObjTemplate.height = tmp
        UpdatePositionAndBounds()

    End Sub

    ''' <summary>
    ''' Moves the element so Position becomes (x, y) by shifting real geometry by the difference.
    ''' For example, going from (10, 20) to (50, 5) adds 40 to X and -15 to Y. As in Shift, canvas
    ''' geometry and the video bounds are not moved.
    ''' </summary>
    Public Sub MoveTo(ByVal x As Double, ByVal y As Double)
        Dim xAdd As Double = x - Position.X
        Dim yAdd As Double = y - Position.Y
        For Each app As Apertura In Apertures
            app.GeoDraw.Geometry = TrasformGeo.AddValToPoint(app.GeoDraw.Geometry, xAdd, yAdd)
        Next
        _Position.X = x
        _Position.Y = y
        _ObjTemplate.position = _Position

        _TopBoundsReal = Apertures(Apertures.Count - 1).GeoDraw.Geometry.Bounds
        _BottomBoundsReal = Apertures(0).GeoDraw.Bounds

        _TopBounds = Apertures(Apertures.Count - 1).GeoDrawVideo.Bounds
        _BottomBounds = Apertures(0).GeoDrawVideo.Bounds
    End Sub


    ''' <summary>
    ''' Normal case: when the top real geometry has a non-empty area, Position becomes the top-left
    ''' of its bounds. Otherwise the top shape is treated as a single line, from the first figure's
    ''' start point to its first segment, and each bounds rectangle gets a tiny thickness from
    ''' ConvertUM("mm", 0.0001). That fallback requires a PathGeometry whose first segment is a
    ''' LineSegment.
    ''' </summary>
    Public Sub UpdatePositionAndBounds()

        If Apertures(Apertures.Count - 1).GeoDraw.Geometry.Bounds <> Rect.Empty Then
            If Apertures(Apertures.Count - 1).GeoDraw.Geometry.Bounds.Width <> 0 Then
                If Apertures(Apertures.Count - 1).GeoDraw.Geometry.Bounds.Height <> 0 Then

                    _TopBoundsReal = Apertures(Apertures.Count - 1).GeoDraw.Geometry.Bounds

                    _TopBounds = Apertures(Apertures.Count - 1).GeoDrawVideo.Bounds

                    _BottomBoundsReal = Apertures(0).GeoDraw.Geometry.Bounds

                    _BottomBounds = Apertures(0).GeoDrawVideo.Bounds


                    _Position.X = _TopBoundsReal.Left
                    _Position.Y = _TopBoundsReal.Top
                    ' Writing Position into the template keeps the template's own position in step
                    ' with the drawn geometry.
                    _ObjTemplate.position = _Position

                    Exit Sub
                End If
            End If
        End If
        ' Both X values are compared after formatting, so X values that print the same count as a
        ' vertical line.
        If Format(TryCast(Apertures(Apertures.Count - 1).GeoDraw.Geometry, PathGeometry).Figures(0).StartPoint.X, VariabiliGlobali.VSettings.FormatString) = Format(CType(TryCast(Apertures(Apertures.Count - 1).GeoDraw.Geometry, PathGeometry).Figures(0).Segments(0), System.Windows.Media.LineSegment).Point.X, VariabiliGlobali.VSettings.FormatString) Then

            ' Vertical line: X is the shared value and Y is the smaller of the two. For example,
            ' start (100, 250) and end (100, 80) gives Position (100, 80) and a height of 170.
            _Position.X = Format(TryCast(Apertures(Apertures.Count - 1).GeoDraw.Geometry, PathGeometry).Figures(0).StartPoint.X, VariabiliGlobali.VSettings.FormatString)
            If CDbl(Format(TryCast(Apertures(Apertures.Count - 1).GeoDraw.Geometry, PathGeometry).Figures(0).StartPoint.Y, VariabiliGlobali.VSettings.FormatString)) > _
                CDbl(Format(CType(TryCast(Apertures(Apertures.Count - 1).GeoDraw.Geometry, PathGeometry).Figures(0).Segments(0), System.Windows.Media.LineSegment).Point.Y, VariabiliGlobali.VSettings.FormatString)) Then
                _Position.Y = Format(CType(TryCast(Apertures(Apertures.Count - 1).GeoDraw.Geometry, PathGeometry).Figures(0).Segments(0), System.Windows.Media.LineSegment).Point.Y, VariabiliGlobali.VSettings.FormatString)
            Else
                _Position.Y = Format(TryCast(Apertures(Apertures.Count - 1).GeoDraw.Geometry, PathGeometry).Figures(0).StartPoint.Y, VariabiliGlobali.VSettings.FormatString)
            End If


            _ObjTemplate.position = _Position


            _TopBoundsReal = New Rect(New Point(_Position.X, _Position.Y), New Size(FunzioniGeneriche.ConvertUM("mm", 0.0001), Math.Abs(TryCast(Apertures(Apertures.Count - 1).GeoDraw.Geometry, PathGeometry).Figures(0).StartPoint.Y - CType(TryCast(Apertures(Apertures.Count - 1).GeoDraw.Geometry, PathGeometry).Figures(0).Segments(0), LineSegment).Point.Y)))
            ' Bottom bounds keep only the top size and sit at the origin, as does the video
            ' TopBounds below.
            _BottomBoundsReal = New Rect(New Size(_TopBoundsReal.Width, _TopBoundsReal.Height))

            _TopBounds = New Rect(New Size(FunzioniGeneriche.ConvertUM("mm", 0.0001), Math.Abs(TryCast(Apertures(Apertures.Count - 1).GeoDrawVideo.Geometry, PathGeometry).Figures(0).StartPoint.Y - CType(TryCast(Apertures(Apertures.Count - 1).GeoDrawVideo.Geometry, PathGeometry).Figures(0).Segments(0), LineSegment).Point.Y)))
            _BottomBounds = New Rect(New Size(_TopBounds.Width, _TopBounds.Height))
        Else
            ' Any other line takes Y from the start point and X from the smaller end, with width
            ' |dx| and the tiny value as height, even if the line is not horizontal.
            _Position.Y = Format(TryCast(Apertures(Apertures.Count - 1).GeoDraw.Geometry, PathGeometry).Figures(0).StartPoint.Y, VariabiliGlobali.VSettings.FormatString)
            If CDbl(Format(TryCast(Apertures(Apertures.Count - 1).GeoDraw.Geometry, PathGeometry).Figures(0).StartPoint.X, VariabiliGlobali.VSettings.FormatString)) > _
                CDbl(Format(CType(TryCast(Apertures(Apertures.Count - 1).GeoDraw.Geometry, PathGeometry).Figures(0).Segments(0), System.Windows.Media.LineSegment).Point.X, VariabiliGlobali.VSettings.FormatString)) Then
                _Position.X = Format(CType(TryCast(Apertures(Apertures.Count - 1).GeoDraw.Geometry, PathGeometry).Figures(0).Segments(0), System.Windows.Media.LineSegment).Point.X, VariabiliGlobali.VSettings.FormatString)

            Else
                _Position.X = Format(TryCast(Apertures(Apertures.Count - 1).GeoDraw.Geometry, PathGeometry).Figures(0).StartPoint.X, VariabiliGlobali.VSettings.FormatString)
            End If

            _ObjTemplate.position = _Position

            _TopBoundsReal = New Rect(New System.Windows.Point(_Position.X, _Position.Y), New Size(Math.Abs(TryCast(Apertures(Apertures.Count - 1).GeoDraw.Geometry, PathGeometry).Figures(0).StartPoint.X - CType(TryCast(Apertures(Apertures.Count - 1).GeoDraw.Geometry, PathGeometry).Figures(0).Segments(0), LineSegment).Point.X), FunzioniGeneriche.ConvertUM("mm", 0.0001)))
            _BottomBoundsReal = New Rect(New Size(_TopBoundsReal.Width, _TopBoundsReal.Height))
            _TopBounds = New Rect(New Size(Math.Abs(TryCast(Apertures(Apertures.Count - 1).GeoDrawVideo.Geometry, PathGeometry).Figures(0).StartPoint.X - CType(TryCast(Apertures(Apertures.Count - 1).GeoDrawVideo.Geometry, PathGeometry).Figures(0).Segments(0), LineSegment).Point.X), FunzioniGeneriche.ConvertUM("mm", 0.0001)))
            _BottomBounds = New Rect(New Size(_TopBounds.Width, _TopBounds.Height))
        End If
    End Sub
    ''' <summary>
    ''' For a shape with area, this returns the top-left of the bottom aperture's real bounds,
    ''' except for TESTO, which returns Position. For a line-shaped top, it returns Position.
    ''' </summary>
    Public Function BottomPosition() As System.Windows.Point
        If Apertures(Apertures.Count - 1).GeoDraw.Geometry.Bounds <> Rect.Empty Then
            If Apertures(Apertures.Count - 1).GeoDraw.Geometry.Bounds.Width <> 0 Then
                If Apertures(Apertures.Count - 1).GeoDraw.Geometry.Bounds.Height <> 0 Then
                    If TemplateCode.ToUpper = "TESTO" Then
                        Return _Position
                    Else
                        Return New System.Windows.Point(Apertures(0).GeoDraw.Geometry.Bounds.Left, Apertures(0).GeoDraw.Geometry.Bounds.Top)
                    End If
                End If
            End If
        End If

        If Format(TryCast(Apertures(Apertures.Count - 1).GeoDraw.Geometry, PathGeometry).Figures(0).StartPoint.X, VariabiliGlobali.VSettings.FormatString) = _
            Format(CType(TryCast(Apertures(Apertures.Count - 1).GeoDraw.Geometry, PathGeometry).Figures(0).Segments(0), System.Windows.Media.LineSegment).Point.X, VariabiliGlobali.VSettings.FormatString) Then
            Return _Position
        Else
            Return _Position
        End If


    End Function
    ''' <summary>
    ''' Gives how far the bottom aperture's top-left lies from Position. For example, Position (100,
    ''' 100) with bottom bounds starting at (95, 92) gives (-5, -8). TESTO and line-shaped tops give
    ''' (0, 0).
    ''' </summary>
    Public Function OffsetTopBottomPosition() As System.Windows.Point
        If Apertures(Apertures.Count - 1).GeoDraw.Geometry.Bounds <> Rect.Empty Then
            If Apertures(Apertures.Count - 1).GeoDraw.Geometry.Bounds.Width <> 0 Then
                If Apertures(Apertures.Count - 1).GeoDraw.Geometry.Bounds.Height <> 0 Then
                    If TemplateCode.ToUpper = "TESTO" Then
                        Return New System.Windows.Point(0, 0)
                    Else
                        Return New System.Windows.Point(Apertures(0).GeoDraw.Geometry.Bounds.Left - _Position.X, Apertures(0).GeoDraw.Geometry.Bounds.Top - _Position.Y)
                    End If
                End If
            End If
        End If

        If Format(TryCast(Apertures(Apertures.Count - 1).GeoDraw.Geometry, PathGeometry).Figures(0).StartPoint.X, VariabiliGlobali.VSettings.FormatString) = _
            Format(CType(TryCast(Apertures(Apertures.Count - 1).GeoDraw.Geometry, PathGeometry).Figures(0).Segments(0), System.Windows.Media.LineSegment).Point.X, VariabiliGlobali.VSettings.FormatString) Then
            Return New System.Windows.Point(0, 0)
        Else
            Return New System.Windows.Point(0, 0)
        End If
    End Function
    Public Property ObjTemplate() As Object
        Get
            Return _ObjTemplate
        End Get
        Set(ByVal value As Object)
            _ObjTemplate = value
        End Set
    End Property

    Public Property TemplateCode() As String
        Get
            Return _TemplateCode
        End Get
        Set(ByVal value As String)
            _TemplateCode = value
        End Set
    End Property
    Property Position() As System.Windows.Point
        Get
            Return _Position
        End Get
        Set(ByVal value As System.Windows.Point)
            _Position = value
        End Set
    End Property
    Property Acceleration() As Double
        Get
            Return _Acceleration
        End Get
        Set(ByVal value As Double)
            _Acceleration = value
        End Set
    End Property
    Property Speed() As Double
        Get
            Return _Speed
        End Get
        Set(ByVal value As Double)
            _Speed = value
        End Set
    End Property
    Private _Position As System.Windows.Point
    Private _Acceleration As Double
    Private _Speed As Double
    Private _LiftBlade As Boolean
    Private _Apertures As List(Of Apertura) = New List(Of Apertura)

    ''' <summary>
    ''' Clearing the selection also clears isSpacingReference, so a spacing reference is always a
    ''' selected element.
    ''' </summary>
    Public Property isSelected() As Boolean
        Get
            Return _isSelected
        End Get
        Set(ByVal value As Boolean)
            _isSelected = value
            If Not value Then
                Me.isSpacingReference = False
            End If
        End Set
    End Property

    Property VMirrored() As Boolean
        Get
            Return _VMirrored
        End Get
        Set(ByVal value As Boolean)
            _VMirrored = value
        End Set
    End Property

    Property OMirrored() As Boolean
        Get
            Return _OMirrored
        End Get
        Set(ByVal value As Boolean)
            _OMirrored = value
        End Set
    End Property
    Property LiftBlade() As Boolean
        Get
            Return _LiftBlade
        End Get
        Set(ByVal value As Boolean)
            _LiftBlade = value
        End Set
    End Property

    ''' <summary>
    ''' Index 0 is the bottom aperture and the last index is the top; all bounds code depends on
    ''' this order.
    ''' </summary>
    Property Apertures() As List(Of Apertura)
        Get
            Return _Apertures
        End Get
        Set(ByVal value As List(Of Apertura))
            _Apertures = value
        End Set
    End Property


    Private _MyType As String

    Property MyType() As String
        Get
            Return _MyType
        End Get
        Set(ByVal value As String)
            _MyType = value
        End Set
    End Property


    ''' <summary>
    ''' Bounds of the top aperture in canvas coordinates. Mirror axes and rotation pivots are
    ''' computed from it.
    ''' </summary>
    Property TopBounds() As Rect
        Get
            Return _TopBounds
        End Get
        Set(ByVal value As Rect)
            _TopBounds = value
        End Set
    End Property


    Property bottomBounds() As Rect
        Get
            Return _BottomBounds
        End Get
        Set(ByVal value As Rect)
            _BottomBounds = value
        End Set
    End Property
    ''' <summary>
    ''' Bounds of the top aperture in real coordinates, set by UpdatePositionAndBounds, Shift and
    ''' MoveTo.
    ''' </summary>
    Property TopBoundsreal() As Rect
        Get
            Return _TopBoundsReal
        End Get
        Set(ByVal value As Rect)
            _TopBoundsReal = value
        End Set
    End Property


    Property bottomBoundsreal() As Rect
        Get
            Return _BottomBoundsReal
        End Get
        Set(ByVal value As Rect)
            _BottomBoundsReal = value
        End Set
    End Property

    Private _TopBoundsReal As Rect
    Private _BottomBoundsReal As Rect

    Private _TopBounds As Rect
    Private _BottomBounds As Rect
    Private _Groups As New List(Of Integer)
    Private _VMirrored As Boolean
    Private _OMirrored As Boolean
    Private _RotationAngle As Double
    Property RotationAngle() As Double
        Get
            Return _RotationAngle
        End Get
        Set(ByVal value As Double)
            ' Stored rounded to one decimal through a formatted string, e.g. 45.26 becomes 45.3.
            _RotationAngle = Format(value, "0.0")
        End Set
    End Property
    ''' <summary>
    ''' This list and the two below follow aperture order, index for index, which is the shape of
    ''' the lists New and ReBuild expect.
    ''' </summary>
    Public Function GetListOfLayer() As List(Of Short)
        Dim listapp As New List(Of Short)
        For Each app In Apertures
            listapp.Add(app.Layer)
        Next
        Return listapp
    End Function
    Public Function GetListOfUtensili() As List(Of String)
        Dim listapp As New List(Of String)
        For Each app In Apertures
            listapp.Add(app.UtensileCode)
        Next
        Return listapp
    End Function
    Public Function GetListOfTypeOfCut() As List(Of VStudioClass.EnumClass.TypeOfCut)
        Dim listapp As New List(Of VStudioClass.EnumClass.TypeOfCut)
        For Each app In Apertures
            listapp.Add(app.CutType)
        Next
        Return listapp
    End Function

    ''' <summary>
    ''' Only V000 and TESTO templates receive geometry back. Their pathgeo is replaced with copies
    ''' of each aperture's current real geometry, and their position is set from Position.
    ''' </summary>
    Public Sub UpdateTemplateGeometry()

        If TemplateCode.ToUpper = "V000" Or TemplateCode.ToUpper = "TESTO" Then

            ObjTemplate.pathgeo.Clear()
            For zz = 0 To Apertures.Count - 1

                ' Cloning the drawing copies its geometry, so later edits to the aperture do not
                ' change what the template holds.
                ObjTemplate.pathgeo.add(Apertures(zz).GeoDraw.Clone.Geometry)
            Next
            ObjTemplate.position = Position
        End If

    End Sub
    ''' <summary>
    ''' Refreshes each aperture's pass style and then recomputes canvas geometry from real geometry,
    ''' leaving GeoDraw unchanged.
    ''' </summary>
    Public Sub Redraw(ByVal DrawCanvas As Canvas, ByVal RealXCanv As Double, ByVal RealYCanv As Double)   ' Disegna i punti del profilo


        For cont = Apertures.Count - 1 To 0 Step -1 'L'ordine è importante per l'eliminazione della X  
            Apertures(cont).RedrawForPassStyle()
        Next

        ' This conversion runs in forward order and only after every restyle is done.
        For Each app As Apertura In Apertures
            app.GeoDrawVideo.Geometry = FunzioniGrafiche.PathGeometryToVideoCoord(app.GeoDraw.Geometry, DrawCanvas, RealXCanv, RealYCanv)
        Next

    End Sub
    Private _isSelected As Boolean
    ''' <summary>
    ''' The global WireFrame flag picks the style: wireframe redraw, or pass style followed by the
    ''' same RedrawForCCW choice the constructor makes. Canvas geometry is then rebuilt from real
    ''' geometry.
    ''' </summary>
    Public Sub RedrawWireFrame(ByVal DrawCanvas As Canvas, ByVal RealXCanv As Double, ByVal RealYCanv As Double)   ' Disegna i punti del profilo


        For cont = Apertures.Count - 1 To 0 Step -1 'L'ordine è importante per l'eliminazione della X  
            If VariabiliGlobali.WireFrame = True Then
                Apertures(cont).RedrawWireFrame()

            Else
                Apertures(cont).RedrawForPassStyle()
                If TemplateCode.ToUpper = "V000" Or TemplateCode.ToUpper = "TESTO" Or ObjTemplate.largeVG Then
                    Apertures(cont).RedrawForCCW(1)
                Else
                    Apertures(cont).RedrawForCCW(2)
                End If
            End If


        Next


        For Each app As Apertura In Apertures

            app.GeoDrawVideo.Geometry = FunzioniGrafiche.PathGeometryToVideoCoord(app.GeoDraw.Geometry, DrawCanvas, RealXCanv, RealYCanv)
        Next


    End Sub
    ''' <summary>
    ''' Does nothing unless the global WireFrame flag is set. Otherwise it restyles each aperture
    ''' for the current selection state and recomputes the canvas geometry.
    ''' </summary>
    Public Sub RedrawWireFrameSelection(ByVal DrawCanvas As Canvas, ByVal RealXCanv As Double, ByVal RealYCanv As Double)   ' Disegna i punti del profilo
        If VariabiliGlobali.WireFrame = True Then
            For cont = Apertures.Count - 1 To 0 Step -1 'L'ordine è importante per l'eliminazione della X  

                Apertures(cont).RedrawForSelection(isSelected)


            Next


            For Each app As Apertura In Apertures

                app.GeoDrawVideo.Geometry = FunzioniGrafiche.PathGeometryToVideoCoord(app.GeoDraw.Geometry, DrawCanvas, RealXCanv, RealYCanv)
            Next

        End If


    End Sub

    ''' <summary>
    ''' Rotates the whole element about the real origin and the canvas origin, then shifts it so the
    ''' result lies in the turned passepartout. For example, with a pass 500 wide and 400 high, a 90
    ''' degree turn maps real point (100, 50) to (-50, 100) and then adds (400, 0), giving (350,
    ''' 100).
    ''' </summary>
    Public Sub RotatePassepartout(ByVal Ang As Double, ByVal Mypass As Passepartout)
        Dim centerpointX As Double = 0
        Dim centerpointY As Double = 0


        Dim rotateT As New RotateTransform(Ang, centerpointX, centerpointY)

        Dim centerpointNewX As Double = FunzioniGrafiche.XVideo(0, Mypass.MyCanvas, Mypass.Width)
        Dim centerpointNewY As Double = FunzioniGrafiche.YVideo(0, Mypass.MyCanvas, Mypass.Height)

        Dim rotateTnew As New RotateTransform(Ang, centerpointNewX, centerpointNewY)
        Dim dx As Double
        Dim dy As Double
        Dim dxreal As Double
        Dim dyreal As Double

        ' For angles other than 0, 90, 180, 270 and -90 no case matches, so the offsets keep their
        ' previous values, which are 0 before the first aperture.
        For z = 0 To Apertures.Count - 1
            Select Case Ang
                Case 0
                    dx = 0
                    dy = 0
                    dxreal = 0
                    dyreal = 0
                Case 90
                    ' A quarter turn moves the shape to negative X, so it is shifted right by the
                    ' pass height in real units and by the canvas height on screen.
                    dx = Mypass.Height
                    dy = 0
                    dxreal = Mypass.MyCanvas.Height
                    dyreal = 0

                Case 180
                    dx = Mypass.Width
                    dy = Mypass.Height
                    dxreal = Mypass.MyCanvas.Width
                    dyreal = Mypass.MyCanvas.Height
                Case 270, -90
                    dx = 0
                    dy = Mypass.Width
                    dxreal = 0
                    dyreal = Mypass.MyCanvas.Width
            End Select
            'se è 180 newx e newy= width e height


            Apertures(z).GeoDrawVideo.Geometry = TrasformGeo.RotateGeometry(Apertures(z).GeoDrawVideo.Geometry, rotateTnew)
            Apertures(z).GeoDrawVideo.Geometry = TrasformGeo.AddValToPoint(Apertures(z).GeoDrawVideo.Geometry, dxreal, dyreal)
            Apertures(z).GeoDraw.Geometry = TrasformGeo.RotateGeometry(Apertures(z).GeoDraw.Geometry, rotateT)
            Apertures(z).GeoDraw.Geometry = TrasformGeo.AddValToPoint(Apertures(z).GeoDraw.Geometry, dx, dy)

            ' The check looks at the top aperture on every pass. Position is overwritten from its
            ' bounds only while that shape has no area.
            If Apertures(Apertures.Count - 1).GeoDraw.Geometry.Bounds <> Rect.Empty Then
                If Apertures(Apertures.Count - 1).GeoDraw.Geometry.Bounds.Width <> 0 Then
                    If Apertures(Apertures.Count - 1).GeoDraw.Geometry.Bounds.Height <> 0 Then
                        Continue For
                    End If
                End If
            End If
            Position = New System.Windows.Point(Format(Apertures(Apertures.Count - 1).GeoDraw.Geometry.Bounds.Left, VariabiliGlobali.VSettings.FormatString), Format(Apertures(Apertures.Count - 1).GeoDraw.Geometry.Bounds.Top, VariabiliGlobali.VSettings.FormatString))
        Next

        ' V000 and TESTO templates receive the rotated geometry before bounds are recomputed.
        UpdateTemplateGeometry()

        UpdatePositionAndBounds()

        'This try is for FPN 90 degrees
        Try
            ' Width and height swap only on quarter turns. Any exception from the late-bound
            ' template access is swallowed, so rotation still completes.
            If Ang = 90 Or Ang = 270 Or Ang = -90 Then
                Dim origw As Double = ObjTemplate.width
                ObjTemplate.width = ObjTemplate.height
                ObjTemplate.height = origw
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Zero means no id has been assigned yet. DrawBaseLayerForReal sets it once from the global
    ''' counter and reuses it afterwards.
    ''' </summary>
    Public PelIdProgRealView As Long
    ''' <summary>
    ''' Set by DrawBaseLayerForReal from the first canvas it receives and not replaced afterwards.
    ''' </summary>
    Public realCanvas As Canvas
    ''' <summary>
    ''' Rebuilds the adorner on an existing element. It first removes adorners of the same type so
    ''' repeated calls do not stack labels. Visibility of the info label follows the global
    ''' ShowPelLabel setting, not a parameter.
    ''' </summary>
    Public Sub RefreshInfoLabel(ByVal el As UIElement)


        If TemplateCode.ToUpper <> "TESTO" And TemplateCode.ToUpper <> "S999" And TemplateCode.ToUpper <> "S998" Then
            If Groups.Count = 0 Then
                If VariabiliGlobali.VSettings.ShowPelLabel Then
                    Dim adLayer As AdornerLayer = AdornerLayer.GetAdornerLayer(CType(el, Visual))

                    ' GetAdorners returns Nothing when the element has none, hence the check
                    ' before the loop.
                    Dim existingAdorners As Adorner() = adLayer.GetAdorners(el)
                    If Not existingAdorners Is Nothing Then

                        ' Remove adorners of this type from the specified UIElement
                        For Each oldAdorner As Adorner In existingAdorners
                            If TypeOf oldAdorner Is Create.LabelAdorner.LAbelAdorner Then
                                adLayer.Remove(oldAdorner)
                            End If
                        Next oldAdorner
                    End If


                    Dim lbl As Label = New Label()
                    lbl.FontSize = FontLabelSize
                    lbl.Content = InfoLabel
                    ra = New LabelAdorner.LAbelAdorner(el, lbl)
                    adLayer.Add(ra)
                End If
            End If
        End If
        ' S999 and S998 get their measure adorner replaced with the current template size, using
        ' "R" and "L" as in Draw.
        If TemplateCode.ToUpper = "S999" Then
            Dim adLayer As AdornerLayer = AdornerLayer.GetAdornerLayer(el)

            Dim existingAdorners As Adorner() = adLayer.GetAdorners(el)
            If Not existingAdorners Is Nothing Then

                ' Remove adorners of this type from the specified UIElement
                For Each oldAdorner As Adorner In existingAdorners
                    If TypeOf oldAdorner Is MeasureLabelAdorner.MeasureLabelAdorner Then
                        adLayer.Remove(oldAdorner)
                    End If
                Next oldAdorner
            End If
            Dim Merla As New MeasureLabelAdorner.MeasureLabelAdorner(el, ObjTemplate.width, ObjTemplate.height, VariabiliGlobali.VSettings.FormatString, "R")


            adLayer.Add(Merla)
        End If
        If TemplateCode.ToUpper = "S998" Then
            Dim adLayer As AdornerLayer = AdornerLayer.GetAdornerLayer(el)
            Dim existingAdorners As Adorner() = adLayer.GetAdorners(el)
            If Not existingAdorners Is Nothing Then

                ' Remove adorners of this type from the specified UIElement
                For Each oldAdorner As Adorner In existingAdorners
                    If TypeOf oldAdorner Is MeasureLabelAdorner.MeasureLabelAdorner Then
                        adLayer.Remove(oldAdorner)
                    End If
                Next oldAdorner
            End If

            Dim Merla As New MeasureLabelAdorner.MeasureLabelAdorner(el, ObjTemplate.width, ObjTemplate.height, VariabiliGlobali.VSettings.FormatString, "L")
            adLayer.Add(Merla)
        End If
    End Sub

    ''' <summary>
    ''' Runs only when the bottom aperture is a left or right cut, and draws only that aperture. The
    ''' image is added to DrawCanvas only if its layer equals BottomLayer. The real-to-canvas round
    ''' trip refreshes both geometries before bounds are read.
    ''' </summary>
    Public Sub DrawBaseLayerForReal(ByRef DrawCanvas As Canvas, RealXcanv As Double, RealYcanv As Double, path As String, BottomLayer As Integer)
        If Apertures(0).CutType = VStudioClass.EnumClass.TypeOfCut.CuttingLeft Or Apertures(0).CutType = VStudioClass.EnumClass.TypeOfCut.CuttingRight Then

            If realCanvas Is Nothing Then
                realCanvas = DrawCanvas
            End If

            '======================================================================
            'REDRAW GEOCANVAS TO REAL COORD 

            Dim imgdraw As New DrawingGroup

            Dim app As Apertura = Apertures(0)
            app.GeoDraw.Geometry = FunzioniGrafiche.PathGeometryToRealCoord(app.GeoDrawVideo.Geometry, DrawCanvas, RealXcanv, RealYcanv)

            Dim dg1 As New DrawingGroup

            app.GeoDrawVideo.Geometry = FunzioniGrafiche.PathGeometryToVideoCoord(app.GeoDraw.Geometry, DrawCanvas, RealXcanv, RealYcanv)

            UpdatePositionAndBounds()
            ' A non-zero angle is applied as a transform about the centre of TopBounds. The
            ' placement point below is taken from the unrotated drawing.
            If _RotationAngle <> 0 Then
                Dim centerpointX As Double = (_TopBounds.Left + _TopBounds.Right) / 2
                Dim centerpointY As Double = (_TopBounds.Top + _TopBounds.Bottom) / 2
                Dim MyRot As RotateTransform = New RotateTransform(RotationAngle, centerpointX, centerpointY)
                dg1.Children.Add(app.GetGeoDrawForReal(path, MyRot))
            Else
                dg1.Children.Add(app.GetGeoDrawForReal(path, Nothing))
            End If

            Dim LeftTopReal = New System.Windows.Point(app.GetGeoDrawForReal(path, Nothing).Bounds.Left, app.GetGeoDrawForReal(path, Nothing).Bounds.Top)

            imgdraw.Children.Add(dg1)

            UpdatePositionAndBounds()
            Dim source As DrawingImage = New DrawingImage()
            source.Drawing = imgdraw
            Dim appImg As Image = New Image()
            appImg.Source = source
            If Apertures(0).Layer = BottomLayer Then
                ' Each element takes one id from the global counter and keeps it. For example, if
                ' the counter is 7, the tag and PelIdProgRealView become 7 and the counter becomes
                ' 8; later calls reuse 7.
                If PelIdProgRealView = 0 Then
                    appImg.Tag = VariabiliGlobali.idProgRealView
                    PelIdProgRealView = VariabiliGlobali.idProgRealView
                    VariabiliGlobali.idProgRealView += 1
                Else
                    appImg.Tag = PelIdProgRealView
                End If

                DrawCanvas.Children.Add(appImg)
            End If

            Canvas.SetLeft(appImg, LeftTopReal.X)
            Canvas.SetTop(appImg, LeftTopReal.Y)

            _TopBounds = Apertures(Apertures.Count - 1).GeoDrawVideo.Bounds
            _BottomBounds = Apertures(0).GeoDrawVideo.Bounds
        End If
    End Sub
    ''' <summary>
    ''' Adds one bevelled image for each left or right cut aperture on the given layer. Each image
    ''' is tagged "-1000", and the bounds are refreshed after each one.
    ''' </summary>
    Public Sub DrawBevelForReal(ByRef DrawCanvas As Canvas, RealXcanv As Double, RealYcanv As Double, layer As Integer)

        '======================================================================
        'REDRAW GEOCANVAS TO REAL COORD 
        For Each app As Apertura In Apertures
            If app.CutType = VStudioClass.EnumClass.TypeOfCut.CuttingLeft Or app.CutType = VStudioClass.EnumClass.TypeOfCut.CuttingRight Then
                If app.Layer = layer Then


                    Dim imgdraw As New DrawingGroup

                    app.GeoDraw.Geometry = FunzioniGrafiche.PathGeometryToRealCoord(app.GeoDrawVideo.Geometry, DrawCanvas, RealXcanv, RealYcanv)

                    Dim dg1 As New DrawingGroup

                    app.GeoDrawVideo.Geometry = FunzioniGrafiche.PathGeometryToVideoCoord(app.GeoDraw.Geometry, DrawCanvas, RealXcanv, RealYcanv)

                    dg1.Children.Clear()

                    dg1.Children.Add(app.GetGeoDrawForReal("", Nothing))

                    Dim LeftTopReal = New System.Windows.Point(app.GetGeoDrawForReal("", Nothing).Bounds.Left, app.GetGeoDrawForReal("", Nothing).Bounds.Top)

                    dg1.BitmapEffect = FunzioniGrafiche.Bevel(1.0, 240, 0.16, 0.05)
                    imgdraw.Children.Add(dg1)

                    UpdatePositionAndBounds()
                    Dim source As DrawingImage = New DrawingImage()
                    source.Drawing = imgdraw
                    Dim appImg As Image = New Image()
                    appImg.Source = source
                    appImg.Tag = PelIdProgRealView

                    appImg.Tag = "-1000"
                    appImg.BitmapEffect = FunzioniGrafiche.Bevel(1.0, 240, 0.16, 0.05)


                    DrawCanvas.Children.Add(appImg)

                    Canvas.SetLeft(appImg, LeftTopReal.X)
                    Canvas.SetTop(appImg, LeftTopReal.Y)

                    _TopBounds = Apertures(Apertures.Count - 1).GeoDrawVideo.Bounds
                    _BottomBounds = Apertures(0).GeoDrawVideo.Bounds
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Adds one plain image for each aperture on the given layer whose cut is neither left nor
    ''' right, the complement of DrawBevelForReal. No tag or bevel is set.
    ''' </summary>
    Public Sub DrawDecorForReal(ByRef DrawCanvas As Canvas, RealXcanv As Double, RealYcanv As Double, layer As Integer)

        '======================================================================
        'REDRAW GEOCANVAS TO REAL COORD 
        For Each app As Apertura In Apertures
            If app.CutType <> VStudioClass.EnumClass.TypeOfCut.CuttingLeft And app.CutType <> VStudioClass.EnumClass.TypeOfCut.CuttingRight Then
                If app.Layer = layer Then

                    Dim imgdraw As New DrawingGroup

                    app.GeoDraw.Geometry = FunzioniGrafiche.PathGeometryToRealCoord(app.GeoDrawVideo.Geometry, DrawCanvas, RealXcanv, RealYcanv)

                    Dim dg1 As New DrawingGroup

                    app.GeoDrawVideo.Geometry = FunzioniGrafiche.PathGeometryToVideoCoord(app.GeoDraw.Geometry, DrawCanvas, RealXcanv, RealYcanv)

                    dg1.Children.Clear()

                    dg1.Children.Add(app.GetGeoDrawForReal("", Nothing))

                    ' The image is placed at the top-left of the aperture's real drawing bounds,
                    ' as in the other DrawXForReal methods.
                    Dim LeftTopReal = New System.Windows.Point(app.GetGeoDrawForReal("", Nothing).Bounds.Left, app.GetGeoDrawForReal("", Nothing).Bounds.Top)

                    imgdraw.Children.Add(dg1)

                    UpdatePositionAndBounds()
                    Dim source As DrawingImage = New DrawingImage()
                    source.Drawing = imgdraw
                    Dim appImg As Image = New Image()
                    appImg.Source = source
                    DrawCanvas.Children.Add(appImg)

                    Canvas.SetLeft(appImg, LeftTopReal.X)
                    Canvas.SetTop(appImg, LeftTopReal.Y)

                    _TopBounds = Apertures(Apertures.Count - 1).GeoDrawVideo.Bounds
                    _BottomBounds = Apertures(0).GeoDrawVideo.Bounds
                End If
            End If
        Next
    End Sub
End Class
