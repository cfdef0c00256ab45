Imports System.Data.SqlClient
Imports System.Diagnostics
Imports System.Net
Imports System.Net.Http
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports System.Xml.Linq

''' <summary>
''' The PCS_Test and SMS_Test databases on the SQL Server stand-in (VALTATIA_SQL_SERVER), created
''' afresh from 006's schema scripts.
''' </summary>
Public Class DatabaseFixture

    ''' <summary>
    ''' Prepares test infrastructure in two layers. DatabaseFixture rebuilds two SQL Server
    ''' databases from schema scripts and seeds an order on demand. HostFixture owns one
    ''' DatabaseFixture and writes its connection strings and a test API key into a copied web app.
    ''' It then launches the host under mono on a free loopback port and waits until the host
    ''' answers. ServiceCollection binds HostFixture to the xUnit "Service" collection, so one host
    ''' and one database pair are built before that collection's first test and disposed after its
    ''' last. The two connection strings differ only in their catalog.
    ''' </summary>
    Public ReadOnly PCSConnectionString As String
    Public ReadOnly SMSConnectionString As String

    Public Sub New()
        ' The environment variable picks the server; when it is unset, a local default address and
        ' port are used.
        Dim strServer As String = If(Environment.GetEnvironmentVariable("VALTATIA_SQL_SERVER"), "127.0.0.1,14330")
        ' With Pooling off, each Close ends the server session instead of returning it to a pool.
        PCSConnectionString = $"Data Source={strServer};Initial Catalog=PCS_Test;User ID=sa;Password=Valtatia1;Pooling=false"
        SMSConnectionString = $"Data Source={strServer};Initial Catalog=SMS_Test;User ID=sa;Password=Valtatia1;Pooling=false"
        RunSchema(PCSConnectionString, "PCS.sql")
        RunSchema(SMSConnectionString, "SMS.sql")
    End Sub

    Public Shared ReadOnly Property SchemaFolder As String
        Get
            ' Scripts are looked up under App_Data/Schema beside the test assembly; HostFixture
            ' copies the same folder into the app's bin.
            Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "App_Data", "Schema")
        End Get
    End Property

    ''' <summary>
    ''' Drops the script's tables, then runs the script one statement at a time.
    ''' </summary>
    Public Shared Sub RunSchema(strConnectionString As String, strScript As String)
        Dim strSql As String = File.ReadAllText(Path.Combine(SchemaFolder, strScript))
        ' The script is split at each semicolon followed by a line end or the end of the text,
        ' lines that are wholly "--" comments are blanked, and empty pieces are dropped; e.g.
        ' "CREATE TABLE [A] (...);" then "-- note" then "CREATE TABLE [B] (...);" yields two
        ' statements.
        Dim astrStatements As String() = Regex.Split(strSql, ";\s*(?:\r?\n|$)").Select(Function(s) Regex.Replace(s, "^\s*--.*$", "", RegexOptions.Multiline).Trim()).Where(Function(s) s.Length > 0).ToArray()
        Using scConnection As New SqlConnection(strConnectionString)
            scConnection.Open()
            For Each strStatement In astrStatements
                ' Only a statement that begins with "CREATE TABLE [name]" yields a table name;
                ' dropping that table just before creating it makes every run start from empty
                ' tables.
                Dim strTable As String = Regex.Match(strStatement, "^CREATE TABLE \[([^\]]+)\]").Groups(1).Value
                Execute(scConnection, $"DROP TABLE IF EXISTS [{strTable}]")
                Execute(scConnection, strStatement)
            Next
        End Using
    End Sub

    Public Shared Function Execute(scConnection As SqlConnection, strSql As String, ParamArray aobjParams As Object()) As Object
        Using scCommand As New SqlCommand(strSql, scConnection)
            For intIndex As Integer = 0 To aobjParams.Length - 1 Step 2
                scCommand.Parameters.AddWithValue(CStr(aobjParams(intIndex)), If(aobjParams(intIndex + 1), DBNull.Value))
            Next
            Return scCommand.ExecuteScalar()
        End Using
    End Function

    ''' <summary>
    ''' Writes an order of company "Acme Meats" with two lines the way the sales side writes them,
    ''' and the products on both sides. Returns the new OrderID.
    ''' </summary>
    Public Function CreateOrderWithTwoLines() As Integer
        Using scSMS As New SqlConnection(SMSConnectionString)
            scSMS.Open()
            ' Each insert is followed by SELECT CAST(SCOPE_IDENTITY() AS INT) in the same batch,
            ' so Execute returns the new identity as an Integer for the next insert's foreign key.
            Dim intTypeID = CInt(Execute(scSMS, "INSERT INTO [ProductType] ([ProductType]) VALUES (@p); SELECT CAST(SCOPE_IDENTITY() AS INT)", "@p", "Beef"))
            Dim intPackID = CInt(Execute(scSMS, "INSERT INTO [ProductPackaging] ([ProductPackaging]) VALUES (@p); SELECT CAST(SCOPE_IDENTITY() AS INT)", "@p", "Carton"))
            Dim intCompanyID = CInt(Execute(scSMS, "INSERT INTO [Company] ([CompanyName], [CompanyCode], [CompanyEmailAddress], [CompanyPricingLevel], [CompanyDiscount]) VALUES (@n, @c, @e, 1, 0); SELECT CAST(SCOPE_IDENTITY() AS INT)",
                                             "@n", "Acme Meats", "@c", "ACM", "@e", "orders@acme.test"))
            Dim intOrderID = CInt(Execute(scSMS, "INSERT INTO [Orders] ([CompanyID], [OrderedDate], [OrderCheckoutDate], [OrderNo], [OrderPackaged], [OrderPickup], [OrderInactive], [OrderHalfPackaged], [OrderDelivery], [OrderExported], [OrderDiscount], [OrderManualDiscount]) VALUES (@c, @d, @d, @n, 0, 0, 0, 0, 1, 0, 0, 0); SELECT CAST(SCOPE_IDENTITY() AS INT)",
                                           "@c", intCompanyID, "@d", New Date(2024, 3, 5), "@n", "PO-77"))
            ' Detail IDs are supplied explicitly, 1 and then 2 within this order, and every call
            ' starts again at 1.
            Dim intDetailID As Integer = 0
            ' The first line is weight-based (unit price 12.50, weight 2) and the second is
            ' quantity-based (unit price 8.25, quantity 3); DatabaseTests expects line totals of
            ' 25 and 24.75 from them.
            For Each objLine In {New With {.Code = "1001", .Desc = "Rump steak", .Price = 12.5D, .Weight = 2.0D, .Qty = 1D, .WeightBased = True},
                                 New With {.Code = "1002", .Desc = "Mince 1kg", .Price = 8.25D, .Weight = 0D, .Qty = 3D, .WeightBased = False}}
                Dim intProductID = CInt(Execute(scSMS, "INSERT INTO [Product] ([ProductPLUCode], [ProductDescription], [ProductTypeID], [ProductPackagingID], [ProductTax], [ProductInactive]) VALUES (@c, @d, @t, @p, 0, 0); SELECT CAST(SCOPE_IDENTITY() AS INT)",
                                                 "@c", objLine.Code, "@d", objLine.Desc, "@t", intTypeID, "@p", intPackID))
                intDetailID += 1
                ' @q fills both ItemQuantity and OrderItemQuantity, and pieces are always 1.
                Execute(scSMS, "INSERT INTO [OrdersDetails] ([OrderDetailsID], [OrderID], [ProductID], [OrderItemWeightBased], [OrderItemType], [ItemUnitPrice], [ItemQuantity], [OrderItemWeight], [OrderItemQuantity], [OrderItemPieces]) VALUES (@d, @o, @p, @w, @t, @u, @q, @wt, @q, 1)",
                        "@d", intDetailID, "@o", intOrderID, "@p", intProductID, "@w", objLine.WeightBased, "@t", "Sale", "@u", objLine.Price, "@q", objLine.Qty, "@wt", objLine.Weight)
                ' The same code and description also go into the PCS Product table through a
                ' separate connection, opened once per line, so both databases hold the product.
                Using scPCS As New SqlConnection(PCSConnectionString)
                    scPCS.Open()
                    Execute(scPCS, "INSERT INTO [Product] ([fldProductCode], [fldProductDescription]) VALUES (@c, @d)", "@c", objLine.Code, "@d", objLine.Desc)
                End Using
            Next
            Return intOrderID
        End Using
    End Function

End Class

''' <summary>
''' The web application run by its host program (as README starts it) on a free port of 127.0.0.1,
''' from a copy of the application folder whose Web.config points at the test databases.
''' </summary>
Public Class HostFixture
    Implements IDisposable

    ''' <summary>
    ''' Written into Web.config's ApiKey setting; test requests send it so the host accepts them.
    ''' </summary>
    Public Const API_KEY As String = "TestApiKey"
    Public ReadOnly Database As New DatabaseFixture
    Public ReadOnly BaseAddress As Uri
    Public ReadOnly AppFolder As String
    Private ReadOnly m_prcHost As Process

    Public Sub New()
        Dim strOutput As String = AppDomain.CurrentDomain.BaseDirectory
        ' A new GUID folder per fixture keeps separate runs from sharing an app folder.
        AppFolder = Path.Combine(Path.GetTempPath(), "ValtatiaPCSMobileWebService.Tests." & Guid.NewGuid.ToString("N"))
        Dim strBin As String = Path.Combine(AppFolder, "bin")
        Directory.CreateDirectory(strBin)
        For Each strFile In Directory.GetFiles(strOutput)
            ' The test output's top-level files become the app's bin, where the host executable is
            ' later started from.
            File.Copy(strFile, Path.Combine(strBin, Path.GetFileName(strFile)))
        Next
        For Each strFile In Directory.GetFiles(Path.Combine(strOutput, "App_Data"), "*", SearchOption.AllDirectories)
            ' The path relative to the output folder is kept, so App_Data/Schema/... lands as
            ' bin/App_Data/Schema/....
            Dim strTarget As String = Path.Combine(strBin, strFile.Substring(strOutput.Length).TrimStart(Path.DirectorySeparatorChar))
            Directory.CreateDirectory(Path.GetDirectoryName(strTarget))
            File.Copy(strFile, strTarget)
        Next
        File.Copy(Path.Combine(strOutput, "App", "Global.asax"), Path.Combine(AppFolder, "Global.asax"))

        Dim xdConfig As XDocument = XDocument.Load(Path.Combine(strOutput, "App", "Web.config"))
        Dim dicSettings As New Dictionary(Of String, String) From {
            {"ApiKey", API_KEY}, {"PCSConnectionString", Database.PCSConnectionString},
            {"SMSConnectionString", Database.SMSConnectionString}, {"LogPath", Path.Combine(AppFolder, "Log")}}
        For Each xeSetting In xdConfig.Descendants("setting")
            ' Every setting element must carry one of these four names; any other name throws
            ' KeyNotFoundException and the fixture fails to build.
            xeSetting.Element("value").Value = dicSettings(xeSetting.Attribute("name").Value)
        Next
        xdConfig.Save(Path.Combine(AppFolder, "Web.config"))

        ' Binding to port 0 lets the operating system choose a free port; the listener is stopped
        ' at once so the host can bind that port itself.
        Dim tlPort As New TcpListener(IPAddress.Loopback, 0)
        tlPort.Start()
        Dim intPort As Integer = CType(tlPort.LocalEndpoint, IPEndPoint).Port
        tlPort.Stop()
        BaseAddress = New Uri($"http://127.0.0.1:{intPort}/")

        ' The host receives the port and the app folder as its two arguments, and the paths are
        ' quoted in case they contain spaces.
        Dim psiHost As New ProcessStartInfo("mono", $"""{Path.Combine(strBin, "ValtatiaPCSMobileWebService.Host.exe")}"" {intPort} ""{AppFolder}""") With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        ' MONO_IOMAP=all makes mono resolve file paths without regard to case or separator style.
        psiHost.EnvironmentVariables("MONO_IOMAP") = "all"
        m_prcHost = Process.Start(psiHost)
        ' Output is read asynchronously and discarded, so the redirected pipes cannot fill up and
        ' stall the host.
        m_prcHost.BeginOutputReadLine()
        m_prcHost.BeginErrorReadLine()

        ' The first request starts the application (Global.asax), which takes a few seconds.
        Using hcClient As New HttpClient With {.Timeout = TimeSpan.FromSeconds(30)}
            Dim dtmLimit As Date = Date.Now.AddSeconds(90)
            Do
                Try
                    ' TestEmailApi called with the key serves as the readiness probe; any status
                    ' other than 200, or a request that fails, counts as not ready yet.
                    Dim hrmResponse = hcClient.GetAsync(New Uri(BaseAddress, "api/TestEmailApi?ApiKey=" & API_KEY)).Result
                    If hrmResponse.StatusCode = HttpStatusCode.OK Then Exit Do
                Catch ex As Exception
                End Try
                ' Gives up after 90 seconds, or as soon as the host process has exited, instead of
                ' waiting the full time for a host that has already stopped.
                If Date.Now > dtmLimit OrElse m_prcHost.HasExited Then Throw New InvalidOperationException("The web service host did not start.")
                Threading.Thread.Sleep(500)
            Loop
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            ' HasExited is checked first because Kill throws on a process that has already ended;
            ' failures in stopping the host or deleting the folder are swallowed so disposal
            ' always completes.
            If Not m_prcHost.HasExited Then m_prcHost.Kill()
            m_prcHost.WaitForExit(5000)
        Catch
        End Try
        Try
            Directory.Delete(AppFolder, True)
        Catch
        End Try
    End Sub

End Class

''' <summary>
''' The name "Service" must match the Collection attribute on test classes such as DatabaseTests for
''' them to share this HostFixture.
''' </summary>
<CollectionDefinition("Service")>
Public Class ServiceCollection
    Implements ICollectionFixture(Of HostFixture)
End Class
