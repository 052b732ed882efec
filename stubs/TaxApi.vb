' Stand-in for the tax authority's e-invoice API (not the real API): an HttpListener that issues
' and checks tokens, checks each submitted document's hash and code number, and keeps what it
' accepted for the document details.
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Class TaxApi
    Private Const TokenLifetime As Integer = 3600
    Private ReadOnly _clientId, _clientSecret As String
    Private ReadOnly _listener As New HttpListener
    Private ReadOnly _tokens As New Dictionary(Of String, Date)
    Public ReadOnly Accepted As New Dictionary(Of String, JObject)
    Public TokenRequests, Submissions As Integer

    Public Sub New(clientId As String, clientSecret As String)
        _clientId = clientId
        _clientSecret = clientSecret
    End Sub

    Public Sub Start(baseUrl As String)
        _listener.Prefixes.Add(baseUrl)
        _listener.Start()
        Dim worker As New Thread(AddressOf Serve) With {.IsBackground = True}
        worker.Start()
    End Sub

    Public Sub [Stop]()
        _listener.Close()
    End Sub

    Private Sub Serve()
        Do While _listener.IsListening
            Dim context As HttpListenerContext
            Try
                context = _listener.GetContext()
            Catch ex As Exception
                Return
            End Try
            Dim request = context.Request
            Dim body As String = New StreamReader(request.InputStream, Encoding.UTF8).ReadToEnd()
            Dim status As Integer
            Dim answer As String = ""
            SyncLock Accepted
                status = Handle(request.HttpMethod, request.Url.AbsolutePath.Substring(1), request.Headers("Authorization"), body, answer)
            End SyncLock
            Console.WriteLine("[tax api] " & request.HttpMethod & " " & request.Url.AbsolutePath & " -> " & status & " " & answer)
            Dim bytes = Encoding.UTF8.GetBytes(answer)
            context.Response.StatusCode = status
            context.Response.ContentType = "application/json"
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            context.Response.Close()
        Loop
    End Sub

    Private Function Handle(method As String, path As String, authorization As String, body As String, ByRef answer As String) As Integer
        If method = "POST" AndAlso path = "connect/token" Then
            ' The form is read by hand: loading System.Web here would swap the process's configuration.
            Dim form = body.Split("&"c).Select(Function(p) p.Split("="c)).ToDictionary(Function(p) Uri.UnescapeDataString(p(0)), Function(p) Uri.UnescapeDataString(p.Last().Replace("+", " ")))
            Return IssueToken(form, answer)
        End If
        Dim submission = Regex.Match(path, "^api/v[^/]+/documentsubmissions/?$")
        Dim details = Regex.Match(path, "^api/v1\.0/documents/([^/]+)/details$")
        If Not submission.Success AndAlso Not details.Success Then Return Failure(404, "No such resource: " & path, answer)
        Dim issued As Date
        If authorization Is Nothing OrElse Not authorization.StartsWith("Bearer ") OrElse Not _tokens.TryGetValue(authorization.Substring(7), issued) OrElse issued.AddSeconds(TokenLifetime) < Date.Now Then
            Return Failure(401, "Missing, unknown or expired access token", answer)
        End If
        If method = "POST" AndAlso submission.Success Then Return Submit(body, answer)
        If method = "GET" AndAlso details.Success Then Return Describe(details.Groups(1).Value, answer)
        Return Failure(405, method & " is not allowed on " & path, answer)
    End Function

    Private Function IssueToken(form As Dictionary(Of String, String), ByRef answer As String) As Integer
        TokenRequests += 1
        Dim value = Function(key As String) If(form.ContainsKey(key), form(key), Nothing)
        If value("client_id") <> _clientId OrElse value("client_secret") <> _clientSecret OrElse value("grant_type") <> "client_credentials" Then
            answer = JsonConvert.SerializeObject(New With {.error = "invalid_client"})
            Return 400
        End If
        Dim token As String = Guid.NewGuid().ToString("N")
        _tokens(token) = Date.Now
        answer = JsonConvert.SerializeObject(New With {.access_token = token, .expires_in = TokenLifetime, .token_type = "Bearer", .scope = value("scope")})
        Return 200
    End Function

    Private Function Submit(body As String, ByRef answer As String) As Integer
        Submissions += 1
        Dim documents As JArray
        Try
            documents = JObject.Parse(body)("documents")
        Catch ex As Exception
            Return Failure(400, "The request body is not a submission: " & ex.Message, answer)
        End Try
        If documents Is Nothing OrElse documents.Count = 0 Then Return Failure(400, "No documents", answer)
        Dim submissionUid As String = Guid.NewGuid().ToString("N").Substring(0, 26).ToUpper()
        Dim received As New List(Of JObject)
        For Each document As JObject In documents
            Dim codeNumber As String = document.Value(Of String)("codeNumber")
            Dim bytes As Byte()
            Dim invoice As JObject
            Try
                bytes = Convert.FromBase64String(document.Value(Of String)("document"))
                invoice = JObject.Parse(Encoding.UTF8.GetString(bytes))
            Catch ex As Exception
                Return Failure(400, "Document " & codeNumber & " is not Base64-encoded JSON: " & ex.Message, answer)
            End Try
            Dim hash As String = String.Concat(SHA256.Create().ComputeHash(bytes).Select(Function(b) b.ToString("x2")))
            If hash <> document.Value(Of String)("documentHash") Then Return Failure(400, "Document " & codeNumber & ": documentHash does not match the document", answer)
            If CStr(invoice.SelectToken("Invoice[0].ID[0]._")) <> codeNumber Then Return Failure(400, "Document " & codeNumber & ": codeNumber does not match the invoice ID", answer)
            If Accepted.Values.Any(Function(d) d.Value(Of String)("internalId") = codeNumber) OrElse received.Any(Function(d) d.Value(Of String)("internalId") = codeNumber) Then
                Return Failure(422, "Duplicate submission of invoice " & codeNumber, answer)
            End If
            received.Add(New JObject(New JProperty("uuid", Guid.NewGuid().ToString("N").Substring(0, 26).ToUpper()), New JProperty("submissionUid", submissionUid),
                                     New JProperty("longId", Guid.NewGuid().ToString("N").ToUpper()), New JProperty("internalId", codeNumber),
                                     New JProperty("status", "Valid"), New JProperty("dateTimeReceived", Date.UtcNow), New JProperty("dateTimeValidated", Date.UtcNow),
                                     New JProperty("dateTimeIssued", Date.UtcNow), New JProperty("document", invoice)))
        Next
        For Each document In received
            Accepted(document.Value(Of String)("uuid")) = document
        Next
        answer = JsonConvert.SerializeObject(New With {submissionUid, .acceptedDocuments = received.Select(Function(d) New With {.uuid = d("uuid"), .invoiceCodeNumber = d("internalId")}), .rejectedDocuments = New Object() {}})
        Return 202
    End Function

    Private Function Describe(uuid As String, ByRef answer As String) As Integer
        If Not Accepted.ContainsKey(uuid) Then Return Failure(404, "No document with uuid " & uuid, answer)
        Dim details = CType(Accepted(uuid).DeepClone(), JObject)
        details.Remove("document")
        answer = details.ToString(Formatting.None)
        Return 200
    End Function

    Private Shared Function Failure(status As Integer, message As String, ByRef answer As String) As Integer
        answer = JsonConvert.SerializeObject(New With {.statusCode = status, .message = message})
        Return status
    End Function
End Class
