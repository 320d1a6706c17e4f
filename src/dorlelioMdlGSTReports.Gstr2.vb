Imports System.IO
Imports System.Data.OleDb
Imports System.Runtime.InteropServices

Partial Module dorlelioMdlGSTReports

#Region "E-invoice Form B and e-way bill preparation tools"
    ''' <summary>
    ''' The bills of the period as a ready IN list ('1','2',...) for the _MAIN grid builders. Over
    ''' 8000 characters the builders join Temp4 instead (MRVJHN_GV), so Temp4.string1 is then
    ''' filled with the same numbers.
    ''' </summary>
    Private Function MRV_BillListForPeriod(ByVal cn As OleDbConnection, ByVal SDT As Date, ByVal EDT As Date) As String
        On Error Resume Next
        Dim dt As New DataTable
        Using da As New OleDbDataAdapter("select invno from sale where invdate between ? and ? order by invdate, invno", cn)
            da.SelectCommand.Parameters.Add(New OleDbParameter("@d1", OleDbType.Date)).Value = SDT
            da.SelectCommand.Parameters.Add(New OleDbParameter("@d2", OleDbType.Date)).Value = EDT
            da.Fill(dt)
        End Using
        Dim lst As New List(Of String)
        For Each r As DataRow In dt.Rows
            lst.Add("'" & Replace(r("invno").ToString, "'", "''") & "'")
        Next
        Dim bill_no As String = IIf(lst.Count = 0, "''", String.Join(",", lst))
        pmsMdlGSTReports.MRVJHN_GV = Len(bill_no)
        If pmsMdlGSTReports.MRVJHN_GV > 8000 Then
            dorlelioFillTable("delete from temp4", cn)
            For Each r As DataRow In dt.Rows
                Using cmd As New OleDbCommand("insert into temp4(string1) values(?)", cn)
                    cmd.Parameters.AddWithValue("@p1", r("invno").ToString)
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End If
        Return bill_no
    End Function

    ''' <summary>The option table the _MAIN builders read; row 7 column 1 "Yes" adds batch details.</summary>
    Private Function MRV_ToolOptions() As DataTable
        Dim dtMn As New DataTable
        dtMn.Columns.Add("Option", GetType(String))
        dtMn.Columns.Add("Value", GetType(String))
        For i As Integer = 0 To 7
            dtMn.Rows.Add("", "No")
        Next
        dtMn.Rows(7)(0) = "Batch Details"
        Return dtMn
    End Function

    ''' <summary>
    ''' Copies the template from OPERATION (moving it there from the startup folder once), names
    ''' the output OPERATION\GSTUPDATE\(outName)(Month)(Year)(ext) and asks before replacing it.
    ''' Returns "" when the template is missing or the user keeps the old file.
    ''' </summary>
    Private Function MRV_PrepareToolWorkbook(ByVal template As String, ByVal outName As String, ByVal EDT As Date) As String
        If Not File.Exists(Application.StartupPath & "\OPERATION\" & template) Then
            If Not File.Exists(Application.StartupPath & "\" & template) Then
                MessageBox.Show("FILE: " & template & " Not Exist in PMS." & vbNewLine & "Please copy this file under folder:-" & Application.StartupPath)
                Return ""
            End If
            Directory.CreateDirectory(Application.StartupPath & "\OPERATION")
            File.Move(Application.StartupPath & "\" & template, Application.StartupPath & "\OPERATION\" & template)
        End If
        If Not Directory.Exists(Application.StartupPath & "\OPERATION\GSTUPDATE") Then
            Directory.CreateDirectory(Application.StartupPath & "\OPERATION\GSTUPDATE")
        End If
        Dim lstrfile As String = Application.StartupPath & "\OPERATION\GSTUPDATE\" & outName & MonthName(EDT.Month) & EDT.Year & Path.GetExtension(template)
        If File.Exists(lstrfile) Then
            If MessageBox.Show(" " & outName & " all ready exist." & vbNewLine & "Do you want to replace?", "PMS", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = DialogResult.No Then
                Return ""
            End If
        End If
        File.Copy(Application.StartupPath & "\OPERATION\" & template, lstrfile, True)
        Return lstrfile
    End Function

    ''' <summary>
    ''' The sheet a _MAIN builder put into pmsMdlGSTReports.gsthsn under name (the gsthsn of this
    ''' module is another set); the grid they leave holds only the columns.
    ''' </summary>
    Private Function MRV_SheetTable(ByVal name As String) As DataTable
        Dim dt As DataTable = pmsMdlGSTReports.gsthsn.Tables(name)
        If dt Is Nothing Then Return New DataTable
        Return dt.Copy
    End Function

    ''' <summary>
    ''' An e-way bill tool workbook (EWB or CEWB): a copy of (tool).xlsm with its Welcome sheet, the
    ''' eWayBill sheet from dt, Master Codes and the sample sheet, whose call saves it.
    ''' </summary>
    Private Sub MRV_WriteEwayBillTool(ByVal dg As DataGridView, ByVal tool As String, ByVal sampleSheet As String, ByVal dt As DataTable, ByVal EDT As Date)
        On Error Resume Next
        Dim lstrfile As String = MRV_PrepareToolWorkbook(tool & ".xlsm", tool & "_", EDT)
        If lstrfile = "" Then Exit Sub
        Dim lobjExcel As Object = CreateObject("Excel.Application")
        lobjExcel.Workbooks.Open(lstrfile)
        MR_CopyToeWayBill(dg, "Welcome", "", lobjExcel, False, 1, Nothing)
        MR_CopyToeWayBill(dg, "eWayBill", "", lobjExcel, False, 2, dt, "", "", tool)
        MR_CopyToeWayBill(dg, "Master Codes", "", lobjExcel, False, 3, Nothing, "", "")
        MR_CopyToeWayBill(dg, sampleSheet, "", lobjExcel, True, 4, Nothing, "", lstrfile)
        Marshal.ReleaseComObject(lobjExcel)
    End Sub

    ''' <summary>
    ''' E-invoice FORM B: the invoice sheet (MRV_EINVOICING_MAIN) and the item sheet
    ''' (MRV_EINVOICINGITEMS_MAIN) of the registered-party bills of SDT..EDT, exported with the
    ''' grid writer asCopyToExcel to OPERATION\GSTUPDATE\EInvoice_FormB_(Month)(Year).xls.
    ''' </summary>
    Public Function MRV_FormBEInvoiceSystem_20042021(ByVal frm As Object, ByVal dg As DataGridView, ByVal lbl As Label, ByVal SDT As Date, ByVal EDT As Date, ByVal STTRANS As Integer, ByVal M_STTrans As String) As String
        ' A failing step, such as a sheet builder that passes on its failure (the invoice lines of
        ' a company table without a row), ends the form with its message before the sheet is
        ' exported: the connection is closed, and the result is Nothing.
        On Error GoTo DataFailed
        Dim cn As New OleDbConnection
        dorlelioOpenConnection(cn)
        P_Dt1 = Format(SDT, "yyyy\/MM\/dd") : P_Dt2 = Format(EDT, "yyyy\/MM\/dd")
        Dim bill_no As String = MRV_BillListForPeriod(cn, SDT, EDT)
        Dim dtMn As DataTable = MRV_ToolOptions()
        Dim title As String = "E-INVOICE SYSTEM > FORM B [" & Format(SDT, "dd/MM/yyyy") & " To " & Format(EDT, "dd/MM/yyyy") & "]"

        If Not Directory.Exists(Application.StartupPath & "\OPERATION\GSTUPDATE") Then
            Directory.CreateDirectory(Application.StartupPath & "\OPERATION\GSTUPDATE")
        End If
        Dim lstrfile As String = Application.StartupPath & "\OPERATION\GSTUPDATE\EInvoice_FormB_" & MonthName(EDT.Month) & EDT.Year & ".xls"
        If File.Exists(lstrfile) Then
            If MessageBox.Show(" EInvoice_FormB all ready exist." & vbNewLine & "Do you want to replace?", "PMS", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = DialogResult.No Then
                cn.Close()
                Return ""
            End If
            File.Delete(lstrfile)
        End If

        pmsMdlGSTReports.gsthsn.Tables.Clear()
        MRV_EINVOICINGITEMS_MAIN(dg, M_STTrans, bill_no, dtMn, 1, , , , , , , , , , False, M_STTrans)
        dg.DataSource = MRV_SheetTable("eInvoiceItems Detail")
        asCopyToExcel(dg, "Items", title, lstrfile)
        pmsMdlGSTReports.gsthsn.Tables.Clear()
        MRV_EINVOICING_MAIN(dg, M_STTrans, bill_no, dtMn, 1, , , , , , , , , , False, M_STTrans)
        dg.DataSource = MRV_SheetTable("eInvoice Detail")
        asCopyToExcel(dg, "Invoice", title, lstrfile)
        lbl.Text = title
        cn.Close()
        Return ""
DataFailed:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
        cn.Close()
    End Function

    ''' <summary>
    ''' EWB preparation tool: the e-way bill sheet (MRV_EWBPREPARATIONTOOL_MAIN, for the party
    ''' choice All / Register Wise / UnRegister Wise) written to a copy of EWB_Preparation_Tool.xlsm.
    ''' </summary>
    Public Function MRV_EWBPREPERATIONUTILITY_04052021(ByVal frm As Object, ByVal dg As DataGridView, ByVal lbl As Label, ByVal SDT As Date, ByVal EDT As Date, ByVal STTRANS As Integer, ByVal M_STTrans As String, Optional ByVal RegisterType As String = "All") As String
        On Error Resume Next
        Dim cn As New OleDbConnection
        dorlelioOpenConnection(cn)
        P_Dt1 = Format(SDT, "yyyy\/MM\/dd") : P_Dt2 = Format(EDT, "yyyy\/MM\/dd")
        Dim bill_no As String = MRV_BillListForPeriod(cn, SDT, EDT)
        Dim dtMn As DataTable = MRV_ToolOptions()

        pmsMdlGSTReports.gsthsn.Tables.Clear()
        MRV_EWBPREPARATIONTOOL_MAIN(dg, M_STTrans, bill_no, dtMn, 1, , , , , , , , , , False, M_STTrans, RegisterType)
        Dim dtEway As DataTable = MRV_SheetTable("EwayBill Detail")

        MRV_WriteEwayBillTool(dg, "EWB_Preparation_Tool", "Sample eWayBill", dtEway, EDT)
        lbl.Text = "E-WAY BILL SYSTEM > EWB PREPARATION TOOL (" & RegisterType & ") [" & Format(SDT, "dd/MM/yyyy") & " To " & Format(EDT, "dd/MM/yyyy") & "]"
        cn.Close()
        Return ""
    End Function

    ''' <summary>
    ''' CEWB preparation tool: the consolidated e-way bill sheet (MRV_CEWBPREPARATIONTOOL_MAIN)
    ''' written to a copy of CEWB_Preparation_Tool.xlsm.
    ''' </summary>
    Public Function MRV_CEWBPREPERATIONUTILITY_06052021(ByVal frm As Object, ByVal dg As DataGridView, ByVal lbl As Label, ByVal SDT As Date, ByVal EDT As Date, ByVal STTRANS As Integer, ByVal M_STTrans As String) As String
        On Error Resume Next
        Dim cn As New OleDbConnection
        dorlelioOpenConnection(cn)
        P_Dt1 = Format(SDT, "yyyy\/MM\/dd") : P_Dt2 = Format(EDT, "yyyy\/MM\/dd")
        Dim bill_no As String = MRV_BillListForPeriod(cn, SDT, EDT)
        Dim dtMn As DataTable = MRV_ToolOptions()

        pmsMdlGSTReports.gsthsn.Tables.Clear()
        MRV_CEWBPREPARATIONTOOL_MAIN(dg, M_STTrans, bill_no, dtMn, 1, , , , , , , , , , False, M_STTrans)
        Dim dtCewb As DataTable = MRV_SheetTable("EwayBill Detail")

        MRV_WriteEwayBillTool(dg, "CEWB_Preparation_Tool", "Sample Consolidated eWayBill", dtCewb, EDT)
        lbl.Text = "E-WAY BILL SYSTEM > CEWB PREPARATION TOOL [" & Format(SDT, "dd/MM/yyyy") & " To " & Format(EDT, "dd/MM/yyyy") & "]"
        cn.Close()
        Return ""
    End Function

    ''' <summary>
    ''' Master preparation tool: the Products, Clients, Suppliers and Transporter sheets
    ''' (MRV_PRODUCTTOOL_MAIN, MRV_CLIENTTOOL_MAIN, MRV_SUPPLIERTOOL_MAIN,
    ''' ZENMEVEX_TRANSPORTERTOOL_MAIN) written to a copy of Masters_Preparation_Tool.xlsm.
    ''' </summary>
    Public Function MRV_MASTERPREPERATIONUTILITY_13052021(ByVal frm As Object, ByVal dg As DataGridView, ByVal lbl As Label, ByVal SDT As Date, ByVal EDT As Date, ByVal STTRANS As Integer, ByVal M_STTrans As String) As String
        ' A failing step, such as a sheet builder that passes on its failure (the products of a
        ' company table without a row) or a workbook copy that cannot be opened, ends the tool with
        ' its message before the workbook is filled: Excel and the connection are released, and the
        ' result is Nothing.
        On Error GoTo DataFailed
        Dim lobjExcel As Object = Nothing
        Dim cn As New OleDbConnection
        dorlelioOpenConnection(cn)
        P_Dt1 = Format(SDT, "yyyy\/MM\/dd") : P_Dt2 = Format(EDT, "yyyy\/MM\/dd")
        Dim bill_no As String = MRV_BillListForPeriod(cn, SDT, EDT)
        Dim dtMn As DataTable = MRV_ToolOptions()

        pmsMdlGSTReports.gsthsn.Tables.Clear()
        MRV_PRODUCTTOOL_MAIN(dg, M_STTrans, bill_no, dtMn, 1, , , , , , , , , , False, M_STTrans)
        Dim dtProd As DataTable = MRV_SheetTable("Product Detail")
        pmsMdlGSTReports.gsthsn.Tables.Clear()
        MRV_CLIENTTOOL_MAIN(dg, M_STTrans, bill_no, dtMn, 1, , , , , , , , , , False, M_STTrans)
        Dim dtClient As DataTable = MRV_SheetTable("Client Detail")
        pmsMdlGSTReports.gsthsn.Tables.Clear()
        MRV_SUPPLIERTOOL_MAIN(dg, M_STTrans, bill_no, dtMn, 1, , , , , , , , , , False, M_STTrans)
        Dim dtSupp As DataTable = MRV_SheetTable("Supplier Detail")
        pmsMdlGSTReports.gsthsn.Tables.Clear()
        ZENMEVEX_TRANSPORTERTOOL_MAIN(dg, M_STTrans, bill_no, dtMn, 1, , , , , , , , , , False, M_STTrans)
        Dim dtTrans As DataTable = MRV_SheetTable("Transporter Detail")

        Dim lstrfile As String = MRV_PrepareToolWorkbook("Masters_Preparation_Tool.xlsm", "Masters_Preparation_Tool_", EDT)
        If lstrfile <> "" Then
            lobjExcel = CreateObject("Excel.Application")
            lobjExcel.Workbooks.Open(lstrfile)
            MR_CopyToeWayBill(dg, "Welcome", "", lobjExcel, False, 1, Nothing)
            MR_CopyToeWayBill(dg, "Products", "", lobjExcel, False, 2, dtProd)
            MR_CopyToeWayBill(dg, "Clients", "", lobjExcel, False, 3, dtClient)
            MR_CopyToeWayBill(dg, "Suppliers", "", lobjExcel, False, 4, dtSupp)
            MR_CopyToeWayBill(dg, "Tranporter", "", lobjExcel, False, 5, dtTrans, "", "")
            MR_CopyToeWayBill(dg, "Master Codes", "", lobjExcel, True, 6, Nothing, "", lstrfile)
            ' The workbook is written and Excel has quit: a release step below that fails on it is
            ' skipped, as in MR_WriteEwayBillTool.
            On Error Resume Next
            Marshal.ReleaseComObject(lobjExcel)
            lobjExcel = Nothing
        End If
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        dg.DataSource = dtProd
        lbl.Text = "E-WAY BILL SYSTEM > MASTER PREPARATION TOOL [" & Format(SDT, "dd/MM/yyyy") & " To " & Format(EDT, "dd/MM/yyyy") & "]"
        cn.Close()
        Return ""
DataFailed:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
        dmEndGstRun(lobjExcel, cn)
    End Function
#End Region

End Module
