' Fills the parameter panel of the main window for one pass element. It first hides every
' parameter row and resets the numeric fields to a common range, then shows and fills only the
' rows that the element's template, or its active corner, needs. Shape templates read their values
' from the template's P1 to P9 and choose captions by template code. Corner-like templates instead
' show the corner group and read the values of one corner object chosen from C1 to C4. A closing
' check decides whether the all-corners checkbox can be used, based on the four corner code boxes
' filled earlier in the same call.
Imports Microsoft.Win32
Imports System.Drawing.Printing
Imports pco
Imports pco.camera
Imports pco.camera.reading
Imports pco.camera.writing
Imports pco.errors
Imports System.Runtime.CompilerServices
Imports System.Windows.Threading
Imports System.Drawing
Imports SharpVectors.Renderers.Wpf
Imports System.Timers
Imports System.Windows.Media.Animation
Imports SharpVectors.Renderers
Imports System.Drawing.Drawing2D
Imports _0_WPFLibrary
Imports _0_WPFLibrary.[enum]
Imports DrawingPoint = System.Windows.Point
Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Shows the editable parameters of pel in a grid of up to ten rows. Row i is made of lblPi
    ''' (caption), UpdPi (numeric field), imgHi (image) and, for a few templates, cmdPi (button).
    ''' The order of work matters. Everything is hidden and the field limits are reset first, so
    ''' each case below only has to switch on and configure its own rows. Without that reset, rows,
    ''' captions and limits from the element shown before would stay on screen. Values are written
    ''' straight into UpdPi.Text from the template or corner properties.
    ''' </summary>
    Private Sub Parameters(pel As PassElement)
        ' Hides the captions of all ten rows. Together with the fields, buttons and images hidden
        ' below, this gives an empty panel that each case then fills from row 1 downward.
        lblP1.Visibility = Windows.Visibility.Hidden
        lblP2.Visibility = Windows.Visibility.Hidden
        lblP3.Visibility = Windows.Visibility.Hidden
        lblP4.Visibility = Windows.Visibility.Hidden
        lblP5.Visibility = Windows.Visibility.Hidden
        lblP6.Visibility = Windows.Visibility.Hidden
        lblP7.Visibility = Windows.Visibility.Hidden
        lblP8.Visibility = Windows.Visibility.Hidden
        lblP9.Visibility = Windows.Visibility.Hidden
        lblP10.Visibility = Windows.Visibility.Hidden
        ' The tenth field is spelled updP10 and is hidden here like the others. No case in this
        ' method shows row 10, so it stays hidden for every template and corner.
        UpdP1.Visibility = Windows.Visibility.Hidden
        UpdP2.Visibility = Windows.Visibility.Hidden
        UpdP3.Visibility = Windows.Visibility.Hidden
        UpdP4.Visibility = Windows.Visibility.Hidden
        UpdP5.Visibility = Windows.Visibility.Hidden
        UpdP6.Visibility = Windows.Visibility.Hidden
        UpdP7.Visibility = Windows.Visibility.Hidden
        UpdP8.Visibility = Windows.Visibility.Hidden
        UpdP9.Visibility = Windows.Visibility.Hidden
        updP10.Visibility = Windows.Visibility.Hidden
        ' Buttons are hidden for every element and shown again only by a few cases. Those are row
        ' 3 for X006, X007, X008, X023 and X024; row 2 for X014; row 5 for M012; row 7 for M006,
        ' M007, M010 and M011; and rows 5 to 8 for M018. Each shown button is captioned "-|-".
        cmdP1.Visibility = Windows.Visibility.Hidden
        cmdP2.Visibility = Windows.Visibility.Hidden
        cmdP3.Visibility = Windows.Visibility.Hidden
        cmdP4.Visibility = Windows.Visibility.Hidden
        cmdP5.Visibility = Windows.Visibility.Hidden
        cmdP6.Visibility = Windows.Visibility.Hidden
        cmdP7.Visibility = Windows.Visibility.Hidden
        cmdP8.Visibility = Windows.Visibility.Hidden
        cmdP9.Visibility = Windows.Visibility.Hidden
        cmdP10.Visibility = Windows.Visibility.Hidden
        ' Hides the images of all ten rows. Every case shows exactly the images of the rows it
        ' fills, so image i appears only beside a visible field i.
        imgH1.Visibility = Windows.Visibility.Hidden
        imgH2.Visibility = Windows.Visibility.Hidden
        imgH3.Visibility = Windows.Visibility.Hidden
        imgH4.Visibility = Windows.Visibility.Hidden
        imgH5.Visibility = Windows.Visibility.Hidden
        imgH6.Visibility = Windows.Visibility.Hidden
        imgH7.Visibility = Windows.Visibility.Hidden
        imgH8.Visibility = Windows.Visibility.Hidden
        imgH9.Visibility = Windows.Visibility.Hidden
        imgH10.Visibility = Windows.Visibility.Hidden
        ' Hides the no-parameters label up front. It comes back only when the template has no
        ' parameters or when the chosen corner is Nothing.
        lblNoPar.Visibility = Windows.Visibility.Hidden
        ' Puts fields 1 to 9 back into unit-based increments. Cases that need whole-number counts
        ' or switches turn this off again for their own rows. StepValue is not part of this reset,
        ' so a field keeps the step last assigned to it by an earlier call. Field 10 is not reset
        ' at all.
        UpdP1.UseIncrementOfUMProperty = True
        UpdP2.UseIncrementOfUMProperty = True
        UpdP3.UseIncrementOfUMProperty = True
        UpdP4.UseIncrementOfUMProperty = True
        UpdP5.UseIncrementOfUMProperty = True
        UpdP6.UseIncrementOfUMProperty = True
        UpdP7.UseIncrementOfUMProperty = True
        UpdP8.UseIncrementOfUMProperty = True
        UpdP9.UseIncrementOfUMProperty = True
        ' Sets the default lower bound to 0 for fields 1 to 9. Cases that need a strictly positive
        ' value raise it to 0.01, 0.0001, 1 or 3, or to the value ConvertUM returns. Rows that a
        ' case leaves alone keep this 0.
        UpdP1.MinValue = 0
        UpdP2.MinValue = 0
        UpdP3.MinValue = 0
        UpdP4.MinValue = 0
        UpdP5.MinValue = 0
        UpdP6.MinValue = 0
        UpdP7.MinValue = 0
        UpdP8.MinValue = 0
        UpdP9.MinValue = 0
        ' Sets the default upper bound to 1000000. Only a few cases narrow it: to 1 for 0/1
        ' switches, to 2 for the M015 to M017 selectors, to 99 for the X013 percentage, and to
        ' 1000 in several corner cases. For example, after X025 leaves UpdP8 at a maximum of 1,
        ' selecting an X001 element puts that maximum back to 1000000 and hides the field.
        UpdP1.MaxValue = 1000000
        UpdP2.MaxValue = 1000000
        UpdP3.MaxValue = 1000000
        UpdP4.MaxValue = 1000000
        UpdP5.MaxValue = 1000000
        UpdP6.MaxValue = 1000000
        UpdP7.MaxValue = 1000000
        UpdP8.MaxValue = 1000000
        UpdP9.MaxValue = 1000000
        ' When the template reports no parameters, both layouts are skipped. The else branch at
        ' the end then hides the corner group and shows the no-parameters label.
        If pel.ObjTemplate.WithParameters Then
            ' isCornerLike chooses between two layouts. Shape templates use the TemplateCode
            ' switch below and the template's own P values. Corner-like templates use the corner
            ' group, and their fields hold the values of one corner object.
            If Not isCornerLike(pel) Then
                ' The corner group belongs only to the corner-like layout, so it is hidden while a
                ' shape template is shown.
                grpCorners.Visibility = Windows.Visibility.Hidden
                ' Chooses captions, values and limits by template code. A code with no case here
                ' leaves every row hidden and the no-parameters label hidden as well, so the panel
                ' shows nothing. Each case fills rows from 1 upward without gaps, then makes those
                ' rows visible.
                Select Case pel.TemplateCode
                    ' X001 and X002 share three rows: left step, right step and arc height, taken
                    ' from P1, P2 and P3 in that order.
                    Case Is = "X001", "X002" 'step left / step right
                        ' MLingua gets a numeric key and a caption text, and its result becomes
                        ' the caption. The keys are not shared between cases even when the text
                        ' matches: Width uses key 7 in the box case, 21 in X024 and 111 in M013. A
                        ' caption must therefore be changed under the key that the case actually
                        ' uses.
                        lblP1.Content = MLingua(1, "Left Step")
                        UpdP1.Text = pel.ObjTemplate.P1
                        UpdP1.UseIncrementOfUMProperty = True
                        UpdP1.MinValue = 0
                        lblP2.Content = MLingua(2, "Right Step")
                        UpdP2.Text = pel.ObjTemplate.P2
                        UpdP2.UseIncrementOfUMProperty = True
                        UpdP2.MinValue = 0
                        lblP3.Content = MLingua(3, "Arc Height")
                        UpdP3.Text = pel.ObjTemplate.P3
                        UpdP3.UseIncrementOfUMProperty = True
                        UpdP3.MinValue = 0
                        ' Shows captions, fields and images for exactly the three rows filled
                        ' above. Rows 4 to 10 stay hidden from the reset.
                        lblP1.Visibility = Windows.Visibility.Visible
                        lblP2.Visibility = Windows.Visibility.Visible
                        lblP3.Visibility = Windows.Visibility.Visible
                        UpdP1.Visibility = Windows.Visibility.Visible
                        UpdP2.Visibility = Windows.Visibility.Visible
                        UpdP3.Visibility = Windows.Visibility.Visible
                        imgH1.Visibility = Windows.Visibility.Visible
                        imgH2.Visibility = Windows.Visibility.Visible
                        imgH3.Visibility = Windows.Visibility.Visible

                    ' X003 uses four rows: offset, step X, step Y and arc height. The X and Y
                    ' captions are built by appending " X" or " Y" to the same MLingua text.
                    Case Is = "X003" 'Box Left Matematica
                        lblP1.Content = MLingua(4, "Offset")
                        UpdP1.Text = pel.ObjTemplate.P1
                        UpdP1.UseIncrementOfUMProperty = True
                        UpdP1.MinValue = 0
                        lblP2.Content = MLingua(5, "Step") & " X"
                        UpdP2.Text = pel.ObjTemplate.P2
                        UpdP2.UseIncrementOfUMProperty = True
                        UpdP2.MinValue = 0
                        lblP3.Content = MLingua(5, "Step") & " Y"
                        ' Row 3 shows P4 and row 4 shows P3, so in this case the order on screen
                        ' differs from the order of the properties. Other cases map row i to Pi.
                        ' Keep this pairing in mind when rows are added or moved here.
                        UpdP3.Text = pel.ObjTemplate.P4
                        UpdP3.UseIncrementOfUMProperty = True
                        UpdP3.MinValue = 0
                        lblP4.Content = MLingua(6, "Arc Height")
                        UpdP4.Text = pel.ObjTemplate.P3
                        UpdP4.UseIncrementOfUMProperty = True
                        UpdP4.MinValue = 0
                        lblP1.Visibility = Windows.Visibility.Visible
                        lblP2.Visibility = Windows.Visibility.Visible
                        lblP3.Visibility = Windows.Visibility.Visible
                        lblP4.Visibility = Windows.Visibility.Visible
                        UpdP1.Visibility = Windows.Visibility.Visible
                        UpdP2.Visibility = Windows.Visibility.Visible
                        UpdP3.Visibility = Windows.Visibility.Visible
                        UpdP4.Visibility = Windows.Visibility.Visible
                        imgH1.Visibility = Windows.Visibility.Visible
                        imgH2.Visibility = Windows.Visibility.Visible
                        imgH3.Visibility = Windows.Visibility.Visible
                        imgH4.Visibility = Windows.Visibility.Visible

                    ' X011 uses three rows: radius from P1, offset from P2 and arc height from P3.
                    ' Each keeps the unit increments and a lower bound of 0.
                    Case Is = "X011" 'ToD-S Radius
                        lblP1.Content = MLingua(41, "Radius")
                        UpdP1.Text = pel.ObjTemplate.P1
                        UpdP1.UseIncrementOfUMProperty = True
                        UpdP1.MinValue = 0
                        lblP2.Content = MLingua(4, "Offset")
                        UpdP2.Text = pel.ObjTemplate.P2
                        UpdP2.UseIncrementOfUMProperty = True
                        UpdP2.MinValue = 0
                        lblP3.Content = MLingua(6, "Arc Height")
                        UpdP3.Text = pel.ObjTemplate.P3
                        UpdP3.UseIncrementOfUMProperty = True
                        UpdP3.MinValue = 0
                        lblP1.Visibility = Windows.Visibility.Visible
                        lblP2.Visibility = Windows.Visibility.Visible
                        lblP3.Visibility = Windows.Visibility.Visible
                        UpdP1.Visibility = Windows.Visibility.Visible
                        UpdP2.Visibility = Windows.Visibility.Visible
                        UpdP3.Visibility = Windows.Visibility.Visible
                        imgH1.Visibility = Windows.Visibility.Visible
                        imgH2.Visibility = Windows.Visibility.Visible
                        imgH3.Visibility = Windows.Visibility.Visible

                    ' The box templates X006, X007, X008 and X023 share one layout of width,
                    ' height and position from P1 to P3. A "-|-" button is added beside the
                    ' position row.
                    Case Is = "X006", "X007", "X008", "X023" 'Box with parameters
                        lblP1.Content = MLingua(7, "Width")
                        UpdP1.Text = pel.ObjTemplate.P1
                        UpdP1.UseIncrementOfUMProperty = True
                        UpdP1.MinValue = 0
                        lblP2.Content = MLingua(8, "Height")
                        UpdP2.Text = pel.ObjTemplate.P2
                        UpdP2.UseIncrementOfUMProperty = True
                        UpdP2.MinValue = 0
                        lblP3.Content = MLingua(9, "Position")
                        UpdP3.Text = pel.ObjTemplate.P3
                        UpdP3.UseIncrementOfUMProperty = True
                        UpdP3.MinValue = 0

                        ' The button beside row 3 is visible only because this case shows it. The
                        ' reset hid it, so every other template opens without it.
                        cmdP3.Visibility = Windows.Visibility.Visible
                        cmdP3.Content = "-|-"

                        lblP1.Visibility = Windows.Visibility.Visible
                        lblP2.Visibility = Windows.Visibility.Visible
                        lblP3.Visibility = Windows.Visibility.Visible
                        UpdP1.Visibility = Windows.Visibility.Visible
                        UpdP2.Visibility = Windows.Visibility.Visible
                        UpdP3.Visibility = Windows.Visibility.Visible
                        imgH1.Visibility = Windows.Visibility.Visible
                        imgH2.Visibility = Windows.Visibility.Visible
                        imgH3.Visibility = Windows.Visibility.Visible


                    ' X024 repeats the box layout in rows 1 to 3, including the row 3 button, and
                    ' adds steps dimension and step count in rows 4 and 5. Unlike the step count
                    ' in M005, the count here keeps unit increments and no whole-number step.
                    Case Is = "X024" 'VG Box
                        lblP1.Content = MLingua(21, "Width")
                        UpdP1.Text = pel.ObjTemplate.P1
                        UpdP1.UseIncrementOfUMProperty = True
                        UpdP1.MinValue = 0
                        lblP2.Content = MLingua(22, "Height")
                        UpdP2.Text = pel.ObjTemplate.P2
                        UpdP2.UseIncrementOfUMProperty = True
                        UpdP2.MinValue = 0
                        lblP3.Content = MLingua(23, "Position")
                        UpdP3.Text = pel.ObjTemplate.P3
                        UpdP3.UseIncrementOfUMProperty = True
                        UpdP3.MinValue = 0
                        cmdP3.Visibility = Windows.Visibility.Visible
                        cmdP3.Content = "-|-"
                        lblP4.Content = MLingua(24, "Steps Dimension")
                        UpdP4.Text = pel.ObjTemplate.P4
                        UpdP4.UseIncrementOfUMProperty = True
                        UpdP4.MinValue = 0
                        lblP5.Content = MLingua(25, "# Steps")
                        UpdP5.Text = pel.ObjTemplate.P5
                        UpdP5.UseIncrementOfUMProperty = True
                        UpdP5.MinValue = 0
                        lblP1.Visibility = Windows.Visibility.Visible
                        lblP2.Visibility = Windows.Visibility.Visible
                        lblP3.Visibility = Windows.Visibility.Visible
                        lblP4.Visibility = Windows.Visibility.Visible
                        lblP5.Visibility = Windows.Visibility.Visible
                        UpdP1.Visibility = Windows.Visibility.Visible
                        UpdP2.Visibility = Windows.Visibility.Visible
                        UpdP3.Visibility = Windows.Visibility.Visible
                        UpdP4.Visibility = Windows.Visibility.Visible
                        UpdP5.Visibility = Windows.Visibility.Visible
                        imgH1.Visibility = Windows.Visibility.Visible
                        imgH2.Visibility = Windows.Visibility.Visible
                        imgH3.Visibility = Windows.Visibility.Visible
                        imgH4.Visibility = Windows.Visibility.Visible
                        imgH5.Visibility = Windows.Visibility.Visible

                    ' X025 is the first case to use all nine fields. Base width, sleeve position,
                    ' sleeve width, neckline width and neckline depth get a lower bound of 0.01.
                    ' Base rounding and sleeve length may be 0.
                    Case Is = "X025" 'Box con maniche
                        lblP1.Content = MLingua(159, "Larghezza alla base") 'larghezza alla base
                        UpdP1.Text = pel.ObjTemplate.P1
                        UpdP1.UseIncrementOfUMProperty = True
                        ' With 0.01 as the minimum, the field cannot be stepped down to zero. A
                        ' template value smaller than 0.01 is still written to the text as it is.
                        UpdP1.MinValue = 0.01

                        lblP2.Content = MLingua(164, "Stondo alla base") 'stondo alla base
                        UpdP2.Text = pel.ObjTemplate.P2
                        UpdP2.UseIncrementOfUMProperty = True
                        UpdP2.MinValue = 0

                        lblP3.Content = MLingua(160, "Posizione Maniche") 'posizione maniche
                        UpdP3.Text = pel.ObjTemplate.P3
                        UpdP3.UseIncrementOfUMProperty = True
                        UpdP3.MinValue = 0.01

                        lblP4.Content = MLingua(162, "Ampiezza Maniche") 'ampiezza maniche
                        UpdP4.Text = pel.ObjTemplate.P4
                        UpdP4.UseIncrementOfUMProperty = True
                        UpdP4.MinValue = 0.01

                        lblP5.Content = MLingua(165, "Lunghezza maniche") 'lunghezza maniche
                        UpdP5.Text = pel.ObjTemplate.P5
                        UpdP5.UseIncrementOfUMProperty = True
                        UpdP5.MinValue = 0

                        lblP6.Content = MLingua(161, "Larghezza scollo") 'larghezza scollo
                        UpdP6.Text = pel.ObjTemplate.P6
                        UpdP6.UseIncrementOfUMProperty = True
                        UpdP6.MinValue = 0.01

                        lblP7.Content = MLingua(163, "Profondità scollo") 'profondita scollo
                        UpdP7.Text = pel.ObjTemplate.P7
                        UpdP7.UseIncrementOfUMProperty = True
                        UpdP7.MinValue = 0.01

                        ' Row 8 is a two-state switch. Unit increments are off, the step is 1 and
                        ' the range is 0 to 1. The caption gives the meaning of each value: 0 is V
                        ' and 1 is round.
                        lblP8.Content = MLingua(166, "Tipo scollo (0=V 1=tondo)") 'tipo scollo
                        UpdP8.Text = pel.ObjTemplate.P8
                        UpdP8.UseIncrementOfUMProperty = False
                        UpdP8.StepValue = 1
                        UpdP8.MinValue = 0
                        UpdP8.MaxValue = 1

                        ' Row 9 uses the same 0 to 1 whole-step range as row 8, so only two values
                        ' can be reached with the field's step controls.
                        lblP9.Content = MLingua(169, "*Mode")
                        UpdP9.Text = pel.ObjTemplate.P9
                        UpdP9.UseIncrementOfUMProperty = False
                        UpdP9.StepValue = 1
                        UpdP9.MinValue = 0
                        UpdP9.MaxValue = 1

                        ' Shows all nine captions. The fields and images follow below in the same
                        ' row order.
                        lblP1.Visibility = Windows.Visibility.Visible
                        lblP2.Visibility = Windows.Visibility.Visible
                        lblP3.Visibility = Windows.Visibility.Visible
                        lblP4.Visibility = Windows.Visibility.Visible
                        lblP5.Visibility = Windows.Visibility.Visible
                        lblP6.Visibility = Windows.Visibility.Visible
                        lblP7.Visibility = Windows.Visibility.Visible
                        lblP8.Visibility = Windows.Visibility.Visible
                        lblP9.Visibility = Windows.Visibility.Visible

                        UpdP1.Visibility = Windows.Visibility.Visible
                        UpdP2.Visibility = Windows.Visibility.Visible
                        UpdP3.Visibility = Windows.Visibility.Visible
                        UpdP4.Visibility = Windows.Visibility.Visible
                        UpdP5.Visibility = Windows.Visibility.Visible
                        UpdP6.Visibility = Windows.Visibility.Visible
                        UpdP7.Visibility = Windows.Visibility.Visible
                        UpdP8.Visibility = Windows.Visibility.Visible
                        UpdP9.Visibility = Windows.Visibility.Visible

                        imgH1.Visibility = Windows.Visibility.Visible
                        imgH2.Visibility = Windows.Visibility.Visible
                        imgH3.Visibility = Windows.Visibility.Visible
                        imgH4.Visibility = Windows.Visibility.Visible
                        imgH5.Visibility = Windows.Visibility.Visible
                        imgH6.Visibility = Windows.Visibility.Visible
                        imgH7.Visibility = Windows.Visibility.Visible
                        imgH8.Visibility = Windows.Visibility.Visible
                        imgH9.Visibility = Windows.Visibility.Visible

                    ' X009, X004 and X005 have a single arc height row. Its lower bound of 0.0001
                    ' keeps the height strictly positive rather than allowing the usual 0.
                    Case Is = "X009", "X004", "X005" 'Arc Hole 
                        lblP1.Content = MLingua(10, "Arc Height")
                        UpdP1.Text = pel.ObjTemplate.P1
                        UpdP1.UseIncrementOfUMProperty = True
                        UpdP1.MinValue = 0.0001
                        lblP1.Visibility = Windows.Visibility.Visible
                        UpdP1.Visibility = Windows.Visibility.Visible
                        imgH1.Visibility = Windows.Visibility.Visible

                    ' X010 uses three rows: top arc height, bottom arc height and bottom arc
                    ' width, from P1 to P3. All keep unit increments and a minimum of 0.
                    Case Is = "X010" 'V Arc
                        lblP1.Content = MLingua(11, "Top Arc Height")
                        UpdP1.Text = pel.ObjTemplate.P1
                        UpdP1.UseIncrementOfUMProperty = True
                        UpdP1.MinValue = 0
                        lblP2.Content = MLingua(12, "Bottom Arc Height")
                        UpdP2.Text = pel.ObjTemplate.P2
                        UpdP2.UseIncrementOfUMProperty = True
                        UpdP2.MinValue = 0
                        lblP3.Content = MLingua(13, "Bottom Arc Width")
                        UpdP3.Text = pel.ObjTemplate.P3
                        UpdP3.UseIncrementOfUMProperty = True
                        UpdP3.MinValue = 0
                        lblP1.Visibility = Windows.Visibility.Visible
                        lblP2.Visibility = Windows.Visibility.Visible
                        lblP3.Visibility = Windows.Visibility.Visible
                        UpdP1.Visibility = Windows.Visibility.Visible
                        UpdP2.Visibility = Windows.Visibility.Visible
                        UpdP3.Visibility = Windows.Visibility.Visible
                        imgH1.Visibility = Windows.Visibility.Visible
                        imgH2.Visibility = Windows.Visibility.Visible
                        imgH3.Visibility = Windows.Visibility.Visible

                    ' X012 has a single notch row taken from P1.
                    Case Is = "X012" 'Plat
                        lblP1.Content = MLingua(87, "Notch") 'notch
                        UpdP1.Text = pel.ObjTemplate.P1
                        UpdP1.UseIncrementOfUMProperty = True
                        UpdP1.MinValue = 0
                        lblP1.Visibility = Windows.Visibility.Visible
                        UpdP1.Visibility = Windows.Visibility.Visible
                        imgH1.Visibility = Windows.Visibility.Visible

                    ' X015 uses two rows, depth from P1 and offset from P2. Captions, fields and
                    ' images are shown row by row here instead of grouped by kind, which gives the
                    ' same result.
                    Case Is = "X015" 'royal Box
                        lblP1.Content = MLingua(44, "Depth")
                        UpdP1.Text = pel.ObjTemplate.P1
                        UpdP1.UseIncrementOfUMProperty = True
                        UpdP1.MinValue = 0
                        lblP2.Content = MLingua(4, "Offset")
                        UpdP2.Text = pel.ObjTemplate.P2
                        UpdP2.UseIncrementOfUMProperty = True
                        UpdP2.MinValue = 0
                        lblP1.Visibility = Windows.Visibility.Visible
                        UpdP1.Visibility = Windows.Visibility.Visible
                        imgH1.Visibility = Windows.Visibility.Visible
                        lblP2.Visibility = Windows.Visibility.Visible
                        UpdP2.Visibility = Windows.Visibility.Visible
                        imgH2.Visibility = Windows.Visibility.Visible

                    ' Six template codes share the same two-row layout: plate length from P1 and
                    ' step from P2. The caption keys 103 and 104 are the same ones the C014 and
                    ' C015 corners use.
                    Case Is = "X016", "X017", "X018", "X019", "X020", "X021"
                        'X016 PlatLift Right Make
                        'X017 PlatLift Right Break
                        'X018 PlatLift Left Make 
                        'X019 PlatLift Left Break 
                        'X020 PlatLift Up Make 
                        'X021 PlatLift Up Break 
                        lblP1.Content = MLingua(103, "Plat Lenght")
                        UpdP1.Text = pel.ObjTemplate.P1
                        UpdP1.UseIncrementOfUMProperty = True
                        UpdP1.MinValue = 0
                        lblP2.Content = MLingua(104, "Step")
                        UpdP2.Text = pel.ObjTemplate.P2
                        UpdP2.UseIncrementOfUMProperty = True
                        UpdP2.MinValue = 0
                        lblP1.Visibility = Windows.Visibility.Visible
                        UpdP1.Visibility = Windows.Visibility.Visible
                        imgH1.Visibility = Windows.Visibility.Visible
                        lblP2.Visibility = Windows.Visibility.Visible
                        UpdP2.Visibility = Windows.Visibility.Visible
                        imgH2.Visibility = Windows.Visibility.Visible

                    ' X026 shows the left and right step rows of X001, with the same keys 1 and 2,
                    ' but without the arc height row.
                    Case Is = "X026" 'Step Right
                        lblP1.Content = MLingua(1, "Left Step")
                        UpdP1.Text = pel.ObjTemplate.P1
                        UpdP1.UseIncrementOfUMProperty = True
                        UpdP1.MinValue = 0
                        lblP2.Content = MLingua(2, "Right Step")
                        UpdP2.Text = pel.ObjTemplate.P2
                        UpdP2.UseIncrementOfUMProperty = True
                        UpdP2.MinValue = 0
                        lblP1.Visibility = Windows.Visibility.Visible
                        UpdP1.Visibility = Windows.Visibility.Visible
                        imgH1.Visibility = Windows.Visibility.Visible
                        lblP2.Visibility = Windows.Visibility.Visible
                        UpdP2.Visibility = Windows.Visibility.Visible
                        imgH2.Visibility = Windows.Visibility.Visible

                    ' X027 has one whole-number row: unit increments off, step 1 and a minimum of
                    ' 3. This case is written without "Is", which matches the same way as the
                    ' other cases.
                    Case "X027" 'Belt
                        lblP1.Content = MLingua(167, "Lati") 'Lati
                        UpdP1.Text = pel.ObjTemplate.P1
                        UpdP1.UseIncrementOfUMProperty = False
                        UpdP1.StepValue = 1
                        UpdP1.MinValue = 3
                        lblP1.Visibility = Windows.Visibility.Visible
                        UpdP1.Visibility = Windows.Visibility.Visible
                        imgH1.Visibility = Windows.Visibility.Visible

                    ' M001, M002, M003 and M020 share three rows: width, height and distance from
                    ' P1 to P3. The trailing note on this case lists one number per code.
                    Case Is = "M001", "M002", "M003", "M020" 'NP Template (M001=48 M002=28 M003=36) / (M020=24)
                        lblP1.Content = MLingua(14, "NP Width")
                        UpdP1.Text = pel.ObjTemplate.P1
                        UpdP1.UseIncrementOfUMProperty = True
                        UpdP1.MinValue = 0
                        lblP2.Content = MLingua(15, "NP Height")
                        UpdP2.Text = pel.ObjTemplate.P2
                        UpdP2.UseIncrementOfUMProperty = True
                        UpdP2.MinValue = 0
                        lblP3.Content = MLingua(16, "Distance")
                        UpdP3.Text = pel.ObjTemplate.P3
                        UpdP3.UseIncrementOfUMProperty = True
                        UpdP3.MinValue = 0
                        lblP1.Visibility = Windows.Visibility.Visible
                        lblP2.Visibility = Windows.Visibility.Visible
                        lblP3.Visibility = Windows.Visibility.Visible
                        UpdP1.Visibility = Windows.Visibility.Visible
                        UpdP2.Visibility = Windows.Visibility.Visible
                        UpdP3.Visibility = Windows.Visibility.Visible
                        imgH1.Visibility = Windows.Visibility.Visible
                        imgH2.Visibility = Windows.Visibility.Visible
                        imgH3.Visibility = Windows.Visibility.Visible

                    ' M004 adds a fourth row, chamfer from P4, to the three rows above. It uses
                    ' its own caption keys 17 to 20.
                    Case Is = "M004" 'NP Steps 
                        lblP1.Content = MLingua(17, "NP Width")
                        UpdP1.Text = pel.ObjTemplate.P1
                        UpdP1.UseIncrementOfUMProperty = True
                        UpdP1.MinValue = 0
                        lblP2.Content = MLingua(18, "NP Height")
                        UpdP2.Text = pel.ObjTemplate.P2
                        UpdP2.UseIncrementOfUMProperty = True
                        UpdP2.MinValue = 0
                        lblP3.Content = MLingua(19, "Distance")
                        UpdP3.Text = pel.ObjTemplate.P3
                        UpdP3.UseIncrementOfUMProperty = True
                        UpdP3.MinValue = 0
                        lblP4.Content = MLingua(20, "Chamfer")
                        UpdP4.Text = pel.ObjTemplate.P4
                        UpdP4.UseIncrementOfUMProperty = True
                        UpdP4.MinValue = 0
                        lblP1.Visibility = Windows.Visibility.Visible
                        lblP2.Visibility = Windows.Visibility.Visible
                        lblP3.Visibility = Windows.Visibility.Visible
                        lblP4.Visibility = Windows.Visibility.Visible
                        UpdP1.Visibility = Windows.Visibility.Visible
                        UpdP2.Visibility = Windows.Visibility.Visible
                        UpdP3.Visibility = Windows.Visibility.Visible
                        UpdP4.Visibility = Windows.Visibility.Visible
                        imgH1.Visibility = Windows.Visibility.Visible
                        imgH2.Visibility = Windows.Visibility.Visible
                        imgH3.Visibility = Windows.Visibility.Visible
                        imgH4.Visibility = Windows.Visibility.Visible

                    ' M005 uses five rows. Rows 1 to 4 are lengths with unit increments. Row 5 is
                    ' a count of steps.
                    Case Is = "M005" 'Wood Plank (top)
                        lblP1.Content = MLingua(21, "NP Width")
                        UpdP1.Text = pel.ObjTemplate.P1
                        UpdP1.UseIncrementOfUMProperty = True
                        UpdP1.MinValue = 0
                        lblP2.Content = MLingua(22, "NP Height")
                        UpdP2.Text = pel.ObjTemplate.P2
                        UpdP2.UseIncrementOfUMProperty = True
                        UpdP2.MinValue = 0
                        lblP3.Content = MLingua(23, "Distance")
                        UpdP3.Text = pel.ObjTemplate.P3
                        UpdP3.UseIncrementOfUMProperty = True
                        UpdP3.MinValue = 0
                        lblP4.Content = MLingua(24, "Steps Dimension")
                        UpdP4.Text = pel.ObjTemplate.P4
                        UpdP4.UseIncrementOfUMProperty = True
                        UpdP4.MinValue = 0
                        lblP5.Content = MLingua(25, "Steps Number")
                        UpdP5.Text = pel.ObjTemplate.P5
                        ' The step count moves in whole units: unit increments are off and the
                        ' step is 1, with the minimum left at 0.
                        UpdP5.UseIncrementOfUMProperty = False
                        UpdP5.StepValue = 1
                        UpdP5.MinValue = 0
                        lblP1.Visibility = Windows.Visibility.Visible
                        lblP2.Visibility = Windows.Visibility.Visible
                        lblP3.Visibility = Windows.Visibility.Visible
                        lblP4.Visibility = Windows.Visibility.Visible
                        lblP5.Visibility = Windows.Visibility.Visible
                        UpdP1.Visibility = Windows.Visibility.Visible
                        UpdP2.Visibility = Windows.Visibility.Visible
                        UpdP3.Visibility = Windows.Visibility.Visible
                        UpdP4.Visibility = Windows.Visibility.Visible
                        UpdP5.Visibility = Windows.Visibility.Visible
                        imgH1.Visibility = Windows.Visibility.Visible
                        imgH2.Visibility = Windows.Visibility.Visible
                        imgH3.Visibility = Windows.Visibility.Visible
                        imgH4.Visibility = Windows.Visibility.Visible
                        imgH5.Visibility = Windows.Visibility.Visible

                    ' M006, M007, M010 and M011 share a seven-row layout. The "-|-" button sits
                    ' beside row 7, the X position. It is shown before the captions are set, and
                    ' the order of these assignments does not matter.
                    Case Is = "M006", "M007", "M010", "M011" 'Wood Plank Vert (M006 = vert up) (M007=orizz.righ) (M010=vert bott) (M011=orizz.left)
                        cmdP7.Visibility = Windows.Visibility.Visible
                        cmdP7.Content = "-|-"
                        lblP1.Content = MLingua(26, "NP Width")
                        UpdP1.Text = pel.ObjTemplate.P1
                        UpdP1.UseIncrementOfUMProperty = True
                        UpdP1.MinValue = 0
                        lblP2.Content = MLingua(27, "NP Height")
                        UpdP2.Text = pel.ObjTemplate.P2
                        UpdP2.UseIncrementOfUMProperty = True
                        UpdP2.MinValue = 0
                        lblP3.Content = MLingua(28, "NP Distance")
                        UpdP3.Text = pel.ObjTemplate.P3
                        UpdP3.UseIncrementOfUMProperty = True
                        UpdP3.MinValue = 0
                        lblP4.Content = MLingua(29, "VG-NP Distance")
                        UpdP4.Text = pel.ObjTemplate.P4
                        UpdP4.UseIncrementOfUMProperty = True
                        UpdP4.MinValue = 0
                        lblP5.Content = MLingua(30, "VG Distance")
                        UpdP5.Text = pel.ObjTemplate.P5
                        UpdP5.UseIncrementOfUMProperty = True
                        UpdP5.MinValue = 0
                        lblP6.Content = MLingua(31, "VG Width")
                        UpdP6.Text = pel.ObjTemplate.P6
                        UpdP6.UseIncrementOfUMProperty = True
                        ' The VG width in row 6 has a lower bound of 0.01, so the field cannot be
                        ' stepped down to zero. The other six rows accept 0.
                        UpdP6.MinValue = 0.01
                        lblP7.Content = MLingua(32, "NP X Position")
                        UpdP7.Text = pel.ObjTemplate.P7
                        UpdP7.UseIncrementOfUMProperty = True
                        UpdP7.MinValue = 0
                        lblP1.Visibility = Windows.Visibility.Visible
                        lblP2.Visibility = Windows.Visibility.Visible
                        lblP3.Visibility = Windows.Visibility.Visible
                        lblP4.Visibility = Windows.Visibility.Visible
                        lblP5.Visibility = Windows.Visibility.Visible
                        lblP6.Visibility = Windows.Visibility.Visible
                        lblP7.Visibility = Windows.Visibility.Visible
                        UpdP1.Visibility = Windows.Visibility.Visible
                        UpdP2.Visibility = Windows.Visibility.Visible
                        UpdP3.Visibility = Windows.Visibility.Visible
                        UpdP4.Visibility = Windows.Visibility.Visible
                        UpdP5.Visibility = Windows.Visibility.Visible
                        UpdP6.Visibility = Windows.Visibility.Visible
                        UpdP7.Visibility = Windows.Visibility.Visible
                        imgH1.Visibility = Windows.Visibility.Visible
                        imgH2.Visibility = Windows.Visibility.Visible
                        imgH3.Visibility = Windows.Visibility.Visible
                        imgH4.Visibility = Windows.Visibility.Visible
                        imgH5.Visibility = Windows.Visibility.Visible
                        imgH6.Visibility = Windows.Visibility.Visible
                        imgH7.Visibility = Windows.Visibility.Visible

                    ' M012 uses five rows with the "-|-" button beside row 5. Its captions and
                    ' keys are those of rows 1, 3, 5, 6 and 7 of the M006 group, packed into rows
                    ' 1 to 5 and filled from P1 to P5.
                    Case Is = "M012" 'Plank front band
                        cmdP5.Visibility = Windows.Visibility.Visible
                        cmdP5.Content = "-|-"
                        lblP1.Content = MLingua(26, "NP Width")
                        UpdP1.Text = pel.ObjTemplate.P1
                        UpdP1.UseIncrementOfUMProperty = True
                        UpdP1.MinValue = 0
                        lblP2.Content = MLingua(28, "NP Distance")
                        UpdP2.Text = pel.ObjTemplate.P2
                        UpdP2.UseIncrementOfUMProperty = True
                        UpdP2.MinValue = 0
                        lblP3.Content = MLingua(30, "VG Distance")
                        UpdP3.Text = pel.ObjTemplate.P3
                        UpdP3.UseIncrementOfUMProperty = True
                        UpdP3.MinValue = 0
                        lblP4.Content = MLingua(31, "VG Width")
                        UpdP4.Text = pel.ObjTemplate.P4
                        UpdP4.UseIncrementOfUMProperty = True
                        ' As in the M006 group, the VG width has a lower bound of 0.01, while its
                        ' neighbours start at 0.
                        UpdP4.MinValue = 0.01
                        lblP5.Content = MLingua(32, "NP X Position")
                        UpdP5.Text = pel.ObjTemplate.P5
                        UpdP5.UseIncrementOfUMProperty = True
                        UpdP5.MinValue = 0
                        lblP1.Visibility = Windows.Visibility.Visible
                        lblP2.Visibility = Windows.Visibility.Visible
                        lblP3.Visibility = Windows.Visibility.Visible
                        lblP4.Visibility = Windows.Visibility.Visible
                        lblP5.Visibility = Windows.Visibility.Visible
                        UpdP1.Visibility = Windows.Visibility.Visible
                        UpdP2.Visibility = Windows.Visibility.Visible
                        UpdP3.Visibility = Windows.Visibility.Visible
                        UpdP4.Visibility = Windows.Visibility.Visible
                        UpdP5.Visibility = Windows.Visibility.Visible
                        imgH1.Visibility = Windows.Visibility.Visible
                        imgH2.Visibility = Windows.Visibility.Visible
                        imgH3.Visibility = Windows.Visibility.Visible
                        imgH4.Visibility = Windows.Visibility.Visible
                        imgH5.Visibility = Windows.Visibility.Visible


                    ' M008 uses two rows, chamfer from P1 and decor distance from P2, both with
                    ' unit increments and a minimum of 0.
                    Case Is = "M008" 'Chamfer Grooved Hole 
                        lblP1.Content = MLingua(33, "Chamfer")
                        UpdP1.Text = pel.ObjTemplate.P1
                        UpdP1.UseIncrementOfUMProperty = True
                        UpdP1.MinValue = 0
                        lblP2.Content = MLingua(34, "Decor Distance")
                        UpdP2.Text = pel.ObjTemplate.P2
                        UpdP2.UseIncrementOfUMProperty = True
                        UpdP2.MinValue = 0
                        lblP1.Visibility = Windows.Visibility.Visible
                        lblP2.Visibility = Windows.Visibility.Visible
                        UpdP1.Visibility = Windows.Visibility.Visible
                        UpdP2.Visibility = Windows.Visibility.Visible
                        imgH1.Visibility = Windows.Visibility.Visible
                        imgH2.Visibility = Windows.Visibility.Visible

                    ' M009 uses two rows, step dimension from P1 and decor distance from P2. The
                    ' keys are 35 and 36.
                    Case Is = "M009" 'Incision Hole 
                        lblP1.Content = MLingua(35, "Step Dimension")
                        UpdP1.Text = pel.ObjTemplate.P1
                        UpdP1.UseIncrementOfUMProperty = True
                        UpdP1.MinValue = 0
                        lblP2.Content = MLingua(36, "Decor Distance")
                        UpdP2.Text = pel.ObjTemplate.P2
                        UpdP2.UseIncrementOfUMProperty = True
                        UpdP2.MinValue = 0
                        lblP1.Visibility = Windows.Visibility.Visible
                        lblP2.Visibility = Windows.Visibility.Visible
                        UpdP1.Visibility = Windows.Visibility.Visible
                        UpdP2.Visibility = Windows.Visibility.Visible
                        imgH1.Visibility = Windows.Visibility.Visible
                        imgH2.Visibility = Windows.Visibility.Visible

                    ' M013 and M014 use four rows: width, height, distance and offset. Row 4 gets
                    ' no MinValue of its own, so it keeps the 0 from the reset.
                    Case Is = "M013", "M014" 'Toilet Deck
                        lblP1.Content = MLingua(111, "Width")
                        UpdP1.Text = pel.ObjTemplate.P1
                        UpdP1.UseIncrementOfUMProperty = True
                        UpdP1.MinValue = 0
                        lblP2.Content = MLingua(112, "Height")
                        UpdP2.Text = pel.ObjTemplate.P2
                        UpdP2.UseIncrementOfUMProperty = True
                        UpdP2.MinValue = 0
                        lblP3.Content = MLingua(113, "Distance")
                        UpdP3.Text = pel.ObjTemplate.P3
                        UpdP3.UseIncrementOfUMProperty = True
                        UpdP3.MinValue = 0
                        lblP4.Content = MLingua(114, "Offset")
                        UpdP4.Text = pel.ObjTemplate.P4
                        UpdP4.UseIncrementOfUMProperty = True
                        lblP1.Visibility = Windows.Visibility.Visible
                        lblP2.Visibility = Windows.Visibility.Visible
                        lblP3.Visibility = Windows.Visibility.Visible
                        lblP4.Visibility = Windows.Visibility.Visible
                        UpdP1.Visibility = Windows.Visibility.Visible
                        UpdP2.Visibility = Windows.Visibility.Visible
                        UpdP3.Visibility = Windows.Visibility.Visible
                        UpdP4.Visibility = Windows.Visibility.Visible
                        imgH1.Visibility = Windows.Visibility.Visible
                        imgH2.Visibility = Windows.Visibility.Visible
                        imgH3.Visibility = Windows.Visibility.Visible
                        imgH4.Visibility = Windows.Visibility.Visible


                    ' M015, M016 and M017 use six rows. Rows 1 and 2 are a size and a distance
                    ' with unit increments. Rows 3 to 6 are four selectors.
                    Case Is = "M015", "M016", "M017" 'Torchio
                        lblP1.Content = MLingua(115, "Size")
                        UpdP1.Text = pel.ObjTemplate.P1
                        UpdP1.UseIncrementOfUMProperty = True
                        UpdP1.MinValue = 0
                        lblP2.Content = MLingua(116, "Distance")
                        UpdP2.Text = pel.ObjTemplate.P2
                        UpdP2.UseIncrementOfUMProperty = True
                        UpdP2.MinValue = 0
                        lblP3.Content = MLingua(117, "C1")
                        UpdP3.Text = pel.ObjTemplate.P3
                        ' Each selector accepts only 0, 1 or 2: unit increments are off, the step
                        ' is 1 and the range is 0 to 2. The same setup is repeated for rows 4, 5
                        ' and 6.
                        UpdP3.UseIncrementOfUMProperty = False
                        UpdP3.MinValue = 0
                        UpdP3.MaxValue = 2
                        UpdP3.StepValue = 1
                        lblP4.Content = MLingua(118, "C2")
                        UpdP4.Text = pel.ObjTemplate.P4
                        UpdP4.UseIncrementOfUMProperty = False
                        UpdP4.MinValue = 0
                        UpdP4.MaxValue = 2
                        UpdP4.StepValue = 1
                        lblP5.Content = MLingua(119, "C3")
                        UpdP5.Text = pel.ObjTemplate.P5
                        UpdP5.UseIncrementOfUMProperty = False
                        UpdP5.MinValue = 0
                        UpdP5.MaxValue = 2
                        UpdP5.StepValue = 1
                        lblP6.Content = MLingua(120, "C4")
                        UpdP6.Text = pel.ObjTemplate.P6
                        UpdP6.UseIncrementOfUMProperty = False
                        UpdP6.MinValue = 0
                        UpdP6.MaxValue = 2
                        UpdP6.StepValue = 1
                        lblP1.Visibility = Windows.Visibility.Visible
                        lblP2.Visibility = Windows.Visibility.Visible
                        lblP3.Visibility = Windows.Visibility.Visible
                        lblP4.Visibility = Windows.Visibility.Visible
                        lblP5.Visibility = Windows.Visibility.Visible
                        lblP6.Visibility = Windows.Visibility.Visible
                        UpdP1.Visibility = Windows.Visibility.Visible
                        UpdP2.Visibility = Windows.Visibility.Visible
                        UpdP3.Visibility = Windows.Visibility.Visible
                        UpdP4.Visibility = Windows.Visibility.Visible
                        UpdP5.Visibility = Windows.Visibility.Visible
                        UpdP6.Visibility = Windows.Visibility.Visible
                        imgH1.Visibility = Windows.Visibility.Visible
                        imgH2.Visibility = Windows.Visibility.Visible
                        imgH3.Visibility = Windows.Visibility.Visible
                        imgH4.Visibility = Windows.Visibility.Visible
                        imgH5.Visibility = Windows.Visibility.Visible
                        imgH6.Visibility = Windows.Visibility.Visible

                    ' M018 uses eight rows and shows a "-|-" button beside each of rows 5 to 8.
                    ' These four rows hold positions along the bottom, left, top and right.
                    Case Is = "M018" 'Cassetto
                        cmdP5.Visibility = Windows.Visibility.Visible
                        cmdP5.Content = "-|-"
                        cmdP6.Visibility = Windows.Visibility.Visible
                        cmdP6.Content = "-|-"
                        cmdP7.Visibility = Windows.Visibility.Visible
                        cmdP7.Content = "-|-"
                        cmdP8.Visibility = Windows.Visibility.Visible
                        cmdP8.Content = "-|-"
                        lblP1.Content = MLingua(146, "NP Width Horiz")
                        UpdP1.Text = pel.ObjTemplate.P1
                        UpdP1.UseIncrementOfUMProperty = True
                        UpdP1.MinValue = 0
                        lblP2.Content = MLingua(147, "NP Width Vert")
                        UpdP2.Text = pel.ObjTemplate.P2
                        UpdP2.UseIncrementOfUMProperty = True
                        UpdP2.MinValue = 0
                        lblP3.Content = MLingua(30, "VG Distance")
                        UpdP3.Text = pel.ObjTemplate.P3
                        UpdP3.UseIncrementOfUMProperty = True
                        UpdP3.MinValue = 0
                        lblP4.Content = MLingua(31, "VG Width")
                        UpdP4.Text = pel.ObjTemplate.P4
                        UpdP4.UseIncrementOfUMProperty = True
                        UpdP4.MinValue = 0
                        lblP5.Content = MLingua(148, "NP X Position Bottom")
                        UpdP5.Text = pel.ObjTemplate.P5
                        UpdP5.UseIncrementOfUMProperty = True
                        UpdP5.MinValue = 0
                        lblP6.Content = MLingua(149, "NP Y Position Left")
                        UpdP6.Text = pel.ObjTemplate.P6
                        UpdP6.UseIncrementOfUMProperty = True
                        UpdP6.MinValue = 0
                        lblP7.Content = MLingua(150, "NP X Position Top")
                        UpdP7.Text = pel.ObjTemplate.P7
                        UpdP7.UseIncrementOfUMProperty = True
                        UpdP7.MinValue = 0
                        lblP8.Content = MLingua(151, "NP Y Position Right")
                        UpdP8.Text = pel.ObjTemplate.P8
                        UpdP8.UseIncrementOfUMProperty = True
                        UpdP8.MinValue = 0
                        lblP1.Visibility = Windows.Visibility.Visible
                        lblP2.Visibility = Windows.Visibility.Visible
                        lblP3.Visibility = Windows.Visibility.Visible
                        lblP4.Visibility = Windows.Visibility.Visible
                        lblP5.Visibility = Windows.Visibility.Visible
                        lblP6.Visibility = Windows.Visibility.Visible
                        lblP7.Visibility = Windows.Visibility.Visible
                        lblP8.Visibility = Windows.Visibility.Visible
                        UpdP1.Visibility = Windows.Visibility.Visible
                        UpdP2.Visibility = Windows.Visibility.Visible
                        UpdP3.Visibility = Windows.Visibility.Visible
                        UpdP4.Visibility = Windows.Visibility.Visible
                        UpdP5.Visibility = Windows.Visibility.Visible
                        UpdP6.Visibility = Windows.Visibility.Visible
                        UpdP7.Visibility = Windows.Visibility.Visible
                        UpdP8.Visibility = Windows.Visibility.Visible
                        imgH1.Visibility = Windows.Visibility.Visible
                        imgH2.Visibility = Windows.Visibility.Visible
                        imgH3.Visibility = Windows.Visibility.Visible
                        imgH4.Visibility = Windows.Visibility.Visible
                        imgH5.Visibility = Windows.Visibility.Visible
                        imgH6.Visibility = Windows.Visibility.Visible
                        imgH7.Visibility = Windows.Visibility.Visible
                        imgH8.Visibility = Windows.Visibility.Visible

                    ' M019 uses six rows of distances and widths from P1 to P6. Only the inner
                    ' width in row 4 has a lower bound of 0.01; the rest start at 0.
                    Case Is = "M019" 'Vite Senza Fine
                        lblP1.Content = MLingua(30, "VG Distance")
                        UpdP1.Text = pel.ObjTemplate.P1
                        UpdP1.UseIncrementOfUMProperty = True
                        UpdP1.MinValue = 0
                        lblP2.Content = MLingua(31, "VG Width")
                        UpdP2.Text = pel.ObjTemplate.P2
                        UpdP2.UseIncrementOfUMProperty = True
                        UpdP2.MinValue = 0
                        lblP3.Content = MLingua(152, "inner Distance")
                        UpdP3.Text = pel.ObjTemplate.P3
                        UpdP3.UseIncrementOfUMProperty = True
                        UpdP3.MinValue = 0
                        lblP4.Content = MLingua(153, "inner Width")
                        UpdP4.Text = pel.ObjTemplate.P4
                        UpdP4.UseIncrementOfUMProperty = True
                        UpdP4.MinValue = 0.01
                        lblP5.Content = MLingua(154, "outer distance")
                        UpdP5.Text = pel.ObjTemplate.P5
                        UpdP5.UseIncrementOfUMProperty = True
                        UpdP5.MinValue = 0
                        lblP6.Content = MLingua(155, "outer width")
                        UpdP6.Text = pel.ObjTemplate.P6
                        UpdP6.UseIncrementOfUMProperty = True
                        UpdP6.MinValue = 0
                        lblP1.Visibility = Windows.Visibility.Visible
                        lblP2.Visibility = Windows.Visibility.Visible
                        lblP3.Visibility = Windows.Visibility.Visible
                        lblP4.Visibility = Windows.Visibility.Visible
                        lblP5.Visibility = Windows.Visibility.Visible
                        lblP6.Visibility = Windows.Visibility.Visible
                        UpdP1.Visibility = Windows.Visibility.Visible
                        UpdP2.Visibility = Windows.Visibility.Visible
                        UpdP3.Visibility = Windows.Visibility.Visible
                        UpdP4.Visibility = Windows.Visibility.Visible
                        UpdP5.Visibility = Windows.Visibility.Visible
                        UpdP6.Visibility = Windows.Visibility.Visible
                        imgH1.Visibility = Windows.Visibility.Visible
                        imgH2.Visibility = Windows.Visibility.Visible
                        imgH3.Visibility = Windows.Visibility.Visible
                        imgH4.Visibility = Windows.Visibility.Visible
                        imgH5.Visibility = Windows.Visibility.Visible
                        imgH6.Visibility = Windows.Visibility.Visible

                    ' M021 uses all nine rows. Rows 2, 3 and 4 all carry the default text VG
                    ' Distance, but under three different keys, 174, 30 and 173. Their shown
                    ' captions come from whatever MLingua returns for each key.
                    Case Is = "M021" 'RoyalBox
                        lblP1.Content = MLingua(171, "NP Width Bottom")
                        UpdP1.Text = pel.ObjTemplate.P1
                        UpdP1.UseIncrementOfUMProperty = True
                        UpdP1.MinValue = 0

                        lblP2.Content = MLingua(174, "VG Distance")
                        UpdP2.Text = pel.ObjTemplate.P2
                        UpdP2.UseIncrementOfUMProperty = True
                        UpdP2.MinValue = 0

                        lblP3.Content = MLingua(30, "VG Distance")
                        UpdP3.Text = pel.ObjTemplate.P3
                        UpdP3.UseIncrementOfUMProperty = True
                        UpdP3.MinValue = 0

                        lblP4.Content = MLingua(173, "VG Distance")
                        UpdP4.Text = pel.ObjTemplate.P4
                        UpdP4.UseIncrementOfUMProperty = True
                        UpdP4.MinValue = 0

                        lblP5.Content = MLingua(31, "VG Width")
                        UpdP5.Text = pel.ObjTemplate.P5
                        UpdP5.UseIncrementOfUMProperty = True
                        UpdP5.MinValue = 0

                        lblP6.Content = MLingua(26, "NP Width")
                        UpdP6.Text = pel.ObjTemplate.P6
                        UpdP6.UseIncrementOfUMProperty = True
                        ' The NP width in row 6 has a lower bound of 0.01. The other length rows
                        ' of this case start at 0.
                        UpdP6.MinValue = 0.01

                        lblP7.Content = MLingua(27, "NP Height")
                        UpdP7.Text = pel.ObjTemplate.P7
                        UpdP7.UseIncrementOfUMProperty = True
                        UpdP7.MinValue = 0

                        ' Row 8 is a 0 to 1 switch with whole steps. Of the two
                        ' UseIncrementOfUMProperty assignments, the later False is the one that
                        ' takes effect.
                        lblP8.Content = MLingua(170, "Box Type (0=S / 1=O)")
                        UpdP8.Text = pel.ObjTemplate.P8
                        UpdP8.UseIncrementOfUMProperty = True
                        UpdP8.UseIncrementOfUMProperty = False
                        UpdP8.StepValue = 1
                        UpdP8.MinValue = 0
                        UpdP8.MaxValue = 1

                        ' Row 9 holds the top NP width from P9. It follows the 0 to 1 switch in
                        ' row 8 rather than the bottom width in row 1.
                        lblP9.Content = MLingua(172, "NP Width Top")
                        UpdP9.Text = pel.ObjTemplate.P9
                        UpdP9.UseIncrementOfUMProperty = True
                        UpdP9.MinValue = 0


                        lblP1.Visibility = Windows.Visibility.Visible
                        lblP2.Visibility = Windows.Visibility.Visible
                        lblP3.Visibility = Windows.Visibility.Visible
                        lblP4.Visibility = Windows.Visibility.Visible
                        lblP5.Visibility = Windows.Visibility.Visible
                        lblP6.Visibility = Windows.Visibility.Visible
                        lblP7.Visibility = Windows.Visibility.Visible
                        lblP8.Visibility = Windows.Visibility.Visible
                        lblP9.Visibility = Windows.Visibility.Visible


                        UpdP1.Visibility = Windows.Visibility.Visible
                        UpdP2.Visibility = Windows.Visibility.Visible
                        UpdP3.Visibility = Windows.Visibility.Visible
                        UpdP4.Visibility = Windows.Visibility.Visible
                        UpdP5.Visibility = Windows.Visibility.Visible
                        UpdP6.Visibility = Windows.Visibility.Visible
                        UpdP7.Visibility = Windows.Visibility.Visible
                        UpdP8.Visibility = Windows.Visibility.Visible
                        UpdP9.Visibility = Windows.Visibility.Visible

                        imgH1.Visibility = Windows.Visibility.Visible
                        imgH2.Visibility = Windows.Visibility.Visible
                        imgH3.Visibility = Windows.Visibility.Visible
                        imgH4.Visibility = Windows.Visibility.Visible
                        imgH5.Visibility = Windows.Visibility.Visible
                        imgH6.Visibility = Windows.Visibility.Visible
                        imgH7.Visibility = Windows.Visibility.Visible
                        imgH8.Visibility = Windows.Visibility.Visible
                        imgH9.Visibility = Windows.Visibility.Visible

                    ' X013 uses two rows. Row 1 is a whole-number count starting at 3, with no
                    ' maximum set here, so it keeps the 1000000 from the reset. Row 2 is a
                    ' percentage limited to 1 to 99, still with unit increments.
                    Case Is = "X013"
                        lblP1.Content = MLingua(101, "Punte")
                        UpdP1.Text = pel.ObjTemplate.P1
                        UpdP1.UseIncrementOfUMProperty = False
                        UpdP1.StepValue = 1
                        UpdP1.MinValue = 3

                        lblP2.Content = MLingua(102, "% punte")
                        UpdP2.Text = pel.ObjTemplate.P2
                        UpdP2.UseIncrementOfUMProperty = True
                        UpdP2.MinValue = 1
                        UpdP2.MaxValue = 99

                        lblP1.Visibility = Windows.Visibility.Visible
                        lblP2.Visibility = Windows.Visibility.Visible
                        UpdP1.Visibility = Windows.Visibility.Visible
                        UpdP2.Visibility = Windows.Visibility.Visible
                        imgH1.Visibility = Windows.Visibility.Visible
                        imgH2.Visibility = Windows.Visibility.Visible

                    ' X014 uses two rows, a width and an X position. The "-|-" button is shown
                    ' beside row 2, and its caption is set after it is made visible, which gives
                    ' the same result.
                    Case Is = "X014"
                        lblP1.Content = MLingua(107, "Larghezza")
                        UpdP1.Text = pel.ObjTemplate.P1
                        UpdP1.UseIncrementOfUMProperty = True
                        UpdP1.MinValue = 0
                        lblP2.Content = MLingua(32, "NP X Position")
                        UpdP2.Text = pel.ObjTemplate.P2
                        UpdP2.UseIncrementOfUMProperty = True
                        UpdP2.MinValue = 0

                        lblP1.Visibility = Windows.Visibility.Visible
                        UpdP1.Visibility = Windows.Visibility.Visible
                        lblP2.Visibility = Windows.Visibility.Visible
                        UpdP2.Visibility = Windows.Visibility.Visible
                        cmdP2.Visibility = Windows.Visibility.Visible
                        imgH1.Visibility = Windows.Visibility.Visible
                        imgH2.Visibility = Windows.Visibility.Visible
                        cmdP2.Content = "-|-"

                    ' X022 uses two rows, step and offset. For both, the lower bound is whatever
                    ' ConvertUM returns for 5 with the unit "mm", instead of a fixed number.
                    Case Is = "X022"
                        lblP1.Content = MLingua(156, "Step")
                        UpdP1.Text = pel.ObjTemplate.P1
                        UpdP1.UseIncrementOfUMProperty = True
                        UpdP1.MinValue = ConvertUM("mm", 5)

                        lblP2.Content = MLingua(157, "Offset")
                        UpdP2.Text = pel.ObjTemplate.P2
                        UpdP2.UseIncrementOfUMProperty = True
                        UpdP2.MinValue = ConvertUM("mm", 5)

                        lblP1.Visibility = Windows.Visibility.Visible
                        lblP2.Visibility = Windows.Visibility.Visible
                        UpdP1.Visibility = Windows.Visibility.Visible
                        UpdP2.Visibility = Windows.Visibility.Visible
                        imgH1.Visibility = Windows.Visibility.Visible
                        imgH2.Visibility = Windows.Visibility.Visible

                    ' F000 uses two rows, width and height, from P1 and P2. It uses the same
                    ' caption keys, 111 and 112, as the first two rows of M013 and M014.
                    Case Is = "F000" 'SPECIALE convesso concavo
                        lblP1.Content = MLingua(111, "Width") 'Larghezza
                        UpdP1.Text = pel.ObjTemplate.P1
                        UpdP1.UseIncrementOfUMProperty = True
                        UpdP1.MinValue = 0
                        lblP2.Content = MLingua(112, "Height") 'Altezza
                        UpdP2.Text = pel.ObjTemplate.P2
                        UpdP2.UseIncrementOfUMProperty = True
                        UpdP2.MinValue = 0
                        lblP1.Visibility = Windows.Visibility.Visible
                        lblP2.Visibility = Windows.Visibility.Visible
                        UpdP1.Visibility = Windows.Visibility.Visible
                        UpdP2.Visibility = Windows.Visibility.Visible
                        imgH1.Visibility = Windows.Visibility.Visible
                        imgH2.Visibility = Windows.Visibility.Visible


                End Select
            Else
                ' For corner-like templates the corner group is shown. The rows below then hold
                ' the parameters of one corner, not of the template.
                grpCorners.Visibility = Windows.Visibility.Visible

                'determina il valore dei parametri delle corner
                If pelObjTemplate(pel).C1 Is Nothing Then Me.txtC1.Text = "" Else Me.txtC1.Text = pelObjTemplate(pel).C1.CornerCode
                If pelObjTemplate(pel).C2 Is Nothing Then Me.txtC2.Text = "" Else Me.txtC2.Text = pelObjTemplate(pel).C2.CornerCode
                If pelObjTemplate(pel).C3 Is Nothing Then Me.txtC3.Text = "" Else Me.txtC3.Text = pelObjTemplate(pel).C3.CornerCode
                If pelObjTemplate(pel).C4 Is Nothing Then Me.txtC4.Text = "" Else Me.txtC4.Text = pelObjTemplate(pel).C4.CornerCode

                ' elcorner is the corner whose parameters the rows show. Its type and the
                ' selection below determine which P values are read.
                Dim elcorner As C999


                'determina la corner attiva
                elcorner = pelObjTemplate(pel).C1

                ' P014 and P015 templates get a layout where only corner 4 is editable. Or is used
                ' rather than OrElse, so both TypeOf tests are always evaluated; they have no side
                ' effects.
                If TypeOf pel.ObjTemplate Is P014 Or TypeOf pel.ObjTemplate Is P015 Then
                    ' Unchecks and hides the all-corners option together with every control of
                    ' corners 1 to 3, leaving only the corner 4 controls in this layout.
                    chkAllCorner.IsChecked = False
                    chkAllCorner.Visibility = Windows.Visibility.Hidden
                    cmdC1.Visibility = Windows.Visibility.Hidden
                    cmdC2.Visibility = Windows.Visibility.Hidden
                    cmdC3.Visibility = Windows.Visibility.Hidden
                    ImgC1.Visibility = Windows.Visibility.Hidden
                    ImgC2.Visibility = Windows.Visibility.Hidden
                    ImgC3.Visibility = Windows.Visibility.Hidden
                    cmdDelC1.Visibility = Windows.Visibility.Hidden
                    cmdDelC2.Visibility = Windows.Visibility.Hidden
                    cmdDelC3.Visibility = Windows.Visibility.Hidden
                    txtC1.Visibility = Windows.Visibility.Hidden
                    txtC2.Visibility = Windows.Visibility.Hidden
                    txtC3.Visibility = Windows.Visibility.Hidden
                    ' Makes the corner 4 image fully opaque, since it is the corner whose values
                    ' are being edited.
                    ImgC4.Opacity = 1
                    ' The shown corner is forced to C4 here, whatever the active-corner field
                    ' says.
                    elcorner = pelObjTemplate(pel).C4
                    ' The corner sample button and the strip field appear only in this layout. The
                    ' other branch hides them again.
                    cmdCornerSample.Visibility = Windows.Visibility.Visible
                    lblCornerStrip.Visibility = Windows.Visibility.Visible
                    updCornerStrip.Visibility = Windows.Visibility.Visible
                    ' When the strip field still reads 0, it is seeded from VSettings.LeftBorder.
                    ' Any nonzero value already in the field is kept.
                    If updCornerStrip.Text = 0 Then updCornerStrip.Text = VSettings.LeftBorder

                Else
                    ' Other corner-like templates show all four corners. This restores the corner
                    ' 1 to 3 controls and the all-corners option that the P014 and P015 layout
                    ' hides, and hides that layout's sample and strip controls.
                    chkAllCorner.Visibility = Windows.Visibility.Visible
                    cmdC1.Visibility = Windows.Visibility.Visible
                    cmdC2.Visibility = Windows.Visibility.Visible
                    cmdC3.Visibility = Windows.Visibility.Visible
                    ImgC1.Visibility = Windows.Visibility.Visible
                    ImgC2.Visibility = Windows.Visibility.Visible
                    ImgC3.Visibility = Windows.Visibility.Visible
                    cmdDelC1.Visibility = Windows.Visibility.Visible
                    cmdDelC2.Visibility = Windows.Visibility.Visible
                    cmdDelC3.Visibility = Windows.Visibility.Visible
                    txtC1.Visibility = Windows.Visibility.Visible
                    txtC2.Visibility = Windows.Visibility.Visible
                    txtC3.Visibility = Windows.Visibility.Visible
                    cmdCornerSample.Visibility = Windows.Visibility.Hidden
                    lblCornerStrip.Visibility = Windows.Visibility.Hidden
                    updCornerStrip.Visibility = Windows.Visibility.Hidden

                    ' Picks the corner from the active-corner field. For example, 3 shows C3's
                    ' values; 0 or 5 matches no case, so C1 from the fallback is shown.
                    Select Case UpdActiveCorner.Text
                        Case Is = 1
                            elcorner = pelObjTemplate(pel).C1
                        Case Is = 2
                            elcorner = pelObjTemplate(pel).C2
                        Case Is = 3
                            elcorner = pelObjTemplate(pel).C3
                        Case Is = 4
                            elcorner = pelObjTemplate(pel).C4
                    End Select
                End If

                ' When the chosen corner is Nothing, only the no-parameters label appears. Every
                ' row stays hidden from the reset.
                If elcorner Is Nothing Then
                    lblNoPar.Visibility = Windows.Visibility.Visible
                Else
                    ' Chooses the layout by the corner's code and reads the values from the
                    ' corner's P1 to P4. Settings a case does not assign keep the reset values:
                    ' unit increments on, minimum 0, maximum 1000000. An unlisted code shows no
                    ' rows and no no-parameters label.
                    Select Case elcorner.CornerCode
                        ' C001 uses two rows. Row 1 is a whole-number step count with step 1. Row
                        ' 2, the step size, keeps the reset settings.
                        Case Is = "C001" 'zigzag
                            lblP1.Content = MLingua(37, "Steps") 'Steps
                            UpdP1.Text = elcorner.P1
                            UpdP1.UseIncrementOfUMProperty = False
                            UpdP1.StepValue = 1
                            lblP2.Content = MLingua(38, "Step size") 'Step size
                            UpdP2.Text = elcorner.P2

                            lblP1.Visibility = Windows.Visibility.Visible
                            lblP2.Visibility = Windows.Visibility.Visible

                            UpdP1.Visibility = Windows.Visibility.Visible
                            UpdP2.Visibility = Windows.Visibility.Visible
                            imgH1.Visibility = Windows.Visibility.Visible
                            imgH2.Visibility = Windows.Visibility.Visible


                        ' C002 has a single chamfer row, with unit increments and the reset
                        ' limits.
                        Case Is = "C002" 'chamfer
                            lblP1.Content = MLingua(39, "Chamfer") 'chamfer
                            UpdP1.Text = elcorner.P1
                            UpdP1.UseIncrementOfUMProperty = True
                            lblP1.Visibility = Windows.Visibility.Visible
                            UpdP1.Visibility = Windows.Visibility.Visible
                            imgH1.Visibility = Windows.Visibility.Visible

                        ' C003 uses two rows. Unlike the C001 count, its steps row keeps unit
                        ' increments. The radius row uses key 41, the same key X011 uses.
                        Case Is = "C003" 'grip quadro
                            lblP1.Content = MLingua(40, "Steps")
                            UpdP1.Text = elcorner.P1
                            UpdP1.UseIncrementOfUMProperty = True
                            lblP2.Content = MLingua(41, "Radius") 'Raggio
                            UpdP2.Text = elcorner.P2
                            lblP1.Visibility = Windows.Visibility.Visible
                            lblP2.Visibility = Windows.Visibility.Visible
                            UpdP1.Visibility = Windows.Visibility.Visible
                            UpdP2.Visibility = Windows.Visibility.Visible
                            imgH1.Visibility = Windows.Visibility.Visible
                            imgH2.Visibility = Windows.Visibility.Visible

                        ' C004 has one radius row, which keeps every reset setting.
                        Case Is = "C004" 'grip rotondo
                            lblP1.Content = MLingua(42, "Radius") 'Raggio
                            UpdP1.Text = elcorner.P1
                            lblP1.Visibility = Windows.Visibility.Visible
                            UpdP1.Visibility = Windows.Visibility.Visible
                            imgH1.Visibility = Windows.Visibility.Visible

                        ' C005 and C025 share two rows, size and depth, with the reset limits. The
                        ' trailing note on this case describes what C025 is for.
                        Case Is = "C005", "C025" 'cerniere (C025 = ABS D-S and ABS D-D corner with old 14-18 squaring.
                            lblP1.Content = MLingua(43, "Size") 'size
                            UpdP1.Text = elcorner.P1
                            lblP2.Content = MLingua(44, "Depth") 'Profondità
                            UpdP2.Text = elcorner.P2
                            lblP1.Visibility = Windows.Visibility.Visible
                            lblP2.Visibility = Windows.Visibility.Visible
                            UpdP1.Visibility = Windows.Visibility.Visible
                            UpdP2.Visibility = Windows.Visibility.Visible
                            imgH1.Visibility = Windows.Visibility.Visible
                            imgH2.Visibility = Windows.Visibility.Visible

                        ' C006 and C007 share one radius row, with the reset limits.
                        Case Is = "C006", "C007" 'raggio
                            lblP1.Content = MLingua(45, "Radius")
                            UpdP1.Text = elcorner.P1
                            lblP1.Visibility = Windows.Visibility.Visible
                            UpdP1.Visibility = Windows.Visibility.Visible
                            imgH1.Visibility = Windows.Visibility.Visible

                        ' C008 and C009 share two rows, chamfer and notch size.
                        Case Is = "C009", "C008" 'incisione D-S / D-D
                            lblP1.Content = MLingua(46, "Chamfer") 'chamfer
                            UpdP1.Text = elcorner.P1
                            lblP2.Content = MLingua(47, "Notch Size") 'notch
                            UpdP2.Text = elcorner.P2
                            lblP1.Visibility = Windows.Visibility.Visible
                            lblP2.Visibility = Windows.Visibility.Visible
                            UpdP1.Visibility = Windows.Visibility.Visible
                            UpdP2.Visibility = Windows.Visibility.Visible
                            imgH1.Visibility = Windows.Visibility.Visible
                            imgH2.Visibility = Windows.Visibility.Visible

                        ' C010 uses two rows, step and radius, under keys 89 and 90.
                        Case Is = "C010" 'cerniere 4 punte Step
                            lblP1.Content = MLingua(89, "Step") 'step
                            UpdP1.Text = elcorner.P1
                            lblP2.Content = MLingua(90, "Radius") 'Radius
                            UpdP2.Text = elcorner.P2
                            lblP1.Visibility = Windows.Visibility.Visible
                            lblP2.Visibility = Windows.Visibility.Visible
                            UpdP1.Visibility = Windows.Visibility.Visible
                            UpdP2.Visibility = Windows.Visibility.Visible
                            imgH1.Visibility = Windows.Visibility.Visible
                            imgH2.Visibility = Windows.Visibility.Visible

                        ' C011 caps all three rows at 1000. The radius must be at least 0.01,
                        ' while the offset and step may be 0.
                        Case Is = "C011" 'Lobo decorativo
                            lblP1.Content = MLingua(92, "Radius") 'R
                            UpdP1.Text = elcorner.P1
                            UpdP1.MinValue = 0.01
                            UpdP1.MaxValue = 1000
                            lblP2.Content = MLingua(93, "Offset") 'Hole Offset
                            UpdP2.Text = elcorner.P2
                            UpdP2.MinValue = 0
                            UpdP2.MaxValue = 1000
                            lblP3.Content = MLingua(94, "Step") 'Hole Step
                            UpdP3.Text = elcorner.P3
                            UpdP3.MinValue = 0
                            UpdP3.MaxValue = 1000
                            lblP1.Visibility = Windows.Visibility.Visible
                            lblP2.Visibility = Windows.Visibility.Visible
                            lblP3.Visibility = Windows.Visibility.Visible
                            UpdP1.Visibility = Windows.Visibility.Visible
                            UpdP2.Visibility = Windows.Visibility.Visible
                            UpdP3.Visibility = Windows.Visibility.Visible
                            imgH1.Visibility = Windows.Visibility.Visible
                            imgH2.Visibility = Windows.Visibility.Visible
                            imgH3.Visibility = Windows.Visibility.Visible

                        ' C012 uses four rows, all capped at 1000. Only the radius in row 1 has to
                        ' be at least 0.01.
                        Case Is = "C012" 'Torchio Decorativo
                            lblP1.Content = MLingua(95, "Radius") 'R
                            UpdP1.Text = elcorner.P1
                            UpdP1.MinValue = 0.01
                            UpdP1.MaxValue = 1000
                            lblP2.Content = MLingua(96, "Offset") 'F
                            UpdP2.Text = elcorner.P2
                            UpdP2.MinValue = 0
                            UpdP2.MaxValue = 1000
                            lblP3.Content = MLingua(97, "Step") 'Step
                            UpdP3.Text = elcorner.P3
                            UpdP3.MinValue = 0
                            UpdP3.MaxValue = 1000
                            lblP4.Content = MLingua(98, "Notch") 'Notch
                            UpdP4.Text = elcorner.P4
                            UpdP4.MinValue = 0
                            UpdP4.MaxValue = 1000
                            lblP1.Visibility = Windows.Visibility.Visible
                            lblP2.Visibility = Windows.Visibility.Visible
                            lblP3.Visibility = Windows.Visibility.Visible
                            lblP4.Visibility = Windows.Visibility.Visible
                            UpdP1.Visibility = Windows.Visibility.Visible
                            UpdP2.Visibility = Windows.Visibility.Visible
                            UpdP3.Visibility = Windows.Visibility.Visible
                            UpdP4.Visibility = Windows.Visibility.Visible
                            imgH1.Visibility = Windows.Visibility.Visible
                            imgH2.Visibility = Windows.Visibility.Visible
                            imgH3.Visibility = Windows.Visibility.Visible
                            imgH4.Visibility = Windows.Visibility.Visible

                        ' C013 uses two rows capped at 1000: a radius of at least 0.01 and a notch
                        ' that may be 0.
                        Case Is = "C013" 'Bottone
                            lblP1.Content = MLingua(99, "Radius") 'R
                            UpdP1.Text = elcorner.P1
                            UpdP1.MinValue = 0.01
                            UpdP1.MaxValue = 1000
                            lblP2.Content = MLingua(100, "Notch") 'Notch
                            UpdP2.Text = elcorner.P2
                            UpdP2.MinValue = 0
                            UpdP2.MaxValue = 1000
                            lblP1.Visibility = Windows.Visibility.Visible
                            lblP2.Visibility = Windows.Visibility.Visible
                            UpdP1.Visibility = Windows.Visibility.Visible
                            UpdP2.Visibility = Windows.Visibility.Visible
                            imgH1.Visibility = Windows.Visibility.Visible
                            imgH2.Visibility = Windows.Visibility.Visible

                        ' C014 and C015 have identical two-row layouts: plate length and step,
                        ' from 0 to 1000. Both use the same keys as the X016 to X021 templates.
                        Case Is = "C014" 'Platorello
                            lblP1.Content = MLingua(103, "Plat Lenght") 'P
                            UpdP1.Text = elcorner.P1
                            UpdP1.MinValue = 0
                            UpdP1.MaxValue = 1000
                            lblP2.Content = MLingua(104, "Step") 'Step
                            UpdP2.Text = elcorner.P2
                            UpdP2.MinValue = 0
                            UpdP2.MaxValue = 1000
                            lblP1.Visibility = Windows.Visibility.Visible
                            lblP2.Visibility = Windows.Visibility.Visible
                            UpdP1.Visibility = Windows.Visibility.Visible
                            UpdP2.Visibility = Windows.Visibility.Visible
                            imgH1.Visibility = Windows.Visibility.Visible
                            imgH2.Visibility = Windows.Visibility.Visible

                        Case Is = "C015" 'Plat Lift
                            lblP1.Content = MLingua(103, "Plat Lenght") 'P
                            UpdP1.Text = elcorner.P1
                            UpdP1.MinValue = 0
                            UpdP1.MaxValue = 1000
                            lblP2.Content = MLingua(104, "Step") 'Step
                            UpdP2.Text = elcorner.P2
                            UpdP2.MinValue = 0
                            UpdP2.MaxValue = 1000
                            lblP1.Visibility = Windows.Visibility.Visible
                            lblP2.Visibility = Windows.Visibility.Visible
                            UpdP1.Visibility = Windows.Visibility.Visible
                            UpdP2.Visibility = Windows.Visibility.Visible
                            imgH1.Visibility = Windows.Visibility.Visible
                            imgH2.Visibility = Windows.Visibility.Visible

                        ' C016 uses two rows, width and height, each limited to 0 to 1000.
                        Case Is = "C016" 'cerniera
                            lblP1.Content = MLingua(105, "Width") 'width
                            UpdP1.Text = elcorner.P1
                            UpdP1.MinValue = 0
                            UpdP1.MaxValue = 1000
                            lblP2.Content = MLingua(106, "Height") 'height
                            UpdP2.Text = elcorner.P2
                            UpdP2.MinValue = 0
                            UpdP2.MaxValue = 1000
                            lblP1.Visibility = Windows.Visibility.Visible
                            lblP2.Visibility = Windows.Visibility.Visible
                            UpdP1.Visibility = Windows.Visibility.Visible
                            UpdP2.Visibility = Windows.Visibility.Visible
                            imgH1.Visibility = Windows.Visibility.Visible
                            imgH2.Visibility = Windows.Visibility.Visible

                        ' C017 and C018 share three rows, chamfer, step length and step height.
                        ' Each is held between 0.01 and 1000, so none of them can be stepped down
                        ' to zero.
                        Case Is = "C017", "C018" 'Spianatore
                            lblP1.Content = MLingua(108, "Chamfer") 'chamfer
                            UpdP1.Text = elcorner.P1
                            UpdP1.MinValue = 0.01
                            UpdP1.MaxValue = 1000
                            lblP2.Content = MLingua(109, "Step Lenght") 'Step Lenght
                            UpdP2.Text = elcorner.P2
                            UpdP2.MinValue = 0.01
                            UpdP2.MaxValue = 1000
                            lblP3.Content = MLingua(110, "Step Hight") 'Step Hight
                            UpdP3.Text = elcorner.P3
                            UpdP3.MinValue = 0.01
                            UpdP3.MaxValue = 1000
                            lblP1.Visibility = Windows.Visibility.Visible
                            lblP2.Visibility = Windows.Visibility.Visible
                            lblP3.Visibility = Windows.Visibility.Visible
                            UpdP1.Visibility = Windows.Visibility.Visible
                            UpdP2.Visibility = Windows.Visibility.Visible
                            UpdP3.Visibility = Windows.Visibility.Visible
                            imgH1.Visibility = Windows.Visibility.Visible
                            imgH2.Visibility = Windows.Visibility.Visible
                            imgH3.Visibility = Windows.Visibility.Visible


                        ' C019 extends the C001 layout. Row 1 is a whole-number count, and the
                        ' step size is split into X and Y rows by appending " X" and " Y" to the
                        ' same MLingua text.
                        Case Is = "C019" 'Royal
                            lblP1.Content = MLingua(37, "Steps") 'Steps
                            UpdP1.Text = elcorner.P1
                            UpdP1.UseIncrementOfUMProperty = False
                            UpdP1.StepValue = 1
                            lblP2.Content = MLingua(38, "Step size") & " X" 'Step size
                            UpdP2.Text = elcorner.P2
                            lblP3.Content = MLingua(38, "Step size") & " Y" 'Step size
                            UpdP3.Text = elcorner.P3
                            lblP1.Visibility = Windows.Visibility.Visible
                            lblP2.Visibility = Windows.Visibility.Visible
                            lblP3.Visibility = Windows.Visibility.Visible
                            UpdP1.Visibility = Windows.Visibility.Visible
                            UpdP2.Visibility = Windows.Visibility.Visible
                            UpdP3.Visibility = Windows.Visibility.Visible
                            imgH1.Visibility = Windows.Visibility.Visible
                            imgH2.Visibility = Windows.Visibility.Visible
                            imgH3.Visibility = Windows.Visibility.Visible

                        ' C020 uses two chamfer rows, X from P1 and Y from P2, both with unit
                        ' increments.
                        Case Is = "C020" 'ToD-S and ToD-D
                            lblP1.Content = MLingua(39, "Chamfer") & " X" 'chamfer
                            UpdP1.Text = elcorner.P1
                            UpdP1.UseIncrementOfUMProperty = True
                            lblP1.Visibility = Windows.Visibility.Visible
                            UpdP1.Visibility = Windows.Visibility.Visible
                            lblP2.Content = MLingua(39, "Chamfer") & " Y" 'chamfer
                            UpdP2.Text = elcorner.P2
                            UpdP2.UseIncrementOfUMProperty = True
                            lblP2.Visibility = Windows.Visibility.Visible
                            UpdP2.Visibility = Windows.Visibility.Visible
                            imgH1.Visibility = Windows.Visibility.Visible
                            imgH2.Visibility = Windows.Visibility.Visible

                        ' C021 uses three rows with unit increments: steps, radius X and radius Y.
                        ' The appended " X" and " Y" follow whatever text MLingua returns for key
                        ' 41.
                        Case Is = "C021" 'grip quadro
                            lblP1.Content = MLingua(40, "Steps")
                            UpdP1.Text = elcorner.P1
                            UpdP1.UseIncrementOfUMProperty = True
                            lblP2.Content = MLingua(41, "Radius X") & " X" 'Raggio
                            UpdP2.Text = elcorner.P2
                            UpdP2.UseIncrementOfUMProperty = True
                            lblP3.Content = MLingua(41, "Radius Y") & " Y" 'Raggio
                            UpdP3.Text = elcorner.P3
                            UpdP3.UseIncrementOfUMProperty = True
                            lblP1.Visibility = Windows.Visibility.Visible
                            lblP2.Visibility = Windows.Visibility.Visible
                            lblP3.Visibility = Windows.Visibility.Visible
                            UpdP1.Visibility = Windows.Visibility.Visible
                            UpdP2.Visibility = Windows.Visibility.Visible
                            UpdP3.Visibility = Windows.Visibility.Visible
                            imgH1.Visibility = Windows.Visibility.Visible
                            imgH2.Visibility = Windows.Visibility.Visible
                            imgH3.Visibility = Windows.Visibility.Visible

                        ' C022 uses two rows, radius X from P1 and radius Y from P2, with the
                        ' reset limits.
                        Case Is = "C022" 'grip rotondo
                            lblP1.Content = MLingua(42, "Radius") & " X" 'Raggio
                            UpdP1.Text = elcorner.P1
                            lblP1.Visibility = Windows.Visibility.Visible
                            UpdP1.Visibility = Windows.Visibility.Visible
                            lblP2.Content = MLingua(42, "Radius") & " Y" 'Raggio
                            UpdP2.Text = elcorner.P2
                            lblP2.Visibility = Windows.Visibility.Visible
                            UpdP2.Visibility = Windows.Visibility.Visible
                            imgH1.Visibility = Windows.Visibility.Visible
                            imgH2.Visibility = Windows.Visibility.Visible

                        ' C023 uses two radius rows, X and Y, under key 45, the key C006 and C007
                        ' use for their single radius.
                        Case Is = "C023" 'Cerniere
                            lblP1.Content = MLingua(45, "Radius") & " X" 'Raggio
                            UpdP1.Text = elcorner.P1
                            lblP1.Visibility = Windows.Visibility.Visible
                            UpdP1.Visibility = Windows.Visibility.Visible
                            lblP2.Content = MLingua(45, "Radius") & " Y" 'Raggio
                            UpdP2.Text = elcorner.P2
                            lblP2.Visibility = Windows.Visibility.Visible
                            UpdP2.Visibility = Windows.Visibility.Visible
                            imgH1.Visibility = Windows.Visibility.Visible
                            imgH2.Visibility = Windows.Visibility.Visible

                        ' C024 uses three rows: chamfer X, chamfer Y and the notch size in row 3,
                        ' which C008 and C009 keep in row 2.
                        Case Is = "C024" 'incisione D-S / D-D
                            lblP1.Content = MLingua(46, "Chamfer") & " X" 'chamfer
                            UpdP1.Text = elcorner.P1
                            lblP2.Content = MLingua(46, "Chamfer") & " Y" 'chamfer
                            UpdP2.Text = elcorner.P2
                            lblP3.Content = MLingua(47, "Notch Size") 'notch
                            UpdP3.Text = elcorner.P3
                            lblP1.Visibility = Windows.Visibility.Visible
                            lblP2.Visibility = Windows.Visibility.Visible
                            lblP3.Visibility = Windows.Visibility.Visible
                            UpdP1.Visibility = Windows.Visibility.Visible
                            UpdP2.Visibility = Windows.Visibility.Visible
                            UpdP3.Visibility = Windows.Visibility.Visible
                            imgH1.Visibility = Windows.Visibility.Visible
                            imgH2.Visibility = Windows.Visibility.Visible
                            imgH3.Visibility = Windows.Visibility.Visible

                    End Select
                End If

            End If
        Else
            ' A template without parameters shows no corner group, and the panel shows only the
            ' no-parameters label.
            grpCorners.Visibility = Windows.Visibility.Hidden
            lblNoPar.Visibility = Windows.Visibility.Visible
        End If

        'verifica se tutti i parametri delle corner sono identici
        If SelectedPassElements.Count = 1 AndAlso isCornerLike(SelectedPassElements(0)) Then
            ' Runs only when exactly one element is selected and it is corner-like. It looks at
            ' that selected element rather than pel. The option is enabled only when all four code
            ' boxes hold the same text. For example, C006 in all four boxes enables it, while
            ' C006, C006, empty, C006 does not. Four empty boxes also count as equal.
            If txtC1.Text = txtC2.Text And txtC1.Text = txtC3.Text And txtC1.Text = txtC4.Text Then
                chkAllCorner.IsEnabled = True
            Else
                ' When the codes differ, the option is also unchecked, so this check never leaves
                ' it checked while disabled.
                chkAllCorner.IsEnabled = False
                chkAllCorner.IsChecked = False
            End If
        End If

    End Sub


End Class
