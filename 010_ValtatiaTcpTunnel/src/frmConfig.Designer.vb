<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmConfig
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmConfig))
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtBindIP = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.nudBindPort = New System.Windows.Forms.NumericUpDown()
        Me.ttToolTipProvider = New System.Windows.Forms.ToolTip(Me.components)
        Me.nudForwardPort = New System.Windows.Forms.NumericUpDown()
        Me.txtForwardHost = New System.Windows.Forms.TextBox()
        Me.cmbConnectionMode = New System.Windows.Forms.ComboBox()
        Me.txtPreSharedKey = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.butOk = New System.Windows.Forms.Button()
        Me.butCancel = New System.Windows.Forms.Button()
        Me.epError = New System.Windows.Forms.ErrorProvider(Me.components)
        CType(Me.nudBindPort, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudForwardPort, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.epError, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 15)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(44, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Bind IP:"
        '
        'txtBindIP
        '
        Me.txtBindIP.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtBindIP.Location = New System.Drawing.Point(117, 12)
        Me.txtBindIP.Name = "txtBindIP"
        Me.txtBindIP.Size = New System.Drawing.Size(374, 20)
        Me.txtBindIP.TabIndex = 1
        Me.ttToolTipProvider.SetToolTip(Me.txtBindIP, "This is the IP address the service will listen on for incomming connections. Use ""0.0.0.0""" &
        " to bind to all interfaces.")
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(12, 40)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(53, 13)
        Me.Label3.TabIndex = 3
        Me.Label3.Text = "Bind Port:"
        '
        'nudBindPort
        '
        Me.nudBindPort.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.nudBindPort.Location = New System.Drawing.Point(117, 38)
        Me.nudBindPort.Maximum = New Decimal(New Integer() {65535, 0, 0, 0})
        Me.nudBindPort.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudBindPort.Name = "nudBindPort"
        Me.nudBindPort.Size = New System.Drawing.Size(374, 20)
        Me.nudBindPort.TabIndex = 4
        Me.ttToolTipProvider.SetToolTip(Me.nudBindPort, "This is the TCP port the service will listen on for incomming connections.")
        Me.nudBindPort.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'nudForwardPort
        '
        Me.nudForwardPort.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.nudForwardPort.Location = New System.Drawing.Point(117, 90)
        Me.nudForwardPort.Maximum = New Decimal(New Integer() {65535, 0, 0, 0})
        Me.nudForwardPort.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudForwardPort.Name = "nudForwardPort"
        Me.nudForwardPort.Size = New System.Drawing.Size(374, 20)
        Me.nudForwardPort.TabIndex = 8
        Me.ttToolTipProvider.SetToolTip(Me.nudForwardPort, "This is the TCP port the service will forward incoming connections to.")
        Me.nudForwardPort.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'txtForwardHost
        '
        Me.txtForwardHost.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtForwardHost.Location = New System.Drawing.Point(117, 64)
        Me.txtForwardHost.Name = "txtForwardHost"
        Me.txtForwardHost.Size = New System.Drawing.Size(374, 20)
        Me.txtForwardHost.TabIndex = 6
        Me.ttToolTipProvider.SetToolTip(Me.txtForwardHost, "This is the host name or IP address the service will forward incoming connections " &
        "to.")
        '
        'cmbConnectionMode
        '
        Me.cmbConnectionMode.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbConnectionMode.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbConnectionMode.FormattingEnabled = True
        Me.cmbConnectionMode.Items.AddRange(New Object() {"Server", "Client"})
        Me.cmbConnectionMode.Location = New System.Drawing.Point(117, 116)
        Me.cmbConnectionMode.Name = "cmbConnectionMode"
        Me.cmbConnectionMode.Size = New System.Drawing.Size(374, 21)
        Me.cmbConnectionMode.TabIndex = 10
        Me.ttToolTipProvider.SetToolTip(Me.cmbConnectionMode, resources.GetString("cmbConnectionMode.ToolTip"))
        '
        'txtPreSharedKey
        '
        Me.txtPreSharedKey.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtPreSharedKey.Location = New System.Drawing.Point(117, 143)
        Me.txtPreSharedKey.Name = "txtPreSharedKey"
        Me.txtPreSharedKey.Size = New System.Drawing.Size(374, 20)
        Me.txtPreSharedKey.TabIndex = 12
        Me.ttToolTipProvider.SetToolTip(Me.txtPreSharedKey, "This is the encryption key used to encrypt the tunnel.")
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 92)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(70, 13)
        Me.Label2.TabIndex = 7
        Me.Label2.Text = "Forward Port:"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(12, 67)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(73, 13)
        Me.Label4.TabIndex = 5
        Me.Label4.Text = "Forward Host:"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(12, 119)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(37, 13)
        Me.Label5.TabIndex = 9
        Me.Label5.Text = "Mode:"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(12, 146)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(82, 13)
        Me.Label6.TabIndex = 11
        Me.Label6.Text = "Pre-shared Key:"
        '
        'butOk
        '
        Me.butOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.butOk.Location = New System.Drawing.Point(335, 170)
        Me.butOk.Name = "butOk"
        Me.butOk.Size = New System.Drawing.Size(75, 23)
        Me.butOk.TabIndex = 13
        Me.butOk.Text = "&OK"
        Me.butOk.UseVisualStyleBackColor = True
        '
        'butCancel
        '
        Me.butCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.butCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.butCancel.Location = New System.Drawing.Point(416, 170)
        Me.butCancel.Name = "butCancel"
        Me.butCancel.Size = New System.Drawing.Size(75, 23)
        Me.butCancel.TabIndex = 14
        Me.butCancel.Text = "&Cancel"
        Me.butCancel.UseVisualStyleBackColor = True
        '
        'epError
        '
        Me.epError.ContainerControl = Me
        '
        'frmConfig
        '
        Me.AcceptButton = Me.butOk
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.butCancel
        Me.ClientSize = New System.Drawing.Size(503, 205)
        Me.Controls.Add(Me.butCancel)
        Me.Controls.Add(Me.butOk)
        Me.Controls.Add(Me.txtPreSharedKey)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.cmbConnectionMode)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.nudForwardPort)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.txtForwardHost)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.nudBindPort)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.txtBindIP)
        Me.Controls.Add(Me.Label1)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmConfig"
        Me.Text = "Valtatia TCP Tunnel Config"
        CType(Me.nudBindPort, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudForwardPort, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.epError, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Label1 As Label
    Friend WithEvents txtBindIP As TextBox
    Friend WithEvents ttToolTipProvider As ToolTip
    Friend WithEvents Label3 As Label
    Friend WithEvents nudBindPort As NumericUpDown
    Friend WithEvents nudForwardPort As NumericUpDown
    Friend WithEvents Label2 As Label
    Friend WithEvents txtForwardHost As TextBox
    Friend WithEvents Label4 As Label
    Friend WithEvents Label5 As Label
    Friend WithEvents cmbConnectionMode As ComboBox
    Friend WithEvents txtPreSharedKey As TextBox
    Friend WithEvents Label6 As Label
    Friend WithEvents butOk As Button
    Friend WithEvents butCancel As Button
    Friend WithEvents epError As ErrorProvider
End Class
