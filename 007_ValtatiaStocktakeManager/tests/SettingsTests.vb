Imports System.IO

''' <summary>
''' Round-trips clsSettings through an XML file in a fresh temporary folder, and checks the defaults
''' that a missing file yields.
''' </summary>
Public Class SettingsTests

    <Fact>
    Public Sub SaveThenLoad_RoundTripsEveryGroup_AndMissingFileGivesDefaults()
        ' A unique folder that does not exist yet, removed in Finally whatever the outcome.
        Dim strFolder As String = Path.Combine(Path.GetTempPath(), "StocktakeSettings_" & Guid.NewGuid.ToString("N"))
        Dim strFile As String = Path.Combine(strFolder, "AppSettings.xml")
        Try
            Dim objSettings As New clsSettings
            objSettings.SQLServerName = "127.0.0.1,14330"
            objSettings.SQLUseWindowAuth = False
            objSettings.SQLUserPass = "Valtatia1"
            ' A non-default port, since a missing file gives "0", as asserted at the end.
            objSettings.SMTPPort = "2525"
            objSettings.SMTPSSLRequired = False
            objSettings.OPTEnableItemPicking = True
            objSettings.ScheduleType = clsSettings.SyncScheduleType.Interval
            objSettings.ScheduleIntervalInMinute = 15
            ' The folder does not exist yet; saving creates it.
            objSettings.SaveSettings(strFile)

            Dim objLoaded As clsSettings = clsSettings.LoadSettings(strFile)
            Assert.Equal("127.0.0.1,14330", objLoaded.SQLServerName)
            Assert.False(objLoaded.SQLUseWindowAuth)
            Assert.Equal("Valtatia1", objLoaded.SQLUserPass)
            Assert.Equal("2525", objLoaded.SMTPPort)
            Assert.False(objLoaded.SMTPSSLRequired)
            Assert.True(objLoaded.OPTEnableItemPicking)
            Assert.Equal(clsSettings.SyncScheduleType.Interval, objLoaded.ScheduleType)
            Assert.Equal(15, objLoaded.ScheduleIntervalInMinute)
            ' ScheduleTime was never set, so this is its default carried through save and load.
            Assert.Equal("11:00 PM", objLoaded.ScheduleTime)
            ' Loading only reads, so a file that another reader holds open still loads.
            Using fsReader As FileStream = File.OpenRead(strFile)
                Assert.Equal("2525", clsSettings.LoadSettings(strFile).SMTPPort)
            End Using

            ' A missing file gives a default object instead of an exception.
            Dim objDefaults As clsSettings = clsSettings.LoadSettings(Path.Combine(strFolder, "none.xml"))
            Assert.Equal("0", objDefaults.SMTPPort)
            Assert.True(objDefaults.SQLUseWindowAuth)
        Finally
            If Directory.Exists(strFolder) Then Directory.Delete(strFolder, True)
        End Try
    End Sub

End Class
