' Dialog that collects four box measures, a thickness and the rbID choice. It exposes them
' together with the tool codes and cut types for the box template. Loading resets the inputs to
' 0.0 and picks the tools. OK copies the values and closes only when they pass validation, while
' cancel zeroes A, B and C so the caller can tell it apart.
Imports System.Windows
Imports VStudioClass

''' <summary>
''' Finestra per l'inserimento delle misure della scatola
''' </summary>
Public Class frmTemplateScatolaJapan

    Public Property A() As Double
    Public Property B() As Double
    Public Property C() As Double
    Public Property D() As Double

    Public ToolA As String = "T45BLUE"
    Public ToolP As String = "T45BLUE"
    Public ToolB As String = "T45BLUE"
    Public LavA As EnumClass.TypeOfCut = EnumClass.TypeOfCut.Grooving
    Public LavP As EnumClass.TypeOfCut = EnumClass.TypeOfCut.Printing_Carving
    Public lavB As EnumClass.TypeOfCut = EnumClass.TypeOfCut.Grooving

    Public Thick As Double
    Public MisureInterne As Boolean

    Private Sub cmdAnnulla_Click(sender As Object, e As RoutedEventArgs) Handles cmdCancel.Click
        A = 0
        B = 0
        C = 0
        Me.Close()
    End Sub


    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        Lingua.ImpostaLingua(Me, Me.Title)

        updA.Text = Format(0, "0.0")
        updB.Text = Format(0, "0.0")
        updC.Text = Format(0, "0.0")
        updD.Text = Format(0, "0.0")

        ' Both tools are looked up by code. For example, if T45BLUE is disabled and T50BLUE is
        ' enabled, all three tool codes move to T50BLUE; otherwise the T45BLUE defaults remain.
        If Not FunzioniGeneriche.GetToolByCode("T45BLUE").Enabled And FunzioniGeneriche.GetToolByCode("T50BLUE").Enabled Then
            ToolA = "T50BLUE"
            ToolP = "T50BLUE"
            ToolB = "T50BLUE"
        End If

    End Sub

    Private Sub cmdOKK_Click(sender As Object, e As RoutedEventArgs) Handles cmdOKK.Click

        'verifico che siano dei numeri
        If IsNumeric(updA.Text) And IsNumeric(updB.Text) And IsNumeric(updC.Text) And IsNumeric(updD.Text) And IsNumeric(updTick.Text) Then
            ' D is left out of this check, so it may be zero. If any check fails, the window stays
            ' open without feedback.
            If updA.Text > 0 And updB.Text > 0 And updC.Text > 0 And updTick.Text > 0 Then
                A = updA.Text
                B = updB.Text
                C = updC.Text
                D = updD.Text
                Thick = updTick.Text
                MisureInterne = rbID.IsChecked
                Me.Close()
            End If
        End If
    End Sub
End Class
