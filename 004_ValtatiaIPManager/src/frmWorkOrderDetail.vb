' Shows one work order or parts request row in a dialog, fills a grid with its detail lines, and
' lets the user upload it as a sale order file to a gateway folder. The constructor takes the row
' and a flag that switches captions, the gateway path and the job description prefix. LoadData
' copies the row's fields into member variables, which UploadSaleOrder reads later. The upload
' runs on a BackgroundWorker while a modal waiting form is shown. The completion handler then
' closes that form, and sets the dialog result to OK only when both the file and the database
' update succeeded.
Imports Infragistics.Win.UltraWinToolbars
Imports Infragistics.Win.UltraWinGrid
Imports System.ComponentModel
Imports System.Threading

Public Class frmWorkOrderDetail

    Private m_guidWorkOrderID As Guid
    Private m_drWorkOrder As DataRow
    Private m_dtWorkOrderDetail As DataTable
    Private m_dWorkOrderDate As Date
    Private m_strAutoID As String = ""
    Private m_strPurchaseOrderNo As String = ""
    Private m_strWorkOrderNo As String = ""
    Private m_strAssetCode As String = ""
    Private m_strServiceCode As String = ""
    Private m_strEntityCode As String = ""
    Private m_strAccountNumber As String = ""
    ''' <summary>
    ''' Set only in the constructor. It decides the captions, the grid header, the gateway path and
    ''' the job description prefix.
    ''' </summary>
    Private m_blnIsPartsRequest As Boolean = False
    Private m_strWorkOrderText As String = "Work Order"
    Private m_frmWaitingStatus As frmWaitingStatus
    ''' <summary>
    ''' UploadSaleOrder writes this on the worker thread and RunWorkerCompleted reads it. The
    ''' toolbar handler resets it to False before each run.
    ''' </summary>
    Private m_blnIsSuccess As Boolean = False

    Private Sub LoadData()
        Try
            If m_drWorkOrder IsNot Nothing Then

                ' Load Order Info 
                m_guidWorkOrderID = m_drWorkOrder("ID")

                ' Concatenating with an empty string turns a DBNull column into "" instead of
                ' throwing.
                m_strPurchaseOrderNo = m_drWorkOrder("PurchaseOrderNo") & ""

                m_strWorkOrderNo = m_drWorkOrder("WorkOrderNo") & ""

                m_strAssetCode = m_drWorkOrder("AssetCode") & ""

                m_strEntityCode = m_drWorkOrder("EntityCode") & ""

                m_strAccountNumber = m_drWorkOrder("AccountNumber") & ""

                ' Assigned without that guard, so a null DateInvoiced throws. The Catch below
                ' shows the message, and the fields after it stay at their defaults.
                m_dWorkOrderDate = m_drWorkOrder("DateInvoiced")

                m_strAutoID = m_drWorkOrder("AutoID") & ""


                lblWorkOrderNo.Text = m_strWorkOrderNo

                ' For example, 5 March 2024 at 14:07:09 displays as 05/03/2024 14:07:09.
                lblWorkOrderDate.Text = m_dWorkOrderDate.ToString("dd/MM/yyyy HH:mm:ss")

                ' Load Details 
                m_dtWorkOrderDetail = clsDbWOServiceDetails.GetWorkOrderDetail(m_guidWorkOrderID)
                ' Binding raises InitializeLayout, which sets the headers. The key lookups there
                ' and below assume the detail table has these columns.
                gvOrders.DataSource = m_dtWorkOrderDetail


                gvOrders.DisplayLayout.Override.CellClickAction = CellClickAction.RowSelect

                gvOrders.DisplayLayout.Bands(0).Columns("ID").Hidden = True
                gvOrders.DisplayLayout.Bands(0).Columns("WorkOrderID").Hidden = True

                ' Sorts ServiceCode ascending and, because the third argument is True, groups rows
                ' by it. ExpandAll then opens every group so the detail rows are visible.
                gvOrders.DisplayLayout.Bands(0).SortedColumns.Add("ServiceCode", False, True)

                gvOrders.Rows.ExpandAll(True)
                ' Counted from the DataTable, so group-by rows in the grid do not change the
                ' total.
                lblTotalRecords.Text = "Total records: " & m_dtWorkOrderDetail.Rows.Count.ToString
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error")
        End Try
    End Sub


    Private Sub UploadSaleOrder()
        Try
            Dim strGatewayPath As String = ""
            Dim strJobDescription As String = ""

            ' The parts request flag picks a different inbox path and prefixes the job description
            ' with "Team Leader: " instead of "Work Order: ".
            If m_blnIsPartsRequest Then
                strGatewayPath = g_AppSettings.MoProEGatewayInboxPath_Qube
                strJobDescription = "Team Leader: "
            Else
                strGatewayPath = g_AppSettings.MoProEGatewayInboxPath
                strJobDescription = "Work Order: "
            End If

            Dim moproClient As New clsMoPro(g_AppSettings.MoProEGatewayPrefixPO)
            Dim blnIsSuccess As Boolean = moproClient.CreateSaleOrderXML(strGatewayPath, _
                                                                         strJobDescription, _
                                                                         m_strAutoID, _
                                                                         m_strPurchaseOrderNo, _
                                                                         m_strEntityCode, _
                                                                         m_strAccountNumber, _
                                                                         m_strWorkOrderNo, _
                                                                         m_strAssetCode, _
                                                                         m_dWorkOrderDate, _
                                                                         m_dtWorkOrderDetail)

            'Update database
            If blnIsSuccess Then
                ' Update WorkOrder
                Dim paras As New List(Of SqlClient.SqlParameter)
                ' The work order is only marked as uploaded after the gateway file was reported
                ' created. If Update throws, m_blnIsSuccess stays False and the dialog does not
                ' return OK, even though the file exists.
                paras.Add(New SqlClient.SqlParameter("@IsUploaded", True))
                paras.Add(New SqlClient.SqlParameter("@DateUploaded", Date.Now))
                clsDbWorkOrders.Update(m_guidWorkOrderID, paras.ToArray)
                m_blnIsSuccess = True
            Else
                MessageBox.Show("Could not create the " & m_strWorkOrderText & " file in the gateway folder.", "Error")
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Only stores the row. Reading its fields waits until the Load event, so a Nothing row just
    ''' leaves the grid empty.
    ''' </summary>
    Public Sub New(ByVal drWorkOrder As DataRow, Optional ByVal blnIsPartsRequest As Boolean = False)
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        m_drWorkOrder = drWorkOrder
        m_blnIsPartsRequest = blnIsPartsRequest

        If blnIsPartsRequest Then
            Me.Text = "Parts Request Details"
            lblWOHeader.Text = "Team Leader"
            m_strWorkOrderText = "Parts Request"
            ' Renames the upload button on the first ribbon tab's first group so it matches the
            ' parts request wording.
            UltraToolbarsManager1.Ribbon.Tabs(0).Groups(0).Tools("UploadWorkOrder").CustomizedCaption = "Upload Parts Request"


        End If

    End Sub

    Private Sub frmWorkOrderDetail_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            LoadData()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error")
        End Try

    End Sub

    Private Sub UltraToolbarsManager1_ToolClick(sender As Object, e As ToolClickEventArgs) Handles UltraToolbarsManager1.ToolClick

        Try
            Select Case e.Tool.Key

                Case "UploadWorkOrder"

                    Dim msgresult As DialogResult = MessageBox.Show("Are you sure you want to upload this " & m_strWorkOrderText & "?", "Upload " & m_strWorkOrderText & "", MessageBoxButtons.YesNo, MessageBoxIcon.Question)

                    If msgresult = Windows.Forms.DialogResult.Yes Then
                        ' The waiting form receives the worker it will display progress for.
                        m_frmWaitingStatus = New frmWaitingStatus("Uploading " & m_strWorkOrderText & ". Please wait...", Me.bgwUploadOrder)
                        m_blnIsSuccess = False
                        ' The worker must start before ShowDialog, because ShowDialog blocks until
                        ' RunWorkerCompleted closes the waiting form.
                        bgwUploadOrder.RunWorkerAsync()
                        m_frmWaitingStatus.ShowDialog()
                    End If

                Case "Cancel"
                    ' Setting DialogResult on a form shown modally closes it and returns Cancel to
                    ' the caller.
                    Me.DialogResult = Windows.Forms.DialogResult.Cancel

            End Select
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

    Private Sub gvOrders_InitializeLayout(sender As Object, e As Infragistics.Win.UltraWinGrid.InitializeLayoutEventArgs) Handles gvOrders.InitializeLayout
        Try
            With e.Layout
                Dim band As UltraGridBand = .Bands(0)

                .AutoFitStyle = AutoFitStyle.ResizeAllColumns

                If m_blnIsPartsRequest Then
                    ' The same ServiceCode column is captioned as a work order number for parts
                    ' requests.
                    band.Columns("ServiceCode").Header.Caption = "Work Order No"
                Else
                    band.Columns("ServiceCode").Header.Caption = "Service Code"
                End If

                band.Columns("ItemNumber").Header.Caption = "Item Number"
                band.Columns("ItemDescription").Header.Caption = "Item Description"

            End With
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

    Private Sub bgwUploadOrder_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles bgwUploadOrder.DoWork
        Try
            ' Runs on a thread pool thread. UploadSaleOrder catches its own exceptions, so this
            ' Catch sees little.
            UploadSaleOrder()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

    Private Sub bgwUploadOrder_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) Handles bgwUploadOrder.ProgressChanged
        If m_frmWaitingStatus IsNot Nothing Then
            ' Copies the worker's reported percentage onto the waiting form's progress bar.
            m_frmWaitingStatus.UltraProgressBar1.Value = e.ProgressPercentage
        End If
    End Sub

    ''' <summary>
    ''' Runs back on the UI thread after DoWork returns, whether or not the upload succeeded.
    ''' </summary>
    Private Sub bgwUploadOrder_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles bgwUploadOrder.RunWorkerCompleted
        If m_frmWaitingStatus IsNot Nothing Then
            m_frmWaitingStatus.UltraProgressBar1.Value = 100
            m_frmWaitingStatus.lblStatus.Text = "Completed!"
            ' DoEvents lets the "Completed!" text and full bar paint before the one-second pause
            ' freezes the UI thread.
            Application.DoEvents()
            Thread.Sleep(1000)
            m_frmWaitingStatus.Dispose()
            m_frmWaitingStatus.Close()
        End If

        ' Returns OK to the caller only on success. After a failure the detail form stays open so
        ' the user can try again.
        If m_blnIsSuccess Then
            Me.DialogResult = Windows.Forms.DialogResult.OK
        End If
    End Sub
End Class
