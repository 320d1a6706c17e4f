Imports System.Data.OleDb

Partial Module mdlGSTR
    ''' <summary>
    ''' GSTR-2 Data Preparation (All / Invoices / Credit-Debit Note / Reverse Tax Input / Advance
    ''' Tax Receipt). The menu item's Tag is the TP that frmGSTNew.dorlelioGSTR2 prepares (ALL,
    ''' INVOICES, DEBITCREDIT, RTI, AT); btnCRReport is tagged GSTR2 so it prints GSTR2.rpt.
    ''' </summary>
    Public Sub GSTR2_All(ByVal frm As Object, ByVal text As String, ByVal tag As Object)
        On Error Resume Next
        frm.lblProcess.Text = "Prepairing GSTR-2 [" & text & "] Data...."
        Application.DoEvents()
        frm.lblSheetName.Text = text

        frm.dorlelioGSTR2(frm, CStr(tag), 1)

        frm.lblGSTR.Text = "GSTR-2 (" & text & ") " & "[" & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy") & "]"
        frm.lblProcess.Text = ""
        frm.btnCRReport.Enabled = True
        frm.btnSync.Enabled = True
        frm.btnCRReport.Tag = "GSTR2"
        frm.btnSync.Tag = "GSTR2"
    End Sub

    ''' <summary>
    ''' GSTR-2 Window Reports: the date dialog, then the MR_GST2 report list into frm.dg.
    ''' </summary>
    Public Sub GSTR2_WindowReports(ByVal frm As Object)
        On Error Resume Next
        frm.btnCRReport.Enabled = False
        frm.btnSync.Enabled = False
        frm.btnCRReport.Tag = ""
        frm.btnSync.Tag = ""
        frm.lblProcess.Text = "Preparing GSTR-2 Reports...."
        Application.DoEvents()

        Dim cflg As Boolean = False
        Sk_CallDateDialog(cflg)
        If cflg = True Then
            frm.lblProcess.Text = ""
            Exit Sub
        End If
        P_Dt1 = Format(cdt1, "yyyy\/MM\/dd")
        P_Dt2 = Format(cdt2, "yyyy\/MM\/dd")

        Dim RepName As String = MR_GST2(frm.dg, frm.lblGSTR, cdt1, cdt2)
        If RepName <> "" Then frm.lblSheetName.Text = RepName
        frm.lblProcess.Text = ""
    End Sub
End Module
