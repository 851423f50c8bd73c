' Wires up part of the cutting window's lifecycle: ISO file creation is passed on to Lav, the
' first render prepares the input area and panels, and layout updates apply the interface
' language. When QR import is enabled, the hidden txtQR box gets keyboard focus so that scanner
' input arrives there. The language pass waits for ControLoaded and then runs once, guarded by
' LinguaImpostata.
Imports SharpVectors.Converters
Imports <xmlns:ns="clr-namespace:Ink_Canvas;assembly=WPFLibrary">
Imports <xmlns:s="clr-namespace:SharpVectors.Converters;assembly=SharpVectors.Converters">
Imports System.Threading.Thread
Imports System.Windows
Imports System.Windows.Interop
Imports System.Windows.Ink
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports VStudioWDLL
Imports VStudioClass
Imports VStudioWDLL.LavorazioneShared
Imports VStudioWDLL.Bar128
Imports System.Windows.Interop.HwndSource
Imports System.Windows.Threading
Imports System.Printing
Imports System.Math

Partial Public Class frmCutting
    Inherits System.Windows.Window

#Region "Pubbliche"
#End Region

#Region "Funzione che crea il fileISO"
    ''' <summary>
    ''' Only calls Lav.CreaFileISO, so any file output comes from that method.
    ''' </summary>
    Private Sub AvviaCreaFileIso()
        Lav.CreaFileISO()
    End Sub

    Private Sub FineCreaFileIsoThread()

    End Sub
#End Region

#Region "ContentRendered"
    Private Sub frmCutting_ContentRendered(sender As Object, e As EventArgs) Handles Me.ContentRendered
        If VSettings.ImportDaBarQRCodeParlante = True Then
            cmdReader.Visibility = Windows.Visibility.Visible
            ' DoEvents runs on the window's dispatcher between the visibility change and the focus
            ' calls.
            DoEvents(Me.Dispatcher)
            'CARICOA IL FOCUS SU QUESTO CAMPO NASCOSTO
            'QUESTO SERVIRA' POI PER LEGGERE IL CODICE QR
            txtQR.Focus()
            ' Focus() sets logical focus, and Keyboard.Focus also sets keyboard focus, so typed
            ' input goes to txtQR.
            Keyboard.Focus(txtQR)
            DoEvents(Me.Dispatcher)

        Else
            txtQR.Visibility = Windows.Visibility.Hidden
        End If
        ' Both panels and the auto-load check are set whether or not QR import is on.
        grdDraw.Visibility = Visibility.Visible
        grdMainRight.Visibility = Visibility.Visible
        chkCaricaAuto.IsChecked = True

    End Sub
#End Region


    Private Sub frmCutting_LayoutUpdated(sender As Object, e As EventArgs) Handles Me.LayoutUpdated
        ' LayoutUpdated fires on many layout passes, so the flag limits translation to the first
        ' pass after the controls are loaded.
        If ControLoaded = True And LinguaImpostata = False Then

            ImpostaLingua(tabcontrolLayer, Title)
            ImpostaLingua(TabControlRightMULTIEXT, Title)
            ImpostaLingua(TabControlLeftMULTIEXT, Title)
            ImpostaLingua(grdMultipleLeft, Title)
            ImpostaLingua(grdMultipleRight, Title)
            ImpostaLingua(grdOutsideRighe, Title)
            ImpostaLingua(grdAreaMessaggi, Title)
            ImpostaLingua(grdMainLeft, Title)
            ImpostaLingua(grdMainRightt, Title)
            ImpostaLingua(grdAlertProf, Title)
            ImpostaLingua(grdAlertCaricatore, Title)
            ImpostaLingua(grdAbbassa, Title)
            ImpostaLingua(grdMessAll, Title)
            ImpostaLingua(grdVuoto, Title)
            ImpostaLingua(grdAsp, Title)
            ImpostaLingua(grdAttesaVuoto, Title)
            ImpostaLingua(grdChangeCmd, Title)
            ImpostaLingua(Grid3, Title)
            ImpostaLingua(Grid5, Title)
            ImpostaLingua(GrdCut, Title)
            ' Setting the flag makes every later layout pass skip all twenty ImpostaLingua calls.
            LinguaImpostata = True
        End If
    End Sub

End Class
