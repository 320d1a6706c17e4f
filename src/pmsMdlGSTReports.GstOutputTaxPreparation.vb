' Appends output-tax rows to the GST working table temp4 for the dates P_Dt1 to P_Dt2. It never
' clears temp4, so it adds to whatever RG_PrepareInputTax left there. It collects the tax-plan
' accounts used by sale lines and stops if there are none. It then reads sale, transfer-out,
' debit, reverse-charge purchase, voucher and journal lines as one union and passes each to
' RG_TaxLineToTemp4 marked "S". Last, it inserts one row per taxed advance receipt from money or
' Mjournal, and the caller's grid gains a row after each step.
Imports System.Data.OleDb

Partial Module pmsMdlGSTReports
    Sub RG_PrepareOutputTax(dg As System.Windows.Forms.DataGridView, P_Dt1 As String, P_Dt2 As String)
        ' A failing step, such as a missing column, ends the preparation with its message; the
        ' temp4 rows written before it stay.
        On Error GoTo DataFailed
        Dim C As New OleDbConnection
        Dim Str As String, Str2 As String
        Dim ObjRs As New ADODB.Recordset, objRs2 As New ADODB.Recordset, objRs3 As New ADODB.Recordset
        Dim n As DataTable = New DataTable()
        pmsOpenConnection(C)

        Dim discount As Double, discountAmount As Double

        Dim Itax As String = "", fdiscount As Double
        Dim Rsout As New ADODB.Recordset


        ' This is the same account test as on the input side, but run over sale lines and invdate.
        Dim Str111 = "SELECT  distinct taxplan.account FROM (sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN taxplan ON saledetail.taxper = taxplan.taxname Where isnull( taxplan.account )=false and invdate between #" & P_Dt1 & "# and #" & P_Dt2 & "#"
        n = pmsFillTable(Str111, C)

        dg.Rows.Add()
        For Each ar As DataRow In n.Rows
            If Itax = "" Then
                Itax = ar(0).ToString
            Else
                Itax = Itax & "," & ar(0).ToString
            End If
        Next

        ' Returning here also skips the advance-receipt rows at the end, even when advances fall
        ' in the range.
        If Itax = "" Then Return


        Str111 = "select count(*) as qq from party where accounttype=20 AND PARTY.PCODE IN(" & Itax & ")"
        n = pmsFillTable(Str111, C)
        dg.Rows.Add()

        Dim ll As String = n.Rows(0)("qq").ToString

        Str111 = "select party.pname,party.pcode from party where accounttype=20 AND PARTY.PCODE IN(" & Itax & ") order by pcode"
        n = pmsFillTable(Str111, C)
        dg.Rows.Add()
        Dim l As Integer

        Dim xx As Double
        Dim yy As Double
        Dim i1, i2, i3, i4, i5 As Double
        Dim percnt As Double
        Dim ii2, pin, ii1 As Double
        Dim tax1, tax2, TaxSub, ct1, ct2, ct3, Taxc As Double
        Dim maxcal As Double

        Dim maxcal6, taxamt, grandtaxamt, maxcal7 As Double

        Dim ww, nttax As Double, txsp As Double, taxs As Double, rt As Double
        Dim txon, calon, disfornet, cashrounder As Double, rdnts As Double, fr As Double


        ' Each select below yields the same thirteen columns in the same order, since UNION ALL
        ' matches them by position; debit lines alias creditdate, taxtype, quantityfree and rate1
        ' to the sale names.
        Str = "SELECT invdate, saledetail.amount,discount,taxper, quantity,freequantity, rate, discountper, disfornet , discountrs, orgmrp, mrp, OrgRate FROM sale LEFT JOIN saledetail ON sale.invno = saledetail.invno WHERE isnull(taxper)=false and invdate between #" & P_Dt1 & "# and #" & P_Dt2 & "#"
        Str2 = "SELECT invdate,transferoutdetail.amount,discount,taxper, quantity,freequantity, rate, discountper, disfornet , discountrs, orgmrp, mrp, OrgRate FROM transferout LEFT JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno WHERE isnull(taxper)=false and invdate between #" & P_Dt1 & "# and #" & P_Dt2 & "#"

        Dim Str3 = "SELECT creditdate as invdate,debitdetail.amount,discount,taxtype as taxper, quantity,quantityfree as freequantity, rate1 as  rate, discountper, 0 as disfornet , 0 as discountrs, orgmrp, mrp, OrgRate FROM debit LEFT JOIN debitdetail ON debit.creditno = debitdetail.creditno WHERE isnull(taxtype)=false and creditdate between #" & P_Dt1 & "# and #" & P_Dt2 & "#"

        ' Str is left ending in " union all ", so the reverse-charge selects must be appended
        ' straight after it.
        Str = Str &
        " union all " &
        Str2 & " union all " &
        Str3 & " union all "

        ' Reverse-charge purchase lines count here whatever their ITC flag, unlike the input side,
        ' which takes only ITC = 1; the product must be in gstProdCategory 0 or 1.
        Dim StrPointTax1 = "SELECT purchase.sdate as invdate,purrevchargedetail.total AS amount,purrevchargedetail.discountamount AS discount,purrevchargedetail.taxplan AS taxper, quantity, purrevchargedetail.freequantity ,purrevchargedetail.purchaserate AS rate,purrevchargedetail.discountper,0 as disfornet , 0 as discountrs, 0 as orgmrp,purrevchargedetail.mrp,0 as  OrgRate FROM (purchase INNER JOIN purrevchargedetail ON purchase.sno = purrevchargedetail.sno ) INNER JOIN product ON purrevchargedetail.pno1 = product.pno1 Where sdate between #" & P_Dt1 & "# and #" & P_Dt2 & "# and purrevchargedetail.invtype='PUR' and product.gstProdCategory in (0,1)"
        ' Voucher and journal reverse-charge lines join their detail sno to the header mno. They
        ' take only ProductServe items in category 1 with voucherstate 2, tagged 'VHR' or 'MJRL'
        ' respectively.
        Dim StrPointTax2 = "SELECT voucher.mdate as invdate,voucherrevchargedetail.total AS amount,voucherrevchargedetail.discountamount AS discount,voucherrevchargedetail.taxplan AS taxper, quantity, voucherrevchargedetail.freequantity ,voucherrevchargedetail.purchaserate AS rate,voucherrevchargedetail.discountper,0 as disfornet , 0 as discountrs, 0 as orgmrp,voucherrevchargedetail.mrp,0 as  OrgRate FROM (voucher INNER JOIN voucherrevchargedetail ON voucher.mno = voucherrevchargedetail.sno) INNER JOIN ProductServe ON voucherrevchargedetail.pno1 = ProductServe.ITEMNO Where ProductServe.gstProdCategory =1 and voucherstate=2 and mdate between #" & P_Dt1 & "# and #" & P_Dt2 & "# and voucherrevchargedetail.invtype='VHR' "
        Dim StrPointTax3 = "SELECT Mjournal.mdate as invdate,mjournalrevchargedetail.total AS amount,mjournalrevchargedetail.discountamount AS discount,mjournalrevchargedetail.taxplan AS taxper, quantity, mjournalrevchargedetail.freequantity ,mjournalrevchargedetail.purchaserate AS rate,mjournalrevchargedetail.discountper,0 as disfornet , 0 as discountrs, 0 as orgmrp,mjournalrevchargedetail.mrp,0 as  OrgRate FROM (Mjournal INNER JOIN mjournalrevchargedetail ON Mjournal.mno = mjournalrevchargedetail.sno) INNER JOIN ProductServe ON mjournalrevchargedetail.pno1 = ProductServe.ITEMNO Where ProductServe.gstProdCategory =1 and voucherstate=2 and mdate between #" & P_Dt1 & "# and #" & P_Dt2 & "# and mjournalrevchargedetail.invtype='MJRL'"

        Str = Str &
            StrPointTax1 & " union all " &
            StrPointTax2 & " union all " &
            StrPointTax3

        n = pmsFillTable(Str, C)
        dg.Rows.Add()
        ' Each line's tax comes from pmsCalTaxAmt on the plans loaded once; its breakup gives one
        ' temp4 row per GST tax account (the accounttype 20 parties). The scheme rate (OrgRate)
        ' replaces the rate as RG_GetSaleRate decides, and orgmrp, when set, replaces mrp.
        Dim dtPlanOut As DataTable = pmsFillTable("Select * from taxplan", C)
        Dim dtStrOut As DataTable = pmsFillTable("select * from taxplanstructure", C)
        Dim dtTaxAcOut As DataTable = pmsFillTable("select party.pname,party.pcode from party where accounttype=20", C)
        For Each ln As DataRow In n.Rows
            ' A nonzero orgmrp stands in for mrp, e.g. orgmrp 0 and mrp 120 give 120.
            rt = Val(ln("orgmrp").ToString)
            i5 = IIf(rt <> 0, rt, Val(ln("mrp").ToString))
            ' The reverse-charge arms select OrgRate as 0, so their scheme rate is always 0 here.
            i3 = RG_GetSaleRate(C, Val(ln("OrgRate").ToString), Val(ln("rate").ToString), ln("taxper").ToString)
            ' No cess is passed on the sale side. The discount amount is disfornet plus
            ' discountrs, e.g. 5 and 2 give 7, and it is 0 for debit and reverse-charge lines.
            RG_TaxLineToTemp4(C, "S", ln("invdate"), ln("taxper").ToString, Val(ln("quantity").ToString), Val(ln("freequantity").ToString), i3, i5, Val(ln("discountper").ToString), 0, Val(ln("disfornet").ToString) + Val(ln("discountrs").ToString), dtPlanOut, dtStrOut, dtTaxAcOut)
        Next

        ' Advance receipts whose GSTTYPE is not 1 get their tax computed from the rate, e.g. 10000
        ' at percent 9 gives 900.
        Str111 = "SELECT money.mdate,party.pname,party.pcode, money.AdvanceTaxOnAmount, (money.AdvanceTaxOnAmount)*percent/100 as taxamt FROM (([money] INNER JOIN taxplan ON money.TaxPlanAdvance = taxplan.taxname) INNER JOIN party ON taxplan.account = party.pcode) INNER JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where GSTTYPE<>1 and isAdvancePayment=1 and mdate between #" & P_Dt1 & "# and #" & P_Dt2 & "#"

        StrPointTax3 = "SELECT Mjournal.mdate,party.pname,party.pcode, Mjournal.AdvanceTaxOnAmount, (Mjournal.AdvanceTaxOnAmount)*percent/100 as taxamt FROM (([Mjournal] INNER JOIN taxplan ON Mjournal.TaxPlanAdvance = taxplan.taxname) INNER JOIN party ON taxplan.account = party.pcode) INNER JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where GSTTYPE<>1 and isAdvancePayment=1 and mdate between #" & P_Dt1 & "# and #" & P_Dt2 & "#"

        ' With GSTTYPE = 1, the stored AdvanceTaxAmount is taken as it is instead of being
        ' computed.
        Str3 = "SELECT money.mdate,party.pname,party.pcode, money.AdvanceTaxOnAmount, [money].AdvanceTaxAmount as taxamt  FROM (([money] INNER JOIN taxplan ON money.TaxPlanAdvance = taxplan.taxname) INNER JOIN party ON taxplan.account = party.pcode) INNER JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where GSTTYPE=1 and isAdvancePayment=1 and mdate between #" & P_Dt1 & "# and #" & P_Dt2 & "#"

        StrPointTax2 = "SELECT Mjournal.mdate,party.pname,party.pcode, Mjournal.AdvanceTaxOnAmount, Mjournal.AdvanceTaxAmount as taxamt FROM (([Mjournal] INNER JOIN taxplan ON Mjournal.TaxPlanAdvance = taxplan.taxname) INNER JOIN party ON taxplan.account = party.pcode) INNER JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where GSTTYPE=1 and isAdvancePayment=1 and mdate between #" & P_Dt1 & "# and #" & P_Dt2 & "#"

        ' StrPointTax3, Str3 and StrPointTax2 are reused to hold advance queries, and all four
        ' arms share the same five columns in the same order.
        Dim Stra = Str111 & " UNION ALL " &
                 StrPointTax3 & " UNION ALL " &
                 Str3 & " UNION ALL " &
            StrPointTax2

        n = pmsFillTable(Stra, C)
        dg.Rows.Add()
        For i1 = 0 To n.Rows.Count - 1
            xx = n.Rows(i1)("AdvanceTaxOnAmount").ToString
            pin = n.Rows(i1)("taxamt").ToString
            ' Writes 'S' in string2, the date as yyyy/MM/dd text, the party name with apostrophes
            ' doubled, the pcode, the advance amount and its tax. The escaped slashes stay slashes
            ' whatever the locale's date separator, and amounts carry two decimals, e.g. 900
            ' becomes 900.00.
            Str = "INSERT INTO temp4(string2,string3,string1,double1,double2,double3)" &
                "values('S','" & Format(n.Rows(i1)("mdate"), "yyyy\/MM\/dd") & "','" & n.Rows(i1)("pname").ToString.Replace("'", "''") & "'," & n.Rows(i1)("pcode").ToString & "," &
                Format(Val(xx), "########0.00") & "," & Format(Val(pin), "########0.00") & ")"
            pmsFillTable(Str, C)
        Next
        ' Keeps the normal path from falling into the error handler.
        Exit Sub
DataFailed:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub

End Module
