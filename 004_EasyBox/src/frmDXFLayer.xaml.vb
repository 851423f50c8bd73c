' Copy of 011_ImageCut/src/frmDXFLayer.xaml.vb (DXF layer chooser) for EasyBox's LoadDXF.
Imports System.Windows
Imports VStudioClass

''' <summary>
''' Dialog that shows the layers of a DXF document. The caller sets DXF before showing it and reads
''' OKPressed after it closes.
''' </summary>
Public Class frmDXFLayer
    'descrizione: gestione dei layer su file DXF, lettura e selezione se procedere con l'import

    Private _DXF As DXFDocument
    Public Property DXF() As DXFDocument
        Get
            Return _DXF
        End Get
        Set(ByVal value As DXFDocument)
            _DXF = value
        End Set
    End Property

    ''' <summary>
    ''' Stays False when the window is closed by any means other than OK.
    ''' </summary>
    Private _OKPressed As Boolean
    Public Property OKPressed() As Boolean
        Get
            Return _OKPressed
        End Get
        Set(ByVal value As Boolean)
            _OKPressed = value
        End Set
    End Property


    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        Call Lingua.ImpostaLingua(Me, Me.Title)

        ' The grid is bound to the document's own layer list, so edits made in it act on those
        ' layer objects.
        dgrdLayers.ItemsSource = DXF.Layers
    End Sub

    Private Sub cmdOk_Click(sender As Object, e As RoutedEventArgs) Handles cmdOk.Click
        OKPressed = True
        Me.Close()
    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As RoutedEventArgs) Handles cmdCancel.Click
        OKPressed = False
        Me.Close()
    End Sub

    Private Sub cmdAll_Click(sender As Object, e As RoutedEventArgs) Handles cmdAll.Click
        For i As Integer = 0 To DXF.Layers.Count - 1
            DXF.Layers(i).ToImport = True
        Next
        ' Items.Refresh makes the grid show the ToImport values that were just set in code.
        dgrdLayers.Items.Refresh()
    End Sub

    Private Sub cmdDeselectAll_Click(sender As Object, e As RoutedEventArgs) Handles cmdDeselectAll.Click
        For i As Integer = 0 To DXF.Layers.Count - 1
            DXF.Layers(i).ToImport = False
        Next
        dgrdLayers.Items.Refresh()
    End Sub
End Class
