Imports System.Data
Imports System.IO



Public Class frmSendToPool

    Public JobName As String
    Public PoolTable As DataTable = New DataTable()
    Dim listaLayerPresenti As List(Of Integer) = New List(Of Integer)
    Dim listaLayerSoloFaceDown As List(Of Integer) = New List(Of Integer)

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        ImpostaLingua(Me, Me.Title)

        txtL1.Text = VSettings.MatCode
        txtL2.Text = VSettings.MatCode
        txtL3.Text = VSettings.MatCode
        txtL4.Text = VSettings.MatCode
        txtL5.Text = VSettings.MatCode
        txtL6.Text = VSettings.MatCode
        txtL7.Text = VSettings.MatCode
        txtL8.Text = VSettings.MatCode
        txtL9.Text = VSettings.MatCode

        ' Unused layers get empty text here, after the defaults above. From then on an empty box
        ' means "layer not in the pass", and the material loops rely on that.
        AttivaLayerUsati()
        ' This must run after AttivaLayerUsati, because it only looks at layers already in
        ' listaLayerPresenti.
        LayerObbligatorioFaceDown()
        LoadPoolData()

        updQta.Text = "1"
        txtJobName.Focus()
        Keyboard.Focus(txtJobName)

    End Sub

    Private Sub LoadPoolData()
        Try
            PoolTable.TableName = "PoolTable"
            PoolTable.Columns.Add("Selected", GetType(Boolean))
            PoolTable.Columns.Add("Job", GetType(String))
            PoolTable.Columns.Add("Layer", GetType(Integer))
            PoolTable.Columns.Add("VDSName", GetType(String))
            PoolTable.Columns.Add("Width", GetType(Double))
            PoolTable.Columns.Add("Height", GetType(Double))
            PoolTable.Columns.Add("UM", GetType(String))
            PoolTable.Columns.Add("MatCode", GetType(String))
            PoolTable.Columns.Add("Qty", GetType(Integer))
            PoolTable.Columns.Add("Done", GetType(Integer))
            PoolTable.Columns.Add("Balance", GetType(Integer))
            PoolTable.Columns.Add("FaceDown", GetType(Boolean))
            PoolTable.Columns.Add("Deleted", GetType(Boolean))

            ' The columns are declared before ReadXml so the file is read with these types. If the
            ' file is missing, the error is swallowed and the table stays empty, so every job name
            ' counts as new. If it exists but cannot be read, OK is disabled so it is not overwritten.
            PoolTable.ReadXml(PathSettings & "\POOL\Pool.xml")

        Catch ex As Exception
            If File.Exists(PathSettings & "\POOL\Pool.xml") Then
                cmdOK.IsEnabled = False
                MsgBox(ex.Message, vbExclamation)
            End If
        End Try
    End Sub

    Private Sub cmd1_Click_1(sender As Object, e As RoutedEventArgs) Handles cmd1.Click, cmd2.Click, cmd3.Click, cmd4.Click, cmd5.Click, cmd6.Click, cmd7.Click, cmd8.Click, cmd9.Click
        'Finestra per scegliere il materiale
        Dim frm As New frmMatDB()
        frm.ShowDialog()

        'Indica se tutti i layer attivi hanno lo stesso materiale del layer 1
        Dim MatPresenteOvunque As Boolean = True

        ' This compares the values from before the new choice is written. Empty (unused) layers
        ' are ignored.
        For i = 2 To 9
            If LayerGetObject("TXT", i).text <> "" Then
                If LayerGetObject("TXT", i).text <> LayerGetObject("TXT", 1).text Then MatPresenteOvunque = False
            End If
        Next

        'Se non è stato scelto alcun materiale svuota la casella del layer cliccato
        If frm.MatSel Is Nothing Then
            ' The layer index is the last character of the button name (cmd1..cmd9 gives 1..9), so
            ' names must end in a single digit.
            LayerGetObject("TXT", (Microsoft.VisualBasic.Right(sender.name, 1))).text = ""
        Else
            'Imposta il materiale scelto nella casella del layer  cliccato
            LayerGetObject("TXT", (Microsoft.VisualBasic.Right(sender.name, 1))).text = frm.MatSel
        End If

        'Se ha modificato il layer 1, e come indicato prima il layer 1 ha già su tutti gli altri layer presenti il suo materiale
        If MatPresenteOvunque And sender.name.ToString.EndsWith("1") Then

            ' This copies the new choice, or Nothing, into every non-empty box, layer 1 included.
            For i = 1 To 9
                'Solo su quelli attivi
                If LayerGetObject("TXT", i).text <> "" Then
                    'Imposta il materiale scelto nella casella del layer cliccato
                    LayerGetObject("TXT", i).text = frm.MatSel
                End If
            Next

        End If

    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As RoutedEventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub

    Private Function JobNameValido() As Boolean
        'Cerca all'interno del pool
        If txtJobName.Text.Trim = "" Then Return False

        For Each item As DataRow In PoolTable.Rows
            'Se il nome del job è già presente nel pool esce con esito negativo
            If item.Item("Job").ToString.ToUpper = txtJobName.Text.ToUpper Then
                Return False
            End If
        Next

        'Altrimenti il nome può essere aggiunto nel pool
        Return True

    End Function

    Private Sub RimuoviJobName()
        'Il manager chiede di eliminare il job e i layer collegati nel pool
        Dim ListaDaCancellare As New List(Of DataRow)
        ' Rows are collected first and deleted afterwards, because deleting while enumerating Rows
        ' would change the collection being looped.
        For Each row As DataRow In PoolTable.Rows
            If row.Item("Job").ToString.ToUpper = txtJobName.Text.ToUpper Then
                'Cancella il VDS, in teoria qualsiasi sia l'operatore dovrebbe vedere lo stesso contenuto del pool anche se poi l'editing sui pannelli è bloccato.
                File.Delete(PathSettings & "\pool\" & row.Item("VDSName"))
                'Inserisce nella lista delle row da cancellare
                ListaDaCancellare.Add(row)
            End If
        Next

        'Cancello tutte le row in cui c'è il job
        For Each item In ListaDaCancellare
            ' Delete only marks the row. AcceptChanges then removes it, so it is not written back
            ' to the XML.
            item.Delete()
        Next

        'Conferma le cancellazioni nella tabella del pool
        PoolTable.AcceptChanges()

    End Sub

    Private Sub AddRowToPoolTable()

        Dim tmpRow As DataRow

        'Aggiunta dei files nella tabella [Pool]
        For Each ElemInPass In listaLayerPresenti

            tmpRow = PoolTable.NewRow

            With tmpRow

                .Item("Selected") = False
                .Item("Job") = txtJobName.Text
                .Item("Layer") = ElemInPass
                ' For example, job 70614_p4 on layer 3 gives 70614_p4-3.VDS, as long as
                ' FileNameValido leaves the name unchanged.
                .Item("VDSName") = VStudioClass.Utility.FileNameValido(txtJobName.Text) & "-" & CStr(ElemInPass) & ".VDS"
                .Item("Width") = MyPassP.Width
                .Item("Height") = MyPassP.Height
                .Item("UM") = VSettings.UM
                .Item("MatCode") = LayerGetObject("TXT", ElemInPass).text
                ' The text is converted to Integer when stored. Text that is not numeric throws
                ' here.
                .Item("Qty") = updQta.Text
                .Item("Done") = 0
                ' Balance starts equal to Qty, with Done at 0.
                .Item("Balance") = updQta.Text

                If listaLayerSoloFaceDown.Contains(ElemInPass) Then
                    .Item("FaceDown") = True
                Else
                    .Item("FaceDown") = False
                End If

                .Item("Deleted") = False

            End With

            PoolTable.Rows.Add(tmpRow)

        Next

        'Eseguo il salvataggio del pool con il nuovo inserimento
        PoolTable.WriteXml(PathSettings & "\POOL\Pool.xml")

    End Sub

    ''' <summary>
    ''' This returns Nothing for an unknown kind or an index outside 1-9. Callers use late binding
    ''' on the result.
    ''' </summary>
    Private Function LayerGetObject(Oggetto As String, Index As Integer) As Object
        Dim Oggetto1 As Object

        Select Case Oggetto.ToUpper
            Case "TXT"
                Select Case Index
                    Case 1 : Oggetto1 = txtL1
                    Case 2 : Oggetto1 = txtL2
                    Case 3 : Oggetto1 = txtL3
                    Case 4 : Oggetto1 = txtL4
                    Case 5 : Oggetto1 = txtL5
                    Case 6 : Oggetto1 = txtL6
                    Case 7 : Oggetto1 = txtL7
                    Case 8 : Oggetto1 = txtL8
                    Case 9 : Oggetto1 = txtL9
                End Select
            Case "CMD"
                Select Case Index
                    Case 1 : Oggetto1 = cmd1
                    Case 2 : Oggetto1 = cmd2
                    Case 3 : Oggetto1 = cmd3
                    Case 4 : Oggetto1 = cmd4
                    Case 5 : Oggetto1 = cmd5
                    Case 6 : Oggetto1 = cmd6
                    Case 7 : Oggetto1 = cmd7
                    Case 8 : Oggetto1 = cmd8
                    Case 9 : Oggetto1 = cmd9
                End Select
        End Select

        Return Oggetto1


    End Function

    Private Sub AttivaLayerUsati()

        'Attiva solo i layer che contengono elementi nel pass
        If MyPassP.PassElements.Count = 0 Then
            ' A pass with no elements still goes to the pool as layer 1 only.
            listaLayerPresenti.Add(1)
            For i = 2 To 9
                LayerGetObject("CMD", i).isenabled = False
                LayerGetObject("TXT", i).isenabled = False
                LayerGetObject("TXT", i).text = ""
            Next

            Exit Sub
        End If

        Dim ListaLayer As New List(Of Integer)

        'Costruisce la lista dei layer presenti nel pass
        For i = 1 To 9
            For Each pElement In MyPassP.PassElements
                For Each ap In pElement.Apertures
                    If ap.Layer = i And Not ListaLayer.Contains(i) Then ListaLayer.Add(i)
                Next
            Next
        Next

        'Disattiva il layer non presente nel pass
        For i = 1 To 9

            If Not ListaLayer.Contains(i) Then
                LayerGetObject("CMD", i).isenabled = False
                LayerGetObject("TXT", i).isenabled = False
                LayerGetObject("TXT", i).text = ""
            Else
                'Lo aggiunge alla lista dei layer da impostare nel pool
                listaLayerPresenti.Add(i)
            End If


        Next

    End Sub

    Private Sub LayerObbligatorioFaceDown()
        'Individua i layer che devono essere lavorati obbligatoriamente a faccia in giù

        Dim ListaLayerFace As New List(Of VStudioClass.Tools)

        For i = 1 To 9
            If listaLayerPresenti.Contains(i) Then
                For Each pElement As PassElement In MyPassP.PassElements
                    For Each ap As Apertura In pElement.Apertures
                        'Get the tool code for the current layer
                        If ap.Layer = i Then
                            ListaLayerFace.Add(FunzioniGeneriche.GetToolByCode(ap.UtensileCode))
                        End If
                    Next
                Next

                'Check if there is the reverseCut function
                For Each el In ListaLayerFace
                    ' A single tool that cuts in reverse and not from the top side is enough to
                    ' mark the layer face-down.
                    If el.TopSideCut = False And el.ReverseCut Then
                        listaLayerSoloFaceDown.Add(i)
                        Exit For
                    End If
                Next

                ' The list is cleared so each layer is judged only by its own tools.
                ListaLayerFace.Clear()

            End If
        Next

    End Sub

    Private Sub cmdDel1_Click(sender As Object, e As RoutedEventArgs) Handles cmdDel1.Click, cmdDel2.Click, cmdDel3.Click, cmdDel4.Click, cmdDel5.Click, cmdDel6.Click, cmdDel7.Click, cmdDel8.Click, cmdDel9.Click
        Dim FlgSoloLayer1 = True

        For i = 2 To 9
            If LayerGetObject("TXT", i).text <> "" Then
                If LayerGetObject("TXT", i).text <> LayerGetObject("TXT", 1).text Then FlgSoloLayer1 = False
            End If
        Next
        LayerGetObject("TXT", (Microsoft.VisualBasic.Right(sender.name, 1))).text = ""

        ' If layer 1 is cleared while every active layer shares its material, layers 2-9 are
        ' cleared too.
        If FlgSoloLayer1 And sender.name.ToString.EndsWith("1") Then
            For i = 2 To 9
                LayerGetObject("TXT", i).text = ""
            Next
        End If
    End Sub

    Private Sub cmdOK_Click(sender As Object, e As RoutedEventArgs) Handles cmdOK.Click

        If txtJobName.Text.Trim = "" Then
            txtJobName.Focus()
            Exit Sub
        End If

        If Not JobNameValido() Then
            If MsgBox(MLingua(143, "Job name gia usato, sovrasciverlo ?"), vbYesNo + vbQuestion) = vbNo Then Exit Sub
            ' The old rows and VDS files are removed before the new rows are added, so the job is
            ' never listed twice.
            RimuoviJobName()

        End If

        ' JobName is set only on this path. After Cancel it stays Nothing, so the caller can tell
        ' the two outcomes apart.
        JobName = txtJobName.Text
        AddRowToPoolTable()

        Me.Close()     'return to call


    End Sub

End Class
