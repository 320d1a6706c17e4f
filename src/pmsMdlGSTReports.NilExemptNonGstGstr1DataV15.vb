' Builds up to four summary rows of sales by product category (gstProdCategory 2, 3 and 4) for the
' shared period and appends them to the caller's dtMain. The four rows cover inter-state and
' intra-state sales, each to parties with and without a GSTIN. Categories 2 and 3 come straight
' from summed saledetail.netamount. Each category 4 line is instead run through
' mdlCommon.pmsCalTaxAmt, and its breakdown string is parsed for a value. When lcr or lcrall is
' set, credit-note lines loaded once at the start are subtracted per group and category with
' DataTable.Compute. Running column totals are then written into row index 1 of dtMain, and the
' table is published as "EXEMPTED" in the module-level gsthsn DataSet, so JK_ModCommonForAll's
' period must be set before the call.
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Math
Imports System.Data.OleDb
Imports Newtonsoft.Json
Imports System.Web.Script.Serialization
Imports System.Data.Common


Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' dtMain needs at least four columns, since each group row writes indexes 0 to 3. asCon is
    ''' passed to every pmsFillTable and pmsCalTaxAmt call, so all reads go through that one
    ''' connection. When both flags are set, lcrall wins and lcr is not looked at.
    ''' </summary>
    Private Sub MR_NILRATED_EXEMPTED_NONGSTREPORT_Vr1_5(ByVal dtMain As DataTable, ByVal FromDate As Date, ByVal ToDate As Date, ByVal lcr As Boolean, ByVal lcrall As Boolean, ByVal asCon As OleDbConnection)
        ' A failing step, such as a failed query or a missing row, ends the method with its
        ' message.
        On Error GoTo DataFailed
        Dim dt1 As New DataTable
        ' dt2, dt4 and dt6 are reassigned by each of the four groups: dt2 gets the category 2 sum,
        ' dt4 the category 3 sum and dt6 the category 4 lines, so only the current group's results
        ' are ever held.
        Dim dt2 As New DataTable
        Dim dt4 As New DataTable
        Dim dt3 As New DataTable
        Dim aRow As DataRow
        Dim CGSTAMT As Double
        Dim SGSTAMT As Double
        Dim IGSTAMT As Double
        Dim aCessAmount As Double
        Dim tx1 As Double, tx2 As Double, tx4 As Double, tx3 As Double, disrs As Double, bk As Double
        Dim i As Integer, r As Integer, tot As Integer
        Dim TaxAcc As Double, taxamt As Double
        ' rpt3 is the number of credit-note rows loaded. The Compute calls run only while it is
        ' above zero, so with no credit rows every xx1 stays 0 and each column shows plain sales.
        Dim rpt3 As Long = 0, str, str1 As String, xstr As String
        Dim SType, catname, ss1, ss2, ss3, ss4 As String
        Dim cessper, cessamt As Double
        Dim dtTaxPlan As DataTable = New DataTable
        Dim dtTaxPlanStr As DataTable = New DataTable
        Dim dtParty As DataTable = New DataTable
        Dim dt6 As DataTable
        Dim lsx() As String
        Dim amt As String
        Dim ag_tx As String = ""
        Dim ag_tx1 As String = ""
        Dim dtcomp As DataTable = New DataTable
        ' These lookup tables are loaded once and passed into every pmsCalTaxAmt and asFilterParty
        ' call below, so the per-line loops don't query them again.
        dtTaxPlan = mdlCommon.pmsFillTable("Select * from taxplan", asCon)
        dtTaxPlanStr = mdlCommon.pmsFillTable("select * from taxplanstructure", asCon)
        dtParty = mdlCommon.pmsFillTable("select * from Party", asCon)
        ' Every sales query and credit filter reads dtcomp.Rows(0).Item("STATECODE"). An empty
        ' Company table makes that lookup fail, which jumps to DataFailed before any row is added
        ' to dtMain.
        dtcomp = mdlCommon.pmsFillTable("select * from Company", asCon)
        ' The Date arguments are replaced here by the shared period in JK_ModCommonForAll, so the
        ' values passed in never reach the queries.
        FromDate = CDate(JK_ModCommonForAll.P_Dt1)
        ' P_Dt1 and P_Dt2 must hold values CDate can convert; otherwise the conversion fails
        ' straight into DataFailed and no query runs.
        ToDate = CDate(JK_ModCommonForAll.P_Dt2)
        ss1 = ""
        ss2 = ""
        ss3 = ""
        ss4 = ""
        i = 0
        r = 0
        ' The running column totals start at zero here, and only the four group blocks add to
        ' them.
        tx4 = 0
        tx2 = 0
        tx1 = 0
        tx3 = 0
        ' xxcol1 decides whether the current group gets a row at all, and xx1 holds the credit
        ' amount being subtracted from one column at a time.
        Dim xxcol1 As Boolean = False
        Dim xx1 As Double = 0
        Dim dtunitems As New DataTable
        Dim dtunreg As New DataTable
        Dim dtunpaytax As New DataTable
        Dim dtinput As New DataTable
        ' bk is the gross threshold for credit notes to unregistered buyers in other states. It
        ' falls back to 25000 * 10 = 250000 when the setting is missing, blank or not positive.
        str = "Select FieldValue1 as ugross from parameter2 where ucase(FieldName1)='GSTUNREGINVOICEVALUE'"
        ' FieldName1 is compared upper-cased, so the key's case in parameter2 doesn't matter. Only
        ' the first matching row is read.
        dt3 = mdlCommon.pmsFillTable(str, asCon)
        If dt3.Rows.Count > 0 Then
            If Val(dt3.Rows(0).Item("ugross")) > 0 Then
                ' The stored value is taken as read, e.g. a FieldValue1 of 300000 makes bk 300000
                ' instead of the 250000 fallback.
                bk = (dt3.Rows(0).Item("ugross"))
                dt3.Dispose()
            Else
                bk = 25000 * 10
            End If
        Else
            bk = 25000 * 10
        End If
        rpt3 = 0
        ' lcrall takes every credit note in the period, and lcr applies the registration filter
        ' below. With neither set, rpt3 stays 0, dtunitems stays empty and no credit notes are
        ' deducted from any column.
        If lcrall = True Then
            ' NetAmount includes tax: quantity times rate1, less discount, plus tax amount, e.g.
            ' 10 × 50 − 20 + 24 = 504. Jet reads #...# date literals month first, hence
            ' MM/dd/yyyy, and BETWEEN includes both end dates.
            xstr = " SELECT product.ITC AS ITC, CSNO as no1, 1 as tp, 'CREDIT' " _
                & " as DocumentType,credit.INVMODE, credit.creditno as invno, credit.creditdate as invdate, credit.pcode as PartyCode, party.pname as PartyName, " _
                & "party.bstno as GSTIN, party.STATECODE,  StateMaster.StateName, credit.gross, creditdetail.pno1 as ProductCode,  product.pname as ProductName, " _
                & "product.ProdPack as HSNCode, product.producttype,product.gstProdCategory as productcategory, creditdetail.batchno, creditdetail.quantity,  " _
                & "creditdetail.quantityfree as freequantity, creditdetail.qtyrepl as repqty, creditdetail.taxtype as taxper, creditdetail.taxamount as tax,  " _
                & "'' as orderno, Null as orderdate, creditdetail.discountper, 0 as discountrs, 0 as DisForNet, creditdetail.rate1 as rate, creditdetail.orgrate, " _
                & "creditdetail.status, creditdetail.scheme,creditdetail.rate1,creditdetail.rate2, creditdetail.mrp,0 as StateType, creditdetail.RetInvno, " _
                & "creditdetail.RetInvDate,  creditdetail.MRP, 0 as NetRate,(((creditdetail.quantity*creditdetail.rate1)-creditdetail.discount)+creditdetail.taxamount) as NetAmount,party.partytype as partytaxnature,party.pancardno,party.Aadhaarno,unit.unitname " _
                & " FROM (((((credit LEFT JOIN creditdetail ON credit.creditno = creditdetail.creditno) LEFT JOIN product ON creditdetail.pno1 = product.pno1) " _
                & " LEFT JOIN party ON credit.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN UNIT ON product.unit=unit.unitno) " _
                & "where credit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  "
            ' The LEFT JOIN from credit to creditdetail yields one row per detail line, so rpt3
            ' counts lines rather than notes. A note with no detail lines still yields one row,
            ' whose null NetAmount the later Compute sums skip.
            dtunitems = mdlCommon.pmsFillTable(xstr, asCon)
            rpt3 = dtunitems.Rows.Count
        Else
            If lcr = True Then

                ' This query also joins each credit line to the sale it returns against. A
                ' retinvno of "SALE-123" or "TOUT-123" matches sale invno "123" through its text
                ' from the sixth character on, and any retinvno also matches an equal invno. The
                ' IIF keeps an unregistered party outside the home state only when that sale's
                ' gross exceeds bk (300000 against 250000 passes, 200000 fails, no matching sale
                ' fails). Every other party is kept only with a non-empty bstno.
                xstr = " SELECT product.ITC AS ITC, credit.CSNO as no1, 1 as tp, 'CREDIT'" _
                & " as DocumentType,credit.INVMODE, credit.creditno as invno, credit.creditdate as invdate, credit.pcode as PartyCode, party.pname as PartyName, " _
                & "party.bstno as GSTIN, party.STATECODE,  StateMaster.StateName, credit.gross, creditdetail.pno1 as ProductCode,  product.pname as ProductName, " _
                & "product.ProdPack as HSNCode, product.producttype,product.gstProdCategory as productcategory, creditdetail.batchno, creditdetail.quantity,  " _
                & "creditdetail.quantityfree as freequantity, creditdetail.qtyrepl as repqty, creditdetail.taxtype as taxper, creditdetail.taxamount as tax,  " _
                & "'' as orderno, Null as orderdate, creditdetail.discountper, 0 as discountrs, 0 as DisForNet, creditdetail.rate1 as rate, creditdetail.orgrate, " _
                & "creditdetail.status, creditdetail.scheme,creditdetail.rate1,creditdetail.rate2, creditdetail.mrp,0 as StateType, creditdetail.RetInvno, " _
                & "creditdetail.RetInvDate,  creditdetail.MRP, 0 as NetRate,(((creditdetail.quantity*creditdetail.rate1)-creditdetail.discount)+creditdetail.taxamount) as NetAmount,party.partytype as partytaxnature,party.pancardno,party.Aadhaarno,unit.unitname " _
                & " FROM ((((((credit LEFT JOIN creditdetail ON credit.creditno = creditdetail.creditno) LEFT JOIN product ON creditdetail.pno1 = product.pno1) " _
                & " LEFT JOIN party ON credit.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN UNIT ON product.unit=unit.unitno) " _
                & " left join sale on (((ucase(left(creditdetail.retinvno,5))='SALE-' or ucase(left(creditdetail.retinvno,5))='TOUT-') and mid(creditdetail.retinvno,6,len(creditdetail.retinvno))=sale.invno) or creditdetail.retinvno=sale.invno)) " _
                & "where iif((party.bstno IS NULL OR  party.bstno = '') and Party.STATECODE <> '" & dtcomp.Rows(0).Item("STATECODE") & "',sale.gross >" & bk & ",party.bstno <> '') and credit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  "
                dtunitems = mdlCommon.pmsFillTable(xstr, asCon)
                rpt3 = dtunitems.Rows.Count
            End If
        End If

        ' Each group runs three queries: sums of netamount for categories 2 and 3, and the raw
        ' lines of category 4, which are valued one by one below. The home state is the first
        ' Company row's STATECODE. Registered means a non-empty bstno. A party with a null
        ' STATECODE fails both the = and <> tests and lands in no group. The WHERE tests on party
        ' and product also drop sale lines with no matching party or product, despite the LEFT
        ' JOINs.
        ss1 = "select sum(saledetail.netamount) as gross FROM ((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN product ON saledetail.pno1 = " _
                 & "product.pno1)left join party on sale.pcode=party.pcode  where Party.bstno <> '' and Party.STATECODE <> '" & dtcomp.Rows(0).Item("STATECODE") & "' and product.gstProdCategory=2 and  sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
        dt2 = mdlCommon.pmsFillTable(ss1, asCon)
        ss2 = "select sum(saledetail.netamount) as gross FROM ((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN product ON saledetail.pno1 = " _
                & "product.pno1)left join party on sale.pcode=party.pcode  where Party.bstno <> '' and Party.STATECODE <> '" & dtcomp.Rows(0).Item("STATECODE") & "' and product.gstProdCategory=3 and  sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
        dt4 = mdlCommon.pmsFillTable(ss2, asCon)
        ' Category 4 lines are fetched one by one with the fields pmsCalTaxAmt needs, since their
        ' value comes from its breakdown and not from a summed netamount.
        ss3 = "SELECT saledetail.quantity,saledetail.freequantity, saledetail.taxper,saledetail.discountper, saledetail.discountrs, saledetail.DisForNet, " _
               & "saledetail.rate, saledetail.mrp FROM ((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN product ON saledetail.pno1 = product.pno1)left join party on sale.pcode=party.pcode  where Party.bstno <> '' and Party.STATECODE <> '" & dtcomp.Rows(0).Item("STATECODE") & "' and product.gstProdCategory=4 and  sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
        dt6 = mdlCommon.pmsFillTable(ss3, asCon)
        ' A SUM over no rows still returns one row with a null gross, which becomes 0 through Val
        ' of its empty string. The group's row is added only when category 2 or 3 is positive or
        ' category 4 has at least one line.
        If Val(dt2.Rows(0).Item("Gross").ToString) > 0 Then
            xxcol1 = True
        Else
            If Val(dt4.Rows(0).Item("Gross").ToString) > 0 Then
                xxcol1 = True
            Else
                If Val(dt6.Rows.Count) > 0 Then
                    xxcol1 = True
                End If
            End If
        End If
        If Val(dt6.Rows.Count) > 0 Then
            For tot = 0 To dt6.Rows.Count - 1
                ' ag_tx is cleared before each call so that, when nothing is written into it, tx21
                ' stays 0 instead of reusing the previous line's breakdown.
                ag_tx = ""
                Dim discnet As Double = 0
                ' txcNum turns each discount field into a number before the two are added, e.g.
                ' discountrs 5 and DisForNet 2 give discnet 7. pmsCalTaxAmt receives this
                ' alongside the line's discountper.
                discnet = txcNum(dt6.Rows(tot).Item("discountrs")) + txcNum(dt6.Rows(tot).Item("DisForNet"))
                ' The line's taxper, quantity, rate, mrp, freequantity and discountper are passed
                ' as stored, together with the preloaded plan tables and the "PMS" tag. The
                ' category 4 value is read from ag_tx afterwards.
                taxamt = mdlCommon.pmsCalTaxAmt(asCon, dt6.Rows(tot).Item("taxper"), (dt6.Rows(tot).Item("quantity")), (dt6.Rows(tot).Item("rate")), (dt6.Rows(tot).Item("mrp")), (dt6.Rows(tot).Item("freequantity")), (dt6.Rows(tot).Item("discountper")), 0, 0, 0, discnet, ag_tx, dtTaxPlan, dtTaxPlanStr, "PMS", 0, Nothing)
                Dim TXBV As Double = 0
                Dim tx21 As Double = 0
                aCessAmount = 0
                ' An empty ag_tx leaves tx21 at 0, so the line adds nothing to tx2. The group row
                ' is still produced, because dt6 has lines.
                If ag_tx <> "" Then
                    ' The breakdown is split into segments on "|PMS|" and into fields on ";". Only
                    ' field 0 of the first segment where it is non-zero counts toward category 4;
                    ' later segments add nothing for that line.
                    Dim ga() As String = Split(ag_tx, "|PMS|")
                    For j3 As Integer = 0 To ga.Length - 1
                        ' Each segment needs at least four fields, because field 3 is read for
                        ' every segment. A shorter segment raises an index error that ends the
                        ' method through DataFailed.
                        lsx = Split(ga(j3), ";")
                        Dim ppName As String = ""
                        ppName = mdlCommon.asFilterParty(dtParty, Val(lsx(3)))
                        TXBV = TXBV + Val(lsx(1))
                        If tx21 = 0 Then
                            ' For example, if three segments carry 0, 150 and 80 in field 0, tx21
                            ' becomes 150: the 0 is passed over and the 80 is ignored.
                            tx21 = Val(lsx(0))
                        End If
                    Next
                End If
                ' tx2 holds the category 4 value for the current group only and is reset to 0
                ' before each following group.
                tx2 = tx2 + Val(tx21)
            Next
        End If
        If xxcol1 = True Then
            ' Column 0 gets the group label, and columns 1 to 3 get categories 2, 3 and 4, each as
            ' a string with two decimals.
            aRow = dtMain.NewRow()
            aRow(0) = "Inter-State supplies to registered persons"
            xx1 = 0
            If rpt3 > 0 Then
                ' Credit notes are split by the same category, home-state and GSTIN tests as the
                ' sales. Compute returns DBNull when no row matches, so Val of its string gives 0
                ' and nothing is subtracted.
                xx1 = Val(dtunitems.Compute("sum(netamount)", "productcategory in(2) and DocumentType='CREDIT' and statecode<>'" & dtcomp.Rows(0).Item("STATECODE") & "' and GSTIN<>''").ToString)
            End If
            ' Each column shows sales less credit notes, e.g. 12000 of category 2 sales and 1500
            ' of credits give "10500.00". The result can go below zero when credits exceed sales.
            aRow(1) = Format(Val(dt2.Rows(0).Item("Gross").ToString) - xx1, "########0.00")
            ' tx4, tx3 and tx1 carry the running totals of columns 1, 2 and 3 across all four
            ' groups. They are never reset, so every added row contributes to the totals written
            ' at the end.
            tx4 = tx4 + (Val(dt2.Rows(0).Item("Gross").ToString) - xx1)
            ' xx1 is reset before each column so that, when rpt3 is 0, the previous column's
            ' credit sum is not subtracted again.
            xx1 = 0
            If rpt3 > 0 Then
                xx1 = Val(dtunitems.Compute("sum(netamount)", "productcategory in(3) and DocumentType='CREDIT' and statecode<>'" & dtcomp.Rows(0).Item("STATECODE") & "' and GSTIN<>''").ToString)
            End If
            aRow(2) = Format(Val(dt4.Rows(0).Item("Gross").ToString) - xx1, "########0.00")
            tx3 = tx3 + (Val(dt4.Rows(0).Item("Gross").ToString) - xx1)
            xx1 = 0
            If rpt3 > 0 Then
                xx1 = Val(dtunitems.Compute("sum(netamount)", "productcategory in(4) and DocumentType='CREDIT' and statecode<>'" & dtcomp.Rows(0).Item("STATECODE") & "' and GSTIN<>''").ToString)
            End If
            ' Column 3 uses the summed breakdown values in tx2, e.g. 800 from the lines less 100
            ' of category 4 credits gives "700.00".
            aRow(3) = Format((Val(tx2) - xx1), "########0.00")
            tx1 = tx1 + (Val(tx2) - xx1)
            dtMain.Rows.Add(aRow)
        End If
        xxcol1 = False
        ' xxcol1 and tx2 are cleared so the next group starts with no carried-over flag or
        ' category 4 value.
        tx2 = 0
        ' The second group repeats the first with Party.STATECODE equal to the home state and
        ' keeps the registered test. Its category 4 loop is the same, and its credit filters use
        ' statecode= instead of <>.
        ss1 = "select sum(saledetail.netamount) as gross FROM ((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN product ON saledetail.pno1 = " _
                 & "product.pno1)left join party on sale.pcode=party.pcode  where Party.bstno <> '' and Party.STATECODE = '" & dtcomp.Rows(0).Item("STATECODE") & "' and product.gstProdCategory=2 and  sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
        dt2 = mdlCommon.pmsFillTable(ss1, asCon)
        ss2 = "select sum(saledetail.netamount) as gross FROM ((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN product ON saledetail.pno1 = " _
                & "product.pno1)left join party on sale.pcode=party.pcode  where Party.bstno <> '' and Party.STATECODE = '" & dtcomp.Rows(0).Item("STATECODE") & "' and product.gstProdCategory=3 and  sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
        dt4 = mdlCommon.pmsFillTable(ss2, asCon)
        ss3 = "SELECT saledetail.quantity,saledetail.freequantity, saledetail.taxper,saledetail.discountper, saledetail.discountrs, saledetail.DisForNet, " _
               & "saledetail.rate, saledetail.mrp FROM ((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN product ON saledetail.pno1 = product.pno1)left join party on sale.pcode=party.pcode  where Party.bstno <> '' and Party.STATECODE = '" & dtcomp.Rows(0).Item("STATECODE") & "' and product.gstProdCategory=4 and  sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
        dt6 = mdlCommon.pmsFillTable(ss3, asCon)
        If Val(dt2.Rows(0).Item("Gross").ToString) > 0 Then
            xxcol1 = True
        Else
            If Val(dt4.Rows(0).Item("Gross").ToString) > 0 Then
                xxcol1 = True
            Else
                If Val(dt6.Rows.Count) > 0 Then
                    xxcol1 = True
                End If
            End If
        End If
        If Val(dt6.Rows.Count) > 0 Then
            For tot = 0 To dt6.Rows.Count - 1
                ag_tx = ""
                Dim discnet As Double = 0
                discnet = txcNum(dt6.Rows(tot).Item("discountrs")) + txcNum(dt6.Rows(tot).Item("DisForNet"))
                taxamt = mdlCommon.pmsCalTaxAmt(asCon, dt6.Rows(tot).Item("taxper"), (dt6.Rows(tot).Item("quantity")), (dt6.Rows(tot).Item("rate")), (dt6.Rows(tot).Item("mrp")), (dt6.Rows(tot).Item("freequantity")), (dt6.Rows(tot).Item("discountper")), 0, 0, 0, discnet, ag_tx, dtTaxPlan, dtTaxPlanStr, "PMS", 0, Nothing)
                Dim TXBV As Double = 0
                Dim tx21 As Double = 0
                aCessAmount = 0
                If ag_tx <> "" Then
                    Dim ga() As String = Split(ag_tx, "|PMS|")
                    For j3 As Integer = 0 To ga.Length - 1
                        lsx = Split(ga(j3), ";")
                        Dim ppName As String = ""
                        ppName = mdlCommon.asFilterParty(dtParty, Val(lsx(3)))
                        TXBV = TXBV + Val(lsx(1))
                        If tx21 = 0 Then
                            tx21 = Val(lsx(0))
                        End If
                    Next
                End If
                tx2 = tx2 + Val(tx21)
            Next
        End If
        If xxcol1 = True Then
            aRow = dtMain.NewRow()
            aRow(0) = "Intra-State supplies to registered persons"
            xx1 = 0
            If rpt3 > 0 Then
                xx1 = Val(dtunitems.Compute("sum(netamount)", "productcategory in(2) and DocumentType='CREDIT' and statecode='" & dtcomp.Rows(0).Item("STATECODE") & "' and GSTIN<>''").ToString)
            End If
            aRow(1) = Format(Val(dt2.Rows(0).Item("Gross").ToString) - xx1, "########0.00")
            tx4 = tx4 + (Val(dt2.Rows(0).Item("Gross").ToString) - xx1)
            xx1 = 0
            If rpt3 > 0 Then
                xx1 = Val(dtunitems.Compute("sum(netamount)", "productcategory in(3) and DocumentType='CREDIT' and statecode='" & dtcomp.Rows(0).Item("STATECODE") & "' and GSTIN<>''").ToString)
            End If
            aRow(2) = Format(Val(dt4.Rows(0).Item("Gross").ToString) - xx1, "########0.00")
            tx3 = tx3 + (Val(dt4.Rows(0).Item("Gross").ToString) - xx1)
            xx1 = 0
            If rpt3 > 0 Then
                xx1 = Val(dtunitems.Compute("sum(netamount)", "productcategory in(4) and DocumentType='CREDIT' and statecode='" & dtcomp.Rows(0).Item("STATECODE") & "' and GSTIN<>''").ToString)
            End If
            aRow(3) = Format((Val(tx2) - xx1), "########0.00")
            tx1 = tx1 + (Val(tx2) - xx1)
            dtMain.Rows.Add(aRow)
        End If
        xxcol1 = False
        tx2 = 0
        ' The third group takes parties outside the home state whose bstno is null or empty.
        ' Unlike the registered groups, a null bstno counts here because of the explicit IS NULL
        ' test.
        ss1 = "select sum(saledetail.netamount) as gross FROM ((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN product ON saledetail.pno1 = " _
                 & "product.pno1)left join party on sale.pcode=party.pcode  where (party.bstno is null or party.bstno ='') and Party.STATECODE <> '" & dtcomp.Rows(0).Item("STATECODE") & "' and product.gstProdCategory=2 and  sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
        dt2 = mdlCommon.pmsFillTable(ss1, asCon)
        ss2 = "select sum(saledetail.netamount) as gross FROM ((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN product ON saledetail.pno1 = " _
                & "product.pno1)left join party on sale.pcode=party.pcode  where (party.bstno is null or party.bstno ='') and Party.STATECODE <> '" & dtcomp.Rows(0).Item("STATECODE") & "' and product.gstProdCategory=3 and  sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
        dt4 = mdlCommon.pmsFillTable(ss2, asCon)
        ss3 = "SELECT saledetail.quantity,saledetail.freequantity, saledetail.taxper,saledetail.discountper, saledetail.discountrs, saledetail.DisForNet, " _
               & "saledetail.rate, saledetail.mrp FROM ((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN product ON saledetail.pno1 = product.pno1)left join party on sale.pcode=party.pcode  where (party.bstno is null or party.bstno ='') and Party.STATECODE <> '" & dtcomp.Rows(0).Item("STATECODE") & "' and product.gstProdCategory=4 and  sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
        dt6 = mdlCommon.pmsFillTable(ss3, asCon)
        If Val(dt2.Rows(0).Item("Gross").ToString) > 0 Then
            xxcol1 = True
        Else
            If Val(dt4.Rows(0).Item("Gross").ToString) > 0 Then
                xxcol1 = True
            Else
                If Val(dt6.Rows.Count) > 0 Then
                    xxcol1 = True
                End If
            End If
        End If
        If Val(dt6.Rows.Count) > 0 Then
            For tot = 0 To dt6.Rows.Count - 1
                ag_tx = ""
                Dim discnet As Double = 0
                discnet = txcNum(dt6.Rows(tot).Item("discountrs")) + txcNum(dt6.Rows(tot).Item("DisForNet"))
                taxamt = mdlCommon.pmsCalTaxAmt(asCon, dt6.Rows(tot).Item("taxper"), (dt6.Rows(tot).Item("quantity")), (dt6.Rows(tot).Item("rate")), (dt6.Rows(tot).Item("mrp")), (dt6.Rows(tot).Item("freequantity")), (dt6.Rows(tot).Item("discountper")), 0, 0, 0, discnet, ag_tx, dtTaxPlan, dtTaxPlanStr, "PMS", 0, Nothing)
                Dim TXBV As Double = 0
                Dim tx21 As Double = 0
                aCessAmount = 0
                If ag_tx <> "" Then
                    Dim ga() As String = Split(ag_tx, "|PMS|")
                    For j3 As Integer = 0 To ga.Length - 1
                        lsx = Split(ga(j3), ";")
                        Dim ppName As String = ""
                        ppName = mdlCommon.asFilterParty(dtParty, Val(lsx(3)))
                        TXBV = TXBV + Val(lsx(1))
                        If tx21 = 0 Then
                            tx21 = Val(lsx(0))
                        End If
                    Next
                End If
                tx2 = tx2 + Val(tx21)
            Next
        End If
        If xxcol1 = True Then
            aRow = dtMain.NewRow()
            aRow(0) = "Inter-State supplies to unregistered persons"
            xx1 = 0
            If rpt3 > 0 Then
                ' For unregistered groups the credit filter also accepts a null GSTIN, matching
                ' the sales test. With lcr, only credits whose linked sale passed the bk threshold
                ' reach this inter-state group.
                xx1 = Val(dtunitems.Compute("sum(netamount)", "productcategory in(2) and DocumentType='CREDIT' and statecode<>'" & dtcomp.Rows(0).Item("STATECODE") & "' and (GSTIN='' or GSTIN is null)").ToString)
            End If
            aRow(1) = Format(Val(dt2.Rows(0).Item("Gross").ToString) - xx1, "########0.00")
            tx4 = tx4 + (Val(dt2.Rows(0).Item("Gross").ToString) - xx1)
            xx1 = 0
            If rpt3 > 0 Then
                xx1 = Val(dtunitems.Compute("sum(netamount)", "productcategory in(3) and DocumentType='CREDIT' and statecode<>'" & dtcomp.Rows(0).Item("STATECODE") & "' and (GSTIN='' or GSTIN is null)").ToString)
            End If
            aRow(2) = Format(Val(dt4.Rows(0).Item("Gross").ToString) - xx1, "########0.00")
            tx3 = tx3 + (Val(dt4.Rows(0).Item("Gross").ToString) - xx1)
            xx1 = 0
            If rpt3 > 0 Then
                xx1 = Val(dtunitems.Compute("sum(netamount)", "productcategory in(4) and DocumentType='CREDIT' and statecode<>'" & dtcomp.Rows(0).Item("STATECODE") & "' and (GSTIN='' or GSTIN is null)").ToString)
            End If
            aRow(3) = Format((Val(tx2) - xx1), "########0.00")
            tx1 = tx1 + (Val(tx2) - xx1)
            dtMain.Rows.Add(aRow)
        End If
        xxcol1 = False
        tx2 = 0
        ' The fourth group covers unregistered parties in the home state. With lcr set its credit
        ' sums are always 0, because the lcr query keeps a line without a bstno only when its
        ' party is outside the home state.
        ss1 = "select sum(saledetail.netamount) as gross FROM ((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN product ON saledetail.pno1 = " _
                & "product.pno1)left join party on sale.pcode=party.pcode  where (party.bstno is null or party.bstno ='') and Party.STATECODE = '" & dtcomp.Rows(0).Item("STATECODE") & "' and product.gstProdCategory=2 and  sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
        dt2 = mdlCommon.pmsFillTable(ss1, asCon)
        ss2 = "select sum(saledetail.netamount) as gross FROM ((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN product ON saledetail.pno1 = " _
                & "product.pno1)left join party on sale.pcode=party.pcode  where (party.bstno is null or party.bstno ='') and Party.STATECODE = '" & dtcomp.Rows(0).Item("STATECODE") & "' and product.gstProdCategory=3 and  sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
        dt4 = mdlCommon.pmsFillTable(ss2, asCon)
        ss3 = "SELECT saledetail.quantity,saledetail.freequantity, saledetail.taxper,saledetail.discountper, saledetail.discountrs, saledetail.DisForNet, " _
               & "saledetail.rate, saledetail.mrp FROM ((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN product ON saledetail.pno1 = product.pno1)left join party on sale.pcode=party.pcode  where (party.bstno is null or party.bstno ='') and Party.STATECODE = '" & dtcomp.Rows(0).Item("STATECODE") & "' and product.gstProdCategory=4 and  sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
        dt6 = mdlCommon.pmsFillTable(ss3, asCon)
        If Val(dt2.Rows(0).Item("Gross").ToString) > 0 Then
            xxcol1 = True
        Else
            If Val(dt4.Rows(0).Item("Gross").ToString) > 0 Then
                xxcol1 = True
            Else
                If Val(dt6.Rows.Count) > 0 Then
                    xxcol1 = True
                End If
            End If
        End If
        If Val(dt6.Rows.Count) > 0 Then
            For tot = 0 To dt6.Rows.Count - 1
                ag_tx = ""
                Dim discnet As Double = 0
                discnet = txcNum(dt6.Rows(tot).Item("discountrs")) + txcNum(dt6.Rows(tot).Item("DisForNet"))
                taxamt = mdlCommon.pmsCalTaxAmt(asCon, dt6.Rows(tot).Item("taxper"), (dt6.Rows(tot).Item("quantity")), (dt6.Rows(tot).Item("rate")), (dt6.Rows(tot).Item("mrp")), (dt6.Rows(tot).Item("freequantity")), (dt6.Rows(tot).Item("discountper")), 0, 0, 0, discnet, ag_tx, dtTaxPlan, dtTaxPlanStr, "PMS", 0, Nothing)
                Dim TXBV As Double = 0
                Dim tx21 As Double = 0
                aCessAmount = 0
                If ag_tx <> "" Then
                    Dim ga() As String = Split(ag_tx, "|PMS|")
                    For j3 As Integer = 0 To ga.Length - 1
                        lsx = Split(ga(j3), ";")
                        Dim ppName As String = ""
                        ppName = mdlCommon.asFilterParty(dtParty, Val(lsx(3)))
                        TXBV = TXBV + Val(lsx(1))
                        If tx21 = 0 Then
                            tx21 = Val(lsx(0))
                        End If
                    Next
                End If
                tx2 = tx2 + Val(tx21)
            Next
        End If
        If xxcol1 = True Then
            aRow = dtMain.NewRow()
            aRow(0) = "Intra-State supplies to unregistered persons"
            xx1 = 0
            If rpt3 > 0 Then
                xx1 = Val(dtunitems.Compute("sum(netamount)", "productcategory in(2) and DocumentType='CREDIT' and statecode='" & dtcomp.Rows(0).Item("STATECODE") & "' and (GSTIN='' or GSTIN is null)").ToString)
            End If
            aRow(1) = Format(Val(dt2.Rows(0).Item("Gross").ToString) - xx1, "########0.00")
            tx4 = tx4 + (Val(dt2.Rows(0).Item("Gross").ToString) - xx1)
            xx1 = 0
            If rpt3 > 0 Then
                xx1 = Val(dtunitems.Compute("sum(netamount)", "productcategory in(3) and DocumentType='CREDIT' and statecode='" & dtcomp.Rows(0).Item("STATECODE") & "' and (GSTIN='' or GSTIN is null)").ToString)
            End If
            aRow(2) = Format(Val(dt4.Rows(0).Item("Gross").ToString) - xx1, "########0.00")
            tx3 = tx3 + (Val(dt4.Rows(0).Item("Gross").ToString) - xx1)
            xx1 = 0
            If rpt3 > 0 Then
                xx1 = Val(dtunitems.Compute("sum(netamount)", "productcategory in(4) and DocumentType='CREDIT' and statecode='" & dtcomp.Rows(0).Item("STATECODE") & "' and (GSTIN='' or GSTIN is null)").ToString)
            End If
            aRow(3) = Format((Val(tx2) - xx1), "########0.00")
            tx1 = tx1 + (Val(tx2) - xx1)
            dtMain.Rows.Add(aRow)
        End If
        xxcol1 = False
        ' The grand totals overwrite columns 1 to 3 of the row at index 1 as two-decimal strings.
        ' dtMain must already hold that row when this runs; with fewer rows it fails with its
        ' message.
        dtMain.Rows(1).Item(1) = Format(tx4, "#######0.00")
        dtMain.Rows(1).Item(2) = Format(tx3, "#######0.00")
        dtMain.Rows(1).Item(3) = Format(tx1, "#######0.00")
        ' A table of this name from an earlier run is replaced, since DataSet table names are
        ' unique.
        dtMain.TableName = "EXEMPTED"
        If gsthsn.Tables.Contains("EXEMPTED") Then gsthsn.Tables.Remove("EXEMPTED")
        ' A DataTable can belong to only one DataSet, so this Add fails into DataFailed if dtMain
        ' is still held by a DataSet other than through the EXEMPTED entry removed above.
        gsthsn.Tables.Add(dtMain)
        ' Exit Sub keeps the normal path from falling through into the handler and showing an
        ' empty message box.
        Exit Sub
DataFailed:
        ' The error is only shown, not rethrown, so the caller continues as if the method had
        ' finished. Rows already added to dtMain stay there, and gsthsn keeps whatever EXEMPTED
        ' state it had when the failure happened.
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub
    
End Module
