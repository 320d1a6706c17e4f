' Builds GST return data (GSTR-3B boxes, GSTR-2 advances, GSTR-4 B2B rows, GSTR-9 summary and HSN
' tables) and the GST input/output and credit ledger reports, as DataTables handed back in
' ListDictionary keys or bound to a grid. The 3B and GSTR-9 paths share one flow: a form object's
' outward routine fills the SaleTable of dsGSTR1, that table is copied, the inward routine fills
' the PurchaseTable of dsGSTR2, and both tables are summed through DataTable.Compute filters in
' MR_GSTR3BSum. The ledger reports use temp4 as a scratch table, filled line by line through
' RG_TaxLineToTemp4 and then grouped. Module dates cdt1/cdt2 and P_Dt1/P_Dt2 carry the period
' between these routines, so they must be set before the builders run.
Imports System.IO
Imports System.Data.OleDb
Imports System.Collections.Specialized

Partial Module pmsMdlGSTReports

#Region "GSTR-3B"
    ''' <summary>
    ''' Builds the GSTR-3B boxes for the Excel utility, as its sibling MR_GSTR3BTMS does for "TRA":
    ''' key "1" is the one-row box table (3-1A ... 6-2B, each a pipe-joined figure list, the same
    ''' layout GSTR3_GSTR3BReport builds for the preview), key "2" the 3.2 state table
    ''' (_TYPE, 3-2A, 3-2B, 3-2C) and key "3" the stop flag (True = nothing to write).
    ''' oldnew 2 is the new style (frmGSTNew.MR_GSTR3BOut/In, period already picked), any other
    ''' value the old one (dorlelioGSTR3Out/In, which ask for the period). AutoOptions replaces
    ''' the credit and date-basis picker in auto mode.
    ''' </summary>
    Public Function MR_GSTR3B(ByVal frm1 As Object, ByVal dg As DataGridView, ByVal lbl As Label, ByVal oldnew As Integer, Optional ByVal AutoOptions As GSTR3BAutoGenerateOptions = Nothing) As ListDictionary
        ' A failing step is skipped and the next line runs, so the function always reaches a
        ' Return with whatever ld holds at that point.
        On Error Resume Next
        Dim ld As New ListDictionary
        ' The stop flag starts True so every early return reports nothing to write; only the
        ' assignments near the end set key "3" to False.
        ld.Add("3", True)
        Dim cn As New OleDbConnection
        pmsOpenConnection(cn)

        ' Credit option code: 0 none, 1 registered parties, 2 unregistered parties, 3 both; the
        ' box table subtracts credit and debit notes for any nonzero value.
        Dim lpCreditLess As Integer = 0
        Dim FlgRcmIn As Boolean = False
        Dim tbl3 As DataTable
        If AutoOptions IsNot Nothing Then
            ' Example: both include-credit options on gives 3, only the unregistered one gives 2,
            ' neither leaves 0.
            If AutoOptions.RegisteredPartyIncludeCredit And AutoOptions.UnregisteredPartyIncludeCredit Then
                lpCreditLess = 3
            ElseIf AutoOptions.RegisteredPartyIncludeCredit Then
                lpCreditLess = 1
            ElseIf AutoOptions.UnregisteredPartyIncludeCredit Then
                lpCreditLess = 2
            End If
            ' In auto mode the invoice-date basis comes straight from the options instead of the
            ' date-basis picker.
            FlgRcmIn = AutoOptions.UseInvoiceDate
            If AutoOptions.ValidateBeforeGenerate Then
                ' The validation report fills dg, whose row count is then used as the exception
                ' test below.
                Dim vdata = MRV_GstValidationReport_Main(dg, lbl, True, cdt1, cdt2, Nothing, Nothing, False, False, Nothing, "", "GST_VALIDATION", 0, frm1, False, "", Nothing, "Register Wise", False)
                ' Exceptions left in the grid stop the run unless the options say to go on.
                If dg.RowCount > 1 And AutoOptions.ContinueAnyway = False Then
                    cn.Close()
                    Return ld
                End If
            End If
        ElseIf oldnew = GSTR3BAutoGenerateOptions.ReportStyleNewGstr3B Then
            ' Same stored credit settings and picker as GSTR3_GSTR3BReport (new style).
            Dim lpr3 As Boolean = False : Dim lpru3 As Boolean = False
            ' A FieldValue1 above zero switches the registered-party credit on; a missing
            ' PARAMETER2 row leaves it off.
            tbl3 = pmsFillTable("Select [FieldValue1] from PARAMETER2 where ucase(fieldname1)='GSTCREDITLESSREGPARTY'", cn)
            If tbl3.Rows.Count > 0 Then
                If Val(tbl3.Rows(0).Item("FieldValue1").ToString) > 0 Then lpr3 = True : lpCreditLess = 1
            End If
            tbl3 = pmsFillTable("Select [FieldValue1] from PARAMETER2 where ucase(fieldname1)='GSTCREDITLESSUNREGPARTY'", cn)
            If tbl3.Rows.Count > 0 Then
                If Val(tbl3.Rows(0).Item("FieldValue1").ToString) > 0 Then lpru3 = True : lpCreditLess = 2
            End If
            ' Both stored settings on overrides the single codes assigned above, so stored
            ' registered plus unregistered becomes 3.
            If lpr3 And lpru3 Then lpCreditLess = 3
            ' Each option whose stored setting is on gets the |SL| prefix, the same marker the
            ' date-basis list uses for its first entry.
            Dim atext As String = IIf(lpr3, "|SL|", "") & "Registered Party Report (Less Credit)," & IIf(lpru3, "|SL|", "") & "UnRegistered Party Report (Less Credit)"
            ' The second picker list is the date basis: row 1 of DataGridView3 is "By Invdate".
            JK_LoadCusparty(atext, 1, "Select All", "2000,2000", "1,1", 1, cn, 1, "", "", "", 0, "", "", "", 0, Nothing, "|SL|By Rec Date,By Invdate", 1, "Select:", "1500", "1", 2, cn, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)
            If JK_FrmCusparty.JK_Close Then
                cn.Close()
                Return ld
            End If
            ' The picker's credit ticks are only compared with the stored settings; lpCreditLess
            ' keeps the stored values whatever is ticked.
            Dim CrNRgr As Boolean = (JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True)
            Dim CrNUnRgr As Boolean = (JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True)
            If JK_FrmCusparty.DataGridView3.Rows(1).Cells(0).Value = True Then FlgRcmIn = True
            ' A tick that differs from the stored setting brings up the message; choosing the
            ' first button opens the GST parameter form and stops the run, and any other choice
            ' goes on with the stored settings.
            If lpr3 <> CrNRgr Or lpru3 <> CrNUnRgr Then
                Dim rgrqmsg As String = Space(2) + "Changes In Credit Note Selection For Register Or" + Chr(13) + Chr(10) +
                                        Space(2) + " UnRegister Party To Prepare GSTR-3B Is Not Allowed Here. " + Chr(13) + Chr(10) +
                                        Space(5) + "To Change The Setting Go To->Settings->Gst Parameters"
                If ShowCustomeMsgBoxJK(rgrqmsg, "&Open Gst Setting,&Ok! Prepare GSTR-3B", "Credit Note Setting Not Allowed Here!", "", "1", enmMsgBoxStyle.MsgInfo, 25, Nothing, Nothing, Nothing) = 1 Then
                    Dim GSTfrm As New pmsFrmGSTParameter
                    GSTfrm.MdiParent = MdiForm
                    MRV_CreditSetting4regunregparty(GSTfrm, cn.ConnectionString)
                    GSTfrm.Show()
                    cn.Close()
                    Return ld
                End If
            End If
        Else
            ' Old style: the two credit choices map to codes 1 and 2 and the second list gives the
            ' date basis.
            JK_LoadCusparty("Less Credit/Debit(On GST Criteria),Less Credit/Debit(All)", 1, "SELECT TYPE", "2000", "1", 2, cn, 0, "", "", "|SL|By Rec Date,By Invdate", 1, "Select:", "1500", "1", 2, cn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)
            If JK_FrmCusparty.JK_Close Then
                cn.Close()
                Return ld
            End If
            ' When both rows are ticked the second test runs last, so lpCreditLess ends as 2.
            If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then lpCreditLess = 1
            If JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then lpCreditLess = 2
            ' Row 1 of the date-basis list is "By Invdate", which sets the invoice-date flag for
            ' the inward routine.
            If JK_FrmCusparty.DataGridView2.Rows(1).Cells(0).Value = True Then FlgRcmIn = True
        End If

        If lbl IsNot Nothing Then lbl.Text = "Preparing GSTR-3B ..."
        ' The inward routine empties the shared dtMain that dsGSTR1 holds as SaleTable, so the
        ' outward rows are copied before it runs.
        Dim dtSale As DataTable = Nothing
        ' Auto mode always takes the new-style routines, whatever oldnew holds.
        If oldnew = GSTR3BAutoGenerateOptions.ReportStyleNewGstr3B Or AutoOptions IsNot Nothing Then
            frm1.MR_GSTR3BOut("ALL", 1, Nothing, lpCreditLess)
            ' The copy must be taken here, between the outward and inward calls; reading SaleTable
            ' after the inward call would give an emptied table.
            dtSale = mdlGSTR.dsGSTR1.Tables("SaleTable").Copy
            frm1.MR_GSTR3BIn("INVOICES+DEBIT", 1, Nothing, FlgRcmIn, lpCreditLess)
        Else
            frm1.dorlelioGSTR3Out("ALL", 1, Nothing, lpCreditLess)
            dtSale = mdlGSTR.dsGSTR1.Tables("SaleTable").Copy
            frm1.dorlelioGSTR3In("INVOICES+DEBIT", 1, Nothing, FlgRcmIn)
        End If
        ' PurchaseTable is used without a copy because nothing runs after it that refills dsGSTR2.
        Dim dtPur As DataTable = mdlGSTR.dsGSTR2.Tables("PurchaseTable")
        If dtSale Is Nothing Then dtSale = New DataTable
        If dtPur Is Nothing Then dtPur = New DataTable
        Dim ptx As String = ""
        ' The company state code splits 3.2 rows into inter-state and the company's own state.
        Dim dtc As DataTable = pmsFillTable("select statecode from company", cn)
        If dtc.Rows.Count > 0 Then ptx = dtc.Rows(0).Item("statecode").ToString

        Dim dtBox As New DataTable
        ' The box table sums the two sets and also queries debit notes and vouchers for the
        ' cdt1..cdt2 period on the open connection.
        dtBox = MR_GSTR3BBoxTable(dtSale, dtPur, lpCreditLess, cdt1, cdt2, cn)
        Dim dtState As DataTable = MR_GSTR3BStateTable(dtSale, ptx)

        dtBox.TableName = "GSTR3B"
        dtState.TableName = "GSTR3B_3_2"
        ' The keys are replaced, not added, so a caller reads "1" and "2" only when "3" is False.
        ld.Item("1") = dtBox
        ld.Item("2") = dtState
        ld.Item("3") = False
        If lbl IsNot Nothing Then lbl.Text = "GSTR-3B [" & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy") & "]"
        cn.Close()
        Return ld
    End Function

    ''' <summary>Runs sql with values bound to its ? placeholders, in order (dates as Date).</summary>
    Private Function MR_G2Fill(ByVal sql As String, ByVal cn As OleDbConnection, ParamArray values() As Object) As DataTable
        ' Parameters in OleDb are positional, so values must be passed in the same order as the ?
        ' marks appear in sql.
        Dim tbl As New DataTable
        Using cmd As New OleDbCommand(sql, cn)
            For Each v As Object In values
                ' Dates are bound as OleDbType.Date so the provider compares them as dates rather
                ' than as text in the local format.
                If TypeOf v Is Date Then
                    cmd.Parameters.Add(New OleDbParameter("?", OleDbType.Date)).Value = v
                Else
                    ' Every value that is not a Date gets its OLE DB type inferred from its
                    ' runtime type.
                    cmd.Parameters.AddWithValue("?", v)
                End If
            Next
            ' The adapter opens and closes the connection itself only when it is closed; an
            ' already open cn stays open.
            Using da As New OleDbDataAdapter(cmd)
                da.Fill(tbl)
            End Using
        End Using
        Return tbl
    End Function

    ''' <summary>Sum of expr over the rows matching filter; 0 when the table lacks a column or nothing matches.</summary>
    Private Function MR_GSTR3BSum(ByVal dt As DataTable, ByVal expr As String, ByVal filter As String) As Double
        Try
            ' Compute returns DBNull when no row matches, which prints as an empty string and Val
            ' turns into 0.
            Return Val(dt.Compute(expr, filter).ToString)
        Catch ex As Exception
            ' A filter naming a column the table lacks throws, which is read as 0 so a missing
            ' column never stops a box.
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' The one-row box table of GSTR3_GSTR3BReport (mdlGSTR.Gstr3bReport.vb), built from the same SaleTable
    ''' (dsGSTR1) and PurchaseTable (dsGSTR2) filters: 3.1 "taxable|IGST|CGST|SGST|Cess", 4
    ''' "IGST|CGST|SGST|Cess", 5 "inter|intra", 6.1 "payable|IGST paid|CGST paid|SGST paid|Cess paid".
    ''' </summary>
    Friend Function MR_GSTR3BBoxTable(ByVal dt3 As DataTable, ByVal dpos3 As DataTable, ByVal lpCreditLess As Integer, ByVal DateFrom As Date, ByVal DateTo As Date, ByVal CN As OleDbConnection) As DataTable
        On Error Resume Next
        Dim dtB As New DataTable
        ' Every box is a text column holding pipe-joined figures, not a number, so callers split
        ' on "|" to read the parts.
        For Each c As String In New String() {"3-1A", "3-1B", "3-1C", "3-1D", "3-1E", "4-A1", "4-A2", "4-A3", "4-A4", "4-A5", "4-B1", "4-B2", "4-C", "4-D1", "4-D2", "5-A", "5-B", "6-1-A", "6-1-B", "6-1-C", "6-1-D", "6-2A", "6-2B"}
            dtB.Columns.Add(c)
        Next
        Dim dr As DataRow = dtB.NewRow
        ' Every figure in the joined boxes is rounded to two places before it is written, except
        ' the 4-B2 and 6.1 values.
        Dim R2 As Func(Of Double, Double) = Function(x) Math.Round(x, 2)
        Dim f As String
        Dim ti, tc, tsg, tce, bi, bc As Double
        Dim TaxI, TaxC, TaxS, TaxCess As Double

        ' 3.1(a): SALE in categories 0/1, less CREDIT when a credit option is on.
        f = "productcategory in(1,0) and DocumentType='SALE'"
        ' The taxable value of a box is the IGST taxable plus the CGST taxable column, so a row is
        ' counted once whichever taxable column carries its value.
        bi = MR_GSTR3BSum(dt3, "sum(IntegratedTaxOnAmount)", f) : bc = MR_GSTR3BSum(dt3, "sum(centralTaxOnAmount)", f)
        ti = MR_GSTR3BSum(dt3, "sum(IntegratedTaxAmount)", f) : tc = MR_GSTR3BSum(dt3, "sum(centralTaxAmount)", f)
        tsg = MR_GSTR3BSum(dt3, "sum(stateTaxAmount)", f) : tce = MR_GSTR3BSum(dt3, "sum(cessTaxAmount)", f)
        ' Example: SALE IGST taxable 1000 and CGST taxable 500 with a CREDIT IGST taxable of 200
        ' gives 3-1A taxable 1300 under any credit option, 1500 with none.
        If lpCreditLess = 1 Or lpCreditLess = 2 Or lpCreditLess = 3 Then
            f = "productcategory in(1,0) and DocumentType='CREDIT'"
            bi -= MR_GSTR3BSum(dt3, "sum(IntegratedTaxOnAmount)", f) : bc -= MR_GSTR3BSum(dt3, "sum(centralTaxOnAmount)", f)
            ti -= MR_GSTR3BSum(dt3, "sum(IntegratedTaxAmount)", f) : tc -= MR_GSTR3BSum(dt3, "sum(centralTaxAmount)", f)
            tsg -= MR_GSTR3BSum(dt3, "sum(stateTaxAmount)", f) : tce -= MR_GSTR3BSum(dt3, "sum(cessTaxAmount)", f)
        End If
        ' Layout: taxable|IGST|CGST|SGST|Cess.
        dr("3-1A") = R2(bi + bc) & "|" & R2(ti) & "|" & R2(tc) & "|" & R2(tsg) & "|" & R2(tce)
        ' The 3.1(a) taxes are held here so 3.1(d) can be added to them for the payable column of
        ' 6.1.
        TaxI = ti : TaxC = tc : TaxS = tsg : TaxCess = tce
        ' 3.1(b) zero rated: always zeros in the box.
        dr("3-1B") = "0|0|0|0|0"
        ' 3.1(c) nil rated / exempted: value only.
        bi = MR_GSTR3BSum(dt3, "sum(NetAmount)", "productcategory in(2,3) and DocumentType='SALE'")
        ' Only the value is reported; the four tax parts stay zero for nil rated and exempt
        ' supplies.
        dr("3-1C") = R2(bi) & "|0|0|0|0"
        ' 3.1(d) inward supplies liable to reverse charge (from SaleTable), added to tax payable.
        f = "DocumentType='PURREVERCE'"
        ' PURREVERCE rows are read from the outward set dt3, not from the purchase set.
        bi = MR_GSTR3BSum(dt3, "sum(IntegratedTaxOnAmount)", f) : bc = MR_GSTR3BSum(dt3, "sum(centralTaxOnAmount)", f)
        ti = MR_GSTR3BSum(dt3, "sum(IntegratedTaxAmount)", f) : tc = MR_GSTR3BSum(dt3, "sum(centralTaxAmount)", f)
        tsg = MR_GSTR3BSum(dt3, "sum(stateTaxAmount)", f) : tce = MR_GSTR3BSum(dt3, "sum(cessTaxAmount)", f)
        dr("3-1D") = R2(bi + bc) & "|" & R2(ti) & "|" & R2(tc) & "|" & R2(tsg) & "|" & R2(tce)
        ' After this line TaxI..TaxCess hold 3.1(a) plus 3.1(d), the payable figures used in 6.1.
        TaxI += ti : TaxC += tc : TaxS += tsg : TaxCess += tce
        ' 3.1(e) non-GST: category 4, every document type.
        bi = MR_GSTR3BSum(dt3, "sum(NetAmount)", "productcategory=4")
        dr("3-1E") = R2(bi) & "|0|0|0|0"

        dr("4-A1") = "0|0|0|0"
        dr("4-A2") = "0|0|0|0"
        ' ITC 2 lines are kept out of the reverse-charge credit, as they are in 4-A5.
        f = "DocumentType='PURREVERCE' AND ITC<>2 "
        dr("4-A3") = R2(MR_GSTR3BSum(dt3, "sum(IntegratedTaxAmount)", f)) & "|" & R2(MR_GSTR3BSum(dt3, "sum(centralTaxAmount)", f)) & "|" & R2(MR_GSTR3BSum(dt3, "sum(stateTaxAmount)", f)) & "|" & R2(MR_GSTR3BSum(dt3, "sum(cessTaxAmount)", f))
        dr("4-A4") = "0|0|0|0"
        dr("4-B1") = "0|0|0|0"

        ' 4-B2: debit-note tax lines grouped by the first two letters of the tax account (IG/CG/SG).
        Dim Q2 As String = "Select Sum(taxamt1) as taxAmt,taxtyp from(" +
        "Select ((dd.taxamount * t.percent)/ptot) as taxAmt,iif(len(taxAmt)>0,taxAmt,prodtax) as taxamt1 ,d.prodtax,d.creditdate,dd.taxtype,t.account,t.percent,iif(len(t.printname) >0,Left(t.printname,Len(t.printname)-1)) AS ptot,t.printname,t.applicablefor,t.taxname,party.pname,iif(len(party.pname) > 0,left(party.pname,2),party.pname) as taxtyp  from ((debit as d left join debitdetail as dd on d.creditno = dd.creditno ) left join taxplan as t on t.taxname =dd.taxtype) left join party on party.pcode = t.account WHERE t.percent > 0 and d.creditdate between ? and ? ) group by taxtyp"
        ' The query takes each debit-note tax line's share by the plan percent, groups them by the
        ' first two letters of the tax account name and is limited to the period.
        Dim taxni As DataTable = MR_G2Fill(Q2, CN, DateFrom, DateTo)
        Dim crI As Double = 0, crC As Double = 0, crS As Double = 0
        If taxni IsNot Nothing Then
            For Each rt As DataRow In taxni.Rows
                ' Groups whose prefix is not IG, CG or SG are ignored, and there is no cess part,
                ' so the fourth figure is always 0.
                Select Case UCase(rt.Item("taxtyp").ToString)
                    Case "IG" : crI = Val(rt.Item("taxAmt").ToString)
                    Case "CG" : crC = Val(rt.Item("taxAmt").ToString)
                    Case "SG" : crS = Val(rt.Item("taxAmt").ToString)
                End Select
            Next
        End If
        ' Layout IGST|CGST|SGST|Cess; these figures are written unrounded.
        dr("4-B2") = crI & "|" & crC & "|" & crS & "|0"
        dr("4-C") = "0|0|0|0"
        dr("4-D1") = "0|0|0|0"
        dr("4-D2") = "0|0|0|0"

        ' 4-A5 all other ITC: PUR and vchinv in categories 0/1 (ITC<>2), less DEBIT on a credit option.
        f = "(DocumentType='PUR' or DocumentType='vchinv') and productcategory in(1,0) AND ITC<>2 "
        ' The inward set dpos3 supplies 4-A5; PUR and vchinv rows in categories 0/1 count, and ITC
        ' 2 lines are left out.
        ti = MR_GSTR3BSum(dpos3, "sum(IntegratedTaxAmount)", f) : tc = MR_GSTR3BSum(dpos3, "sum(centralTaxAmount)", f)
        tsg = MR_GSTR3BSum(dpos3, "sum(stateTaxAmount)", f) : tce = MR_GSTR3BSum(dpos3, "sum(cessTaxAmount)", f)
        ' Example: PUR IGST 180 with a DEBIT IGST of 18 gives 162 under any credit option, 180
        ' with none.
        If lpCreditLess = 1 Or lpCreditLess = 2 Or lpCreditLess = 3 Then
            f = "productcategory in(1,0) and DocumentType='DEBIT'"
            ti -= MR_GSTR3BSum(dpos3, "sum(IntegratedTaxAmount)", f) : tc -= MR_GSTR3BSum(dpos3, "sum(centralTaxAmount)", f)
            tsg -= MR_GSTR3BSum(dpos3, "sum(stateTaxAmount)", f) : tce -= MR_GSTR3BSum(dpos3, "sum(cessTaxAmount)", f)
        End If
        dr("4-A5") = R2(ti) & "|" & R2(tc) & "|" & R2(tsg) & "|" & R2(tce)

        ' 5: composition suppliers and nil/exempt (5-A), non-GST (5-B), split on the company state.
        If dpos3.Rows.Count > 0 Then
            Dim ptx As String = ""
            Dim dtc As DataTable = pmsFillTable("select statecode from company", CN)
            If dtc.Rows.Count > 0 Then ptx = dtc.Rows(0).Item("statecode").ToString
            ' Inter-state composition (partytaxnature 1) and nil/exempt purchases; the company
            ' state code is quoted into the filter as text.
            Dim Tsup As Double = MR_GSTR3BSum(dpos3, "sum(NetAmount)", "DocumentType='PUR' and statecode <> '" & ptx & "' and partytaxnature ='1' ") + MR_GSTR3BSum(dpos3, "sum(NetAmount)", "DocumentType='PUR' and productcategory in(3,2) and statecode <> '" & ptx & "' ")
            Dim Tsupl As Double = MR_GSTR3BSum(dpos3, "sum(NetAmount)", "DocumentType='PUR' and statecode = '" & ptx & "' and partytaxnature ='1'") + MR_GSTR3BSum(dpos3, "sum(NetAmount)", "DocumentType='PUR' and productcategory in(3,2) and statecode = '" & ptx & "' ")
            Dim Rsupp As Double = MR_GSTR3BSum(dpos3, "sum(NetAmount)", "DocumentType='PUR' and productcategory=4 and statecode <> '" & ptx & "'")
            Dim Rsupl As Double = MR_GSTR3BSum(dpos3, "sum(NetAmount)", "DocumentType='PUR' and productcategory=4 and statecode = '" & ptx & "'")
            dr("5-A") = R2(Tsup) & "|" & R2(Tsupl)
            dr("5-B") = R2(Rsupp) & "|" & R2(Rsupl)
        End If

        ' 6.1: tax payable from 3.1(a)+(d), paid from voucher debits to the GST type accounts.
        Dim paid(4) As Double
        ' GST types in slot order IGST, CGST, SGST, cess, matching MR_GstTypeSlot.
        Dim gtypes() As Integer = {1, 2, 0, 4}
        For k As Integer = 0 To 3
            ' Paid is the sum of Dr amounts posted in the period to every account that
            ' taxplanstructure maps to that GST type.
            Dim tp As DataTable = MR_G2Fill("select sum(dramount) as AMT from voucherdetail where pcode in (select accountno from taxplanstructure where gsttype=" & gtypes(k) & ") and acctype='Dr' and voucherdetail.mdate between ? and ?", CN, DateFrom, DateTo)
            ' With no matching voucher the SUM is null, its text is empty and Val makes it 0.
            If tp IsNot Nothing AndAlso tp.Rows.Count > 0 Then paid(k) = Val(tp.Rows(0).Item("AMT").ToString)
        Next
        ' Layout payable|IGST paid|CGST paid|SGST paid|Cess paid, so each row puts its paid figure
        ' in its own column.
        dr("6-1-A") = TaxI & "|" & paid(0) & "|0|0|0"
        dr("6-1-B") = TaxC & "|0|" & paid(1) & "|0|0"
        dr("6-1-C") = TaxS & "|0|0|" & paid(2) & "|0"
        dr("6-1-D") = TaxCess & "|0|0|0|" & paid(3)
        dtB.Rows.Add(dr)
        Return dtB
    End Function

    ''' <summary>
    ''' The 3.2 table of GSTR3_GSTR3BReport: inter-state SALE supplies per state to unregistered
    ''' persons (a), composition persons (b) and UIN holders (c); a zero row for a type with none.
    ''' </summary>
    Friend Function MR_GSTR3BStateTable(ByVal dt3 As DataTable, ByVal ptx As String) As DataTable
        On Error Resume Next
        ' Column _TYPE holds a, b or c; 3-2A the place of supply, 3-2B the taxable value, 3-2C the
        ' IGST.
        Dim dtS As New DataTable
        dtS.Columns.Add("_TYPE") : dtS.Columns.Add("3-2A") : dtS.Columns.Add("3-2B") : dtS.Columns.Add("3-2C")
        ' Tracks which supply types got a row so each type appears at least once in the table.
        Dim seen As New Dictionary(Of String, Boolean) From {{"a", False}, {"b", False}, {"c", False}}
        ' The distinct flag gives one row per state code and name pair in the outward set.
        Dim states As DataTable = New DataView(dt3).ToTable(True, "statecode", "StateName")
        For Each r As DataRow In states.Rows
            Dim sc As String = r.Item("statecode").ToString
            ' Blank, zero and company-state codes are skipped; the test uses Val, so "07" and "7"
            ' count as the same state.
            If sc = "" OrElse Val(sc) = 0 OrElse Val(sc) = Val(ptx) Then Continue For
            Dim fb As String = "productcategory in(1,0) and DocumentType='SALE' and statecode='" & sc & "'"
            ' a: no GSTIN; b: composition party (partytaxnature 1) with a GSTIN; c: partytaxnature
            ' 4.
            Dim parts()() As String = {New String() {"a", fb & " and ISNULL(GSTIN,'')=''"}, New String() {"b", fb & " and partytaxnature ='1' and GSTIN <> ''"}, New String() {"c", fb & " and partytaxnature ='4'"}}
            For Each p As String() In parts
                Dim tx As Double = MR_GSTR3BSum(dt3, "sum(IntegratedTaxAmount)", p(1))
                ' Only a positive IGST total makes a row, so credit-heavy or zero-tax states are
                ' left out.
                If tx > 0 Then
                    dtS.Rows.Add(p(0), r.Item("StateName").ToString & " " & sc, MR_GSTR3BSum(dt3, "sum(IntegratedTaxOnAmount)", p(1)), tx)
                    seen(p(0)) = True
                End If
            Next
        Next
        ' Example: sales only to unregistered buyers in two other states give two "a" rows plus
        ' zero rows for b and c.
        For Each k As String In New String() {"a", "b", "c"}
            If Not seen(k) Then dtS.Rows.Add(k, "", 0, 0)
        Next
        Return dtS
    End Function
#End Region

#Region "GSTR-2 advances"
    ''' <summary>
    ''' GSTR-2 (10) statement of advances paid / adjusted: the advances-paid table of MR_ATGSTR4
    ''' followed by the adjustment table of MR_ATADJGSTR4, in one grid.
    ''' </summary>
    Public Sub MR_ADVANCE(ByVal dg As DataGridView, Optional ByVal src As Integer = 0)
        On Error Resume Next
        ' The two builders fill these tables; dg is passed to them as well and is rebound below.
        Dim dtPaid As New DataTable
        Dim dtAdj As New DataTable
        dorlelioMdlGSTReports.MR_ATGSTR4(dg, dtPaid, True)
        dorlelioMdlGSTReports.MR_ATADJGSTR4(dg, dtAdj, True)

        ' The output takes its columns from the advances-paid table; adjustment rows are fitted
        ' into that layout.
        Dim dtOut As DataTable = dtPaid.Copy
        dtOut.TableName = "ADVANCE"
        ' One empty row separates the paid rows from the adjustment rows.
        dtOut.Rows.Add(dtOut.NewRow)
        For Each r As DataRow In dtAdj.Rows
            Dim nr As DataRow = dtOut.NewRow
            ' Values are copied by column position, up to the smaller column count, so extra
            ' adjustment columns are dropped.
            For c As Integer = 0 To Math.Min(dtAdj.Columns.Count, dtOut.Columns.Count) - 1
                nr(c) = r(c)
            Next
            dtOut.Rows.Add(nr)
        Next
        ' The grid is unbound before its rows and columns are cleared, since rows of a bound grid
        ' cannot be cleared directly.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        dg.DataSource = dtOut
    End Sub
#End Region

#Region "GSTR-4 B2B"
    ''' <summary>
    ''' Twin of MR_PrepairDataTableWithqueryPURGSTR4 for registered suppliers (bstno filled): one
    ''' row per invoice and rate from row 3 on, in the 19 columns of
    ''' MR_CreateColumnForAdvanceDetailsPGSTR44 (GSTIN, invoice no/date/value, place of supply,
    ''' reverse charge, type, rate, taxable, IGST, CGST, SGST, cess, action, ITC eligibility,
    ''' availed IGST/CGST/SGST/cess); counts and totals in row 1.
    ''' </summary>
    Public Sub MR_PrepairDataTableWithqueryPGSTR4(dtMain As DataTable, FromDate As Date, ToDate As Date, prjname As String, asCon As OleDbConnection, Optional useCusParty As Boolean = True, Optional ssno1 As Integer = 0, Optional ssno2 As Integer = 0, Optional ssno3 As Integer = 0, Optional ByRef dtmain2 As DataTable = Nothing, Optional flag As Boolean = False)
        ' With errors skipped, a failed fill or picker read lets the rest run on partial data.
        On Error Resume Next
        ' When flag is True, dtmain2 is emptied of rows and columns here and gets a copy of dtMain
        ' at the end.
        If flag = True Then
            dtmain2.Clear()
            dtmain2.Columns.Clear()
        End If
        Dim dtTaxPlan As DataTable = pmsFillTable("Select * from taxplan", asCon)
        Dim dtTaxStr As DataTable = pmsFillTable("select * from taxplanstructure", asCon)
        Dim dtCompany As DataTable = pmsFillTable("select * from Company", asCon)
        ' The period used always comes from P_Dt1/P_Dt2, whatever dates were passed in.
        FromDate = JK_ModCommonForAll.P_Dt1
        ToDate = JK_ModCommonForAll.P_Dt2

        ' Document sources: 1 purchase only, 2 transfer-in only, 3 both.
        Dim pur_c As Integer = 1
        If useCusParty And (UCase(prjname) = "PMS" Or UCase(prjname) = "JMS") Then
            Call JK_LoadCusparty("|SL|PURCHASE,TRANSFERIN", 1, "Select All", "1000", "1", 1, asCon, 0, "", "", "BY RECEIVING NO AND RECEIVING DATE,BY INVOICE NO AND INVOICE DATE,BY RECEIVING NO AND INVOICE DATE", 1, "Select All", "2500", "1", 2, asCon, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)
            If JK_FrmCusparty.JK_Close Then Exit Sub
            ' Example: both ticked gives 3, only TRANSFERIN gives 2; only PURCHASE, or nothing
            ' ticked, keeps 1.
            If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True And JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                pur_c = 3
            ElseIf JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                pur_c = 2
            End If
            ' Each date-basis option becomes 0 or 1; the checks below take the first one set, in
            ' this order.
            ssno1 = IIf(JK_FrmCusparty.DataGridView2.Rows(0).Cells(0).Value = True, 1, 0)
            ssno2 = IIf(JK_FrmCusparty.DataGridView2.Rows(1).Cells(0).Value = True, 1, 0)
            ssno3 = IIf(JK_FrmCusparty.DataGridView2.Rows(2).Cells(0).Value = True, 1, 0)
            JK_FrmCusparty.Close()
        End If
        ' Only the PMS and JMS projects are built; for any other name the sub ends without
        ' touching dtMain.
        If Not (UCase(prjname) = "PMS" Or UCase(prjname) = "JMS") Then Exit Sub

        ' Invoice number and date columns as in the unregistered twin.
        Dim pInv As String, tInv As String, pDate As String, tDate As String
        ' With no basis ticked, or useCusParty False and no ssno passed, invoice number and
        ' receiving date are used.
        If ssno1 = 1 Then
            pInv = "purchase.sno" : pDate = "purchase.sdate" : tInv = "transferin.sno" : tDate = "transferin.sdate"
        ElseIf ssno2 = 1 Then
            pInv = "purchase.invno" : pDate = "purchase.invdate" : tInv = "transferin.invno" : tDate = "transferin.invdate"
        ElseIf ssno3 = 1 Then
            pInv = "purchase.sno" : pDate = "purchase.invdate" : tInv = "transferin.sno" : tDate = "transferin.invdate"
        Else
            pInv = "purchase.invno" : pDate = "purchase.sdate" : tInv = "transferin.invno" : tDate = "transferin.sdate"
        End If
        ' A non-empty bstno selects registered suppliers; products with GST category 0, 1 or none
        ' are included.
        Dim sqlP As String = "SELECT 'P' as doctype, " & pInv & " as invno, " & pDate & " as invdate, purchase.sno, party.pname as PartyName, party.bstno, party.STATECODE, StateMaster.StateName, purchase.gross, purchase.ReverseChargeBasis, product.producttype, product.itc, purchasedetail.taxper, purchasedetail.qtybilled as quantity, purchasedetail.qtyfree as freequantity, purchasedetail.discountper, 0 as discountrs, 0 as DisForNet, purchasedetail.purchaserate as rate, purchasedetail.mrp " &
            "FROM (((purchase LEFT JOIN purchasedetail ON purchase.sno = purchasedetail.sno) LEFT JOIN product ON purchasedetail.pno1 = product.pno1) LEFT JOIN party ON purchase.pcode = party.pcode) LEFT JOIN StateMaster ON party.STATECODE = StateMaster.StateCode " &
            "where party.bstno <> '' and " & pDate & " between ? and ? and (product.gstProdCategory=1 or product.gstProdCategory=0 or product.gstProdCategory is null)"
        Dim sqlT As String = "SELECT 'TIN' as doctype, " & tInv & " as invno, " & tDate & " as invdate, transferin.sno, party.pname as PartyName, party.bstno, party.STATECODE, StateMaster.StateName, transferin.gross, 0 as ReverseChargeBasis, product.producttype, product.itc, transferindetail.taxper, transferindetail.qtybilled as quantity, transferindetail.qtyfree as freequantity, transferindetail.discountper, 0 as discountrs, 0 as DisForNet, transferindetail.purchaserate as rate, transferindetail.mrp " &
            "FROM (((transferin LEFT JOIN transferindetail ON transferin.sno = transferindetail.sno) LEFT JOIN product ON transferindetail.pno1 = product.pno1) LEFT JOIN party ON transferin.pcode = party.pcode) LEFT JOIN StateMaster ON party.STATECODE = StateMaster.StateCode " &
            "where party.bstno <> '' and " & tDate & " between ? and ? and (product.gstProdCategory=1 or product.gstProdCategory=0 or product.gstProdCategory is null)"
        Dim dt1 As New DataTable
        For Each part As String In New String() {"P", "T"}
            ' Skips the purchase query when only transfer-in was chosen and the transfer query
            ' when only purchase was.
            If (part = "P" And pur_c = 2) Or (part = "T" And pur_c = 1) Then Continue For
            Using da As New OleDbDataAdapter(IIf(part = "P", sqlP, sqlT), asCon)
                ' Both queries have two ? marks, bound in order to the start and end dates.
                da.SelectCommand.Parameters.Add(New OleDbParameter("@d1", OleDbType.Date)).Value = FromDate
                da.SelectCommand.Parameters.Add(New OleDbParameter("@d2", OleDbType.Date)).Value = ToDate
                da.Fill(dt1)
            End Using
        Next
        ' An empty selection leaves dtMain and its total row as they were.
        If dt1.Rows.Count = 0 Then Exit Sub
        ' Sorting by date, number and rate sets the order in which output rows are first created.
        dt1.DefaultView.Sort = "invdate, invno, taxper"
        dt1 = dt1.DefaultView.ToTable

        Dim cmpState As String = LTrim(RTrim(dtCompany.Rows(0).Item("STATECODE").ToString))
        Dim rowOf As New Dictionary(Of String, DataRow)
        Dim tot(18) As Double
        Dim invSeen As New Dictionary(Of String, Boolean)
        Dim gstins As New Dictionary(Of String, Boolean)
        For Each ln As DataRow In dt1.Rows
            Dim itc_val As String = ""
            ' pmsCalTaxAmt returns the line's tax breakup in itc_val as "|PMS|"-separated entries
            ' of ";"-separated fields.
            pmsCalTaxAmt(asCon, ln("taxper").ToString, Val(ln("quantity").ToString), Val(ln("rate").ToString), Val(ln("mrp").ToString), Val(ln("freequantity").ToString), Val(ln("discountper").ToString), 0, 0, 0, Val(ln("discountrs").ToString) + Val(ln("DisForNet").ToString), itc_val, dtTaxPlan, dtTaxStr, "PMS", 0, Nothing)
            ' Fields used: 0 taxable, 1 rate, 2 tax amount, 5 GST type (1 IGST, 2 CGST, 0 SGST, 4
            ' cess).
            Dim entries() As String = Split(itc_val, "|PMS|")
            Dim taxable As Double = 0, rate As Double = 0
            Dim tx(4) As Double
            For Each en As String In entries
                If en = "" Then Continue For
                Dim s() As String = Split(en, ";")
                ' The taxable value is taken from the first entry that gives a nonzero figure, not
                ' summed across entries.
                If taxable = 0 Then taxable = Val(s(0))
                ' Entries without a GST type add nothing to the taxes or the rate.
                If s(5) = "" Then Continue For
                ' The IGST rate replaces the rate while CGST and SGST rates are added, so 9% + 9%
                ' gives 18; cess does not change the rate.
                Select Case Val(s(5))
                    Case 1 : tx(1) += Val(s(2)) : rate = Val(s(1))
                    Case 2 : tx(2) += Val(s(2)) : rate += Val(s(1))
                    Case 0 : tx(0) += Val(s(2)) : rate += Val(s(1))
                    Case 4 : tx(4) += Val(s(2))
                End Select
            Next
            ' One output row per document and total rate; the key uses the receiving number sno,
            ' so lines of one document at the same rate add into one row.
            Dim key As String = ln("doctype").ToString & "|" & ln("sno").ToString & "|" & Format(rate, "0.00")
            Dim r As DataRow = Nothing
            ' Header columns are written only when the row is created; later lines at the same key
            ' only add amounts.
            If Not rowOf.TryGetValue(key, r) Then
                r = dtMain.NewRow
                dtMain.Rows.Add(r)
                rowOf(key) = r
                r(0) = ln("bstno").ToString
                r(1) = ln("invno").ToString
                r(2) = IIf(Not flag, Format(ln("invdate"), "dd-MMM-yyyy"), Format(ln("invdate"), "dd-MM-yyyy"))
                r(3) = Format(Val(ln("gross").ToString), "########0.00")
                r(4) = ln("StateCode").ToString & "-" & ln("StateName").ToString
                r(5) = IIf(Val(ln("ReverseChargeBasis").ToString) = 1, "Y", "N")
                r(6) = "Regular"
                r(7) = Format(rate, "#######0.00")
                r(13) = "Add"
                ' ITC eligibility: itc 0 is Ineligible, otherwise producttype S gives Input
                ' services and anything else Inputs.
                r(14) = IIf(Val(ln("itc").ToString) = 0, "Ineligible", IIf(UCase(Trim(ln("producttype").ToString)) = "S", "Input services", "Inputs"))
                Dim ik As String = ln("doctype").ToString & "|" & ln("sno").ToString
                ' The invoice value goes into the total once per document, however many rate rows
                ' the document produces.
                If Not invSeen.ContainsKey(ik) Then invSeen(ik) = True : tot(3) += Val(ln("gross").ToString)
                gstins(ln("bstno").ToString) = True
            End If
            ' Columns 8 taxable, 9 IGST (type 1), 10 CGST (2), 11 SGST (0), 12 cess (4); the
            ' availed ITC columns 15-18 take the same amounts for lines with itc 1.
            Dim amt() As Double = {taxable, tx(1), tx(2), tx(0), tx(4)}
            For k As Integer = 0 To 4
                r(8 + k) = Format(Val(r(8 + k).ToString) + amt(k), "#######0.00")
                tot(8 + k) += amt(k)
                If k > 0 And Val(ln("itc").ToString) = 1 Then
                    r(14 + k) = Format(Val(r(14 + k).ToString) + amt(k), "#######0.00")
                    tot(14 + k) += amt(k)
                End If
            Next
        Next
        ' Totals go into dtMain.Rows(1), so dtMain must already hold at least two rows; columns 0
        ' and 1 get the counts of distinct GSTINs and documents.
        dtMain.Rows(1)(0) = gstins.Count
        dtMain.Rows(1)(1) = invSeen.Count
        dtMain.Rows(1)(3) = Format(tot(3), "#######0.00")
        For k As Integer = 8 To 12
            dtMain.Rows(1)(k) = Format(tot(k), "#######0.00")
        Next
        For k As Integer = 15 To 18
            dtMain.Rows(1)(k) = Format(tot(k), "#######0.00")
        Next
        ' The caller gets its copy through the ByRef dtmain2.
        If flag Then dtmain2 = dtMain.Copy
    End Sub
#End Region

#Region "GSTR-9"
    ''' <summary>
    ''' GSTR-9 (v1.2 offline tool) data: key "1" the summary of tables 4, 5, 6 and 9 built from
    ''' the GSTR-3B outward and inward sets for the period, "2" the outward HSN summary, "3" the
    ''' inward HSN summary, "4" the stop flag.
    ''' </summary>
    Public Function MR_GSTR9v1_2(ByVal frm1 As Object, ByVal dg As DataGridView, ByVal fromdate As Date, ByVal todate As Date, Optional ByVal defval As Integer = 1) As ListDictionary
        ' defval is not passed on; the result is exactly that of MR_GSTR9Tables.
        On Error Resume Next
        Return MR_GSTR9Tables(frm1, dg, fromdate, todate)
    End Function

    ''' <summary>The same keys for the PMSGstr9 workbook; the data sets are built on a hidden frmGSTNew.</summary>
    Public Function MR_GSTR9FinancialYear(ByVal dg As DataGridView, ByVal fromdate As Date, ByVal todate As Date) As ListDictionary
        On Error Resume Next
        ' The data routines run on a form created only for this call, which is disposed once the
        ' tables are built.
        Dim frmData As New frmGSTNew
        Dim ld As ListDictionary = MR_GSTR9Tables(frmData, dg, fromdate, todate)
        frmData.Dispose()
        Return ld
    End Function

    Private Function MR_GSTR9Tables(ByVal frm1 As Object, ByVal dg As DataGridView, ByVal fromdate As Date, ByVal todate As Date) As ListDictionary
        On Error Resume Next
        ' Key "4" is the stop flag, True until every table has been built.
        Dim ld As New ListDictionary
        ld.Add("4", True)
        Dim cn As New OleDbConnection
        pmsOpenConnection(cn)
        ' The module dates are set first because the 3B and HSN routines read the period from
        ' them.
        cdt1 = fromdate : cdt2 = todate
        ' P_Dt1/P_Dt2 get the yyyy/MM/dd text of the same period.
        P_Dt1 = Format(fromdate, "yyyy\/MM\/dd") : P_Dt2 = Format(todate, "yyyy\/MM\/dd")

        ' The sale rows are copied before the inward routine empties the shared dtMain.
        frm1.MR_GSTR3BOut("ALL", 1, Nothing, 3)
        Dim dtSale As DataTable = mdlGSTR.dsGSTR1.Tables("SaleTable").Copy
        ' Credit option 3 and the receiving-date basis are fixed here, unlike the 3B picker.
        frm1.MR_GSTR3BIn("INVOICES+DEBIT", 1, Nothing, False, 3)
        Dim dtPur As DataTable = mdlGSTR.dsGSTR2.Tables("PurchaseTable")
        If dtSale Is Nothing Then dtSale = New DataTable
        If dtPur Is Nothing Then dtPur = New DataTable
        ' The summary sums the same SaleTable and PurchaseTable columns as the 3B boxes.
        Dim dtSee As DataTable = MR_GSTR9SummaryTable(dtSale, dtPur, fromdate, todate, cn)

        Dim dtHSN As New DataTable
        ' Each HSN table gets its columns from the matching builder before its summary routine
        ' fills it.
        MR_HSNGSTR9COLUMN1V1_2(dtHSN)
        MR_HSNSUMMARYOUTGSTR9V1_2(dg, fromdate, todate, 0, False, False, dtHSN)
        Dim dtHSN_12 As New DataTable
        MR_HSNGSTR9INCOLUMN1V1_2(dtHSN_12)
        dorlelioMdlGSTReports.MR_HSNSUMMARYINGSTR9V1_2(dg, fromdate, todate, False, 0, False, False, dtHSN_12)

        ' The summary table is also bound to dg so it shows in the grid.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        dg.DataSource = dtSee
        ld.Item("1") = dtSee
        ld.Item("2") = dtHSN
        ld.Item("3") = dtHSN_12
        ld.Item("4") = False
        cn.Close()
        Return ld
    End Function

    ''' <summary>
    ''' GSTR-9 summary rows: Pt (table no.), Details, Taxable Value, Central Tax, State Tax / UT
    ''' Tax, Integrated Tax, Cess, with the same SaleTable / PurchaseTable filters as the 3B boxes.
    ''' </summary>
    Friend Function MR_GSTR9SummaryTable(ByVal dtSale As DataTable, ByVal dtPur As DataTable, ByVal fromdate As Date, ByVal todate As Date, ByVal cn As OleDbConnection) As DataTable
        On Error Resume Next
        ' Taxable and tax columns are typed Double, so the rows hold numbers rather than joined
        ' text.
        Dim dt As New DataTable("GSTR9")
        dt.Columns.Add("Pt", GetType(String)) : dt.Columns.Add("Details", GetType(String))
        dt.Columns.Add("Taxable Value", GetType(Double)) : dt.Columns.Add("Central Tax", GetType(Double))
        dt.Columns.Add("State Tax / UT Tax", GetType(Double)) : dt.Columns.Add("Integrated Tax", GetType(Double))
        dt.Columns.Add("Cess", GetType(Double))
        ' Row order matters: the payable row below reads rows 0..3 by position as 4A, 4B, 4G and
        ' 4I.
        MR_GSTR9AddRow(dt, "4A", "Supplies made to un-registered persons (B2C)", dtSale, "productcategory in(1,0) and DocumentType='SALE' and ISNULL(GSTIN,'')=''", "")
        MR_GSTR9AddRow(dt, "4B", "Supplies made to registered persons (B2B)", dtSale, "productcategory in(1,0) and DocumentType='SALE' and GSTIN<>''", "")
        MR_GSTR9AddRow(dt, "4G", "Inward supplies on which tax is to be paid on reverse charge basis", dtSale, "DocumentType='PURREVERCE'", "")
        MR_GSTR9AddRow(dt, "4I", "Credit Notes issued (-)", dtSale, "productcategory in(1,0) and DocumentType='CREDIT'", "")
        MR_GSTR9AddRow(dt, "5D", "Exempted", dtSale, "productcategory=3 and DocumentType='SALE'", "NetAmount")
        MR_GSTR9AddRow(dt, "5E", "Nil Rated", dtSale, "productcategory=2 and DocumentType='SALE'", "NetAmount")
        MR_GSTR9AddRow(dt, "5F", "Non-GST supply", dtSale, "productcategory=4 and DocumentType='SALE'", "NetAmount")
        MR_GSTR9AddRow(dt, "6B", "Inward supplies (other than imports and inward supplies liable to reverse charge)", dtPur, "(DocumentType='PUR' or DocumentType='vchinv') and productcategory in(1,0) AND ITC<>2", "")
        MR_GSTR9AddRow(dt, "6C", "Inward supplies received from unregistered persons liable to reverse charge", dtSale, "DocumentType='PURREVERCE' AND ITC<>2 and ISNULL(GSTIN,'')=''", "")
        MR_GSTR9AddRow(dt, "6D", "Inward supplies received from registered persons liable to reverse charge", dtSale, "DocumentType='PURREVERCE' AND ITC<>2 and GSTIN<>''", "")
        MR_GSTR9AddRow(dt, "6H", "Debit notes received (-)", dtPur, "productcategory in(1,0) and DocumentType='DEBIT'", "")
        ' 9: tax payable = 4A + 4B + 4G - 4I.
        Dim pay(4) As Double
        ' Example: 4A IGST 100, 4B 200, 4G 50 and 4I 30 give a payable IGST of 320.
        For i As Integer = 0 To 3
            ' Only row 3, the credit notes row, is subtracted.
            Dim sgn As Integer = IIf(i = 3, -1, 1)
            For c As Integer = 0 To 4
                pay(c) += sgn * Val(dt.Rows(i)(2 + c).ToString)
            Next
        Next
        ' The payable row keeps the column order of the table: taxable, central, state,
        ' integrated, cess.
        dt.Rows.Add("9", "Tax Payable", Math.Round(pay(0), 2), Math.Round(pay(1), 2), Math.Round(pay(2), 2), Math.Round(pay(3), 2), Math.Round(pay(4), 2))
        Return dt
    End Function

    Private Sub MR_GSTR9AddRow(ByVal dt As DataTable, ByVal pt As String, ByVal det As String, ByVal src As DataTable, ByVal f As String, ByVal valueCol As String)
        ' With no value column the row gets taxable plus each tax; with one, its sum is the
        ' taxable value and the taxes are 0.
        If valueCol = "" Then
            Dim v As Double = MR_GSTR3BSum(src, "sum(IntegratedTaxOnAmount)", f) + MR_GSTR3BSum(src, "sum(centralTaxOnAmount)", f)
            dt.Rows.Add(pt, det, Math.Round(v, 2), Math.Round(MR_GSTR3BSum(src, "sum(centralTaxAmount)", f), 2), Math.Round(MR_GSTR3BSum(src, "sum(stateTaxAmount)", f), 2), Math.Round(MR_GSTR3BSum(src, "sum(IntegratedTaxAmount)", f), 2), Math.Round(MR_GSTR3BSum(src, "sum(cessTaxAmount)", f), 2))
        Else
            ' Rows that name a value column sum only that column, as with NetAmount for exempt,
            ' nil rated and non-GST supplies.
            dt.Rows.Add(pt, det, Math.Round(MR_GSTR3BSum(src, "sum(" & valueCol & ")", f), 2), 0, 0, 0, 0)
        End If
    End Sub
#End Region

#Region "GST Report: input / output, credit ledger"
    ''' <summary>
    ''' GST Input Output Report: RG_PrepareInputTax and RG_PrepareOutputTax fill temp4 with one
    ''' row per tax line (string2 P = input, S = output; string1 the tax account, double2 the
    ''' taxable value, double3 the tax); the grid shows them per account with totals and the net.
    ''' </summary>
    Public Sub RG_GstInputOutput(ByVal frm As Object, ByVal dg As DataGridView, ByVal lbl As Label, ByVal cdt1 As Date, ByVal cdt2 As Date, Optional ByVal flag As Integer = 0)
        On Error Resume Next
        Dim cn As New OleDbConnection
        pmsOpenConnection(cn)
        ' The prepare routines take their dates as MM/dd/yyyy text.
        Dim d1 As String = Format(cdt1, "MM\/dd\/yyyy")
        Dim d2 As String = Format(cdt2, "MM\/dd\/yyyy")
        RG_PrepareInputTax(d1, d2)
        ' Scratch grid with one column for RG_PrepareOutputTax, never shown.
        Dim dgWork As New DataGridView
        dgWork.Columns.Add("0", "") ' RG_PrepareOutputTax adds a row to it after each step
        RG_PrepareOutputTax(dgWork, d1, d2)

        ' Groups temp4 rows by side and account, input first because P sorts before S.
        Dim dtIO As DataTable = pmsFillTable("select string2, string1, sum(double2) as taxable, sum(double3) as tax from temp4 where string2 in ('P','S') group by string2, string1 order by string2, string1", cn)
        ' The grid gets one row per account with totals per side and the net.
        Dim dt As DataTable = MR_GstInputOutputTable(dtIO)
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        dg.DataSource = dt
        lbl.Text = "Report: GST INPUT / OUTPUT [" & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy") & "]"
        cn.Close()
    End Sub

    ''' <summary>Input rows, TOTAL INPUT, output rows, TOTAL OUTPUT, then NET (output - input).</summary>
    Friend Function MR_GstInputOutputTable(ByVal dtIO As DataTable) As DataTable
        ' The NET row leaves Taxable Value null, so the column type is Double with DBNull allowed.
        Dim dt As New DataTable("GSTINOUT")
        dt.Columns.Add("Type", GetType(String)) : dt.Columns.Add("Tax Account", GetType(String))
        dt.Columns.Add("Taxable Value", GetType(Double)) : dt.Columns.Add("Tax Amount", GetType(Double))
        ' Tax totals per side are kept for the net; the taxable total is kept only per side.
        Dim totTax As New Dictionary(Of String, Double) From {{"P", 0}, {"S", 0}}
        For Each side As String In New String() {"P", "S"}
            ' P is the input side and S the output side.
            Dim cap As String = IIf(side = "P", "INPUT", "OUTPUT")
            Dim tv As Double = 0
            If dtIO IsNot Nothing Then
                For Each r As DataRow In dtIO.Select("string2='" & side & "'")
                    dt.Rows.Add(cap, r("string1").ToString, Math.Round(Val(r("taxable").ToString), 2), Math.Round(Val(r("tax").ToString), 2))
                    tv += Val(r("taxable").ToString)
                    totTax(side) += Val(r("tax").ToString)
                Next
            End If
            dt.Rows.Add("TOTAL " & cap, "", Math.Round(tv, 2), Math.Round(totTax(side), 2))
        Next
        ' Example: input tax 100 and output tax 180 give NET 80; a negative net means input
        ' exceeds output.
        dt.Rows.Add("NET (OUTPUT - INPUT)", "", DBNull.Value, Math.Round(totTax("S") - totTax("P"), 2))
        Return dt
    End Function

    ''' <summary>
    ''' Electronic Credit Ledger: fills temp4 for ECL2.rpt. The input and output tax of the
    ''' period (RG_PrepareInputTax / RG_PrepareOutputTax) become credit (ITC availed) and debit
    ''' (tax set off) rows per date and account, with the balance brought forward to OpDate (the
    ''' day before the period, from the company year start). temp4 columns: InvNo serial,
    ''' string1 date, string2 description, string3 tax account, string4 Cr/Dr, string5 period;
    ''' double1..4 IGST/CGST/SGST/Cess of the row, double5 row total, double7..10 opening
    ''' IGST/CGST/SGST/Cess, double11 opening total.
    ''' </summary>
    Public Sub RG_PrepareInvoice_GstTax(ByVal FromDate As String, ByVal ToDate As String, ByVal PeriodStr As String, Optional ByVal dg As Object = Nothing, Optional ByVal OpDate As String = "")
        On Error Resume Next
        Dim cn As New OleDbConnection
        pmsOpenConnection(cn)
        Dim dgWork As New DataGridView
        dgWork.Columns.Add("0", "") ' RG_PrepareOutputTax adds a row to it after each step
        ' Opening balance per slot 0..3 (IGST, CGST, SGST, cess) at OpDate.
        Dim opn(4) As Double
        ' The company year start bounds the opening run.
        Dim dtc As DataTable = pmsFillTable("select yearfrom from company", cn)
        ' Without OpDate, or when yearfrom is after it, the opening stays zero.
        If OpDate <> "" And dtc.Rows.Count > 0 Then
            Dim yf As Date = CDate(dtc.Rows(0)("yearfrom"))
            ' OpDate comes as MM/dd/yyyy whatever the machine's culture.
            If yf <= Date.ParseExact(OpDate, "MM/dd/yyyy", Globalization.CultureInfo.InvariantCulture) Then
                ' The opening run fills temp4 for year start to OpDate before the period run.
                RG_PrepareInputTax(Format(yf, "MM\/dd\/yyyy"), OpDate)
                RG_PrepareOutputTax(dgWork, Format(yf, "MM\/dd\/yyyy"), OpDate)
                ' Grouping by side and GST type gives one tax figure per pair.
                Dim dtOp As DataTable = pmsFillTable("select string2, double4, sum(double3) as tax from temp4 group by string2, double4", cn)
                For Each r As DataRow In dtOp.Rows
                    Dim k As Integer = MR_GstTypeSlot(r("double4"))
                    ' Input tax adds and output tax subtracts: input IGST 500 and output IGST 300
                    ' leave an opening IGST of 200.
                    opn(k) += IIf(r("string2").ToString = "P", 1, -1) * Val(r("tax").ToString)
                Next
            End If
        End If
        ' The period run follows the opening run and its rows are grouped from temp4 next.
        RG_PrepareInputTax(FromDate, ToDate)
        RG_PrepareOutputTax(dgWork, FromDate, ToDate)
        ' One ledger row per side, date and account for each GST type.
        Dim dtRows As DataTable = pmsFillTable("select string2, string3, string1, double4, sum(double3) as tax from temp4 group by string2, string3, string1, double4", cn)
        ' temp4 is emptied after the period rows are read, so it holds only the ledger rows
        ' inserted below.
        pmsFillTable("delete from temp4", cn)
        ' The opening total is repeated on every row, like the four opening slots.
        Dim opTot As Double = opn(0) + opn(1) + opn(2) + opn(3)
        Dim sno As Integer = 0
        Dim ordered As New DataView(dtRows)
        ' string3 is yyyy/MM/dd text, so the sort is by date and, within a date, input rows before
        ' output rows.
        ordered.Sort = "string3, string2"
        For Each rv As DataRowView In ordered
            Dim amt(3) As Double
            ' Each row carries its tax in the one slot of its GST type; the other three stay 0.
            amt(MR_GstTypeSlot(rv("double4"))) = Val(rv("tax").ToString)
            Dim isIn As Boolean = (rv("string2").ToString = "P")
            sno += 1
            ' The sixteen ? marks are bound in order: serial, date, description, account, side,
            ' period, four amounts, row total, four opening slots, opening total.
            Using cmd As New OleDbCommand("insert into temp4(InvNo,string1,string2,string3,string4,string5,double1,double2,double3,double4,double5,double7,double8,double9,double10,double11) values(?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?)", cn)
                cmd.Parameters.AddWithValue("@p1", CStr(sno))
                cmd.Parameters.AddWithValue("@p2", rv("string3").ToString)
                ' Input rows are credits (ITC availed) and output rows debits (tax set off).
                cmd.Parameters.AddWithValue("@p3", IIf(isIn, "ITC Availed", "Tax Set Off"))
                cmd.Parameters.AddWithValue("@p4", rv("string1").ToString)
                cmd.Parameters.AddWithValue("@p5", IIf(isIn, "Cr", "Dr"))
                cmd.Parameters.AddWithValue("@p6", PeriodStr)
                cmd.Parameters.AddWithValue("@p7", amt(0))
                cmd.Parameters.AddWithValue("@p8", amt(1))
                cmd.Parameters.AddWithValue("@p9", amt(2))
                cmd.Parameters.AddWithValue("@p10", amt(3))
                cmd.Parameters.AddWithValue("@p11", amt(0) + amt(1) + amt(2) + amt(3))
                cmd.Parameters.AddWithValue("@p12", opn(0))
                cmd.Parameters.AddWithValue("@p13", opn(1))
                cmd.Parameters.AddWithValue("@p14", opn(2))
                cmd.Parameters.AddWithValue("@p15", opn(3))
                cmd.Parameters.AddWithValue("@p16", opTot)
                cmd.ExecuteNonQuery()
            End Using
        Next
        cn.Close()
    End Sub

    ''' <summary>
    ''' The temp4 rows of one document line for RG_PrepareInputTax (side "P") and
    ''' RG_PrepareOutputTax ("S"): the line's tax from pmsCalTaxAmt, one row per GST tax account
    ''' (party accounttype 20, in taxAccounts) of its breakup: string2 side, string3 the date
    ''' (yyyy/MM/dd), string1 the account name, double1 its code, double2 taxable, double3 tax,
    ''' double4 the GST type.
    ''' </summary>
    Friend Sub RG_TaxLineToTemp4(ByVal cn As OleDbConnection, ByVal side As String, ByVal lineDate As Object, ByVal taxper As String, ByVal qty As Double, ByVal freeQty As Double, ByVal rate As Double, ByVal mrp As Double, ByVal discPer As Double, ByVal addl As Double, ByVal rsDis As Double, ByVal dtTaxPlan As DataTable, ByVal dtTaxStr As DataTable, ByVal taxAccounts As DataTable)
        Dim brk As String = ""
        ' brk comes back as "|PMS|"-separated entries: field 0 taxable, 2 tax, 3 account code, 5
        ' GST type.
        pmsCalTaxAmt(cn, taxper, qty, rate, mrp, freeQty, discPer, addl, 0, 0, rsDis, brk, dtTaxPlan, dtTaxStr, "PMS", 0, Nothing)
        ' A line with no breakup adds no rows.
        If brk = "" Then Exit Sub
        Dim dText As String = ""
        ' A line whose date is missing or not a date still gets rows, with an empty date text.
        If IsDate(lineDate) Then dText = Format(CDate(lineDate), "yyyy\/MM\/dd")
        For Each en As String In Split(brk, "|PMS|")
            Dim f() As String = Split(en, ";")
            ' Entries with fewer than six fields are skipped, so a trailing empty piece adds
            ' nothing.
            If f.Length < 6 Then Continue For
            ' Only breakup accounts found in taxAccounts produce rows; any other account code is
            ' skipped.
            Dim acc() As DataRow = taxAccounts.Select("pcode=" & Val(f(3)))
            If acc.Length = 0 Then Continue For
            Using cmd As New OleDbCommand("INSERT INTO temp4(string2,string3,string1,double1,double2,double3,double4) values(?,?,?,?,?,?,?)", cn)
                cmd.Parameters.AddWithValue("@p1", side)
                cmd.Parameters.AddWithValue("@p2", dText)
                cmd.Parameters.AddWithValue("@p3", acc(0)("pname").ToString)
                cmd.Parameters.AddWithValue("@p4", Val(f(3)))
                cmd.Parameters.AddWithValue("@p5", Math.Round(Val(f(0)), 2))
                cmd.Parameters.AddWithValue("@p6", Math.Round(Val(f(2)), 2))
                cmd.Parameters.AddWithValue("@p7", Val(f(5)))
                cmd.ExecuteNonQuery()
            End Using
        Next
    End Sub

    ''' <summary>GST type of a tax account (taxplanstructure.GSTTYPE 1 IGST, 2 CGST, 0 SGST, 4 cess) to slot 0..3.</summary>
    Friend Function MR_GstTypeSlot(ByVal gsttype As Object) As Integer
        ' Example: "4" gives slot 3 (cess), "1" slot 0 (IGST).
        Select Case Val(gsttype.ToString)
            Case 1 : Return 0
            Case 2 : Return 1
            Case 4 : Return 3
            ' GSTTYPE 0, blank or any other value goes to slot 2, the SGST slot.
            Case Else : Return 2
        End Select
    End Function
#End Region

End Module
