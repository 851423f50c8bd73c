' Part of the main window's partial class that handles several commands. One function computes a
' bounding rectangle over the apertures of a list of pass elements. Menu handlers show the version
' and help and maximize the window left or right. A button handler saves the current program into
' the Nesting folder under a name not yet taken. A corner wizard builds L-shaped outlines centred
' on the material as new pass elements. Each new element is drawn on CanvasPP, appended to
' MyPassP.PassElements and selected as the last child of the canvas, so the order of draw, add and
' select matters.
Imports System.IO
Imports System.Math
Imports Create.Lingua
Imports Create.XmlFile
Imports Create.FunzioniGeneriche
Imports Create.VariabiliGlobali
Imports System.Windows.Threading
Imports System.Windows.Media.Effects
Imports System.Drawing.Printing
Imports System.Diagnostics
Imports Microsoft.VisualBasic.ApplicationServices
Imports Create.QueryObjects
Imports VStudioClass
Imports _0_WPFLibrary


Partial Public Class MainWindow
    Inherits System.Windows.Window


#Region "FUNZIONI RIGUARDANTI COMANDI MENU PRINCIPALE"

    ''' <summary>
    ''' Returns the union of the geometry bounds of one aperture per element. If any element has
    ''' LargeVG = False, only those elements are measured and the large ones are ignored. If every
    ''' element is large, all of them are measured. For example, A is large with bounds 0..50 and B
    ''' is not large with bounds 10..20; the result is 10..20.
    ''' </summary>
    Private Function MultiSelectBottomBoundRealFromList(ByVal lista As List(Of PassElement)) As Rect
        ' These sentinels are replaced by the first measured bound. With an empty list they stay,
        ' and Rect(Point, Point) then spans -100000000 to 100000000 on both axes.
        Dim MinT As Double = 100000000
        Dim MinL As Double = 100000000
        Dim MaxR As Double = -100000000
        Dim MaxB As Double = -100000000

        'INIZIALMENTE VEDO SE DEVO FARE IL CONTORNO ESTERNO DELLA LAVORAZIONE, SE LARGEVG = TRUE MI CENTRO SU TUTTE LE APERTURE
        'con l'eccezione dei pelltext poichè l'apertura dell'incisione è molto più larga delle lettere effettive, se tra le vg c'è ne sono alcune con largevg=false
        'mi centro sulle aperture false e non su quelle true
        Dim LargeFalse As Boolean = True
        ' LargeFalse starts True and becomes False as soon as one element with LargeVG = False is
        ' found. VB names are case-insensitive, so largevg and LargeVG are the same member.
        For I As Integer = 0 To lista.Count - 1
            If lista(I).ObjTemplate.largevg = False Then
                LargeFalse = False
                Exit For
            End If
        Next
        ' The condition below admits an element if it is itself not large, or if no element in the
        ' list was non-large.
        For I As Integer = 0 To lista.Count - 1
            'se vg sono larghe => tutte prendo
            'se non sono tutte larghe: se vg = aperture reali prendo
            'se non sono tutte larghe: se è pelltext il terminal  è il 2 poichè 2 sono le aperture, il disegno è il primo e il carattere è il secondo
            'prendo quindi il terminale 2 SOLO se ci sono alcune vg normali e se il pelview non ha vg larghe e se è pel testo.
            If lista(I).ObjTemplate.LargeVG = False Or LargeFalse = True Then
                ' The first aperture is measured by default, so every admitted element must have
                ' at least one aperture.
                Dim terminale As Apertura = lista(I).Apertures(0)
                ' For templates coded TESTO (compared after ToUpper, so any casing matches) that
                ' have a second aperture, that second aperture is measured instead.
                If lista(I).TemplateCode.ToUpper() = "TESTO" AndAlso lista(I).Apertures.Count > 1 Then terminale = lista(I).Apertures(1)
                ' Each side of the bound is widened independently, so the four extremes may come
                ' from different elements.
                If terminale.GeoDraw.Geometry.Bounds.Left < MinL Then MinL = terminale.GeoDraw.Geometry.Bounds.Left
                If terminale.GeoDraw.Geometry.Bounds.Right > MaxR Then MaxR = terminale.GeoDraw.Geometry.Bounds.Right
                If terminale.GeoDraw.Geometry.Bounds.Top < MinT Then MinT = terminale.GeoDraw.Geometry.Bounds.Top
                If terminale.GeoDraw.Geometry.Bounds.Bottom > MaxB Then MaxB = terminale.GeoDraw.Geometry.Bounds.Bottom
            End If
        Next

        ' Rect(Point, Point) builds the smallest rectangle containing both corners, with width
        ' MaxR - MinL and height MaxB - MinT.
        Dim topLeft As New Point(MinL, MinT)
        Dim bottomRight As New Point(MaxR, MaxB)
        MultiSelectBottomBoundRealFromList = New Rect(topLeft, bottomRight)
    End Function

#End Region


#Region "COMANDI MENU PRINCIPALE"

    Private Sub mnuItemabout_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuItemabout.Click


        ' The version comes from the FileVersion of Create.exe in the application directory.
        ' GetVersionInfo throws FileNotFoundException if that file is absent.
        MsgBox("Create V." + System.Diagnostics.FileVersionInfo.GetVersionInfo(My.Application.Info.DirectoryPath + "\Create.exe").FileVersion)

    End Sub


    Private Sub mnuItemIndex_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuItemIndex.Click
        OpenHelp(1)
    End Sub


#End Region
    ''' <summary>
    ''' Saves a copy of the current program into PathSettings\Nesting with a unique .VDS name and
    ''' leaves the program's own path unchanged.
    ''' </summary>
    Private Sub cmdSendToNesting_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdSendToNesting.Click
        ' Clears the selection and lets the dispatcher process pending UI work before the save.
        DeselectAll()
        AggiornaInterfaccia()
        DoEvents(Me.Dispatcher)
        Dim TempStr As String
        ' The current path is kept so it can be put back after Salva.
        Dim TempMatListPath As String = MyPassP.Path
        ' An unsaved program is named after the material width and height text, for example
        ' 3000x2000. A saved one uses its file name in upper case without .VDS.
        If MyPassP.Path = "" Then
            TempStr = PathSettings + "\Nesting\" + updMatW.Text + "x" + updMatH.Text
        Else
            Dim ProgrammeFI As FileInfo = New FileInfo(MyPassP.Path)
            ' The name is upper-cased first, so Replace removes the extension whatever its
            ' original casing.
            TempStr = PathSettings + "\Nesting\" + ProgrammeFI.Name.ToUpper().Replace(".VDS", "")
        End If
ricontrolla:
        ' Loops until no file with the candidate name exists. A name without a numeric suffix gets
        ' _1, and an existing numeric suffix is incremented. For example, PANEL exists so PANEL_1
        ' is tried; if that exists too, PANEL_2 is tried.
        If File.Exists(TempStr + ".VDS") = True Then
            ' InStrRev gives the 1-based position of the last underscore. Substring at that index
            ' therefore returns the text after it. The check runs on the whole path, so an
            ' underscore in a folder name followed by non-numeric text also leads to _1 being
            ' appended.
            If Not TempStr.Contains("_") OrElse Not IsNumeric(TempStr.Substring(InStrRev(TempStr, "_"))) Then
                TempStr = TempStr + "_1"
            Else
                ' Substring(0, position) keeps everything up to and including the underscore, and
                ' the incremented number is appended after it.
                TempStr = TempStr.Substring(0, InStrRev(TempStr, "_")) + (CInt(TempStr.Substring(InStrRev(TempStr, "_"))) + 1).ToString
            End If
            GoTo ricontrolla
        End If
        TempStr = TempStr + ".VDS"
        Salva(TempStr)
        ' Restores the path saved at entry, so the open program keeps its previous path whatever
        ' Salva did to MyPassP.Path.
        MyPassP.Path = TempMatListPath
        MsgBox(TempStr + " >>", MsgBoxStyle.Information, Nothing)
    End Sub

    Private Sub mnuItemMaximizeR_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuItemMaximizeR.Click
        MaximizeRight()
    End Sub

    Private Sub mnuItemMaximizeL_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuItemMaximizeL.Click
        MaximizeLeft()

    End Sub

    ''' <summary>
    ''' Builds a square corner piece of side dimension and arm width depth, centred in MyPassP.
    ''' myMargin and MultyMargin are the offsets that centre it. For example, Width 500 and
    ''' dimension 300 give myMargin 100. With one tool it makes a single element. With two tools,
    ''' outer cuts use OutToolCode and the inner L uses InToolCode, and the resulting elements are
    ''' grouped.
    ''' </summary>
    Private Sub BuildCornerWizard(ByVal dimension As Double, ByVal depth As Double, ByVal terminal As Integer, ByVal InToolCode As String, ByVal OutToolCode As String)
        'RIQUADRO DOPPIA LAVORAZIONE
        Dim myPathFigure As New PathFigure
        DeselectAll()
        Dim myLineSegment As LineSegment
        Dim myMargin As Double = (MyPassP.Width - dimension) / 2
        Dim MultyMargin As Double = (MyPassP.Height - dimension) / 2
        'CONTORNO E DISEGNO COMPLETO PUNTA
        Dim mypathGeometry As New PathGeometry
        'UNICAMENTE DISEGNO
        Dim RicostruzioneGeometry As New PathGeometry
        Dim InToolandCO As Boolean = GetToolByCode(InToolCode).Bilama
        Dim IntoolAndinCO As Boolean = GetToolByCode(OutToolCode).Bilama
        ' With the same tool inside and outside, the whole outline is one open polyline and one
        ' element.
        If InToolCode = OutToolCode Then
            'SOLO TERMINALE TERRA
            If terminal = 0 Then
                ' Terminal 0 gives square ends. With no margins, dimension 300 and depth 50, the
                ' points are (0,0), (0,300), (300,300), (300,250), (50,250), (50,0), (0,0).
                myPathFigure = New PathFigure
                myPathFigure.IsClosed = False
                myPathFigure.StartPoint = New Point(0 + myMargin, 0 + MultyMargin)
                myLineSegment = New LineSegment(New Point(0 + myMargin, dimension + MultyMargin), True)
                myPathFigure.Segments.Add(myLineSegment)
                myLineSegment = New LineSegment(New Point(dimension + myMargin, dimension + MultyMargin), True)
                myPathFigure.Segments.Add(myLineSegment)
                myLineSegment = New LineSegment(New Point(dimension + myMargin, dimension - depth + MultyMargin), True)
                myPathFigure.Segments.Add(myLineSegment)
                myLineSegment = New LineSegment(New Point(depth + myMargin, dimension - depth + MultyMargin), True)
                myPathFigure.Segments.Add(myLineSegment)
                myLineSegment = New LineSegment(New Point(depth + myMargin, 0 + MultyMargin), True)
                myPathFigure.Segments.Add(myLineSegment)
                myLineSegment = New LineSegment(New Point(0 + myMargin, 0 + MultyMargin), True)
                myPathFigure.Segments.Add(myLineSegment)
            Else
                ' Any other terminal value joins the outer and inner corners with diagonals. The
                ' points are (0,0), (0,300), (300,300), (250,250), (50,250), (50,50), (0,0).
                myPathFigure = New PathFigure
                myPathFigure.IsClosed = False
                myPathFigure.StartPoint = New Point(0 + myMargin, 0 + MultyMargin)
                myLineSegment = New LineSegment(New Point(0 + myMargin, dimension + MultyMargin), True)
                myPathFigure.Segments.Add(myLineSegment)
                myLineSegment = New LineSegment(New Point(dimension + myMargin, dimension + MultyMargin), True)
                myPathFigure.Segments.Add(myLineSegment)
                myLineSegment = New LineSegment(New Point(dimension - depth + myMargin, dimension - depth + MultyMargin), True)
                myPathFigure.Segments.Add(myLineSegment)
                myLineSegment = New LineSegment(New Point(depth + myMargin, dimension - depth + MultyMargin), True)
                myPathFigure.Segments.Add(myLineSegment)
                myLineSegment = New LineSegment(New Point(depth + myMargin, depth + MultyMargin), True)
                myPathFigure.Segments.Add(myLineSegment)
                myLineSegment = New LineSegment(New Point(0 + myMargin, 0 + MultyMargin), True)
                myPathFigure.Segments.Add(myLineSegment)
            End If
            mypathGeometry.Figures.Add(myPathFigure)
            Dim ListaPathGeo As New List(Of PathGeometry)
            ListaPathGeo.Add(mypathGeometry)
            Dim MyPelView As V000 = New V000(ListaPathGeo)
            ' The new element goes on the layer returned by GetMaxLayer.
            Dim myMaxLayer As Integer = GetMaxLayer()
            Dim myLayers As New List(Of Short)
            myLayers.Add(myMaxLayer)
            Dim myCuttings As New List(Of EnumClass.TypeOfCut)
            Dim myTools As New List(Of String)
            myTools.Add(InToolCode)
            ' A tool whose CuttingAngle is not 90 degrees cuts as a bevel; a tool at exactly 90
            ' cuts straight.
            If GetToolByCode(InToolCode).CuttingAngle <> 90 Then
                myCuttings.Add(EnumClass.TypeOfCut.Bevel)
            Else
                myCuttings.Add(EnumClass.TypeOfCut.Straight)
            End If
            Dim myPassElement As New PassElement(MyPelView, myLayers, myCuttings, myTools)
            myPassElement.Draw(CanvasPP, updMatW.Text, updMatH.Text, VSettings.ShowPelLabel, True)
            MyPassP.PassElements.Add(myPassElement)
            ' Selects the canvas child that Draw has just added, assumed to be the last one.
            SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)
            AggiornaInterfaccia()
            AutoSize(False)
            ' Leaves before the grouping at the end, since only one element was created.
            Exit Sub

        Else
            'Pezzo da scollo punta
            If terminal = 0 Then
                ' Different tools with square ends: the outer contour uses OutToolCode with
                ' straight cuts.
                Dim ListaPathGeo As List(Of PathGeometry)
                Dim MyPelView As V000
                Dim myPassElement As PassElement
                Dim myMaxLayer As Integer = GetMaxLayer()
                Dim myLayers As New List(Of Short)
                myLayers.Add(myMaxLayer)
                Dim myCuttings As New List(Of EnumClass.TypeOfCut)
                Dim myTools As New List(Of String)
                myTools.Add(OutToolCode)
                myCuttings.Add(EnumClass.TypeOfCut.Straight)
                ' When the out tool is Bilama, the outer contour is split into four single-segment
                ' elements. These are the top stub (0,0)-(depth,0), the bottom edge, the left
                ' edge, and the right stub (dimension, dimension-depth)-(dimension, dimension).
                If IntoolAndinCO = True Then
                    mypathGeometry = New PathGeometry
                    myPathFigure = New PathFigure
                    myPathFigure.IsClosed = False
                    myPathFigure.StartPoint = New Point(0 + myMargin, 0 + MultyMargin)
                    myLineSegment = New LineSegment(New Point(depth + myMargin, 0 + MultyMargin), True)
                    myPathFigure.Segments.Add(myLineSegment)
                    mypathGeometry.Figures.Add(myPathFigure)
                    ListaPathGeo = New List(Of PathGeometry)
                    ListaPathGeo.Add(mypathGeometry)
                    MyPelView = New V000(ListaPathGeo)
                    myPassElement = New PassElement(MyPelView, myLayers, myCuttings, myTools)
                    myPassElement.Draw(CanvasPP, updMatW.Text, updMatH.Text, VSettings.ShowPelLabel, True)
                    MyPassP.PassElements.Add(myPassElement)
                    SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)
                    'AGGIUNGO ALT MARGIN GUARDIA SUPERIORE E INFERIORE
                    mypathGeometry = New PathGeometry
                    myPathFigure = New PathFigure
                    myPathFigure.IsClosed = False
                    myPathFigure.StartPoint = New Point(0 + myMargin, dimension + MultyMargin)
                    myLineSegment = New LineSegment(New Point(dimension + myMargin, dimension + MultyMargin), True)
                    myPathFigure.Segments.Add(myLineSegment)
                    mypathGeometry.Figures.Add(myPathFigure)
                    ListaPathGeo = New List(Of PathGeometry)
                    ListaPathGeo.Add(mypathGeometry)
                    MyPelView = New V000(ListaPathGeo)
                    myPassElement = New PassElement(MyPelView, myLayers, myCuttings, myTools)
                    myPassElement.Draw(CanvasPP, updMatW.Text, updMatH.Text, VSettings.ShowPelLabel, True)
                    MyPassP.PassElements.Add(myPassElement)
                    SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)
                    mypathGeometry = New PathGeometry
                    myPathFigure = New PathFigure
                    myPathFigure.IsClosed = False
                    myPathFigure.StartPoint = New Point(0 + myMargin, 0 + MultyMargin)
                    myLineSegment = New LineSegment(New Point(0 + myMargin, dimension + MultyMargin), True)
                    myPathFigure.Segments.Add(myLineSegment)
                    mypathGeometry.Figures.Add(myPathFigure)
                    ListaPathGeo = New List(Of PathGeometry)
                    ListaPathGeo.Add(mypathGeometry)
                    MyPelView = New V000(ListaPathGeo)
                    myPassElement = New PassElement(MyPelView, myLayers, myCuttings, myTools)
                    myPassElement.Draw(CanvasPP, updMatW.Text, updMatH.Text, VSettings.ShowPelLabel, True)
                    MyPassP.PassElements.Add(myPassElement)
                    SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)
                    mypathGeometry = New PathGeometry
                    myPathFigure = New PathFigure
                    myPathFigure.IsClosed = False
                    myPathFigure.StartPoint = New Point(dimension + myMargin, dimension - depth + MultyMargin)
                    myLineSegment = New LineSegment(New Point(dimension + myMargin, dimension + MultyMargin), True)
                    myPathFigure.Segments.Add(myLineSegment)
                    mypathGeometry.Figures.Add(myPathFigure)
                    ListaPathGeo = New List(Of PathGeometry)
                    ListaPathGeo.Add(mypathGeometry)
                    MyPelView = New V000(ListaPathGeo)
                    myPassElement = New PassElement(MyPelView, myLayers, myCuttings, myTools)
                    myPassElement.Draw(CanvasPP, updMatW.Text, updMatH.Text, VSettings.ShowPelLabel, True)
                    MyPassP.PassElements.Add(myPassElement)
                    SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)
                Else
                    ' Otherwise the outer contour is one polyline from (depth,0) to (0,0),
                    ' (0,dimension), (dimension,dimension) and (dimension, dimension-depth).
                    myPathFigure = New PathFigure
                    myPathFigure.IsClosed = False
                    myPathFigure.StartPoint = New Point(depth + myMargin, 0 + MultyMargin)
                    myLineSegment = New LineSegment(New Point(0 + myMargin, 0 + MultyMargin), True)
                    myPathFigure.Segments.Add(myLineSegment)
                    myLineSegment = New LineSegment(New Point(0 + myMargin, dimension + MultyMargin), True)
                    myPathFigure.Segments.Add(myLineSegment)
                    myLineSegment = New LineSegment(New Point(dimension + myMargin, dimension + MultyMargin), True)
                    myPathFigure.Segments.Add(myLineSegment)
                    myLineSegment = New LineSegment(New Point(dimension + myMargin, dimension - depth + MultyMargin), True)
                    myPathFigure.Segments.Add(myLineSegment)
                    mypathGeometry.Figures.Add(myPathFigure)
                    ListaPathGeo = New List(Of PathGeometry)
                    ListaPathGeo.Add(mypathGeometry)
                    MyPelView = New V000(ListaPathGeo)
                    myPassElement = New PassElement(MyPelView, myLayers, myCuttings, myTools)
                    myPassElement.Draw(CanvasPP, updMatW.Text, updMatH.Text, VSettings.ShowPelLabel, True)
                    MyPassP.PassElements.Add(myPassElement)
                    SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)
                End If
                'AGGIUNGO LATERALE
                myPathFigure = New PathFigure
                myPathFigure.IsClosed = False
                myPathFigure.StartPoint = New Point(depth + myMargin, 0 + MultyMargin)
                myLineSegment = New LineSegment(New Point(depth + myMargin, dimension - depth + MultyMargin), True)
                myPathFigure.Segments.Add(myLineSegment)
                myLineSegment = New LineSegment(New Point(dimension + myMargin, dimension - depth + MultyMargin), True)
                myPathFigure.Segments.Add(myLineSegment)
                RicostruzioneGeometry.Figures.Add(myPathFigure)
                mypathGeometry.Figures.Add(myPathFigure)
                'Aggiungo anche la parte inferiore del terminale superiore
                ListaPathGeo.Clear()
                ListaPathGeo.Add(RicostruzioneGeometry)
                MyPelView = New V000(ListaPathGeo)
                ' The inner L is cut with InToolCode instead of the out tool.
                myTools.Clear()
                myTools.Add(InToolCode)
                myCuttings.Add(EnumClass.TypeOfCut.Straight)
                myPassElement = New PassElement(MyPelView, myLayers, myCuttings, myTools)
                myPassElement.Draw(CanvasPP, updMatW.Text, updMatH.Text, VSettings.ShowPelLabel, True)
                MyPassP.PassElements.Add(myPassElement)
                SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)
            Else
                'PEZZO DA SCOLLO TERMINALE MINORE
                myPathFigure = New PathFigure
                myPathFigure.IsClosed = False
                myPathFigure.StartPoint = New Point(depth + myMargin, depth + MultyMargin)
                myLineSegment = New LineSegment(New Point(0 + myMargin, 0 + MultyMargin), True)
                myPathFigure.Segments.Add(myLineSegment)
                myLineSegment = New LineSegment(New Point(0 + myMargin, dimension + MultyMargin), True)
                myPathFigure.Segments.Add(myLineSegment)
                myLineSegment = New LineSegment(New Point(dimension + myMargin, dimension + MultyMargin), True)
                myPathFigure.Segments.Add(myLineSegment)
                myLineSegment = New LineSegment(New Point(dimension - depth + myMargin, dimension - depth + MultyMargin), True)
                myPathFigure.Segments.Add(myLineSegment)
                mypathGeometry.Figures.Add(myPathFigure)
                Dim ListaPathGeo As New List(Of PathGeometry)
                ListaPathGeo.Add(mypathGeometry)
                Dim MyPelView As V000 = New V000(ListaPathGeo)
                Dim myMaxLayer As Integer = GetMaxLayer()
                Dim myLayers As New List(Of Short)
                myLayers.Add(myMaxLayer)
                Dim myCuttings As New List(Of EnumClass.TypeOfCut)
                Dim myTools As New List(Of String)
                myTools.Add(OutToolCode)
                myCuttings.Add(EnumClass.TypeOfCut.Straight)
                Dim myPassElement As New PassElement(MyPelView, myLayers, myCuttings, myTools)
                myPassElement.Draw(CanvasPP, updMatW.Text, updMatH.Text, VSettings.ShowPelLabel, True)
                MyPassP.PassElements.Add(myPassElement)
                SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)
                'Aggiungerò parte bordatrice Solo in canera geometrica
                myPathFigure = New PathFigure
                myPathFigure.IsClosed = False
                myPathFigure.StartPoint = New Point(depth + myMargin, depth + MultyMargin)
                myLineSegment = New LineSegment(New Point(depth + myMargin, dimension - depth + MultyMargin), True)
                myPathFigure.Segments.Add(myLineSegment)
                myLineSegment = New LineSegment(New Point(dimension - depth + myMargin, dimension - depth + MultyMargin), True)
                myPathFigure.Segments.Add(myLineSegment)
                RicostruzioneGeometry.Figures.Add(myPathFigure)
                mypathGeometry.Figures.Add(myPathFigure)
                ListaPathGeo.Clear()
                ListaPathGeo.Add(RicostruzioneGeometry)
                MyPelView = New V000(ListaPathGeo)
                myTools.Clear()
                ' As in the square-ended case, the inner part is assigned InToolCode.
                myTools.Add(InToolCode)
                myCuttings.Add(EnumClass.TypeOfCut.Straight)
                myPassElement = New PassElement(MyPelView, myLayers, myCuttings, myTools)
                myPassElement.Draw(CanvasPP, updMatW.Text, updMatH.Text, VSettings.ShowPelLabel, True)
                MyPassP.PassElements.Add(myPassElement)
                SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)
            End If
        End If
        ' Groups the selection. DeselectAll ran at the start and each new element was selected as
        ' it was drawn, so the group contains only this wizard's elements.
        cmdGroup_Click(Me, Nothing)
        AggiornaInterfaccia()
        AutoSize(False)
    End Sub


End Class
