' Handles startup of the main window and the merging of cut paths on the passepartout. On
' SourceInitialized it writes the command-line arguments to a file, clears the camera snapshot and
' closes the camera, then hands control to an already running instance if there is one.
' AzzeramentoAssi asks the CNC for per-axis status and runs Roxy when a checked axis lacks bit 32
' or a settings file forces homing. cmdUnione_Click, gated by OKperUnioneTracciati, and
' UnioneTracciatiAutomatica both turn aperture figures into point lists and pass them to
' UnioneTracciati. They then replace the source PassElements with one new PassElement per returned
' polyline and redraw CanvasPP.
Imports System.IO
Imports System.Xml.Serialization
Imports System.ComponentModel
Imports System.Threading


Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Threading
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media.Animation



Imports System.Text
Imports System.Threading.Thread


Imports SharpVectors.Converters
Imports SharpVectors.Renderers
Imports SharpVectors.Renderers.Wpf

Imports ZenviTroWDLL
Imports ZenviTroClass
Imports _0_WPFLibrary

Imports ImageCut.FUNZIONI

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Runs the argument file, camera cleanup and single-instance check in that order. Because the
    ''' check comes last, a second launch still rewrites commandlineargsIMG.dat and closes the
    ''' camera before it activates the other instance and ends.
    ''' </summary>
    Private Sub MainWindow_SourceInitialized(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.SourceInitialized
        Dim cmds() As String
        cmds = Environment.GetCommandLineArgs
        ' GetCommandLineArgs puts the executable path at index 0, so more than one entry means
        ' arguments were passed. The file is deleted first so AppendAllText starts from empty and
        ' ends up holding every entry, the executable path included, one per line.
        If cmds.Count > 1 Then
            File.Delete(My.Application.Info.DirectoryPath & "\commandlineargsIMG.dat")
            Dim listaargomenti As List(Of String) = New List(Of String)
            For ii As Integer = 0 To cmds.Length - 1 Step 1
                listaargomenti.Add(cmds(ii))
            Next
            For Each nomeparametro As String In listaargomenti
                File.AppendAllText(My.Application.Info.DirectoryPath & "\commandlineargsIMG.dat", nomeparametro & vbCrLf)
            Next
        End If

        File.Delete(My.Application.Info.DirectoryPath & "\cam\click.bmp")

        ChiudiCamera(True)

        ' The UI thread is blocked for 300 ms after the camera is closed, and then DoEvents lets
        ' queued dispatcher work run before the process scan.
        Thread.Sleep(300)
        DoEvents(Me.Dispatcher)

        Dim curProc As System.Diagnostics.Process = System.Diagnostics.Process.GetCurrentProcess()

        ' check already running process
        If System.Diagnostics.Process.GetProcessesByName(curProc.ProcessName).Length > 1 Then

            ' show already running process
            For Each proc As Process In System.Diagnostics.Process.GetProcessesByName(curProc.ProcessName)
                ' Comparing Id skips the current process. The first other process with the same
                ' name is activated, and End then terminates this instance at once, so nothing
                ' after it runs.
                If proc.Id <> curProc.Id Then
                    AppActivate(proc.Id)
                    End
                End If
            Next

        End If

    End Sub

    ''' <summary>
    ''' Checks whether every axis in the CNC status reply reports ready, and starts homing through
    ''' Roxy if not. Nothing happens when the reply contains "_" or when any of the low three bits
    ''' of Stato is set.
    ''' </summary>
    Private Sub AzzeramentoAssi()
        Dim risposta As New StringBuilder(200)

        Dim Stato As Long

        Dim msgg As New StringBuilder(200)

        ' The reply text is written into msgg. The parsing below reads it as axis letters, each
        ' followed by a number.
        Stato = CallTxCnc(Chr(1), msgg)
        If InStr(msgg.ToString, "_") = 0 Then
            ' Stato And 7 is a Long, and any nonzero value converts to True. The routine therefore
            ' returns when any of bits 0 to 2 is set.
            If (Stato And 7) Then Exit Sub

            Dim posizx As Integer
            Dim posizy As Integer
            posizx = InStr(msgg.ToString, "X")
            posizy = InStr(msgg.ToString, "Y")
            ' The X value is the trimmed text between X and Y, and an axis counts as ready when
            ' bit 32 of its value is set. Example: for "X33 Y32", Mid gives "33 ", trimmed to 33,
            ' and 33 And 32 = 32, so X is ready. This parse needs both letters, with X first.
            Dim stprobx As Long = CLng(Mid(msgg.ToString, posizx + 1, posizy - posizx - 1).Trim)

            Dim AssiReady As Boolean = ((stprobx And 32) <> 0)
            posizx = posizy
            posizy = InStr(msgg.ToString, "Z")
            ' The same extraction is made between Y and Z, so this value is the number that
            ' follows Y.
            Dim stprobz As Long = CLng(Mid(msgg.ToString, posizx + 1, posizy - posizx - 1).Trim)
            AssiReady = AssiReady And ((stprobz And 32) <> 0)

            ' For Z, the end of the number is found by scanning. posizy starts at Z's position and
            ' grows by one for each character read, including the first non-digit, so it stops one
            ' past the last digit. Example: with Z at 9 in "...Z35 ", i reads "3", "5" and " ",
            ' posizy becomes 12, and Mid(s, 10, 2) yields "35". Reading up to Len+1 makes Mid
            ' return an empty string, which IsNumeric rejects, when the digits end the reply.
            posizx = InStr(msgg.ToString, "Z")
            If posizx <> 0 Then
                For i As Integer = posizx + 1 To Len(msgg.ToString) + 1
                    posizy = posizy + 1
                    If Not IsNumeric(Mid(msgg.ToString, i, 1).ToString) Then Exit For
                Next
                stprobz = CLng(Mid(msgg.ToString, posizx + 1, posizy - posizx - 1).Trim)
                AssiReady = AssiReady And ((stprobz And 32) <> 0)
            End If

            ' MachineModel(True) is built here only to read VirtualWAx. The W value affects
            ' readiness only when that flag is set.
            Dim mch As New MachineModel(True)
            posizx = InStr(msgg.ToString, "W")
            If posizx <> 0 Then
                For i As Integer = posizx + 1 To Len(msgg.ToString) + 1
                    posizy = posizy + 1
                    If Not IsNumeric(Mid(msgg.ToString, i, 1).ToString) Then Exit For
                Next
                stprobz = CLng(Mid(msgg.ToString, posizx + 1, posizy - posizx - 1).Trim)

                If mch.VirtualWAx Then
                    AssiReady = AssiReady And ((stprobz And 32) <> 0)
                End If
            End If

            ' C, U and V are optional. Each is checked only when its letter appears in the reply,
            ' and it then must also carry bit 32.
            posizx = InStr(msgg.ToString, "C")
            If posizx <> 0 Then
                For i As Integer = posizx + 1 To Len(msgg.ToString) + 1
                    posizy = posizy + 1
                    If Not IsNumeric(Mid(msgg.ToString, i, 1).ToString) Then Exit For
                Next
                stprobz = CLng(Mid(msgg.ToString, posizx + 1, posizy - posizx - 1).Trim)
                AssiReady = AssiReady And ((stprobz And 32) <> 0)
            End If

            posizx = InStr(msgg.ToString, "U")
            If posizx <> 0 Then
                For i As Integer = posizx + 1 To Len(msgg.ToString) + 1
                    posizy = posizy + 1
                    If Not IsNumeric(Mid(msgg.ToString, i, 1).ToString) Then Exit For
                Next
                stprobz = CLng(Mid(msgg.ToString, posizx + 1, posizy - posizx - 1).Trim)
                AssiReady = AssiReady And ((stprobz And 32) <> 0)
            End If

            posizx = InStr(msgg.ToString, "V")
            If posizx <> 0 Then
                For i As Integer = posizx + 1 To Len(msgg.ToString) + 1
                    posizy = posizy + 1
                    If Not IsNumeric(Mid(msgg.ToString, i, 1).ToString) Then Exit For
                Next
                stprobz = CLng(Mid(msgg.ToString, posizx + 1, posizy - posizx - 1).Trim)
                AssiReady = AssiReady And ((stprobz And 32) <> 0)
            End If

            ' A settings file that holds exactly "1" forces homing whatever the axis bits say. If
            ' the file is missing, homing is not forced.
            If File.Exists(LavorazioneShared.PathSettings & "\_roxyneeded.dat") AndAlso File.ReadAllText(LavorazioneShared.PathSettings & "\_roxyneeded.dat") = "1" Then
                AssiReady = False
            End If

            If Not AssiReady Then
                ' A CNCException is shown to the operator and appended to Emergency.log. Any other
                ' exception from Roxy ends the attempt with its message shown, as cmdRoxy_Click does.
                Try
                    Roxy()
                Catch cncEx As CNCException
                    Dim MsgBx As New frmEmergenza
                    MsgBx.Mess = cncEx.Description
                    MsgBx.ShowDialog()
                    File.AppendAllText(LavorazioneShared.VSettings.DataRecordingPath & "\Emergency.log", Now.ToShortDateString & " " & Now.ToLongTimeString & " - " & cncEx.Description.ToString & " | " & cncEx.Message.ToString & vbCrLf)
                Catch ex As Exception
                    Dim MsgBx As New frmEmergenza
                    MsgBx.Mess = ex.Message
                    MsgBx.ShowDialog()
                End Try
            End If
        End If

    End Sub

    ''' <summary>
    ''' Both handlers write the box's current IsChecked to every element in SelectedPassElements, so
    ''' toggling the box sets or clears VCutAlignment on the whole selection at once.
    ''' </summary>
    Private Sub chkVCutAlignment_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkVCutAlignment.Checked
        For Each pe In SelectedPassElements
            pe.VCutAlignment = chkVCutAlignment.IsChecked
        Next
    End Sub

    Private Sub chkVCutAlignment_Unchecked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkVCutAlignment.Unchecked
        For Each pe In SelectedPassElements
            pe.VCutAlignment = chkVCutAlignment.IsChecked
        Next
    End Sub

    ''' <summary>
    ''' Merges the paths of the selected elements into new elements. It acts only when
    ''' OKperUnioneTracciati confirms at least two selected elements with matching tool, layer, cut
    ''' type, cutting group and CutIndex.
    ''' </summary>
    Private Sub cmdUnione_Click(sender As Object, e As RoutedEventArgs) Handles cmdUnione.Click
        If OKperUnioneTracciati() Then
            ' The selection is copied into a local list so that the removal and rebuild below work
            ' from a fixed set.
            Dim listascatole As List(Of PassElement) = New List(Of PassElement)
            For jjj As Integer = 0 To SelectedPassElements.Count - 1 Step 1
                listascatole.Add(SelectedPassElements(jjj))
            Next

            Dim gruppo As List(Of List(Of Point)) = New List(Of List(Of Point))
            Dim gruppoSorgente As List(Of List(Of Point)) = New List(Of List(Of Point))
            Dim gruppoTemp As List(Of Point) = New List(Of Point)

            ' Each figure becomes a point list: its StartPoint followed by the end point of every
            ' segment. The CType to LineSegment requires figures made only of line segments; any
            ' other segment type raises InvalidCastException.
            For Each pe As PassElement In listascatole
                For Each ap As Apertura In pe.Apertures
                    For Each pf As PathFigure In CType(ap.GeoDraw.Geometry, PathGeometry).Figures
                        gruppoTemp = New List(Of Point)
                        gruppoTemp.Add(pf.StartPoint)
                        For kk As Integer = 0 To pf.Segments.Count - 1 Step 1
                            gruppoTemp.Add(CType(pf.Segments(kk), LineSegment).Point)
                        Next
                        gruppoSorgente.Add(gruppoTemp)
                    Next
                Next
            Next

            ' The lists returned by UnioneTracciati, not the originals, define the new elements.
            ' Each returned list needs at least one point, because its first point becomes the
            ' StartPoint.
            gruppo = UnioneTracciati(gruppoSorgente)

            ' The cutting group is read before the originals are removed. Every selected aperture
            ' was checked to match, so the first aperture stands for all of them here, as it does
            ' for the layer, cut type and tool below.
            Dim CuttingGroup As String = listascatole(0).Apertures(0).CuttingGroup

            For Each pe As PassElement In listascatole
                CType(MyPassP, Passepartout).PassElements.Remove(pe)
            Next

            Dim myGeo As PathGeometry = New PathGeometry
            Dim lstLayer As List(Of Short) = New List(Of Short)
            Dim lstCuttype As List(Of EnumClass.TypeOfCut) = New List(Of EnumClass.TypeOfCut)
            Dim UtensileStr As List(Of String) = New List(Of String)
            lstLayer.Add(listascatole(0).Apertures(0).Layer)
            lstCuttype.Add(listascatole(0).Apertures(0).CutType)
            UtensileStr.Add(listascatole(0).Apertures(0).UtensileCode)
            ' One new PassElement is built per returned polyline, each with a single-figure
            ' geometry. For example, three returned point lists give three new elements, whatever
            ' the number of selected elements.
            For ii As Integer = 0 To gruppo.Count - 1 Step 1
                myGeo = New PathGeometry
                Dim myPathFigure As PathFigure = New PathFigure
                myPathFigure.StartPoint = New Point(gruppo(ii)(0).X, gruppo(ii)(0).Y)
                For jj As Integer = 1 To gruppo(ii).Count - 1 Step 1
                    myPathFigure.Segments.Add(New LineSegment(New Point(gruppo(ii)(jj).X, gruppo(ii)(jj).Y), True))
                Next
                myGeo.Figures.Add(myPathFigure)

                Dim fakegeob As V000 = New V000(New List(Of PathGeometry) From {myGeo})
                Dim finto As PassElement = New PassElement(fakegeob, lstLayer, lstCuttype, UtensileStr, True, Nothing)
                ' The new element gets the originals' CutIndex, and each of its apertures gets the
                ' shared cutting group and CutIndex, so it keeps the grouping values of the
                ' elements it replaces.
                finto.CutIndex = listascatole(0).CutIndex

                For Each ap As Apertura In finto.Apertures
                    ap.CuttingGroup = CuttingGroup
                    ap.CutIndex = listascatole(0).CutIndex
                Next

                CType(MyPassP, Passepartout).PassElements.Add(finto)
            Next

            DeselectAll()
            AggiornaInterfaccia()

            ' Clearing CanvasPP before redrawing every remaining element removes the visuals of
            ' the replaced elements.
            CanvasPP.Children.Clear()
            For Each pe As PassElement In CType(MyPassP, Passepartout).PassElements
                pe.Draw(CanvasPP, CType(MyPassP, Passepartout).Width, CType(MyPassP, Passepartout).Height, True)
            Next
            AggiornaInterfaccia()
            AggiornaStatusBar()
        End If
    End Sub

    ''' <summary>
    ''' Merges paths automatically. It groups elements by cut type, tool, cutting group and CutIndex
    ''' and merges each group on its own. With a selection, only selected elements are considered
    ''' and the selection is rebuilt afterwards; without one, every element of the passepartout is
    ''' considered.
    ''' </summary>
    Private Sub UnioneTracciatiAutomatica()
        Dim selectred As Boolean

        Dim listascatole1 As List(Of PassElement) = New List(Of PassElement)
        ' Only elements whose first aperture has one of these cut types are candidates.
        Dim lstCutTypeAttesi As List(Of EnumClass.TypeOfCut) = New List(Of EnumClass.TypeOfCut) From {
            EnumClass.TypeOfCut.Conturo,
            EnumClass.TypeOfCut.Freccia,
            EnumClass.TypeOfCut.Tondino,
            EnumClass.TypeOfCut.TondinoConV,
            EnumClass.TypeOfCut.IncisioneConV
            }
        Dim listascatole2 As List(Of PassElement) = New List(Of PassElement)



        If Me.SelectedPassElements.Count > 0 Then
            selectred = True
            ' A candidate goes to listascatole2 when every aperture after the first has the first
            ' aperture's tool and cut type and has layer 1. The first aperture's own layer is not
            ' tested, and an element with a single aperture always qualifies. Rejected selected
            ' elements go to listascatole1 so they can be reselected at the end.
            For Each pokk As PassElement In Me.SelectedPassElements
                If lstCutTypeAttesi.Contains(pokk.Apertures(0).CutType) Then
                    Dim myTest As Boolean = True
                    For ii As Integer = 1 To pokk.Apertures.Count - 1 Step 1
                        If (Not pokk.Apertures(ii).UtensileCode = pokk.Apertures(0).UtensileCode) Or
                           Not (pokk.Apertures(ii).CutType = pokk.Apertures(0).CutType) Or
                           (Not pokk.Apertures(ii).Layer = 1) Then
                            myTest = False
                        End If
                        If Not myTest Then Exit For
                    Next
                    If myTest Then
                        listascatole2.Add(pokk)
                    Else
                        listascatole1.Add(pokk)
                    End If
                Else
                    listascatole1.Add(pokk)
                End If
            Next
        Else
            ' Without a selection, the test also requires each aperture's cutting group to equal
            ' the first one's. Rejected elements are left as they are.
            For Each pokk As PassElement In CType(MyPassP, Passepartout).PassElements
                If lstCutTypeAttesi.Contains(pokk.Apertures(0).CutType) Then
                    Dim myTest As Boolean = True
                    For ii As Integer = 1 To pokk.Apertures.Count - 1 Step 1
                        If (Not pokk.Apertures(ii).UtensileCode = pokk.Apertures(0).UtensileCode) Or
                           Not (pokk.Apertures(ii).CutType = pokk.Apertures(0).CutType) Or
                           (Not pokk.Apertures(ii).Layer = 1) Or
                           (Not pokk.Apertures(ii).CuttingGroup = pokk.Apertures(0).CuttingGroup) Then
                            myTest = False
                        End If
                        If Not myTest Then Exit For
                    Next
                    If myTest Then
                        listascatole2.Add(pokk)
                    End If
                End If
            Next
        End If

        ' Candidates are put into buckets by comparing each with the first element of every bucket
        ' on cut type, tool, cutting group and CutIndex. A new bucket is made only when none
        ' matches, so buckets never share a key and each element joins exactly one. Example: A and
        ' B with Conturo, tool T1, group G1 and index 1, plus C with Freccia and the same other
        ' values, give buckets [A, B] and [C].
        Dim listaordinata As List(Of List(Of PassElement)) = New List(Of List(Of PassElement))
        For Each pokk As PassElement In listascatole2
            Dim found As Boolean = False
            For jj As Integer = 0 To listaordinata.Count - 1 Step 1
                If listaordinata(jj)(0).Apertures(0).CutType = pokk.Apertures(0).CutType And
                   listaordinata(jj)(0).Apertures(0).UtensileCode = pokk.Apertures(0).UtensileCode And
                   listaordinata(jj)(0).Apertures(0).CuttingGroup = pokk.Apertures(0).CuttingGroup And
                   listaordinata(jj)(0).CutIndex = pokk.CutIndex Then
                    listaordinata(jj).Add(pokk)
                    found = True
                End If
            Next
            If Not found Then
                Dim nlist As List(Of PassElement) = New List(Of PassElement)
                nlist.Add(pokk)
                listaordinata.Add(nlist)
            End If

        Next

        ' DeselectAll runs before any element is replaced; the new and leftover elements are then
        ' selected explicitly below.
        DeselectAll()

        ' Every bucket is processed, one-element buckets included. Their paths still go through
        ' UnioneTracciati, and they are replaced by newly built elements.
        For Each gruppoOrdinato As List(Of PassElement) In listaordinata
            Dim listascatole As List(Of PassElement) = New List(Of PassElement)
            Dim CuttingGroup As String = gruppoOrdinato(0).Apertures(0).CuttingGroup
            ' CutIndex is held as a String here and assigned back to each new element and to its
            ' apertures.
            Dim CutIndex As String = gruppoOrdinato(0).CutIndex
            For ii As Integer = 0 To gruppoOrdinato.Count - 1 Step 1
                listascatole.Add(gruppoOrdinato(ii))
            Next
            Dim gruppo As List(Of List(Of Point)) = New List(Of List(Of Point))
            Dim gruppoSorgente As List(Of List(Of Point)) = New List(Of List(Of Point))
            Dim gruppoTemp As List(Of Point) = New List(Of Point)

            For Each pe As PassElement In listascatole
                For Each ap As Apertura In pe.Apertures
                    For Each pf As PathFigure In CType(ap.GeoDraw.Geometry, PathGeometry).Figures
                        gruppoTemp = New List(Of Point)
                        gruppoTemp.Add(pf.StartPoint)
                        For kk As Integer = 0 To pf.Segments.Count - 1 Step 1
                            gruppoTemp.Add(CType(pf.Segments(kk), LineSegment).Point)
                        Next
                        gruppoSorgente.Add(gruppoTemp)
                    Next
                Next

            Next

            gruppo = UnioneTracciati(gruppoSorgente)

            For Each pe As PassElement In listascatole
                CType(MyPassP, Passepartout).PassElements.Remove(pe)
            Next

            Dim myGeo As PathGeometry = New PathGeometry
            Dim lstLayer As List(Of Short) = New List(Of Short)
            Dim lstCuttype As List(Of EnumClass.TypeOfCut) = New List(Of EnumClass.TypeOfCut)
            Dim UtensileStr As List(Of String) = New List(Of String)
            lstLayer.Add(listascatole(0).Apertures(0).Layer)
            lstCuttype.Add(listascatole(0).Apertures(0).CutType)
            UtensileStr.Add(listascatole(0).Apertures(0).UtensileCode)
            For ii As Integer = 0 To gruppo.Count - 1 Step 1
                myGeo = New PathGeometry
                Dim myPathFigure As PathFigure = New PathFigure
                myPathFigure.StartPoint = New Point(gruppo(ii)(0).X, gruppo(ii)(0).Y)
                For jj As Integer = 1 To gruppo(ii).Count - 1 Step 1
                    myPathFigure.Segments.Add(New LineSegment(New Point(gruppo(ii)(jj).X, gruppo(ii)(jj).Y), True))
                Next
                myGeo.Figures.Add(myPathFigure)

                Dim fakegeob As V000 = New V000(New List(Of PathGeometry) From {myGeo})
                Dim finto As PassElement = New PassElement(fakegeob, lstLayer, lstCuttype, UtensileStr, True, Nothing)
                finto.CutIndex = CutIndex
                CType(MyPassP, Passepartout).PassElements.Add(finto)

                For Each ap As Apertura In finto.Apertures
                    ap.CuttingGroup = CuttingGroup
                    ap.CutIndex = CutIndex
                Next

                ' When working on a selection, each new element is marked selected and added to
                ' SelectedPassElements.
                If selectred Then
                    finto.isSelected = True
                    Me.SelectedPassElements.Add(finto)
                End If

            Next

        Next

        ' Selected elements that were not merged are reselected, so the final selection is the
        ' merged results plus the untouched selected elements.
        If selectred Then
            For Each pe As PassElement In listascatole1
                pe.isSelected = True
                Me.SelectedPassElements.Add(pe)
            Next
        End If


        AggiornaInterfaccia()

        ' As in cmdUnione_Click, the canvas is cleared and every element redrawn so that the
        ' visuals of the replaced elements disappear.
        CanvasPP.Children.Clear()
        For Each pe As PassElement In CType(MyPassP, Passepartout).PassElements
            pe.Draw(CanvasPP, CType(MyPassP, Passepartout).Width, CType(MyPassP, Passepartout).Height, True)
        Next
        AggiornaInterfaccia()
        AggiornaStatusBar()
    End Sub

    ''' <summary>
    ''' Returns True only when at least two elements are selected and every aperture of every
    ''' selected element matches the first selected aperture's tool, layer, cut type and cutting
    ''' group. Every selected element must also match the first one's CutIndex.
    ''' </summary>
    Private Function OKperUnioneTracciati() As Boolean

        If Me.SelectedPassElements.Count < 2 Then
            Return False
        End If

        Dim cuttype As EnumClass.TypeOfCut = Me.SelectedPassElements(0).Apertures(0).CutType
        Dim Layer As Integer = Me.SelectedPassElements(0).Apertures(0).Layer
        Dim Utensile As String = Me.SelectedPassElements(0).Apertures(0).UtensileCode
        Dim GruppoTaglio As String = Me.SelectedPassElements(0).Apertures(0).CuttingGroup
        Dim CutIndex As String = CType(Me.SelectedPassElements(0).CutIndex, String)

        Dim Ok As Boolean = True

        For Each selpe As PassElement In Me.SelectedPassElements
            For Each selap As Apertura In selpe.Apertures
                If selap.UtensileCode <> Utensile Or
               selap.Layer <> Layer Or
               Not selap.CutType = cuttype Or
               selap.CuttingGroup <> GruppoTaglio Or
               selpe.CutIndex <> CutIndex Then
                    Ok = False
                End If
                ' Exit For leaves only the inner loop, so the outer check is what stops the scan
                ' at the first mismatch; Ok then stays False.
                If Not Ok Then Exit For
            Next
            If Not Ok Then Exit For
        Next

        Return Ok
    End Function


End Class
