Imports System.Data.SqlClient

''' <summary>
''' Database IPs_Test on the SQL Server stand-in (VALTATIA_SQL_SERVER, SQL login sa), created from
''' the schema script that ships with the program.
''' </summary>
Public Class SqlFixture

    ''' <summary>
    ''' The server comes from VALTATIA_SQL_SERVER, with a local fallback. It uses SQL login and a
    ''' 30-second timeout.
    ''' </summary>
    Public ReadOnly ConnectionString As String = clsMethods.BuildConnectionString(False, If(Environment.GetEnvironmentVariable("VALTATIA_SQL_SERVER"), "127.0.0.1,14330"), "IPs_Test", "30", "sa", "Valtatia1")

    Public Sub New()
        ' The program's schema script is read from the Database folder beside the test binaries.
        Dim strScript As String = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Database", "ValtatiaIPsInterface.sql"))
        ' Lines whose first non-blank characters are "--" are dropped before splitting. A
        ' semicolon in such a comment then cannot cut a statement.
        Dim strBody As String = String.Join(vbLf, strScript.Split(ControlChars.Lf).Where(Function(s) Not s.TrimStart().StartsWith("--")))
        Using cnSql As New SqlConnection(ConnectionString)
            cnSql.Open()
            ' Each semicolon ends a statement. Blank pieces, such as the one after the final
            ' semicolon, are skipped.
            For Each strStatement As String In strBody.Split(";"c)
                If strStatement.Trim().Length = 0 Then Continue For
                Using cmdSql As New SqlCommand(strStatement, cnSql)
                    cmdSql.ExecuteNonQuery()
                End Using
            Next
        End Using
    End Sub

    ''' <summary>Adds one WOServices row (the table has no data class in the program).</summary>
    Public Function AddService(ByVal guidWorkOrderID As Guid, ByVal strServiceCode As String) As Guid
        ' The ID is made here so the caller gets it back without reading the row.
        Dim guidID As Guid = Guid.NewGuid()
        Using cnSql As New SqlConnection(ConnectionString)
            cnSql.Open()
            Using cmdSql As New SqlCommand("INSERT INTO [WOServices] ([ID], [WorkOrderID], [ServiceCode]) VALUES (@ID, @WorkOrderID, @ServiceCode)", cnSql)
                cmdSql.Parameters.AddWithValue("@ID", guidID)
                cmdSql.Parameters.AddWithValue("@WorkOrderID", guidWorkOrderID)
                cmdSql.Parameters.AddWithValue("@ServiceCode", strServiceCode)
                cmdSql.ExecuteNonQuery()
            End Using
        End Using
        Return guidID
    End Function

    ''' <summary>An invoiced, active work order with one service of the given detail lines.</summary>
    Public Function AddInvoicedWorkOrder(ByVal lngAutoID As Long, ByVal strWorkOrderNo As String, ByVal blnIsPartsRequest As Boolean, ParamArray astrItemNumbers() As String) As Guid
        ' The auto ID drives the PO-, ASSET- and later ACC- values that ServiceTests checks. The
        ' account number and parts-request flag are set by the following Update.
        Dim guidID As Guid = clsDbWorkOrders.Insert(lngAutoID, "PO-" & lngAutoID, strWorkOrderNo, "ASSET-" & lngAutoID, "RPH", "Bay 1", False, False, True, New Date(2026, 3, 1, 10, 0, 0), Date.Now, Nothing, Nothing)
        clsDbWorkOrders.Update(guidID, New SqlParameter("@AccountNumber", "ACC-" & lngAutoID), New SqlParameter("@IsPartsRequest", blnIsPartsRequest))
        Dim guidServiceID As Guid = AddService(guidID, "SVC-" & lngAutoID)
        For Each strItemNumber As String In astrItemNumbers
            ' Each item number becomes one detail line of quantity 2 under the single service.
            clsDbWOServiceDetails.Insert(guidServiceID, Nothing, strItemNumber, "Item " & strItemNumber, 2D, Date.Now)
        Next
        Return guidID
    End Function

End Class

''' <summary>
''' Both fixtures are attached, so every test class in the "Sql" collection can take both in its
''' constructor.
''' </summary>
<CollectionDefinition("Sql")>
Public Class SqlCollection
    Implements ICollectionFixture(Of SqlFixture), ICollectionFixture(Of MoProFixture)
End Class
