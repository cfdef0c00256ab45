Imports System.Data.SqlClient
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http

Namespace Source.Controllers
''' <summary>
''' The SQL pass-through the mobile app uses in web-service mode: each route runs the request's SQL
''' (or bulk rows) on the connection string the request carries and answers in the shapes of
''' WebServiceResponse / WebServiceBulk*Response. Errors come back as Web API's HttpError with the
''' exception message, which the app reads (ExceptionMessage) from any machine.
''' </summary>
Public Class SqlController
    Inherits ApiController

    ''' <summary>
    ''' Exposes HTTP POST routes that each take a JSON request, run it against SQL Server and wrap
    ''' the outcome for the app. The three command routes share Execute. Execute checks the body and
    ''' key, opens the request's connection and builds the SqlCommand with converted parameters. It
    ''' then hands that command to a per-route delegate that produces the WebServiceResponse, and
    ''' ReadResult does the reading for the scalar and reader routes. The three bulk routes repeat
    ''' the same check-then-open sequence themselves, converting posted rows through GetDataTable
    ''' before passing the open connection to SqlBulkOperations. Every route sends exceptions to
    ''' ErrorResult, so a failure becomes a 500 response rather than escaping the action.
    ''' </summary>
    <Route("api/ExecuteNonQuery")>
    <HttpPost>
    Public Function ExecuteNonQuery(<FromBody> wsrRequest As WebServiceRequest) As IHttpActionResult
        ' Only RowsAffected is set on this response; the column and row fields are filled only by
        ' the reader-based routes.
        Return Execute(wsrRequest, Function(scCommand)
                                       ' SqlCommand.ExecuteNonQuery reports -1 when the batch
                                       ' changes no rows through insert, update or delete (or
                                       ' NOCOUNT is on), so the app can receive -1 here.
                                       Return New WebServiceResponse With {.RowsAffected = scCommand.ExecuteNonQuery()}
                                   End Function)
    End Function

    ''' <summary>
    ''' Answers with the first column of the first row as a 1 x 1 result, or no row when the query
    ''' returns none, so the app's ExecuteScalar gives Nothing then.
    ''' </summary>
    <Route("api/ExecuteScalar")>
    <HttpPost>
    Public Function ExecuteScalar(<FromBody> wsrRequest As WebServiceRequest) As IHttpActionResult
        ' Unlike SqlCommand.ExecuteScalar, this keeps the column's name and type, and it tells an
        ' empty result (no row) apart from a row holding NULL (one row whose cell is Nothing).
        Return Execute(wsrRequest, Function(scCommand) ReadResult(scCommand, True))
    End Function

    <Route("api/ExecuteReader")>
    <HttpPost>
    Public Function ExecuteReader(<FromBody> wsrRequest As WebServiceRequest) As IHttpActionResult
        ' Only the first result set's rows are sent; RowsAffected still comes from the reader
        ' after it is closed.
        Return Execute(wsrRequest, Function(scCommand) ReadResult(scCommand, False))
    End Function

    <Route("api/BulkCopy")>
    <HttpPost>
    Public Function BulkCopy(<FromBody> wbcRequest As WebServiceBulkCopyRequest) As IHttpActionResult
        Try
            If wbcRequest Is Nothing Then
                ' A missing body is raised as an exception so it reaches the shared catch and
                ' comes back as a 500 HttpError carrying this message; the other routes do the
                ' same.
                Throw New NullReferenceException("Request body is null")
            End If
            ' The key is compared before anything from the body touches a database; a mismatch
            ' returns 401 with no body and no connection is opened.
            If wbcRequest.ApiKey <> My.Settings.ApiKey Then
                Return Me.Unauthorized()
            End If

            ' Rows are converted before the connection opens, so a value that will not convert
            ' fails without any database work.
            Dim dtSource As DataTable = GetDataTable(wbcRequest.ColumnNames, wbcRequest.ColumnTypes, wbcRequest.Rows)
            Using scConnection As New SqlConnection(wbcRequest.ConnectionString)
                scConnection.Open()
                ' SqlBulkOperations gets an already open connection; the Using block disposes it
                ' after the copy whether the copy succeeds or throws.
                SqlBulkOperations.BulkCopy(scConnection, wbcRequest.DestTable, dtSource)
            End Using
            ' Success is a bare 200 with no body.
            Return Me.Ok()
        Catch ex As Exception
            Return ErrorResult(ex)
        End Try
    End Function

    <Route("api/BulkInsert")>
    <HttpPost>
    Public Function BulkInsert(<FromBody> wbiRequest As WebServiceBulkInsertRequest) As IHttpActionResult
        Try
            If wbiRequest Is Nothing Then
                Throw New NullReferenceException("Request body is null")
            End If
            If wbiRequest.ApiKey <> My.Settings.ApiKey Then
                Return Me.Unauthorized()
            End If

            Dim dtSource As DataTable = GetDataTable(wbiRequest.SourceColumnNames, wbiRequest.SourceColumnTypes, wbiRequest.SourceRows)
            Dim dtInserted As DataTable
            Using scConnection As New SqlConnection(wbiRequest.ConnectionString)
                scConnection.Open()
                ' dtInserted is a DataTable, so it stays readable after the Using block disposes
                ' the connection on the next line.
                dtInserted = SqlBulkOperations.BulkInsertTableWithReturn(scConnection, dtSource, wbiRequest.DestTable, wbiRequest.ReturnColumnNames)
            End Using
            ' The inserted rows are flattened into names, types and rows, the same three kinds of
            ' data the request used for its source rows.
            Dim dtiResult As SqlBulkOperations.DataTableInfo = SqlBulkOperations.DataTableToResult(dtInserted)
            Return Me.Ok(New WebServiceBulkInsertResponse With {.ColumnNames = dtiResult.Names, .ColumnTypes = dtiResult.Types, .Rows = dtiResult.Rows})
        Catch ex As Exception
            Return ErrorResult(ex)
        End Try
    End Function

    <Route("api/BulkUpdate")>
    <HttpPost>
    Public Function BulkUpdate(<FromBody> wbuRequest As WebServiceBulkUpdateRequest) As IHttpActionResult
        Try
            If wbuRequest Is Nothing Then
                Throw New NullReferenceException("Request body is null")
            End If
            If wbuRequest.ApiKey <> My.Settings.ApiKey Then
                Return Me.Unauthorized()
            End If

            Dim dtSource As DataTable = GetDataTable(wbuRequest.SourceColumnNames, wbuRequest.SourceColumnTypes, wbuRequest.SourceRows)
            Dim intRows As Integer
            Using scConnection As New SqlConnection(wbuRequest.ConnectionString)
                scConnection.Open()
                ' The count from BulkUpdateWithAffected goes back unchanged as RowsAffected.
                intRows = SqlBulkOperations.BulkUpdateWithAffected(scConnection, dtSource, wbuRequest.DestTable, wbuRequest.JoinColumnNames)
            End Using
            Return Me.Ok(New WebServiceBulkUpdateResponse With {.RowsAffected = intRows})
        Catch ex As Exception
            Return ErrorResult(ex)
        End Try
    End Function

    ''' <summary>
    ''' Checks the key, opens the request's connection and runs one command with the request's
    ''' parameters.
    ''' </summary>
    Private Function Execute(wsrRequest As WebServiceRequest, fnRun As Func(Of SqlCommand, WebServiceResponse)) As IHttpActionResult
        Try
            If wsrRequest Is Nothing Then
                Throw New NullReferenceException("Request body is null")
            End If
            If wsrRequest.ApiKey <> My.Settings.ApiKey Then
                Return Me.Unauthorized()
            End If

            Using scConnection As New SqlConnection(wsrRequest.ConnectionString)
                scConnection.Open()
                Using scCommand As New SqlCommand(wsrRequest.Sql, scConnection)
                    ' A CommandType of 0 is not a valid CommandType value, so it stands for
                    ' "unset" and the command keeps its default of Text; any other number is
                    ' assigned as is, e.g. 4 selects StoredProcedure.
                    If wsrRequest.CommandType <> 0 Then
                        scCommand.CommandType = wsrRequest.CommandType
                    End If
                    For Each spParam As SqlParam In wsrRequest.Parameters
                        ' Each value goes through ConvertParamValue with the parameter's declared
                        ' SqlDbType, so the Long, Double or string that JSON produced becomes the
                        ' CLR type SqlClient expects for that type.
                        scCommand.Parameters.Add(New SqlParameter(spParam.Name, spParam.Type) With {.Value = ConvertParamValue(spParam.Value, spParam.Type)})
                    Next
                    ' fnRun runs inside both Using blocks, so the delegate must finish reading
                    ' before the command and connection are disposed; Ok only serialises the
                    ' finished response object.
                    Return Me.Ok(fnRun(scCommand))
                End Using
            End Using
        Catch ex As Exception
            Return ErrorResult(ex)
        End Try
    End Function

    ''' <summary>
    ''' Reads the first result set into column names, type names and rows (DBNull sent as null).
    ''' With blnScalar only its first cell of the first row is kept.
    ''' </summary>
    Private Shared Function ReadResult(scCommand As SqlCommand, blnScalar As Boolean) As WebServiceResponse
        Dim wsrResponse As New WebServiceResponse With {.Rows = New List(Of Object())}
        Using sdrReader As SqlDataReader = scCommand.ExecuteReader()
            ' For a scalar, Math.Min keeps one column, or zero when the statement produces no
            ' result set (FieldCount 0); Dim a(-1) then gives empty name and type arrays.
            Dim intColumns As Integer = If(blnScalar, Math.Min(1, sdrReader.FieldCount), sdrReader.FieldCount)
            Dim astrNames(intColumns - 1) As String
            Dim astrTypes(intColumns - 1) As String
            For intIndex As Integer = 0 To intColumns - 1
                astrNames(intIndex) = sdrReader.GetName(intIndex)
                ' Type names come from the CLR field type through DataConverter, not from the SQL
                ' column type name.
                astrTypes(intIndex) = DataConverter.GetDataTypeName(sdrReader.GetFieldType(intIndex))
            Next
            wsrResponse.ColumnNames = astrNames
            wsrResponse.ColumnTypes = astrTypes

            While sdrReader.Read()
                Dim aobjRow(intColumns - 1) As Object
                For intIndex As Integer = 0 To intColumns - 1
                    ' DBNull is replaced by Nothing so the cell serialises as JSON null.
                    aobjRow(intIndex) = If(sdrReader.IsDBNull(intIndex), Nothing, sdrReader.GetValue(intIndex))
                Next
                wsrResponse.Rows.Add(aobjRow)
                ' A scalar stops after its first row, and the remaining rows are never read.
                If blnScalar Then Exit While
            End While
            ' RecordsAffected is read after Close because SqlDataReader gives its final value only
            ' once the reader is closed; it is -1 for a plain SELECT.
            sdrReader.Close()
            wsrResponse.RowsAffected = sdrReader.RecordsAffected
        End Using
        Return wsrResponse
    End Function

    ''' <summary>
    ''' Builds the staging table from the request, first turning each JSON value into its
    ''' column's type (a Guid or Byte() arrives as text).
    ''' </summary>
    Private Shared Function GetDataTable(astrColumnNames As String(), astrColumnTypes As String(), lstRows As List(Of Object())) As DataTable
        Dim lstConverted As New List(Of Object())
        ' Cells are converted by position, so cell j of every row uses astrColumnTypes(j); a row
        ' with more cells than there are type names throws, and the caller's catch reports the
        ' error.
        For Each aobjRow As Object() In lstRows
            Dim aobjConverted(aobjRow.Length - 1) As Object
            For intIndex As Integer = 0 To aobjRow.Length - 1
                aobjConverted(intIndex) = DataConverter.ConvertDataType(aobjRow(intIndex), astrColumnTypes(intIndex))
            Next
            lstConverted.Add(aobjConverted)
        Next
        ' The converted rows go on with the request's original names and types, not the raw JSON
        ' values.
        Return SqlBulkOperations.GetDataTableFromRequest(astrColumnNames, astrColumnTypes, lstConverted)
    End Function

    ''' <summary>
    ''' Turns a parameter value as JSON hands it over into the value its SqlDbType takes: text for
    ''' a uniqueidentifier, base64 text for binary, numbers as Long or Double. Nothing is DBNull.
    ''' </summary>
    Private Shared Function ConvertParamValue(objValue As Object, sdtType As SqlDbType) As Object
        ' Both JSON null and DBNull become DBNull.Value, because SqlClient treats a parameter
        ' whose Value is Nothing as not supplied.
        If objValue Is Nothing OrElse TypeOf objValue Is DBNull Then Return DBNull.Value
        Select Case sdtType
            Case SqlDbType.UniqueIdentifier
                Return DataConverter.ConvertDataType(objValue, "guid")
            ' Timestamp (rowversion) values travel as bytes, so they share the bytearray
            ' conversion with the binary types.
            Case SqlDbType.Binary, SqlDbType.VarBinary, SqlDbType.Image, SqlDbType.Timestamp
                Return DataConverter.ConvertDataType(objValue, "bytearray")
            Case SqlDbType.Bit
                Return DataConverter.ConvertDataType(objValue, "bool")
            Case SqlDbType.TinyInt
                Return DataConverter.ConvertDataType(objValue, "byte")
            Case SqlDbType.SmallInt
                Return DataConverter.ConvertDataType(objValue, "int16")
            Case SqlDbType.Int
                Return DataConverter.ConvertDataType(objValue, "int32")
            Case SqlDbType.BigInt
                Return DataConverter.ConvertDataType(objValue, "int64")
            Case SqlDbType.Decimal, SqlDbType.Money, SqlDbType.SmallMoney
                Return DataConverter.ConvertDataType(objValue, "decimal")
            ' SQL float is a CLR Double and SQL real a Single, which is why Float maps to "double"
            ' and Real to "float".
            Case SqlDbType.Float
                Return DataConverter.ConvertDataType(objValue, "double")
            Case SqlDbType.Real
                Return DataConverter.ConvertDataType(objValue, "float")
            Case SqlDbType.Date, SqlDbType.DateTime, SqlDbType.DateTime2, SqlDbType.SmallDateTime
                Return DataConverter.ConvertDataType(objValue, "datetime")
            Case SqlDbType.Char, SqlDbType.NChar, SqlDbType.VarChar, SqlDbType.NVarChar, SqlDbType.Text, SqlDbType.NText
                Return DataConverter.ConvertDataType(objValue, "string")
            ' Types not listed, such as Time, DateTimeOffset, Xml or Variant, are passed on
            ' exactly as JSON deserialised them.
            Case Else
                Return objValue
        End Select
    End Function

    Private Function ErrorResult(ex As Exception) As IHttpActionResult
        ' Passing True makes HttpError include the exception's message, type, stack trace and
        ' inner exception, whatever the server's error-detail policy, in a 500 response.
        Return Me.ResponseMessage(Me.Request.CreateErrorResponse(HttpStatusCode.InternalServerError, New HttpError(ex, True)))
    End Function

End Class
End Namespace
