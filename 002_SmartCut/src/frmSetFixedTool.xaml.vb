' Lets the user pick a fixed tool for one head and writes the choice into HeadConfig. The working
' full code lives in ToolC, where "-----" means no tool. Loaded seeds ToolC from HeadConfig, and
' the tool picker, the material picker or the clear button can replace it. HeadConfig changes only
' on OK. After each pick, the tool's flags and the machine's knob settings decide whether the
' blade and head adjustment fields are shown. A hidden field holds -1000, which is reset to 0 when
' a later pick shows it again.
Imports VStudioClass
Imports VStudioWDLL

Public Class frmSetFixedTool
    'Riceve l'HeadConfig
    Public HeadConfig As VStudioWDLL.HeadConfig
    'E variabile string che conterrà il ToolCode, tool code, e il
    'tool del databit usato..
    Private ToolC As String = "-----"

    Private Sub cmdCancel_Click(sender As Object, e As RoutedEventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub

    Private Sub cmdSetTool_Click(sender As Object, e As RoutedEventArgs) Handles cmdSetTool.Click


        ' The picker gets the current code and the head number. An empty ChosenCode after it
        ' closes leaves every field unchanged.
        Dim f As SceltaToolDet = New SceltaToolDet
        f.AllowNoAccessoriesSelect = False
        f.SceltaPerFixedTool = False

        f.OldTool = ToolC
        f.HeadNumber = HeadConfig.HeadNumber

        f.ShowDialog()

        If f.ChosenCode <> "" Then
            'Comunque faccio vedere il source della figura relativa in ingresso
            imgFixedTool.Source = New BitmapImage(New Uri("/immagini/" & GetToolIconName(f.ChosenCode) + ".ico", UriKind.Relative))
            imgFixedTool.ToolTip = f.ChosenCode
            txtFixedTool.Text = f.ChosenCode
            ToolC = f.ChosenCode

            ' If the tool has no blade adjust message, -1000 marks the blade field unused and
            ' hides it. Otherwise a leftover -1000 becomes 0 before the field is shown.
            If GetToolByCode(ToolCodeBase(f.ChosenCode)).BladeAdjustMessage = False Then
                updBlade.Text = -1000
                updBlade.Visibility = Windows.Visibility.Hidden
                imgBlade.Visibility = Windows.Visibility.Hidden
            Else
                If updBlade.Text = "-1000" Then updBlade.Text = 0
                updBlade.Visibility = Windows.Visibility.Visible
                imgBlade.Visibility = Windows.Visibility.Visible
            End If
            ' The head field is hidden when the tool ignores head depth or the machine has no
            ' knob. With a motorized knob neither branch runs, so the head field keeps its
            ' previous value and visibility.
            If GetToolByCode(ToolCodeBase(f.ChosenCode)).IgnoreHeadDepthMessage Or Machine.PomelloRegolazione = EnumClass.TipoPomello.no_pomello Then
                updHead.Text = -1000
                updHead.Visibility = Windows.Visibility.Hidden
                imgHead.Visibility = Windows.Visibility.Hidden
            ElseIf Not Machine.PomelloneMotorizzato Then
                If updHead.Text = "-1000" Then updHead.Text = 0
                updHead.Visibility = Windows.Visibility.Visible
                imgHead.Visibility = Windows.Visibility.Visible
            End If


        End If
    End Sub

    Private Sub cmdOK_Click(sender As Object, e As RoutedEventArgs) Handles cmdOK.Click
        ' With a tool chosen, HeadConfig is written only when both fields are numeric; otherwise
        ' the window stays open. A hidden field holds -1000, which is numeric, so it passes and is
        ' stored as -1000.
        If ToolC <> "-----" Then
            If IsNumeric(updBlade.Text) And IsNumeric(updHead.Text) Then
                'Imposto l'HeadConfig
                HeadConfig.ToolCode = ToolCodeBase(ToolC)
                HeadConfig.ToolColor = Hex2RGB(GetToolByCode(ToolCodeBase(ToolC)).ToolColor)
                HeadConfig.ToolDescription = GetToolByCode(ToolCodeBase(ToolC)).ToolDescription
                HeadConfig.AccessoryToolCode = GetAccessoryCodeByToolCode(ToolC)
                HeadConfig.FullToolCode = ToolC
                HeadConfig.HeadKnobPosition = CDbl(updHead.Text)
                HeadConfig.BladeKnobPosition = CDbl(updBlade.Text)
                HeadConfig.HeadType = "P" 'sempre
                Me.Close()
            End If
        Else
            ' With no tool, every code becomes the placeholder, the colour is black and both
            ' positions are 0.
            HeadConfig.ToolCode = "-----"
            HeadConfig.ToolColor = Colors.Black
            HeadConfig.ToolDescription = "-----"
            HeadConfig.AccessoryToolCode = "-----"
            HeadConfig.FullToolCode = "-----"
            HeadConfig.HeadKnobPosition = 0
            HeadConfig.BladeKnobPosition = 0
            Me.Close()
        End If
    End Sub



    Private Sub frmSetFixedtool_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        ' Fields are filled only when a tool is already set. Here they can be hidden but are never
        ' shown again. Unlike the pick handlers, a motorized knob also hides the head field.
        If HeadConfig.ToolCode <> "-----" Then
            ToolC = HeadConfig.FullToolCode
            'Imposto il tool
            txtFixedTool.Text = HeadConfig.FullToolCode
            imgFixedTool.Source = New BitmapImage(New Uri("/immagini/" & GetToolIconName(ToolC) + ".ico", UriKind.Relative))
            imgFixedTool.ToolTip = ToolC
            'Imposto le altezze
            updBlade.Text = HeadConfig.BladeKnobPosition
            updHead.Text = HeadConfig.HeadKnobPosition

            If GetToolByCode(ToolCodeBase(HeadConfig.FullToolCode)).BladeAdjustMessage = False Then
                updBlade.Text = -1000
                updBlade.Visibility = Windows.Visibility.Hidden
                imgBlade.Visibility = Windows.Visibility.Hidden
            End If
            If GetToolByCode(ToolCodeBase(HeadConfig.FullToolCode)).IgnoreHeadDepthMessage Or Machine.PomelloRegolazione = EnumClass.TipoPomello.no_pomello Or Machine.PomelloneMotorizzato Then
                updHead.Text = -1000
                updHead.Visibility = Windows.Visibility.Hidden
                imgHead.Visibility = Windows.Visibility.Hidden
            End If

        End If
    End Sub

    Private Sub cmdDaMAtDb_Click(sender As Object, e As RoutedEventArgs) Handles cmdDaMAtDb.Click

        Dim f As New MaterialSelectionWindow
        f.PerMatTool = True
        f.ShowDialog()

        ' DetMatSel is Nothing when nothing was chosen. Otherwise the bit code is appended when it
        ' is not "-----". For example, tool T1 with bit B2 gives "T1-B2".
        If f.DetMatSel IsNot Nothing Then
            'Cambio in toolcode e
            ToolC = f.DetMatSel.ToolCode
            'Compondo il toolcodelabel
            'Costruisco la stringa aggiungendo, se diverso da -----,
            ' l'etichetta del bit.
            If f.DetMatSel.BitCode <> "-----" Then
                ToolC = ToolC & "-" & f.DetMatSel.BitCode
            End If
            'Comunque faccio vedere il source della figura relativa in ingresso e la regolazione dello sbraccio
            imgFixedTool.Source = New BitmapImage(New Uri("/immagini/" & GetToolIconName(ToolCodeBase(ToolC)) + ".ico", UriKind.Relative))
            imgFixedTool.ToolTip = ToolC
            txtFixedTool.Text = ToolC
            ' The same blade and head visibility rules apply as in cmdSetTool_Click.
            If GetToolByCode(ToolCodeBase(ToolC)).BladeAdjustMessage = False Then
                updBlade.Text = -1000
                updBlade.Visibility = Windows.Visibility.Hidden
                imgBlade.Visibility = Windows.Visibility.Hidden
            Else
                If updBlade.Text = "-1000" Then updBlade.Text = 0
                updBlade.Visibility = Windows.Visibility.Visible
                imgBlade.Visibility = Windows.Visibility.Visible
            End If
            If GetToolByCode(ToolCodeBase(ToolC)).IgnoreHeadDepthMessage Or Machine.PomelloRegolazione = EnumClass.TipoPomello.no_pomello Then
                updHead.Text = -1000
                updHead.Visibility = Windows.Visibility.Hidden
                imgHead.Visibility = Windows.Visibility.Hidden
            ElseIf Not Machine.PomelloneMotorizzato Then
                If updHead.Text = "-1000" Then updHead.Text = 0
                updHead.Visibility = Windows.Visibility.Visible
                imgHead.Visibility = Windows.Visibility.Visible
            End If

        End If
    End Sub

    Private Sub cmdDelAcc_Click(sender As Object, e As RoutedEventArgs) Handles cmdDelAcc.Click
        ' Only the window state is cleared. HeadConfig is reset only when OK then takes the
        ' "-----" branch. Both fields get 0 but keep their current visibility.
        ToolC = "-----"
        imgFixedTool.Source = Nothing
        txtFixedTool.Text = "-----"
        updBlade.Text = 0
        updHead.Text = 0
        imgFixedTool.ToolTip = "-----"
    End Sub
End Class
