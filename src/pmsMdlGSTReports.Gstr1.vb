' Builds and fills the DataTables that GSTR-1 and GSTR-2 preparation work on, shows two Crystal
' reports of advance receipts, and runs a set of numbered GST data checks. Column layouts come
' from compact "name:type" specs read by asAddColumns, with asAddTaxColumns inserting four role
' groups of six columns each. asFillAdvanceTable reads advance documents through parameterised
' queries (asFillTableWithParams), passes each one's plan to pmsCalTaxAmt and spreads the returned
' breakup over the role columns with asSplitTaxStrip; TAXP_REPORT reuses that table and scales its
' tax by the adjusted share of each advance. For validation, ZenValidationData loads masters and
' period documents once, ZenRunValidation is called per chosen serial, and the findings are
' flattened into a six-column table shown in a grid and, on request, exported. Columns must exist
' before any fill writes to them, and ZENMEVEX_SPD must hold the chosen titles before the
' validation runs.
Imports System.Data.OleDb
Imports CrystalDecisions.CrystalReports.Engine

Partial Module pmsMdlGSTReports
#Region "GSTR-1 / GSTR-2 preparation tables (frmGSTNew, mdlGSTR)"
    ' The detail tables are filled by position (asPrepairDataTableWithqueryGSTR1/2), and the
    ' sections are cut from them by name (Documenttype, OPERATOR, GSTIN, TAXPERCENT, ...), so
    ' both the order and the names below matter.

    ''' <summary>
    ''' Adds the 68 GSTR-1 detail columns (sale, credit note and reverse-charge lines).
    ''' </summary>
    Public Sub asCreateColumnForDetailsGSTR1(ByVal dt As DataTable)
        ' With On Error Resume Next, a step that fails is skipped and the later column groups are
        ' still added, so the table can come back with fewer columns than the counts in the
        ' summary.
        On Error Resume Next
        ' First block of 27 columns, ending with TaxableAmount; because rows are filled by
        ' position, the role columns must come straight after it as positions 28 to 51.
        asAddColumns(dt, "Documenttype:S,OPERATOR:I,ReverseCharge:I,InvMode:S,InvNo:S,InvDate:T,PartyCode:D,PartyName:S,GSTIN:S,InvoiceType:S," &
                         "STATECODE:S,StateName:S,GROSS:D,ProductCode:S,ProductName:S,HSNCode:S,ProductType:S,PRODUCTCATEGORY:I,ProductCategoryName:S," &
                         "BatchNo:S,Quantity:D,FreeQuantity:D,ReplaceQuantity:D,TaxPlan:S,Tax:D,TAXPERCENT:D,TaxableAmount:D")
        ' Inserts the 24 role columns (four roles times six) between TaxableAmount and RetInvNo.
        asAddTaxColumns(dt)
        ' The last 17 columns, from RetInvNo to ITC, complete the layout: 27 + 24 + 17 = 68.
        asAddColumns(dt, "RetInvNo:S,RetInvDate:T,CRPARTYCODE:D,CRPARTYNAME:S,CRPARTYGSTIN:S,OrderNo:S,OrderDate:T,StateType:I,Rate:D,MRP:D," &
                         "NetRate:D,NetAmount:D,partytaxnature:D,PanCardNo:S,AadhaarNo:S,UQC:S,ITC:D")
    End Sub

    ''' <summary>
    ''' Adds the 72 GSTR-2 detail columns (purchase, debit note and reverse-charge lines).
    ''' </summary>
    Public Sub asCreateColumnForDetailsGSTR2(ByVal dt As DataTable)
        On Error Resume Next
        ' Same as the GSTR-1 block except for SNo and SDate before InvNo, so it has 29 columns and
        ' every later position is two further on than in GSTR-1.
        asAddColumns(dt, "Documenttype:S,OPERATOR:I,ReverseCharge:I,InvMode:S,SNo:S,SDate:T,InvNo:S,InvDate:T,PartyCode:D,PartyName:S,GSTIN:S,InvoiceType:S," &
                         "STATECODE:S,StateName:S,GROSS:D,ProductCode:S,ProductName:S,HSNCode:S,ProductType:S,PRODUCTCATEGORY:I,ProductCategoryName:S," &
                         "BatchNo:S,Quantity:D,FreeQuantity:D,ReplaceQuantity:D,TaxPlan:S,Tax:D,TAXPERCENT:D,TaxableAmount:D")
        ' The role columns here take positions 30 to 53.
        asAddTaxColumns(dt)
        ' Nineteen closing columns (UIDNo and SeriesName added before ITC), giving 29 + 24 + 19 =
        ' 72.
        asAddColumns(dt, "RetInvNo:S,RetInvDate:T,CRPARTYCODE:D,CRPARTYNAME:S,CRPARTYGSTIN:S,OrderNo:S,OrderDate:T,StateType:I,Rate:D,MRP:D," &
                         "NetRate:D,NetAmount:D,partytaxnature:D,PanCardNo:S,AadhaarNo:S,UQC:S,UIDNo:S,SeriesName:S,ITC:D")
    End Sub

    ''' <summary>
    ''' Adds the GSTR-1 advance columns (advance receipts, DocType MRT).
    ''' </summary>
    Public Sub asCreateColumnForAdvanceDetailsGSTR1(ByVal dt As DataTable)
        On Error Resume Next
        ' GSTR-1 and GSTR-2 advance tables share one layout; only the DocType value written at
        ' fill time (MRT or VHR) tells their rows apart.
        asAddAdvanceColumns(dt)
    End Sub

    ''' <summary>
    ''' Adds the GSTR-2 advance columns (advance payments, DocType VHR).
    ''' </summary>
    Public Sub asCreateColumnForAdvanceDetailsGSTR2(ByVal dt As DataTable)
        On Error Resume Next
        asAddAdvanceColumns(dt)
    End Sub

    ''' <summary>
    ''' Eighteen base columns plus the 24 role columns, 42 in all; ProductCode is a Double here,
    ''' unlike the String ProductCode of the detail tables.
    ''' </summary>
    Private Sub asAddAdvanceColumns(ByVal dt As DataTable)
        asAddColumns(dt, "DocType:S,OPERATOR:I,MNO:S,MDATE:T,PartyCode:D,PartyName:S,GSTIN:S,STATECODE:S,StateName:S,CRPARTYSTATECODE:S," &
                         "isAdvancePayment:I,AdvanceAmount:D,ProductCode:D,ProductName:S,HSNCode:S,TaxPlan:S,TaxableAmount:D,TAXPERCENT:D")
        asAddTaxColumns(dt)
    End Sub

    ' Six columns per tax role, in the order the preparation routines write them from a
    ' pmsCalTaxAmt breakup: structure name, account, account name, percent (field 1), taxable
    ' value (field 0), amount. Before them, the line's total percent and its taxable value.
    Private Sub asAddTaxColumns(ByVal dt As DataTable)
        ' The role prefixes build names such as "CentralTaxAmount"; asClearTaxColumns,
        ' asSplitTaxStrip and TAXP_REPORT address the columns by these same names, so a renamed
        ' prefix must change in every one of them.
        For Each t As String In New String() {"Integrated", "Central", "State", "Cess"}
            asAddColumns(dt, t & "TaxStructureName:S," & t & "TaxAccount:D," & t & "TaxAccountName:S," & t & "TaxPercent:D," & t & "TaxOnAmount:D," & t & "TaxAmount:D")
        Next
    End Sub

    ' "name:type" pairs; S String, I Integer, D Double, T Date.
    Private Sub asAddColumns(ByVal dt As DataTable, ByVal spec As String)
        ' Every comma-separated item must contain a colon, otherwise p(1) does not exist and the
        ' call throws.
        For Each item As String In spec.Split(","c)
            Dim p() As String = item.Split(":"c)
            ' Any type letter other than I, D or T, including a misspelt one, leaves the column as
            ' String.
            Dim tp As Type = GetType(String)
            Select Case p(1)
                Case "I" : tp = GetType(Integer)
                Case "D" : tp = GetType(Double)
                Case "T" : tp = GetType(Date)
            End Select
            ' An existing name is skipped rather than re-added, so overlapping specs or repeated
            ' calls do not throw, and the column keeps the type it was first given.
            If Not dt.Columns.Contains(p(0)) Then dt.Columns.Add(New DataColumn(p(0), tp))
        Next
    End Sub

    ''' <summary>
    ''' Fills the GSTR-1 advance table with the advance receipts ([money], isAdvancePayment=1) of
    ''' the period, one row per receipt, with the tax of its advance tax plan split by role.
    ''' </summary>
    Public Sub asPrepairDataTableWithqueryAdvanceGSTR1(ByVal dt As DataTable, ByVal TP As String, ByVal FromDate As Date, ByVal ToDate As Date, ByVal asCon As OleDbConnection)
        On Error Resume Next
        ' One row per receipt and credit-side detail line; the left joins let a receipt whose
        ' product, party or state is missing come through with empty fields, while the acctype
        ' test drops receipts that have no 'Cr' detail line.
        Dim sql As String = "SELECT [money].mno, [money].mdate, moneydetail.pcode AS PartyCode, party.pname AS PartyName, party.bstno, party.STATECODE, StateMaster.StateName, " &
            " [money].isAdvancePayment, [money].AdvanceAmount, [money].ProductCode, product.pname AS ProductName, product.ProdPack AS HSNCode, [money].TaxPlanAdvance AS taxper, [money].AdvanceTaxOnAmount " &
            " FROM (((([money] LEFT JOIN moneydetail ON [money].mno = moneydetail.mno) LEFT JOIN product ON [money].ProductCode = product.pno1) " &
            " LEFT JOIN party ON moneydetail.pcode = party.pcode) LEFT JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) " &
            " WHERE [money].isAdvancePayment=1 AND moneydetail.acctype='Cr' AND [money].mdate BETWEEN ? AND ? ORDER BY [money].mdate, [money].mno"
        ' The two dates fill the two ? placeholders in order, each cut to its date part.
        asFillAdvanceTable(dt, "MRT", asFillTableWithParams(sql, asCon, FromDate.Date, ToDate.Date), asCon)
    End Sub

    ''' <summary>
    ''' Fills the GSTR-2 advance table with the advance payments (voucher, isAdvancePayment=1) of
    ''' the period, one row per voucher.
    ''' </summary>
    Public Sub asPrepairDataTableWithqueryAdvanceGSTR2(ByVal dt As DataTable, ByVal FromDate As Date, ByVal ToDate As Date, ByVal asCon As OleDbConnection)
        On Error Resume Next
        ' Mirror of the GSTR-1 query over voucher and voucherdetail, taking the debit-side ('Dr')
        ' line as the party.
        Dim sql As String = "SELECT voucher.mno, voucher.mdate, voucherdetail.pcode AS PartyCode, party.pname AS PartyName, party.bstno, party.STATECODE, StateMaster.StateName, " &
            " voucher.isAdvancePayment, voucher.AdvanceAmount, voucher.ProductCode, product.pname AS ProductName, product.ProdPack AS HSNCode, voucher.TaxPlanAdvance AS taxper, voucher.AdvanceTaxOnAmount " &
            " FROM ((((voucher LEFT JOIN voucherdetail ON voucher.mno = voucherdetail.mno) LEFT JOIN product ON voucher.ProductCode = product.pno1) " &
            " LEFT JOIN party ON voucherdetail.pcode = party.pcode) LEFT JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) " &
            " WHERE voucher.isAdvancePayment=1 AND voucherdetail.acctype='Dr' AND voucher.mdate BETWEEN ? AND ? ORDER BY voucher.mdate, voucher.mno"
        ' Rows are tagged VHR so the shared advance layout can be told apart from GSTR-1 receipts.
        asFillAdvanceTable(dt, "VHR", asFillTableWithParams(sql, asCon, FromDate.Date, ToDate.Date), asCon)
    End Sub

    Private Sub asFillAdvanceTable(ByVal dt As DataTable, ByVal docType As String, ByVal src As DataTable, ByVal asCon As OleDbConnection)
        On Error Resume Next
        ' The tax plan, structure, party and company masters are read once per fill and reused for
        ' every row instead of being queried per receipt.
        Dim dtTx As DataTable = pmsFillTable("select * from taxplan", asCon)
        Dim dtStr As DataTable = pmsFillTable("select * from taxplanstructure", asCon)
        Dim dtPty As DataTable = pmsFillTable("select * from party", asCon)
        Dim dtCmp As DataTable = pmsFillTable("select * from company", asCon)
        ' Only the first company row is read; its state is the fallback place of supply for
        ' parties without one.
        Dim compState As String = dtCmp.Rows(0)("statecode").ToString
        For i As Integer = 0 To src.Rows.Count - 1
            Dim s As DataRow = src.Rows(i)
            Dim r As DataRow = dt.NewRow
            ' Every role column is set to 0 or "" before any tax is written, so roles missing from
            ' the breakup hold zeros instead of DBNull; the cess sum in asSplitTaxStrip also reads
            ' the column's current value and needs it to start at 0.
            asClearTaxColumns(r)
            r("DocType") = docType
            ' Advance rows always carry OPERATOR 1.
            r("OPERATOR") = 1
            r("MNO") = s("mno").ToString
            r("MDATE") = s("mdate")
            ' Val of empty or DBNull text gives 0, so a receipt with no party line gets PartyCode
            ' 0.
            r("PartyCode") = Val(s("PartyCode").ToString)
            r("PartyName") = s("PartyName").ToString
            r("GSTIN") = s("bstno").ToString
            r("STATECODE") = s("STATECODE").ToString
            r("StateName") = s("StateName").ToString
            ' An advance from a party with no state is taken as within the company's state.
            r("CRPARTYSTATECODE") = IIf(s("STATECODE").ToString = "", compState, s("STATECODE").ToString)
            r("isAdvancePayment") = Val(s("isAdvancePayment").ToString)
            r("AdvanceAmount") = Val(s("AdvanceAmount").ToString)
            r("ProductCode") = Val(s("ProductCode").ToString)
            r("ProductName") = s("ProductName").ToString
            r("HSNCode") = s("HSNCode").ToString
            r("TaxPlan") = s("taxper").ToString
            ' The amount the advance tax is worked on; it is also passed twice to pmsCalTaxAmt
            ' below and stored as the row's TaxableAmount.
            Dim onAmt As Double = Val(s("AdvanceTaxOnAmount").ToString)
            r("TaxableAmount") = onAmt
            ' Stays "" when the receipt has no advance tax plan; asSplitTaxStrip then returns 0
            ' and the cleared role columns are left as they are.
            Dim strip As String = ""
            If s("taxper").ToString <> "" Then
                ' The breakup that asSplitTaxStrip reads is expected in strip after this call,
                ' tagged with the "PMS" marker that splits its entries.
                mdlCommon.pmsCalTaxAmt(asCon, s("taxper").ToString, 1, onAmt, onAmt, 0, 0, 0, 0, 0, 0, strip, dtTx, dtStr, "PMS", 0, Nothing)
            End If
            ' TAXPERCENT becomes the sum of the non-cess percents; for example, a state entry at 9
            ' and a central entry at 9 give 18.
            r("TAXPERCENT") = asSplitTaxStrip(r, strip, dtPty)
            dt.Rows.Add(r)
        Next
    End Sub

    ''' <summary>
    ''' Resets all 24 role columns of one row; asFillAdvanceTable calls it on every new row before
    ''' the breakup is written.
    ''' </summary>
    Private Sub asClearTaxColumns(ByVal r As DataRow)
        For Each t As String In New String() {"Integrated", "Central", "State", "Cess"}
            r(t & "TaxStructureName") = ""
            r(t & "TaxAccount") = 0
            r(t & "TaxAccountName") = ""
            r(t & "TaxOnAmount") = 0
            r(t & "TaxPercent") = 0
            r(t & "TaxAmount") = 0
        Next
    End Sub

    ''' <summary>
    ''' Writes a pmsCalTaxAmt breakup ("|PMS|" entries of "onamount;percent;amount;account;structure;gsttype")
    ''' into the role columns of r and returns the total percent (cess excluded).
    ''' GSTTYPE: 0 state, 1 integrated, 2 central, 3/4 cess.
    ''' </summary>
    Friend Function asSplitTaxStrip(ByVal r As DataRow, ByVal strip As String, ByVal dtPty As DataTable) As Double
        Dim total As Double = 0
        ' An empty breakup writes nothing and gives a total percent of 0.
        If strip = "" Then Return 0
        ' VB Split on the whole "|PMS|" delimiter; a leading or trailing delimiter yields empty
        ' entries, which the field-count test below drops.
        For Each entry As String In Split(strip, "|PMS|")
            Dim f() As String = Split(entry, ";")
            ' An entry needs all six fields (amount on, percent, amount, account, structure,
            ' gsttype) and a non-blank gsttype; anything shorter is skipped.
            If f.Length < 6 OrElse f(5) = "" Then Continue For
            Dim role As String = ""
            ' Val reads the leading number of the gsttype field; a value outside 0 to 4 leaves
            ' role blank and the entry is skipped.
            Select Case CInt(Val(f(5)))
                Case 0 : role = "State"
                Case 1 : role = "Integrated"
                Case 2 : role = "Central"
                Case 3, 4 : role = "Cess"
            End Select
            If role = "" Then Continue For
            ' A second entry for the same non-cess role overwrites the first one's name, account,
            ' base and percent; only cess amounts are added up.
            r(role & "TaxStructureName") = f(4)
            r(role & "TaxAccount") = Val(f(3))
            ' The account's name is looked up in the party table through asFilterParty, since tax
            ' accounts are kept as parties.
            r(role & "TaxAccountName") = asFilterParty(dtPty, CLng(Val(f(3))))
            r(role & "TaxOnAmount") = Val(f(0))
            r(role & "TaxPercent") = Val(f(1))
            If role = "Cess" Then
                ' GSTTYPE 3 and 4 both land in the cess columns, so their amounts are summed, each
                ' sum rounded to two decimals: 1.234 then 0.5 gives 1.23 and then 1.73. Name,
                ' account, base and percent come from the last cess entry seen.
                r(role & "TaxAmount") = Val(Format(Val(r(role & "TaxAmount").ToString) + Val(f(2)), "#######0.00"))
            Else
                r(role & "TaxAmount") = Val(Format(Val(f(2)), "#######0.00"))
                ' Cess percent is left out of the total; a single integrated entry at 18 gives 18,
                ' and state 9 with central 9 also gives 18.
                total = total + Val(f(1))
            End If
        Next
        Return total
    End Function

    ''' <summary>
    ''' Runs sql with the values bound, in order, to its ? placeholders.
    ''' </summary>
    Friend Function asFillTableWithParams(ByVal sql As String, ByVal cn As OleDbConnection, ParamArray values() As Object) As DataTable
        ' The caller owns the connection; the Using blocks dispose only the command and the
        ' adapter.
        Dim tbl As New DataTable
        Using cmd As New OleDbCommand(sql, cn)
            For Each v As Object In values
                ' OleDb binds parameters by position, not by name, so the values must arrive in
                ' the order of the ? marks and their count must match; ZenValidationData.Load
                ' trims surplus values for this reason.
                cmd.Parameters.Add(New OleDbParameter("?", v))
            Next
            Using da As New OleDbDataAdapter(cmd)
                ' Fill opens the connection if it is closed and closes it again afterwards; an
                ' already open connection is left open.
                da.Fill(tbl)
            End Using
        End Using
        Return tbl
    End Function

    ''' <summary>
    ''' Makes a grid read-only: no edits, no added or deleted rows, no column sorting.
    ''' </summary>
    Public Sub asLockGrid(ByVal dg As DataGridView)
        On Error Resume Next
        dg.ReadOnly = True
        dg.AllowUserToAddRows = False
        dg.AllowUserToDeleteRows = False
        ' Turning sorting off on every column keeps row order as the data source gives it.
        For Each c As DataGridViewColumn In dg.Columns
            c.SortMode = DataGridViewColumnSortMode.NotSortable
        Next
    End Sub
#End Region

#Region "GSTR-1 Vr1.5 B2CL, Crystal AT / TAXP"
    ''' <summary>
    ''' The Vr1.5 B2CL section has the same ten-column layout (MR_B2CLCOLUMN1/2_Vr1_5) as
    ''' MR_B2CLGSTREPORT fills; only the argument order differs (project name 4th).
    ''' </summary>
    Friend Sub MR_B2CLGSTREPORT_Vr1_5(ByVal dtMain As DataTable, ByVal FromDate As Date, ByVal ToDate As Date, ByVal prjname As String, ByVal asCon As OleDbConnection, Optional ByVal useCusParty As Boolean = True, Optional ByVal ExNilAll As Boolean = False, Optional ByVal ExNilHsn As Boolean = False, Optional ByVal ExAll As Boolean = False, Optional ByVal ExHsn As Boolean = False, Optional ByVal NilAll As Boolean = False, Optional ByVal NilHsn As Boolean = False, Optional ByVal NonGstAll As Boolean = False, Optional ByVal NonGstHsn As Boolean = False, Optional ByVal NonOpt As Boolean = False, Optional ByVal pflag As Boolean = False)
        ' Forwards with prjname moved from the fourth place to the last argument; every other
        ' argument keeps its order.
        MR_B2CLGSTREPORT(dtMain, FromDate, ToDate, asCon, useCusParty, ExNilAll, ExNilHsn, ExAll, ExHsn, NilAll, NilHsn, NonGstAll, NonGstHsn, NonOpt, pflag, prjname)
    End Sub

    ''' <summary>
    ''' Crystal "AT" report: the advance receipts of the period with their tax split (AT.rpt).
    ''' </summary>
    Private Sub MR_AT_REPORT(ByVal FromDate As Date, ByVal ToDate As Date, ByVal Con As OleDbConnection)
        On Error Resume Next
        Dim dtAdv As New DataTable
        dtAdv.TableName = "AdvancePaymentTable"
        ' The columns must exist before the fill, because asFillAdvanceTable writes each value by
        ' column name.
        asCreateColumnForAdvanceDetailsGSTR1(dtAdv)
        asPrepairDataTableWithqueryAdvanceGSTR1(dtAdv, "AT", FromDate, ToDate, Con)
        ' The advance table goes to the report as its first table; asShowGstCrystal adds the
        ' company table as the second.
        asShowGstCrystal("AT.rpt", dtAdv, FromDate, ToDate, Con)
    End Sub

    ''' <summary>
    ''' Crystal "TAXP" report: tax paid on advances adjusted against the period's sale invoices
    ''' (adjustvalue type 11: fromno = sale invno, tono = advance receipt mno), TAXP.rpt.
    ''' </summary>
    Public Sub TAXP_REPORT(ByVal Fromdate, ByVal todate)
        On Error Resume Next
        ' Opens its own connection, closed at the end after the report dialog has been shut.
        Dim Con As New OleDbConnection
        pmsOpenConnection(Con)
        Dim dtAdv As New DataTable
        dtAdv.TableName = "AdvancePaymentTable"
        asCreateColumnForAdvanceDetailsGSTR1(dtAdv)
        ' Advances are read from 1/1/1900 up to the period's end, so a receipt from before the
        ' period can still be matched to an invoice inside it.
        asPrepairDataTableWithqueryAdvanceGSTR1(dtAdv, "AT", #1/1/1900#, CDate(todate), Con)
        ' Type 11 adjustment rows whose sale invoice falls in the period; fromno is the invoice
        ' and tono the advance receipt number.
        Dim adj As DataTable = asFillTableWithParams("SELECT adjustvalue.tono, adjustvalue.fromno, adjustvalue.amount FROM adjustvalue INNER JOIN sale ON adjustvalue.fromno = sale.invno " &
            " WHERE adjustvalue.type=11 AND sale.invdate BETWEEN ? AND ?", Con, CDate(Fromdate).Date, CDate(todate).Date)
        ' Clone copies the advance layout with no rows; the two added columns come last, matching
        ' the order of the values appended on each new row.
        Dim dtTaxp As DataTable = dtAdv.Clone()
        dtTaxp.Columns.Add("AdjustedInvNo", GetType(String))
        dtTaxp.Columns.Add("AdjustedAmount", GetType(Double))
        For Each a As DataRow In adj.Rows
            ' Quotes in the receipt number are doubled so the Select filter stays valid; every
            ' advance row with that MNO gives one TAXP row per adjustment.
            For Each r As DataRow In dtAdv.Select("MNO='" & Replace(a("tono").ToString, "'", "''") & "'")
                Dim n As DataRow = dtTaxp.NewRow
                ' The advance row's values followed by invoice number and adjusted amount, in the
                ' same order as the cloned columns plus the two new ones.
                n.ItemArray = r.ItemArray.Concat(New Object() {a("fromno").ToString, Val(a("amount").ToString)}).ToArray
                ' The tax is taken on the adjusted part of the advance only.
                Dim part As Double = 0
                ' The share of the advance used by this adjustment: an advance of 10000 with 2500
                ' adjusted gives 0.25. With an advance amount of 0, the share stays 0 and every
                ' scaled amount becomes 0.
                If Val(r("AdvanceAmount").ToString) <> 0 Then part = Val(a("amount").ToString) / Val(r("AdvanceAmount").ToString)
                For Each t As String In New String() {"Integrated", "Central", "State", "Cess"}
                    ' Only bases and amounts are scaled and rounded to two decimals; names,
                    ' accounts and percents stay as on the advance. With a share of 0.25, an
                    ' integrated tax of 1800 becomes 450.00.
                    n(t & "TaxOnAmount") = Val(Format(Val(r(t & "TaxOnAmount").ToString) * part, "#######0.00"))
                    n(t & "TaxAmount") = Val(Format(Val(r(t & "TaxAmount").ToString) * part, "#######0.00"))
                Next
                ' The taxable value gets the same share, so an advance base of 10000 becomes
                ' 2500.00 for a 0.25 share.
                n("TaxableAmount") = Val(Format(Val(r("TaxableAmount").ToString) * part, "#######0.00"))
                dtTaxp.Rows.Add(n)
            Next
        Next
        ' The dates are passed on exactly as the caller gave them and end up in the report title.
        asShowGstCrystal("TAXP.rpt", dtTaxp, Fromdate, todate, Con)
        Con.Close()
    End Sub

    Private Sub asShowGstCrystal(ByVal rptFile As String, ByVal dt As DataTable, ByVal FromDate As Object, ByVal ToDate As Object, ByVal Con As OleDbConnection)
        On Error Resume Next
        Dim oDS As New DataSet
        ' The data table and the company table become tables 0 and 1 of the DataSet, and the
        ' report binds them in that order.
        oDS.Tables.Add(dt)
        Dim CompanyTbl As DataTable = pmsFillTable("select * from company", Con)
        oDS.Tables.Add(CompanyTbl)

        Dim oRpt As New ReportDocument
        ' The .rpt file must sit in the application's startup folder.
        oRpt.FileName = Application.StartupPath & "\" & rptFile
        ' The title is the two dates turned to text with the default conversion, joined by " TO ".
        oRpt.SummaryInfo.ReportTitle = FromDate & " TO " & ToDate
        ' The report's tables are bound by index, so the first table in the .rpt must be the one
        ' that takes the data table and the second the company table.
        oRpt.Database.Tables(0).SetDataSource(oDS.Tables(0))
        oRpt.Database.Tables(1).SetDataSource(oDS.Tables(1))
        oRpt.Refresh()
        ' VerifyDatabase checks the bound tables against the report's field definitions before the
        ' report is shown.
        oRpt.VerifyDatabase()

        With pmsReportViewer
            .CrystalReportViewer1.ShowGroupTreeButton = False
            .CrystalReportViewer1.ReportSource = oRpt
            .CrystalReportViewer1.Zoom(75)
            ' The dialog is modal, so the caller's next step, such as closing the connection in
            ' TAXP_REPORT, runs only after the viewer is closed.
            .ShowDialog()
        End With
    End Sub
#End Region

#Region "GST data validation"
    ''' <summary>
    ''' Runs the validation checks whose titles MRV_GstValidationReport_Main put in ZENMEVEX_SPD
    ''' (an empty title = not chosen) and lists the findings in dg (gridorexcel False) or in a
    ''' workbook (gridorexcel True).
    ''' </summary>
    Public Sub ZENMEVEX_GstValidationReport(ByVal dg As DataGridView, ByVal FromDate As Date, ByVal ToDate As Date, ByVal gridorexcel As Boolean, ByVal pBar As ProgressBar, ByVal ConnectionString As String, ByVal wbkname As String, ByVal RPTTYPE As Integer, ByVal frm2 As Object, ByVal EINVCETYPE As Boolean, ByVal bill_no As String, ByVal dtMn As DataTable, ByVal RegisterType As String)
        On Error Resume Next
        Dim cn As New OleDbConnection
        ' A given connection string is opened directly; otherwise the default connection is opened
        ' through pmsOpenConnection.
        If ConnectionString <> "" Then
            cn.ConnectionString = ConnectionString
            cn.Open()
        Else
            pmsOpenConnection(cn)
        End If

        ' The titles chosen, in key order. A title starts with its serial ("12. ..."), which picks
        ' the check; the serial, not the key, is used because the caller may file a title under
        ' another key.
        Dim titles As New List(Of String)
        ' Only keys "1" to "40" are read, as strings; a title stored under any other key is never
        ' run.
        For k As Integer = 1 To 40
            Dim t As String = ""
            ' Appending "" turns a missing or Nothing entry into an empty string, so a title that
            ' is blank after Trim counts as not chosen.
            If ZENMEVEX_SPD.Contains(k.ToString) Then t = ZENMEVEX_SPD(k.ToString) & ""
            If Trim(t) <> "" Then titles.Add(Trim(t))
        Next

        ' Six text columns: the first two hold the check's number and title on its header row, and
        ' the last four hold each finding's reference, date, name and detail.
        Dim dtOut As New DataTable
        dtOut.TableName = "GST_VALIDATION"
        dtOut.Columns.Add("SL NO", GetType(String))
        dtOut.Columns.Add("VALIDATION", GetType(String))
        dtOut.Columns.Add("REFERENCE", GetType(String))
        dtOut.Columns.Add("DATE", GetType(String))
        dtOut.Columns.Add("NAME", GetType(String))
        dtOut.Columns.Add("DETAIL", GetType(String))

        ' All masters and period documents are loaded once here and shared by every check; bill_no
        ' narrows only the sale header and sale line tables.
        Dim src As New ZenValidationData(cn, FromDate, ToDate, bill_no)
        If pBar IsNot Nothing Then
            pBar.Minimum = 0
            ' Math.Max keeps the maximum at least 1 even when no title is chosen.
            pBar.Maximum = Math.Max(1, titles.Count)
            pBar.Value = 0
        End If
        Dim n As Integer = 0
        For Each title As String In titles
            ' Val reads the leading digits, so "12. ..." gives 12; a title without a leading
            ' number gives 0, which matches no check and so yields no finding.
            Dim serial As Integer = CInt(Val(title))
            Dim found As List(Of String()) = ZenRunValidation(serial, src)
            ' Only checks with findings are listed for the generators (a grid with rows means
            ' "exceptions found"); RPTTYPE 2 lists every chosen check.
            If found.Count > 0 OrElse RPTTYPE = 2 Then
                n = n + 1
                ' Header row for the check: running number, title, and either "NO EXCEPTION FOUND"
                ' or a count such as "3 EXCEPTION(S)"; the findings follow with their first two
                ' columns blank.
                dtOut.Rows.Add(n.ToString, title, "", "", "", If(found.Count = 0, "NO EXCEPTION FOUND", found.Count & " EXCEPTION(S)"))
                For Each f As String() In found
                    dtOut.Rows.Add("", "", f(0), f(1), f(2), f(3))
                Next
            End If
            ' Clamped to the maximum so the value never goes past it.
            If pBar IsNot Nothing Then pBar.Value = Math.Min(pBar.Maximum, pBar.Value + 1)
            ' Lets the form repaint the progress bar and stay responsive between checks.
            Application.DoEvents()
        Next

        ' The data source is cleared first because Rows.Clear throws on a grid that is still
        ' bound.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        dg.AllowUserToAddRows = False
        ' With no output rows the grid is left empty, which callers read as "no exceptions"; the
        ' widths are set by position for the six columns of dtOut.
        If dtOut.Rows.Count > 0 Then
            dg.DataSource = dtOut
            dg.Columns(0).Width = 50
            dg.Columns(1).Width = 420
            dg.Columns(2).Width = 120
            dg.Columns(3).Width = 90
            dg.Columns(4).Width = 220
            dg.Columns(5).Width = 380
        End If

        ' The workbook is built only when gridorexcel is True and there is at least one row; it is
        ' copied from the grid just filled.
        If gridorexcel = True AndAlso dtOut.Rows.Count > 0 Then
            ' The export folder under the startup path is created when it is missing.
            If Not IO.Directory.Exists(Application.StartupPath & "\OPERATION\GSTUPDATE") Then IO.Directory.CreateDirectory(Application.StartupPath & "\OPERATION\GSTUPDATE")
            asCopyToExcel(dg, wbkname, "DATA EXCEPTION REPORT[" & Format(FromDate, "dd/MM/yyyy") & " TO " & Format(ToDate, "dd/MM/yyyy") & "]", Application.StartupPath & "\OPERATION\GSTUPDATE\" & wbkname & ".xlsx", pBar)
        End If
        cn.Close()
    End Sub

    ''' <summary>
    ''' The masters and the period's documents the validation checks read, loaded once.
    ''' </summary>
    Friend Class ZenValidationData
        ''' <summary>
        ''' Master tables, loaded whole with no date filter.
        ''' </summary>
        Public Company, Party, Product, TaxPlan, TaxStructure, Unit As DataTable
        ''' <summary>
        ''' Period documents: headers (Sales, Credits, Debits) and joined line tables, all limited
        ''' to the FromDate–ToDate range.
        ''' </summary>
        Public SaleLines, CreditLines, PurchaseLines, DebitLines, Credits, Debits, Sales As DataTable
        Public Con As OleDbConnection

        ''' <summary>
        ''' Every table is loaded in the constructor; a table that fails to load becomes an empty
        ''' table instead of stopping construction.
        ''' </summary>
        Public Sub New(ByVal cn As OleDbConnection, ByVal d1 As Date, ByVal d2 As Date, ByVal billNo As String)
            Con = cn
            Company = Load("select * from company")
            Party = Load("select * from party")
            Product = Load("select * from product")
            TaxPlan = Load("select * from taxplan")
            TaxStructure = Load("select * from taxplanstructure")
            Unit = Load("select * from unit")
            Dim bill As String = ""
            ' billNo is always passed as a third value; when there is no bill filter, Load drops
            ' it because the SQL then has only two ? marks.
            If billNo <> "" Then bill = " AND sale.invno = ?"
            Sales = Load("SELECT sale.* FROM sale WHERE sale.invdate BETWEEN ? AND ?" & bill, d1.Date, d2.Date, billNo)
            SaleLines = Load("SELECT sale.invno, sale.invdate, sale.pcode, saledetail.pno1, saledetail.taxper, saledetail.quantity, saledetail.rate, saledetail.mrp, saledetail.freequantity, saledetail.discountper, saledetail.batchno " &
                             " FROM sale INNER JOIN saledetail ON sale.invno = saledetail.invno WHERE sale.invdate BETWEEN ? AND ?" & bill, d1.Date, d2.Date, billNo)
            ' Credit and debit notes are not narrowed by billNo, only by date.
            Credits = Load("SELECT credit.* FROM credit WHERE credit.creditdate BETWEEN ? AND ?", d1.Date, d2.Date)
            CreditLines = Load("SELECT credit.creditno, credit.creditdate, credit.pcode, creditdetail.pno1, creditdetail.taxtype AS taxper, creditdetail.taxamount, creditdetail.RetInvNo " &
                               " FROM credit INNER JOIN creditdetail ON credit.creditno = creditdetail.creditno WHERE credit.creditdate BETWEEN ? AND ?", d1.Date, d2.Date)
            ' Debit notes are dated by a column named creditdate, the same as credit notes.
            Debits = Load("SELECT debit.* FROM debit WHERE debit.creditdate BETWEEN ? AND ?", d1.Date, d2.Date)
            DebitLines = Load("SELECT debit.creditno, debit.creditdate, debit.pcode, debitdetail.pno1, debitdetail.taxtype AS taxper, debitdetail.taxamount " &
                              " FROM debit INNER JOIN debitdetail ON debit.creditno = debitdetail.creditno WHERE debit.creditdate BETWEEN ? AND ?", d1.Date, d2.Date)
            ' Purchases are selected by their entry date sdate, while the lines carry the
            ' supplier's invno and invdate for display.
            PurchaseLines = Load("SELECT purchase.sno, purchase.invno, purchase.invdate, purchase.pcode, purchasedetail.pno1, purchasedetail.taxper " &
                                 " FROM purchase INNER JOIN purchasedetail ON purchase.sno = purchasedetail.sno WHERE purchase.sdate BETWEEN ? AND ?", d1.Date, d2.Date)
        End Sub

        ' A table that cannot be read (missing in this data file) gives an empty table.
        Private Function Load(ByVal sql As String, ParamArray values() As Object) As DataTable
            Try
                ' The number of ? marks is the number of split parts minus one; "... BETWEEN ? AND
                ' ? AND sale.invno = ?" splits into four parts and binds three values.
                Dim n As Integer = sql.Split("?"c).Length - 1
                Return asFillTableWithParams(sql, Con, values.Take(n).ToArray)
            Catch ex As Exception
                ' The empty table has no columns, so a check that reads from it throws, and
                ' ZenRunValidation reports that as "CHECK NOT COMPLETED".
                Return New DataTable
            End Try
        End Function

        ''' <summary>
        ''' Linear scan that compares codes through Val, so "0012" matches 12 and a blank code
        ''' matches party 0; the first match is returned, or Nothing when none matches.
        ''' </summary>
        Public Function PartyRow(ByVal pcode As Object) As DataRow
            For Each r As DataRow In Party.Rows
                If Val(r("pcode").ToString) = Val(pcode & "") Then Return r
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Same numeric, first-match lookup as PartyRow, over the product master by pno1.
        ''' </summary>
        Public Function ProductRow(ByVal pno1 As Object) As DataRow
            For Each r As DataRow In Product.Rows
                If Val(r("pno1").ToString) = Val(pno1 & "") Then Return r
            Next
            Return Nothing
        End Function

        ''' <summary>Rows of the named tax plan (case-insensitive, as Access compares).</summary>
        Public Function PlanRows(ByVal taxname As String) As List(Of DataRow)
            ' A plan name can have several rows, one per tax component, so every matching row is
            ' returned; both sides are trimmed before the comparison.
            Dim l As New List(Of DataRow)
            For Each r As DataRow In TaxPlan.Rows
                If String.Equals(r("taxname").ToString.Trim, Trim(taxname & ""), StringComparison.OrdinalIgnoreCase) Then l.Add(r)
            Next
            Return l
        End Function

        ''' <summary>
        ''' Sum of the percents of all of the plan's rows: rows at 9 and 9 give 18, and an unknown
        ''' name gives 0.
        ''' </summary>
        Public Function PlanPercent(ByVal taxname As String) As Double
            Dim p As Double = 0
            For Each r As DataRow In PlanRows(taxname)
                p = p + Val(r("percent").ToString)
            Next
            Return p
        End Function

        ''' <summary>Distinct products of the period's sale, credit, purchase and debit lines.</summary>
        Public Function UsedProducts() As List(Of DataRow)
            ' Keyed by the numeric product code; lines whose product is not in the master are left
            ' out, and the list keeps first-seen order across sale, credit, purchase and debit
            ' lines.
            Dim seen As New HashSet(Of Double)
            Dim l As New List(Of DataRow)
            For Each t As DataTable In New DataTable() {SaleLines, CreditLines, PurchaseLines, DebitLines}
                For Each r As DataRow In t.Rows
                    Dim p As DataRow = ProductRow(r("pno1"))
                    If p IsNot Nothing AndAlso seen.Add(Val(p("pno1").ToString)) Then l.Add(p)
                Next
            Next
            Return l
        End Function

        Public Function CompanyState() As String
            ' Returns "" when there is no company row, so checks that use it treat every party
            ' with a state as being in another state.
            If Company.Rows.Count = 0 Then Return ""
            Return Company.Rows(0)("STATECODE").ToString.Trim
        End Function
    End Class

    ' GSTIN: 2-digit state, PAN (5 letters, 4 digits, 1 letter), entity, "Z", check character.
    Private ReadOnly ZenGstinRx As New Text.RegularExpressions.Regex("^[0-9]{2}[A-Z]{5}[0-9]{4}[A-Z][1-9A-Z]Z[0-9A-Z]$")

    ''' <summary>
    ''' True when gstin has the GSTIN form and, where the state is known, starts with that state code.
    ''' </summary>
    Friend Function ZenGstinValid(ByVal gstin As String, ByVal stateCode As String) As Boolean
        ' Trimmed and upper-cased before matching, so a lowercase GSTIN with spaces around it can
        ' still pass.
        gstin = UCase(Trim(gstin & ""))
        If Not ZenGstinRx.IsMatch(gstin) Then Return False
        stateCode = Trim(stateCode & "")
        ' The state test is numeric, so "7" and "07" match; a blank, zero or non-numeric state
        ' skips it. A GSTIN starting 27 fails against state 24.
        If stateCode <> "" AndAlso Val(stateCode) > 0 AndAlso Val(gstin.Substring(0, 2)) <> Val(stateCode) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Runs the check with the given serial and returns its findings as (reference, date, name, detail).
    ''' A serial without data in this data model (bar code, 26) gives no finding.
    ''' </summary>
    Friend Function ZenRunValidation(ByVal serial As Integer, ByVal d As ZenValidationData) As List(Of String())
        Dim res As New List(Of String())
        ' Builds one finding; reference and name become text through concatenation, and the date
        ' goes through ZenDate.
        Dim add = Sub(reference As Object, onDate As Object, name As Object, detail As String) res.Add(New String() {reference & "", ZenDate(onDate), name & "", detail})
        ' An exception ends the current check; the findings gathered so far are kept, and one
        ' "CHECK NOT COMPLETED" finding is added after them.
        Try
            Select Case serial
                Case 1, 2
                    ' 1 customers (account type 1), 2 suppliers (account type 2).
                    For Each p As DataRow In d.Party.Rows
                        ' The account type must equal the serial: 1 for customers, 2 for
                        ' suppliers.
                        If Val(p("accounttype").ToString) <> serial Then Continue For
                        Dim g As String = p("bstno").ToString.Trim
                        ' A blank GSTIN is not reported here; only a non-blank one that fails the
                        ' format or state test is.
                        If g <> "" AndAlso Not ZenGstinValid(g, p("STATECODE").ToString) Then add(p("pcode"), "", p("pname"), "GST NO: " & g & "  STATE CODE: " & p("STATECODE").ToString)
                    Next
                Case 3, 16
                    For Each p As DataRow In d.UsedProducts()
                        Dim h As String = p("ProdPack").ToString.Trim
                        ' A used product whose HSN is blank or "0" is reported under check 3.
                        If serial = 3 AndAlso (h = "" OrElse h = "0") Then add(p("pno1"), "", p("pname"), "HSN CODE NOT DEFINED")
                        ' Check 16 accepts only 2, 4, 6 or 8 digits with no dot: "3004" passes,
                        ' while "30049" and "3004.10" are reported.
                        If serial = 16 AndAlso h <> "" AndAlso h <> "0" AndAlso Not (IsNumeric(h) AndAlso Not h.Contains(".") AndAlso New Integer() {2, 4, 6, 8}.Contains(h.Length)) Then add(p("pno1"), "", p("pname"), "HSN: " & h)
                    Next
                Case 4
                    For Each c As DataRow In d.Credits.Rows
                        ' Every credit note row is read for the posting flag, while debit notes
                        ' are checked only if their table has that column.
                        If Not ZenTrue(c("postinginaccount")) Then add(c("creditno"), c("creditdate"), ZenPartyName(d, c("pcode")), "CREDIT NOTE NOT POSTED IN ACCOUNT")
                    Next
                    If d.Debits.Columns.Contains("postinginaccount") Then
                        For Each c As DataRow In d.Debits.Rows
                            If Not ZenTrue(c("postinginaccount")) Then add(c("creditno"), c("creditdate"), ZenPartyName(d, c("pcode")), "DEBIT NOTE NOT POSTED IN ACCOUNT")
                        Next
                    End If
                Case 5, 6
                    ' 5: nil rated / exempted / non-GST product with a taxed plan; 6: GST product with an untaxed plan.
                    For Each p As DataRow In d.UsedProducts()
                        ' Categories of 2 and above count as nil rated, exempted or non-GST, and 0
                        ' or 1 as GST.
                        Dim cat As Integer = CInt(Val(p("gstProdCategory").ToString))
                        ' The master's sale tax is a percent, or the name of a tax plan.
                        Dim mt As String = p("SALETAX").ToString.Trim
                        ' "12" is read as 12 percent; a plan name is summed through PlanPercent; a
                        ' blank value is not numeric and so is looked up as a plan name, normally
                        ' giving 0.
                        Dim pct As Double = If(IsNumeric(mt), Val(mt), d.PlanPercent(mt))
                        If serial = 5 AndAlso cat >= 2 AndAlso pct > 0 Then add(p("pno1"), "", p("pname"), "CATEGORY " & cat & ", TAX PLAN " & p("SALETAX").ToString & " (" & pct & "%)")
                        If serial = 6 AndAlso cat <= 1 AndAlso pct = 0 Then add(p("pno1"), "", p("pname"), "GST PRODUCT, TAX PLAN '" & p("SALETAX").ToString & "' HAS NO RATE")
                    Next
                Case 7
                    ' Integrated tax within the company's state, or central/state tax across states.
                    Dim home As String = d.CompanyState()
                    ' Keyed by invoice and plan, so an invoice with many lines on the same plan is
                    ' reported once.
                    Dim seen As New HashSet(Of String)
                    For Each l As DataRow In d.SaleLines.Rows
                        Dim pr As DataRow = d.PartyRow(l("pcode"))
                        Dim st As String = If(pr Is Nothing, "", pr("STATECODE").ToString.Trim)
                        ' A party with no state, or with no row in the master, is treated as
                        ' intra-state; home "27" with party "24" is inter-state.
                        Dim inter As Boolean = st <> "" AndAlso Val(st) <> Val(home)
                        Dim hasI As Boolean = False, hasCS As Boolean = False
                        For Each r As DataRow In d.PlanRows(l("taxper").ToString)
                            ' Zero-percent components are ignored, so a plan that lists a tax
                            ' account at 0 does not decide the type.
                            If Val(r("percent").ToString) = 0 Then Continue For
                            ' Structure rows are matched on the component's numeric account
                            ' number; GSTTYPE 1 marks integrated tax, and 0 or 2 marks state or
                            ' central.
                            For Each s As DataRow In d.TaxStructure.Select("AccountNo=" & Val(r("account").ToString))
                                If Val(s("GSTTYPE").ToString) = 1 Then hasI = True
                                If Val(s("GSTTYPE").ToString) = 0 OrElse Val(s("GSTTYPE").ToString) = 2 Then hasCS = True
                            Next
                        Next
                        ' Reported when central/state tax is used for an inter-state party, or
                        ' integrated tax for an intra-state one.
                        If ((inter AndAlso hasCS) OrElse (Not inter AndAlso hasI)) AndAlso seen.Add(l("invno").ToString & "|" & l("taxper").ToString) Then
                            add(l("invno"), l("invdate"), If(pr Is Nothing, "", pr("pname").ToString), "TAX " & l("taxper").ToString & If(inter, " (CGST/SGST) ON INTER STATE PARTY, STATE " & st, " (IGST) ON INTRA STATE PARTY"))
                        End If
                    Next
                Case 8, 9
                    For Each p As DataRow In d.Party.Rows
                        ' serial - 7 maps check 8 to customers (type 1) and check 9 to suppliers
                        ' (type 2).
                        If Val(p("accounttype").ToString) = serial - 7 AndAlso p("STATECODE").ToString.Trim = "" Then add(p("pcode"), "", p("pname"), "PLACE OF SUPPLY (STATE CODE) NOT DEFINED")
                    Next
                Case 10
                    ' GST invoice numbers: at most 16 characters of letters, digits, "/" and "-".
                    Dim rx As New Text.RegularExpressions.Regex("^[A-Za-z0-9/\-]{1,16}$")
                    For Each s As DataRow In d.Sales.Rows
                        If Not rx.IsMatch(s("invno").ToString) Then add(s("invno"), s("invdate"), ZenPartyName(d, s("pcode")), "INVALID INVOICE NO")
                    Next
                    For Each c As DataRow In d.Credits.Rows
                        If Not rx.IsMatch(c("creditno").ToString) Then add(c("creditno"), c("creditdate"), ZenPartyName(d, c("pcode")), "INVALID CREDIT NOTE NO")
                    Next
                Case 11, 13
                    ' One set shared by both line tables; check 11 fills it with number|plan keys
                    ' and check 13 with plan|account keys.
                    Dim seen As New HashSet(Of String)
                    For Each t As DataTable In New DataTable() {d.SaleLines, d.CreditLines}
                        ' Reference comparison tells which table is being walked, since sale and
                        ' credit lines name their number and date columns differently.
                        Dim isSale As Boolean = t Is d.SaleLines
                        For Each l As DataRow In t.Rows
                            Dim tn As String = l("taxper").ToString.Trim
                            Dim no As Object = If(isSale, l("invno"), l("creditno"))
                            Dim dt As Object = If(isSale, l("invdate"), l("creditdate"))
                            Dim rows As List(Of DataRow) = d.PlanRows(tn)
                            ' A plan name with no row in the master is reported once per document
                            ' and plan.
                            If serial = 11 AndAlso rows.Count = 0 AndAlso seen.Add(no & "|" & tn) Then add(no, dt, ZenPartyName(d, l("pcode")), "TAX PLAN '" & tn & "' NOT IN TAX PLAN MASTER")
                            If serial = 13 Then
                                For Each r As DataRow In rows
                                    ' A component with a percent whose account has no structure
                                    ' row is reported once per plan and account, against the first
                                    ' document that uses it.
                                    If Val(r("percent").ToString) > 0 AndAlso d.TaxStructure.Select("AccountNo=" & Val(r("account").ToString)).Length = 0 AndAlso seen.Add(tn & "|" & r("account").ToString) Then
                                        add(no, dt, asFilterParty(d.Party, CLng(Val(r("account").ToString))), "TAX " & tn & ": ACCOUNT " & r("account").ToString & " NOT IN TAX STRUCTURE")
                                    End If
                                Next
                            End If
                        Next
                    Next
                Case 12
                    For Each p As DataRow In d.UsedProducts()
                        ' The unit is found by its numeric number; a missing unit or a blank unit
                        ' name is reported.
                        Dim un As DataRow() = d.Unit.Select("unitno=" & Val(p("unit").ToString))
                        If un.Length = 0 OrElse un(0)("unitname").ToString.Trim = "" Then add(p("pno1"), "", p("pname"), "UNIT (UQC) NOT DEFINED")
                    Next
                Case 14, 15
                    ' For each credit note, the set of trimmed return invoice numbers across its
                    ' lines.
                    Dim ret As New Dictionary(Of String, HashSet(Of String))
                    For Each l As DataRow In d.CreditLines.Rows
                        Dim k As String = l("creditno").ToString
                        If Not ret.ContainsKey(k) Then ret(k) = New HashSet(Of String)
                        ret(k).Add(l("RetInvNo").ToString.Trim)
                    Next
                    For Each c As DataRow In d.Credits.Rows
                        Dim k As String = c("creditno").ToString
                        ' Credit note headers without lines are skipped.
                        If Not ret.ContainsKey(k) Then Continue For
                        Dim named = ret(k).Where(Function(x) x <> "").ToList
                        ' Reported when the lines name more than one distinct invoice: lines "R1",
                        ' "R1", "R2" give R1, R2.
                        If serial = 14 AndAlso named.Count > 1 Then add(k, c("creditdate"), ZenPartyName(d, c("pcode")), "RETURN INVOICES: " & String.Join(", ", named))
                        ' Reported when any line leaves the return invoice blank, even if other
                        ' lines name one.
                        If serial = 15 AndAlso ret(k).Contains("") Then add(k, c("creditdate"), ZenPartyName(d, c("pcode")), "RETURN INVOICE NO NOT MENTIONED")
                    Next
                Case 17
                    Dim seen As New HashSet(Of String)
                    For Each l As DataRow In d.DebitLines.Rows
                        Dim pr As DataRow = d.PartyRow(l("pcode"))
                        ' A blank GSTIN marks an unregistered party; each debit note is reported
                        ' once, and lines whose party is not in the master are skipped.
                        If pr IsNot Nothing AndAlso pr("bstno").ToString.Trim = "" AndAlso Val(l("taxamount").ToString) <> 0 AndAlso seen.Add(l("creditno").ToString) Then add(l("creditno"), l("creditdate"), pr("pname"), "TAX ON DEBIT NOTE TO UNREGISTERED PARTY")
                    Next
                Case 18, 19
                    ' Purchase lines grouped by the purchase serial sno.
                    Dim byInv As New Dictionary(Of String, List(Of DataRow))
                    For Each l As DataRow In d.PurchaseLines.Rows
                        Dim k As String = l("sno").ToString
                        If Not byInv.ContainsKey(k) Then byInv(k) = New List(Of DataRow)
                        byInv(k).Add(l)
                    Next
                    Dim seen As New HashSet(Of String)
                    For Each k As String In byInv.Keys
                        Dim l0 As DataRow = byInv(k)(0)
                        Dim nonElig As Integer = 0
                        For Each l As DataRow In byInv(k)
                            Dim p As DataRow = d.ProductRow(l("pno1"))
                            ' Products whose itc field is 2 are counted as not eligible for input
                            ' credit.
                            If p IsNot Nothing AndAlso Val(p("itc").ToString) = 2 Then
                                nonElig += 1
                                ' Check 18 reports each such product once, naming the first
                                ' purchase it is met in.
                                If serial = 18 AndAlso seen.Add(p("pno1").ToString) Then add(p("pno1"), "", p("pname"), "ITC NOT AVAILABLE (PURCHASE " & l0("invno").ToString & ")")
                            End If
                        Next
                        ' Check 19 flags a purchase only when it mixes the two: 1 of 3 lines not
                        ' eligible is reported, while 3 of 3 or 0 of 3 is not.
                        If serial = 19 AndAlso nonElig > 0 AndAlso nonElig < byInv(k).Count Then add(l0("invno"), l0("invdate"), ZenPartyName(d, l0("pcode")), "BOTH ITC ELIGIBLE AND NON-ELIGIBLE PRODUCTS")
                    Next
                Case 20, 21, 32, 33
                    ' 20/32 customers billed in the period, 21/33 suppliers purchased from; 32/33 only
                    ' unregistered ones.
                    Dim used As New HashSet(Of Double)
                    ' Customers are taken from sale headers (20, 32) and suppliers from purchase
                    ' lines (21, 33).
                    Dim srcT As DataTable = If(serial = 20 OrElse serial = 32, d.Sales, d.PurchaseLines)
                    For Each r As DataRow In srcT.Rows
                        used.Add(Val(r("pcode").ToString))
                    Next
                    ' Check 20 needs five fields, check 21 two, and checks 32 and 33 four (no
                    ' phone).
                    Dim flds() As String = If(serial = 20, New String() {"address1", "city", "phone1", "STATECODE", "pincode"},
                                           If(serial = 21, New String() {"STATECODE", "pincode"}, New String() {"address1", "city", "STATECODE", "pincode"}))
                    For Each p As DataRow In d.Party.Rows
                        If Not used.Contains(Val(p("pcode").ToString)) Then Continue For
                        If (serial = 32 OrElse serial = 33) AndAlso p("bstno").ToString.Trim <> "" Then Continue For
                        Dim missing As New List(Of String)
                        For Each f As String In flds
                            ' A field the party table has no column for is skipped rather than
                            ' reported.
                            If p.Table.Columns.Contains(f) AndAlso p(f).ToString.Trim = "" Then missing.Add(UCase(f))
                        Next
                        If missing.Count > 0 Then add(p("pcode"), "", p("pname"), "NOT DEFINED: " & String.Join(", ", missing))
                    Next
                Case 22
                    If d.Company.Rows.Count = 0 Then
                        add("", "", "", "NO COMPANY RECORD")
                    Else
                        Dim c As DataRow = d.Company.Rows(0)
                        Dim missing As New List(Of String)
                        ' Unlike the party checks, these columns are read directly, so a missing
                        ' one throws and the check is reported as not completed.
                        For Each f As String In New String() {"name", "address1", "STATECODE", "pincode"}
                            If c(f).ToString.Trim = "" Then missing.Add(UCase(f))
                        Next
                        ' The company's GSTIN is checked against its own state code.
                        If c("bstno").ToString.Trim <> "" AndAlso Not ZenGstinValid(c("bstno").ToString, c("STATECODE").ToString) Then missing.Add("GST NO " & c("bstno").ToString)
                        If missing.Count > 0 Then add("", "", c("name"), "NOT CORRECT: " & String.Join(", ", missing))
                    End If
                Case 23, 29
                    ' Vehicle number like MH12AB1234; road transport (mode 1) needs one, the other
                    ' modes need the transport document no. and date.
                    Dim rx As New Text.RegularExpressions.Regex("^[A-Z]{2}[0-9]{1,2}[A-Z]{0,3}[0-9]{4}$")
                    For Each s As DataRow In d.Sales.Rows
                        ' Spaces are removed and letters upper-cased: "mh 12 ab 1234" becomes
                        ' "MH12AB1234", which matches.
                        Dim v As String = UCase(Replace(s("VehicleNo").ToString, " ", ""))
                        ' Check 23 ignores a blank vehicle number and reports only a non-blank one
                        ' of the wrong shape.
                        If serial = 23 AndAlso v <> "" AndAlso Not rx.IsMatch(v) Then add(s("invno"), s("invdate"), ZenPartyName(d, s("pcode")), "VEHICLE NO: " & v)
                        If serial = 29 Then
                            ' Mode 0 (not set) is passed over by check 29; check 25 reports it.
                            Dim mode As Integer = CInt(Val(s("TransModeNo").ToString))
                            If mode = 1 AndAlso v = "" Then add(s("invno"), s("invdate"), ZenPartyName(d, s("pcode")), "ROAD TRANSPORT WITHOUT VEHICLE NO")
                            If mode > 1 AndAlso (s("lrno").ToString.Trim = "" OrElse s("lrdate").ToString.Trim = "") Then add(s("invno"), s("invdate"), ZenPartyName(d, s("pcode")), "TRANSPORT DOCUMENT NO/DATE NOT DEFINED")
                        End If
                    Next
                Case 24
                    For Each s As DataRow In d.Sales.Rows
                        Dim lr As Date, inv As Date
                        ' Both dates must parse; only the date parts are compared, and a mismatch
                        ' is reported with the transport date.
                        If Date.TryParse(s("lrdate").ToString, lr) AndAlso Date.TryParse(s("invdate").ToString, inv) AndAlso lr.Date <> inv.Date Then add(s("invno"), s("invdate"), ZenPartyName(d, s("pcode")), "TRANSPORTATION DATE " & ZenDate(lr))
                    Next
                Case 25
                    For Each s As DataRow In d.Sales.Rows
                        Dim missing As New List(Of String)
                        If s("transport").ToString.Trim = "" Then missing.Add("TRANSPORTER")
                        If s("transid").ToString.Trim = "" Then missing.Add("TRANSPORTER ID")
                        ' A blank or zero mode or distance reads as 0 through Val and is listed as
                        ' missing.
                        If Val(s("TransModeNo").ToString) = 0 Then missing.Add("MODE")
                        If Val(s("PartyDistanceInKM").ToString) = 0 Then missing.Add("DISTANCE")
                        If missing.Count > 0 Then add(s("invno"), s("invdate"), ZenPartyName(d, s("pcode")), "NOT DEFINED: " & String.Join(", ", missing))
                    Next
                Case 27
                    Dim seen As New HashSet(Of String)
                    For Each l As DataRow In d.SaleLines.Rows
                        ' Keyed by invoice and product, so several batchless lines of one product
                        ' on one invoice give a single finding.
                        If l("batchno").ToString.Trim = "" AndAlso seen.Add(l("invno").ToString & "|" & l("pno1").ToString) Then
                            Dim p As DataRow = d.ProductRow(l("pno1"))
                            ' When the product is not in the master, its code stands in for the
                            ' name.
                            add(l("invno"), l("invdate"), If(p Is Nothing, l("pno1").ToString, p("pname").ToString), "BATCH NOT DEFINED")
                        End If
                    Next
                Case 28
                    ' One HSN sold at more than one total rate in the period.
                    Dim rates As New Dictionary(Of String, SortedSet(Of Double))
                    For Each l As DataRow In d.SaleLines.Rows
                        Dim p As DataRow = d.ProductRow(l("pno1"))
                        If p Is Nothing Then Continue For
                        Dim h As String = p("ProdPack").ToString.Trim
                        If h = "" OrElse h = "0" Then Continue For
                        If Not rates.ContainsKey(h) Then rates(h) = New SortedSet(Of Double)
                        ' The SortedSet drops repeats, so only distinct total rates remain per
                        ' HSN, in ascending order.
                        rates(h).Add(d.PlanPercent(l("taxper").ToString))
                    Next
                    For Each h As String In rates.Keys
                        ' An HSN sold with plans totalling 12 and 18 gives "RATES: 12%, 18%"; a
                        ' rate of 2.5 prints as "2.5".
                        If rates(h).Count > 1 Then add(h, "", "HSN " & h, "RATES: " & String.Join(", ", rates(h).Select(Function(x) x.ToString("0.##") & "%")))
                    Next
                Case 30, 31
                    ' Allowed are letters, digits, space and . , & ( ) / ' -; any other character,
                    ' such as "@", is reported.
                    Dim rx As New Text.RegularExpressions.Regex("[^A-Za-z0-9 .,&()/'\-]")
                    If serial = 30 Then
                        For Each p As DataRow In d.Party.Rows
                            ' Only parties whose account type is 2 or lower are checked, which
                            ' includes customers and suppliers.
                            If Val(p("accounttype").ToString) <= 2 AndAlso rx.IsMatch(p("pname").ToString) Then add(p("pcode"), "", p("pname"), "SPECIAL CHARACTER IN NAME")
                        Next
                    Else
                        ' Product names are checked only for products used in the period's
                        ' documents.
                        For Each p As DataRow In d.UsedProducts()
                            If rx.IsMatch(p("pname").ToString) Then add(p("pno1"), "", p("pname"), "SPECIAL CHARACTER IN NAME")
                        Next
                    End If
            End Select
        Catch ex As Exception
            ' One extra finding carrying the exception message, with blank reference, date and
            ' name.
            res.Add(New String() {"", "", "", "CHECK NOT COMPLETED: " & ex.Message})
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Returns "" for a party code that is not in the master.
    ''' </summary>
    Private Function ZenPartyName(ByVal d As ZenValidationData, ByVal pcode As Object) As String
        Dim r As DataRow = d.PartyRow(pcode)
        If r Is Nothing Then Return ""
        Return r("pname").ToString
    End Function

    Private Function ZenDate(ByVal v As Object) As String
        ' Nothing, DBNull and empty text all give "".
        If v Is Nothing OrElse IsDBNull(v) OrElse v.ToString = "" Then Return ""
        If TypeOf v Is Date Then Return Format(CDate(v), "dd/MM/yyyy")
        Dim d As Date
        ' Text that parses as a date under the current culture is reformatted as dd/MM/yyyy;
        ' anything else is returned unchanged.
        If Date.TryParse(v.ToString, d) Then Return Format(d, "dd/MM/yyyy")
        Return v.ToString
    End Function

    Private Function ZenTrue(ByVal v As Object) As Boolean
        If v Is Nothing OrElse IsDBNull(v) Then Return False
        If TypeOf v Is Boolean Then Return CBool(v)
        ' Non-Boolean values count as true when numerically non-zero or equal to "TRUE": "-1" and
        ' "True" are true, while "0" and "yes" are false.
        Return Val(v.ToString) <> 0 OrElse UCase(v.ToString) = "TRUE"
    End Function
#End Region
End Module
