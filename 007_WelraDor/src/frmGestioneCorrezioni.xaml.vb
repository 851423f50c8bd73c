' A WPF dialog for editing one tool's set of cut corrections. The caller sets InitialCorrections
' before the window loads, and Loaded copies those values into the edit fields, labels and tool
' icon. OK copies the identity fields plus the edited texts into FinalCorrections and clears
' Canceled, so Canceled tells the caller whether to read FinalCorrections. While an edit field has
' focus, a help picture chosen from cut side, cut type and tool settings is shown. Leaving any
' field clears the picture, and its border is shown only while a picture is set.
Imports System.Windows
Imports System.Windows.Media.Imaging
Imports VStudioClass
Imports VStudioClass.EnumClass

Public Class frmGestioneCorrezioni

    ''' <summary>
    ''' Defaults to True, so any close other than OK (Cancel button or the window's close box)
    ''' reports cancellation; only cmdOK_Click sets it False.
    ''' </summary>
    Public Canceled As Boolean = True
    ''' <summary>
    ''' Must be assigned before Loaded runs, because Loaded and every GotFocus handler read it. If
    ''' it is Nothing, Loaded falls into its Catch and disables OK.
    ''' </summary>
    Public InitialCorrections As ToolCorrections
    ''' <summary>
    ''' Filled only by cmdOK_Click, so its contents are meaningful only when Canceled is False.
    ''' </summary>
    Public FinalCorrections As New ToolCorrections

    Private Sub frmCorrezione_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Lingua.ImpostaLingua(Me, Me.Title)
        Try
            Me.lblToolCode.Content = InitialCorrections.ToolCode
            Me.lblTypeOfCut.Content = InitialCorrections.CutTypeDescription
            Me.lblSide.Content = InitialCorrections.CutSide
            ' The inner Try keeps a missing or unloadable icon from aborting the rest of the load;
            ' the image simply stays empty.
            Try
                Me.imgTool.Source = New BitmapImage(New Uri("/Images/" & Utility.GetToolIconName(InitialCorrections.ToolCode) & ".ico", UriKind.Relative))
            Catch
            End Try
            Me.updCorrectionEnd.Text = InitialCorrections.CorrectionEnd
            Me.updCorrectionStart.Text = InitialCorrections.CorrectionStart
            Me.updSizeX.Text = InitialCorrections.OpeningSizeCorrectionX
            Me.updSizeY.Text = InitialCorrections.OpeningSizeCorrectionY
            Me.updTipCorrection.Text = InitialCorrections.TipCorrection
            Me.updOAStart.Text = InitialCorrections.OpenAngleCorrectionStart
            Me.updOAEnd.Text = InitialCorrections.OpenAngleCorrectionEnd
            Me.updRetStart.Text = InitialCorrections.CorrectionStartReturnCut
            Me.updRetEnd.Text = InitialCorrections.CorrectionEndReturnCut
            Me.updOffsetZ.Text = InitialCorrections.OffsetZ
            ' The return-cut fields stay editable only for the Siperimpose and TgtOpen cut types.
            ' For other types they are disabled but still show the loaded values, which OK then
            ' copies back unchanged.
            If InitialCorrections.CutTypeCode <> TypeOfCut.Siperimpose And InitialCorrections.CutTypeCode <> TypeOfCut.TgtOpen Then
                Me.updRetEnd.IsEnabled = False
                Me.updRetStart.IsEnabled = False
            End If
        Catch ex As Exception
            ' Any failure while filling the form disables OK, so a partly filled form cannot be
            ' saved; Cancel still closes the window.
            Me.cmdOK.IsEnabled = False
        End Try
    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As RoutedEventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub

    Private Sub cmdOK_Click(sender As Object, e As RoutedEventArgs) Handles cmdOK.Click
        ' Identity fields come from InitialCorrections rather than from the labels, so the dialog
        ' never changes which tool, cut type or side the corrections belong to.
        FinalCorrections.ToolCode = InitialCorrections.ToolCode
        FinalCorrections.CutTypeCode = InitialCorrections.CutTypeCode
        FinalCorrections.CutTypeDescription = InitialCorrections.CutTypeDescription
        FinalCorrections.CutSide = InitialCorrections.CutSide
        FinalCorrections.CorrectionEnd = updCorrectionEnd.Text
        FinalCorrections.CorrectionStart = updCorrectionStart.Text
        FinalCorrections.OpeningSizeCorrectionX = updSizeX.Text
        FinalCorrections.OpeningSizeCorrectionY = updSizeY.Text
        FinalCorrections.TipCorrection = updTipCorrection.Text
        FinalCorrections.OpenAngleCorrectionStart = updOAStart.Text
        FinalCorrections.OpenAngleCorrectionEnd = updOAEnd.Text
        FinalCorrections.CorrectionStartReturnCut = updRetStart.Text
        FinalCorrections.CorrectionEndReturnCut = updRetEnd.Text
        FinalCorrections.OffsetZ = updOffsetZ.Text
        ' Set only after every assignment above has succeeded. If one of them throws, Canceled
        ' stays True.
        Me.Canceled = False
        Close()
    End Sub

    ''' <summary>
    ''' Linear scan of ParametriMacchina.listaTools that returns the first tool whose ToolCode
    ''' matches, or Nothing when no tool matches.
    ''' </summary>
    Private Function GetToolByCode(ToolCode As String) As Tools
        For Each t In ParametriMacchina.listaTools
            If t.ToolCode = ToolCode Then
                Return t
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' LayoutUpdated runs after layout passes, so the border follows whatever the focus handlers
    ''' last set. Hidden, unlike Collapsed, keeps the border's space reserved.
    ''' </summary>
    Private Sub imgHelp_LayoutUpdated(sender As Object, e As EventArgs) Handles imgHelp.LayoutUpdated
        If imgHelp.Source IsNot Nothing Then
            brdH.Visibility = Visibility.Visible
        Else
            brdH.Visibility = Visibility.Hidden
        End If
    End Sub

    ''' <summary>
    ''' One handler for all ten fields clears the picture on leaving, and the next field's GotFocus
    ''' sets a new one.
    ''' </summary>
    Private Sub updCorrectionStart_LostFocus(sender As Object, e As RoutedEventArgs) Handles updCorrectionStart.LostFocus, updCorrectionEnd.LostFocus, updSizeY.LostFocus, updSizeX.LostFocus, updTipCorrection.LostFocus, updRetStart.LostFocus, updRetEnd.LostFocus, updOAStart.LostFocus, updOAEnd.LostFocus, updOffsetZ.LostFocus
        imgHelp.Source = Nothing
    End Sub

    Private Sub updOffsetZ_GotFocus(sender As Object, e As RoutedEventArgs) Handles updOffsetZ.GotFocus
        Dim url As String
        ' Compared exactly against "FaceUP", while the newhelpimg handlers upper-case CutSide
        ' before comparing.
        If InitialCorrections.CutSide = "FaceUP" Then
            ' Only StraightLf gets the Lf picture; every other cut type falls to the Rh picture.
            If InitialCorrections.CutTypeCode = TypeOfCut.StraightLf Then
                url = "/images/FUV_Lf-01.PNG"
            Else
                url = "/images/FUV_Rh-01.PNG"
            End If
        Else
            ' Face-down pictures split on the tool's InvertCutFaceDown flag: FDV when it is set,
            ' FDB otherwise.
            If GetToolByCode(InitialCorrections.ToolCode).InvertCutFaceDown Then
                If InitialCorrections.CutTypeCode = TypeOfCut.StraightLf Then
                    url = "/images/FDV_Lf-01.PNG"
                Else
                    url = "/images/FDV_Rh-01.PNG"
                End If
            Else
                If InitialCorrections.CutTypeCode = TypeOfCut.StraightLf Then
                    url = "/images/FDB_Lf-01.PNG"
                Else
                    url = "/images/FDB_Rh-01.PNG"
                End If
            End If
        End If
        Me.imgHelp.Source = New BitmapImage(New Uri(url, UriKind.Relative))
    End Sub

    Private Sub updSizeX_GotFocus(sender As Object, e As RoutedEventArgs) Handles updSizeX.GotFocus
        Me.imgHelp.Source = New BitmapImage(New Uri("/images/OpeningW-01.PNG", UriKind.Relative))
    End Sub

    Private Sub updSizeY_GotFocus(sender As Object, e As RoutedEventArgs) Handles updSizeY.GotFocus
        Me.imgHelp.Source = New BitmapImage(New Uri("/images/OpeningH-01.PNG", UriKind.Relative))
    End Sub

    Private Sub updCorrectionStart_GotFocus(sender As Object, e As RoutedEventArgs) Handles updCorrectionStart.GotFocus
        ' The name joins the numeric cut type, the tool's EntrataLama, a start/end letter, a
        ' field-group code and the side. For example, cut type 3, EntrataLama 2 and side "faceup"
        ' give /images/newhelpimg/3-2-P-BI-FU.PNG, and any side other than FACEUP yields FD.
        Dim url = "/images/newhelpimg/" & CInt(InitialCorrections.CutTypeCode) & "-" & GetToolByCode(InitialCorrections.ToolCode).EntrataLama & "-P-BI-" & IIf(InitialCorrections.CutSide.ToUpper = "FACEUP", "FU", "FD") & ".PNG"
        Me.imgHelp.Source = New BitmapImage(New Uri(url, UriKind.Relative))
    End Sub

    Private Sub updCorrectionEnd_GotFocus(sender As Object, e As RoutedEventArgs) Handles updCorrectionEnd.GotFocus
        ' Same scheme as the start field, with A in place of P for the end value.
        Dim url = "/images/newhelpimg/" & CInt(InitialCorrections.CutTypeCode) & "-" & GetToolByCode(InitialCorrections.ToolCode).EntrataLama & "-A-BI-" & IIf(InitialCorrections.CutSide.ToUpper = "FACEUP", "FU", "FD") & ".PNG"
        Me.imgHelp.Source = New BitmapImage(New Uri(url, UriKind.Relative))
    End Sub

    Private Sub updRetStart_GotFocus(sender As Object, e As RoutedEventArgs) Handles updRetStart.GotFocus
        ' Return-cut pictures depend only on the tool's InvertCutFaceUp flag, and both choices are
        ' the Lf variant whatever the cut side.
        If GetToolByCode(InitialCorrections.ToolCode).InvertCutFaceUp Then
            Me.imgHelp.Source = New BitmapImage(New Uri("/images/VGEn_Lf_Inv-01.PNG", UriKind.Relative))
        Else
            Me.imgHelp.Source = New BitmapImage(New Uri("/images/VGEn_Lf-01.PNG", UriKind.Relative))
        End If
    End Sub

    Private Sub updRetEnd_GotFocus(sender As Object, e As RoutedEventArgs) Handles updRetEnd.GotFocus
        If GetToolByCode(InitialCorrections.ToolCode).InvertCutFaceUp Then
            Me.imgHelp.Source = New BitmapImage(New Uri("/images/VGEx_Lf_Inv-01.PNG", UriKind.Relative))
        Else
            Me.imgHelp.Source = New BitmapImage(New Uri("/images/VGEx_Lf-01.PNG", UriKind.Relative))
        End If
    End Sub

    Private Sub updOAStart_GotFocus(sender As Object, e As RoutedEventArgs) Handles updOAStart.GotFocus
        ' The open-angle fields use BE where the plain correction fields use BI; P still marks
        ' start.
        Dim url = "/images/newhelpimg/" & CInt(InitialCorrections.CutTypeCode) & "-" & GetToolByCode(InitialCorrections.ToolCode).EntrataLama & "-P-BE-" & IIf(InitialCorrections.CutSide.ToUpper = "FACEUP", "FU", "FD") & ".PNG"
        Me.imgHelp.Source = New BitmapImage(New Uri(url, UriKind.Relative))
    End Sub

    Private Sub updOAEnd_GotFocus(sender As Object, e As RoutedEventArgs) Handles updOAEnd.GotFocus
        ' End of the open-angle pair, so it combines A with BE.
        Dim url = "/images/newhelpimg/" & CInt(InitialCorrections.CutTypeCode) & "-" & GetToolByCode(InitialCorrections.ToolCode).EntrataLama & "-A-BE-" & IIf(InitialCorrections.CutSide.ToUpper = "FACEUP", "FU", "FD") & ".PNG"
        Me.imgHelp.Source = New BitmapImage(New Uri(url, UriKind.Relative))
    End Sub

    ''' <summary>
    ''' Fixed picture, independent of tool, side and cut type.
    ''' </summary>
    Private Sub updTipCorrection_GotFocus(sender As Object, e As RoutedEventArgs) Handles updTipCorrection.GotFocus
        Me.imgHelp.Source = New BitmapImage(New Uri("/images/Tip_Correction-01.PNG", UriKind.Relative))
    End Sub
End Class
