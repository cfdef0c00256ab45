''' <summary>
''' Checks the open work orders and parts requests against MoPro: "Get MoPro Invoices" reads the
''' finalised MoPro invoice lines of the listed orders (clsDbMoProInvoices), and "Mark Exported"
''' marks every order with such lines as exported and sends the job-completed message for each.
''' </summary>
Public Class frmMoProAPI
    Private m_dtWorkOrders As DataTable
    Private m_dtInvoices As DataTable

    Private Sub ShowTotalRecords()
        Dim frmMain = TryCast(Me.MdiParent, frmMain)
        If frmMain IsNot Nothing AndAlso m_dtWorkOrders IsNot Nothing Then frmMain.tssTotalRecords.Text = "Total records: " & m_dtWorkOrders.Rows.Count.ToString
    End Sub

    Private Sub LoadData()
        Try
            m_dtWorkOrders = clsDbWorkOrders.GetWorkOrderList(Nothing, Nothing, "", "ALL", False, False)
            m_dtWorkOrders.Merge(clsDbWorkOrders.GetWorkOrderList(Nothing, Nothing, "", "ALL", False, True))
            gvWorkOrders.DataSource = m_dtWorkOrders
            gvWorkOrders.DisplayLayout.Bands(0).Columns("ID").Hidden = True
            m_dtInvoices = Nothing
            gvInvoices.DataSource = Nothing
            ShowTotalRecords()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

    Private Sub GetInvoices()
        ' The numbers go as a quoted, comma separated list; GetDbMoProInvoices sends each as a
        ' parameter.
        Dim lstWorkOrderNo As New List(Of String)
        For Each drWorkOrder As DataRow In m_dtWorkOrders.Rows
            lstWorkOrderNo.Add("'" & (drWorkOrder("WorkOrderNo") & "").Replace("'", "''") & "'")
        Next
        If lstWorkOrderNo.Count = 0 Then
            MessageBox.Show("There is no open work order.", "Information")
            Exit Sub
        End If
        m_dtInvoices = clsDbMoProInvoices.GetDbMoProInvoices(String.Join(",", lstWorkOrderNo))
        gvInvoices.DataSource = m_dtInvoices
    End Sub

    Private Sub MarkExported()
        If m_dtInvoices Is Nothing OrElse m_dtInvoices.Rows.Count = 0 Then
            MessageBox.Show("There is no finalised MoPro invoice for the open work orders.", "Information")
            Exit Sub
        End If
        Dim lstWorkOrderNo As List(Of String) = m_dtInvoices.Rows.Cast(Of DataRow).Select(Function(dr) CStr(dr("WorkOrderNo") & "")).Distinct.ToList
        clsDbWorkOrders.MarkWorkOrderAsExported(String.Join(",", lstWorkOrderNo.Select(Function(s) "'" & s.Replace("'", "''") & "'")))

        ' The orders stay exported when a message cannot be sent; the failure is reported once.
        Dim strMailError As String = ""
        For Each strWorkOrderNo As String In lstWorkOrderNo
            Try
                clsMethods.SendAutomatedMessage(strWorkOrderNo)
            Catch ex As Exception
                strMailError = ex.Message
            End Try
        Next
        LoadData()
        If strMailError.Length > 0 Then MessageBox.Show("Work orders marked as exported, but the message could not be sent: " & strMailError, "Error")
    End Sub

    Private Sub frmMoProAPI_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        LoadData()
    End Sub

    Private Sub frmMoProAPI_Activated(sender As Object, e As EventArgs) Handles MyBase.Activated
        ShowTotalRecords()
    End Sub

    Private Sub UltraToolbarsManager1_ToolClick(sender As Object, e As Infragistics.Win.UltraWinToolbars.ToolClickEventArgs) Handles UltraToolbarsManager1.ToolClick
        Try
            Select Case e.Tool.Key
                Case "GetInvoices"
                    GetInvoices()
                Case "MarkExported"
                    MarkExported()
                Case "Refresh"
                    LoadData()
            End Select
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error")
        End Try
    End Sub
End Class
