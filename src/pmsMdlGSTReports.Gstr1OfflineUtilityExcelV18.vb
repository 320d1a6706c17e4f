' Builds a GSTR-1 offline-utility workbook. It makes sure the V1.8 template sits under OPERATION,
' copies it to a time-stamped file under OPERATION\GSTUPDATE and opens that copy in a late-bound
' Excel instance. Report options come from PARAMETER2 and from the JK_FrmCusparty dialog. MR_
' routines then fill sections into the grid, and asCopyToExcelMultiSheet writes each one under a
' sheet number. With defval 2 the HSN summary runs first and jumps back, through the one-shot
' HSNVLD flag, before validation and the sections run. One OleDb connection and the Excel object
' live for the whole run, and most early exits after both exist release them through dmEndGstRun.
Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' frm1 is late bound and must expose SplitContainer1, because the validation step uses it. The
    ''' function declares no return type, so it returns Object: an empty string on a normal run,
    ''' False when the GST settings form is opened, 0 after validation is exited or declined, and
    ''' Nothing from the other early exits. defval 2 selects the _MAIN section routines, a progress
    ''' bar and the HSN prepass, and prjname "TMS" forces defval to 2.
    ''' </summary>
    Function dmGenerateExcelForOfflineItility_Vr1_8(frm1 As Object, dg As DataGridView, lbl As Label, FromDate As Date, ToDate As Date, Optional defval As Integer = 1, Optional prjname As String = "PMS")
        ' Any runtime error is logged at PROC_ERR and execution resumes at the next statement, so
        ' a failing step does not stop later sections and no error reaches the caller.
        On Error GoTo PROC_ERR
        Dim vform2Begin As String
        Dim vform2End As String
        Dim vform2Width As String
        Dim vForm2GridType As String
        Dim vForm2AllowSkip As String
        Dim vform2List As String

        Dim objExcel
        Dim mFOLDER As String
        Dim ans As DialogResult

        ans = Nothing
        ' gsthsn is cleared before anything runs, so tables from an earlier run are not handed to
        ' the sheet-writer calls that receive it.
        gsthsn.Tables.Clear()
        ' The template is used from OPERATION, and the startup-folder files are examined only when
        ' it is missing there. Three cases end the run with a message: none of the five known
        ' files present, only older pms-prefixed templates present, or V1.8 itself absent (for
        ' example when only the plain V1.5 file exists).
        If Not System.IO.File.Exists((Application.StartupPath & "\OPERATION\" & "GSTR1_Excel_Workbook_Template_V1.8.xlsx")) Then
            If System.IO.File.Exists((Application.StartupPath & "\" & "pmsGSTR1_Excel_Workbook_Template-V1.1.xlsx")) = False And System.IO.File.Exists((Application.StartupPath & "\" & "pmsGSTR1_Excel_Workbook_Template-V1.4.xlsx")) = False And System.IO.File.Exists((Application.StartupPath & "\" & "pmsGSTR1_Excel_Workbook_Template-V1.5.xlsx")) = False And System.IO.File.Exists((Application.StartupPath & "\" & "GSTR1_Excel_Workbook_Template_V1.5.xlsx")) = False And System.IO.File.Exists((Application.StartupPath & "\" & "GSTR1_Excel_Workbook_Template_V1.8.xlsx")) = False Then
                MessageBox.Show("FILE: GSTR1_Excel_Workbook_Template_V1.8.xlsx Not Exist in PMS." & vbNewLine & "Please copy this file under folder:-" & Application.StartupPath())
                Exit Function
            ElseIf (System.IO.File.Exists((Application.StartupPath & "\" & "pmsGSTR1_Excel_Workbook_Template-V1.1.xlsx")) Or System.IO.File.Exists((Application.StartupPath & "\" & "pmsGSTR1_Excel_Workbook_Template-V1.4.xlsx")) Or System.IO.File.Exists((Application.StartupPath & "\" & "pmsGSTR1_Excel_Workbook_Template-V1.5.xlsx"))) And System.IO.File.Exists((Application.StartupPath & "\" & "GSTR1_Excel_Workbook_Template_V1.5.xlsx")) = False And System.IO.File.Exists((Application.StartupPath & "\" & "GSTR1_Excel_Workbook_Template_V1.8.xlsx")) = False Then
                MessageBox.Show(" You have older Version of Excel " & vbNewLine & "FILE: GSTR1_Excel_Workbook_Template_V1.5.xlsx Not Exist in PMS." & vbNewLine & "Please copy this file under folder:-" & Application.StartupPath())
                Exit Function
            ElseIf System.IO.File.Exists((Application.StartupPath & "\" & "GSTR1_Excel_Workbook_Template_V1.8.xlsx")) = False Then
                MessageBox.Show("FILE: GSTR1_Excel_Workbook_Template_V1.8.xlsx Not Exist in PMS." & vbNewLine & "Please copy this file under folder:-" & Application.StartupPath())
                Exit Function
            End If
            ' Moving rather than copying leaves V1.8 only under OPERATION, so later runs pass the
            ' test above and skip these checks.
            System.IO.Directory.CreateDirectory(Application.StartupPath & "\OPERATION")
            System.IO.File.Move((Application.StartupPath & "\" & "GSTR1_Excel_Workbook_Template_V1.8.xlsx"), (Application.StartupPath & "\OPERATION\" & "GSTR1_Excel_Workbook_Template_V1.8.xlsx"))
        End If

        ' The output folder is created on demand so that the copy below always has a target
        ' directory.
        If Not System.IO.Directory.Exists((Application.StartupPath & "\OPERATION\" & "GSTUPDATE")) Then
            System.IO.Directory.CreateDirectory(Application.StartupPath & "\OPERATION\" & "GSTUPDATE")
        End If
        ' The name ends in the cdt2 date and a 24-hour clock time with colons removed, so 15:25:09
        ' becomes "152509". A name that repeats reaches the replace prompt below.
        mFOLDER = Application.StartupPath & "\OPERATION\" & "GSTUPDATE\" & LTrim(RTrim("Multi_Section_Sheet" & Format(cdt2, "ddMMMyy") & TimeOfDay.ToString("HH:mm:ss").Replace(":", ""))) & ".xlsx"

        ' The backslash escapes the slash, so it is written literally rather than as the culture's
        ' date separator: four-digit year, then two-digit month and day. P_Dt1 and P_Dt2 are set
        ' here at module level rather than passed to the section routines.
        P_Dt1 = Format(FromDate, "yyyy\/MM\/dd")
        P_Dt2 = Format(ToDate, "yyyy\/MM\/dd")
        ' objExcel is typed Object, so every Workbooks call on it is resolved at run time against
        ' the Excel installed on the machine.
        objExcel = CreateObject("Excel.Application")
        Dim Msg As DialogResult
        Dim lastcolname As String

        ' Declining the replace prompt quits Excel with MR_QuitExcel; the connection has not been
        ' opened yet at this point.
        If System.IO.File.Exists(mFOLDER) Then
            Msg = MessageBox.Show("GST Returns:- Multi Section Excel File Already Exist." & vbNewLine & "Do you want to replace?", "PMS", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
            If Msg = vbNo Then
                MR_QuitExcel(objExcel)
                Exit Function
            End If
        End If
        ' Overwrite is True so that a Yes at the prompt replaces the old file. The copy is opened,
        ' never the template itself, so the template stays untouched.
        System.IO.File.Copy(Application.StartupPath & "\OPERATION\" & "GSTR1_Excel_Workbook_Template_V1.8.xlsx", mFOLDER, True)
        objExcel.Workbooks.Open(mFOLDER)

        Dim dtGSTParameter As New DataTable
        Dim gstprmt As New DataTable
        Dim dslph As New DataSet
        Dim Nillserial As String = ""   'For Nill Report
        Dim objcon As New OleDb.OleDbConnection
        ' This single connection serves the PARAMETER2 reads and is handed to the dialog; it is
        ' closed at the end of the run or inside dmEndGstRun.
        Call pmsOpenConnection(objcon)
        Dim IncludeCrNt4Regpt As Boolean = False
        Dim IncludeCrNt4Unregpt As Boolean = False
        Dim copycrnotb2bcdnr As Boolean = False
        Dim copycrnotb2ccdnur As Boolean = False
        Dim chkcommonecomgstn As Boolean = False
        Dim isAmtSL As Boolean = False
        Dim isRateSL As Boolean = False
        Dim isCessSL As Boolean = False
        Dim a14 As Boolean = False
        Dim isPlaceSupplySL As Boolean = False
        Dim isRNOSL As Boolean = False
        Dim iseinvoice As Boolean = False
        Dim iseinvtntr As Boolean = False
        Dim oSLAmt As Boolean = False
        dtGSTParameter = New DataTable
        Dim strCrNtSettingFromRegUnReg As String = ""
        Dim IsCdnrTrnsctn As Boolean = False
        Dim chksetng As Integer = 0
        Dim dflregtype As VariantType
        Dim crnotessetting As Integer = 0
        Dim oBolHSNSummary As Boolean = False
        Dim chkregunreg As Boolean = False
        Dim chksellupopt As Boolean = False
        Dim chkegpopt As Boolean = False
        Dim pmschk2 As Boolean = False
        Dim tmschk2 As Boolean = False
        Dim pmschk3 As Boolean = False
        Dim pmschk4 As Boolean = False
        Dim tmschk3 As Boolean = False
        Dim tmschk4 As Boolean = False
        Dim pmschk9 As Boolean = False
        Dim oBOLhsnatmain As Boolean = False
        Dim tmschk9 As Boolean = False

        ' The outer test ignores case, but the inner comparisons with "TMS" and "PMS" are exact.
        ' Any other prjname, such as "TRA", skips the option dialogs and keeps every flag False.
        If (UCase(prjname) = "PMS") Or (UCase(prjname) = "TMS") Then
            If prjname = "TMS" Then
                defval = 2
            End If
            If defval = 2 Then
                If prjname = "PMS" Then
                    strCrNtSettingFromRegUnReg = "Select [FieldValue1] from PARAMETER2 where ucase(fieldname1)='GSTCREDITLESSREGPARTY'"
                    dtGSTParameter.Dispose()
                    dtGSTParameter = New DataTable
                    dtGSTParameter = pmsFillTable(strCrNtSettingFromRegUnReg, objcon)
                    ' A setting counts as on when Val of FieldValue1 is above zero. So "1" enables
                    ' it, while a missing row, a blank, "0" or non-numeric text leaves it off.
                    If dtGSTParameter.Rows.Count > 0 Then
                        If Val(dtGSTParameter.Rows(0)("FieldValue1").ToString()) > 0 Then
                            IncludeCrNt4Regpt = True
                        End If
                    End If
                    strCrNtSettingFromRegUnReg = "Select [FieldValue1] from PARAMETER2 where ucase(fieldname1)='GSTCREDITLESSUNREGPARTY'"
                    dtGSTParameter.Dispose()
                    dtGSTParameter = New DataTable
                    dtGSTParameter = pmsFillTable(strCrNtSettingFromRegUnReg, objcon)
                    If dtGSTParameter.Rows.Count > 0 Then
                        If Val(dtGSTParameter.Rows(0)("FieldValue1").ToString()) > 0 Then
                            IncludeCrNt4Unregpt = True
                            ' The unregistered credit setting also turns on oSLAmt, which later
                            ' goes to the b2cs routine and to the b2cs sheet write.
                            oSLAmt = True
                        End If
                    End If

                    ' The four branches differ only in which of the two entries carries the |SL|
                    ' prefix. It is placed on exactly those entries whose PARAMETER2 setting is
                    ' on.
                    If IncludeCrNt4Regpt = True And IncludeCrNt4Unregpt = True Then
                        vform2Begin = "|SL|Registered Party Report (Include Credit),|SL|UnRegistered Party Report (Include Credit)"
                        vform2End = "Select All"
                        vform2Width = "2000,2000"
                        vForm2GridType = "1,1"
                    ElseIf IncludeCrNt4Regpt = True And IncludeCrNt4Unregpt = False Then
                        vform2Begin = "|SL|Registered Party Report (Include Credit),UnRegistered Party Report (Include Credit)"
                        vform2End = "Select All"
                        vform2Width = "2000,2000"
                        vForm2GridType = "1,1"
                    ElseIf IncludeCrNt4Regpt = False And IncludeCrNt4Unregpt = True Then
                        vform2Begin = "Registered Party Report (Include Credit),|SL|UnRegistered Party Report (Include Credit)"
                        vform2End = "Select All"
                        vform2Width = "2000,2000"
                        vForm2GridType = "1,1"
                    ElseIf IncludeCrNt4Regpt = False And IncludeCrNt4Unregpt = False Then
                        vform2Begin = "Registered Party Report (Include Credit),UnRegistered Party Report (Include Credit)"
                        vform2End = "Select All"
                        vform2Width = "2000,2000"
                        vForm2GridType = "1,1"
                    End If
                    ' This list has ten options. The list built for other defval values lacks the
                    ' last one, HSN Summary From B2B Only.
                    vform2List = "|SL|Include None,Include Exempted & Nilrated In B2B & B2CL & B2CS And HSN,Include Exempted & Nilrated Only In HSN,Include Only Exempted In B2B & B2CL & B2CS And HSN,Include Exempted Only In HSN,Include Only Nilrated In B2B & B2CL & B2CS And HSN,Include NilratedOnly In HSN,Include Only Non-Gst In B2B & B2CL & B2CS And HSN,Include Non-Gst Only In HSN,HSN Summary From B2B Only"

                    JK_LoadCusparty(vform2Begin, 1, vform2End, vform2Width, vForm2GridType, 1, objcon, 1, "", "", "", 0, "", "", "", 0, Nothing, vform2List, 1, "Select:", "600", "1", 2, objcon, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)
                    ' Closing the dialog ends the run, and dmEndGstRun receives both the Excel
                    ' object and the connection.
                    If JK_FrmCusparty.JK_Close Then
                        dmEndGstRun(objExcel, objcon)
                        objExcel = Nothing
                        Exit Function
                    End If
                    ' Rows 0 and 1 of DataGridView1 are read in the order of the two vform2Begin
                    ' entries: registered first, then unregistered.
                    If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
                        copycrnotb2bcdnr = True
                    End If
                    If JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                        copycrnotb2ccdnur = True
                    End If
                    ' A notice appears when the ticks differ from the stored settings in either
                    ' row. Example: the registered setting is on but its row is unticked, so True
                    ' = False gives False and the notice shows. Either way, the credit flags used
                    ' later stay the ones read from PARAMETER2.
                    If ((IncludeCrNt4Regpt = copycrnotb2bcdnr) = False) Or (IncludeCrNt4Unregpt = copycrnotb2ccdnur) = False Then
                        Dim strcrnote As String
                        strcrnote = Space(2) & "Changes In Credit Note Selection For Register Or" & vbNewLine &
                            Space(2) & " UnRegister Party To Prepare GSTR-1 Is Not Allowed Here. " & vbNewLine &
                            Space(5) & "To Change The Setting Go To->Settings->Gst Parameters"
                        chksetng = ShowCustomeMsgBoxJK(strcrnote, "&Open Gst Setting,&Ok! Prepare GSTR-1", "Credit Note Setting Not Allowed Here!", "", "1", enmMsgBoxStyle.MsgInfo, 25, Nothing, Nothing, Nothing)
                        ' Choice 1 opens the GST parameter form as an MDI child, ends this run and
                        ' returns False. Any other choice continues with the stored settings.
                        If chksetng = 1 Then
                            Dim frmXX As New pmsFrmGSTParameter
                            frmXX.MdiParent = MdiForm
                            MRV_CreditSetting4regunregparty(frmXX, objcon.ConnectionString)
                            frmXX.Show()
                            dmEndGstRun(objExcel, objcon)
                            Return False
                        End If
                    End If
                    ' DataGridView3 rows 0 to 9 map by index to the option flags. Row 9,
                    ' IsCdnrTrnsctn, is read only on this path and reaches only the HSN summary
                    ' routine.
                    If JK_FrmCusparty.DataGridView3.Rows(0).Cells(0).Value = True Then
                        chkcommonecomgstn = True
                    End If
                    If JK_FrmCusparty.DataGridView3.Rows(1).Cells(0).Value = True Then
                        isAmtSL = True
                    End If
                    If JK_FrmCusparty.DataGridView3.Rows(2).Cells(0).Value = True Then
                        isRateSL = True
                    End If
                    If JK_FrmCusparty.DataGridView3.Rows(3).Cells(0).Value = True Then
                        isCessSL = True
                    End If
                    If JK_FrmCusparty.DataGridView3.Rows(4).Cells(0).Value = True Then
                        a14 = True
                    End If
                    If JK_FrmCusparty.DataGridView3.Rows(5).Cells(0).Value = True Then
                        isPlaceSupplySL = True
                    End If
                    If JK_FrmCusparty.DataGridView3.Rows(6).Cells(0).Value = True Then
                        isRNOSL = True
                    End If
                    If JK_FrmCusparty.DataGridView3.Rows(7).Cells(0).Value = True Then
                        iseinvoice = True
                    End If
                    If JK_FrmCusparty.DataGridView3.Rows(8).Cells(0).Value = True Then
                        iseinvtntr = True
                    End If
                    If JK_FrmCusparty.DataGridView3.Rows(9).Cells(0).Value = True Then
                        IsCdnrTrnsctn = True
                    End If
                Else
                    ' No dialog is loaded on this path. JK_Close is read as the form currently
                    ' holds it, and every option flag is then forced False.
                    If JK_FrmCusparty.JK_Close Then
                        dmEndGstRun(objExcel, objcon)
                        objExcel = Nothing
                        Exit Function
                    End If
                    IncludeCrNt4Regpt = False
                    IncludeCrNt4Unregpt = False
                    oSLAmt = False
                    isAmtSL = False
                    isRateSL = False
                    isCessSL = False
                    a14 = False
                    isPlaceSupplySL = False
                    isRNOSL = False
                    iseinvoice = False
                    iseinvtntr = False
                End If
            Else
                ' This dialog is loaded in mode 2 with one width column. Its first grid offers the
                ' two Less Credit choices, and Check1 carries the B2CS less-credit choice into
                ' oSLAmt.
                vform2Begin = "Less Credit(On GST Criteria),Less Credit(All)"
                vform2End = "Select All"
                vform2Width = "1000"
                vForm2GridType = "1"
                vform2List = "|SL|Include None,Include Exempted & Nilrated In B2B & B2CL & B2CS And HSN,Include Exempted & Nilrated Only In HSN,Include Only Exempted In B2B & B2CL & B2CS And HSN,Include Exempted Only In HSN,Include Only Nilrated In B2B & B2CL & B2CS And HSN,Include NilratedOnly In HSN,Include Only Non-Gst In B2B & B2CL & B2CS And HSN,Include Non-Gst Only In HSN"
                JK_LoadCusparty(vform2Begin, 1, vform2End, vform2Width, vForm2GridType, 2, objcon, 0, "", "Less Credit From B2CS", vform2List, 1, "Select:", "1800", "1", 2, objcon, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)
                If JK_FrmCusparty.JK_Close Then
                    dmEndGstRun(objExcel, objcon)
                    objExcel = Nothing
                    Exit Function
                End If
                ' The ElseIf makes the two credit flags exclusive: when both rows are ticked, only
                ' IncludeCrNt4Regpt becomes True.
                If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
                    IncludeCrNt4Regpt = True
                ElseIf JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                    IncludeCrNt4Unregpt = True
                End If
                If JK_FrmCusparty.Check1.Checked = True Then
                    oSLAmt = True
                End If

                ' DataGridView2 rows 0 to 8 map by index to the same flags that DataGridView3 sets
                ' on the PMS path, without the CDNR row.
                If JK_FrmCusparty.DataGridView2.Rows(0).Cells(0).Value = True Then
                    chkcommonecomgstn = True
                End If
                If JK_FrmCusparty.DataGridView2.Rows(1).Cells(0).Value = True Then
                    isAmtSL = True
                End If
                If JK_FrmCusparty.DataGridView2.Rows(2).Cells(0).Value = True Then
                    isRateSL = True
                End If
                If JK_FrmCusparty.DataGridView2.Rows(3).Cells(0).Value = True Then
                    isCessSL = True
                End If
                If JK_FrmCusparty.DataGridView2.Rows(4).Cells(0).Value = True Then
                    a14 = True
                End If
                If JK_FrmCusparty.DataGridView2.Rows(5).Cells(0).Value = True Then
                    isPlaceSupplySL = True
                End If
                If JK_FrmCusparty.DataGridView2.Rows(6).Cells(0).Value = True Then
                    isRNOSL = True
                End If
                If JK_FrmCusparty.DataGridView2.Rows(7).Cells(0).Value = True Then
                    iseinvoice = True
                End If
                If JK_FrmCusparty.DataGridView2.Rows(8).Cells(0).Value = True Then
                    iseinvtntr = True
                End If
            End If
        End If
        ' With defval 2 the HSN summary is computed first. Setting HSNVLD makes the code at lblhsn
        ' jump back to Returntxt once and clear the flag, so the second visit writes the hsn
        ' sheet.
        If defval = 2 Then
            HSNVLD = True
            GoTo lblhsn
        End If
Returntxt:
        If prjname = "PMS" Then
            Dim ch3 As Object
            ch3 = Nothing
            ' The validation report fills the caller's grid, and its row count picks the prompt
            ' below. A count of exactly 1 takes neither branch and continues without any prompt.
            ch3 = MRV_GstValidationReport_Main(dg, lbl, True, FromDate, ToDate, Date.MinValue, Date.MinValue, False, False, Nothing, "", "GST_VALIDATION", 1, frm1, False, "", Nothing, "Register Wise", False)
            ' EXITPMS from the validation ends the run and returns 0.
            If ch3 = "EXITPMS" Then
                dmEndGstRun(objExcel, objcon)
                Return 0
            ElseIf dg.RowCount > 1 Then
                ' The lower panel is hidden so that the exception rows fill the form while the
                ' user decides.
                frm1.SplitContainer1.Panel2.Visible = False
                frm1.SplitContainer1.Panel1.Dock = DockStyle.Fill
                ans = MessageBox.Show("Exception Found In Data!!" & vbNewLine & "Do You Want To Generate GSTR-1 Report Anyway?", "GSTR1", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                If ans = vbNo Then
                    dmEndGstRun(objExcel, objcon)
                    Return 0
                End If
            ElseIf gbool = False And dg.RowCount <= 0 Then
                ans = MessageBox.Show("No Error Found!!" & vbNewLine & "Proceed To Generate GSTR-1 Report", "GSTR1", MessageBoxButtons.OKCancel, MessageBoxIcon.None)
                If ans = vbCancel Then
                    dmEndGstRun(objExcel, objcon)
                    Exit Function
                End If
                frm1.SplitContainer1.Panel2.Visible = True
            End If
        End If
        Call JK_CloseProgressbar(True)
        ' dg is repointed to a new grid that sits on no form, so section data no longer lands in
        ' the caller's validation grid. The net effect of the four assignments is that dg refers
        ' to dg2. The caller's own reference is unchanged because dg is passed ByVal.
        If defval = 2 Then
            Dim dg2 As New DataGridView
            dg = Nothing
            dg2 = New DataGridView
            dg = New DataGridView
            dg = dg2
            JK_ShowProgressbar("GSTR-1 Report ", "Preparing...", frm1, 0, 0, "", False)
        End If


        ' The numbers passed to asCopyToExcelMultiSheet run in section order: b2b 2, b2ba 3, b2cl
        ' 4, b2cla 5, b2cs 6, b2csa 7, cdnr 8, cdnra 9, cdnur 10, cdnura 11, exp 12, expa 13, at
        ' 14, ata 15, atadj 16, atadja 17, exemp 18, hsn 19, docs 20.
        If (oBolHSNSummary = False) Then
            If prjname = "PMS" Then
                If defval = 2 Then
                    ' For b2b, b2cl and b2cs, defval 2 pairs the _MAIN routine with gsthsn and a
                    ' False tenth argument. The other path uses the older routine with Nothing and
                    ' True.
                    MR_B2BGST_MAIN(dg, prjname, 1, isAmtSL, isRateSL, isCessSL, a14, isPlaceSupplySL, isRNOSL, iseinvoice, iseinvtntr, chkcommonecomgstn, False, "PMS")
                    asCopyToExcelMultiSheet(dg, "b2b", "", objExcel, False, 2, "", "", gsthsn, False, Nothing, False, "", False, False)
                Else
                    MR_B2BGST(dg, prjname, 1, isAmtSL, isRateSL, isCessSL, a14, isPlaceSupplySL, isRNOSL, iseinvoice, iseinvtntr, chkcommonecomgstn)
                    asCopyToExcelMultiSheet(dg, "b2b", "", objExcel, False, 2, "", "", Nothing, True, Nothing, False, "", False, False)
                End If
                If defval = 2 Then
                    ' A True result from the progress-bar reset ends the run through dmEndGstRun.
                    ' This check follows most sections on the defval 2 path.
                    If JK_ReSetProgressbar("GSTR-1 Report ", "Preparing...", 0, 0, "", -1) Then
                        dmEndGstRun(objExcel, objcon)
                        Exit Function
                    End If
                End If
                ' The data source, rows and columns are all cleared, so the b2ba amendment sheet
                ' is written from a grid with no data.
                dg.DataSource = Nothing
                dg.Rows.Clear()
                dg.Columns.Clear()
                asCopyToExcelMultiSheet(dg, "b2ba", "", objExcel, False, 3, Nillserial, "", Nothing, True, Nothing, False, "", False, False)
                If defval = 2 Then
                    MR_B2CLGST_MAIN(dg, prjname, 1, isAmtSL, isRateSL, isCessSL, a14, isPlaceSupplySL, isRNOSL, iseinvoice, iseinvtntr, chkcommonecomgstn, False, "PMS")
                    asCopyToExcelMultiSheet(dg, "b2cl", "", objExcel, False, 4, "", "", gsthsn, False, Nothing, False, "", False, False)
                Else
                    MR_B2CLGST(dg, prjname, 1, isAmtSL, isRateSL, isCessSL, a14, isPlaceSupplySL, isRNOSL, iseinvoice, iseinvtntr, chkcommonecomgstn)
                    asCopyToExcelMultiSheet(dg, "b2cl", "", objExcel, False, 4, "", "", Nothing, True, Nothing, False, "", False, False)
                End If

                If defval = 2 Then
                    If JK_ReSetProgressbar("GSTR-1 Report ", "Preparing...", 0, 0, "", -1) Then
                        dmEndGstRun(objExcel, objcon)
                        Exit Function
                    End If
                End If
                dg.DataSource = Nothing
                dg.Rows.Clear()
                dg.Columns.Clear()
                asCopyToExcelMultiSheet(dg, "b2cla", "", objExcel, False, 5, Nillserial, "", Nothing, True, Nothing, False, "", False, False)
                If defval = 2 Then
                    MR_B2CSGST_MAIN(dg, prjname, 1, oSLAmt, isAmtSL, isRateSL, isCessSL, a14, isPlaceSupplySL, isRNOSL, iseinvoice, iseinvtntr, chkcommonecomgstn, False, "PMS")
                    ' Only on this path does oSLAmt also reach the sheet writer; the older path
                    ' passes False.
                    asCopyToExcelMultiSheet(dg, "b2cs", "", objExcel, False, 6, "", "", gsthsn, False, Nothing, oSLAmt, "", False, False)
                Else
                    MR_B2CSGST(dg, prjname, 1, oSLAmt, isAmtSL, isRateSL, isCessSL, a14, isPlaceSupplySL, isRNOSL, iseinvoice, iseinvtntr, chkcommonecomgstn)
                    asCopyToExcelMultiSheet(dg, "b2cs", "", objExcel, False, 6, "", "", Nothing, True, Nothing, False, "", False, False)
                End If

                If defval = 2 Then
                    If JK_ReSetProgressbar("GSTR-1 Report ", "Preparing...", 0, 0, "", -1) Then
                        dmEndGstRun(objExcel, objcon)
                        Exit Function
                    End If
                End If
                dg.DataSource = Nothing
                dg.Rows.Clear()
                dg.Columns.Clear()
                asCopyToExcelMultiSheet(dg, "b2csa", "", objExcel, False, 7, Nillserial, "", Nothing, True, Nothing, False, "", False, False)
                ' The _MAIN credit-note routine runs only when defval is 2 and the registered
                ' setting is on. Otherwise MR_GST4 fills cdnr, whatever defval is.
                If defval = 2 And IncludeCrNt4Regpt Then
                    MR_CDNRGST_MAIN(dg, False)
                    asCopyToExcelMultiSheet(dg, "cdnr", "", objExcel, False, 8, "", "", gsthsn, False, Nothing, False, "", False, False)
                Else
                    MR_GST4(dg)
                    asCopyToExcelMultiSheet(dg, "cdnr", "", objExcel, False, 8, "", "", Nothing, True, Nothing, False, "", False, False)
                End If

                If defval = 2 Then
                    If JK_ReSetProgressbar("GSTR-1 Report ", "Preparing...", 0, 0, "", -1) Then
                        dmEndGstRun(objExcel, objcon)
                        Exit Function
                    End If
                End If
                dg.DataSource = Nothing
                dg.Rows.Clear()
                dg.Columns.Clear()
                asCopyToExcelMultiSheet(dg, "cdnra", "", objExcel, False, 9, Nillserial, "", Nothing, True, Nothing, False, "", False, False)
                ' The same rule applies to unregistered notes: MR_CDNURGST_MAIN needs both defval
                ' 2 and IncludeCrNt4Unregpt, otherwise MR_CDUNREGISTERED runs.
                If defval = 2 And IncludeCrNt4Unregpt Then
                    MR_CDNURGST_MAIN(dg, False)
                    asCopyToExcelMultiSheet(dg, "cdnur", "", objExcel, False, 10, "", "", gsthsn, False, Nothing, False, "", False, False)
                Else
                    MR_CDUNREGISTERED(dg)
                    asCopyToExcelMultiSheet(dg, "cdnur", "", objExcel, False, 10, "", "", Nothing, True, Nothing, False, "", False, False)
                End If

                If defval = 2 Then
                    If JK_ReSetProgressbar("GSTR-1 Report ", "Preparing...", 0, 0, "", -1) Then
                        dmEndGstRun(objExcel, objcon)
                        Exit Function
                    End If
                End If
                dg.DataSource = Nothing
                dg.Rows.Clear()
                dg.Columns.Clear()
                asCopyToExcelMultiSheet(dg, "cdnura", "", objExcel, False, 11, Nillserial, "", Nothing, True, Nothing, False, "", False, False)

                ' Exports use one routine on both paths, and no progress check follows before the
                ' at section.
                MR_EXPORT(dg)
                asCopyToExcelMultiSheet(dg, "exp", "", objExcel, False, 12, Nillserial, "", Nothing, True, Nothing, False, "", False, False)
                dg.DataSource = Nothing
                dg.Rows.Clear()
                dg.Columns.Clear()
                asCopyToExcelMultiSheet(dg, "expa", "", objExcel, False, 13, Nillserial, "", Nothing, True, Nothing, False, "", False, False)
                If defval = 2 Then
                    ' For at, atadj, exemp and docs, the routine's Boolean argument is the inverse
                    ' of defval = 2, and the sheet writer's tenth argument gets the same value.
                    MR_GST5(dg, False)
                    asCopyToExcelMultiSheet(dg, "at", "", objExcel, False, 14, "", "", Nothing, False, Nothing, False, "", False, False)
                Else
                    MR_GST5(dg, True)
                    asCopyToExcelMultiSheet(dg, "at", "", objExcel, False, 14, "", "", Nothing, True, Nothing, False, "", False, False)
                End If

                If defval = 2 Then
                    If JK_ReSetProgressbar("GSTR-1 Report ", "Preparing...", 0, 0, "", -1) Then
                        dmEndGstRun(objExcel, objcon)
                        Exit Function
                    End If
                End If
                dg.DataSource = Nothing
                dg.Rows.Clear()
                dg.Columns.Clear()
                asCopyToExcelMultiSheet(dg, "ata", "", objExcel, False, 15, Nillserial, "", Nothing, True, Nothing, False, "", False, False)
                If defval = 2 Then
                    MR_ADVANCEADJUSTED(dg, False)
                    asCopyToExcelMultiSheet(dg, "atadj", "", objExcel, False, 16, "", "", Nothing, False, Nothing, False, "", False, False)
                Else
                    MR_ADVANCEADJUSTED(dg, True)
                    asCopyToExcelMultiSheet(dg, "atadj", "", objExcel, False, 16, "", "", Nothing, True, Nothing, False, "", False, False)
                End If

                If defval = 2 Then
                    If JK_ReSetProgressbar("GSTR-1 Report ", "Preparing...", 0, 0, "", -1) Then
                        dmEndGstRun(objExcel, objcon)
                        Exit Function
                    End If
                End If
                dg.DataSource = Nothing
                dg.Rows.Clear()
                dg.Columns.Clear()
                asCopyToExcelMultiSheet(dg, "atadja", "", objExcel, False, 17, Nillserial, "", Nothing, True, Nothing, False, "", False, False)
                If defval = 2 Then
                    ' Both credit settings reach the nil, exempted and non-GST routine on either
                    ' path.
                    MR_NILEXEMPTEDNONGSTSUPPLIES(dg, IncludeCrNt4Regpt, IncludeCrNt4Unregpt, False)
                    asCopyToExcelMultiSheet(dg, "exemp", "", objExcel, False, 18, "", "", Nothing, False, Nothing, False, "", False, False)
                Else
                    MR_NILEXEMPTEDNONGSTSUPPLIES(dg, IncludeCrNt4Regpt, IncludeCrNt4Unregpt, True)
                    asCopyToExcelMultiSheet(dg, "exemp", "", objExcel, False, 18, "", "", Nothing, True, Nothing, False, "", False, False)
                End If

                If defval = 2 Then
                    If JK_ReSetProgressbar("GSTR-1 Report ", "Preparing...", 0, 0, "", -1) Then
                        dmEndGstRun(objExcel, objcon)
                        Exit Function
                    End If
                End If
            Else
                ' Any project other than PMS jumps to btngstr1tms, which writes sheets only when
                ' prjname is exactly "TMS".
                GoTo btngstr1tms
            End If
        Else
            GoTo lbliheader
        End If
lblhsn:

        ' TRA uses MR_GSTTMS and writes hsn at once. For TRA with defval 2, this point is reached
        ' straight from the jump above, so the b2b to exemp sheets are not written.
        If defval = 2 Then
            If UCase(prjname) = "TRA" Then
                MR_GSTTMS(dg, prjname, 1)
            Else
                MR_HSNSUMMARYGST_MAIN(dg, isAmtSL, isRateSL, isCessSL, a14, isPlaceSupplySL, isRNOSL, iseinvoice, iseinvtntr, chkcommonecomgstn, 1, IncludeCrNt4Regpt, IncludeCrNt4Unregpt, False, "PMS", IsCdnrTrnsctn)
                ' On the first visit the flag is cleared and control returns to validation and the
                ' section sheets. Those run down to here again and write hsn from a second summary
                ' run.
                If HSNVLD = True Then
                    HSNVLD = False
                    GoTo Returntxt
                End If

            End If
            asCopyToExcelMultiSheet(dg, "hsn", "", objExcel, False, 19, "", "", gsthsn, False, Nothing, False, "", False, False)

        Else
            If UCase(prjname) = "TRA" Then
                MR_GSTTMS(dg, prjname, 1)
            Else
                MR_HSNSUMMARY(dg, isAmtSL, isRateSL, isCessSL, a14, isPlaceSupplySL, isRNOSL, iseinvoice, iseinvtntr, chkcommonecomgstn, 1, IncludeCrNt4Regpt, IncludeCrNt4Unregpt)
            End If

            asCopyToExcelMultiSheet(dg, "hsn", "", objExcel, False, 19, "", "", Nothing, True, Nothing, False, "", False, False)

        End If

        If defval = 2 Then
            If JK_ReSetProgressbar("GSTR-1 Report ", "Preparing...", 0, 0, "", -1) Then
                dmEndGstRun(objExcel, objcon)
                Exit Function
            End If
        End If
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()

        ' docs is the last sheet on this path. The fifth argument True, the output path and frm1
        ' are passed only on this final write, and with defval 2 the progress bar is closed before
        ' it.
        If defval = 2 Then
            MR_DOCS(dg, False)
            Call JK_CloseProgressbar(True)
            asCopyToExcelMultiSheet(dg, "docs", "", objExcel, True, 20, "", mFOLDER, Nothing, False, frm1, False, "", False, False)
        Else
            MR_DOCS(dg, True)

            asCopyToExcelMultiSheet(dg, "docs", "", objExcel, True, 20, "", mFOLDER, Nothing, True, frm1, False, "", False, False)
        End If

        ' This check follows the final write, so on a True result it closes only the connection
        ' before leaving.
        If defval = 2 Then
            If JK_ReSetProgressbar("GSTR-1 Report ", "Preparing...", 0, 0, "", -1) Then
                objcon.Close()
                Exit Function
            End If
        End If
        GoTo MCLstprc
btngstr1tms:


        ' TMS writes only b2b, b2cl, b2cs and hsn, all through the _MAIN routines and gsthsn,
        ' without clearing the grid between them. Here hsn is the final write and carries the
        ' output path and frm1.
        If prjname = "TMS" Then
            MR_B2BGST_MAIN(dg, prjname, 1, isAmtSL, isRateSL, isCessSL, a14, isPlaceSupplySL, isRNOSL, iseinvoice, iseinvtntr, chkcommonecomgstn, False, prjname)
            asCopyToExcelMultiSheet(dg, "b2b", "", objExcel, False, 2, "", "", gsthsn, False, Nothing, False, "", False, False)
            MR_B2CLGST_MAIN(dg, prjname, 1, isAmtSL, isRateSL, isCessSL, a14, isPlaceSupplySL, isRNOSL, iseinvoice, iseinvtntr, chkcommonecomgstn, False, prjname)
            asCopyToExcelMultiSheet(dg, "b2cl", "", objExcel, False, 4, "", "", gsthsn, False, Nothing, False, "", False, False)
            MR_B2CSGST_MAIN(dg, prjname, 1, oSLAmt, isAmtSL, isRateSL, isCessSL, a14, isPlaceSupplySL, isRNOSL, iseinvoice, iseinvtntr, chkcommonecomgstn, False, prjname)
            asCopyToExcelMultiSheet(dg, "b2cs", "", objExcel, False, 6, "", "", gsthsn, False, Nothing, oSLAmt, "", False, False)
            MR_HSNSUMMARYGST_MAIN(dg, isAmtSL, isRateSL, isCessSL, a14, isPlaceSupplySL, isRNOSL, iseinvoice, iseinvtntr, chkcommonecomgstn, 1, IncludeCrNt4Regpt, IncludeCrNt4Unregpt, False, prjname, False)
            Call JK_CloseProgressbar(True)
            asCopyToExcelMultiSheet(dg, "hsn", "", objExcel, True, 19, "", mFOLDER, Nothing, False, frm1, False, "", False, False)

        End If

' Both labels mark the shared end of a run that did not exit early.
MCLstprc:
lbliheader:

        If defval = 2 Then
            Call JK_CloseProgressbar(True)
        End If

        dg.DataSource = Nothing
        ' The connection opened at the start is closed here. The early exits close it, and quit
        ' Excel, through dmEndGstRun.
        objcon.Close()
        ' Assigning Nothing to the Boolean locals sets them to False.
        vform2Begin = Nothing
        vform2End = Nothing
        vform2Width = Nothing
        vForm2GridType = Nothing
        prjname = Nothing
        IncludeCrNt4Regpt = Nothing
        IncludeCrNt4Unregpt = Nothing
        chkcommonecomgstn = Nothing
        isAmtSL = Nothing
        isRateSL = Nothing
        isCessSL = Nothing
        a14 = Nothing
        isPlaceSupplySL = Nothing
        isRNOSL = Nothing
        iseinvoice = Nothing
        iseinvtntr = Nothing
        dmGenerateExcelForOfflineItility_Vr1_8 = ""
        Exit Function
PROC_ERR:
        ' The error is logged under the name dmGenerateExcelforOfflineItility. Resume Next then
        ' continues after the failing statement, with whatever state that step left behind.
        Call objErr.pmsRuntimeExceptionTracker(Err, "dmGenerateExcelforOfflineItility", True)
        Resume Next
    End Function
End Module
