' A WPF dialog collects three dimensions (A, B, C), a thickness, and two cut types, each paired
' with a tool code whose icon is shown beside its list. Changing a cut-type combo checks whether
' the current tool suits that cut. If not, it looks up a replacement or opens the SceltaTool
' chooser. The L1/L2 buttons open the chooser directly with a fixed list of tool codes. OK copies
' the validated inputs into the public members and closes the window. Cancel zeroes A, B and C and
' closes, so the members hold the result once the window has closed.
Imports System.Windows
Imports System.Windows.Media.Imaging
Imports VStudioClass
Imports VPoint
Imports OC

Partial Public Class frmTemplateCubo


    ''' <summary>
    ''' These stay at zero unless OK stores them. OK accepts only values above 0 and Cancel resets
    ''' them to 0, so a zero A after closing marks a cancelled dialog.
    ''' </summary>
    Private _A As Double
    Private _B As Double
    Private _C As Double
    Property A As Double
        Get
            Return _A
        End Get
        Set(ByVal value As Double)
            _A = value
        End Set
    End Property

    Property B As Double
        Get
            Return _B
        End Get
        Set(ByVal value As Double)
            _B = value
        End Set
    End Property

    Property C As Double
        Get
            Return _C
        End Get
        Set(ByVal value As Double)
            _C = value
        End Set
    End Property

    ''' <summary>
    ''' Both tool codes start from the same setting value when the form is constructed.
    ''' Window_Loaded uses them to pick the initial icons.
    ''' </summary>
    Public ToolA As String = VariabiliGlobali.ICSetting.CutTool
    Public ToolP As String = VariabiliGlobali.ICSetting.CutTool

    ''' <summary>
    ''' These are set only on OK, by casting the combo SelectedIndex to the enum, so the order of
    ''' the combo items must match the order of the enum values.
    ''' </summary>
    Public LavA, LavP As EnumClass.TypeOfCut

    ''' <summary>
    ''' Thick must be numeric, but unlike A, B and C it is not required to be greater than zero.
    ''' </summary>
    Public Thick As Double

    Private Sub cmdAnnulla_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdCancel.Click
        A = 0
        B = 0
        C = 0
        Me.Close()
    End Sub

    Private Sub Window_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Lingua.ImpostaLingua(Me, Me.Title)
        updA.Text = Format(0, "0.0")
        updB.Text = Format(0, "0.0")
        updC.Text = Format(0, "0.0")
        ' Moving the selection to index 0 can raise SelectionChanged, and those handlers may
        ' replace ToolA or ToolP before the icons below are set.
        cboL1.SelectedIndex = 0
        cboL2.SelectedIndex = 0

        ' The icon is loaded from the relative path /immagini/<icon name>.ico, where the name
        ' comes from the tool code.
        imgL1.Source = New BitmapImage(New Uri("/immagini/" & GetToolIconName(ToolA) & ".ico", UriKind.Relative))
        imgL2.Source = New BitmapImage(New Uri("/immagini/" & GetToolIconName(ToolP) & ".ico", UriKind.Relative))
    End Sub

    Private Sub cboL1_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboL1.SelectionChanged
        Dim Tag As Integer = sender.tag
        Dim newTool As String = ""
        Try
            ' The fit test uses the combo index, while the replacement lookup converts the item's
            ' tag. A result of "" means no tool fits, and "?" means the user must choose one.
            If IsCorrectTypeOfCut(ToolA, cboL1.SelectedIndex) = False Then
                newTool = ToolForTypeOfCut(GeEnumtCode(cboL1.SelectedItem.tag))
                If newTool = "" Then
                    MsgBox(SharedLingua.MLingua(76, "This type of cut is not correct with this utensile"))
                End If

                ' The chooser opens with the current tool and the item's tag. If nothing is
                ' picked, a warning is shown and the default tool code is used.
                If newTool = "?" Then
                    'apri maschera scelta utensile
                    Dim ss As New SceltaTool
                    ss.OldTool = ToolA
                    ss.TipoDiTaglio = cboL1.SelectedItem.tag
                    ss.ShowDialog()
                    newTool = ss.ChosenCode
                    If newTool = "" Then
                        MsgBox(SharedLingua.MLingua(76, "This type of cut is not correct with this utensile"))
                        newTool = GetDefautlToolCode()
                    End If
                End If
            End If
            ' When the current tool already fits, newTool stays "", so ToolA and its icon are left
            ' as they were. An exception also leaves ToolA unchanged.
            If newTool = "" = False Then
                imgL1.Source = New BitmapImage(New Uri("/immagini/" & GetToolIconName(newTool) & ".ico", UriKind.Relative))
                ToolA = newTool
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub cboL2_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboL2.SelectionChanged
        Dim Tag As Integer = sender.tag
        Dim newTool As String = ""
        Try
            ' This uses the same logic as cboL1_SelectionChanged, applied to ToolP and imgL2.
            If IsCorrectTypeOfCut(ToolP, cboL2.SelectedIndex) = False Then
                newTool = ToolForTypeOfCut(GeEnumtCode(cboL2.SelectedItem.tag))
                If newTool = "" Then
                    MsgBox(SharedLingua.MLingua(76, "This type of cut is not correct with this utensile"))
                End If

                If newTool = "?" Then
                    'apri maschera scelta utensile
                    Dim ss As New SceltaTool
                    ss.OldTool = ToolP
                    ss.TipoDiTaglio = cboL2.SelectedItem.tag
                    ss.ShowDialog()
                    newTool = ss.ChosenCode
                    If newTool = "" Then
                        MsgBox(SharedLingua.MLingua(76, "This type of cut is not correct with this utensile"))
                        newTool = GetDefautlToolCode()
                    End If
                End If
            End If
            If newTool = "" = False Then
                imgL2.Source = New BitmapImage(New Uri("/immagini/" & GetToolIconName(newTool) & ".ico", UriKind.Relative))
                ToolP = newTool
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub cmdL1_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdL1.Click
        Dim s As New SceltaTool
        ' The chooser receives the combo's displayed text as the cut type. If that text is empty,
        ' the dialog is never shown.
        s.TipoDiTaglio = cboL1.Text
        s.ListaTools.Add(GetToolByCode("T40GREEN"))
        s.ListaTools.Add(GetToolByCode("T45RED"))
        s.ListaTools.Add(GetToolByCode("T50BLUE"))
        s.ListaTools.Add(GetToolByCode("T50BLUE"))
        s.ListaTools.Add(GetToolByCode("T90GREY"))
        If (s.TipoDiTaglio = "") = False Then
            s.OldTool = ToolA
            s.ShowDialog()
            ' An empty ChosenCode means nothing was picked, so the previous tool and icon are
            ' kept.
            If (s.ChosenCode = "") = False Then
                imgL1.Source = New BitmapImage(New Uri("/immagini/" & GetToolIconName(s.ChosenCode) & ".ico", UriKind.Relative))
                ToolA = s.ChosenCode
            End If
        End If
    End Sub

    Private Sub cmdL2_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdL2.Click
        Dim s As New SceltaTool
        s.TipoDiTaglio = cboL2.Text
        ' The second list offers only these two tool codes.
        s.ListaTools.Add(GetToolByCode("T45RED"))
        s.ListaTools.Add(GetToolByCode("T90GREY"))
        If (s.TipoDiTaglio = "") = False Then
            s.OldTool = ToolP
            s.ShowDialog()
            If (s.ChosenCode = "") = False Then
                imgL2.Source = New BitmapImage(New Uri("/immagini/" & GetToolIconName(s.ChosenCode) & ".ico", UriKind.Relative))
                ToolP = s.ChosenCode
            End If
        End If

    End Sub

    ''' <summary>
    ''' OK closes only when A, B and C are all numeric and greater than 0 and the thickness is numeric;
    ''' otherwise nothing happens and the dialog stays open (for example A = 0 keeps it open).
    ''' </summary>
    Private Sub cmdOKK_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdOKK.Click
        ' Every CDbl below runs only after all four texts have passed IsNumeric, so the
        ' conversions here cannot fail on non-numeric text.
        If IsNumeric(updA.Text) And IsNumeric(updB.Text) And IsNumeric(updC.Text) And IsNumeric(updTick.Text) Then
            If CDbl(updA.Text) > 0 And CDbl(updB.Text) > 0 And CDbl(updC.Text) > 0 Then
                A = CDbl(updA.Text)
                B = CDbl(updB.Text)
                C = CDbl(updC.Text)
                ' The index is stored directly as the cut-type enum value.
                LavA = cboL1.SelectedIndex
                LavP = cboL2.SelectedIndex
                Thick = CDbl(updTick.Text)
                Me.Close()
            End If
        End If

    End Sub

End Class
