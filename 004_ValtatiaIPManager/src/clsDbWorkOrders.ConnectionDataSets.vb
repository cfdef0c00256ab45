Imports System.Data.SqlClient
Imports System.Text.RegularExpressions


Partial Friend NotInheritable Class clsDbWorkOrders

#Region " ValidOrderBy(String) As String "

  '''--------------------------------------------------------------------------------
  ''' <summary>
  ''' Returns the Order By clause if it only lists columns, each optionally
  ''' followed by ASC or DESC.
  ''' </summary>
  ''' <param name="strOrderBy">Order By clause, for example: "DateCreated DESC, Name ASC"</param>
  '''--------------------------------------------------------------------------------
  Private Shared Function ValidOrderBy(ByVal strOrderBy As String) As String
    ' Nothing, or a clause of only whitespace, skips the pattern check and is returned unchanged.
    ' Any other clause must be one or more comma-separated names made only of letters, digits,
    ' underscores, brackets and dots. Each name may be followed by ASC or DESC in any case. For
    ' example, "DateCreated DESC, [WorkOrders].[BayName]" passes. A clause holding a semicolon,
    ' quote, parenthesis, dash or function call fails as a whole.
    If strOrderBy IsNot Nothing AndAlso strOrderBy.Trim.Length > 0 AndAlso _
      Not Regex.IsMatch(strOrderBy, _
        "^\s*[\w\[\]\.]+(\s+(ASC|DESC))?\s*(,\s*[\w\[\]\.]+(\s+(ASC|DESC))?\s*)*$", _
        RegexOptions.IgnoreCase) Then
      ' The message carries the rejected clause. Every caller builds its SQL inside its own Try,
      ' so this exception reaches the caller wrapped in that method's ApplicationException, with
      ' this one as InnerException.
      Throw New ApplicationException("Invalid Order By clause: " & strOrderBy)
    End If
    ' The clause is returned untrimmed. Surrounding spaces are harmless after " ORDER BY ".
    Return strOrderBy
  End Function

#End Region

#Region " GetDataTableLike(SqlConnection, ParamArray SqlParameter) As clsDtWorkOrders "

  '''--------------------------------------------------------------------------------
  ''' <summary>
  ''' Returns a data table from table [WorkOrders]
  '''   including columns [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded] and [DateExported].
  ''' </summary>
  ''' <param name="scConnection">Connection to SQL Server</param>
  ''' <param name="aspParams">Array of SQL parameters to filter table</param>
  ''' <remarks>
  ''' If the value of any parameter is String then the criteria for
  ''' the field is met if it starts with the value.
  ''' </remarks>
  '''--------------------------------------------------------------------------------
  Friend Shared Function GetDataTableLike( _
    ByVal scConnection As SqlConnection, _
    ByVal ParamArray aspParams As SqlParameter()) As clsDbWorkOrders.clsDtWorkOrders

    Try

      ' Compose SQL command
      Dim strSql As String = _
        "SELECT [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded], [DateExported]" & _
        " FROM [WorkOrders]"

      Dim aWhere As New List(Of String)
      Dim sp As SqlParameter
      ' Calling with no parameters passes an empty array, so the loop does nothing. An explicit
      ' Nothing array fails here and comes back wrapped as an ApplicationException.
      For Each sp In aspParams
        ' Each parameter name doubles as the column name. The '@' marks the SQL variable, and Trim
        ' removes it, from either end, to form the bracketed column. "@BayName" therefore filters
        ' [BayName], so names must match column names apart from the prefix. A name without a
        ' leading '@' is rejected before any SQL runs.
        If Not sp.ParameterName.StartsWith("@") Then
          Throw New ApplicationException( _
            "Parameter name missing leading '@'. Parameter: " & sp.ParameterName)
        End If
        ' String values get LIKE. Every other value gets =, including Integer, Boolean, Guid,
        ' Date, DBNull and a Value of Nothing. A DBNull value yields "= NULL", which under SQL
        ' Server's default ANSI_NULLS setting matches no rows.
        If TypeOf sp.Value Is String Then
          ' The string is used as the LIKE pattern exactly as given, and nothing here appends '%'.
          ' A prefix match needs the caller to supply the wildcard, for example "WO12%". Without a
          ' wildcard the test behaves like equality, except that any '_', '%' or '[' inside the
          ' value still acts as a wildcard.
          aWhere.Add("[" & sp.ParameterName.Trim(New Char() {"@"c}) & "] LIKE " & sp.ParameterName)
        Else
          aWhere.Add("[" & sp.ParameterName.Trim(New Char() {"@"c}) & "] = " & sp.ParameterName)
        End If
      Next sp
      If aWhere.Count > 0 Then
        ' All criteria are joined with AND, so a row must satisfy every parameter. For @BayName =
        ' "B%" and @IsActive = True the SQL ends with " WHERE [BayName] LIKE @BayName AND
        ' [IsActive] = @IsActive". With no parameters no WHERE is added and every row is returned.
        strSql &= " WHERE " & Join(aWhere.ToArray, " AND ")
      End If

      ' Database Objects
      Using cmdDb As New SqlCommand(strSql, scConnection)
        ' AddRange attaches the caller's own SqlParameter objects to this command. ADO.NET lets a
        ' parameter belong to only one collection, so passing the same instances to a later call
        ' throws ArgumentException, which comes back wrapped by the handler below. Build new
        ' parameters for each call.
        cmdDb.Parameters.AddRange(aspParams)
        Using adDb As New SqlDataAdapter(cmdDb)
          ' Create and fill data table
          GetDataTableLike = New clsDbWorkOrders.clsDtWorkOrders
          ' Fill opens the connection if it is closed and closes it again afterwards. An already
          ' open connection is left open. The typed table exists before filling, so its defined
          ' columns receive the values by name.
          adDb.Fill(GetDataTableLike)
        End Using
      End Using

    Catch ex As Threading.ThreadAbortException
      ' ThreadAbortException is rethrown as it is, so it is not turned into an
      ' ApplicationException. The runtime would raise it again at the end of any catch, but
      ' wrapping it first would hide its type from callers further up the stack.
      Throw

    Catch ex As Exception
      ' The original exception stays available as InnerException, and its message is also copied
      ' into the text.
      Throw New ApplicationException( _
        "clsDbWorkOrders.GetDataTable: Error retrieving data from table " & _
        """WorkOrders"": " & ex.Message, ex)
    End Try

  End Function

#End Region

#Region " GetDataTableLikeSort(String, SqlConnection, ParamArray SqlParameter) As clsDtWorkOrders "

  '''--------------------------------------------------------------------------------
  ''' <summary>
  ''' Returns a data table from table [WorkOrders]
  '''   including columns [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded] and [DateExported].
  ''' </summary>
  ''' <param name="strOrderBy">Order By clause, for example: "DateCreated DESC, Name ASC"</param>
  ''' <param name="scConnection">Connection to SQL Server</param>
  ''' <param name="aspParams">Array of SQL parameters to filter table</param>
  ''' <remarks>
  ''' If the value of any parameter is String then the criteria for
  ''' the field is met if it starts with the value.
  ''' </remarks>
  '''--------------------------------------------------------------------------------
  Friend Shared Function GetDataTableLikeSort( _
    ByVal strOrderBy As String, _
    ByVal scConnection As SqlConnection, _
    ByVal ParamArray aspParams As SqlParameter()) As clsDbWorkOrders.clsDtWorkOrders

    ' This matches GetDataTableLike except for the checked ORDER BY appended after the WHERE.
    Try

      ' Compose SQL command
      Dim strSql As String = _
        "SELECT [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded], [DateExported]" & _
        " FROM [WorkOrders]"

      Dim aWhere As New List(Of String)
      Dim sp As SqlParameter
      For Each sp In aspParams
        If Not sp.ParameterName.StartsWith("@") Then
          Throw New ApplicationException( _
            "Parameter name missing leading '@'. Parameter: " & sp.ParameterName)
        End If
        If TypeOf sp.Value Is String Then
          aWhere.Add("[" & sp.ParameterName.Trim(New Char() {"@"c}) & "] LIKE " & sp.ParameterName)
        Else
          aWhere.Add("[" & sp.ParameterName.Trim(New Char() {"@"c}) & "] = " & sp.ParameterName)
        End If
      Next sp
      ' The WHERE must be complete before the ORDER BY is appended next, because SQL Server
      ' requires WHERE to come before ORDER BY.
      If aWhere.Count > 0 Then
        strSql &= " WHERE " & Join(aWhere.ToArray, " AND ")
      End If

      ' Database Objects
      strSql &= " ORDER BY " & ValidOrderBy(strOrderBy)
      ' ValidOrderBy has already run by this point, so a rejected clause never reaches the server.
      Using cmdDb As New SqlCommand(strSql, scConnection)
        cmdDb.Parameters.AddRange(aspParams)
        Using adDb As New SqlDataAdapter(cmdDb)
          ' Create and fill data table
          GetDataTableLikeSort = New clsDbWorkOrders.clsDtWorkOrders
          adDb.Fill(GetDataTableLikeSort)
        End Using
      End Using

    Catch ex As Threading.ThreadAbortException
      Throw

    Catch ex As Exception
      Throw New ApplicationException( _
        "clsDbWorkOrders.GetDataTable: Error retrieving data from table " & _
        """WorkOrders"": " & ex.Message, ex)
    End Try

  End Function

#End Region

#Region " GetDataTable(SqlConnection, Guid) As clsDtWorkOrders "

  '''--------------------------------------------------------------------------------
  ''' <summary>
  ''' Returns a data table containing the row corresponding to the primary key
  '''   from table [WorkOrders]
  '''   including columns [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded] and [DateExported].
  ''' </summary>
  ''' <param name="scConnection">Connection to SQL Server</param>
  ''' <param name="guidID">[ID], Primary Key</param>
  '''--------------------------------------------------------------------------------
  Friend Shared Function GetDataTable( _
    ByVal scConnection As SqlConnection, _
    ByVal guidID As Guid) As clsDbWorkOrders.clsDtWorkOrders

    Try

      ' Compose SQL command
      Dim strSql As String = _
        "SELECT [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded], [DateExported]" & _
        " FROM [WorkOrders] WHERE [ID] = @ID"

      ' Database Objects
      Using cmdDb As New SqlCommand(strSql, scConnection)
        ' AddWithValue takes the type from the Guid, so @ID is sent as uniqueidentifier.
        cmdDb.Parameters.AddWithValue("@ID", guidID)
        Using adDb As New SqlDataAdapter(cmdDb)
          ' Create and fill data table
          GetDataTable = New clsDbWorkOrders.clsDtWorkOrders
          adDb.Fill(GetDataTable)
        End Using
      End Using

    Catch ex As Threading.ThreadAbortException
      Throw

    Catch ex As Exception
      Throw New ApplicationException( _
        "clsDbWorkOrders.GetDataTable: Error retrieving data from table " & _
        """WorkOrders"": " & ex.Message, ex)
    End Try

  End Function

#End Region

#Region " GetDataTableSort(String, SqlConnection, Guid) As clsDtWorkOrders "

  '''--------------------------------------------------------------------------------
  ''' <summary>
  ''' Returns a data table containing the row corresponding to the primary key
  '''   from table [WorkOrders]
  '''   including columns [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded] and [DateExported].
  ''' </summary>
  ''' <param name="strOrderBy">Order By clause, for example: "DateCreated DESC, Name ASC"</param>
  ''' <param name="scConnection">Connection to SQL Server</param>
  ''' <param name="guidID">[ID], Primary Key</param>
  '''--------------------------------------------------------------------------------
  Friend Shared Function GetDataTableSort( _
    ByVal strOrderBy As String, _
    ByVal scConnection As SqlConnection, _
    ByVal guidID As Guid) As clsDbWorkOrders.clsDtWorkOrders

    ' The ORDER BY is checked while the SQL string is built. An invalid clause fails before the
    ' command is created and is wrapped by the handler below.
    Try

      ' Compose SQL command
      Dim strSql As String = _
        "SELECT [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded], [DateExported]" & _
        " FROM [WorkOrders] WHERE [ID] = @ID" & _
        " ORDER BY " & ValidOrderBy(strOrderBy)

      ' Database Objects
      Using cmdDb As New SqlCommand(strSql, scConnection)
        cmdDb.Parameters.AddWithValue("@ID", guidID)
        Using adDb As New SqlDataAdapter(cmdDb)
          ' Create and fill data table
          GetDataTableSort = New clsDbWorkOrders.clsDtWorkOrders
          adDb.Fill(GetDataTableSort)
        End Using
      End Using

    Catch ex As Threading.ThreadAbortException
      Throw

    Catch ex As Exception
      Throw New ApplicationException( _
        "clsDbWorkOrders.GetDataTable: Error retrieving data from table " & _
        """WorkOrders"": " & ex.Message, ex)
    End Try

  End Function

#End Region

#Region " GetDataSet(SqlConnection) As clsDsWorkOrders "

  '''--------------------------------------------------------------------------------
  ''' <summary>
  ''' Returns a typed data set
  '''   from table [WorkOrders]
  '''   including columns [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded] and [DateExported].
  ''' </summary>
  ''' <param name="scConnection">Connection to SQL Server</param>
  '''--------------------------------------------------------------------------------
  Friend Shared Function GetDataSet( _
    ByVal scConnection As SqlConnection) As clsDsWorkOrders

    Try

      ' Compose SQL command
      Dim strSql As String = _
        "SELECT [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded], [DateExported]" & _
        " FROM [WorkOrders]"

      ' Database Objects
      Using cmdDb As New SqlCommand(strSql, scConnection)
        Using adDb As New SqlDataAdapter(cmdDb)
          ' Create and fill data set
          GetDataSet = New clsDsWorkOrders
          ' Filling with the source table name "WorkOrders" loads the rows into the data set's
          ' table of that name when one exists. A different name would put the rows in a separate
          ' table.
          adDb.Fill(GetDataSet, "WorkOrders")
        End Using
      End Using

    Catch ex As Threading.ThreadAbortException
      Throw

    Catch ex As Exception
      Throw New ApplicationException( _
        "clsDbWorkOrders.GetDataSet: Error retrieving data from table " & _
        """WorkOrders"": " & ex.Message, ex)
    End Try

  End Function

#End Region

#Region " GetDataSetSort(String, SqlConnection) As clsDsWorkOrders "

  '''--------------------------------------------------------------------------------
  ''' <summary>
  ''' Returns a typed data set
  '''   from table [WorkOrders]
  '''   including columns [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded] and [DateExported].
  ''' </summary>
  ''' <param name="strOrderBy">Order By clause, for example: "DateCreated DESC, Name ASC"</param>
  ''' <param name="scConnection">Connection to SQL Server</param>
  '''--------------------------------------------------------------------------------
  Friend Shared Function GetDataSetSort( _
    ByVal strOrderBy As String, _
    ByVal scConnection As SqlConnection) As clsDsWorkOrders

    ' ValidOrderBy runs inside this Try, so its exception arrives at the caller wrapped with this
    ' method's message.
    Try

      ' Compose SQL command
      Dim strSql As String = _
        "SELECT [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded], [DateExported]" & _
        " FROM [WorkOrders]" & _
        " ORDER BY " & ValidOrderBy(strOrderBy)

      ' Database Objects
      Using cmdDb As New SqlCommand(strSql, scConnection)
        Using adDb As New SqlDataAdapter(cmdDb)
          ' Create and fill data set
          GetDataSetSort = New clsDsWorkOrders
          adDb.Fill(GetDataSetSort, "WorkOrders")
        End Using
      End Using

    Catch ex As Threading.ThreadAbortException
      Throw

    Catch ex As Exception
      Throw New ApplicationException( _
        "clsDbWorkOrders.GetDataSet: Error retrieving data from table " & _
        """WorkOrders"": " & ex.Message, ex)
    End Try

  End Function

#End Region

#Region " GetDataSet(SqlConnection, ParamArray SqlParameter) As clsDsWorkOrders "

  '''--------------------------------------------------------------------------------
  ''' <summary>
  ''' Returns a typed data set
  '''   from table [WorkOrders]
  '''   including columns [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded] and [DateExported].
  ''' </summary>
  ''' <param name="scConnection">Connection to SQL Server</param>
  ''' <param name="aspParams">Array of SQL parameters to filter table</param>
  '''--------------------------------------------------------------------------------
  Friend Shared Function GetDataSet( _
    ByVal scConnection As SqlConnection, _
    ByVal ParamArray aspParams As SqlParameter()) As clsDsWorkOrders

    Try

      ' Compose SQL command
      Dim strSql As String = _
        "SELECT [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded], [DateExported]" & _
        " FROM [WorkOrders]"

      Dim aWhere As New List(Of String)
      Dim sp As SqlParameter
      For Each sp In aspParams
        If Not sp.ParameterName.StartsWith("@") Then
          Throw New ApplicationException( _
            "Parameter name missing leading '@'. Parameter: " & sp.ParameterName)
        End If
        ' Unlike the Like overloads, every value, strings included, is compared with =. "WO12%"
        ' therefore matches only that literal text.
        aWhere.Add("[" & sp.ParameterName.Trim(New Char() {"@"c}) & "] = " & sp.ParameterName)
      Next sp
      If aWhere.Count > 0 Then
        strSql &= " WHERE " & Join(aWhere.ToArray, " AND ")
      End If

      ' Database Objects
      Using cmdDb As New SqlCommand(strSql, scConnection)
        cmdDb.Parameters.AddRange(aspParams)
        Using adDb As New SqlDataAdapter(cmdDb)
          ' Create and fill data set
          GetDataSet = New clsDsWorkOrders
          adDb.Fill(GetDataSet, "WorkOrders")
        End Using
      End Using

    Catch ex As Threading.ThreadAbortException
      Throw

    Catch ex As Exception
      Throw New ApplicationException( _
        "clsDbWorkOrders.GetDataSet: Error retrieving data from table " & _
        """WorkOrders"": " & ex.Message, ex)
    End Try

  End Function

#End Region

#Region " GetDataSetSort(String, SqlConnection, ParamArray SqlParameter) As clsDsWorkOrders "

  '''--------------------------------------------------------------------------------
  ''' <summary>
  ''' Returns a typed data set
  '''   from table [WorkOrders]
  '''   including columns [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded] and [DateExported].
  ''' </summary>
  ''' <param name="strOrderBy">Order By clause, for example: "DateCreated DESC, Name ASC"</param>
  ''' <param name="scConnection">Connection to SQL Server</param>
  ''' <param name="aspParams">Array of SQL parameters to filter table</param>
  '''--------------------------------------------------------------------------------
  Friend Shared Function GetDataSetSort( _
    ByVal strOrderBy As String, _
    ByVal scConnection As SqlConnection, _
    ByVal ParamArray aspParams As SqlParameter()) As clsDsWorkOrders

    Try

      ' Compose SQL command
      Dim strSql As String = _
        "SELECT [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded], [DateExported]" & _
        " FROM [WorkOrders]"

      Dim aWhere As New List(Of String)
      Dim sp As SqlParameter
      For Each sp In aspParams
        If Not sp.ParameterName.StartsWith("@") Then
          Throw New ApplicationException( _
            "Parameter name missing leading '@'. Parameter: " & sp.ParameterName)
        End If
        ' Exact match for every value, as in GetDataSet with parameters. Strings are not treated
        ' as patterns.
        aWhere.Add("[" & sp.ParameterName.Trim(New Char() {"@"c}) & "] = " & sp.ParameterName)
      Next sp
      If aWhere.Count > 0 Then
        strSql &= " WHERE " & Join(aWhere.ToArray, " AND ")
      End If

      ' Database Objects
      strSql &= " ORDER BY " & ValidOrderBy(strOrderBy)
      Using cmdDb As New SqlCommand(strSql, scConnection)
        cmdDb.Parameters.AddRange(aspParams)
        Using adDb As New SqlDataAdapter(cmdDb)
          ' Create and fill data set
          GetDataSetSort = New clsDsWorkOrders
          adDb.Fill(GetDataSetSort, "WorkOrders")
        End Using
      End Using

    Catch ex As Threading.ThreadAbortException
      Throw

    Catch ex As Exception
      Throw New ApplicationException( _
        "clsDbWorkOrders.GetDataSet: Error retrieving data from table " & _
        """WorkOrders"": " & ex.Message, ex)
    End Try

  End Function

#End Region

#Region " GetDataSetLike(SqlConnection, ParamArray SqlParameter) As clsDsWorkOrders "

  '''--------------------------------------------------------------------------------
  ''' <summary>
  ''' Returns a typed data set
  '''   from table [WorkOrders]
  '''   including columns [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded] and [DateExported].
  ''' </summary>
  ''' <param name="scConnection">Connection to SQL Server</param>
  ''' <param name="aspParams">Array of SQL parameters to filter table</param>
  ''' <remarks>
  ''' If the value of any parameter is String then the criteria for
  ''' the field is met if it starts with the value.
  ''' </remarks>
  '''--------------------------------------------------------------------------------
  Friend Shared Function GetDataSetLike( _
    ByVal scConnection As SqlConnection, _
    ByVal ParamArray aspParams As SqlParameter()) As clsDsWorkOrders

    Try

      ' Compose SQL command
      Dim strSql As String = _
        "SELECT [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded], [DateExported]" & _
        " FROM [WorkOrders]"

      Dim aWhere As New List(Of String)
      Dim sp As SqlParameter
      For Each sp In aspParams
        If Not sp.ParameterName.StartsWith("@") Then
          Throw New ApplicationException( _
            "Parameter name missing leading '@'. Parameter: " & sp.ParameterName)
        End If
        ' Same rule as GetDataTableLike: strings get LIKE with the pattern as given, and other
        ' values get =.
        If TypeOf sp.Value Is String Then
          aWhere.Add("[" & sp.ParameterName.Trim(New Char() {"@"c}) & "] LIKE " & sp.ParameterName)
        Else
          aWhere.Add("[" & sp.ParameterName.Trim(New Char() {"@"c}) & "] = " & sp.ParameterName)
        End If
      Next sp
      If aWhere.Count > 0 Then
        strSql &= " WHERE " & Join(aWhere.ToArray, " AND ")
      End If

      ' Database Objects
      Using cmdDb As New SqlCommand(strSql, scConnection)
        cmdDb.Parameters.AddRange(aspParams)
        Using adDb As New SqlDataAdapter(cmdDb)
          ' Create and fill data set
          GetDataSetLike = New clsDsWorkOrders
          adDb.Fill(GetDataSetLike, "WorkOrders")
        End Using
      End Using

    Catch ex As Threading.ThreadAbortException
      Throw

    Catch ex As Exception
      Throw New ApplicationException( _
        "clsDbWorkOrders.GetDataSet: Error retrieving data from table " & _
        """WorkOrders"": " & ex.Message, ex)
    End Try

  End Function

#End Region

#Region " GetDataSetLikeSort(String, SqlConnection, ParamArray SqlParameter) As clsDsWorkOrders "

  '''--------------------------------------------------------------------------------
  ''' <summary>
  ''' Returns a typed data set
  '''   from table [WorkOrders]
  '''   including columns [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded] and [DateExported].
  ''' </summary>
  ''' <param name="strOrderBy">Order By clause, for example: "DateCreated DESC, Name ASC"</param>
  ''' <param name="scConnection">Connection to SQL Server</param>
  ''' <param name="aspParams">Array of SQL parameters to filter table</param>
  ''' <remarks>
  ''' If the value of any parameter is String then the criteria for
  ''' the field is met if it starts with the value.
  ''' </remarks>
  '''--------------------------------------------------------------------------------
  Friend Shared Function GetDataSetLikeSort( _
    ByVal strOrderBy As String, _
    ByVal scConnection As SqlConnection, _
    ByVal ParamArray aspParams As SqlParameter()) As clsDsWorkOrders

    Try

      ' Compose SQL command
      Dim strSql As String = _
        "SELECT [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded], [DateExported]" & _
        " FROM [WorkOrders]"

      Dim aWhere As New List(Of String)
      Dim sp As SqlParameter
      For Each sp In aspParams
        If Not sp.ParameterName.StartsWith("@") Then
          Throw New ApplicationException( _
            "Parameter name missing leading '@'. Parameter: " & sp.ParameterName)
        End If
        If TypeOf sp.Value Is String Then
          aWhere.Add("[" & sp.ParameterName.Trim(New Char() {"@"c}) & "] LIKE " & sp.ParameterName)
        Else
          aWhere.Add("[" & sp.ParameterName.Trim(New Char() {"@"c}) & "] = " & sp.ParameterName)
        End If
      Next sp
      If aWhere.Count > 0 Then
        strSql &= " WHERE " & Join(aWhere.ToArray, " AND ")
      End If

      ' Database Objects
      strSql &= " ORDER BY " & ValidOrderBy(strOrderBy)
      Using cmdDb As New SqlCommand(strSql, scConnection)
        cmdDb.Parameters.AddRange(aspParams)
        Using adDb As New SqlDataAdapter(cmdDb)
          ' Create and fill data set
          GetDataSetLikeSort = New clsDsWorkOrders
          adDb.Fill(GetDataSetLikeSort, "WorkOrders")
        End Using
      End Using

    Catch ex As Threading.ThreadAbortException
      Throw

    Catch ex As Exception
      Throw New ApplicationException( _
        "clsDbWorkOrders.GetDataSet: Error retrieving data from table " & _
        """WorkOrders"": " & ex.Message, ex)
    End Try

  End Function

#End Region

#Region " GetDataSet(SqlConnection, Guid) As clsDsWorkOrders "

  '''--------------------------------------------------------------------------------
  ''' <summary>
  ''' Returns a typed data set containing the row corresponding to the primary key
  '''   from table [WorkOrders]
  '''   including columns [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded] and [DateExported].
  ''' </summary>
  ''' <param name="scConnection">Connection to SQL Server</param>
  ''' <param name="guidID">[ID], Primary Key</param>
  '''--------------------------------------------------------------------------------
  Friend Shared Function GetDataSet( _
    ByVal scConnection As SqlConnection, _
    ByVal guidID As Guid) As clsDsWorkOrders

    Try

      ' Compose SQL command
      Dim strSql As String = _
        "SELECT [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded], [DateExported]" & _
        " FROM [WorkOrders] WHERE [ID] = @ID"

      ' Database Objects
      Using cmdDb As New SqlCommand(strSql, scConnection)
        cmdDb.Parameters.AddWithValue("@ID", guidID)
        Using adDb As New SqlDataAdapter(cmdDb)
          ' Create and fill data set
          GetDataSet = New clsDsWorkOrders
          adDb.Fill(GetDataSet, "WorkOrders")
        End Using
      End Using

    Catch ex As Threading.ThreadAbortException
      Throw

    Catch ex As Exception
      Throw New ApplicationException( _
        "clsDbWorkOrders.GetDataSet: Error retrieving data from table " & _
        """WorkOrders"": " & ex.Message, ex)
    End Try

  End Function

#End Region

#Region " GetDataSetSort(String, SqlConnection, Guid) As clsDsWorkOrders "

  '''--------------------------------------------------------------------------------
  ''' <summary>
  ''' Returns a typed data set containing the row corresponding to the primary key
  '''   from table [WorkOrders]
  '''   including columns [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded] and [DateExported].
  ''' </summary>
  ''' <param name="strOrderBy">Order By clause, for example: "DateCreated DESC, Name ASC"</param>
  ''' <param name="scConnection">Connection to SQL Server</param>
  ''' <param name="guidID">[ID], Primary Key</param>
  '''--------------------------------------------------------------------------------
  Friend Shared Function GetDataSetSort( _
    ByVal strOrderBy As String, _
    ByVal scConnection As SqlConnection, _
    ByVal guidID As Guid) As clsDsWorkOrders

    Try

      ' Compose SQL command
      Dim strSql As String = _
        "SELECT [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded], [DateExported]" & _
        " FROM [WorkOrders] WHERE [ID] = @ID" & _
        " ORDER BY " & ValidOrderBy(strOrderBy)

      ' Database Objects
      Using cmdDb As New SqlCommand(strSql, scConnection)
        cmdDb.Parameters.AddWithValue("@ID", guidID)
        Using adDb As New SqlDataAdapter(cmdDb)
          ' Create and fill data set
          GetDataSetSort = New clsDsWorkOrders
          adDb.Fill(GetDataSetSort, "WorkOrders")
        End Using
      End Using

    Catch ex As Threading.ThreadAbortException
      Throw

    Catch ex As Exception
      Throw New ApplicationException( _
        "clsDbWorkOrders.GetDataSet: Error retrieving data from table " & _
        """WorkOrders"": " & ex.Message, ex)
    End Try

  End Function

#End Region

#Region " GetRecord(SqlConnection, Guid) As clsDsWorkOrders "

  '''--------------------------------------------------------------------------------
  ''' <summary>
  ''' Returns a data set containing the row corresponding to the primary key
  '''   from table [WorkOrders]
  '''   including columns [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded] and [DateExported].
  ''' </summary>
  ''' <param name="scConnection">Connection to SQL Server</param>
  ''' <param name="guidID">[ID], Primary Key</param>
  '''--------------------------------------------------------------------------------
  Friend Shared Function GetRecord( _
    ByVal scConnection As SqlConnection, _
    ByVal guidID As Guid) As clsDsWorkOrders

    Try

      Dim strSql As String = _
        "SELECT [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded], [DateExported]" & _
        " FROM [WorkOrders]" & _
        " WHERE [ID] = @ID"

      ' Database Objects
      Using cmdDb As New SqlCommand(strSql, scConnection)
        cmdDb.Parameters.AddWithValue("@ID", guidID)
        Using adDb As New SqlDataAdapter(cmdDb)
          GetRecord = New clsDsWorkOrders
          ' An ID with no match leaves the "WorkOrders" table empty. The data set is still
          ' returned, not Nothing.
          adDb.Fill(GetRecord, "WorkOrders")
        End Using
      End Using

    Catch ex As Threading.ThreadAbortException
      Throw

    Catch ex As Exception
      Throw New ApplicationException( _
        "clsDbWorkOrders.GetRecord: Error retrieving data from table " & _
        """WorkOrders"": " & ex.Message, ex)
    End Try

  End Function

#End Region

#Region " GetRecord(SqlConnection, ParamArray SqlParameter) As clsDsWorkOrders "

  '''--------------------------------------------------------------------------------
  ''' <summary>
  ''' Returns a data set containing rows that match the SQL parameters
  '''   from table [WorkOrders]
  '''   including columns [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded] and [DateExported].
  ''' </summary>
  ''' <param name="scConnection">Connection to SQL Server</param>
  ''' <param name="aspParams">Array of SQL parameters to filter table</param>
  '''--------------------------------------------------------------------------------
  Friend Shared Function GetRecord( _
    ByVal scConnection As SqlConnection, _
    ByVal ParamArray aspParams As SqlParameter()) As clsDsWorkOrders

    Try

      ' Compose SQL command
      Dim strSql As String = _
        "SELECT [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded], [DateExported]" & _
        " FROM [WorkOrders]"

      Dim aWhere As New List(Of String)
      Dim sp As SqlParameter
      For Each sp In aspParams
        If Not sp.ParameterName.StartsWith("@") Then
          Throw New ApplicationException( _
            "Parameter name missing leading '@'. Parameter: " & sp.ParameterName)
        End If
        ' Exact match for every value. A string containing '%' or '_' is compared literally.
        aWhere.Add("[" & sp.ParameterName.Trim(New Char() {"@"c}) & "] = " & sp.ParameterName)
      Next
      If aWhere.Count > 0 Then
        strSql &= " WHERE " & Join(aWhere.ToArray, " AND ")
      End If

      ' Database Objects
      Using cmdDb As New SqlCommand(strSql, scConnection)
        cmdDb.Parameters.AddRange(aspParams)
        Using adDb As New SqlDataAdapter(cmdDb)
          ' Create and fill data set
          GetRecord = New clsDsWorkOrders
          adDb.Fill(GetRecord, "WorkOrders")
        End Using
      End Using

    Catch ex As Threading.ThreadAbortException
      Throw

    Catch ex As Exception
      Throw New ApplicationException( _
        "clsDbWorkOrders.GetRecord: Error retrieving data from table " & _
        """WorkOrders"": " & ex.Message, ex)
    End Try

  End Function

#End Region

#Region " GetRecordLike(SqlConnection, ParamArray SqlParameter) As clsDsWorkOrders "

  '''--------------------------------------------------------------------------------
  ''' <summary>
  ''' Returns a data set containing rows that partially match the SQL parameters
  '''   from table [WorkOrders]
  '''   including columns [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded] and [DateExported].
  ''' </summary>
  ''' <param name="scConnection">Connection to SQL Server</param>
  ''' <param name="aspParams">Array of SQL parameters to filter table.</param>
  ''' <remarks>
  ''' If the value of any parameter is String then the criteria for
  ''' the field is met if it starts with the value.
  ''' </remarks>
  '''--------------------------------------------------------------------------------
  Friend Shared Function GetRecordLike( _
    ByVal scConnection As SqlConnection, _
    ByVal ParamArray aspParams As SqlParameter()) As clsDsWorkOrders

    Try

      ' Compose SQL command
      Dim strSql As String = _
        "SELECT [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded], [DateExported]" & _
        " FROM [WorkOrders]"

      Dim aWhere As New List(Of String)
      Dim sp As SqlParameter
      For Each sp In aspParams
        If Not sp.ParameterName.StartsWith("@") Then
          Throw New ApplicationException( _
            "Parameter name missing leading '@'. Parameter: " & sp.ParameterName)
        End If
        ' Strings become LIKE patterns used exactly as given, and other values are compared with
        ' =.
        If TypeOf sp.Value Is String Then
          aWhere.Add("[" & sp.ParameterName.Trim(New Char() {"@"c}) & "] LIKE " & sp.ParameterName)
        Else
          aWhere.Add("[" & sp.ParameterName.Trim(New Char() {"@"c}) & "] = " & sp.ParameterName)
        End If
      Next
      If aWhere.Count > 0 Then
        strSql &= " WHERE " & Join(aWhere.ToArray, " AND ")
      End If

      ' Database Objects
      Using cmdDb As New SqlCommand(strSql, scConnection)
        cmdDb.Parameters.AddRange(aspParams)
        Using adDb As New SqlDataAdapter(cmdDb)
          ' Create and fill data set
          GetRecordLike = New clsDsWorkOrders
          adDb.Fill(GetRecordLike, "WorkOrders")
        End Using
      End Using

    Catch ex As Threading.ThreadAbortException
      Throw

    Catch ex As Exception
      Throw New ApplicationException( _
        "clsDbWorkOrders.GetRecord: Error retrieving data from table " & _
        """WorkOrders"": " & ex.Message, ex)
    End Try

  End Function

#End Region

#Region " GetDataRow(SqlConnection, SqlTransaction) As clsDrWorkOrders "

  '''--------------------------------------------------------------------------------
  ''' <summary>
  ''' Retrieves the next record in table [WorkOrders]
  '''   including columns [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded] and [DateExported].
  ''' </summary>
  ''' <param name="scConnection">Connection to SQL Server</param>
  ''' <param name="stTransaction">SQL Transaction surrounding read.</param>
  '''--------------------------------------------------------------------------------
  Friend Shared Function GetDataRow( _
    ByVal scConnection As SqlConnection, _
    ByVal stTransaction As SqlTransaction) As clsDbWorkOrders.clsDrWorkOrders

    ' Starting from Nothing means an empty table returns Nothing instead of throwing, so callers
    ' must test the result.
    GetDataRow = Nothing

    ' The command below is given stTransaction. When the connection has a pending local
    ' transaction, SqlClient requires the command to carry it, otherwise execution throws
    ' InvalidOperationException. Nothing is acceptable when no transaction is open.
    Try
      ' There is no WHERE or ORDER BY. The whole table is read into a temporary table only to
      ' return its first row. Which row comes first is the order SQL Server happens to return, and
      ' without ORDER BY that order is not guaranteed.
      Dim strSql As String = _
        "SELECT [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded], [DateExported]" & _
        " FROM [WorkOrders]"

      ' Database Objects
      Using cmdDb As New SqlCommand(strSql, scConnection, stTransaction)
        Using adDb As New SqlDataAdapter(cmdDb)
          ' Create a temporary data table
          Using dtDb As New clsDtWorkOrders
            adDb.Fill(dtDb)
            ' Rows(0) is the first row in the order the reader delivered them.
            If dtDb.Rows.Count > 0 Then
              ' The cast relies on clsDtWorkOrders creating clsDrWorkOrders rows. Otherwise
              ' DirectCast throws InvalidCastException, which comes back wrapped. The row stays
              ' attached to dtDb.
              GetDataRow = DirectCast(dtDb.Rows(0), clsDrWorkOrders)
            End If
          End Using  ' dtDb
        End Using    ' adDb
      End Using      ' cmdDb

    Catch ex As Threading.ThreadAbortException
      Throw

    Catch ex As Exception
      Throw New ApplicationException( _
        "clsDbWorkOrders.GetDataRow: Error retrieving data from table " & _
        """WorkOrders"": " & ex.Message, ex)
    End Try

  End Function

#End Region

End Class
