Imports System.Data.Odbc

''' <summary>
''' Fills the MoPro stand-in (PostgreSQL, schema PUB, DSN from VALTATIA_MOPRO_DSN) with a few
''' products, schedules and invoices and points g_strMoProODBCConnectionString at it.
''' </summary>
Public Class MoProFixture

    ''' <summary>
    ''' The DSN comes from VALTATIA_MOPRO_DSN, falling back to "MoPro". The user and password are
    ''' fixed.
    ''' </summary>
    Public ReadOnly ConnectionString As String = clsMethods.BuildODBCConnectionString(If(Environment.GetEnvironmentVariable("VALTATIA_MOPRO_DSN"), "MoPro"), "mopro", "mopro")

    ''' <summary>
    ''' Run once per test collection through ICollectionFixture. The statement deletes child tables
    ''' before their parents: invoice lines before invoices, schedule products before schedules and
    ''' products.
    ''' </summary>
    Public Sub New()
        Using cnMoPro As New OdbcConnection(ConnectionString)
            cnMoPro.Open()
            Execute(cnMoPro, "DELETE FROM PUB.debinvline; DELETE FROM PUB.debinv; DELETE FROM PUB.schedprod; DELETE FROM PUB.Schedule; DELETE FROM PUB.product")
            ' Two active products and one inactive (Active 0), so the tests can check active-only
            ' filtering.
            Execute(cnMoPro, "INSERT INTO PUB.product (SKU, prod_code, prod_group, Description, Base_Price, Active) VALUES (?, ?, ?, ?, ?, ?)", 1, "RIV-100", "RIVET", "Rivet 3mm", 1.5D, 1)
            Execute(cnMoPro, "INSERT INTO PUB.product (SKU, prod_code, prod_group, Description, Base_Price, Active) VALUES (?, ?, ?, ?, ?, ?)", 2, "BLT-200", "BOLT", "Bolt M8", 2.25D, 1)
            Execute(cnMoPro, "INSERT INTO PUB.product (SKU, prod_code, prod_group, Description, Base_Price, Active) VALUES (?, ?, ?, ?, ?, ?)", 3, "OLD-300", "BOLT", "Bolt retired", 9D, 0)
            ' Two open schedules and one finalised one, which the open-schedule list must leave
            ' out.
            Execute(cnMoPro, "INSERT INTO PUB.Schedule (sched_code, Description, Start_Date, Finalised) VALUES (?, ?, ?, ?)", "rivet", "Rivet prices", New Date(2026, 1, 1), 0)
            Execute(cnMoPro, "INSERT INTO PUB.Schedule (sched_code, Description, Start_Date, Finalised) VALUES (?, ?, ?, ?)", "annual", "Annual contract", New Date(2026, 2, 1), 0)
            Execute(cnMoPro, "INSERT INTO PUB.Schedule (sched_code, Description, Start_Date, Finalised) VALUES (?, ?, ?, ?)", "old", "Closed schedule", New Date(2020, 1, 1), 1)
            ' The rivet schedule prices SKU 1 and the inactive SKU 3; annual prices only SKU 2. So
            ' BLT-200 has no rivet price.
            Execute(cnMoPro, "INSERT INTO PUB.schedprod (sched_code, SKU, Price) VALUES (?, ?, ?)", "rivet", 1, 1.2D)
            Execute(cnMoPro, "INSERT INTO PUB.schedprod (sched_code, SKU, Price) VALUES (?, ?, ?)", "rivet", 3, 8D)
            Execute(cnMoPro, "INSERT INTO PUB.schedprod (sched_code, SKU, Price) VALUES (?, ?, ?)", "annual", 2, 2D)
            ' Only invoice 501 is finalised (1). Its category2 and category4 appear joined as
            ' asset code TRK042 in the invoice test.
            Execute(cnMoPro, "INSERT INTO PUB.debinv (Invoice, category1, category2, category4, ent_code_sale, tran_Date, cust_po, Finalised) VALUES (?, ?, ?, ?, ?, ?, ?, ?)", 501, "WO1", "TRK", "042", "RPH", New Date(2026, 3, 1), "PO-1", 1)
            Execute(cnMoPro, "INSERT INTO PUB.debinv (Invoice, category1, category2, category4, ent_code_sale, tran_Date, cust_po, Finalised) VALUES (?, ?, ?, ?, ?, ?, ?, ?)", 502, "WO2", "VAN", "007", "RPH", New Date(2026, 3, 2), "PO-2", 0)
            Execute(cnMoPro, "INSERT INTO PUB.debinvline (Invoice, line_no, SKU, comment, description, qty_supplied, ext_total) VALUES (?, ?, ?, ?, ?, ?, ?)", 501, 1, 1, "SVC-A", "Rivet 3mm", 4D, 150D)
            Execute(cnMoPro, "INSERT INTO PUB.debinvline (Invoice, line_no, SKU, comment, description, qty_supplied, ext_total) VALUES (?, ?, ?, ?, ?, ?, ?)", 501, 2, 2, "SVC-B", "Bolt M8", 0D, 0D)
            Execute(cnMoPro, "INSERT INTO PUB.debinvline (Invoice, line_no, SKU, comment, description, qty_supplied, ext_total) VALUES (?, ?, ?, ?, ?, ?, ?)", 502, 1, 2, "SVC-C", "Bolt M8", 2D, 10D)
        End Using
    End Sub

    ''' <summary>
    ''' ODBC binds "?" markers by position, so values must be passed in the order of the markers.
    ''' The names p0, p1, … are labels only.
    ''' </summary>
    Private Shared Sub Execute(ByVal cnMoPro As OdbcConnection, ByVal strSQL As String, ParamArray aobjValues() As Object)
        Using cmdMoPro As New OdbcCommand(strSQL, cnMoPro)
            For Each objValue As Object In aobjValues
                cmdMoPro.Parameters.Add(New OdbcParameter("p" & cmdMoPro.Parameters.Count, objValue))
            Next
            cmdMoPro.ExecuteNonQuery()
        End Using
    End Sub

End Class

<CollectionDefinition("MoPro")>
Public Class MoProCollection
    Implements ICollectionFixture(Of MoProFixture)
End Class

<Collection("MoPro")>
Public Class MoProTests

    Private ReadOnly m_fixture As MoProFixture

    Public Sub New(ByVal fixture As MoProFixture)
        m_fixture = fixture
        g_strMoProODBCConnectionString = fixture.ConnectionString
    End Sub

    <Fact>
    Public Sub GetItemList_ReturnsActiveProductsOnly()
        ' Called without a schedule argument.
        Dim dtItems As DataTable = clsDbMoProItems.GetItemList()

        ' Sorting by code keeps the assertion independent of row order. OLD-300 must be absent
        ' because it is inactive.
        Dim astrCodes = dtItems.Rows.Cast(Of DataRow).Select(Function(dr) CStr(dr("prod_code"))).OrderBy(Function(s) s).ToArray()
        Assert.Equal(New String() {"BLT-200", "RIV-100"}, astrCodes)
        Assert.Equal("RIVET", dtItems.Select("prod_code='RIV-100'")(0)("prod_group"))
    End Sub

    <Fact>
    Public Sub GetItemList_WithSchedule_KeepsProductsWithoutPriceOnIt()
        ' With the "rivet" schedule, both active products still come back. BLT-200 has no price on
        ' it, so its Price and sched_code are DBNull. The inactive OLD-300 is left out even though
        ' the schedule prices it.
        Dim dtItems As DataTable = clsDbMoProItems.GetItemList("rivet")

        Assert.Equal(2, dtItems.Rows.Count)
        Dim drRivet As DataRow = dtItems.Select("prod_code='RIV-100'")(0)
        Assert.Equal(1.2D, CDec(drRivet("Price")))
        Assert.Equal(1.5D, CDec(drRivet("Base_Price")))
        Dim drBolt As DataRow = dtItems.Select("prod_code='BLT-200'")(0)
        Assert.True(IsDBNull(drBolt("Price")))
        Assert.True(IsDBNull(drBolt("sched_code")))
    End Sub

    <Fact>
    Public Sub GetPriceScheduleList_ReturnsOpenSchedulesByDescription()
        Dim dtSchedules As DataTable = clsDbMoProSchedule.GetPriceScheduleList()

        ' "annual" comes before "rivet" because the list is ordered by description ("Annual
        ' contract" < "Rivet prices"). The finalised "old" schedule is left out.
        Assert.Equal(New String() {"annual", "rivet"}, dtSchedules.Rows.Cast(Of DataRow).Select(Function(dr) CStr(dr("sched_code"))).ToArray())
    End Sub

    ''' <summary>
    ''' Over the rivet schedule's SKUs 1 and 3, filter 0 gives active only, 1 inactive only and 2
    ''' both.
    ''' </summary>
    <Theory>
    <InlineData(0, "RIV-100")>
    <InlineData(1, "OLD-300")>
    <InlineData(2, "OLD-300,RIV-100")>
    Public Sub GetProductPriceScheduleList_FiltersByItemStatus(ByVal intFilter As Integer, ByVal strExpected As String)
        Dim dtPrices As DataTable = clsDbMoProSchedule.GetProductPriceScheduleList("rivet", intFilter)

        Assert.Equal(strExpected, String.Join(",", dtPrices.Rows.Cast(Of DataRow).Select(Function(dr) CStr(dr("prod_code")))))
    End Sub

    <Fact>
    Public Sub GetDbMoProInvoices_ReturnsFinalisedLinesWithAverageCost()
        ' The argument is a ready-made SQL list of quoted work order numbers.
        Dim dtInvoices As DataTable = clsDbMoProInvoices.GetDbMoProInvoices("'WO1', 'WO2'")

        ' Only WO1's invoice is finalised, and only its first line comes back.
        Assert.Equal(1, dtInvoices.Rows.Count)
        Dim drLine As DataRow = dtInvoices.Rows(0)
        Assert.Equal("WO1", drLine("WorkOrderNo"))
        Assert.Equal("TRK042", drLine("AssetCode"))
        Assert.Equal("RIV-100", drLine("ItemCode"))
        Assert.Equal("SVC-A", drLine("ServiceCode"))
        Assert.Equal(37.5D, CDec(drLine("UnitCost")))
    End Sub

    <Fact>
    Public Sub MoProReads_WrapOdbcErrors()
        Dim strSaved As String = g_strMoProODBCConnectionString
        Try
            ' A DSN that does not exist forces the ODBC open to fail.
            g_strMoProODBCConnectionString = "DSN=NoSuchDsn; Uid=x; Pwd=y"
            Dim ex = Assert.Throws(Of ApplicationException)(Sub() clsDbMoProItems.GetItemList())
            Assert.StartsWith("clsDbMoProItems.GetItemList", ex.Message)
        Finally
            ' Restored in Finally so that later tests in the collection still reach the fixture.
            g_strMoProODBCConnectionString = strSaved
        End Try
    End Sub

End Class
