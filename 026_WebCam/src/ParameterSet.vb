Imports System.Xml.Serialization

''' <summary>
''' A camera profile (.camprofile): the picture settings with their automatic flags, the exposure time and the
''' white balance gains. A negative ExposureTime or gain means "not saved". The file is the XML of this class.
''' </summary>
Public Class ParameterSet
    Public Brightness As Single
    Public Contrast As Single
    Public Hue As Single
    Public Saturation As Single
    Public Sharpness As Single
    Public Gamma As Single
    Public BklightComp As Single
    Public Exposure As Single
    Public WhiteBalance As Single
    Public AutoBright As Boolean
    Public AutoContrast As Boolean
    Public AutoHue As Boolean
    Public AutoSaturation As Boolean
    Public AutoSharpness As Boolean
    Public AutoGamma As Boolean
    Public AutoBklightComp As Boolean
    Public AutoExposure As Boolean
    Public AutoWhiteBalance As Boolean
    Public ExposureTime As Integer = -1
    Public WhiteBalanceRed As Integer = -1
    Public WhiteBalanceGreen As Integer = -1
    Public WhiteBalanceBlue As Integer = -1

    Public Sub SaveParametersSet(ByVal FileName As String)
        Using f As New IO.FileStream(FileName, IO.FileMode.Create)
            Dim xs As New XmlSerializer(GetType(ParameterSet))
            xs.Serialize(f, Me)
        End Using
    End Sub

    Public Sub LoadParametersSet(ByVal FileName As String)
        Dim Letto As ParameterSet
        Using f As New IO.FileStream(FileName, IO.FileMode.Open, IO.FileAccess.Read)
            Dim xs As New XmlSerializer(GetType(ParameterSet))
            Letto = CType(xs.Deserialize(f), ParameterSet)
        End Using
        For Each Campo As Reflection.FieldInfo In GetType(ParameterSet).GetFields()
            Campo.SetValue(Me, Campo.GetValue(Letto))
        Next
    End Sub
End Class
