' Reads rows of the PurchaseOrders table through ADO.NET and returns them as the typed
' clsDsPurchaseOrders dataset, clsDtPurchaseOrders table or clsDrPurchaseOrders row. Every query
' selects the same ten columns. Filters come either from a Guid matched against [ID] or from
' SqlParameter objects: each parameter's name, minus its leading '@', becomes a column name, and
' the conditions are joined with AND into a WHERE clause. Plain variants compare with =, while the
' Like variants use LIKE for string values. Sort variants append an ORDER BY list that must first
' pass SafeOrderBy. GetRecord and GetRecordLike open and dispose their own connection from
' g_strConnectionString, the other methods run on the connection the caller passes, and any
' failure other than a thread abort reaches the caller as an ApplicationException that wraps the
' original exception.
Imports System.ApplicationException
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions

Partial Friend NotInheritable Class clsDbPurchaseOrders

#Region "Table SELECTs"

#Region "GetRecord: Returns a clsDsPurchaseOrders dataset"
  ''' <summary>
  ''' Returns a clsDsPurchaseOrders dataset
  ''' </summary>
  ''' <param name="aspParams">Variable number of SQL parameters (optional)</param>
  ''' <returns>clsDsPurchaseOrders</returns>
  ''' <remarks>
  ''' If no params are provided then SELECT ALL.
  ''' </remarks>
  Friend Shared Function GetRecord(ParamArray aspParams() As SqlParameter) As clsDsPurchaseOrders

    ' Assigned only inside the Using block. Every failure path throws, so the Return at the end
    ' runs only after Fill has completed.
    Dim dsDataSet As clsDsPurchaseOrders

    Try
      ' Holds one condition per parameter. It stays empty when no parameters are passed, and then
      ' every row is returned.
      Dim aszWhere As New List(Of String)
      Dim strSQL As String = "" _
          & "SELECT" _
          & " [ID], [PurchaseOrderNo], [EntityCode], [DailyLimit], [Comment], [IsOverSpendApproved], [IsHidden], [IsActive], [DateCreated], [DateApproved]" _
          & " FROM [PurchaseOrders]"

      ' Build the WHERE clauses if provided
      For Each spCurrent As SqlParameter In aspParams
        ' Make sure the SQL parameter begins with an @
        If spCurrent.ParameterName.StartsWith("@") = False Then
          ' The pattern check below would also reject this name, but this check gives a clearer
          ' message. It is thrown inside the Try, so the caller receives it wrapped by the generic
          ' catch.
          Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spCurrent.ParameterName)
        End If
        ' Accepts exactly one '@' followed by letters, digits or underscores. A name holding
        ' spaces, a ']' or a second '@' is rejected, so the text placed inside the square brackets
        ' below can only be a single word.
        If Not Regex.IsMatch(spCurrent.ParameterName, "^@\w+$") Then
          Throw New ApplicationException("Invalid parameter name. Parameter: " & spCurrent.ParameterName)
        End If
        ' The column name is the parameter name with its '@' removed, so "@EntityCode" becomes
        ' "[EntityCode] = @EntityCode". A name that is not a real column only fails when SQL
        ' Server runs the query.
        aszWhere.Add("[" & spCurrent.ParameterName.Trim("@"c) & "] = " & spCurrent.ParameterName)
      Next

      ' Append WHERE if provided
      If aszWhere.Count > 0 Then
        ' Strings.Join puts AND between the conditions, so "@EntityCode" and "@IsActive" give "
        ' WHERE [EntityCode] = @EntityCode AND [IsActive] = @IsActive".
        strSQL &= " WHERE " & Join(aszWhere.ToArray, " AND ")
      End If

      ' The connection is opened and owned here. The Using block disposes it even when Fill
      ' throws.
      Using scConnection As New SqlClient.SqlConnection(g_strConnectionString)
        scConnection.Open()

        Using cmdQuery As New SqlCommand(strSQL, scConnection)
          ' The same SqlParameter objects that named the conditions supply the values. ADO.NET
          ' lets a parameter belong to only one command's collection, so each call needs its own
          ' parameter objects.
          cmdQuery.Parameters.AddRange(aspParams)
          Using daAdapter As New SqlDataAdapter(cmdQuery)
            dsDataSet = New clsDsPurchaseOrders
            ' Rows go into the dataset table named "PurchaseOrders". Fill creates a table of that
            ' name if the dataset does not already have one.
            daAdapter.Fill(dsDataSet, "PurchaseOrders")
          End Using
        End Using

        ' Runs only on the success path. On an exception, disposal at End Using closes the
        ' connection.
        scConnection.Close()
      End Using
    Catch thrEx As Threading.ThreadAbortException
      ' Caught before the general handler so a thread abort keeps its own type instead of being
      ' wrapped.
      Throw
    Catch ex As Exception
      ' Wraps every other failure, including the parameter-name checks above. The original
      ' exception is kept as InnerException, and its message is appended after the table name.
      Throw New ApplicationException("clsDbPurchaseOrders.GetRecord: Error retrieving data from table ""PurchaseOrders"": " & ex.Message, ex)
    End Try

    Return dsDataSet
  End Function

  ''' <summary>
  ''' Works like GetRecord, except that parameters whose value is a String are compared with LIKE,
  ''' so the caller's value acts as a pattern.
  ''' </summary>
  Friend Shared Function GetRecordLike(ParamArray aspParams() As SqlParameter) As clsDsPurchaseOrders

    Dim dsDataSet As clsDsPurchaseOrders

    Try
      Dim aszWhere As New List(Of String)
      Dim strSQL As String = "" _
          & "SELECT" _
          & " [ID], [PurchaseOrderNo], [EntityCode], [DailyLimit], [Comment], [IsOverSpendApproved], [IsHidden], [IsActive], [DateCreated], [DateApproved]" _
          & " FROM [PurchaseOrders]"

      ' Build the WHERE clauses if provided
      For Each spCurrent As SqlParameter In aspParams
        ' Make sure the SQL parameter begins with an @
        If spCurrent.ParameterName.StartsWith("@") = False Then
          Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spCurrent.ParameterName)
        End If
        If Not Regex.IsMatch(spCurrent.ParameterName, "^@\w+$") Then
          Throw New ApplicationException("Invalid parameter name. Parameter: " & spCurrent.ParameterName)
        End If
        ' The choice depends on the runtime type of Value, not on the parameter's SqlDbType. A
        ' Nothing or DBNull value is not a String, so it gets "=", and under SQL Server's default
        ' ANSI_NULLS setting that comparison matches no rows.
        If TypeOf(spCurrent.Value) Is String Then
          ' No wildcards are added. A value "PO%" matches every PurchaseOrderNo that starts with
          ' "PO", while "PO1" without % or _ matches only that exact value.
          aszWhere.Add("[" & spCurrent.ParameterName.Trim("@"c) & "] LIKE " & spCurrent.ParameterName)
        Else
          aszWhere.Add("[" & spCurrent.ParameterName.Trim("@"c) & "] = " & spCurrent.ParameterName)
        End If
      Next

      ' Append WHERE if provided
      If aszWhere.Count > 0 Then
        strSQL &= " WHERE " & Join(aszWhere.ToArray, " AND ")
      End If

      Using scConnection As New SqlClient.SqlConnection(g_strConnectionString)
        scConnection.Open()

        Using cmdQuery As New SqlCommand(strSQL, scConnection)
          cmdQuery.Parameters.AddRange(aspParams)
          Using daAdapter As New SqlDataAdapter(cmdQuery)
            dsDataSet = New clsDsPurchaseOrders
            daAdapter.Fill(dsDataSet, "PurchaseOrders")
          End Using
        End Using

        scConnection.Close()
      End Using
    Catch thrEx As Threading.ThreadAbortException
      Throw
    Catch ex As Exception
      Throw New ApplicationException("clsDbPurchaseOrders.GetRecord: Error retrieving data from table ""PurchaseOrders"": " & ex.Message, ex)
    End Try

    Return dsDataSet
  End Function
#End Region

#Region "GetDataRow: Returns a single clsDrPurchaseOrders : clsDtPurchaseOrders : DataRow"
  ''' <summary>
  ''' Returns the first <see cref="clsDbPurchaseOrders.clsDrPurchaseOrders"/> : <see cref="clsDbPurchaseOrders.clsDtPurchaseOrders"/> : DataRow of the table
  ''' </summary>
  Friend Shared Function GetDataRow(scConnection As SqlClient.SqlConnection) As clsDrPurchaseOrders

    ' Stays Nothing when the query returns no rows, so callers must check for Nothing.
    Dim drDataRow As clsDrPurchaseOrders = Nothing

    Try
      Dim strSQL As String = "" _
          & "SELECT" _
          & " [ID], [PurchaseOrderNo], [EntityCode], [DailyLimit], [Comment], [IsOverSpendApproved], [IsHidden], [IsActive], [DateCreated], [DateApproved]" _
          & " FROM [PurchaseOrders]"

      ' Runs on the caller's connection without opening or disposing it. SqlDataAdapter.Fill opens
      ' a closed connection and closes it again afterwards, and it leaves an open connection open.
      Using cmdQuery As New SqlCommand(strSQL, scConnection)
        Using daAdapter As New SqlDataAdapter(cmdQuery)
          Using dtDataTable As New clsDtPurchaseOrders
            daAdapter.Fill(dtDataTable)

            ' The SELECT has no ORDER BY, so when the table holds several rows, the server's
            ' return order decides which one is "first".
            If dtDataTable.Rows.Count > 0 Then
              drDataRow = dtDataTable.Rows(0)
            End If
          End Using
        End Using

      End Using
    Catch thrEx As Threading.ThreadAbortException
      Throw
    Catch ex As Exception
      Throw New ApplicationException("clsDbPurchaseOrders.GetDataRow: Error retrieving data from table ""PurchaseOrders"": " & ex.Message, ex)
    End Try

    Return drDataRow
  End Function
#End Region

#Region "GetDataRow: Returns a single clsDrPurchaseOrders : clsDtPurchaseOrders : DataRow matching the parameters"
  ''' <summary>
  ''' Returns a single <see cref="clsDbPurchaseOrders.clsDrPurchaseOrders"/> : <see cref="clsDbPurchaseOrders.clsDtPurchaseOrders"/> : DataRow matching the parameters
  ''' </summary>
  Friend Shared Function GetDataRow(scConnection As SqlClient.SqlConnection, ParamArray aspParams() As SqlParameter) As clsDrPurchaseOrders

    ' Same as the parameterless overload, but only rows matching every parameter are considered.
    Dim drDataRow As clsDrPurchaseOrders = Nothing

    Try
      Dim aszWhere As New List(Of String)
      Dim strSQL As String = "" _
          & "SELECT" _
          & " [ID], [PurchaseOrderNo], [EntityCode], [DailyLimit], [Comment], [IsOverSpendApproved], [IsHidden], [IsActive], [DateCreated], [DateApproved]" _
          & " FROM [PurchaseOrders]"

      ' Build the WHERE clauses if provided
      For Each spCurrent As SqlParameter In aspParams
        ' Make sure the SQL parameter begins with an @
        If spCurrent.ParameterName.StartsWith("@") = False Then
          Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spCurrent.ParameterName)
        End If
        If Not Regex.IsMatch(spCurrent.ParameterName, "^@\w+$") Then
          Throw New ApplicationException("Invalid parameter name. Parameter: " & spCurrent.ParameterName)
        End If
        ' Same name-to-column mapping as GetRecord: "@IsActive" becomes "[IsActive] = @IsActive".
        aszWhere.Add("[" & spCurrent.ParameterName.Trim("@"c) & "] = " & spCurrent.ParameterName)
      Next

      ' Append WHERE if provided
      If aszWhere.Count > 0 Then
        strSQL &= " WHERE " & Join(aszWhere.ToArray, " AND ")
      End If

      Using cmdQuery As New SqlCommand(strSQL, scConnection)
        ' Each call needs its own parameter objects, because a parameter added here cannot also
        ' sit in another command's collection.
        cmdQuery.Parameters.AddRange(aspParams)
        Using daAdapter As New SqlDataAdapter(cmdQuery)
          Using dtDataTable As New clsDtPurchaseOrders
            daAdapter.Fill(dtDataTable)

            ' When several rows match, only the first one returned is kept, and the others are
            ' dropped silently.
            If dtDataTable.Rows.Count > 0 Then
              drDataRow = dtDataTable.Rows(0)
            End If
          End Using
        End Using

      End Using
    Catch thrEx As Threading.ThreadAbortException
      Throw
    Catch ex As Exception
      Throw New ApplicationException("clsDbPurchaseOrders.GetDataRow: Error retrieving data from table ""PurchaseOrders"": " & ex.Message, ex)
    End Try

    Return drDataRow
  End Function

  Friend Shared Function GetDataRowLike(scConnection As SqlClient.SqlConnection, ParamArray aspParams() As SqlParameter) As clsDrPurchaseOrders

    Dim drDataRow As clsDrPurchaseOrders = Nothing

    Try
      Dim aszWhere As New List(Of String)
      Dim strSQL As String = "" _
          & "SELECT" _
          & " [ID], [PurchaseOrderNo], [EntityCode], [DailyLimit], [Comment], [IsOverSpendApproved], [IsHidden], [IsActive], [DateCreated], [DateApproved]" _
          & " FROM [PurchaseOrders]"

      ' Build the WHERE clauses if provided
      For Each spCurrent As SqlParameter In aspParams
        ' Make sure the SQL parameter begins with an @
        If spCurrent.ParameterName.StartsWith("@") = False Then
          Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spCurrent.ParameterName)
        End If
        If Not Regex.IsMatch(spCurrent.ParameterName, "^@\w+$") Then
          Throw New ApplicationException("Invalid parameter name. Parameter: " & spCurrent.ParameterName)
        End If
        ' Non-string values such as a Guid, Boolean or Decimal still use =, so the Like and exact
        ' filters can be mixed in one call.
        If TypeOf(spCurrent.Value) Is String Then
          aszWhere.Add("[" & spCurrent.ParameterName.Trim("@"c) & "] LIKE " & spCurrent.ParameterName)
        Else
          aszWhere.Add("[" & spCurrent.ParameterName.Trim("@"c) & "] = " & spCurrent.ParameterName)
        End If
      Next

      ' Append WHERE if provided
      If aszWhere.Count > 0 Then
        strSQL &= " WHERE " & Join(aszWhere.ToArray, " AND ")
      End If

      Using cmdQuery As New SqlCommand(strSQL, scConnection)
        cmdQuery.Parameters.AddRange(aspParams)
        Using daAdapter As New SqlDataAdapter(cmdQuery)
          Using dtDataTable As New clsDtPurchaseOrders
            daAdapter.Fill(dtDataTable)

            If dtDataTable.Rows.Count > 0 Then
              drDataRow = dtDataTable.Rows(0)
            End If
          End Using
        End Using

      End Using
    Catch thrEx As Threading.ThreadAbortException
      Throw
    Catch ex As Exception
      Throw New ApplicationException("clsDbPurchaseOrders.GetDataRow: Error retrieving data from table ""PurchaseOrders"": " & ex.Message, ex)
    End Try

    Return drDataRow
  End Function

  ''' <summary>
  ''' A call with one Guid argument resolves to this overload instead of the ParamArray one, because
  ''' a Guid is not a SqlParameter.
  ''' </summary>
  Friend Shared Function GetDataRow(scConnection As SqlClient.SqlConnection, guidID As System.Guid) As clsDrPurchaseOrders

    Dim drDataRow As clsDrPurchaseOrders = Nothing

    Try
      Dim strSQL As String = "" _
          & "SELECT" _
          & " [ID], [PurchaseOrderNo], [EntityCode], [DailyLimit], [Comment], [IsOverSpendApproved], [IsHidden], [IsActive], [DateCreated], [DateApproved]" _
          & " FROM [PurchaseOrders]" _
          & " WHERE [ID] = @ID"

      Using cmdQuery As New SqlCommand(strSQL, scConnection)
        ' AddWithValue infers the parameter type from the Guid, so it is sent as a
        ' uniqueidentifier value.
        cmdQuery.Parameters.AddWithValue("@ID", guidID)

        Using daAdapter As New SqlDataAdapter(cmdQuery)
          Using dtDataTable As New clsDtPurchaseOrders
            daAdapter.Fill(dtDataTable)

            ' If no row has this ID, the result stays Nothing.
            If dtDataTable.Rows.Count > 0 Then
              drDataRow = dtDataTable.Rows(0)
            End If
          End Using
        End Using

      End Using
    Catch thrEx As Threading.ThreadAbortException
      Throw
    Catch ex As Exception
      Throw New ApplicationException("clsDbPurchaseOrders.GetDataRow: Error retrieving data from table ""PurchaseOrders"": " & ex.Message, ex)
    End Try

    Return drDataRow
  End Function
#End Region

#Region "GetDataTable: Returns a clsDsPurchaseOrders : clsDtPurchaseOrders DataTable"
  ''' <summary>
  ''' Returns a <see cref="clsDsPurchaseOrders"/> : <see cref="clsDbPurchaseOrders.clsDtPurchaseOrders"/> DataTable
  ''' </summary>
  Friend Shared Function GetDataTable(scConnection As SqlClient.SqlConnection) As clsDtPurchaseOrders

    ' Created inside the Try and returned undisposed, so the caller owns the table.
    Dim dtDataTable As clsDtPurchaseOrders

    Try
      Dim strSQL As String = "" _
          & "SELECT" _
          & " [ID], [PurchaseOrderNo], [EntityCode], [DailyLimit], [Comment], [IsOverSpendApproved], [IsHidden], [IsActive], [DateCreated], [DateApproved]" _
          & " FROM [PurchaseOrders]"

      Using cmdQuery As New SqlCommand(strSQL, scConnection)
        Using daAdapter As New SqlDataAdapter(cmdQuery)
          dtDataTable = New clsDtPurchaseOrders
          daAdapter.Fill(dtDataTable)
        End Using
      End Using
    Catch thrEx As Threading.ThreadAbortException
      Throw
    Catch ex As Exception
      Throw New ApplicationException("clsDbPurchaseOrders.GetDataTable: Error retrieving data from table ""PurchaseOrders"": " & ex.Message, ex)
    End Try

    Return dtDataTable
  End Function

  ''' <summary>
  ''' strOrderBy comes first to match the overloads that take a ParamArray, since VB requires the
  ''' ParamArray to be the last parameter.
  ''' </summary>
  Friend Shared Function GetDataTableSort(ByVal strOrderBy As String, scConnection As SqlClient.SqlConnection) As clsDtPurchaseOrders

    Dim dtDataTable As clsDtPurchaseOrders

    Try
      ' SafeOrderBy runs while the string is built, so a rejected list throws before any command
      ' is created. That throw is wrapped by the catch below.
      Dim strSQL As String = "" _
          & "SELECT" _
          & " [ID], [PurchaseOrderNo], [EntityCode], [DailyLimit], [Comment], [IsOverSpendApproved], [IsHidden], [IsActive], [DateCreated], [DateApproved]" _
          & " FROM [PurchaseOrders]" _
          & " ORDER BY " & SafeOrderBy(strOrderBy)

      Using cmdQuery As New SqlCommand(strSQL, scConnection)
        Using daAdapter As New SqlDataAdapter(cmdQuery)
          dtDataTable = New clsDtPurchaseOrders
          daAdapter.Fill(dtDataTable)
        End Using
      End Using
    Catch thrEx As Threading.ThreadAbortException
      Throw
    Catch ex As Exception
      Throw New ApplicationException("clsDbPurchaseOrders.GetDataTable: Error retrieving data from table ""PurchaseOrders"": " & ex.Message, ex)
    End Try

    Return dtDataTable
  End Function

  ''' <summary>
  ''' With no parameters the WHERE clause is left out, and the result is the same as
  ''' GetDataTable(scConnection).
  ''' </summary>
  Friend Shared Function GetDataTable(scConnection As SqlClient.SqlConnection, ParamArray aspParams() As SqlParameter) As clsDtPurchaseOrders

    Dim dtDataTable As clsDtPurchaseOrders

    Try
      Dim aszWhere As New List(Of String)
      Dim strSQL As String = "" _
          & "SELECT" _
          & " [ID], [PurchaseOrderNo], [EntityCode], [DailyLimit], [Comment], [IsOverSpendApproved], [IsHidden], [IsActive], [DateCreated], [DateApproved]" _
          & " FROM [PurchaseOrders]"

      ' Build the WHERE clauses if provided
      For Each spCurrent As SqlParameter In aspParams
        ' Make sure the SQL parameter begins with an @
        If spCurrent.ParameterName.StartsWith("@") = False Then
          Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spCurrent.ParameterName)
        End If
        If Not Regex.IsMatch(spCurrent.ParameterName, "^@\w+$") Then
          Throw New ApplicationException("Invalid parameter name. Parameter: " & spCurrent.ParameterName)
        End If
        aszWhere.Add("[" & spCurrent.ParameterName.Trim("@"c) & "] = " & spCurrent.ParameterName)
      Next

      ' Append WHERE if provided
      If aszWhere.Count > 0 Then
        strSQL &= " WHERE " & Join(aszWhere.ToArray, " AND ")
      End If

      ' The conditions refer to these parameters by name, so their names must stay exactly as they
      ' were validated above.
      Using cmdQuery As New SqlCommand(strSQL, scConnection)
        cmdQuery.Parameters.AddRange(aspParams)
        Using daAdapter As New SqlDataAdapter(cmdQuery)
          dtDataTable = New clsDtPurchaseOrders
          daAdapter.Fill(dtDataTable)
        End Using
      End Using
    Catch thrEx As Threading.ThreadAbortException
      Throw
    Catch ex As Exception
      Throw New ApplicationException("clsDbPurchaseOrders.GetDataTable: Error retrieving data from table ""PurchaseOrders"": " & ex.Message, ex)
    End Try

    Return dtDataTable
  End Function

  ''' <summary>
  ''' Combines the equality filter with a validated ORDER BY list, such as "[DateCreated] DESC".
  ''' </summary>
  Friend Shared Function GetDataTableSort(ByVal strOrderBy As String, scConnection As SqlClient.SqlConnection, ParamArray aspParams() As SqlParameter) As clsDtPurchaseOrders

    Dim dtDataTable As clsDtPurchaseOrders

    Try
      Dim aszWhere As New List(Of String)
      Dim strSQL As String = "" _
          & "SELECT" _
          & " [ID], [PurchaseOrderNo], [EntityCode], [DailyLimit], [Comment], [IsOverSpendApproved], [IsHidden], [IsActive], [DateCreated], [DateApproved]" _
          & " FROM [PurchaseOrders]"

      ' Build the WHERE clauses if provided
      For Each spCurrent As SqlParameter In aspParams
        ' Make sure the SQL parameter begins with an @
        If spCurrent.ParameterName.StartsWith("@") = False Then
          Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spCurrent.ParameterName)
        End If
        If Not Regex.IsMatch(spCurrent.ParameterName, "^@\w+$") Then
          Throw New ApplicationException("Invalid parameter name. Parameter: " & spCurrent.ParameterName)
        End If
        aszWhere.Add("[" & spCurrent.ParameterName.Trim("@"c) & "] = " & spCurrent.ParameterName)
      Next

      ' Append WHERE if provided
      If aszWhere.Count > 0 Then
        ' WHERE must be appended before ORDER BY, because SQL Server requires that clause order.
        strSQL &= " WHERE " & Join(aszWhere.ToArray, " AND ")
      End If

      ' Append ORDER BY
      strSQL &= " ORDER BY " & SafeOrderBy(strOrderBy)

      Using cmdQuery As New SqlCommand(strSQL, scConnection)
        cmdQuery.Parameters.AddRange(aspParams)
        Using daAdapter As New SqlDataAdapter(cmdQuery)
          dtDataTable = New clsDtPurchaseOrders
          daAdapter.Fill(dtDataTable)
        End Using
      End Using
    Catch thrEx As Threading.ThreadAbortException
      Throw
    Catch ex As Exception
      Throw New ApplicationException("clsDbPurchaseOrders.GetDataTable: Error retrieving data from table ""PurchaseOrders"": " & ex.Message, ex)
    End Try

    Return dtDataTable
  End Function

  ''' <summary>
  ''' Returns every matching row instead of only the first. Strings are compared with LIKE, and
  ''' other values with =.
  ''' </summary>
  Friend Shared Function GetDataTableLike(scConnection As SqlClient.SqlConnection, ParamArray aspParams() As SqlParameter) As clsDtPurchaseOrders

    Dim dtDataTable As clsDtPurchaseOrders

    Try
      Dim aszWhere As New List(Of String)
      Dim strSQL As String = "" _
          & "SELECT" _
          & " [ID], [PurchaseOrderNo], [EntityCode], [DailyLimit], [Comment], [IsOverSpendApproved], [IsHidden], [IsActive], [DateCreated], [DateApproved]" _
          & " FROM [PurchaseOrders]"

      ' Build the WHERE clauses if provided
      For Each spCurrent As SqlParameter In aspParams
        ' Make sure the SQL parameter begins with an @
        If spCurrent.ParameterName.StartsWith("@") = False Then
          Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spCurrent.ParameterName)
        End If
        If Not Regex.IsMatch(spCurrent.ParameterName, "^@\w+$") Then
          Throw New ApplicationException("Invalid parameter name. Parameter: " & spCurrent.ParameterName)
        End If
        ' Checked per parameter, so one call can mix patterns and exact matches:
        ' "@PurchaseOrderNo" = "PO%" together with "@IsActive" = True.
        If TypeOf(spCurrent.Value) Is String Then
          aszWhere.Add("[" & spCurrent.ParameterName.Trim("@"c) & "] LIKE " & spCurrent.ParameterName)
        Else
          aszWhere.Add("[" & spCurrent.ParameterName.Trim("@"c) & "] = " & spCurrent.ParameterName)
        End If
      Next

      ' Append WHERE if provided
      If aszWhere.Count > 0 Then
        strSQL &= " WHERE " & Join(aszWhere.ToArray, " AND ")
      End If

      Using cmdQuery As New SqlCommand(strSQL, scConnection)
        cmdQuery.Parameters.AddRange(aspParams)
        Using daAdapter As New SqlDataAdapter(cmdQuery)
          dtDataTable = New clsDtPurchaseOrders
          daAdapter.Fill(dtDataTable)
        End Using
      End Using
    Catch thrEx As Threading.ThreadAbortException
      Throw
    Catch ex As Exception
      Throw New ApplicationException("clsDbPurchaseOrders.GetDataTable: Error retrieving data from table ""PurchaseOrders"": " & ex.Message, ex)
    End Try

    Return dtDataTable
  End Function

  ''' <summary>
  ''' Same filter as GetDataTableLike, followed by the ORDER BY list, which is checked only after
  ''' all parameter names have passed.
  ''' </summary>
  Friend Shared Function GetDataTableLikeSort(ByVal strOrderBy As String, scConnection As SqlClient.SqlConnection, ParamArray aspParams() As SqlParameter) As clsDtPurchaseOrders

    Dim dtDataTable As clsDtPurchaseOrders

    Try
      Dim aszWhere As New List(Of String)
      Dim strSQL As String = "" _
          & "SELECT" _
          & " [ID], [PurchaseOrderNo], [EntityCode], [DailyLimit], [Comment], [IsOverSpendApproved], [IsHidden], [IsActive], [DateCreated], [DateApproved]" _
          & " FROM [PurchaseOrders]"

      ' Build the WHERE clauses if provided
      For Each spCurrent As SqlParameter In aspParams
        ' Make sure the SQL parameter begins with an @
        If spCurrent.ParameterName.StartsWith("@") = False Then
          Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spCurrent.ParameterName)
        End If
        If Not Regex.IsMatch(spCurrent.ParameterName, "^@\w+$") Then
          Throw New ApplicationException("Invalid parameter name. Parameter: " & spCurrent.ParameterName)
        End If
        If TypeOf(spCurrent.Value) Is String Then
          aszWhere.Add("[" & spCurrent.ParameterName.Trim("@"c) & "] LIKE " & spCurrent.ParameterName)
        Else
          aszWhere.Add("[" & spCurrent.ParameterName.Trim("@"c) & "] = " & spCurrent.ParameterName)
        End If
      Next

      ' Append WHERE if provided
      If aszWhere.Count > 0 Then
        strSQL &= " WHERE " & Join(aszWhere.ToArray, " AND ")
      End If

      ' Append ORDER BY
      strSQL &= " ORDER BY " & SafeOrderBy(strOrderBy)

      Using cmdQuery As New SqlCommand(strSQL, scConnection)
        cmdQuery.Parameters.AddRange(aspParams)
        Using daAdapter As New SqlDataAdapter(cmdQuery)
          dtDataTable = New clsDtPurchaseOrders
          daAdapter.Fill(dtDataTable)
        End Using
      End Using
    Catch thrEx As Threading.ThreadAbortException
      Throw
    Catch ex As Exception
      Throw New ApplicationException("clsDbPurchaseOrders.GetDataTable: Error retrieving data from table ""PurchaseOrders"": " & ex.Message, ex)
    End Try

    Return dtDataTable
  End Function

  ''' <summary>
  ''' Returns a table rather than a row, so an ID that is not found gives an empty table instead of
  ''' Nothing.
  ''' </summary>
  Friend Shared Function GetDataTable(scConnection As SqlClient.SqlConnection, guidID As System.Guid) As clsDtPurchaseOrders

    Dim dtDataTable As clsDtPurchaseOrders

    Try
      Dim strSQL As String = "" _
          & "SELECT" _
          & " [ID], [PurchaseOrderNo], [EntityCode], [DailyLimit], [Comment], [IsOverSpendApproved], [IsHidden], [IsActive], [DateCreated], [DateApproved]" _
          & " FROM [PurchaseOrders]" _
          & " WHERE [ID] = @ID"

      Using cmdQuery As New SqlCommand(strSQL, scConnection)
        cmdQuery.Parameters.AddWithValue("@ID", guidID)
        Using daAdapter As New SqlDataAdapter(cmdQuery)
          dtDataTable = New clsDtPurchaseOrders
          daAdapter.Fill(dtDataTable)
        End Using
      End Using
    Catch thrEx As Threading.ThreadAbortException
      Throw
    Catch ex As Exception
      Throw New ApplicationException("clsDbPurchaseOrders.GetDataTable: Error retrieving data from table ""PurchaseOrders"": " & ex.Message, ex)
    End Try

    Return dtDataTable
  End Function

  ''' <summary>
  ''' Orders the rows that match the given ID. The ORDER BY list is checked by SafeOrderBy before
  ''' the query runs.
  ''' </summary>
  Friend Shared Function GetDataTableSort(ByVal strOrderBy As String, scConnection As SqlClient.SqlConnection, guidID As System.Guid) As clsDtPurchaseOrders

    Dim dtDataTable As clsDtPurchaseOrders

    Try
      ' The WHERE on [ID] comes before the ORDER BY, as SQL Server requires.
      Dim strSQL As String = "" _
          & "SELECT" _
          & " [ID], [PurchaseOrderNo], [EntityCode], [DailyLimit], [Comment], [IsOverSpendApproved], [IsHidden], [IsActive], [DateCreated], [DateApproved]" _
          & " FROM [PurchaseOrders]" _
          & " WHERE [ID] = @ID" _
          & " ORDER BY " & SafeOrderBy(strOrderBy)

      Using cmdQuery As New SqlCommand(strSQL, scConnection)
        cmdQuery.Parameters.AddWithValue("@ID", guidID)
        Using daAdapter As New SqlDataAdapter(cmdQuery)
          dtDataTable = New clsDtPurchaseOrders
          daAdapter.Fill(dtDataTable)
        End Using
      End Using
    Catch thrEx As Threading.ThreadAbortException
      Throw
    Catch ex As Exception
      Throw New ApplicationException("clsDbPurchaseOrders.GetDataTable: Error retrieving data from table ""PurchaseOrders"": " & ex.Message, ex)
    End Try

    Return dtDataTable
  End Function
#End Region

#Region "GetDataSet: Returns a clsDsPurchaseOrders DataSet"
  ''' <summary>
  ''' Returns a <see cref="clsDsPurchaseOrders"/> DataSet
  ''' </summary>
  Friend Shared Function GetDataSet(scConnection As SqlClient.SqlConnection) As clsDsPurchaseOrders

    ' Returned to the caller undisposed. The typed dataset is created only after the command and
    ' adapter exist.
    Dim dsDataSet As clsDsPurchaseOrders

    Try
      Dim strSQL As String = "" _
          & "SELECT" _
          & " [ID], [PurchaseOrderNo], [EntityCode], [DailyLimit], [Comment], [IsOverSpendApproved], [IsHidden], [IsActive], [DateCreated], [DateApproved]" _
          & " FROM [PurchaseOrders]"

      Using cmdQuery As New SqlCommand(strSQL, scConnection)
        Using daAdapter As New SqlDataAdapter(cmdQuery)
          dsDataSet = New clsDsPurchaseOrders()
          ' The table name "PurchaseOrders" is passed explicitly, so the rows land in the dataset
          ' table of that name rather than a default name.
          daAdapter.Fill(dsDataSet, "PurchaseOrders")
        End Using
      End Using
    Catch thrEx As Threading.ThreadAbortException
      Throw
    Catch ex As Exception
      Throw New ApplicationException("clsDbPurchaseOrders.GetDataSet: Error retrieving data from table ""PurchaseOrders"": " & ex.Message, ex)
    End Try

    Return dsDataSet
  End Function

  ''' <summary>
  ''' Like GetDataSet, but the rows arrive in the order given by strOrderBy after it passes
  ''' SafeOrderBy.
  ''' </summary>
  Friend Shared Function GetDataSetSort(ByVal strOrderBy As String, scConnection As SqlClient.SqlConnection) As clsDsPurchaseOrders

    Dim dsDataSet As clsDsPurchaseOrders

    Try
      Dim strSQL As String = "" _
          & "SELECT" _
          & " [ID], [PurchaseOrderNo], [EntityCode], [DailyLimit], [Comment], [IsOverSpendApproved], [IsHidden], [IsActive], [DateCreated], [DateApproved]" _
          & " FROM [PurchaseOrders]" _
          & " ORDER BY " & SafeOrderBy(strOrderBy)

      Using cmdQuery As New SqlCommand(strSQL, scConnection)
        Using daAdapter As New SqlDataAdapter(cmdQuery)
          dsDataSet = New clsDsPurchaseOrders()
          daAdapter.Fill(dsDataSet, "PurchaseOrders")
        End Using
      End Using
    Catch thrEx As Threading.ThreadAbortException
      Throw
    Catch ex As Exception
      Throw New ApplicationException("clsDbPurchaseOrders.GetDataSet: Error retrieving data from table ""PurchaseOrders"": " & ex.Message, ex)
    End Try

    Return dsDataSet
  End Function
#End Region

#End Region

  ''' <summary>
  ''' Allows only column names, brackets, dots, commas and sort keywords in an ORDER BY list
  ''' </summary>
  Private Shared Function SafeOrderBy(strOrderBy As String) As String
    ' Each comma-separated item must be one column name, plain or in square brackets, optionally
    ' dotted, followed by at most ASC or DESC.
    ' "[DateCreated] DESC, PurchaseOrderNo" passes; quotes, semicolons, parentheses, dashes and
    ' further words fail, so no expression, function call, comment or statement can be added.
    ' Digits are word characters, so a column ordinal such as "2" also passes. Nothing skips the
    ' check.
    If strOrderBy IsNot Nothing AndAlso Not clsMethods.IsColumnSortList(strOrderBy, False) Then
      ' Every caller invokes this inside its own Try, so this exception reaches the caller
      ' wrapped, with the calling method's prefix added to the message.
      Throw New ApplicationException("Invalid ORDER BY clause: " & strOrderBy)
    End If
    ' The string is returned unchanged, and callers append it to the SQL text as is.
    Return strOrderBy
  End Function

End Class
