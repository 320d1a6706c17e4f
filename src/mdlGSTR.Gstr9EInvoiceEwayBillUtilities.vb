' Three entry points prepare GST exports for a late-bound form. That form must expose btnCRReport,
' btnSync, lblProcess, dg and lblGSTR. Each one disables and clears the report and sync buttons,
' shows a progress message, opens an OleDb connection and checks three tax-account tables. It then
' asks for a period through Sk_CallDateDialog and passes the form's grid and label, with the
' dates, to a report routine in another module. The dialog fills the shared cdt1/cdt2, which are
' copied to P_Dt1/P_Dt2 as text and to local DateTimes before that call.
Imports System.Data.OleDb
Partial Module mdlGSTR
    ''' <summary>
    ''' Exports GSTR-9 data and picks between the older generator and the v1_2 generator.
    ''' </summary>
    Public Sub GSTR9_GenerateExcelForOfflineUtility(ByVal frm As Object)
        frm.btnCRReport.Enabled = False
        '************ added on 29.12.2018 
        frm.btnSync.Enabled = False
        '************ added on 29.12.2018 
        frm.btnCRReport.Tag = ""
        '************ added on 29.12.2018 
        frm.btnSync.Tag = ""
        '************ added on 29.12.2018 
        frm.lblProcess.Text = "Preparing/Exporting GSTR-9  Sheet In Excel Format...."

        ' Lets the form repaint the progress message before the slower table checks and dialogs
        ' run.
        Application.DoEvents()
        Dim SDT As DateTime = Nothing
        Dim EDT As DateTime = Nothing
        Dim cn As New OleDbConnection
        dorlelioOpenConnection(cn)

        ''''''''''''''''''''''''''added on 04072021
        Dim ChkTable As Boolean
        Dim ST_Sale As Integer = 0
        Dim ST_Tout As Integer = 0
        Dim ST_Credit As Integer = 0
        Dim STTRANS As Integer = 0

        ' A flag is set to 1 for each table whose check returns False.
        ChkTable = MR_DORLELIOCheckTable("Sale_TaxAc", cn.ConnectionString.ToString(), True)
        If ChkTable = False Then ST_Sale = 1
        ChkTable = MR_DORLELIOCheckTable("Tout_TaxAc", cn.ConnectionString.ToString(), True)
        If ChkTable = False Then ST_Tout = 1
        ChkTable = MR_DORLELIOCheckTable("Credit_TaxAc", cn.ConnectionString.ToString(), True)
        If ChkTable = False Then ST_Credit = 1

        ' STTRANS is 1 only when all three checks returned False, and then no style prompt
        ' appears. Otherwise the popup's result becomes STTRANS.
        If ST_Sale = 1 And ST_Tout = 1 And ST_Credit = 1 Then STTRANS = 1
        If STTRANS <> 1 Then
            STTRANS = AS_LoadPopUp_081011(AS_enmPopUpOption.OptionNew, "GST REPORT", "GST REPORT STYLE", "&Old GSTR-9", "&New GSTR-9", True, True, 1, True, 0)
        End If
        ''''''''''''''''''''''''''added on 04072021

        Dim MR_RetValdate As Boolean = False
        ' A True result ends the routine before anything is exported, leaving the progress message
        ' on screen.
        Sk_CallDateDialog(MR_RetValdate)
        If MR_RetValdate = True Then Exit Sub
        ' The escaped slash keeps a literal "/" whatever the culture's date separator is, so 1
        ' April 2021 becomes "2021/04/01".
        P_Dt1 = Format(cdt1, "yyyy\/MM\/dd")
        P_Dt2 = Format(cdt2, "yyyy\/MM\/dd")

        SDT = cdt1
        EDT = cdt2
        ' Only the value 2 routes to MR_ExcelForGSTR9v1_2, which also receives STTRANS. Any other
        ' value, including 1, uses MR_GenerateExcelForGSTR9.
        If STTRANS = 2 Then
            Call pmsMdlGSTReports.MR_ExcelForGSTR9v1_2(frm, frm.dg, frm.lblGSTR, SDT, EDT, STTRANS)
        Else
            pmsMdlGSTReports.MR_GenerateExcelForGSTR9(frm.dg, frm.lblGSTR, SDT, EDT)
        End If
        frm.lblProcess.Text = ""
    End Sub

    ''' <summary>
    ''' Exports Form B of the e-invoicing system for a chosen period, refusing start dates before
    ''' the cutoff.
    ''' </summary>
    Public Sub MRV_EInvoicingSystemFormB(ByVal frm As Object)
        'On Error Resume Next
        frm.btnCRReport.Enabled = False
        '************ added on 29.12.2018 
        frm.btnSync.Enabled = False
        '************ added on 29.12.2018 
        frm.btnCRReport.Tag = ""
        '************ added on 29.12.2018 
        frm.btnSync.Tag = ""
        '************ added on 29.12.2018 
        frm.lblProcess.Text = "Preparing/Exporting Form B Of E-Invoicing System In Excel Format...."
        Application.DoEvents()

        Dim SDT As DateTime = Nothing
        Dim EDT As DateTime = Nothing
        Dim cn As New OleDbConnection
        dorlelioOpenConnection(cn)


        Dim ChkTable As Boolean
        Dim ST_Sale As Integer = 0
        Dim ST_Tout As Integer = 0
        Dim ST_Credit As Integer = 0
        Dim STTRANS As Integer = 0

        ChkTable = MR_DORLELIOCheckTable("Sale_TaxAc", cn.ConnectionString.ToString(), True)
        If ChkTable = False Then ST_Sale = 1
        ChkTable = MR_DORLELIOCheckTable("Tout_TaxAc", cn.ConnectionString.ToString(), True)
        If ChkTable = False Then ST_Tout = 1
        ChkTable = MR_DORLELIOCheckTable("Credit_TaxAc", cn.ConnectionString.ToString(), True)
        If ChkTable = False Then ST_Credit = 1

        If ST_Sale = 1 And ST_Tout = 1 And ST_Credit = 1 Then STTRANS = 1

' Re-entry point for the date dialog when the user accepts the prompt about a too-early start
' date.
ReDate:
        Dim MR_RetVal As Boolean = False
        Sk_CallDateDialog(MR_RetVal)
        If MR_RetVal = True Then Exit Sub
        P_Dt1 = Format(cdt1, "yyyy\/MM\/dd")
        P_Dt2 = Format(cdt2, "yyyy\/MM\/dd")

        SDT = cdt1
        EDT = cdt2
        ' The string literal is converted to a date using the current culture's date order. Under
        ' day-first settings, a start of 15/09/2020 is earlier than 1 October 2020 and raises the
        ' prompt.
        If SDT < "01/10/2020" Then
            Dim Ans As Object
            Dim msg As String = ""
            msg = Space(3) & "E-INVOICE IS APPLICABLE FROM '01/10/2020'." & vbCrLf & Space(3) & "DATE PERIOD BEFORE '01/10/2020' IS INVLAID." & vbCrLf & Space(3) & "WANT TO RE-ENTER CORRECT DATE? PRESS OK."
            Ans = ShowCustomeMsgBoxJK(msg, "&OK,&Exit", "E-INVOICING SYSTEM", " ", "1", enmMsgBoxStyle.MsgWarning, 30, Nothing, Nothing, Nothing)
            ' A result of 1 (OK) reopens the date dialog. Any other answer clears the progress
            ' message and leaves without exporting.
            If Ans = 1 Then
                GoTo ReDate
            Else
                frm.lblProcess.Text = ""
                Exit Sub
            End If
        End If

        Dim FontJK1 As Font = New Font("Consolas", 15, FontStyle.Regular)
        Dim TxtStyleJK1 As New TextStylejk
        Dim FontJK2 As Font = New Font("Consolas", 13, FontStyle.Bold)
        Dim TxtStyleJK2 As New TextStylejk
        Dim FontJK3 As Font = New Font("Consolas", 12, FontStyle.Regular)
        Dim TxtStyleJK3 As New TextStylejk
        Dim M_STTrans As String = ""
        ' The project-type text is passed on to the Form B routine, and "TMS" sets STTRANS to 2.
        M_STTrans = MR_PMSPROJECTTYPE(cn)
        If M_STTrans = "TMS" Then STTRANS = 2

        ' STTRANS is set to 2 unconditionally, so the Form B routine runs whatever the table
        ' checks found.
        STTRANS = 2

        If STTRANS <> 1 Then
            dorlelioMdlGSTReports.MRV_FormBEInvoiceSystem_20042021(frm, frm.dg, frm.lblGSTR, SDT, EDT, STTRANS, M_STTrans) ''added on 15.04.2021

        End If

        frm.lblProcess.Text = ""
    End Sub
    ''' <summary>
    ''' Prepares e-way bill utility sheets. MRV_RPT chooses which one: 1, 2 or 3. The default 0, or
    ''' any other value, exports nothing.
    ''' </summary>
    Public Sub MRV_EWAYBILLSYSTEM(ByVal frm As Object, Optional ByVal MRV_RPT As Integer = 0)
        'On Error Resume Next
        frm.btnCRReport.Enabled = False
        '************ added on 29.12.2018 
        frm.btnSync.Enabled = False
        '************ added on 29.12.2018 
        frm.btnCRReport.Tag = ""
        '************ added on 29.12.2018 
        frm.btnSync.Tag = ""
        '************ added on 29.12.2018 
        frm.lblProcess.Text = "Preparing/Exporting Utility Sheet Of E-Way Bill System....Plz Wait.."
        Application.DoEvents()

        Dim SDT As DateTime = Nothing
        Dim EDT As DateTime = Nothing
        Dim cn As New OleDbConnection
        dorlelioOpenConnection(cn)


        Dim ChkTable As Boolean
        Dim ST_Sale As Integer = 0
        Dim ST_Tout As Integer = 0
        Dim ST_Credit As Integer = 0
        Dim STTRANS As Integer = 0

        ChkTable = MR_DORLELIOCheckTable("Sale_TaxAc", cn.ConnectionString.ToString(), True)
        If ChkTable = False Then ST_Sale = 1
        ChkTable = MR_DORLELIOCheckTable("Tout_TaxAc", cn.ConnectionString.ToString(), True)
        If ChkTable = False Then ST_Tout = 1
        ChkTable = MR_DORLELIOCheckTable("Credit_TaxAc", cn.ConnectionString.ToString(), True)
        If ChkTable = False Then ST_Credit = 1

        If ST_Sale = 1 And ST_Tout = 1 And ST_Credit = 1 Then STTRANS = 1

        Dim MR_RetVal As Boolean = False
        Sk_CallDateDialog(MR_RetVal)
        If MR_RetVal = True Then Exit Sub
        P_Dt1 = Format(cdt1, "yyyy\/MM\/dd")
        P_Dt2 = Format(cdt2, "yyyy\/MM\/dd")

        SDT = cdt1
        EDT = cdt2

        '****************Added on 19.05.2021
        Dim M_SqlStr$ = "", M_FldName$ = "", M_FldLength$ = "", M_FldVisible$ = ""
        Dim mcollcustparty As String = ""

        ' Clears rows left from an earlier use before the pick list is reloaded.
        JK_FrmCusparty.DataGridView1.Rows.Clear()


        ' The name string carries the choices shown in the pick list. JK_LoadCusparty fills
        ' JK_FrmCusparty's grid with them.
        M_FldName$ = "All,|SL|Register Wise,UnRegister Wise"
        M_SqlStr$ = "SELECT TYPE"
        M_FldLength$ = "1000,1"

        M_FldVisible$ = "1,1"
        mcollcustparty = ""

        JK_LoadCusparty(M_FldName$, 2, M_SqlStr$, M_FldLength$, M_FldVisible$, 2, cn)
        ' If the pick list was closed without a choice, the routine exits before exporting.
        If JK_FrmCusparty.JK_Close Then
            Exit Sub
        End If
        ' Keeps column 1 of the last ticked row. If rows 0 and 2 are both ticked, row 2's value
        ' wins. If none is ticked, the value stays an empty string.
        For M_I% = 0 To JK_FrmCusparty.DataGridView1.Rows.Count - 1
            If JK_FrmCusparty.DataGridView1.Rows(M_I%).Cells.Item(0).Value = True Then
                mcollcustparty = JK_FrmCusparty.DataGridView1.Rows(M_I%).Cells.Item(1).Value
            End If
        Next

        Dim FontJK1 As Font = New Font("Consolas", 15, FontStyle.Regular)
        Dim TxtStyleJK1 As New TextStylejk
        Dim FontJK2 As Font = New Font("Consolas", 13, FontStyle.Bold)
        Dim TxtStyleJK2 As New TextStylejk
        Dim FontJK3 As Font = New Font("Consolas", 12, FontStyle.Regular)
        Dim TxtStyleJK3 As New TextStylejk
        Dim M_STTrans As String = ""
        M_STTrans = MR_PMSPROJECTTYPE(cn)
        If M_STTrans = "TMS" Then STTRANS = 2

        ' As in the Form B routine, STTRANS is forced to 2, so the dispatch below always runs.
        STTRANS = 2

        If STTRANS <> 1 Then

            ' Only the first utility receives the pick-list choice; the other two get the period
            ' and project type alone.
            If MRV_RPT = 1 Then
                dorlelioMdlGSTReports.MRV_EWBPREPERATIONUTILITY_04052021(frm, frm.dg, frm.lblGSTR, SDT, EDT, STTRANS, M_STTrans, mcollcustparty)
            ElseIf MRV_RPT = 2 Then
                dorlelioMdlGSTReports.MRV_CEWBPREPERATIONUTILITY_06052021(frm, frm.dg, frm.lblGSTR, SDT, EDT, STTRANS, M_STTrans)
            ElseIf MRV_RPT = 3 Then
                dorlelioMdlGSTReports.MRV_MASTERPREPERATIONUTILITY_13052021(frm, frm.dg, frm.lblGSTR, SDT, EDT, STTRANS, M_STTrans)
            End If
        End If

        ' Reached only on the normal path. The early exits leave the progress message showing.
        frm.lblProcess.Text = ""
    End Sub
End Module
