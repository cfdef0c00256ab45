''' <summary>
''' clsDbBranches against the Branches table, in its own-connection, caller-connection and
''' caller-transaction forms.
''' </summary>
<Collection("Stocktake database")>
Public Class BranchesTests

    ''' <summary>
    ''' xUnit builds a new instance of this class for every test, so each test begins with the
    ''' tables cleared by StocktakeDatabase.Clear, which the fixed counts below depend on.
    ''' </summary>
    Public Sub New(db As StocktakeDatabase)
        StocktakeDatabase.Clear()
    End Sub

    <Fact>
    Public Sub OwnConnection_InsertGetUpdateDelete()
        ' The own-connection Insert creates the ID itself and returns it.
        Dim guidID As Guid = clsDbBranches.Insert("North", True)

        Dim dr As clsDbBranches.clsDrBranches = clsDbBranches.GetDataRow(guidID)
        Assert.Equal("North", dr.Name)
        Assert.True(dr.IsActive)

        clsDbBranches.Update(guidID, "Northgate", False)
        ' The partial form writes only the named column.
        clsDbBranches.Update(guidID, New SqlParameter("@Name", "Far North"))
        Dim ds As clsDsBranches = clsDbBranches.GetRecord(guidID)
        Assert.Equal(1, ds.Branches.Count)
        Assert.Equal("Far North", ds.Branches(0).Name)
        ' IsActive is still False from the full Update, because the partial form left that column
        ' alone.
        Assert.False(ds.Branches(0).IsActive)

        clsDbBranches.Delete(guidID)
        Assert.Null(clsDbBranches.GetDataRow(guidID))
    End Sub

    <Fact>
    Public Sub CallerConnection_InsertGetUpdateDelete()
        Using cnn As New SqlConnection(mdlDeclaration.g_strConnectionString)
            cnn.Open()
            Dim guidID As Guid = Guid.NewGuid
            clsDbBranches.Insert(cnn, guidID, "South", True)
            ' Passing Nothing for IsActive stores NULL, which IsIsActiveNull confirms below.
            clsDbBranches.Update(cnn, guidID, "South Yard", Nothing)

            Dim dt As clsDbBranches.clsDtBranches = clsDbBranches.GetDataTable(cnn, guidID)
            Assert.Equal(1, dt.Count)
            Assert.Equal("South Yard", dt(0).Name)
            Assert.True(dt(0).IsIsActiveNull)

            clsDbBranches.Delete(cnn, guidID)
            ' GetDataSet without a filter returns every row, so 0 means the table is empty again.
            Assert.Equal(0, clsDbBranches.GetDataSet(cnn).Branches.Count)
            ' Methods handed a connection leave it open for the caller.
            Assert.Equal(ConnectionState.Open, cnn.State)
        End Using
    End Sub

    <Fact>
    Public Sub Transaction_CommitKeepsAndRollbackLeavesNothing()
        Dim guidKept As Guid
        Dim guidDropped As Guid
        Using cnn As New SqlConnection(mdlDeclaration.g_strConnectionString)
            cnn.Open()
            Using tx As SqlTransaction = cnn.BeginTransaction
                guidKept = clsDbBranches.Insert(cnn, tx, "West", True)
                clsDbBranches.Update(cnn, tx, guidKept, New SqlParameter("@IsActive", False))
                tx.Commit()
            End Using
            Using tx As SqlTransaction = cnn.BeginTransaction
                guidDropped = clsDbBranches.Insert(cnn, tx, "East", True)
                ' The row deleted here was committed by the previous transaction.
                clsDbBranches.Delete(cnn, tx, guidKept)
                ' Inside the transaction the new row is seen and the deleted one is not.
                Assert.NotNull(clsDbBranches.GetDataRow(cnn, tx, guidDropped))
                Assert.Null(clsDbBranches.GetDataRow(cnn, tx, guidKept))
                tx.Rollback()
            End Using
        End Using

        ' After Rollback the East insert is gone and the delete of West is undone; these checks
        ' use the own-connection forms once cnn is disposed.
        Assert.Null(clsDbBranches.GetDataRow(guidDropped))
        Dim dr As clsDbBranches.clsDrBranches = clsDbBranches.GetDataRow(guidKept)
        Assert.Equal("West", dr.Name)
        ' False comes from the committed partial Update, not from the Insert.
        Assert.False(dr.IsActive)
    End Sub

    <Fact>
    Public Sub LikeAndSort_FilterOrderAndRefuseBadOrderBy()
        clsDbBranches.Insert("Northgate", True)
        clsDbBranches.Insert("Far North", False)
        clsDbBranches.Insert("South", True)

        ' "%north%" matches Northgate and Far North but not South, which relies on a
        ' case-insensitive collation; DESC on Name puts Northgate first.
        Dim dt As clsDbBranches.clsDtBranches = clsDbBranches.GetDataTableLikeSort("[Name] DESC", New SqlParameter("@Name", "%north%"))
        Assert.Equal({"Northgate", "Far North"}, dt.Select(Function(r) r.Name).ToArray)

        ' A Boolean value compares with "=", a String with LIKE.
        Dim ds As clsDsBranches = clsDbBranches.GetDataSetLike(New SqlParameter("@Name", "%th%"), New SqlParameter("@IsActive", True))
        ' "%th%" matches all three names and IsActive = True drops Far North; OrderBy is applied
        ' here because this call takes no sort.
        Assert.Equal({"Northgate", "South"}, ds.Branches.Select(Function(r) r.Name).OrderBy(Function(s) s).ToArray)

        Dim ex As ApplicationException = Assert.Throws(Of ApplicationException)(
            Sub() clsDbBranches.GetDataTableSort("[Name]; DELETE FROM [Branches]"))
        Assert.Contains("Invalid ORDER BY clause", ex.Message)
        ' A count of 3 shows the appended DELETE never ran.
        Assert.Equal(3, CInt(StocktakeDatabase.Scalar("SELECT COUNT(*) FROM [Branches]")))
    End Sub

    <Fact>
    Public Sub GetBranches_ActiveOnlySortedByName()
        clsDbBranches.Insert("Wharf", True)
        clsDbBranches.Insert("Abattoir", True)
        clsDbBranches.Insert("Closed", False)
        clsDbBranches.Insert("Unknown", Nothing)

        ' Closed (False) and Unknown (NULL) are both left out, and the remaining rows come back in
        ' ascending Name order with only the ID and Name columns.
        Dim dt As DataTable = clsDbBranches.GetBranches()
        Assert.Equal({"ID", "Name"}, dt.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray)
        Assert.Equal({"Abattoir", "Wharf"}, dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Name"))).ToArray)
    End Sub

End Class
