' Part of the cutting window: it starts ISO file generation for the cutting station, sets which
' panels are visible once the window's content has rendered, and applies the interface language
' after the controls have loaded. The QR input box is either shown with focus or hidden, depending
' on a setting. Translation is tied to layout passes but guarded by a flag so that it runs once.
Imports System.Xml.Serialization
Imports System.Windows.Threading
Imports System.Windows.Input
Imports VStudioWDLL
Imports VStudioWDLL.LavorazioneShared
Imports VStudioWDLL.LavorazioneShared.Macchinario
Imports SharpVectors.Converters
Imports Velleman
Imports System.Windows.Controls.Primitives


Partial Public Class frmCutting
    Inherits System.Windows.Window


    Private Sub AvviaCreaFileIso()

        ' Only the cutting station value is passed, so this routine produces the ISO file for that
        ' station alone.
        Lav.CreaFileISO(VStudioClass.EnumClass.Stazioni.Taglio)

    End Sub

    Private Sub FineCreaFileIsoThread()

    End Sub

    Private Sub frmCutting_ContentRendered(sender As Object, e As System.EventArgs) Handles Me.ContentRendered

        If (VSettings.ImportDaBarQRCodeParlante) Then
            cmdReader.Visibility = Windows.Visibility.Visible
            Call DoEvents(Me.Dispatcher)

            ' Focus is requested both through the element and through the Keyboard class so that
            ' keystrokes go to txtQR.
            Me.txtQR.Focus()
            Keyboard.Focus(Me.txtQR)
            Call DoEvents(Me.Dispatcher)
        Else

            ' Hidden keeps the box's layout space, unlike Collapsed, so neighbouring controls do
            ' not shift.
            Me.txtQR.Visibility = Windows.Visibility.Hidden

        End If


        grdDraw.Visibility = Windows.Visibility.Visible


        grdMainRight.Visibility = Windows.Visibility.Visible

    End Sub

    Private Sub frmCutting_LayoutUpdated(sender As Object, e As System.EventArgs) Handles Me.LayoutUpdated

        ' LayoutUpdated fires on every layout pass, so passes before ControLoaded is true do
        ' nothing, and LinguaImpostata stops translation from repeating after it has run.
        If ControLoaded And Not LinguaImpostata Then

            Call Lingua.ImpostaLingua(tabcontrolLayer, Title)
            Call Lingua.ImpostaLingua(TabControlRightMULTIEXT, Title)
            Call Lingua.ImpostaLingua(TabControlLeftMULTIEXT, Title)
            Call Lingua.ImpostaLingua(grdMultipleLeft, Title)
            Call Lingua.ImpostaLingua(grdMultipleRight, Title)
            Call Lingua.ImpostaLingua(grdOutsideRighe, Title)
            Call Lingua.ImpostaLingua(grdAreaMessaggi, Title)
            Call Lingua.ImpostaLingua(grdMainLeft, Title)
            Call Lingua.ImpostaLingua(grdMainRightt, Title)
            Call Lingua.ImpostaLingua(grdAlertProf, Title)
            Call Lingua.ImpostaLingua(grdAbbassa, Title)
            Call Lingua.ImpostaLingua(grdMessAll, Title)
            Call Lingua.ImpostaLingua(grdVuoto, Title)
            Call Lingua.ImpostaLingua(grdAsp, Title)
            Call Lingua.ImpostaLingua(grdAttesaVuoto, Title)
            Call Lingua.ImpostaLingua(grdChangeCmd, Title)
            Call Lingua.ImpostaLingua(Grid3, Title)
            Call Lingua.ImpostaLingua(Grid5, Title)
            Call Lingua.ImpostaLingua(GrdCut, Title)

            ' Because the flag is set last, an ImpostaLingua call that throws leaves it False, and
            ' the next layout pass retries every container.
            LinguaImpostata = True

        End If


    End Sub




End Class
