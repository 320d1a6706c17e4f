' Builds a credit and debit note summary sheet for the report period. It refreshes the shared temp
' table with every tax name and rate, then queries credit and debit note lines joined to party,
' product and state data. Consecutive lines that share a key become one sheet row, so a note gives
' one row per tax rate. Each line's base rate goes to pmsCalTaxAmt, and the returned tax breakdown
' is summed into the rate, taxable value and tax columns of that row. Row 1 then gets counts and
' totals, and with flag True everything is copied into dtm under heading rows, with reverse charge
' set for each note.
Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' Fills dtMain with one row per credit or debit note line group for the period, plus totals in
    ''' row 1. When flag is True it also rebuilds dtm with the template header rows, dtMain's
    ''' totals and a copy of its note rows.
    ''' </summary>
    Private Sub MR_PrepairDataTablePRGSTR4(dtMain As DataTable, FromDate As Date, ToDate As Date, asCon As OleDb.OleDbConnection, Optional ByRef dtm As DataTable = Nothing, Optional ByVal flag As Boolean = False)
        ' A failing statement, such as a failed query, conversion or missing cell, ends the
        ' preparation with its message; the rows written before it stay in dtMain.
        On Error GoTo DataFailed

        Dim dt As New DataTable
        Dim dk As New DataTable
        Dim d2 As New DataTable
        Dim newdar As DataRow
        Dim tottx, totala, totala1, totald, totald1, tinvtax, tserv, tgood, cc, orgr, dmg As Double
        Dim chh, whr, dr, dr2, dr6, d3, distinvno, Index5 As Integer
        Dim doctyp, prvdoctyp As String

        ' dtm is emptied of rows and columns before any query runs, so an early exit at the
        ' empty-result check still leaves it empty.
        If flag = True Then
            dtm.Clear()
            dtm.Columns.Clear()
        End If


        Dim tdt As New DataTable, tst As New DataTable, tpdt As New DataTable, tptdt As New DataTable
        ' tdt and tst go to pmsCalTaxAmt, and tpdt goes to asFilterParty. Only row 0 of tptdt is
        ' read, for the company party type and state code, so an empty Company table fails into
        ' DataFailed.
        tdt = pmsFillTable("Select * from taxplan", asCon)
        tst = pmsFillTable("select * from taxplanstructure", asCon)
        tpdt = pmsFillTable("select * from Party", asCon)
        tptdt = pmsFillTable("select * from Company", asCon)

        Dim x11, x12, sch, sch1, fnp, nqty As Object
        Dim Str_Ary() As String
        Dim ss As Object

        ' The period comes from these shared values, so the FromDate and ToDate arguments have no
        ' effect on the query.
        FromDate = JK_ModCommonForAll.P_Dt1
        ToDate = JK_ModCommonForAll.P_Dt2

        Dim pp As String = "", pq As String = ""
        Dim strTaxAmount() As Object
        Dim ac As Object = 0, distot As Object = 0, cn As Object = 0, k As Object = 0
        Dim basrate As Double = 0

        Dim dt5pur As New DataTable, ab1 As String = "", ab2 As String = "", ab3 As String = "", ab4 As String = ""

        ''''''For Adding all Tax Header Code to temp table''''
        ab1 = "delete * from temp"
        ' temp is state shared with the debit query below. It must be cleared and refilled here
        ' before the main query runs, or debit lines would join stale tax names.
        dt5pur = pmsFillTable(ab1, asCon)
        ab1 = "select distinct taxname,percent as per1,taxplanstructure.gsttype from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where account not in (select AccountNo from taxplanstructure where GSTTYPE=1) and gsttype<>0"
        ' Tax names whose account has a GSTTYPE 1 structure row are stored at half their percent,
        ' and all other named GST taxes at their full percent. Example: a 12 percent plan in the
        ' first group is stored as 6.
        ab2 = "select distinct taxname,percent/2 as per1,taxplanstructure.gsttype  from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where account in (select AccountNo from taxplanstructure where GSTTYPE=1) order by per1,taxname"
        dt5pur = pmsFillTable(ab1 & " union all " & ab2, asCon)
        For k = 0 To dt5pur.Rows.Count - 1
            ' Each temp row holds the tax name, the stored percent and the gsttype. A tax name
            ' stored more than once joins each matching debit line once per stored row.
            ab3 = "insert into temp(dstring,ddouble,dinteger) values ('" & Replace(dt5pur.Rows(k).Item(0).ToString, "'", "''") & "'," & dt5pur.Rows(k).Item(1) & "," & dt5pur.Rows(k).Item(2) & ")"
            dk = pmsFillTable(ab3, asCon)
        Next
        dt5pur.Dispose()
        dk.Dispose()
        ' The company party type is placed into both WHERE clauses as a literal, so rows come back
        ' only when it is 1. For any other value the query is empty and the sub exits.
        whr = 0 : whr = Val(tptdt.Rows(0).Item("partytype").ToString)
        If IsDBNull(whr) = True Then whr = 0 Else whr = Val(tptdt.Rows(0).Item("partytype").ToString)
        ' Without flag, only notes not yet marked GSTUPLOADED are listed. With flag, notes are
        ' listed whatever their upload state.
        If flag = False Then
            pp = "and credit.GSTUPLOADED=0"
            pq = "and debit.GSTUPLOADED=0"
        End If

        ' Credit note lines are taken only when their tax amount is 0, and they carry ddouble 0.
        ' Debit note lines take their rate from temp, exclude temp gsttype 4, and exclude parties
        ' of type 1. Both keep only parties with a non-empty bstno.
        ab4 = " SELECT   'Credit Note' as doctype,'01-Sales Return' as REASONOFRETURN,iif(credit.PREGST=0,'No','Yes') as gsttype,credit.creditno as invno,credit.csno , credit.creditdate as invdate  , credit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE, " &
         " StateMaster.StateName, credit.gross, creditdetail.pno1 as ProductCode, " &
         " product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory,product.itc, creditdetail.batchno, creditdetail.quantity, " &
         " creditdetail.quantityfree as freequantity, creditdetail.qtyrepl as repqty, creditdetail.taxtype as taxper, creditdetail.taxamount as tax,creditdetail.amount, " &
         " '' as orderno, Null as orderdate, creditdetail.discountper, 0 as discountrs, 0 as DisForNet, creditdetail.rate1 as rate, creditdetail.orgrate, creditdetail.status, creditdetail.scheme,creditdetail.rate1,creditdetail.rate2, creditdetail.mrp,0 as StateType, creditdetail.RetInvno, creditdetail.RetInvDate,0 as  ReverseChargeBasis,0 as ddouble , 0 as dinteger " &
         "FROM ((((credit LEFT JOIN creditdetail ON credit.creditno = creditdetail.creditno) LEFT JOIN product ON creditdetail.pno1 = product.pno1) " &
         " LEFT JOIN party ON credit.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) " &
         " where creditdetail.taxamount=0 and party.bstno <> '' " & pp & " AND " & whr & "=1 and credit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "#" &
         " and #" & Format(ToDate, "MM\/dd\/yyyy") & "# " &
         "  union  SELECT   'Debit Note' as doctype,'01-Sales Return' as REASONOFRETURN,iif(debit.PREGST=0,'No','Yes') as gsttype,debit.creditno as invno,debit.csno , debit.creditdate as invdate  , debit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE, " &
         " StateMaster.StateName, debit.gross, debitdetail.pno1 as ProductCode, " &
         " product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory,product.itc, debitdetail.batchno, debitdetail.quantity, " &
         " debitdetail.quantityfree as freequantity, 0 as repqty, debitdetail.taxtype as taxper, debitdetail.taxamount as tax,debitdetail.amount, " &
         " '' as orderno, Null as orderdate, debitdetail.discountper, 0 as discountrs, 0 as DisForNet, debitdetail.rate1 as rate, debitdetail.orgrate, debitdetail.status, debitdetail.scheme,debitdetail.rate1,debitdetail.rate2, debitdetail.mrp,0 as StateType, debitdetail.RetInvno, debitdetail.RetInvDate,0 as  ReverseChargeBasis,temp.ddouble , temp.dinteger " &
         "FROM ((((debit LEFT JOIN debitdetail ON debit.creditno = debitdetail.creditno) LEFT JOIN product ON debitdetail.pno1 = product.pno1) " &
         " LEFT JOIN party ON debit.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON debitdetail.taxtype = temp.dstring " &
         " where party.partytype <> 1 and party.bstno <> '' " & pq & " AND " & whr & "=1 and debit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "#" &
        " and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and temp.dinteger <> 4 "

        ' Grouping below compares each line only with the one before it, so this ordering is what
        ' keeps the lines of one note and rate next to each other.
        dt = pmsFillTable(ab4 & " order by invdate,csno,doctype,ddouble,taxper", asCon)

        ' With no matching lines, dtMain is left untouched and no totals are written.
        If dt.Rows.Count = 0 Then Exit Sub

        Dim strSql, ddtax, instr1 As String
        Dim dq, dd, inttax, centx As Double
        Dim strTax() As String, x() As String, indx As Integer

        doctyp = "" : prvdoctyp = "" : ab1 = "" : ab2 = "" : ab4 = "" : ab3 = ""
        d3 = 0 : distinvno = 0 : dr = 0
        totala = 0 : totala1 = 0 : cc = 0 : totald1 = 0 : tottx = 0 : tinvtax = 0 : totald = 0 : tgood = 0 : tserv = 0
        ss = ""

        For dr6 = 0 To dt.Rows.Count - 1
            ' The group key is GSTIN, return invoice, note number, document type, gross, state
            ' code (column 9 of the query) and ddouble. Example: a debit note with lines at 5 and
            ' 12 percent gives two rows, while two lines at 12 percent give one.
            ab4 = dt.Rows(dr6)("bstno").ToString & " " & dt.Rows(dr6)("Retinvno").ToString & " " & dt.Rows(dr6)("Invno").ToString & " " & dt.Rows(dr6)("doctype").ToString & " " & dt.Rows(dr6)("gross").ToString & " " & dt.Rows(dr6)(9).ToString & " " & dt.Rows(dr6)("ddouble")

            If UCase(ab4) <> UCase(ab3) Then
                ' This first pass only appends one empty row per group. The second pass fills
                ' these rows starting at index 3, so the rows line up only when dtMain already
                ' holds rows 0 to 2 before the call.
                newdar = dtMain.NewRow
                dtMain.Rows.Add(newdar)
            End If

            '----------------------For storing  of Existing Data---------------

            ab3 = dt.Rows(dr6)("bstno").ToString & " " & dt.Rows(dr6)("Retinvno").ToString & " " & dt.Rows(dr6)("Invno").ToString & " " & dt.Rows(dr6)("doctype").ToString & " " & dt.Rows(dr6)("gross").ToString & " " & dt.Rows(dr6)(9).ToString & " " & dt.Rows(dr6)("ddouble")
        Next

        '-----------This is to show Summary in DataGrid-----------
        ab4 = "" : ab3 = ""
        ' chh is raised before the first line is written, so the first group lands in row 3.
        chh = 2

        For dr2 = 0 To dt.Rows.Count - 1
            ab4 = dt.Rows(dr2)("bstno").ToString & " " & dt.Rows(dr2)("Retinvno").ToString & " " & dt.Rows(dr2)("Invno").ToString & " " & dt.Rows(dr2)("doctype").ToString & " " & dt.Rows(dr2)("gross").ToString & " " & dt.Rows(dr2)(9).ToString & " " & dt.Rows(dr2)("ddouble")
            If UCase(ab4) <> UCase(ab3) Then
                chh = chh + 1
                ' These accumulators hold per-row sums, so they restart whenever a new group
                ' begins. totald1 restarts for every line.
                tinvtax = 0 : tottx = 0 : totald = 0 : tgood = 0 : tserv = 0
            End If
            ab3 = dt.Rows(dr2)("bstno").ToString & " " & dt.Rows(dr2)("Retinvno").ToString & " " & dt.Rows(dr2)("Invno").ToString & " " & dt.Rows(dr2)("doctype").ToString & " " & dt.Rows(dr2)("gross").ToString & " " & dt.Rows(dr2)(9).ToString & " " & dt.Rows(dr2)("ddouble") : totald1 = 0
            dtMain.Rows(chh).Item(0) = dt.Rows(dr2)("bstno")
            Index5 = 0
            ReDim Preserve strTaxAmount(0 To distot)
            strTaxAmount(distot) = dt.Rows(dr2)("Retinvno").ToString

            While Index5 <= distot - 1
                If strTaxAmount(Index5) = dt.Rows(dr2)("Retinvno").ToString Then Exit While
                Index5 = Index5 + 1
            End While
            If Index5 >= distot Then distinvno = distinvno + 1
            dtMain.Rows(chh).Item(3) = dt.Rows(dr2)("Retinvno")

            ' With flag False dates use the month-name form. For the template they use numeric
            ' dd-MM-yyyy. A line without a return invoice date leaves its cell blank.
            If Not IsDBNull(dt.Rows(dr2)("RetInvDate")) Then
                dtMain.Rows(chh).Item(4) = IIf(flag = False, Format(dt.Rows(dr2)("RetInvDate"), "dd-MMM-yyyy"), Format(dt.Rows(dr2)("RetInvDate"), "dd-MM-yyyy"))
            End If
            dtMain.Rows(chh).Item(1) = dt.Rows(dr2)("Invno")
            dtMain.Rows(chh).Item(2) = IIf(flag = False, Format(dt.Rows(dr2)("InvDate"), "dd-MMM-yyyy"), Format(dt.Rows(dr2)("InvDate"), "dd-MM-yyyy"))
            dtMain.Rows(chh).Item(5) = UCase(dt.Rows(dr2)("doctype"))

            ' Supply type compares the trimmed party state code with the company state code from
            ' Company row 0.
            If LTrim(RTrim(dt.Rows(dr2)("StateCode").ToString)) = LTrim(RTrim(tptdt.Rows(0).Item("STATECODE").ToString)) Then
                dtMain.Rows(chh).Item(6) = "Intra State"
            Else
                dtMain.Rows(chh).Item(6) = "Inter State"
            End If

            dtMain.Rows(chh).Item(8) = Format(dt.Rows(dr2)("gross"), "########0.00")

            ab1 = dt.Rows(dr2)("Invno")
            If ab1 <> ab2 Then dr = dr + 1

            doctyp = UCase(dt.Rows(dr2)("doctype"))
            ' cc adds gross once per note, only when the note number or document type differs from
            ' the previous line. Example: a credit note with three lines and gross 1000 adds 1000
            ' once, while a debit note with the same number right after it adds its own gross.
            If ab1 <> ab2 Or doctyp <> prvdoctyp Then cc = cc + Val(dt.Rows(dr2)("gross"))
            prvdoctyp = UCase(dt.Rows(dr2)("doctype"))
            ab2 = dt.Rows(dr2)("InvNo")
            ' itc 0 gives Ineligible. itc 1 with producttype S gives Input services. Every other
            ' case gives Inputs. The sheet has no eligibility column (its 16 columns end with
            ' Action at 15), so these writes to column 17 fail and are skipped.
            On Error Resume Next
            If dt.Rows(dr2)("itc") = 0 Then
                dtMain.Rows(chh).Item(17) = "Ineligible"
            Else
                If dt.Rows(dr2)("itc") = 1 Then
                    If UCase(LTrim(RTrim(dt.Rows(dr2)("producttype")))) = "G" Then
                        dtMain.Rows(chh).Item(17) = "Inputs"
                    ElseIf UCase(LTrim(RTrim(dt.Rows(dr2)("producttype")))) = "S" Then
                        dtMain.Rows(chh).Item(17) = "Input services"
                    Else
                        dtMain.Rows(chh).Item(17) = "Inputs"
                    End If
                Else
                    dtMain.Rows(chh).Item(17) = "Inputs"
                End If

            End If
            On Error GoTo DataFailed

            ' This runs once per line and loads the tax plan rows for the line's tax name, in
            ' orderby order, for MR_GetSaleRate.
            strSql = "select taxplan.* , party.* from  (taxplan left join party on party.pcode=taxplan.account) where taxname ='" & Replace(LTrim(RTrim(dt.Rows(dr2)("taxper").ToString)), "'", "''") & "' order by orderby"
            d2 = pmsFillTable(strSql, asCon)

            ' A null orgrate is passed as 0.
            orgr = 0 : If IsDBNull(dt.Rows(dr2)("orgrate")) = False Then orgr = Val(dt.Rows(dr2)("orgrate"))

            basrate = MR_GetSaleRate(orgr, dt.Rows(dr2)("rate"), d2)

            ' For statuses F, B and E the rate is rebuilt from rate1 and the scheme text. A scheme
            ' of the form x+y scales rate1 by x/(x+y). Example: scheme 10+2 with rate1 120 gives
            ' 10*120/12 = 100 per unit. Without a plus sign the rate stays rate1, and a scheme
            ' totalling 0 gives 0.
            If dt.Rows(dr2)("status").ToString = "F" Or dt.Rows(dr2)("status").ToString = "B" Or dt.Rows(dr2)("status").ToString = "E" Then
                sch = dt.Rows(dr2)("scheme").ToString
                If sch = "" Or InStr(sch, "+") = 0 Then
                    dmg = dt.Rows(dr2)("rate1") * dt.Rows(dr2)("quantity")
                Else
                    sch1 = InStr(sch, "+") : fnp = Len(LTrim(RTrim(sch)))
                    x11 = Val(Mid(sch, 1, sch1 - 1)) : x12 = Val(Mid(sch, sch1 + 1, fnp)) : nqty = x11 + x12 : dmg = 0
                    If nqty > 0 Then
                        dmg = (x11 * dt.Rows(dr2)("rate1") / nqty) * dt.Rows(dr2)("quantity")
                    End If
                End If
                basrate = dmg / dt.Rows(dr2)("quantity")
            ElseIf dt.Rows(dr2)("status").ToString = "P" Then
                ' Status P uses the gap between rate2 and rate1. Any other status keeps the value
                ' from MR_GetSaleRate.
                basrate = dt.Rows(dr2)("rate2") - dt.Rows(dr2)("rate1")
            End If
            ddtax = ""

            dq = 0
            ' Both fields are selected as the constant 0 in the query, so dq is 0 here.
            dq = dt.Rows(dr2)("discountrs") + dt.Rows(dr2)("DisForNet")

            ' ddtax is cleared beforehand, and the breakdown is read from it after this call. Each
            ' entry is separated by |PMS| and its fields by semicolons.
            dd = pmsCalTaxAmt(asCon, dt.Rows(dr2)("taxper"), dt.Rows(dr2)("quantity"), basrate, dt.Rows(dr2)("mrp"), dt.Rows(dr2)("freequantity"), dt.Rows(dr2)("discountper"), 0, 0, 0, dq, ddtax, tdt, tst, "PMS", 0, Nothing)
            inttax = 0 : centx = 0 : totald1 = 0

            If ddtax <> "" Then
                ' Field 0 is the base written as taxable value, and only the first non-zero base
                ' of a line is kept. Field 1 is the rate, field 2 the tax amount, and field 5 the
                ' type code that picks the column.
                strTax = Split(ddtax, "|PMS|")
                For indx = 0 To strTax.Length - 1

                    x = Split(strTax(indx), ";")

                    instr1 = "" : instr1 = asFilterParty(tpdt, Val(x(3)))

                    inttax = inttax + Val(x(1))
                    If centx = 0 Then centx = Val(x(0))

                    If x(5) = "" Then
                        dtMain.Rows(chh).Item(10) = "0.00"
                    End If

                    ' Types 0 and 2 add their rates into column 9, while type 1 overwrites it.
                    ' Example: entries of 6 with type 0 and 6 with type 2 show 12.00, and one
                    ' entry of 12 with type 1 shows 12.00. Amounts go to column 13 for type 0,
                    ' column 11 for type 1 and column 12 for type 2.
                    If Val(x(5)) = 0 And x(5) <> "" Then
                        totald1 = totald1 + Val(x(1))
                        dtMain.Rows(chh).Item(9) = Format(totald1, "#######0.00")
                        totald = totald + Val(x(2))
                        dtMain.Rows(chh).Item(13) = Format(totald, "#######0.00")
                    ElseIf Val(x(5)) = 1 Then
                        dtMain.Rows(chh).Item(9) = Format(Val(x(1)), "#######0.00")
                        tserv = tserv + Val(x(2))
                        dtMain.Rows(chh).Item(11) = Format(tserv, "#######0.00")
                    ElseIf Val(x(5)) = 2 Then
                        totald1 = totald1 + Val(x(1))
                        dtMain.Rows(chh).Item(9) = Format(totald1, "#######0.00")
                        tgood = tgood + Val(x(2))
                        dtMain.Rows(chh).Item(12) = Format(tgood, "#######0.00")
                    End If
                    If x(5) <> "" Then
                        ' Type 4 amounts go to column 14 (Cess in the headings) and also into the
                        ' sheet-wide total totala.
                        If Val(x(5)) = 4 Then
                            tinvtax = tinvtax + Val(x(2))
                            dtMain.Rows(chh).Item(14) = Format(tinvtax, "#######0.00")
                            '------------------24-2-20--------------------
                            totala = totala + Val(x(2))
                        End If
                    End If
                Next indx
            End If

            ' The taxable value of a row sums the bases of all its lines. Example: bases of 500
            ' and 300 give 800.00. totala1 keeps the same sum across all rows.
            tottx = tottx + centx
            dtMain.Rows(chh).Item(10) = Format(tottx, "#######0.00")
            totala1 = totala1 + Val(centx)
            dtMain.Rows(chh).Item(15) = "Add"
            distot = distot + 1
        Next
        k = 0 : dr6 = 0
        If IsNothing(Str_Ary) = True Then GoTo aaa
        While k <= UBound(Str_Ary)
            ss = Split(Str_Ary(k), ",")
            dr6 = ss(0)

            dtMain.Rows(dr6).Item(16) = ss(1)

            k = k + 1
        End While

aaa:

        ' The distinct counts of GSTINs, note numbers and invoice numbers rely on dtMain having
        ' columns named like those of dtm. Taking away 3 assumes rows 0 to 2 each add one distinct
        ' value of their own.
        d3 = dtMain.DefaultView.ToTable(True, "Summary For CDNR(6C)").Rows.Count
        distinvno = 0
        distinvno = dtMain.DefaultView.ToTable(True, "A1").Rows.Count
        dr = 0
        dr = dtMain.DefaultView.ToTable(True, "A3").Rows.Count

        ' Row 1 is the summary row. Columns 0, 1 and 3 hold the counts, and columns 8, 10 and 14
        ' hold the totals of note value, taxable value and type 4 tax.
        dtMain.Rows(1).Item(0) = d3 - 3
        dtMain.Rows(1).Item(1) = distinvno - 3
        dtMain.Rows(1).Item(3) = dr - 3
        dtMain.Rows(1).Item(8) = Format(cc, "#######0.00")

        dtMain.Rows(1).Item(10) = Format(totala1, "#######0.00")
        dtMain.Rows(1).Item(14) = Format(totala, "#######0.00")

        If flag = True Then
            ' dtm gets 16 columns whose names match the columns of dtMain read above, and values
            ' are copied across by index.
            dtm.Columns.Add(New DataColumn("Summary For CDNR(6C)", GetType(System.Object)))
            dtm.Columns.Add(New DataColumn("A1", GetType(System.Object)))
            dtm.Columns.Add(New DataColumn("A2", GetType(System.Object)))
            dtm.Columns.Add(New DataColumn("A3", GetType(System.Object)))
            dtm.Columns.Add(New DataColumn("A4", GetType(System.Object)))
            dtm.Columns.Add(New DataColumn("A5", GetType(System.Object)))
            dtm.Columns.Add(New DataColumn("A6", GetType(System.Object)))
            dtm.Columns.Add(New DataColumn("A7", GetType(System.Object)))
            dtm.Columns.Add(New DataColumn("A8", GetType(System.Object)))
            dtm.Columns.Add(New DataColumn("A9", GetType(System.Object)))
            dtm.Columns.Add(New DataColumn("A10", GetType(System.Object)))
            dtm.Columns.Add(New DataColumn("A11", GetType(System.Object)))
            dtm.Columns.Add(New DataColumn("A12", GetType(System.Object)))
            dtm.Columns.Add(New DataColumn("A13", GetType(System.Object)))
            dtm.Columns.Add(New DataColumn("A14", GetType(System.Object)))
            dtm.Columns.Add(New DataColumn("A15", GetType(System.Object)))
            For ac = 0 To 2

                newdar = dtm.NewRow
                dtm.Rows.Add(newdar)
            Next
            ' Row 2 holds the field headings, and their order fixes the meaning of each column
            ' index used above. Row 0 holds the summary headings. Row 1 is left blank here and
            ' then takes dtMain's totals in the copy loop.
            For ac = 0 To 2
                If ac = 2 Then
                    cn = 0
                    dtm.Rows(ac)(cn) = "GSTIN of Supplier" : cn = cn + 1
                    dtm.Rows(ac)(cn) = "Note/Refund Voucher Number" : cn = cn + 1
                    dtm.Rows(ac)(cn) = "Note/Refund Voucher date(dd-mm-yyyy)" : cn = cn + 1
                    dtm.Rows(ac)(cn) = "Invoice/Payment Voucher Number" : cn = cn + 1
                    dtm.Rows(ac)(cn) = "Invoice/Payment Voucher date(dd-mm-yyyy)" : cn = cn + 1
                    dtm.Rows(ac)(cn) = "Document Type" : cn = cn + 1
                    dtm.Rows(ac)(cn) = "Supply Type" : cn = cn + 1
                    dtm.Rows(ac)(cn) = "Reverse Charge" : cn = cn + 1
                    dtm.Rows(ac)(cn) = "Note/Refund Voucher Value" : cn = cn + 1
                    dtm.Rows(ac)(cn) = "Rate" : cn = cn + 1
                    dtm.Rows(ac)(cn) = "Taxable Value" : cn = cn + 1
                    dtm.Rows(ac)(cn) = "Integrated Tax" : cn = cn + 1
                    dtm.Rows(ac)(cn) = "Central Tax" : cn = cn + 1
                    dtm.Rows(ac)(cn) = "State/UT Tax" : cn = cn + 1
                    dtm.Rows(ac)(cn) = "Cess" : cn = cn + 1
                    dtm.Rows(ac)(cn) = "Action"
                ElseIf ac = 0 Then
                    cn = 0
                    dtm.Rows(ac)(cn) = "No. of Supplier" : cn = cn + 1
                    dtm.Rows(ac)(cn) = "No. of Notes/Vouchers" : cn = cn + 1
                    dtm.Rows(ac)(cn) = "" : cn = cn + 1
                    dtm.Rows(ac)(cn) = "No. of Invoices" : cn = cn + 1
                    dtm.Rows(ac)(cn) = "" : cn = cn + 1
                    dtm.Rows(ac)(cn) = "" : cn = cn + 1
                    dtm.Rows(ac)(cn) = "" : cn = cn + 1
                    dtm.Rows(ac)(cn) = "" : cn = cn + 1
                    dtm.Rows(ac)(cn) = "Total Note/Voucher Value" : cn = cn + 1
                    dtm.Rows(ac)(cn) = "" : cn = cn + 1
                    dtm.Rows(ac)(cn) = "Total Taxable Value" : cn = cn + 1
                    dtm.Rows(ac)(cn) = "Total Integrated Tax Paid" : cn = cn + 1
                    dtm.Rows(ac)(cn) = "Total Central Tax Paid" : cn = cn + 1
                    dtm.Rows(ac)(cn) = "Total TState/UT Tax Paid" : cn = cn + 1
                    dtm.Rows(ac)(cn) = "Total Cess" : cn = cn + 1
                    dtm.Rows(ac)(cn) = ""
                Else
                    cn = 0
                    dtm.Rows(ac)(cn) = "" : cn = cn + 1
                    dtm.Rows(ac)(cn) = "" : cn = cn + 1
                    dtm.Rows(ac)(cn) = "" : cn = cn + 1
                    dtm.Rows(ac)(cn) = "" : cn = cn + 1
                    dtm.Rows(ac)(cn) = "" : cn = cn + 1
                    dtm.Rows(ac)(cn) = "" : cn = cn + 1
                    dtm.Rows(ac)(cn) = "" : cn = cn + 1
                    dtm.Rows(ac)(cn) = "" : cn = cn + 1
                    dtm.Rows(ac)(cn) = "" : cn = cn + 1
                    dtm.Rows(ac)(cn) = "" : cn = cn + 1
                    dtm.Rows(ac)(cn) = "" : cn = cn + 1
                    dtm.Rows(ac)(cn) = "" : cn = cn + 1
                    dtm.Rows(ac)(cn) = "" : cn = cn + 1
                    dtm.Rows(ac)(cn) = "" : cn = cn + 1
                    dtm.Rows(ac)(cn) = "" : cn = cn + 1
                    dtm.Rows(ac)(cn) = ""
                End If
            Next

            ' From row 3 on, dtm gains one row for each dtMain row, so row indexes match between
            ' the two tables.
            For ac = 0 To dtMain.Rows.Count - 1
                If ac > 2 Then
                    newdar = dtm.NewRow
                    dtm.Rows.Add(newdar)
                End If
                ' All columns except the last are copied by index, so dtm and dtMain must keep the
                ' same column order. The heading rows 0 and 2 of dtm are kept, and the totals of
                ' row 1 are copied.
                For k = 0 To dtMain.Columns.Count - 2
                    If ac = 1 Or ac > 2 Then dtm.Rows(ac)(k) = dtMain.Rows(ac)(k)
                    ' Only the note rows are marked Add. The totals row keeps the copied value of
                    ' column 15.
                    If ac > 2 Then dtm.Rows(ac).Item(15) = "Add"
                Next

                ' Column 7 is reverse charge. Credit notes get No. Debit notes take it from the
                ' purchase matching the invoice number in column 3 and its date in column 4. If no
                ' purchase matches, or the note has no invoice date, the copied value stays. Rows
                ' 0 to 2 are left unchanged.
                If dtm.Rows(ac).Item("A5") = "CREDIT NOTE" Then
                    If ac > 2 Then
                        ' The reverse charge value is written to both tables so that dtMain agrees
                        ' with the sheet.
                        dtm.Rows(ac).Item(7) = "No"
                        dtMain.Rows(ac).Item(7) = "No"
                    End If
                ElseIf dtm.Rows(ac).Item("A5") = "DEBIT NOTE" Then
                    If ac > 2 And Not IsDBNull(dtMain.Rows(ac).Item(4)) Then
                        ' Column 4 holds the note's formatted return invoice date. It is converted
                        ' back to a date and written as a US-order date literal for the query.
                        ab4 = "Select iif(reversechargebasis=0,'No','Yes') as rcv from purchase where invno='" & Replace(dtMain.Rows(ac).Item(3).ToString, "'", "''") & "' and invdate=#" & Format(CDate(dtMain.Rows(ac).Item(4)), "MM\/dd\/yyyy") & "#"
                        dt5pur = pmsFillTable(ab4, asCon)
                        If dt5pur.Rows.Count > 0 Then
                            dtm.Rows(ac).Item(7) = dt5pur.Rows(0).Item("rcv")
                            dtMain.Rows(ac).Item(7) = dt5pur.Rows(0).Item("rcv")
                        End If
                    End If
                ElseIf ac > 2 Then
                    dtm.Rows(ac).Item(7) = "No"
                    dtMain.Rows(ac).Item(7) = "No"
                End If
            Next
        End If

        Exit Sub
' The error text is only shown to the user. The caller gets no error back and keeps whatever rows
' were already written.
DataFailed:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub


End Module
