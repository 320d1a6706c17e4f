' Drives a modal-style progress dialog (JK_FrmProgressBar) from long-running work on the calling
' thread, and keeps a list of custom images for that dialog. JK_ShowProgressbar creates the dialog
' and starts the worker bgw. The work then calls JK_ReSetProgressbar repeatedly, either directly
' or through the ADO fetch handlers, and finally calls JK_CloseProgressbar. Each bgw run only
' turns an item count into a 0–100 percentage, which its event handlers write onto the dialog. A
' second worker checks network access before the image index and its images are downloaded,
' filling the parallel PrgDisplayFilejk/PrgDisplayTimejk lists.
Imports Microsoft.VisualBasic
Imports System
Imports System.Timers
Imports System.Threading
Imports ADODB
Module JK_Modprogress
    ''' <summary>
    ''' The one dialog all routines here share. JK_ShowProgressbar replaces it, and
    ''' JK_CloseProgressbar sets it to Nothing, which JK_ReSetProgressbar reads as "nothing to
    ''' update".
    ''' </summary>
    Private JK_FrmProgress As JK_FrmProgressBar
    Private progressThread As Thread
    ''' <summary>
    ''' Reset to 0 by JK_ShowProgressbar and overwritten by JK_ReSetProgressbar only when a
    ''' non-negative count is passed.
    ''' </summary>
    Public RecordEfected As Long = 0
    ''' <summary>
    ''' Parallel lists: entry i of PrgDisplayFilejk is an image file name and entry i of
    ''' PrgDisplayTimejk is the text value of the same XML element, so both are always cleared and
    ''' added to together.
    ''' </summary>
    Public PrgDisplayFilejk As New ArrayList
    Public PrgDisplayTimejk As New ArrayList
    ''' <summary>
    ''' Because this is a WithEvents field, assigning a new worker to it in JK_ShowProgressbar moves
    ''' the Handles bgw.* handlers onto the new instance.
    ''' </summary>
    Dim WithEvents bgw As New System.ComponentModel.BackgroundWorker
    ''' <summary>
    ''' Runs only the connectivity probe; its completion handler starts the image download.
    ''' </summary>
    Dim WithEvents bgwnet As New System.ComponentModel.BackgroundWorker
    ''' <summary>
    ''' Remote address of the image index XML, which DownloadPrgCustomImage saves as CustomImage.xml
    ''' under Operation\PrgImage in the application folder.
    ''' </summary>
    Private SourceFile As String = "http://vendor.example/fl/dfile/download/PrgImage/CustomImage.xml"
    ''' <summary>
    ''' Remote folder that each element name from the index is appended to, to form an image's
    ''' download address.
    ''' </summary>
    Private SourcePath As String = "http://vendor.example/fl/dfile/download/PrgImage/"
    ''' <summary>
    ''' One-shot skip flag: the next JK_ReSetProgressbar call clears it and returns True without
    ''' touching the dialog.
    ''' </summary>
    Public GoToNext As Boolean = False
    Dim objErr As New clsPmsErrorLog

    ''' <summary>
    ''' Carries the item counts into bgw_DoWork through RunWorkerAsync's argument, because the
    ''' worker thread reads no dialog state.
    ''' </summary>
    Public Class ArgumentType
        Public maxLenth As Integer
        Public currentLenth As Integer
    End Class

    Public Sub ShowWait()
        Try
            ' This turns off the cross-thread check on Windows Forms controls and runs the
            ' dialog's message loop on the calling thread. JK_ShowProgressbar does not call it: it
            ' shows the dialog on the thread that calls it, and that thread sets its controls.
            Control.CheckForIllegalCrossThreadCalls = False
            Application.Run(JK_FrmProgress)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Creates a new dialog each call and sets it up as either a percentage bar (MaxPrgLenth &gt;
    ''' 0) or a marquee. It shows the dialog without blocking and starts one bgw run, so the bar and
    ''' label begin at the percentage of CurrPrgCount out of MaxPrgLenth. The caller keeps working
    ''' on its own thread and must call JK_ReSetProgressbar to pump messages and update the dialog.
    ''' </summary>
    Public Function JK_ShowProgressbar(ByVal PrgTitle As String, ByVal PrgMsg As String, Optional ByVal OwnerForm As Object = Nothing, Optional ByVal MaxPrgLenth As Integer = 0, Optional ByVal CurrPrgCount As Integer = 0, Optional PrgMsgDetail As String = "", Optional NextButtonVisible As Boolean = False) As Object
        Control.CheckForIllegalCrossThreadCalls = False
        Dim SendBack As Object
        Dim MaxPrgLenth1 As Integer = 0, CurrPrgCount1 As Integer = 0

        Try
            JK_FrmProgress = New JK_FrmProgressBar()
            JK_FrmProgress.CloseProgressBarjk = False
            Application.DoEvents()
            RecordEfected = 0

            JK_FrmProgress.LabPercent.Visible = False
            ' The bar always runs 0–100. The raw counts are kept on the form so later calls can
            ' supply only one of them and reuse the other.
            If MaxPrgLenth > 0 Then
                JK_FrmProgress.LabPercent.Text = "0%"
                JK_FrmProgress.LabPercent.Visible = True
                JK_FrmProgress.MaxPrgLenthjk = MaxPrgLenth
                JK_FrmProgress.CurentPrgLenthjk = CurrPrgCount
                JK_FrmProgress.ProgressBar1.Minimum = 0
                JK_FrmProgress.ProgressBar1.Maximum = 100
                Application.DoEvents()
            Else
                ' With no maximum the bar animates in marquee style and LabPercent stays hidden.
                ' JK_CloseProgressbar stops this animation before closing.
                JK_FrmProgress.ProgressBar1.Style = ProgressBarStyle.Marquee
                JK_FrmProgress.ProgressBar1.MarqueeAnimationSpeed = 70
                JK_FrmProgress.IndeterminateAnimationEnabled = True
                Application.DoEvents()
            End If
            ' Blank title, message or detail hides its label; only trimmed text is shown.
            If PrgTitle.Trim <> "" Then
                JK_FrmProgress.LabHead.Visible = True
                JK_FrmProgress.LabHead.Text = ""
                JK_FrmProgress.LabHead.Text = PrgTitle.Trim
                Application.DoEvents()
            Else
                JK_FrmProgress.LabHead.Visible = False
            End If
            If PrgMsg.Trim <> "" Then
                JK_FrmProgress.LabMsg.Visible = True
                JK_FrmProgress.LabMsg.Text = ""
                JK_FrmProgress.LabMsg.Text = PrgMsg.Trim
                Application.DoEvents()
            Else
                JK_FrmProgress.LabMsg.Visible = False
            End If
            If PrgMsgDetail.Trim <> "" Then
                JK_FrmProgress.LabMsgDetail.Visible = True
                JK_FrmProgress.LabMsgDetail.Text = ""
                JK_FrmProgress.LabMsgDetail.Text = PrgMsgDetail.Trim
                Application.DoEvents()
            Else
                JK_FrmProgress.LabMsgDetail.Visible = False
            End If
            If OwnerForm IsNot Nothing Then
                JK_FrmProgress.Owner = OwnerForm
                JK_FrmProgress.Focus()
            End If
        Catch ex As Exception
        End Try
        Try

            ' A fresh worker per dialog, so a worker still busy from an earlier dialog does not
            ' block RunWorkerAsync here.
            bgw = New System.ComponentModel.BackgroundWorker
            ' Set the WorkerReportsProgress to True.
            bgw.WorkerReportsProgress = True
            ' Set the WorkerSupportsCancellation to True.
            bgw.WorkerSupportsCancellation = True

            If Not bgw.IsBusy Then

                ' The dialog shows on the calling thread: under Mono a second thread running its own
                ' message loop (ShowWait) crashes in GDI+ painting. The Application.DoEvents calls of
                ' JK_ReSetProgressbar keep it painted while the calling thread does the work.
                JK_FrmProgress.Show()
                ' These are the values just stored above. When MaxPrgLenth was 0 they keep the
                ' form's own defaults.
                MaxPrgLenth1 = JK_FrmProgress.MaxPrgLenthjk
                CurrPrgCount1 = JK_FrmProgress.CurentPrgLenthjk
                Dim JK_ArgumentType As New JK_Modprogress.ArgumentType
                JK_ArgumentType.currentLenth = CurrPrgCount1
                JK_ArgumentType.maxLenth = MaxPrgLenth1
                bgw.RunWorkerAsync(JK_ArgumentType)
            End If
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' Runs on a thread-pool thread and computes only a percentage. It reports it through
    ''' ReportProgress and returns it as a string in e.Result, which bgw_RunWorkerCompleted parses
    ''' with CInt.
    ''' </summary>
    Private Sub bgw_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles bgw.DoWork
        ' Check if there is a request to cancel the process.
        Try
            If sender.CancellationPending Then
                e.Cancel = True
                Return
            End If
            Dim JK_ArgumentType1 As JK_Modprogress.ArgumentType = e.Argument
            Dim Percentage As Integer = 0
            Try
                ' "/" is floating-point division, and Math.Round rounds halves to even. For
                ' example, 37 of 150 gives 24.67, rounded to 25, and 1 of 8 gives 12.5, rounded to
                ' 12. A zero maximum with a nonzero count divides to infinity, CInt throws, and
                ' the inner Catch leaves 0.
                If JK_ArgumentType1.currentLenth <> 0 Or JK_ArgumentType1.maxLenth <> 0 Then
                    Percentage = (CInt(Math.Round(100 * JK_ArgumentType1.currentLenth / JK_ArgumentType1.maxLenth, 0)))
                End If
            Catch ex As Exception
            End Try
            ' sender is late-bound, so ReportProgress and CancellationPending above resolve at run
            ' time against the BackgroundWorker.
            sender.ReportProgress(Percentage)
            e.Result = Percentage.ToString
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Writes the reported percentage to the bar and to the form's CurentPrgVal. The wait loops in
    ''' JK_ReSetProgressbar and JK_CloseProgressbar copy CurentPrgVal back onto the bar.
    ''' </summary>
    Private Sub bgw_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) Handles bgw.ProgressChanged
        Try
            Control.CheckForIllegalCrossThreadCalls = False
            If JK_FrmProgress.ProgressBar1.InvokeRequired Then
                JK_FrmProgress.ProgressBar1.Invoke(New Action(Function()
                                                                  JK_FrmProgress.ProgressBar1.Value = Math.Min(e.ProgressPercentage, 100)
                                                                  JK_FrmProgress.CurentPrgVal = Math.Min(e.ProgressPercentage, 100)
                                                              End Function))
            Else
                ' ProgressBar.Value throws outside Minimum..Maximum (0..100), so counts past the
                ' maximum are capped. For example, 120 of 100 reports 120 and shows 100.
                If e.ProgressPercentage <= 100 Then
                    JK_FrmProgress.ProgressBar1.Value = e.ProgressPercentage
                    JK_FrmProgress.CurentPrgVal = e.ProgressPercentage
                Else
                    JK_FrmProgress.ProgressBar1.Value = 100
                    JK_FrmProgress.CurentPrgVal = 100
                End If
            End If

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Runs after DoWork finishes. A cancelled run or one with no result changes nothing, a failed
    ''' run shows the exception message in LabMsg, and otherwise the percentage goes to the label
    ''' and the bar.
    ''' </summary>
    Private Sub bgw_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bgw.RunWorkerCompleted
        Control.CheckForIllegalCrossThreadCalls = False
        Try
            If e.Cancelled Then
                Return
            End If
            ' An error message replaces the main message but still falls through to the focus step
            ' below.
            If Not IsNothing(e.Error) Then
                JK_FrmProgress.LabMsg.Text = e.Error.Message
            ElseIf IsNothing(e.Result) Then
                Return
            Else
                If JK_FrmProgress.LabPercent.InvokeRequired Then
                    JK_FrmProgress.LabPercent.Invoke(New Action(Function()
                                                                    JK_FrmProgress.LabPercent.Text = Math.Min(CInt(e.Result), 100).ToString & "%"
                                                                    JK_FrmProgress.ProgressBar1.Value = Math.Min(CInt(e.Result), 100)
                                                                    JK_FrmProgress.CurentPrgVal = Math.Min(CInt(e.Result), 100)
                                                                End Function))
                Else
                    If CInt(e.Result) <= 100 Then
                        JK_FrmProgress.LabPercent.Text = CInt(e.Result).ToString & "%"
                        JK_FrmProgress.ProgressBar1.Value = CInt(e.Result)
                        JK_FrmProgress.CurentPrgVal = CInt(e.Result)
                    Else
                        JK_FrmProgress.LabPercent.Text = "100%"
                        JK_FrmProgress.CurentPrgVal = 100
                        JK_FrmProgress.CurentPrgVal = 100
                    End If
                End If
            End If
            ' Refocuses the dialog after each update so it stays in front while the calling thread
            ' works.
            If JK_FrmProgress.InvokeRequired Then
                JK_FrmProgress.BeginInvoke(Sub()
                                               JK_FrmProgress.Focus()
                                               Application.DoEvents()
                                           End Sub)
            Else
                JK_FrmProgress.Focus()
                Application.DoEvents()
            End If

        Catch ex As Exception
        End Try

    End Sub


    ''' <summary>
    ''' Called from the work loop to update the dialog and pump messages. A return of True tells the
    ''' caller to stop: either GoToNext was set or the dialog is gone or closing, in which case it
    ''' is closed here. A return of False means the dialog was updated and a new bgw run was
    ''' started. Zero counts and blank texts mean "keep the current value".
    ''' </summary>
    Public Function JK_ReSetProgressbar(Optional ByVal PrgTitle As String = "", Optional ByVal PrgMsg As String = "", Optional ByVal MaxPrgLenth As Integer = 0, Optional ByVal CurrPrgCount As Integer = 0, Optional PrgMsgDetail As String = "", Optional ByVal PrgRecordEfected As Long = -1) As Boolean
        Control.CheckForIllegalCrossThreadCalls = False
        Dim MaxPrgLenth1 As Integer = 0, CurrPrgCount1 As Integer = 0
        Try

            Try
                ' Checked first, so a pending skip returns True even when no dialog is open.
                If GoToNext = True Then
                    GoToNext = False
                    Return True
                End If
            Catch ex As Exception

            End Try
            Try
                ' A dialog flagged CloseProgressBarjk, for example by its own UI, is torn down
                ' here on the caller's thread before True is returned.
                If IsNothing(JK_FrmProgress) Then
                    Return True
                ElseIf JK_FrmProgress.CloseProgressBarjk = True Then
                    JK_CloseProgressbar()
                    Return True
                End If

            Catch ex As Exception
                Return True
            End Try
            Try
                ' The default of -1 leaves the previous count in place.
                If PrgRecordEfected >= 0 Then
                    RecordEfected = PrgRecordEfected
                End If
            Catch ex As Exception

            End Try
            Try
                ' RunWorkerAsync throws while the worker is still busy. So each path first pumps
                ' messages until the previous run has finished, keeping the bar painted from
                ' CurentPrgVal meanwhile.
                While bgw.IsBusy
                    JK_FrmProgress.ProgressBar1.Value = JK_FrmProgress.CurentPrgVal
                    Application.DoEvents()
                End While
                ' Only non-blank texts are applied, so passing "" keeps what the label already
                ' shows.
                If PrgTitle.Trim <> "" Then
                    JK_FrmProgress.LabHead.Visible = True
                    JK_FrmProgress.LabHead.Text = PrgTitle
                    Application.DoEvents()
                End If
                If PrgMsg.Trim <> "" Then
                    JK_FrmProgress.LabMsg.Visible = True
                    JK_FrmProgress.LabMsg.Text = PrgMsg.Trim
                    Application.DoEvents()
                End If
                If PrgMsgDetail <> "" Then
                    JK_FrmProgress.LabMsgDetail.Visible = True
                    JK_FrmProgress.LabMsgDetail.Text = PrgMsgDetail.Trim

                    Application.DoEvents()
                End If
                ' These four branches choose which counts feed the next percentage. Each count
                ' passed as 0 is taken from the form instead. For example, with a stored maximum
                ' of 200, passing (0, 40) computes 40 of 200 = 20%. The first three branches also
                ' switch a marquee bar to continuous style.
                If MaxPrgLenth > 0 And CurrPrgCount > 0 Then
                    JK_FrmProgress.LabPercent.Visible = True
                    JK_FrmProgress.ProgressBar1.Style = ProgressBarStyle.Continuous

                    While bgw.IsBusy
                        JK_FrmProgress.ProgressBar1.Value = JK_FrmProgress.CurentPrgVal
                        Application.DoEvents()
                    End While
                    JK_FrmProgress.ProgressBar1.Minimum = 0
                    JK_FrmProgress.ProgressBar1.Maximum = 100
                    MaxPrgLenth1 = MaxPrgLenth
                    CurrPrgCount1 = CurrPrgCount
                    JK_FrmProgress.MaxPrgLenthjk = MaxPrgLenth
                    JK_FrmProgress.CurentPrgLenthjk = CurrPrgCount
                    JK_FrmProgress.ProgressBar1.Value = JK_FrmProgress.CurentPrgVal
                    Application.DoEvents()
                ElseIf MaxPrgLenth > 0 And CurrPrgCount = 0 Then
                    JK_FrmProgress.LabPercent.Visible = True
                    JK_FrmProgress.ProgressBar1.Style = ProgressBarStyle.Continuous
                    While bgw.IsBusy
                        JK_FrmProgress.ProgressBar1.Value = JK_FrmProgress.CurentPrgVal
                        Application.DoEvents()
                    End While
                    JK_FrmProgress.ProgressBar1.Minimum = 0
                    JK_FrmProgress.ProgressBar1.Maximum = 100
                    MaxPrgLenth1 = MaxPrgLenth
                    CurrPrgCount1 = JK_FrmProgress.CurentPrgLenthjk
                    JK_FrmProgress.MaxPrgLenthjk = MaxPrgLenth
                    JK_FrmProgress.ProgressBar1.Value = JK_FrmProgress.CurentPrgVal
                    Application.DoEvents()
                ElseIf MaxPrgLenth = 0 And CurrPrgCount > 0 Then
                    JK_FrmProgress.LabPercent.Visible = True
                    JK_FrmProgress.ProgressBar1.Style = ProgressBarStyle.Continuous
                    While bgw.IsBusy
                        JK_FrmProgress.ProgressBar1.Value = JK_FrmProgress.CurentPrgVal
                        Application.DoEvents()
                    End While
                    JK_FrmProgress.ProgressBar1.Minimum = 0
                    JK_FrmProgress.ProgressBar1.Maximum = 100
                    MaxPrgLenth1 = JK_FrmProgress.MaxPrgLenthjk
                    CurrPrgCount1 = CurrPrgCount
                    JK_FrmProgress.CurentPrgLenthjk = CurrPrgCount
                    JK_FrmProgress.ProgressBar1.Value = JK_FrmProgress.CurentPrgVal
                    Application.DoEvents()
                Else
                    ' Both zero: the computation repeats with the stored counts, and the bar style
                    ' is left as it is, so a marquee stays a marquee.
                    While bgw.IsBusy
                        JK_FrmProgress.ProgressBar1.Value = JK_FrmProgress.CurentPrgVal
                        Application.DoEvents()
                    End While
                    JK_FrmProgress.ProgressBar1.Minimum = 0
                    JK_FrmProgress.ProgressBar1.Maximum = 100
                    MaxPrgLenth1 = JK_FrmProgress.MaxPrgLenthjk
                    CurrPrgCount1 = JK_FrmProgress.CurentPrgLenthjk
                    JK_FrmProgress.ProgressBar1.Value = JK_FrmProgress.CurentPrgVal
                    Application.DoEvents()
                End If
                Try
                    ' Set the WorkerReportsProgress to True.
                    bgw.WorkerReportsProgress = True
                    ' Set the WorkerSupportsCancellation to True.
                    bgw.WorkerSupportsCancellation = True

                    ' Starts the next percentage run, whose handlers update the bar and label the
                    ' next time messages are pumped.
                    Dim JK_ArgumentType As New JK_Modprogress.ArgumentType
                    JK_ArgumentType.currentLenth = CurrPrgCount1
                    JK_ArgumentType.maxLenth = MaxPrgLenth1

                    bgw.RunWorkerAsync(JK_ArgumentType)

                Catch ex As Exception
                End Try
            Catch ex As Exception
            End Try
        Catch ex As Exception

        End Try
        ' Reached after a normal update and also when any step above threw, so errors never ask
        ' the caller to stop.
        Return False
    End Function
    ''' <summary>
    ''' Handler shaped like an ADO FetchProgress event. It reports Progress of MaxProgress and shows
    ''' a row counter of the form "N Of total Rows Fetched...".
    ''' </summary>
    Sub Rsd_FetchProgress(ByVal Progress As Integer, ByVal MaxProgress As Integer, ByRef adStatus As EventStatusEnum, ByVal pRecordSet As ADODB.Recordset)
        Dim objErr As New clsPmsErrorLog
        On Error Resume Next
        ' A True result (skip or closed dialog) closes the recordset, which ends the fetch. On
        ' Error Resume Next ignores any failure of that call.
        If JK_ReSetProgressbar("", "", MaxProgress, Progress, Progress & " Of " & pRecordSet.RecordCount & " Rows Fetched...") Then
            pRecordSet.Close()
        End If
    End Sub
    ''' <summary>
    ''' Handler shaped like an ADO FetchComplete event. On adStatusOK it returns at once; any other
    ''' status shows the error description as the detail line.
    ''' </summary>
    Sub Rsd_FetchComplete(ByVal pError As ErrObject, ByRef adStatus As EventStatusEnum, ByVal pRecordSet As ADODB.Recordset)
        On Error Resume Next
        If adStatus = EventStatusEnum.adStatusOK Then
            Exit Sub
        End If
        ' Zero counts keep the bar's current percentage, so only the detail text changes.
        JK_ReSetProgressbar("", "", 0, 0, pError.Description)
        Exit Sub

    End Sub

    ''' <summary>
    ''' Tears down the dialog from the module field and clears that field, whether the steps succeed
    ''' or throw. While IgnoreSleep is True (the default) it also waits one second twice, so the
    ''' final percentage stays visible before the dialog closes.
    ''' </summary>
    Public Sub JK_CloseProgressbar(Optional ByVal IgnoreSleep As Boolean = True)
        Control.CheckForIllegalCrossThreadCalls = False
        ' The local copy keeps a reference to the form while the module field is cleared at the
        ' end or in the Catch.
        Dim JK_FrmProgressTemp As JK_FrmProgressBar = JK_FrmProgress
        Try

            Try
                If JK_FrmProgressTemp Is Nothing Then
                    Return
                End If
                ' Invoke only makes sense once a window handle exists. Without one the animation
                ' is stopped directly on this thread.
                If JK_FrmProgressTemp.IsHandleCreated AndAlso JK_FrmProgressTemp.InvokeRequired Then
                    JK_FrmProgressTemp.Invoke(New Action(Sub() JK_FrmProgressTemp.StopIndeterminateAnimation()))
                Else
                    JK_FrmProgressTemp.StopIndeterminateAnimation()
                End If


                ' Runs the form's own closing routine and cancels the form's worker if it supports
                ' cancellation.
                JK_FrmProgressTemp.JK_FrmProgressBar_Closing()
                If JK_FrmProgressTemp.BackgroundWorker1.IsBusy AndAlso JK_FrmProgressTemp.BackgroundWorker1.WorkerSupportsCancellation Then
                    JK_FrmProgressTemp.BackgroundWorker1.CancelAsync()
                End If
            Catch ex As Exception
            End Try
            ' Cancellation only sets CancellationPending. A run already past the check in
            ' bgw_DoWork still completes, so the loop below pumps messages until it has.
            If bgw.IsBusy AndAlso bgw.WorkerSupportsCancellation Then
                bgw.CancelAsync()
            End If
            While bgw.IsBusy
                JK_FrmProgressTemp.ProgressBar1.Value = JK_FrmProgressTemp.CurentPrgVal
                Application.DoEvents()
            End While
            If IgnoreSleep Then
                Thread.Sleep(1000)
            End If
            JK_FrmProgressTemp.ProgressBar1.Value = JK_FrmProgressTemp.CurentPrgVal
            Application.DoEvents()

            If IgnoreSleep Then
                Thread.Sleep(1000)
            End If

            ' The form is closed and disposed on its own thread when it has one, otherwise
            ' directly.
            If JK_FrmProgressTemp.InvokeRequired AndAlso JK_FrmProgressTemp.IsHandleCreated Then
                JK_FrmProgressTemp.Invoke(New Action(Sub()
                                                         JK_FrmProgressTemp.Close()
                                                         JK_FrmProgressTemp.Dispose()
                                                     End Sub))
            Else
                Try
                    JK_FrmProgressTemp.Close()
                    JK_FrmProgressTemp.Dispose()
                Catch ex As Exception
                End Try
            End If

            ' Waits up to two seconds for a separate progress thread, never joining the current
            ' thread to itself.
            If progressThread IsNot Nothing Then
                If progressThread.IsAlive AndAlso progressThread.ManagedThreadId <> Thread.CurrentThread.ManagedThreadId Then
                    progressThread.Join(2000)
                End If
            End If
            ' Clearing the field makes later JK_ReSetProgressbar calls return True without
            ' touching a disposed form.
            JK_FrmProgress = Nothing
            progressThread = Nothing

        Catch ex As Exception
            ' Fallback when any step above throws: the form is still closed and disposed, and both
            ' fields are cleared.
            Try
                If JK_FrmProgressTemp IsNot Nothing Then
                    JK_FrmProgressTemp.Close()
                    JK_FrmProgressTemp.Dispose()
                End If
            Catch
            End Try
            JK_FrmProgress = Nothing
            progressThread = Nothing
        End Try
    End Sub
    Public AllowDwnPrgImg As Boolean = True
    ''' <summary>
    ''' Offline path: fills the image lists only from the index and image files already on disk,
    ''' then sets AllowDwnPrgImg to False.
    ''' </summary>
    Public Sub ShowPrgCustomImage()
        Try
            DownloadFileCallBack()
            AllowDwnPrgImg = False
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Starts the online path in the background. If bgwnet is already busy, RunWorkerAsync throws
    ''' and the Catch drops the request.
    ''' </summary>
    Public Sub ShowPrgCustomImageFromServer()
        Try
            bgwnet.RunWorkerAsync()
        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Connectivity probe: any successful response to a fixed web address makes the result True,
    ''' and any exception makes it False.
    ''' </summary>
    Private Sub bgwnet_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles bgwnet.DoWork
        Dim newUrl As New Uri("http://www.google.com/")
        Dim req As System.Net.WebRequest

        req = System.Net.WebRequest.Create(newUrl)
        Try
            Dim resp As System.Net.WebResponse = req.GetResponse()
            resp.Close()
            req = Nothing
            e.Result = True
        Catch ex As Exception
            e.Result = False
        End Try
    End Sub
    Private Sub bgwnet_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bgwnet.RunWorkerCompleted
        On Error Resume Next
        ' If the worker failed, reading e.Result throws. On Error Resume Next skips the
        ' assignment, so result stays False and nothing is downloaded.
        Dim result As Boolean = e.Result
        If result Then
            DownloadPrgCustomImage()
        End If
    End Sub

    ''' <summary>
    ''' Downloads the index XML into Operation\PrgImage under the application folder, creating the
    ''' folder first so the file can be written there. It pumps messages until the client is idle.
    ''' DownloadFileCallBack2 then handles the per-image downloads.
    ''' </summary>
    Public Sub DownloadPrgCustomImage()
        Try
            Dim XmlPath As String = My.Application.Info.DirectoryPath & "\Operation\PrgImage\CustomImage.xml"
            If IO.Directory.Exists(My.Application.Info.DirectoryPath & "\Operation\PrgImage\") = False Then
                IO.Directory.CreateDirectory(My.Application.Info.DirectoryPath & "\Operation\PrgImage\")
            End If
            Dim client As New Net.WebClient
            Dim sourceuri1 As New Uri(SourceFile)
            AddHandler client.DownloadProgressChanged, AddressOf DownloadProgressCallback
            AddHandler client.DownloadFileCompleted, AddressOf DownloadFileCallBack2
            ' The completion handler reads whatever CustomImage.xml is on disk, so an earlier copy
            ' is used if this download did not replace it.
            client.DownloadFileAsync(sourceuri1, XmlPath)
            While client.IsBusy
                Application.DoEvents()
            End While
            client.Dispose()
        Catch ex As Exception

        End Try
    End Sub
    Private Sub DownloadProgressCallback(sender As Object, e As System.Net.DownloadProgressChangedEventArgs)
        On Error Resume Next
        Control.CheckForIllegalCrossThreadCalls = False
    End Sub


    ''' <summary>
    ''' Rebuilds both image lists from CustomImage.xml and downloads each listed image whose local
    ''' size differs from the server's. Images that fail to download, or whose size cannot be
    ''' fetched, are left out of the lists. A missing or unreadable index returns with both lists
    ''' empty.
    ''' </summary>
    Private Sub DownloadFileCallBack2(sender As Object, e As System.ComponentModel.AsyncCompletedEventArgs)
        Dim _xdocument As System.Xml.Linq.XDocument = Nothing
        Dim objDoc As System.Xml.Linq.XDocument = Nothing
        PrgDisplayFilejk.Clear()
        PrgDisplayTimejk.Clear()
        Try
            _xdocument = System.Xml.Linq.XDocument.Load(My.Application.Info.DirectoryPath & "\Operation\PrgImage\CustomImage.xml")
        Catch ex2 As Exception
            If _xdocument Is Nothing Then
                Exit Sub
            End If
        End Try
        Dim query = From updater In _xdocument.Descendants()
                    Select updater
        For Each arow As System.Xml.Linq.XElement In query
            ' Every descendant element is treated as an image entry: its name is a file name and
            ' its text value goes to PrgDisplayTimejk. Only the CustomImage element itself,
            ' matched without regard to case, is skipped.
            If arow.Name.ToString.ToLower = "CustomImage".ToLower Then
                Continue For
            End If
            ' Elements in a namespace are skipped, because their qualified name would not form a
            ' plain file name.
            If arow.Name.NamespaceName <> "" Then
                Continue For
            End If
            ' The element name is used both as the remote file name and as the local file name.
            Dim url As New Uri(SourcePath & arow.Name.ToString.Trim)
            Dim savePath As String = My.Application.Info.DirectoryPath & "\Operation\PrgImage\" & arow.Name.ToString.Trim
            Dim _myhttpWebRequest As System.Net.HttpWebRequest
            Dim _myhttpWebResponse As System.Net.HttpWebResponse
            Dim _rfilesize As Int64
            Try
                Try
                    ' This request is used only for its ContentLength, and the response is closed
                    ' right away. Any request failure skips the image entirely.
                    _myhttpWebRequest = System.Net.HttpWebRequest.Create(url)
                    _myhttpWebResponse = _myhttpWebRequest.GetResponse()
                    Try
                        ' ContentLength is -1 when the server does not send a length. Since a
                        ' local length is never negative, such images are downloaded every time.
                        _rfilesize = _myhttpWebResponse.ContentLength()
                    Catch ex As Exception
                        _rfilesize = 0
                    End Try
                    Try
                        _myhttpWebResponse.Close()
                        _myhttpWebResponse = Nothing
                        _myhttpWebRequest = Nothing
                    Catch ex As Exception
                    End Try

                Catch ex As Exception
                    Continue For
                End Try
                Dim _finfile As Int64
                ' The whole file is read just to get its byte count. A missing file counts as 0
                ' bytes.
                If IO.File.Exists(savePath) Then
                    _finfile = IO.File.ReadAllBytes(savePath).Length
                Else
                    _finfile = 0
                End If
                ' A local file with the same byte length as the remote one is not fetched again.
                ' Such files are still added to the lists here.
                If _finfile = _rfilesize Then
                    PrgDisplayFilejk.Add(arow.Name.ToString)
                    PrgDisplayTimejk.Add(arow.Value.ToString)
                    Continue For
                End If
                Dim client As New Net.WebClient
                Dim dlDone As Boolean = False
                Dim dlFailed As Boolean = False
                AddHandler client.DownloadFileCompleted, Sub(s As Object, ev As System.ComponentModel.AsyncCompletedEventArgs)
                                                             dlFailed = ev.Cancelled OrElse ev.Error IsNot Nothing
                                                             dlDone = True
                                                         End Sub
                client.DownloadFileAsync(url, savePath)
                ' Waiting for dlDone as well as IsBusy ensures the completion handler has set
                ' dlFailed before it is read below.
                While client.IsBusy OrElse Not dlDone
                    Application.DoEvents()
                End While
                ' A cancelled or failed download leaves this image out of both lists.
                If dlFailed Then
                    client.Dispose()
                    Continue For
                End If
                PrgDisplayFilejk.Add(arow.Name.ToString)
                PrgDisplayTimejk.Add(arow.Value.ToString)
                client.Dispose()
            Catch ex As Exception
            End Try
        Next
    End Sub
    ''' <summary>
    ''' Offline counterpart of DownloadFileCallBack2: clears both lists, then adds each index
    ''' element whose file exists in Operation\PrgImage, with no network access. A missing index
    ''' file leaves the lists empty.
    ''' </summary>
    Private Sub DownloadFileCallBack()
        Dim _xdocument As System.Xml.Linq.XDocument = Nothing
        Dim objDoc As System.Xml.Linq.XDocument = Nothing
        PrgDisplayFilejk.Clear()
        PrgDisplayTimejk.Clear()
        Try
            If Not IO.File.Exists(My.Application.Info.DirectoryPath & "\Operation\PrgImage\CustomImage.xml") Then
                Return
            End If
            _xdocument = System.Xml.Linq.XDocument.Load(My.Application.Info.DirectoryPath & "\Operation\PrgImage\CustomImage.xml")


        Catch ex2 As Exception
            If _xdocument Is Nothing Then
                Exit Sub
            End If
        End Try
        Try
            Dim query = From updater In _xdocument.Descendants()
                        Select updater
            For Each arow As System.Xml.Linq.XElement In query
                If arow.Name.ToString.ToLower = "CustomImage".ToLower Then
                    Continue For
                End If
                ' Unlike the download path, namespaced elements are not skipped here; their
                ' qualified name simply fails to match an existing file.
                If IO.File.Exists(My.Application.Info.DirectoryPath & "\Operation\PrgImage\" & arow.Name.ToString) Then
                    PrgDisplayFilejk.Add(arow.Name.ToString)
                    PrgDisplayTimejk.Add(arow.Value.ToString)
                End If
            Next
        Catch ex2 As Exception
        End Try
    End Sub
End Module
