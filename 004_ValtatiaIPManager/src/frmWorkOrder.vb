''' <summary>
''' Lists the active work orders (or, with blnIsPartsRequest, the parts requests) of
''' clsDbWorkOrders.GetWorkOrderList, filtered by creation date, entity and number. "Open" (or a
''' double click) shows the order in frmWorkOrderDetail; an upload there refreshes the list.
''' </summary>
Public Class frmWorkOrder
    ''' <summary>
    ''' Set once in the constructor. It picks which list GetWorkOrderList returns, which flag
    ''' frmWorkOrderDetail receives and how the number column is captioned.
    ''' </summary>
    Private m_blnIsPartsRequest As Boolean = False
    Private m_dtData As DataTable
    Private m_intTotalRecords As Integer = 0

    Public Sub New(ByVal blnIsPartsRequest As Boolean)
        ' This call is required by the designer.
        InitializeComponent()

        m_blnIsPartsRequest = blnIsPartsRequest
        ' The same form serves both lists. For parts requests the window text, the number label
        ' and the ribbon tool's caption change. The tool's Key stays "OpenWorkOrder", so ToolClick
        ' needs no second case.
        If blnIsPartsRequest Then
            Me.Text = "Parts Request"
            Label3.Text = "Team Leader:"
            UltraToolbarsManager1.Ribbon.Tabs(0).Groups(0).Tools("OpenWorkOrder").CustomizedCaption = "Open Parts Request"
        End If
    End Sub

    ''' <summary>
    ''' Writes into the MDI parent's shared label; when the form is not an MDI child, TryCast gives
    ''' Nothing and nothing is written.
    ''' </summary>
    Private Sub ShowTotalRecords()
        Dim frmMain = TryCast(Me.MdiParent, frmMain)
        If frmMain IsNot Nothing Then frmMain.tssTotalRecords.Text = "Total records: " & m_intTotalRecords.ToString
    End Sub

    ''' <summary>
    ''' Builds "ALL" plus each distinct non-blank store entity code. For stores coded RPH, QBE, RPH
    ''' the list is ALL, RPH, QBE.
    ''' </summary>
    Private Sub LoadEntityCodes()
        cboEntityCode.Items.Clear()
        cboEntityCode.Items.Add("ALL")
        For Each drStore As DataRow In clsDbStores.GetStores.Rows
            Dim strEntityCode As String = drStore("EntityCode") & ""
            If strEntityCode.Length > 0 AndAlso Not cboEntityCode.Items.Contains(strEntityCode) Then cboEntityCode.Items.Add(strEntityCode)
        Next
        cboEntityCode.SelectedIndex = 0
    End Sub

    Private Sub LoadData()
        Try
            Dim dtFromDate As Date? = Nothing
            If chkDateFilter.Checked Then dtFromDate = dtpFromDate.Value.Date
            ' The arguments are: the from date (Nothing when unchecked), the day after the to
            ' date, the trimmed number, the entity, include-exported and the parts-request flag.
            ' The number matches in part: in WorkOrderList_FiltersAndMarkAsExported, "WOL-"
            ' returns both WOL-601 and WOL-602, and exported orders drop out unless
            ' include-exported is True.
            m_dtData = clsDbWorkOrders.GetWorkOrderList(dtFromDate, dtpToDate.Value.Date.AddDays(1), txtWorkOrderNo.Text.Trim, cboEntityCode.Text, chkIncludeExported.Checked, m_blnIsPartsRequest)
            gvData.DataSource = m_dtData
            ' ID stays in m_dtData for the detail window but is hidden in the grid.
            gvData.DisplayLayout.Bands(0).Columns("ID").Hidden = True

            m_intTotalRecords = m_dtData.Rows.Count
            ShowTotalRecords()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Shows the active row in a modal detail window owned by this form; with no active row,
    ''' nothing happens.
    ''' </summary>
    Private Sub OpenWorkOrder()
        If gvData.ActiveRow Is Nothing Then Exit Sub
        ' The grid is bound to a DataTable, so the row's ListObject is a DataRowView. Its Row is
        ' the DataRow of m_dtData that the detail window receives.
        Dim drWorkOrder As DataRow = CType(gvData.ActiveRow.ListObject, DataRowView).Row
        Using frm As New frmWorkOrderDetail(drWorkOrder, m_blnIsPartsRequest)
            ' Only an OK result reloads the list; Using disposes the dialog whatever the result.
            If frm.ShowDialog(Me) = DialogResult.OK Then LoadData()
        End Using
    End Sub

    ''' <summary>
    ''' Entity codes load under their own Try, so the list still loads when the store query fails.
    ''' </summary>
    Private Sub frmWorkOrder_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            LoadEntityCodes()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error")
        End Try
        LoadData()
    End Sub

    ''' <summary>
    ''' Puts this window's count back into the shared status label each time the window comes to the
    ''' front.
    ''' </summary>
    Private Sub frmWorkOrder_Activated(sender As Object, e As EventArgs) Handles MyBase.Activated
        ShowTotalRecords()
    End Sub

    Private Sub UltraToolbarsManager1_ToolClick(sender As Object, e As Infragistics.Win.UltraWinToolbars.ToolClickEventArgs) Handles UltraToolbarsManager1.ToolClick
        Try
            Select Case e.Tool.Key
                Case "OpenWorkOrder"
                    OpenWorkOrder()
                Case "Refresh"
                    LoadData()
                Case "ExportExcel"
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
    ''' The double click runs outside ToolClick's Try, so it catches errors from OpenWorkOrder
    ''' itself.
    ''' </summary>
    Private Sub gvData_DoubleClick(sender As Object, e As EventArgs) Handles gvData.DoubleClick
        Try
            OpenWorkOrder()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

    Private Sub gvData_InitializeLayout(sender As Object, e As Infragistics.Win.UltraWinGrid.InitializeLayoutEventArgs) Handles gvData.InitializeLayout
        Try
            With e.Layout.Bands(0)
                e.Layout.AutoFitStyle = Infragistics.Win.UltraWinGrid.AutoFitStyle.ResizeAllColumns
                .Columns("EntityCode").Header.Caption = "Entity"
                .Columns("AccountNumber").Header.Caption = "Account"
                .Columns("PurchaseOrderNo").Header.Caption = "PO Number"
                ' For parts requests, the WorkOrderNo column is captioned Team Leader, matching
                ' the Label3 text set in New.
                .Columns("WorkOrderNo").Header.Caption = If(m_blnIsPartsRequest, "Team Leader", "Work Order No")
                .Columns("AssetCode").Header.Caption = "Asset Code"
                .Columns("IsUploaded").Header.Caption = "Uploaded"
                .Columns("DateInvoiced").Header.Caption = "Date Invoiced"
                .Columns("DateCreated").Header.Caption = "Date Created"
                .Columns("DateUploaded").Header.Caption = "Date Uploaded"
                .Columns("IsExported").Header.Caption = "Exported"
                .Columns("DateExported").Header.Caption = "Date Exported"
            End With
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error")
        End Try
    End Sub
End Class
