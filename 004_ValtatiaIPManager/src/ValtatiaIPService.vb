' Runs as a timed service that finds work orders ready for upload, writes a sale-order XML file
' for each one through clsMoPro into one of two inbox folders, and flags each written order as
' uploaded in the database. OnStart reads the settings into fields, adds a file log listener and
' starts a timer. Each tick stops the timer, runs one batch in CreateMoProXMLSaleInvoices, and
' restarts the timer unless the service is stopping. A failure on one work order is logged and the
' batch goes on to the next row.
Imports System.IO
Imports System.Data.SqlClient
Imports System.Data.DataTable
Imports System.Configuration
Imports Valtatia.Logging

Public Class ValtatiaIPService

    Private WithEvents m_Timer As System.Timers.Timer
    ''' <summary>
    ''' Declared without a type, so it holds a Boolean inside an Object; the timer handler reads it
    ''' through CBool.
    ''' </summary>
    Private m_blnServiceIsStopping = False
    Private m_strLoggingFolder As String
    Private m_strLoggingFileName As String = "Valtatia_IPsService_Log"
    Private m_strLoggingPrefixText As String = "Valtatia IPs Service - "
    Private m_intScheduleIntervalInSecond As Integer = 1 'default 1 second

    ''' <summary>
    ''' These defaults hold only until LoadLocalVariables replaces them from the global settings in
    ''' OnStart.
    ''' </summary>
    Private m_strMoProEGatewayPrefixPO As String = "EXI" 'default prefix PO Number from MoPro
    Private m_strMoProEGatewayInboxPath As String = "" 'default output path
    Private m_strMoProEGatewayInboxPath_Qube As String = "" 'Additional Output path for Accessories

    Public Sub New()
        MyBase.New()

        ' This call is required by the Component Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Must run before the timer is built, because the interval comes from here. The stop flag is
    ''' cleared so a service that is stopped and started again can run ticks again.
    ''' </summary>
    Public Sub LoadLocalVariables()
        m_blnServiceIsStopping = False
        m_strLoggingFolder = g_strLoggingFolder
        m_intScheduleIntervalInSecond = g_AppSettings.SyncServiceIntervalInSeconds
        m_strMoProEGatewayPrefixPO = g_AppSettings.MoProEGatewayPrefixPO
        m_strMoProEGatewayInboxPath = g_AppSettings.MoProEGatewayInboxPath
        m_strMoProEGatewayInboxPath_Qube = g_AppSettings.MoProEGatewayInboxPath_Qube
    End Sub

    Public Sub CreateMoProXMLSaleInvoices()
        ' One clsMoPro is built with the PO prefix and reused for every work order in the batch.
        Dim objMopro As New clsMoPro(m_strMoProEGatewayPrefixPO)
        Dim dtWorkOrderList As DataTable = clsDbWorkOrders.GetWorkOrderListForUploading(True)
        Dim intTotalWorkOrdersForUpload As Integer = dtWorkOrderList.Rows.Count

        ' Only a batch that has rows is logged, so ticks with no work add nothing to the log.
        If intTotalWorkOrdersForUpload > 0 Then Log.LogInfo("Start processing " & intTotalWorkOrdersForUpload.ToString() & " WOs")

        For Each drWorkOrder As DataRow In dtWorkOrderList.Rows
            Dim strPONumber As String = ""
            Dim strWorkOrderNo As String = ""
            Dim strAssetCode As String = ""
            Dim strSoldToCode As String = ""
            Dim strDivision As String = ""
            Dim strSoldToAccountNumber As String = ""
            Dim blnResult As Boolean = False
            Dim blnIsPartsRequest As Boolean = False
            Dim strOutputPath As String = ""
            Dim strWOLabelHeader As String = ""

            Try
                ' Joining with "" turns a DBNull column into an empty string instead of an
                ' exception.
                strPONumber = drWorkOrder.Item("PurchaseOrderNo") & ""
                strWorkOrderNo = drWorkOrder.Item("WorkOrderNo") & ""
                strAssetCode = drWorkOrder.Item("AssetCode") & ""
                strSoldToCode = drWorkOrder.Item("EntityCode") & ""
                strSoldToAccountNumber = drWorkOrder.Item("AccountNumber") & ""
                blnIsPartsRequest = clsMethods.ParseBoolean(drWorkOrder.Item("IsPartsRequest"))
                ' Parts requests go to the second inbox with a different work order label. All
                ' other orders go to the main inbox.
                If blnIsPartsRequest = True Then
                    strOutputPath = m_strMoProEGatewayInboxPath_Qube
                    strWOLabelHeader = "Team Leader: "
                Else
                    strOutputPath = m_strMoProEGatewayInboxPath
                    strWOLabelHeader = "Work Order: "
                End If

                ' A missing ID or invoice date fails the conversion here or on CDate. The Catch
                ' logs it and the loop moves on.
                Dim guidWorkOrderID As Guid = drWorkOrder.Item("ID")
                Dim strAutoID As String = drWorkOrder.Item("AutoID") & ""
                Dim datDateInvoiced As DateTime = CDate(drWorkOrder.Item("DateInvoiced"))
                Log.LogInfo("Processing WO '" & strWorkOrderNo)
                Dim dtWorkOrderDetailList As DataTable = clsDbWOServiceDetails.GetWorkOrderDetail(guidWorkOrderID)
                ' With no detail rows no XML is written and blnResult stays False, so the order is
                ' not flagged as uploaded.
                If dtWorkOrderDetailList.Rows.Count > 0 Then
                    blnResult = objMopro.CreateSaleOrderXML(strOutputPath, strWOLabelHeader, strAutoID, strPONumber, strSoldToCode, strSoldToAccountNumber, strWorkOrderNo, strAssetCode, datDateInvoiced, dtWorkOrderDetailList)
                Else
                    Log.LogWarning("No detail record for WO '" & strWorkOrderNo)
                End If
                ' The upload flag and time are written only after CreateSaleOrderXML returns True.
                If blnResult Then
                    Dim objSQLParameterList As New List(Of SqlClient.SqlParameter)
                    objSQLParameterList.Add(New SqlClient.SqlParameter("@IsUploaded", True))
                    objSQLParameterList.Add(New SqlClient.SqlParameter("@DateUploaded", Date.Now))
                    clsDbWorkOrders.Update(guidWorkOrderID, objSQLParameterList.ToArray)
                    Log.LogInfo("Processed WO '" & strWorkOrderNo)
                End If
            Catch ex As Exception
                Log.LogError("Failed to process WO '" & strWorkOrderNo & "'. " & ex.Message)
            End Try
        Next
    End Sub

#Region "   Service Main Functions  "
    Protected Overrides Sub OnStart(ByVal args() As String)
        ' Add code here to start your service. A service must 
        ' document whether args are supplied.
        Try
            LoadLocalVariables()
            Log.AddListener(New FileLogListener(LogLevel.Debug, m_strLoggingFolder, m_strLoggingFileName))

            ' OnStop sets the timer to Nothing, so a restart always builds a new timer here.
            If m_Timer Is Nothing Then
                m_Timer = New System.Timers.Timer
                ' The setting is in seconds and Interval takes milliseconds, so 30 becomes 30000.
                m_Timer.Interval = m_intScheduleIntervalInSecond * 1000 '1000 = 1 second
                ' The first Elapsed fires one full interval after start, not at once.
                m_Timer.Enabled = True
            End If

            Log.LogInfo(m_strLoggingPrefixText & "has been started. Interval time in " & m_intScheduleIntervalInSecond.ToString() & " seconds.")
            Log.LogInfo("Setting Path: " & g_SettingPath)
            Log.LogInfo("Rivet Inbox Path: " & m_strMoProEGatewayInboxPath)
            Log.LogInfo("QBE Inbox Path: " & m_strMoProEGatewayInboxPath_Qube)
        Catch ex As Exception
            Log.LogError("OnStart(). " & ex.Message)
        End Try
    End Sub

    Protected Overrides Sub OnStop()
        ' Add code here to perform any tear-down necessary to stop your service.
        Try
            If Not m_Timer Is Nothing Then
                m_Timer.Enabled = False
                m_Timer.Dispose()
                m_Timer = Nothing
            End If
            ' The flag is set after the timer is released, so a tick that is still running sees
            ' the flag or a missing timer in its Finally and does not restart.
            m_blnServiceIsStopping = True
            Log.LogInfo(m_strLoggingPrefixText & "has been stopped.")
        Catch ex As Exception
            Log.LogError("OnStop(). " & ex.Message)
        End Try
    End Sub

    Private Sub m_Timer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles m_Timer.Elapsed
        Dim objTimer As System.Timers.Timer = DirectCast(sender, System.Timers.Timer)
        Try
            ' System.Timers.Timer raises Elapsed on a pool thread. Turning it off first stops a
            ' second batch from starting while a slow one still runs.
            objTimer.Enabled = False
            CreateMoProXMLSaleInvoices()
        Catch ex As Exception
            Log.LogError("m_Timer_Elapsed(). " & ex.Message)
        Finally
            ' The timer is re-enabled only if the service is not stopping and this timer is still
            ' the one in m_Timer. A timer that OnStop released or replaced stays off.
            If Not CBool(m_blnServiceIsStopping) AndAlso m_Timer Is objTimer Then objTimer.Enabled = True
        End Try
    End Sub

#End Region
End Class
