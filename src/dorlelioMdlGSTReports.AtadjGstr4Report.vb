' Produces a summary of advance payments to unregistered parties that were later adjusted against
' purchases, grouped by place of supply and tax rate, and shows it in a grid. MR_ATADJGSTR4 is the
' entry point: it builds a nine-column table and its heading rows, then lets
' MR_PrepairDataTableATADJGSTR4 fill one row per state and rate with gross, integrated, central,
' state and cess figures, and finally binds and formats the grid. The period comes from the date
' values in JK_ModCommonForAll, and the shared temp table in the database is emptied and refilled
' on every run. When flag is True, the figures are also copied into dtmain2 with a supply type per
' row. Every routine runs under On Error Resume Next, so a failing step leaves the tables partly
' filled instead of raising.
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports Newtonsoft.Json
Imports System.Data.OleDb
Imports System.Runtime.InteropServices
Partial Module dorlelioMdlGSTReports
    ''' <summary>
    ''' Appends three rows to a table that needs at least nine columns. Row 0 holds the total
    ''' captions, row 1 holds empty strings where totals go, and row 2 holds the column captions.
    ''' Rows are added at the end but written by index 0 to 2, so the layout only lands correctly
    ''' when the table starts empty; with fewer columns the failing writes are skipped.
    ''' </summary>
    Private Sub MR_CreateColumnForATGSTR4(ByVal dtAdv As DataTable)
        On Error Resume Next
        Dim dr As DataRow
        ' All three rows are created first so the second loop can address them by index.
        For J As Integer = 0 To 2
            dr = dtAdv.NewRow
            dtAdv.Rows.Add(dr)
        Next
        For J As Integer = 0 To 2
            If J = 2 Then
                dtAdv.Rows(J).Item(0) = "Place Of Supply"
                dtAdv.Rows(J).Item(1) = "Supply Type"
                dtAdv.Rows(J).Item(2) = "Rate"
                dtAdv.Rows(J).Item(3) = "Gross Advance Paid"
                dtAdv.Rows(J).Item(4) = "Integrated Tax"
                dtAdv.Rows(J).Item(5) = "Central Tax"
                dtAdv.Rows(J).Item(6) = "State/UT Tax"
                dtAdv.Rows(J).Item(7) = "Cess"
                dtAdv.Rows(J).Item(8) = "Action"
            Else
                If J = 0 Then
                    dtAdv.Rows(J).Item(0) = ""
                    dtAdv.Rows(J).Item(1) = ""
                    dtAdv.Rows(J).Item(2) = ""
                    dtAdv.Rows(J).Item(3) = "Total Advance Paid"
                    dtAdv.Rows(J).Item(4) = "Total Integrated Tax Paid"
                    dtAdv.Rows(J).Item(5) = "Total Central Tax Paid"
                    dtAdv.Rows(J).Item(6) = "Total State/UT Tax Paid"
                    dtAdv.Rows(J).Item(7) = "Total Cess"
                    dtAdv.Rows(J).Item(8) = ""
                Else
                    dtAdv.Rows(J).Item(0) = ""
                    dtAdv.Rows(J).Item(1) = ""
                    dtAdv.Rows(J).Item(2) = ""
                    dtAdv.Rows(J).Item(3) = ""
                    dtAdv.Rows(J).Item(4) = ""
                    dtAdv.Rows(J).Item(5) = ""
                    dtAdv.Rows(J).Item(6) = ""
                    dtAdv.Rows(J).Item(7) = ""
                    dtAdv.Rows(J).Item(8) = ""
                End If
            End If
        Next
        dr = Nothing
    End Sub
    ''' <summary>
    ''' Entry point that fills dg with the adjusted-advance summary. dtmain2 and flag are handed on
    ''' unchanged to the preparing step, which rebuilds dtmain2 when flag is True.
    ''' </summary>
    Public Sub MR_ATADJGSTR4(ByVal dg As DataGridView, Optional ByRef dtmain2 As DataTable = Nothing, Optional ByVal flag As Boolean = False)
        On Error Resume Next
        Dim dtRegister As New DataTable
        Dim AsCon As New OleDbConnection
        ' One connection is opened here, shared by every query below, and closed at the end.
        dorlelioOpenConnection(AsCon)
        Dim dtAdvance As New DataTable
        Dim dtVoucher As New DataTable
        Dim cdtCompany As New DataTable
        cdtCompany.Rows.Clear()
        cdtCompany.Columns.Clear()
        ' Only the first company row is read, for its year start and year end.
        cdtCompany = dorlelioFillTable("Select * from company", AsCon)

        Dim dtMain As New DataTable
        dtMain.Clear()
        dtMain.Columns.Clear()


        dtMain = New DataTable
        dtMain.TableName = "SaleTable"

        pmsLoadGrossGSTR1(AsCon)

        ' Adds the nine columns; the grid captions for columns 1 to 8 are blanked further down.
        MR_CreateColumnATADJGSTR4(dtMain)
        ' dtMain must hold its three heading rows before the next call, which writes grand totals
        ' into row 1 and starts the groups at row 3.
        MR_CreateColumnForATADJGSTR4(dtMain)
        ' The year start and end passed here are overwritten inside with P_Dt1 and P_Dt2, and the
        ' reporting window is taken from cdt1 and cdt2.
        MR_PrepairDataTableATADJGSTR4(dtMain, cdtCompany.Rows(0).Item("yearfrom"), cdtCompany.Rows(0).Item("yearto"), AsCon, dtmain2, flag)
        ' The source is detached and old rows and columns cleared first, so binding dtMain
        ' regenerates the grid columns from scratch.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        dg.DataSource = dtMain
        ' Columns added with an empty name get default names such as Column1 from the DataTable,
        ' so their header text is blanked; the caption row inside the data supplies the labels.
        dg.Columns(1).HeaderText = ""
        dg.Columns(2).HeaderText = ""
        dg.Columns(3).HeaderText = ""
        dg.Columns(4).HeaderText = ""
        dg.Columns(5).HeaderText = ""
        dg.Columns(6).HeaderText = ""
        dg.Columns(7).HeaderText = ""
        dg.Columns(8).HeaderText = ""

        ' Only the first four columns get a fixed width and alignment; the rest keep the grid
        ' defaults.
        dg.Columns(0).Width = 140
        dg.Columns(1).Width = 50
        dg.Columns(2).Width = 150
        dg.Columns(3).Width = 90


        dg.Columns(1).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(2).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(3).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight


        dg.Columns(0).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns(1).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns(2).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns(3).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter

        ' Rows 0 and 2 are caption rows, so their text is centred while the amounts in data rows
        ' stay right-aligned.
        dg.Rows(0).Cells(2).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(0).Cells(3).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(2).Cells(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(2).Cells(1).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(2).Cells(2).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(2).Cells(3).Style.Alignment = DataGridViewContentAlignment.MiddleCenter

        ' Also reached after any error above, because On Error Resume Next carries execution on to
        ' this line.
        AsCon.Close()
    End Sub
    ''' <summary>
    ''' Fills dtMain with one row per place of supply and rate from row 3 on, puts grand totals in
    ''' row 1, and mirrors everything into dtmain2. FromDate and ToDate are reassigned from
    ''' JK_ModCommonForAll before any use, so the values passed in have no effect.
    ''' </summary>
    Private Sub MR_PrepairDataTableATADJGSTR4(ByVal dtMain As DataTable, ByVal FromDate As Date, ByVal ToDate As Date, ByVal asCon As OleDbConnection, Optional ByRef dtmain2 As DataTable = Nothing, Optional ByVal flag As Boolean = False)
        On Error Resume Next
        Dim dtRegister As New DataTable
        Dim DrMain As DataRow
        Dim dblIntegratedtaxAdvanceAmount As Double
        Dim dblCentralTaxAdvanceAmount As Double
        Dim dblStateTaxAdvanceAmount As Double
        Dim dblGrossAdvanceAmount As Double
        Dim dblCeesAdvanceAmount As Double
        Dim dblTotalAdvanceAmount As Double
        Dim dblTotalIntegrated As Double
        Dim dblTotalCentral As Double
        Dim dblTotalState As Double
        Dim dblTotalAdvanceAmount1 As Double
        Dim dblTotalCees As Double
        Dim dblTotalCees1 As Double


        Dim I As Integer
        Dim J As Integer

        Dim strCompParty As String
        Dim strOldData As String
        Dim strNewData As String
        Dim dtTaxPlan As New DataTable
        Dim dtTaxPlanStructure As New DataTable
        Dim dtParty As New DataTable
        Dim dtcompany As New DataTable
        Dim intLine As Integer
        Dim intLineNo As Integer
        Dim dblminamount As Double
        Dim IsAdvancePayment As Boolean
        Dim strAdvInvno As String

        Dim strAdvInvDetail As String
        Dim dtAdvInvDetail As DataTable
        Dim dtInvdata As DataTable

        Dim ArrAdvInvno() As String
        Dim strInvoiceNo As String
        Dim strApplyDate As String


        ' Tax plans, their structure and parties are loaded once and reused by the tax calculation
        ' and party lookup for every voucher row.
        dtTaxPlan = dorlelioFillTable("Select * from taxplan", asCon)
        dtTaxPlanStructure = dorlelioFillTable("select * from taxplanstructure", asCon)
        dtParty = dorlelioFillTable("select * from Party", asCon)
        dtcompany = dorlelioFillTable("select * from Company", asCon)

        ' With flag False, dtmain2 keeps its existing columns and rows; the heading and group rows
        ' added further down are appended to them.
        If flag = True Then
            dtmain2.Clear()
            dtmain2.Columns.Clear()
        End If

        Dim SQLStr As String = ""
        ' The backslash makes each slash literal, giving the month-first layout that Access date
        ' literals between # signs expect. These two strings hold the start and end of the
        ' adjustment window despite their names.
        strApplyDate = Format(CDate(JK_ModCommonForAll.cdt1), "MM\/dd\/yyyy")
        strInvoiceNo = Format(CDate(JK_ModCommonForAll.cdt2), "MM\/dd\/yyyy")
        FromDate = JK_ModCommonForAll.P_Dt1
        ToDate = JK_ModCommonForAll.P_Dt2


        Dim dblStateAdvanceTaxAmt As Double
        Dim dblIntergratedAdvanceTaxAmt As Double
        Dim dblCentralAdvanceTaxAmt As Double

        Dim dtMinAmount As New DataTable
        Dim dtAdvancePayment As New DataTable
        Dim dtPartyState As New DataTable

        Dim dtAdvanceAdjust As New DataTable

        Dim strAdvAdjInvNo As String


        Dim dblAdvanceAmount As Double
        Dim dblGrossAmount As Double
        Dim dtGrossAmount As New DataTable
        Dim dblCentAmount As Double
        Dim dblSateAmount As Double


        ' Vouchers must have an advance amount above this limit to be reported. If the parameter
        ' row is missing, the read fails and the limit stays 0.
        SQLStr = "Select FieldValue1 from parameter2 where ucase(fieldname1)='GSTREVERSEAPPLYGROSSLIMIT'"
        dtMinAmount = dorlelioFillTable(SQLStr, asCon)

        dblminamount = Val(dtMinAmount.Rows(0).Item("FieldValue1").ToString)


        ' temp is a shared work table; it is emptied here and refilled below for the join in the
        ' main voucher query.
        SQLStr = "delete * from temp"
        dtAdvancePayment = dorlelioFillTable(SQLStr, asCon)

        ' Plans on accounts outside GSTTYPE 1 keep their full percent. Plans on GSTTYPE 1 accounts
        ' are stored at half, for example 18 becomes 9, so they group under the halved rate.
        SQLStr = "select distinct taxname,percent as per1,taxplanstructure.gsttype from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where account not in (select AccountNo from taxplanstructure where GSTTYPE=1) and gsttype<>0"
        strNewData = "select distinct taxname,percent/2 as per1,taxplanstructure.gsttype  from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where account in (select AccountNo from taxplanstructure where GSTTYPE=1) order by per1,taxname"


        dtAdvancePayment = dorlelioFillTable(SQLStr & " union all " & strNewData, asCon)

        ' Each distinct tax name is stored with its quotes doubled; ddouble receives the rate
        ' (halved for GSTTYPE 1 accounts) and dinteger the GST type, which the main query uses to
        ' group by rate and to drop type 4 rows.
        For I = 0 To dtAdvancePayment.Rows.Count - 1
            SQLStr = "insert into temp(dstring,ddouble,dinteger) values ('" & dtAdvancePayment.Rows(I).Item(0).ToString.Replace("'", "''") & "'," & dtAdvancePayment.Rows(I).Item(1) & "," & dtAdvancePayment.Rows(I).Item(2) & ")"
            dtPartyState = dorlelioFillTable(SQLStr, asCon)
        Next
        dtAdvancePayment.Dispose()
        dtPartyState.Dispose()
        ' Type 7 links keep the purchase number in fromno and type 4 links keep it in tono, so
        ' each half returns the other side of the link. Because the purchase date is tested in
        ' WHERE, only links to a purchase inside the window survive the left join.
        SQLStr = "select distinct adjustvalue.tono from adjustvalue left join PURCHASE on (adjustvalue.fromno=PURCHASE.SNO and adjustvalue.type=7) where PURCHASE.Sdate between #" & strApplyDate & "# and #" & strInvoiceNo & "#"
        strNewData = "select distinct  adjustvalue.fromno as tono from adjustvalue left join PURCHASE on (adjustvalue.tono=PURCHASE.SNO and adjustvalue.type=4) where PURCHASE.Sdate between #" & strApplyDate & "# and #" & strInvoiceNo & "#"

        ' The outer DISTINCT removes vouchers reached through both link types.
        SQLStr = "select distinct tono from (" & SQLStr & " union all " & strNewData & ")"
        dtAdvanceAdjust = dorlelioFillTable(SQLStr, asCon)

        ' Voucher numbers are quoted here because they are matched against mno as text.
        strCompParty = ""
        ' Builds a list such as '12','15' for the IN filter on VOUCHER.mno.
        For J = 0 To dtAdvanceAdjust.Rows.Count - 1
            If strCompParty = "" Then
                strCompParty = "'" & dtAdvanceAdjust.Rows(J).Item("tono").ToString.Replace("'", "''") & "'"
            Else
                strCompParty = strCompParty & ",'" & dtAdvanceAdjust.Rows(J).Item("tono").ToString.Replace("'", "''") & "'"
            End If
        Next
        Dim intpartytype As Integer = 0
        ' Val returns 0 for an empty value, so a company whose partytype is not 1 turns the main
        ' query's test into a false comparison such as 0=1, and no rows come back.
        intpartytype = Val(dtcompany.Rows(0).Item("partytype").ToString)
        If IsDBNull(intpartytype) Then
            intpartytype = 0
        Else
            intpartytype = Val(dtcompany.Rows(0).Item("partytype").ToString)
        End If
        ' The next steps find the last day of the month before cdt1, or of cdt1's own month when
        ' cdt1 is not after the year start; vouchers are then taken from the year start up to that
        ' day.
        strApplyDate = Format(CDate(dtcompany.Rows(0).Item("yearfrom")), "dd/MM/yy")
        strInvoiceNo = Format(CDate(JK_ModCommonForAll.cdt1), "dd/MM/yy")

        Dim intMonth As Integer
        Dim intYear As Integer
        Dim intDays As Integer

        If CDate(strInvoiceNo) > CDate(strApplyDate) Then
            intMonth = Month(JK_ModCommonForAll.cdt1) - 1
        Else
            intMonth = Month(JK_ModCommonForAll.cdt1)
        End If
        intYear = Year(CDate(strInvoiceNo))
        ' Month 1 minus one gives 0, which wraps to month 12 of the previous year.
        If intMonth = 0 Then
            intMonth = 12
            intYear = intYear - 1
        End If
        Select Case intMonth
            Case 1
                intDays = 31
            Case 2
                ' Leap rule: a year divisible by 4 but not by 100, or divisible by 400, gets 29
                ' days; a year divisible by 100 but not by 400 gets 28.
                If (intYear Mod 100 <> 0 And intYear Mod 4 = 0) Or (intYear Mod 400 = 0) Then
                    intDays = 29
                Else
                    intDays = 28
                End If
            Case 3
                intDays = 31
            Case 4
                intDays = 30
            Case 5
                intDays = 31
            Case 6
                intDays = 30
            Case 7
                intDays = 31
            Case 8
                intDays = 31
            Case 9
                intDays = 30
            Case 10
                intDays = 31
            Case 11
                intDays = 30
            Case 12
                intDays = 31
        End Select

        ' Str(31) returns " 31" with a leading space for the sign, so LTrim and RTrim strip it
        ' before day, month and year are joined.
        strInvoiceNo = Format(CDate(LTrim(RTrim(Str(intDays))) & "/" & LTrim(RTrim(Str(intMonth))) & "/" & LTrim(RTrim(Str(intYear)))), "dd/MM/yyyy")

        ' Both bounds are re-formatted month first with two-digit years for the Access date
        ' literals in the voucher query.
        strApplyDate = Format(CDate(dtcompany.Rows(0).Item("yearfrom")), "MM\/dd\/yy")
        strInvoiceNo = Format(CDate(strInvoiceNo), "MM\/dd\/yy")

        ' Each advance is shaped like a sale line of quantity 1 with rate and MRP equal to the
        ' taxable amount and no discounts, so the shared tax calculation below can price it. Only
        ' unregistered parties (no bstno), debit lines, tax plans with applicablefor 2, vouchers
        ' from the adjusted list and product categories 0, 1 or null qualify, and temp rows of GST
        ' type 4 are excluded.
        strOldData = "SELECT DISTINCT VOUCHER.mno as invno ,  VOUCHER.mdate as invdate  ,  VOUCHERdetail.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, VOUCHER.AdvanceAmount, VOUCHER.ProductCode as ProductCode,  product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory,1 AS QUANTITY,  0 as freequantity, Taxplan.taxname as taxper, " &
                     " voucher.AdvanceTaxAmount as tax,voucher.AdvanceTaxOnAmount ,voucher.AdvanceTaxOnAmount AS RATE,voucher.AdvanceTaxOnAmount AS MRP,  " &
                      " '' as orderno, Null as orderdate, 0 as discountper, 0 as discountrs, 0 as DisForNet,0 as StateType ,temp.ddouble, temp.dinteger " &
                     "FROM ((((((voucher LEFT JOIN voucherdetail ON voucher.mno = voucherdetail.mno) LEFT JOIN product ON voucher.ProductCode = product.pno1)  LEFT JOIN party ON voucherdetail.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode)left join advancetax on voucher.mno=advancetax.mno)left join taxplan on advancetax.accountno=taxplan.account)LEFT JOIN temp ON  Taxplan.taxname = temp.dstring " &
                     " where (party.bstno IS NULL OR  party.bstno = '') and voucher.isAdvancePayment=1 and party.accounttype=2 AND " & intpartytype & "=1 and party.partytype and VOUCHER.AdvanceAmount > " & dblminamount & " and voucherdetail.acctype='Dr' AND taxplan.applicablefor=2 and  VOUCHER.mno in (" & strCompParty & ") and  voucher.mdate between #" & strApplyDate & "# and #" & strInvoiceNo & "# and (product.gstProdCategory=1 or product.gstProdCategory=0  or product.gstProdCategory is null ) and temp.dinteger <> 4 "


        ' Sorting by state and then rate puts the rows of one group next to each other, which both
        ' grouping loops below depend on.
        dtAdvancePayment = dorlelioFillTable(strOldData & " ORDER by Party.STATECODE,StateMaster.StateName,temp.ddouble,taxname", asCon)

        strAdvInvno = ""

        strAdvAdjInvNo = ""

        strAdvInvDetail = ""

        strInvoiceNo = ""

        strApplyDate = ""
        intLine = 0
        intLineNo = 0
        dblIntegratedtaxAdvanceAmount = 0
        dblTotalCees1 = 0
        dblStateTaxAdvanceAmount = 0
        dblGrossAmount = 0
        dblTotalAdvanceAmount = 0
        dblTotalAdvanceAmount1 = 0
        dblCeesAdvanceAmount = 0
        dblTotalCees = 0
        ' The first pass only counts groups: a new dtMain row is added whenever the state name and
        ' rate key changes, compared without regard to case. strApplyDate starts empty, so the
        ' first voucher always opens a row.
        For I = 0 To dtAdvancePayment.Rows.Count - 1
            strInvoiceNo = dtAdvancePayment.Rows(I).Item("StateName").ToString & " " & dtAdvancePayment.Rows(I).Item("ddouble")

            If UCase(strInvoiceNo) <> UCase(strApplyDate) Then
                DrMain = dtMain.NewRow
                dtMain.Rows.Add(DrMain)
            End If
            strApplyDate = dtAdvancePayment.Rows(I).Item("StateName").ToString & " " & dtAdvancePayment.Rows(I).Item("ddouble")
        Next


        strInvoiceNo = ""
        strApplyDate = ""
        ' Starting at 2 means the first group increments to row 3, just past the heading rows.
        intLineNo = 2
        For I = 0 To dtAdvancePayment.Rows.Count - 1
            strInvoiceNo = dtAdvancePayment.Rows(I).Item("StateName").ToString & " " & dtAdvancePayment.Rows(I).Item("ddouble")
            ' Same key test as the first pass, so each group lands on one of the rows added there.
            ' Example: keys StateA 9, StateA 9, StateB 18 fill rows 3 and 4.
            If UCase(strInvoiceNo) <> UCase(strApplyDate) Then
                intLineNo = intLineNo + 1
                ' The tax, cess and gross subtotals restart with each group.
                dblTotalCees = 0
                dblTotalState = 0
                dblTotalIntegrated = 0
                dblTotalCentral = 0
                dblCeesAdvanceAmount = 0
                dblTotalAdvanceAmount1 = 0
            End If
            strApplyDate = dtAdvancePayment.Rows(I).Item("StateName").ToString & " " & dtAdvancePayment.Rows(I).Item("ddouble")
            ' Gross is rebuilt from each voucher's own tax entries, so the value left in column 2
            ' comes from the last voucher of the group.
            dblGrossAmount = 0
            ' The place of supply is written as code-name; the hyphen is later used to split off
            ' the code for the supply type.
            If IsDBNull(dtAdvancePayment.Rows(I).Item("StateCode")) = False And IsDBNull(dtAdvancePayment.Rows(I).Item("StateName")) = False Then
                dtMain.Rows(intLineNo).Item(0) = dtAdvancePayment.Rows(I).Item("StateCode") & "-" & dtAdvancePayment.Rows(I).Item("StateName")
            End If
            ' Column 3 shows the group's running taxable total, while dblTotalAdvanceAmount keeps
            ' the total over all groups for row 1.
            dblTotalAdvanceAmount1 += Val(dtAdvancePayment.Rows(I).Item("AdvanceTaxOnAmount"))
            dtMain.Rows(intLineNo).Item(3) = Format(dblTotalAdvanceAmount1, "########0.00")
            dblTotalAdvanceAmount += Val(dtAdvancePayment.Rows(I).Item("AdvanceTaxOnAmount"))


            strNewData = ""
            dblStateAdvanceTaxAmt = 0
            Dim arr1() As String
            Dim strTax() As String
            Dim strPartyname As String
            Dim dblGstPer As Double
            Dim dblAddAmount As Double


            ' Both discount columns are constant 0 in the query, so this passes a zero discount.
            dblStateAdvanceTaxAmt = dtAdvancePayment.Rows(I).Item("discountrs") + dtAdvancePayment.Rows(I).Item("DisForNet")
            ' The taxable amount goes in as rate and MRP with quantity 1; the per-tax breakdown is
            ' read back from strNewData.
            dblAddAmount = dorlelioCalTaxAmt(asCon, dtAdvancePayment.Rows(I).Item("taxper"), dtAdvancePayment.Rows(I).Item("quantity"), dtAdvancePayment.Rows(I).Item("rate"), dtAdvancePayment.Rows(I).Item("mrp"), dtAdvancePayment.Rows(I).Item("freequantity"), dtAdvancePayment.Rows(I).Item("discountper"), 0, 0, 0, dblStateAdvanceTaxAmt, strNewData,
           dtTaxPlan, dtTaxPlanStructure, "DORLELIO", 0, Nothing)
            dblSateAmount = 0
            dblGstPer = 0
            ' strNewData holds one entry per tax, separated by "|DORLELIO|", with fields separated
            ' by ";". Field 1 is the amount taxed, field 2 is the tax, and field 5 is the tax
            ' type.
            If strNewData <> "" Then
                arr1 = Split(strNewData, "|DORLELIO|")
                For I1 As Integer = 0 To arr1.Length - 1
                    strTax = Split(arr1(I1), ";")
                    strPartyname = ""
                    ' Field 3 is looked up in the party list, and field 0 seeds dblGstPer from the
                    ' first entry whose value is not 0.
                    strPartyname = asFilterParty(dtParty, Val(strTax(3)))

                    dblSateAmount = dblSateAmount + Val(strTax(1))
                    If dblGstPer = 0 Then
                        dblGstPer = Val(strTax(0))
                    End If

                    ' Val turns an empty type into 0, so the empty case is tested on its own and
                    ' kept out of the type 0 branch; its column 1 placeholder is later replaced by
                    ' the supply type.
                    If strTax(5) = "" Then
                        dtMain.Rows(intLineNo).Item(1) = "0.00"
                    End If
                    ' Type 0 adds to gross and to the state/UT column; dblTotalState resets per
                    ' group while dblStateTaxAdvanceAmount keeps the grand total.
                    If Val(strTax(5)) = 0 And strTax(5) <> "" Then
                        dblGrossAmount = dblGrossAmount + Val(strTax(1))
                        dtMain.Rows(intLineNo).Item(2) = Format(dblGrossAmount, "#######0.00")
                        dblTotalState = dblTotalState + Val(strTax(2))
                        dblStateTaxAdvanceAmount = dblStateTaxAdvanceAmount + Val(strTax(2))
                        dtMain.Rows(intLineNo).Item(6) = Format(dblTotalState, "#######0.00")


                    ElseIf Val(strTax(5)) = 1 Then
                        ' Type 1 sets gross to this entry's taxable amount instead of adding to
                        ' it, and accumulates integrated tax.
                        dtMain.Rows(intLineNo).Item(2) = Format(Val(strTax(1)), "#######0.00")
                        dblTotalIntegrated = dblTotalIntegrated + Val(strTax(2))
                        dblIntegratedtaxAdvanceAmount = dblIntegratedtaxAdvanceAmount + Val(strTax(2))
                        dtMain.Rows(intLineNo).Item(4) = Format(dblTotalIntegrated, "#######0.00")
                    ElseIf Val(strTax(5)) = 2 Then
                        dblGrossAmount = dblGrossAmount + Val(strTax(1))
                        dtMain.Rows(intLineNo).Item(2) = Format(dblGrossAmount, "#######0.00")
                        dblTotalCentral = dblTotalCentral + Val(strTax(2))
                        dblCentralTaxAdvanceAmount = dblCentralTaxAdvanceAmount + Val(strTax(2))
                        dtMain.Rows(intLineNo).Item(5) = Format(dblTotalCentral, "#######0.00")

                    End If
                    ' Cess, type 4, sits outside the chain above, so it is tested for every entry
                    ' with a non-empty type.
                    If strTax(5) <> "" Then
                        If Val(strTax(5)) = 4 Then
                            dblTotalCees = dblTotalCees + Val(strTax(2))
                            dtMain.Rows(intLineNo).Item(7) = Format(dblTotalCees, "#######0.00")
                            dblTotalCees1 = dblTotalCees1 + Val(strTax(2))
                        End If
                    End If

                Next
            End If
            ' Every group row is marked Add in the action column.
            dtMain.Rows(intLineNo).Item(8) = "Add"
        Next
        ' Row 1 receives the grand totals across all groups, beneath the total captions in row 0.
        dtMain.Rows(1).Item(3) = Format(dblTotalAdvanceAmount, "#######0.00")
        dtMain.Rows(1).Item(4) = Format(dblIntegratedtaxAdvanceAmount, "#######0.00")
        dtMain.Rows(1).Item(5) = Format(dblCentralTaxAdvanceAmount, "#######0.00")
        dtMain.Rows(1).Item(6) = Format(dblStateTaxAdvanceAmount, "#######0.00")
        dtMain.Rows(1).Item(7) = Format(dblTotalCees1, "#######0.00")
        ' dtmain2 gets ten columns; only the first nine are filled from dtMain, and A1 and A8 also
        ' receive the supply type.
        If flag = True Then
            dtmain2.Columns.Add(New DataColumn("Summary For Advance Paid (11B)", GetType(Object)))
            dtmain2.Columns.Add(New DataColumn("A1", GetType(Object)))
            dtmain2.Columns.Add(New DataColumn("A2", GetType(Object)))
            dtmain2.Columns.Add(New DataColumn("A3", GetType(Object)))
            dtmain2.Columns.Add(New DataColumn("A4", GetType(Object)))
            dtmain2.Columns.Add(New DataColumn("A5", GetType(Object)))
            dtmain2.Columns.Add(New DataColumn("A6", GetType(Object)))
            dtmain2.Columns.Add(New DataColumn("A7", GetType(Object)))
            dtmain2.Columns.Add(New DataColumn("A8", GetType(Object)))
            dtmain2.Columns.Add(New DataColumn("A9", GetType(Object)))
        End If
        ' Runs whether or not flag is True; with a freshly cleared dtmain2 these become rows 0 to
        ' 2, so the indices in the copy loop line up with dtMain.
        For J = 0 To 2
            DrMain = dtmain2.NewRow
            dtmain2.Rows.Add(DrMain)
        Next

        ' Row 0 carries total captions, row 1 stays blank for the totals and row 2 carries column
        ' captions; here column 8 is captioned Supply Type instead of an action.
        For J = 0 To 2
            If J = 2 Then
                dtmain2.Rows(J).Item(0) = "Place Of Supply"
                dtmain2.Rows(J).Item(1) = "Supply Type"
                dtmain2.Rows(J).Item(2) = "Rate"
                dtmain2.Rows(J).Item(3) = "Gross Advance Received"
                dtmain2.Rows(J).Item(4) = "Integrated Tax"
                dtmain2.Rows(J).Item(5) = "Central Tax"
                dtmain2.Rows(J).Item(6) = "State/UT Tax"
                dtmain2.Rows(J).Item(7) = "Cess Amount"
                dtmain2.Rows(J).Item(8) = "Supply Type"
            Else
                If J = 0 Then
                    dtmain2.Rows(J).Item(0) = ""
                    dtmain2.Rows(J).Item(1) = ""
                    dtmain2.Rows(J).Item(2) = ""
                    dtmain2.Rows(J).Item(3) = "Total Advance Paid"
                    dtmain2.Rows(J).Item(4) = "Total Integrated Tax Paid"
                    dtmain2.Rows(J).Item(5) = "Total Central Tax Paid"
                    dtmain2.Rows(J).Item(6) = "Total State/UT Tax Paid"
                    dtmain2.Rows(J).Item(7) = "Total Cess"
                    dtmain2.Rows(J).Item(8) = ""
                Else
                    dtmain2.Rows(J).Item(0) = ""
                    dtmain2.Rows(J).Item(1) = ""
                    dtmain2.Rows(J).Item(2) = ""
                    dtmain2.Rows(J).Item(3) = ""
                    dtmain2.Rows(J).Item(4) = ""
                    dtmain2.Rows(J).Item(5) = ""
                    dtmain2.Rows(J).Item(6) = ""
                    dtmain2.Rows(J).Item(7) = ""
                    dtmain2.Rows(J).Item(8) = ""
                End If
            End If
        Next

        ' Copies row 1 and every group row into dtmain2, adding a row per group so the indices
        ' stay equal; rows 0 and 2 keep dtmain2's own captions.
        For I = 0 To dtMain.Rows.Count - 1
            If I > 2 Then
                DrMain = dtmain2.NewRow
                dtmain2.Rows.Add(DrMain)
            End If
            For J = 0 To dtMain.Columns.Count - 1
                If I = 1 Or I > 2 Then
                    dtmain2.Rows(I).Item(J) = dtMain.Rows(I).Item(J)
                End If
                ' This runs once per column. The supply type is set during the column 0 pass, so
                ' the later copy of column 1 already carries it, and after column 8's Add is
                ' copied into A8 the same pass overwrites A8 with the supply type.
                If I > 2 Then
                    ArrAdvInvno = Split(dtMain.Rows(I).Item(0).ToString, "-")
                    ' The state code before the hyphen is compared with the company's own code: a
                    ' match gives Intra State, a mismatch Inter State.
                    If ArrAdvInvno(0) <> dtcompany.Rows(0).Item("STATECODE") Then
                        dtmain2.Rows(I).Item("A1") = "Inter State"
                        dtmain2.Rows(I).Item("A8") = "Inter State"
                        dtMain.Rows(I).Item(1) = "Inter State"
                    ElseIf ArrAdvInvno(0) = dtcompany.Rows(0).Item("STATECODE") Then
                        dtmain2.Rows(I).Item("A1") = "Intra State"
                        dtmain2.Rows(I).Item("A8") = "Intra State"
                        dtMain.Rows(I).Item(1) = "Intra State"
                    End If
                End If
            Next
        Next

    End Sub
    ''' <summary>
    ''' Creates the nine columns of the summary table. Only the first gets a real name; the other
    ''' eight are added with an empty name, which the DataTable replaces with default names such as
    ''' Column1, so the empty names do not clash.
    ''' </summary>
    Private Sub MR_CreateColumnATADJGSTR4(ByVal dtAdv As DataTable)
        On Error Resume Next
        dtAdv.Columns.Add(New DataColumn("Summary For Advance Adjusted (11B) ", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
    End Sub

End Module
