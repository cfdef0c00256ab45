Imports System.Data.SqlClient

''' <summary>
''' The data classes against the SQL Server stand-in: each class's insert/get/update/delete in its
''' three forms (own connection, caller's connection, caller's transaction), Like and Sort, and
''' the list queries the windows and the service use.
''' </summary>
<Collection("Sql")>
Public Class DataClassTests

    ''' <summary>
    ''' Supplies AddInvoicedWorkOrder and AddService, which build the linked rows the list and
    ''' detail queries need.
    ''' </summary>
    Private ReadOnly m_fixture As SqlFixture
    ''' <summary>
    ''' An ORDER BY text with a second statement appended. Each LikeSort call given this or a
    ''' similar text is expected to throw rather than run it.
    ''' </summary>
    Private Const cstrBadOrderBy As String = "ItemNumber; DELETE FROM [Items]"

    ''' <summary>
    ''' g_strConnectionString is the module global that each data-class call without a connection
    ''' argument opens, so setting it here points those calls at the fixture's database.
    ''' Collection("Sql") keeps these tests from running in parallel with others in that collection,
    ''' so the global is not changed under them.
    ''' </summary>
    Public Sub New(ByVal fixture As SqlFixture, ByVal fixtureMoPro As MoProFixture)
        m_fixture = fixture
        g_strConnectionString = fixture.ConnectionString
    End Sub

    ''' <summary>
    ''' Returns an open connection that the caller owns and closes with Using. It serves the
    ''' connection and transaction forms of the calls.
    ''' </summary>
    Private Function OpenConnection() As SqlConnection
        Dim cnSql As New SqlConnection(g_strConnectionString)
        cnSql.Open()
        Return cnSql
    End Function

    <Fact>
    Public Sub Items_CrudInAllThreeForms()
        ' This form opens its own connection; the returned Guid is the key for every later call on
        ' the row.
        Dim guidID As Guid = clsDbItems.Insert("RIVET", "T-ITM-1", "Test rivet", 1.5D, 1.2D)
        Assert.Equal("T-ITM-1", clsDbItems.GetDataRow(guidID)("ItemNumber"))
        ' The parameter form of Update is given only @Price, and the next assertion checks that
        ' the price went from 1.5 to 2.5.
        clsDbItems.Update(guidID, New SqlParameter("@Price", 2.5D))
        Assert.Equal(2.5D, CDec(clsDbItems.GetDataTable(guidID).Rows(0)("Price")))
        Assert.Equal(1, clsDbItems.GetRecord(guidID).Items.Rows.Count)
        clsDbItems.Delete(guidID)
        ' A deleted key makes GetDataRow return Nothing rather than throw.
        Assert.Null(clsDbItems.GetDataRow(guidID))

        Using cnSql As SqlConnection = OpenConnection()
            guidID = clsDbItems.Insert(cnSql, "RIVET", "T-ITM-2", "Second", 1D, 1D)
            clsDbItems.Update(cnSql, guidID, "BOLT", "T-ITM-2", "Second changed", 3D, 4D)
            Assert.Equal("Second changed", clsDbItems.GetDataTable(cnSql, guidID).Rows(0)("ItemDescription"))
            clsDbItems.Delete(cnSql, guidID)
            Assert.Null(clsDbItems.GetDataRow(cnSql, guidID))

            Using trSql As SqlTransaction = cnSql.BeginTransaction()
                guidID = clsDbItems.Insert(cnSql, trSql, "RIVET", "T-ITM-3", "Rolled back", 1D, 1D)
                ' While a transaction is open on cnSql, SqlClient refuses commands on that
                ' connection that do not carry the transaction, so the read passes trSql as well.
                Assert.NotNull(clsDbItems.GetDataRow(cnSql, trSql, guidID))
                trSql.Rollback()
            End Using
        End Using
        ' Checked on a fresh connection after the rollback: the row inserted inside the
        ' transaction is gone.
        Assert.Null(clsDbItems.GetDataRow(guidID))
    End Sub

    <Fact>
    Public Sub Items_LikeSortAndRefusedOrderBy()
        clsDbItems.Insert("LK", "T-LK-A", "Like A", 1D, 1D)
        clsDbItems.Insert("LK", "T-LK-B", "Like B", 1D, 1D)

        ' With "ItemNumber DESC" and the pattern T-LK-%, T-LK-B comes before T-LK-A.
        Dim dsItems As clsDsItems = clsDbItems.GetDataSetLikeSort("ItemNumber DESC", New SqlParameter("@ItemNumber", "T-LK-%"))
        Assert.Equal(New String() {"T-LK-B", "T-LK-A"}, dsItems.Items.Rows.Cast(Of DataRow).Select(Function(dr) CStr(dr("ItemNumber"))).ToArray())
        Assert.ThrowsAny(Of Exception)(Sub() clsDbItems.GetDataTableLikeSort(cstrBadOrderBy, New SqlParameter("@ItemNumber", "T-LK-%")))
        ' Without a sort, the same pattern still returns both rows.
        Assert.Equal(2, clsDbItems.GetDataTableLike(New SqlParameter("@ItemNumber", "T-LK-%")).Rows.Count)
    End Sub

    <Fact>
    Public Sub WorkOrders_CrudInAllThreeForms()
        Dim guidID As Guid = clsDbWorkOrders.Insert(501, "PO-501", "WO-501", "A-501", "RPH", "Bay 1", False, False, True, Date.Today, Date.Now, Nothing, Nothing)
        Assert.Equal("WO-501", clsDbWorkOrders.GetDataRow(guidID)("WorkOrderNo"))
        clsDbWorkOrders.Update(guidID, New SqlParameter("@BayName", "Bay 2"))
        Assert.Equal("Bay 2", clsDbWorkOrders.GetRecord(guidID).WorkOrders.Rows(0)("BayName"))
        clsDbWorkOrders.Delete(guidID)
        Assert.Null(clsDbWorkOrders.GetDataRow(guidID))

        Using cnSql As SqlConnection = OpenConnection()
            guidID = clsDbWorkOrders.Insert(cnSql, 502, "PO-502", "WO-502", "A-502", "RPH", "Bay 1", False, False, True, Date.Today, Date.Now, Nothing, Nothing)
            clsDbWorkOrders.Update(cnSql, guidID, New SqlParameter("@AssetCode", "A-502B"))
            Assert.Equal("A-502B", clsDbWorkOrders.GetDataTable(cnSql, guidID).Rows(0)("AssetCode"))
            clsDbWorkOrders.Delete(cnSql, guidID)
            Assert.Null(clsDbWorkOrders.GetDataRow(cnSql, guidID))

            Using trSql As SqlTransaction = cnSql.BeginTransaction()
                guidID = clsDbWorkOrders.Insert(cnSql, trSql, 503, "PO-503", "WO-503", "A-503", "RPH", "Bay 1", False, False, True, Date.Today, Date.Now, Nothing, Nothing)
                ' The read inside the open transaction must carry trSql, as SqlClient requires.
                Assert.NotNull(clsDbWorkOrders.GetDataRow(cnSql, trSql, guidID))
                trSql.Rollback()
            End Using
        End Using
        Assert.Null(clsDbWorkOrders.GetDataRow(guidID))
        Using cnSql As SqlConnection = OpenConnection()
            ' The connection form of LikeSort refuses the appended statement as well.
            Assert.ThrowsAny(Of Exception)(Sub() clsDbWorkOrders.GetDataTableLikeSort("WorkOrderNo; DELETE FROM [WorkOrders]", cnSql, New SqlParameter("@WorkOrderNo", "WO-%")))
        End Using
    End Sub

    <Fact>
    Public Sub WorkOrderList_FiltersAndMarkAsExported()
        ' The third argument marks a parts request: WOL-603 appears only when GetWorkOrderList
        ' gets True as its last argument.
        Dim guidA As Guid = m_fixture.AddInvoicedWorkOrder(601, "WOL-601", False, "RIV-100")
        Dim guidB As Guid = m_fixture.AddInvoicedWorkOrder(602, "WOL-602", False, "RIV-100")
        Dim guidParts As Guid = m_fixture.AddInvoicedWorkOrder(603, "WOL-603", True, "RIV-100")
        ' Moves WOL-602 to entity QBE, so the entity filter has exactly one match.
        clsDbWorkOrders.Update(guidB, New SqlParameter("@EntityCode", "QBE"))

        ' Keeps only this test's numbers and sorts them, so other rows and the list's own order do
        ' not affect the assertions.
        Dim fncNumbers = Function(dt As DataTable) dt.Rows.Cast(Of DataRow).Select(Function(dr) CStr(dr("WorkOrderNo"))).Where(Function(s) s.StartsWith("WOL-")).OrderBy(Function(s) s).ToArray()
        Assert.Equal(New String() {"WOL-601", "WOL-602"}, fncNumbers(clsDbWorkOrders.GetWorkOrderList(Nothing, Nothing, "WOL-", "ALL")))
        Assert.Equal(New String() {"WOL-602"}, fncNumbers(clsDbWorkOrders.GetWorkOrderList(Nothing, Nothing, "WOL-", "QBE")))
        Assert.Equal(New String() {"WOL-603"}, fncNumbers(clsDbWorkOrders.GetWorkOrderList(Nothing, Nothing, "WOL-", "ALL", False, True)))
        ' A range ending five days ago is expected to leave out orders created during this test.
        Assert.Empty(fncNumbers(clsDbWorkOrders.GetWorkOrderList(Date.Today.AddDays(-10), Date.Today.AddDays(-5), "WOL-", "ALL")))

        ' The argument is the quoted, comma-separated list that frmMoProAPI builds, here holding
        ' one number.
        clsDbWorkOrders.MarkWorkOrderAsExported("'WOL-601'")
        Assert.Equal(New String() {"WOL-602"}, fncNumbers(clsDbWorkOrders.GetWorkOrderList(Nothing, Nothing, "WOL-", "ALL")))
        ' Passing True as the fifth argument brings exported orders back into the list.
        Assert.Equal(New String() {"WOL-601", "WOL-602"}, fncNumbers(clsDbWorkOrders.GetWorkOrderList(Nothing, Nothing, "WOL-", "ALL", True)))
        ' IsExported is read through ParseBoolean rather than cast directly.
        Assert.True(clsMethods.ParseBoolean(clsDbWorkOrders.GetDataRow(guidA)("IsExported")))
        ' A blank list is expected to throw instead of marking anything.
        Assert.ThrowsAny(Of Exception)(Sub() clsDbWorkOrders.MarkWorkOrderAsExported(" "))
    End Sub

    <Fact>
    Public Sub WOServiceDetails_CrudAndWorkOrderDetail()
        Dim guidWorkOrder As Guid = m_fixture.AddInvoicedWorkOrder(701, "WOD-701", False, "ZZ-2", "AA-1")
        Dim dtDetail As DataTable = clsDbWOServiceDetails.GetWorkOrderDetail(guidWorkOrder)
        ' The items are given as ZZ-2 then AA-1, yet GetWorkOrderDetail returns them as AA-1,
        ' ZZ-2.
        Assert.Equal(New String() {"AA-1", "ZZ-2"}, dtDetail.Rows.Cast(Of DataRow).Select(Function(dr) CStr(dr("ItemNumber"))).ToArray())
        Assert.Equal("SVC-701", dtDetail.Rows(0)("ServiceCode"))

        Dim guidService As Guid = m_fixture.AddService(guidWorkOrder, "SVC-X")
        ' The detail belongs to the service row that AddService created; Nothing goes as the
        ' second argument.
        Dim guidID As Guid = clsDbWOServiceDetails.Insert(guidService, Nothing, "D-1", "Detail", 1D, Date.Now)
        clsDbWOServiceDetails.Update(guidID, New SqlParameter("@Qty", 7D))
        Assert.Equal(7D, CDec(clsDbWOServiceDetails.GetDataRow(guidID)("Qty")))
        Assert.Equal(1, clsDbWOServiceDetails.GetDataSetLikeSort("ItemNumber DESC", New SqlParameter("@ItemNumber", "D-%")).WOServiceDetails.Rows.Count)
        Assert.ThrowsAny(Of Exception)(Sub() clsDbWOServiceDetails.GetDataTableLikeSort(cstrBadOrderBy, New SqlParameter("@ItemNumber", "D-%")))

        Using cnSql As SqlConnection = OpenConnection()
            Assert.Equal("D-1", clsDbWOServiceDetails.GetDataTable(cnSql, guidID).Rows(0)("ItemNumber"))
            Using trSql As SqlTransaction = cnSql.BeginTransaction()
                ' The delete inside the transaction hides the row from that transaction. After
                ' Rollback, the row is found again without trSql.
                clsDbWOServiceDetails.Delete(cnSql, trSql, guidID)
                Assert.Null(clsDbWOServiceDetails.GetDataRow(cnSql, trSql, guidID))
                trSql.Rollback()
            End Using
            Assert.NotNull(clsDbWOServiceDetails.GetDataRow(cnSql, guidID))
            clsDbWOServiceDetails.Delete(cnSql, guidID)
        End Using
        Assert.Null(clsDbWOServiceDetails.GetDataRow(guidID))
    End Sub

    <Fact>
    Public Sub PurchaseOrders_CrudAndList()
        ' The two inserts differ in the sixth argument. POL-2, inserted with True, is left out of
        ' the default list and returned when GetPurchaseOrderList's last argument is True.
        Dim guidID As Guid = clsDbPurchaseOrders.Insert("POL-1", "RPH", 100D, "first", False, False, True, Date.Now, Nothing)
        Dim guidHidden As Guid = clsDbPurchaseOrders.Insert("POL-2", "RPH", 50D, "hidden", False, True, True, Date.Now, Nothing)
        clsDbPurchaseOrders.Update(guidID, New SqlParameter("@DailyLimit", 150D))
        Assert.Equal(150D, CDec(clsDbPurchaseOrders.GetDataRow(guidID)("DailyLimit")))
        Assert.Equal(1, clsDbPurchaseOrders.GetRecord(guidID).PurchaseOrders.Rows.Count)

        Dim fncNumbers = Function(dt As DataTable) dt.Rows.Cast(Of DataRow).Select(Function(dr) CStr(dr("PurchaseOrderNo"))).OrderBy(Function(s) s).ToArray()
        ' "ALL" lists any entity; the next call filters by RPH, which both orders carry.
        Assert.Equal(New String() {"POL-1"}, fncNumbers(clsDbPurchaseOrders.GetPurchaseOrderList(Nothing, Nothing, "ALL", "POL-")))
        Assert.Equal(New String() {"POL-1", "POL-2"}, fncNumbers(clsDbPurchaseOrders.GetPurchaseOrderList(Nothing, Nothing, "RPH", "POL-", True)))
        ' A range that ended eight days ago is expected to return neither order.
        Assert.Empty(fncNumbers(clsDbPurchaseOrders.GetPurchaseOrderList(Date.Today.AddDays(-9), Date.Today.AddDays(-8), "ALL", "POL-")))

        Using cnSql As SqlConnection = OpenConnection()
            Assert.ThrowsAny(Of Exception)(Sub() clsDbPurchaseOrders.GetDataTableLikeSort("PurchaseOrderNo; DELETE FROM [PurchaseOrders]", cnSql, New SqlParameter("@PurchaseOrderNo", "POL-%")))
            Using trSql As SqlTransaction = cnSql.BeginTransaction()
                ' The delete is rolled back, so POL-2 must still be found afterwards.
                clsDbPurchaseOrders.Delete(cnSql, trSql, guidHidden)
                trSql.Rollback()
            End Using
            Assert.NotNull(clsDbPurchaseOrders.GetDataRow(cnSql, guidHidden))
            clsDbPurchaseOrders.Delete(cnSql, guidHidden)
        End Using
        clsDbPurchaseOrders.Delete(guidID)
        Assert.Null(clsDbPurchaseOrders.GetDataRow(guidID))
    End Sub

    <Fact>
    Public Sub BaysAndStores_CrudAndStoreList()
        Dim guidBay As Guid = clsDbBays.Insert("T-Bay", "RPH")
        Assert.Equal("T-Bay", clsDbBays.GetDataRow(guidBay)("BayName"))
        Using cnSql As SqlConnection = OpenConnection()
            Using trSql As SqlTransaction = cnSql.BeginTransaction()
                ' Deleting the bay inside a rolled-back transaction leaves it in place.
                clsDbBays.Delete(cnSql, trSql, guidBay)
                trSql.Rollback()
            End Using
            Assert.NotNull(clsDbBays.GetDataRow(cnSql, guidBay))
        End Using
        clsDbBays.Delete(guidBay)
        Assert.Null(clsDbBays.GetDataRow(guidBay))

        Dim guidStore As Guid = clsDbStores.Insert("Store Z", "ZZZ", "RIV-Z")
        Dim guidStoreA As Guid = clsDbStores.Insert("Store A", "AAA", "RIV-A")
        clsDbStores.Update(guidStore, New SqlParameter("@RivetCode", "RIV-Z2"))
        Assert.Equal(1, clsDbStores.GetRecord(guidStore).Stores.Rows.Count)
        ' Store Z is inserted first, yet GetStores lists AAA before ZZZ.
        Dim astrEntities = clsDbStores.GetStores().Rows.Cast(Of DataRow).Select(Function(dr) CStr(dr("EntityCode") & "")).Where(Function(s) s = "AAA" OrElse s = "ZZZ").ToArray()
        Assert.Equal(New String() {"AAA", "ZZZ"}, astrEntities)
        ' The RivetCode update shows up through GetStores; DataTable.Select finds the row by its
        ' entity code.
        Assert.Equal("RIV-Z2", clsDbStores.GetStores().Select("EntityCode='ZZZ'")(0)("RivetCode"))
        Assert.ThrowsAny(Of Exception)(Sub() clsDbStores.GetDataTableLikeSort("Name; DELETE FROM [Stores]", New SqlParameter("@Name", "Store%")))
        clsDbStores.Delete(guidStore)
        clsDbStores.Delete(guidStoreA)
        Using cnSql As SqlConnection = OpenConnection()
            guidStore = clsDbStores.Insert(cnSql, "Store C", "CCC", "RIV-C")
            Using trSql As SqlTransaction = cnSql.BeginTransaction()
                ' One transaction inserts TTT and deletes CCC. The rollback undoes both, so TTT is
                ' absent and Store C is still there.
                Dim guidRolledBack As Guid = clsDbStores.Insert(cnSql, trSql, "Store T", "TTT", "RIV-T")
                Assert.NotNull(clsDbStores.GetDataRow(cnSql, trSql, guidRolledBack))
                clsDbStores.Delete(cnSql, trSql, guidStore)
                trSql.Rollback()
                Assert.Null(clsDbStores.GetDataRow(cnSql, guidRolledBack))
            End Using
            Assert.Equal("Store C", clsDbStores.GetDataRow(cnSql, guidStore)("Name"))
            clsDbStores.Delete(cnSql, guidStore)
            Assert.Null(clsDbStores.GetDataRow(cnSql, guidStore))
        End Using
    End Sub

End Class
