' Stand-in for the company's cloud service (not the real service): a WCF service with the
' contract name, namespace and actions of src/CloudAPI/IService1.vb, keeping invoices, their
' lines and the token in a DataSet loaded from a sample data file.
Imports System.ServiceModel

<ServiceContract(Name:="IService1", Namespace:="http://tempuri.org/")>
Public Interface ICloudService
    <OperationContract()>
    Function Cloud_GetInvoiceData() As DataSet
    <OperationContract()>
    Function Cloud_UpdateSubmitStatus_Invoice(strSubmissionUid As String, strUUID As String, strSummitedInvNumber As String, strStatusCode As String, strStatusContent As String) As DataSet
    <OperationContract()>
    Function Cloud_InsertToken(strAccessToken As String, intExpiresIn As Integer, strTokenType As String, strScope As String) As DataSet
    <OperationContract()>
    Function Cloud_UpdateDocData_Invoice(strSubmissionUid As String, strUUID As String, strLongID As String, strStatusContent As String, imageData() As Byte) As DataSet
End Interface

<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single, ConcurrencyMode:=ConcurrencyMode.Single)>
Public Class CloudService
    Implements ICloudService

    Private Shared ReadOnly StatusColumns As String() = {"SubmissionUid", "UUID", "StatusCode", "StatusContent", "LongID", "DocDetails", "ImageFile"}
    Private Shared ReadOnly TokenColumns As String() = {"Token_AccessToken", "Token_ExpiresIn", "Token_Type", "Token_Scope", "Token_ReceivedAt"}
    Public ReadOnly Data As New DataSet
    Private _host As ServiceHost

    Public Sub New(dataFile As String)
        Data.ReadXml(dataFile)
        For Each name In StatusColumns
            If Not Data.Tables("Invoice").Columns.Contains(name) Then Data.Tables("Invoice").Columns.Add(name)
        Next
        Dim token = Data.Tables.Add("Token")
        For Each name In TokenColumns
            token.Columns.Add(name)
        Next
    End Sub

    Public Sub Start(address As String)
        Dim binding As New BasicHttpBinding With {.MaxReceivedMessageSize = 20000000, .MaxBufferSize = 20000000}
        binding.ReaderQuotas.MaxArrayLength = 20000000
        binding.ReaderQuotas.MaxStringContentLength = 20000000
        _host = New ServiceHost(Me, New Uri(address))
        _host.AddServiceEndpoint(GetType(ICloudService), binding, "")
        _host.Open()
    End Sub

    Public Sub [Stop]()
        _host.Close()
    End Sub

    Public Function Cloud_GetInvoiceData() As DataSet Implements ICloudService.Cloud_GetInvoiceData
        SyncLock Data
            Dim reply As New DataSet
            Dim header = Data.Tables("Invoice").Clone()
            Dim lines = Data.Tables("InvoiceLine").Clone()
            Dim token = Data.Tables("Token").Clone()
            reply.Tables.AddRange({header, lines, token})
            Dim pending = Data.Tables("Invoice").Select("StatusCode IS NULL")
            If pending.Length > 0 Then
                header.ImportRow(pending(0))
                Dim number As String = pending(0)("H_E_InvoiceNumber")
                For Each line In Data.Tables("InvoiceLine").Rows.Cast(Of DataRow)().Where(Function(r) r("H_E_InvoiceNumber") = number).OrderBy(Function(r) CInt(r("TorsaVex_LineNo")))
                    lines.ImportRow(line)
                Next
            End If
            For Each row As DataRow In Data.Tables("Token").Rows
                If CDate(row("Token_ReceivedAt")).AddSeconds(CInt(row("Token_ExpiresIn"))) > Date.Now Then token.ImportRow(row)
            Next
            Console.WriteLine("[cloud] Cloud_GetInvoiceData: " & If(pending.Length > 0, "invoice " & header.Rows(0)("H_E_InvoiceNumber") & " with " & lines.Rows.Count & " lines", "no pending invoice") & ", " & token.Rows.Count & " stored token")
            Return reply
        End SyncLock
    End Function

    Public Function Cloud_UpdateSubmitStatus_Invoice(strSubmissionUid As String, strUUID As String, strSummitedInvNumber As String, strStatusCode As String, strStatusContent As String) As DataSet Implements ICloudService.Cloud_UpdateSubmitStatus_Invoice
        SyncLock Data
            Dim found = Data.Tables("Invoice").Rows.Cast(Of DataRow)().Where(Function(r) r("H_E_InvoiceNumber") = strSummitedInvNumber).ToList()
            For Each row In found
                row("SubmissionUid") = strSubmissionUid
                row("UUID") = strUUID
                row("StatusCode") = strStatusCode
                row("StatusContent") = strStatusContent
            Next
            Console.WriteLine("[cloud] Cloud_UpdateSubmitStatus_Invoice: invoice " & strSummitedInvNumber & " status " & strStatusCode & ", submission " & strSubmissionUid & ", uuid " & strUUID & If(found.Count > 0, "", " (no such invoice)"))
            Return Result(found.Count > 0)
        End SyncLock
    End Function

    Public Function Cloud_InsertToken(strAccessToken As String, intExpiresIn As Integer, strTokenType As String, strScope As String) As DataSet Implements ICloudService.Cloud_InsertToken
        SyncLock Data
            Data.Tables("Token").Rows.Clear()
            Data.Tables("Token").Rows.Add(strAccessToken, intExpiresIn, strTokenType, strScope, Date.Now.ToString("o"))
            Console.WriteLine("[cloud] Cloud_InsertToken: " & strTokenType & " token stored, expires in " & intExpiresIn & " s")
            Return Result(True)
        End SyncLock
    End Function

    Public Function Cloud_UpdateDocData_Invoice(strSubmissionUid As String, strUUID As String, strLongID As String, strStatusContent As String, imageData() As Byte) As DataSet Implements ICloudService.Cloud_UpdateDocData_Invoice
        SyncLock Data
            Dim found = Data.Tables("Invoice").Rows.Cast(Of DataRow)().Where(Function(r) Not IsDBNull(r("UUID")) AndAlso r("UUID") = strUUID).ToList()
            Dim imageFile As String = ""
            If found.Count > 0 AndAlso imageData IsNot Nothing Then
                imageFile = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CloudImages", strUUID & ".png")
                Directory.CreateDirectory(Path.GetDirectoryName(imageFile))
                File.WriteAllBytes(imageFile, imageData)
            End If
            For Each row In found
                row("LongID") = strLongID
                row("DocDetails") = strStatusContent
                row("ImageFile") = imageFile
            Next
            Console.WriteLine("[cloud] Cloud_UpdateDocData_Invoice: uuid " & strUUID & ", long ID " & strLongID & ", image " & If(imageData Is Nothing, "none", imageData.Length & " bytes kept in " & imageFile) & If(found.Count > 0, "", " (no such invoice)"))
            Return Result(found.Count > 0)
        End SyncLock
    End Function

    Private Shared Function Result(changed As Boolean) As DataSet
        Dim reply As New DataSet
        Dim table = reply.Tables.Add("Result")
        table.Columns.Add("strResultCode")
        table.Columns.Add("strResultText")
        table.Rows.Add(If(changed, "1", "0"), If(changed, "Record updated", "Record not found"))
        Return reply
    End Function
End Class
