' Two menu functions let the user pick one GST return section from a selection dialog, run the
' matching report into the given grid and return the chosen section name. Each one opens its own
' connection, reads the project type from it, and stores the date range in the module-level P_Dt1
' and P_Dt2 as yyyy/MM/dd text before showing the dialog through JK_LoadCusparty. The choice is
' then read back from the checked row of JK_FrmCusparty.DataGridView1, the form is closed, and a
' chain of name comparisons picks the report routine and the label caption. Captions are built
' from the module-level cdt1 and cdt2, not from the FromDate and ToDate arguments.
Imports System.Drawing.Printing
Imports Microsoft.VisualBasic.PowerPacks
Imports brimeRa.JK_ModCommonForAll

Partial Module pmsMdlGSTReports

    ''' <summary>
    ''' Returns the upper-cased name of the checked option, or an empty string if no row was
    ''' checked. If the dialog reports JK_Close, the function exits early and returns Nothing.
    ''' </summary>
    Public Function MR_GST2(ByVal dg As DataGridView, ByVal lbl As Label, ByVal FromDate As Date, ByVal ToDate As Date) As String
        ' Any runtime error closes the connection and is raised to the caller, so a failed step
        ' is not reported as a finished report.
        On Error GoTo ReportFailed
        Dim SqlStr As String, TodayDateStr As String
        Dim MKibi As Double
        Dim MRepName As String, MSSQL As String, MFormCaption As String
        Dim Mdocno As String

        Dim cn As New OleDb.OleDbConnection
        pmsOpenConnection(cn)

        Dim ProjectType As String = ""
        ProjectType = MR_PMSPROJECTTYPE(cn)


        P_Dt1 = Format(FromDate, "yyyy\/MM\/dd")
        P_Dt2 = Format(ToDate, "yyyy\/MM\/dd")

        MKibi = 570
        Dim RepName As String = ""
        Dim I As Integer = 0
        Dim GrandAmt As Long = 0
        Dim RowCnt As Integer = 0

        Dim aQry As New OleDb.OleDbDataAdapter

        ' The options after the prefix are comma separated. Each one must match a branch below
        ' exactly in upper case, numbered prefix included, or selecting it runs no report.
        MSSQL = "|SL|B2B,B2BUR,CDNR,CDNUR,HSNSUM,(3)INWARD SUPPLY(B2B),(13)HSN SUMMARY,(4)REVERSE CHARGE BASIS,(7)COMPOSITION TAXABLE PERSON,(10)STATEMENT OF ADVANCES PAID/ADJUSTED"
        MFormCaption = "Select"
        Mdocno = "1000"
        MRepName = "1"
        JK_LoadCusparty(MSSQL, 1, MFormCaption, Mdocno, MRepName, 2, cn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)

        ' Cancelling the dialog closes the connection before leaving, so no report runs and no
        ' caption changes.
        If JK_FrmCusparty.JK_Close = True Then
            cn.Close()
            Exit Function
        End If
        ' Every row is scanned with no early exit, so if several rows are checked the last checked
        ' one wins.
        For I = 0 To JK_FrmCusparty.DataGridView1.Rows.Count - 1
            If JK_FrmCusparty.DataGridView1.Rows(I).Cells(0).Value = True Then
                RepName = UCase(JK_FrmCusparty.DataGridView1.Rows(I).Cells(1).Value)
            End If
        Next
        JK_FrmCusparty.Close()

        ' Only ProjectType is passed on from this function's setup, so the report routines take
        ' their dates from the shared module state set above.
        If RepName = "B2B" Then
            'CALLING MR_PGST2 BY PASSING VARIABLE (TASK)
            MR_PGST2(dg, ProjectType, 0, 0, 0, Nothing, False)
            lbl.Text = "Report: GSTR-2 > SUMMARY OF SUPPLIES FROM REGISTERED SUPPLIERS B2B [" & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy") & "]"
        ElseIf RepName = "B2BUR" Then
            MR_PURGST2(dg, ProjectType, 0, 0, 0, Nothing, False)
            lbl.Text = "Report: GSTR-2 > SUMMARY OF SUPPLIES FROM UNREGISTERED SUPPLIERS B2BUR [" & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy") & "]"
        ElseIf RepName = "CDNR" Then
            MR_PRGST4(dg, Nothing, False)
            lbl.Text = "Report: GSTR-2 > CREDIT/DEBIT NOTES/REFUND VOUCHERS ISSUED BY THE REGISTERED SUPPLIER [" & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy") & "]"
        ElseIf RepName = "CDNUR" Then
            dorlelioMdlGSTReports.MR_PURGST4(dg, Nothing, False)
            lbl.Text = "Report: GSTR-2 > CREDIT/DEBIT NOTES/REFUND VOUCHERS ISSUED BY THE UNREGISTERED SUPPLIER [" & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy") & "]"
        ElseIf RepName = "HSNSUM" Then
            MR_HSNSUMMARYGSTR2(dg, 0, 0, 0)
            lbl.Text = "Report: GSTR-2 > HSN WISE SUMMARY OF GOODS/SERVICES RECEIVED  [" & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy") & "]"
        ElseIf RepName = "(3)INWARD SUPPLY(B2B)" Then
            MR_INSUPPLY(dg, 0)
            lbl.Text = "Report: GSTR-2 > INWARD SUPPLY [" & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy") & "]"
        ElseIf RepName = "(13)HSN SUMMARY" Then
            MR_HSNSUMMARYIN(dg, 0)
            lbl.Text = "Report: GSTR-2 > HSN SUMMARY [" & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy") & "]"
        ElseIf RepName = "(4)REVERSE CHARGE BASIS" Then
            MR_RCM(dg, 1)
            lbl.Text = "Report: GSTR-2 > SELF INVOICE MECHANISM [" & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy") & "]"
        ElseIf RepName = "(7)COMPOSITION TAXABLE PERSON" Then
            MR_INTERINTRAGST2(dg, 0)
            lbl.Text = "Report: GSTR-2 > COMPOSITION TAXABLE PERSON REPORT [" & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy") & "]"
        ElseIf RepName = "(10)STATEMENT OF ADVANCES PAID/ADJUSTED" Then
            MR_ADVANCE(dg, 1)
            lbl.Text = "Report: GSTR-2 > ADVANCES PAID/ADJUSTED REPORT [" & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy") & "]"
        End If


        ' The connection is closed only after the report routine returns, so the routines can use
        ' it while they run.
        cn.Close()

        ' Assigning Nothing to the Double, Integer and Long locals sets them to zero. RepName is
        ' left alone so it can still be returned.
        MKibi = Nothing
        MSSQL = Nothing : MFormCaption = Nothing
        Mdocno = Nothing
        MRepName = Nothing
        ProjectType = Nothing
        I = Nothing : GrandAmt = Nothing : RowCnt = Nothing
        Return RepName
' Only reached through the On Error jump, because the normal path returns just above.
ReportFailed:
        ' The original exception is captured before cn.Close runs, so the caller gets the first
        ' failure and not a later one.
        Dim FailErr As Exception = Err.GetException()
        cn.Close()
        Throw FailErr
    End Function
    ' -- GSTR3
    Public Function MR_GST3(ByVal dg As DataGridView, ByVal lbl As Label, ByVal FromDate As Date, ByVal ToDate As Date) As String
        ' Unlike MR_GST2, a runtime error here is skipped and execution goes on with the next
        ' statement. A failed step can therefore still close the connection and return the chosen
        ' name.
        On Error Resume Next
        Dim SqlStr As String, TodayDateStr As String
        Dim MKibi As Double
        Dim MRepName As String, MSSQL As String, MFormCaption As String
        Dim Mdocno As String

        Dim cn As New OleDb.OleDbConnection
        pmsOpenConnection(cn)

        Dim ProjectType As String = ""
        ProjectType = MR_PMSPROJECTTYPE(cn)


        P_Dt1 = Format(FromDate, "yyyy\/MM\/dd")
        P_Dt2 = Format(ToDate, "yyyy\/MM\/dd")

        MKibi = 570
        Dim RepName As String = ""
        Dim I As Integer = 0
        Dim GrandAmt As Long = 0
        Dim RowCnt As Integer = 0

        Dim aQry As New OleDb.OleDbDataAdapter

        ' Only two options are offered. Each must equal a branch below after UCase.
        MSSQL = "|SL|IN/OUT SUMMARY,RCM APPLICABILITY"
        MFormCaption = "Select"
        Mdocno = "1000"
        MRepName = "1"
        JK_LoadCusparty(MSSQL, 1, MFormCaption, Mdocno, MRepName, 2, cn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)

        If JK_FrmCusparty.JK_Close = True Then
            cn.Close()
            Exit Function
        End If
        ' As in MR_GST2, the last checked row decides the report, and no checked row leaves
        ' RepName empty.
        For I = 0 To JK_FrmCusparty.DataGridView1.Rows.Count - 1
            If JK_FrmCusparty.DataGridView1.Rows(I).Cells(0).Value = True Then
                RepName = UCase(JK_FrmCusparty.DataGridView1.Rows(I).Cells(1).Value)
            End If
        Next
        JK_FrmCusparty.Close()
        If RepName = "IN/OUT SUMMARY" Then
            MR_INOUTSUMMARY(dg, ProjectType)
            lbl.Text = "Report: GSTR- > INPUT/OUTPUT SUMMARY FROM [" & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy") & "]"
        ElseIf RepName = "RCM APPLICABILITY" Then
            ' The label is passed to MR_RCMAPP and no caption is set here. The other branch sets
            ' its caption itself.
            MR_RCMAPP(dg, lbl, 0)
        End If
        ' The connection is closed on every path that gets past the dialog, whether or not a
        ' branch matched.
        cn.Close()

        MKibi = Nothing
        MSSQL = Nothing : MFormCaption = Nothing
        Mdocno = Nothing
        MRepName = Nothing
        ProjectType = Nothing
        I = Nothing : GrandAmt = Nothing : RowCnt = Nothing
        Return RepName
    End Function
End Module
