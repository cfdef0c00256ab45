' Reads rows of the WorkOrders table into the typed containers clsDsWorkOrders, clsDtWorkOrders
' and clsDrWorkOrders. Every method runs one SELECT of the same fourteen columns. Filtered
' variants build a WHERE clause by turning each SqlParameter name into a bracketed column,
' compared with = or LIKE and joined with AND. Sorted variants pass the caller's ORDER BY text
' through ValidateOrderBy before appending it. Dataset methods open and close their own connection
' from g_strConnectionString, while row and table methods run on the SqlConnection the caller
' passes in. Any failure other than a thread abort is rethrown as an ApplicationException wrapping
' the original.
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions

Partial Friend NotInheritable Class clsDbWorkOrders

#Region " Datasets "

    ''' <summary>
    ''' Retrieves a view of [WorkOrders] records filtered by the given parameters.
    ''' </summary>
    ''' <param name="aspParams">
    ''' Array of filter parameters.
    ''' If a parameter is a string type, the LIKE operator will be used on that parameter.
    ''' Otherwise, the = operator will be used on that parameter.
    ''' </param>
    Friend Shared Function GetDataSetLike(ByVal ParamArray aspParams() As SqlParameter) As clsDsWorkOrders
        ' Left unassigned if anything throws, but every exception leaves the method, so the Return
        ' at the end only ever sees the filled dataset.
        Dim dsWorkOrders As clsDsWorkOrders
        Try
            Dim strSelect As String
            Dim prm As SqlParameter
            Dim listCriteria As New List(Of String)
            strSelect = "SELECT [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded], [DateExported] FROM [WorkOrders]"
            ' Each parameter name doubles as the column name, so "@BayName" filters on [BayName],
            ' and a name that is not a WorkOrders column fails at the server. An empty parameter
            ' array adds no criteria, and the whole table is read.
            For Each prm In aspParams
                If prm.ParameterName.StartsWith("@") Then
                    ' Only String values get LIKE, so wildcards are the caller's job: "B%" matches
                    ' any value starting with B, while "B7" without wildcards acts as an equality
                    ' test. Guid, Boolean and date values fall through to =.
                    If TypeOf prm.Value Is String Then
                        ' Trim removes '@' from both ends of the name, not just the front, before
                        ' the name is wrapped in brackets as the column.
                        listCriteria.Add("[" & prm.ParameterName.Trim("@"c) _
                            & "]" _
                                & " " & "LIKE" & " " _
                            & prm.ParameterName)
                    Else
                        listCriteria.Add("[" & prm.ParameterName.Trim("@"c) _
                            & "]" _
                                & " " & "=" & " " _
                            & prm.ParameterName)
                    End If
                Else
                    ' Thrown inside the Try, so the caller receives it wrapped in the
                    ' ApplicationException built below, with this one as its InnerException.
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & prm.ParameterName)
                End If
            Next
            If listCriteria.Count > 0 Then
                ' Example: parameters "@BayName" = "B%" and "@IsActive" = True produce "... FROM
                ' [WorkOrders] WHERE [BayName] LIKE @BayName AND [IsActive] = @IsActive".
                strSelect &= " WHERE " & Join(listCriteria.ToArray(), " AND ")
            End If
            ' A fresh connection per call; the Using blocks close and dispose it even when Fill
            ' throws.
            Using cn As New SqlConnection(g_strConnectionString)
                cn.Open()
                Using cm As New SqlCommand(strSelect, cn)
                    ' The caller's own SqlParameter objects are attached to this command, and
                    ' ADO.NET lets a parameter belong to only one collection at a time, so callers
                    ' must pass new parameter objects on each call rather than reuse ones from an
                    ' earlier query.
                    cm.Parameters.AddRange(aspParams)
                    Using da As New SqlDataAdapter(cm)
                        dsWorkOrders = New clsDsWorkOrders
                        ' Fills the table named WorkOrders in the dataset; the adapter creates a
                        ' table of that name if the dataset lacks one. A filter matching nothing
                        ' leaves an empty table, not Nothing.
                        da.Fill(dsWorkOrders, "WorkOrders")
                    End Using
                End Using
                cn.Close()
            End Using
        Catch excT As System.Threading.ThreadAbortException
            ' Rethrown unchanged so a thread abort is not turned into an ApplicationException.
            Throw
        Catch exc As Exception
            ' Wraps everything else, SQL errors and the '@' check included, and keeps the original
            ' as InnerException.
            Throw New ApplicationException("clsDbWorkOrders.GetDataSet: Error retrieving data from table ""WorkOrders"": " & exc.Message, exc)
        End Try
        Return dsWorkOrders
    End Function

    ''' <summary>
    ''' Retrieves a view of [WorkOrders] records filtered by the given parameters.
    ''' </summary>
    ''' <param name="strOrderBy">
    ''' Sort conditions listed in the same format you would type into a SQL Server query.
    ''' E.g. "Name, NumberOfEmployees DESC, City"
    ''' </param>
    ''' <param name="aspParams">
    ''' Array of filter parameters.
    ''' If a parameter is a string type, the LIKE operator will be used on that parameter.
    ''' Otherwise, the = operator will be used on that parameter.
    ''' </param>
    Friend Shared Function GetDataSetLikeSort(ByVal strOrderBy As String, _
            ByVal ParamArray aspParams() As SqlParameter) As clsDsWorkOrders
        Dim dsWorkOrders As clsDsWorkOrders
        Try
            Dim strSelect As String
            Dim prm As SqlParameter
            Dim listCriteria As New List(Of String)
            strSelect = "SELECT [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded], [DateExported] FROM [WorkOrders]"
            ' The filter is built exactly as in GetDataSetLike; only the ORDER BY step below
            ' differs.
            For Each prm In aspParams
                If prm.ParameterName.StartsWith("@") Then
                    If TypeOf prm.Value Is String Then
                        listCriteria.Add("[" & prm.ParameterName.Trim("@"c) _
                            & "]" _
                                & " " & "LIKE" & " " _
                            & prm.ParameterName)
                    Else
                        listCriteria.Add("[" & prm.ParameterName.Trim("@"c) _
                            & "]" _
                                & " " & "=" & " " _
                            & prm.ParameterName)
                    End If
                Else
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & prm.ParameterName)
                End If
            Next
            If listCriteria.Count > 0 Then
                strSelect &= " WHERE " & Join(listCriteria.ToArray(), " AND ")
            End If
            ' The sort clause cannot be sent as a parameter and goes into the SQL text verbatim,
            ' so it is checked here before being appended after the WHERE clause.
            ValidateOrderBy(strOrderBy)
            ' Example: strOrderBy "DateCreated DESC" with a string "@AssetCode" parameter gives
            ' "... WHERE [AssetCode] LIKE @AssetCode ORDER BY DateCreated DESC".
            strSelect &= " ORDER BY " & strOrderBy
            Using cn As New SqlConnection(g_strConnectionString)
                cn.Open()
                Using cm As New SqlCommand(strSelect, cn)
                    cm.Parameters.AddRange(aspParams)
                    Using da As New SqlDataAdapter(cm)
                        dsWorkOrders = New clsDsWorkOrders
                        da.Fill(dsWorkOrders, "WorkOrders")
                    End Using
                End Using
                cn.Close()
            End Using
        Catch excT As System.Threading.ThreadAbortException
            Throw
        Catch exc As Exception
            Throw New ApplicationException("clsDbWorkOrders.GetDataSet: Error retrieving data from table ""WorkOrders"": " & exc.Message, exc)
        End Try
        Return dsWorkOrders
    End Function

    ''' <summary>
    ''' Retrieves a view of a specific [WorkOrders] record.
    ''' </summary>
    ''' <param name="guidID">
    ''' Unique identifier for a given [WorkOrders] record.
    ''' </param>
    Friend Shared Function GetDataSet(ByVal guidID As Guid) As clsDsWorkOrders
        Dim dsWorkOrders As clsDsWorkOrders
        Try
            Dim strSelect As String
            ' The key is bound as @ID rather than concatenated; AddWithValue below infers a
            ' uniqueidentifier parameter type from the Guid.
            strSelect = "SELECT [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded], [DateExported] FROM [WorkOrders] WHERE [ID] = @ID"
            Using cn As New SqlConnection(g_strConnectionString)
                cn.Open()
                Using cm As New SqlCommand(strSelect, cn)
                    cm.Parameters.AddWithValue("@ID", guidID)
                    Using da As New SqlDataAdapter(cm)
                        ' An ID with no matching record yields an empty WorkOrders table rather
                        ' than an error.
                        dsWorkOrders = New clsDsWorkOrders
                        da.Fill(dsWorkOrders, "WorkOrders")
                    End Using
                End Using
                cn.Close()
            End Using
        Catch excT As System.Threading.ThreadAbortException
            Throw
        Catch exc As Exception
            Throw New ApplicationException("clsDbWorkOrders.GetDataSet: Error retrieving data from table ""WorkOrders"": " & exc.Message, exc)
        End Try
        Return dsWorkOrders
    End Function

    ''' <summary>
    ''' Retrieves a view of a specific [WorkOrders] record.
    ''' </summary>
    ''' <param name="guidID">
    ''' Unique identifier for a given [WorkOrders] record.
    ''' </param>
    ''' <param name="strOrderBy">
    ''' Sort conditions listed in the same format you would type into a SQL Server query.
    ''' E.g. "Name, NumberOfEmployees DESC, City"
    ''' </param>
    Friend Shared Function GetDataSetSort(ByVal strOrderBy As String, ByVal guidID As Guid) As clsDsWorkOrders
        Dim dsWorkOrders As clsDsWorkOrders
        Try
            Dim strSelect As String
            ' Validated before the string is built, so a rejected clause never reaches the SQL
            ' text.
            ValidateOrderBy(strOrderBy)
            ' The sort text follows the key filter, so the ordering only has an effect when more
            ' than one row carries the given ID.
            strSelect = "SELECT [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded], [DateExported] FROM [WorkOrders] WHERE [ID] = @ID ORDER BY " & strOrderBy
            Using cn As New SqlConnection(g_strConnectionString)
                cn.Open()
                Using cm As New SqlCommand(strSelect, cn)
                    cm.Parameters.AddWithValue("@ID", guidID)
                    Using da As New SqlDataAdapter(cm)
                        dsWorkOrders = New clsDsWorkOrders
                        da.Fill(dsWorkOrders, "WorkOrders")
                    End Using
                End Using
                cn.Close()
            End Using
        Catch excT As System.Threading.ThreadAbortException
            Throw
        Catch exc As Exception
            Throw New ApplicationException("clsDbWorkOrders.GetDataSet: Error retrieving data from table ""WorkOrders"": " & exc.Message, exc)
        End Try
        Return dsWorkOrders
    End Function

    ''' <summary>
    ''' Retrieves a view of a specific [WorkOrders] record.
    ''' </summary>
    ''' <param name="guidID">
    ''' Unique identifier for a given [WorkOrders] record.
    ''' </param>
    Friend Shared Function GetRecord(ByVal guidID As Guid) As clsDsWorkOrders
        Dim dsWorkOrders As clsDsWorkOrders
        Try
            Dim strSelect As String
            ' Runs the same query and returns the same kind of dataset as GetDataSet(Guid); the
            ' two differ only in the method name quoted in the error message.
            strSelect = "SELECT [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded], [DateExported] FROM [WorkOrders] WHERE [ID] = @ID"
            Using cn As New SqlConnection(g_strConnectionString)
                cn.Open()
                Using cm As New SqlCommand(strSelect, cn)
                    cm.Parameters.AddWithValue("@ID", guidID)
                    Using da As New SqlDataAdapter(cm)
                        dsWorkOrders = New clsDsWorkOrders
                        da.Fill(dsWorkOrders, "WorkOrders")
                    End Using
                End Using
                cn.Close()
            End Using
        Catch excT As System.Threading.ThreadAbortException
            Throw
        Catch exc As Exception
            Throw New ApplicationException("clsDbWorkOrders.GetRecord: Error retrieving data from table ""WorkOrders"": " & exc.Message, exc)
        End Try
        Return dsWorkOrders
    End Function

    ''' <summary>
    ''' Retrieves a view of [WorkOrders] records filtered by the given parameters.
    ''' </summary>
    ''' <param name="aspParams">
    ''' Array of filter parameters.
    ''' The = operator will be used on every parameter.
    ''' </param>
    Friend Shared Function GetRecord(ByVal ParamArray aspParams() As SqlParameter) As clsDsWorkOrders
        Dim dsWorkOrders As clsDsWorkOrders
        Try
            Dim strSelect As String
            Dim prm As SqlParameter
            Dim listCriteria As New List(Of String)
            strSelect = "SELECT [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded], [DateExported] FROM [WorkOrders]"
            ' Unlike the Like variants, every parameter gets =, String ones included, so a value
            ' "B%" matches only the literal text B%.
            For Each prm In aspParams
                If prm.ParameterName.StartsWith("@") Then
                    listCriteria.Add("[" & prm.ParameterName.Trim("@"c) _
                        & "]" _
                            & " " & "=" & " " _
                        & prm.ParameterName)
                Else
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & prm.ParameterName)
                End If
            Next
            If listCriteria.Count > 0 Then
                strSelect &= " WHERE " & Join(listCriteria.ToArray(), " AND ")
            End If
            Using cn As New SqlConnection(g_strConnectionString)
                cn.Open()
                Using cm As New SqlCommand(strSelect, cn)
                    ' As in the other filtered methods, each SqlParameter can sit in only one
                    ' command's collection, so pass fresh objects per call.
                    cm.Parameters.AddRange(aspParams)
                    Using da As New SqlDataAdapter(cm)
                        dsWorkOrders = New clsDsWorkOrders
                        da.Fill(dsWorkOrders, "WorkOrders")
                    End Using
                End Using
                cn.Close()
            End Using
        Catch excT As System.Threading.ThreadAbortException
            Throw
        Catch exc As Exception
            Throw New ApplicationException("clsDbWorkOrders.GetRecord: Error retrieving data from table ""WorkOrders"": " & exc.Message, exc)
        End Try
        Return dsWorkOrders
    End Function

    ''' <summary>
    ''' Retrieves a view of [WorkOrders] records filtered by the given parameters.
    ''' </summary>
    ''' <param name="aspParams">
    ''' Array of filter parameters.
    ''' If a parameter is a string type, the LIKE operator will be used on that parameter.
    ''' Otherwise, the = operator will be used on that parameter.
    ''' </param>
    Friend Shared Function GetRecordLike(ByVal ParamArray aspParams() As SqlParameter) As clsDsWorkOrders
        Dim dsWorkOrders As clsDsWorkOrders
        Try
            Dim strSelect As String
            Dim prm As SqlParameter
            Dim listCriteria As New List(Of String)
            strSelect = "SELECT [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded], [DateExported] FROM [WorkOrders]"
            ' Same LIKE-or-= rule as GetDataSetLike. Both methods build identical SQL and return
            ' the full result set, not a single record.
            For Each prm In aspParams
                If prm.ParameterName.StartsWith("@") Then
                    If TypeOf prm.Value Is String Then
                        listCriteria.Add("[" & prm.ParameterName.Trim("@"c) _
                            & "]" _
                                & " " & "LIKE" & " " _
                            & prm.ParameterName)
                    Else
                        listCriteria.Add("[" & prm.ParameterName.Trim("@"c) _
                            & "]" _
                                & " " & "=" & " " _
                            & prm.ParameterName)
                    End If
                Else
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & prm.ParameterName)
                End If
            Next
            If listCriteria.Count > 0 Then
                strSelect &= " WHERE " & Join(listCriteria.ToArray(), " AND ")
            End If
            Using cn As New SqlConnection(g_strConnectionString)
                cn.Open()
                Using cm As New SqlCommand(strSelect, cn)
                    cm.Parameters.AddRange(aspParams)
                    Using da As New SqlDataAdapter(cm)
                        dsWorkOrders = New clsDsWorkOrders
                        da.Fill(dsWorkOrders, "WorkOrders")
                    End Using
                End Using
                cn.Close()
            End Using
        Catch excT As System.Threading.ThreadAbortException
            Throw
        Catch exc As Exception
            Throw New ApplicationException("clsDbWorkOrders.GetRecord: Error retrieving data from table ""WorkOrders"": " & exc.Message, exc)
        End Try
        Return dsWorkOrders
    End Function

#End Region

#Region " DataRows "

    ''' <summary>
    ''' Returns the first row from the whole table, or Nothing if the table is empty; with no ORDER
    ''' BY, SQL gives no guarantee which row comes first. The caller's connection may be open or
    ''' closed: SqlDataAdapter.Fill opens a closed connection and closes it afterwards, and leaves
    ''' an open one open.
    ''' </summary>
    Friend Shared Function GetDataRow(ByVal scConnection As SqlConnection) As clsDrWorkOrders
        Dim drWorkOrders As clsDrWorkOrders = Nothing
        Try
            Dim strSelect As String
            strSelect = "SELECT [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded], [DateExported] FROM [WorkOrders]"
            ' No SqlTransaction is assigned to the command. If the caller's connection has a local
            ' transaction pending, SqlClient refuses to execute the command, and the error comes
            ' back wrapped.
            Using cm As New SqlCommand(strSelect, scConnection)
                Using da As New SqlDataAdapter(cm)
                    ' The table is disposed when this block ends, but the row taken from it is
                    ' still the value returned.
                    Using dt As New clsDtWorkOrders
                        da.Fill(dt)
                        If dt.Rows.Count > 0 Then
                            ' The cast relies on clsDtWorkOrders creating its rows as
                            ' clsDrWorkOrders; otherwise the InvalidCastException reaches the
                            ' caller wrapped in the ApplicationException below.
                            drWorkOrders = CType(dt.Rows(0), clsDbWorkOrders.clsDrWorkOrders)
                        End If
                    End Using
                End Using
            End Using
        Catch excT As System.Threading.ThreadAbortException
            Throw
        Catch exc As Exception
            Throw New ApplicationException("clsDbWorkOrders.GetDataRow: Error retrieving data from table ""WorkOrders"": " & exc.Message, exc)
        End Try
        ' Nothing when no row was read, so callers must test for Nothing before using the result.
        Return drWorkOrders
    End Function

    ''' <summary>
    ''' Same as the unfiltered overload but with an = test per parameter. Only the first matching
    ''' row is returned, and which one is unspecified when several match.
    ''' </summary>
    Friend Shared Function GetDataRow(ByVal scConnection As SqlConnection, _
        ByVal ParamArray aspParams() As SqlParameter) As clsDrWorkOrders

        Dim drWorkOrders As clsDrWorkOrders = Nothing
        Try
            Dim strSelect As String
            Dim prm As SqlParameter
            Dim listCriteria As New List(Of String)
            strSelect = "SELECT [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded], [DateExported] FROM [WorkOrders]"
            For Each prm In aspParams
                If prm.ParameterName.StartsWith("@") Then
                    ' String values get = here too; GetDataRowLike is the variant that switches
                    ' strings to LIKE.
                    listCriteria.Add("[" & prm.ParameterName.Trim("@"c) _
                        & "]" _
                            & " " & "=" & " " _
                        & prm.ParameterName)
                Else
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & prm.ParameterName)
                End If
            Next
            If listCriteria.Count > 0 Then
                strSelect &= " WHERE " & Join(listCriteria.ToArray(), " AND ")
            End If
            Using cm As New SqlCommand(strSelect, scConnection)
                ' Parameters go onto this command in the order given; the WHERE text refers to
                ' them by name, so order does not affect matching.
                cm.Parameters.AddRange(aspParams)
                Using da As New SqlDataAdapter(cm)
                    Using dt As New clsDtWorkOrders
                        da.Fill(dt)
                        If dt.Rows.Count > 0 Then
                            drWorkOrders = CType(dt.Rows(0), clsDbWorkOrders.clsDrWorkOrders)
                        End If
                    End Using
                End Using
            End Using
        Catch excT As System.Threading.ThreadAbortException
            Throw
        Catch exc As Exception
            Throw New ApplicationException("clsDbWorkOrders.GetDataRow: Error retrieving data from table ""WorkOrders"": " & exc.Message, exc)
        End Try
        Return drWorkOrders
    End Function

    ''' <summary>
    ''' Builds its filter like GetDataSetLike but returns only the first matching row, or Nothing. A
    ''' broad pattern such as "%" on a string column can match many rows and still yields just one.
    ''' </summary>
    Friend Shared Function GetDataRowLike(ByVal scConnection As SqlConnection, _
        ByVal ParamArray aspParams() As SqlParameter) As clsDrWorkOrders

        Dim drWorkOrders As clsDrWorkOrders = Nothing
        Try
            Dim strSelect As String
            Dim prm As SqlParameter
            Dim listCriteria As New List(Of String)
            strSelect = "SELECT [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded], [DateExported] FROM [WorkOrders]"
            For Each prm In aspParams
                If prm.ParameterName.StartsWith("@") Then
                    ' LIKE for String values, = for all others, the same rule as the dataset Like
                    ' methods.
                    If TypeOf prm.Value Is String Then
                        listCriteria.Add("[" & prm.ParameterName.Trim("@"c) _
                            & "]" _
                                & " " & "LIKE" & " " _
                            & prm.ParameterName)
                    Else
                        listCriteria.Add("[" & prm.ParameterName.Trim("@"c) _
                            & "]" _
                                & " " & "=" & " " _
                            & prm.ParameterName)
                    End If
                Else
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & prm.ParameterName)
                End If
            Next
            If listCriteria.Count > 0 Then
                strSelect &= " WHERE " & Join(listCriteria.ToArray(), " AND ")
            End If
            Using cm As New SqlCommand(strSelect, scConnection)
                cm.Parameters.AddRange(aspParams)
                Using da As New SqlDataAdapter(cm)
                    Using dt As New clsDtWorkOrders
                        da.Fill(dt)
                        If dt.Rows.Count > 0 Then
                            drWorkOrders = CType(dt.Rows(0), clsDbWorkOrders.clsDrWorkOrders)
                        End If
                    End Using
                End Using
            End Using
        Catch excT As System.Threading.ThreadAbortException
            Throw
        Catch exc As Exception
            Throw New ApplicationException("clsDbWorkOrders.GetDataRow: Error retrieving data from table ""WorkOrders"": " & exc.Message, exc)
        End Try
        Return drWorkOrders
    End Function

    ''' <summary>
    ''' Retrieves a specific [WorkOrders] record by primary key.
    ''' </summary>
    ''' <param name="scConnection">
    ''' The connection to the database.
    ''' </param>
    ''' <param name="guidID">
    ''' Unique identifier for a given [WorkOrders] record.
    ''' </param>
    Friend Shared Function GetDataRow(ByVal scConnection As SqlConnection, _
            ByVal guidID As Guid) As clsDrWorkOrders
        Dim drWorkOrders As clsDrWorkOrders = Nothing
        Try
            Dim strSelect As String
            ' Filtering by key returns the rows carrying this ID, and the first of them is taken;
            ' Nothing when the ID is absent.
            strSelect = "SELECT [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded], [DateExported] FROM [WorkOrders] WHERE [ID] = @ID"
            Using cm As New SqlCommand(strSelect, scConnection)
                ' Bound by name to the @ID in the text above; AddWithValue types it from the Guid.
                cm.Parameters.AddWithValue("@ID", guidID)
                Using da As New SqlDataAdapter(cm)
                    Using dt As New clsDtWorkOrders
                        da.Fill(dt)
                        If dt.Rows.Count > 0 Then
                            drWorkOrders = CType(dt.Rows(0), clsDbWorkOrders.clsDrWorkOrders)
                        End If
                    End Using
                End Using
            End Using
        Catch excT As System.Threading.ThreadAbortException
            Throw
        Catch exc As Exception
            Throw New ApplicationException("clsDbWorkOrders.GetDataRow: Error retrieving data from table ""WorkOrders"": " & exc.Message, exc)
        End Try
        Return drWorkOrders
    End Function

#End Region

#Region " DataTables "

    ''' <summary>
    ''' Loads every row of WorkOrders into a new clsDtWorkOrders on the caller's connection. An
    ''' empty table yields an empty clsDtWorkOrders, never Nothing. The returned table is not
    ''' disposed here, so the caller owns it.
    ''' </summary>
    Friend Shared Function GetDataTable(ByVal scConnection As SqlConnection) As clsDtWorkOrders
        Dim dtWorkOrders As clsDtWorkOrders
        Try
            Dim strSelect As String
            strSelect = "SELECT [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded], [DateExported] FROM [WorkOrders]"
            Using cm As New SqlCommand(strSelect, scConnection)
                Using da As New SqlDataAdapter(cm)
                    dtWorkOrders = New clsDtWorkOrders
                    ' Fill opens the caller's connection only if it is closed and restores that
                    ' state afterwards.
                    da.Fill(dtWorkOrders)
                End Using
            End Using
        Catch excT As System.Threading.ThreadAbortException
            Throw
        Catch exc As Exception
            Throw New ApplicationException("clsDbWorkOrders.GetDataTable: Error retrieving data from table ""WorkOrders"": " & exc.Message, exc)
        End Try
        Return dtWorkOrders
    End Function

    ''' <summary>
    ''' Takes the sort first and the connection second. Only the sort text comes from outside the
    ''' SQL literal, so it is validated before concatenation.
    ''' </summary>
    Friend Shared Function GetDataTableSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection) As clsDtWorkOrders
        Dim dtWorkOrders As clsDtWorkOrders
        Try
            Dim strSelect As String
            ValidateOrderBy(strOrderBy)
            ' Example: strOrderBy "[WorkOrderNo], DateCreated DESC" yields "... FROM [WorkOrders]
            ' ORDER BY [WorkOrderNo], DateCreated DESC".
            strSelect = "SELECT [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded], [DateExported] FROM [WorkOrders] ORDER BY " & strOrderBy
            Using cm As New SqlCommand(strSelect, scConnection)
                Using da As New SqlDataAdapter(cm)
                    dtWorkOrders = New clsDtWorkOrders
                    da.Fill(dtWorkOrders)
                End Using
            End Using
        Catch excT As System.Threading.ThreadAbortException
            Throw
        Catch exc As Exception
            Throw New ApplicationException("clsDbWorkOrders.GetDataTable: Error retrieving data from table ""WorkOrders"": " & exc.Message, exc)
        End Try
        Return dtWorkOrders
    End Function

    Friend Shared Function GetDataTable(ByVal scConnection As SqlConnection, ByVal ParamArray aspParams() As SqlParameter) As clsDtWorkOrders
        Dim dtWorkOrders As clsDtWorkOrders
        Try
            Dim strSelect As String
            Dim prm As SqlParameter
            Dim listCriteria As New List(Of String)
            strSelect = "SELECT [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded], [DateExported] FROM [WorkOrders]"
            For Each prm In aspParams
                If prm.ParameterName.StartsWith("@") Then
                    listCriteria.Add("[" & prm.ParameterName.Trim("@"c) _
                        & "]" _
                            & " " & "=" & " " _
                        & prm.ParameterName)
                Else
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & prm.ParameterName)
                End If
            Next
            If listCriteria.Count > 0 Then
                strSelect &= " WHERE " & Join(listCriteria.ToArray(), " AND ")
            End If
            Using cm As New SqlCommand(strSelect, scConnection)
                cm.Parameters.AddRange(aspParams)
                Using da As New SqlDataAdapter(cm)
                    ' A new table on each call, so results from separate calls never mix.
                    dtWorkOrders = New clsDtWorkOrders
                    da.Fill(dtWorkOrders)
                End Using
            End Using
        Catch excT As System.Threading.ThreadAbortException
            Throw
        Catch exc As Exception
            Throw New ApplicationException("clsDbWorkOrders.GetDataTable: Error retrieving data from table ""WorkOrders"": " & exc.Message, exc)
        End Try
        Return dtWorkOrders
    End Function

    ''' <summary>
    ''' Combines the = filter of GetDataTable(scConnection, aspParams) with a validated sort. A
    ''' parameter name without a leading '@' throws before ValidateOrderBy runs, so that error is
    ''' reported first even when the sort clause is also invalid.
    ''' </summary>
    Friend Shared Function GetDataTableSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection, ByVal ParamArray aspParams() As SqlParameter) As clsDtWorkOrders
        Dim dtWorkOrders As clsDtWorkOrders
        Try
            Dim strSelect As String
            Dim prm As SqlParameter
            Dim listCriteria As New List(Of String)
            strSelect = "SELECT [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded], [DateExported] FROM [WorkOrders]"
            For Each prm In aspParams
                If prm.ParameterName.StartsWith("@") Then
                    listCriteria.Add("[" & prm.ParameterName.Trim("@"c) _
                        & "]" _
                            & " " & "=" & " " _
                        & prm.ParameterName)
                Else
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & prm.ParameterName)
                End If
            Next
            If listCriteria.Count > 0 Then
                strSelect &= " WHERE " & Join(listCriteria.ToArray(), " AND ")
            End If
            ValidateOrderBy(strOrderBy)
            ' Example: "@IsExported" = False with sort "[DateCreated]" ends the text with "WHERE
            ' [IsExported] = @IsExported ORDER BY [DateCreated]".
            strSelect &= " ORDER BY " & strOrderBy
            Using cm As New SqlCommand(strSelect, scConnection)
                cm.Parameters.AddRange(aspParams)
                Using da As New SqlDataAdapter(cm)
                    dtWorkOrders = New clsDtWorkOrders
                    da.Fill(dtWorkOrders)
                End Using
            End Using
        Catch excT As System.Threading.ThreadAbortException
            Throw
        Catch exc As Exception
            Throw New ApplicationException("clsDbWorkOrders.GetDataTable: Error retrieving data from table ""WorkOrders"": " & exc.Message, exc)
        End Try
        Return dtWorkOrders
    End Function

#End Region

    ''' <summary>
    ''' Allows only column names, brackets, dots, commas and sort keywords in a sort clause.
    ''' </summary>
    Private Shared Sub ValidateOrderBy(ByVal strOrderBy As String)
        ' Callers must pass a non-empty sort clause. A null clause skips the check and an empty
        ' one matches the pattern, so both get through here. The caller then appends a bare "
        ' ORDER BY ", which the server rejects. Each comma-separated item must be one column
        ' name, plain (\w, Unicode included) or in square brackets, optionally dotted, followed
        ' by at most ASC or DESC.
        ' Example: "[WorkOrderNo] DESC, DateCreated" passes, but any quote, semicolon, hyphen or
        ' parenthesis throws.
        If strOrderBy IsNot Nothing AndAlso Not clsMethods.IsColumnSortList(strOrderBy, True) Then
            ' Raised inside each caller's Try, so outside code receives it wrapped in that
            ' caller's ApplicationException, with this one as InnerException.
            Throw New ApplicationException("Invalid sort clause: " & strOrderBy)
        End If
    End Sub

End Class
