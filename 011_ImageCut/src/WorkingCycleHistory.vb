' Keeps the history of work cycles as a list of DatiCiclo and saves or loads it as
' StoricoCicli.xml in the application folder through XmlSerializer. Both methods build the same
' override, an empty XmlRootAttribute on WorkingCycleHistory, so the writer and the reader agree
' on the root element. Changing it in one method alone would stop saved files from loading.
Imports System.Xml.Serialization
Imports System.IO
Imports System.Text


<Serializable()> _
Public Class WorkingCycleHistory
    <XmlElement("WorkingCycle")>
    Public ListaCicli As List(Of DatiCiclo)

    Sub New()
        ' The list exists from construction, so a history built here, or returned when no file is
        ' found, is empty rather than Nothing.
        ListaCicli = New List(Of DatiCiclo)
    End Sub

    Public Sub WriteXML()
        Dim myXmlAttributes As XmlAttributes = New XmlAttributes()
        Dim myXmlRootAttribute As XmlRootAttribute = New XmlRootAttribute()
        myXmlAttributes.XmlRoot = myXmlRootAttribute
        Dim myXmlAttributeOverrides As XmlAttributeOverrides = New XmlAttributeOverrides()
        myXmlAttributeOverrides.Add(GetType(WorkingCycleHistory), myXmlAttributes)
        Dim serializer As New XmlSerializer(Me.GetType(), myXmlAttributeOverrides)
        Dim myXmlSerializerNamespaces As XmlSerializerNamespaces = New XmlSerializerNamespaces()
        ' File.Create replaces any existing file, so each call writes the whole history anew.
        Dim FS As FileStream = File.Create(My.Application.Info.DirectoryPath & "\StoricoCicli.xml")
        Dim writer As New StreamWriter(FS, New UTF8Encoding)
        serializer.Serialize(writer, Me, myXmlSerializerNamespaces)
        FS.Close()
    End Sub

    Public Shared Function ReadXML() As WorkingCycleHistory
        Dim temp As New WorkingCycleHistory
        Dim myXmlAttributes As XmlAttributes = New XmlAttributes
        Dim myXmlRootAttribute As XmlRootAttribute = New XmlRootAttribute()
        myXmlAttributes.XmlRoot = myXmlRootAttribute
        Dim myXmlAttributeOverrides As XmlAttributeOverrides = New XmlAttributeOverrides()
        myXmlAttributeOverrides.Add(GetType(WorkingCycleHistory), myXmlAttributes)

        Dim serializer As New XmlSerializer(temp.GetType(), myXmlAttributeOverrides)
        Dim myXmlSerializerNamespaces As XmlSerializerNamespaces = New XmlSerializerNamespaces()
        Dim path As String = My.Application.Info.DirectoryPath & "\StoricoCicli.xml"
        If File.Exists(path) Then
            Dim Fs As FileStream = File.Open(path, FileMode.Open)
            Try
                temp = serializer.Deserialize(Fs)
            Finally
                Fs.Close()
            End Try
        End If
        Return temp
    End Function

End Class
