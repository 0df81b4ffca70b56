' Wraps a partner REST API for loan agreements: it fetches a loan record, posts an agreement
' signing link, uploads document files, queries document details and downloads document files. The
' constructor stores the base URL, service code and partner key with a dated log path, and each
' method builds its own RestClient and request from them, sends the key as a Bearer token and
' blocks until the reply arrives. Every method maps the HTTP status through the same Select Case
' ladder into a result object whose status code is text, adding a message and, for 400 and 500,
' parsed error details. Methods share no state beyond the constructor's values, so they can be
' called in any order.
Imports RestSharp

Friend NotInheritable Class LoanApiClient

    ''' <summary>
    ''' Set once by the constructor and read by every method to build request URLs and the
    ''' Authorization header.
    ''' </summary>
    Private auth As ApiSettings
    ''' <summary>
    ''' Chosen once at construction, so an instance kept alive past midnight keeps appending to the
    ''' earlier day's file.
    ''' </summary>
    Private logPath As String

    ''' <summary>
    ''' The three values are stored unchecked, so a Nothing or malformed value only shows up when a
    ''' method builds its URL or header.
    ''' </summary>
    Public Sub New(ByVal _baseUrl As String, ByVal _srvCode As String, ByVal _partnerKey As String)
        ' The date part uses the format yyyy-MM-dd, so there is one file per day;
        ' File.AppendAllText creates the file when it is missing but not the Logs folder, so that
        ' folder must already exist under the application base directory or every logging call
        ' throws.
        logPath = String.Format(AppDomain.CurrentDomain.BaseDirectory & "\Logs\DocsService_{0}.log", DateTime.Today.ToString("yyyy-MM-dd"))
        auth = New ApiSettings With {
            .BaseUrl = _baseUrl,
            .PartnerKey = _partnerKey,
            .SrvCode = _srvCode
        }
    End Sub

    ''' <summary>
    ''' Document import API method for importing agreement documents to application management system.
    ''' </summary>
    ''' <param name="agreementNo">The agreement number identifying the agreement (and loan application) to which the document should be attached.</param>
    ''' <returns>Returns an <see cref="OperationResult"/> containing the status code, the returned data and the status message.</returns>
    Public Function FetchRecord(ByVal agreementNo As String) As OperationResult

        ' Starts empty so each branch sets only the fields it needs; fields a branch leaves alone
        ' stay Nothing, e.g. _data is filled only on 200.
        Dim ResponseObj As New OperationResult

        ' SecurityProtocol is a process-wide setting, so this also forces TLS 1.2 on other
        ' connections made through ServicePointManager in the same app domain; it must run before
        ' Execute for this request to use it.
        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
        ' A fresh RestClient per call means no client state is carried between calls.
        Dim client As New RestClient(auth.BaseUrl)
        ' The path is the base URL, "/partner/", the service code, the segment returned by
        ' StringDecoder.Decode(-1209170945) and the agreement number, joined as plain text; the
        ' other methods start from this same prefix.
        Dim request = New RestRequest(auth.BaseUrl & "/partner/" & auth.SrvCode & StringDecoder.Decode(-1209170945) & agreementNo, Method.GET)
        request.AddHeader("Content-Type", "application/json")
        request.AddHeader("Authorization", "Bearer " & auth.PartnerKey)
        request.AddHeader("Accept", "application/json")

        ' RestSharp's Execute does not throw for a failed connection; it returns a response whose
        ' StatusCode is 0, which the Case 0 branch handles.
        Dim response As IRestResponse = client.Execute(request)

        ' The full response body is logged before the status is examined, and the status is
        ' written by name, e.g. "OK", whereas the result stores the number.
        System.IO.File.AppendAllText(logPath, DateTime.Now.ToString & ": Response StatusCode: " & response.StatusCode.ToString & " Content: " & response.Content & vbCrLf)

        Select Case response.StatusCode
            Case System.Net.HttpStatusCode.OK
                ' CInt then CStr turns the enum into its numeric text, so HttpStatusCode.OK is
                ' stored as "200".
                ResponseObj._statusCode = CStr(CInt(response.StatusCode))

                ' This call sits outside any Try, so a 200 reply whose body is not valid JSON
                ' throws JsonException to the caller instead of producing a result.
                ResponseObj._data = Newtonsoft.Json.JsonConvert.DeserializeObject(Of LoanRecord)(response.Content)

            Case System.Net.HttpStatusCode.Unauthorized
                ResponseObj._statusCode = CStr(CInt(response.StatusCode))
                ResponseObj._message = "Unauthorized request. Client is not authenticated."

            ' 400 and 500 share one path: the body is read as an ErrorResponse and its error
            ' messages are joined into _message.
            Case System.Net.HttpStatusCode.BadRequest, System.Net.HttpStatusCode.InternalServerError
                ResponseObj._statusCode = CStr(CInt(response.StatusCode))
                Dim errHandle As New ErrorResponse
                Try
                    errHandle = Newtonsoft.Json.JsonConvert.DeserializeObject(Of ErrorResponse)(response.Content)
                Catch ex As Newtonsoft.Json.JsonException
                    ' A body that is not JSON, such as an HTML error page, keeps the empty ErrorResponse.
                End Try
                ResponseObj._errorDetails = errHandle
                ' Both the ?. and the If fallback are needed: a body that deserializes to Nothing,
                ' or an ErrorResponse whose errors list is Nothing, gives an empty list, so the
                ' loop runs zero times and _message stays Nothing. With messages "a" and "b" the
                ' result is "a", line break, "b", line break, so whenever any message exists it
                ' ends with a line break.
                For Each err As ErrorItem In If(ResponseObj._errorDetails?.errors, New List(Of ErrorItem))
                    ResponseObj._message &= err.message & vbCrLf
                Next

            ' StatusCode 0 means no HTTP reply was received, so _statusCode holds descriptive text
            ' rather than a number here, and callers cannot assume it parses as an integer.
            Case 0
                ResponseObj._statusCode = "Internet connection not enabled"
                ResponseObj._message = "Unauthorized request. Client is not authenticated."

            Case System.Net.HttpStatusCode.ServiceUnavailable
                ResponseObj._statusCode = CStr(CInt(response.StatusCode))
                ResponseObj._message = "The requested resource is unavailable. Kindly try again later."

            ' Any status not listed, such as 404 or 403, keeps its number and gets a generic
            ' message.
            Case Else
                ResponseObj._statusCode = CStr(CInt(response.StatusCode))
                ResponseObj._message = "Response Code out of scope."

        End Select

        Return ResponseObj
    End Function

    ''' <summary>
    ''' Posts the AgreementLink as JSON to the agreement path extended by the segment from
    ''' StringDecoder.Decode(-1209171379). Unlike the other methods, it writes no log line, treats
    ''' both 200 and 201 as success without reading the body, and never fills _data.
    ''' </summary>
    Public Function SubmitRecord(ByVal agreementNo As String, ByVal body As AgreementLink) As OperationResult

        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
        Dim ResponseObj As New OperationResult
        Dim client As New RestClient(auth.BaseUrl)
        Dim request = New RestRequest(auth.BaseUrl & "/partner/" & auth.SrvCode & StringDecoder.Decode(-1209170945) & agreementNo & StringDecoder.Decode(-1209171379), Method.POST)
        request.AddHeader("Content-Type", "application/json")
        request.AddHeader("Authorization", "Bearer " & auth.PartnerKey)
        request.AddHeader("Accept", "application/json")

        Dim settings As New Newtonsoft.Json.JsonSerializerSettings
        ' Ignoring nulls drops fields that are Nothing, so an AgreementLink whose
        ' agreementSigningUrl is Nothing is sent as {} rather than {"agreementSigningUrl":null}.
        settings.NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore
        ' A RequestBody parameter sends the serialized string as the raw request body.
        request.AddParameter("application/json", Newtonsoft.Json.JsonConvert.SerializeObject(body, settings), ParameterType.RequestBody)

        Dim response As IRestResponse = client.Execute(request)

        Select Case response.StatusCode
            Case System.Net.HttpStatusCode.OK, System.Net.HttpStatusCode.Created
                ResponseObj._statusCode = CStr(CInt(response.StatusCode))

            Case System.Net.HttpStatusCode.Unauthorized
                ResponseObj._statusCode = CStr(CInt(response.StatusCode))
                ResponseObj._message = "Unauthorized request. Client is not authenticated."

            Case System.Net.HttpStatusCode.BadRequest, System.Net.HttpStatusCode.InternalServerError
                ResponseObj._statusCode = CStr(CInt(response.StatusCode))
                Dim errHandle As New ErrorResponse
                Try
                    errHandle = Newtonsoft.Json.JsonConvert.DeserializeObject(Of ErrorResponse)(response.Content)
                Catch ex As Newtonsoft.Json.JsonException
                End Try
                ResponseObj._errorDetails = errHandle
                For Each err As ErrorItem In If(ResponseObj._errorDetails?.errors, New List(Of ErrorItem))
                    ResponseObj._message &= err.message & vbCrLf
                Next

            Case 0
                ResponseObj._statusCode = "Internet connection not enabled"
                ResponseObj._message = "Unauthorized request. Client is not authenticated."

            Case System.Net.HttpStatusCode.ServiceUnavailable
                ResponseObj._statusCode = CStr(CInt(response.StatusCode))
                ResponseObj._message = "The requested resource is unavailable. Kindly try again later."

            Case Else
                ResponseObj._statusCode = CStr(CInt(response.StatusCode))
                ResponseObj._message = "Response Code out of scope."

        End Select

        Return ResponseObj
    End Function

    ''' <summary>
    ''' Document Upload API method for uploading selected agreement documents to the loan management system.
    ''' </summary>
    ''' <param name="agreementNo">The agreement number identifying the agreement to which the document should be attached.</param>
    ''' <param name="request">A populated request object containing the agreement documents to be uploaded to the loan management system. <see cref="UploadRequest"/></param>
    ''' <returns>
    ''' Returns object <see cref="UploadResult"/> 
    ''' </returns>
    ''' <remarks>
    ''' See also <seealso cref="UploadResult"/>, <seealso cref="UploadRequest"/>
    ''' </remarks>
    Public Function UploadFiles(ByVal agreementNo As String, ByVal request As UploadRequest) As UploadResult

        Dim ResponseObj As New UploadResult

        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
        Dim client As New RestClient(auth.BaseUrl)
        ' The document type becomes the last path segment, after the agreement number and the
        ' segment from StringDecoder.Decode(-1209171362); DownloadDocumentById uses that same
        ' segment before the document id.
        Dim restRequest = New RestRequest(auth.BaseUrl & "/partner/" & auth.SrvCode & StringDecoder.Decode(-1209170945) & agreementNo & StringDecoder.Decode(-1209171362) & request.documentType, Method.POST)
        ' This request sets no Accept header, unlike the calls that expect JSON.
        restRequest.AddHeader("Content-Type", StringDecoder.Decode(-1209171355))
        restRequest.AddHeader("Authorization", "Bearer " & auth.PartnerKey)

        ' Every file is added under the one form field name "Files", in list order; an empty list
        ' sends a request with no file parts, and a files list that is Nothing throws
        ' NullReferenceException before anything is sent. Passing Nothing as the content type
        ' leaves each part's type to RestSharp.
        For Each row As UploadFile In request.files
            restRequest.AddFile("Files", row.buffer, row.fileName, Nothing)
        Next

        Dim response As IRestResponse = client.Execute(restRequest)

        ' Logged after sending, so the log shows only the reply, never which files were uploaded.
        System.IO.File.AppendAllText(logPath, DateTime.Now.ToString & ": Response StatusCode: " & response.StatusCode.ToString & " Content: " & response.Content & vbCrLf)

        Select Case response.StatusCode
            Case System.Net.HttpStatusCode.OK, System.Net.HttpStatusCode.Created
                ResponseObj.statusCode = CStr(CInt(response.StatusCode))

            Case System.Net.HttpStatusCode.Unauthorized
                ResponseObj.statusCode = CStr(CInt(response.StatusCode))
                ResponseObj.message = "Unauthorized request. Client is not authenticated."

            Case System.Net.HttpStatusCode.BadRequest, System.Net.HttpStatusCode.InternalServerError
                ResponseObj.statusCode = CStr(CInt(response.StatusCode))
                Dim errHandle As New ErrorResponse
                Try
                    errHandle = Newtonsoft.Json.JsonConvert.DeserializeObject(Of ErrorResponse)(response.Content)
                Catch ex As Newtonsoft.Json.JsonException
                End Try
                ' Error details go to the result's errors field; the rest matches FetchRecord's
                ' 400/500 handling, including a Nothing message when no error messages are parsed.
                ResponseObj.errors = errHandle
                For Each err As ErrorItem In If(ResponseObj.errors?.errors, New List(Of ErrorItem))
                    ResponseObj.message &= err.message & vbCrLf
                Next

            Case 0
                ResponseObj.statusCode = "Internet connection not enabled"
                ResponseObj.message = "Unauthorized request. Client is not authenticated."

            Case System.Net.HttpStatusCode.ServiceUnavailable
                ResponseObj.statusCode = CStr(CInt(response.StatusCode))
                ResponseObj.message = "The requested resource is unavailable. Kindly try again later."

            Case Else
                ResponseObj.statusCode = CStr(CInt(response.StatusCode))
                ResponseObj.message = "Response Code out of scope."

        End Select

        Return ResponseObj
    End Function

    ''' <summary>
    ''' Document Balance API method for retrieving outstanding documents to be uploaded to the loan management system.
    ''' </summary>
    ''' <param name="agreementNo">The agreement number of the loan application.</param>
    ''' <returns>Returns an <see cref="ApiResult"/> containing the status code and status message.</returns>
    Public Function FetchDetails(ByVal agreementNo As String) As ApiResult

        ' Starts as an empty ApiResult that the error branches fill; the 200 branch replaces it
        ' entirely.
        Dim balanceObj As New ApiResult
        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
        Dim client As New RestClient(auth.BaseUrl)
        ' Same agreement path as FetchRecord, with the segment from
        ' StringDecoder.Decode(-1209171418) appended.
        Dim request = New RestRequest(auth.BaseUrl & "/partner/" & auth.SrvCode & StringDecoder.Decode(-1209170945) & agreementNo & StringDecoder.Decode(-1209171418), Method.GET)
        request.AddHeader("Content-Type", "application/json")
        request.AddHeader("Authorization", "Bearer " & auth.PartnerKey)
        request.AddHeader("Accept", "application/json")

        Dim response As IRestResponse = client.Execute(request)

        System.IO.File.AppendAllText(logPath, DateTime.Now.ToString & ": Response StatusCode: " & response.StatusCode.ToString & " Content: " & response.Content & vbCrLf)

        Select Case response.StatusCode
            Case System.Net.HttpStatusCode.OK
                ' Deserializing replaces balanceObj with a new object, so statusCode has to be set
                ' after this line or it would be lost; as in FetchRecord, a 200 body that is not
                ' JSON throws JsonException to the caller.
                balanceObj = Newtonsoft.Json.JsonConvert.DeserializeObject(Of ApiResult)(response.Content)
                balanceObj.statusCode = CStr(CInt(response.StatusCode))
            Case System.Net.HttpStatusCode.Unauthorized
                balanceObj.statusCode = CStr(CInt(response.StatusCode))
                balanceObj.message = "Unauthorized request. Client is not authenticated."

            Case System.Net.HttpStatusCode.BadRequest, System.Net.HttpStatusCode.InternalServerError
                balanceObj.statusCode = CStr(CInt(response.StatusCode))
                Dim errHandle As New ErrorResponse
                Try
                    errHandle = Newtonsoft.Json.JsonConvert.DeserializeObject(Of ErrorResponse)(response.Content)
                Catch ex As Newtonsoft.Json.JsonException
                End Try
                balanceObj.errors = errHandle
                For Each err As ErrorItem In If(balanceObj.errors?.errors, New List(Of ErrorItem))
                    balanceObj.message &= err.message & vbCrLf
                Next

            Case 0
                balanceObj.statusCode = "Internet connection not enabled"
                balanceObj.message = "Unauthorized request. Client is not authenticated."

            Case System.Net.HttpStatusCode.ServiceUnavailable
                balanceObj.statusCode = CStr(CInt(response.StatusCode))
                balanceObj.message = "The requested resource is unavailable. Kindly try again later."

            Case Else
                balanceObj.statusCode = CStr(CInt(response.StatusCode))
                balanceObj.message = "Response Code out of scope."

        End Select

        Return balanceObj
    End Function

    ''' <summary>
    ''' Allows download of selected agreement documents.
    ''' </summary>
    ''' <param name="docID">The ID of document to be downloaded.</param>
    ''' <param name="lmsAppID">The loan application ID.</param>
    ''' <returns>Returns a file response</returns>
    Public Function DownloadDocumentByKey(ByVal docID As String, ByVal lmsAppID As String) As FileResponse

        Dim responseObj As New FileResponse
        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
        Dim client As New RestClient(auth.BaseUrl)
        ' Unlike the other paths, the application id takes the agreement number's place and is
        ' followed by a literal "/partner/" and then docID.
        Dim request = New RestRequest(auth.BaseUrl & "/partner/" & auth.SrvCode & StringDecoder.Decode(-1209170945) & lmsAppID & "/partner/" & docID, Method.GET)
        request.AddHeader("Content-Type", "application/json")
        request.AddHeader("Authorization", "Bearer " & auth.PartnerKey)
        request.AddHeader("Accept", StringDecoder.Decode(-1209171576))

        Dim response As IRestResponse = client.Execute(request)

        ' Only the status name and the segment from StringDecoder.Decode(-1209171534) are logged;
        ' the downloaded bytes never go to the log.
        System.IO.File.AppendAllText(logPath, DateTime.Now.ToString & ": Response StatusCode: " & response.StatusCode.ToString & StringDecoder.Decode(-1209171534))

        Select Case response.StatusCode
            Case System.Net.HttpStatusCode.OK
                ' The file name is the text after the first "=" in Content-Disposition, up to the
                ' next ";" and without quotes, so 'attachment; filename="a.pdf"; filename*=...' gives
                ' "a.pdf". If the header is absent, filename stays Nothing.
                For Each param As Parameter In response.Headers
                    ' If several headers match, the last one processed sets filename.
                    If param.Name = "Content-Disposition" Then
                        ' Because the split is on every "=", a name that itself contains "=" is
                        ' cut short: 'attachment; filename="a=b.pdf"' splits into three parts,
                        ' arr(1) is '"a', and after trimming the filename is "a".
                        Dim arr As String() = param.Value.Split("=")
                        If arr.Length >= 2 Then
                            responseObj.filename = arr(1).Split(";"c)(0).Trim().Trim(""""c)
                        End If
                    End If
                Next
                ' RawBytes keeps the body exactly as received, so binary files are not changed by
                ' text decoding; content and filename are set only on 200.
                responseObj.documentContent = response.RawBytes
                responseObj.statuscode = CStr(CInt(response.StatusCode))
            Case System.Net.HttpStatusCode.Unauthorized
                responseObj.statuscode = CStr(CInt(response.StatusCode))
                responseObj.message = "Unauthorized request. Client is not authenticated."

            Case System.Net.HttpStatusCode.BadRequest, System.Net.HttpStatusCode.InternalServerError
                responseObj.statuscode = CStr(CInt(response.StatusCode))
                Dim errHandle As New ErrorResponse
                Try
                    ' An error reply is still read as JSON even though this request asks for a
                    ' file; an error body that is not JSON leaves the empty ErrorResponse in
                    ' place.
                    errHandle = Newtonsoft.Json.JsonConvert.DeserializeObject(Of ErrorResponse)(response.Content)
                Catch ex As Newtonsoft.Json.JsonException
                End Try
                responseObj.errors = errHandle
                For Each err As ErrorItem In If(responseObj.errors?.errors, New List(Of ErrorItem))
                    responseObj.message &= err.message & vbCrLf
                Next

            Case 0
                responseObj.statuscode = "Internet connection not enabled"
                responseObj.message = "Unauthorized request. Client is not authenticated."

            Case System.Net.HttpStatusCode.ServiceUnavailable
                responseObj.statuscode = CStr(CInt(response.StatusCode))
                responseObj.message = "The requested resource is unavailable. Kindly try again later."

            Case Else
                responseObj.statuscode = CStr(CInt(response.StatusCode))
                responseObj.message = "Response Code out of scope."

        End Select

        Return responseObj

    End Function

    ''' <summary>
    ''' Downloads by numeric id: after the agreement path and the segment from
    ''' StringDecoder.Decode(-1209171362) come the id's text and then suffix, with no separator, so
    ''' the caller supplies any leading "/" or query text; for id 42 and suffix "/x" the tail is
    ''' "42/x". Header parsing, byte handling and status mapping match DownloadDocumentByKey.
    ''' </summary>
    Public Function DownloadDocumentById(ByVal documentId As Integer, ByVal agreementNo As String, ByVal suffix As String) As FileResponse

        Dim responseObj As New FileResponse
        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
        Dim client As New RestClient(auth.BaseUrl)
        Dim request = New RestRequest(auth.BaseUrl & "/partner/" & auth.SrvCode & StringDecoder.Decode(-1209170945) & agreementNo & StringDecoder.Decode(-1209171362) & documentId.ToString() & suffix, Method.GET)
        request.AddHeader("Content-Type", "application/json")
        request.AddHeader("Authorization", "Bearer " & auth.PartnerKey)
        request.AddHeader("Accept", StringDecoder.Decode(-1209171576))

        Dim response As IRestResponse = client.Execute(request)

        ' The log prefix here comes from StringDecoder.Decode(-1209171694) instead of the literal
        ' the other methods use; the body is again left out.
        System.IO.File.AppendAllText(logPath, DateTime.Now.ToString & StringDecoder.Decode(-1209171694) & response.StatusCode.ToString & StringDecoder.Decode(-1209171534))

        Select Case response.StatusCode
            Case System.Net.HttpStatusCode.OK
                For Each param As Parameter In response.Headers
                    If param.Name = "Content-Disposition" Then
                        ' Same file name parsing as DownloadDocumentByKey, with the same cut at a
                        ' second "=".
                        Dim arr As String() = param.Value.Split("=")
                        If arr.Length >= 2 Then
                            responseObj.filename = arr(1).Split(";"c)(0).Trim().Trim(""""c)
                        End If
                    End If
                Next
                responseObj.documentContent = response.RawBytes
                responseObj.statuscode = CStr(CInt(response.StatusCode))
            Case System.Net.HttpStatusCode.Unauthorized
                responseObj.statuscode = CStr(CInt(response.StatusCode))
                responseObj.message = "Unauthorized request. Client is not authenticated."

            Case System.Net.HttpStatusCode.BadRequest, System.Net.HttpStatusCode.InternalServerError
                responseObj.statuscode = CStr(CInt(response.StatusCode))
                Dim errHandle As New ErrorResponse
                Try
                    errHandle = Newtonsoft.Json.JsonConvert.DeserializeObject(Of ErrorResponse)(response.Content)
                Catch ex As Newtonsoft.Json.JsonException
                End Try
                responseObj.errors = errHandle
                For Each err As ErrorItem In If(responseObj.errors?.errors, New List(Of ErrorItem))
                    responseObj.message &= err.message & vbCrLf
                Next

            Case 0
                responseObj.statuscode = "Internet connection not enabled"
                responseObj.message = "Unauthorized request. Client is not authenticated."

            Case System.Net.HttpStatusCode.ServiceUnavailable
                responseObj.statuscode = CStr(CInt(response.StatusCode))
                responseObj.message = "The requested resource is unavailable. Kindly try again later."

            Case Else
                responseObj.statuscode = CStr(CInt(response.StatusCode))
                responseObj.message = "Response Code out of scope."

        End Select

        Return responseObj

    End Function
End Class
