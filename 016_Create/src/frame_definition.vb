' Holds template records (family, code and image text) and writes them all to TemplateList.xml in
' the application directory, replacing any earlier file. WriteXML builds an XmlSerializer whose
' root attribute for ExportTemplates is overridden with a default XmlRootAttribute.
Imports System.IO
Imports System.Windows
Imports System.Xml
Imports System.Xml.Serialization

<Serializable()>
Public Class ExportTemplates
    ''' <summary>
    ''' XmlElement makes each item a Template element directly under the root, with no wrapping list
    ''' element.
    ''' </summary>
    <XmlElement("Template")>
    Public ListaTemplate As New List(Of Template)
    Public Sub New()
        Me.ListaTemplate = New List(Of Template)
    End Sub
    Public Sub WriteXML()

        Dim xmlattr As New XmlRootAttribute()
        Dim attributes As New XmlAttributes()

        attributes.XmlRoot = xmlattr
        Dim attribueOverrides As New XmlAttributeOverrides()
        attribueOverrides.Add(GetType(ExportTemplates), attributes)


        Dim serializer As XmlSerializer = New XmlSerializer(Me.GetType(), attribueOverrides)
        Dim EmptyNamepsaces As XmlSerializerNamespaces = New XmlSerializerNamespaces()

        ' Creating the xml file specifying the attributes to serialize 
        Using wstream As FileStream = File.Create(My.Application.Info.DirectoryPath & "\TemplateList.xml")
            ' A parameterless UTF8Encoding writes no byte order mark.
            Using writer As New System.IO.StreamWriter(wstream, New System.Text.UTF8Encoding)
                serializer.Serialize(writer, Me, EmptyNamepsaces)
            End Using
        End Using
    End Sub
End Class

<Serializable()>
Public Class Template
    ''' <summary>
    ''' Empty-string defaults keep unset values as empty elements, because XmlSerializer omits
    ''' strings that are Nothing.
    ''' </summary>
    Public Property TemplateFamily As String = ""
    Public Property TemplateCode As String = ""
    Public Property TemplateImageBase64 As String = ""
    ''' <summary>
    ''' XmlSerializer needs this parameterless constructor to build instances.
    ''' </summary>
    Public Sub New()

    End Sub
    Public Sub New(ByVal Family As String, ByVal Code As String, ByVal TImage As String)
        Me.TemplateFamily = Family
        Me.TemplateCode = Code
        Me.TemplateImageBase64 = TImage
    End Sub
End Class
