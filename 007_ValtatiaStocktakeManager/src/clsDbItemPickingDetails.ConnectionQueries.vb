Imports System.Data.SqlClient

Partial Friend NotInheritable Class clsDbItemPickingDetails

#Region "SELECT Command Functions"

#Region "GetDataTable"
    ''' <summary>
    ''' <para>Selects all records from the table ItemPickingDetails and returns the resultset in a new ItemPickingDetails 
    ''' DataTable.</para>
    ''' </summary>
    ''' <param name="scConnection">an open SqlConnection</param>
    ''' <returns>a DataTable containing the resultset</returns>
    ''' <remarks>The caller is responsible for opening and closing the SqlConnection</remarks>
    Friend Shared Function GetDataTable(ByVal scConnection As SqlConnection,
                                        ByVal ParamArray aspParams() As SqlParameter) _
                                       As clsDtItemPickingDetails
        ' This is an equality filter: each parameter becomes one "[Column] = @Column" clause.
        ' GetDataTable has no separate no-argument overload, so calling it with only the
        ' connection returns every row.
        Try
            Dim strSELECT As String
            Dim aspParam As SqlParameter
            Dim alstrWhere As New Generic.List(Of String)
            strSELECT = "SELECT [ID], [ItemPickingID], [ItemCode], [ItemBarcode], [ItemSerialNo], [Qty], [DateCreated] FROM [ItemPickingDetails]"
            For Each aspParam In aspParams
                ' This check runs inside the Try, so the exception thrown here is caught below and
                ' wrapped again. Its message appears after the method prefix, with the original as
                ' InnerException.
                If Not aspParam.ParameterName.StartsWith("@") Then Throw New ApplicationException( _
                    "Parameter name missing leading '@'. Parameter: " & aspParam.ParameterName)
                ' The parameter name does double duty. With the '@' trimmed it names the column,
                ' and as it stands it is the placeholder, so "@ItemCode" yields "[ItemCode] =
                ' @ItemCode". A parameter can therefore only filter a column whose name matches
                ' its own.
                alstrWhere.Add("[" & aspParam.ParameterName.Trim("@"c) & "] = " & aspParam.ParameterName)
            Next aspParam
            If alstrWhere.Count > 0 Then
                ' Clauses are combined with AND only, so a row must match every parameter. With no
                ' parameters nothing is added and the whole table is returned.
                strSELECT &= " WHERE " & Join(alstrWhere.ToArray, " AND ")
            End If
            Using scmdSelect As New SqlCommand(strSELECT, scConnection)
                ' The WHERE text and this collection are built from the same parameter objects, so
                ' their names always agree. A SqlParameter can belong to only one
                ' SqlParameterCollection, and these stay attached after the command is disposed,
                ' so pass new instances on every call.
                scmdSelect.Parameters.AddRange(aspParams)
                Using sdaSelect As New SqlDataAdapter(scmdSelect)
                    ' The function name holds the result. If Fill throws, the Catch rethrows, so a
                    ' partly filled table is never returned.
                    GetDataTable = New clsDtItemPickingDetails
                    ' Fill matches result columns to the typed table by name, so the SELECT list
                    ' and clsDtItemPickingDetails must change together. A result column the table
                    ' lacks is added to it by the adapter's default schema handling. If the
                    ' connection is closed, Fill opens it and closes it again afterwards.
                    sdaSelect.Fill(GetDataTable)
                End Using
            End Using
        Catch ex As Threading.ThreadAbortException
            ' This handler must stay ahead of the general one, so that a thread abort propagates
            ' as itself instead of being wrapped in an ApplicationException.
            Throw
        Catch ex As Exception
            ' Every other failure, including SqlException and the '@' check above, is rethrown as
            ' an ApplicationException carrying the original as InnerException.
            Throw New ApplicationException("clsDbItemPickingDetails.GetDataTable: " & _
                "Error retrieving data from table ""ItemPickingDetails"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' <para>Selects all records from the table ItemPickingDetails and returns the resultset in a new ItemPickingDetails 
    ''' DataTable.</para>
    ''' </summary>
    ''' <param name="scConnection">an open SqlConnection</param>
    ''' <returns>a DataTable containing the resultset</returns>
    ''' <remarks>The caller is responsible for opening and closing the SqlConnection</remarks>
    Friend Shared Function GetDataTableSort(ByVal strOrderBy As String,
                                            ByVal scConnection As SqlConnection,
                                            ByVal ParamArray aspParams() As SqlParameter) _
                                           As clsDtItemPickingDetails
        ' Same filter as GetDataTable, followed by ORDER BY strOrderBy.
        Try
            Dim strSELECT As String
            Dim aspParam As SqlParameter
            Dim alstrWhere As New Generic.List(Of String)
            strSELECT = "SELECT [ID], [ItemPickingID], [ItemCode], [ItemBarcode], [ItemSerialNo], [Qty], [DateCreated] FROM [ItemPickingDetails]"
            For Each aspParam In aspParams
                If Not aspParam.ParameterName.StartsWith("@") Then Throw New ApplicationException( _
                    "Parameter name missing leading '@'. Parameter: " & aspParam.ParameterName)
                alstrWhere.Add("[" & aspParam.ParameterName.Trim("@"c) & "] = " & aspParam.ParameterName)
            Next aspParam
            If alstrWhere.Count > 0 Then
                strSELECT &= " WHERE " & Join(alstrWhere.ToArray, " AND ")
            End If
            ' strOrderBy is appended as it stands and becomes part of the statement text, so it
            ' must be a valid T-SQL ORDER BY list such as "[DateCreated] DESC, [ItemCode]". An
            ' empty string leaves a bare ORDER BY, which fails on the server and comes back as the
            ' wrapped ApplicationException below.
            strSELECT &= " ORDER BY " & strOrderBy
            Using scmdSelect As New SqlCommand(strSELECT, scConnection)
                scmdSelect.Parameters.AddRange(aspParams)
                Using sdaSelect As New SqlDataAdapter(scmdSelect)
                    GetDataTableSort = New clsDtItemPickingDetails
                    sdaSelect.Fill(GetDataTableSort)
                End Using
            End Using
        Catch ex As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDbItemPickingDetails.GetDataTable: " & _
                "Error retrieving data from table ""ItemPickingDetails"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' <para>Selects all records from the table ItemPickingDetails and returns the resultset in a new ItemPickingDetails 
    ''' DataTable.</para>
    ''' </summary>
    ''' <param name="scConnection">an open SqlConnection</param>
    ''' <returns>a DataTable containing the resultset</returns>
    ''' <remarks>The caller is responsible for opening and closing the SqlConnection</remarks>
    Friend Shared Function GetDataTableLike(ByVal scConnection As SqlConnection,
                                            ByVal ParamArray aspParams() As SqlParameter) _
                                           As clsDtItemPickingDetails
        ' Pattern filter: String-valued parameters use LIKE, and all others use "=".
        Try
            Dim strSELECT As String
            Dim aspParam As SqlParameter
            Dim alstrWhere As New Generic.List(Of String)
            strSELECT = "SELECT [ID], [ItemPickingID], [ItemCode], [ItemBarcode], [ItemSerialNo], [Qty], [DateCreated] FROM [ItemPickingDetails]"
            For Each aspParam In aspParams
                If Not aspParam.ParameterName.StartsWith("@") Then Throw New ApplicationException( _
                    "Parameter name missing leading '@'. Parameter: " & aspParam.ParameterName)
                ' Only a String value switches the clause to LIKE. The value is passed unchanged,
                ' so the caller supplies any % or _ wildcards; for example, "AB%" matches codes
                ' starting with AB. Guids, numbers, dates and DBNull keep "=". With @ItemPickingID
                ' as a Guid and @ItemCode as "AB%", the filter becomes "WHERE [ItemPickingID] =
                ' @ItemPickingID AND [ItemCode] LIKE @ItemCode".
                If TypeOf aspParam.Value Is String Then
                    alstrWhere.Add("[" & aspParam.ParameterName.Trim("@"c) & "] LIKE " & aspParam.ParameterName)
                Else
                    ' A DBNull value here gives "= NULL", which matches no rows under the default
                    ' ANSI_NULLS setting.
                    alstrWhere.Add("[" & aspParam.ParameterName.Trim("@"c) & "] = " & aspParam.ParameterName)
                End If
            Next aspParam
            If alstrWhere.Count > 0 Then
                strSELECT &= " WHERE " & Join(alstrWhere.ToArray, " AND ")
            End If
            Using scmdSelect As New SqlCommand(strSELECT, scConnection)
                scmdSelect.Parameters.AddRange(aspParams)
                Using sdaSelect As New SqlDataAdapter(scmdSelect)
                    GetDataTableLike = New clsDtItemPickingDetails
                    sdaSelect.Fill(GetDataTableLike)
                End Using
            End Using
        Catch ex As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDbItemPickingDetails.GetDataTable: " & _
                "Error retrieving data from table ""ItemPickingDetails"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' <para>Selects all records from the table ItemPickingDetails and returns the resultset in a new ItemPickingDetails 
    ''' DataTable.</para>
    ''' </summary>
    ''' <param name="scConnection">an open SqlConnection</param>
    ''' <returns>a DataTable containing the resultset</returns>
    ''' <remarks>The caller is responsible for opening and closing the SqlConnection</remarks>
    Friend Shared Function GetDataTableLikeSort(ByVal strOrderBy As String,
                                                ByVal scConnection As SqlConnection,
                                                ByVal ParamArray aspParams() As SqlParameter) _
                                               As clsDtItemPickingDetails
        ' Pattern filter as in GetDataTableLike, followed by ORDER BY strOrderBy.
        Try
            Dim strSELECT As String
            Dim aspParam As SqlParameter
            Dim alstrWhere As New Generic.List(Of String)
            strSELECT = "SELECT [ID], [ItemPickingID], [ItemCode], [ItemBarcode], [ItemSerialNo], [Qty], [DateCreated] FROM [ItemPickingDetails]"
            For Each aspParam In aspParams
                If Not aspParam.ParameterName.StartsWith("@") Then Throw New ApplicationException( _
                    "Parameter name missing leading '@'. Parameter: " & aspParam.ParameterName)
                If TypeOf aspParam.Value Is String Then
                    alstrWhere.Add("[" & aspParam.ParameterName.Trim("@"c) & "] LIKE " & aspParam.ParameterName)
                Else
                    alstrWhere.Add("[" & aspParam.ParameterName.Trim("@"c) & "] = " & aspParam.ParameterName)
                End If
            Next aspParam
            If alstrWhere.Count > 0 Then
                strSELECT &= " WHERE " & Join(alstrWhere.ToArray, " AND ")
            End If
            strSELECT &= " ORDER BY " & strOrderBy
            Using scmdSelect As New SqlCommand(strSELECT, scConnection)
                scmdSelect.Parameters.AddRange(aspParams)
                Using sdaSelect As New SqlDataAdapter(scmdSelect)
                    GetDataTableLikeSort = New clsDtItemPickingDetails
                    sdaSelect.Fill(GetDataTableLikeSort)
                End Using
            End Using
        Catch ex As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDbItemPickingDetails.GetDataTable: " & _
                "Error retrieving data from table ""ItemPickingDetails"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' <para>Selects all records from the table ItemPickingDetails and returns the resultset in a new ItemPickingDetails 
    ''' DataTable.</para>
    ''' </summary>
    ''' <param name="scConnection">an open SqlConnection</param>
    ''' <param name="guidID">The ID of the records to return</param>
    ''' <returns>a DataTable containing the resultset</returns>
    ''' <remarks>The caller is responsible for opening and closing the SqlConnection</remarks>
    Friend Shared Function GetDataTable(ByVal scConnection As SqlConnection, _
                                        ByVal guidID As System.Guid) _
                                       As clsDtItemPickingDetails
        ' Single-ID lookup. This overload is picked over the ParamArray one whenever the second
        ' argument is a Guid.
        Try
            Dim strSELECT As String
            strSELECT = "SELECT [ID], [ItemPickingID], [ItemCode], [ItemBarcode], [ItemSerialNo], [Qty], [DateCreated] FROM [ItemPickingDetails] WHERE [ID] = @ID"
            Using scmdSelect As New SqlCommand(strSELECT, scConnection)
                ' AddWithValue infers the uniqueidentifier type from the Guid. The filter is on
                ' [ID] only, so the result holds the rows with that ID and is empty if none match.
                scmdSelect.Parameters.AddWithValue("@ID", guidID)
                Using sdaSelect As New SqlDataAdapter(scmdSelect)
                    GetDataTable = New clsDtItemPickingDetails
                    sdaSelect.Fill(GetDataTable)
                End Using
            End Using
        Catch ex As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDbItemPickingDetails.GetDataTable: " & _
                "Error retrieving data from table ""ItemPickingDetails"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' <para>Selects all records from the table ItemPickingDetails and returns the resultset in a new ItemPickingDetails 
    ''' DataTable.</para>
    ''' </summary>
    ''' <param name="scConnection">an open SqlConnection</param>
    ''' <param name="guidID">The ID of the records to return</param>
    ''' <returns>a DataTable containing the resultset</returns>
    ''' <remarks>The caller is responsible for opening and closing the SqlConnection</remarks>
    Friend Shared Function GetDataTableSort(ByVal strOrderBy As String, _
                                            ByVal scConnection As SqlConnection, _
                                            ByVal guidID As System.Guid) _
                                           As clsDtItemPickingDetails
        Try
            Dim strSELECT As String
            ' The sort is appended to a statement already filtered by [ID]. As elsewhere,
            ' strOrderBy is inserted as it stands and must be a valid ORDER BY list.
            strSELECT = "SELECT [ID], [ItemPickingID], [ItemCode], [ItemBarcode], [ItemSerialNo], [Qty], [DateCreated] FROM [ItemPickingDetails] WHERE [ID] = @ID ORDER BY " & strOrderBy
            Using scmdSelect As New SqlCommand(strSELECT, scConnection)
                scmdSelect.Parameters.AddWithValue("@ID", guidID)
                Using sdaSelect As New SqlDataAdapter(scmdSelect)
                    GetDataTableSort = New clsDtItemPickingDetails
                    sdaSelect.Fill(GetDataTableSort)
                End Using
            End Using
        Catch ex As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDbItemPickingDetails.GetDataTable: " & _
                "Error retrieving data from table ""ItemPickingDetails"": " & ex.Message, ex)
        End Try
    End Function

#End Region

#Region "GetDataSet"
    ''' <summary>
    ''' <para>Selects all records from the table ItemPickingDetails and returns the resultset in a new ItemPickingDetails 
    ''' DataSet.</para>
    ''' </summary>
    ''' <param name="scConnection">an open SqlConnection</param>
    ''' <returns>a DataSet containing the resultset</returns>
    ''' <remarks>The caller is responsible for opening and closing the SqlConnection</remarks>
    Friend Shared Function GetDataSet( _
        ByVal scConnection As SqlConnection) As clsDsItemPickingDetails
        Try
            Dim strSELECT As String
            ' This is an unfiltered read of the whole table. GetDataSet(scConnection) with no
            ' further arguments resolves to this overload rather than the ParamArray one.
            strSELECT = "SELECT [ID], [ItemPickingID], [ItemCode], [ItemBarcode], [ItemSerialNo], [Qty], [DateCreated] FROM [ItemPickingDetails]"
            Using scmdSelect As New SqlCommand(strSELECT, scConnection)
                Using sdaSelect As New SqlDataAdapter(scmdSelect)
                    GetDataSet = New clsDsItemPickingDetails
                    ' The rows go into the DataSet table named "ItemPickingDetails". If the
                    ' DataSet has no table of that name, Fill creates a new untyped one instead,
                    ' so this name must match the typed DataSet's table.
                    sdaSelect.Fill(GetDataSet, "ItemPickingDetails")
                End Using
            End Using
        Catch ex As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDbItemPickingDetails.GetDataSet: " & _
                "Error retrieving data from table ""ItemPickingDetails"": " & ex.Message, ex)
        End Try
    End Function
    ''' <summary>
    ''' <para>Selects all records from the table ItemPickingDetails and returns the resultset in a new ItemPickingDetails 
    ''' DataSet.</para>
    ''' </summary>
    ''' <param name="scConnection">an open SqlConnection</param>
    ''' <returns>a DataSet containing the resultset</returns>
    ''' <remarks>The caller is responsible for opening and closing the SqlConnection</remarks>
    Friend Shared Function GetDataSetSort(strOrderBy As String, scConnection As SqlConnection) As clsDsItemPickingDetails
        ' Whole table, sorted; no WHERE clause is built, so every row is returned.
        Try
            Dim strSELECT As String
            strSELECT = "SELECT [ID], [ItemPickingID], [ItemCode], [ItemBarcode], [ItemSerialNo], [Qty], [DateCreated] FROM [ItemPickingDetails] ORDER BY " & strOrderBy
            Using scmdSelect As New SqlCommand(strSELECT, scConnection)
                Using sdaSelect As New SqlDataAdapter(scmdSelect)
                    GetDataSetSort = New clsDsItemPickingDetails
                    sdaSelect.Fill(GetDataSetSort, "ItemPickingDetails")
                End Using
            End Using
        Catch ex As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDbItemPickingDetails.GetDataSet: " & _
                "Error retrieving data from table ""ItemPickingDetails"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' <para>Selects all records from the table ItemPickingDetails and returns the resultset in a new ItemPickingDetails 
    ''' DataSet.</para>
    ''' </summary>
    ''' <param name="scConnection">an open SqlConnection</param>
    ''' <returns>a DataSet containing the resultset</returns>
    ''' <remarks>The caller is responsible for opening and closing the SqlConnection</remarks>
    Friend Shared Function GetDataSet(ByVal scConnection As SqlConnection, _
                                      ByVal ParamArray aspParams() As SqlParameter) _
                                     As clsDsItemPickingDetails
        ' DataSet counterpart of the equality filter in GetDataTable; the same column-from-name
        ' rule applies.
        Try
            Dim strSELECT As String
            Dim aspParam As SqlParameter
            Dim alstrWhere As New Generic.List(Of String)
            strSELECT = "SELECT [ID], [ItemPickingID], [ItemCode], [ItemBarcode], [ItemSerialNo], [Qty], [DateCreated] FROM [ItemPickingDetails]"
            For Each aspParam In aspParams
                If Not aspParam.ParameterName.StartsWith("@") Then Throw New ApplicationException( _
                    "Parameter name missing leading '@'. Parameter: " & aspParam.ParameterName)
                alstrWhere.Add("[" & aspParam.ParameterName.Trim("@"c) & "] = " & aspParam.ParameterName)
            Next aspParam
            If alstrWhere.Count > 0 Then
                strSELECT &= " WHERE " & Join(alstrWhere.ToArray, " AND ")
            End If
            Using scmdSelect As New SqlCommand(strSELECT, scConnection)
                scmdSelect.Parameters.AddRange(aspParams)
                Using sdaSelect As New SqlDataAdapter(scmdSelect)
                    GetDataSet = New clsDsItemPickingDetails
                    sdaSelect.Fill(GetDataSet, "ItemPickingDetails")
                End Using
            End Using
        Catch ex As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDbItemPickingDetails.GetDataSet: " & _
                "Error retrieving data from table ""ItemPickingDetails"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' <para>Selects all records from the table ItemPickingDetails and returns the resultset in a new ItemPickingDetails 
    ''' DataSet.</para>
    ''' </summary>
    ''' <param name="scConnection">an open SqlConnection</param>
    ''' <returns>a DataSet containing the resultset</returns>
    ''' <remarks>The caller is responsible for opening and closing the SqlConnection</remarks>
    Friend Shared Function GetDataSetSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection, _
                                      ByVal ParamArray aspParams() As SqlParameter) _
                                     As clsDsItemPickingDetails
        ' DataSet counterpart of GetDataTableSort: equality filter, then ORDER BY strOrderBy.
        Try
            Dim strSELECT As String
            Dim aspParam As SqlParameter
            Dim alstrWhere As New Generic.List(Of String)
            strSELECT = "SELECT [ID], [ItemPickingID], [ItemCode], [ItemBarcode], [ItemSerialNo], [Qty], [DateCreated] FROM [ItemPickingDetails]"
            For Each aspParam In aspParams
                If Not aspParam.ParameterName.StartsWith("@") Then Throw New ApplicationException( _
                    "Parameter name missing leading '@'. Parameter: " & aspParam.ParameterName)
                alstrWhere.Add("[" & aspParam.ParameterName.Trim("@"c) & "] = " & aspParam.ParameterName)
            Next aspParam
            If alstrWhere.Count > 0 Then
                strSELECT &= " WHERE " & Join(alstrWhere.ToArray, " AND ")
            End If
            strSELECT &= " ORDER BY " & strOrderBy
            Using scmdSelect As New SqlCommand(strSELECT, scConnection)
                scmdSelect.Parameters.AddRange(aspParams)
                Using sdaSelect As New SqlDataAdapter(scmdSelect)
                    GetDataSetSort = New clsDsItemPickingDetails
                    sdaSelect.Fill(GetDataSetSort, "ItemPickingDetails")
                End Using
            End Using
        Catch ex As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDbItemPickingDetails.GetDataSet: " & _
                "Error retrieving data from table ""ItemPickingDetails"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' <para>Selects all records from the table ItemPickingDetails and returns the resultset in a new ItemPickingDetails 
    ''' DataSet.</para>
    ''' </summary>
    ''' <param name="scConnection">an open SqlConnection</param>
    ''' <returns>a DataSet containing the resultset</returns>
    ''' <remarks>The caller is responsible for opening and closing the SqlConnection</remarks>
    Friend Shared Function GetDataSetLike(ByVal scConnection As SqlConnection, _
                                          ByVal ParamArray aspParams() As SqlParameter) _
                                         As clsDsItemPickingDetails
        ' DataSet counterpart of GetDataTableLike: LIKE for String values, "=" for the rest.
        Try
            Dim strSELECT As String
            Dim aspParam As SqlParameter
            Dim alstrWhere As New Generic.List(Of String)
            strSELECT = "SELECT [ID], [ItemPickingID], [ItemCode], [ItemBarcode], [ItemSerialNo], [Qty], [DateCreated] FROM [ItemPickingDetails]"
            For Each aspParam In aspParams
                If Not aspParam.ParameterName.StartsWith("@") Then Throw New ApplicationException( _
                    "Parameter name missing leading '@'. Parameter: " & aspParam.ParameterName)
                If TypeOf aspParam.Value Is String Then
                    alstrWhere.Add("[" & aspParam.ParameterName.Trim("@"c) & "] LIKE " & aspParam.ParameterName)
                Else
                    alstrWhere.Add("[" & aspParam.ParameterName.Trim("@"c) & "] = " & aspParam.ParameterName)
                End If
            Next aspParam
            If alstrWhere.Count > 0 Then
                strSELECT &= " WHERE " & Join(alstrWhere.ToArray, " AND ")
            End If
            Using scmdSelect As New SqlCommand(strSELECT, scConnection)
                scmdSelect.Parameters.AddRange(aspParams)
                Using sdaSelect As New SqlDataAdapter(scmdSelect)
                    GetDataSetLike = New clsDsItemPickingDetails
                    sdaSelect.Fill(GetDataSetLike, "ItemPickingDetails")
                End Using
            End Using
        Catch ex As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDbItemPickingDetails.GetDataSet: " & _
                "Error retrieving data from table ""ItemPickingDetails"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' <para>Selects all records from the table ItemPickingDetails and returns the resultset in a new ItemPickingDetails 
    ''' DataSet.</para>
    ''' </summary>
    ''' <param name="scConnection">an open SqlConnection</param>
    ''' <returns>a DataSet containing the resultset</returns>
    ''' <remarks>The caller is responsible for opening and closing the SqlConnection</remarks>
    Friend Shared Function GetDataSetLikeSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection, _
                                          ByVal ParamArray aspParams() As SqlParameter) _
                                         As clsDsItemPickingDetails
        ' DataSet counterpart of GetDataTableLikeSort: pattern filter, then ORDER BY strOrderBy.
        Try
            Dim strSELECT As String
            Dim aspParam As SqlParameter
            Dim alstrWhere As New Generic.List(Of String)
            strSELECT = "SELECT [ID], [ItemPickingID], [ItemCode], [ItemBarcode], [ItemSerialNo], [Qty], [DateCreated] FROM [ItemPickingDetails]"
            For Each aspParam In aspParams
                If Not aspParam.ParameterName.StartsWith("@") Then Throw New ApplicationException( _
                    "Parameter name missing leading '@'. Parameter: " & aspParam.ParameterName)
                If TypeOf aspParam.Value Is String Then
                    alstrWhere.Add("[" & aspParam.ParameterName.Trim("@"c) & "] LIKE " & aspParam.ParameterName)
                Else
                    alstrWhere.Add("[" & aspParam.ParameterName.Trim("@"c) & "] = " & aspParam.ParameterName)
                End If
            Next aspParam
            If alstrWhere.Count > 0 Then
                strSELECT &= " WHERE " & Join(alstrWhere.ToArray, " AND ")
            End If
            strSELECT &= " ORDER BY " & strOrderBy
            Using scmdSelect As New SqlCommand(strSELECT, scConnection)
                scmdSelect.Parameters.AddRange(aspParams)
                Using sdaSelect As New SqlDataAdapter(scmdSelect)
                    GetDataSetLikeSort = New clsDsItemPickingDetails
                    sdaSelect.Fill(GetDataSetLikeSort, "ItemPickingDetails")
                End Using
            End Using
        Catch ex As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDbItemPickingDetails.GetDataSet: " & _
                "Error retrieving data from table ""ItemPickingDetails"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' <para>Selects all records from the table ItemPickingDetails and returns the resultset in a new ItemPickingDetails 
    ''' DataSet.</para>
    ''' </summary>
    ''' <param name="scConnection">an open SqlConnection</param>
    ''' <param name="guidID">The ID of the records to be returned</param>
    ''' <returns>a DataSet containing the resultset</returns>
    ''' <remarks>The caller is responsible for opening and closing the SqlConnection</remarks>
    Friend Shared Function GetDataSet(ByVal scConnection As SqlConnection, _
                                      ByVal guidID As System.Guid) _
                                     As clsDsItemPickingDetails
        ' Returns the rows with the given ID in a new DataSet; the statement matches the Guid
        ' overload of GetDataTable.
        Try
            Dim strSELECT As String
            strSELECT = "SELECT [ID], [ItemPickingID], [ItemCode], [ItemBarcode], [ItemSerialNo], [Qty], [DateCreated] FROM [ItemPickingDetails] WHERE [ID] = @ID"
            Using scmdSelect As New SqlCommand(strSELECT, scConnection)
                scmdSelect.Parameters.AddWithValue("@ID", guidID)
                Using sdaSelect As New SqlDataAdapter(scmdSelect)
                    GetDataSet = New clsDsItemPickingDetails
                    sdaSelect.Fill(GetDataSet, "ItemPickingDetails")
                End Using
            End Using
        Catch ex As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDbItemPickingDetails.GetDataSet: " & _
                "Error retrieving data from table ""ItemPickingDetails"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' <para>Selects all records from the table ItemPickingDetails and returns the resultset in a new ItemPickingDetails 
    ''' DataSet.</para>
    ''' </summary>
    ''' <param name="scConnection">an open SqlConnection</param>
    ''' <param name="guidID">The ID of the records to be returned</param>
    ''' <returns>a DataSet containing the resultset</returns>
    ''' <remarks>The caller is responsible for opening and closing the SqlConnection</remarks>
    Friend Shared Function GetDataSetSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection, _
                                      ByVal guidID As System.Guid) _
                                     As clsDsItemPickingDetails
        Try
            Dim strSELECT As String
            strSELECT = "SELECT [ID], [ItemPickingID], [ItemCode], [ItemBarcode], [ItemSerialNo], [Qty], [DateCreated] FROM [ItemPickingDetails] WHERE [ID] = @ID ORDER BY " & strOrderBy
            Using scmdSelect As New SqlCommand(strSELECT, scConnection)
                scmdSelect.Parameters.AddWithValue("@ID", guidID)
                Using sdaSelect As New SqlDataAdapter(scmdSelect)
                    GetDataSetSort = New clsDsItemPickingDetails
                    sdaSelect.Fill(GetDataSetSort, "ItemPickingDetails")
                End Using
            End Using
        Catch ex As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDbItemPickingDetails.GetDataSet: " & _
                "Error retrieving data from table ""ItemPickingDetails"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns the rows with the given ID in a new DataSet. The statement is the same as in
    ''' GetDataSet(scConnection, guidID).
    ''' </summary>
    Friend Shared Function GetRecord(ByVal scConnection As SqlConnection, _
                                      ByVal guidID As System.Guid) _
                                     As clsDsItemPickingDetails
        Try
            Dim strSELECT As String
            strSELECT = "SELECT [ID], [ItemPickingID], [ItemCode], [ItemBarcode], [ItemSerialNo], [Qty], [DateCreated] FROM [ItemPickingDetails] WHERE [ID] = @ID"
            Using scmdSelect As New SqlCommand(strSELECT, scConnection)
                scmdSelect.Parameters.AddWithValue("@ID", guidID)
                Using sdaSelect As New SqlDataAdapter(scmdSelect)
                    GetRecord = New clsDsItemPickingDetails
                    sdaSelect.Fill(GetRecord, "ItemPickingDetails")
                End Using
            End Using
        Catch ex As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDbItemPickingDetails.GetRecord: " & _
                "Error retrieving data from table ""ItemPickingDetails"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' <para>Selects all records from the table ItemPickingDetails and returns the resultset in a new ItemPickingDetails 
    ''' DataSet.</para>
    ''' </summary>
    ''' <param name="scConnection">an open SqlConnection</param>
    ''' <returns>a DataSet containing the resultset</returns>
    ''' <remarks>The caller is responsible for opening and closing the SqlConnection</remarks>
    Friend Shared Function GetRecord(ByVal scConnection As SqlConnection, _
                                      ByVal ParamArray aspParams() As SqlParameter) _
                                     As clsDsItemPickingDetails
        ' Same as the ParamArray GetDataSet: an equality filter on the columns named by the
        ' parameters, returning all rows when none are given.
        Try
            Dim strSELECT As String
            Dim aspParam As SqlParameter
            Dim alstrWhere As New Generic.List(Of String)
            strSELECT = "SELECT [ID], [ItemPickingID], [ItemCode], [ItemBarcode], [ItemSerialNo], [Qty], [DateCreated] FROM [ItemPickingDetails]"
            For Each aspParam In aspParams
                If Not aspParam.ParameterName.StartsWith("@") Then Throw New ApplicationException( _
                    "Parameter name missing leading '@'. Parameter: " & aspParam.ParameterName)
                alstrWhere.Add("[" & aspParam.ParameterName.Trim("@"c) & "] = " & aspParam.ParameterName)
            Next aspParam
            If alstrWhere.Count > 0 Then
                strSELECT &= " WHERE " & Join(alstrWhere.ToArray, " AND ")
            End If
            Using scmdSelect As New SqlCommand(strSELECT, scConnection)
                scmdSelect.Parameters.AddRange(aspParams)
                Using sdaSelect As New SqlDataAdapter(scmdSelect)
                    GetRecord = New clsDsItemPickingDetails
                    sdaSelect.Fill(GetRecord, "ItemPickingDetails")
                End Using
            End Using
        Catch ex As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDbItemPickingDetails.GetRecord: " & _
                "Error retrieving data from table ""ItemPickingDetails"": " & ex.Message, ex)
        End Try
    End Function
#End Region

#End Region

End Class
