' Declares a WCF service contract in which every operation returns a System.Data.DataSet and takes
' only strings, an integer or a byte array. Each operation appears twice, as a blocking method and
' as a Task-returning Async twin. Both twins carry the same Action and ReplyAction, so WCF maps
' them to one service operation and a caller may use either form. WCF finds the contract in
' configuration under the name CloudAPI.IService1.
Option Strict On
Option Explicit On


Namespace CloudAPI
    
    ''' <summary>
    ''' ConfigurationName must match the contract attribute of the endpoint entry in the
    ''' application's configuration. Renaming the interface leaves that lookup intact, but changing
    ''' this string breaks it.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute(ConfigurationName:="CloudAPI.IService1")>  _
    Public Interface IService1
        
        ''' <summary>
        ''' Action and ReplyAction are the SOAP action URIs matched on the wire. They must stay
        ''' identical to the service's own, or the call fails with an action mismatch.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/Cloud_GetInvoiceData", ReplyAction:="http://tempuri.org/IService1/Cloud_GetInvoiceDataResponse")>  _
        Function Cloud_GetInvoiceData() As System.Data.DataSet
        
        ''' <summary>
        ''' This method reuses the Action of the synchronous method above, which makes WCF treat the
        ''' Task-returning form as the same operation rather than a second one.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/Cloud_GetInvoiceData", ReplyAction:="http://tempuri.org/IService1/Cloud_GetInvoiceDataResponse")>  _
        Function Cloud_GetInvoiceDataAsync() As System.Threading.Tasks.Task(Of System.Data.DataSet)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/Cloud_UpdateSubmitStatus_Invoice", ReplyAction:="http://tempuri.org/IService1/Cloud_UpdateSubmitStatus_InvoiceResponse")>  _
        Function Cloud_UpdateSubmitStatus_Invoice(ByVal strSubmissionUid As String, ByVal strUUID As String, ByVal strSummitedInvNumber As String, ByVal strStatusCode As String, ByVal strStatusContent As String) As System.Data.DataSet
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/Cloud_UpdateSubmitStatus_Invoice", ReplyAction:="http://tempuri.org/IService1/Cloud_UpdateSubmitStatus_InvoiceResponse")>  _
        Function Cloud_UpdateSubmitStatus_InvoiceAsync(ByVal strSubmissionUid As String, ByVal strUUID As String, ByVal strSummitedInvNumber As String, ByVal strStatusCode As String, ByVal strStatusContent As String) As System.Threading.Tasks.Task(Of System.Data.DataSet)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/Cloud_InsertToken", ReplyAction:="http://tempuri.org/IService1/Cloud_InsertTokenResponse")>  _
        Function Cloud_InsertToken(ByVal strAccessToken As String, ByVal intExpiresIn As Integer, ByVal strTokenType As String, ByVal strScope As String) As System.Data.DataSet
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/Cloud_InsertToken", ReplyAction:="http://tempuri.org/IService1/Cloud_InsertTokenResponse")>  _
        Function Cloud_InsertTokenAsync(ByVal strAccessToken As String, ByVal intExpiresIn As Integer, ByVal strTokenType As String, ByVal strScope As String) As System.Threading.Tasks.Task(Of System.Data.DataSet)
        
        ''' <summary>
        ''' imageData travels as a byte array inside the SOAP message, so its size counts against
        ''' the binding's message size limits.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/Cloud_UpdateDocData_Invoice", ReplyAction:="http://tempuri.org/IService1/Cloud_UpdateDocData_InvoiceResponse")>  _
        Function Cloud_UpdateDocData_Invoice(ByVal strSubmissionUid As String, ByVal strUUID As String, ByVal strLongID As String, ByVal strStatusContent As String, ByVal imageData() As Byte) As System.Data.DataSet
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/Cloud_UpdateDocData_Invoice", ReplyAction:="http://tempuri.org/IService1/Cloud_UpdateDocData_InvoiceResponse")>  _
        Function Cloud_UpdateDocData_InvoiceAsync(ByVal strSubmissionUid As String, ByVal strUUID As String, ByVal strLongID As String, ByVal strStatusContent As String, ByVal imageData() As Byte) As System.Threading.Tasks.Task(Of System.Data.DataSet)
    End Interface
    
End Namespace
