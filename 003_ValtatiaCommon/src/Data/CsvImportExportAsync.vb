' Provides Task-based versions of the stream and file entry points, awaiting
' TextWriter.WriteLineAsync and TextReader.ReadAsync instead of the blocking calls. The private
' helpers repeat the logic of WriteDataModel, WriteDataTable, ReadDataModel, ReadDataTable and
' ReadCsvLine. They reuse GetDataModelMemberToColumn, GetDataModelColumnToMember, SerializeValue,
' TryParseValue, BuildCsvLine and UnescapeCsvField from the other part of the class. Output and
' parsing therefore match the synchronous methods, and any change to the format rules has to be
' made in both places. Per-value work such as reflection and parsing still runs synchronously
' between awaits.
Imports System
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Threading.Tasks

Namespace Data
    Partial Public NotInheritable Class CsvImportExport

#Region "Write Methods"
        Public Shared Async Function WriteDataModelToStreamAsync(Of T As Class)(dataRows As List(Of T),
                                                                      stream As Stream,
                                                                      includeHeaders As Boolean) As Task

            ' The Await sits inside the Using, so the writer is flushed and disposed only after
            ' all lines are written. Disposing it also closes the caller's stream.
            Using writer As New StreamWriter(stream)

                Await WriteDataModelAsync(writer, includeHeaders, dataRows)

            End Using

        End Function

        Public Shared Async Function WriteDataModelToFileAsync(Of T As Class)(dataRows As List(Of T),
                                                                    filePath As String,
                                                                    includeHeaders As Boolean) As Task

            ' FileMode.Create overwrites an existing file, and FileShare.Read lets others read it
            ' while it is being written.
            Using stream As New FileStream(filePath, FileMode.Create, FileAccess.Write, FileShare.Read)

                Using writer As New StreamWriter(stream)

                    Await WriteDataModelAsync(writer, includeHeaders, dataRows)

                End Using

            End Using

        End Function

        Public Shared Async Function WriteDataTableToStreamAsync(table As DataTable,
                                                       stream As Stream,
                                                       includeHeaders As Boolean) As Task

            ' Disposing the writer here closes the caller's stream as well.
            Using writer As New StreamWriter(stream)

                Await WriteDataTableAsync(writer, includeHeaders, table)

            End Using

        End Function

        Public Shared Async Function WriteDataTableToFileAsync(table As DataTable,
                                                      filePath As String,
                                                      includeHeaders As Boolean) As Task


            Using stream As New FileStream(filePath, FileMode.Create, FileAccess.Write, FileShare.Read)

                Using writer As New StreamWriter(stream)

                    Await WriteDataTableAsync(writer, includeHeaders, table)

                End Using

            End Using

        End Function

        ''' <summary>
        ''' Uses the same header and row logic as WriteDataModel, with each line awaited before the
        ''' next one is built. Headers and values come from one dictionary, so they stay aligned.
        ''' </summary>
        Private Shared Async Function WriteDataModelAsync(Of T As Class)(writer As TextWriter,
                                                       includeHeaders As Boolean,
                                                       dataRows As List(Of T)) As Task

            Dim writeValues As New List(Of String)
            Dim dataModelMemberToColumn = GetDataModelMemberToColumn(Of T)()

            If includeHeaders Then

                For Each columnNameFromDictionary In dataModelMemberToColumn
                    writeValues.Add(columnNameFromDictionary.Value.ColumnName)
                Next
                Await writer.WriteLineAsync(BuildCsvLine(writeValues))

            End If

            For Each dataRow In dataRows

                writeValues.Clear()
                Dim value As Object

                For Each modelMember In dataModelMemberToColumn
                    ' An exception while getting a value, such as from an indexed property or a
                    ' Nothing row, writes an empty field so later columns keep their positions.
                    Try
                        If TypeOf modelMember.Value.MemberInfo Is PropertyInfo Then
                            value = DirectCast(modelMember.Value.MemberInfo, PropertyInfo).GetValue(dataRow)
                        ElseIf TypeOf modelMember.Value.MemberInfo Is FieldInfo Then
                            value = DirectCast(modelMember.Value.MemberInfo, FieldInfo).GetValue(dataRow)
                        Else
                            value = Nothing
                        End If
                        writeValues.Add(SerializeValue(value))
                    Catch
                        writeValues.Add(String.Empty)
                    End Try

                Next

                Await writer.WriteLineAsync(BuildCsvLine(writeValues))

            Next

        End Function

        ''' <summary>
        ''' Mirrors WriteDataTable: headers are the column names, and DBNull cells become empty
        ''' fields.
        ''' </summary>
        Private Shared Async Function WriteDataTableAsync(writer As TextWriter,
                           includeHeaders As Boolean,
                           table As DataTable) As Task

            Dim writeValues As New List(Of String)

            If includeHeaders Then

                For Each dataColumn As DataColumn In table.Columns
                    writeValues.Add(dataColumn.ColumnName)
                Next
                Await writer.WriteLineAsync(BuildCsvLine(writeValues))

            End If

            For Each dataRow As DataRow In table.Rows

                writeValues.Clear()

                For Each dataColumn As DataColumn In table.Columns
                    Try
                        writeValues.Add(If(
                            dataRow.IsNull(dataColumn),
                            String.Empty,
                            SerializeValue(dataRow(dataColumn)))
                        )
                    Catch
                        writeValues.Add(String.Empty)
                    End Try
                Next

                Await writer.WriteLineAsync(BuildCsvLine(writeValues))

            Next

        End Function
#End Region

#Region "Read Methods"
        Public Shared Async Function ReadDataModelFromStreamAsync(Of T As {Class, New})(stream As Stream,
                                                              hasHeaders As Boolean) As Task(Of List(Of T))

            ' The reader, and with it the caller's stream, is disposed only after the awaited read
            ' has finished.
            Using reader As New StreamReader(stream)
                Return Await ReadDataModelAsync(Of T)(reader, hasHeaders)
            End Using

        End Function

        Public Shared Async Function ReadDataModelFromFileAsync(Of T As {Class, New})(filePath As String,
                                                          hasHeaders As Boolean) As Task(Of List(Of T))

            ' FileMode.Open requires an existing file, and FileShare.Read allows other readers
            ' only.
            Using stream As New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read)
                Using reader As New StreamReader(stream)
                    Return Await ReadDataModelAsync(Of T)(reader, hasHeaders)
                End Using
            End Using

        End Function

        Public Shared Async Function ReadDataTableFromStreamAsync(stream As Stream,
                                                      hasHeaders As Boolean) As Task(Of DataTable)

            Using reader As New StreamReader(stream)
                Return Await ReadDataTableAsync(reader, hasHeaders)
            End Using

        End Function

        Public Shared Async Function ReadDataTableFromFileAsync(filePath As String,
                                                    hasHeaders As Boolean) As Task(Of DataTable)

            Using stream As New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read)
                Using reader As New StreamReader(stream)

                    Return Await ReadDataTableAsync(reader, hasHeaders)

                End Using
            End Using

        End Function

        ''' <summary>
        ''' Mirrors ReadDataModel: the headers decide which member each field index fills, unknown
        ''' headers keep a Nothing slot, and without headers the column dictionary's order is
        ''' assumed. Empty input with headers expected returns Nothing rather than an empty list.
        ''' </summary>
        Private Shared Async Function ReadDataModelAsync(Of T As {Class, New})(reader As TextReader,
                                                                   hasHeaders As Boolean) As Task(Of List(Of T))

            Dim dataRows As New List(Of T)
            Dim dataModelMember As DataModelMember = Nothing
            Dim dataModelMemberOrder As New List(Of DataModelMember)
            Dim readerState As New ReaderState
            Dim readValues As List(Of String)
            Dim memberType As Type
            Dim memberValue As Object

            Dim dataModelColumnToMember = GetDataModelColumnToMember(Of T)()

            If hasHeaders Then

                readValues = Await ReadCsvLineAsync(reader, readerState)
                If readValues Is Nothing Then Return Nothing

                ' Header text must match a column name exactly, including case.
                For i = 0 To readValues.Count - 1
                    If dataModelColumnToMember.TryGetValue(readValues(i), dataModelMember) Then
                        dataModelMemberOrder.Add(dataModelMember)
                    Else
                        dataModelMemberOrder.Add(Nothing)
                    End If
                Next

            Else

                For Each dataColumn In dataModelColumnToMember
                    dataModelMemberOrder.Add(dataColumn.Value)
                Next

            End If

            Do

                readValues = Await ReadCsvLineAsync(reader, readerState)
                If readValues Is Nothing Then Exit Do

                Dim dataRow As New T

                ' Extra fields are ignored, and members without a field keep their defaults.
                For i = 0 To Math.Min(readValues.Count, dataModelMemberOrder.Count) - 1

                    dataModelMember = dataModelMemberOrder.Item(i)
                    memberValue = Nothing

                    If dataModelMember IsNot Nothing Then

                        If TypeOf dataModelMember.MemberInfo Is FieldInfo Then

                            memberType = DirectCast(dataModelMember.MemberInfo, FieldInfo).FieldType
                            ' Text that cannot be parsed leaves the field unchanged.
                            If TryParseValue(
                                    readValues.Item(i),
                                    memberType,
                                    memberValue) Then
                                DirectCast(dataModelMember.MemberInfo, FieldInfo).SetValue(dataRow, memberValue)
                            End If

                        ElseIf TypeOf dataModelMember.MemberInfo Is PropertyInfo Then

                            memberType = DirectCast(dataModelMember.MemberInfo, PropertyInfo).PropertyType

                            If TryParseValue(
                                    readValues.Item(i),
                                    memberType,
                                    memberValue) Then
                                ' Read-only properties are skipped.
                                If DirectCast(dataModelMember.MemberInfo, PropertyInfo).CanWrite Then DirectCast(dataModelMember.MemberInfo, PropertyInfo).SetValue(dataRow, memberValue)
                            End If

                        End If

                    End If

                Next
                dataRows.Add(dataRow)

            Loop

            Return dataRows

        End Function

        ''' <summary>
        ''' Mirrors ReadDataTable: all columns are String, and records longer than the header add
        ''' columns named Column plus the current count. For example, a third field under two
        ''' headers adds Column2.
        ''' </summary>
        Private Shared Async Function ReadDataTableAsync(reader As TextReader,
                                              hasHeaders As Boolean) As Task(Of DataTable)

            Dim table As New DataTable
            Dim readerState As New ReaderState
            Dim readValues As List(Of String)

            If hasHeaders Then
                readValues = Await ReadCsvLineAsync(reader, readerState)

                If readValues Is Nothing Then Return Nothing

                For Each columnHeader In readValues
                    table.Columns.Add(columnHeader, GetType(String))
                Next
            End If

            Do
                readValues = Await ReadCsvLineAsync(reader, readerState)
                If readValues Is Nothing Then Exit Do

                While readValues.Count > table.Columns.Count
                    table.Columns.Add(String.Format("Column{0}", table.Columns.Count), GetType(String))
                End While

                table.Rows.Add(readValues.ToArray())
            Loop

            Return table

        End Function
#End Region

#Region "Private Methods"
        ''' <summary>
        ''' Awaits ReadAsync for one character at a time and follows the same quote and line-ending
        ''' rules as ReadCsvLine. The shared ReaderState keeps the CR or LF choice made on the first
        ''' line for every later call in the same read.
        ''' </summary>
        Private Shared Async Function ReadCsvLineAsync(reader As TextReader,
                                           readerState As ReaderState) As Task(Of List(Of String))

            Dim readChar(0) As Char
            Dim currChar As Char
            Dim fieldBuffer As New StringBuilder(64)
            Dim recordFields As New List(Of String)
            Dim inQuote As Boolean

            Do
                If Await reader.ReadAsync(readChar, 0, 1) = 0 Then

                    If recordFields.Count = 0 AndAlso fieldBuffer.Length = 0 Then
                        ' EOF
                        Return Nothing
                    Else
                        ' maybe last record in the file was not followed by \r\n
                        Exit Do
                    End If

                End If

                currChar = readChar(0)

                ' Inside quotes, commas, CR and LF are kept as field text, and ReaderState is not
                ' consulted.
                If inQuote Then

                    If currChar = """"c Then
                        inQuote = Not inQuote
                    End If

                    fieldBuffer.Append(currChar)

                    Continue Do

                End If

                ' Runs before the ignore and end-of-line checks, so the first line break both
                ' fixes the line ending and ends this record.
                readerState.ProcessChar(currChar)

                If readerState.IsIgnore(currChar) Then
                    Continue Do
                End If

                If readerState.IsEol(currChar) Then
                    Exit Do
                End If

                If currChar = "," Then
                    recordFields.Add(UnescapeCsvField(fieldBuffer.ToString()))
                    fieldBuffer.Clear()
                Else

                    If currChar = """"c Then
                        inQuote = Not inQuote
                    End If

                    fieldBuffer.Append(currChar)
                End If

            Loop

            ' Adds the last field of every returned record, so a blank line yields one empty field
            ' rather than Nothing.
            recordFields.Add(UnescapeCsvField(fieldBuffer.ToString()))

            Return recordFields

        End Function
#End Region

    End Class
End Namespace
