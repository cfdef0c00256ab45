' Reads rows from the WOServiceDetails table over a SqlConnection the caller supplies, and returns
' them as either a clsDtWOServiceDetails table or a clsDsWOServiceDetails dataset. Every query
' selects the same seven columns. The overloads differ only in how the WHERE clause is formed
' (none, a single ID Guid, equality per SqlParameter, or LIKE for string-valued parameters) and in
' whether an ORDER BY is appended. Each ORDER BY string is passed through CheckOrderBy before it
' is concatenated into the SQL. Any failure other than a thread abort reaches the caller as an
' ApplicationException that wraps the original exception.
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions

#Region "clsDbWOServiceDetails"
Partial Friend NotInheritable Class clsDbWOServiceDetails
#Region "Methods"
    Friend Shared Function GetDataTable(ByVal scConnection As SqlConnection, ByVal ParamArray aspParams() As SqlParameter) As clsDtWOServiceDetails
        Try
            Dim strSQL As String
            Dim lstrFields As New List(Of String)

            ' This column list is repeated word for word in every method in this class, so a
            ' column added or renamed here must be changed in all of them to keep the results
            ' consistent.
            strSQL = "SELECT [ID], [WOServiceID], [ItemID], [ItemNumber], [ItemDescription], [Qty], [DateCreated] FROM [WOServiceDetails]"

            ' The name check runs before any SQL is sent. Its ApplicationException is raised
            ' inside the Try, so the caller receives it wrapped again by the generic catch below,
            ' with the retrieval-error prefix added to the message.
            For Each spParam As SqlParameter In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                End If

                ' Trim removes '@' from both ends of the name, and the original name is kept as
                ' the placeholder. "@Qty" therefore yields "[Qty] = @Qty". A name that is not a
                ' real column is caught only when SQL Server rejects the query.
                lstrFields.Add("[" & spParam.ParameterName.Trim(New Char() {"@"c}) & "] = " & spParam.ParameterName)
            Next
            ' Join with " AND " means all parameters must match at once. Two parameters,
            ' @WOServiceID and @ItemID, produce "WHERE [WOServiceID] = @WOServiceID AND [ItemID] =
            ' @ItemID".
            If lstrFields.Count > 0 Then
                strSQL += " WHERE " & Join(lstrFields.ToArray(), " AND ")
            End If

            Using scmdCommand As New SqlCommand(strSQL, scConnection)
                ' The same SqlParameter objects are attached to this command's collection. ADO.NET
                ' lets a parameter belong to only one collection, so callers should pass new
                ' parameter instances on each call rather than reuse ones that have already been
                ' attached.
                scmdCommand.Parameters.AddRange(aspParams)

                Using sdaAdapter As New SqlDataAdapter(scmdCommand)
                    Dim dt As New clsDtWOServiceDetails

                    ' Fill opens the connection if it is closed and closes it again afterwards. If
                    ' it is already open, Fill leaves it open, so an open connection or
                    ' transaction the caller holds stays in effect.
                    sdaAdapter.Fill(dt)

                    GetDataTable = dt
                End Using
            End Using
        Catch ex As Threading.ThreadAbortException
            ' A thread abort is rethrown unchanged so it is not turned into an
            ' ApplicationException. It has to be caught before the general Exception handler,
            ' which would otherwise take it.
            Throw
        Catch ex As Exception
            ' Wraps every other failure, such as a bad parameter name, a SQL error or a connection
            ' problem. The original exception is kept as InnerException and its message is
            ' appended.
            Throw New ApplicationException("clsDbWOServiceDetails.GetDataTable: Error retrieving data from table ""WOServiceDetails"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Same filtering as the ParamArray GetDataTable, followed by " ORDER BY " and the checked sort
    ''' text. The WHERE clause has to be built first because ORDER BY must come after it. An empty
    ''' or null strOrderBy fails CheckOrderBy and the method throws instead of returning unsorted
    ''' rows.
    ''' </summary>
    Friend Shared Function GetDataTableSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection, ByVal ParamArray aspParams() As SqlParameter) As clsDtWOServiceDetails
        Try
            Dim strSQL As String
            Dim lstrFields As New List(Of String)

            strSQL = "SELECT [ID], [WOServiceID], [ItemID], [ItemNumber], [ItemDescription], [Qty], [DateCreated] FROM [WOServiceDetails]"

            For Each spParam As SqlParameter In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                End If

                lstrFields.Add("[" & spParam.ParameterName.Trim(New Char() {"@"c}) & "] = " & spParam.ParameterName)
            Next
            If lstrFields.Count > 0 Then
                strSQL += " WHERE " & Join(lstrFields.ToArray(), " AND ")
            End If
            ' Add ORDER BY clause
            strSQL += " ORDER BY " & CheckOrderBy(strOrderBy)

            Using scmdCommand As New SqlCommand(strSQL, scConnection)
                scmdCommand.Parameters.AddRange(aspParams)

                Using sdaAdapter As New SqlDataAdapter(scmdCommand)
                    Dim dt As New clsDtWOServiceDetails

                    sdaAdapter.Fill(dt)

                    GetDataTableSort = dt
                End Using
            End Using
        Catch ex As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDbWOServiceDetails.GetDataTable: Error retrieving data from table ""WOServiceDetails"": " & ex.Message, ex)
        End Try
    End Function

    Friend Shared Function GetDataTableLike(ByVal scConnection As SqlConnection, ByVal ParamArray aspParams() As SqlParameter) As clsDtWOServiceDetails
        Try
            Dim strSQL As String
            Dim lstrFields As New List(Of String)

            strSQL = "SELECT [ID], [WOServiceID], [ItemID], [ItemNumber], [ItemDescription], [Qty], [DateCreated] FROM [WOServiceDetails]"

            For Each spParam As SqlParameter In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                End If

                ' The test looks at the runtime type of Value, not at the parameter's SqlDbType. A
                ' Nothing or DBNull value is not a String and so falls to the equality branch.
                If TypeOf spParam.Value Is String Then
                    lstrFields.Add("[" & spParam.ParameterName.Trim(New Char() {"@"c}) & "] LIKE " & spParam.ParameterName)
                Else
                    ' Numbers, Guids, dates and other non-string values are still compared with
                    ' "=", so a LIKE query can mix pattern and exact conditions. For example,
                    ' @ItemNumber "A%" together with @Qty 5 means ItemNumber starts with A and Qty
                    ' equals 5.
                    lstrFields.Add("[" & spParam.ParameterName.Trim(New Char() {"@"c}) & "] = " & spParam.ParameterName)
                End If
            Next
            If lstrFields.Count > 0 Then
                strSQL += " WHERE " & Join(lstrFields.ToArray(), " AND ")
            End If

            Using scmdCommand As New SqlCommand(strSQL, scConnection)
                scmdCommand.Parameters.AddRange(aspParams)

                Using sdaAdapter As New SqlDataAdapter(scmdCommand)
                    Dim dt As New clsDtWOServiceDetails

                    sdaAdapter.Fill(dt)

                    GetDataTableLike = dt
                End Using
            End Using
        Catch ex As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDbWOServiceDetails.GetDataTable: Error retrieving data from table ""WOServiceDetails"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Combines the LIKE/equality choice of GetDataTableLike with the validated ORDER BY of
    ''' GetDataTableSort, in that order. CheckOrderBy runs only after all parameter names have
    ''' passed the '@' check.
    ''' </summary>
    Friend Shared Function GetDataTableLikeSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection, ByVal ParamArray aspParams() As SqlParameter) As clsDtWOServiceDetails
        Try
            Dim strSQL As String
            Dim lstrFields As New List(Of String)

            strSQL = "SELECT [ID], [WOServiceID], [ItemID], [ItemNumber], [ItemDescription], [Qty], [DateCreated] FROM [WOServiceDetails]"

            For Each spParam As SqlParameter In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                End If

                If TypeOf spParam.Value Is String Then
                    lstrFields.Add("[" & spParam.ParameterName.Trim(New Char() {"@"c}) & "] LIKE " & spParam.ParameterName)
                Else
                    lstrFields.Add("[" & spParam.ParameterName.Trim(New Char() {"@"c}) & "] = " & spParam.ParameterName)
                End If
            Next
            If lstrFields.Count > 0 Then
                strSQL += " WHERE " & Join(lstrFields.ToArray(), " AND ")
            End If
            ' Add ORDER BY clause
            strSQL += " ORDER BY " & CheckOrderBy(strOrderBy)

            Using scmdCommand As New SqlCommand(strSQL, scConnection)
                scmdCommand.Parameters.AddRange(aspParams)

                Using sdaAdapter As New SqlDataAdapter(scmdCommand)
                    Dim dt As New clsDtWOServiceDetails

                    sdaAdapter.Fill(dt)

                    GetDataTableLikeSort = dt
                End Using
            End Using
        Catch ex As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDbWOServiceDetails.GetDataTable: Error retrieving data from table ""WOServiceDetails"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Filters on the ID column only, so callers need no SqlParameter of their own. The result is a
    ''' table holding every row whose ID equals guidID, which is empty when nothing matches.
    ''' </summary>
    Friend Shared Function GetDataTable(ByVal scConnection As SqlConnection, ByVal guidID As Guid) As clsDtWOServiceDetails
        Try
            Dim strSQL As String

            strSQL = "SELECT [ID], [WOServiceID], [ItemID], [ItemNumber], [ItemDescription], [Qty], [DateCreated] FROM [WOServiceDetails] WHERE [ID] = @ID"

            Using scmdCommand As New SqlCommand(strSQL, scConnection)
                ' AddWithValue infers the parameter's SQL type from the Guid value, so the
                ' comparison with [ID] is done as a uniqueidentifier rather than as text.
                scmdCommand.Parameters.AddWithValue("@ID", guidID)

                Using sdaAdapter As New SqlDataAdapter(scmdCommand)
                    Dim dt As New clsDtWOServiceDetails

                    sdaAdapter.Fill(dt)

                    GetDataTable = dt
                End Using
            End Using
        Catch ex As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDbWOServiceDetails.GetDataTable: Error retrieving data from table ""WOServiceDetails"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' The ID filter and ORDER BY are built in one string here because the WHERE clause is fixed.
    ''' An invalid strOrderBy makes CheckOrderBy throw before the command is created, so no query
    ''' runs.
    ''' </summary>
    Friend Shared Function GetDataTableSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection, ByVal guidID As Guid) As clsDtWOServiceDetails
        Try
            Dim strSQL As String

            ' CheckOrderBy is called while this string is being built. Its exception is therefore
            ' raised inside the Try and reaches the caller wrapped by the catch below.
            strSQL = "SELECT [ID], [WOServiceID], [ItemID], [ItemNumber], [ItemDescription], [Qty], [DateCreated] FROM [WOServiceDetails] WHERE [ID] = @ID ORDER BY " & CheckOrderBy(strOrderBy)

            Using scmdCommand As New SqlCommand(strSQL, scConnection)
                scmdCommand.Parameters.AddWithValue("@ID", guidID)

                Using sdaAdapter As New SqlDataAdapter(scmdCommand)
                    Dim dt As New clsDtWOServiceDetails

                    sdaAdapter.Fill(dt)

                    GetDataTableSort = dt
                End Using
            End Using
        Catch ex As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDbWOServiceDetails.GetDataTable: Error retrieving data from table ""WOServiceDetails"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Reads the whole table with no filter into a typed dataset rather than a bare DataTable, for
    ''' callers that need the dataset container.
    ''' </summary>
    Friend Shared Function GetDataSet(ByVal scConnection As SqlConnection) As clsDsWOServiceDetails
        Try
            Dim strSQL As String

            strSQL = "SELECT [ID], [WOServiceID], [ItemID], [ItemNumber], [ItemDescription], [Qty], [DateCreated] FROM [WOServiceDetails]"

            Using scmdCommand As New SqlCommand(strSQL, scConnection)
                Using sdaAdapter As New SqlDataAdapter(scmdCommand)
                    Dim ds As New clsDsWOServiceDetails

                    ' Naming the source table maps the results into the dataset table called
                    ' WOServiceDetails. Fill creates that table if the dataset does not already
                    ' contain it, and adds rows to it if it does.
                    sdaAdapter.Fill(ds, "WOServiceDetails")

                    GetDataSet = ds
                End Using
            End Using
        Catch ex As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDbWOServiceDetails.GetDataSet: Error retrieving data from table ""WOServiceDetails"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Unfiltered read with a validated ORDER BY. For example, "ItemNumber, [Qty] DESC" passes
    ''' CheckOrderBy and is appended unchanged after ORDER BY.
    ''' </summary>
    Friend Shared Function GetDataSetSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection) As clsDsWOServiceDetails
        Try
            Dim strSQL As String

            ' The text appended is the caller's original string returned by CheckOrderBy, not a
            ' rebuilt one, so its whitespace and brackets reach the SQL exactly as supplied.
            strSQL = "SELECT [ID], [WOServiceID], [ItemID], [ItemNumber], [ItemDescription], [Qty], [DateCreated] FROM [WOServiceDetails] ORDER BY " & CheckOrderBy(strOrderBy)

            Using scmdCommand As New SqlCommand(strSQL, scConnection)
                Using sdaAdapter As New SqlDataAdapter(scmdCommand)
                    Dim ds As New clsDsWOServiceDetails

                    sdaAdapter.Fill(ds, "WOServiceDetails")

                    GetDataSetSort = ds
                End Using
            End Using
        Catch ex As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDbWOServiceDetails.GetDataSet: Error retrieving data from table ""WOServiceDetails"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Dataset counterpart of the ParamArray GetDataTable. The WHERE construction and the '@' check
    ''' are identical; only the Fill target and the error message prefix differ.
    ''' </summary>
    Friend Shared Function GetDataSet(ByVal scConnection As SqlConnection, ByVal ParamArray aspParams() As SqlParameter) As clsDsWOServiceDetails
        Try
            Dim strSQL As String
            Dim lstrFields As New List(Of String)

            strSQL = "SELECT [ID], [WOServiceID], [ItemID], [ItemNumber], [ItemDescription], [Qty], [DateCreated] FROM [WOServiceDetails]"

            For Each spParam As SqlParameter In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                End If

                lstrFields.Add("[" & spParam.ParameterName.Trim(New Char() {"@"c}) & "] = " & spParam.ParameterName)
            Next
            If lstrFields.Count > 0 Then
                strSQL += " WHERE " & Join(lstrFields.ToArray(), " AND ")
            End If

            Using scmdCommand As New SqlCommand(strSQL, scConnection)
                scmdCommand.Parameters.AddRange(aspParams)

                Using sdaAdapter As New SqlDataAdapter(scmdCommand)
                    Dim ds As New clsDsWOServiceDetails

                    ' The same table name is used in every dataset method, so code reading the
                    ' result can always look it up as ds.Tables("WOServiceDetails").
                    sdaAdapter.Fill(ds, "WOServiceDetails")

                    GetDataSet = ds
                End Using
            End Using
        Catch ex As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDbWOServiceDetails.GetDataSet: Error retrieving data from table ""WOServiceDetails"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Dataset counterpart of the ParamArray GetDataTableSort. It applies the equality filters
    ''' first and the checked ORDER BY after them.
    ''' </summary>
    Friend Shared Function GetDataSetSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection, ByVal ParamArray aspParams() As SqlParameter) As clsDsWOServiceDetails
        Try
            Dim strSQL As String
            Dim lstrFields As New List(Of String)

            strSQL = "SELECT [ID], [WOServiceID], [ItemID], [ItemNumber], [ItemDescription], [Qty], [DateCreated] FROM [WOServiceDetails]"

            For Each spParam As SqlParameter In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                End If

                lstrFields.Add("[" & spParam.ParameterName.Trim(New Char() {"@"c}) & "] = " & spParam.ParameterName)
            Next
            If lstrFields.Count > 0 Then
                strSQL += " WHERE " & Join(lstrFields.ToArray(), " AND ")
            End If
            ' Add ORDER BY clause
            strSQL += " ORDER BY " & CheckOrderBy(strOrderBy)

            Using scmdCommand As New SqlCommand(strSQL, scConnection)
                scmdCommand.Parameters.AddRange(aspParams)

                Using sdaAdapter As New SqlDataAdapter(scmdCommand)
                    Dim ds As New clsDsWOServiceDetails

                    sdaAdapter.Fill(ds, "WOServiceDetails")

                    GetDataSetSort = ds
                End Using
            End Using
        Catch ex As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDbWOServiceDetails.GetDataSet: Error retrieving data from table ""WOServiceDetails"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Dataset counterpart of GetDataTableLike. String values become LIKE patterns whose wildcards
    ''' the caller supplies, and all other values are compared with "=".
    ''' </summary>
    Friend Shared Function GetDataSetLike(ByVal scConnection As SqlConnection, ByVal ParamArray aspParams() As SqlParameter) As clsDsWOServiceDetails
        Try
            Dim strSQL As String
            Dim lstrFields As New List(Of String)

            strSQL = "SELECT [ID], [WOServiceID], [ItemID], [ItemNumber], [ItemDescription], [Qty], [DateCreated] FROM [WOServiceDetails]"

            For Each spParam As SqlParameter In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                End If

                ' The choice is made per parameter, so one call can contain both LIKE and "="
                ' conditions joined by AND.
                If TypeOf spParam.Value Is String Then
                    lstrFields.Add("[" & spParam.ParameterName.Trim(New Char() {"@"c}) & "] LIKE " & spParam.ParameterName)
                Else
                    lstrFields.Add("[" & spParam.ParameterName.Trim(New Char() {"@"c}) & "] = " & spParam.ParameterName)
                End If
            Next
            If lstrFields.Count > 0 Then
                strSQL += " WHERE " & Join(lstrFields.ToArray(), " AND ")
            End If

            Using scmdCommand As New SqlCommand(strSQL, scConnection)
                scmdCommand.Parameters.AddRange(aspParams)

                Using sdaAdapter As New SqlDataAdapter(scmdCommand)
                    Dim ds As New clsDsWOServiceDetails

                    sdaAdapter.Fill(ds, "WOServiceDetails")

                    GetDataSetLike = ds
                End Using
            End Using
        Catch ex As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDbWOServiceDetails.GetDataSet: Error retrieving data from table ""WOServiceDetails"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Dataset counterpart of GetDataTableLikeSort, combining the per-parameter LIKE/equality
    ''' filter with a validated ORDER BY.
    ''' </summary>
    Friend Shared Function GetDataSetLikeSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection, ByVal ParamArray aspParams() As SqlParameter) As clsDsWOServiceDetails
        Try
            Dim strSQL As String
            Dim lstrFields As New List(Of String)

            strSQL = "SELECT [ID], [WOServiceID], [ItemID], [ItemNumber], [ItemDescription], [Qty], [DateCreated] FROM [WOServiceDetails]"

            For Each spParam As SqlParameter In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                End If

                If TypeOf spParam.Value Is String Then
                    lstrFields.Add("[" & spParam.ParameterName.Trim(New Char() {"@"c}) & "] LIKE " & spParam.ParameterName)
                Else
                    lstrFields.Add("[" & spParam.ParameterName.Trim(New Char() {"@"c}) & "] = " & spParam.ParameterName)
                End If
            Next
            If lstrFields.Count > 0 Then
                strSQL += " WHERE " & Join(lstrFields.ToArray(), " AND ")
            End If
            ' Add ORDER BY clause
            strSQL += " ORDER BY " & CheckOrderBy(strOrderBy)

            Using scmdCommand As New SqlCommand(strSQL, scConnection)
                scmdCommand.Parameters.AddRange(aspParams)

                Using sdaAdapter As New SqlDataAdapter(scmdCommand)
                    Dim ds As New clsDsWOServiceDetails

                    sdaAdapter.Fill(ds, "WOServiceDetails")

                    GetDataSetLikeSort = ds
                End Using
            End Using
        Catch ex As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDbWOServiceDetails.GetDataSet: Error retrieving data from table ""WOServiceDetails"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Dataset counterpart of the Guid GetDataTable. The ID is bound as a parameter and the result
    ''' dataset holds the matching rows, which may be none.
    ''' </summary>
    Friend Shared Function GetDataSet(ByVal scConnection As SqlConnection, ByVal guidID As Guid) As clsDsWOServiceDetails
        Try
            Dim strSQL As String

            strSQL = "SELECT [ID], [WOServiceID], [ItemID], [ItemNumber], [ItemDescription], [Qty], [DateCreated] FROM [WOServiceDetails] WHERE [ID] = @ID"

            Using scmdCommand As New SqlCommand(strSQL, scConnection)
                scmdCommand.Parameters.AddWithValue("@ID", guidID)

                Using sdaAdapter As New SqlDataAdapter(scmdCommand)
                    Dim ds As New clsDsWOServiceDetails

                    sdaAdapter.Fill(ds, "WOServiceDetails")

                    GetDataSet = ds
                End Using
            End Using
        Catch ex As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDbWOServiceDetails.GetDataSet: Error retrieving data from table ""WOServiceDetails"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Dataset counterpart of the Guid GetDataTableSort. The sort is checked while the SQL string
    ''' is being built, before any command exists.
    ''' </summary>
    Friend Shared Function GetDataSetSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection, ByVal guidID As Guid) As clsDsWOServiceDetails
        Try
            Dim strSQL As String

            strSQL = "SELECT [ID], [WOServiceID], [ItemID], [ItemNumber], [ItemDescription], [Qty], [DateCreated] FROM [WOServiceDetails] WHERE [ID] = @ID ORDER BY " & CheckOrderBy(strOrderBy)

            Using scmdCommand As New SqlCommand(strSQL, scConnection)
                scmdCommand.Parameters.AddWithValue("@ID", guidID)

                Using sdaAdapter As New SqlDataAdapter(scmdCommand)
                    Dim ds As New clsDsWOServiceDetails

                    sdaAdapter.Fill(ds, "WOServiceDetails")

                    GetDataSetSort = ds
                End Using
            End Using
        Catch ex As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDbWOServiceDetails.GetDataSet: Error retrieving data from table ""WOServiceDetails"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Runs the same ID query and dataset fill as the Guid GetDataSet, with errors prefixed
    ''' "GetRecord". The caller gets a dataset, not a single row, and has to check the row count
    ''' itself to tell found from not found.
    ''' </summary>
    Friend Shared Function GetRecord(ByVal scConnection As SqlConnection, ByVal guidID As Guid) As clsDsWOServiceDetails
        Try
            Dim strSQL As String

            strSQL = "SELECT [ID], [WOServiceID], [ItemID], [ItemNumber], [ItemDescription], [Qty], [DateCreated] FROM [WOServiceDetails] WHERE [ID] = @ID"

            Using scmdCommand As New SqlCommand(strSQL, scConnection)
                scmdCommand.Parameters.AddWithValue("@ID", guidID)

                Using sdaAdapter As New SqlDataAdapter(scmdCommand)
                    Dim ds As New clsDsWOServiceDetails

                    sdaAdapter.Fill(ds, "WOServiceDetails")
                    GetRecord = ds
                End Using
            End Using
        Catch ex As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDbWOServiceDetails.GetRecord: Error retrieving data from table ""WOServiceDetails"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Same equality-filter query as the ParamArray GetDataSet. Nothing limits the result to one
    ''' row, so with no parameters, or with a filter matching several rows, the dataset holds all of
    ''' them.
    ''' </summary>
    Friend Shared Function GetRecord(ByVal scConnection As SqlConnection, ByVal ParamArray aspParams() As SqlParameter) As clsDsWOServiceDetails
        Try
            Dim strSQL As String
            Dim lstrFields As New List(Of String)

            strSQL = "SELECT [ID], [WOServiceID], [ItemID], [ItemNumber], [ItemDescription], [Qty], [DateCreated] FROM [WOServiceDetails]"

            For Each spParam As SqlParameter In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                End If

                ' Each parameter adds one AND condition, so every extra parameter narrows the
                ' result further. The WHERE clause is omitted only when the list is empty.
                lstrFields.Add("[" & spParam.ParameterName.Trim(New Char() {"@"c}) & "] = " & spParam.ParameterName)
            Next
            If lstrFields.Count > 0 Then
                strSQL += " WHERE " & Join(lstrFields.ToArray(), " AND ")
            End If

            Using scmdCommand As New SqlCommand(strSQL, scConnection)
                scmdCommand.Parameters.AddRange(aspParams)

                Using sdaAdapter As New SqlDataAdapter(scmdCommand)
                    Dim ds As New clsDsWOServiceDetails

                    sdaAdapter.Fill(ds, "WOServiceDetails")
                    GetRecord = ds
                End Using
            End Using
        Catch ex As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDbWOServiceDetails.GetRecord: Error retrieving data from table ""WOServiceDetails"": " & ex.Message, ex)
        End Try
    End Function

    ' Allows only column names with an optional ASC/DESC, separated by commas
    Private Shared Function CheckOrderBy(ByVal strOrderBy As String) As String
        ' Concatenating with "" turns Nothing into an empty string. The pattern needs at least one
        ' word-character name, so an empty value fails the match. It accepts comma-separated
        ' names, each optionally bracketed and optionally followed by ASC or DESC in any letter
        ' case. "ItemNumber desc, [Qty]" passes, while "Qty + 1" or "Qty;" does not.
        If Not Regex.IsMatch(strOrderBy & "", "^\s*\[?\w+\]?(\s+(ASC|DESC))?(\s*,\s*\[?\w+\]?(\s+(ASC|DESC))?)*\s*$", RegexOptions.IgnoreCase) Then
            Throw New ApplicationException("Invalid ORDER BY clause: " & strOrderBy)
        End If
        ' The validated input is returned unchanged so callers can append it to the SQL directly.
        ' Nothing is normalised or quoted here.
        Return strOrderBy
    End Function
#End Region
End Class
#End Region
