''' <summary>
''' Reads and writes key/value settings in the Config table over an open connection supplied by the
''' caller. GetValue looks up a key. When the stored value is missing or empty, it saves the
''' supplied default through UpdateValue and returns it, so the first read of a new key also creates
''' that key. UpdateValue counts matching rows and then runs an INSERT or an UPDATE on the same
''' command.
''' </summary>
Public Class SMSDBConfig
    Friend Shared Function GetValue(ByVal cnn As SqlClient.SqlConnection, ByVal strConfigKey As String, _
                           ByVal strDefaultConfigValue As String) As String
        Dim strSQL As String = "SELECT TOP 1 fldConfigValue FROM [Config] " & _
                               " WHERE [fldConfigKey] = @fldConfigKey"

        Dim strResult As String
        Using cmd As New SqlClient.SqlCommand(strSQL, cnn)
            cmd.Parameters.Add("@fldConfigKey", SqlDbType.VarChar).Value = strConfigKey
            ' Appending an empty string turns both a missing row (Nothing) and a NULL column into
            ' "". Either of those, like a stored empty value, takes the default branch below.
            strResult = cmd.ExecuteScalar() & ""

            'If does not exist use a default one
            If String.IsNullOrEmpty(strResult) Then
                'Create the new config key or update it
                Call UpdateValue(cnn, strConfigKey, strDefaultConfigValue)
                'Set the strResult as the default config value
                strResult = strDefaultConfigValue
            End If
        End Using

        Return strResult
    End Function

    Friend Shared Sub UpdateValue(ByVal scConnection As SqlClient.SqlConnection, _
                                  ByVal strfldConfigKey As String, _
                                  ByVal strfldConfigValue As String)
        Try

            Dim strSQL As String
            strSQL = "SELECT Count(fldConfigKey) FROM [Config] " & _
                     " WHERE [fldConfigKey] = @fldConfigKey"
            ' One command serves both statements. The count query does not use the value
            ' parameter, but it stays attached for the INSERT or UPDATE that replaces the command
            ' text.
            Using cmd As New SqlClient.SqlCommand(strSQL, scConnection)
                cmd.Parameters.Add("@fldConfigKey", SqlDbType.VarChar).Value = strfldConfigKey
                cmd.Parameters.Add("@fldConfigValue", SqlDbType.VarChar).Value = strfldConfigValue
                If CInt(cmd.ExecuteScalar()) = 0 Then
                    strSQL = "INSERT INTO Config (fldConfigKey,fldConfigValue) " & _
                             "VALUES(@fldConfigKey, @fldConfigValue)"
                Else
                    strSQL = "UPDATE [Config] " & _
                             "SET [fldConfigValue] = @fldConfigValue " & _
                             "WHERE [fldConfigKey] = @fldConfigKey"
                End If

                cmd.CommandText = strSQL
                cmd.ExecuteNonQuery()

            End Using


        Catch ex As Exception
            Throw New ApplicationException("clsSMSConfig.UpdateValue: Error updating record in table ""Config"": " & ex.Message, ex)
        End Try
    End Sub
End Class
