''' <summary>
''' Reads database and configuration values (boxed numbers, strings, DBNull) into plain values,
''' falling back to the given default when a value is empty or unreadable.
''' </summary>
Public NotInheritable Class ConversionUtils

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Parses a value as Decimal. intDecimalPlaces -1 keeps every digit; otherwise the value is
    ''' rounded half away from zero. Nothing, DBNull and unreadable text give decDefault.
    ''' </summary>
    Public Shared Function ParseDecimal(ByVal objValue As Object, ByVal intDecimalPlaces As Integer, ByVal decDefault As Decimal) As Decimal
        Dim decValue As Decimal

        If objValue Is Nothing OrElse IsDBNull(objValue) OrElse Not Decimal.TryParse(CStr(objValue), decValue) Then
            Return decDefault
        End If
        If intDecimalPlaces >= 0 Then
            decValue = Math.Round(decValue, intDecimalPlaces, MidpointRounding.AwayFromZero)
        End If
        Return decValue
    End Function

    ''' <summary>
    ''' Parses a value as Integer. A whole number stored as a decimal ("3.00") is read too;
    ''' Nothing, DBNull, fractions and unreadable text give intDefault.
    ''' </summary>
    Public Shared Function ParseInteger(ByVal objValue As Object, ByVal intDefault As Integer) As Integer
        Dim intValue As Integer
        Dim decValue As Decimal

        If objValue Is Nothing OrElse IsDBNull(objValue) Then
            Return intDefault
        End If
        If Integer.TryParse(CStr(objValue), intValue) Then
            Return intValue
        End If
        If Decimal.TryParse(CStr(objValue), decValue) AndAlso decValue = Decimal.Truncate(decValue) AndAlso
           decValue >= Integer.MinValue AndAlso decValue <= Integer.MaxValue Then
            Return CInt(decValue)
        End If
        Return intDefault
    End Function

    ''' <summary>
    ''' Reads a Boolean, the text "TRUE"/"FALSE" (any case, as stored in Config) or a number
    ''' (non-zero is True). Nothing, DBNull and anything else give False.
    ''' </summary>
    Public Shared Function ParseBoolean(ByVal objValue As Object) As Boolean
        Dim blnValue As Boolean
        Dim decValue As Decimal

        If objValue Is Nothing OrElse IsDBNull(objValue) Then
            Return False
        End If
        If TypeOf objValue Is Boolean Then
            Return CBool(objValue)
        End If
        If Boolean.TryParse(CStr(objValue).Trim(), blnValue) Then
            Return blnValue
        End If
        If Decimal.TryParse(CStr(objValue), decValue) Then
            Return decValue <> 0
        End If
        Return False
    End Function

    ''' <summary>
    ''' True when the text reads as a number.
    ''' </summary>
    Public Shared Function IsNumeric(ByVal strValue As String) As Boolean
        Dim decValue As Decimal
        Return strValue IsNot Nothing AndAlso Decimal.TryParse(strValue, decValue)
    End Function

End Class
