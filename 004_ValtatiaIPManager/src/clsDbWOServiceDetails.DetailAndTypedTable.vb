' Reads, filters, sorts and deletes rows of the WOServiceDetails table through ADO.NET, returning
' them in the typed dataset clsDsWOServiceDetails or a plain DataTable, and defines the typed
' table class for those rows. The filtered readers turn each SqlParameter's name, minus its
' leading @, into a column condition joined with AND, so callers must name parameters after
' columns. The sorted readers then append an ORDER BY that BuildUnqualifiedOrderBy builds from a
' fixed column list. Most methods run on the caller's connection and transaction, while one Delete
' overload and GetWorkOrderDetail open their own connection from g_strConnectionString.
Imports System.Threading
Imports System.Data.SqlClient

Partial Friend NotInheritable Class clsDbWOServiceDetails

#Region "    Methods - Public"

#Region "        GetDataSet"
	''' <summary>
	''' Returns the rows matching every parameter by equality, sorted by strOrderBy. The WHERE
	''' clause comes from parameter names, so a call with no parameters returns the whole table in
	''' the requested order.
	''' </summary>
	Friend Shared Function GetDataSetSort(ByVal strOrderBy As String, ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction, ByVal ParamArray aspParams As SqlClient.SqlParameter()) As clsDsWOServiceDetails
		Try
			'First we initialize the sql statement.
			Dim strSqlStatement As String, aryWhere As New System.Collections.Generic.List(Of String)

			'Here we define the SQL select statement to retrieve data.
			strSqlStatement = "SELECT [ID], [WOServiceID], [ItemID], [ItemNumber], [ItemDescription], [Qty], [DateCreated] FROM [WOServiceDetails]"

			'Here if any parameters have been provided then we add the parameter declaration to the where clause.
			For Each pParam In aspParams
				' The column name is taken from the parameter name, so a missing @ would produce a
				' condition such as "[ID] = ID" that compares the column with itself.
				If pParam.ParameterName.StartsWith("@") = False Then
					Throw New ApplicationException("Parameter name missing leading '@'. " & "Parameter: " & pParam.ParameterName)
				End If
				' Trimming the @ gives the column, e.g. "@WOServiceID" becomes "[WOServiceID] =
				' @WOServiceID". The same parameter object is then bound to the command, so name
				' and value stay paired.
				aryWhere.Add("[" & pParam.ParameterName.Trim(New Char() {"@"c}) & "] = " & pParam.ParameterName)
			Next

			'If a where clause is used, then here we add the conditions to the sql statement.
			If aryWhere.Count > 0 Then
				' Conditions are ANDed, so two parameters such as @WOServiceID and @ItemID yield
				' "WHERE [WOServiceID] = @WOServiceID AND [ItemID] = @ItemID".
				strSqlStatement = strSqlStatement & " WHERE " & Join(aryWhere.ToArray, " AND ")
			End If

			' BuildUnqualifiedOrderBy throws ArgumentException on an empty or invalid sort. The catch below
			' wraps it in ApplicationException, so the sorted variants always need a valid order.
			strSqlStatement = strSqlStatement & " ORDER BY " & BuildUnqualifiedOrderBy(strOrderBy)

			'Here we create an instance of the SqlCommand class.
			Using scCommand As New SqlClient.SqlCommand(strSqlStatement, scConnection, stTransaction)


				'Here we append the sql parameters to the command object.
				scCommand.Parameters.AddRange(aspParams)

				'Here we create an instance of the SqlDataAdapter class.
				Using sdaAdapter As New SqlClient.SqlDataAdapter(scCommand)

					' Assigning the function name sets the return value. Fill creates or fills the
					' dataset table named WOServiceDetails with the selected rows.
					GetDataSetSort = New clsDsWOServiceDetails

					'Here we fill the data table.
					sdaAdapter.Fill(GetDataSetSort, "WOServiceDetails")
				End Using
			End Using
		Catch exThread As ThreadAbortException
			' ThreadAbortException is rethrown unchanged so that aborting a thread is not turned
			' into an ordinary ApplicationException by the next handler.
			Throw

		Catch ex As Exception
			' The original exception is kept as InnerException, and its message is also copied
			' into the new message for callers that only log Message.
			Throw New ApplicationException("clsDbWOServiceDetails.GetDataSet: Error retrieving data from table ""WOServiceDetails"": " & ex.Message, ex)
		End Try

	End Function

	Friend Shared Function GetDataSetLike(ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction, ByVal ParamArray aspParams As SqlClient.SqlParameter()) As clsDsWOServiceDetails
		Try
			Dim strSqlStatement As String
			Dim pParam As SqlClient.SqlParameter, aryWhere As New System.Collections.Generic.List(Of String)

			strSqlStatement = "SELECT [ID], [WOServiceID], [ItemID], [ItemNumber], [ItemDescription], [Qty], [DateCreated] FROM [WOServiceDetails]"

			For Each pParam In aspParams
				If pParam.ParameterName.StartsWith("@") = False Then
					Throw New ApplicationException("Parameter name missing leading '@'. " & "Parameter: " & pParam.ParameterName)
				End If
				' The LIKE or equality choice depends on the runtime type of Value. A Guid, number
				' or date uses "=", and a value with no % or _ behaves like an equality match
				' under LIKE.
				If TypeOf (pParam.Value) Is [String] Then
					aryWhere.Add("[" & pParam.ParameterName.Trim(New Char() {"@"c}) & "] LIKE " & pParam.ParameterName)
				Else
					aryWhere.Add("[" & pParam.ParameterName.Trim(New Char() {"@"c}) & "] = " & pParam.ParameterName)
				End If
			Next

			If aryWhere.Count > 0 Then
				strSqlStatement = strSqlStatement & " WHERE " & Join(aryWhere.ToArray, " AND ")
			End If

			Using scCommand As New SqlClient.SqlCommand(strSqlStatement, scConnection, stTransaction)

				scCommand.Parameters.AddRange(aspParams)

				Using sdaAdapter As New SqlClient.SqlDataAdapter(scCommand)
					GetDataSetLike = New clsDsWOServiceDetails
					sdaAdapter.Fill(GetDataSetLike, "WOServiceDetails")
				End Using
			End Using
		Catch exThread As ThreadAbortException
			Throw

		Catch ex As Exception
			Throw New ApplicationException("clsDbWOServiceDetails.GetDataSet: Error retrieving data from table ""WOServiceDetails"": " & ex.Message, ex)
		End Try

	End Function

	''' <summary>
	''' Combines the LIKE filtering of GetDataSetLike with the validated ORDER BY of GetDataSetSort.
	''' An invalid or empty sort fails before the command is built or run.
	''' </summary>
	Friend Shared Function GetDataSetLikeSort(ByVal strOrderBy As String, ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction, ByVal ParamArray aspParams As SqlClient.SqlParameter()) As clsDsWOServiceDetails
		Try
			Dim strSqlStatement As String
			Dim pParam As SqlClient.SqlParameter, aryWhere As New System.Collections.Generic.List(Of String)

			strSqlStatement = "SELECT [ID], [WOServiceID], [ItemID], [ItemNumber], [ItemDescription], [Qty], [DateCreated] FROM [WOServiceDetails]"

			For Each pParam In aspParams
				If pParam.ParameterName.StartsWith("@") = False Then
					Throw New ApplicationException("Parameter name missing leading '@'. " & "Parameter: " & pParam.ParameterName)
				End If
				If TypeOf (pParam.Value) Is [String] Then
					aryWhere.Add("[" & pParam.ParameterName.Trim(New Char() {"@"c}) & "] LIKE " & pParam.ParameterName)
				Else
					aryWhere.Add("[" & pParam.ParameterName.Trim(New Char() {"@"c}) & "] = " & pParam.ParameterName)
				End If
			Next

			If aryWhere.Count > 0 Then
				strSqlStatement = strSqlStatement & " WHERE " & Join(aryWhere.ToArray, " AND ")
			End If

			' ORDER BY must follow the WHERE clause, which is why the sort text is appended only
			' after the conditions are joined.
			strSqlStatement = strSqlStatement & " ORDER BY " & BuildUnqualifiedOrderBy(strOrderBy)

			Using scCommand As New SqlClient.SqlCommand(strSqlStatement, scConnection, stTransaction)

				scCommand.Parameters.AddRange(aspParams)

				Using sdaAdapter As New SqlClient.SqlDataAdapter(scCommand)
					GetDataSetLikeSort = New clsDsWOServiceDetails
					sdaAdapter.Fill(GetDataSetLikeSort, "WOServiceDetails")
				End Using
			End Using

		Catch exThread As ThreadAbortException
			Throw

		Catch ex As Exception
			Throw New ApplicationException("clsDbWOServiceDetails.GetDataSet: Error retrieving data from table ""WOServiceDetails"": " & ex.Message, ex)
		End Try

	End Function

	''' <summary>
	''' Fetches the rows whose ID equals guidID. An unknown ID yields an empty WOServiceDetails
	''' table, not an error.
	''' </summary>
	Friend Shared Function GetDataSet(ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction, _
	  ByVal guidID As System.Guid) As clsDsWOServiceDetails
		Try
			Dim strSqlStatement As String

			strSqlStatement = "SELECT [ID], [WOServiceID], [ItemID], [ItemNumber], [ItemDescription], [Qty], [DateCreated] FROM [WOServiceDetails] WHERE [ID] = @ID"

			Using cSqlCommand As New SqlClient.SqlCommand(strSqlStatement, scConnection, stTransaction)


				' AddWithValue infers the parameter type from the Guid, so @ID is sent as a
				' uniqueidentifier.
				cSqlCommand.Parameters.AddWithValue("@ID", guidID)

				Using sdaAdapter As New SqlClient.SqlDataAdapter(cSqlCommand)

					GetDataSet = New clsDsWOServiceDetails
					sdaAdapter.Fill(GetDataSet, "WOServiceDetails")
				End Using

			End Using

		Catch exThread As ThreadAbortException
			Throw

		Catch ex As Exception
			Throw New ApplicationException("clsDbWOServiceDetails.GetDataSet: Error retrieving data from table ""WOServiceDetails"": " & ex.Message, ex)
		End Try

	End Function

	''' <summary>
	''' Validates a caller's sort text against the seven selected columns and rebuilds it from known
	''' pieces, so only whitelisted column names and ASC or DESC reach the SQL. For example, "
	''' itemnumber desc, [Qty]" becomes "[ItemNumber] DESC, [Qty]".
	''' </summary>
	Private Shared Function BuildUnqualifiedOrderBy(ByVal strOrderBy As String) As String
		Dim aryColumns As String() = {"ID", "WOServiceID", "ItemID", "ItemNumber", "ItemDescription", "Qty", "DateCreated"}
		Dim aryTerms As New System.Collections.Generic.List(Of String)

		' A Nothing or whitespace-only sort is rejected rather than producing a dangling "ORDER
		' BY".
		If strOrderBy Is Nothing OrElse strOrderBy.Trim().Length = 0 Then
			Throw New ArgumentException("Order by clause is empty.")
		End If

		' Terms are split on commas, so a trailing comma as in "Qty," yields an empty term that
		' fails the part count check below.
		For Each strTerm As String In strOrderBy.Split(","c)
			Dim aryParts As String() = strTerm.Trim().Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
			' Each term must be a column alone or a column plus one direction word, split on
			' spaces or tabs. "Qty DESC extra" has three parts and is rejected.
			If aryParts.Length < 1 OrElse aryParts.Length > 2 Then
				Throw New ArgumentException("Invalid order by term: " & strTerm)
			End If

			' Surrounding brackets are stripped so that "[Qty]" and "Qty" are both accepted.
			Dim strName As String = aryParts(0).Trim(New Char() {"["c, "]"c})
			Dim strColumn As String = Nothing
			For Each strCandidate As String In aryColumns
				If String.Equals(strCandidate, strName, StringComparison.OrdinalIgnoreCase) Then
					' The list's own spelling is used, not the caller's text, so "itemnumber" is
					' emitted as "[ItemNumber]".
					strColumn = strCandidate
					Exit For
				End If
			Next
			If strColumn Is Nothing Then
				Throw New ArgumentException("Invalid order by column: " & aryParts(0))
			End If

			' With no direction word, the term is emitted bare and the server's default ascending
			' order applies.
			Dim strDirection As String = String.Empty
			If aryParts.Length = 2 Then
				If String.Equals(aryParts(1), "ASC", StringComparison.OrdinalIgnoreCase) Then
					strDirection = " ASC"
				ElseIf String.Equals(aryParts(1), "DESC", StringComparison.OrdinalIgnoreCase) Then
					strDirection = " DESC"
				Else
					Throw New ArgumentException("Invalid order by direction: " & aryParts(1))
				End If
			End If

			aryTerms.Add("[" & strColumn & "]" & strDirection)
		Next

		Return Join(aryTerms.ToArray, ", ")
	End Function
#End Region

#Region "        GetRecord"
	''' <summary>
	''' Runs the same ID query as GetDataSet on the caller's connection and transaction. Only the
	''' method name in the error message differs.
	''' </summary>
	Friend Shared Function GetRecord(ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction, _
	  ByVal guidID As System.Guid) As clsDsWOServiceDetails
		Try
			Dim strSqlStatement As String

			strSqlStatement = "SELECT [ID], [WOServiceID], [ItemID], [ItemNumber], [ItemDescription], [Qty], [DateCreated] FROM [WOServiceDetails] WHERE [ID] = @ID"

			Using cSqlCommand As New SqlClient.SqlCommand(strSqlStatement, scConnection, stTransaction)

				cSqlCommand.Parameters.AddWithValue("@ID", guidID)

				Using sdaAdapter As New SqlClient.SqlDataAdapter(cSqlCommand)

					GetRecord = New clsDsWOServiceDetails
					sdaAdapter.Fill(GetRecord, "WOServiceDetails")
				End Using

			End Using

		Catch exThread As ThreadAbortException
			Throw

		Catch ex As Exception
			Throw New ApplicationException("clsDbWOServiceDetails.GetRecord: Error retrieving data from table ""WOServiceDetails"": " & ex.Message, ex)
		End Try

	End Function

	''' <summary>
	''' Filters by equality on every supplied parameter, without sorting. Each parameter name must
	''' start with @ and match a column, and no parameters returns all rows.
	''' </summary>
	Friend Shared Function GetRecord(ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction, ByVal ParamArray aspParams As SqlClient.SqlParameter()) As clsDsWOServiceDetails
		Try
			'First we initialize the sql statement.
			Dim strSqlStatement As String, aryWhere As New System.Collections.Generic.List(Of String)

			'Here we define the SQL select statement to retrieve data.
			strSqlStatement = "SELECT [ID], [WOServiceID], [ItemID], [ItemNumber], [ItemDescription], [Qty], [DateCreated] FROM [WOServiceDetails]"

			'Here if any parameters have been provided then we add the parameter declaration to the where clause.
			For Each pParam In aspParams
				If pParam.ParameterName.StartsWith("@") = False Then
					Throw New ApplicationException("Parameter name missing leading '@'. " & "Parameter: " & pParam.ParameterName)
				End If
				aryWhere.Add("[" & pParam.ParameterName.Trim(New Char() {"@"c}) & "] = " & pParam.ParameterName)
			Next

			'If a where clause is used, then here we add the conditions to the sql statement.
			If aryWhere.Count > 0 Then
				strSqlStatement = strSqlStatement & " WHERE " & Join(aryWhere.ToArray, " AND ")
			End If

			'Here we create an instance of the SqlCommand class.
			Using scCommand As New SqlClient.SqlCommand(strSqlStatement, scConnection, stTransaction)

				'Here we append the sql parameters to the command object.
				scCommand.Parameters.AddRange(aspParams)

				'Here we create an instance of the SqlDataAdapter class.
				Using sdaAdapter As New SqlClient.SqlDataAdapter(scCommand)

					GetRecord = New clsDsWOServiceDetails

					'Here we fill the data table.
					sdaAdapter.Fill(GetRecord, "WOServiceDetails")
				End Using
			End Using

		Catch exThread As ThreadAbortException
			Throw

		Catch ex As Exception
			Throw New ApplicationException("clsDbWOServiceDetails.GetRecord: Error retrieving data from table ""WOServiceDetails"": " & ex.Message, ex)
		End Try

	End Function

	''' <summary>
	''' LIKE filtering for String values and equality for other values, as in GetDataSetLike,
	''' without sorting.
	''' </summary>
	Friend Shared Function GetRecordLike(ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction, ByVal ParamArray aspParams As SqlClient.SqlParameter()) As clsDsWOServiceDetails
		Try
			Dim strSqlStatement As String
			Dim pParam As SqlClient.SqlParameter, aryWhere As New System.Collections.Generic.List(Of String)

			strSqlStatement = "SELECT [ID], [WOServiceID], [ItemID], [ItemNumber], [ItemDescription], [Qty], [DateCreated] FROM [WOServiceDetails]"

			For Each pParam In aspParams
				If pParam.ParameterName.StartsWith("@") = False Then
					Throw New ApplicationException("Parameter name missing leading '@'. " & "Parameter: " & pParam.ParameterName)
				End If
				If TypeOf (pParam.Value) Is [String] Then
					aryWhere.Add("[" & pParam.ParameterName.Trim(New Char() {"@"c}) & "] LIKE " & pParam.ParameterName)
				Else
					aryWhere.Add("[" & pParam.ParameterName.Trim(New Char() {"@"c}) & "] = " & pParam.ParameterName)
				End If
			Next

			If aryWhere.Count > 0 Then
				strSqlStatement = strSqlStatement & " WHERE " & Join(aryWhere.ToArray, " AND ")
			End If

			Using scCommand As New SqlClient.SqlCommand(strSqlStatement, scConnection, stTransaction)

				scCommand.Parameters.AddRange(aspParams)

				Using sdaAdapter As New SqlClient.SqlDataAdapter(scCommand)
					GetRecordLike = New clsDsWOServiceDetails
					sdaAdapter.Fill(GetRecordLike, "WOServiceDetails")
				End Using
			End Using
		Catch exThread As ThreadAbortException
			Throw

		Catch ex As Exception
			Throw New ApplicationException("clsDbWOServiceDetails.GetRecord: Error retrieving data from table ""WOServiceDetails"": " & ex.Message, ex)
		End Try

	End Function

#End Region

#Region "        Delete"
	''' <summary>
	''' Deletes by ID on a connection it opens itself from g_strConnectionString, outside any caller
	''' transaction, so the delete commits on its own. A missing ID affects zero rows, and
	''' ExecuteNonQuery's count is ignored, so no error is raised.
	''' </summary>
	Friend Shared Sub Delete(ByVal guidID As System.Guid)

		Dim strSqlStatement As String

		Try
			strSqlStatement = "DELETE FROM [WOServiceDetails] WHERE [ID] = @ID"

			Using scSqlConnection As New SqlConnection(g_strConnectionString)

				'Open the database connection.
				scSqlConnection.Open()

				Using scCommand As New SqlCommand(strSqlStatement, scSqlConnection)

					scCommand.Parameters.AddWithValue("@ID", guidID)

					'Execute the SQL command 
					scCommand.ExecuteNonQuery()
				End Using

				scSqlConnection.Close()
			End Using

		Catch exThread As ThreadAbortException
			Throw

		Catch ex As Exception
			Throw New ApplicationException("clsDbWOServiceDetails.Delete: Error deleting data from table ""WOServiceDetails"": " & ex.Message, ex)
		End Try

	End Sub

	''' <summary>
	''' Uses the caller's connection, which must already be open. No transaction is attached, so
	''' SqlClient rejects the command if that connection has a pending local transaction, and the
	''' overload below must be used instead.
	''' </summary>
	Friend Shared Sub Delete(ByVal scConnection As SqlClient.SqlConnection, ByVal guidID As System.Guid)
		Try
			Dim strSqlStatement As String

			strSqlStatement = "DELETE FROM [WOServiceDetails] WHERE [ID] = @ID"

			Using scDeleteCommand As New SqlClient.SqlCommand(strSqlStatement, scConnection)


				scDeleteCommand.Parameters.AddWithValue("@ID", guidID)


				scDeleteCommand.ExecuteNonQuery()

			End Using
		Catch exThread As ThreadAbortException
			Throw

		Catch ex As Exception
			Throw New ApplicationException("clsDbWOServiceDetails.Delete: Error deleting data from table ""WOServiceDetails"": " & ex.Message, ex)
		End Try

	End Sub

	''' <summary>
	''' Runs inside the caller's transaction, so the deletion is committed or rolled back together
	''' with the caller's other work.
	''' </summary>
	Friend Shared Sub Delete(ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction, ByVal guidID As System.Guid)
		Try
			Dim strSqlStatement As String

			strSqlStatement = "DELETE FROM [WOServiceDetails] WHERE [ID] = @ID"

			Using scDeleteCommand As New SqlClient.SqlCommand(strSqlStatement, scConnection, stTransaction)

				scDeleteCommand.Parameters.AddWithValue("@ID", guidID)
				scDeleteCommand.ExecuteNonQuery()
			End Using
		Catch exThread As ThreadAbortException
			Throw

		Catch ex As Exception
			Throw New ApplicationException("clsDbWOServiceDetails.Delete: Error deleting data from table ""WOServiceDetails"": " & ex.Message, ex)
		End Try
	End Sub
#End Region

#Region "            GetWorkOrderDetail"
	''' <summary>
	''' Returns one work order's detail rows with their service code, by joining each detail row to
	''' its WOServices row through WOServiceID. The result is a plain DataTable because its columns
	''' (ID, ServiceCode, WorkOrderID, ItemNumber, ItemDescription, Qty) differ from the typed
	''' table's.
	''' </summary>
	Friend Shared Function GetWorkOrderDetail(ByVal guidWorkOrderID As Object) As DataTable
		Try
			Dim strSqlStatement As String
			strSqlStatement = "SELECT wosd.[ID], wos.[ServiceCode], wos.[WorkOrderID], wosd.[ItemNumber], wosd.[ItemDescription], wosd.[Qty] "
			strSqlStatement &= " FROM [WOServiceDetails] AS wosd"
			strSqlStatement &= " INNER JOIN [WOServices] AS wos ON wosd.WOServiceID = wos.[ID]"
			strSqlStatement &= " WHERE wos.[WorkOrderID]=@WorkOrderID"
			' Sorting by ItemNumber and then ItemDescription gives a stable listing when several
			' services of the order share an item number.
			strSqlStatement &= " ORDER BY wosd.[ItemNumber], wosd.[ItemDescription]"

			Using scConnection As New SqlConnection(g_strConnectionString)
				scConnection.Open()

				Using scCommand As New SqlCommand(strSqlStatement, scConnection)
					' guidWorkOrderID is passed as Object, and the SqlParameter constructor infers
					' the SQL type from the value's runtime type.
					scCommand.Parameters.Add(New SqlParameter("@WorkOrderID", guidWorkOrderID))

					Using sdaAdapter As New SqlDataAdapter(scCommand)

						' The table is named WOServiceDetails, so it can be identified that way if
						' added to a DataSet. Fill creates its columns from the query's result
						' set.
						GetWorkOrderDetail = New DataTable("WOServiceDetails")
						sdaAdapter.Fill(GetWorkOrderDetail)
					End Using
				End Using

				scConnection.Close()
			End Using

		Catch ex As Exception
			Throw New ApplicationException("clsDbWOServiceDetails.GetWorkOrderDetail: Error retrieving data from table ""WorkOrderDetails"": " & ex.Message, ex)
		End Try
	End Function
#End Region

#End Region

#Region "  Typed Table Classes"

	Partial Friend Class clsDtWOServiceDetails
		Inherits Global.System.Data.TypedTableBase(Of clsDrWOServiceDetails)

		''' <summary>
		''' Creates an empty table named WOServiceDetails. InitClass runs between BeginInit and
		''' EndInit, so the table is in initialization mode while it runs.
		''' </summary>
		Public Sub New()
			MyBase.New()
			Me.TableName = "WOServiceDetails"
			Me.BeginInit()
			Me.InitClass()
			Me.EndInit()
		End Sub

		''' <summary>
		''' Copies naming and capacity settings from an existing table. CaseSensitive, Locale and
		''' Namespace are set only where the source differs from its DataSet, so otherwise they keep
		''' the values that follow the dataset this table joins. The source table must belong to a
		''' DataSet, or reading table.DataSet fails.
		''' </summary>
		Friend Sub New(ByVal table As Global.System.Data.DataTable)
			MyBase.New()
			Me.TableName = table.TableName
			If (table.CaseSensitive <> table.DataSet.CaseSensitive) Then
				Me.CaseSensitive = table.CaseSensitive
			End If
			If (table.Locale.ToString <> table.DataSet.Locale.ToString) Then
				Me.Locale = table.Locale
			End If
			If (table.Namespace <> table.DataSet.Namespace) Then
				Me.Namespace = table.Namespace
			End If
			Me.Prefix = table.Prefix
			Me.MinimumCapacity = table.MinimumCapacity
		End Sub

		''' <summary>
		''' Restores a serialized table through the base constructor, and only then calls InitVars,
		''' so InitVars runs against the restored columns.
		''' </summary>
		Protected Sub New(ByVal info As Global.System.Runtime.Serialization.SerializationInfo, ByVal context As Global.System.Runtime.Serialization.StreamingContext)
			MyBase.New(info, context)
			Me.InitVars()
		End Sub

		''' <summary>
		''' Each column property returns a stored DataColumn field, giving typed code direct access
		''' to the column objects without lookup by name.
		''' </summary>
		Public ReadOnly Property IDColumn() As Global.System.Data.DataColumn
			Get
				Return Me.m_dcID
			End Get
		End Property

		Public ReadOnly Property WOServiceIDColumn() As Global.System.Data.DataColumn
			Get
				Return Me.m_dcWOServiceID
			End Get
		End Property

		Public ReadOnly Property ItemIDColumn() As Global.System.Data.DataColumn
			Get
				Return Me.m_dcItemID
			End Get
		End Property

		Public ReadOnly Property ItemNumberColumn() As Global.System.Data.DataColumn
			Get
				Return Me.m_dcItemNumber
			End Get
		End Property

		Public ReadOnly Property ItemDescriptionColumn() As Global.System.Data.DataColumn
			Get
				Return Me.m_dcItemDescription
			End Get
		End Property

		Public ReadOnly Property QtyColumn() As Global.System.Data.DataColumn
			Get
				Return Me.m_dcQty
			End Get
		End Property

		Public ReadOnly Property DateCreatedColumn() As Global.System.Data.DataColumn
			Get
				Return Me.m_dcDateCreated
			End Get
		End Property

		''' <summary>
		''' Mirrors Rows.Count, so it includes rows marked deleted but not yet removed by
		''' AcceptChanges.
		''' </summary>
		Public ReadOnly Property Count() As Integer
			Get
				Return Me.Rows.Count
			End Get
		End Property

		''' <summary>
		''' Casts the row at the index to the typed row class. A bad index throws
		''' IndexOutOfRangeException, and a row of another type throws InvalidCastException.
		''' </summary>
		Public Default ReadOnly Property Item(ByVal index As Integer) As clsDrWOServiceDetails
			Get
				Return CType(Me.Rows(index), clsDrWOServiceDetails)
			End Get
		End Property

		''' <summary>
		''' The row must have been created by this table and not already added.
		''' DataRowCollection.Add throws ArgumentException for a row that belongs to another table
		''' or is already in this one.
		''' </summary>
		Public Overloads Sub AddWOServiceDetailsRow(ByVal row As clsDrWOServiceDetails)
			Me.Rows.Add(row)
		End Sub

	End Class

#End Region

End Class
