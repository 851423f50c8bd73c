Imports System.Windows.Media
Imports System.Windows
Imports System.Windows.Resources
Imports System.IO.Packaging
Imports System.IO.Packaging.PackUriHelper


''' <summary>
''' Right triangle with the right angle at the top-left corner (Ox, Oy). One leg is W along X, the
''' other is H down Y, and each layer is kept as its own PathGeometry in PathGeo.
''' </summary>
<System.Serializable()> Public Class S999
#Region "Private member"

		Private _width As Double
		Private _height As Double
		Private _Position As Point
		Private _PathGeo As New List(Of PathGeometry)
		Private _Distances As New List(Of Double)

		Private _WithParameters As Boolean
		Private _Cuttable As Boolean	 '=TRUE se anche in stampaessenziale (non serigrafia) deve essere fuStato tagliato il template (i lati hanno già il perimetro con Extra)
		Private _LargeVG As Boolean		 'Large Voce generale !!! Unico field introdotto x aggiungere proprietà nuova SENZA rifare CPIX_GenTargaTemplate (cmq bisogna togliere il pulsante x rimetterlo tutto在
		Private _UseSeXSeY As Boolean	' Se è TRUE allora utilizzo i sensori di se_X e Se_Y, inoltre in questo modo corretto lo scarto del sensore se_comune
		Private _VirtualTemplate As Boolean
		Private _ShowTransparent As Boolean

#End Region

#Region "Proprieta'"

		Public Property WithParameters() As Boolean
			Get
				Return _WithParameters
			End Get
			Set(ByVal value As Boolean)
				_WithParameters = value
			End Set
		End Property
		Public Property Cuttable() As Boolean
			Get
				Return _Cuttable
			End Get
			Set(ByVal value As Boolean)
				_Cuttable = value
			End Set
		End Property
		Public Property LargeVG() As Boolean
			Get
				Return _LargeVG
			End Get
			Set(ByVal value As Boolean)
				_LargeVG = value
			End Set
		End Property
		Public Property UseSeXSeY() As Boolean
			Get
				Return _UseSeXSeY
			End Get
			Set(ByVal value As Boolean)
				_UseSeXSeY = value
			End Set
		End Property
		Public Property VirtualTemplate() As Boolean
			Get
				Return _VirtualTemplate
			End Get
			Set(ByVal value As Boolean)
				_VirtualTemplate = value
			End Set
		End Property
		Public Property ShowTransparent() As Boolean
			Get
				Return _ShowTransparent
			End Get
			Set(ByVal value As Boolean)
				_ShowTransparent = value
			End Set
		End Property


#End Region

#Region "Costructors"

		'===========================================================
		Public Sub New()
			WithParameters = False
			Cuttable = True
			LargeVG = False
			UseSeXSeY = False
			VirtualTemplate = True 'Se True l'handle può essere in qualsisi (unherited=the nearest way, inherited=the way (a parametri))
			ShowTransparent = True ' Se il Template NON è un parallelepipedo allora deve essere False
		End Sub

		'===========================================================
		Public Sub New(ByVal W As Double, ByVal H As Double, _
				ByVal NLayer As Integer, _
				ByVal Distances As List(Of Double))
			MyClass.New()
			'----------
			_width = W
			_height = H
			Redraw(W, H, NLayer, Distances)
		End Sub

		'===========================================================
		Public Sub New(ByVal W As Double, ByVal H As Double, _
				ByVal NLayer As Integer, _
				ByVal Distances As List(Of Double), _
				ByVal Ox As Double, ByVal Oy As Double)
			MyClass.New()
			'----------
			_width = W
			_height = H
			Redraw(W, H, NLayer, Distances, Ox, Oy)
		End Sub

#End Region

#Region "Properties"

		''' <summary>
		''' Setting Width or Height does not rebuild PathGeo; only Redraw does.
		''' </summary>
		Public Property Width() As Double
			Get
				Return _width
			End Get
			Set(ByVal value As Double)
				_width = value
			End Set
		End Property
		'-----------
		Public Property Height() As Double
			Get
				Return _height
			End Get
			Set(ByVal value As Double)
				_height = value
			End Set
		End Property
		'-----------
		Public Property Position() As Point
			Get
				Return _Position
			End Get
			Set(ByVal value As Point)
				_Position = value
			End Set
		End Property
		'-----------
		Public Property PathGeo() As List(Of PathGeometry)
			Get
				Return _PathGeo
			End Get
			Set(ByVal value As List(Of PathGeometry))
				_PathGeo = value
			End Set
		End Property
		'-----------
		Public Property Distances() As List(Of Double)
			Get
				Return _Distances
			End Get
			Set(ByVal value As List(Of Double))
				_Distances = value
			End Set
		End Property
		'-----------

		Public Sub Redraw(ByVal W As Double, ByVal H As Double, _
				ByVal NLayer As Integer, ByVal DistancesVal As List(Of Double), _
				Optional ByVal Ox As Double = 0, Optional ByVal Oy As Double = 0)
			Dim CurrentOffset As Double

			' Sizes at or below the value ConvertUM gives for 1 mm are raised to that value, so no
			' layer collapses to a line or a point.
			If (W <= Varie.ConvertUM("mm", 1)) Then
				W = Varie.ConvertUM("mm", 1)
			End If
			If (H <= Varie.ConvertUM("mm", 1)) Then
				H = Varie.ConvertUM("mm", 1)
			End If

			'W è la lunghezza (asse X) e H è l'altezza (asse Y)
			_width = W
			_height = H

			CurrentOffset = 0

			PathGeo.Clear()

			' Layer Itr is drawn at the sum of the first Itr distances. Layer 0 is the bare
			' outline, and Distances(Itr) only moves the following layer. With NLayer 0, PathGeo
			' stays empty.
			For Itr = 0 To NLayer - 1

				Dim Pf As PathFigure = New PathFigure
				' Every vertex moves outward by the offset. The top-left corner moves up and left,
				' the bottom end of the left leg moves down, and the right end of the top leg
				' moves right.
				Pf.StartPoint = New Point(Ox - CurrentOffset, Oy - CurrentOffset)
				'Lato verticale sinistro
				Pf.Segments.Add(New LineSegment(New Point(Ox - CurrentOffset, Oy + H + CurrentOffset), True))
				'Ipotenusa
				Pf.Segments.Add(New LineSegment(New Point(Ox + W + CurrentOffset, Oy - CurrentOffset), True))
				'Lato orizzontale superiore
				Pf.Segments.Add(New LineSegment(New Point(Ox - CurrentOffset, Oy - CurrentOffset), True))

				Dim PG = New PathGeometry
				PG.Figures.Add(Pf)

				PathGeo.Add(PG)

				' If the list is shorter than NLayer - 1 or is Nothing, the exception is swallowed.
				' The offset then stops growing and the later layers repeat the last drawn offset.
				Try
					If Itr < NLayer - 1 Then CurrentOffset += DistancesVal.Item(Itr)
				Catch ex As Exception
				End Try

			Next
			' Position subtracts the outermost layer's offset, not the distance after it.
			' Example: two layers, Distances {2, 3}, origin (10, 10) draws offsets 0 and 2
			' and gives Position (8, 8). The caller's list instance is kept, not a copy.
			_Distances = DistancesVal
			'----- la position è rispetto al top left
			_Position = New Point(Ox - CurrentOffset, Oy - CurrentOffset)

		End Sub

		''' <summary>
		''' Adding the first NLayer - 1 distances, the ones Redraw read, to Position gives back the
		''' origin used by the last Redraw. Example: two layers, Position (8, 8) with {2, 3}
		''' redraws at (10, 10).
		''' </summary>
		Public Function clone() As S999

			' Only Width, Height, Position and LargeVG are carried over; the other flags keep the
			' values set in New().
			Dim Res As New S999 With {.Width = Width, _
										.Height = Height, _
										.Position = Position}
			Res.PathGeo.Clear()
			Res.Distances.Clear()

			For Each elem As Double In Distances
				Res.Distances.Add(elem)
			Next

			Dim TotalDim As Double
			For i As Integer = 0 To Math.Min(PathGeo.Count - 1, Distances.Count) - 1
				TotalDim += Distances(i)
			Next

			Res.LargeVG = Me.LargeVG
			' The layer count comes from PathGeo.Count, so the copy has as many layers as this
			' instance currently holds.
			Res.Redraw(Width, Height, PathGeo.Count, Res.Distances, Position.X + TotalDim, Position.Y + TotalDim)

			Return Res
		End Function


#End Region

	End Class		'S999
