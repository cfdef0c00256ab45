<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmFormLogDisplay
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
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
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.cmbMinLogLevel = New System.Windows.Forms.ComboBox()
        Me.clbTags = New System.Windows.Forms.CheckedListBox()
        Me.ildDisplay = New InternalLogDisplay()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer1.Name = "SplitContainer1"
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.TableLayoutPanel1)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.ildDisplay)
        Me.SplitContainer1.Size = New System.Drawing.Size(800, 450)
        Me.SplitContainer1.SplitterDistance = 266
        Me.SplitContainer1.TabIndex = 2
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.ColumnCount = 1
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.cmbMinLogLevel, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.clbTags, 0, 1)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 2
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(266, 450)
        Me.TableLayoutPanel1.TabIndex = 1
        '
        'cmbMinLogLevel
        '
        Me.cmbMinLogLevel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.cmbMinLogLevel.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbMinLogLevel.FormattingEnabled = True
        Me.cmbMinLogLevel.Items.AddRange(New Object() {"Debug", "Info", "Warning", "Error", "Fatal"})
        Me.cmbMinLogLevel.Location = New System.Drawing.Point(0, 0)
        Me.cmbMinLogLevel.Margin = New System.Windows.Forms.Padding(0)
        Me.cmbMinLogLevel.Name = "cmbMinLogLevel"
        Me.cmbMinLogLevel.Size = New System.Drawing.Size(266, 21)
        Me.cmbMinLogLevel.TabIndex = 0
        '
        'clbTags
        '
        Me.clbTags.CheckOnClick = True
        Me.clbTags.Dock = System.Windows.Forms.DockStyle.Fill
        Me.clbTags.IntegralHeight = False
        Me.clbTags.Location = New System.Drawing.Point(0, 21)
        Me.clbTags.Margin = New System.Windows.Forms.Padding(0)
        Me.clbTags.Name = "clbTags"
        Me.clbTags.Size = New System.Drawing.Size(266, 429)
        Me.clbTags.TabIndex = 0
        '
        'ildDisplay
        '
        Me.ildDisplay.ColumnTagShow = True
        Me.ildDisplay.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ildDisplay.Location = New System.Drawing.Point(0, 0)
        Me.ildDisplay.Name = "ildDisplay"
        Me.ildDisplay.Size = New System.Drawing.Size(530, 450)
        Me.ildDisplay.TabIndex = 0
        Me.ildDisplay.Text = "InternalLogDisplay1"
        '
        'frmFormLogDisplay
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(800, 450)
        Me.Controls.Add(Me.SplitContainer1)
        Me.MinimizeBox = False
        Me.Name = "frmFormLogDisplay"
        Me.Text = "Log Display"
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.ResumeLayout(False)
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents ildDisplay As InternalLogDisplay
    Private WithEvents SplitContainer1 As SplitContainer
    Private WithEvents clbTags As CheckedListBox
    Private WithEvents TableLayoutPanel1 As TableLayoutPanel
    Private WithEvents cmbMinLogLevel As ComboBox
End Class
