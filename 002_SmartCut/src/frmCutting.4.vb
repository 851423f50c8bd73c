' Turns a scanned code string into a cutting job for the left station, the right station or both,
' and drives the scanner text box and the tool-holder colour indicators. The text box handler
' waits for a closing "/$", splits the string on "/", picks stations from machine settings or a
' dialog, and resets those stations. It then builds one WPassepartout per side, each holding a
' single PassElement whose shape class is chosen by a code field. Both sides are built from the
' same parsed values, but only the selected sides are added to the shared
' ListaPassLeft/ListaPassRight lists, redrawn and given materials. cmdPresetColor is separate: it
' shows each head's configured tool as a colour on three ellipses.
#Region " Imports "

Imports System.Windows
Imports System.Windows.Media.Imaging
Imports System.Windows.Controls
Imports System.Windows.Shapes
Imports VSTUDIOWDLL.modFunzioni
Imports VSTUDIOWDLL.modMachineLayersSVG
Imports VSTUDIOWDLL.modSuperfici
Imports VSTUDIOWDLL.modVariabili

Imports VSTUDIOWDLL
Imports VSTUDIOWDLL.LavorazioneShared
Imports VSTUDIOCLASS
Imports VSTUDIOCLASS.Mat
Imports SharpVectors.Runtime
Imports SharpVectors.Renderers.Wpf
Imports System.Windows.Markup
Imports System.Windows.Media
Imports _0_WPFLibrary

#End Region

Partial Public Class frmCutting
    Inherits System.Windows.Window

#Region " Properties "

#End Region

#Region " Private Methods "


    ''' <summary>
    ''' Runs on every text change but acts only once the text, ignoring line breaks, ends in "/$".
    ''' Each place that empties txtQR re-enters this handler with empty text, which fails that test,
    ''' so clearing does not recurse.
    ''' </summary>
    Private Sub txtQR_TextChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles txtQR.TextChanged

        If txtQR.Text.Replace(vbLf, "").Replace(vbCr, "").EndsWith("/$") Then


            If Not IsValidQRcode(txtQR.Text.Replace(vbLf, "").Replace(vbCr, "")) Then

                MsgBox("Invalid Format: " & txtQR.Text)
                txtQR.Text = ""
                Exit Sub

            End If

            ' Field layout as used below: 0 and 1 are outer width and height, and 2 to 5 are
            ' margins (2 and 4 on width, 3 and 5 on height, with 2 and 3 also giving the inner X/Y
            ' offset). Then 6 holds tool speeds, 7 cut types, 8 the pass count, 9 pass spacings,
            ' 10 the shape code and 11 materials, with 12 a path when there are exactly 15 fields.
            ' List fields use ";" separators.
            Dim strArray() As String = txtQR.Text.Split("/"c)

            ' The pass count later becomes CShort tool numbers, so a count above Short.MaxValue is
            ' rejected before any station is touched.
            If strArray.Length > 8 AndAlso Val(strArray(8)) > Short.MaxValue Then

                MsgBox("Invalid Format: " & txtQR.Text)
                txtQR.Text = ""
                Exit Sub

            End If

            ' Single-station machines keep "L". The checks below use Contains, so a value holding
            ' both letters processes both sides.
            Dim stations As String = "L"
            Dim LargP As Double
            Dim AltP As Double


            Dim wp As WPassepartout
            Dim wp1 As WPassepartout
            Dim oPass As PassElement

            Dim LargI As Double
            Dim AltI As Double
            Dim Xpass As Double
            Dim Ypass As Double
            Dim NumPassate As Integer

            Dim lstTools As List(Of Short)
            Dim lstMaterial As List(Of String)
            Dim lstQuotaP As List(Of Double)
            Dim lstTypeOfCut As List(Of EnumClass.TypeOfCut)
            Dim lstToolSpeed As List(Of String)

            If VSTUDIOWDLL.LavorazioneShared.Machine.Stations = 2 Or VSTUDIOWDLL.LavorazioneShared.VSettings.Virtual2Stations Then


                If VSTUDIOWDLL.LavorazioneShared.VSettings.UsaSoloStazione = VSTUDIOCLASS.EnumClass.Stazioni.Sinistra Then
                    stations = "L"

                ElseIf VSTUDIOWDLL.LavorazioneShared.VSettings.UsaSoloStazione = VSTUDIOCLASS.EnumClass.Stazioni.Destra Then
                    stations = "R"

                Else

                    Dim frm As New frmStations
                    frm.ShowDialog()

                    ' A dialog closed without a choice leaves stations as Nothing, so the code
                    ' falls back to the left side.
                    If Not frm.stations Is Nothing Then

                        stations = frm.stations

                    Else

                        stations = "L"
                    End If

                End If


            End If

            ' Resets each selected station before the new job is added: ClearLeft/ClearRight, the
            ' station's saved ActualWPass file and its squaring-cut list.
            If stations.Contains("L") Then
                ClearLeft(False)
                IO.File.Delete(VSTUDIOWDLL.LavorazioneShared.PathSettings & "\ActualWPassL.vds")
                VSTUDIOWDLL.LavorazioneShared.lstTagliSquadraSX.Clear()

            End If


            If stations.Contains("R") Then

                ClearRight(False)
                IO.File.Delete(VSTUDIOWDLL.LavorazioneShared.PathSettings & "\ActualWPassR.vds")
                VSTUDIOWDLL.LavorazioneShared.lstTagliSquadraDX.Clear()

            End If


            LargP = Val(strArray(0))
            AltP = Val(strArray(1))

            ' Both sides are always built from the same dimensions. wp1 differs only in its
            ' origin, which puts its right edge on the right-hand piece zero (X_ZeroPezzoDX minus
            ' the width).
            wp = New WPassepartout(LargP, AltP)
            wp1 = New WPassepartout(LargP, AltP)
            wp.UM = VSTUDIOWDLL.LavorazioneShared.VSettings.UM
            wp1.UM = VSTUDIOWDLL.LavorazioneShared.VSettings.UM
            'allinea dx

            wp1.Origin = New System.Windows.Point(VSTUDIOWDLL.LavorazioneShared.Machine.X_ZeroPezzoDX - (LargP), 0)

            If strArray.Count = 15 Then

                wp.Path = strArray(12)
                wp1.Path = strArray(12)
            End If

            ' With the bottom layer as reference, the inner opening is the outer size minus the
            ' margins. Otherwise the opening shrinks by the spacing on both sides for each pass
            ' after the first, and the origin moves in by the same amount. Example: width 500,
            ' margins 50 and 50, 3 passes, spacing 5. Bottom gives 400 at X 50; other references
            ' give 500-100-2*2*5 = 380 at X 50+2*5 = 60. Val reads only the leading number, so
            ' "5;6" in field 9 uses 5 here.
            If VSTUDIOWDLL.LavorazioneShared.VSettings.ReferencedLayer = "Bottom" Then
                LargI = LargP - Val(strArray(2)) - Val(strArray(4))
                AltI = AltP - Val(strArray(3)) - Val(strArray(5))
                Xpass = Val(strArray(2))
                Ypass = Val(strArray(3))
            Else
                LargI = LargP - Val(strArray(2)) - Val(strArray(4)) - (2 * (Val(strArray(8)) - 1) * Val(strArray(9)))
                AltI = AltP - Val(strArray(3)) - Val(strArray(5)) - (2 * (Val(strArray(8)) - 1) * Val(strArray(9)))
                Xpass = Val(strArray(2)) + (Val(strArray(8)) - 1) * Val(strArray(9))
                Ypass = Val(strArray(3)) + (Val(strArray(8)) - 1) * Val(strArray(9))
            End If

            NumPassate = CInt(Val(strArray(8)))

            lstTools = New List(Of Short)

            ' String.Split always returns at least one item, so Last cannot fail here. A short
            ' list is padded by repeating its last entry until there is one material per pass.
            lstMaterial = strArray(11).Split(";"c).ToList
            If lstMaterial.Count < NumPassate Then
                Dim LastItem As String = lstMaterial.Last

                For n As Integer = lstMaterial.Count To NumPassate - 1

                    lstMaterial.Add(LastItem)

                Next

            End If

            ' Spacings sit between passes, so NumPassate-1 values are needed; for example, 4
            ' passes with "3" becomes 3;3;3. Values are parsed with the invariant culture, so "."
            ' is the decimal separator.
            lstQuotaP = strArray(9).Split(";"c).Select(Function(x) Double.Parse(x, System.Globalization.CultureInfo.InvariantCulture)).ToList
            If lstQuotaP.Count < NumPassate - 1 Then
                Dim LastItem As Double = lstQuotaP.Last

                For n As Integer = lstQuotaP.Count To NumPassate - 2

                    lstQuotaP.Add(LastItem)

                Next

            End If

            ' Cut types arrive as integer enum values, one per pass, and are padded the same way
            ' as the materials.
            lstTypeOfCut = strArray(7).Split(";"c).Select(Function(x) CType(Integer.Parse(x), EnumClass.TypeOfCut)).ToList
            If lstTypeOfCut.Count < NumPassate Then
                Dim LastItem As EnumClass.TypeOfCut = lstTypeOfCut.Last

                For n As Integer = lstTypeOfCut.Count To NumPassate - 1

                    lstTypeOfCut.Add(LastItem)

                Next

            End If


            ' Tool speeds stay as strings, one per pass, with the last one repeated for any
            ' missing passes.
            lstToolSpeed = strArray(6).Split(";"c).ToList
            If lstToolSpeed.Count < NumPassate Then
                Dim LastItem As String = lstToolSpeed.Last

                For n As Integer = lstToolSpeed.Count To NumPassate - 1

                    lstToolSpeed.Add(LastItem)

                Next

            End If

            ' Tools are numbered 1 to NumPassate in pass order; the earlier Short.MaxValue check
            ' keeps CShort in range.
            For n As Integer = 1 To NumPassate

                lstTools.Add(CShort(n))

            Next


            ' Placeholder element: an unrecognised shape code leaves this empty PassElement, and
            ' it is still added to both sides.
            oPass = New PassElement(Nothing)

            Select Case strArray(10)

                Case "S001"
                    Dim pp As New S001(LargI, AltI, CInt(Val(strArray(8))), lstQuotaP, Xpass, Ypass)
                    oPass = New PassElement(pp, lstTools, lstTypeOfCut, lstToolSpeed, False, Nothing)
                Case "S002"
                    Dim pp As New S002(LargI, AltI, CInt(Val(strArray(8))), lstQuotaP, Xpass, Ypass)
                    oPass = New PassElement(pp, lstTools, lstTypeOfCut, lstToolSpeed, False, Nothing)
                Case "S003"
                    Dim pp As New S003(LargI, AltI, CInt(Val(strArray(8))), lstQuotaP, Xpass, Ypass)
                    oPass = New PassElement(pp, lstTools, lstTypeOfCut, lstToolSpeed, False, Nothing)
                Case "S004"
                    Dim pp As New S004(LargI, AltI, CInt(Val(strArray(8))), lstQuotaP, Xpass, Ypass)
                    oPass = New PassElement(pp, lstTools, lstTypeOfCut, lstToolSpeed, False, Nothing)

                ' S005 and S006 are built twice. A throwaway instance at origin 0,0 supplies
                ' offsets that move the origin and shrink the inner size, and the second instance
                ' is built with the corrected values.
                Case "S005"

                    Dim pp As New S005(LargI, AltI, CInt(Val(strArray(8))), lstQuotaP, 0, 0)
                    Xpass += pp.OffsetOriginPosition.Width
                    Ypass += pp.OffsetOriginPosition.Height

                    LargI -= pp.OffsetGlobalInternalSize.Width
                    AltI -= pp.OffsetGlobalInternalSize.Height

                    Dim pp1 As New S005(LargI, AltI, CInt(Val(strArray(8))), lstQuotaP, Xpass, Ypass)

                    oPass = New PassElement(pp1, lstTools, lstTypeOfCut, lstToolSpeed, False, Nothing)


                Case "S006"

                    Dim pp As New S006(LargI, AltI, CInt(Val(strArray(8))), lstQuotaP, 0, 0)
                    Xpass += pp.OffsetOriginPosition.Width
                    Ypass += pp.OffsetOriginPosition.Height

                    LargI -= pp.OffsetGlobalInternalSize.Width
                    AltI -= pp.OffsetGlobalInternalSize.Height

                    Dim pp1 As New S006(LargI, AltI, CInt(Val(strArray(8))), lstQuotaP, Xpass, Ypass)

                    oPass = New PassElement(pp1, lstTools, lstTypeOfCut, lstToolSpeed, False, Nothing)
                Case "S007"
                    Dim pp As New S007(LargI, AltI, CInt(Val(strArray(8))), lstQuotaP, Xpass, Ypass)
                    oPass = New PassElement(pp, lstTools, lstTypeOfCut, lstToolSpeed, False, Nothing)

                Case "S008"
                    Dim pp As New S008(LargI, AltI, CInt(Val(strArray(8))), lstQuotaP, Xpass, Ypass)
                    oPass = New PassElement(pp, lstTools, lstTypeOfCut, lstToolSpeed, False, Nothing)

                Case "S009"
                    Dim pp As New S009(LargI, AltI, CInt(Val(strArray(8))), lstQuotaP, Xpass, Ypass)
                    oPass = New PassElement(pp, lstTools, lstTypeOfCut, lstToolSpeed, False, Nothing)

                Case "S010"

                    Dim pp As New S010(LargI, AltI, CInt(Val(strArray(8))), lstQuotaP, Xpass, Ypass)
                    oPass = New PassElement(pp, lstTools, lstTypeOfCut, lstToolSpeed, False, Nothing)

            End Select

            wp.PassElements.Add(oPass)
            ' The right side gets a Clone, not the same PassElement instance used on the left.
            wp1.PassElements.Add(oPass.Clone)

            If stations.Contains("L") Then

                ' Left-station offsets are added to both coordinates; CDbl reads the spin-box text
                ' with the current culture.
                If CDbl(updDistX.Text) <> 0 Or CDbl(updDistY.Text) <> 0 Then

                    wp.Origin = New Windows.Point(wp.Origin.X + CDbl(updDistX.Text), wp.Origin.Y + CDbl(updDistY.Text))

                End If

                VSTUDIOWDLL.LavorazioneShared.ListaPassLeft.Add(wp)

                RedrawAllPass(VSTUDIOCLASS.EnumClass.Stazioni.Sinistra)

                ' Applies the layers present in the job just appended, which is the last list
                ' item, to the left station.
                SetLayer(LayerPresentiPass(VSTUDIOWDLL.LavorazioneShared.ListaPassLeft(VSTUDIOWDLL.LavorazioneShared.ListaPassLeft.Count - 1)), VSTUDIOCLASS.EnumClass.Stazioni.Sinistra)

            End If

            If stations.Contains("R") Then


                ' On the right station the X offset is subtracted, because that side is aligned
                ' from the right zero, while Y is added as on the left.
                If CDbl(updDistX1.Text) <> 0 Or CDbl(updDistY1.Text) <> 0 Then

                    wp1.Origin = New Windows.Point(wp1.Origin.X - CDbl(updDistX1.Text), wp1.Origin.Y + CDbl(updDistY1.Text))

                End If

                VSTUDIOWDLL.LavorazioneShared.ListaPassRight.Add(wp1)
                RedrawAllPass(VSTUDIOCLASS.EnumClass.Stazioni.Destra)
                SetLayer(LayerPresentiPass(VSTUDIOWDLL.LavorazioneShared.ListaPassRight(VSTUDIOWDLL.LavorazioneShared.ListaPassRight.Count - 1)), VSTUDIOCLASS.EnumClass.Stazioni.Destra)


            End If

            ' Each pass's material name is looked up in mats.xml, which is reloaded for every
            ' pass. Only names found there are written into that pass's TXTL text box on the
            ' selected stations; unknown names leave the box unchanged.
            For nPassata As Integer = 1 To NumPassate

                Dim matFound As Mat = VSTUDIOCLASS.Mat.LoadFromFile(VSTUDIOWDLL.LavorazioneShared.PathSettings & "\settings\mats.xml", lstMaterial(nPassata - 1).Trim)

                If Not matFound Is Nothing Then

                    If stations.Contains("L") Then

                        CType(LayerGetObject("TXTL", nPassata, VSTUDIOCLASS.EnumClass.Stazioni.Sinistra), System.Windows.Controls.TextBox).Text = lstMaterial(nPassata - 1).Trim

                    End If

                    If stations.Contains("R") Then

                        CType(LayerGetObject("TXTL", nPassata, VSTUDIOCLASS.EnumClass.Stazioni.Destra), System.Windows.Controls.TextBox).Text = lstMaterial(nPassata - 1).Trim

                    End If

                End If

            Next

            ' Empties the box so the next scan starts from nothing.
            txtQR.Text = ""
        End If

    End Sub

    ''' <summary>
    ''' The icon shows ReaderV while txtQR has focus and ReaderR once focus leaves, indicating
    ''' whether scanner input will land in the box.
    ''' </summary>
    Private Sub txtQR_GotFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles txtQR.GotFocus

        imgReaderV.Source = New Imaging.BitmapImage(New Uri("/immagini/ReaderV.ico", UriKind.Relative))

    End Sub

    Private Sub txtQR_LostFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles txtQR.LostFocus

        imgReaderV.Source = New Imaging.BitmapImage(New Uri("/immagini/ReaderR.ico", UriKind.Relative))

    End Sub

    ''' <summary>
    ''' Clears leftover text and gives the box focus, so the next scanner input is read as a fresh
    ''' code.
    ''' </summary>
    Private Sub cmdReader_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdReader.Click

        txtQR.Text = ""
        txtQR.Focus()

    End Sub

    ''' <summary>
    ''' Each configured head 1 to 3 takes its tool's ToolColor, converted from hex. Head numbers
    ''' outside 1 to 3 are ignored, and heads with no configuration stay transparent.
    ''' </summary>
    Private Sub cmdPresetColor()

        ' Head 3 is hidden when there are fewer than 3 holders, and head 2 when there are fewer
        ' than 2. Head 1 is never hidden, and nothing here makes a hidden ellipse visible again.
        If Machine.ToolHolders < 3 Then ellH3.Visibility = System.Windows.Visibility.Hidden
        If Machine.ToolHolders < 2 Then ellH2.Visibility = System.Windows.Visibility.Hidden

        ' All three fills are reset first, so a head missing from the current preset does not keep
        ' its previous colour.
        ellH1.Fill = New SolidColorBrush(Colors.Transparent)
        ellH2.Fill = New SolidColorBrush(Colors.Transparent)
        ellH3.Fill = New SolidColorBrush(Colors.Transparent)

        For Each Hc As HeadConfig In MachinePreset.HeadsConfiguration

            Select Case Hc.HeadNumber

                Case 1

                    ellH1.Fill = New SolidColorBrush(Hex2RGB(GetToolByCode(Hc.ToolCode).ToolColor))

                Case 2

                    ellH2.Fill = New SolidColorBrush(Hex2RGB(GetToolByCode(Hc.ToolCode).ToolColor))

                Case 3

                    ellH3.Fill = New SolidColorBrush(Hex2RGB(GetToolByCode(Hc.ToolCode).ToolColor))

            End Select

        Next

    End Sub

#End Region

End Class
