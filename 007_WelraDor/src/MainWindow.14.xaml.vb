' Keeps the IC settings panel and the MyICSettings object in step, and shows context help pictures
' for the machine setup fields. AggiornaInterfacciaICSettings copies the stored values into the
' controls. SalvaSettingsIC reads them back and persists them with WriteToXml. Each tool image
' keeps its tool code in Tag, and SalvaSettingsIC reads the tool codes only from those Tags. The
' cmdIC..._Click handlers open a SceltaTooldet dialog for one cut type and, when a tool is picked,
' rewrite that image's icon, tooltip and Tag, while the GotFocus handlers load a picture into
' imgHelp, imgHelp2 or imgHelp3 and the shared LostFocus handlers blank those pictures again.
Imports System.ComponentModel
Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading
Imports VStudioClass
Imports System.IO.Ports
Imports System.Security.Cryptography

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Fills the IC settings controls from MyICSettings; it is the inverse of SalvaSettingsIC, so a
    ''' field added to one should be added to the other.
    ''' </summary>
    Private Sub AggiornaInterfacciaICSettings()
        updICSearchSpeed.Text = MyICSettings.SearchSpeed
        updICSearchSpeedNext.Text = MyICSettings.SearchSpeedNext
        txtICExtSoftPath.Text = MyICSettings.ExternalSoftwarePath
        chkICSingleClick.IsChecked = MyICSettings.SelectionWithClick
        ' Precision is compared in upper case, so "m" and "M" both select Medium; any other value
        ' checks no radio button here and leaves the group as it was.
        Select Case MyICSettings.Precision.ToUpper
            Case "S"
                rdbICSmall.IsChecked = True
            Case "M"
                rdbICMedium.IsChecked = True
            Case "L"
                rdbICLarge.IsChecked = True
        End Select
        ' Only "C" (in any case) means contains; every other value, including an empty string,
        ' falls back to intersects.
        If MyICSettings.ContainsOIntersect.ToUpper = "C" Then
            'contains
            rdbICContains.IsChecked = True
        Else
            'intersects
            rdbICInteresct.IsChecked = True
        End If

        updPosFoglioX.Text = MyICSettings.PosizioneFoglioX
        updPosFoglioY.Text = MyICSettings.PosizioneFoglioY
        updPosFoglioX2.Text = MyICSettings.PosizioneFoglioX2
        updPosFoglioY2.Text = MyICSettings.PosizioneFoglioY2

        ' Each tool gets three views of the same code: an icon file named by GetToolIconName under
        ' /images, a tooltip of the form "code - description", and the bare code in Tag, which is
        ' what SalvaSettingsIC stores back.
        imgICCut.Source = New BitmapImage(New Uri("/images/" & Utility.GetToolIconName(MyICSettings.CutTool) & ".ico", UriKind.Relative))
        imgICCut.ToolTip = MyICSettings.CutTool & " - " & Utility.getToolDescriptionByCode(MyICSettings.CutTool)
        imgICCut.Tag = MyICSettings.CutTool

        imgICHalfCut.Source = New BitmapImage(New Uri("/images/" & Utility.GetToolIconName(MyICSettings.HalfCutTool) & ".ico", UriKind.Relative))
        imgICHalfCut.ToolTip = MyICSettings.HalfCutTool & " - " & Utility.getToolDescriptionByCode(MyICSettings.HalfCutTool)
        imgICHalfCut.Tag = MyICSettings.HalfCutTool

        imgICInnerCut.Source = New BitmapImage(New Uri("/images/" & Utility.GetToolIconName(MyICSettings.InnerCutTool) & ".ico", UriKind.Relative))
        imgICInnerCut.ToolTip = MyICSettings.InnerCutTool & " - " & Utility.getToolDescriptionByCode(MyICSettings.InnerCutTool)
        imgICInnerCut.Tag = MyICSettings.InnerCutTool

        imgICCreasing.Source = New BitmapImage(New Uri("/images/" & Utility.GetToolIconName(MyICSettings.CreasingTool) & ".ico", UriKind.Relative))
        imgICCreasing.ToolTip = MyICSettings.CreasingTool & " - " & Utility.getToolDescriptionByCode(MyICSettings.CreasingTool)
        imgICCreasing.Tag = MyICSettings.CreasingTool

        imgICDecor.Source = New BitmapImage(New Uri("/images/" & Utility.GetToolIconName(MyICSettings.DecorTool) & ".ico", UriKind.Relative))
        imgICDecor.ToolTip = MyICSettings.DecorTool & " - " & Utility.getToolDescriptionByCode(MyICSettings.DecorTool)
        imgICDecor.Tag = MyICSettings.DecorTool

        imgICPerforating.Source = New BitmapImage(New Uri("/images/" & Utility.GetToolIconName(MyICSettings.PerforatingCutTool) & ".ico", UriKind.Relative))
        imgICPerforating.ToolTip = MyICSettings.PerforatingCutTool & " - " & Utility.getToolDescriptionByCode(MyICSettings.PerforatingCutTool)
        imgICPerforating.Tag = MyICSettings.PerforatingCutTool

        imgICVCut.Source = New BitmapImage(New Uri("/images/" & Utility.GetToolIconName(MyICSettings.VCutTool) & ".ico", UriKind.Relative))
        imgICVCut.ToolTip = MyICSettings.VCutTool & " - " & Utility.getToolDescriptionByCode(MyICSettings.VCutTool)
        imgICVCut.Tag = MyICSettings.VCutTool

        imgICOsccillating.Source = New BitmapImage(New Uri("/images/" & Utility.GetToolIconName(MyICSettings.OscillatingCutTool) & ".ico", UriKind.Relative))
        imgICOsccillating.ToolTip = MyICSettings.OscillatingCutTool & " - " & Utility.getToolDescriptionByCode(MyICSettings.OscillatingCutTool)
        imgICOsccillating.Tag = MyICSettings.OscillatingCutTool

        imgICReverse.Source = New BitmapImage(New Uri("/images/" & Utility.GetToolIconName(MyICSettings.ReverseCutTool) & ".ico", UriKind.Relative))
        imgICReverse.ToolTip = MyICSettings.ReverseCutTool & " - " & Utility.getToolDescriptionByCode(MyICSettings.ReverseCutTool)
        imgICReverse.Tag = MyICSettings.ReverseCutTool

        imgICDebossing.Source = New BitmapImage(New Uri("/images/" & Utility.GetToolIconName(MyICSettings.DebossingTool) & ".ico", UriKind.Relative))
        imgICDebossing.ToolTip = MyICSettings.DebossingTool & " - " & Utility.getToolDescriptionByCode(MyICSettings.DebossingTool)
        imgICDebossing.Tag = MyICSettings.DebossingTool

        imgICBevel.Source = New BitmapImage(New Uri("/images/" & Utility.GetToolIconName(MyICSettings.BevelCutTool) & ".ico", UriKind.Relative))
        imgICBevel.ToolTip = MyICSettings.BevelCutTool & " - " & Utility.getToolDescriptionByCode(MyICSettings.BevelCutTool)
        imgICBevel.Tag = MyICSettings.BevelCutTool

        imgICKiss.Source = New BitmapImage(New Uri("/images/" & Utility.GetToolIconName(MyICSettings.KissCutTool) & ".ico", UriKind.Relative))
        imgICKiss.ToolTip = MyICSettings.KissCutTool & " - " & Utility.getToolDescriptionByCode(MyICSettings.KissCutTool)
        imgICKiss.Tag = MyICSettings.KissCutTool

        imgICDrop.Source = New BitmapImage(New Uri("/images/" & Utility.GetToolIconName(MyICSettings.DropTool) & ".ico", UriKind.Relative))
        imgICDrop.ToolTip = MyICSettings.DropTool & " - " & Utility.getToolDescriptionByCode(MyICSettings.DropTool)
        imgICDrop.Tag = MyICSettings.DropTool

        ' Both flags are Boolean, while IsChecked is a nullable Boolean, so the check boxes show
        ' only checked or unchecked from here.
        chkCutAfterReading.IsChecked = MyICSettings.CutAfterReading
        chkAutoStartReading.IsChecked = MyICSettings.AutoStartReading
    End Sub
    ''' <summary>
    ''' Copies the panel back into MyICSettings and writes it to XML; the tool codes come from the
    ''' image Tags set by AggiornaInterfacciaICSettings or by the pick handlers, not from the
    ''' tooltips.
    ''' </summary>
    Private Sub SalvaSettingsIC()

        MyICSettings.SearchSpeed = updICSearchSpeed.Text
        MyICSettings.SearchSpeedNext = updICSearchSpeedNext.Text
        MyICSettings.ExternalSoftwarePath = txtICExtSoftPath.Text
        ' If none of the three precision radios is checked, Precision keeps its previous value,
        ' because each line only assigns when its own button is on.
        If rdbICSmall.IsChecked Then MyICSettings.Precision = "S"
        If rdbICMedium.IsChecked Then MyICSettings.Precision = "M"
        If rdbICLarge.IsChecked Then MyICSettings.Precision = "L"
        ' Unlike Precision, this always assigns: "C" when Contains is checked, otherwise "I", so a
        ' load followed by a save turns any unknown stored value into "I".
        If rdbICContains.IsChecked Then MyICSettings.ContainsOIntersect = "C" Else MyICSettings.ContainsOIntersect = "I"
        ' IsChecked is nullable; a null value goes to the Else branch and is saved as False.
        If chkICSingleClick.IsChecked Then MyICSettings.SelectionWithClick = True Else MyICSettings.SelectionWithClick = False

        MyICSettings.PosizioneFoglioX = updPosFoglioX.Text
        MyICSettings.PosizioneFoglioY = updPosFoglioY.Text
        MyICSettings.PosizioneFoglioX2 = updPosFoglioX2.Text
        MyICSettings.PosizioneFoglioY2 = updPosFoglioY2.Text

        ' Tag is an Object, so each assignment converts it at run time to the type of the
        ' MyICSettings property.
        MyICSettings.CutTool = imgICCut.Tag
        MyICSettings.HalfCutTool = imgICHalfCut.Tag
        MyICSettings.InnerCutTool = imgICInnerCut.Tag
        MyICSettings.CreasingTool = imgICCreasing.Tag
        MyICSettings.DecorTool = imgICDecor.Tag
        MyICSettings.PerforatingCutTool = imgICPerforating.Tag
        MyICSettings.VCutTool = imgICVCut.Tag
        MyICSettings.OscillatingCutTool = imgICOsccillating.Tag
        MyICSettings.ReverseCutTool = imgICReverse.Tag
        MyICSettings.DebossingTool = imgICDebossing.Tag
        MyICSettings.BevelCutTool = imgICBevel.Tag
        MyICSettings.KissCutTool = imgICKiss.Tag
        MyICSettings.DropTool = imgICDrop.Tag

        ' These two lines convert the nullable IsChecked value to the Boolean properties at run
        ' time.
        MyICSettings.CutAfterReading = chkCutAfterReading.IsChecked
        MyICSettings.AutoStartReading = chkAutoStartReading.IsChecked

        ' Nothing reaches disk until WriteToXml runs, so the in-memory settings and the file
        ' differ until this line.
        MyICSettings.WriteToXml()
    End Sub

    ''' <summary>
    ''' Lets the user pick the cut tool; the handlers below follow the same pattern and differ only
    ''' in the TipoDiTaglio number and the target image control.
    ''' </summary>
    Private Sub cmdICCut_Click(sender As Object, e As RoutedEventArgs) Handles cmdICCut.Click
        Dim cb As New SceltaTooldet
        ' 0 is the cut type passed to the dialog for plain cut; the siblings use 7, 6, 4, 3, 8, 9,
        ' 10, 1 and 5.
        cb.TipoDiTaglio = 0
        ' The current tooltip text, of the form "code - description", is handed to the dialog as
        ' the old tool, and a missing tooltip becomes an empty string.
        cb.OldTool = imgICCut.ToolTip
        If cb.OldTool Is Nothing Then cb.OldTool = ""
        If cb.TipoDiTaglio = "" Then Exit Sub
        cb.ShowDialog()
        ' An empty ChosenCode means no tool was picked, and then the icon, tooltip and Tag all
        ' stay as they were.
        If cb.ChosenCode <> "" Then
            imgICCut.Source = New BitmapImage(New Uri("/images/" & Utility.GetToolIconName(cb.ChosenCode) & ".ico", UriKind.Relative))
            ' Description may already start with "code - "; the Replace strips that prefix so it
            ' is not doubled, e.g. code "A" with description "A - Blade" gives "A - Blade" instead
            ' of "A - A - Blade".
            imgICCut.ToolTip = cb.ChosenCode & " - " & cb.Description.Replace(cb.ChosenCode & " - ", "").Trim
            ' Tag must be updated together with the icon and tooltip, because SalvaSettingsIC
            ' saves only the Tag.
            imgICCut.Tag = cb.ChosenCode
        End If
    End Sub
    ''' <summary>
    ''' Half-cut picker, dialog cut type 7; same flow as cmdICCut_Click.
    ''' </summary>
    Private Sub cmdICHalfCut_Click(sender As Object, e As RoutedEventArgs) Handles cmdICHalfCut.Click
        Dim cb As New SceltaTooldet
        cb.TipoDiTaglio = 7
        cb.OldTool = imgICHalfCut.ToolTip
        If cb.OldTool Is Nothing Then cb.OldTool = ""
        If cb.TipoDiTaglio = "" Then Exit Sub
        cb.ShowDialog()
        If cb.ChosenCode <> "" Then
            imgICHalfCut.Source = New BitmapImage(New Uri("/images/" & Utility.GetToolIconName(cb.ChosenCode) & ".ico", UriKind.Relative))
            imgICHalfCut.ToolTip = cb.ChosenCode & " - " & cb.Description.Replace(cb.ChosenCode & " - ", "").Trim
            imgICHalfCut.Tag = cb.ChosenCode
        End If
    End Sub
    ''' <summary>
    ''' Inner-cut picker, dialog cut type 6.
    ''' </summary>
    Private Sub cmdICInnerCut_Click(sender As Object, e As RoutedEventArgs) Handles cmdICInnerCut.Click
        Dim cb As New SceltaTooldet
        cb.TipoDiTaglio = 6
        cb.OldTool = imgICInnerCut.ToolTip
        If cb.OldTool Is Nothing Then cb.OldTool = ""
        If cb.TipoDiTaglio = "" Then Exit Sub
        cb.ShowDialog()
        If cb.ChosenCode <> "" Then
            imgICInnerCut.Source = New BitmapImage(New Uri("/images/" & Utility.GetToolIconName(cb.ChosenCode) & ".ico", UriKind.Relative))
            imgICInnerCut.ToolTip = cb.ChosenCode & " - " & cb.Description.Replace(cb.ChosenCode & " - ", "").Trim
            imgICInnerCut.Tag = cb.ChosenCode
        End If
    End Sub
    ''' <summary>
    ''' Creasing picker, dialog cut type 4.
    ''' </summary>
    Private Sub cmdICCreasing_Click(sender As Object, e As RoutedEventArgs) Handles cmdICCreasing.Click
        Dim cb As New SceltaTooldet
        cb.TipoDiTaglio = 4
        cb.OldTool = imgICCreasing.ToolTip
        If cb.OldTool Is Nothing Then cb.OldTool = ""
        If cb.TipoDiTaglio = "" Then Exit Sub
        cb.ShowDialog()
        If cb.ChosenCode <> "" Then
            imgICCreasing.Source = New BitmapImage(New Uri("/images/" & Utility.GetToolIconName(cb.ChosenCode) & ".ico", UriKind.Relative))
            imgICCreasing.ToolTip = cb.ChosenCode & " - " & cb.Description.Replace(cb.ChosenCode & " - ", "").Trim
            imgICCreasing.Tag = cb.ChosenCode
        End If
    End Sub
    ''' <summary>
    ''' Decor picker, dialog cut type 3.
    ''' </summary>
    Private Sub cmdICDecor_Click(sender As Object, e As RoutedEventArgs) Handles cmdICDecor.Click
        Dim cb As New SceltaTooldet
        cb.TipoDiTaglio = 3
        cb.OldTool = imgICDecor.ToolTip
        If cb.OldTool Is Nothing Then cb.OldTool = ""
        If cb.TipoDiTaglio = "" Then Exit Sub
        cb.ShowDialog()
        If cb.ChosenCode <> "" Then
            imgICDecor.Source = New BitmapImage(New Uri("/images/" & Utility.GetToolIconName(cb.ChosenCode) & ".ico", UriKind.Relative))
            imgICDecor.ToolTip = cb.ChosenCode & " - " & cb.Description.Replace(cb.ChosenCode & " - ", "").Trim
            imgICDecor.Tag = cb.ChosenCode
        End If
    End Sub
    ''' <summary>
    ''' Perforating picker, dialog cut type 8.
    ''' </summary>
    Private Sub cmdICPerforating_Click(sender As Object, e As RoutedEventArgs) Handles cmdICPerforating.Click
        Dim cb As New SceltaTooldet
        cb.TipoDiTaglio = 8
        cb.OldTool = imgICPerforating.ToolTip
        If cb.OldTool Is Nothing Then cb.OldTool = ""
        If cb.TipoDiTaglio = "" Then Exit Sub
        cb.ShowDialog()
        If cb.ChosenCode <> "" Then
            imgICPerforating.Source = New BitmapImage(New Uri("/images/" & Utility.GetToolIconName(cb.ChosenCode) & ".ico", UriKind.Relative))
            imgICPerforating.ToolTip = cb.ChosenCode & " - " & cb.Description.Replace(cb.ChosenCode & " - ", "").Trim
            imgICPerforating.Tag = cb.ChosenCode
        End If
    End Sub
    ''' <summary>
    ''' V-cut picker, dialog cut type 9.
    ''' </summary>
    Private Sub cmdICVCut_Click(sender As Object, e As RoutedEventArgs) Handles cmdICVCut.Click
        Dim cb As New SceltaTooldet
        cb.TipoDiTaglio = 9
        cb.OldTool = imgICVCut.ToolTip
        If cb.OldTool Is Nothing Then cb.OldTool = ""
        If cb.TipoDiTaglio = "" Then Exit Sub
        cb.ShowDialog()
        If cb.ChosenCode <> "" Then
            imgICVCut.Source = New BitmapImage(New Uri("/images/" & Utility.GetToolIconName(cb.ChosenCode) & ".ico", UriKind.Relative))
            imgICVCut.ToolTip = cb.ChosenCode & " - " & cb.Description.Replace(cb.ChosenCode & " - ", "").Trim
            imgICVCut.Tag = cb.ChosenCode
        End If
    End Sub
    ''' <summary>
    ''' Oscillating-cut picker, dialog cut type 10; it writes to the image control spelled
    ''' imgICOsccillating, the same one AggiornaInterfacciaICSettings and SalvaSettingsIC use.
    ''' </summary>
    Private Sub cmdICOscillating_Click(sender As Object, e As RoutedEventArgs) Handles cmdICOscillating.Click
        Dim cb As New SceltaTooldet
        cb.TipoDiTaglio = 10
        cb.OldTool = imgICOsccillating.ToolTip
        If cb.OldTool Is Nothing Then cb.OldTool = ""
        If cb.TipoDiTaglio = "" Then Exit Sub
        cb.ShowDialog()
        If cb.ChosenCode <> "" Then
            imgICOsccillating.Source = New BitmapImage(New Uri("/images/" & Utility.GetToolIconName(cb.ChosenCode) & ".ico", UriKind.Relative))
            imgICOsccillating.ToolTip = cb.ChosenCode & " - " & cb.Description.Replace(cb.ChosenCode & " - ", "").Trim
            imgICOsccillating.Tag = cb.ChosenCode
        End If
    End Sub
    ''' <summary>
    ''' Reverse-cut picker, dialog cut type 1.
    ''' </summary>
    Private Sub cmdICReverse_Click(sender As Object, e As RoutedEventArgs) Handles cmdICReverse.Click
        Dim cb As New SceltaTooldet
        cb.TipoDiTaglio = 1
        cb.OldTool = imgICReverse.ToolTip
        If cb.OldTool Is Nothing Then cb.OldTool = ""
        If cb.TipoDiTaglio = "" Then Exit Sub
        cb.ShowDialog()
        If cb.ChosenCode <> "" Then
            imgICReverse.Source = New BitmapImage(New Uri("/images/" & Utility.GetToolIconName(cb.ChosenCode) & ".ico", UriKind.Relative))
            imgICReverse.ToolTip = cb.ChosenCode & " - " & cb.Description.Replace(cb.ChosenCode & " - ", "").Trim
            imgICReverse.Tag = cb.ChosenCode
        End If
    End Sub
    ''' <summary>
    ''' Debossing picker, dialog cut type 5.
    ''' </summary>
    Private Sub cmdICDebossing_Click(sender As Object, e As RoutedEventArgs) Handles cmdICDebossing.Click
        Dim cb As New SceltaTooldet
        cb.TipoDiTaglio = 5
        cb.OldTool = imgICDebossing.ToolTip
        If cb.OldTool Is Nothing Then cb.OldTool = ""
        If cb.TipoDiTaglio = "" Then Exit Sub
        cb.ShowDialog()
        If cb.ChosenCode <> "" Then
            imgICDebossing.Source = New BitmapImage(New Uri("/images/" & Utility.GetToolIconName(cb.ChosenCode) & ".ico", UriKind.Relative))
            imgICDebossing.ToolTip = cb.ChosenCode & " - " & cb.Description.Replace(cb.ChosenCode & " - ", "").Trim
            imgICDebossing.Tag = cb.ChosenCode
        End If
    End Sub

    ''' <summary>
    ''' When the text settings group loads, the default font combo gets both logical focus through
    ''' Focus and keyboard focus through Keyboard.Focus, so typing goes straight to it.
    ''' </summary>
    Private Sub grpTextSetting_Loaded(sender As Object, e As RoutedEventArgs) Handles grpTextSetting.Loaded
        Me.cboDefFontFamily.Focus()
        System.Windows.Input.Keyboard.Focus(Me.cboDefFontFamily)
    End Sub
    ''' <summary>
    ''' Shared by both Z fields; the help picture depends on the cut orientation flags of
    ''' actualTool, checked in order.
    ''' </summary>
    Private Sub updRoxyZ_GotFocus(sender As Object, e As RoutedEventArgs) Handles updRoxyZ2.GotFocus, updRoxyZ.GotFocus
        ' The first picture needs all three conditions: a reverse cut that is neither top-side nor
        ' inverted face down. For example, ReverseCut with InvertCutFaceDown set skips this branch
        ' and goes on to the InvertCutFaceUp test.
        If actualTool.ReverseCut And Not actualTool.TopSideCut And Not actualTool.InvertCutFaceDown Then
            Me.imgHelp.Source = New BitmapImage(New Uri("/images/FDB_Rh-01.png", UriKind.Relative))
        ElseIf actualTool.InvertCutFaceUp Then
            Me.imgHelp.Source = New BitmapImage(New Uri("/images/FUV_Lf-01.PNG", UriKind.Relative))
        Else
            Me.imgHelp.Source = New BitmapImage(New Uri("/images/FUV_RH-01.PNG", UriKind.Relative))
        End If
    End Sub
    ''' <summary>
    ''' Each of these single-field GotFocus handlers shows one fixed picture; head and blade offsets
    ''' use imgHelp, while the overcut, size and external adjustment fields use imgHelp2.
    ''' </summary>
    Private Sub updZeroHead_GotFocus(sender As Object, e As RoutedEventArgs) Handles updZeroH.GotFocus
        Me.imgHelp.Source = New BitmapImage(New Uri("/images/Head Offset-01.PNG", UriKind.Relative))
    End Sub
    Private Sub updZeroBlade_GotFocus(sender As Object, e As RoutedEventArgs) Handles updZeroBlade.GotFocus
        Me.imgHelp.Source = New BitmapImage(New Uri("/images/Blade_Offset-01.PNG", UriKind.Relative))
    End Sub
    Private Sub updStopOvercut_GotFocus(sender As Object, e As RoutedEventArgs) Handles updStopOvercut.GotFocus
        Me.imgHelp2.Source = New BitmapImage(New Uri("/images/OAS-01.PNG", UriKind.Relative))
    End Sub
    Private Sub updKResDritto_GotFocus(sender As Object, e As RoutedEventArgs) Handles updKResDritto.GotFocus
        ' updKResDritto and updKResRovescio both show Size-01.PNG in imgHelp2.
        Me.imgHelp2.Source = New BitmapImage(New Uri("/images/Size-01.PNG", UriKind.Relative))
    End Sub

    Private Sub updExternalAdjustmentX_GotFocus(sender As Object, e As RoutedEventArgs) Handles updExternalAdjustmentX.GotFocus
        Me.imgHelp2.Source = New BitmapImage(New Uri("/images/ExternalW-01.PNG", UriKind.Relative))
    End Sub
    Private Sub updExternalAdjustmentY_GotFocus(sender As Object, e As RoutedEventArgs) Handles updExternalAdjustmentY.GotFocus
        Me.imgHelp2.Source = New BitmapImage(New Uri("/images/ExternalH-01.PNG", UriKind.Relative))
    End Sub


    ''' <summary>
    ''' One handler serves every field whose GotFocus fills imgHelp or imgHelp2 and clears both
    ''' pictures, so the help never outlives the focused field; a new field with a help picture
    ''' should be added to this Handles list.
    ''' </summary>
    Private Sub updRoxyZ_LostFocus(sender As Object, e As RoutedEventArgs) Handles updExternalAdjustmentY.LostFocus, updExternalAdjustmentX.LostFocus, updTipCorrection.LostFocus, updKResRovescio.LostFocus, updKResDritto.LostFocus, updStopOvercut.LostFocus, updOffsetY_Blade2.LostFocus, updOffsetX_Blade2.LostFocus, updOffsetY.LostFocus, updOffsetX.LostFocus, updZeroH.LostFocus, updRoxyZ2.LostFocus, updZeroBlade.LostFocus, updRoxyZ.LostFocus
        Me.imgHelp2.Source = Nothing
        Me.imgHelp.Source = Nothing
    End Sub

    Private Sub updKResRovescio_GotFocus(sender As Object, e As RoutedEventArgs) Handles updKResRovescio.GotFocus
        Me.imgHelp2.Source = New BitmapImage(New Uri("/images/Size-01.PNG", UriKind.Relative))
    End Sub
    ''' <summary>
    ''' Shared by the X offsets of both blades; sender is declared as Object, so sender.name is
    ''' resolved by late binding at run time.
    ''' </summary>
    Private Sub updOffsetX_GotFocus(sender As Object, e As RoutedEventArgs) Handles updOffsetX.GotFocus, updOffsetX_Blade2.GotFocus
        ' The second-blade horizontal picture is shown only for a two-blade tool and a control
        ' whose name contains "Blade2"; a single-blade tool always gets the generic FasciaX
        ' picture.
        If actualTool.Bilama And sender.name.ToString.Contains("Blade2") Then
            Me.imgHelp.Source = New BitmapImage(New Uri("/images/B2_HOR.png", UriKind.Relative))
        Else
            Me.imgHelp.Source = New BitmapImage(New Uri("/images/FasciaX-01.PNG", UriKind.Relative))
        End If
    End Sub

    ''' <summary>
    ''' Shared by the Y offsets of both blades, again reading the control name through late binding.
    ''' </summary>
    Private Sub updOffsety_GotFocus(sender As Object, e As RoutedEventArgs) Handles updOffsetY.GotFocus, updOffsetY_Blade2.GotFocus
        ' The test is the reverse of the X handler: on a two-blade tool the first blade's Y field
        ' shows B1_VERT.png, while the Blade2 Y field and every single-blade tool get the generic
        ' FasciaY picture.
        If actualTool.Bilama And Not sender.name.ToString.Contains("Blade2") Then
            Me.imgHelp.Source = New BitmapImage(New Uri("/images/B1_VERT.png", UriKind.Relative))
        Else
            Me.imgHelp.Source = New BitmapImage(New Uri("/images/FasciaY-01.PNG", UriKind.Relative))
        End If
    End Sub

    ''' <summary>
    ''' Clears the third help picture when any of the axis home, second head or camera fields loses
    ''' focus.
    ''' </summary>
    Private Sub updCameraX_LostFocus(sender As Object, e As RoutedEventArgs) Handles updXAxisHome.LostFocus, upd2HeadY.LostFocus, upd2HeadX.LostFocus, updZAxisHome2.LostFocus, updZAxisHome.LostFocus, updYAxisHome.LostFocus, updCameraY.LostFocus, updXAxisHomeRight.LostFocus, updCameraX.LostFocus
        Me.imgHelp3.Source = Nothing
    End Sub

    ''' <summary>
    ''' Shows the camera X picture in imgHelp3; the LostFocus handler above blanks it again.
    ''' </summary>
    Private Sub updCameraX_GotFocus(sender As Object, e As RoutedEventArgs) Handles updCameraX.GotFocus
        Me.imgHelp3.Source = New BitmapImage(New Uri("/images/CameraX-01.PNG", UriKind.Relative))
    End Sub

End Class 'MainWindow
