' Builds the CDNR summary rows of a GST report in dtMain from credit notes and from refunds of
' advance receipts that fall in the report period. It first refills the temp table with one row
' per tax name, holding its rate and GST type, and halves the rate of plans on accounts whose
' structure has GSTTYPE 1; the report query then joins that table to pick up each line's rate and
' type. A first pass appends one dtMain row for each run of adjacent raw lines that share a key. A
' second pass walks the same runs with the same key, fills those rows, and sums the amounts parsed
' from pmsCalTaxAmt's item string. Row 1 of dtMain then receives the counts and the grand totals.
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Data.OleDb
Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' dtMain must already hold three leading rows before the call. New rows are appended at the
    ''' end, but the second pass writes from index 3 onwards, so any other starting count puts the
    ''' data in the wrong rows; row 1 receives the totals.
    ''' </summary>
    Private Sub MR_PrepairDataTableWithqueryGSTR4(ByVal dtMain As DataTable, ByVal FromDate As Date, ByVal ToDate As Date, ByVal asCon As OleDbConnection)
        ' A failing statement, such as a failed query or a bad cast, ends the preparation with its
        ' message; the rows written before it stay in dtMain.
        On Error GoTo DataFailed
        Dim dtRawDSH As New DataTable
        Dim dtRawB2B As New DataTable
        Dim dtRawCDNR As New DataTable
        Dim dtRawB2BA As New DataTable

        Dim MR_Row As DataRow

        Dim MR_dblSumTax As Double
        Dim MR_dblTaxAmount As Double
        Dim MR_dblNetNetRateDisCounted As Double
        Dim MR_dblBillTaxAmount As Double
        Dim dblNetRateDisCounted As Double
        Dim dblAmountOFAdvance As Double
        Dim MR_dblNetRateDisCounted As Double
        Dim dblNetAmtAfterDisc As Double

        Dim MR_BillRowCounter As Integer
        Dim MR_BillCount As Integer
        Dim MR_intNoteCount As Integer
        Dim MR_intIndex As Integer
        Dim MR_strChaDR As String
        Dim MR_intSerialNo As Integer
        Dim MR_strChkinvDR As String
        Dim MR_intPartyCount As Integer
        Dim MR_strChkinvDRB As String
        Dim MR_strChkinvType As String

        Dim rowCount As Integer


        Dim mr_strRate2 As String
        Dim mr_strRate1 As Double
        Dim strChkInvNO As String
        Dim strChkInvNOB As String
        Dim strChkInvNOC As String

        Dim MR_dtSlab As DataTable = New DataTable

        Dim MR_dtSamplePara As DataTable = New DataTable
        Dim MR_dtTaxType As DataTable = New DataTable
        Dim MR_dtCompany As DataTable = New DataTable

        ' The tax plan and slab tables are loaded once and passed to pmsCalTaxAmt for every line.
        ' MR_dtCompany holds the Party rows and is what asFilterParty searches.
        MR_dtSamplePara = pmsFillTable("Select * from taxplan", asCon)
        MR_dtSlab = pmsFillTable("select * from taxplanstructure", asCon)
        MR_dtCompany = pmsFillTable("select * from Party", asCon)
        MR_dtTaxType = pmsFillTable("select * from Company", asCon)

        Dim MR_BatchCheck, MR_iPtr, iPtr, MR_strChkNum, MR_strPer, MR_SchemeTotal As Object
        Dim strCode As String = ""
        ' The period always comes from P_Dt1 and P_Dt2; the dates passed in by the caller are
        ' replaced here.
        FromDate = CDate(P_Dt1)
        ToDate = CDate(P_Dt2)


        Dim dblTaxableValue As Double
        Dim MR_dblQTYFree As Double
        Dim adoTemp8 As String

        Dim mainArrInvNoCount() As Object
        Dim MR_int2 As Object = 0
        Dim MR_PartyCount As Object = 0
        Dim MR_int As Object = 0
        Dim dblNetAmount As Double

        ''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Dim dtTemp As DataTable = New DataTable
        Dim dtTemp2 As DataTable = New DataTable
        Dim dtTemp3 As DataTable = New DataTable
        Dim dtTemp4 As DataTable = New DataTable
        Dim dtTemp5 As DataTable = New DataTable

        Dim strInvNo As String = "delete * from temp"

        ' temp is emptied before it is refilled, so tax names left from an earlier run cannot add
        ' extra join matches. If the table does not exist, every later temp step is skipped,
        ' dtRawCDNR stays empty and the summary row gets zero amounts.
        If TableExists_GetSchema("temp", asCon.ConnectionString) = True Then
            Call pmsRunQuery(strInvNo, asCon)
        End If
        dtTemp4 = pmsFillTable("select AccountNo from taxplanstructure where GSTTYPE=1", asCon)
        Dim MR_strACCounts As String
        MR_strACCounts = ""
        Dim MR_arrIGSTItem() As String
        Dim MR_ADH_Rec As DataTable
        ' Accounts whose structure has GSTTYPE 1 are joined into a comma list such as 12,15 for
        ' the IN and NOT IN clauses below.
        For MR_int = 0 To dtTemp4.Rows.Count - 1
            If MR_strACCounts = "" Then
                MR_strACCounts = dtTemp4.Rows(MR_int).Item("AccountNo").ToString
            Else
                MR_strACCounts = MR_strACCounts & "," & dtTemp4.Rows(MR_int).Item("AccountNo").ToString
            End If
        Next

        ' Plans with a nonzero GST type and a positive percent keep their full rate, except the
        ' GSTTYPE 1 accounts, which are excluded here.
        strInvNo = "select distinct taxname,percent as per1,taxplanstructure.gsttype from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where  gsttype<>0 and percent > 0 "
        If MR_strACCounts.Length > 0 Then
            strInvNo = strInvNo & " and account not in (" & MR_strACCounts & ") "
        End If
        ' The GSTTYPE 1 accounts get half their percent, so an 18 percent plan is stored with rate
        ' 9. When the list is empty this query has no account filter, so plans can appear twice,
        ' once at full rate and once at half rate.
        adoTemp8 = "select distinct taxname,percent/2 as per1,taxplanstructure.gsttype  from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where percent > 0 "
        If MR_strACCounts.Length > 0 Then
            adoTemp8 = adoTemp8 & " and account In (" & MR_strACCounts & ") "
        End If
        adoTemp8 = adoTemp8 & " order by per1,taxname"

        dtTemp5 = pmsFillTable(strInvNo & " union all " & adoTemp8, asCon)
        For MR_int = 0 To dtTemp5.Rows.Count - 1
            ' Single quotes in the tax name are doubled for the SQL literal. dstring is the join
            ' key used by both halves of the report query, ddouble holds the rate and dinteger
            ' holds the GST type.
            strInvNo = "insert into temp(dstring,ddouble,dinteger) values ('" & Replace(dtTemp5.Rows(MR_int).Item(0).ToString, "'", "''") & "'," & dtTemp5.Rows(MR_int).Item(1) & "," & dtTemp5.Rows(MR_int).Item(2) & ")"
            If TableExists_GetSchema("temp", asCon.ConnectionString) = True Then
                Call pmsRunQuery(strInvNo, asCon)
            End If
        Next
        dtTemp5.Dispose()
        dtTemp2.Dispose()

        ' Credit notes (doctype C) and advance refund journals (doctype R) are merged with UNION,
        ' which also drops exact duplicate lines. Dates are written as #MM/dd/yyyy# literals, so
        ' the month comes first whatever the locale. The test temp.dinteger <> 4 drops lines of
        ' GST type 4, and it also drops lines whose tax name has no temp row, because their
        ' dinteger is null. In the refund half, the original receipt number and date are reported
        ' as RetInvno and RetInvDate.
        strCode = "" & _
        " SELECT   'C' as doctype,'01-Sales Return' as REASONOFRETURN,iif(credit.PREGST=0,'N','Y') as gsttype,credit.creditno as invno,credit.csno , credit.creditdate as invdate  , credit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, credit.gross, creditdetail.pno1 as ProductCode,  product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, creditdetail.batchno, creditdetail.quantity,  creditdetail.quantityfree as freequantity, creditdetail.qtyrepl as repqty, creditdetail.taxtype as taxper, creditdetail.taxamount as tax,creditdetail.amount,  '' as orderno, Null as orderdate, creditdetail.discountper, 0 as discountrs, 0 as DisForNet, creditdetail.rate1 as rate, creditdetail.orgrate, creditdetail.status, creditdetail.scheme,creditdetail.rate1,creditdetail.rate2,creditdetail.mrp,0 as StateType, creditdetail.RetInvno, creditdetail.RetInvDate,0 as  ReverseChargeBasis,temp.ddouble , temp.dinteger" & _
        " FROM ((((credit LEFT JOIN creditdetail ON credit.creditno = creditdetail.creditno) LEFT JOIN product ON creditdetail.pno1 = product.pno1)  LEFT JOIN party ON credit.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON creditdetail.taxtype = temp.dstring  where party.bstno <> '' and credit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and temp.dinteger <> 4 " & _
        " union  SELECT 'R' as doctype,'01-Sales Return' as REASONOFRETURN,iif(mjournal.PREGST=0,'N','Y') as gsttype,mjournal.mno as invno,mjournal.AutoInc as csno ,  mjournal.mdate as invdate  ,  moneydetail.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,StateMaster.StateName, mjournaldetail.drAmount as gross, [money].ProductCode as ProductCode,  product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, '' as batchno,1 as quantity,0 as freequantity, 0 as repqty, [money].TaxPlanAdvance as taxper,  [money].AdvanceTaxAmount as tax,mjournaldetail.drAmount as amount,'' as orderno,  Null as orderdate,0 as discountper, 0 as discountrs, 0 as DisForNet, mjournaldetail.drAmount as rate, 0 as orgrate, '' as status, '' as scheme,0 as rate1,0 as rate2, mjournaldetail.drAmount as mrp,0 as StateType,[money].mno as Retinvno ,  [money].mdate as Retinvdate,0 as  ReverseChargeBasis,temp.ddouble , temp.dinteger" & _
        " FROM (((((((moneydetail LEFT JOIN [MONEY] ON [MONEY].MNO=MONEYDETAIL.MNO) LEFT JOIN PARTY ON MONEYDETAIL.PCODE=PARTY.PCODE) LEFT JOIN product ON [money].ProductCode = product.pno1) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode)  " & _
        " left join adjustvalue on ((adjustvalue.tono = [money].mno and adjustvalue.type=11) or (adjustvalue.fromno = [money].mno and adjustvalue.type=15))) left join mjournal on [money].mno=mjournal.refundref)" & _
        "left join mjournaldetail on mjournal.mno=mjournaldetail.mno)LEFT JOIN temp ON  [money].TaxPlanAdvance = temp.dstring   " & _
        " where party.bstno <> '' and [money].isAdvancePayment=1 and moneydetail.acctype='Cr' AND PARTY.ACCOUNTTYPE=1 and mjournaldetail.acctype='DR' and instr(mjournal.type,'REFUND')>0 and mjournal.mdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and temp.dinteger <> 4 "
        If TableExists_GetSchema("temp", asCon.ConnectionString) = True Then
            ' The ordering keeps the lines of one note and rate next to each other, and the
            ' run-based grouping below depends on that.
            dtRawCDNR = pmsFillTable(strCode & " order by invdate,csno,doctype,temp.ddouble,taxper,RetInvno,RetInvDate", asCon)
        End If

        MR_strChkinvType = ""
        mr_strRate2 = ""
        strChkInvNOB = ""
        strChkInvNOC = ""
        MR_strChkinvDRB = ""
        strChkInvNO = ""
        MR_strChkinvDR = ""
        MR_strChaDR = ""

        MR_intPartyCount = 0
        MR_BillCount = 0
        MR_intSerialNo = 0
        MR_intNoteCount = 0
        mr_strRate1 = 0
        MR_dblSumTax = 0
        MR_dblTaxAmount = 0
        dblAmountOFAdvance = 0
        dblNetRateDisCounted = 0
        MR_dblNetRateDisCounted = 0
        MR_dblNetNetRateDisCounted = 0
        MR_dblBillTaxAmount = 0
        ' This pass only counts runs. A row is appended whenever the key differs, ignoring case,
        ' from the previous line's key. Two lines of one note at 5 and 12 percent therefore give
        ' two rows, and a key that comes back after a different one gets a second row. The key
        ' always contains spaces, so it never matches the empty starting value and the first line
        ' always opens a row.
        For rowCount = 0 To (dtRawCDNR.Rows.Count - 1)
            '*** 1. When Not Ref/Replaced Bill
            '    a. Initial value
            '    b. In case of new Bill
            MR_strChkinvDR = dtRawCDNR.Rows(rowCount).Item("bstno").ToString & " " & dtRawCDNR.Rows(rowCount).Item("Retinvno").ToString & " " & dtRawCDNR.Rows(rowCount).Item("Invno").ToString & " " & dtRawCDNR.Rows(rowCount).Item("doctype").ToString & " " & dtRawCDNR.Rows(rowCount).Item("gross").ToString & " " & dtRawCDNR.Rows(rowCount).Item(9).ToString & " " & dtRawCDNR.Rows(rowCount).Item("ddouble")
            If UCase(MR_strChkinvDR) <> UCase(MR_strChaDR) Then
                MR_Row = dtMain.NewRow
                dtMain.Rows.Add(MR_Row)
            End If
            MR_strChaDR = dtRawCDNR.Rows(rowCount).Item("bstno").ToString & " " & dtRawCDNR.Rows(rowCount).Item("Retinvno").ToString & " " & dtRawCDNR.Rows(rowCount).Item("Invno").ToString & " " & dtRawCDNR.Rows(rowCount).Item("doctype").ToString & " " & dtRawCDNR.Rows(rowCount).Item("gross").ToString & " " & dtRawCDNR.Rows(rowCount).Item(9).ToString & " " & dtRawCDNR.Rows(rowCount).Item("ddouble")
        Next rowCount

        MR_strChkinvDR = ""
        MR_strChaDR = ""
        ' Starts at 2 so that the first run, which always increments it, writes to row 3. This
        ' pass must build exactly the same key as the first pass, or the writes fall out of step
        ' with the appended rows.
        MR_BillRowCounter = 2

        For rowCount = 0 To (dtRawCDNR.Rows.Count - 1)
            MR_strChkinvDR = dtRawCDNR.Rows(rowCount).Item("bstno").ToString & " " & dtRawCDNR.Rows(rowCount).Item("Retinvno").ToString & " " & dtRawCDNR.Rows(rowCount).Item("Invno").ToString & " " & dtRawCDNR.Rows(rowCount).Item("doctype").ToString & " " & dtRawCDNR.Rows(rowCount).Item("gross").ToString & " " & dtRawCDNR.Rows(rowCount).Item(9).ToString & " " & dtRawCDNR.Rows(rowCount).Item("ddouble")
            If UCase(MR_strChkinvDR) <> UCase(MR_strChaDR) Then
                MR_BillRowCounter = MR_BillRowCounter + 1
                ' The running totals shown in columns 11 and 12 restart with each new run.
                MR_dblBillTaxAmount = 0
                MR_dblNetNetRateDisCounted = 0
            End If
            MR_strChaDR = dtRawCDNR.Rows(rowCount).Item("bstno").ToString & " " & dtRawCDNR.Rows(rowCount).Item("Retinvno").ToString & " " & dtRawCDNR.Rows(rowCount).Item("Invno").ToString & " " & dtRawCDNR.Rows(rowCount).Item("doctype").ToString & " " & dtRawCDNR.Rows(rowCount).Item("gross").ToString & " " & dtRawCDNR.Rows(rowCount).Item(9).ToString & " " & dtRawCDNR.Rows(rowCount).Item("ddouble")
            dblNetRateDisCounted = 0
            MR_int = 0
            dtMain.Rows(MR_BillRowCounter).Item(0) = dtRawCDNR.Rows(rowCount).Item("bstno")
            '' party gstin

            '''''''''''''''''added check for sales Return'''''''''''''''''''''''
            MR_intIndex = 0
            ' mainArrInvNoCount records every line's RetInvno, and the search covers only the
            ' earlier slots. MR_intSerialNo therefore ends as the number of distinct RetInvno
            ' values: A, B, A gives 2. MR_PartyCount, advanced at the end of each line, is the
            ' number of lines seen so far.
            ReDim Preserve mainArrInvNoCount(MR_PartyCount)
            mainArrInvNoCount(MR_PartyCount) = dtRawCDNR.Rows(rowCount).Item("Retinvno").ToString
            Do While MR_intIndex <= MR_PartyCount - 1
                If mainArrInvNoCount(MR_intIndex) = dtRawCDNR.Rows(rowCount).Item("Retinvno").ToString Then
                    Exit Do
                End If
                MR_intIndex = MR_intIndex + 1
            Loop
            If MR_intIndex >= MR_PartyCount Then
                MR_intSerialNo = MR_intSerialNo + 1
            End If
            '''''''''''''''''added check for sales Return end ''''''''''''''''''
            dtMain.Rows(MR_BillRowCounter).Item(1) = dtRawCDNR.Rows(rowCount).Item("PartyName") ''' party name
            ' A RetInvno that starts with SALE- or TOUT-, in any case, is shown without that
            ' prefix, so SALE-0042 becomes 0042.
            If UCase(LTrim(RTrim(Mid(dtRawCDNR.Rows(rowCount).Item("Retinvno").ToString, 1, 5)))) = "SALE-" Or UCase(LTrim(RTrim(Mid(dtRawCDNR.Rows(rowCount).Item("Retinvno").ToString, 1, 5)))) = "TOUT-" Then
                dtMain.Rows(MR_BillRowCounter).Item(2) = LTrim(RTrim(Mid(dtRawCDNR.Rows(rowCount).Item("Retinvno").ToString, 6, Len(dtRawCDNR.Rows(rowCount).Item("Retinvno").ToString))))
            Else
                dtMain.Rows(MR_BillRowCounter).Item(2) = dtRawCDNR.Rows(rowCount).Item("Retinvno")
            End If
            If Not IsDBNull(dtRawCDNR.Rows(rowCount).Item("Retinvdate")) Then
                dtMain.Rows(MR_BillRowCounter).Item(3) = Format(dtRawCDNR.Rows(rowCount).Item("Retinvdate"), "dd-MMM-yyyy")
            End If
            '*** 9. Note Type (d)
            dtMain.Rows(MR_BillRowCounter).Item(4) = dtRawCDNR.Rows(rowCount).Item("Invno") ''' Replaced Bill No
            '*** 9. Note Type (d)
            dtMain.Rows(MR_BillRowCounter).Item(5) = Format(dtRawCDNR.Rows(rowCount).Item("InvDate"), "dd-MMM-yyyy") ''' Replaced Bill Date
            '*** 9. Note Type (d)
            dtMain.Rows(MR_BillRowCounter).Item(6) = UCase(dtRawCDNR.Rows(rowCount).Item("doctype"))

            ' Column 7 is left unset unless both the state code and the state name are present.
            If IsDBNull(dtRawCDNR.Rows(rowCount).Item("StateCode")) = False And IsDBNull(dtRawCDNR.Rows(rowCount).Item("StateName")) = False Then
                dtMain.Rows(MR_BillRowCounter).Item(7) = dtRawCDNR.Rows(rowCount).Item("StateCode") & "-" & dtRawCDNR.Rows(rowCount).Item("StateName")
            End If

            dtMain.Rows(MR_BillRowCounter).Item(8) = Format(dtRawCDNR.Rows(rowCount).Item("gross"), "########0.00")
            dtMain.Rows(MR_BillRowCounter).Item(13) = dtRawCDNR.Rows(rowCount).Item("gsttype")

            ' The note count goes up whenever the note number differs from the previous line's, so
            ' a note spread over adjacent lines counts once. A null Invno cannot be assigned to
            ' this String, and the failure ends in DataFailed.
            MR_strChkinvDRB = dtRawCDNR.Rows(rowCount).Item("Invno")
            If MR_strChkinvDRB <> strChkInvNO Then
                MR_intNoteCount = MR_intNoteCount + 1
            End If
            MR_strChkinvType = UCase(dtRawCDNR.Rows(rowCount).Item("doctype"))
            ' Gross is added once per change of note number or document type, because every line
            ' of a note repeats the header gross. The first line always counts unless its Invno is
            ' empty.
            If MR_strChkinvDRB <> strChkInvNO Or MR_strChkinvType <> mr_strRate2 Then
                dblAmountOFAdvance = dblAmountOFAdvance + Val(dtRawCDNR.Rows(rowCount).Item("gross"))
            End If
            mr_strRate2 = UCase(dtRawCDNR.Rows(rowCount).Item("doctype"))
            strChkInvNO = dtRawCDNR.Rows(rowCount).Item("InvNo")
            ' code added for tax list
            strInvNo = "select taxplan.* , party.* from  (taxplan left join party on party.pcode=taxplan.account) where taxname ='" & Replace(LTrim(RTrim(dtRawCDNR.Rows(rowCount).Item("taxper").ToString)), "'", "''") & "' order by orderby"
            dtTemp3 = pmsFillTable(strInvNo, asCon)
            MR_dblQTYFree = 0
            If IsDBNull(dtRawCDNR.Rows(rowCount).Item("orgrate")) = False Then
                MR_dblQTYFree = Val(dtRawCDNR.Rows(rowCount).Item("orgrate"))
            End If
            dblNetAmount = MR_GetSaleRate(MR_dblQTYFree, dtRawCDNR.Rows(rowCount).Item("rate"), dtTemp3)

            ' code added for tax list end
            If (dtRawCDNR.Rows(rowCount).Item("status").ToString = "F" Or dtRawCDNR.Rows(rowCount).Item("status").ToString = "B" Or dtRawCDNR.Rows(rowCount).Item("status").ToString = "E") Then
                MR_BatchCheck = dtRawCDNR.Rows(rowCount).Item("scheme").ToString
                If MR_BatchCheck = "" Or InStr(MR_BatchCheck, "+") = 0 Then
                    dblNetAmtAfterDisc = (dtRawCDNR.Rows(rowCount).Item("rate1") * dtRawCDNR.Rows(rowCount).Item("quantity"))
                Else
                    MR_iPtr = InStr(MR_BatchCheck, "+")
                    iPtr = Len(LTrim(RTrim(MR_BatchCheck)))
                    MR_strChkNum = Val(Mid(MR_BatchCheck, 1, MR_iPtr - 1))
                    MR_strPer = Val(Mid(MR_BatchCheck, MR_iPtr + 1, iPtr))
                    MR_SchemeTotal = MR_strChkNum + MR_strPer
                    dblNetAmtAfterDisc = 0
                    If MR_SchemeTotal > 0 Then
                        dblNetAmtAfterDisc = ((MR_strChkNum * dtRawCDNR.Rows(rowCount).Item("rate1")) / MR_SchemeTotal) * dtRawCDNR.Rows(rowCount).Item("quantity")
                    End If
                End If
                ' The line total is divided back by quantity, so a unit amount rather than a total
                ' is passed together with the quantity below.
                dblNetAmount = dblNetAmtAfterDisc / dtRawCDNR.Rows(rowCount).Item("quantity")
            Else
                '**** 3.3. For that particular sales -if rate has changed then Quantity * (Rate - Ref/Replc. Rate)
                If dtRawCDNR.Rows(rowCount).Item("status").ToString = "P" Then
                    dblNetAmount = dtRawCDNR.Rows(rowCount).Item("rate2") - dtRawCDNR.Rows(rowCount).Item("rate1")
                End If
            End If
            Dim mstrIGSTItems As String = ""
            Dim MR_double As Double = 0
            ' Both discountrs and DisForNet are selected as 0 in each half of the query, so this
            ' flat discount is 0 for every line.
            MR_double = dtRawCDNR.Rows(rowCount).Item("discountrs") + dtRawCDNR.Rows(rowCount).Item("DisForNet")
            ' mstrIGSTItems starts empty for each line and is read back after the call to fill the
            ' tax columns.
            dblTaxableValue = pmsCalTaxAmt(asCon, dtRawCDNR.Rows(rowCount).Item("taxper"), dtRawCDNR.Rows(rowCount).Item("quantity"), dblNetAmount, dtRawCDNR.Rows(rowCount).Item("mrp"), dtRawCDNR.Rows(rowCount).Item("freequantity"), dtRawCDNR.Rows(rowCount).Item("discountper"), 0, 0, 0, MR_double, mstrIGSTItems, MR_dtSamplePara, MR_dtSlab, "PMS", 0, Nothing)
            Dim MR_dblSumTaxableValue As Double = 0
            Dim MR_dblAmount As Double = 0
            dblNetRateDisCounted = 0
            If mstrIGSTItems <> "" Then
                ' Items are separated by |PMS| and their fields by semicolons. Field 0 feeds
                ' column 11, field 1 feeds column 10, field 2 feeds column 12, field 5 selects
                ' which of these applies and field 6 sets column 9.
                Dim MR_arrIGSTItem1() As String = Split(mstrIGSTItems, "|PMS|")
                For MR_i As Integer = 0 To (MR_arrIGSTItem1.Length - 1)
                    MR_arrIGSTItem = Split(MR_arrIGSTItem1(MR_i), ";")
                    Dim MR_strOutPutAccount As String = ""
                    MR_strOutPutAccount = asFilterParty(MR_dtCompany, Val(MR_arrIGSTItem(3)))
                    MR_dblSumTaxableValue = MR_dblSumTaxableValue + Val(MR_arrIGSTItem(1))
                    ' Only the first nonzero field 0 among this line's items is kept.
                    If MR_dblAmount = 0 Then
                        MR_dblAmount = Val(MR_arrIGSTItem(0))
                    End If
                    ' Column 9 shows 100 minus field 6, so a value of 95 gives 5.00.
                    If Val(MR_arrIGSTItem(6)) > 0 Then
                        dtMain.Rows(MR_BillRowCounter).Item(9) = Format(100 - Val(MR_arrIGSTItem(6)), "#######0.00")
                    End If
                    If MR_arrIGSTItem(5) = "" Then
                        dtMain.Rows(MR_BillRowCounter).Item(10) = "0.00"
                    End If
                    ' The non-empty check is needed because Val of an empty field is 0, which
                    ' would otherwise count as type 0. Types 0 and 2 add their field 1 into a sum
                    ' kept for this line only. Type 1 overwrites column 10 with its own field 1.
                    If (Val(MR_arrIGSTItem(5)) = 0 Or Val(MR_arrIGSTItem(5)) = 2) And (MR_arrIGSTItem(5) <> "") Then
                        dblNetRateDisCounted = dblNetRateDisCounted + Val(MR_arrIGSTItem(1))
                        dtMain.Rows(MR_BillRowCounter).Item(10) = Format(dblNetRateDisCounted, "#######0.00")
                    Else
                        If Val(MR_arrIGSTItem(5)) = 1 Then
                            dtMain.Rows(MR_BillRowCounter).Item(10) = Format(Val(MR_arrIGSTItem(1)), "#######0.00")
                        End If
                    End If
                    If (MR_arrIGSTItem(5) <> "") Then
                        ' Types 3 and 4 add field 2 to the run's column 12 total and also to the
                        ' grand total written to row 1.
                        If Val(MR_arrIGSTItem(5)) = 4 Or Val(MR_arrIGSTItem(5)) = 3 Then
                            MR_dblBillTaxAmount = MR_dblBillTaxAmount + Val(MR_arrIGSTItem(2))
                            dtMain.Rows(MR_BillRowCounter).Item(12) = Format(MR_dblBillTaxAmount, "#######0.00")
                            MR_dblSumTax = MR_dblSumTax + Val(MR_arrIGSTItem(2))
                        End If
                    End If
                Next
            End If
            ' Column 11 accumulates the kept amounts over the run, and MR_dblTaxAmount accumulates
            ' them over all lines for row 1.
            MR_dblNetNetRateDisCounted = MR_dblNetNetRateDisCounted + MR_dblAmount
            dtMain.Rows(MR_BillRowCounter).Item(11) = Format(MR_dblNetNetRateDisCounted, "#######0.00")
            MR_dblTaxAmount = MR_dblTaxAmount + Val(MR_dblAmount)

            MR_PartyCount = MR_PartyCount + 1

        Next rowCount

        ' Repeated values of this column are collapsed across every dtMain row, the three leading
        ' rows included, before the rows are counted.
        MR_ADH_Rec = dtMain.DefaultView.ToTable(True, "Summary For CDNR(9B)")
        MR_BillCount = MR_ADH_Rec.Rows.Count

        dtMain.Rows(1).Item(0) = MR_BillCount - 3
        dtMain.Rows(1).Item(2) = MR_intSerialNo 'Because of grouping and ordering of data, We find differences for no. of counted_party and no. of serial-no. by this way we can fix the Sr. No. for counted_party.
        dtMain.Rows(1).Item(4) = MR_intNoteCount
        dtMain.Rows(1).Item(8) = Format(dblAmountOFAdvance, "#######0.00")
        dtMain.Rows(1).Item(11) = Format(MR_dblTaxAmount, "#######0.00")
        dtMain.Rows(1).Item(12) = Format(MR_dblSumTax, "#######0.00")
        ' Exit Sub keeps the success path from falling through into the message box below.
        Exit Sub
DataFailed:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub
End Module
