Imports System.Windows.Forms
Imports Valtatia.Logging

''' <summary>
''' The on-screen control registers with Log while its window exists. Needs a display (Xvfb).
''' </summary>
Public Class ScreenLogListenerTests

    <Fact>
    Public Sub ControlShowsEntriesOnlyWhileItsWindowExists()
        Using frmHost As New Form()
            Dim sllScreen As New ScreenLogListener() With {.Dock = DockStyle.Fill, .LogLevel = LogLevel.Info}
            frmHost.Controls.Add(sllScreen)

            ' No window yet: nothing is registered, nothing is shown.
            Log.LogInfo("before the window")

            frmHost.Show()
            Log.LogDebug("below the control's level")
            Log.LogInfo("first")
            Log.LogError("second")
            Application.DoEvents()

            ' One row per entry shown: the scroll range is two rows high.
            Assert.Equal(2 * sllScreen.Font.Height, sllScreen.AutoScrollMinSize.Height)

            ' Clearing asks for a redraw: the scroll range shrinks to nothing.
            sllScreen.ClearLog()
            Application.DoEvents()
            Assert.Equal(0, sllScreen.AutoScrollMinSize.Height)
            frmHost.Close()
        End Using
    End Sub

End Class
