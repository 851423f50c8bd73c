' Holds a width and height, a list of PassElement objects and display settings, and builds a
' combined clipping geometry for one layer. getLayerClippingMasksGeometry goes through the
' apertures of every element in PassElements and copies the on-screen figures of those on the
' requested layer with cut type Cut or Pocket. It can also append an outline covering the full
' Width by Height, converted to a canvas's video coordinates. MyCanvas is the fallback canvas for
' that conversion.
Imports System.Windows.Controls

Public Class Passepartout
    Private _W As Double
    Private _H As Double
    ''' <summary>
    ''' Each element's Apertures are the source of the figures collected by
    ''' getLayerClippingMasksGeometry.
    ''' </summary>
    Public PassElements As New List(Of PassElement)
    Private _MyCanvas As Canvas
    Private _Notes As String
    Private _Path As String
    Private _UM As String
    Private _isBox As Boolean = False
    Private _Floats As New List(Of VStudioClass.FloatMat)
    Private _isFloat As Boolean = False
    Private _FaceDownCut As Boolean = False
    Private _Info As String = ""
    Property isBox() As Boolean
        Get
            Return _isBox
        End Get
        Set(ByVal value As Boolean)
            _isBox = value
        End Set
    End Property

    Property Floats() As List(Of VStudioClass.FloatMat)
        Get
            Return _Floats
        End Get
        Set(ByVal value As List(Of VStudioClass.FloatMat))
            _Floats = value
        End Set
    End Property

    Property isFloat() As Boolean
        Get
            Return _isFloat
        End Get
        Set(ByVal value As Boolean)
            _isFloat = value
        End Set
    End Property

    Property FaceDownCut() As Boolean
        Get
            Return _FaceDownCut
        End Get
        Set(ByVal value As Boolean)
            _FaceDownCut = value
        End Set
    End Property


    Property Info() As String
        Get
            Return _Info
        End Get
        Set(ByVal value As String)
            _Info = value
        End Set
    End Property

    ''' <summary>
    ''' Only the size and Path are set here, so Path starts empty while Notes and UM stay Nothing
    ''' until assigned.
    ''' </summary>
    Sub New(ByVal WVal As Double, ByVal HVal As Double)
        _H = HVal
        _W = WVal
        _Path = ""
    End Sub
    Property Width() As Double
        Get
            Return _W
        End Get
        Set(ByVal value As Double)
            _W = value
        End Set
    End Property

    Property Height() As Double
        Get
            Return _H
        End Get
        Set(ByVal value As Double)
            _H = value
        End Set
    End Property

    Property MyCanvas() As Canvas
        Get
            Return _MyCanvas
        End Get
        Set(ByVal value As Canvas)
            _MyCanvas = value
        End Set
    End Property

    Property Notes() As String
        Get
            Return _Notes
        End Get
        Set(ByVal value As String)
            _Notes = value
        End Set
    End Property

    Property UM() As String
        Get
            Return _UM
        End Get
        Set(ByVal value As String)
            _UM = value
        End Set
    End Property

    Property Path() As String
        Get
            Return _Path
        End Get
        Set(ByVal value As String)
            _Path = value
        End Set
    End Property

    ''' <summary>
    ''' Returns a new PathGeometry. Its figures are those of the matching apertures, plus the outer
    ''' outline when LayerAttaccato is False.
    ''' </summary>
    Public Function getLayerClippingMasksGeometry(layer As Long, refCanvas As Canvas, LayerAttaccato As Boolean) As System.Windows.Media.PathGeometry
        Dim retGeo As New System.Windows.Media.PathGeometry
        ' A Nothing canvas falls back to MyCanvas, which is used only for the outline's coordinate
        ' conversion.
        If refCanvas Is Nothing Then
            refCanvas = MyCanvas
        End If


        For Each prtElement As PassElement In PassElements
            For Each apt As Apertura In prtElement.Apertures
                ' With layer 2, a Pocket aperture on layer 2 is included, while a Cut aperture on
                ' layer 3 is skipped. And and Or here evaluate every operand.
                If apt.Layer = layer And (apt.CutType = _
                 VStudioClass.EnumClass.TypeOfCut.Cut Or apt.CutType = _
                 VStudioClass.EnumClass.TypeOfCut.Pocket) Then
                    ' The CType conversion throws if GeoDrawVideo.Geometry is not a PathGeometry.
                    For Each fig As System.Windows.Media.PathFigure In CType(apt.GeoDrawVideo.Geometry, System.Windows.Media.PathGeometry).Figures
                        ' Adding clones means later edits to the returned geometry leave the
                        ' aperture's own figures unchanged.
                        retGeo.Figures.Add(fig.Clone)
                    Next

                End If

            Next
        Next

        ' The element is built from this object's current Width and Height, with one layer value,
        ' one Pocket cut type and one colour.
        Dim z001 As New _0_WPFLibrary.S001(Width, Height, 1, Nothing, 0, 0)
        Dim lstval As New List(Of Short) From {1}
        Dim lstTypeofCut As New List(Of VStudioClass.EnumClass.TypeOfCut) From {VStudioClass.EnumClass.TypeOfCut.Pocket}
        Dim lstColor As New List(Of String) From {"T40GREEN"}
        Dim pc As New PassElement(z001, lstval, lstTypeofCut, lstColor)


        If LayerAttaccato = False Then
            ' The first aperture's GeoDraw geometry is converted into refCanvas video coordinates
            ' before its first figure is appended.
            Dim passPath As System.Windows.Media.PathGeometry = FunzioniGrafiche.PathGeometryToVideoCoord(CType(pc.Apertures(0).GeoDraw.Geometry, System.Windows.Media.PathGeometry), refCanvas, Width, Height)
            retGeo.Figures.Add(passPath.Figures(0))

        End If

        Return retGeo
    End Function

End Class
