''' <summary>
''' The settings dialog (needs a display: DISPLAY=:99 with Xvfb running).
''' </summary>
Public Class frmConfigTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own temporary folder, so a settings.xml from another run cannot
    ''' be loaded here.
    ''' </summary>
    Private ReadOnly m_strFolder As String = Path.Combine(Path.GetTempPath(), "tcptunnel-form-" & Guid.NewGuid.ToString("N"))

    ''' <summary>
    ''' xUnit builds a new instance per test. ConfigFolder is set before the container is created,
    ''' and modMain.Settings is replaced, so each test starts from fresh settings in its own folder.
    ''' </summary>
    Public Sub New()
        SettingsContainer.ConfigFolder = m_strFolder
        modMain.Settings = New SettingsContainer
    End Sub

    ''' <summary>
    ''' Errors are ignored because the folder may never have been created when nothing was saved.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        SettingsContainer.ConfigFolder = Nothing
        Try : Directory.Delete(m_strFolder, True) : Catch : End Try
    End Sub

    <Fact>
    Public Sub RefusesBadValuesAndSavesGoodOnes()
        Dim strFile As String = Path.Combine(m_strFolder, "settings.xml")

        Using frm As New frmConfig
            frm.Show()
            ' Three bad inputs: 300 is out of range for an IPv4 part, and the host and key are
            ' empty. Each field must get an error, and no file may be written.
            frm.txtBindIP.Text = "300.1.2.3"
            frm.txtForwardHost.Text = ""
            frm.txtPreSharedKey.Text = ""
            frm.butOk.PerformClick()

            Assert.NotEqual("", frm.epError.GetError(frm.txtBindIP))
            Assert.NotEqual("", frm.epError.GetError(frm.txtForwardHost))
            Assert.NotEqual("", frm.epError.GetError(frm.txtPreSharedKey))
            Assert.False(File.Exists(strFile))

            frm.txtBindIP.Text = "127.0.0.1"
            frm.nudBindPort.Value = 15100
            frm.txtForwardHost.Text = "localhost"
            frm.nudForwardPort.Value = 15101
            ' The test expects index 1 to load back as ConnectionMode.Client.
            frm.cmbConnectionMode.SelectedIndex = 1
            frm.txtPreSharedKey.Text = "secret"
            frm.butOk.PerformClick()

            Assert.Equal(Windows.Forms.DialogResult.OK, frm.DialogResult)
        End Using

        ' The dialog is expected to have saved to settings.xml inside ConfigFolder, and the values
        ' must survive a reload from that file.
        Dim scLoaded As SettingsContainer = SettingsContainer.LoadSettings(strFile)
        Assert.Equal(IPAddress.Loopback, scLoaded.BindAddress)
        Assert.Equal(15100, scLoaded.BindPort)
        Assert.Equal("localhost", scLoaded.ForwardHost)
        Assert.Equal(15101, scLoaded.ForwardPort)
        Assert.Equal(ConnectionMode.Client, scLoaded.ConnectionMode)
        Assert.Equal("secret", scLoaded.PreSharedKey)
    End Sub

End Class
