' These two functions build a GSTR-9 Excel workbook. Each one gets three data tables and a stop
' flag from a builder routine, then copies a macro-enabled template into OPERATION\GSTUPDATE under
' a new name. It opens that copy through late-bound Excel automation and fills named sheets one at
' a time through a copy routine. The v1.2 function first runs a validation report into the grid,
' asks whether to continue, and shows a progress bar between sheets. Both run under On Error
' Resume Next, so a failing step is skipped silently unless Err.Number is checked.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic.Compatibility
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared
Imports System.Data.OleDb
Imports System.Web.UI.WebControls
Imports System.IO
Imports System.IO.Compression
Imports System.Runtime.InteropServices
Imports System.Data
Imports Microsoft.Office.Interop

Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' There is no return type, so the result is Object. It returns 0 when the user declines after
    ''' exceptions and "" on completion or when the builder's flag is set. The remaining exits use
    ''' Exit Function and return Nothing.
    ''' </summary>
    Function MR_ExcelForGSTR9v1_2(ByVal frm1 As Object, ByVal dg As DataGridView, ByVal lbl As System.Windows.Forms.Label, ByVal fromdate As Date, ByVal todate As Date, Optional ByVal defval As Integer = 1)
        On Error Resume Next
        Dim xlapp As Object
        Dim fname As String
        Dim cnn As OleDb.OleDbConnection = New OleDb.OleDbConnection
        pmsOpenConnection(cnn)
        Dim pmsApplicationType As String = ""
        pmsApplicationType = MR_PMSPROJECTTYPE(cnn)

        Dim dl As New System.Collections.Specialized.ListDictionary
        Dim dtHSN As New DataTable
        Dim dtGSTSee As New DataTable
        Dim dtHSN_12 As New DataTable

        Dim v As System.Windows.Forms.DialogResult = Nothing
        ' dg.RowCount is read right after this call, so the prompt below depends on the rows this
        ' call leaves in dg.
        Dim vdata = MRV_GstValidationReport_Main(dg, lbl, True, fromdate, todate, Nothing, Nothing, False, False, Nothing, "", "GST_VALIDATION", 0, frm1, False, "", Nothing, "Register Wise", False)

        ' More than one row counts as exceptions found. The Else branch only prompts when gbool is
        ' False and the count is zero or less, so a count of exactly 1, or gbool True, proceeds
        ' without asking.
        If dg.RowCount > 1 Then
            ' The result panel is hidden so the grid of exceptions fills the form while the user
            ' decides.
            frm1.SplitContainer1.Panel2.Visible = False
            frm1.SplitContainer1.Panel1.Dock = DockStyle.Fill

            v = MessageBox.Show("Exception Found In Data!!" & vbNewLine & "Do You Want To Generate GSTR-1 Report Anyway?", "GSTR1", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            If v = Windows.Forms.DialogResult.No Then
                cnn.Close()
                Return 0
            End If
        Else
            If gbool = False And dg.RowCount <= 0 Then
                v = MessageBox.Show("No Error Found!!" & vbNewLine & "Proceed To Generate GSTR-1 Report", "GSTR1", MessageBoxButtons.OKCancel, MessageBoxIcon.None)
                If v = Windows.Forms.DialogResult.Cancel Then
                    cnn.Close()
                    Exit Function
                Else
                    frm1.SplitContainer1.Panel2.Visible = True
                End If
            End If
        End If

        ' dl holds tables under keys "1", "2" and "3" and a Boolean under "4". A True flag ends
        ' the run before any file or Excel work starts.
        dl = MR_GSTR9v1_2(frm1, dg, fromdate, todate, defval)
        If dl.Item("4") = True Then
            cnn.Close()
            Return ""
        End If
        dtGSTSee = dl.Item("1")
        dtHSN = dl.Item("2")
        dtHSN_12 = dl.Item("3")

        ' The template is looked for in OPERATION first. If it is only in the startup folder it is
        ' moved, not copied, so later runs find it in OPERATION.
        If Not File.Exists(Application.StartupPath & "\OPERATION\GSTR-9 Offline Tool (v1.2).xlsm") Then
            If Not File.Exists(Application.StartupPath & "\GSTR-9 Offline Tool (v1.2).xlsm") Then
                MessageBox.Show("FILE: GSTR-9 Offline Tool (v1.2).xlsm Not Exist in PMS." & vbNewLine & "Please copy this file under folder:-" & Application.StartupPath)
                cnn.Close()
                Exit Function
            Else
                Directory.CreateDirectory(Application.StartupPath & "\OPERATION")
                File.Move(Application.StartupPath & "\GSTR-9 Offline Tool (v1.2).xlsm", Application.StartupPath & "\OPERATION\GSTR-9 Offline Tool (v1.2).xlsm")
            End If
        End If

        If Not Directory.Exists(Application.StartupPath & "\OPERATION\GSTUPDATE") Then
            Directory.CreateDirectory(Application.StartupPath & "\OPERATION\GSTUPDATE")
        End If
        ' The name combines cdt2 formatted as ddMMMyy with the current time as HHmmss with the
        ' colons removed. Because the name is unique to the second, the replace prompt below
        ' rarely fires.
        fname = Application.StartupPath & "\OPERATION\GSTUPDATE\" & LTrim(RTrim("PMSGstr9(v1.2)_SHEET_" & Format(cdt2, "ddMMMyy") & TimeOfDay.ToString("HH:mm:ss").Replace(":", ""))) & ".xlsm"
        ' Excel is started before the existence check, so every early exit from here on passes
        ' xlapp to dmEndGstRun along with cnn.
        xlapp = CreateObject("Excel.Application")
        If File.Exists(fname) = True Then
            Dim vfile As DialogResult = MessageBox.Show("GST Returns:- PMSGstr9(v1.2)_SHEET Already Exist." & vbNewLine & "Do you want to replace?", "PMS", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation)
            If vfile = Windows.Forms.DialogResult.No Then
                dmEndGstRun(xlapp, cnn)
                Exit Function
            End If
        End If

        ' Err is cleared so the check after Open reflects only failures from the copy and the
        ' open.
        Err.Clear()
        ' Overwrite is True because the user has already agreed to replace any existing file.
        File.Copy(Application.StartupPath & "\OPERATION\GSTR-9 Offline Tool (v1.2).xlsm", fname, True)

        xlapp.Workbooks.Open(fname)
        If Err.Number <> 0 Then
            MessageBox.Show("FILE: " & fname & " Could not be created or opened.")
            dmEndGstRun(xlapp, cnn)
            Exit Function
        End If
        Dim dtTemp As DataTable
        Dim dsTemp As DataSet
        Dim vval As String

        dtTemp = New DataTable
        dsTemp = New DataSet
        vval = ""

        ' Closing first ensures a fresh progress bar rather than one left from the validation
        ' step.
        Call JK_CloseProgressbar(True)
        Call JK_ShowProgressbar("GSTR-9 Report ", "Preparing...", frm1, 0, 0, "", False)
        ' Each call fills the sheet named by the string argument. The integer passed differs per
        ' sheet: 2, 3, 4, 12, 13 and 14.
        Call MR_CopyToExcelGST9v1_2(dg, dtGSTSee, dtHSN, dtHSN_12, "Home", "", xlapp, False, 2, "", "", frm1)
        ' When JK_ReSetProgressbar returns True the run ends here, leaving the workbook partly
        ' filled.
        If JK_ReSetProgressbar("GSTR-9 Report ", "Preparing...", 0, 0, "", -1L) = True Then
            dmEndGstRun(xlapp, cnn)
            Exit Function
        End If
        Call MR_CopyToExcelGST9v1_2(dg, dtGSTSee, dtHSN, dtHSN_12, "4 Outward", "", xlapp, False, 3, "", "", frm1) '--- GSTR9
        If JK_ReSetProgressbar("GSTR-9 Report ", "Preparing...", 0, 0, "", -1L) = True Then
            dmEndGstRun(xlapp, cnn)
            Exit Function
        End If
        Call MR_CopyToExcelGST9v1_2(dg, dtGSTSee, dtHSN, dtHSN_12, "5 Outward", "", xlapp, False, 4, "", "", frm1) '--- GSTR9
        If JK_ReSetProgressbar("GSTR-9 Report ", "Preparing...", 0, 0, "", -1L) = True Then
            dmEndGstRun(xlapp, cnn)
            Exit Function
        End If
        ' Unlike the other calls, this one passes Nothing instead of frm1.
        Call MR_CopyToExcelGST9v1_2(dg, dtGSTSee, dtHSN, dtHSN_12, "16 Comp DS & Goods sent on appr", "", xlapp, False, 12, "", "", Nothing)
        If JK_ReSetProgressbar("GSTR-9 Report ", "Preparing...", 0, 0, "", -1L) = True Then
            dmEndGstRun(xlapp, cnn)
            Exit Function
        End If
        Call MR_CopyToExcelGST9v1_2(dg, dtGSTSee, dtHSN, dtHSN_12, "17 HSN Outward", "", xlapp, False, 13, "", "", frm1) '---HSN
        ' The progress bar is closed before the last sheet, so there is no stop check after it.
        Call JK_CloseProgressbar(True)
        ' Only the final call passes True and fname; the earlier calls pass False and an empty
        ' path.
        Call MR_CopyToExcelGST9v1_2(dg, dtGSTSee, dtHSN, dtHSN_12, "18 HSN Inward", "", xlapp, True, 14, "", fname, frm1)
        dg.DataSource = Nothing
        cnn.Close()
        pmsApplicationType = Nothing
        xlapp = Nothing
        fname = Nothing

        Return ""
    End Function
    ''' <summary>
    ''' This variant has no validation prompt and no progress bar. It takes its data from
    ''' MR_GSTR9FinancialYear, uses the PMSGstr9.xlsm template, and also fills the "6 ITC availed"
    ''' and "9 Tax Paid" sheets. It returns "" on completion or when the flag is set, and Nothing on
    ''' other exits.
    ''' </summary>
    Function MR_GenerateExcelForGSTR9(ByVal dg As DataGridView, ByVal lbl As System.Windows.Forms.Label, ByVal fromdate As Date, ByVal todate As Date)
        On Error Resume Next
        Dim xlapp As Object
        Dim fname As String
        Dim cnn As OleDb.OleDbConnection = New OleDb.OleDbConnection
        pmsOpenConnection(cnn)
        Dim pmsApplicationType As String = ""
        pmsApplicationType = MR_PMSPROJECTTYPE(cnn)
        Dim dl As New System.Collections.Specialized.ListDictionary
        Dim dtHSN As New DataTable
        Dim dtGSTSee As New DataTable
        Dim dtHSN_12 As New DataTable

        dl = MR_GSTR9FinancialYear(dg, fromdate, todate)
        If dl.Item("4") = True Then
            cnn.Close()
            Return ""
        End If
        dtGSTSee = dl.Item("1")
        dtHSN = dl.Item("2")
        dtHSN_12 = dl.Item("3")

        If Not File.Exists(Application.StartupPath & "\OPERATION\PMSGstr9.xlsm") Then
            If Not File.Exists(Application.StartupPath & "\PMSGstr9.xlsm") Then
                MessageBox.Show("FILE: PMSGstr9.xlsm Not Exist in PMS." & vbNewLine & "Please copy this file under folder:-" & Application.StartupPath)
                cnn.Close()
                Exit Function
            Else
                Directory.CreateDirectory(Application.StartupPath & "\OPERATION")
                File.Move(Application.StartupPath & "\PMSGstr9.xlsm", Application.StartupPath & "\OPERATION\PMSGstr9.xlsm")
            End If
        End If

        If Not Directory.Exists(Application.StartupPath & "\OPERATION\GSTUPDATE") Then
            Directory.CreateDirectory(Application.StartupPath & "\OPERATION\GSTUPDATE")
        End If
        ' The name is "PMSGstr9_" plus cdt2's full month name and year. Every run in the same
        ' month therefore targets the same file and triggers the replace prompt.
        fname = Application.StartupPath & "\OPERATION\GSTUPDATE\" & "PMSGstr9_" & MonthName(cdt2.Month) & cdt2.Year & ".xlsm"
        xlapp = CreateObject("Excel.Application")
        If File.Exists(fname) = True Then
            Dim vfile As DialogResult = MessageBox.Show("GST Returns:- PMSGstr9_SHEET Already Exist." & vbNewLine & "Do you want to replace?", "PMS", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation)
            If vfile = Windows.Forms.DialogResult.No Then
                dmEndGstRun(xlapp, cnn)
                Exit Function
            End If
        End If

        ' Err is neither cleared nor checked around this copy and open. A failure here goes
        ' unreported and the sheet copies below still run.
        File.Copy(Application.StartupPath & "\OPERATION\PMSGstr9.xlsm", fname, True)

        xlapp.Workbooks.Open(fname)
        Dim dtTemp As DataTable
        Dim dsTemp As DataSet
        Dim vval As String

        dtTemp = New DataTable
        dsTemp = New DataSet
        vval = ""

        ' The sheets are filled in this fixed order. The last call is the only one given True and
        ' the output path.
        Call MR_CopyToExcelGST9(dg, dtGSTSee, dtHSN, dtHSN_12, "Home", "", xlapp, False, 2, "", "")
        Call MR_CopyToExcelGST9(dg, dtGSTSee, dtHSN, dtHSN_12, "4 Outward", "", xlapp, False, 3, "", "") '--- GSTR9
        Call MR_CopyToExcelGST9(dg, dtGSTSee, dtHSN, dtHSN_12, "5 Outward", "", xlapp, False, 4, "", "") '--- GSTR9
        Call MR_CopyToExcelGST9(dg, dtGSTSee, dtHSN, dtHSN_12, "6 ITC availed", "", xlapp, False, 5, "", "") '--- GSTR9
        Call MR_CopyToExcelGST9(dg, dtGSTSee, dtHSN, dtHSN_12, "9 Tax Paid", "", xlapp, False, 8, "", "") '--- GSTR9

        Call MR_CopyToExcelGST9(dg, dtGSTSee, dtHSN, dtHSN_12, "17 HSN Outward", "", xlapp, False, 13, "", "") '---HSN
        Call MR_CopyToExcelGST9(dg, dtGSTSee, dtHSN, dtHSN_12, "18 HSN Inward", "", xlapp, True, 14, "", fname)
        dg.DataSource = Nothing

        cnn.Close()

        ' The tables are disposed only after the final copy call, because every sheet call reads
        ' from them.
        dtGSTSee.Dispose()
        dtGSTSee = Nothing
        dtHSN.Dispose()
        dtHSN = Nothing
        dtHSN_12.Dispose()
        dtHSN_12 = Nothing
        vval = Nothing
        pmsApplicationType = Nothing
        xlapp = Nothing
        fname = Nothing
        dl = Nothing

        Return ""
    End Function

End Module
