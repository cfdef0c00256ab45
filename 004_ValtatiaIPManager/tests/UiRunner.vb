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
    Private m_blnSaveClicked As Boolean
    Private ReadOnly m_lstAnswered As New List(Of Form)

    Public ReadOnly Messages As New List(Of String)
    Public Answer As DialogResult = DialogResult.Yes

    Private Shared s_ctlInvoker As Control
    Private Shared ReadOnly s_objLock As New Object
    Private Shared ReadOnly s_lstThreadErrors As New List(Of Exception)
    Private Shared s_strBlockedBy As String

    ''' <summary>One UI thread for all window tests (Mono's WinForms keeps its state per process).</summary>
    Private Shared Function Invoker() As Control
        SyncLock s_objLock
            If s_ctlInvoker Is Nothing Then
                Dim mreReady As New ManualResetEvent(False)
                Dim exStart As Exception = Nothing
                Dim thrUi As New Thread(Sub()
                                            Try
                                                SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
                                                ' An exception that a window's event handler leaves unhandled would
                                                ' open Mono's modal ThreadExceptionDialog, which nothing answers; it is
                                                ' recorded for the running test instead.
                                                AddHandler Application.ThreadException, Sub(sender, e)
                                                                                            SyncLock s_lstThreadErrors
                                                                                                s_lstThreadErrors.Add(e.Exception)
                                                                                            End SyncLock
                                                                                        End Sub
                                                s_ctlInvoker = New Control
                                                s_ctlInvoker.CreateControl()
                                            Catch ex As Exception
                                                exStart = ex
                                            Finally
                                                mreReady.Set()
                                            End Try
                                            If exStart Is Nothing Then Application.Run()
                                        End Sub)
                thrUi.IsBackground = True
                thrUi.SetApartmentState(ApartmentState.STA)
                thrUi.Start()
                If Not mreReady.WaitOne(TimeSpan.FromSeconds(60)) Then Throw New TimeoutException("The UI thread did not start.")
                If exStart IsNot Nothing Then
                    s_ctlInvoker = Nothing
                    ExceptionDispatchInfo.Capture(exStart).Throw()
                End If
            End If
            Return s_ctlInvoker
        End SyncLock
    End Function

    ''' <summary>
    ''' Runs actTest on the UI thread and waits for it, two minutes at most. A test still running
    ''' then (e.g. on a dialog that nobody closes) fails, and its windows are closed so that the
    ''' UI thread is free for the next window test. An exception left unhandled by a window's
    ''' event handler fails the test too.
    ''' </summary>
    Public Shared Sub Run(ByVal actTest As Action(Of UiRunner))
        If s_strBlockedBy IsNot Nothing Then Throw New TimeoutException("The UI thread is still blocked by the window test " & s_strBlockedBy & ".")
        Dim ctlInvoker As Control = Invoker()
        SyncLock s_lstThreadErrors
            s_lstThreadErrors.Clear()
        End SyncLock
        Dim exError As Exception = Nothing
        Dim mreDone As New ManualResetEvent(False)
        ctlInvoker.BeginInvoke(New Action(Sub()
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
        If Not mreDone.WaitOne(TimeSpan.FromMinutes(2)) Then
            Dim strForms As String = String.Join(", ", Application.OpenForms.Cast(Of Form).ToList().Select(Function(f) f.GetType().Name))
            ' Runs on the UI thread from the loop of the dialog the test waits on.
            ctlInvoker.BeginInvoke(New Action(AddressOf CloseAllForms))
            If Not mreDone.WaitOne(TimeSpan.FromSeconds(30)) Then s_strBlockedBy = New System.Diagnostics.StackFrame(1).GetMethod().Name
            Throw New TimeoutException("The window test did not finish in 2 minutes. Open windows: " & strForms)
        End If
        SyncLock s_lstThreadErrors
            If exError Is Nothing Then exError = s_lstThreadErrors.FirstOrDefault()
        End SyncLock
        If exError IsNot Nothing Then ExceptionDispatchInfo.Capture(exError).Throw()
    End Sub

    ''' <summary>Closes the open windows, the last opened first.</summary>
    Private Shared Sub CloseAllForms()
        For Each frmOpen As Form In Application.OpenForms.Cast(Of Form).Reverse().ToList()
            Try
                If frmOpen.Modal Then frmOpen.DialogResult = DialogResult.Cancel Else frmOpen.Close()
            Catch
            End Try
        Next
    End Sub

    Private Sub New()
        m_tmrAnswer = New System.Windows.Forms.Timer With {.Interval = 100}
        m_tmrAnswer.Start()
    End Sub

    ''' <summary>The next save dialog of sfdDialog is answered with strFileName.</summary>
    Public Sub SaveAs(ByVal sfdDialog As SaveFileDialog, ByVal strFileName As String)
        m_sfdDialog = sfdDialog
        m_strSaveFileName = strFileName
        m_blnSaveClicked = False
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
                               frmOpen.BeginInvoke(New Action(Sub()
                                                                  Try
                                                                      actForm(CType(frmOpen, T))
                                                                  Catch ex As Exception
                                                                      ' The test fails with it, and the dialog it was meant to close is closed.
                                                                      SyncLock s_lstThreadErrors
                                                                          s_lstThreadErrors.Add(ex)
                                                                      End SyncLock
                                                                      If frmOpen.Modal Then frmOpen.DialogResult = DialogResult.Cancel
                                                                  End Try
                                                              End Sub))
                               Return True
                           End Function)
    End Sub

    ''' <summary>
    ''' Under Mono a timer whose Tick throws never ticks again, so an error here is recorded for
    ''' the test instead of leaving every later dialog unanswered.
    ''' </summary>
    Private Sub m_tmrAnswer_Tick(sender As Object, e As EventArgs) Handles m_tmrAnswer.Tick
        Try
            AnswerOpenForms()
        Catch ex As Exception
            SyncLock s_lstThreadErrors
                s_lstThreadErrors.Add(ex)
            End SyncLock
        End Try
    End Sub

    Private Sub AnswerOpenForms()
        Dim lstOpen As List(Of Form) = Application.OpenForms.Cast(Of Form).ToList()
        For Each frmOpen As Form In lstOpen
            For Each fncWhenShown In m_lstWhenShown.ToList()
                fncWhenShown(frmOpen)
            Next
        Next
        Dim blnMessageOpen As Boolean = False
        For Each frmOpen As Form In lstOpen
            If frmOpen.GetType().Name = "MessageBoxForm" AndAlso frmOpen.Visible Then
                blnMessageOpen = True
                If m_lstAnswered.Contains(frmOpen) Then Continue For
                Dim strText As String = CStr(frmOpen.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(frmOpen))
                Dim mbbButtons As MessageBoxButtons = CType(frmOpen.GetType().GetField("msgbox_buttons", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(frmOpen), MessageBoxButtons)
                Messages.Add(strText)
                m_lstAnswered.Add(frmOpen)
                Dim dlgAnswer As DialogResult = If(mbbButtons = MessageBoxButtons.YesNo, Answer, DialogResult.OK)
                ' Answered on the box's own thread: a box that a background worker shows runs its
                ' loop on the worker's thread, and only a message to that thread wakes the loop.
                frmOpen.BeginInvoke(New Action(Sub() frmOpen.DialogResult = dlgAnswer))
            End If
        Next
        If m_sfdDialog IsNot Nothing Then
            Dim sfdDialog As SaveFileDialog = m_sfdDialog
            Dim frmDialog As Form = CType(GetType(CommonDialog).GetField("form", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(sfdDialog), Form)
            If frmDialog IsNot Nothing AndAlso frmDialog.Visible Then
                ' Clicked after this tick (a box the click opens is then still answered), and again
                ' on a later tick while the dialog stays open, so a click that came too early for
                ' the dialog cannot leave it open for good.
                ' Mono's dialog lists the folder on a worker thread that ends by invoking on the
                ' dialog; closing the dialog before that throws on the worker and ends the process.
                Dim objVfs As Object = GetType(FileDialog).GetField("vfs", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(sfdDialog)
                Dim thrListing As Thread = If(objVfs Is Nothing, Nothing, CType(objVfs.GetType().GetField("worker", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(objVfs), Thread))
                If Not blnMessageOpen AndAlso (thrListing Is Nothing OrElse Not thrListing.IsAlive) Then
                    Dim cboFileName As ComboBox = CType(GetType(FileDialog).GetField("fileNameComboBox", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(sfdDialog), ComboBox)
                    Dim btnSave As Button = CType(GetType(FileDialog).GetField("openSaveButton", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(sfdDialog), Button)
                    Dim strFileName As String = m_strSaveFileName
                    m_blnSaveClicked = True
                    frmDialog.BeginInvoke(New Action(Sub()
                                                         If Not frmDialog.Visible Then Return
                                                         cboFileName.Text = strFileName
                                                         btnSave.PerformClick()
                                                     End Sub))
                End If
            ElseIf m_blnSaveClicked Then
                m_sfdDialog = Nothing
            End If
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_tmrAnswer.Stop()
        m_tmrAnswer.Dispose()
    End Sub
End Class
