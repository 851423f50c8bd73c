' Imports and menu handlers for a window that loads and saves jobs as VXML files and closes the
' window. Import takes the starting folder from the first line of a recents file, lets a browser
' dialog pick the file, clears the current job and then calls XMLImport. After a successful
' import, the source file can be moved to a configured folder. Export asks for a path and for job
' info, then passes both to XMLExport.
Imports System.IO
Imports System.Windows.Markup
Imports System.Drawing
Imports System.Printing
Imports VStudioWDLL.CustomJob
Imports System.Drawing.Imaging
Imports VStudioWDLL
Imports OC.Lib.Printer
Imports OC.Lib.Common
Imports System.IO.Ports
Imports System.Linq
Imports System.Xml
Imports System.Windows.Forms
Imports VStudioWDLL.Cls.Variables
Imports VStudioWDLL.OtherJobs
Imports VStudioWDLL.ModelsAndFormats

Partial Public Class MainWindow
    Inherits System.Windows.Window
#Region "Iport Buttons"
    Private Sub mnuItemVXMLImport_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuItemVXMLImport.Click
        Dim MyFile As New OpenFileDialog
        MyFile.Filter = "VXML files|*.VXML"
        Dim mypathrecent As String = LavorazioneShared.PathSettings + "\RecentsImg.dat"
        If File.Exists(mypathrecent) Then
            Try
                Dim content() As String = File.ReadAllLines(mypathrecent)
                ' The folder part of the first recent path becomes the start directory, e.g.
                ' "C:\Jobs\a.svg" gives "C:\Jobs".
                MyFile.InitialDirectory = content(0).Substring(0, content(0).LastIndexOf("\"))
                ' The recent file's extension picks the filter index, e.g. ".dxf" gives 2; unknown
                ' extensions leave it unchanged.
                Select Case content(0).Substring(content(0).LastIndexOf(".") + 1).Replace("/n", "").ToUpper()
                    Case "SVG"
                        MyFile.FilterIndex = 1
                    Case "DXF"
                        MyFile.FilterIndex = 2
                    Case "CF2"
                        MyFile.FilterIndex = 3
                    Case "XML"
                        MyFile.FilterIndex = 4
                    Case "PDF"
                        MyFile.FilterIndex = 5
                    Case "VXML"
                        MyFile.FilterIndex = 6
                    Case Else
                End Select
            Catch ex As Exception
                ' Any parse failure, such as an empty recents file or a path with no backslash,
                ' deletes the recents file.
                File.Delete(mypathrecent)
            End Try
        Else
            MyFile.InitialDirectory = CRSettings.SVGDefaultPath
        End If
        ' The VXML browser (preview, search, archive, print) chooses the file; an empty name is what
        ' marks a cancel.
        Dim browser As New frmImportXml
        browser.ShowDialog()
        ' MyFile is never shown, so its FileName is set only from the browser's choice.
        If browser.FileToLoad <> "" Then MyFile.FileName = browser.FileToLoad
        If MyFile.FileName <> "" And MyFile.FileName.ToUpper.EndsWith(".VXML") Then
            ' The current job is cleared only when it holds elements. If New was cancelled, the job
            ' keeps its elements and nothing is imported.
            If MyPassP.PassElements.Count > 0 Then mnuItemNew_Click(Me, Nothing)
            If MyPassP.PassElements.Count > 0 Then Exit Sub
            XMLImport(MyFile.FileName)
            ' The file is moved only when the import succeeded, auto-delete is on and a target
            ' folder is set.
            If UltimoImportOk And LavorazioneShared.VSettings.VXMLAutoDeleteFile And LavorazioneShared.VSettings.VXMLDeletedDefaultPath <> "" Then
                ' If a file with the same name already exists in the target folder, it is not
                ' moved and a message is shown instead.
                If Not File.Exists(LavorazioneShared.VSettings.VXMLDeletedDefaultPath & "\" & Path.GetFileName(MyFile.FileName)) Then
                    File.Move(MyFile.FileName, LavorazioneShared.VSettings.VXMLDeletedDefaultPath & "\" & Path.GetFileName(MyFile.FileName))
                Else
                    MsgBox(VStudioClass.SharedLingua.MLingua(41, "file già esistente impossibile eliminarlo in automatico"))
                End If
            End If
        Else
            ' Cancelling, or picking a name without a .VXML extension, flags CancelImport.
            CancelImport = True
        End If
    End Sub
#End Region
    Private Sub mnuItemVXMLExport_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuItemVXMLExport.Click
        Dim save As New Microsoft.Win32.SaveFileDialog
        save.InitialDirectory = LavorazioneShared.VSettings.VXMLDefaultPAth
        save.Filter = "Selnovel Export File (.VXML)|*.VXML"
        If save.ShowDialog().Value Then
            ' A missing extension is appended, so "job" becomes "job.VXML".
            If Not save.FileName.ToUpper.EndsWith(".VXML") Then save.FileName &= ".VXML"
            Dim sa = New frmXMLInfo()
            sa.ShowDialog()
            ' The data gathered by frmXMLInfo is passed along, however that dialog was closed.
            XMLExport(save.FileName, sa.dt)
        End If
    End Sub

    Private Sub mnuItemExit_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuItemExit.Click
        Me.Close()
    End Sub


End Class
