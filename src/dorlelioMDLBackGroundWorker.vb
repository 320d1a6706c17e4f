''' <summary>
''' Shows internet connectivity on a status-bar label without blocking the UI. The public entry
''' point stores the label, shows a searching message and starts the shared worker. The worker runs
''' the check off the UI thread, and the completion handler writes the outcome text and icon onto
''' the stored label.
''' </summary>
Module dorlelioMDLBackGroundWorker
    Private dorlelioOBJInternetConnection As ToolStripStatusLabel

    Private WithEvents dorlelioBGMDIInternetConnection As New System.ComponentModel.BackgroundWorker

    Public Sub dorlelioMDIInterNetConnection(ByVal obj As ToolStripStatusLabel)
        dorlelioOBJInternetConnection = obj
        dorlelioOBJInternetConnection.Text = "Internet Connection searching..."
        ' RunWorkerAsync throws if the previous check is still running, so calls must not overlap.
        dorlelioBGMDIInternetConnection.RunWorkerAsync()
    End Sub
    Private Sub dorlelioBGMDIInternetConnection_DoWork(ByVal sender As Object, ByVal e As ComponentModel.DoWorkEventArgs) Handles dorlelioBGMDIInternetConnection.DoWork
        Dim dorlelioOBJClsGST As New clsGST
        ' The result reaches the completion handler through e.Result.
        e.Result = dorlelioOBJClsGST.dorlelioCheckInternetConnection()
    End Sub

    Private Sub dorlelioBGMDIInternetConnection_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles dorlelioBGMDIInternetConnection.RunWorkerCompleted


        If dorlelioBGMDIInternetConnection.IsBusy <> True Then
            ' Any result other than False counts as connected.
            If e.Result = False Then
                dorlelioOBJInternetConnection.Text = "Internet disconnected"
                dorlelioOBJInternetConnection.Image = My.Resources.inetno
            Else
                dorlelioOBJInternetConnection.Text = "Internet Connected"
                dorlelioOBJInternetConnection.Image = My.Resources.inet
            End If
        End If
    End Sub
End Module
