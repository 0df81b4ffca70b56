''' <summary>
''' LoanApiClient's calls, with the client created as Main creates it, against the partner-service
''' stand-in started in-process on a loopback port, afresh for each test.
''' </summary>
Public NotInheritable Class LoanApiClientTests

    ''' <summary>
    ''' Every test binds this one port, including the HttpListener test. Each service must therefore
    ''' be disposed by its Using before another starts.
    ''' </summary>
    Private Const Url As String = "http://localhost:5181"

    Private Shared Function StartService() As Microsoft.AspNetCore.Builder.WebApplication
        ' These are the service code and key that NewClient uses by default, so its requests pass
        ' the Bearer check. Any other key gets 401.
        Return PartnerService.Start(Url, "DEMO", "demo-key")
    End Function

    Private Shared Function NewClient(Optional ByVal partnerKey As String = "demo-key") As LoanApiClient
        Return New LoanApiClient(Url, "DEMO", partnerKey)
    End Function

    Private Shared Function UploadOne(ByVal client As LoanApiClient, ByVal agreementNo As String, ByVal documentType As String, ByVal file As UploadFile) As UploadResult
        Return client.UploadFiles(agreementNo, New UploadRequest With {.documentType = documentType, .files = New List(Of UploadFile) From {file}})
    End Function

    <Fact>
    Public Sub FetchRecordGivesTheLoanRecord()
        Using service = StartService()
            ' The expected values below come from the A-1001 entry of the agreements.json file
            ' that the service reads at start.
            Dim result As OperationResult = NewClient().FetchRecord("A-1001")
            Assert.Equal("200", result._statusCode)
            Assert.Equal("PERSONAL", result._data.type)
            Assert.Equal(15000D, result._data.amount.value)
            Assert.Equal("EUR", result._data.amount.currency)
            Assert.Equal("2026-03-02", result._data.registrationDate)
            Assert.Equal("2029-03-15", result._data.theoreticalLastRepaymentDate)
            Assert.Equal(2, result._data.arrears.Count)
            Assert.Equal(250.5D, result._data.arrears(0).amount.value)
            Assert.Equal("2026-10-15", result._data.arrears(0).dueDate)
        End Using
    End Sub

    <Fact>
    Public Sub SubmitRecordPostsTheSigningLink()
        Using service = StartService()
            Dim result As OperationResult = NewClient().SubmitRecord("A-1001", New AgreementLink With {.agreementSigningUrl = "https://sign.example/a"})
            Assert.Equal("201", result._statusCode)
        End Using
    End Sub

    <Fact>
    Public Sub AnUploadedTypeIsNoLongerOutstanding()
        Using service = StartService()
            Dim client As LoanApiClient = NewClient()
            ' Before the upload, the balance message names CONTRACT as outstanding. Afterwards it
            ' still names ID, so A-1002 requires both types.
            Assert.Contains("CONTRACT", client.FetchDetails("A-1002").message)
            Dim upload As UploadResult = UploadOne(client, "A-1002", "CONTRACT", New UploadFile With {.fileName = "contract.txt", .buffer = {1, 2, 3}})
            Assert.Equal("201", upload.statusCode)
            Dim balance As ApiResult = client.FetchDetails("A-1002")
            Assert.Equal("200", balance.statusCode)
            Assert.Contains("ID", balance.message)
            Assert.DoesNotContain("CONTRACT", balance.message)
        End Using
    End Sub

    <Fact>
    Public Sub BothDownloadsGiveBackTheUploadedDocument()
        Using service = StartService()
            Dim client As LoanApiClient = NewClient()
            ' The bytes include 0 and 255 to show the content comes back unaltered in both
            ' downloads.
            Dim bytes As Byte() = {0, 255, 37, 80, 68, 70}
            UploadOne(client, "A-1001", "ID", New UploadFile With {.fileName = "id.pdf", .buffer = bytes})
            ' A fresh service gives its first stored document ID 1. The first download goes
            ' through app ID LMS-5001. The second goes through the agreement, and its "/x" suffix
            ' is ignored after the ID's digits.
            For Each download As FileResponse In {client.DownloadDocumentByKey("1", "LMS-5001"), client.DownloadDocumentById(1, "A-1001", "/x")}
                Assert.Equal("200", download.statuscode)
                Assert.Equal("id.pdf", download.filename)
                Assert.Equal(bytes, download.documentContent)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub StatusesBecomeCodesAndMessages()
        Using service = StartService()
            Dim unauthorized As OperationResult = NewClient("wrong-key").FetchRecord("A-1001")
            Assert.Equal("401", unauthorized._statusCode)
            ' For a 401, the client sets this fixed message rather than anything from the
            ' response.
            Assert.Equal("Unauthorized request. Client is not authenticated.", unauthorized._message)

            Dim badRequest As UploadResult = NewClient().UploadFiles("A-1001", New UploadRequest With {.documentType = "NOPE", .files = New List(Of UploadFile)})
            Assert.Equal("400", badRequest.statusCode)
            ' Both problems are reported in one 400. Each error item's message is followed by
            ' CRLF, including the last one.
            Assert.Equal("No file was sent." & vbCrLf & "Document type 'NOPE' is not required for agreement A-1001." & vbCrLf, badRequest.message)

            Dim notFound As ApiResult = NewClient().FetchDetails("A-9999")
            Assert.Equal("404", notFound.statusCode)
            ' A 404 is not mapped to its own text and gives this message.
            Assert.Equal("Response Code out of scope.", notFound.message)
        End Using
        ' The service has stopped once Using ends, so the connection fails. The client returns the
        ' failure as status text instead of throwing.
        Dim nothingListening As FileResponse = NewClient().DownloadDocumentById(1, "A-1001", "")
        Assert.Equal("Internet connection not enabled", nothingListening.statuscode)
    End Sub

    <Fact>
    Public Sub ServerErrorsWithoutAnErrorListGiveAnErrorResult()
        ' The handler reads body at request time. The For Each below uses this same variable, so
        ' each round's requests get that round's body.
        Dim body As String = Nothing
        Using listener As New System.Net.HttpListener()
            listener.Prefixes.Add(Url & "/")
            listener.Start()
            ' Every request on the background loop gets a 500 with the current body. The loop ends
            ' when GetContext throws once the listener closes.
            Task.Run(Sub()
                         Try
                             Do
                                 Dim context As System.Net.HttpListenerContext = listener.GetContext()
                                 context.Response.StatusCode = 500
                                 Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(body)
                                 context.Response.OutputStream.Write(bytes, 0, bytes.Length)
                                 context.Response.Close()
                             Loop
                         Catch ex As Exception
                         End Try
                     End Sub)
            ' The bodies are HTML, empty, and JSON without an errors list. Every call must still
            ' report "500" for each of them.
            For Each body In {"<html><body>Internal Server Error</body></html>", "", "{""message"":""failed""}"}
                Dim client As LoanApiClient = NewClient()
                Assert.Equal("500", client.FetchRecord("A-1001")._statusCode)
                Assert.Equal("500", client.SubmitRecord("A-1001", New AgreementLink)._statusCode)
                Assert.Equal("500", UploadOne(client, "A-1001", "ID", New UploadFile With {.fileName = "id.pdf", .buffer = {1}}).statusCode)
                Assert.Equal("500", client.FetchDetails("A-1001").statusCode)
                Assert.Equal("500", client.DownloadDocumentByKey("1", "LMS-5001").statuscode)
                Assert.Equal("500", client.DownloadDocumentById(1, "A-1001", "").statuscode)
            Next
        End Using
    End Sub
End Class
