Imports System.Windows.Media
Imports System.Windows
Imports System.Windows.Resources
Imports System.IO.Packaging
Imports System.IO.Packaging.PackUriHelper

''' <summary>
''' Closed rounded outline made of four arcs, each drawn as 99 straight segments. A wide arc runs
''' from the top middle down to the left, two lower arcs run around P1 and P2, and a mirrored wide
''' arc returns to the top middle.
''' </summary>
<System.Serializable()> Public Class S010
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

			' W and H are used as given. The first arc divides by 2·(W/2 + offset), so W/2 +
			' offset must not be zero.
			_width = W
			_height = H

			CurrentOffset = 0

			Dim P1, P2, Center, Centercome2, BottomPoint, RightPoint, dest_e_sini As Point
			Dim Mag As Double
			Dim OrigVect As Vector
			Dim DestVect As Vector
			Dim FinalAngle As Double
			Dim Rad As Double

			Dim OrigineXY As New Vector(1, 0)

			PathGeo.Clear()
			' P1 and P2 sit 2W/7 in from each side and 2W/7 above the bottom. They stay fixed for
			' all layers; only the radii and the top point move with the offset. Example: W 70, H
			' 100, origin 0 gives P1 (20, 80) and P2 (50, 80).
			P1 = New Point(Ox + W / 7 * 2, _
							Oy + H - W / 7 * 2)
			P2 = New Point(Ox + W / 7 * 5, _
							Oy + H - W / 7 * 2)
			For Itr = 0 To NLayer - 1

				'Punto di partenza
				Mag = ((W / 7) * 2) + CurrentOffset

				Dim Pf As PathFigure = New PathFigure

				'Segmento 1
				'centercome2  = punto di origine dalla quale calcolo l'arco
				' lo StartPoint dell'arco corrente...non è più StartPoint(Ox - CurrentOffset, Oy - CurrentOffset)
				Centercome2 = New Point(Ox + W / 2, _
										Oy - CurrentOffset)
				'Mettiamo il punto iniziale di disegno
				Pf.StartPoint = New Point(Centercome2.X, Centercome2.Y)

				' Center is the leftmost point of the circle of radius Mag around P1, at (Ox −
				' offset, P1.Y).
				Center = New Point( _
					P1.X - Mag, P1.Y)
				'NB: Y_center=Y_centercome2 i due punti sono sulla retta orizzontale
				Rad = Center.Y
				'
				dest_e_sini = New Point( _
							 (Math.Pow(Centercome2.X, 2) + (Math.Pow(Centercome2.Y, 2)) - (2 * Centercome2.Y * Center.Y) - Math.Pow(Center.X, 2) + Math.Pow(Center.Y, 2)) _
								/ (2 * (Centercome2.X - Center.X)), _
							   Rad)
				' dest_e_sini lies on the horizontal through Center, at equal distance from Center
				' and Centercome2, so one circle around it joins both points. dest_e_sini_x is
				' that radius. Example: Center (0, 80) and Centercome2 (35, 0) give dest_e_sini
				' (108.93, 80) and radius 108.93.
				Dim dest_e_sini_x As Double
				dest_e_sini_x = Math.Abs(dest_e_sini.X - Center.X)

				OrigVect = _
					New Vector(Centercome2.X - dest_e_sini.X, Centercome2.Y - dest_e_sini.Y)
				DestVect = New Vector(Center.X - dest_e_sini.X, Center.Y - dest_e_sini.Y)
				FinalAngle = Vector.AngleBetween(OrigineXY, OrigVect)
				' Vector.AngleBetween returns −180..180. In the example the start is −132.7 and
				' the end is 180. Moving the start to 227.3 lets 99 steps of 0.48 sweep the short
				' way down to 180.
				If FinalAngle < 0 Then
					FinalAngle = 360 + FinalAngle
				End If
				Dim AngleStep As Double = Math.Abs(Math.Abs(Vector.AngleBetween(OrigineXY, DestVect) - FinalAngle) / 99)
				'Disegno il primo segmento di circonferenza
				For app = 1 To 99
					' Points begin one step past the start. Each arc's 99th point is its end, and
					' the next arc starts from there.
					Pf.Segments.Add(New LineSegment( _
									   Varie.getPointAtAngle(dest_e_sini, dest_e_sini_x, FinalAngle - AngleStep * app), True))
				Next
				'------------------------------------------------------

				'Segmento 2
				'Inizio e fine sono sul arco sinistro (Punti iniziale e finale)
				BottomPoint = New Point(Centercome2.X, P1.Y + System.Math.Sqrt(Math.Pow(Mag, 2) - Math.Pow(((W / 7) * 1.5), 2)))

				' BottomPoint is where the two lower circles meet on the centre line. It lies
				' 1.5W/7 across from both P1 and P2, at height sqrt(Mag² − (1.5W/7)²) below them.
				' Since Mag ≥ 2W/7 while offsets are not negative, the root stays real. Example:
				' Mag 20 gives (35, 93.23).
				OrigVect = New Vector(Center.X - P1.X, Center.Y - P1.Y)
				DestVect = New Vector(BottomPoint.X - P1.X, BottomPoint.Y - P1.Y)
				FinalAngle = Vector.AngleBetween(OrigineXY, OrigVect)
				AngleStep = Math.Abs(Math.Abs(Vector.AngleBetween(OrigineXY, DestVect) - FinalAngle) / 99)
				'Disegno il secondo segmento di circonferenza
				For app = 1 To 99
					Pf.Segments.Add(New LineSegment( _
									  Varie.getPointAtAngle(P1, Mag, FinalAngle - AngleStep * app), True))
				Next
				'------------------------------------------------------

				'Segmento 3
				'Inizio e fine sono sul arco destro (Punti iniziale e finale)
				RightPoint = New Point(P2.X + Mag, P2.Y)

				' Third arc runs around P2 from BottomPoint to RightPoint, the rightmost point of
				' that circle.
				OrigVect = New Vector(BottomPoint.X - P2.X, BottomPoint.Y - P2.Y)
				DestVect = New Vector(RightPoint.X - P2.X, RightPoint.Y - P2.Y)
				FinalAngle = Vector.AngleBetween(OrigineXY, OrigVect)
				AngleStep = Math.Abs(Math.Abs(Vector.AngleBetween(OrigineXY, DestVect) - FinalAngle) / 99)
				'Disegno il terzo segmento di circonferenza
				For app = 1 To 99

					Pf.Segments.Add(New LineSegment( _
										Varie.getPointAtAngle(P2, Mag, FinalAngle - AngleStep * app), True))
				Next
				'------------------------------------------------------

				'Segmento 4
				'Inizio e fine sono sul arco superiore destro (Punti iniziale e finale)

				Rad = RightPoint.Y

				' RightPoint.X lies as far right of Ox + W/2 as Center.X lies left of it. Stepping
				' back by the first arc's radius therefore places the centre at the mirror of the
				' first one, so the arc ends again at Centercome2. Example: (70 − 108.93, 80) =
				' (−38.93, 80).
				dest_e_sini = New Point(RightPoint.X - dest_e_sini_x, Rad)

				OrigVect = New Vector(RightPoint.X - dest_e_sini.X, RightPoint.Y - dest_e_sini.Y)
				DestVect = New Vector(Centercome2.X - dest_e_sini.X, Centercome2.Y - dest_e_sini.Y)

				FinalAngle = Vector.AngleBetween(OrigineXY, OrigVect)
				' Same wrap of a negative start angle as for the first arc.
				If FinalAngle < 0 Then
					FinalAngle = 360 + FinalAngle
				End If
				AngleStep = Math.Abs(Math.Abs(Vector.AngleBetween(OrigineXY, DestVect) - FinalAngle) / 99)

				'Disegno il quart segmento di circonferenza
				For app = 1 To 99
					Pf.Segments.Add(New LineSegment( _
									  Varie.getPointAtAngle(dest_e_sini, dest_e_sini_x, FinalAngle - AngleStep * app), True))
				Next
				'------------------------------------------------------

				Dim PG = New PathGeometry
				PG.Figures.Add(Pf)

				PathGeo.Add(PG)


				' A missing entry or a Nothing list is swallowed, and later layers reuse the last
				' offset.
				Try
					If Itr < NLayer - 1 Then CurrentOffset += DistancesVal.Item(Itr)

				Catch ex As Exception

				End Try

			Next
			' Position subtracts the outermost layer's offset, not the distance after it. The list
			' is kept by reference.
			_Distances = DistancesVal
			'----- la position è rispetto al top left
			_Position = New Point(Ox - CurrentOffset, Oy - CurrentOffset)

		End Sub

		''' <summary>
		''' Redraw at Position plus the first NLayer - 1 distances, the ones Redraw subtracted,
		''' restores the original origin. Only Width, Height, Position and LargeVG are carried
		''' over.
		''' </summary>
		Public Function clone() As S010
			Dim Res As New S010 With {.Width = Width, _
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
#End Region
	End Class		'S010
