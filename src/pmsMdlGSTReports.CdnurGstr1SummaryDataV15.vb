' Fills a report table with credit and refund documents for parties that have no GST number (a
' blank bstno) and whose state differs from the company's. It writes one output row per run of
' matching detail lines and puts running totals in row 1. The sub reads a threshold and the tax
' plans, then rebuilds the temp table as a lookup from tax name to rate and type. It queries
' credit notes and advance-refund journals in one union and walks the result twice: first to
' append blank rows to dtMain, then to fill them. Tax parts for each line come from
' mdlCommon.pmsCalTaxAmt as a packed string, which is split and summed into per-row and grand
' totals.
Imports System.Data.OleDb
Partial Module pmsMdlGSTReports

    Private Sub MR_PrepairDataTableWithqueryGSTR10_Vr1_5(ByVal dtMain As DataTable, ByVal FromDate As Date, ByVal ToDate As Date, ByVal asCon As OleDbConnection)
        ' Any runtime error continues at the next statement, so a failing step leaves its
        ' variables at their earlier values instead of stopping the report.
        On Error Resume Next
        Dim dttemp As New DataTable
        Dim dtRev As New DataTable
        Dim sale As Double
        Dim iRow, jRow As Integer
        Dim icount As Integer
        Dim tmpinvou As String
        Dim tmpinvouold As String
        Dim srrate As String
        Dim pername() As String
        Dim ds As Double
        Dim perm As Double
        Dim taxv As Double
        Dim dtaxPartyDetail As DataTable = New DataTable()
        Dim dtAddSplitSale As DataTable = New DataTable()
        Dim AftDis As Double
        Dim srrate1 As Double
        Dim orgrate As Double
        ' dtaxPartyDetail and dtTaxPlanStructure are loaded once here and passed to pmsCalTaxAmt
        ' for every detail line.
        dtaxPartyDetail = mdlCommon.pmsFillTable("Select * from taxplan", asCon)
        srrate = "Select FieldValue1 as ugross from parameter2 where ucase(FieldName1)='GSTUNREGINVOICEVALUE'"
        dtAddSplitSale = mdlCommon.pmsFillTable(srrate, asCon)
        ' The threshold ds comes from the parameter row only when its value is above zero; a
        ' missing row, or a value of zero or less, falls back to 250000. Only credit notes whose
        ' linked sale gross exceeds ds are kept.
        If dtAddSplitSale.Rows.Count > 0 Then
            If Val(dtAddSplitSale.Rows(0)("ugross")) > 0 Then
                ds = dtAddSplitSale.Rows(0)("ugross")
                dtAddSplitSale.Dispose()
            Else
                ds = 250000
            End If
        Else
            ds = 250000
        End If

        Dim dtTaxPlanStructure As DataTable = mdlCommon.pmsFillTable("select * from taxplanstructure", asCon)
        Dim dtParty As DataTable = mdlCommon.pmsFillTable("select * from Party", asCon)
        Dim dtCompany As DataTable = mdlCommon.pmsFillTable("select * from Company", asCon)
        Dim prevpageno, tmppageno, tmparcode, scheme, schemeqty As Object
        Dim asStr As String
        asStr = ""
        ' The date arguments are replaced by P_Dt1 and P_Dt2, so the range used in both query
        ' branches comes from those values, not from the caller.
        FromDate = P_Dt1
        ToDate = P_Dt2
        Dim ppageno() As Object
        prevpageno = 0
        tmppageno = 0
        tmparcode = 0
        Dim idtparaDetail As DataTable = New DataTable()
        Dim idtTemp As DataTable = New DataTable()
        Dim idtTempPer As DataTable = New DataTable()
        Dim dtSubAddReduSale As DataTable = New DataTable()
        Dim iRowTp As Integer
        ' temp is emptied before it is refilled, so rows from an earlier run cannot match the
        ' taxtype join below.
        asStr = "delete * from temp"
        idtparaDetail = mdlCommon.pmsFillTable(asStr, asCon)
        ' Each tax name maps to its percent and GST type. Accounts that have a type-1 structure
        ' line get half the percent (18 becomes 9) and are kept out of the first branch. Other
        ' accounts need a nonzero type, and names with a percent of zero or less are left out.
        asStr = "select distinct taxname,percent as per1,taxplanstructure.gsttype from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where account not in (select AccountNo from taxplanstructure where GSTTYPE=1) and gsttype<>0 and percent > 0 "
        asStr = asStr & " union all select distinct taxname,percent/2 as per1,taxplanstructure.gsttype  from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where account in (select AccountNo from taxplanstructure where GSTTYPE=1) and percent > 0 order by per1,taxname"

        Dim options As DataTable = mdlCommon.pmsFillTable(asStr, asCon)
        For iRowTp = 0 To options.Rows.Count - 1
            ' Single quotes in the tax name are doubled so the name can sit inside a SQL string
            ' literal; the percent and type are inserted as bare numbers.
            asStr = "insert into temp(dstring,ddouble,dinteger) values ('" & Replace(options.Rows(iRowTp).Item(0).ToString, "'", "''") & "'," & options.Rows(iRowTp).Item(1) & "," & options.Rows(iRowTp).Item(2) & ")"
            idtTemp = mdlCommon.pmsFillTable(asStr, asCon)
        Next iRowTp
        options.Dispose()
        idtTemp.Dispose()
        ' The union yields doctype C rows from credit note details and doctype R rows from refund
        ' journals tied to advance receipts. Both are limited to parties with a blank bstno in a
        ' state other than that of the first Company row, to dates within the range, and to a tax
        ' type whose temp type is not 4. Dates use #MM/dd/yyyy# with escaped slashes so Jet reads
        ' the month first whatever the culture.
        Dim asOthQ As String = ""

        ' A credit detail links to its sale either by the full RetInvno or by RetInvno minus a
        ' "SALE-" or "TOUT-" prefix. A tax type with no row in temp gives a null dinteger, which
        ' fails "<> 4", so that line is dropped.
        asOthQ = " SELECT 'C' as doctype,'' as invnature,'01-Sales Return' as REASONOFRETURN,iif(credit.PREGST=0,'N','Y') as gsttype,credit.creditno as invno,credit.csno , credit.creditdate as invdate  , credit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  " &
  " StateMaster.StateName, credit.gross, creditdetail.pno1 as ProductCode,  " &
  " product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, creditdetail.batchno, creditdetail.quantity, " &
  " creditdetail.quantityfree as freequantity, creditdetail.qtyrepl as repqty, creditdetail.taxtype as taxper, creditdetail.taxamount as tax,creditdetail.amount, " &
  " '' as orderno, Null as orderdate, creditdetail.discountper, 0 as discountrs, 0 as DisForNet, creditdetail.rate1 as rate, creditdetail.orgrate, creditdetail.status, creditdetail.scheme,creditdetail.rate1,creditdetail.rate2, creditdetail.mrp,0 as StateType, " &
  " creditdetail.RetInvno, creditdetail.RetInvDate,0 as  ReverseChargeBasis,temp.ddouble , temp.dinteger FROM (((((credit LEFT JOIN creditdetail ON credit.creditno = creditdetail.creditno) LEFT JOIN product ON creditdetail.pno1 = product.pno1) " &
  "  LEFT JOIN party ON credit.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) left join sale on (((ucase(left(creditdetail.retinvno,5))='SALE-' or ucase(left(creditdetail.retinvno,5))='TOUT-') and mid(creditdetail.retinvno,6,len(creditdetail.retinvno))=sale.invno) or creditdetail.retinvno=sale.invno))LEFT JOIN temp ON creditdetail.taxtype = temp.dstring " &
  " where (party.bstno IS NULL OR  party.bstno = '') and Party.STATECODE <> '" & Replace(dtCompany.Rows(0)("STATECODE").ToString, "'", "''") & "' and sale.gross > " & ds & " and credit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  and temp.dinteger <> 4 " &
  " union all " &
  " SELECT DISTINCT 'R' as doctype,'' as invnature,'01-Sales Return' as REASONOFRETURN,iif(mjournal.PREGST=0,'N','Y') as gsttype,mjournal.mno as invno,mjournal.AutoInc as csno ,  mjournal.mdate as invdate  ,  moneydetail.pcode as PartyCode, party.pname as PartyName, party.bstno,party.STATECODE,StateMaster.StateName, mjournaldetail.drAmount as gross, [money].ProductCode as ProductCode, " &
  " product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, '' as batchno,1 as quantity,0 as freequantity, 0 as repqty, [money].TaxPlanAdvance as taxper,  [money].AdvanceTaxAmount as tax,mjournaldetail.drAmount as amount,'' as orderno, " &
  " Null as orderdate,0 as discountper, 0 as discountrs, 0 as DisForNet, mjournaldetail.drAmount as rate, 0 as orgrate, '' as status, '' as scheme,0 as rate1,0 as rate2, mjournaldetail.drAmount as mrp,0 as StateType,[money].mno as Retinvno ,  [money].mdate as Retinvdate,0 as  ReverseChargeBasis,temp.ddouble , temp.dinteger " &
  " FROM (((((((moneydetail LEFT JOIN [MONEY] ON [MONEY].MNO=MONEYDETAIL.MNO) LEFT JOIN PARTY ON MONEYDETAIL.PCODE=PARTY.PCODE) LEFT JOIN product ON [money].ProductCode = product.pno1) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) " &
  " left join adjustvalue on ((adjustvalue.tono = [money].mno and adjustvalue.type=11) or (adjustvalue.fromno = [money].mno and adjustvalue.type=15))) left join mjournal on [money].mno=mjournal.refundref)left join mjournaldetail on mjournal.mno=mjournaldetail.mno)LEFT JOIN temp ON  [money].TaxPlanAdvance = temp.dstring  " &
  " where (party.bstno IS NULL OR  party.bstno = '') and Party.STATECODE <> '" & Replace(dtCompany.Rows(0)("STATECODE").ToString, "'", "''") & "'  and [money].isAdvancePayment=1 and moneydetail.acctype='Cr' AND PARTY.ACCOUNTTYPE=1 and mjournaldetail.acctype='DR' and instr(mjournal.type,'REFUND')>0 and mjournal.mdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and temp.dinteger <> 4 "

        ' The sort keeps lines of the same document, rate and return invoice next to each other,
        ' which the grouping loops below rely on, since they compare each row only with the one
        ' before it.
        Dim dtParaDetail As DataTable = mdlCommon.pmsFillTable(asOthQ + " order by invdate,csno,doctype,temp.ddouble,taxper,RetInvno,RetInvDate", asCon)

        Dim prevpara1() As String
        Dim prevpara2 As String = ""
        Dim prevpara4 As String = ""
        Dim prevpara5 As String = ""
        Dim prevpara6 As String = ""
        Dim runpara6 As String = ""

        Dim dsE As Double
        Dim i, j, k, l As Object
        Dim recordcount As Integer

        Dim tot4cper As Double
        Dim tot4bper As Double

        Dim tot9per As Double
        Dim tot14per As Double
        Dim tot4per As Double
        Dim tot4dper As Double

        'prepare data table
        For iRow = 0 To dtParaDetail.Rows.Count - 1
            ' The group key joins Retinvno, Invno, doctype, gross, column 9 (bstno in both
            ' branches) and the temp rate. A new dtMain row is appended whenever the key differs,
            ' ignoring case, from the previous row's key. Rows A, A, B, A give three groups, since
            ' only neighbours are compared.
            prevpara6 = dtParaDetail.Rows(iRow).Item("Retinvno").ToString & " " & dtParaDetail.Rows(iRow).Item("Invno").ToString & " " & dtParaDetail.Rows(iRow).Item("doctype").ToString & " " & dtParaDetail.Rows(iRow).Item("gross").ToString & " " & dtParaDetail.Rows(iRow).Item(9).ToString & " " & dtParaDetail.Rows(iRow).Item("ddouble")
            If UCase(prevpara6) <> UCase(runpara6) Then
                Dim drow As DataRow = dtMain.NewRow
                dtMain.Rows.Add(drow)
            End If
            runpara6 = dtParaDetail.Rows(iRow).Item("Retinvno").ToString & " " & dtParaDetail.Rows(iRow).Item("Invno").ToString & " " & dtParaDetail.Rows(iRow).Item("doctype").ToString & " " & dtParaDetail.Rows(iRow).Item("gross").ToString & " " & dtParaDetail.Rows(iRow).Item(9).ToString & " " & dtParaDetail.Rows(iRow).Item("ddouble")
        Next iRow

        prevpara6 = ""
        runpara6 = ""
        ' iRowTp starts at 2 and the first key change moves it to 3, so group n is written to row
        ' 2+n. This lines up with the rows appended above only when dtMain held three rows before
        ' the call.
        iRowTp = 2

        For iRow = 0 To dtParaDetail.Rows.Count - 1
            prevpara6 = dtParaDetail.Rows(iRow).Item("Retinvno").ToString & " " & dtParaDetail.Rows(iRow).Item("Invno").ToString & " " & dtParaDetail.Rows(iRow).Item("doctype").ToString & " " & dtParaDetail.Rows(iRow).Item("gross").ToString & " " & dtParaDetail.Rows(iRow).Item(9).ToString & " " & dtParaDetail.Rows(iRow).Item("ddouble")

            If UCase(prevpara6) <> UCase(runpara6) Then
                ' tot14per and tot4per sum over all detail lines of one group, so they restart
                ' only when a new group begins; tot4bper restarts for every line.
                iRowTp = iRowTp + 1
                tot14per = 0
                tot4per = 0
            End If
            runpara6 = dtParaDetail.Rows(iRow).Item("Retinvno").ToString & " " & dtParaDetail.Rows(iRow).Item("Invno").ToString & " " & dtParaDetail.Rows(iRow).Item("doctype").ToString & " " & dtParaDetail.Rows(iRow).Item("gross").ToString & " " & dtParaDetail.Rows(iRow).Item(9).ToString & " " & dtParaDetail.Rows(iRow).Item("ddouble")

            tot4bper = 0
            ' IsDBNull is given a String here, which is never DBNull, so column 0 is set to B2CL
            ' on each row.
            If Not IsDBNull(dtParaDetail.Rows(iRow).Item("invnature").ToString) Then
                dtMain.Rows(iRowTp).Item(0) = "B2CL"
            Else
                dtMain.Rows(iRowTp).Item(0) = ""

            End If

            icount = 0
            ' ppageno grows by one slot per detail line and holds every Retinvno seen. The loop
            ' scans the earlier slots, and tot4cper rises only when none matches, so it ends as
            ' the count of distinct return invoice numbers; S1, S2, S1 gives 2.
            ReDim Preserve ppageno(tmppageno)
            ppageno(tmppageno) = dtParaDetail.Rows(iRow).Item("Retinvno").ToString

            Do While icount <= tmppageno - 1
                If (ppageno(icount) = dtParaDetail.Rows(iRow).Item("Retinvno").ToString) Then
                    Exit Do
                Else
                    icount = icount + 1
                End If
            Loop
            If icount >= tmppageno Then
                tot4cper = tot4cper + 1
            End If

            dtMain.Rows(iRowTp).Item(1) = dtParaDetail.Rows(iRow).Item("invno")
            dtMain.Rows(iRowTp).Item(2) = Format(dtParaDetail.Rows(iRow).Item("invdate"), "dd-MMM-yyyy")
            dtMain.Rows(iRowTp).Item(3) = UCase(dtParaDetail.Rows(iRow).Item("doctype"))

            ' A leading SALE- or TOUT- prefix, matched without regard to case, is dropped and the
            ' rest trimmed, so SALE-1234 is shown as 1234; other values are copied unchanged.
            If UCase(LTrim(RTrim(Mid(dtParaDetail.Rows(iRow).Item("Retinvno"), 1, 5)))) = "SALE-" Or UCase(LTrim(RTrim(Mid(dtParaDetail.Rows(iRow).Item("Retinvno"), 1, 5)))) = "TOUT-" Then
                dtMain.Rows(iRowTp).Item(4) = LTrim(RTrim(Mid(dtParaDetail.Rows(iRow).Item("Retinvno"), 6, Len(dtParaDetail.Rows(iRow).Item("Retinvno").ToString))))
            Else
                dtMain.Rows(iRowTp).Item(4) = dtParaDetail.Rows(iRow).Item("Retinvno")
            End If
            dtMain.Rows(iRowTp).Item(5) = Format(dtParaDetail.Rows(iRow).Item("RetInvDate"), "dd-MMM-yyyy")

            ' The state column is written only when both state code and name are present, in
            ' code-name form.
            If Not IsDBNull(dtParaDetail.Rows(iRow).Item("StateCode")) And Not IsDBNull(dtParaDetail.Rows(iRow).Item("StateName")) Then
                dtMain.Rows(iRowTp).Item(6) = dtParaDetail.Rows(iRow).Item("StateCode") & "-" & dtParaDetail.Rows(iRow).Item("StateName")
            End If
            dtMain.Rows(iRowTp).Item(7) = Format(dtParaDetail.Rows(iRow).Item("gross"), "########0.00")
            ' Column 12 carries Y or N from the PREGST flag.
            dtMain.Rows(iRowTp).Item(12) = dtParaDetail.Rows(iRow).Item("gsttype")

            tmpinvou = dtParaDetail.Rows(iRow).Item("Invno")
            ' recordcount counts changes of invoice number between neighbouring rows. dsE adds a
            ' document's gross once per change of invoice number or doctype, so a note with
            ' several detail lines is counted once. Rows C 10 (500), C 10 (500), R 10 (300) add
            ' 500 and then 300, giving 800.
            If (tmpinvou <> prevpara2) Then
                recordcount = recordcount + 1
            End If

            tmpinvouold = UCase(dtParaDetail.Rows(iRow).Item("doctype"))
            If tmpinvou <> prevpara2 Or tmpinvouold <> prevpara4 Then
                dsE = dsE + Val(dtParaDetail.Rows(iRow).Item("gross"))
            End If
            prevpara4 = UCase(dtParaDetail.Rows(iRow).Item("doctype"))
            prevpara2 = dtParaDetail.Rows(iRow).Item("InvNo")

            orgrate = 0
            If Not IsDBNull(dtParaDetail.Rows(iRow).Item("orgrate")) Then
                orgrate = Val(dtParaDetail.Rows(iRow).Item("orgrate"))
            End If

            ' sale starts from MR_GetSaleRate with the original and billed rate. Status F, B or E
            ' then replaces it with the scheme-adjusted rate, and status P with rate2 minus rate1.
            sale = MR_GetSaleRate(orgrate, CDbl(dtParaDetail.Rows(iRow).Item("rate")), dtSubAddReduSale)
            If dtParaDetail.Rows(iRow).Item("status") = "F" Or dtParaDetail.Rows(iRow).Item("status") = "B" Or dtParaDetail.Rows(iRow).Item("status") = "E" Then
                scheme = dtParaDetail.Rows(iRow).Item("scheme")
                If scheme = "" Or InStr(scheme, "+") = 0 Then
                    AftDis = dtParaDetail.Rows(iRow).Item("rate1") * dtParaDetail.Rows(iRow).Item("quantity")
                Else
                    ' A scheme written k+l charges k units out of every k+l. With scheme 10+2,
                    ' rate1 50 and quantity 12, AftDis is 10*50/12*12 = 500 and sale becomes
                    ' 500/12, about 41.67. Without a plus sign sale equals rate1; with quantity
                    ' zero the earlier sale value stays.
                    i = InStr(scheme, "+")
                    j = Len(LTrim(RTrim(scheme)))
                    k = Val(Mid(scheme, 1, i - 1))
                    l = Val(Mid(scheme, i + 1, j))
                    schemeqty = k + l
                    AftDis = 0
                    If schemeqty > 0 Then
                        AftDis = (k * dtParaDetail.Rows(iRow).Item("rate1")) / (schemeqty) * dtParaDetail.Rows(iRow).Item("quantity")
                    End If
                End If
                If dtParaDetail.Rows(iRow).Item("quantity") <> 0 Then
                    sale = AftDis / (dtParaDetail.Rows(iRow).Item("quantity"))
                End If
            Else
                If dtParaDetail.Rows(iRow).Item("status") = "P" Then
                    sale = dtParaDetail.Rows(iRow).Item("rate2") - dtParaDetail.Rows(iRow).Item("rate1")
                End If
            End If

            ' prevpara5 is cleared before pmsCalTaxAmt and read after it, so this line's tax parts
            ' are counted only when the call leaves it non-empty.
            prevpara5 = ""
            AftDis = 0
            ' Both discount fields are the constant 0 in each query branch, so AftDis passes zero
            ' as the amount discount here.
            AftDis = dtParaDetail.Rows(iRow).Item("discountrs") + dtParaDetail.Rows(iRow).Item("DisForNet")

            taxv = mdlCommon.pmsCalTaxAmt(asCon, dtParaDetail.Rows(iRow).Item("taxper"), dtParaDetail.Rows(iRow).Item("quantity"), sale, CDbl(dtParaDetail.Rows(iRow).Item("mrp")), dtParaDetail.Rows(iRow).Item("freequantity"), dtParaDetail.Rows(iRow).Item("discountper"), 0, 0, 0, AftDis, prevpara5, dtaxPartyDetail, dtTaxPlanStructure, "PMS", 0, Nothing)
            srrate1 = 0
            perm = 0
            tot4bper = 0
            If prevpara5 <> "" Then
                ' The result holds entries separated by |PMS|, each a semicolon list. Field 0 is
                ' taken as perm from the first entry where it is non-zero, and field 1 is summed.
                ' Field 3 selects a party, field 6 above zero sets column 8 to 100 minus it, and
                ' field 5 decides how fields 1 and 2 are placed.
                pername = Split(prevpara5, "|PMS|")
                For jRow = 0 To pername.Length - 1
                    prevpara1 = Split(pername(jRow), ";")

                    Dim strpartyname As String = ""
                    strpartyname = mdlCommon.asFilterParty(dtParty, Val(prevpara1(3)))

                    srrate1 = srrate1 + Val(prevpara1(1))
                    If perm = 0 Then
                        perm = Val(prevpara1(0))
                    End If
                    If Val(prevpara1(6)) > 0 Then
                        dtMain.Rows(iRowTp).Item(8) = Format(100 - Val(prevpara1(6)), "#######0.00")
                    End If


                    ' A field 5 of 0 or 2 sums field 1 over this line's entries into column 9; a 1
                    ' writes that entry's field 1 alone, and an empty value writes 0.00. Later
                    ' entries overwrite earlier ones, and a later line in the same group
                    ' overwrites column 9 again.
                    If prevpara1(5) = "" Then dtMain.Rows(iRowTp).Item(9) = "0.00"
                    If (Val(prevpara1(5)) = 0 Or Val(prevpara1(5)) = 2) And prevpara1(5) <> "" Then
                        tot4bper = tot4bper + Val(prevpara1(1))
                        dtMain.Rows(iRowTp).Item(9) = Format(tot4bper, "#######0.00")
                    Else
                        If (Val(prevpara1(5)) = 1) Then dtMain.Rows(iRowTp).Item(9) = Format(Val(prevpara1(1)), "#######0.00")
                    End If
                    If prevpara1(5) <> "" Then
                        ' A field 5 of 3 or 4 adds field 2 to the group total shown in column 11
                        ' and to the grand total tot9per.
                        If (Val(prevpara1(5)) = 4 Or Val(prevpara1(5)) = 3) Then
                            tot14per = tot14per + Val(prevpara1(2))
                            dtMain.Rows(iRowTp).Item(11) = Format(tot14per, "#######0.00")
                            tot9per = tot9per + Val(prevpara1(2))
                        End If
                    End If

                Next

            End If

            ' prevpara1 is the last entry parsed, which can come from an earlier line when this
            ' line produced no entries. When its field 5 is set, perm goes into the group total in
            ' column 10 and into the grand total tot4dper.
            If prevpara1(5) <> "" Then
                tot4per = tot4per + perm
                dtMain.Rows(iRowTp).Item(10) = Format(tot4per, "#######0.00")

                tot4dper = tot4dper + Val(perm)
            End If

            ' tmppageno counts processed lines and is the next free slot of ppageno.
            tmppageno = tmppageno + 1


        Next iRow
        ' Row 1 receives the grand totals: distinct return invoices in column 1, the invoice count
        ' in column 4, the gross sum in column 7 and the tax sums in columns 10 and 11.
        dtMain.Rows(1).Item(1) = tot4cper
        dtMain.Rows(1).Item(4) = recordcount

        dtMain.Rows(1).Item(7) = Format(dsE, "#######0.00")
        dtMain.Rows(1).Item(10) = Format(tot4dper, "#######0.00")
        dtMain.Rows(1).Item(11) = Format(tot9per, "#######0.00")


    End Sub
End Module
