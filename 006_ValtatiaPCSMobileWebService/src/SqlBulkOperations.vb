' Pushes a DataTable into SQL Server through a session temporary table, then runs one set-based
' INSERT or UPDATE from it into a destination table. Each bulk method first builds the temporary
' table from the source columns with CreateTable, fills it with BulkCopy, runs SQL from a Generate
' helper and finally drops it with DropTable. All of these calls share the one caller-supplied
' connection, which must already be open. GetDataTableFromRequest and DataTableToResult convert
' between a DataTable and a names/types/rows form.
Imports System.Data.SqlClient

Public MustInherit Class SqlBulkOperations

    ''' <summary>
    ''' The private constructor together with MustInherit blocks instantiation, so the class is used
    ''' only through its shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Function BulkInsertTableWithReturn(ByVal scConnection As SqlConnection, ByVal dtSource As DataTable, ByVal strDestTable As String, ByVal astrReturnFields As String()) As DataTable
        Dim dtTable As New DataTable()
        Dim lstFields = New List(Of String)()
        ' Escaped once here so that the same names serve both the INSERT column list and its
        ' SELECT list.
        For Each dcColumn As DataColumn In dtSource.Columns
            lstFields.Add(EscapeName(dcColumn.ColumnName))
        Next

        ' The temporary table lives only as long as this session, so the connection must
        ' stay open from creation through the insert. A second call on the same connection
        ' before this one drops it would collide on the name. A failed create leaves nothing
        ' to drop, so it stands before the Try.
        Dim strSourceTable = "[#Source]"
        CreateTable(scConnection, strSourceTable, dtSource)
        Try
            BulkCopy(scConnection, strSourceTable, dtSource)
            Using scCommand As SqlCommand = New SqlCommand(GenerateBulkInsertSql(strSourceTable, String.Format("[{0}]", EscapeName(strDestTable)), lstFields.ToArray(), astrReturnFields), scConnection)
                Using sdaAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                    ' Fill collects one row per inserted row from the OUTPUT clause; with no
                    ' return fields the statement yields no result set and the table comes back
                    ' empty.
                    sdaAdapter.Fill(dtTable)
                End Using
            End Using
        Finally
            ' Running in Finally removes the temporary table even when the copy or the insert
            ' throws, so the connection can be reused for another call.
            DropTable(scConnection, "[#Source]")
        End Try

        Return dtTable
    End Function
    Public Shared Function BulkUpdateWithAffected(ByVal scConnection As SqlConnection, ByVal dtSource As DataTable, ByVal strDestTable As String, ByVal astrJoinFields As String()) As Integer
        Dim dtTable As New DataTable()
        Dim lstFields = New List(Of String)()
        Dim intRecords As Integer
        For Each dcColumn As DataColumn In dtSource.Columns
            lstFields.Add(EscapeName(dcColumn.ColumnName))
        Next

        Dim strSourceTable = "[#Source]"
        CreateTable(scConnection, strSourceTable, dtSource)
        Try
            BulkCopy(scConnection, strSourceTable, dtSource)
            Using scCommand As SqlCommand = New SqlCommand(GenerateBulkUpdateSql(strSourceTable, String.Format("[{0}]", EscapeName(strDestTable)), lstFields.ToArray(), astrJoinFields), scConnection)
                ' The count returned is the number of destination rows that the UPDATE touched.
                intRecords = scCommand.ExecuteNonQuery()
            End Using
        Finally
            DropTable(scConnection, "[#Source]")
        End Try

        Return intRecords
    End Function
    Public Shared Function GetDataTableFromRequest(ByVal astrColumnNames As String(), ByVal astrColumnTypes As String(), ByVal lstRows As List(Of Object())) As DataTable
        Dim dtTable As New DataTable()

        For intIndex As Integer = 0 To astrColumnNames.Length - 1
            ' Column i takes its type from astrColumnTypes(i), so the types array must be at least
            ' as long as the names array.
            dtTable.Columns.Add(astrColumnNames(intIndex), DataConverter.GetDataType(astrColumnTypes(intIndex)))
        Next

        For Each irwRow In lstRows
            ' Values are placed by position in column order; a row with more values than there are
            ' columns raises an exception.
            dtTable.Rows.Add(irwRow)
        Next

        Return dtTable
    End Function
    Public Shared Function DataTableToResult(ByVal dtSource As DataTable) As DataTableInfo
        Dim lstNames As New List(Of String)()
        Dim lstTypes As New List(Of String)()
        Dim lstRows As New List(Of Object())()

        For Each dcColumn As DataColumn In dtSource.Columns
            lstNames.Add(dcColumn.ColumnName)
            lstTypes.Add(DataConverter.GetDataTypeName(dcColumn.DataType))
        Next
        For Each drwRow As DataRow In dtSource.Rows
            ' Column names, type names and rows come out in the order that GetDataTableFromRequest
            ' expects to read them.
            lstRows.Add(drwRow.ItemArray)
        Next

        Return New DataTableInfo(lstNames.ToArray(), lstTypes.ToArray(), lstRows)
    End Function
    Public Shared Sub CreateTable(ByVal scConnection As SqlConnection, ByVal strTableName As String, ByVal dtTable As DataTable)
        Dim lstFields As New List(Of String)()
        For Each dcColumn As DataColumn In dtTable.Columns
            ' For a column named "Qty", this gives "[Qty]" followed by the SQL type that
            ' DataConverter reports for its .NET type.
            lstFields.Add(String.Format("[{0}] {1}", EscapeName(dcColumn.ColumnName), DataConverter.GetSqlFieldCreateString(dcColumn.DataType)))
        Next
        Dim strQuery = String.Format("CREATE TABLE {0} (", strTableName) + String.Join(", ", lstFields) + ")"

        Using scCommand As SqlCommand = New SqlCommand(strQuery, scConnection)
            scCommand.ExecuteNonQuery()
        End Using
    End Sub
    Public Shared Sub BulkCopy(ByVal scConnection As SqlConnection, ByVal strDestTable As String, ByVal dtInsert As DataTable)
        Using sbcCopy As SqlBulkCopy = New SqlBulkCopy(scConnection)
            ' Rows go to the server in batches of 1000, so 2500 rows are sent as three batches.
            sbcCopy.BatchSize = 1000
            sbcCopy.DestinationTableName = strDestTable
            For Each dtcColumn As DataColumn In dtInsert.Columns
                ' Source columns are mapped to destination columns by name, so they must match the
                ' columns made by CreateTable.
                sbcCopy.ColumnMappings().Add(dtcColumn.ColumnName, dtcColumn.ColumnName)
            Next
            sbcCopy.WriteToServer(dtInsert)
        End Using
    End Sub
    Public Shared Sub DropTable(ByVal scConnection As SqlConnection, ByVal strTableName As String)
        Dim strQuery = String.Format("DROP TABLE {0}", strTableName)

        Using scCommand As SqlCommand = New SqlCommand(strQuery, scConnection)
            scCommand.ExecuteNonQuery()
        End Using
    End Sub

    Private Shared Function EscapeName(ByVal strName As String) As String
        ' A null name becomes empty, and each "]" is doubled so the name can sit safely inside [ ]
        ' brackets.
        Return If(strName, String.Empty).Replace("]", "]]")
    End Function

    Private Shared Function GenerateBulkInsertSql(ByVal strSourceTable As String, ByVal strDestTable As String, ByVal astrFields As String(), ByVal astrReturnFields As String()) As String
        ' With fields A and B, return field Id and destination T, the result is "INSERT INTO [T]
        ' ([A],[B])", then "OUTPUT [INSERTED].[Id]", then "SELECT [A],[B]", then "FROM [#Source]".
        Dim strSql As String = String.Format("INSERT INTO {0} ([{1}])", strDestTable, String.Join("],[", astrFields)) & vbNewLine
        If astrReturnFields IsNot Nothing AndAlso astrReturnFields.Length > 0 Then
            strSql &= String.Format("OUTPUT [INSERTED].[{0}]", String.Join("],[INSERTED].[", astrReturnFields.Select(Function(f) EscapeName(f)))) & vbNewLine
        End If
        strSql &= String.Format("SELECT [{0}]", String.Join("],[", astrFields)) & vbNewLine
        strSql &= String.Format("FROM {0}", strSourceTable)

        Return strSql
    End Function
    Private Shared Function GenerateBulkUpdateSql(ByVal strSourceTable As String, ByVal strDestTable As String, ByVal astrFields As String(), ByVal astrJoinFields As String()) As String
        ' Every source column except the join columns is assigned, as the app's direct mode does
        ' (a join column may be an identity key, which SQL Server refuses to update).
        ' astrJoinFields must be non-empty, otherwise the ON clause is left blank and the
        ' statement fails.
        Return "UPDATE d" & vbNewLine & String.Format("SET {0}", String.Join("," & vbNewLine, astrFields.Where(Function(f) Not astrJoinFields.Select(Function(j) EscapeName(j)).Contains(f)).Select(Function(f) String.Format("d.[{0}] = s.[{0}]", f)))) & vbNewLine & String.Format("FROM {0} d", strDestTable) & vbNewLine & String.Format("INNER JOIN {0} s ON {1}", strSourceTable, String.Join(" AND ", astrJoinFields.Select(Function(f) String.Format("d.[{0}] = s.[{0}]", EscapeName(f)))))
    End Function

    ''' <summary>
    ''' Carries a table in plain arrays and lists, and its three members match the three arguments
    ''' of GetDataTableFromRequest.
    ''' </summary>
    Public Structure DataTableInfo
        Public ReadOnly Names As String()
        Public ReadOnly Types As String()
        Public ReadOnly Rows As List(Of Object())

        Public Sub New(ByVal astrNames As String(), ByVal astrTypes As String(), ByVal lstRows As List(Of Object()))
            Names = astrNames
            Types = astrTypes
            Rows = lstRows
        End Sub
    End Structure
End Class
