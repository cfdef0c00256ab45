' Shared helpers used across the program: building SQL Server and ODBC connection strings,
' escaping text for XML, mailing a job-completed notice through clsSMTPMail, writing text files,
' cutting strings into chunks, converting loosely typed values, and checking ORDER BY text. The
' methods keep no state of their own. Only SendAutomatedMessage reads shared state, the global
' g_AppSettings, which must be loaded before it is called. The Parse functions return a fixed
' fallback instead of throwing when conversion fails: 0, or the current time for dates.
Imports System.IO
Imports System.Net.Mail


Public Class clsMethods

    Public Shared Function GetAppPath() As String
        Return My.Application.Info.DirectoryPath
    End Function

    ''' <summary>
    ''' With Windows authentication only the server and catalog go into the string, so the timeout,
    ''' user and password arguments are ignored. With a SQL login all values are joined as given:
    ''' server "SRV", database "IP", user "u", password "p" and timeout "30" give "Data Source=SRV;
    ''' Initial Catalog=IP; User ID=u; Password=p;Connection Timeout=30".
    ''' </summary>
    Public Shared Function BuildConnectionString(ByVal blnUseWindowAuth As Boolean, ByVal strServerName As String, ByVal strDBName As String, ByVal strConnectionTimeout As String, Optional ByVal strUsername As String = "", Optional ByVal strUserPass As String = "")

        Dim strConnStr As String = ""

        If blnUseWindowAuth Then
            strConnStr = "Data Source=" & strServerName & "; Initial Catalog=" & strDBName & "; Integrated Security=true;"
        Else
            strConnStr = "Data Source=" & strServerName & "; Initial Catalog=" & strDBName & "; User ID=" & strUsername & "; Password=" & strUserPass & ";Connection Timeout=" & strConnectionTimeout
        End If

        Return strConnStr

    End Function

    ''' <summary>
    ''' Joins the three values into "DSN=x; Uid=y; Pwd=z" exactly as passed, with no quoting.
    ''' </summary>
    Public Shared Function BuildODBCConnectionString(ByVal strDSN As String, ByVal strUserID As String, ByVal strUserPass As String)

        Return "DSN=" & strDSN & "; Uid=" & strUserID & "; Pwd=" & strUserPass

    End Function

    ''' <summary>
    ''' Escapes the five characters that XML reserves, so the result can sit in element text or a
    ''' quoted attribute; Tom's &lt;A&amp;B&gt; becomes Tom&amp;apos;s &amp;lt;A&amp;amp;B&amp;gt;.
    ''' </summary>
    Public Shared Function EncodeEntry(ByVal strEntry As String) As String

        Dim strEncodedEntry As String = strEntry
        ' "&" has to go first. Replacing it later would also hit the entities made by the other
        ' lines, turning "<" into "&amp;lt;".
        strEncodedEntry = strEncodedEntry.Replace("&", "&amp;")
        strEncodedEntry = strEncodedEntry.Replace(Chr(34), "&quot;")
        strEncodedEntry = strEncodedEntry.Replace("'", "&apos;")
        strEncodedEntry = strEncodedEntry.Replace("<", "&lt;")
        strEncodedEntry = strEncodedEntry.Replace(">", "&gt;")

        Return strEncodedEntry

    End Function

    ''' <summary>
    ''' Builds a fixed HTML notice for one job and sends it using only SMTP values from
    ''' g_AppSettings. The job number appears in the subject after " - " and again in the body. Any
    ''' send failure is passed on to the caller.
    ''' </summary>
    Public Shared Sub SendAutomatedMessage(ByVal strJobNumber As String)

        Try

            Dim strSMTPHost As String = g_AppSettings.SMTPHost
            Dim strSMTPPort As String = g_AppSettings.SMTPPort
            Dim blnSSL As Boolean = g_AppSettings.SMTPSSLRequired
            Dim strSubject As String = g_AppSettings.SMTPSubject & " - " & strJobNumber
            Dim strFrom As String = g_AppSettings.SMTPFrom
            Dim strTo As String = g_AppSettings.SMTPTo
            Dim strSMTPUser As String = g_AppSettings.SMTPUser
            Dim strSMTPPass As String = g_AppSettings.SMTPPass

            Dim strMsgBody As String = ""

            strMsgBody += "<html><head></head>"
            strMsgBody += "<body>"
            strMsgBody += "Hi,"
            strMsgBody += "<br><br> "
            strMsgBody += "Please note that job " & strJobNumber & " is completed and ready for dispatch or pickup."
            strMsgBody += "<br><br>"
            strMsgBody += "<h2><b>***PLEASE DO NOT RESPOND TO THIS MESSAGE***</b></h2>"
            strMsgBody += "</body>"
            strMsgBody += "</html>"

            ' SMTPTo may hold several addresses separated by ";", because SendMail splits it.
            clsSMTPMail.SendMail(strFrom, strTo, strSubject, strMsgBody, strSMTPHost, strSMTPUser, strSMTPPass, strSMTPPort, blnSSL)

        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Writes the text unchanged; blnAppend True adds to an existing file, False replaces its
    ''' contents, and a missing file is created either way.
    ''' </summary>
    Public Shared Sub WriteToFile(ByVal strCSVContent As String, ByVal strDestinationFilePath As String, ByVal blnAppend As Boolean)

        Using Writer As New StreamWriter(strDestinationFilePath, blnAppend)

            Writer.Write(strCSVContent)
            Writer.Dispose()
            Writer.Close()

        End Using

    End Sub

    ''' <summary>
    ''' Cuts the text into consecutive chunks of maxLength characters, with a shorter last chunk:
    ''' "ABCDEFGHIJ" with 8 gives {"ABCDEFGH", "IJ"}, and an empty string gives an empty array.
    ''' Callers that read element 0 must therefore pass non-empty text.
    ''' </summary>
    Public Shared Function SplitStringToArray(ByVal strData As String, ByVal maxLength As Integer) As String()

        Dim result = New List(Of String)()

        While strData.Length <> 0
            If strData.Length <= maxLength Then
                result.Add(strData)
                strData = String.Empty
            Else
                result.Add(strData.Substring(0, maxLength))
                strData = strData.Substring(maxLength)
            End If
        End While

        Return result.ToArray()

    End Function

    Public Shared Function RemoveDoubleQuotes(ByVal strValue As String) As String

        ' Nothing becomes an empty string, so the result is never Nothing.
        strValue = If(strValue, "")
        strValue = strValue.Replace(Chr(34), "")

        Return strValue

    End Function

    ''' <summary>
    ''' Accepts only whole-number text within Integer range, such as "42" or " -7". "4.5", "abc",
    ''' Nothing, DBNull and values past Integer range all give 0. The result comes back as a
    ''' Decimal.
    ''' </summary>
    Public Shared Function ParseInteger(strValue As Object) As Decimal

        Dim intValue As Integer = 0

        Try

            If (Integer.TryParse(CStr(strValue), intValue)) Then
                Return CDec(intValue)
            Else
                Return 0
            End If

        Catch ex As Exception
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Any parse failure returns 0, including Nothing, DBNull, decimals and out-of-range text, so a
    ''' real 0 cannot be told apart from a failed parse.
    ''' </summary>
    Public Shared Function ParseLong(strValue As Object) As Long

        Try
            Return Long.Parse(CStr(strValue))
        Catch ex As Exception
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' The text is parsed as Decimal and then held as Double so Math.Round can round halves away
    ''' from zero: "2.5" with 0 places gives 3, and "-2.5" gives -3. The default of -1 skips
    ''' rounding, and any failure gives 0.
    ''' </summary>
    Public Shared Function ParseDecimal(strValue As Object, Optional intDecimalPlaces As Integer = -1) As Decimal

        Dim dblValue As Double = 0

        Try

            dblValue = CDbl(Decimal.Parse(CStr(strValue)))

            If intDecimalPlaces <> -1 Then
                dblValue = Math.Round(dblValue, intDecimalPlaces, MidpointRounding.AwayFromZero)
            End If

        Catch ex As Exception
            dblValue = 0
        End Try

        Return CDec(dblValue)

    End Function

    ''' <summary>
    ''' Only a boxed Boolean counts. The string "True", the number 1 and Nothing all return False.
    ''' </summary>
    Public Shared Function ParseBoolean(strValue As Object) As Boolean

        If TypeOf (strValue) Is Boolean Then
            Return CBool(strValue)
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Parsing follows the current culture's date formats. Input that cannot be parsed, including
    ''' Nothing, falls back to the current local time, so a bad value looks the same as "now".
    ''' </summary>
    Public Shared Function ParseDate(strValue As Object) As Date

        Dim dteValue As Date

        Try
            dteValue = Date.Parse(CStr(strValue))
        Catch ex As Exception
            dteValue = Date.Now
        End Try

        Return dteValue

    End Function

    ''' <summary>
    ''' True when strOrderBy is a comma-separated list whose every item is one column name, plain
    ''' (\w, Unicode included) or in square brackets, optionally dotted, followed by at most ASC or
    ''' DESC. With blnAllowEmpty an empty or blank list also matches.
    ''' </summary>
    Public Shared Function IsColumnSortList(strOrderBy As String, blnAllowEmpty As Boolean) As Boolean

        Dim strItem As String = "(?:\[[\w\s\.]+\]|\w+)(?:\.(?:\[[\w\s\.]+\]|\w+))*(?:\s+(?:ASC|DESC))?"
        Dim strList As String = strItem & "(?:\s*,\s*" & strItem & ")*"
        ' Making the whole list optional lets "" or "   " match, because the remaining pattern is
        ' then only whitespace.
        If blnAllowEmpty Then strList = "(?:" & strList & ")?"
        ' "Name DESC, [Order Date] asc, t.Id" matches. "LEN(Name)" and "Name DESC DESC" do not,
        ' because parentheses and a second direction fall outside the item pattern.
        Return System.Text.RegularExpressions.Regex.IsMatch(strOrderBy, "^\s*" & strList & "\s*$", System.Text.RegularExpressions.RegexOptions.IgnoreCase)

    End Function

End Class
