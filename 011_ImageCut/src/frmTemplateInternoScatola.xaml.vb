' A WPF dialog collects three box dimensions, a thickness and whether the measures are inner or
' outer, plus a tool and cut type for each of three cut lines. On load it localizes the window,
' zeroes the dimension boxes and shows each line's current tool icon. Each line button opens
' SceltaTool with the same list of enabled tools. A non-empty chosen code replaces that line's
' icon, tool and cut type. The caller reads the public fields after closing: Cancel leaves A, B
' and C at zero, while OK fills them only when every input is numeric and the three dimensions are
' positive.
Imports VStudioWDLL.DLLEngine
Imports dorvoNix
Imports VStudioWDLL
Imports VStudioClass
Imports VStudioClass.EnumClass
Imports System.Windows.Media.Imaging


Public Class frmTemplateInternoScatola
    ''' <summary>
    ''' Dimension results: zero after Cancel, and taken from the text boxes only when OK passes
    ''' validation.
    ''' </summary>
    Public Property A() As Double
    Public Property B() As Double
    Public Property C() As Double
    ''' <summary>
    ''' ToolA and ToolB start on the configured cut tool and ToolP on the half-cut tool; each can be
    ''' replaced through its line button.
    ''' </summary>
    Public ToolA As String = ICSetting.CutTool
    Public ToolP As String = ICSetting.HalfCutTool
    Public ToolB As String = ICSetting.CutTool
    ''' <summary>
    ''' Cut types paired with ToolA, ToolP and ToolB, kept in step with the chosen tool by the line
    ''' buttons and by OK.
    ''' </summary>
    Public LavA As EnumClass.TypeOfCut = EnumClass.TypeOfCut.Tang
    Public LavP As EnumClass.TypeOfCut = EnumClass.TypeOfCut.HalfCut
    Public lavB As EnumClass.TypeOfCut = EnumClass.TypeOfCut.Tang
    Public Thick As Double
    ''' <summary>
    ''' Set by the short/long radio buttons, which also swap the preview image.
    ''' </summary>
    Public Vlungo As Boolean = False
    Public MisureInterne As Boolean

    Private Sub cmdAnnulla_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdCancel.Click
        ' Zeroing the dimensions is what tells Cancel apart from OK once the window is gone.
        A = 0
        B = 0
        C = 0
        Me.Close()
    End Sub

    Private Sub Window_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        Lingua.ImpostaLingua(Me, Me.Title)
        ' Only the three dimension boxes are prefilled here; updTick is not set in this method.
        updA.Text = (Format(0, "0.0"))
        updB.Text = (Format(0, "0.0"))
        updC.Text = (Format(0, "0.0"))

        ' The icon path is built from the icon name of the tool code, so it follows whatever the
        ' current tool is.
        Me.imgL1.Source = New BitmapImage(New Uri("/immagini/" & GetToolIconName(Me.ToolA) & ".ico", UriKind.Relative))
        Me.imgL2.Source = New BitmapImage(New Uri("/immagini/" & GetToolIconName(Me.ToolP) & ".ico", UriKind.Relative))
        Me.imgL3.Source = New BitmapImage(New Uri("/immagini/" & GetToolIconName(Me.ToolB) & ".ico", UriKind.Relative))

    End Sub

    Private Sub cmdL1_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdL1.Click
        Dim frmp As New SceltaTool
        frmp.TipoDiTaglio = ""

        ' Each code is looked up and added only if enabled, so the list order follows these lines
        ' and disabled tools are left out.
        If GetToolByCode("T45BLUE").Enabled Then frmp.ListaTools.Add(GetToolByCode("T45BLUE"))
        If GetToolByCode("T50BLUE").Enabled Then frmp.ListaTools.Add(GetToolByCode("T50BLUE"))
        If GetToolByCode("T90GREY").Enabled Then frmp.ListaTools.Add(GetToolByCode("T90GREY"))
        If GetToolByCode("T90WHITE").Enabled Then frmp.ListaTools.Add(GetToolByCode("T90WHITE"))
        If GetToolByCode("TVCYAN").Enabled Then frmp.ListaTools.Add(GetToolByCode("TVCYAN"))
        If GetToolByCode("T90TANGREY").Enabled Then frmp.ListaTools.Add(GetToolByCode("T90TANGREY"))
        If GetToolByCode("T90XGREY").Enabled Then frmp.ListaTools.Add(GetToolByCode("T90XGREY"))
        If GetToolByCode("TOSCBLACK").Enabled Then frmp.ListaTools.Add(GetToolByCode("TOSCBLACK"))
        If GetToolByCode("TOSCXBLACK").Enabled Then frmp.ListaTools.Add(GetToolByCode("TOSCXBLACK"))

        ' The current tool is passed in as the previous selection.
        frmp.OldTool = Me.ToolA
        frmp.ShowDialog()

        ' An empty ChosenCode leaves the icon, tool and cut type unchanged.
        If frmp.ChosenCode <> "" Then
            Me.imgL1.Source = New BitmapImage(New Uri("/immagini/" & GetToolIconName(frmp.ChosenCode) & ".ico", UriKind.Relative))
            Me.ToolA = frmp.ChosenCode
            ' The cut type is reset to Tang on every change; OK may later turn it into Opening45.
            Me.LavA = EnumClass.TypeOfCut.Tang
        End If

    End Sub

    Private Sub cmdL2_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdL2.Click
        Dim frmp As New SceltaTool
        frmp.TipoDiTaglio = ""

        If GetToolByCode("T45BLUE").Enabled Then frmp.ListaTools.Add(GetToolByCode("T45BLUE"))
        If GetToolByCode("T50BLUE").Enabled Then frmp.ListaTools.Add(GetToolByCode("T50BLUE"))
        If GetToolByCode("T90GREY").Enabled Then frmp.ListaTools.Add(GetToolByCode("T90GREY"))
        If GetToolByCode("T90WHITE").Enabled Then frmp.ListaTools.Add(GetToolByCode("T90WHITE"))
        If GetToolByCode("TVCYAN").Enabled Then frmp.ListaTools.Add(GetToolByCode("TVCYAN"))
        If GetToolByCode("T90TANGREY").Enabled Then frmp.ListaTools.Add(GetToolByCode("T90TANGREY"))
        If GetToolByCode("T90XGREY").Enabled Then frmp.ListaTools.Add(GetToolByCode("T90XGREY"))
        If GetToolByCode("TOSCBLACK").Enabled Then frmp.ListaTools.Add(GetToolByCode("TOSCBLACK"))
        If GetToolByCode("TOSCXBLACK").Enabled Then frmp.ListaTools.Add(GetToolByCode("TOSCXBLACK"))

        frmp.OldTool = Me.ToolP
        frmp.ShowDialog()

        If frmp.ChosenCode <> "" Then
            Me.imgL2.Source = New BitmapImage(New Uri("/immagini/" & GetToolIconName(frmp.ChosenCode) & ".ico", UriKind.Relative))
            Me.ToolP = frmp.ChosenCode
            ' The cut type follows the tool's angle: a tool reporting CuttingAngle 45 gives
            ' HalfCut45, and one reporting 90 gives HalfCut.
            If GetToolByCode(Me.ToolP).CuttingAngle <> 90 Then
                LavP = EnumClass.TypeOfCut.HalfCut45
            Else
                LavP = EnumClass.TypeOfCut.HalfCut
            End If
        End If
    End Sub

    Private Sub cmdL3_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdL3.Click
        Dim frmp As New SceltaTool
        frmp.TipoDiTaglio = ""

        If GetToolByCode("T45BLUE").Enabled Then frmp.ListaTools.Add(GetToolByCode("T45BLUE"))
        If GetToolByCode("T50BLUE").Enabled Then frmp.ListaTools.Add(GetToolByCode("T50BLUE"))
        If GetToolByCode("T90GREY").Enabled Then frmp.ListaTools.Add(GetToolByCode("T90GREY"))
        If GetToolByCode("T90WHITE").Enabled Then frmp.ListaTools.Add(GetToolByCode("T90WHITE"))
        If GetToolByCode("TVCYAN").Enabled Then frmp.ListaTools.Add(GetToolByCode("TVCYAN"))
        If GetToolByCode("T90TANGREY").Enabled Then frmp.ListaTools.Add(GetToolByCode("T90TANGREY"))
        If GetToolByCode("T90XGREY").Enabled Then frmp.ListaTools.Add(GetToolByCode("T90XGREY"))
        If GetToolByCode("TOSCBLACK").Enabled Then frmp.ListaTools.Add(GetToolByCode("TOSCBLACK"))
        If GetToolByCode("TOSCXBLACK").Enabled Then frmp.ListaTools.Add(GetToolByCode("TOSCXBLACK"))

        frmp.OldTool = Me.ToolB
        frmp.ShowDialog()

        If frmp.ChosenCode <> "" Then
            Me.imgL3.Source = New BitmapImage(New Uri("/immagini/" & GetToolIconName(frmp.ChosenCode) & ".ico", UriKind.Relative))
            Me.ToolB = frmp.ChosenCode
            Me.lavB = EnumClass.TypeOfCut.Tang
        End If
    End Sub

    Private Sub cmdOKK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdOKK.Click
        ' Thickness only has to be numeric. It is not checked for being positive like the three
        ' dimensions.
        If IsNumeric(updA.Text) And IsNumeric(updB.Text) And IsNumeric(updC.Text) And IsNumeric(updTick.Text) Then
            ' The text is converted for a numeric comparison, so "0.0" fails and "12.5" passes. On
            ' failure the window stays open with no message.
            If updA.Text > 0 And updB.Text > 0 And updC.Text > 0 Then
                A = updA.Text
                B = updB.Text
                C = updC.Text
                Thick = updTick.Text
                ' Records whether the rbID radio button is checked at the moment OK is pressed.
                MisureInterne = rbID.IsChecked
                ' Only line A is switched to Opening45 for a non-90° tool; lavB keeps Tang
                ' whatever ToolB's angle is.
                If GetToolByCode(ToolA).CuttingAngle <> 90 Then LavA = EnumClass.TypeOfCut.Opening45
                Me.Close()
            End If
        End If
    End Sub

    Private Sub optShortV_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles optShortV.Checked
        ' Image load errors are swallowed. Because the image is set first, a failure also skips
        ' the Vlungo update.
        Try
            imgH.Source = New BitmapImage(New Uri("/images/Interno.png", UriKind.Relative))
            Vlungo = False
        Catch ex As Exception
        End Try
    End Sub

    Private Sub optLongeV_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles optLongeV.Checked
        ' As with the short option, Vlungo becomes True only if the preview image loads without
        ' throwing.
        Try
            imgH.Source = New BitmapImage(New Uri("/images/InternoLt.png", UriKind.Relative))
            Vlungo = True
        Catch ex As Exception
        End Try
    End Sub


End Class
