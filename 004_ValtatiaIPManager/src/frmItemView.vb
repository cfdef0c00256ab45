' Shows the local item table in a grid with export, label printing and a per-column text filter,
' and can replace that table with items fetched through clsDbMoProItems. A re-download runs
' DownloadItems on a BackgroundWorker while a modal waiting form shows its progress; when the
' worker completes, the form is closed and LoadData reloads the grid. LoadData and DownloadItems
' share m_dtData and m_intTotalRecords with the status bar of the MDI parent. Clicking a string
' column header picks m_strFilterColumnName, and pressing Enter in txtFilter applies it.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Text
Imports Infragistics.Win

Public Class frmItemView
    Private m_frmWaitingStatus As frmWaitingStatus
    Private m_dtData As DataTable
    ''' <summary>
    ''' Column key that the Enter-key filter applies to; it changes only when a string column's
    ''' header is clicked.
    ''' </summary>
    Private m_strFilterColumnName As String = "ItemNumber"
    Private m_intTotalRecords As Integer = 0
    ''' <summary>
    ''' The cast needs the form to be shown as a child of frmMain. The status bar is shared, so this
    ''' also runs on Activated.
    ''' </summary>
    Private Sub ShowTotalRecords()
        Dim frmMain = CType(Me.MdiParent, frmMain)
        frmMain.tssTotalRecords.Text = "Total records: " & m_intTotalRecords.ToString
    End Sub
    ''' <summary>
    ''' Setting DataSource raises gvData_InitializeLayout, which sets captions and formats. The ID
    ''' column is hidden here afterwards.
    ''' </summary>
    Private Sub LoadData()
        Try
            m_dtData = clsDbItems.GetItemList
            gvData.DataSource = m_dtData
            gvData.DisplayLayout.Override.CellClickAction = UltraWinGrid.CellClickAction.RowSelect
            gvData.DisplayLayout.Bands(0).Columns("ID").Hidden = True

            m_intTotalRecords = m_dtData.Rows.Count
            ShowTotalRecords()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error")
        End Try
    End Sub
    Private Sub DownloadItems()
        Try
            ' Rows are read from the source before any connection to the local database is opened.
            Dim dtMoProItem As DataTable = clsDbMoProItems.GetItemList(g_AppSettings.MoProRivetPriceSchedule)
            Dim intCount As Integer = dtMoProItem.Rows.Count
            Using connection As New SqlConnection(g_strConnectionString)
                connection.Open()
                Dim trans As SqlTransaction
                ' The delete and every insert run in one serializable transaction, so readers see
                ' either the old list or the full new one.
                trans = connection.BeginTransaction(IsolationLevel.Serializable)
                ' An empty source list skips the delete and leaves the current items in place.
                If intCount > 0 Then
                    clsDbItems.DeleteAll(connection, trans)
                End If
                For i As Integer = 0 To intCount - 1 Step 1
                    With dtMoProItem.Rows(i)
                        ' Concatenating with "" turns a DBNull cell into an empty string instead
                        ' of raising an error.
                        Dim strItemNumber As String = .Item("prod_code") & ""
                        Dim strDescription As String = .Item("Description") & ""
                        Dim strItemGroup As String = .Item("prod_group") & ""
                        Dim decBasePrice As Decimal = clsMethods.ParseDecimal(.Item("base_price").ToString, -1)
                        Dim decPrice As Decimal = clsMethods.ParseDecimal(.Item("price").ToString, -1)

                        clsDbItems.Insert(connection, trans, strItemGroup, strItemNumber, strDescription, decBasePrice, decPrice)
                    End With

                    ' The percentage comes from i and the row count. For 3 rows: i=0 gives 0, i=1
                    ' gives 33.33, which rounds to 33, and i=2 gives 66.67, which rounds to 67.
                    ' The last report is always below 100 until RunWorkerCompleted sets 100.
                    bgwDownload.ReportProgress(Convert.ToInt32(i * (100 / intCount)))
                Next
                ' A failed commit is followed by an attempt to roll back. Errors from the rollback
                ' are ignored.
                Try
                    trans.Commit()
                Catch ex As Exception
                    Try
                        trans.Rollback()
                    Catch ex1 As Exception
                    End Try
                End Try

                connection.Close()
            End Using
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error")
        End Try
    End Sub
    Private Sub PrintLabel()
    End Sub
    Private Sub frmItemView_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            LoadData()
        Catch ex As Exception

            MessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

    Private Sub frmItemView_Activated(sender As Object, e As EventArgs) Handles MyBase.Activated
        ShowTotalRecords()
    End Sub

    Private Sub UltraToolbarsManager1_ToolClick(sender As Object, e As Infragistics.Win.UltraWinToolbars.ToolClickEventArgs) Handles UltraToolbarsManager1.ToolClick
        Try
            Select Case e.Tool.Key
                Case "Download MoPro Item"
                    If (MessageBox.Show("Are you sure you want to re-download items?", "Download Items", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes) Then
                        ' The worker starts before ShowDialog. ShowDialog blocks here until
                        ' bgwDownload_RunWorkerCompleted closes the waiting form.
                        Me.m_frmWaitingStatus = New frmWaitingStatus("Downloading Item. Please wait...", bgwDownload)
                        bgwDownload.RunWorkerAsync()
                        Me.m_frmWaitingStatus.ShowDialog()
                    End If
                Case "ExportExcel"
                    ' Export is offered only when LoadData has produced at least one row.
                    If (m_dtData IsNot Nothing) AndAlso (m_dtData.Rows.Count > 0) Then
                        If (SaveFileDialog1.ShowDialog() = DialogResult.OK) Then
                            UltraGridExcelExporter1.Export(gvData, SaveFileDialog1.FileName)
                            MessageBox.Show("Exported Successfully!", "Information")
                        End If
                    Else
                        MessageBox.Show("There is no record in the gridview!", "Error")
                    End If
                Case "Refresh"
                    LoadData()
                Case "PrintLabel"
                    ' A row must be active, but every selected row is written, so several labels
                    ' can be printed in one job.
                    If gvData.ActiveRow IsNot Nothing Then
                        Dim objLabelPrinting As New clsLabelPrinting(g_strExLabelAppPath)
                        Dim sbData As New StringBuilder

                        ' The data file is built as quoted, comma-separated text with a header
                        ' line. The column names must match the label template's fields.
                        sbData.AppendLine("""ItemNumber"", ""ItemDescription""")

                        For Each row As UltraWinGrid.UltraGridRow In gvData.Selected.Rows
                            Dim strItemNumber As String = row.Cells("ItemNumber").Value & ""
                            Dim strItemDescription As String = row.Cells("ItemDescription").Value & ""

                            sbData.AppendLine("""" & strItemNumber & """, """ & strItemDescription & """")
                        Next

                        ' The data file is written to g_strExLabelDataPath first, and then that
                        ' same path is passed to PrintLabel.
                        objLabelPrinting.WriteExLabelData(g_strExLabelDataPath, sbData.ToString)
                        objLabelPrinting.PrintLabel(g_strExLabelTemplatePath, g_strExLabelDataPath, "", 1)
                    End If
            End Select
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Runs each time DataSource is set. The column keys used here must exist in the table from
    ''' clsDbItems.GetItemList.
    ''' </summary>
    Private Sub gvData_InitializeLayout(sender As Object, e As Infragistics.Win.UltraWinGrid.InitializeLayoutEventArgs) Handles gvData.InitializeLayout
        Try
            Dim layout As Infragistics.Win.UltraWinGrid.UltraGridLayout = e.Layout
            Dim band As UltraWinGrid.UltraGridBand = layout.Bands(0)

            layout.AutoFitStyle = UltraWinGrid.AutoFitStyle.ResizeAllColumns
            band.Columns("ItemNumber").Header.Caption = "Item Code"
            band.Columns("ItemNumber").MaxWidth = 250
            band.Columns("ItemDescription").Header.Caption = "Item Description"
            band.Columns("BasePrice").Header.Caption = "Base Price"
            band.Columns("BasePrice").Format = "$#,##0.00"
            band.Columns("Price").Header.Caption = "Rivet's Price"
            band.Columns("Price").Format = "$#,##0.00"
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

    Private Sub bgwDownload_DoWork(sender As Object, e As DoWorkEventArgs) Handles bgwDownload.DoWork
        DownloadItems()
    End Sub

    Private Sub bgwDownload_ProgressChanged(sender As Object, e As ProgressChangedEventArgs) Handles bgwDownload.ProgressChanged
        ' ProgressChanged is raised on the UI thread, so the progress bar can be set directly.
        If m_frmWaitingStatus IsNot Nothing Then m_frmWaitingStatus.UltraProgressBar1.Value = e.ProgressPercentage
    End Sub

    Private Sub bgwDownload_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles bgwDownload.RunWorkerCompleted
        If m_frmWaitingStatus IsNot Nothing Then
            m_frmWaitingStatus.UltraProgressBar1.Value = 100
            m_frmWaitingStatus.lblStatus.Text = "Completed!"
            ' DoEvents lets the "Completed!" text and the full bar paint before the one-second
            ' pause, so the user can see them.
            Application.DoEvents()
            Threading.Thread.Sleep(1000)
            ' Closed before it is disposed: a modal form disposed first leaves its owner disabled under Mono.
            m_frmWaitingStatus.Close()
            m_frmWaitingStatus.Dispose()
        End If
        ' The grid is reloaded after every run, even when the download has failed.
        LoadData()
    End Sub

    Private Sub txtFilter_TextChanged(sender As Object, e As EventArgs) Handles txtFilter.TextChanged

    End Sub

    Private Sub txtFilter_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txtFilter.KeyPress
        ' The filter is applied only on Enter, not on each keystroke.
        If e.KeyChar = Microsoft.VisualBasic.ChrW(Keys.Return) Then
            Try
                Dim strFilter As String = txtFilter.Text.Trim

                With gvData.DisplayLayout.Bands(0)
                    ' Old conditions are cleared first, so only one Contains condition is active
                    ' on the chosen column.
                    .ColumnFilters.Item(m_strFilterColumnName).FilterConditions.Clear()
                    .ColumnFilters.Item(m_strFilterColumnName).FilterConditions.Add(Infragistics.Win.UltraWinGrid.FilterComparisionOperator.Contains, strFilter)
                End With
            Catch ex As Exception
                MessageBox.Show(ex.Message, "Error")
            End Try
        End If
    End Sub

    Private Sub gvData_MouseClick(sender As Object, e As MouseEventArgs) Handles gvData.MouseClick
        ' The element under the pointer may be a header or a part inside one. GetAncestor walks up
        ' to the header element in the second case.
        Dim uie As Infragistics.Win.UIElement = gvData.DisplayLayout.UIElement.LastElementEntered
        Dim headerUIElement As Infragistics.Win.UltraWinGrid.HeaderUIElement = TryCast(uie, Infragistics.Win.UltraWinGrid.HeaderUIElement)
        If headerUIElement Is Nothing Then headerUIElement = TryCast(uie.GetAncestor(GetType(Infragistics.Win.UltraWinGrid.HeaderUIElement)), Infragistics.Win.UltraWinGrid.HeaderUIElement)
        If headerUIElement Is Nothing Then Exit Sub
        Dim col As Infragistics.Win.UltraWinGrid.UltraGridColumn = headerUIElement.Header.Column
        If col Is Nothing Then Exit Sub
        ' Only string columns are accepted, which keeps the Contains filter on text data. Clicks
        ' on other headers leave the current filter column as it is.
        If col.DataType Is GetType(String) Then
            m_strFilterColumnName = col.Key
            lblFind.Text = "<" & col.Header.Caption & ">"
        End If
    End Sub
End Class
