Imports System.Xml

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class SettingsTests

    <Fact>
    Public Sub SaveAndLoad_RoundTripsEveryFieldAndFillsGlobals()
        ' The GUID folder does not exist yet, so the round trip only works if SaveSettings creates
        ' it.
        Dim strPath As String = Path.Combine(Path.GetTempPath(), "ipm_settings_" & Guid.NewGuid().ToString("N"), "settings.xml")
        Dim objSettings As New clsSettings With {
            .SQLServerName = "127.0.0.1,14330", .SQLDBName = "IPs_Test", .SQLUseWindowAuth = False,
            .SQLUserName = "sa", .SQLUserPass = "Valtatia1", .MoProODBCDSN = "MoPro", .MoProODBCUserID = "mopro",
            .MoProODBCPassword = "secret", .ExLabelAppPath = "/opt/exlabel/ExLabel.exe", .ExLabelTemplatePath = "/tmp/item.lbl",
            .ExLabelDataPath = "/tmp/item.csv", .MoProEGatewayInboxPath = "/tmp/inbox", .SyncServiceIntervalInSeconds = 7}
        objSettings.SaveSettings(strPath)

        Dim objLoaded As clsSettings = clsSettings.LoadSettings(strPath)
        Assert.Equal("IPs_Test", objLoaded.SQLDBName)
        Assert.False(objLoaded.SQLUseWindowAuth)
        Assert.Equal(7, objLoaded.SyncServiceIntervalInSeconds)
        ' MoProRivetPriceSchedule was never set on the saved object, yet it loads as "rivet", its
        ' default value.
        Assert.Equal("rivet", objLoaded.MoProRivetPriceSchedule)

        ' Fills the connection strings, label paths, settings path and g_AppSettings from the
        ' file.
        LoadGlobalSettings(strPath)
        ' With SQL login, the string carries the user, password and the 30-second timeout.
        Assert.Equal("Data Source=127.0.0.1,14330; Initial Catalog=IPs_Test; User ID=sa; Password=Valtatia1;Connection Timeout=30", g_strConnectionString)
        Assert.Equal("DSN=MoPro; Uid=mopro; Pwd=secret", g_strMoProODBCConnectionString)
        Assert.Equal("/opt/exlabel/ExLabel.exe", g_strExLabelAppPath)
        Assert.Equal("/tmp/item.lbl", g_strExLabelTemplatePath)
        Assert.Equal("/tmp/item.csv", g_strExLabelDataPath)
        Assert.Equal(strPath, g_SettingPath)
        Assert.Equal("/tmp/inbox", g_AppSettings.MoProEGatewayInboxPath)
    End Sub

    <Fact>
    Public Sub LoadSettings_UnreadableFileGivesDefaults()
        Dim strPath As String = Path.Combine(Path.GetTempPath(), "ipm_bad_" & Guid.NewGuid().ToString("N") & ".xml")
        ' Malformed XML, so LoadSettings must fall back to defaults instead of throwing.
        File.WriteAllText(strPath, "<not settings")

        Dim objLoaded As clsSettings = clsSettings.LoadSettings(strPath)

        Assert.True(objLoaded.SQLUseWindowAuth)
        Assert.Equal(5, objLoaded.SyncServiceIntervalInSeconds)
        Assert.Equal("EXI", objLoaded.MoProEGatewayPrefixPO)
    End Sub

    <Fact>
    Public Sub BuildConnectionString_WindowsAuthDropsLoginAndTimeout()
        ' Windows authentication leaves out the user, password and timeout even though they are
        ' passed in.
        Assert.Equal("Data Source=srv; Initial Catalog=db; Integrated Security=true;", clsMethods.BuildConnectionString(True, "srv", "db", "30", "u", "p"))
    End Sub

End Class

Public Class MethodsTests

    <Fact>
    Public Sub Parsers_FallBackInsteadOfThrowing()
        ' "1.5" is not a whole number, so the parse fails to 0 instead of rounding to 2.
        Assert.Equal(0D, clsMethods.ParseInteger("1.5"))
        Assert.Equal(12D, clsMethods.ParseInteger("12"))
        Assert.Equal(0L, clsMethods.ParseLong(Nothing))
        ' With 1 decimal place, 1.25 gives 1.3, so the midpoint rounds away from zero (rounding
        ' half to even would give 1.2).
        Assert.Equal(1.3D, clsMethods.ParseDecimal("1.25", 1))
        Assert.Equal(0D, clsMethods.ParseDecimal("abc"))
        ' Only a real Boolean True counts. The string "True" gives False.
        Assert.False(clsMethods.ParseBoolean("True"))
        Assert.True(clsMethods.ParseBoolean(True))
        ' An unparseable date falls back to the current time, checked within a minute either side.
        Assert.InRange(clsMethods.ParseDate("not a date"), Date.Now.AddMinutes(-1), Date.Now.AddMinutes(1))
    End Sub

    <Fact>
    Public Sub SplitStringToArray_AndEncodeEntry()
        ' Ten characters in pieces of 8 give 8 + 2. An empty string gives an empty array, not one
        ' empty piece.
        Assert.Equal(New String() {"ABCDEFGH", "IJ"}, clsMethods.SplitStringToArray("ABCDEFGHIJ", 8))
        Assert.Empty(clsMethods.SplitStringToArray("", 8))
        ' All five XML special characters are replaced by their entities.
        Assert.Equal("a &amp; &lt;b&gt; &quot;c&quot; &apos;d&apos;", clsMethods.EncodeEntry("a & <b> ""c"" 'd'"))
    End Sub

    <Fact>
    Public Sub SendAutomatedMessage_DeliversToLocalSmtpServer()
        ' The port comes from VALTATIA_SMTP_PORT, falling back to 2525. Two recipients are
        ' separated by "; ". The test passes if sending does not throw.
        g_AppSettings = New clsSettings With {
            .SMTPHost = "127.0.0.1", .SMTPPort = If(Environment.GetEnvironmentVariable("VALTATIA_SMTP_PORT"), "2525"),
            .SMTPSSLRequired = False, .SMTPFrom = "ips@valtatia.test", .SMTPTo = "dispatch@valtatia.test; office@valtatia.test"}

        clsMethods.SendAutomatedMessage("WO123")
    End Sub

    <Fact>
    Public Sub SendAutomatedMessage_ReportsSendFailure()
        ' Nothing is expected to listen on local port 1, so the send fails. Any exception type is
        ' accepted.
        g_AppSettings = New clsSettings With {
            .SMTPHost = "127.0.0.1", .SMTPPort = "1", .SMTPSSLRequired = False, .SMTPFrom = "ips@valtatia.test", .SMTPTo = "dispatch@valtatia.test"}

        Assert.ThrowsAny(Of Exception)(Sub() clsMethods.SendAutomatedMessage("WO123"))
    End Sub

End Class

Public Class MoProXmlTests

    Private Shared Function NewDetail() As DataTable
        Dim dtDetail As New DataTable("WOServiceDetails")
        dtDetail.Columns.Add("ItemNumber", GetType(String))
        dtDetail.Columns.Add("ServiceCode", GetType(String))
        dtDetail.Columns.Add("Qty", GetType(Decimal))
        ' The trailing space in the item number and the fractional quantity 2.6 check trimming and
        ' rounding in the order lines.
        dtDetail.Rows.Add("RIV-100 ", "SVC-A", 2.6D)
        dtDetail.Rows.Add("BLT-200", "SVC-B", 1D)
        Return dtDetail
    End Function

    <Fact>
    Public Sub CreateSaleOrderXML_WritesOrderIntoInbox()
        Dim strInbox As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "ipm_inbox_" & Guid.NewGuid().ToString("N"))).FullName
        ' "EXI" becomes the prefix of the order number.
        Dim objMoPro As New clsMoPro("EXI")

        ' The account number is empty, so the AccountNumber element is expected to be absent.
        Assert.True(objMoPro.CreateSaleOrderXML(strInbox, "Work Order: ", "42", "PO-9", "RPH", "", "WO-000012345", "ASSET-ABCDEFGH", New Date(2026, 5, 4, 13, 2, 1), NewDetail()))

        Dim strFile As String = Path.Combine(strInbox, "WO-000012345-0000000042.xml")
        Assert.True(File.Exists(strFile))
        Dim docXML As New XmlDocument
        docXML.Load(strFile)
        ' The prefix is followed by the order ID padded to 10 digits: "42" becomes EXI0000000042.
        Assert.Equal("EXI0000000042", docXML.SelectSingleNode("/MoPro/Order/OrderDetail/OrderNumber").InnerText)
        Assert.Equal("2026-05-04T13:02:01", docXML.SelectSingleNode("/MoPro/Order/OrderDetail/OrderDate").InnerText)
        Assert.Null(docXML.SelectSingleNode("/MoPro/Order/OrderDetail/AccountNumber"))
        Assert.Equal("Work Order: WO-000012345, Asset No: ASSET-ABCDEFGH", docXML.SelectSingleNode("/MoPro/Order/OrderDetail/OrderInstructions1").InnerText)
        ' The 12-character work order number splits into 8-character pieces, "WO-00001" and
        ' "2345", in Field1 and Field5. The 14-character asset becomes "ASSET-AB" and "CDEFGH" in
        ' Field2 and Field4.
        Assert.Equal("WO-00001", docXML.SelectSingleNode("//UserDefined/Field1").InnerText)
        Assert.Equal("2345", docXML.SelectSingleNode("//UserDefined/Field5").InnerText)
        Assert.Equal("ASSET-AB", docXML.SelectSingleNode("//UserDefined/Field2").InnerText)
        Assert.Equal("CDEFGH", docXML.SelectSingleNode("//UserDefined/Field4").InnerText)
        Dim xnlLines As XmlNodeList = docXML.SelectNodes("//Delivery/OrderLine")
        Assert.Equal(2, xnlLines.Count)
        Assert.Equal("RIV-100", xnlLines(0).SelectSingleNode("SupplierProductCode").InnerText)
        ' "RIV-100 " is written trimmed, and quantity 2.6 is written as 3.
        Assert.Equal("3", xnlLines(0).SelectSingleNode("Quantity").InnerText)
        Assert.Equal("SVC-B", xnlLines(1).SelectSingleNode("Comment").InnerText)
    End Sub

    <Fact>
    Public Sub CreateSaleOrderXML_MissingInboxOrNoLinesWritesNothing()
        Dim strInbox As String = Path.Combine(Path.GetTempPath(), "ipm_missing_" & Guid.NewGuid().ToString("N"))
        Dim objMoPro As New clsMoPro("EXI")

        ' A missing inbox returns False and is not created.
        Assert.False(objMoPro.CreateSaleOrderXML(strInbox, "Work Order: ", "1", "PO", "RPH", "ACC", "WO1", "A1", Date.Now, NewDetail()))
        Assert.False(Directory.Exists(strInbox))
        ' DataTable.Clone copies only the columns, so this detail table has no lines and nothing
        ' is written.
        Assert.False(objMoPro.CreateSaleOrderXML(Path.GetTempPath(), "Work Order: ", "1", "PO", "RPH", "ACC", "WO1", "A1", Date.Now, NewDetail().Clone()))
    End Sub

End Class
