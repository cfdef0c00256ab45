Imports System.Data.SqlClient
Imports Valtatia.Common
Imports Valtatia.PCS.Mobile.Reporting

''' <summary>
''' Rows written the way the code writes them read back through the code's own readers, on
''' databases made from the PCS and SMS schema scripts.
''' </summary>
<Collection("Service")>
Public Class DatabaseTests

    ''' <summary>
    ''' Runs xUnit tests against the shared test databases, taken from the HostFixture that the
    ''' "Service" collection injects, so every test in that collection reuses one host and one pair
    ''' of databases. Tests never clean up after themselves. Each test calls CreateOrderWithTwoLines
    ''' for a fresh order and looks up only its own OrderID. Any Config row a test depends on is
    ''' deleted and inserted again first, so values left by earlier tests cannot leak in. The field
    ''' keeps the host's DatabaseFixture rather than building a new one.
    ''' </summary>
    Private ReadOnly m_dbfDatabase As DatabaseFixture

    Public Sub New(hfHost As HostFixture)
        m_dbfDatabase = hfHost.Database
    End Sub

    <Fact>
    Public Sub OrdersAndCompany_LoadByID_ReadTheRowsAndSaveWritesBack()
        Dim intOrderID As Integer = m_dbfDatabase.CreateOrderWithTwoLines()
        Using scConnection As New SqlConnection(m_dbfDatabase.SMSConnectionString)
            scConnection.Open()
            ' LoadByID uses the caller's open connection, the same one that Save uses below.
            Dim objOrder As Orders = Orders.LoadByID(intOrderID, scConnection)
            Assert.Equal("PO-77", objOrder.OrderNo)
            Assert.Equal(New Date(2024, 3, 5), objOrder.OrderCheckoutDate)

            Dim objCompany As Company = Company.LoadByID(objOrder.CompanyID.Value, scConnection)
            Assert.Equal("Acme Meats", objCompany.CompanyName)
            Assert.Equal("orders@acme.test", objCompany.CompanyEmailAddress)

            objOrder.OrderNote = "Leave at the back door"
            objOrder.Save(scConnection)
            ' Reloading by ID, rather than reading objOrder again, shows that the note reached the
            ' database.
            Assert.Equal("Leave at the back door", Orders.LoadByID(intOrderID, scConnection).OrderNote)
        End Using
    End Sub

    <Fact>
    Public Sub GenerateInvoiceDataTable_PricesBothLinesAndNumbersTheInvoice()
        Dim intOrderID As Integer = m_dbfDatabase.CreateOrderWithTwoLines()
        Using scConnection As New SqlConnection(m_dbfDatabase.SMSConnectionString)
            scConnection.Open()
            ' Deleting and then inserting sets the prefix to "T" whether or not an earlier test or
            ' the schema left a row for this key.
            DatabaseFixture.Execute(scConnection, "DELETE FROM [Config] WHERE [fldConfigKey] = 'InvoiceNoPrefix'")
            DatabaseFixture.Execute(scConnection, "INSERT INTO [Config] ([fldConfigKey], [fldConfigValue]) VALUES ('InvoiceNoPrefix', 'T')")
        End Using
        ' SMSPricings opens its own connections from both connection strings; the Config change
        ' above is already committed, because Execute ran it outside any transaction.
        Dim dtInvoice As DataTable = New SMSPricings(m_dbfDatabase.PCSConnectionString, m_dbfDatabase.SMSConnectionString).GenerateInvoiceDataTable(intOrderID)

        Assert.Equal(2, dtInvoice.Rows.Count)
        ' Weight-based line: 12.50 x 2 kg; quantity line: 8.25 x 3.
        Assert.Equal(25D, CDec(dtInvoice.Rows(0)("ItemTotalPrice")))
        Assert.Equal(24.75D, CDec(dtInvoice.Rows(1)("ItemTotalPrice")))
        ' The account ID is the configured prefix followed by the order ID; e.g. prefix "T" and
        ' order 42 give "T42".
        Assert.Equal("T" & intOrderID, dtInvoice.Rows(0)("OrderAccountID"))
        Assert.Equal("Acme Meats", dtInvoice.Rows(1)("CompanyName"))
    End Sub

    <Fact>
    Public Sub GenerateInvoiceDataTable_NumbersACreditWithTheCreditPrefix()
        Dim intOrderID As Integer = m_dbfDatabase.CreateOrderWithTwoLines()
        Using scConnection As New SqlConnection(m_dbfDatabase.SMSConnectionString)
            scConnection.Open()
            ' Negating every unit price of this order is the case the test expects to be numbered
            ' with CreditNoPrefix instead of InvoiceNoPrefix.
            DatabaseFixture.Execute(scConnection, "UPDATE [OrdersDetails] SET [ItemUnitPrice] = -[ItemUnitPrice] WHERE [OrderID] = @o", "@o", intOrderID)
            DatabaseFixture.Execute(scConnection, "DELETE FROM [Config] WHERE [fldConfigKey] = 'CreditNoPrefix'")
            DatabaseFixture.Execute(scConnection, "INSERT INTO [Config] ([fldConfigKey], [fldConfigValue]) VALUES ('CreditNoPrefix', 'CN')")
        End Using
        Dim dtCredit As DataTable = New SMSPricings(m_dbfDatabase.PCSConnectionString, m_dbfDatabase.SMSConnectionString).GenerateInvoiceDataTable(intOrderID)

        Assert.Equal("CN" & intOrderID, dtCredit.Rows(0)("OrderAccountID"))
    End Sub

    <Fact>
    Public Sub Initialise_ReadsConfigAndWritesMissingDefaults()
        Using scConnection As New SqlConnection(m_dbfDatabase.SMSConnectionString)
            scConnection.Open()
            ' Three keys are removed and only InvoiceNoPrefix is put back, so the other two can
            ' come only from Initialise's defaults.
            DatabaseFixture.Execute(scConnection, "DELETE FROM [Config] WHERE [fldConfigKey] IN ('InvoiceNoPrefix', 'ReportExportInvoiceFileName', 'DefaultCurrencyCode')")
            DatabaseFixture.Execute(scConnection, "INSERT INTO [Config] ([fldConfigKey], [fldConfigValue]) VALUES ('InvoiceNoPrefix', 'INV')")

            Dim invReport As New Invoice("/reports", m_dbfDatabase.PCSConnectionString, m_dbfDatabase.SMSConnectionString)
            invReport.Initialise(scConnection, 2)

            Assert.Equal("INV", invReport.InvoiceNoPrefix)
            Assert.Equal("AUD", invReport.DefaultCurrencyCode)
            Assert.Equal(Path.Combine("/reports", "rptInvoice.rpt"), invReport.ReportFilePath)
            ' Reading the value back from the table shows the default was written, not just held
            ' in memory; the count of 1 shows the missing key was inserted exactly once.
            Assert.Equal("AUD", DatabaseFixture.Execute(scConnection, "SELECT [fldConfigValue] FROM [Config] WHERE [fldConfigKey] = 'DefaultCurrencyCode'"))
            Assert.Equal(1, CInt(DatabaseFixture.Execute(scConnection, "SELECT COUNT(*) FROM [Config] WHERE [fldConfigKey] = 'ReportExportInvoiceFileName'")))
        End Using
    End Sub

    ''' <summary>
    ''' Each row exercises half-away-from-zero rounding; e.g. -2.345 to 2 places gives -2.35 and
    ''' 0.005 gives 0.01, where Decimal.Round's default banker's rounding would give -2.34 and 0.00.
    ''' </summary>
    <Theory>
    <InlineData("-2.345", 2, "-2.35")>
    <InlineData("0.005", 2, "0.01")>
    <InlineData("2.344", 2, "2.34")>
    <InlineData("1.23456", 4, "1.2346")>
    Public Sub RoundCommon_RoundsHalfAwayFromZero(strValue As String, intPlaces As Integer, strExpected As String)
        ' Invariant culture keeps "." as the decimal separator whatever the machine's culture is.
        Dim ciInvariant = Globalization.CultureInfo.InvariantCulture
        Assert.Equal(Decimal.Parse(strExpected, ciInvariant), Rounding.RoundCommon(Decimal.Parse(strValue, ciInvariant), intPlaces))
    End Sub

End Class
