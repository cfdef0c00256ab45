' Main MDI window that opens child forms from the left explorer-bar menu and a configuration
' dialog from the toolbar, and shows version, server and database in the status strip. The status
' strip is filled from g_AppSettings at load and again after the configuration dialog returns OK.
' Work orders and parts requests share the frmWorkOrder type, built with different flags and
' cached in fields. Each event handler except the splitter one catches its errors and shows them
' in a message box.
Imports Valtatia.IP.Manager.mdlDeclaration

Public Class frmMain

    Private Sub LoadStatusStrip()
        '' Set the Status Strip info
        tssVersion.Text = "Version: " & System.Windows.Forms.Application.ProductVersion
        ' Values are read from g_AppSettings each call, so saved settings appear only once this
        ' runs again.
        tssServerName.Text = "Server Name: " & g_AppSettings.SQLServerName
        tssDBName.Text = "Database: " & g_AppSettings.SQLDBName
    End Sub

    Private Sub UltraToolbarsManager1_ToolClick(ByVal sender As Object, ByVal e As Infragistics.Win.UltraWinToolbars.ToolClickEventArgs) Handles UltraToolbarsManager1.ToolClick
        Try

            Select Case e.Tool.Key
                Case "Database"
                    Using frm As New frmConfiguration

                        ' Only OK refreshes the strip; a cancelled dialog leaves the old text.
                        If frm.ShowDialog = System.Windows.Forms.DialogResult.OK Then
                            LoadStatusStrip()
                        End If

                    End Using
            End Select

        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error")
        End Try

    End Sub

    Dim m_frm As Form
    ''' <summary>
    ''' Cached so a repeated menu click brings the open window forward instead of opening a second
    ''' one.
    ''' </summary>
    Dim m_frmWorkOrder As frmWorkOrder
    Dim m_frmPartsRequest As frmWorkOrder

    Private Sub uebLeftMenu_ItemClick(ByVal sender As System.Object, ByVal e As Infragistics.Win.UltraWinExplorerBar.ItemEventArgs) Handles uebLeftMenu.ItemClick
        Try

            Select Case e.Item.Key
                Case "Momentum Pro API"
                    ' A VB default form instance is recreated automatically after being closed and
                    ' disposed.
                    frmMoProAPI.MdiParent = Me
                    frmMoProAPI.Show()
                    frmMoProAPI.Focus()

                Case "Items"
                    frmItemView.MdiParent = Me
                    frmItemView.Show()
                    frmItemView.Focus()

                Case "Purchase Orders"
                    frmPurchaseOrder.MdiParent = Me
                    frmPurchaseOrder.Show()
                    frmPurchaseOrder.Focus()

                Case "Work Orders"
                    ' Closing an MDI child disposes it, so a new instance is needed; showing a
                    ' disposed form would throw.
                    If m_frmWorkOrder Is Nothing OrElse m_frmWorkOrder.IsDisposed Then
                        m_frmWorkOrder = New frmWorkOrder(False)
                    End If
                    m_frmWorkOrder.MdiParent = Me
                    m_frmWorkOrder.Show()
                    m_frmWorkOrder.Focus()

                Case "Parts Request"
                    If m_frmPartsRequest Is Nothing OrElse m_frmPartsRequest.IsDisposed Then
                        ' Separate instance built with True, so it can stay open alongside the
                        ' work order window.
                        m_frmPartsRequest = New frmWorkOrder(True)
                    End If
                    m_frmPartsRequest.MdiParent = Me
                    m_frmPartsRequest.Show()
                    m_frmPartsRequest.Focus()

                Case "Price Schedules"
                    frmPriceSchedule.MdiParent = Me
                    frmPriceSchedule.Show()
                    frmPriceSchedule.Focus()
            End Select
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

    Private Sub frmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            Me.Text = System.Windows.Forms.Application.ProductName

            LoadStatusStrip()

        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

    Private Sub UltraSplitter1_SplitterDragCompleted(sender As Object, e As Infragistics.Win.Misc.SplitterDragCompletedEventArgs) Handles UltraSplitter1.SplitterDragCompleted
        ' Keeps the first status column aligned with the resized menu.
        tssFirstColumn.Width = uebLeftMenu.Width
    End Sub
End Class
