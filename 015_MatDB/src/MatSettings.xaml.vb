' Adds, on the material editing window, copying of the current cutting parameter into the cutting
' parameter XML settings file, switching of the parameter editors on and off, and marking of the
' form as modified on any edit. It also shows context help images while a numeric field has focus,
' and sets the cut type, side and blade code combos for the current tool and material. These
' methods share state through CurrentCutPar, CurrentMat, the modified and CanClose flags, and
' InibisciComboSelChanged. Several help image paths are built from the cut type and side combos
' and the tool's EntrataLama, so those combos must hold the intended selection before a field gets
' focus.
Imports System.Drawing.Printing
Imports System
Imports System.IO
Imports System.Xml
Imports System.Xml.XPath
Imports VBUtility
Imports System.Data.SqlClient
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media


Partial Public Class frmEditMat
    Inherits Window


    ''' <summary>
    ''' Builds one CuttingParameter element from DetCode, IconVal, the current material code and the
    ''' fields of CurrentCutPar, appends it under the root of cuttingparameter.xml and rewrites the
    ''' whole file. Example: DetCode "ABC_N" ends with N, so Description and ToolCode are both
    ''' "ABC". DetCode "ABC_R" gives Description "ABC_FaceDown" and ToolCode "ABC". A code ending in
    ''' N without "_N" passes through both Replace calls unchanged.
    ''' </summary>
    Private Sub DuplicateDet(ByVal DetCode As String, ByVal IconVal As String)
        ' The file is read with FileShare.ReadWrite, so another handle already open on it for
        ' reading or writing does not block the load; a missing file throws here before anything
        ' is changed.
        Dim myStream As New FileStream(Lingua.pathSettings & "\settings\cuttingparameter.xml", FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        Dim doc As New XmlDocument
        ' With no resolver, DTDs and external entities referenced by the file are not fetched
        ' while loading.
        doc.XmlResolver = Nothing
        doc.Load(myStream)

        ' The read stream must be closed before the same path is reopened for writing at the end
        ' of the method.
        myStream.Close()

        Dim xmlNew As XmlElement

        Dim xml1 As XmlElement = doc.CreateElement("CuttingParameter")

        xmlNew = doc.CreateElement("Key")
        xmlNew.InnerText = DetCode
        xml1.AppendChild(xmlNew)

        xmlNew = doc.CreateElement("Description")
        ' The test looks only at the last character, while the replacement looks for "_N" anywhere
        ' in the code, so an "_N" in the middle of the code is also removed.
        If DetCode.EndsWith("N") Then
            xmlNew.InnerText = DetCode.Replace("_N", "")
        Else
            xmlNew.InnerText = DetCode.Replace("_R", "_FaceDown")
        End If

        xml1.AppendChild(xmlNew)

        xmlNew = doc.CreateElement("ToolCode")
        If DetCode.EndsWith("N") Then
            xmlNew.InnerText = DetCode.Replace("_N", "")
        Else
            xmlNew.InnerText = DetCode.Replace("_R", "")
        End If
        xml1.AppendChild(xmlNew)

        xmlNew = doc.CreateElement("Icon")
        xmlNew.InnerText = IconVal
        xml1.AppendChild(xmlNew)

        xmlNew = doc.CreateElement("MatCode")
        ' MatCode comes from the material being edited, not from CurrentCutPar, so the copy
        ' belongs to CurrentMat even if the source parameter had another material.
        xmlNew.InnerText = CurrentMat.MatCode
        xml1.AppendChild(xmlNew)

        xmlNew = doc.CreateElement("OffsetZCWCorner")
        ' Str always writes a period as the decimal separator and puts a leading space before
        ' non-negative numbers, so 1.5 is stored as " 1.5" and -1.5 as "-1.5".
        xmlNew.InnerText = Str(CurrentCutPar.OffsetZCWCorner)
        xml1.AppendChild(xmlNew)
        xmlNew = doc.CreateElement("OffsetZCCWCorner")
        xmlNew.InnerText = Str(CurrentCutPar.OffsetZCCWCorner)
        xml1.AppendChild(xmlNew)
        xmlNew = doc.CreateElement("OffsetZCWNoCorner")
        xmlNew.InnerText = Str(CurrentCutPar.OffsetZCWNoCorner)
        xml1.AppendChild(xmlNew)
        xmlNew = doc.CreateElement("OffsetZCCWNoCorner")
        xmlNew.InnerText = Str(CurrentCutPar.OffsetZCCWNoCorner)
        xml1.AppendChild(xmlNew)
        xmlNew = doc.CreateElement("KnobDepth")
        xmlNew.InnerText = Str(CurrentCutPar.KnobDepth)
        xml1.AppendChild(xmlNew)

        xmlNew = doc.CreateElement("HeadKnobDepth")
        xmlNew.InnerText = Str(CurrentCutPar.HeadKnobDepth)
        xml1.AppendChild(xmlNew)
        xmlNew = doc.CreateElement("PerforatingCutL")
        xmlNew.InnerText = Str(CurrentCutPar.PerforatingCutL)
        xml1.AppendChild(xmlNew)
        xmlNew = doc.CreateElement("PerforatingSpaceL")
        xmlNew.InnerText = Str(CurrentCutPar.PerforatingSpaceL)
        xml1.AppendChild(xmlNew)
        xmlNew = doc.CreateElement("BladeExitRotation")
        xmlNew.InnerText = Str(CurrentCutPar.BladeExitRotation)
        xml1.AppendChild(xmlNew)
        xmlNew = doc.CreateElement("StartAdjustment")
        xmlNew.InnerText = Str(CurrentCutPar.StartAdjustment)
        xml1.AppendChild(xmlNew)
        xmlNew = doc.CreateElement("EndAdjustment")
        xmlNew.InnerText = Str(CurrentCutPar.EndAdjustment)
        xml1.AppendChild(xmlNew)
        xmlNew = doc.CreateElement("SpeedReduction")
        xmlNew.InnerText = Str(CurrentCutPar.SpeedReduction)
        xml1.AppendChild(xmlNew)
        xmlNew = doc.CreateElement("InternalAdjustmentX")
        xmlNew.InnerText = Str(CurrentCutPar.InternalAdjustmentX)
        xml1.AppendChild(xmlNew)
        xmlNew = doc.CreateElement("InternalAdjustmentY")
        xmlNew.InnerText = Str(CurrentCutPar.InternalAdjustmentY)
        xml1.AppendChild(xmlNew)
        xmlNew = doc.CreateElement("ExternalAdjustmentX")
        xmlNew.InnerText = Str(CurrentCutPar.ExternalAdjustmentX)
        xml1.AppendChild(xmlNew)
        xmlNew = doc.CreateElement("ExternalAdjustmentY")
        xmlNew.InnerText = Str(CurrentCutPar.ExternalAdjustmentY)
        xml1.AppendChild(xmlNew)
        xmlNew = doc.CreateElement("ExternalAdjustmentXFDCut")
        xmlNew.InnerText = Str(CurrentCutPar.ExternalAdjustmentXFDCut)
        xml1.AppendChild(xmlNew)
        xmlNew = doc.CreateElement("ExternalAdjustmentYFDCut")
        xmlNew.InnerText = Str(CurrentCutPar.ExternalAdjustmentYFDCut)
        xml1.AppendChild(xmlNew)
        xmlNew = doc.CreateElement("StartAdjustmentReverse")
        xmlNew.InnerText = Str(CurrentCutPar.StartAdjustmentReverse)
        xml1.AppendChild(xmlNew)
        xmlNew = doc.CreateElement("EndAdjustmentReverse")
        xmlNew.InnerText = Str(CurrentCutPar.EndAdjustmentReverse)
        xml1.AppendChild(xmlNew)
        xmlNew = doc.CreateElement("HeadDepthOffset")
        xmlNew.InnerText = Str(CurrentCutPar.HeadDepthOffset)
        xml1.AppendChild(xmlNew)
        xmlNew = doc.CreateElement("BitCode")
        ' BitCode is already text and is stored as is, not through Str.
        xmlNew.InnerText = CurrentCutPar.BitCode
        xml1.AppendChild(xmlNew)
        xmlNew = doc.CreateElement("TempoAttesaLamaBASSA")
        xmlNew.InnerText = Str(CurrentCutPar.TempoAttesaLamaBASSA)
        xml1.AppendChild(xmlNew)
        xmlNew = doc.CreateElement("TempoAttesaLamaALTA")
        xmlNew.InnerText = Str(CurrentCutPar.TempoAttesaLamaALTA)
        xml1.AppendChild(xmlNew)
        xmlNew = doc.CreateElement("TempoAttesaTestaBASSA")
        xmlNew.InnerText = Str(CurrentCutPar.TempoAttesaTestaBASSA)
        xml1.AppendChild(xmlNew)
        xmlNew = doc.CreateElement("TempoAttesaTestaALTA")
        xmlNew.InnerText = Str(CurrentCutPar.TempoAttesaTestaALTA)
        xml1.AppendChild(xmlNew)
        xmlNew = doc.CreateElement("UseSlowDropDownSquare")
        ' CStr on a Boolean writes "True" or "False"; this and the next flag are the only fields
        ' not passed through Str or copied as text.
        xmlNew.InnerText = CStr(CurrentCutPar.UseSlowDropDownSquare)
        xml1.AppendChild(xmlNew)
        xmlNew = doc.CreateElement("DisableSlowDropDownCircle")
        xmlNew.InnerText = CStr(CurrentCutPar.DisableSlowDropDownCircle)
        xml1.AppendChild(xmlNew)
        xmlNew = doc.CreateElement("VCutOffset")
        xmlNew.InnerText = Str(CurrentCutPar.VCutOffset)
        xml1.AppendChild(xmlNew)
        xmlNew = doc.CreateElement("TipCorrection")
        xmlNew.InnerText = Str(CurrentCutPar.TipCorrection)
        xml1.AppendChild(xmlNew)
        xmlNew = doc.CreateElement("TempoAttesaLamaBASSACorner")
        xmlNew.InnerText = Str(CurrentCutPar.TempoAttesaLamaBASSACorner)
        xml1.AppendChild(xmlNew)

        ' Inserting after LastChild makes the new element the last child of the root; if the root
        ' is empty, LastChild is Nothing and the element becomes its only child.
        doc.DocumentElement.InsertAfter(xml1, doc.DocumentElement.LastChild)

        ' Truncate needs the file to exist and empties it before Save writes the complete
        ' document, so a failure during Save leaves the file short or empty.
        Dim myStreamW As New FileStream(Lingua.pathSettings & "\settings\cuttingparameter.xml", FileMode.Truncate, FileAccess.Write, FileShare.ReadWrite)
        doc.Save(myStreamW)
        myStreamW.Close()
    End Sub

    ''' <summary>
    ''' Switches the cutting parameter editors and the cutting tab as one group. The disable branch
    ''' also clears the parameter label and the tool icon and hides the tab. The enable branch
    ''' leaves the label and icon as they are.
    ''' </summary>
    Private Sub AbilitaDisabiltaCampi(Abilita As Boolean)
        If Abilita = True Then
            Me.updOffsetZCWCorner.IsEnabled = True
            Me.updOffsetZCCWCorner.IsEnabled = True
            Me.updOffsetZCWNoCorner.IsEnabled = True
            Me.updOffsetZCCWNoCorner.IsEnabled = True
            Me.updKnobDepth.IsEnabled = True
            Me.updHeadKnobDepth.IsEnabled = True
            Me.updPerforatingCutL.IsEnabled = True
            Me.updPerforatingSpaceL.IsEnabled = True
            Me.updBladeExitRotation.IsEnabled = True
            Me.updStartAdjustment.IsEnabled = True
            Me.updEndAdjustment.IsEnabled = True
            Me.updSpeedReduction.IsEnabled = True
            Me.updInternalAdjustmentX.IsEnabled = True
            Me.updInternalAdjustmentY.IsEnabled = True
            Me.updExternalAdjustmentX.IsEnabled = True
            Me.updExternalAdjustmentY.IsEnabled = True
            Me.updHeadDepthOffset.IsEnabled = True
            Me.updBladeDepthOffset.IsEnabled = True
            Me.cbxBladeCodeOld.IsEnabled = True
            Me.UpdTestaAlta.IsEnabled = True
            Me.updTestaBassa.IsEnabled = True
            Me.updLamaAlta.IsEnabled = True
            Me.updLamaBassa.IsEnabled = True
            Me.chkDisableSlow.IsEnabled = True
            Me.chkUseSlow.IsEnabled = True
            Me.updTipCorrection.IsEnabled = True
            Me.updLamaBassaCorner.IsEnabled = True
            Me.updVCut.IsEnabled = True
            ' Visible here pairs with Hidden in the other branch; Hidden keeps the tab's layout
            ' space while it is not shown.
            Me.tabCuttingP.Visibility = Windows.Visibility.Visible
        Else
            Me.updOffsetZCWCorner.IsEnabled = False
            Me.updOffsetZCCWCorner.IsEnabled = False
            Me.updOffsetZCWNoCorner.IsEnabled = False
            Me.updOffsetZCCWNoCorner.IsEnabled = False
            Me.updKnobDepth.IsEnabled = False
            Me.updPerforatingCutL.IsEnabled = False
            Me.updPerforatingSpaceL.IsEnabled = False
            Me.updHeadKnobDepth.IsEnabled = False
            Me.updBladeExitRotation.IsEnabled = False
            Me.updStartAdjustment.IsEnabled = False
            Me.updEndAdjustment.IsEnabled = False
            Me.updSpeedReduction.IsEnabled = False
            Me.updInternalAdjustmentX.IsEnabled = False
            Me.updInternalAdjustmentY.IsEnabled = False
            Me.updExternalAdjustmentX.IsEnabled = False
            Me.updExternalAdjustmentY.IsEnabled = False
            Me.updHeadDepthOffset.IsEnabled = False
            Me.updBladeDepthOffset.IsEnabled = False
            Me.cbxBladeCodeOld.IsEnabled = False
            Me.UpdTestaAlta.IsEnabled = False
            Me.updTestaBassa.IsEnabled = False
            Me.updLamaAlta.IsEnabled = False
            Me.updLamaBassa.IsEnabled = False
            Me.chkDisableSlow.IsEnabled = False
            Me.chkUseSlow.IsEnabled = False
            Me.updTipCorrection.IsEnabled = False
            Me.updLamaBassaCorner.IsEnabled = False
            Me.updVCut.IsEnabled = False
            ' Only the disable branch writes this label text, so after enabling, the label keeps
            ' whatever text it had before.
            Me.lblCurrentParameter.Content = "No Parameter"
            Me.imgToolIcon.Source = Nothing
            Me.tabCuttingP.Visibility = Windows.Visibility.Hidden


        End If
    End Sub

    ''' <summary>
    ''' A click on either checkbox marks the form as modified, even if the click returns it to its
    ''' earlier state.
    ''' </summary>
    Private Sub chkDisableSlow_Click(sender As Object, e As RoutedEventArgs) Handles chkUseSlow.Click, chkDisableSlow.Click
        modified = True

    End Sub

    ''' <summary>
    ''' DropDownClosed fires whenever the list closes, so opening and closing a blade code list
    ''' without picking a new item still sets modified.
    ''' </summary>
    Private Sub cbxBladeCode_DropDownClosed(sender As Object, e As EventArgs) Handles cbxBladeCodeOld.DropDownClosed, cbxBladeCode.DropDownClosed
        modified = True

    End Sub

    ''' <summary>
    ''' Any key pressed in one of these numeric fields sets modified, including keys that do not
    ''' change the value, such as arrows or Tab.
    ''' </summary>
    Private Sub updExternalAdjustmentY_KeyDown(sender As Object, e As KeyEventArgs) Handles updExternalAdjustmentX.KeyDown, updExternalAdjustmentY.KeyDown, updHeadDepthOffset.KeyDown, updPerforatingCutL.KeyDown, updPerforatingSpaceL.KeyDown, updExternalAdjustmentXFD.KeyDown, updExternalAdjustmentYFD.KeyDown, updBladeDepthOffset.KeyDown, updLamaBassa.KeyDown, updLamaAlta.KeyDown, updTestaBassa.KeyDown, UpdTestaAlta.KeyDown, updLamaBassaCorner.KeyDown, updStartAdjustment.KeyDown, updEndAdjustment.KeyDown, updInternalAdjustmentX.KeyDown, updInternalAdjustmentY.KeyDown, updTipCorrection.KeyDown, updAt94.KeyDown, updCoilForce.KeyDown, updSpeedReduction.KeyDown, updVelSfonda.KeyDown, updVelRotaz.KeyDown, updVelLinear.KeyDown, updVelMisto.KeyDown, updVelObliqui.KeyDown, updLastLinear.KeyDown, updLastRadial.KeyDown, updLastDiagonal.KeyDown, updKnobDepth.KeyDown, updVCut.KeyDown, updHeadKnobDepth.KeyDown, updBladeExitRotation.KeyDown, updBottomOffset.KeyDown, updOffsetZCWCorner.KeyDown, updOffsetZCCWCorner.KeyDown, updOffsetZCWNoCorner.KeyDown, updOffsetZCCWNoCorner.KeyDown, updPassaggi.KeyDown, updLastThick.KeyDown, updOffsetQuotaAria.KeyDown, updCleanOffset.KeyDown
        modified = True
    End Sub

    ''' <summary>
    ''' Sets CanClose before closing, so closing handlers that read the flag see it already set for
    ''' a close that discards edits.
    ''' </summary>
    Private Sub cmdExitWithoutSaving_Click(sender As Object, e As RoutedEventArgs) Handles cmdExitWithoutSaving.Click
        CanClose = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' When the grid loads, focus goes to txtBrand and then to its internal editor, with DoEvents
    ''' on the window's dispatcher called before and after.
    ''' </summary>
    Private Sub Grid1_Loaded(sender As Object, e As RoutedEventArgs) Handles Grid1.Loaded
        DoEvents(Dispatcher)
        txtBrand.Focus()
        txtBrand.internalFocus()

        DoEvents(Dispatcher)
    End Sub

    ''' <summary>
    ''' Tab inside the detail grid moves focus back to txtBrand; marking the event handled stops the
    ''' grid from also moving to its next cell.
    ''' </summary>
    Private Sub DataGridDettaglio_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles DataGridDettaglio.PreviewKeyDown

        If e.Key = Key.Tab Then
            DoEvents(Dispatcher)
            txtBrand.Focus()
            txtBrand.internalFocus()

            DoEvents(Dispatcher)
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Opens help topic 2 through Lingua.
    ''' </summary>
    Private Sub help()
        Lingua.OpenHelp(2)
    End Sub

    ''' <summary>
    ''' Runs on every layout pass, so the border around imgHelp appears and collapses as the focus
    ''' handlers set and clear its Source.
    ''' </summary>
    Private Sub imgHelp_LayoutUpdated(sender As Object, e As EventArgs) Handles imgHelp.LayoutUpdated
        If imgHelp.Source Is Nothing Then
            Me.brdH.Visibility = Windows.Visibility.Collapsed
        Else
            Me.brdH.Visibility = Windows.Visibility.Visible
        End If
    End Sub

    ''' <summary>
    ''' Works the same way for imgHelp3 and its border brdH3.
    ''' </summary>
    Private Sub imgHelp3_LayoutUpdated(sender As Object, e As EventArgs) Handles imgHelp3.LayoutUpdated
        If imgHelp3.Source Is Nothing Then
            Me.brdH3.Visibility = Windows.Visibility.Collapsed
        Else
            Me.brdH3.Visibility = Windows.Visibility.Visible
        End If
    End Sub

    Private Sub updStartAdjustment_GotFocus(sender As Object, e As RoutedEventArgs) Handles updStartAdjustment.GotFocus
        ' Cut type is fixed at 0 here, while the offset handlers use the combo index. Example:
        ' EntrataLama "X" with side index 0 gives "/immagini/newhelpimg/0-X-P-BI-FU.PNG"; side
        ' index 1 gives the "FD" file instead.
        Dim tmpImg As String = "/immagini/newhelpimg/0-" + GetToolByCode(CurrentCutPar.ToolCode).EntrataLama + "-P-BI-" & IIf(cboSideT.SelectedIndex = 0, "FU", "FD") & ".PNG"
        imgHelp3.Source = New Imaging.BitmapImage(New Uri(tmpImg, UriKind.Relative))
    End Sub

    ''' <summary>
    ''' Clearing both help images on leaving any listed field means each GotFocus handler only needs
    ''' to set its own image. updOffsetZCWCorner and updOffsetZCWNoCorner are not in this list; the
    ''' handler below clears them.
    ''' </summary>
    Private Sub updStartAdjustment_LostFocus(sender As Object, e As RoutedEventArgs) Handles updExternalAdjustmentX.LostFocus, updExternalAdjustmentY.LostFocus, updHeadDepthOffset.LostFocus, updExternalAdjustmentXFD.LostFocus, updExternalAdjustmentYFD.LostFocus, updBladeDepthOffset.LostFocus, updStartAdjustment.LostFocus, updEndAdjustment.LostFocus, updInternalAdjustmentX.LostFocus, updInternalAdjustmentY.LostFocus, updTipCorrection.LostFocus, updAt94.LostFocus, updCoilForce.LostFocus, updVelSfonda.LostFocus, updVelRotaz.LostFocus, updVelLinear.LostFocus, updVelMisto.LostFocus, updVelObliqui.LostFocus, updLastLinear.LostFocus, updLastRadial.LostFocus, updLastDiagonal.LostFocus, updKnobDepth.LostFocus, updVCut.LostFocus, updHeadKnobDepth.LostFocus, updBladeExitRotation.LostFocus, updBottomOffset.LostFocus, updOffsetZCCWCorner.LostFocus, updOffsetZCCWNoCorner.LostFocus, updPassaggi.LostFocus, updLastThick.LostFocus, updOffsetQuotaAria.LostFocus, updCleanOffset.LostFocus
        imgHelp.Source = Nothing
        imgHelp3.Source = Nothing
    End Sub

    Private Sub updEndAdjustment_GotFocus(sender As Object, e As RoutedEventArgs) Handles updEndAdjustment.GotFocus
        ' Same scheme as the start adjustment image, with "-A-" instead of "-P-".
        Dim tmpImg As String = "/immagini/newhelpimg/0-" + GetToolByCode(CurrentCutPar.ToolCode).EntrataLama + "-A-BI-" & IIf(cboSideT.SelectedIndex = 0, "FU", "FD") & ".PNG"
        imgHelp3.Source = New Imaging.BitmapImage(New Uri(tmpImg, UriKind.Relative))
    End Sub

    Private Sub updBladeExitRotation_GotFocus(sender As Object, e As RoutedEventArgs) Handles updBladeExitRotation.GotFocus
        ' A fixed image that does not depend on tool, cut type or side.
        imgHelp3.Source = New Imaging.BitmapImage(New Uri("/immagini/Exit_Rotation-01.PNG", UriKind.Relative))
    End Sub

    Private Sub updOffsetZCCWCorner_GotFocus(sender As Object, e As RoutedEventArgs) Handles updOffsetZCCWCorner.GotFocus
        ' Example: cut type index 2, EntrataLama "X" and side index 1 give
        ' "/immagini/newhelpimg/2-X-Z-XE-FD.PNG". The four Z offset fields differ only in the XE,
        ' XX, YY or YE part.
        Dim tmpImg As String = "/immagini/newhelpimg/" + CStr(cboCutTypeT.SelectedIndex) + "-" + GetToolByCode(CurrentCutPar.ToolCode).EntrataLama + "-Z-XE-" & IIf(cboSideT.SelectedIndex = 0, "FU", "FD") & ".PNG"
        imgHelp3.Source = New Imaging.BitmapImage(New Uri(tmpImg, UriKind.Relative))
    End Sub
    Private Sub updOffsetZCWCorner_GotFocus(sender As Object, e As RoutedEventArgs) Handles updOffsetZCWCorner.GotFocus
        Dim tmpImg As String = "/immagini/newhelpimg/" + CStr(cboCutTypeT.SelectedIndex) + "-" + GetToolByCode(CurrentCutPar.ToolCode).EntrataLama + "-Z-XX-" & IIf(cboSideT.SelectedIndex = 0, "FU", "FD") & ".PNG"
        imgHelp3.Source = New Imaging.BitmapImage(New Uri(tmpImg, UriKind.Relative))

    End Sub
    Private Sub updOffsetZCWNoCorner_GotFocus(sender As Object, e As RoutedEventArgs) Handles updOffsetZCWNoCorner.GotFocus
        Dim tmpImg As String = "/immagini/newhelpimg/" + CStr(cboCutTypeT.SelectedIndex) + "-" + GetToolByCode(CurrentCutPar.ToolCode).EntrataLama + "-Z-YY-" & IIf(cboSideT.SelectedIndex = 0, "FU", "FD") & ".PNG"
        imgHelp3.Source = New Imaging.BitmapImage(New Uri(tmpImg, UriKind.Relative))
    End Sub
    Private Sub updOffsetZCCWNoCorner_GotFocus(sender As Object, e As RoutedEventArgs) Handles updOffsetZCCWNoCorner.GotFocus
        Dim tmpImg As String = "/immagini/newhelpimg/" + CStr(cboCutTypeT.SelectedIndex) + "-" + GetToolByCode(CurrentCutPar.ToolCode).EntrataLama + "-Z-YE-" & IIf(cboSideT.SelectedIndex = 0, "FU", "FD") & ".PNG"
        imgHelp3.Source = New Imaging.BitmapImage(New Uri(tmpImg, UriKind.Relative))
    End Sub
    ''' <summary>
    ''' Internal width and height adjustments use fixed images in imgHelp3.
    ''' </summary>
    Private Sub updInternalAdjustmentX_GotFocus(sender As Object, e As RoutedEventArgs) Handles updInternalAdjustmentX.GotFocus
        imgHelp3.Source = New Imaging.BitmapImage(New Uri("/immagini/OpeningW-01.PNG", UriKind.Relative))
    End Sub

    Private Sub updInternalAdjustmentY_GotFocus(sender As Object, e As RoutedEventArgs) Handles updInternalAdjustmentY.GotFocus
        imgHelp3.Source = New Imaging.BitmapImage(New Uri("/immagini/OpeningH-01.PNG", UriKind.Relative))
    End Sub

    ''' <summary>
    ''' The face-down field shares the image with its plain counterpart and uses imgHelp, not
    ''' imgHelp3.
    ''' </summary>
    Private Sub updExternalAdjustmentX_GotFocus(sender As Object, e As RoutedEventArgs) Handles updExternalAdjustmentX.GotFocus, updExternalAdjustmentXFD.GotFocus
        imgHelp.Source = New Imaging.BitmapImage(New Uri("/immagini/ExternalW-01.PNG", UriKind.Relative))
    End Sub
    Private Sub updExternalAdjustmentY_GotFocus(sender As Object, e As RoutedEventArgs) Handles updExternalAdjustmentY.GotFocus, updExternalAdjustmentYFD.GotFocus
        imgHelp.Source = New Imaging.BitmapImage(New Uri("/immagini/ExternalH-01.PNG", UriKind.Relative))
    End Sub
    ''' <summary>
    ''' Clears only imgHelp3; two of these fields are also listed in the wider LostFocus handler
    ''' above, so for them both handlers run.
    ''' </summary>
    Private Sub updOffsetZCWCorner_LostFocus(sender As Object, e As RoutedEventArgs) Handles updOffsetZCWCorner.LostFocus, updOffsetZCCWCorner.LostFocus, updOffsetZCWNoCorner.LostFocus, updOffsetZCCWNoCorner.LostFocus
        imgHelp3.Source = Nothing

    End Sub

    ''' <summary>
    ''' Head depth offset shows this image in imgHelp, while the head knob depth below puts the same
    ''' file in imgHelp3.
    ''' </summary>
    Private Sub updHeadDepthOffset_GotFocus(sender As Object, e As RoutedEventArgs) Handles updHeadDepthOffset.GotFocus
        imgHelp.Source = New Imaging.BitmapImage(New Uri("/immagini/Head Offset_Mdb-01.png", UriKind.Relative))
    End Sub

    Private Sub updHeadKnobDepth_GotFocus(sender As Object, e As RoutedEventArgs) Handles updHeadKnobDepth.GotFocus
        imgHelp3.Source = New Imaging.BitmapImage(New Uri("/immagini/Head Offset_Mdb-01.png", UriKind.Relative))
    End Sub

    ''' <summary>
    ''' Each of the four page grids reapplies the language to the whole cutting tab when it loads,
    ''' so the texts are set again every time one of these pages loads.
    ''' </summary>
    Private Sub grdPag1_Loaded(sender As Object, e As RoutedEventArgs) Handles grdPag1.Loaded, grdPag2.Loaded, grdPag3.Loaded, grdPag4.Loaded
        Lingua.ImpostaLingua(Me.tabCuttingP, Me.Title)
    End Sub

    Private Sub updVCut_GotFocus(sender As Object, e As RoutedEventArgs) Handles updVCut.GotFocus
        imgHelp3.Source = New Imaging.BitmapImage(New Uri("/immagini/VCut-01.png", UriKind.Relative))

    End Sub
    ''' <summary>
    ''' A click on a field's spinner button counts as an edit, like a key press in the field.
    ''' </summary>
    Private Sub upd_ButtonClick(sender As Object, e As RoutedEventArgs) Handles updExternalAdjustmentX.ButtonClick, updExternalAdjustmentY.ButtonClick, updHeadDepthOffset.ButtonClick, updPerforatingCutL.ButtonClick, updPerforatingSpaceL.ButtonClick, updExternalAdjustmentXFD.ButtonClick, updExternalAdjustmentYFD.ButtonClick, updBladeDepthOffset.ButtonClick, updLamaBassa.ButtonClick, updLamaAlta.ButtonClick, updTestaBassa.ButtonClick, UpdTestaAlta.ButtonClick, updLamaBassaCorner.ButtonClick, updStartAdjustment.ButtonClick, updEndAdjustment.ButtonClick, updInternalAdjustmentX.ButtonClick, updInternalAdjustmentY.ButtonClick, updTipCorrection.ButtonClick, updAt94.ButtonClick, updCoilForce.ButtonClick, updSpeedReduction.ButtonClick, updVelSfonda.ButtonClick, updVelRotaz.ButtonClick, updVelLinear.ButtonClick, updVelMisto.ButtonClick, updVelObliqui.ButtonClick, updLastLinear.ButtonClick, updLastRadial.ButtonClick, updLastDiagonal.ButtonClick, updKnobDepth.ButtonClick, updVCut.ButtonClick, updHeadKnobDepth.ButtonClick, updBladeExitRotation.ButtonClick, updBottomOffset.ButtonClick, updOffsetZCWCorner.ButtonClick, updOffsetZCCWCorner.ButtonClick, updOffsetZCWNoCorner.ButtonClick, updOffsetZCCWNoCorner.ButtonClick, updPassaggi.ButtonClick, updLastThick.ButtonClick, updOffsetQuotaAria.ButtonClick, updCleanOffset.ButtonClick
        modified = True
    End Sub


    Private Sub updTipCorrection_GotFocus(sender As Object, e As RoutedEventArgs) Handles updTipCorrection.GotFocus
        ' Same path scheme as the Z offsets, with "-T-XX-".
        Dim tmpImg As String = "/immagini/newhelpimg/" + CStr(cboCutTypeT.SelectedIndex) + "-" + GetToolByCode(CurrentCutPar.ToolCode).EntrataLama + "-T-XX-" & IIf(cboSideT.SelectedIndex = 0, "FU", "FD") & ".PNG"
        imgHelp3.Source = New Imaging.BitmapImage(New Uri(tmpImg, UriKind.Relative))
    End Sub

    Private Sub updKnobDepth_GotFocus(sender As Object, e As RoutedEventArgs) Handles updKnobDepth.GotFocus
        imgHelp3.Source = New Imaging.BitmapImage(New Uri("/immagini/Blade_Offset-01.PNG", UriKind.Relative))
    End Sub

    ''' <summary>
    ''' Sets the cut type, side and blade code combos for the current parameter in three steps. If
    ''' the current selection already matches a correction for this tool and material, nothing
    ''' changes. Otherwise, the first correction for this tool and material in list order is copied
    ''' into the combos. If there is none, cut types and sides are filtered by what the tool can do
    ''' and the default side is selected.
    ''' </summary>
    Private Sub PopolaFiltriMatDBCorr()
        If CurrentCutPar Is Nothing Then Exit Sub
        Dim tmpTool As VStudioClass.Tools
        ' Kept True while this method changes the combos and reset to False on each exit path
        ' after this line; the early exit above returns before it is set.
        InibisciComboSelChanged = True
        tmpTool = GetToolByCode(CurrentCutPar.ToolCode)
        For Each FoundType As VStudioClass.MatDBCorrections In Varie.lstMatDBCorrections
            ' A match needs all five values equal: tool and material from the parameter, and cut
            ' type, side and blade code taken from the combo texts.
            If FoundType.ToolCode = CurrentCutPar.ToolCode And FoundType.CutTypeDescription = cboCutTypeT.Text And FoundType.CutSide = cboSideT.Text And FoundType.BitCode = cbxBladeCode.Text And FoundType.MatCode = CurrentCutPar.MatCode Then
                InibisciComboSelChanged = False
                Exit Sub
            End If
        Next
        For Each FoundType As VStudioClass.MatDBCorrections In Varie.lstMatDBCorrections
            If FoundType.ToolCode = CurrentCutPar.ToolCode And FoundType.MatCode = CurrentCutPar.MatCode Then
                ' Setting Text picks the item with that text; combos on this window show the
                ' values from the correction list.
                cboCutTypeT.Text = FoundType.CutTypeDescription
                cboSideT.Text = FoundType.CutSide
                cbxBladeCode.Text = FoundType.BitCode
                InibisciComboSelChanged = False
                Exit Sub
            End If
        Next

        ' Relies on combo item i standing for TypeOfCut value i. Each item must be a ComboBoxItem
        ' or the cast throws.
        For i As Integer = 0 To cboCutTypeT.Items.Count - 1
            If VStudioClass.Utility.CanCut(tmpTool, CType(i, VStudioClass.EnumClass.TypeOfCut)) Then
                CType(Me.cboCutTypeT.Items.Item(i), ComboBoxItem).Visibility = Windows.Visibility.Visible
            Else
                CType(Me.cboCutTypeT.Items.Item(i), ComboBoxItem).Visibility = Windows.Visibility.Collapsed
            End If
        Next
        'controllo se il cut type è stato nascosto
        If cboCutTypeT.SelectedItem IsNot Nothing AndAlso CType(cboCutTypeT.SelectedItem, ComboBoxItem).Visibility = Windows.Visibility.Collapsed Then
            For i As Integer = 0 To cboCutTypeT.Items.Count - 1
                If CType(Me.cboCutTypeT.Items.Item(i), ComboBoxItem).Visibility = Windows.Visibility.Visible Then
                    cboCutTypeT.SelectedIndex = i
                    Exit For
                End If
            Next
        End If

        ' Side item 0 stands for the top side and item 1 for the reverse side, matching the help
        ' images where index 0 means "FU" and 1 means "FD".
        If tmpTool.TopSideCut = True Then
            CType(Me.cboSideT.Items.Item(0), ComboBoxItem).Visibility = Windows.Visibility.Visible
        Else
            CType(Me.cboSideT.Items.Item(0), ComboBoxItem).Visibility = Windows.Visibility.Collapsed
        End If

        If tmpTool.ReverseCut = True Then
            CType(Me.cboSideT.Items.Item(1), ComboBoxItem).Visibility = Windows.Visibility.Visible
        Else
            CType(Me.cboSideT.Items.Item(1), ComboBoxItem).Visibility = Windows.Visibility.Collapsed
        End If

        ' The default side is selected whether or not its item was just hidden; any value other
        ' than "FU" selects index 1.
        If tmpTool.DefaultSideCut = "FU" Then 'Default Cut Side
            cboSideT.SelectedIndex = 0
        Else
            cboSideT.SelectedIndex = 1
        End If

        InibisciComboSelChanged = False
    End Sub

End Class
