' Holds every configurable value of the program and stores it as an XML file through
' XmlSerializer: SQL Server, SMTP, label tool paths, and MoPro ODBC and e-gateway settings. The
' constructor supplies the defaults. SaveSettings writes an instance to the default per-user path
' or a given path, and LoadSettings reads one back. Loading never throws: a missing, unreadable or
' invalid file gives a fresh default instance. Saving swallows all errors, so callers get no sign
' that a write failed.
Imports System.IO
Imports System.Xml.Serialization


''' <summary>
''' XmlSerializer writes each public field as an element named after it. After a field is renamed,
''' an older file no longer fills it, and the constructor default stays.
''' </summary>
<Serializable()> _
Public Class clsSettings

    'SQL Server Settings
    Public SQLServerName As String
    Public SQLDBName As String
    Public SQLUseWindowAuth As Boolean
    Public SQLUserName As String
    Public SQLUserPass As String
    ''' <summary>
    ''' The timeouts and SMTPPort are kept as strings. They are inserted into connection strings or
    ''' converted where they are used.
    ''' </summary>
    Public SQLConnectionTimeOut As String
    Public SMTPHost As String
    Public SMTPPort As String
    Public SMTPSSLRequired As Boolean
    Public SMTPSubject As String
    Public SMTPFrom As String
    Public SMTPTo As String
    Public SMTPUser As String
    Public SMTPPass As String
    Public SyncServiceIntervalInSeconds As Integer
    Public ExLabelAppPath As String
    Public ExLabelTemplatePath As String
    Public ExLabelDataPath As String
    Public MoProODBCDSN As String
    Public MoProODBCUserID As String
    Public MoProODBCPassword As String
    Public MoProODBCConnectionTimeout As String
    Public MoProEGatewayPrefixPO As String
    Public MoProEGatewayInboxPath As String
    Public MoProEGatewayInboxPath_Qube As String
    Public MoProRivetPriceSchedule As String
    Public MoProEntityCode As String

    ' general settings
    Public Sub New()
        Me.SQLServerName = String.Empty
        Me.SQLDBName = String.Empty
        Me.SQLUseWindowAuth = True
        Me.SQLUserName = String.Empty
        Me.SQLUserPass = String.Empty
        Me.SQLConnectionTimeOut = "30"
        Me.SMTPHost = String.Empty
        Me.SMTPPort = "0"
        Me.SMTPSSLRequired = True
        Me.SMTPSubject = "Independant Parts"
        Me.SMTPFrom = String.Empty
        Me.SMTPTo = String.Empty
        Me.SMTPUser = String.Empty
        Me.SMTPPass = String.Empty
        Me.SyncServiceIntervalInSeconds = 5
        Me.ExLabelAppPath = String.Empty
        Me.ExLabelTemplatePath = String.Empty
        Me.ExLabelDataPath = String.Empty
        Me.MoProODBCDSN = String.Empty
        Me.MoProODBCUserID = String.Empty
        Me.MoProODBCPassword = String.Empty
        Me.MoProODBCConnectionTimeout = "30"
        Me.MoProEGatewayPrefixPO = "EXI"
        Me.MoProEGatewayInboxPath = String.Empty
        Me.MoProEGatewayInboxPath_Qube = String.Empty
        Me.MoProRivetPriceSchedule = "rivet"
        Me.MoProEntityCode = "RPH"
    End Sub

    ''' <summary>
    ''' Writes this instance to the per-user SettingsFile and creates the folder if needed.
    ''' FileMode.Create replaces the whole previous file, and any error is discarded.
    ''' </summary>
    Public Sub SaveSettings()
        Try
            Dim fiConFile = New FileInfo(SettingsFile)

            If Not fiConFile.Directory.Exists Then
                fiConFile.Directory.Create()
            End If

            Using writer = New FileStream(fiConFile.FullName, FileMode.Create)
                Dim serializer = New XmlSerializer(GetType(clsSettings))

                serializer.Serialize(writer, Me)
                writer.Flush()
                writer.Close()
            End Using
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Same as the instance version, but writes objSettings instead of Me to the per-user default
    ''' path.
    ''' </summary>
    Public Shared Sub SaveSettings(ByVal objSettings As clsSettings)
        Try
            Dim fiConFile = New FileInfo(SettingsFile)

            If Not fiConFile.Directory.Exists Then
                fiConFile.Directory.Create()
            End If

            Using writer = New FileStream(fiConFile.FullName, FileMode.Create)
                Dim serializer = New XmlSerializer(GetType(clsSettings))

                serializer.Serialize(writer, objSettings)
                writer.Flush()
                writer.Close()
            End Using
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Writes this instance to an explicit path, such as the shared file from SettingsFile(True),
    ''' with the same folder creation and silent failure.
    ''' </summary>
    Public Sub SaveSettings(ByVal strPath As String)
        Try
            Dim fiConFile = New FileInfo(strPath)

            If Not fiConFile.Directory.Exists Then
                fiConFile.Directory.Create()
            End If

            Using writer = New FileStream(fiConFile.FullName, FileMode.Create)
                Dim serializer = New XmlSerializer(GetType(clsSettings))

                serializer.Serialize(writer, Me)
                writer.Flush()
                writer.Close()
            End Using
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Writes the given object to the given path, with the same folder creation and silent failure.
    ''' </summary>
    Public Shared Sub SaveSettings(ByVal objSettings As clsSettings, ByVal strPath As String)
        Try
            Dim fiConFile = New FileInfo(strPath)

            If Not fiConFile.Directory.Exists Then
                fiConFile.Directory.Create()
            End If

            Using writer = New FileStream(fiConFile.FullName, FileMode.Create)
                Dim serializer = New XmlSerializer(GetType(clsSettings))

                serializer.Serialize(writer, objSettings)
                writer.Flush()
                writer.Close()
            End Using
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Reads the per-user file. The folder is created even on a read, so a later save finds it. A
    ''' missing file or any error, including XML that does not match this class, returns a new
    ''' default instance.
    ''' </summary>
    Public Shared Function LoadSettings() As clsSettings
        Try
            Dim fiConFile = New FileInfo(SettingsFile)

            If Not fiConFile.Directory.Exists Then
                fiConFile.Directory.Create()
            End If

            If fiConFile.Exists Then
                ' FileAccess.Read lets loading work when the file itself is read-only.
                Using reader = New FileStream(fiConFile.FullName, FileMode.Open, FileAccess.Read)
                    Dim serializer = New XmlSerializer(GetType(clsSettings))

                    Dim objSettings = DirectCast(serializer.Deserialize(reader), clsSettings)

                    reader.Close()

                    Return objSettings
                End Using
            End If

            Return New clsSettings
        Catch ex As Exception
            Return New clsSettings
        End Try
    End Function

    ''' <summary>
    ''' Same rules as the parameterless load, applied to an explicit path.
    ''' </summary>
    Public Shared Function LoadSettings(ByVal strPath As String) As clsSettings
        Try
            Dim fiConFile = New FileInfo(strPath)

            If Not fiConFile.Directory.Exists Then
                fiConFile.Directory.Create()
            End If

            If fiConFile.Exists Then
                Using reader = New FileStream(fiConFile.FullName, FileMode.Open, FileAccess.Read)
                    Dim serializer = New XmlSerializer(GetType(clsSettings))

                    Dim objSettings = DirectCast(serializer.Deserialize(reader), clsSettings)

                    reader.Close()

                    Return objSettings
                End Using
            End If

            Return New clsSettings
        Catch
            Return New clsSettings
        End Try
    End Function

    ''' <summary>
    ''' False, the default used by the parameterless Save/Load, points to the per-user
    ''' LocalApplicationData folder. True points to CommonApplicationData, shared by all users. Both
    ''' end in "Valtatia\IPs Interface\settings.xml".
    ''' </summary>
    Public Shared ReadOnly Property SettingsFile(Optional ByVal blnCommonAppData As Boolean = False) As String
        Get
            If blnCommonAppData = True Then
                ' The inner Combine keeps "Valtatia\IPs Interface" as two nested folders under the
                ' special folder.
                Return Path.Combine(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Valtatia\IPs Interface"), "settings.xml")
            Else
                Return Path.Combine(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Valtatia\IPs Interface"), "settings.xml")
            End If
        End Get
    End Property

End Class
