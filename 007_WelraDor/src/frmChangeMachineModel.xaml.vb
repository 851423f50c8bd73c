Imports System.Math
Imports System.Xml.Linq
Imports System.Collections.Generic
Imports System.IO
Imports System.Xml.XPath
Imports System.Xml
Imports System.Windows
Imports System.Windows.Documents
Imports System.Windows.Media.Animation
Imports System.Windows.Controls
Imports VStudioClass

Public Class MachineModelPicker
    Public Confirmed As Boolean = False
    Dim lstMach As New List(Of MachineModel)

    Private Sub Window_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        Dim xdoc As XDocument = XDocument.Load(VariabiliGlobali.PathSettings & "\settings\machinemodels.xml")
        Dim ms As New MachineModel(True)

        Try
            ' A missing element in any model makes the whole query fail, and the Catch leaves
            ' lstMach empty, so the combo shows no models.
            lstMach = (From tdet In xdoc.Descendants("MachineModels") _
                          Select New MachineModel With {.Model = tdet.Element("Model").Value, .Selected = tdet.Element("Selected").Value, .Stations = tdet.Element("Stations").Value, .LamaMotorizzata = tdet.Element("LamaMotorizzata").Value, .HeadsNumber = Val(tdet.Element("HeadsNumber").Value)}).ToList
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)

        End Try


        ' cont follows list order so it matches the combo index; if several models are marked
        ' Selected, the last one wins.
        Dim cont As Integer = 0
        For Each msv As MachineModel In lstMach
            cboMachineModel.Items.Add(msv.Model)
            If msv.Selected = True Then
                cboMachineModel.SelectedIndex = cont
            End If
            cont += 1
        Next

    End Sub
    
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub

    Private Sub cmdOk_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdOk.Click

        If MsgBox(Lingua.MLingua(27, "Sicuri di cambiare modello di macchina?"), MsgBoxStyle.YesNo + MsgBoxStyle.Question) = MsgBoxResult.Yes Then

            ' SelectedItem is the model name string, because the combo was filled with msv.Model.
            ParametriMacchina.SettaMacchinaCollegataDiDefault(cboMachineModel.SelectedItem)
            ' The controller is written and the sync buffer reset only when RisultatoConnessione
            ' is 1; otherwise only the default model changes.
            If VariabiliGlobali.RisultatoConnessione = 1 Then
                Dim MacchinaSet As New MachineModel(True) 'istanzio macchina collegata
                'sette a E0 solo in caso di macchina collegata e default alla partenza il modello di macchina, in questo modo la prossima volta che effettuerò lo spegnimento metterò il codice sul CNC
                'Gestisce variabile su CNC che tiene codice modello di macchina (es 1 = modello prova)
                Call ParametriMacchina.ScriviE0(0, 2, MacchinaSet.CodNumericoModello())
                'sbianco buffer dati sicronizzati in locale (esempio set btn pot predefinito su),in modo da rimandarlo al CNC perchè anche il plc viene resettato al cambio modelli e quindi verrebbero tutti a 0
                IO.File.WriteAllText(VariabiliGlobali.PathSettings & "\_datasinc.dat", "0000000_000000000000")

            End If
            ' Confirmed becomes True only after a Yes; on No the window stays open and Confirmed
            ' keeps its value.
            Confirmed = True
            Me.Close()


        End If

    End Sub

End Class
