' Builds a GSTR-1 multi-section Excel workbook. It copies the V2.0 template to a time-stamped
' file, opens that file in a hidden, late-bound Excel instance, and fills its sheets one section
' at a time. Each section routine loads rows into a DataGridView, and asCopyToExcelMultiSheet
' copies that grid to the sheet at a fixed index, from 2 (b2b) to 20 (docs); only the last copy
' call of a run passes True and the output path. defval 2 (forced for TMS) uses the *_MAIN
' routines, the gsthsn data set and a cancellable progress bar, while other defval values use the
' older routines. Flags taken from PARAMETER2 and from the JK_FrmCusparty dialog are passed down
' to the section routines.
Imports System.Runtime.CompilerServices
Imports System.Data.OleDb
Imports System.Math
Imports System.IO
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports Microsoft.VisualBasic.FileIO
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports CrystalDecisions

Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' The return value is an untyped Object. It is an empty string at normal completion, 0 when
    ''' validation aborts or is declined, False when the user chooses to open GST settings, and
    ''' Nothing on any other early exit. FastE is copied into the module-level Fast before anything
    ''' else runs.
    ''' </summary>
    Public Function dmGenerateExcelForOfflineItilityv20(frm1 As Object, dg As DataGridView, lbl As Label, FromDate As Date, ToDate As Date, Optional defval As Integer = 1, Optional prjname As String = "PMS", Optional FastE As Boolean = False)
        ' Any runtime error jumps to er, which logs it and resumes at the next statement. A
        ' failing step therefore does not stop the run, and later steps still execute with
        ' whatever state the failure left behind.
        On Error GoTo er
        Dim cnt As Object
        Dim strwhere As String
        Dim fdfrm1 As String
        Dim wdht1 As String
        Dim colid As String
        Dim dr As DialogResult = New DialogResult()
        Fast = FastE
        ' Tables left in the shared gsthsn data set by an earlier run are dropped, so the *_MAIN
        ' path starts empty.
        gsthsn.Tables.Clear()
        ' The template is looked for in OPERATION first. If it exists only in the startup folder
        ' it is moved into OPERATION, so later runs find it there. If it is in neither place, the
        ' run stops before Excel is started.
        If Not System.IO.File.Exists(Application.StartupPath & "\OPERATION\GSTR1_Excel_Workbook_Template_V2.0.xlsx") Then
            If Not System.IO.File.Exists(Application.StartupPath & "\GSTR1_Excel_Workbook_Template_V2.0.xlsx") Then
                MessageBox.Show("FILE: GSTR1_Excel_Workbook_Template_V2.0.xlsx Not Exist in PMS." _
                                & vbNewLine & "Please copy this file under folder:-" & Application.StartupPath)
                Exit Function
            Else
                ' CreateDirectory does nothing if OPERATION already exists, so the move below
                ' always has a target folder.
                System.IO.Directory.CreateDirectory(Application.StartupPath & "\OPERATION")
                System.IO.File.Move(Application.StartupPath & "\GSTR1_Excel_Workbook_Template_V2.0.xlsx", Application.StartupPath & "\OPERATION\GSTR1_Excel_Workbook_Template_V2.0.xlsx")
            End If
        End If
        ' Generated workbooks are written to OPERATION\GSTUPDATE, which is created the first time
        ' it is needed.
        If Not System.IO.Directory.Exists(Application.StartupPath & "\OPERATION\GSTUPDATE") Then
            System.IO.Directory.CreateDirectory(Application.StartupPath & "\OPERATION\GSTUPDATE")
        End If
        ' Colons are removed because Windows file names cannot contain them. "HH" is the 24-hour
        ' clock, so 21:41:07 gives the suffix "214107".
        Dim newfilenameMulitSheet As String = Application.StartupPath & "\OPERATION\GSTUPDATE\" & LTrim(RTrim("Multi_Section_Sheet" & Format(cdt2, "ddMMMyy") & TimeOfDay.ToString("HH:mm:ss").Replace(":", "")))
        newfilenameMulitSheet = newfilenameMulitSheet & ".xlsx"
        ' The escaped slash is written literally whatever the current culture's date separator is,
        ' so P_Dt1 and P_Dt2 always hold yyyy/MM/dd text, such as a year followed by /04/01 for
        ' the first of April.
        P_Dt1 = Format(FromDate, "yyyy\/MM\/dd")
        P_Dt2 = Format(ToDate, "yyyy\/MM\/dd")
        Dim excelapp As Object
        ' Late-bound COM automation, so Excel must be installed on the machine. Early exits below
        ' pass this instance to dmEndGstRun or MR_QuitExcel, except the cancel after the docs
        ' sheet, which closes only the connection.
        excelapp = CreateObject("Excel.Application")
        ' The name carries the date and the time to the second, so it matches an existing file
        ' only when an earlier run produced the same name. Answering No quits Excel and leaves;
        ' Yes lets the copy below overwrite that file.
        If System.IO.File.Exists(newfilenameMulitSheet) Then
            Dim msgrslt As DialogResult =
                    MessageBox.Show("GST Returns:- Multi Section Excel File Already Exist." & vbNewLine &
                                    "Do you want to replace?", "PMS", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
            If msgrslt = DialogResult.No Then
                MR_QuitExcel(excelapp)
                Exit Function
            End If
        End If
        ' The copy uses overwrite True and only the copy is opened, so the template stays
        ' unchanged for later runs. The opened workbook is not kept in a variable; every later
        ' step reaches it through excelapp.
        System.IO.File.Copy(Application.StartupPath & "\OPERATION\GSTR1_Excel_Workbook_Template_V2.0.xlsx", newfilenameMulitSheet, True)
        excelapp.Workbooks.Open(newfilenameMulitSheet)
        ' Excel stays hidden for the whole run; the sheets are filled through automation, not by
        ' the user.
        excelapp.Visible = False
        Dim dtgst4 As New DataTable
        Dim dtRefgst4 As New DataTable
        Dim dsGST4 As New DataSet
        Dim NewExcelFilename As String = ""
        Dim CallLstBox As String
        ' One connection serves the PARAMETER2 lookups and the dialogs. It is closed at Bottom or
        ' handed to dmEndGstRun on early exits.
        Dim connection1 As New OleDbConnection
        pmsOpenConnection(connection1)
        ' credit and creditunreg choose the credit-note routines for cdnr and cdnur, and are also
        ' passed to the exemp and HSN routines. cdt reaches only the b2cs section. The b2b, b2cl,
        ' b2cs and hsn setting flags go unchanged to each section routine.
        Dim credit As Boolean = False
        Dim creditunreg As Boolean = False
        Dim cusparty As Boolean = False
        Dim cusparty1 As Boolean = False
        Dim b2b As Boolean = False
        Dim b2cl As Boolean = False
        Dim b2cs As Boolean = False
        Dim cdnr As Boolean = False
        Dim cdnur As Boolean = False
        Dim exp As Boolean = False
        Dim at As Boolean = False
        Dim adj As Boolean = False
        Dim expt As Boolean = False
        Dim nil As Boolean = False
        Dim hsn As Boolean = False
        Dim docs As Boolean = False
        Dim dtt1 As New DataTable
        Dim strs As String = ""
        Dim cdt As Boolean = False
        Dim dr1 As Integer = 0
        Dim dr2 As Integer = 0
        Dim b2bsetting1 As Boolean = False
        Dim b2bsetting2 As Boolean = False
        Dim b2bsetting3 As Boolean = False
        Dim b2bsetting4 As Boolean = False
        Dim b2bsetting5 As Boolean = False
        Dim b2bsetting6 As Boolean = False
        Dim b2clsetting1 As Boolean = False
        Dim b2csssetting1 As Boolean = False
        Dim b2clsetting2 As Boolean = False
        Dim hsnsetting1 As Boolean = False

        ' Only PMS and TMS get option dialogs; any other prjname continues with every flag False.
        ' TMS always runs with defval 2, whatever the caller passed.
        If UCase(prjname) = "PMS" Or UCase(prjname) = "TMS" Then
            If prjname = "TMS" Then
                defval = 2
            End If
            ' Under PMS, defval 2 reads the two stored credit-note settings and shows a ten-option
            ' dialog. Under TMS, the inner Else shows no dialog.
            If defval = 2 Then
                If prjname = "PMS" Then
                    ' A FieldValue1 greater than zero turns the setting on. A missing row or a
                    ' non-numeric value leaves it off, because Val returns 0 for text that does
                    ' not begin with a number.
                    strs = "Select [FieldValue1] from PARAMETER2 where ucase(fieldname1)='GSTCREDITLESSREGPARTY'"
                    dtt1.Dispose()
                    dtt1 = New DataTable
                    dtt1 = pmsFillTable(strs, connection1)
                    If dtt1.Rows.Count > 0 Then
                        If Val(dtt1.Rows(0)("FieldValue1").ToString) > 0 Then
                            credit = True
                        End If
                    End If
                    strs = "Select [FieldValue1] from PARAMETER2 where ucase(fieldname1)='GSTCREDITLESSUNREGPARTY'"
                    dtt1.Dispose()
                    dtt1 = New DataTable
                    dtt1 = pmsFillTable(strs, connection1)
                    If dtt1.Rows.Count > 0 Then
                        If Val(dtt1.Rows(0)("FieldValue1").ToString) > 0 Then
                            creditunreg = True
                            ' On this path cdt follows the unregistered setting, so b2cs gets the
                            ' same credit choice as cdnur.
                            cdt = True
                        End If
                    End If
                    ' The four branches differ only in where the |SL| prefix goes: it precedes
                    ' each item whose stored setting is on. For example, credit on and creditunreg
                    ' off prefixes only the registered item. The ticks read back afterwards are
                    ' compared with these same settings.
                    If credit And creditunreg Then
                        strwhere = "|SL|Registered Party Report (Include Credit),|SL|UnRegistered Party Report (Include Credit)"
                        fdfrm1 = "Select All"
                        wdht1 = "2000,2000"
                        colid = "1,1"
                    ElseIf credit And Not creditunreg Then
                        strwhere = "|SL|Registered Party Report (Include Credit),UnRegistered Party Report (Include Credit)"
                        fdfrm1 = "Select All"
                        wdht1 = "2000,2000"
                        colid = "1,1"
                    ElseIf Not credit And creditunreg Then
                        strwhere = "Registered Party Report (Include Credit),|SL|UnRegistered Party Report (Include Credit)"
                        fdfrm1 = "Select All"
                        wdht1 = "2000,2000"
                        colid = "1,1"
                    ElseIf Not credit And Not creditunreg Then
                        strwhere = "Registered Party Report (Include Credit),UnRegistered Party Report (Include Credit)"
                        fdfrm1 = "Select All"
                        wdht1 = "2000,2000"
                        colid = "1,1"
                    End If
                    ' Ten options, read back below as rows 0 to 9 of DataGridView3. The tenth,
                    ' "HSN Summary From B2B Only", appears only in this list and is the only
                    ' source of hsnsetting1.
                    CallLstBox = "|SL|Include None,Include Exempted & Nilrated In B2B & B2CL & B2CS And HSN," &
                            "Include Exempted & Nilrated Only In HSN," &
                            "Include Only Exempted In B2B & B2CL & B2CS And HSN," &
                            "Include Exempted Only In HSN," &
                            "Include Only Nilrated In B2B & B2CL & B2CS And HSN," &
                            "Include NilratedOnly In HSN," &
                            "Include Only Non-Gst In B2B & B2CL & B2CS And HSN," &
                            "Include Non-Gst Only In HSN," &
                            "HSN Summary From B2B Only"
                    ' The dialog's results do not come back from this call. They are read
                    ' afterwards from JK_FrmCusparty's JK_Close flag and its grids.
                    JK_LoadCusparty(strwhere, 1, fdfrm1, wdht1, colid, 1, connection1, 1, "", "", "", 0, "", "", "", 0, Nothing,
                                    CallLstBox, 1, "Select:", "600", "1", 2, connection1, "", 0, "", "", "", 0, Nothing, "",
                                    0, 0, 0, 0, 0, 0, 0)
                    ' When JK_Close is True the run ends here, releasing Excel and the connection
                    ' and returning Nothing.
                    If JK_FrmCusparty.JK_Close = True Then
                        dmEndGstRun(excelapp, connection1)
                        excelapp = Nothing
                        Exit Function
                    End If
                    Dim sbool As String
                    ' Row 0 is the registered-party item and row 1 the unregistered one, following
                    ' the order in strwhere.
                    If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
                        cusparty1 = True        ''CREDIT REGISTARED PARTY LESS FROM B2B/CDNR CONSIDER= TRUE
                    End If
                    If JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                        cusparty = True        ''CREDIT UNREGISTARED PARTY LESS FROM B2B/CDNR CONSIDER= TRUE
                    End If
                    ' cusparty1 and cusparty are used only for this comparison. If either tick
                    ' differs from its stored setting, the user is warned, but the run keeps the
                    ' stored credit and creditunreg whatever was ticked.
                    If credit <> cusparty1 Or creditunreg <> cusparty Then
                        sbool = Space(2) & "Changes In Credit Note Selection For Register Or" + vbNewLine _
                                & Space(2) & " UnRegister Party To Prepare GSTR-1 Is Not Allowed Here. " & vbNewLine _
                                & Space(5) & "To Change The Setting Go To->Settings->Gst Parameters"
                        Dim msgrslt As Integer
                        msgrslt = brimeRa.ShowCustomeMsgBoxJK(sbool, "&Open Gst Setting,&Ok! Prepare GSTR-1", "Credit Note Setting Not Allowed Here!", "", "1",
                                                                 enmMsgBoxStyle.MsgInfo, 25, Nothing, Nothing, Nothing)
                        ' Answer 1 ("Open Gst Setting") opens the GST parameter form as an MDI
                        ' child, releases Excel and the connection, and returns False. Any other
                        ' answer carries on with the stored settings.
                        If msgrslt = 1 Then
                            Dim crform As New pmsFrmGSTParameter
                            crform.MdiParent = MdiForm
                            MRV_CreditSetting4regunregparty(crform, connection1.ConnectionString)
                            crform.Show()
                            dmEndGstRun(excelapp, connection1)
                            Return False
                        End If
                    End If
                    ' Rows 0 to 9 map, in order, to b2bsetting1 to 5, b2clsetting1, b2csssetting1,
                    ' b2bsetting6, b2clsetting2 and hsnsetting1. The row order must stay in step
                    ' with the order of CallLstBox.
                    If JK_FrmCusparty.DataGridView3.Rows(0).Cells(0).Value = True Then
                        b2bsetting1 = True      '' INCLUDE BLANK GSTIN; <TABLE_NS>B2B NOT CONSIDER= TRUE
                    End If
                    If JK_FrmCusparty.DataGridView3.Rows(1).Cells(0).Value = True Then
                        b2bsetting2 = True      '' INCLUDE EXEMPTED GOODS IN ABOVER; <TABLE_NS>B2B NOT CONSIDER= TRUE
                    End If
                    If JK_FrmCusparty.DataGridView3.Rows(2).Cells(0).Value = True Then
                        b2bsetting3 = True      '' INCLUDE ONLY EXEMPTED GOODS IN ABOVER; <TABLE_NS>B2B NOT CONSIDER= TRUE
                    End If
                    If JK_FrmCusparty.DataGridView3.Rows(3).Cells(0).Value = True Then
                        b2bsetting4 = True      '' INCLUDE ONLY NILL GOODS IN ABOVer; <TABLE_NS>B2B NOT CONSIDER= TRUE
                    End If
                    If JK_FrmCusparty.DataGridView3.Rows(4).Cells(0).Value = True Then
                        b2bsetting5 = True     '' INCLUDE ONLY NONGST GOODS IN ABOVer; <B2C(Small)> NOT CONSIDER= TRUE
                    End If
                    If JK_FrmCusparty.DataGridView3.Rows(5).Cells(0).Value = True Then
                        b2clsetting1 = True     '' CONSIDER EXEMPTED GST <TABLE_NS> [SELL_INV_PRODUCT tABLE Name] M.GSTTYPE= E
                    End If
                    If JK_FrmCusparty.DataGridView3.Rows(6).Cells(0).Value = True Then
                        b2csssetting1 = True     '' CONSIDER EXEMPTED GST <TABLE_NS> [SELL_INV_PRODUCT tABLE Name] M.GSTTYPE= E
                    End If
                    If JK_FrmCusparty.DataGridView3.Rows(7).Cells(0).Value = True Then
                        b2bsetting6 = True     '' CONSIDER Nilrated GST <TABLE_NS> [SELL_INV_PRODUCT tABLE Name] M.GSTTYPE= NIL
                    End If
                    If JK_FrmCusparty.DataGridView3.Rows(8).Cells(0).Value = True Then
                        b2clsetting2 = True     '' CONSIDER Nilrated GST <TABLE_NS> [SELL_INV_PRODUCT tABLE Name] M.GSTTYPE= NIL
                    End If
                    If JK_FrmCusparty.DataGridView3.Rows(9).Cells(0).Value = True Then
                        hsnsetting1 = True
                    End If
                Else
                    ' TMS path. No dialog is shown in this call, so JK_Close holds whatever the
                    ' form last set. The credit and inclusion flags are then forced off;
                    ' b2bsetting1 keeps its initial False.
                    If JK_FrmCusparty.JK_Close = True Then
                        dmEndGstRun(excelapp, connection1)
                        excelapp = Nothing
                        Exit Function
                    End If
                    credit = False

                    creditunreg = False
                    cdt = False
                    b2bsetting2 = False
                    b2bsetting3 = False
                    b2bsetting4 = False
                    b2bsetting5 = False
                    b2clsetting1 = False
                    b2csssetting1 = False
                    b2bsetting6 = False
                    b2clsetting2 = False
                End If
            Else
                ' Non-2 path: a two-item credit list, a B2CS check box and a nine-item inclusion
                ' list with no preselected credit item.
                strwhere = "Less Credit(On GST Criteria),Less Credit(All)"
                fdfrm1 = "Select All"
                wdht1 = "1000"
                colid = "1"
                CallLstBox = "|SL|Include None,Include Exempted & Nilrated In B2B & B2CL & B2CS And HSN," &
                            "Include Exempted & Nilrated Only In HSN," &
                            "Include Only Exempted In B2B & B2CL & B2CS And HSN," &
                            "Include Exempted Only In HSN," &
                            "Include Only Nilrated In B2B & B2CL & B2CS And HSN," &
                            "Include NilratedOnly In HSN," &
                            "Include Only Non-Gst In B2B & B2CL & B2CS And HSN," &
                            "Include Non-Gst Only In HSN"
                ' Results again come back through JK_FrmCusparty: DataGridView1 for the credit
                ' rows, Check1 for B2CS, and DataGridView2 for the inclusion options.
                JK_LoadCusparty(strwhere, 1, fdfrm1, wdht1, colid, 2, connection1, 0, "",
                                "Less Credit From B2CS", CallLstBox, 1, "Select:", "1800", "1", 2, connection1, "", 0, "", "", "", 0, Nothing,
                                "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)
                If JK_FrmCusparty.JK_Close = True Then
                    dmEndGstRun(excelapp, connection1)
                    excelapp = Nothing
                    Exit Function
                Else
                    ' The ElseIf makes the two credit rows exclusive. If both are ticked, only
                    ' credit is set and creditunreg stays False.
                    If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
                        credit = True        ''CREDIT REGISTARED PARTY LESS FROM B2B/CDNR CONSIDER= TRUE
                    ElseIf JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                        creditunreg = True        ''CREDIT UNREGISTARED PARTY LESS FROM B2B/CDNR CONSIDER= TRUE
                    End If

                    If JK_FrmCusparty.Check1.Checked = True Then
                        cdt = True        '' CREDIT GSTR-1 LESS FROM B2CS
                    End If
                    ' Rows 0 to 8 set the same flags as rows 0 to 8 of the PMS list. There is no
                    ' tenth row here, so hsnsetting1 stays False.
                    If JK_FrmCusparty.DataGridView2.Rows(0).Cells(0).Value = True Then
                        b2bsetting1 = True      '' INCLUDE BLANK GSTIN; <TABLE_NS>B2B NOT CONSIDER= TRUE
                    End If
                    If JK_FrmCusparty.DataGridView2.Rows(1).Cells(0).Value = True Then
                        b2bsetting2 = True      '' INCLUDE EXEMPTED GOODS IN ABOVER; <TABLE_NS>B2B NOT CONSIDER= TRUE
                    End If
                    If JK_FrmCusparty.DataGridView2.Rows(2).Cells(0).Value = True Then
                        b2bsetting3 = True      '' INCLUDE ONLY EXEMPTED GOODS IN ABOVER; <TABLE_NS>B2B NOT CONSIDER= TRUE
                    End If
                    If JK_FrmCusparty.DataGridView2.Rows(3).Cells(0).Value = True Then
                        b2bsetting4 = True      '' INCLUDE ONLY NILL GOODS IN ABOVer; <TABLE_NS>B2B NOT CONSIDER= TRUE
                    End If
                    If JK_FrmCusparty.DataGridView2.Rows(4).Cells(0).Value = True Then
                        b2bsetting5 = True     '' INCLUDE ONLY NONGST GOODS IN ABOVer; <B2C(Small)> NOT CONSIDER= TRUE
                    End If
                    If JK_FrmCusparty.DataGridView2.Rows(5).Cells(0).Value = True Then
                        b2clsetting1 = True     '' CONSIDER EXEMPTED GST <TABLE_NS> [SELL_INV_PRODUCT tABLE Name] M.GSTTYPE= E
                    End If
                    If JK_FrmCusparty.DataGridView2.Rows(6).Cells(0).Value = True Then
                        b2csssetting1 = True     '' CONSIDER EXEMPTED GST <TABLE_NS> [SELL_INV_PRODUCT tABLE Name] M.GSTTYPE= E
                    End If
                    If JK_FrmCusparty.DataGridView2.Rows(7).Cells(0).Value = True Then
                        b2bsetting6 = True     '' CONSIDER Nilrated GST <TABLE_NS> [SELL_INV_PRODUCT tABLE Name] M.GSTTYPE= NIL
                    End If
                    If JK_FrmCusparty.DataGridView2.Rows(8).Cells(0).Value = True Then
                        b2clsetting2 = True     '' CONSIDER Nilrated GST <TABLE_NS> [SELL_INV_PRODUCT tABLE Name] M.GSTTYPE= NIL
                    End If
                End If
            End If
        End If
        ' With defval 2, the HSN summary is built first. HSNVLD is set and control jumps to
        ' hsndocs, which clears HSNVLD and jumps back to gstvalidation; the later pass through
        ' hsndocs writes the hsn sheet. For prjname TRA, hsndocs uses MR_GSTTMS, does not loop
        ' back, and continues straight to docs.
        If defval = 2 Then
            HSNVLD = True
            GoTo hsndocs
        End If
' Validation runs only for PMS, and its rows land in the dg the caller passed.
gstvalidation:
        If prjname = "PMS" Then
            cnt = Nothing
            ' The result is compared with a string below, so cnt is expected to hold text.
            cnt = MRV_GstValidationReport_Main(dg, lbl, True, FromDate, ToDate, Nothing, Nothing, False, False, Nothing, "", "GST_VALIDATION", 1, frm1, False, "", Nothing, "Register Wise", False)
            ' EXITPMS from the validation report aborts the run and returns 0.
            If cnt = "EXITPMS" Then
                dmEndGstRun(excelapp, connection1)
                Return 0
            End If
            ' More than one row means exceptions were found. Zero rows with gbool False prompts
            ' that none were found. Exactly one row, or zero rows with gbool True, matches neither
            ' branch, and the run continues without a prompt.
            If dg.RowCount > 1 Then
                ''Set final report to focus point.
                frm1.SplitContainer1.Panel2.Visible = False
                frm1.SplitContainer1.Panel1.Dock = DockStyle.Fill
                dr = MessageBox.Show("Exception Found In Data!!" & vbNewLine &
                        "Do You Want To Generate GSTR-1 Report Anyway?", "GSTR1", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                If dr = vbNo Then
                    dmEndGstRun(excelapp, connection1)
                    Return 0
                End If
            ElseIf dg.RowCount <= 0 And gbool = False Then
                dr = MessageBox.Show("No Error Found!!" & vbNewLine &
                        "Proceed To Generate GSTR-1 Report", "GSTR1", MessageBoxButtons.OKCancel, MessageBoxIcon.None)
                If dr = vbCancel Then
                    dmEndGstRun(excelapp, connection1)
                    Exit Function
                Else
                    frm1.SplitContainer1.Panel2.Visible = True
                End If
            End If
        End If
        ' Closes any progress bar left from validation before the sections are built.
        JK_CloseProgressbar(True)
        If defval = 2 Then
            ' dg is a by-value parameter, so pointing it at a new grid leaves the caller's grid,
            ' with its validation rows, untouched. All later sections on the defval 2 path fill
            ' this off-form grid.
            Dim jk = New DataGridView
            dg = Nothing
            jk = New DataGridView
            dg = New DataGridView
            dg = jk
            JK_ShowProgressbar("GSTR-1 Report ", "Preparing...", frm1, 0, 0, "", False)
        End If
        ' Under PMS, every section is written below in sheet order. Any other prjname jumps to
        ' exeHSN.
        If hsn = False Then
            If prjname = "PMS" Then
                If defval = 2 Then
                    ' Sheet 2 is b2b. The defval 2 copy passes gsthsn and False where the older
                    ' path passes Nothing and True; the same pairing recurs for b2cl, b2cs, cdnr,
                    ' cdnur and hsn.
                    MR_B2BGST_MAIN(dg, prjname, 1, b2bsetting2, b2bsetting3, b2bsetting4, b2bsetting5, b2clsetting1, b2csssetting1, b2bsetting6, b2clsetting2, b2bsetting1, False, "PMS")
                    asCopyToExcelMultiSheet(dg, "b2b", "", excelapp, False, 2, "", "", gsthsn, False, Nothing, False, "", False, False)
                Else
                    MR_B2BGST(dg, prjname, 1, b2bsetting2, b2bsetting3, b2bsetting4, b2bsetting5, b2clsetting1, b2csssetting1, b2bsetting6, b2clsetting2, b2bsetting1)
                    asCopyToExcelMultiSheet(dg, "b2b", "", excelapp, False, 2, "", "", Nothing, True, Nothing, False, "", False, False)
                End If
                ' Between sections on the defval 2 path, a True result from JK_ReSetProgressbar
                ' ends the run and releases Excel and the connection.
                If defval = 2 Then
                    If JK_ReSetProgressbar("GSTR-1 Report ", "Preparing...", 0, 0, "", -1) Then
                        dmEndGstRun(excelapp, connection1)
                        Exit Function
                    End If
                End If
                ' The grid is emptied before each amendment sheet (b2ba, b2cla, b2csa, cdnra,
                ' cdnura, expa, ata, atadja). Each of those sheets is therefore copied from an
                ' empty grid, and the next section routine fills dg afresh.
                dg.DataSource = Nothing
                dg.Rows.Clear()
                dg.Columns.Clear()
                asCopyToExcelMultiSheet(dg, "b2ba", "", excelapp, False, 3, NewExcelFilename, "", Nothing, True, Nothing, False, "", False, False)
                If defval = 2 Then
                    MR_B2CLGST_MAIN(dg, prjname, 1, b2bsetting2, b2bsetting3, b2bsetting4, b2bsetting5, b2clsetting1, b2csssetting1, b2bsetting6, b2clsetting2, b2bsetting1, False, "PMS")
                    asCopyToExcelMultiSheet(dg, "b2cl", "", excelapp, False, 4, "", "", gsthsn, False, Nothing, False, "", False, False)
                Else
                    MR_B2CLGST(dg, prjname, 1, b2bsetting2, b2bsetting3, b2bsetting4, b2bsetting5, b2clsetting1, b2csssetting1, b2bsetting6, b2clsetting2, b2bsetting1)
                    asCopyToExcelMultiSheet(dg, "b2cl", "", excelapp, False, 4, "", "", Nothing, True, Nothing, False, "", False, False)
                End If
                If defval = 2 Then
                    If JK_ReSetProgressbar("GSTR-1 Report ", "Preparing...", 0, 0, "", -1) Then
                        dmEndGstRun(excelapp, connection1)
                        Exit Function
                    End If
                End If
                dg.DataSource = Nothing
                dg.Rows.Clear()
                dg.Columns.Clear()
                asCopyToExcelMultiSheet(dg, "b2cla", "", excelapp, False, 5, NewExcelFilename, "", Nothing, True, Nothing, False, "", False, False)
                If defval = 2 Then
                    MR_B2CSGST_MAIN(dg, prjname, 1, cdt, b2bsetting2, b2bsetting3, b2bsetting4, b2bsetting5, b2clsetting1, b2csssetting1, b2bsetting6, b2clsetting2, b2bsetting1, False, "PMS")
                    ' Only the b2cs copy on the defval 2 path receives cdt; the older path passes
                    ' False in that position.
                    asCopyToExcelMultiSheet(dg, "b2cs", "", excelapp, False, 6, "", "", gsthsn, False, Nothing, cdt, "", False, False)
                Else
                    MR_B2CSGST(dg, prjname, 1, cdt, b2bsetting2, b2bsetting3, b2bsetting4, b2bsetting5, b2clsetting1, b2csssetting1, b2bsetting6, b2clsetting2, b2bsetting1)
                    asCopyToExcelMultiSheet(dg, "b2cs", "", excelapp, False, 6, "", "", Nothing, True, Nothing, False, "", False, False)
                End If
                If defval = 2 Then
                    If JK_ReSetProgressbar("GSTR-1 Report ", "Preparing...", 0, 0, "", -1) Then
                        dmEndGstRun(excelapp, connection1)
                        Exit Function
                    End If
                End If
                dg.DataSource = Nothing
                dg.Rows.Clear()
                dg.Columns.Clear()
                asCopyToExcelMultiSheet(dg, "b2csa", "", excelapp, False, 7, NewExcelFilename, "", Nothing, True, Nothing, False, "", False, False)
                ' MR_CDNRGST_MAIN fills cdnr only when defval is 2 and the stored
                ' registered-credit setting is on. Otherwise MR_GST4 fills it, including on the
                ' non-2 path when the registered credit row was ticked.
                If defval = 2 And credit Then
                    MR_CDNRGST_MAIN(dg, False)
                    asCopyToExcelMultiSheet(dg, "cdnr", "", excelapp, False, 8, "", "", gsthsn, False, Nothing, False, "", False, False)
                Else
                    MR_GST4(dg)
                    asCopyToExcelMultiSheet(dg, "cdnr", "", excelapp, False, 8, "", "", Nothing, True, Nothing, False, "", False, False)
                End If
                If defval = 2 Then
                    If JK_ReSetProgressbar("GSTR-1 Report ", "Preparing...", 0, 0, "", -1) Then
                        dmEndGstRun(excelapp, connection1)
                        Exit Function
                    End If
                End If
                dg.DataSource = Nothing
                dg.Rows.Clear()
                dg.Columns.Clear()
                asCopyToExcelMultiSheet(dg, "cdnra", "", excelapp, False, 9, NewExcelFilename, "", Nothing, True, Nothing, False, "", False, False)
                ' The same rule applies to cdnur with creditunreg: MR_CDNURGST_MAIN fills it on
                ' defval 2 with the setting on, and MR_CDUNREGISTERED fills it otherwise.
                If defval = 2 And creditunreg Then
                    MR_CDNURGST_MAIN(dg, False)
                    asCopyToExcelMultiSheet(dg, "cdnur", "", excelapp, False, 10, "", "", gsthsn, False, Nothing, False, "", False, False)
                Else
                    MR_CDUNREGISTERED(dg)
                    asCopyToExcelMultiSheet(dg, "cdnur", "", excelapp, False, 10, "", "", Nothing, True, Nothing, False, "", False, False)
                End If
                If defval = 2 Then
                    If JK_ReSetProgressbar("GSTR-1 Report ", "Preparing...", 0, 0, "", -1) Then
                        dmEndGstRun(excelapp, connection1)
                        Exit Function
                    End If
                End If
                dg.DataSource = Nothing
                dg.Rows.Clear()
                dg.Columns.Clear()
                asCopyToExcelMultiSheet(dg, "cdnura", "", excelapp, False, 11, NewExcelFilename, "", Nothing, True, Nothing, False, "", False, False)
                ' Exports use MR_EXPORT on both paths, and no progress check follows them.
                MR_EXPORT(dg)
                asCopyToExcelMultiSheet(dg, "exp", "", excelapp, False, 12, NewExcelFilename, "", Nothing, True, Nothing, False, "", False, False)
                dg.DataSource = Nothing
                dg.Rows.Clear()
                dg.Columns.Clear()
                asCopyToExcelMultiSheet(dg, "expa", "", excelapp, False, 13, NewExcelFilename, "", Nothing, True, Nothing, False, "", False, False)
                ' For at, atadj and exemp, the section routine gets False on the defval 2 path and
                ' True otherwise, and the copy call's tenth argument follows the same choice.
                If defval = 2 Then
                    MR_GST5(dg, False)
                    asCopyToExcelMultiSheet(dg, "at", "", excelapp, False, 14, "", "", Nothing, False, Nothing, False, "", False, False)
                Else
                    MR_GST5(dg, True)
                    asCopyToExcelMultiSheet(dg, "at", "", excelapp, False, 14, "", "", Nothing, True, Nothing, False, "", False, False)
                End If
                If defval = 2 Then
                    If JK_ReSetProgressbar("GSTR-1 Report ", "Preparing...", 0, 0, "", -1) Then
                        dmEndGstRun(excelapp, connection1)
                        Exit Function
                    End If
                End If
                dg.DataSource = Nothing
                dg.Rows.Clear()
                dg.Columns.Clear()
                asCopyToExcelMultiSheet(dg, "ata", "", excelapp, False, 15, NewExcelFilename, "", Nothing, True, Nothing, False, "", False, False)
                If defval = 2 Then
                    MR_ADVANCEADJUSTED(dg, False)
                    asCopyToExcelMultiSheet(dg, "atadj", "", excelapp, False, 16, "", "", Nothing, False, Nothing, False, "", False, False)
                Else
                    MR_ADVANCEADJUSTED(dg, True)
                    asCopyToExcelMultiSheet(dg, "atadj", "", excelapp, False, 16, "", "", Nothing, True, Nothing, False, "", False, False)
                End If
                If defval = 2 Then
                    If JK_ReSetProgressbar("GSTR-1 Report ", "Preparing...", 0, 0, "", -1) Then
                        dmEndGstRun(excelapp, connection1)
                        Exit Function
                    End If
                End If
                dg.DataSource = Nothing
                dg.Rows.Clear()
                dg.Columns.Clear()
                asCopyToExcelMultiSheet(dg, "atadja", "", excelapp, False, 17, NewExcelFilename, "", Nothing, True, Nothing, False, "", False, False)
                If defval = 2 Then
                    ' exemp also receives both credit flags, so the credit-note choice affects
                    ' this section as well.
                    MR_NILEXEMPTEDNONGSTSUPPLIES(dg, credit, creditunreg, False)
                    asCopyToExcelMultiSheet(dg, "exemp", "", excelapp, False, 18, "", "", Nothing, False, Nothing, False, "", False, False)
                Else
                    MR_NILEXEMPTEDNONGSTSUPPLIES(dg, credit, creditunreg, True)
                    asCopyToExcelMultiSheet(dg, "exemp", "", excelapp, False, 18, "", "", Nothing, True, Nothing, False, "", False, False)
                End If
                If defval = 2 Then
                    If JK_ReSetProgressbar("GSTR-1 Report ", "Preparing...", 0, 0, "", -1) Then
                        dmEndGstRun(excelapp, connection1)
                        Exit Function
                    End If
                End If
            Else
                GoTo exeHSN
            End If
        Else
            GoTo Bottom
        End If

' On PMS with defval 2 this label is reached twice: first through HSNVLD to build the HSN summary
' before validation, then in order after exemp to write sheet 19.
hsndocs:
        If defval = 2 Then
            If UCase(prjname) = "TRA" Then
                MR_GSTTMS(dg, prjname, 1)
            Else
                ' hsnsetting1 is passed only here and is True only when row 9 of the PMS dialog
                ' was ticked.
                MR_HSNSUMMARYGST_MAIN(dg, b2bsetting2, b2bsetting3, b2bsetting4, b2bsetting5, b2clsetting1, b2csssetting1, b2bsetting6, b2clsetting2, b2bsetting1, 1, credit, creditunreg, False, "PMS", hsnsetting1)
                If HSNVLD = True Then
                    HSNVLD = False
                    GoTo gstvalidation
                End If
            End If
            asCopyToExcelMultiSheet(dg, "hsn", "", excelapp, False, 19, "", "", gsthsn, False, Nothing, False, "", False, False)
        Else
            If UCase(prjname) = "TRA" Then
                MR_GSTTMS(dg, prjname, 1)
            Else
                ' The non-2 path passes the credit flags to MR_HSNSUMMARY as well, but passes no
                ' hsnsetting1.
                MR_HSNSUMMARY(dg, b2bsetting2, b2bsetting3, b2bsetting4, b2bsetting5, b2clsetting1, b2csssetting1, b2bsetting6, b2clsetting2, b2bsetting1, 1, credit, creditunreg)
            End If
            asCopyToExcelMultiSheet(dg, "hsn", "", excelapp, False, 19, "", "", Nothing, True, Nothing, False, "", False, False)
        End If
        If defval = 2 Then
            If JK_ReSetProgressbar("GSTR-1 Report ", "Preparing...", 0, 0, "", -1) Then
                dmEndGstRun(excelapp, connection1)
                Exit Function
            End If
        End If
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        ' docs is the final sheet (20). Its copy passes True, the output path and frm1, where
        ' every earlier section copy passes False and an empty path. On the defval 2 path the
        ' progress bar is closed just before this copy.
        If defval = 2 Then
            MR_DOCS(dg, False)
            JK_CloseProgressbar(True)
            asCopyToExcelMultiSheet(dg, "docs", "", excelapp, True, 20, "", newfilenameMulitSheet, Nothing, False, frm1, False, "", False, False)
        Else
            MR_DOCS(dg, True)
            asCopyToExcelMultiSheet(dg, "docs", "", excelapp, True, 20, "", newfilenameMulitSheet, Nothing, True, frm1, False, "", False, False)
        End If
        ' If JK_ReSetProgressbar reports True after docs, only the connection is closed before
        ' leaving.
        If defval = 2 Then
            If JK_ReSetProgressbar("GSTR-1 Report ", "Preparing...", 0, 0, "", -1) Then
                connection1.Close()
                Exit Function
            End If
        End If
        ' Skips exeHSN, which is reached only by the jump from the non-PMS branch above.
        GoTo Bottom
exeHSN:
        ' TMS writes only the b2b, b2cl, b2cs and hsn sheets, reusing dg without emptying it
        ' between sections. Its hsn copy is the final one that passes True and the output path.
        ' Any other prjname reaching this point writes nothing and falls through to Bottom.
        If prjname = "TMS" Then
            MR_B2BGST_MAIN(dg, prjname, 1, b2bsetting2, b2bsetting3, b2bsetting4, b2bsetting5, b2clsetting1, b2csssetting1, b2bsetting6, b2clsetting2, b2bsetting1, False, prjname)
            asCopyToExcelMultiSheet(dg, "b2b", "", excelapp, False, 2, "", "", gsthsn, False, Nothing, False, "", False, False)
            MR_B2CLGST_MAIN(dg, prjname, 1, b2bsetting2, b2bsetting3, b2bsetting4, b2bsetting5, b2clsetting1, b2csssetting1, b2bsetting6, b2clsetting2, b2bsetting1, False, prjname)
            asCopyToExcelMultiSheet(dg, "b2cl", "", excelapp, False, 4, "", "", gsthsn, False, Nothing, False, "", False, False)
            MR_B2CSGST_MAIN(dg, prjname, 1, cdt, b2bsetting2, b2bsetting3, b2bsetting4, b2bsetting5, b2clsetting1, b2csssetting1, b2bsetting6, b2clsetting2, b2bsetting1, False, prjname)
            asCopyToExcelMultiSheet(dg, "b2cs", "", excelapp, False, 6, "", "", gsthsn, False, Nothing, cdt, "", False, False)
            ' Here the HSN routine receives the actual prjname and False for the last flag,
            ' whereas hsndocs passes "PMS" and hsnsetting1.
            MR_HSNSUMMARYGST_MAIN(dg, b2bsetting2, b2bsetting3, b2bsetting4, b2bsetting5, b2clsetting1, b2csssetting1, b2bsetting6, b2clsetting2, b2bsetting1, 1, credit, creditunreg, False, prjname, False)
            JK_CloseProgressbar(True)
            asCopyToExcelMultiSheet(dg, "hsn", "", excelapp, True, 19, "", newfilenameMulitSheet, Nothing, False, frm1, False, "", False, False)
        End If
Bottom:
        ' Bottom is shared by the normal finish and the jumps above. It closes the defval 2
        ' progress bar, detaches the grid's data and closes the connection.
        If defval = 2 Then
            JK_CloseProgressbar(True)
        End If
        dg.DataSource = Nothing
        connection1.Close()
        strwhere = Nothing
        fdfrm1 = Nothing
        wdht1 = Nothing
        colid = Nothing
        prjname = Nothing
        credit = False
        creditunreg = False
        b2bsetting1 = False
        b2bsetting2 = False
        b2bsetting3 = False
        b2bsetting4 = False
        b2bsetting5 = False
        b2clsetting1 = False
        b2csssetting1 = False
        b2bsetting6 = False
        b2clsetting2 = False
        ' Normal completion returns an empty string, which callers can tell apart from the 0,
        ' False and Nothing of the early exits.
        dmGenerateExcelForOfflineItilityv20 = ""
        Exit Function
er:
        ' Errors are logged under the name dmGenerateExcelforOfflineItility, and Resume Next then
        ' continues with the statement after the one that failed.
        objErr.pmsRuntimeExceptionTracker(Err, "dmGenerateExcelforOfflineItility", True)
        Resume Next
    End Function
End Module
