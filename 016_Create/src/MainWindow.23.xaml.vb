Imports _0_WPFLibrary
Imports MyTextBox
Imports System.Printing
Imports System.Windows.Media.Animation
Imports System.Windows.Threading
Imports SharpVectors.Converters
Imports SharpVectors.Renderers.Wpf
Imports SharpVectors.Renderers
Imports System.Windows

Imports System.Windows.Controls.Primitives

Partial Public Class MainWindow
    Inherits System.Windows.Window

    Private Sub cmdP3_Click(sender As Object, e As RoutedEventArgs) Handles cmdP3.Click
        ' The dimension P3 of formats and covers are automatically calculated

        Dim p As PassElement
        'At the moment handles just the first selected element
        p = SelectedPassElements(0)
        ' Other template codes fall through and leave P3 unchanged.
        If isCornerLike(p) = False Then
            ' Calculates the P3 for a frame
            Select Case p.TemplateCode
                Case "X006", "X007", "X008", "X023", "X024"
                    ' Format rounds to the VSettings.FormatString precision and the string
                    ' converts back to Double, so the stored value is already rounded. For
                    ' example, width 100 and p1 30 give 35.
                    Dim cnvP3_3 As Double = Format((p.ObjTemplate.width - p.ObjTemplate.p1) / 2, VSettings.FormatString)
                    UpdP3.Text = cnvP3_3

                    ' This must run after UpdP3.Text is set, so that the apply step reads the new
                    ' value.
                    UpdP1_ButtonClick(Me, Nothing)
                    Exit Sub

            End Select

        Else

            ' C1 is the fallback when the active corner is outside 1 to 4.
            Dim RettV1 As C999 = CType(p.ObjTemplate, C000).C1
            ' The Text is compared as a number, so non-numeric text throws instead of matching a
            ' case.
            Select Case UpdActiveCorner.Text
                Case 1
                    RettV1 = CType(p.ObjTemplate, C000).C1
                Case 2
                    RettV1 = CType(p.ObjTemplate, C000).C2
                Case 3
                    RettV1 = CType(p.ObjTemplate, C000).C3
                Case 4
                    RettV1 = CType(p.ObjTemplate, C000).C4
            End Select
            ' If the chosen corner slot is empty, nothing is done.
            If RettV1 IsNot Nothing Then ' There is a corner
                Select Case RettV1.CornerCode
                    Case "C001"


                    Case "C002" ' Formato specchio corner

                    Case "C003" ' Formato anta e muro corner

                    Case "C004" ' cornice senza aletta corner

                    Case "C005" ' cornice con riferimento all'aletta corner


                End Select
            End If


        End If

    End Sub
    Private Sub cmdP7_Click(sender As Object, e As RoutedEventArgs) Handles cmdP7.Click
        ' The dimension P7 of formats and covers are automatically calculated
        Dim p As PassElement
        'At the moment handles just the first selected element
        p = SelectedPassElements(0)
        If isCornerLike(p) = False Then ' Calculates the P7 for a frame
            Select Case p.TemplateCode
                ' The same half-of-remainder rule as P3, but only for these templates. Others
                ' leave P7 unchanged.
                Case "M006", "M007", "M010", "M011"
                    Dim cnvP7_3 As Double = Format((p.ObjTemplate.width - p.ObjTemplate.p1) / 2, VSettings.FormatString)
                    UpdP7.Text = cnvP7_3

                    ' This must run after UpdP7.Text is set, so the apply step uses the new value.
                    UpdP1_ButtonClick(Me, Nothing)
                Case "M018"
                    ' top extension
                    Dim cnvP7_3 As Double = Format((p.ObjTemplate.width - p.ObjTemplate.p1) / 2, VSettings.FormatString)
                    UpdP7.Text = cnvP7_3
                    UpdP1_ButtonClick(Me, Nothing)

            End Select
        Else
            ' Calculates the P7 for just one corner


            Dim RettV1 As C999 = CType(p.ObjTemplate, C000).C1
            Select Case UpdActiveCorner.Text

                Case 1

                    RettV1 = CType(p.ObjTemplate, C000).C1
                Case 2
                    RettV1 = CType(p.ObjTemplate, C000).C2
                Case 3
                    RettV1 = CType(p.ObjTemplate, C000).C3
                Case 4
                    RettV1 = CType(p.ObjTemplate, C000).C4

            End Select
            If RettV1 IsNot Nothing Then ' There is a corner


                Select Case RettV1.CornerCode
                    Case "C001" ' Formato quadro corner

                    Case "C002" ' Formato specchio corner

                    Case "C003" ' Formato anta e muro corner

                    Case "C004" ' cornice senza aletta corner

                    Case "C005" ' cornice con riferimento all'aletta corner


                End Select
            End If
        End If
    End Sub


End Class
