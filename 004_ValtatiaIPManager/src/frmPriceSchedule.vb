''' <summary>
''' Shows the product prices of one open MoPro price schedule (clsDbMoProSchedule), for active,
''' inactive or all products, and exports them to Excel.
''' </summary>
Public Class frmPriceSchedule
    ''' <summary>
    ''' Holds the last loaded price list; the Excel export checks it for rows before it exports the
    ''' grid.
    ''' </summary>
    Private m_dtData As DataTable
    ''' <summary>
    ''' Kept apart from the table so Activated can rewrite the shared status text without reloading.
    ''' It stays 0 until a load succeeds and keeps the old count after a failed load.
    ''' </summary>
    Private m_intTotalRecords As Integer = 0

    ''' <summary>
    ''' tssTotalRecords belongs to the MDI parent, so each child window writes its own count into
    ''' the same label. When the form is not an MDI child, TryCast gives Nothing and nothing is
    ''' written.
    ''' </summary>
    Private Sub ShowTotalRecords()
        Dim frmMain = TryCast(Me.MdiParent, frmMain)
        If frmMain IsNot Nothing Then frmMain.tssTotalRecords.Text = "Total records: " & m_intTotalRecords.ToString
    End Sub

    Private Sub LoadSchedules()
        ' The list positions are the item status filter of GetProductPriceScheduleList: 0 active,
        ' 1 inactive, 2 all.
        cboItemStatus.Items.Clear()
        cboItemStatus.Items.AddRange(New Object() {"Active", "Inactive", "All"})
        cboItemStatus.SelectedIndex = 0

        ' DisplayMember and ValueMember are set before DataSource, so the combo shows descriptions
        ' at once and SelectedValue returns the sched_code that LoadData sends.
        cboSchedule.DisplayMember = "Description"
        cboSchedule.ValueMember = "sched_code"
        cboSchedule.DataSource = clsDbMoProSchedule.GetPriceScheduleList
    End Sub

    Private Sub LoadData()
        Try
            ' With no schedule selected, for example when the schedule list failed to load or is
            ' empty, the grid keeps whatever it showed before.
            If cboSchedule.SelectedValue Is Nothing Then Exit Sub
            m_dtData = clsDbMoProSchedule.GetProductPriceScheduleList(cboSchedule.SelectedValue.ToString, cboItemStatus.SelectedIndex)
            gvData.DataSource = m_dtData

            m_intTotalRecords = m_dtData.Rows.Count
            ShowTotalRecords()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' LoadSchedules has its own Try, so its failure is reported on its own and LoadData still
    ''' runs.
    ''' </summary>
    Private Sub frmPriceSchedule_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            LoadSchedules()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error")
        End Try
        LoadData()
    End Sub

    ''' <summary>
    ''' Activated fires each time the window comes to the front, so the status text shows this
    ''' window's count rather than one left by another child.
    ''' </summary>
    Private Sub frmPriceSchedule_Activated(sender As Object, e As EventArgs) Handles MyBase.Activated
        ShowTotalRecords()
    End Sub

    Private Sub UltraToolbarsManager1_ToolClick(sender As Object, e As Infragistics.Win.UltraWinToolbars.ToolClickEventArgs) Handles UltraToolbarsManager1.ToolClick
        Try
            Select Case e.Tool.Key
                Case "Refresh"
                    LoadData()
                Case "ExportExcel"
                    ' Export goes ahead only when the last load returned rows; a cancelled save
                    ' dialog does nothing.
                    If (m_dtData IsNot Nothing) AndAlso (m_dtData.Rows.Count > 0) Then
                        If (SaveFileDialog1.ShowDialog() = DialogResult.OK) Then
                            ' The grid, not m_dtData, is exported, so the captions set in
                            ' InitializeLayout appear in the file.
                            UltraGridExcelExporter1.Export(gvData, SaveFileDialog1.FileName)
                            MessageBox.Show("Exported Successfully!", "Information")
                        End If
                    Else
                        MessageBox.Show("There is no record in the gridview!", "Error")
                    End If
            End Select
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Runs when DataSource is set. Every named column must be in the table from
    ''' GetProductPriceScheduleList, or Columns throws and the error is shown.
    ''' </summary>
    Private Sub gvData_InitializeLayout(sender As Object, e As Infragistics.Win.UltraWinGrid.InitializeLayoutEventArgs) Handles gvData.InitializeLayout
        Try
            With e.Layout.Bands(0)
                e.Layout.AutoFitStyle = Infragistics.Win.UltraWinGrid.AutoFitStyle.ResizeAllColumns
                .Columns("prod_code").Header.Caption = "Item Code"
                .Columns("prod_group").Header.Caption = "Item Group"
                .Columns("Description").Header.Caption = "Item Description"
                ' For example, 1234.5 is shown as $1,234.50.
                .Columns("Price").Format = "$#,##0.00"
                .Columns("Start_Date").Header.Caption = "Start Date"
            End With
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error")
        End Try
    End Sub
End Class
