Option Strict On
Option Explicit On


Namespace WSGetKey
    
    ''' <summary>
    ''' This is the WCF service contract for a SOAP client, and ConfigurationName is the contract
    ''' name that an endpoint in the application configuration must give for the client to use it.
    ''' </summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     Global.System.ServiceModel.ServiceContractAttribute(ConfigurationName:="WSGetKey.Service1Soap")>  _
    Public Interface Service1Soap
        
        ''' <summary>
        ''' Each Action sets the SOAP action header sent with the call, and ReplyAction "*" accepts
        ''' any reply action. XmlSerializerFormat makes WCF serialize the messages with
        ''' XmlSerializer, and SupportFaults also applies it to faults.
        ''' </summary>
        <Global.System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/HelloWorld", ReplyAction:="*"),  _
         Global.System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function HelloWorld() As String
        
        ''' <summary>
        ''' This call and the next three send the same inputs, a query string and a password. They
        ''' differ only in the type the reply is deserialized into: a DataTable, a Double, a String
        ''' or an Integer.
        ''' </summary>
        <Global.System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/GetDataTable", ReplyAction:="*"),  _
         Global.System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function GetDataTable(ByVal query As String, ByVal password As String) As Global.System.Data.DataTable
        
        <Global.System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/GetNumberDB", ReplyAction:="*"),  _
         Global.System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function GetNumberDB(ByVal query As String, ByVal password As String) As Double
        
        <Global.System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/GetStringDB", ReplyAction:="*"),  _
         Global.System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function GetStringDB(ByVal query As String, ByVal password As String) As String
        
        <Global.System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/CommandDB", ReplyAction:="*"),  _
         Global.System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function CommandDB(ByVal query As String, ByVal password As String) As Integer
        
        ''' <summary>
        ''' The last three calls also send two strings, the second one named Password. GetDataScad
        ''' and GetActivationKey get an Integer back, and GetFTP gets a String.
        ''' </summary>
        <Global.System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/GetDataScad", ReplyAction:="*"),  _
         Global.System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function GetDataScad(ByVal Matricola As String, ByVal Password As String) As Integer
        
        <Global.System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/GetActivationKey", ReplyAction:="*"),  _
         Global.System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function GetActivationKey(ByVal RequestCode As String, ByVal Password As String) As Integer
        
        <Global.System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/GetFTP", ReplyAction:="*"),  _
         Global.System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function GetFTP(ByVal RequestCode As String, ByVal Password As String) As String
    End Interface
End Namespace
