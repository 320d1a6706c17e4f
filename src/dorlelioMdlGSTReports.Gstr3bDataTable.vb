' Builds the two GSTR-3B summary tables from sale bills and challans and hands them back through
' retval under keys "1" and "2". It first rebuilds the temp table, which maps each tax plan name
' to a rate and a GST type. Bill and challan queries join that table to get their rate. For every
' fetched row, dorlelioCalTaxAmt returns a breakdown string, and the entries of that string are
' summed by type code. Table "1" holds one row of "|"-joined totals, taxed in column 0 and
' nil-rated in column 2. Table "2" holds one row per state and rate for out-of-state sales to
' parties with an empty faxno.
Imports System.Collections.Specialized
Partial Module dorlelioMdlGSTReports

    ''' <summary>
    ''' dtMain must arrive without columns named 3-1A to 3-1E. The function has no Return statement,
    ''' so the caller reads every result from retval. It also leaves early, with retval untouched,
    ''' when the selection form reports JK_Close.
    ''' </summary>
    Public Function MR_PrepairDataTableGSTR3B(dtMain As DataTable, FromDate As Date, ToDate As Date, prjname As String, ByRef retval As ListDictionary, asCon As OleDb.OleDbConnection, Optional useCusParty As Boolean = True)
        ' Any failing statement is skipped and execution goes on with the next one. A bad query, a
        ' missing column or an out-of-range row therefore leaves values empty or unchanged instead
        ' of stopping the report.
        On Error Resume Next
        Dim dtTemp As New DataTable
        Dim dt1 As New DataTable
        Dim dt2 As New DataTable
        Dim dt3 As New DataTable
        Dim dr As DataRow
        Dim billamount As Double = 0
        Dim TaxAmount As Double = 0
        Dim GrossAmount As Double = 0
        Dim asvrno As Double
        Dim dblDisc As Double
        Dim strTime1 As String
        Dim ftax As Integer
        Dim prvtax As Integer
        Dim strBillSQL As String
        Dim strCreditSQL As String
        Dim tstr As String
        Dim strRecSQL As String
        Dim strChallanSql As String
        Dim strNilBillSQL As String
        Dim strNilChallanSql As String
        Dim stptaxper As Integer
        Dim prvBillNo As String
        Dim prvCtype As String
        Dim curCtype As String
        Dim dis As Integer
        Dim ItmCtr As Integer
        Dim i As Integer
        Dim j As Integer
        Dim Cntr As Integer
        Dim m As Integer
        Dim tamt As Double
        Dim filtertax As String
        Dim tmpstr As String
        Dim tmpstr2 As String
        Dim mflt As String
        Dim issplfiltr As Boolean
        Dim asNointax As Integer
        Dim asTaxB2B As Integer
        Dim dtTaxPlan As New DataTable
        Dim dtTaxPlanStructure As New DataTable
        Dim dtPartyMain As New DataTable
        Dim dtCompanyMain As New DataTable
        Dim dblLineTaxAmount As Double
        Dim dblInnerTaxAmt As Double
        Dim dblOtherTaxAmt As Double
        Dim dblSysTaxAmt As Double
        Dim align As Integer
        Dim ctr As Double
        Dim Str As String
        ' These four tables are loaded once and reused. dtTaxPlan, dtTaxPlanStructure and
        ' dtPartyMain go to every dorlelioCalTaxAmt and asFilterParty call. Only the first Company
        ' row's STATECODE is read later.
        dtTaxPlan = dorlelioFillTable("Select * from taxplan", asCon)
        dtTaxPlanStructure = dorlelioFillTable("select * from taxplanstructure", asCon)
        dtPartyMain = dorlelioFillTable("select * from Party", asCon)
        dtCompanyMain = dorlelioFillTable("select * from Company", asCon)
        Dim strTempSale As String = ""
        ' The FromDate and ToDate arguments are replaced here, so every query below uses P_Dt1 and
        ' P_Dt2 whatever the caller passed.
        FromDate = JK_ModCommonForAll.P_Dt1
        ToDate = JK_ModCommonForAll.P_Dt2
        ftax = 1
        tstr = ""
        strRecSQL = ""
        stptaxper = 0
        prvtax = 0
        strChallanSql = ""
        strBillSQL = ""
        strCreditSQL = ""

        prvBillNo = ""
        prvCtype = ""

        If useCusParty Then

            If UCase(prjname) = "TRA" Then
                Dim strVal As String = "|SL|BILL,CONSIGNMENT"
                Dim strCaption As String = "Select All"
                Dim FieldWidth As String = "1000"
                Dim MultiSel As String = "1"

                ' Only for "TRA" with useCusParty set is the user asked to choose. The state of
                ' grid rows 0 and 1 then picks which documents are read.
                JK_ModCusparty.JK_LoadCusparty(strVal, 1, strCaption, FieldWidth, MultiSel, 1, asCon, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)
                If JK_FrmCusparty.JK_Close = True Then Exit Function
                ' Both rows checked gives ftax 3, bills plus challans. Row 0 alone gives 1, bills
                ' only. Row 1 alone gives 2, challans only. With neither checked, ftax keeps its
                ' starting value of 1.
                If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True And JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                    ftax = 3
                Else
                    If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
                        ftax = 1
                    ElseIf JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                        ftax = 2
                    End If
                End If
                JK_FrmCusparty.Close()
            End If
        Else
            If UCase(prjname) = "TRA" Then
                ftax = 1
            End If
        End If
        Dim dtDetail, dtTemptrad, dtbilldetail As DataTable
        dtDetail = New DataTable
        dtTemptrad = New DataTable
        dtbilldetail = New DataTable
        ' temp is emptied before refilling so that a join on temp.dstring sees only the current
        ' plans.
        Str = "delete * from temp"
        dtTemptrad = dorlelioFillTable(Str, asCon)
        ' The first query takes plans whose account has no GSTTYPE 1 structure row, and skips
        ' GSTTYPE 0 rows, at their full percent. The second takes plans whose account has a
        ' GSTTYPE 1 row at half the percent. For example, an 18 percent plan of that kind is
        ' stored as 9.
        Str = "select distinct taxname,percent as per1,taxplanstructure.gsttype from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where account not in (select AccountNo from taxplanstructure where GSTTYPE=1) and gsttype<>0"
        tstr = "select distinct taxname,percent/2 as per1,taxplanstructure.gsttype  from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where account in (select AccountNo from taxplanstructure where GSTTYPE=1) order by per1,taxname"
        dtbilldetail = dorlelioFillTable(Str & " union all " & tstr, asCon)
        Dim dtTemp1 As DataTable

        dtTemp1 = New DataTable
        For i = 0 To dtbilldetail.Rows.Count - 1
            ' Each plan becomes one temp row holding the name, the rate and the type. Quotes in
            ' the name are doubled. The rate is written with the invariant culture, so 2.5 goes
            ' into the SQL as "2.5" on any locale.
            Str = "insert into temp(dstring,ddouble,dinteger) values ('" & Replace(dtbilldetail.Rows(i)(0).ToString, "'", "''") & "'," & Convert.ToString(dtbilldetail.Rows(i)(1), System.Globalization.CultureInfo.InvariantCulture) & "," & dtbilldetail.Rows(i)(2) & ")"
            dtTemp1 = dorlelioFillTable(Str, asCon)
        Next
        dtbilldetail.Dispose()
        dtTemp1.Dispose()
        If UCase(prjname) = "TRA" Then
            asNointax = 0
            ' asNointax is the gross threshold: only documents with gross strictly above it are
            ' read. With a value of 500, a bill of gross exactly 500 is left out. A missing or
            ' empty parameter leaves it at 0.
            dtTemp = dorlelioFillTable("select FieldValue1 from parameter2 where ucase(FieldName1)='TAXAMTFORGST' AND FieldValue1 IS NOT NULL", asCon)
            If dtTemp.Rows.Count > 0 Then
                If dtTemp.Rows(0)("FieldValue1").ToString <> "" Then
                    asNointax = Val(dtTemp.Rows(0)("FieldValue1").ToString)
                End If
            Else
                asNointax = 0
            End If
            dtTemp.Dispose()

            ' asTaxB2B defaults to 5 when the parameter row is absent or empty. Half of it later
            ' becomes the rate given to nil-rated documents.
            asTaxB2B = 5
            dtTemp = dorlelioFillTable("select FieldValue1 from parameter2 where ucase(FieldName1)='TAXPERCENTFORB2B' AND FieldValue1 IS NOT NULL", asCon)
            If dtTemp.Rows.Count > 0 Then
                If dtTemp.Rows(0)("FieldValue1").ToString <> "" Then
                    asTaxB2B = Val(dtTemp.Rows(0)("FieldValue1").ToString)
                End If
            Else
                asTaxB2B = 5
            End If
            dtTemp.Dispose()
            ' gtotal is TaxAmountOn when it is set and positive, otherwise the bill total. For
            ' example, TaxAmountOn 0 with a total of 1180 gives 1180. The temp join supplies
            ' ddouble and dinteger from the bill's TAXPLAN, and plans of type 4 are excluded.
            strBillSQL = "SELECT distinct 'S' as doctype,sale.invno,sale.SeriesName,val(sale.invno) AS csno , sale.invdate, sale.pcode as PartyCode, party.address3 as PartyName, party.faxno as bstno, Party.STATECODE,  StateMaster.StateName, sale.gross, sale.TotalPks AS QUANTITY, saledetail.freequantity, saledetail.repqty, sale.TAXPLAN AS TAXPER, saledetail.tax, " & _
                    " saledetail.discountper, saledetail.discountrs, 0 AS DisForNet, 0 as rate, 0 as mrp,iif((isnull(sale.TaxAmountOn)=false and sale.TaxAmountOn>0),sale.TaxAmountOn,sale.total) as gtotal, temp.ddouble , temp.dinteger" & _
                    " FROM (((((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN chalan ON saledetail.cnno = chalan.cno)left join chalandetail on chalan.cno=chalandetail.cno) " & _
                    " LEFT JOIN party ON sale.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON sale.TAXPLAN = temp.dstring" & _
                    " where  sale.taxper<>0 and sale.gross > " & asNointax & " and sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  and temp.dinteger <> 4 "


            ' Only challans with billno '0' are taken. Challans lack series and line detail, so
            ' those columns are filled with '' and 0 so that the shape matches the bill query for
            ' the union.
            strChallanSql = "SELECT distinct 'U' as doctype,chalan.cno as invno,'' as SeriesName,0 AS csno , chalan.cdate as invdate, chalan.ccode as PartyCode, party.address3 as PartyName, party.faxno as bstno, Party.STATECODE,  StateMaster.StateName,chalan.rtotal as gross, chalan.Pks AS QUANTITY, 0 as freequantity, 0 as repqty, chalan.TAXPLAN AS TAXPER, 0 as tax, " & _
                         " 0 as discountper, 0 as discountrs, 0 AS DisForNet, 0 as rate, 0 as mrp,chalan.gtotal, temp.ddouble , temp.dinteger FROM (((chalan LEFT JOIN chalandetail ON chalan.cno = chalandetail.cno)  " & _
                         " LEFT JOIN party ON chalan.ccode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON chalan.TAXPLAN = temp.dstring" & _
                         " where  chalan.billno='0' and chalan.taxper<>0 and chalan.rtotal > " & asNointax & " and chalan.cdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  and temp.dinteger <> 4 "
            ' ftax decides which queries run. If ftax held any value other than 1 to 3,
            ' strTempSale would stay empty.
            If ftax = 3 Then
                strTempSale = strBillSQL & " union all " & strChallanSql
            ElseIf ftax = 2 Then
                strTempSale = strChallanSql
            ElseIf ftax = 1 Then
                strTempSale = strBillSQL
            End If
            ' Ordering by date, series and number keeps the rows of one document next to each
            ' other. The first-row test in the loop below relies on that, because it compares only
            ' with the previous row.
            dtDetail = dorlelioFillTable(strTempSale & " order by  invdate,seriesname,csno, ddouble,taxper", asCon)
        End If

        tmpstr = ""
        tmpstr2 = ""
        strTime1 = ""
        prvBillNo = ""
        curCtype = ""
        prvCtype = ""
        tstr = ""
        mflt = ""
        dis = 0
        ItmCtr = 0
        Cntr = 0
        align = 0
        ctr = 0

        ' Only columns 0 and 2 of the single row below are written: the taxed totals and the
        ' nil-rated totals.
        dtMain.Columns.Add(New System.Data.DataColumn("3-1A", GetType(Object)))      'Outward taxable supplies
        dtMain.Columns.Add(New System.Data.DataColumn("3-1B", GetType(Object)))
        dtMain.Columns.Add(New System.Data.DataColumn("3-1C", GetType(Object)))
        dtMain.Columns.Add(New System.Data.DataColumn("3-1D", GetType(Object)))
        dtMain.Columns.Add(New System.Data.DataColumn("3-1E", GetType(Object)))


        dr = dtMain.NewRow
        dtMain.Rows.Add(dr)

        strTime1 = ""
        prvBillNo = ""
        curCtype = ""
        prvCtype = ""
        tstr = ""
        mflt = ""
        i = 1
        issplfiltr = False
        j = 3
        Cntr = 0
        m = 0
        dblSysTaxAmt = 0
        dblInnerTaxAmt = 0
        dblOtherTaxAmt = 0
        ctr = 0
        ' The per-line breakdown is read back from filtertax after each dorlelioCalTaxAmt call. A
        ' row that leaves it empty adds nothing to the totals.
        For Cntr = 0 To dtDetail.Rows.Count - 1
            strTime1 = dtDetail.Rows(Cntr)("InvNo")
            curCtype = dtDetail.Rows(Cntr)("doctype")
            asvrno = 0
            ' A new invoice number or a new doctype marks the first row of a document. Only that
            ' row passes gtotal to dorlelioCalTaxAmt, and every later row of the same document
            ' passes 0.
            If strTime1 <> prvBillNo Or curCtype <> prvCtype Then
                asvrno = Val(dtDetail.Rows(Cntr)("gtotal").ToString)
            End If
            prvCtype = dtDetail.Rows(Cntr)("doctype")
            prvBillNo = dtDetail.Rows(Cntr)("InvNo")
            filtertax = ""
            dblDisc = 0
            ' The rupee discount and DisForNet are added into one flat discount. Both go through
            ' txcNum before the sum.
            dblDisc = txcNum(dtDetail.Rows(Cntr)("discountrs")) + txcNum(dtDetail.Rows(Cntr)("DisForNet"))
            dblLineTaxAmount = dorlelioCalTaxAmt(asCon, dtDetail.Rows(Cntr)("taxper"), dtDetail.Rows(Cntr)("quantity"), dtDetail.Rows(Cntr)("rate"), dtDetail.Rows(Cntr)("mrp"),
                                                dtDetail.Rows(Cntr)("freequantity"), dtDetail.Rows(Cntr)("discountper"), 0, 0, 0, dblDisc, filtertax, dtTaxPlan, dtTaxPlanStructure, prjname, asvrno, Nothing)
            Dim TaxableValue As Double = 0
            Dim TaxRate As Double = 0
            tamt = 0
            If filtertax <> "" Then
                ' Entries are split by "|DORLELIO|", and each entry is a ";" list: field 0 is the
                ' rate, 1 the taxable value, 2 the tax amount, 3 the party passed to asFilterParty
                ' and 5 the type code. For example, "9;1000;90;12;0;1" adds 90 to the type 1
                ' total.
                Dim filtertax1() As String = Split(filtertax, "|DORLELIO|")
                For r As Integer = 0 To filtertax1.Length - 1
                    Dim filtertax2() As String = Split(filtertax1(r), ";")
                    Dim dblsImp As String = ""
                    dblsImp = asFilterParty(dtPartyMain, Val(filtertax2(3)))
                    TaxableValue += Val(filtertax2(1))
                    ' The line keeps the first nonzero rate among its entries. An entry whose rate
                    ' is 0 lets a later entry supply it.
                    If TaxRate = 0 Then
                        TaxRate = Val(filtertax2(0))
                    End If
                    If Val(filtertax2(5)) = 0 And filtertax2(5) <> "" Then
                        dblInnerTaxAmt += Val(filtertax2(2))
                    ElseIf Val(filtertax2(5)) = 1 Then
                        dblOtherTaxAmt += Val(filtertax2(2))
                    ElseIf Val(filtertax2(5)) = 2 Then
                        dblSysTaxAmt += Val(filtertax2(2))
                    End If
                    If filtertax2(5) <> "" Then
                        If Val(filtertax2(5)) = 4 Then
                            ' ctr is a Double, so the running sum keeps its fraction after every
                            ' addition: 0 + 90.40 gives 90.4.
                            ctr += Val(filtertax2(2))
                        End If
                    End If
                Next
            End If
            ' align accumulates the line rates, not amounts. Three lines at 9 give 27.
            align += Val(TaxRate)
        Next
        ' The totals are packed as "rate sum|type 1|type 2|type 0|type 4". For example, 27, 90, 0,
        ' 45 and 0 are stored as "27|90|0|45|0".
        dtMain.Rows(0)(0) = align & "|" & dblOtherTaxAmt & "|" & dblSysTaxAmt & "|" & dblInnerTaxAmt & "|" & ctr
        dtDetail.Clear()
        ' With the default asTaxB2B of 5 this looks for plans at 2.5 percent and takes the first
        ' name alphabetically. Nil-rated bills and challans are all worked out under that plan, or
        ' under no name when there is none, and grouped at rate 2.5.
        Str = " select distinct taxname from taxplan where percent=" & Val(asTaxB2B / 2) & " order by taxname"
        dt1 = dorlelioFillTable(Str, asCon)
        ' The plan name with its quotes doubled, ready for the SQL literals below.
        Dim nilTaxName As String = Replace(If(dt1.Rows.Count > 0, dt1.Rows(0)("taxname").ToString, ""), "'", "''")
        ' Nil-rated bills (taxper=0) do not join temp. Every row gets nilTaxName as its plan, half
        ' of asTaxB2B as ddouble and 0 as dinteger, so dorlelioCalTaxAmt prices them under that
        ' single plan.
        strNilBillSQL = "SELECT distinct  'S' as doctype,sale.invno,sale.SeriesName,val(sale.invno) AS csno , sale.invdate, sale.pcode as PartyCode, party.address3 as PartyName, party.faxno as bstno, Party.STATECODE,  StateMaster.StateName, sale.gross, sale.TotalPks AS QUANTITY, saledetail.freequantity, saledetail.repqty, '" & nilTaxName & "'  AS TAXPER, saledetail.tax, " & _
                     " saledetail.discountper, saledetail.discountrs, 0 AS DisForNet, 0 as rate, 0 as mrp,iif((isnull(sale.TaxAmountOn)=false and sale.TaxAmountOn>0),sale.TaxAmountOn,sale.total) as gtotal, " & Val(asTaxB2B / 2) & " as ddouble , 0 as dinteger" & _
                    " FROM (((((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN chalan ON saledetail.cnno = chalan.cno)left join chalandetail on chalan.cno=chalandetail.cno)  " & _
                    " LEFT JOIN party ON sale.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) " & _
                    " where  sale.taxper=0 and sale.gross > " & asNointax & " and sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#   "

        ' This query has the same shape as the taxed challan query, but with the nil plan name and
        ' the fixed rate substituted for the temp join.
        strNilChallanSql = "SELECT distinct 'U' as doctype,chalan.cno as invno,'' as SeriesName,0 AS csno , chalan.cdate as invdate, chalan.ccode as PartyCode, party.address3 as PartyName, party.faxno as bstno, Party.STATECODE,  StateMaster.StateName,chalan.rtotal as gross, chalan.Pks AS QUANTITY, 0 as freequantity, 0 as repqty, '" & nilTaxName & "'  AS TAXPER, 0 as tax, " & _
                    " 0 as discountper, 0 as discountrs, 0 AS DisForNet, 0 as rate, 0 as mrp,chalan.gtotal, " & Val(asTaxB2B / 2) & " as ddouble , 0 as dinteger" & _
                    " FROM (((chalan LEFT JOIN chalandetail ON chalan.cno = chalandetail.cno)  " & _
                    " LEFT JOIN party ON chalan.ccode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) " & _
                    " where  chalan.billno='0' and chalan.taxper=0 and chalan.rtotal > " & asNointax & " and chalan.cdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#   "
        If ftax = 3 Then
            strTempSale = strNilBillSQL & " union all " & strNilChallanSql
        ElseIf ftax = 2 Then
            strTempSale = strNilChallanSql
        ElseIf ftax = 1 Then
            strTempSale = strNilBillSQL
        End If
        ' The nil queries are combined under the same ftax choice as the taxed ones, so both parts
        ' of table "1" cover the same document kinds.
        dtDetail = dorlelioFillTable(strTempSale & " order by  invdate,seriesname,csno, ddouble,taxper", asCon)
        tmpstr = ""
        tmpstr2 = ""
        strTime1 = ""
        prvBillNo = ""
        curCtype = ""
        prvCtype = ""
        tstr = ""
        mflt = ""
        dis = 0
        ItmCtr = 0
        Cntr = 0
        align = 0
        ctr = 0
        tstr = ""
        mflt = ""
        i = 1
        j = 3
        Cntr = 0
        m = 0
        dblSysTaxAmt = 0
        dblInnerTaxAmt = 0
        dblOtherTaxAmt = 0
        ctr = 0
        ' All counters were reset just above, so this loop produces totals for nil-rated documents
        ' only, with no carry-over from the taxed pass.
        For Cntr = 0 To dtDetail.Rows.Count - 1
            strTime1 = dtDetail.Rows(Cntr)("InvNo")
            curCtype = dtDetail.Rows(Cntr)("doctype")
            asvrno = 0
            If strTime1 <> prvBillNo Or curCtype <> prvCtype Then
                asvrno = Val(dtDetail.Rows(Cntr)("gtotal").ToString)
            End If
            prvCtype = dtDetail.Rows(Cntr)("doctype")
            prvBillNo = dtDetail.Rows(Cntr)("InvNo")
            filtertax = ""
            dblDisc = 0
            dblDisc = txcNum(dtDetail.Rows(Cntr)("discountrs")) + txcNum(dtDetail.Rows(Cntr)("DisForNet"))
            dblLineTaxAmount = dorlelioCalTaxAmt(asCon, dtDetail.Rows(Cntr)("taxper"), dtDetail.Rows(Cntr)("quantity"), dtDetail.Rows(Cntr)("rate"), dtDetail.Rows(Cntr)("mrp"),
                                                dtDetail.Rows(Cntr)("freequantity"), dtDetail.Rows(Cntr)("discountper"), 0, 0, 0, dblDisc, filtertax, dtTaxPlan, dtTaxPlanStructure, prjname, asvrno, Nothing)
            Dim TaxableValue As Double = 0
            Dim TaxRate As Double = 0
            tamt = 0
            If filtertax <> "" Then
                Dim filtertax1() As String = Split(filtertax, "|DORLELIO|")
                For r As Integer = 0 To filtertax1.Length - 1
                    Dim filtertax2() As String = Split(filtertax1(r), ";")
                    Dim dblsImp As String = ""
                    dblsImp = asFilterParty(dtPartyMain, Val(filtertax2(3)))
                    TaxableValue += Val(filtertax2(1))
                    If TaxRate = 0 Then
                        TaxRate = Val(filtertax2(0))
                    End If
                    If Val(filtertax2(5)) = 0 And filtertax2(5) <> "" Then
                        dblInnerTaxAmt += Val(filtertax2(2))
                    ElseIf Val(filtertax2(5)) = 1 Then
                        dblOtherTaxAmt += Val(filtertax2(2))
                    ElseIf Val(filtertax2(5)) = 2 Then
                        dblSysTaxAmt += Val(filtertax2(2))
                    End If
                    If filtertax2(5) <> "" Then
                        If Val(filtertax2(5)) = 4 Then
                            ctr += Val(filtertax2(2))
                        End If
                    End If


                Next

            End If
            align += Val(TaxRate)
        Next
        ' Column 2 receives the nil-rated totals in the same five-part packed layout as column 0.
        dtMain.Rows(0)(2) = align & "|" & dblOtherTaxAmt & "|" & dblSysTaxAmt & "|" & dblInnerTaxAmt & "|" & ctr

        ' ListDictionary.Add rejects a key that is already present. Under On Error Resume Next
        ' that failure is passed over, so retval must not already hold "1" or "2".
        retval.Add("1", dtMain)
        ' dtMain is a ByVal parameter, so this assignment only redirects the local variable. The
        ' table stored under "1" stays the caller's original.
        dtMain = New DataTable
        dtMain.TableName = "SaleTable"

        ' The queries for table "2" take only parties whose faxno is null or empty and whose
        ' STATECODE differs from the first Company row's code. They drop the asNointax threshold
        ' that the table "1" queries used.
        strBillSQL = "SELECT distinct 'S' as doctype,sale.invno,sale.SeriesName,val(sale.invno) AS csno , sale.invdate, sale.pcode as PartyCode, party.address3 as PartyName, party.faxno as bstno, Party.STATECODE,  StateMaster.StateName, sale.gross, sale.TotalPks AS QUANTITY, saledetail.freequantity, saledetail.repqty, sale.TAXPLAN AS TAXPER, saledetail.tax, " & _
                     " saledetail.discountper, saledetail.discountrs, 0 AS DisForNet, 0 as rate, 0 as mrp,iif((isnull(sale.TaxAmountOn)=false and sale.TaxAmountOn>0),sale.TaxAmountOn,sale.total) as gtotal, temp.ddouble , temp.dinteger" & _
                     " FROM (((((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN chalan ON saledetail.cnno = chalan.cno)left join chalandetail on chalan.cno=chalandetail.cno) " & _
                     " LEFT JOIN party ON sale.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON sale.TAXPLAN = temp.dstring" & _
                     " where (party.faxno IS NULL OR  party.faxno = '') and Party.STATECODE <> '" & Replace(dtCompanyMain.Rows(0)("STATECODE").ToString, "'", "''") & "' and sale.taxper<>0  and sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  and temp.dinteger <> 4 "
        ' This nil-rated bill query has the same party and state filter, with the fixed plan name
        ' and rate.
        strNilBillSQL = "SELECT distinct  'S' as doctype,sale.invno,sale.SeriesName,val(sale.invno) AS csno , sale.invdate, sale.pcode as PartyCode, party.address3 as PartyName, party.faxno as bstno, Party.STATECODE,  StateMaster.StateName, sale.gross, sale.TotalPks AS QUANTITY, saledetail.freequantity, saledetail.repqty, '" & nilTaxName & "'  AS TAXPER, saledetail.tax, " & _
                     " saledetail.discountper, saledetail.discountrs, 0 AS DisForNet, 0 as rate, 0 as mrp,iif((isnull(sale.TaxAmountOn)=false and sale.TaxAmountOn>0),sale.TaxAmountOn,sale.total) as gtotal, " & Val(asTaxB2B / 2) & " as ddouble , 0 as dinteger" & _
                    " FROM (((((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN chalan ON saledetail.cnno = chalan.cno)left join chalandetail on chalan.cno=chalandetail.cno)  " & _
                    " LEFT JOIN party ON sale.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) " & _
                    " where (party.faxno IS NULL OR  party.faxno = '') and Party.STATECODE <> '" & Replace(dtCompanyMain.Rows(0)("STATECODE").ToString, "'", "''") & "' and sale.taxper=0  and sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#   "
        ' Taxed challans use the same party and state filter, plus billno '0'.
        strChallanSql = "SELECT distinct 'U' as doctype,chalan.cno as invno,'' as SeriesName,0 AS csno , chalan.cdate as invdate, chalan.ccode as PartyCode, party.address3 as PartyName, party.faxno as bstno, Party.STATECODE,  StateMaster.StateName,chalan.rtotal as gross, chalan.Pks AS QUANTITY, 0 as freequantity, 0 as repqty, chalan.TAXPLAN AS TAXPER, 0 as tax, " & _
                    " 0 as discountper, 0 as discountrs, 0 AS DisForNet, 0 as rate, 0 as mrp,chalan.gtotal, temp.ddouble , temp.dinteger FROM (((chalan LEFT JOIN chalandetail ON chalan.cno = chalandetail.cno)  " & _
                    " LEFT JOIN party ON chalan.ccode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON chalan.TAXPLAN = temp.dstring" & _
                    " where (party.faxno IS NULL OR  party.faxno = '') and Party.STATECODE <> '" & Replace(dtCompanyMain.Rows(0)("STATECODE").ToString, "'", "''") & "' and chalan.billno='0' and chalan.taxper<>0  and chalan.cdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  and temp.dinteger <> 4 "
        ' Nil-rated challans take the same filter with the fixed plan name and rate.
        strNilChallanSql = "SELECT distinct 'U' as doctype,chalan.cno as invno,'' as SeriesName,0 AS csno , chalan.cdate as invdate, chalan.ccode as PartyCode, party.address3 as PartyName, party.faxno as bstno, Party.STATECODE,  StateMaster.StateName,chalan.rtotal as gross, chalan.Pks AS QUANTITY, 0 as freequantity, 0 as repqty, '" & nilTaxName & "'  AS TAXPER, 0 as tax, " & _
                    " 0 as discountper, 0 as discountrs, 0 AS DisForNet, 0 as rate, 0 as mrp,chalan.gtotal, " & Val(asTaxB2B / 2) & " as ddouble , 0 as dinteger" & _
                    " FROM (((chalan LEFT JOIN chalandetail ON chalan.cno = chalandetail.cno)  " & _
                    " LEFT JOIN party ON chalan.ccode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) " & _
                    " where (party.faxno IS NULL OR  party.faxno = '') and Party.STATECODE <> '" & Replace(dtCompanyMain.Rows(0)("STATECODE").ToString, "'", "''") & "' and chalan.billno='0' and chalan.taxper=0 and chalan.cdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#   "
        ' ftax still holds the user's choice here, because it is reused as a row index only after
        ' this point.
        If ftax = 3 Then
            strTempSale = strBillSQL & " union all " & strNilBillSQL & " union all " & strChallanSql & " union all " & strNilChallanSql
        ElseIf ftax = 2 Then
            strTempSale = strChallanSql & " union all " & strNilChallanSql
        ElseIf ftax = 1 Then
            strTempSale = strBillSQL & " union all " & strNilBillSQL
        End If
        ' Sorting by state code, state name and rate puts equal "StateName rate" keys next to each
        ' other. The two passes below count one row per run of such keys.
        dtDetail = dorlelioFillTable(strTempSale & " order by party.STATECODE,StateName, ddouble,taxper", asCon)

        ' _TYPE comes first, so the state label, rate sum and taxes occupy columns 1 to 4.
        dtMain.Columns.Add(New System.Data.DataColumn("_TYPE", GetType(Object)))
        dtMain.Columns.Add(New System.Data.DataColumn("3-2A", GetType(Object)))
        dtMain.Columns.Add(New System.Data.DataColumn("3-2B", GetType(Object)))
        dtMain.Columns.Add(New System.Data.DataColumn("3-2C", GetType(Object)))
        dtMain.Columns.Add(New System.Data.DataColumn("3-2D", GetType(Object)))
        tmpstr = ""
        tmpstr2 = ""
        strTime1 = ""
        prvBillNo = ""
        curCtype = ""
        prvCtype = ""
        tstr = ""
        mflt = ""
        m = 0
        dis = 0
        ItmCtr = 0
        billamount = 0
        TaxAmount = 0
        GrossAmount = 0
        Cntr = 0
        align = 0
        ctr = 0
        ' The first pass only adds empty rows, one for each change of the case-insensitive key.
        ' For example, keys "A 9", "A 9" and "A 2.5" give two rows. The second pass must build the
        ' key the same way, or its row index will not match.
        For Cntr = 0 To dtDetail.Rows.Count - 1
            tstr = dtDetail.Rows(Cntr)("StateName").ToString & " " & dtDetail.Rows(Cntr)("ddouble")
            If UCase(tstr) <> UCase(mflt) Then
                dr = dtMain.NewRow
                dtMain.Rows.Add(dr)
            End If
            mflt = dtDetail.Rows(Cntr)("StateName").ToString & " " & dtDetail.Rows(Cntr)("ddouble")
        Next

        tstr = ""
        mflt = ""
        ' ftax starts at -1 and becomes 0 on the first key. From here on it is the index of the
        ' dtMain row being filled.
        ftax = -1
        strTime1 = ""
        prvBillNo = ""
        curCtype = ""
        prvCtype = ""
        For Cntr = 0 To dtDetail.Rows.Count - 1
            tstr = dtDetail.Rows(Cntr)("StateName").ToString & " " & dtDetail.Rows(Cntr)("ddouble")
            ' The state's rate sum, type 1 tax and type 4 tax restart at every new group. The
            ' other totals keep running across groups.
            If UCase(tstr) <> UCase(mflt) Then
                ftax = ftax + 1
                ctr = 0
                align = 0
                dblOtherTaxAmt = 0
            End If
            mflt = dtDetail.Rows(Cntr)("StateName").ToString & " " & dtDetail.Rows(Cntr)("ddouble")
            tamt = 0
            ' Column 0 (_TYPE) is always "a". Column 1 (3-2A) takes "code-name" of the state,
            ' column 2 (3-2B) the rate sum, column 3 (3-2C) the type 1 tax and column 4 (3-2D) the
            ' type 4 tax.
            dtMain.Rows(ftax)(0) = "a"
            ' The label is written only when both StateCode and StateName are non-empty. Otherwise
            ' column 1 keeps whatever an earlier row of the group stored, or stays DBNull.
            If (IsDBNull(Conversion.Str(dtDetail.Rows(Cntr)("StateCode"))) = False And dtDetail.Rows(Cntr)("StateCode").ToString <> "") And (IsDBNull(dtDetail.Rows(Cntr)("StateName")) = False And dtDetail.Rows(Cntr)("StateName").ToString <> "") Then
                dtMain.Rows(ftax)(1) = dtDetail.Rows(Cntr)("StateCode") & "-" & dtDetail.Rows(Cntr)("StateName")
            End If
            strTime1 = dtDetail.Rows(Cntr)("InvNo")
            curCtype = dtDetail.Rows(Cntr)("doctype")
            asvrno = 0
            ' For "TRA" the document total reaches dorlelioCalTaxAmt only on the first row of each
            ' bill or challan, and later rows of the same document pass 0. doctype is compared as
            ' well, so a bill and a challan with the same number count as different documents.
            If UCase(prjname) = "TRA" Then
                If strTime1 <> prvBillNo Or curCtype <> prvCtype Then
                    asvrno = Val(dtDetail.Rows(Cntr)("gtotal").ToString)                   ' billamount
                End If
            End If
            prvCtype = dtDetail.Rows(Cntr)("doctype")
            prvBillNo = dtDetail.Rows(Cntr)("InvNo")
            filtertax = ""
            dblDisc = 0

            dblDisc = txcNum(dtDetail.Rows(Cntr)("discountrs")) + txcNum(dtDetail.Rows(Cntr)("DisForNet"))
            dblLineTaxAmount = dorlelioCalTaxAmt(asCon, dtDetail.Rows(Cntr)("taxper"), dtDetail.Rows(Cntr)("quantity"), dtDetail.Rows(Cntr)("rate"), dtDetail.Rows(Cntr)("mrp"),
                                                dtDetail.Rows(Cntr)("freequantity"), dtDetail.Rows(Cntr)("discountper"), 0, 0, 0, dblDisc, filtertax, dtTaxPlan, dtTaxPlanStructure, prjname, asvrno, Nothing)
            Dim TaxableValue As Double = 0
            Dim TaxRate As Double = 0
            tamt = 0
            If filtertax <> "" Then
                Dim filtertax1() As String = Split(filtertax, "|DORLELIO|")
                For r As Integer = 0 To filtertax1.Length - 1
                    Dim filtertax2() As String = Split(filtertax1(r), ";")
                    Dim dblsImp As String = ""
                    dblsImp = asFilterParty(dtPartyMain, Val(filtertax2(3)))
                    TaxableValue += Val(filtertax2(1))
                    If TaxRate = 0 Then
                        TaxRate = Val(filtertax2(0))
                    End If
                    If Val(filtertax2(5)) = 0 And filtertax2(5) <> "" Then
                        dblInnerTaxAmt += Val(filtertax2(2))
                    ElseIf Val(filtertax2(5)) = 1 Then
                        dblOtherTaxAmt += Val(filtertax2(2))
                        ' The running type 1 total of the group is rewritten after each entry, so
                        ' the row ends with the group's full sum. 90.4 is stored as "90.40".
                        dtMain.Rows(ftax)(3) = Format(dblOtherTaxAmt, "########0.00")
                    ElseIf Val(filtertax2(5)) = 2 Then
                        dblSysTaxAmt += Val(filtertax2(2))
                    End If
                    If filtertax2(5) <> "" Then
                        If Val(filtertax2(5)) = 4 Then
                            ctr += Val(filtertax2(2))
                            ' The type 4 total of the group is kept in column 4 with two decimals
                            ' in the same way. TaxAmount sums type 4 across every group.
                            dtMain.Rows(ftax)(4) = Format(ctr, "#######0.00")
                            TaxAmount += Val(filtertax2(2))
                        End If
                    End If
                Next

            End If
            align += TaxRate
            ' Column 2 holds the group's sum of line rates with two decimals. Two lines at 9 give
            ' "18.00".
            dtMain.Rows(ftax)(2) = Format(align, "#######0.00")
            GrossAmount += Val(TaxRate)
        Next
        ' The same duplicate-key rule as for "1" applies. This table carries the name "SaleTable".
        retval.Add("2", dtMain)
    End Function


End Module
