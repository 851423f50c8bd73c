' Lets the user fill or clear favourite slots 7 to 10, each backed by one row of
' PreferitesTemplates.xml in the settings folder, and redraws all ten favourite canvases from that
' file. A fill handler shows the template picker and stores the chosen code in its slot's row, or
' "0000" if nothing was chosen. A clear handler always stores "0000". Each handler reads the whole
' file, changes one row, rewrites the whole file and then calls UpdatePreferiteTemplates. That
' method creates the file with ten rows if it is missing, then clears and redraws every canvas, so
' all canvases always match the file after any change.
Imports System.Data

Imports System.Printing
Imports System.Windows.Xps
Imports System.Windows.Xps.Packaging
Imports System.Windows.Markup
Imports System.IO
Imports System.IO.Packaging
Imports System.Windows.Threading
Imports System.Data.OleDb
Imports System.Drawing.Printing
Imports System.Windows.Media.Animation
Imports SharpVectors.Converters
Imports System.Runtime.InteropServices
Imports SharpVectors.Renderers
Imports SharpVectors.Renderers.Wpf

Imports pco_namespace
Imports VStudioClass.FunctionClass
Imports MyTextBox
Imports WPFLibrary


Partial Public Class MainWindow
    Inherits System.Windows.Window


    ''' <summary>
    ''' Fills slot 7, which is row index 6 because rows count from zero while slot names count from
    ''' one.
    ''' </summary>
    Private Sub mnuCanP7item1_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuCanP7item1.Click
        Dim NT As New SceltaTemplate

        ' The picker is shown with NoPatterns set, and ShowDialog blocks until it closes, so
        ' TemplateScelto is read only after the user has finished choosing.
        NT.NoPatterns = True
        NT.ShowDialog()

        ' Metto in settings la nuova struttura del pattern cliccato
        Dim dtXml As New DataSet

        ' Reads the schema and then the data, and expects the file to exist already with at least
        ' seven rows; the ten-row file created by UpdatePreferiteTemplates meets this.
        dtXml.ReadXmlSchema(PathSettings & "\PreferitesTemplates.xml")
        dtXml.ReadXml(PathSettings & "\PreferitesTemplates.xml")

        ' Under VB string comparison, both Nothing and an empty string fail this test, so a closed
        ' or cancelled picker stores "0000" instead.
        If NT.TemplateScelto > "" Then
            dtXml.Tables(0).Rows(6).Item(0) = NT.TemplateScelto
        Else
            dtXml.Tables(0).Rows(6).Item(0) = "0000"
        End If
        ' The whole DataSet is written back, so the other nine rows keep the values that were just
        ' read.
        dtXml.WriteXml(PathSettings & "\PreferitesTemplates.xml")

        ' Redraws all ten canvases, not just this one.
        UpdatePreferiteTemplates()
    End Sub

    ''' <summary>
    ''' Clears slot 7 without opening the picker by writing "0000" to row 6.
    ''' </summary>
    Private Sub mnuCanP7item2_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuCanP7item2.Click

        Dim dtXml As New DataSet

        dtXml.ReadXmlSchema(PathSettings & "\PreferitesTemplates.xml")
        dtXml.ReadXml(PathSettings & "\PreferitesTemplates.xml")

        dtXml.Tables(0).Rows(6).Item(0) = "0000"

        dtXml.WriteXml(PathSettings & "\PreferitesTemplates.xml")

        UpdatePreferiteTemplates()
    End Sub

    ''' <summary>
    ''' Same as the slot 7 fill handler but for slot 8, which is row 7.
    ''' </summary>
    Private Sub mnuCanP8item1_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuCanP8item1.Click
        Dim NT As New SceltaTemplate

        NT.NoPatterns = True
        NT.ShowDialog()

        ' Metto in settings la nuova struttura del pattern cliccato
        Dim dtXml As New DataSet

        dtXml.ReadXmlSchema(PathSettings & "\PreferitesTemplates.xml")
        dtXml.ReadXml(PathSettings & "\PreferitesTemplates.xml")

        If NT.TemplateScelto > "" Then
            dtXml.Tables(0).Rows(7).Item(0) = NT.TemplateScelto
        Else
            dtXml.Tables(0).Rows(7).Item(0) = "0000"
        End If
        dtXml.WriteXml(PathSettings & "\PreferitesTemplates.xml")

        UpdatePreferiteTemplates()
    End Sub

    ''' <summary>
    ''' Clears slot 8 by writing "0000" to row 7.
    ''' </summary>
    Private Sub mnuCanP8item2_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuCanP8item2.Click

        Dim dtXml As New DataSet

        dtXml.ReadXmlSchema(PathSettings & "\PreferitesTemplates.xml")
        dtXml.ReadXml(PathSettings & "\PreferitesTemplates.xml")

        dtXml.Tables(0).Rows(7).Item(0) = "0000"

        dtXml.WriteXml(PathSettings & "\PreferitesTemplates.xml")

        UpdatePreferiteTemplates()
    End Sub

    ''' <summary>
    ''' Fills slot 9, which is row 8 (9 minus 1).
    ''' </summary>
    Private Sub mnuCanP9item1_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuCanP9item1.Click
        Dim NT As New SceltaTemplate

        NT.NoPatterns = True
        NT.ShowDialog()

        ' Metto in settings la nuova struttura del pattern cliccato
        Dim dtXml As New DataSet

        dtXml.ReadXmlSchema(PathSettings & "\PreferitesTemplates.xml")
        dtXml.ReadXml(PathSettings & "\PreferitesTemplates.xml")

        ' The chosen code goes to row 8; otherwise row 8 falls back to "0000".
        If NT.TemplateScelto > "" Then
            dtXml.Tables(0).Rows(8).Item(0) = NT.TemplateScelto
        Else
            dtXml.Tables(0).Rows(8).Item(0) = "0000"
        End If
        dtXml.WriteXml(PathSettings & "\PreferitesTemplates.xml")

        UpdatePreferiteTemplates()
    End Sub

    ''' <summary>
    ''' Clears slot 9 by writing "0000" to row 8.
    ''' </summary>
    Private Sub mnuCanP9item2_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuCanP9item2.Click

        Dim dtXml As New DataSet

        dtXml.ReadXmlSchema(PathSettings & "\PreferitesTemplates.xml")
        dtXml.ReadXml(PathSettings & "\PreferitesTemplates.xml")

        dtXml.Tables(0).Rows(8).Item(0) = "0000"

        dtXml.WriteXml(PathSettings & "\PreferitesTemplates.xml")

        UpdatePreferiteTemplates()
    End Sub

    ''' <summary>
    ''' Fills slot 10, which is row 9, the last of the ten rows created at first run.
    ''' </summary>
    Private Sub mnuCanP10item1_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuCanP10item1.Click
        Dim NT As New SceltaTemplate

        NT.NoPatterns = True
        NT.ShowDialog()

        ' Metto in settings la nuova struttura del pattern cliccato
        Dim dtXml As New DataSet

        dtXml.ReadXmlSchema(PathSettings & "\PreferitesTemplates.xml")
        dtXml.ReadXml(PathSettings & "\PreferitesTemplates.xml")

        ' Row 9 is the highest index the generated file holds, so this is the upper bound of the
        ' slot mapping.
        If NT.TemplateScelto > "" Then
            dtXml.Tables(0).Rows(9).Item(0) = NT.TemplateScelto
        Else
            dtXml.Tables(0).Rows(9).Item(0) = "0000"
        End If
        dtXml.WriteXml(PathSettings & "\PreferitesTemplates.xml")

        UpdatePreferiteTemplates()
    End Sub

    ''' <summary>
    ''' Clears slot 10 by writing "0000" to row 9.
    ''' </summary>
    Private Sub mnuCanP10item2_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuCanP10item2.Click

        Dim dtXml As New DataSet

        dtXml.ReadXmlSchema(PathSettings & "\PreferitesTemplates.xml")
        dtXml.ReadXml(PathSettings & "\PreferitesTemplates.xml")

        dtXml.Tables(0).Rows(9).Item(0) = "0000"

        dtXml.WriteXml(PathSettings & "\PreferitesTemplates.xml")

        UpdatePreferiteTemplates()
    End Sub

    ''' <summary>
    ''' Builds the favourites file on first use and redraws every favourites canvas from its ten
    ''' rows.
    ''' </summary>
    Private Sub UpdatePreferiteTemplates()
        'Prima di procedere controlla se esiste il file xml con le preferite, cioè sono alla prima esecuzione del programma e devo crearlo
        If File.Exists(PathSettings & "\PreferitesTemplates.xml") = False Then
            ' The new table has a single Code column, and its TableName becomes the element name
            ' for each row in the XML.
            Dim dt1 As New DataTable

            dt1.Columns.Add("Code")
            dt1.TableName = "PreferitesTemplates"

            ' Creates exactly ten rows (indices 0 to 9), one for each canvas from canP1 to canP10,
            ' each starting at "0000".
            For j As Integer = 0 To 9
                dt1.Rows.Add()

                dt1.Rows(j).Item(0) = "0000"
            Next

            dt1.WriteXml(PathSettings & "\PreferitesTemplates.xml")
        End If

        Dim dtXml As New DataSet

        ' Reads the file again even just after creating it, so the drawing below always uses what
        ' is on disk.
        dtXml.ReadXmlSchema(PathSettings & "\PreferitesTemplates.xml")
        dtXml.ReadXml(PathSettings & "\PreferitesTemplates.xml")

        ' Each canvas is emptied first so that drawing does not stack new content on top of the
        ' old.
        canP1.Children.Clear()
        canP2.Children.Clear()
        canP3.Children.Clear()
        canP4.Children.Clear()
        canP5.Children.Clear()
        canP6.Children.Clear()
        canP7.Children.Clear()
        canP8.Children.Clear()
        canP9.Children.Clear()
        canP10.Children.Clear()

        ' Canvas canPn takes row n-1. For example, canP1 uses row 0 and canP10 uses row 9.
        DrawOnPreferitesCanvas(canP1, dtXml.Tables(0).Rows(0).Item(0))
        DrawOnPreferitesCanvas(canP2, dtXml.Tables(0).Rows(1).Item(0))
        DrawOnPreferitesCanvas(canP3, dtXml.Tables(0).Rows(2).Item(0))
        DrawOnPreferitesCanvas(canP4, dtXml.Tables(0).Rows(3).Item(0))
        DrawOnPreferitesCanvas(canP5, dtXml.Tables(0).Rows(4).Item(0))
        DrawOnPreferitesCanvas(canP6, dtXml.Tables(0).Rows(5).Item(0))
        DrawOnPreferitesCanvas(canP7, dtXml.Tables(0).Rows(6).Item(0))
        DrawOnPreferitesCanvas(canP8, dtXml.Tables(0).Rows(7).Item(0))
        DrawOnPreferitesCanvas(canP9, dtXml.Tables(0).Rows(8).Item(0))
        DrawOnPreferitesCanvas(canP10, dtXml.Tables(0).Rows(9).Item(0))
    End Sub

End Class
