' WCF client for WSGetKey.Service1Soap (the interface in WebServiceTrayClass.generated.vb), written as the
' generated clients of 002 and 022 are: each of its eight operations goes to the channel.
Namespace WSGetKey

    ''' <summary>
    ''' The two attributes make the debugger step over these one-line members and mark the class as
    ''' tool-generated, so a breakpoint inside a call lands in the channel proxy and not here.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
    Public Class Service1SoapClient
        Inherits System.ServiceModel.ClientBase(Of VStudioClassFW4.WSGetKey.Service1Soap)
        Implements VStudioClassFW4.WSGetKey.Service1Soap

        ''' <summary>
        ''' With no arguments, ClientBase takes binding and address from the single client endpoint
        ''' for this contract in the application configuration.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub

        Public Sub New(ByVal endpointConfigurationName As String)
            MyBase.New(endpointConfigurationName)
        End Sub

        ''' <summary>
        ''' The address string replaces the address of the named endpoint from configuration and
        ''' keeps its binding, so one entry can serve several hosts.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub

        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub

        ''' <summary>
        ''' Binding and address are given in code, so this constructor needs no configuration entry
        ''' at all.
        ''' </summary>
        Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(binding, remoteAddress)
        End Sub

        ''' <summary>
        ''' Each operation is a synchronous call on the channel, which ClientBase opens on first
        ''' use; a faulted channel makes every later call fail until a new client is built.
        ''' </summary>
        Public Function HelloWorld() As String Implements VStudioClassFW4.WSGetKey.Service1Soap.HelloWorld
            Return MyBase.Channel.HelloWorld
        End Function

        ''' <summary>
        ''' The four DB operations send the query text and the password to the service exactly as
        ''' received, and return its result unchanged.
        ''' </summary>
        Public Function GetDataTable(ByVal query As String, ByVal password As String) As System.Data.DataTable Implements VStudioClassFW4.WSGetKey.Service1Soap.GetDataTable
            Return MyBase.Channel.GetDataTable(query, password)
        End Function

        Public Function GetNumberDB(ByVal query As String, ByVal password As String) As Double Implements VStudioClassFW4.WSGetKey.Service1Soap.GetNumberDB
            Return MyBase.Channel.GetNumberDB(query, password)
        End Function

        Public Function GetStringDB(ByVal query As String, ByVal password As String) As String Implements VStudioClassFW4.WSGetKey.Service1Soap.GetStringDB
            Return MyBase.Channel.GetStringDB(query, password)
        End Function

        Public Function CommandDB(ByVal query As String, ByVal password As String) As Integer Implements VStudioClassFW4.WSGetKey.Service1Soap.CommandDB
            Return MyBase.Channel.CommandDB(query, password)
        End Function

        ''' <summary>
        ''' GetDataScad, GetActivationKey and GetFTP likewise forward both strings untouched, and
        ''' the service alone decides what the returned value means.
        ''' </summary>
        Public Function GetDataScad(ByVal Matricola As String, ByVal Password As String) As Integer Implements VStudioClassFW4.WSGetKey.Service1Soap.GetDataScad
            Return MyBase.Channel.GetDataScad(Matricola, Password)
        End Function

        Public Function GetActivationKey(ByVal RequestCode As String, ByVal Password As String) As Integer Implements VStudioClassFW4.WSGetKey.Service1Soap.GetActivationKey
            Return MyBase.Channel.GetActivationKey(RequestCode, Password)
        End Function

        Public Function GetFTP(ByVal RequestCode As String, ByVal Password As String) As String Implements VStudioClassFW4.WSGetKey.Service1Soap.GetFTP
            Return MyBase.Channel.GetFTP(RequestCode, Password)
        End Function
    End Class
End Namespace
