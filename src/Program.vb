''' <summary>
''' The start: builds LoanApiClient from the [Partner] settings in Settings.ini beside the program
''' and runs the call that the first argument names.
''' </summary>
Module Program

    ''' <summary>
    ''' These lines are printed together whenever the arguments fail the checks in Main. The words
    ''' after "App" name the arguments that each command reads by position.
    ''' </summary>
    Private ReadOnly Usage As String() = {
        "Usage: App record AGREEMENT",
        "       App link AGREEMENT URL",
        "       App upload AGREEMENT TYPE FILE...",
        "       App balance AGREEMENT",
        "       App download APPID DOCID",
        "       App download-id AGREEMENT ID [SUFFIX]"}

    ''' <summary>
    ''' Main returns 1 only when the usage text is printed, and 0 otherwise, whatever status the
    ''' service gives. For example, "upload A-1 ID" has 3 arguments, fewer than the 4 that upload
    ''' needs, so Main prints the usage.
    ''' </summary>
    Function Main(ByVal args As String()) As Integer
        Dim required As Integer
        Select Case If(args.Length > 0, args(0), "")
            Case "record", "balance" : required = 2
            Case "link", "download", "download-id" : required = 3
            Case "upload" : required = 4
            ' An unknown or missing command gets Integer.MaxValue, so the length check below
            ' always fails. Because of this, args(0) is never read when args is empty: OrElse
            ' stops at the first test.
            Case Else : required = Integer.MaxValue
        End Select
        Dim documentId As Integer
        ' required is at least 3 for download-id, so args(2) exists before TryParse reads it. Any
        ' empty argument also brings back the usage text. documentId keeps the parsed number for
        ' the download-id call below.
        If args.Length < required OrElse args.Any(Function(a) a.Length = 0) OrElse (args(0) = "download-id" AndAlso Not Integer.TryParse(args(2), documentId)) Then
            Console.WriteLine(String.Join(Environment.NewLine, Usage))
            Return 1
        End If

        ' The settings file is looked for beside the executable, not in the current folder. A
        ' missing key reaches the client as an empty string.
        Dim settingsFile As String = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Settings.ini")
        Dim client As New LoanApiClient(IniHelper.ReadIniValue(settingsFile, "Partner", "BaseUrl", ""),
                                        IniHelper.ReadIniValue(settingsFile, "Partner", "SrvCode", ""),
                                        IniHelper.ReadIniValue(settingsFile, "Partner", "PartnerKey", ""))
        Select Case args(0)
            Case "record"
                Dim result As OperationResult = client.FetchRecord(args(1))
                Report(result._statusCode, result._message)
                ' The loan record is printed as indented JSON only when the result carries data.
                If result._data IsNot Nothing Then Console.WriteLine(Newtonsoft.Json.JsonConvert.SerializeObject(result._data, Newtonsoft.Json.Formatting.Indented))
            Case "link"
                Dim result As OperationResult = client.SubmitRecord(args(1), New AgreementLink With {.agreementSigningUrl = args(2)})
                Report(result._statusCode, result._message)
            Case "upload"
                ' Every FILE argument from the fourth on is read whole into memory. Only its name
                ' without the folder is sent. A missing file throws from ReadAllBytes before any
                ' call is made.
                Dim request As New UploadRequest With {
                    .documentType = args(2),
                    .files = args.Skip(3).Select(Function(f) New UploadFile With {.fileName = System.IO.Path.GetFileName(f), .buffer = System.IO.File.ReadAllBytes(f)}).ToList()
                }
                Dim result As UploadResult = client.UploadFiles(args(1), request)
                Report(result.statusCode, result.message)
            Case "balance"
                Dim result As ApiResult = client.FetchDetails(args(1))
                Report(result.statusCode, result.message)
            Case "download"
                ' The document ID (args(2)) is passed before the app ID (args(1)), the same order
                ' the tests use, such as DownloadDocumentByKey("1", "LMS-5001").
                Save(client.DownloadDocumentByKey(args(2), args(1)))
            Case "download-id"
                ' SUFFIX is optional and becomes "" when it is absent.
                Save(client.DownloadDocumentById(documentId, args(1), If(args.Length > 3, args(3), "")))
        End Select
        Return 0
    End Function

    Private Sub Report(ByVal statusCode As String, ByVal message As String)
        Console.WriteLine("Status: " & statusCode)
        Console.WriteLine("Message: " & message)
    End Sub

    ' Saves the document under the returned file name in the current folder.
    Private Sub Save(ByVal result As FileResponse)
        Report(result.statuscode, result.message)
        ' Status and message are always reported. Nothing is written when there is no content or
        ' no file name.
        If result.documentContent Is Nothing OrElse String.IsNullOrEmpty(result.filename) Then Return
        ' GetFileName drops any folder part of the name the service returned, so the file always
        ' lands in the current folder.
        Dim target As String = System.IO.Path.Combine(Environment.CurrentDirectory, System.IO.Path.GetFileName(result.filename))
        System.IO.File.WriteAllBytes(target, result.documentContent)
        Console.WriteLine("Saved " & target)
    End Sub
End Module
