Imports System.Reflection
Imports System.Windows.Forms
Imports ClosedXML.Excel

''' <summary>
''' The Items window as a user works it from frmMain under Xvfb: the main window after a download,
''' mouse clicks into the grid (sent as window messages at a position) and the Find column.
''' </summary>
<Collection("Sql")>
Public Class ItemWindowTests

    ''' <summary>
    ''' Each test instance repoints the shared globals that the program's data classes read. It uses
    ''' both collection fixtures' connection strings and settings whose rivet price schedule is
    ''' "rivet", the schedule code the MoPro fixture seeds.
    ''' </summary>
    Public Sub New(ByVal fixture As SqlFixture, ByVal fixtureMoPro As MoProFixture)
        g_strConnectionString = fixture.ConnectionString
        g_strMoProODBCConnectionString = fixtureMoPro.ConnectionString
        g_AppSettings = New clsSettings With {.MoProRivetPriceSchedule = "rivet"}
    End Sub

    ''' <summary>Opens frmMain and its Items window, runs actTest on them.</summary>
    Private Shared Sub WithItemView(ByVal actTest As Action(Of UiRunner, frmMain, frmItemView))
        ' frmMain is created, shown and disposed on the UI thread inside UiRunner.Run. After the
        ' menu click, Single takes the Items window from the MDI children, so it throws if the
        ' click opened no frmItemView or more than one.
        UiRunner.Run(Sub(ui)
                         Using frmMain As New frmMain
                             frmMain.Show()
                             UiRunner.ClickMenu(frmMain.uebLeftMenu, "Items")
                             actTest(ui, frmMain, frmMain.MdiChildren.OfType(Of frmItemView).Single())
                         End Using
                     End Sub)
    End Sub

    ''' <summary>Moves the pointer to ptAt in the control and clicks the left button there.</summary>
    Private Shared Sub ClickAt(ByVal ctl As Control, ByVal ptAt As Drawing.Point)
        ' WndProc is protected, so it is reached by reflection. The messages go straight into the
        ' control's handler instead of through the system queue, and Pump then lets any messages
        ' they cause run.
        Dim mthWndProc As MethodInfo = GetType(Control).GetMethod("WndProc", BindingFlags.NonPublic Or BindingFlags.Instance)
        ' Mouse messages carry the client point with X in the low 16 bits and Y in the high 16
        ' bits. For (50, 20) that is 20 * 65536 + 50 = 1310770, so both coordinates must be
        ' non-negative and below 65536.
        Dim ptrPosition As New IntPtr(ptAt.Y << 16 Or ptAt.X)
        For Each intMessage As Integer In {&H200, &H201, &H202} ' WM_MOUSEMOVE, WM_LBUTTONDOWN, WM_LBUTTONUP
            ' Button-down gets wParam 1, the left-button-held flag. Move and button-up get 0.
            mthWndProc.Invoke(ctl, New Object() {Message.Create(ctl.Handle, intMessage, New IntPtr(If(intMessage = &H201, 1, 0)), ptrPosition)})
        Next
        UiRunner.Pump()
    End Sub

    <Fact>
    Public Sub DownloadMoProItem_LeavesMainWindowEnabled()
        WithItemView(Sub(ui, frmMain, frm)
                         UiRunner.ClickTool(frm.UltraToolbarsManager1, "Download MoPro Item")
                         UiRunner.Pump()
                         Assert.True(frmMain.Enabled)
                     End Sub)
    End Sub

    <Fact>
    Public Sub ClickIntoEmptyGrid_KeepsFindColumn()
        Using cnSql As New Data.SqlClient.SqlConnection(g_strConnectionString)
            cnSql.Open()
            ' Emptying the items table leaves the grid with no rows, so the click below lands on
            ' blank grid area and not on a cell.
            clsDbItems.DeleteAll(cnSql, Nothing)
        End Using
        WithItemView(Sub(ui, frmMain, frm)
                         Dim dgvGrid As DataGridView = frm.gvData
                         ' The point is centred across the grid and 10 pixels above its bottom
                         ' edge. With no rows there, the Find label must keep its default column.
                         ClickAt(dgvGrid, New Drawing.Point(dgvGrid.Width \ 2, dgvGrid.Height - 10))
                         Assert.Equal("<Item Code>", frm.lblFind.Text)
                     End Sub)
    End Sub

    <Fact>
    Public Sub HeaderClickSetsFindColumn_ExportWritesOnlyFoundRows()
        ' Only the first description contains "findable" (in another case), so the filtered grid
        ' should hold FND-1 alone.
        clsDbItems.Insert("RIVET", "FND-1", "Findable rivet", 1D, 1D)
        clsDbItems.Insert("BOLT", "FND-2", "Hex bolt", 1D, 1D)
        Dim strWorkbook As String = Path.Combine(Path.GetTempPath(), "ipm_find_" & Guid.NewGuid().ToString("N") & ".xlsx")
        WithItemView(Sub(ui, frmMain, frm)
                         Dim dgvGrid As DataGridView = frm.gvData
                         ' Row index -1 returns the header cell's rectangle. Clicking its centre
                         ' must make ItemDescription the Find column.
                         Dim rctHeader As Drawing.Rectangle = dgvGrid.GetCellDisplayRectangle(dgvGrid.Columns("ItemDescription").Index, -1, False)
                         ClickAt(dgvGrid, New Drawing.Point(rctHeader.X + rctHeader.Width \ 2, rctHeader.Y + rctHeader.Height \ 2))
                         Assert.Equal("<Item Description>", frm.lblFind.Text)

                         frm.txtFilter.Text = "findable"
                         ' OnKeyPress is protected. Invoking it with character 13 (Enter) on the
                         ' filter box runs the filter as if the key had been typed.
                         GetType(Control).GetMethod("OnKeyPress", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(frm.txtFilter, New Object() {New KeyPressEventArgs(ChrW(13))})
                         Assert.Equal(New String() {"FND-1"}, frm.gvData.Rows.Select(Function(r) CStr(r.Cells("ItemNumber").Value)).ToArray())

                         ' Set before the export so that the save dialog the export opens is
                         ' answered with the temporary workbook path.
                         ui.SaveAs(frm.SaveFileDialog1, strWorkbook)
                         UiRunner.ClickTool(frm.UltraToolbarsManager1, "ExportExcel")
                         Assert.Equal(1, frm.gvData.Rows.Count)
                     End Sub)
        Using xwbBook As New XLWorkbook(strWorkbook)
            ' The last used row is 2: one row ahead of the data plus the single found row. So BOLT
            ' was not written.
            Assert.Equal(2, xwbBook.Worksheet(1).LastRowUsed().RowNumber())
        End Using
    End Sub

End Class
