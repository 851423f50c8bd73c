' A WPF window lets the user pick a material from mats.xml and, when PerMatTool is True, one of
' its cutting parameters from cuttingparameter.xml. The caller sets PerMatTool before showing the
' window and reads MatSel and DetMatSel after it closes. The closing handler sets both to Nothing
' unless SceltaFatta was set by a confirming action. LoadMat fills the material grid, and its
' selection change drives LoadDetail for the detail grid. In shared mode a download button merges
' server materials into the local file.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media.Imaging
Imports VStudioClass
Imports VStudioClassFW4
Imports VStudioWDLL
Public Class MaterialSelectionWindow
    ''' <summary>
    ''' Rows bound to the material grid; LoadMat and Filter replace the list rather than edit it.
    ''' </summary>
    Dim ListaMats As New List(Of Mat)
    ''' <summary>
    ''' Cutting parameters of the current MatSel after LoadDetail's filtering; the material grid's
    ''' double-click checks how many remain.
    ''' </summary>
    Dim listaCutPar As New List(Of CuttingParameter)
    'Utente ha scelto un Mat
    Dim SceltaFatta As Boolean = False
    ''' <summary>
    ''' When False only a material is chosen and the detail grid is hidden; when True, OK also needs
    ''' a selected cutting parameter.
    ''' </summary>
    Public PerMatTool As Boolean
    'Mat selezionato (definisce anche lo spessore)
    Public MatSel As New Mat
    'dettaglio parametro di taglio selezionato 
    Public DetMatSel As New CuttingParameter
    ''' <summary>
    ''' Passed to Mat.LoadFromFile on every load and flipped by the star image; it starts True.
    ''' </summary>
    Dim ViewPreferites As Boolean = True
    Private Sub frmMatDB_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' Closing runs on every close, including the window's own close box, so any close not
        ' confirmed by OK or a double-click returns Nothing for both selections.
        If SceltaFatta = False Then
            MatSel = Nothing
            DetMatSel = Nothing
        End If
    End Sub

    Private Sub frmMatDB_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Lingua.GeneraFileLingua(Me, Me.Title)
        Lingua.ImpostaLingua(Me, Me.Title)
        ' Without tool details the material grid grows to fill the space of the hidden detail
        ' grid.
        If PerMatTool = False Then
            DataGridMats.Height = 600
            DataGridDettaglio.Visibility = Visibility.Hidden
        End If
        If VSettings.SharingMode = VStudioWDLL.LavorazioneShared.eSharingMode.Shared Then
            cmdDownLoad.Visibility = Visibility.Visible
            ' The download button is shown only in shared mode; its icon is coloured when the
            ' server reports an update and gray otherwise.
            If MDB_WebApi.CheckAvailableMatsUpdate(VSettings.SharingCode) Then
                imgDownload.Source = New BitmapImage(New Uri("/immagini/syncro.ico", UriKind.Relative))
            Else
                imgDownload.Source = New BitmapImage(New Uri("/immagini/syncrogray.ico", UriKind.Relative))
            End If
        End If
        LoadMat()
    End Sub

    Private Sub LoadMat()
        Try
            ' Each load rereads the file, which drops any earlier filter result; setting
            ' SelectedIndex to 0 raises SelectionChanged, so the detail grid follows the first
            ' row.
            ListaMats = Mat.LoadFromFile(PathSettings & "\settings\mats.xml", ViewPreferites)
            DataGridMats.ItemsSource = ListaMats
            DataGridMats.SelectedIndex = 0
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    Private Sub DataGridDefMatSizes_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles DataGridMats.SelectionChanged
        Try
            MatSel = CType(sender, DataGrid).SelectedItem
            If PerMatTool = True Then
                ' DetMatSel is cleared before LoadDetail, so OK stays blocked until a detail row
                ' is selected again.
                DetMatSel = Nothing
                If MatSel IsNot Nothing Then
                    LoadDetail()
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    Private Sub DataGridDettaglio_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles DataGridDettaglio.SelectionChanged
        Try
            DetMatSel = CType(sender, DataGrid).SelectedItem
        Catch ex As Exception
            DetMatSel = Nothing
        End Try
    End Sub


    Private Sub cmdFilter_Click(sender As Object, e As RoutedEventArgs) Handles cmdFilter.Click
        ' Clearing every filter box before reloading shows the full list, still limited by the
        ' favourites setting.
        txtMatCode.Text = ""
        txtBrand.Text = ""
        txtDescription.Text = ""
        updThickness.Text = ""
        LoadMat()
    End Sub

    ''' <summary>
    ''' Filtering starts from a fresh load, so successive filters never compound; for example code
    ''' "ab" with thickness 18 keeps only materials whose code contains "AB", ignoring case, and
    ''' whose thickness is exactly 18.
    ''' </summary>
    Private Sub Filter()
        LoadMat()
        ' Each filled field narrows the previous x, so all filled fields (code, brand,
        ' description, thickness) apply together.
        Dim x As IEnumerable(Of Mat) = From mats In ListaMats
        If txtMatCode.Text <> "" Then
            x = From mats In x
                Where mats.MatCode.ToUpper.Contains(txtMatCode.Text.ToUpper)
                Select mats
        End If
        If txtBrand.Text <> "" Then
            x = From mats In x
                Where mats.Brand.ToUpper.Contains(txtBrand.Text.ToUpper)
                Select mats
        End If
        If txtDescription.Text <> "" Then
            x = From mats In x
                Where mats.Description.ToUpper.Contains(txtDescription.Text.ToUpper)
                Select mats
        End If
        ' An empty or non-numeric thickness is ignored instead of failing CDbl.
        If IsNumeric(updThickness.Text) Then
            x = From mats In x
                Where mats.Thickness = CDbl(updThickness.Text)
                Select mats
        End If
        ' The query is deferred and enumerates ListaMats, so it must be copied out here before
        ' ListaMats is cleared; a Nothing field that breaks ToUpper throws inside this loop and is
        ' caught.
        Try
            Dim listaMatsTemp As New List(Of Mat)
            For Each item As Mat In x
                listaMatsTemp.Add(item)
            Next
            ListaMats.Clear()
            ListaMats = listaMatsTemp
            DataGridMats.ItemsSource = ListaMats
            DataGridMats.SelectedIndex = 0
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Enter in any of the four filter boxes applies all filters together.
    ''' </summary>
    Private Sub txtMatCode_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles txtMatCode.KeyDown, txtBrand.KeyDown, txtDescription.KeyDown, updThickness.KeyDown
        If e.Key = Key.Enter Then
            Filter()
        End If
    End Sub

    Private Sub cmdOk_Click(sender As Object, e As RoutedEventArgs) Handles cmdOk.Click
        ' Outside tool mode OK always confirms; in tool mode it needs a selected parameter.
        If PerMatTool = False Or DetMatSel IsNot Nothing Then
            SceltaFatta = True
            Me.Close()
        End If

    End Sub

    ''' <summary>
    ''' Explicit cancel: both selections are cleared and the window closes unconfirmed.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As RoutedEventArgs) Handles Button1.Click
        MatSel = Nothing
        DetMatSel = Nothing
        SceltaFatta = False
        Me.Close()
    End Sub

    Private Sub DataGridMats_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles DataGridMats.MouseDoubleClick
        ' In tool mode a material double-click confirms only when exactly one parameter survived
        ' LoadDetail's filtering, which SelectedIndex 0 has already made DetMatSel.
        If PerMatTool = False Or listaCutPar.Count = 1 Then
            SceltaFatta = True
            Me.Close()
        End If

    End Sub

    ''' <summary>
    ''' In tool mode a double-click on a parameter confirms the current material and parameter pair.
    ''' </summary>
    Private Sub DataGridDettaglio_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles DataGridDettaglio.MouseDoubleClick
        If PerMatTool = True Then
            SceltaFatta = True
            Me.Close()
        End If

    End Sub
    Private Sub LoadDetail()
        Try
            listaCutPar.Clear()
            listaCutPar = CuttingParameter.loadMatDet(PathSettings & "\settings\cuttingparameter.xml", MatSel.MatCode)
            If PerMatTool Then
                Dim listaPar As New List(Of CuttingParameter)
                ' Entries with BitCode "-----" are collected first and removed afterwards, because
                ' removing inside the For Each would invalidate the enumeration; for example 3
                ' parameters with 2 such entries leave 1, enabling OK.
                For Each param As CuttingParameter In listaCutPar
                    If param.BitCode = "-----" Then
                        listaPar.Add(param)
                    End If
                Next
                For Each param As CuttingParameter In listaPar
                    listaCutPar.Remove(param)
                Next
                If listaCutPar.Count = 0 Then
                    cmdOk.IsEnabled = False
                Else
                    cmdOk.IsEnabled = True
                End If
            End If

            ' Outside tool mode nothing is removed and OK is not touched, but the grid is still
            ' filled while hidden.
            DataGridDettaglio.ItemsSource = listaCutPar
            DataGridDettaglio.SelectedIndex = 0
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Toggles the favourites flag and its icon and reloads the grid; the filter text stays in the
    ''' boxes but is no longer applied.
    ''' </summary>
    Private Sub imgViewPref_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles imgViewPref.MouseLeftButtonUp
        If ViewPreferites = True Then
            ViewPreferites = False
            imgViewPref.Source = New BitmapImage(New Uri("/immagini/starempty.png", UriKind.Relative))
        Else
            ViewPreferites = True
            imgViewPref.Source = New BitmapImage(New Uri("/immagini/starfilled.png", UriKind.Relative))
        End If
        LoadMat()
    End Sub

    Private Sub cmdDownLoad_Click(sender As Object, e As RoutedEventArgs) Handles cmdDownLoad.Click
        'downloadDB ed aggiornamento database lato client
        Dim ret As String = MDB_WebApi.DownloadMats(VStudioWDLL.LavorazioneShared.VSettings.SharingCode)
        ' An empty or Nothing response changes nothing.
        If ret IsNot Nothing AndAlso ret <> "" Then
            ' The server XML is written to tmpMats.xml and read by the same loader as the local
            ' file, both with favourites off so every material is compared.
            System.IO.File.WriteAllText(My.Application.Info.DirectoryPath & "\tmpMats.xml", ret)
            'leggo materiali locali
            Dim listaMatsloc As List(Of Mat) = Mat.LoadFromFile(PathSettings & "\settings\mats.xml", False)
            'leggo materiali aggiornati dal server
            Dim listaMatsServ As List(Of Mat) = Mat.LoadFromFile(My.Application.Info.DirectoryPath & "\tmpMats.xml", False)
            'recupero (se esistono) nuovi mats

            For Each matServ As Mat In listaMatsServ
                ' Materials match by MatCode; unknown ones are inserted straight into the file,
                ' while known ones are updated only in the in-memory local list.
                Dim matFound As Mat = listaMatsloc.Find(Function(p) p.MatCode = matServ.MatCode)
                If matFound Is Nothing Then
                    'mat non presente
                    Mat.InsertNewMat(VStudioWDLL.LavorazioneShared.PathSettings & "\settings\mats.xml", matServ)
                Else
                    'mat presente quindi lo aggiorno
                    matFound.BladeCode = matServ.BladeCode
                    matFound.Brand = matServ.Brand
                    matFound.Color = matServ.Color
                    matFound.Description = matServ.Description
                    matFound.Thickness = matServ.Thickness
                    matFound.FeederSeparator = matServ.FeederSeparator
                    matFound.FeederTilt = matServ.FeederTilt
                    matFound.FirstPassPercent = matServ.FirstPassPercent
                    matFound.HeadPressure = matServ.HeadPressure
                    matFound.Note = matServ.Note
                    matFound.ThicknessUM = matServ.ThicknessUM
                End If
            Next
            ' Every local material is saved back, updated or not; newly inserted ones are not in
            ' this list because InsertNewMat already wrote them.
            For Each matLoc As Mat In listaMatsloc
                Mat.SaveMat(VStudioWDLL.LavorazioneShared.PathSettings & "\settings\mats.xml", matLoc)
            Next
            LoadMat()
            ' After reloading the grid, the update time is recorded and the icon turns gray.
            System.IO.File.WriteAllText(My.Application.Info.DirectoryPath & "\_LastMatsUpdate.Date", Now.ToString)
            imgDownload.Source = New BitmapImage(New Uri("/immagini/syncrogray.ico", UriKind.Relative))
            MsgBox("*Materials Updated")


        End If

    End Sub

End Class
