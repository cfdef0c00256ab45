Imports System.Data.SqlClient
Imports System.Threading

Partial Friend NotInheritable Class clsDbWOServiceDetails
	''' <summary>
	''' Fills a <see cref="clsDsWOServiceDetails"/> with all rows from the
	''' table "WOServiceDetails" using the specified sort expression.
	''' </summary>
	''' <param name="strOrderBy">The sort expression for ordering the results</param>
	''' <returns>A <see cref="clsDsWOServiceDetails"/> containing the results.</returns>
	Friend Shared Function GetDataSetSort( _
		ByVal strOrderBy As String) As clsDsWOServiceDetails
		' Returns every row. The sort expression must name at least one column, see BuildOrderBy,
		' or the call fails before the connection is opened.
		Try
			Dim strSQL As String
			strSQL = "SELECT " & _
				"[ID], " & _
				"[WOServiceID], " & _
				"[ItemID], " & _
				"[ItemNumber], " & _
				"[ItemDescription], " & _
				"[Qty], " & _
				"[DateCreated] " & _
				"FROM [WOServiceDetails]" & _
				" ORDER BY " & BuildOrderBy(strOrderBy)

			Using scConnection As New SqlConnection(g_strConnectionString)
				scConnection.Open()

				Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
					Using sdaAdapter As New SqlDataAdapter(scCommand)
						' The rows are loaded into the table named "WOServiceDetails" inside the
						' typed data set, and callers read them from there.
						GetDataSetSort = New clsDsWOServiceDetails
						sdaAdapter.Fill(GetDataSetSort, "WOServiceDetails")
					End Using
				End Using

				scConnection.Close()
			End Using
		Catch exThread As ThreadAbortException
			' Caught first, so a thread abort passes up as itself instead of being wrapped in
			' ApplicationException by the general handler below.
			Throw
		Catch exc As Exception
			' Throw an error back to the caller.
			Throw New ApplicationException("clsDbWOServiceDetails.GetDataSet: Error retrieving data from table ""WOServiceDetails"": " & exc.Message, exc)
		End Try
	End Function

	''' <summary>
	''' Fills a <see cref="clsDsWOServiceDetails"/> with rows from the
	''' table "WOServiceDetails" using the specified parameters.
	''' </summary>
	''' <param name="aspParams">An optional list of <see cref="SqlParameter"/>
	''' objects which contain the parameters for this select operation, 
	''' or no parameters to retrieve all rows.</param>
	''' <returns>A <see cref="clsDsWOServiceDetails"/> containing the results.</returns>
	Friend Shared Function GetDataSet( _
		ByVal ParamArray aspParams() As SqlParameter) As clsDsWOServiceDetails
		' Exact-match query. Every parameter becomes an "=" condition, whatever its value type.
		Try
			Dim alsWhere As New List(Of String)
			Dim strSQL As String
			Dim spParam As SqlParameter

			strSQL = "SELECT " & _
				"[ID], " & _
				"[WOServiceID], " & _
				"[ItemID], " & _
				"[ItemNumber], " & _
				"[ItemDescription], " & _
				"[Qty], " & _
				"[DateCreated] " & _
				"FROM [WOServiceDetails]"

			' Build a where clause using the supplied parameters.  While it could
			' cause performance issues on the database server (depending on
			' how it's implemented) if a large number of optional parameters
			' are passed, it's the simplest way to implement dynamic SQL without
			' introducting security flaws.
			For Each spParam In aspParams
				' The column is taken from the parameter name, so each parameter must be named "@"
				' plus a column of WOServiceDetails. For example "@ItemID" gives "[ItemID] =
				' @ItemID". A name without "@" throws before any connection is opened.
				If Not spParam.ParameterName.StartsWith("@") Then
					Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
				End If

				' Trim drops every "@" at either end of the name, and the rest is used as the
				' bracketed column.
				alsWhere.Add("[" & spParam.ParameterName.Trim("@"c) & "] = " & spParam.ParameterName)
			Next

			' With no parameters no WHERE is added and every row is returned. Each parameter adds
			' one condition, and all of them must hold.
			If alsWhere.Count > 0 Then
				strSQL &= " WHERE " & Join(alsWhere.ToArray(), " AND ")
			End If

			Using scConnection As New SqlConnection(g_strConnectionString)
				scConnection.Open()

				Using scCommand As SqlCommand = New SqlCommand(strSQL, _
						scConnection)
					' The same parameter objects that named the columns above now carry the
					' values. A parameter whose Value is Nothing is sent without a value, and the
					' server rejects the query.
					scCommand.Parameters.AddRange(aspParams)

					Using sdaAdapter As New SqlDataAdapter(scCommand)
						GetDataSet = New clsDsWOServiceDetails
						sdaAdapter.Fill(GetDataSet, "WOServiceDetails")
					End Using
				End Using

				scConnection.Close()
			End Using
		Catch exThread As ThreadAbortException
			Throw
		Catch exc As Exception
			' Throw an error back to the caller.
			Throw New ApplicationException("clsDbWOServiceDetails.GetDataSet: Error retrieving data from table ""WOServiceDetails"": " & exc.Message, exc)
		End Try
	End Function

	''' <summary>
	''' Fills a <see cref="clsDsWOServiceDetails"/> with rows from the
	''' table "WOServiceDetails" using the specified parameters and
	''' sort expression.
	''' </summary>
	''' <param name="strOrderBy">The sort expression for ordering the results</param>
	''' <param name="aspParams">An optional list of <see cref="SqlParameter"/>
	''' objects which contain the parameters for this select operation, 
	''' or no parameters to retrieve all rows.</param>
	''' <returns>A <see cref="clsDsWOServiceDetails"/> containing the results.</returns>
	Friend Shared Function GetDataSetSort( _
		ByVal strOrderBy As String, _
		ByVal ParamArray aspParams() As SqlParameter) As clsDsWOServiceDetails
		' Exact-match query as in GetDataSet, with the validated sort appended.
		Try
			Dim alsWhere As New List(Of String)
			Dim strSQL As String
			Dim spParam As SqlParameter

			strSQL = "SELECT " & _
				"[ID], " & _
				"[WOServiceID], " & _
				"[ItemID], " & _
				"[ItemNumber], " & _
				"[ItemDescription], " & _
				"[Qty], " & _
				"[DateCreated] " & _
				"FROM [WOServiceDetails]"

			' Build a where clause using the supplied parameters.  While it could
			' cause performance issues on the database server (depending on
			' how it's implemented) if a large number of optional parameters
			' are passed, it's the simplest way to implement dynamic SQL without
			' introducting security flaws.
			For Each spParam In aspParams
				If Not spParam.ParameterName.StartsWith("@") Then
					Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
				End If

				alsWhere.Add("[" & spParam.ParameterName.Trim("@"c) & "] = " & spParam.ParameterName)
			Next

			If alsWhere.Count > 0 Then
				strSQL &= " WHERE " & Join(alsWhere.ToArray(), " AND ")
			End If

			' ORDER BY has to follow the WHERE clause, so this step stays after the parameter
			' loop.
			strSQL &= " ORDER BY " & BuildOrderBy(strOrderBy)

			Using scConnection As New SqlConnection(g_strConnectionString)
				scConnection.Open()

				Using scCommand As SqlCommand = New SqlCommand(strSQL, _
						scConnection)
					scCommand.Parameters.AddRange(aspParams)

					Using sdaAdapter As New SqlDataAdapter(scCommand)
						GetDataSetSort = New clsDsWOServiceDetails
						sdaAdapter.Fill(GetDataSetSort, "WOServiceDetails")
					End Using
				End Using

				scConnection.Close()
			End Using
		Catch exThread As ThreadAbortException
			Throw
		Catch exc As Exception
			' Throw an error back to the caller.
			Throw New ApplicationException("clsDbWOServiceDetails.GetDataSet: Error retrieving data from table ""WOServiceDetails"": " & exc.Message, exc)
		End Try
	End Function

	''' <summary>
	''' Fills a <see cref="clsDsWOServiceDetails"/> with rows from the
	''' table "WOServiceDetails" using the specified parameters.  All
	''' string fields will be compared using the LIKE operator, so
	''' wildcards may be specified as appropriate.
	''' </summary>
	''' <param name="aspParams">An optional list of <see cref="SqlParameter"/>
	''' objects which contain the parameters for this select operation, 
	''' or no parameters to retrieve all rows.</param>
	''' <returns>A <see cref="clsDsWOServiceDetails"/> containing the results.</returns>
	Friend Shared Function GetDataSetLike( _
		ByVal ParamArray aspParams() As SqlParameter) As clsDsWOServiceDetails
		' Like GetDataSet, except that String values are matched with LIKE.
		Try
			Dim alsWhere As New List(Of String)
			Dim strSQL As String
			Dim spParam As SqlParameter

			strSQL = "SELECT " & _
				"[ID], " & _
				"[WOServiceID], " & _
				"[ItemID], " & _
				"[ItemNumber], " & _
				"[ItemDescription], " & _
				"[Qty], " & _
				"[DateCreated] " & _
				"FROM [WOServiceDetails]"

			' Build a where clause using the supplied parameters.  While it could
			' cause performance issues on the database server (depending on
			' how it's implemented) if a large number of optional parameters
			' are passed, it's the simplest way to implement dynamic SQL without
			' introducting security flaws.
			For Each spParam In aspParams
				If Not spParam.ParameterName.StartsWith("@") Then
					Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
				End If

				' Only a String value is compared with LIKE, so "%" and "_" in it act as
				' wildcards, and a value without them behaves as an exact match. Any other value,
				' including DBNull, is compared with "=", and under the default ANSI_NULLS setting
				' "= NULL" matches no row.
				If TypeOf spParam.Value Is String Then
					alsWhere.Add("[" & spParam.ParameterName.Trim("@"c) & "] LIKE " & spParam.ParameterName)
				Else
					alsWhere.Add("[" & spParam.ParameterName.Trim("@"c) & "] = " & spParam.ParameterName)
				End If
			Next

			If alsWhere.Count > 0 Then
				strSQL &= " WHERE " & Join(alsWhere.ToArray(), " AND ")
			End If

			Using scConnection As New SqlConnection(g_strConnectionString)
				scConnection.Open()

				Using scCommand As SqlCommand = New SqlCommand(strSQL, _
						scConnection)
					scCommand.Parameters.AddRange(aspParams)

					Using sdaAdapter As New SqlDataAdapter(scCommand)
						GetDataSetLike = New clsDsWOServiceDetails
						sdaAdapter.Fill(GetDataSetLike, "WOServiceDetails")
					End Using
				End Using

				scConnection.Close()
			End Using
		Catch exThread As ThreadAbortException
			Throw
		Catch exc As Exception
			' Throw an error back to the caller.
			Throw New ApplicationException("clsDbWOServiceDetails.GetDataSet: Error retrieving data from table ""WOServiceDetails"": " & exc.Message, exc)
		End Try
	End Function

	''' <summary>
	''' Fills a <see cref="clsDsWOServiceDetails"/> with rows from the
	''' table "WOServiceDetails" using the specified parameters and
	''' sort expression.  All
	''' string fields will be compared using the LIKE operator, so
	''' wildcards may be specified as appropriate.
	''' </summary>
	''' <param name="strOrderBy">The sort expression for ordering the results</param>
	''' <param name="aspParams">An optional list of <see cref="SqlParameter"/>
	''' objects which contain the parameters for this select operation, 
	''' or no parameters to retrieve all rows.</param>
	''' <returns>A <see cref="clsDsWOServiceDetails"/> containing the results.</returns>
	Friend Shared Function GetDataSetLikeSort( _
		ByVal strOrderBy As String, _
		ByVal ParamArray aspParams() As SqlParameter) As clsDsWOServiceDetails
		' Wildcard query as in GetDataSetLike, with the validated sort appended.
		Try
			Dim alsWhere As New List(Of String)
			Dim strSQL As String
			Dim spParam As SqlParameter

			strSQL = "SELECT " & _
				"[ID], " & _
				"[WOServiceID], " & _
				"[ItemID], " & _
				"[ItemNumber], " & _
				"[ItemDescription], " & _
				"[Qty], " & _
				"[DateCreated] " & _
				"FROM [WOServiceDetails]"

			' Build a where clause using the supplied parameters.  While it could
			' cause performance issues on the database server (depending on
			' how it's implemented) if a large number of optional parameters
			' are passed, it's the simplest way to implement dynamic SQL without
			' introducting security flaws.
			For Each spParam In aspParams
				If Not spParam.ParameterName.StartsWith("@") Then
					Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
				End If

				If TypeOf spParam.Value Is String Then
					alsWhere.Add("[" & spParam.ParameterName.Trim("@"c) & "] LIKE " & spParam.ParameterName)
				Else
					alsWhere.Add("[" & spParam.ParameterName.Trim("@"c) & "] = " & spParam.ParameterName)
				End If
			Next

			If alsWhere.Count > 0 Then
				strSQL &= " WHERE " & Join(alsWhere.ToArray(), " AND ")
			End If

			' Appended after the WHERE clause for the same reason as in GetDataSetSort.
			strSQL &= " ORDER BY " & BuildOrderBy(strOrderBy)

			Using scConnection As New SqlConnection(g_strConnectionString)
				scConnection.Open()

				Using scCommand As SqlCommand = New SqlCommand(strSQL, _
						scConnection)
					scCommand.Parameters.AddRange(aspParams)

					Using sdaAdapter As New SqlDataAdapter(scCommand)
						GetDataSetLikeSort = New clsDsWOServiceDetails
						sdaAdapter.Fill(GetDataSetLikeSort, "WOServiceDetails")
					End Using
				End Using

				scConnection.Close()
			End Using
		Catch exThread As ThreadAbortException
			Throw
		Catch exc As Exception
			' Throw an error back to the caller.
			Throw New ApplicationException("clsDbWOServiceDetails.GetDataSet: Error retrieving data from table ""WOServiceDetails"": " & exc.Message, exc)
		End Try
	End Function

	''' <summary>
	''' Fills a <see cref="clsDsWOServiceDetails"/> object with a single row
	''' from the table "WOServiceDetails" using the specified primary key
	''' value.
	''' </summary>
	''' <param name="guidID">The identifier of the "WOServiceDetails" whose row is to be
	''' retrieved.</param>
	''' <returns>A <see cref="clsDsWOServiceDetails"/> object containing the result.</returns>
	Friend Shared Function GetDataSet( _
		ByVal guidID As System.Guid) As clsDsWOServiceDetails
		' Key lookup that returns a data set holding one row, or no rows when the ID does not
		' exist, rather than Nothing.
		Try
			Dim strSQL As String

			strSQL = "SELECT " & _
				"[ID], " & _
				"[WOServiceID], " & _
				"[ItemID], " & _
				"[ItemNumber], " & _
				"[ItemDescription], " & _
				"[Qty], " & _
				"[DateCreated] " & _
				"FROM [WOServiceDetails]" & _
				" WHERE [ID] = @ID"

			Using scConnection As New SqlConnection(g_strConnectionString)
				scConnection.Open()

				Using scCommand As SqlCommand = New SqlCommand(strSQL, _
						scConnection)
					' AddWithValue infers a uniqueidentifier parameter from the Guid.
					scCommand.Parameters.AddWithValue("@ID", guidID)

					Using sdaAdapter As New SqlDataAdapter(scCommand)
						GetDataSet = New clsDsWOServiceDetails
						sdaAdapter.Fill(GetDataSet, "WOServiceDetails")
					End Using
				End Using

				scConnection.Close()
			End Using
		Catch exThread As ThreadAbortException
			Throw
		Catch exc As Exception
			' Throw an error back to the caller.
			Throw New ApplicationException("clsDbWOServiceDetails.GetDataSet: Error retrieving data from table ""WOServiceDetails"": " & exc.Message, exc)
		End Try
	End Function

	''' <summary>
	''' Fills a <see cref="clsDsWOServiceDetails"/> object with a single row
	''' from the table "WOServiceDetails" using the specified primary key
	''' value and sort expression.
	''' </summary>
	''' <param name="strOrderBy">The sort expression for ordering the results</param>
	''' <param name="guidID">The identifier of the "WOServiceDetails" whose row is to be
	''' retrieved.</param>
	''' <returns>A <see cref="clsDsWOServiceDetails"/> object containing the result.</returns>
	Friend Shared Function GetDataSetSort( _
		ByVal strOrderBy As String, _
		ByVal guidID As System.Guid) As clsDsWOServiceDetails
		' The sort expression is still checked and applied even though the filter is on the key,
		' so an empty or invalid expression makes this call fail too.
		Try
			Dim strSQL As String

			strSQL = "SELECT " & _
				"[ID], " & _
				"[WOServiceID], " & _
				"[ItemID], " & _
				"[ItemNumber], " & _
				"[ItemDescription], " & _
				"[Qty], " & _
				"[DateCreated] " & _
				"FROM [WOServiceDetails]" & _
				" WHERE [ID] = @ID" & _
				" ORDER BY " & BuildOrderBy(strOrderBy)

			Using scConnection As New SqlConnection(g_strConnectionString)
				scConnection.Open()

				Using scCommand As SqlCommand = New SqlCommand(strSQL, _
						scConnection)
					scCommand.Parameters.AddWithValue("@ID", guidID)

					Using sdaAdapter As New SqlDataAdapter(scCommand)
						GetDataSetSort = New clsDsWOServiceDetails
						sdaAdapter.Fill(GetDataSetSort, "WOServiceDetails")
					End Using
				End Using

				scConnection.Close()
			End Using
		Catch exThread As ThreadAbortException
			Throw
		Catch exc As Exception
			' Throw an error back to the caller.
			Throw New ApplicationException("clsDbWOServiceDetails.GetDataSet: Error retrieving data from table ""WOServiceDetails"": " & exc.Message, exc)
		End Try
	End Function

	''' <summary>
	''' Fills a <see cref="clsDsWOServiceDetails"/> object with a single row
	''' from the table "WOServiceDetails" using the specified primary key
	''' value.
	''' </summary>
	''' <param name="guidID">The identifier of the "WOServiceDetails" whose row is to be
	''' retrieved.</param>
	''' <returns>A <see cref="clsDsWOServiceDetails"/> object containing the result.</returns>
	Friend Shared Function GetRecord( _
		ByVal guidID As System.Guid) As clsDsWOServiceDetails
		' Same query and result as the key overload of GetDataSet; only the method name in the
		' error text differs.
		Try
			Dim strSQL As String

			strSQL = "SELECT " & _
				"[ID], " & _
				"[WOServiceID], " & _
				"[ItemID], " & _
				"[ItemNumber], " & _
				"[ItemDescription], " & _
				"[Qty], " & _
				"[DateCreated] " & _
				"FROM [WOServiceDetails]" & _
				" WHERE [ID] = @ID"

			Using scConnection As New SqlConnection(g_strConnectionString)
				scConnection.Open()

				Using scCommand As SqlCommand = New SqlCommand(strSQL, _
						scConnection)
					scCommand.Parameters.AddWithValue("@ID", guidID)

					Using sdaAdapter As New SqlDataAdapter(scCommand)
						GetRecord = New clsDsWOServiceDetails
						sdaAdapter.Fill(GetRecord, "WOServiceDetails")
					End Using
				End Using

				scConnection.Close()
			End Using
		Catch exThread As ThreadAbortException
			Throw
		Catch exc As Exception
			' Throw an error back to the caller.
			Throw New ApplicationException("clsDbWOServiceDetails.GetRecord: Error retrieving data from table ""WOServiceDetails"": " & exc.Message, exc)
		End Try
	End Function

	''' <summary>
	''' Fills a <see cref="clsDsWOServiceDetails"/> with the rows
	''' from the table "WOServiceDetails" that match the specified parameters.
	''' </summary>
	''' <param name="aspParams">An optional list of <see cref="SqlParameter"/>
	''' objects which contain the parameters for this select operation, 
	''' or no parameters to retrieve all rows.</param>
	''' <returns>A <see cref="clsDsWOServiceDetails"/> containing the result.</returns>
	Friend Shared Function GetRecord( _
		ByVal ParamArray aspParams() As SqlParameter) As clsDsWOServiceDetails
		' Same query and result as the parameter overload of GetDataSet; only the method name in
		' the error text differs.
		Try
			Dim alsWhere As New List(Of String)
			Dim strSQL As String
			Dim spParam As SqlParameter

			strSQL = "SELECT " & _
				"[ID], " & _
				"[WOServiceID], " & _
				"[ItemID], " & _
				"[ItemNumber], " & _
				"[ItemDescription], " & _
				"[Qty], " & _
				"[DateCreated] " & _
				"FROM [WOServiceDetails]"

			' Build a where clause using the supplied parameters.  While it could
			' cause performance issues on the database server (depending on
			' how it's implemented) if a large number of optional parameters
			' are passed, it's the simplest way to implement dynamic SQL without
			' introducting security flaws.
			For Each spParam In aspParams
				If Not spParam.ParameterName.StartsWith("@") Then
					Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
				End If

				alsWhere.Add("[" & spParam.ParameterName.Trim("@"c) & "] = " & spParam.ParameterName)
			Next

			If alsWhere.Count > 0 Then
				strSQL &= " WHERE " & Join(alsWhere.ToArray(), " AND ")
			End If

			Using scConnection As New SqlConnection(g_strConnectionString)
				scConnection.Open()

				Using scCommand As SqlCommand = New SqlCommand(strSQL, _
						scConnection)
					scCommand.Parameters.AddRange(aspParams)

					Using sdaAdapter As New SqlDataAdapter(scCommand)
						GetRecord = New clsDsWOServiceDetails
						sdaAdapter.Fill(GetRecord, "WOServiceDetails")
					End Using
				End Using

				scConnection.Close()
			End Using
		Catch exThread As ThreadAbortException
			Throw
		Catch exc As Exception
			' Throw an error back to the caller.
			Throw New ApplicationException("clsDbWOServiceDetails.GetRecord: Error retrieving data from table ""WOServiceDetails"": " & exc.Message, exc)
		End Try
	End Function

	''' <summary>
	''' Fills a <see cref="clsDsWOServiceDetails"/> with the rows
	''' from the table "WOServiceDetails" that match the specified parameters.  All
	''' string fields will be compared using the LIKE operator, so
	''' wildcards may be specified as appropriate.
	''' </summary>
	''' <param name="aspParams">An optional list of <see cref="SqlParameter"/>
	''' objects which contain the parameters for this select operation, 
	''' or no parameters to retrieve all rows.</param>
	''' <returns>A <see cref="clsDsWOServiceDetails"/> containing the result.</returns>
	Friend Shared Function GetRecordLike( _
		ByVal ParamArray aspParams() As SqlParameter) As clsDsWOServiceDetails
		' Same query and result as GetDataSetLike; only the method name in the error text differs.
		Try
			Dim alsWhere As New List(Of String)
			Dim strSQL As String
			Dim spParam As SqlParameter

			strSQL = "SELECT " & _
				"[ID], " & _
				"[WOServiceID], " & _
				"[ItemID], " & _
				"[ItemNumber], " & _
				"[ItemDescription], " & _
				"[Qty], " & _
				"[DateCreated] " & _
				"FROM [WOServiceDetails]"

			' Build a where clause using the supplied parameters.  While it could
			' cause performance issues on the database server (depending on
			' how it's implemented) if a large number of optional parameters
			' are passed, it's the simplest way to implement dynamic SQL without
			' introducting security flaws.
			For Each spParam In aspParams
				If Not spParam.ParameterName.StartsWith("@") Then
					Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
				End If

				If TypeOf spParam.Value Is String Then
					alsWhere.Add("[" & spParam.ParameterName.Trim("@"c) & "] LIKE " & spParam.ParameterName)
				Else
					alsWhere.Add("[" & spParam.ParameterName.Trim("@"c) & "] = " & spParam.ParameterName)
				End If
			Next

			If alsWhere.Count > 0 Then
				strSQL &= " WHERE " & Join(alsWhere.ToArray(), " AND ")
			End If

			Using scConnection As New SqlConnection(g_strConnectionString)
				scConnection.Open()

				Using scCommand As SqlCommand = New SqlCommand(strSQL, _
						scConnection)
					scCommand.Parameters.AddRange(aspParams)

					Using sdaAdapter As New SqlDataAdapter(scCommand)
						GetRecordLike = New clsDsWOServiceDetails
						sdaAdapter.Fill(GetRecordLike, "WOServiceDetails")
					End Using
				End Using

				scConnection.Close()
			End Using
		Catch exThread As ThreadAbortException
			Throw
		Catch exc As Exception
			' Throw an error back to the caller.
			Throw New ApplicationException("clsDbWOServiceDetails.GetRecord: Error retrieving data from table ""WOServiceDetails"": " & exc.Message, exc)
		End Try
	End Function

	''' <summary>
	''' Fills a <see cref="clsDbWOServiceDetails.clsDrWOServiceDetails"/> object with the first row
	''' from the table "WOServiceDetails" using the specified SqlConnection object.
	''' </summary>
	''' <param name="scConnection">The database connection to use for the
	''' operation.</param>
	''' <returns>A <see cref="clsDbWOServiceDetails.clsDrWOServiceDetails"/> object containing the result.</returns>
	Friend Shared Function GetDataRow( _
		ByVal scConnection As SqlConnection) _
		As clsDbWOServiceDetails.clsDrWOServiceDetails
		' Uses the caller's connection and neither opens nor closes it. SqlDataAdapter.Fill opens
		' a closed connection and closes it again afterwards, so an open or a closed connection
		' both work and are left as found.
		Dim drTable As clsDbWOServiceDetails.clsDrWOServiceDetails = Nothing

		Try
			Dim strSQL As String

			strSQL = "SELECT " & _
				"[ID], " & _
				"[WOServiceID], " & _
				"[ItemID], " & _
				"[ItemNumber], " & _
				"[ItemDescription], " & _
				"[Qty], " & _
				"[DateCreated] " & _
				"FROM [WOServiceDetails]"

			Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection)

				Using sdaAdapter As New SqlDataAdapter(scCommand)

					Using dtTable As New clsDbWOServiceDetails.clsDtWOServiceDetails
						sdaAdapter.Fill(dtTable)

						' Returns Nothing when the table is empty. With no WHERE or ORDER BY,
						' which row comes first is up to the server.
						If dtTable.Rows.Count > 0 Then
							drTable = CType(dtTable.Rows(0), clsDbWOServiceDetails.clsDrWOServiceDetails)
						End If
					End Using
				End Using
			End Using
		Catch exThread As ThreadAbortException
			Throw
		Catch exc As Exception
			' Throw an error back to the caller.
			Throw New ApplicationException("clsDbWOServiceDetails.GetDataRow: Error retrieving data from table ""WOServiceDetails"": " & exc.Message, exc)
		End Try

		Return drTable
	End Function

	''' <summary>
	''' Fills a <see cref="clsDbWOServiceDetails.clsDrWOServiceDetails"/> object with the first row
	''' from the table "WOServiceDetails" using a dynamic WHERE clause built
	''' using the specified parameters.
	''' </summary>
	''' <param name="scConnection">The database connection to use for the
	''' operation.</param>
	''' <param name="aspParams">An optional list of <see cref="SqlParameter"/>
	''' objects which contain the parameters for this select operation, 
	''' or no parameters to retrieve all rows.</param>
	''' <returns>A <see cref="clsDbWOServiceDetails.clsDrWOServiceDetails"/> object containing the result.</returns>
	Friend Shared Function GetDataRow( _
		ByVal scConnection As SqlConnection, _
		ByVal ParamArray aspParams() As SqlParameter) _
		As clsDbWOServiceDetails.clsDrWOServiceDetails
		' First row matching all parameters exactly, read on the caller's connection, which is
		' handled as in the overload above.
		Dim drTable As clsDbWOServiceDetails.clsDrWOServiceDetails = Nothing

		Try
			Dim alsWhere As New List(Of String)
			Dim strSQL As String
			Dim spParam As SqlParameter

			strSQL = "SELECT " & _
				"[ID], " & _
				"[WOServiceID], " & _
				"[ItemID], " & _
				"[ItemNumber], " & _
				"[ItemDescription], " & _
				"[Qty], " & _
				"[DateCreated] " & _
				"FROM [WOServiceDetails]"

			' Build a where clause using the supplied parameters.  While it could
			' cause performance issues on the database server (depending on
			' how it's implemented) if a large number of optional parameters
			' are passed, it's the simplest way to implement dynamic SQL without
			' introducting security flaws.
			For Each spParam In aspParams
				If Not spParam.ParameterName.StartsWith("@") Then
					Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
				End If

				alsWhere.Add("[" & spParam.ParameterName.Trim("@"c) & "] = " & spParam.ParameterName)
			Next

			If alsWhere.Count > 0 Then
				strSQL &= " WHERE " & Join(alsWhere.ToArray(), " AND ")
			End If

			Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
				scCommand.Parameters.AddRange(aspParams)

				Using sdaAdapter As New SqlDataAdapter(scCommand)

					Using dtTable As New clsDbWOServiceDetails.clsDtWOServiceDetails
						sdaAdapter.Fill(dtTable)

						' Only the first match is returned, and Nothing when none match; with no
						' ORDER BY the choice among several matches is up to the server.
						If dtTable.Rows.Count > 0 Then
							drTable = CType(dtTable.Rows(0), clsDbWOServiceDetails.clsDrWOServiceDetails)
						End If
					End Using
				End Using
			End Using
		Catch exThread As ThreadAbortException
			Throw
		Catch exc As Exception
			' Throw an error back to the caller.
			Throw New ApplicationException("clsDbWOServiceDetails.GetDataRow: Error retrieving data from table ""WOServiceDetails"": " & exc.Message, exc)
		End Try

		Return drTable
	End Function

	''' <summary>
	''' Fills a <see cref="clsDbWOServiceDetails.clsDrWOServiceDetails"/> object with the first row
	''' from the table "WOServiceDetails" using a dynamic WHERE clause built
	''' using the specified parameters.  All
	''' string fields will be compared using the LIKE operator, so
	''' wildcards may be specified as appropriate.
	''' </summary>
	''' <param name="scConnection">The database connection to use for the
	''' operation.</param>
	''' <param name="aspParams">An optional list of <see cref="SqlParameter"/>
	''' objects which contain the parameters for this select operation, 
	''' or no parameters to retrieve all rows.</param>
	''' <returns>A <see cref="clsDbWOServiceDetails.clsDrWOServiceDetails"/> object containing the result.</returns>
	Friend Shared Function GetDataRowLike( _
		ByVal scConnection As SqlConnection, _
		ByVal ParamArray aspParams() As SqlParameter) _
		As clsDbWOServiceDetails.clsDrWOServiceDetails
		' Same as the parameter overload of GetDataRow, except that String values are matched with
		' LIKE.
		Dim drTable As clsDbWOServiceDetails.clsDrWOServiceDetails = Nothing

		Try
			Dim alsWhere As New List(Of String)
			Dim strSQL As String
			Dim spParam As SqlParameter

			strSQL = "SELECT " & _
				"[ID], " & _
				"[WOServiceID], " & _
				"[ItemID], " & _
				"[ItemNumber], " & _
				"[ItemDescription], " & _
				"[Qty], " & _
				"[DateCreated] " & _
				"FROM [WOServiceDetails]"

			' Build a where clause using the supplied parameters.  While it could
			' cause performance issues on the database server (depending on
			' how it's implemented) if a large number of optional parameters
			' are passed, it's the simplest way to implement dynamic SQL without
			' introducting security flaws.
			For Each spParam In aspParams
				If Not spParam.ParameterName.StartsWith("@") Then
					Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
				End If

				If TypeOf spParam.Value Is String Then
					alsWhere.Add("[" & spParam.ParameterName.Trim("@"c) & "] LIKE " & spParam.ParameterName)
				Else
					alsWhere.Add("[" & spParam.ParameterName.Trim("@"c) & "] = " & spParam.ParameterName)
				End If
			Next

			If alsWhere.Count > 0 Then
				strSQL &= " WHERE " & Join(alsWhere.ToArray(), " AND ")
			End If

			Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
				scCommand.Parameters.AddRange(aspParams)

				Using sdaAdapter As New SqlDataAdapter(scCommand)

					Using dtTable As New clsDbWOServiceDetails.clsDtWOServiceDetails
						sdaAdapter.Fill(dtTable)

						' As in GetDataRow, only the first match is returned, and Nothing when no
						' row matches.
						If dtTable.Rows.Count > 0 Then
							drTable = CType(dtTable.Rows(0), clsDbWOServiceDetails.clsDrWOServiceDetails)
						End If
					End Using
				End Using
			End Using
		Catch exThread As ThreadAbortException
			Throw
		Catch exc As Exception
			' Throw an error back to the caller.
			Throw New ApplicationException("clsDbWOServiceDetails.GetDataRow: Error retrieving data from table ""WOServiceDetails"": " & exc.Message, exc)
		End Try

		Return drTable
	End Function

	''' <summary>
	''' Fills a <see cref="clsDbWOServiceDetails.clsDrWOServiceDetails"/> object with a single row
	''' from the table "WOServiceDetails" using the specified primary key
	''' value.
	''' </summary>
	''' <param name="scConnection">The database connection to use for the
	''' operation.</param>
	''' <param name="guidID">The identifier of the "WOServiceDetails" whose row is to be
	''' retrieved.</param>
	''' <returns>A <see cref="clsDbWOServiceDetails.clsDrWOServiceDetails"/> object containing the result.</returns>
	Friend Shared Function GetDataRow( _
		ByVal scConnection As SqlConnection, _
		ByVal guidID As System.Guid) _
		As clsDbWOServiceDetails.clsDrWOServiceDetails
		' Key lookup on the caller's connection; returns Nothing when no row has this ID.
		Dim drTable As clsDbWOServiceDetails.clsDrWOServiceDetails = Nothing

		Try
			Dim strSQL As String

			strSQL = "SELECT " & _
				"[ID], " & _
				"[WOServiceID], " & _
				"[ItemID], " & _
				"[ItemNumber], " & _
				"[ItemDescription], " & _
				"[Qty], " & _
				"[DateCreated] " & _
				"FROM [WOServiceDetails]" & _
				" WHERE [ID] = @ID"

			Using scCommand As SqlCommand = New SqlCommand(strSQL, _
					scConnection)
				scCommand.Parameters.AddWithValue("@ID", guidID)

				Using sdaAdapter As New SqlDataAdapter(scCommand)

					Using dtTable As New clsDbWOServiceDetails.clsDtWOServiceDetails
						sdaAdapter.Fill(dtTable)

						If dtTable.Rows.Count > 0 Then
							drTable = CType(dtTable.Rows(0), clsDbWOServiceDetails.clsDrWOServiceDetails)
						End If
					End Using
				End Using
			End Using
		Catch exThread As ThreadAbortException
			Throw
		Catch exc As Exception
			' Throw an error back to the caller.
			Throw New ApplicationException("clsDbWOServiceDetails.GetDataRow: Error retrieving data from table ""WOServiceDetails"": " & exc.Message, exc)
		End Try

		Return drTable
	End Function

	''' <summary>
	''' Fills a <see cref="clsDbWOServiceDetails.clsDtWOServiceDetails"/> with all rows from the
	''' table "WOServiceDetails" using the specified connection.
	''' </summary>
	''' <param name="scConnection">The database connection to use for the
	''' operation.</param>
	''' <returns>A <see cref="clsDbWOServiceDetails.clsDtWOServiceDetails"/> containing the results.</returns>
	Friend Shared Function GetDataTable( _
		ByVal scConnection As SqlConnection) _
		As clsDbWOServiceDetails.clsDtWOServiceDetails
		' Returns every row in server order on the caller's connection, which is handled as in
		' GetDataRow. An empty table gives an empty result, not Nothing.
		Try
			Dim strSQL As String
			strSQL = "SELECT " & _
				"[ID], " & _
				"[WOServiceID], " & _
				"[ItemID], " & _
				"[ItemNumber], " & _
				"[ItemDescription], " & _
				"[Qty], " & _
				"[DateCreated] " & _
				"FROM [WOServiceDetails]"

			Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection)

				Using sdaAdapter As New SqlDataAdapter(scCommand)
					GetDataTable = New clsDbWOServiceDetails.clsDtWOServiceDetails
					sdaAdapter.Fill(GetDataTable)
				End Using
			End Using
		Catch exThread As ThreadAbortException
			Throw
		Catch exc As Exception
			' Throw an error back to the caller.
			Throw New ApplicationException("clsDbWOServiceDetails.GetDataTable: Error retrieving data from table ""WOServiceDetails"": " & exc.Message, exc)
		End Try
	End Function

	''' <summary>
	''' Fills a <see cref="clsDbWOServiceDetails.clsDtWOServiceDetails"/> with all rows from the
	''' table "WOServiceDetails" using the specified connection and
	''' sort expression.
	''' </summary>
	''' <param name="strOrderBy">The sort expression for ordering the results</param>
	''' <param name="scConnection">The database connection to use for the
	''' operation.</param>
	''' <returns>A <see cref="clsDbWOServiceDetails.clsDtWOServiceDetails"/> containing the results.</returns>
	Friend Shared Function GetDataTableSort( _
		ByVal strOrderBy As String, _
		ByVal scConnection As SqlConnection) _
		As clsDbWOServiceDetails.clsDtWOServiceDetails
		' Same as GetDataTable with the validated sort appended; an empty or invalid expression
		' throws before the query runs.
		Try
			Dim strSQL As String
			strSQL = "SELECT " & _
				"[ID], " & _
				"[WOServiceID], " & _
				"[ItemID], " & _
				"[ItemNumber], " & _
				"[ItemDescription], " & _
				"[Qty], " & _
				"[DateCreated] " & _
				"FROM [WOServiceDetails]" & _
				" ORDER BY " & BuildOrderBy(strOrderBy)

			Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection)

				Using sdaAdapter As New SqlDataAdapter(scCommand)
					GetDataTableSort = New clsDbWOServiceDetails.clsDtWOServiceDetails
					sdaAdapter.Fill(GetDataTableSort)
				End Using
			End Using
		Catch exThread As ThreadAbortException
			Throw
		Catch exc As Exception
			' Throw an error back to the caller.
			Throw New ApplicationException("clsDbWOServiceDetails.GetDataTable: Error retrieving data from table ""WOServiceDetails"": " & exc.Message, exc)
		End Try
	End Function

	''' <summary>
	''' Sort whitelist. It mirrors the columns every SELECT in this class returns, so a column added
	''' to the queries must also be added here before it can be sorted on.
	''' </summary>
	Private Shared ReadOnly m_astrSortColumns() As String = { _
		"ID", "WOServiceID", "ItemID", "ItemNumber", "ItemDescription", "Qty", "DateCreated"}

	''' <summary>
	''' Turns a caller's sort expression into ORDER BY text. Only comma-separated terms are
	''' accepted, each a known column name with an optional ASC or DESC. For example
	''' "WOServiceDetails.[qty] desc, ItemNumber" becomes "[Qty] DESC, [ItemNumber]". Anything else
	''' throws ArgumentException, which every caller here wraps in an ApplicationException.
	''' </summary>
	Private Shared Function BuildOrderBy(ByVal strOrderBy As String) As String
		Dim alsTerms As New List(Of String)

		' Nothing is read as an empty string, which splits into one empty term and is rejected
		' below, so every Sort overload needs at least one column. A trailing comma, as in "Qty,",
		' likewise leaves an empty term and throws.
		For Each strTerm As String In If(strOrderBy, String.Empty).Split(","c)
			Dim astrParts() As String = strTerm.Trim().Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
			' Zero tokens means an empty term, and three or more, as in "Qty DESC X", cannot be a
			' column plus a direction. Spaces and tabs both separate tokens, so a column name
			' holding a space can never be given here.
			If astrParts.Length < 1 OrElse astrParts.Length > 2 Then
				Throw New ArgumentException("Invalid sort expression: " & strOrderBy)
			End If

			Dim strColumn As String = astrParts(0)
			' At most one table prefix is removed, compared without regard to case. Any other
			' qualifier stays on the name and then fails the column lookup.
			For Each strPrefix As String In New String() {"[WOServiceDetails].", "WOServiceDetails."}
				If strColumn.StartsWith(strPrefix, StringComparison.OrdinalIgnoreCase) Then
					strColumn = strColumn.Substring(strPrefix.Length)
					Exit For
				End If
			Next
			' Brackets are stripped after the prefix, so "Qty", "[Qty]" and
			' "[WOServiceDetails].[Qty]" all reach the lookup as the same name.
			If strColumn.Length >= 2 AndAlso strColumn.StartsWith("[") AndAlso strColumn.EndsWith("]") Then
				strColumn = strColumn.Substring(1, strColumn.Length - 2)
			End If

			Dim strName As String = strColumn
			' The lookup ignores case, so "qty" is accepted; the whitelist spelling is what gets
			' written out.
			Dim strMatch As String = Array.Find(m_astrSortColumns, Function(s) String.Equals(s, strName, StringComparison.OrdinalIgnoreCase))
			If strMatch Is Nothing Then
				Throw New ArgumentException("Invalid sort column: " & astrParts(0))
			End If

			' The SQL is built from the whitelist entry, never from the caller's text, so only the
			' names in m_astrSortColumns and the words ASC or DESC reach the ORDER BY clause. A
			' term without a direction is left to the server default, which is ascending.
			Dim strTermSql As String = "[" & strMatch & "]"
			If astrParts.Length = 2 Then
				If String.Equals(astrParts(1), "ASC", StringComparison.OrdinalIgnoreCase) Then
					strTermSql &= " ASC"
				ElseIf String.Equals(astrParts(1), "DESC", StringComparison.OrdinalIgnoreCase) Then
					strTermSql &= " DESC"
				Else
					Throw New ArgumentException("Invalid sort direction: " & astrParts(1))
				End If
			End If

			alsTerms.Add(strTermSql)
		Next

		Return String.Join(", ", alsTerms.ToArray())
	End Function

End Class
