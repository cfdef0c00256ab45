' Keeps local copies of label and report files in step with a database register by polling on a
' one-shot timer. The constructor arms the timer for a first tick after at most 30 seconds.
' SynchroniseFiles then compares each file's server hash, including any per-host override, with
' the hash remembered from the previous pass. It copies changed files into two destination folders
' each and rearms the timer for the full interval. m_fileRegister carries the previous pass's
' table, LocalHash included, between passes. Errors are raised through SyncError instead of being
' thrown, and FileSynchronisationComplete follows every pass.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Security.Cryptography
Imports System.Timers

Public Class FileSyncManager

#Region " Events "
    Public Event SyncError(ByVal ex As Exception)
    Public Event FileSynchronised(ByVal fileName As String)
    Public Event FileSynchronisationComplete()
#End Region

#Region " Class constants "
    Private Const _FILE_SYNC_INTERVAL_SECS_ As Integer = 300
#End Region

#Region " Private members "
    Private m_fileRegister As DataTable = Nothing
    Private m_checkTimer As Timer
    Private m_connString As String
    Private m_hostName As String
    Private m_intervalSecs As Double
#End Region

#Region " Constructor "
    Public Sub New(ByVal connectionString As String, ByVal hostName As String, Optional ByVal intervalSecs As Double? = Nothing)
        m_connString = connectionString
        m_hostName = hostName
        ' With no interval given, passes run every 300 seconds.
        m_intervalSecs = If(intervalSecs, _FILE_SYNC_INTERVAL_SECS_)

        m_checkTimer = New Timer()
        ' AutoReset is off so a pass can never overlap the next one; SynchroniseFiles restarts the
        ' timer itself when it finishes.
        m_checkTimer.AutoReset = False
        ' The first tick waits for the shorter of 30 seconds and the interval: the default of 300
        ' gives 30 seconds, and an interval of 10 gives 10 seconds.
        m_checkTimer.Interval = Math.Min(30, m_intervalSecs) * 1000
        AddHandler m_checkTimer.Elapsed, AddressOf SynchroniseFiles
        m_checkTimer.Start()
    End Sub
#End Region

#Region " Private functions "
    Private Function GetSychronisedFileTable() As DataTable
        Using cn As New SqlClient.SqlConnection(m_connString)
        ' A SynchronisedFileException row for this host overrides both the subdirectory and the
        ' hash. Without one, SubDir is empty and ServerHash is the master hash. LocalHash starts
        ' as a null column filled in during the pass.
        Dim sql = "SELECT SF.[FileName], SF.[Type], SF.SourcePath, ISNULL(SFE.HostName, '') AS SubDir, 
                            ISNULL(SFE.FileHash, SF.FileHash) as ServerHash, CAST(NULL AS NVarChar) as LocalHash
                            FROM SynchronisedFile SF
                            LEFT JOIN (SELECT [FileName], HostName, FileHash FROM SynchronisedFileException WHERE HostName = @hostName) SFE ON SF.[FileName] = SFE.[FileName]"

        Dim cmd As New SqlClient.SqlCommand(sql, cn)
        cmd.Parameters.AddWithValue("@hostName", m_hostName)
        Dim da As New SqlDataAdapter(cmd)
        cn.Open()
        Dim ds As New DataSet()
        da.Fill(ds)
        cn.Close()
        ds.Tables(0).TableName = "SynchronisedFile"
        Return ds.Tables("SynchronisedFile")
        End Using
    End Function

    Private Sub SynchroniseFiles()
        ' Returns the first matching register row, or Nothing when the Select found none.
        Dim firstRow = Function(rows As DataRow()) If(rows.Length > 0, rows(0), Nothing)
        Try
            ' On the first pass the register comes straight from the database with every LocalHash
            ' null, so every file is treated as changed and checked against disk.
            If m_fileRegister Is Nothing Then
                m_fileRegister = GetSychronisedFileTable()
            End If

            Dim changes = New List(Of DataRow)
            Dim currentData = GetSychronisedFileTable()
            For Each row As DataRow In currentData.Rows
                ' Single quotes are doubled so a file name cannot break the DataTable.Select
                ' filter expression.
                Dim existingRow = firstRow(m_fileRegister.Select("FileName = '" & row("FileName").ToString().Replace("'", "''") & "'"))
                If (existingRow Is Nothing) Then
                    ' No existing record of this file.
                    changes.Add(row)
                ElseIf (existingRow.IsNull("LocalHash") OrElse existingRow("LocalHash") <> row("ServerHash")) Then
                    ' No local record of this file or local hash and server hash don't match; add to changes
                    changes.Add(row)
                Else
                    ' Carries the remembered hash into the new table so the file stays unchanged
                    ' on the next pass too.
                    row("LocalHash") = existingRow("LocalHash")
                End If
            Next

            Dim paths = GetFileLocationBaseDirectories()

            Using cn As New SqlConnection(m_connString)
            cn.Open()
            For Each itm In changes
                Dim destinations As New List(Of String)
                If (itm("Type") = "Labels") Then
                    destinations.Add(Path.Combine(paths.Labels1, itm("FileName")))
                    destinations.Add(Path.Combine(paths.Labels2, itm("FileName")))
                Else
                    destinations.Add(Path.Combine(paths.Reports1, itm("FileName")))
                    destinations.Add(Path.Combine(paths.Reports2, itm("FileName")))
                End If

                ' Destinations are hashed on disk in the same Base64 SHA-256 form as GetFileHash,
                ' and a missing destination hashes to an empty string.
                Dim filesToUpdate = destinations.Where(Function(x) GetFileHash(x) <> itm("ServerHash")).ToList()
                If (filesToUpdate.Count > 0) Then
                    ' OPENROWSET reads SourcePath\SubDir\FileName on the database server, so that
                    ' path is resolved there, not locally.
                    Dim bytes As Byte() = New SqlCommand("SELECT * FROM OPENROWSET(BULK N'" + Path.Combine(itm("SourcePath"), itm("SubDir"), itm("FileName")).Replace("'", "''") + "', SINGLE_BLOB) AS Contents", cn).ExecuteScalar
                    Dim success As Boolean = True
                    For Each dest In filesToUpdate
                        ' And, not AndAlso, so every remaining destination is still written
                        ' whatever earlier results were.
                        success = success And WriteFile(dest, bytes)
                    Next
                    If (success) Then
                        ' LocalHash is set only on success; otherwise it stays null and the file
                        ' is retried next pass.
                        itm("LocalHash") = itm("ServerHash")
                        RaiseEvent FileSynchronised(itm("FileName"))
                    End If
                Else
                    ' All files are at the current version already, so set LocalHash to the ServerHash
                    itm("LocalHash") = itm("ServerHash")
                End If
            Next
            cn.Close()
            End Using

            ' The register is replaced only when the whole pass completes; after an exception the
            ' previous register and its hashes are kept.
            m_fileRegister = currentData
            Console.WriteLine("SyncFile completed")

        Catch ex As Exception
            RaiseEvent SyncError(ex)
        End Try

        ' Raised after failed passes as well as successful ones, then later ticks use the full
        ' interval.
        RaiseEvent FileSynchronisationComplete()
        m_checkTimer.Interval = m_intervalSecs * 1000
        m_checkTimer.Start()
    End Sub

    Private Function WriteFile(ByVal path As String, ByVal bytes As Byte()) As Boolean
        Console.WriteLine("Getting new copy of file: " + path)
        ' Writes to a uniquely named temporary file and then moves it over the destination with
        ' overwrite on, so the destination is never left half written.
        Dim tempPath = path + "." + Guid.NewGuid.ToString()
        Try
            File.WriteAllBytes(tempPath, bytes)
            FileIO.FileSystem.MoveFile(tempPath, path, True)
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Try
                ' Failures deleting the temporary file are swallowed so the original exception is
                ' the one rethrown.
                If File.Exists(tempPath) Then
                    File.Delete(tempPath)
                End If
            Catch
            End Try
            Throw ex
        End Try
        Return True
    End Function

    Private Function GetFileLocationBaseDirectories() As BasePaths
        Dim paths As New BasePaths
        Using cn As New SqlConnection(m_connString)
        Dim appLocation As String = New FileInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).DirectoryName
        cn.Open()

        Dim cmdText = "SELECT fldConfigValue AS BasePath FROM Config WHERE fldConfigKey = 'ReportsDestinationFolder'"
        Dim cmd As New SqlCommand(cmdText, cn)
        ' Reports1 comes from the Config table; the other three folders sit beside the executing
        ' assembly.
        paths.Reports1 = cmd.ExecuteScalar

        paths.Reports2 = Path.Combine(appLocation, "Reports")
        paths.Labels1 = Path.Combine(appLocation, "ExLabel")
        paths.Labels2 = Path.Combine(appLocation, "Labels")

        cn.Close()
        Return paths
        End Using
    End Function
#End Region

#Region "Public functions"
    ''' <summary>
    ''' Returns a Base64 SHA-256 of the file contents, or an empty string when the file does not
    ''' exist.
    ''' </summary>
    Public Shared Function GetFileHash(ByVal path As String) As String
        Dim hash As String = ""
        If (File.Exists(path)) Then
            Dim fi As New FileInfo(path)
            Using fs As FileStream = fi.OpenRead()
                hash = Convert.ToBase64String(SHA256.Create().ComputeHash(fs))
                fs.Close()
            End Using
        End If
        Return hash
    End Function
#End Region

#Region "Private structs"
    Private Structure BasePaths
        Public Reports1 As String
        Public Reports2 As String
        Public Labels1 As String
        Public Labels2 As String
    End Structure
#End Region

End Class
