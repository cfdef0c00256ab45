''' <summary>
''' clsDbItemPickings against the ItemPickings table: the three call forms, the Like/Sort
''' variants and the list queries the picking screens read.
''' </summary>
<Collection("Stocktake database")>
Public Class ItemPickingsTests

    ''' <summary>
    ''' A fixed midnight that the tests offset from, so each row's time is known to be inside or
    ''' outside that day.
    ''' </summary>
    Private Shared ReadOnly m_dtDay As New Date(2026, 3, 14)

    ''' <summary>
    ''' The fixture has set the connection string before this runs, and Clear gives each test empty
    ''' tables.
    ''' </summary>
    Public Sub New(db As StocktakeDatabase)
        StocktakeDatabase.Clear()
    End Sub

    <Fact>
    Public Sub OwnConnection_InsertGetUpdateDelete()
        ' The arguments are Reference, BranchName, Comment, IsActive and DateCreated, and the
        ' generated ID is returned.
        Dim guidID As Guid = clsDbItemPickings.Insert("P-001", "North", "first", True, m_dtDay.AddHours(9))

        Dim dr As clsDbItemPickings.clsDrItemPickings = clsDbItemPickings.GetDataRow(guidID)
        Assert.Equal("P-001", dr.Reference)
        Assert.Equal("North", dr.BranchName)
        ' DateCreated comes back equal to the stored hour.
        Assert.Equal(m_dtDay.AddHours(9), dr.DateCreated)

        clsDbItemPickings.Update(guidID, "P-002", "South", Nothing, False, m_dtDay.AddHours(10))
        ' Only Comment changes here, so the Reference "P-002" and IsActive False written by the
        ' full update survive.
        clsDbItemPickings.Update(guidID, New SqlParameter("@Comment", "checked"))
        Dim ds As clsDsItemPickings = clsDbItemPickings.GetRecord(guidID)
        Assert.Equal(1, ds.ItemPickings.Count)
        Assert.Equal("P-002", ds.ItemPickings(0).Reference)
        Assert.Equal("checked", ds.ItemPickings(0).Comment)
        Assert.False(ds.ItemPickings(0).IsActive)

        clsDbItemPickings.Delete(guidID)
        Assert.Null(clsDbItemPickings.GetDataRow(guidID))
    End Sub

    <Fact>
    Public Sub CallerConnection_InsertGetUpdateDelete()
        Using cnn As New SqlConnection(mdlDeclaration.g_strConnectionString)
            cnn.Open()
            Dim guidID As Guid = clsDbItemPickings.Insert(cnn, "P-010", "Wharf", Nothing, True, m_dtDay)
            clsDbItemPickings.Update(cnn, guidID, "P-011", "Wharf", "recount", True, m_dtDay)

            Dim dt As clsDbItemPickings.clsDtItemPickings = clsDbItemPickings.GetDataTable(cnn, guidID)
            Assert.Equal(1, dt.Rows.Count)
            Assert.Equal("recount", dt(0).Comment)
            ' GetDataSet with an ID returns a data set holding just that row.
            Assert.Equal("P-011", clsDbItemPickings.GetDataSet(cnn, guidID).ItemPickings(0).Reference)

            clsDbItemPickings.Delete(cnn, guidID)
            Assert.Null(clsDbItemPickings.GetDataRow(cnn, guidID))
        End Using
    End Sub

    <Fact>
    Public Sub Transaction_CommitKeepsAndRollbackLeavesNothing()
        Dim guidKept As Guid
        Dim guidDropped As Guid
        Using cnn As New SqlConnection(mdlDeclaration.g_strConnectionString)
            cnn.Open()
            Using tx As SqlTransaction = cnn.BeginTransaction
                ' Committed first, so the later transaction has a real row to change and delete.
                guidKept = clsDbItemPickings.Insert(cnn, tx, "P-020", "North", Nothing, True, m_dtDay)
                tx.Commit()
            End Using
            Using tx As SqlTransaction = cnn.BeginTransaction
                guidDropped = clsDbItemPickings.Insert(cnn, tx, "P-021", "North", Nothing, True, m_dtDay)
                clsDbItemPickings.Update(cnn, tx, guidKept, New SqlParameter("@Reference", "changed"))
                clsDbItemPickings.Delete(cnn, tx, guidKept)
                ' With no ID, GetDataTable returns every row visible in the transaction: guidKept
                ' is deleted and guidDropped inserted, leaving exactly one.
                Assert.Equal(1, clsDbItemPickings.GetDataTable(cnn, tx).Rows.Count)
                tx.Rollback()
            End Using
        End Using

        Assert.Null(clsDbItemPickings.GetDataRow(guidDropped))
        ' The rollback also undid the Reference change, so "P-020" is back.
        Assert.Equal("P-020", clsDbItemPickings.GetDataRow(guidKept).Reference)
    End Sub

    <Fact>
    Public Sub LikeAndSort_FilterAndOrder()
        ' Rows go in out of order, so any order seen below comes from the sort.
        clsDbItemPickings.Insert("B", "Northgate", Nothing, True, m_dtDay)
        clsDbItemPickings.Insert("A", "North", Nothing, True, m_dtDay)
        clsDbItemPickings.Insert("C", "South", Nothing, True, m_dtDay)

        ' "North%" matches North and Northgate but not South, and Reference ascending gives A, B.
        Dim dt As clsDbItemPickings.clsDtItemPickings = clsDbItemPickings.GetDataTableLikeSort("[Reference] ASC", New SqlParameter("@BranchName", "North%"))
        Assert.Equal({"A", "B"}, dt.Select(Function(r) r.Reference).ToArray)

        ' Without Like the String value is compared with "=".
        Dim ds As clsDsItemPickings = clsDbItemPickings.GetDataSetSort("[Reference] DESC", New SqlParameter("@BranchName", "North"))
        ' Only the exact "North" row (A) matches, so Northgate's B is absent whatever the sort.
        Assert.Equal({"A"}, ds.ItemPickings.Select(Function(r) r.Reference).ToArray)
    End Sub

    <Fact>
    Public Sub GetItemPickingList_ActiveNewestFirst_WithAndWithoutDateFilter()
        clsDbItemPickings.Insert("P1", "North", "old", True, m_dtDay.AddDays(-3))
        clsDbItemPickings.Insert("P2", "Northgate", "today", True, m_dtDay.AddHours(8))
        clsDbItemPickings.Insert("P3", "South", "today", True, m_dtDay.AddHours(9))
        ' P4 is inactive and never appears in the list; P1, three days back, appears only when the
        ' date filter is off.
        clsDbItemPickings.Insert("P4", "North", "inactive", False, m_dtDay.AddHours(7))

        ' False switches the date filter off, so the Nothing dates are ignored, and an empty
        ' branch matches every branch; newest first gives P3 (9h), P2 (8h), P1.
        Dim dtAll As DataTable = clsDbItemPickings.GetItemPickingList(False, Nothing, Nothing, "")
        Assert.Equal({"P3", "P2", "P1"}, References(dtAll))
        Assert.Equal({"ID", "BranchName", "Comment", "DateCreated"}, dtAll.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray)

        ' With the day's range and "north", P1 drops out by date, P4 by IsActive and P3 by branch,
        ' leaving Northgate's P2, so the branch text matches regardless of case and as part of the
        ' name.
        Dim dtNorthToday As DataTable = clsDbItemPickings.GetItemPickingList(True, m_dtDay, m_dtDay.AddDays(1), "north")
        Assert.Equal({"today"}, dtNorthToday.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Comment"))).ToArray)
        Assert.Equal("Northgate", dtNorthToday.Rows(0)("BranchName"))
    End Sub

    <Fact>
    Public Sub GetAllBranches_DistinctActiveBranchesOfThatDay()
        clsDbItemPickings.Insert("P1", "South", Nothing, True, m_dtDay.AddDays(1).AddMilliseconds(-500))
        clsDbItemPickings.Insert("P2", "North", Nothing, True, m_dtDay.AddHours(6))
        clsDbItemPickings.Insert("P3", "North", Nothing, True, m_dtDay.AddHours(12))
        clsDbItemPickings.Insert("P4", "East", Nothing, False, m_dtDay.AddHours(12))
        ' P1 at half a second before the next midnight counts for the day, P5 at the next midnight
        ' does not, and inactive P4 is dropped.
        clsDbItemPickings.Insert("P5", "West", Nothing, True, m_dtDay.AddDays(1))

        ' Any time of day selects the whole calendar day it falls in.
        Dim dt As DataTable = clsDbItemPickings.GetAllBranches(m_dtDay.AddHours(15))
        ' North's two pickings collapse into one row, and the names come back alphabetically.
        Assert.Equal({"North", "South"}, dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("BranchName"))).ToArray)
    End Sub

    ''' <summary>
    ''' Maps each listed row back to its Reference by looking up the ID, so the tests can compare
    ''' order by reference.
    ''' </summary>
    Private Shared Function References(dt As DataTable) As String()
        ' GetItemPickingList has no Reference column, so the rows are named by their ID.
        Return dt.Rows.Cast(Of DataRow).Select(Function(r) clsDbItemPickings.GetDataRow(CType(r("ID"), Guid)).Reference).ToArray
    End Function

End Class
