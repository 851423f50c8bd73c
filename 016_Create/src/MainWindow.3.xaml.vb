' Handles tab events for the properties tab control in the main window. Two LayoutUpdated handlers
' apply the current language to the tab control, once per tab, using per-tab flags that are
' cleared only after Lingua reports success. Selecting tab 1 with one element selected leads
' either to the corner-parameter display or to Parameters. Every selection change then calls
' Lingua.GeneraFileLingua on the tab control.
Imports System.Windows.Media.Effects.BitmapEffect
Imports System.Windows.Markup

Imports Microsoft.Win32

Imports WPFLibrary.CompositionTargetEx
Imports SharpVectors

Imports System.Windows.Ink
Imports System.Windows.Documents

Imports System.Windows.Threading

Imports VStudioClass.FunctionsClass


Imports System.Math
Imports System.Windows.Media.Effects

Imports System.Data.OleDb
Imports System.Data.Odbc
Imports Microsoft.Office.Interop
Imports System.Windows.Interop
Imports VStudioClass

Imports SharpVectors.Renderers
Imports System.Drawing.Imaging


Imports System.Printing


Partial Public Class MainWindow
    Inherits System.Windows.Window




    Private Sub TabItemGrouop_LayoutUpdated(sender As Object, e As System.EventArgs) Handles TabItemGrouop.LayoutUpdated
        ' LayoutUpdated fires on every layout pass, so the flag limits the work to one successful
        ' run. If ImpostaLingua throws or leaves linguaOk False, the flag stays set and the next
        ' pass retries.
        If proprietàtoDo4 = True And TabControlProprieta.SelectedIndex = 3 Then
            Try
                Lingua.linguaOk = False
                Lingua.ImpostaLingua(TabControlProprieta, Title)
                If Lingua.linguaOk Then
                    proprietàtoDo4 = False
                End If
            Catch ex As Exception

            End Try
        End If
    End Sub
    Private Sub TabItemNoSelect_LayoutUpdated(sender As Object, e As System.EventArgs) Handles TabItemNoSelect.LayoutUpdated
        ' Same one-shot pattern as above, for the tab at index 4 and its own flag.
        If proprietàtoDo5 = True And TabControlProprieta.SelectedIndex = 4 Then
            Try
                Lingua.linguaOk = False
                Lingua.ImpostaLingua(TabControlProprieta, Title)
                If Lingua.linguaOk Then
                    proprietàtoDo5 = False
                End If
            Catch ex As Exception

            End Try
        End If
    End Sub


    Private Sub TabControlProprieta_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles TabControlProprieta.SelectionChanged
        If TabControlProprieta.SelectedIndex = 1 AndAlso SelectedPassElements.Count = 1 Then
            Dim style As DrawingGroup = FunzioniGrafiche.DrGr(VariabiliGlobali.selectedElements(0))
            ' The check is exact equality, so only a group whose opacity is precisely 0.99 goes on
            ' to show parameters.
            If style.Opacity = 0.99 Then
                If SelectedPassElements(0).ObjTemplate.WithParameters Then
                    If txtC1.Visibility = Visibility.Visible Then
                        UpdActiveCorner.Text = 1
                    Else
                        UpdActiveCorner.Text = 4
                    End If
                    ' The corner's own button highlights the active corner and shows the parameters.
                    UpdActiveCorner_ButtonClick(UpdActiveCorner, Nothing)
                Else
                    ' Templates without parameters go straight to Parameters with the single
                    ' selected element.
                    Parameters(SelectedPassElements(0))
                End If
            End If
        End If


        ' Runs on every selection change, whatever the tab or the selection.
        Lingua.GeneraFileLingua(Me.TabControlProprieta, Me.Title)
    End Sub


End Class
