Imports Valtatia.IP.Manager.mdlFunctions
Imports System.Data.SqlClient
Imports Infragistics.Win.UltraWinGrid
Partial Friend NotInheritable Class clsDbWorkOrders
#Region "Methods"
    Friend Shared Function GetDataSetLike(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal ParamArray aspParams() As SqlParameter) As clsDsWorkOrders
        Try
            Dim aslWHERE As New List(Of String)
            Dim strSQL As String = "SELECT [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded], [DateExported] FROM [WorkOrders]"

            For Each spParam As SqlParameter In aspParams
                ' The name doubles as both column name and placeholder, so without a leading '@'
                ' the SQL placeholder would be invalid; it fails early with a clear message
                ' instead.
                If spParam.ParameterName.StartsWith("@") = False Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                End If
                If TypeOf (spParam.Value) Is String Then
                    ' Trim strips '@' from both ends of the name; only the leading one is
                    ' expected, and the bracketed result must match a real column name.
                    aslWHERE.Add("[" & spParam.ParameterName.Trim(New Char() {"@"c}) & "] LIKE " & spParam.ParameterName)
                Else
                    aslWHERE.Add("[" & spParam.ParameterName.Trim(New Char() {"@"c}) & "] = " & spParam.ParameterName)
                End If
            Next

            If aslWHERE.Count > 0 Then
                ' Terms are joined with AND, so every supplied condition must hold for a row to be
                ' returned.
                strSQL &= " WHERE " & Join(aslWHERE.ToArray, " AND ")
            End If

            Using cmdDb As New SqlCommand(strSQL, scConnection, stTransaction)

                ' The caller's SqlParameter objects themselves are added to this command, so their
                ' names must match the placeholders built above exactly.
                cmdDb.Parameters.AddRange(aspParams)

                Using daDb As New SqlDataAdapter(cmdDb)

                    GetDataSetLike = New clsDsWorkOrders
                    ' Fill targets the table named WorkOrders, so the rows land in that table of
                    ' the typed data set rather than in a new generic table.
                    daDb.Fill(GetDataSetLike, "WorkOrders")

                End Using

            End Using

        Catch expError As Threading.ThreadAbortException
            ' ThreadAbortException is rethrown unchanged so that thread aborts are not wrapped.
            ' This catch has to stay above the general Exception catch, which would otherwise take
            ' it.
            Throw
        Catch expError As Exception
            ' Any other failure is wrapped with the table name added, and the original exception
            ' is kept as the inner exception for diagnosis.
            Throw New ApplicationException("clsDbWorkOrders.GetDataSet: Error retrieving data from table ""WorkOrders"": " & expError.Message, expError)
        End Try
    End Function
    ''' <summary>
    ''' Same filter building as GetDataSetLike, followed by an ORDER BY clause. strOrderBy is placed
    ''' into the SQL text as given, so it must be a valid ORDER BY list such as "[DateCreated]
    ''' DESC".
    ''' </summary>
    Friend Shared Function GetDataSetLikeSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal ParamArray aspParams() As SqlParameter) As clsDsWorkOrders
        Try
            Dim aslWHERE As New List(Of String)
            Dim strSQL As String = "SELECT [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded], [DateExported] FROM [WorkOrders]"

            For Each spParam As SqlParameter In aspParams
                If spParam.ParameterName.StartsWith("@") = False Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                End If
                If TypeOf (spParam.Value) Is String Then
                    aslWHERE.Add("[" & spParam.ParameterName.Trim(New Char() {"@"c}) & "] LIKE " & spParam.ParameterName)
                Else
                    aslWHERE.Add("[" & spParam.ParameterName.Trim(New Char() {"@"c}) & "] = " & spParam.ParameterName)
                End If
            Next

            If aslWHERE.Count > 0 Then
                strSQL &= " WHERE " & Join(aslWHERE.ToArray, " AND ")
            End If

            ' ORDER BY is appended unconditionally, so an empty strOrderBy leaves "ORDER BY" with
            ' nothing after it and the query fails.
            strSQL &= " ORDER BY " & strOrderBy

            Using cmdDb As New SqlCommand(strSQL, scConnection, stTransaction)

                cmdDb.Parameters.AddRange(aspParams)

                Using daDb As New SqlDataAdapter(cmdDb)

                    GetDataSetLikeSort = New clsDsWorkOrders
                    daDb.Fill(GetDataSetLikeSort, "WorkOrders")

                End Using

            End Using

        Catch expError As Threading.ThreadAbortException
            Throw
        Catch expError As Exception
            Throw New ApplicationException("clsDbWorkOrders.GetDataSet: Error retrieving data from table ""WorkOrders"": " & expError.Message, expError)
        End Try
    End Function

    ''' <summary>
    ''' Loads the rows whose ID equals guidID into a fresh typed data set. An unknown ID gives an
    ''' empty WorkOrders table rather than an error.
    ''' </summary>
    Friend Shared Function GetDataSet(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal guidID As Guid) As clsDsWorkOrders
        Try

            Dim strSQL As String = "SELECT [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded], [DateExported] FROM [WorkOrders]" & " WHERE [ID] = @ID"

            Using cmdDb As New SqlCommand(strSQL, scConnection, stTransaction)

                cmdDb.Parameters.AddWithValue("@ID", guidID)

                Using daDb As New SqlDataAdapter(cmdDb)

                    GetDataSet = New clsDsWorkOrders
                    daDb.Fill(GetDataSet, "WorkOrders")

                End Using

            End Using

        Catch expError As Threading.ThreadAbortException
            Throw
        Catch expError As Exception
            Throw New ApplicationException("clsDbWorkOrders.GetDataSet: Error retrieving data from table ""WorkOrders"": " & expError.Message, expError)
        End Try
    End Function

    ''' <summary>
    ''' Runs the same ID query as GetDataSet; only the method name in the wrapped error message
    ''' differs.
    ''' </summary>
    Friend Shared Function GetRecord(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal guidID As Guid) As clsDsWorkOrders
        Try

            Dim strSQL As String = "SELECT [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded], [DateExported] FROM [WorkOrders]" & " WHERE [ID] = @ID"

            Using cmdDb As New SqlCommand(strSQL, scConnection, stTransaction)

                cmdDb.Parameters.AddWithValue("@ID", guidID)

                Using daDb As New SqlDataAdapter(cmdDb)

                    GetRecord = New clsDsWorkOrders
                    daDb.Fill(GetRecord, "WorkOrders")

                End Using

            End Using

        Catch expError As Threading.ThreadAbortException
            Throw
        Catch expError As Exception
            Throw New ApplicationException("clsDbWorkOrders.GetRecord: Error retrieving data from table ""WorkOrders"": " & expError.Message, expError)
        End Try
    End Function

    Friend Shared Function GetRecord(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal ParamArray aspParams() As SqlParameter) As clsDsWorkOrders
        Try
            Dim aslWHERE As New List(Of String)
            Dim strSQL As String = "SELECT [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded], [DateExported] FROM [WorkOrders]"

            For Each spParam As SqlParameter In aspParams
                If spParam.ParameterName.StartsWith("@") = False Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                End If
                aslWHERE.Add("[" & spParam.ParameterName.Trim(New Char() {"@"c}) & "] = " & spParam.ParameterName)
            Next

            If aslWHERE.Count > 0 Then
                strSQL &= " WHERE " & Join(aslWHERE.ToArray, " AND ")
            End If

            Using cmdDb As New SqlCommand(strSQL, scConnection, stTransaction)

                cmdDb.Parameters.AddRange(aspParams)

                Using daDb As New SqlDataAdapter(cmdDb)

                    GetRecord = New clsDsWorkOrders
                    daDb.Fill(GetRecord, "WorkOrders")

                End Using

            End Using

        Catch expError As Threading.ThreadAbortException
            Throw
        Catch expError As Exception
            Throw New ApplicationException("clsDbWorkOrders.GetRecord: Error retrieving data from table ""WorkOrders"": " & expError.Message, expError)
        End Try
    End Function

    ''' <summary>
    ''' Same filter logic as GetDataSetLike, in which strings match with LIKE and other values with
    ''' =; it differs only in the wrapped error message.
    ''' </summary>
    Friend Shared Function GetRecordLike(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal ParamArray aspParams() As SqlParameter) As clsDsWorkOrders
        Try
            Dim aslWHERE As New List(Of String)
            Dim strSQL As String = "SELECT [ID], [AutoID], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [EntityCode], [BayName], [IsUploaded], [IsExported], [IsActive], [DateInvoiced], [DateCreated], [DateUploaded], [DateExported] FROM [WorkOrders]"

            For Each spParam As SqlParameter In aspParams
                If spParam.ParameterName.StartsWith("@") = False Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                End If
                If TypeOf (spParam.Value) Is String Then
                    aslWHERE.Add("[" & spParam.ParameterName.Trim(New Char() {"@"c}) & "] LIKE " & spParam.ParameterName)
                Else
                    aslWHERE.Add("[" & spParam.ParameterName.Trim(New Char() {"@"c}) & "] = " & spParam.ParameterName)
                End If
            Next

            If aslWHERE.Count > 0 Then
                strSQL &= " WHERE " & Join(aslWHERE.ToArray, " AND ")
            End If

            Using cmdDb As New SqlCommand(strSQL, scConnection, stTransaction)

                cmdDb.Parameters.AddRange(aspParams)

                Using daDb As New SqlDataAdapter(cmdDb)

                    GetRecordLike = New clsDsWorkOrders
                    daDb.Fill(GetRecordLike, "WorkOrders")

                End Using

            End Using

        Catch expError As Threading.ThreadAbortException
            Throw
        Catch expError As Exception
            Throw New ApplicationException("clsDbWorkOrders.GetRecord: Error retrieving data from table ""WorkOrders"": " & expError.Message, expError)
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection from g_strConnectionString and deletes by ID outside any
    ''' transaction. A missing ID affects zero rows without raising an error.
    ''' </summary>
    Friend Shared Sub Delete(ByVal guidID As Guid)
        Try
            Dim strSQL As String

            strSQL = "DELETE FROM [WorkOrders]" & " WHERE [ID] = @ID"
            Using cnDb As New SqlConnection(g_strConnectionString)

                cnDb.Open()

                Using cmdDb As New SqlCommand(strSQL, cnDb)

                    cmdDb.Parameters.AddWithValue("@ID", guidID)
                    cmdDb.ExecuteNonQuery()

                End Using

                ' Close is explicit, but the enclosing Using would also close the connection when
                ' it is disposed.
                cnDb.Close()

            End Using


        Catch expError As Threading.ThreadAbortException
            Throw
        Catch expError As Exception
            Throw New ApplicationException("clsDbWorkOrders.Delete: Error deleting data from table ""WorkOrders"": " & expError.Message, expError)
        End Try
    End Sub

    ''' <summary>
    ''' Uses the caller's connection, which must already be open; no transaction is attached, so
    ''' this overload suits connections that have no pending local transaction.
    ''' </summary>
    Friend Shared Sub Delete(ByVal scConnection As SqlConnection, ByVal guidID As Guid)
        Try

            Dim strSQL As String = "DELETE FROM [WorkOrders]" & " WHERE [ID] = @ID"

            Using cmdDb As New SqlCommand(strSQL, scConnection)

                cmdDb.Parameters.AddWithValue("@ID", guidID)
                cmdDb.ExecuteNonQuery()

            End Using

        Catch expError As Threading.ThreadAbortException
            Throw
        Catch expError As Exception
            Throw New ApplicationException("clsDbWorkOrders.Delete: Error deleting data from table ""WorkOrders"": " & expError.Message, expError)
        End Try
    End Sub

    ''' <summary>
    ''' Transaction-aware overload: the delete joins stTransaction, so it takes effect only if the
    ''' caller commits.
    ''' </summary>
    Friend Shared Sub Delete(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal guidID As Guid)
        Try

            Dim strSQL As String = "DELETE FROM [WorkOrders]" & " WHERE [ID] = @ID"

            Using cmdDb As New SqlCommand(strSQL, scConnection, stTransaction)

                cmdDb.Parameters.AddWithValue("@ID", guidID)
                cmdDb.ExecuteNonQuery()

            End Using

        Catch expError As Threading.ThreadAbortException
            Throw
        Catch expError As Exception
            Throw New ApplicationException("clsDbWorkOrders.Delete: Error deleting data from table ""WorkOrders"": " & expError.Message, expError)
        End Try
    End Sub
#End Region
    ''' <summary>
    ''' Returns active work orders, newest first, in a plain DataTable named Orders, using its own
    ''' connection. By default it also drops rows already uploaded, where a NULL IsUploaded counts
    ''' as not uploaded.
    ''' </summary>
    Friend Shared Function GetWorkOrderListForUploading(Optional ByVal blnExcludeUploadedOrders As Boolean = True) As DataTable
        Try
            Dim strSQL As String = "SELECT [ID], [EntityCode], [AccountNumber], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [IsUploaded], [DateInvoiced], [DateCreated], [DateUploaded], [DateExported], [AutoID], [IsExported], [IsPartsRequest] FROM [WorkOrders]"
            strSQL += " WHERE [IsActive]=1"
            If blnExcludeUploadedOrders Then
                ' NULL is tested separately because "[IsUploaded]=0" alone would not match rows
                ' where the flag was never set.
                strSQL += " AND ([IsUploaded] IS NULL OR [IsUploaded]=0)"
            End If
            strSQL += " ORDER BY [DateCreated] DESC"

            Using scConnection As SqlConnection = New SqlConnection(g_strConnectionString)
                scConnection.Open()
                Using cmdDb As SqlCommand = New SqlCommand(strSQL, scConnection)
                    Using daDb As SqlDataAdapter = New SqlDataAdapter(cmdDb)
                        GetWorkOrderListForUploading = New DataTable("Orders")
                        daDb.Fill(GetWorkOrderListForUploading)
                    End Using
                End Using
                scConnection.Close()
            End Using


        Catch expError As Exception
            Throw New ApplicationException("clsDbWorkOrders.GetWorkOrderList: Error retrieving data from table ""WorkOrders"": " & expError.Message, expError)
        End Try
    End Function

    ''' <summary>
    ''' Builds the query from optional filters, and each clause has a matching parameter added
    ''' further down under the same condition; the two blocks must stay in step. strWorkOrderNo and
    ''' strEntityCode must not be Nothing, because Length and ToUpper are called on them.
    ''' </summary>
    Friend Shared Function GetWorkOrderList(ByVal dtFromDate As System.Nullable(Of Date), ByVal dtToDate As System.Nullable(Of Date), ByVal strWorkOrderNo As String, ByVal strEntityCode As String, Optional ByVal blnIncludeExportedOrder As Boolean = False, Optional ByVal blnIsPartsRequest As Boolean = False) As DataTable
        Try
            Dim strSQL As String = "SELECT [ID], [EntityCode], [AccountNumber], [PurchaseOrderNo], [WorkOrderNo], [AssetCode], [IsUploaded], [DateInvoiced], [DateCreated], [DateUploaded], [AutoID], [IsExported], [DateExported] FROM [WorkOrders]"

            strSQL += " WHERE [IsActive]=1"

            If blnIncludeExportedOrder = False Then
                ' Unless exported orders are requested, rows whose IsExported is 0 or NULL are
                ' kept.
                strSQL += " AND ([IsExported]=0 OR [IsExported] IS NULL)"
            End If

            ' Parts-request rows and ordinary rows are mutually exclusive here: True keeps only
            ' IsPartsRequest = 1, and False keeps 0 or NULL.
            If blnIsPartsRequest = True Then
                strSQL += " AND [IsPartsRequest]=1"
            Else
                strSQL += " AND ([IsPartsRequest]=0 OR [IsPartsRequest] IS NULL)"
            End If

            If dtFromDate.HasValue Then
                ' The range is half-open, so DateCreated must be at or after FromDate and strictly
                ' before ToDate. The filter is driven only by dtFromDate.HasValue, yet it uses
                ' dtToDate as well.
                strSQL += " AND ([DateCreated] >= @FromDate AND [DateCreated] < @ToDate )"
            End If

            ' The work-order filter is a substring match; for example "123" becomes the pattern
            ' "%123%" below and matches "WO-1234".
            If strWorkOrderNo.Length > 0 Then
                strSQL += " AND [WorkOrderNo] LIKE @WorkOrderNo"
            End If

            ' "ALL", in any letter case, turns the entity filter off.
            If strEntityCode.ToUpper <> "ALL" Then
                strSQL += " AND [EntityCode] = @EntityCode"
            End If

            strSQL += " ORDER BY [DateCreated] DESC"

            Using scConnection As SqlConnection = New SqlConnection(g_strConnectionString)
                scConnection.Open()
                Using cmdDb As SqlCommand = New SqlCommand(strSQL, scConnection)

                    If dtFromDate.HasValue Then
                        cmdDb.Parameters.Add(New SqlParameter("@FromDate", dtFromDate))
                        cmdDb.Parameters.Add(New SqlParameter("@ToDate", dtToDate))
                    End If

                    If strWorkOrderNo.Length > 0 Then
                        ' The wildcards are added to the value rather than to the SQL text, so the
                        ' user's input stays a parameter.
                        cmdDb.Parameters.Add(New SqlParameter("@WorkOrderNo", "%" & strWorkOrderNo & "%"))
                    End If

                    If strEntityCode.ToUpper <> "ALL" Then
                        cmdDb.Parameters.Add(New SqlParameter("@EntityCode", strEntityCode))
                    End If

                    Using daDb As SqlDataAdapter = New SqlDataAdapter(cmdDb)
                        GetWorkOrderList = New DataTable("WorkOrders")
                        daDb.Fill(GetWorkOrderList)
                    End Using
                End Using
                scConnection.Close()
            End Using

        Catch expError As Exception
            Throw New ApplicationException("clsDbWorkOrders.GetWorkOrderList: Error retrieving data from table ""WorkOrders"": " & expError.Message, expError)
        End Try
    End Function

    ''' <summary>
    ''' Sets IsExported and stamps DateExported with the local DateTime.Now on every row whose
    ''' WorkOrderNo is in the parsed list, regardless of IsActive. An empty list raises an
    ''' ArgumentException, which the Catch below wraps in an ApplicationException.
    ''' </summary>
    Friend Shared Sub MarkWorkOrderAsExported(ByVal strFilterWorkOrder As String)
        Try
            Dim strSQL As String = "UPDATE [WorkOrders] "
            strSQL &= " SET [IsExported]=@IsExported, [DateExported]=@DateExported"
            Dim aslWorkOrders As List(Of String) = SplitValueList(strFilterWorkOrder)
            If aslWorkOrders.Count = 0 Then
                Throw New ArgumentException("No work order numbers given.")
            End If
            Dim aslParamNames As New List(Of String)
            For intIndex As Integer = 0 To aslWorkOrders.Count - 1
                ' One placeholder per value: three values give "IN (@WorkOrderNo0, @WorkOrderNo1,
                ' @WorkOrderNo2)", so each number is sent as its own parameter.
                aslParamNames.Add("@WorkOrderNo" & intIndex.ToString)
            Next
            strSQL &= " WHERE [WorkOrderNo] IN (" & Join(aslParamNames.ToArray, ", ") & ")"

            Using scConnection As SqlConnection = New SqlConnection(g_strConnectionString)
                scConnection.Open()
                Using cmdDb As SqlCommand = New SqlCommand(strSQL, scConnection)

                    cmdDb.Parameters.Add(New SqlParameter("@IsExported", True))
                    cmdDb.Parameters.Add(New SqlParameter("@DateExported", DateTime.Now))
                    For intIndex As Integer = 0 To aslWorkOrders.Count - 1
                        ' Placeholder names and values are paired by the same index, so both lists
                        ' must keep the order produced by SplitValueList.
                        cmdDb.Parameters.Add(New SqlParameter(aslParamNames(intIndex), aslWorkOrders(intIndex)))
                    Next

                    cmdDb.ExecuteNonQuery()
                End Using
                scConnection.Close()
            End Using


        Catch expError As Exception
            Throw New ApplicationException("clsDbWorkOrders.MarkWorkOrderAsExported: Error retrieving data from table ""WorkOrders"": " & expError.Message, expError)
        End Try
    End Sub

    ''' <summary>
    ''' Parses a comma-separated list in which each entry is either bare text or a SQL-style quoted
    ''' string, optionally prefixed with N or n, and inside quotes a doubled quote stands for one
    ''' quote. For example, "N'A''B', C1 ,'x'" yields "A'B", "C1" and "x". An empty or
    ''' all-whitespace input gives an empty list.
    ''' </summary>
    Private Shared Function SplitValueList(ByVal strList As String) As List(Of String)
        Dim aslValues As New List(Of String)
        Dim intPos As Integer = 0
        Dim intLength As Integer = strList.Length
        Do While intPos < intLength
            Do While intPos < intLength AndAlso Char.IsWhiteSpace(strList(intPos))
                intPos += 1
            Loop
            ' Stops when only whitespace remains, so a trailing comma such as "a," yields just "a"
            ' with no empty last entry.
            If intPos >= intLength Then Exit Do
            ' N is skipped only when a quote follows it directly; an unquoted value like "Nx"
            ' keeps its leading N.
            If (strList(intPos) = "N"c OrElse strList(intPos) = "n"c) AndAlso intPos + 1 < intLength AndAlso strList(intPos + 1) = "'"c Then
                intPos += 1
            End If
            Dim strValue As String
            If strList(intPos) = "'"c Then
                Dim sbValue As New System.Text.StringBuilder
                intPos += 1
                Do
                    If intPos >= intLength Then
                        ' The input ended before the closing quote, as in "'abc".
                        Throw New ArgumentException("Unterminated value in list: " & strList)
                    End If
                    If strList(intPos) = "'"c Then
                        ' A doubled quote is one literal quote, and both characters are consumed;
                        ' a single quote ends the value.
                        If intPos + 1 < intLength AndAlso strList(intPos + 1) = "'"c Then
                            sbValue.Append("'"c)
                            intPos += 2
                        Else
                            intPos += 1
                            Exit Do
                        End If
                    Else
                        sbValue.Append(strList(intPos))
                        intPos += 1
                    End If
                Loop
                strValue = sbValue.ToString
                Do While intPos < intLength AndAlso Char.IsWhiteSpace(strList(intPos))
                    intPos += 1
                Loop
                ' Only whitespace and then a comma, or the end of the input, may follow a closing
                ' quote; "'a' b" is rejected.
                If intPos < intLength AndAlso strList(intPos) <> ","c Then
                    Throw New ArgumentException("Invalid value list: " & strList)
                End If
            Else
                ' Bare values run to the next comma, or to the end, and are trimmed. "a,,b"
                ' therefore gives an empty middle entry.
                Dim intComma As Integer = strList.IndexOf(","c, intPos)
                If intComma < 0 Then intComma = intLength
                strValue = strList.Substring(intPos, intComma - intPos).Trim
                intPos = intComma
            End If
            aslValues.Add(strValue)
            ' Steps past the comma that ended this value; at the end of the input this moves
            ' intPos beyond intLength, which ends the loop.
            intPos += 1
        Loop
        Return aslValues
    End Function

#Region "clsDtWorkOrders"
    Partial Friend Class clsDtWorkOrders
        Inherits TypedTableBase(Of clsDrWorkOrders)

#Region "Constructors"
        ''' <summary>
        ''' Builds a standalone WorkOrders table; column setup runs between BeginInit and EndInit.
        ''' </summary>
        Public Sub New()
            Me.TableName = "WorkOrders"
            Me.BeginInit()
            Me.InitClass()
            Me.EndInit()
        End Sub
        ''' <summary>
        ''' Copies only table-level settings from an existing table, not its columns or rows. The
        ''' table must belong to a DataSet, since its DataSet is read here. Case sensitivity, locale
        ''' and namespace are set only when they differ from the owning DataSet's values; otherwise
        ''' they are left to be inherited.
        ''' </summary>
        Friend Sub New(ByVal table As DataTable)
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
        ''' Deserialization path: the base constructor restores the table from the stream, and
        ''' InitVars then rebinds the column fields to the restored columns.
        ''' </summary>
        Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
            InitVars()
        End Sub
#End Region

#Region "Private methods and properties"
#End Region

#Region "Public properties - columns"
        ''' <summary>
        ''' Each column property returns a cached DataColumn field rather than looking the column up
        ''' by name.
        ''' </summary>
        Public ReadOnly Property IDColumn() As DataColumn
            Get
                Return Me.m_dcID
            End Get
        End Property

        Public ReadOnly Property AutoIDColumn() As DataColumn
            Get
                Return Me.m_dcAutoID
            End Get
        End Property

        Public ReadOnly Property PurchaseOrderNoColumn() As DataColumn
            Get
                Return Me.m_dcPurchaseOrderNo
            End Get
        End Property

        Public ReadOnly Property WorkOrderNoColumn() As DataColumn
            Get
                Return Me.m_dcWorkOrderNo
            End Get
        End Property

        Public ReadOnly Property AssetCodeColumn() As DataColumn
            Get
                Return Me.m_dcAssetCode
            End Get
        End Property

        Public ReadOnly Property EntityCodeColumn() As DataColumn
            Get
                Return Me.m_dcEntityCode
            End Get
        End Property

        Public ReadOnly Property BayNameColumn() As DataColumn
            Get
                Return Me.m_dcBayName
            End Get
        End Property

        Public ReadOnly Property IsUploadedColumn() As DataColumn
            Get
                Return Me.m_dcIsUploaded
            End Get
        End Property

        Public ReadOnly Property IsExportedColumn() As DataColumn
            Get
                Return Me.m_dcIsExported
            End Get
        End Property

        Public ReadOnly Property IsActiveColumn() As DataColumn
            Get
                Return Me.m_dcIsActive
            End Get
        End Property

        Public ReadOnly Property DateInvoicedColumn() As DataColumn
            Get
                Return Me.m_dcDateInvoiced
            End Get
        End Property

        Public ReadOnly Property DateCreatedColumn() As DataColumn
            Get
                Return Me.m_dcDateCreated
            End Get
        End Property

        Public ReadOnly Property DateUploadedColumn() As DataColumn
            Get
                Return Me.m_dcDateUploaded
            End Get
        End Property

        Public ReadOnly Property DateExportedColumn() As DataColumn
            Get
                Return Me.m_dcDateExported
            End Get
        End Property

#End Region
#Region "Public properties - other"
        ''' <summary>
        ''' Same value as Rows.Count.
        ''' </summary>
        Public ReadOnly Property Count() As Integer
            Get
                Return Me.Rows.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As clsDrWorkOrders
            Get
                ' Throws if the index is out of range, or if the row at that index is not a
                ' clsDrWorkOrders.
                Return CType(Me.Rows(index), clsDrWorkOrders)
            End Get
        End Property

#End Region

        Public Event WorkOrdersRowChanging As WorkOrdersRowChangeEventHandler
        Public Event WorkOrdersRowChanged As WorkOrdersRowChangeEventHandler
#Region "Public methods"
#End Region
    End Class

#End Region

End Class
