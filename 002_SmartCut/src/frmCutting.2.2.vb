Imports VStudioWDLL
Imports System.Data
Imports System.IO
Imports System.Windows

Imports System.Windows.Media
Imports System.Windows.Controls
Imports System.Windows.Markup

Imports System.Windows.Shapes

Imports VStudioClass
Imports System.Linq
Imports System.Collections.Generic
Imports Microsoft.VisualBasic

Partial Public Class frmCutting
    Inherits Window

    ''' <summary>
    ''' Loads a saved mat file into the left and/or right station, depending on whether station
    ''' contains "L", "R" or both. It rebuilds the shared pass objects and their canvases, then
    ''' reads every PassElement table with its apertures. Each element is drawn on the reloaded
    ''' canvases, and finally the layers and accessories are refreshed. Any error inside the Try
    ''' ends the load with a message box.
    ''' </summary>
    Private Sub carica(ByVal path As String, ByVal station As String)
        ResetResume()

        Dim SetDimensionpiecebyvsf As Boolean = False

        ' The DimaPieces.dat value is used only when the file name ends with "apppass1.vds"; the
        ' file is deleted after reading, so the value applies to this one load. Any other name
        ' resets FromDimaPieces to 1. This step is outside the Try below, so its errors are not
        ' caught by the message box at the end.
        If path.ToLower.EndsWith("apppass1.vds") = True Then

            If File.Exists(LavorazioneShared.PathSettings + "\DimaPieces.dat") = True Then 'se esiste allora imposto a dima il tipo di lavorazione
                LavorazioneShared.FromDimaPieces = CInt(File.ReadAllText(LavorazioneShared.PathSettings + "\DimaPieces.dat"))

                File.Delete(LavorazioneShared.PathSettings + "\DimaPieces.dat")
            Else
                LavorazioneShared.FromDimaPieces = 1
            End If
        Else
            ' File.Delete raises no error when the file is absent, so no existence check is needed
            ' on this branch.
            File.Delete(LavorazioneShared.PathSettings + "\DimaPieces.dat")
            LavorazioneShared.FromDimaPieces = 1
        End If



        Try

            ' The ActualWPass file is removed only for each station being reloaded; a station
            ' string such as "LR" clears both.
            If File.Exists(LavorazioneShared.PathSettings + "\ActualWPassL.vds") = True And station.Contains("L") = True Then
                File.Delete(LavorazioneShared.PathSettings + "\ActualWPassL.vds")
            End If

            If File.Exists(LavorazioneShared.PathSettings + "\ActualWPassR.vds") = True And station.Contains("R") = True Then
                File.Delete(LavorazioneShared.PathSettings + "\ActualWPassR.vds")
            End If


            ' Reading the schema first gives the tables their typed columns, which the CType
            ' conversions to Boolean, Integer and Double below depend on.
            Dim ds As New DataSet
            ds.ReadXmlSchema(path)
            ds.ReadXml(path)


            ' Val only accepts a period as the decimal separator, so commas are replaced first:
            ' "12,5" becomes "12.5" and gives 12.5, while Val("12,5") would give 12. The
            ' constructor receives the dimensions, and the properties are then set again to the
            ' same values.
            LavorazioneShared.MyPassP = New WPassepartout(Val(ds.Tables("Passepartout").Rows(0).Item("width").ToString.Replace(",", ".")), Val(ds.Tables("Passepartout").Rows(0).Item("Height").ToString.Replace(",", ".")))
            LavorazioneShared.MyPassP.Width = Val(ds.Tables("Passepartout").Rows(0).Item("width").ToString.Replace(",", "."))
            LavorazioneShared.MyPassP.Height = Val(ds.Tables("Passepartout").Rows(0).Item("Height").ToString.Replace(",", "."))
            ' Notes, path and UM have no fallback, so a missing column makes Item throw and ends
            ' the whole load at the outer Catch.
            LavorazioneShared.MyPassP.Notes = CType(ds.Tables("Passepartout").Rows(0).Item("Notes"), String)

            LavorazioneShared.MyPassP.Path = CType(ds.Tables("Passepartout").Rows(0).Item("path"), String)
            LavorazioneShared.MyPassP.UM = CType(ds.Tables("Passepartout").Rows(0).Item("UM"), String)
            ' Each optional column is read in its own Try, so older files without it still load,
            ' with False as the default.
            Try
                LavorazioneShared.MyPassP.isBox = CType(ds.Tables("Passepartout").Rows(0).Item("IsBox"), Boolean)
            Catch ex As Exception
                LavorazioneShared.MyPassP.isBox = False
            End Try

            Try
                LavorazioneShared.MyPassP.isFloat = CType(ds.Tables("Passepartout").Rows(0).Item("IsFloat"), Boolean)
            Catch ex As Exception
                LavorazioneShared.MyPassP.isFloat = False
            End Try
            Try
                ' Entries are '#'-terminated and the loop stops at Count - 2, skipping the empty
                ' piece after the last separator: "A#B#" splits into {"A","B",""} and yields two
                ' FloatMat. A value with no '#' yields none. If any entry fails, the list is
                ' cleared so no partial list remains.
                Dim floatmat As String() = ds.Tables("Passepartout").Rows(0).Item("Floats").ToString.Split("#"c)
                For i As Integer = 0 To floatmat.Count - 2
                    Dim mat As New FloatMat(floatmat(i))
                    LavorazioneShared.MyPassP.Floats.Add(mat)
                Next
            Catch ex As Exception
                LavorazioneShared.MyPassP.Floats.Clear()
            End Try
            Try
                LavorazioneShared.MyPassP.FaceDownCut = CType(ds.Tables("Passepartout").Rows(0).Item("FaceDownCut"), Boolean)
            Catch ex As Exception
                LavorazioneShared.MyPassP.FaceDownCut = False
            End Try

            ' For any file other than the four fixed working names, Info is the file path itself.
            ' For those four names, Info comes from the stored column, or is empty when the column
            ' is missing.
            If path.ToLower.EndsWith("apppass.vds") = False And path.ToLower.EndsWith("apppass1.vds") = False And path.ToLower.EndsWith("apppasssvg.vds") = False And path.ToLower.EndsWith("apppassvxml.vds") = False Then
                LavorazioneShared.MyPassP.Info = path
            Else
                Try
                    LavorazioneShared.MyPassP.Info = CType(ds.Tables("Passepartout").Rows(0).Item("Info"), String)
                Catch ex As Exception
                    LavorazioneShared.MyPassP.Info = ""
                End Try
            End If
            RegistraLastLoaded(LavorazioneShared.MyPassP.Info)

            ' A second, separate pass is built from the same row for the right station. Left and
            ' right can then each hold their own origin, canvas and elements.
            Dim tempwpass As New WPassepartout(Val(ds.Tables("Passepartout").Rows(0).Item("width").ToString.Replace(",", ".")), Val(ds.Tables("Passepartout").Rows(0).Item("Height").ToString.Replace(",", ".")))
            tempwpass.Width = Val(ds.Tables("Passepartout").Rows(0).Item("width").ToString.Replace(",", "."))
            tempwpass.Height = Val(ds.Tables("Passepartout").Rows(0).Item("Height").ToString.Replace(",", "."))
            tempwpass.Notes = CType(ds.Tables("Passepartout").Rows(0).Item("Notes"), String)
            tempwpass.Path = CType(ds.Tables("Passepartout").Rows(0).Item("path"), String)
            tempwpass.UM = CType(ds.Tables("Passepartout").Rows(0).Item("UM"), String)
            ' DataColumnCollection falls back to a case-insensitive match, so "isBox" finds the
            ' same column as "IsBox". On failure, tempwpass keeps its constructed value.
            Try
                tempwpass.isBox = CType(ds.Tables("Passepartout").Rows(0).Item("isBox"), Boolean)
            Catch ex As Exception
            End Try
            ' These values are taken from MyPassP rather than reread from the row, so the float
            ' list must already be filled by this point.
            tempwpass.isFloat = LavorazioneShared.MyPassP.isFloat
            For Each mat As FloatMat In LavorazioneShared.MyPassP.Floats
                tempwpass.Floats.Add(mat)
            Next
            tempwpass.FaceDownCut = LavorazioneShared.MyPassP.FaceDownCut

            If path.ToLower.EndsWith("apppass.vds") = False And path.ToLower.EndsWith("apppass1.vds") = False And path.ToLower.EndsWith("apppasssvg.vds") = False And path.ToLower.EndsWith("apppassvxml.vds") = False Then
                tempwpass.Info = path
            Else
                Try
                    tempwpass.Info = CType(ds.Tables("Passepartout").Rows(0).Item("Info"), String)
                Catch ex As Exception
                    tempwpass.Info = ""
                End Try
            End If

            ' The tags "L" and "R" let a later load find and remove this station's previous canvas
            ' and outline from canvasPP.
            Dim CanvasL As New Canvas
            Dim CanvasR As New Canvas

            CanvasL.Tag = "L"
            CanvasR.Tag = "R"


            If LavorazioneShared.MyPassP.Path.Trim <> "" Then
                CanvasL.ToolTip = LavorazioneShared.MyPassP.Path
                CanvasR.ToolTip = LavorazioneShared.MyPassP.Path

            Else
                CanvasL.ToolTip = "Untitled"
                CanvasR.ToolTip = "Untitled"
            End If

            If LavorazioneShared.MyPassP.isFloat = True Then
                CanvasL.ToolTip &= " (Float Mat)"
                CanvasR.ToolTip &= " (Float Mat)"
            End If
            ' Left station: the square-cut list and pass list are emptied, so ListaPassLeft
            ' afterwards holds only the pass loaded here.
            If station.Contains("L") = True Then
                LavorazioneShared.lstTagliSquadraSX.Clear()

                LavorazioneShared.ListaPassLeft.Clear()
                ' Tagged children are collected first and removed in a second loop, because
                ' removing from Children while For Each walks it would throw.
                Dim listUiELement As New List(Of UIElement)
                For Each liel As UIElement In canvasPP.Children
                    If TypeOf liel Is Canvas Then
                        If CType(liel, Canvas).Tag = "L" Then
                            listUiELement.Add(liel)
                        End If
                    End If
                    If TypeOf liel Is Rectangle Then
                        If CType(liel, Rectangle).Tag = "L" Then
                            listUiELement.Add(liel)
                        End If
                    End If
                Next
                For Each liel As UIElement In listUiELement
                    canvasPP.Children.Remove(liel)
                Next

                ' The twelve layer controls returned by LayerGetObject for indexes 1 to 12 are
                ' re-enabled and unchecked, ready for SetLayer at the end.
                For ml As Integer = 1 To 12
                    LayerGetObject("CBOLREV", ml, EnumClass.Stazioni.Sinistra).isenabled = True
                    LayerGetObject("CBOLREV", ml, EnumClass.Stazioni.Sinistra).ischecked = False


                Next

                ' The left list holds MyPassP itself, so elements added to MyPassP later in this
                ' method appear in the left pass.
                LavorazioneShared.ListaPassLeft.Add(LavorazioneShared.MyPassP)

                CanvasL.Background = New SolidColorBrush(Colors.DarkGray)

                If LavorazioneShared.MyPassP.isBox = True Then
                    CanvasL.Background = New SolidColorBrush(Colors.Transparent)
                End If
                LavorazioneShared.MyPassP.MyCanvas = CanvasL
                ' The mat size is converted from its own unit and scaled against the machine
                ' dimensions, both in mm, to canvasPP pixels. Setting Top to canvasPP.Height minus
                ' the height anchors the mat at the bottom-left corner.
                CanvasL.Width = Utility.XVideo(Utility.ConvertUM(LavorazioneShared.MyPassP.UM, LavorazioneShared.MyPassP.Width), canvasPP, Utility.ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width))
                CanvasL.Height = Utility.YVideoTop(Utility.ConvertUM(LavorazioneShared.MyPassP.UM, LavorazioneShared.MyPassP.Height), canvasPP, Utility.ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height))
                canvasPP.Children.Add(CanvasL)
                Canvas.SetLeft(CanvasL, 0)
                Canvas.SetTop(CanvasL, canvasPP.Height - CanvasL.Height)

                ' The outline is one unit larger than the canvas and is not hit-testable, so mouse
                ' input still reaches the canvas beneath it. Box mats use a gray stroke dashed 4
                ' on, 4 off.
                Dim rectangleForCamma As New Rectangle
                rectangleForCamma.Tag = "L"
                rectangleForCamma.IsHitTestVisible = False
                rectangleForCamma.Width = CanvasL.Width + 1
                rectangleForCamma.Height = CanvasL.Height + 1
                rectangleForCamma.Fill = New SolidColorBrush(Colors.Transparent)
                rectangleForCamma.Stroke = New SolidColorBrush(Utility.Hex2RGB("#89000000"))
                rectangleForCamma.StrokeThickness = LavorazioneShared.PEN_SIZE
                If LavorazioneShared.MyPassP.isBox = True Then
                    rectangleForCamma.Stroke = New SolidColorBrush(Colors.Gray)
                    Dim Collec As New Media.DoubleCollection
                    Collec.Add(4)
                    Collec.Add(4)
                    rectangleForCamma.StrokeDashArray = Collec
                End If
                canvasPP.Children.Add(rectangleForCamma)
                Canvas.SetLeft(rectangleForCamma, 0)
                Canvas.SetTop(rectangleForCamma, canvasPP.Height - CanvasL.Height)

            End If

            ' Right station: same clearing and removal as the left, but for "R"-tagged elements
            ' and using tempwpass.
            If station.Contains("R") = True Then
                LavorazioneShared.lstTagliSquadraDX.Clear()
                LavorazioneShared.ListaPassRight.Clear()




                Dim listUiELement As New List(Of UIElement)
                For Each liel As UIElement In canvasPP.Children
                    If TypeOf liel Is Canvas Then
                        If CType(liel, Canvas).Tag = "R" Then
                            listUiELement.Add(liel)
                        End If
                    End If
                    If TypeOf liel Is Rectangle Then
                        If CType(liel, Rectangle).Tag = "R" Then
                            listUiELement.Add(liel)
                        End If
                    End If
                Next
                For Each liel As UIElement In listUiELement
                    canvasPP.Children.Remove(liel)
                Next


                For ml As Integer = 1 To 12

                    LayerGetObject("CBOLREV", ml, EnumClass.Stazioni.Destra).isenabled = True
                    LayerGetObject("CBOLREV", ml, EnumClass.Stazioni.Destra).ischecked = False
                Next

                ' The origin puts the mat's right edge on the right-hand zero point. For example,
                ' if X_ZeroPezzoDX divided by the converted factor gives 1500 and the width is
                ' 500, the origin X is 1000.
                tempwpass.Origin = New Point(LavorazioneShared.Machine.X_ZeroPezzoDX / Utility.ConvertUM(tempwpass.UM, LavorazioneShared.VSettings.ConvertFactor) - tempwpass.Width, 0)
                LavorazioneShared.ListaPassRight.Add(tempwpass)


                CanvasR.Background = New SolidColorBrush(Colors.DarkGray)
                If tempwpass.isBox = True Then
                    CanvasR.Background = New SolidColorBrush(Colors.Transparent)
                End If
                tempwpass.MyCanvas = CanvasR
                CanvasR.Width = Utility.XVideo(Utility.ConvertUM(tempwpass.UM, tempwpass.Width), canvasPP, Utility.ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width))
                CanvasR.Height = Utility.YVideoTop(Utility.ConvertUM(tempwpass.UM, tempwpass.Height), canvasPP, Utility.ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height))
                canvasPP.Children.Add(CanvasR)
                ' Left is the screen X of X_ZeroPezzoDX minus the canvas width, which aligns the
                ' right edges on screen just as the origin does in machine units.
                Canvas.SetLeft(CanvasR, Utility.XVideo(Utility.ConvertUM("mm", LavorazioneShared.Machine.X_ZeroPezzoDX), canvasPP, Utility.ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width)) - CanvasR.Width)
                Canvas.SetTop(CanvasR, canvasPP.Height - CanvasR.Height)

                Dim rectangleForCamma As New Rectangle
                rectangleForCamma.Tag = "R"
                rectangleForCamma.IsHitTestVisible = False
                rectangleForCamma.Width = CanvasR.Width + 1
                rectangleForCamma.Height = CanvasR.Height + 1
                rectangleForCamma.Fill = New SolidColorBrush(Colors.Transparent)
                rectangleForCamma.Stroke = New SolidColorBrush(Utility.Hex2RGB("#89000000"))
                rectangleForCamma.StrokeThickness = LavorazioneShared.PEN_SIZE
                If tempwpass.isBox = True Then
                    rectangleForCamma.Stroke = New SolidColorBrush(Colors.Gray)
                    Dim Collec As New Media.DoubleCollection
                    Collec.Add(4)
                    Collec.Add(4)
                    rectangleForCamma.StrokeDashArray = Collec
                End If
                canvasPP.Children.Add(rectangleForCamma)
                Canvas.SetLeft(rectangleForCamma, Utility.XVideo(Utility.ConvertUM("mm", LavorazioneShared.Machine.X_ZeroPezzoDX), canvasPP, Utility.ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width)) - CanvasR.Width)
                Canvas.SetTop(rectangleForCamma, canvasPP.Height - CanvasR.Height)


            End If
            DoEvents(Dispatcher)


            ' tableIndex counts every table in ds.Tables, not only PassElement tables, so it
            ' always equals the current table's position in the collection.
            Dim tableIndex As Integer = 0

            For Each dt As DataTable In ds.Tables
                ' Contains matches any table whose name includes "PassElement". Only row 0 of each
                ' table is read.
                If dt.TableName.Contains("PassElement") = True Then
                    Dim pass_elem As New PassElement(Nothing)
                    pass_elem.OriginalTopSize = CaricaESalva.ParseXaml(dt.Rows(0).Item("OriginalTopSize"))
                    pass_elem.OriginalBottomSize = CaricaESalva.ParseXaml(dt.Rows(0).Item("OriginalBottomSize"))
                    pass_elem.OriginalPosition = CaricaESalva.ParseXaml(dt.Rows(0).Item("OriginalPosition"))
                    pass_elem.TemplateCode = CType(dt.Rows(0).Item("TemplateCode"), String)
                    pass_elem.Position = CaricaESalva.ParseXaml(dt.Rows(0).Item("Position"))
                    pass_elem.Acceleration = CType(dt.Rows(0).Item("Acceleration"), Double)
                    pass_elem.Speed = CType(dt.Rows(0).Item("Speed"), Double)
                    pass_elem.LiftBlade = CType(dt.Rows(0).Item("LiftBlade"), Boolean)
                    pass_elem.MyType = CType(dt.Rows(0).Item("MyType"), String)
                    pass_elem.TopBoundsreal = CaricaESalva.ParseXaml(dt.Rows(0).Item("TopBoundsReal"))
                    pass_elem.bottomBoundsreal = CaricaESalva.ParseXaml(dt.Rows(0).Item("BottomBoundsReal"))
                    ' The same comma-to-period handling as the mat dimensions.
                    pass_elem.RotationAngle = Val(dt.Rows(0).Item("RotationAngle").ToString.Replace(",", "."))

                    Try
                        pass_elem.CutIndex = CType(dt.Rows(0).Item("CutIndex"), Integer)

                    Catch ex As Exception
                        pass_elem.CutIndex = 0
                    End Try

                    Try
                        ' Groups is a ';'-separated list of integers. An empty column splits into
                        ' {""}, whose conversion throws, and this leaves an empty list, as does
                        ' any non-numeric entry.
                        pass_elem.Groups = Split(CType(dt.Rows(0).Item("Groups"), String), ";").ToList.ConvertAll(Function(i As String) CType(i, Integer))
                    Catch ex As Exception
                        pass_elem.Groups = New List(Of Integer)
                    End Try

                    Try
                        pass_elem.VCutAlignment = CType(dt.Rows(0).Item("VCutAlignment"), Boolean)
                    Catch ex As Exception
                        pass_elem.VCutAlignment = False
                    End Try

                    Try
                        pass_elem.OvalOvercut = CType(dt.Rows(0).Item("OvalOvercut"), Double)
                    Catch ex As Exception
                        ' The default overcut is 50 mm converted to the working unit.
                        pass_elem.OvalOvercut = Utility.ConvertUM("mm", 50)
                    End Try

                    Try
                        pass_elem.Name = CType(dt.Rows(0).Item("Name"), String)
                    Catch ex As Exception
                        pass_elem.Name = ""
                    End Try

                    ' The mirroring flags and the aperture count have no fallback; a missing
                    ' column stops the load.
                    pass_elem.VMirrored = CType(dt.Rows(0).Item("VMirrored"), Boolean)
                    pass_elem.OMirrored = CType(dt.Rows(0).Item("OMirrored"), Boolean)
                    Dim NumeroAperture As Integer = CType(dt.Rows(0).Item("NumeroAperture"), Integer)

                    Dim ListGeo As New List(Of PathGeometry)


                    ' Aperture tables begin two positions after their PassElement table. For an
                    ' element at index 3 with NumeroAperture 2, tables 5 and 6 are read; a count
                    ' of 0 reads none.
                    For g As Integer = tableIndex + 2 To tableIndex + 2 + NumeroAperture - 1
                        Dim MyApertura As New Apertura(Nothing)
                        Dim dtApe As DataTable = ds.Tables(g)
                        MyApertura.GeoDraw = CaricaESalva.ParseXaml(dtApe.Rows(0).Item("GeoDraw"))
                        MyApertura.GeoDrawVideo = CaricaESalva.ParseXaml(dtApe.Rows(0).Item("GeoDrawVideo"))

                        ' Both geometries are converted with TrasformGeo.ToLineSegment before they
                        ' are stored or handed on.
                        MyApertura.GeoDraw.Geometry = TrasformGeo.ToLineSegment(MyApertura.GeoDraw.Geometry)
                        MyApertura.GeoDrawVideo.Geometry = TrasformGeo.ToLineSegment(MyApertura.GeoDrawVideo.Geometry)

                        MyApertura.Layer = CType(dtApe.Rows(0).Item("Layer"), Integer)
                        MyApertura.CutType = CType(dtApe.Rows(0).Item("CutType"), EnumClass.TypeOfCut)
                        ' The stored code is converted first; if no accessory matches it,
                        ' ToolCodeBase supplies the code that is used instead.
                        MyApertura.UtensileCode = VStudioClass.Utility.ConvertiToolCode(CType(dtApe.Rows(0).Item("UtensileCode"), String))
                        If Utility.GetAccessoryByToolCode(MyApertura.UtensileCode) Is Nothing Then
                            MyApertura.UtensileCode = LavorazioneShared.ToolCodeBase(MyApertura.UtensileCode)
                        End If

                        MyApertura.Number = CType(dtApe.Rows(0).Item("Number"), Integer)
                        ' Apertures inherit CutIndex and OvalOvercut from the element, which is
                        ' why those two values are read before this loop.
                        MyApertura.CutIndex = pass_elem.CutIndex
                        MyApertura.OvalOvercut = pass_elem.OvalOvercut
                        Try
                            MyApertura.CuttingGroup = CType(dtApe.Rows(0).Item("CuttingGroup"), String)
                        Catch ex As Exception
                            MyApertura.CuttingGroup = ""
                        End Try
                        pass_elem.Apertures.Add(MyApertura)
                        ' ListGeo keeps the drawing geometries in aperture order for CaricaCase,
                        ' which also receives the DataSet and the element's own table.
                        ListGeo.Add(MyApertura.GeoDraw.Geometry)
                    Next


                    _0_WPFLibrary.CaricaESalva.CaricaCase(pass_elem, ds, ListGeo, dt)

                    ' A distances list whose only entry is 0 is emptied, so it is treated the same
                    ' as no distances.
                    If pass_elem.ObjTemplate.distances.count = 1 Then

                        If pass_elem.ObjTemplate.distances(0) = 0 Then
                            pass_elem.ObjTemplate.distances.clear()
                        End If
                    End If
                    ' Bounds are recomputed before the test below. An element whose bottom bounds
                    ' have zero width and zero height is neither added to any pass nor drawn.
                    pass_elem.UpdatePositionAndBounds()

                    If pass_elem.bottomBoundsreal.Width <> 0 Or pass_elem.bottomBoundsreal.Height <> 0 Then

                        ' Each pass receives its own Clone() result rather than pass_elem itself.
                        LavorazioneShared.MyPassP.PassElements.Add(pass_elem.Clone())


                        tempwpass.PassElements.Add(pass_elem.Clone())
                        Dim ListLayers As New List(Of Int16)
                        Dim listTools As New List(Of EnumClass.TypeOfCut)
                        Dim listCode As New List(Of String)
                        ListLayers.Clear()
                        listTools.Clear()
                        listCode.Clear()

                        ' The loop runs over the template's path geometries but indexes Apertures
                        ' with the same value, so the template must not have more paths than
                        ' apertures were loaded. Otherwise the load ends at the outer Catch.
                        For ix As Integer = 0 To pass_elem.ObjTemplate.pathgeo.count - 1
                            ListLayers.Add(CType(pass_elem.Apertures(ix).Layer, Int16))
                            listTools.Add(pass_elem.Apertures(ix).CutType)
                            listCode.Add(pass_elem.Apertures(ix).UtensileCode)
                        Next
                        ' ReBuildForCut runs on pass_elem after the clones were stored, and this
                        ' same pass_elem is what gets drawn on the canvases.
                        pass_elem.ReBuildForCut(pass_elem.ObjTemplate.clone, ListLayers, listTools, listCode)

                        ' One element is drawn on each requested canvas, sized by that station's
                        ' pass width and height.
                        If station.Contains("L") = True Then
                            pass_elem.Draw(CanvasL, LavorazioneShared.MyPassP.Width, LavorazioneShared.MyPassP.Height, False)
                        End If
                        If station.Contains("R") = True Then
                            pass_elem.Draw(CanvasR, tempwpass.Width, tempwpass.Height, False)
                        End If


                    End If
                    ' DoEvents runs once per PassElement table, whether or not the element was
                    ' kept.
                    DoEvents(Dispatcher)
                End If
                tableIndex += 1
            Next
            DoEvents(Dispatcher)

            ' The last entry of each list is used; after the clearing above, it is the pass loaded
            ' by this call.
            If station.Contains("L") = True Then
                SetLayer(LavorazioneShared.LayerPresentiPass(LavorazioneShared.ListaPassLeft(LavorazioneShared.ListaPassLeft.Count - 1)), EnumClass.Stazioni.Sinistra)
            End If
            If station.Contains("R") = True Then
                SetLayer(LavorazioneShared.LayerPresentiPass(LavorazioneShared.ListaPassRight(LavorazioneShared.ListaPassRight.Count - 1)), EnumClass.Stazioni.Destra)
            End If



            ' The layer and accessory checks run only after every element is loaded and the layers
            ' are set.
            VerificaCongruenzaLayer()


            LavorazioneShared.SetAccessories()
            SegnalaIncongruenzaAccessories()



        Catch ex As Exception
            ' Mid is 1-based while LastIndexOf is 0-based, so adding 2 starts right after the last
            ' backslash. If the last "\" is at index 10, Mid starts at character 12. A trace with
            ' no backslash gives -1 + 2 = 1, which shows the whole trace.
            MsgBox(ex.Message + " " + Mid(ex.StackTrace, ex.StackTrace.LastIndexOf("\") + 2))
        End Try

    End Sub

End Class
