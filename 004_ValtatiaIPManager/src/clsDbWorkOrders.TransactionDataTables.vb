' Reads rows of the WorkOrders table into a single typed row, a typed table or a typed data set.
' Each method sends one SELECT over the caller's connection and optional transaction. All of them
' list the same fourteen columns and differ only in the WHERE and ORDER BY text they append.
' Filtered variants build the WHERE clause from the caller's SqlParameter names, joined with AND,
' while the values travel as parameters. The Like variants switch string values to LIKE. Failures
' come back as an ApplicationException that wraps the original exception, except a thread abort,
' which passes through unchanged.
Imports Valtatia.Logging
Imports System.Data.SqlClient


Partial Friend NotInheritable Class clsDbWorkOrders

  ''' <summary>
  ''' Gets a typed data row filtered by the given parameters 
  ''' </summary>
  ''' <param name="scConnection">Connection object</param>
  ''' <param name="stTransaction">Transaction object (or null)</param>
  ''' <param name="aspParams">Array of sql params SqlParameter[]</param>
  ''' <returns>clsDrWorkOrders or null if no records found</returns>
  ''' <remarks></remarks>

  Friend Shared Function GetDataRow(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, _
                    ByVal ParamArray aspParams As SqlParameter()) As clsDrWorkOrders
    ' Stays Nothing unless a row comes back, so Nothing is the "no match" result the caller must
    ' check for.
    Dim drWorkOrders As clsDrWorkOrders = Nothing
    Try
      Dim strSelect As String
      Dim spParameter As SqlParameter
      Dim lstWhere As New List(Of String)

      ' Fill matches result columns to the typed table's columns by name, so this list and
      ' clsDtWorkOrders need to describe the same columns for the typed row properties to be
      ' populated.
      strSelect = "SELECT [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded], [DateExported] FROM [WorkOrders]"

      ' Builds one equality term per parameter, using the parameter's name as the column name, so
      ' each name must be '@' followed by an existing WorkOrders column. For example, @AssetCode
      ' and @IsActive produce "WHERE [AssetCode] = @AssetCode AND [IsActive] = @IsActive".
      For Each spParameter In aspParams
        ' This check runs inside the Try, so the outer Catch rewraps its ApplicationException and
        ' the caller sees the message nested one level down as the inner exception.
        If (Not spParameter.ParameterName.StartsWith("@")) Then
          Throw New ApplicationException( _
             "Parameter name missing leading '@'. Parameter: " & spParameter.ParameterName)
        End If

        ' Trim strips '@' from both ends, so "@AssetCode" becomes the column "[AssetCode]". Only
        ' names enter the SQL text, and the values are bound through the parameter collection
        ' below.
        lstWhere.Add("[" & spParameter.ParameterName.Trim(New Char() {"@"c}) & _
                "] = " & spParameter.ParameterName)
      Next

      ' With no parameters, no WHERE is added and the query reads the whole table. The method then
      ' returns the first row read, or Nothing if the table is empty.
      If (lstWhere.Count > 0) Then
        strSelect = strSelect & " WHERE " & Join(lstWhere.ToArray(), " AND ")
      End If

      ' The transaction may be Nothing. When one is given, it has to belong to scConnection for
      ' the command to run inside it.
      Using scmCommand As New SqlClient.SqlCommand(strSelect, scConnection, stTransaction)
        ' The placeholders already named in strSelect are resolved from these same parameter
        ' objects, so the count and names line up by construction.
        scmCommand.Parameters.AddRange(aspParams)

        Using sdaAdapter As New SqlDataAdapter(scmCommand)
          ' The table is disposed when this block ends, but the row taken from it is still
          ' returned to the caller.
          Using dtWorkOrders As New clsDtWorkOrders
            'Fill data table
            sdaAdapter.Fill(dtWorkOrders)

            ' Only the first returned row is used. The query has no ORDER BY, so when several rows
            ' match, which one is first is left to the server.
            If dtWorkOrders.Rows.Count > 0 Then
              drWorkOrders = DirectCast(dtWorkOrders.Rows(0), clsDrWorkOrders)
            End If
          End Using
        End Using
      End Using
    Catch exp As Threading.ThreadAbortException
      ' Rethrows a thread abort as is, so it is not turned into an ApplicationException by the
      ' general handler below.
      Throw

    Catch exp As Exception
      ' Wraps every other failure, including connection, SQL and the '@' check above. The message
      ' is prefixed and the original is kept as InnerException for diagnosis.
      Throw New ApplicationException("clsDbWorkOrders.GetDataRow: Error retrieving data from table ""WorkOrders"": " & exp.Message, exp)
    End Try

    Return drWorkOrders
  End Function

  ''' <summary>
  ''' Gets a typed data row filtered by the given parameters with like statments
  ''' </summary>
  ''' <param name="scConnection">Connection object</param>
  ''' <param name="stTransaction">Transaction object (or null)</param>
  ''' <param name="aspParams">Array of sql params SqlParameter[]</param>
  ''' <returns>clsDrWorkOrders or null if no records found</returns>
  ''' <remarks></remarks>

  Friend Shared Function GetDataRowLike(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, _
                     ByVal ParamArray aspParams As SqlParameter()) As clsDrWorkOrders
    ' Stays Nothing when nothing matches the pattern filter.
    Dim drWorkOrders As clsDrWorkOrders = Nothing

    Try
      Dim strSelect As String
      Dim spParameter As SqlParameter
      Dim lstWhere As New List(Of String)

      strSelect = "SELECT [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded], [DateExported] FROM [WorkOrders]"

      For Each spParameter In aspParams
        If (Not spParameter.ParameterName.StartsWith("@")) Then
          Throw New ApplicationException( _
             "Parameter name missing leading '@'. Parameter: " & spParameter.ParameterName)
        End If

        ' Only values whose runtime type is String get LIKE, so wildcards in them act as patterns.
        ' For example, @WorkOrderNo = "WO1%" gives "[WorkOrderNo] LIKE @WorkOrderNo" and matches
        ' any number starting with WO1. A Guid, Boolean, date, Nothing or DBNull value falls to
        ' the equality branch.
        If (TypeOf (spParameter.Value) Is String) Then
          lstWhere.Add("[" & spParameter.ParameterName.Trim(New Char() {"@"c}) & _
                "] LIKE " & spParameter.ParameterName)
        Else
          ' Non-string values are compared exactly, as in GetDataRow, so mixing @AssetCode = "A%"
          ' with @IsActive = True yields one LIKE term and one = term joined by AND.
          lstWhere.Add("[" & spParameter.ParameterName.Trim(New Char() {"@"c}) & _
                "] = " & spParameter.ParameterName)
        End If
      Next

      ' No parameters means no filter, and the first row of the whole table is returned.
      If (lstWhere.Count > 0) Then
        strSelect = strSelect & " WHERE " & Join(lstWhere.ToArray(), " AND ")
      End If

      Using scmCommand As New SqlClient.SqlCommand(strSelect, scConnection, stTransaction)
        ' The caller's parameter objects are attached to this command so the LIKE and =
        ' placeholders get their values.
        scmCommand.Parameters.AddRange(aspParams)

        Using sdaAdapter As New SqlDataAdapter(scmCommand)
          Using dtWorkOrders As New clsDtWorkOrders
            'Fill data table
            sdaAdapter.Fill(dtWorkOrders)

            ' As with GetDataRow, only the first row read is kept, and that row is undefined when
            ' several rows match a pattern.
            If dtWorkOrders.Rows.Count > 0 Then
              drWorkOrders = DirectCast(dtWorkOrders.Rows(0), clsDrWorkOrders)
            End If
          End Using
        End Using
      End Using

    Catch exp As Threading.ThreadAbortException
      Throw

    Catch exp As Exception
      ' Wraps failures with the same prefix GetDataRow uses, so the message alone does not tell
      ' the two lookups apart. The inner exception carries the detail.
      Throw New ApplicationException("clsDbWorkOrders.GetDataRow: Error retrieving data from table ""WorkOrders"": " & exp.Message, exp)
    End Try

    Return drWorkOrders
  End Function

  ''' <summary>
  ''' Gets a typed data row filtered by the primary key(s).
  ''' </summary>
  ''' <param name="scConnection">Connection object</param>
  ''' <param name="stTransaction">Transaction object (or null)</param>
  ''' <param name="guidID">ID Field (Primary key)</param>
  ''' <returns>clsDrWorkOrders or null if no records found</returns>
  ''' <remarks></remarks>

  Friend Shared Function GetDataRow(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, _
         ByVal guidID As System.Guid) As clsDrWorkOrders
    Dim drWorkOrders As clsDrWorkOrders = Nothing

    Try
      Dim strSelect As String

      ' The key lookup builds its own fixed WHERE, so no caller-supplied names reach the SQL text
      ' here.
      strSelect = "SELECT [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded], [DateExported] FROM [WorkOrders] WHERE [ID] = @ID"

      Using scmCommand As New SqlClient.SqlCommand(strSelect, scConnection, stTransaction)
        ' AddWithValue infers a uniqueidentifier parameter from the Guid value. Guid.Empty is sent
        ' like any other value and simply matches whatever row has that ID.
        scmCommand.Parameters.AddWithValue("@ID", guidID)

        Using sdaAdapter As New SqlDataAdapter(scmCommand)
          Using dtWorkOrders As New clsDtWorkOrders
            'Fill data table
            sdaAdapter.Fill(dtWorkOrders)

            ' No row for the ID leaves drWorkOrders as Nothing rather than raising an error.
            If dtWorkOrders.Rows.Count > 0 Then
              drWorkOrders = DirectCast(dtWorkOrders.Rows(0), clsDrWorkOrders)
            End If
          End Using
        End Using
      End Using

    Catch exp As Threading.ThreadAbortException
      Throw

    Catch exp As Exception
      ' Any failure, including a closed connection with a transaction, surfaces as an
      ' ApplicationException holding the original.
      Throw New ApplicationException("clsDbWorkOrders.GetDataRow: Error retrieving data from table ""WorkOrders"": " & exp.Message, exp)
    End Try

    Return drWorkOrders
  End Function
  
  ''' <summary>
  ''' Gets an (unfiltered) typed data table. 
  ''' </summary>
  ''' <param name="scConnection">Connection object</param>
  ''' <param name="stTransaction">Transaction object (or null)</param>
  ''' <returns>clsDtWorkOrders</returns>
  ''' <remarks></remarks>

  Friend Shared Function GetDataTable( _
    ByVal scConnection As SqlConnection, _
    ByVal stTransaction As SqlTransaction) As clsDtWorkOrders
    ' Not initialised: every path either assigns it inside the Using blocks or leaves by throwing,
    ' so the returned value is always a filled table.
    Dim dtWorkOrders As clsDtWorkOrders

    Try
      Dim strSelect As String

      ' No WHERE clause, so every WorkOrders row is loaded into memory at once.
      strSelect = "SELECT [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded], [DateExported] FROM [WorkOrders]"

      Using scmCommand As New SqlClient.SqlCommand(strSelect, scConnection, stTransaction)
        Using sdaAdapter As New SqlDataAdapter(scmCommand)
          ' Created outside any Using because ownership passes to the caller, who is responsible
          ' for disposing the returned table.
          dtWorkOrders = New clsDtWorkOrders()

          'Fill data table
          sdaAdapter.Fill(dtWorkOrders)
        End Using
      End Using

    Catch exp As Threading.ThreadAbortException
      Throw

    Catch exp As Exception
      Throw New ApplicationException("clsDbWorkOrders.GetDataTable: Error retrieving data from table ""WorkOrders"": " & exp.Message, exp)
    End Try

    ' An empty WorkOrders table yields an empty clsDtWorkOrders, never Nothing.
    Return dtWorkOrders
  End Function

  ''' <summary>
  ''' Gets an (unfiltered) typed data table sorted as specified. 
  ''' </summary>
  ''' <param name="strOrderBy">Sort order</param>
  ''' <param name="scConnection">Connection object</param>
  ''' <param name="stTransaction">Transaction object (or null)</param>
  ''' <returns>clsDtWorkOrders</returns>
  ''' <remarks></remarks>

  Friend Shared Function GetDataTableSort( _
    ByVal strOrderBy As String, _
    ByVal scConnection As SqlConnection, _
    ByVal stTransaction As SqlTransaction) As clsDtWorkOrders
    ' Assigned only inside the Try, so it is either filled or the method throws.
    Dim dtWorkOrders As clsDtWorkOrders

    Try
      Dim strSelect As String

      ' strOrderBy is appended verbatim after ORDER BY and must be valid SQL over these columns,
      ' for example "[DateCreated] DESC, [WorkOrderNo]". An empty string leaves "ORDER BY " with
      ' nothing after it, which the server rejects, so the call ends in the wrapped
      ' ApplicationException.
      strSelect = "SELECT [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded], [DateExported] FROM [WorkOrders]" & " ORDER BY " & strOrderBy

      Using scmCommand As New SqlClient.SqlCommand(strSelect, scConnection, stTransaction)
        Using sdaAdapter As New SqlDataAdapter(scmCommand)

          ' The table is handed to the caller undisposed, with rows in the order the server
          ' returned them.
          dtWorkOrders = New clsDtWorkOrders()

          'Fill data table
          sdaAdapter.Fill(dtWorkOrders)
        End Using
      End Using

    Catch exp As Threading.ThreadAbortException
      Throw

    Catch exp As Exception
      ' Reports itself as GetDataTable, so sort and non-sort failures read the same apart from the
      ' inner exception.
      Throw New ApplicationException("clsDbWorkOrders.GetDataTable: Error retrieving data from table ""WorkOrders"": " & exp.Message, exp)
    End Try

    Return dtWorkOrders
  End Function
  ''' <summary>
  ''' Gets a filtered typed data table.
  ''' </summary>
  ''' <param name="scConnection">Connection object</param>
  ''' <param name="stTransaction">Transaction object (or null)</param>
  ''' <param name="aspParams">Array of sql params SqlParameter[]</param>
  ''' <returns>clsDtWorkOrders</returns>
  ''' <remarks></remarks>

  Friend Shared Function GetDataTable( _
    ByVal scConnection As SqlConnection, _
    ByVal stTransaction As SqlTransaction, _
    ByVal ParamArray aspParams As SqlParameter()) As clsDtWorkOrders
    ' Ends up either filled or never returned, because every failure path throws.
    Dim dtWorkOrders As clsDtWorkOrders

    Try
      Dim strSelect As String
      Dim spParameter As SqlParameter
      Dim lstWhere As New List(Of String)

      strSelect = "SELECT [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded], [DateExported] FROM [WorkOrders]"

      ' Same name-to-column rule as GetDataRow: each parameter adds "[Name] = @Name", and all
      ' terms must hold for a row to be included.
      For Each spParameter In aspParams
        ' A name such as "AssetCode" without '@' stops the query before it reaches the server.
        If (Not spParameter.ParameterName.StartsWith("@")) Then
          Throw New ApplicationException( _
             "Parameter name missing leading '@'. Parameter: " & spParameter.ParameterName)
        End If

        lstWhere.Add("[" & spParameter.ParameterName.Trim(New Char() {"@"c}) & _
                "] = " & spParameter.ParameterName)
      Next

      ' An empty parameter array means no filter, so this overload then returns the whole table,
      ' just like the unfiltered GetDataTable.
      If (lstWhere.Count > 0) Then
        strSelect = strSelect & " WHERE " & Join(lstWhere.ToArray(), " AND ")
      End If

      Using scmCommand As New SqlClient.SqlCommand(strSelect, scConnection, stTransaction)
        ' Binds the values for the placeholders written into the WHERE text above.
        scmCommand.Parameters.AddRange(aspParams)

        Using sdaAdapter As New SqlDataAdapter(scmCommand)
          ' The caller owns the returned table and gets an empty one, not Nothing, when no row
          ' matches.
          dtWorkOrders = New clsDtWorkOrders()

          'Fill data table
          sdaAdapter.Fill(dtWorkOrders)
        End Using
      End Using

    Catch exp As Threading.ThreadAbortException
      Throw

    Catch exp As Exception
      Throw New ApplicationException("clsDbWorkOrders.GetDataTable: Error retrieving data from table ""WorkOrders"": " & exp.Message, exp)
    End Try

    ' Holds every matching row, possibly none.
    Return dtWorkOrders
  End Function
  ''' <summary>
  ''' Gets a filtered typed data table sorted as specified.
  ''' </summary>
  ''' <param name="strOrderBy">Sort order</param>
  ''' <param name="scConnection">Connection object</param>
  ''' <param name="stTransaction">Transaction object (or null)</param>
  ''' <param name="aspParams">Array of sql params SqlParameter[]</param>
  ''' <returns>clsDtWorkOrders</returns>
  ''' <remarks></remarks>

  Friend Shared Function GetDataTableSort( _
    ByVal strOrderBy As String, _
    ByVal scConnection As SqlConnection, _
    ByVal stTransaction As SqlTransaction, _
    ByVal ParamArray aspParams As SqlParameter()) As clsDtWorkOrders
    ' Assigned inside the Try or the method throws, so Nothing is never returned.
    Dim dtWorkOrders As clsDtWorkOrders

    Try
      Dim strSelect As String
      Dim spParameter As SqlParameter
      Dim lstWhere As New List(Of String)

      strSelect = "SELECT [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded], [DateExported] FROM [WorkOrders]"

      ' Each parameter becomes an "=" term over the column of the same name, combined with AND.
      For Each spParameter In aspParams
        If (Not spParameter.ParameterName.StartsWith("@")) Then
          Throw New ApplicationException( _
             "Parameter name missing leading '@'. Parameter: " & spParameter.ParameterName)
        End If

        lstWhere.Add("[" & spParameter.ParameterName.Trim(New Char() {"@"c}) & _
                "] = " & spParameter.ParameterName)
      Next

      ' The WHERE is inserted before ORDER BY is appended below, because SQL requires that clause
      ' order.
      If (lstWhere.Count > 0) Then
        strSelect = strSelect & " WHERE " & Join(lstWhere.ToArray(), " AND ")
      End If

      ' strOrderBy is taken as raw SQL text. For example, "[DateCreated] DESC" with @IsActive =
      ' True gives "... WHERE [IsActive] = @IsActive ORDER BY [DateCreated] DESC".
      strSelect = strSelect & " ORDER BY " & strOrderBy

      Using scmCommand As New SqlClient.SqlCommand(strSelect, scConnection, stTransaction)
        ' The parameters supply only filter values. The sort text carries no placeholders.
        scmCommand.Parameters.AddRange(aspParams)

        Using sdaAdapter As New SqlDataAdapter(scmCommand)
          dtWorkOrders = New clsDtWorkOrders()

          'Fill data table
          sdaAdapter.Fill(dtWorkOrders)
        End Using
      End Using

    Catch exp As Threading.ThreadAbortException
      Throw

    Catch exp As Exception
      Throw New ApplicationException("clsDbWorkOrders.GetDataTable: Error retrieving data from table ""WorkOrders"": " & exp.Message, exp)
    End Try

    ' Matching rows come back in the requested order, in a table the caller must dispose.
    Return dtWorkOrders
  End Function
  ''' <summary>
  ''' Gets a filtered typed data table with like statments
  ''' </summary>
  ''' <param name="scConnection">Connection object</param>
  ''' <param name="stTransaction">Transaction object (or null)</param>
  ''' <param name="aspParams">Array of sql params SqlParameter[]</param>
  ''' <returns>clsDtWorkOrders</returns>
  ''' <remarks></remarks>

  Friend Shared Function GetDataTableLike( _
    ByVal scConnection As SqlConnection, _
    ByVal stTransaction As SqlTransaction, _
    ByVal ParamArray aspParams As SqlParameter()) As clsDtWorkOrders
    ' Filled table or an exception; Nothing is never returned.
    Dim dtWorkOrders As clsDtWorkOrders

    Try
      Dim strSelect As String
      Dim spParameter As SqlParameter
      Dim lstWhere As New List(Of String)

      strSelect = "SELECT [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded], [DateExported] FROM [WorkOrders]"

      For Each spParameter In aspParams
        If (Not spParameter.ParameterName.StartsWith("@")) Then
          Throw New ApplicationException( _
             "Parameter name missing leading '@'. Parameter: " & spParameter.ParameterName)
        End If

        ' Strings are compared with LIKE and every other value type with =, following the same
        ' rule as GetDataRowLike. A string without wildcards, such as "A100", behaves as a plain
        ' comparison.
        If (TypeOf (spParameter.Value) Is String) Then
          lstWhere.Add("[" & spParameter.ParameterName.Trim(New Char() {"@"c}) & _
                "] LIKE " & spParameter.ParameterName)
        Else
          lstWhere.Add("[" & spParameter.ParameterName.Trim(New Char() {"@"c}) & _
                "] = " & spParameter.ParameterName)
        End If
      Next

      ' Without parameters, this returns the whole table.
      If (lstWhere.Count > 0) Then
        strSelect = strSelect & " WHERE " & Join(lstWhere.ToArray(), " AND ")
      End If

      Using scmCommand As New SqlClient.SqlCommand(strSelect, scConnection, stTransaction)
        ' The caller's parameter objects supply the pattern and exact values named in the WHERE
        ' text.
        scmCommand.Parameters.AddRange(aspParams)

        Using sdaAdapter As New SqlDataAdapter(scmCommand)
          dtWorkOrders = New clsDtWorkOrders()

          'Fill data table
          sdaAdapter.Fill(dtWorkOrders)
        End Using
      End Using

    Catch exp As Threading.ThreadAbortException
      Throw

    Catch exp As Exception
      ' Shares its message prefix with the other table readers. The inner exception identifies the
      ' actual failure.
      Throw New ApplicationException("clsDbWorkOrders.GetDataTable: Error retrieving data from table ""WorkOrders"": " & exp.Message, exp)
    End Try

    Return dtWorkOrders
  End Function
  ''' <summary>
  ''' Gets a filtered typed data table with like statments sorted as specified
  ''' </summary>
  ''' <param name="strOrderBy">Sort order</param>
  ''' <param name="scConnection">Connection object</param>
  ''' <param name="stTransaction">Transaction object (or null)</param>
  ''' <param name="aspParams">Array of sql params SqlParameter[]</param>
  ''' <returns>clsDtWorkOrders</returns>
  ''' <remarks></remarks>

  Friend Shared Function GetDataTableLikeSort( _
    ByVal strOrderBy As String, _
    ByVal scConnection As SqlConnection, _
    ByVal stTransaction As SqlTransaction, _
    ByVal ParamArray aspParams As SqlParameter()) As clsDtWorkOrders
    ' Filled table or an exception; Nothing is never returned.
    Dim dtWorkOrders As clsDtWorkOrders

    Try
      Dim strSelect As String
      Dim spParameter As SqlParameter
      Dim lstWhere As New List(Of String)

      strSelect = "SELECT [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded], [DateExported] FROM [WorkOrders]"

      For Each spParameter In aspParams
        If (Not spParameter.ParameterName.StartsWith("@")) Then
          Throw New ApplicationException( _
             "Parameter name missing leading '@'. Parameter: " & spParameter.ParameterName)
        End If

        ' The LIKE or = choice is made per parameter from the runtime type of its Value, not from
        ' the column's type, so a number passed as a String still gets LIKE.
        If (TypeOf (spParameter.Value) Is String) Then
          lstWhere.Add("[" & spParameter.ParameterName.Trim(New Char() {"@"c}) & _
                "] LIKE " & spParameter.ParameterName)
        Else
          lstWhere.Add("[" & spParameter.ParameterName.Trim(New Char() {"@"c}) & _
                "] = " & spParameter.ParameterName)
        End If
      Next

      ' Terms are joined with AND, so every pattern and exact value must match.
      If (lstWhere.Count > 0) Then
        strSelect = strSelect & " WHERE " & Join(lstWhere.ToArray(), " AND ")
      End If

      ' Appended after the optional WHERE, since ORDER BY must be last. An empty strOrderBy makes
      ' the statement invalid and the call throws.
      strSelect = strSelect & " ORDER BY " & strOrderBy

      Using scmCommand As New SqlClient.SqlCommand(strSelect, scConnection, stTransaction)
        ' Binds the filter values. The ORDER BY text is not parameterised and is used exactly as
        ' given.
        scmCommand.Parameters.AddRange(aspParams)

        Using sdaAdapter As New SqlDataAdapter(scmCommand)
          dtWorkOrders = New clsDtWorkOrders()

          'Fill data table
          sdaAdapter.Fill(dtWorkOrders)
        End Using
      End Using

    Catch exp As Threading.ThreadAbortException
      Throw

    Catch exp As Exception
      Throw New ApplicationException("clsDbWorkOrders.GetDataTable: Error retrieving data from table ""WorkOrders"": " & exp.Message, exp)
    End Try

    ' Rows matching all terms come back in the requested order.
    Return dtWorkOrders
  End Function
  ''' <summary>
  ''' Gets a filtered typed data table. 
  ''' </summary>
  ''' <param name="scConnection">Connection object</param>
  ''' <param name="stTransaction">Transaction object (or null)</param>
  ''' <param name="guidID">ID Field (Primary key)</param>
  ''' <returns>clsDtWorkOrders</returns>
  ''' <remarks></remarks>

  Friend Shared Function GetDataTable( _
    ByVal scConnection As SqlConnection, _
    ByVal stTransaction As SqlTransaction, _
    ByVal guidID As System.Guid) As clsDtWorkOrders
    ' Filled table or an exception; Nothing is never returned.
    Dim dtWorkOrders As clsDtWorkOrders

    Try
      Dim strSelect As String

      ' The same key filter as the Guid GetDataRow, but all matches are returned as a table
      ' instead of just the first row.
      strSelect = "SELECT [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded], [DateExported] FROM [WorkOrders] WHERE [ID] = @ID"

      Using scmCommand As New SqlClient.SqlCommand(strSelect, scConnection, stTransaction)
        ' The Guid is bound as a uniqueidentifier parameter, so its value never becomes part of
        ' the SQL text.
        scmCommand.Parameters.AddWithValue("@ID", guidID)

        Using sdaAdapter As New SqlDataAdapter(scmCommand)
          ' Returned to the caller undisposed. No match leaves the table empty rather than
          ' returning Nothing.
          dtWorkOrders = New clsDtWorkOrders()

          'Fill data table
          sdaAdapter.Fill(dtWorkOrders)
        End Using
      End Using

    Catch exp As Threading.ThreadAbortException
      Throw

    Catch exp As Exception
      Throw New ApplicationException("clsDbWorkOrders.GetDataTable: Error retrieving data from table ""WorkOrders"": " & exp.Message, exp)
    End Try

    Return dtWorkOrders
  End Function
  ''' <summary>
  ''' Gets a filtered typed data table sorted as specified. 
  ''' </summary>
  ''' <param name="strOrderBy">Sort order</param>
  ''' <param name="scConnection">Connection object</param>
  ''' <param name="stTransaction">Transaction object (or null)</param>
  ''' <param name="guidID">ID Field (Primary key)</param>
  ''' <returns>clsDtWorkOrders</returns>
  ''' <remarks></remarks>

  Friend Shared Function GetDataTableSort( _
    ByVal strOrderBy As String, _
    ByVal scConnection As SqlConnection, _
    ByVal stTransaction As SqlTransaction, _
    ByVal guidID As System.Guid) As clsDtWorkOrders
    ' Filled table or an exception; Nothing is never returned.
    Dim dtWorkOrders As clsDtWorkOrders

    Try
      Dim strSelect As String

      ' ORDER BY follows the fixed key filter. It only has an effect if more than one row shares
      ' the ID, and it still fails on an empty or invalid strOrderBy.
      strSelect = "SELECT [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded], [DateExported] FROM [WorkOrders] WHERE [ID] = @ID" & " ORDER BY " & strOrderBy

      Using scmCommand As New SqlClient.SqlCommand(strSelect, scConnection, stTransaction)
        ' Only @ID is bound. The sort text is concatenated as is.
        scmCommand.Parameters.AddWithValue("@ID", guidID)

        Using sdaAdapter As New SqlDataAdapter(scmCommand)
          dtWorkOrders = New clsDtWorkOrders()

          'Fill data table
          sdaAdapter.Fill(dtWorkOrders)
        End Using
      End Using

    Catch exp As Threading.ThreadAbortException
      Throw

    Catch exp As Exception
      Throw New ApplicationException("clsDbWorkOrders.GetDataTable: Error retrieving data from table ""WorkOrders"": " & exp.Message, exp)
    End Try

    ' Rows for the ID come back in a caller-owned table.
    Return dtWorkOrders
  End Function

  ''' <summary>
  ''' Gets a (unfiltered) typed data set. 
  ''' </summary>
  ''' <param name="scConnection">Connection object</param>
  ''' <param name="stTransaction">Transaction object (or null)</param>
  ''' <returns>clsDsWorkOrders</returns>
  ''' <remarks></remarks>

  Friend Shared Function GetDataSet(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As clsDsWorkOrders
    ' Filled data set or an exception; Nothing is never returned.
    Dim dsWorkOrders As clsDsWorkOrders

    Try
      Dim strSelect As String

      strSelect = "SELECT [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded], [DateExported] FROM [WorkOrders]"

      Using scmCommand As New SqlClient.SqlCommand(strSelect, scConnection, stTransaction)
        Using sdaAdapter As New SqlDataAdapter(scmCommand)
          ' Created here and returned undisposed, so the caller owns the data set.
          dsWorkOrders = New clsDsWorkOrders()

          'Fill data table
          sdaAdapter.Fill(dsWorkOrders, "WorkOrders")
        End Using
      End Using
    Catch exp As Threading.ThreadAbortException
      Throw

    Catch exp As Exception
      ' The prefix names GetDataSet. The original failure is the inner exception.
      Throw New ApplicationException("clsDbWorkOrders.GetDataSet: Error retrieving data from table ""WorkOrders"": " & exp.Message, exp)
    End Try

    Return dsWorkOrders
  End Function
  ''' <summary>
  ''' Gets an (unfiltered) typed data set sorted as specified. 
  ''' </summary>
  ''' <param name="strOrderBy">Sort order</param>
  ''' <param name="scConnection">Connection object</param>
  ''' <param name="stTransaction">Transaction object (or null)</param>
  ''' <returns>clsDsWorkOrders</returns>
  ''' <remarks></remarks>

  Friend Shared Function GetDataSetSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As clsDsWorkOrders
    ' Filled data set or an exception; Nothing is never returned.
    Dim dsWorkOrders As clsDsWorkOrders

    Try
      Dim strSelect As String

      ' The whole table is read in the order set by strOrderBy, which must be valid SQL and must
      ' not be empty.
      strSelect = "SELECT [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded], [DateExported] FROM [WorkOrders]" & " ORDER BY " & strOrderBy

      Using scmCommand As New SqlClient.SqlCommand(strSelect, scConnection, stTransaction)
        Using sdaAdapter As New SqlDataAdapter(scmCommand)
          ' Fill(…, "WorkOrders") puts the rows into the data set's table of that name, adding
          ' such a table if the data set does not already have one.
          dsWorkOrders = New clsDsWorkOrders()

          'Fill data table
          sdaAdapter.Fill(dsWorkOrders, "WorkOrders")
        End Using
      End Using
    Catch exp As Threading.ThreadAbortException
      Throw

    Catch exp As Exception
      Throw New ApplicationException("clsDbWorkOrders.GetDataSet: Error retrieving data from table ""WorkOrders"": " & exp.Message, exp)
    End Try

    Return dsWorkOrders
  End Function

  ''' <summary>
  ''' Gets a filtered typed data set. 
  ''' </summary>
  ''' <param name="scConnection">Connection object</param>
  ''' <param name="stTransaction">Transaction object (or null)</param>
  ''' <param name="aspParams">Array of sql params SqlParameter[]</param>
  ''' <returns>clsDsWorkOrders</returns>
  ''' <remarks></remarks>

  Friend Shared Function GetDataSet(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, _
                    ByVal ParamArray aspParams As SqlParameter()) As clsDsWorkOrders
    ' Filled data set or an exception; Nothing is never returned.
    Dim dsWorkOrders As clsDsWorkOrders

    Try
      Dim strSelect As String
      Dim spParameter As SqlParameter
      Dim lstWhere As New List(Of String)

      strSelect = "SELECT [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded], [DateExported] FROM [WorkOrders]"

      ' Builds one "[Column] = @Column" term per parameter, exactly as the table overloads do, so
      ' names must match WorkOrders columns.
      For Each spParameter In aspParams
        If (Not spParameter.ParameterName.StartsWith("@")) Then
          Throw New ApplicationException( _
             "Parameter name missing leading '@'. Parameter: " & spParameter.ParameterName)
        End If

        lstWhere.Add("[" & spParameter.ParameterName.Trim(New Char() {"@"c}) & _
                "] = " & spParameter.ParameterName)
      Next

      If (lstWhere.Count > 0) Then
        ' With no parameters, the data set receives every row.
        strSelect = strSelect & " WHERE " & Join(lstWhere.ToArray(), " AND ")
      End If

      Using scmCommand As New SqlClient.SqlCommand(strSelect, scConnection, stTransaction)
        ' Binds the filter values for the placeholders written above.
        scmCommand.Parameters.AddRange(aspParams)

        Using sdaAdapter As New SqlDataAdapter(scmCommand)
          ' The rows land in the data set's "WorkOrders" table, which the caller reads back by
          ' that name.
          dsWorkOrders = New clsDsWorkOrders()

          'Fill data table
          sdaAdapter.Fill(dsWorkOrders, "WorkOrders")
        End Using
      End Using
    Catch exp As Threading.ThreadAbortException
      Throw

    Catch exp As Exception
      Throw New ApplicationException("clsDbWorkOrders.GetDataSet: Error retrieving data from table ""WorkOrders"": " & exp.Message, exp)
    End Try

    Return dsWorkOrders
  End Function
  ''' <summary>
  ''' Gets a filtered typed data set sorted as specified. 
  ''' </summary>
  ''' <param name="strOrderBy">Sort order</param>
  ''' <param name="scConnection">Connection object</param>
  ''' <param name="stTransaction">Transaction object (or null)</param>
  ''' <param name="aspParams">Array of sql params SqlParameter[]</param>
  ''' <returns>clsDsWorkOrders</returns>
  ''' <remarks></remarks>

  Friend Shared Function GetDataSetSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, _
                    ByVal ParamArray aspParams As SqlParameter()) As clsDsWorkOrders
    ' Filled data set or an exception; Nothing is never returned.
    Dim dsWorkOrders As clsDsWorkOrders

    Try
      Dim strSelect As String
      Dim spParameter As SqlParameter
      Dim lstWhere As New List(Of String)

      strSelect = "SELECT [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded], [DateExported] FROM [WorkOrders]"

      ' Each parameter becomes an AND-joined equality term. A name missing its '@' aborts the call
      ' before the query runs.
      For Each spParameter In aspParams
        If (Not spParameter.ParameterName.StartsWith("@")) Then
          Throw New ApplicationException( _
             "Parameter name missing leading '@'. Parameter: " & spParameter.ParameterName)
        End If

        lstWhere.Add("[" & spParameter.ParameterName.Trim(New Char() {"@"c}) & _
                "] = " & spParameter.ParameterName)
      Next

      If (lstWhere.Count > 0) Then
        strSelect = strSelect & " WHERE " & Join(lstWhere.ToArray(), " AND ")
      End If

      ' Appended after WHERE so the clause order is valid. For example, "[WorkOrderNo]" sorts the
      ' filtered rows by work order number.
      strSelect = strSelect & " ORDER BY " & strOrderBy

      Using scmCommand As New SqlClient.SqlCommand(strSelect, scConnection, stTransaction)
        ' Only the filter values are parameters. The ORDER BY text is raw.
        scmCommand.Parameters.AddRange(aspParams)

        Using sdaAdapter As New SqlDataAdapter(scmCommand)
          dsWorkOrders = New clsDsWorkOrders()

          'Fill data table
          sdaAdapter.Fill(dsWorkOrders, "WorkOrders")
        End Using
      End Using
    Catch exp As Threading.ThreadAbortException
      Throw

    Catch exp As Exception
      Throw New ApplicationException("clsDbWorkOrders.GetDataSet: Error retrieving data from table ""WorkOrders"": " & exp.Message, exp)
    End Try

    ' Returns the caller-owned data set holding the sorted matches, possibly none.
    Return dsWorkOrders
  End Function

End Class
