' Reads rows of the PurchaseOrders table into either the typed clsDtPurchaseOrders table or the
' clsDsPurchaseOrders dataset, and every query selects the same ten columns. A filter arrives in
' one of two forms: a single Guid matched against [ID], or SqlParameters whose names, without the
' '@', also serve as column names and are joined with AND. The Like variants compare string-valued
' parameters with LIKE and all other values with '=', and the Sort variants append the caller's
' ORDER BY text. Each method runs on the caller's connection and optional transaction, builds its
' command and adapter inside Using blocks, and wraps any failure except a thread abort in an
' ApplicationException.
Imports System.Data.SqlClient

Partial Friend NotInheritable Class clsDbPurchaseOrders

#Region " Constructor "


#End Region

#Region " Methods "

    Friend Shared Function GetDataTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal ParamArray aspParams As SqlParameter()) As clsDtPurchaseOrders
        Try
            Dim strSELECT As String
            Dim aspParam As SqlParameter
            Dim alstrWHERE As New List(Of String)

            strSELECT = "SELECT [ID], [PurchaseOrderNo], [EntityCode], [DailyLimit], [Comment], [IsOverSpendApproved], [IsHidden], [IsActive], [DateCreated], [DateApproved] FROM [PurchaseOrders]"

            For Each aspParam In aspParams
                ' The check runs before any SQL is built, so one badly named parameter aborts the
                ' whole call, and it reaches the caller through the outer catch as a wrapped
                ' ApplicationException.
                If Not aspParam.ParameterName.StartsWith("@") Then Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & aspParam.ParameterName)

                ' Trim removes '@' from both ends of the name, so the bracketed column name is the
                ' parameter name without its prefix. The parameter stays in the text as a
                ' placeholder, so its value travels separately and is not spliced into the SQL.
                alstrWHERE.Add("[" & aspParam.ParameterName.Trim("@"c) & "] = " & aspParam.ParameterName)
            Next
            ' Join inserts ' AND ' only between conditions, so one parameter gives a single
            ' condition and zero parameters leaves out the WHERE keyword entirely.
            If alstrWHERE.Count > 0 Then strSELECT &= " WHERE " & Join(alstrWHERE.ToArray(), " AND ")

            ' The Using blocks dispose the command and adapter but not scConnection or
            ' stTransaction, which remain owned by the caller.
            Using cmdSelect As New SqlCommand(strSELECT, scConnection, stTransaction)
                ' The same parameter objects that named the columns now supply the values.
                ' AddRange refuses a SqlParameter already held by another command's collection, so
                ' each call needs fresh parameter instances.
                cmdSelect.Parameters.AddRange(aspParams)
                Using daSelect As New SqlDataAdapter(cmdSelect)
                    ' The result is assigned before Fill runs, but if Fill throws, the wrapped
                    ' exception replaces it, so a caller never receives a half-filled table. Fill
                    ' opens a closed connection and restores it afterwards, and no matching rows
                    ' leaves an empty table rather than Nothing.
                    GetDataTable = New clsDtPurchaseOrders()
                    daSelect.Fill(GetDataTable)
                End Using
            End Using
        Catch ex As System.Threading.ThreadAbortException
            ' A thread abort is rethrown unchanged instead of being wrapped like the errors
            ' handled below.
            Throw
        Catch ex As Exception
            ' All other failures, including the '@' check above, are wrapped with the original as
            ' InnerException and its message appended, so callers deal with one exception type.
            Throw New ApplicationException("clsDbPurchaseOrders.GetDataTable: Error retrieving data from table ""PurchaseOrders"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Applies the same equality filter as the parameter overload of GetDataTable, then appends
    ''' strOrderBy. strOrderBy is inserted as raw SQL, so it must be a valid ORDER BY list such as
    ''' '[PurchaseOrderNo] DESC'. An empty string leaves a bare 'ORDER BY', which the server
    ''' rejects, and that surfaces as the wrapped exception.
    ''' </summary>
    Friend Shared Function GetDataTableSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal ParamArray aspParams As SqlParameter()) As clsDtPurchaseOrders
        Try
            Dim strSELECT As String
            Dim aspParam As SqlParameter
            Dim alstrWHERE As New List(Of String)

            strSELECT = "SELECT [ID], [PurchaseOrderNo], [EntityCode], [DailyLimit], [Comment], [IsOverSpendApproved], [IsHidden], [IsActive], [DateCreated], [DateApproved] FROM [PurchaseOrders]"

            For Each aspParam In aspParams
                If Not aspParam.ParameterName.StartsWith("@") Then Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & aspParam.ParameterName)

                alstrWHERE.Add("[" & aspParam.ParameterName.Trim("@"c) & "] = " & aspParam.ParameterName)
            Next
            If alstrWHERE.Count > 0 Then strSELECT &= " WHERE " & Join(alstrWHERE.ToArray(), " AND ")
            ' ORDER BY must come after the WHERE clause, so it is appended only once the filter
            ' has been joined.
            strSELECT &= " ORDER BY " & strOrderBy

            Using cmdSelect As New SqlCommand(strSELECT, scConnection, stTransaction)
                ' These are the caller's parameter objects, so the same one-collection rule
                ' applies: reusing an instance from an earlier call fails here.
                cmdSelect.Parameters.AddRange(aspParams)
                Using daSelect As New SqlDataAdapter(cmdSelect)
                    GetDataTableSort = New clsDtPurchaseOrders()
                    daSelect.Fill(GetDataTableSort)
                End Using
            End Using
        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDbPurchaseOrders.GetDataTable: Error retrieving data from table ""PurchaseOrders"": " & ex.Message, ex)
        End Try
    End Function

    Friend Shared Function GetDataTableLike(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal ParamArray aspParams As SqlParameter()) As clsDtPurchaseOrders
        Try
            Dim strSELECT As String
            Dim aspParam As SqlParameter
            Dim alstrWHERE As New List(Of String)

            strSELECT = "SELECT [ID], [PurchaseOrderNo], [EntityCode], [DailyLimit], [Comment], [IsOverSpendApproved], [IsHidden], [IsActive], [DateCreated], [DateApproved] FROM [PurchaseOrders]"

            For Each aspParam In aspParams
                If Not aspParam.ParameterName.StartsWith("@") Then Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & aspParam.ParameterName)

                ' The operator is chosen per parameter from the runtime type of Value, so a Guid,
                ' Boolean or DBNull value still gets '=' and only strings get pattern matching.
                If TypeOf aspParam.Value Is String Then
                    alstrWHERE.Add("[" & aspParam.ParameterName.Trim("@"c) & "] LIKE " & aspParam.ParameterName)
                Else
                    alstrWHERE.Add("[" & aspParam.ParameterName.Trim("@"c) & "] = " & aspParam.ParameterName)
                End If
            Next
            If alstrWHERE.Count > 0 Then strSELECT &= " WHERE " & Join(alstrWHERE.ToArray(), " AND ")

            Using cmdSelect As New SqlCommand(strSELECT, scConnection, stTransaction)
                ' Wildcard characters in a string value reach LIKE unchanged, so a caller who
                ' wants a literal '%' or '_' must escape it in the value, for example as '[%]'.
                cmdSelect.Parameters.AddRange(aspParams)
                Using daSelect As New SqlDataAdapter(cmdSelect)
                    GetDataTableLike = New clsDtPurchaseOrders()
                    daSelect.Fill(GetDataTableLike)
                End Using
            End Using
        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDbPurchaseOrders.GetDataTable: Error retrieving data from table ""PurchaseOrders"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Combines the LIKE-or-equality filter of GetDataTableLike with the raw ORDER BY text of
    ''' GetDataTableSort, in that order.
    ''' </summary>
    Friend Shared Function GetDataTableLikeSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal ParamArray aspParams As SqlParameter()) As clsDtPurchaseOrders
        Try
            Dim strSELECT As String
            Dim aspParam As SqlParameter
            Dim alstrWHERE As New List(Of String)

            strSELECT = "SELECT [ID], [PurchaseOrderNo], [EntityCode], [DailyLimit], [Comment], [IsOverSpendApproved], [IsHidden], [IsActive], [DateCreated], [DateApproved] FROM [PurchaseOrders]"

            For Each aspParam In aspParams
                If Not aspParam.ParameterName.StartsWith("@") Then Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & aspParam.ParameterName)

                If TypeOf aspParam.Value Is String Then
                    alstrWHERE.Add("[" & aspParam.ParameterName.Trim("@"c) & "] LIKE " & aspParam.ParameterName)
                Else
                    alstrWHERE.Add("[" & aspParam.ParameterName.Trim("@"c) & "] = " & aspParam.ParameterName)
                End If
            Next
            If alstrWHERE.Count > 0 Then strSELECT &= " WHERE " & Join(alstrWHERE.ToArray(), " AND ")
            ' strOrderBy is raw SQL here as well, so it must be a valid column list and must not
            ' repeat the ORDER BY keyword.
            strSELECT &= " ORDER BY " & strOrderBy

            Using cmdSelect As New SqlCommand(strSELECT, scConnection, stTransaction)
                cmdSelect.Parameters.AddRange(aspParams)
                Using daSelect As New SqlDataAdapter(cmdSelect)
                    GetDataTableLikeSort = New clsDtPurchaseOrders()
                    daSelect.Fill(GetDataTableLikeSort)
                End Using
            End Using
        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDbPurchaseOrders.GetDataTable: Error retrieving data from table ""PurchaseOrders"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Fetches the rows whose [ID] equals guidID into a typed table. The placeholder name is fixed,
    ''' so no '@' check is needed, and a Guid that matches nothing yields an empty table.
    ''' </summary>
    Friend Shared Function GetDataTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal guidID As Guid) As clsDtPurchaseOrders
        Try
            Dim strSELECT As String

            strSELECT = "SELECT [ID], [PurchaseOrderNo], [EntityCode], [DailyLimit], [Comment], [IsOverSpendApproved], [IsHidden], [IsActive], [DateCreated], [DateApproved] FROM [PurchaseOrders] WHERE [ID] = @ID"
            Using cmdSelect As New SqlCommand(strSELECT, scConnection, stTransaction)
                ' AddWithValue infers the type from the Guid, so the value is sent as
                ' uniqueidentifier to match the [ID] comparison.
                cmdSelect.Parameters.AddWithValue("@ID", guidID)
                Using daSelect As New SqlDataAdapter(cmdSelect)
                    GetDataTable = New clsDtPurchaseOrders
                    daSelect.Fill(GetDataTable)
                End Using
            End Using
        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDbPurchaseOrders.GetDataTable: Error retrieving data from table ""PurchaseOrders"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Runs the single-ID lookup with strOrderBy appended after the WHERE clause as raw text. Since
    ''' only rows sharing that ID are returned, the ordering has an effect only if [ID] repeats.
    ''' </summary>
    Friend Shared Function GetDataTableSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal guidID As Guid) As clsDtPurchaseOrders
        Try
            Dim strSELECT As String

            strSELECT = "SELECT [ID], [PurchaseOrderNo], [EntityCode], [DailyLimit], [Comment], [IsOverSpendApproved], [IsHidden], [IsActive], [DateCreated], [DateApproved] FROM [PurchaseOrders] WHERE [ID] = @ID ORDER BY " & strOrderBy
            Using cmdSelect As New SqlCommand(strSELECT, scConnection, stTransaction)
                cmdSelect.Parameters.AddWithValue("@ID", guidID)
                Using daSelect As New SqlDataAdapter(cmdSelect)
                    GetDataTableSort = New clsDtPurchaseOrders
                    daSelect.Fill(GetDataTableSort)
                End Using
            End Using
        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDbPurchaseOrders.GetDataTable: Error retrieving data from table ""PurchaseOrders"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Loads every row of PurchaseOrders, with no filter, into a new typed dataset.
    ''' </summary>
    Friend Shared Function GetDataSet(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As clsDsPurchaseOrders
        Try
            Dim strSELECT As String

            strSELECT = "SELECT [ID], [PurchaseOrderNo], [EntityCode], [DailyLimit], [Comment], [IsOverSpendApproved], [IsHidden], [IsActive], [DateCreated], [DateApproved] FROM [PurchaseOrders]"
            Using cmdSelect As New SqlCommand(strSELECT, scConnection, stTransaction)
                Using daSelect As New SqlDataAdapter(cmdSelect)
                    GetDataSet = New clsDsPurchaseOrders
                    ' The source table name maps the result onto the dataset table called
                    ' PurchaseOrders rather than a default 'Table', and Fill creates that table if
                    ' the dataset lacks it.
                    daSelect.Fill(GetDataSet, "PurchaseOrders")
                End Using
            End Using
        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDbPurchaseOrders.GetDataSet: Error retrieving data from table ""PurchaseOrders"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Loads all rows into a typed dataset, ordered by the caller's strOrderBy text, which must be
    ''' a valid ORDER BY list.
    ''' </summary>
    Friend Shared Function GetDataSetSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As clsDsPurchaseOrders
        Try
            Dim strSELECT As String

            strSELECT = "SELECT [ID], [PurchaseOrderNo], [EntityCode], [DailyLimit], [Comment], [IsOverSpendApproved], [IsHidden], [IsActive], [DateCreated], [DateApproved] FROM [PurchaseOrders] ORDER BY " & strOrderBy
            Using cmdSelect As New SqlCommand(strSELECT, scConnection, stTransaction)
                Using daSelect As New SqlDataAdapter(cmdSelect)
                    GetDataSetSort = New clsDsPurchaseOrders
                    daSelect.Fill(GetDataSetSort, "PurchaseOrders")
                End Using
            End Using
        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDbPurchaseOrders.GetDataSet: Error retrieving data from table ""PurchaseOrders"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Builds the WHERE clause the same way as the parameter overload of GetDataTable, but the rows
    ''' go into the PurchaseOrders table of a typed dataset.
    ''' </summary>
    Friend Shared Function GetDataSet(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal ParamArray aspParams As SqlParameter()) As clsDsPurchaseOrders
        Try
            Dim strSELECT As String
            Dim aspParam As SqlParameter
            Dim alstrWHERE As New List(Of String)

            strSELECT = "SELECT [ID], [PurchaseOrderNo], [EntityCode], [DailyLimit], [Comment], [IsOverSpendApproved], [IsHidden], [IsActive], [DateCreated], [DateApproved] FROM [PurchaseOrders]"

            For Each aspParam In aspParams
                If Not aspParam.ParameterName.StartsWith("@") Then Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & aspParam.ParameterName)

                alstrWHERE.Add("[" & aspParam.ParameterName.Trim("@"c) & "] = " & aspParam.ParameterName)
            Next
            If alstrWHERE.Count > 0 Then strSELECT &= " WHERE " & Join(alstrWHERE.ToArray(), " AND ")

            Using cmdSelect As New SqlCommand(strSELECT, scConnection, stTransaction)
                cmdSelect.Parameters.AddRange(aspParams)
                Using daSelect As New SqlDataAdapter(cmdSelect)
                    GetDataSet = New clsDsPurchaseOrders
                    ' Only this one dataset table is filled, so any other tables the typed dataset
                    ' defines stay empty.
                    daSelect.Fill(GetDataSet, "PurchaseOrders")
                End Using
            End Using
        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDbPurchaseOrders.GetDataSet: Error retrieving data from table ""PurchaseOrders"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Dataset counterpart of GetDataTableSort: the equality filter comes first, then the raw ORDER
    ''' BY text.
    ''' </summary>
    Friend Shared Function GetDataSetSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal ParamArray aspParams As SqlParameter()) As clsDsPurchaseOrders
        Try
            Dim strSELECT As String
            Dim aspParam As SqlParameter
            Dim alstrWHERE As New List(Of String)

            strSELECT = "SELECT [ID], [PurchaseOrderNo], [EntityCode], [DailyLimit], [Comment], [IsOverSpendApproved], [IsHidden], [IsActive], [DateCreated], [DateApproved] FROM [PurchaseOrders]"

            For Each aspParam In aspParams
                If Not aspParam.ParameterName.StartsWith("@") Then Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & aspParam.ParameterName)

                alstrWHERE.Add("[" & aspParam.ParameterName.Trim("@"c) & "] = " & aspParam.ParameterName)
            Next
            If alstrWHERE.Count > 0 Then strSELECT &= " WHERE " & Join(alstrWHERE.ToArray(), " AND ")
            strSELECT &= " ORDER BY " & strOrderBy

            Using cmdSelect As New SqlCommand(strSELECT, scConnection, stTransaction)
                cmdSelect.Parameters.AddRange(aspParams)
                Using daSelect As New SqlDataAdapter(cmdSelect)
                    GetDataSetSort = New clsDsPurchaseOrders
                    daSelect.Fill(GetDataSetSort, "PurchaseOrders")
                End Using
            End Using
        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDbPurchaseOrders.GetDataSet: Error retrieving data from table ""PurchaseOrders"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Dataset counterpart of GetDataTableLike: string values match with LIKE and all other values
    ''' with '='.
    ''' </summary>
    Friend Shared Function GetDataSetLike(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal ParamArray aspParams As SqlParameter()) As clsDsPurchaseOrders
        Try
            Dim strSELECT As String
            Dim aspParam As SqlParameter
            Dim alstrWHERE As New List(Of String)

            strSELECT = "SELECT [ID], [PurchaseOrderNo], [EntityCode], [DailyLimit], [Comment], [IsOverSpendApproved], [IsHidden], [IsActive], [DateCreated], [DateApproved] FROM [PurchaseOrders]"

            For Each aspParam In aspParams
                If Not aspParam.ParameterName.StartsWith("@") Then Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & aspParam.ParameterName)

                ' For example, '@EntityCode' set to 'A%' together with '@IsActive' set to True
                ' gives 'WHERE [EntityCode] LIKE @EntityCode AND [IsActive] = @IsActive'.
                If TypeOf aspParam.Value Is String Then
                    alstrWHERE.Add("[" & aspParam.ParameterName.Trim("@"c) & "] LIKE " & aspParam.ParameterName)
                Else
                    alstrWHERE.Add("[" & aspParam.ParameterName.Trim("@"c) & "] = " & aspParam.ParameterName)
                End If
            Next
            If alstrWHERE.Count > 0 Then strSELECT &= " WHERE " & Join(alstrWHERE.ToArray(), " AND ")

            Using cmdSelect As New SqlCommand(strSELECT, scConnection, stTransaction)
                cmdSelect.Parameters.AddRange(aspParams)
                Using daSelect As New SqlDataAdapter(cmdSelect)
                    GetDataSetLike = New clsDsPurchaseOrders
                    daSelect.Fill(GetDataSetLike, "PurchaseOrders")
                End Using
            End Using
        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDbPurchaseOrders.GetDataSet: Error retrieving data from table ""PurchaseOrders"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Dataset counterpart of GetDataTableLikeSort, appending strOrderBy after the mixed LIKE and
    ''' equality filter.
    ''' </summary>
    Friend Shared Function GetDataSetLikeSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal ParamArray aspParams As SqlParameter()) As clsDsPurchaseOrders
        Try
            Dim strSELECT As String
            Dim aspParam As SqlParameter
            Dim alstrWHERE As New List(Of String)

            strSELECT = "SELECT [ID], [PurchaseOrderNo], [EntityCode], [DailyLimit], [Comment], [IsOverSpendApproved], [IsHidden], [IsActive], [DateCreated], [DateApproved] FROM [PurchaseOrders]"

            For Each aspParam In aspParams
                If Not aspParam.ParameterName.StartsWith("@") Then Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & aspParam.ParameterName)

                If TypeOf aspParam.Value Is String Then
                    alstrWHERE.Add("[" & aspParam.ParameterName.Trim("@"c) & "] LIKE " & aspParam.ParameterName)
                Else
                    alstrWHERE.Add("[" & aspParam.ParameterName.Trim("@"c) & "] = " & aspParam.ParameterName)
                End If
            Next
            If alstrWHERE.Count > 0 Then strSELECT &= " WHERE " & Join(alstrWHERE.ToArray(), " AND ")
            strSELECT &= " ORDER BY " & strOrderBy

            Using cmdSelect As New SqlCommand(strSELECT, scConnection, stTransaction)
                cmdSelect.Parameters.AddRange(aspParams)
                Using daSelect As New SqlDataAdapter(cmdSelect)
                    GetDataSetLikeSort = New clsDsPurchaseOrders
                    daSelect.Fill(GetDataSetLikeSort, "PurchaseOrders")
                End Using
            End Using
        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDbPurchaseOrders.GetDataSet: Error retrieving data from table ""PurchaseOrders"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Loads the rows with the given [ID] into a typed dataset, and a Guid with no match leaves the
    ''' PurchaseOrders table empty.
    ''' </summary>
    Friend Shared Function GetDataSet(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal guidID As Guid) As clsDsPurchaseOrders
        Try
            Dim strSELECT As String

            strSELECT = "SELECT [ID], [PurchaseOrderNo], [EntityCode], [DailyLimit], [Comment], [IsOverSpendApproved], [IsHidden], [IsActive], [DateCreated], [DateApproved] FROM [PurchaseOrders] WHERE [ID] = @ID"
            Using cmdSelect As New SqlCommand(strSELECT, scConnection, stTransaction)
                cmdSelect.Parameters.AddWithValue("@ID", guidID)
                Using daSelect As New SqlDataAdapter(cmdSelect)
                    GetDataSet = New clsDsPurchaseOrders
                    daSelect.Fill(GetDataSet, "PurchaseOrders")
                End Using
            End Using
        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDbPurchaseOrders.GetDataSet: Error retrieving data from table ""PurchaseOrders"": " & ex.Message, ex)
        End Try
    End Function


    ''' <summary>
    ''' Runs the same ID query as the Guid overload of GetDataSet and likewise returns a dataset,
    ''' not a single row. Callers read the record from its PurchaseOrders table and must handle the
    ''' case where that table is empty.
    ''' </summary>
    Friend Shared Function GetRecord(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal guidID As Guid) As clsDsPurchaseOrders
        Try
            Dim strSELECT As String

            strSELECT = "SELECT [ID], [PurchaseOrderNo], [EntityCode], [DailyLimit], [Comment], [IsOverSpendApproved], [IsHidden], [IsActive], [DateCreated], [DateApproved] FROM [PurchaseOrders] WHERE [ID] = @ID"
            Using cmdSelect As New SqlCommand(strSELECT, scConnection, stTransaction)
                cmdSelect.Parameters.AddWithValue("@ID", guidID)
                Using daSelect As New SqlDataAdapter(cmdSelect)
                    GetRecord = New clsDsPurchaseOrders
                    daSelect.Fill(GetRecord, "PurchaseOrders")
                End Using
            End Using
        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            ' The message names GetRecord, so failures here can be told apart from those of the
            ' GetDataSet overloads.
            Throw New ApplicationException("clsDbPurchaseOrders.GetRecord: Error retrieving data from table ""PurchaseOrders"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Uses the same equality filter and dataset result as the parameter overload of GetDataSet.
    ''' Nothing limits the result to one row, so several matches all come back, and calling with no
    ''' parameters returns the whole table.
    ''' </summary>
    Friend Shared Function GetRecord(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal ParamArray aspParams As SqlParameter()) As clsDsPurchaseOrders
        Try
            Dim strSELECT As String
            Dim aspParam As SqlParameter
            Dim alstrWHERE As New List(Of String)

            strSELECT = "SELECT [ID], [PurchaseOrderNo], [EntityCode], [DailyLimit], [Comment], [IsOverSpendApproved], [IsHidden], [IsActive], [DateCreated], [DateApproved] FROM [PurchaseOrders]"

            For Each aspParam In aspParams
                If Not aspParam.ParameterName.StartsWith("@") Then Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & aspParam.ParameterName)

                alstrWHERE.Add("[" & aspParam.ParameterName.Trim("@"c) & "] = " & aspParam.ParameterName)
            Next
            If alstrWHERE.Count > 0 Then strSELECT &= " WHERE " & Join(alstrWHERE.ToArray(), " AND ")

            Using cmdSelect As New SqlCommand(strSELECT, scConnection, stTransaction)
                cmdSelect.Parameters.AddRange(aspParams)
                Using daSelect As New SqlDataAdapter(cmdSelect)
                    GetRecord = New clsDsPurchaseOrders
                    daSelect.Fill(GetRecord, "PurchaseOrders")
                End Using
            End Using
        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            ' As in the other overloads, the original exception is kept as InnerException, so the
            ' SQL error detail is still available to the caller.
            Throw New ApplicationException("clsDbPurchaseOrders.GetRecord: Error retrieving data from table ""PurchaseOrders"": " & ex.Message, ex)
        End Try
    End Function

#End Region

End Class
