Imports System.IO

''' <summary>
''' Points g_strConnectionString at the Stocktake_Test database on the SQL Server stand-in
''' (VALTATIA_SQL_SERVER, default 127.0.0.1,14330, SQL login sa) and builds the tables from the
''' schema script shipped with the library.
''' </summary>
Public Class StocktakeDatabase

    Public Sub New()
        Dim strServer As String = Environment.GetEnvironmentVariable("VALTATIA_SQL_SERVER")
        If String.IsNullOrEmpty(strServer) Then strServer = "127.0.0.1,14330"
        mdlDeclaration.g_strConnectionString = "Data Source=" & strServer & ";Initial Catalog=Stocktake_Test;User ID=sa;Password=Valtatia1;"
        Dim strSchema As String = File.ReadAllText(Path.Combine(Path.GetDirectoryName(New Uri(GetType(StocktakeDatabase).Assembly.CodeBase).LocalPath), "Schema", "Stocktake.sql"))
        Execute("DROP TABLE IF EXISTS [ItemPickingDetails]; DROP TABLE IF EXISTS [ItemPickings]; DROP TABLE IF EXISTS [Branches];")
        Execute(strSchema)
    End Sub

    ''' <summary>
    ''' Empties the three tables, so each test starts from no rows.
    ''' </summary>
    Public Shared Sub Clear()
        Execute("DELETE FROM [ItemPickingDetails]; DELETE FROM [ItemPickings]; DELETE FROM [Branches];")
    End Sub

    Public Shared Function Scalar(strSQL As String) As Object
        Using cnn As New SqlConnection(mdlDeclaration.g_strConnectionString)
            cnn.Open()
            Using cmd As New SqlCommand(strSQL, cnn)
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    Private Shared Sub Execute(strSQL As String)
        Using cnn As New SqlConnection(mdlDeclaration.g_strConnectionString)
            cnn.Open()
            Using cmd As New SqlCommand(strSQL, cnn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

End Class

<CollectionDefinition("Stocktake database")>
Public Class StocktakeDatabaseCollection
    Implements ICollectionFixture(Of StocktakeDatabase)
End Class
