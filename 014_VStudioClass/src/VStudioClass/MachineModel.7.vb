Imports System.Xml.Linq
Namespace VStudioClass
Partial Public Class MachineModel


    Public Sub SaveFixedTool()
        Dim xmlDoc As XDocument = XDocument.Load(pathsettings & "\settings\machinemodels.xml")
        ' Every element named MachineModels, at any depth, counts as one model entry, and each one
        ' must have a Model child or reading its Value throws before any match is found.
        For Each machine In xmlDoc.Descendants("MachineModels")
            If (machine.Element("Model").Value = Model) Then

                ' The matched entry must already have a FixedTool child; this never creates one.
                machine.Element("FixedTool").SetValue(FixedTool)  'cambia valore del nodo
                ' The whole document is rewritten, and only for the first entry whose Model
                ' matches. Later duplicates keep their old FixedTool, and if nothing matches the
                ' file is left untouched.
                xmlDoc.Save(pathsettings & "\settings\machinemodels.xml")
                Return

            End If
        Next

    End Sub


    ''' <summary>
    ''' Shared lookup from a numeric model code to its display name, using no instance state. Any
    ''' code not listed, such as 17, 77, 92 or 0, returns "Unknown" rather than Nothing.
    ''' </summary>
    Public Shared Function CodStringaModello(ByVal CodNumerico As Integer) As String

        Dim Descmodelli As String

        ' The cases are not in numeric order, so check the whole list before adding a code. Select
        ' Case uses the first Case that matches, so a repeated code would silently be ignored.
        Select Case CodNumerico
            Case 21
                Descmodelli = "Mat Pro cmc –iX 80"
            Case 20
                Descmodelli = "Mat Pro cmc –iX 100"
            Case 15
                Descmodelli = "Mat Pro cmc –iX 120"
            Case 16
                Descmodelli = "Mat Pro cmc –iX 150"
            Case 13
                Descmodelli = "Supreme-iS 120"
            Case 14
                Descmodelli = "Supreme-iS 150"
            Case 11
                Descmodelli = "Plus-iS 120"
            Case 12
                Descmodelli = "Plus-iS 150"
            Case 18
                Descmodelli = "Gto-i"
            Case 26
                Descmodelli = "Libra-i"
            Case 23
                Descmodelli = "Geminus-i"
            Case 24
                Descmodelli = "Mat Pro cmc-ixV"
            Case 28
                Descmodelli = "Supreme Evo 120"
            Case 29
                Descmodelli = "Supreme Evo 150"
            Case 27
                Descmodelli = "Supreme C/bottoni"
            Case 30
                Descmodelli = "Mat Pro Ultra 120"
            Case 31
                Descmodelli = "Mat Pro Ultra 150"
            Case 32
                Descmodelli = "Mat Pro Ultra 150 V"
            Case 33
                Descmodelli = "Mat Pro Ultra 120 V"
            Case 34
                Descmodelli = "Mat Pro Ultra 80"
            Case 35
                Descmodelli = "Mat Pro Ultra 80 V"
            Case 36
                Descmodelli = "Mat Pro 80 S"
            Case 37
                Descmodelli = "Optima 160 V"
            Case 38
                Descmodelli = "Mat Pro Ultra bc 150"
            Case 39
                Descmodelli = "Optima 80 V"
            Case 40
                Descmodelli = "Mat Pro Ultra 80 V AP"
            Case 41
                Descmodelli = "Mat Pro Ultra 120 V AP"
            Case 42
                Descmodelli = "Mat Pro Ultra 150 V AP"
            Case 43
                Descmodelli = "Geminus-i 250"
            Case 44
                Descmodelli = "Gladius 265"
            Case 45
                Descmodelli = "Gladius 300 V"
            Case 46
                Descmodelli = "Mat Pro Ultra bc 120"
            Case 47
                Descmodelli = "Maximus 80"
            Case 48
                Descmodelli = "Maximus 160"
            Case 49
                Descmodelli = "Gladius 80 V"
            Case 50
                Descmodelli = "Optima 250 V"
            Case 51
                Descmodelli = "Maximus 250"
            Case 52
                Descmodelli = "Maximus 80 V"
            Case 53
                Descmodelli = "Maximus 160 V"
            Case 54
                Descmodelli = "Maximus 250 V"
            Case 55
                Descmodelli = "Maximus 265 V"
            Case 56
                Descmodelli = "Geminus BC"
            Case 57
                Descmodelli = "RV5080"
            Case 58
                Descmodelli = "Optima 50 V"
            Case 59
                Descmodelli = "Nexus 150"
            Case 60
                Descmodelli = "X-Omnia 75"
            Case 61
                Descmodelli = "Omnia 75"
            Case 62
                Descmodelli = "Maximus 50"
            Case 63
                Descmodelli = "Invicta 150 V"
            Case 64
                Descmodelli = "Invicta 120 V"
            Case 65
                Descmodelli = "Invicta 80 V"
            Case 66
                Descmodelli = "Invicta 150 V AP"
            Case 67
                Descmodelli = "Omnia 80"
            Case 68
                Descmodelli = "Integra 160"
            Case 69
                Descmodelli = "Optima 300 V"
            Case 70
                Descmodelli = "Nexus 120"
            Case 71
                Descmodelli = "Integra 200"
            Case 72
                Descmodelli = "Integra 250"
            Case 73
                Descmodelli = "Integra 300"
            Case 74
                Descmodelli = "Omnia 100"
            Case 75
                Descmodelli = "Omnia 80 Duo"
            Case 76
                Descmodelli = "Optima 180 V"
            Case 78
                Descmodelli = "Geminus-iS 190 V"
            Case 79
                Descmodelli = "Nexus Edge 120"
            Case 80
                Descmodelli = "Nexus Edge 120 V"
            Case 81
                Descmodelli = "Nexus Edge 150"
            Case 82
                Descmodelli = "Nexus Edge 150 V"
            Case 83
                Descmodelli = "Nexus Edge H 150"
            Case 84
                Descmodelli = "Omnia Evo 100"
            Case 85
                Descmodelli = "Nexus Edge Plus 150"
            Case 86
                Descmodelli = "Nexus Edge Plus 150 V"
            Case 90
                Descmodelli = "Geminus Gen2 V"
            Case 91
                Descmodelli = "Omnia Art 100"
            Case 101
                Descmodelli = "V0806-Invicta"
            Case 102
                Descmodelli = "V0812-Invicta"
            Case 103
                Descmodelli = "V1015-Invicta"
            Case 104
                Descmodelli = "V1612-Invicta"
            Case 105
                Descmodelli = "V1208-Optima"
            Case 106
                Descmodelli = "V1225-Optima"
            Case 107
                Descmodelli = "V1612-Optima"
            Case 108
                Descmodelli = "V1630-Optima"
            Case 109
                Descmodelli = "V1225-Integra"
            Case 110
                Descmodelli = "V1612-Integra"
            Case 111
                Descmodelli = "V1620-Integra"
            Case 112
                Descmodelli = "V1630-Integra"
            Case 113
                Descmodelli = "V0708-Omnia"
            Case 114
                Descmodelli = "V0710-Omnia"
            Case 115
                Descmodelli = "V0710-Omnia-EVO"
            Case 116
                Descmodelli = "V1015-Invicta AP"
            Case 117
                Descmodelli = "V1612-Invicta AP"
            ' Callers cannot tell an unmapped code from a model really named "Unknown", so no
            ' entry should use that name.
            Case Else
                Descmodelli = "Unknown"
        End Select
        Return Descmodelli
    End Function



    '------------------- fine classe

End Class
End Namespace
