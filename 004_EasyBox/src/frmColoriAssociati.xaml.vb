' Shows the saved color associations in a grid, lets the user delete all rows or the selected row,
' and saves the list when asked. The list is loaded from one of two stores chosen by ModeCropMark,
' and cmdSalva writes it back to the same store. Deletions change only the in-memory list until
' cmdSalva runs. Closing without saving therefore discards them.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports VStudioClass

Public Class frmColoriAssociati
    Private lstColori As List(Of Colori)
    ''' <summary>
    ''' The caller must set this before the window loads, because it chooses both the store that is
    ''' read and the store that is written on save.
    ''' </summary>
    Public Property ModeCropMark As Boolean
    Private Sub Window_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded

        ImpostaLingua(Me, Title)
        If Me.ModeCropMark Then
            ' In crop-mark mode the third grid column is hidden.
            Me.dgrdLstCol.Columns(2).Visibility = Windows.Visibility.Collapsed
            lstColori = Colori.ReadFromFile(True)
        Else
            lstColori = Colori.ReadFromFile(False)
        End If
        dgrdLstCol.ItemsSource = lstColori
    End Sub

    Private Sub cmdDelete_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdDelete.Click
        If MsgBox(MLingua(16, "Confermi eliminazione tutti i colori?"), MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
            lstColori.Clear()
            ' The grid is bound to a plain List, which sends no change notifications, so
            ' Items.Refresh is needed for the removal to appear.
            dgrdLstCol.Items.Refresh()
            DoEvents(Me.Dispatcher)
        End If

    End Sub

    ''' <summary>
    ''' ContainerFromIndex returns Nothing for rows that virtualization has not built yet. In that
    ''' case the grid is laid out, scrolled to the item, and the lookup is tried once more. The
    ''' result can still be Nothing.
    ''' </summary>
    Private Function GetRow(grid As DataGrid, index As Integer) As DataGridRow
        Dim row As DataGridRow = DirectCast(grid.ItemContainerGenerator.ContainerFromIndex(index), DataGridRow)

        If row Is Nothing Then
            grid.UpdateLayout()
            ' may be virtualized, bring into view and try again
            grid.ScrollIntoView(grid.Items(index))
            row = DirectCast(grid.ItemContainerGenerator.ContainerFromIndex(index), DataGridRow)
        End If

        Return row
    End Function

    ''' <summary>
    ''' Finds the cell in a given column by locating the row's DataGridCellsPresenter and asking its
    ''' generator for the container at the column index.
    ''' </summary>
    Private Function GetCell(grid As DataGrid, row As DataGridRow, column As Integer) As DataGridCell

        If row IsNot Nothing Then
            Dim presenter As DataGridCellsPresenter = GetVisualChild(Of DataGridCellsPresenter)(row)

            If presenter Is Nothing Then
                ' may be virtualized, bring into view and try again
                grid.ScrollIntoView(row, grid.Columns(column))
                presenter = GetVisualChild(Of DataGridCellsPresenter)(row)
            End If

            Return DirectCast(presenter.ItemContainerGenerator.ContainerFromIndex(column), DataGridCell)
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Searches the visual tree depth-first and returns the first descendant of type T, checking
    ''' each child before that child's own subtree. It returns Nothing if no descendant matches.
    ''' </summary>
    Private Function GetVisualChild(Of T As Visual)(parent As Visual) As T
        Dim child As T = Nothing

        Dim numVisuals As Integer = VisualTreeHelper.GetChildrenCount(parent)
        For i As Integer = 0 To numVisuals - 1
            Dim v As Visual = DirectCast(VisualTreeHelper.GetChild(parent, i), Visual)
            child = TryCast(v, T)
            If child Is Nothing Then
                child = GetVisualChild(Of T)(v)
            End If
            If child IsNot Nothing Then
                Exit For
            End If
        Next

        Return child
    End Function


    Private Sub cmdDeleteSelected_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdDeleteSelected.Click
        If MsgBox(MLingua(25, "Confermi eliminazione rigo?"), MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
            ' When no row is selected, SelectedItem is Nothing, nothing matches, and the list is
            ' left unchanged.
            lstColori.Remove(CType(dgrdLstCol.SelectedItem, Colori))
            dgrdLstCol.Items.Refresh()
            DoEvents(Me.Dispatcher)
        End If

    End Sub


    Private Sub cmdCancel_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub

    Private Sub cmdSalva_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdSalva.Click
        Colori.WriteToFile(lstColori, Me.ModeCropMark)
        Me.Close()
    End Sub
End Class
