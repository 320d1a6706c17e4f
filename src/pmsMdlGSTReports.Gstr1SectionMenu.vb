' Runs the GSTR-1 report screen. MR_GST reads the project type, shows a section picker through
' JK_LoadCusparty, and for PMS or JMS projects shows a second dialog whose checkboxes become
' Boolean filters. The chosen section name selects one report builder, which fills the caller's
' grid, and the label caption is built from cdt1 and cdt2. The export choice instead copies an
' Excel template to a month-named workbook and runs the builders one after another into the same
' grid, copying each result into its sheet. One OleDb connection, opened at the start, is passed
' to both dialogs.
Partial Module pmsMdlGSTReports


''' <summary>
''' Returns the upper-cased name of the checked picker row, or Nothing when a dialog is cancelled. A
''' defval of 2 switches the B2B, B2CL, B2CS, CDNR, CDNUR and HSN sections to their *_MAIN builders;
''' any other value uses the plain builders.
''' </summary>
Public Function MR_GST(ByVal dg As DataGridView, ByVal lbl As Label, ByVal FromDate As Date, ByVal ToDate As Date, Optional ByVal defval As Integer = 1) As String
    ' A failing statement is skipped and the next one runs, so a missing dialog row or a builder
    ' error does not reach the caller; any flag it would have set stays False.
    On Error Resume Next
    Dim cn As New OleDb.OleDbConnection
    pmsOpenConnection(cn)
    Dim projecttype As String = ""
    ' The project type decides which sections are offered and whether the filter dialog appears.
    projecttype = MR_PMSPROJECTTYPE(cn)

    ' The backslash makes the slash literal instead of the culture's date separator, so a day of 5
    ' in month 4 is written as yyyy/04/05.
    P_Dt1 = Format(FromDate, "yyyy\/MM\/dd")
    P_Dt2 = Format(ToDate, "yyyy\/MM\/dd")

    Dim mnu1 As String, d1, d2, d3 As String
    Dim wh As Double = 570
    Dim btnvalue As String = ""
    Dim i As Integer = 0
    Dim m As Long = 0
    Dim j As Integer = 0
    Dim da As New OleDb.OleDbDataAdapter

    ' These flags start False and are set only in the PMS/JMS block below, so for TRA and HMS
    ' every builder receives all of them as False.
    Dim EXP As Boolean = False
    Dim B2B As Boolean = False
    Dim B2BA As Boolean = False
    Dim B2CL As Boolean = False
    Dim B2CLA As Boolean = False
    Dim B2CS As Boolean = False
    Dim B2CSA As Boolean = False
    Dim CDNR As Boolean = False
    Dim CDNP As Boolean = False
    Dim NILRATED As Boolean = False
    Dim B2BCONTINUE As Boolean = False
    Dim LESSB2CS As Boolean = False

    ' The section names in these strings are what btnvalue is compared against further down, so
    ' menu text and ElseIf tests must match exactly after UCase. HMS gets only three sections; TRA
    ' gets the full list but no filter dialog.
    If UCase(projecttype) = "PMS" Or UCase(projecttype) = "JMS" Or UCase(projecttype) = "TRA" Then
        mnu1 = "|SL|B2B,B2CL,B2CS,CDNR,CDNUR,AT,ATADJ,HSN SUMMARY,NIL RATED_EXEMPTED_NON GST SUPPLIES,DOCS,EXPORT ALL TO EXCEL"
        d1 = "Select"
        d2 = "1000"
        d3 = "1"
    ElseIf UCase(projecttype) = "HMS" Then
        mnu1 = "|SL|B2B,B2CL,B2CS"
        d1 = "Select"
        d2 = "1000"
        d3 = "1"
    End If

    ' A True JK_Close means the picker was dismissed; the connection is then closed and Nothing is
    ' returned.
    JK_LoadCusparty(mnu1, 1, d1, d2, d3, 2,
                    cn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)
    If JK_FrmCusparty.JK_Close = True Then cn.Close() : Exit Function

    ' The last checked row wins if several are ticked. With none ticked, btnvalue stays "", no
    ' section branch matches, and only the cleanup runs.
    For i = 0 To JK_FrmCusparty.DataGridView1.Rows.Count - 1
        If JK_FrmCusparty.DataGridView1.Rows(i).Cells(0).Value = True Then
            btnvalue = UCase(JK_FrmCusparty.DataGridView1.Rows(i).Cells(1).Value)
        End If
    Next
    ' The grid must be read before Close, since the same form is loaded again for the second
    ' dialog.
    JK_FrmCusparty.Close()

    ' Only PMS and JMS projects get the Less Credit and Include options.
    If UCase(projecttype) = "PMS" Or UCase(projecttype) = "JMS" Then

        Dim mnu2 As String
        ' The flags below are read from the dialog grids by row index, not by label, so reordering
        ' these option strings changes which flag each checkbox sets.
        mnu1 = "Less Credit(On GST Criteria),Less Credit(All)"
        d1 = "Select All"
        d2 = "1000"
        d3 = "1"
        mnu2 = "|SL|Include None,Include Exempted & Nilrated In B2B & B2CL & B2CS And HSN,Include Exempted & Nilrated Only In HSN,Include Only Exempted In B2B & B2CL & B2CS And HSN,Include Exempted Only In HSN,Include Only Nilrated In B2B & B2CL & B2CS And HSN,Include NilratedOnly In HSN,Include Only Non-Gst In B2B & B2CL & B2CS And HSN,Include Non-Gst Only In HSN"
        JK_LoadCusparty(mnu1, 1, d1, d2, d3, 2,
                        cn, 0, "", "Less Credit From B2CS", mnu2, 1, "Select:", "1800", "1", 2, cn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)
        If JK_FrmCusparty.JK_Close = True Then cn.Close() : Exit Function

        ' Row 1 is tested only when row 0 is unchecked, so NILRATED and B2BCONTINUE are never both
        ' True.
        If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
            NILRATED = True
        Else
            If JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                B2BCONTINUE = True
            End If
        End If

        ' Rows 0 to 8 map in order to EXP, B2B, B2BA, B2CL, B2CLA, B2CS, B2CSA, CDNR and CDNP.
        ' With fewer rows, the failing reads are skipped and those flags stay False.
        If JK_FrmCusparty.DataGridView2.Rows(0).Cells(0).Value = True Then
            EXP = True
        End If
        If JK_FrmCusparty.DataGridView2.Rows(1).Cells(0).Value = True Then
            B2B = True
        End If
        If JK_FrmCusparty.DataGridView2.Rows(2).Cells(0).Value = True Then
            B2BA = True
        End If
        If JK_FrmCusparty.DataGridView2.Rows(3).Cells(0).Value = True Then
            B2CL = True
        End If
        If JK_FrmCusparty.DataGridView2.Rows(4).Cells(0).Value = True Then
            B2CLA = True
        End If
        If JK_FrmCusparty.DataGridView2.Rows(5).Cells(0).Value = True Then
            B2CS = True
        End If
        If JK_FrmCusparty.DataGridView2.Rows(6).Cells(0).Value = True Then
            B2CSA = True
        End If
        If JK_FrmCusparty.DataGridView2.Rows(7).Cells(0).Value = True Then
            CDNR = True
        End If
        If JK_FrmCusparty.DataGridView2.Rows(8).Cells(0).Value = True Then
            CDNP = True
        End If
        ' LESSB2CS goes only to the B2CS builders, both here and in the export run.
        If JK_FrmCusparty.Check1.Checked = True Then
            LESSB2CS = True
        End If

    End If

    ' Each branch fills dg, then sets the caption from the module-level cdt1 and cdt2 shown day
    ' first. The *_MAIN variants take two extra arguments, True and "PMS".
    If btnvalue = "B2B" Then
        If defval = 2 Then
            MR_B2BGST_MAIN(dg, projecttype, 1, B2B, B2BA, B2CL, B2CLA, B2CS, B2CSA, CDNR, CDNP, EXP, True, "PMS")
        Else
            MR_B2BGST(dg, projecttype, 1, B2B, B2BA, B2CL, B2CLA, B2CS, B2CSA, CDNR, CDNP, EXP)
        End If
        lbl.Text = "Report: GSTR-1 > B2B [" & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy") & "]"

    ElseIf btnvalue = "B2CL" Then
        If defval = 2 Then
            MR_B2CLGST_MAIN(dg, projecttype, 1, B2B, B2BA, B2CL, B2CLA, B2CS, B2CSA, CDNR, CDNP, EXP, True, "PMS")
        Else
            MR_B2CLGST(dg, projecttype, 1, B2B, B2BA, B2CL, B2CLA, B2CS, B2CSA, CDNR, CDNP, EXP)
        End If
        lbl.Text = "Report: GSTR-1 > B2C (LARGE INVOICE) [" & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy") & "]"

    ElseIf btnvalue = "B2CS" Then
        If defval = 2 Then
            MR_B2CSGST_MAIN(dg, projecttype, 1, LESSB2CS, B2B, B2BA, B2CL, B2CLA, B2CS, B2CSA, CDNR, CDNP, EXP, True, "PMS")
        Else
            MR_B2CSGST(dg, projecttype, 1, LESSB2CS, B2B, B2BA, B2CL, B2CLA, B2CS, B2CSA, CDNR, CDNP, EXP)
        End If
        lbl.Text = "Report: GSTR-1 > B2C (SMALL INVOICE) [" & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy") & "]"

    ElseIf btnvalue = "CDNR" Then
        If defval = 2 Then
            MR_CDNRGST_MAIN(dg, True)
        Else
            MR_GST4(dg)
        End If
        lbl.Text = "Report: GSTR-1 > CDN (CREDIT) [" & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy") & "]"

    ElseIf btnvalue = "CDNUR" Then
        If defval = 2 Then
            MR_CDNURGST_MAIN(dg, True)
        Else
            MR_CDUNREGISTERED(dg)
        End If
        lbl.Text = "Report: GSTR-1 > CDN (UNREGISTERED) [" & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy") & "]"

    ElseIf btnvalue = "AT" Then
        ' AT, ATADJ, the nil-rated section and DOCS have no defval variant; their builders here
        ' get True, while the export run passes False.
        MR_GST5(dg, True)
        lbl.Text = "Report: GSTR-1 > AT (ADVANCE TAX) [" & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy") & "]"

    ElseIf btnvalue = "EXP" Then
        lbl.Text = "Report: GSTR-1 > EXPORT [" & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy") & "]"

    ElseIf btnvalue = "ATADJ" Then
        MR_ADVANCEADJUSTED(dg, True)
        lbl.Text = "Report: GSTR-1 > ADVANCE ADJUSTED [" & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy") & "]"

    ElseIf btnvalue = "HSN SUMMARY" Then
        If defval = 2 Then
            MR_HSNSUMMARYGST_MAIN(dg,
                                  B2B, B2BA, B2CL, B2CLA, B2CS, B2CSA, CDNR, CDNP, EXP, 1, NILRATED, B2BCONTINUE, True, "PMS", False)
        Else
            MR_HSNSUMMARY(dg, B2B, B2BA, B2CL, B2CLA, B2CS, B2CSA, CDNR, CDNP, EXP, 1, NILRATED, B2BCONTINUE)
        End If
        lbl.Text = "Report: GSTR-1 > HSN SUMMARY [" & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy") & "]"

    ElseIf btnvalue = "NIL RATED_EXEMPTED_NON GST SUPPLIES" Then
        ' NILRATED and B2BCONTINUE come from the first grid of the filter dialog, so outside
        ' PMS/JMS both are False.
        MR_NILEXEMPTEDNONGSTSUPPLIES(dg, NILRATED, B2BCONTINUE, True)
        lbl.Text = "Report: GSTR-1 > NIL RATED,EXEMPTED,NON GST SUPPLIES [" & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy") & "]"

    ElseIf btnvalue = "DOCS" Then
        MR_DOCS(dg, True)
        lbl.Text = "Report: GSTR-1 > DOCS [" & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy") & "]"

    ElseIf btnvalue = "TXPD" Then 'TAX PAID
        MR_GST6(dg)
        lbl.Text = "Report: GSTR-1 > TXPD (TAX PAID) [" & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy") & "]"

    ElseIf btnvalue = "EXPORT ALL TO EXCEL" Then
        Dim objapp
        Dim dtall As DataTable
        Dim dsall As DataSet

        Dim Frompath As String

        objapp = CreateObject("Excel.Application")
        dtall = New DataTable
        dsall = New DataSet
        Dim B2BFRcount As String = ""

        ' If the template is missing from OPERATION, the startup folder is searched. If none of
        ' the four candidates exists, the run stops. If only the pms-prefixed copies exist, an
        ' older-version message is shown and the run stops. Otherwise the unprefixed V1.5 file is
        ' present and is moved into OPERATION.
        If System.IO.File.Exists(Application.StartupPath & "\OPERATION\GSTR1_Excel_Workbook_Template_V1.5.xlsx") = False Then
            If System.IO.File.Exists(Application.StartupPath & "\pmsGSTR1_Excel_Workbook_Template-V1.1.xlsx") = False And System.IO.File.Exists(Application.StartupPath & "\pmsGSTR1_Excel_Workbook_Template-V1.4.xlsx") = False And System.IO.File.Exists(Application.StartupPath & "\pmsGSTR1_Excel_Workbook_Template-V1.5.xlsx") = False And System.IO.File.Exists(Application.StartupPath & "\GSTR1_Excel_Workbook_Template_V1.5.xlsx") = False Then
                MessageBox.Show("FILE: GSTR1_Excel_Workbook_Template_V1.5.xlsx Not Exist in PMS." & vbNewLine & "Please copy this file under folder:-" & Application.StartupPath)
                dmEndGstRun(objapp, cn)
                Exit Function
            ElseIf (System.IO.File.Exists(Application.StartupPath & "\pmsGSTR1_Excel_Workbook_Template-V1.1.xlsx") Or System.IO.File.Exists(Application.StartupPath & "\pmsGSTR1_Excel_Workbook_Template-V1.4.xlsx") Or System.IO.File.Exists(Application.StartupPath & "\pmsGSTR1_Excel_Workbook_Template-V1.5.xlsx")) And System.IO.File.Exists(Application.StartupPath & "\GSTR1_Excel_Workbook_Template_V1.5.xlsx") = False Then
                MessageBox.Show(" You have older Version of Excel " & vbNewLine & "FILE: GSTR1_Excel_Workbook_Template_V1.5.xlsx Not Exist in PMS." & vbNewLine & "Please copy this file under folder:-" & Application.StartupPath)
                dmEndGstRun(objapp, cn)
                Exit Function
            Else
                System.IO.Directory.CreateDirectory(Application.StartupPath & "\OPERATION")
                ' Move leaves no copy in the startup folder, so later runs pass the outer test
                ' directly.
                System.IO.File.Move(Application.StartupPath & "\GSTR1_Excel_Workbook_Template_V1.5.xlsx", Application.StartupPath & "\OPERATION\GSTR1_Excel_Workbook_Template_V1.5.xlsx")
            End If
        End If
        If System.IO.Directory.Exists(Application.StartupPath & "\OPERATION\GSTUPDATE") = False Then System.IO.Directory.CreateDirectory(Application.StartupPath & "\OPERATION\GSTUPDATE")

        Dim FROMMT As String = "" 'Multi_Section
        FROMMT = "Multi_Section_Sheet" & MonthName(cdt2.Month) & cdt2.Year & ".xlsx"
        ' The file is named from cdt2's month name and year, for example Multi_Section_SheetApril
        ' followed by the year under an English culture. A second run for the same month therefore
        ' hits the replace prompt.
        Frompath = Application.StartupPath & "\OPERATION\GSTUPDATE\" & "Multi_Section_Sheet" & MonthName(cdt2.Month) & cdt2.Year & ".xlsx"

        P_Dt1 = Format(FromDate, "yyyy\/MM\/dd")
        P_Dt2 = Format(ToDate, "yyyy\/MM\/dd")


        If System.IO.File.Exists(Frompath) = True Then
            Dim ds1 As New DialogResult
            ds1 = MessageBox.Show("GST Returns:- Multi Section Excel File Already Exist." & vbNewLine & "Do you want to replace?", "PMS", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation)
            ' Answering No ends the run and keeps the existing workbook untouched.
            If ds1 = vbNo Then
                dmEndGstRun(objapp, cn)
                Exit Function
            End If
        End If

        ' Overwrite is True, so after a Yes the existing workbook is replaced by a fresh template
        ' copy. It is then opened in the Excel instance that receives every sheet copy.
        System.IO.File.Copy(Application.StartupPath & "\OPERATION\GSTR1_Excel_Workbook_Template_V1.5.xlsx", Frompath, True)
        objapp.Workbooks.Open(Frompath)

        ' Every builder refills the same dg, so each sheet copy must run before the next builder.
        ' The sheet index rises from 2 to 20 in template order. Each amendment sheet, named with a
        ' trailing "a", is written from the grid just built, and B2BFRcount stays "" throughout.
        MR_B2BGST(dg, projecttype, 1, B2B, B2BA, B2CL, B2CLA, B2CS, B2CSA, CDNR, CDNP, EXP)
        asCopyToExcelMultiSheet(dg, "b2b", "", objapp, False, 2, "", "", Nothing, True, Nothing, False, "", False, False)
        asCopyToExcelMultiSheet(dg, "b2ba", "", objapp, False, 3, B2BFRcount, "", Nothing, True, Nothing, False, "", False, False)

        MR_B2CLGST(dg, projecttype, 1, B2B, B2BA, B2CL, B2CLA, B2CS, B2CSA, CDNR, CDNP, EXP)
        asCopyToExcelMultiSheet(dg, "b2cl", "", objapp, False, 4, "", "", Nothing, True, Nothing, False, "", False, False)
        asCopyToExcelMultiSheet(dg, "b2cla", "", objapp, False, 5, B2BFRcount, "", Nothing, True, Nothing, False, "", False, False)

        MR_B2CSGST(dg, projecttype, 1, LESSB2CS, B2B, B2BA, B2CL, B2CLA, B2CS, B2CSA, CDNR, CDNP, EXP)
        asCopyToExcelMultiSheet(dg, "b2cs", "", objapp, False, 6, "", "", Nothing, True, Nothing, False, "", False, False)
        asCopyToExcelMultiSheet(dg, "b2csa", "", objapp, False, 7, B2BFRcount, "", Nothing, True, Nothing, False, "", False, False)

        MR_GST4(dg)
        asCopyToExcelMultiSheet(dg, "cdnr", "", objapp, False, 8, "", "", Nothing, True, Nothing, False, "", False, False)
        asCopyToExcelMultiSheet(dg, "cdnra", "", objapp, False, 9, B2BFRcount, "", Nothing, True, Nothing, False, "", False, False)

        MR_CDUNREGISTERED(dg)
        asCopyToExcelMultiSheet(dg, "cdnur", "", objapp, False, 10, "", "", Nothing, True, Nothing, False, "", False, False)
        asCopyToExcelMultiSheet(dg, "cdnura", "", objapp, False, 11, B2BFRcount, "", Nothing, True, Nothing, False, "", False, False)

        ' The export builder runs only in this batch; no single-section branch calls it.
        MR_EXPORT(dg)
        asCopyToExcelMultiSheet(dg, "exp", "", objapp, False, 12, B2BFRcount, "", Nothing, True, Nothing, False, "", False, False)
        asCopyToExcelMultiSheet(dg, "expa", "", objapp, False, 13, B2BFRcount, "", Nothing, True, Nothing, False, "", False, False)

        MR_GST5(dg, False)
        asCopyToExcelMultiSheet(dg, "at", "", objapp, False, 14, "", "", Nothing, True, Nothing, False, "", False, False)
        asCopyToExcelMultiSheet(dg, "ata", "", objapp, False, 15, B2BFRcount, "", Nothing, True, Nothing, False, "", False, False)

        MR_ADVANCEADJUSTED(dg, False)
        asCopyToExcelMultiSheet(dg, "atadj", "", objapp, False, 16, "", "", Nothing, True, Nothing, False, "", False, False)
        asCopyToExcelMultiSheet(dg, "atadja", "", objapp, False, 17, B2BFRcount, "", Nothing, True, Nothing, False, "", False, False)

        ' The Less Credit choices are fixed to False for the export, whatever was ticked in the
        ' dialog.
        MR_NILEXEMPTEDNONGSTSUPPLIES(dg, False, False, False)
        asCopyToExcelMultiSheet(dg, "exemp", "", objapp, False, 18, "", "", Nothing, True, Nothing, False, "", False, False)

        ' HSN gets NILRATED True and B2BCONTINUE False here, unlike the single HSN section, which
        ' uses the dialog's choices.
        MR_HSNSUMMARY(dg, B2B, B2BA, B2CL, B2CLA, B2CS, B2CSA, CDNR, CDNP, EXP, 1, True, False)
        asCopyToExcelMultiSheet(dg, "hsn", "", objapp, False, 19, "", "", Nothing, True, Nothing, False, "", False, False)

        MR_DOCS(dg, False)
        ' Only this final call receives True and the workbook path. The earlier calls write into
        ' the already open workbook without them.
        asCopyToExcelMultiSheet(dg, "docs", "", objapp, True, 20, "", Frompath, Nothing, True, Nothing, False, "", False, False)

    End If

    ' The connection is closed here; each Exit Function above closes it before returning.
    cn.Close()
    wh = 0
    mnu1 = Nothing
    d1 = Nothing
    d2 = Nothing
    d3 = Nothing
    i = 0
    m = 0
    j = 0

    B2B = False
    B2BA = False
    B2CL = False
    B2CLA = False
    B2CS = False
    B2CSA = False
    CDNR = False
    CDNP = False
    EXP = False


    ' The caller gets the chosen section name, or "" when no picker row was checked.
    Return btnvalue
End Function


End Module
