' Reads rows of the PurchaseOrders table through ADO.NET into the class's typed dataset, table and
' row types. Every reader builds the same ten-column SELECT. It can narrow that SELECT with a
' WHERE clause built from the names of the SqlParameter objects the caller passes, or with an ID
' key. It can also append an ORDER BY that GetOrderByClause checks against a fixed column list.
' The dataset readers use the connection alone, while the table and row readers also bind the
' command to a caller-supplied transaction, and any failure other than a thread abort comes back
' wrapped in an ApplicationException.
Imports System.Data
Imports System.Data.Sql
Imports System.Data.SqlClient

Partial Friend NotInheritable Class clsDbPurchaseOrders


#Region "FILL DATASET"

    ' ********************************************************************************
    '   GetDataSet()
    ''' <summary>
    ''' Summary of GetDataSet.
    ''' </summary>
    ''' <param name="aspParams">Parameters to pass to procedure.</param>
    ' ********************************************************************************
    Friend Shared Function GetDataSet(ByVal scConnection As SqlConnection, ByVal ParamArray aspParams() As SqlParameter) As clsDsPurchaseOrders
        ' Filters by equality on every supplied parameter, with the parameter name serving as the
        ' column name. A parameter named @EntityCode adds [EntityCode] = @EntityCode, two
        ' parameters are joined with AND, and with none the whole table is returned. A new dataset
        ' is created on each call, and its PurchaseOrders table holds every matching row.
        Try
            Dim strSELECT As String
            Dim dsPurchaseOrders As clsDsPurchaseOrders
  
            Dim lstWHERE As New List(Of String)
            Dim spParam As SqlParameter

            ' Begin with base SELECT statement
            strSELECT = _
"SELECT " & _
    "[ID], " & _
    "[PurchaseOrderNo], " & _
    "[EntityCode], " & _
    "[DailyLimit], " & _
    "[Comment], " & _
    "[IsOverSpendApproved], " & _
    "[IsHidden], " & _
    "[IsActive], " & _
    "[DateCreated], " & _
    "[DateApproved] " & _
"FROM [PurchaseOrders]"

            ' Add WHERE clause to SELECT statement
            For Each spParam In aspParams
                ' A name without the leading '@' is rejected before any SQL runs. Because this
                ' throw sits inside the Try, the caller receives it as the inner exception of the
                ' wrapping ApplicationException further down.
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. " & _
                     "Parameter: " & spParam.ParameterName)
                End If

                ' Trim strips '@' from both ends of the name, so @DailyLimit yields the column
                ' [DailyLimit]. The name goes into the SQL text as it stands, so it has to be one
                ' of the table's column names or the server rejects the statement.
                lstWHERE.Add("[" & spParam.ParameterName.Trim("@") & "] = " & _
                 spParam.ParameterName)
            Next

            ' WHERE is added only when at least one parameter was given, so an empty ParamArray
            ' leaves the plain SELECT of the whole table.
            If lstWHERE.Count > 0 Then
                strSELECT &= " WHERE " & Join(lstWHERE.ToArray, " AND ")
            End If

            ' Construct SqlCommand and SqlDataAdapter
            Using cmdSELECT As New SqlCommand(strSELECT, scConnection)
                ' The caller's own SqlParameter objects are attached, not copies. ADO.NET refuses
                ' to add a parameter that already belongs to another command's collection, so each
                ' call needs parameter objects not already attached elsewhere.
                cmdSELECT.Parameters.AddRange(aspParams)

                Using daPurchaseOrders As New SqlDataAdapter(cmdSELECT)

                    ' Fill dataset
                    dsPurchaseOrders = New clsDsPurchaseOrders
                    ' Fill opens the connection if it is closed and closes it again afterwards,
                    ' but leaves an already open connection open. Rows land in the dataset's table
                    ' named PurchaseOrders.
                    daPurchaseOrders.Fill(dsPurchaseOrders, "PurchaseOrders")
                End Using
            End Using

            Return dsPurchaseOrders

        Catch ex1 As Threading.ThreadAbortException
            ' A thread abort is rethrown untouched so that it is not hidden inside an
            ' ApplicationException.
            Throw

        Catch ex As Exception
            ' Every other failure, including SQL errors and the '@' check above, is wrapped with
            ' the original kept as InnerException, so callers only have to catch one exception
            ' type.
            Throw New ApplicationException( _
                "clsDbPurchaseOrders.GetDataSet: " & _
                "Error retrieving data from table ""PurchaseOrders"": " & _
                ex.Message, ex)
        End Try
    End Function

    ' ********************************************************************************
    '   GetDataSetSort()
    ''' <summary>
    ''' Summary of GetDataSetSort.
    ''' </summary>
    ''' <param name="strOrderBy">Order by clause.</param>
    ''' <param name="aspParams">Parameters to pass to procedure.</param>
    ' ********************************************************************************
    Friend Shared Function GetDataSetSort(ByVal strOrderBy As String, _
     ByVal scConnection As SqlConnection, _
     ByVal ParamArray aspParams() As SqlParameter) As clsDsPurchaseOrders
        ' Applies the same equality filter as the unsorted GetDataSet, then appends an ORDER BY
        ' built from strOrderBy. For example, @IsActive = True with strOrderBy 'datecreated desc'
        ' yields ... WHERE [IsActive] = @IsActive ORDER BY [DateCreated] DESC.
        Try
            Dim strSELECT As String
            Dim dsPurchaseOrders As clsDsPurchaseOrders

            Dim lstWHERE As New List(Of String)
            Dim spParam As SqlParameter

            ' Begin with base SELECT statement
            strSELECT = _
"SELECT " & _
    "[ID], " & _
    "[PurchaseOrderNo], " & _
    "[EntityCode], " & _
    "[DailyLimit], " & _
    "[Comment], " & _
    "[IsOverSpendApproved], " & _
    "[IsHidden], " & _
    "[IsActive], " & _
    "[DateCreated], " & _
    "[DateApproved] " & _
"FROM [PurchaseOrders]"

            ' Add WHERE clause to SELECT statement
            For Each spParam In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. " & _
                     "Parameter: " & spParam.ParameterName)
                End If

                lstWHERE.Add("[" & spParam.ParameterName.Trim("@") & "] = " & _
                 spParam.ParameterName)
            Next

            If lstWHERE.Count > 0 Then
                ' WHERE is appended before ORDER BY because T-SQL requires that clause order. The
                ' ORDER BY text comes only from GetOrderByClause, never straight from strOrderBy.
                strSELECT &= " WHERE " & Join(lstWHERE.ToArray, " AND ")
            End If

            ' Add ORDER BY clause
            strSELECT &= " ORDER BY " & GetOrderByClause(strOrderBy)

            ' Construct SqlCommand and SqlDataAdapter
            Using cmdSELECT As New SqlCommand(strSELECT, scConnection)
                ' By this point strOrderBy has already been validated; had any term failed, the
                ' exception would have left the method before a command was created.
                cmdSELECT.Parameters.AddRange(aspParams)

                Using daPurchaseOrders As New SqlDataAdapter(cmdSELECT)

                    ' Fill dataset
                    dsPurchaseOrders = New clsDsPurchaseOrders
                    ' The table receives rows in the sequence the ORDER BY fixes on the server.
                    daPurchaseOrders.Fill(dsPurchaseOrders, "PurchaseOrders")
                End Using
            End Using

            Return dsPurchaseOrders

        Catch ex1 As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException( _
                "clsDbPurchaseOrders.GetDataSet: " & _
                "Error retrieving data from table ""PurchaseOrders"": " & _
                ex.Message, ex)
        End Try
    End Function

    ' ********************************************************************************
    '   GetDataSetLike()
    ''' <summary>
    ''' Summary of GetDataSetLike.
    ''' </summary>
    ''' <param name="aspParams">Parameters to pass to procedure.</param>
    ''' <remarks>
    ''' Add wildcard characters (%) to the value of string parameters.
    ''' So string parameters compare using 'LIKE' instead of '='.
    ''' </remarks>
    ' ********************************************************************************
    Friend Shared Function GetDataSetLike(ByVal scConnection As SqlConnection, ByVal ParamArray aspParams() As SqlParameter) As clsDsPurchaseOrders
        ' Works like GetDataSet, except that a parameter whose Value is a String is compared with
        ' LIKE, so its value acts as a pattern. @PurchaseOrderNo = 'PO%' adds [PurchaseOrderNo]
        ' LIKE @PurchaseOrderNo and matches every number starting with PO. The code adds no
        ' wildcards itself.
        Try
            Dim strSELECT As String
            Dim dsPurchaseOrders As clsDsPurchaseOrders

            Dim lstWHERE As New List(Of String)
            Dim spParam As SqlParameter

            ' Begin with base SELECT statement
            strSELECT = _
"SELECT " & _
    "[ID], " & _
    "[PurchaseOrderNo], " & _
    "[EntityCode], " & _
    "[DailyLimit], " & _
    "[Comment], " & _
    "[IsOverSpendApproved], " & _
    "[IsHidden], " & _
    "[IsActive], " & _
    "[DateCreated], " & _
    "[DateApproved] " & _
"FROM [PurchaseOrders]"

            ' Add WHERE clause to SELECT statement
            For Each spParam In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. " & _
                     "Parameter: " & spParam.ParameterName)
                End If

                ' The choice rests on the runtime type of Value, not on SqlDbType. A Nothing or
                ' DBNull value, a number, a Guid or a Boolean all take the = branch.
                If TypeOf spParam.Value Is String Then
                    lstWHERE.Add("[" & spParam.ParameterName.Trim("@") & "] LIKE " & _
                     spParam.ParameterName)
                Else
                    ' Under the default ANSI_NULLS setting, = against a DBNull parameter matches
                    ' no rows, so columns holding NULL are not selected through this branch.
                    lstWHERE.Add("[" & spParam.ParameterName.Trim("@") & "] = " & _
                     spParam.ParameterName)
                End If
            Next

            If lstWHERE.Count > 0 Then
                strSELECT &= " WHERE " & Join(lstWHERE.ToArray, " AND ")
            End If

            ' Construct SqlCommand and SqlDataAdapter
            Using cmdSELECT As New SqlCommand(strSELECT, scConnection)
                cmdSELECT.Parameters.AddRange(aspParams)

                Using daPurchaseOrders As New SqlDataAdapter(cmdSELECT)

                    ' Fill dataset
                    dsPurchaseOrders = New clsDsPurchaseOrders
                    daPurchaseOrders.Fill(dsPurchaseOrders, "PurchaseOrders")
                End Using
            End Using

            Return dsPurchaseOrders

        Catch ex1 As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException( _
                "clsDbPurchaseOrders.GetDataSet: " & _
                "Error retrieving data from table ""PurchaseOrders"": " & _
                ex.Message, ex)
        End Try
    End Function

    ' ********************************************************************************
    '   GetDataSetLikeSort()
    ''' <summary>
    ''' Summary of GetDataSetLikeSort.
    ''' </summary>
    ''' <param name="strOrderBy">Order by clause.</param>
    ''' <param name="aspParams">Parameters to pass to procedure.</param>
    ''' <remarks>
    ''' Add wildcard characters (%) to the value of string parameters.
    ''' So string parameters compare using 'LIKE' instead of '='.
    ''' </remarks>
    ' ********************************************************************************
    Friend Shared Function GetDataSetLikeSort(ByVal strOrderBy As String, _
     ByVal scConnection As SqlConnection, _
     ByVal ParamArray aspParams() As SqlParameter) As clsDsPurchaseOrders
        ' Combines the LIKE filter of GetDataSetLike with the checked ORDER BY of GetDataSetSort.
        ' For example, @EntityCode = 'A%' with strOrderBy 'PurchaseOrderNo' gives ... WHERE
        ' [EntityCode] LIKE @EntityCode ORDER BY [PurchaseOrderNo].
        Try
            Dim strSELECT As String
            Dim dsPurchaseOrders As clsDsPurchaseOrders

            Dim lstWHERE As New List(Of String)
            Dim spParam As SqlParameter

            ' Begin with base SELECT statement
            strSELECT = _
"SELECT " & _
    "[ID], " & _
    "[PurchaseOrderNo], " & _
    "[EntityCode], " & _
    "[DailyLimit], " & _
    "[Comment], " & _
    "[IsOverSpendApproved], " & _
    "[IsHidden], " & _
    "[IsActive], " & _
    "[DateCreated], " & _
    "[DateApproved] " & _
"FROM [PurchaseOrders]"

            ' Add WHERE clause to SELECT statement
            For Each spParam In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. " & _
                     "Parameter: " & spParam.ParameterName)
                End If

                ' A String value with no wildcard characters still goes through LIKE and then
                ' matches only the same text. Characters such as '%' or '_' inside the value act
                ' as wildcards.
                If TypeOf spParam.Value Is String Then
                    lstWHERE.Add("[" & spParam.ParameterName.Trim("@") & "] LIKE " & _
                     spParam.ParameterName)
                Else
                    lstWHERE.Add("[" & spParam.ParameterName.Trim("@") & "] = " & _
                     spParam.ParameterName)
                End If
            Next

            If lstWHERE.Count > 0 Then
                strSELECT &= " WHERE " & Join(lstWHERE.ToArray, " AND ")
            End If

            ' Add ORDER BY clause
            strSELECT &= " ORDER BY " & GetOrderByClause(strOrderBy)

            ' Construct SqlCommand and SqlDataAdapter
            Using cmdSELECT As New SqlCommand(strSELECT, scConnection)
                cmdSELECT.Parameters.AddRange(aspParams)

                Using daPurchaseOrders As New SqlDataAdapter(cmdSELECT)

                    ' Fill dataset
                    dsPurchaseOrders = New clsDsPurchaseOrders
                    daPurchaseOrders.Fill(dsPurchaseOrders, "PurchaseOrders")
                End Using
            End Using

            Return dsPurchaseOrders

        Catch ex1 As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException( _
                "clsDbPurchaseOrders.GetDataSet: " & _
                "Error retrieving data from table ""PurchaseOrders"": " & _
                ex.Message, ex)
        End Try
    End Function

#End Region


#Region "FILL DATASET KEY"

    ' ********************************************************************************
    '   GetDataSet()
    ''' <summary>
    ''' Summary of GetDataSet.
    ''' </summary>
    ''' <param name="guidID">PK to select on.</param>
    ' ********************************************************************************
    Friend Shared Function GetDataSet(ByVal scConnection As SqlConnection, _
     ByVal guidID As Guid) As clsDsPurchaseOrders
        ' This overload is chosen by a Guid argument and selects the rows whose [ID] equals
        ' guidID. When nothing matches, the returned dataset simply holds no rows; Nothing is
        ' never returned.
        Try
            Dim strSELECT As String
            Dim dsPurchaseOrders As clsDsPurchaseOrders

            strSELECT = _
"SELECT " & _
    "[ID], " & _
    "[PurchaseOrderNo], " & _
    "[EntityCode], " & _
    "[DailyLimit], " & _
    "[Comment], " & _
    "[IsOverSpendApproved], " & _
    "[IsHidden], " & _
    "[IsActive], " & _
    "[DateCreated], " & _
    "[DateApproved] " & _
"FROM [PurchaseOrders] " & _
"WHERE [ID] = @ID"

            ' Construct SqlCommand and SqlDataAdapter
            Using cmdSELECT As New SqlCommand(strSELECT, scConnection)

                ' Limit the data returned
                cmdSELECT.Parameters.AddWithValue("@ID", guidID)

                ' @ID was added from a Guid, so AddWithValue infers uniqueidentifier as its SQL
                ' type. The caller passes no parameter objects here, so none are shared with other
                ' commands.
                Using daPurchaseOrders As New SqlDataAdapter(cmdSELECT)

                    ' Fill dataset
                    dsPurchaseOrders = New clsDsPurchaseOrders
                    daPurchaseOrders.Fill(dsPurchaseOrders, "PurchaseOrders")
                End Using
            End Using

            Return dsPurchaseOrders

        Catch ex1 As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException( _
                "clsDbPurchaseOrders.GetDataSet: " & _
                "Error retrieving data from table ""PurchaseOrders"": " & _
                ex.Message, ex)
        End Try
    End Function

    ' ********************************************************************************
    '   GetDataSetSort()
    ''' <summary>
    ''' Summary of GetDataSetSort.
    ''' </summary>
    ''' <param name="strOrderBy">Order by clause.</param>
    ''' <param name="guidID">PK to select on.</param>
    ' ********************************************************************************
    Friend Shared Function GetDataSetSort(ByVal strOrderBy As String, _
     ByVal scConnection As SqlConnection, _
     ByVal guidID As Guid) As clsDsPurchaseOrders
        ' Keyed form of GetDataSetSort: it filters on [ID] = @ID and orders those rows by
        ' strOrderBy. GetOrderByClause runs while the SQL string is built, so a bad order term
        ' throws before the command exists.
        Try
            Dim strSELECT As String
            Dim dsPurchaseOrders As clsDsPurchaseOrders

            strSELECT = _
"SELECT " & _
    "[ID], " & _
    "[PurchaseOrderNo], " & _
    "[EntityCode], " & _
    "[DailyLimit], " & _
    "[Comment], " & _
    "[IsOverSpendApproved], " & _
    "[IsHidden], " & _
    "[IsActive], " & _
    "[DateCreated], " & _
    "[DateApproved] " & _
"FROM [PurchaseOrders] " & _
"WHERE [ID] = @ID " & _
"ORDER BY " & GetOrderByClause(strOrderBy)

            ' Construct SqlCommand and SqlDataAdapter
            Using cmdSELECT As New SqlCommand(strSELECT, scConnection)

                ' Limit the data returned
                cmdSELECT.Parameters.AddWithValue("@ID", guidID)

                Using daPurchaseOrders As New SqlDataAdapter(cmdSELECT)

                    ' Fill dataset
                    dsPurchaseOrders = New clsDsPurchaseOrders
                    daPurchaseOrders.Fill(dsPurchaseOrders, "PurchaseOrders")
                End Using
            End Using

            Return dsPurchaseOrders

        Catch ex1 As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException( _
                "clsDbPurchaseOrders.GetDataSet: " & _
                "Error retrieving data from table ""PurchaseOrders"": " & _
                ex.Message, ex)
        End Try
    End Function

#End Region


#Region "FILL RECORD"

    ''' <summary>
    ''' Runs the same keyed query as the Guid overload of GetDataSet and returns a whole dataset
    ''' rather than a single row; only the method named in a wrapped error message differs.
    ''' </summary>
    Friend Shared Function GetRecord(ByVal scConnection As SqlConnection, ByVal guidID As Guid) As clsDsPurchaseOrders
        Try
            Dim strSELECT As String
            Dim dsPurchaseOrders As clsDsPurchaseOrders

            strSELECT = _
"SELECT " & _
    "[ID], " & _
    "[PurchaseOrderNo], " & _
    "[EntityCode], " & _
    "[DailyLimit], " & _
    "[Comment], " & _
    "[IsOverSpendApproved], " & _
    "[IsHidden], " & _
    "[IsActive], " & _
    "[DateCreated], " & _
    "[DateApproved] " & _
"FROM [PurchaseOrders] " & _
"WHERE [ID] = @ID"

            ' Construct SqlCommand and SqlDataAdapter
            Using cmdSELECT As New SqlCommand(strSELECT, scConnection)

                ' Limit the data returned
                cmdSELECT.Parameters.AddWithValue("@ID", guidID)

                Using daPurchaseOrders As New SqlDataAdapter(cmdSELECT)

                    ' Fill dataset
                    dsPurchaseOrders = New clsDsPurchaseOrders
                    daPurchaseOrders.Fill(dsPurchaseOrders, "PurchaseOrders")
                End Using
            End Using

            Return dsPurchaseOrders

        Catch ex1 As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException( _
                "clsDbPurchaseOrders.GetRecord: " & _
                "Error retrieving data from table ""PurchaseOrders"": " & _
                ex.Message, ex)
        End Try
    End Function


    ''' <summary>
    ''' Builds the same equality filter as the ParamArray overload of GetDataSet from the parameter
    ''' names. Nothing limits the result to one row; every match lands in the dataset's
    ''' PurchaseOrders table.
    ''' </summary>
    Friend Shared Function GetRecord(ByVal scConnection As SqlConnection, ByVal ParamArray aspParams() As SqlParameter) As clsDsPurchaseOrders
        Try
            Dim strSELECT As String
            Dim dsPurchaseOrders As clsDsPurchaseOrders
  
            Dim lstWHERE As New List(Of String)
            Dim spParam As SqlParameter

            ' Begin with base SELECT statement
            strSELECT = _
"SELECT " & _
    "[ID], " & _
    "[PurchaseOrderNo], " & _
    "[EntityCode], " & _
    "[DailyLimit], " & _
    "[Comment], " & _
    "[IsOverSpendApproved], " & _
    "[IsHidden], " & _
    "[IsActive], " & _
    "[DateCreated], " & _
    "[DateApproved] " & _
"FROM [PurchaseOrders]"

            ' Add WHERE clause to SELECT statement
            For Each spParam In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. " & _
                     "Parameter: " & spParam.ParameterName)
                End If

                lstWHERE.Add("[" & spParam.ParameterName.Trim("@") & "] = " & _
                 spParam.ParameterName)
            Next

            If lstWHERE.Count > 0 Then
                strSELECT &= " WHERE " & Join(lstWHERE.ToArray, " AND ")
            End If

            ' Construct SqlCommand and SqlDataAdapter
            Using cmdSELECT As New SqlCommand(strSELECT, scConnection)
                cmdSELECT.Parameters.AddRange(aspParams)

                Using daPurchaseOrders As New SqlDataAdapter(cmdSELECT)

                    ' Fill dataset
                    dsPurchaseOrders = New clsDsPurchaseOrders
                    daPurchaseOrders.Fill(dsPurchaseOrders, "PurchaseOrders")
                End Using
            End Using

            Return dsPurchaseOrders

        Catch ex1 As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException( _
                "clsDbPurchaseOrders.GetRecord: " & _
                "Error retrieving data from table ""PurchaseOrders"": " & _
                ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Builds the same LIKE-for-strings filter as GetDataSetLike, and every matching row is
    ''' returned in the dataset.
    ''' </summary>
    Friend Shared Function GetRecordLike(ByVal scConnection As SqlConnection, ByVal ParamArray aspParams() As SqlParameter) As clsDsPurchaseOrders
        Try
            Dim strSELECT As String
            Dim dsPurchaseOrders As clsDsPurchaseOrders
  
            Dim lstWHERE As New List(Of String)
            Dim spParam As SqlParameter

            ' Begin with base SELECT statement
            strSELECT = _
"SELECT " & _
    "[ID], " & _
    "[PurchaseOrderNo], " & _
    "[EntityCode], " & _
    "[DailyLimit], " & _
    "[Comment], " & _
    "[IsOverSpendApproved], " & _
    "[IsHidden], " & _
    "[IsActive], " & _
    "[DateCreated], " & _
    "[DateApproved] " & _
"FROM [PurchaseOrders]"

            ' Add WHERE clause to SELECT statement
            For Each spParam In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. " & _
                     "Parameter: " & spParam.ParameterName)
                End If

                If TypeOf spParam.Value Is String Then
                    lstWHERE.Add("[" & spParam.ParameterName.Trim("@") & "] LIKE " & _
                     spParam.ParameterName)
                Else
                    lstWHERE.Add("[" & spParam.ParameterName.Trim("@") & "] = " & _
                     spParam.ParameterName)
                End If
            Next

            If lstWHERE.Count > 0 Then
                strSELECT &= " WHERE " & Join(lstWHERE.ToArray, " AND ")
            End If

            ' Construct SqlCommand and SqlDataAdapter
            Using cmdSELECT As New SqlCommand(strSELECT, scConnection)
                cmdSELECT.Parameters.AddRange(aspParams)

                Using daPurchaseOrders As New SqlDataAdapter(cmdSELECT)

                    ' Fill dataset
                    dsPurchaseOrders = New clsDsPurchaseOrders
                    daPurchaseOrders.Fill(dsPurchaseOrders, "PurchaseOrders")
                End Using
            End Using

            Return dsPurchaseOrders

        Catch ex1 As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException( _
                "clsDbPurchaseOrders.GetRecord: " & _
                "Error retrieving data from table ""PurchaseOrders"": " & _
                ex.Message, ex)
        End Try
    End Function

#End Region


#Region "FILL DATAROW"

    ''' <summary>
    ''' Reads the whole table inside the given transaction and hands back only its first row, or
    ''' Nothing when the table is empty. With no ORDER BY the server decides which row comes first,
    ''' so no particular row can be relied on.
    ''' </summary>
    Friend Shared Function GetDataRow(ByVal scConnection As SqlConnection, _
     ByVal stTransaction As SqlTransaction) _
     As clsDbPurchaseOrders.clsDrPurchaseOrders
        Dim drPurchaseOrders As clsDbPurchaseOrders.clsDrPurchaseOrders
        Dim strSELECT As String

        Try
            drPurchaseOrders = Nothing
            strSELECT = _
"SELECT " & _
    "[ID], " & _
    "[PurchaseOrderNo], " & _
    "[EntityCode], " & _
    "[DailyLimit], " & _
    "[Comment], " & _
    "[IsOverSpendApproved], " & _
    "[IsHidden], " & _
    "[IsActive], " & _
    "[DateCreated], " & _
    "[DateApproved] " & _
"FROM [PurchaseOrders]"

            ' Construct SqlCommand and SqlDataAdapter
            Using cmdSELECT As New SqlCommand(strSELECT, scConnection, stTransaction)

                ' The command carries stTransaction because SqlClient refuses to run a command on
                ' a connection with a pending local transaction unless the command is enlisted in
                ' it. Nothing is accepted when there is no transaction.
                Using daPurchaseOrders As New SqlDataAdapter(cmdSELECT)

                    ' Fill datatable
                    Using dtPurchaseOrders As New clsDtPurchaseOrders()
                        ' Fill targets the typed table directly rather than a dataset, so the row
                        ' returned belongs to a standalone clsDtPurchaseOrders.
                        daPurchaseOrders.Fill(dtPurchaseOrders)
                        ' Rows(0) is read only after the count check, so an empty result yields
                        ' Nothing instead of an index error.
                        If dtPurchaseOrders.Rows.Count > 0 Then
                            drPurchaseOrders = dtPurchaseOrders.Rows(0)
                        End If
                    End Using
                End Using
            End Using

        Catch ex1 As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException( _
                "clsDbPurchaseOrders.GetDataRow: " & _
                "Error retrieving data from table ""PurchaseOrders"": " & _
                ex.Message, ex)
        End Try

        ' drPurchaseOrders was set to Nothing at the start of the Try, so this returns either that
        ' or the first row. Any failure has already left the method by throwing.
        Return drPurchaseOrders
    End Function

    ''' <summary>
    ''' Equality-filtered form: builds the same WHERE as GetDataSet from the parameter names, runs
    ''' it inside stTransaction, and returns the first matching row or Nothing. When several rows
    ''' match only one is kept, and which one is not fixed because the query has no ORDER BY.
    ''' </summary>
    Friend Shared Function GetDataRow(ByVal scConnection As SqlConnection, _
    ByVal stTransaction As SqlTransaction, ByVal ParamArray aspParams() As SqlParameter) _
    As clsDbPurchaseOrders.clsDrPurchaseOrders
        Dim drPurchaseOrders As clsDbPurchaseOrders.clsDrPurchaseOrders
        Dim strSELECT As String

        Try
            drPurchaseOrders = Nothing
            Dim lstWHERE As New List(Of String)
            Dim spParam As SqlParameter

            ' Begin with base SELECT statement
            strSELECT = _
"SELECT " & _
    "[ID], " & _
    "[PurchaseOrderNo], " & _
    "[EntityCode], " & _
    "[DailyLimit], " & _
    "[Comment], " & _
    "[IsOverSpendApproved], " & _
    "[IsHidden], " & _
    "[IsActive], " & _
    "[DateCreated], " & _
    "[DateApproved] " & _
"FROM [PurchaseOrders]"

            ' Add WHERE clause to SELECT statement
            For Each spParam In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. " & _
                     "Parameter: " & spParam.ParameterName)
                End If

                lstWHERE.Add("[" & spParam.ParameterName.Trim("@") & "] = " & _
                 spParam.ParameterName)
            Next

            If lstWHERE.Count > 0 Then
                strSELECT &= " WHERE " & Join(lstWHERE.ToArray, " AND ")
            End If

            ' Construct SqlCommand and SqlDataAdapter
            Using cmdSELECT As New SqlCommand(strSELECT, scConnection, stTransaction)
                ' As in the dataset readers, the caller's parameter objects themselves are
                ' attached to this command.
                cmdSELECT.Parameters.AddRange(aspParams)

                Using daPurchaseOrders As New SqlDataAdapter(cmdSELECT)

                    ' Fill datatable
                    Using dtPurchaseOrders As New clsDtPurchaseOrders()
                        daPurchaseOrders.Fill(dtPurchaseOrders)
                        If dtPurchaseOrders.Rows.Count > 0 Then
                            drPurchaseOrders = dtPurchaseOrders.Rows(0)
                        End If
                    End Using
                End Using
            End Using

        Catch ex1 As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException( _
                "clsDbPurchaseOrders.GetDataRow: " & _
                "Error retrieving data from table ""PurchaseOrders"": " & _
                ex.Message, ex)
        End Try

        Return drPurchaseOrders
    End Function

    ''' <summary>
    ''' String-valued parameters compare with LIKE, as in GetDataSetLike. A pattern such as 'PO%'
    ''' may match many rows, but only the first one returned is kept.
    ''' </summary>
    Friend Shared Function GetDataRowLike(ByVal scConnection As SqlConnection, _
    ByVal stTransaction As SqlTransaction, ByVal ParamArray aspParams() As SqlParameter) _
    As clsDbPurchaseOrders.clsDrPurchaseOrders
        Dim drPurchaseOrders As clsDbPurchaseOrders.clsDrPurchaseOrders
        Dim strSELECT As String

        Try
            drPurchaseOrders = Nothing
            Dim lstWHERE As New List(Of String)
            Dim spParam As SqlParameter

            ' Begin with base SELECT statement
            strSELECT = _
"SELECT " & _
    "[ID], " & _
    "[PurchaseOrderNo], " & _
    "[EntityCode], " & _
    "[DailyLimit], " & _
    "[Comment], " & _
    "[IsOverSpendApproved], " & _
    "[IsHidden], " & _
    "[IsActive], " & _
    "[DateCreated], " & _
    "[DateApproved] " & _
"FROM [PurchaseOrders]"

            ' Add WHERE clause to SELECT statement
            For Each spParam In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. " & _
                     "Parameter: " & spParam.ParameterName)
                End If

                ' The same runtime type test picks LIKE or =, so a DBNull or non-string value is
                ' always compared with =.
                If TypeOf spParam.Value Is String Then
                    lstWHERE.Add("[" & spParam.ParameterName.Trim("@") & "] LIKE " & _
                     spParam.ParameterName)
                Else
                    lstWHERE.Add("[" & spParam.ParameterName.Trim("@") & "] = " & _
                     spParam.ParameterName)
                End If
            Next

            If lstWHERE.Count > 0 Then
                strSELECT &= " WHERE " & Join(lstWHERE.ToArray, " AND ")
            End If

            ' Construct SqlCommand and SqlDataAdapter
            Using cmdSELECT As New SqlCommand(strSELECT, scConnection, stTransaction)
                cmdSELECT.Parameters.AddRange(aspParams)

                Using daPurchaseOrders As New SqlDataAdapter(cmdSELECT)

                    ' Fill datatable
                    Using dtPurchaseOrders As New clsDtPurchaseOrders()
                        daPurchaseOrders.Fill(dtPurchaseOrders)
                        If dtPurchaseOrders.Rows.Count > 0 Then
                            drPurchaseOrders = dtPurchaseOrders.Rows(0)
                        End If
                    End Using
                End Using
            End Using

        Catch ex1 As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException( _
                "clsDbPurchaseOrders.GetDataRow: " & _
                "Error retrieving data from table ""PurchaseOrders"": " & _
                ex.Message, ex)
        End Try

        Return drPurchaseOrders
    End Function

#End Region


#Region "FILL DATAROW KEY"

    ''' <summary>
    ''' Looks up the row whose [ID] equals guidID within stTransaction. It returns Nothing when no
    ''' row has that ID, so callers test for Nothing instead of catching an error.
    ''' </summary>
    Friend Shared Function GetDataRow(ByVal scConnection As SqlConnection, _
     ByVal stTransaction As SqlTransaction, _
     ByVal guidID As Guid) As clsDbPurchaseOrders.clsDrPurchaseOrders
        Dim drPurchaseOrders As clsDbPurchaseOrders.clsDrPurchaseOrders
        Dim strSELECT As String

        Try
            drPurchaseOrders = Nothing
            strSELECT = _
"SELECT " & _
    "[ID], " & _
    "[PurchaseOrderNo], " & _
    "[EntityCode], " & _
    "[DailyLimit], " & _
    "[Comment], " & _
    "[IsOverSpendApproved], " & _
    "[IsHidden], " & _
    "[IsActive], " & _
    "[DateCreated], " & _
    "[DateApproved] " & _
"FROM [PurchaseOrders] " & _
"WHERE [ID] = @ID"

            ' Construct SqlCommand and SqlDataAdapter
            Using cmdSELECT As New SqlCommand(strSELECT, scConnection, stTransaction)

                ' Limit the data returned
                cmdSELECT.Parameters.AddWithValue("@ID", guidID)

                Using daPurchaseOrders As New SqlDataAdapter(cmdSELECT)

                    ' Fill datatable
                    Using dtPurchaseOrders As New clsDtPurchaseOrders()
                        daPurchaseOrders.Fill(dtPurchaseOrders)
                        If dtPurchaseOrders.Rows.Count > 0 Then
                            drPurchaseOrders = dtPurchaseOrders.Rows(0)
                        End If
                    End Using
                End Using
            End Using

        Catch ex1 As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException( _
                "clsDbPurchaseOrders.GetDataRow: " & _
                "Error retrieving data from table ""PurchaseOrders"": " & _
                ex.Message, ex)
        End Try

        Return drPurchaseOrders
    End Function

#End Region


#Region "FILL DATATABLE"

    ''' <summary>
    ''' Returns every row of the table in a new clsDtPurchaseOrders, read within stTransaction. An
    ''' empty table still gives a table object, not Nothing.
    ''' </summary>
    Friend Shared Function GetDataTable(ByVal scConnection As SqlConnection, _
     ByVal stTransaction As SqlTransaction) _
     As clsDbPurchaseOrders.clsDtPurchaseOrders
        Dim dtPurchaseOrders As clsDbPurchaseOrders.clsDtPurchaseOrders
        Dim strSELECT As String

        Try
            strSELECT = _
"SELECT " & _
    "[ID], " & _
    "[PurchaseOrderNo], " & _
    "[EntityCode], " & _
    "[DailyLimit], " & _
    "[Comment], " & _
    "[IsOverSpendApproved], " & _
    "[IsHidden], " & _
    "[IsActive], " & _
    "[DateCreated], " & _
    "[DateApproved] " & _
"FROM [PurchaseOrders]"

            ' Construct SqlCommand and SqlDataAdapter
            Using cmdSELECT As New SqlCommand(strSELECT, scConnection, stTransaction)

                Using daPurchaseOrders As New SqlDataAdapter(cmdSELECT)

                    ' Fill datatable
                    dtPurchaseOrders = New clsDtPurchaseOrders()
                    daPurchaseOrders.Fill(dtPurchaseOrders)
                End Using
            End Using

        Catch ex1 As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException( _
                "clsDbPurchaseOrders.GetDataTable: " & _
                "Error retrieving data from table ""PurchaseOrders"": " & _
                ex.Message, ex)
        End Try

        ' Unlike the row readers, this method does not dispose the table, because the table is the
        ' result handed to the caller.
        Return dtPurchaseOrders
    End Function

    ''' <summary>
    ''' Same as GetDataTable, but the rows are ordered by strOrderBy after GetOrderByClause checks
    ''' it. For example, 'EntityCode, DailyLimit DESC' becomes ORDER BY [EntityCode], [DailyLimit]
    ''' DESC.
    ''' </summary>
    Friend Shared Function GetDataTableSort(ByVal strOrderBy As String, _
     ByVal scConnection As SqlConnection, _
     ByVal stTransaction As SqlTransaction) _
     As clsDbPurchaseOrders.clsDtPurchaseOrders
        Dim dtPurchaseOrders As clsDbPurchaseOrders.clsDtPurchaseOrders
        Dim strSELECT As String

        Try
            strSELECT = _
"SELECT " & _
    "[ID], " & _
    "[PurchaseOrderNo], " & _
    "[EntityCode], " & _
    "[DailyLimit], " & _
    "[Comment], " & _
    "[IsOverSpendApproved], " & _
    "[IsHidden], " & _
    "[IsActive], " & _
    "[DateCreated], " & _
    "[DateApproved] " & _
"FROM [PurchaseOrders] " & _
"ORDER BY " & GetOrderByClause(strOrderBy)

            ' Construct SqlCommand and SqlDataAdapter
            Using cmdSELECT As New SqlCommand(strSELECT, scConnection, stTransaction)

                Using daPurchaseOrders As New SqlDataAdapter(cmdSELECT)

                    ' Fill datatable
                    dtPurchaseOrders = New clsDtPurchaseOrders()
                    ' Rows arrive in the ORDER BY sequence, and the table keeps that sequence in
                    ' its Rows collection.
                    daPurchaseOrders.Fill(dtPurchaseOrders)
                End Using
            End Using

        Catch ex1 As Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            Throw New ApplicationException( _
                "clsDbPurchaseOrders.GetDataTable: " & _
                "Error retrieving data from table ""PurchaseOrders"": " & _
                ex.Message, ex)
        End Try

        Return dtPurchaseOrders
    End Function

#End Region


#Region "ORDER BY"

    ''' <summary>
    ''' These are the only column names GetOrderByClause accepts, and they match the ten columns of
    ''' every SELECT here. The spelling in this array is what goes into the SQL, and a column added
    ''' to the SELECT cannot be sorted on until it is listed here.
    ''' </summary>
    Private Shared ReadOnly astrOrderByColumns() As String = { _
        "ID", "PurchaseOrderNo", "EntityCode", "DailyLimit", "Comment", _
        "IsOverSpendApproved", "IsHidden", "IsActive", "DateCreated", "DateApproved"}

    ' Builds an ORDER BY list from the columns of [PurchaseOrders], each optionally followed by ASC or DESC.
    Private Shared Function GetOrderByClause(ByVal strOrderBy As String) As String
        ' Works term by term: the input is cut at commas and each term at whitespace, and the
        ' column is matched against astrOrderByColumns without regard to case. The output is
        ' rebuilt from the array's own spelling, so only listed names and the words ASC and DESC
        ' reach the SQL.
        Dim lstTerms As New List(Of String)

        ' Split is called on strOrderBy directly, so Nothing raises a NullReferenceException,
        ' which the calling method wraps in its ApplicationException.
        For Each strTerm As String In strOrderBy.Split(","c)
            Dim astrParts() As String = strTerm.Split(New Char() {" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf}, _
             StringSplitOptions.RemoveEmptyEntries)
            ' Each term needs a column and may have one direction word. Empty input, a trailing
            ' comma as in 'ID,' or an extra word as in 'ID DESC NULLS' all fail here, while 'ID,
            ' DateCreated' passes as two terms.
            If astrParts.Length < 1 OrElse astrParts.Length > 2 Then
                Throw New ApplicationException("Invalid ORDER BY term: " & strTerm)
            End If

            Dim strColumn As String = astrParts(0)
            ' Square brackets are removed only when both are present around at least one
            ' character. '[IsActive]' becomes 'IsActive', while '[IsActive' or '[]' stay as they
            ' are and then fail the lookup.
            If strColumn.Length > 2 AndAlso strColumn.StartsWith("[") AndAlso strColumn.EndsWith("]") Then
                strColumn = strColumn.Substring(1, strColumn.Length - 2)
            End If

            ' Array.Find returns Nothing when no entry matches, and that is the signal tested
            ' next. For 'dateapproved' it returns 'DateApproved'.
            Dim strName As String = Array.Find(astrOrderByColumns, _
             Function(s) String.Equals(s, strColumn, StringComparison.OrdinalIgnoreCase))
            If strName Is Nothing Then
                Throw New ApplicationException("Invalid ORDER BY column: " & astrParts(0))
            End If

            Dim strOut As String = "[" & strName & "]"
            ' Without a direction the term is emitted bare and SQL Server sorts it ascending. A
            ' direction of 'desc' or 'Desc' is written out as upper-case DESC.
            If astrParts.Length = 2 Then
                If String.Equals(astrParts(1), "ASC", StringComparison.OrdinalIgnoreCase) Then
                    strOut &= " ASC"
                ElseIf String.Equals(astrParts(1), "DESC", StringComparison.OrdinalIgnoreCase) Then
                    strOut &= " DESC"
                Else
                    Throw New ApplicationException("Invalid ORDER BY direction: " & astrParts(1))
                End If
            End If

            lstTerms.Add(strOut)
        Next

        ' Terms keep their input order, which sets sort priority. 'IsActive DESC, ID' gives
        ' '[IsActive] DESC, [ID]', sorting by IsActive first and by ID only among equal IsActive
        ' values.
        Return Join(lstTerms.ToArray, ", ")
    End Function

#End Region

End Class
