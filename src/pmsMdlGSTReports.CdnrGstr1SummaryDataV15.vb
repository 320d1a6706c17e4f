' Builds a credit/debit-note summary in a caller-supplied DataTable from credit notes and
' advance-refund journals, using Access-style SQL over an OleDb connection. The procedure first
' rebuilds the scratch table temp with each tax name's rate and gsttype. It then runs one union
' query joined to temp. A first pass appends one dtMain row for each run of consecutive rows that
' share a grouping key. A second pass walks the same runs to fill those rows, using pmsCalTaxAmt
' to split each line into taxable, non-taxable and cess parts, and it writes the period totals to
' row 1.
Imports CrystalDecisions.CrystalReports.Engine
Imports Newtonsoft.Json
Imports System.Data.OleDb
Imports System.IO.Compression

Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' Fills dtMain from row 3 onward, one row per group, and puts the totals in row 1. The second
    ''' pass writes group n to row n+2, so it lines up with the rows appended by the first pass only
    ''' when dtMain arrives with exactly three rows.
    ''' </summary>
    Private Sub MR_PrepairDataTableWithqueryGSTR4_Vr1_5(ByVal dtMain As DataTable, ByVal FromDate As Date, ByVal ToDate As Date, ByVal asCon As OleDbConnection)
        ' A failing statement, such as a failed query or a bad cast, ends the preparation with its
        ' message; the rows written before it stay in dtMain.
        On Error GoTo DataFailed
        Dim dtTaxVal As New DataTable
        Dim dtHsnQty As New DataTable
        Dim dtHsnVal As New DataTable
        Dim dtAdValue As New DataTable
        Dim DrNewRow As DataRow
        Dim dCess As Double, dTotCessAmt As Double, dTotalInvValue As Double, dTaxValue As Double, dTxCTValue As Double
        Dim dNonTaxAmt As Double, dCValue As Double, dCessTot As Double, dis As Double, dTxVal As Double
        Dim InvGroup As Integer, INgrp As Integer, hh As Integer, lcount As Integer, iRow As Integer, RemoveGroup As Integer
        Dim Taxplan As String, strQuery As String, asPcode As String, asPcodePrev As String
        Dim strSection As String, asGSTRegNo As String, strNewInvno As String, strOldInvno As String
        Dim strGroupBy As String, NewGroup As String
        Dim dtTaxPlan As New DataTable
        Dim dtTaxPlanStructure As New DataTable
        Dim dtParty As New DataTable
        Dim dtCompany As New DataTable
        ' The whole tax plan and structure tables go to pmsCalTaxAmt for every line, and dtParty
        ' goes to asFilterParty, so each is read only once here.
        dtTaxPlan = mdlCommon.pmsFillTable("Select * from taxplan", asCon)
        dtTaxPlanStructure = mdlCommon.pmsFillTable("select * from taxplanstructure", asCon)
        dtParty = mdlCommon.pmsFillTable("select * from Party", asCon)
        dtCompany = mdlCommon.pmsFillTable("select * from Company", asCon)

        Dim asSchemes, dtPlusPos, dtSchemeLen, dtQtyNo, dtQtyFree, dtSchemeSum As Object
        Dim asQry As String

        asQry = ""
        ' The period always comes from P_Dt1 and P_Dt2; whatever dates the caller passes are
        ' replaced before any query uses them.
        FromDate = CDate(JK_ModCommonForAll.P_Dt1)
        ToDate = CDate(JK_ModCommonForAll.P_Dt2)
        Dim Rno() As Object = Nothing
        Dim i As Object = 0
        Dim j As Object = 0
        Dim k As Object = 0
        Dim dRate As Double
        Dim dtGSTCons As New DataTable
        Dim dtTemp As New DataTable
        Dim dtHsnMain As New DataTable
        Dim dtTaxRate As New DataTable


        ' temp must be emptied before it is refilled. Left-over rows for the same tax name would
        ' match the later joins more than once and repeat source lines.
        Taxplan = "delete * from temp"
        dtTemp = mdlCommon.pmsFillTable(Taxplan, asCon)
        Dim strInvPrice() As String
        Dim rtkk As DataTable


        ' Plans whose account has a structure row with GSTTYPE=1 are stored at half their percent,
        ' so a 18 percent plan becomes 9. Other plans keep their full percent but only for
        ' structure rows with a non-zero gsttype. Zero-percent plans are left out of both.
        Taxplan = "select distinct taxname,percent as per1,taxplanstructure.gsttype from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where account not in (select AccountNo from taxplanstructure where GSTTYPE=1) and gsttype<>0 and percent > 0 "
        strQuery = "select distinct taxname,percent/2 as per1,taxplanstructure.gsttype  from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where account in (select AccountNo from taxplanstructure where GSTTYPE=1) and percent > 0 order by per1,taxname"

        ' Each resulting row becomes one temp row of tax name (dstring), rate (ddouble) and
        ' gsttype (dinteger), which the main query joins on the line's tax name.
        dtTemp = pmsFillTable(Taxplan & " union all " & strQuery, asCon)

        For k = 0 To dtTemp.Rows.Count - 1 Step 1
            ' Quotes in the tax name are doubled so the literal survives the INSERT. The rate and
            ' gsttype are concatenated unquoted as numbers.
            Taxplan = "insert into temp(dstring,ddouble,dinteger) values ('" & Replace(dtTemp.Rows(k).Item(0).ToString, "'", "''") & "'," & dtTemp.Rows(k).Item(1) & "," & dtTemp.Rows(k).Item(2) & ")"
            dtHsnMain = pmsFillTable(Taxplan, asCon)
        Next k
        dtTemp.Dispose()
        dtHsnMain.Dispose()

        ' 'C' rows come from credit notes and 'R' rows from refund journals on advance payments.
        ' Both keep only parties with a GSTIN, dates inside the period, and taxes whose gsttype is
        ' not 4. Refund rows that are exact duplicates are dropped.
        asQry = " SELECT   'C' as doctype,'01-Sales Return' as REASONOFRETURN,iif(credit.PREGST=0,'N','Y') as gsttype,credit.creditno as invno,credit.csno , credit.creditdate as invdate  ," _
             & " credit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE," _
             & "  StateMaster.StateName, credit.gross, creditdetail.pno1 as ProductCode, " _
             & " product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, creditdetail.batchno, creditdetail.quantity, " _
             & " creditdetail.quantityfree as freequantity, creditdetail.qtyrepl as repqty, creditdetail.taxtype as taxper, creditdetail.taxamount as tax,creditdetail.amount, " _
             & " '' as orderno, Null as orderdate, creditdetail.discountper, 0 as discountrs, 0 as DisForNet, creditdetail.rate1 as rate, creditdetail.orgrate," _
             & " creditdetail.status, creditdetail.scheme,creditdetail.rate1,creditdetail.rate2,creditdetail.mrp,0 as StateType, creditdetail.RetInvno, creditdetail.RetInvDate,0 as " _
             & " ReverseChargeBasis,temp.ddouble , temp.dinteger FROM ((((credit LEFT JOIN creditdetail ON credit.creditno = creditdetail.creditno)" _
             & " LEFT JOIN product ON creditdetail.pno1 = product.pno1) " _
             & " LEFT JOIN party ON credit.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN temp" _
             & " ON creditdetail.taxtype = temp.dstring  where party.bstno <> '' and credit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and temp.dinteger <> 4 " _
             & " union all SELECT DISTINCT 'R' as doctype,'01-Sales Return' as REASONOFRETURN,iif(mjournal.PREGST=0,'N','Y') as gsttype,mjournal.mno as invno,mjournal.AutoInc as csno , " _
             & " mjournal.mdate as invdate  ,  moneydetail.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE," _
             & "StateMaster.StateName, mjournaldetail.drAmount as gross, [money].ProductCode as ProductCode, " _
             & " product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, '' as batchno,1 as quantity,0 as freequantity, 0 as repqty," _
             & " [money].TaxPlanAdvance as taxper, " _
             & " [money].AdvanceTaxAmount as tax,mjournaldetail.drAmount as amount,'' as orderno, " _
             & " Null as orderdate,0 as discountper, 0 as discountrs, 0 as DisForNet," _
             & " mjournaldetail.drAmount as rate, 0 as orgrate, '' as status, '' as scheme,0 as rate1,0 as rate2," _
             & " mjournaldetail.drAmount as mrp,0 as StateType,[money].mno as Retinvno ,  [money].mdate as Retinvdate,0 as " _
             & " ReverseChargeBasis,temp.ddouble , temp.dinteger" _
             & " FROM (((((((moneydetail LEFT JOIN [MONEY] ON [MONEY].MNO=MONEYDETAIL.MNO) LEFT JOIN PARTY ON" _
             & " MONEYDETAIL.PCODE=PARTY.PCODE) LEFT JOIN product ON [money].ProductCode = product.pno1) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) " _
             & "  left join adjustvalue on ((adjustvalue.tono = [money].mno and adjustvalue.type=11) or (adjustvalue.fromno = [money].mno and adjustvalue.type=15))) left join mjournal on [money].mno=mjournal.refundref)" _
             & "left join mjournaldetail on mjournal.mno=mjournaldetail.mno)LEFT JOIN temp ON " _
             & " [money].TaxPlanAdvance = temp.dstring    where party.bstno <> '' and [money].isAdvancePayment=1 and moneydetail.acctype='Cr' AND PARTY.ACCOUNTTYPE=1 and mjournaldetail.acctype='DR'" _
             & " and instr(mjournal.type,'REFUND')>0 and mjournal.mdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and temp.dinteger <> 4 "
        ' Groups are runs of adjacent rows in this order. The order does not sort by the grouping
        ' key, so a key that comes back after a different key starts a new output row.
        dtGSTCons = pmsFillTable(asQry & " order by invdate,csno,doctype,temp.ddouble,taxper,RetInvno,RetInvDate", asCon)
        asPcode = ""
        asPcodePrev = ""
        strSection = ""
        asGSTRegNo = ""
        strNewInvno = ""
        strOldInvno = ""
        strGroupBy = ""
        NewGroup = ""

        RemoveGroup = 0
        hh = 0
        lcount = 0
        InvGroup = 0
        dCess = 0
        dTotCessAmt = 0
        dTotalInvValue = 0
        dCValue = 0
        dNonTaxAmt = 0
        dCessTot = 0
        dTaxValue = 0
        dTxCTValue = 0
        ' This first pass only adds empty rows, one for each change of key. Its key expression
        ' must match the one in the second pass exactly, or the second pass would address rows
        ' that were never added.
        For iRow = 0 To dtGSTCons.Rows.Count - 1
            ' Item(9) is STATECODE by its position in the select list. The comparison below uses
            ' UCase, so keys that differ only in letter case form one group.
            strGroupBy = dtGSTCons.Rows(iRow).Item("bstno").ToString & " " & dtGSTCons.Rows(iRow).Item("Retinvno").ToString & " " & dtGSTCons.Rows(iRow).Item("Invno").ToString & " " & dtGSTCons.Rows(iRow).Item("doctype").ToString & " " & dtGSTCons.Rows(iRow).Item("gross").ToString & " " & dtGSTCons.Rows(iRow).Item(9).ToString & " " & dtGSTCons.Rows(iRow).Item("ddouble")
            If UCase(strGroupBy) <> UCase(NewGroup) Then
                DrNewRow = dtMain.NewRow
                dtMain.Rows.Add(DrNewRow)
            End If
            NewGroup = dtGSTCons.Rows(iRow).Item("bstno").ToString & " " & dtGSTCons.Rows(iRow).Item("Retinvno").ToString & " " & dtGSTCons.Rows(iRow).Item("Invno").ToString & " " & dtGSTCons.Rows(iRow).Item("doctype").ToString & " " & dtGSTCons.Rows(iRow).Item("gross").ToString & " " & dtGSTCons.Rows(iRow).Item(9).ToString & " " & dtGSTCons.Rows(iRow).Item("ddouble")
        Next iRow
        strGroupBy = ""
        NewGroup = ""
        ' Starting at 2 means the first key change moves INgrp to 3, the first row appended above.
        INgrp = 2
        For iRow = 0 To dtGSTCons.Rows.Count - 1
            strGroupBy = dtGSTCons.Rows(iRow).Item("bstno").ToString & " " & dtGSTCons.Rows(iRow).Item("Retinvno").ToString & " " & dtGSTCons.Rows(iRow).Item("Invno").ToString & " " & dtGSTCons.Rows(iRow).Item("doctype").ToString & " " & dtGSTCons.Rows(iRow).Item("gross").ToString & " " & dtGSTCons.Rows(iRow).Item(9).ToString & " " & dtGSTCons.Rows(iRow).Item("ddouble")
            If UCase(strGroupBy) <> UCase(NewGroup) Then
                INgrp = INgrp + 1
                ' The tax value and cess running totals are per group. They are reset only when a
                ' new group begins, so every row of a group adds to the same figures.
                dTxCTValue = 0
                dTaxValue = 0
            End If
            NewGroup = dtGSTCons.Rows(iRow).Item("bstno").ToString & " " & dtGSTCons.Rows(iRow).Item("Retinvno").ToString & " " & dtGSTCons.Rows(iRow).Item("Invno").ToString & " " & dtGSTCons.Rows(iRow).Item("doctype").ToString & " " & dtGSTCons.Rows(iRow).Item("gross").ToString & " " & dtGSTCons.Rows(iRow).Item(9).ToString & " " & dtGSTCons.Rows(iRow).Item("ddouble")
            dNonTaxAmt = 0
            k = 0
            dtMain.Rows(INgrp).Item(0) = dtGSTCons.Rows(iRow).Item("bstno")

            Dim k1 As Integer = 0
            ' Rno grows by one slot for each source row and holds every Retinvno seen so far. The
            ' loop checks only the earlier slots 0 to j-1.
            ReDim Preserve Rno(j)
            Rno(j) = dtGSTCons.Rows(iRow).Item("Retinvno").ToString
            While k1 <= j - 1
                If Rno(k1) = dtGSTCons.Rows(iRow).Item("Retinvno").ToString Then
                    Exit While
                End If
                k1 = k1 + 1
            End While

            ' k1 reaches j only when no earlier row had this Retinvno, so lcount ends as the
            ' number of distinct Retinvno values.
            If k1 >= j Then
                lcount = lcount + 1
            End If


            dtMain.Rows(INgrp).Item(1) = dtGSTCons.Rows(iRow).Item("PartyName")

            ' A "SALE-" or "TOUT-" prefix is dropped, ignoring case and surrounding spaces, so
            ' "SALE-123" is written as "123". Other numbers are copied unchanged.
            If UCase(LTrim(RTrim(Mid(dtGSTCons.Rows(iRow).Item("Retinvno").ToString, 1, 5)))) = "SALE-" Or UCase(LTrim(RTrim(Mid(dtGSTCons.Rows(iRow).Item("Retinvno").ToString, 1, 5)))) = "TOUT-" Then
                dtMain.Rows(INgrp).Item(2) = LTrim(RTrim(Mid(dtGSTCons.Rows(iRow).Item("Retinvno").ToString, 6, Len(dtGSTCons.Rows(iRow).Item("Retinvno").ToString))))
            Else
                dtMain.Rows(INgrp).Item(2) = dtGSTCons.Rows(iRow).Item("Retinvno")
            End If

            If Not IsDBNull(dtGSTCons.Rows(iRow).Item("Retinvdate")) Then
                dtMain.Rows(INgrp).Item(3) = Format(dtGSTCons.Rows(iRow).Item("Retinvdate"), "dd-MMM-yyyy")
            End If
            dtMain.Rows(INgrp).Item(4) = dtGSTCons.Rows(iRow).Item("Invno")
            dtMain.Rows(INgrp).Item(5) = Format(dtGSTCons.Rows(iRow).Item("InvDate"), "dd-MMM-yyyy")
            dtMain.Rows(INgrp).Item(6) = UCase(dtGSTCons.Rows(iRow).Item("doctype"))
            ' The state appears only when both code and name are present, for example code 7 and
            ' name X give "7-X".
            If Not (IsDBNull(dtGSTCons.Rows(iRow).Item("StateCode"))) And Not IsDBNull(dtGSTCons.Rows(iRow).Item("StateName")) Then
                dtMain.Rows(INgrp).Item(7) = dtGSTCons.Rows(iRow).Item("StateCode") & "-" & dtGSTCons.Rows(iRow).Item("StateName")
            End If

            dtMain.Rows(INgrp).Item(8) = Format(dtGSTCons.Rows(iRow).Item("gross"), "########0.00")
            dtMain.Rows(INgrp).Item(13) = dtGSTCons.Rows(iRow).Item("gsttype")
            strNewInvno = dtGSTCons.Rows(iRow).Item("Invno")
            ' InvGroup counts changes of Invno between adjacent rows. A credit note and a refund
            ' with the same number, if adjacent, count once.
            If strNewInvno <> strOldInvno Then
                InvGroup = InvGroup + 1
            End If

            asPcode = UCase(dtGSTCons.Rows(iRow).Item("doctype"))
            ' Gross is added once per run of the same Invno and doctype, so a credit note with
            ' three lines of gross 500 adds 500, not 1500.
            If strNewInvno <> strOldInvno Or asPcode <> asPcodePrev Then
                dCValue = dCValue + Val(dtGSTCons.Rows(iRow).Item("gross"))
            End If


            asPcodePrev = UCase(dtGSTCons.Rows(iRow).Item("doctype"))
            strOldInvno = dtGSTCons.Rows(iRow).Item("InvNo")

            ' Fetches the plan rows for this line's tax name, with the party whose pcode is the
            ' plan account, in orderby order. MR_GetSaleRate uses them.
            Taxplan = "select taxplan.* , party.* from  (taxplan left join party on party.pcode=taxplan.account) where taxname ='" & Replace(LTrim(RTrim(dtGSTCons.Rows(iRow).Item("taxper").ToString)), "'", "''") & "' order by orderby"
            dtTaxRate = mdlCommon.pmsFillTable(Taxplan, asCon)
            dis = 0

            If Not IsDBNull(dtGSTCons.Rows(iRow).Item("orgrate")) Then
                dis = Val(dtGSTCons.Rows(iRow).Item("orgrate"))
            End If

            ' The rate starts from MR_GetSaleRate on orgrate, rate and those plan rows. Statuses
            ' F, B, E and P replace it below.
            dRate = MR_GetSaleRate(dis, dtGSTCons.Rows(iRow).Item("rate"), dtTaxRate)

            ' For statuses F, B and E the rate is spread over paid and free units. With scheme
            ' "10+2", rate1 100 and quantity 12, the value is 10*100/12*12 = 1000 and dRate =
            ' 1000/12 = 83.33. An empty scheme, or one without "+", gives rate1 * quantity.
            If dtGSTCons.Rows(iRow).Item("status").ToString = "F" Or dtGSTCons.Rows(iRow).Item("status").ToString = "B" Or dtGSTCons.Rows(iRow).Item("status").ToString = "E" Then

                asSchemes = dtGSTCons.Rows(iRow).Item("scheme").ToString

                If asSchemes = "" Or InStr(asSchemes, "+") = 0 Then
                    dTxVal = (dtGSTCons.Rows(iRow).Item("rate1") * dtGSTCons.Rows(iRow).Item("quantity"))
                Else
                    dtPlusPos = InStr(asSchemes, "+")
                    dtSchemeLen = Len(LTrim(RTrim(asSchemes)))
                    dtQtyNo = Val(Mid(asSchemes, 1, dtPlusPos - 1))
                    dtQtyFree = Val(Mid(asSchemes, dtPlusPos + 1, dtSchemeLen))
                    dtSchemeSum = dtQtyNo + dtQtyFree
                    dTxVal = 0
                    If dtSchemeSum > 0 Then
                        dTxVal = ((dtQtyNo * dtGSTCons.Rows(iRow).Item("rate1")) / dtSchemeSum) * dtGSTCons.Rows(iRow).Item("quantity")
                    End If

                End If

                dRate = (dTxVal / dtGSTCons.Rows(iRow).Item("quantity"))
            Else
                If dtGSTCons.Rows(iRow).Item("status").ToString = "P" Then
                    ' For status P the rate is the gap between rate2 and rate1, for example 120
                    ' and 100 give 20.
                    dRate = dtGSTCons.Rows(iRow).Item("rate2") - dtGSTCons.Rows(iRow).Item("rate1")
                End If
            End If
            Dim strQueFirst As String
            strQueFirst = ""
            Dim dtDiscount As Double, dTaxAmount As Double
            dtDiscount = 0
            ' Both query branches select 0 for discountrs and DisForNet, so this sum is 0 for
            ' every row.
            dtDiscount = dtGSTCons.Rows(iRow).Item("discountrs") + dtGSTCons.Rows(iRow).Item("DisForNet")
            dTaxAmount = pmsCalTaxAmt(asCon, dtGSTCons.Rows(iRow).Item("taxper"), dtGSTCons.Rows(iRow).Item("quantity"), dRate, dtGSTCons.Rows(iRow).Item("mrp"), dtGSTCons.Rows(iRow).Item("freequantity"), dtGSTCons.Rows(iRow).Item("discountper"), 0, 0, 0, dtDiscount, strQueFirst, dtTaxPlan, dtTaxPlanStructure, "PMS")

            Dim dTotal As Double, dTaxTY As Double
            dTotal = 0
            dTaxTY = 0
            dNonTaxAmt = 0

            ' When strQueFirst comes back non-empty, it is split into entries on "|PMS|" and each
            ' entry into fields on ";". The loop reads fields 0 to 6 by position.
            If strQueFirst <> "" Then
                Dim strTaxPer() As String = Split(strQueFirst, "|PMS|")
                For l As Integer = 0 To strTaxPer.Length - 1 Step 1
                    strInvPrice = Split(strTaxPer(l), ";")

                    Dim strParty As String
                    strParty = ""
                    strParty = asFilterParty(dtParty, CLng(Val(strInvPrice(3))))
                    dTotal = dTotal + Val(strInvPrice(1))
                    ' Only the first entry's field 0 counts as this line's taxable value.
                    If dTaxTY = 0 Then
                        dTaxTY = Val(strInvPrice(0))
                    End If
                    ' A positive field 6 is stored as its complement, so 35 becomes 65.00. Later
                    ' entries overwrite earlier ones in column 9.
                    If Val(strInvPrice(6)) > 0 Then
                        dtMain.Rows(INgrp).Item(9) = Format(100 - Val(strInvPrice(6)), "#######0.00")
                    End If
                    Select Case strInvPrice(5)
                        Case ""
                            dtMain.Rows(INgrp).Item(10) = "0.00"
                    End Select

                    ' Type codes 0 and 2 add field 1 to a sum that restarts for each source row,
                    ' so column 10 holds the last row's total. Code 1 writes its own field 1
                    ' instead. An empty code gives 0.00.
                    If (Val(strInvPrice(5)) = 0 Or Val(strInvPrice(5)) = 2) And strInvPrice(5) <> "" Then
                        dNonTaxAmt = dNonTaxAmt + Val(strInvPrice(1))
                        dtMain.Rows(INgrp).Item(10) = Format(dNonTaxAmt, "#######0.00")
                    ElseIf Val(strInvPrice(5)) = 1 Then
                        dtMain.Rows(INgrp).Item(10) = Format(Val(strInvPrice(1)), "#######0.00")
                    End If

                    If strInvPrice(5) <> "" Then
                        ' Codes 3 and 4 add field 2 both to the group's column 12 and to the
                        ' period cess total.
                        If Val(strInvPrice(5)) = 4 Or Val(strInvPrice(5)) = 3 Then
                            dTxCTValue = dTxCTValue + Val(strInvPrice(2))
                            dtMain.Rows(INgrp).Item(12) = Format(dTxCTValue, "#######0.00")
                            dTotCessAmt = dTotCessAmt + Val(strInvPrice(2))
                        End If
                    End If
                Next l
            End If
            ' Column 11 holds the group's taxable total, for example two rows of 400 and 600 in
            ' one group give 1000.00. dTotalInvValue keeps the period total.
            dTaxValue = dTaxValue + dTaxTY
            dtMain.Rows(INgrp).Item(11) = Format(dTaxValue, "#######0.00")
            dTotalInvValue = dTotalInvValue + Val(dTaxTY)
            ' j counts processed rows and is the next free slot in Rno.
            j = j + 1
        Next iRow
        ' The distinct values of the named column include those of the three leading rows.
        ' Subtracting 3 assumes they hold three values of their own that match no GSTIN.
        rtkk = dtMain.DefaultView.ToTable(True, "Summary For CDNR(9B)")
        hh = rtkk.Rows.Count
        ' Row 1 receives the distinct-GSTIN count, the distinct Retinvno count, the invoice count,
        ' the gross, taxable and cess totals.
        dtMain.Rows(1).Item(0) = hh - 3
        dtMain.Rows(1).Item(2) = lcount
        dtMain.Rows(1).Item(4) = InvGroup
        dtMain.Rows(1).Item(8) = Format(dCValue, "#######0.00")
        dtMain.Rows(1).Item(11) = Format(dTotalInvValue, "#######0.00")
        dtMain.Rows(1).Item(12) = Format(dTotCessAmt, "#######0.00")

        Exit Sub
' Shows the error text in a message box and leaves the procedure, so no totals are written to row
' 1.
DataFailed:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub

End Module
