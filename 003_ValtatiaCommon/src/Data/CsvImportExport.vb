' Converts between CSV text and either lists of objects or DataTables, in both directions, over
' strings, streams and files. Each public entry point only opens the needed stream, reader or
' writer and hands it to WriteDataModel, WriteDataTable, ReadDataModel or ReadDataTable. Objects
' map to columns through their public instance fields and properties, named by CsvColumnAttribute
' when present and by member name otherwise; SerializeValue and TryParseValue turn each value into
' text and back. ReadCsvLine splits one record per call, and a single ReaderState per read call
' carries the line-ending choice from one record to the next. The Task-based part of this Partial
' class in the other file reuses these helpers.
Imports System
Imports System.IO
Imports System.Reflection

Namespace Data
    Partial Public NotInheritable Class CsvImportExport

#Region "Private classes"
        ''' <summary>
        ''' Represents a member of a data model
        ''' </summary>
        Private Class DataModelMember

            Public Sub New(memberName As String,
                           columnName As String,
                           memberInfo As Reflection.MemberInfo)

                _MemberName = memberName
                _ColumnName = columnName
                _MemberInfo = memberInfo

            End Sub

            Public ReadOnly Property MemberName As String

            ''' <summary>
            ''' Header text for the member: the CsvColumnAttribute name if the member has one,
            ''' otherwise the member name.
            ''' </summary>
            Public ReadOnly Property ColumnName As String

            Public ReadOnly Property MemberInfo As Reflection.MemberInfo

        End Class

        ''' <summary>
        ''' Represents the state of processing a CSV file
        ''' </summary>
        Private Class ReaderState

            ''' <summary>
            ''' Stays Nothing until the first CR or LF outside a quoted field is seen. After that it
            ''' never changes for the rest of the read, because ProcessChar only sets it while it
            ''' has no value.
            ''' </summary>
            Public Property EolChar As Char?

            ''' <summary>
            ''' The other of CR and LF, which ReadCsvLine skips wherever it appears outside quotes.
            ''' With CRLF input, CR ends each record and the LF that follows is dropped. With
            ''' LF-only input, LF ends each record and any CR is dropped.
            ''' </summary>
            Public Property IgnoreChar As Char?

            ''' <summary>
            ''' If the state of the Processor needs any additional processing, it will be done here
            ''' </summary>
            Public Sub ProcessChar(currChar As Char)

                ' When operating with both \r and \n, make sure \r will always be the EOL char
                If Not Me.EolChar.HasValue AndAlso currChar = vbCr Then
                    Me.EolChar = vbCr
                    Me.IgnoreChar = vbLf
                ElseIf Not Me.EolChar.HasValue AndAlso currChar = vbLf Then
                    ' Input whose first line break is a lone LF is treated as LF-terminated from
                    ' then on.
                    Me.EolChar = vbLf
                    Me.IgnoreChar = vbCr
                End If

            End Sub

            ''' <summary>
            ''' Returns False until a line ending has been chosen. ReadCsvLine calls ProcessChar
            ''' before this check, so the first CR or LF it meets already counts as the end of the
            ''' record.
            ''' </summary>
            Public Function IsEol(currChar As Char) As Boolean

                If Me.EolChar.HasValue Then
                    Return currChar = Me.EolChar.Value
                End If
                Return False

            End Function

            Public Function IsIgnore(currChar As Char) As Boolean

                If Me.IgnoreChar.HasValue Then
                    Return currChar = Me.IgnoreChar.Value
                End If
                Return False

            End Function

        End Class
#End Region

#Region "Constructors"
        ''' <summary>
        ''' The private constructor blocks instances; every member of the class is Shared.
        ''' </summary>
        Private Sub New()

        End Sub
#End Region

#Region "Write Methods"
        Public Shared Function WriteDataModelToString(Of T As Class)(dataRows As List(Of T),
                                                                     includeHeaders As Boolean) As String

            Dim sb As New System.Text.StringBuilder

            Using writer As New StringWriter(sb)
                WriteDataModel(writer, includeHeaders, dataRows)
            End Using

            ' Disposing the StringWriter leaves the StringBuilder's contents intact, so the text
            ' can be read after the Using block ends.
            Return sb.ToString()

        End Function

        Public Shared Sub WriteDataModelToStream(Of T As Class)(dataRows As List(Of T),
                                                                stream As Stream,
                                                                includeHeaders As Boolean)

            ' Disposing the StreamWriter flushes the buffered text and also closes the caller's
            ' stream, so the stream cannot be used afterwards.
            Using writer As New StreamWriter(stream)

                WriteDataModel(writer, includeHeaders, dataRows)

            End Using

        End Sub

        Public Shared Sub WriteDataModelToFile(Of T As Class)(dataRows As List(Of T),
                                                              filePath As String,
                                                              includeHeaders As Boolean)


            ' FileMode.Create overwrites an existing file. FileShare.Read lets other readers open
            ' the file while it is being written.
            Using stream As New FileStream(filePath, FileMode.Create, FileAccess.Write, FileShare.Read)

                Using writer As New StreamWriter(stream)

                    WriteDataModel(writer, includeHeaders, dataRows)

                End Using

            End Using


        End Sub

        Public Shared Function WriteDataTableToString(table As DataTable,
                                                      includeHeaders As Boolean) As String

            Dim sb As New System.Text.StringBuilder

            Using writer As New StringWriter(sb)
                WriteDataTable(writer, includeHeaders, table)
            End Using

            Return sb.ToString()

        End Function

        Public Shared Sub WriteDataTableToStream(table As DataTable,
                                                 stream As Stream,
                                                 includeHeaders As Boolean)

            ' As with WriteDataModelToStream, disposing the writer closes the stream that was
            ' passed in.
            Using writer As New StreamWriter(stream)

                WriteDataTable(writer, includeHeaders, table)

            End Using

        End Sub

        Public Shared Sub WriteDataTableToFile(table As DataTable,
                                                filePath As String,
                                                includeHeaders As Boolean)


            ' Overwrites any existing file, the same way as WriteDataModelToFile.
            Using stream As New FileStream(filePath, FileMode.Create, FileAccess.Write, FileShare.Read)

                Using writer As New StreamWriter(stream)

                    WriteDataTable(writer, includeHeaders, table)

                End Using

            End Using


        End Sub

        ''' <summary>
        ''' Writes an optional header line, then one line per object, with columns in the
        ''' enumeration order of the member dictionary. Headers and values come from the same
        ''' dictionary, so they stay aligned.
        ''' </summary>
        Private Shared Sub WriteDataModel(Of T As Class)(writer As TextWriter,
                                                         includeHeaders As Boolean,
                                                         dataRows As List(Of T))

            Dim writeValues As New List(Of String)
            Dim dataModelMemberToColumn = GetDataModelMemberToColumn(Of T)()

            If includeHeaders Then

                For Each columnNameFromDictionary In dataModelMemberToColumn
                    writeValues.Add(columnNameFromDictionary.Value.ColumnName)
                Next
                writer.WriteLine(BuildCsvLine(writeValues))

            End If

            For Each dataRow In dataRows

                writeValues.Clear()
                Dim value As Object

                For Each modelMember In dataModelMemberToColumn
                    ' Any failure while getting a value writes an empty field instead of aborting,
                    ' so later columns keep their positions. Examples are an indexed property that
                    ' needs arguments, or a Nothing entry in dataRows.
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

                writer.WriteLine(BuildCsvLine(writeValues))

            Next

        End Sub

        ''' <summary>
        ''' Headers are the DataTable column names, and each row writes every column in table order.
        ''' </summary>
        Private Shared Sub WriteDataTable(writer As TextWriter,
                                          includeHeaders As Boolean,
                                          table As DataTable)

            Dim writeValues As New List(Of String)

            If includeHeaders Then

                For Each dataColumn As DataColumn In table.Columns
                    writeValues.Add(dataColumn.ColumnName)
                Next
                writer.WriteLine(BuildCsvLine(writeValues))

            End If

            For Each dataRow As DataRow In table.Rows

                writeValues.Clear()

                For Each dataColumn As DataColumn In table.Columns
                    Try
                        ' DBNull becomes an empty field, so reading the file back into a DataTable
                        ' gives an empty string rather than DBNull.
                        writeValues.Add(If(
                            dataRow.IsNull(dataColumn),
                            String.Empty,
                            SerializeValue(dataRow(dataColumn)))
                        )
                    Catch
                        writeValues.Add(String.Empty)
                    End Try
                Next

                writer.WriteLine(BuildCsvLine(writeValues))

            Next

        End Sub

#End Region

#Region "Read Methods"
        Public Shared Function ReadDataModelFromString(Of T As {Class, New})(csv As String,
                                                                             hasHeaders As Boolean) As List(Of T)

            Using reader As New StringReader(csv)
                Return ReadDataModel(Of T)(reader, hasHeaders)
            End Using

        End Function

        Public Shared Function ReadDataModelFromStream(Of T As {Class, New})(stream As Stream,
                                                                             hasHeaders As Boolean) As List(Of T)

            ' Disposing the StreamReader also closes the caller's stream.
            Using reader As New StreamReader(stream)
                Return ReadDataModel(Of T)(reader, hasHeaders)
            End Using

        End Function

        Public Shared Function ReadDataModelFromFile(Of T As {Class, New})(filePath As String,
                                                                           hasHeaders As Boolean) As List(Of T)

            ' FileMode.Open requires the file to exist. FileShare.Read allows other readers but
            ' not writers while the file is open.
            Using stream As New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read)
                Using reader As New StreamReader(stream)
                    Return ReadDataModel(Of T)(reader, hasHeaders)
                End Using
            End Using

        End Function

        Public Shared Function ReadDataTableFromString(csv As String,
                                                       hasHeaders As Boolean) As DataTable

            Using reader As New StringReader(csv)
                Return ReadDataTable(reader, hasHeaders)
            End Using

        End Function

        Public Shared Function ReadDataTableFromStream(stream As Stream,
                                                       hasHeaders As Boolean) As DataTable

            Using reader As New StreamReader(stream)
                Return ReadDataTable(reader, hasHeaders)
            End Using

        End Function

        Public Shared Function ReadDataTableFromFile(filePath As String,
                                                     hasHeaders As Boolean) As DataTable

            Using stream As New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read)
                Using reader As New StreamReader(stream)

                    Return ReadDataTable(reader, hasHeaders)

                End Using
            End Using

        End Function

        ''' <summary>
        ''' Builds dataModelMemberOrder, in which index i names the member that receives field i of
        ''' each record. It then creates one T per record and fills the members whose text it can
        ''' parse.
        ''' </summary>
        Private Shared Function ReadDataModel(Of T As {Class, New})(reader As TextReader,
                                                                    hasHeaders As Boolean) As List(Of T)

            Dim dataRows As New List(Of T)
            Dim dataModelMember As DataModelMember = Nothing
            Dim dataModelMemberOrder As New List(Of DataModelMember)
            Dim readerState As New ReaderState
            Dim readValues As List(Of String)
            Dim memberType As Type
            Dim memberValue As Object

            Dim dataModelColumnToMember = GetDataModelColumnToMember(Of T)()

            If hasHeaders Then

                readValues = ReadCsvLine(reader, readerState)
                ' Empty input returns Nothing rather than an empty list when headers are expected;
                ' without headers the same input yields an empty list.
                If readValues Is Nothing Then Return Nothing

                ' Header text must match a column name exactly, including case. An unknown header
                ' gets a Nothing slot so later fields keep their positions; for example, headers
                ' Id,Extra,Name give the slots Id, Nothing, Name.
                For i = 0 To readValues.Count - 1
                    If dataModelColumnToMember.TryGetValue(readValues(i), dataModelMember) Then
                        dataModelMemberOrder.Add(dataModelMember)
                    Else
                        dataModelMemberOrder.Add(Nothing)
                    End If
                Next

            Else

                ' Without headers, fields are taken to be in the dictionary's enumeration order.
                ' This is the same member order WriteDataModel uses, since both dictionaries are
                ' built from GetMembers for the same type.
                For Each dataColumn In dataModelColumnToMember
                    dataModelMemberOrder.Add(dataColumn.Value)
                Next

            End If

            Do

                readValues = ReadCsvLine(reader, readerState)
                If readValues Is Nothing Then Exit Do

                Dim dataRow As New T

                ' Fields beyond the known slots are ignored, and members past the last field keep
                ' their constructor defaults. A blank line yields one empty field and still adds
                ' an object.
                For i = 0 To Math.Min(readValues.Count, dataModelMemberOrder.Count) - 1

                    dataModelMember = dataModelMemberOrder.Item(i)
                    memberValue = Nothing

                    If dataModelMember IsNot Nothing Then

                        If TypeOf dataModelMember.MemberInfo Is FieldInfo Then

                            memberType = DirectCast(dataModelMember.MemberInfo, FieldInfo).FieldType
                            ' Text that fails to parse leaves the member untouched instead of
                            ' failing the row; for example, abc for an Integer field leaves it at
                            ' 0.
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
                                ' Read-only properties are skipped silently.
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
        ''' Every column is typed String, and no value conversion is done.
        ''' </summary>
        Private Shared Function ReadDataTable(reader As TextReader,
                                               hasHeaders As Boolean) As DataTable

            Dim table As New DataTable
            Dim readerState As New ReaderState
            Dim readValues As List(Of String)

            If hasHeaders Then
                readValues = ReadCsvLine(reader, readerState)

                ' Empty input with headers expected returns Nothing.
                If readValues Is Nothing Then Return Nothing

                For Each columnHeader In readValues
                    ' A repeated header name makes Columns.Add throw, because DataTable column
                    ' names must be unique.
                    table.Columns.Add(columnHeader, GetType(String))
                Next
            End If

            Do
                readValues = ReadCsvLine(reader, readerState)
                If readValues Is Nothing Then Exit Do

                ' Widens the table when a record has more fields than there are columns, naming
                ' each new column from the current count. For example, headers A,B followed by a
                ' four-field record add Column2 and Column3. Rows added earlier get DBNull in the
                ' new columns, and shorter rows leave their trailing columns DBNull.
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
        ''' Returns the text for one value, with Nothing written as an empty field.
        ''' </summary>
        Private Shared Function SerializeValue(value As Object) As String

            If value Is Nothing Then Return String.Empty
            ' Enum values are written by name. ToString is used instead when GetName finds no
            ' single member with that value, such as an undefined number or a combination of
            ' flags.
            If value.GetType.IsEnum Then Return If(System.Enum.GetName(value.GetType, value), value.ToString)
            If Nullable.GetUnderlyingType(value.GetType) IsNot Nothing Then
                value = value.GetType.GetProperty("Value").GetValue(value)
            End If
            ' Byte arrays become Base64, which TryParseValue decodes. Everything else uses
            ' ToString, whose culture-dependent number formats the TryParse calls read back under
            ' the same culture.
            If value.GetType = GetType(Byte()) Then
                Return Convert.ToBase64String(DirectCast(value, Byte()))
            Else
                Return value.ToString
            End If

        End Function

        ''' <summary>
        ''' Converts one field's text to the target type and returns False instead of throwing;
        ''' callers ignore output whenever False is returned.
        ''' </summary>
        Private Shared Function TryParseValue(value As String,
                                               type As Type,
                                               ByRef output As Object) As Boolean
            Dim success As Boolean = False

            Try
                If type.IsEnum Then

                    Try
                        ' Names are matched ignoring case. Enum.Parse also accepts numeric text
                        ' and comma-separated names; any exception in the fallback below reaches
                        ' the outer Catch and returns False.
                        output = [System].Enum.Parse(type, value, True)
                        success = True
                    Catch
                        ' covers a possible integer enum type
                        output = Convert.ChangeType(Integer.Parse(value), type)
                        success = True
                    End Try

                ElseIf type Is GetType(String) Then

                    ' Strings are taken as they are, after UnescapeCsvField has already removed
                    ' the quotes or trimmed the text.
                    output = value
                    success = True

                Else

                    If Nullable.GetUnderlyingType(type) IsNot Nothing Then
                        ' For a Nullable target, an empty field means Nothing, so the caller sets
                        ' the member to Nothing rather than skipping it.
                        If String.IsNullOrEmpty(value) Then
                            output = Nothing
                            Return True
                        End If
                        type = Nullable.GetUnderlyingType(type)
                        ' A Nullable enum recurses with the plain enum type so that it takes the
                        ' enum branch above.
                        If type.IsEnum Then Return TryParseValue(value, type, output)
                    End If

                    ' Numeric types use TryParse under the current culture. Empty text fails for
                    ' them, so a non-nullable number is left unset.
                    Select Case type
                        Case GetType(Int64)
                            success = Int64.TryParse(value, output)
                        Case GetType(UInt64)
                            success = UInt64.TryParse(value, output)
                        Case GetType(Int32)
                            success = Int32.TryParse(value, output)
                        Case GetType(UInt32)
                            success = UInt32.TryParse(value, output)
                        Case GetType(Int16)
                            success = Int16.TryParse(value, output)
                        Case GetType(UInt16)
                            success = UInt16.TryParse(value, output)
                        Case GetType(Byte)
                            success = Byte.TryParse(value, output)
                        Case GetType(Single)
                            success = Single.TryParse(value, output)
                        Case GetType(Double)
                            success = Double.TryParse(value, output)
                        Case GetType(Decimal)
                            success = Decimal.TryParse(value, output)
                        Case GetType(Byte())
                            ' Invalid Base64 throws and reaches the outer Catch, which returns
                            ' False.
                            output = Convert.FromBase64String(value)
                            success = True
                        Case Else
                            ' Other types, such as Boolean, DateTime or Char, go through
                            ' Convert.ChangeType. It throws for text it cannot convert or types it
                            ' does not support, and the outer Catch turns that into False.
                            output = Convert.ChangeType(value, type)
                            success = True
                    End Select

                End If

            Catch
                success = False
            End Try

            Return success

        End Function

        ''' <summary>
        ''' Maps each public instance field and property name to its column, for writing. Because
        ''' the key is the member name, two members given the same CsvColumnAttribute name are both
        ''' written, under identical headers.
        ''' </summary>
        Private Shared Function GetDataModelMemberToColumn(Of T As Class)() As Dictionary(Of String, DataModelMember)

            Dim dataModelMemberToColumn As New Dictionary(Of String, DataModelMember)
            Dim typeMembers = GetType(T).GetMembers(BindingFlags.Public Or BindingFlags.Instance)

            For Each typeMember In typeMembers
                If typeMember.MemberType = MemberTypes.Field OrElse typeMember.MemberType = MemberTypes.Property Then

                    Dim columnAttribute As CsvColumnAttribute = typeMember.GetCustomAttribute(Of CsvColumnAttribute)

                    If columnAttribute IsNot Nothing Then
                        dataModelMemberToColumn.Add(typeMember.Name, New DataModelMember(typeMember.Name, columnAttribute.ColumnName, typeMember))
                    Else
                        dataModelMemberToColumn.Add(typeMember.Name, New DataModelMember(typeMember.Name, typeMember.Name, typeMember))
                    End If

                End If
            Next

            Return dataModelMemberToColumn

        End Function

        ''' <summary>
        ''' Maps the same members by column name, for matching headers when reading. Two members
        ''' that resolve to the same column name make Dictionary.Add throw ArgumentException, for
        ''' example a property named Code and another property whose CsvColumnAttribute names Code.
        ''' </summary>
        Private Shared Function GetDataModelColumnToMember(Of T As Class)() As Dictionary(Of String, DataModelMember)

            Dim dataModelColumnToMember As New Dictionary(Of String, DataModelMember)
            Dim typeMembers = GetType(T).GetMembers(BindingFlags.Public Or BindingFlags.Instance)

            For Each typeMember In typeMembers
                If typeMember.MemberType = MemberTypes.Field OrElse typeMember.MemberType = MemberTypes.Property Then

                    Dim columnAttribute As CsvColumnAttribute = typeMember.GetCustomAttribute(Of CsvColumnAttribute)

                    If columnAttribute IsNot Nothing Then
                        dataModelColumnToMember.Add(columnAttribute.ColumnName, New DataModelMember(typeMember.Name, columnAttribute.ColumnName, typeMember))
                    Else
                        dataModelColumnToMember.Add(typeMember.Name, New DataModelMember(typeMember.Name, typeMember.Name, typeMember))
                    End If

                End If
            Next

            Return dataModelColumnToMember

        End Function

        ''' <summary>
        ''' Escapes the fields one by one and joins them with commas. No line break is added,
        ''' because the callers use WriteLine.
        ''' </summary>
        Private Shared Function BuildCsvLine(fields As List(Of String)) As String

            Return String.Join(",", fields.Select(Function(s) EscapeCsvField(s)))

        End Function

        ''' <summary>
        ''' Reads one character at a time until an unquoted line ending or the end of input. It
        ''' returns the record's fields, or Nothing when the input was already exhausted. Characters
        ''' inside quotes bypass ReaderState, so commas and line breaks there stay in the field.
        ''' </summary>
        Private Shared Function ReadCsvLine(reader As TextReader,
                                            readerState As ReaderState) As List(Of String)

            Dim readChar(0) As Char
            Dim currChar As Char
            Dim fieldBuffer As New System.Text.StringBuilder(64)
            Dim recordFields As New List(Of String)
            Dim inQuote As Boolean

            Do
                If reader.Read(readChar, 0, 1) = 0 Then

                    If recordFields.Count = 0 AndAlso fieldBuffer.Length = 0 Then
                        ' EOF
                        Return Nothing
                    Else
                        ' maybe last record in the file was not followed by \r\n
                        Exit Do
                    End If

                End If

                currChar = readChar(0)

                If inQuote Then

                    ' A quote inside a quoted field closes it. For a doubled quote, the next quote
                    ' reopens quoting through the unquoted branch below, and both quotes stay in
                    ' the buffer for UnescapeCsvField. For example, "a""b" is buffered as "a""b"
                    ' and unescapes to a"b.
                    If currChar = """"c Then
                        inQuote = Not inQuote
                    End If

                    fieldBuffer.Append(currChar)

                    Continue Do

                End If

                ' Must run before IsIgnore and IsEol, so the first CR or LF both fixes the line
                ' ending and ends this record.
                readerState.ProcessChar(currChar)

                ' With CRLF input, this drops the LF left at the start of the next record after a
                ' CR ended the previous one.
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

                    ' This toggle also handles the quote that opens a field. The quote is kept in
                    ' the buffer so UnescapeCsvField can tell quoted fields from unquoted ones.
                    If currChar = """"c Then
                        inQuote = Not inQuote
                    End If

                    fieldBuffer.Append(currChar)
                End If

            Loop

            ' Adds the last field, so a returned record has one more field than its unquoted
            ' commas: a,,b gives three fields, and an empty line gives one empty field.
            recordFields.Add(UnescapeCsvField(fieldBuffer.ToString()))

            Return recordFields

        End Function

        ''' <summary>
        ''' Wraps a field in quotes when it contains a comma, quote, CR or LF, and doubles any inner
        ''' quotes. For example, a"b becomes "a""b" and a,b becomes "a,b". Other fields are written
        ''' unchanged, including leading or trailing spaces, which UnescapeCsvField trims when they
        ''' are read back.
        ''' </summary>
        Private Shared Function EscapeCsvField(data As String) As String

            Dim encapsulate = False
            Dim ret = data

            If data.Contains("""") Or data.Contains(vbCr) Or data.Contains(vbLf) Then
                encapsulate = True
                ret = ret.Replace("""", """""")
            End If

            If data.Contains(",") Then
                encapsulate = True
            End If

            If encapsulate Then
                ret = """" & ret & """"
            End If

            Return ret

        End Function

        Private Shared Function UnescapeCsvField(data As String) As String

            ' Unquotes only a field that starts and ends with a quote and is at least two
            ' characters long, so a lone quote character is just trimmed. Quoted fields keep their
            ' inner spaces, while unquoted ones are trimmed.
            If data.StartsWith("""") And data.EndsWith("""") And data.Length >= 2 Then

                data = data.Substring(1, data.Length - 2)
                data = data.Replace("""""", """")

            Else

                data = data.Trim()

            End If

            Return data

        End Function

#End Region

    End Class
End Namespace
