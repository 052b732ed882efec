Imports Newtonsoft.Json.Linq

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' One send pass (Func_SendInvoice) at a time against both stand-ins, started anew for each test
''' from the sample data and the addresses in the tests' own config (src/App.config).
''' </summary>
Public Class SendInvoiceTests
    Implements IDisposable

    Private ReadOnly Cloud As CloudService
    Private ReadOnly Api As TaxApi

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own CloudService and
    ''' TaxApi, freshly loaded from SampleData.xml, with no tokens, no accepted documents and zeroed
    ''' counters.
    ''' </summary>
    Public Sub New()
        Dim settings As New StandInSettings(AppDomain.CurrentDomain.SetupInformation.ConfigurationFile)
        Cloud = New CloudService(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SampleData.xml"))
        Cloud.Start(settings.CloudAddress)
        Api = New TaxApi(settings.ClientId, settings.ClientSecret)
        Api.Start(settings.ApiBaseUrl)
    End Sub

    ''' <summary>
    ''' Runs after each test and closes both listeners, so the next test's instances can open the
    ''' same addresses again.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Cloud.Stop()
        Api.Stop()
    End Sub

    ''' <summary>
    ''' Returns the live row in the cloud service's DataSet, so a test sees what the service wrote
    ''' and can also change it; it throws when no invoice has that number.
    ''' </summary>
    Private Function Invoice(number As String) As DataRow
        Return Cloud.Data.Tables("Invoice").Select("H_E_InvoiceNumber = '" & number & "'")(0)
    End Function

    ''' <summary>
    ''' The name is a format pattern whose {0} becomes today's yyyyMMdd date, looked up under
    ''' Application.StartupPath\Log. A missing file gives "", so a test can keep the earlier text
    ''' and look only past its length at what a pass added.
    ''' </summary>
    Private Function ReadLog(name As String) As String
        Dim file As String = Path.Combine(Application.StartupPath, "Log", String.Format(name, Date.Now.ToString("yyyyMMdd")))
        Return If(IO.File.Exists(file), IO.File.ReadAllText(file), "")
    End Function

    Private Function ErrorLog() As String
        Return ReadLog("Error_{0}.Log")
    End Function

    ''' <summary>
    ''' Single throws unless exactly one accepted document carries that internalId; the result is
    ''' the decoded invoice JSON that TaxApi kept under "document".
    ''' </summary>
    Private Function Submitted(number As String) As JObject
        Return Api.Accepted.Values.Single(Function(d) d.Value(Of String)("internalId") = number)("document")
    End Function

    <Fact>
    Public Sub FullInvoiceIsSubmittedAcceptedAndItsDocumentDataStored()
        ' One pass sends only the first pending invoice, because Cloud_GetInvoiceData returns a
        ' single header row.
        Program.Func_SendInvoice()

        Dim row = Invoice("INV-1001")
        ' 202 is the status TaxApi returns for an accepted submission, which the pass stores as
        ' StatusCode.
        Assert.Equal("202", row("StatusCode"))
        Dim document = Submitted("INV-1001")
        ' Accepted holds exactly one entry, keyed by the uuid TaxApi made up, and that uuid must
        ' be the one written back to the row.
        Assert.Equal(row("UUID"), Api.Accepted.Single().Key)
        Assert.DoesNotContain("P__P", document.ToString())
        Assert.Equal("urn:oasis:names:specification:ubl:schema:xsd:Invoice-2", document.Value(Of String)("_D"))
        Assert.Equal("urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2", document.Value(Of String)("_A"))
        Assert.Equal("urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2", document.Value(Of String)("_B"))
        Dim inv = document("Invoice")(0)
        Assert.Equal("2026-12-14", CStr(inv.SelectToken("IssueDate[0]._")))
        Assert.Equal("09:30:00Z", CStr(inv.SelectToken("IssueTime[0]._")))
        Assert.Equal("BRN", CStr(inv.SelectToken("AccountingSupplierParty[0].Party[0].PartyIdentification[1].ID[0].schemeID")))
        Assert.Equal("201901234567", CStr(inv.SelectToken("AccountingSupplierParty[0].Party[0].PartyIdentification[1].ID[0]._")))
        Assert.Equal("202001234568", CStr(inv.SelectToken("AccountingCustomerParty[0].Party[0].PartyIdentification[1].ID[0]._")))
        Assert.Equal("202101234569", CStr(inv.SelectToken("Delivery[0].DeliveryParty[0].PartyIdentification[1].ID[0]._")))
        ' The full sample invoice has four supplier identifications, while the sparse INV-1002 has
        ' only two.
        Assert.Equal(4, inv.SelectToken("AccountingSupplierParty[0].Party[0].PartyIdentification").Count())
        For Each section In {"InvoicePeriod", "BillingReference", "Delivery", "PaymentMeans", "PaymentTerms", "PrepaidPayment", "TaxTotal", "LegalMonetaryTotal", "TaxExchangeRate"}
            Assert.NotNull(inv(section))
        Next
        Assert.Equal({"CustomsImportForm", "FreeTradeAgreement", "K2", ""}, inv("AdditionalDocumentReference").Select(Function(d) CStr(d.SelectToken("DocumentType[0]._"))))
        Assert.Equal({False, True}, inv("AllowanceCharge").Select(Function(a) CBool(a.SelectToken("ChargeIndicator[0]._"))))
        Assert.Equal({"1", "2"}, inv("InvoiceLine").Select(Function(l) CStr(l.SelectToken("ID[0]._"))))
        ' Cloud_InsertToken clears the Token table before adding, so one row means the pass stored
        ' its token once.
        Assert.Equal(1, Cloud.Data.Tables("Token").Rows.Count)
        Assert.Equal(CStr(Api.Accepted.Single().Value("longId")), row("LongID"))
        Assert.Contains("""status"":""Valid""", row("DocDetails"))
        ' ImageFile is set only when the cloud service received image bytes and wrote them, so an
        ' existing file proves the QR image was sent.
        Assert.True(File.Exists(row("ImageFile")))
        ' The local QR\<uuid>.jpg, relative to the working directory, is gone once the document
        ' data is stored; the next test shows it staying when storing fails.
        Assert.False(File.Exists(Path.Combine("QR", row("UUID") & ".jpg")))
    End Sub

    <Fact>
    Public Sub QrFileIsKeptWhenTheCloudFindsNoInvoiceForTheDocument()
        ' The pass runs on its own thread so the test can change the row between the status update
        ' and the document-data call. This relies on the pass waiting before it asks for the
        ' details.
        Dim pass As New Threading.Thread(AddressOf Program.Func_SendInvoice)
        pass.Start()
        Dim row = Invoice("INV-1001")
        ' UUID is filled by Cloud_UpdateSubmitStatus_Invoice; polling every 50 ms catches it
        ' before the details request.
        Do While IsDBNull(row("UUID"))
            Threading.Thread.Sleep(50)
        Loop
        Dim uuid As String = row("UUID")
        ' Cloud_UpdateDocData_Invoice matches rows by UUID, so after this rename it finds no row
        ' and answers "0".
        row("UUID") = "moved"
        pass.Join()

        Assert.True(IsDBNull(row("LongID")))
        Assert.True(File.Exists(Path.Combine("QR", uuid & ".jpg")))
    End Sub

    <Fact>
    Public Sub QrFailureIsLoggedAndNoDocumentDataStored()
        ' Putting a plain file where the QR folder would be makes writing the QR image fail;
        ' Finally removes the file even when the pass throws.
        If Directory.Exists("QR") Then Directory.Delete("QR", True)
        File.WriteAllText("QR", "")
        Dim errorsBefore = ErrorLog()
        Try
            Program.Func_SendInvoice()
        Finally
            File.Delete("QR")
        End Try

        Assert.Equal("202", Invoice("INV-1001")("StatusCode"))
        Assert.True(IsDBNull(Invoice("INV-1001")("LongID")))
        ' Only the error-log text added by this pass is searched.
        Assert.Contains(" : Func_GetDocumentDetails - ", ErrorLog().Substring(errorsBefore.Length))
    End Sub

    <Fact>
    Public Sub SecondInvoiceReusesTheStoredTokenAndLeavesItsEmptyPartsOut()
        ' The first pass stores the token in the cloud service. The second receives it back from
        ' Cloud_GetInvoiceData, where it is still unexpired, and reuses it, so TaxApi counts one
        ' token request.
        Program.Func_SendInvoice()
        Program.Func_SendInvoice()

        Assert.Equal(1, Api.TokenRequests)
        Assert.Equal("202", Invoice("INV-1002")("StatusCode"))
        Dim inv = Submitted("INV-1002")("Invoice")(0)
        For Each section In {"AdditionalDocumentReference", "Delivery", "PaymentMeans", "PaymentTerms", "PrepaidPayment", "AllowanceCharge"}
            Assert.Null(inv(section))
        Next
        Assert.Null(inv.SelectToken("AccountingSupplierParty[0].AdditionalAccountID"))
        Assert.Equal(2, inv.SelectToken("AccountingSupplierParty[0].Party[0].PartyIdentification").Count())
        ' StartDate is still sent, as an empty string, while whole empty sections are left out.
        Assert.Equal("", CStr(inv.SelectToken("InvoicePeriod[0].StartDate[0]._")))
    End Sub

    <Fact>
    Public Sub RejectedSubmissionRecordsItsStatusCodeAndBody()
        ' After the first pass, TaxApi remembers INV-1001 in Accepted; clearing StatusCode makes
        ' the invoice pending again, so the second pass resubmits it and TaxApi answers 422 for
        ' the duplicate internalId.
        Program.Func_SendInvoice()
        Invoice("INV-1001")("StatusCode") = DBNull.Value

        Program.Func_SendInvoice()

        Dim row = Invoice("INV-1001")
        Assert.Equal("422", row("StatusCode"))
        Assert.Contains("""statusCode"":422", row("StatusContent"))
        Assert.Contains("Duplicate", row("StatusContent"))
        ' On a rejection the pass writes the failure body as StatusContent and an empty UUID.
        Assert.Equal("", row("UUID"))
    End Sub

    <Fact>
    Public Sub WrongCredentialsSubmitNothingAndLogTheRefusal()
        ' The secret is a shared field that outlives this test, so Finally puts it back even when
        ' the pass throws.
        Dim secret = Module1._clientSecret
        Module1._clientSecret = "wrong"
        Try
            Program.Func_SendInvoice()
        Finally
            Module1._clientSecret = secret
        End Try

        ' IssueToken counts the request before it checks the credentials; the 400 answer stops the
        ' pass before any submission or token storage.
        Assert.Equal(1, Api.TokenRequests)
        Assert.Equal(0, Api.Submissions)
        Assert.True(IsDBNull(Invoice("INV-1001")("StatusCode")))
        Assert.Equal(0, Cloud.Data.Tables("Token").Rows.Count)
        Assert.Contains("LoginAsTaxpayerSystem - {""error"":""invalid_client""}", ErrorLog())
    End Sub

    <Fact>
    Public Sub EmptyQueuePostsNothing()
        ' With every row marked 202, the "StatusCode IS NULL" select in Cloud_GetInvoiceData finds
        ' nothing, so the pass must request no token, post nothing and log no error.
        For Each row As DataRow In Cloud.Data.Tables("Invoice").Rows
            row("StatusCode") = "202"
        Next
        Dim errorsBefore = ErrorLog()

        Program.Func_SendInvoice()

        Assert.Equal(0, Api.TokenRequests)
        Assert.Equal(0, Api.Submissions)
        Assert.Equal(errorsBefore, ErrorLog())
    End Sub

    <Fact>
    Public Sub ConsoleProgramPollsAndSendsOneInvoiceAPass()
        ' Runs the built executable under mono as its own process in the test output folder, so it
        ' reads the same config and reaches the same listeners.
        Dim program = Process.Start(New ProcessStartInfo("mono", "DataSync.exe") With {.UseShellExecute = False, .WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory})
        Try
            Dim waited = Stopwatch.StartNew()
            ' Waits until the second invoice has been sent, which needs at least two polling
            ' passes, but gives up after 60 s so that a hung program fails the assertions instead
            ' of blocking the run.
            Do While IsDBNull(Invoice("INV-1002")("StatusCode")) AndAlso waited.Elapsed.TotalSeconds < 60
                Threading.Thread.Sleep(200)
            Loop
        Finally
            program.Kill()
        End Try

        Assert.Equal("202", Invoice("INV-1001")("StatusCode"))
        Assert.Equal("202", Invoice("INV-1002")("StatusCode"))
        ' Both passes were served by one token, the first pass having stored it in the cloud
        ' service.
        Assert.Equal(1, Api.TokenRequests)
        Dim events = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Log", "Event_Log_" & Date.Now.ToString("yyyyMMdd") & ".txt"))
        Assert.Contains(" : Auto Program Start", events)
    End Sub

    <Fact>
    Public Sub ClientAsyncFormsSendTheSameOperations()
        ' Calls the cloud service directly through the generated async client; .Result blocks
        ' until each reply arrives.
        Dim client As New CloudAPI.Service1Client
        Assert.Equal("1", client.Cloud_InsertTokenAsync("T1", 3600, "Bearer", "InvoicingAPI").Result.Tables(0).Rows(0)("strResultCode"))
        ' Tables come back in the order Invoice, InvoiceLine, Token, so table 2 holds the "T1"
        ' token inserted just before, which expires after 3600 s.
        Dim data = client.Cloud_GetInvoiceDataAsync().Result
        Assert.Equal("INV-1001", data.Tables(0).Rows(0)("H_E_InvoiceNumber"))
        Assert.Equal("T1", data.Tables(2).Rows(0)("Token_AccessToken"))
        ' Order matters: the status update sets UUID to "U1", and the document-data call that
        ' follows finds the row by that UUID.
        Assert.Equal("1", client.Cloud_UpdateSubmitStatus_InvoiceAsync("S1", "U1", "INV-1001", "202", "{}").Result.Tables(0).Rows(0)("strResultCode"))
        Assert.Equal("1", client.Cloud_UpdateDocData_InvoiceAsync("S1", "U1", "L1", "{}", {1, 2}).Result.Tables(0).Rows(0)("strResultCode"))
        Assert.Equal("L1", Invoice("INV-1001")("LongID"))
    End Sub

    ''' <summary>
    ''' Reaches Service1's OnStart and OnStop from outside, so the service can run inside the test
    ''' process without a service controller.
    ''' </summary>
    Private Class StartableService
        Inherits Service1
        Public Sub Start()
            OnStart(Nothing)
        End Sub
        Public Sub Halt()
            OnStop()
        End Sub
    End Class

    <Fact>
    Public Sub ServiceSendsOnItsTicksUntilStopped()
        Dim eventsBefore = ReadLog("Event_Log_{0}.txt")
        Dim service As New StartableService
        service.Start()
        Dim waited = Stopwatch.StartNew()
        ' Waits up to 30 s for the service's timer to send the first invoice, then stops it.
        Do While IsDBNull(Invoice("INV-1001")("StatusCode")) AndAlso waited.Elapsed.TotalSeconds < 30
            Threading.Thread.Sleep(200)
        Loop
        service.Halt()

        Assert.Equal("202", Invoice("INV-1001")("StatusCode"))
        ' Past the rest of the pass (its 5 s wait for the details) and one more 10 s interval.
        Threading.Thread.Sleep(17000)
        ' INV-1002 still pending after the wait shows no tick sent anything after the stop.
        Assert.True(IsDBNull(Invoice("INV-1002")("StatusCode")))
        Dim events = ReadLog("Event_Log_{0}.txt").Substring(eventsBefore.Length)
        Assert.Contains(" : Services Start", events)
        Assert.Contains(" : Services Stop", events)
        service.Dispose()
    End Sub

End Class

''' <summary>
''' Runs mono's installutil to install and then uninstall DataSync.exe, and expects exit code 0 and
''' the installer's OnCommitted or OnAfterUninstall text in the output.
''' </summary>
Public Class ProjectInstallerTests

    <Fact>
    Public Sub InstallUtilRunsTheInstallerOnTheExecutable()
        For Each arguments In {"/usr/lib/mono/4.5/installutil.exe DataSync.exe", "/usr/lib/mono/4.5/installutil.exe /u DataSync.exe"}
            Dim tool = Process.Start(New ProcessStartInfo("mono", arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory})
            ' Standard output is read to its end before WaitForExit, so the tool cannot block on a
            ' full output pipe.
            Dim output = tool.StandardOutput.ReadToEnd()
            tool.WaitForExit()
            Assert.Equal(0, tool.ExitCode)
            Assert.Contains(If(arguments.Contains(" /u "), "OnAfterUninstall", "OnCommitted"), output)
        Next
    End Sub

End Class
