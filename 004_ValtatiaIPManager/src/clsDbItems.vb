Option Explicit On
Option Strict On

Imports System.Data.SqlClient

''' <summary>
''' Data access for table [Items]. Every method wraps a failure in an ApplicationException whose
''' message names the method and whose InnerException holds the original error. Overloads without a
''' connection open and close their own connection from mdlDeclaration.g_strConnectionString. The
''' others use the caller's connection and, where given, the caller's transaction.
''' </summary>
Friend NotInheritable Class clsDbItems

	' Columns of [Items] that a sort expression may refer to
	Private Shared ReadOnly m_astrSortColumns() As String = {"ID", "ItemGroup", "ItemNumber", "ItemDescription", "BasePrice", "Price"}

	''' <summary>Rebuilds a comma-delimited sort expression from the columns of [Items] and ASC/DESC directions.</summary>
	''' <param name="strOrderBy">A comma-delimited string of columns and direction to sort by.</param>
	''' <returns>The sort expression with bracketed column names.</returns>
	''' <exception cref="T:System.ApplicationException">The expression names an unknown column or direction.</exception>
	Private Shared Function BuildOrderBy(ByVal strOrderBy As String) As String
		' Every term is rebuilt from m_astrSortColumns, so only names in that list and the words
		' ASC or DESC ever reach the ORDER BY text. Example: " itemnumber desc,[Price]" becomes
		' "[ItemNumber] DESC, [Price] ASC".
		Dim alstTerms As List(Of String) = New List(Of String)
		If strOrderBy IsNot Nothing Then
			For Each strTerm As String In strOrderBy.Split(","c)
				' Terms are split on space, tab, CR and LF, and empty entries are dropped, so any
				' run of whitespace separates the column from its direction.
				Dim astrParts() As String = strTerm.Split(New Char() {" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
				' An empty term throws here. That covers "Price,,ID", a trailing comma, "" and
				' whitespace-only input. A third word in a term also throws.
				If astrParts.Length = 0 OrElse astrParts.Length > 2 Then
					Throw New ApplicationException("Invalid sort expression: " & strOrderBy)
				End If
				Dim strColumn As String = astrParts(0)
				' Only a bracket pair around at least one character is stripped. "[]" is left as
				' it is and then fails the lookup. Inner brackets are kept, so "[[Price]]" becomes
				' "[Price]" and also fails.
				If strColumn.Length > 2 AndAlso strColumn.StartsWith("[") AndAlso strColumn.EndsWith("]") Then
					strColumn = strColumn.Substring(1, strColumn.Length - 2)
				End If
				Dim intIndex As Integer = Array.FindIndex(m_astrSortColumns, Function(strName As String) String.Equals(strName, strColumn, StringComparison.OrdinalIgnoreCase))
				If intIndex < 0 Then
					' The message shows the caller's text with any brackets still on it, not the
					' stripped name.
					Throw New ApplicationException("Invalid sort column: " & astrParts(0))
				End If
				' A term with no direction gets ASC, so every rebuilt term states its direction.
				Dim strDirection As String = "ASC"
				If astrParts.Length = 2 Then
					If String.Equals(astrParts(1), "DESC", StringComparison.OrdinalIgnoreCase) Then
						strDirection = "DESC"
					ElseIf Not String.Equals(astrParts(1), "ASC", StringComparison.OrdinalIgnoreCase) Then
						Throw New ApplicationException("Invalid sort direction: " & astrParts(1))
					End If
				End If
				' The column name is written with the spelling from m_astrSortColumns, not the
				' caller's. The lookup ignores case, so "price" and "PRICE" both become "[Price]".
				alstTerms.Add("[" & m_astrSortColumns(intIndex) & "] " & strDirection)
			Next
		End If
		' Only Nothing reaches this point with no terms, because it skips the loop. Any other
		' input with no terms has already thrown inside the loop.
		If alstTerms.Count = 0 Then
			Throw New ApplicationException("Invalid sort expression: " & strOrderBy)
		End If
		Return String.Join(", ", alstTerms.ToArray())
	End Function

#Region "Filling DataSets and DataTables"

	''' <summary>Extracts a list of items sorted in ascending item number.</summary>
	''' <returns>A <see cref="System.Data.DataTable">DataTable</see> with the results.</returns>
    ''' <remarks>Returned columns are: ID, ItemNumber, ItemDescription, BasePrice, Price</remarks>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception> 
	Friend Shared Function GetItemList() As DataTable

		' The result is an untyped DataTable named "Items" without the ItemGroup column, so its
		' rows are not clsDrItems.
		Dim dtResults As DataTable

		Try
            Dim strSQL As String
            ' SQL Server sorts NULL lowest, so items with no number come first.
            strSQL = "SELECT [ID], [ItemNumber], [ItemDescription], [BasePrice], [Price] " & _
                     "FROM [Items] " & _
                     "ORDER BY [ItemNumber]"
            Using SqlConnection As SqlConnection = New SqlConnection(mdlDeclaration.g_strConnectionString)
                SqlConnection.Open()
                Using sqlCommand As SqlCommand = New SqlCommand(strSQL, SqlConnection)
                    Using adpAdapter As SqlDataAdapter = New SqlDataAdapter(sqlCommand)
                        dtResults = New DataTable("Items")
                        adpAdapter.Fill(dtResults)
                    End Using
                End Using
                SqlConnection.Close()
            End Using

		Catch ex As Exception
			Throw New ApplicationException("clsDbItems.GetItemList: Error retrieving data from table ""Items"": " & ex.Message, ex)
		End Try

		Return dtResults

	End Function

#End Region

#Region "Deleting"

	''' <summary>Deletes ALL records from table [Items].</summary>
	''' <param name="scConnection">The sql connection.</param>
	''' <param name="stTransaction">The sql transaction.</param>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
	Friend Shared Sub DeleteAll(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)
		Try
			' The SQL DELETE statement. No WHERE clause, so will affect ALL records
			Const cstrSQL As String = "DELETE FROM [Items]"
			' This is the only form of DeleteAll, so the delete always runs inside the caller's
			' transaction, and rolling back stTransaction restores the rows.
			Using scCommand As SqlCommand = New SqlCommand(cstrSQL, scConnection, stTransaction)
				scCommand.ExecuteNonQuery()
			End Using
		Catch exError As Exception
			Throw New ApplicationException("clsDbItems.DeleteAll: Error deleting data from table ""Items"": " & exError.Message, exError)
		End Try
	End Sub

#End Region

#Region "Inserting"

	''' <summary>Insert a record to table [Items].</summary>
	''' <returns>New record's guidID.</returns>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
    Friend Shared Function Insert(ByVal strItemGroup As String, ByVal strItemNumber As String, ByVal strItemDescription As String, _
                                  ByVal decBasePrice As Decimal?, ByVal decPrice As Decimal?) As Guid

		' The key is created on the client so it can be returned without reading the row back. The
		' value is returned only after the insert has succeeded.
		Dim guidID As Guid

		Try
			' The SQL INSERT statement
            Const cstrSQL As String = "INSERT INTO [Items] " & _
                                      "([ID], [ItemGroup], [ItemNumber], [ItemDescription], [BasePrice], [Price]) " & _
                                      "VALUES (@ID, @ItemGroup, @ItemNumber, @ItemDescription, @BasePrice, @Price)"

			' New guid for primary key
			guidID = Guid.NewGuid()

            Using cnConnection As SqlConnection = New SqlConnection(mdlDeclaration.g_strConnectionString)
                cnConnection.Open()
                Using scCommand As SqlCommand = New SqlCommand(cstrSQL, cnConnection)
                    ' None of these parameters sets a size, precision or scale, so SqlClient takes
                    ' them from each value.
                    scCommand.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID
                    ' A parameter whose Value is Nothing counts as not supplied, and the server
                    ' then rejects the statement. Mapping Nothing to DBNull.Value sends NULL
                    ' instead.
                    If strItemGroup Is Nothing Then
                        scCommand.Parameters.Add("@ItemGroup", SqlDbType.NVarChar).Value = DBNull.Value
					Else
                        scCommand.Parameters.Add("@ItemGroup", SqlDbType.NVarChar).Value = strItemGroup
                    End If
                    If strItemNumber Is Nothing Then
                        scCommand.Parameters.Add("@ItemNumber", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        scCommand.Parameters.Add("@ItemNumber", SqlDbType.NVarChar).Value = strItemNumber
                    End If
                    If strItemDescription Is Nothing Then
                        scCommand.Parameters.Add("@ItemDescription", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        scCommand.Parameters.Add("@ItemDescription", SqlDbType.NVarChar).Value = strItemDescription
                    End If
                    ' An empty Decimal? is stored as NULL. A present value keeps its own precision
                    ' and scale, and the server fits it to the column's type.
                    If Not decBasePrice.HasValue Then
                        scCommand.Parameters.Add("@BasePrice", SqlDbType.Decimal).Value = DBNull.Value
                    Else
                        scCommand.Parameters.Add("@BasePrice", SqlDbType.Decimal).Value = decBasePrice
                    End If
                    If Not decPrice.HasValue Then
                        scCommand.Parameters.Add("@Price", SqlDbType.Decimal).Value = DBNull.Value
                    Else
                        scCommand.Parameters.Add("@Price", SqlDbType.Decimal).Value = decPrice
                    End If

                    scCommand.ExecuteNonQuery()
                End Using
                ' End Using also closes the connection, including when ExecuteNonQuery throws and
                ' this line is skipped.
                cnConnection.Close()
            End Using

		Catch exThreadAbort As Threading.ThreadAbortException
			' Trapping it here causes "Response.End();" to fail, so rethrow it
			Throw

		Catch exError As Exception
			Throw New ApplicationException("clsDbItems.Insert: Error inserting record to table ""Items"": " & exError.Message, exError)
		End Try

		Return guidID

    End Function

    ''' <summary>Insert a record to table [Items].</summary>
	''' <param name="guidID">A guid.</param>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
    Friend Shared Sub Insert(ByVal guidID As Guid, ByVal strItemGroup As String, ByVal strItemNumber As String, ByVal strItemDescription As String, _
                             ByVal decBasePrice As Decimal?, ByVal decPrice As Decimal?)
        Try

            Const cstrSQL As String = "INSERT INTO [Items] " & _
                                      "([ID], [ItemGroup], [ItemNumber], [ItemDescription], [BasePrice], [Price]) " & _
                                      "VALUES (@ID, @ItemGroup, @ItemNumber, @ItemDescription, @BasePrice, @Price)"

            Using cnConnection As SqlConnection = New SqlConnection(mdlDeclaration.g_strConnectionString)
                cnConnection.Open()
                Using scCommand As SqlCommand = New SqlCommand(cstrSQL, cnConnection)
                    ' The caller's guid is stored unchanged and is not returned. Nothing here
                    ' checks its value.
                    scCommand.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID
                    If strItemGroup Is Nothing Then
                        scCommand.Parameters.Add("@ItemGroup", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        scCommand.Parameters.Add("@ItemGroup", SqlDbType.NVarChar).Value = strItemGroup
                    End If
                    If strItemNumber Is Nothing Then
                        scCommand.Parameters.Add("@ItemNumber", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        scCommand.Parameters.Add("@ItemNumber", SqlDbType.NVarChar).Value = strItemNumber
                    End If
                    If strItemDescription Is Nothing Then
                        scCommand.Parameters.Add("@ItemDescription", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        scCommand.Parameters.Add("@ItemDescription", SqlDbType.NVarChar).Value = strItemDescription
                    End If
                    If Not decBasePrice.HasValue Then
                        scCommand.Parameters.Add("@BasePrice", SqlDbType.Decimal).Value = DBNull.Value
                    Else
                        scCommand.Parameters.Add("@BasePrice", SqlDbType.Decimal).Value = decBasePrice
                    End If
                    If Not decPrice.HasValue Then
                        scCommand.Parameters.Add("@Price", SqlDbType.Decimal).Value = DBNull.Value
                    Else
                        scCommand.Parameters.Add("@Price", SqlDbType.Decimal).Value = decPrice
                    End If

                    scCommand.ExecuteNonQuery()
                End Using
                cnConnection.Close()
            End Using

        Catch exThreadAbort As Threading.ThreadAbortException
            ' Trapping it here causes "Response.End();" to fail, so rethrow it
            Throw

        Catch exError As Exception
            Throw New ApplicationException("clsDbItems.Insert: Error inserting record to table ""Items"": " & exError.Message, exError)
        End Try
    End Sub

	''' <summary>Insert a record to table [Items].</summary>
	''' <param name="scConnection">The sql connection.</param>
	''' <returns>New record's guidID.</returns>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
    Friend Shared Function Insert(ByVal scConnection As SqlConnection, ByVal strItemGroup As String, ByVal strItemNumber As String, ByVal strItemDescription As String, _
                             ByVal decBasePrice As Decimal?, ByVal decPrice As Decimal?) As Guid

		Dim guidID As Guid

		Try
			' The SQL INSERT statement
            Const cstrSQL As String = "INSERT INTO [Items] " & _
                                      "([ID], [ItemGroup], [ItemNumber], [ItemDescription], [BasePrice], [Price]) " & _
                                      "VALUES (@ID, @ItemGroup, @ItemNumber, @ItemDescription, @BasePrice, @Price)"

			' New guid for primary key
            guidID = Guid.NewGuid()

            ' scConnection must already be open, because ExecuteNonQuery neither opens nor closes
            ' it. If a transaction is pending on the connection, SqlCommand refuses to run without
            ' it; use the transaction overload in that case.
            Using sqlCommand As SqlCommand = New SqlCommand(cstrSQL, scConnection)
                sqlCommand.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID
                    If strItemGroup Is Nothing Then
                        sqlCommand.Parameters.Add("@ItemGroup", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        sqlCommand.Parameters.Add("@ItemGroup", SqlDbType.NVarChar).Value = strItemGroup
                    End If
                    If strItemNumber Is Nothing Then
                        sqlCommand.Parameters.Add("@ItemNumber", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        sqlCommand.Parameters.Add("@ItemNumber", SqlDbType.NVarChar).Value = strItemNumber
                    End If
                    If strItemDescription Is Nothing Then
                        sqlCommand.Parameters.Add("@ItemDescription", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        sqlCommand.Parameters.Add("@ItemDescription", SqlDbType.NVarChar).Value = strItemDescription
                    End If
                    If Not decBasePrice.HasValue Then
                        sqlCommand.Parameters.Add("@BasePrice", SqlDbType.Decimal).Value = DBNull.Value
                    Else
                        sqlCommand.Parameters.Add("@BasePrice", SqlDbType.Decimal).Value = decBasePrice
                    End If
                    If Not decPrice.HasValue Then
                        sqlCommand.Parameters.Add("@Price", SqlDbType.Decimal).Value = DBNull.Value
                    Else
                        sqlCommand.Parameters.Add("@Price", SqlDbType.Decimal).Value = decPrice
                    End If

                sqlCommand.ExecuteNonQuery()
            End Using

        Catch exThreadAbort As Threading.ThreadAbortException
            ' Trapping it here causes "Response.End();" to fail, so rethrow it
            Throw

        Catch exError As Exception
            Throw New ApplicationException("clsDbItems.Insert: Error inserting record to table ""Items"": " & exError.Message, exError)
        End Try

        Return guidID

    End Function

	''' <summary>Insert a record to table [Items].</summary>
	''' <param name="scConnection">The sql connection.</param>
	''' <param name="guidID">A guid.</param>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
    Friend Shared Sub Insert(ByVal scConnection As SqlConnection, ByVal guidID As Guid, _
                             ByVal strItemGroup As String, ByVal strItemNumber As String, ByVal strItemDescription As String, _
                             ByVal decBasePrice As Decimal?, ByVal decPrice As Decimal?)
        Try
            Const cstrSQL As String = "INSERT INTO [Items] " & _
                                      "([ID], [ItemGroup], [ItemNumber], [ItemDescription], [BasePrice], [Price]) " & _
                                      "VALUES (@ID, @ItemGroup, @ItemNumber, @ItemDescription, @BasePrice, @Price)"

            ' scConnection must already be open. The key is the caller's guid, stored as given.
            Using scCommand As SqlCommand = New SqlCommand(cstrSQL, scConnection)
                scCommand.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID
                If strItemGroup Is Nothing Then
                    scCommand.Parameters.Add("@ItemGroup", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@ItemGroup", SqlDbType.NVarChar).Value = strItemGroup
                End If
                If strItemNumber Is Nothing Then
                    scCommand.Parameters.Add("@ItemNumber", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@ItemNumber", SqlDbType.NVarChar).Value = strItemNumber
                End If
                If strItemDescription Is Nothing Then
                    scCommand.Parameters.Add("@ItemDescription", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@ItemDescription", SqlDbType.NVarChar).Value = strItemDescription
                End If
                If Not decBasePrice.HasValue Then
                    scCommand.Parameters.Add("@BasePrice", SqlDbType.Decimal).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@BasePrice", SqlDbType.Decimal).Value = decBasePrice
                End If
                If Not decPrice.HasValue Then
                    scCommand.Parameters.Add("@Price", SqlDbType.Decimal).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@Price", SqlDbType.Decimal).Value = decPrice
                End If

                scCommand.ExecuteNonQuery()
            End Using

        Catch exThreadAbort As Threading.ThreadAbortException
            ' Trapping it here causes "Response.End();" to fail, so rethrow it
            Throw

        Catch exError As Exception
            Throw New ApplicationException("clsDbItems.Insert: Error inserting record to table ""Items"": " & exError.Message, exError)
        End Try
    End Sub

	''' <summary>Insert a record to table [Items].</summary>
	''' <param name="scConnection">The sql connection.</param>
	''' <param name="stTransaction">The sql transaction.</param>
	''' <returns>New record's guidID.</returns>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
    Friend Shared Function Insert(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, _
                             ByVal strItemGroup As String, ByVal strItemNumber As String, ByVal strItemDescription As String, _
                             ByVal decBasePrice As Decimal?, ByVal decPrice As Decimal?) As Guid

		Dim guidID As Guid

		Try
			' The SQL INSERT statement
            Const cstrSQL As String = "INSERT INTO [Items] " & _
                                      "([ID], [ItemGroup], [ItemNumber], [ItemDescription], [BasePrice], [Price]) " & _
                                      "VALUES (@ID, @ItemGroup, @ItemNumber, @ItemDescription, @BasePrice, @Price)"

			' New guid for primary key
            guidID = Guid.NewGuid()

            ' stTransaction must be the transaction pending on scConnection. The row becomes
            ' permanent only when the caller commits, but its guid is returned at once, so the
            ' guid names no row if the caller rolls back.
            Using sqlCommand As SqlCommand = New SqlCommand(cstrSQL, scConnection, stTransaction)
                sqlCommand.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID
                If strItemGroup Is Nothing Then
                    sqlCommand.Parameters.Add("@ItemGroup", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlCommand.Parameters.Add("@ItemGroup", SqlDbType.NVarChar).Value = strItemGroup
                End If
                If strItemNumber Is Nothing Then
                    sqlCommand.Parameters.Add("@ItemNumber", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlCommand.Parameters.Add("@ItemNumber", SqlDbType.NVarChar).Value = strItemNumber
                End If
                If strItemDescription Is Nothing Then
                    sqlCommand.Parameters.Add("@ItemDescription", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlCommand.Parameters.Add("@ItemDescription", SqlDbType.NVarChar).Value = strItemDescription
                End If
                If Not decBasePrice.HasValue Then
                    sqlCommand.Parameters.Add("@BasePrice", SqlDbType.Decimal).Value = DBNull.Value
                Else
                    sqlCommand.Parameters.Add("@BasePrice", SqlDbType.Decimal).Value = decBasePrice
                End If
                If Not decPrice.HasValue Then
                    sqlCommand.Parameters.Add("@Price", SqlDbType.Decimal).Value = DBNull.Value
                Else
                    sqlCommand.Parameters.Add("@Price", SqlDbType.Decimal).Value = decPrice
                End If

                sqlCommand.ExecuteNonQuery()
            End Using

        Catch exThreadAbort As Threading.ThreadAbortException
            ' Trapping it here causes "Response.End();" to fail, so rethrow it
            Throw

        Catch exError As Exception
            Throw New ApplicationException("clsDbItems.Insert: Error inserting record to table ""Items"": " & exError.Message, exError)
        End Try

        Return guidID

    End Function

	''' <summary>Insert a record to table [Items].</summary>
	''' <param name="scConnection">The sql connection.</param>
	''' <param name="stTransaction">The sql transaction.</param>
	''' <param name="guidID">A guid.</param>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
    Friend Shared Sub Insert(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal guidID As Guid, _
                             ByVal strItemGroup As String, ByVal strItemNumber As String, ByVal strItemDescription As String, _
                             ByVal decBasePrice As Decimal?, ByVal decPrice As Decimal?)
        Try
            Const cstrSQL As String = "INSERT INTO [Items] " & _
                                      "([ID], [ItemGroup], [ItemNumber], [ItemDescription], [BasePrice], [Price]) " & _
                                      "VALUES (@ID, @ItemGroup, @ItemNumber, @ItemDescription, @BasePrice, @Price)"

            ' The insert commits or rolls back with stTransaction, together with anything else the
            ' caller runs in it.
            Using sqlCommand As SqlCommand = New SqlCommand(cstrSQL, scConnection, stTransaction)
                sqlCommand.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID
                If strItemGroup Is Nothing Then
                    sqlCommand.Parameters.Add("@ItemGroup", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlCommand.Parameters.Add("@ItemGroup", SqlDbType.NVarChar).Value = strItemGroup
                End If
                If strItemNumber Is Nothing Then
                    sqlCommand.Parameters.Add("@ItemNumber", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlCommand.Parameters.Add("@ItemNumber", SqlDbType.NVarChar).Value = strItemNumber
                End If
                If strItemDescription Is Nothing Then
                    sqlCommand.Parameters.Add("@ItemDescription", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlCommand.Parameters.Add("@ItemDescription", SqlDbType.NVarChar).Value = strItemDescription
                End If
                If Not decBasePrice.HasValue Then
                    sqlCommand.Parameters.Add("@BasePrice", SqlDbType.Decimal).Value = DBNull.Value
                Else
                    sqlCommand.Parameters.Add("@BasePrice", SqlDbType.Decimal).Value = decBasePrice
                End If
                If Not decPrice.HasValue Then
                    sqlCommand.Parameters.Add("@Price", SqlDbType.Decimal).Value = DBNull.Value
                Else
                    sqlCommand.Parameters.Add("@Price", SqlDbType.Decimal).Value = decPrice
                End If

                sqlCommand.ExecuteNonQuery()

            End Using

        Catch exThreadAbort As Threading.ThreadAbortException
            ' Trapping it here causes "Response.End();" to fail, so rethrow it
            Throw

        Catch exError As Exception
            Throw New ApplicationException("clsDbItems.Insert: Error inserting record to table ""Items"": " & exError.Message, exError)
        End Try
    End Sub

#End Region

#Region "Updating"

	''' <summary>Update a record in table [Items].</summary>
	''' <param name="guidID">The guidID of the record to update.</param>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
    Friend Shared Sub Update(ByVal guidID As Guid, ByVal strItemGroup As String, ByVal strItemNumber As String, ByVal strItemDescription As String, _
                             ByVal decBasePrice As Decimal?, ByVal decPrice As Decimal?)
        Try
            ' Every column is overwritten. A Nothing string or an empty Decimal? stores NULL; it
            ' does not keep the old value. A guid that matches no row changes nothing and raises
            ' no error, because the affected-row count is discarded.
            Const cstrSQL As String = "UPDATE [Items] " & _
                                      "SET [ItemGroup] = @ItemGroup, " & _
                                          "[ItemNumber] = @ItemNumber, " & _
                                          "[ItemDescription] = @ItemDescription, " & _
                                          "[BasePrice] = @BasePrice, " & _
                                          "[Price] = @Price " & _
                                      "WHERE [ID] = @ID"

            Using cnConnection As SqlConnection = New SqlConnection(mdlDeclaration.g_strConnectionString)
                cnConnection.Open()
                Using scCommand As SqlCommand = New SqlCommand(cstrSQL, cnConnection)
                    scCommand.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID
                    If strItemGroup Is Nothing Then
                        scCommand.Parameters.Add("@ItemGroup", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        scCommand.Parameters.Add("@ItemGroup", SqlDbType.NVarChar).Value = strItemGroup
                    End If
                    If strItemNumber Is Nothing Then
                        scCommand.Parameters.Add("@ItemNumber", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        scCommand.Parameters.Add("@ItemNumber", SqlDbType.NVarChar).Value = strItemNumber
                    End If
                    If strItemDescription Is Nothing Then
                        scCommand.Parameters.Add("@ItemDescription", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        scCommand.Parameters.Add("@ItemDescription", SqlDbType.NVarChar).Value = strItemDescription
                    End If
                    If Not decBasePrice.HasValue Then
                        scCommand.Parameters.Add("@BasePrice", SqlDbType.Decimal).Value = DBNull.Value
                    Else
                        scCommand.Parameters.Add("@BasePrice", SqlDbType.Decimal).Value = decBasePrice
                    End If
                    If Not decPrice.HasValue Then
                        scCommand.Parameters.Add("@Price", SqlDbType.Decimal).Value = DBNull.Value
                    Else
                        scCommand.Parameters.Add("@Price", SqlDbType.Decimal).Value = decPrice
                    End If

                    scCommand.ExecuteNonQuery()
                End Using
                cnConnection.Close()
            End Using

        Catch exThreadAbort As Threading.ThreadAbortException
            ' Trapping it here causes "Response.End();" to fail, so rethrow it
            Throw

        Catch exError As Exception
            Throw New ApplicationException("clsDbItems.Update: Error updating record in table ""Items"": " & exError.Message, exError)
        End Try

    End Sub

	''' <summary>Update a record in table [Items].</summary>
	''' <param name="guidID">The guidID of the record to update.</param>
	''' <param name="aspParams">One or more parameters.
	''' <example><c>Update(guidID, New SqlParameter("@ItemGroup", strItemGroup), New SqlParameter("@ItemNumber", strItemNumber), New SqlParameter("@ItemDescription", strItemDescription), New SqlParameter("@BasePrice", decBasePrice), New SqlParameter("@Price", decPrice))</c></example>
	''' </param>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
	Friend Shared Sub Update(ByVal guidID As Guid, ByVal ParamArray aspParams() As SqlParameter)
		Try
			' Each parameter name, minus its '@', becomes a SET target, so "@Price" gives "[Price]
			' = @Price". Columns that are not passed keep their stored values.
			Dim alstParams As List(Of String) = New List(Of String)

			' Build the SQL by adding one parameter at a time
			For Each spParam As SqlParameter In aspParams

				' Does the parameter name include the leading '@'?
				If Not spParam.ParameterName.StartsWith("@") Then
					Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
				End If

				alstParams.Add("[" & spParam.ParameterName.TrimStart(CChar("@")) & "] = " & spParam.ParameterName)

			Next

			' With no parameters this becomes "SET  WHERE", which the server rejects. Passing
			' "@ID" among the parameters declares @ID twice and is also rejected. In both cases
			' the caller receives the error as an ApplicationException.
			Dim strSQL As String = "UPDATE [Items] SET " & String.Join(", ", alstParams.ToArray()) & " WHERE [ID] = @ID"

            Using SqlConnection As SqlConnection = New SqlConnection(mdlDeclaration.g_strConnectionString)
                SqlConnection.Open()
                Using SqlCommand As SqlCommand = New SqlCommand(strSQL, SqlConnection)
                    SqlCommand.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID
                    ' The same rule applies as for the condition builders: these SqlParameter
                    ' objects cannot be added to a second command, so create fresh ones for every
                    ' call.
                    SqlCommand.Parameters.AddRange(aspParams)
                    SqlCommand.ExecuteNonQuery()
                End Using
                SqlConnection.Close()
            End Using

		Catch exThreadAbort As Threading.ThreadAbortException
			' Trapping it here causes "Response.End();" to fail, so rethrow it
			Throw

		Catch exError As Exception
			Throw New ApplicationException("clsDbItems.Update: Error updating record in table ""Items"": " & exError.Message, exError)
		End Try
	End Sub

	''' <summary>Update a record in table [Items].</summary>
	''' <param name="scConnection">The sql connection.</param>
	''' <param name="guidID">The guidID of the record to update.</param>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
    Friend Shared Sub Update(ByVal scConnection As SqlConnection, ByVal guidID As Guid, ByVal strItemGroup As String, ByVal strItemNumber As String, ByVal strItemDescription As String, _
                             ByVal decBasePrice As Decimal?, ByVal decPrice As Decimal?)
        Try
            Const cstrSQL As String = "UPDATE [Items] " & _
                                      "SET [ItemGroup] = @ItemGroup, " & _
                                          "[ItemNumber] = @ItemNumber, " & _
                                          "[ItemDescription] = @ItemDescription, " & _
                                          "[BasePrice] = @BasePrice, " & _
                                          "[Price] = @Price " & _
                                      "WHERE [ID] = @ID"

            ' scConnection must already be open. It cannot carry a pending transaction unless that
            ' transaction is passed, which only the transaction overload does.
            Using scCommand As SqlCommand = New SqlCommand(cstrSQL, scConnection)
                scCommand.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID
                If strItemGroup Is Nothing Then
                    scCommand.Parameters.Add("@ItemGroup", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@ItemGroup", SqlDbType.NVarChar).Value = strItemGroup
                End If
                If strItemNumber Is Nothing Then
                    scCommand.Parameters.Add("@ItemNumber", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@ItemNumber", SqlDbType.NVarChar).Value = strItemNumber
                End If
                If strItemDescription Is Nothing Then
                    scCommand.Parameters.Add("@ItemDescription", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@ItemDescription", SqlDbType.NVarChar).Value = strItemDescription
                End If
                If Not decBasePrice.HasValue Then
                    scCommand.Parameters.Add("@BasePrice", SqlDbType.Decimal).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@BasePrice", SqlDbType.Decimal).Value = decBasePrice
                End If
                If Not decPrice.HasValue Then
                    scCommand.Parameters.Add("@Price", SqlDbType.Decimal).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@Price", SqlDbType.Decimal).Value = decPrice
                End If

                scCommand.ExecuteNonQuery()

            End Using

        Catch exThreadAbort As Threading.ThreadAbortException
            ' Trapping it here causes "Response.End();" to fail, so rethrow it
            Throw

        Catch exError As Exception
            Throw New ApplicationException("clsDbItems.Update: Error updating record in table ""Items"": " & exError.Message, exError)
        End Try

    End Sub


	''' <summary>Update a record in table [Items].</summary>
	''' <param name="scConnection">The sql connection.</param>
	''' <param name="guidID">The guidID of the record to update.</param>
	''' <param name="aspParams">One or more parameters.
	''' <example>Update(scConnection, guidID, New SqlParameter("@Param1", SqlDbType.NVarChar, 255), New SqlParameter("@Param2", SqlDbType.NVarChar, 50))</example>
	''' </param>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
	Friend Shared Sub Update(ByVal scConnection As SqlConnection, ByVal guidID As Guid, ByVal ParamArray aspParams() As SqlParameter)
		Try
			Dim alstParams As List(Of String) = New List(Of String)

			' Build the SQL by adding one parameter at a time
			For Each spParam As SqlParameter In aspParams

				' Does the parameter name include the leading '@'?
				If Not spParam.ParameterName.StartsWith("@") Then
					Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
				End If

				alstParams.Add("[" & spParam.ParameterName.TrimStart(CChar("@")) & "] = " & spParam.ParameterName)

			Next

			Dim strSQL As String = "UPDATE [Items] SET " & String.Join(", ", alstParams.ToArray()) & " WHERE [ID] = @ID"

            ' scConnection must already be open. The SET list comes from the parameter names, as
            ' in the standalone overload.
            Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                scCommand.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID
                scCommand.Parameters.AddRange(aspParams)
                scCommand.ExecuteNonQuery()
            End Using

		Catch exThreadAbort As Threading.ThreadAbortException
			' Trapping it here causes "Response.End();" to fail, so rethrow it
			Throw

		Catch exError As Exception
			Throw New ApplicationException("clsDbItems.Update: Error updating record in table ""Items"": " & exError.Message, exError)
		End Try
	End Sub

	''' <summary>Update a record in table [Items].</summary>
	''' <param name="scConnection">The sql connection.</param>
	''' <param name="stTransaction">The sql transaction.</param>
	''' <param name="guidID">The guidID of the record to update.</param>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
    Friend Shared Sub Update(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, _
                             ByVal guidID As Guid, ByVal strItemGroup As String, ByVal strItemNumber As String, ByVal strItemDescription As String, _
                             ByVal decBasePrice As Decimal?, ByVal decPrice As Decimal?)
        Try
            Const cstrSQL As String = "UPDATE [Items] " & _
                                      "SET [ItemGroup] = @ItemGroup, " & _
                                          "[ItemNumber] = @ItemNumber, " & _
                                          "[ItemDescription] = @ItemDescription, " & _
                                          "[BasePrice] = @BasePrice, " & _
                                          "[Price] = @Price " & _
                                      "WHERE [ID] = @ID"

            ' The update becomes permanent only when stTransaction commits.
            Using sqlCommand As SqlCommand = New SqlCommand(cstrSQL, scConnection, stTransaction)
                sqlCommand.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID
                If strItemGroup Is Nothing Then
                    sqlCommand.Parameters.Add("@ItemGroup", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlCommand.Parameters.Add("@ItemGroup", SqlDbType.NVarChar).Value = strItemGroup
                End If
                If strItemNumber Is Nothing Then
                    sqlCommand.Parameters.Add("@ItemNumber", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlCommand.Parameters.Add("@ItemNumber", SqlDbType.NVarChar).Value = strItemNumber
                End If
                If strItemDescription Is Nothing Then
                    sqlCommand.Parameters.Add("@ItemDescription", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlCommand.Parameters.Add("@ItemDescription", SqlDbType.NVarChar).Value = strItemDescription
                End If
                If Not decBasePrice.HasValue Then
                    sqlCommand.Parameters.Add("@BasePrice", SqlDbType.Decimal).Value = DBNull.Value
                Else
                    sqlCommand.Parameters.Add("@BasePrice", SqlDbType.Decimal).Value = decBasePrice
                End If
                If Not decPrice.HasValue Then
                    sqlCommand.Parameters.Add("@Price", SqlDbType.Decimal).Value = DBNull.Value
                Else
                    sqlCommand.Parameters.Add("@Price", SqlDbType.Decimal).Value = decPrice
                End If

                sqlCommand.ExecuteNonQuery()

            End Using

        Catch exThreadAbort As Threading.ThreadAbortException
            ' Trapping it here causes "Response.End();" to fail, so rethrow it
            Throw

        Catch exError As Exception
            Throw New ApplicationException("clsDbItems.Update: Error updating record in table ""Items"": " & exError.Message, exError)
        End Try
    End Sub

	''' <summary>Update a record in table [Items].</summary>
	''' <param name="scConnection">The sql connection.</param>
	''' <param name="stTransaction">The sql transaction.</param>
	''' <param name="guidID">The guidID of the record to update.</param>
	''' <param name="aspParams">One or more parameters.
	''' <example>Update(scConnection, stTransaction, guidID, New SqlParameter("@Param1", SqlDbType.NVarChar, 255), New SqlParameter("@Param2", SqlDbType.NVarChar, 50))</example>
	''' </param>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
	Friend Shared Sub Update(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal guidID As Guid, ByVal ParamArray aspParams() As SqlParameter)
		Try
			Dim alstParams As List(Of String) = New List(Of String)

			' Build the SQL by adding one parameter at a time
			For Each spParam As SqlParameter In aspParams

				' Does the parameter name include the leading '@'?
				If Not spParam.ParameterName.StartsWith("@") Then
					Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
				End If

				alstParams.Add("[" & spParam.ParameterName.TrimStart(CChar("@")) & "] = " & spParam.ParameterName)

			Next

			Dim strSQL As String = "UPDATE [Items] SET " & String.Join(", ", alstParams.ToArray()) & " WHERE [ID] = @ID"

            ' The SET list comes from the parameter names, and the update becomes permanent only
            ' when stTransaction commits.
            Using sqlCommand As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction)
                sqlCommand.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID
                sqlCommand.Parameters.AddRange(aspParams)
                sqlCommand.ExecuteNonQuery()
            End Using

		Catch exThreadAbort As Threading.ThreadAbortException
			' Trapping it here causes "Response.End();" to fail, so rethrow it
			Throw

		Catch exError As Exception
			Throw New ApplicationException("clsDbItems.Update: Error updating record in table ""Items"": " & exError.Message, exError)
		End Try
	End Sub

#End Region

#Region "Getting a DataRow - Old School"

	''' <summary>Extracts a single (or no) record from table [Items].</summary>
	''' <returns>A <see cref="clsDrItems">tblItemsRow</see> object containing the record.</returns>
	''' <remarks>Returns <b>NOTHING</b> if no records are found.</remarks>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
	Friend Shared Function GetDataRow() As clsDrItems

		Dim drRow As clsDrItems = Nothing

		Try
            Dim strSQL As String
            ' There is no WHERE clause, so the whole table is read to keep one row. Without ORDER
            ' BY, that row is not a fixed one.
            strSQL = "SELECT [ID], [ItemGroup], [ItemNumber], [ItemDescription], [BasePrice], [Price] " & _
                     "FROM [Items]"
            Using SqlConnection As SqlConnection = New SqlConnection(mdlDeclaration.g_strConnectionString)
                SqlConnection.Open()
                Using sqlCommand As SqlCommand = New SqlCommand(strSQL, SqlConnection)
                    Using adpAdapter As SqlDataAdapter = New SqlDataAdapter(sqlCommand)
                        Using dtTable As clsDtItems = New clsDtItems
                            adpAdapter.Fill(dtTable)
                            ' The CType cast holds because clsDtItems builds every row through
                            ' NewRowFromBuilder.
                            If dtTable.Rows.Count > 0 Then drRow = CType(dtTable.Rows(0), clsDrItems)
                        End Using
                    End Using
                End Using
                SqlConnection.Close()
            End Using

		Catch exThreadAbort As Threading.ThreadAbortException
			' Trapping it here causes "Response.End();" to fail, so rethrow it
			Throw

		Catch exError As Exception
            Throw New ApplicationException("clsDbItems.GetDataRow: Error retrieving data from table ""Items"": " & exError.Message, exError)
		End Try

		Return drRow

	End Function

	''' <summary>Extracts a single (or no) record from table [Items].</summary>
	''' <param name="aspParams">One or more parameters.
	''' <example>GetDataRow(New SqlParameter("@Param1", SqlDbType.NVarChar, 255), New SqlParameter("@Param2", SqlDbType.NVarChar, 50))</example>
	''' </param>
	''' <returns>A <see cref="clsDrItems">tblItemsRow</see> object containing the record.</returns>
	''' <remarks>Returns <b>NOTHING</b> if no records are found.</remarks>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
	Friend Shared Function GetDataRow(ByVal ParamArray aspParams() As SqlParameter) As clsDrItems

		Dim drRow As clsDrItems = Nothing

		Try
			Dim strSQL As String
			Dim alstParams As List(Of String) = New List(Of String)
			Dim spParam As SqlParameter

			' Each parameter name, minus its '@', is bracketed and used as the column name, so
			' "@ItemNumber" yields "[ItemNumber] = @ItemNumber". A name that is not a column of
			' [Items] fails at the server. All conditions are joined with AND.
			strSQL = "SELECT [ID], [ItemGroup], [ItemNumber], [ItemDescription], [BasePrice], [Price] FROM [Items]"

			' Build the SQL by adding one condition at a time
			For Each spParam In aspParams

				' Does the parameter name include the leading '@'?
				If Not spParam.ParameterName.StartsWith("@") Then
					' A parameter created without a name reports "" as its ParameterName and is
					' rejected here as well.
					Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
				End If

				' Add the condition
				alstParams.Add("[" & spParam.ParameterName.Trim(CChar("@")) & "] = " & spParam.ParameterName)

			Next

			' With no parameters there is no WHERE clause and every row in the table is read.
			' Passing Nothing instead of an array fails in the loop and is wrapped below.
			If alstParams.Count > 0 Then strSQL = strSQL & " WHERE " & Join(alstParams.ToArray(), " AND ")

            Using SqlConnection As SqlConnection = New SqlConnection(mdlDeclaration.g_strConnectionString)
                SqlConnection.Open()
                Using sqlCommand As SqlCommand = New SqlCommand(strSQL, SqlConnection)
                    ' A SqlParameter can belong to only one parameter collection, and disposing
                    ' the command does not release it. Build new SqlParameter objects for every
                    ' call instead of reusing earlier ones.
                    sqlCommand.Parameters.AddRange(aspParams)
                    Using adpAdapter As SqlDataAdapter = New SqlDataAdapter(sqlCommand)
                        Using dtTable As clsDtItems = New clsDtItems
                            adpAdapter.Fill(dtTable)
                            ' Only the first row is kept. With no ORDER BY, the server decides
                            ' which of several matches comes first.
                            If dtTable.Rows.Count > 0 Then drRow = CType(dtTable.Rows(0), clsDrItems)
                        End Using
                    End Using
                End Using
                SqlConnection.Close()
            End Using

		Catch exThreadAbort As Threading.ThreadAbortException
			' Trapping it here causes "Response.End();" to fail, so rethrow it
			Throw

		Catch exError As Exception
            Throw New ApplicationException("clsDbItems.GetDataRow: Error retrieving data from table ""Items"": " & exError.Message, exError)
		End Try

		Return drRow

	End Function


	''' <summary>Extracts a single (or no) record from table [Items].</summary>
	''' <param name="aspParams">One or more parameters.
	''' <example>GetDataRow(New SqlParameter("@Param1", SqlDbType.NVarChar, 255), New SqlParameter("@Param2", SqlDbType.NVarChar, 50))</example>
	''' </param>
	''' <returns>A <see cref="clsDrItems">tblItemsRow</see> object containing the record.</returns>
	''' <remarks>Returns <b>NOTHING</b> if no records are found.</remarks>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
	Friend Shared Function GetDataRowLike(ByVal ParamArray aspParams() As SqlParameter) As clsDrItems

		Dim drRow As clsDrItems = Nothing

		Try
			Dim strSQL As String
			Dim alstParams As List(Of String) = New List(Of String)
			Dim spParam As SqlParameter

			strSQL = "SELECT [ID], [ItemGroup], [ItemNumber], [ItemDescription], [BasePrice], [Price] FROM [Items]"

			' Build the SQL by adding one condition at a time
			For Each spParam In aspParams

				' Does the parameter name include the leading '@'?
				If Not spParam.ParameterName.StartsWith("@") Then
					Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
				End If

				' Add the condition
				If TypeOf spParam.Value Is String Then
					' LIKE is used only when Value is a String, and the caller supplies any % or _
					' wildcards. A string without wildcards must match the whole value. Other
					' types get '=', and so does DBNull; a DBNull value then matches no row under
					' the default ANSI_NULLS setting.
					alstParams.Add("[" & spParam.ParameterName.Trim(CChar("@")) & "] LIKE " & spParam.ParameterName)
				Else
					alstParams.Add("[" & spParam.ParameterName.Trim(CChar("@")) & "] = " & spParam.ParameterName)
				End If

			Next

			If alstParams.Count > 0 Then strSQL = strSQL & " WHERE " & Join(alstParams.ToArray(), " AND ")

            Using SqlConnection As SqlConnection = New SqlConnection(mdlDeclaration.g_strConnectionString)
                SqlConnection.Open()
                Using sqlCommand As SqlCommand = New SqlCommand(strSQL, SqlConnection)
                    sqlCommand.Parameters.AddRange(aspParams)
                    Using adpAdapter As SqlDataAdapter = New SqlDataAdapter(sqlCommand)
                        Using dtTable As clsDtItems = New clsDtItems
                            adpAdapter.Fill(dtTable)
                            If dtTable.Rows.Count > 0 Then drRow = CType(dtTable.Rows(0), clsDrItems)
                        End Using
                    End Using
                End Using
                SqlConnection.Close()
            End Using

		Catch exThreadAbort As Threading.ThreadAbortException
			' Trapping it here causes "Response.End();" to fail, so rethrow it
			Throw

		Catch exError As Exception
            Throw New ApplicationException("clsDbItems.GetDataRow: Error retrieving data from table ""Items"": " & exError.Message, exError)
		End Try

		Return drRow

	End Function

	''' <summary>Extracts a single (or no) record from table [Items] matching the <paramref name="guidID">specified primary key values</paramref>.</summary>
	''' <param name="guidID">The primary key ID.</param>
	''' <returns>A <see cref="clsDrItems">tblItemsRow</see> object containing the record.</returns>
	''' <remarks>Returns <b>NOTHING</b> if no records are found.</remarks>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
    Friend Shared Function GetDataRow(ByVal guidID As Guid) As clsDrItems

		Dim drRow As clsDrItems = Nothing

		Try
            Dim strSQL As String
            strSQL = "SELECT [ID], [ItemGroup], [ItemNumber], [ItemDescription], [BasePrice], [Price] " & _
                     "FROM [Items] " & _
                     "WHERE [ID] = @ID"
            Using SqlConnection As SqlConnection = New SqlConnection(mdlDeclaration.g_strConnectionString)
                SqlConnection.Open()
                Using sqlCommand As SqlCommand = New SqlCommand(strSQL, SqlConnection)
                    ' AddWithValue infers UniqueIdentifier from the Guid value.
                    sqlCommand.Parameters.AddWithValue("@ID", guidID)
                    Using adpAdapter As SqlDataAdapter = New SqlDataAdapter(sqlCommand)
                        Using dtTable As clsDtItems = New clsDtItems
                            adpAdapter.Fill(dtTable)
                            ' The result is Nothing when no row has this ID.
                            If dtTable.Rows.Count > 0 Then drRow = CType(dtTable.Rows(0), clsDrItems)
                        End Using
                    End Using
                End Using
                SqlConnection.Close()
            End Using

		Catch exThreadAbort As Threading.ThreadAbortException
			' Trapping it here causes "Response.End();" to fail, so rethrow it
			Throw

		Catch exError As Exception
            Throw New ApplicationException("clsDbItems.GetDataRow: Error retrieving data from table ""Items"": " & exError.Message, exError)
		End Try

		Return drRow

	End Function

#End Region

#Region "Getting a DataTable - Old School"

	''' <summary>Extracts all records from table [Items].</summary>
	''' <returns>A <see cref="clsDtItems">tblItemsDataTable</see> object containing the records.</returns>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
	Friend Shared Function GetDataTable() As clsDtItems

		Dim dtResults As clsDtItems

		Try
            Dim strSQL As String
            strSQL = "SELECT [ID], [ItemGroup], [ItemNumber], [ItemDescription], [BasePrice], [Price] " & _
                     "FROM [Items]"
            Using SqlConnection As SqlConnection = New SqlConnection(mdlDeclaration.g_strConnectionString)
                SqlConnection.Open()
                Using sqlCommand As SqlCommand = New SqlCommand(strSQL, SqlConnection)
                    Using adpAdapter As SqlDataAdapter = New SqlDataAdapter(sqlCommand)
                        dtResults = New clsDtItems
                        adpAdapter.Fill(dtResults)
                    End Using
                End Using
                SqlConnection.Close()
            End Using

		Catch exThreadAbort As Threading.ThreadAbortException
			' Trapping it here causes "Response.End();" to fail, so rethrow it
			Throw

		Catch exError As Exception
			Throw New ApplicationException("clsDbItems.GetDataTable: Error retrieving data from table ""Items"": " & exError.Message, exError)
		End Try

		Return dtResults

	End Function

	''' <summary>Extracts all records from table [Items] sorted by <paramref name="strOrderBy">sort expression</paramref>.</summary>
	''' <param name="strOrderBy">A comma-delimited string of columns and direction to sort by.</param>
	''' <returns>A <see cref="clsDtItems">tblItemsDataTable</see> object containing the records.</returns>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
	Friend Shared Function GetDataTableSort(ByVal strOrderBy As String) As clsDtItems

		Dim dtResults As clsDtItems

		Try
			' The expression is validated and rebuilt inside the Try. A bad expression therefore
			' reaches the caller as an ApplicationException wrapping the one thrown by
			' BuildOrderBy.
			strOrderBy = BuildOrderBy(strOrderBy)
            Dim strSQL As String
            ' Only the rebuilt expression is appended; the caller's own string never reaches the
            ' SQL as given.
            strSQL = "SELECT [ID], [ItemGroup], [ItemNumber], [ItemDescription], [BasePrice], [Price] " & _
                     "FROM [Items] " & _
                     "ORDER BY " & strOrderBy
            Using SqlConnection As SqlConnection = New SqlConnection(mdlDeclaration.g_strConnectionString)
                SqlConnection.Open()
                Using sqlCommand As SqlCommand = New SqlCommand(strSQL, SqlConnection)
                    Using adpAdapter As SqlDataAdapter = New SqlDataAdapter(sqlCommand)
                        dtResults = New clsDtItems
                        adpAdapter.Fill(dtResults)
                    End Using
                End Using
                SqlConnection.Close()
            End Using

		Catch exThreadAbort As Threading.ThreadAbortException
			' Trapping it here causes "Response.End();" to fail, so rethrow it
			Throw

		Catch exError As Exception
			Throw New ApplicationException("clsDbItems.GetDataTable: Error retrieving data from table ""Items"": " & exError.Message, exError)
		End Try

		Return dtResults

	End Function

	''' <summary>Extracts all records from table [Items] matching the <paramref name="aspParams">specified conditions</paramref>.</summary>
	''' <param name="aspParams">One or more parameters.
	''' <example>GetDataTable(New SqlParameter("@Param1", SqlDbType.NVarChar, 255), New SqlParameter("@Param2", SqlDbType.NVarChar, 50))</example>
	''' </param>
	''' <returns>A <see cref="clsDtItems">tblItemsDataTable</see> object containing the records.</returns>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
	Friend Shared Function GetDataTable(ByVal ParamArray aspParams() As SqlParameter) As clsDtItems

		Dim dtResults As clsDtItems

		Try
			Dim strSQL As String
			Dim alstParams As List(Of String) = New List(Of String)
			Dim spParam As SqlParameter

			strSQL = "SELECT [ID], [ItemGroup], [ItemNumber], [ItemDescription], [BasePrice], [Price] FROM [Items]"

			' Build the SQL by adding one condition at a time
			For Each spParam In aspParams

				' Does the parameter name include the leading '@'?
				If Not spParam.ParameterName.StartsWith("@") Then
					Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
				End If

				' Add the condition
				alstParams.Add("[" & spParam.ParameterName.Trim(CChar("@")) & "] = " & spParam.ParameterName)

			Next

			If alstParams.Count > 0 Then strSQL = strSQL & " WHERE " & Join(alstParams.ToArray(), " AND ")

            Using SqlConnection As SqlConnection = New SqlConnection(mdlDeclaration.g_strConnectionString)
                SqlConnection.Open()
                Using sqlCommand As SqlCommand = New SqlCommand(strSQL, SqlConnection)
                    sqlCommand.Parameters.AddRange(aspParams)
                    Using adpAdapter As SqlDataAdapter = New SqlDataAdapter(sqlCommand)
                        dtResults = New clsDtItems
                        adpAdapter.Fill(dtResults)
                    End Using
                End Using
                SqlConnection.Close()
            End Using

		Catch exThreadAbort As Threading.ThreadAbortException
			' Trapping it here causes "Response.End();" to fail, so rethrow it
			Throw

		Catch exError As Exception
			Throw New ApplicationException("clsDbItems.GetDataTable: Error retrieving data from table ""Items"": " & exError.Message, exError)
		End Try

		Return dtResults

	End Function

	''' <summary>Extracts all records from table [Items] matching the <paramref name="aspParams">specified conditions</paramref> sorted by <paramref name="strOrderBy">sort expression</paramref>.</summary>
	''' <param name="strOrderBy">A comma-delimited string of columns and direction to sort by.</param>
	''' <param name="aspParams">One or more parameters.
	''' <example>GetDataTable("Param1 ASC, Param2 DESC", New SqlParameter("@Param1", SqlDbType.NVarChar, 255), New SqlParameter("@Param2", SqlDbType.NVarChar, 50))</example>
	''' </param>
	''' <returns>A <see cref="clsDtItems">tblItemsDataTable</see> object containing the records.</returns>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
	Friend Shared Function GetDataTableSort(ByVal strOrderBy As String, ByVal ParamArray aspParams() As SqlParameter) As clsDtItems

		Dim dtResults As clsDtItems

		Try
			strOrderBy = BuildOrderBy(strOrderBy)
			Dim strSQL As String
			Dim alstParams As List(Of String) = New List(Of String)
			Dim spParam As SqlParameter

			strSQL = "SELECT [ID], [ItemGroup], [ItemNumber], [ItemDescription], [BasePrice], [Price] FROM [Items]"

			' Build the SQL by adding one condition at a time
			For Each spParam In aspParams

				' Does the parameter name include the leading '@'?
				If Not spParam.ParameterName.StartsWith("@") Then
					Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
				End If

				' Add the condition
				alstParams.Add("[" & spParam.ParameterName.Trim(CChar("@")) & "] = " & spParam.ParameterName)

			Next

			If alstParams.Count > 0 Then strSQL = strSQL & " WHERE " & Join(alstParams.ToArray(), " AND ")
			' ORDER BY must follow the WHERE clause, so it is appended last.
			strSQL = strSQL & " ORDER BY " & strOrderBy

            Using SqlConnection As SqlConnection = New SqlConnection(mdlDeclaration.g_strConnectionString)
                SqlConnection.Open()
                Using sqlCommand As SqlCommand = New SqlCommand(strSQL, SqlConnection)
                    sqlCommand.Parameters.AddRange(aspParams)
                    Using adpAdapter As SqlDataAdapter = New SqlDataAdapter(sqlCommand)
                        dtResults = New clsDtItems
                        adpAdapter.Fill(dtResults)
                    End Using
                End Using
                SqlConnection.Close()
            End Using

		Catch exThreadAbort As Threading.ThreadAbortException
			' Trapping it here causes "Response.End();" to fail, so rethrow it
			Throw

		Catch exError As Exception
			Throw New ApplicationException("clsDbItems.GetDataTable: Error retrieving data from table ""Items"": " & exError.Message, exError)
		End Try

		Return dtResults

	End Function

	''' <summary>Extracts all records from table [Items] matching the <paramref name="aspParams">LIKE conditions</paramref>.</summary>
	''' <param name="aspParams">One or more parameters.
	''' <example>GetDataTableLike(New SqlParameter("@Param1", SqlDbType.NVarChar, 255), New SqlParameter("@Param2", SqlDbType.NVarChar, 50))</example>
	''' </param>
	''' <returns>A <see cref="clsDtItems">tblItemsDataTable</see> object containing the records.</returns>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
	Friend Shared Function GetDataTableLike(ByVal ParamArray aspParams() As SqlParameter) As clsDtItems

		Dim dtResults As clsDtItems

		Try
			Dim strSQL As String
			Dim alstParams As List(Of String) = New List(Of String)
			Dim spParam As SqlParameter

			strSQL = "SELECT [ID], [ItemGroup], [ItemNumber], [ItemDescription], [BasePrice], [Price] FROM [Items]"

			' Build the SQL by adding one condition at a time
			For Each spParam In aspParams

				' Does the parameter name include the leading '@'?
				If Not spParam.ParameterName.StartsWith("@") Then
					Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
				End If

				' Add the condition
				If TypeOf spParam.Value Is String Then
					' The rule is the same as in GetDataRowLike: only String values use LIKE with
					' the caller's wildcards, and everything else uses '='.
					alstParams.Add("[" & spParam.ParameterName.Trim(CChar("@")) & "] LIKE " & spParam.ParameterName)
				Else
					alstParams.Add("[" & spParam.ParameterName.Trim(CChar("@")) & "] = " & spParam.ParameterName)
				End If

			Next

			If alstParams.Count > 0 Then strSQL = strSQL & " WHERE " & Join(alstParams.ToArray(), " AND ")

            Using SqlConnection As SqlConnection = New SqlConnection(mdlDeclaration.g_strConnectionString)
                SqlConnection.Open()
                Using sqlCommand As SqlCommand = New SqlCommand(strSQL, SqlConnection)
                    sqlCommand.Parameters.AddRange(aspParams)
                    Using adpAdapter As SqlDataAdapter = New SqlDataAdapter(sqlCommand)
                        dtResults = New clsDtItems
                        adpAdapter.Fill(dtResults)
                    End Using
                End Using
                SqlConnection.Close()
            End Using

		Catch exThreadAbort As Threading.ThreadAbortException
			' Trapping it here causes "Response.End();" to fail, so rethrow it
			Throw

		Catch exError As Exception
			Throw New ApplicationException("clsDbItems.GetDataTable: Error retrieving data from table ""Items"": " & exError.Message, exError)
		End Try

		Return dtResults

	End Function

	''' <summary>Extracts all records from table [Items] matching the <paramref name="aspParams">LIKE conditions</paramref> sorted by <paramref name="strOrderBy">sort expression</paramref>.</summary>
	''' <param name="strOrderBy">A comma-delimited string of columns and direction to sort by.</param>
	''' <param name="aspParams">One or more parameters.
	''' <example>GetDataTableLike("Param1 ASC, Param2 DESC", New SqlParameter("@Param1", SqlDbType.NVarChar, 255), New SqlParameter("@Param2", SqlDbType.NVarChar, 50))</example>
	''' </param>
	''' <returns>A <see cref="clsDtItems">tblItemsDataTable</see> object containing the records.</returns>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
	Friend Shared Function GetDataTableLikeSort(ByVal strOrderBy As String, ByVal ParamArray aspParams() As SqlParameter) As clsDtItems

		Dim dtResults As clsDtItems

		Try
			strOrderBy = BuildOrderBy(strOrderBy)
			Dim strSQL As String
			Dim alstParams As List(Of String) = New List(Of String)
			Dim spParam As SqlParameter

			strSQL = "SELECT [ID], [ItemGroup], [ItemNumber], [ItemDescription], [BasePrice], [Price] FROM [Items]"

			' Build the SQL by adding one condition at a time
			For Each spParam In aspParams

				' Does the parameter name include the leading '@'?
				If Not spParam.ParameterName.StartsWith("@") Then
					Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
				End If

				' Add the condition
				If TypeOf spParam.Value Is String Then
					alstParams.Add("[" & spParam.ParameterName.Trim(CChar("@")) & "] LIKE " & spParam.ParameterName)
				Else
					alstParams.Add("[" & spParam.ParameterName.Trim(CChar("@")) & "] = " & spParam.ParameterName)
				End If

			Next

			If alstParams.Count > 0 Then strSQL = strSQL & " WHERE " & Join(alstParams.ToArray(), " AND ")
			strSQL = strSQL & " ORDER BY " & strOrderBy

            Using SqlConnection As SqlConnection = New SqlConnection(mdlDeclaration.g_strConnectionString)
                SqlConnection.Open()
                Using sqlCommand As SqlCommand = New SqlCommand(strSQL, SqlConnection)
                    sqlCommand.Parameters.AddRange(aspParams)
                    Using adpAdapter As SqlDataAdapter = New SqlDataAdapter(sqlCommand)
                        dtResults = New clsDtItems
                        adpAdapter.Fill(dtResults)
                    End Using
                End Using
                SqlConnection.Close()
            End Using

		Catch exThreadAbort As Threading.ThreadAbortException
			' Trapping it here causes "Response.End();" to fail, so rethrow it
			Throw

		Catch exError As Exception
			Throw New ApplicationException("clsDbItems.GetDataTable: Error retrieving data from table ""Items"": " & exError.Message, exError)
		End Try

		Return dtResults

	End Function

	''' <summary>Extracts all records from table [Items] matching the <paramref name="guidID">specified primary key values</paramref>.</summary>
	''' <param name="guidID">The primary key ID.</param>
	''' <returns>A <see cref="clsDtItems">tblItemsDataTable</see> object containing the records.</returns>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
    Friend Shared Function GetDataTable(ByVal guidID As Guid) As clsDtItems

		Dim dtResults As clsDtItems

		Try
            Dim strSQL As String
            strSQL = "SELECT [ID], [ItemGroup], [ItemNumber], [ItemDescription], [BasePrice], [Price] " & _
                     "FROM [Items] " & _
                     "WHERE [ID] = @ID"
            Using SqlConnection As SqlConnection = New SqlConnection(mdlDeclaration.g_strConnectionString)
                SqlConnection.Open()
                Using sqlCommand As SqlCommand = New SqlCommand(strSQL, SqlConnection)
                    sqlCommand.Parameters.AddWithValue("@ID", guidID)
                    Using adpAdapter As SqlDataAdapter = New SqlDataAdapter(sqlCommand)
                        dtResults = New clsDtItems
                        adpAdapter.Fill(dtResults)
                    End Using
                End Using
                SqlConnection.Close()
            End Using

		Catch exThreadAbort As Threading.ThreadAbortException
			' Trapping it here causes "Response.End();" to fail, so rethrow it
			Throw

		Catch exError As Exception
            Throw New ApplicationException("clsDbItems.GetDataTable: Error retrieving data from table ""Items"": " & exError.Message, exError)
		End Try

		Return dtResults

	End Function

	''' <summary>Extracts all records from table [Items] matching the <paramref name="guidID">specified primary key values</paramref> sorted by <paramref name="strOrderBy">sort expression</paramref>.</summary>
	''' <param name="strOrderBy">A comma-delimited string of columns and direction to sort by.</param>
	''' <param name="guidID">The primary key ID.</param>
	''' <returns>A <see cref="clsDtItems">tblItemsDataTable</see> object containing the records.</returns>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
    Friend Shared Function GetDataTableSort(ByVal strOrderBy As String, ByVal guidID As Guid) As clsDtItems

		Dim dtResults As clsDtItems

		Try
			strOrderBy = BuildOrderBy(strOrderBy)
            Dim strSQL As String
            strSQL = "SELECT [ID], [ItemGroup], [ItemNumber], [ItemDescription], [BasePrice], [Price] " & _
                     "FROM [Items] " & _
                     "WHERE [ID] = @ID " & _
                     "ORDER BY " & strOrderBy
            Using SqlConnection As SqlConnection = New SqlConnection(mdlDeclaration.g_strConnectionString)
                SqlConnection.Open()
                Using sqlCommand As SqlCommand = New SqlCommand(strSQL, SqlConnection)
                    sqlCommand.Parameters.AddWithValue("@ID", guidID)
                    Using adpAdapter As SqlDataAdapter = New SqlDataAdapter(sqlCommand)
                        dtResults = New clsDtItems
                        adpAdapter.Fill(dtResults)
                    End Using
                End Using
                SqlConnection.Close()
            End Using

		Catch exThreadAbort As Threading.ThreadAbortException
			' Trapping it here causes "Response.End();" to fail, so rethrow it
			Throw

		Catch exError As Exception
            Throw New ApplicationException("clsDbItems.GetDataTable: Error retrieving data from table ""Items"": " & exError.Message, exError)
		End Try

		Return dtResults

	End Function

#End Region

#Region "Getting a DataSet - Old School"

	''' <summary>Extracts all records from table [Items].</summary>
	''' <returns>A <see cref="clsDsItems">clsDsItems</see> object containing the records.</returns>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
	Friend Shared Function GetDataSet() As clsDsItems

		Dim dsResults As clsDsItems

		Try
            Dim strSQL As String
            strSQL = "SELECT [ID], [ItemGroup], [ItemNumber], [ItemDescription], [BasePrice], [Price] " & _
                     "FROM [Items]"
            Using SqlConnection As SqlConnection = New SqlConnection(mdlDeclaration.g_strConnectionString)
                SqlConnection.Open()
                Using sqlCommand As SqlCommand = New SqlCommand(strSQL, SqlConnection)
                    Using adpAdapter As SqlDataAdapter = New SqlDataAdapter(sqlCommand)
                        dsResults = New clsDsItems
                        ' Fill adds the rows to the dataset's table named "Items", creating that
                        ' table if the dataset has none.
                        adpAdapter.Fill(dsResults, "Items")
                    End Using
                End Using
                SqlConnection.Close()
            End Using

		Catch exThreadAbort As Threading.ThreadAbortException
			' Trapping it here causes "Response.End();" to fail, so rethrow it
			Throw

		Catch exError As Exception
			Throw New ApplicationException("clsDbItems.GetDataSet: Error retrieving data from table ""Items"": " & exError.Message, exError)
		End Try

		Return dsResults

	End Function

	''' <summary>Extracts all records from table [Items] sorted by <paramref name="strOrderBy">sort expression</paramref>.</summary>
	''' <param name="strOrderBy">A comma-delimited string of columns and direction to sort by.</param>
	''' <returns>A <see cref="clsDsItems">clsDsItems</see> object containing the records.</returns>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
	Friend Shared Function GetDataSetSort(ByVal strOrderBy As String) As clsDsItems

		Dim dsResults As clsDsItems

		Try
			strOrderBy = BuildOrderBy(strOrderBy)
            Dim strSQL As String
            strSQL = "SELECT [ID], [ItemGroup], [ItemNumber], [ItemDescription], [BasePrice], [Price] " & _
                     "FROM [Items] " & _
                     "ORDER BY " & strOrderBy
            Using SqlConnection As SqlConnection = New SqlConnection(mdlDeclaration.g_strConnectionString)
                SqlConnection.Open()
                Using sqlCommand As SqlCommand = New SqlCommand(strSQL, SqlConnection)
                    Using dtAdapter As SqlDataAdapter = New SqlDataAdapter(sqlCommand)
                        dsResults = New clsDsItems
                        dtAdapter.Fill(dsResults, "Items")
                    End Using
                End Using
                SqlConnection.Close()
            End Using

		Catch exThreadAbort As Threading.ThreadAbortException
			' Trapping it here causes "Response.End();" to fail, so rethrow it
			Throw

		Catch exError As Exception
			Throw New ApplicationException("clsDbItems.GetDataSet: Error retrieving data from table ""Items"": " & exError.Message, exError)
		End Try

		Return dsResults

	End Function

	''' <summary>Extracts all records from table [Items] matching the <paramref name="aspParams">specified conditions</paramref>.</summary>
	''' <param name="aspParams">One or more parameters.
	''' <example>GetDataSet(New SqlParameter("@Param1", SqlDbType.NVarChar, 255), New SqlParameter("@Param2", SqlDbType.NVarChar, 50))</example>
	''' </param>
	''' <returns>A <see cref="clsDsItems">clsDsItems</see> object containing the records.</returns>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
	Friend Shared Function GetDataSet(ByVal ParamArray aspParams() As SqlParameter) As clsDsItems

		Dim dsResults As clsDsItems

		Try
			Dim strSQL As String
			Dim alstParams As List(Of String) = New List(Of String)
			Dim spParam As SqlParameter

			strSQL = "SELECT [ID], [ItemGroup], [ItemNumber], [ItemDescription], [BasePrice], [Price] FROM [Items]"

			' Build the SQL by adding one condition at a time
			For Each spParam In aspParams

				' Does the parameter name include the leading '@'?
				If Not spParam.ParameterName.StartsWith("@") Then
					Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
				End If

				' Add the condition
				alstParams.Add("[" & spParam.ParameterName.Trim(CChar("@")) & "] = " & spParam.ParameterName)

			Next

			If alstParams.Count > 0 Then strSQL = strSQL & " WHERE " & Join(alstParams.ToArray(), " AND ")
            Using SqlConnection As SqlConnection = New SqlConnection(mdlDeclaration.g_strConnectionString)
                SqlConnection.Open()
                Using sqlCommand As SqlCommand = New SqlCommand(strSQL, SqlConnection)
                    sqlCommand.Parameters.AddRange(aspParams)
                    Using adpAdapter As SqlDataAdapter = New SqlDataAdapter(sqlCommand)
                        dsResults = New clsDsItems
                        adpAdapter.Fill(dsResults, "Items")
                    End Using
                End Using
                SqlConnection.Close()
            End Using

		Catch exThreadAbort As Threading.ThreadAbortException
			' Trapping it here causes "Response.End();" to fail, so rethrow it
			Throw

		Catch exError As Exception
			Throw New ApplicationException("clsDbItems.GetDataSet: Error retrieving data from table ""Items"": " & exError.Message, exError)
		End Try

		Return dsResults

	End Function

	''' <summary>Extracts all records from table [Items] matching the <paramref name="aspParams">specified conditions</paramref> sorted by <paramref name="strOrderBy">sort expression</paramref>.</summary>
	''' <param name="strOrderBy">A comma-delimited string of columns and direction to sort by.</param>
	''' <param name="aspParams">One or more parameters.
	''' <example>GetDataSet("Param1 ASC, Param2 DESC", New SqlParameter("@Param1", SqlDbType.NVarChar, 255), New SqlParameter("@Param2", SqlDbType.NVarChar, 50))</example>
	''' </param>
	''' <returns>A <see cref="clsDsItems">clsDsItems</see> object containing the records.</returns>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
	Friend Shared Function GetDataSetSort(ByVal strOrderBy As String, ByVal ParamArray aspParams() As SqlParameter) As clsDsItems

		Dim dsResults As clsDsItems

		Try
			strOrderBy = BuildOrderBy(strOrderBy)
			Dim strSQL As String
			Dim alstParams As List(Of String) = New List(Of String)
			Dim spParam As SqlParameter

			strSQL = "SELECT [ID], [ItemGroup], [ItemNumber], [ItemDescription], [BasePrice], [Price] FROM [Items]"

			' Build the SQL by adding one condition at a time
			For Each spParam In aspParams

				' Does the parameter name include the leading '@'?
				If Not spParam.ParameterName.StartsWith("@") Then
					Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
				End If

				' Add the condition
				alstParams.Add("[" & spParam.ParameterName.Trim(CChar("@")) & "] = " & spParam.ParameterName)

			Next

			If alstParams.Count > 0 Then strSQL = strSQL & " WHERE " & Join(alstParams.ToArray(), " AND ")
			strSQL = strSQL & " ORDER BY " & strOrderBy

            Using SqlConnection As SqlConnection = New SqlConnection(mdlDeclaration.g_strConnectionString)
                SqlConnection.Open()
                Using sqlCommand As SqlCommand = New SqlCommand(strSQL, SqlConnection)
                    sqlCommand.Parameters.AddRange(aspParams)
                    Using adpAdapter As SqlDataAdapter = New SqlDataAdapter(sqlCommand)
                        dsResults = New clsDsItems
                        adpAdapter.Fill(dsResults, "Items")
                    End Using
                End Using
                SqlConnection.Close()
            End Using

		Catch exThreadAbort As Threading.ThreadAbortException
			' Trapping it here causes "Response.End();" to fail, so rethrow it
			Throw

		Catch exError As Exception
			Throw New ApplicationException("clsDbItems.GetDataSet: Error retrieving data from table ""Items"": " & exError.Message, exError)
		End Try

		Return dsResults

	End Function

	''' <summary>Extracts all records from table [Items] matching the <paramref name="aspParams">LIKE conditions</paramref>.</summary>
	''' <param name="aspParams">One or more parameters.
	''' <example>GetDataSetLike(New SqlParameter("@Param1", SqlDbType.NVarChar, 255), New SqlParameter("@Param2", SqlDbType.NVarChar, 50))</example>
	''' </param>
	''' <returns>A <see cref="clsDsItems">clsDsItems</see> object containing the records.</returns>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
	Friend Shared Function GetDataSetLike(ByVal ParamArray aspParams() As SqlParameter) As clsDsItems

		Dim dsResults As clsDsItems

		Try
			Dim strSQL As String
			Dim alstParams As List(Of String) = New List(Of String)
			Dim spParam As SqlParameter

			strSQL = "SELECT [ID], [ItemGroup], [ItemNumber], [ItemDescription], [BasePrice], [Price] FROM [Items]"

			' Build the SQL by adding one condition at a time
			For Each spParam In aspParams

				' Does the parameter name include the leading '@'?
				If Not spParam.ParameterName.StartsWith("@") Then
					Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
				End If

				' Add the condition
				If TypeOf spParam.Value Is String Then
					alstParams.Add("[" & spParam.ParameterName.Trim(CChar("@")) & "] LIKE " & spParam.ParameterName)
				Else
					alstParams.Add("[" & spParam.ParameterName.Trim(CChar("@")) & "] = " & spParam.ParameterName)
				End If

			Next

			If alstParams.Count > 0 Then strSQL = strSQL & " WHERE " & Join(alstParams.ToArray(), " AND ")
            Using SqlConnection As SqlConnection = New SqlConnection(mdlDeclaration.g_strConnectionString)
                SqlConnection.Open()
                Using sqlCommand As SqlCommand = New SqlCommand(strSQL, SqlConnection)
                    sqlCommand.Parameters.AddRange(aspParams)
                    Using adpAdapter As SqlDataAdapter = New SqlDataAdapter(sqlCommand)
                        dsResults = New clsDsItems
                        adpAdapter.Fill(dsResults, "Items")
                    End Using
                End Using
                SqlConnection.Close()
            End Using

		Catch exThreadAbort As Threading.ThreadAbortException
			' Trapping it here causes "Response.End();" to fail, so rethrow it
			Throw

		Catch exError As Exception
			Throw New ApplicationException("clsDbItems.GetDataSet: Error retrieving data from table ""Items"": " & exError.Message, exError)
		End Try

		Return dsResults

	End Function

	''' <summary>Extracts all records from table [Items] matching the <paramref name="aspParams">LIKE conditions</paramref> sorted by <paramref name="strOrderBy">sort expression</paramref>.</summary>
	''' <param name="strOrderBy">A comma-delimited string of columns and direction to sort by.</param>
	''' <param name="aspParams">One or more parameters.
	''' <example>GetDataSetLike("Param1 ASC, Param2 DESC", New SqlParameter("@Param1", SqlDbType.NVarChar, 255), New SqlParameter("@Param2", SqlDbType.NVarChar, 50))</example>
	''' </param>
	''' <returns>A <see cref="clsDsItems">clsDsItems</see> object containing the records.</returns>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
	Friend Shared Function GetDataSetLikeSort(ByVal strOrderBy As String, ByVal ParamArray aspParams() As SqlParameter) As clsDsItems

		Dim dsResults As clsDsItems

		Try
			strOrderBy = BuildOrderBy(strOrderBy)
			Dim strSQL As String
			Dim alstParams As List(Of String) = New List(Of String)
			Dim spParam As SqlParameter

			strSQL = "SELECT [ID], [ItemGroup], [ItemNumber], [ItemDescription], [BasePrice], [Price] FROM [Items]"

			' Build the SQL by adding one condition at a time
			For Each spParam In aspParams

				' Does the parameter name include the leading '@'?
				If Not spParam.ParameterName.StartsWith("@") Then
					Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
				End If

				' Add the condition
				If TypeOf spParam.Value Is String Then
					alstParams.Add("[" & spParam.ParameterName.Trim(CChar("@")) & "] LIKE " & spParam.ParameterName)
				Else
					alstParams.Add("[" & spParam.ParameterName.Trim(CChar("@")) & "] = " & spParam.ParameterName)
				End If

			Next

			If alstParams.Count > 0 Then strSQL = strSQL & " WHERE " & Join(alstParams.ToArray(), " AND ")
			strSQL = strSQL & " ORDER BY " & strOrderBy

            Using SqlConnection As SqlConnection = New SqlConnection(mdlDeclaration.g_strConnectionString)
                SqlConnection.Open()
                Using sqlCommand As SqlCommand = New SqlCommand(strSQL, SqlConnection)
                    sqlCommand.Parameters.AddRange(aspParams)
                    Using adpAdapter As SqlDataAdapter = New SqlDataAdapter(sqlCommand)
                        dsResults = New clsDsItems
                        adpAdapter.Fill(dsResults, "Items")
                    End Using
                End Using
                SqlConnection.Close()
            End Using

		Catch exThreadAbort As Threading.ThreadAbortException
			' Trapping it here causes "Response.End();" to fail, so rethrow it
			Throw

		Catch exError As Exception
			Throw New ApplicationException("clsDbItems.GetDataSet: Error retrieving data from table ""Items"": " & exError.Message, exError)
		End Try

		Return dsResults

	End Function

	''' <summary>Extracts all records from table [Items] matching the <paramref name="guidID">specified primary key values</paramref>.</summary>
	''' <param name="guidID">The primary key ID.</param>
	''' <returns>A <see cref="clsDsItems">clsDsItems</see> object containing the records.</returns>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
    Friend Shared Function GetDataSet(ByVal guidID As Guid) As clsDsItems

		Dim dsResults As clsDsItems

		Try
            Dim strSQL As String
            strSQL = "SELECT [ID], [ItemGroup], [ItemNumber], [ItemDescription], [BasePrice], [Price] " & _
                     "FROM [Items] " & _
                     "WHERE [ID] = @ID"
            Using SqlConnection As SqlConnection = New SqlConnection(mdlDeclaration.g_strConnectionString)
                SqlConnection.Open()
                Using sqlCommand As SqlCommand = New SqlCommand(strSQL, SqlConnection)
                    sqlCommand.Parameters.AddWithValue("@ID", guidID)
                    Using adpAdapter As SqlDataAdapter = New SqlDataAdapter(sqlCommand)
                        dsResults = New clsDsItems
                        adpAdapter.Fill(dsResults, "Items")
                    End Using
                End Using
                SqlConnection.Close()
            End Using

		Catch exThreadAbort As Threading.ThreadAbortException
			' Trapping it here causes "Response.End();" to fail, so rethrow it
			Throw

		Catch exError As Exception
			Throw New ApplicationException("clsDbItems.GetDataSet: Error retrieving data from table ""Items"": " & exError.Message, exError)
		End Try

		Return dsResults

	End Function

	''' <summary>Extracts all records from table [Items] matching the <paramref name="guidID">specified primary key values</paramref> sorted by <paramref name="strOrderBy">sort expression</paramref>.</summary>
	''' <param name="strOrderBy">A comma-delimited string of columns and direction to sort by.</param>
	''' <param name="guidID">The primary key ID.</param>
	''' <returns>A <see cref="clsDsItems">clsDsItems</see> object containing the records.</returns>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
    Friend Shared Function GetDataSetSort(ByVal strOrderBy As String, ByVal guidID As Guid) As clsDsItems

		Dim dsResults As clsDsItems

		Try
			strOrderBy = BuildOrderBy(strOrderBy)
            Dim strSQL As String
            strSQL = "SELECT [ID], [ItemGroup], [ItemNumber], [ItemDescription], [BasePrice], [Price] " & _
                     "FROM [Items] " & _
                     "WHERE [ID] = @ID " & _
                     "ORDER BY " & strOrderBy
            Using SqlConnection As SqlConnection = New SqlConnection(mdlDeclaration.g_strConnectionString)
                SqlConnection.Open()
                Using sqlCommand As SqlCommand = New SqlCommand(strSQL, SqlConnection)
                    sqlCommand.Parameters.AddWithValue("@ID", guidID)
                    Using adpAdapter As SqlDataAdapter = New SqlDataAdapter(sqlCommand)
                        dsResults = New clsDsItems
                        adpAdapter.Fill(dsResults, "Items")
                    End Using
                End Using
                SqlConnection.Close()
            End Using

		Catch exThreadAbort As Threading.ThreadAbortException
			' Trapping it here causes "Response.End();" to fail, so rethrow it
			Throw

		Catch exError As Exception
			Throw New ApplicationException("clsDbItems.GetDataSet: Error retrieving data from table ""Items"": " & exError.Message, exError)
		End Try

		Return dsResults

	End Function

	''' <summary>Extracts a single (or no) record from table [Items] matching the <paramref name="guidID">specified primary key values</paramref>.</summary>
	''' <param name="guidID">The primary key ID.</param>
	''' <returns>A <see cref="clsDsItems">clsDsItems</see> object containing the record.</returns>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
    Friend Shared Function GetRecord(ByVal guidID As Guid) As clsDsItems

		Dim dsResults As clsDsItems

		Try
            Dim strSQL As String
            strSQL = "SELECT [ID], [ItemGroup], [ItemNumber], [ItemDescription], [BasePrice], [Price] " & _
                     "FROM [Items] " & _
                     "WHERE [ID] = @ID"
            Using SqlConnection As SqlConnection = New SqlConnection(mdlDeclaration.g_strConnectionString)
                SqlConnection.Open()
                Using sqlCommand As SqlCommand = New SqlCommand(strSQL, SqlConnection)
                    ' The dataset holds every row whose ID equals guidID and is empty when there
                    ' is none.
                    sqlCommand.Parameters.AddWithValue("@ID", guidID)
                    Using adpAdapter As SqlDataAdapter = New SqlDataAdapter(sqlCommand)
                        dsResults = New clsDsItems
                        adpAdapter.Fill(dsResults, "Items")
                    End Using
                End Using
                SqlConnection.Close()
            End Using

		Catch exThreadAbort As Threading.ThreadAbortException
			' Trapping it here causes "Response.End();" to fail, so rethrow it
			Throw

		Catch exError As Exception
			Throw New ApplicationException("clsDbItems.GetRecord: Error retrieving data from table ""Items"": " & exError.Message, exError)
		End Try

		Return dsResults

	End Function

	''' <summary>Extracts a single (or no) record from table [Items] matching the <paramref name="aspParams">specified conditions</paramref>.</summary>
	''' <param name="aspParams">One or more parameters.
	''' <example>GetRecord(New SqlParameter("@Param1", SqlDbType.NVarChar, 255), New SqlParameter("@Param2", SqlDbType.NVarChar, 50))</example>
	''' </param>
	''' <returns>A <see cref="clsDsItems">clsDsItems</see> object containing the record.</returns>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
	Friend Shared Function GetRecord(ByVal ParamArray aspParams() As SqlParameter) As clsDsItems

		Dim dsResults As clsDsItems

		Try
			Dim strSQL As String
			Dim alstParams As List(Of String) = New List(Of String)
			Dim spParam As SqlParameter

			' The result is not limited to one row; every match is filled into the Items table of
			' the dataset.
			strSQL = "SELECT [ID], [ItemGroup], [ItemNumber], [ItemDescription], [BasePrice], [Price] FROM [Items]"

			' Build the SQL by adding one condition at a time
			For Each spParam In aspParams

				' Does the parameter name include the leading '@'?
				If Not spParam.ParameterName.StartsWith("@") Then
					Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
				End If

				' Add the condition
				alstParams.Add("[" & spParam.ParameterName.Trim(CChar("@")) & "] = " & spParam.ParameterName)

			Next

			If alstParams.Count > 0 Then strSQL = strSQL & " WHERE " & Join(alstParams.ToArray(), " AND ")
            Using SqlConnection As SqlConnection = New SqlConnection(mdlDeclaration.g_strConnectionString)
                SqlConnection.Open()
                Using sqlCommand As SqlCommand = New SqlCommand(strSQL, SqlConnection)
                    sqlCommand.Parameters.AddRange(aspParams)
                    Using adpAdapter As SqlDataAdapter = New SqlDataAdapter(sqlCommand)
                        dsResults = New clsDsItems
                        adpAdapter.Fill(dsResults, "Items")
                    End Using
                End Using
                SqlConnection.Close()
            End Using

		Catch exThreadAbort As Threading.ThreadAbortException
			' Trapping it here causes "Response.End();" to fail, so rethrow it
			Throw

		Catch exError As Exception
			Throw New ApplicationException("clsDbItems.GetRecord: Error retrieving data from table ""Items"": " & exError.Message, exError)
		End Try

		Return dsResults

	End Function

	''' <summary>Extracts a single (or no) record from table [Items] matching the <paramref name="aspParams">LIKE conditions</paramref>.</summary>
	''' <param name="aspParams">One or more parameters.
	''' <example>GetRecordLike(New SqlParameter("@Param1", SqlDbType.NVarChar, 255), New SqlParameter("@Param2", SqlDbType.NVarChar, 50))</example>
	''' </param>
	''' <returns>A <see cref="clsDsItems">clsDsItems</see> object containing the record.</returns>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
	Friend Shared Function GetRecordLike(ByVal ParamArray aspParams() As SqlParameter) As clsDsItems

		Dim dsResults As clsDsItems

		Try
			Dim strSQL As String
			Dim alstParams As List(Of String) = New List(Of String)
			Dim spParam As SqlParameter

			strSQL = "SELECT [ID], [ItemGroup], [ItemNumber], [ItemDescription], [BasePrice], [Price] FROM [Items]"

			' Build the SQL by adding one condition at a time
			For Each spParam In aspParams

				' Does the parameter name include the leading '@'?
				If Not spParam.ParameterName.StartsWith("@") Then
					Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
				End If

				' Add the condition
				If TypeOf spParam.Value Is String Then
					' The result is not limited to one row; every LIKE match is filled into the
					' dataset.
					alstParams.Add("[" & spParam.ParameterName.Trim(CChar("@")) & "] LIKE " & spParam.ParameterName)
				Else
					alstParams.Add("[" & spParam.ParameterName.Trim(CChar("@")) & "] = " & spParam.ParameterName)
				End If

			Next

			If alstParams.Count > 0 Then strSQL = strSQL & " WHERE " & Join(alstParams.ToArray(), " AND ")
            Using SqlConnection As SqlConnection = New SqlConnection(mdlDeclaration.g_strConnectionString)
                SqlConnection.Open()
                Using sqlCommand As SqlCommand = New SqlCommand(strSQL, SqlConnection)
                    sqlCommand.Parameters.AddRange(aspParams)
                    Using adpAdapter As SqlDataAdapter = New SqlDataAdapter(sqlCommand)
                        dsResults = New clsDsItems
                        adpAdapter.Fill(dsResults, "Items")
                    End Using
                End Using
                SqlConnection.Close()
            End Using

		Catch exThreadAbort As Threading.ThreadAbortException
			' Trapping it here causes "Response.End();" to fail, so rethrow it
			Throw

		Catch exError As Exception
			Throw New ApplicationException("clsDbItems.GetRecord: Error retrieving data from table ""Items"": " & exError.Message, exError)
		End Try

		Return dsResults

	End Function

#End Region

#Region "Getting a DataRow - Old School (using existing connection)"

	''' <summary>Extracts a single (or no) record from table [Items].</summary>
	''' <param name="scConnection">The sql connection.</param>
	''' <returns>A <see cref="clsDrItems">tblItemsRow</see> object containing the record.</returns>
	''' <remarks>Returns <b>NOTHING</b> if no records are found.</remarks>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
	Friend Shared Function GetDataRow(ByVal scConnection As SqlConnection) As clsDrItems

		Dim drRow As clsDrItems = Nothing

		Try
            Dim strSQL As String
            strSQL = "SELECT [ID], [ItemGroup], [ItemNumber], [ItemDescription], [BasePrice], [Price] " & _
                     "FROM [Items]"
            ' If scConnection is closed, Fill opens it and closes it again afterwards; an open
            ' connection is left open. Any transaction pending on it must be passed, which only
            ' the transaction overloads do.
            Using sqlCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                Using adpAdapter As SqlDataAdapter = New SqlDataAdapter(sqlCommand)
                    Using dtTable As clsDtItems = New clsDtItems
                        adpAdapter.Fill(dtTable)
                        If dtTable.Rows.Count > 0 Then drRow = CType(dtTable.Rows(0), clsDrItems)
                    End Using
                End Using
            End Using

		Catch exThreadAbort As Threading.ThreadAbortException
			' Trapping it here causes "Response.End();" to fail, so rethrow it
			Throw

		Catch exError As Exception
            Throw New ApplicationException("clsDbItems.GetDataRow: Error retrieving data from table ""Items"": " & exError.Message, exError)
		End Try

		Return drRow

	End Function

	''' <summary>Extracts a single (or no) record from table [Items].</summary>
	''' <param name="scConnection">The sql connection.</param>
	''' <param name="aspParams">One or more parameters.
	''' <example>GetDataRow(New SqlParameter("@Param1", SqlDbType.NVarChar, 255), New SqlParameter("@Param2", SqlDbType.NVarChar, 50))</example>
	''' </param>
	''' <returns>A <see cref="clsDrItems">tblItemsRow</see> object containing the record.</returns>
	''' <remarks>Returns <b>NOTHING</b> if no records are found.</remarks>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
	Friend Shared Function GetDataRow(ByVal scConnection As SqlConnection, ByVal ParamArray aspParams() As SqlParameter) As clsDrItems

		Dim drRow As clsDrItems = Nothing

		Try
			Dim strSQL As String
			Dim alstParams As List(Of String) = New List(Of String)

			strSQL = "SELECT [ID], [ItemGroup], [ItemNumber], [ItemDescription], [BasePrice], [Price] FROM [Items]"

			' Build the SQL by adding one condition at a time
			For Each spParam As SqlParameter In aspParams

				' Does the parameter name include the leading '@'?
				If Not spParam.ParameterName.StartsWith("@") Then
					Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
				End If

				' Add the condition
				alstParams.Add("[" & spParam.ParameterName.Trim(CChar("@")) & "] = " & spParam.ParameterName)

			Next

			If alstParams.Count > 0 Then strSQL = strSQL & " WHERE " & Join(alstParams.ToArray(), " AND ")

            Using sqlCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                ' Build new SqlParameter objects for every call, because these become tied to this
                ' command's collection.
                sqlCommand.Parameters.AddRange(aspParams)
                Using adpAdapter As SqlDataAdapter = New SqlDataAdapter(sqlCommand)
                    Using dtTable As clsDtItems = New clsDtItems
                        adpAdapter.Fill(dtTable)
                        If dtTable.Rows.Count > 0 Then drRow = CType(dtTable.Rows(0), clsDrItems)
                    End Using
                End Using
            End Using

		Catch exThreadAbort As Threading.ThreadAbortException
			' Trapping it here causes "Response.End();" to fail, so rethrow it
			Throw

		Catch exError As Exception
            Throw New ApplicationException("clsDbItems.GetDataRow: Error retrieving data from table ""Items"": " & exError.Message, exError)
		End Try

		Return drRow

	End Function

	''' <summary>Extracts a single (or no) record from table [Items].</summary>
	''' <param name="scConnection">The sql connection.</param>
	''' <param name="aspParams">One or more parameters.
	''' <example>GetDataRow(New SqlParameter("@Param1", SqlDbType.NVarChar, 255), New SqlParameter("@Param2", SqlDbType.NVarChar, 50))</example>
	''' </param>
	''' <returns>A <see cref="clsDrItems">tblItemsRow</see> object containing the record.</returns>
	''' <remarks>Returns <b>NOTHING</b> if no records are found.</remarks>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
	Friend Shared Function GetDataRowLike(ByVal scConnection As SqlConnection, ByVal ParamArray aspParams() As SqlParameter) As clsDrItems

		Dim drRow As clsDrItems = Nothing

		Try
			Dim strSQL As String
			Dim alstParams As List(Of String) = New List(Of String)
			Dim spParam As SqlParameter

			strSQL = "SELECT [ID], [ItemGroup], [ItemNumber], [ItemDescription], [BasePrice], [Price] FROM [Items]"

			' Build the SQL by adding one condition at a time
			For Each spParam In aspParams

				' Does the parameter name include the leading '@'?
				If Not spParam.ParameterName.StartsWith("@") Then
					Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
				End If

				' Add the condition
				If TypeOf spParam.Value Is String Then
					alstParams.Add("[" & spParam.ParameterName.Trim(CChar("@")) & "] LIKE " & spParam.ParameterName)
				Else
					alstParams.Add("[" & spParam.ParameterName.Trim(CChar("@")) & "] = " & spParam.ParameterName)
				End If

			Next

			If alstParams.Count > 0 Then strSQL = strSQL & " WHERE " & Join(alstParams.ToArray(), " AND ")

            Using sqlCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                sqlCommand.Parameters.AddRange(aspParams)
                Using adpAdapter As SqlDataAdapter = New SqlDataAdapter(sqlCommand)
                    Using dtTable As clsDtItems = New clsDtItems
                        adpAdapter.Fill(dtTable)
                        If dtTable.Rows.Count > 0 Then drRow = CType(dtTable.Rows(0), clsDrItems)
                    End Using
                End Using
            End Using

		Catch exThreadAbort As Threading.ThreadAbortException
			' Trapping it here causes "Response.End();" to fail, so rethrow it
			Throw

		Catch exError As Exception
            Throw New ApplicationException("clsDbItems.GetDataRow: Error retrieving data from table ""Items"": " & exError.Message, exError)
		End Try

		Return drRow

	End Function

	''' <summary>Extracts a single (or no) record from table [Items] matching the <paramref name="guidID">specified primary key values</paramref>.</summary>
	''' <param name="scConnection">The sql connection.</param>
	''' <param name="guidID">The primary key ID.</param>
	''' <returns>A <see cref="clsDrItems">tblItemsRow</see> object containing the record.</returns>
	''' <remarks>Returns <b>NOTHING</b> if no records are found.</remarks>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
    Friend Shared Function GetDataRow(ByVal scConnection As SqlConnection, ByVal guidID As Guid) As clsDrItems

		Dim drRow As clsDrItems = Nothing

		Try
            Dim strSQL As String
            strSQL = "SELECT [ID], [ItemGroup], [ItemNumber], [ItemDescription], [BasePrice], [Price] " & _
                     "FROM [Items] " & _
                     "WHERE [ID] = @ID"
            Using sqlCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                sqlCommand.Parameters.AddWithValue("@ID", guidID)
                Using adpAdapter As SqlDataAdapter = New SqlDataAdapter(sqlCommand)
                    Using dtTable As clsDtItems = New clsDtItems
                        adpAdapter.Fill(dtTable)
                        If dtTable.Rows.Count > 0 Then drRow = CType(dtTable.Rows(0), clsDrItems)
                    End Using
                End Using
            End Using

		Catch exThreadAbort As Threading.ThreadAbortException
			' Trapping it here causes "Response.End();" to fail, so rethrow it
			Throw

		Catch exError As Exception
            Throw New ApplicationException("clsDbItems.GetDataRow: Error retrieving data from table ""Items"": " & exError.Message, exError)
		End Try

		Return drRow

	End Function

#End Region

#Region "Getting a DataTable - Old School (using existing connection)"

	''' <summary>Extracts all records from table [Items].</summary>
	''' <param name="scConnection">The sql connection.</param>
	''' <returns>A <see cref="clsDtItems">tblItemsDataTable</see> object containing the records.</returns>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
	Friend Shared Function GetDataTable(ByVal scConnection As SqlConnection) As clsDtItems

		Dim dtResults As clsDtItems

		Try
            Dim strSQL As String
            strSQL = "SELECT [ID], [ItemGroup], [ItemNumber], [ItemDescription], [BasePrice], [Price] " & _
                     "FROM [Items]"
            ' Fill opens a closed scConnection for the read and closes it again; it leaves an open
            ' one open.
            Using sqlCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                Using adpAdapter As SqlDataAdapter = New SqlDataAdapter(sqlCommand)
                    dtResults = New clsDtItems
                    adpAdapter.Fill(dtResults)
                End Using
            End Using

		Catch exThreadAbort As Threading.ThreadAbortException
			' Trapping it here causes "Response.End();" to fail, so rethrow it
			Throw

		Catch exError As Exception
			Throw New ApplicationException("clsDbItems.GetDataTable: Error retrieving data from table ""Items"": " & exError.Message, exError)
		End Try

		Return dtResults

	End Function

	''' <summary>Extracts all records from table [Items] sorted by <paramref name="strOrderBy">sort expression</paramref>.</summary>
	''' <param name="scConnection">The sql connection.</param>
	''' <param name="strOrderBy">A comma-delimited list of columns and direction to sort by.</param>
	''' <returns>A <see cref="clsDtItems">tblItemsDataTable</see> object containing the records.</returns>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
	Friend Shared Function GetDataTableSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection) As clsDtItems

		Dim dtResults As clsDtItems

		Try
			' The rules are those of the standalone overload: only listed columns and ASC or DESC
			' reach the SQL.
			strOrderBy = BuildOrderBy(strOrderBy)
            Dim strSQL As String
            strSQL = "SELECT [ID], [ItemGroup], [ItemNumber], [ItemDescription], [BasePrice], [Price] " & _
                     "FROM [Items] " & _
                     "ORDER BY " & strOrderBy
            Using sqlCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                Using adpAdapter As SqlDataAdapter = New SqlDataAdapter(sqlCommand)
                    dtResults = New clsDtItems
                    adpAdapter.Fill(dtResults)
                End Using
            End Using

		Catch exThreadAbort As Threading.ThreadAbortException
			' Trapping it here causes "Response.End();" to fail, so rethrow it
			Throw

		Catch exError As Exception
			Throw New ApplicationException("clsDbItems.GetDataTable: Error retrieving data from table ""Items"": " & exError.Message, exError)
		End Try

		Return dtResults

	End Function

	''' <summary>Extracts all records from table [Items] matching the <paramref name="aspParams">specified conditions</paramref>.</summary>
	''' <param name="scConnection">The sql connection.</param>
	''' <param name="aspParams">One or more parameters.
	''' <example>GetDataTable(New SqlParameter("@Param1", SqlDbType.NVarChar, 255), New SqlParameter("@Param2", SqlDbType.NVarChar, 50))</example>
	''' </param>
	''' <returns>A <see cref="clsDtItems">tblItemsDataTable</see> object containing the records.</returns>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
	Friend Shared Function GetDataTable(ByVal scConnection As SqlConnection, ByVal ParamArray aspParams() As SqlParameter) As clsDtItems

		Dim dtResults As clsDtItems

		Try
			Dim strSQL As String
			Dim alstParams As List(Of String) = New List(Of String)
			Dim spParam As SqlParameter

			strSQL = "SELECT [ID], [ItemGroup], [ItemNumber], [ItemDescription], [BasePrice], [Price] FROM [Items]"

			' Build the SQL by adding one condition at a time
			For Each spParam In aspParams

				' Does the parameter name include the leading '@'?
				If Not spParam.ParameterName.StartsWith("@") Then
					Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
				End If

				' Add the condition
				alstParams.Add("[" & spParam.ParameterName.Trim(CChar("@")) & "] = " & spParam.ParameterName)

			Next

			If alstParams.Count > 0 Then strSQL = strSQL & " WHERE " & Join(alstParams.ToArray(), " AND ")

            Using sqlCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                ' Build new SqlParameter objects for every call, because these become tied to this
                ' command's collection.
                sqlCommand.Parameters.AddRange(aspParams)
                Using adpAdapter As SqlDataAdapter = New SqlDataAdapter(sqlCommand)
                    dtResults = New clsDtItems
                    adpAdapter.Fill(dtResults)
                End Using
            End Using

		Catch exThreadAbort As Threading.ThreadAbortException
			' Trapping it here causes "Response.End();" to fail, so rethrow it
			Throw

		Catch exError As Exception
			Throw New ApplicationException("clsDbItems.GetDataTable: Error retrieving data from table ""Items"": " & exError.Message, exError)
		End Try

		Return dtResults

	End Function

	''' <summary>Extracts all records from table [Items] matching the <paramref name="aspParams">specified conditions</paramref> sorted by <paramref name="strOrderBy">sort expression</paramref>.</summary>
	''' <param name="strOrderBy">A comma-delimited list of columns and direction to sort by.</param>
	''' <param name="scConnection">The sql connection.</param>
	''' <param name="aspParams">One or more parameters.
	''' <example>GetDataTable("Param1 ASC, Param2 DESC", New SqlParameter("@Param1", SqlDbType.NVarChar, 255), New SqlParameter("@Param2", SqlDbType.NVarChar, 50))</example>
	''' </param>
	''' <returns>A <see cref="clsDtItems">tblItemsDataTable</see> object containing the records.</returns>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
	Friend Shared Function GetDataTableSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection, ByVal ParamArray aspParams() As SqlParameter) As clsDtItems

		Dim dtResults As clsDtItems

		Try
			strOrderBy = BuildOrderBy(strOrderBy)
			Dim strSQL As String
			Dim alstParams As List(Of String) = New List(Of String)
			Dim spParam As SqlParameter

			strSQL = "SELECT [ID], [ItemGroup], [ItemNumber], [ItemDescription], [BasePrice], [Price] FROM [Items]"

			' Build the SQL by adding one condition at a time
			For Each spParam In aspParams

				' Does the parameter name include the leading '@'?
				If Not spParam.ParameterName.StartsWith("@") Then
					Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
				End If

				' Add the condition
				alstParams.Add("[" & spParam.ParameterName.Trim(CChar("@")) & "] = " & spParam.ParameterName)

			Next

			If alstParams.Count > 0 Then strSQL = strSQL & " WHERE " & Join(alstParams.ToArray(), " AND ")
			strSQL = strSQL & " ORDER BY " & strOrderBy

            Using sqlCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                sqlCommand.Parameters.AddRange(aspParams)
                Using adpAdapter As SqlDataAdapter = New SqlDataAdapter(sqlCommand)
                    dtResults = New clsDtItems
                    adpAdapter.Fill(dtResults)
                End Using
            End Using

		Catch exThreadAbort As Threading.ThreadAbortException
			' Trapping it here causes "Response.End();" to fail, so rethrow it
			Throw

		Catch exError As Exception
			Throw New ApplicationException("clsDbItems.GetDataTable: Error retrieving data from table ""Items"": " & exError.Message, exError)
		End Try

		Return dtResults

	End Function

	''' <summary>Extracts all records from table [Items] matching the <paramref name="aspParams">LIKE conditions</paramref>.</summary>
	''' <param name="scConnection">The sql connection.</param>
	''' <param name="aspParams">One or more parameters.
	''' <example>GetDataTableLike(New SqlParameter("@Param1", SqlDbType.NVarChar, 255), New SqlParameter("@Param2", SqlDbType.NVarChar, 50))</example>
	''' </param>
	''' <returns>A <see cref="clsDtItems">tblItemsDataTable</see> object containing the records.</returns>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
	Friend Shared Function GetDataTableLike(ByVal scConnection As SqlConnection, ByVal ParamArray aspParams() As SqlParameter) As clsDtItems

		Dim dtResults As clsDtItems

		Try
			Dim strSQL As String
			Dim alstParams As List(Of String) = New List(Of String)
			Dim spParam As SqlParameter

			strSQL = "SELECT [ID], [ItemGroup], [ItemNumber], [ItemDescription], [BasePrice], [Price] FROM [Items]"

			' Build the SQL by adding one condition at a time
			For Each spParam In aspParams

				' Does the parameter name include the leading '@'?
				If Not spParam.ParameterName.StartsWith("@") Then
					Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
				End If

				' Add the condition
				If TypeOf spParam.Value Is String Then
					alstParams.Add("[" & spParam.ParameterName.Trim(CChar("@")) & "] LIKE " & spParam.ParameterName)
				Else
					alstParams.Add("[" & spParam.ParameterName.Trim(CChar("@")) & "] = " & spParam.ParameterName)
				End If

			Next

			If alstParams.Count > 0 Then strSQL = strSQL & " WHERE " & Join(alstParams.ToArray(), " AND ")

            Using sqlCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                sqlCommand.Parameters.AddRange(aspParams)
                Using adpAdapter As SqlDataAdapter = New SqlDataAdapter(sqlCommand)
                    dtResults = New clsDtItems
                    adpAdapter.Fill(dtResults)
                End Using
            End Using

		Catch exThreadAbort As Threading.ThreadAbortException
			' Trapping it here causes "Response.End();" to fail, so rethrow it
			Throw

		Catch exError As Exception
			Throw New ApplicationException("clsDbItems.GetDataTable: Error retrieving data from table ""Items"": " & exError.Message, exError)
		End Try

		Return dtResults

	End Function

	''' <summary>Extracts all records from table [Items] matching the <paramref name="aspParams">LIKE conditions</paramref> sorted by <paramref name="strOrderBy">sort expression</paramref>.</summary>
	''' <param name="strOrderBy">A comma-delimited list of columns and direction to sort by.</param>
	''' <param name="scConnection">The sql connection.</param>
	''' <param name="aspParams">One or more parameters.
	''' <example>GetDataTableLike("Param1 ASC, Param2 DESC", New SqlParameter("@Param1", SqlDbType.NVarChar, 255), New SqlParameter("@Param2", SqlDbType.NVarChar, 50))</example>
	''' </param>
	''' <returns>A <see cref="clsDtItems">tblItemsDataTable</see> object containing the records.</returns>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
	Friend Shared Function GetDataTableLikeSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection, ByVal ParamArray aspParams() As SqlParameter) As clsDtItems

		Dim dtResults As clsDtItems

		Try
			strOrderBy = BuildOrderBy(strOrderBy)
			Dim strSQL As String
			Dim alstParams As List(Of String) = New List(Of String)
			Dim spParam As SqlParameter

			strSQL = "SELECT [ID], [ItemGroup], [ItemNumber], [ItemDescription], [BasePrice], [Price] FROM [Items]"

			' Build the SQL by adding one condition at a time
			For Each spParam In aspParams

				' Does the parameter name include the leading '@'?
				If Not spParam.ParameterName.StartsWith("@") Then
					Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
				End If

				' Add the condition
				If TypeOf spParam.Value Is String Then
					alstParams.Add("[" & spParam.ParameterName.Trim(CChar("@")) & "] LIKE " & spParam.ParameterName)
				Else
					alstParams.Add("[" & spParam.ParameterName.Trim(CChar("@")) & "] = " & spParam.ParameterName)
				End If

			Next

			If alstParams.Count > 0 Then strSQL = strSQL & " WHERE " & Join(alstParams.ToArray(), " AND ")
			strSQL = strSQL & " ORDER BY " & strOrderBy

            Using sqlCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                sqlCommand.Parameters.AddRange(aspParams)
                Using adpAdapter As SqlDataAdapter = New SqlDataAdapter(sqlCommand)
                    dtResults = New clsDtItems
                    adpAdapter.Fill(dtResults)
                End Using
            End Using

		Catch exThreadAbort As Threading.ThreadAbortException
			' Trapping it here causes "Response.End();" to fail, so rethrow it
			Throw

		Catch exError As Exception
			Throw New ApplicationException("clsDbItems.GetDataTable: Error retrieving data from table ""Items"": " & exError.Message, exError)
		End Try

		Return dtResults

	End Function

	''' <summary>Extracts all records from table [Items] matching the <paramref name="guidID">specified primary key values</paramref>.</summary>
	''' <param name="scConnection">The sql connection.</param>
	''' <param name="guidID">The primary key ID.</param>
	''' <returns>A <see cref="clsDtItems">tblItemsDataTable</see> object containing the records.</returns>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
    Friend Shared Function GetDataTable(ByVal scConnection As SqlConnection, ByVal guidID As Guid) As clsDtItems

		Dim dtResults As clsDtItems

		Try
            Dim strSQL As String
            strSQL = "SELECT [ID], [ItemGroup], [ItemNumber], [ItemDescription], [BasePrice], [Price] " & _
                     "FROM [Items] " & _
                     "WHERE [ID] = @ID"
            Using sqlCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                sqlCommand.Parameters.AddWithValue("@ID", guidID)
                Using adpAdapter As SqlDataAdapter = New SqlDataAdapter(sqlCommand)
                    dtResults = New clsDtItems
                    adpAdapter.Fill(dtResults)
                End Using
            End Using

		Catch exThreadAbort As Threading.ThreadAbortException
			' Trapping it here causes "Response.End();" to fail, so rethrow it
			Throw

		Catch exError As Exception
            Throw New ApplicationException("clsDbItems.GetDataTable: Error retrieving data from table ""Items"": " & exError.Message, exError)
		End Try

		Return dtResults

	End Function

	''' <summary>Extracts all records from table [Items] matching the <paramref name="guidID">specified primary key values</paramref> sorted by <paramref name="strOrderBy">sort expression</paramref>.</summary>
	''' <param name="strOrderBy">A comma-delimited list of columns and direction to sort by.</param>
	''' <param name="scConnection">The sql connection.</param>
	''' <param name="guidID">The primary key ID.</param>
	''' <returns>A <see cref="clsDtItems">tblItemsDataTable</see> object containing the records.</returns>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
    Friend Shared Function GetDataTableSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection, ByVal guidID As Guid) As clsDtItems

		Dim dtResults As clsDtItems

		Try
			strOrderBy = BuildOrderBy(strOrderBy)
            Dim strSQL As String
            strSQL = "SELECT [ID], [ItemGroup], [ItemNumber], [ItemDescription], [BasePrice], [Price] " & _
                     "FROM [Items] " & _
                     "WHERE [ID] = @ID " & _
                     "ORDER BY " & strOrderBy
            Using sqlCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                sqlCommand.Parameters.AddWithValue("@ID", guidID)
                Using adpAdapter As SqlDataAdapter = New SqlDataAdapter(sqlCommand)
                    dtResults = New clsDtItems
                    adpAdapter.Fill(dtResults)
                End Using
            End Using

		Catch exThreadAbort As Threading.ThreadAbortException
			' Trapping it here causes "Response.End();" to fail, so rethrow it
			Throw

		Catch exError As Exception
            Throw New ApplicationException("clsDbItems.GetDataTable: Error retrieving data from table ""Items"": " & exError.Message, exError)
		End Try

		Return dtResults

	End Function

#End Region

#Region "Getting a DataSet - Old School (using existing connection)"

	''' <summary>Extracts all records from table [Items].</summary>
	''' <param name="scConnection">The sql connection.</param>
	''' <returns>A <see cref="clsDsItems">clsDsItems</see> object containing the records.</returns>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
	Friend Shared Function GetDataSet(ByVal scConnection As SqlConnection) As clsDsItems

		Dim dsResults As clsDsItems

		Try
            Dim strSQL As String
            strSQL = "SELECT [ID], [ItemGroup], [ItemNumber], [ItemDescription], [BasePrice], [Price] " & _
                     "FROM [Items]"
            Using sqlCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                Using adpAdapter As SqlDataAdapter = New SqlDataAdapter(sqlCommand)
                    dsResults = New clsDsItems
                    adpAdapter.Fill(dsResults, "Items")
                End Using
            End Using

		Catch exThreadAbort As Threading.ThreadAbortException
			' Trapping it here causes "Response.End();" to fail, so rethrow it
			Throw

		Catch exError As Exception
			Throw New ApplicationException("clsDbItems.GetDataSet: Error retrieving data from table ""Items"": " & exError.Message, exError)
		End Try

		Return dsResults

	End Function

	''' <summary>Extracts all records from table [Items] sorted by <paramref name="strOrderBy">sort expression</paramref>.</summary>
	''' <param name="strOrderBy">A comma-delimited list of columns and direction to sort by.</param>
	''' <param name="scConnection">The sql connection.</param>
	''' <returns>A <see cref="clsDsItems">clsDsItems</see> object containing the records.</returns>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
	Friend Shared Function GetDataSetSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection) As clsDsItems

		Dim dsResults As clsDsItems

		Try
			strOrderBy = BuildOrderBy(strOrderBy)
            Dim strSQL As String
            strSQL = "SELECT [ID], [ItemGroup], [ItemNumber], [ItemDescription], [BasePrice], [Price] " & _
                     "FROM [Items] " & _
                     "ORDER BY " & strOrderBy
            Using sqlCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                Using adpAdapter As SqlDataAdapter = New SqlDataAdapter(sqlCommand)
                    dsResults = New clsDsItems
                    adpAdapter.Fill(dsResults, "Items")
                End Using
            End Using

		Catch exThreadAbort As Threading.ThreadAbortException
			' Trapping it here causes "Response.End();" to fail, so rethrow it
			Throw

		Catch exError As Exception
			Throw New ApplicationException("clsDbItems.GetDataSet: Error retrieving data from table ""Items"": " & exError.Message, exError)
		End Try

		Return dsResults

	End Function

	''' <summary>Extracts all records from table [Items] matching the <paramref name="aspParams">specified conditions</paramref>.</summary>
	''' <param name="scConnection">The sql connection.</param>
	''' <param name="aspParams">One or more parameters.
	''' <example>GetDataSet(New SqlParameter("@Param1", SqlDbType.NVarChar, 255), New SqlParameter("@Param2", SqlDbType.NVarChar, 50))</example>
	''' </param>
	''' <returns>A <see cref="clsDsItems">clsDsItems</see> object containing the records.</returns>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
	Friend Shared Function GetDataSet(ByVal scConnection As SqlConnection, ByVal ParamArray aspParams() As SqlParameter) As clsDsItems

		Dim dsResults As clsDsItems

		Try
			Dim strSQL As String
			Dim alstParams As List(Of String) = New List(Of String)
			Dim spParam As SqlParameter

			strSQL = "SELECT [ID], [ItemGroup], [ItemNumber], [ItemDescription], [BasePrice], [Price] FROM [Items]"

			' Build the SQL by adding one condition at a time
			For Each spParam In aspParams

				' Does the parameter name include the leading '@'?
				If Not spParam.ParameterName.StartsWith("@") Then
					Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
				End If

				' Add the condition
				alstParams.Add("[" & spParam.ParameterName.Trim(CChar("@")) & "] = " & spParam.ParameterName)

			Next

			If alstParams.Count > 0 Then strSQL = strSQL & " WHERE " & Join(alstParams.ToArray(), " AND ")

            Using sqlCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                sqlCommand.Parameters.AddRange(aspParams)
                Using adpAdapter As SqlDataAdapter = New SqlDataAdapter(sqlCommand)
                    dsResults = New clsDsItems
                    adpAdapter.Fill(dsResults, "Items")
                End Using
            End Using

		Catch exThreadAbort As Threading.ThreadAbortException
			' Trapping it here causes "Response.End();" to fail, so rethrow it
			Throw

		Catch exError As Exception
			Throw New ApplicationException("clsDbItems.GetDataSet: Error retrieving data from table ""Items"": " & exError.Message, exError)
		End Try

		Return dsResults

	End Function

	''' <summary>Extracts all records from table [Items] matching the <paramref name="aspParams">specified conditions</paramref> sorted by <paramref name="strOrderBy">sort expression</paramref>.</summary>
	''' <param name="strOrderBy">A comma-delimited list of columns and direction to sort by.</param>
	''' <param name="scConnection">The sql connection.</param>
	''' <param name="aspParams">One or more parameters.
	''' <example>GetDataSet("Param1 ASC, Param2 DESC", New SqlParameter("@Param1", SqlDbType.NVarChar, 255), New SqlParameter("@Param2", SqlDbType.NVarChar, 50))</example>
	''' </param>
	''' <returns>A <see cref="clsDsItems">clsDsItems</see> object containing the records.</returns>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
	Friend Shared Function GetDataSetSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection, ByVal ParamArray aspParams() As SqlParameter) As clsDsItems

		Dim dsResults As clsDsItems

		Try
			strOrderBy = BuildOrderBy(strOrderBy)
			Dim strSQL As String
			Dim alstParams As List(Of String) = New List(Of String)
			Dim spParam As SqlParameter

			strSQL = "SELECT [ID], [ItemGroup], [ItemNumber], [ItemDescription], [BasePrice], [Price] FROM [Items]"

			' Build the SQL by adding one condition at a time
			For Each spParam In aspParams

				' Does the parameter name include the leading '@'?
				If Not spParam.ParameterName.StartsWith("@") Then
					Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
				End If

				' Add the condition
				alstParams.Add("[" & spParam.ParameterName.Trim(CChar("@")) & "] = " & spParam.ParameterName)

			Next

			If alstParams.Count > 0 Then strSQL = strSQL & " WHERE " & Join(alstParams.ToArray(), " AND ")
			strSQL = strSQL & " ORDER BY " & strOrderBy

            Using sqlCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                sqlCommand.Parameters.AddRange(aspParams)
                Using adpAdapter As SqlDataAdapter = New SqlDataAdapter(sqlCommand)
                    dsResults = New clsDsItems
                    adpAdapter.Fill(dsResults, "Items")
                End Using
            End Using

		Catch exThreadAbort As Threading.ThreadAbortException
			' Trapping it here causes "Response.End();" to fail, so rethrow it
			Throw

		Catch exError As Exception
			Throw New ApplicationException("clsDbItems.GetDataSet: Error retrieving data from table ""Items"": " & exError.Message, exError)
		End Try

		Return dsResults

	End Function

	''' <summary>Extracts all records from table [Items] matching the <paramref name="aspParams">LIKE conditions</paramref>.</summary>
	''' <param name="scConnection">The sql connection.</param>
	''' <param name="aspParams">One or more parameters.
	''' <example>GetDataSetLike(New SqlParameter("@Param1", SqlDbType.NVarChar, 255), New SqlParameter("@Param2", SqlDbType.NVarChar, 50))</example>
	''' </param>
	''' <returns>A <see cref="clsDsItems">clsDsItems</see> object containing the records.</returns>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
	Friend Shared Function GetDataSetLike(ByVal scConnection As SqlConnection, ByVal ParamArray aspParams() As SqlParameter) As clsDsItems

		Dim dsResults As clsDsItems

		Try
			Dim strSQL As String
			Dim alstParams As List(Of String) = New List(Of String)
			Dim spParam As SqlParameter

			strSQL = "SELECT [ID], [ItemGroup], [ItemNumber], [ItemDescription], [BasePrice], [Price] FROM [Items]"

			' Build the SQL by adding one condition at a time
			For Each spParam In aspParams

				' Does the parameter name include the leading '@'?
				If Not spParam.ParameterName.StartsWith("@") Then
					Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
				End If

				' Add the condition
				If TypeOf spParam.Value Is String Then
					alstParams.Add("[" & spParam.ParameterName.Trim(CChar("@")) & "] LIKE " & spParam.ParameterName)
				Else
					alstParams.Add("[" & spParam.ParameterName.Trim(CChar("@")) & "] = " & spParam.ParameterName)
				End If

			Next

			If alstParams.Count > 0 Then strSQL = strSQL & " WHERE " & Join(alstParams.ToArray(), " AND ")

            Using sqlCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                sqlCommand.Parameters.AddRange(aspParams)
                Using adpAdapter As SqlDataAdapter = New SqlDataAdapter(sqlCommand)
                    dsResults = New clsDsItems
                    adpAdapter.Fill(dsResults, "Items")
                End Using
            End Using

		Catch exThreadAbort As Threading.ThreadAbortException
			' Trapping it here causes "Response.End();" to fail, so rethrow it
			Throw

		Catch exError As Exception
			Throw New ApplicationException("clsDbItems.GetDataSet: Error retrieving data from table ""Items"": " & exError.Message, exError)
		End Try

		Return dsResults

	End Function

	''' <summary>Extracts all records from table [Items] matching the <paramref name="aspParams">LIKE conditions</paramref> sorted by <paramref name="strOrderBy">sort expression</paramref>.</summary>
	''' <param name="strOrderBy">A comma-delimited list of columns and direction to sort by.</param>
	''' <param name="scConnection">The sql connection.</param>
	''' <param name="aspParams">One or more parameters.
	''' <example>GetDataSetLike("Param1 ASC, Param2 DESC", New SqlParameter("@Param1", SqlDbType.NVarChar, 255), New SqlParameter("@Param2", SqlDbType.NVarChar, 50))</example>
	''' </param>
	''' <returns>A <see cref="clsDsItems">clsDsItems</see> object containing the records.</returns>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
	Friend Shared Function GetDataSetLikeSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection, ByVal ParamArray aspParams() As SqlParameter) As clsDsItems

		Dim dsResults As clsDsItems

		Try
			strOrderBy = BuildOrderBy(strOrderBy)
			Dim strSQL As String
			Dim alstParams As List(Of String) = New List(Of String)
			Dim spParam As SqlParameter

			strSQL = "SELECT [ID], [ItemGroup], [ItemNumber], [ItemDescription], [BasePrice], [Price] FROM [Items]"

			' Build the SQL by adding one condition at a time
			For Each spParam In aspParams

				' Does the parameter name include the leading '@'?
				If Not spParam.ParameterName.StartsWith("@") Then
					Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
				End If

				' Add the condition
				If TypeOf spParam.Value Is String Then
					alstParams.Add("[" & spParam.ParameterName.Trim(CChar("@")) & "] LIKE " & spParam.ParameterName)
				Else
					alstParams.Add("[" & spParam.ParameterName.Trim(CChar("@")) & "] = " & spParam.ParameterName)
				End If

			Next

			If alstParams.Count > 0 Then strSQL = strSQL & " WHERE " & Join(alstParams.ToArray(), " AND ")
			strSQL = strSQL & " ORDER BY " & strOrderBy

            Using sqlCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                sqlCommand.Parameters.AddRange(aspParams)
                Using adpAdapter As SqlDataAdapter = New SqlDataAdapter(sqlCommand)
                    dsResults = New clsDsItems
                    adpAdapter.Fill(dsResults, "Items")
                End Using
            End Using

		Catch exThreadAbort As Threading.ThreadAbortException
			' Trapping it here causes "Response.End();" to fail, so rethrow it
			Throw

		Catch exError As Exception
			Throw New ApplicationException("clsDbItems.GetDataSet: Error retrieving data from table ""Items"": " & exError.Message, exError)
		End Try

		Return dsResults

	End Function

	''' <summary>Extracts all records from table [Items] matching the <paramref name="guidID">specified primary key values</paramref>.</summary>
	''' <param name="scConnection">The sql connection.</param>
	''' <param name="guidID">The primary key ID.</param>
	''' <returns>A <see cref="clsDsItems">clsDsItems</see> object containing the records.</returns>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
    Friend Shared Function GetDataSet(ByVal scConnection As SqlConnection, ByVal guidID As Guid) As clsDsItems

		Dim dsResults As clsDsItems

		Try
            Dim strSQL As String
            strSQL = "SELECT [ID], [ItemGroup], [ItemNumber], [ItemDescription], [BasePrice], [Price] " & _
                     "FROM [Items] " & _
                     "WHERE [ID] = @ID"
            Using sqlCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                sqlCommand.Parameters.AddWithValue("@ID", guidID)
                Using adpAdapter As SqlDataAdapter = New SqlDataAdapter(sqlCommand)
                    dsResults = New clsDsItems
                    adpAdapter.Fill(dsResults, "Items")
                End Using
            End Using

		Catch exThreadAbort As Threading.ThreadAbortException
			' Trapping it here causes "Response.End();" to fail, so rethrow it
			Throw

		Catch exError As Exception
			Throw New ApplicationException("clsDbItems.GetDataSet: Error retrieving data from table ""Items"": " & exError.Message, exError)
		End Try

		Return dsResults

	End Function

	''' <summary>Extracts all records from table [Items] matching the <paramref name="guidID">specified primary key values</paramref> sorted by <paramref name="strOrderBy">sort expression</paramref>.</summary>
	''' <param name="strOrderBy">A comma-delimited list of columns and direction to sort by.</param>
	''' <param name="scConnection">The sql connection.</param>
	''' <param name="guidID">The primary key ID.</param>
	''' <returns>A <see cref="clsDsItems">clsDsItems</see> object containing the records.</returns>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
    Friend Shared Function GetDataSetSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection, ByVal guidID As Guid) As clsDsItems

		Dim dsResults As clsDsItems

		Try
			strOrderBy = BuildOrderBy(strOrderBy)
            Dim strSQL As String
            strSQL = "SELECT [ID], [ItemGroup], [ItemNumber], [ItemDescription], [BasePrice], [Price] " & _
                     "FROM [Items] " & _
                     "WHERE [ID] = @ID " & _
                     "ORDER BY " & strOrderBy
            Using sqlCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                sqlCommand.Parameters.AddWithValue("@ID", guidID)
                Using adpAdapter As SqlDataAdapter = New SqlDataAdapter(sqlCommand)
                    dsResults = New clsDsItems
                    adpAdapter.Fill(dsResults, "Items")
                End Using
            End Using

		Catch exThreadAbort As Threading.ThreadAbortException
			' Trapping it here causes "Response.End();" to fail, so rethrow it
			Throw

		Catch exError As Exception
			Throw New ApplicationException("clsDbItems.GetDataSet: Error retrieving data from table ""Items"": " & exError.Message, exError)
		End Try

		Return dsResults

	End Function

	''' <summary>Extracts a single (or no) record from table [Items] matching the <paramref name="guidID">specified primary key values</paramref>.</summary>
	''' <param name="scConnection">The sql connection.</param>
	''' <param name="guidID">The primary key ID.</param>
	''' <returns>A <see cref="clsDsItems">clsDsItems</see> object containing the record.</returns>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
    Friend Shared Function GetRecord(ByVal scConnection As SqlConnection, ByVal guidID As Guid) As clsDsItems

		Dim dsResults As clsDsItems

		Try
            Dim strSQL As String
            strSQL = "SELECT [ID], [ItemGroup], [ItemNumber], [ItemDescription], [BasePrice], [Price] " & _
                     "FROM [Items] " & _
                     "WHERE [ID] = @ID"
            Using sqlCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                sqlCommand.Parameters.AddWithValue("@ID", guidID)
                Using adpAdapter As SqlDataAdapter = New SqlDataAdapter(sqlCommand)
                    dsResults = New clsDsItems
                    adpAdapter.Fill(dsResults, "Items")
                End Using
            End Using

		Catch exThreadAbort As Threading.ThreadAbortException
			' Trapping it here causes "Response.End();" to fail, so rethrow it
			Throw

		Catch exError As Exception
			Throw New ApplicationException("clsDbItems.GetRecord: Error retrieving data from table ""Items"": " & exError.Message, exError)
		End Try

		Return dsResults

	End Function

	''' <summary>Extracts a single (or no) record from table [Items] matching the <paramref name="aspParams">specified conditions</paramref>.</summary>
	''' <param name="scConnection">The sql connection.</param>
	''' <param name="aspParams">One or more parameters.
	''' <example>GetRecord(New SqlParameter("@Param1", SqlDbType.NVarChar, 255), New SqlParameter("@Param2", SqlDbType.NVarChar, 50))</example>
	''' </param>
	''' <returns>A <see cref="clsDsItems">clsDsItems</see> object containing the record.</returns>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
	Friend Shared Function GetRecord(ByVal scConnection As SqlConnection, ByVal ParamArray aspParams() As SqlParameter) As clsDsItems

		Dim dsResults As clsDsItems

		Try
			Dim strSQL As String
			Dim alstParams As List(Of String) = New List(Of String)

			strSQL = "SELECT [ID], [ItemGroup], [ItemNumber], [ItemDescription], [BasePrice], [Price] FROM [Items]"

			' Build the SQL by adding one condition at a time
			For Each spParam As SqlParameter In aspParams

				' Does the parameter name include the leading '@'?
				If Not spParam.ParameterName.StartsWith("@") Then
					Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
				End If

				' Add the condition
				alstParams.Add("[" & spParam.ParameterName.Trim(CChar("@")) & "] = " & spParam.ParameterName)

			Next

			If alstParams.Count > 0 Then strSQL = strSQL & " WHERE " & Join(alstParams.ToArray(), " AND ")

            Using sqlCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                sqlCommand.Parameters.AddRange(aspParams)
                Using adpAdapter As SqlDataAdapter = New SqlDataAdapter(sqlCommand)
                    dsResults = New clsDsItems
                    adpAdapter.Fill(dsResults, "Items")
                End Using
            End Using

		Catch exThreadAbort As Threading.ThreadAbortException
			' Trapping it here causes "Response.End();" to fail, so rethrow it
			Throw

		Catch exError As Exception
			Throw New ApplicationException("clsDbItems.GetRecord: Error retrieving data from table ""Items"": " & exError.Message, exError)
		End Try

		Return dsResults

	End Function

	''' <summary>Extracts a single (or no) record from table [Items] matching the <paramref name="aspParams">LIKE conditions</paramref>.</summary>
	''' <param name="scConnection">The sql connection.</param>
	''' <param name="aspParams">One or more parameters.
	''' <example>GetRecordLike(New SqlParameter("@Param1", SqlDbType.NVarChar, 255), New SqlParameter("@Param2", SqlDbType.NVarChar, 50))</example>
	''' </param>
	''' <returns>A <see cref="clsDsItems">clsDsItems</see> object containing the record.</returns>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
	Friend Shared Function GetRecordLike(ByVal scConnection As SqlConnection, ByVal ParamArray aspParams() As SqlParameter) As clsDsItems

		Dim dsResults As clsDsItems

		Try
			Dim strSQL As String
			Dim alstParams As List(Of String) = New List(Of String)
			Dim spParam As SqlParameter

			strSQL = "SELECT [ID], [ItemGroup], [ItemNumber], [ItemDescription], [BasePrice], [Price] FROM [Items]"

			' Build the SQL by adding one condition at a time
			For Each spParam In aspParams

				' Does the parameter name include the leading '@'?
				If Not spParam.ParameterName.StartsWith("@") Then
					Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
				End If

				' Add the condition
				If TypeOf spParam.Value Is String Then
					alstParams.Add("[" & spParam.ParameterName.Trim(CChar("@")) & "] LIKE " & spParam.ParameterName)
				Else
					alstParams.Add("[" & spParam.ParameterName.Trim(CChar("@")) & "] = " & spParam.ParameterName)
				End If

			Next

			If alstParams.Count > 0 Then strSQL = strSQL & " WHERE " & Join(alstParams.ToArray(), " AND ")

            Using sqlCommand As SqlCommand = New SqlCommand(strSQL, scConnection)
                sqlCommand.Parameters.AddRange(aspParams)
                Using adpAdapter As SqlDataAdapter = New SqlDataAdapter(sqlCommand)
                    dsResults = New clsDsItems
                    adpAdapter.Fill(dsResults, "Items")
                End Using
            End Using

		Catch exThreadAbort As Threading.ThreadAbortException
			' Trapping it here causes "Response.End();" to fail, so rethrow it
			Throw

		Catch exError As Exception
			Throw New ApplicationException("clsDbItems.GetRecord: Error retrieving data from table ""Items"": " & exError.Message, exError)
		End Try

		Return dsResults

	End Function

#End Region

#Region "Getting a DataRow - Old School (using existing connection and transaction)"

	''' <summary>Extracts a single (or no) record from table [Items].</summary>
	''' <param name="scConnection">The sql connection.</param>
	''' <param name="stTransaction">The sql transaction.</param>
	''' <returns>A <see cref="clsDrItems">tblItemsRow</see> object containing the record.</returns>
	''' <remarks>Returns <b>NOTHING</b> if no records are found.</remarks>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
	Friend Shared Function GetDataRow(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As clsDrItems

		Dim drRow As clsDrItems = Nothing

		Try
            Dim strSQL As String
            strSQL = "SELECT [ID], [ItemGroup], [ItemNumber], [ItemDescription], [BasePrice], [Price] " & _
                     "FROM [Items]"
            ' stTransaction must be the transaction pending on scConnection, or SqlCommand refuses
            ' to run. Reads inside it see the transaction's own uncommitted changes.
            Using sqlCommand As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction)
                Using adpAdapter As SqlDataAdapter = New SqlDataAdapter(sqlCommand)
                    Using dtTable As clsDtItems = New clsDtItems
                        adpAdapter.Fill(dtTable)
                        If dtTable.Rows.Count > 0 Then drRow = CType(dtTable.Rows(0), clsDrItems)
                    End Using
                End Using
            End Using

		Catch exThreadAbort As Threading.ThreadAbortException
			' Trapping it here causes "Response.End();" to fail, so rethrow it
			Throw

		Catch exError As Exception
            Throw New ApplicationException("clsDbItems.GetDataRow: Error retrieving data from table ""Items"": " & exError.Message, exError)
		End Try

		Return drRow

	End Function

	''' <summary>Extracts a single (or no) record from table [Items].</summary>
	''' <param name="scConnection">The sql connection.</param>
	''' <param name="stTransaction">The sql transaction.</param>
	''' <param name="aspParams">One or more parameters.
	''' <example>GetDataRow(New SqlParameter("@Param1", SqlDbType.NVarChar, 255), New SqlParameter("@Param2", SqlDbType.NVarChar, 50))</example>
	''' </param>
	''' <returns>A <see cref="clsDrItems">tblItemsRow</see> object containing the record.</returns>
	''' <remarks>Returns <b>NOTHING</b> if no records are found.</remarks>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
	Friend Shared Function GetDataRow(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal ParamArray aspParams() As SqlParameter) As clsDrItems

		Dim drRow As clsDrItems = Nothing

		Try
			Dim strSQL As String
			Dim alstParams As List(Of String) = New List(Of String)
			Dim spParam As SqlParameter

			strSQL = "SELECT [ID], [ItemGroup], [ItemNumber], [ItemDescription], [BasePrice], [Price] FROM [Items]"

			' Build the SQL by adding one condition at a time
			For Each spParam In aspParams

				' Does the parameter name include the leading '@'?
				If Not spParam.ParameterName.StartsWith("@") Then
					Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
				End If

				' Add the condition
				alstParams.Add("[" & spParam.ParameterName.Trim(CChar("@")) & "] = " & spParam.ParameterName)

			Next

			If alstParams.Count > 0 Then strSQL = strSQL & " WHERE " & Join(alstParams.ToArray(), " AND ")

            Using sqlCommand As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction)
                sqlCommand.Parameters.AddRange(aspParams)
                Using adpAdapter As SqlDataAdapter = New SqlDataAdapter(sqlCommand)
                    Using dtTable As clsDtItems = New clsDtItems
                        adpAdapter.Fill(dtTable)
                        If dtTable.Rows.Count > 0 Then drRow = CType(dtTable.Rows(0), clsDrItems)
                    End Using
                End Using
            End Using

		Catch exThreadAbort As Threading.ThreadAbortException
			' Trapping it here causes "Response.End();" to fail, so rethrow it
			Throw

		Catch exError As Exception
			Throw New ApplicationException("clsDbItems.GetDataRow: Error retrieving data from table ""Items"": " & exError.Message, exError)
		End Try

		Return drRow

	End Function

	''' <summary>Extracts a single (or no) record from table [Items].</summary>
	''' <param name="scConnection">The sql connection.</param>
	''' <param name="stTransaction">The sql transaction.</param>
	''' <param name="aspParams">One or more parameters.
	''' <example>GetDataRow(New SqlParameter("@Param1", SqlDbType.NVarChar, 255), New SqlParameter("@Param2", SqlDbType.NVarChar, 50))</example>
	''' </param>
	''' <returns>A <see cref="clsDrItems">tblItemsRow</see> object containing the record.</returns>
	''' <remarks>Returns <b>NOTHING</b> if no records are found.</remarks>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
	Friend Shared Function GetDataRowLike(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal ParamArray aspParams() As SqlParameter) As clsDrItems

		Dim drRow As clsDrItems = Nothing

		Try
			Dim strSQL As String
			Dim alstParams As List(Of String) = New List(Of String)
			Dim spParam As SqlParameter

			strSQL = "SELECT [ID], [ItemGroup], [ItemNumber], [ItemDescription], [BasePrice], [Price] FROM [Items]"

			' Build the SQL by adding one condition at a time
			For Each spParam In aspParams

				' Does the parameter name include the leading '@'?
				If Not spParam.ParameterName.StartsWith("@") Then
					Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
				End If

				' Add the condition
				If TypeOf spParam.Value Is String Then
					alstParams.Add("[" & spParam.ParameterName.Trim(CChar("@")) & "] LIKE " & spParam.ParameterName)
				Else
					alstParams.Add("[" & spParam.ParameterName.Trim(CChar("@")) & "] = " & spParam.ParameterName)
				End If

			Next

			If alstParams.Count > 0 Then strSQL = strSQL & " WHERE " & Join(alstParams.ToArray(), " AND ")

            Using sqlCommand As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction)
                sqlCommand.Parameters.AddRange(aspParams)
                Using adpAdapter As SqlDataAdapter = New SqlDataAdapter(sqlCommand)
                    Using dtTable As clsDtItems = New clsDtItems
                        adpAdapter.Fill(dtTable)
                        If dtTable.Rows.Count > 0 Then drRow = CType(dtTable.Rows(0), clsDrItems)
                    End Using
                End Using
            End Using

		Catch exThreadAbort As Threading.ThreadAbortException
			' Trapping it here causes "Response.End();" to fail, so rethrow it
			Throw

		Catch exError As Exception
			Throw New ApplicationException("clsDbItems.GetDataRow: Error retrieving data from table ""Items"": " & exError.Message, exError)
		End Try

		Return drRow

	End Function

	''' <summary>Extracts a single (or no) record from table [Items] matching the <paramref name="guidID">specified primary key values</paramref>.</summary>
	''' <param name="scConnection">The sql connection.</param>
	''' <param name="stTransaction">The sql transaction.</param>
	''' <param name="guidID">The primary key ID.</param>
	''' <returns>A <see cref="clsDrItems">tblItemsRow</see> object containing the record.</returns>
	''' <remarks>Returns <b>NOTHING</b> if no records are found.</remarks>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
    Friend Shared Function GetDataRow(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal guidID As Guid) As clsDrItems

		Dim drRow As clsDrItems = Nothing

		Try
            Dim strSQL As String
            strSQL = "SELECT [ID], [ItemGroup], [ItemNumber], [ItemDescription], [BasePrice], [Price] " & _
                     "FROM [Items] " & _
                     "WHERE [ID] = @ID"
            ' The result is Nothing when no row has this ID, including a row deleted earlier in
            ' the same transaction.
            Using sqlCommand As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction)
                sqlCommand.Parameters.AddWithValue("@ID", guidID)
                Using adpAdapter As SqlDataAdapter = New SqlDataAdapter(sqlCommand)
                    Using dtTable As clsDtItems = New clsDtItems
                        adpAdapter.Fill(dtTable)
                        If dtTable.Rows.Count > 0 Then drRow = CType(dtTable.Rows(0), clsDrItems)
                    End Using
                End Using
            End Using

		Catch exThreadAbort As Threading.ThreadAbortException
			' Trapping it here causes "Response.End();" to fail, so rethrow it
			Throw

		Catch exError As Exception
            Throw New ApplicationException("clsDbItems.GetDataRow: Error retrieving data from table ""Items"": " & exError.Message, exError)
		End Try

		Return drRow

	End Function

#End Region

#Region "Getting a DataTable - Old School (using existing connection and transaction)"

	''' <summary>Extracts all records from table [Items].</summary>
	''' <param name="scConnection">The sql connection.</param>
	''' <param name="stTransaction">The sql transaction.</param>
	''' <returns>A <see cref="clsDtItems">tblItemsDataTable</see> object containing the records.</returns>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
	Friend Shared Function GetDataTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As clsDtItems

		Dim dtResults As clsDtItems

		Try
            Dim strSQL As String
            strSQL = "SELECT [ID], [ItemGroup], [ItemNumber], [ItemDescription], [BasePrice], [Price] " & _
                     "FROM [Items]"
            Using sqlCommand As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction)
                Using adpAdapter As SqlDataAdapter = New SqlDataAdapter(sqlCommand)
                    dtResults = New clsDtItems
                    adpAdapter.Fill(dtResults)
                End Using
            End Using

		Catch exThreadAbort As Threading.ThreadAbortException
			' Trapping it here causes "Response.End();" to fail, so rethrow it
			Throw

		Catch exError As Exception
			Throw New ApplicationException("clsDbItems.GetDataTable: Error retrieving data from table ""Items"": " & exError.Message, exError)
		End Try

		Return dtResults

	End Function

	''' <summary>Extracts all records from table [Items] sorted by <paramref name="strOrderBy">sort expression</paramref>.</summary>
	''' <param name="strOrderBy">A comma-delimited list of columns and direction to sort by.</param>
	''' <param name="scConnection">The sql connection.</param>
	''' <param name="stTransaction">The sql transaction.</param>
	''' <returns>A <see cref="clsDtItems">tblItemsDataTable</see> object containing the records.</returns>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
	Friend Shared Function GetDataTableSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As clsDtItems

		Dim dtResults As clsDtItems

		Try
			strOrderBy = BuildOrderBy(strOrderBy)
            Dim strSQL As String
            strSQL = "SELECT [ID], [ItemGroup], [ItemNumber], [ItemDescription], [BasePrice], [Price] " & _
                     "FROM [Items] " & _
                     "ORDER BY " & strOrderBy
            Using sqlCommand As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction)
                Using adpAdapter As SqlDataAdapter = New SqlDataAdapter(sqlCommand)
                    dtResults = New clsDtItems
                    adpAdapter.Fill(dtResults)
                End Using
            End Using

		Catch exThreadAbort As Threading.ThreadAbortException
			' Trapping it here causes "Response.End();" to fail, so rethrow it
			Throw

		Catch exError As Exception
			Throw New ApplicationException("clsDbItems.GetDataTable: Error retrieving data from table ""Items"": " & exError.Message, exError)
		End Try

		Return dtResults

	End Function

	''' <summary>Extracts all records from table [Items] matching the <paramref name="aspParams">specified conditions</paramref>.</summary>
	''' <param name="scConnection">The sql connection.</param>
	''' <param name="stTransaction">The sql transaction.</param>
	''' <param name="aspParams">One or more parameters.
	''' <example>GetDataTable(New SqlParameter("@Param1", SqlDbType.NVarChar, 255), New SqlParameter("@Param2", SqlDbType.NVarChar, 50))</example>
	''' </param>
	''' <returns>A <see cref="clsDtItems">tblItemsDataTable</see> object containing the records.</returns>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
	Friend Shared Function GetDataTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal ParamArray aspParams() As SqlParameter) As clsDtItems

		Dim dtResults As clsDtItems

		Try
			Dim strSQL As String
			Dim alstParams As List(Of String) = New List(Of String)
			Dim spParam As SqlParameter

			strSQL = "SELECT [ID], [ItemGroup], [ItemNumber], [ItemDescription], [BasePrice], [Price] FROM [Items]"

			' Build the SQL by adding one condition at a time
			For Each spParam In aspParams

				' Does the parameter name include the leading '@'?
				If Not spParam.ParameterName.StartsWith("@") Then
					Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
				End If

				' Add the condition
				alstParams.Add("[" & spParam.ParameterName.Trim(CChar("@")) & "] = " & spParam.ParameterName)

			Next

			If alstParams.Count > 0 Then strSQL = strSQL & " WHERE " & Join(alstParams.ToArray(), " AND ")

            Using sqlCommand As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction)
                sqlCommand.Parameters.AddRange(aspParams)
                Using adpAdapter As SqlDataAdapter = New SqlDataAdapter(sqlCommand)
                    dtResults = New clsDtItems
                    adpAdapter.Fill(dtResults)
                End Using
            End Using

		Catch exThreadAbort As Threading.ThreadAbortException
			' Trapping it here causes "Response.End();" to fail, so rethrow it
			Throw

		Catch exError As Exception
			Throw New ApplicationException("clsDbItems.GetDataTable: Error retrieving data from table ""Items"": " & exError.Message, exError)
		End Try

		Return dtResults

	End Function

	''' <summary>Extracts all records from table [Items] matching the <paramref name="aspParams">specified conditions</paramref> sorted by <paramref name="strOrderBy">sort expression</paramref>.</summary>
	''' <param name="strOrderBy">A comma-delimited list of columns and direction to sort by.</param>
	''' <param name="scConnection">The sql connection.</param>
	''' <param name="stTransaction">The sql transaction.</param>
	''' <param name="aspParams">One or more parameters.
	''' <example>GetDataTable("Param1 ASC, Param2 DESC", New SqlParameter("@Param1", SqlDbType.NVarChar, 255), New SqlParameter("@Param2", SqlDbType.NVarChar, 50))</example>
	''' </param>
	''' <returns>A <see cref="clsDtItems">tblItemsDataTable</see> object containing the records.</returns>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
	Friend Shared Function GetDataTableSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal ParamArray aspParams() As SqlParameter) As clsDtItems

		Dim dtResults As clsDtItems

		Try
			strOrderBy = BuildOrderBy(strOrderBy)
			Dim strSQL As String
			Dim alstParams As List(Of String) = New List(Of String)
			Dim spParam As SqlParameter

			strSQL = "SELECT [ID], [ItemGroup], [ItemNumber], [ItemDescription], [BasePrice], [Price] FROM [Items]"

			' Build the SQL by adding one condition at a time
			For Each spParam In aspParams

				' Does the parameter name include the leading '@'?
				If Not spParam.ParameterName.StartsWith("@") Then
					Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
				End If

				' Add the condition
				alstParams.Add("[" & spParam.ParameterName.Trim(CChar("@")) & "] = " & spParam.ParameterName)

			Next

			If alstParams.Count > 0 Then strSQL = strSQL & " WHERE " & Join(alstParams.ToArray(), " AND ")
			strSQL = strSQL & " ORDER BY " & strOrderBy

            Using sqlCommand As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction)
                sqlCommand.Parameters.AddRange(aspParams)
                Using adpAdapter As SqlDataAdapter = New SqlDataAdapter(sqlCommand)
                    dtResults = New clsDtItems
                    adpAdapter.Fill(dtResults)
                End Using
            End Using

		Catch exThreadAbort As Threading.ThreadAbortException
			' Trapping it here causes "Response.End();" to fail, so rethrow it
			Throw

		Catch exError As Exception
			Throw New ApplicationException("clsDbItems.GetDataTable: Error retrieving data from table ""Items"": " & exError.Message, exError)
		End Try

		Return dtResults

	End Function

	''' <summary>Extracts all records from table [Items] matching the <paramref name="aspParams">LIKE conditions</paramref>.</summary>
	''' <param name="scConnection">The sql connection.</param>
	''' <param name="stTransaction">The sql transaction.</param>
	''' <param name="aspParams">One or more parameters.
	''' <example>GetDataTableLike(New SqlParameter("@Param1", SqlDbType.NVarChar, 255), New SqlParameter("@Param2", SqlDbType.NVarChar, 50))</example>
	''' </param>
	''' <returns>A <see cref="clsDtItems">tblItemsDataTable</see> object containing the records.</returns>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
	Friend Shared Function GetDataTableLike(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal ParamArray aspParams() As SqlParameter) As clsDtItems

		Dim dtResults As clsDtItems

		Try
			Dim strSQL As String
			Dim alstParams As List(Of String) = New List(Of String)
			Dim spParam As SqlParameter

			strSQL = "SELECT [ID], [ItemGroup], [ItemNumber], [ItemDescription], [BasePrice], [Price] FROM [Items]"

			' Build the SQL by adding one condition at a time
			For Each spParam In aspParams

				' Does the parameter name include the leading '@'?
				If Not spParam.ParameterName.StartsWith("@") Then
					Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
				End If

				' Add the condition
				If TypeOf spParam.Value Is String Then
					alstParams.Add("[" & spParam.ParameterName.Trim(CChar("@")) & "] LIKE " & spParam.ParameterName)
				Else
					alstParams.Add("[" & spParam.ParameterName.Trim(CChar("@")) & "] = " & spParam.ParameterName)
				End If

			Next

			If alstParams.Count > 0 Then strSQL = strSQL & " WHERE " & Join(alstParams.ToArray(), " AND ")

            Using sqlCommand As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction)
                sqlCommand.Parameters.AddRange(aspParams)
                Using adpAdapter As SqlDataAdapter = New SqlDataAdapter(sqlCommand)
                    dtResults = New clsDtItems
                    adpAdapter.Fill(dtResults)
                End Using
            End Using

		Catch exThreadAbort As Threading.ThreadAbortException
			' Trapping it here causes "Response.End();" to fail, so rethrow it
			Throw

		Catch exError As Exception
			Throw New ApplicationException("clsDbItems.GetDataTable: Error retrieving data from table ""Items"": " & exError.Message, exError)
		End Try

		Return dtResults

	End Function

	''' <summary>Extracts all records from table [Items] matching the <paramref name="aspParams">LIKE conditions</paramref> sorted by <paramref name="strOrderBy">sort expression</paramref>.</summary>
	''' <param name="strOrderBy">A comma-delimited list of columns and direction to sort by.</param>
	''' <param name="scConnection">The sql connection.</param>
	''' <param name="stTransaction">The sql transaction.</param>
	''' <param name="aspParams">One or more parameters.
	''' <example>GetDataTableLike("Param1 ASC, Param2 DESC", New SqlParameter("@Param1", SqlDbType.NVarChar, 255), New SqlParameter("@Param2", SqlDbType.NVarChar, 50))</example>
	''' </param>
	''' <returns>A <see cref="clsDtItems">tblItemsDataTable</see> object containing the records.</returns>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
	Friend Shared Function GetDataTableLikeSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal ParamArray aspParams() As SqlParameter) As clsDtItems

		Dim dtResults As clsDtItems

		Try
			strOrderBy = BuildOrderBy(strOrderBy)
			Dim strSQL As String
			Dim alstParams As List(Of String) = New List(Of String)
			Dim spParam As SqlParameter

			strSQL = "SELECT [ID], [ItemGroup], [ItemNumber], [ItemDescription], [BasePrice], [Price] FROM [Items]"

			' Build the SQL by adding one condition at a time
			For Each spParam In aspParams

				' Does the parameter name include the leading '@'?
				If Not spParam.ParameterName.StartsWith("@") Then
					Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
				End If

				' Add the condition
				If TypeOf spParam.Value Is String Then
					alstParams.Add("[" & spParam.ParameterName.Trim(CChar("@")) & "] LIKE " & spParam.ParameterName)
				Else
					alstParams.Add("[" & spParam.ParameterName.Trim(CChar("@")) & "] = " & spParam.ParameterName)
				End If

			Next

			If alstParams.Count > 0 Then strSQL = strSQL & " WHERE " & Join(alstParams.ToArray(), " AND ")
			strSQL = strSQL & " ORDER BY " & strOrderBy

            Using sqlCommand As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction)
                sqlCommand.Parameters.AddRange(aspParams)
                Using adpAdapter As SqlDataAdapter = New SqlDataAdapter(sqlCommand)
                    dtResults = New clsDtItems
                    adpAdapter.Fill(dtResults)
                End Using
            End Using

		Catch exThreadAbort As Threading.ThreadAbortException
			' Trapping it here causes "Response.End();" to fail, so rethrow it
			Throw

		Catch exError As Exception
			Throw New ApplicationException("clsDbItems.GetDataTable: Error retrieving data from table ""Items"": " & exError.Message, exError)
		End Try

		Return dtResults

	End Function

	''' <summary>Extracts all records from table [Items] matching the <paramref name="guidID">specified primary key values</paramref>.</summary>
	''' <param name="scConnection">The sql connection.</param>
	''' <param name="stTransaction">The sql transaction.</param>
	''' <param name="guidID">The primary key ID.</param>
	''' <returns>A <see cref="clsDtItems">tblItemsDataTable</see> object containing the records.</returns>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
    Friend Shared Function GetDataTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal guidID As Guid) As clsDtItems

		Dim dtResults As clsDtItems

		Try
            Dim strSQL As String
            strSQL = "SELECT [ID], [ItemGroup], [ItemNumber], [ItemDescription], [BasePrice], [Price] " & _
                     "FROM [Items] " & _
                     "WHERE [ID] = @ID"
            Using sqlCommand As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction)
                sqlCommand.Parameters.AddWithValue("@ID", guidID)
                Using adpAdapter As SqlDataAdapter = New SqlDataAdapter(sqlCommand)
                    dtResults = New clsDtItems
                    adpAdapter.Fill(dtResults)
                End Using
            End Using

		Catch exThreadAbort As Threading.ThreadAbortException
			' Trapping it here causes "Response.End();" to fail, so rethrow it
			Throw

		Catch exError As Exception
            Throw New ApplicationException("clsDbItems.GetDataTable: Error retrieving data from table ""Items"": " & exError.Message, exError)
		End Try

		Return dtResults

	End Function

	''' <summary>Extracts all records from table [Items] matching the <paramref name="guidID">specified primary key values</paramref> sorted by <paramref name="strOrderBy">sort expression</paramref>.</summary>
	''' <param name="strOrderBy">A comma-delimited list of columns and direction to sort by.</param>
	''' <param name="scConnection">The sql connection.</param>
	''' <param name="stTransaction">The sql transaction.</param>
	''' <param name="guidID">The primary key ID.</param>
	''' <returns>A <see cref="clsDtItems">tblItemsDataTable</see> object containing the records.</returns>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
    Friend Shared Function GetDataTableSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal guidID As Guid) As clsDtItems

		Dim dtResults As clsDtItems

		Try
			strOrderBy = BuildOrderBy(strOrderBy)
            Dim strSQL As String
            strSQL = "SELECT [ID], [ItemGroup], [ItemNumber], [ItemDescription], [BasePrice], [Price] " & _
                     "FROM [Items] " & _
                     "WHERE [ID] = @ID " & _
                     "ORDER BY " & strOrderBy
            Using sqlCommand As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction)
                sqlCommand.Parameters.AddWithValue("@ID", guidID)
                Using adpAdapter As SqlDataAdapter = New SqlDataAdapter(sqlCommand)
                    dtResults = New clsDtItems
                    adpAdapter.Fill(dtResults)
                End Using
            End Using

		Catch exThreadAbort As Threading.ThreadAbortException
			' Trapping it here causes "Response.End();" to fail, so rethrow it
			Throw

		Catch exError As Exception
            Throw New ApplicationException("clsDbItems.GetDataTable: Error retrieving data from table ""Items"": " & exError.Message, exError)
		End Try

		Return dtResults

	End Function

#End Region

#Region "Getting a DataSet - Old School (using existing connection and transaction)"

	''' <summary>Extracts all records from table [Items].</summary>
	''' <param name="scConnection">The sql connection.</param>
	''' <param name="stTransaction">The sql transaction.</param>
	''' <returns>A <see cref="clsDsItems">clsDsItems</see> object containing the records.</returns>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
	Friend Shared Function GetDataSet(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As clsDsItems

		Dim dsResults As clsDsItems

		Try
            Dim strSQL As String
            strSQL = "SELECT [ID], [ItemGroup], [ItemNumber], [ItemDescription], [BasePrice], [Price] " & _
                     "FROM [Items]"
            Using sqlCommand As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction)
                Using adpAdapter As SqlDataAdapter = New SqlDataAdapter(sqlCommand)
                    dsResults = New clsDsItems
                    adpAdapter.Fill(dsResults, "Items")
                End Using
            End Using

		Catch exThreadAbort As Threading.ThreadAbortException
			' Trapping it here causes "Response.End();" to fail, so rethrow it
			Throw

		Catch exError As Exception
			Throw New ApplicationException("clsDbItems.GetDataSet: Error retrieving data from table ""Items"": " & exError.Message, exError)
		End Try

		Return dsResults

	End Function

	''' <summary>Extracts all records from table [Items] sorted by <paramref name="strOrderBy">sort expression</paramref>.</summary>
	''' <param name="strOrderBy">A comma-delimited list of columns and direction to sort by.</param>
	''' <param name="scConnection">The sql connection.</param>
	''' <param name="stTransaction">The sql transaction.</param>
	''' <returns>A <see cref="clsDsItems">clsDsItems</see> object containing the records.</returns>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
	Friend Shared Function GetDataSetSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As clsDsItems

		Dim dsResults As clsDsItems

		Try
			strOrderBy = BuildOrderBy(strOrderBy)
            Dim strSQL As String
            strSQL = "SELECT [ID], [ItemGroup], [ItemNumber], [ItemDescription], [BasePrice], [Price] " & _
                     "FROM [Items] " & _
                     "ORDER BY " & strOrderBy
            Using sqlCommand As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction)
                Using adpAdapter As SqlDataAdapter = New SqlDataAdapter(sqlCommand)
                    dsResults = New clsDsItems
                    adpAdapter.Fill(dsResults, "Items")
                End Using
            End Using

		Catch exThreadAbort As Threading.ThreadAbortException
			' Trapping it here causes "Response.End();" to fail, so rethrow it
			Throw

		Catch exError As Exception
			Throw New ApplicationException("clsDbItems.GetDataSet: Error retrieving data from table ""Items"": " & exError.Message, exError)
		End Try

		Return dsResults

	End Function

	''' <summary>Extracts all records from table [Items] matching the <paramref name="aspParams">specified conditions</paramref>.</summary>
	''' <param name="scConnection">The sql connection.</param>
	''' <param name="stTransaction">The sql transaction.</param>
	''' <param name="aspParams">One or more parameters.
	''' <example>GetDataSet(New SqlParameter("@Param1", SqlDbType.NVarChar, 255), New SqlParameter("@Param2", SqlDbType.NVarChar, 50))</example>
	''' </param>
	''' <returns>A <see cref="clsDsItems">clsDsItems</see> object containing the records.</returns>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
	Friend Shared Function GetDataSet(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal ParamArray aspParams() As SqlParameter) As clsDsItems

		Dim dsResults As clsDsItems

		Try
			Dim strSQL As String
			Dim alstParams As List(Of String) = New List(Of String)
			Dim spParam As SqlParameter

			strSQL = "SELECT [ID], [ItemGroup], [ItemNumber], [ItemDescription], [BasePrice], [Price] FROM [Items]"

			' Build the SQL by adding one condition at a time
			For Each spParam In aspParams

				' Does the parameter name include the leading '@'?
				If Not spParam.ParameterName.StartsWith("@") Then
					Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
				End If

				' Add the condition
				alstParams.Add("[" & spParam.ParameterName.Trim(CChar("@")) & "] = " & spParam.ParameterName)

			Next

			If alstParams.Count > 0 Then strSQL = strSQL & " WHERE " & Join(alstParams.ToArray(), " AND ")

            Using sqlCommand As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction)
                sqlCommand.Parameters.AddRange(aspParams)
                Using adpAdapter As SqlDataAdapter = New SqlDataAdapter(sqlCommand)
                    dsResults = New clsDsItems
                    adpAdapter.Fill(dsResults, "Items")
                End Using
            End Using

		Catch exThreadAbort As Threading.ThreadAbortException
			' Trapping it here causes "Response.End();" to fail, so rethrow it
			Throw

		Catch exError As Exception
			Throw New ApplicationException("clsDbItems.GetDataSet: Error retrieving data from table ""Items"": " & exError.Message, exError)
		End Try

		Return dsResults

	End Function

	''' <summary>Extracts all records from table [Items] matching the <paramref name="aspParams">specified conditions</paramref> sorted by <paramref name="strOrderBy">sort expression</paramref>.</summary>
	''' <param name="strOrderBy">A comma-delimited list of columns and direction to sort by.</param>
	''' <param name="scConnection">The sql connection.</param>
	''' <param name="stTransaction">The sql transaction.</param>
	''' <param name="aspParams">One or more parameters.
	''' <example>GetDataSet("Param1 ASC, Param2 DESC", New SqlParameter("@Param1", SqlDbType.NVarChar, 255), New SqlParameter("@Param2", SqlDbType.NVarChar, 50))</example>
	''' </param>
	''' <returns>A <see cref="clsDsItems">clsDsItems</see> object containing the records.</returns>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
	Friend Shared Function GetDataSetSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal ParamArray aspParams() As SqlParameter) As clsDsItems

		Dim dsResults As clsDsItems

		Try
			strOrderBy = BuildOrderBy(strOrderBy)
			Dim strSQL As String
			Dim alstParams As List(Of String) = New List(Of String)
			Dim spParam As SqlParameter

			strSQL = "SELECT [ID], [ItemGroup], [ItemNumber], [ItemDescription], [BasePrice], [Price] FROM [Items]"

			' Build the SQL by adding one condition at a time
			For Each spParam In aspParams

				' Does the parameter name include the leading '@'?
				If Not spParam.ParameterName.StartsWith("@") Then
					Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
				End If

				' Add the condition
				alstParams.Add("[" & spParam.ParameterName.Trim(CChar("@")) & "] = " & spParam.ParameterName)

			Next

			If alstParams.Count > 0 Then strSQL = strSQL & " WHERE " & Join(alstParams.ToArray(), " AND ")
			strSQL = strSQL & " ORDER BY " & strOrderBy

            Using sqlCommand As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction)
                sqlCommand.Parameters.AddRange(aspParams)
                Using adpAdapter As SqlDataAdapter = New SqlDataAdapter(sqlCommand)
                    dsResults = New clsDsItems
                    adpAdapter.Fill(dsResults, "Items")
                End Using
            End Using

		Catch exThreadAbort As Threading.ThreadAbortException
			' Trapping it here causes "Response.End();" to fail, so rethrow it
			Throw

		Catch exError As Exception
			Throw New ApplicationException("clsDbItems.GetDataSet: Error retrieving data from table ""Items"": " & exError.Message, exError)
		End Try

		Return dsResults

	End Function

	''' <summary>Extracts all records from table [Items] matching the <paramref name="aspParams">LIKE conditions</paramref>.</summary>
	''' <param name="scConnection">The sql connection.</param>
	''' <param name="stTransaction">The sql transaction.</param>
	''' <param name="aspParams">One or more parameters.
	''' <example>GetDataSetLike(New SqlParameter("@Param1", SqlDbType.NVarChar, 255), New SqlParameter("@Param2", SqlDbType.NVarChar, 50))</example>
	''' </param>
	''' <returns>A <see cref="clsDsItems">clsDsItems</see> object containing the records.</returns>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
	Friend Shared Function GetDataSetLike(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal ParamArray aspParams() As SqlParameter) As clsDsItems

		Dim dsResults As clsDsItems

		Try
			Dim strSQL As String
			Dim alstParams As List(Of String) = New List(Of String)
			Dim spParam As SqlParameter

			strSQL = "SELECT [ID], [ItemGroup], [ItemNumber], [ItemDescription], [BasePrice], [Price] FROM [Items]"

			' Build the SQL by adding one condition at a time
			For Each spParam In aspParams

				' Does the parameter name include the leading '@'?
				If Not spParam.ParameterName.StartsWith("@") Then
					Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
				End If

				' Add the condition
				If TypeOf spParam.Value Is String Then
					alstParams.Add("[" & spParam.ParameterName.Trim(CChar("@")) & "] LIKE " & spParam.ParameterName)
				Else
					alstParams.Add("[" & spParam.ParameterName.Trim(CChar("@")) & "] = " & spParam.ParameterName)
				End If

			Next

			If alstParams.Count > 0 Then strSQL = strSQL & " WHERE " & Join(alstParams.ToArray(), " AND ")

            Using sqlCommand As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction)
                sqlCommand.Parameters.AddRange(aspParams)
                Using adpAdapter As SqlDataAdapter = New SqlDataAdapter(sqlCommand)
                    dsResults = New clsDsItems
                    adpAdapter.Fill(dsResults, "Items")
                End Using
            End Using

		Catch exThreadAbort As Threading.ThreadAbortException
			' Trapping it here causes "Response.End();" to fail, so rethrow it
			Throw

		Catch exError As Exception
			Throw New ApplicationException("clsDbItems.GetDataSet: Error retrieving data from table ""Items"": " & exError.Message, exError)
		End Try

		Return dsResults

	End Function

	''' <summary>Extracts all records from table [Items] matching the <paramref name="aspParams">LIKE conditions</paramref> sorted by <paramref name="strOrderBy">sort expression</paramref>.</summary>
	''' <param name="strOrderBy">A comma-delimited list of columns and direction to sort by.</param>
	''' <param name="scConnection">The sql connection.</param>
	''' <param name="stTransaction">The sql transaction.</param>
	''' <param name="aspParams">One or more parameters.
	''' <example>GetDataSetLike("Param1 ASC, Param2 DESC", New SqlParameter("@Param1", SqlDbType.NVarChar, 255), New SqlParameter("@Param2", SqlDbType.NVarChar, 50))</example>
	''' </param>
	''' <returns>A <see cref="clsDsItems">clsDsItems</see> object containing the records.</returns>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
	Friend Shared Function GetDataSetLikeSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal ParamArray aspParams() As SqlParameter) As clsDsItems

		Dim dsResults As clsDsItems

		Try
			strOrderBy = BuildOrderBy(strOrderBy)
			Dim strSQL As String
			Dim alstParams As List(Of String) = New List(Of String)
			Dim spParam As SqlParameter

			strSQL = "SELECT [ID], [ItemGroup], [ItemNumber], [ItemDescription], [BasePrice], [Price] FROM [Items]"

			' Build the SQL by adding one condition at a time
			For Each spParam In aspParams

				' Does the parameter name include the leading '@'?
				If Not spParam.ParameterName.StartsWith("@") Then
					Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
				End If

				' Add the condition
				If TypeOf spParam.Value Is String Then
					alstParams.Add("[" & spParam.ParameterName.Trim(CChar("@")) & "] LIKE " & spParam.ParameterName)
				Else
					alstParams.Add("[" & spParam.ParameterName.Trim(CChar("@")) & "] = " & spParam.ParameterName)
				End If

			Next

			If alstParams.Count > 0 Then strSQL = strSQL & " WHERE " & Join(alstParams.ToArray(), " AND ")
			strSQL = strSQL & " ORDER BY " & strOrderBy

            Using sqlCommand As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction)
                sqlCommand.Parameters.AddRange(aspParams)
                Using adpAdapter As SqlDataAdapter = New SqlDataAdapter(sqlCommand)
                    dsResults = New clsDsItems
                    adpAdapter.Fill(dsResults, "Items")
                End Using
            End Using

		Catch exThreadAbort As Threading.ThreadAbortException
			' Trapping it here causes "Response.End();" to fail, so rethrow it
			Throw

		Catch exError As Exception
			Throw New ApplicationException("clsDbItems.GetDataSet: Error retrieving data from table ""Items"": " & exError.Message, exError)
		End Try

		Return dsResults

	End Function

	''' <summary>Extracts all records from table [Items] matching the <paramref name="guidID">specified primary key values</paramref>.</summary>
	''' <param name="scConnection">The sql connection.</param>
	''' <param name="stTransaction">The sql transaction.</param>
	''' <param name="guidID">The primary key ID.</param>
	''' <returns>A <see cref="clsDsItems">clsDsItems</see> object containing the records.</returns>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
    Friend Shared Function GetDataSet(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal guidID As Guid) As clsDsItems

		Dim dsResults As clsDsItems

		Try
            Dim strSQL As String
            strSQL = "SELECT [ID], [ItemGroup], [ItemNumber], [ItemDescription], [BasePrice], [Price] " & _
                     "FROM [Items] " & _
                     "WHERE [ID] = @ID"
            Using sqlCommand As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction)
                sqlCommand.Parameters.AddWithValue("@ID", guidID)
                Using adpAdapter As SqlDataAdapter = New SqlDataAdapter(sqlCommand)
                    dsResults = New clsDsItems
                    adpAdapter.Fill(dsResults, "Items")
                End Using
            End Using

		Catch exThreadAbort As Threading.ThreadAbortException
			' Trapping it here causes "Response.End();" to fail, so rethrow it
			Throw

		Catch exError As Exception
			Throw New ApplicationException("clsDbItems.GetDataSet: Error retrieving data from table ""Items"": " & exError.Message, exError)
		End Try

		Return dsResults

	End Function

	''' <summary>Extracts a single (or no) record from table [Items] matching the <paramref name="guidID">specified primary key values</paramref>.</summary>
	''' <param name="scConnection">The sql connection.</param>
	''' <param name="stTransaction">The sql transaction.</param>
	''' <param name="guidID">The primary key ID.</param>
	''' <returns>A <see cref="clsDsItems">clsDsItems</see> object containing the record.</returns>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
    Friend Shared Function GetRecord(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal guidID As Guid) As clsDsItems

		Dim dsResults As clsDsItems

		Try
            Dim strSQL As String
            strSQL = "SELECT [ID], [ItemGroup], [ItemNumber], [ItemDescription], [BasePrice], [Price] " & _
                     "FROM [Items] " & _
                     "WHERE [ID] = @ID"
            Using sqlCommand As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction)
                sqlCommand.Parameters.AddWithValue("@ID", guidID)
                Using adpAdapter As SqlDataAdapter = New SqlDataAdapter(sqlCommand)
                    dsResults = New clsDsItems
                    adpAdapter.Fill(dsResults, "Items")
                End Using
            End Using

		Catch exThreadAbort As Threading.ThreadAbortException
			' Trapping it here causes "Response.End();" to fail, so rethrow it
			Throw

		Catch exError As Exception
			Throw New ApplicationException("clsDbItems.GetRecord: Error retrieving data from table ""Items"": " & exError.Message, exError)
		End Try

		Return dsResults

	End Function

	''' <summary>Extracts a single (or no) record from table [Items] matching the <paramref name="aspParams">specified conditions</paramref>.</summary>
	''' <param name="scConnection">The sql connection.</param>
	''' <param name="stTransaction">The sql transaction.</param>
	''' <param name="aspParams">One or more parameters.
	''' <example>GetRecord(New SqlParameter("@Param1", SqlDbType.NVarChar, 255), New SqlParameter("@Param2", SqlDbType.NVarChar, 50))</example>
	''' </param>
	''' <returns>A <see cref="clsDsItems">clsDsItems</see> object containing the record.</returns>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
	Friend Shared Function GetRecord(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal ParamArray aspParams() As SqlParameter) As clsDsItems

		Dim dsResults As clsDsItems

		Try
			Dim strSQL As String
			Dim alstParams As List(Of String) = New List(Of String)
			Dim spParam As SqlParameter

			strSQL = "SELECT [ID], [ItemGroup], [ItemNumber], [ItemDescription], [BasePrice], [Price] FROM [Items]"

			' Build the SQL by adding one condition at a time
			For Each spParam In aspParams

				' Does the parameter name include the leading '@'?
				If Not spParam.ParameterName.StartsWith("@") Then
					Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
				End If

				' Add the condition
				alstParams.Add("[" & spParam.ParameterName.Trim(CChar("@")) & "] = " & spParam.ParameterName)

			Next

			If alstParams.Count > 0 Then strSQL = strSQL & " WHERE " & Join(alstParams.ToArray(), " AND ")

            Using sqlCommand As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction)
                sqlCommand.Parameters.AddRange(aspParams)
                Using adpAdapter As SqlDataAdapter = New SqlDataAdapter(sqlCommand)
                    dsResults = New clsDsItems
                    adpAdapter.Fill(dsResults, "Items")
                End Using
            End Using

		Catch exThreadAbort As Threading.ThreadAbortException
			' Trapping it here causes "Response.End();" to fail, so rethrow it
			Throw

		Catch exError As Exception
			Throw New ApplicationException("clsDbItems.GetRecord: Error retrieving data from table ""Items"": " & exError.Message, exError)
		End Try

		Return dsResults

	End Function

	''' <summary>Extracts a single (or no) record from table [Items] matching the <paramref name="aspParams">LIKE conditions</paramref>.</summary>
	''' <param name="scConnection">The sql connection.</param>
	''' <param name="stTransaction">The sql transaction.</param>
	''' <param name="aspParams">One or more parameters.
	''' <example>GetRecordLike(New SqlParameter("@Param1", SqlDbType.NVarChar, 255), New SqlParameter("@Param2", SqlDbType.NVarChar, 50))</example>
	''' </param>
	''' <returns>A <see cref="clsDsItems">clsDsItems</see> object containing the record.</returns>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
	Friend Shared Function GetRecordLike(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal ParamArray aspParams() As SqlParameter) As clsDsItems

		Dim dsResults As clsDsItems

		Try
			Dim strSQL As String
			Dim alstParams As List(Of String) = New List(Of String)
			Dim spParam As SqlParameter

			strSQL = "SELECT [ID], [ItemGroup], [ItemNumber], [ItemDescription], [BasePrice], [Price] FROM [Items]"

			' Build the SQL by adding one condition at a time
			For Each spParam In aspParams

				' Does the parameter name include the leading '@'?
				If Not spParam.ParameterName.StartsWith("@") Then
					Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
				End If

				' Add the condition
				If TypeOf spParam.Value Is String Then
					alstParams.Add("[" & spParam.ParameterName.Trim(CChar("@")) & "] LIKE " & spParam.ParameterName)
				Else
					alstParams.Add("[" & spParam.ParameterName.Trim(CChar("@")) & "] = " & spParam.ParameterName)
				End If

			Next

			If alstParams.Count > 0 Then strSQL = strSQL & " WHERE " & Join(alstParams.ToArray(), " AND ")

            Using sqlCommand As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction)
                sqlCommand.Parameters.AddRange(aspParams)
                Using adpAdapter As SqlDataAdapter = New SqlDataAdapter(sqlCommand)
                    dsResults = New clsDsItems
                    adpAdapter.Fill(dsResults, "Items")
                End Using
            End Using

		Catch exThreadAbort As Threading.ThreadAbortException
			' Trapping it here causes "Response.End();" to fail, so rethrow it
			Throw

		Catch exError As Exception
			Throw New ApplicationException("clsDbItems.GetRecord: Error retrieving data from table ""Items"": " & exError.Message, exError)
		End Try

		Return dsResults

	End Function

#End Region

#Region "Deleting using existing connection"

	''' <summary>Deletes a record from table [Items].</summary>
	''' <param name="guidID">The guidID of the record to delete.</param>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
    Friend Shared Sub Delete(ByVal guidID As Guid)
        Try
            ' A guid that matches no row deletes nothing and raises no error.
            Const cstrSQL As String = "DELETE FROM [Items] WHERE [ID] = @ID"

            Using cnConnection As SqlConnection = New SqlConnection(mdlDeclaration.g_strConnectionString)
                cnConnection.Open()
                Using scCommand As SqlCommand = New SqlCommand(cstrSQL, cnConnection)
                    scCommand.Parameters.AddWithValue("@ID", guidID)
                    scCommand.ExecuteNonQuery()
                End Using
                cnConnection.Close()
            End Using

        Catch exThreadAbort As Threading.ThreadAbortException
            ' Trapping it here causes "Response.End();" to fail, so rethrow it
            Throw

        Catch exError As Exception
            Throw New ApplicationException("clsDbItems.Delete: Error deleting data from table ""Items"": " & exError.Message, exError)
        End Try
    End Sub

	''' <summary>Delete a record from table [Items].</summary>
	''' <param name="scConnection">The sql connection.</param>
	''' <param name="guidID">The guidID of the record to delete.</param>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
    Friend Shared Sub Delete(ByVal scConnection As SqlConnection, ByVal guidID As Guid)
        Try
            Const cstrSQL As String = "DELETE FROM [Items] WHERE [ID] = @ID"

            ' scConnection must already be open.
            Using scCommand As SqlCommand = New SqlCommand(cstrSQL, scConnection)
                scCommand.Parameters.AddWithValue("@ID", guidID)
                scCommand.ExecuteNonQuery()
            End Using

        Catch exThreadAbort As Threading.ThreadAbortException
            ' Trapping it here causes "Response.End();" to fail, so rethrow it
            Throw

        Catch exError As Exception
            Throw New ApplicationException("clsDbItems.Delete: Error deleting data from table ""Items"": " & exError.Message, exError)
        End Try
    End Sub

#End Region

#Region "Deleting using existing connection and transaction"

	''' <summary>Delete a record from table [Items].</summary>
	''' <param name="scConnection">The sql connection.</param>
	''' <param name="stTransaction">The sql transaction.</param>
	''' <param name="guidID">The guidID of the record to delete.</param>
	''' <exception cref="T:System.ApplicationExceptionException">Rethrow exception with additional information.</exception>
    Friend Shared Sub Delete(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal guidID As Guid)
        Try
            Const cstrSQL As String = "DELETE FROM [Items] WHERE [ID] = @ID"

            ' The delete becomes permanent only when stTransaction commits.
            Using scCommand As SqlCommand = New SqlCommand(cstrSQL, scConnection, stTransaction)
                scCommand.Parameters.AddWithValue("@ID", guidID)
                scCommand.ExecuteNonQuery()
            End Using

        Catch exThreadAbort As Threading.ThreadAbortException
            ' Trapping it here causes "Response.End();" to fail, so rethrow it
            Throw

        Catch exError As Exception
            Throw New ApplicationException("clsDbItems.Delete: Error deleting data from table ""Items"": " & exError.Message, exError)
        End Try
    End Sub

#End Region

#Region "Old School TypedTables and TypedRows"

	''' <summary>
	''' Typed row for clsDtItems. Instances are created only by clsDtItems.NewRowFromBuilder, which
	''' is why the constructor can cast Table to clsDtItems.
	''' </summary>
	Friend Class clsDrItems
		Inherits DataRow

		' The typed DataTable to which this DataRow belongs
		Private m_dtItems As clsDtItems

		''' <summary>
		''' m_dtItems is fixed here, and every accessor reads its column through it. The table's
		''' column fields must therefore be set before any row is built, which InitClass and
		''' InitVars do.
		''' </summary>
		Friend Sub New(ByVal rb As DataRowBuilder)
			MyBase.New(rb)
			' Store a reference to the typed DataTable to which this DataRow belongs
			m_dtItems = CType(Table, clsDtItems)
		End Sub

		Public Property ID() As Guid
			Get
				' There is no DBNull guard because IDColumn rejects NULL for stored rows. A new
				' row whose ID has not yet been set still holds DBNull, and this cast then throws
				' InvalidCastException.
				Return CType(Me.Item(m_dtItems.IDColumn), Guid)
			End Get
			Set(ByVal Value As Guid)
				Me.Item(m_dtItems.IDColumn) = Value
			End Set
		End Property

		Public Property ItemGroup() As String
			Get
				' Converting DBNull to String throws InvalidCastException, which is rethrown as
				' StrongTypingException. Test IsItemGroupNull before reading.
				Try
					Return CType(Me.Item(m_dtItems.ItemGroupColumn), String)
				Catch ex As InvalidCastException
					Throw New StrongTypingException("The value for column 'ItemGroup' in table 'dtDataTable' is DBNull.", ex)
				End Try
			End Get
			Set(ByVal Value As String)
				Me.Item(m_dtItems.ItemGroupColumn) = Value
			End Set
		End Property

		Public Function IsItemGroupNull() As Boolean
            Return IsNull(m_dtItems.ItemGroupColumn)
		End Function
		Public Sub SetItemGroupNull()
			Me.Item(m_dtItems.ItemGroupColumn) = System.Convert.DBNull
		End Sub

		Public Property ItemNumber() As String
			Get
				' Test IsItemNumberNull first, because a NULL value throws StrongTypingException.
				Try
					Return CType(Me.Item(m_dtItems.ItemNumberColumn), String)
				Catch ex As InvalidCastException
					Throw New StrongTypingException("The value for column 'ItemNumber' in table 'dtDataTable' is DBNull.", ex)
				End Try
			End Get
			Set(ByVal Value As String)
				Me.Item(m_dtItems.ItemNumberColumn) = Value
			End Set
		End Property

		Public Function IsItemNumberNull() As Boolean
            Return IsNull(m_dtItems.ItemNumberColumn)
		End Function
		Public Sub SetItemNumberNull()
			Me.Item(m_dtItems.ItemNumberColumn) = System.Convert.DBNull
		End Sub

		Public Property ItemDescription() As String
			Get
				' Test IsItemDescriptionNull first, because a NULL value throws
				' StrongTypingException.
				Try
					Return CType(Me.Item(m_dtItems.ItemDescriptionColumn), String)
				Catch ex As InvalidCastException
					Throw New StrongTypingException("The value for column 'ItemDescription' in table 'dtDataTable' is DBNull.", ex)
				End Try
			End Get
			Set(ByVal Value As String)
				Me.Item(m_dtItems.ItemDescriptionColumn) = Value
			End Set
		End Property

		Public Function IsItemDescriptionNull() As Boolean
            Return IsNull(m_dtItems.ItemDescriptionColumn)
		End Function
		Public Sub SetItemDescriptionNull()
			Me.Item(m_dtItems.ItemDescriptionColumn) = System.Convert.DBNull
		End Sub

		Public Property BasePrice() As Decimal
			Get
				' A NULL BasePrice cannot be returned as a Decimal, so it throws
				' StrongTypingException. Test IsBasePriceNull first.
				Try
					Return CType(Me.Item(m_dtItems.BasePriceColumn), Decimal)
				Catch ex As InvalidCastException
					Throw New StrongTypingException("The value for column 'BasePrice' in table 'dtDataTable' is DBNull.", ex)
				End Try
			End Get
			Set(ByVal Value As Decimal)
				Me.Item(m_dtItems.BasePriceColumn) = Value
			End Set
		End Property

		Public Function IsBasePriceNull() As Boolean
            Return IsNull(m_dtItems.BasePriceColumn)
		End Function
		Public Sub SetBasePriceNull()
			' The setter takes a plain Decimal, so this is the only way to store NULL in BasePrice
			' through the typed row.
			Me.Item(m_dtItems.BasePriceColumn) = System.Convert.DBNull
		End Sub

		Public Property Price() As Decimal
			Get
				' A NULL Price throws StrongTypingException, so test IsPriceNull first.
				Try
					Return CType(Me.Item(m_dtItems.PriceColumn), Decimal)
				Catch ex As InvalidCastException
					Throw New StrongTypingException("The value for column 'Price' in table 'dtDataTable' is DBNull.", ex)
				End Try
			End Get
			Set(ByVal Value As Decimal)
				Me.Item(m_dtItems.PriceColumn) = Value
			End Set
		End Property

		Public Function IsPriceNull() As Boolean
            Return IsNull(m_dtItems.PriceColumn)
		End Function
		Public Sub SetPriceNull()
			' The setter takes a plain Decimal, so this is the only way to store NULL in Price
			' through the typed row.
			Me.Item(m_dtItems.PriceColumn) = System.Convert.DBNull
		End Sub

	End Class

	''' <summary>
	''' Typed table for [Items]. The column fields are set by InitClass for a new table, and by
	''' InitVars for a table made by deserialization or Clone. The accessors here and in clsDrItems
	''' depend on them.
	''' </summary>
	Friend Class clsDtItems
		Inherits TypedTableBase(Of clsDrItems)

		' Class-wide columns
		Private m_dcID As DataColumn
		Private m_dcItemGroup As DataColumn
		Private m_dcItemNumber As DataColumn
		Private m_dcItemDescription As DataColumn
		Private m_dcBasePrice As DataColumn
		Private m_dcPrice As DataColumn

		Public Sub New()
			MyBase.New()
			TableName = "Items"
			' BeginInit and EndInit bracket the column setup, so the table counts as initializing
			' until all six columns exist.
			BeginInit()
			InitClass()
			EndInit()
		End Sub

		Friend Sub New(ByVal table As DataTable)
			TableName = table.TableName
			' table must belong to a DataSet, because table.DataSet is read here. Only settings
			' that differ from those of the DataSet are copied.
			If (table.CaseSensitive <> table.DataSet.CaseSensitive) Then
				CaseSensitive = table.CaseSensitive
			End If
			If (table.Locale.ToString() <> table.DataSet.Locale.ToString()) Then
				Locale = table.Locale
			End If
			If (table.Namespace <> table.DataSet.Namespace) Then
				Me.Namespace = table.Namespace
			End If
			Prefix = table.Prefix
			MinimumCapacity = table.MinimumCapacity
		End Sub

		Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
			MyBase.New(info, context)
			' The base constructor restores the columns from the stream. InitVars then looks them
			' up by name, and any missing name leaves its field Nothing.
			InitVars()
		End Sub

		' DataColumns for each of the fields in the DataTable (handy for DataGrid.TableStyles)
		Public ReadOnly Property IDColumn() As DataColumn
			Get
				Return m_dcID
			End Get
		End Property
		Public ReadOnly Property ItemGroupColumn() As DataColumn
			Get
				Return m_dcItemGroup
			End Get
		End Property
		Public ReadOnly Property ItemNumberColumn() As DataColumn
			Get
				Return m_dcItemNumber
			End Get
		End Property
		Public ReadOnly Property ItemDescriptionColumn() As DataColumn
			Get
				Return m_dcItemDescription
			End Get
		End Property
		Public ReadOnly Property BasePriceColumn() As DataColumn
			Get
				Return m_dcBasePrice
			End Get
		End Property
		Public ReadOnly Property PriceColumn() As DataColumn
			Get
				Return m_dcPrice
			End Get
		End Property

		' Count and Item properties for collection semantics; for direct access to the tblItems records
		Public ReadOnly Property Count() As Integer
			Get
				' This counts rows in the Deleted state too, until AcceptChanges removes them.
				Return Rows.Count
			End Get
		End Property
		Default Public ReadOnly Property Item(ByVal index As Integer) As clsDrItems
			Get
				' An index outside 0 to Count - 1 throws IndexOutOfRangeException from Rows.
				Return CType(Rows(index), clsDrItems)
			End Get
		End Property

		' Events specific to [Items]
		Public Event ItemsRowChanging As ItemsRowChangeEventHandler
		Public Event ItemsRowChanged As ItemsRowChangeEventHandler
		Public Event ItemsRowDeleting As ItemsRowChangeEventHandler
		Public Event ItemsRowDeleted As ItemsRowChangeEventHandler

		' Public Methods for adding, removing and casting to the DataRow type
		Public Sub AddItemsRow(ByVal row As clsDrItems)
			Rows.Add(row)
		End Sub
		Public Function AddItemsRow(ByVal ID As Guid, ByVal ItemGroup As String, ByVal ItemNumber As String, ByVal ItemDescription As String, ByVal BasePrice As Decimal, ByVal Price As Decimal) As clsDrItems
			Dim rowClsDrItems As clsDrItems = CType(NewRow, clsDrItems)
			' The values must follow the column order created in InitClass. BasePrice and Price
			' are plain Decimal here, so for a row with NULL prices use NewItemsRow with
			' SetBasePriceNull or SetPriceNull instead.
			Dim columnValuesArray() As Object = {ID, ItemGroup, ItemNumber, ItemDescription, BasePrice, Price}
			rowClsDrItems.ItemArray = columnValuesArray
			Rows.Add(rowClsDrItems)
			Return rowClsDrItems
		End Function

		Public Overrides Function Clone() As DataTable
			' MyBase.Clone builds the copy through CreateInstance. InitVars then binds the fields
			' to the copy's own columns, not to this table's.
			Dim ctItems As clsDtItems = CType(MyBase.Clone(), clsDtItems)
			ctItems.InitVars()
			Return ctItems
		End Function

		Protected Overrides Function CreateInstance() As DataTable
			' This must return clsDtItems; otherwise Clone and Copy would produce an untyped table
			' and the cast in Clone would fail.
			Return New clsDtItems()
		End Function

		Friend Sub InitVars()
			' A name lookup returns Nothing for an absent column. These names must match those in
			' InitClass and in the SELECT lists.
			m_dcID = Columns("ID")
			m_dcItemGroup = Columns("ItemGroup")
			m_dcItemNumber = Columns("ItemNumber")
			m_dcItemDescription = Columns("ItemDescription")
			m_dcBasePrice = Columns("BasePrice")
			m_dcPrice = Columns("Price")
		End Sub

		Private Sub InitClass()
			' The column names equal the SELECT column names, which is how Fill maps each result
			' field onto these columns. Only ID rejects NULL, so a filled row with a NULL ID makes
			' Fill throw.
			m_dcID = New DataColumn("ID", GetType(Guid), Nothing, MappingType.Element)
			m_dcID.AllowDBNull = False
			Columns.Add(m_dcID)
			m_dcItemGroup = New DataColumn("ItemGroup", GetType(String), Nothing, MappingType.Element)
			m_dcItemGroup.AllowDBNull = True
			Columns.Add(m_dcItemGroup)
			m_dcItemNumber = New DataColumn("ItemNumber", GetType(String), Nothing, MappingType.Element)
			m_dcItemNumber.AllowDBNull = True
			Columns.Add(m_dcItemNumber)
			m_dcItemDescription = New DataColumn("ItemDescription", GetType(String), Nothing, MappingType.Element)
			m_dcItemDescription.AllowDBNull = True
			Columns.Add(m_dcItemDescription)
			m_dcBasePrice = New DataColumn("BasePrice", GetType(Decimal), Nothing, MappingType.Element)
			m_dcBasePrice.AllowDBNull = True
			Columns.Add(m_dcBasePrice)
			m_dcPrice = New DataColumn("Price", GetType(Decimal), Nothing, MappingType.Element)
			m_dcPrice.AllowDBNull = True
			Columns.Add(m_dcPrice)
		End Sub

		Public Function NewItemsRow() As clsDrItems
			Return CType(NewRow, clsDrItems)
		End Function

		Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
			' This makes NewRow and Fill produce clsDrItems, which the CType casts to clsDrItems
			' throughout this file rely on.
			Return New clsDrItems(builder)
		End Function

		Protected Overrides Function GetRowType() As System.Type
			' The DataTable uses this type when it creates arrays of its rows.
			Return GetType(clsDrItems)
		End Function

		Protected Overrides Sub OnRowChanged(ByVal e As DataRowChangeEventArgs)
			MyBase.OnRowChanged(e)
			' ItemsRowChangedEvent is the backing field VB generates for the event, and it is
			' Nothing while no handler is attached, which skips building the event args. The base
			' call runs first, so handlers of the untyped RowChanged event run before the typed
			' ones.
			If (Not (ItemsRowChangedEvent) Is Nothing) Then
				RaiseEvent ItemsRowChanged(Me, New clsDtItemsRowChangeEventArgs(CType(e.Row, clsDrItems), e.Action))
			End If
		End Sub

		Protected Overrides Sub OnRowChanging(ByVal e As DataRowChangeEventArgs)
			MyBase.OnRowChanging(e)
			' This follows the same pattern: the untyped RowChanging fires first, and the typed
			' event fires only when a handler is attached.
			If (Not (ItemsRowChangingEvent) Is Nothing) Then
				RaiseEvent ItemsRowChanging(Me, New clsDtItemsRowChangeEventArgs(CType(e.Row, clsDrItems), e.Action))
			End If
		End Sub

		Protected Overrides Sub OnRowDeleted(ByVal e As DataRowChangeEventArgs)
			MyBase.OnRowDeleted(e)
			' The row passed here is already marked Deleted, so reading its current values throws;
			' use DataRowVersion.Original.
			If (Not (ItemsRowDeletedEvent) Is Nothing) Then
				RaiseEvent ItemsRowDeleted(Me, New clsDtItemsRowChangeEventArgs(CType(e.Row, clsDrItems), e.Action))
			End If
		End Sub

		Protected Overrides Sub OnRowDeleting(ByVal e As DataRowChangeEventArgs)
			MyBase.OnRowDeleting(e)
			' This follows the same pattern as the other events, and here the row can still be
			' read normally.
			If (Not (ItemsRowDeletingEvent) Is Nothing) Then
				RaiseEvent ItemsRowDeleting(Me, New clsDtItemsRowChangeEventArgs(CType(e.Row, clsDrItems), e.Action))
			End If
		End Sub

		Public Sub RemoveItemsRow(ByVal row As clsDrItems)
			Rows.Remove(row)
		End Sub

		Public Delegate Sub ItemsRowChangeEventHandler(ByVal sender As Object, ByVal e As clsDtItemsRowChangeEventArgs)
	End Class

	''' <summary>
	''' Carries the row and action from the base DataRowChangeEventArgs unchanged, with the row
	''' typed as clsDrItems.
	''' </summary>
	Friend Class clsDtItemsRowChangeEventArgs
		Inherits EventArgs
		Private eventRow As clsDrItems
		Private eventAction As DataRowAction

		Public Sub New(ByVal row As clsDrItems, ByVal action As DataRowAction)
			MyBase.New()
			eventRow = row
			eventAction = action
		End Sub

		Public ReadOnly Property Row() As clsDrItems
			Get
				Return eventRow
			End Get
		End Property

		Public ReadOnly Property Action() As DataRowAction
			Get
				Return eventAction
			End Get
		End Property
	End Class

#End Region

End Class
