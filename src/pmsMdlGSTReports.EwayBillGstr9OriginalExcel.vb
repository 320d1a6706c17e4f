' Builds the monthly GST Excel workbooks from templates kept beside the application: up to three
' e-way bill offline-utility workbooks in one run, and a separate GSTR-9 workbook. Each workbook
' follows the same steps. The code finds the template and moves it into the OPERATION folder,
' makes sure GSTUPDATE exists, and names the output by the month and year of cdt2. It then asks
' before overwriting, copies the template over the output, opens it in a late-bound Excel instance
' and fills its sheets through MR_CopyToeWayBill or MR_CopyToExcelGST9. Both functions read the
' module-level dates cdt1 and cdt2 (and P_Dt1, P_Dt2) but never set them. Errors are suppressed,
' so a failing step does not stop the steps after it.
Imports System.Collections.Specialized
Imports System.Data
Imports System.Data.OleDb
Imports System.IO

Imports System.IO.StringReader
Imports System.IO.StringWriter
Imports System.Runtime.InteropServices.Marshal
Imports System.Windows
Imports Microsoft.VisualBasic
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Net.Mail
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports Newtonsoft.Json

Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' Produces the e-way bill workbooks the user ticks in the selection dialog: form, products or
    ''' system. Each one gets its own Excel instance, which is released before the next is created.
    ''' It returns an empty string.
    ''' </summary>
    Public Function MR_GenerateExcelForeWayBill(ByVal dg As DataGridView, ByVal lbl As Label, ByVal FromDate As Date, ByVal ToDate As Date)
        ' Any runtime error is skipped and execution continues at the next line, so a failed COM
        ' or file call gives no message and later steps still run.
        On Error Resume Next
        Dim lstrData As New ListDictionary
        Dim ldtInvoice, ldtPurchase, ldtDebit As New DataTable
        Dim ldtEway As New DataTable
        Dim ldtTran As New DataTable
        Dim lobjds As New DataSet
        Dim lstrsql As String = ""

        Dim lobjExcel As Object, lstrfile As String

        Dim lstrOpentype, lstrReporttype, lstrVouchercode, lstrVouchertype As String
        Dim lstrReportoption, lstrReportfor, lstrMastercode, lstrMastertype As String
        ' The connection is used for the project-type lookup and the dialog. Every exit path
        ' either hands it to dmEndGstRun or closes it.
        Dim objOleDBConnection As New OleDbConnection
        pmsOpenConnection(objOleDBConnection)

        Dim lstrPropject As String = ""

        ' The template is looked for first under OPERATION and then in the startup folder. When it
        ' is found only in the startup folder, it is moved, not copied, so later runs find it
        ' under OPERATION.
        If Not File.Exists(Application.StartupPath & "\OPERATION\CEWB_Preparation_Tool.xlsm") Then
            If Not File.Exists(Application.StartupPath & "\CEWB_Preparation_Tool.xlsm") Then
                MessageBox.Show("FILE: " & "CEWB_Preparation_Tool.xlsm" & " Not Exist in PMS." & vbNewLine & "Please copy this file under folder:-" & Application.StartupPath)
                objOleDBConnection.Close()
                Exit Function
            End If
            Directory.CreateDirectory(Application.StartupPath & "\OPERATION")
            File.Move(Application.StartupPath & "\CEWB_Preparation_Tool.xlsm", Application.StartupPath & "\OPERATION\CEWB_Preparation_Tool.xlsm")
        End If

        If Not Directory.Exists(Application.StartupPath & "\OPERATION\GSTUPDATE") Then
            Directory.CreateDirectory(Application.StartupPath & "\OPERATION\GSTUPDATE")
        End If

        ' The month name and four-digit year of cdt2 are appended without a separator, so every
        ' run for the same month targets the same file, which explains the overwrite prompt below.
        lstrfile = Application.StartupPath & "\OPERATION\GSTUPDATE\eWayBillForm_Offline_Utility" & MonthName(cdt2.Month) & cdt2.Year & ".xlsm"

        ' Excel is started before the existence check so that the "No" path can hand this instance
        ' to dmEndGstRun together with the connection.
        lobjExcel = CreateObject("Excel.Application")

        If File.Exists(lstrfile) Then
            Dim namesarray As DialogResult
            namesarray = MessageBox.Show(" eWayBillForm_Offline_Utility all ready exist." & vbNewLine & "Do you want to replace?", "PMS", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
            If namesarray = DialogResult.No Then
                dmEndGstRun(lobjExcel, objOleDBConnection)
                Exit Function
            End If
        End If

        ' The copy overwrites any earlier output, so the workbook is always rebuilt from the clean
        ' template.
        File.Copy(Application.StartupPath & "\OPERATION\CEWB_Preparation_Tool.xlsm", lstrfile, True)

        lobjExcel.Workbooks.Open(lstrfile)

        lstrPropject = ""
        lstrPropject = MR_PMSPROJECTTYPE(objOleDBConnection)

        Dim lFromitem As Integer = 0
        Dim lToitem As Integer = 0

        ' lgstr1 is fixed at True, so the Else branch that sets both ranges to 1 is never reached.
        Dim lgstr1 As Boolean = True

        Dim lIvisited As Boolean = False
        Dim lPvisited As Boolean = False
        Dim lPvisited2 As Boolean = False

        Dim lInvoice_Range As Integer
        Dim lPurchase_Range As Integer

        Dim pstr As String

        If lgstr1 = True Then
            ' Only PMS and JMS project types, compared case-insensitively, show the dialog. For
            ' any other type all three flags stay False and no workbook is filled.
            If UCase(lstrPropject) = "PMS" Or UCase(lstrPropject) = "JMS" Then

                ' The first option list supplies four entries, which come back as rows 0 to 3 of
                ' DataGridView1. The report option list supplies the three entries read from
                ' DataGridView2.
                lstrOpentype = "|SL|SALE,TRANSFEROUT,|SL|PURCHASE,TRANSFERIN"
                lstrReporttype = "Select All"
                lstrVouchercode = "1000"
                lstrVouchertype = "1"
                lstrReportoption = "|SL|E-WAY BILL FORM,E-WAY BILL PRODUCTS,E-WAY BILL SYSTEM"
                lstrReportfor = "Select All"
                lstrMastercode = "3000"
                lstrMastertype = "1"
                JK_LoadCusparty(lstrOpentype, 1, lstrReporttype, lstrVouchercode, lstrVouchertype, 1, objOleDBConnection, 0, "", "", lstrReportoption,
                 1, lstrReportfor, lstrMastercode, lstrMastertype, 1, objOleDBConnection, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)
                ' Closing the dialog without choosing abandons the whole run before any sheet is
                ' written.
                If My.Forms.JK_FrmCusparty.JK_Close = True Then
                    dmEndGstRun(lobjExcel, objOleDBConnection)
                    Exit Function
                End If

                ' The two ticks are packed into one code: both ticked gives 3, only row 0 gives 1,
                ' only row 1 gives 2. With neither ticked, lInvoice_Range keeps its default of 0.
                ' For example, ticking only row 1 gives 2.
                If My.Forms.JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True And My.Forms.JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                    lInvoice_Range = 3
                Else
                    If My.Forms.JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
                        lInvoice_Range = 1
                    ElseIf My.Forms.JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                        lInvoice_Range = 2
                    End If
                End If


                ' Rows 2 and 3 are packed into lPurchase_Range with the same 1/2/3 encoding. Only
                ' the system workbook uses this value.
                If My.Forms.JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True And My.Forms.JK_FrmCusparty.DataGridView1.Rows(3).Cells(0).Value = True Then
                    lPurchase_Range = 3
                Else
                    If My.Forms.JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True Then
                        lPurchase_Range = 1
                    ElseIf My.Forms.JK_FrmCusparty.DataGridView1.Rows(3).Cells(0).Value = True Then
                        lPurchase_Range = 2
                    End If
                End If

                ' Each DataGridView2 row selects one workbook, in order: row 0 the form, row 1 the
                ' products workbook, row 2 the system workbook.
                If My.Forms.JK_FrmCusparty.DataGridView2.Rows(0).Cells(0).Value = True Then
                    lIvisited = True
                End If
                If My.Forms.JK_FrmCusparty.DataGridView2.Rows(1).Cells(0).Value = True Then
                    lPvisited = True
                End If
                If My.Forms.JK_FrmCusparty.DataGridView2.Rows(2).Cells(0).Value = True Then
                    lPvisited2 = True
                End If

                ' The dialog is closed only after all its grid values have been read, because the
                ' reads above go through the form instance.
                My.Forms.JK_FrmCusparty.Close()
            End If

        Else
            If UCase(lstrPropject) = "PMS" Or UCase(lstrPropject) = "JMS" Then
                lInvoice_Range = 1
                lPurchase_Range = 1
            End If
        End If

        ' The form workbook is filled only when it was ticked. Otherwise the Excel instance
        ' started above is quit at once.
        If lIvisited = True Then


            pstr = "CEWB_Preparation_Tool"

            MR_CopyToeWayBill(dg, "Welcome", "", lobjExcel, False, 1, Nothing)
            ' MR_EWAYBILL fills ldtEway for the cdt1 to cdt2 period and the chosen invoice range.
            ' The next call copies that table into the eWayBill sheet, using pstr to identify the
            ' template.
            MR_EWAYBILL(dg, lstrPropject, cdt1, cdt2, 0, ldtEway, True, lInvoice_Range)
            MR_CopyToeWayBill(dg, "eWayBill", "", lobjExcel, False, 2, ldtEway, "", "", pstr)


            MR_CopyToeWayBill(dg, "Master Codes", "", lobjExcel, False, 3, Nothing, lstrsql, "")


            ' In each sequence, only the last MR_CopyToeWayBill call passes True and the output
            ' path. The earlier calls pass False and no path.
            MR_CopyToeWayBill(dg, "Sample Consolidated eWayBill", "", lobjExcel, True, 4, Nothing, lstrsql, lstrfile)
            ' The COM reference is released and cleared here because lobjExcel is reused for a new
            ' instance in each later block.
            Marshal.ReleaseComObject(lobjExcel)
            lobjExcel = Nothing
        Else
            MR_QuitExcel(lobjExcel)
        End If


        ' The products workbook repeats the same template, file and prompt steps with
        ' Masters_Preparation_Tool.xlsm.
        If lPvisited = True Then

            If Not File.Exists(Application.StartupPath & "\OPERATION\Masters_Preparation_Tool.xlsm") Then
                If Not File.Exists(Application.StartupPath & "\Masters_Preparation_Tool.xlsm") Then
                    MessageBox.Show("FILE: " & "Masters_Preparation_Tool.xlsm" & " Not Exist in PMS." & vbNewLine & "Please copy this file under folder:-" & Application.StartupPath)
                    objOleDBConnection.Close()
                    Exit Function
                End If
                Directory.CreateDirectory(Application.StartupPath & "\OPERATION")
                File.Move(Application.StartupPath & "\Masters_Preparation_Tool.xlsm", Application.StartupPath & "\OPERATION\Masters_Preparation_Tool.xlsm")
            End If

            If Not Directory.Exists(Application.StartupPath & "\OPERATION\GSTUPDATE") Then
                Directory.CreateDirectory(Application.StartupPath & "\OPERATION\GSTUPDATE")
            End If

            ' The file name uses the same month-and-year suffix as the form workbook but a
            ' different prefix, so the workbooks do not overwrite each other.
            lstrfile = Application.StartupPath & "\OPERATION\GSTUPDATE\eWayBillProducts_Offline_Utility" & MonthName(cdt2.Month) & cdt2.Year & ".xlsm"

            lobjExcel = CreateObject("Excel.Application")

            If File.Exists(lstrfile) Then
                Dim namesarray As DialogResult
                namesarray = MessageBox.Show(" eWayBillProducts_Offline_Utility all ready exist." & vbNewLine & "Do you want to replace?", "PMS", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
                If namesarray = DialogResult.No Then
                    dmEndGstRun(lobjExcel, objOleDBConnection)
                    Exit Function
                End If
            End If

            File.Copy(Application.StartupPath & "\OPERATION\Masters_Preparation_Tool.xlsm", lstrfile, True)

            lobjExcel.Workbooks.Open(lstrfile)

            MR_CopyToeWayBill(dg, "Welcome", "", lobjExcel, False, 1, Nothing)
            ' ldtEway is shared by the products, clients and suppliers steps. Each fill call is
            ' followed directly by the copy that consumes it, so these pairs must stay in order.
            MR_EWAYBILLPROD(dg, lstrPropject, cdt1, cdt2, 0, ldtEway, True, lInvoice_Range)
            MR_CopyToeWayBill(dg, "Products", "", lobjExcel, False, 2, ldtEway)
            MR_EWAYBILLCLIENT(dg, lstrPropject, cdt1, cdt2, 0, ldtEway, True, lInvoice_Range)
            MR_CopyToeWayBill(dg, "Clients", "", lobjExcel, False, 3, ldtEway)
            MR_EWAYBILLSUPPLIER(dg, lstrPropject, cdt1, cdt2, 0, ldtEway, True, lInvoice_Range)
            MR_CopyToeWayBill(dg, "Suppliers", "", lobjExcel, False, 4, ldtEway)
            ' The transporter, master-code and sample sheets are copied without a data table, with
            ' sheet positions 5 to 10 following the fixed template order.
            MR_CopyToeWayBill(dg, "Tranporter", "", lobjExcel, False, 5, Nothing, lstrsql, "")
            MR_CopyToeWayBill(dg, "Master Codes", "", lobjExcel, False, 6, Nothing, lstrsql, "")
            MR_CopyToeWayBill(dg, "Sample Products", "", lobjExcel, False, 7, Nothing, lstrsql, "")
            MR_CopyToeWayBill(dg, "Sample Clients", "", lobjExcel, False, 8, Nothing, lstrsql, "")
            MR_CopyToeWayBill(dg, "Sample Suppliers", "", lobjExcel, False, 9, Nothing, lstrsql, "")
            MR_CopyToeWayBill(dg, "Sample Tranporter", "", lobjExcel, True, 10, Nothing, lstrsql, lstrfile)
            Marshal.ReleaseComObject(lobjExcel)
            lobjExcel = Nothing
        End If


        ' The system workbook is the only one that passes both the invoice and purchase ranges.
        If lPvisited2 = True Then


            ' Answering "No" or missing this template exits here, after any earlier workbooks in
            ' the same run have already been written.
            If Not File.Exists(Application.StartupPath & "\OPERATION\EWB_Preparation_Tool.xlsm") Then
                If Not File.Exists(Application.StartupPath & "\EWB_Preparation_Tool.xlsm") Then
                    MessageBox.Show("FILE: " & "EWB_Preparation_Tool.xlsm" & " Not Exist in PMS." & vbNewLine & "Please copy this file under folder:-" & Application.StartupPath)
                    objOleDBConnection.Close()
                    Exit Function
                End If

                Directory.CreateDirectory(Application.StartupPath & "\OPERATION")
                File.Move(Application.StartupPath & "\EWB_Preparation_Tool.xlsm", Application.StartupPath & "\OPERATION\EWB_Preparation_Tool.xlsm")
            End If

            If Not Directory.Exists(Application.StartupPath & "\OPERATION\GSTUPDATE") Then
                Directory.CreateDirectory(Application.StartupPath & "\OPERATION\GSTUPDATE")
            End If

            lstrfile = Application.StartupPath & "\OPERATION\GSTUPDATE\eWayBillSystem_Offline_Utility" & MonthName(cdt2.Month) & cdt2.Year & ".xlsm"

            lobjExcel = CreateObject("Excel.Application")

            If File.Exists(lstrfile) Then
                Dim namesarray As DialogResult
                namesarray = MessageBox.Show(" eWayBillSystem_Offline_Utility all ready exist." & vbNewLine & "Do you want to replace?", "PMS", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
                If namesarray = DialogResult.No Then
                    dmEndGstRun(lobjExcel, objOleDBConnection)
                    Exit Function
                End If
            End If

            File.Copy(Application.StartupPath & "\OPERATION\EWB_Preparation_Tool.xlsm", lstrfile, True)

            lobjExcel.Workbooks.Open(lstrfile)

            pstr = "EWB_Preparation_Tool"

            MR_CopyToeWayBill(dg, "Welcome", "", lobjExcel, False, 1, Nothing)
            ' This step reads P_Dt1 and P_Dt2 instead of cdt1 and cdt2, so its period can differ
            ' from the one used for the file name.
            MR_EWAYBILLSYSTEM(dg, lstrPropject, P_Dt1, P_Dt2, 0, ldtEway, True, lInvoice_Range, lPurchase_Range)
            MR_CopyToeWayBill(dg, "eWayBill", "", lobjExcel, False, 2, ldtEway, "", "", pstr)
            MR_CopyToeWayBill(dg, "Master Codes", "", lobjExcel, False, 3, Nothing, lstrsql, "")
            MR_CopyToeWayBill(dg, "Sample eWayBill", "", lobjExcel, True, 4, Nothing, lstrsql, lstrfile)
            Marshal.ReleaseComObject(lobjExcel)
            lobjExcel = Nothing
        End If
        ' This close is reached only when no early exit happened in any of the three blocks.
        objOleDBConnection.Close()

        ldtInvoice = Nothing
        ldtInvoice.Dispose()
        ldtPurchase = Nothing
        ldtPurchase.Dispose()
        ldtTran = Nothing
        ldtTran.Dispose()

        lstrsql = Nothing
        pstr = Nothing
        lstrOpentype = Nothing
        lstrReporttype = Nothing
        lstrVouchercode = Nothing
        lstrVouchertype = Nothing
        lstrPropject = Nothing

        lFromitem = Nothing
        lToitem = Nothing
        lPurchase_Range = Nothing
        lobjExcel = Nothing
        lstrfile = Nothing
        lstrData = Nothing
        lPvisited = Nothing
        ' The function has no declared return type, so the empty string is returned as Object.
        Return ""

    End Function
    ''' <summary>
    ''' Produces the GSTR-9 workbook from the PMSGstr9.xlsx template. It fills a single sheet,
    ''' GSTR-9, in one MR_CopyToExcelGST9 call and returns an empty string.
    ''' </summary>
    Public Function MR_GenerateExcelForGSTR9_Original(ByVal dg As DataGridView, ByVal lbl As Label)
        ' Errors are suppressed here too, so a failure in any COM or file step is skipped
        ' silently.
        On Error Resume Next

        Dim lobjExcel As Object, lstrfile As String
        Dim objOleDBConnection As New OleDbConnection
        pmsOpenConnection(objOleDBConnection)

        Dim lstrPropject As String = ""
        lstrPropject = MR_PMSPROJECTTYPE(objOleDBConnection)


        ' lstrData1 is new and empty, so all three lookups below give Nothing, and
        ' MR_CopyToExcelGST9 receives Nothing for all three tables.
        Dim lstrData1 As New ListDictionary
        Dim ldtInvoice, ldtPurchase, ldtCredit As New DataTable
        ldtInvoice = lstrData1("1")
        ldtPurchase = lstrData1("2")
        ldtCredit = lstrData1("3")

        ' The template is located with the same OPERATION-first lookup as above. When only the
        ' startup copy exists, it is moved into OPERATION.
        If Not File.Exists(Application.StartupPath & "\OPERATION\PMSGstr9.xlsx") Then
            If Not File.Exists(Application.StartupPath & "\PMSGstr9.xlsx") Then
                MessageBox.Show("FILE: " & "PMSGstr9.xlsx" & " Not Exist in PMS." & vbNewLine & "Please copy this file under folder:-" & Application.StartupPath)
                objOleDBConnection.Close()
                Exit Function
            End If
            Directory.CreateDirectory(Application.StartupPath & "\OPERATION")
            File.Move(Application.StartupPath & "\PMSGstr9.xlsx", Application.StartupPath & "\OPERATION\PMSGstr9.xlsx")
        End If

        If Not Directory.Exists(Application.StartupPath & "\OPERATION\GSTUPDATE") Then
            Directory.CreateDirectory(Application.StartupPath & "\OPERATION\GSTUPDATE")
        End If

        ' The output is an .xlsx file with an underscore before the month-and-year suffix, for
        ' example PMSGstr9_ followed by the month name and year.
        lstrfile = Application.StartupPath & "\OPERATION\GSTUPDATE\PMSGstr9_" & MonthName(cdt2.Month) & cdt2.Year & ".xlsx"

        lobjExcel = CreateObject("Excel.Application")

        ' Answering "No" passes the new Excel instance and the connection to dmEndGstRun before
        ' the template is copied, so the existing file is left untouched.
        If File.Exists(lstrfile) Then
            Dim namesarray As DialogResult
            namesarray = MessageBox.Show("GST Returns:- PMSGstr9_SHEET Already Exist." & vbNewLine & "Do you want to replace?", "PMS", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
            If namesarray = DialogResult.No Then
                dmEndGstRun(lobjExcel, objOleDBConnection)
                Exit Function
            End If
        End If

        File.Copy(Application.StartupPath & "\OPERATION\PMSGstr9.xlsx", lstrfile, True)

        lobjExcel.Workbooks.Open(lstrfile)


        Dim ldtEway As New DataTable
        Dim lobjds As New DataSet
        Dim lstrsql As String = ""

        ' Sheet position 1 with True and the output path makes this call both the first and the
        ' final write for the workbook.
        MR_CopyToExcelGST9(dg, ldtInvoice, ldtPurchase, ldtCredit, "GSTR-9", "", lobjExcel, True, 1, "", lstrfile)
        ' The COM reference is released right after the only fill call. The connection is closed
        ' only after that.
        Marshal.ReleaseComObject(lobjExcel)
        lobjExcel = Nothing

        objOleDBConnection.Close()

        ldtInvoice = Nothing
        ldtInvoice.Dispose()
        ldtPurchase = Nothing
        ldtPurchase.Dispose()

        ldtCredit = Nothing
        ldtCredit.Dispose()
        lstrsql = Nothing

        lstrPropject = Nothing

        lobjExcel = Nothing
        lstrfile = Nothing

        lstrData1 = Nothing

        Return ""

    End Function
End Module
