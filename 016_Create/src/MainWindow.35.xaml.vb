Imports System
Imports System.Math
Imports System.Drawing
Imports System.Xml.Serialization
Imports System.Drawing.Printing
Imports Woint = System.Windows.Point
Imports sysfd = System.Windows.Forms
Imports System.Collections.Generic
Imports System.Windows
Imports System.Windows.Forms
Imports System.Windows.Media
Imports System.Windows.Automation
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media.Animation
Imports System.Windows.Ink
Imports System.Windows.Markup
Imports VB = Microsoft.VisualBasic
Imports _0_WPFLibrary
Imports VStudioClass
Imports VStudioClass.EnumClass
Imports System.Printing

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Builds a preview of the favourite template named by TemplateCode on cnv. S, C, X and M codes
    ''' build a shape object, wrap it in a PassElement with two default strips and draw it at the
    ''' canvas's current rendered size. P codes place a fixed bitmap instead. A code with no
    ''' matching Case draws nothing and leaves the canvas as it was, though the flag below is still
    ''' raised and lowered.
    ''' </summary>
    Private Sub DrawOnPreferitesCanvas(ByVal cnv As Canvas, ByVal TemplateCode As String)
        ' The flag is raised for the whole Select and lowered again at the end, so drawing code
        ' that reads it sees True only while a preview is being built here.
        VariabiliGlobali.IgnoraTrasparenza = True
        ' The test is an exact string match. Under VB's default Option Compare Binary it is
        ' case-sensitive, so "s001" or "S001 " with a trailing space reaches no branch and draws
        ' nothing. A Nothing TemplateCode compares equal to an empty string, which no Case lists,
        ' so it also draws nothing. No Try/Finally surrounds the Select. An exception thrown by a
        ' constructor, by Draw or by an image load leaves the method before the flag is lowered at
        ' the end.
        Select Case TemplateCode
            ' S001 to S011 each build one shape object from the canvas size and hand it straight
            ' to PassElement. Unlike the C branches, there is no inner part object between the
            ' shape and the canvas.
            Case "S001"
                ' Pins the canvas's declared size to the size layout gave it, so later layout
                ' passes keep the canvas the same size as the drawing placed on it. The method
                ' must run after the canvas has been laid out: before that ActualWidth is 0, and
                ' the shape below would be given a width of -20.
                cnv.Width = cnv.ActualWidth
                ' Assigning Width and Height does not change ActualWidth or ActualHeight at once,
                ' because WPF updates those on the next layout pass. Every later read of
                ' ActualWidth in this branch therefore returns the size from the last pass, which
                ' is the same value just stored. On a second call for the same canvas the canvas
                ' is already pinned, so ActualWidth equals the stored Width and the preview is
                ' built at the same size again.
                cnv.Height = cnv.ActualHeight
                ' A new list is made on every call, so nothing placed in it during one preview is
                ' still there for the next call.
                Dim StripL As New List(Of Double)
                ' Sizes are the canvas size less a fixed amount: an 80 by 90 canvas passes 60 and
                ' 70. StripL stays empty for this template.
                Dim S001 As New S001(cnv.ActualWidth - 20, cnv.ActualHeight - 20, 2, StripL, 10, 10)


                ' StripT, StripTp and ToolCode are always built with two entries each in this
                ' method. The S, C and X branches use strip numbers 1 and 2.
                Dim StripT As New List(Of Short)
                ' StripT, StripTp and ToolCode are each filled with exactly two entries, in the
                ' same order, so the three lists reach PassElement with equal lengths and matching
                ' positions. The literals 1 and 2 are Integer constants that fit in a Short, and
                ' VB converts them implicitly.
                StripT.Add(1)
                StripT.Add(2)


                ' Both entries use the Contour cut type in every branch that builds a shape.
                Dim StripTp As New List(Of TypeOfCut)
                ' Contour is the only TypeOfCut value used anywhere in this method.
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                ' Both entries take the result of the same default lookup, which is called once
                ' per entry.
                Dim ToolCode As New List(Of String)
                ' The lookup takes no arguments and nothing here caches its result, so every
                ' preview call asks for it again, twice per branch.
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                ' The shape is handed to PassElement together with the strip numbers, cut types
                ' and tool codes. Draw then receives the canvas's rendered size, which after the
                ' two assignments above equals its Width and Height.
                Dim P001 As New PassElement(S001, StripT, StripTp, ToolCode)
                ' Draw receives the canvas together with the width and height pinned above. Every
                ' Draw call in this method passes the same two trailing flags, False and True, so
                ' branches differ only in the shape object they hand over.
                P001.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                ' The tooltip shows the raw template code and is set only after drawing. P
                ' branches never set it.
                cnv.ToolTip = TemplateCode

            ' S002 matches S001 line for line. The only difference is the class that is
            ' constructed.
            Case "S002"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                ' Same sizing as S001: 60 and 70 for an 80 by 90 canvas.
                Dim S002 As New S002(cnv.ActualWidth - 20, cnv.ActualHeight - 20, 2, StripL, 10, 10)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(2)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P002 As New PassElement(S002, StripT, StripTp, ToolCode)
                P002.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                ' ToolTip is assigned rather than added to, so a canvas reused for another shape
                ' code shows only the newest code. If Draw throws, this line is never reached and
                ' the tooltip from any earlier call stays.
                cnv.ToolTip = TemplateCode

            ' S003 also follows the S001 pattern. A 100 by 120 canvas gives its constructor 80 and
            ' 100, followed by 2, the empty StripL, 10 and 10.
            Case "S003"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                Dim S003 As New S003(cnv.ActualWidth - 20, cnv.ActualHeight - 20, 2, StripL, 10, 10)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(2)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P003 As New PassElement(S003, StripT, StripTp, ToolCode)
                P003.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            ' S004 is the first S code that departs from taking 20 off each side. It takes more
            ' off the height and ties its last value to the canvas height instead of a constant.
            Case "S004"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                ' The height is reduced by 30, and the last argument follows the canvas height: a
                ' 90-tall canvas passes 60 and 45.
                Dim S004 As New S004(cnv.ActualWidth - 20, cnv.ActualHeight - 30, 2, StripL, 10, cnv.ActualHeight / 2)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(2)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P004 As New PassElement(S004, StripT, StripTp, ToolCode)
                ' Draw still gets the full canvas size, not the reduced one: for an 80 by 90
                ' canvas the shape is built at 60 by 60 while Draw receives 80 and 90.
                P004.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            ' S005 keeps S004's reduced height but passes a constant as its last value. Resizing
            ' the canvas therefore changes the shape's size but not that value: a 90-tall canvas
            ' and a 150-tall canvas both pass 50.
            Case "S005"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                ' The height is reduced by 30 here. The last argument is a fixed 50 that does not
                ' follow the canvas.
                Dim S005 As New S005(cnv.ActualWidth - 20, cnv.ActualHeight - 30, 2, StripL, 10, 50)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(2)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P005 As New PassElement(S005, StripT, StripTp, ToolCode)
                P005.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            ' On a 90-tall canvas S006's fixed value matches what S004 computes, 45. A 120-tall
            ' canvas gives S004 60, while S006 still passes 45.
            Case "S006"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                ' Same as S005 except that the last value is a fixed 45. A 90-tall canvas still
                ' gives 60 for the height.
                Dim S006 As New S006(cnv.ActualWidth - 20, cnv.ActualHeight - 30, 2, StripL, 10, 45)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(2)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P006 As New PassElement(S006, StripT, StripTp, ToolCode)
                P006.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            ' S007 is the only S code whose last argument combines the canvas height with a
            ' constant. A canvas shorter than 20 makes it negative: a 16-tall canvas gives 16 / 2
            ' - 10 = -2.
            Case "S007"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                ' The last argument is half the canvas height less 10: a 90-tall canvas gives 45 -
                ' 10 = 35, alongside a height of 60.
                Dim S007 As New S007(cnv.ActualWidth - 20, cnv.ActualHeight - 30, 2, StripL, 10, cnv.ActualHeight / 2 - 10)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(2)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P007 As New PassElement(S007, StripT, StripTp, ToolCode)
                P007.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            ' S008, S009 and S011 pass exactly the S001, S002 and S003 arguments, so they differ
            ' only in the class that is constructed.
            Case "S008"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                Dim S008 As New S008(cnv.ActualWidth - 20, cnv.ActualHeight - 20, 2, StripL, 10, 10)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(2)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P008 As New PassElement(S008, StripT, StripTp, ToolCode)
                P008.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            ' For a 100 by 120 canvas S009 receives 80 and 100, and Draw then receives 100 and
            ' 120.
            Case "S009"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                Dim S009 As New S009(cnv.ActualWidth - 20, cnv.ActualHeight - 20, 2, StripL, 10, 10)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(2)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P009 As New PassElement(S009, StripT, StripTp, ToolCode)
                P009.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            ' Taking 34 off the height is the largest height reduction among the S codes. The last
            ' value is the constant 17 rather than one derived from the height.
            Case "S010"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                ' The height is reduced by 34, and the last argument is 17, half of that
                ' reduction. A 90-tall canvas passes 56 and 17.
                Dim S010 As New S010(cnv.ActualWidth - 20, cnv.ActualHeight - 34, 2, StripL, 10, 17)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(2)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P010 As New PassElement(S010, StripT, StripTp, ToolCode)
                P010.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            ' S011 is the last S code and uses the S001 arguments. A canvas exactly 20 wide gives
            ' it a width of 0, and a narrower one gives a negative width.
            Case "S011"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                Dim S011 As New S011(cnv.ActualWidth - 20, cnv.ActualHeight - 20, 2, StripL, 10, 10)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(2)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P011 As New PassElement(S011, StripT, StripTp, ToolCode)
                P011.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            ' The C branches first build four C999 parts, then pass them into one C000, and that
            ' C000 is the shape PassElement receives. Each C999 gets the template's own code
            ' string as its first argument, the same string the Case just matched.
            Case "C001"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                ' One StripL instance is passed to all four C999 objects and to C000, so all five
                ' receive the same list object.
                Dim StripL As New List(Of Double)
                ' The four C999 objects have identical arguments but are separate instances. Each
                ' one is passed in its own position to C000.
                Dim Str211 As New C999("C001", 2, StripL, 2, 4)
                ' The four parts hold the same values, but each New creates a separate object, so
                ' a change made on one instance does not reach the other three. All four still
                ' refer to the single StripL list.
                Dim Str212 As New C999("C001", 2, StripL, 2, 4)
                Dim Str221 As New C999("C001", 2, StripL, 2, 4)
                Dim Str222 As New C999("C001", 2, StripL, 2, 4)
                ' The C branches build the shape as C000, with the four C999 objects as its last
                ' four arguments. An 80 by 90 canvas passes 60 and 70 here.
                Dim C001 As New C000(cnv.ActualWidth - 20, cnv.ActualHeight - 20, 2, StripL, 10, 10, Str211, Str212, Str221, Str222)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(2)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                ' The name P011 also appears in the S011 branch. Each Case has its own scope, so
                ' names such as StripL, Str211 or P011 can be reused across branches without
                ' clashing.
                Dim P011 As New PassElement(C001, StripT, StripTp, ToolCode)
                ' Draw receives the full 80 by 90 canvas size while C000 was built at 60 by 70.
                P011.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            ' In C002 the C000 call keeps C001's arguments unchanged; only the values given to the
            ' parts change.
            Case "C002"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                ' C002 and C004 use 6 and 0 for the last two C999 values, where C001 uses 2 and 4.
                Dim Str211 As New C999("C002", 2, StripL, 6, 0)
                Dim Str212 As New C999("C002", 2, StripL, 6, 0)
                Dim Str221 As New C999("C002", 2, StripL, 6, 0)
                Dim Str222 As New C999("C002", 2, StripL, 6, 0)
                Dim C002 As New C000(cnv.ActualWidth - 20, cnv.ActualHeight - 20, 2, StripL, 10, 10, Str211, Str212, Str221, Str222)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(2)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P012 As New PassElement(C002, StripT, StripTp, ToolCode)
                P012.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            Case "C003"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                ' The part values 4 and 5 appear again in C021, which adds a third value, 3, after
                ' them.
                Dim Str211 As New C999("C003", 2, StripL, 4, 5)
                Dim Str212 As New C999("C003", 2, StripL, 4, 5)
                Dim Str221 As New C999("C003", 2, StripL, 4, 5)
                Dim Str222 As New C999("C003", 2, StripL, 4, 5)
                ' The width is reduced by 15 but the height by 20, and the next two values are 7
                ' and 10 instead of 10 and 10. An 80 by 90 canvas gives 65 and 70.
                Dim C003 As New C000(cnv.ActualWidth - 15, cnv.ActualHeight - 20, 2, StripL, 7, 10, Str211, Str212, Str221, Str222)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(2)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P013 As New PassElement(C003, StripT, StripTp, ToolCode)
                P013.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            ' C004 is built exactly as C002, with the same part values and the same C000 sizing.
            ' Only the code string handed to each C999 differs.
            Case "C004"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                Dim Str211 As New C999("C004", 2, StripL, 6, 0)
                Dim Str212 As New C999("C004", 2, StripL, 6, 0)
                Dim Str221 As New C999("C004", 2, StripL, 6, 0)
                Dim Str222 As New C999("C004", 2, StripL, 6, 0)
                Dim C004 As New C000(cnv.ActualWidth - 20, cnv.ActualHeight - 20, 2, StripL, 10, 10, Str211, Str212, Str221, Str222)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(2)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P014 As New PassElement(C004, StripT, StripTp, ToolCode)
                P014.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            Case "C005"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                ' Each part gets 8 and 6 here. C014 and C015 keep the 8 but use 4 as the second
                ' value.
                Dim Str211 As New C999("C005", 2, StripL, 8, 6)
                Dim Str212 As New C999("C005", 2, StripL, 8, 6)
                Dim Str221 As New C999("C005", 2, StripL, 8, 6)
                Dim Str222 As New C999("C005", 2, StripL, 8, 6)
                ' Both sizes are reduced by 25, followed by 6 and 6. An 80 by 90 canvas gives 55
                ' and 65.
                Dim C005 As New C000(cnv.ActualWidth - 25, cnv.ActualHeight - 25, 2, StripL, 6, 6, Str211, Str212, Str221, Str222)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(2)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P015 As New PassElement(C005, StripT, StripTp, ToolCode)
                P015.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            Case "C006"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                ' C006 and C007 pass identical part values and identical C000 values, so the only
                ' difference between them is the code string given to each C999.
                Dim Str211 As New C999("C006", 2, StripL, 7, 0)
                Dim Str212 As New C999("C006", 2, StripL, 7, 0)
                Dim Str221 As New C999("C006", 2, StripL, 7, 0)
                Dim Str222 As New C999("C006", 2, StripL, 7, 0)
                ' Both sizes are reduced by 15, followed by 7 and 7, the sizing most later C
                ' branches repeat. An 80 by 90 canvas gives 65 and 75.
                Dim C006 As New C000(cnv.ActualWidth - 15, cnv.ActualHeight - 15, 2, StripL, 7, 7, Str211, Str212, Str221, Str222)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(2)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P016 As New PassElement(C006, StripT, StripTp, ToolCode)
                P016.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            ' For a 100 by 120 canvas, C007's C000 receives 85 and 105, followed by 2, StripL, 7
            ' and 7.
            Case "C007"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                Dim Str211 As New C999("C007", 2, StripL, 7, 0)
                Dim Str212 As New C999("C007", 2, StripL, 7, 0)
                Dim Str221 As New C999("C007", 2, StripL, 7, 0)
                Dim Str222 As New C999("C007", 2, StripL, 7, 0)
                Dim C007 As New C000(cnv.ActualWidth - 15, cnv.ActualHeight - 15, 2, StripL, 7, 7, Str211, Str212, Str221, Str222)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(2)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P017 As New PassElement(C007, StripT, StripTp, ToolCode)
                P017.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            Case "C008"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                ' 6 and 4 are used here with the 15-based sizing. C022 reuses these part values
                ' with the 20-based sizing, which gives C000 60 by 70 instead of 65 by 75 on an 80
                ' by 90 canvas.
                Dim Str211 As New C999("C008", 2, StripL, 6, 4)
                Dim Str212 As New C999("C008", 2, StripL, 6, 4)
                Dim Str221 As New C999("C008", 2, StripL, 6, 4)
                Dim Str222 As New C999("C008", 2, StripL, 6, 4)
                Dim C008 As New C000(cnv.ActualWidth - 15, cnv.ActualHeight - 15, 2, StripL, 7, 7, Str211, Str212, Str221, Str222)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(2)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P018 As New PassElement(C008, StripT, StripTp, ToolCode)
                P018.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            Case "C009"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                ' Both part values are 4 here. C010 and C013 both use 5 and 5.
                Dim Str211 As New C999("C009", 2, StripL, 4, 4)
                Dim Str212 As New C999("C009", 2, StripL, 4, 4)
                Dim Str221 As New C999("C009", 2, StripL, 4, 4)
                Dim Str222 As New C999("C009", 2, StripL, 4, 4)
                Dim C009 As New C000(cnv.ActualWidth - 15, cnv.ActualHeight - 15, 2, StripL, 7, 7, Str211, Str212, Str221, Str222)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(2)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P019 As New PassElement(C009, StripT, StripTp, ToolCode)
                P019.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            Case "C010"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                Dim Str211 As New C999("C010", 2, StripL, 5, 5)
                Dim Str212 As New C999("C010", 2, StripL, 5, 5)
                Dim Str221 As New C999("C010", 2, StripL, 5, 5)
                Dim Str222 As New C999("C010", 2, StripL, 5, 5)
                ' An 80 by 90 canvas gives C000 65 and 75 here. The 7 and 7 after StripL are the
                ' same as in C006 to C009.
                Dim C010 As New C000(cnv.ActualWidth - 15, cnv.ActualHeight - 15, 2, StripL, 7, 7, Str211, Str212, Str221, Str222)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(2)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P020 As New PassElement(C010, StripT, StripTp, ToolCode)
                P020.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            Case "C011"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                ' C999 receives a sixth value here. C012 below passes a seventh.
                Dim Str211 As New C999("C011", 2, StripL, 10, 3, 5)
                Dim Str212 As New C999("C011", 2, StripL, 10, 3, 5)
                Dim Str221 As New C999("C011", 2, StripL, 10, 3, 5)
                Dim Str222 As New C999("C011", 2, StripL, 10, 3, 5)
                ' The C000 sizing is unchanged from C006 even though each part now takes three
                ' values after StripL. An 80 by 90 canvas still gives 65 and 75.
                Dim C011 As New C000(cnv.ActualWidth - 15, cnv.ActualHeight - 15, 2, StripL, 7, 7, Str211, Str212, Str221, Str222)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(2)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P021 As New PassElement(C011, StripT, StripTp, ToolCode)
                P021.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            ' C012's second value after StripL is 0, the same position where C002, C004, C006 and
            ' C007 pass 0.
            Case "C012"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                ' This is the longest C999 argument list in the method, with seven values.
                Dim Str211 As New C999("C012", 2, StripL, 10, 0, 4, 6)
                Dim Str212 As New C999("C012", 2, StripL, 10, 0, 4, 6)
                Dim Str221 As New C999("C012", 2, StripL, 10, 0, 4, 6)
                Dim Str222 As New C999("C012", 2, StripL, 10, 0, 4, 6)
                Dim C012 As New C000(cnv.ActualWidth - 15, cnv.ActualHeight - 15, 2, StripL, 7, 7, Str211, Str212, Str221, Str222)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(2)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P022 As New PassElement(C012, StripT, StripTp, ToolCode)
                P022.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            Case "C013"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                ' The part values match C010, so the only difference between C010 and C013 is how
                ' much C000 takes off each side.
                Dim Str211 As New C999("C013", 2, StripL, 5, 5)
                Dim Str212 As New C999("C013", 2, StripL, 5, 5)
                Dim Str221 As New C999("C013", 2, StripL, 5, 5)
                Dim Str222 As New C999("C013", 2, StripL, 5, 5)
                ' Both sizes are reduced by 25 while the next values stay 7 and 7. An 80 by 90
                ' canvas gives 55 and 65.
                Dim C013 As New C000(cnv.ActualWidth - 25, cnv.ActualHeight - 25, 2, StripL, 7, 7, Str211, Str212, Str221, Str222)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(2)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P023 As New PassElement(C013, StripT, StripTp, ToolCode)
                P023.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            Case "C014"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                Dim Str211 As New C999("C014", 2, StripL, 8, 4)
                Dim Str212 As New C999("C014", 2, StripL, 8, 4)
                Dim Str221 As New C999("C014", 2, StripL, 8, 4)
                Dim Str222 As New C999("C014", 2, StripL, 8, 4)
                ' C014 and C015 build identical parts with 8 and 4. C014 takes 25 from each side
                ' and C015 takes 15, so an 80 by 90 canvas gives 55 by 65 here and 65 by 75 in
                ' C015.
                Dim C014 As New C000(cnv.ActualWidth - 25, cnv.ActualHeight - 25, 2, StripL, 7, 7, Str211, Str212, Str221, Str222)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(2)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P024 As New PassElement(C014, StripT, StripTp, ToolCode)
                P024.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            Case "C015"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                Dim Str211 As New C999("C015", 2, StripL, 8, 4)
                Dim Str212 As New C999("C015", 2, StripL, 8, 4)
                Dim Str221 As New C999("C015", 2, StripL, 8, 4)
                Dim Str222 As New C999("C015", 2, StripL, 8, 4)
                Dim C015 As New C000(cnv.ActualWidth - 15, cnv.ActualHeight - 15, 2, StripL, 7, 7, Str211, Str212, Str221, Str222)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(2)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P025 As New PassElement(C015, StripT, StripTp, ToolCode)
                P025.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            Case "C016"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                ' The 9 is the largest second value among the C999 calls that take two values
                ' after StripL.
                Dim Str211 As New C999("C016", 2, StripL, 6, 9)
                Dim Str212 As New C999("C016", 2, StripL, 6, 9)
                Dim Str221 As New C999("C016", 2, StripL, 6, 9)
                Dim Str222 As New C999("C016", 2, StripL, 6, 9)
                Dim C016 As New C000(cnv.ActualWidth - 15, cnv.ActualHeight - 15, 2, StripL, 7, 7, Str211, Str212, Str221, Str222)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(2)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P026 As New PassElement(C016, StripT, StripTp, ToolCode)
                P026.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            Case "C017"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                ' C017 and C018 use the same three part values, 10, 4 and 8. C017 takes 25 off
                ' each side of C000 and C018 takes 15.
                Dim Str211 As New C999("C017", 2, StripL, 10, 4, 8)
                Dim Str212 As New C999("C017", 2, StripL, 10, 4, 8)
                Dim Str221 As New C999("C017", 2, StripL, 10, 4, 8)
                Dim Str222 As New C999("C017", 2, StripL, 10, 4, 8)
                Dim C017 As New C000(cnv.ActualWidth - 25, cnv.ActualHeight - 25, 2, StripL, 7, 7, Str211, Str212, Str221, Str222)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(2)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P027 As New PassElement(C017, StripT, StripTp, ToolCode)
                P027.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            Case "C018"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                Dim Str211 As New C999("C018", 2, StripL, 10, 4, 8)
                Dim Str212 As New C999("C018", 2, StripL, 10, 4, 8)
                Dim Str221 As New C999("C018", 2, StripL, 10, 4, 8)
                Dim Str222 As New C999("C018", 2, StripL, 10, 4, 8)
                ' For a 100 by 120 canvas C018's C000 gets 85 and 105.
                Dim C018 As New C000(cnv.ActualWidth - 15, cnv.ActualHeight - 15, 2, StripL, 7, 7, Str211, Str212, Str221, Str222)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(2)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P028 As New PassElement(C018, StripT, StripTp, ToolCode)
                P028.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            Case "C019"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                ' The part values here are 2, 3 and 5. C011 also ends with 3 and 5 but starts with
                ' 10.
                Dim Str211 As New C999("C019", 2, StripL, 2, 3, 5)
                Dim Str212 As New C999("C019", 2, StripL, 2, 3, 5)
                Dim Str221 As New C999("C019", 2, StripL, 2, 3, 5)
                Dim Str222 As New C999("C019", 2, StripL, 2, 3, 5)
                ' This returns to the S001 sizing of 20 off each side followed by 10 and 10: 60
                ' and 70 for an 80 by 90 canvas.
                Dim C019 As New C000(cnv.ActualWidth - 20, cnv.ActualHeight - 20, 2, StripL, 10, 10, Str211, Str212, Str221, Str222)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(2)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P029 As New PassElement(C019, StripT, StripTp, ToolCode)
                P029.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            Case "C020"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                ' The part values are 6 and 3. The C000 call below takes the same arguments as
                ' C001's.
                Dim Str211 As New C999("C020", 2, StripL, 6, 3)
                Dim Str212 As New C999("C020", 2, StripL, 6, 3)
                Dim Str221 As New C999("C020", 2, StripL, 6, 3)
                Dim Str222 As New C999("C020", 2, StripL, 6, 3)
                Dim C020 As New C000(cnv.ActualWidth - 20, cnv.ActualHeight - 20, 2, StripL, 10, 10, Str211, Str212, Str221, Str222)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(2)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P030 As New PassElement(C020, StripT, StripTp, ToolCode)
                P030.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            ' Among the C codes whose parts take three values, C021 is the only one that uses
            ' C003's uneven sizing of 15 off the width and 20 off the height.
            Case "C021"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                Dim Str211 As New C999("C021", 2, StripL, 4, 5, 3)
                Dim Str212 As New C999("C021", 2, StripL, 4, 5, 3)
                Dim Str221 As New C999("C021", 2, StripL, 4, 5, 3)
                Dim Str222 As New C999("C021", 2, StripL, 4, 5, 3)
                ' Same sizing as C003: 65 and 70 for an 80 by 90 canvas.
                Dim C021 As New C000(cnv.ActualWidth - 15, cnv.ActualHeight - 20, 2, StripL, 7, 10, Str211, Str212, Str221, Str222)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(2)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P029 As New PassElement(C021, StripT, StripTp, ToolCode)
                P029.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            Case "C022"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                Dim Str211 As New C999("C022", 2, StripL, 6, 4)
                Dim Str212 As New C999("C022", 2, StripL, 6, 4)
                Dim Str221 As New C999("C022", 2, StripL, 6, 4)
                Dim Str222 As New C999("C022", 2, StripL, 6, 4)
                ' An 80 by 90 canvas gives C000 60 and 70 here as well. The tooltip below is again
                ' the bare code string.
                Dim C022 As New C000(cnv.ActualWidth - 20, cnv.ActualHeight - 20, 2, StripL, 10, 10, Str211, Str212, Str221, Str222)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(2)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P030 As New PassElement(C022, StripT, StripTp, ToolCode)
                P030.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            Case "C023"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                ' C023 passes 1 where the other C branches pass 2, in the C999 objects and in C000
                ' alike. Within every C branch, the C999 objects and C000 get the same value in
                ' that position.
                Dim Str211 As New C999("C023", 1, StripL, 8, 5)
                Dim Str212 As New C999("C023", 1, StripL, 8, 5)
                Dim Str221 As New C999("C023", 1, StripL, 8, 5)
                Dim Str222 As New C999("C023", 1, StripL, 8, 5)
                ' C023 is the only C code that pairs the 1 with the 20-based sizing. C024 pairs it
                ' with the 15-based sizing.
                Dim C023 As New C000(cnv.ActualWidth - 20, cnv.ActualHeight - 20, 1, StripL, 10, 10, Str211, Str212, Str221, Str222)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(2)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P030 As New PassElement(C023, StripT, StripTp, ToolCode)
                P030.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            Case "C024"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                ' C024 also passes 1, both here and in C000, and adds a sixth C999 value.
                Dim Str211 As New C999("C024", 1, StripL, 6, 4, 3)
                Dim Str212 As New C999("C024", 1, StripL, 6, 4, 3)
                Dim Str221 As New C999("C024", 1, StripL, 6, 4, 3)
                Dim Str222 As New C999("C024", 1, StripL, 6, 4, 3)
                Dim C024 As New C000(cnv.ActualWidth - 15, cnv.ActualHeight - 15, 1, StripL, 7, 7, Str211, Str212, Str221, Str222)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(2)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P031 As New PassElement(C024, StripT, StripTp, ToolCode)
                P031.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            Case "C025"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                ' 12 is the largest first part value in any C999 call in this method.
                Dim Str211 As New C999("C025", 2, StripL, 12, 4)
                Dim Str212 As New C999("C025", 2, StripL, 12, 4)
                Dim Str221 As New C999("C025", 2, StripL, 12, 4)
                Dim Str222 As New C999("C025", 2, StripL, 12, 4)
                ' Both sizes are reduced by 21, followed by 6 and 6. An 80 by 90 canvas gives 59
                ' and 69.
                Dim C025 As New C000(cnv.ActualWidth - 21, cnv.ActualHeight - 21, 2, StripL, 6, 6, Str211, Str212, Str221, Str222)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(2)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P030 As New PassElement(C025, StripT, StripTp, ToolCode)
                P030.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            ' Each X branch builds one shape object whose class carries the same name as the code.
            ' The length of its argument list varies from one code to the next, and no C000 wraps
            ' it.
            Case "X001"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight

                Dim StripL As New List(Of Double)
                ' The shape object, here named Str211, goes straight to PassElement below with no
                ' C000 around it.
                Dim Str211 As New X001(cnv.ActualWidth - 20, cnv.ActualHeight - 20, 2, StripL, 5, 5, 8, 10, 10)


                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(2)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)


                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P031 As New PassElement(Str211, StripT, StripTp, ToolCode)
                P031.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            Case "X002"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                ' X002 uses the same arguments as X001, so an 80 by 90 canvas gives 60 and 70,
                ' followed by 2, StripL, 5, 5, 8, 10 and 10.
                Dim Str211 As New X002(cnv.ActualWidth - 20, cnv.ActualHeight - 20, 2, StripL, 5, 5, 8, 10, 10)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(2)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P032 As New PassElement(Str211, StripT, StripTp, ToolCode)
                P032.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            Case "X003"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                ' X003 takes one more value than X001 and X002, with the same 20 taken off each
                ' size.
                Dim X003 As New X003(cnv.ActualWidth - 20, cnv.ActualHeight - 20, 2, StripL, 5, 5, 8, 8, 10, 10)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(2)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P033 As New PassElement(X003, StripT, StripTp, ToolCode)
                P033.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            Case "X004"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                ' X004, X005 and X009 share the value list 10, 10, 10. X009 alone reduces the
                ' height by 25.
                Dim X004 As New X004(cnv.ActualWidth - 20, cnv.ActualHeight - 20, 2, StripL, 10, 10, 10)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(2)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P034 As New PassElement(X004, StripT, StripTp, ToolCode)
                P034.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            Case "X005"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                ' For a 100 by 120 canvas X005 gets 80 and 100, then 2, StripL and three 10s.
                Dim X005 As New X005(cnv.ActualWidth - 20, cnv.ActualHeight - 20, 2, StripL, 10, 10, 10)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(2)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P035 As New PassElement(X005, StripT, StripTp, ToolCode)
                P035.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            ' X006, X007, X008 and X023 share one argument list, and X024 extends it with two more
            ' values. All five take 25 off the height.
            Case "X006"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                ' The seventh argument is the width less 40, halved: an 80-wide canvas gives (80 -
                ' 40) / 2 = 20. The height is reduced by 25, giving 65 for a 90-tall canvas.
                Dim X006 As New X006(cnv.ActualWidth - 20, cnv.ActualHeight - 25, 2, StripL, 20, 5, (cnv.ActualWidth - 40) / 2, 10, 10)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(2)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P036 As New PassElement(X006, StripT, StripTp, ToolCode)
                P036.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            ' X007 repeats X006's arguments. VB's / operator always returns a Double, so the
            ' half-width is not rounded: an 81-wide canvas passes (81 - 40) / 2 = 20.5, not 20.
            Case "X007"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                ' Same arguments as X006.
                Dim X007 As New X007(cnv.ActualWidth - 20, cnv.ActualHeight - 25, 2, StripL, 20, 5, (cnv.ActualWidth - 40) / 2, 10, 10)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(2)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P037 As New PassElement(X007, StripT, StripTp, ToolCode)
                P037.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            ' A canvas narrower than 40 makes X008's half-width negative. A 30-wide canvas gives
            ' (30 - 40) / 2 = -5.
            Case "X008"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                ' Same arguments as X006.
                Dim X008 As New X008(cnv.ActualWidth - 20, cnv.ActualHeight - 25, 2, StripL, 20, 5, (cnv.ActualWidth - 40) / 2, 10, 10)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(2)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P038 As New PassElement(X008, StripT, StripTp, ToolCode)
                P038.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            Case "X009"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                ' X009 takes 25 off the height but keeps the 10, 10, 10 used by X004 and X005, so
                ' an 80 by 90 canvas gives 60 and 65.
                Dim X009 As New X009(cnv.ActualWidth - 20, cnv.ActualHeight - 25, 2, StripL, 10, 10, 10)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(2)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P039 As New PassElement(X009, StripT, StripTp, ToolCode)
                P039.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            Case "X010"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                ' The width is reduced by only 10 and the height by 25. An 80 by 90 canvas gives
                ' 70 and 65.
                Dim X010 As New X010(cnv.ActualWidth - 10, cnv.ActualHeight - 25, 2, StripL, 10, 2, 15, 4, 10)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(2)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P040 As New PassElement(X010, StripT, StripTp, ToolCode)
                P040.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            Case "X011"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                ' The sizes follow the 20-and-20 pattern, giving 60 and 70 for an 80 by 90 canvas,
                ' then 4, 6, 6, 10 and 10.
                Dim X011 As New X011(cnv.ActualWidth - 20, cnv.ActualHeight - 20, 2, StripL, 4, 6, 6, 10, 10)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(2)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P041 As New PassElement(X011, StripT, StripTp, ToolCode)
                P041.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            Case "X012"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                ' The sizes are reduced by 10 and 12. An 80 by 90 canvas gives 70 and 78.
                Dim X012 As New X012(cnv.ActualWidth - 10, cnv.ActualHeight - 12, 2, StripL, 8, 5, 6)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(2)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P042 As New PassElement(X012, StripT, StripTp, ToolCode)
                P042.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            Case "X013"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                ' Both sizes are reduced by 10. The fixed 50, 32 and 48 that follow do not scale
                ' with the canvas.
                Dim X013 As New X013(cnv.ActualWidth - 10, cnv.ActualHeight - 10, 2, StripL, 5, 50, 32, 48)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(2)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P043 As New PassElement(X013, StripT, StripTp, ToolCode)
                P043.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            Case "X014"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                ' (W - 20 - 20) / 2 equals (W - 40) / 2, the same half-width used by X006. An
                ' 80-wide canvas gives 20.
                Dim X014 As New X014(cnv.ActualWidth - 20, cnv.ActualHeight - 20, 2, StripL, 20, (cnv.ActualWidth - 20 - 20) / 2, 9, 10)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(2)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P044 As New PassElement(X014, StripT, StripTp, ToolCode)
                P044.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            Case "X015"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                ' X015 passes a 0 among its values. The sizes are reduced by 10 and 12, as in
                ' X012.
                Dim X015 As New X015(cnv.ActualWidth - 10, cnv.ActualHeight - 12, 2, StripL, 10, 0, 5, 6)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(2)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P045 As New PassElement(X015, StripT, StripTp, ToolCode)
                P045.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            Case "X016"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                ' X016 to X021 are the only X branches that put a value in StripL before the shape
                ' is built: 3 for X016 to X018 and 5 for X019 to X021.
                StripL.Add(3)
                ' X016, X017 and X018 pass the same arguments, and StripL holds the single value 3
                ' when each of these constructors runs.
                Dim X016 As New X016(cnv.ActualWidth - 20, cnv.ActualHeight - 20, 2, StripL, 14, 3, 10, 12)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(2)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P046 As New PassElement(X016, StripT, StripTp, ToolCode)
                P046.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            Case "X017"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                ' A fresh list holding 3 is made for this call, so X017 never sees the list built
                ' in the X016 branch.
                StripL.Add(3)
                Dim X017 As New X017(cnv.ActualWidth - 20, cnv.ActualHeight - 20, 2, StripL, 14, 3, 10, 12)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(2)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P047 As New PassElement(X017, StripT, StripTp, ToolCode)
                P047.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            Case "X018"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                StripL.Add(3)
                ' An 80 by 90 canvas gives 60 and 70, followed by 2, the one-entry StripL, 14, 3,
                ' 10 and 12.
                Dim X018 As New X018(cnv.ActualWidth - 20, cnv.ActualHeight - 20, 2, StripL, 14, 3, 10, 12)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(2)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P048 As New PassElement(X018, StripT, StripTp, ToolCode)
                P048.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            Case "X019"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                StripL.Add(5)
                ' Apart from the 5 in StripL, the only change from X016 to X018 is the 2 in place
                ' of 3.
                Dim X019 As New X019(cnv.ActualWidth - 20, cnv.ActualHeight - 20, 2, StripL, 14, 2, 10, 12)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(2)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P049 As New PassElement(X019, StripT, StripTp, ToolCode)
                P049.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            Case "X020"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                StripL.Add(5)
                ' Same as X019: StripL holds the single value 5 and the value after 14 is 2.
                Dim X020 As New X020(cnv.ActualWidth - 20, cnv.ActualHeight - 20, 2, StripL, 14, 2, 10, 12)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(2)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P050 As New PassElement(X020, StripT, StripTp, ToolCode)
                P050.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            Case "X021"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                StripL.Add(5)
                ' X019 to X021 share this argument list. A 100 by 120 canvas gives 80 and 100.
                Dim X021 As New X021(cnv.ActualWidth - 20, cnv.ActualHeight - 20, 2, StripL, 14, 2, 10, 12)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(2)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P051 As New PassElement(X021, StripT, StripTp, ToolCode)
                P051.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            Case "X022"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                ' The last two arguments are half the full canvas size, not half of the reduced
                ' size. An 80 by 90 canvas gives 40 and 45, next to 60 and 70.
                Dim X022 As New X022(cnv.ActualWidth - 20, cnv.ActualHeight - 20, 2, StripL, 5, 6, cnv.ActualWidth / 2, cnv.ActualHeight / 2)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(2)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P052 As New PassElement(X022, StripT, StripTp, ToolCode)
                P052.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            Case "X023"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                ' Same arguments as X006.
                Dim X023 As New X023(cnv.ActualWidth - 20, cnv.ActualHeight - 25, 2, StripL, 20, 5, (cnv.ActualWidth - 40) / 2, 10, 10)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(2)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P053 As New PassElement(X023, StripT, StripTp, ToolCode)
                P053.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            Case "X024"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                ' Same sizing as X006, with two extra values, 2 and 1, after the half-width.
                Dim X024 As New X024(cnv.ActualWidth - 20, cnv.ActualHeight - 25, 2, StripL, 20, 5, (cnv.ActualWidth - 40) / 2, 2, 1, 10, 10)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(2)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P054 As New PassElement(X024, StripT, StripTp, ToolCode)
                P054.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            Case "X025"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                ' cnv.ActualWidth - 30 is passed twice, first as the width and again as the fifth
                ' value, so an 80-wide canvas gives 50 for both. The third argument is 1, where
                ' most branches use 2.
                Dim X025 As New X025(cnv.ActualWidth - 30, cnv.ActualHeight - 25, 1, StripL, cnv.ActualWidth - 30, 0, 40, 12, 10, 15, 10, 0, 0, 15, 15)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(2)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                ' P054 is also the name used in the X024 branch. Each Case has its own scope.
                Dim P054 As New PassElement(X025, StripT, StripTp, ToolCode)
                ' Draw still gets the full 80 by 90 canvas size, while the shape was built at 50
                ' by 65.
                P054.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            Case "X026"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                ' X026 also passes 1 in third position.
                Dim X026 As New X026(cnv.ActualWidth - 20, cnv.ActualHeight - 20, 1, StripL, 4, 4, 10, 10)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(2)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P055 As New PassElement(X026, StripT, StripTp, ToolCode)
                P055.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            Case "X027"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                ' Both of the first two arguments come from ActualWidth, so an 80 by 90 canvas
                ' passes 70 and 70 and the canvas height does not affect them.
                Dim X027 As New X027(cnv.ActualWidth - 10, cnv.ActualWidth - 10, 2, StripL, 8, 32, 48)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(2)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P056 As New PassElement(X027, StripT, StripTp, ToolCode)
                ' Draw receives 80 by 90 even though the shape was sized 70 by 70 from the width
                ' alone.
                P056.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            Case "M001"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                ' The height is reduced by 35. An 80 by 90 canvas gives 60 and 55.
                Dim M001 As New M001(cnv.ActualWidth - 20, cnv.ActualHeight - 35, 2, StripL, 30, 10, 5, 10, 25)

                ' Most M branches use strip number 1 for both entries. Only M010, M011 and M021
                ' use 1 and 2, like the S, C and X branches.
                Dim StripT As New List(Of Short)
                ' With both entries set to 1, StripT holds a duplicate value. A List keeps both
                ' entries, so its length stays two, the same as StripTp and ToolCode.
                StripT.Add(1)
                StripT.Add(1)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P057 As New PassElement(M001, StripT, StripTp, ToolCode)
                P057.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            Case "M002"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                ' M001 to M003 take the same arguments. M004 and M005 insert one and two extra
                ' values before the final 10 and 25.
                Dim M002 As New M002(cnv.ActualWidth - 20, cnv.ActualHeight - 35, 2, StripL, 30, 10, 5, 10, 25)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(1)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P058 As New PassElement(M002, StripT, StripTp, ToolCode)
                P058.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            Case "M003"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                ' An 80 by 90 canvas gives 60 and 55, the same sizes as M001 and M002.
                Dim M003 As New M003(cnv.ActualWidth - 20, cnv.ActualHeight - 35, 2, StripL, 30, 10, 5, 10, 25)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(1)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P059 As New PassElement(M003, StripT, StripTp, ToolCode)
                P059.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            Case "M004"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                ' The extra 3 sits after the 5, just before the closing 10 and 25.
                Dim M004 As New M004(cnv.ActualWidth - 20, cnv.ActualHeight - 35, 2, StripL, 30, 10, 5, 3, 10, 25)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(1)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P060 As New PassElement(M004, StripT, StripTp, ToolCode)
                P060.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            Case "M005"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                ' M005 adds a 1 after M004's 3, which makes this the longest of the M001 to M005
                ' argument lists.
                Dim M005 As New M005(cnv.ActualWidth - 20, cnv.ActualHeight - 35, 2, StripL, 30, 10, 5, 3, 1, 10, 25)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(1)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P061 As New PassElement(M005, StripT, StripTp, ToolCode)
                P061.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            Case "M006"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                ' Both sizes are reduced by 30. An 80 by 90 canvas gives 50 and 60.
                Dim M006 As New M006(cnv.ActualWidth - 30, cnv.ActualHeight - 30, 2, StripL, 15, 5, 3, 3, 3, 3, 11, 15, 15)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(1)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P062 As New PassElement(M006, StripT, StripTp, ToolCode)
                P062.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            Case "M007"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                ' Same arguments as M006.
                Dim M007 As New M007(cnv.ActualWidth - 30, cnv.ActualHeight - 30, 2, StripL, 15, 5, 3, 3, 3, 3, 11, 15, 15)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(1)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P063 As New PassElement(M007, StripT, StripTp, ToolCode)
                P063.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            Case "M008"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                ' Both sizes are reduced by 15. An 80 by 90 canvas gives 65 and 75.
                Dim M008 As New M008(cnv.ActualWidth - 15, cnv.ActualHeight - 15, 2, StripL, 18, 5, 6, 26)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(1)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P064 As New PassElement(M008, StripT, StripTp, ToolCode)
                P064.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            Case "M009"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                ' Same sizing as M008, with smaller fixed values: 12 instead of 18 and 20 instead
                ' of 26.
                Dim M009 As New M009(cnv.ActualWidth - 15, cnv.ActualHeight - 15, 2, StripL, 12, 5, 6, 20)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(1)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P065 As New PassElement(M009, StripT, StripTp, ToolCode)
                P065.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            Case "M010"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                ' M010 and M011 put 3 in StripL and switch StripT to strip numbers 1 and 2.
                StripL.Add(3)
                ' The width is reduced by 42 and the height by 45. An 80 by 90 canvas gives 38 and
                ' 45.
                Dim M010 As New M010(cnv.ActualWidth - 42, cnv.ActualHeight - 45, 2, StripL, 10, 6, 5, 7, 5, 5, 6, 20, 25)

                ' Among the M codes, the StripT choice follows StripL. M010, M011 and M021 are the
                ' only M codes that add a value to StripL, and the only ones that use 1 and 2.
                ' Every M code that leaves StripL empty uses 1 and 1.
                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(2)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P066 As New PassElement(M010, StripT, StripTp, ToolCode)
                P066.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            Case "M011"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                StripL.Add(3)
                ' M011 repeats M010's arguments exactly. A canvas narrower than 42 makes the width
                ' negative: a 40-wide canvas gives -2.
                Dim M011 As New M011(cnv.ActualWidth - 42, cnv.ActualHeight - 45, 2, StripL, 10, 6, 5, 7, 5, 5, 6, 20, 25)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(2)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P067 As New PassElement(M011, StripT, StripTp, ToolCode)
                P067.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            Case "M012"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                ' Same sizing as M006, with a shorter value list.
                Dim M012 As New M012(cnv.ActualWidth - 30, cnv.ActualHeight - 30, 2, StripL, 15, 6, 3, 3, 11, 15, 15)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(1)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P068 As New PassElement(M012, StripT, StripTp, ToolCode)
                P068.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            Case "M013"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                ' This passes 1 in third position. The width is reduced by 15 and the height by
                ' 20, giving 65 and 70 for an 80 by 90 canvas.
                Dim M013 As New M013(cnv.ActualWidth - 15, cnv.ActualHeight - 20, 1, StripL, 20, 20, 6, 2, 5, 10)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(1)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P069 As New PassElement(M013, StripT, StripTp, ToolCode)
                P069.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            Case "M014"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                ' Same as M013 except that the ninth argument is 31 instead of 5.
                Dim M014 As New M014(cnv.ActualWidth - 15, cnv.ActualHeight - 20, 1, StripL, 20, 20, 6, 2, 31, 10)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(1)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P070 As New PassElement(M014, StripT, StripTp, ToolCode)
                P070.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            Case "M015"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                ' M015 to M017 take the same arguments. They include a 0 among their values.
                Dim M015 As New M015(cnv.ActualWidth - 20, cnv.ActualHeight - 20, 2, StripL, 10, 5, 1, 2, 0, 2, 10, 10)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(1)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P071 As New PassElement(M015, StripT, StripTp, ToolCode)
                P071.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            Case "M016"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                ' Identical to M015: an 80 by 90 canvas gives 60 and 70.
                Dim M016 As New M016(cnv.ActualWidth - 20, cnv.ActualHeight - 20, 2, StripL, 10, 5, 1, 2, 0, 2, 10, 10)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(1)
                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P072 As New PassElement(M016, StripT, StripTp, ToolCode)
                P072.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            Case "M017"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                ' For a 100 by 120 canvas M017 gets 80 and 100, then the same eight values as M015
                ' and M016.
                Dim M017 As New M017(cnv.ActualWidth - 20, cnv.ActualHeight - 20, 2, StripL, 10, 5, 1, 2, 0, 2, 10, 10)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(1)
                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P073 As New PassElement(M017, StripT, StripTp, ToolCode)
                P073.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            Case "M018"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                ' The longest M argument list, with both sizes reduced by 30: 50 and 60 for an 80
                ' by 90 canvas.
                Dim M018 As New M018(cnv.ActualWidth - 30, cnv.ActualHeight - 30, 2, StripL, 15, 10, 3, 3, 10, 25, 10, 25, 15, 15)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(1)
                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P074 As New PassElement(M018, StripT, StripTp, ToolCode)
                P074.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            Case "M019"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                ' Both sizes are reduced by 26. An 80 by 90 canvas gives 54 and 64.
                Dim M019 As New M019(cnv.ActualWidth - 26, cnv.ActualHeight - 26, 2, StripL, 3, 3, 10, 5, 10, 15, 13, 13)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(1)
                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P075 As New PassElement(M019, StripT, StripTp, ToolCode)
                P075.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            Case "M020"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                ' The fifth argument is half of the width argument: an 80-wide canvas gives 60 and
                ' 30.
                Dim M020 As New M020(cnv.ActualWidth - 20, cnv.ActualHeight - 20, 2, StripL, (cnv.ActualWidth - 20) / 2, 8, 4, 10, 10)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(1)
                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P076 As New PassElement(M020, StripT, StripTp, ToolCode)
                P076.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            Case "M021"
                cnv.Width = cnv.ActualWidth
                cnv.Height = cnv.ActualHeight
                Dim StripL As New List(Of Double)
                ' M021 combines a StripL entry of 3, a 1 in third position and strip numbers 1 and
                ' 2 below.
                StripL.Add(3)
                ' Both sides drop by 30, giving 50 and 60 for an 80 by 90 canvas. M021 is the only
                ' M code whose list contains both a 0 and the 1 in third position.
                Dim M021 As New M021(cnv.ActualWidth - 30, cnv.ActualHeight - 30, 1, StripL, 20, 4, 4, 4, 4, 12, 8, 0, 20, 15, 16)

                Dim StripT As New List(Of Short)
                StripT.Add(1)
                StripT.Add(2)

                Dim StripTp As New List(Of TypeOfCut)
                StripTp.Add(TypeOfCut.Contour)
                StripTp.Add(TypeOfCut.Contour)

                Dim ToolCode As New List(Of String)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)
                ToolCode.Add(FunzioniGeneriche.GetDefautlToolCode)

                Dim P077 As New PassElement(M021, StripT, StripTp, ToolCode)
                P077.Draw(cnv, cnv.ActualWidth, cnv.ActualHeight, False, True)
                cnv.ToolTip = TemplateCode

            ' P branches show a bitmap rather than building a shape. They do not pin the canvas
            ' size, set a tooltip or read ActualWidth, so their result does not depend on whether
            ' layout has run.
            Case "P001"
                'cove
                Dim tmpimage As New System.Windows.Controls.Image
                ' A fixed Width and Height make the image box independent of the bitmap's pixel
                ' size. With the default Stretch of Uniform, the picture is scaled to fit inside
                ' that box without distortion.
                tmpimage.Width = 57
                tmpimage.Height = 75
                ' The relative URI is resolved against the application, so the file must sit under
                ' /Images at that exact name.
                tmpimage.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/Images/cove.png", UriKind.Relative))
                ' Nothing in this method clears cnv.Children, in any branch, so each call adds one
                ' more element on top of whatever the canvas already holds.
                cnv.Children.Add(tmpimage)
                ' The 57 by 75 layout at (5, 10) and the 56 by 45 layout at (5, 25) share a
                ' vertical centre: (10 + 85) / 2 = (25 + 70) / 2 = 47.5.
                Canvas.SetLeft(tmpimage, 5)
                ' Left and Top are attached properties stored on the image itself, so setting them
                ' after Children.Add is enough. The canvas applies them when it next arranges its
                ' children.
                Canvas.SetTop(tmpimage, 10)

            ' A 56 by 45 image placed at (5, 25) covers 5 to 61 across and 25 to 70 down.
            Case "P002"
                'strips
                Dim tmpimage As New System.Windows.Controls.Image
                tmpimage.Width = 56
                tmpimage.Height = 45
                tmpimage.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/Images/strips.png", UriKind.Relative))
                ' P branches never assign ToolTip. A canvas that first showed S001 and is then
                ' given P002 keeps the tooltip S001 from the earlier call.
                cnv.Children.Add(tmpimage)
                Canvas.SetLeft(tmpimage, 5)
                ' Shorter images start lower, at 25 instead of 10, to keep that 47.5 centre.
                Canvas.SetTop(tmpimage, 25)

            ' P003 uses the same box and position as P001: 57 by 75 from (5, 10), ending at 62
            ' across and 85 down.
            Case "P003"
                'corners
                Dim tmpimage As New System.Windows.Controls.Image
                tmpimage.Width = 57
                tmpimage.Height = 75
                tmpimage.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/Images/corners.png", UriKind.Relative))
                cnv.Children.Add(tmpimage)
                Canvas.SetLeft(tmpimage, 5)
                Canvas.SetTop(tmpimage, 10)

            ' P002, P004, P005, P009 and P011 all use the 56 by 45 box at (5, 25). Every other P
            ' code except P006 uses 57 by 75 at (5, 10).
            Case "P004"
                'maxi
                Dim tmpimage As New System.Windows.Controls.Image
                tmpimage.Width = 56
                tmpimage.Height = 45
                tmpimage.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/Images/maxi.png", UriKind.Relative))
                cnv.Children.Add(tmpimage)
                Canvas.SetLeft(tmpimage, 5)
                Canvas.SetTop(tmpimage, 25)

            Case "P005"
                'lineao/O
                Dim tmpimage As New System.Windows.Controls.Image
                tmpimage.Width = 56
                tmpimage.Height = 45
                tmpimage.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/Images/lineaoO.png", UriKind.Relative))
                cnv.Children.Add(tmpimage)
                Canvas.SetLeft(tmpimage, 5)
                Canvas.SetTop(tmpimage, 25)

            Case "P006"
                Dim tmpimage As New System.Windows.Controls.Image
                ' A 4-wide strip placed at left 30 spans 30 to 34, near the middle of the 5 to 62
                ' span the other images cover. Its 69 height from top 10 ends at 79.
                tmpimage.Width = 4
                tmpimage.Height = 69
                tmpimage.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/Images/lineav.png", UriKind.Relative))
                cnv.Children.Add(tmpimage)
                Canvas.SetLeft(tmpimage, 30)
                ' Starting at 10, the strip's top lines up with the taller images, and its bottom
                ' at 79 stops 6 short of their bottom at 85.
                Canvas.SetTop(tmpimage, 10)

            Case "P007"
                'DiplomaFrame
                Dim tmpimage As New System.Windows.Controls.Image
                tmpimage.Width = 57
                tmpimage.Height = 75
                ' This image and the next two come from /immagini, not /Images, so both folders
                ' must be present for every P code to show.
                tmpimage.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/immagini/DiplomaFrame1.png", UriKind.Relative))
                cnv.Children.Add(tmpimage)
                Canvas.SetLeft(tmpimage, 5)
                Canvas.SetTop(tmpimage, 10)

            ' P008 also reads from the /immagini folder, like P007 and P009.
            Case "P008"
                'TemplateCornice
                Dim tmpimage As New System.Windows.Controls.Image
                tmpimage.Width = 57
                tmpimage.Height = 75
                tmpimage.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/immagini/TemplateCornice.png", UriKind.Relative))
                cnv.Children.Add(tmpimage)
                Canvas.SetLeft(tmpimage, 5)
                Canvas.SetTop(tmpimage, 10)

            Case "P009"
                'Cornice2
                Dim tmpimage As New System.Windows.Controls.Image
                tmpimage.Width = 56
                tmpimage.Height = 45
                tmpimage.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/immagini/Cornice2.png", UriKind.Relative))
                cnv.Children.Add(tmpimage)
                Canvas.SetLeft(tmpimage, 5)
                Canvas.SetTop(tmpimage, 25)

            Case "P010"
                'Corner Prot Trasp 4
                Dim tmpimage As New System.Windows.Controls.Image
                tmpimage.Width = 57
                tmpimage.Height = 75
                tmpimage.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/Images/CornerProtTrasp4.png", UriKind.Relative))
                cnv.Children.Add(tmpimage)
                Canvas.SetLeft(tmpimage, 5)
                Canvas.SetTop(tmpimage, 10)

            ' P011 is also a variable name in the S011 and C001 branches, but here it is only a
            ' string compared with TemplateCode, so the two never interact.
            Case "P011"
                'pettine2
                Dim tmpimage As New System.Windows.Controls.Image
                tmpimage.Width = 56
                tmpimage.Height = 45
                tmpimage.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/Images/pettine2.png", UriKind.Relative))
                cnv.Children.Add(tmpimage)
                Canvas.SetLeft(tmpimage, 5)
                Canvas.SetTop(tmpimage, 25)

            Case "P012"
                'L
                Dim tmpimage As New System.Windows.Controls.Image
                tmpimage.Width = 57
                tmpimage.Height = 75
                tmpimage.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/Images/lvg.png", UriKind.Relative))
                cnv.Children.Add(tmpimage)
                Canvas.SetLeft(tmpimage, 5)
                Canvas.SetTop(tmpimage, 10)

            Case "P013"
                'Window
                Dim tmpimage As New System.Windows.Controls.Image
                tmpimage.Width = 57
                tmpimage.Height = 75
                tmpimage.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/Images/WindowsO.png", UriKind.Relative))
                cnv.Children.Add(tmpimage)
                Canvas.SetLeft(tmpimage, 5)
                Canvas.SetTop(tmpimage, 10)

            Case "P014"
                'corner90
                Dim tmpimage As New System.Windows.Controls.Image
                tmpimage.Width = 57
                tmpimage.Height = 75
                ' P014 and P015 share the same box and position, so switching between them changes
                ' only the picture, not where it sits.
                tmpimage.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/Images/corner90-t.png", UriKind.Relative))
                cnv.Children.Add(tmpimage)
                Canvas.SetLeft(tmpimage, 5)
                Canvas.SetTop(tmpimage, 10)

            Case "P015"
                'corner45
                Dim tmpimage As New System.Windows.Controls.Image
                tmpimage.Width = 57
                tmpimage.Height = 75
                tmpimage.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/Images/corner45-t.png", UriKind.Relative))
                cnv.Children.Add(tmpimage)
                Canvas.SetLeft(tmpimage, 5)
                Canvas.SetTop(tmpimage, 10)

        End Select
        ' Every branch, including the no-match path, falls through to this line, so the flag is
        ' lowered once the chosen branch has finished.
        VariabiliGlobali.IgnoraTrasparenza = False
    End Sub
End Class
