' Startup code for the main window. It finds the settings folder, loads the settings file and two
' XML lists of standard sizes, then copies those values into the window's controls and layout.
' InizializeVariables fills PathSettings, VSettings, DefaultMatSizes and DefaultOpeningSizes.
' InitalizeAmbient reads all of them, so it must run afterwards. The four bulk-change button
' handlers each call one routine and then AggiornaInterfaccia, so the interface is refreshed after
' every change.
Imports System.Xml
Imports System.ComponentModel
Imports System.IO
Imports System.Timers
Imports _0_WPFLibrary
Imports System.Math
Imports System.Drawing.Printing
Imports System.Drawing.Text
Imports ClipperLib
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Threading
Imports System.Xml.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media.Effects
Imports VStudioClass
Imports MyTextBox
Imports pco
Imports Create.FunzioniGeneriche

Partial Public Class MainWindow
    Inherits Window
#Region "Member variables"

#Region "Caricamento file e inizializzazione variabili"
    ''' <summary>
    ''' Sets PathSettings before anything else, because every later file path is built from it.
    ''' Under a debugger it climbs three parent folders from the executable folder and appends
    ''' VirtualApplicationPath. For example, X\A\B\C becomes X\VirtualApplicationPath. Otherwise it
    ''' uses the executable folder itself.
    ''' </summary>
    Private Sub InizializeVariables()
        If Debugger.IsAttached Then
            PathSettings = Directory.GetParent(Directory.GetParent(Directory.GetParent(My.Application.Info.DirectoryPath).FullName).FullName).FullName
            PathSettings &= "\VirtualApplicationPath"
        Else
            PathSettings = My.Application.Info.DirectoryPath
        End If

        ' If the folder structure check fails, End stops the whole process at once. No later
        ' initialisation runs and no window close events are raised.
        If Not Vstudioclass.BackupFiles.CheckFilesStructure(PathSettings) Then
            End
        End If

        ' Settings come from settings\settings.xml under PathSettings. InitalizeAmbient depends on
        ' VSettings, so it must not run before this line.
        VSettings = new Vstudioclass.Setting(PathSettings & "\settings\settings.xml")

        ' Both size lists are loaded only after PathSettings is set, because their file paths are
        ' built from it.
        LoadDefMatSizes()
        LoadDefOpeningSizes()
        ' Sets only the interval and the handler. Calling this method twice would attach timerTick
        ' twice, and each tick would then run it twice.
        tmrResize.Interval = TimeSpan.FromMilliseconds(500)
        AddHandler tmrResize.Tick, AddressOf timerTick
    End Sub

    ''' <summary>
    ''' Each MatSizes element in DefaultMats.xml becomes one DefaultSizes entry. Val reads the
    ''' leading number and always uses a dot as the decimal separator, whatever the culture. For
    ''' example, Val("500.5") is 500.5 and Val("abc") is 0.
    ''' </summary>
    Private Sub LoadDefMatSizes()
        Try
            ' The list is cleared before loading. If the file is missing or malformed, the
            ' exception skips the assignment below and the list stays empty.
            DefaultMatSizes.Clear()

            Dim xmlValues As XDocument = XDocument.Load(PathSettings & "\DefaultMats.xml")
            ' Element returns Nothing when a child element is absent, and reading .Value on it
            ' throws. One incomplete entry therefore aborts the whole load, shows the message and
            ' leaves the list empty.
            DefaultMatSizes = (From mats In xmlValues.Descendants("MatSizes")
                               Select New DefaultSizes With {
                                                        .Description = mats.Element("Description").Value,
                                                        .SizeX = Val(mats.Element("SizeX").Value),
                                                        .SizeY = Val(mats.Element("SizeY").Value),
                                                        .Um = mats.Element("Um").Value,
                                                        .IsDefault = mats.Element("IsDefault").Value
                                                   }).ToList()

            ' Sizes are converted in place, each using the unit stored in its own Um field. After
            ' this loop the entries no longer hold the raw numbers from the file.
            For Each dmas As DefaultSizes In DefaultMatSizes
                dmas.SizeX = ConvertUM(dmas.Um, dmas.SizeX)
                dmas.SizeY = ConvertUM(dmas.Um, dmas.SizeY)
            Next
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Works the same way as LoadDefMatSizes but reads DefaultOpenings.xml. That file must also use
    ''' MatSizes as the element name, because that is the name the query looks for.
    ''' </summary>
    Private Sub LoadDefOpeningSizes()
        Try
            DefaultOpeningSizes.Clear()

            ' A load failure here leaves DefaultOpeningSizes empty. The mat list is independent
            ' and is not affected.
            Dim xmlValues As XDocument = XDocument.Load(PathSettings & "\DefaultOpenings.xml")
            DefaultOpeningSizes = (From mats In xmlValues.Descendants("MatSizes")
                               Select New DefaultSizes With {
                                                        .Description = mats.Element("Description").Value,
                                                        .SizeX = Val(mats.Element("SizeX").Value),
                                                        .SizeY = Val(mats.Element("SizeY").Value),
                                                        .Um = mats.Element("Um").Value,
                                                        .IsDefault = mats.Element("IsDefault").Value
                                                   }).ToList()

            For Each dmas As DefaultSizes In DefaultOpeningSizes
                dmas.SizeX = ConvertUM(dmas.Um, dmas.SizeX)
                dmas.SizeY = ConvertUM(dmas.Um, dmas.SizeY)
            Next
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Pushes the loaded settings into the custom controls, combo boxes, toggle buttons, layer
    ''' canvases and layer rows. It reads VSettings and both size lists, so InizializeVariables must
    ''' have run first.
    ''' </summary>
    Private Sub InitalizeAmbient()
        UserControl1.UM = VSettings.UM
        UserControl1.UMIncrement = VSettings.UpDownIncrement
        UserControl1.FormatSt = VSettings.FormatString

        PowerTextBox.UM = VSettings.UM
        PowerTextBox.FormatSt = VSettings.FormatString

        PowerTextBox.AutoEnter = VSettings.AutoEnter
        UserControl1.AutoEnter = VSettings.AutoEnter
        F000.ConvertFact = VSettings.ConvertFactor

        'Carica le dimensioni standard delle lastre
        cboDefMatSize.Text = "Standard Sizes"
        cboDefOpenSizes.Text = "Standard Sizes"
        cboDefMatSize.Items.Clear()
        ' Every description goes into the combo. Each entry flagged IsDefault overwrites the mat
        ' width and height, so if several entries are flagged, the last one in file order wins.
        For Each mats As DefaultSizes In DefaultMatSizes
            cboDefMatSize.Items.Add(mats.Description)
            If mats.IsDefault Then
                updMatW.Text = mats.SizeX
                updMatH.Text = mats.SizeY
            End If
        Next
        ' The fallback to the first entry relies on updMatW starting with empty text. If
        ' DefaultMatSizes is empty, for example after a failed load, DefaultMatSizes(0) throws,
        ' and nothing in this method catches it.
        If updMatW.Text = "" Then
            updMatW.Text = DefaultMatSizes(0).SizeX
            updMatH.Text = DefaultMatSizes(0).SizeY
        End If
        ' CalcolaCanvasSize runs before the Passepartout is built. The Passepartout receives the
        ' width and height as the text currently shown in updMatW and updMatH.
        CalcolaCanvasSize()
        MyPassP = New Passepartout(updMatW.Text, updMatH.Text)
        MyPassP.MyCanvas = CanvasPP

        ' The opening combo is filled with descriptions only. No default opening size is applied
        ' to the opening fields here.
        For Each mats As DefaultSizes In DefaultOpeningSizes
            cboDefOpenSizes.Items.Add(mats.Description)
        Next

        'Carica i parametri di default

        cmdSnapToBorder.IsChecked = VSettings.SnapToBorder
        cmdAutoSize.IsChecked = VSettings.DynamicOutside
        cmdLabel.IsChecked = VSettings.ShowPelLabel
        cmdAutoZI.IsChecked = VSettings.AutoZIndex
        cmdFillMode.IsChecked = VSettings.FillMode

        ' The check ignores case, so "c" or "C" turns the toggle on. Any other value, including an
        ' empty string, turns it off.
        If VSettings.SelectionMode.ToUpper = "C" Then
            cmdCont.IsChecked = True
        Else
            cmdCont.IsChecked = False
        End If
        ' The four borders are shown with the same FormatString the custom controls received
        ' above, so the display stays consistent.
        updBottomB.Text = Format(VSettings.BottomBorder, VSettings.FormatString)
        updTopB.Text = Format(VSettings.TopBorder, VSettings.FormatString)
        updLeftB.Text = Format(VSettings.LeftBorder, VSettings.FormatString)
        updRightB.Text = Format(VSettings.RightBorder, VSettings.FormatString)

        'Inizializza lo sfondo
        canP1.Width = canP1.ActualWidth
        ' All ten layer canvases copy canP1's ActualWidth and ActualHeight. In WPF these are 0
        ' until a layout pass has run, so this only gives real sizes if it is called after the
        ' window has been laid out.
        canP1.Height = canP1.ActualHeight
        canP2.Width = canP1.ActualWidth
        canP2.Height = canP1.ActualHeight
        canP3.Width = canP1.ActualWidth
        canP3.Height = canP1.ActualHeight
        canP4.Width = canP1.ActualWidth
        canP4.Height = canP1.ActualHeight
        canP5.Width = canP1.ActualWidth
        canP5.Height = canP1.ActualHeight
        canP6.Width = canP1.ActualWidth
        canP6.Height = canP1.ActualHeight
        canP7.Width = canP1.ActualWidth
        canP7.Height = canP1.ActualHeight
        canP8.Width = canP1.ActualWidth
        canP8.Height = canP1.ActualHeight
        canP9.Width = canP1.ActualWidth
        canP9.Height = canP1.ActualHeight
        canP10.Width = canP1.ActualWidth
        canP10.Height = canP1.ActualHeight

        ' The comparison ignores case. With "TOP", the top position fields are shown and the
        ' bottom ones hidden; any other value does the reverse. Hidden, unlike Collapsed, keeps
        ' each field's space in the layout.
        If VSettings.ReferencedLayer.ToUpper = "TOP" Then
            cmdReferencedLayer.IsChecked = True

            updPosXBottom.Visibility = Visibility.Hidden
            updPosYBottom.Visibility = Visibility.Hidden
            updPosUBottom.Visibility = Visibility.Hidden
            updPosRBottom.Visibility = Visibility.Hidden
            updPosX.Visibility = Visibility.Visible
            updPosY.Visibility = Visibility.Visible
            updPosU.Visibility = Visibility.Visible
            updPosR.Visibility = Visibility.Visible
        Else
            cmdReferencedLayer.IsChecked = False

            updPosXBottom.Visibility = Visibility.Visible
            updPosYBottom.Visibility = Visibility.Visible
            updPosUBottom.Visibility = Visibility.Visible
            updPosRBottom.Visibility = Visibility.Visible
            updPosX.Visibility = Visibility.Hidden
            updPosY.Visibility = Visibility.Hidden
            updPosU.Visibility = Visibility.Hidden
            updPosR.Visibility = Visibility.Hidden
        End If

        chkTextInternal.IsChecked = VSettings.TextCutInternal

        ' The selection-changed handler is called directly with Nothing as its event args, so it
        ' must cope with e being Nothing. It runs before a font index is chosen, so whatever it
        ' does to cboTextFont happens first.
        cboFontFamily.SelectedIndex = VSettings.DefFontFamily
        cboFontFamily_SelectionChanged(cboFontFamily, Nothing)

        ' Only family values 0, 1 and 2 pick a stored font index. Any other value leaves
        ' cboTextFont as the handler left it.
        If VSettings.DefFontFamily = 0 Then
            cboTextFont.SelectedIndex = VSettings.DefTTFFont
        End If
        If VSettings.DefFontFamily = 1 Then
            cboTextFont.SelectedIndex = VSettings.DefVFont
        End If
        If VSettings.DefFontFamily = 2 Then
            cboTextFont.SelectedIndex = VSettings.DefSLFont
        End If

        'Carica il default della larghezza massima delle lastre
        updMatH.MaxValue = ConvertUM("mm", 5000)
        ' The upper limit is 5000 mm converted into the current unit. The same limit applies to
        ' mat and opening width and height.
        updMatW.MaxValue = ConvertUM("mm", 5000)
        updOpeningH.MaxValue = ConvertUM("mm", 5000)
        updOpeningW.MaxValue = ConvertUM("mm", 5000)

        'Se il metodo di aggiornamento dei layer è invertito scambia le zone
        Dim oldTop As Integer
        ' The six temporaries hold one row's top margins before they are overwritten. They are
        ' Integer, so each Double Margin.Top is rounded when stored, and the swapped row gets the
        ' rounded value.
        Dim oldTop2 As Integer
        Dim oldTop3 As Integer
        Dim oldTop4 As Integer
        Dim oldTop5 As Integer
        Dim oldTop6 As Integer

        ' With ReversedLayer on, the rows' top margins are swapped pairwise: 1 with 9, 2 with 8, 3
        ' with 7 and 4 with 6. Row 5 stays where it is, so the rows appear in reverse order. Only
        ' Top changes; Left, Right and Bottom are kept.
        If VSettings.ReversedLayer Then
            oldTop = chkL1.Margin.Top
            oldTop2 = txtL1.Margin.Top
            oldTop3 = updL1.Margin.Top
            oldTop4 = cboL1.Margin.Top
            oldTop5 = cmdL1.Margin.Top
            oldTop6 = imgL1.Margin.Top

            chkL1.Margin = New Thickness(chkL1.Margin.Left, chkL9.Margin.Top, chkL1.Margin.Right, chkL1.Margin.Bottom)
            txtL1.Margin = New Thickness(txtL1.Margin.Left, txtL9.Margin.Top, txtL1.Margin.Right, txtL1.Margin.Bottom)
            updL1.Margin = New Thickness(updL1.Margin.Left, updL9.Margin.Top, updL1.Margin.Right, updL1.Margin.Bottom)
            cboL1.Margin = New Thickness(cboL1.Margin.Left, cboL9.Margin.Top, cboL1.Margin.Right, cboL1.Margin.Bottom)
            cmdL1.Margin = New Thickness(cmdL1.Margin.Left, cmdL9.Margin.Top, cmdL1.Margin.Right, cmdL1.Margin.Bottom)
            imgL1.Margin = New Thickness(imgL1.Margin.Left, imgL9.Margin.Top, imgL1.Margin.Right, imgL1.Margin.Bottom)

            chkL9.Margin = New Thickness(chkL9.Margin.Left, oldTop, chkL9.Margin.Right, chkL9.Margin.Bottom)
            txtL9.Margin = New Thickness(txtL9.Margin.Left, oldtop2, txtL9.Margin.Right, txtL9.Margin.Bottom)
            updL9.Margin = New Thickness(updL9.Margin.Left, oldtop3, updL9.Margin.Right, updL9.Margin.Bottom)
            cboL9.Margin = New Thickness(cboL9.Margin.Left, oldtop4, cboL9.Margin.Right, cboL9.Margin.Bottom)
            cmdL9.Margin = New Thickness(cmdL9.Margin.Left, oldtop5, cmdL9.Margin.Right, cmdL9.Margin.Bottom)
            imgL9.Margin = New Thickness(imgL9.Margin.Left, oldtop6, imgL9.Margin.Right, imgL9.Margin.Bottom)

            ' The internal and external text labels get fixed margins that match the reversed row
            ' order. Their positions in the normal layout are left untouched.
            lblTextInt.Margin = New Thickness(75, 254, 0, 0)
            lblTextExt.Margin = New Thickness(75, 222, 0, 0)

            oldTop = chkL2.Margin.Top
            oldtop2 = txtL2.Margin.Top
            oldtop3 = updL2.Margin.Top
            oldtop4 = cboL2.Margin.Top
            oldtop5 = cmdL2.Margin.Top
            oldtop6 = imgL2.Margin.Top

            chkL2.Margin = New Thickness(chkL2.Margin.Left, chkL8.Margin.Top, chkL2.Margin.Right, chkL2.Margin.Bottom)
            txtL2.Margin = New Thickness(txtL2.Margin.Left, txtL8.Margin.Top, txtL2.Margin.Right, txtL2.Margin.Bottom)
            updL2.Margin = New Thickness(updL2.Margin.Left, updL8.Margin.Top, updL2.Margin.Right, updL2.Margin.Bottom)
            cboL2.Margin = New Thickness(cboL2.Margin.Left, cboL8.Margin.Top, cboL2.Margin.Right, cboL2.Margin.Bottom)
            cmdL2.Margin = New Thickness(cmdL2.Margin.Left, cmdL8.Margin.Top, cmdL2.Margin.Right, cmdL2.Margin.Bottom)
            imgL2.Margin = New Thickness(imgL2.Margin.Left, imgL8.Margin.Top, imgL2.Margin.Right, imgL2.Margin.Bottom)

            chkL8.Margin = New Thickness(chkL8.Margin.Left, oldtop, chkL8.Margin.Right, chkL8.Margin.Bottom)
            txtL8.Margin = New Thickness(txtL8.Margin.Left, oldtop2, txtL8.Margin.Right, txtL8.Margin.Bottom)
            updL8.Margin = New Thickness(updL8.Margin.Left, oldtop3, updL8.Margin.Right, updL8.Margin.Bottom)
            cboL8.Margin = New Thickness(cboL8.Margin.Left, oldtop4, cboL8.Margin.Right, cboL8.Margin.Bottom)
            cmdL8.Margin = New Thickness(cmdL8.Margin.Left, oldtop5, cmdL8.Margin.Right, cmdL8.Margin.Bottom)
            imgL8.Margin = New Thickness(imgL8.Margin.Left, oldtop6, imgL8.Margin.Right, imgL8.Margin.Bottom)

            oldTop = chkL3.Margin.Top
            oldtop2 = txtL3.Margin.Top
            oldtop3 = updL3.Margin.Top
            oldtop4 = cboL3.Margin.Top
            oldtop5 = cmdL3.Margin.Top
            oldtop6 = imgL3.Margin.Top

            chkL3.Margin = New Thickness(chkL3.Margin.Left, chkL7.Margin.Top, chkL3.Margin.Right, chkL3.Margin.Bottom)
            txtL3.Margin = New Thickness(txtL3.Margin.Left, txtL7.Margin.Top, txtL3.Margin.Right, txtL3.Margin.Bottom)
            updL3.Margin = New Thickness(updL3.Margin.Left, updL7.Margin.Top, updL3.Margin.Right, updL3.Margin.Bottom)
            cboL3.Margin = New Thickness(cboL3.Margin.Left, cboL7.Margin.Top, cboL3.Margin.Right, cboL3.Margin.Bottom)
            cmdL3.Margin = New Thickness(cmdL3.Margin.Left, cmdL7.Margin.Top, cmdL3.Margin.Right, cmdL3.Margin.Bottom)
            imgL3.Margin = New Thickness(imgL3.Margin.Left, imgL7.Margin.Top, imgL3.Margin.Right, imgL3.Margin.Bottom)

            chkL7.Margin = New Thickness(chkL7.Margin.Left, oldtop, chkL7.Margin.Right, chkL7.Margin.Bottom)
            txtL7.Margin = New Thickness(txtL7.Margin.Left, oldtop2, txtL7.Margin.Right, txtL7.Margin.Bottom)
            updL7.Margin = New Thickness(updL7.Margin.Left, oldtop3, updL7.Margin.Right, updL7.Margin.Bottom)
            cboL7.Margin = New Thickness(cboL7.Margin.Left, oldtop4, cboL7.Margin.Right, cboL7.Margin.Bottom)
            cmdL7.Margin = New Thickness(cmdL7.Margin.Left, oldtop5, cmdL7.Margin.Right, cmdL7.Margin.Bottom)
            imgL7.Margin = New Thickness(imgL7.Margin.Left, oldtop6, imgL7.Margin.Right, imgL7.Margin.Bottom)

            oldTop = chkL4.Margin.Top
            oldtop2 = txtL4.Margin.Top
            oldtop3 = updL4.Margin.Top
            oldtop4 = cboL4.Margin.Top
            oldtop5 = cmdL4.Margin.Top
            oldtop6 = imgL4.Margin.Top

            chkL4.Margin = New Thickness(chkL4.Margin.Left, chkL6.Margin.Top, chkL4.Margin.Right, chkL4.Margin.Bottom)
            txtL4.Margin = New Thickness(txtL4.Margin.Left, txtL6.Margin.Top, txtL4.Margin.Right, txtL4.Margin.Bottom)
            updL4.Margin = New Thickness(updL4.Margin.Left, updL6.Margin.Top, updL4.Margin.Right, updL4.Margin.Bottom)
            cboL4.Margin = New Thickness(cboL4.Margin.Left, cboL6.Margin.Top, cboL4.Margin.Right, cboL4.Margin.Bottom)
            cmdL4.Margin = New Thickness(cmdL4.Margin.Left, cmdL6.Margin.Top, cmdL4.Margin.Right, cmdL4.Margin.Bottom)
            imgL4.Margin = New Thickness(imgL4.Margin.Left, imgL6.Margin.Top, imgL4.Margin.Right, imgL4.Margin.Bottom)

            chkL6.Margin = New Thickness(chkL6.Margin.Left, oldtop, chkL6.Margin.Right, chkL6.Margin.Bottom)
            txtL6.Margin = New Thickness(txtL6.Margin.Left, oldtop2, txtL6.Margin.Right, txtL6.Margin.Bottom)
            updL6.Margin = New Thickness(updL6.Margin.Left, oldtop3, updL6.Margin.Right, updL6.Margin.Bottom)
            cboL6.Margin = New Thickness(cboL6.Margin.Left, oldtop4, cboL6.Margin.Right, cboL6.Margin.Bottom)
            cmdL6.Margin = New Thickness(cmdL6.Margin.Left, oldtop5, cmdL6.Margin.Right, cmdL6.Margin.Bottom)
            imgL6.Margin = New Thickness(imgL6.Margin.Left, oldtop6, imgL6.Margin.Right, imgL6.Margin.Bottom)
        End If

        ' All nine transparency sliders share one maximum taken from the settings.
        sldTL1.Maximum = VSettings.MaxTransparency
        sldTL2.Maximum = VSettings.MaxTransparency
        sldTL3.Maximum = VSettings.MaxTransparency
        sldTL4.Maximum = VSettings.MaxTransparency
        sldTL5.Maximum = VSettings.MaxTransparency
        sldTL6.Maximum = VSettings.MaxTransparency
        sldTL7.Maximum = VSettings.MaxTransparency
        sldTL8.Maximum = VSettings.MaxTransparency
        sldTL9.Maximum = VSettings.MaxTransparency

        ' Gives the cut button a white outer glow at 0.9 opacity with size 6.
        Dim da As OuterGlowBitmapEffect = New OuterGlowBitmapEffect
        Dim cc As ColorConverter = New ColorConverter
        da.GlowColor = Colors.White
        da.Opacity = 0.9
        da.GlowSize = 6
        cmdCut.BitmapEffect = da

        ' The comparison is case-sensitive, so the LifeSaver menu stays visible only when Pos is
        ' exactly "LifeSaver". Collapsed also frees the menu's layout space.
        If VSettings.Pos <> "LifeSaver" Then
            mnuLifeSaver.Visibility = Visibility.Collapsed
        End If

    End Sub

#End Region

    ''' <summary>
    ''' Runs the template bulk change and then refreshes the interface, so the controls show the new
    ''' state.
    ''' </summary>
    Private Sub cmdChangeTemplateMulti_Click(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs) Handles cmdChangeTemplateMulti.Click
        changeTemplateMulti()
        AggiornaInterfaccia()
    End Sub

    ''' <summary>
    ''' Runs the dimension bulk change and then refreshes the interface in the same order.
    ''' </summary>
    Private Sub cmdChangeDimensionMulti_Click(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs) Handles cmdChangeDimensionMulti.Click
        changeDimensionsMulti()
        AggiornaInterfaccia()
    End Sub

    ''' <summary>
    ''' Runs the tool bulk change and then refreshes the interface in the same order.
    ''' </summary>
    Private Sub cmdChangeToolMulti_Click(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs) Handles cmdChangeToolMulti.Click
        changeToolsMulti()
        AggiornaInterfaccia()
    End Sub

    ''' <summary>
    ''' Runs the cut-property bulk change and then refreshes the interface in the same order.
    ''' </summary>
    Private Sub cmdChangeCutPropertyMulti_Click(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs) Handles cmdChangeCutPropertyMulti.Click
        ChangeCutPropertyMulti()
        AggiornaInterfaccia()
    End Sub

#End Region

End Class
