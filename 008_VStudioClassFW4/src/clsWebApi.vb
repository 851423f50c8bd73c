' Talks to a remote web API over HTTP to upload a materials file's text under a sharing code, to
' ask whether newer materials exist since the last recorded download, and to fetch them. Every
' request gets a fresh WebClient from CreaWebClient, which sets UTF-8 and the key header, and the
' calling method disposes it in Finally. Bodies are JSON built from PutMatRequest and
' CheckMatsRequest. Failures become return values such as -1, -2, False or Nothing, so callers
' must check results.
Imports System.Text
Imports System.IO
Imports System.Runtime.Serialization
Imports System.Net
Imports System.Runtime.Serialization.Json
Imports Newtonsoft.Json

Public Class MDB_WebApi
    Private Shared ReadOnly _baseUrl As String = "https://webapi.example/VstudioAPI"
    Private Shared ReadOnly _apiKey As String = "<API_KEY>"
    Private Const cERRORE As Integer = -1 'Restituito se l'errore è uno stato della connessione che può dipendere dall'utente
    ''' <summary>
    ''' Returns 0 without contacting the server when the code is empty. Otherwise it returns the
    ''' server's integer reply, -1 on a WebException, or -2 after a message box for any other error,
    ''' such as a non-numeric reply.
    ''' </summary>
    Public Shared Function ShareMats(SharingCode As String, filename As String) As Integer
        Dim codice As String = SharingCode
        Dim api As String
        Dim response As String
        Dim risu As Integer

        If String.IsNullOrEmpty(codice) Then Return 0

        ' The file is read outside the Try, so a missing or unreadable file throws to the caller
        ' instead of returning -2.
        api = SerializeJson(Of PutMatRequest)(New PutMatRequest() With {.CodCliente = codice,
                                                                         .Contenuto = File.ReadAllText(filename)})

        Dim client As WebClient = CreaWebClient()

        client.Headers(HttpRequestHeader.ContentType) = "application/json"

        Try
            response = client.UploadString(New Uri(_baseUrl & "/putmats"), "PUT", api)
            risu = CInt(response)
            Return risu
        Catch ex As Exception
            ' The exact type name is compared, so a subclass of WebException takes the -2 path.
            If ex.GetType.Name.ToUpper = "WEBEXCEPTION" Then
                Return cERRORE
            Else
                MsgBox(ex.Message, MsgBoxStyle.Critical)
                Return -2
            End If

        Finally
            client.Dispose()
        End Try

    End Function
    Public Shared Function CheckAvailableMatsUpdate(SharingCode As String) As Boolean
        Dim codice As String = SharingCode
        Dim api As String
        Dim response As String
        Dim dataUltimoDownload As DateTime = #12/31/1999#
        Dim nomefile As String = My.Application.Info.DirectoryPath & "\_LastMatsUpdate.Date"
        ' If the file is absent, the default date is kept. If its text does not parse, TryParse
        ' sets DateTime.MinValue instead.
        If File.Exists(nomefile) Then ' Se è stato già effettuato un download: ne segno la data
            Dim data As String = File.ReadAllText(nomefile)
            Dim risu As Boolean = DateTime.TryParse(data, dataUltimoDownload)
        End If

        api = JsonConvert.SerializeObject(New CheckMatsRequest() With {.CodCliente = codice,
                                                                             .Data = dataUltimoDownload})
        Dim client As WebClient = CreaWebClient()
        Try

            client.Headers(HttpRequestHeader.ContentType) = "application/json"
            response = client.UploadString(_baseUrl & "/ChkMats", "PUT", api)
            ' Boolean.Parse accepts only "true" or "false", case-insensitively. Any other reply,
            ' or any network failure, yields False, the same as "no update".
            Return Boolean.Parse(response)

        Catch ex As Exception
            Return False
        Finally
            client.Dispose()
        End Try

    End Function
    Public Shared Function DownloadMats(SharingCode As String) As String
        Dim codice As String = SharingCode

        Dim client As WebClient = CreaWebClient()

        Try
            ' Escaping keeps characters like "/" or "?" in the code from changing the path. A
            ' Nothing code makes EscapeDataString throw, so the method returns Nothing.
            Return client.DownloadString(New Uri(_baseUrl & "/getmats/" & Uri.EscapeDataString(codice)))

        Catch ex As Exception
            Return Nothing
        Finally
            client.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Callers add the content type after this and own disposal.
    ''' </summary>
    Private Shared Function CreaWebClient() As WebClient
        Dim c As New WebClient()
        c.Encoding = Encoding.UTF8
        c.Headers("X-API-Key") = _apiKey
        Return c
    End Function
    ''' <summary>
    ''' The keys come from the DataMember names, e.g. codCliente and contenuto.
    ''' </summary>
    Private Shared Function SerializeJson(Of T)(obj As T) As String
        Dim ser As New DataContractJsonSerializer(GetType(T))
        Using ms As New MemoryStream()
            ser.WriteObject(ms, obj)
            Return Encoding.UTF8.GetString(ms.ToArray())
        End Using
    End Function
    ''' <summary>
    ''' Ricevo una stringa codificata. Devo solo decodificarla: una normale deserializzazione la sconquasserebbe
    ''' </summary>
    Private Function DeserializeJsonString(json As String) As String
        Dim ser As New DataContractJsonSerializer(GetType(String))
        Using ms As New MemoryStream(Encoding.UTF8.GetBytes(json))
            Return CStr(ser.ReadObject(ms))
        End Using
    End Function
    Private Sub LogErroreHttp(verbo As String, ex As Exception)
        Dim wex As WebException = TryCast(ex, WebException)
        ' Only HTTP failures carry a status and body. Other failures log just the exception
        ' message.
        If wex IsNot Nothing AndAlso TypeOf wex.Response Is HttpWebResponse Then
            Dim res As HttpWebResponse = CType(wex.Response, HttpWebResponse)
            Dim corpo As String
            Using sr As New StreamReader(res.GetResponseStream())
                corpo = sr.ReadToEnd()
            End Using
            ' For example, a 404 logs the verb, "ERRORE 404 NotFound", and the response text.
            Log(verbo & " ERRORE " & CStr(CInt(res.StatusCode)) & " " & res.StatusCode.ToString() & " — " & corpo)
            Return
        End If
        Log(verbo & " ERRORE: " & ex.Message)
    End Sub
    Private Sub Log(msg As String)
    End Sub

End Class

<DataContract()> Public Class PutMatRequest
    <DataMember(Name:="codCliente")> Public Property CodCliente As String
    <DataMember(Name:="contenuto")> Public Property Contenuto As String
End Class

<DataContract()> Public Class CheckMatsRequest
    <DataMember(Name:="CodCliente")> Public Property CodCliente As String
    <DataMember(Name:="Data")> Public Property Data As Date
End Class
