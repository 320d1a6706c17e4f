' Exports two GST returns to Excel through COM automation. Each export opens a database connection
' and makes sure its utility template sits in the OPERATION folder under the startup path, moving
' it there from the startup folder when needed. It then copies the template to a time-stamped file
' in OPERATION\GSTUPDATE, opens that copy in Excel and hands sheets and data tables to copy
' helpers. The GSTR-3B export fills one sheet from tables returned by a report builder chosen by
' project type. The GSTR-4 export first checks that the company is of composition type and may ask
' for receiving options, then fills seventeen sheets in a fixed order. dmEndGstRun receives the
' Excel object and the connection on the cancel and error paths.
Imports System.IO
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Data.SqlClient
Imports System.Collections.Specialized
Imports System.Data.OleDb
Partial Module pmsMdlGSTReports

    ''' <summary>
    ''' Exits for a missing template or a declined replace also return Nothing, while a cancel
    ''' reported by the builder returns "" like a finished run.
    ''' </summary>
    Function MR_GenerateExcelForGSTR3B_Vr1_5(frm1 As Object, dg As DataGridView, lbl As Label, oldnew As Integer, Optional ByVal FromDate As Date = #12:00:00 AM#, Optional ByVal ToDate As Date = #12:00:00 AM#)
        ' A failing step, such as a template copy, workbook open or data fetch, ends the export with
        ' its message: Excel and the connection are released, and the result is Nothing, not the
        ' "" of a finished run.
        On Error GoTo DataFailed

        Dim adccb As New OleDbConnection
        pmsOpenConnection(adccb)
        ' dsGSTR1 is module-level state, so it is emptied before either builder runs and tables
        ' from an earlier run are not mixed in.
        dsGSTR1.Tables.Clear()

        Dim PROJECTTYPE As String = ""
        PROJECTTYPE = MR_PMSPROJECTTYPE(adccb)
        Dim dct As New ListDictionary
        Dim dt As New DataTable
        Dim dtcol As New DataTable
        ' Only project type "TRA", compared in upper case, selects MR_GSTR3BTMS; every other value
        ' uses MR_GSTR3B. Both return a ListDictionary that is read below under the keys "1", "2"
        ' and "3".
        If UCase(PROJECTTYPE) = "TRA" Then
            dct = MR_GSTR3BTMS(dg, PROJECTTYPE, 1)
        Else
            dct = MR_GSTR3B(frm1, dg, lbl, oldnew, Nothing)
        End If
        ' A True under key "3" stops the export before any template or Excel work, with only the
        ' connection to close.
        If dct.Item("3") = True Then
            adccb.Close()
            Return ""
        End If
        ' The tables under keys "1" and "2" go unchanged to MR_CopyToExcelGST3B as dt and dtcol.
        dt = dct.Item("1")
        dtcol = dct.Item("2")
        Dim filename As String

        Dim ExcelApp As Object
        ' The template is looked for in OPERATION first. If it exists only in the startup folder,
        ' it is moved rather than copied, so later runs find it in OPERATION.
        If File.Exists(Application.StartupPath + "\" + "OPERATION" + "\" + "GSTR3B_Excel_Utility_V4.0.xlsm") = False Then
            If File.Exists(Application.StartupPath + "\" + "GSTR3B_Excel_Utility_V4.0.xlsm") = False Then
                MessageBox.Show("FILE: GSTR3B_Excel_Utility_V4.0.xlsm Not Exist in PMS." & vbCrLf & "Please copy this file under folder:-" & Application.StartupPath)
                adccb.Close()
                Exit Function
            Else
                Directory.CreateDirectory(Application.StartupPath + "\" + "OPERATION")
                File.Move(Application.StartupPath + "\" + "GSTR3B_Excel_Utility_V4.0.xlsm", Application.StartupPath + "\" + "OPERATION" + "\" + "GSTR3B_Excel_Utility_V4.0.xlsm")

            End If
        End If
        If Not Directory.Exists(Application.StartupPath + "\" + "OPERATION" + "\" + "GSTUPDATE") Then
            Directory.CreateDirectory(Application.StartupPath + "\" + "OPERATION" + "\" + "GSTUPDATE")
        End If

        ' The name is built from cdt2 as ddMMMyy plus the time of day with its colons removed.
        ' "HH" is the 24-hour clock, so 14:05:09 adds "140509".
        filename = Application.StartupPath + "\" + "OPERATION" + "\" + "GSTUPDATE" + "\" + LTrim(RTrim("GSTR3B_EXCEL_SHEET_" + Format(cdt2, "ddMMMyy") + TimeOfDay.ToString("HH:mm:ss").Replace(":", ""))) + ".xlsm"
        ExcelApp = CreateObject("Excel.Application")
        ' The name carries the time to the second, so a clash needs two runs in the same second
        ' with the same cdt2. Answering No ends the run without touching the existing file.
        If File.Exists(filename) = True Then
            Dim dr As DialogResult
            dr = MessageBox.Show("GST Returns:- GSTR3B_EXCEL_SHEET Already Exist." & vbCrLf & "Do you want to replace?", "PMS", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation)
            If dr = vbNo Then
                dmEndGstRun(ExcelApp, adccb)
                Exit Function
            End If
        End If
        ' Overwrite is True, so a Yes answer replaces the old output. The template itself is never
        ' opened; only the copy is.
        File.Copy(Application.StartupPath + "\" + "OPERATION" + "\" + "GSTR3B_Excel_Utility_V4.0.xlsm", filename, True)
        ExcelApp.Workbooks.Open(filename)

        Dim DtExcelTax As New DataTable
        Dim DsAccount As New DataSet

        Dim ActVar As String
        ActVar = ""

        ' Fills the "GSTR-3B" sheet of the opened copy from dt and dtcol, with the output path
        ' passed alongside the Excel object.
        MR_CopyToExcelGST3B(dg, dt, dtcol, "GSTR-3B", "", ExcelApp, True, 2, "", filename, frm1, False, False)
        ' The workbook is written and Excel has quit: a release step below that fails on it is
        ' skipped, as in MR_GenerateExcelForGSTR3B.
        On Error Resume Next
        ExcelApp.Quit()
        System.Runtime.InteropServices.Marshal.ReleaseComObject(ExcelApp)
        ExcelApp = Nothing
        adccb.Close()
        PROJECTTYPE = Nothing
        ExcelApp = Nothing
        filename = Nothing
        Return ""
DataFailed:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
        dmEndGstRun(ExcelApp, adccb)
    End Function
    ''' <summary>
    ''' Follows the same template-and-copy flow as the 3B export. Every exit before the last sheet
    ''' returns Nothing, and only a run that reaches the end returns "".
    ''' </summary>
    Function MR_GenerateExcelForGSTR4(dg As DataGridView, lbl As Label, FromDate As Date, ToDate As Date)
        On Error GoTo DataFailed
        Dim dct As New ListDictionary
        Dim dt As New DataTable
        Dim dtcol As New DataTable
        Dim dt1 As New DataTable
        Dim dssec As New DataTable
        Dim dtCompany As New DataTable
        Dim STARTLINE As Integer
        Dim FILENAME As String
        Dim ExcelApp As Object
        Dim DsExcelTax As New DataSet

        Dim str__Pick_Receiving_Items_Acceptance As String = ""

        Dim PARTYTYPE As Integer

        Dim adccb As New OleDbConnection
        pmsOpenConnection(adccb)
        If File.Exists(Application.StartupPath + "\" + "OPERATION" + "\" + "GSTR_4_Offline_Utility_v3.3.xls") = False Then
            ' With none of the listed utility versions in the startup folder, the user is told the
            ' file is missing.
            If File.Exists(Application.StartupPath + "\" + "GSTR_4_Offline_Utility_v2.1.xls") = False And File.Exists(Application.StartupPath + "\" + "GSTR_4_Offline_Utility_v2.2.xls") = False And File.Exists(Application.StartupPath + "\" + "GSTR_4_Offline_Utility_v2.3.xls") = False And File.Exists(Application.StartupPath + "\" + "GSTR_4_Offline_Utility_v3.2.xls") = False And File.Exists(Application.StartupPath + "\" + "GSTR_4_Offline_Utility_v3.3.xls") = False Then
                MessageBox.Show("FILE: GSTR_4_Offline_Utility_v3.3.xls Not Exist in PMS." & vbCrLf & "Please copy this file under folder:-" & Application.StartupPath)
                adccb.Close()
                Exit Function
            Else
                ' If only 2.x or 3.2 versions are present, with no 3.3, the user is told the Excel
                ' is too old and nothing is filled.
                If (File.Exists(Application.StartupPath + "\" + "GSTR_4_Offline_Utility_v2.1.xls") = True Or File.Exists(Application.StartupPath + "\" + "GSTR_4_Offline_Utility_v2.2.xls") = True Or File.Exists(Application.StartupPath + "\" + "GSTR_4_Offline_Utility_v2.3.xls") = True Or File.Exists(Application.StartupPath + "\" + "GSTR_4_Offline_Utility_v3.2.xls") = True) And File.Exists(Application.StartupPath + "\" + "GSTR_4_Offline_Utility_v3.3.xls") = False Then
                    MessageBox.Show(" You have older Version of Excel " & vbCrLf & "FILE: GSTR_4_Offline_Utility_v3.3.xls Not Exist in PMS." & vbCrLf & "Please copy this file under folder:-" & Application.StartupPath)
                    adccb.Close()
                    Exit Function
                End If
                ' This point is reached only when v3.3 is in the startup folder, because every
                ' other combination exits above. That file is then moved into OPERATION.
                Directory.CreateDirectory(Application.StartupPath + "\" + "OPERATION")
                File.Move(Application.StartupPath + "\" + "GSTR_4_Offline_Utility_v3.3.xls", Application.StartupPath + "\" + "OPERATION" + "\" + "GSTR_4_Offline_Utility_v3.3.xls")
            End If
        End If
        If Not Directory.Exists(Application.StartupPath + "\" + "OPERATION" + "\" + "GSTUPDATE") Then
            Directory.CreateDirectory(Application.StartupPath + "\" + "OPERATION" + "\" + "GSTUPDATE")
        End If

        ' The naming matches the 3B file but has no underscore before the date and ends in .xls.
        ' For example, a run at 09:30:00 gives a name ending in "093000.xls".
        FILENAME = Application.StartupPath + "\" + "OPERATION" + "\" + "GSTUPDATE" + "\" + LTrim(RTrim("GSTR_4_Excel_Utility" + Format(cdt2, "ddMMMyy") + TimeOfDay.ToString("HH:mm:ss").Replace(":", ""))) + ".xls"
        ExcelApp = CreateObject("Excel.Application")
        If File.Exists(FILENAME) = True Then
            Dim dr As DialogResult
            dr = MessageBox.Show("GST Returns:- GSTR4_EXCEL_SHEET Already Exist." & vbCrLf & "Do you want to replace?", "PMS", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation)
            If dr = vbNo Then
                dmEndGstRun(ExcelApp, adccb)
                Exit Function
            End If
        End If
        File.Copy(Application.StartupPath + "\" + "OPERATION" + "\" + "GSTR_4_Offline_Utility_v3.3.xls", FILENAME, True)
        ExcelApp.Workbooks.Open(FILENAME)
        'ONLY IF Party type is Composition

        dtCompany = pmsFillTable("select partytype from Company", adccb)
        ' Party type 1 is composition. Any other value, or none, closes the opened copy and quits
        ' Excel before any sheet is filled.
        PARTYTYPE = CInt(txcNum(dtCompany.Rows(0)("partytype")))
        If PARTYTYPE = 1 Then



        Else
            ' Only Workbooks(1), the opened copy, is closed. The copied file stays on disk in
            ' GSTUPDATE.
            MsgBox("Your Organisation in not of Composition Type, Exiting!", vbInformation, "Report Cancel")
            ExcelApp.Workbooks(1).Close()
            ExcelApp.Quit()

            dmReleaseObjects(ExcelApp)

            ExcelApp = Nothing

            adccb.Close()
            Exit Function

        End If

        'Now load cus party

        Dim str As String = ""
        str = MR_PMSPROJECTTYPE(adccb)

        Dim cartID As Integer = 0
        Dim callID As Integer = 0
        Dim invID As Integer = 0
        ' Receiving options are asked for only with the PMS or JMS project types. For any other
        ' type, cartID, callID and invID stay 0 and are passed to the builders as such.
        If UCase(str) = "PMS" Or UCase(str) = "JMS" Then
            '**************load cus party data
            Dim str__Pick_Acceptance As String
            Dim str_Select_All__Select_All As String
            Dim str_3000__3000 As String
            Dim str_1__1 As String
            str__Pick_Acceptance = "BY RECEIVING NO AND RECEIVING DATE,BY INVOICE NO AND INVOICE DATE,BY RECEIVING NO AND INVOICE DATE"
            str_Select_All__Select_All = "Select All"
            str_3000__3000 = "2500"
            str_1__1 = "1"
            ' The acceptance text holds three comma-separated choices, and str_3000__3000 holds
            ' "2500" whatever its name says. The trailing arguments are passed as zeros, blanks
            ' and Nothing.
            JK_LoadCusparty(str__Pick_Acceptance, 1, str_Select_All__Select_All, str_3000__3000, str_1__1, 2, adccb, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)
            '******************************
            If JK_FrmCusparty.JK_Close = True Then
                dmEndGstRun(ExcelApp, adccb)
                Exit Function
            Else
                If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
                    cartID = 1
                Else
                    cartID = 0
                End If
                If JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                    callID = 1
                Else
                    callID = 0
                End If
                If JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True Then
                    invID = 1
                Else
                    invID = 0
                End If
                JK_FrmCusparty.Close()
            End If

        End If

        'Now Time to fill exce GSTR-4(Part-A)
        MR_CopyToExcelGST4(dg, "Home", "", ExcelApp, False, 2, Nothing, "", "")
        ' The builders get the project type and the three flags read from the grid, so their
        ' output depends on the options chosen above.
        MR_PGST4(dg, str, 1, cartID, callID, invID, dssec, True)
        MR_CopyToExcelGST4(dg, "4-A&B(B2B)", "", ExcelApp, False, 3, dssec, "", "")
        MR_PURGST4(dg, str, 1, cartID, callID, invID, dssec, True)
        MR_CopyToExcelGST4(dg, "4C(B2BUR)", "", ExcelApp, False, 4, dssec, "", "")

        MR_CopyToExcelGST4(dg, "4D(IMPS)", "", ExcelApp, False, 5, Nothing, str__Pick_Receiving_Items_Acceptance, "")
        MR_CopyToExcelGST4(dg, "5A(B2BA)", "", ExcelApp, False, 6, Nothing, str__Pick_Receiving_Items_Acceptance, "")
        MR_CopyToExcelGST4(dg, "5A(B2BURA)", "", ExcelApp, False, 7, Nothing, str__Pick_Receiving_Items_Acceptance, "")
        MR_CopyToExcelGST4(dg, "5A(IMPSA)", "", ExcelApp, False, 8, Nothing, str__Pick_Receiving_Items_Acceptance, "")


        MR_PRGST4(dg, dssec, True)

        MR_CopyToExcelGST4(dg, "5B(CDNR)", "", ExcelApp, False, 9, dssec, "", "")
        MR_CopyToExcelGST4(dg, "5C(CDNRA)", "", ExcelApp, False, 10, Nothing, str__Pick_Receiving_Items_Acceptance, "")


        'NOW FILL CDNUR
        dorlelioMdlGSTReports.MR_PURGST4(dg, dssec, True)

        MR_CopyToExcelGST4(dg, "5B(CDNUR)", "", ExcelApp, False, 11, dssec, "", "")
        MR_CopyToExcelGST4(dg, "5C(CDNURA)", "", ExcelApp, False, 12, Nothing, str__Pick_Receiving_Items_Acceptance, "")
        MR_TXOSGSTR4(dg, str, 1, dssec, True)
        MR_CopyToExcelGST4(dg, "6(TXOS)", "", ExcelApp, False, 13, dssec, "", "")
        MR_CopyToExcelGST4(dg, "7(TXOSA)", "", ExcelApp, False, 14, Nothing, str__Pick_Receiving_Items_Acceptance, "")

        'Now ATGSTR4
        MR_ATGSTR4(dg, dssec, True)

        MR_CopyToExcelGST4(dg, "8A(AT)", "", ExcelApp, False, 15, dssec, "", "")
        MR_CopyToExcelGST4(dg, "8A-II(ATA)", "", ExcelApp, False, 16, Nothing, str__Pick_Receiving_Items_Acceptance, "")

        MR_ATADJGSTR4(dg, dssec, True)

        MR_CopyToExcelGST4(dg, "8B(ATADJ)", "", ExcelApp, False, 17, dssec, "", "")
        ' Only this final copy passes True and FILENAME; every earlier sheet call passes False and
        ' no path.
        MR_CopyToExcelGST4(dg, "8B-II(ATADJA)", "", ExcelApp, True, 18, Nothing, str__Pick_Receiving_Items_Acceptance, FILENAME)

        ' After a full run, the grid is detached from whatever the last builder bound to it, and
        ' the connection is closed.
        dg.DataSource = Nothing
        adccb.Close()

        Return ("")
DataFailed:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
        dmEndGstRun(ExcelApp, adccb)

    End Function

End Module
