Imports System.Reflection

''' <summary>
''' Edits every setting of clsSettings (one row per field: a check box for a yes/no field, a text
''' box otherwise). Save writes the settings file the program started with, reloads the globals
''' from it and closes with DialogResult OK.
''' </summary>
Public Class frmConfiguration

    Private m_dicEditors As New Dictionary(Of FieldInfo, Control)

    Private Sub LoadData()
        tlpSettings.Controls.Clear()
        m_dicEditors.Clear()
        For Each fiField As FieldInfo In GetType(clsSettings).GetFields(BindingFlags.Public Or BindingFlags.Instance)
            Dim ctlEditor As Control
            If fiField.FieldType Is GetType(Boolean) Then
                ctlEditor = New CheckBox With {.Checked = CBool(fiField.GetValue(g_AppSettings))}
            Else
                ctlEditor = New TextBox With {.Text = fiField.GetValue(g_AppSettings) & "", .Dock = DockStyle.Fill}
                If fiField.Name.EndsWith("Pass") OrElse fiField.Name.EndsWith("Password") Then CType(ctlEditor, TextBox).UseSystemPasswordChar = True
            End If
            ctlEditor.Name = fiField.Name
            tlpSettings.Controls.Add(New Label With {.Text = fiField.Name, .AutoSize = True, .Anchor = AnchorStyles.Left})
            tlpSettings.Controls.Add(ctlEditor)
            m_dicEditors.Add(fiField, ctlEditor)
        Next
    End Sub

    Private Sub SaveData()
        Dim objSettings As New clsSettings
        For Each kvpEditor As KeyValuePair(Of FieldInfo, Control) In m_dicEditors
            If TypeOf kvpEditor.Value Is CheckBox Then
                kvpEditor.Key.SetValue(objSettings, CType(kvpEditor.Value, CheckBox).Checked)
            Else
                ' A number field that does not parse throws, and the form stays open.
                kvpEditor.Key.SetValue(objSettings, Convert.ChangeType(kvpEditor.Value.Text.Trim, kvpEditor.Key.FieldType))
            End If
        Next
        objSettings.SaveSettings(g_SettingPath)
        LoadGlobalSettings(g_SettingPath)
    End Sub

    Private Sub frmConfiguration_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            LoadData()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

    Private Sub UltraToolbarsManager1_ToolClick(sender As Object, e As Infragistics.Win.UltraWinToolbars.ToolClickEventArgs) Handles UltraToolbarsManager1.ToolClick
        Try
            Select Case e.Tool.Key
                Case "Save"
                    SaveData()
                    Me.DialogResult = DialogResult.OK
                Case "Cancel"
                    Me.DialogResult = DialogResult.Cancel
            End Select
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error")
        End Try
    End Sub
End Class
