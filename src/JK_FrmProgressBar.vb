''' <summary>
''' The progress dialog of JK_Modprogress: a title (LabHead), a message (LabMsg), a detail line
''' (LabMsgDetail) and a bar, with the percentage in LabPercent when a total is known and a
''' marquee otherwise. JK_ShowProgressbar shows it on the calling thread.
''' </summary>
Public Class JK_FrmProgressBar
    Inherits Form

    Friend WithEvents ProgressBar1 As New ProgressBar
    Friend WithEvents LabHead As New Label
    Friend WithEvents LabMsg As New Label
    Friend WithEvents LabMsgDetail As New Label
    Friend WithEvents LabPercent As New Label
    Friend WithEvents BackgroundWorker1 As New System.ComponentModel.BackgroundWorker
    ''' <summary>The bar value last shown, 0 to 100.</summary>
    Public CurentPrgVal As Integer = 0
    ''' <summary>The total and the count the percentage is worked out from.</summary>
    Public MaxPrgLenthjk As Integer = 0
    Public CurentPrgLenthjk As Integer = 0
    ''' <summary>
    ''' Set when the user closes the dialog; the next JK_ReSetProgressbar then closes it and
    ''' returns True, which tells the caller to stop.
    ''' </summary>
    Public CloseProgressBarjk As Boolean = False
    ''' <summary>True while the bar runs as a marquee (no total known).</summary>
    Public IndeterminateAnimationEnabled As Boolean = False
    ' Set by JK_FrmProgressBar_Closing, so that the close JK_CloseProgressbar makes goes through.
    Private JK_ClosingByCode As Boolean = False

    Public Sub New()
        Me.Name = "JK_FrmProgressBar"
        ProgressBar1.Name = "ProgressBar1"
        LabHead.Name = "LabHead"
        LabMsg.Name = "LabMsg"
        LabMsgDetail.Name = "LabMsgDetail"
        LabPercent.Name = "LabPercent"
        Me.Text = "Please Wait..."
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ControlBox = True
        Me.ShowInTaskbar = False
        Me.TopMost = True
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.ClientSize = New Size(440, 150)
        Me.BackColor = Color.White

        LabHead.Font = New Font("Microsoft Sans Serif", 10, FontStyle.Bold)
        LabHead.ForeColor = Color.Navy
        LabHead.SetBounds(12, 10, 416, 22)
        LabMsg.SetBounds(12, 36, 416, 20)
        LabMsgDetail.ForeColor = Color.DimGray
        LabMsgDetail.SetBounds(12, 58, 416, 20)
        ProgressBar1.SetBounds(12, 88, 360, 22)
        ProgressBar1.Minimum = 0
        ProgressBar1.Maximum = 100
        LabPercent.TextAlign = ContentAlignment.MiddleRight
        LabPercent.SetBounds(376, 88, 52, 22)
        LabPercent.Text = "0%"
        BackgroundWorker1.WorkerSupportsCancellation = True
        Me.Controls.AddRange(New Control() {LabHead, LabMsg, LabMsgDetail, ProgressBar1, LabPercent})
    End Sub

    ''' <summary>
    ''' Stops the marquee and leaves the bar at its last value.
    ''' </summary>
    Public Sub StopIndeterminateAnimation()
        IndeterminateAnimationEnabled = False
        ProgressBar1.MarqueeAnimationSpeed = 0
        ProgressBar1.Style = ProgressBarStyle.Continuous
        ProgressBar1.Value = Math.Max(ProgressBar1.Minimum, Math.Min(ProgressBar1.Maximum, CurentPrgVal))
    End Sub

    ''' <summary>
    ''' Called by JK_CloseProgressbar before it closes the dialog: the close that follows is the
    ''' program's own, not the user's.
    ''' </summary>
    Public Sub JK_FrmProgressBar_Closing()
        JK_ClosingByCode = True
    End Sub

    ''' <summary>
    ''' A close by the user does not end the dialog at once: it asks the running job to stop
    ''' (CloseProgressBarjk), and the job closes the dialog at its next step.
    ''' </summary>
    Private Sub JK_FrmProgressBar_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        If Not JK_ClosingByCode AndAlso e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            CloseProgressBarjk = True
            LabMsgDetail.Visible = True
            LabMsgDetail.Text = "Stopping..."
        End If
    End Sub

    ''' <summary>
    ''' Closing the dialog ends its thread's message loop only when no other form of that thread
    ''' is open; the main window's thread keeps its loop.
    ''' </summary>
    Private Sub JK_FrmProgressBar_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        Try
            For Each frm As Form In Application.OpenForms
                If frm IsNot Me AndAlso Not frm.InvokeRequired Then Exit Sub
            Next
            Application.ExitThread()
        Catch ex As Exception
        End Try
    End Sub
End Class
