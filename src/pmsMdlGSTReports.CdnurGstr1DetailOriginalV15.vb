' Builds the GST return rows for credit notes and advance refunds issued to parties with an empty
' bstno in a state other than the company's, and writes them into dtMain. It first rebuilds the
' temp table as a lookup from tax name to rate and GST type. It then runs one union query over
' credit notes ('C') and refunded advances ('R'). Two passes over the result follow: the first
' appends one dtMain row per group of consecutive rows with the same key, and the second fills
' those rows in the same order. Per-row tax figures are parsed from the delimited text that
' pmsCalTaxAmt returns, and counts and totals end up in row 1 of dtMain.
Imports System.Data.OleDb

Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' dtMain must already hold rows 0 to 2 before the call. The second pass starts writing at
    ''' index 3 and stores its summary in row 1, so the appended group rows line up only when
    ''' exactly three rows exist beforehand.
    ''' </summary>
    Private Sub MR_CDNURGSTREPORT_ORIGINAL30102019_Vr1_5(ByVal dtMain As DataTable, ByVal FromDate As Date, ByVal ToDate As Date, ByVal asCon As OleDbConnection)
        ' Any failing statement is skipped and the next one runs. A null conversion or a missing
        ' column therefore leaves that cell or total unchanged and does not stop the report.
        On Error Resume Next
        Dim dtReturnHSN As New DataTable
        Dim dtSubParty_HSN As New DataTable
        Dim dtSubParty_DOCNO As New DataTable
        Dim dtInvValue As New DataTable
        Dim nRow As DataRow
        Dim mPer As Double
        Dim i As Integer
        Dim strSQL As String
        Dim mCount As Integer
        Dim mB2BInv As Integer
        Dim mB2CSInv As Integer
        Dim mCount1 As Double
        Dim mCnt As Integer
        Dim j As Integer
        Dim mGstType As String
        Dim mProduct As String
        Dim mCategory As String
        Dim dttaxplan As New DataTable
        Dim dttaxplanstructure As New DataTable
        Dim dtparty As New DataTable
        Dim dtcomp As New DataTable
        dttaxplan = pmsFillTable("Select * from taxplan", asCon)
        Dim gross As Double
        Dim mCalRate As Double
        Dim mOrgrate As Double
        Dim CrSchAmt As Double
        ' The threshold is read from parameter2 and falls back to 250000 when the row is missing
        ' or its value is not positive. In the credit branch only notes whose matched sale has a
        ' gross above this value are kept, so a credit row whose return invoice matches no sale
        ' drops out.
        strSQL = "Select FieldValue1 as ugross from parameter2 where ucase(FieldName1)='GSTUNREGINVOICEVALUE'"
        dtInvValue = pmsFillTable(strSQL, asCon)
        If dtInvValue.Rows.Count > 0 Then
            If Val(dtInvValue.Rows(0)("ugross")) > 0 Then
                gross = dtInvValue.Rows(0)("ugross")
                dtInvValue.Dispose()
            Else
                gross = 250000
            End If
        Else
            gross = 250000
        End If

        dttaxplanstructure = pmsFillTable("select * from taxplanstructure", asCon)
        dtparty = pmsFillTable("select * from Party", asCon)
        dtcomp = pmsFillTable("select * from Company", asCon)
        Dim Sch As Object
        Dim All1 As Object
        Dim All2 As Object
        Dim mSC1 As Object
        Dim mSC2 As Object
        Dim TotAll As Object
        Dim filter As String = ""

        ' The query dates come from P_Dt1 and P_Dt2, which replace the values passed in as
        ' arguments.
        FromDate = P_Dt1
        ToDate = P_Dt2

        Dim dtTempNo() As Object
        Dim mTotalRetInvoice As Object = 0
        Dim mTotalRecord As Object = 0
        Dim a As Object = 0
        Dim dtTax As New DataTable
        Dim dtTax1 As New DataTable
        Dim dtDocCnt As New DataTable
        Dim dtCredit As New DataTable
        ' temp is emptied first so that the join on temp.dstring sees only the rates inserted
        ' below.
        strSQL = "delete * from temp"
        dtTax = pmsFillTable(strSQL, asCon)
        Dim Taxsplit() As String
        ' Accounts with no GSTTYPE=1 structure entry contribute their full percent, provided the
        ' GST type is non-zero and the percent is positive.
        strSQL = "select distinct taxname,percent as per1,taxplanstructure.gsttype from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where account not in (select AccountNo from taxplanstructure where GSTTYPE=1) and gsttype<>0 and percent > 0 "
        Dim strsql2 As String
        ' Accounts with a GSTTYPE=1 structure entry contribute half their percent, so an 18
        ' percent plan is stored as 9. Both lists are unioned into a single table.
        strsql2 = "select distinct taxname,percent/2 as per1,taxplanstructure.gsttype  from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where account in (select AccountNo from taxplanstructure where GSTTYPE=1) and percent > 0 order by per1,taxname"
        dtTax = pmsFillTable(strSQL & " union all " & strsql2, asCon)
        For a = 0 To dtTax.Rows.Count - 1
            ' Each tax name is stored with its rate in ddouble and its GST type in dinteger.
            ' Quotes in the name are doubled, and the rate is written with invariant culture so
            ' that a comma decimal separator cannot break the SQL.
            strSQL = "insert into temp(dstring,ddouble,dinteger) values ('" & dtTax.Rows(a)(0).ToString.Replace("'", "''") & "'," & Convert.ToString(dtTax.Rows(a)(1), System.Globalization.CultureInfo.InvariantCulture) & "," & dtTax.Rows(a)(2) & ")"
            dtTax1 = pmsFillTable(strSQL, asCon)
        Next
        dtTax.Dispose()
        dtTax1.Dispose()


        ' Credit notes ('C') and advance refunds ('R') share one column list, so both branches
        ' must keep the same columns in the same order. Refund rows that are exact duplicates are
        ' dropped.
        filter = " SELECT 'C' as doctype,'' as invnature,'01-Sales Return' as REASONOFRETURN,iif(credit.PREGST=0,'N','Y') as gsttype,credit.creditno as invno,credit.csno , " & _
                                                "credit.creditdate as invdate  , " & _
                                                "credit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  " & _
                                                " StateMaster.StateName, credit.gross, creditdetail.pno1 as ProductCode,  " & _
                                                " product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, " & _
                                                "creditdetail.batchno, creditdetail.quantity, " & _
                                                " creditdetail.quantityfree as freequantity, creditdetail.qtyrepl as repqty, creditdetail.taxtype as taxper, " & _
                                                "creditdetail.taxamount as tax,creditdetail.amount, " & _
                                                " '' as orderno, Null as orderdate, creditdetail.discountper, 0 as discountrs, 0 as DisForNet, creditdetail.rate1 as rate, creditdetail.orgrate, creditdetail.status, creditdetail.scheme,creditdetail.rate1,creditdetail.rate2, creditdetail.mrp,0 as StateType, " & _
                                                " creditdetail.RetInvno, creditdetail.RetInvDate,0 as  ReverseChargeBasis,temp.ddouble , temp.dinteger FROM (((((credit LEFT JOIN creditdetail ON credit.creditno = creditdetail.creditno)" & _
                                                " LEFT JOIN product ON creditdetail.pno1 = product.pno1)  " & _
                                                " LEFT JOIN party ON credit.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) left join sale on (((ucase(left(creditdetail.retinvno,5))='SALE-' or ucase(left(creditdetail.retinvno,5))='TOUT-') and mid(creditdetail.retinvno,6,len(creditdetail.retinvno))=sale.invno) or creditdetail.retinvno=sale.invno))LEFT JOIN temp ON creditdetail.taxtype = temp.dstring " & _
                                                " where (party.bstno IS NULL OR  party.bstno = '') and Party.STATECODE <> '" & dtcomp.Rows(0).Item("STATECODE").ToString.Replace("'", "''") & "' and sale.gross > " & gross & " and credit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  and temp.dinteger <> 4 " & _
                                                 " union all " & _
                                                " SELECT DISTINCT 'R' as doctype,'' as invnature,'01-Sales Return' as REASONOFRETURN,iif(mjournal.PREGST=0,'N','Y') as gsttype,mjournal.mno as invno,mjournal.AutoInc as csno ,  " & _
                                                "mjournal.mdate as invdate  ,  " & _
                                                "moneydetail.pcode as PartyCode, party.pname as PartyName, party.bstno,party.STATECODE,StateMaster.StateName, mjournaldetail.drAmount as gross, " & _
                                                "[money].ProductCode as ProductCode, " & _
                                                " product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, '' as batchno,1 as quantity,0 as freequantity, 0 as repqty, [money].TaxPlanAdvance as taxper, " & _
                                                " [money].AdvanceTaxAmount as tax,mjournaldetail.drAmount as amount,'' as orderno, " & _
                                                " Null as orderdate,0 as discountper, 0 as discountrs, 0 as DisForNet, mjournaldetail.drAmount as rate, 0 as orgrate, '' as status, '' as scheme,0 as rate1,0 as rate2, mjournaldetail.drAmount as mrp,0 as StateType,[money].mno as Retinvno ,  " & _
                                                "[money].mdate as Retinvdate,0 as  ReverseChargeBasis,temp.ddouble , temp.dinteger " & _
                                                " FROM (((((((moneydetail LEFT JOIN [MONEY] ON [MONEY].MNO=MONEYDETAIL.MNO) LEFT JOIN PARTY ON MONEYDETAIL.PCODE=PARTY.PCODE) LEFT JOIN product ON [money].ProductCode = product.pno1) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) " & _
                                                " left join adjustvalue on ((adjustvalue.tono = [money].mno and adjustvalue.type=11) or (adjustvalue.fromno = [money].mno and adjustvalue.type=15))) left join mjournal on [money].mno=mjournal.refundref)left join mjournaldetail on mjournal.mno=mjournaldetail.mno)LEFT JOIN temp ON  [money].TaxPlanAdvance = temp.dstring  " & _
                                                " where (party.bstno IS NULL OR  party.bstno = '') and Party.STATECODE <> '" & dtcomp.Rows(0)("STATECODE").ToString.Replace("'", "''") & "'  and [money].isAdvancePayment=1 and moneydetail.acctype='Cr' AND PARTY.ACCOUNTTYPE=1 and mjournaldetail.acctype='DR' and instr(mjournal.type,'REFUND')>0 and mjournal.mdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and temp.dinteger <> 4 "

        ' Sorting by date, csno, type, rate and tax keeps all lines of one note and rate next to
        ' each other. Both passes rely on this, because each of them only compares a row with the
        ' one before it. Rows that match no temp entry are dropped by the dinteger <> 4 test,
        ' since a null comparison does not pass.
        dtCredit = pmsFillTable(filter & " order by invdate,csno,doctype,temp.ddouble,taxper,RetInvno,RetInvDate", asCon)

        Dim CrDocono As String = ""
        Dim dbDocono As String = ""
        Dim strPCode As String = ""
        Dim strpname As String = ""
        Dim strbstno As String = ""
        Dim strGross As String = ""
        Dim strDate As String = ""
        Dim strRetInv As String = ""
        Dim mSrNo As Integer = 0
        Dim mValue As Integer = 0
        Dim mValue1 As Integer = 0
        Dim mQty As Double = 0
        Dim mTotTaxAmount As Double = 0
        Dim mTotAmt As Double = 0
        Dim mDisValue As Double = 0
        Dim mAmtOnRateDiffernce As Double = 0
        Dim mTotDifferenceAmount As Double = 0
        Dim CGToValue As Double = 0
        Dim CgToRow As Integer
        ' First pass: a new dtMain row is appended whenever the key changes from the previous row.
        ' The second pass uses the same rule to advance CgToRow, so the two loops must build the
        ' key identically.
        For i = 0 To dtCredit.Rows.Count - 1
            ' The key joins the return invoice, note number, doctype, gross, the bstno column
            ' (index 9) and the rate. It is compared case-insensitively. A note carrying two rates
            ' therefore gets two report rows.
            strRetInv = dtCredit.Rows(i).Item("Retinvno").ToString & " " & dtCredit.Rows(i).Item("Invno").ToString & " " & dtCredit.Rows(i).Item("doctype").ToString & " " & dtCredit.Rows(i).Item("gross").ToString & " " & dtCredit.Rows(i).Item(9).ToString & " " & dtCredit.Rows(i).Item("ddouble")
            If UCase(strRetInv) <> UCase(strGross) Then
                nRow = dtMain.NewRow
                dtMain.Rows.Add(nRow)
            End If
            strGross = dtCredit.Rows(i).Item("Retinvno").ToString & " " & dtCredit.Rows(i).Item("Invno").ToString & " " & dtCredit.Rows(i).Item("doctype").ToString & " " & dtCredit.Rows(i).Item("gross").ToString & " " & dtCredit.Rows(i).Item(9).ToString & " " & dtCredit.Rows(i).Item("ddouble")
        Next
        strRetInv = ""
        strGross = ""
        ' Starting at 2 means the first key change moves to row 3, the first row appended above.
        CgToRow = 2
        For i = 0 To dtCredit.Rows.Count - 1
            strRetInv = dtCredit.Rows(i).Item("Retinvno").ToString & " " & dtCredit.Rows(i).Item("Invno").ToString & " " & dtCredit.Rows(i).Item("doctype").ToString & " " & dtCredit.Rows(i).Item("gross").ToString & " " & dtCredit.Rows(i).Item(9).ToString & " " & dtCredit.Rows(i).Item("ddouble")
            ' The per-row tax total and difference total restart at each new group. The
            ' document-level totals further down keep running.
            If UCase(strRetInv) <> UCase(strGross) Then
                CgToRow = CgToRow + 1
                mTotDifferenceAmount = 0
                mTotTaxAmount = 0
            End If
            strGross = dtCredit.Rows(i).Item("Retinvno").ToString & " " & dtCredit.Rows(i).Item("Invno").ToString & " " & dtCredit.Rows(i).Item("doctype").ToString & " " & dtCredit.Rows(i).Item("gross").ToString & " " & dtCredit.Rows(i).Item(9).ToString & " " & dtCredit.Rows(i).Item("ddouble")
            mAmtOnRateDiffernce = 0
            ' Column 0 receives the report type label B2CL.
            If Not IsDBNull(dtCredit.Rows(i).Item("invnature").ToString) Then
                dtMain.Rows(CgToRow).Item(0) = "B2CL"
            Else
                dtMain.Rows(CgToRow).Item(0) = ""
            End If
            j = 0

            ' dtTempNo grows by one entry per source row, holding its return invoice number. The
            ' loop then searches only the earlier entries.
            ReDim Preserve dtTempNo(0 To mTotalRecord)
            dtTempNo(mTotalRecord) = dtCredit.Rows(i)("Retinvno").ToString
            Do While j <= (mTotalRecord - 1)
                If (dtTempNo(j) = dtCredit.Rows(i)("Retinvno").ToString) Then Exit Do
                j = j + 1
            Loop

            ' When no earlier entry matches, j reaches mTotalRecord and mValue counts a new
            ' distinct return invoice. For example, the sequence A, B, A gives 2.
            If j >= mTotalRecord Then
                mValue = mValue + 1
            End If
            dtMain.Rows(CgToRow).Item(1) = dtCredit.Rows(i)("invno")
            dtMain.Rows(CgToRow).Item(2) = Format(dtCredit.Rows(i)("invdate"), "dd-MMM-yyyy")
            dtMain.Rows(CgToRow).Item(3) = UCase(dtCredit.Rows(i)("doctype"))
            ' A SALE- or TOUT- prefix is stripped from the return invoice before it is written, so
            ' "SALE-1045" becomes "1045". Other numbers are written unchanged.
            If UCase(LTrim(RTrim(Mid(dtCredit.Rows(i)("Retinvno"), 1, 5)))) = "SALE-" Or UCase(LTrim(RTrim(Mid(dtCredit.Rows(i)("Retinvno"), 1, 5)))) = "TOUT-" Then
                dtMain.Rows(CgToRow).Item(4) = LTrim(RTrim(Mid(dtCredit.Rows(i)("Retinvno"), 6, Len(dtCredit.Rows(i)("Retinvno").ToString))))
            Else
                dtMain.Rows(CgToRow).Item(4) = dtCredit.Rows(i)("Retinvno")
            End If
            dtMain.Rows(CgToRow).Item(5) = Format(dtCredit.Rows(i)("RetInvDate"), "dd-MMM-yyyy")
            ' The state column is written only when both the code and the name are present, giving
            ' a value such as "07-Delhi".
            If Not (IsDBNull(dtCredit.Rows(i)("StateCode"))) And Not (IsDBNull(dtCredit.Rows(i)("StateName"))) Then
                dtMain.Rows(CgToRow).Item(6) = dtCredit.Rows(i)("StateCode") & "-" & dtCredit.Rows(i)("StateName")
            End If
            dtMain.Rows(CgToRow).Item(7) = Format(dtCredit.Rows(i)("gross"), "########0.00")
            dtMain.Rows(CgToRow).Item(12) = dtCredit.Rows(i)("gsttype")
            ' mSrNo counts changes of note number between consecutive rows. Because of the sort
            ' order, this amounts to one count per note.
            CrDocono = dtCredit.Rows(i)("Invno")
            If CrDocono <> dbDocono Then
                mSrNo = mSrNo + 1
            End If
            strDate = UCase(dtCredit.Rows(i)("doctype"))

            ' Gross is added once per run of rows sharing both note number and doctype, since it
            ' is a header value repeated on every detail line. For rows C/101, C/101, R/101 it is
            ' added twice. strpname holds the previous row's doctype here.
            If CrDocono <> dbDocono Or strDate <> strpname Then
                mTotAmt = mTotAmt + Val(dtCredit.Rows(i)("gross"))
            End If
            strpname = UCase(dtCredit.Rows(i)("doctype"))
            dbDocono = dtCredit.Rows(i)("InvNo")
            mOrgrate = 0
            If Not IsDBNull(dtCredit.Rows(i)("orgrate")) Then
                mOrgrate = Val(dtCredit.Rows(i)("orgrate"))
            End If
            ' dtDocCnt is an empty table at this point. The rate returned here is kept unless the
            ' status rules below override it.
            mCalRate = MR_GetSaleRate(mOrgrate, dtCredit.Rows(i)("rate"), dtDocCnt)
            ' For statuses F, B and E the rate is derived from the scheme. With scheme "10+2" and
            ' rate1 120, the result is 120*10/12 = 100.
            If dtCredit.Rows(i)("status") = "F" Or dtCredit.Rows(i)("status") = "B" Or dtCredit.Rows(i)("status") = "E" Then
                Sch = dtCredit.Rows(i)("scheme")
                ' With an empty scheme or no '+', CrSchAmt is rate1*quantity, so the rate works
                ' out to rate1.
                If Sch = "" Or InStr(Sch, "+") = 0 Then
                    CrSchAmt = dtCredit.Rows(i)("rate1") * dtCredit.Rows(i)("quantity")
                Else
                    All1 = InStr(Sch, "+")
                    All2 = Len(LTrim(RTrim(Sch)))
                    mSC1 = Val(Mid(Sch, 1, All1 - 1))
                    mSC2 = Val(Mid(Sch, All1 + 1, All2))
                    TotAll = mSC1 + mSC2
                    CrSchAmt = 0
                    If TotAll > 0 Then
                        ' When both scheme parts are zero, CrSchAmt stays 0 and the rate becomes
                        ' 0. When quantity is 0, the rate from MR_GetSaleRate is kept.
                        CrSchAmt = mSC1 * dtCredit.Rows(i)("rate1") / TotAll * dtCredit.Rows(i)("quantity")
                    End If
                End If
                If dtCredit.Rows(i)("quantity") <> 0 Then
                    mCalRate = CrSchAmt / dtCredit.Rows(i)("quantity")
                End If
            Else
                ' Status P uses the difference rate2 minus rate1 as the rate.
                If dtCredit.Rows(i)("status") = "P" Then
                    mCalRate = dtCredit.Rows(i)("rate2") - dtCredit.Rows(i)("rate1")
                End If
            End If
            Dim sErrString As String = ""

            Dim mDiscount As Double = 0
            ' Both query branches select discountrs and DisForNet as 0, so the discount passed on
            ' here is 0.
            mDiscount = dtCredit.Rows(i)("discountrs") + dtCredit.Rows(i)("DisForNet")
            Dim mTaxamount As Double
            ' Besides the return value, pmsCalTaxAmt fills sErrString with records separated by
            ' "|PMS|". The fields of each record are separated by ";", and the loop below reads
            ' fields 0, 1, 2, 3, 5 and 6.
            mTaxamount = pmsCalTaxAmt(asCon, dtCredit.Rows(i)("taxper"), dtCredit.Rows(i)("quantity"), mCalRate, dtCredit.Rows(i)("mrp"), dtCredit.Rows(i)("freequantity"), dtCredit.Rows(i)("discountper"), 0, 0, 0, mDiscount, sErrString, dttaxplan, dttaxplanstructure, "PMS", 0, Nothing)
            Dim mTaxInvoiceValue As Double = 0
            Dim mRefValue As Double = 0
            mAmtOnRateDiffernce = 0
            If sErrString <> "" Then
                Dim TaxRows() As String
                ' mRefValue takes field 0 of the first record only. Fields 1 are summed into
                ' mTaxInvoiceValue.
                TaxRows = Split(sErrString, "|PMS|")
                For k As Integer = 0 To TaxRows.Length - 1
                    Taxsplit = Split(TaxRows(k), ";")
                    Dim strGstOrLegalname As String = ""
                    strGstOrLegalname = asFilterParty(dtparty, Val(Taxsplit(3)))
                    mTaxInvoiceValue = mTaxInvoiceValue + Val(Taxsplit(1))
                    If mRefValue = 0 Then mRefValue = Val(Taxsplit(0))
                    ' Column 8 gets 100 minus field 6, but only when field 6 is positive.
                    If Val(Taxsplit(6)) > 0 Then dtMain.Rows(CgToRow).Item(8) = Format(100 - Val(Taxsplit(6)), "#######0.00")
                    If Taxsplit(5) = "" Then dtMain.Rows(CgToRow).Item(9) = "0.00"
                    ' Type codes 0 and 2 accumulate field 1 into column 9 across the records of
                    ' this source row. Type 1 overwrites column 9 with its own field 1, and an
                    ' empty type sets column 9 to 0.00.
                    If (Val(Taxsplit(5)) = 0 Or Val(Taxsplit(5)) = 2) And Taxsplit(5) <> "" Then
                        mAmtOnRateDiffernce = mAmtOnRateDiffernce + Val(Taxsplit(1))
                        dtMain.Rows(CgToRow).Item(9) = Format(mAmtOnRateDiffernce, "#######0.00")

                    ElseIf Val(Taxsplit(5)) = 1 Then
                        dtMain.Rows(CgToRow).Item(9) = Format(Val(Taxsplit(1)), "#######0.00")
                    End If
                    If Taxsplit(5) <> "" Then
                        ' Type codes 3 and 4 add field 2 both to the group's difference total in
                        ' column 11 and to the overall mDisValue.
                        If Val(Taxsplit(5)) = 4 Or Val(Taxsplit(5)) = 3 Then
                            mTotDifferenceAmount = mTotDifferenceAmount + Val(Taxsplit(2))
                            dtMain.Rows(CgToRow).Item(11) = Format(mTotDifferenceAmount, "#######0.00")
                            mDisValue = mDisValue + Val(Taxsplit(2))
                        End If
                    End If
                Next
            End If
            ' Taxsplit here holds the last record split. When pmsCalTaxAmt returned no text for
            ' this row, that record comes from an earlier row. A non-empty type adds mRefValue to
            ' the group tax in column 10 and to the overall CGToValue.
            If Taxsplit(5) <> "" Then
                mTotTaxAmount = mTotTaxAmount + mRefValue
                dtMain.Rows(CgToRow).Item(10) = Format(mTotTaxAmount, "#######0.00")
                CGToValue = CGToValue + Val(mRefValue)
            End If
            ' Incrementing after the search makes the next row compare against every invoice
            ' stored so far.
            mTotalRecord = mTotalRecord + 1
        Next
        ' Row 1 receives the summary: distinct return invoices, note count, gross total, tax total
        ' and difference total.
        dtMain.Rows(1).Item(1) = mValue
        dtMain.Rows(1).Item(4) = mSrNo
        dtMain.Rows(1).Item(7) = Format(mTotAmt, "#######0.00")

        dtMain.Rows(1).Item(10) = Format(CGToValue, "#######0.00")
        dtMain.Rows(1).Item(11) = Format(mDisValue, "#######0.00")

    End Sub

End Module
