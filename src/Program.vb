Imports RestSharp
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.ServiceModel
Imports System.IO
Imports System.ComponentModel
Imports System.Net
Imports System.Threading
Imports Net.Codecrete.QrCodeGenerator
Imports DataSync.Net.Codecrete.QrCodeGenerator
Imports System.Text
Imports System.Security.Cryptography
Imports eInvoice

''' <summary>
''' Polls a cloud service for pending invoice data and submits each invoice to a REST tax API as a
''' hashed, Base64-encoded JSON document. Main hands control to a loop that calls Func_SendInvoice
''' and then sleeps, until an exception escapes that loop. Func_SendInvoice reads header, line and
''' token tables from one DataSet, takes a bearer token from table 2 or from LoginAsTaxpayerSystem,
''' and fills the document tree through the Set_ builders, each returning a one-item list or
''' Nothing. After a 202 reply it writes the status back and calls Func_GetDocumentDetails, which
''' turns the long ID into a verification link and a QR image for the service.
''' </summary>
Module Program
    Private WithEvents myTimer As New System.Timers.Timer()
    ''' <summary>
    ''' Polling runs directly on the main thread, with no timer or worker thread involved, so the
    ''' process stays alive exactly as long as RunFunction_2 keeps looping. When that method
    ''' returns, whether after an escaped exception or any other exit, Main returns straight after
    ''' it and the process ends with nothing else left running.
    ''' </summary>
    Sub Main(args As String())
        SaveEventLogFile("Auto Program Start", "")
        RunFunction_2()
    End Sub
    ''' <summary>
    ''' The Try encloses the whole loop rather than a single pass. A failing invoice is handled
    ''' inside Func_SendInvoice and polling carries on, but anything thrown by the call itself or by
    ''' the sleep leaves the loop for good. The only trace of such a stop is the exception message
    ''' followed by the stop entry.
    ''' </summary>
    Private Sub RunFunction_2()
        SaveEventLogFile("Timer 1 Start", "")

        Dim intCnt As Integer
        Dim intMaxRetry As Integer

        intCnt = 0
        intMaxRetry = 20
        Try

            'start
            Do Until intCnt = intMaxRetry
                ' Func_SendInvoice catches its own exceptions, so one failing invoice does not end
                ' this loop. Each pass sends at most one invoice.
                Func_SendInvoice()
                ' _Duration is taken as milliseconds. -1 sleeps forever, and any other negative
                ' value throws, which ends polling through the catch below.
                Threading.Thread.Sleep(_Duration)
            Loop

        Catch ex As Exception
            ' Reaching this catch ends polling. Main returns once the stop entry is logged.
            SaveEventLogFile(ex.Message, "")
        End Try

        ' Placed after the Try block, so the stop entry is written on the exception path as well
        ' as on any other exit from the loop. In both cases it is the last entry this module
        ' writes before Main returns.
        SaveEventLogFile("Timer 1 Stop", "")

    End Sub
    ''' <summary>
    ''' Submits one pending invoice per call. It fetches the data, gets or reuses a token, builds
    ''' the UBL JSON, hashes and encodes it, posts it, and records the outcome. On acceptance it
    ''' also fetches the details and stores the QR. Exceptions are logged and never rethrown.
    ''' </summary>
    Friend Sub Func_SendInvoice()
        ' One service client is created per pass. It serves the data fetch at the start and the
        ' single status-update call made on whichever response branch runs. LoginAsTaxpayerSystem
        ' and Func_GetDocumentDetails each create their own client for their calls, so no client
        ' object is shared between methods.
        Dim Obj_Service = New CloudAPI.Service1Client

        Dim strMethodLog As String
        Dim strURL As String

        ' Prefix for every log entry written from this method, so each entry can be traced back to
        ' it. Some handlers append extra text after the prefix, such as "strSubmissionUid:" in the
        ' handler around the status update and details lookup.
        strMethodLog = "Func_SendInvoice - "
        strURL = ""

        ' Assigned only inside the header-row check below and read only inside the second,
        ' identical check. By the time the token is used, one of the two token paths has therefore
        ' run and set it, possibly to Nothing when the login failed.
        Dim Obj_TaxpayerSystem As TaxpayerSystem
        Try
            ' The empty DataSet is replaced by the service result straight away. Only the returned
            ' object is used from here on, and a Nothing result is handled by the check that
            ' follows.
            Dim Obj_DS = New DataSet

            ' The data set is read by table index. Table 0 is the invoice header, and only its
            ' first row is used. Table 1 holds the line items, and table 2 a stored access token.
            ' Each pass therefore submits at most one invoice.
            Obj_DS = Obj_Service.Cloud_GetInvoiceData
            ' The three tables are read by index, with no check on how many the DataSet holds.
            ' With fewer than three, the first read of table 2 throws IndexOutOfRangeException.
            ' That lands in the outer catch, which writes only to the error log, and the pass ends
            ' with no invoice attempted.
            If Obj_DS IsNot Nothing Then
                ' An empty header table skips both the token step and the whole submission. A pass
                ' with nothing pending therefore makes no login and no HTTP call at all, and the
                ' empty Else further down records nothing for it.
                If Obj_DS.Tables(0).Rows.Count > 0 Then

                    ' An empty token table triggers a fresh login. Otherwise the stored token is
                    ' reused, and expires_in is copied but never compared with a clock here.
                    If Obj_DS.Tables(2).Rows.Count = 0 Then
                        ' LoginAsTaxpayerSystem returns Nothing on any failure. Building the
                        ' Bearer header then throws on access_token, and this invoice's catch logs
                        ' the exception.
                        Obj_TaxpayerSystem = LoginAsTaxpayerSystem()
                    Else
                        ' The stored token columns are read outside the invoice's own Try. A
                        ' DBNull in any of them throws InvalidCastException on the conversion to
                        ' String. The outer catch then logs it to the error log only, and no
                        ' invoice is attempted on that pass.
                        Dim _access_token As String = Obj_DS.Tables(2).Rows(0).Item("Token_AccessToken")
                        ' The column value is converted to Integer here, so a null or text that is
                        ' not numeric throws. The result is the same as a null string column: the
                        ' pass ends in the outer catch before any invoice column is read.
                        Dim _expires_in As Integer = Obj_DS.Tables(2).Rows(0).Item("Token_ExpiresIn")
                        Dim _token_type As String = Obj_DS.Tables(2).Rows(0).Item("Token_Type")
                        Dim _scope As String = Obj_DS.Tables(2).Rows(0).Item("Token_Scope")


                        ' A TaxpayerSystem is filled field by field from the four stored columns.
                        ' It has the same type that LoginAsTaxpayerSystem returns, so the code
                        ' after this point handles both token sources identically and cannot tell
                        ' which one was used.
                        Dim p As TaxpayerSystem = New TaxpayerSystem()

                        p.access_token = _access_token
                        p.expires_in = _expires_in
                        p.token_type = _token_type
                        p.scope = _scope

                        Obj_TaxpayerSystem = p
                    End If
                End If

                'INV - H.1 (Populate e-Invoice data here) 
                If Obj_DS.Tables(0).Rows.Count > 0 Then
                    ' Declared ahead of the inner Try so they stay in scope for the whole
                    ' submission. strINVNo is set first and identifies the invoice in every later
                    ' step, including the status update on either response branch.
                    Dim strINVNo As String
                    Dim strINVEDITION As String
                    Dim strINVType As String
                    ' Everything from the first invoice column read to the status update runs
                    ' inside this Try. A failure anywhere in one invoice is logged to both the
                    ' error and transaction logs, every step after the failing one is skipped, and
                    ' the pass ends without rethrowing.
                    Try
                        'API Parameters
                        strINVNo = Obj_DS.Tables(0).Rows(0).Item("H_E_InvoiceNumber")
                        ' The version text does double duty. It builds the versioned API path and
                        ' also fills listVersionID on InvoiceTypeCode, so the path and the
                        ' document always name the same version.
                        strINVEDITION = Obj_DS.Tables(0).Rows(0).Item("H_E_InvoiceVersion")
                        strINVType = Obj_DS.Tables(0).Rows(0).Item("H_E_InvoiceType")

                        ' The API version comes from the invoice's version column, so "1.1" gives
                        ' "api/v1.1/documentsubmissions". The path has no leading slash, so
                        ' _apiBaseUrl has to end with "/".
                        strURL = "api/v" + strINVEDITION + "/documentsubmissions"

                        ' Read through an implicit conversion to String and reshaped just below.
                        ' The reshaping relies entirely on "/" separators in that text, and
                        ' nothing checks the column's type or layout first.
                        Dim strIssueDate As String = Obj_DS.Tables(0).Rows(0).Item("H_E_InvoiceDate")

                        ' Expects day/month/year text and turns "dd/MM/yyyy" into "yyyy-MM-dd".
                        ' Fewer than three parts throws IndexOutOfRangeException and the invoice
                        ' is skipped. No range or digit checks are made.
                        Dim Ref_IssueDate() As String = Split(strIssueDate, "/")

                        Dim strIssueDate_Final As String = ""
                        ' Joins the parts in reverse order with "-" between them, so parts "d",
                        ' "m" and "y" give "y-m-d". Any parts after the third are dropped, and
                        ' one-digit parts are not padded, so a one-digit day stays one digit in
                        ' the output.
                        strIssueDate_Final = Ref_IssueDate(2) + "-" + Ref_IssueDate(1) + "-" + Ref_IssueDate(0)

                        ' The "Z" suffix declares the time as UTC, but the column value is
                        ' appended unchanged, without any time-zone conversion.
                        Dim strIssueTime As String = Obj_DS.Tables(0).Rows(0).Item("H_E_InvoiceTime") & "Z"
                        ' Both values are copied before the tree is built. InvoiceTypeCode takes
                        ' the type column as its value and the version column as its listVersionID
                        ' attribute, which is the same version text that chose the API path.
                        Dim strInvoiceTypeCode = strINVType
                        Dim strInvoiceTypeCode_listVersionID = strINVEDITION

                        Dim _documentCurrencyCode As String = Obj_DS.Tables(0).Rows(0).Item("H_InvoiceCurCode")
                        ' The tax currency is not read from a column of its own; it is always a
                        ' copy of the document currency. Every currencyID attribute in the
                        ' document, on header and line amounts alike, ends up with this same code.
                        Dim _taxCurrencyCode As String = _documentCurrencyCode

                        ' Starts empty so that a null frequency column leaves every billing-period
                        ' field empty instead of aborting the invoice. The non-empty test below
                        ' then decides whether the period columns are read at all.
                        Dim strBI_FrequencyBilling As String = ""

                        ' Optional header columns are read only after an IsDBNull check, because
                        ' converting DBNull to String throws. Columns read without that check must
                        ' not be null, or the whole invoice is abandoned in this method's catch.
                        If IsDBNull(Obj_DS.Tables(0).Rows(0).Item("H_FrequencyBilling")) = False Then
                            strBI_FrequencyBilling = Obj_DS.Tables(0).Rows(0).Item("H_FrequencyBilling")
                        End If
                        Dim strBI_BillingPeriodStartDate As String = ""
                        Dim strBI_BillingPeriodEndDate As String = ""
                        Dim strBI_BillingPeriodDesc As String = ""

                        ' The billing-period columns are read only when a frequency is present,
                        ' and then without a DBNull check. The period description is the frequency
                        ' text itself.
                        If strBI_FrequencyBilling <> "" Then

                            strBI_BillingPeriodStartDate = Obj_DS.Tables(0).Rows(0).Item("H_BillingPeriodStartDate") '(optional field)
                            strBI_BillingPeriodEndDate = Obj_DS.Tables(0).Rows(0).Item("H_BillingPeriodEndDate") '(optional field)
                            strBI_BillingPeriodDesc = Obj_DS.Tables(0).Rows(0).Item("H_FrequencyBilling") '(optional field)

                        End If

                        ' Defaults to "" so that BillingReference below can always be built. The
                        ' value ends up as the ID of the single AdditionalDocumentReference nested
                        ' inside that reference.
                        Dim strH_BillRefNo As String = "" '(optional field)
                        If IsDBNull(Obj_DS.Tables(0).Rows(0).Item("H_BillRefNo")) = False Then
                            strH_BillRefNo = Obj_DS.Tables(0).Rows(0).Item("H_BillRefNo") '(optional field)
                        End If

                        ' _Root is the outer request envelope that is posted to the API. The
                        ' invoice tree itself is built separately in _root2 and reaches the
                        ' envelope only as Base64 text plus its hash, never as nested JSON.
                        Dim _Root As New Invoice.Root
                        Dim list_Document As New List(Of Invoice.Document)

                        ' The only document in the envelope. It receives its format, codeNumber,
                        ' hash and Base64 payload in separate steps, and all four are set before
                        ' the envelope is serialized. The hash and payload come last, after the
                        ' invoice tree is complete.
                        Dim _Document As New Invoice.Document

                        ' The envelope declares the payload format as JSON, which matches how the
                        ' tree is serialized before it is encoded.
                        _Document.format = "JSON"

                        ' codeNumber carries the invoice number that is also written as the
                        ' invoice ID. On acceptance, the response returns it as invoiceCodeNumber.
                        _Document.codeNumber = strINVNo

                        Dim _DocumentInvoice As New DocumentInvoice
                        ' This tree is what gets serialized, hashed and encoded. Anything attached
                        ' to it after the two serialization calls would be missing from the
                        ' submitted bytes and from the hash, so every section is filled before
                        ' those calls.
                        Dim _root2 As New DocumentInvoice.Root

                        _root2._D = Module1._rootD
                        _root2._A = Module1._rootA
                        _root2._B = Module1._rootB

                        ' Receives exactly one Invoice, added only after every section below has
                        ' been filled. The JSON therefore always holds a one-element Invoice
                        ' array.
                        Dim _CustomInvoice As New List(Of DocumentInvoice.Invoice)
                        Dim _Invoice As New DocumentInvoice.Invoice

                        ' Each element is a one-item list holding an object whose P__P carries the
                        ' value. The same list-of-one wrapping repeats for every field in this
                        ' method and in the Set_ builders, which is why most values below take
                        ' three steps: list, object, assignment.
                        Dim lst_InvID As New List(Of Invoice_Initial_ID.ID)
                        Dim InvID_01 As New Invoice_Initial_ID.ID
                        InvID_01.P__P = strINVNo
                        lst_InvID.Add(InvID_01)
                        _Invoice.ID = lst_InvID

                        ' Receives the reshaped date. Any failure of the split above has already
                        ' abandoned the invoice before this point, so the element never holds the
                        ' raw column text.
                        Dim lst_IssueDate As New List(Of DocumentInvoice.IssueDate)
                        Dim IssueDate_01 As New DocumentInvoice.IssueDate
                        IssueDate_01.P__P = strIssueDate_Final
                        lst_IssueDate.Add(IssueDate_01)
                        _Invoice.IssueDate = lst_IssueDate

                        ' The issue time element holds the column text with the appended "Z"
                        ' exactly as built above, with no further reformatting.
                        Dim lst_IssueTime As New List(Of DocumentInvoice.IssueTime)
                        Dim IssueTime_01 As New DocumentInvoice.IssueTime
                        IssueTime_01.P__P = strIssueTime
                        lst_IssueTime.Add(IssueTime_01)
                        _Invoice.IssueTime = lst_IssueTime

                        'InvoiceTypeCode
                        Dim lst_InvoiceTypeCode As New List(Of DocumentInvoice.InvoiceTypeCode)
                        Dim InvoiceTypeCode_01 As New DocumentInvoice.InvoiceTypeCode
                        InvoiceTypeCode_01.P__P = strInvoiceTypeCode
                        InvoiceTypeCode_01.listVersionID = strInvoiceTypeCode_listVersionID
                        lst_InvoiceTypeCode.Add(InvoiceTypeCode_01)
                        _Invoice.InvoiceTypeCode = lst_InvoiceTypeCode

                        ' Document and tax currency are written as two separate elements holding
                        ' the same code. The tax element reads _taxCurrencyCode, which is the copy
                        ' taken from the document currency above.
                        Dim lst_DocumentCurrencyCode As New List(Of DocumentInvoice.DocumentCurrencyCode)
                        Dim DocumentCurrencyCode_01 As New DocumentInvoice.DocumentCurrencyCode
                        DocumentCurrencyCode_01.P__P = _documentCurrencyCode
                        lst_DocumentCurrencyCode.Add(DocumentCurrencyCode_01)
                        _Invoice.DocumentCurrencyCode = lst_DocumentCurrencyCode

                        Dim lst_TaxCurrencyCode As New List(Of DocumentInvoice.TaxCurrencyCode)
                        Dim TaxCurrencyCode_01 As New DocumentInvoice.TaxCurrencyCode
                        TaxCurrencyCode_01.P__P = _taxCurrencyCode
                        lst_TaxCurrencyCode.Add(TaxCurrencyCode_01)
                        _Invoice.TaxCurrencyCode = lst_TaxCurrencyCode

                        ' InvoicePeriod is always added. With no frequency, its start, end and
                        ' description are "", and the null-skipping serializer still writes them.
                        Dim lst_InvoicePeriod As New List(Of DocumentInvoice.InvoicePeriod)
                        Dim InvoicePeriod_01 As New DocumentInvoice.InvoicePeriod
                        Dim lst_StartDate As New List(Of DocumentInvoice.StartDate)
                        Dim lst_EndDate As New List(Of DocumentInvoice.EndDate)
                        Dim lst_PeriodDescription As New List(Of DocumentInvoice.Description)
                        Dim StartDate_01 As New DocumentInvoice.StartDate
                        StartDate_01.P__P = strBI_BillingPeriodStartDate
                        lst_StartDate.Add(StartDate_01)
                        Dim EndDate_01 As New DocumentInvoice.EndDate
                        EndDate_01.P__P = strBI_BillingPeriodEndDate
                        lst_EndDate.Add(EndDate_01)
                        Dim PeriodDescription_01 As New DocumentInvoice.Description
                        PeriodDescription_01.P__P = strBI_BillingPeriodDesc
                        lst_PeriodDescription.Add(PeriodDescription_01)
                        InvoicePeriod_01.StartDate = lst_StartDate
                        InvoicePeriod_01.EndDate = lst_EndDate
                        InvoicePeriod_01.Description = lst_PeriodDescription
                        lst_InvoicePeriod.Add(InvoicePeriod_01)
                        _Invoice.InvoicePeriod = lst_InvoicePeriod

                        ' BillingReference is always emitted. It holds the bill reference plus the
                        ' original document's number and UUID, and each is "" when its column is
                        ' null.
                        Dim _BillingReferenceList As New List(Of Invoice_BillingReference.BillingReference)
                        ' Exactly one BillingReference, holding one AdditionalDocumentReference
                        ' and one InvoiceDocumentReference, is written for every invoice. The
                        ' shape of this section never changes with the data; only its three text
                        ' values do.
                        Dim _BillingReference As New Invoice_BillingReference.BillingReference
                        Dim _AdditionalDocumentReference As New List(Of Invoice_BillingReference.AdditionalDocumentReference)

                        Dim _AdditionalDocumentRefe As New Invoice_BillingReference.AdditionalDocumentReference

                        Dim _IDX As New List(Of Invoice_BillingReference.ID)
                        Dim _ID As New Invoice_BillingReference.ID
                        _ID.P__P = strH_BillRefNo
                        _IDX.Add(_ID)
                        _AdditionalDocumentRefe.ID = _IDX
                        _AdditionalDocumentReference.Add(_AdditionalDocumentRefe)


                        _BillingReference.AdditionalDocumentReference = _AdditionalDocumentReference


                        ' Inferred as String from its initializer. Unlike most header reads, this
                        ' column and the UUID column below are checked for DBNull first, so either
                        ' one may be null without aborting the invoice. A null simply gives "" in
                        ' the output.
                        Dim strOriginalDocNo = ""
                        If IsDBNull(Obj_DS.Tables(0).Rows(0).Item("H_OriginalDocNo")) = False Then
                            strOriginalDocNo = Obj_DS.Tables(0).Rows(0).Item("H_OriginalDocNo")
                        End If

                        Dim strOriginalDocUUID = ""
                        If IsDBNull(Obj_DS.Tables(0).Rows(0).Item("H_OriginalDocUUID")) = False Then
                            strOriginalDocUUID = Obj_DS.Tables(0).Rows(0).Item("H_OriginalDocUUID")
                        End If

                        ' The original document's number goes in an ID child and its UUID in a
                        ' UUID child of the same InvoiceDocumentReference. Each is wrapped in a
                        ' one-item list like every other value.
                        Dim _parent As New List(Of Invoice_BillingReference.InvoiceDocumentReference)

                        Dim _father_ As New Invoice_BillingReference.InvoiceDocumentReference
                        Dim id_F As New List(Of Invoice_BillingReference.ID)
                        Dim uuid_F As New List(Of Invoice_BillingReference.UUID)
                        Dim grandchild_1 As New Invoice_BillingReference.ID
                        Dim grandchild_2 As New Invoice_BillingReference.UUID

                        grandchild_1.P__P = strOriginalDocNo
                        grandchild_2.P__P = strOriginalDocUUID

                        id_F.Add(grandchild_1)
                        uuid_F.Add(grandchild_2)

                        _father_.ID = id_F
                        _father_.UUID = uuid_F
                        _parent.Add(_father_)

                        _BillingReference.InvoiceDocumentReference = _parent

                        _BillingReferenceList.Add(_BillingReference)
                        _Invoice.BillingReference = _BillingReferenceList

                        ' The four columns read in this stretch decide whether
                        ' AdditionalDocumentReference is written at all. Each is checked for
                        ' DBNull and defaults to "", so none of them can abort the invoice.
                        Dim strH_CustomForm1to9RefNo As String = ""
                        Dim strH_FTAInfo As String = "" 'FreeTradeAgreement
                        If IsDBNull(Obj_DS.Tables(0).Rows(0).Item("H_CustomForm1to9RefNo")) = False Then
                            strH_CustomForm1to9RefNo = Obj_DS.Tables(0).Rows(0).Item("H_CustomForm1to9RefNo")
                        End If

                        ' Fixed DocumentType text for the customs form entry. Only that entry's
                        ' reference number comes from the data.
                        Dim strCustomFormVal As String = "CustomsImportForm" 'Custom Form 1 to 9

                        If IsDBNull(Obj_DS.Tables(0).Rows(0).Item("H_FTAInfo")) = False Then
                            strH_FTAInfo = Obj_DS.Tables(0).Rows(0).Item("H_FTAInfo")
                        End If

                        ' Fixed ID and DocumentType for the free trade agreement entry. The
                        ' H_FTAInfo text becomes its DocumentDescription, which makes it the only
                        ' entry in this list that carries a description.
                        Dim strFtaVal2 As String = "FTA" 'Free Trade Agreement
                        Dim strFtaVal2_Desc As String = "FreeTradeAgreement"
                        Dim strH_CustomForm2 As String = ""
                        ' Fixed DocumentType for the second customs form entry. That entry takes
                        ' the H_CustomForm2 value as its ID.
                        Dim strCustomForm2Val As String = "K2"

                        If IsDBNull(Obj_DS.Tables(0).Rows(0).Item("H_CustomForm2")) = False Then
                            strH_CustomForm2 = Obj_DS.Tables(0).Rows(0).Item("H_CustomForm2")
                        End If

                        Dim strH_Incoterms As String = ""
                        Dim strIncoterms As String = ""

                        If IsDBNull(Obj_DS.Tables(0).Rows(0).Item("H_Incoterms")) = False Then
                            strH_Incoterms = Obj_DS.Tables(0).Rows(0).Item("H_Incoterms")
                        End If

                        ' When all four values are "", the property is never assigned, stays
                        ' Nothing and is dropped by the null-skipping serializer. Otherwise
                        ' entries are added in a fixed order: customs form, FTA, second customs
                        ' form, Incoterms. Each is added only for its own non-empty value, so the
                        ' JSON order never depends on the data.
                        If strH_CustomForm1to9RefNo <> "" Or strH_FTAInfo <> "" Or strH_CustomForm2 <> "" Or strH_Incoterms <> "" Then
                            Dim addDocList As New List(Of DocumentInvoice.AdditionalDocumentReference)
                            'additionalDocumentReference
                            Dim _addCustomForm As DocumentInvoice.AdditionalDocumentReference
                            Dim _addFTA As DocumentInvoice.AdditionalDocumentReference
                            Dim _addCustomForm2 As DocumentInvoice.AdditionalDocumentReference

                            ' The customs form entry carries the reference number as its ID and
                            ' the fixed form text as its DocumentType, with no description
                            ' attached.
                            If strH_CustomForm1to9RefNo <> "" Then
                                _addCustomForm = New DocumentInvoice.AdditionalDocumentReference
                                Dim bld_ID As New List(Of Invoice_Initial_ID.ID)
                                Dim bld_ID101 As New Invoice_Initial_ID.ID
                                Dim bld_Type2 As New List(Of DocumentInvoice.DocumentType)
                                Dim bld_Type101 As DocumentInvoice.DocumentType
                                Dim addDocDesc As New List(Of DocumentInvoice.DocumentDescription)

                                bld_ID101.P__P = strH_CustomForm1to9RefNo
                                bld_ID.Add(bld_ID101)

                                bld_Type101 = New DocumentInvoice.DocumentType()
                                bld_Type101.P__P = strCustomFormVal
                                bld_Type2.Add(bld_Type101)

                                _addCustomForm.ID = bld_ID
                                _addCustomForm.DocumentType = bld_Type2
                                addDocList.Add(_addCustomForm)
                            End If

                            If strH_FTAInfo <> "" Then
                                _addFTA = New DocumentInvoice.AdditionalDocumentReference
                                Dim bld_ID As New List(Of Invoice_Initial_ID.ID)
                                Dim bld_ID101 As New Invoice_Initial_ID.ID
                                Dim bld_Type2 As New List(Of DocumentInvoice.DocumentType)
                                Dim bld_Type101 As DocumentInvoice.DocumentType
                                Dim addDocDesc As New List(Of DocumentInvoice.DocumentDescription)
                                Dim addDocDesc01 As New DocumentInvoice.DocumentDescription

                                bld_ID101.P__P = strFtaVal2
                                bld_ID.Add(bld_ID101)

                                bld_Type101 = New DocumentInvoice.DocumentType()
                                bld_Type101.P__P = strFtaVal2_Desc
                                bld_Type2.Add(bld_Type101)

                                addDocDesc01.P__P = strH_FTAInfo
                                addDocDesc.Add(addDocDesc01)

                                _addFTA.ID = bld_ID
                                _addFTA.DocumentType = bld_Type2
                                _addFTA.DocumentDescription = addDocDesc
                                addDocList.Add(_addFTA)
                            End If

                            ' Built like the first customs form entry, with the column value as
                            ' ID, the fixed text as DocumentType and no description.
                            If strH_CustomForm2 <> "" Then
                                _addCustomForm2 = New DocumentInvoice.AdditionalDocumentReference
                                Dim bld_ID As New List(Of Invoice_Initial_ID.ID)
                                Dim bld_Type3 As New List(Of DocumentInvoice.DocumentType)
                                Dim addDocDesc As New List(Of DocumentInvoice.DocumentDescription)
                                Dim bld_ID103 As New Invoice_Initial_ID.ID
                                Dim bld_Type103 As DocumentInvoice.DocumentType

                                bld_ID103.P__P = strH_CustomForm2
                                bld_ID.Add(bld_ID103)

                                bld_Type103 = New DocumentInvoice.DocumentType()
                                bld_Type103.P__P = strCustomForm2Val
                                bld_Type3.Add(bld_Type103)

                                _addCustomForm2.ID = bld_ID
                                _addCustomForm2.DocumentType = bld_Type3
                                addDocList.Add(_addCustomForm2)
                            End If

                            If strH_Incoterms <> "" Then
                                Dim _PMadditionalDocumentReference As New DocumentInvoice.AdditionalDocumentReference
                                Dim bld_ID123 As New List(Of Invoice_Initial_ID.ID)
                                Dim bld_Type3123 As New List(Of DocumentInvoice.DocumentType)
                                Dim addPMDesc As New List(Of DocumentInvoice.DocumentDescription)
                                Dim bld_ID1234 As New Invoice_Initial_ID.ID
                                Dim bld_Type1234 As DocumentInvoice.DocumentType


                                bld_ID1234.P__P = strH_Incoterms
                                bld_ID123.Add(bld_ID1234)

                                bld_Type1234 = New DocumentInvoice.DocumentType
                                bld_Type1234.P__P = strIncoterms
                                bld_Type3123.Add(bld_Type1234)

                                _PMadditionalDocumentReference.ID = bld_ID123
                                _PMadditionalDocumentReference.DocumentType = bld_Type3123
                                addDocList.Add(_PMadditionalDocumentReference)
                            End If

                            ' Assigned once, after all four checks. The list holds between one and
                            ' four entries, as many as there were non-empty values, in the order
                            ' they were tested.
                            _Invoice.AdditionalDocumentReference = addDocList

                        End If

                        'INV - H.4 AccountingSupplierParty
                        Dim strAASP_ID_SST As String = Obj_DS.Tables(0).Rows(0).Item("H_CertifiedExporterAuthNo")
                        ' The certified exporter number becomes the supplier's
                        ' AdditionalAccountID, with this fixed text as schemeAgencyName. The
                        ' builder writes that element only for a non-empty number. The column
                        ' above is read without a DBNull check, though, so a null there still
                        ' aborts the whole invoice.
                        Dim strAASP_ID_SSTScheme As String = "CertEX"
                        ' The MSIC code and its description become the IndustryClassificationCode
                        ' value and its name attribute. Unlike the account ID, the builder writes
                        ' this element even when both texts are empty.
                        Dim strSupplierMSIC As String = Obj_DS.Tables(0).Rows(0).Item("SupplierMSIC")
                        Dim strSupplierBusinessActivityDesc As String = Obj_DS.Tables(0).Rows(0).Item("SupplierBusinessActivityDesc")
                        Dim strSupplier_ID_TIN As String = Obj_DS.Tables(0).Rows(0).Item("SupplierTIN")
                        Dim strSupplier_ID_TIN_schemeID As String = "TIN"
                        Dim strSch_ID As String = Obj_DS.Tables(0).Rows(0).Item("SupplierID")

                        ' SupplierID is "scheme:value": "X:123" gives schemeID "X" and value
                        ' "123". A value without ":" throws on index 1. With extra colons only the
                        ' first two parts are used, so "X:1:2" gives value "1".
                        Dim Ref_sch_ID() As String = Split(strSch_ID, ":")

                        ' Index 1 is the value and index 0 the scheme, and the supplier builder
                        ' takes them in that order, value first. "X:123" is therefore written as
                        ' ID "123" with schemeID "X".
                        Dim strSch_IDValue As String = Ref_sch_ID(1)
                        Dim strSch_IDSchemeId As String = Ref_sch_ID(0)
                        ' Address, contact and name columns are all read without DBNull checks.
                        ' Each of them must hold a value, even an empty one, for the invoice to go
                        ' out at all.
                        Dim strCityName As String = Obj_DS.Tables(0).Rows(0).Item("SupplierCity")
                        Dim strPostalZone As String = Obj_DS.Tables(0).Rows(0).Item("SupplierPostal")
                        Dim strCountrySubEntityCode As String = Obj_DS.Tables(0).Rows(0).Item("SupplierState")
                        Dim strAddressLine1 As String = Obj_DS.Tables(0).Rows(0).Item("SupplierAddress0")
                        Dim strAddressLine2 As String = Obj_DS.Tables(0).Rows(0).Item("SupplierAddress1")
                        Dim strAddressLine3 As String = Obj_DS.Tables(0).Rows(0).Item("SupplierAddress2")
                        Dim strCountry_IdentificationCode As String = Obj_DS.Tables(0).Rows(0).Item("SupplierCountry")
                        ' Fixed list identifiers for the country code. The buyer and shipping
                        ' blocks declare their own copies with the same text, so changing one of
                        ' them leaves the others as they were.
                        Dim strCountry_listID As String = "ISO3166-1" '(compulsory field) - update variable
                        Dim strCountry_listAgencyID As String = "6" '(compulsory field)
                        Dim strRegName As String = Obj_DS.Tables(0).Rows(0).Item("SupplierName")
                        Dim strTelephone As String = Obj_DS.Tables(0).Rows(0).Item("SupplierContactNo")
                        Dim strEmail As String = Obj_DS.Tables(0).Rows(0).Item("SupplierEmail")

                        ' The SST and tourism tax numbers are read without DBNull checks. An empty
                        ' value leaves out its PartyIdentification entry, while a null aborts the
                        ' invoice before the builder is reached.
                        Dim strSupplierSST As String = Obj_DS.Tables(0).Rows(0).Item("SupplierSST")
                        Dim strSSTScheme As String = "SST"
                        Dim strSupplierTTX As String = Obj_DS.Tables(0).Rows(0).Item("SupplierTourismTax") '(take from database)
                        Dim strTTXScheme As String = "TTX"

                        ' Each Set_ builder catches its own exceptions and returns Nothing.
                        ' Because nulls are ignored on serialization, a failed section disappears
                        ' from the document while the invoice is still submitted.
                        _Invoice.AccountingSupplierParty = Set_AccountingSupplierParty(strAASP_ID_SST, strAASP_ID_SSTScheme, strSupplierMSIC, strSupplierBusinessActivityDesc, strSupplier_ID_TIN, strSupplier_ID_TIN_schemeID, strSch_IDValue, strSch_IDSchemeId, strCityName, strPostalZone, strCountrySubEntityCode, strAddressLine1, strAddressLine2, strAddressLine3, strCountry_IdentificationCode, strCountry_listID, strCountry_listAgencyID, strRegName, strTelephone, strEmail, strSupplierSST, strSSTScheme, strSupplierTTX, strTTXScheme)

                        'INV - H.5 AccountingCustomerParty
                        Dim strBuyer_ID_TIN As String = Obj_DS.Tables(0).Rows(0).Item("BuyerTIN")
                        ' The buyer TIN scheme is fixed text. Only the number comes from the data,
                        ' and the builder always writes it, even when it is empty.
                        Dim strTINScheme As String = "TIN"
                        Dim strBuyerRegId As String = Obj_DS.Tables(0).Rows(0).Item("BuyerID")

                        ' Same "scheme:value" split for the buyer, with the same exception when
                        ' the colon is missing.
                        Dim Ref_Buyer_ID() As String = Split(strBuyerRegId, ":")

                        Dim strBuyerRegValue As String = Ref_Buyer_ID(1)
                        Dim strBuyerRegScheme As String = Ref_Buyer_ID(0)
                        ' As for the supplier, each buyer address and contact column is read
                        ' without a DBNull check, so a null in any of them abandons the invoice.
                        Dim strBuyerCityName As String = Obj_DS.Tables(0).Rows(0).Item("BuyerCity")
                        Dim strBuyerPostalZone As String = Obj_DS.Tables(0).Rows(0).Item("BuyerPostal")
                        Dim strBuyerCountrySubEntityCode As String = Obj_DS.Tables(0).Rows(0).Item("BuyerState")
                        Dim strBuyerAddrLine1 As String = Obj_DS.Tables(0).Rows(0).Item("BuyerAddress0")
                        Dim strBuyerAddrLine2 As String = Obj_DS.Tables(0).Rows(0).Item("BuyerAddress1")
                        Dim strBuyerAddrLine3 As String = Obj_DS.Tables(0).Rows(0).Item("BuyerAddress2")
                        Dim strBuyerCountryID_Code As String = Obj_DS.Tables(0).Rows(0).Item("BuyerCountry")
                        Dim strBuyerListID As String = "ISO3166-1" '(compulsory field)
                        Dim strBuyerAgencyID As String = "6" '(compulsory field)
                        Dim strBuyerRegName As String = Obj_DS.Tables(0).Rows(0).Item("BuyerName")
                        Dim strBuyerTelephone As String = Obj_DS.Tables(0).Rows(0).Item("BuyerContactNo")
                        Dim strBuyerEmail As String = Obj_DS.Tables(0).Rows(0).Item("BuyerEmail")

                        ' An empty buyer SST leaves that identification out. The buyer builder
                        ' takes no tourism tax or exporter arguments, so those identifiers exist
                        ' for the supplier only.
                        Dim strBuyers_SST As String = Obj_DS.Tables(0).Rows(0).Item("BuyerSST")
                        Dim strBuyersTaxRegNo_SSTScheme As String = "SST"

                        ' Unlike the supplier call, this one passes no industry classification or
                        ' additional account ID, so the buyer party carries neither element.
                        _Invoice.AccountingCustomerParty = Set_AccountingCustomerParty(strBuyer_ID_TIN, strTINScheme, strBuyerRegValue, strBuyerRegScheme, strBuyerCityName, strBuyerPostalZone, strBuyerCountrySubEntityCode, strBuyerAddrLine1, strBuyerAddrLine2, strBuyerAddrLine3, strBuyerCountryID_Code, strBuyerListID, strBuyerAgencyID, strBuyerRegName, strBuyerTelephone, strBuyerEmail, strBuyers_SST, strBuyersTaxRegNo_SSTScheme)

                        ' Defaults to "" so a null shipping name simply skips the Delivery block
                        ' below. Delivery then stays Nothing and is left out of the JSON.
                        Dim strShippingName As String = ""
                        If IsDBNull(Obj_DS.Tables(0).Rows(0).Item("H_ShippingName")) = False Then
                            strShippingName = Obj_DS.Tables(0).Rows(0).Item("H_ShippingName")
                        End If

                        ' Delivery is added only when a shipping name is present. The shipping
                        ' columns read inside this block must then be non-null.
                        If strShippingName <> "" Then

                            ' Once a shipping name is present, every shipping column here is read
                            ' without DBNull checks. The shipping ID also has to contain ":" for
                            ' the split below, or the invoice is abandoned.
                            Dim strSpGSTID_TIN As String = Obj_DS.Tables(0).Rows(0).Item("H_ShippingTIN")
                            Dim strSpGSTID_TINScheme As String = "TIN"
                            ' The unsplit text, colon included, is also passed to Set_Delivery as
                            ' the shipment ID. "X:123" is therefore written twice: split into
                            ' scheme "X" and value "123" for the party, and whole for the
                            ' shipment.
                            Dim strSpGSTRegNo As String = Obj_DS.Tables(0).Rows(0).Item("H_ShippingID")
                            Dim Ref_Shipping_ID() As String = Split(strSpGSTRegNo, ":")

                            Dim strSpGSTIDvalue As String = Ref_Shipping_ID(1)
                            Dim strSpGSTIDscheme As String = Ref_Shipping_ID(0)
                            Dim strSpGSTCityName As String = Obj_DS.Tables(0).Rows(0).Item("H_ShippingCity")
                            Dim strSpGSTPostalZone As String = Obj_DS.Tables(0).Rows(0).Item("H_ShippingPostal")
                            Dim strSpGSTCountrySubEntity As String = Obj_DS.Tables(0).Rows(0).Item("H_ShippingState")
                            Dim strSpGSTCAddrLine1 As String = Obj_DS.Tables(0).Rows(0).Item("H_ShippingAddress0")
                            Dim strSpGSTAddrLine2 As String = Obj_DS.Tables(0).Rows(0).Item("H_ShippingAddress1")
                            Dim strSpGSTAddrLine3 As String = Obj_DS.Tables(0).Rows(0).Item("H_ShippingAddress2")
                            Dim strSpGSTCntrycode As String = Obj_DS.Tables(0).Rows(0).Item("H_ShippingCountry")
                            Dim strSpGSTCntryListID As String = "ISO3166-1" '(compulsory field)
                            Dim strSpGSTCntryAgenyID As String = "6" '(compulsory field)
                            ' These are fixed values. The shipment always carries a charge flagged
                            ' "true", with reason "Service charge" and amount "0" in the document
                            ' currency.
                            Dim strSupplySpCharge As String = "true" '(optional field)
                            Dim strSpSCReason As String = "Service charge" '(optional field)
                            Dim strSpSCAmount As String = "0" '(optional field)
                            Dim strSpSCAmtCurr As String = _documentCurrencyCode

                            ' The shipping name is passed as the delivery party's registration
                            ' name. The fixed charge values above fill the shipment's single
                            ' freight allowance charge.
                            _Invoice.Delivery = Set_Delivery(strSpGSTID_TIN, strSpGSTID_TINScheme, strSpGSTIDvalue, strSpGSTIDscheme, strSpGSTCityName, strSpGSTPostalZone, strSpGSTCountrySubEntity, strSpGSTCAddrLine1, strSpGSTAddrLine2, strSpGSTAddrLine3, strSpGSTCntrycode, strSpGSTCntryListID, strSpGSTCntryAgenyID, strShippingName, strSpGSTRegNo, strSupplySpCharge, strSpSCReason, strSpSCAmount, strSpSCAmtCurr)

                        End If

                        Dim strH_PaymentType As String = Obj_DS.Tables(0).Rows(0).Item("H_PaymentMode")
                        Dim strH_SupplierBankAc As String = Obj_DS.Tables(0).Rows(0).Item("H_SupplierBankAc")

                        ' PaymentMeans is added only for a non-empty payment mode. The bank
                        ' account is attached even when it is "". A null payment mode or bank
                        ' account throws before this check.
                        If strH_PaymentType <> "" Then
                            _Invoice.PaymentMeans = Set_PaymentMeans(strH_PaymentType, strH_SupplierBankAc)
                        End If


                        ' Read without a DBNull check. An empty value leaves PaymentTerms out of
                        ' the JSON, while a null aborts the invoice; otherwise the whole text
                        ' becomes one note.
                        Dim strH_PaymentTerms As String = Obj_DS.Tables(0).Rows(0).Item("H_paymentterms")

                        If strH_PaymentTerms <> "" Then
                            _Invoice.PaymentTerms = Set_PaymentTerms(strH_PaymentTerms)
                        End If


                        ' The prepaid payment ID reuses the payment-mode column that also feeds
                        ' PaymentMeans.
                        Dim strPrepaidPaymentID As String = Obj_DS.Tables(0).Rows(0).Item("H_PaymentMode")
                        ' The amount is compared as text just below, so it is formatted only after
                        ' that check. This column has no DBNull check either, and a null aborts
                        ' the invoice.
                        Dim strPaidAmount As String = Obj_DS.Tables(0).Rows(0).Item("H_PrePaymentAmount")
                        Dim strCurrency As String = _documentCurrencyCode


                        ' Both start as "" so that a null date or time is written as an empty
                        ' element inside PrepaidPayment instead of aborting the invoice.
                        Dim strPaidDate As String = ""
                        Dim strPaidTime1 As String = ""

                        If Not IsDBNull(Obj_DS.Tables(0).Rows(0).Item("H_PrePaymentDate")) Then
                            strPaidDate = Obj_DS.Tables(0).Rows(0).Item("H_PrePaymentDate")
                        End If

                        If Not IsDBNull(Obj_DS.Tables(0).Rows(0).Item("H_PrePaymentTime")) Then
                            strPaidTime1 = Obj_DS.Tables(0).Rows(0).Item("H_PrePaymentTime")
                        End If

                        ' The check is on text: only a value that converts to exactly "0" skips
                        ' the block. A value such as "0.00" still produces a prepaid payment
                        ' entry.
                        If strPaidAmount <> "0" Then
                            ' FormatNumber with -1 digits takes the number of decimals and the
                            ' decimal separator from the machine's regional settings.
                            ' TriState.False turns off digit grouping. Under en-US settings 1234.5
                            ' gives "1234.50", so the amount text depends on the host's regional
                            ' settings.
                            strPaidAmount = FormatNumber(strPaidAmount, -1, TriState.UseDefault, TriState.UseDefault, TriState.False)
                            _Invoice.PrepaidPayment = Set_PrepaidPayment(strPrepaidPaymentID, strPaidAmount, strCurrency, strPaidDate, strPaidTime1)
                        End If

                        ' The discount entry is flagged "false" and the charge entry "true". These
                        ' fixed flags and reasons pair with the two total columns read next, and
                        ' Set_AllowanceCharge adds each pair only for a non-zero amount.
                        Dim strChargeIndicatorDisc As String = "false"
                        Dim strARDisc As String = "Discount"
                        ' Kept as raw column text here. Set_AllowanceCharge compares it with "0"
                        ' before formatting it, and LegalMonetaryTotal formats the same column on
                        ' its own.
                        Dim strAmountDisc As String = Obj_DS.Tables(0).Rows(0).Item("H_TotalDiscountValue")
                        Dim strCurrencyDisc As String = _documentCurrencyCode

                        Dim strChargeIndicator As String = "true"
                        Dim strAR As String = "Other charges"
                        Dim strAmount As String = Obj_DS.Tables(0).Rows(0).Item("H_TotalChargeAmount")
                        Dim strCurrencyCharge As String = _documentCurrencyCode

                        ' The call is skipped only when both totals are exactly "0". Inside, each
                        ' entry is added only for its own non-zero amount, so a discount-only
                        ' invoice gets a single entry.
                        If strAmountDisc <> "0" Or strAmount <> "0" Then

                            _Invoice.AllowanceCharge = Set_AllowanceCharge(strChargeIndicatorDisc, strARDisc, strAmountDisc, strCurrencyDisc, strChargeIndicator, strAR, strAmount, strCurrencyCharge)
                        End If

                        ' The same tax column fills both the invoice tax amount and the single
                        ' subtotal's tax amount. All tax is reported under one category taken from
                        ' H_TaxType.
                        Dim strTaxAmount As String = FormatNumber(Obj_DS.Tables(0).Rows(0).Item("H_TotalTaxAmount"), -1, TriState.UseDefault, TriState.UseDefault, TriState.False)
                        Dim strTaxAmountCurrency As String = _documentCurrencyCode
                        Dim strSubTaxableAmount As String = FormatNumber(Obj_DS.Tables(0).Rows(0).Item("H_TotalExcludingTax"), -1, TriState.UseDefault, TriState.UseDefault, TriState.False)
                        Dim strSubTaxableAmountCurrency As String = _documentCurrencyCode
                        Dim strSubTotalTaxAmount As String = FormatNumber(Obj_DS.Tables(0).Rows(0).Item("H_TotalTaxAmount"), -1, TriState.UseDefault, TriState.UseDefault, TriState.False)
                        Dim strSubTotalTaxAmountCurrency As String = _documentCurrencyCode
                        ' The header's single tax category ID. Line items carry their own category
                        ' from LI_TaxType, and nothing checks a line category against this one.
                        Dim strTaxCategoryID As String = Obj_DS.Tables(0).Rows(0).Item("H_TaxType")
                        ' The tax scheme ID is the fixed "OTH", with schemeID and schemeAgencyID
                        ' attributes. The line-level tax below uses the same three constants.
                        Dim strTaxScheme As String = "OTH" '(compulsory field)
                        Dim strTaxSchemeID As String = "UN/ECE 5153" '(compulsory field)
                        Dim strTaxSchemeAgencyID As String = "6" '(compulsory field)

                        ' Set_TaxTotal builds one TaxTotal with one TaxSubtotal from these values,
                        ' so the header never splits tax across several categories.
                        _Invoice.TaxTotal = Set_TaxTotal(strTaxAmount, strTaxAmountCurrency, strSubTaxableAmount, strSubTaxableAmountCurrency, strSubTotalTaxAmount, strSubTotalTaxAmountCurrency, strTaxCategoryID, strTaxScheme, strTaxSchemeID, strTaxSchemeAgencyID)

                        ' H.9 LEGAL MONETARY TOTAL
                        Dim strLineExtensionAmount As String = FormatNumber(Obj_DS.Tables(0).Rows(0).Item("H_TotalNetAmount"), -1, TriState.UseDefault, TriState.UseDefault, TriState.False)
                        Dim strTaxExclusiveAmount As String = FormatNumber(Obj_DS.Tables(0).Rows(0).Item("H_TotalExcludingTax"), -1, TriState.UseDefault, TriState.UseDefault, TriState.False)
                        Dim strTaxInclusiveAmount As String = FormatNumber(Obj_DS.Tables(0).Rows(0).Item("H_TotalIncludingTax"), -1, TriState.UseDefault, TriState.UseDefault, TriState.False)
                        ' The discount and charge totals come from the same columns as the header
                        ' AllowanceCharge entries. They are written here even when those entries
                        ' were skipped because the raw amount was "0".
                        Dim strAllowanceTotalAmount As String = FormatNumber(Obj_DS.Tables(0).Rows(0).Item("H_TotalDiscountValue"), -1, TriState.UseDefault, TriState.UseDefault, TriState.False)

                        Dim strChargeTotalAmount As String = FormatNumber(Obj_DS.Tables(0).Rows(0).Item("H_TotalChargeAmount"), -1, TriState.UseDefault, TriState.UseDefault, TriState.False)
                        Dim strPayableRoundAmount As String = FormatNumber(Obj_DS.Tables(0).Rows(0).Item("H_RoundingAmount"), -1, TriState.UseDefault, TriState.UseDefault, TriState.False)
                        ' The payable amount comes straight from its column. Nothing here sums the
                        ' other totals or compares them with it.
                        Dim strPayableAmount As String = FormatNumber(Obj_DS.Tables(0).Rows(0).Item("H_TotalPayableAmount"), -1, TriState.UseDefault, TriState.UseDefault, TriState.False)

                        Dim strLineExtensionAmountCurr As String = _documentCurrencyCode
                        Dim strTaxExclusiveAmountCurr As String = _documentCurrencyCode
                        Dim strTaxInclusiveAmountCurr As String = _documentCurrencyCode
                        Dim strAllowanceTotalAmountCurr As String = _documentCurrencyCode
                        Dim strChargeTotalAmountCurr As String = _documentCurrencyCode
                        Dim strPayableRoundAmountCurr As String = _documentCurrencyCode
                        Dim strPayableAmountCurr As String = _documentCurrencyCode


                        _Invoice.LegalMonetaryTotal = Set_LegalMonetaryTotal(strLineExtensionAmount, strTaxExclusiveAmount, strTaxInclusiveAmount, strAllowanceTotalAmount, strChargeTotalAmount, strPayableRoundAmount, strPayableAmount, strLineExtensionAmountCurr, strTaxExclusiveAmountCurr, strTaxInclusiveAmountCurr, strAllowanceTotalAmountCurr, strChargeTotalAmountCurr, strPayableRoundAmountCurr, strPayableAmountCurr)

                        'H.10 INVOICE LINE (ITEM DETAILS)
                        Dim InvoiceLine As New List(Of DocumentInvoice.InvoiceLine)
                        ' Declared once outside the loop and reassigned on every row. Each line
                        ' added to the list is a separate object returned by Set_InvoiceLine.
                        Dim item As DocumentInvoice.InvoiceLine
                        ' Table 1 holds the line items. The header row stays in table 0, and
                        ' several line fields, such as each amount's currency, are still read from
                        ' it inside the loop.
                        Dim tbl = Obj_DS.Tables(1)

                        ' One InvoiceLine is built per row of table 1, in row order. An empty
                        ' table gives an empty list, which is still serialized as [].
                        For r As Integer = 0 To tbl.Rows.Count - 1
                            item = New DocumentInvoice.InvoiceLine

                            'I.1 LINE NUMBER (AUTO GENERATED) 
                            Dim strILineID As String = tbl.Rows(r).Item("TorsaVex_LineNo") '(Only in running number) (must be unique per document, starting from 1 – for first line item.) Dynamic value for every row in line item. (compulsory field)

                            'I.3 QUANTITY 
                            Dim strIQuantity As String = tbl.Rows(r).Item("LI_Quantity") ' dynamic value from backend 
                            ' Line values are read from the row without DBNull checks and passed
                            ' on as text with no FormatNumber call. Their layout is whatever the
                            ' conversion to String gives, unlike the formatted header totals.
                            Dim strQuantityCode As String = tbl.Rows(r).Item("LI_UOM") '(compulsory field)
                            ' The line amount is taken from LI_SubTotal as it stands. Nothing here
                            ' recomputes it from the quantity and unit price.
                            Dim strLESubTotal As String = tbl.Rows(r).Item("LI_SubTotal")
                            ' Line amounts carry the header currency; each line reads it again
                            ' from the header row.
                            Dim strLESubTotalCurr As String = Obj_DS.Tables(0).Rows(0).Item("H_InvoiceCurCode")

                            'I.13 Allowance Charge Item
                            'chargeIndicator (take from total amount) (optional field)
                            Dim strLineCIBoolean As String = "true"
                            ' Every line gets a charge entry flagged "true" with this fixed
                            ' reason. Only its amount and rate come from the row, and the entry is
                            ' written even when both are zero.
                            Dim strLineCIReason As String = "Other Charge"
                            Dim strLECAmt As String = tbl.Rows(r).Item("LI_ChargeAmount") '(take from total amount) (optional field)
                            Dim strLECAmtCurrency As String = Obj_DS.Tables(0).Rows(0).Item("H_InvoiceCurCode")
                            Dim strLECMtp As String = tbl.Rows(r).Item("LI_ChargeRate")  'dynamic value from backend (optional field)

                            ' The discount entry is flagged "false". It is passed to
                            ' Set_InvoiceLine before the charge, which is also the order the two
                            ' entries take in the line's AllowanceCharge list.
                            Dim strLineCIBoolean2 As String = "false"
                            Dim strLineCIReason2 As String = "Discount"
                            Dim strLECAmt2 As String = tbl.Rows(r).Item("LI_DiscountAmount")
                            Dim strLECAmtCurrency2 As String = Obj_DS.Tables(0).Rows(0).Item("H_InvoiceCurCode")
                            Dim strLECMtp2 As String = tbl.Rows(r).Item("LI_DiscountRate")  '(optional field)

                            'I.14 TaxTotal
                            'taxAmount (compulsory field)

                            Dim strSubTaxAmount As String = tbl.Rows(r).Item("LI_TaxAmount")
                            Dim strSubTaxAmountCurr As String = _documentCurrencyCode

                            'taxableAmount (compulsory field)
                            Dim strSubTaxableAmount2 As String = tbl.Rows(r).Item("LI_TotalExcludingTax")
                            ' The taxable amount's currency is read again from the header column,
                            ' which gives the same code as _documentCurrencyCode.
                            Dim strSubTaxableAmountCurr2 As String = Obj_DS.Tables(0).Rows(0).Item("H_InvoiceCurCode")

                            ' The same LI_TaxAmount fills both the line's tax total and its single
                            ' subtotal, so the two agree on every line.
                            Dim strSubTaxAmount2 As String = tbl.Rows(r).Item("LI_TaxAmount")
                            Dim strSubTaxAmountCurr2 As String = _documentCurrencyCode
                            ' Each line's tax category and rate come from its own row, separate
                            ' from the header's single category, and are written unchanged.
                            Dim strSubTaxCatID As String = tbl.Rows(r).Item("LI_TaxType")
                            Dim strSubPercent As String = tbl.Rows(r).Item("LI_TaxRate")
                            Dim strSubTaxScheme As String = "OTH" '(compulsory field)
                            Dim strSubTaxSchemeID As String = "UN/ECE 5153" '(compulsory field)
                            Dim strSubTaxSchemeAgencyID As String = "6"  '(compulsory field)
                            Dim strSubTaxExemptionReason As String = "" '(optional field)


                            ' Each line has two classifications: the tariff code under list ID
                            ' "PTC" and the product classification under "CLASS". Set_InvoiceLine
                            ' writes both, even when a code is empty.
                            Dim strItemClassificationCode_1 As String = tbl.Rows(r).Item("LI_ProductTariffCode")
                            Dim strItemClassificationCodeListID_1 As String = "PTC" '(compulsory field) - update variable
                            Dim strItemClassificationCode_Class As String = tbl.Rows(r).Item("LI_ProductClassification")
                            Dim strItemClassificationCodeListID_Class As String = "CLASS" '(multi purpose field)

                            ' Description, origin country and unit price come from the row. The
                            ' price's currency, like that of every other line amount, is taken
                            ' from the header.
                            Dim strItemDesc As String = tbl.Rows(r).Item("LI_ProductDescription")
                            Dim strIdentificationCode As String = tbl.Rows(r).Item("LI_CountryOrigin")
                            Dim strPA As String = tbl.Rows(r).Item("LI_UnitPrice")
                            Dim strPACurrency As String = Obj_DS.Tables(0).Rows(0).Item("H_InvoiceCurCode")
                            ' The item price extension amount is the constant "0" on every line,
                            ' in the header currency.
                            Dim strAmtPE As String = "0"
                            Dim strAmtPECurrency As String = Obj_DS.Tables(0).Rows(0).Item("H_InvoiceCurCode")

                            'INV - I.18 InvoiceLine - ItemPriceExtension - Amount
                            'amount (compulsory field)
                            item = Set_InvoiceLine(strILineID,
                                                   strIQuantity, strQuantityCode, strLESubTotal, strLESubTotalCurr,
                                                   strLineCIBoolean2, strLineCIReason2, strLECAmt2, strLECAmtCurrency2, strLECMtp2,
                                                   strLineCIBoolean, strLineCIReason, strLECAmt, strLECAmtCurrency, strLECMtp,
                                                   strSubTaxAmount, strSubTaxAmountCurr, strSubTaxableAmount2, strSubTaxableAmountCurr2, strSubTaxAmount2, strSubTaxAmountCurr2, strSubTaxCatID, strSubPercent, strSubTaxScheme, strSubTaxSchemeID, strSubTaxSchemeAgencyID, strSubTaxExemptionReason, strItemClassificationCode_1, strItemClassificationCodeListID_1, strItemClassificationCode_Class, strItemClassificationCodeListID_Class, strItemDesc, strIdentificationCode, strPA, strPACurrency, strAmtPE, strAmtPECurrency)

                            ' Set_InvoiceLine returns Nothing on failure. NullValueHandling only
                            ' affects properties, not list items, so such a line appears as null
                            ' inside the InvoiceLine array.
                            InvoiceLine.Add(item)
                        Next

                        ' Attached after the loop. The list holds one entry per row, including a
                        ' null entry for any line whose builder failed.
                        _Invoice.InvoiceLine = InvoiceLine

                        ' One exchange rate entry per invoice, with the document currency as
                        ' source. It is attached after the lines and is part of the hashed text
                        ' like every other section.
                        Dim _TaxExchangeRate As New List(Of DocumentInvoice.TaxExchangeRate)
                        Dim _TaxExchangeRate00 As New DocumentInvoice.TaxExchangeRate
                        Dim SourceCurrencyCodeList1 As New List(Of DocumentInvoice.SourceCurrencyCode)
                        Dim TargetCurrencyCodeList2 As New List(Of DocumentInvoice.TargetCurrencyCode)
                        Dim CalculationRateList3 As New List(Of DocumentInvoice.CalculationRate)
                        Dim SourceCurrencyCode01 As New DocumentInvoice.SourceCurrencyCode
                        Dim TargetCurrencyCode02 As New DocumentInvoice.TargetCurrencyCode
                        Dim CalculationRate03 As New DocumentInvoice.CalculationRate

                        SourceCurrencyCode01.P__P = _documentCurrencyCode
                        SourceCurrencyCodeList1.Add(SourceCurrencyCode01)
                        ' The target currency is fixed to MYR and the rate comes from
                        ' H_ExchangeRate, read without a DBNull check. The block is written even
                        ' when the document currency is already MYR.
                        TargetCurrencyCode02.P__P = "MYR"
                        TargetCurrencyCodeList2.Add(TargetCurrencyCode02)
                        CalculationRate03.P__P = Obj_DS.Tables(0).Rows(0).Item("H_ExchangeRate")
                        CalculationRateList3.Add(CalculationRate03)

                        _TaxExchangeRate00.SourceCurrencyCode = SourceCurrencyCodeList1
                        _TaxExchangeRate00.TargetCurrencyCode = TargetCurrencyCodeList2
                        _TaxExchangeRate00.CalculationRate = CalculationRateList3

                        _TaxExchangeRate.Add(_TaxExchangeRate00)

                        _Invoice.TaxExchangeRate = _TaxExchangeRate

                        ' The finished invoice becomes the only item of the Invoice list, and that
                        ' list is attached to _root2 just before serialization.
                        _CustomInvoice.Add(_Invoice)
                        _root2.Invoice = _CustomInvoice


                        Dim strData As String
                        Dim strData2 As String

                        Dim js As New JsonSerializerSettings
                        ' Properties left as Nothing are left out of the JSON. Examples are
                        ' Delivery, PaymentMeans or AdditionalDocumentReference when their source
                        ' columns are blank. Empty strings are not Nothing, so fields set to ""
                        ' are still written with an empty value.
                        js.NullValueHandling = NullValueHandling.Ignore

                        ' The tree is serialized twice. The indented copy only goes to the
                        ' transaction log. The compact copy is the exact text that is hashed and
                        ' Base64-encoded. If settings change on one call and not the other, the
                        ' log no longer shows what was submitted.
                        strData = JsonConvert.SerializeObject(_root2, Formatting.Indented, js)
                        strData2 = JsonConvert.SerializeObject(_root2, Formatting.None, js)

                        ' A VB property cannot be named "_" on its own, so the value field is
                        ' declared as P__P and renamed in the JSON text afterwards. The
                        ' replacement is plain text over the whole string, so the same four
                        ' characters inside any data value are rewritten as well.
                        strData = Replace(strData, "P__P", "_")
                        ' Indented output uses the environment's newline, which is CR LF on
                        ' Windows. This line turns the logged copy into LF-only text.
                        strData = strData.Replace(vbCrLf, vbLf)

                        ' The rename and the line-ending change must be finished before hashing
                        ' and encoding. The documentHash matches the submitted document only when
                        ' both are computed from this final string.
                        strData2 = Replace(strData2, "P__P", "_")
                        strData2 = strData2.Replace(vbCrLf, vbLf)

                        ' Both copies are logged before hashing and sending, so the transaction
                        ' log holds the submitted text even when the HTTP call that follows fails.
                        SaveTransLogFile(strData, "")
                        SaveTransLogFile(strData2, "")

                        ' Hashes the UTF-8 bytes of the compact JSON and returns 64 lowercase hex
                        ' characters (32 bytes, two characters each). If hashing throws, an empty
                        ' string comes back, and the submission still goes out with that empty
                        ' hash.
                        Dim strSha256 As String = GetSha256FromString(strData2)

                        _Document.documentHash = strSha256

                        ' This encodes the same UTF-8 bytes that were hashed, so the hash and the
                        ' payload describe identical bytes. Base64 grows the size by 4/3: a
                        ' 3,000-byte document becomes 4,000 characters.
                        Dim strBase64 As String = Base64Encode(strData2)

                        _Document.document = strBase64

                        list_Document.Add(_Document)
                        ' The envelope's documents list holds exactly the one document built
                        ' above.
                        _Root.documents = list_Document

                        Dim strJsonAPI As String
                        ' The outer envelope uses default settings, so Nothing values here are
                        ' written as null. Only the inner document gets the null-skipping
                        ' settings.
                        strJsonAPI = JsonConvert.SerializeObject(_Root)


                        Dim client As RestClient
                        client = New RestClient(_apiBaseUrl + strURL)
                        ' -1 removes the client-side timeout. A server that never answers blocks
                        ' this polling thread, and every later invoice with it, for as long as the
                        ' call hangs.
                        client.Timeout = -1

                        Dim request As RestRequest
                        request = New RestRequest(Method.POST)

                        ' The scheme is always the literal "Bearer". The token_type read from the
                        ' store or from the login reply is not used to build this header.
                        request.AddHeader("Authorization", "Bearer " + Obj_TaxpayerSystem.access_token)
                        request.AddHeader("Content-Type", "application/json")

                        ' With a RequestBody parameter, RestSharp uses the name argument as the
                        ' body's content type. The JSON string is sent unchanged as the request
                        ' body.
                        request.AddParameter("application/json", strJsonAPI, ParameterType.RequestBody)

                        Dim response As IRestResponse
                        ' Execute blocks until a reply arrives or the transport fails. An HTTP
                        ' error status comes back inside the response object rather than as an
                        ' exception, so the status test below is the only handling such replies
                        ' get.
                        response = client.Execute(request)

                        ' Converting the HttpStatusCode enum to String yields its number, so
                        ' Accepted becomes "202". A call that got no response at all reports 0 and
                        ' takes the failure branch.
                        Dim strRtnCode As String = response.StatusCode
                        ' Kept raw for the status update, which receives the full response body
                        ' whichever branch runs.
                        Dim strRtnContent As String = response.Content


                        SaveTransLogFile(strRtnCode, "")
                        SaveTransLogFile(response.Content, "")


                        ' These start as "". They are filled only on the 202 branch, and only when
                        ' the reply carries a submission UID.
                        Dim strUuid As String = ""
                        Dim strLongId As String = ""
                        Dim strSubmissionUid As String = ""


                        Dim DS As New DataSet

                        ' Only 202 counts as accepted. Every other code, including other 2xx
                        ' codes, takes the failure branch, and its body is parsed as an error
                        ' object.
                        If strRtnCode = "202" Then
                            'Success
                            Dim Obj_Root As New Invoice_Success.Root

                            ' A 202 reply whose body is empty or not valid JSON fails here or on
                            ' the next line, before the nested Try. The invoice's catch logs it,
                            ' and no status update is made for the accepted submission.
                            Obj_Root = JsonConvert.DeserializeObject(Of Invoice_Success.Root)(response.Content)

                            strSubmissionUid = Obj_Root.submissionUid
                            ' Only the first accepted document is read, which matches the single
                            ' document placed in the documents list above. When submissionUid is
                            ' absent, the uuid and long ID stay "" and the details lookup below is
                            ' skipped.
                            If strSubmissionUid Is Nothing Then
                                strSubmissionUid = ""
                            Else
                                ' An empty or missing acceptedDocuments list throws here, also
                                ' before the nested Try. The exception reaches the invoice's
                                ' catch, and no status update is written.
                                strUuid = Obj_Root.acceptedDocuments(0).uuid
                                strLongId = Obj_Root.acceptedDocuments(0).invoiceCodeNumber
                            End If

                            Try

                                If strSubmissionUid Is Nothing Then
                                    strSubmissionUid = ""
                                End If

                                ' Status is written back before the details lookup, so the cloud
                                ' record reflects the submission even when the later lookup or QR
                                ' step fails. The returned result code and text are read but do
                                ' not change the flow.
                                DS = Obj_Service.Cloud_UpdateSubmitStatus_Invoice(strSubmissionUid, strUuid, strINVNo, strRtnCode, strRtnContent)

                                ' If the returned DataSet has no first table or row, this throws
                                ' into the nested catch. The status has already been sent by then,
                                ' but the details lookup and the QR step are skipped.
                                Dim strResultCode As String = DS.Tables(0).Rows(0).Item("strResultCode")
                                Dim strResultText As String = DS.Tables(0).Rows(0).Item("strResultText")

                                SaveTransLogFile(strMethodLog + "Update UUID to DB successful", "")

                                ' VB treats Nothing as "" in this comparison, so a uuid that is
                                ' absent from the reply also skips the lookup.
                                If strUuid <> "" Then
                                    ' Waits 5000 ms before asking for the document details. If the
                                    ' long ID in that response is still empty, no verification
                                    ' link or QR image is produced for this invoice.
                                    Threading.Thread.Sleep(5000)
                                    ' Passes the token used for the submission, so the details
                                    ' call needs no separate login and runs with the same
                                    ' credentials.
                                    Func_GetDocumentDetails(strUuid, Obj_TaxpayerSystem)
                                End If

                            Catch ex As Exception
                                SaveErrorLogFile(strMethodLog & "strSubmissionUid:" & ex.Message, "")
                                SaveTransLogFile(strMethodLog & "strSubmissionUid:" & ex.Message, "")
                            End Try
                        Else
                            Dim Obj_Root_Invalid As New Invoice_Invalid.Root

                            ' An empty body makes DeserializeObject return Nothing, and reading
                            ' statusCode then throws. The exception reaches this invoice's catch,
                            ' which only logs it, and the status update below does not run.
                            Obj_Root_Invalid = JsonConvert.DeserializeObject(Of Invoice_Invalid.Root)(response.Content)

                            Dim statusCode As String = Obj_Root_Invalid.statusCode
                            Dim message As String = Obj_Root_Invalid.message

                            'Status Update Backend
                            DS = Obj_Service.Cloud_UpdateSubmitStatus_Invoice(strSubmissionUid, strUuid, strINVNo, strRtnCode, strRtnContent)
                            ' On this branch strSubmissionUid and strUuid are still "". The update
                            ' therefore carries only the invoice number, the status code text and
                            ' the raw body.
                            Dim strResultCode As String = DS.Tables(0).Rows(0).Item("strResultCode")
                            Dim strResultText As String = DS.Tables(0).Rows(0).Item("strResultText")

                            SaveTransLogFile(strMethodLog + "Update status to DB successful", "")
                        End If

                    Catch ex As Exception
                        ' Logged to both the error and transaction logs. The method then returns
                        ' normally, so RunFunction_2 goes on to its sleep and the next pass.
                        SaveErrorLogFile(strMethodLog & ex.Message, "")
                        SaveTransLogFile(strMethodLog & ex.Message, "")
                    End Try

                Else
                    'No records found
                End If
            Else
                ' Only the transaction log records a Nothing DataSet; the error log gets no entry
                ' for this case.
                SaveTransLogFile(strMethodLog + "DS Nothing", "")
            End If


        Catch ex As Exception
            ' Failures outside the invoice's own Try, such as bad token columns or a missing
            ' table, arrive here and go to the error log only.
            SaveErrorLogFile(strMethodLog & ex.Message, "")
        End Try

    End Sub
    ''' <summary>
    ''' Builds the single supplier party. PartyIdentification is filled in a fixed order: TIN, then
    ''' registration, then SST and TTX, each only when non-empty. Any exception returns Nothing, and
    ''' the section then drops out of the document.
    ''' </summary>
    Private Function Set_AccountingSupplierParty(ByVal strAdditionalAccountID As String, ByVal strSchemeAgencyName As String, ByVal strParty_IndustryClassificationCode_ID As String, ByVal strParty_IndustryClassificationCode_Name As String, ByVal strTINNumber As String, ByVal strTINScheme As String, ByVal strRegNumber As String, ByVal strRegScheme As String, ByVal strCityName As String, ByVal strPostalZone As String, ByVal strCountrySubentityCode As String, ByVal strAddressLine1 As String, ByVal strAddressLine2 As String, ByVal strAddressLine3 As String, ByVal strCountry_IdentificationCode As String, ByVal strCountry_listID As String, ByVal strCountry_listAgencyID As String, ByVal strRegistrationName As String, ByVal strTelephone As String, ByVal strElectronicMail As String, ByVal strSSTNumber As String, ByVal strSSTScheme As String, ByVal strTTXNumber As String, ByVal strTTXScheme As String) As List(Of DocumentInvoice.AccountingSupplierParty)

        ' Holds one AccountingSupplierParty on success. On failure the catch returns Nothing, and
        ' whatever was built before the error is discarded.
        Dim lst_R_A_SP As New List(Of DocumentInvoice.AccountingSupplierParty)


        Try

            Dim R_A_SP_1 As New DocumentInvoice.AccountingSupplierParty
            Dim lst_Party As New List(Of DocumentInvoice.Party)


            'additional Account ID
            If strAdditionalAccountID <> "" Then
                ' Written only for a non-empty value, with schemeAgencyName taken from the second
                ' argument. Otherwise the property stays Nothing and is left out of the JSON.
                Dim lst_AdditionalAccountID As New List(Of DocumentInvoice.AdditionalAccountID)
                Dim AdditionalAccountID As New DocumentInvoice.AdditionalAccountID
                AdditionalAccountID.P__P = strAdditionalAccountID
                AdditionalAccountID.schemeAgencyName = strSchemeAgencyName
                lst_AdditionalAccountID.Add(AdditionalAccountID)
                R_A_SP_1.AdditionalAccountID = lst_AdditionalAccountID
            End If
            ' The single Party under the supplier. Every section below is attached to it before it
            ' is added to lst_Party, so a failure in any one section loses the whole party.
            Dim P0__A_SP As New DocumentInvoice.Party
            Dim lst_IndClassificationCode As New List(Of DocumentInvoice.IndustryClassificationCode)
            Dim lst_PA_1 As New List(Of DocumentInvoice.PartyIdentification)
            Dim lst_PostalAddress As New List(Of DocumentInvoice.PostalAddress)
            Dim lst_PLE As New List(Of DocumentInvoice.PartyLegalEntity)
            Dim lst_Contact As New List(Of DocumentInvoice.Contact)
            ' The industry classification is always written, with the code as value and the
            ' description as its name attribute, even when both are empty.
            Dim ICC As New DocumentInvoice.IndustryClassificationCode
            ICC.P__P = strParty_IndustryClassificationCode_ID
            ICC.name = strParty_IndustryClassificationCode_Name
            lst_IndClassificationCode.Add(ICC)
            'parent
            P0__A_SP.IndustryClassificationCode = lst_IndClassificationCode


            ' TIN and registration identifications are added without any test, so they are always
            ' the first two entries, TIN first. SST and TTX can only come after them.
            Dim P1__PARENT_Identification As New DocumentInvoice.PartyIdentification
            Dim P1__G_CHLD_ID As New List(Of DocumentInvoice.ID)
            'grandchild 1
            Dim ID_1 As New DocumentInvoice.ID
            ID_1.P__P = strTINNumber
            ID_1.schemeID = strTINScheme
            P1__G_CHLD_ID.Add(ID_1)
            P1__PARENT_Identification.ID = P1__G_CHLD_ID
            'parent
            lst_PA_1.Add(P1__PARENT_Identification)


            Dim P2__PARENT_Identification As New DocumentInvoice.PartyIdentification
            Dim P2__G_CHLD_ID As New List(Of DocumentInvoice.ID)
            'grandchild 2
            Dim ID_2 As New DocumentInvoice.ID
            ID_2.P__P = strRegNumber
            ID_2.schemeID = strRegScheme
            P2__G_CHLD_ID.Add(ID_2)
            P2__PARENT_Identification.ID = P2__G_CHLD_ID
            'parent
            lst_PA_1.Add(P2__PARENT_Identification)


            'parent SST - not mandatory
            If strSSTNumber <> "" Then
                Dim P3__PARENT_Identification As New DocumentInvoice.PartyIdentification
                Dim P3__G_CHLD_ID As New List(Of DocumentInvoice.ID)
                'grandchild 1
                Dim ID_3 As New DocumentInvoice.ID
                ID_3.P__P = strSSTNumber
                ID_3.schemeID = strSSTScheme
                P3__G_CHLD_ID.Add(ID_3)
                P3__PARENT_Identification.ID = P3__G_CHLD_ID

                lst_PA_1.Add(P3__PARENT_Identification)
            End If

            If strTTXNumber <> "" Then
                'parent TTX - not mandatory
                Dim P4__PARENT_Identification As New DocumentInvoice.PartyIdentification
                Dim P4__G_CHLD_ID As New List(Of DocumentInvoice.ID)
                'grandchild4
                Dim ID_4 As New DocumentInvoice.ID
                ID_4.P__P = strTTXNumber
                ID_4.schemeID = strTTXScheme
                P4__G_CHLD_ID.Add(ID_4)
                P4__PARENT_Identification.ID = P4__G_CHLD_ID

                lst_PA_1.Add(P4__PARENT_Identification)
            End If

            ' Attached after the optional tests. The list holds two, three or four
            ' identifications, in the order TIN, registration, SST, TTX.
            P0__A_SP.PartyIdentification = lst_PA_1

            'PARENT
            'postal add
            Dim SUB0__PostalAddress As New DocumentInvoice.PostalAddress
            ' City, postal zone and state code each go in their own one-item list, and all three
            ' are written even when empty.
            Dim SUB0____CityName As New List(Of DocumentInvoice.CityName)

            Dim Sub0_CityName_C1__01 As New DocumentInvoice.CityName
            Sub0_CityName_C1__01.P__P = strCityName
            SUB0____CityName.Add(Sub0_CityName_C1__01)

            Dim SUB0____PostalZone As New List(Of DocumentInvoice.PostalZone)
            Dim SUB0_Sub0_PostalZone_C1_01 As New DocumentInvoice.PostalZone
            SUB0_Sub0_PostalZone_C1_01.P__P = strPostalZone
            SUB0____PostalZone.Add(SUB0_Sub0_PostalZone_C1_01)
            'Grand child levels-----------------------------------------------------------------------------------------------------------------------------------------------------
            Dim SUB0____CountrySubentityCode As New List(Of DocumentInvoice.CountrySubentityCode)
            Dim Sub0____CountrySubentityCode___C1__01 As New DocumentInvoice.CountrySubentityCode
            Sub0____CountrySubentityCode___C1__01.P__P = strCountrySubentityCode
            SUB0____CountrySubentityCode.Add(Sub0____CountrySubentityCode___C1__01)
            '---------------------------------------------------------------------------------------------------------------------------------------------------------------
            'parent
            Dim SUB0__Sub0_AddressLine As New List(Of DocumentInvoice.AddressLine)

            'grandchild 1
            Dim SUB0_Sub0_AddressLine_CC__0OL1 As New DocumentInvoice.AddressLine
            'sub 01
            Dim Sub0__Sub0_AddressLine_CCC__0SOL1 As New List(Of DocumentInvoice.Line)
            ' All three address lines are always emitted as separate AddressLine entries, each
            ' wrapping one Line, even when a line is "".
            Dim Sub0__Sub0_AddressLine_CCC__0OL01 As New DocumentInvoice.Line
            Sub0__Sub0_AddressLine_CCC__0OL01.P__P = strAddressLine1
            Sub0__Sub0_AddressLine_CCC__0SOL1.Add(Sub0__Sub0_AddressLine_CCC__0OL01)
            SUB0_Sub0_AddressLine_CC__0OL1.Line = Sub0__Sub0_AddressLine_CCC__0SOL1
            SUB0__Sub0_AddressLine.Add(SUB0_Sub0_AddressLine_CC__0OL1)

            'grandchild 2
            Dim SUB0U1_Sub0_AddressLine_CC__0T1 As New DocumentInvoice.AddressLine
            'sub 02 
            Dim SUB0U1_Sub0_AddressLine_CC_T2__0T2 As New List(Of DocumentInvoice.Line)
            Dim SUB0U1_Sub0_AddressLine_CC_T3__0T3 As New DocumentInvoice.Line
            SUB0U1_Sub0_AddressLine_CC_T3__0T3.P__P = strAddressLine2
            SUB0U1_Sub0_AddressLine_CC_T2__0T2.Add(SUB0U1_Sub0_AddressLine_CC_T3__0T3)
            SUB0U1_Sub0_AddressLine_CC__0T1.Line = SUB0U1_Sub0_AddressLine_CC_T2__0T2
            SUB0__Sub0_AddressLine.Add(SUB0U1_Sub0_AddressLine_CC__0T1)

            'grandchild 3
            Dim SUB0U1U2_Sub0_AddressLine_CC__0T1 As New DocumentInvoice.AddressLine
            'sub 03
            Dim SUB0U1U2_Sub0_AddressLine_CC_T2__0T2 As New List(Of DocumentInvoice.Line)
            Dim SUB0U1U2_Sub0_AddressLine_CC_T3__0T3 As New DocumentInvoice.Line
            SUB0U1U2_Sub0_AddressLine_CC_T3__0T3.P__P = strAddressLine3
            SUB0U1U2_Sub0_AddressLine_CC_T2__0T2.Add(SUB0U1U2_Sub0_AddressLine_CC_T3__0T3)
            SUB0U1U2_Sub0_AddressLine_CC__0T1.Line = SUB0U1U2_Sub0_AddressLine_CC_T2__0T2
            SUB0__Sub0_AddressLine.Add(SUB0U1U2_Sub0_AddressLine_CC__0T1)

            ' The country code carries listID and listAgencyID attributes from the caller's fixed
            ' values. Only the code itself comes from the data.
            Dim SUB0____Country As New List(Of DocumentInvoice.Country)
            Dim COUNTRY As New DocumentInvoice.Country
            Dim COUNTRY_ID_code As New List(Of DocumentInvoice.IdentificationCode)
            Dim ID_code_1 As New DocumentInvoice.IdentificationCode
            ID_code_1.P__P = strCountry_IdentificationCode
            ID_code_1.listID = strCountry_listID
            ID_code_1.listAgencyID = strCountry_listAgencyID
            COUNTRY_ID_code.Add(ID_code_1)
            COUNTRY.IdentificationCode = COUNTRY_ID_code
            SUB0____Country.Add(COUNTRY)
            '--------------------------------------------------------------------------------------------------------------------------------------------------

            SUB0__PostalAddress.CityName = SUB0____CityName
            SUB0__PostalAddress.PostalZone = SUB0____PostalZone
            SUB0__PostalAddress.CountrySubentityCode = SUB0____CountrySubentityCode
            SUB0__PostalAddress.AddressLine = SUB0__Sub0_AddressLine
            SUB0__PostalAddress.Country = SUB0____Country

            lst_PostalAddress.Add(SUB0__PostalAddress)


            P0__A_SP.PostalAddress = lst_PostalAddress


            ' The supplier name becomes the one RegistrationName under PartyLegalEntity.
            Dim ParLegalEnt As New DocumentInvoice.PartyLegalEntity
            Dim G_CHLD_ParLegalEnt As New List(Of DocumentInvoice.RegistrationName)
            'grandchild 1
            Dim RegisName1 As New DocumentInvoice.RegistrationName
            RegisName1.P__P = strRegistrationName
            G_CHLD_ParLegalEnt.Add(RegisName1)
            ParLegalEnt.RegistrationName = G_CHLD_ParLegalEnt
            'parent
            lst_PLE.Add(ParLegalEnt)
            P0__A_SP.PartyLegalEntity = lst_PLE

            '----------

            Dim PCont As New DocumentInvoice.Contact
            ' Telephone and email are always written, even as empty strings; neither is tested.
            Dim telephone As New List(Of DocumentInvoice.Telephone)
            Dim ElecMail As New List(Of DocumentInvoice.ElectronicMail)
            Dim PTel1 As New DocumentInvoice.Telephone
            Dim PElec1 As New DocumentInvoice.ElectronicMail
            PTel1.P__P = strTelephone
            PElec1.P__P = strElectronicMail
            telephone.Add(PTel1)
            ElecMail.Add(PElec1)
            PCont.Telephone = telephone
            PCont.ElectronicMail = ElecMail
            lst_Contact.Add(PCont)
            P0__A_SP.Contact = lst_Contact

            ' The one party is wrapped in lst_Party and then in the returned list. This gives the
            ' two-level list nesting the document uses for AccountingSupplierParty.
            lst_Party.Add(P0__A_SP)
            R_A_SP_1.Party = lst_Party
            lst_R_A_SP.Add(R_A_SP_1)
        Catch ex As Exception
            ' The error is logged with the method name. The caller only sees a missing section, so
            ' the error log is the only place the cause appears.
            SaveErrorLogFile("Set_AccountingSupplierParty - " & ex.Message, "")
            Return Nothing
        End Try
        Return lst_R_A_SP

    End Function
    ''' <summary>
    ''' Builds the single buyer party with types from AccountingCustomerParty_Class rather than
    ''' DocumentInvoice. TIN and registration are always added; SST only when non-empty. Any
    ''' exception returns Nothing.
    ''' </summary>
    Private Function Set_AccountingCustomerParty(ByVal strTINNumber As String, ByVal strTINScheme As String, ByVal strRegNumber As String, ByVal strRegScheme As String, ByVal strCityName As String, ByVal strPostalZone As String, ByVal strCountrySubentityCode As String, ByVal strAddressLine1 As String, ByVal strAddressLine2 As String, ByVal strAddressLine3 As String, ByVal strCountry_IdentificationCode As String, ByVal strCountry_listID As String, ByVal strCountry_listAgencyID As String, ByVal strRegistrationName As String, ByVal strTelephone As String, ByVal strElectronicMail As String, ByVal strSSTNumber_Cust As String, ByVal strSSTScheme_Cust As String) As List(Of eInvoice.AccountingCustomerParty_Class.AccountingCustomerParty)

        ' Holds one AccountingCustomerParty on success; on failure the catch returns Nothing in
        ' its place.
        Dim lst_R_A_CP As New List(Of eInvoice.AccountingCustomerParty_Class.AccountingCustomerParty)

        Try
            ' Built from the AccountingCustomerParty_Class types, while the supplier builder uses
            ' DocumentInvoice types for the same sections, so the two builders share no element
            ' types.
            Dim R_A_CP_1 As New eInvoice.AccountingCustomerParty_Class.AccountingCustomerParty
            Dim lst_ACP As New List(Of eInvoice.AccountingCustomerParty_Class.Party)

            Dim ACP_1 As New eInvoice.AccountingCustomerParty_Class.Party

            'grand child
            Dim lst_Party_Identification As New List(Of eInvoice.AccountingCustomerParty_Class.PartyIdentification)
            Dim lst_PoAdd As New List(Of eInvoice.AccountingCustomerParty_Class.PostalAddress)
            Dim lst_LegalEntity As New List(Of eInvoice.AccountingCustomerParty_Class.PartyLegalEntity)
            Dim lst_CP_Contact As New List(Of eInvoice.AccountingCustomerParty_Class.Contact)
            'sub 6
            Dim C6_01_POSTAL__add As New eInvoice.AccountingCustomerParty_Class.PostalAddress

            Dim C6_CityName As New List(Of eInvoice.AccountingCustomerParty_Class.CityName)
            Dim C6_CityName_C6__0C01 As New eInvoice.AccountingCustomerParty_Class.CityName
            C6_CityName_C6__0C01.P__P = strCityName
            C6_CityName.Add(C6_CityName_C6__0C01)

            Dim C6_PostalZone As New List(Of eInvoice.AccountingCustomerParty_Class.PostalZone)
            Dim C6_PostalZone_C6__0P01 As New eInvoice.AccountingCustomerParty_Class.PostalZone
            C6_PostalZone_C6__0P01.P__P = strPostalZone
            C6_PostalZone.Add(C6_PostalZone_C6__0P01)

            Dim C6_CountrySubentityCode As New List(Of eInvoice.AccountingCustomerParty_Class.CountrySubentityCode)
            Dim C6_CountrySubentityCode_C6__0CS01 As New eInvoice.AccountingCustomerParty_Class.CountrySubentityCode
            C6_CountrySubentityCode_C6__0CS01.P__P = strCountrySubentityCode
            C6_CountrySubentityCode.Add(C6_CountrySubentityCode_C6__0CS01)
            'parent
            Dim C6_AddressLine As New List(Of eInvoice.AccountingCustomerParty_Class.AddressLine)

            'grandchild 1
            Dim C6_AddressLine_C6__0ACGC0101 As New eInvoice.AccountingCustomerParty_Class.AddressLine
            'sub  01
            Dim C6_AddressLine_C6__0ACGC0102 As New List(Of eInvoice.AccountingCustomerParty_Class.Line)
            Dim C6_AddressLine_C6__0ACGC0103 As New eInvoice.AccountingCustomerParty_Class.Line
            C6_AddressLine_C6__0ACGC0103.P__P = strAddressLine1
            C6_AddressLine_C6__0ACGC0102.Add(C6_AddressLine_C6__0ACGC0103)
            C6_AddressLine_C6__0ACGC0101.Line = C6_AddressLine_C6__0ACGC0102
            C6_AddressLine.Add(C6_AddressLine_C6__0ACGC0101)
            'Grandchild 2
            Dim C6_AddressLine_C6__0ACGC0201 As New eInvoice.AccountingCustomerParty_Class.AddressLine
            'sub 02
            Dim C6_AddressLine_C6__0ACGC0202 As New List(Of eInvoice.AccountingCustomerParty_Class.Line)
            Dim C6_AddressLine_C6__0ACGC0203 As New eInvoice.AccountingCustomerParty_Class.Line
            C6_AddressLine_C6__0ACGC0203.P__P = strAddressLine2
            C6_AddressLine_C6__0ACGC0202.Add(C6_AddressLine_C6__0ACGC0203)
            C6_AddressLine_C6__0ACGC0201.Line = C6_AddressLine_C6__0ACGC0202
            C6_AddressLine.Add(C6_AddressLine_C6__0ACGC0201)
            'Grandchild 3
            Dim C6_AddressLine_C6__0ACGC0301 As New eInvoice.AccountingCustomerParty_Class.AddressLine
            'sub 03
            Dim C6_AddressLine_C6__0ACGC0302 As New List(Of eInvoice.AccountingCustomerParty_Class.Line)
            Dim C6_AddressLine_C6__0ACGC0303 As New eInvoice.AccountingCustomerParty_Class.Line
            C6_AddressLine_C6__0ACGC0303.P__P = strAddressLine3
            C6_AddressLine_C6__0ACGC0302.Add(C6_AddressLine_C6__0ACGC0303)
            C6_AddressLine_C6__0ACGC0301.Line = C6_AddressLine_C6__0ACGC0302
            C6_AddressLine.Add(C6_AddressLine_C6__0ACGC0301)
            'parent
            Dim C6_Country As New List(Of eInvoice.AccountingCustomerParty_Class.Country)

            Dim C6_Country_C6__0VC1 As New eInvoice.AccountingCustomerParty_Class.Country
            Dim C6_Country_C6__0VC2 As New List(Of eInvoice.AccountingCustomerParty_Class.IdentificationCode)
            Dim C6_Country_C6__0VC3 As New eInvoice.AccountingCustomerParty_Class.IdentificationCode
            C6_Country_C6__0VC3.P__P = strCountry_IdentificationCode
            C6_Country_C6__0VC3.listID = strCountry_listID
            C6_Country_C6__0VC3.listAgencyID = strCountry_listAgencyID
            C6_Country_C6__0VC2.Add(C6_Country_C6__0VC3)
            C6_Country_C6__0VC1.IdentificationCode = C6_Country_C6__0VC2
            C6_Country.Add(C6_Country_C6__0VC1)


            'grandchild levels
            C6_01_POSTAL__add.CityName = C6_CityName
            C6_01_POSTAL__add.PostalZone = C6_PostalZone
            C6_01_POSTAL__add.CountrySubentityCode = C6_CountrySubentityCode

            '---------------------------------------------------------------------------------------------------------
            C6_01_POSTAL__add.AddressLine = C6_AddressLine
            C6_01_POSTAL__add.Country = C6_Country

            lst_PoAdd.Add(C6_01_POSTAL__add)
            ACP_1.PostalAddress = lst_PoAdd

            Dim C6_03_PartyLegalEntity As New eInvoice.AccountingCustomerParty_Class.PartyLegalEntity
            Dim C6_RegisName As New List(Of eInvoice.AccountingCustomerParty_Class.RegistrationName)


            Dim C6_RegisName1 As New eInvoice.AccountingCustomerParty_Class.RegistrationName
            C6_RegisName1.P__P = strRegistrationName
            C6_RegisName.Add(C6_RegisName1)

            C6_03_PartyLegalEntity.RegistrationName = C6_RegisName

            lst_LegalEntity.Add(C6_03_PartyLegalEntity)

            ACP_1.PartyLegalEntity = lst_LegalEntity

            ' Building the identification after the address and legal entity does not change the
            ' JSON layout. Newtonsoft writes properties in the order the class declares them, not
            ' in assignment order.
            Dim C6_04_PartyIdentification As New eInvoice.AccountingCustomerParty_Class.PartyIdentification
            Dim C6_04_ID As New List(Of eInvoice.AccountingCustomerParty_Class.ID)
            Dim C6_04_ID_01 As New eInvoice.AccountingCustomerParty_Class.ID
            C6_04_ID_01.P__P = strTINNumber
            C6_04_ID_01.schemeID = strTINScheme
            C6_04_ID.Add(C6_04_ID_01)
            C6_04_PartyIdentification.ID = C6_04_ID

            lst_Party_Identification.Add(C6_04_PartyIdentification)

            Dim C6_02_PartyIdentify As New eInvoice.AccountingCustomerParty_Class.PartyIdentification
            Dim C6_02_ID As New List(Of eInvoice.AccountingCustomerParty_Class.ID)
            Dim C6_02_ID_01__GsT As New eInvoice.AccountingCustomerParty_Class.ID
            C6_02_ID_01__GsT.P__P = strRegNumber
            C6_02_ID_01__GsT.schemeID = strRegScheme
            C6_02_ID.Add(C6_02_ID_01__GsT)
            C6_02_PartyIdentify.ID = C6_02_ID

            lst_Party_Identification.Add(C6_02_PartyIdentify)

            'parent
            'SST

            If strSSTNumber_Cust <> "" Then
                Dim C6_D_PartyIdentification As New eInvoice.AccountingCustomerParty_Class.PartyIdentification
                Dim C6_D_ID As New List(Of eInvoice.AccountingCustomerParty_Class.ID)
                Dim C6_D_ID_01__GsT As New eInvoice.AccountingCustomerParty_Class.ID
                C6_D_ID_01__GsT.P__P = strSSTNumber_Cust
                C6_D_ID_01__GsT.schemeID = strSSTScheme_Cust
                C6_D_ID.Add(C6_D_ID_01__GsT)
                C6_D_PartyIdentification.ID = C6_D_ID

                lst_Party_Identification.Add(C6_D_PartyIdentification)
            End If

            ' Holds two or three identifications depending on the SST value, with TIN first and
            ' registration second.
            ACP_1.PartyIdentification = lst_Party_Identification

            '------------------------------------

            Dim C6_E_Contact As New eInvoice.AccountingCustomerParty_Class.Contact
            ' Telephone and email are written even when empty, as for the supplier.
            Dim C6_telephone As New List(Of eInvoice.AccountingCustomerParty_Class.Telephone)
            Dim C6_ElecMail As New List(Of eInvoice.AccountingCustomerParty_Class.ElectronicMail)

            Dim C6_Tel1 As New eInvoice.AccountingCustomerParty_Class.Telephone
            Dim C6_Elec1 As New eInvoice.AccountingCustomerParty_Class.ElectronicMail

            C6_Tel1.P__P = strTelephone
            C6_Elec1.P__P = strElectronicMail

            C6_telephone.Add(C6_Tel1)
            C6_ElecMail.Add(C6_Elec1)

            C6_E_Contact.Telephone = C6_telephone
            C6_E_Contact.ElectronicMail = C6_ElecMail

            lst_CP_Contact.Add(C6_E_Contact)
            ACP_1.Contact = lst_CP_Contact


            ' The party is wrapped in two one-item lists, the same nesting the supplier builder
            ' produces.
            lst_ACP.Add(ACP_1)
            R_A_CP_1.Party = lst_ACP
            lst_R_A_CP.Add(R_A_CP_1)
        Catch ex As Exception
            SaveErrorLogFile("Set_AccountingCustomerParty - " & ex.Message, "")
            Return Nothing
        End Try
        Return lst_R_A_CP

    End Function
    ''' <summary>
    ''' Builds one delivery. It has one party (registration name, address, TIN then registration)
    ''' and one shipment holding strShipmentID and a single freight allowance charge. Any exception
    ''' returns Nothing.
    ''' </summary>
    Private Function Set_Delivery(ByVal strTINNumber As String, ByVal strTINScheme As String, ByVal strRegNumber As String, ByVal strRegScheme As String, ByVal strCityName As String, ByVal strPostalZone As String, ByVal strCountrySubentityCode As String, ByVal strAddressLine1 As String, ByVal strAddressLine2 As String, ByVal strAddressLine3 As String, ByVal strCountry_IdentificationCode As String, ByVal strCountry_listID As String, ByVal strCountry_listAgencyID As String, ByVal strRegistrationName As String, ByVal strShipmentID As String, ByVal strChargeIndicator As String, ByVal strAllowanceChargeReason As String, ByVal strAmount As String, ByVal strAmount_CurrencyID As String) As List(Of DocumentInvoice.Delivery)

        ' Holds one Delivery on success; on failure the catch returns Nothing in its place.
        Dim lst_Del As New List(Of DocumentInvoice.Delivery)

        Try

            Dim Del_01 As New DocumentInvoice.Delivery

            Dim lst_DP As New List(Of DocumentInvoice.DeliveryParty)
            Dim Shipment As New List(Of DocumentInvoice.Shipment)

            'DeliveryParty
            Dim DP_01 As New DocumentInvoice.DeliveryParty
            Dim Shipment_01 As New DocumentInvoice.Shipment

            'G-Child
            Dim lst_PLE As New List(Of DocumentInvoice.PartyLegalEntity)
            Dim lst_P_Add As New List(Of DocumentInvoice.PostalAddress)
            Dim lst_Party_Identification As New List(Of DocumentInvoice.PartyIdentification)

            '-------1---------
            'Sub
            Dim DP_PLE As New DocumentInvoice.PartyLegalEntity
            ' The delivery party's registration name comes from the caller's shipping name.
            Dim lst_DP_Registration_Name As New List(Of DocumentInvoice.RegistrationName)
            Dim DP_Registration_Name As New DocumentInvoice.RegistrationName()
            DP_Registration_Name.P__P = strRegistrationName
            lst_DP_Registration_Name.Add(DP_Registration_Name)
            DP_PLE.RegistrationName = lst_DP_Registration_Name
            lst_PLE.Add(DP_PLE)
            DP_01.PartyLegalEntity = lst_PLE
            '-------1---------
            '-------2---------
            'sub
            Dim P_Add As New DocumentInvoice.PostalAddress
            ' The address layout matches the supplier's, one list per element, with all three
            ' address lines written even when empty.
            Dim lst_CityName As New List(Of DocumentInvoice.CityName)
            Dim lst_PostalZone As New List(Of DocumentInvoice.PostalZone)
            Dim lst_CountrySubentityCode As New List(Of DocumentInvoice.CountrySubentityCode)
            Dim lst_AddressLine As New List(Of DocumentInvoice.AddressLine)
            Dim lst_Country As New List(Of DocumentInvoice.Country)

            Dim CityName_1 As New DocumentInvoice.CityName
            CityName_1.P__P = strCityName
            lst_CityName.Add(CityName_1)
            Dim PostalZone_1 As New DocumentInvoice.PostalZone
            PostalZone_1.P__P = strPostalZone
            lst_PostalZone.Add(PostalZone_1)
            '-------------------------------------------------------------------------------------------
            Dim CountrySubentityCode As New DocumentInvoice.CountrySubentityCode
            CountrySubentityCode.P__P = strCountrySubentityCode
            lst_CountrySubentityCode.Add(CountrySubentityCode)

            'grandchild 1
            'line 1
            Dim _DP_Delivery_AddressLine_1 As New DocumentInvoice.AddressLine

            Dim _DP_Delivery_AddressLine_1_Line_1 As New List(Of DocumentInvoice.Line)
            'child 
            Dim _DP_Delivery_AddressLine_1_Line_1_Sub As New DocumentInvoice.Line
            _DP_Delivery_AddressLine_1_Line_1_Sub.P__P = strAddressLine1
            _DP_Delivery_AddressLine_1_Line_1.Add(_DP_Delivery_AddressLine_1_Line_1_Sub)
            _DP_Delivery_AddressLine_1.Line = _DP_Delivery_AddressLine_1_Line_1
            'parent
            lst_AddressLine.Add(_DP_Delivery_AddressLine_1)

            'grandchild 2
            'line 2
            Dim _DP_Delivery_AddressLine_2 As New DocumentInvoice.AddressLine

            Dim _DP_Delivery_AddressLine_2_Line_2 As New List(Of DocumentInvoice.Line)
            'child
            Dim _DP_Delivery_AddressLine_2_Line_2_Sub As New DocumentInvoice.Line
            _DP_Delivery_AddressLine_2_Line_2_Sub.P__P = strAddressLine2
            _DP_Delivery_AddressLine_2_Line_2.Add(_DP_Delivery_AddressLine_2_Line_2_Sub)
            _DP_Delivery_AddressLine_2.Line = _DP_Delivery_AddressLine_2_Line_2
            'parent
            lst_AddressLine.Add(_DP_Delivery_AddressLine_2)

            'grandchild 3
            'line 3
            Dim _DP_Delivery_AddressLine_3 As New DocumentInvoice.AddressLine

            Dim _DP_Delivery_AddressLine_3_Line_3 As New List(Of DocumentInvoice.Line)
            'child
            Dim _DP_Delivery_AddressLine_3_Line_3_Sub As New DocumentInvoice.Line
            _DP_Delivery_AddressLine_3_Line_3_Sub.P__P = strAddressLine3
            _DP_Delivery_AddressLine_3_Line_3.Add(_DP_Delivery_AddressLine_3_Line_3_Sub)
            _DP_Delivery_AddressLine_3.Line = _DP_Delivery_AddressLine_3_Line_3
            'parent
            lst_AddressLine.Add(_DP_Delivery_AddressLine_3)

            'child
            Dim _DP_Delivery_Country As New DocumentInvoice.Country

            Dim _DP_Delivery_Country_01 As New List(Of DocumentInvoice.IdentificationCode)


            'sub
            Dim _DP_Delivery_Country_1_IdentificationCode_1 As New DocumentInvoice.IdentificationCode
            _DP_Delivery_Country_1_IdentificationCode_1.P__P = strCountry_IdentificationCode
            _DP_Delivery_Country_1_IdentificationCode_1.listID = strCountry_listID '(compulsory field)
            _DP_Delivery_Country_1_IdentificationCode_1.listAgencyID = strCountry_listAgencyID '(compulsory field)

            _DP_Delivery_Country_01.Add(_DP_Delivery_Country_1_IdentificationCode_1)


            _DP_Delivery_Country.IdentificationCode = _DP_Delivery_Country_01
            'parent
            lst_Country.Add(_DP_Delivery_Country)


            '------------------------------------------------------------

            P_Add.CityName = lst_CityName

            P_Add.PostalZone = lst_PostalZone

            P_Add.CountrySubentityCode = lst_CountrySubentityCode

            '------------------------------------------------------------

            P_Add.AddressLine = lst_AddressLine
            P_Add.Country = lst_Country
            lst_P_Add.Add(P_Add)
            DP_01.PostalAddress = lst_P_Add
            '-------2---------
            '-------3---------


            'DP co3 Party Identifiacation - TIN
            'grandchild 1
            Dim Party_Identification_0 As New DocumentInvoice.PartyIdentification
            'child sub Line
            Dim _DP_Delivery_Party_Identification_TIN_ID_ As New List(Of DocumentInvoice.ID)
            ' TIN identification first, then registration. Neither is conditional, and the
            ' delivery party has no SST or TTX entries.
            Dim _DP_Delivery_Party_Identification_TIN_ID_01 As New DocumentInvoice.ID
            _DP_Delivery_Party_Identification_TIN_ID_01.P__P = strTINNumber
            _DP_Delivery_Party_Identification_TIN_ID_01.schemeID = strTINScheme '(compulsory field)
            _DP_Delivery_Party_Identification_TIN_ID_.Add(_DP_Delivery_Party_Identification_TIN_ID_01)

            Party_Identification_0.ID = _DP_Delivery_Party_Identification_TIN_ID_
            'parent
            lst_Party_Identification.Add(Party_Identification_0)

            'grandchild 2
            Dim Party_Identification_1 As New DocumentInvoice.PartyIdentification
            'child sub Line
            Dim _DP_Delivery_Party_Identification_BRN_ID_ As New List(Of DocumentInvoice.ID)
            Dim _DP_Delivery_Party_Identification_BRN_ID_01 As New DocumentInvoice.ID
            _DP_Delivery_Party_Identification_BRN_ID_01.P__P = strRegNumber
            _DP_Delivery_Party_Identification_BRN_ID_01.schemeID = strRegScheme
            _DP_Delivery_Party_Identification_BRN_ID_.Add(_DP_Delivery_Party_Identification_BRN_ID_01)

            Party_Identification_1.ID = _DP_Delivery_Party_Identification_BRN_ID_
            'parent
            lst_Party_Identification.Add(Party_Identification_1)

            DP_01.PartyIdentification = lst_Party_Identification

            'parent
            lst_DP.Add(DP_01)


            'Shipment
            'child
            Dim Shipment_ID_Sub As New List(Of Invoice_Initial_ID.ID)
            ' The shipment holds its ID and exactly one freight allowance charge. The shipment ID
            ' is the caller's unsplit shipping ID.
            Dim FreightAllowanceCharge As New List(Of DocumentInvoice.FreightAllowanceCharge)
            Dim Shipment_ID_1 As New Invoice_Initial_ID.ID
            Shipment_ID_1.P__P = strShipmentID
            Shipment_ID_Sub.Add(Shipment_ID_1)
            Shipment_01.ID = Shipment_ID_Sub

            Dim ALLOWANCE_Charge_ As New DocumentInvoice.FreightAllowanceCharge
            Dim lst_ChargeIndicator_Sub As New List(Of DocumentInvoice.ChargeIndicator)
            Dim lst_AllowanceChargeReason_Sub As New List(Of DocumentInvoice.AllowanceChargeReason)
            Dim lst_Amount_Sub As New List(Of DocumentInvoice.Amount)

            Dim ChargeIndicator_Sub_1 As New DocumentInvoice.ChargeIndicator
            Dim AllowanceChargeReason_1 As New DocumentInvoice.AllowanceChargeReason
            Dim Amount_01 As New DocumentInvoice.Amount

            ' The caller passes fixed values here, so every delivery carries the same charge
            ' indicator, reason and amount. Only the currency follows the invoice.
            ChargeIndicator_Sub_1.P__P = strChargeIndicator '(optional field)
            AllowanceChargeReason_1.P__P = strAllowanceChargeReason '(optional field)
            Amount_01.P__P = strAmount '(optional field)
            Amount_01.currencyID = strAmount_CurrencyID '(optional field)

            lst_ChargeIndicator_Sub.Add(ChargeIndicator_Sub_1)
            lst_AllowanceChargeReason_Sub.Add(AllowanceChargeReason_1)
            lst_Amount_Sub.Add(Amount_01)

            ALLOWANCE_Charge_.ChargeIndicator = lst_ChargeIndicator_Sub
            ALLOWANCE_Charge_.AllowanceChargeReason = lst_AllowanceChargeReason_Sub
            ALLOWANCE_Charge_.Amount = lst_Amount_Sub

            FreightAllowanceCharge.Add(ALLOWANCE_Charge_)

            Shipment_01.ID = Shipment_ID_Sub
            Shipment_01.FreightAllowanceCharge = FreightAllowanceCharge
            Shipment.Add(Shipment_01)

            Del_01.DeliveryParty = lst_DP
            Del_01.Shipment = Shipment

            lst_Del.Add(Del_01)
        Catch ex As Exception
            SaveErrorLogFile("Set_Delivery - " & ex.Message, "")
            Return Nothing
        End Try
        Return lst_Del

    End Function
    ''' <summary>
    ''' One payment means with its code and one payee account. The account is added even when its ID
    ''' is "".
    ''' </summary>
    Private Function Set_PaymentMeans(ByVal strPaymentMeansCode As String, ByVal strPayeeFinancialAccountID As String) As List(Of DocumentInvoice.PaymentMeans)
        ' Holds one PaymentMeans on success; on failure the catch returns Nothing in its place.
        Dim lst_PaymentMeans As New List(Of DocumentInvoice.PaymentMeans)

        Try

            Dim PaymentMeans_1 As New DocumentInvoice.PaymentMeans
            Dim lst_PaymentMeansCode As New List(Of DocumentInvoice.PaymentMeansCode)
            Dim lst_PayeeFinancialAccount As New List(Of DocumentInvoice.PayeeFinancialAccount)

            Dim PaymentMeansCode As New DocumentInvoice.PaymentMeansCode
            Dim PayeeFinancialAccount As New DocumentInvoice.PayeeFinancialAccount


            ' The payment mode text becomes PaymentMeansCode unchanged, with no mapping applied.
            PaymentMeansCode.P__P = strPaymentMeansCode
            lst_PaymentMeansCode.Add(PaymentMeansCode)


            'parent Payee Financial Account
            'child - grandchild 1
            Dim _ID As New List(Of Invoice_Initial_ID.ID)

            Dim ID_01 As New Invoice_Initial_ID.ID

            ' The bank account text becomes the payee account ID, inside a one-item list like
            ' every other value.
            ID_01.P__P = strPayeeFinancialAccountID
            _ID.Add(ID_01)
            PayeeFinancialAccount.ID = _ID

            lst_PayeeFinancialAccount.Add(PayeeFinancialAccount)


            PaymentMeans_1.PaymentMeansCode = lst_PaymentMeansCode
            PaymentMeans_1.PayeeFinancialAccount = lst_PayeeFinancialAccount
            lst_PaymentMeans.Add(PaymentMeans_1)

        Catch ex As Exception
            SaveErrorLogFile("Set_PaymentMeans - " & ex.Message, "")
            Return Nothing
        End Try

        Return lst_PaymentMeans

    End Function
    ''' <summary>
    ''' A single payment term holding one note with the given text.
    ''' </summary>
    Private Function Set_PaymentTerms(ByVal strNote As String) As List(Of DocumentInvoice.PaymentTerm)
        ' Holds one PaymentTerm on success; on failure the catch returns Nothing in its place.
        Dim lst_PaymentTerm As New List(Of DocumentInvoice.PaymentTerm)

        Try

            'parent structure
            Dim PaymentTerm_1 As New DocumentInvoice.PaymentTerm
            Dim lst_Note As New List(Of DocumentInvoice.Note)

            Dim _Note As New DocumentInvoice.Note
            ' The whole terms text is written as a single note.
            _Note.P__P = strNote
            lst_Note.Add(_Note)

            PaymentTerm_1.Note = lst_Note

            lst_PaymentTerm.Add(PaymentTerm_1)

        Catch ex As Exception
            SaveErrorLogFile("Set_PaymentTerms - " & ex.Message, "")
            Return Nothing
        End Try
        Return lst_PaymentTerm

    End Function
    ''' <summary>
    ''' One prepaid payment. Date and time are passed through unchanged and are "" when their
    ''' columns were null.
    ''' </summary>
    Private Function Set_PrepaidPayment(ByVal strPrepaidPaymentID As String, ByVal strPaidAmount As String, ByVal strCurrency As String, ByVal strPaidDate As String, ByVal strPaidTime As String) As List(Of DocumentInvoice.PrepaidPayment)
        ' Holds one PrepaidPayment on success; on failure the catch returns Nothing in its place.
        Dim lst_PrePayment As New List(Of DocumentInvoice.PrepaidPayment)

        Try
            'parent ADD
            Dim PrePayment_1 As New DocumentInvoice.PrepaidPayment
            'child
            Dim lst_ID As New List(Of Invoice_Initial_ID.ID)
            Dim lst_PaidAmount As New List(Of DocumentInvoice.PaidAmount)
            Dim lst_PaidDate As New List(Of DocumentInvoice.PaidDate)
            Dim lst_PaidTime As New List(Of DocumentInvoice.PaidTime)


            Dim ID_01 As New Invoice_Initial_ID.ID
            Dim PaidAmount_01 As New DocumentInvoice.PaidAmount
            Dim PaidDate_01 As New DocumentInvoice.PaidDate
            Dim PaidTime_01 As New DocumentInvoice.PaidTime


            ' The ID is whatever the caller passes, which is the payment mode text, not a separate
            ' prepayment reference.
            ID_01.P__P = strPrepaidPaymentID
            lst_ID.Add(ID_01)

            ' The amount arrives already formatted by the caller; only its currency attribute is
            ' added here.
            PaidAmount_01.P__P = strPaidAmount
            PaidAmount_01.currencyID = strCurrency
            lst_PaidAmount.Add(PaidAmount_01)

            PaidDate_01.P__P = strPaidDate
            lst_PaidDate.Add(PaidDate_01)

            PaidTime_01.P__P = strPaidTime
            lst_PaidTime.Add(PaidTime_01)

            PrePayment_1.ID = lst_ID
            PrePayment_1.PaidAmount = lst_PaidAmount
            PrePayment_1.PaidDate = lst_PaidDate
            PrePayment_1.PaidTime = lst_PaidTime

            lst_PrePayment.Add(PrePayment_1)
        Catch ex As Exception
            SaveErrorLogFile("Set_PrepaidPayment - " & ex.Message, "")
            Return Nothing
        End Try
        Return lst_PrePayment

    End Function
    ''' <summary>
    ''' Header-level entries, discount first and charge second. Each amount is compared with "0" as
    ''' text before formatting, and formatted with regional FormatNumber only when its entry is
    ''' added.
    ''' </summary>
    Private Function Set_AllowanceCharge(ByVal strChargeIndicator_Disc As String, ByVal strAllowanceChargeReason_Disc As String, ByVal strAmount_Disc As String, ByVal strCurrency_Disc As String, ByVal strChargeIndicator As String, ByVal strAllowanceChargeReason As String, ByVal strAmount As String, ByVal strCurrency As String) As List(Of eInvoice.Invoice_header_AllowanceCharge.AllowanceCharge)
        ' Starts empty, and each non-zero amount appends one entry. The list holds zero, one or
        ' two items, discount before charge.
        Dim lst_AllowCharge As New List(Of eInvoice.Invoice_header_AllowanceCharge.AllowanceCharge)

        Try
            ' Compared as text, so "0" skips the discount while "0.00" or "0.0" does not.
            If strAmount_Disc <> "0" Then

                ' Formatted after the comparison, so the test sees the raw column text while the
                ' JSON gets the regional layout. Under en-US settings, for example, 12.5 becomes
                ' "12.50".
                strAmount_Disc = FormatNumber(strAmount_Disc, -1, TriState.UseDefault, TriState.UseDefault, TriState.False)

                ' Header entries use the Invoice_header_AllowanceCharge type and are given no
                ' MultiplierFactorNumeric, unlike the line-level entries.
                Dim AllowCharge_Discount As New eInvoice.Invoice_header_AllowanceCharge.AllowanceCharge

                Dim lst_ChargeIndicator As New List(Of DocumentInvoice.ChargeIndicator)
                Dim lst_AllowanceChargeReason As New List(Of DocumentInvoice.AllowanceChargeReason)
                Dim lst_Amount As New List(Of DocumentInvoice.Amount)

                Dim ChargeIndicator As New DocumentInvoice.ChargeIndicator
                Dim AllowanceChargeReason As New DocumentInvoice.AllowanceChargeReason
                Dim Amount As New DocumentInvoice.Amount

                'Charge Indicator - Discount
                ChargeIndicator.P__P = strChargeIndicator_Disc
                lst_ChargeIndicator.Add(ChargeIndicator)

                'AllowanceChargeReason - Discount
                AllowanceChargeReason.P__P = strAllowanceChargeReason_Disc
                lst_AllowanceChargeReason.Add(AllowanceChargeReason)

                'Amount - Discount 
                Amount.P__P = strAmount_Disc '(Mandotory Amount)
                Amount.currencyID = strCurrency_Disc
                lst_Amount.Add(Amount)

                'Add to list
                AllowCharge_Discount.ChargeIndicator = lst_ChargeIndicator
                AllowCharge_Discount.AllowanceChargeReason = lst_AllowanceChargeReason
                AllowCharge_Discount.Amount = lst_Amount

                lst_AllowCharge.Add(AllowCharge_Discount)

            End If

            ' The charge test is independent of the discount test, so either entry can appear
            ' without the other.
            If strAmount <> "0" Then

                strAmount = FormatNumber(strAmount, -1, TriState.UseDefault, TriState.UseDefault, TriState.False)

                Dim AllowCharge_Charge As New eInvoice.Invoice_header_AllowanceCharge.AllowanceCharge

                Dim lst_ChargeIndicator_C As New List(Of DocumentInvoice.ChargeIndicator)
                Dim lst_AllowanceChargeReason_C As New List(Of DocumentInvoice.AllowanceChargeReason)
                Dim lst_Amount_C As New List(Of DocumentInvoice.Amount)

                Dim ChargeIndicator_C As New DocumentInvoice.ChargeIndicator
                Dim AllowanceChargeReason_C As New DocumentInvoice.AllowanceChargeReason
                Dim Amount_C As New DocumentInvoice.Amount

                'Charge Indicator - Charge
                ChargeIndicator_C.P__P = strChargeIndicator
                lst_ChargeIndicator_C.Add(ChargeIndicator_C)

                'AllowanceChargeReason - Charge
                AllowanceChargeReason_C.P__P = strAllowanceChargeReason
                lst_AllowanceChargeReason_C.Add(AllowanceChargeReason_C)

                'Amount - Charge 
                Amount_C.P__P = strAmount '(Mandotory Amount)
                Amount_C.currencyID = strCurrency
                lst_Amount_C.Add(Amount_C)

                'Add to list
                AllowCharge_Charge.ChargeIndicator = lst_ChargeIndicator_C
                AllowCharge_Charge.AllowanceChargeReason = lst_AllowanceChargeReason_C
                AllowCharge_Charge.Amount = lst_Amount_C

                lst_AllowCharge.Add(AllowCharge_Charge)

            End If


        Catch ex As Exception
            SaveErrorLogFile("Set_AllowanceCharge - " & ex.Message, "")
            Return Nothing
        End Try

        ' The caller invokes this only when at least one raw amount differs from "0", and the same
        ' text tests run here. The returned list therefore holds one or two entries.
        Return lst_AllowCharge

    End Function
    ''' <summary>
    ''' One tax total with a single subtotal, whose category ID comes from the header. The tax
    ''' scheme ID carries both schemeID and schemeAgencyID attributes.
    ''' </summary>
    Private Function Set_TaxTotal(ByVal strTaxAmount As String, ByVal strTaxAmountCurrency As String, ByVal strSubTaxableAmount As String, ByVal strSubTaxableAmountCurrency As String, ByVal strSubTaxAmount As String, ByVal strSubTaxAmountCurrency As String, ByVal strTaxCategoryID As String, ByVal strTaxScheme As String, ByVal strTaxSchemeID As String, ByVal strTaxSchemeAgencyID As String) As List(Of eInvoice.DocumentInvoice.TaxTotal)

        ' Holds one TaxTotal with one TaxAmount and one TaxSubtotal; on failure the catch returns
        ' Nothing in its place.
        Dim lst_TxTotal As New List(Of DocumentInvoice.TaxTotal)

        Try
            'parent
            Dim TaxTotal_1 As New DocumentInvoice.TaxTotal

            Dim lst_TaxAmount As New List(Of DocumentInvoice.TaxAmount)
            Dim lst_TaxSubtotal As New List(Of DocumentInvoice.TaxSubtotal)

            Dim TaxAmount As New DocumentInvoice.TaxAmount

            Dim TaxSubtotal_1 As New DocumentInvoice.TaxSubtotal

            'TaxAmount
            TaxAmount.P__P = strTaxAmount
            ' Each amount takes its currency from its own argument, and the caller passes the
            ' document currency for all of them.
            TaxAmount.currencyID = strTaxAmountCurrency
            lst_TaxAmount.Add(TaxAmount)
            Dim lst_TaxableAmount As New List(Of DocumentInvoice.TaxableAmount)
            Dim lst_TaxAmount_Sub As New List(Of DocumentInvoice.TaxAmount)
            Dim lst_TaxCategory As New List(Of eInvoice.Invoice_header_TaxCategory.TaxCategory)


            Dim TaxableAmount As New DocumentInvoice.TaxableAmount
            Dim TaxAmount_P As New DocumentInvoice.TaxAmount
            ' The header category uses Invoice_header_TaxCategory types and receives only an ID
            ' and a tax scheme. The line-level category also carries Percent and
            ' TaxExemptionReason.
            Dim TaxCategory_1 As New eInvoice.Invoice_header_TaxCategory.TaxCategory

            TaxableAmount.P__P = strSubTaxableAmount
            TaxableAmount.currencyID = strSubTaxableAmountCurrency

            lst_TaxableAmount.Add(TaxableAmount)

            TaxAmount_P.P__P = strSubTaxAmount
            TaxAmount_P.currencyID = strSubTaxAmountCurrency

            lst_TaxAmount_Sub.Add(TaxAmount_P)


            Dim lst_ID_sub As New List(Of Invoice_Initial_ID.ID)

            Dim lst_TaxScheme As New List(Of eInvoice.Invoice_header_TaxCategory.TaxScheme)

            Dim ID_sub As New Invoice_Initial_ID.ID
            Dim TaxScheme_01 As New eInvoice.Invoice_header_TaxCategory.TaxScheme


            ' The category ID is the header's H_TaxType text, unchanged.
            ID_sub.P__P = strTaxCategoryID
            lst_ID_sub.Add(ID_sub)

            'id
            Dim lst_ID As New List(Of eInvoice.Invoice_header_ID_SchemeAgencyID.ID)
            Dim _ID As New eInvoice.Invoice_header_ID_SchemeAgencyID.ID
            _ID.P__P = strTaxScheme
            _ID.schemeID = strTaxSchemeID
            _ID.schemeAgencyID = strTaxSchemeAgencyID
            lst_ID.Add(_ID)

            TaxScheme_01.ID = lst_ID

            lst_TaxScheme.Add(TaxScheme_01)

            'id - done

            TaxCategory_1.ID = lst_ID_sub
            TaxCategory_1.TaxScheme = lst_TaxScheme

            lst_TaxCategory.Add(TaxCategory_1)


            'Add to list
            TaxSubtotal_1.TaxableAmount = lst_TaxableAmount

            TaxSubtotal_1.TaxAmount = lst_TaxAmount_Sub

            'parent
            TaxSubtotal_1.TaxCategory = lst_TaxCategory

            lst_TaxSubtotal.Add(TaxSubtotal_1)

            TaxTotal_1.TaxAmount = lst_TaxAmount
            TaxTotal_1.TaxSubtotal = lst_TaxSubtotal

            lst_TxTotal.Add(TaxTotal_1)
        Catch ex As Exception
            SaveErrorLogFile("Set_TaxTotal - " & ex.Message, "")
            Return Nothing
        End Try


        Return lst_TxTotal
    End Function
    ''' <summary>
    ''' Seven totals, each paired with its own currency argument. The text is passed through without
    ''' checks or arithmetic.
    ''' </summary>
    Private Function Set_LegalMonetaryTotal(ByVal LineExtensionAmount As String, ByVal TaxExclusiveAmount As String, ByVal TaxInclusiveAmount As String, ByVal AllowanceTotalAmount As String, ByVal ChargeTotalAmount As String, ByVal PayableRoundingAmount As String, ByVal PayableAmount As String, ByVal LineExtensionAmountCurr As String, ByVal TaxExclusiveAmountCurr As String, ByVal TaxInclusiveAmountCurr As String, ByVal AllowanceTotalAmountCurr As String, ByVal ChargeTotalAmountCurr As String, ByVal PayableRoundingAmountCurr As String, ByVal PayableAmountCurr As String) As List(Of eInvoice.DocumentInvoice.LegalMonetaryTotal)
        ' Holds one LegalMonetaryTotal on success; on failure the catch returns Nothing in its
        ' place.
        Dim lst_LMT As New List(Of DocumentInvoice.LegalMonetaryTotal)

        Try
            Dim LegalMonetaryTotal_1 As New DocumentInvoice.LegalMonetaryTotal

            Dim lst_LineExtensionAmount As New List(Of DocumentInvoice.LineExtensionAmount)
            Dim lst_TaxExclusiveAmount As New List(Of DocumentInvoice.TaxExclusiveAmount)
            Dim lst_TaxInclusiveAmount As New List(Of DocumentInvoice.TaxInclusiveAmount)
            Dim lst_AllowanceTotalAmount As New List(Of DocumentInvoice.AllowanceTotalAmount)
            Dim lst_ChargeTotalAmount As New List(Of DocumentInvoice.ChargeTotalAmount)
            Dim lst_PayableRoundingAmount As New List(Of DocumentInvoice.PayableRoundingAmount)
            Dim lst_PayableAmount As New List(Of DocumentInvoice.PayableAmount)

            Dim lst_LineExtensionAmount_1 As New DocumentInvoice.LineExtensionAmount
            Dim lst_TaxExclusiveAmount_1 As New DocumentInvoice.TaxExclusiveAmount
            Dim lst_TaxInclusiveAmount_1 As New DocumentInvoice.TaxInclusiveAmount
            Dim lst_AllowanceTotalAmount_1 As New DocumentInvoice.AllowanceTotalAmount
            Dim lst_ChargeTotalAmount_1 As New DocumentInvoice.ChargeTotalAmount
            Dim lst_PayableRoundingAmount_1 As New DocumentInvoice.PayableRoundingAmount
            Dim lst_PayableAmount_1 As New DocumentInvoice.PayableAmount


            ' Each total is paired with its own currency argument, in the same order as the seven
            ' amount parameters. Swapping two arguments at the call would swap the values in the
            ' JSON without any error.
            lst_LineExtensionAmount_1.P__P = LineExtensionAmount
            lst_LineExtensionAmount_1.currencyID = LineExtensionAmountCurr
            lst_LineExtensionAmount.Add(lst_LineExtensionAmount_1)

            lst_TaxExclusiveAmount_1.P__P = TaxExclusiveAmount
            lst_TaxExclusiveAmount_1.currencyID = TaxExclusiveAmountCurr
            lst_TaxExclusiveAmount.Add(lst_TaxExclusiveAmount_1)

            lst_TaxInclusiveAmount_1.P__P = TaxInclusiveAmount
            lst_TaxInclusiveAmount_1.currencyID = TaxInclusiveAmountCurr
            lst_TaxInclusiveAmount.Add(lst_TaxInclusiveAmount_1)

            lst_AllowanceTotalAmount_1.P__P = AllowanceTotalAmount
            lst_AllowanceTotalAmount_1.currencyID = AllowanceTotalAmountCurr
            lst_AllowanceTotalAmount.Add(lst_AllowanceTotalAmount_1)

            lst_ChargeTotalAmount_1.P__P = ChargeTotalAmount
            lst_ChargeTotalAmount_1.currencyID = ChargeTotalAmountCurr
            lst_ChargeTotalAmount.Add(lst_ChargeTotalAmount_1)

            lst_PayableRoundingAmount_1.P__P = PayableRoundingAmount
            lst_PayableRoundingAmount_1.currencyID = PayableRoundingAmountCurr
            lst_PayableRoundingAmount.Add(lst_PayableRoundingAmount_1)

            lst_PayableAmount_1.P__P = PayableAmount
            lst_PayableAmount_1.currencyID = PayableAmountCurr
            lst_PayableAmount.Add(lst_PayableAmount_1)


            ' All seven elements are attached, so every total appears in the document even when
            ' its value is zero.
            LegalMonetaryTotal_1.LineExtensionAmount = lst_LineExtensionAmount
            LegalMonetaryTotal_1.TaxExclusiveAmount = lst_TaxExclusiveAmount
            LegalMonetaryTotal_1.TaxInclusiveAmount = lst_TaxInclusiveAmount
            LegalMonetaryTotal_1.AllowanceTotalAmount = lst_AllowanceTotalAmount
            LegalMonetaryTotal_1.ChargeTotalAmount = lst_ChargeTotalAmount
            LegalMonetaryTotal_1.PayableRoundingAmount = lst_PayableRoundingAmount
            LegalMonetaryTotal_1.PayableAmount = lst_PayableAmount

            lst_LMT.Add(LegalMonetaryTotal_1)
        Catch ex As Exception
            SaveErrorLogFile("Set_LegalMonetaryTotal - " & ex.Message, "")
            Return Nothing
        End Try
        Return lst_LMT
    End Function
    ''' <summary>
    ''' Line-level entries. Unlike the header version, both the discount and the surcharge are
    ''' always added, in that order, even with zero amounts or rates. Values are taken as text
    ''' without formatting.
    ''' </summary>
    Private Function Set_AllowanceCharge_Item(ByVal strChargeIndicator_Disc As String, ByVal strAllowanceChargeReason_Disc As String, ByVal strAmount_Disc As String, ByVal strCurrency_Disc As String, ByVal strMultiplierFactorNumeric_Disc As String, ByVal strChargeIndicator As String, ByVal strAllowanceChargeReason As String, ByVal strAmount As String, ByVal strCurrency As String, ByVal strMultiplierFactorNumeric As String) As List(Of DocumentInvoice.AllowanceCharge)

        ' Returns exactly two entries on success, discount at index 0 and surcharge at index 1,
        ' whatever the amounts.
        Dim lst_AllowCharge As New List(Of DocumentInvoice.AllowanceCharge)

        Try
            'Add Discount
            Dim AllowCharge_Discount As New DocumentInvoice.AllowanceCharge

            Dim lst_ChargeIndicator As New List(Of DocumentInvoice.ChargeIndicator)
            Dim lst_AllowanceChargeReason As New List(Of DocumentInvoice.AllowanceChargeReason)
            Dim lst_MultiplierFactorNumeric As New List(Of DocumentInvoice.MultiplierFactorNumeric)

            Dim lst_Amount As New List(Of DocumentInvoice.Amount)

            ' Line entries use DocumentInvoice.AllowanceCharge and also carry
            ' MultiplierFactorNumeric, filled from the row's rate.
            Dim ChargeIndicator As New DocumentInvoice.ChargeIndicator
            Dim AllowanceChargeReason As New DocumentInvoice.AllowanceChargeReason
            Dim MultiplierFactorNumeric As New DocumentInvoice.MultiplierFactorNumeric
            Dim Amount As New DocumentInvoice.Amount

            'Charge Indicator - Discount
            ChargeIndicator.P__P = strChargeIndicator_Disc
            lst_ChargeIndicator.Add(ChargeIndicator)

            'AllowanceChargeReason - Discount
            AllowanceChargeReason.P__P = strAllowanceChargeReason_Disc
            lst_AllowanceChargeReason.Add(AllowanceChargeReason)

            'MultiplierFactorNumeric - Discount
            MultiplierFactorNumeric.P__P = strMultiplierFactorNumeric_Disc
            lst_MultiplierFactorNumeric.Add(MultiplierFactorNumeric)

            'Amount - Discount 
            Amount.P__P = strAmount_Disc '(Mandotory Amount)
            Amount.currencyID = strCurrency_Disc
            lst_Amount.Add(Amount)

            'Add to list
            AllowCharge_Discount.ChargeIndicator = lst_ChargeIndicator
            AllowCharge_Discount.AllowanceChargeReason = lst_AllowanceChargeReason
            AllowCharge_Discount.MultiplierFactorNumeric = lst_MultiplierFactorNumeric
            AllowCharge_Discount.Amount = lst_Amount

            lst_AllowCharge.Add(AllowCharge_Discount)

            'Add Surcharge
            Dim AllowCharge_Surcharge As New DocumentInvoice.AllowanceCharge

            Dim lst_ChargeIndicator_Surch As New List(Of DocumentInvoice.ChargeIndicator)
            Dim lst_AllowanceChargeReason_Surch As New List(Of DocumentInvoice.AllowanceChargeReason)
            Dim lst_MultiplierFactorNumeric_Surch As New List(Of DocumentInvoice.MultiplierFactorNumeric)
            Dim lst_Amount_Surch As New List(Of DocumentInvoice.Amount)

            Dim ChargeIndicator_Surch As New DocumentInvoice.ChargeIndicator
            Dim AllowanceChargeReason_Surch As New DocumentInvoice.AllowanceChargeReason
            Dim MultiplierFactorNumeric_Surch As New DocumentInvoice.MultiplierFactorNumeric
            Dim Amount_Surch As New DocumentInvoice.Amount

            'Charge Indicator - Surcharge
            ChargeIndicator_Surch.P__P = strChargeIndicator
            lst_ChargeIndicator_Surch.Add(ChargeIndicator_Surch)

            'AllowanceChargeReason - Surcharge
            AllowanceChargeReason_Surch.P__P = strAllowanceChargeReason
            lst_AllowanceChargeReason_Surch.Add(AllowanceChargeReason_Surch)

            'MultiplierFactorNumeric - Surcharge
            MultiplierFactorNumeric_Surch.P__P = strMultiplierFactorNumeric
            lst_MultiplierFactorNumeric_Surch.Add(MultiplierFactorNumeric_Surch)

            'Amount - Surcharge 
            Amount_Surch.P__P = strAmount '(Mandotory Amount)
            Amount_Surch.currencyID = strCurrency
            lst_Amount_Surch.Add(Amount_Surch)

            'Add to list
            AllowCharge_Surcharge.ChargeIndicator = lst_ChargeIndicator_Surch
            AllowCharge_Surcharge.AllowanceChargeReason = lst_AllowanceChargeReason_Surch
            AllowCharge_Surcharge.MultiplierFactorNumeric = lst_MultiplierFactorNumeric_Surch
            AllowCharge_Surcharge.Amount = lst_Amount_Surch

            lst_AllowCharge.Add(AllowCharge_Surcharge)

        Catch ex As Exception
            SaveErrorLogFile("Set_AllowanceCharge_Item - " & ex.Message, "")
            Return Nothing
        End Try
        Return lst_AllowCharge
    End Function
    ''' <summary>
    ''' One tax subtotal per line. The percent and the exemption reason are always included, so an
    ''' empty reason from the caller is written as "".
    ''' </summary>
    Private Function Set_TaxTotal_Item(ByVal strTaxAmount As String, ByVal strTaxAmountCurrency As String, ByVal strSubTaxableAmount As String, ByVal strSubTaxableAmountCurrency As String, ByVal strSubTaxAmount As String, ByVal strSubTaxAmountCurrency As String, ByVal strTaxCategoryID As String, ByVal strPercent As String, ByVal strTaxScheme As String, ByVal strTaxSchemeID As String, ByVal strTaxSchemeAgencyID As String, ByVal strTaxExemptionReason As String) As List(Of TaxTotal_Item.TaxTotal)
        ' Holds one TaxTotal_Item.TaxTotal on success; on failure the catch returns Nothing in its
        ' place.
        Dim lst_TxTotal As New List(Of TaxTotal_Item.TaxTotal)

        Try
            Dim TaxTotal_1 As New TaxTotal_Item.TaxTotal

            Dim lst_TaxAmount As New List(Of DocumentInvoice.TaxAmount)
            Dim lst_TaxSubtotal As New List(Of TaxTotal_Item.TaxSubtotal)

            Dim TaxAmount As New DocumentInvoice.TaxAmount
            Dim TaxSubtotal_1 As New TaxTotal_Item.TaxSubtotal

            'TaxAmount
            TaxAmount.P__P = strTaxAmount
            TaxAmount.currencyID = strTaxAmountCurrency
            lst_TaxAmount.Add(TaxAmount)

            Dim lst_TaxableAmount As New List(Of DocumentInvoice.TaxableAmount)
            Dim lst_TaxAmount_Sub As New List(Of DocumentInvoice.TaxAmount)
            ' The line category uses DocumentInvoice.TaxCategory, while its TaxScheme and scheme
            ' ID reuse the header's Invoice_header types.
            Dim lst_TaxCategory As New List(Of DocumentInvoice.TaxCategory)


            Dim TaxableAmount As New DocumentInvoice.TaxableAmount
            Dim TaxAmount_P As New DocumentInvoice.TaxAmount
            Dim TaxCateg As New DocumentInvoice.TaxCategory

            TaxableAmount.P__P = strSubTaxableAmount
            TaxableAmount.currencyID = strSubTaxableAmountCurrency
            lst_TaxableAmount.Add(TaxableAmount)

            TaxAmount_P.P__P = strSubTaxAmount
            TaxAmount_P.currencyID = strSubTaxAmountCurrency
            lst_TaxAmount_Sub.Add(TaxAmount_P)

            Dim lst_ID_sub As New List(Of Invoice_Initial_ID.ID)

            Dim lst_Percent As New List(Of DocumentInvoice.Percent)
            Dim lst_TaxScheme As New List(Of Invoice_header_TaxCategory.TaxScheme)
            Dim lst_TaxExemptionReason As New List(Of DocumentInvoice.TaxExemptionReason)

            Dim ID_sub As New Invoice_Initial_ID.ID
            Dim P_Percent As New DocumentInvoice.Percent
            Dim TaxScheme_01 As New Invoice_header_TaxCategory.TaxScheme
            Dim ER_01 As New DocumentInvoice.TaxExemptionReason

            ' The line category ID is the row's LI_TaxType text, passed through unchanged.
            ID_sub.P__P = strTaxCategoryID
            lst_ID_sub.Add(ID_sub)

            'id
            Dim lst_ID As New List(Of Invoice_header_ID_SchemeAgencyID.ID)
            ' Uses the same three scheme values as the header: the scheme as value, plus schemeID
            ' and schemeAgencyID.
            Dim _ID As New Invoice_header_ID_SchemeAgencyID.ID
            _ID.P__P = strTaxScheme
            _ID.schemeID = strTaxSchemeID
            _ID.schemeAgencyID = strTaxSchemeAgencyID
            lst_ID.Add(_ID)

            TaxScheme_01.ID = lst_ID

            lst_TaxScheme.Add(TaxScheme_01)

            ' The row's tax rate text becomes Percent unchanged, with no formatting or range
            ' check.
            P_Percent.P__P = strPercent
            lst_Percent.Add(P_Percent)

            ER_01.P__P = strTaxExemptionReason
            lst_TaxExemptionReason.Add(ER_01)

            TaxCateg.ID = lst_ID_sub
            TaxCateg.Percent = lst_Percent
            TaxCateg.TaxScheme = lst_TaxScheme
            TaxCateg.TaxExemptionReason = lst_TaxExemptionReason

            lst_TaxCategory.Add(TaxCateg)


            'Add to list
            TaxSubtotal_1.TaxableAmount = lst_TaxableAmount
            TaxSubtotal_1.TaxAmount = lst_TaxAmount_Sub

            'parent
            TaxSubtotal_1.TaxCategory = lst_TaxCategory

            lst_TaxSubtotal.Add(TaxSubtotal_1)
            TaxTotal_1.TaxAmount = lst_TaxAmount
            TaxTotal_1.TaxSubtotal = lst_TaxSubtotal

            lst_TxTotal.Add(TaxTotal_1)
        Catch ex As Exception
            SaveErrorLogFile("Set_TaxTotal_Item - " & ex.Message, "")
            Return Nothing
        End Try

        Return lst_TxTotal

    End Function
    ''' <summary>
    ''' Builds one line: ID, quantity with unit code, line amount, allowances, tax, item, price and
    ''' price extension. Any exception returns Nothing, which leaves a null entry in the caller's
    ''' list.
    ''' </summary>
    Private Function Set_InvoiceLine(ByVal strInvoiceLineID As String, ByVal strInvoicedQuantity As String, ByVal strInvoicedQuantity_UnitCode As String, ByVal strLineExtensionAmount As String, ByVal strLineExtensionAmount_Currency As String, ByVal strChargeIndicator_Disc As String, ByVal strAllowanceChargeReason_Disc As String, ByVal strAllowanceCharge_Amt_Disc As String, ByVal strAllowanceCharge_Currency_Disc As String, ByVal strMultiplierFactorNumeric_Disc As String, ByVal strChargeIndicator As String, ByVal strAllowanceChargeReason As String, ByVal strAllowanceCharge_Amt As String, ByVal strAllowanceCharge_Currency As String, ByVal strMultiplierFactorNumeric As String, ByVal strTaxAmount As String, ByVal strTaxAmountCurrency As String, ByVal strSubTaxableAmount As String, ByVal strSubTaxableAmountCurrency As String, ByVal strSubTaxAmount As String, ByVal strSubTaxAmountCurrency As String, ByVal strTaxCategoryID As String, ByVal strPercent As String, ByVal strTaxScheme As String, ByVal strTaxSchemeID As String, ByVal strTaxSchemeAgencyID As String, ByVal strTaxExemptionReason As String, ByVal strItemClassificationCode As String, ByVal strItemClassificationCode_ListID As String, ByVal strItemClassificationCode_Class As String, ByVal strItemClassificationCode_Class_ListID As String, ByVal strItemDescription As String, ByVal strIdentificationCode As String, ByVal strPriceAmount As String, ByVal strPriceAmount_Current As String, ByVal strItemPriceExtension_Amount As String, ByVal ItemPriceExtension_Currency As String) As eInvoice.DocumentInvoice.InvoiceLine
        ' Created before the Try so the success path can return it. The catch returns Nothing
        ' instead of this partly filled object.
        Dim _InvoiceLine As New DocumentInvoice.InvoiceLine

        Try
            ' Failures inside Set_AllowanceCharge_Item or Set_TaxTotal_Item do not throw here.
            ' Those builders return Nothing, and the line is still returned without that section
            ' in the JSON.
            Dim lst_LN_LevelId_Select As New List(Of Invoice_Initial_ID.ID)
            Dim lst_LN_InvoicedQuantitySelect As New List(Of DocumentInvoice.InvoicedQuantity)
            Dim lst_LN_LineExtensionAmountSelect As New List(Of DocumentInvoice.LineExtensionAmount)

            Dim lst_LN_AllowanceCharge As New List(Of DocumentInvoice.AllowanceCharge)
            Dim lst_LN_TaxTotalSelect As New List(Of TaxTotal_Item.TaxTotal)
            Dim lst_LN_ItemSelct As New List(Of DocumentInvoice.Item)
            Dim lst_LN_PriceSelct As New List(Of DocumentInvoice.Price)
            Dim lst_LN_ItemPriceExtensionSelct As New List(Of DocumentInvoice.ItemPriceExtension)


            Dim LN_LevelId_1 As New Invoice_Initial_ID.ID
            Dim LN_InvoicedQuantity_1 As New DocumentInvoice.InvoicedQuantity
            Dim LN_LineExtensionAmount_1 As New DocumentInvoice.LineExtensionAmount

            Dim LN_AllowanceCharge_1 As New DocumentInvoice.AllowanceCharge
            Dim LN_TaxTotal_1 As New TaxTotal_Item.TaxTotal
            Dim LN_Item_1 As New DocumentInvoice.Item
            Dim LN_Price_1 As New DocumentInvoice.Price
            Dim LN_ItemPriceExtension_1 As New DocumentInvoice.ItemPriceExtension

            'LN_LevelId_1
            LN_LevelId_1.P__P = strInvoiceLineID '(Only in running number) (must be unique per document, starting from 1 – for first line item. (compulsory field)
            ' The line ID is the row's line-number text, passed through unchanged. Nothing here
            ' checks that it is unique or that it starts at 1.
            lst_LN_LevelId_Select.Add(LN_LevelId_1)
            _InvoiceLine.ID = lst_LN_LevelId_Select
            'LN_InvoicedQuantity_1 
            LN_InvoicedQuantity_1.P__P = strInvoicedQuantity
            ' The unit of measure becomes the quantity's unitCode attribute.
            LN_InvoicedQuantity_1.unitCode = strInvoicedQuantity_UnitCode
            lst_LN_InvoicedQuantitySelect.Add(LN_InvoicedQuantity_1)
            _InvoiceLine.InvoicedQuantity = lst_LN_InvoicedQuantitySelect
            'LN_LineExtensionAmount_1
            LN_LineExtensionAmount_1.P__P = strLineExtensionAmount
            LN_LineExtensionAmount_1.currencyID = strLineExtensionAmount_Currency
            lst_LN_LineExtensionAmountSelect.Add(LN_LineExtensionAmount_1)
            _InvoiceLine.LineExtensionAmount = lst_LN_LineExtensionAmountSelect

            'LN_AllowanceCharge_1
            _InvoiceLine.AllowanceCharge = Set_AllowanceCharge_Item(strChargeIndicator_Disc, strAllowanceChargeReason_Disc, strAllowanceCharge_Amt_Disc, strAllowanceCharge_Currency_Disc, strMultiplierFactorNumeric_Disc, strChargeIndicator, strAllowanceChargeReason, strAllowanceCharge_Amt, strAllowanceCharge_Currency, strMultiplierFactorNumeric)

            'LN_TaxTotal_1
            _InvoiceLine.TaxTotal = Set_TaxTotal_Item(strTaxAmount, strTaxAmountCurrency, strSubTaxableAmount, strSubTaxableAmountCurrency, strSubTaxAmount, strSubTaxAmountCurrency, strTaxCategoryID, strPercent, strTaxScheme, strTaxSchemeID, strTaxSchemeAgencyID, strTaxExemptionReason)

            'LN_Item_1
            Dim _CommodityClassification As New List(Of DocumentInvoice.CommodityClassification)
            ' The item gets two commodity classifications, one description and one origin country.
            ' Each list is built in full before it is attached.
            Dim Description As New List(Of DocumentInvoice.Description)
            Dim OriginCountry As New List(Of DocumentInvoice.OriginCountry)

            'CommodityClassification
            Dim CommodityClassification_01 As New DocumentInvoice.CommodityClassification
            Dim _description_01 As New DocumentInvoice.Description
            Dim originCountry_01 As New DocumentInvoice.OriginCountry

            Dim lst_ItemClassificationCode As New List(Of DocumentInvoice.ItemClassificationCode)
            Dim ItemClassificationCode_01 As New DocumentInvoice.ItemClassificationCode

            ' The tariff code is added first and the classification second. The list order is kept
            ' in the JSON, so it is part of the hashed text.
            ItemClassificationCode_01.P__P = strItemClassificationCode
            ItemClassificationCode_01.listID = strItemClassificationCode_ListID
            lst_ItemClassificationCode.Add(ItemClassificationCode_01)
            CommodityClassification_01.ItemClassificationCode = lst_ItemClassificationCode
            _CommodityClassification.Add(CommodityClassification_01)

            'child +1 & sub structure
            Dim CommodityClassification_02 As New DocumentInvoice.CommodityClassification
            Dim lst_ItemClassificationCode_2 As New List(Of DocumentInvoice.ItemClassificationCode)
            Dim ItemClassificationCode_02 As New DocumentInvoice.ItemClassificationCode

            ItemClassificationCode_02.P__P = strItemClassificationCode_Class
            ItemClassificationCode_02.listID = strItemClassificationCode_Class_ListID
            lst_ItemClassificationCode_2.Add(ItemClassificationCode_02)
            CommodityClassification_02.ItemClassificationCode = lst_ItemClassificationCode_2
            _CommodityClassification.Add(CommodityClassification_02)

            _description_01.P__P = strItemDescription
            Description.Add(_description_01)


            ' The origin country code uses InvoiceLine_ItemSub.IdentificationCode and is given no
            ' listID or listAgencyID, unlike the party country codes.
            Dim lst_Identify As New List(Of InvoiceLine_ItemSub.IdentificationCode)
            Dim itemi As New InvoiceLine_ItemSub.IdentificationCode
            itemi.P__P = strIdentificationCode
            lst_Identify.Add(itemi)
            originCountry_01.IdentificationCode = lst_Identify
            OriginCountry.Add(originCountry_01)

            'Item_01
            LN_Item_1.CommodityClassification = _CommodityClassification
            LN_Item_1.Description = Description
            LN_Item_1.OriginCountry = OriginCountry
            lst_LN_ItemSelct.Add(LN_Item_1)
            _InvoiceLine.Item = lst_LN_ItemSelct

            'LN_Price_1
            Dim lst_PriceAmount As New List(Of DocumentInvoice.PriceAmount)
            ' The unit price takes its currency from the caller, which passes the header currency.
            Dim PriceAmount_1 As New DocumentInvoice.PriceAmount

            PriceAmount_1.P__P = strPriceAmount
            PriceAmount_1.currencyID = strPriceAmount_Current
            lst_PriceAmount.Add(PriceAmount_1)
            LN_Price_1.PriceAmount = lst_PriceAmount
            lst_LN_PriceSelct.Add(LN_Price_1)
            _InvoiceLine.Price = lst_LN_PriceSelct


            'LN_ItemPriceExtension_1
            Dim lst_Amount As New List(Of DocumentInvoice.Amount)
            ' The price extension amount is the caller's value, with its own currency argument.
            Dim Amount_1 As New DocumentInvoice.Amount

            Amount_1.P__P = strItemPriceExtension_Amount
            Amount_1.currencyID = ItemPriceExtension_Currency
            lst_Amount.Add(Amount_1)
            LN_ItemPriceExtension_1.Amount = lst_Amount
            lst_LN_ItemPriceExtensionSelct.Add(LN_ItemPriceExtension_1)
            _InvoiceLine.ItemPriceExtension = lst_LN_ItemPriceExtensionSelct

        Catch ex As Exception
            SaveErrorLogFile("Set_InvoiceLine - " & ex.Message, "")
            Return Nothing
        End Try

        Return _InvoiceLine

    End Function
    ''' <summary>
    ''' Returns the SHA-256 of the UTF-8 bytes as lowercase hex, or "" if anything throws.
    ''' </summary>
    Function GetSha256FromString(ByVal strData As String) As String
        ' Starts as "" so the catch and the success path share a single return.
        Dim strResult As String = ""
        Try

            ' Hashing the UTF-8 bytes rather than the string's UTF-16 form keeps the hash over the
            ' same bytes that Base64Encode produces.
            Dim message As Byte() = System.Text.Encoding.UTF8.GetBytes(strData)
            'Create hashString
            Dim hashString As New System.Security.Cryptography.SHA256Managed()
            Dim hashValue As String = ""
            'Compute hash
            Dim hashByte = hashString.ComputeHash(message)
            ' "{0:x2}" gives two lowercase hex digits per byte, so byte 10 becomes "0a". A
            ' successful hash always comes to 64 characters.
            For Each x In hashByte
                hashValue &= String.Format("{0:x2}", x)
            Next
            strResult = hashValue

        Catch ex As Exception
            ' Any failure returns "". The caller does not check for it before setting
            ' documentHash.
            strResult = ""
        End Try

        Return strResult
    End Function
    ''' <summary>
    ''' Returns the Base64 of the UTF-8 bytes, or "" if anything throws.
    ''' </summary>
    Function Base64Encode(ByVal plainText As String) As String
        Dim strResult As String = ""
        Try
            ' Uses UTF-8 like the hash, so both describe the same bytes. Non-ASCII characters in
            ' names or addresses become multi-byte sequences in both.
            Dim plainTextBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(plainText)
            ' Every 3 bytes become 4 characters, and a short final group is padded with "=". For
            ' example, 5 bytes give 8 characters ending in one "=".
            strResult = System.Convert.ToBase64String(plainTextBytes)
        Catch ex As Exception
            strResult = ""

        End Try

        Return strResult
    End Function
    ''' <summary>
    ''' Requests a token with the client credentials and stores it through the cloud service for
    ''' reuse. Returns the parsed token, or Nothing when the status is not 200 or any step throws.
    ''' </summary>
    Private Function LoginAsTaxpayerSystem() As TaxpayerSystem
        ' A relative path joined to _apiBaseUrl, so the token endpoint shares its base with the
        ' submission and details calls.
        Dim strURL As String = "connect/token"
        ' A service client of its own, used only to store the token.
        Dim Obj_Service = New CloudAPI.Service1Client
        Dim Obj_DS = New DataSet

        Dim strMethodLog As String
        strMethodLog = "LoginAsTaxpayerSystem - "

        Try
            Dim client As RestClient
            client = New RestClient(_apiBaseUrl + strURL)
            ' No client-side timeout, so an unanswered token request blocks the polling thread the
            ' same way a hung submission does.
            client.Timeout = -1
            Dim request As RestRequest
            request = New RestRequest(Method.POST)
            ' The credentials travel in the body as form fields; no Authorization header is sent
            ' on this call.
            request.AddHeader("Content-Type", "application/x-www-form-urlencoded")
            ' Client-credentials token request, sent form-encoded and asking for the InvoicingAPI
            ' scope.
            request.AddParameter("client_id", _clientId)
            request.AddParameter("client_secret", _clientSecret)
            request.AddParameter("grant_type", "client_credentials")
            request.AddParameter("scope", "InvoicingAPI")

            Dim response As IRestResponse
            response = client.Execute(request)
            ' Same enum-to-number conversion as for the submission, so success reads as "200".
            Dim strRtnCode As String = response.StatusCode

            SaveTransLogFile(strRtnCode, "")
            SaveTransLogFile(response.Content, "")

            Dim Obj_TaxpayerSystem As TaxpayerSystem

            ' Only 200 is accepted. Any other code logs the response body to the error log and
            ' returns Nothing.
            If strRtnCode = "200" Then
                ' A 200 reply with an empty body makes this Nothing. The next line then throws
                ' into the catch, and the caller gets Nothing.
                Obj_TaxpayerSystem = JsonConvert.DeserializeObject(Of TaxpayerSystem)(response.Content)

                ' The four fields are copied out only to pass them to Cloud_InsertToken. The
                ' deserialized object itself is what the caller receives.
                Dim _access_token As String = Obj_TaxpayerSystem.access_token
                Dim _expires_in As Integer = Obj_TaxpayerSystem.expires_in
                Dim _token_type As String = Obj_TaxpayerSystem.token_type
                Dim _scope As String = Obj_TaxpayerSystem.scope

                ' Storing the token fills table 2 for later polls, so those passes reuse it
                ' without logging in. If storing throws, the function returns Nothing even though
                ' a token was received, and this pass submits nothing.
                Obj_DS = Obj_Service.Cloud_InsertToken(_access_token, _expires_in, _token_type, _scope)

                Dim strResultCode As String = Obj_DS.Tables(0).Rows(0).Item("strResultCode")
                Dim strResultText As String = Obj_DS.Tables(0).Rows(0).Item("strResultText")

                SaveTransLogFile(strMethodLog + "insert token DB successful", "")

                Return Obj_TaxpayerSystem

            Else
                SaveErrorLogFile(strMethodLog + response.Content, "")
                Return Nothing
            End If
        Catch ex As Exception
            SaveErrorLogFile(strMethodLog + ex.Message, "")
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Fetches document details after acceptance. With a long ID, it builds the verification link,
    ''' renders it as a QR image and sends the image with the raw details to the cloud service.
    ''' </summary>
    Private Sub Func_GetDocumentDetails(strUuid As String, Obj_TaxpayerSystem As TaxpayerSystem)
        Dim strMethodLog As String
        Dim strURL As String
        strMethodLog = "Func_GetDocumentDetails - "
        ' The version is fixed at 1.0 here and does not follow the invoice version used for
        ' submission.
        strURL = "api/v1.0/documents/{uuid}/details"

        Try

            SaveTransLogFile("strUuid: " & strUuid, "")
            ' The uuid is inserted into the path as is, with no URL encoding.
            strURL = Replace(strURL, "{uuid}", strUuid)

            Dim client As RestClient
            ' Same base URL as the submission, with the details path appended directly.
            client = New RestClient(_apiBaseUrl + strURL)

            ' The full request URL is logged before the call, so a failed lookup can be matched to
            ' the exact path it used.
            SaveTransLogFile("strURL: " & _apiBaseUrl & strURL, "")

            client.Timeout = -1

            Dim request As RestRequest
            ' A GET carrying only the bearer header; no body is sent.
            request = New RestRequest(Method.GET)
            request.AddHeader("Authorization", "Bearer " & Obj_TaxpayerSystem.access_token)

            Dim response As IRestResponse = client.Execute(request)
            Dim strRtnCode As String = response.StatusCode

            SaveTransLogFile(strRtnCode, "")
            SaveTransLogFile(response.Content, "")

            ' Only 200 continues. Other codes are logged, and nothing is stored for this document.
            If strRtnCode = "200" Then

                ' A 200 reply with an empty body gives Nothing here. Reading longId below then
                ' throws into the outer catch, and nothing is stored.
                Dim _Root As GetDocumentDetails.Root = JsonConvert.DeserializeObject(Of GetDocumentDetails.Root)(response.Content)

                ' The raw reply text, not the parsed object, is what is sent in the cloud update.
                Dim strContent As String = response.Content

                SaveTransLogFile("Content: " & strContent, "")

                ' The placeholders are replaced by the document's uuid and long ID, and the result
                ' is prefixed with the portal base. Uuid "U1" and long ID "L9" yield
                ' _apiBaseUrl_portal + "U1/share/L9", so that base must end in "/".
                Dim strVerificationLink As String = "{uuid}/share/{longid}"
                Dim strLongId As String = _Root.longId
                ' The submission UID for the cloud update comes from this reply, not from the
                ' submission response.
                Dim strSubmissionUid As String = _Root.submissionUid

                SaveTransLogFile("Long ID: " & strLongId, "")

                ' An absent longId is Nothing, which VB compares equal to "" here. It is therefore
                ' treated as empty, and no link is built.
                If strLongId <> "" Then

                    strVerificationLink = Replace(strVerificationLink, "{uuid}", strUuid)
                    strVerificationLink = Replace(strVerificationLink, "{longid}", strLongId)
                    strVerificationLink = _apiBaseUrl_portal + strVerificationLink

                    SaveTransLogFile(strVerificationLink, "")


                End If

                ' Errors in QR creation or in the cloud update are caught and logged here.
                Try

                    ' A separate service client from the one in Func_SendInvoice.
                    Dim Obj_Service = New CloudAPI.Service1Client
                    Dim Obj_DS = New DataSet

                    Dim bytefile As Byte()

                    ' Stays "" when no QR is made, which keeps the delete step below from running.
                    Dim strFile As String = ""

                    If strLongId <> "" Then
                        Dim value = strVerificationLink
                        ' EncodeText picks the smallest QR version that fits the link at medium
                        ' error correction, so a longer link gives a larger symbol and a larger
                        ' image.
                        Dim qr = QrCode.EncodeText(value, QrCode.Ecc.Medium)
                        ' "QR" is relative to the process's current working directory, which need
                        ' not be the executable's folder.
                        If Not (Directory.Exists("QR")) Then
                            Directory.CreateDirectory("QR")
                        End If
                        ' The file name is the document uuid, so a repeat lookup for the same
                        ' document overwrites the same file.
                        strFile = Path.Combine("QR", strUuid & ".jpg")
                        ' Scale is 10 pixels per module with a 3-module border on each side. A
                        ' version 5 code has 37 modules, giving (37 + 2 × 3) × 10 = 430 pixels per
                        ' side.
                        qr.SaveAsPng(strFile, 10, 3)
                        SaveTransLogFile(strFile, "")
                        ' The saved file is read back so the image bytes can be sent to the
                        ' service. The file stays on disk unless the delete step below runs.
                        bytefile = File.ReadAllBytes(strFile)
                    Else
                        ' With no long ID the image argument is Nothing, and the update call still
                        ' goes out with the details text.
                        bytefile = Nothing
                    End If

                    ' This runs even when there is no long ID, passing an empty link and Nothing
                    ' as the image.
                    Obj_DS = Obj_Service.Cloud_UpdateDocData_Invoice(strSubmissionUid, strUuid, strLongId, strContent, bytefile)

                    ' A missing result row throws into the inner catch after the update has
                    ' already been sent, and the local file then stays.
                    Dim strResultCode As String = Obj_DS.Tables(0).Rows(0).Item("strResultCode")
                    Dim strResultText As String = Obj_DS.Tables(0).Rows(0).Item("strResultText")

                    SaveTransLogFile("Func_GetDocumentDetails-Update Long id to DB successful", "")

                    ' The local file is deleted only when the result code is not "0". With "0", it
                    ' stays in the QR folder.
                    If strFile <> "" Then
                        If strResultCode <> "0" Then
                            File.Delete(strFile)
                        End If
                    End If
                Catch ex As Exception
                    ' Errors here are logged without rethrowing, so Func_SendInvoice sees a normal
                    ' return.
                    SaveErrorLogFile(strMethodLog & ex.Message, "")
                End Try

            End If

        Catch ex As Exception
            ' Covers the HTTP call and the parsing. Any failure there is logged to the error log
            ' only.
            SaveErrorLogFile(strMethodLog & ex.Message, "")
        End Try

    End Sub
End Module
