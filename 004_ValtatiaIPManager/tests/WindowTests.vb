Imports System.Data.SqlClient
Imports System.Reflection
Imports System.Windows.Forms
Imports ClosedXML.Excel

''' <summary>
''' Each window's job once through the real form, opened from frmMain's menu, under Xvfb
''' (DISPLAY=:99) against the SQL Server and MoPro stand-ins.
''' </summary>
<Collection("Sql")>
Public Class WindowTests

    ''' <summary>
    ''' The SQL fixture is kept so tests can add work orders through it; the constructor reads only
    ''' the connection string from the MoPro fixture.
    ''' </summary>
    Private ReadOnly m_fixture As SqlFixture
    Private ReadOnly m_fixtureMoPro As MoProFixture

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test starts with a fresh clsSettings and
    ''' with the globals pointed at the fixtures' databases. Settings a test changes, such as the
    ''' price schedule, inbox path or SMTP values, do not carry into the next test.
    ''' </summary>
    Public Sub New(ByVal fixture As SqlFixture, ByVal fixtureMoPro As MoProFixture)
        m_fixture = fixture
        m_fixtureMoPro = fixtureMoPro
        g_strConnectionString = fixture.ConnectionString
        g_strMoProODBCConnectionString = fixtureMoPro.ConnectionString
        g_AppSettings = New clsSettings
    End Sub

    ''' <summary>
    ''' Each call creates its own uniquely named folder under the system temp path, so repeated
    ''' names never collide. For example, TempPath("missing") returns a path that does not exist
    ''' inside a folder that does.
    ''' </summary>
    Private Shared Function TempPath(ByVal strName As String) As String
        Return Path.Combine(Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "ipm_ui_" & Guid.NewGuid().ToString("N"))).FullName, strName)
    End Function

    ''' <summary>
    ''' Reads the named column of every grid row in display order. Appending "" gives an empty
    ''' string for an empty cell, so CStr does not fail on it.
    ''' </summary>
    Private Shared Function ShownValues(ByVal ugGrid As Infragistics.Win.UltraWinGrid.UltraGrid, ByVal strColumn As String) As String()
        Return ugGrid.Rows.Select(Function(r) CStr(r.Cells(strColumn).Value & "")).ToArray()
    End Function

    ''' <summary>
    ''' OnKeyPress is protected, so reflection is used to raise KeyPress with Enter (ChrW(13)) as if
    ''' it were typed. Setting Text on its own raises no key event, and the filter is asserted only
    ''' after this call.
    ''' </summary>
    Private Shared Sub PressEnter(ByVal txtBox As TextBox)
        GetType(Control).GetMethod("OnKeyPress", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(txtBox, New Object() {New KeyPressEventArgs(ChrW(13))})
    End Sub

    <Fact>
    Public Sub ItemView_ListsItemsAndFilterNarrowsThem()
        ' The two item codes have different prefixes, so the filter "UI-RIV" should match only the
        ' first.
        clsDbItems.Insert("RIVET", "UI-RIV-1", "Rivet one", 1D, 1D)
        clsDbItems.Insert("BOLT", "UI-BLT-1", "Bolt one", 1D, 1D)
        UiRunner.Run(Sub(ui)
                         Using frmMain As New frmMain
                             frmMain.Show()
                             UiRunner.ClickMenu(frmMain.uebLeftMenu, "Items")
                             Dim frm As frmItemView = frmMain.MdiChildren.OfType(Of frmItemView).Single()

                             Assert.Contains("UI-RIV-1", ShownValues(frm.gvData, "ItemNumber"))
                             Assert.Contains("UI-BLT-1", ShownValues(frm.gvData, "ItemNumber"))
                             ' The column's key stays ItemNumber while its caption is "Item Code".
                             ' The Excel export in the download test expects the same caption in
                             ' its first cell.
                             Assert.Equal("Item Code", CType(frm.gvData, DataGridView).Columns("ItemNumber").HeaderText)
                             frm.txtFilter.Text = "UI-RIV"
                             PressEnter(frm.txtFilter)
                             Assert.Equal(New String() {"UI-RIV-1"}, ShownValues(frm.gvData, "ItemNumber"))
                             ' Listing and filtering must not raise any message.
                             Assert.Empty(ui.Messages)
                         End Using
                     End Sub)
    End Sub

    <Fact>
    Public Sub ItemView_DownloadReplacesItemsFromMoPro_ThenExportsAndPrintsLabel()
        ' This item should be gone after the download, because the grid is then expected to hold
        ' exactly the two downloaded codes.
        clsDbItems.Insert("OLD", "UI-OLD-1", "Replaced by the download", 1D, 1D)
        g_AppSettings.MoProRivetPriceSchedule = "rivet"
        g_strExLabelAppPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ExLabel.exe")
        g_strExLabelTemplatePath = TempPath("item.lbl")
        g_strExLabelDataPath = TempPath("item.csv")
        Dim strJournal As String = TempPath("PrintJobs.log")
        ' The variable is set in this process, so a process started after this point inherits it.
        ' The test later waits for a file at this path.
        Environment.SetEnvironmentVariable("EXLABEL_JOURNAL", strJournal)
        Dim strWorkbook As String = TempPath("items.xlsx")

        UiRunner.Run(Sub(ui)
                         Using frmMain As New frmMain
                             frmMain.Show()
                             UiRunner.ClickMenu(frmMain.uebLeftMenu, "Items")
                             Dim frm As frmItemView = frmMain.MdiChildren.OfType(Of frmItemView).Single()

                             UiRunner.ClickTool(frm.UltraToolbarsManager1, "Download MoPro Item")
                             UiRunner.Pump()
                             ' The codes are sorted before comparing, so the grid's row order is
                             ' not tested. The confirmation is the only message recorded, and the
                             ' grid still changed, so the download went ahead after it.
                             Assert.Equal(New String() {"BLT-200", "RIV-100"}, ShownValues(frm.gvData, "ItemNumber").OrderBy(Function(s) s).ToArray())
                             Assert.Equal("Are you sure you want to re-download items?", ui.Messages.Single())

                             ' The file the dialog will return is set before the export is
                             ' clicked. Last() is used because the download confirmation is still
                             ' first in the list.
                             ui.SaveAs(frm.SaveFileDialog1, strWorkbook)
                             UiRunner.ClickTool(frm.UltraToolbarsManager1, "ExportExcel")
                             Assert.Equal("Exported Successfully!", ui.Messages.Last())

                             ' Clearing the selection first and then selecting the rivet row
                             ' leaves exactly one row to print. The label data file is then
                             ' expected to hold only RIV-100.
                             Dim ugrRivet = frm.gvData.Rows.First(Function(r) CStr(r.Cells("ItemNumber").Value & "") = "RIV-100")
                             frm.gvData.ActiveRow = ugrRivet
                             CType(frm.gvData, DataGridView).ClearSelection()
                             ugrRivet.Selected = True
                             UiRunner.ClickTool(frm.UltraToolbarsManager1, "PrintLabel")
                         End Using
                     End Sub)

        Using xwbBook As New XLWorkbook(strWorkbook)
            Dim xwsSheet As IXLWorksheet = xwbBook.Worksheet(1)
            Assert.Equal("Item Code", xwsSheet.Cell(1, 1).GetString())
            ' One header row plus the two downloaded items makes 3 used rows.
            Assert.Equal(3, xwsSheet.LastRowUsed().RowNumber())
        End Using
        ' The file's line endings are normalised. Every LF becomes CRLF, and then CR CR LF becomes
        ' CRLF again. So "a" CR LF becomes "a" CR CR LF and then "a" CR LF, and "a" LF becomes "a"
        ' CR LF, and either form compares equal.
        Assert.Equal("""ItemNumber"", ""ItemDescription""" & vbCrLf & """RIV-100"", ""Rivet 3mm""" & vbCrLf, File.ReadAllText(g_strExLabelDataPath).Replace(vbLf, vbCrLf).Replace(vbCr & vbCrLf, vbCrLf))
        ' Another process writes the journal, so the test polls every 100 ms for up to 60 seconds.
        ' If the file never appears, ReadAllLines throws.
        Dim datUntil As Date = Date.Now.AddSeconds(60)
        Do Until File.Exists(strJournal) OrElse Date.Now > datUntil
            Threading.Thread.Sleep(100)
        Loop
        ' Exactly one print job is expected. Its tab-separated fields 1 and 2 must be the template
        ' and data paths given above.
        Dim astrJob() As String = File.ReadAllLines(strJournal).Single().Split(ControlChars.Tab)
        Assert.Equal(g_strExLabelTemplatePath, astrJob(1))
        Assert.Equal(g_strExLabelDataPath, astrJob(2))
        Assert.Equal("1", astrJob(4))
        Assert.Equal("1", astrJob(5))
    End Sub

    <Fact>
    Public Sub WorkOrder_OpensDetailWhoseUploadWritesXmlAndMarksOrder()
        ' The work order is created with two item codes, so its detail grid is expected to show 2
        ' rows.
        Dim guidWorkOrder As Guid = m_fixture.AddInvoicedWorkOrder(8801, "WOU-8801", False, "RIV-100", "BLT-200")
        ' The first upload finds no inbox folder: it is reported and the window stays open.
        g_AppSettings.MoProEGatewayInboxPath = TempPath("missing")
        UiRunner.Run(Sub(ui)
                         Dim intDetailRows As Integer = -1
                         ' The handler runs when the detail window is shown. It records the row
                         ' count before uploading. It uploads once into the missing folder, then
                         ' switches to that folder's parent, which TempPath created, and uploads
                         ' again.
                         ui.WhenShown(Of frmWorkOrderDetail)(Sub(frm)
                                                                  intDetailRows = frm.gvOrders.Rows.Count
                                                                  UiRunner.ClickTool(frm.UltraToolbarsManager1, "UploadWorkOrder")
                                                                  g_AppSettings.MoProEGatewayInboxPath = Path.GetDirectoryName(g_AppSettings.MoProEGatewayInboxPath)
                                                                  UiRunner.ClickTool(frm.UltraToolbarsManager1, "UploadWorkOrder")
                                                              End Sub)
                         Using frmMain As New frmMain
                             frmMain.Show()
                             UiRunner.ClickMenu(frmMain.uebLeftMenu, "Work Orders")
                             Dim frm As frmWorkOrder = frmMain.MdiChildren.OfType(Of frmWorkOrder).Single()
                             frm.txtWorkOrderNo.Text = "WOU-8801"
                             UiRunner.ClickTool(frm.UltraToolbarsManager1, "Refresh")
                             Assert.Equal(New String() {"WOU-8801"}, ShownValues(frm.gvData, "WorkOrderNo"))

                             frm.gvData.ActiveRow = frm.gvData.Rows(0)
                             UiRunner.ClickTool(frm.UltraToolbarsManager1, "OpenWorkOrder")
                             ' This is checked after OpenWorkOrder returns, so the handler has run
                             ' by then. The messages must be confirm, failure, confirm, in that
                             ' order.
                             Assert.Equal(2, intDetailRows)
                             Assert.Equal(New String() {"Are you sure you want to upload this Work Order?", "Could not create the Work Order file in the gateway folder.", "Are you sure you want to upload this Work Order?"}, ui.Messages.ToArray())
                         End Using
                     End Sub)
        ' The expected name is the order number followed by 8801 padded with zeros to ten digits.
        Assert.True(File.Exists(Path.Combine(g_AppSettings.MoProEGatewayInboxPath, "WOU-8801-0000008801.xml")))
        Assert.True(clsMethods.ParseBoolean(clsDbWorkOrders.GetDataRow(guidWorkOrder)("IsUploaded")))
    End Sub

    <Fact>
    Public Sub PurchaseOrder_ListsActiveOrders()
        ' The two inserts differ only in their seventh argument, and only POW-1 is expected to be
        ' listed.
        clsDbPurchaseOrders.Insert("POW-1", "RPH", 10D, "", False, False, True, Date.Now, Nothing)
        clsDbPurchaseOrders.Insert("POW-2", "RPH", 10D, "", False, False, False, Date.Now, Nothing)
        UiRunner.Run(Sub(ui)
                         Using frmMain As New frmMain
                             frmMain.Show()
                             UiRunner.ClickMenu(frmMain.uebLeftMenu, "Purchase Orders")
                             Dim frm As frmPurchaseOrder = frmMain.MdiChildren.OfType(Of frmPurchaseOrder).Single()
                             frm.txtPurchaseOrderNo.Text = "POW-"
                             UiRunner.ClickTool(frm.UltraToolbarsManager1, "Refresh")

                             Assert.Equal(New String() {"POW-1"}, ShownValues(frm.gvData, "PurchaseOrderNo"))
                             ' The main window's status strip shows the count of rows the child
                             ' window listed.
                             Assert.Equal("Total records: 1", frmMain.tssTotalRecords.Text)
                         End Using
                     End Sub)
    End Sub

    <Fact>
    Public Sub PriceSchedule_ListsThePricesOfTheChosenSchedule()
        UiRunner.Run(Sub(ui)
                         Using frmMain As New frmMain
                             frmMain.Show()
                             UiRunner.ClickMenu(frmMain.uebLeftMenu, "Price Schedules")
                             Dim frm As frmPriceSchedule = frmMain.MdiChildren.OfType(Of frmPriceSchedule).Single()
                             ' The schedule key is the same "rivet" used for
                             ' MoProRivetPriceSchedule in the download test. Both OLD-300 and
                             ' RIV-100 are expected under it.
                             frm.cboSchedule.SelectedValue = "rivet"
                             frm.cboItemStatus.SelectedIndex = 2
                             UiRunner.ClickTool(frm.UltraToolbarsManager1, "Refresh")

                             Assert.Equal(New String() {"OLD-300", "RIV-100"}, ShownValues(frm.gvData, "prod_code"))
                             Assert.Equal("Total records: 2", frmMain.tssTotalRecords.Text)
                         End Using
                     End Sub)
    End Sub

    <Fact>
    Public Sub MoProAPI_MarksInvoicedOrdersExportedAndSendsMessage()
        Dim guidWorkOrder As Guid = m_fixture.AddInvoicedWorkOrder(8901, "WO1", False, "RIV-100")
        g_AppSettings.SMTPHost = "127.0.0.1"
        ' Mail goes to a local SMTP listener on the port from VALTATIA_SMTP_PORT, or on 2525 when
        ' that variable is not set.
        g_AppSettings.SMTPPort = If(Environment.GetEnvironmentVariable("VALTATIA_SMTP_PORT"), "2525")
        g_AppSettings.SMTPSSLRequired = False
        g_AppSettings.SMTPFrom = "ips@valtatia.test"
        g_AppSettings.SMTPTo = "dispatch@valtatia.test"
        UiRunner.Run(Sub(ui)
                         Using frmMain As New frmMain
                             frmMain.Show()
                             UiRunner.ClickMenu(frmMain.uebLeftMenu, "Momentum Pro API")
                             Dim frm As frmMoProAPI = frmMain.MdiChildren.OfType(Of frmMoProAPI).Single()
                             Assert.Contains("WO1", ShownValues(frm.gvWorkOrders, "WorkOrderNo"))

                             UiRunner.ClickTool(frm.UltraToolbarsManager1, "GetInvoices")
                             Assert.Equal(New String() {"RIV-100"}, ShownValues(frm.gvInvoices, "ItemCode"))
                             UiRunner.ClickTool(frm.UltraToolbarsManager1, "MarkExported")

                             ' Once marked exported, the order leaves the list without raising any
                             ' message. The flag is then checked in the database.
                             Assert.DoesNotContain("WO1", ShownValues(frm.gvWorkOrders, "WorkOrderNo"))
                             Assert.Empty(ui.Messages)
                         End Using
                     End Sub)
        Assert.True(clsMethods.ParseBoolean(clsDbWorkOrders.GetDataRow(guidWorkOrder)("IsExported")))
    End Sub

    <Fact>
    Public Sub Configuration_SavesSettingsAndRefreshesStatusStrip()
        Dim strPath As String = TempPath("settings.xml")
        Dim strConnection As String = g_strConnectionString
        ' Settings are loaded from a new file in a fresh temp folder, so saving cannot overwrite
        ' any other settings file.
        LoadGlobalSettings(strPath)
        Try
            UiRunner.Run(Sub(ui)
                             ' The configuration window is opened from the main window's Database
                             ' tool. This handler fills in the SQL fields and saves while the
                             ' window is showing.
                             ui.WhenShown(Of frmConfiguration)(Sub(frm)
                                                                     frm.tlpSettings.Controls("SQLServerName").Text = "127.0.0.1,14330"
                                                                     frm.tlpSettings.Controls("SQLDBName").Text = "IPs_Test"
                                                                     CType(frm.tlpSettings.Controls("SQLUseWindowAuth"), CheckBox).Checked = False
                                                                     UiRunner.ClickTool(frm.UltraToolbarsManager1, "Save")
                                                                 End Sub)
                             Using frmMain As New frmMain
                                 frmMain.Show()
                                 UiRunner.Pump()
                                 UiRunner.ClickTool(frmMain.UltraToolbarsManager1, "Database")

                                 Assert.Equal("Server Name: 127.0.0.1,14330", frmMain.tssServerName.Text)
                                 Assert.Equal("Database: IPs_Test", frmMain.tssDBName.Text)
                             End Using
                         End Sub)
            Assert.Equal("IPs_Test", clsSettings.LoadSettings(strPath).SQLDBName)
            ' Windows authentication is unchecked, so the rebuilt connection string is expected to
            ' carry a User ID.
            Assert.StartsWith("Data Source=127.0.0.1,14330; Initial Catalog=IPs_Test; User ID=", g_strConnectionString)
        Finally
            ' The global connection string is restored even when an assert fails, so later tests
            ' in the collection reach the fixture database again.
            g_strConnectionString = strConnection
        End Try
    End Sub

End Class
