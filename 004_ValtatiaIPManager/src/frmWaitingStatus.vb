Imports System.ComponentModel

Public Class frmWaitingStatus
    Dim m_bgWorker As BackgroundWorker = Nothing

    Public Sub New(ByVal strStatusText As String, ByVal bgWorker As BackgroundWorker)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        m_bgWorker = bgWorker
        Me.lblStatus.Text = strStatusText
    End Sub

    ''' <summary>
    ''' The bar runs from 0 to 100, so any progress value reported to it is a percentage.
    ''' </summary>
    Private Sub frmWaiting_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        UltraProgressBar1.Minimum = 0
        UltraProgressBar1.Maximum = 100
        UltraProgressBar1.Value = 0

    End Sub

    ''' <summary>
    ''' CancelAsync only asks the worker to stop. The work ends early only if it checks
    ''' CancellationPending, and the call throws unless the worker supports cancellation.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        If MessageBox.Show("Are you sure you want to stop it?", "Confirm...", System.Windows.Forms.MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
            m_bgWorker.CancelAsync()
            ' Closed before it is disposed: a modal form disposed first leaves its owner disabled under Mono.
            Me.Close()
            Me.Dispose()
        End If
    End Sub

End Class
