Imports System.Data.OleDb

Partial Module pmsMdlGSTReports
    Sub RG_PrepareOutputTax(dg As System.Windows.Forms.DataGridView, P_Dt1 As String, P_Dt2 As String)
        On Error Resume Next
        Dim C As New OleDbConnection
        Dim Str As String, Str2 As String
        Dim ObjRs As New ADODB.Recordset, objRs2 As New ADODB.Recordset, objRs3 As New ADODB.Recordset
        Dim n As DataTable = New DataTable()
        pmsOpenConnection(C)

        Dim discount As Double, discountAmount As Double

        Dim Itax As String = "", fdiscount As Double
        Dim Rsout As New ADODB.Recordset


        Dim Str111 = "SELECT  distinct taxplan.account FROM (sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN taxplan ON saledetail.taxper = taxplan.taxname Where isnull( taxplan.account )=false and invdate between #" & P_Dt1 & "# and #" & P_Dt2 & "#"
        n = pmsFillTable(Str111, C)

        dg.Rows.Add()
        While Not Rsout.EOF
            If Itax = "" Then
                Itax = Rsout.Fields(0).Value
            Else
                Itax = Itax &
                    "," &
                    Rsout.Fields(0).Value
            End If
            Rsout.MoveNext()
        End While

        If Itax = "" Then Return


        Str111 = "select count(*) as qq from party where accounttype=20 AND PARTY.PCODE IN(" & Itax & ")"
        n = pmsFillTable(Str111, C)
        dg.Rows.Add()

        Dim ll As String = objRs2.Fields("qq").Value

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


        Str = "SELECT invdate, saledetail.amount,discount,taxper, quantity,freequantity, rate, discountper, disfornet , discountrs, orgmrp, mrp, OrgRate FROM sale LEFT JOIN saledetail ON sale.invno = saledetail.invno WHERE isnull(taxper)=false and invdate between #" & P_Dt1 & "# and #" & P_Dt2 & "#"
        Str2 = "SELECT invdate,transferoutdetail.amount,discount,taxper, quantity,freequantity, rate, discountper, disfornet , discountrs, orgmrp, mrp, OrgRate FROM transferout LEFT JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno WHERE isnull(taxper)=false and invdate between #" & P_Dt1 & "# and #" & P_Dt2 & "#"

        Dim Str3 = "SELECT creditdate as invdate,debitdetail.amount,discount,taxtype as taxper, quantity,quantityfree as freequantity, rate1 as  rate, discountper, 0 as disfornet , 0 as discountrs, orgmrp, mrp, OrgRate FROM debit LEFT JOIN debitdetail ON debit.creditno = debitdetail.creditno WHERE isnull(taxtype)=false and creditdate between #" & P_Dt1 & "# and #" & P_Dt2 & "#"

        Str = Str &
        " union all " &
        Str2 & " union all " &
        Str3 & " union all "

        Dim StrPointTax1 = "SELECT purchase.sdate as invdate,purrevchargedetail.total AS amount,purrevchargedetail.discountamount AS discount,purrevchargedetail.taxplan AS taxper, quantity, purrevchargedetail.freequantity ,purrevchargedetail.purchaserate AS rate,purrevchargedetail.discountper,0 as disfornet , 0 as discountrs, 0 as orgmrp,purrevchargedetail.mrp,0 as  OrgRate FROM (purchase INNER JOIN purrevchargedetail ON purchase.sno = purrevchargedetail.sno ) INNER JOIN product ON purrevchargedetail.pno1 = product.pno1 Where sdate between #" & P_Dt1 & "# and #" & P_Dt2 & "# and purrevchargedetail.invtype='PUR' and product.gstProdCategory in (0,1)"
        Dim StrPointTax2 = "SELECT voucher.mdate as invdate,voucherrevchargedetail.total AS amount,voucherrevchargedetail.discountamount AS discount,voucherrevchargedetail.taxplan AS taxper, quantity, voucherrevchargedetail.freequantity ,voucherrevchargedetail.purchaserate AS rate,voucherrevchargedetail.discountper,0 as disfornet , 0 as discountrs, 0 as orgmrp,voucherrevchargedetail.mrp,0 as  OrgRate FROM (voucher INNER JOIN voucherrevchargedetail ON voucher.mno = voucherrevchargedetail.sno) INNER JOIN ProductServe ON voucherrevchargedetail.pno1 = ProductServe.ITEMNO Where ProductServe.gstProdCategory =1 and voucherstate=2 and mdate between #" & P_Dt1 & "# and #" & P_Dt2 & "# and voucherrevchargedetail.invtype='VHR' "
        Dim StrPointTax3 = "SELECT Mjournal.mdate as invdate,mjournalrevchargedetail.total AS amount,mjournalrevchargedetail.discountamount AS discount,mjournalrevchargedetail.taxplan AS taxper, quantity, mjournalrevchargedetail.freequantity ,mjournalrevchargedetail.purchaserate AS rate,mjournalrevchargedetail.discountper,0 as disfornet , 0 as discountrs, 0 as orgmrp,mjournalrevchargedetail.mrp,0 as  OrgRate FROM (Mjournal INNER JOIN mjournalrevchargedetail ON Mjournal.mno = mjournalrevchargedetail.sno) INNER JOIN ProductServe ON mjournalrevchargedetail.pno1 = ProductServe.ITEMNO Where ProductServe.gstProdCategory =1 and voucherstate=2 and mdate between #" & P_Dt1 & "# and #" & P_Dt2 & "# and mjournalrevchargedetail.invtype='MJRL'"

        Str = Str &
            StrPointTax1 & " union all " &
            StrPointTax2 & " union all " &
            StrPointTax3

        n = pmsFillTable(Str, C)
        dg.Rows.Add()
        For i1 = 0 To n.Rows.Count - 1
            i2 = n.Rows(i1)("amount").ToString
            discount = n.Rows(i1)("discount").Value
            ct1 = 0
            tax1 = n.Rows(i1)("taxper").Value
            ii2 = n.Rows(i1)("quantity").Value
            ii1 = n.Rows(i1)("freequantity").Value
            i3 = n.Rows(i1)("rate").Value
            percnt = n.Rows(i1)("discountper").Value
            discountAmount = n.Rows(i1)("disfornet").Value + n.Rows(i1)("discountrs").Value
            rt = 0
            rt = n.Rows(i1)("orgmrp").Value

            If Val(rt) <> 0 Then
                i5 = Val(rt)
            Else
                i5 = n.Rows(i1)("mrp").Value
            End If

            Str = "select taxplan.*,party.pname as tx, taxplanstructure.GSTTYPE from (taxplan inner join party on taxplan.account=party.pcode) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where taxname ='" & LTrim(RTrim(tax1)) & "' order by orderby"
            n = pmsFillTable(Str, C)
            dg.Rows.Add()
            i3 = RG_GetSaleRate(C, n.Rows(i1)("orgrate").ToString, n.Rows(i1)("rate").ToString, n)

            tax2 = 0
            ct1 = 0
            ct3 = 0
            Taxc = 0
            TaxSub = 0
            taxamt = 0
            grandtaxamt = 0
            i4 = 0
            For rdnts = 0 To n.Rows.Count - 1
                grandtaxamt = grandtaxamt + ct3
                nttax = n.Rows(i1)("taxsur").Value
                taxs = n.Rows(i1)("afterbefore").ToString
                txsp = n.Rows(i1)("taxonrate").ToString
                txon = n.Rows(i1)("taxonfree").ToString
                calon = n.Rows(i1)("calculateon").ToString
                disfornet = n.Rows(i1)("lessperonamt").ToString
                If txsp = 1 Then
                    If txon = 0 Then
                        xx = i3 * ii2
                        pin = i3 * ii2
                    Else
                        xx = i3 * (ii2 + ii1)
                        pin = i3 * (ii2 + ii1)
                    End If
                    If fdiscount > 0 Then
                        discount = fdiscount
                    Else
                        discount = pin * percnt / 100
                    End If
                ElseIf txsp = 2 Then
                    If txon = 0 Then
                        xx = i5 * ii2
                    Else
                        xx = i5 * (ii2 + ii1)
                    End If
                    discount = 0
                ElseIf txsp = 3 Then
                    If txon = 0 Then
                        xx = 100 / (100 + Val(n.Rows(i1)("percent").ToString)) * i5 * ii2
                    Else
                        xx = 100 / (100 + Val(n.Rows(i1)("percent").ToString)) * i5 * (ii2 + ii1)
                    End If
                    discount = 0
                End If

                'taxable amount calculation


                If calon = 2 Then
                Else
                    xx = xx + ct3
                End If

                If disfornet <> 0 Then
                    xx = xx - xx * disfornet / 100
                End If

                If txsp = 1 Then
                    If fr <> 0 Then
                        xx = xx + fr * ii2
                    End If
                End If

                If cashrounder > 0 Then
                    discount = discount - discount * cashrounder / 100
                End If
                taxamt = 0

                yy = xx

                i4 = yy
                If Val(n.Rows(i1)("percent").ToString) >= 0 Then

                    If CDbl(n.Rows(i1)("taxsur").ToString) = 2 Then
                        If calon = 2 Then
                            i4 = tax2
                        Else
                            i4 = ct1
                        End If
                    End If

                    If CDbl(n.Rows(i1)("afterbefore").ToString) = 1 Then
                        maxcal = i4 - discount
                    Else
                        maxcal = i4
                    End If


                    If n.Rows(i1)("afterbefore").Value = 1 Then
                        If n.Rows(i1)("taxsur").Value = 3 Then
                            ct2 = (ct1) - (ct2) +
                                    ((i4 - discount) *
                                    CDbl(n.Rows(i1)("percent").ToString) /
                                    100)
                            maxcal6 = maxcal6 +
                                    ((i4 - discount) *
                                    CDbl(n.Rows(i1)("percent").ToString) /
                                    100)
                            yy = yy - ((i4 - discount) * CDbl(n.Rows(i1)("percent").ToString) / 100)
                        Else
                            ct1 = (ct1) - (ct2) + ((i4 - discount) * CDbl(n.Rows(i1)("percent").ToString) / 100)
                            ct3 = ct3 + ((i4 - discount) * CDbl(n.Rows(i1)("percent").ToString) / 100)
                            taxamt = ((i4 - discount) * CDbl(n.Rows(i1)("percent").ToString) / 100)
                            yy = yy + ((i4 - discount) * CDbl(n.Rows(i1)("percent").ToString) / 100)
                            Taxc = i4 - discount
                        End If
                    Else

                        If objRs3.Fields("taxsur").Value = 3 Then
                            ct2 = (ct1) - (ct2) +
                                    ((i4 - discount) * CDbl(n.Rows(i1)("percent").ToString) / 100)
                            maxcal6 = maxcal6 +
                                    ((i4 - discount) * CDbl(n.Rows(i1)("percent").ToString) / 100)
                            yy = yy - ((i4 - discount) * CDbl(n.Rows(i1)("percent").ToString) / 100)
                        Else
                            ct1 = (ct1) - (ct2) + ((i4) * CDbl(n.Rows(i1)("percent").ToString) / 100)
                            ct3 = ct3 + ((i4) * CDbl(n.Rows(i1)("percent").ToString) / 100)
                            taxamt = ((i4) * CDbl(n.Rows(i1)("percent").ToString) / 100)
                            yy = yy + ((i4) * CDbl(n.Rows(i1)("percent").ToString) / 100)
                            Taxc = i4
                        End If
                    End If

                    If tax2 = 0 Then
                        tax2 = ct3
                    End If

                    If CDbl(n.Rows(i1)("taxsur").ToString) = 1 Then
                        i4 = yy
                    ElseIf CDbl(n.Rows(i1)("taxsur").ToString) = 3 Then
                        i4 = yy
                    End If
                    maxcal7 = 0
                    l = 1
                    For ww = 0 To n.Rows.Count - 1
                        If n.Rows(i1)("tx").ToString = n.Rows(i1)("pname").ToString Then
                            Str = "INSERT INTO temp4(string2,string3,string1,double1,double2,double3,double4)" &
                            "values('S','" & n.Rows(i1)("invdate").ToString.Replace("'", "''") & "','" & n.Rows(i1)("tx").ToString.Replace("'", "''") & "'," & n.Rows(i1)("pcode").ToString & "," &
            Format(Val(Taxc), "########0.00") & "," & Format(Val(taxamt), "########0.00") & "," & n.Rows(i1)("gsttype").ToString & ")"
                            n = pmsFillTable(Str, C)
                            dg.Rows.Add()
                        End If
                        l = l + 1
                    Next
                End If

            Next
        Next

        Str111 = "SELECT money.mdate,party.pname,party.pcode, money.AdvanceTaxOnAmount, (money.AdvanceTaxOnAmount)*percent/100 as taxamt FROM (([money] INNER JOIN taxplan ON money.TaxPlanAdvance = taxplan.taxname) INNER JOIN party ON taxplan.account = party.pcode) INNER JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where GSTTYPE<>1 and isAdvancePayment=1 and mdate between #" & P_Dt1 & "# and #" & P_Dt2 & "#"

        StrPointTax3 = "SELECT Mjournal.mdate,party.pname,party.pcode, Mjournal.AdvanceTaxOnAmount, (Mjournal.AdvanceTaxOnAmount)*percent/100 as taxamt FROM (([Mjournal] INNER JOIN taxplan ON Mjournal.TaxPlanAdvance = taxplan.taxname) INNER JOIN party ON taxplan.account = party.pcode) INNER JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where GSTTYPE<>1 and isAdvancePayment=1 and mdate between #" & P_Dt1 & "# and #" & P_Dt2 & "#"

        Str3 = "SELECT money.mdate,party.pname,party.pcode, money.AdvanceTaxOnAmount, [money].AdvanceTaxAmount as taxamt  FROM (([money] INNER JOIN taxplan ON money.TaxPlanAdvance = taxplan.taxname) INNER JOIN party ON taxplan.account = party.pcode) INNER JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where GSTTYPE=1 and isAdvancePayment=1 and mdate between #" & P_Dt1 & "# and #" & P_Dt2 & "#"

        StrPointTax2 = "SELECT Mjournal.mdate,party.pname,party.pcode, Mjournal.AdvanceTaxOnAmount, Mjournal.AdvanceTaxAmount as taxamt FROM (([Mjournal] INNER JOIN taxplan ON Mjournal.TaxPlanAdvance = taxplan.taxname) INNER JOIN party ON taxplan.account = party.pcode) INNER JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where GSTTYPE=1 and isAdvancePayment=1 and mdate between #" & P_Dt1 & "# and #" & P_Dt2 & "#"

        Dim Stra = Str111 & " UNION ALL " &
                 StrPointTax3 & " UNION ALL " &
                 Str3 & " UNION ALL " &
            StrPointTax2

        n = pmsFillTable(Stra, C)
        dg.Rows.Add()
        For i1 = 0 To n.Rows.Count - 1
            xx = n.Rows(i1)("AdvanceTaxOnAmount").ToString
            pin = n.Rows(i1)("taxamt").ToString
            Str = "INSERT INTO temp4(string2,string3,string1,double1,double2,double3)" &
                "values('S','" & n.Rows(i1)("mdate").ToString.Replace("'", "''") & "','" & n.Rows(i1)("pname").ToString.Replace("'", "''") & "'," & n.Rows(i1)("pcode").ToString & "," &
                Format(Val(xx), "########0.00") & "," & Format(Val(pin), "########0.00") & ")"
        Next
    End Sub

End Module
