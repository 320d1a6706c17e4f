' Builds DataTables for GST return screens and binds each one to a DataGridView: an export
' summary, a GST6 listing of sale lines tied to money receipts, and an HSN summary. Each public
' routine opens its own OleDb connection and reads the company table for its yearfrom and yearto.
' It then lays out columns (and, for the export summary, three leading header rows) and calls a
' private preparer to fill the data. Last, it binds the table, formats the grid by column and row
' index, and closes the connection. The column builders must run before the row builders and
' preparers, because every later write addresses cells by position. Most routines run under On
' Error Resume Next, so a failing statement is skipped and the following steps work on whatever
' the table then holds.
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Partial Module pmsMdlGSTReports

    ''' <summary>
    ''' Adds the five columns of the documents-issued summary, and only the first one has a title. A
    ''' column added with an empty name gets a default name from the DataTable, so the four blank
    ''' adds do not clash. MR_CreateColumnForAdvanceDetailsGSTR12_Vr1_5 expects these five columns
    ''' to exist.
    ''' </summary>
    Private Sub MR_CreateColumnForAdvanceDetailsGSTR122_Vr1_5(ByVal dtAdv As DataTable)
        On Error Resume Next
        dtAdv.Columns.Add(New DataColumn("Summary of documents issued during the tax period (13) ", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
    End Sub
    ''' <summary>
    ''' Appends three rows to a table that must already have at least five columns. Row 0 holds the
    ''' total labels in columns 3 and 4, row 1 is a blank spacer, and row 2 holds the column
    ''' captions. If the columns are missing, each cell write fails and is skipped, which leaves
    ''' empty rows.
    ''' </summary>
    Private Sub MR_CreateColumnForAdvanceDetailsGSTR12_Vr1_5(ByVal dtAdv As DataTable)
        On Error Resume Next
        Dim dr As DataRow
        For i As Integer = 0 To 2
            dr = dtAdv.NewRow
            dtAdv.Rows.Add(dr)
        Next i
        ' Rows are addressed as indexes 0 to 2, so this assumes the table had no rows before the
        ' adds above. Otherwise the labels would land on the rows that were already there.
        For i As Integer = 0 To 2
            If i = 2 Then
                dtAdv.Rows(i).Item(0) = "Nature  of Document"
                dtAdv.Rows(i).Item(1) = "Sr. No. From"
                dtAdv.Rows(i).Item(2) = "Sr. No. To"
                dtAdv.Rows(i).Item(3) = "Total Number"
                dtAdv.Rows(i).Item(4) = "Cancelled"
            ElseIf i = 0 Then
                dtAdv.Rows(i).Item(0) = ""
                dtAdv.Rows(i).Item(1) = ""
                dtAdv.Rows(i).Item(2) = ""
                dtAdv.Rows(i).Item(3) = "Total Number"
                dtAdv.Rows(i).Item(4) = "Total Cancelled"
            Else
                dtAdv.Rows(i).Item(0) = ""
                dtAdv.Rows(i).Item(1) = ""
                dtAdv.Rows(i).Item(2) = ""
                dtAdv.Rows(i).Item(3) = ""
                dtAdv.Rows(i).Item(4) = ""
            End If
        Next i
        dr = Nothing
    End Sub
    ''' <summary>
    ''' Shows the export summary: nine columns, the three header rows, then the preparer, which gets
    ''' the first company row's yearfrom and yearto.
    ''' </summary>
    Public Sub MR_EXPORT_Vr1_5(ByVal dg As DataGridView)
        On Error Resume Next
        Dim dtBProd As New DataTable
        Dim dtDRDtl As New DataTable
        Dim dtProd As New DataTable
        Dim asCompDt As New DataTable
        Dim asCon As New OleDb.OleDbConnection
        pmsOpenConnection(asCon)

        dtBProd = New DataTable
        dtDRDtl = New DataTable
        dtProd = New DataTable
        asCompDt = New DataTable
        asCompDt.Rows.Clear()
        asCompDt.Columns.Clear()
        asCompDt = pmsFillTable("Select * from company", asCon)

        Dim dtMain As New DataTable
        dtMain.Clear()
        dtMain.Columns.Clear()
        dtMain = New DataTable
        dtMain.TableName = "SaleTable"
        pmsLoadGrossGSTR1(asCon)

        ' The columns must exist before MR_CreateColumnForEXPP_Vr1_5, which writes its labels into
        ' columns 0 to 8 by index.
        MR_CreateColumnForEXP_Vr1_5(dtMain)
        MR_CreateColumnForEXPP_Vr1_5(dtMain)
        ' Only row 0 of the company table is read. If that table is empty, Rows(0) throws, and
        ' under Resume Next this whole call is skipped, leaving only the header rows.
        MR_PrepairDataTableWithqueryGSTREXP_Vr1_5(dtMain, asCompDt.Rows(0).Item("yearfrom"), asCompDt.Rows(0).Item("yearto"), asCon)

        ' DataSource is cleared first because Rows.Clear is not allowed while the grid is bound.
        dg.DataSource = Nothing : dg.Rows.Clear() : dg.Columns.Clear()
        dg.DataSource = dtMain
        ' Blank DataColumn names appear as default names such as Column1 in the headers, so
        ' headers 1 to 8 are blanked. Column 0 keeps the section title, and grid row 2 carries the
        ' real captions.
        dg.Columns(1).HeaderText = "" : dg.Columns(2).HeaderText = ""
        dg.Columns(3).HeaderText = "" : dg.Columns(4).HeaderText = ""
        dg.Columns(5).HeaderText = "" : dg.Columns(6).HeaderText = ""
        dg.Columns(7).HeaderText = "" : dg.Columns(8).HeaderText = ""

        dg.Columns(0).Width = 130
        dg.Columns(8).Width = 110
        ' Row 2 is the caption row. Its captions over invoice value, rate and taxable value are
        ' right-aligned to match those numeric columns.
        dg.Rows(2).Cells(3).Style.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Rows(2).Cells(7).Style.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Rows(2).Cells(8).Style.Alignment = DataGridViewContentAlignment.MiddleRight
        ' Under Resume Next this line is still reached after earlier failures, so the connection
        ' is closed either way.
        asCon.Close()

    End Sub
    Private Sub MR_PrepairDataTableWithqueryGSTREXP_Vr1_5(ByVal dtMain As DataTable, ByVal FromDate As Date,
                                                     ByVal ToDate As Date,
                                                     ByVal asCon As OleDb.OleDbConnection)
        On Error Resume Next
    End Sub

    ''' <summary>
    ''' Builds the fifteen named columns of the GST6 listing. The preparer writes invoice fields
    ''' into columns 0 to 6 and the rate and amount pairs into columns 7 to 14, all by index, so the
    ''' order here must not change.
    ''' </summary>
    Private Sub MR_CreateColumnForAdvanceDetailsGSTR6_Vr1_5(ByVal dtAdv As DataTable)
        On Error Resume Next
        dtAdv.Columns.Add(New DataColumn("Invoice Number", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Invoice date", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("GSTIN/UIN", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Document Number", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Document Date", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Total Invoice Value", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Type", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("IGST Rate", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("IGST Amount", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("CGST Rate", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("CGST Amount", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("SGST Rate", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("SGST Amount", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("CESS Rate", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("CESS Amount", GetType(Object)))
    End Sub

    ''' <summary>
    ''' Nine columns for the export summary, with only the first one titled; the blank names get
    ''' default names, as in the documents summary.
    ''' </summary>
    Private Sub MR_CreateColumnForEXP_Vr1_5(ByVal dtAdv As DataTable)
        On Error Resume Next
        dtAdv.Columns.Add(New DataColumn("Summary For EXP(6)", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))

    End Sub
    ''' <summary>
    ''' Same three-row layout as the documents summary, but over nine columns: row 0 holds the total
    ''' labels, row 1 is blank and row 2 holds the captions. It needs the nine columns from
    ''' MR_CreateColumnForEXP_Vr1_5.
    ''' </summary>
    Private Sub MR_CreateColumnForEXPP_Vr1_5(ByVal dtAdv As DataTable)
        On Error Resume Next
        Dim dr As DataRow
        For i As Integer = 0 To 2
            dr = dtAdv.NewRow
            dtAdv.Rows.Add(dr)
        Next i
        For i As Integer = 0 To 2
            If i = 2 Then
                dtAdv.Rows(i).Item(0) = "Export Type"
                dtAdv.Rows(i).Item(1) = "Invoice Number"
                dtAdv.Rows(i).Item(2) = "Invoice date"
                dtAdv.Rows(i).Item(3) = "Invoice Value"
                dtAdv.Rows(i).Item(4) = "Port Code"
                dtAdv.Rows(i).Item(5) = "Shipping Bill Number"
                dtAdv.Rows(i).Item(6) = "Shipping Bill Date"
                dtAdv.Rows(i).Item(7) = "Rate"
                dtAdv.Rows(i).Item(8) = "Taxable Value"
            ElseIf i = 0 Then
                dtAdv.Rows(i).Item(0) = ""
                dtAdv.Rows(i).Item(1) = "No. of Invoices"
                dtAdv.Rows(i).Item(2) = ""
                dtAdv.Rows(i).Item(3) = "Total Invoice Value"
                dtAdv.Rows(i).Item(4) = ""
                dtAdv.Rows(i).Item(5) = "No. of Shipping Bill"
                dtAdv.Rows(i).Item(6) = ""
                dtAdv.Rows(i).Item(7) = ""
                dtAdv.Rows(i).Item(8) = "Total Taxable Value"
            Else
                dtAdv.Rows(i).Item(0) = ""
                dtAdv.Rows(i).Item(1) = ""
                dtAdv.Rows(i).Item(2) = ""
                dtAdv.Rows(i).Item(3) = ""
                dtAdv.Rows(i).Item(4) = ""
                dtAdv.Rows(i).Item(5) = ""
                dtAdv.Rows(i).Item(6) = ""
                dtAdv.Rows(i).Item(7) = ""
                dtAdv.Rows(i).Item(8) = ""
            End If
        Next i
        dr = Nothing
    End Sub

#Region "GST 6 Returns"
    ''' <summary>
    ''' Shows the GST6 listing with one grid row per joined sale line, using the fifteen columns
    ''' from MR_CreateColumnForAdvanceDetailsGSTR6_Vr1_5.
    ''' </summary>
    Public Sub MR_GST6_Vr1_5(ByVal dg As DataGridView)
        On Error Resume Next
        Dim dtBProd As New DataTable
        Dim dtDRDtl As New DataTable
        Dim dtProd As New DataTable
        Dim asCompDt As New DataTable
        Dim asCon As New OleDb.OleDbConnection
        pmsOpenConnection(asCon)

        dtBProd = New DataTable
        dtDRDtl = New DataTable
        dtProd = New DataTable
        asCompDt = New DataTable
        asCompDt.Rows.Clear()
        asCompDt.Columns.Clear()
        asCompDt = pmsFillTable("Select * from company", asCon)

        Dim dtMain As New DataTable
        dtMain.Clear()
        dtMain.Columns.Clear()
        dtMain = New DataTable
        dtMain.TableName = "SaleTable"
        pmsLoadGrossGSTR1(asCon)
        MR_CreateColumnForAdvanceDetailsGSTR6_Vr1_5(dtMain)
        MR_PrepairDataTableWithqueryGSTR6_Vr1_5(dtMain, asCompDt.Rows(0).Item("yearfrom"), asCompDt.Rows(0).Item("yearto"), asCon)

        dg.DataSource = Nothing : dg.Rows.Clear() : dg.Columns.Clear()
        dg.DataSource = dtMain

        ' Widths are set by index across all fifteen columns. Column 5 (total invoice value) and
        ' columns 7 to 14 (rates and amounts) are right-aligned.
        dg.Columns(0).Width = 50 : dg.Columns(1).Width = 60
        dg.Columns(2).Width = 80 : dg.Columns(3).Width = 45
        dg.Columns(4).Width = 80 : dg.Columns(5).Width = 50
        dg.Columns(6).Width = 40 : dg.Columns(7).Width = 50
        dg.Columns(8).Width = 50 : dg.Columns(9).Width = 50
        dg.Columns(10).Width = 50 : dg.Columns(11).Width = 50
        dg.Columns(12).Width = 50 : dg.Columns(13).Width = 50
        dg.Columns(14).Width = 50
        dg.Columns(5).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(7).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(8).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(9).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(10).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(11).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(12).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(13).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(14).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        asCon.Close()

    End Sub


    ''' <summary>
    ''' Fills dtMain with one row per record of a joined query. The query finds money receipts in
    ''' the period that an adjustvalue entry of type 11 links to a sale, then expands each sale to
    ''' its detail lines. Party GSTIN, receipt number and date, and the rate and amount of each tax
    ''' kind are split out of the tax plan string.
    ''' </summary>
    Private Sub MR_PrepairDataTableWithqueryGSTR6_Vr1_5(ByVal dtMain As DataTable, ByVal FromDate As Date,
                                                    ByVal ToDate As Date,
                                                    ByVal asCon As OleDb.OleDbConnection)
        On Error Resume Next
        Dim dtS0 As New DataTable
        Dim dtBProd As New DataTable
        Dim dtDRDtl As New DataTable
        Dim dtProd As New DataTable
        Dim dtSOrder As New DataTable
        Dim dtCPDN As New DataTable
        Dim dtCPDND As New DataTable
        Dim dtSale As New DataTable
        Dim dtSaleDetail As New DataTable
        Dim dtOrder As New DataTable

        Dim dr As DataRow

        Dim dtPlan As New DataTable
        Dim dtPlanst As New DataTable
        Dim dtParty As New DataTable
        Dim dtCom As New DataTable

        ' The lookup tables are loaded once and reused by pmsCalTaxAmt and asFilterParty for every
        ' row in the loop.
        dtPlan = pmsFillTable("Select * from taxplan", asCon)
        dtPlanst = pmsFillTable("select * from taxplanstructure", asCon)
        dtParty = pmsFillTable("select * from Party", asCon)
        dtCom = pmsFillTable("select * from Company", asCon)

        Dim invn As String = ""
        ' The period actually used comes from JK_ModCommonForAll.P_Dt1 and P_Dt2, which replace
        ' whatever dates the caller passed in.
        FromDate = JK_ModCommonForAll.P_Dt1
        ToDate = JK_ModCommonForAll.P_Dt2
        ' The WHERE tests on adjustvalue.type and [money].mdate drop every row where those
        ' left-joined tables matched nothing, because null fails both tests. Dates are written as
        ' #MM/dd/yyyy# literals, month first as Access/Jet expects. The escaped slash stays a
        ' slash even when the local date separator differs. DISTINCT collapses duplicate joined
        ' rows.
        invn = "SELECT distinct  sale.invno , sale.invdate, sale.pcode as PartyCode, party.pname as PartyName, party.bstno, sale.STATECODE,  " &
               " StateMaster.StateName, sale.gross, product.pno1 as ProductCode,  " &
               " product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, saledetail.batchno, saledetail.quantity,  " &
               " saledetail.freequantity, saledetail.repqty, saledetail.taxper, saledetail.tax,   " &
               " sale.orderno, sale.orderdate, saledetail.discountper, saledetail.discountrs, saledetail.DisForNet, saledetail.rate, saledetail.mrp,sale.invtype as StateType,  " &
               " [money].mno,[money].mdate  " &
               " FROM (((((((advancetax left join [money] on (advancetax.mno=[money].mno and advancetax.invtype=[money].type))left join adjustvalue on [money].mno=adjustvalue.tono)left  " &
               " join  sale on adjustvalue.fromno=sale.invno )LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN product ON saledetail.pno1 = product.pno1)   " &
               "  LEFT JOIN party ON sale.pcode = party.pcode) left JOIN StateMaster ON sale.STATECODE = StateMaster.StateCode)  " &
               " where adjustvalue.type=11 and [money].mdate   between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"

        ' If the fill throws, the assignment is skipped and dtSale stays the empty table made
        ' above. The message is then shown once, Err is cleared, and the loop below does nothing.
        dtSale = pmsFillTable(invn & " order by sale.invdate,sale.invno", asCon)
        If Err.Number <> 0 Then
            MsgBox(Err.Description, MsgBoxStyle.Exclamation)
            Err.Clear()
        End If

        Dim i As Integer
        For i = 0 To dtSale.Rows.Count - 1
            ' The row is added before its fields are set. dr still refers to that row in the
            ' table, so the writes below land in it.
            dr = dtMain.NewRow
            dtMain.Rows.Add(dr)
            dr.Item(0) = dtSale.Rows(i).Item("InvNo")
            ' The invoice date is shown day-first. Gross uses "#######0.00", which always gives at
            ' least one integer digit and two decimals, so 1234.5 becomes "1234.50" and 0.5
            ' becomes "0.50".
            dr.Item(1) = Format(CDate(dtSale.Rows(i).Item("InvDate")), "dd/MM/yyyy")
            dr.Item(2) = dtSale.Rows(i).Item("bstno")
            dr.Item(3) = dtSale.Rows(i).Item("mno")
            dr.Item(4) = dtSale.Rows(i).Item("mdate")
            dr.Item(5) = Format(dtSale.Rows(i).Item("gross"), "#######0.00")
            dr.Item(6) = "OE"
            Dim fTaxPlan As String = ""
            Dim dR1 As Double = 0
            ' The rupee discount and DisForNet are summed into one amount that pmsCalTaxAmt
            ' receives in place of separate discounts.
            dR1 = txcNum(dtSale.Rows(i).Item("discountrs")) + txcNum(dtSale.Rows(i).Item("DisForNet"))
            ' fTaxPlan starts empty and is read after this call. The tax columns are filled only
            ' if the call leaves a plan string in it.
            Dim calTax = pmsCalTaxAmt(asCon, dtSale.Rows(i).Item("taxper"), dtSale.Rows(i).Item("quantity"), dtSale.Rows(i).Item("rate"), dtSale.Rows(i).Item("mrp"), dtSale.Rows(i).Item("freequantity"), dtSale.Rows(i).Item("discountper"), 0, 0, 0, dR1, fTaxPlan, dtPlan, dtPlanst, "PMS", 0, Nothing)

            Dim s1 As Double = 0
            Dim lT8 As Double = 0
            If fTaxPlan <> "" Then
                ' Entries are separated by "|PMS|" and fields by ";". Field 1 is the rate, field 2
                ' the amount, and field 5 the tax kind, which picks the column pair: 0 gives SGST
                ' 11/12, 1 gives IGST 7/8, 2 gives CGST 9/10 and 3 gives CESS 13/14. Any other
                ' kind writes nothing. Example: an entry whose fields 1, 2 and 5 are 9, 45 and 2
                ' puts 9 in column 9 and "45.00" in column 10. A later entry of the same kind
                ' overwrites an earlier one.
                Dim taxpl() As String = Split(fTaxPlan, "|PMS|")
                For i1 As Integer = 0 To taxpl.Length - 1
                    Dim taxdt() As String = Split(taxpl(i1), ";")
                    Dim FParty As String = ""
                    FParty = asFilterParty(dtParty, Val(taxdt(3)))
                    s1 = s1 + Val(taxdt(1))
                    If lT8 = 0 Then
                        lT8 = Val(taxdt(0))
                    End If
                    ' Val reads only a leading number and returns 0 for text without one. Such a
                    ' kind field therefore selects the SGST columns.
                    If Val(taxdt(5)) = 0 Then
                        dr.Item(11) = Val(taxdt(1))
                        dr.Item(12) = Format(Val(taxdt(2)), "#######0.00")
                    ElseIf Val(taxdt(5)) = 1 Then
                        dr.Item(7) = Val(taxdt(1))
                        dr.Item(8) = Format(Val(taxdt(2)), "#######0.00")
                    ElseIf Val(taxdt(5)) = 2 Then
                        dr.Item(9) = Val(taxdt(1))
                        dr.Item(10) = Format(Val(taxdt(2)), "#######0.00")
                    ElseIf Val(taxdt(5)) = 3 Then
                        dr.Item(13) = Val(taxdt(1))
                        dr.Item(14) = Format(Val(taxdt(2)), "#######0.00")
                    End If
                Next
            End If


        Next

    End Sub
#End Region

    ''' <summary>
    ''' Shows the HSN summary. The table is built by MR_CreateColumnIN and MR_CreateColumnForIN,
    ''' then filled by MR_PrepairDataTableIN, which gets True when src is 0 and False for any other
    ''' value. The grid is then formatted over ten columns.
    ''' </summary>
    Public Sub MR_HSNSUMMARYIN(ByVal dg As DataGridView, Optional ByVal src As Integer = 0)
        ' Errors up to the DataPrepared label jump to the handler instead of being skipped.
        On Error GoTo DataFailed
        Dim dtBProd As New DataTable
        Dim dtDRDtl As New DataTable
        Dim dtProd As New DataTable
        Dim asCompDt As New DataTable
        Dim asCon As New OleDb.OleDbConnection
        pmsOpenConnection(asCon)

        dtBProd = New DataTable
        dtDRDtl = New DataTable
        dtProd = New DataTable
        asCompDt = New DataTable
        asCompDt.Rows.Clear()
        asCompDt.Columns.Clear()
        asCompDt = pmsFillTable("Select * from company", asCon)

        Dim dtMain As New DataTable
        dtMain.Clear()
        dtMain.Columns.Clear()
        dtMain = New DataTable
        dtMain.TableName = "SaleTable"

        MR_CreateColumnIN(dtMain)
        MR_CreateColumnForIN(dtMain)
        If src = 0 Then
            MR_PrepairDataTableIN(dtMain, asCompDt.Rows(0).Item("yearfrom"), asCompDt.Rows(0).Item("yearto"), asCon, True)
        Else
            MR_PrepairDataTableIN(dtMain, asCompDt.Rows(0).Item("yearfrom"), asCompDt.Rows(0).Item("yearto"), asCon, False)
        End If
DataPrepared:
        ' From here on, each failing formatting statement is skipped, so a grid with fewer columns
        ' or rows still gets as much formatting as applies.
        On Error Resume Next


        dg.DataSource = Nothing : dg.Rows.Clear() : dg.Columns.Clear()
        dg.DataSource = dtMain
        ' Headers 1 to 9 are blanked, and only column 0's header text stays.
        dg.Columns(1).HeaderText = "" : dg.Columns(2).HeaderText = ""
        dg.Columns(3).HeaderText = "" : dg.Columns(4).HeaderText = ""
        dg.Columns(5).HeaderText = "" : dg.Columns(6).HeaderText = ""
        dg.Columns(7).HeaderText = "" : dg.Columns(8).HeaderText = ""
        dg.Columns(9).HeaderText = ""
        dg.Columns(0).Width = 140
        dg.Columns(1).Width = 180 : dg.Columns(2).Width = 90
        dg.Columns(3).Width = 80 : dg.Columns(4).Width = 100
        dg.Columns(5).Width = 130 : dg.Columns(6).Width = 130
        dg.Columns(7).Width = 130 : dg.Columns(8).Width = 130
        dg.Columns(9).Width = 110
        dg.Columns(3).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(4).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(5).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(6).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(7).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(8).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(9).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

        dg.Columns(0).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns(1).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns(2).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns(3).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns(4).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns(5).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns(6).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns(7).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns(8).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns(9).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter

        ' Every cell of rows 0 and 2 is centered, but only the first cell of row 1 is.
        dg.Rows(0).Cells(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(0).Cells(1).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(0).Cells(2).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(0).Cells(3).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(0).Cells(4).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(0).Cells(5).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(0).Cells(6).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(0).Cells(7).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(0).Cells(8).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(0).Cells(9).Style.Alignment = DataGridViewContentAlignment.MiddleCenter

        dg.Rows(1).Cells(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(2).Cells(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(2).Cells(1).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(2).Cells(2).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(2).Cells(3).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(2).Cells(4).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(2).Cells(5).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(2).Cells(6).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(2).Cells(7).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(2).Cells(8).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(2).Cells(9).Style.Alignment = DataGridViewContentAlignment.MiddleCenter

        ' Rows from index 3 onward get their first cell centered.
        Dim i As Integer = 3

        ' Both the guard and the loop test stop at once when the grid has three rows or fewer.
        If dg.RowCount > 2 Then
            Do While i <= dg.RowCount - 1
                dg.Rows(i).Cells(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                i = i + 1
            Loop
        End If

        asCon.Close()
        ' Exit Sub keeps normal flow from falling into the handler below.
        Exit Sub
DataFailed:
        ' A failure before the data is prepared, e.g. an empty company table, is shown once; the
        ' loader's own skipped errors do not come here. The grid is still set up below.
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
        ' Resume clears Err and ends the handler state, which lets the On Error Resume Next at
        ' DataPrepared take effect for the formatting.
        Resume DataPrepared
    End Sub

End Module
