Imports System.Reflection
Imports System.Runtime.ExceptionServices
Imports System.Threading
Imports System.Windows.Forms

''' <summary>
''' Runs window tests on their own UI thread (DISPLAY=:99 under Xvfb) and answers the message
''' boxes and save dialogs the windows open, recording each message.
''' </summary>
Friend Class UiRunner
    Implements IDisposable

    Private WithEvents m_tmrAnswer As System.Windows.Forms.Timer
    Private m_sfdDialog As SaveFileDialog
    Private m_strSaveFileName As String

    Public ReadOnly Messages As New List(Of String)
    Public Answer As DialogResult = DialogResult.Yes

    Private Shared s_ctlInvoker As Control
    Private Shared ReadOnly s_objLock As New Object

    ''' <summary>One UI thread for all window tests (Mono's WinForms keeps its state per process).</summary>
    Private Shared Function Invoker() As Control
        SyncLock s_objLock
            If s_ctlInvoker Is Nothing Then
                Dim mreReady As New ManualResetEvent(False)
                Dim thrUi As New Thread(Sub()
                                            SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
                                            s_ctlInvoker = New Control
                                            s_ctlInvoker.CreateControl()
                                            mreReady.Set()
                                            Application.Run()
                                        End Sub)
                thrUi.IsBackground = True
                thrUi.SetApartmentState(ApartmentState.STA)
                thrUi.Start()
                mreReady.WaitOne()
            End If
            Return s_ctlInvoker
        End SyncLock
    End Function

    Public Shared Sub Run(ByVal actTest As Action(Of UiRunner))
        Dim exError As Exception = Nothing
        Dim mreDone As New ManualResetEvent(False)
        Invoker().BeginInvoke(New Action(Sub()
                                             Try
                                                 Using uiRunner As New UiRunner
                                                     actTest(uiRunner)
                                                 End Using
                                             Catch ex As Exception
                                                 exError = ex
                                             Finally
                                                 mreDone.Set()
                                             End Try
                                         End Sub))
        If Not mreDone.WaitOne(TimeSpan.FromMinutes(2)) Then Throw New TimeoutException("The window test did not finish.")
        If exError IsNot Nothing Then ExceptionDispatchInfo.Capture(exError).Throw()
    End Sub

    Private Sub New()
        m_tmrAnswer = New System.Windows.Forms.Timer With {.Interval = 100}
        m_tmrAnswer.Start()
    End Sub

    ''' <summary>The next save dialog of sfdDialog is answered with strFileName.</summary>
    Public Sub SaveAs(ByVal sfdDialog As SaveFileDialog, ByVal strFileName As String)
        m_sfdDialog = sfdDialog
        m_strSaveFileName = strFileName
    End Sub

    ''' <summary>Lets queued window messages and timers run for the given time.</summary>
    Public Shared Sub Pump(Optional ByVal intMilliseconds As Integer = 300)
        Dim datUntil As Date = Date.Now.AddMilliseconds(intMilliseconds)
        Do While Date.Now < datUntil
            Application.DoEvents()
            Thread.Sleep(20)
        Loop
    End Sub

    ''' <summary>Clicks the ribbon button of the tool with the given key.</summary>
    Public Shared Sub ClickTool(ByVal utmManager As Infragistics.Win.UltraWinToolbars.UltraToolbarsManager, ByVal strKey As String)
        utmManager.RibbonStrip.Items(strKey).PerformClick()
    End Sub

    ''' <summary>Clicks the side-menu item with the given key.</summary>
    Public Shared Sub ClickMenu(ByVal uebMenu As Infragistics.Win.UltraWinExplorerBar.UltraExplorerBar, ByVal strKey As String)
        CType(uebMenu.Controls(strKey), Button).PerformClick()
        Pump()
    End Sub

    Private ReadOnly m_lstWhenShown As New List(Of Func(Of Form, Boolean))

    ''' <summary>Runs actForm once on the first shown window of type T (e.g. a modal dialog).</summary>
    Public Sub WhenShown(Of T As Form)(ByVal actForm As Action(Of T))
        Dim blnDone As Boolean = False
        m_lstWhenShown.Add(Function(frmOpen As Form)
                               If blnDone OrElse Not TypeOf frmOpen Is T OrElse Not frmOpen.Visible Then Return False
                               blnDone = True
                               ' Run after this tick: a dialog opened by the action is then still answered.
                               frmOpen.BeginInvoke(New Action(Sub() actForm(CType(frmOpen, T))))
                               Return True
                           End Function)
    End Sub

    Private Sub m_tmrAnswer_Tick(sender As Object, e As EventArgs) Handles m_tmrAnswer.Tick
        For Each frmOpen As Form In Application.OpenForms.Cast(Of Form).ToList()
            For Each fncWhenShown In m_lstWhenShown.ToList()
                fncWhenShown(frmOpen)
            Next
        Next
        For Each frmOpen As Form In Application.OpenForms.Cast(Of Form).ToList()
            If frmOpen.GetType().Name = "MessageBoxForm" AndAlso frmOpen.Visible Then
                Dim strText As String = CStr(frmOpen.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(frmOpen))
                Dim mbbButtons As MessageBoxButtons = CType(frmOpen.GetType().GetField("msgbox_buttons", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(frmOpen), MessageBoxButtons)
                Messages.Add(strText)
                frmOpen.DialogResult = If(mbbButtons = MessageBoxButtons.YesNo, Answer, DialogResult.OK)
            End If
        Next
        If m_sfdDialog IsNot Nothing Then
            Dim frmDialog As Form = CType(GetType(CommonDialog).GetField("form", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(m_sfdDialog), Form)
            If frmDialog IsNot Nothing AndAlso frmDialog.Visible Then
                Dim cboFileName As ComboBox = CType(GetType(FileDialog).GetField("fileNameComboBox", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(m_sfdDialog), ComboBox)
                Dim btnSave As Button = CType(GetType(FileDialog).GetField("openSaveButton", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(m_sfdDialog), Button)
                cboFileName.Text = m_strSaveFileName
                m_sfdDialog = Nothing
                btnSave.PerformClick()
            End If
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_tmrAnswer.Stop()
        m_tmrAnswer.Dispose()
    End Sub
End Class
