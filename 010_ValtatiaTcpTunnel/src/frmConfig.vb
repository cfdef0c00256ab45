''' <summary>
''' Shows the shared Settings values in the form's controls on load and writes them back only when
''' OK passes validation. Each failing field is flagged through the error provider before deciding,
''' then Settings are saved and the dialog closes with OK; Cancel closes without touching Settings.
''' </summary>
Public Class frmConfig

    Private Sub frmConfig_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Call LoadValues()
    End Sub

    Private Sub butOk_Click(sender As Object, e As EventArgs) Handles butOk.Click
        ' If validation fails the form stays open so the flagged fields can be corrected.
        If SaveValues() = True Then
            Me.DialogResult = DialogResult.OK
            Me.Close()
        End If
    End Sub

    Private Sub butCancel_Click(sender As Object, e As EventArgs) Handles butCancel.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub LoadValues()
        txtBindIP.Text = Settings.BindAddress.ToString
        nudBindPort.Value = Settings.BindPort
        txtForwardHost.Text = Settings.ForwardHost
        nudForwardPort.Value = Settings.ForwardPort
        ' The combo index is used directly as the ConnectionMode value, so item order must match
        ' the enum's numeric values; SaveValues casts it back the same way.
        cmbConnectionMode.SelectedIndex = Settings.ConnectionMode
        txtPreSharedKey.Text = Settings.PreSharedKey
    End Sub

    Private Function SaveValues() As Boolean
        Dim blnAllOK As Boolean = True
        Dim ipaBind As Net.IPAddress = Net.IPAddress.Any

        ' Clearing first removes error icons left from an earlier failed attempt.
        epError.Clear()
        If Not Net.IPAddress.TryParse(txtBindIP.Text, ipaBind) Then
            epError.SetError(txtBindIP, "Bind IP must be a valid IP address")
            blnAllOK = False
        End If

        If String.IsNullOrEmpty(txtForwardHost.Text) Then
            epError.SetError(txtForwardHost, "Forward Host must have a value")
            blnAllOK = False
        End If

        If String.IsNullOrEmpty(txtPreSharedKey.Text) Then
            epError.SetError(txtPreSharedKey, "Pre-shared Key must have a value")
            blnAllOK = False
        End If

        ' All three checks have already run, so every invalid field is flagged together, and
        ' Settings stays unchanged unless all pass.
        If Not blnAllOK Then
            Return False
        End If

        Settings.BindAddress = ipaBind
        Settings.BindPort = CInt(nudBindPort.Value)
        Settings.ForwardHost = txtForwardHost.Text
        Settings.ForwardPort = CInt(nudForwardPort.Value)
        Settings.ConnectionMode = CType(cmbConnectionMode.SelectedIndex, ConnectionMode)
        Settings.PreSharedKey = txtPreSharedKey.Text
        Call Settings.SaveSettings()

        Return True
    End Function
End Class
