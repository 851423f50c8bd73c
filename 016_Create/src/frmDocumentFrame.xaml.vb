' Dialog that collects a document's width, height and Revil value, a back and a front tool code,
' and whether the back gets a V-groove. On load it shows each tool's icon and puts focus on the
' width field. The tool buttons open a SceltaTool picker and replace the code and icon only when a
' code comes back. OK checks the back tool and the three numbers before copying them into the
' properties, so the caller should read the OK field after the window closes to know whether the
' values were accepted.
Imports Vstudioclass.EnumClass
Imports System.globalization
Imports System.Windows
Imports System.Windows.Media.Imaging

Public Class frmDocumentFrame
    Public Property DocWidth As Double
    Public Property DocHeight As Double
    Public Property Revil As Double
    Public Property BackVG As Boolean
    ''' <summary>
    ''' Default tool codes for V-groove and router cuts; a caller can overwrite them before showing
    ''' the window, since Loaded reads them to pick the icons.
    ''' </summary>
    Public Property BackTCode As String = FunzioniGeneriche.ToolForTypeOfCut(TypeOfCut.VGROOVE)
    Public Property FrontTCode As String = FunzioniGeneriche.ToolForTypeOfCut(TypeOfCut.ROUTER)

    ''' <summary>
    ''' Left False unless cmdOk_Click finishes, so closing by any other route reports no acceptance.
    ''' </summary>
    Public OK As Boolean

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        Lingua.ImpostaLingua(Me, Me.Title)
        imgBkTool.Source = New BitmapImage(New Uri("/immagini/" & FunzioniGeneriche.GetToolIconName(Me.BackTCode) & ".ico", UriKind.Relative))
        imgFnTool.Source = New BitmapImage(New Uri("/immagini/" & FunzioniGeneriche.GetToolIconName(Me.FrontTCode) & ".ico", UriKind.Relative))
        updW.Focus()
        updW.internalFocus()

    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As RoutedEventArgs) Handles cmdCancel.Click
        OK = False
        Me.Close()
    End Sub

    Private Sub cmdOk_Click(sender As Object, e As RoutedEventArgs) Handles cmdOk.Click
        ' The tool check comes before parsing, so a wrong back tool is reported even when the
        ' numbers are also invalid.
        If chkVGroove.IsChecked AndAlso Not VStudioClass.Utility.CanCut(FunzioniGeneriche.GetToolByCode(Me.BackTCode), TypeOfCut.VGROOVE) Then
            MsgBox(Lingua.MLingua(74, "There is a type of cut that is not correct with a tool"))
            Exit Sub
        End If
        Dim h, w, r As Double
        ' If any of the three fields fails to parse, no property is changed.
        If Not Double.TryParse(updH.Text, NumberStyles.Any, CultureInfo.CurrentCulture, h) OrElse
           Not Double.TryParse(updW.Text, NumberStyles.Any, CultureInfo.CurrentCulture, w) OrElse
           Not Double.TryParse(updR.Text, NumberStyles.Any, CultureInfo.CurrentCulture, r) Then
            MsgBox("Enter a valid number")
            Exit Sub
        End If
        Me.DocHeight = h
        Me.DocWidth = w
        Me.Revil = r
        If chkVGroove.IsChecked Then
            Me.BackVG = True
        Else
            Me.BackVG = False
        End If
        OK = True
        Me.Close()
    End Sub

    Private Sub cmdBkTool_Click(sender As Object, e As RoutedEventArgs) Handles cmdBkTool.Click
        Dim f As New SceltaTool
        f.OldTool = Me.BackTCode
        ' The back picker offers normal and V-groove cuts, while the front picker offers only
        ' normal cuts.
        f.TipoDiTaglio = "normalCut;VGroove"
        f.ShowDialog()
        ' An empty code means nothing was picked, so the old code and icon stay.
        If f.ChosenCode <> "" Then
            Me.BackTCode = f.ChosenCode
            Me.imgBkTool.Source = New BitmapImage(New Uri("/immagini/" & FunzioniGeneriche.GetToolIconName(f.ChosenCode) & ".ico", UriKind.Relative))
        End If
    End Sub

    Private Sub cmdFnTool_Click(sender As Object, e As RoutedEventArgs) Handles cmdFnTool.Click
        Dim f As New SceltaTool
        f.OldTool = Me.FrontTCode
        f.TipoDiTaglio = "normalCut"
        f.ShowDialog()
        If f.ChosenCode <> "" Then
            Me.FrontTCode = f.ChosenCode
            Me.imgFnTool.Source = New BitmapImage(New Uri("/immagini/" & FunzioniGeneriche.GetToolIconName(f.ChosenCode) & ".ico", UriKind.Relative))
        End If
    End Sub

End Class
