Option Strict On
Option Explicit On

Namespace WSGetKey
    
    ''' <summary>
    ''' WCF client contract for a remote SOAP service. ConfigurationName must match the contract
    ''' attribute of the endpoint in the client configuration, or no channel can be built. Each
    ''' operation is called through a generated proxy or a ChannelFactory, and calls on one channel
    ''' share its binding and address.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute(ConfigurationName:="WSGetKey.Service1Soap")>  _
    Public Interface Service1Soap
        
        ''' <summary>
        ''' The Action string is what the server dispatches on, so it must match the service's
        ''' SOAPAction exactly. ReplyAction "*" accepts a reply with any action. XmlSerializerFormat
        ''' makes the body XmlSerializer-encoded, and SupportFaults lets server faults surface as
        ''' FaultException.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/HelloWorld", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function HelloWorld() As String
        
        ''' <summary>
        ''' DataTable implements IXmlSerializable, so its schema and rows travel inside the response
        ''' body and are rebuilt on the client.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/GetDataTable", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function GetDataTable(ByVal query As String, ByVal password As String) As System.Data.DataTable
        
        ''' <summary>
        ''' Takes the same query and password pair as GetDataTable, but the result comes back as one
        ''' string that the caller must parse itself.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/GetDataTableXML", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function GetDataTableXML(ByVal query As String, ByVal password As String) As String
        
        ''' <summary>
        ''' The response element is read as a double. An unparsable value raises an exception during
        ''' deserialization rather than returning a default.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/GetNumberDB", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function GetNumberDB(ByVal query As String, ByVal password As String) As Double
        
        ''' <summary>
        ''' Takes the same query and password pair as GetNumberDB but returns the value as text.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/GetStringDB", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function GetStringDB(ByVal query As String, ByVal password As String) As String
        
        ''' <summary>
        ''' Returns an integer, so the server's reply must fit Int32 when deserialized.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/CommandDB", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function CommandDB(ByVal query As String, ByVal password As String) As Integer
        
        ''' <summary>
        ''' With XmlSerializer, parameter names become element names in the request, and they are
        ''' case-sensitive. Renaming Matricola or Password changes the wire format and the server
        ''' would not receive the values.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/GetDataScad", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function GetDataScad(ByVal Matricola As String, ByVal Password As String) As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/GetActivationKey", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function GetActivationKey(ByVal RequestCode As String, ByVal Password As String) As String
        
        ''' <summary>
        ''' Takes the same Matricola and Password pair as GetDataScad and returns the server's
        ''' answer as a string.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/GetRepairCode", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function GetRepairCode(ByVal Matricola As String, ByVal Password As String) As String
        
        ''' <summary>
        ''' Result is deserialized from an xsd:boolean element.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ValidSerialNumber", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function ValidSerialNumber(ByVal Matricola As String, ByVal Password As String) As Boolean
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/GetFTP", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function GetFTP(ByVal RequestCode As String, ByVal Password As String) As String
        
        ''' <summary>
        ''' The three parameters are written in declaration order inside the request wrapper, so
        ''' reordering them changes the message.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/InsertNewSerial", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function InsertNewSerial(ByVal Matricola As String, ByVal DataScad As String, ByVal Password As String) As String
        
        ''' <summary>
        ''' The parameter is named Q here, unlike the query parameters above. Its element name in
        ''' the request is therefore Q.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/RunQuery", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function RunQuery(ByVal Q As String, ByVal Password As String) As String
        
        ''' <summary>
        ''' The date is returned as a string, so any parsing and culture handling happen in the
        ''' caller.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/GetActivationDate", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function GetActivationDate(ByVal Matricola As String, ByVal Password As String) As String
    End Interface
End Namespace
