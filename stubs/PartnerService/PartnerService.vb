''' <summary>
''' Stand-in for the lender's partner document service, which can't be had here. It answers the
''' paths that LoanApiClient builds with the StringDecoder stand-in, which gives each key back as
''' its text, from the agreements in agreements.json, and keeps signing links and uploaded
''' documents in memory. It listens on loopback only.
''' </summary>
Public NotInheritable Class PartnerService

    ' The StringDecoder keys, as text, that the client's paths carry.
    Private Const AgreementKey As String = "-1209170945"
    Private Const LinkKey As String = "-1209171379"
    Private Const DocumentKey As String = "-1209171362"
    Private Const BalanceKey As String = "-1209171418"

    Private ReadOnly prefix As String
    Private ReadOnly partnerKey As String
    Private ReadOnly agreements As List(Of JObject)
    Private ReadOnly links As New Dictionary(Of String, String)
    Private ReadOnly documents As New List(Of StoredDocument)

    ''' <summary>
    ''' An uploaded file, under the document ID it was given.
    ''' </summary>
    Private NotInheritable Class StoredDocument
        Public id As Integer
        Public agreementNo As String
        Public documentType As String
        Public fileName As String
        Public content As Byte()
    End Class

    Private Sub New(ByVal srvCode As String, ByVal key As String)
        prefix = "/partner/" & srvCode & AgreementKey
        partnerKey = key
        agreements = JArray.Parse(System.IO.File.ReadAllText(System.IO.Path.Combine(AppContext.BaseDirectory, "agreements.json"))).OfType(Of JObject)().ToList()
    End Sub

    ''' <summary>
    ''' Arguments URL SRVCODE KEY replace the defaults http://localhost:5080, DEMO and demo-key.
    ''' </summary>
    Public Shared Sub Main(ByVal args As String())
        Dim app As WebApplication = If(args.Length >= 3, Start(args(0), args(1), args(2)), Start("http://localhost:5080", "DEMO", "demo-key"))
        app.WaitForShutdown()
    End Sub

    ''' <summary>
    ''' Starts the service on the loopback port of url and returns the running app.
    ''' </summary>
    Public Shared Function Start(ByVal url As String, ByVal srvCode As String, ByVal key As String) As WebApplication
        Dim builder As WebApplicationBuilder = WebApplication.CreateBuilder()
        builder.Logging.SetMinimumLevel(LogLevel.Warning)
        builder.WebHost.ConfigureKestrel(Sub(options) options.ListenLocalhost(New Uri(url).Port))
        Dim app As WebApplication = builder.Build()
        Dim service As New PartnerService(srvCode, key)
        CType(app, IApplicationBuilder).Run(AddressOf service.HandleAsync)
        app.StartAsync().Wait()
        Console.WriteLine("Partner service stand-in listening on " & url & ", service code " & srvCode)
        Return app
    End Function

    Private Async Function HandleAsync(ByVal context As HttpContext) As Task
        Dim request As HttpRequest = context.Request
        Dim path As String = request.Path.Value
        If request.Headers(HeaderNames.Authorization).ToString() <> "Bearer " & partnerKey Then
            context.Response.StatusCode = 401
            Return
        End If
        If Not path.StartsWith(prefix, StringComparison.Ordinal) Then
            context.Response.StatusCode = 404
            Return
        End If
        Dim rest As String = path.Substring(prefix.Length)
        Dim appKeyAt As Integer = rest.IndexOf("/partner/", StringComparison.Ordinal)
        If appKeyAt >= 0 Then
            ' {lmsAppId}/partner/{documentId}
            Dim byApp As JObject = agreements.FirstOrDefault(Function(a) CStr(a("lmsAppId")) = rest.Substring(0, appKeyAt))
            Dim id As Integer
            Integer.TryParse(rest.Substring(appKeyAt + "/partner/".Length), id)
            If request.Method = "GET" AndAlso byApp IsNot Nothing Then
                Await SendDocumentAsync(context, CStr(byApp("agreementNo")), id)
            Else
                context.Response.StatusCode = 404
            End If
            Return
        End If

        ' The longest agreement number that the rest of the path starts with.
        Dim agreement As JObject = agreements.Where(Function(a) rest.StartsWith(CStr(a("agreementNo")), StringComparison.Ordinal)).OrderByDescending(Function(a) CStr(a("agreementNo")).Length).FirstOrDefault()
        If agreement Is Nothing Then
            context.Response.StatusCode = 404
            Return
        End If
        Dim agreementNo As String = CStr(agreement("agreementNo"))
        Dim tail As String = rest.Substring(agreementNo.Length)
        Dim isGet As Boolean = request.Method = "GET"
        If isGet AndAlso tail.Length = 0 Then
            Await SendJsonAsync(context, 200, agreement("record"))
        ElseIf request.Method = "POST" AndAlso tail = LinkKey Then
            Await SubmitLinkAsync(context, agreementNo)
        ElseIf isGet AndAlso tail = BalanceKey Then
            Await SendJsonAsync(context, 200, New JObject(New JProperty("statusCode", "200"), New JProperty("message", Outstanding(agreement))))
        ElseIf request.Method = "POST" AndAlso tail.StartsWith(DocumentKey, StringComparison.Ordinal) Then
            Await UploadAsync(context, agreement, tail.Substring(DocumentKey.Length))
        ElseIf isGet AndAlso tail.StartsWith(DocumentKey, StringComparison.Ordinal) Then
            ' {documentId}{suffix}: whatever follows the ID's digits is ignored.
            Dim digits As New String(tail.Substring(DocumentKey.Length).TakeWhile(AddressOf Char.IsDigit).ToArray())
            Dim id As Integer
            Integer.TryParse(digits, id)
            Await SendDocumentAsync(context, agreementNo, id)
        Else
            context.Response.StatusCode = 404
        End If
    End Function

    Private Async Function SubmitLinkAsync(ByVal context As HttpContext, ByVal agreementNo As String) As Task
        Dim link As String = Nothing
        Using reader As New System.IO.StreamReader(context.Request.Body)
            Try
                link = CStr(JObject.Parse(Await reader.ReadToEndAsync())("agreementSigningUrl"))
            Catch ex As Newtonsoft.Json.JsonException
            End Try
        End Using
        If String.IsNullOrEmpty(link) Then
            Await SendErrorsAsync(context, {"agreementSigningUrl is missing or empty."})
            Return
        End If
        SyncLock links
            links(agreementNo) = link
        End SyncLock
        Console.WriteLine("Signing link for " & agreementNo & ": " & link)
        context.Response.StatusCode = 201
    End Function

    Private Async Function UploadAsync(ByVal context As HttpContext, ByVal agreement As JObject, ByVal documentType As String) As Task
        Dim agreementNo As String = CStr(agreement("agreementNo"))
        Dim files As New List(Of StoredDocument)
        ' The media type is not a multipart one, so the boundary is read from the header itself.
        Dim contentType As String = If(context.Request.ContentType, "")
        Dim boundaryAt As Integer = contentType.IndexOf("boundary=", StringComparison.OrdinalIgnoreCase)
        If boundaryAt >= 0 Then
            Dim boundary As String = contentType.Substring(boundaryAt + "boundary=".Length).Split(";"c)(0).Trim().Trim(""""c)
            Dim reader As New MultipartReader(boundary, context.Request.Body)
            Dim section As MultipartSection = Await reader.ReadNextSectionAsync()
            While section IsNot Nothing
                Dim disposition As ContentDispositionHeaderValue = Nothing
                If ContentDispositionHeaderValue.TryParse(section.ContentDisposition, disposition) AndAlso HeaderUtilities.RemoveQuotes(disposition.Name).Value = "Files" AndAlso disposition.FileName.HasValue Then
                    Dim buffer As New System.IO.MemoryStream()
                    Await section.Body.CopyToAsync(buffer)
                    files.Add(New StoredDocument With {.agreementNo = agreementNo, .documentType = documentType, .fileName = HeaderUtilities.RemoveQuotes(disposition.FileName).Value, .content = buffer.ToArray()})
                End If
                section = Await reader.ReadNextSectionAsync()
            End While
        End If

        Dim problems As New List(Of String)
        If files.Count = 0 Then problems.Add("No file was sent.")
        If Not agreement("requiredDocuments").Values(Of String)().Contains(documentType) Then problems.Add("Document type '" & documentType & "' is not required for agreement " & agreementNo & ".")
        If problems.Count > 0 Then
            Await SendErrorsAsync(context, problems)
            Return
        End If
        SyncLock documents
            For Each file As StoredDocument In files
                file.id = documents.Count + 1
                documents.Add(file)
                Console.WriteLine("Stored document " & file.id & " of " & agreementNo & ": " & file.documentType & ", " & file.fileName & ", " & file.content.Length & " bytes")
            Next
        End SyncLock
        context.Response.StatusCode = 201
    End Function

    ' Names the required document types of the agreement that have no upload yet.
    Private Function Outstanding(ByVal agreement As JObject) As String
        Dim agreementNo As String = CStr(agreement("agreementNo"))
        Dim missing As List(Of String)
        SyncLock documents
            missing = agreement("requiredDocuments").Values(Of String)().Where(Function(t) Not documents.Any(Function(d) d.agreementNo = agreementNo AndAlso d.documentType = t)).ToList()
        End SyncLock
        If missing.Count = 0 Then Return "No documents are outstanding for agreement " & agreementNo & "."
        Return "Outstanding documents for agreement " & agreementNo & ": " & String.Join(", ", missing)
    End Function

    Private Async Function SendDocumentAsync(ByVal context As HttpContext, ByVal agreementNo As String, ByVal id As Integer) As Task
        Dim document As StoredDocument
        SyncLock documents
            document = documents.FirstOrDefault(Function(d) d.id = id AndAlso d.agreementNo = agreementNo)
        End SyncLock
        If document Is Nothing Then
            context.Response.StatusCode = 404
            Return
        End If
        context.Response.StatusCode = 200
        context.Response.ContentType = "application/octet-stream"
        context.Response.Headers(HeaderNames.ContentDisposition) = "attachment; filename=" & document.fileName
        Await context.Response.Body.WriteAsync(document.content)
    End Function

    Private Shared Async Function SendErrorsAsync(ByVal context As HttpContext, ByVal problems As IEnumerable(Of String)) As Task
        Await SendJsonAsync(context, 400, New JObject(New JProperty("errors", New JArray(problems.Select(Function(m) New JObject(New JProperty("message", m)))))))
    End Function

    Private Shared Async Function SendJsonAsync(ByVal context As HttpContext, ByVal status As Integer, ByVal json As JToken) As Task
        context.Response.StatusCode = status
        context.Response.ContentType = "application/json"
        Await context.Response.WriteAsync(json.ToString(Newtonsoft.Json.Formatting.None))
    End Function
End Class
