' Holds a list of shapes plus the page dimensions, and saves or loads them as XML through
' XmlSerializer. WriteXML and ReadXML build the same attribute overrides on Project, so both use
' one root mapping and a written file reads back. Clone fills a fresh Project with each shape's
' own clone().
Imports System.IO
Imports System.Windows.Markup
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Text
<Serializable()>
Public Class Project
    <XmlElement("Shapes")>
    Public Property Shapes As List(Of Shape)
    Public Property PageHeight As Double
    Public Property PageWidth As Double
    Public Sub New()
        Shapes = New List(Of Shape)
        Me.Shapes = New List(Of Shape)
    End Sub
    Public Function Clone() As Project
        Dim mycopy As New Project
        For ii = 0 To Me.Shapes.Count - 1
            ' Shapes are added in their original order, each one through its own clone().
            mycopy.Shapes.Add(Me.Shapes(ii).clone())
        Next
        Return mycopy
    End Function
    Public Sub WriteXML(ByVal path As String)
        Dim xmlRootAttr As New XmlRootAttribute
        Dim xmlAttrs As New XmlAttributes
        xmlAttrs.XmlRoot = xmlRootAttr
        Dim xmlOverrides As New XmlAttributeOverrides
        xmlOverrides.Add(GetType(Project), xmlAttrs)
        Dim ser As New XmlSerializer(Me.GetType(), xmlOverrides)
        Dim ns As New XmlSerializerNamespaces()
        Dim stream As FileStream = File.Create(path)
        ' New UTF8Encoding writes UTF-8 without a byte-order mark.
        ser.Serialize(New StreamWriter(stream, New UTF8Encoding), Me, ns)
        stream.Close()
    End Sub
    Public Shared Function ReadXML(ByVal path As String) As Project
        Dim mypr As New Project
        Dim xmlRootAttr As New XmlRootAttribute
        Dim xmlAttrs As New XmlAttributes
        xmlAttrs.XmlRoot = xmlRootAttr
        Dim xmlOverrides As New XmlAttributeOverrides
        xmlOverrides.Add(GetType(Project), xmlAttrs)
        Dim ser As New XmlSerializer(mypr.GetType(), xmlOverrides)
        Dim ns As New XmlSerializerNamespaces()
        ' A missing file yields an empty new Project instead of an error. A deserialization
        ' exception still propagates, after Finally closes the stream.
        If File.Exists(path) Then
            Dim test As FileStream = File.Open(path, FileMode.Open)
            Try
                mypr = ser.Deserialize(test)
            Finally
                test.Close()
            End Try
        End If
        Return mypr
    End Function
End Class
