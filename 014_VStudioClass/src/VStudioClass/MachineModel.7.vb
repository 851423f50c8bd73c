Imports System.Xml.Linq
Namespace VStudioClass
Partial Public Class MachineModel


    ''' <summary>
    ''' Writes this instance's FixedTool into the settings file entry whose Model matches this
    ''' instance's Model. It loads the file fresh on each call, so edits made to other entries since
    ''' the last read are kept. Nothing here catches exceptions, so a missing file, malformed XML or
    ''' absent child element reaches the caller.
    ''' </summary>
    Public Sub SaveFixedTool()
        ' The path is pathsettings with "\settings\machinemodels.xml" appended, and the same
        ' expression is repeated for Save below, so both must change together. XDocument.Load
        ' throws if the file is missing or is not well-formed XML.
        Dim xmlDoc As XDocument = XDocument.Load(pathsettings & "\settings\machinemodels.xml")
        ' Every element named MachineModels, at any depth, counts as one model entry, and each one
        ' must have a Model child or reading its Value throws before any match is found.
        For Each machine In xmlDoc.Descendants("MachineModels")
            ' VB string "=" treats Nothing as an empty string, so if Model is Nothing this matches
            ' an entry whose Model text is empty. Element text is not trimmed, so " X " does not
            ' match "X", and under the default binary compare the case must match exactly.
            If (machine.Element("Model").Value = Model) Then

                ' The matched entry must already have a FixedTool child; this never creates one.
                machine.Element("FixedTool").SetValue(FixedTool)  'cambia valore del nodo
                ' The whole document is rewritten, and only for the first entry whose Model
                ' matches. Later duplicates keep their old FixedTool, and if nothing matches the
                ' file is left untouched.
                xmlDoc.Save(pathsettings & "\settings\machinemodels.xml")
                ' The Return is what limits the update to the first match. Without it the loop
                ' would go on, change every matching entry and save the file once per match.
                Return

            End If
        Next

    End Sub


    ''' <summary>
    ''' Shared lookup from a numeric model code to its display name, using no instance state. Any
    ''' code not listed, such as 17, 77, 92 or 0, returns "Unknown" rather than Nothing.
    ''' </summary>
    Public Shared Function CodStringaModello(ByVal CodNumerico As Integer) As String

        ' Case Else assigns a value too, so every code leaves this set before the Return.
        Dim Descmodelli As String

        ' The cases are not in numeric order, so check the whole list before adding a code. Select
        ' Case uses the first Case that matches, so a repeated code would silently be ignored.
        Select Case CodNumerico
            ' The parameter is a plain Integer, so any number reaches this Select, not only
            ' ModelloMacchina members, and each Case compares it against one member's value. The
            ' Ix names use an en dash, so text typed with an ordinary hyphen, such as "Mat Pro cmc
            ' -iX 80", never equals what this returns.
            Case ModelloMacchina.MatProCmcIx80
                Descmodelli = "Mat Pro cmc –iX 80"
            Case ModelloMacchina.MatProCmcIx100
                Descmodelli = "Mat Pro cmc –iX 100"
            Case ModelloMacchina.MatProCmcIx120
                Descmodelli = "Mat Pro cmc –iX 120"
            Case ModelloMacchina.MatProCmcIx150
                Descmodelli = "Mat Pro cmc –iX 150"
            Case ModelloMacchina.SupremeiS120
                Descmodelli = "Supreme-iS 120"
            Case ModelloMacchina.SupremeiS150
                Descmodelli = "Supreme-iS 150"
            Case ModelloMacchina.PlusiS120
                Descmodelli = "Plus-iS 120"
            Case ModelloMacchina.PlusiS150
                Descmodelli = "Plus-iS 150"
            ' These three names add "-i" to a short family name, for example Gtoi gives "Gto-i".
            ' The text cannot be rebuilt from the member name and has to be read from this table.
            Case ModelloMacchina.Gtoi
                Descmodelli = "Gto-i"
            Case ModelloMacchina.Libra
                Descmodelli = "Libra-i"
            Case ModelloMacchina.Geminus
                Descmodelli = "Geminus-i"
            ' Unlike the four Ix entries above, this name uses an ordinary hyphen and no space
            ' after "cmc".
            Case ModelloMacchina.MatProIxV
                Descmodelli = "Mat Pro cmc-ixV"
            Case ModelloMacchina.SupremeEvo120
                Descmodelli = "Supreme Evo 120"
            Case ModelloMacchina.SupremeEvo150
                Descmodelli = "Supreme Evo 150"
            Case ModelloMacchina.SupremeCbottoni
                Descmodelli = "Supreme C/bottoni"
            Case ModelloMacchina.MatProUltra120
                Descmodelli = "Mat Pro Ultra 120"
            Case ModelloMacchina.MatProUltra150
                Descmodelli = "Mat Pro Ultra 150"
            Case ModelloMacchina.MatProUltra150V
                Descmodelli = "Mat Pro Ultra 150 V"
            Case ModelloMacchina.MatProUltra120V
                Descmodelli = "Mat Pro Ultra 120 V"
            Case ModelloMacchina.MatProUltra80
                Descmodelli = "Mat Pro Ultra 80"
            Case ModelloMacchina.MatProUltra80V
                Descmodelli = "Mat Pro Ultra 80 V"
            Case ModelloMacchina.MatPro80S
                Descmodelli = "Mat Pro 80 S"
            Case ModelloMacchina.Optima160V
                Descmodelli = "Optima 160 V"
            ' The returned name puts "bc" before the number, "Mat Pro Ultra bc 150", even though
            ' the member name ends in VBC. Code that turns names back into codes must use these
            ' exact strings.
            Case ModelloMacchina.MatProUltra150VBC
                Descmodelli = "Mat Pro Ultra bc 150"
            Case ModelloMacchina.Optima80V
                Descmodelli = "Optima 80 V"
            Case ModelloMacchina.MatProUltra80VAP
                Descmodelli = "Mat Pro Ultra 80 V AP"
            Case ModelloMacchina.MatProUltra120VAP
                Descmodelli = "Mat Pro Ultra 120 V AP"
            Case ModelloMacchina.MatProUltra150VAP
                Descmodelli = "Mat Pro Ultra 150 V AP"
            Case ModelloMacchina.GeminusI250
                Descmodelli = "Geminus-i 250"
            Case ModelloMacchina.Gladius265
                Descmodelli = "Gladius 265"
            Case ModelloMacchina.Gladius300V
                Descmodelli = "Gladius 300 V"
            ' Same "bc" placement as the 150 entry. The member is spelled MatProUltra120vbc, and
            ' because VB identifiers ignore case this is the same as MatProUltra120VBC.
            Case ModelloMacchina.MatProUltra120vbc
                Descmodelli = "Mat Pro Ultra bc 120"
            Case ModelloMacchina.Maximus80
                Descmodelli = "Maximus 80"
            Case ModelloMacchina.Maximus160
                Descmodelli = "Maximus 160"
            Case ModelloMacchina.Gladius80V
                Descmodelli = "Gladius 80 V"
            Case ModelloMacchina.Optima250V
                Descmodelli = "Optima 250 V"
            Case ModelloMacchina.Maximus250
                Descmodelli = "Maximus 250"
            Case ModelloMacchina.Maximus80V
                Descmodelli = "Maximus 80 V"
            Case ModelloMacchina.Maximus160V
                Descmodelli = "Maximus 160 V"
            Case ModelloMacchina.Maximus250V
                Descmodelli = "Maximus 250 V"
            Case ModelloMacchina.Maximus265V
                Descmodelli = "Maximus 265 V"
            Case ModelloMacchina.GeminusBC
                Descmodelli = "Geminus BC"
            Case ModelloMacchina.RV5080
                Descmodelli = "RV5080"
            Case ModelloMacchina.Optima50V
                Descmodelli = "Optima 50 V"
            Case ModelloMacchina.Nexus150
                Descmodelli = "Nexus 150"
            Case ModelloMacchina.XOmnia75
                Descmodelli = "X-Omnia 75"
            Case ModelloMacchina.Omnia75
                Descmodelli = "Omnia 75"
            Case ModelloMacchina.Maximus50
                Descmodelli = "Maximus 50"
            Case ModelloMacchina.Invicta150V
                Descmodelli = "Invicta 150 V"
            Case ModelloMacchina.Invicta120V
                Descmodelli = "Invicta 120 V"
            Case ModelloMacchina.Invicta80V
                Descmodelli = "Invicta 80 V"
            Case ModelloMacchina.Invicta150VAP
                Descmodelli = "Invicta 150 V AP"
            Case ModelloMacchina.Omnia80
                Descmodelli = "Omnia 80"
            Case ModelloMacchina.Integra160
                Descmodelli = "Integra 160"
            Case ModelloMacchina.Optima300V
                Descmodelli = "Optima 300 V"
            Case ModelloMacchina.Nexus120
                Descmodelli = "Nexus 120"
            Case ModelloMacchina.Integra200
                Descmodelli = "Integra 200"
            Case ModelloMacchina.Integra250
                Descmodelli = "Integra 250"
            Case ModelloMacchina.Integra300
                Descmodelli = "Integra 300"
            Case ModelloMacchina.Omnia100
                Descmodelli = "Omnia 100"
            Case ModelloMacchina.Omnia80duo
                Descmodelli = "Omnia 80 Duo"
            Case ModelloMacchina.Optima180V
                Descmodelli = "Optima 180 V"
            ' GeminiS returns "Geminus-iS 190 V". The capacity and the V suffix appear only in the
            ' text, not in the member name.
            Case ModelloMacchina.GeminiS
                Descmodelli = "Geminus-iS 190 V"
            Case ModelloMacchina.NexusEdge120
                Descmodelli = "Nexus Edge 120"
            Case ModelloMacchina.NexusEdge120V
                Descmodelli = "Nexus Edge 120 V"
            Case ModelloMacchina.NexusEdge150
                Descmodelli = "Nexus Edge 150"
            Case ModelloMacchina.NexusEdge150V
                Descmodelli = "Nexus Edge 150 V"
            Case ModelloMacchina.NexusEdgeH150
                Descmodelli = "Nexus Edge H 150"
            Case ModelloMacchina.OmniaEvo100
                Descmodelli = "Omnia Evo 100"
            Case ModelloMacchina.NexusEdgePlus150
                Descmodelli = "Nexus Edge Plus 150"
            Case ModelloMacchina.NexusEdgePlus150V
                Descmodelli = "Nexus Edge Plus 150 V"
            Case ModelloMacchina.GeminusGen2V
                Descmodelli = "Geminus Gen2 V"
            Case ModelloMacchina.OmniaArt100
                Descmodelli = "Omnia Art 100"
            ' From here on, names are a code prefix, a hyphen and a family name. Some prefixes
            ' repeat across families: "V1612" is used by Invicta16, Optima16, Integra16 and
            ' Invicta16AP, "V1225" by Optima12R and Integra12, and "V1630" by Optima16X and
            ' Integra24. So the prefix alone does not identify a model.
            Case ModelloMacchina.Invicta6
                Descmodelli = "V0806-Invicta"
            Case ModelloMacchina.Invicta8
                Descmodelli = "V0812-Invicta"
            Case ModelloMacchina.Invicta10
                Descmodelli = "V1015-Invicta"
            Case ModelloMacchina.Invicta16
                Descmodelli = "V1612-Invicta"
            Case ModelloMacchina.Optima12
                Descmodelli = "V1208-Optima"
            Case ModelloMacchina.Optima12R
                Descmodelli = "V1225-Optima"
            Case ModelloMacchina.Optima16
                Descmodelli = "V1612-Optima"
            Case ModelloMacchina.Optima16X
                Descmodelli = "V1630-Optima"
            Case ModelloMacchina.Integra12
                Descmodelli = "V1225-Integra"
            Case ModelloMacchina.Integra16
                Descmodelli = "V1612-Integra"
            Case ModelloMacchina.Integra16X
                Descmodelli = "V1620-Integra"
            Case ModelloMacchina.Integra24
                Descmodelli = "V1630-Integra"
            ' VB identifiers are case-insensitive, so omnia8 is the same member as Omnia8. It is
            ' still a different member from Omnia80 above, which returns "Omnia 80".
            Case ModelloMacchina.omnia8
                Descmodelli = "V0708-Omnia"
            Case ModelloMacchina.omnia10
                Descmodelli = "V0710-Omnia"
            Case ModelloMacchina.omnia10evo
                Descmodelli = "V0710-Omnia-EVO"
            ' The AP variants reuse the prefix of the matching base entry and add " AP" after the
            ' family name. For example, "V1015-Invicta AP" pairs with "V1015-Invicta".
            Case ModelloMacchina.Invicta10AP
                Descmodelli = "V1015-Invicta AP"
            Case ModelloMacchina.Invicta16AP
                Descmodelli = "V1612-Invicta AP"
            ' Callers cannot tell an unmapped code from a model really named "Unknown", so no
            ' entry should use that name.
            Case Else
                ' Falling back to a string instead of throwing means display code never fails. It
                ' also means a ModelloMacchina member added without a Case here shows up silently
                ' as "Unknown".
                Descmodelli = "Unknown"
        End Select
        ' The result is always one of the fixed literals in this Select, so the same code always
        ' gives the same text, and changing any displayed name means editing this table.
        Return Descmodelli
    End Function



    '------------------- fine classe

End Class
End Namespace
