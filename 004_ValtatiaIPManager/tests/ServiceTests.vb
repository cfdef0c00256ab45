Imports System.Data.SqlClient
Imports System.Reflection
Imports System.Xml

<Collection("Sql")>
Public Class ServiceTests

    Private ReadOnly m_fixture As SqlFixture

    ''' <summary>
    ''' The MoPro fixture is requested so that the shared collection is set up. Only the SQL
    ''' connection string is used here.
    ''' </summary>
    Public Sub New(ByVal fixture As SqlFixture, ByVal fixtureMoPro As MoProFixture)
        m_fixture = fixture
        g_strConnectionString = fixture.ConnectionString
    End Sub

    Private Shared Function NewInbox() As String
        ' A unique temporary folder that is actually created, unlike the inbox path in the
        ' missing-inbox test.
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "ipm_svc_" & Guid.NewGuid().ToString("N"))).FullName
    End Function

    Private Shared Function IsUploaded(ByVal guidID As Guid) As Boolean
        Return clsMethods.ParseBoolean(clsDbWorkOrders.GetDataRow(guidID)("IsUploaded"))
    End Function

    <Fact>
    Public Sub TimerTick_WritesOneOrderFilePerInboxAndMarksUploaded()
        ' A normal order with two items, meant for the main inbox, and a parts request with one
        ' item, meant for the Qube inbox.
        Dim guidWorkOrder As Guid = m_fixture.AddInvoicedWorkOrder(9101, "WO-9101", False, "RIV-100", "BLT-200")
        Dim guidPartsRequest As Guid = m_fixture.AddInvoicedWorkOrder(9102, "TL-9102", True, "RIV-100")
        ' A one-second interval makes the service's timer fire soon after start.
        g_AppSettings = New clsSettings With {.MoProEGatewayInboxPath = NewInbox(), .MoProEGatewayInboxPath_Qube = NewInbox(), .SyncServiceIntervalInSeconds = 1}
        g_strLoggingFolder = NewInbox()

        Using svcService As New ValtatiaIPService
            Dim miOnStart As MethodInfo = GetType(ValtatiaIPService).GetMethod("OnStart", BindingFlags.NonPublic Or BindingFlags.Instance)
            Dim miOnStop As MethodInfo = GetType(ValtatiaIPService).GetMethod("OnStop", BindingFlags.NonPublic Or BindingFlags.Instance)
            ' OnStart and OnStop are protected, so they are invoked by reflection, with an empty
            ' argument array.
            miOnStart.Invoke(svcService, New Object() {New String() {}})
            Try
                Dim datUntil As Date = Date.Now.AddSeconds(20)
                ' The loop polls every 200 ms for up to 20 seconds. OnStop runs in Finally, so the
                ' timer stops even if polling throws.
                Do Until (IsUploaded(guidWorkOrder) AndAlso IsUploaded(guidPartsRequest)) OrElse Date.Now > datUntil
                    Threading.Thread.Sleep(200)
                Loop
            Finally
                miOnStop.Invoke(svcService, Nothing)
            End Try
        End Using

        Assert.True(IsUploaded(guidWorkOrder))
        Assert.True(IsUploaded(guidPartsRequest))
        Dim docOrder As New XmlDocument
        ' The file name is the work order number plus the auto ID padded to 10 digits: 9101
        ' becomes 0000009101.
        docOrder.Load(Path.Combine(g_AppSettings.MoProEGatewayInboxPath, "WO-9101-0000009101.xml"))
        Assert.Equal(2, docOrder.SelectNodes("//OrderLine").Count)
        Assert.Equal("ACC-9101", docOrder.SelectSingleNode("//AccountNumber").InnerText)
        Assert.StartsWith("Work Order: WO-9101", docOrder.SelectSingleNode("//OrderInstructions1").InnerText)
        Dim docRequest As New XmlDocument
        docRequest.Load(Path.Combine(g_AppSettings.MoProEGatewayInboxPath_Qube, "TL-9102-0000009102.xml"))
        Assert.Equal("SVC-9102", docRequest.SelectSingleNode("//OrderLine/Comment").InnerText)
        Assert.StartsWith("Team Leader: TL-9102", docRequest.SelectSingleNode("//OrderInstructions1").InnerText)
        ' The parts request must go only to the Qube inbox.
        Assert.False(File.Exists(Path.Combine(g_AppSettings.MoProEGatewayInboxPath, "TL-9102-0000009102.xml")))
        Assert.True(File.Exists(Path.Combine(g_strLoggingFolder, "Valtatia_IPsService_Log.log")))
    End Sub

    <Fact>
    Public Sub MissingInbox_LeavesOrderNotUploaded()
        Dim guidWorkOrder As Guid = m_fixture.AddInvoicedWorkOrder(9201, "WO-9201", False, "RIV-100")
        ' The main inbox path is never created, so writing the order there has to fail.
        g_AppSettings = New clsSettings With {.MoProEGatewayInboxPath = Path.Combine(Path.GetTempPath(), "ipm_none_" & Guid.NewGuid().ToString("N")), .MoProEGatewayInboxPath_Qube = NewInbox()}

        Dim svcService As New ValtatiaIPService
        ' The upload pass is called directly, without starting the timer.
        svcService.LoadLocalVariables()
        svcService.CreateMoProXMLSaleInvoices()

        Assert.False(IsUploaded(guidWorkOrder))
        ' The order stays listed for the next pass.
        Assert.Contains(clsDbWorkOrders.GetWorkOrderListForUploading().Rows.Cast(Of DataRow), Function(dr) CType(dr("ID"), Guid) = guidWorkOrder)
    End Sub

End Class
