' Rotates the drawings on the pass canvas, keeps each pass element's apertures, bounds and angle
' in step with them, and decides whether a resize must keep proportions. RuotaUiel finds the
' centre of an element's drawing bounds and lets RuotaGeo rotate every geometry beneath it. It
' then moves the element to the new bounds and rebuilds real-coordinate apertures for each pass
' element it contains. RuotaGeo recurses through nested groups and turns the requested absolute
' angle into a rotation step, using the element's current angle or PreviousRotation.
' ScaleProportional only reads keyboard, selection and check box state.
Imports System.Windows.Controls.Primitives
Imports System.IO.Path
Imports System.Windows.Threading
Imports System.Windows.Media.Effects
Imports System.Printing
Imports System.Drawing.Printing
Imports System.Windows.Ink
Imports Create.Trasformation
Imports CreateNX.CreateLibrary
Imports TemplateLibrary.Template
Imports System.Windows.Media.Animation
Imports WPFLibrary.ModuliGrafica
Imports WPFLibrary.Forme
Imports WPFLibrary.StampeGrafica
Imports ObjectLibrary.Object
Imports WPFLibrary.CostantiGlobaliGrafica
Imports System.Windows.Markup
Imports PassLibrary.Pass
Imports System.Windows.Xps
Imports System.IO.Packaging
Imports ModificaTestoLibrary.VariabiliGlobali
Imports TransformationLibrary
Imports System.Windows.Controls
Imports PassLibrary
Imports System.Drawing
Imports System.Windows.Input
Imports System.Windows
Imports System.Windows.Media
Imports PaletteLibrary.Palette
Imports CreateNX.ModCreate
Imports VirtualProofing.Palette
Imports VirtualProofing.VariabiliGlobali
Imports System.Windows.Resources
Imports WPFLibrary
Imports Create.StampeGrafica
Imports EgtLibrary
Imports DxfLibrary.Dxf
Imports System.Runtime.InteropServices
Imports PassLibrary.Pass.PassElement
Imports PassLibrary.Pass.VariabiliGlobali
Imports CreateNX.ModCreate.VariabiliGlobali
Imports CreateNX.pco
Imports SharpVectors

Partial Public Class MainWindow
    Inherits System.Windows.Window

    Private Sub RuotaUiel(ByVal GR As Double, ByVal uiel As UIElement)
        'Ruota un UIElement sia nel lato destro che sinistro
        Dim rectcentro As System.Windows.Point = New System.Windows.Point((FunzioniGrafiche.DrGr(uiel).Bounds.Right + FunzioniGrafiche.DrGr(uiel).Bounds.Left) / 2, (FunzioniGrafiche.DrGr(uiel).Bounds.Bottom + FunzioniGrafiche.DrGr(uiel).Bounds.Top) / 2)

        ' With fan set, nested groups rotate by GR minus the element's stored angle, so GR is the
        ' target angle, not a step.
        RuotaGeo(FunzioniGrafiche.DrGr(uiel), GR, rectcentro, True)
        ' Rotation changes the bounds, so the element is moved to the rotated box's top-left
        ' corner.
        Canvas.SetLeft(uiel, FunzioniGrafiche.DrGr(uiel).Bounds.Left)
        Canvas.SetTop(uiel, FunzioniGrafiche.DrGr(uiel).Bounds.Top)
        For Each pass In MyPassP.PassElements
            If UiElementContainsPassElement(pass, FunzioniGrafiche.DrGr(uiel)) Then
                For ii = 0 To pass.Apertures.Count - 1
                    ' Real-coordinate geometry is rebuilt from the rotated on-screen geometry,
                    ' using the canvas against the pass width and height.
                    pass.Apertures(ii).GeoDraw.Geometry = FunzioniGrafiche.PathGeometryToRealCoord(pass.Apertures(ii).GeoDrawVideo.Geometry, CanvasPP, MyPassP.Width, MyPassP.Height)
                    '25/09/2012   se rotorcalcografico la rotazione è simulata come offset oppure esternamente
                    If pass.TemplateCode.ToUpper = "V000" Then
                        'Ruoto il cilindro rotorcalcografico
                        pass.ObjTemplate.pathgeo(ii) = pass.Apertures(ii).GeoDraw.Geometry
                    End If
                Next
                pass.UpdatePositionAndBounds()
                ' The angle is stored only after the geometry turns, because RuotaGeo reads it as
                ' the current angle on the next call.
                pass.RotationAngle = GR
            End If
        Next
    End Sub

    Public Sub RuotaGeo(ByRef originalIm As DrawingGroup, ByVal GR As Double, ByVal center As System.Windows.Point, Optional ByVal fan As Boolean = False)
        Dim angoattuale As Double
        ' Opacity 0.99 marks a group whose last child locates a pass element; if that lookup
        ' throws, the current angle counts as 0.
        If originalIm.Opacity = 0.99 Then
            Try
                angoattuale = MyPassP.PassElements(FunzioniGrafiche.IndividuaPassElementInPassP(originalIm.Children(originalIm.Children.Count - 1))).RotationAngle
            Catch ex As Exception
                angoattuale = 0
            End Try
        Else
            angoattuale = 0
        End If
        For Each drawingimg In originalIm.Children
            If TypeOf drawingimg Is DrawingGroup Then
                ' Example: an element at 30 with GR 45 makes its child groups turn by 15 degrees.
                If SelectedPassElements.Count = 1 Or fan Then
                    RuotaGeo(drawingimg, GR - angoattuale, center, fan)
                Else
                    RuotaGeo(drawingimg, GR, center, fan)
                End If

            Else
                Dim geoGR As Double = GR
                ' With several elements selected, leaves turn by the difference from
                ' PreviousRotation instead of by GR.
                If SelectedPassElements.Count > 1 Then
                    geoGR = GR - PreviousRotation
                End If
                Dim myRot As New RotateTransform(geoGR, center.X, center.Y)
                ' Each leaf geometry is replaced by a copy rotated about the shared centre, so all
                ' parts turn about one pivot.
                CType(drawingimg, GeometryDrawing).Geometry = _0_WPFLibrary.TrasformGeo.RotateGeometry(CType(drawingimg, GeometryDrawing).Geometry, myRot)
            End If
        Next
    End Sub


    Function ScaleProportional() As Boolean
        ' restituisce vero se il rispetto delle proporzioni obbligatorio

        If (System.Windows.Input.Keyboard.IsKeyDown(Key.LeftShift) Or System.Windows.Input.Keyboard.IsKeyDown(Key.RightShift)) Then
            Return True
        End If
        ' Any rotated selected element forces proportional scaling, since non-uniform scaling
        ' would skew its rotated shape.
        For Each de In SelectedPassElements
            If de.RotationAngle <> 0 Then
                Return True
            End If
        Next
        If SelectedPassElements.Count = 1 Then
            ' Templates S999 and S998 ignore the single-element check box; an unset check box
            ' counts as false.
            Dim singleProportional As Boolean? = If(SelectedPassElements(0).TemplateCode = "S999", False, cbxSingleProportional.IsChecked)
            singleProportional = If(SelectedPassElements(0).TemplateCode = "S998", False, singleProportional)
            If singleProportional Then
                Return True
            End If
        Else
            If SelectedPassElements.Count > 1 Then
                If cbxGroupProportional.IsChecked Then
                    Return True
                End If
            End If
        End If
        ' An empty selection without Shift held ends here.
        Return False
    End Function

End Class
