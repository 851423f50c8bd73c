' Manages selection and guidelines on the passepartout canvas CanvasPP. selectAll puts every Image
' on the canvas into the selection through SelectUIElement. In wireframe mode it also syncs the
' isSelected flag of each PassElement and switches each image to wireframe geometry before
' refreshing the interface. AddGuideLines asks the user in a modal dialog which sides to mark and
' at what distance, then adds semi-transparent orange-red Line children offset from either the
' passepartout borders or the bounds of the current selection.
' DrawGuideLinesAfterPassepartoutResize removes the tagged Lines and rebuilds guidelines from the
' strings in ListOfGuideLines, telling sides apart by the letter after "Guideline" in each string.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports System.Windows.Markup
Imports System.Windows.Interop
Imports System.Runtime.InteropServices
Imports System.Security.Permissions
Imports System.Windows.Threading
Imports System.Windows.Ink
Imports pco
Imports System.Windows.Annotations.Storage
Imports System.Windows.Media.Animation
Imports System.Net.Mail
Imports System.Printing
Imports System.Windows.Documents

Partial Public Class MainWindow
    Inherits System.Windows.Window

    '** Names of the guidelines around the Passepartout

    '' <summary>
    '' Select all the UIElements on the canvas of the passepartout and draws the adorners to all the images.
    '' </summary>
    '' <remarks></remarks>
    Private Sub selectAll()

        ' Both branches remove the fan adorners and then select each Image that is not yet
        ' selected. Only wireframe mode also syncs the pass element flags and the wireframe
        ' geometry. Non-Image children, such as guideline Lines, are never added to the selection
        ' by this method.
        If VariabiliGlobali.WireFrame = True Then

            RimuoviFanAdorner()

            '' '' Se ho selezionato Tutto devo togliere tutti gli adorner che sono stati messi nelle selezioni precedenti 

            For Each fe As Object In Me.CanvasPP.Children

                If TypeOf fe Is Image Then
                    ' Images already in selectedElements are skipped, so SelectUIElement is called
                    ' only for images that are newly selected here.
                    If Not VariabiliGlobali.selectedElements.Contains(fe) Then
                        SelectUIElement(fe, False)
                    End If
                End If

            Next
            ' isSelected is assigned for every pass element, not just set to True, so an element
            ' missing from SelectedPassElements ends up False even if it was flagged before.
            For Each pe As PassElement In VariabiliGlobali.MyPassP.PassElements
                If SelectedPassElements.Contains(pe) Then
                    pe.isSelected = True
                Else
                    pe.isSelected = False
                End If
            Next

            ' Runs after the selection loop, so every Image gets wireframe geometry on the drawing
            ' object returned by DrGr, including images that were selected before this call.
            For Each UE As UIElement In CanvasPP.Children
                If TypeOf UE Is Image Then
                    Dim DR As Object = FunzioniGrafiche.DrGr(UE)
                    SetWireFrameGeometry(DR, True)
                End If
            Next

            ' The interface is refreshed once, after all images and pass elements have been
            ' processed, rather than once per image.
            AggiornaInterfaccia()
        Else
            RimuoviFanAdorner()
            ' Same selection pass as the wireframe branch, but pass element flags and image
            ' geometry are left as they are.
            For Each fe As Object In CanvasPP.Children

                If TypeOf fe Is Image Then
                    If Not VariabiliGlobali.selectedElements.Contains(fe) Then
                        SelectUIElement(fe, False)
                    End If
                End If

            Next
            AggiornaInterfaccia()
        End If
    End Sub

    ''' <summary>
    ''' Shows frmGuideLine modally and, only when its Ok flag is set, adds one Line to CanvasPP for
    ''' each checked side (TopG, BottomG, LeftG, RightG). With nothing selected, lines are offset
    ''' from the passepartout borders. With one or more elements selected, they are offset from the
    ''' selection bounds. Each Tag is a side prefix followed by a canvas coordinate, and
    ''' DrawGuideLinesAfterPassepartoutResize relies on that non-null Tag to find the lines again.
    ''' </summary>
    Private Sub AddGuideLines()
        Dim guideLineWindow As New frmGuideLine
        guideLineWindow.ShowDialog()

        Dim Alpha As Double = 0.4 'set the alpha blend to 40%
        ' If the dialog was closed without Ok, nothing is added and the canvas stays as it was.
        If guideLineWindow.Ok Then

            Dim distance As Double = guideLineWindow.Distanza
            ' The selection count picks the reference frame. Counts 1 and above 1 draw lines at
            ' the same positions and differ only in how the Tag value is built.
            Select Case VariabiliGlobali.selectedElements.Count
                Case 0
                    If guideLineWindow.TopG Then 'top checkbox is checked?

                        Dim topGuideline As New Line
                        ' The text of the up-down controls is converted to numbers at run time, so
                        ' non-numeric text throws InvalidCastException. Example: mat height 500,
                        ' top border 50 and distance 10 give a real Y of 500 - 10 - 50 = 440,
                        ' which YVideo turns into the canvas Y used for both the Tag and the line.
                        topGuideline.Tag = "GuidelineT - " & FunzioniGrafiche.YVideo(updMatH.Text - distance - updTopB.Text, CanvasPP, updMatH.Text)
                        topGuideline.X1 = 0
                        topGuideline.X2 = FunzioniGrafiche.XVideo(updMatW.Text, CanvasPP, updMatW.Text)
                        topGuideline.Y1 = FunzioniGrafiche.YVideo(updMatH.Text - distance - updTopB.Text, CanvasPP, updMatH.Text)
                        topGuideline.Y2 = FunzioniGrafiche.YVideo(updMatH.Text - distance - updTopB.Text, CanvasPP, updMatH.Text)

                        topGuideline.Opacity = Alpha

                        topGuideline.StrokeThickness = 2.5
                        topGuideline.Stroke = New SolidColorBrush(Colors.OrangeRed)
                        CanvasPP.Children.Add(topGuideline)
                    End If
                    If guideLineWindow.BottomG Then 'Bottom checkbox is checked?
                        Dim bottomGuideline As New Line
                        ' With a String and a Double operand, the + operator adds numerically
                        ' rather than concatenating. For example, a bottom border of 50 and a
                        ' distance of 10 give a real Y of 60.
                        bottomGuideline.Tag = "GuidelineB - " & FunzioniGrafiche.YVideo(updBottomB.Text + distance, CanvasPP, updMatH.Text)
                        bottomGuideline.X1 = 0
                        bottomGuideline.X2 = FunzioniGrafiche.XVideo(updMatW.Text, CanvasPP, updMatW.Text)
                        bottomGuideline.Y1 = FunzioniGrafiche.YVideo(updBottomB.Text + distance, CanvasPP, updMatH.Text)
                        bottomGuideline.Y2 = FunzioniGrafiche.YVideo(updBottomB.Text + distance, CanvasPP, updMatH.Text)

                        bottomGuideline.Opacity = Alpha

                        bottomGuideline.StrokeThickness = 2.5
                        bottomGuideline.Stroke = New SolidColorBrush(Colors.OrangeRed)
                        CanvasPP.Children.Add(bottomGuideline)
                    End If
                    If guideLineWindow.LeftG Then
                        Dim leftGuideline As New Line
                        ' The left line sits the distance in from the left border. For example, a
                        ' left border of 40 plus a distance of 10 gives a real X of 50 before
                        ' XVideo converts it.
                        leftGuideline.Tag = "GuidelineL - " & FunzioniGrafiche.XVideo(updLeftB.Text + distance, CanvasPP, updMatW.Text)
                        leftGuideline.X1 = FunzioniGrafiche.XVideo(updLeftB.Text + distance, CanvasPP, updMatW.Text)
                        leftGuideline.X2 = FunzioniGrafiche.XVideo(updLeftB.Text + distance, CanvasPP, updMatW.Text)
                        leftGuideline.Y1 = 0
                        ' Vertical guidelines run from canvas Y 0 down to the mat height converted
                        ' with YVideoTop, so they cover the full passepartout height.
                        leftGuideline.Y2 = FunzioniGrafiche.YVideoTop(updMatH.Text, CanvasPP, updMatH.Text)

                        leftGuideline.Opacity = Alpha

                        leftGuideline.StrokeThickness = 2.5
                        leftGuideline.Stroke = New SolidColorBrush(Colors.OrangeRed)
                        CanvasPP.Children.Add(leftGuideline)
                    End If
                    If guideLineWindow.RightG Then
                        Dim rightGuideline As New Line
                        ' The right line is measured from the far edge inward. For example, a mat
                        ' width of 700, a right border of 40 and a distance of 10 give a real X of
                        ' 650.
                        rightGuideline.Tag = "GuidelineR - " & FunzioniGrafiche.XVideo(updMatW.Text - updRightB.Text - distance, CanvasPP, updMatW.Text)
                        rightGuideline.X1 = FunzioniGrafiche.XVideo(updMatW.Text - updRightB.Text - distance, CanvasPP, updMatW.Text)
                        rightGuideline.X2 = FunzioniGrafiche.XVideo(updMatW.Text - updRightB.Text - distance, CanvasPP, updMatW.Text)
                        rightGuideline.Y1 = 0
                        rightGuideline.Y2 = FunzioniGrafiche.YVideoTop(updMatH.Text, CanvasPP, updMatH.Text)

                        rightGuideline.Opacity = Alpha

                        rightGuideline.StrokeThickness = 2.5
                        rightGuideline.Stroke = New SolidColorBrush(Colors.OrangeRed)
                        CanvasPP.Children.Add(rightGuideline)
                    End If

                Case 1

                    If guideLineWindow.TopG Then 'top checkbox is checked?
                        Dim relativePosition As Double
                        ' ReferencedLayer picks the bound: MultiSelectBoundReal when it is "Top",
                        ' and MultiSelectBottomBoundReal for any other value. The bound is scaled
                        ' with YVideo against MyPassP.Height, while the distance goes through
                        ' YVideoTop against the mat height text.
                        If VariabiliGlobali.VSettings.ReferencedLayer = "Top" Then
                            ' Subtracting the converted distance lowers the canvas Y. Because WPF
                            ' canvas Y grows downward, this places the line above the position
                            ' derived from the bound's Bottom value.
                            relativePosition = FunzioniGrafiche.YVideo(MultiSelectBoundReal(False).Bottom, CanvasPP, VariabiliGlobali.MyPassP.Height) - FunzioniGrafiche.YVideoTop(distance, CanvasPP, updMatH.Text)
                        Else
                            relativePosition = FunzioniGrafiche.YVideo(MultiSelectBottomBoundReal(False).Bottom, CanvasPP, VariabiliGlobali.MyPassP.Height) - FunzioniGrafiche.YVideoTop(distance, CanvasPP, updMatH.Text)
                        End If

                        Dim topGuideline As New Line
                        ' For a single selection, the Tag stores exactly the Y at which the line
                        ' is drawn.
                        topGuideline.Tag = "GuidelineT - " & relativePosition
                        topGuideline.X1 = 0
                        topGuideline.X2 = FunzioniGrafiche.XVideo(updMatW.Text, CanvasPP, updMatW.Text)
                        topGuideline.Y1 = relativePosition
                        topGuideline.Y2 = relativePosition

                        topGuideline.Opacity = Alpha

                        topGuideline.StrokeThickness = 2.5
                        topGuideline.Stroke = New SolidColorBrush(Colors.OrangeRed)
                        CanvasPP.Children.Add(topGuideline)
                    End If
                    If guideLineWindow.BottomG Then 'Bottom checkbox is checked?
                        Dim relativePosition As Double
                        If VariabiliGlobali.VSettings.ReferencedLayer = "Top" Then
                            ' The bottom guideline works the other way: it starts from the bound's
                            ' Top value and adds the converted distance, so the line moves down on
                            ' screen.
                            relativePosition = FunzioniGrafiche.YVideo(MultiSelectBoundReal(False).Top, CanvasPP, VariabiliGlobali.MyPassP.Height) + FunzioniGrafiche.YVideoTop(distance, CanvasPP, updMatH.Text)
                        Else
                            relativePosition = FunzioniGrafiche.YVideo(MultiSelectBottomBoundReal(False).Top, CanvasPP, VariabiliGlobali.MyPassP.Height) + FunzioniGrafiche.YVideoTop(distance, CanvasPP, updMatH.Text)
                        End If

                        Dim bottomGuideline As New Line
                        bottomGuideline.Tag = "GuidelineB - " & relativePosition
                        bottomGuideline.X1 = 0
                        bottomGuideline.X2 = FunzioniGrafiche.XVideo(updMatW.Text, CanvasPP, updMatW.Text)
                        bottomGuideline.Y1 = relativePosition
                        bottomGuideline.Y2 = relativePosition

                        bottomGuideline.Opacity = Alpha

                        bottomGuideline.StrokeThickness = 2.5
                        bottomGuideline.Stroke = New SolidColorBrush(Colors.OrangeRed)
                        CanvasPP.Children.Add(bottomGuideline)
                    End If
                    If guideLineWindow.LeftG Then
                        Dim relativePosition As Double
                        If VariabiliGlobali.VSettings.ReferencedLayer = "Top" Then
                            ' Horizontal offsets convert both the bound and the distance with
                            ' XVideo. For example, a Left of 100 real units and a distance of 10
                            ' give XVideo(100) - XVideo(10), placing the line to the left of the
                            ' selection.
                            relativePosition = FunzioniGrafiche.XVideo(MultiSelectBoundReal(False).Left, CanvasPP, VariabiliGlobali.MyPassP.Width) - FunzioniGrafiche.XVideo(distance, CanvasPP, updMatW.Text)
                        Else
                            relativePosition = FunzioniGrafiche.XVideo(MultiSelectBottomBoundReal(False).Left, CanvasPP, VariabiliGlobali.MyPassP.Width) - FunzioniGrafiche.XVideo(distance, CanvasPP, updMatW.Text)
                        End If

                        Dim leftGuideline As New Line
                        leftGuideline.Tag = "GuidelineL - " & relativePosition
                        leftGuideline.X1 = relativePosition
                        leftGuideline.X2 = relativePosition
                        leftGuideline.Y1 = 0
                        leftGuideline.Y2 = FunzioniGrafiche.YVideoTop(Me.updMatH.Text, CanvasPP, updMatH.Text)

                        leftGuideline.Opacity = Alpha

                        leftGuideline.StrokeThickness = 2.5
                        leftGuideline.Stroke = New SolidColorBrush(Colors.OrangeRed)
                        CanvasPP.Children.Add(leftGuideline)
                    End If
                    If guideLineWindow.RightG Then
                        Dim relativePosition As Double
                        If VariabiliGlobali.VSettings.ReferencedLayer = "Top" Then
                            ' Adding the converted distance to the bound's Right places the line
                            ' to the right of the selection.
                            relativePosition = FunzioniGrafiche.XVideo(MultiSelectBoundReal(False).Right, CanvasPP, VariabiliGlobali.MyPassP.Width) + FunzioniGrafiche.XVideo(distance, CanvasPP, updMatW.Text)
                        Else
                            relativePosition = FunzioniGrafiche.XVideo(MultiSelectBottomBoundReal(False).Right, CanvasPP, VariabiliGlobali.MyPassP.Width) + FunzioniGrafiche.XVideo(distance, CanvasPP, updMatW.Text)
                        End If

                        Dim rightGuideline As New Line
                        rightGuideline.Tag = "GuidelineR - " & relativePosition
                        rightGuideline.X1 = relativePosition
                        rightGuideline.X2 = relativePosition
                        rightGuideline.Y1 = 0
                        rightGuideline.Y2 = FunzioniGrafiche.YVideoTop(updMatH.Text, CanvasPP, updMatH.Text)

                        rightGuideline.Opacity = Alpha

                        rightGuideline.StrokeThickness = 2.5
                        rightGuideline.Stroke = New SolidColorBrush(Colors.OrangeRed)
                        CanvasPP.Children.Add(rightGuideline)
                    End If

                ' With several elements selected, the line positions are computed exactly as for
                ' one element, using the same ReferencedLayer choice.
                Case Is > 1 'more than one element is selected

                    If guideLineWindow.TopG Then 'top checkbox is checked?
                        Dim relativePosition As Double
                        If VariabiliGlobali.VSettings.ReferencedLayer = "Top" Then
                            relativePosition = FunzioniGrafiche.YVideo(MultiSelectBoundReal(False).Bottom, CanvasPP, VariabiliGlobali.MyPassP.Height) - FunzioniGrafiche.YVideoTop(distance, CanvasPP, updMatH.Text)
                        Else
                            relativePosition = FunzioniGrafiche.YVideo(MultiSelectBottomBoundReal(False).Bottom, CanvasPP, VariabiliGlobali.MyPassP.Height) - FunzioniGrafiche.YVideoTop(distance, CanvasPP, updMatH.Text)
                        End If

                        Dim topGuideline As New Line
                        ' Arithmetic binds tighter than the & operator, so the subtraction is done
                        ' first and its result is appended to the prefix. The Tag value comes from
                        ' MultiSelectBoundVideo, which is already in canvas units, rather than
                        ' from relativePosition.
                        topGuideline.Tag = "GuidelineT - " & MultiSelectBoundVideo(False).Top - FunzioniGrafiche.YVideoTop(distance, CanvasPP, updMatH.Text)
                        topGuideline.X1 = 0
                        topGuideline.X2 = FunzioniGrafiche.XVideo(updMatW.Text, CanvasPP, updMatW.Text)
                        topGuideline.Y1 = relativePosition
                        topGuideline.Y2 = relativePosition

                        topGuideline.Opacity = Alpha

                        topGuideline.StrokeThickness = 2.5
                        topGuideline.Stroke = New SolidColorBrush(Colors.OrangeRed)
                        CanvasPP.Children.Add(topGuideline)
                    End If
                    If guideLineWindow.BottomG Then 'Bottom checkbox is checked?
                        Dim relativePosition As Double
                        If VariabiliGlobali.VSettings.ReferencedLayer = "Top" Then
                            relativePosition = FunzioniGrafiche.YVideo(MultiSelectBoundReal(False).Top, CanvasPP, VariabiliGlobali.MyPassP.Height) + FunzioniGrafiche.YVideoTop(distance, CanvasPP, updMatH.Text)
                        Else
                            relativePosition = FunzioniGrafiche.YVideo(MultiSelectBottomBoundReal(False).Top, CanvasPP, VariabiliGlobali.MyPassP.Height) + FunzioniGrafiche.YVideoTop(distance, CanvasPP, updMatH.Text)
                        End If

                        Dim bottomGuideline As New Line
                        ' As for the top line, the Tag value is taken from MultiSelectBoundVideo's
                        ' Bottom plus the converted distance, independently of the Y used to draw
                        ' the line.
                        bottomGuideline.Tag = "GuidelineB - " & MultiSelectBoundVideo(False).Bottom + FunzioniGrafiche.YVideoTop(distance, CanvasPP, updMatH.Text)
                        bottomGuideline.X1 = 0
                        bottomGuideline.X2 = FunzioniGrafiche.XVideo(updMatW.Text, CanvasPP, updMatW.Text)
                        bottomGuideline.Y1 = relativePosition
                        bottomGuideline.Y2 = relativePosition

                        bottomGuideline.Opacity = Alpha

                        bottomGuideline.StrokeThickness = 2.5
                        bottomGuideline.Stroke = New SolidColorBrush(Colors.OrangeRed)
                        CanvasPP.Children.Add(bottomGuideline)
                    End If
                    If guideLineWindow.LeftG Then
                        Dim relativePosition As Double
                        If VariabiliGlobali.VSettings.ReferencedLayer = "Top" Then
                            relativePosition = FunzioniGrafiche.XVideo(MultiSelectBoundReal(False).Left, CanvasPP, VariabiliGlobali.MyPassP.Width) - FunzioniGrafiche.XVideo(distance, CanvasPP, updMatW.Text)
                        Else
                            relativePosition = FunzioniGrafiche.XVideo(MultiSelectBottomBoundReal(False).Left, CanvasPP, VariabiliGlobali.MyPassP.Width) - FunzioniGrafiche.XVideo(distance, CanvasPP, updMatW.Text)
                        End If

                        Dim leftGuideline As New Line
                        ' The Tag uses MultiSelectBoundVideo's Left minus the XVideo distance,
                        ' while X1 and X2 come from relativePosition.
                        leftGuideline.Tag = "GuidelineL - " & MultiSelectBoundVideo(False).Left - FunzioniGrafiche.XVideo(distance, CanvasPP, updMatW.Text)
                        leftGuideline.X1 = relativePosition
                        leftGuideline.X2 = relativePosition
                        leftGuideline.Y1 = 0
                        leftGuideline.Y2 = FunzioniGrafiche.YVideoTop(updMatH.Text, CanvasPP, updMatH.Text)

                        leftGuideline.Opacity = Alpha

                        leftGuideline.StrokeThickness = 2.5
                        leftGuideline.Stroke = New SolidColorBrush(Colors.OrangeRed)
                        CanvasPP.Children.Add(leftGuideline)
                    End If
                    If guideLineWindow.RightG Then
                        Dim relativePosition As Double
                        If VariabiliGlobali.VSettings.ReferencedLayer = "Top" Then
                            relativePosition = FunzioniGrafiche.XVideo(MultiSelectBoundReal(False).Right, CanvasPP, VariabiliGlobali.MyPassP.Width) + FunzioniGrafiche.XVideo(distance, CanvasPP, updMatW.Text)
                        Else
                            relativePosition = FunzioniGrafiche.XVideo(MultiSelectBottomBoundReal(False).Right, CanvasPP, VariabiliGlobali.MyPassP.Width) + FunzioniGrafiche.XVideo(distance, CanvasPP, updMatW.Text)
                        End If

                        Dim rightGuideline As New Line
                        ' The Tag uses MultiSelectBoundVideo's Right plus the XVideo distance,
                        ' while X1 and X2 come from relativePosition.
                        rightGuideline.Tag = "GuidelineR - " & MultiSelectBoundVideo(False).Right + FunzioniGrafiche.XVideo(distance, CanvasPP, updMatW.Text)
                        rightGuideline.X1 = relativePosition
                        rightGuideline.X2 = relativePosition
                        rightGuideline.Y1 = 0
                        rightGuideline.Y2 = FunzioniGrafiche.YVideoTop(updMatH.Text, CanvasPP, updMatH.Text)

                        rightGuideline.Opacity = Alpha

                        rightGuideline.StrokeThickness = 2.5
                        rightGuideline.Stroke = New SolidColorBrush(Colors.OrangeRed)
                        CanvasPP.Children.Add(rightGuideline)
                    End If

            End Select
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds guidelines after the passepartout changes size. All tagged Lines are removed first,
    ''' then one Line is recreated for each entry in ListOfGuideLines, with its position recomputed
    ''' from the current canvas and passepartout dimensions. Lines are rebuilt only from
    ''' ListOfGuideLines, not from the removed Lines themselves.
    ''' </summary>
    Private Sub DrawGuideLinesAfterPassepartoutResize()
        ' Lines are collected first and removed afterwards so that the Children collection is not
        ' changed while it is being enumerated. Every Line with any non-null Tag is removed, not
        ' only lines whose Tag starts with "Guideline".
        Dim ItemsToRemove As New List(Of UIElement)
        For Each i As UIElement In CanvasPP.Children
            If TypeOf i Is Line Then
                If (DirectCast(i, Line)).Tag IsNot Nothing Then
                    ItemsToRemove.Add(i)
                End If
            End If
        Next
        For Each i As UIElement In ItemsToRemove
            CanvasPP.Children.Remove(i)
        Next

        ' Each entry is read as a "Guideline" prefix, a side letter, " - " and a number.
        For Each item As String In ListOfGuideLines
            ' Index 9 is the side letter right after "Guideline"; for "GuidelineT - 120",
            ' ElementAt(9) is 'T'. Entries whose tenth character is not T, B, L or R match no case
            ' and are skipped. Entries shorter than ten characters make ElementAt throw
            ' ArgumentOutOfRangeException.
            Select Case item.ElementAt(9)
                Case "T"c, "B"c
                    Dim horizontalGuideline As New Line
                    horizontalGuideline.X1 = 0
                    horizontalGuideline.X2 = FunzioniGrafiche.XVideo(updMatW.Text, CanvasPP, updMatW.Text)

                    ' Contains is case-sensitive, and "Guideline" itself has no capital T. So only
                    ' a "GuidelineT" entry takes this branch, and a "GuidelineB" entry falls to
                    ' the Else.
                    If item.Contains("T") Then
                        ' Replace strips the prefix so that only the stored number reaches YVideo,
                        ' which scales it against MyPassP.Height. The new Tag records the
                        ' converted canvas value; for example, "GuidelineT - 120" becomes
                        ' "GuidelineT - " followed by YVideo of 120.
                        horizontalGuideline.Tag = "GuidelineT - " & FunzioniGrafiche.YVideo(item.Replace("GuidelineT - ", ""), CanvasPP, VariabiliGlobali.MyPassP.Height)
                        horizontalGuideline.Y1 = FunzioniGrafiche.YVideo(item.Replace("GuidelineT - ", ""), CanvasPP, VariabiliGlobali.MyPassP.Height)
                        horizontalGuideline.Y2 = FunzioniGrafiche.YVideo(item.Replace("GuidelineT - ", ""), CanvasPP, VariabiliGlobali.MyPassP.Height)
                    Else
                        horizontalGuideline.Tag = "GuidelineB - " & FunzioniGrafiche.YVideo(item.Replace("GuidelineB - ", ""), CanvasPP, VariabiliGlobali.MyPassP.Height)
                        horizontalGuideline.Y1 = FunzioniGrafiche.YVideo(item.Replace("GuidelineB - ", ""), CanvasPP, VariabiliGlobali.MyPassP.Height)
                        horizontalGuideline.Y2 = FunzioniGrafiche.YVideo(item.Replace("GuidelineB - ", ""), CanvasPP, VariabiliGlobali.MyPassP.Height)
                    End If

                    horizontalGuideline.Opacity = 0.4
                    horizontalGuideline.StrokeThickness = 2.5
                    horizontalGuideline.Stroke = New SolidColorBrush(Colors.OrangeRed)
                    CanvasPP.Children.Add(horizontalGuideline)

                Case "L"c, "R"c
                    Dim verticalGuideline As New Line
                    ' "Guideline" has no capital R, so only "GuidelineR" entries take this branch.
                    ' Entries with L fall to the Else, and both are scaled with XVideo against
                    ' MyPassP.Width.
                    If item.Contains("R") Then
                        verticalGuideline.Tag = "GuidelineR - " & FunzioniGrafiche.XVideo(item.Replace("GuidelineR - ", ""), CanvasPP, VariabiliGlobali.MyPassP.Width)
                        verticalGuideline.X1 = FunzioniGrafiche.XVideo(item.Replace("GuidelineR - ", ""), CanvasPP, VariabiliGlobali.MyPassP.Width)
                        verticalGuideline.X2 = FunzioniGrafiche.XVideo(item.Replace("GuidelineR - ", ""), CanvasPP, VariabiliGlobali.MyPassP.Width)
                    Else
                        verticalGuideline.Tag = "GuidelineL - " & FunzioniGrafiche.XVideo(item.Replace("GuidelineL - ", ""), CanvasPP, VariabiliGlobali.MyPassP.Width)
                        verticalGuideline.X1 = FunzioniGrafiche.XVideo(item.Replace("GuidelineL - ", ""), CanvasPP, VariabiliGlobali.MyPassP.Width)
                        verticalGuideline.X2 = FunzioniGrafiche.XVideo(item.Replace("GuidelineL - ", ""), CanvasPP, VariabiliGlobali.MyPassP.Width)
                    End If

                    ' As in AddGuideLines, rebuilt vertical lines span from Y 0 to the mat height
                    ' converted with YVideoTop.
                    verticalGuideline.Y1 = 0
                    verticalGuideline.Y2 = FunzioniGrafiche.YVideoTop(updMatH.Text, CanvasPP, updMatH.Text)

                    ' Vertical lines are redrawn at 0.4 opacity, like horizontal lines here and all
                    ' lines from AddGuideLines.
                    verticalGuideline.Opacity = 0.4
                    verticalGuideline.StrokeThickness = 2.5
                    verticalGuideline.Stroke = New SolidColorBrush(Colors.OrangeRed)
                    CanvasPP.Children.Add(verticalGuideline)
            End Select
        Next
    End Sub

End Class
