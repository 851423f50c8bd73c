Imports System.Windows.Media
Imports System.Windows
Imports System.Windows.Resources
Imports System.IO.Packaging
Imports System.IO.Packaging.PackUriHelper


''' <summary>
''' Rectangle W wide whose bottom is a half circle of diameter W. The sides run down to Oy + H − W/2
''' and the arc reaches Oy + H. Example: W 40, H 100 gives sides down to 80, centre (20, 80) and
''' bottom 100. H below W/2 puts the arc's start above the top edge.
''' </summary>
<System.Serializable()> Public Class S009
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
#End Region

#Region "Costructors"

		'===========================================================
		Public Sub New()
			WithParameters = False
			Cuttable = True
			LargeVG = False
			UseSeXSeY = False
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

			' W and H are used as given; there is no minimum size here.
			_width = W
			_height = H

			CurrentOffset = 0

			PathGeo.Clear()

			Dim LatoInf, StepMin As Double
			Dim CenterArc As Point
			Dim Radius As Double
			' HalfWidth and the arc centre do not depend on the layer; only the radius grows with
			' the offset.
			Dim HalfWidth As Double = W / 2

			For Itr = 0 To NLayer - 1

				'Punto di partenza
				Dim Pf As PathFigure = New PathFigure
				Pf.StartPoint = New Point(Ox - CurrentOffset, Oy - CurrentOffset)

				'Lato verticale sinistro fino all'inizio dell'arco
				Pf.Segments.Add(New LineSegment(New Point(Ox - CurrentOffset, Oy + H - HalfWidth), True))

				'------------------------------------------------------
				LatoInf = 180
				' The 180 degrees are split into 99 steps of about 1.82. The loop runs 0..99, so
				' its 100 points include both the 180 and the 0 end.
				StepMin = Math.Abs(Math.Abs(0 - LatoInf) / 99)

				CenterArc = New Point(Ox + W / 2, Oy + H - HalfWidth)
				Radius = W / 2 + CurrentOffset

				'Disegno l'arco
				For app = 0 To 99
					Pf.Segments.Add(New LineSegment( _
									   Varie.getPointAtAngle(CenterArc, Radius, LatoInf - StepMin * app), True))
				Next

				'Angolo in alto a destra
				Pf.Segments.Add(New LineSegment(New Point(Ox + W + CurrentOffset, Oy - CurrentOffset), True))

				'Fine ultimo lato orizzontale preso in senso antiorario
				Pf.Segments.Add(New LineSegment(New Point(Ox - CurrentOffset, Oy - CurrentOffset), True))

				Dim PG = New PathGeometry
				PG.Figures.Add(Pf)

				PathGeo.Add(PG)

				' A list shorter than NLayer - 1, or Nothing, is swallowed here, and later layers
				' reuse the last offset.
				Try
					If Itr < NLayer - 1 Then CurrentOffset += DistancesVal.Item(Itr)
				Catch ex As Exception
				End Try

			Next
			' Position subtracts the outermost layer's offset, not the distance after it. The
			' caller's list instance is kept.
			_Distances = DistancesVal
			'----- la position è rispetto al top left
			_Position = New Point(Ox - CurrentOffset, Oy - CurrentOffset)

		End Sub

		''' <summary>
		''' Redraw at Position plus the first NLayer - 1 distances, the ones Redraw subtracted,
		''' restores the last origin. Only Width, Height, Position and LargeVG are carried over;
		''' the other flags keep the values set in New().
		''' </summary>
		Public Function clone() As S009

			Dim Res As New S009 With {.Width = Width, _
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
			Res.Redraw(Width, Height, PathGeo.Count, Res.Distances, Position.X + TotalDim, Position.Y + TotalDim)

			Return Res
		End Function
		Public Function OffsetGlobalInternalSize() As Size
			Return New Size(0.0, 0.0)
		End Function
		Public Function OffsetOriginPosition() As Size
			Return New Size(0.0, 0.0)
		End Function

#End Region

	End Class		'S009
