''' <summary>
''' Lists the active purchase orders (clsDbPurchaseOrders.GetPurchaseOrderList), newest first,
''' filtered by creation date, entity and PO number, and exports the list to Excel.
''' </summary>
Public Class frmPurchaseOrder
    ''' <summary>
    ''' The table from the last successful load; the Excel export checks it for rows.
    ''' </summary>
    Private m_dtData As DataTable
    ''' <summary>
    ''' Kept so Activated can restore this window's count in the shared status label without
    ''' querying again.
    ''' </summary>
    Private m_intTotalRecords As Integer = 0

    Private Sub ShowTotalRecords()
        Dim frmMain = TryCast(Me.MdiParent, frmMain)
        If frmMain IsNot Nothing Then frmMain.tssTotalRecords.Text = "Total records: " & m_intTotalRecords.ToString
    End Sub

    ''' <summary>
    ''' Fills the entity filter with "ALL", then each distinct non-blank EntityCode of the stores.
    ''' For stores coded RPH, RPH and blank, the list is ALL, RPH.
    ''' </summary>
    Private Sub LoadEntityCodes()
        cboEntityCode.Items.Clear()
        cboEntityCode.Items.Add("ALL")
        For Each drStore As DataRow In clsDbStores.GetStores.Rows
            Dim strEntityCode As String = drStore("EntityCode") & ""
            ' Items.Contains compares the strings exactly, so codes that differ only in case are
            ' both listed.
            If strEntityCode.Length > 0 AndAlso Not cboEntityCode.Items.Contains(strEntityCode) Then cboEntityCode.Items.Add(strEntityCode)
        Next
        ' Index 0 is "ALL", which GetPurchaseOrderList takes as no entity filter;
        ' PurchaseOrders_CrudAndList relies on this.
        cboEntityCode.SelectedIndex = 0
    End Sub

    Private Sub LoadData()
        Try
            Dim dtFromDate As Date? = Nothing
            ' The end date counts in full, so orders created during that day are listed.
            If chkDateFilter.Checked Then dtFromDate = dtpFromDate.Value.Date
            ' Only the from date depends on chkDateFilter; the to date is always sent. The entity
            ' text comes before the PO number, the reverse of GetWorkOrderList. The typed number
            ' is trimmed. Hidden orders come back only when chkIncludeHidden is checked.
            m_dtData = clsDbPurchaseOrders.GetPurchaseOrderList(dtFromDate, dtpToDate.Value.Date.AddDays(1), cboEntityCode.Text, txtPurchaseOrderNo.Text.Trim, chkIncludeHidden.Checked)
            gvData.DataSource = m_dtData
            ' ID stays in m_dtData but is hidden in the grid. The column must exist in the
            ' returned table, or this line throws into the Catch.
            gvData.DisplayLayout.Bands(0).Columns("ID").Hidden = True

            m_intTotalRecords = m_dtData.Rows.Count
            ShowTotalRecords()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' LoadEntityCodes is guarded separately so the list still loads. If it fails, the combo's Text
    ''' may be empty, and that empty text is passed as the entity.
    ''' </summary>
    Private Sub frmPurchaseOrder_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            LoadEntityCodes()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error")
        End Try
        LoadData()
    End Sub

    ''' <summary>
    ''' Rewrites the shared status label with this window's count each time the window comes to the
    ''' front.
    ''' </summary>
    Private Sub frmPurchaseOrder_Activated(sender As Object, e As EventArgs) Handles MyBase.Activated
        ShowTotalRecords()
    End Sub

    Private Sub UltraToolbarsManager1_ToolClick(sender As Object, e As Infragistics.Win.UltraWinToolbars.ToolClickEventArgs) Handles UltraToolbarsManager1.ToolClick
        Try
            Select Case e.Tool.Key
                Case "Refresh"
                    LoadData()
                Case "ExportExcel"
                    ' Export goes ahead only when the last load returned rows; cancelling the save
                    ' dialog does nothing.
                    If (m_dtData IsNot Nothing) AndAlso (m_dtData.Rows.Count > 0) Then
                        If (SaveFileDialog1.ShowDialog() = DialogResult.OK) Then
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
    ''' Runs when DataSource is set; a column missing from the result makes Columns throw, and the
    ''' error is shown.
    ''' </summary>
    Private Sub gvData_InitializeLayout(sender As Object, e As Infragistics.Win.UltraWinGrid.InitializeLayoutEventArgs) Handles gvData.InitializeLayout
        Try
            With e.Layout.Bands(0)
                e.Layout.AutoFitStyle = Infragistics.Win.UltraWinGrid.AutoFitStyle.ResizeAllColumns
                .Columns("EntityCode").Header.Caption = "Entity"
                .Columns("PurchaseOrderNo").Header.Caption = "PO Number"
                .Columns("DailyLimit").Header.Caption = "Daily Limit"
                ' A limit of 150 is shown as $150.00.
                .Columns("DailyLimit").Format = "$#,##0.00"
                .Columns("IsHidden").Header.Caption = "Hidden"
                .Columns("IsOverSpendApproved").Header.Caption = "Over Spend Approved"
                .Columns("DateApproved").Header.Caption = "Date Approved"
                .Columns("DateCreated").Header.Caption = "Date Created"
            End With
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error")
        End Try
    End Sub
End Class
