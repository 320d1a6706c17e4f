' Produces the GSTR-1 return report: the user picks a section and, for some project types, credit
' and inclusion options, then the matching section builder fills the grid and the label shows the
' reporting period. For the export-all choice, a workbook template is copied to a month-named
' file. Each section builder then runs in turn against the same grid, and the grid is copied into
' the template's sheets by position. One OleDb connection is opened at the start; it is closed at
' the end, on a cancelled dialog, or through dmEndGstRun on other early exits and errors.
Imports System.Data.OleDb
Imports System.IO
Imports System.IO.Compression

Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' Returns the uppercased name of the chosen section, or "" when the first dialog is closed or
    ''' nothing is checked. A defval of 2 routes B2B, B2CL, B2CS, CDNR, CDNUR and HSN SUMMARY to
    ''' their _MAIN builders with a trailing True; any other value uses the plain builders, and the
    ''' remaining sections ignore defval.
    ''' </summary>
    Public Function MR_GST_Vr1_5(ByVal dg As DataGridView, ByVal lbl As Label, FromDate As Date, ToDate As Date, Optional defval As Integer = 1) As String
        ' A failing step, such as the template move or copy, the workbook open or a section
        ' builder's query, ends the run with its message; Excel and the connection are released.
        On Error GoTo DataFailed
        ' Assigned before any dialog runs, so every early Exit Function returns "".
        MR_GST_Vr1_5 = ""
        Dim dbsT As New OleDbConnection
        pmsOpenConnection(dbsT)
        Dim pr_PmsProjectType As String = ""
        ' The project type decides which sections are offered and whether the second options
        ' dialog is shown.
        pr_PmsProjectType = MR_PMSPROJECTTYPE(dbsT)
        ' The backslash escapes the slash, so the separator is always a literal "/" whatever the
        ' culture's date separator is.
        P_Dt1 = Format(FromDate, "yyyy\/MM\/dd") : P_Dt2 = Format(ToDate, "yyyy\/MM\/dd")

        Dim DW As Double = 570
        Dim ftype As String
        Dim fdefault As String
        Dim fselect_all As String
        Dim fEntries As String
        Dim fCHOICENAME_SEL As String = ""
        Dim fchk As Integer = 0
        Dim pr_ID As Long = 0
        Dim i As Integer = 0
        Dim da_Select As New OleDbDataAdapter
        ' These flags stay False unless the PMS/JMS options dialog sets them, so other project
        ' types run the builders with all options off.
        Dim NgBal As Boolean = False : Dim PsBal As Boolean = False : Dim NsBal As Boolean = False : Dim ZsBal As Boolean = False : Dim ExBal As Boolean = False : Dim ExWt As Boolean = False : Dim _1kg As Boolean = False
        Dim NgBal1 As Boolean = False : Dim PsBal1 As Boolean = False : Dim B2B_TOTAL As Boolean = False : Dim B2CL_TOTAL As Boolean = False
        Dim SLESSCREDITFROMB2CS As Boolean = False
        Dim P_ExcelVariable As Object = Nothing

        ' PMS, JMS and TRA get the full section list; HMS is offered only B2B, B2CL and B2CS.
        If UCase(pr_PmsProjectType) = "PMS" Or UCase(pr_PmsProjectType) = "JMS" Or UCase(pr_PmsProjectType) = "TRA" Then
            fCHOICENAME_SEL = "|SL|B2B,B2CL,B2CS,CDNR,CDNUR,AT,ATADJ,HSN SUMMARY,NIL RATED_EXEMPTED_NON GST SUPPLIES,DOCS,EXPORT ALL TO EXCEL"
            fdefault = "Select"
            fEntries = "1000"
            fselect_all = "1"
        ElseIf UCase(pr_PmsProjectType) = "HMS" Then
            fCHOICENAME_SEL = "|SL|B2B,B2CL,B2CS"
            fdefault = "Select"
            fEntries = "1000"
            fselect_all = "1"
        End If
        ' The dialog stays readable after it returns; its grid is scanned below before the form is
        ' closed.
        JK_LoadCusparty(fCHOICENAME_SEL, 1, fdefault, fEntries, fselect_all, 2, dbsT)

        ' A closed dialog ends the run here, closing the connection directly rather than through
        ' dmEndGstRun.
        If JK_FrmCusparty.JK_Close = True Then
            dbsT.Close()
            Exit Function
        End If
        ' Column 0 holds the check box and column 1 the section name; if several rows are checked,
        ' the last one wins.
        For i = 0 To JK_FrmCusparty.DataGridView1.Rows.Count - 1
            If JK_FrmCusparty.DataGridView1.Rows(i).Cells(0).Value = True Then
                MR_GST_Vr1_5 = UCase(JK_FrmCusparty.DataGridView1.Rows(i).Cells(1).Value)
            End If
        Next
        JK_FrmCusparty.Close()
        ' Only PMS and JMS see the second dialog; TRA and HMS go straight to the builders.
        If UCase(pr_PmsProjectType) = "PMS" Or UCase(pr_PmsProjectType) = "JMS" Then
            fCHOICENAME_SEL = "Less Credit(On GST Criteria),Less Credit(All)"
            ftype = "|SL|Include None,Include Exempted & Nilrated In B2B & B2CL & B2CS And HSN,Include Exempted & Nilrated Only In HSN,Include Only Exempted In B2B & B2CL & B2CS And HSN,Include Exempted Only In HSN,Include Only Nilrated In B2B & B2CL & B2CS And HSN,Include NilratedOnly In HSN,Include Only Non-Gst In B2B & B2CL & B2CS And HSN,Include Non-Gst Only In HSN"
            fdefault = "Select All"
            fEntries = "1000"
            fselect_all = "1"
            ' The first grid holds the two Less Credit choices, the second grid holds the nine
            ' inclusion options in the order listed in ftype, and Check1 is the "Less Credit From
            ' B2CS" box.
            JK_LoadCusparty(fCHOICENAME_SEL, 1, fdefault, fEntries, fselect_all, 2, dbsT, , , "Less Credit From B2CS", ftype, 1, "Select:", "1800", "1", 2, dbsT)
            If JK_FrmCusparty.JK_Close = True Then
                dbsT.Close()
                Exit Function
            End If
            ' Because of the ElseIf, "Less Credit(On GST Criteria)" takes precedence when both
            ' credit rows are checked.
            If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
                NgBal1 = True
            ElseIf JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                PsBal1 = True
            End If


            If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
                NgBal1 = True
            ElseIf JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                PsBal1 = True
            End If
            ' Option rows map to flags purely by position, whatever the flag names suggest. For
            ' example, row 0 "Include None" sets NgBal and row 1 "Include Exempted & Nilrated In
            ' B2B & B2CL & B2CS And HSN" sets PsBal, so reordering ftype changes what each flag
            ' means.
            If JK_FrmCusparty.DataGridView2.Rows(0).Cells(0).Value = True Then
                NgBal = True
            End If
            If JK_FrmCusparty.DataGridView2.Rows(1).Cells(0).Value = True Then
                PsBal = True
            End If
            If JK_FrmCusparty.DataGridView2.Rows(2).Cells(0).Value = True Then
                NsBal = True
            End If
            If JK_FrmCusparty.DataGridView2.Rows(3).Cells(0).Value = True Then
                ZsBal = True
            End If
            If JK_FrmCusparty.DataGridView2.Rows(4).Cells(0).Value = True Then
                ExBal = True
            End If
            If JK_FrmCusparty.DataGridView2.Rows(5).Cells(0).Value = True Then
                ExWt = True
            End If
            If JK_FrmCusparty.DataGridView2.Rows(6).Cells(0).Value = True Then
                _1kg = True
            End If
            If JK_FrmCusparty.DataGridView2.Rows(7).Cells(0).Value = True Then
                B2B_TOTAL = True
            End If
            If JK_FrmCusparty.DataGridView2.Rows(8).Cells(0).Value = True Then
                B2CL_TOTAL = True
            End If

            ' Only B2CS builders receive this flag.
            If JK_FrmCusparty.Check1.Checked = True Then
                SLESSCREDITFROMB2CS = True
            End If
        End If

        ' Dispatches on the section name chosen in the first dialog; each branch fills dg and then
        ' titles the label.
        If MR_GST_Vr1_5 = "B2B" Then
            If defval = 2 Then

                MR_B2BGST_MAIN_Vr1_5(dg, pr_PmsProjectType, 1, PsBal, NsBal, ZsBal, ExBal, ExWt, _1kg, B2B_TOTAL, B2CL_TOTAL, NgBal, True)
            Else
                MR_B2BGST_Vr1_5(dg, pr_PmsProjectType, 1, PsBal, NsBal, ZsBal, ExBal, ExWt, _1kg, B2B_TOTAL, B2CL_TOTAL, NgBal)
            End If
            ' The period in the title comes from the shared cdt1 and cdt2 fields rather than from
            ' FromDate and ToDate.
            lbl.Text = "Report: GSTR-1 > B2B [" & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy") & "]"
        ElseIf MR_GST_Vr1_5 = "B2CL" Then
            If defval = 2 Then
                MR_B2CLGST_MAIN_Vr1_5(dg, pr_PmsProjectType, 1, PsBal, NsBal, ZsBal, ExBal, ExWt, _1kg, B2B_TOTAL, B2CL_TOTAL, NgBal, True)
            Else
                MR_B2CLGST_Vr1_5(dg, pr_PmsProjectType, 1)
            End If
            lbl.Text = "Report: GSTR-1 > B2C (LARGE INVOICE) [" & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy") & "]"
        ElseIf MR_GST_Vr1_5 = "B2CS" Then
            If defval = 2 Then
                MR_B2CSGST_MAIN_Vr1_5(dg, pr_PmsProjectType, 1, SLESSCREDITFROMB2CS, PsBal, NsBal, ZsBal, ExBal, ExWt, _1kg, B2B_TOTAL, B2CL_TOTAL, NgBal, True)
            Else
                MR_B2CSGST_Vr1_5(dg, pr_PmsProjectType, 1, SLESSCREDITFROMB2CS, PsBal, NsBal, ZsBal, ExBal, ExWt, _1kg, B2B_TOTAL, B2CL_TOTAL, NgBal)
            End If
            lbl.Text = "Report: GSTR-1 > B2C (SMALL INVOICE) [" & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy") & "]"
        ElseIf MR_GST_Vr1_5 = "CDNR" Then
            If defval = 2 Then
                MR_CDNRGST_MAIN_Vr1_5(dg, True)
            Else
                MR_GST4_Vr1_5(dg)
            End If
            lbl.Text = "Report: GSTR-1 > CDN (CREDIT) [" & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy") & "]"
        ElseIf MR_GST_Vr1_5 = "CDNUR" Then
            If defval = 2 Then
                MR_CDNURGST_MAIN_Vr1_5(dg, True)
            Else
                MR_CDUNREGISTERED_Vr1_5(dg)
            End If
            lbl.Text = "Report: GSTR-1 > CDN (UNREGISTERED) [" & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy") & "]"
        ElseIf MR_GST_Vr1_5 = "AT" Then
            ' AT, ATADJ, NIL RATED and DOCS pass True as their last argument here, while the
            ' export-all run below passes False for the same builders.
            MR_GST5_Vr1_5(dg, True)
            lbl.Text = "Report: GSTR-1 > AT (ADVANCE TAX) [" & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy") & "]"
        ElseIf MR_GST_Vr1_5 = "EXP" Then
            lbl.Text = "Report: GSTR-1 > EXPORT [" & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy") & "]"
        ElseIf MR_GST_Vr1_5 = "ATADJ" Then
            MR_ADVANCEADJUSTED_Vr1_5(dg, True)
            lbl.Text = "Report: GSTR-1 > ADVANCE ADJUSTED [" & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy") & "]"
        ElseIf MR_GST_Vr1_5 = "HSN SUMMARY" Then
            If defval = 2 Then
                MR_HSNSUMMARYGST_MAIN_Vr1_5(dg, PsBal, NsBal, ZsBal, ExBal, ExWt, _1kg, B2B_TOTAL, B2CL_TOTAL, NgBal, 1, NgBal1, PsBal1, True)
            Else
                MR_HSNSUMMARY_Vr1_5(dg, PsBal, NsBal, ZsBal, ExBal, ExWt, _1kg, B2B_TOTAL, B2CL_TOTAL, NgBal, 1, NgBal1, PsBal1)
            End If
            lbl.Text = "Report: GSTR-1 > HSN SUMMARY [" & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy") & "]"
        ElseIf MR_GST_Vr1_5 = "NIL RATED_EXEMPTED_NON GST SUPPLIES" Then
            MR_NILEXEMPTEDNONGSTSUPPLIES_Vr1_5(dg, NgBal1, PsBal1, True)
            lbl.Text = "Report: GSTR-1 > NIL RATED,EXEMPTED,NON GST SUPPLIES [" & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy") & "]"
        ElseIf MR_GST_Vr1_5 = "DOCS" Then
            MR_DOCS_Vr1_5(dg, True)
            lbl.Text = "Report: GSTR-1 > DOCS [" & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy") & "]"
        ElseIf MR_GST_Vr1_5 = "TXPD" Then
            MR_GST6_Vr1_5(dg)
            lbl.Text = "Report: GSTR-1 > TXPD (TAX PAID) [" & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy") & "]"

        ElseIf MR_GST_Vr1_5 = "EXPORT ALL TO EXCEL" Then

            ' Excel is late-bound through COM, so calls on P_ExcelVariable are resolved at run
            ' time.
            P_ExcelVariable = CreateObject("Excel.Application")
            Dim P_DtaSet As New DataTable
            Dim P_DtaSets As New DataSet
            Dim P_SrHd As String = ""
            ' The template is normally kept under OPERATION. If it is missing there, it must be
            ' present in the startup folder under the exact V1.5 name; files with older names only
            ' change the message shown.
            If File.Exists(Application.StartupPath & "\OPERATION\GSTR1_Excel_Workbook_Template_V1.5.xlsx") = False Then

                ' No template under any known name: the run stops.
                If File.Exists(Application.StartupPath & "\pmsGSTR1_Excel_Workbook_Template-V1.1.xlsx") = False And File.Exists(Application.StartupPath & "\pmsGSTR1_Excel_Workbook_Template-V1.4.xlsx") = False And File.Exists(Application.StartupPath & "\pmsGSTR1_Excel_Workbook_Template-V1.5.xlsx") = False And File.Exists(Application.StartupPath & "\GSTR1_Excel_Workbook_Template_V1.5.xlsx") = False Then
                    MessageBox.Show("FILE: GSTR1_Excel_Workbook_Template_V1.5.xlsx Not Exist in PMS." & vbNewLine & "Please copy this file under folder:-" & Application.StartupPath)
                    dmEndGstRun(P_ExcelVariable, dbsT)
                    Exit Function
                ElseIf (File.Exists(Application.StartupPath & "\pmsGSTR1_Excel_Workbook_Template-V1.1.xlsx") = True Or File.Exists(Application.StartupPath & "\pmsGSTR1_Excel_Workbook_Template-V1.4.xlsx") = True Or File.Exists(Application.StartupPath & "\pmsGSTR1_Excel_Workbook_Template-V1.5.xlsx") = True) And File.Exists(Application.StartupPath & "\GSTR1_Excel_Workbook_Template_V1.5.xlsx") = False Then
                    MessageBox.Show(" You have older Version of Excel " & vbNewLine & "FILE: GSTR1_Excel_Workbook_Template_V1.5.xlsx Not Exist in PMS." & vbNewLine & "Please copy this file under folder:-" & Application.StartupPath)
                    dmEndGstRun(P_ExcelVariable, dbsT)
                    Exit Function
                End If
                Directory.CreateDirectory(Application.StartupPath & "\OPERATION")
                ' Moving the template into OPERATION means later runs take the first check and
                ' skip this lookup.
                File.Move(Application.StartupPath & "\GSTR1_Excel_Workbook_Template_V1.5.xlsx", Application.StartupPath & "\OPERATION\GSTR1_Excel_Workbook_Template_V1.5.xlsx")

            End If
            ' Output workbooks are collected in OPERATION\GSTUPDATE.
            If Directory.Exists(Application.StartupPath & "\OPERATION\GSTUPDATE") = False Then
                Directory.CreateDirectory(Application.StartupPath & "\OPERATION\GSTUPDATE")
            End If
            Dim P_ExcelFIleCompletePath As String
            Dim P_EnMoNm As String = ""
            P_EnMoNm = "Multi_Section_Sheet" & MonthName(cdt2.Month) & cdt2.Year & ".xlsx"
            ' The file name comes from the month name and year of cdt2. For month 4 of a given
            ' year, the name is "Multi_Section_SheetApril" followed by that year and ".xlsx" under
            ' an English culture. Runs ending in the same month therefore target the same file.
            P_ExcelFIleCompletePath = Application.StartupPath & "\OPERATION\GSTUPDATE\Multi_Section_Sheet" & MonthName(cdt2.Month) & cdt2.Year & ".xlsx"
            P_Dt1 = Format(FromDate, "yyyy\/MM\/dd") : P_Dt2 = Format(ToDate, "yyyy\/MM\/dd")
            ' An existing file is replaced only after the user answers Yes; No ends the run.
            If File.Exists(P_ExcelFIleCompletePath) Then
                Dim P_Ans As DialogResult
                P_Ans = MessageBox.Show("GST Returns:- Multi Section Excel File Already Exist." & vbNewLine & "Do you want to replace?", "PMS", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
                If P_Ans = DialogResult.No Then
                    dmEndGstRun(P_ExcelVariable, dbsT)
                    Exit Function
                End If
            End If

            ' Overwrite is True, so a confirmed replace starts again from a clean template copy.
            File.Copy(Application.StartupPath & "\OPERATION\GSTR1_Excel_Workbook_Template_V1.5.xlsx", P_ExcelFIleCompletePath, True)
            ' The numbers passed to the copy calls below are sheet positions in this template,
            ' running from 2 for b2b to 20 for docs.
            P_ExcelVariable.Workbooks.Open(P_ExcelFIleCompletePath)

            ' The order is required because each builder refills the same dg and its rows must be
            ' copied out before the next builder replaces them. Each "a" sheet call after a
            ' section copy takes that section's grid with the empty P_SrHd.
            MR_B2BGST_Vr1_5(dg, pr_PmsProjectType, 1, PsBal, NsBal, ZsBal, ExBal, ExWt, _1kg, B2B_TOTAL, B2CL_TOTAL, NgBal)
            asCopyToExcelMultiSheet_Vr1_5(dg, "b2b", "", P_ExcelVariable, False, 2, , , , True)
            asCopyToExcelMultiSheet(dg, "b2ba", "", P_ExcelVariable, False, 3, P_SrHd, , , True)

            MR_B2CLGST_Vr1_5(dg, pr_PmsProjectType, 1)
            asCopyToExcelMultiSheet_Vr1_5(dg, "b2cl", "", P_ExcelVariable, False, 4, , , , True)
            asCopyToExcelMultiSheet_Vr1_5(dg, "b2cla", "", P_ExcelVariable, False, 5, P_SrHd, , , True)

            MR_B2CSGST_Vr1_5(dg, pr_PmsProjectType, 1, SLESSCREDITFROMB2CS, PsBal, NsBal, ZsBal, ExBal, ExWt, _1kg, B2B_TOTAL, B2CL_TOTAL, NgBal)
            asCopyToExcelMultiSheet_Vr1_5(dg, "b2cs", "", P_ExcelVariable, False, 6, , , , True)
            asCopyToExcelMultiSheet_Vr1_5(dg, "b2csa", "", P_ExcelVariable, False, 7, P_SrHd, , , True)

            MR_GST4_Vr1_5(dg)
            asCopyToExcelMultiSheet_Vr1_5(dg, "cdnr", "", P_ExcelVariable, False, 8, , , , True)
            asCopyToExcelMultiSheet_Vr1_5(dg, "cdnra", "", P_ExcelVariable, False, 9, P_SrHd, , , True)

            MR_CDUNREGISTERED_Vr1_5(dg)
            asCopyToExcelMultiSheet_Vr1_5(dg, "cdnur", "", P_ExcelVariable, False, 10, , , , True)
            asCopyToExcelMultiSheet_Vr1_5(dg, "cdnura", "", P_ExcelVariable, False, 11, P_SrHd, , , True)

            ' Export has no section of its own in the dialog; it is built only for this workbook.
            MR_EXPORT_Vr1_5(dg)
            asCopyToExcelMultiSheet_Vr1_5(dg, "exp", "", P_ExcelVariable, False, 12, P_SrHd, , , True)
            asCopyToExcelMultiSheet_Vr1_5(dg, "expa", "", P_ExcelVariable, False, 13, P_SrHd, , , True)

            MR_GST5_Vr1_5(dg, False)
            asCopyToExcelMultiSheet_Vr1_5(dg, "at", "", P_ExcelVariable, False, 14, , , , True)
            asCopyToExcelMultiSheet_Vr1_5(dg, "ata", "", P_ExcelVariable, False, 15, P_SrHd, , , True)

            MR_ADVANCEADJUSTED_Vr1_5(dg, False)
            asCopyToExcelMultiSheet_Vr1_5(dg, "atadj", "", P_ExcelVariable, False, 16, , , , True)
            asCopyToExcelMultiSheet_Vr1_5(dg, "atadja", "", P_ExcelVariable, False, 17, P_SrHd, , , True)

            ' Here the nil-rated sheet always runs with both credit flags False, and the HSN sheet
            ' with NgBal1 True and PsBal1 False, whatever was chosen in the options dialog.
            MR_NILEXEMPTEDNONGSTSUPPLIES_Vr1_5(dg, False, False, False)
            asCopyToExcelMultiSheet_Vr1_5(dg, "exemp", "", P_ExcelVariable, False, 18, , , , True)
            MR_HSNSUMMARY_Vr1_5(dg, PsBal, NsBal, ZsBal, ExBal, ExWt, _1kg, B2B_TOTAL, B2CL_TOTAL, NgBal, 1, True, False)
            asCopyToExcelMultiSheet_Vr1_5(dg, "hsn", "", P_ExcelVariable, False, 19, , , , True)

            MR_DOCS_Vr1_5(dg, False)
            ' The docs copy is the only call that passes True in the fifth argument together with
            ' the output path.
            asCopyToExcelMultiSheet_Vr1_5(dg, "docs", "", P_ExcelVariable, True, 20, , P_ExcelFIleCompletePath, , True)

        End If

        ' On the success path the connection is closed here; dmEndGstRun is reached only from the
        ' early exits and the error handler.
        pr_PmsProjectType = Nothing : dbsT.Close() : dbsT = Nothing
        DW = 0 : ftype = Nothing : fdefault = Nothing : fselect_all = Nothing : fEntries = Nothing
        i = 0 : pr_ID = 0
        NgBal = Nothing : PsBal = Nothing : NsBal = Nothing : ZsBal = Nothing : ExBal = Nothing : ExWt = Nothing : _1kg = Nothing
        NgBal1 = Nothing : PsBal1 = Nothing : B2B_TOTAL = Nothing : B2CL_TOTAL = Nothing
        SLESSCREDITFROMB2CS = Nothing : fchk = Nothing
        Exit Function
DataFailed:
        ' Err.Description comes from the step that failed, such as the template move or copy, the
        ' workbook open or a builder's query.
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
        dmEndGstRun(P_ExcelVariable, dbsT)
    End Function

End Module
