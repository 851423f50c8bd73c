' Turns delimited text into WPF Size and Point values, into lists of points, integers, strings and
' VVCMask entries, and turns the Model text into a numeric ModelloMacchina code. Items in a list
' are separated by ";", the two coordinates of a pair by "," and each VVC from its ISO command by
' "=". getSize and getPoint catch any parsing error, while the list parsers let a malformed item
' throw to the caller. CodNumericoModello reads the instance's Model, so it needs that text to be
' set first.
Imports System.Windows

Namespace VStudioClass
Partial Public Class MachineModel

    ''' <summary>
    ''' Reads "width,height", so "120,80" gives a Size of 120 by 80. Val takes each part's leading
    ''' number and yields 0 for text that does not start with one.
    ''' </summary>
    Private Shared Function getSize(ByVal strSize As String) As Size

        ' A missing comma, Nothing input or a negative dimension (which Size rejects) throws
        ' inside the Try. Execution then leaves the Catch and the function returns the default
        ' Size.
        Try
            Return New Size(Val(strSize.Split(",")(0)), Val(strSize.Split(",")(1)))
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Reads "x,y" the same way as getSize, so "10,-5" gives the point (10, -5). Negative
    ''' coordinates are allowed here.
    ''' </summary>
    Private Shared Function getPoint(ByVal strPoint As String) As Point

        ' When splitting or indexing fails, the Catch leaves the function with no Return, so it
        ' yields the default Point (0, 0).
        Try
            Return New Point(Val(strPoint.Split(",")(0)), Val(strPoint.Split(",")(1)))
        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Reads a ";"-separated list of "x,y" pairs, so "1,2;3,4" gives the points (1,2) and (3,4).
    ''' </summary>
    Private Shared Function getListOfPoint(ByVal strList As String) As List(Of Point)

        Dim aDef As New List(Of Point)
        ' In VB, Nothing compares equal to "", so both empty and Nothing input return an empty
        ' list instead of failing below.
        If strList = "" Then
            Return aDef
        End If
        For Each item In strList.Split(";")
            ' There is no Try here, so every item must hold a comma. A trailing ";" produces an
            ' empty item, and indexing (1) on that item throws.
            Dim point As New Point(Val(item.Split(",")(0)), Val(item.Split(",")(1)))
            aDef.Add(point)
        Next

        Return aDef
    End Function

    ''' <summary>
    ''' Converts each ";"-separated item with VB conversion rules, so "3;5" gives [3, 5].
    ''' </summary>
    Private Shared Function getListOfInteger(ByVal strList As String) As List(Of Integer)

        Dim aDef As New List(Of Integer)

        For Each item In strList.Split(";")
            ' An empty item, including the single item that empty input produces, cannot be cast
            ' and throws. A fractional item such as "2.5" is rounded, not rejected.
            aDef.Add(CType(item, Integer))
        Next

        Return aDef
    End Function

    ''' <summary>
    ''' Keeps every piece, empty ones included, so "a;;b" gives three entries. Empty input gives a
    ''' list with one empty string, not an empty list.
    ''' </summary>
    Private Shared Function getListOfString(ByVal strList As String) As List(Of String)

        Dim aDef As New List(Of String)

        For Each item In strList.Split(";")
            aDef.Add(item)
        Next

        Return aDef
    End Function

    ''' <summary>
    ''' Builds one VVCMask per "VVC=ISO" item, so "A=B;C=D" gives two masks.
    ''' </summary>
    Private Shared Function getListOfVVC(ByVal strList As String) As List(Of VVCMask)

        Dim aDef As New List(Of VVCMask)

        For Each item In strList.Split(";")
            ' Skipping empty items lets a trailing or doubled ";" pass without error, unlike the
            ' other list parsers.
            If item <> "" Then
                Dim vvcxISO() As String = item.Split("=")
                Dim vvc As New VVCMask
                vvc.VVC = vvcxISO(0)
                ' An item with no "=" has only one part, so index 1 throws. Text after a second
                ' "=" is ignored.
                vvc.ISOCommand = vvcxISO(1)
                aDef.Add(vvc)
            End If
        Next

        Return aDef
    End Function

    ''' <summary>
    ''' Maps the Model text to its ModelloMacchina code, returned as Integer. Matching needs the
    ''' exact characters, including spaces and the dash style. For example, "Mat Pro cmc –iX 80"
    ''' uses a different dash from "Mat Pro cmc-ixV". Any text not listed falls out of the Select
    ''' with no Return, so the result is 0.
    ''' </summary>
    Function CodNumericoModello() As Integer
        Select Case Model
            Case "Mat Pro cmc –iX 80"
                Return ModelloMacchina.MatProCmcIx80
            Case "Mat Pro cmc –iX 100"
                Return ModelloMacchina.MatProCmcIx100
            Case "Mat Pro cmc –iX 120"
                Return ModelloMacchina.MatProCmcIx120
            Case "Mat Pro cmc –iX 150"
                Return ModelloMacchina.MatProCmcIx150
            Case "Supreme-iS 120"
                Return ModelloMacchina.SupremeiS120
            Case "Supreme-iS 150"
                Return ModelloMacchina.SupremeiS150
            Case "Plus-iS 120"
                Return ModelloMacchina.PlusiS120
            Case "Plus-iS 150"
                Return ModelloMacchina.PlusiS150
            Case "Gto-i"
                Return ModelloMacchina.Gtoi
            ' The result comes from the string, not from a similar member name. Here the text says
            ' "Dual station" and the member says DoubleStation.
            Case "Plus-iS 160 Dual station"
                Return ModelloMacchina.PlusiS160DoubleStation
            Case "Libra-i"
                Return ModelloMacchina.Libra
            Case "Geminus-i"
                Return ModelloMacchina.Geminus
            Case "Mat Pro cmc-ixV"
                Return ModelloMacchina.MatProIxV
            Case "Supreme Evo 120"
                Return ModelloMacchina.SupremeEvo120
            Case "Supreme Evo 150"
                Return ModelloMacchina.SupremeEvo150
            Case "Supreme C/bottoni"
                Return ModelloMacchina.SupremeCbottoni
            Case "Mat Pro Ultra 120"
                Return ModelloMacchina.MatProUltra120
            Case "Mat Pro Ultra 150"
                Return ModelloMacchina.MatProUltra150
            Case "Mat Pro Ultra 150 V"
                Return ModelloMacchina.MatProUltra150V
            Case "Mat Pro Ultra 120 V"
                Return ModelloMacchina.MatProUltra120V
            Case "Mat Pro Ultra 80"
                Return ModelloMacchina.MatProUltra80
            Case "Mat Pro Ultra 80 V"
                Return ModelloMacchina.MatProUltra80V
            Case "Mat Pro 80 S"
                Return ModelloMacchina.MatPro80S
            Case "Optima 160 V"
                Return ModelloMacchina.Optima160V
            ' The text "bc" maps to a member that also carries a V, so check the pairing when
            ' adding similar models.
            Case "Mat Pro Ultra bc 150"
                Return ModelloMacchina.MatProUltra150VBC
            Case "Optima 80 V"
                Return ModelloMacchina.Optima80V
            Case "Mat Pro Ultra 80 V AP"
                Return ModelloMacchina.MatProUltra80VAP
            Case "Mat Pro Ultra 120 V AP"
                Return ModelloMacchina.MatProUltra120VAP
            Case "Mat Pro Ultra 150 V AP"
                Return ModelloMacchina.MatProUltra150VAP
            Case "Geminus-i 250"
                Return ModelloMacchina.GeminusI250
            Case "Gladius 265"
                Return ModelloMacchina.Gladius265
            Case "Gladius 300 V"
                Return ModelloMacchina.Gladius300V
            Case "Mat Pro Ultra bc 120"
                Return ModelloMacchina.MatProUltra120vbc
            Case "Maximus 80"
                Return ModelloMacchina.Maximus80
            Case "Maximus 160"
                Return ModelloMacchina.Maximus160
            Case "Gladius 80 V"
                Return ModelloMacchina.Gladius80V
            Case "Optima 250 V"
                Return ModelloMacchina.Optima250V
            Case "Maximus 250"
                Return ModelloMacchina.Maximus250
            Case "Maximus 80 V"
                Return ModelloMacchina.Maximus80V
            Case "Maximus 160 V"
                Return ModelloMacchina.Maximus160V
            Case "Maximus 250 V"
                Return ModelloMacchina.Maximus250V
            Case "Maximus 265 V"
                Return ModelloMacchina.Maximus265V
            Case "Geminus BC"
                Return ModelloMacchina.GeminusBC
            Case "RV5080"
                Return ModelloMacchina.RV5080
            Case "Optima 50 V"
                Return ModelloMacchina.Optima50V
            Case "Nexus 150"
                Return ModelloMacchina.Nexus150
            Case "X-Omnia 75"
                Return ModelloMacchina.XOmnia75
            Case "Omnia 75"
                Return ModelloMacchina.Omnia75
            Case "Maximus 50"
                Return ModelloMacchina.Maximus50
            Case "Invicta 150 V"
                Return ModelloMacchina.Invicta150V
            Case "Invicta 120 V"
                Return ModelloMacchina.Invicta120V
            Case "Invicta 80 V"
                Return ModelloMacchina.Invicta80V
            Case "Invicta 150 V AP"
                Return ModelloMacchina.Invicta150VAP
            Case "Omnia 80"
                Return ModelloMacchina.Omnia80
            Case "Integra 160"
                Return ModelloMacchina.Integra160
            Case "Optima 300 V"
                Return ModelloMacchina.Optima300V
            Case "Nexus 120"
                Return ModelloMacchina.Nexus120
            Case "Integra 200"
                Return ModelloMacchina.Integra200
            Case "Integra 250"
                Return ModelloMacchina.Integra250
            Case "Integra 300"
                Return ModelloMacchina.Integra300
            Case "Omnia 100"
                Return ModelloMacchina.Omnia100
            Case "Omnia 80 Duo"
                Return ModelloMacchina.Omnia80duo
            Case "Optima 180 V"
                Return ModelloMacchina.Optima180V
            Case "Geminus-iS 190 V"
                Return ModelloMacchina.GeminiS
            Case "Nexus Edge 120"
                Return ModelloMacchina.NexusEdge120
            Case "Nexus Edge 120 V"
                Return ModelloMacchina.NexusEdge120V
            Case "Nexus Edge 150"
                Return ModelloMacchina.NexusEdge150
            Case "Nexus Edge 150 V"
                Return ModelloMacchina.NexusEdge150V
            Case "Nexus Edge H 150"
                Return ModelloMacchina.NexusEdgeH150
            Case "Omnia Evo 100"
                Return ModelloMacchina.OmniaEvo100
            Case "Nexus Edge Plus 150"
                Return ModelloMacchina.NexusEdgePlus150
            Case "Nexus Edge Plus 150 V"
                Return ModelloMacchina.NexusEdgePlus150V
            Case "Geminus Gen2 V"
                Return ModelloMacchina.GeminusGen2V
            Case "Omnia Art 100"
                Return ModelloMacchina.OmniaArt100
            ' The codes from here on start with a "V" code and a hyphen before the family name.
            ' Each one is still matched as a whole, exact string.
            Case "V0806-Invicta"
                Return ModelloMacchina.Invicta6
            Case "V0812-Invicta"
                Return ModelloMacchina.Invicta8
            Case "V1015-Invicta"
                Return ModelloMacchina.Invicta10
            Case "V1612-Invicta"
                Return ModelloMacchina.Invicta16
            Case "V1208-Optima"
                Return ModelloMacchina.Optima12
            Case "V1225-Optima"
                Return ModelloMacchina.Optima12R
            Case "V1612-Optima"
                Return ModelloMacchina.Optima16
            Case "V1630-Optima"
                Return ModelloMacchina.Optima16X
            Case "V1225-Integra"
                Return ModelloMacchina.Integra12
            Case "V1612-Integra"
                Return ModelloMacchina.Integra16
            Case "V1620-Integra"
                Return ModelloMacchina.Integra16X
            Case "V1630-Integra"
                Return ModelloMacchina.Integra24
            Case "V0708-Omnia"
                Return ModelloMacchina.omnia8
            Case "V0710-Omnia"
                Return ModelloMacchina.omnia10
            ' "V0710-Omnia-EVO" is a separate case from "V0710-Omnia", because matching compares
            ' the whole string rather than a prefix.
            Case "V0710-Omnia-EVO"
                Return ModelloMacchina.omnia10evo
            Case "V1015-Invicta AP"
                Return ModelloMacchina.Invicta10AP
            ' This is the last mapped text. Any Model not matched above returns 0.
            Case "V1612-Invicta AP"
                Return ModelloMacchina.Invicta16AP
        End Select
    End Function

End Class

End Namespace
