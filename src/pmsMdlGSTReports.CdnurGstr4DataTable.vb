' Builds report rows for credit and debit notes whose party has a blank or null bstno: it fills
' dtMain for the grid and, when asked, the export table dtm. MR_PrepairDataTablePURGSTR4 first
' refills the temp table with each tax name, its rate and its GST type, so the debit-note query
' can join detail lines to a rate. It then queries the note lines and opens one dtMain row for
' each run of consecutive lines that share a key. Each row gets document fields plus tax amounts
' summed from the taxrate1 text read after pmsCalTaxAmt. Row 1 of dtMain gets the totals, and a
' passed dtm gets heading rows followed by copies of dtMain's rows. dtMain must arrive with
' exactly three leading rows, since note rows are written from index 3.
Imports System.Data.OleDb
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports VB = Microsoft.VisualBasic

Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' Fills dtMain with one row for each unregistered-party credit or debit note and rate,
    ''' plus totals in row 1. When flag is True, it also rebuilds dtm's columns and copies
    ''' dtMain's totals and note rows into dtm under heading rows.
    ''' </summary>
    Friend Sub MR_PrepairDataTablePURGSTR4(dtMain As DataTable, FromDate As Date, ToDate As Date, asCon As OleDbConnection, Optional ByRef dtm As DataTable = Nothing, Optional ByVal flag As Boolean = False)
        ' A failing statement, such as a failed query, conversion or missing cell, ends the
        ' preparation with its message; the rows written before it stay in dtMain.
        On Error GoTo DataFailed
        Dim dts As New DataTable
        Dim row As DataRow
        Dim MinUnregAmt As Double
        Dim sh As String
        Dim sh1 As String
        Dim rate1 As Double
        Dim IntraSgstAmount As Double
        Dim IntraCgstAmount As Double
        Dim InterIgstAmount As Double
        Dim CessAmount As Double
        Dim Taxable As Double
        Dim TotalTaxable As Double
        Dim AmountOfInvoicetotal As Double
        Dim sumcess As Double
        Dim dblgstrate As Double
        Dim splRate As Double
        Dim noof As Integer
        Dim srno1 As Integer
        Dim totalnoc As Integer
        Dim noofinv As Integer
        Dim j As Integer
        Dim ni As Integer
        Dim cntparty As Integer
        Dim invno As String
        Dim previnvno As String
        Dim asDoc As String
        Dim prevdoc As String
        Dim prevbstno As String
        Dim asaccno As String
        Dim dtTaxplan As DataTable
        Dim Dtstruct As DataTable
        Dim dtparty As DataTable
        Dim dtcompany As DataTable

        ' With flag True, dtm must be passed, because its rows and columns are dropped here and
        ' rebuilt further down; a missing dtm fails on this line and goes to the error handler.
        If flag = True Then
            dtm.Clear()
            dtm.Columns.Clear()

        End If
        ' dtTaxplan and Dtstruct are loaded once here and handed to pmsCalTaxAmt for every line.
        dtTaxplan = pmsFillTable("Select * from taxplan", asCon)

        ' The threshold comes from parameter2; when there is no row, or its value is not above
        ' zero, 250000 is used instead.
        Dim asMinUnregAmt As String = "Select FieldValue1 as ugross from parameter2 where ucase(FieldName1)='GSTUNREGINVOICEVALUE'"
        dts = pmsFillTable(asMinUnregAmt, asCon)
        If dts.Rows.Count > 0 Then
            If Val(dts.Rows(0)("ugross")) > 0 Then
                MinUnregAmt = dts.Rows(0)("ugross")
                dts.Dispose()
            Else
                MinUnregAmt = 250000
            End If
        Else
            MinUnregAmt = 250000
        End If

        Dtstruct = pmsFillTable("select * from taxplanstructure", asCon)
        dtparty = pmsFillTable("select * from Party", asCon)
        ' Only row 0 of dtcompany is read, for partytype and STATECODE; an empty Company table
        ' makes those reads fail and ends in the error handler.
        dtcompany = pmsFillTable("select * from Company", asCon)

        Dim value1, val2, val3, val4, val5, val6 As Object
        Dim script As String = ""
        FromDate = P_Dt1
        ToDate = P_Dt2
        Dim asCreditFilter As String = ""
        Dim asDebitFilter As String = ""

        Dim ujv() As Object
        Dim m As Object = 0
        Dim w As Object = 0
        Dim i As Object = 0
        splRate = 0
        Dim dtp1 As New DataTable
        Dim dttax As New DataTable
        Dim dtz As New DataTable
        Dim dts1 As New DataTable
        Dim dtTaxDet As New DataTable

        ' temp is emptied first, so the rows inserted below are the only ones the debit-note query
        ' can join to.
        sh = "delete * from temp"
        dttax = pmsFillTable(sh, asCon)

        dts1 = pmsFillTable("select AccountNo from taxplanstructure where GSTTYPE=1", asCon)

        asaccno = ""
        Dim arysp1() As String
        Dim dtm1, dtm3, dtmain1 As DataTable
        ' asaccno collects the AccountNo values of GSTTYPE 1 structures as a comma list; it is
        ' only tested for being empty, to choose between the two tax-rate queries.
        For i = 0 To dts1.Rows.Count - 1
            If asaccno = "" Then
                asaccno = dts1.Rows(i)("AccountNo").ToString
            Else
                asaccno = asaccno + "," + dts1.Rows(i)("AccountNo").ToString
            End If
        Next
        ' Tax names on GSTTYPE 1 accounts get half their percent as per1, the rest get their full
        ' percent; for example, a percent of 18 on a GSTTYPE 1 account is stored as 9. The first
        ' query leaves out gsttype 0.
        sh = "select distinct taxname,percent as per1,taxplanstructure.gsttype from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where account not in (select AccountNo from taxplanstructure where GSTTYPE=1) and gsttype<>0"
        sh1 = "select distinct taxname,percent/2 as per1,taxplanstructure.gsttype  from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where account in (select AccountNo from taxplanstructure where GSTTYPE=1) order by per1,taxname"

        ' With no GSTTYPE 1 accounts, a single query with full percents is run instead of the
        ' union; both results end ordered by per1, then taxname.
        If asaccno = "" Then
            sh = "select distinct taxname,percent as per1,taxplanstructure.gsttype from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where gsttype<>0"
            dttax = pmsFillTable(sh + " order by per1,taxname", asCon)
        Else
            dttax = pmsFillTable(sh + " union all " + sh1, asCon)
        End If

        For i = 0 To dttax.Rows.Count - 1
            ' Each tax row becomes a temp row: dstring holds the tax name with single quotes
            ' doubled for the SQL literal, ddouble holds the rate and dinteger the GST type.
            sh = "insert into temp(dstring,ddouble,dinteger) values ('" + Replace(dttax.Rows(i).Item(0).ToString, "'", "''") + "'," & dttax.Rows(i).Item(1) & "," & dttax.Rows(i).Item(2) & ")"

            dtz = pmsFillTable(sh, asCon)
        Next
        dttax.Dispose()
        dtz.Dispose()

        cntparty = 0
        ' cntparty goes into the query text as the test cntparty=1 in both halves, so unless the
        ' company's partytype reads as 1, the query returns no rows and dtMain gets nothing.
        cntparty = CInt(Val(dtcompany.Rows(0)("partytype").ToString))

        If IsDBNull(cntparty) Then
            cntparty = 0
        Else
            cntparty = CInt(Val(dtcompany.Rows(0)("partytype").ToString))
        End If

        ' flag False keeps only notes with GSTUPLOADED=0; flag True takes every note in the date
        ' range.
        If flag = False Then
            asCreditFilter = "and credit.GSTUPLOADED=0"
            asDebitFilter = "and debit.GSTUPLOADED=0"
        End If

        ' Credit lines are taken only when their detail taxamount is 0, and they carry 0 as rate
        ' and type. Debit lines take ddouble and dinteger from temp by matching taxtype to the tax
        ' name. The debit half needs party.partytype other than 1 and a temp match whose dinteger
        ' is not 4; a line with no temp row has a null dinteger and fails that test. Both halves
        ' need a blank or null bstno and a note date in range, written as MM/dd/yyyy between #
        ' marks.
        script = " SELECT 'Credit Note' as doctype,'' as invnature,'01-Sales Return' as REASONOFRETURN,iif(credit.PREGST=0,'No','Yes') as gsttype,credit.creditno as invno,credit.csno , credit.creditdate as invdate  , credit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,   StateMaster.StateName, credit.gross, creditdetail.pno1 as ProductCode,   product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory,product.itc, creditdetail.batchno, creditdetail.quantity,  creditdetail.quantityfree as freequantity, creditdetail.qtyrepl as repqty, creditdetail.taxtype as taxper, creditdetail.taxamount as tax,creditdetail.amount,  '' as orderno, Null as orderdate, creditdetail.discountper, 0 as discountrs, 0 as DisForNet, creditdetail.rate1, creditdetail.rate2, creditdetail.orgrate,creditdetail.status,creditdetail.scheme, creditdetail.rate1 as rate, creditdetail.mrp,0 as StateType,  creditdetail.RetInvno, creditdetail.RetInvDate,0 as  ReverseChargeBasis,0 as ddouble,0 as dinteger FROM (((((credit LEFT JOIN creditdetail ON credit.creditno = creditdetail.creditno) LEFT JOIN product ON creditdetail.pno1 = product.pno1)   LEFT JOIN party ON credit.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) left join sale on (mid(creditdetail.retinvno,6,len(creditdetail.retinvno))=sale.invno or creditdetail.retinvno=sale.invno))  where creditdetail.taxamount=0 and (party.bstno IS NULL OR  party.bstno = '') " & asCreditFilter & " AND " & (CStr(cntparty) & "=1 and credit.creditdate between #" & Format((FromDate), "MM\/dd\/yyyy") & "# and #" + Format(ToDate, "MM\/dd\/yyyy")) + "#    union   SELECT 'Debit Note' as doctype,'' as invnature,'01-Sales Return' as REASONOFRETURN,iif(debit.PREGST=0,'No','Yes') as gsttype,debit.creditno as invno,debit.csno , debit.creditdate as invdate  , debit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,   StateMaster.StateName, debit.gross, debitdetail.pno1 as ProductCode,  product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory,product.itc, debitdetail.batchno, debitdetail.quantity,  debitdetail.quantityfree as freequantity, 0 as repqty, debitdetail.taxtype as taxper, debitdetail.taxamount as tax,debitdetail.amount,  '' as orderno, Null as orderdate, debitdetail.discountper, 0 as discountrs, 0 as DisForNet, debitdetail.rate1, debitdetail.rate2, debitdetail.orgrate,debitdetail.status,debitdetail.scheme, debitdetail.rate1 as rate, debitdetail.mrp,0 as StateType,  debitdetail.RetInvno, debitdetail.RetInvDate,0 as  ReverseChargeBasis,temp.ddouble , temp.dinteger FROM (((((debit LEFT JOIN debitdetail ON debit.creditno = debitdetail.creditno) LEFT JOIN product ON debitdetail.pno1 = product.pno1)  LEFT JOIN party ON debit.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) left join purchase on debitdetail.retinvno=purchase.invno)LEFT JOIN temp ON debitdetail.taxtype = temp.dstring  where party.partytype <> 1 and (party.bstno IS NULL OR  party.bstno = '') " & asDebitFilter & " AND " & (CStr(cntparty) & "=1 and debit.creditdate between #" & Format((FromDate), "MM\/dd\/yyyy") & "# and #" + Format(ToDate, "MM\/dd\/yyyy")) + "#  and temp.dinteger <> 4 "

        ' UNION drops rows that are identical in both halves. The sort places lines of the same
        ' date, csno and document type together, and the grouping loops below rely on that.
        dtp1 = pmsFillTable(script + " order by invdate,csno,doctype,ddouble,taxper", asCon)

        Dim taxrate1 As String
        Dim discount1 As Double
        Dim total As Double
        Dim Value2 As Double
        Dim Value3 As Double
        Dim arysp2() As String
        Dim rowIndex1 As Integer
        Dim assrate As String

        ' With no lines, nothing is written to dtMain, and dtm stays empty (with flag True, it
        ' also has no columns).
        If dtp1.Rows.Count = 0 Then

        Else

            Dim prevsgstin As String = ""

            asDoc = ""
            prevdoc = ""
            invno = ""
            previnvno = ""
            prevbstno = ""
            totalnoc = 0
            noofinv = 0
            noof = 0
            sumcess = 0
            TotalTaxable = 0
            AmountOfInvoicetotal = 0
            dblgstrate = 0
            Taxable = 0
            CessAmount = 0
            IntraSgstAmount = 0
            IntraCgstAmount = 0
            InterIgstAmount = 0

            For j = 0 To dtp1.Rows.Count - 1
                ' The key joins bstno, return invoice number, note number, document type, gross,
                ' field 9 of the select list and the rate, and is compared case-insensitively.
                ' Only consecutive lines are compared, so a key that comes back after a different
                ' key gets a second dtMain row.
                prevsgstin = dtp1.Rows(j)("bstno").ToString + " " + dtp1.Rows(j)("Retinvno").ToString + " " + dtp1.Rows(j)("Invno").ToString + " " + dtp1.Rows(j)("doctype").ToString + " " + dtp1.Rows(j)("gross").ToString + " " + dtp1.Rows(j)(9).ToString + " " & dtp1.Rows(j)("ddouble")
                If UCase(prevsgstin) <> UCase(prevbstno) Then

                    row = dtMain.NewRow
                    dtMain.Rows.Add(row)

                End If
                prevbstno = dtp1.Rows(j)("bstno").ToString + " " + dtp1.Rows(j)("Retinvno").ToString + " " + dtp1.Rows(j)("Invno").ToString + " " + dtp1.Rows(j)("doctype").ToString + " " + dtp1.Rows(j)("gross").ToString + " " + dtp1.Rows(j)(9).ToString + " " & dtp1.Rows(j)("ddouble")
            Next

            prevsgstin = ""
            prevbstno = ""

            ' srno1 starts at 2 and is raised before the first write, so the first note row is
            ' index 3; this lines up with the rows added above only when dtMain held exactly three
            ' rows on entry.
            srno1 = 2

            For j = 0 To dtp1.Rows.Count - 1

                prevsgstin = dtp1.Rows(j)("bstno").ToString + " " + dtp1.Rows(j)("Retinvno").ToString + " " + dtp1.Rows(j)("Invno").ToString + " " + dtp1.Rows(j)("doctype").ToString + " " + dtp1.Rows(j)("gross").ToString + " " + dtp1.Rows(j)(9).ToString + " " & dtp1.Rows(j)("ddouble")
                ' A new key moves to the next dtMain row and clears the per-row sums; lines with
                ' the same key add their tax and taxable amounts into that same row.
                If UCase(prevsgstin) <> UCase(prevbstno) Then
                    srno1 = srno1 + 1
                    CessAmount = 0
                    Taxable = 0
                    IntraSgstAmount = 0
                    IntraCgstAmount = 0
                    InterIgstAmount = 0

                End If

                prevbstno = dtp1.Rows(j)("bstno").ToString + " " + dtp1.Rows(j)("Retinvno").ToString + " " + dtp1.Rows(j)("Invno").ToString + " " + dtp1.Rows(j)("doctype").ToString + " " + dtp1.Rows(j)("gross").ToString + " " + dtp1.Rows(j)(9).ToString + " " & dtp1.Rows(j)("ddouble")

                dblgstrate = 0
                i = 0
                ni = 0

                ReDim Preserve ujv(w)
                ujv(w) = dtp1.Rows(j)("Retinvno").ToString()
                Do While ni <= w - 1
                    If ujv(ni) = dtp1.Rows(j)("Retinvno").ToString() Then
                        Exit Do
                    Else
                        ni = ni + 1
                    End If
                Loop
                If ni >= w Then
                    noofinv = noofinv + 1
                End If

                ' Every line of a row rewrites columns 0 to 7; note number, return invoice,
                ' document type and gross are part of the key, so they agree across the row, and
                ' the dates come from its last line.
                dtMain.Rows(srno1)(2) = dtp1.Rows(j)("Retinvno")
                ' flag False writes dates as dd-MMM-yyyy and flag True as dd-MM-yyyy. A line without a
                ' return invoice date leaves its cell blank.
                If Not IsDBNull(dtp1.Rows(j)("RetInvDate")) Then
                    dtMain.Rows(srno1)(3) = IIf(Not flag, Format(dtp1.Rows(j)("RetInvDate"), "dd-MMM-yyyy"), Format(dtp1.Rows(j)("RetInvDate"), "dd-MM-yyyy"))
                End If
                dtMain.Rows(srno1)(0) = dtp1.Rows(j)("Invno")
                dtMain.Rows(srno1)(1) = IIf(Not flag, Format(dtp1.Rows(j)("InvDate"), "dd-MMM-yyyy"), Format(dtp1.Rows(j)("InvDate"), "dd-MM-yyyy"))
                dtMain.Rows(srno1)(4) = UCase(dtp1.Rows(j)("doctype"))
                ' Supply type compares the party's trimmed state code with the one in row 0 of
                ' Company; a party with no state code is Inter State unless the company's code is
                ' also blank.
                If LTrim(RTrim(dtp1.Rows(j)("StateCode").ToString)) = LTrim(RTrim(dtcompany.Rows(0)("STATECODE").ToString)) Then
                    dtMain.Rows(srno1)(5) = "Intra State"
                Else
                    dtMain.Rows(srno1)(5) = "Inter State"
                End If
                dtMain.Rows(srno1)(6) = "B2BUR"
                dtMain.Rows(srno1)(7) = Format(dtp1.Rows(j)("gross"), "########0.00")
                invno = dtp1.Rows(j)("Invno")
                If invno <> previnvno Then
                    noof = noof + 1
                End If
                asDoc = UCase(dtp1.Rows(j)("doctype"))
                ' AmountOfInvoicetotal adds a note's gross once per change of note number or
                ' document type between consecutive lines. For example, two lines of credit note 7
                ' with gross 100, followed by debit note 7 with gross 50, add 100 + 50 = 150.
                If invno <> previnvno Or asDoc <> prevdoc Then
                    AmountOfInvoicetotal = AmountOfInvoicetotal + Val(dtp1.Rows(j)("gross"))
                End If
                prevdoc = UCase(dtp1.Rows(j)("doctype"))
                previnvno = dtp1.Rows(j)("InvNo")

                ' dtTaxDet holds the taxplan rows for this line's tax name, joined to the party
                ' whose pcode is the tax account, in orderby order; it goes to MR_GetSaleRate with
                ' the original rate, or 0 when orgrate is null.
                sh = "select taxplan.* , party.* from  (taxplan left join party on party.pcode=taxplan.account) where taxname ='" + Replace(LTrim(RTrim(dtp1.Rows(j)("taxper").ToString)), "'", "''") + "' order by orderby"
                dtTaxDet = pmsFillTable(sh, asCon)
                rate1 = 0
                If Not IsDBNull(dtp1.Rows(j)("orgrate")) Then
                    rate1 = Val(dtp1.Rows(j)("orgrate"))
                End If
                splRate = MR_GetSaleRate(rate1, dtp1.Rows(j)("rate"), dtTaxDet)

                ' Statuses F, B and E replace splRate with rate1 spread over a scheme written as
                ' a+b. For scheme 10+2, rate1 60 and quantity 12: a is 10, b is 2, visrate is
                ' 10*60/12*12 = 600, and splRate is 600/12 = 50. An empty scheme, or a positive
                ' number with no +, gives rate1; parts that sum to 0 give 0.
                If dtp1.Rows(j)("status").ToString = "F" Or dtp1.Rows(j)("status").ToString = "B" Or dtp1.Rows(j)("status").ToString = "E" Then

                    Dim visrate As Double

                    value1 = dtp1.Rows(j)("scheme").ToString
                    If value1 = "" Then
                        visrate = dtp1.Rows(j)("rate1") * dtp1.Rows(j)("quantity")

                    Else
                        val2 = InStr(CStr(value1), "+")
                        val3 = Len(LTrim(RTrim(CStr(value1))))
                        val4 = Val(Mid(CStr(value1), 1, IIf(val2 > 0, val2 - 1, Len(CStr(value1)))))
                        val5 = IIf(val2 > 0, Val(Mid(CStr(value1), val2 + 1, val3)), 0)
                        val6 = val4 + val5
                        visrate = 0
                        If val6 > 0 Then
                            visrate = val4 * dtp1.Rows(j)("rate1") / val6 * dtp1.Rows(j)("quantity")
                        End If

                    End If
                    splRate = visrate / dtp1.Rows(j)("quantity")

                ElseIf dtp1.Rows(j)("status").ToString = "P" Then

                    ' Status P uses rate2 less rate1; any other status keeps the rate from
                    ' MR_GetSaleRate.
                    splRate = dtp1.Rows(j)("rate2") - dtp1.Rows(j)("rate1")

                End If
                taxrate1 = ""
                discount1 = 0
                ' discountrs and DisForNet are constant 0 columns in the query, so discount1 is 0
                ' here.
                discount1 = dtp1.Rows(j)("discountrs") + dtp1.Rows(j)("DisForNet")

                ' Only taxrate1 is read after this call; the loop below takes all tax figures from
                ' it.
                total = pmsCalTaxAmt(asCon, dtp1.Rows(j)("taxper"),
                                     dtp1.Rows(j)("quantity"),
                                     splRate,
                                     dtp1.Rows(j)("mrp"),
                                     dtp1.Rows(j)("freequantity"),
                                     dtp1.Rows(j)("discountper"),
                                     0,
                                     0,
                                     0,
                                     discount1,
                                     taxrate1, dtTaxplan,
                                     Dtstruct, "PMS", 0, Nothing)

                Value2 = 0
                Value3 = 0
                dblgstrate = 0
                ' taxrate1 is read as entries split by |PMS|, each split by ';'. Field 0 is used
                ' as the taxable value, field 1 as a rate, field 2 as a tax amount and field 5 as
                ' a type code. When taxrate1 is empty, the line adds 0 to the taxable sums.
                If taxrate1 <> "" Then

                    arysp2 = Split(taxrate1, "|PMS|")
                    For rowIndex1 = 0 To arysp2.Length - 1
                        arysp1 = Split(arysp2(rowIndex1), ";")
                        assrate = ""
                        assrate = asFilterParty(dtparty, Val(arysp1(3)))
                        Value2 = Value2 + Val(arysp1(1))
                        ' Value3 takes field 0 of the first entry where it is non-zero, so a
                        ' line's taxable value is counted once and not once per tax component.
                        If Value3 = 0 Then
                            Value3 = Val(arysp1(0))
                        End If

                        ' An entry with no type code writes 0.00 into Taxable Value, which the
                        ' line's sum below then overwrites.
                        If arysp1(5) = "" Then
                            dtMain.Rows(srno1)(9) = "0.00"
                        End If
                        ' Rates of types 0 and 2 add up in dblgstrate, which resets on each line,
                        ' while amounts keep adding for the whole row. Example: a type 0 entry
                        ' (rate 9, amount 45) and a type 2 entry (rate 9, amount 45) give Rate
                        ' 18.00, State/UT 45.00 and Central 45.00. Type 1 writes its own rate and
                        ' adds to Integrated tax.
                        If Val(arysp1(5)) = 0 And arysp1(5) <> "" Then
                            dblgstrate = dblgstrate + Val(arysp1(1))
                            dtMain.Rows(srno1)(8) = Format(dblgstrate, "#######0.00")
                            IntraSgstAmount = IntraSgstAmount + Val(arysp1(2))
                            dtMain.Rows(srno1)(12) = Format(IntraSgstAmount, "#######0.00")
                        ElseIf Val(arysp1(5)) = 1 Then
                            dtMain.Rows(srno1)(8) = Format(Val(arysp1(1)), "#######0.00")
                            InterIgstAmount = InterIgstAmount + Val(arysp1(2))
                            dtMain.Rows(srno1)(10) = Format(InterIgstAmount, "#######0.00")
                        ElseIf Val(arysp1(5)) = 2 Then
                            dblgstrate = dblgstrate + Val(arysp1(1))
                            dtMain.Rows(srno1)(8) = Format(dblgstrate, "#######0.00")
                            IntraCgstAmount = IntraCgstAmount + Val(arysp1(2))
                            dtMain.Rows(srno1)(11) = Format(IntraCgstAmount, "#######0.00")
                        End If
                        If arysp1(5) <> "" Then
                            ' Type 4 amounts go to the row's Cess column and to sumcess, the grand
                            ' total written to row 1.
                            If Val(arysp1(5)) = 4 Then
                                CessAmount = CessAmount + Val(arysp1(2))
                                dtMain.Rows(srno1)(13) = Format(CessAmount, "#######0.00")
                                sumcess = sumcess + Val(arysp1(2))
                            End If
                        End If
                    Next
                End If
                ' Taxable feeds this row's Taxable Value, and TotalTaxable feeds the same column
                ' in row 1.
                Taxable = Taxable + Value3
                dtMain.Rows(srno1)(9) = Format(Taxable, "#######0.00")
                TotalTaxable = TotalTaxable + Val(Value3)
                dtMain.Rows(srno1)(14) = "Add"
                w = w + 1
            Next

            i = 0
            ' These counts are distinct values in dtMain columns, and the three leading rows
            ' are among them. The 3 taken off the note and invoice counts below is for those rows.
            dtm1 = dtMain.DefaultView.ToTable(True, New String() {"Summary For CDNR(6C)"})
            totalnoc = dtm1.Rows.Count
            noofinv = 0
            dtm3 = dtMain.DefaultView.ToTable(True, New String() {"A2"})
            noofinv = dtm3.Rows.Count
            noof = 0
            dtmain1 = dtMain.DefaultView.ToTable(True, New String() {"A3"})
            noof = dtmain1.Rows.Count
            ' Row 1 takes the counts and the sums gathered over all lines: note value in 7,
            ' taxable value in 9 and cess in 13; the integrated, central and state columns of row
            ' 1 are not set here.
            dtMain.Rows(1)(0) = totalnoc - 3
            dtMain.Rows(1)(2) = noofinv - 3
            dtMain.Rows(1)(7) = Format(AmountOfInvoicetotal, "#######0.00")
            dtMain.Rows(1)(9) = Format(TotalTaxable, "#######0.00")
            dtMain.Rows(1)(13) = Format(sumcess, "#######0.00")

            ' dtm's 15 columns are rebuilt only when flag is True; with flag False, a passed dtm
            ' keeps its own columns and needs at least 15 for the writes below.
            If flag = True Then
                dtm.Columns.Add(New DataColumn("Summary For CDNR(6C)", GetType(Object)))
                dtm.Columns.Add(New DataColumn("A1", GetType(Object)))
                dtm.Columns.Add(New DataColumn("A2", GetType(Object)))
                dtm.Columns.Add(New DataColumn("A3", GetType(Object)))
                dtm.Columns.Add(New DataColumn("A4", GetType(Object)))
                dtm.Columns.Add(New DataColumn("A5", GetType(Object)))
                dtm.Columns.Add(New DataColumn("A6", GetType(Object)))
                dtm.Columns.Add(New DataColumn("A7", GetType(Object)))
                dtm.Columns.Add(New DataColumn("A8", GetType(Object)))
                dtm.Columns.Add(New DataColumn("A9", GetType(Object)))
                dtm.Columns.Add(New DataColumn("A10", GetType(Object)))
                dtm.Columns.Add(New DataColumn("A11", GetType(Object)))
                dtm.Columns.Add(New DataColumn("A12", GetType(Object)))
                dtm.Columns.Add(New DataColumn("A13", GetType(Object)))
                dtm.Columns.Add(New DataColumn("A14", GetType(Object)))
            End If

            ' The grid report passes no dtm; its rows are all in dtMain.
            If dtm Is Nothing Then Exit Sub
            ' Three rows are added for the headings; after the clear done for flag True, they
            ' become rows 0 to 2.
            For m = 0 To 2
                row = dtm.NewRow
                dtm.Rows.Add(row)
            Next

            ' Row 0 holds the total labels, row 1 stays blank until the totals are copied into it,
            ' and row 2 holds the column headings.
            For m = 0 To 2
                If m = 2 Then
                    dtm.Rows(m)(0) = "Note/Refund Voucher Number"
                    dtm.Rows(m)(1) = "Note/Refund Voucher date"
                    dtm.Rows(m)(2) = "Invoice/Advance Payment Voucher Number"
                    dtm.Rows(m)(3) = "Invoice/Advance Payment Voucher date"
                    dtm.Rows(m)(4) = "Document Type"
                    dtm.Rows(m)(5) = "Supply Type"
                    dtm.Rows(m)(6) = "Inward Supply Type"
                    dtm.Rows(m)(7) = "Note/Refund Voucher Value"
                    dtm.Rows(m)(8) = "Rate"
                    dtm.Rows(m)(9) = "Taxable Value"
                    dtm.Rows(m)(10) = "Integrated Tax Paid"
                    dtm.Rows(m)(11) = "Central Tax Paid"
                    dtm.Rows(m)(12) = "State/UT Tax Paid"
                    dtm.Rows(m)(13) = "Cess Paid"
                    dtm.Rows(m)(14) = "Action"
                ElseIf m = 0 Then
                    dtm.Rows(m)(0) = "No. of Notes/Vouchers"
                    dtm.Rows(m)(1) = ""
                    dtm.Rows(m)(2) = "No. of Invoices"
                    dtm.Rows(m)(3) = ""
                    dtm.Rows(m)(4) = ""
                    dtm.Rows(m)(5) = ""
                    dtm.Rows(m)(6) = ""
                    dtm.Rows(m)(7) = "Total Note/Voucher Value"
                    dtm.Rows(m)(8) = ""
                    dtm.Rows(m)(9) = "Total Taxable Value"
                    dtm.Rows(m)(10) = "Total Integrated Tax Paid"
                    dtm.Rows(m)(11) = "Central Tax Paid"
                    dtm.Rows(m)(12) = "State/UT Tax Paid"
                    dtm.Rows(m)(13) = "Cess Paid"
                    dtm.Rows(m)(14) = ""
                Else
                    dtm.Rows(m)(0) = ""
                    dtm.Rows(m)(1) = ""
                    dtm.Rows(m)(2) = ""
                    dtm.Rows(m)(3) = ""
                    dtm.Rows(m)(4) = ""
                    dtm.Rows(m)(5) = ""
                    dtm.Rows(m)(6) = ""
                    dtm.Rows(m)(7) = ""
                    dtm.Rows(m)(8) = ""
                    dtm.Rows(m)(9) = ""
                    dtm.Rows(m)(10) = ""
                    dtm.Rows(m)(11) = ""
                    dtm.Rows(m)(12) = ""
                    dtm.Rows(m)(13) = ""
                    dtm.Rows(m)(14) = ""
                End If
            Next

            ' Copies every dtMain column except the last, by position, into the dtm row with
            ' the same index, and sets column 14 of each note row to Add. The heading rows 0
            ' and 2 of dtm are kept, and the totals of row 1 are copied.
            For m = 0 To dtMain.Rows.Count - 1
                ' Past the heading rows, each dtMain row needs a new dtm row before its cells can
                ' be written.
                If m > 2 Then
                    row = dtm.NewRow
                    dtm.Rows.Add(row)
                End If
                For i = 0 To dtMain.Columns.Count - 2
                    If m = 1 Or m > 2 Then dtm.Rows(m)(i) = dtMain.Rows(m)(i)
                    If m > 2 Then dtm.Rows(m)(14) = "Add"
                Next
            Next

        End If

        ' Exit Sub keeps the normal path from running into the handler below.
        Exit Sub
DataFailed:
        ' The message is shown in a warning box and the method returns without raising the error
        ' again, so callers see no failure other than the message.
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub
End Module
