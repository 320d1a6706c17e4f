Module JK_ModCommonForAll
    ''' <summary>
    ''' The period picked in the date dialog. Callers read them after Sk_CallDateDialog returns
    ''' without a cancel.
    ''' </summary>
    Public cdt1 As Date
    Public cdt2 As Date
    ''' <summary>
    ''' The same period as text for the #...# literals of the queries. Sk_CallDateDialog sets them
    ''' as "yyyy/MM/dd"; callers that need another order format cdt1 and cdt2 again.
    ''' </summary>
    Public P_Dt1 As String = ""
    Public P_Dt2 As String = ""

    ''' <summary>
    ''' Shows the period dialog. OK stores the dates in cdt1/cdt2 (and P_Dt1/P_Dt2) and sets
    ''' cancelled False; Cancel, Esc or closing the window sets cancelled True and leaves the
    ''' period as it was.
    ''' </summary>
    Public Sub Sk_CallDateDialog(ByRef cancelled As Boolean)
        Dim frmDate As New Sk_FrmDateDialog
        ' Until a period has been picked once, the dialog offers the current month.
        If cdt1 = Date.MinValue Then
            frmDate.dtpFrom.Value = DateSerial(Today.Year, Today.Month, 1)
            frmDate.dtpTo.Value = DateSerial(Today.Year, Today.Month, 1).AddMonths(1).AddDays(-1)
        Else
            frmDate.dtpFrom.Value = cdt1
            frmDate.dtpTo.Value = cdt2
        End If
        If frmDate.ShowDialog() = DialogResult.OK Then
            cdt1 = frmDate.dtpFrom.Value.Date
            cdt2 = frmDate.dtpTo.Value.Date
            P_Dt1 = Format(cdt1, "yyyy\/MM\/dd")
            P_Dt2 = Format(cdt2, "yyyy\/MM\/dd")
            cancelled = False
        Else
            cancelled = True
        End If
        frmDate.Dispose()
    End Sub
End Module

''' <summary>
''' The period dialog of Sk_CallDateDialog: From and To dates, OK and Cancel (Esc).
''' </summary>
Public Class Sk_FrmDateDialog
    Inherits Form

    Friend WithEvents lblFrom As New Label
    Friend WithEvents lblTo As New Label
    Friend WithEvents dtpFrom As New DateTimePicker
    Friend WithEvents dtpTo As New DateTimePicker
    Friend WithEvents btnOK As New Button
    Friend WithEvents btnCancel As New Button

    Public Sub New()
        Me.Name = "Sk_FrmDateDialog"
        lblFrom.Name = "lblFrom"
        lblTo.Name = "lblTo"
        dtpFrom.Name = "dtpFrom"
        dtpTo.Name = "dtpTo"
        btnOK.Name = "btnOK"
        btnCancel.Name = "btnCancel"
        Me.Text = "Select Period"
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.ClientSize = New Size(300, 130)
        Me.KeyPreview = True

        lblFrom.Text = "&From Date"
        lblFrom.SetBounds(15, 18, 80, 20)
        dtpFrom.Format = DateTimePickerFormat.Custom
        dtpFrom.CustomFormat = "dd/MM/yyyy"
        dtpFrom.SetBounds(100, 15, 180, 22)

        lblTo.Text = "&To Date"
        lblTo.SetBounds(15, 53, 80, 20)
        dtpTo.Format = DateTimePickerFormat.Custom
        dtpTo.CustomFormat = "dd/MM/yyyy"
        dtpTo.SetBounds(100, 50, 180, 22)

        btnOK.Text = "&OK"
        btnOK.DialogResult = DialogResult.OK
        btnOK.SetBounds(100, 90, 85, 28)
        btnCancel.Text = "&Cancel"
        btnCancel.DialogResult = DialogResult.Cancel
        btnCancel.SetBounds(195, 90, 85, 28)

        Me.Controls.AddRange(New Control() {lblFrom, dtpFrom, lblTo, dtpTo, btnOK, btnCancel})
        Me.AcceptButton = btnOK
        Me.CancelButton = btnCancel
    End Sub
End Class
