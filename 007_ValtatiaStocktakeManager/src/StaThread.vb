' Runs delegates on one dedicated STA thread and blocks each caller until its delegate finishes,
' rethrowing any exception on the caller's thread. The constructor starts the worker, which loops
' waiting for either a start signal or a close signal. Run hands over work through the shared
' action and exception fields, using the two auto-reset events as a start/finish handshake.
' Dispose signals close and waits for the worker to exit before releasing the handles.
Imports System
Imports System.Threading

Public Class StaThread
    Implements IDisposable
  Private m_tThread As Thread
  Private m_aAction As Action
  Private m_eException As Exception

  Private m_areStartTask As New AutoResetEvent(False)
  Private m_areTaskFinished As New AutoResetEvent(False)

  Private m_mreClose As New ManualResetEvent(False)
  Private m_mreClosed As New ManualResetEvent(False)

  Private m_blnDisposed As Boolean

  Public Sub Run(ByVal aAction As Action)
    Me.m_aAction = aAction
    Me.m_areStartTask.Set()
    ' Blocks until the worker has set the finished event, so the exception field is final when
    ' read below.
    Me.m_areTaskFinished.WaitOne()

    If (Me.m_eException IsNot Nothing) Then
      Throw Me.m_eException
    End If
  End Sub

  Public Sub New()
    Me.m_tThread = New Thread(AddressOf ThreadProc)
    Me.m_tThread.SetApartmentState(ApartmentState.STA)
    Me.m_tThread.Name = "Background worker"
    Me.m_tThread.Start()
  End Sub

  Private Sub ThreadProc(ByVal state As Object)
    Try
      While True
        ' WaitAny returns the index of the signalled handle: 0 means a task was posted, 1 means
        ' close; if both are set, the lower index wins, so a posted task runs before the loop
        ' exits.
        Select Case WaitHandle.WaitAny(New WaitHandle() {Me.m_areStartTask, Me.m_mreClose})
          Case 0
            ' Cleared first so a previous task's failure is not rethrown for this one.
            Me.m_eException = Nothing
            Try
              Me.m_aAction.Invoke()
            Catch ex As Exception
              Me.m_eException = ex
            Finally
              ' Done in Finally so the waiting caller is released even when the action throws.
              Me.m_areTaskFinished.Set()
            End Try

          Case 1
            Exit While
        End Select
      End While
    Catch ex As Exception
    Finally
      ' Lets Dispose know the worker has left its loop.
      Me.m_mreClosed.Set()
    End Try
  End Sub

  Protected Overridable Sub Dispose(ByVal disposing As Boolean)
    If (Not Me.m_blnDisposed) Then
      If (disposing) Then
        If (Me.m_mreClose IsNot Nothing) Then
          Me.m_mreClose.Set()
          If (Me.m_mreClosed IsNot Nothing) Then
            ' Waits for the worker to stop before disposing the events it may still be waiting on.
            Me.m_mreClosed.WaitOne()
            Me.m_mreClosed.Dispose()
            Me.m_mreClosed = Nothing
          End If
          Me.m_mreClose.Dispose()
          Me.m_mreClose = Nothing
        End If
        Me.m_areStartTask.Dispose()
        Me.m_areTaskFinished.Dispose()

      End If

      Me.m_blnDisposed = True
    End If
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    Me.Dispose(True)
  End Sub
End Class
