' Crop mark settings dialog: on load it fills the size field, type radio buttons and
' reversed-colour box from the shared dimCrocino, TipoCrocino and CRSettings values; OK writes
' them back and closes, Annulla closes without saving.
Imports System.Windows
Imports System.Windows.Forms
Imports System.Printing
Imports System.Windows.Media

Public Class frmCropMarkSettings


    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim vi As Visual
        vi = Me
        ImpostaLingua(vi, Title)

        updCropMarkDimension.Text = Millimetri(dimCrocino)
        ' Any type other than "S" selects the C button.
        If TipoCrocino = "S" Then
            rdbCropMarkTypeS.IsChecked = True
        Else
            rdbCropMarkTypeC.IsChecked = True
        End If
        ' ReversedColor is stored as "S" or "N", not as a Boolean.
        If CRSettings.ReversedColor = "S" Then
            chkReversedColor.IsChecked = True
        Else
            chkReversedColor.IsChecked = False
        End If
    End Sub

    Private Sub cmdOK_Click(sender As Object, e As RoutedEventArgs) Handles cmdOK.Click
        dimCrocino = ConvertUM("mm", updCropMarkDimension.Text)
        ' CDbl raises on non-numeric text after dimCrocino is already assigned, so the type and
        ' colour settings stay unchanged.
        CRSettings.CropMarkDimensionMM = CDbl(updCropMarkDimension.Text)
        If rdbCropMarkTypeC.IsChecked Then
            TipoCrocino = "C"
            CRSettings.CropMarkType = "C"
        Else
            TipoCrocino = "S"
            CRSettings.CropMarkType = "S"
        End If
        If chkReversedColor.IsChecked Then
            CRSettings.ReversedColor = "S"

        Else
            CRSettings.ReversedColor = "N"
        End If

        Me.Close()
    End Sub

    Private Sub cmdAnnulla_Click(sender As Object, e As RoutedEventArgs) Handles cmdAnnulla.Click
        Me.Close()
    End Sub
End Class
