Imports System.Data.SqlClient
Imports System.IO.Compression
Imports System.Net
Imports System.Net.Http
Imports System.Text
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' Every route of the web service through its host on 127.0.0.1, with the request shapes the
''' mobile app sends (text/json).
''' </summary>
<Collection("Service")>
Public Class RouteTests

    ''' <summary>
    ''' The host fixture comes from the "Service" collection, so every test here shares one running
    ''' host and its databases instead of starting its own.
    ''' </summary>
    Private ReadOnly m_hfHost As HostFixture
    ''' <summary>
    ''' Shared by all tests in the class. Each helper blocks on .Result, and a request that runs
    ''' longer than the two-minute timeout fails the test.
    ''' </summary>
    Private Shared ReadOnly s_hcClient As New HttpClient With {.Timeout = TimeSpan.FromMinutes(2)}

    Public Sub New(hfHost As HostFixture)
        m_hfHost = hfHost
    End Sub

    Private Function Post(strRoute As String, objBody As Object) As HttpResponseMessage
        ' A body of Nothing sends empty content rather than the JSON text "null"; the empty-body
        ' test depends on this. Other bodies go out as JSON labelled "text/json", the content type
        ' the mobile app sends.
        Dim scContent As New StringContent(If(objBody Is Nothing, "", JsonConvert.SerializeObject(objBody)), Encoding.UTF8, "text/json")
        ' The route is resolved relative to the host's base address. A route without a leading
        ' slash is added after the base path only when that base ends with "/".
        Return s_hcClient.PostAsync(New Uri(m_hfHost.BaseAddress, strRoute), scContent).Result
    End Function

    Private Function [Get](strRoute As String) As HttpResponseMessage
        Return s_hcClient.GetAsync(New Uri(m_hfHost.BaseAddress, strRoute)).Result
    End Function

    ''' <summary>
    ''' Parses the whole response body as a JSON object, so it throws on a body that is a bare JSON
    ''' string such as the TestEmailApi answer.
    ''' </summary>
    Private Shared Function Body(hrmResponse As HttpResponseMessage) As JObject
        Return JObject.Parse(hrmResponse.Content.ReadAsStringAsync().Result)
    End Function

    Private Shared Sub AssertPdf(hrmResponse As HttpResponseMessage)
        Assert.Equal(HttpStatusCode.OK, hrmResponse.StatusCode)
        Assert.Equal("application/pdf", hrmResponse.Content.Headers.ContentType.MediaType)
        ' Reads the first four bytes as ASCII; a body shorter than four bytes makes GetString
        ' throw instead of failing the assertion.
        Assert.Equal("%PDF", Encoding.ASCII.GetString(hrmResponse.Content.ReadAsByteArrayAsync().Result, 0, 4))
    End Sub

    ''' <summary>
    ''' The text lines of a PDF the Crystal Reports stand-in writes: its streams inflated, each Tj
    ''' string's glyph ids read back through the fonts' ToUnicode ranges.
    ''' </summary>
    Private Shared Function PdfText(abytPdf As Byte()) As String
        ' Code page 28591 maps each byte to exactly one char, so the regex match indexes below are
        ' also byte offsets into abytPdf.
        Dim encLatin1 As Encoding = Encoding.GetEncoding(28591)
        Dim sbStreams As New StringBuilder
        ' Singleline lets "." cross line breaks, and the lazy ".*?" ends each match at the first
        ' following "endstream". Each match therefore covers a single stream.
        For Each mStream As Match In Regex.Matches(encLatin1.GetString(abytPdf), "stream\r?\n(.*?)endstream", RegexOptions.Singleline)
            ' Skipping two bytes passes over the zlib header in front of the compressed data,
            ' because DeflateStream expects raw deflate input. Reading stops at the end of the
            ' final deflate block.
            Using srStream As New StreamReader(New DeflateStream(New MemoryStream(abytPdf, mStream.Groups(1).Index + 2, mStream.Groups(1).Length - 2), CompressionMode.Decompress), encLatin1)
                sbStreams.AppendLine(srStream.ReadToEnd())
            End Using
        Next
        Dim dicGlyphs As New Dictionary(Of String, Char)
        ' Only ToUnicode range entries whose start and end glyph ids are equal match, so each
        ' entry maps one glyph to one character.
        For Each mRange As Match In Regex.Matches(sbStreams.ToString(), "<(\w{4})><\1><(\w{4})>")
            ' For example, the entry "<0024><0024><0041>" stores key "0024" with value "A". A
            ' later entry with the same key replaces the earlier one.
            dicGlyphs(mRange.Groups(1).Value) = ChrW(Convert.ToInt32(mRange.Groups(2).Value, 16))
        Next
        ' Whitespace is removed from each hex Tj operand, which is then cut into four-digit glyph
        ' ids and mapped to characters. An id missing from dicGlyphs throws KeyNotFoundException.
        ' Each Tj gives one line joined by LF.
        Return String.Join(vbLf, Regex.Matches(sbStreams.ToString(), "<([0-9A-F\s]+)> Tj").Cast(Of Match).Select(
            Function(mText) New String(Regex.Matches(Regex.Replace(mText.Groups(1).Value, "\s", ""), "\w{4}").Cast(Of Match).Select(Function(mGlyph) dicGlyphs(mGlyph.Value)).ToArray())))
    End Function

#Region " Email and report routes "

    <Fact>
    Public Sub TestEmailApi_AnswersTestForTheKeyAndRefusesAnother()
        Dim hrmGood = [Get]("api/TestEmailApi?ApiKey=" & HostFixture.API_KEY)
        Assert.Equal(HttpStatusCode.OK, hrmGood.StatusCode)
        ' The body is a serialized JSON string, so the expected text includes its quotes.
        Assert.Equal("""Test""", hrmGood.Content.ReadAsStringAsync().Result)
        Assert.Equal(HttpStatusCode.Unauthorized, [Get]("api/TestEmailApi?ApiKey=wrong").StatusCode)
        ' A key with "<" is refused the same way, not stopped by request validation.
        Assert.Equal(HttpStatusCode.Unauthorized, [Get]("api/TestEmailApi?ApiKey=%3CAPI_KEY%3E").StatusCode)
    End Sub

    <Fact>
    Public Sub GetInvoiceReport_ReturnsThePdfOfAnOrder()
        Dim intOrderID = m_hfHost.Database.CreateOrderWithTwoLines()
        Dim hrmResponse = Post("api/GetInvoiceReport", New With {.ApiKey = HostFixture.API_KEY, .ReportFileType = "CrystalReport", .ExportFileType = ".pdf", .ReportPrimaryKey = intOrderID.ToString()})
        AssertPdf(hrmResponse)
        ' The rate printed is the sale tax the lines are priced with.
        Assert.Contains("Tax rate : 0.1", PdfText(hrmResponse.Content.ReadAsByteArrayAsync().Result).Split(CChar(vbLf)))
    End Sub

    <Fact>
    Public Sub GetInvoiceReport_WithoutBodyOrWithWrongKey_IsRefused()
        Dim hrmEmpty = Post("api/GetInvoiceReport", Nothing)
        ' With an empty body the service answers 500, and the error JSON carries the message in
        ' "ExceptionMessage".
        Assert.Equal(HttpStatusCode.InternalServerError, hrmEmpty.StatusCode)
        Assert.Equal("Request body is null", CStr(Body(hrmEmpty)("ExceptionMessage")))
        Assert.Equal(HttpStatusCode.Unauthorized, Post("api/GetInvoiceReport", New With {.ApiKey = "wrong", .ReportFileType = "CrystalReport", .ExportFileType = ".pdf", .ReportPrimaryKey = "1"}).StatusCode)
    End Sub

    <Fact>
    Public Sub TestInvoicePDF_ReturnsThePdfOfAnOrder()
        Dim intOrderID = m_hfHost.Database.CreateOrderWithTwoLines()
        AssertPdf([Get]($"api/TestInvoicePDF?ApiKey={HostFixture.API_KEY}&OrderID={intOrderID}&ReportType=CrystalReport"))
    End Sub

    <Fact>
    Public Sub EmailInvoiceReport_QueuesOneEmailWithSignatureAndInvoice()
        Dim intOrderID = m_hfHost.Database.CreateOrderWithTwoLines()
        Using scSMS As New SqlConnection(m_hfHost.Database.SMSConnectionString)
            scSMS.Open()
            ' The three keys are deleted before they are inserted, so the INSERT cannot meet rows
            ' left by an earlier run or test.
            DatabaseFixture.Execute(scSMS, "DELETE FROM [Config] WHERE [fldConfigKey] IN ('SMTPEmailFrom', 'SMTPEmailInvoiceSubject', 'SMTPEmailInvoiceBody')")
            ' The body template uses the [AcceptedBy], [CR][LF] and [SignatureID] placeholders.
            ' The asserts below expect them to become the sender's name, a CRLF pair and the
            ' signature attachment's content id.
            DatabaseFixture.Execute(scSMS, "INSERT INTO [Config] ([fldConfigKey], [fldConfigValue]) VALUES ('SMTPEmailFrom', 'sales@plant.test'), ('SMTPEmailInvoiceSubject', '[Order] [Credit]'), ('SMTPEmailInvoiceBody', 'Signed by [AcceptedBy][CR][LF]<img src=""cid:[SignatureID]"">')")
        End Using
        Dim abytSignature As Byte() = {137, 80, 78, 71, 1, 2, 3}

        ' ReportPrimaryKey is left empty and the order is given through OrderID. CreditID 0 is
        ' sent alongside it.
        Dim hrmResponse = Post("api/EmailInvoiceReport", New With {.ApiKey = HostFixture.API_KEY, .ReportFileType = "CrystalReport", .ExportFileType = ".pdf",
                                                                   .ReportPrimaryKey = "", .OrderID = intOrderID, .CreditID = 0, .AcceptedBy = "J Smith", .Signature = abytSignature})
        ' If the status is not OK, the response body is shown as the failure message.
        Assert.True(hrmResponse.StatusCode = HttpStatusCode.OK, hrmResponse.Content.ReadAsStringAsync().Result)

        Using scPCS As New SqlConnection(m_hfHost.Database.PCSConnectionString)
            scPCS.Open()
            ' The queue row is found by its exact subject, including the trailing space. CType
            ' throws if no row matches.
            Dim strSubject As String = $"Invoice: Acme Meats - {intOrderID} "
            Dim gQueueID As Guid = CType(DatabaseFixture.Execute(scPCS, "SELECT [EmailQueueID] FROM [EmailQueue] WHERE [EmailQueueSubject] = @s", "@s", strSubject), Guid)
            Dim objQueue As EmailQueue = EmailQueue.LoadByID(gQueueID, scPCS)
            Assert.Equal("orders@acme.test", objQueue.EmailQueueTo)
            Assert.Equal("sales@plant.test", objQueue.EmailQueueFrom)
            Assert.True(objQueue.EmailQueueReadyToSend)
            Assert.StartsWith("Signed by J Smith" & vbCrLf & "<img src=""cid:", objQueue.EmailQueueBody)

            Dim dicAttachments As New Dictionary(Of String, Byte())
            Dim strContentID As String = Nothing
            Using scCommand As New SqlCommand("SELECT [EmailQueueAttachmentFileName], [EmailQueueAttachmentContent], [EmailQueueAttachmentContentID] FROM [EmailQueueAttachments] WHERE [EmailQueueID] = @id", scPCS)
                scCommand.Parameters.AddWithValue("@id", gQueueID)
                Using sdrReader = scCommand.ExecuteReader()
                    While sdrReader.Read()
                        ' Attachments are keyed by file name, so two rows with the same name would
                        ' count once in the check below.
                        dicAttachments(sdrReader.GetString(0)) = CType(sdrReader(1), Byte())
                        If sdrReader.GetString(0) = "signature.png" Then strContentID = sdrReader.GetString(2)
                    End While
                End Using
            End Using
            ' Exactly two attachments are expected: the signature and the invoice PDF.
            Assert.Equal(2, dicAttachments.Count)
            Assert.Equal(abytSignature, dicAttachments("signature.png"))
            ' The body must refer to the same content id that the signature attachment row
            ' carries.
            Assert.Contains("cid:" & strContentID, objQueue.EmailQueueBody)
            Assert.Equal("%PDF", Encoding.ASCII.GetString(dicAttachments($"Invoice_{intOrderID}.pdf"), 0, 4))
        End Using
    End Sub

    <Fact>
    Public Sub EmailInvoiceReport_LogsEachFailureOnce()
        ' Neither order ID exists, so both requests must fail with a not-found message.
        For Each intOrderID In {990001, 990002}
            Dim hrmResponse = Post("api/EmailInvoiceReport", New With {.ApiKey = HostFixture.API_KEY, .ReportFileType = "CrystalReport", .ExportFileType = ".pdf",
                                                                       .OrderID = intOrderID, .CreditID = 0, .AcceptedBy = "", .Signature = New Byte() {1}})
            Assert.Equal(HttpStatusCode.InternalServerError, hrmResponse.StatusCode)
            Assert.Contains($"Order ID ({intOrderID}) not found!", CStr(Body(hrmResponse)("ExceptionMessage")))
        Next
        ' Text from every file in the host's Log folder is joined, so a message written to any of
        ' them is counted.
        Dim strLog As String = String.Join(vbLf, Directory.GetFiles(Path.Combine(m_hfHost.AppFolder, "Log")).Select(Function(f) File.ReadAllText(f)))
        ' Split returns one more piece than there are separators. A log holding the message once
        ' splits into 2 pieces, giving 2 - 1 = 1, while a message logged twice would give 2.
        Assert.Equal(1, strLog.Split({"Message: Order ID (990002) not found!"}, StringSplitOptions.None).Length - 1)
    End Sub

#End Region

#Region " SQL proxy routes "

    Private Function SqlRequest(strSql As String, ParamArray aobjParams As Object()) As Object
        Dim lstParams As New List(Of Object)
        For intIndex As Integer = 0 To aobjParams.Length - 1 Step 3
            ' The type is sent as its integer enum value, and a value of Nothing becomes
            ' DBNull.Value.
            lstParams.Add(New With {.Name = aobjParams(intIndex), .Type = CInt(aobjParams(intIndex + 1)), .Value = If(aobjParams(intIndex + 2), DBNull.Value)})
        Next
        ' The service receives the connection string and SQL from the request and runs them as a
        ' text command.
        Return New With {.ApiKey = HostFixture.API_KEY, .ConnectionString = m_hfHost.Database.PCSConnectionString, .Sql = strSql, .CommandType = CInt(CommandType.Text), .Parameters = lstParams}
    End Function

    <Fact>
    Public Sub ExecuteNonQueryReaderAndScalar_RoundTripValuesOfSeveralTypes()
        Dim gID As Guid = Guid.NewGuid()
        ' The date has no fractional seconds, so the value read back through JSON can be compared
        ' with Assert.Equal.
        Dim dtmSubmitted As New Date(2024, 5, 6, 7, 8, 9)
        Dim hrmInsert = Post("api/ExecuteNonQuery", SqlRequest("INSERT INTO [EmailQueue] ([EmailQueueID], [EmailQueueTo], [EmailQueueSubmitedUtc], [EmailQueueReadyToSend], [EmailQueueSendTries], [EmailQueueError]) VALUES (@id, @to, @at, @ready, @tries, @error)",
                                                                "@id", SqlDbType.UniqueIdentifier, gID, "@to", SqlDbType.NVarChar, "a@b.test", "@at", SqlDbType.DateTime2, dtmSubmitted,
                                                                "@ready", SqlDbType.Bit, True, "@tries", SqlDbType.Int, 3, "@error", SqlDbType.NVarChar, Nothing))
        Assert.Equal(HttpStatusCode.OK, hrmInsert.StatusCode)
        Assert.Equal(1, CInt(Body(hrmInsert)("RowsAffected")))
        Post("api/ExecuteNonQuery", SqlRequest("INSERT INTO [EmailQueueAttachments] ([EmailQueueAttachmentID], [EmailQueueID], [EmailQueueAttachmentContent]) VALUES (@a, @id, @bytes)",
                                               "@a", SqlDbType.UniqueIdentifier, Guid.NewGuid(), "@id", SqlDbType.UniqueIdentifier, gID, "@bytes", SqlDbType.VarBinary, New Byte() {1, 2, 255}))

        Dim joReader = Body(Post("api/ExecuteReader", SqlRequest("SELECT q.[EmailQueueID], q.[EmailQueueTo], q.[EmailQueueSubmitedUtc], q.[EmailQueueReadyToSend], q.[EmailQueueSendTries], q.[EmailQueueError], a.[EmailQueueAttachmentContent] FROM [EmailQueue] q INNER JOIN [EmailQueueAttachments] a ON a.[EmailQueueID] = q.[EmailQueueID] WHERE q.[EmailQueueID] = @id",
                                                                 "@id", SqlDbType.UniqueIdentifier, gID.ToString())))
        ' One type name is returned per column, in SELECT order. The NULL error column is still
        ' reported as "string".
        Assert.Equal({"guid", "string", "datetime", "bool", "int32", "string", "bytearray"}, joReader("ColumnTypes").ToObject(Of String()))
        Dim jaRow As JArray = CType(joReader("Rows")(0), JArray)
        Assert.Equal(gID, Guid.Parse(CStr(jaRow(0))))
        Assert.Equal("a@b.test", CStr(jaRow(1)))
        Assert.Equal(dtmSubmitted, CDate(jaRow(2)))
        Assert.True(CBool(jaRow(3)))
        Assert.Equal(3, CInt(jaRow(4)))
        ' A database NULL comes back as a JSON null token, not as an empty string.
        Assert.Equal(JTokenType.Null, jaRow(5).Type)
        ' Binary columns come back as base64 text.
        Assert.Equal(New Byte() {1, 2, 255}, Convert.FromBase64String(CStr(jaRow(6))))

        Dim joScalar = Body(Post("api/ExecuteScalar", SqlRequest("SELECT COUNT(*) FROM [EmailQueue] WHERE [EmailQueueID] = @id", "@id", SqlDbType.UniqueIdentifier, gID)))
        Assert.Equal({"int32"}, joScalar("ColumnTypes").ToObject(Of String()))
        ' A scalar result is returned in the same shape as a reader result: one row holding one
        ' cell.
        Assert.Equal(1, CInt(joScalar("Rows")(0)(0)))
    End Sub

    <Fact>
    Public Sub BulkCopyInsertAndUpdate_WriteTheRowsTheyAreSent()
        Dim gFirst As Guid = Guid.NewGuid(), gSecond As Guid = Guid.NewGuid()
        ' ColumnNames, ColumnTypes and each row's values are parallel arrays, matched by position.
        Dim hrmCopy = Post("api/BulkCopy", New With {.ApiKey = HostFixture.API_KEY, .ConnectionString = m_hfHost.Database.PCSConnectionString, .DestTable = "EmailQueue",
                                                   .ColumnNames = {"EmailQueueID", "EmailQueueTo", "EmailQueueSendTries", "EmailQueueError"}, .ColumnTypes = {"guid", "string", "int32", "string"},
                                                   .Rows = {New Object() {gFirst, "x@y.test", 1, Nothing}, New Object() {gSecond, "z@y.test", 2, "refused"}}})
        Assert.True(hrmCopy.StatusCode = HttpStatusCode.OK, hrmCopy.Content.ReadAsStringAsync().Result)
        Using scPCS As New SqlConnection(m_hfHost.Database.PCSConnectionString)
            scPCS.Open()
            Assert.Equal(2, CInt(DatabaseFixture.Execute(scPCS, "SELECT COUNT(*) FROM [EmailQueue] WHERE [EmailQueueID] IN (@a, @b)", "@a", gFirst, "@b", gSecond)))
            ' The Nothing in the first row must be stored as NULL.
            Assert.Equal(1, CInt(DatabaseFixture.Execute(scPCS, "SELECT COUNT(*) FROM [EmailQueue] WHERE [EmailQueueID] = @a AND [EmailQueueError] IS NULL", "@a", gFirst)))
        End Using

        ' ReturnColumnNames asks for the OrderID generated for each inserted row, so the update
        ' below can address the rows it just created.
        Dim joInsert = Body(Post("api/BulkInsert", New With {.ApiKey = HostFixture.API_KEY, .ConnectionString = m_hfHost.Database.SMSConnectionString, .DestTable = "Orders",
                                                             .SourceColumnNames = {"OrderNo", "OrderTotal", "OrderCheckoutDate"}, .SourceColumnTypes = {"string", "decimal", "datetime"},
                                                             .SourceRows = {New Object() {"BULK-1", 10.5D, New Date(2024, 1, 2)}, New Object() {"BULK-2", 20.25D, New Date(2024, 1, 3)}},
                                                             .ReturnColumnNames = {"OrderID"}}))
        Assert.Equal({"int32"}, joInsert("ColumnTypes").ToObject(Of String()))
        Dim aintIDs As Integer() = joInsert("Rows").Select(Function(jtRow) CInt(jtRow(0))).ToArray()
        Assert.Equal(2, aintIDs.Length)

        ' The rows are matched on OrderID, and only OrderNote is written.
        Dim joUpdate = Body(Post("api/BulkUpdate", New With {.ApiKey = HostFixture.API_KEY, .ConnectionString = m_hfHost.Database.SMSConnectionString, .DestTable = "Orders",
                                                             .SourceColumnNames = {"OrderID", "OrderNote"}, .SourceColumnTypes = {"int32", "string"},
                                                             .SourceRows = {New Object() {aintIDs(0), "first"}, New Object() {aintIDs(1), "second"}},
                                                             .JoinColumnNames = {"OrderID"}}))
        ' RowsAffected counts updated rows: one per source row that matched.
        Assert.Equal(2, CInt(joUpdate("RowsAffected")))
        Using scSMS As New SqlConnection(m_hfHost.Database.SMSConnectionString)
            scSMS.Open()
            Assert.Equal("second", DatabaseFixture.Execute(scSMS, "SELECT [OrderNote] FROM [Orders] WHERE [OrderID] = @id", "@id", aintIDs(1)))
            ' OrderTotal was not among the source columns, so it must still hold the value that
            ' BulkInsert wrote.
            Assert.Equal(20.25D, CDec(DatabaseFixture.Execute(scSMS, "SELECT [OrderTotal] FROM [Orders] WHERE [OrderID] = @id", "@id", aintIDs(1))))
        End Using
    End Sub

    <Fact>
    Public Sub SqlRoutes_AnswerBadSqlWithTheErrorAndAWrongKeyWith401()
        ' With no parameter triples, the request sends an empty Parameters list.
        Dim hrmBad = Post("api/ExecuteReader", SqlRequest("SELECT * FROM [NoSuchTable]"))
        Assert.Equal(HttpStatusCode.InternalServerError, hrmBad.StatusCode)
        Assert.Contains("NoSuchTable", CStr(Body(hrmBad)("ExceptionMessage")))

        ' CommandType 1 is CommandType.Text. With a wrong key, the route must answer 401 rather
        ' than run the SQL.
        Dim objWrongKey = New With {.ApiKey = "wrong", .ConnectionString = m_hfHost.Database.PCSConnectionString, .Sql = "SELECT 1", .CommandType = 1}
        Assert.Equal(HttpStatusCode.Unauthorized, Post("api/ExecuteScalar", objWrongKey).StatusCode)
    End Sub

#End Region

End Class
