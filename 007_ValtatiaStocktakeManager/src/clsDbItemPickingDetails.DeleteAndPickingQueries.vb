' Reads and deletes rows of the ItemPickingDetails table through ADO.NET, and adds two custom
' queries: one for a single picking's lines and one for a day's export. The generic getters build
' a SELECT over the table's seven columns. Each SqlParameter passed in becomes a WHERE condition
' on the column named by the parameter without its '@', and the conditions are joined with AND.
' The result fills a new clsDsItemPickingDetails under the table name "ItemPickingDetails".
' Getters and two of the Delete overloads run on the caller's connection, and optionally its
' transaction, so the caller must open that connection and keep it alive; the other methods open
' their own connection from g_strConnectionString. Most methods wrap failures in an
' ApplicationException that names the method and keeps the original as the inner exception.
Imports System
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.SqlClient

Partial Friend NotInheritable Class clsDbItemPickingDetails

#Region "Getters"

    ''' <summary>
    ''' Returns a strongly typed DataSet with the contents of the "ItemPickingDetails" table.
    ''' </summary>
    Friend Shared Function GetDataSetSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal ParamArray aspParams() As SqlParameter) As clsDsItemPickingDetails

        ' The filter is driven by parameter names, so each name must be a real column with '@' in
        ' front. For example, New SqlParameter("@ItemCode", "A1") yields WHERE [ItemCode] =
        ' @ItemCode.
        Try

            Dim strSQL As String
            Dim aspParam As SqlParameter

            ' Collects one "[column] = @name" fragment per parameter, in the order the parameters
            ' were passed.
            Dim astrParamEntries As New List(Of String)
            strSQL = "SELECT [ID], [ItemPickingID], [ItemCode], [ItemBarcode], [ItemSerialNo], [Qty], [DateCreated] FROM [ItemPickingDetails]"

            For Each aspParam In aspParams
                ' A name without the '@' prefix is rejected before any SQL runs, because the
                ' fragment would otherwise not refer to a command parameter.
                If Not aspParam.ParameterName.StartsWith("@") Then Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & aspParam.ParameterName)
                ' Trim strips '@' from both ends of the name, so "@Qty" gives the fragment "[Qty]
                ' = @Qty".
                astrParamEntries.Add("[" & aspParam.ParameterName.Trim("@"c) & "] = " & aspParam.ParameterName)
            Next

            ' With no parameters, no WHERE clause is added and every row is returned. With two
            ' parameters the clause reads "WHERE [ItemCode] = @ItemCode AND [Qty] = @Qty".
            If astrParamEntries.Count > 0 Then strSQL &= " WHERE " & Join(astrParamEntries.ToArray, " AND ")

            ' strOrderBy is appended verbatim as SQL, for example "[DateCreated] DESC". An empty
            ' value leaves a bare ORDER BY, and the command then fails and is reported through the
            ' catch below.
            strSQL = strSQL & " ORDER BY " & strOrderBy

            Using cmd As New SqlCommand(strSQL, scConnection, stTransaction)
                ' The same parameter objects are attached to the command, so the names written
                ' into the WHERE text resolve to their values.
                cmd.Parameters.AddRange(aspParams)
                Using sdaDataAdapter As New SqlDataAdapter(cmd)
                    ' A fresh typed DataSet is created for each call. When nothing matches, the
                    ' table is returned empty rather than Nothing.
                    GetDataSetSort = New clsDsItemPickingDetails
                    sdaDataAdapter.Fill(GetDataSetSort, "ItemPickingDetails")
                End Using
            End Using

        Catch ex As System.Threading.ThreadAbortException
            ' A thread abort is rethrown as is, so it is not disguised as a data error.
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped with the table name, and the original exception is kept
            ' as the inner exception.
            Throw New ApplicationException("clsDbItemPickingDetails.GetDataSet: Error retrieving data from table ""ItemPickingDetails"": " & ex.Message, ex)
        End Try

    End Function

    ''' <summary>
    ''' Returns a strongly typed DataSet with the contents of the "ItemPickingDetails" table.
    ''' </summary>
    Friend Shared Function GetDataSetLike(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal ParamArray aspParams() As SqlParameter) As clsDsItemPickingDetails

        ' Works like the equality getters but has no ORDER BY. String values are matched with
        ' LIKE, so the caller supplies any wildcards: a value of "AB%" for @ItemCode matches codes
        ' beginning with AB.
        Try

            Dim strSQL As String
            Dim aspParam As SqlParameter

            Dim astrParamEntries As New List(Of String)
            strSQL = "SELECT [ID], [ItemPickingID], [ItemCode], [ItemBarcode], [ItemSerialNo], [Qty], [DateCreated] FROM [ItemPickingDetails]"

            For Each aspParam In aspParams
                If Not aspParam.ParameterName.StartsWith("@") Then Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & aspParam.ParameterName)
                ' The operator is chosen from the runtime type of Value. Guid, numeric and date
                ' values, and a Value of Nothing, take the '=' branch; only String values use
                ' LIKE.
                If TypeOf aspParam.Value Is String Then
                    astrParamEntries.Add("[" & aspParam.ParameterName.Trim("@"c) & "] LIKE " & aspParam.ParameterName)
                Else
                    astrParamEntries.Add("[" & aspParam.ParameterName.Trim("@"c) & "] = " & aspParam.ParameterName)
                End If
            Next

            ' Conditions are ANDed, so every string pattern and every exact value must match for a
            ' row to be returned.
            If astrParamEntries.Count > 0 Then strSQL &= " WHERE " & Join(astrParamEntries.ToArray, " AND ")

            Using cmd As New SqlCommand(strSQL, scConnection, stTransaction)
                cmd.Parameters.AddRange(aspParams)
                Using sdaDataAdapter As New SqlDataAdapter(cmd)
                    GetDataSetLike = New clsDsItemPickingDetails
                    sdaDataAdapter.Fill(GetDataSetLike, "ItemPickingDetails")
                End Using
            End Using

        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDbItemPickingDetails.GetDataSet: Error retrieving data from table ""ItemPickingDetails"": " & ex.Message, ex)
        End Try

    End Function

    ''' <summary>
    ''' Returns a strongly typed DataSet with the contents of the "ItemPickingDetails" table.
    ''' </summary>
    Friend Shared Function GetDataSetLikeSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal ParamArray aspParams() As SqlParameter) As clsDsItemPickingDetails

        ' Combines the LIKE matching of GetDataSetLike with the caller-supplied ordering of
        ' GetDataSetSort.
        Try

            Dim strSQL As String
            Dim aspParam As SqlParameter

            Dim astrParamEntries As New List(Of String)
            strSQL = "SELECT [ID], [ItemPickingID], [ItemCode], [ItemBarcode], [ItemSerialNo], [Qty], [DateCreated] FROM [ItemPickingDetails]"

            For Each aspParam In aspParams
                If Not aspParam.ParameterName.StartsWith("@") Then Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & aspParam.ParameterName)
                If TypeOf aspParam.Value Is String Then
                    astrParamEntries.Add("[" & aspParam.ParameterName.Trim("@"c) & "] LIKE " & aspParam.ParameterName)
                Else
                    astrParamEntries.Add("[" & aspParam.ParameterName.Trim("@"c) & "] = " & aspParam.ParameterName)
                End If
            Next

            If astrParamEntries.Count > 0 Then strSQL &= " WHERE " & Join(astrParamEntries.ToArray, " AND ")

            ' ORDER BY is appended after the WHERE clause, because SQL requires that order.
            ' strOrderBy is inserted unchanged.
            strSQL = strSQL & " ORDER BY " & strOrderBy

            Using cmd As New SqlCommand(strSQL, scConnection, stTransaction)
                cmd.Parameters.AddRange(aspParams)
                Using sdaDataAdapter As New SqlDataAdapter(cmd)
                    GetDataSetLikeSort = New clsDsItemPickingDetails
                    sdaDataAdapter.Fill(GetDataSetLikeSort, "ItemPickingDetails")
                End Using
            End Using

        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDbItemPickingDetails.GetDataSet: Error retrieving data from table ""ItemPickingDetails"": " & ex.Message, ex)
        End Try

    End Function

    ''' <summary>
    ''' Returns a strongly typed DataSet with the contents of the "ItemPickingDetails" table.
    ''' </summary>
    Friend Shared Function GetDataSet(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal guidID As Guid) As clsDsItemPickingDetails

        ' Filters on [ID]. When no row has that ID, the returned table is empty.
        Try

            Dim strSQL As String

            strSQL = "SELECT [ID], [ItemPickingID], [ItemCode], [ItemBarcode], [ItemSerialNo], [Qty], [DateCreated] FROM [ItemPickingDetails] WHERE [ID] = @ID"

            Using cmd As New SqlCommand(strSQL, scConnection, stTransaction)
                ' AddWithValue infers the SQL type from the Guid value, so the comparison runs
                ' against a uniqueidentifier.
                cmd.Parameters.AddWithValue("@ID", guidID)
                Using sdaDataAdapter As New SqlDataAdapter(cmd)
                    GetDataSet = New clsDsItemPickingDetails
                    sdaDataAdapter.Fill(GetDataSet, "ItemPickingDetails")
                End Using
            End Using
        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDbItemPickingDetails.GetDataSet: Error retrieving data from table ""ItemPickingDetails"": " & ex.Message, ex)
        End Try

    End Function

    ''' <summary>
    ''' Returns a strongly typed DataSet with the contents of the "ItemPickingDetails" table.
    ''' </summary>
    Friend Shared Function GetRecord(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal guidID As Guid) As clsDsItemPickingDetails

        ' Runs the same ID query as GetDataSet; only the method name in the error message differs.
        Try

            Dim strSQL As String

            strSQL = "SELECT [ID], [ItemPickingID], [ItemCode], [ItemBarcode], [ItemSerialNo], [Qty], [DateCreated] FROM [ItemPickingDetails] WHERE [ID] = @ID"

            Using cmd As New SqlCommand(strSQL, scConnection, stTransaction)
                cmd.Parameters.AddWithValue("@ID", guidID)
                Using sdaDataAdapter As New SqlDataAdapter(cmd)
                    GetRecord = New clsDsItemPickingDetails
                    sdaDataAdapter.Fill(GetRecord, "ItemPickingDetails")
                End Using
            End Using
        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDbItemPickingDetails.GetRecord: Error retrieving data from table ""ItemPickingDetails"": " & ex.Message, ex)
        End Try

    End Function

    ''' <summary>
    ''' Returns a strongly typed DataSet with the contents of the "ItemPickingDetails" table.
    ''' </summary>
    Friend Shared Function GetRecord(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal ParamArray aspParams() As SqlParameter) As clsDsItemPickingDetails

        ' Equality-only filtering as in GetDataSetSort, but without ORDER BY, so the row order is
        ' whatever the server returns.
        Try
            Dim strSQL As String
            Dim aspParam As SqlParameter

            Dim astrParamEntries As New List(Of String)
            strSQL = "SELECT [ID], [ItemPickingID], [ItemCode], [ItemBarcode], [ItemSerialNo], [Qty], [DateCreated] FROM [ItemPickingDetails]"

            For Each aspParam In aspParams
                If Not aspParam.ParameterName.StartsWith("@") Then Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & aspParam.ParameterName)
                astrParamEntries.Add("[" & aspParam.ParameterName.Trim("@"c) & "] = " & aspParam.ParameterName)
            Next

            ' With no parameters, the whole table is returned.
            If astrParamEntries.Count > 0 Then strSQL &= " WHERE " & Join(astrParamEntries.ToArray, " AND ")

            Using cmd As New SqlCommand(strSQL, scConnection, stTransaction)
                cmd.Parameters.AddRange(aspParams)
                Using sdaDataAdapter As New SqlDataAdapter(cmd)
                    GetRecord = New clsDsItemPickingDetails
                    sdaDataAdapter.Fill(GetRecord, "ItemPickingDetails")
                End Using
            End Using

        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDbItemPickingDetails.GetRecord: Error retrieving data from table ""ItemPickingDetails"": " & ex.Message, ex)
        End Try

    End Function

    ''' <summary>
    ''' Returns a strongly typed DataSet with the contents of the "ItemPickingDetails" table.
    ''' </summary>
    Friend Shared Function GetRecordLike(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal ParamArray aspParams() As SqlParameter) As clsDsItemPickingDetails

        ' The same LIKE/equality filtering as GetDataSetLike; only the method name in the error
        ' message differs.
        Try

            Dim strSQL As String
            Dim aspParam As SqlParameter

            Dim astrParamEntries As New List(Of String)
            strSQL = "SELECT [ID], [ItemPickingID], [ItemCode], [ItemBarcode], [ItemSerialNo], [Qty], [DateCreated] FROM [ItemPickingDetails]"

            For Each aspParam In aspParams
                If Not aspParam.ParameterName.StartsWith("@") Then Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & aspParam.ParameterName)
                If TypeOf aspParam.Value Is String Then
                    astrParamEntries.Add("[" & aspParam.ParameterName.Trim("@"c) & "] LIKE " & aspParam.ParameterName)
                Else
                    astrParamEntries.Add("[" & aspParam.ParameterName.Trim("@"c) & "] = " & aspParam.ParameterName)
                End If
            Next

            If astrParamEntries.Count > 0 Then strSQL &= " WHERE " & Join(astrParamEntries.ToArray, " AND ")

            Using cmd As New SqlCommand(strSQL, scConnection, stTransaction)
                cmd.Parameters.AddRange(aspParams)
                Using sdaDataAdapter As New SqlDataAdapter(cmd)
                    GetRecordLike = New clsDsItemPickingDetails
                    sdaDataAdapter.Fill(GetRecordLike, "ItemPickingDetails")
                End Using
            End Using

        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDbItemPickingDetails.GetRecord: Error retrieving data from table ""ItemPickingDetails"": " & ex.Message, ex)
        End Try

    End Function

#End Region

#Region "Delete"

    ''' <summary>
    ''' Opens its own connection, so the delete is not part of any caller transaction and takes
    ''' effect on its own. An ID that matches no row deletes nothing and raises no error, because
    ''' the affected-row count from ExecuteNonQuery is ignored.
    ''' </summary>
    Friend Shared Sub Delete(ByVal guidID As Guid)
        Try

            Dim strSQL As String

            strSQL = "DELETE FROM [ItemPickingDetails] WHERE [ID] = @ID"

            Using cn As New SqlConnection(g_strConnectionString)
                cn.Open()
                Using cmd As New SqlCommand(strSQL, cn)
                    cmd.Parameters.AddWithValue("@ID", guidID)
                    cmd.ExecuteNonQuery()
                End Using
                ' The Using block would also close the connection on dispose; this call closes it
                ' explicitly on the success path.
                cn.Close()
            End Using

        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDbItemPickingDetails.Delete: Error deleting data from table ""ItemPickingDetails"": " & ex.Message, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Uses the caller's connection, which must already be open. No transaction is attached, so if
    ''' that connection has a pending local transaction, ADO.NET refuses to execute the command.
    ''' </summary>
    Friend Shared Sub Delete(ByVal scConnection As SqlConnection, ByVal guidID As Guid)
        Try

            Dim strSQL As String

            strSQL = "DELETE FROM [ItemPickingDetails] WHERE [ID] = @ID"

            Using cmd As New SqlCommand(strSQL, scConnection)
                cmd.Parameters.AddWithValue("@ID", guidID)
                cmd.ExecuteNonQuery()
            End Using

        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDbItemPickingDetails.Delete: Error deleting data from table ""ItemPickingDetails"": " & ex.Message, ex)
        End Try

    End Sub

    ''' <summary>
    ''' The delete joins the caller's transaction, so it becomes permanent only when the caller
    ''' commits and is undone on rollback.
    ''' </summary>
    Friend Shared Sub Delete(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal guidID As Guid)
        Try

            Dim strSQL As String

            strSQL = "DELETE FROM [ItemPickingDetails] WHERE [ID] = @ID"

            ' The command is bound to both the connection and the transaction; the transaction
            ' must belong to that same connection.
            Using cmd As New SqlCommand(strSQL, scConnection, stTransaction)
                cmd.Parameters.AddWithValue("@ID", guidID)
                cmd.ExecuteNonQuery()
            End Using


        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDbItemPickingDetails.Delete: Error deleting data from table ""ItemPickingDetails"": " & ex.Message, ex)
        End Try

    End Sub

#End Region

#Region "CustomDataRetrieval"
    ''' <summary>
    ''' Returns the lines of one picking as a plain DataTable, newest first. It selects only the
    ''' barcode, quantity and serial number beside the two IDs, not ItemCode or DateCreated.
    ''' </summary>
    Friend Shared Function GetItemPickingDetail(ByVal guidItemPickingID As Guid) As DataTable
        Try
            Dim strSQL As String
            strSQL = "SELECT [ID], [ItemPickingID], [ItemBarcode], [Qty], [ItemSerialNo]"
            strSQL &= " FROM [ItemPickingDetails]"
            strSQL &= " WHERE [ItemPickingID]=@ItemPickingID"
            ' Rows are sorted by DateCreated even though that column is not in the result.
            strSQL &= " ORDER BY [DateCreated] DESC"

            Using cn As New SqlConnection(g_strConnectionString)
                cn.Open()
                Using cmd As New SqlCommand(strSQL, cn)
                    ' The picking ID is passed as a Guid parameter and matched against
                    ' [ItemPickingID], so every detail line of that picking is returned.
                    cmd.Parameters.Add(New SqlParameter("@ItemPickingID", guidItemPickingID))
                    Using sda As New SqlDataAdapter(cmd)
                        GetItemPickingDetail = New DataTable("ItemPickingDetails")
                        sda.Fill(GetItemPickingDetail)
                    End Using
                End Using
                cn.Close()
            End Using
        Catch ex As Exception
            Throw New ApplicationException("clsDbItemPickingDetails.GetItemPickingDetail: Error retrieving data from table ""ItemPickingDetails"": " & ex.Message, ex)

        End Try
    End Function
    ''' <summary>
    ''' Returns the lines whose picking header was created on the calendar date of dtDateTime, from
    ''' 00:00:00 up to, but not including, the next midnight; the time of day in dtDateTime is
    ''' ignored. The column aliases become the exported column names.
    ''' </summary>
    Friend Shared Function GetItemPickingDetailForExporting(ByVal strBranch As String, ByVal dtDateTime As DateTime) As DataTable
        Dim strSQL As String
        ' This DataTable is filled and returned directly, and its name travels with it to the
        ' caller.
        Dim dtItemPickingDetail As New DataTable("Item Picking")


        ' Joins each line to its picking header so the branch name can be shown beside the line
        ' data.
        strSQL = "SELECT ip.[BranchName] AS [Branch], ipd.[ItemBarcode] as [Barcode], ipd.[Qty] AS [Quantity], ipd.[ItemSerialNo] as [Serial Number]"
        strSQL += " FROM ItemPickingDetails AS ipd"
        ' An inner join drops any detail line whose ItemPickingID has no matching header row.
        strSQL += " INNER JOIN ItemPickings AS ip  ON ipd.[ItemPickingID] = ip.[ID]"
        ' Both bounds are built from the date part only. A value at any time on day D gives the
        ' range D 00:00:00 inclusive to D+1 00:00:00 exclusive, so a header stamped exactly at the
        ' next midnight belongs to the following day. AddDays handles month and year rollover.
        strSQL += " WHERE (ip.[DateCreated] >= CONVERT(DATETIME, '" & Format(dtDateTime, "yyyy-MM-dd") & " 00:00:00', 102) AND ip.[DateCreated] < CONVERT(DATETIME, '" & Format(dtDateTime.AddDays(1), "yyyy-MM-dd") & " 00:00:00', 102))"
        ' A blank or whitespace-only branch adds no branch filter, so all branches are exported.
        ' strBranch must not be Nothing, because Trim is called on it.
        If strBranch.Trim <> "" Then
            strSQL += " AND ip.[BranchName] = @BranchName"
        End If
        strSQL += " ORDER BY ipd.[DateCreated] DESC"

        Using cn As New SqlConnection(g_strConnectionString)
            Using cmd As New SqlCommand(strSQL, cn)
                cn.Open()
                With cmd
                    ' The parameter is added under the same test that added "@BranchName" to the
                    ' SQL text, which keeps the text and the parameter list consistent.
                    If strBranch.Trim <> "" Then
                        .Parameters.AddWithValue("@BranchName", strBranch)
                    End If

                End With
                Dim sda As New SqlDataAdapter(cmd)
                ' This method has no Try block, so connection and SQL errors reach the caller as
                ' the original exceptions, unwrapped.
                sda.Fill(dtItemPickingDetail)
                cn.Close()
            End Using
        End Using
        ' When nothing matched, the returned table is empty but still has the four aliased
        ' columns.
        Return dtItemPickingDetail
    End Function
#End Region

End Class
