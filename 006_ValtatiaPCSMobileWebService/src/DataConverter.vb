''' <summary>
''' Maps column types to the type names the SQL web service sends (the same names as the mobile
''' client's SqlWebServiceDataConversion), and to SQL Server column types for staging tables.
''' </summary>
Public NotInheritable Class DataConverter

    ''' <summary>
    ''' The private constructor stops instances from being created, so every member is called
    ''' through the class name.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Names must match exactly, with case: "Int32" or "Bool" falls to the throw. These 13 names
    ''' are the same ones GetDataTypeName returns, so a name round-trips through both.
    ''' </summary>
    Public Shared Function GetDataType(strDataType As String) As Type
        Select Case strDataType
            Case "bool" : Return GetType(Boolean)
            Case "byte" : Return GetType(Byte)
            Case "bytearray" : Return GetType(Byte())
            Case "char" : Return GetType(Char)
            Case "datetime" : Return GetType(DateTime)
            Case "decimal" : Return GetType(Decimal)
            Case "double" : Return GetType(Double)
            ' "float" means the 4-byte Single, which GetSqlFieldCreateString turns into REAL.
            ' Double is named "double" and becomes SQL FLOAT.
            Case "float" : Return GetType(Single)
            Case "guid" : Return GetType(Guid)
            Case "int16" : Return GetType(Short)
            Case "int32" : Return GetType(Integer)
            Case "int64" : Return GetType(Long)
            Case "string" : Return GetType(String)
            Case Else
                Throw New InvalidCastException("Unsupported data type " & strDataType & ".")
        End Select
    End Function

    ''' <summary>
    ''' Types are compared by identity, so a Nullable(Of Integer) or any other unlisted type throws.
    ''' Nothing fails every test and then fails at tType.Name.
    ''' </summary>
    Public Shared Function GetDataTypeName(tType As Type) As String
        If tType Is GetType(Boolean) Then Return "bool"
        If tType Is GetType(Byte) Then Return "byte"
        If tType Is GetType(Byte()) Then Return "bytearray"
        If tType Is GetType(Char) Then Return "char"
        If tType Is GetType(DateTime) Then Return "datetime"
        If tType Is GetType(Decimal) Then Return "decimal"
        If tType Is GetType(Double) Then Return "double"
        If tType Is GetType(Single) Then Return "float"
        If tType Is GetType(Guid) Then Return "guid"
        If tType Is GetType(Short) Then Return "int16"
        If tType Is GetType(Integer) Then Return "int32"
        If tType Is GetType(Long) Then Return "int64"
        If tType Is GetType(String) Then Return "string"
        Throw New InvalidCastException("Unsupported data type " & tType.Name & ".")
    End Function

    ''' <summary>
    ''' DECIMAL(28,10) keeps 10 digits after the point and 18 before it. A Decimal with more than 18
    ''' integer digits will not fit the column.
    ''' </summary>
    Public Shared Function GetSqlFieldCreateString(tType As Type) As String
        If tType Is GetType(Boolean) Then Return "BIT"
        If tType Is GetType(Byte) Then Return "TINYINT"
        If tType Is GetType(Byte()) Then Return "VARBINARY(MAX)"
        If tType Is GetType(Char) Then Return "NCHAR(1)"
        If tType Is GetType(DateTime) Then Return "DATETIME2(7)"
        If tType Is GetType(Decimal) Then Return "DECIMAL(28,10)"
        If tType Is GetType(Double) Then Return "FLOAT"
        If tType Is GetType(Single) Then Return "REAL"
        If tType Is GetType(Guid) Then Return "UNIQUEIDENTIFIER"
        If tType Is GetType(Short) Then Return "SMALLINT"
        If tType Is GetType(Integer) Then Return "INT"
        If tType Is GetType(Long) Then Return "BIGINT"
        If tType Is GetType(String) Then Return "NVARCHAR(MAX)"
        Throw New InvalidCastException("Unsupported data type " & tType.Name & ".")
    End Function

    ''' <summary>
    ''' Turns a value as JSON hands it over (Long, Double, String, Boolean, Date, Nothing) into the
    ''' named type: a Guid or a Byte() arrives as its text (base64 for bytes). Nothing gives DBNull.
    ''' </summary>
    Public Shared Function ConvertDataType(objValue As Object, strDataType As String) As Object
        ' This null check comes before the type name is looked at, so a null value gives DBNull
        ' even for an unknown name.
        If objValue Is Nothing OrElse TypeOf objValue Is DBNull Then Return DBNull.Value
        Select Case strDataType
            Case "bytearray"
                If TypeOf objValue Is String Then Return Convert.FromBase64String(CStr(objValue))
                Return CType(objValue, Byte())
            Case "guid"
                ' The value is parsed from ToString, so either a Guid or its text form works.
                Return Guid.Parse(objValue.ToString())
            Case "char"
                ' A String must be exactly one character long. A number is taken as a code point,
                ' so 65 gives "A".
                Return Convert.ToChar(objValue)
            ' Here the value is known to be non-null, and it is thrown away.
            Case "dbnull", "null"
                Return DBNull.Value
            Case Else
                ' InvariantCulture makes "1.5" parse as 1.5 whatever the server culture is. An
                ' unknown name throws from GetDataType, and a Long above Integer.MaxValue sent as
                ' "int32" overflows.
                Return Convert.ChangeType(objValue, GetDataType(strDataType), Globalization.CultureInfo.InvariantCulture)
        End Select
    End Function

End Class
