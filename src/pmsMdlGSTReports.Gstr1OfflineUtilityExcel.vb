' Builds a GSTR-1 offline-utility Excel workbook: it makes sure the template sits in the OPERATION
' folder, copies it to a new file under OPERATION\GSTUPDATE, and opens that copy in a hidden Excel
' instance. A picker dialog collects credit-note and exempt/nil/non-GST options into local flags,
' and for PMS a validation report may run first. Each return section is then built by a report
' routine into the grid dg, and asCopyToExcelMultiSheet writes that grid to its sheet. With defval
' 2, which TMS always uses, the _MAIN routines and the shared gsthsn dataset are used, and the
' user can cancel from the progress bar between sections. Control moves through the labels
' hsnvalidation, 1, L2 and 3, so statement order alone does not give the run order. Completed runs
' end at label 3; early exits go through MR_QuitExcel or dmEndGstRun.
Imports System.Data.OleDb
Imports System.IO
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports brimeRa.JK_ModSendMultiMail
Imports brimeRa.ComboBox
Imports Newtonsoft.Json
Imports System.IO.Compression


Partial Module pmsMdlGSTReports

    ''' <summary>
    ''' The result is an Object. A run that reaches label 3 returns "". Opening the GST settings
    ''' form returns False. Ending the run at validation returns 0. Cancel at the no-error prompt,
    ''' or any Exit Function, returns Nothing. Because frm1 is typed Object, its SplitContainer1 is
    ''' resolved late, at run time.
    ''' </summary>
    Function dmGenerateExcelForOfflineItility(ByVal frm1 As Object, dg As DataGridView, lbl As Label, FromDate As Date, ToDate As Date, Optional defval As Integer = 1, Optional ByVal prjname As String = "PMS", Optional ByVal FastE As Boolean = False)

        ' Every runtime error jumps to err_er, which logs it and resumes at the statement after
        ' the one that failed, so a failing step is skipped rather than ending the run.
        On Error GoTo err_er
        Dim excelApplication As Microsoft.Office.Interop.Excel.Application
        Dim s1 As String
        Dim k As DialogResult = Nothing
        ' Fast and gsthsn live outside this function; clearing gsthsn first keeps tables from an
        ' earlier run out of the sheets that are given gsthsn below.
        Fast = FastE
        gsthsn.Tables.Clear()

        ' A template already under OPERATION skips every check below; otherwise the loose files in
        ' the startup folder decide what happens.
        If Not System.IO.File.Exists(Application.StartupPath & "\OPERATION\GSTR1_Excel_Workbook_Template_V1.9.xlsx") Then
            If Not System.IO.File.Exists(Application.StartupPath & "\pmsGSTR1_Excel_Workbook_Template-V1.1.xlsx") And
             Not System.IO.File.Exists(Application.StartupPath & "\pmsGSTR1_Excel_Workbook_Template-V1.4.xlsx") And
                  Not System.IO.File.Exists(Application.StartupPath & "\pmsGSTR1_Excel_Workbook_Template-V1.5.xlsx") And
                Not System.IO.File.Exists(Application.StartupPath & "\GSTR1_Excel_Workbook_Template_V1.5.xlsx") And
                Not System.IO.File.Exists(Application.StartupPath & "\GSTR1_Excel_Workbook_Template_V1.8.xlsx") And
                      Not System.IO.File.Exists(Application.StartupPath & "\GSTR1_Excel_Workbook_Template_V1.9.xlsx") Then
                ' Reached only when none of the six listed template files exists in the startup
                ' folder.
                MessageBox.Show("FILE: GSTR1_Excel_Workbook_Template_V1.9.xlsx Not Exist in PMS." & vbCrLf &
                              "Please copy this file under folder:-" & Application.StartupPath)
                Exit Function
            ElseIf (System.IO.File.Exists(Application.StartupPath & "\pmsGSTR1_Excel_Workbook_Template-V1.1.xlsx") Or
                     System.IO.File.Exists(Application.StartupPath & "\pmsGSTR1_Excel_Workbook_Template-V1.4.xlsx") Or
                  System.IO.File.Exists(Application.StartupPath & "\pmsGSTR1_Excel_Workbook_Template-V1.5.xlsx")) And
                Not System.IO.File.Exists(Application.StartupPath & "\GSTR1_Excel_Workbook_Template_V1.5.xlsx") And
                Not System.IO.File.Exists(Application.StartupPath & "\GSTR1_Excel_Workbook_Template_V1.8.xlsx") Then
                ' Any of the pms-prefixed V1.1, V1.4 or V1.5 files, with neither V1.5 nor V1.8
                ' present, lands here even when V1.9 is also in the startup folder.
                MessageBox.Show(" You have older Version of Excel " & vbCrLf & "FILE: GSTR1_Excel_Workbook_Template_V1.5.xlsx Not Exist in PMS." & vbCrLf &
                              "Please copy this file under folder:-" & Application.StartupPath)
                Exit Function

            Else
                ' Passing the older-version test still requires V1.9 itself; a folder holding only
                ' V1.5 or V1.8 stops here.
                If Not System.IO.File.Exists(Application.StartupPath & "\GSTR1_Excel_Workbook_Template_V1.9.xlsx") Then
                    MessageBox.Show("FILE: GSTR1_Excel_Workbook_Template_V1.9.xlsx Not Exist in PMS." & vbCrLf &
                              "Please copy this file under folder:-" & Application.StartupPath)
                    Exit Function
                End If
                ' CreateDirectory does nothing when the folder exists, so the move target is
                ' always valid.
                System.IO.Directory.CreateDirectory(Application.StartupPath & "\OPERATION")
                System.IO.File.Move(Application.StartupPath & "\GSTR1_Excel_Workbook_Template_V1.9.xlsx", Application.StartupPath & "\OPERATION\GSTR1_Excel_Workbook_Template_V1.9.xlsx")
            End If
        End If
        If Not IO.Directory.Exists(Application.StartupPath & "\OPERATION\GSTUPDATE") Then
            IO.Directory.CreateDirectory(Application.StartupPath & "\OPERATION\GSTUPDATE")
        End If


        ' The name uses cdt2, not FromDate or ToDate, plus the time in 24-hour form. For example,
        ' 02:07:09 becomes "020709" and 2:07:09 PM "140709". A name that repeats is caught by the
        ' replace prompt below.
        s1 = Application.StartupPath & "\OPERATION\GSTUPDATE\" & LTrim(RTrim("Multi_Section_Sheet" & Format(cdt2, "ddMMMyy") & TimeOfDay.ToString("HH:mm:ss").Replace(":", ""))) & ".xlsx"

        ' The backslash escapes the slash so the separator is "/" whatever the culture's date
        ' separator is; month 4, day 5 gives "yyyy/04/05" with the year in front.
        P_Dt1 = Format(FromDate, "yyyy\/MM\/dd")
        P_Dt2 = Format(ToDate, "yyyy\/MM\/dd")


        ' Excel is created late-bound; the early exits below hand this instance to MR_QuitExcel or
        ' dmEndGstRun.
        excelApplication = CreateObject("Excel.Application")

        Dim x As DialogResult
        If File.Exists(s1) Then
            x = MessageBox.Show("GST Returns:- Multi Section Excel File Already Exist." & vbCrLf & "Do you want to replace?", "PMS", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation)
            If x = Windows.Forms.DialogResult.No Then
                MR_QuitExcel(excelApplication)
                Exit Function
            End If
        End If
        ' The overwrite flag True is what lets a confirmed replace succeed, and the run always
        ' writes into a fresh copy, never into the template itself.
        System.IO.File.Copy(Application.StartupPath & "\OPERATION\GSTR1_Excel_Workbook_Template_V1.9.xlsx", s1, True)

        ' The workbook stays hidden while asCopyToExcelMultiSheet fills its sheets through this
        ' same instance.
        excelApplication.Workbooks.Open(s1)
        excelApplication.Visible = False

        Dim dt2 As New DataTable
        Dim dt_v As New DataTable
        Dim ds1 As New DataSet
        Dim prestr As String

        prestr = ""


        Dim p_MyConn1 As New OleDb.OleDbConnection

        ' This connection serves the PARAMETER2 reads below. It is closed at label 3 or passed to
        ' dmEndGstRun on an early exit.
        pmsOpenConnection(p_MyConn1)

        Dim descP As String
        Dim codeP As String
        Dim titleP As String
        Dim widthP As String
        ' These flags carry the dialog choices into every report routine. Their names do not
        ' follow the dialog labels, so the mapping lies in the row reads below.
        Dim firstblank As Boolean = False
        Dim genRegCreditNo As Boolean = False
        Dim genUnRegCreditNo As Boolean = False
        Dim credit_less_exp_gst As Boolean = False
        Dim credit_less_exp_gst_noncomp As Boolean = False
        Dim credit_less_exp_all_noncomp As Boolean = False
        Dim credit_less_exp_gst_ex As Boolean = False
        Dim credit_less_exp_gst_all As Boolean = False
        Dim credit_less_exp_all_ex As Boolean = False
        Dim credit_less_exp_all_all As Boolean = False
        Dim credit_less_exp_all_summunreg As Boolean = False
        Dim credit_less_exp_all_summreg As Boolean = False
        Dim creditlessregisteredparty As Boolean = False
        Dim dtvalrpt3 As New DataTable
        Dim ssql1 As String = ""
        Dim tmsdatevld As Boolean = False
        Dim chk As Integer = 0
        Dim answer As Integer = 0

        Dim HSNTDS1 As Boolean = False
        Dim hsnwithpan As Boolean = False
        Dim hsnwithoutpan As Boolean = False
        Dim genRegCreditNoTP As Boolean = False
        Dim genUnRegCreditNoTP As Boolean = False
        Dim HSNDECLARATION As Boolean = False
        Dim hsnCESS As Boolean = False
        Dim OnlyADVANCE As Boolean = False
        Dim ExempColumn2 As Boolean = False
        Dim Panvalidationchk As Boolean = False
        Dim MfgGenCN As Boolean = False
        Dim Panvalidationchk1 As Boolean = False
        Panvalidationchk = False
        Dim s As String
        ' The outer test ignores case but the inner tests compare exactly. For example, "tms"
        ' enters this block yet keeps defval as passed. A name other than PMS or TMS skips the
        ' dialogs, and every option stays False.
        If UCase(prjname) = "PMS" Or UCase(prjname) = "TMS" Then
            If prjname = "TMS" Then
                defval = 2
            End If
            If defval = 2 Then
                If prjname = "PMS" Then
                    ' Val of FieldValue1 above 0 sets the flag; a missing row, or text Val reads
                    ' as 0, leaves it False.
                    ssql1 = "Select [FieldValue1] from " & "PARAMETER2 where ucase(fieldname1)='GSTCREDITLESSREGPARTY'"
                    dtvalrpt3.Dispose()
                    dtvalrpt3 = New DataTable
                    dtvalrpt3 = pmsFillTable(ssql1, p_MyConn1)
                    If dtvalrpt3.Rows.Count > 0 Then
                        If Val(dtvalrpt3.Rows(0)("FieldValue1").ToString) > 0 Then
                            genRegCreditNo = True
                        End If
                    End If
                    ssql1 = "Select [FieldValue1] from " & "PARAMETER2 where ucase(fieldname1)='GSTCREDITLESSUNREGPARTY'"
                    dtvalrpt3.Dispose()
                    dtvalrpt3 = New DataTable
                    dtvalrpt3 = pmsFillTable(ssql1, p_MyConn1)
                    If dtvalrpt3.Rows.Count > 0 Then
                        If Val(dtvalrpt3.Rows(0)("FieldValue1").ToString) > 0 Then
                            genUnRegCreditNo = True
                            ' The unregistered-party setting also turns on
                            ' creditlessregisteredparty, which is passed to the B2CS routine and
                            ' the b2cs sheet write.
                            creditlessregisteredparty = True
                        End If
                    End If


                    If (genRegCreditNo) And (genUnRegCreditNo) Then
                        descP = "|SL|Registered Party Report (Include Credit),|SL|UnRegistered Party Report (Include Credit)"
                        codeP = "Select All"
                        titleP = "2000,2000"
                        widthP = "1,1"
                    ElseIf (genRegCreditNo) And Not (genUnRegCreditNo) Then

                        descP = "|SL|Registered Party Report (Include Credit),UnRegistered Party Report (Include Credit)"
                        codeP = "Select All"
                        titleP = "2000,2000"
                        widthP = "1,1"

                    ElseIf Not (genRegCreditNo) And (genUnRegCreditNo) Then
                        descP = "Registered Party Report (Include Credit),|SL|UnRegistered Party Report (Include Credit)"
                        codeP = "Select All"
                        titleP = "2000,2000"
                        widthP = "1,1"

                    ElseIf Not (genRegCreditNo) And Not (genUnRegCreditNo) Then
                        descP = "Registered Party Report (Include Credit),UnRegistered Party Report (Include Credit)"
                        codeP = "Select All"
                        titleP = "2000,2000"
                        widthP = "1,1"
                    End If
                    ' There are ten options, and DataGridView3 row n below is the nth item. So row
                    ' 0 "Include None" sets credit_less_exp_gst, and row 9 "HSN Summary From B2B
                    ' Only" sets tmsdatevld, whatever the flag names suggest.
                    s = "|SL|Include None,Include Exempted & Nilrated In B2B & B2CL & B2CS And HSN,Include Exempted & Nilrated Only In HSN," +
                        "Include Only Exempted In B2B & B2CL & B2CS And HSN,Include Exempted Only In HSN," +
                        "Include Only Nilrated In B2B & B2CL & B2CS And HSN,Include NilratedOnly In HSN," +
                        "Include Only Non-Gst In B2B & B2CL & B2CS And HSN,Include Non-Gst Only In HSN,HSN Summary From B2B Only"


                    ' The dialog's state (JK_Close, its grids, Check1) is read from JK_FrmCusparty
                    ' after this call returns.
                    JK_LoadCusparty(descP, 1, codeP, titleP, widthP, 1, 2, False, "", "", "", 0, "", "", "", 0, "", s, 1, "Select:", "600", "1", 2)

                    ' JK_Close True means the dialog was closed without a choice, so the run ends
                    ' before any sheet is written.
                    If JK_FrmCusparty.JK_Close = True Then
                        dmEndGstRun(excelApplication, p_MyConn1)
                        excelApplication = Nothing
                        Exit Function
                    End If
                    ' DataGridView1 rows 0 and 1 are the registered and unregistered credit items,
                    ' in descP order.
                    If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
                        credit_less_exp_gst_ex = True

                    End If
                    If JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                        credit_less_exp_all_ex = True
                    End If
                    ' The dialog may not change the stored credit settings. For example, a
                    ' PARAMETER2 reg value above 0 with row 0 unticked gives True <> False, and
                    ' the prompt appears. Choosing Ok continues with the PARAMETER2 values,
                    ' because genRegCreditNo and genUnRegCreditNo are never taken from the dialog.
                    If genRegCreditNo <> credit_less_exp_gst_ex Or genUnRegCreditNo <> credit_less_exp_all_ex Then
                        Dim msg As String
                        msg = Space(2) & "Changes In Credit Note Selection For Register Or" & vbCrLf &
                                  Space(2) & " UnRegister Party To Prepare GSTR-1 Is Not Allowed Here. " & vbCrLf &
                                  Space(5) & "To Change The Setting Go To->Settings->Gst Parameters"
                        Dim msg1 As String = msg
                        s = "&Open Gst Setting,&Ok! Prepare GSTR-1"
                        ' Answer 1 is the first button, Open Gst Setting; the settings form is
                        ' shown, the run is ended and False is returned.
                        answer = ShowCustomeMsgBoxJK(msg1, s, "Credit Note Setting Not Allowed Here!", "", "1", enmMsgBoxStyle.MsgInfo)
                        If answer = 1 Then
                            Dim FRMG As New pmsFrmGSTParameter
                            FRMG.MdiParent = MdiForm
                            MRV_CreditSetting4regunregparty(FRMG, p_MyConn1.ConnectionString)
                            FRMG.Show()
                            dmEndGstRun(excelApplication, p_MyConn1)
                            Return False
                        End If
                    End If

                    ' Each row read sets one flag. The flag is never cleared, so it can only start
                    ' False and become True.
                    If JK_FrmCusparty.DataGridView3.Rows(0).Cells(0).Value = True Then
                        credit_less_exp_gst = True
                    End If
                    If JK_FrmCusparty.DataGridView3.Rows(1).Cells(0).Value = True Then
                        credit_less_exp_gst_noncomp = True
                    End If
                    If JK_FrmCusparty.DataGridView3.Rows(2).Cells(0).Value = True Then
                        credit_less_exp_all_noncomp = True
                    End If
                    If JK_FrmCusparty.DataGridView3.Rows(3).Cells(0).Value = True Then
                        credit_less_exp_gst_all = True
                    End If
                    If JK_FrmCusparty.DataGridView3.Rows(4).Cells(0).Value = True Then
                        credit_less_exp_all_all = True
                    End If
                    If JK_FrmCusparty.DataGridView3.Rows(5).Cells(0).Value = True Then
                        credit_less_exp_all_summunreg = True
                    End If
                    If JK_FrmCusparty.DataGridView3.Rows(6).Cells(0).Value = True Then
                        credit_less_exp_all_summreg = True
                    End If
                    If JK_FrmCusparty.DataGridView3.Rows(7).Cells(0).Value = True Then
                        firstblank = True
                    End If

                    If JK_FrmCusparty.DataGridView3.Rows(8).Cells(0).Value = True Then
                        hsnwithpan = True
                    End If
                    If JK_FrmCusparty.DataGridView3.Rows(9).Cells(0).Value = True Then
                        tmsdatevld = True
                    End If

                Else
                    ' No dialog is shown for TMS, so JK_Close is whatever the form last held. The
                    ' flags are then reset so TMS runs with every option off and no credit-note
                    ' routines.
                    If JK_FrmCusparty.JK_Close = True Then
                        dmEndGstRun(excelApplication, p_MyConn1)
                        excelApplication = Nothing
                        Exit Function
                    End If

                    genRegCreditNo = False
                    genUnRegCreditNo = False
                    creditlessregisteredparty = False
                    credit_less_exp_all_noncomp = False
                    credit_less_exp_gst_all = False
                    credit_less_exp_all_all = False
                    credit_less_exp_all_summunreg = False
                    credit_less_exp_all_summreg = False
                    credit_less_exp_gst_noncomp = False
                    firstblank = False
                    hsnwithpan = False
                End If


            Else

                ' This older path shows two credit choices. DataGridView1 row 1 counts only when
                ' row 0 is unticked, so at most one of genRegCreditNo and genUnRegCreditNo is set.
                ' Here they reach only the exemp and HSN routines, because the cdnr and cdnur
                ' switches also need defval 2.
                descP = "Less Credit(On GST Criteria),Less Credit(All)"
                codeP = "Select All"
                titleP = "1000"
                widthP = "1"
                ' This list has one item fewer than the defval 2 list, so only DataGridView2 rows
                ' 0 to 8 are read.
                s = "|SL|Include None,Include Exempted & Nilrated In B2B & B2CL & B2CS And HSN,Include Exempted & Nilrated Only In HSN," +
                     "Include Only Exempted In B2B & B2CL & B2CS And HSN,Include Exempted Only In HSN," +
                     "Include Only Nilrated In B2B & B2CL & B2CS And HSN,Include NilratedOnly In HSN," +
                     "Include Only Non-Gst In B2B & B2CL & B2CS And HSN,Include Non-Gst Only In HSN"

                JK_LoadCusparty(descP, 1, codeP, titleP, widthP, 2, 0, False, "", "Less Credit From B2CS",
                s, 1, "Select:", "1800", "1", 2)

                If JK_FrmCusparty.JK_Close = True Then
                    dmEndGstRun(excelApplication, p_MyConn1)
                    excelApplication = Nothing
                    Exit Function
                End If
                If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
                    genRegCreditNo = True
                Else
                    If JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                        genUnRegCreditNo = True
                    End If
                End If
                If JK_FrmCusparty.Check1.Checked = True Then
                    creditlessregisteredparty = True
                End If
                If JK_FrmCusparty.DataGridView2.Rows(0).Cells(0).Value = True Then
                    credit_less_exp_gst = True
                End If
                If JK_FrmCusparty.DataGridView2.Rows(1).Cells(0).Value = True Then
                    credit_less_exp_gst_noncomp = True
                End If
                If JK_FrmCusparty.DataGridView2.Rows(2).Cells(0).Value = True Then
                    credit_less_exp_all_noncomp = True
                End If
                If JK_FrmCusparty.DataGridView2.Rows(3).Cells(0).Value = True Then
                    credit_less_exp_gst_all = True
                End If
                If JK_FrmCusparty.DataGridView2.Rows(4).Cells(0).Value = True Then
                    credit_less_exp_all_all = True
                End If
                If JK_FrmCusparty.DataGridView2.Rows(5).Cells(0).Value = True Then
                    credit_less_exp_all_summunreg = True
                End If
                If JK_FrmCusparty.DataGridView2.Rows(6).Cells(0).Value = True Then
                    credit_less_exp_all_summreg = True
                End If
                If JK_FrmCusparty.DataGridView2.Rows(7).Cells(0).Value = True Then
                    firstblank = True
                End If
                If JK_FrmCusparty.DataGridView2.Rows(8).Cells(0).Value = True Then
                    hsnwithpan = True
                End If


            End If
        End If


        ' With defval 2 the HSN summary is built first, at hsnvalidation. There HSNVLD sends
        ' control back to label 1 for validation and the sections, and the second arrival, with
        ' HSNVLD False, writes the hsn sheet. Other defval values validate first and build HSN
        ' once.
        If defval = 2 Then
            HSNVLD = True
            GoTo hsnvalidation
        Else
1:
            If prjname = "PMS" Then
                Dim exitPMS As Object = Nothing
                ' The validation report fills dg; an "EXITPMS" result ends the run at once.
                exitPMS = MRV_GstValidationReport_Main(dg, lbl, True, FromDate, ToDate, , , False, False, Nothing, "", "GST_VALIDATION", 1, frm1)
                If exitPMS = "EXITPMS" Then dmEndGstRun(excelApplication, p_MyConn1) : Return 0
                ' RowCount above 1 counts as exceptions, and the user may still go on. RowCount of
                ' exactly 1 matches neither test and continues with no prompt. With gbool True, an
                ' empty grid also continues silently.
                If dg.RowCount > 1 Then
                    ' The validation grid is left filling the form while the user decides.
                    frm1.SplitContainer1.Panel2.Visible = False
                    frm1.SplitContainer1.Panel1.Dock = DockStyle.Fill

                    k = MessageBox.Show("Exception Found In Data!!" & vbCrLf & "Do You Want To Generate GSTR-1 Report Anyway?", "GSTR1",
                   MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                    If k = Windows.Forms.DialogResult.No Then
                        dmEndGstRun(excelApplication, p_MyConn1)
                        Return 0
                    End If
                Else
                    If gbool = False And dg.RowCount <= 0 Then
                        k = MessageBox.Show("No Error Found!!" & vbCrLf & "Proceed To Generate GSTR-1 Report", "GSTR1",
                          MessageBoxButtons.OKCancel, MessageBoxIcon.None)
                        If k = Windows.Forms.DialogResult.Cancel Then
                            dmEndGstRun(excelApplication, p_MyConn1)
                            Return Nothing
                        Else
                            ' Panel2 is shown again only on OK at the no-error prompt.
                            frm1.SplitContainer1.Panel2.Visible = True
                        End If

                    End If
                End If
            End If
        End If
        ' This closes the bar left from validation or the HSN pass; defval 2 reopens it below for
        ' section progress.
        JK_CloseProgressbar()
        If defval = 2 Then
            ' dg is ByVal, so pointing it at a new grid leaves the caller's grid holding the
            ' validation rows, and the sections use this off-screen grid. With other defval
            ' values, the caller's grid is filled and cleared by each section in turn.
            Dim ORGTLV As New DataGridView
            dg = Nothing
            dg = New DataGridView           '------------'---- to create different source of dg
            dg = ORGTLV
            JK_ShowProgressbar("GSTR-1 Report ", "Preparing...", frm1)
        End If

        ' Each section runs the same cycle. A report routine fills dg, asCopyToExcelMultiSheet
        ' writes it to the named sheet, and dg's source, rows and columns are cleared so the next
        ' routine starts empty. Under defval 2, JK_ReSetProgressbar returning True between
        ' sections ends the run through dmEndGstRun.
        If Not HSNTDS1 Then
            If prjname = "PMS" Then
                If defval = 2 Then
                    MR_B2BGST_MAIN(dg, prjname, 1, credit_less_exp_gst_noncomp, credit_less_exp_all_noncomp, credit_less_exp_gst_all, credit_less_exp_all_all, credit_less_exp_all_summunreg, credit_less_exp_all_summreg, firstblank, hsnwithpan, credit_less_exp_gst, False, "PMS")
                    ' The _MAIN writes pass gsthsn and False; the older-path writes leave those
                    ' arguments out.
                    asCopyToExcelMultiSheet(dg, "b2b", , excelApplication, , 2, , s1, gsthsn, False)
                Else
                    MR_B2BGST(dg, prjname, 1, credit_less_exp_gst_noncomp, credit_less_exp_all_noncomp, credit_less_exp_gst_all, credit_less_exp_all_all, credit_less_exp_all_summunreg, credit_less_exp_all_summreg, firstblank, hsnwithpan, credit_less_exp_gst)
                    asCopyToExcelMultiSheet(dg, "b2b", , excelApplication, , 2, , s1,)
                End If

                If defval = 2 Then
                    If JK_ReSetProgressbar("GSTR-1 Report ", "Preparing...") = True Then
                        dmEndGstRun(excelApplication, p_MyConn1)
                        Exit Function
                    End If
                End If
                dg.DataSource = Nothing
                dg.Rows.Clear()
                dg.Columns.Clear()
                ' The amendment sheets b2ba, b2cla, b2csa, cdnra, cdnura, expa, ata and atadja are
                ' each written from a just-emptied grid with prestr "", so no report data goes
                ' into them.
                asCopyToExcelMultiSheet(dg, "b2ba", , excelApplication, , 3, prestr, s1, , )

                If defval = 2 Then
                    MR_B2CLGST_MAIN(dg, prjname, 1, credit_less_exp_gst_noncomp, credit_less_exp_all_noncomp, credit_less_exp_gst_all, credit_less_exp_all_all, credit_less_exp_all_summunreg, credit_less_exp_all_summreg, firstblank, hsnwithpan, credit_less_exp_gst, False, "PMS")
                    asCopyToExcelMultiSheet(dg, "b2cl", , excelApplication, , 4, , s1, gsthsn, False)
                Else
                    MR_B2CLGST(dg, prjname, 1, credit_less_exp_gst_noncomp, credit_less_exp_all_noncomp, credit_less_exp_gst_all, credit_less_exp_all_all, credit_less_exp_all_summunreg, credit_less_exp_all_summreg, firstblank, hsnwithpan, credit_less_exp_gst)
                    asCopyToExcelMultiSheet(dg, "b2cl", , excelApplication, , 4, , s1)
                End If
                If defval = 2 Then
                    If JK_ReSetProgressbar("GSTR-1 Report ", "Preparing...") = True Then
                        dmEndGstRun(excelApplication, p_MyConn1)
                        Exit Function
                    End If
                End If
                dg.DataSource = Nothing
                dg.Rows.Clear()
                dg.Columns.Clear()

                asCopyToExcelMultiSheet(dg, "b2cla", , excelApplication, , 5, prestr, s1)


                If defval = 2 Then
                    ' Wrapping creditlessregisteredparty in parentheses passes a copy, so the
                    ' routine cannot change the local flag even through a ByRef parameter.
                    MR_B2CSGST_MAIN(dg, prjname, 1, (creditlessregisteredparty), credit_less_exp_gst_noncomp, credit_less_exp_all_noncomp, credit_less_exp_gst_all, credit_less_exp_all_all, credit_less_exp_all_summunreg, credit_less_exp_all_summreg, firstblank, hsnwithpan, credit_less_exp_gst, False, "PMS")
                    asCopyToExcelMultiSheet(dg, "b2cs", , excelApplication, , 6, , s1, gsthsn, False, , (creditlessregisteredparty))
                Else

                    MR_B2CSGST(dg, prjname, 1, (creditlessregisteredparty), credit_less_exp_gst_noncomp, credit_less_exp_all_noncomp, credit_less_exp_gst_all, credit_less_exp_all_all, credit_less_exp_all_summunreg, credit_less_exp_all_summreg, firstblank, hsnwithpan, credit_less_exp_gst)
                    asCopyToExcelMultiSheet(dg, "b2cs", , excelApplication, , 6, , s1,)
                End If

                If defval = 2 Then
                    If JK_ReSetProgressbar("GSTR-1 Report ", "Preparing...") = True Then
                        dmEndGstRun(excelApplication, p_MyConn1)
                        Exit Function
                    End If
                End If

                dg.DataSource = Nothing
                dg.Rows.Clear()
                dg.Columns.Clear()

                asCopyToExcelMultiSheet(dg, "b2csa", , excelApplication, , 7, prestr, s1,)

                ' Both conditions are needed. On the older path, a credit choice from the dialog
                ' still leaves cdnr built by MR_GST4.
                If (defval = 2) And genRegCreditNo Then

                    MR_CDNRGST_MAIN(dg, False)
                    asCopyToExcelMultiSheet(dg, "cdnr", , excelApplication, , 8, , s1, gsthsn, False)
                Else


                    MR_GST4(dg)
                    asCopyToExcelMultiSheet(dg, "cdnr", , excelApplication, , 8, , s1,)
                End If

                If defval = 2 Then
                    If JK_ReSetProgressbar("GSTR-1 Report ", "Preparing...") = True Then
                        dmEndGstRun(excelApplication, p_MyConn1)
                        Exit Function
                    End If
                End If
                dg.DataSource = Nothing
                dg.Rows.Clear()
                dg.Columns.Clear()

                asCopyToExcelMultiSheet(dg, "cdnra", , excelApplication, , 9, prestr, s1,)

                ' This follows the same rule as cdnr: only defval 2 together with the unregistered
                ' setting uses MR_CDNURGST_MAIN.
                If (defval = 2) And genUnRegCreditNo Then

                    MR_CDNURGST_MAIN(dg, False)
                    asCopyToExcelMultiSheet(dg, "cdnur", , excelApplication, , 10, , s1, gsthsn, False)
                Else


                    MR_CDUNREGISTERED(dg)
                    asCopyToExcelMultiSheet(dg, "cdnur", , excelApplication, , 10, , s1,)
                End If

                If defval = 2 Then
                    If JK_ReSetProgressbar("GSTR-1 Report ", "Preparing...") = True Then
                        dmEndGstRun(excelApplication, p_MyConn1)
                        Exit Function
                    End If
                End If
                dg.DataSource = Nothing
                dg.Rows.Clear()
                dg.Columns.Clear()

                asCopyToExcelMultiSheet(dg, "cdnura", , excelApplication, , 11, prestr, s1,)

                ' The export sheet has no defval variant, and no cancellation check follows it.
                MR_EXPORT(dg)
                asCopyToExcelMultiSheet(dg, "exp", , excelApplication, , 12, prestr, s1,)


                dg.DataSource = Nothing
                dg.Rows.Clear()
                dg.Columns.Clear()

                asCopyToExcelMultiSheet(dg, "expa", , excelApplication, , 13, prestr, s1,)

                If defval = 2 Then
                    ' The Boolean given to MR_GST5, MR_ADVANCEADJUSTED,
                    ' MR_NILEXEMPTEDNONGSTSUPPLIES and MR_DOCS is False on the defval 2 path and
                    ' True otherwise.
                    MR_GST5(dg, False)
                    asCopyToExcelMultiSheet(dg, "at", , excelApplication, , 14, , s1, , False)
                Else

                    MR_GST5(dg, True)
                    asCopyToExcelMultiSheet(dg, "at", , excelApplication, , 14, , s1,)
                End If

                If defval = 2 Then
                    If JK_ReSetProgressbar("GSTR-1 Report ", "Preparing...") = True Then
                        dmEndGstRun(excelApplication, p_MyConn1)
                        Exit Function
                    End If
                End If
                dg.DataSource = Nothing
                dg.Rows.Clear()
                dg.Columns.Clear()

                asCopyToExcelMultiSheet(dg, "ata", , excelApplication, , 15, prestr, s1,)

                If defval = 2 Then
                    MR_ADVANCEADJUSTED(dg, False)
                    asCopyToExcelMultiSheet(dg, "atadj", , excelApplication, , 16, , s1, , False)
                Else
                    MR_ADVANCEADJUSTED(dg, True)
                    asCopyToExcelMultiSheet(dg, "atadj", , excelApplication, , 16, , s1,)
                End If

                If defval = 2 Then
                    If JK_ReSetProgressbar("GSTR-1 Report ", "Preparing...") = True Then
                        dmEndGstRun(excelApplication, p_MyConn1)
                        Exit Function
                    End If
                End If
                dg.DataSource = Nothing
                dg.Rows.Clear()
                dg.Columns.Clear()

                asCopyToExcelMultiSheet(dg, "atadja", , excelApplication, , 17, prestr, s1,)

                If defval = 2 Then
                    MR_NILEXEMPTEDNONGSTSUPPLIES(dg, genRegCreditNo, genUnRegCreditNo, False)
                    asCopyToExcelMultiSheet(dg, "exemp", , excelApplication, , 18, , s1, , False)
                Else
                    MR_NILEXEMPTEDNONGSTSUPPLIES(dg, genRegCreditNo, genUnRegCreditNo, True)
                    asCopyToExcelMultiSheet(dg, "exemp", , excelApplication, , 18, , s1,)
                End If

                If defval = 2 Then
                    If JK_ReSetProgressbar("GSTR-1 Report ", "Preparing...") = True Then
                        dmEndGstRun(excelApplication, p_MyConn1)
                        Exit Function
                    End If
                End If
                dg.DataSource = Nothing
                dg.Rows.Clear()
                dg.Columns.Clear()

            Else
                ' TMS arrives here after label 1 and jumps to L2. TRA with defval other than 2
                ' also jumps to L2, matches nothing there and writes no sheet.
                GoTo L2
            End If ' If prjname = "PMS" Then
        Else
            GoTo 3
        End If
hsnvalidation:
        If defval = 2 Then
            ' TRA uses MR_GSTTMS and never tests HSNVLD. With defval 2 it therefore writes hsn
            ' straight away, skips validation and the section sheets, and leaves HSNVLD True.
            If UCase(prjname) = "TRA" Then
                MR_GSTTMS(dg, prjname, 1)
            Else
                MR_HSNSUMMARYGST_MAIN(dg, credit_less_exp_gst_noncomp, credit_less_exp_all_noncomp, credit_less_exp_gst_all, credit_less_exp_all_all, credit_less_exp_all_summunreg, credit_less_exp_all_summreg, firstblank, hsnwithpan, credit_less_exp_gst, 1, genRegCreditNo, genUnRegCreditNo, False, "PMS", tmsdatevld)
                If HSNVLD Then
                    HSNVLD = False
                    GoTo 1
                End If
            End If

            ' On the PMS defval 2 path this write happens only on the second arrival, after every
            ' section above is done.
            asCopyToExcelMultiSheet(dg, "hsn", , excelApplication, , 19, , s1, gsthsn, False)
        Else
            If UCase(prjname) = "TRA" Then
                MR_GSTTMS(dg, prjname, 1)
            Else
                MR_HSNSUMMARY(dg, credit_less_exp_gst_noncomp, credit_less_exp_all_noncomp, credit_less_exp_gst_all, credit_less_exp_all_all, credit_less_exp_all_summunreg, credit_less_exp_all_summreg, firstblank, hsnwithpan, credit_less_exp_gst, 1, genRegCreditNo, genUnRegCreditNo)

            End If
            asCopyToExcelMultiSheet(dg, "hsn", , excelApplication, , 19, , s1,)

        End If

        If defval = 2 Then
            If JK_ReSetProgressbar("GSTR-1 Report ", "Preparing...") = True Then
                dmEndGstRun(excelApplication, p_MyConn1)
                Exit Function
            End If
        End If
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()

        ' docs is the last sheet for PMS and TRA. The closing writes, here and the TMS hsn write,
        ' are the calls that pass True and frm1.
        If defval = 2 Then
            MR_DOCS(dg, False)
            JK_CloseProgressbar()
            asCopyToExcelMultiSheet(dg, "docs", , excelApplication, True, 20, , s1, , False, frm1)
        Else
            MR_DOCS(dg, True)
            asCopyToExcelMultiSheet(dg, "docs", , excelApplication, True, 20, , s1, , , frm1)
        End If


        ' On a cancel at this point, only the connection is closed.
        If defval = 2 Then
            If JK_ReSetProgressbar("GSTR-1 Report ", "Preparing...") = True Then
                p_MyConn1.Close()
                Exit Function
            End If
        End If
        ' This skips the TMS block so the PMS and TRA paths go straight to cleanup.
        GoTo 3

L2:
        ' TMS gets only b2b, b2cl, b2cs and hsn. The first three pass "" instead of s1 as the file
        ' argument. The HSN summary is rebuilt here even though it already ran at hsnvalidation
        ' before label 1.
        If prjname = "TMS" Then
            MR_B2BGST_MAIN(dg, prjname, 1, credit_less_exp_gst_noncomp, credit_less_exp_all_noncomp, credit_less_exp_gst_all, credit_less_exp_all_all, credit_less_exp_all_summunreg, credit_less_exp_all_summreg, firstblank, hsnwithpan, credit_less_exp_gst, False, prjname)
            asCopyToExcelMultiSheet(dg, "b2b", , excelApplication, , 2, , "", gsthsn, False)
            dg.DataSource = Nothing
            dg.Rows.Clear()
            dg.Columns.Clear()

            MR_B2CLGST_MAIN(dg, prjname, 1, credit_less_exp_gst_noncomp, credit_less_exp_all_noncomp, credit_less_exp_gst_all, credit_less_exp_all_all, credit_less_exp_all_summunreg, credit_less_exp_all_summreg, firstblank, hsnwithpan, credit_less_exp_gst, False, prjname)
            asCopyToExcelMultiSheet(dg, "b2cl", , excelApplication, , 4, , "", gsthsn, False)
            dg.DataSource = Nothing
            dg.Rows.Clear()
            dg.Columns.Clear()

            MR_B2CSGST_MAIN(dg, prjname, 1, (creditlessregisteredparty), credit_less_exp_gst_noncomp, credit_less_exp_all_noncomp, credit_less_exp_gst_all, credit_less_exp_all_all, credit_less_exp_all_summunreg, credit_less_exp_all_summreg, firstblank, hsnwithpan, credit_less_exp_gst, False, prjname)
            asCopyToExcelMultiSheet(dg, "b2cs", , excelApplication, , 6, , "", gsthsn, False, , (creditlessregisteredparty))
            dg.DataSource = Nothing
            dg.Rows.Clear()
            dg.Columns.Clear()

            MR_HSNSUMMARYGST_MAIN(dg, credit_less_exp_gst_noncomp, credit_less_exp_all_noncomp, credit_less_exp_gst_all, credit_less_exp_all_all, credit_less_exp_all_summunreg, credit_less_exp_all_summreg, firstblank, hsnwithpan, credit_less_exp_gst, 1, genRegCreditNo, genUnRegCreditNo, False, prjname, False)
            JK_CloseProgressbar()
            asCopyToExcelMultiSheet(dg, "hsn", , excelApplication, True, 19, , s1, , False, frm1)

        End If '-------------------------------------------------TMS-----------------

3:
        ' Label 3 is the common end of completed runs, and the progress bar exists here only on
        ' the defval 2 path.
        If defval = 2 Then
            JK_CloseProgressbar()
        End If

        ' At this point dg is the off-screen grid on the defval 2 path, or the caller's grid
        ' otherwise.
        dg.DataSource = Nothing
        p_MyConn1.Close()
        descP = Nothing
        codeP = Nothing
        titleP = Nothing
        widthP = Nothing
        prjname = Nothing
        genRegCreditNo = False
        genUnRegCreditNo = False
        credit_less_exp_all_noncomp = False
        credit_less_exp_gst_all = False
        credit_less_exp_all_all = False
        credit_less_exp_all_summunreg = False
        credit_less_exp_all_summreg = False
        credit_less_exp_gst_noncomp = False
        credit_less_exp_gst = False
        firstblank = False
        hsnwithpan = False
        ' Returning "" marks a run that reached the end, as distinct from the 0, False or Nothing
        ' of the early exits.
        Return ""

err_er:
        ' The function name is passed to the tracker as text; Resume Next then continues after the
        ' statement that raised the error.
        objErr.pmsRuntimeExceptionTracker(Err, "dmGenerateExcelforOfflineItility")
        Resume Next
    End Function

End Module
