' Builds the GSTR-1 summary of advances received (11B) as a DataTable and binds it to a
' DataGridView, with a second entry point that lays out an adjusted-advance table in the same grid
' shape. Each public entry opens a connection and reads the company row. It then adds the columns,
' adds three fixed rows (total labels, a blank totals row, column headings) and lets a preparer
' append the data rows from index 3. The preparer passes data through the temp table in two
' stages: it first stores tax-plan rates, then the adjusted amount of each advance receipt, and
' its final query joins both back. The period comes from the module-level cdt1 and cdt2. The HSN
' column and row builders use the same columns-then-three-rows pattern.
Imports System.Data.OleDb

Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' Adds ten columns for an HSN summary layout: one titled column and nine with empty names.
    ''' When a column with an empty name is added, DataColumnCollection gives it a generated default
    ''' name, so the repeated "" does not clash. The row builder below writes to indexes 0–9 and so
    ''' needs exactly this many columns.
    ''' </summary>
    Private Sub MR_CreateColumnForAdvanceDetailsGSTR77_Vr1_5(ByVal dtAdv As DataTable)
        On Error Resume Next
        dtAdv.Columns.Add(New DataColumn("Summary For HSN(12)", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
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
    ''' Adds the three fixed HSN rows. Row 0 holds the labels for the totals, row 1 is left blank to
    ''' receive the totals, and row 2 holds the column headings. The rows are created first and then
    ''' filled by index, so the table must already have at least ten columns.
    ''' </summary>
    Private Sub MR_CreateColumnForAdvanceDetailsGSTR7_Vr1_5(ByVal dtAdv As DataTable)
        On Error Resume Next
        Dim rowTemp As DataRow
        Dim i As Integer
        For i = 0 To 2
            rowTemp = dtAdv.NewRow
            dtAdv.Rows.Add(rowTemp)
        Next
        For i = 0 To 2
            If i = 2 Then
                dtAdv.Rows(i).Item(0) = "HSN"
                dtAdv.Rows(i).Item(1) = "Description"
                dtAdv.Rows(i).Item(2) = "UQC"
                dtAdv.Rows(i).Item(3) = "Total Quantity"
                dtAdv.Rows(i).Item(4) = "Total Value"
                dtAdv.Rows(i).Item(5) = "Taxable Value"
                dtAdv.Rows(i).Item(6) = "Integrated Tax Amount"
                dtAdv.Rows(i).Item(7) = "Central Tax Amount"
                dtAdv.Rows(i).Item(8) = "State/UT Tax Amount"
                dtAdv.Rows(i).Item(9) = "Cess Amount"
            ElseIf i = 0 Then
                dtAdv.Rows(i).Item(0) = "No. of HSN"
                dtAdv.Rows(i).Item(1) = ""
                dtAdv.Rows(i).Item(2) = ""
                dtAdv.Rows(i).Item(3) = ""
                dtAdv.Rows(i).Item(4) = "Total Value"
                dtAdv.Rows(i).Item(5) = "Total Taxable Value"
                dtAdv.Rows(i).Item(6) = "Total Integrated Tax"
                dtAdv.Rows(i).Item(7) = "Total Central Tax"
                dtAdv.Rows(i).Item(8) = "Total State/UT Tax"
                dtAdv.Rows(i).Item(9) = "Total Cess"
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
                dtAdv.Rows(i).Item(9) = ""
            End If

        Next
        rowTemp = Nothing
    End Sub

    ''' <summary>
    ''' Entry point for the advance-received grid. The order matters: columns come before the header
    ''' rows, the header rows come before the data rows the preparer appends from index 3, and the
    ''' grid is bound only after the table is filled. Under On Error Resume Next a failing statement
    ''' is skipped and the next one runs. For example, an empty company table makes Rows(0) throw,
    ''' so the preparer call is skipped and the grid shows only the three header rows.
    ''' </summary>
    Public Sub MR_GST5_Vr1_5(ByVal dg As DataGridView, Optional ByVal mrflag As Boolean = False)
        On Error Resume Next
        Dim dtMain As New DataTable
        Dim dtSale As New DataTable
        Dim dtAdv As New DataTable
        Dim dtCompany As New DataTable
        Dim asCon As OleDbConnection
        asCon = New OleDbConnection
        pmsOpenConnection(asCon)
        dtMain = New DataTable
        dtSale = New DataTable
        dtAdv = New DataTable
        dtCompany = New DataTable
        dtCompany.Rows.Clear()
        dtCompany.Columns.Clear()
        ' Only row 0 of the company table is read; it supplies yearfrom and yearto to the
        ' preparer.
        dtCompany = pmsFillTable("Select * from company", asCon)
        Dim dtAdvSum As DataTable
        dtAdvSum = New DataTable
        dtAdvSum.Clear()
        dtAdvSum.Columns.Clear()
        dtAdvSum = New DataTable
        dtAdvSum.TableName = "ADV TAX"
        pmsLoadGrossGSTR1(asCon)
        MR_CreateColumnForAdvanceDetailsGSTR55_Vr1_5(dtAdvSum)
        MR_CreateColumnForAdvanceDetailsGSTR5_Vr1_5(dtAdvSum)
        MR_PrepairDataTableWithqueryGSTR5_Vr1_5(dtAdvSum, dtCompany.Rows(0)("yearfrom"), dtCompany.Rows(0)("yearto"), asCon)
        ' DataSource is cleared first because a bound DataGridView does not allow Rows.Clear.
        ' Rebinding then regenerates the grid columns from dtAdvSum's five columns.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        dg.DataSource = dtAdvSum
        ' The header texts of columns 1–4 are blanked because row 2 of the data carries the real
        ' headings. Row 2 is made 30 pixels high, and column 1 wraps, so "Applicable % of Tax
        ' Rate" fits in the 70-pixel column. All of these indexes assume the five-column,
        ' three-header-row layout.
        If mrflag = True Then
            dg.Columns(1).HeaderText = ""
            dg.Columns(2).HeaderText = ""
            dg.Columns(3).HeaderText = ""
            dg.Columns(4).HeaderText = ""
            dg.Columns(0).Width = 140
            dg.Columns(1).Width = 70
            dg.Columns(2).Width = 50
            dg.Columns(3).Width = 150
            dg.Columns(4).Width = 90
            dg.Columns(1).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(2).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            dg.Columns(3).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            dg.Columns(4).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            dg.Columns(0).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(1).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(2).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(3).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(4).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(0).Cells(3).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(0).Cells(4).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(1).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(2).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(3).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(4).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(1).Style.WrapMode = DataGridViewTriState.True
            dg.Rows(2).Height = 30
        End If
        ' The preparer reopens this same connection object, so this single Close covers both uses.
        asCon.Close()
    End Sub
    ''' <summary>
    ''' Fills dtMain with one row per place-of-supply and tax-rate group of advances received in the
    ''' period that are not fully adjusted. It then writes the grand totals into row 1. The query
    ''' window comes from cdt1 and cdt2, not from FromDate and ToDate.
    ''' </summary>
    Private Sub MR_PrepairDataTableWithqueryGSTR5_Vr1_5(ByVal dtMain As DataTable, ByVal FromDate As Date, ByVal ToDate As Date, ByVal asCon As OleDbConnection)
        On Error Resume Next
        Dim dtSale As DataTable
        Dim dtAdv As DataTable
        Dim dtPartyD As DataTable
        Dim dtAdvVsale As DataTable
        dtSale = New DataTable
        dtAdv = New DataTable
        dtPartyD = New DataTable
        dtAdvVsale = New DataTable
        Dim row As DataRow
        Dim stTax1 As Double
        Dim stTax2 As Double
        Dim stTax3 As Double
        Dim stTax4 As Double
        Dim stTax5 As Double
        Dim stTax6 As Double
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim jj As Integer
        Dim m As Integer
        Dim sqtr As String
        Dim sq As String
        Dim sv As String
        Dim strText As String
        Dim str1 As String
        Dim strAdvance, strCash2 As String
        Dim scon As String
        Dim dt1 As String
        Dim dt2 As String
        Dim x, y As Integer
        Dim pdt1 As String
        Dim pdt2 As String
        Dim codn, StateInventory As String
        Dim s As String
        Dim a As String
        Dim stbal1 As Double
        Dim stbal2 As Double
        Dim stbal3 As Double
        Dim stbal4 As Double
        Dim stbal5 As Double
        Dim stbal6 As Double
        Dim stbal7 As Double

        Dim dt As DateTime
        Dim sFromDate, srToDate As String
        Dim stbal9 As Double
        Dim idno As Integer
        Dim qty6, val4, val6 As Double
        Dim dtTax, dtTax1, dtTax2, dtParty, dtPRODH As DataTable
        Dim dtTaxPlan, dtTaxPlanStructure, dtAdd, dtAdd1 As DataTable
        Dim dtFinalAdvvSale As DataTable
        Dim pmsaleIGSTRate(2, 0), strError As String
        Dim totalIntegratedTaxAmount, totalCentralTax, totalUTTax, totalCessAmount, totalTaxableAmount, totalTotalValue As Double
        Dim totalQuantity As Double
        Dim dtCref As DataTable
        Dim dtCompany As DataTable
        Dim dtRet As DataTable

        dtTaxPlan = New DataTable
        dtTaxPlanStructure = New DataTable
        dtParty = New DataTable
        dtCompany = New DataTable
        ' The tax plan and structure tables are passed to pmsCalTaxAmt, and Party to
        ' asFilterParty.
        dtTaxPlan = pmsFillTable("Select * from taxplan", asCon)
        dtTaxPlanStructure = pmsFillTable("select * from taxplanstructure", asCon)
        dtParty = pmsFillTable("select * from Party", asCon)
        dtCompany = pmsFillTable("select * from Company", asCon)


        Dim strFinal As String
        strFinal = ""
        ' The escaped slashes keep a literal "/" whatever the culture's date separator is, giving
        ' the month-first text used inside the #...# date literals below.
        pdt1 = Format(cdt1, "MM\/dd\/yyyy")
        pdt2 = Format(cdt2, "MM\/dd\/yyyy")
        FromDate = P_Dt1
        ToDate = P_Dt2
        Dim strMonth As String
        Dim strYear As String
        Dim dtTemp As DataTable
        Dim dtTemp2 As DataTable
        Dim dtTaxTemp As DataTable
        Dim dtTaxTemp1 As DataTable
        dtTemp = New DataTable
        dtTemp2 = New DataTable
        dtTaxTemp = New DataTable
        dtTaxTemp1 = New DataTable
        ' Temp is emptied first because both stages insert into it and the sale query joins every
        ' row it holds. The result of pmsFillTable is discarded and replaced right after.
        a = "delete * from temp"
        dtTemp2 = pmsFillTable(a, asCon)
        ' Two rate lists are combined with UNION ALL. Plans without a GSTTYPE 1 structure row keep
        ' their full percent. Plans that have one store percent/2, so a plan at 18 is stored as 9.
        ' Zero-percent plans are excluded. Each resulting row becomes a temp row of (tax name,
        ' rate, gst type).
        a = "select distinct taxname,percent as per1,taxplanstructure.gsttype from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where account not in (select AccountNo from taxplanstructure where GSTTYPE=1) and gsttype<>0 and percent > 0 "
        s = "select distinct taxname,percent/2 as per1,taxplanstructure.gsttype  from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where account in (select AccountNo from taxplanstructure where GSTTYPE=1) and percent > 0 order by per1,taxname"

        dtTemp2 = pmsFillTable(a & " union all " & s, asCon)
        pmsOpenConnection(asCon) ' pmsLoadGrossGSTR1 closed it; the commands below need it open
        For i = 0 To dtTemp2.Rows.Count - 1
            a = "insert into temp(dstring,ddouble,dinteger) values (?,?,?)"
            Dim cmdTemp As New OleDbCommand(a, asCon)
            cmdTemp.Parameters.AddWithValue("@dstring", dtTemp2.Rows(i).Item(0).ToString)
            cmdTemp.Parameters.AddWithValue("@ddouble", dtTemp2.Rows(i).Item(1))
            cmdTemp.Parameters.AddWithValue("@dinteger", dtTemp2.Rows(i).Item(2))
            cmdTemp.ExecuteNonQuery()
            cmdTemp.Dispose()
        Next
        dtTemp2.Dispose()
        dtTemp.Dispose()
        '############ this query for fetch data for 11B ###################################

        s = ""
        str1 = ""
        strAdvance = ""
        ' dt is the first day of cdt1's month; for example, cdt1 in mid-August gives 1 August.
        ' Adjustments are counted from dt up to cdt2.
        strMonth = Month(cdt1)
        strYear = Year(cdt1)
        dt = Format(CDate("01/" & LTrim(RTrim(Str(strMonth))) & "/" & LTrim(RTrim(Str(strYear)))), "dd/MM/yyyy")
        ' Type-11 adjust rows link a sale invoice (fromno) to an advance receipt (tono). They
        ' count only when both the receipt date and the invoice date fall in the window.
        a = "select  tono,sum(adjustvalue.amount) as amt from adjustvalue left join sale on (adjustvalue.fromno=sale.invno and adjustvalue.type=11) where adjustvalue.tono in (select mno from [money] where isAdvancePayment=1 and [money].mdate between #" & Format(dt, "MM\/dd\/yyyy") & "# and #" & pdt2 & "# ) and sale.invdate between #" & Format(dt, "MM\/dd\/yyyy") & "# and #" & pdt2 & "# group by tono"
        ' For type-15 rows the advance receipt is fromno, so it is aliased to tono to line up with
        ' the type-11 part.
        s = "select  fromno as tono,sum(adjustvalue.amount) as amt from adjustvalue left join sale on (adjustvalue.tono = sale.invno and adjustvalue.type=15) where adjustvalue.type=15 and adjustvalue.fromno in (select mno from [money] where isAdvancePayment=1 and [money].mdate between #" & Format(dt, "MM\/dd\/yyyy") & "# and #" & pdt2 & "# )  group by fromno"
        ' Adds a zero row for every advance receipt found in neither list, so each receipt gets a
        ' temp row. The sale query's filter on tmp1.ddouble1 would otherwise drop receipts that
        ' have no adjustments.
        str1 = "select mno as tono, 0 as amt from [money]  where [money].mno not in (select distinct tono from (" & a & " union " & s & ")) and [money].isadvancepayment=1 "
        ' Sums the parts per receipt; for example, 3000 via type 11 plus 2000 via type 15 gives
        ' 5000.
        a = "select tono,sum(amt) as amt from (" & a & " union all " & s & " union all " & str1 & ") group by tono"
        dtTaxTemp = pmsFillTable(a, asCon)
        Dim dtPMTaxPer, dtTaxPerSameState, dtPMSameTaxPer, dtSSGST, dtSSGSTSameState, dtCSGST As DataTable
        Dim dtCSGSTSameState, dtIGST, dtIGSTSameState, dtADVIGST, dtAGST, dtOUTWARD As DataTable
        Dim dtBTOC, dtshowDetail, dtITC, dtTemp1 As DataTable
        Dim intRetRow, intRetSameState, intOutRow, intITCRow, intB2BCRRow, intB2BURRow, intMsc, intNilRow As Integer
        Dim strAVMS, strQuery, strHSNQuery, strHsn, strErr As String
        Dim strsale, straop, strinvq, strupdationQuery, straopd, strsaled, ssql As String


        Dim AD11B As String
        ' The adjusted amounts go into dstring1 and ddouble1, apart from the rate columns. This
        ' lets the sale query join temp twice: once by tax plan name and once, as tmp1, by receipt
        ' number.
        For i = 0 To dtTaxTemp.Rows.Count - 1
            a = "insert into temp(dstring1,ddouble1) values (?,?)"
            Dim cmdTemp As New OleDbCommand(a, asCon)
            cmdTemp.Parameters.AddWithValue("@dstring1", dtTaxTemp.Rows(i).Item(0).ToString)
            cmdTemp.Parameters.AddWithValue("@ddouble1", dtTaxTemp.Rows(i).Item(1))
            cmdTemp.ExecuteNonQuery()
            cmdTemp.Dispose()
        Next

        Dim dtsaleinv As DataTable

        ' Returns one row per credited advance receipt in cdt1..cdt2 whose AdvanceAmount exceeds
        ' its adjusted amount. An advance of 10000 adjusted by 10000 is dropped, while one
        ' adjusted by 4000 is kept. Quantity 1, rate and MRP equal to AdvanceTaxOnAmount, and zero
        ' discounts give the row the shape of a sale line for pmsCalTaxAmt. Rows whose temp gst
        ' type is 4 are excluded.
        strsale = "SELECT  [money].mno as invno ,  [money].mdate as invdate  ,  moneydetail.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, [money].AdvanceAmount, [money].ProductCode as ProductCode,  product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory,1 AS QUANTITY,  0 as freequantity, [money].TaxPlanAdvance as taxper,  [money].AdvanceTaxAmount as tax,[money].AdvanceTaxOnAmount ,[money].AdvanceTaxOnAmount AS RATE,[money].AdvanceTaxOnAmount AS MRP,   '' as orderno, Null as orderdate, 0 as discountper, 0 as discountrs, 0 as DisForNet,0 as StateType ,temp.ddouble, temp.dinteger FROM ((((([money] LEFT JOIN moneydetail ON [money].mno = moneydetail.mno) LEFT JOIN product ON [money].ProductCode = product.pno1)  LEFT JOIN party ON moneydetail.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON  [money].TaxPlanAdvance = temp.dstring) LEFT JOIN temp as tmp1 ON [money].mno = tmp1.dstring1  where [money].isAdvancePayment=1 and moneydetail.acctype='Cr' and [money].AdvanceAmount > tmp1.ddouble1 and  [money].mdate between #" & pdt1 & "# and #" & pdt2 & "# and temp.dinteger <> 4 "
        ' Sorting by state and then rate keeps each group's rows adjacent. Both loops below rely
        ' on this: they start a new group whenever the state-name-plus-rate key differs from the
        ' previous row's key.
        dtSale = pmsFillTable(strsale & " ORDER by StateMaster.STATECODE,StateMaster.StateName,temp.ddouble,TaxPlanAdvance", asCon)
        sqtr = ""
        strupdationQuery = ""
        sq = ""
        sv = ""
        strAdvance = ""
        strCash2 = ""
        x = 0
        m = 0
        y = 0
        stbal1 = 0
        stbal7 = 0
        stbal3 = 0
        stbal2 = 0
        totalTaxableAmount = 0
        totalTotalValue = 0
        totalIntegratedTaxAmount = 0
        stbal4 = 0

        ' The first pass only appends one empty row per group after the three header rows, so the
        ' second pass can write by index. strCash2 starts empty, so the first sale row always
        ' opens a group, and the key comparison ignores case.
        For i = 0 To dtSale.Rows.Count - 1
            strAdvance = dtSale.Rows(i)("StateName").ToString & " " & dtSale.Rows(i)("ddouble")
            If UCase(strAdvance) <> UCase(strCash2) Then
                row = dtMain.NewRow
                dtMain.Rows.Add(row)
            End If
            strCash2 = dtSale.Rows(i)("StateName").ToString & " " & dtSale.Rows(i)("ddouble")
        Next
        strAdvance = ""
        strCash2 = ""
        ' j starts at 2, so the first group change moves it to 3, the first row after the headers.
        ' Both passes must use the same key, or j runs past the rows that were added.
        j = 2
        For i = 0 To dtSale.Rows.Count - 1
            strAdvance = dtSale.Rows(i)("StateName").ToString & " " & dtSale.Rows(i)("ddouble")
            If UCase(strAdvance) <> UCase(strCash2) Then
                ' The per-group running totals reset here. totalTaxableAmount and stbal7 are not
                ' reset because they feed the grand totals in row 1.
                j = j + 1
                stbal4 = 0
                totalIntegratedTaxAmount = 0
                totalTotalValue = 0
            End If
            strCash2 = dtSale.Rows(i)("StateName").ToString & " " & dtSale.Rows(i)("ddouble")
            ' stbal2 is reset for each sale row, so the group's Rate cell ends with the value from
            ' its last row.
            stbal2 = 0
            ' The place of supply is written as "code-name" only when both parts are non-null;
            ' otherwise the cell keeps its earlier content.
            If Not IsDBNull(dtSale.Rows(i)("StateCode")) And Not IsDBNull(dtSale.Rows(i)("StateName")) Then dtMain.Rows(j)(0) = dtSale.Rows(i)("StateCode") & "-" & dtSale.Rows(i)("StateName")
            ' Column 3 is rewritten on every row with the group's running sum, so the group's last
            ' row leaves the group total. Advances of 1000 and 2500 in one group show 3500.00.
            totalTotalValue = totalTotalValue + Val(dtSale.Rows(i)("AdvanceTaxOnAmount"))
            dtMain.Rows(j)(3) = Format(totalTotalValue, "########0.00")

            totalTaxableAmount = totalTaxableAmount + Val(dtSale.Rows(i)("AdvanceTaxOnAmount"))
            strErr = ""
            Dim dTotDisc As Double = 0
            ' Both discount fields are selected as 0, so dTotDisc is always 0 here.
            dTotDisc = dtSale.Rows(i)("discountrs") + dtSale.Rows(i)("DisForNet")
            ' pmsCalTaxAmt reports the tax components through strErr, with records separated by
            ' "|PMS|" and fields by ";". Field 1 goes to the Rate column, field 2 to the cess
            ' totals, field 3 to the party lookup, field 5 is the component type, and field 6
            ' feeds the applicable percentage.
            Dim sttbl As Double = pmsCalTaxAmt(asCon, dtSale.Rows(i)("taxper"), dtSale.Rows(i)("quantity"), dtSale.Rows(i)("rate"), dtSale.Rows(i)("mrp"), dtSale.Rows(i)("freequantity"), dtSale.Rows(i)("discountper"), 0, 0, 0, dTotDisc, strErr, dtTaxPlan, dtTaxPlanStructure, "PMS", 0, Nothing)
            Dim stTaxP As Double = 0
            Dim stTaxA As Double = 0
            If strErr <> "" Then
                Dim tx() As String = Split(strErr, "|PMS|")
                For classof = 0 To tx.Length - 1
                    Dim tx2() As String = Split(tx(classof), ";")
                    Dim partyname As String = ""
                    partyname = asFilterParty(dtParty, Val(tx2(3)))
                    stTaxP = stTaxP + Val(tx2(1))
                    If stTaxA = 0 Then stTaxA = Val(tx2(0))

                    ' Shows 100 minus field 6 when field 6 is positive, so 35 gives 65.00.
                    ' Otherwise the cell is left unchanged.
                    If Val(tx2(6)) > 0 Then
                        dtMain.Rows(j)(1) = Format(100 - Val(tx2(6)), "#######0.00")
                    End If
                    ' Val("") is 0, so without the tx2(5) <> "" check below an empty type would be
                    ' summed as type 0. An empty type instead sets the rate to 0.00.
                    If tx2(5) = "" Then
                        dtMain.Rows(j)(2) = "0.00"
                    End If
                    ' Types 0, 2 and 4 add field 1 across the row's components, so two components
                    ' of 9 give 18.00. Type 1 replaces the cell with its own field 1 instead of
                    ' adding to it.
                    If (Val(tx2(5)) = 0 Or Val(tx2(5)) = 2 Or Val(tx2(5)) = 4) And tx2(5) <> "" Then
                        stbal2 = stbal2 + Val(tx2(1))
                        dtMain.Rows(j)(2) = Format(stbal2, "#######0.00")
                    ElseIf Val(tx2(5)) = 1 Then
                        dtMain.Rows(j)(2) = Format(Val(tx2(1)), "#######0.00")
                    End If


                    ' Types 3 and 4 add field 2 to the group cess in column 4 and to the overall
                    ' cess in stbal7. Type 4 therefore counts toward both the rate and the cess.
                    If tx2(5) <> "" Then
                        If Val(tx2(5)) = 4 Or Val(tx2(5)) = 3 Then
                            stbal4 = stbal4 + Val(tx2(2))
                            dtMain.Rows(j)(4) = Format(stbal4, "#######0.00")
                            stbal7 = stbal7 + Val(tx2(2))
                        End If
                    End If
                Next
            End If
        Next
        ' Row 1 sits under the "Total Advance Received" and "Total Cess" labels of row 0, so the
        ' grand totals appear beneath those labels.
        dtMain.Rows(1)(3) = Format(totalTaxableAmount, "#######0.00")
        dtMain.Rows(1)(4) = Format(stbal7, "#######0.00")

        ' The same table object that the caller binds to the grid is added to gsthsn under its
        ' name "ADV TAX". A DataTable can belong to only one DataSet, so the caller builds a fresh
        ' table on each run.
        gsthsn.Tables.Add(dtMain)
    End Sub
    ''' <summary>
    ''' Adds five columns: the title column and A1–A4. The styled grid blanks the A1–A4 headers
    ''' because row 2 of the data carries the visible headings.
    ''' </summary>
    Private Sub MR_CreateColumnForAdvanceDetailsGSTR55_Vr1_5(ByVal dtAdv As DataTable)
        On Error Resume Next
        dtAdv.Columns.Add(New DataColumn("Summary For Advance Received (11B)", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A1", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A2", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A3", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A4", GetType(Object)))

    End Sub
    ''' <summary>
    ''' Adds three fixed rows ahead of the group rows. Row 0 labels the totals in columns 3 and 4,
    ''' row 1 stays blank until the preparer writes the grand totals into it, and row 2 holds the
    ''' column headings. Group rows follow from index 3.
    ''' </summary>
    Private Sub MR_CreateColumnForAdvanceDetailsGSTR5_Vr1_5(ByVal dtAdv As DataTable)
        On Error Resume Next
        Dim rowTemp As DataRow
        Dim i As Integer
        For i = 0 To 2
            rowTemp = dtAdv.NewRow
            dtAdv.Rows.Add(rowTemp)
        Next
        For i = 0 To 2
            If i = 2 Then
                dtAdv.Rows(i).Item(0) = "Place Of Supply"
                dtAdv.Rows(i).Item(1) = "Applicable % of Tax Rate"
                dtAdv.Rows(i).Item(2) = "Rate"

                dtAdv.Rows(i).Item(3) = "Gross Advance Received"
                dtAdv.Rows(i).Item(4) = "Cess Amount"
            ElseIf i = 0 Then
                dtAdv.Rows(i).Item(0) = ""
                dtAdv.Rows(i).Item(1) = ""
                dtAdv.Rows(i).Item(2) = ""
                dtAdv.Rows(i).Item(3) = "Total Advance Received"
                dtAdv.Rows(i).Item(4) = "Total Cess"
            Else
                dtAdv.Rows(i).Item(0) = ""
                dtAdv.Rows(i).Item(1) = ""
                dtAdv.Rows(i).Item(2) = ""
                dtAdv.Rows(i).Item(3) = ""
                dtAdv.Rows(i).Item(4) = ""
            End If
        Next
        rowTemp = Nothing
    End Sub
    ''' <summary>
    ''' Follows the same flow and grid styling as MR_GST5_Vr1_5, but for the table "ADJ ADV TAX",
    ''' built by the GSTR99 and GSTR9 builders and the GSTR9 preparer. It does not call
    ''' pmsLoadGrossGSTR1 first. The mrflag styling uses the same indexes, so the table must have
    ''' the same five-column, three-header-row shape.
    ''' </summary>
    Public Sub MR_ADVANCEADJUSTED_Vr1_5(ByVal dg As DataGridView, Optional ByVal mrflag As Boolean = False)
        On Error Resume Next
        Dim dtMain As New DataTable
        Dim dtSale As New DataTable
        Dim dtAdv As New DataTable
        Dim dtCompany As New DataTable
        Dim asCon As OleDbConnection
        asCon = New OleDbConnection
        pmsOpenConnection(asCon)
        dtMain = New DataTable
        dtSale = New DataTable
        dtAdv = New DataTable
        dtCompany = New DataTable
        dtCompany.Rows.Clear()
        dtCompany.Columns.Clear()
        dtCompany = pmsFillTable("Select * from company", asCon)
        Dim dtAdvSum As DataTable
        dtAdvSum = New DataTable
        dtAdvSum.Clear()
        dtAdvSum.Columns.Clear()
        dtAdvSum = New DataTable
        dtAdvSum.TableName = "ADJ ADV TAX"
        MR_CreateColumnForAdvanceDetailsGSTR99_Vr1_5(dtAdvSum)
        MR_CreateColumnForAdvanceDetailsGSTR9_Vr1_5(dtAdvSum)
        MR_PrepairDataTableWithqueryGSTR9_Vr1_5(dtAdvSum, dtCompany.Rows(0)("yearfrom"), dtCompany.Rows(0)("yearto"), asCon)
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        dg.DataSource = dtAdvSum
        If mrflag = True Then
            dg.Columns(1).HeaderText = ""
            dg.Columns(2).HeaderText = ""
            dg.Columns(3).HeaderText = ""
            dg.Columns(4).HeaderText = ""
            dg.Columns(0).Width = 140
            dg.Columns(1).Width = 70
            dg.Columns(2).Width = 50
            dg.Columns(3).Width = 150
            dg.Columns(4).Width = 90
            dg.Columns(1).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(2).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            dg.Columns(3).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            dg.Columns(4).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            dg.Columns(0).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(1).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(2).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(3).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(4).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(0).Cells(3).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(0).Cells(4).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(1).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(2).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(3).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(4).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(1).Style.WrapMode = DataGridViewTriState.True
            dg.Rows(2).Height = 30
        End If
        asCon.Close()
    End Sub
End Module
