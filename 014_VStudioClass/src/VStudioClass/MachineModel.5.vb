' Holds one machine model's calibration, timing and option values and writes them into the
' matching entry of machinemodels.xml under pathsettings. WriteToXml makes two passes over that
' file: it clears the first entry whose Selected is true and saves, then reloads, finds the entry
' whose Model text equals Model, marks it selected, overwrites its value elements and saves again.
Imports System.Xml
Imports System.Windows
Imports System.Xml.Linq

Namespace VStudioClass
Partial Public Class MachineModel

    ''' <summary>
    ''' Compared with the text of each entry's Model element in WriteToXml, and only the first entry
    ''' that matches is updated.
    ''' </summary>
    Property Model As String
    Property Selected As Boolean

    Property Velocità_G0 As Long

    Property StepRatioX As Double
    Property StepRatioY As Double
    Property StepRatioC As Double
    Property StepRatioU As Double
    Property StepRatioV As Double

    ''' <summary>
    ''' Written as two Str values joined by a comma: a point of (10.5, -3) becomes " 10.5,-3",
    ''' because Str puts a leading space before a non-negative number and always uses a period as
    ''' the decimal separator.
    ''' </summary>
    Property ZeroPezzo As Point
    Property X_ZeroPezzoDX As Double
    Property Z_ZeroPezzo As Double

    Property DistanzaBattutaCW As Double
    Property DistanzaBattutaCCW As Double
    Property ZeroLama As Double
    Property ProfonditàIncisione As Double
    Property OffsetTesta2 As Point
    Property OffsetCamera As Point
    Property GradiRotazioneCamera As Integer

    Property Tempo_Attesa_Lama_Bassa As Double
    Property Tempo_Attesa_Lama_Bassa_Corners As Double
    Property Tempo_Attesa_Lama_Alta As Double
    Property Tempo_Attesa_Testa_Bassa As Double
    Property Tempo_Attesa_Testa_Alta As Double

    Property Tempo_Attesa_Lama_Bassa_Thin As Double
    Property Tempo_Attesa_Lama_Bassa_Corners_Thin As Double
    Property Tempo_Attesa_Lama_Alta_Thin As Double
    Property Tempo_Attesa_Testa_Bassa_Thin As Double
    Property Tempo_Attesa_Testa_Alta_Thin As Double

    Property Z_ZeroPezzo_Testa2 As Double

    Property Caricatore As Boolean
    Property PomelloneMotorizzato As Boolean

    Property Tastatore As Boolean
    Property XTastatore As Double
    Property YTastatore As Double
    Property OffsetTastatore As Double


    Public Sub WriteToXml()

        ' Each entry must contain every child element named below, because Element returns Nothing
        ' for a missing one and the late-bound SetValue call on it then throws.
        Dim xmlfile As XDocument = XDocument.Load(pathsettings & "\settings\machinemodels.xml")

        For Each xmlNode As Object In xmlfile.Descendants("MachineModels")
            ' The late-bound test converts the element text to Boolean, so "true" or "False" both
            ' work, while text that is neither a Boolean nor a number throws InvalidCastException.
            If xmlNode.Element("Selected").Value Then
                xmlNode.Element("Selected").SetValue(False)
                ' This save commits the cleared selection even if no entry later matches Model,
                ' which leaves the file with no selected entry.
                xmlfile.Save(pathsettings & "\settings\machinemodels.xml")
                Exit For
            End If
        Next

        ' Reloading reads back the file that was just saved, so the second pass starts from the
        ' cleared selection.
        xmlfile = XDocument.Load(pathsettings & "\settings\machinemodels.xml")

        For Each xmlNode As Object In xmlfile.Descendants("MachineModels")
            If xmlNode.Element("Model").Value = Model Then
                xmlNode.Element("Selected").SetValue(True)


                xmlNode.Element("ZeroPezzo").SetValue(Str(ZeroPezzo.X) & "," & Str(ZeroPezzo.Y))
                xmlNode.Element("X_ZeroPezzoDX").SetValue(Str(X_ZeroPezzoDX))
                xmlNode.Element("Z_ZeroPezzo").SetValue(Str(Z_ZeroPezzo))

                xmlNode.Element("DistanzaBattutaCW").SetValue(Str(DistanzaBattutaCW))
                xmlNode.Element("DistanzaBattutaCCW").SetValue(Str(DistanzaBattutaCCW))
                xmlNode.Element("ZeroLama").SetValue(Str(ZeroLama))
                xmlNode.Element("ProfonditàIncisione").SetValue(Str(ProfonditàIncisione))

                xmlNode.Element("OffsetTesta2").SetValue(Str(OffsetTesta2.X) & "," & Str(OffsetTesta2.Y))
                xmlNode.Element("OffsetCamera").SetValue(Str(OffsetCamera.X) & "," & Str(OffsetCamera.Y))

                xmlNode.Element("Tempo_Attesa_Lama_Alta").SetValue(Str(Tempo_Attesa_Lama_Alta))
                xmlNode.Element("Tempo_Attesa_Lama_Bassa").SetValue(Str(Tempo_Attesa_Lama_Bassa))
                xmlNode.Element("Tempo_Attesa_Lama_Bassa_Corners").SetValue(Str(Tempo_Attesa_Lama_Bassa_Corners))

                xmlNode.Element("Tempo_Attesa_Testa_Alta").SetValue(Str(Tempo_Attesa_Testa_Alta))
                xmlNode.Element("Tempo_Attesa_Testa_Bassa").SetValue(Str(Tempo_Attesa_Testa_Bassa))

                xmlNode.Element("Tempo_Attesa_Lama_Alta_Thin").SetValue(Str(Tempo_Attesa_Lama_Alta_Thin))
                xmlNode.Element("Tempo_Attesa_Lama_Bassa_Thin").SetValue(Str(Tempo_Attesa_Lama_Bassa_Thin))
                xmlNode.Element("Tempo_Attesa_Lama_Bassa_Corners_Thin").SetValue(Str(Tempo_Attesa_Lama_Bassa_Corners_Thin))

                xmlNode.Element("Tempo_Attesa_Testa_Alta_Thin").SetValue(Str(Tempo_Attesa_Testa_Alta_Thin))
                xmlNode.Element("Tempo_Attesa_Testa_Bassa_Thin").SetValue(Str(Tempo_Attesa_Testa_Bassa_Thin))

                xmlNode.Element("Z_ZeroPezzo_Testa2").SetValue(Str(Z_ZeroPezzo_Testa2))
                xmlNode.Element("GradiRotazioneCamera").SetValue(Str(GradiRotazioneCamera))

                xmlNode.Element("StepRatioX").SetValue(Str(StepRatioX))
                xmlNode.Element("StepRatioY").SetValue(Str(StepRatioY))

                ' Passing the Boolean to SetValue writes lowercase "true" or "false", which the
                ' Selected test above can read back.
                xmlNode.Element("Caricatore").SetValue(Caricatore)
                xmlNode.Element("Tastatore").SetValue(Tastatore)
                xmlNode.Element("PomelloneMotorizzato").SetValue(PomelloneMotorizzato)

                xmlNode.Element("XTastatore").SetValue(Str(XTastatore))
                xmlNode.Element("YTastatore").SetValue(Str(YTastatore))
                xmlNode.Element("OffsetTastatore").SetValue(Str(OffsetTastatore))

                xmlNode.Element("StepRatioC").SetValue(Str(StepRatioC))
                xmlNode.Element("StepRatioU").SetValue(Str(StepRatioU))
                xmlNode.Element("StepRatioV").SetValue(Str(StepRatioV))

                xmlNode.Element("Velocità_G0").SetValue(Str(Velocità_G0))

                ' Saving happens only when an entry matches; otherwise the file keeps the state
                ' left by the first pass.
                xmlfile.Save(pathsettings & "\settings\machinemodels.xml")
                Exit For
            End If
        Next

    End Sub

End Class
End Namespace
