' Builds the GSTR-1 credit/debit-note rows for unregistered buyers in another state, adding them
' to a report table that the caller supplies. First it loads the tax plans, parties and companies,
' and reads the invoice-value threshold. It then refills the scratch table temp with one rate row
' per tax name. A union query collects sales-return credit notes and advance-payment refund
' journals, sorted so that lines belonging together sit next to each other. Two passes over that
' result follow: the first appends one dtMain row per group, and the second fills those rows in
' the same order and then writes the grand totals into row 1.
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Data.OleDb
Imports System.Math

Partial Module pmsMdlGSTReports
#Region "Functions - #MRs"

    ''' <summary>
    ''' dtMain must already hold exactly three rows (0 to 2): the appended rows are written from
    ''' index 3 on, and totals go to row 1. Under On Error Resume Next any failing statement is
    ''' skipped silently, so a later step may run with variables left at earlier values.
    ''' </summary>
    Private Sub MR_PrepairDataTableWithqueryGSTR10(ByVal dtMain As DataTable, ByVal FromDate As DateTime, ByVal ToDate As DateTime, ByVal asCon As OleDbConnection)
        On Error Resume Next
        Dim dtMoneyNote As New DataTable
        Dim drNewRow As DataRow
        Dim i As Double, iTaxAmt As Double, GrossAmt1 As Double, TaxableAmt18To28 As Double, RowTaxAmt As Double, TaxableAmt As Double
        Dim MnoAmt As Double, AdvancedSaleRate As Double, GrossAmt As Double, EpaidAmt As Double, discount As Double, d1 As Double
        Dim TotalInvoice As Integer, LastIndex As Integer, j As Integer, C As Integer, K As Integer, j1 As Integer, iSrNo As Integer
        Dim sSQL As String, sString As String, SqlStringAdded As String, TagDoctype As String, PreDoctype As String, LastCsNo As String
        Dim PreSrNo As String, TagInvoice As String, LastInvoice As String, TagRetInvDate As String, LastRetInvoice As String, ArrPer() As String
        Dim dtProduct As New DataTable, dtp As New DataTable, dtParty As New DataTable, dtCompany As New DataTable
        dtProduct = pmsFillTable("Select * from taxplan", asCon)
        ' The threshold is read from parameter2. If it is missing or not positive, 250000 is used
        ' instead, and only credit notes whose original sale gross exceeds it are kept.
        sSQL = "Select FieldValue1 as ugross from parameter2 where ucase(FieldName1)='GSTUNREGINVOICEVALUE'"
        dtMoneyNote = pmsFillTable(sSQL, asCon)
        If dtMoneyNote.Rows.Count > 0 Then
            If Val(dtMoneyNote.Rows(0)("ugross")) > 0 Then
                MnoAmt = dtMoneyNote.Rows(0)("ugross")
                dtMoneyNote.Dispose()
            Else
                MnoAmt = 250000
            End If
        Else
            MnoAmt = 250000
        End If
        dtp = pmsFillTable("select * from taxplanstructure", asCon)
        dtParty = pmsFillTable("select * from Party", asCon)
        dtCompany = pmsFillTable("select * from Company", asCon)
        Dim d2 As Object, d3 As Object, g1 As Object, g2 As Object, iRActMrp As Object
        Dim sString3 As String = ""
        ' The dates passed in are replaced here, so the query range always comes from P_Dt1 and
        ' P_Dt2.
        FromDate = P_Dt1 : ToDate = P_Dt2
        Dim ArrRetnoDistinst() As Object, d11 As Object = 0, h11 As Object = 0
        Dim dtCreditNote As New DataTable, dtTemp As New DataTable, dtTemp1 As New DataTable, dtp1 As New DataTable, dtNotResetTax As New DataTable
        ' temp is emptied before each run so that the rate lookup below holds only this run's tax
        ' names.
        sSQL = "delete * from temp"
        dtTemp = pmsFillTable(sSQL, asCon)
        ' Builds a comma-separated list of accounts whose structure has GSTTYPE 1. The list goes
        ' unquoted into the IN clauses below.
        dtp1 = pmsFillTable("select AccountNo from taxplanstructure where GSTTYPE=1", asCon)
        sString = ""
        For h11 = 0 To dtp1.Rows.Count - 1
            If sString = "" Then
                sString = dtp1.Rows(h11)("AccountNo").ToString
            Else
                sString = sString & "," & dtp1.Rows(h11)("AccountNo").ToString
            End If
        Next
        ' The first part of the union keeps tax plans outside that list with a non-zero gsttype.
        ' The second part gives plans inside the list half their percent, e.g. an 18 percent plan
        ' becomes 9.
        sSQL = "select distinct taxname,percent as per1,taxplanstructure.gsttype from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where  gsttype<>0 and percent > 0 "
        If sString.Length > 0 Then sSQL += " and account not in (" & sString & ") "
        SqlStringAdded = "select distinct taxname,percent/2 as per1,taxplanstructure.gsttype  from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where  percent > 0 "
        If sString.Length > 0 Then SqlStringAdded += " and account in (" & sString & ") "
        SqlStringAdded += " order by per1,taxname"
        dtTemp = pmsFillTable(sSQL & " union all " & SqlStringAdded, asCon)
        For h11 = 0 To dtTemp.Rows.Count - 1
            ' The percent is written with invariant culture so the decimal point stays "." in the
            ' SQL whatever the locale. Quotes in the tax name are doubled.
            sSQL = "insert into temp(dstring,ddouble,dinteger) values ('" & Replace(dtTemp.Rows(h11)(0).ToString, "'", "''") & "'," & Convert.ToString(dtTemp.Rows(h11)(1), System.Globalization.CultureInfo.InvariantCulture) & "," & dtTemp.Rows(h11)(2) & ")"
            dtTemp1 = pmsFillTable(sSQL, asCon)
        Next
        dtTemp.Dispose()
        dtTemp1.Dispose()


        ' Rows with no temp match, or with GST type 4, drop out, because the comparison with a
        ' null dinteger fails. The credit note's original invoice joins to sale with or without
        ' a "SALE-" or "TOUT-" prefix. Refunds are not checked against the invoice value limit.
        sString3 = "" +
                " SELECT 'C' as doctype,'' as invnature,'01-Sales Return' as REASONOFRETURN,iif(credit.PREGST=0,'N','Y') as gsttype,credit.creditno as invno,credit.csno , credit.creditdate as invdate " +
                " , credit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,   StateMaster.StateName, credit.gross, creditdetail.pno1 as ProductCode,  " +
                " product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, creditdetail.batchno, creditdetail.quantity, " +
                " creditdetail.quantityfree as freequantity, creditdetail.qtyrepl as repqty, creditdetail.taxtype as taxper, creditdetail.taxamount as tax,creditdetail.amount, " +
                " '' as orderno, Null as orderdate, creditdetail.discountper, 0 as discountrs, 0 as DisForNet, creditdetail.rate1 as rate, creditdetail.orgrate, creditdetail.status," +
                " creditdetail.scheme,creditdetail.rate1,creditdetail.rate2, creditdetail.mrp,0 as StateType, " +
                " creditdetail.RetInvno, creditdetail.RetInvDate,0 as  ReverseChargeBasis,temp.ddouble , temp.dinteger" +
                " FROM (((((credit LEFT JOIN creditdetail ON credit.creditno = creditdetail.creditno)" +
                " LEFT JOIN product ON creditdetail.pno1 = product.pno1)  " +
                " LEFT JOIN party ON credit.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode)" +
                " left join sale on (((ucase(left(creditdetail.retinvno,5))='SALE-' or ucase(left(creditdetail.retinvno,5))='TOUT-') and mid(creditdetail.retinvno,6,len(creditdetail.retinvno))=sale.invno) or creditdetail.retinvno=sale.invno))" +
                "LEFT JOIN temp ON creditdetail.taxtype = temp.dstring " +
                " where (party.bstno IS NULL OR  party.bstno = '') and Party.STATECODE <> '" & Replace(dtCompany.Rows(0)("STATECODE").ToString, "'", "''") & "' and sale.gross > " & MnoAmt & " and credit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  and temp.dinteger <> 4 " &
                " union all " &
                " SELECT DISTINCT 'R' as doctype,'' as invnature,'01-Sales Return' as REASONOFRETURN,iif(mjournal.PREGST=0,'N','Y') as gsttype,mjournal.mno as invno,mjournal.AutoInc as csno , " +
                " mjournal.mdate as invdate  ,  moneydetail.pcode as PartyCode, party.pname as PartyName, party.bstno,party.STATECODE,StateMaster.StateName, mjournaldetail.drAmount as gross, [money].ProductCode as ProductCode, " &
                " product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, '' as batchno,1 as quantity,0 as freequantity, 0 as repqty, [money].TaxPlanAdvance as taxper, " +
                " [money].AdvanceTaxAmount as tax,mjournaldetail.drAmount as amount,'' as orderno, " &
                " Null as orderdate,0 as discountper, 0 as discountrs, 0 as DisForNet, mjournaldetail.drAmount as rate, 0 as orgrate, '' as status, '' as scheme,0 as rate1,0 as rate2," +
                " mjournaldetail.drAmount as mrp,0 as StateType,[money].mno as Retinvno ,  [money].mdate as Retinvdate,0 as  ReverseChargeBasis,temp.ddouble , temp.dinteger " &
                " FROM (((((((moneydetail LEFT JOIN [MONEY] ON [MONEY].MNO=MONEYDETAIL.MNO) LEFT JOIN PARTY ON MONEYDETAIL.PCODE=PARTY.PCODE)" +
                " LEFT JOIN product ON [money].ProductCode = product.pno1) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) " &
                " left join adjustvalue on ((adjustvalue.tono = [money].mno and adjustvalue.type=11) or (adjustvalue.fromno = [money].mno and adjustvalue.type=15))) left join mjournal on [money].mno=mjournal.refundref)left join mjournaldetail on mjournal.mno=mjournaldetail.mno)LEFT JOIN temp ON " +
                " [money].TaxPlanAdvance = temp.dstring  " &
                " where (party.bstno IS NULL OR  party.bstno = '') and Party.STATECODE <> '" & Replace(dtCompany.Rows(0)("STATECODE").ToString, "'", "''") & "' " +
                " and [money].isAdvancePayment=1" +
                " and moneydetail.acctype='Cr' AND PARTY.ACCOUNTTYPE=1 and mjournaldetail.acctype='DR' and instr(mjournal.type,'REFUND')>0" +
                " and mjournal.mdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and temp.dinteger <> 4 "

        ' The sort puts all lines of one document, rate and original invoice next to each other,
        ' which both grouping passes depend on.
        dtCreditNote = pmsFillTable(sString3 & " order by invdate,csno,doctype,temp.ddouble,taxper,RetInvno,RetInvDate", asCon)

        TagDoctype = "" : PreDoctype = "" : LastCsNo = "" : PreSrNo = "" : TagInvoice = "" : LastInvoice = ""
        TagRetInvDate = "" : LastRetInvoice = ""
        iSrNo = 0 : j = 0 : C = 0 : TotalInvoice = 0
        i = 0.0# : iTaxAmt = 0.0# : GrossAmt1 = 0.0# : GrossAmt = 0.0# : TaxableAmt = 0.0# : EpaidAmt = 0.0# : TaxableAmt18To28 = 0.0# : RowTaxAmt = 0.0#

        ' First pass: each change of group key (original invoice, document number, doctype, gross,
        ' column 9 which is bstno, and temp rate) appends one empty dtMain row. The compare
        ' ignores case. For example, two lines of one credit note at 9 percent share a row, and a
        ' third line at 14 percent starts a new one.
        For K = 0 To dtCreditNote.Rows.Count - 1
            TagRetInvDate = dtCreditNote.Rows(K)("Retinvno").ToString & " " & dtCreditNote.Rows(K)("Invno").ToString & " " & dtCreditNote.Rows(K)("doctype").ToString & " " & dtCreditNote.Rows(K)("gross").ToString & " " & dtCreditNote.Rows(K)(9).ToString & " " & dtCreditNote.Rows(K)("ddouble")
            If UCase(TagRetInvDate) <> UCase(LastRetInvoice) Then
                drNewRow = dtMain.NewRow()
                dtMain.Rows.Add(drNewRow)
            End If
            LastRetInvoice = dtCreditNote.Rows(K)("Retinvno").ToString & " " & dtCreditNote.Rows(K)("Invno").ToString & " " & dtCreditNote.Rows(K)("doctype").ToString & " " & dtCreditNote.Rows(K)("gross").ToString & " " & dtCreditNote.Rows(K)(9).ToString & " " & dtCreditNote.Rows(K)("ddouble")
        Next

        ' LastIndex starts at 2 so that the first group increments it to 3, the first appended
        ' row. The second pass rebuilds the same keys in the same order, so it stays in step with
        ' the rows appended above.
        TagRetInvDate = "" : LastRetInvoice = "" : LastIndex = 2

        For K = 0 To dtCreditNote.Rows.Count - 1
            TagRetInvDate = dtCreditNote.Rows(K)("Retinvno").ToString & " " & dtCreditNote.Rows(K)("Invno").ToString & " " & dtCreditNote.Rows(K)("doctype").ToString & " " & dtCreditNote.Rows(K)("gross").ToString & " " & dtCreditNote.Rows(K)(9).ToString & " " & dtCreditNote.Rows(K)("ddouble")

            If UCase(TagRetInvDate) <> UCase(LastRetInvoice) Then
                LastIndex = LastIndex + 1
                ' Tax and column-10 taxable totals are per output row, so they restart at each new
                ' group.
                RowTaxAmt = 0 : TaxableAmt18To28 = 0
            End If

            LastRetInvoice = dtCreditNote.Rows(K)("Retinvno").ToString & " " & dtCreditNote.Rows(K)("Invno").ToString & " " & dtCreditNote.Rows(K)("doctype").ToString & " " & dtCreditNote.Rows(K)("gross").ToString & " " & dtCreditNote.Rows(K)(9).ToString & " " & dtCreditNote.Rows(K)("ddouble")

            TaxableAmt = 0.0#
            ' ToString never returns DBNull, so this branch is always taken and column 0 is always
            ' B2CL.
            If Not IsDBNull(dtCreditNote.Rows(K)("invnature").ToString) Then
                dtMain.Rows(LastIndex).Item(0) = "B2CL"
            Else
                dtMain.Rows(LastIndex).Item(0) = ""
            End If
            j1 = 0
            ' The array grows by one entry for every source row. The search checks only earlier
            ' entries, so C counts distinct original invoice numbers; for example, A, A, B gives C
            ' = 2.
            ReDim Preserve ArrRetnoDistinst(d11)
            ArrRetnoDistinst(d11) = dtCreditNote.Rows(K)("Retinvno").ToString
            While (j1 <= d11 - 1)
                If ArrRetnoDistinst(j1) = dtCreditNote.Rows(K)("Retinvno").ToString Then Exit While
                j1 += 1
            End While
            If j1 >= d11 Then C += 1
            dtMain.Rows(LastIndex).Item(1) = dtCreditNote.Rows(K)("invno")
            dtMain.Rows(LastIndex).Item(2) = Format(dtCreditNote.Rows(K)("invdate"), "dd-MMM-yyyy")
            dtMain.Rows(LastIndex).Item(3) = UCase(dtCreditNote.Rows(K)("doctype"))
            ' Strips a SALE- or TOUT- prefix, so SALE-123 is reported as 123.
            If UCase(Trim(Mid(dtCreditNote.Rows(K)("Retinvno"), 1, 5))) = "SALE-" Or UCase(Trim(Mid(dtCreditNote.Rows(K)("Retinvno"), 1, 5))) = "TOUT-" Then
                dtMain.Rows(LastIndex).Item(4) = Trim(Mid(dtCreditNote.Rows(K)("Retinvno"), 6, Len(dtCreditNote.Rows(K)("Retinvno").ToString)))
            Else
                dtMain.Rows(LastIndex).Item(4) = dtCreditNote.Rows(K)("Retinvno")
            End If
            dtMain.Rows(LastIndex).Item(5) = Format(dtCreditNote.Rows(K)("RetInvDate"), "dd-MMM-yyyy")
            ' State is written as code-name only when both parts are present; otherwise column 6
            ' stays empty.
            If Not IsDBNull(dtCreditNote.Rows(K)("StateCode")) And Not IsDBNull(dtCreditNote.Rows(K)("StateName")) Then
                dtMain.Rows(LastIndex).Item(6) = dtCreditNote.Rows(K)("StateCode") & "-" & dtCreditNote.Rows(K)("StateName")
            End If
            dtMain.Rows(LastIndex).Item(7) = Format(dtCreditNote.Rows(K)("gross"), "########0.00")
            dtMain.Rows(LastIndex).Item(12) = dtCreditNote.Rows(K)("gsttype")

            ' TotalInvoice counts changes of document number between consecutive rows, not
            ' distinct numbers across the whole result.
            TagInvoice = dtCreditNote.Rows(K)("Invno")
            If TagInvoice <> LastInvoice Then
                TotalInvoice += 1
            End If
            TagDoctype = UCase(dtCreditNote.Rows(K)("doctype"))
            ' Each document's gross is added once per run of its rows, and again when the doctype
            ' changes. This keeps multi-line documents from being summed per line.
            If TagInvoice <> LastInvoice Or TagDoctype <> PreDoctype Then
                GrossAmt += Val(dtCreditNote.Rows(K)("gross"))
            End If
            PreDoctype = UCase(dtCreditNote.Rows(K)("doctype"))

            LastInvoice = dtCreditNote.Rows(K)("InvNo")
            discount = 0.0#
            If Not IsDBNull(dtCreditNote.Rows(K)("orgrate")) Then discount = Val(dtCreditNote.Rows(K)("orgrate"))
            ' MR_GetSaleRate receives the original rate and an empty table. Its result stands
            ' unless the status rules below override it.
            AdvancedSaleRate = MR_GetSaleRate(discount, dtCreditNote.Rows(K)("rate"), dtNotResetTax)
            ' For statuses F, B and E the rate comes from the scheme. With scheme 10+2, g1 = 10
            ' and g2 = 2, giving rate1 × 10 / 12. A scheme without "+" makes g2 zero, so the rate
            ' stays rate1, and an empty scheme uses rate1 directly. Status P uses rate2 minus
            ' rate1.
            If dtCreditNote.Rows(K)("status") = "F" Or dtCreditNote.Rows(K)("status") = "B" Or dtCreditNote.Rows(K)("status") = "E" Then
                Dim objScheme As Object = dtCreditNote.Rows(K)("scheme")
                If objScheme = "" Then
                    d1 = dtCreditNote.Rows(K)("rate1") * dtCreditNote.Rows(K)("quantity")
                Else
                    d2 = InStr(objScheme, "+")
                    If d2 = 0 Then d2 = Len(objScheme) + 1
                    d3 = Len(Trim(objScheme))
                    g1 = Val(Mid(objScheme, 1, d2 - 1))
                    g2 = Val(Mid(objScheme, d2 + 1, d3))
                    iRActMrp = g1 + g2
                    d1 = 0
                    If iRActMrp > 0 Then d1 = (g1 * dtCreditNote.Rows(K)("rate1") / iRActMrp) * dtCreditNote.Rows(K)("quantity")
                End If
                AdvancedSaleRate = d1 / dtCreditNote.Rows(K)("quantity")
            Else
                If dtCreditNote.Rows(K)("status") = "P" Then AdvancedSaleRate = dtCreditNote.Rows(K)("rate2") - dtCreditNote.Rows(K)("rate1")
            End If
            Dim sString1 As String = ""

            Dim Discountval As Double = 0
            Discountval = dtCreditNote.Rows(K)("discountrs") + dtCreditNote.Rows(K)("DisForNet")
            ' pmsCalTaxAmt fills sString1 with tax segments separated by |PMS|. The fields inside
            ' each segment are separated by semicolons and read by position below.
            Dim dCalTax As Double = pmsCalTaxAmt(asCon, dtCreditNote.Rows(K)("taxper"), dtCreditNote.Rows(K)("quantity"), AdvancedSaleRate, dtCreditNote.Rows(K)("mrp"), dtCreditNote.Rows(K)("freequantity"), dtCreditNote.Rows(K)("discountper"), 0, 0, 0, Discountval, sString1, dtProduct, dtp, "PMS", 0, Nothing)
            Dim R As Double = 0.0#, dFirstAmt As Double = 0.0#
            TaxableAmt = 0.0#

            If sString1 <> "" Then
                Dim Arr() As String = Split(sString1, "|PMS|")
                For h As Integer = 0 To Arr.Length - 1
                    ArrPer = Split(Arr(h), ";")
                    Dim sStringParty As String = ""
                    sStringParty = asFilterParty(dtParty, Val(ArrPer(3)))
                    R += Val(ArrPer(1))
                    ' dFirstAmt keeps field 0 of the first segment that gives a non-zero value. It
                    ' feeds column 10 and GrossAmt1.
                    If dFirstAmt = 0 Then dFirstAmt = Val(ArrPer(0))
                    ' When field 6 is positive, column 8 gets 100 minus that field, e.g. 100 − 18
                    ' = 82.00.
                    If Val(ArrPer(6)) > 0 Then dtMain.Rows(LastIndex).Item(8) = Format(100 - Val(ArrPer(6)), "#######0.00")
                    If ArrPer(5) = "" Then dtMain.Rows(LastIndex).Item(9) = "0.00"
                    ' Field 5 chooses how column 9 is set. Codes 0 and 2 add field 1 to a sum that
                    ' restarts for every source row, code 1 replaces column 9 with field 1, and an
                    ' empty field writes 0.00. Because of the restart, column 9 reflects only the
                    ' group's last source row.
                    If (Val(ArrPer(5)) = 0 Or Val(ArrPer(5)) = 2) And ArrPer(5) <> "" Then
                        TaxableAmt = TaxableAmt + Val(ArrPer(1))
                        dtMain.Rows(LastIndex).Item(9) = Format(TaxableAmt, "#######0.00")
                    ElseIf Val(ArrPer(5)) = 1 Then
                        dtMain.Rows(LastIndex).Item(9) = Format(Val(ArrPer(1)), "#######0.00")
                    End If

                    If ArrPer(5) <> "" Then
                        ' Codes 3 and 4 carry tax: field 2 adds to the group's column-11 total and
                        ' to the grand tax total.
                        If Val(ArrPer(5)) = 4 Or Val(ArrPer(5)) = 3 Then
                            RowTaxAmt += Val(ArrPer(2))
                            dtMain.Rows(LastIndex).Item(11) = Format(RowTaxAmt, "#######0.00")
                            iTaxAmt = iTaxAmt + Val(ArrPer(2))
                        End If
                    End If
                Next
            End If

            ' ArrPer still holds the last segment here. When sString1 is empty it keeps the
            ' previous row's values.
            If ArrPer(5) <> "" Then
                TaxableAmt18To28 = TaxableAmt18To28 + dFirstAmt
                dtMain.Rows(LastIndex).Item(10) = Format(TaxableAmt18To28, "#######0.00")
                GrossAmt1 += Val(dFirstAmt)
            End If
            ' d11 tracks the number of source rows processed, which is the next free slot in
            ' ArrRetnoDistinst.
            d11 += 1
        Next

        ' Row 1 holds the grand totals: distinct original invoices in column 1, document count in
        ' column 4, gross in column 7, taxable in column 10 and tax in column 11.
        dtMain.Rows(1).Item(1) = C

        dtMain.Rows(1).Item(4) = TotalInvoice

        dtMain.Rows(1).Item(7) = Format(GrossAmt, "#######0.00")  'grand total of Gross Amount
        dtMain.Rows(1).Item(10) = Format(GrossAmt1, "#######0.00")
        dtMain.Rows(1).Item(11) = Format(iTaxAmt, "#######0.00")
    End Sub

#End Region

End Module
