' Exports GSTR-1 data into a timestamped copy of a v1.5 Excel workbook template, driving Excel
' through late-bound COM. The main function first runs a validation report into the grid and asks
' the user whether to go on. It then makes sure the template is in place, copies and opens it, and
' reads a parameter row and optional pickers to set section and option flags. For each fixed sheet
' position, a section builder fills the shared grid, and asCopyToExcelMultiSheet_Vr1_5 writes the
' grid through ExcelApplication. The grid must be emptied between sections, and gsthsn is
' module-level state handed to the defval 2 writers. The private helper closes the connection and,
' when Excel is hidden, quits it; early exits after Excel starts and the error handler both call
' it.
Imports System.Data.OleDb
Imports System.IO
Imports System.IO.Compression
Imports System.Web.Script.Serialization
Imports Newtonsoft.Json
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic.Interaction


Partial Module pmsMdlGSTReports

    ''' <summary>
    ''' Validates the period, asks the user which sections and options to use, copies the v1.5
    ''' template and fills it sheet by sheet. With no declared return type the result is Object: 0
    ''' when the user declines after exceptions, "" after a finished run, and Nothing on any other
    ''' early exit.
    ''' </summary>
    Public Function dmGenerateExcelForOfflineItility_Vr1_5(ByVal frm1 As Object, ByVal dg As DataGridView, ByVal lbl As Label, ByVal FromDate As Date, ByVal ToDate As Date, Optional ByVal defval As Integer = 1, Optional ByVal prjname As String = "PMS")
        ' A failing step, such as a missing sheet, failed query or COM error, ends the export with
        ' its message: the progress bar is closed, Excel and the connection are released, and the
        ' result is Nothing, not the "" of a finished run.
        On Error GoTo DataFailed
        ' fnamePasor1 is the full path of the workbook copy. It is passed only to the writer calls
        ' whose Boolean after ExcelApplication is True; every other call leaves that path argument
        ' empty or at its default.
        Dim ExcelApplication As Object, fnamePasor1 As String
        Dim msgbuttons As MsgBoxStyle
        ' A DialogResult set to Nothing is DialogResult.None (0). chk is only read straight after
        ' a prompt assigns it, so that start value never decides anything.
        Dim chk As DialogResult = Nothing
        ' gsthsn is shared module state handed to the defval 2 sheet writers. Clearing it first
        ' keeps tables from an earlier run out of this workbook.
        gsthsn.Tables.Clear()
        ' TT holds the answer to the replace prompt shown when a workbook with the same
        ' timestamped name already exists.
        Dim TT As DialogResult
        Dim tempbo As Object
        ' The validation report runs with dg as its grid, and the row count dg has afterwards
        ' decides which prompt, if any, comes next. The True and False arguments are passed
        ' through unchanged.
        tempbo = MRV_GstValidationReport_Main(dg, lbl, True, FromDate, ToDate, Nothing, Nothing, False, False, Nothing, "", "GST_VALIDATION", 0, frm1, False, "", Nothing, "Register Wise", False)
        ' A grid with more than one row is treated as having validation exceptions, and the user
        ' can still choose to go on.
        If dg.RowCount > 1 Then
            ' frm1 is typed Object, so SplitContainer1 is found by late binding at run time. A
            ' form without that member raises an error here, which jumps to DataFailed.
            frm1.SplitContainer1.Panel2.Visible = False
            frm1.SplitContainer1.Panel1.Dock = DockStyle.Fill
            chk = MessageBox.Show("Exception Found In Data!!" & vbCrLf & "Do You Want To Generate GSTR-1 Report Anyway?", "GSTR1", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            If chk = Windows.Forms.DialogResult.No Then
                ' Returning here needs no cleanup, because neither Excel nor the connection has
                ' been opened yet.
                Return 0
            End If
        Else


            ' A grid of exactly one row, or gbool being True, skips both prompts and continues
            ' without asking.
            If gbool = False And dg.RowCount <= 0 Then
                ' This prompt appears only for an empty grid with gbool False. OK continues to the
                ' template checks, and Cancel leaves without opening anything.
                chk = MessageBox.Show("No Error Found!!" & vbCrLf & "Proceed To Generate GSTR-1 Report", "GSTR1", MessageBoxButtons.OKCancel, MessageBoxIcon.None)
                If chk = Windows.Forms.DialogResult.Cancel Then
                    ' Exit Function here gives Nothing as the result, and nothing needs releasing
                    ' because Excel and CN come later.
                    Exit Function
                End If
                ' Panel2 is shown again only on this path. When exceptions were found and the user
                ' chose Yes, it stays hidden with Panel1 filling the form.
                frm1.SplitContainer1.Panel2.Visible = True
            End If

        End If

        ' The template is used from OPERATION. If it is missing there, the copy in the startup
        ' folder is moved in once, and later runs read only the OPERATION copy.
        If System.IO.File.Exists(Application.StartupPath & "\OPERATION\GSTR1_Excel_Workbook_Template_V1.5.xlsx") = False Then
            ' The branch is reached only when the OPERATION copy is missing. If none of the four
            ' startup-folder files exists, the user is told where to put the v1.5 file and the run
            ' ends.
            If System.IO.File.Exists(Application.StartupPath & "\pmsGSTR1_Excel_Workbook_Template-V1.1.xlsx") = False And System.IO.File.Exists(Application.StartupPath & "\pmsGSTR1_Excel_Workbook_Template-V1.4.xlsx") = False And System.IO.File.Exists(Application.StartupPath & "\pmsGSTR1_Excel_Workbook_Template-V1.5.xlsx") = False And System.IO.File.Exists(Application.StartupPath & "\GSTR1_Excel_Workbook_Template_V1.5.xlsx") = False Then
                MessageBox.Show("FILE: GSTR1_Excel_Workbook_Template_V1.5.xlsx Not Exist in PMS." & vbCrLf & "Please copy this file under folder:-" & System.Windows.Forms.Application.StartupPath)
                Exit Function
            ElseIf (System.IO.File.Exists(Application.StartupPath & "\pmsGSTR1_Excel_Workbook_Template-V1.1.xlsx") = True Or System.IO.File.Exists(Application.StartupPath & "\pmsGSTR1_Excel_Workbook_Template-V1.4.xlsx") = True Or System.IO.File.Exists(Application.StartupPath & "\pmsGSTR1_Excel_Workbook_Template-V1.5.xlsx") = True) And System.IO.File.Exists(Application.StartupPath & "\GSTR1_Excel_Workbook_Template_V1.5.xlsx") = False Then
                MessageBox.Show(" You have older Version of Excel " & vbCrLf & "FILE: GSTR1_Excel_Workbook_Template_V1.5.xlsx Not Exist in PMS." & vbCrLf & "Please copy this file under folder:-" & System.Windows.Forms.Application.StartupPath)
                Exit Function
            End If
            ' Both checks above exit unless GSTR1_Excel_Workbook_Template_V1.5.xlsx is in the
            ' startup folder, so the Move below always has a source. CreateDirectory does nothing
            ' when OPERATION already exists.
            System.IO.Directory.CreateDirectory(Application.StartupPath & "\OPERATION")
            System.IO.File.Move(Application.StartupPath & "\GSTR1_Excel_Workbook_Template_V1.5.xlsx", Application.StartupPath & "\OPERATION\GSTR1_Excel_Workbook_Template_V1.5.xlsx")

        End If
        ' GSTUPDATE holds every generated workbook. Creating it before the path is built keeps the
        ' later File.Copy from failing on a missing folder.
        If System.IO.Directory.Exists(Application.StartupPath & "\OPERATION\GSTUPDATE") = False Then
            System.IO.Directory.CreateDirectory(Application.StartupPath & "\OPERATION\GSTUPDATE")
        End If
        ' HH is the 24-hour clock, so 14:05:09 gives "140509" and 02:05:09 "020509". Runs at
        ' different times on the same cdt2 get different names.
        fnamePasor1 = Application.StartupPath & "\OPERATION\GSTUPDATE\" & LTrim(RTrim("Multi_Section_Sheet" & Format(cdt2, "ddMMMyy") & TimeOfDay.ToString("HH:mm:ss").Replace(":", ""))) & ".xlsx"
        ' The period is kept only in these module fields as yyyy/MM/dd text. FromDate and ToDate
        ' are not passed to any section builder below.
        P_Dt1 = Format(FromDate, "yyyy\/MM\/dd")
        ' The backslash before each slash makes Format emit a literal "/" instead of the culture's
        ' date separator. So both fields always read year/month/day with slashes, whatever the
        ' regional settings.
        P_Dt2 = Format(ToDate, "yyyy\/MM\/dd")
        ' CreateObject late-binds Excel through COM, so ExcelApplication is typed Object and every
        ' member call on it is resolved at run time.
        ExcelApplication = CreateObject("Excel.Application")

        ' The name carries cdt2's day and the time to the second. A clash therefore needs another
        ' run with the same cdt2 at the same HHmmss, and only then does this prompt appear.
        If IO.File.Exists(fnamePasor1) Then
            TT = MessageBox.Show("GST Returns:- Multi Section Excel File Already Exist." & vbCrLf & "Do you want to replace?", "PMS", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation)
            If TT = DialogResult.No Then
                ' Excel is already running at this point, so it is quit before leaving. CN has not
                ' been opened yet, so the helper is not needed here. The function returns Nothing.
                ExcelApplication.Quit()
                Exit Function
            End If
        End If
        ' Overwrite is True so a confirmed replace starts from a fresh template copy and keeps no
        ' sheets from the earlier file.
        IO.File.Copy(Application.StartupPath & "\OPERATION\GSTR1_Excel_Workbook_Template_V1.5.xlsx", fnamePasor1, True)

        ' The sheet writers receive only ExcelApplication, never a workbook reference, so they
        ' work on what Excel has open after this call.
        ExcelApplication.Workbooks.Open(fnamePasor1)
        ' dtbl receives the parameter2 lookup below. Only its first row is ever read.
        Dim dtbl, dtbl1 As New DataTable
        Dim ds1 As New DataSet
        ' sheetname is never assigned, so every call that passes it sends an empty string. These
        ' are the amendment sheets and exp in both paths.
        Dim sheetname As String = ""
        ' Because CN is created here, an error raised before this line reaches DataFailed with CN
        ' still Nothing. The helper's On Error Resume Next is what lets cleanup pass over that.
        Dim CN As New OleDbConnection

        ' From here on the connection is open. Every early exit goes through
        ' dmReleaseGstr1Vr1_5Run, and a finished run closes CN near the end.
        pmsOpenConnection(CN)
        ' All option flags start False, so a path that shows no picker passes False for every
        ' option.
        Dim bOnGoingFlag, b2csminuscreditregister1, bHsnexempted, bHsnexemptedrated, bHsnonlyexempted, bHsnonlyexemptedrated, bHsnonlyratedsupply, bAocnilrated, bHsnonlynon_gst, bHsnnon_gst, bOtherRateGst, bAllow_Creditforall As Boolean
        bOnGoingFlag = False
        b2csminuscreditregister1 = False
        bHsnexempted = False
        bHsnexemptedrated = False
        bHsnonlyexempted = False
        bHsnonlyexemptedrated = False
        bHsnonlyratedsupply = False
        bAocnilrated = False
        bHsnonlynon_gst = False
        bHsnnon_gst = False
        bOtherRateGst = False
        bAllow_Creditforall = False
        ' a ends up holding the number of the last ticked section, because each later tick
        ' overwrites it, except that a ticked HSN keeps 8 over nil rated, as its sheet is written
        ' later. In the selected path, only the section whose number equals a gets True
        ' and fnamePasor1 in its sheet call. For example, ticking B2B and CDNR leaves a = 4, so
        ' the cdnr call gets them.
        Dim a As Integer = 0

        ' One flag per picker row. In the selected path, a False flag skips both the builder and
        ' the writer for that section, while its amendment sheet is still written.
        Dim b2bvalclicked, b2clvalclicked, b2csvalclicked, cdnrvalclicked, cdnurvalclicked, exportvalclicked, exportacvalclicked, cdnuraclicked, hsnvalclicked, nilratedvalclicked, docsvalclicked, exportallvalclicked As Boolean
        b2bvalclicked = False
        b2clvalclicked = False
        b2csvalclicked = False
        cdnrvalclicked = False
        cdnurvalclicked = False
        exportacvalclicked = False
        cdnuraclicked = False
        hsnvalclicked = False
        nilratedvalclicked = False
        docsvalclicked = False
        exportallvalclicked = False
        exportvalclicked = False

        ' True means the per-section selected path runs, and False, the default, means the full
        ' export. The value can only become True through the parameter row, and the picker can
        ' turn it back to False.
        Dim ENABLEALLGSTR1REPORTS As Boolean = False
        ' rpt22qry is used only by the two option pickers. caption, width and report are reused by
        ' each picker call.
        Dim rptname, rpt22qry, caption, width, report As String
        ' Section picking is offered only when parameter2 holds a GSTVALFORREPORT row whose value
        ' is 1. A missing row or any other value leaves the full export. Val turns non-numeric
        ' text into 0.
        Dim sel1 As String = "Select FieldValue1 as pselect from parameter2 where ucase(FieldName1)='GSTVALFORREPORT'"
        ' pmsFillTable runs the query on CN. A parameter2 table with several matching rows still
        ' has only row 0 consulted.
        dtbl = pmsFillTable(sel1, CN)
        If dtbl.Rows.Count > 0 Then

            ' Val("1") and Val("1.0") both give 1 and turn picking on. Val of an empty string or
            ' of text such as "yes" gives 0 and keeps the full export.
            If Val(dtbl.Rows(0).Item("pselect")) = 1 Then
                ENABLEALLGSTR1REPORTS = True
            Else
                ENABLEALLGSTR1REPORTS = False
            End If
        End If
        If ENABLEALLGSTR1REPORTS = True Then
            ' Picker rows are read by index at the checks below, so this list's order must match
            ' them. Row 5 (AT) sets exportacvalclicked and row 6 (ATADJ) sets cdnuraclicked, and
            ' those flags drive the at and atadj sheets.
            rptname = "B2B,B2CL,B2CS,CDNR,CDNUR,AT,ATADJ,HSN SUMMARY,NIL RATED_EXEMPTED_NON GST SUPPLIES,DOCS,EXPORT ALL TO EXCEL"
            caption = "Select"
            width = "1000"
            report = "1"
            ' The ticks are read back from JK_FrmCusparty's controls after this call returns. Row
            ' indexes 0 to 10 must therefore exist in DataGridView1, or the checks below raise an
            ' error and jump to DataFailed.
            JK_LoadCusparty(rptname, 1, caption, width, report, 1, CN)
            ' When the picker reports JK_Close, the run stops. Excel and CN are both open by now,
            ' so the helper releases them and the result is Nothing.
            If JK_FrmCusparty.JK_Close Then
                dmReleaseGstr1Vr1_5Run(ExcelApplication, CN)
                Exit Function
            End If
            If JK_FrmCusparty.DataGridView1.Rows.Item(0).Cells(0).Value = True Then

                ' The order of these checks is what makes a the last ticked section. Ticking B2CS
                ' and DOCS, for example, passes a = 3 and then sets a = 10.
                a = 1
                b2bvalclicked = True
            End If
            If JK_FrmCusparty.DataGridView1.Rows.Item(1).Cells(0).Value = True Then

                a = 2
                b2clvalclicked = True
            End If
            If JK_FrmCusparty.DataGridView1.Rows.Item(2).Cells(0).Value = True Then

                a = 3
                b2csvalclicked = True
            End If
            If JK_FrmCusparty.DataGridView1.Rows.Item(3).Cells(0).Value = True Then

                a = 4
                cdnrvalclicked = True
            End If
            ' Row 4 is CDNUR. With it as the last tick, a = 5 routes the True Boolean and
            ' fnamePasor1 to the cdnur writer call.
            If JK_FrmCusparty.DataGridView1.Rows.Item(4).Cells(0).Value = True Then

                a = 5
                cdnurvalclicked = True
            End If
            If JK_FrmCusparty.DataGridView1.Rows.Item(5).Cells(0).Value = True Then

                a = 6
                exportacvalclicked = True
            End If
            If JK_FrmCusparty.DataGridView1.Rows.Item(6).Cells(0).Value = True Then

                a = 7
                cdnuraclicked = True
            End If
            If JK_FrmCusparty.DataGridView1.Rows.Item(7).Cells(0).Value = True Then

                a = 8
                hsnvalclicked = True
            End If
            If JK_FrmCusparty.DataGridView1.Rows.Item(8).Cells(0).Value = True Then

                ' Ticking both HSN and nil rated leaves a = 8. Ticking nil rated alone after B2B
                ' moves a from 1 to 9.
                If hsnvalclicked = False Then a = 9
                nilratedvalclicked = True
            End If
            If JK_FrmCusparty.DataGridView1.Rows.Item(9).Cells(0).Value = True Then

                ' Example: ticking only B2B and DOCS gives a = 10. The b2b writer then gets False,
                ' and the docs writer gets True, as it does in both of its branches anyway.
                a = 10
                docsvalclicked = True
            End If
            ' "Export all" switches back to the full path and does not set a.
            If JK_FrmCusparty.DataGridView1.Rows.Item(10).Cells(0).Value = True Then

                ' Row 10 leaves a untouched. Ticking only "EXPORT ALL TO EXCEL" therefore leaves a
                ' = 0, and the check below also lands on the full export.
                exportallvalclicked = True
                ENABLEALLGSTR1REPORTS = False
            End If
            ' When nothing is ticked, or when every row is ticked as checked next, the full export
            ' is used instead of the selected path.
            If a = 0 Then
                ' Example: closing the picker with no row ticked passes every check above without
                ' change, so a stays 0 and the full export follows.
                ENABLEALLGSTR1REPORTS = False
            End If

            ' This needs all eleven rows ticked, including row 10. That row has already set
            ' ENABLEALLGSTR1REPORTS to False, so the outcome is the same either way.
            If b2bvalclicked = True And b2clvalclicked = True And b2csvalclicked = True And cdnrvalclicked = True And cdnurvalclicked = True And exportacvalclicked = True And cdnuraclicked = True And hsnvalclicked = True And nilratedvalclicked = True And docsvalclicked = True And exportallvalclicked = True Then
                ENABLEALLGSTR1REPORTS = False
            End If

        End If


        ' The option pickers appear only for PMS and JMS. Any other project name, TRA included,
        ' runs with every flag False.
        If UCase(prjname) = "PMS" Or UCase(prjname) = "JMS" Then
            ' In defval 2, DataGridView1 carries a single credit row and DataGridView3 carries the
            ' nine inclusion options.
            If defval = 2 Then
                rptname = "Less All UnRegister Credit From B2CS And HSN"
                caption = "Select All"
                width = "600"
                report = "1"
                ' The nine entries after "|SL|" line up by position with DataGridView3 rows 0 to 8
                ' below. Each flag is bound to a row index, not to the wording, so reordering this
                ' list changes which flag each tick sets.
                rpt22qry = "|SL|Include None,Include Exempted & Nilrated In B2B & B2CL & B2CS And HSN,Include Exempted & Nilrated Only In HSN,Include Only Exempted In B2B & B2CL & B2CS And HSN,Include Exempted Only In HSN,Include Only Nilrated In B2B & B2CL & B2CS And HSN,Include NilratedOnly In HSN,Include Only Non-Gst In B2B & B2CL & B2CS And HSN,Include Non-Gst Only In HSN"
                ' The second group of arguments after rpt22qry sets up the option list with its
                ' own caption and width. CN is passed again for it.
                JK_LoadCusparty(rptname, 1, caption, width, report, 2, CN, 1, "", "", "", 0, "", "", "", 0, Nothing, rpt22qry, 1, "Select:", "600", "1", 2, CN)
                If JK_FrmCusparty.JK_Close Then
                    dmReleaseGstr1Vr1_5Run(ExcelApplication, CN)
                    ' Clearing the local reference after the helper runs means this frame no
                    ' longer holds the Excel object. The result is still Nothing.
                    ExcelApplication = Nothing
                    Exit Function
                Else
                    ' Accepting this picker always sets bOnGoingFlag in defval 2; in the other
                    ' picker it comes only from row 0.
                    bOnGoingFlag = True
                    ' This single tick sets both the B2CS credit flag and the register credit
                    ' flag.
                    If JK_FrmCusparty.DataGridView1.Rows.Item(0).Cells(0).Value = True Then
                        b2csminuscreditregister1 = True
                        bAllow_Creditforall = True
                    End If

                    ' Row 0 is the first entry after "|SL|", "Include None", and it sets
                    ' bHsnexempted. The flags follow row positions, not the entry texts.
                    If JK_FrmCusparty.DataGridView3.Rows.Item(0).Cells(0).Value = True Then
                        bHsnexempted = True

                    End If
                    If JK_FrmCusparty.DataGridView3.Rows.Item(1).Cells(0).Value = True Then
                        bHsnexemptedrated = True

                    End If
                    If JK_FrmCusparty.DataGridView3.Rows.Item(2).Cells(0).Value = True Then
                        bHsnonlyexempted = True

                    End If
                    If JK_FrmCusparty.DataGridView3.Rows.Item(3).Cells(0).Value = True Then
                        bHsnonlyexemptedrated = True

                    End If
                    If JK_FrmCusparty.DataGridView3.Rows.Item(4).Cells(0).Value = True Then
                        bHsnonlyratedsupply = True

                    End If
                    If JK_FrmCusparty.DataGridView3.Rows.Item(5).Cells(0).Value = True Then
                        bAocnilrated = True

                    End If
                    If JK_FrmCusparty.DataGridView3.Rows.Item(6).Cells(0).Value = True Then
                        bHsnonlynon_gst = True

                    End If
                    If JK_FrmCusparty.DataGridView3.Rows.Item(7).Cells(0).Value = True Then
                        bHsnnon_gst = True

                    End If
                    If JK_FrmCusparty.DataGridView3.Rows.Item(8).Cells(0).Value = True Then
                        ' Row 8, the last entry, "Include Non-Gst Only In HSN", sets
                        ' bOtherRateGst. A list shorter than nine entries would make this read
                        ' fail and jump to DataFailed.
                        bOtherRateGst = True

                    End If
                End If
            Else
                ' This picker has two credit rows in DataGridView1 and the nine inclusion options
                ' in DataGridView2 instead of DataGridView3, plus the Check1 box.
                rptname = "Less Credit(On GST Criteria),Less Credit(All)"
                caption = "Select All"
                width = "1000"
                report = "1"

                rpt22qry = "|SL|Include None,Include Exempted & Nilrated In B2B & B2CL & B2CS And HSN,Include Exempted & Nilrated Only In HSN,Include Only Exempted In B2B & B2CL & B2CS And HSN,Include Exempted Only In HSN,Include Only Nilrated In B2B & B2CL & B2CS And HSN,Include NilratedOnly In HSN,Include Only Non-Gst In B2B & B2CL & B2CS And HSN,Include Non-Gst Only In HSN"
                ' The argument layout differs from the defval 2 call: rpt22qry sits earlier, and
                ' the option list is given its own width of "1800".
                JK_LoadCusparty(rptname, 1, caption, width, report, 2, CN, 0, "", "Less Credit From B2CS", rpt22qry, 1, "Select:", "1800", "1", 2, CN)
                If JK_FrmCusparty.JK_Close Then
                    dmReleaseGstr1Vr1_5Run(ExcelApplication, CN)
                    ExcelApplication = Nothing
                    Exit Function
                Else
                    ' ElseIf makes the two credit choices exclusive. If both rows are ticked, row
                    ' 0 wins and b2csminuscreditregister1 stays False.
                    If JK_FrmCusparty.DataGridView1.Rows.Item(0).Cells(0).Value = True Then

                        ' bOnGoingFlag is later passed only to the nil rated and HSN builders. It
                        ' never reaches B2B, B2CL or B2CS.
                        bOnGoingFlag = True
                    ElseIf JK_FrmCusparty.DataGridView1.Rows.Item(1).Cells(0).Value = True Then

                        b2csminuscreditregister1 = True

                    End If
                    ' Check1 sets bAllow_Creditforall independently of the two DataGridView1 rows.
                    If JK_FrmCusparty.Check1.Checked = True Then

                        bAllow_Creditforall = True

                    End If

                    ' DataGridView2 rows 0 to 8 set the same nine flags, in the same order, as
                    ' DataGridView3 does in the defval 2 picker.
                    If JK_FrmCusparty.DataGridView2.Rows.Item(0).Cells(0).Value = True Then
                        bHsnexempted = True

                    End If
                    If JK_FrmCusparty.DataGridView2.Rows.Item(1).Cells(0).Value = True Then
                        bHsnexemptedrated = True

                    End If
                    If JK_FrmCusparty.DataGridView2.Rows.Item(2).Cells(0).Value = True Then
                        bHsnonlyexempted = True

                    End If
                    If JK_FrmCusparty.DataGridView2.Rows.Item(3).Cells(0).Value = True Then
                        bHsnonlyexemptedrated = True

                    End If
                    If JK_FrmCusparty.DataGridView2.Rows.Item(4).Cells(0).Value = True Then
                        bHsnonlyratedsupply = True

                    End If
                    If JK_FrmCusparty.DataGridView2.Rows.Item(5).Cells(0).Value = True Then
                        bAocnilrated = True

                    End If
                    If JK_FrmCusparty.DataGridView2.Rows.Item(6).Cells(0).Value = True Then
                        bHsnonlynon_gst = True

                    End If
                    If JK_FrmCusparty.DataGridView2.Rows.Item(7).Cells(0).Value = True Then
                        bHsnnon_gst = True

                    End If
                    If JK_FrmCusparty.DataGridView2.Rows.Item(8).Cells(0).Value = True Then
                        bOtherRateGst = True

                    End If
                End If
            End If
        End If
        ' Any progress bar still showing is closed before section building starts. Only defval 2
        ' opens a new one just below.
        JK_CloseProgressbar(True)
        ' For defval 2, dg is pointed at a new grid that is not on any form, so sections are built
        ' off-screen. Because dg is ByVal, the caller's grid keeps the validation exceptions.
        If defval = 2 Then
            dg = Nothing
            Dim temp As New DataGridView
            dg = New DataGridView
            ' After the three assignments, dg refers to temp. The grid made on the line before is
            ' replaced at once, so one unparented grid is left in use for every section.
            dg = temp
            ' This bar is reset after each section by JK_ReSetProgressbar. The first True it
            ' returns ends the run through the helper.
            JK_ShowProgressbar("GSTR-1 Report ", "Preparing...", frm1, 0)
        End If
        ' Full export writes every section in template order. The fifth argument is the fixed
        ' sheet position, 2 to 20, so each name must keep its number to land on the matching v1.5
        ' sheet.
        If ENABLEALLGSTR1REPORTS = False Then
            If defval = 2 Then
                ' Each defval 2 builder is a _MAIN_ variant and receives a trailing False. The
                ' other branch calls the plain _Vr1_5 builder with no such argument.
                MR_B2BGST_MAIN_Vr1_5(dg, prjname, 1, bHsnexemptedrated, bHsnonlyexempted, bHsnonlyexemptedrated, bHsnonlyratedsupply, bAocnilrated, bHsnonlynon_gst, bHsnnon_gst, bOtherRateGst, bHsnexempted, False)

                ' In defval 2, gsthsn goes to the b2b, b2cl, b2cs, cdnr, cdnur and hsn writers.
                ' The at, atadj, exemp and docs writers get Nothing or their default instead.
                asCopyToExcelMultiSheet_Vr1_5(dg, "b2b", "", ExcelApplication, False, 2, "", "", gsthsn, False, Nothing, False)
            Else
                MR_B2BGST_Vr1_5(dg, prjname, 1, bHsnexemptedrated, bHsnonlyexempted, bHsnonlyexemptedrated, bHsnonlyratedsupply, bAocnilrated, bHsnonlynon_gst, bHsnnon_gst, bOtherRateGst, bHsnexempted)
                ' The non-defval-2 writer calls pass only six arguments and rely on the defaults
                ' for the path, table and later options.
                asCopyToExcelMultiSheet_Vr1_5(dg, "b2b", "", ExcelApplication, False, 2)
            End If
            If defval = 2 Then
                ' A True result ends the run here, releasing a hidden Excel and CN but skipping
                ' the rest of the cleanup at the end.
                If JK_ReSetProgressbar("GSTR-1 Report ", "Preparing...") Then
                    dmReleaseGstr1Vr1_5Run(ExcelApplication, CN)
                    Exit Function
                End If
            End If


            ' The grid is emptied between sections so the previous section's columns and rows are
            ' not carried into the next builder or sheet.
            dg.DataSource = Nothing
            ' Rows.Clear raises an error on a data-bound DataGridView, which here would jump to
            ' DataFailed. That is why DataSource is set to Nothing on the line before.
            dg.Rows.Clear()
            dg.Columns.Clear()
            ' Amendment sheets, whose names end in "a", are always written from an emptied grid
            ' with no builder call.
            asCopyToExcelMultiSheet_Vr1_5(dg, "b2ba", "", ExcelApplication, False, 3, sheetname, "", Nothing, True)

            If defval = 2 Then
                MR_B2CLGST_MAIN_Vr1_5(dg, prjname, 1, bHsnexemptedrated, bHsnonlyexempted, bHsnonlyexemptedrated, bHsnonlyratedsupply, bAocnilrated, bHsnonlynon_gst, bHsnnon_gst, bOtherRateGst, bHsnexempted, False)
                asCopyToExcelMultiSheet_Vr1_5(dg, "b2cl", "", ExcelApplication, False, 4, "", "", gsthsn, False)
            Else
                ' Outside defval 2, the B2CL builder gets only prjname and 1. The inclusion flags
                ' chosen in the picker do not affect this sheet.
                MR_B2CLGST_Vr1_5(dg, prjname, 1)
                asCopyToExcelMultiSheet_Vr1_5(dg, "b2cl", "", ExcelApplication, False, 4)
            End If
            If defval = 2 Then
                If JK_ReSetProgressbar("GSTR-1 Report ", "Preparing...") Then
                    dmReleaseGstr1Vr1_5Run(ExcelApplication, CN)
                    Exit Function
                End If
            End If

            dg.DataSource = Nothing
            dg.Rows.Clear()
            dg.Columns.Clear()
            asCopyToExcelMultiSheet_Vr1_5(dg, "b2cla", "", ExcelApplication, False, 5, sheetname, "", Nothing, True)

            If defval = 2 Then
                ' bAllow_Creditforall reaches the B2CS builder in both branches. In defval 2 it is
                ' also the writer's last argument, which is the only writer call here that
                ' receives it.
                MR_B2CSGST_MAIN_Vr1_5(dg, prjname, 1, bAllow_Creditforall, bHsnexemptedrated, bHsnonlyexempted, bHsnonlyexemptedrated, bHsnonlyratedsupply, bAocnilrated, bHsnonlynon_gst, bHsnnon_gst, bOtherRateGst, bHsnexempted, False)
                asCopyToExcelMultiSheet_Vr1_5(dg, "b2cs", "", ExcelApplication, False, 6, "", "", gsthsn, False, Nothing, bAllow_Creditforall)
            Else
                MR_B2CSGST_Vr1_5(dg, prjname, 1, bAllow_Creditforall, bHsnexemptedrated, bHsnonlyexempted, bHsnonlyexemptedrated, bHsnonlyratedsupply, bAocnilrated, bHsnonlynon_gst, bHsnnon_gst, bOtherRateGst, bHsnexempted)

                asCopyToExcelMultiSheet_Vr1_5(dg, "b2cs", "", ExcelApplication, False, 6)
            End If
            If defval = 2 Then
                If JK_ReSetProgressbar("GSTR-1 Report ", "Preparing...") Then
                    dmReleaseGstr1Vr1_5Run(ExcelApplication, CN)
                    Exit Function
                End If
            End If


            dg.DataSource = Nothing
            dg.Rows.Clear()
            dg.Columns.Clear()
            asCopyToExcelMultiSheet_Vr1_5(dg, "b2csa", "", ExcelApplication, False, 7, sheetname, "", Nothing, True)

            If defval = 2 Then
                ' CDNR is built by MR_CDNRGST_MAIN_Vr1_5 in defval 2 and by MR_GST4_Vr1_5
                ' otherwise. Neither builder receives the picker flags.
                MR_CDNRGST_MAIN_Vr1_5(dg, False)
                asCopyToExcelMultiSheet_Vr1_5(dg, "cdnr", "", ExcelApplication, False, 8, "", "", gsthsn, False)
            Else
                MR_GST4_Vr1_5(dg)
                asCopyToExcelMultiSheet_Vr1_5(dg, "cdnr", "", ExcelApplication, False, 8)
            End If
            If defval = 2 Then
                If JK_ReSetProgressbar("GSTR-1 Report ", "Preparing...") Then
                    dmReleaseGstr1Vr1_5Run(ExcelApplication, CN)
                    Exit Function
                End If
            End If

            dg.DataSource = Nothing
            dg.Rows.Clear()
            dg.Columns.Clear()
            asCopyToExcelMultiSheet_Vr1_5(dg, "cdnra", "", ExcelApplication, False, 9, sheetname, "", Nothing, True)

            If defval = 2 Then
                MR_CDNURGST_MAIN_Vr1_5(dg, False)
                asCopyToExcelMultiSheet_Vr1_5(dg, "cdnur", "", ExcelApplication, False, 10, "", "", gsthsn, False)
            Else
                ' Unregistered credit notes come from MR_CDUNREGISTERED_Vr1_5 outside defval 2 and
                ' from MR_CDNURGST_MAIN_Vr1_5 in it.
                MR_CDUNREGISTERED_Vr1_5(dg)
                asCopyToExcelMultiSheet_Vr1_5(dg, "cdnur", "", ExcelApplication, False, 10)
            End If
            If defval = 2 Then
                If JK_ReSetProgressbar("GSTR-1 Report ", "Preparing...") Then
                    dmReleaseGstr1Vr1_5Run(ExcelApplication, CN)
                    Exit Function
                End If
            End If

            dg.DataSource = Nothing
            dg.Rows.Clear()
            dg.Columns.Clear()
            asCopyToExcelMultiSheet_Vr1_5(dg, "cdnura", "", ExcelApplication, False, 11, sheetname, "", Nothing, True)

            ' The exports builder runs the same way for both defval values, and exp is written
            ' with the same arguments as the amendment sheets.
            MR_EXPORT(dg)
            ' exp is written straight after MR_EXPORT fills dg. The grid is emptied only
            ' afterwards, for expa.
            asCopyToExcelMultiSheet_Vr1_5(dg, "exp", "", ExcelApplication, False, 12, sheetname, "", Nothing, True)
            dg.DataSource = Nothing
            dg.Rows.Clear()
            dg.Columns.Clear()
            asCopyToExcelMultiSheet_Vr1_5(dg, "expa", "", ExcelApplication, False, 13, sheetname, "", Nothing, True)
            If defval = 2 Then
                ' The atadj, exemp and docs builders follow the same Boolean pattern as
                ' MR_GST5_Vr1_5: False in defval 2 and True otherwise.
                MR_GST5_Vr1_5(dg, False)
                ' The at writer passes Nothing as its table even in defval 2, so gsthsn does not
                ' reach this sheet.
                asCopyToExcelMultiSheet_Vr1_5(dg, "at", "", ExcelApplication, False, 14, "", "", Nothing, False)
            Else
                MR_GST5_Vr1_5(dg, True)
                asCopyToExcelMultiSheet_Vr1_5(dg, "at", "", ExcelApplication, False, 14)
            End If
            If defval = 2 Then
                If JK_ReSetProgressbar("GSTR-1 Report ", "Preparing...") Then
                    dmReleaseGstr1Vr1_5Run(ExcelApplication, CN)
                    Exit Function
                End If
            End If

            dg.DataSource = Nothing
            dg.Rows.Clear()
            dg.Columns.Clear()
            asCopyToExcelMultiSheet_Vr1_5(dg, "ata", "", ExcelApplication, False, 15, sheetname, "", Nothing, True)

            If defval = 2 Then
                MR_ADVANCEADJUSTED_Vr1_5(dg, False)
                asCopyToExcelMultiSheet_Vr1_5(dg, "atadj", "", ExcelApplication, False, 16, "", "", Nothing, False)
            Else
                MR_ADVANCEADJUSTED_Vr1_5(dg, True)
                asCopyToExcelMultiSheet_Vr1_5(dg, "atadj", "", ExcelApplication, False, 16)
            End If
            If defval = 2 Then
                If JK_ReSetProgressbar("GSTR-1 Report ", "Preparing...") Then
                    dmReleaseGstr1Vr1_5Run(ExcelApplication, CN)
                    Exit Function
                End If
            End If

            dg.DataSource = Nothing
            dg.Rows.Clear()
            dg.Columns.Clear()
            asCopyToExcelMultiSheet_Vr1_5(dg, "atadja", "", ExcelApplication, False, 17, sheetname, "", Nothing, True)

            If defval = 2 Then
                ' exemp receives the two credit flags set only by the pickers' credit rows.
                ' Without a picker both are False.
                MR_NILEXEMPTEDNONGSTSUPPLIES_Vr1_5(dg, bOnGoingFlag, b2csminuscreditregister1, False)
                asCopyToExcelMultiSheet_Vr1_5(dg, "exemp", "", ExcelApplication, False, 18, "", "", Nothing, False)
            Else
                MR_NILEXEMPTEDNONGSTSUPPLIES_Vr1_5(dg, bOnGoingFlag, b2csminuscreditregister1, True)
                asCopyToExcelMultiSheet_Vr1_5(dg, "exemp", "", ExcelApplication, False, 18)
            End If
            If defval = 2 Then
                If JK_ReSetProgressbar("GSTR-1 Report ", "Preparing...") Then
                    dmReleaseGstr1Vr1_5Run(ExcelApplication, CN)
                    Exit Function
                End If
            End If

            ' TRA builds HSN with MR_GSTTMS instead of the HSN summary builders. The grid is not
            ' cleared after exemp, so the builder receives whatever exemp left in it.
            If defval = 2 Then
                If UCase(prjname) = "TRA" Then
                    ' MR_GSTTMS is called with the same arguments in both defval branches and gets
                    ' none of the inclusion or credit flags.
                    MR_GSTTMS(dg, prjname, 1)
                Else
                    ' The HSN builder is the only one that receives all nine inclusion flags
                    ' together with both credit flags.
                    MR_HSNSUMMARYGST_MAIN_Vr1_5(dg, bHsnexemptedrated, bHsnonlyexempted, bHsnonlyexemptedrated, bHsnonlyratedsupply, bAocnilrated, bHsnonlynon_gst, bHsnnon_gst, bOtherRateGst, bHsnexempted, 1, bOnGoingFlag, b2csminuscreditregister1, False)
                End If
                asCopyToExcelMultiSheet_Vr1_5(dg, "hsn", "", ExcelApplication, False, 19, "", "", gsthsn, False)
            Else
                If UCase(prjname) = "TRA" Then
                    MR_GSTTMS(dg, prjname, 1)
                Else
                    MR_HSNSUMMARY_Vr1_5(dg, bHsnexemptedrated, bHsnonlyexempted, bHsnonlyexemptedrated, bHsnonlyratedsupply, bAocnilrated, bHsnonlynon_gst, bHsnnon_gst, bOtherRateGst, bHsnexempted, 1, bOnGoingFlag, b2csminuscreditregister1)
                End If
                asCopyToExcelMultiSheet_Vr1_5(dg, "hsn", "", ExcelApplication, False, 19)
            End If

            If defval = 2 Then
                If JK_ReSetProgressbar("GSTR-1 Report ", "Preparing...") Then
                    dmReleaseGstr1Vr1_5Run(ExcelApplication, CN)
                    Exit Function
                End If
            End If
            dg.DataSource = Nothing
            dg.Rows.Clear()
            dg.Columns.Clear()

            ' docs is written last and is the only call in the full path that gets True and
            ' fnamePasor1.
            If defval = 2 Then
                MR_DOCS_Vr1_5(dg, False)
                ' The progress bar is closed before the final write in defval 2.
                JK_CloseProgressbar(True)

                ' frm1 is handed only to the docs writer. Docs is the last sheet, so every sheet
                ' before it is written by the time this call receives the path.
                asCopyToExcelMultiSheet_Vr1_5(dg, "docs", "", ExcelApplication, True, 20, "", fnamePasor1, Nothing, False, frm1)
            Else
                MR_DOCS_Vr1_5(dg, True)

                ' Outside defval 2 the docs writer gets True as its tenth argument, the value the
                ' amendment sheets use. The defval 2 call passes False there.
                asCopyToExcelMultiSheet_Vr1_5(dg, "docs", "", ExcelApplication, True, 20, "", fnamePasor1, Nothing, True, frm1)
            End If

            ' The bar was closed before the docs write, yet JK_ReSetProgressbar is still consulted
            ' once more here before the final cleanup.
            If defval = 2 Then
                If JK_ReSetProgressbar("GSTR-1 Report ", "Preparing...") Then
                    dmReleaseGstr1Vr1_5Run(ExcelApplication, CN)
                    Exit Function
                End If
            End If


        Else
            ' Unticked sections are skipped, but their amendment sheets are still written empty so
            ' the sheet positions stay filled.
            If ENABLEALLGSTR1REPORTS = True Then
                ' Example: ticking B2CL and CDNUR gives a = 5. B2B is skipped, b2ba is written
                ' empty, and B2CL is built and written with False. CDNUR then gets True with
                ' fnamePasor1, and later sections write only their empty amendment sheets.
                If defval = 2 Then
                    If b2bvalclicked = True Then
                        MR_B2BGST_MAIN_Vr1_5(dg, prjname, 1, bHsnexemptedrated, bHsnonlyexempted, bHsnonlyexemptedrated, bHsnonlyratedsupply, bAocnilrated, bHsnonlynon_gst, bHsnnon_gst, bOtherRateGst, bHsnexempted, False)
                        If a = 1 Then
                            ' a = 1 only when B2B is the single tick, because any later tick
                            ' overwrites a.
                            asCopyToExcelMultiSheet_Vr1_5(dg, "b2b", "", ExcelApplication, True, 2, "", fnamePasor1, gsthsn, False)
                        Else
                            asCopyToExcelMultiSheet_Vr1_5(dg, "b2b", "", ExcelApplication, False, 2, "", "", gsthsn, False)
                        End If
                    End If
                Else
                    If b2bvalclicked = True Then
                        MR_B2BGST_Vr1_5(dg, prjname, 1, bHsnexemptedrated, bHsnonlyexempted, bHsnonlyexemptedrated, bHsnonlyratedsupply, bAocnilrated, bHsnonlynon_gst, bHsnnon_gst, bOtherRateGst, bHsnexempted)
                        If a = 1 Then
                            asCopyToExcelMultiSheet_Vr1_5(dg, "b2b", "", ExcelApplication, True, 2, "", fnamePasor1)
                        Else
                            asCopyToExcelMultiSheet_Vr1_5(dg, "b2b", "", ExcelApplication, False, 2, "", "")
                        End If

                    End If
                End If
                If defval = 2 Then
                    If JK_ReSetProgressbar("GSTR-1 Report ", "Preparing...") Then
                        dmReleaseGstr1Vr1_5Run(ExcelApplication, CN)
                        Exit Function
                    End If
                End If
                dg.DataSource = Nothing
                dg.Rows.Clear()
                dg.Columns.Clear()
                asCopyToExcelMultiSheet_Vr1_5(dg, "b2ba", "", ExcelApplication, False, 3, sheetname, "", Nothing, True)

                If defval = 2 Then
                    If b2clvalclicked = True Then
                        ' In this branch B2CL receives every option flag as False, unlike the full
                        ' path, which passes the HSN flags.
                        MR_B2CLGST_MAIN_Vr1_5(dg, prjname, 1, False, False, False, False, False, False, False, False, False, False)
                        ' a = 2 needs B2CL as the last tick. Ticking B2CL and B2CS moves a on to
                        ' 3, so this call takes the False branch.
                        If a = 2 Then
                            asCopyToExcelMultiSheet_Vr1_5(dg, "b2cl", "", ExcelApplication, True, 4, "", fnamePasor1, gsthsn, False)
                        Else
                            asCopyToExcelMultiSheet_Vr1_5(dg, "b2cl", "", ExcelApplication, False, 4, "", "", gsthsn, False)
                        End If

                    End If
                Else
                    If b2clvalclicked = True Then
                        MR_B2CLGST_Vr1_5(dg, prjname, 1)
                        If a = 2 Then
                            asCopyToExcelMultiSheet_Vr1_5(dg, "b2cl", "", ExcelApplication, True, 4, "", fnamePasor1)
                        Else
                            asCopyToExcelMultiSheet_Vr1_5(dg, "b2cl", "", ExcelApplication, False, 4, "", "")
                        End If

                    End If
                End If
                If defval = 2 Then
                    If JK_ReSetProgressbar("GSTR-1 Report ", "Preparing...") Then
                        dmReleaseGstr1Vr1_5Run(ExcelApplication, CN)
                        Exit Function
                    End If
                End If
                dg.DataSource = Nothing
                dg.Rows.Clear()
                dg.Columns.Clear()
                asCopyToExcelMultiSheet_Vr1_5(dg, "b2cla", "", ExcelApplication, False, 5, sheetname, "", Nothing, True)

                If defval = 2 Then
                    If b2csvalclicked = True Then
                        MR_B2CSGST_MAIN_Vr1_5(dg, prjname, 1, bAllow_Creditforall, bHsnexemptedrated, bHsnonlyexempted, bHsnonlyexemptedrated, bHsnonlyratedsupply, bAocnilrated, bHsnonlynon_gst, bHsnnon_gst, bOtherRateGst, bHsnexempted, False)
                        ' a = 3 holds only when no later section is ticked. Adding CDNR, for
                        ' example, makes a = 4.
                        If a = 3 Then
                            asCopyToExcelMultiSheet_Vr1_5(dg, "b2cs", "", ExcelApplication, True, 6, "", fnamePasor1, gsthsn, False)
                        Else
                            asCopyToExcelMultiSheet_Vr1_5(dg, "b2cs", "", ExcelApplication, False, 6, "", "", gsthsn, False)
                        End If
                    End If
                Else
                    If b2csvalclicked = True Then
                        MR_B2CSGST_Vr1_5(dg, prjname, 1, bAllow_Creditforall, bHsnexemptedrated, bHsnonlyexempted, bHsnonlyexemptedrated, bHsnonlyratedsupply, bAocnilrated, bHsnonlynon_gst, bHsnnon_gst, bOtherRateGst, bHsnexempted)
                        If a = 3 Then
                            asCopyToExcelMultiSheet_Vr1_5(dg, "b2cs", "", ExcelApplication, True, 6, "", fnamePasor1)
                        Else
                            asCopyToExcelMultiSheet_Vr1_5(dg, "b2cs", "", ExcelApplication, False, 6, "", "")
                        End If
                    End If
                End If
                If defval = 2 Then
                    If JK_ReSetProgressbar("GSTR-1 Report ", "Preparing...") Then
                        dmReleaseGstr1Vr1_5Run(ExcelApplication, CN)
                        Exit Function
                    End If
                End If
                dg.DataSource = Nothing
                dg.Rows.Clear()
                dg.Columns.Clear()
                asCopyToExcelMultiSheet_Vr1_5(dg, "b2csa", "", ExcelApplication, False, 7, sheetname, "", Nothing, True)
                If defval = 2 Then
                    If cdnrvalclicked = True Then
                        MR_CDNRGST_MAIN_Vr1_5(dg, False)
                        ' With CDNR ticked last, this is the only selected call that gets True and
                        ' fnamePasor1, unless DOCS is also ticked.
                        If a = 4 Then
                            asCopyToExcelMultiSheet_Vr1_5(dg, "cdnr", "", ExcelApplication, True, 8, "", fnamePasor1, gsthsn, False)
                        Else
                            asCopyToExcelMultiSheet_Vr1_5(dg, "cdnr", "", ExcelApplication, False, 8, "", "", gsthsn, False)
                        End If

                    End If
                Else
                    If cdnrvalclicked = True Then
                        MR_GST4_Vr1_5(dg)
                        If a = 4 Then
                            asCopyToExcelMultiSheet_Vr1_5(dg, "cdnr", "", ExcelApplication, True, 8, "", fnamePasor1)
                        Else
                            asCopyToExcelMultiSheet_Vr1_5(dg, "cdnr", "", ExcelApplication, False, 8, "", "")
                        End If
                    End If
                End If
                If defval = 2 Then
                    If JK_ReSetProgressbar("GSTR-1 Report ", "Preparing...") Then
                        dmReleaseGstr1Vr1_5Run(ExcelApplication, CN)
                        Exit Function
                    End If
                End If
                dg.DataSource = Nothing
                dg.Rows.Clear()
                dg.Columns.Clear()
                asCopyToExcelMultiSheet_Vr1_5(dg, "cdnra", "", ExcelApplication, False, 9, sheetname, "", Nothing, True)

                If defval = 2 Then
                    If cdnurvalclicked = True Then
                        MR_CDNURGST_MAIN_Vr1_5(dg, False)
                        ' a = 5 means CDNUR was the last tick. Ticking AT as well moves a to 6 and
                        ' routes True to the at writer instead.
                        If a = 5 Then
                            asCopyToExcelMultiSheet_Vr1_5(dg, "cdnur", "", ExcelApplication, True, 10, "", fnamePasor1, gsthsn, False)
                        Else
                            asCopyToExcelMultiSheet_Vr1_5(dg, "cdnur", "", ExcelApplication, False, 10, "", "", gsthsn, False)
                        End If

                    End If
                Else
                    If cdnurvalclicked = True Then
                        MR_CDUNREGISTERED_Vr1_5(dg)
                        If a = 5 Then
                            asCopyToExcelMultiSheet_Vr1_5(dg, "cdnur", "", ExcelApplication, True, 10, "", fnamePasor1)
                        Else
                            asCopyToExcelMultiSheet_Vr1_5(dg, "cdnur", "", ExcelApplication, False, 10, "", "")
                        End If

                    End If
                End If
                If defval = 2 Then
                    If JK_ReSetProgressbar("GSTR-1 Report ", "Preparing...") Then
                        dmReleaseGstr1Vr1_5Run(ExcelApplication, CN)
                        Exit Function
                    End If
                End If
                dg.DataSource = Nothing
                dg.Rows.Clear()
                dg.Columns.Clear()
                asCopyToExcelMultiSheet_Vr1_5(dg, "cdnura", "", ExcelApplication, False, 11, sheetname, "", Nothing, True)
                If exportvalclicked = True Then

                    dg.DataSource = Nothing
                    dg.Rows.Clear()
                    dg.Columns.Clear()
                    If a = 11 Then
                        asCopyToExcelMultiSheet_Vr1_5(dg, "exp", "", ExcelApplication, True, 12, "", fnamePasor1, Nothing, True)
                    Else
                        asCopyToExcelMultiSheet_Vr1_5(dg, "exp", "", ExcelApplication, False, 12, sheetname, "", Nothing, True)
                    End If
                End If
                If defval = 2 Then
                    If JK_ReSetProgressbar("GSTR-1 Report ", "Preparing...") Then
                        dmReleaseGstr1Vr1_5Run(ExcelApplication, CN)
                        Exit Function
                    End If
                End If
                dg.DataSource = Nothing
                dg.Rows.Clear()
                dg.Columns.Clear()
                ' expa is written from an emptied grid whatever was ticked, which keeps sheet
                ' position 13 filled like the other amendment sheets.
                asCopyToExcelMultiSheet_Vr1_5(dg, "expa", "", ExcelApplication, False, 13, sheetname, "", Nothing, True)
                If defval = 2 Then
                    If exportacvalclicked = True Then
                        ' Both defval branches call MR_GST5_Vr1_5 with False and pass the same
                        ' writer arguments, so defval only decides whether the progress check
                        ' follows.
                        MR_GST5_Vr1_5(dg, False)
                        If a = 6 Then
                            asCopyToExcelMultiSheet_Vr1_5(dg, "at", "", ExcelApplication, True, 14, "", fnamePasor1, Nothing, True)
                        Else
                            asCopyToExcelMultiSheet_Vr1_5(dg, "at", "", ExcelApplication, False, 14, "", "", Nothing, True)
                        End If
                    End If
                Else
                    If exportacvalclicked = True Then
                        MR_GST5_Vr1_5(dg, False)
                        If a = 6 Then
                            asCopyToExcelMultiSheet_Vr1_5(dg, "at", "", ExcelApplication, True, 14, "", fnamePasor1, Nothing, True)
                        Else
                            asCopyToExcelMultiSheet_Vr1_5(dg, "at", "", ExcelApplication, False, 14, "", "", Nothing, True)
                        End If
                    End If
                End If

                If defval = 2 Then
                    If JK_ReSetProgressbar("GSTR-1 Report ", "Preparing...") Then
                        dmReleaseGstr1Vr1_5Run(ExcelApplication, CN)
                        Exit Function
                    End If
                End If
                dg.DataSource = Nothing
                dg.Rows.Clear()
                dg.Columns.Clear()
                asCopyToExcelMultiSheet_Vr1_5(dg, "ata", "", ExcelApplication, False, 15, sheetname, "", Nothing, True)

                If defval = 2 Then
                    If cdnuraclicked = True Then
                        ' a = 7 means ATADJ was the last tick. For example, ticking AT and ATADJ
                        ' gives a = 7, and the at call above takes its False branch.
                        MR_ADVANCEADJUSTED_Vr1_5(dg, False)
                        If a = 7 Then
                            asCopyToExcelMultiSheet_Vr1_5(dg, "atadj", "", ExcelApplication, True, 16, "", fnamePasor1, Nothing, True)
                        Else
                            asCopyToExcelMultiSheet_Vr1_5(dg, "atadj", "", ExcelApplication, False, 16, "", "", Nothing, True)
                        End If
                    End If
                Else
                    If cdnuraclicked = True Then
                        ' The non-defval-2 branch calls MR_ADVANCEADJUSTED, not the _Vr1_5 builder
                        ' that the full path uses.
                        MR_ADVANCEADJUSTED(dg, False)
                        If a = 7 Then
                            asCopyToExcelMultiSheet_Vr1_5(dg, "atadj", "", ExcelApplication, True, 16, "", fnamePasor1, Nothing, True)
                        Else
                            asCopyToExcelMultiSheet_Vr1_5(dg, "atadj", "", ExcelApplication, False, 16, "", "", Nothing, True)
                        End If
                    End If

                End If
                If defval = 2 Then
                    If JK_ReSetProgressbar("GSTR-1 Report ", "Preparing...") Then
                        dmReleaseGstr1Vr1_5Run(ExcelApplication, CN)
                        Exit Function
                    End If
                End If
                dg.DataSource = Nothing
                dg.Rows.Clear()
                dg.Columns.Clear()
                asCopyToExcelMultiSheet_Vr1_5(dg, "atadja", "", ExcelApplication, False, 17, sheetname, "", Nothing, True)

                If defval = 2 Then
                    If nilratedvalclicked = True Then
                        ' The same builder call and writer arguments are used in both defval
                        ' branches. a = 9 is reached only without an HSN tick, so with HSN also
                        ' ticked this write gets False.
                        MR_NILEXEMPTEDNONGSTSUPPLIES_Vr1_5(dg, bOnGoingFlag, b2csminuscreditregister1, False)
                        If a = 9 Then
                            asCopyToExcelMultiSheet_Vr1_5(dg, "exemp", "", ExcelApplication, True, 18, "", fnamePasor1)
                        Else
                            asCopyToExcelMultiSheet_Vr1_5(dg, "exemp", "", ExcelApplication, False, 18, "", "")
                        End If
                    End If
                Else
                    If nilratedvalclicked = True Then
                        MR_NILEXEMPTEDNONGSTSUPPLIES_Vr1_5(dg, bOnGoingFlag, b2csminuscreditregister1, False)
                        If a = 9 Then
                            asCopyToExcelMultiSheet_Vr1_5(dg, "exemp", "", ExcelApplication, True, 18, "", fnamePasor1)
                        Else
                            asCopyToExcelMultiSheet_Vr1_5(dg, "exemp", "", ExcelApplication, False, 18, "", "")
                        End If
                    End If
                End If
                If defval = 2 Then
                    If JK_ReSetProgressbar("GSTR-1 Report ", "Preparing...") Then
                        dmReleaseGstr1Vr1_5Run(ExcelApplication, CN)
                        Exit Function
                    End If
                End If
                If defval = 2 Then
                    ' As in the full path, the grid is not emptied between exemp and HSN, so the
                    ' HSN builder starts from whatever exemp left in dg.
                    If hsnvalclicked = True Then
                        If UCase(prjname) = "TRA" Then
                            MR_GSTTMS(dg, prjname, 1)
                        Else
                            MR_HSNSUMMARYGST_MAIN_Vr1_5(dg, bHsnexemptedrated, bHsnonlyexempted, bHsnonlyexemptedrated, bHsnonlyratedsupply, bAocnilrated, bHsnonlynon_gst, bHsnnon_gst, bOtherRateGst, bHsnexempted, 1, bOnGoingFlag, b2csminuscreditregister1, False)
                        End If
                        ' a = 8 survives a nil rated tick but not a DOCS tick. Ticking HSN and
                        ' DOCS gives a = 10, and this write then gets False.
                        If a = 8 Then
                            asCopyToExcelMultiSheet_Vr1_5(dg, "hsn", "", ExcelApplication, True, 19, "", fnamePasor1, gsthsn, False)
                        Else
                            asCopyToExcelMultiSheet_Vr1_5(dg, "hsn", "", ExcelApplication, False, 19, "", "", gsthsn, False)
                        End If
                    End If
                Else
                    If hsnvalclicked = True Then
                        If UCase(prjname) = "TRA" Then
                            MR_GSTTMS(dg, prjname, 1)
                        Else
                            MR_HSNSUMMARY_Vr1_5(dg, bHsnexemptedrated, bHsnonlyexempted, bHsnonlyexemptedrated, bHsnonlyratedsupply, bAocnilrated, bHsnonlynon_gst, bHsnnon_gst, bOtherRateGst, bHsnexempted, 1, bOnGoingFlag, b2csminuscreditregister1)
                        End If
                        If a = 8 Then
                            asCopyToExcelMultiSheet_Vr1_5(dg, "hsn", "", ExcelApplication, True, 19, "", fnamePasor1)
                        Else
                            asCopyToExcelMultiSheet_Vr1_5(dg, "hsn", "", ExcelApplication, False, 19, "", "")
                        End If
                    End If
                End If
                If defval = 2 Then
                    If JK_ReSetProgressbar("GSTR-1 Report ", "Preparing...") Then
                        dmReleaseGstr1Vr1_5Run(ExcelApplication, CN)
                        Exit Function
                    End If
                End If
                ' Both a = 10 branches pass the same arguments, so a ticked docs section always
                ' receives True and fnamePasor1, whatever was ticked last.
                If defval = 2 Then
                    If docsvalclicked = True Then
                        ' The docs step empties the grid itself, because nothing clears it after
                        ' the HSN write.
                        dg.DataSource = Nothing
                        dg.Rows.Clear()
                        dg.Columns.Clear()
                        MR_DOCS_Vr1_5(dg, False)
                        ' The bar is closed before the docs write, matching the full path in
                        ' defval 2.
                        JK_CloseProgressbar(True)
                        If a = 10 Then
                            asCopyToExcelMultiSheet_Vr1_5(dg, "docs", "", ExcelApplication, True, 20, "", fnamePasor1, Nothing, True, frm1)
                        Else
                            asCopyToExcelMultiSheet_Vr1_5(dg, "docs", "", ExcelApplication, True, 20, "", fnamePasor1, Nothing, True, frm1)
                        End If
                    End If
                Else
                    If docsvalclicked = True Then
                        dg.DataSource = Nothing
                        dg.Rows.Clear()
                        dg.Columns.Clear()
                        ' Here MR_DOCS_Vr1_5 gets False, while the full path's non-defval-2 branch
                        ' passes True.
                        MR_DOCS_Vr1_5(dg, False)
                        If a = 10 Then
                            asCopyToExcelMultiSheet_Vr1_5(dg, "docs", "", ExcelApplication, True, 20, "", fnamePasor1, Nothing, True, frm1)
                        Else
                            asCopyToExcelMultiSheet_Vr1_5(dg, "docs", "", ExcelApplication, True, 20, "", fnamePasor1, Nothing, True, frm1)
                        End If
                    End If
                End If
                If defval = 2 Then
                    If JK_ReSetProgressbar("GSTR-1 Report ", "Preparing...") Then
                        dmReleaseGstr1Vr1_5Run(ExcelApplication, CN)
                        Exit Function
                    End If
                End If

            End If
        End If

        ' Runs that end with a docs write have already closed the bar. This second close covers
        ' selected runs without a DOCS tick.
        If defval = 2 Then
            JK_CloseProgressbar(True)
        End If

        ' Reached only by runs that were not stopped early; this is where CN is closed for them.
        dg.DataSource = Nothing
        ' Only runs that reach this point close CN here. Every early exit closes it through the
        ' helper, and a run that reaches Return "" never calls the helper, so Excel stays running
        ' for the writers to have handled.
        CN.Close()
        rptname = Nothing
        caption = Nothing
        width = Nothing
        report = Nothing
        ' prjname is ByVal, so clearing it here leaves the caller's value unchanged. The same
        ' holds for the other locals reset below.
        prjname = Nothing
        bOnGoingFlag = False
        b2csminuscreditregister1 = False
        bHsnexempted = False
        bHsnexemptedrated = False
        bHsnonlyexempted = False
        bHsnonlyexemptedrated = False
        bHsnonlyratedsupply = False
        bAocnilrated = False
        bHsnonlynon_gst = False
        bHsnnon_gst = False
        bOtherRateGst = False
        ' Returning "" distinguishes a finished run from the early exits, which return Nothing,
        ' and from the declined-exceptions case, which returns 0.
        Return ""
' The Return "" above means this label is reached only through the On Error jump.
DataFailed:
        JK_CloseProgressbar(True)
        ' Err.Description is the message of the error that jumped here, shown once before cleanup.
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
        ' After the helper runs, control falls out of the function, giving Nothing. If the error
        ' came before CreateObject or the connection was made, the helper's On Error Resume Next
        ' passes over calls on Nothing.
        dmReleaseGstr1Vr1_5Run(ExcelApplication, CN)
    End Function

    ''' <summary>
    ''' Both arguments are object references passed ByVal, so the helper acts on the caller's own
    ''' Excel instance and connection.
    ''' </summary>
    Private Sub dmReleaseGstr1Vr1_5Run(ByVal ExcelApplication As Object, ByVal CN As OleDbConnection)
        ' Resume Next lets the Excel check run even when CN.Close fails, for example when CN is
        ' still Nothing.
        On Error Resume Next
        CN.Close()
        ' Only a hidden Excel is handed to MR_QuitExcel. An instance whose Visible is True is left
        ' running with its workbook open.
        If ExcelApplication.Visible = False Then MR_QuitExcel(ExcelApplication)
    End Sub


End Module
