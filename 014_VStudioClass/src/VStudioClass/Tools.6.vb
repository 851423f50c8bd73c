' Adds any missing settings to each Tools element of an XML tool file and writes the file back
' only if something was added. The file is loaded into an XDocument, and every element named
' Tools, at any depth, is checked for a long fixed series of child elements. A missing child gets
' a default value, and a missing child only ever adds data: no present child is removed or
' renamed. Most defaults are constants, but several are chosen from the element's ToolCode child,
' and one is read from RaggioMINValue, so the order of the checks matters. A shared Boolean
' records whether any element was added, and it decides the single Save at the end.
Imports System.Drawing
Imports System.Security.Cryptography

Imports System.Xml.Serialization


Namespace VStudioClass
Partial Public Class Tools


#Region "Funzioni"

    ''' <summary>
    ''' Upgrades the file named by NomeFile in place and returns nothing. The file must exist and
    ''' hold well-formed XML, because XDocument.Load throws otherwise; nothing here catches that, so
    ''' the exception reaches the caller and the file is not touched. Present values are kept, with
    ''' one exception: adding ToolColor also forces CanBeSetAsFixedTool to True. Running it twice is
    ''' harmless, because the second run finds every child and saves nothing.
    ''' </summary>
    Public Shared Sub AggiornaStruttura(ByVal NomeFile As String)
        ' Set by every branch that adds an element and never cleared, so after the loop it is True
        ' if at least one Tools element in the whole document gained at least one child.
        Dim Modificato As Boolean = False

        Dim xmlTools As XDocument
        ' The whole document is held in memory until the optional Save at the end, so each
        ' addition affects only this in-memory tree until then.
        xmlTools = XDocument.Load(NomeFile)
        Dim elemAttr As XElement
        ' Each per-field scan relies on this flag being False when it starts. Each if/else below
        ' restores it: the missing branch leaves it False, and the Else branch resets it after a
        ' match.
        Dim trovato As Boolean

        ' Descendants finds Tools elements at any depth and only with that exact local name and no
        ' namespace. Each one is upgraded on its own, and a document with none of them is left
        ' unsaved.
        For Each elemAttr In xmlTools.Descendants("Tools")
            trovato = False
            ' The scan does not stop at the first match, so a duplicated child only sets the flag
            ' again. Name.ToString gives the plain local name only for elements without a
            ' namespace, so a namespaced PenCode would not match and a second, unnamespaced
            ' PenCode would be added.
            For Each node As XElement In (elemAttr).Elements()

                If node.Name.ToString = "PenCode" Then
                    trovato = True
                End If
            Next

            If trovato = False Then
                Modificato = True
                ' SetElementValue creates the child, appended after the existing children, because
                ' the scan proved none exists. A numeric value is stored as its text, so -1
                ' becomes "-1".
                elemAttr.SetElementValue("PenCode", -1)

            Else
                ' Resetting here keeps the invariant for the next scan. For example, a Tools
                ' element that has PenCode but lacks RecutAtEnd sets the flag to True, resets it
                ' here, and then the RecutAtEnd scan leaves it False, so RecutAtEnd is added with
                ' 0.
                trovato = False
            End If


            For Each node As XElement In (elemAttr).Elements()
                If node.Name.ToString = "RecutAtEnd" Then
                    trovato = True
                End If
            Next

            If trovato = False Then
                Modificato = True
                ' Same pattern as PenCode: one scan over the children, then either add the default
                ' or reset the flag. Each of the later fields follows this shape, and only the
                ' name and the default value change.
                elemAttr.SetElementValue("RecutAtEnd", 0)
            Else
                trovato = False
            End If

            For Each node As XElement In (elemAttr).Elements()
                If node.Name.ToString = "CorrectionStartReverseCut" Then
                    trovato = True
                End If
            Next

            If trovato = False Then
                Modificato = True
                elemAttr.SetElementValue("CorrectionStartReverseCut", 0)
            Else
                trovato = False
            End If

            For Each node As XElement In (elemAttr).Elements()
                If node.Name.ToString = "CorrectionEndReverseCut" Then
                    trovato = True
                End If
            Next

            If trovato = False Then
                Modificato = True
                elemAttr.SetElementValue("CorrectionEndReverseCut", 0)
            Else
                trovato = False
            End If

            For Each node As XElement In (elemAttr).Elements()
                If node.Name.ToString = "OpenAngleCorrectionEnd" Then
                    trovato = True
                End If
            Next

            If trovato = False Then
                Modificato = True
                elemAttr.SetElementValue("OpenAngleCorrectionEnd", 0)
            Else
                trovato = False
            End If

            For Each node As XElement In (elemAttr).Elements()
                If node.Name.ToString = "VCutOffset" Then
                    trovato = True
                End If
            Next

            If trovato = False Then
                Modificato = True
                elemAttr.SetElementValue("VCutOffset", 0)
            Else
                trovato = False
            End If

            For Each node As XElement In (elemAttr).Elements()
                If node.Name.ToString = "CalibrationThickness" Then
                    trovato = True
                End If
            Next

            If trovato = False Then
                Modificato = True
                ' CalibrationThickness is the one numeric field in this group whose default is 1
                ' rather than 0.
                elemAttr.SetElementValue("CalibrationThickness", 1)
            Else
                trovato = False
            End If

            For Each node As XElement In (elemAttr).Elements()
                If node.Name.ToString = "OscillatingMode" Then
                    trovato = True
                End If
            Next

            If trovato = False Then
                Modificato = True
                ' A Boolean default is written as its XML text form, so readers of the file must
                ' parse these children as Booleans and not as numbers.
                elemAttr.SetElementValue("OscillatingMode", False)
            Else
                trovato = False
            End If

            For Each node As XElement In (elemAttr).Elements()
                If node.Name.ToString = "RoxyZCorrection2" Then
                    trovato = True
                End If
            Next

            If trovato = False Then
                Modificato = True
                elemAttr.SetElementValue("RoxyZCorrection2", 0)
            Else
                trovato = False
            End If

            For Each node As XElement In (elemAttr).Elements()
                If node.Name.ToString = "OpenAngleCorrectionEndRevC" Then
                    trovato = True
                End If
            Next

            If trovato = False Then
                Modificato = True
                elemAttr.SetElementValue("OpenAngleCorrectionEndRevC", 0)
            Else
                trovato = False
            End If

            For Each node As XElement In (elemAttr).Elements()
                If node.Name.ToString = "OpenAngleCorrectionRevC" Then
                    trovato = True
                End If
            Next

            If trovato = False Then
                Modificato = True
                elemAttr.SetElementValue("OpenAngleCorrectionRevC", 0)
            Else
                trovato = False
            End If

            For Each node As XElement In (elemAttr).Elements()
                If node.Name.ToString = "RaggioMINValue" Then
                    trovato = True
                End If
            Next

            If trovato = False Then
                Modificato = True
                ' This default must be added before the UsaMachineRaggioMinValue check further
                ' down, because that check reads RaggioMINValue and would throw if the element
                ' were still absent.
                elemAttr.SetElementValue("RaggioMINValue", 100)
            Else
                trovato = False
            End If

            For Each node As XElement In (elemAttr).Elements()
                If node.Name.ToString = "ZeroHeadDepth" Then
                    trovato = True
                End If
            Next

            If trovato = False Then
                Modificato = True
                elemAttr.SetElementValue("ZeroHeadDepth", 0)
            Else
                trovato = False
            End If

            For Each node As XElement In (elemAttr).Elements()
                If node.Name.ToString = "BitCode" Then
                    trovato = True
                End If
            Next

            If trovato = False Then
                Modificato = True
                ' BitCode is the only field here whose default is a fixed non-empty string instead
                ' of a number or a Boolean.
                elemAttr.SetElementValue("BitCode", "-----")
            Else
                trovato = False
            End If

            For Each node As XElement In (elemAttr).Elements()
                If node.Name.ToString = "Tempo_Attesa_Lama_Alta" Then
                    trovato = True
                End If
            Next

            If trovato = False Then
                Modificato = True
                ' The three Tempo_Attesa waits all get the same negative default, which lets them
                ' be told apart from a wait explicitly set to zero.
                elemAttr.SetElementValue("Tempo_Attesa_Lama_Alta", -1000)
            Else
                trovato = False
            End If

            For Each node As XElement In (elemAttr).Elements()
                If node.Name.ToString = "Tempo_Attesa_Lama_Bassa" Then
                    trovato = True
                End If
            Next

            If trovato = False Then
                Modificato = True
                elemAttr.SetElementValue("Tempo_Attesa_Lama_Bassa", -1000)
            Else
                trovato = False
            End If

            For Each node As XElement In (elemAttr).Elements()
                If node.Name.ToString = "Tempo_Attesa_Lama_Bassa_Corners" Then
                    trovato = True
                End If
            Next

            If trovato = False Then
                Modificato = True
                elemAttr.SetElementValue("Tempo_Attesa_Lama_Bassa_Corners", -1000)
            Else
                trovato = False
            End If

            For Each node As XElement In (elemAttr).Elements()
                If node.Name.ToString = "ExternalAdjustmentX" Then
                    trovato = True
                End If
            Next

            If trovato = False Then
                Modificato = True
                elemAttr.SetElementValue("ExternalAdjustmentX", 0)
            Else
                trovato = False
            End If

            For Each node As XElement In (elemAttr).Elements()
                If node.Name.ToString = "ExternalAdjustmentY" Then
                    trovato = True
                End If
            Next

            If trovato = False Then
                Modificato = True
                elemAttr.SetElementValue("ExternalAdjustmentY", 0)
            Else
                trovato = False
            End If

            For Each node As XElement In (elemAttr).Elements()
                If node.Name.ToString = "InvertCutFaceUp" Then
                    trovato = True
                End If
            Next

            If trovato = False Then
                Modificato = True
                ' InvertCutFaceUp, HeadOff and the other flags below all start as False when
                ' added.
                elemAttr.SetElementValue("InvertCutFaceUp", False)
            Else
                trovato = False
            End If

            For Each node As XElement In (elemAttr).Elements()
                If node.Name.ToString = "ToolCorrectionStartBevelSide" Then
                    trovato = True
                End If
            Next

            If trovato = False Then
                Modificato = True
                elemAttr.SetElementValue("ToolCorrectionStartBevelSide", 0)
            Else
                trovato = False
            End If

            For Each node As XElement In (elemAttr).Elements()
                If node.Name.ToString = "ToolCorrectionEndBevelSide" Then
                    trovato = True
                End If
            Next

            If trovato = False Then
                Modificato = True
                elemAttr.SetElementValue("ToolCorrectionEndBevelSide", 0)
            Else
                trovato = False
            End If

            For Each node As XElement In (elemAttr).Elements()
                If node.Name.ToString = "HeadOff" Then
                    trovato = True
                End If
            Next

            If trovato = False Then
                Modificato = True
                elemAttr.SetElementValue("HeadOff", False)
            Else
                trovato = False
            End If

            For Each node As XElement In (elemAttr).Elements()
                If node.Name.ToString = "DefaultSideCut" Then
                    trovato = True
                End If
            Next

            If trovato = False Then
                Modificato = True
                ' From here on, several defaults depend on ToolCode. Element("ToolCode") returns
                ' Nothing when that child is missing, so reaching this line for such a Tools
                ' element raises a NullReferenceException, and the file is not saved because Save
                ' comes only after the loop.
                If elemAttr.Element("ToolCode").Value = "T45BLUE" Then
                    ' Only T45BLUE gets "FD", and every other code, including an unknown one, gets
                    ' "FU".
                    elemAttr.SetElementValue("DefaultSideCut", "FD")
                Else
                    elemAttr.SetElementValue("DefaultSideCut", "FU")
                End If
            Else
                trovato = False
            End If

            For Each node As XElement In (elemAttr).Elements()
                If node.Name.ToString = "IgnoreHeadDepthMessage" Then
                    trovato = True
                End If
            Next

            If trovato = False Then
                Modificato = True
                elemAttr.SetElementValue("IgnoreHeadDepthMessage", False)
            Else
                trovato = False
            End If

            For Each node As XElement In (elemAttr).Elements()
                If node.Name.ToString = "EntrataLama" Then
                    trovato = True
                End If
            Next

            If trovato = False Then
                Modificato = True
                ' Or evaluates every operand, so ToolCode is read several times. The outcomes are,
                ' for example, T45BLUE gives "E", T45RED gives "I", and T90WHITE or any unlisted
                ' code gives "N".
                If elemAttr.Element("ToolCode").Value = "T45BLUE" Or elemAttr.Element("ToolCode").Value = "TVCYAN" Then
                    elemAttr.SetElementValue("EntrataLama", "E")
                ElseIf elemAttr.Element("ToolCode").Value = "T40GREEN" Or elemAttr.Element("ToolCode").Value = "T45RED" Or elemAttr.Element("ToolCode").Value = "T45ORANGE" Then
                    elemAttr.SetElementValue("EntrataLama", "I")
                Else
                    elemAttr.SetElementValue("EntrataLama", "N")
                End If
            Else
                trovato = False
            End If

            For Each node As XElement In (elemAttr).Elements()
                If node.Name.ToString = "BladeAngle" Then
                    trovato = True
                End If
            Next

            If trovato = False Then
                Modificato = True
                ' The match is on the exact ToolCode text. For example, T40GREEN gives 59, TVCYAN
                ' gives 52, TOSCBLACK gives 90, and a code not listed, such as TOSCXBLACK, falls
                ' to Case Else and gets 0.
                Select Case elemAttr.Element("ToolCode").Value
                    Case "T40GREEN"
                        elemAttr.SetElementValue("BladeAngle", 59)
                    Case "T45BLUE", "T45RED", "T90WHITE", "T90YELLOW", "T90GREY", "T45ORANGE", "T90TANGREY", "T90XGREY", "TVCYAN"
                        elemAttr.SetElementValue("BladeAngle", 52)
                    Case "TOSCBLACK"
                        elemAttr.SetElementValue("BladeAngle", 90)
                    Case Else
                        elemAttr.SetElementValue("BladeAngle", 0)
                End Select
            Else
                trovato = False
            End If


            For Each node As XElement In (elemAttr).Elements()
                If node.Name.ToString = "AlertProfondità" Then
                    trovato = True
                End If
            Next

            If trovato = False Then
                Modificato = True
                ' Only TOSCBLACK and TVCYAN start with this alert on, and every other code starts
                ' with it off.
                Select Case elemAttr.Element("ToolCode").Value
                    Case "TOSCBLACK", "TVCYAN"
                        elemAttr.SetElementValue("AlertProfondità", True)
                    Case Else
                        elemAttr.SetElementValue("AlertProfondità", False)
                End Select
            Else
                trovato = False
            End If

            For Each node As XElement In (elemAttr).Elements()
                If node.Name.ToString = "FixedSpeedZ" Then
                    trovato = True
                End If
            Next

            If trovato = False Then
                Modificato = True
                ' The test is inverted: every code except TVCYAN gets 0, and TVCYAN alone gets
                ' 40000.
                If elemAttr.Element("ToolCode").Value <> "TVCYAN" Then
                    elemAttr.SetElementValue("FixedSpeedZ", 0)
                Else
                    elemAttr.SetElementValue("FixedSpeedZ", 40000)
                End If
            Else
                trovato = False
            End If

            For Each node As XElement In (elemAttr).Elements()
                If node.Name.ToString = "UsaMachineRaggioMinValue" Then
                    trovato = True
                End If
            Next

            If trovato = False Then
                Modificato = True
                ' Val reads the leading number of the text and gives 0 for an empty or non-numeric
                ' string. If RaggioMINValue was just added this pass, it holds "100", so the flag
                ' becomes True. An existing "0" gives False, and an existing "2.5" gives True.
                If Val(elemAttr.Element("RaggioMINValue").Value) = 0 Then
                    elemAttr.SetElementValue("UsaMachineRaggioMinValue", False)
                Else
                    elemAttr.SetElementValue("UsaMachineRaggioMinValue", True)
                End If
            Else
                trovato = False
            End If

            For Each node As XElement In (elemAttr).Elements()
                If node.Name.ToString = "Tastatore" Then
                    trovato = True
                End If
            Next

            If trovato = False Then
                Modificato = True
                ' Tastatore and GestioneQuoteLavoroAria are plain flags with no ToolCode
                ' dependency, both added as False.
                elemAttr.SetElementValue("Tastatore", False)
            Else
                trovato = False
            End If

            For Each node As XElement In (elemAttr).Elements()
                If node.Name.ToString = "GestioneQuoteLavoroAria" Then
                    trovato = True
                End If
            Next

            If trovato = False Then
                Modificato = True
                elemAttr.SetElementValue("GestioneQuoteLavoroAria", False)
            Else
                trovato = False
            End If

            For Each node As XElement In (elemAttr).Elements()
                If node.Name.ToString = "ComandoAccensione" Then
                    trovato = True
                End If
            Next

            If trovato = False Then
                Modificato = True
                ' The two oscillating codes get command names, and every other code gets an empty
                ' string. An empty string still creates the child with empty content, because
                ' SetElementValue removes a child only when the value is Nothing.
                If elemAttr.Element("ToolCode").Value = "TOSCBLACK" Or elemAttr.Element("ToolCode").Value = "TOSCXBLACK" Then
                    elemAttr.SetElementValue("ComandoAccensione", "VVC_OSC_ON")
                Else
                    elemAttr.SetElementValue("ComandoAccensione", "")
                End If


            Else
                trovato = False
            End If

            For Each node As XElement In (elemAttr).Elements()
                If node.Name.ToString = "ComandoSpegnimento" Then
                    trovato = True
                End If
            Next

            If trovato = False Then
                Modificato = True
                ' Uses the same two-code test as ComandoAccensione, so a tool gets either both
                ' oscillation commands or two empty ones.
                If elemAttr.Element("ToolCode").Value = "TOSCBLACK" Or elemAttr.Element("ToolCode").Value = "TOSCXBLACK" Then
                    elemAttr.SetElementValue("ComandoSpegnimento", "VVC_OSC_OFF")
                Else
                    elemAttr.SetElementValue("ComandoSpegnimento", "")
                End If
            Else
                trovato = False
            End If

            For Each node As XElement In (elemAttr).Elements()
                If node.Name.ToString = "VacuumNeeded" Then
                    trovato = True
                End If
            Next

            If trovato = False Then
                Modificato = True
                elemAttr.SetElementValue("VacuumNeeded", False)
            Else
                trovato = False
            End If

            For Each node As XElement In (elemAttr).Elements()
                If node.Name.ToString = "AspiratorNeeded" Then
                    trovato = True
                End If
            Next

            If trovato = False Then
                Modificato = True
                elemAttr.SetElementValue("AspiratorNeeded", False)
            Else
                trovato = False
            End If

            For Each node As XElement In (elemAttr).Elements()
                If node.Name.ToString = "CanBeSetAsFixedTool" Then
                    trovato = True
                End If
            Next

            If trovato = False Then
                Modificato = True
                ' When added, CanBeSetAsFixedTool defaults to True, unlike the other flags near
                ' it.
                elemAttr.SetElementValue("CanBeSetAsFixedTool", True)
            Else
                trovato = False
            End If

            For Each node As XElement In (elemAttr).Elements()
                If node.Name.ToString = "ToolColor" Then
                    trovato = True
                End If
            Next

            If trovato = False Then
                Modificato = True
                ' The colour is chosen from the exact ToolCode and stored as text in the #AARRGGBB
                ' form. Codes that share a colour share a Case, and an unlisted code gets the same
                ' value as the two oscillating codes.
                Select Case elemAttr.Element("ToolCode").Value
                    Case "T90WHITE"
                        elemAttr.SetElementValue("ToolColor", "#FFFFFFFF")
                    Case "T40GREEN"
                        elemAttr.SetElementValue("ToolColor", "#FF00FF00")
                    Case "T45RED"
                        elemAttr.SetElementValue("ToolColor", "#FFff0000")
                    Case "T45BLUE"
                        elemAttr.SetElementValue("ToolColor", "#ff0000FF")
                    Case "TEMBVIOLET"
                        elemAttr.SetElementValue("ToolColor", "#FFee82ee")
                    Case "T90YELLOW"
                        elemAttr.SetElementValue("ToolColor", "#FFffff00")
                    Case "TPENGOLD", "TMARKGOLD", "TPLOTGOLD"
                        elemAttr.SetElementValue("ToolColor", "#FFffd700")
                    Case "T90GREY", "T90TANGREY", "T90XGREY"
                        elemAttr.SetElementValue("ToolColor", "#FF808080")
                    Case "TFOLDBROWN"
                        elemAttr.SetElementValue("ToolColor", "#FFd2691e")
                    Case "T45ORANGE"
                        elemAttr.SetElementValue("ToolColor", "#FFffa500")
                    Case "TOSCBLACK", "TOSCXBLACK"
                        elemAttr.SetElementValue("ToolColor", "#FF000000")
                    Case "TVCYAN"
                        elemAttr.SetElementValue("ToolColor", "#FF00ffff")
                    Case "ROUTERBRONZE"
                        elemAttr.SetElementValue("ToolColor", "#FFdaa520")
                    Case Else
                        elemAttr.SetElementValue("ToolColor", "#FF000000")
                End Select
                ' This runs only when ToolColor was missing, and it overwrites CanBeSetAsFixedTool
                ' even if that child already existed with False. Because CanBeSetAsFixedTool is
                ' checked earlier in the same pass, it always exists by this point.
                elemAttr.SetElementValue("CanBeSetAsFixedTool", True)
            Else
                trovato = False
            End If

            For Each node As XElement In (elemAttr).Elements()
                If node.Name.ToString = "Bilama" Then
                    trovato = True
                End If
            Next

            If trovato = False Then
                Modificato = True
                ' Bilama and the two blade-2 offsets after it are added together as a switched-off
                ' second blade with zero offsets.
                elemAttr.SetElementValue("Bilama", False)
            Else
                trovato = False
            End If

            For Each node As XElement In (elemAttr).Elements()
                If node.Name.ToString = "OffsetX_Blade2" Then
                    trovato = True
                End If
            Next

            If trovato = False Then
                Modificato = True
                elemAttr.SetElementValue("OffsetX_Blade2", 0)
            Else
                trovato = False
            End If

            For Each node As XElement In (elemAttr).Elements()
                If node.Name.ToString = "OffsetY_Blade2" Then
                    trovato = True
                End If
            Next

            If trovato = False Then
                Modificato = True
                elemAttr.SetElementValue("OffsetY_Blade2", 0)
            Else
                trovato = False
            End If

            For Each node As XElement In (elemAttr).Elements()
                If node.Name.ToString = "SAFE_BreakthroughSpeed" Then
                    trovato = True
                End If
            Next

            If trovato = False Then
                Modificato = True
                ' All SAFE_ speed fields start at 0 when added, and none depends on ToolCode.
                elemAttr.SetElementValue("SAFE_BreakthroughSpeed", 0)
            Else
                trovato = False
            End If

            For Each node As XElement In (elemAttr).Elements()
                If node.Name.ToString = "SAFE_StraightLineSpeed" Then
                    trovato = True
                End If
            Next

            If trovato = False Then
                Modificato = True
                elemAttr.SetElementValue("SAFE_StraightLineSpeed", 0)
            Else
                trovato = False
            End If

            For Each node As XElement In (elemAttr).Elements()
                If node.Name.ToString = "SAFE_RadialSpeed" Then
                    trovato = True
                End If
            Next

            If trovato = False Then
                Modificato = True
                elemAttr.SetElementValue("SAFE_RadialSpeed", 0)
            Else
                trovato = False
            End If

            For Each node As XElement In (elemAttr).Elements()
                If node.Name.ToString = "SAFE_DiagonalSpeed" Then
                    trovato = True
                End If
            Next

            If trovato = False Then
                Modificato = True
                elemAttr.SetElementValue("SAFE_DiagonalSpeed", 0)
            Else
                trovato = False
            End If

            For Each node As XElement In (elemAttr).Elements()
                If node.Name.ToString = "SAFE_RotationSpeed" Then
                    trovato = True
                End If
            Next

            If trovato = False Then
                Modificato = True
                elemAttr.SetElementValue("SAFE_RotationSpeed", 0)
            Else
                trovato = False
            End If

            For Each node As XElement In (elemAttr).Elements()
                If node.Name.ToString = "SAFE_RotationSpeed" Then
                    trovato = True
                End If
            Next

            If trovato = False Then
                Modificato = True
                elemAttr.SetElementValue("SAFE_RotationSpeed", 0)
            Else
                trovato = False
            End If

            For Each node As XElement In (elemAttr).Elements()
                If node.Name.ToString = "TouchingProbeOffset_X" Then
                    trovato = True
                End If
            Next

            If trovato = False Then
                Modificato = True
                ' The three probe offsets are separate children, each added on its own, so a file
                ' may already have X and still gain Y and Z.
                elemAttr.SetElementValue("TouchingProbeOffset_X", 0)
            Else
                trovato = False
            End If

            For Each node As XElement In (elemAttr).Elements()
                If node.Name.ToString = "TouchingProbeOffset_Y" Then
                    trovato = True
                End If
            Next

            If trovato = False Then
                Modificato = True
                elemAttr.SetElementValue("TouchingProbeOffset_Y", 0)
            Else
                trovato = False
            End If

            For Each node As XElement In (elemAttr).Elements()
                If node.Name.ToString = "TouchingProbeOffset_Z" Then
                    trovato = True
                End If
            Next

            If trovato = False Then
                Modificato = True
                elemAttr.SetElementValue("TouchingProbeOffset_Z", 0)
            Else
                trovato = False
            End If

            For Each node As XElement In (elemAttr).Elements()
                If node.Name.ToString = "CoilMode" Then
                    trovato = True
                End If
            Next

            If trovato = False Then
                Modificato = True
                ' CoilMode is the last field checked. A Tools element that lacks several fields
                ' ends up with them appended in the order of these checks.
                elemAttr.SetElementValue("CoilMode", False)
            Else
                trovato = False
            End If
        Next

        ' Saving only when Modificato is True leaves an already complete file untouched, with its
        ' timestamp and formatting unchanged.
        If Modificato Then
            ' Save overwrites NomeFile with the whole in-memory document. Whitespace that was not
            ' kept by Load is rewritten with the default indentation, so the layout of the file
            ' may change even where values did not.
            xmlTools.Save(NomeFile)
        End If
    End Sub

#End Region

End Class
End Namespace
