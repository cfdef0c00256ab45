Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions

Partial Friend Class clsDbPurchaseOrders

#Region "GENERATED FUNCTIONS - DO NOT EDIT. Generated: 03 May 2024 12:57"

#Region "Type Safe Update Functions"

  Friend Shared Sub Update(guidID As System.Guid, strPurchaseOrderNo As String, strEntityCode As String, decDailyLimit As System.Nullable(Of Decimal), strComment As String, blnIsOverSpendApproved As System.Nullable(Of Boolean), blnIsHidden As System.Nullable(Of Boolean), blnIsActive As System.Nullable(Of Boolean), dtDateCreated As System.Nullable(Of DateTime), dtDateApproved As System.Nullable(Of DateTime))

    Try

      Const strSQL = "UPDATE [PurchaseOrders] SET [PurchaseOrderNo] = @PurchaseOrderNo, [EntityCode] = @EntityCode, " &
       "[DailyLimit] = @DailyLimit, [Comment] = @Comment, [IsOverSpendApproved] = @IsOverSpendApproved, [IsHidden] = @IsHidden, " &
       "[IsActive] = @IsActive, [DateCreated] = @DateCreated, [DateApproved] = @DateApproved " &
       "WHERE [ID] = @ID"

      Using scConnection As New SqlConnection(g_strConnectionString)
        scConnection.Open()

        Using scCommand As New SqlCommand(strSQL, scConnection)

          ' ID - uniqueidentifier
          scCommand.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID

          ' PurchaseOrderNo - nvarchar
          If strPurchaseOrderNo Is Nothing Then
            scCommand.Parameters.Add("@PurchaseOrderNo", SqlDbType.NVarChar).Value = DBNull.Value
          Else
            scCommand.Parameters.Add("@PurchaseOrderNo", SqlDbType.NVarChar).Value = strPurchaseOrderNo
          End If

          ' EntityCode - nvarchar
          If strEntityCode Is Nothing Then
            scCommand.Parameters.Add("@EntityCode", SqlDbType.NVarChar).Value = DBNull.Value
          Else
            scCommand.Parameters.Add("@EntityCode", SqlDbType.NVarChar).Value = strEntityCode
          End If

          ' DailyLimit - decimal
          If decDailyLimit Is Nothing Then
            scCommand.Parameters.Add("@DailyLimit", SqlDbType.Decimal).Value = DBNull.Value
          Else
            scCommand.Parameters.Add("@DailyLimit", SqlDbType.Decimal).Value = decDailyLimit
          End If

          ' Comment - nvarchar
          If strComment Is Nothing Then
            scCommand.Parameters.Add("@Comment", SqlDbType.NVarChar).Value = DBNull.Value
          Else
            scCommand.Parameters.Add("@Comment", SqlDbType.NVarChar).Value = strComment
          End If

          ' IsOverSpendApproved - bit
          If blnIsOverSpendApproved Is Nothing Then
            scCommand.Parameters.Add("@IsOverSpendApproved", SqlDbType.Bit).Value = DBNull.Value
          Else
            scCommand.Parameters.Add("@IsOverSpendApproved", SqlDbType.Bit).Value = blnIsOverSpendApproved
          End If

          ' IsHidden - bit
          If blnIsHidden Is Nothing Then
            scCommand.Parameters.Add("@IsHidden", SqlDbType.Bit).Value = DBNull.Value
          Else
            scCommand.Parameters.Add("@IsHidden", SqlDbType.Bit).Value = blnIsHidden
          End If

          ' IsActive - bit
          If blnIsActive Is Nothing Then
            scCommand.Parameters.Add("@IsActive", SqlDbType.Bit).Value = DBNull.Value
          Else
            scCommand.Parameters.Add("@IsActive", SqlDbType.Bit).Value = blnIsActive
          End If

          ' DateCreated - datetime
          If dtDateCreated Is Nothing Then
            scCommand.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = DBNull.Value
          Else
            scCommand.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = dtDateCreated
          End If

          ' DateApproved - datetime
          If dtDateApproved Is Nothing Then
            scCommand.Parameters.Add("@DateApproved", SqlDbType.DateTime).Value = DBNull.Value
          Else
            scCommand.Parameters.Add("@DateApproved", SqlDbType.DateTime).Value = dtDateApproved
          End If

          scCommand.ExecuteNonQuery()
        End Using

        scConnection.Close()
      End Using

    Catch ex As System.Threading.ThreadAbortException
      Throw
    Catch ex As Exception
      Throw New ApplicationException("clsDbPurchaseOrders.Update: Error updating record in table ""PurchaseOrders"": " & ex.Message, ex)
    End Try

  End Sub

#End Region

#Region "Generic Update Functions"

  ' Generic function that takes any number of SqlParameters for values to update object to. Too maintain stable interface,
  ' the list of params must follow same order as SQL Update statement, with ID parameter coming last. Invoked as follows:
  ' Update(myID, _
  ' New SqlParameter("@ParameterName1", ParameterValue1), _
  ' New SqlParameter("@ParameterName2", ParameterValue2), _
  ' New SqlParameter("@ParameterName3", ParameterValue3))
  Friend Shared Sub Update(guidID As Guid, ParamArray aspParams As SqlParameter())

    Dim strSQL As String
    Dim alParamNames As New List(Of String)

    Try

      ' Generate list of column name assignments
      For Each SqlParam As SqlParameter In aspParams
        If Not SqlParam.ParameterName.StartsWith("@") Then Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & SqlParam.ParameterName)
        alParamNames.Add("[" & SqlParam.ParameterName.TrimStart("@"c) & "] = " & SqlParam.ParameterName)
      Next
      ' Construct the SQL update statement
      strSQL = "UPDATE [PurchaseOrders] SET " & String.Join(", ", alParamNames.ToArray()) & " WHERE [ID] = @ID"

      Using scConnection As New SqlConnection(g_strConnectionString)
        scConnection.Open()

        Using scCommand As New SqlCommand(strSQL, scConnection)

          ' Add ID parameter
          scCommand.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID

          ' Add params to insert/update values from actual object
          scCommand.Parameters.AddRange(aspParams)

          scCommand.ExecuteNonQuery()
        End Using

        scConnection.Close()
      End Using

    Catch ex As System.Threading.ThreadAbortException
      Throw
    Catch ex As Exception
      Throw New ApplicationException("clsDbPurchaseOrders.Update: Error updating record in table ""PurchaseOrders"": " & ex.Message, ex)
    End Try

  End Sub

  Friend Shared Sub Update(scConnection As SqlConnection, guidID As System.Guid, strPurchaseOrderNo As String, strEntityCode As String, decDailyLimit As System.Nullable(Of Decimal), strComment As String, blnIsOverSpendApproved As System.Nullable(Of Boolean), blnIsHidden As System.Nullable(Of Boolean), blnIsActive As System.Nullable(Of Boolean), dtDateCreated As System.Nullable(Of DateTime), dtDateApproved As System.Nullable(Of DateTime))

    Try

      Const strSQL = "UPDATE [PurchaseOrders] SET [PurchaseOrderNo] = @PurchaseOrderNo, [EntityCode] = @EntityCode, " &
       "[DailyLimit] = @DailyLimit, [Comment] = @Comment, [IsOverSpendApproved] = @IsOverSpendApproved, [IsHidden] = @IsHidden, " &
       "[IsActive] = @IsActive, [DateCreated] = @DateCreated, [DateApproved] = @DateApproved " &
       "WHERE [ID] = @ID"

        Using scCommand As New SqlCommand(strSQL, scConnection)

          ' ID - uniqueidentifier
          scCommand.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID

          ' PurchaseOrderNo - nvarchar
          If strPurchaseOrderNo Is Nothing Then
            scCommand.Parameters.Add("@PurchaseOrderNo", SqlDbType.NVarChar).Value = DBNull.Value
          Else
            scCommand.Parameters.Add("@PurchaseOrderNo", SqlDbType.NVarChar).Value = strPurchaseOrderNo
          End If

          ' EntityCode - nvarchar
          If strEntityCode Is Nothing Then
            scCommand.Parameters.Add("@EntityCode", SqlDbType.NVarChar).Value = DBNull.Value
          Else
            scCommand.Parameters.Add("@EntityCode", SqlDbType.NVarChar).Value = strEntityCode
          End If

          ' DailyLimit - decimal
          If decDailyLimit Is Nothing Then
            scCommand.Parameters.Add("@DailyLimit", SqlDbType.Decimal).Value = DBNull.Value
          Else
            scCommand.Parameters.Add("@DailyLimit", SqlDbType.Decimal).Value = decDailyLimit
          End If

          ' Comment - nvarchar
          If strComment Is Nothing Then
            scCommand.Parameters.Add("@Comment", SqlDbType.NVarChar).Value = DBNull.Value
          Else
            scCommand.Parameters.Add("@Comment", SqlDbType.NVarChar).Value = strComment
          End If

          ' IsOverSpendApproved - bit
          If blnIsOverSpendApproved Is Nothing Then
            scCommand.Parameters.Add("@IsOverSpendApproved", SqlDbType.Bit).Value = DBNull.Value
          Else
            scCommand.Parameters.Add("@IsOverSpendApproved", SqlDbType.Bit).Value = blnIsOverSpendApproved
          End If

          ' IsHidden - bit
          If blnIsHidden Is Nothing Then
            scCommand.Parameters.Add("@IsHidden", SqlDbType.Bit).Value = DBNull.Value
          Else
            scCommand.Parameters.Add("@IsHidden", SqlDbType.Bit).Value = blnIsHidden
          End If

          ' IsActive - bit
          If blnIsActive Is Nothing Then
            scCommand.Parameters.Add("@IsActive", SqlDbType.Bit).Value = DBNull.Value
          Else
            scCommand.Parameters.Add("@IsActive", SqlDbType.Bit).Value = blnIsActive
          End If

          ' DateCreated - datetime
          If dtDateCreated Is Nothing Then
            scCommand.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = DBNull.Value
          Else
            scCommand.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = dtDateCreated
          End If

          ' DateApproved - datetime
          If dtDateApproved Is Nothing Then
            scCommand.Parameters.Add("@DateApproved", SqlDbType.DateTime).Value = DBNull.Value
          Else
            scCommand.Parameters.Add("@DateApproved", SqlDbType.DateTime).Value = dtDateApproved
          End If

          scCommand.ExecuteNonQuery()
        End Using

    Catch ex As System.Threading.ThreadAbortException
      Throw
    Catch ex As Exception
      Throw New ApplicationException("clsDbPurchaseOrders.Update: Error updating record in table ""PurchaseOrders"": " & ex.Message, ex)
    End Try

  End Sub

  Friend Shared Sub Update(scConnection As SqlConnection, guidID As Guid, ParamArray aspParams As SqlParameter())

    Dim strSQL As String
    Dim alParamNames As New List(Of String)

    Try

      ' Generate list of column name assignments
      For Each SqlParam As SqlParameter In aspParams
        If Not SqlParam.ParameterName.StartsWith("@") Then Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & SqlParam.ParameterName)
        alParamNames.Add("[" & SqlParam.ParameterName.TrimStart("@"c) & "] = " & SqlParam.ParameterName)
      Next
      ' Construct the SQL update statement
      strSQL = "UPDATE [PurchaseOrders] SET " & String.Join(", ", alParamNames.ToArray()) & " WHERE [ID] = @ID"

        Using scCommand As New SqlCommand(strSQL, scConnection)

          ' Add ID parameter
          scCommand.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID

          ' Add params to insert/update values from actual object
          scCommand.Parameters.AddRange(aspParams)

          scCommand.ExecuteNonQuery()
        End Using

    Catch ex As System.Threading.ThreadAbortException
      Throw
    Catch ex As Exception
      Throw New ApplicationException("clsDbPurchaseOrders.Update: Error updating record in table ""PurchaseOrders"": " & ex.Message, ex)
    End Try

  End Sub

  Friend Shared Sub Update(scConnection As SqlConnection, stTransaction As SqlTransaction, guidID As System.Guid, strPurchaseOrderNo As String, strEntityCode As String, decDailyLimit As System.Nullable(Of Decimal), strComment As String, blnIsOverSpendApproved As System.Nullable(Of Boolean), blnIsHidden As System.Nullable(Of Boolean), blnIsActive As System.Nullable(Of Boolean), dtDateCreated As System.Nullable(Of DateTime), dtDateApproved As System.Nullable(Of DateTime))

    Try

      Const strSQL = "UPDATE [PurchaseOrders] SET [PurchaseOrderNo] = @PurchaseOrderNo, [EntityCode] = @EntityCode, " &
       "[DailyLimit] = @DailyLimit, [Comment] = @Comment, [IsOverSpendApproved] = @IsOverSpendApproved, [IsHidden] = @IsHidden, " &
       "[IsActive] = @IsActive, [DateCreated] = @DateCreated, [DateApproved] = @DateApproved " &
       "WHERE [ID] = @ID"

        Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)

          ' ID - uniqueidentifier
          scCommand.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID

          ' PurchaseOrderNo - nvarchar
          If strPurchaseOrderNo Is Nothing Then
            scCommand.Parameters.Add("@PurchaseOrderNo", SqlDbType.NVarChar).Value = DBNull.Value
          Else
            scCommand.Parameters.Add("@PurchaseOrderNo", SqlDbType.NVarChar).Value = strPurchaseOrderNo
          End If

          ' EntityCode - nvarchar
          If strEntityCode Is Nothing Then
            scCommand.Parameters.Add("@EntityCode", SqlDbType.NVarChar).Value = DBNull.Value
          Else
            scCommand.Parameters.Add("@EntityCode", SqlDbType.NVarChar).Value = strEntityCode
          End If

          ' DailyLimit - decimal
          If decDailyLimit Is Nothing Then
            scCommand.Parameters.Add("@DailyLimit", SqlDbType.Decimal).Value = DBNull.Value
          Else
            scCommand.Parameters.Add("@DailyLimit", SqlDbType.Decimal).Value = decDailyLimit
          End If

          ' Comment - nvarchar
          If strComment Is Nothing Then
            scCommand.Parameters.Add("@Comment", SqlDbType.NVarChar).Value = DBNull.Value
          Else
            scCommand.Parameters.Add("@Comment", SqlDbType.NVarChar).Value = strComment
          End If

          ' IsOverSpendApproved - bit
          If blnIsOverSpendApproved Is Nothing Then
            scCommand.Parameters.Add("@IsOverSpendApproved", SqlDbType.Bit).Value = DBNull.Value
          Else
            scCommand.Parameters.Add("@IsOverSpendApproved", SqlDbType.Bit).Value = blnIsOverSpendApproved
          End If

          ' IsHidden - bit
          If blnIsHidden Is Nothing Then
            scCommand.Parameters.Add("@IsHidden", SqlDbType.Bit).Value = DBNull.Value
          Else
            scCommand.Parameters.Add("@IsHidden", SqlDbType.Bit).Value = blnIsHidden
          End If

          ' IsActive - bit
          If blnIsActive Is Nothing Then
            scCommand.Parameters.Add("@IsActive", SqlDbType.Bit).Value = DBNull.Value
          Else
            scCommand.Parameters.Add("@IsActive", SqlDbType.Bit).Value = blnIsActive
          End If

          ' DateCreated - datetime
          If dtDateCreated Is Nothing Then
            scCommand.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = DBNull.Value
          Else
            scCommand.Parameters.Add("@DateCreated", SqlDbType.DateTime).Value = dtDateCreated
          End If

          ' DateApproved - datetime
          If dtDateApproved Is Nothing Then
            scCommand.Parameters.Add("@DateApproved", SqlDbType.DateTime).Value = DBNull.Value
          Else
            scCommand.Parameters.Add("@DateApproved", SqlDbType.DateTime).Value = dtDateApproved
          End If

          scCommand.ExecuteNonQuery()
        End Using

    Catch ex As System.Threading.ThreadAbortException
      Throw
    Catch ex As Exception
      Throw New ApplicationException("clsDbPurchaseOrders.Update: Error updating record in table ""PurchaseOrders"": " & ex.Message, ex)
    End Try

  End Sub

  Friend Shared Sub Update(scConnection As SqlConnection, stTransaction As SqlTransaction, guidID As Guid, ParamArray aspParams As SqlParameter())

    Dim strSQL As String
    Dim alParamNames As New List(Of String)

    Try

      ' Generate list of column name assignments
      For Each SqlParam As SqlParameter In aspParams
        If Not SqlParam.ParameterName.StartsWith("@") Then Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & SqlParam.ParameterName)
        alParamNames.Add("[" & SqlParam.ParameterName.TrimStart("@"c) & "] = " & SqlParam.ParameterName)
      Next
      ' Construct the SQL update statement
      strSQL = "UPDATE [PurchaseOrders] SET " & String.Join(", ", alParamNames.ToArray()) & " WHERE [ID] = @ID"

        Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)

          ' Add ID parameter
          scCommand.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = guidID

          ' Add params to insert/update values from actual object
          scCommand.Parameters.AddRange(aspParams)

          scCommand.ExecuteNonQuery()
        End Using

    Catch ex As System.Threading.ThreadAbortException
      Throw
    Catch ex As Exception
      Throw New ApplicationException("clsDbPurchaseOrders.Update: Error updating record in table ""PurchaseOrders"": " & ex.Message, ex)
    End Try

  End Sub

#End Region

#Region "GetData Functions"

  ' Returns typed DataRow
  Friend Shared Function GetDataRow() As clsDrPurchaseOrders

    Dim drPurchaseOrders As clsDrPurchaseOrders = Nothing

    Try

      Const strSQL As String = "SELECT [ID], [PurchaseOrderNo], [EntityCode], [DailyLimit], [Comment], [IsOverSpendApproved], " &
       "[IsHidden], [IsActive], [DateCreated], [DateApproved] FROM [PurchaseOrders]"

      Using scConnection As New SqlConnection(g_strConnectionString)
        scConnection.Open()

        Using scCommand As New SqlCommand(strSQL, scConnection)

          Using sdaDataAdapter As New SqlDataAdapter(scCommand)

            Using dtPurchaseOrders As New clsDtPurchaseOrders
              sdaDataAdapter.Fill(dtPurchaseOrders)

              If dtPurchaseOrders.Rows.Count > 0 Then
                drPurchaseOrders = CType(dtPurchaseOrders.Rows(0), clsDrPurchaseOrders)
              End If

            End Using
          End Using
        End Using

        scConnection.Close()
      End Using

    Catch ex As System.Threading.ThreadAbortException
      Throw
    Catch ex As Exception
      Throw New ApplicationException("clsDbPurchaseOrders.GetDataRow: Error retrieving data from table ""PurchaseOrders"": " & ex.Message, ex)
    End Try

    Return drPurchaseOrders

  End Function

  'Returns typed DataRow
  Friend Shared Function GetDataRow(ParamArray aspParams As SqlParameter()) As clsDrPurchaseOrders

    Dim drPurchaseOrders As clsDrPurchaseOrders = Nothing

    Try
      Const strSQL As String = "SELECT [ID], [PurchaseOrderNo], [EntityCode], [DailyLimit], [Comment], [IsOverSpendApproved], " &
       "[IsHidden], [IsActive], [DateCreated], [DateApproved] FROM [PurchaseOrders]"

      Dim strSQLFilter As String = String.Empty
      Dim alParamNames As New List(Of String)

      ' Generate list of column name assignments
      For Each SqlParam As SqlParameter In aspParams
        If Not SqlParam.ParameterName.StartsWith("@") Then Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & SqlParam.ParameterName)
        alParamNames.Add("[" & SqlParam.ParameterName.Trim("@"c) & "] = " & SqlParam.ParameterName)
      Next

      ' Construct the SQL statement
      If alParamNames.Count > 0 Then strSQLFilter = " WHERE " & Join(alParamNames.ToArray(), " AND ")

      Using scConnection As New SqlConnection(g_strConnectionString)
        scConnection.Open()

        Using scCommand As New SqlCommand(strSQL & strSQLFilter, scConnection)
          scCommand.Parameters.AddRange(aspParams)

          Using sdaDataAdapter As New SqlDataAdapter(scCommand)

            Using dtPurchaseOrders As New clsDtPurchaseOrders
              sdaDataAdapter.Fill(dtPurchaseOrders)

              If dtPurchaseOrders.Rows.Count > 0 Then
                drPurchaseOrders = CType(dtPurchaseOrders.Rows(0), clsDrPurchaseOrders)
              End If

            End Using
          End Using
        End Using

        scConnection.Close()
      End Using

    Catch ex As System.Threading.ThreadAbortException
      Throw
    Catch ex As Exception
      Throw New ApplicationException("clsDbPurchaseOrders.GetDataRow: Error retrieving data from table ""PurchaseOrders"": " & ex.Message, ex)
    End Try

    Return drPurchaseOrders

  End Function

  'Returns typed DataRow
  Friend Shared Function GetDataRowLike(ParamArray aspParams As SqlParameter()) As clsDrPurchaseOrders

    Dim drPurchaseOrders As clsDrPurchaseOrders = Nothing

    Try
      Const strSQL As String = "SELECT [ID], [PurchaseOrderNo], [EntityCode], [DailyLimit], [Comment], [IsOverSpendApproved], " &
       "[IsHidden], [IsActive], [DateCreated], [DateApproved] FROM [PurchaseOrders]"

      Dim strSQLFilter As String = String.Empty
      Dim alParamNames As New List(Of String)

      ' Generate list of column name assignments
      For Each SqlParam As SqlParameter In aspParams
        If Not SqlParam.ParameterName.StartsWith("@") Then Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & SqlParam.ParameterName)

        If TypeOf SqlParam.Value Is String Then
          alParamNames.Add("[" & SqlParam.ParameterName.Trim("@"c) & "] LIKE " & SqlParam.ParameterName)
        Else
          alParamNames.Add("[" & SqlParam.ParameterName.Trim("@"c) & "] = " & SqlParam.ParameterName)
        End If

      Next

      ' Construct the SQL statement
      If alParamNames.Count > 0 Then strSQLFilter = " WHERE " & Join(alParamNames.ToArray(), " AND ")

      Using scConnection As New SqlConnection(g_strConnectionString)
        scConnection.Open()

        Using scCommand As New SqlCommand(strSQL & strSQLFilter, scConnection)
          scCommand.Parameters.AddRange(aspParams)

          Using sdaDataAdapter As New SqlDataAdapter(scCommand)

            Using dtPurchaseOrders As New clsDtPurchaseOrders
              sdaDataAdapter.Fill(dtPurchaseOrders)

              If dtPurchaseOrders.Rows.Count > 0 Then
                drPurchaseOrders = CType(dtPurchaseOrders.Rows(0), clsDrPurchaseOrders)
              End If

            End Using
          End Using
        End Using

        scConnection.Close()
      End Using

    Catch ex As System.Threading.ThreadAbortException
      Throw
    Catch ex As Exception
      Throw New ApplicationException("clsDbPurchaseOrders.GetDataRow: Error retrieving data from table ""PurchaseOrders"": " & ex.Message, ex)
    End Try

    Return drPurchaseOrders

  End Function

#End Region

#Region "GetData by Key Functions"

  ' Returns typed DataRow
  Friend Shared Function GetDataRow(guidID As Guid) As clsDrPurchaseOrders

    Dim drPurchaseOrders As clsDrPurchaseOrders = Nothing

    Try

      Const strSQL As String = "SELECT [ID], [PurchaseOrderNo], [EntityCode], [DailyLimit], [Comment], [IsOverSpendApproved], " &
       "[IsHidden], [IsActive], [DateCreated], [DateApproved] FROM [PurchaseOrders] WHERE [ID] = @ID"

      Using scConnection As New SqlConnection(g_strConnectionString)
        scConnection.Open()

        Using scCommand As New SqlCommand(strSQL, scConnection)
          scCommand.Parameters.AddWithValue("@ID", guidID)

          Using sdaDataAdapter As New SqlDataAdapter(scCommand)

            Using dtPurchaseOrders As New clsDtPurchaseOrders
              sdaDataAdapter.Fill(dtPurchaseOrders)

              If dtPurchaseOrders.Rows.Count > 0 Then
                drPurchaseOrders = CType(dtPurchaseOrders.Rows(0), clsDrPurchaseOrders)
              End If

            End Using
          End Using
        End Using

        scConnection.Close()
      End Using

    Catch ex As System.Threading.ThreadAbortException
      Throw
    Catch ex As Exception
      Throw New ApplicationException("clsDbPurchaseOrders.GetDataRow: Error retrieving data from table ""PurchaseOrders"": " & ex.Message, ex)
    End Try

    Return drPurchaseOrders

  End Function

#End Region

#Region "GetDataTable Functions"

  ' Returns typed DataTable
  Friend Shared Function GetDataTable() As clsDtPurchaseOrders

    Dim dtPurchaseOrders As clsDtPurchaseOrders

    Try

      Const strSQL As String = "SELECT [ID], [PurchaseOrderNo], [EntityCode], [DailyLimit], [Comment], [IsOverSpendApproved], " &
       "[IsHidden], [IsActive], [DateCreated], [DateApproved] FROM [PurchaseOrders]"

      Using scConnection As New SqlConnection(g_strConnectionString)
        scConnection.Open()

        Using scCommand As New SqlCommand(strSQL, scConnection)

          Using sdaDataAdapter As New SqlDataAdapter(scCommand)
            dtPurchaseOrders = New clsDtPurchaseOrders

            sdaDataAdapter.Fill(dtPurchaseOrders)

          End Using
        End Using

        scConnection.Close()
      End Using

    Catch ex As System.Threading.ThreadAbortException
      Throw
    Catch ex As Exception
      Throw New ApplicationException("clsDbPurchaseOrders.GetDataTable: Error retrieving data from table ""PurchaseOrders"": " & ex.Message, ex)
    End Try

    Return dtPurchaseOrders

  End Function

  ' Returns typed DataTable sorted by column(s) as indicated by strOrderBy argument
  Friend Shared Function GetDataTableSort(strOrderBy As String) As clsDtPurchaseOrders

    Dim dtPurchaseOrders As clsDtPurchaseOrders

    Try

      Const strSQL As String = "SELECT [ID], [PurchaseOrderNo], [EntityCode], [DailyLimit], [Comment], [IsOverSpendApproved], " &
       "[IsHidden], [IsActive], [DateCreated], [DateApproved] FROM [PurchaseOrders] ORDER BY "

      ' Only column names with optional ASC/DESC may be used for sorting
      Const strOrderByPattern As String = "^\s*(\[?\w+\]?\.)?\[?\w+\]?(\s+(ASC|DESC))?(\s*,\s*(\[?\w+\]?\.)?\[?\w+\]?(\s+(ASC|DESC))?)*\s*$"
      If strOrderBy Is Nothing OrElse Not Regex.IsMatch(strOrderBy, strOrderByPattern, RegexOptions.IgnoreCase) Then
        Throw New ApplicationException("Invalid sort expression: " & strOrderBy)
      End If

      Using scConnection As New SqlConnection(g_strConnectionString)
        scConnection.Open()

        Using scCommand As New SqlCommand(strSQL & strOrderBy, scConnection)

          Using sdaDataAdapter As New SqlDataAdapter(scCommand)
            dtPurchaseOrders = New clsDtPurchaseOrders

            sdaDataAdapter.Fill(dtPurchaseOrders)

          End Using
        End Using

        scConnection.Close()
      End Using

    Catch ex As System.Threading.ThreadAbortException
      Throw
    Catch ex As Exception
      Throw New ApplicationException("clsDbPurchaseOrders.GetDataTable: Error retrieving data from table ""PurchaseOrders"": " & ex.Message, ex)
    End Try

    Return dtPurchaseOrders

  End Function

#End Region

#End Region

End Class
