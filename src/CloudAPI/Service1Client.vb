' Client proxy for the IService1 cloud service that fetches invoice data and sends invoice status,
' token and document updates back, each result arriving as a DataSet. The constructors only choose
' how ClientBase finds its endpoint: from configuration, by endpoint name, with an overriding
' address, or from a binding and address given in code. Every synchronous method forwards its
' arguments unchanged to MyBase.Channel. Every Async method runs the matching synchronous method
' on a thread-pool thread, so both forms go through the same channel.
Option Strict On
Option Explicit On


Namespace CloudAPI
    
    ''' <summary>
    ''' DebuggerStepThrough makes the debugger step over these members, and GeneratedCode marks the
    ''' class as produced by the System.ServiceModel tooling.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
    Public Class Service1Client
        Inherits System.ServiceModel.ClientBase(Of DataSync.CloudAPI.IService1)
        Implements DataSync.CloudAPI.IService1
        
        ''' <summary>
        ''' With no arguments, ClientBase takes this contract's client endpoint from the application
        ''' configuration file.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Picks one named client endpoint element from configuration, for when several are defined
        ''' for this contract.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String)
            MyBase.New(endpointConfigurationName)
        End Sub
        
        ''' <summary>
        ''' Uses the named endpoint's binding and behaviour but sends to the address given as a
        ''' string instead of the configured one.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Needs no configuration file at all, because the binding and address are both supplied in
        ''' code.
        ''' </summary>
        Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(binding, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' The call blocks the calling thread until the service replies or the binding times out,
        ''' and service faults are raised here as exceptions.
        ''' </summary>
        Public Function Cloud_GetInvoiceData() As System.Data.DataSet Implements DataSync.CloudAPI.IService1.Cloud_GetInvoiceData
            Return MyBase.Channel.Cloud_GetInvoiceData
        End Function
        
        ''' <summary>
        ''' The Async forms send the same request from a worker thread and return a Task. Exceptions
        ''' surface when the Task is awaited.
        ''' </summary>
        Public Function Cloud_GetInvoiceDataAsync() As System.Threading.Tasks.Task(Of System.Data.DataSet) Implements DataSync.CloudAPI.IService1.Cloud_GetInvoiceDataAsync
            ' The lambda calls the synchronous method, so a pool thread stays blocked for the
            ' whole round trip.
            Return System.Threading.Tasks.Task.Run(Function() Cloud_GetInvoiceData())
        End Function
        
        ''' <summary>
        ''' The five strings are passed by position, so their order must match the contract
        ''' operation's parameter order.
        ''' </summary>
        Public Function Cloud_UpdateSubmitStatus_Invoice(ByVal strSubmissionUid As String, ByVal strUUID As String, ByVal strSummitedInvNumber As String, ByVal strStatusCode As String, ByVal strStatusContent As String) As System.Data.DataSet Implements DataSync.CloudAPI.IService1.Cloud_UpdateSubmitStatus_Invoice
            Return MyBase.Channel.Cloud_UpdateSubmitStatus_Invoice(strSubmissionUid, strUUID, strSummitedInvNumber, strStatusCode, strStatusContent)
        End Function
        
        Public Function Cloud_UpdateSubmitStatus_InvoiceAsync(ByVal strSubmissionUid As String, ByVal strUUID As String, ByVal strSummitedInvNumber As String, ByVal strStatusCode As String, ByVal strStatusContent As String) As System.Threading.Tasks.Task(Of System.Data.DataSet) Implements DataSync.CloudAPI.IService1.Cloud_UpdateSubmitStatus_InvoiceAsync
            Return System.Threading.Tasks.Task.Run(Function() Cloud_UpdateSubmitStatus_Invoice(strSubmissionUid, strUUID, strSummitedInvNumber, strStatusCode, strStatusContent))
        End Function
        
        ''' <summary>
        ''' intExpiresIn is forwarded exactly as given, with no unit conversion or range check here.
        ''' </summary>
        Public Function Cloud_InsertToken(ByVal strAccessToken As String, ByVal intExpiresIn As Integer, ByVal strTokenType As String, ByVal strScope As String) As System.Data.DataSet Implements DataSync.CloudAPI.IService1.Cloud_InsertToken
            Return MyBase.Channel.Cloud_InsertToken(strAccessToken, intExpiresIn, strTokenType, strScope)
        End Function
        
        Public Function Cloud_InsertTokenAsync(ByVal strAccessToken As String, ByVal intExpiresIn As Integer, ByVal strTokenType As String, ByVal strScope As String) As System.Threading.Tasks.Task(Of System.Data.DataSet) Implements DataSync.CloudAPI.IService1.Cloud_InsertTokenAsync
            Return System.Threading.Tasks.Task.Run(Function() Cloud_InsertToken(strAccessToken, intExpiresIn, strTokenType, strScope))
        End Function
        
        ''' <summary>
        ''' imageData goes out in the same request as the status fields, so a large array makes the
        ''' whole message large.
        ''' </summary>
        Public Function Cloud_UpdateDocData_Invoice(ByVal strSubmissionUid As String, ByVal strUUID As String, ByVal strLongID As String, ByVal strStatusContent As String, ByVal imageData() As Byte) As System.Data.DataSet Implements DataSync.CloudAPI.IService1.Cloud_UpdateDocData_Invoice
            Return MyBase.Channel.Cloud_UpdateDocData_Invoice(strSubmissionUid, strUUID, strLongID, strStatusContent, imageData)
        End Function
        
        Public Function Cloud_UpdateDocData_InvoiceAsync(ByVal strSubmissionUid As String, ByVal strUUID As String, ByVal strLongID As String, ByVal strStatusContent As String, ByVal imageData() As Byte) As System.Threading.Tasks.Task(Of System.Data.DataSet) Implements DataSync.CloudAPI.IService1.Cloud_UpdateDocData_InvoiceAsync
            ' The closure holds a reference to the caller's imageData array rather than a copy, so
            ' changes the caller makes before the task sends it are included.
            Return System.Threading.Tasks.Task.Run(Function() Cloud_UpdateDocData_Invoice(strSubmissionUid, strUUID, strLongID, strStatusContent, imageData))
        End Function
    End Class
End Namespace
