''' <summary>
''' clsDbItemPickingDetails (built from its eight partial files) against the ItemPickingDetails
''' table: the three call forms, Like/Sort with CheckOrderBy, and the two picking-line queries.
''' </summary>
<Collection("Stocktake database")>
Public Class ItemPickingDetailsTests

    ''' <summary>
    ''' A fixed midnight that every test in the class builds its timestamps from, so AddHours and
    ''' AddDays offsets fall at known points inside or outside that one calendar day.
    ''' </summary>
    Private Shared ReadOnly m_dtDay As New Date(2026, 3, 14)

    ''' <summary>
    ''' xUnit builds a new instance for each test and hands it the shared collection fixture, which
    ''' has already pointed the connection string at the test database; Clear then empties the
    ''' tables so every count and ordering below sees only the rows that test inserted.
    ''' </summary>
    Public Sub New(db As StocktakeDatabase)
        StocktakeDatabase.Clear()
    End Sub

    <Fact>
    Public Sub OwnConnection_InsertGetUpdateDelete()
        Dim guidPicking As Guid = Guid.NewGuid
        ' The form without a connection opens its own and returns the new row's generated ID,
        ' which every later call in this test uses as its key.
        Dim guidID As Guid = clsDbItemPickingDetails.Insert(guidPicking, "MEAT01", "9300000000011", "SN1", 2.5D, m_dtDay)

        Dim dr As clsDbItemPickingDetails.clsDrItemPickingDetails = clsDbItemPickingDetails.GetDataRow(guidID)
        Assert.Equal(guidPicking, dr.ItemPickingID)
        Assert.Equal("9300000000011", dr.ItemBarcode)
        Assert.Equal(2.5D, dr.Qty)

        ' The full Update rewrites every column; Nothing for the serial number is stored as NULL,
        ' which IsItemSerialNoNull confirms below.
        clsDbItemPickingDetails.Update(guidID, guidPicking, "MEAT02", "9300000000028", Nothing, 4D, m_dtDay)
        ' The parameter form sets only the column named by the parameter, so Qty moves from 4 to
        ' 7.25 while ItemCode keeps the "MEAT02" from the full update.
        clsDbItemPickingDetails.Update(guidID, New SqlParameter("@Qty", 7.25D))
        Dim ds As clsDsItemPickingDetails = clsDbItemPickingDetails.GetRecord(guidID)
        Assert.Equal(1, ds.ItemPickingDetails.Count)
        Assert.Equal("MEAT02", ds.ItemPickingDetails(0).ItemCode)
        Assert.True(ds.ItemPickingDetails(0).IsItemSerialNoNull)
        Assert.Equal(7.25D, ds.ItemPickingDetails(0).Qty)

        clsDbItemPickingDetails.Delete(guidID)
        ' After Delete, GetDataRow gives Nothing for the missing ID rather than throwing.
        Assert.Null(clsDbItemPickingDetails.GetDataRow(guidID))
    End Sub

    <Fact>
    Public Sub CallerConnection_InsertGetUpdateDelete()
        ' The caller owns this connection: each call uses the already open cnn, and it stays
        ' usable for the next call until the Using block closes it.
        Using cnn As New SqlConnection(mdlDeclaration.g_strConnectionString)
            cnn.Open()
            Dim guidID As Guid = clsDbItemPickingDetails.Insert(cnn, Guid.NewGuid, "MEAT03", "9300000000035", "SN3", 1D, m_dtDay)
            clsDbItemPickingDetails.Update(cnn, guidID, New SqlParameter("@ItemSerialNo", "SN3b"))

            Dim dt As clsDbItemPickingDetails.clsDtItemPickingDetails = clsDbItemPickingDetails.GetDataTable(cnn, guidID)
            Assert.Equal(1, dt.Rows.Count)
            Assert.Equal("SN3b", dt(0).ItemSerialNo)
            Assert.Equal("MEAT03", clsDbItemPickingDetails.GetRecord(cnn, guidID).ItemPickingDetails(0).ItemCode)

            clsDbItemPickingDetails.Delete(cnn, guidID)
            Assert.Null(clsDbItemPickingDetails.GetDataRow(cnn, guidID))
        End Using
    End Sub

    <Fact>
    Public Sub Transaction_CommitKeepsAndRollbackLeavesNothing()
        Dim guidKept As Guid
        Dim guidDropped As Guid
        Using cnn As New SqlConnection(mdlDeclaration.g_strConnectionString)
            cnn.Open()
            Using tx As SqlTransaction = cnn.BeginTransaction
                ' This insert is committed first, so the second transaction has an existing row to
                ' update and then delete.
                guidKept = clsDbItemPickingDetails.Insert(cnn, tx, Guid.NewGuid, "MEAT04", "9300000000042", Nothing, 3D, m_dtDay)
                tx.Commit()
            End Using
            Using tx As SqlTransaction = cnn.BeginTransaction
                guidDropped = clsDbItemPickingDetails.Insert(cnn, tx, Guid.NewGuid, "MEAT05", "9300000000059", Nothing, 1D, m_dtDay)
                clsDbItemPickingDetails.Update(cnn, tx, guidKept, Nothing, "MEAT04", "9300000000042", Nothing, 99D, m_dtDay)
                ' Inside the transaction, the uncommitted update is visible through the same cnn
                ' and tx.
                Assert.Equal(99D, clsDbItemPickingDetails.GetDataRow(cnn, tx, guidKept).Qty)
                clsDbItemPickingDetails.Delete(cnn, tx, guidKept)
                ' The rollback undoes the insert, the update and the delete together, so
                ' guidDropped is gone and guidKept is back at Qty 3.
                tx.Rollback()
            End Using
        End Using

        Assert.Null(clsDbItemPickingDetails.GetDataRow(guidDropped))
        Assert.Equal(3D, clsDbItemPickingDetails.GetDataRow(guidKept).Qty)
    End Sub

    <Fact>
    Public Sub LikeAndSort_FilterOrderAndRefuseBadOrderBy()
        ' Nothing is accepted for ItemPickingID, so these lines belong to no picking.
        clsDbItemPickingDetails.Insert(Nothing, "A", "930111", Nothing, 1D, m_dtDay)
        clsDbItemPickingDetails.Insert(Nothing, "B", "930222", Nothing, 5D, m_dtDay)
        clsDbItemPickingDetails.Insert(Nothing, "C", "940333", Nothing, 3D, m_dtDay)

        ' The "930%" value acts as a LIKE pattern, so barcodes 930111 (A) and 930222 (B) match and
        ' 940333 (C) does not; "[Qty] DESC" then puts B (5) before A (1).
        Dim dt As clsDbItemPickingDetails.clsDtItemPickingDetails = clsDbItemPickingDetails.GetDataTableLikeSort("[Qty] DESC", New SqlParameter("@ItemBarcode", "930%"))
        Assert.Equal({"B", "A"}, dt.Select(Function(r) r.ItemCode).ToArray)

        ' With no filter all three rows come back, and Qty ascending 1, 3, 5 gives A, C, B.
        Dim ds As clsDsItemPickingDetails = clsDbItemPickingDetails.GetDataSetSort("[Qty] ASC")
        Assert.Equal({"A", "C", "B"}, ds.ItemPickingDetails.Select(Function(r) r.ItemCode).ToArray)

        ' CheckOrderBy refuses an order text that carries more than a sort, and the
        ' ArgumentException reaches the caller wrapped in an ApplicationException.
        Dim ex As ApplicationException = Assert.Throws(Of ApplicationException)(
            Sub() clsDbItemPickingDetails.GetDataSetSort("[Qty]; DELETE FROM [ItemPickingDetails]"))
        Assert.IsType(Of ArgumentException)(ex.InnerException)
        ' A count of 3 shows the appended DELETE never ran.
        Assert.Equal(3, CInt(StocktakeDatabase.Scalar("SELECT COUNT(*) FROM [ItemPickingDetails]")))
    End Sub

    <Fact>
    Public Sub GetItemPickingDetail_LinesOfOnePickingNewestFirst()
        Dim guidPicking As Guid = Guid.NewGuid
        clsDbItemPickingDetails.Insert(guidPicking, "A", "111", "S1", 1D, m_dtDay.AddHours(1))
        clsDbItemPickingDetails.Insert(guidPicking, "B", "222", "S2", 2D, m_dtDay.AddHours(2))
        ' A line for another picking, which GetItemPickingDetail must leave out.
        clsDbItemPickingDetails.Insert(Guid.NewGuid, "C", "333", "S3", 3D, m_dtDay.AddHours(3))

        Dim dt As DataTable = clsDbItemPickingDetails.GetItemPickingDetail(guidPicking)
        ' Exactly these five columns, in this order, are returned.
        Assert.Equal({"ID", "ItemPickingID", "ItemBarcode", "Qty", "ItemSerialNo"}, dt.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray)
        ' Newest first: 222, created at hour 2, comes before 111, created at hour 1.
        Assert.Equal({"222", "111"}, dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("ItemBarcode"))).ToArray)
    End Sub

    <Fact>
    Public Sub GetItemPickingDetailForExporting_LinesOfTheDayByBranch()
        Dim guidNorth As Guid = clsDbItemPickings.Insert("P1", "North", Nothing, True, m_dtDay.AddHours(8))
        ' Half a second before the next midnight still falls within the day.
        Dim guidSouth As Guid = clsDbItemPickings.Insert("P2", "South", Nothing, True, m_dtDay.AddDays(1).AddMilliseconds(-500))
        ' Exactly the next midnight belongs to the following day, so the day's range includes its
        ' start and excludes its end.
        Dim guidOtherDay As Guid = clsDbItemPickings.Insert("P3", "North", Nothing, True, m_dtDay.AddDays(1))
        clsDbItemPickingDetails.Insert(guidNorth, "A", "111", "S1", 1.5D, m_dtDay.AddHours(9))
        clsDbItemPickingDetails.Insert(guidSouth, "B", "222", "S2", 2D, m_dtDay.AddHours(23).AddMinutes(40))
        clsDbItemPickingDetails.Insert(guidOtherDay, "C", "333", "S3", 3D, m_dtDay.AddDays(1))

        ' A time at noon still selects the whole calendar day that contains it, and "North" keeps
        ' only the line under guidNorth.
        Dim dtNorth As DataTable = clsDbItemPickingDetails.GetItemPickingDetailForExporting("North", m_dtDay.AddHours(12))
        Assert.Equal("Item Picking", dtNorth.TableName)
        ' Export headers differ from the table's column names.
        Assert.Equal({"Branch", "Barcode", "Quantity", "Serial Number"}, dtNorth.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray)
        Assert.Equal(1, dtNorth.Rows.Count)
        Assert.Equal("111", dtNorth.Rows(0)("Barcode"))
        Assert.Equal(1.5D, CDec(dtNorth.Rows(0)("Quantity")))

        ' A blank branch exports every branch of that day, newest line first.
        Dim dtAll As DataTable = clsDbItemPickingDetails.GetItemPickingDetailForExporting(" ", m_dtDay)
        ' Line C, whose picking and line both sit at the next midnight, is left out even with a
        ' blank branch; South's line at 23:40 sorts ahead of North's at 09:00.
        Assert.Equal({"South", "North"}, dtAll.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Branch"))).ToArray)
    End Sub

End Class
