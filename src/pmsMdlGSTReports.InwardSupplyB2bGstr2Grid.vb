' Builds an inward-supply B2B grid on a DataGridView from purchase and transfer-in documents dated
' between cdt1 and cdt2. MR_INSUPPLY first rebuilds the temp table as a lookup from tax name to
' rate and GST type. It joins that lookup to the document detail lines and reads the result
' ordered by date, document number and rate. Each distinct combination of GSTIN, document number,
' gross and rate becomes one grid row, whose tax cells are running sums of the components
' pmsCalTaxAmt reports for each detail line. Group sums are folded into report totals whenever the
' group changes and once more after the loop, before a yellow totals row is written.
Imports System.Data.OleDb
Imports CrystalDecisions.CrystalReports.Engine


Imports System.Data
Imports System.Windows.Forms
Partial Module pmsMdlGSTReports

    ''' <summary>
    ''' src = 0 asks the user which document kinds to include; any other value reports purchases
    ''' only. The grid is cleared before that question, so cancelling it leaves the grid empty.
    ''' </summary>
    Private Sub MR_INSUPPLY(ByVal dg As DataGridView, Optional ByVal src As Integer = 0)

        ' Any runtime error skips to the next statement, so a failed query or cell write leaves
        ' the related value at its default instead of stopping the report.
        On Error Resume Next
        Dim dt1 As New DataTable
        Dim dtx As New DataTable
        Dim dtt As New DataTable
        Dim dtAcc As New DataTable
        Dim dtLedger As New DataTable
        Dim dtCal As New DataTable
        Dim dtFlg As New DataTable
        Dim dtPur As New DataTable
        Dim dtTin As New DataTable
        Dim dtUni As New DataTable
        Dim dtCom As New DataTable

        Dim TotIncExem As Double = 0
        Dim XGross As Double = 0
        Dim TotGocGross As Double = 0
        Dim SlNo As Double = 0
        Dim BrCount As Integer = 0
        Dim StrStatement As String = ""
        Dim a2 As Integer = 0
        Dim rndRef As Integer = 0
        Dim ref As Integer = 0
        Dim voucherRowCount As Integer = 0
        Dim rowCount As Integer = 0
        Dim J As Integer = 0
        Dim m As Integer = 0
        Dim K As Integer = 0

        Dim purcha As String = ""
        Dim tin As String = ""
        Dim tut As String = ""

        Dim totalCol As Integer = 0
        Dim totalRow As Integer = 0

        Dim strInvNo As String = ""
        Dim strRetNo As String = ""
        Dim RefStr As String = ""
        Dim RefStr1 As String = ""
        Dim RefStr2 As String = ""
        Dim RefStr3 As String = ""
        Dim strVoucherNo As String = ""
        Dim lastVoucherNo As String = ""
        Dim srno As Integer = 0
        Dim strReturn As String = ""
        Dim TotGoc As String = ""
        Dim TotGocQty As Double = 0
        Dim TotRows As Integer = 0
        Dim utgstAmtC As Double = 0
        Dim GstAmtC As Double = 0
        Dim IgstAmtC As Double = 0
        Dim OthTaxAmt As Double = 0
        Dim PartyGst As String = ""
        Dim SGst As Double = 0
        Dim CGst As Double = 0
        Dim IGst As Double = 0
        Dim Rate As Double = 0
        Dim rt1 As Double = 0
        Dim rt2 As Double = 0
        Dim rt3 As Double = 0
        Dim rt4 As Double = 0
        Dim rt5 As Double = 0
        Dim rt6 As Double = 0
        Dim i As Integer = 0
        Dim dtTaxPlan As New DataTable
        Dim dtTaxPlanStructure As New DataTable
        Dim dtLed As New DataTable
        Dim dtCmp As New DataTable
        Dim StrGstNumber As String = ""
        Dim gross As Double = 0
        Dim grs As Integer = 0
        Dim cn As New OleDbConnection
        pmsOpenconnection(cn)
        Dim asnPurAmt As Double = 0
        Dim asnNilAmt As Double = 0

        ' The tax plan tables are loaded once and handed to pmsCalTaxAmt for every detail line;
        ' dtLed feeds asFilterParty.
        dtTaxPlan = pmsFillTable("Select * from taxplan", cn)
        dtTaxPlanStructure = pmsFillTable("select * from taxplanstructure", cn)
        dtLed = pmsFillTable("select * from Party", cn)
        dtCmp = pmsFillTable("select * from Company", cn)

        ' Windows Forms refuses Rows.Clear while a data source is set, so the binding is dropped
        ' first.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()

        ' The backslash-escaped slashes stay literal whatever the locale, giving the month-first
        ' dates the queries embed between # signs.
        Dim sd As String = Format(cdt1, "MM\/dd\/yyyy")
        Dim sd2 As String = Format(cdt2, "MM\/dd\/yyyy")
        Dim AMSTFromPur As Boolean

        If src = 0 Then
            AMSTFromPur = True
        Else
            AMSTFromPur = False
        End If

        Dim Arg As Integer = 1
        Dim StrStatement1 As String = ""
        Dim StrStatement2 As String = ""
        Dim ssp As Integer = 0
        Dim scp As Integer = 0
        Dim StrStatement3 As String = ""
        Dim StrStatement4 As String = ""
        Dim StrStatement5 As String = ""


        If AMSTFromPur = True Then

            Dim str1 As String = "|SL|PURCHASE,TRANSFERIN"
            Dim str2 As String = "Select All"
            Dim str3 As String = "1000"
            Dim str4 As String = "1"


            ' Shows the selection form; its first two checkbox rows choose purchases, transfer-ins
            ' or both.
            JK_LoadCusparty(str1, 1, str2, str3, str4, 1, cn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)

            ' A cancelled selection ends the report with the grid already emptied.
            If JK_FrmCusparty.JK_Close = True Then
                Exit Sub
            End If
            ' Both ticked gives Arg 3 (union), only the first gives 1 and only the second gives 2;
            ' neither ticked leaves the initial 1, purchases only.
            If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True And JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                Arg = 3
            Else
                If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
                    Arg = 1
                ElseIf JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                    Arg = 2
                End If
            End If
            JK_FrmCusparty.Close()
        Else
            Arg = 1
        End If


        Dim s1 As New DataTable
        ' temp is emptied and refilled on every run; both document queries join to it by tax name.
        strStatement = "delete * from temp"
        s1 = pmsFillTable(strStatement, cn)

        Dim dtPerAcc As New DataTable
        ' Accounts that have a GSTTYPE 1 structure row get half their percent (12 becomes 6), all
        ' others the full percent. Only the first part drops rows with gsttype 0.
        strStatement = "select distinct taxname,percent as per1,taxplanstructure.gsttype from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where account not in (select AccountNo from taxplanstructure where GSTTYPE=1) and gsttype<>0"
        StrStatement1 = "select distinct taxname,percent/2 as per1,taxplanstructure.gsttype  from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where account in (select AccountNo from taxplanstructure where GSTTYPE=1) order by per1,taxname"
        s1 = pmsFillTable(strStatement & " union all " & StrStatement1, cn)

        Dim s As New DataTable
        For ssp = 0 To s1.Rows.Count - 1
            ' Quotes in tax names are doubled and the rate is written with the invariant culture,
            ' so a comma decimal separator cannot break the SQL. dstring holds the tax name,
            ' ddouble the rate and dinteger the GST type.
            strStatement = "insert into temp(dstring,ddouble,dinteger) values ('" & Replace(s1.Rows(ssp)(0).ToString, "'", "''") & "'," & Convert.ToString(s1.Rows(ssp)(1), System.Globalization.CultureInfo.InvariantCulture) & "," & s1.Rows(ssp)(2) & ")"
            s = pmsFillTable(strStatement, cn)
        Next
        s1.Dispose()
        s.Dispose()

        ' Purchase lines for parties with a non-empty GSTIN in the date range. The temp.dinteger
        ' <> 4 condition drops unmatched lines as well as type-4 ones, so the left join to temp
        ' acts as an inner filter. Product categories other than 0, 1 or null are excluded.
        StrStatement1 = "SELECT  'P' as doctype,purchase.sno , purchase.sdate, purchase.pcode as PartyCode, party.pname as PartyName, party.bstno, Party.STATECODE, " & _
            " StateMaster.StateName, purchase.gross, product.pno1 as ProductCode, " & _
             " product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, purchasedetail.batchno, purchasedetail.qtybilled, " & _
             " purchasedetail.qtyfree, purchasedetail.qtyrepl, purchasedetail.taxper, purchasedetail.tax, " & _
             " purchasedetail.discountper, 0 as discountrs, 0 as DisForNet, purchasedetail.purchaserate, purchasedetail.mrp, '' as RetInvno, Null as RetInvDate,0 as " & _
             " ReverseChargeBasis, temp.ddouble, temp.dinteger" & _
             " FROM ((((purchase LEFT JOIN purchasedetail ON purchase.sno = purchasedetail.sno)" & _
            " LEFT JOIN product ON purchasedetail.pno1 = product.pno1) " & _
            " LEFT JOIN party ON purchase.pcode = party.pcode)" & _
            " left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode)" & _
            " LEFT JOIN temp ON purchasedetail.taxper = temp.dstring" & _
            " where party.bstno <>'' and purchase.sdate between #" & sd & "# and #" & sd2 & "# " & _
            " and (product.gstProdCategory=1 or product.gstProdCategory=0  or product.gstProdCategory is null ) and temp.dinteger <> 4 "
        ' Same columns and filters for transfer-in lines, so the two can be joined with UNION ALL;
        ' doctype tells the sources apart.
        StrStatement2 = "SELECT  'TIN' as doctype,transferin.sno , transferin.sdate, transferin.pcode as PartyCode, party.pname as PartyName, party.bstno, Party.STATECODE, " & _
            " StateMaster.StateName, transferin.gross, product.pno1 as ProductCode, " & _
             " product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, transferindetail.batchno, transferindetail.qtybilled, " & _
             " transferindetail.qtyfree, transferindetail.qtyrepl, transferindetail.taxper, transferindetail.tax, " & _
             " transferindetail.discountper, 0 as discountrs, 0 as DisForNet, transferindetail.purchaserate, transferindetail.mrp, '' as RetInvno, Null as RetInvDate,0 as " & _
             " ReverseChargeBasis, temp.ddouble, temp.dinteger" & _
             " FROM ((((transferin LEFT JOIN transferindetail ON transferin.sno = transferindetail.sno)" & _
            " LEFT JOIN product ON transferindetail.pno1 = product.pno1) " & _
            " LEFT JOIN party ON transferin.pcode = party.pcode)" & _
            " left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode)" & _
            " LEFT JOIN temp ON transferindetail.taxper = temp.dstring" & _
            " where party.bstno <>'' and transferin.sdate between #" & sd & "# and #" & sd2 & "# " & _
            " and (product.gstProdCategory=1 or product.gstProdCategory=0  or product.gstProdCategory is null ) and temp.dinteger <> 4 "

        Dim StrSql As String = ""

        ' Arg 3 unions both sources, 2 takes transfer-ins only and 1 takes purchases only.
        If Arg = 3 Then
            StrSql = StrStatement1 & " union all " & StrStatement2
        ElseIf Arg = 2 Then
            StrSql = StrStatement2
        ElseIf Arg = 1 Then
            StrSql = StrStatement1
        End If

        ' Ordering by rate within each document keeps lines that share a document and rate
        ' adjacent, which the group-change check in the loop relies on.
        dtPur = pmsFillTable(StrSql & " order by  sdate,val(purchase.sno), temp.ddouble,taxper", cn)

        Dim InvNo As Integer = 1
        Dim VCount As Integer = 0
        Dim NVCount As Integer = 0
        Dim InvGross As Double = 0
        Dim PCount As Integer = 0

        ' The totals-row counts come from the same query: distinct GSTINs here, then distinct
        ' document numbers.
        StrStatement3 = "select distinct bstno as pp from ( " & StrSql & " )"
        dtPerAcc = pmsFillTable(StrStatement3, cn)
        PCount = dtPerAcc.Rows.Count
        dtPerAcc.Dispose()

        StrStatement3 = "select distinct sno as pp from ( " & StrSql & " )"
        dtPerAcc = pmsFillTable(StrStatement3, cn)
        InvNo = dtPerAcc.Rows.Count
        dtPerAcc.Dispose()

        ' Gross is summed from purchase only, matched by document number. With no matching
        ' documents the sum is Null, the assignment fails under Resume Next and InvGross stays 0.
        StrStatement3 = "select sum(gross) as pp from purchase where sno in(select distinct sno  from ( " & StrSql & " ))"
        dtPerAcc = pmsFillTable(StrStatement3, cn)
        InvGross = dtPerAcc.Rows(0).Item("pp")
        dtPerAcc.Dispose()

        ' Cells are later addressed by index 0 to 10 in this order, so adding or moving a column
        ' shifts every write below.
        dg.Columns.Add("1", "GSTIN/UIN of Recipient")
        dg.Columns.Add("2", "Invoice Number")
        dg.Columns.Add("3", "Invoice date")
        dg.Columns.Add("4", "Invoice Value")
        dg.Columns.Add("5", "Rate")
        dg.Columns.Add("6", "Taxable Value")
        dg.Columns.Add("7", "Integrated Tax Amount")
        dg.Columns.Add("8", "Central Tax Amount")
        dg.Columns.Add("9", "State/UT Tax Amount")
        dg.Columns.Add("10", "Cess Amount")
        dg.Columns.Add("11", "Place Of Supply")


        ' This spare row keeps the row count one ahead of ref. With ref starting at -1, the first
        ' group adds a row and writes into row 0.
        dg.Rows.Add()
        Dim PrvBstno As String = ""
        Dim BstNo As String = ""
        Dim PrvSno As String = ""
        Dim Sno As String = ""
        Dim PrvDocType As String = ""
        Dim DocType As String = ""
        Dim StrHead As String = ""
        Dim StrPrvHead As String = ""
        srno = 0
        voucherRowCount = 0
        rowCount = 0
        Dim BlRowsAdded As Boolean = False
        Dim rt As Integer = 3
        srno = 0
        rowCount = 0
        ref = -1
        Dim strGstCat As String = ""

        Dim OldInvVal As Double = 0
        Dim SplRate As Double = 0
        Dim SplTaxAbleSum As Double = 0
        Dim TotCess As Double = 0

        Dim splCgst As Double = 0
        Dim splSgst As Double = 0
        Dim splCess As Double = 0
        Dim splIGst As Double = 0

        Dim strTp As String = ""
        Dim tmpars As String()
        Dim tmParry As String()

        ' One pass over the detail lines; each line either extends the current grid row or starts
        ' a new one.
        For voucherRowCount = 0 To dtPur.Rows.Count - 1
            ' The group key joins GSTIN, document number, gross and rate; the comparison below
            ' ignores case.
            StrHead = dtPur.Rows(voucherRowCount).Item("bstno").ToString & " " & dtPur.Rows(voucherRowCount).Item("sno").ToString _
            & " " & dtPur.Rows(voucherRowCount).Item("gross").ToString() & " " & dtPur.Rows(voucherRowCount).Item("ddouble").ToString
            ' On a new key the previous group's component sums are added to the report totals and
            ' reset, and ref moves to the next row.
            If UCase(StrHead) <> UCase(StrPrvHead) Then
                dg.Rows.Add()
                SplTaxAbleSum = 0
                SGst = SGst + splSgst
                CGst = CGst + splCgst
                IGst = IGst + splIGst
                TotCess = TotCess + splCess
                splSgst = 0
                splCgst = 0
                splIGst = 0
                splCess = 0
                ref = ref + 1
            End If
            StrPrvHead = dtPur.Rows(voucherRowCount).Item("bstno").ToString & " " & dtPur.Rows(voucherRowCount).Item("sno").ToString _
            & " " & dtPur.Rows(voucherRowCount).Item("gross").ToString() & " " & dtPur.Rows(voucherRowCount).Item("ddouble").ToString
            Dim OldRate As Double = 0
            ' Header cells are rewritten for every line of a group with the same values.
            dg.Rows(ref).Cells(0).Value = dtPur.Rows(voucherRowCount).Item("bstno")
            dg.Rows(ref).Cells(1).Value = dtPur.Rows(voucherRowCount).Item("sno")
            dg.Rows(ref).Cells(2).Value = Format(dtPur.Rows(voucherRowCount).Item("sdate"), "dd-MMM-yyyy")
            dg.Rows(ref).Cells(3).Value = Format(dtPur.Rows(voucherRowCount).Item("Gross"), "########0.00")
            ' PrvSno and PrvDocType hold the current line while Sno and DocType still hold the
            ' previous one. Gross is therefore added to TotIncExem once per change of document
            ' number or type.
            PrvSno = CStr(dtPur.Rows(voucherRowCount).Item("sno"))
            PrvDocType = CStr(dtPur.Rows(voucherRowCount).Item("doctype"))
            If PrvSno <> Sno Or PrvDocType <> DocType Then
                TotIncExem = TotIncExem + dtPur.Rows(voucherRowCount).Item("Gross")
            End If
            DocType = CStr(dtPur.Rows(voucherRowCount).Item("doctype"))
            Sno = CStr(dtPur.Rows(voucherRowCount).Item("sno"))
            ' Place of supply is written as code-name only when both values are present.
            If Not IsDBNull(dtPur.Rows(voucherRowCount).Item("StateCode")) And Not IsDBNull(dtPur.Rows(voucherRowCount).Item("StateName")) Then
                dg.Rows(ref).Cells(10).Value = dtPur.Rows(voucherRowCount).Item("StateCode") & "-" & dtPur.Rows(voucherRowCount).Item("StateName")
            End If
            'plan is calculated here
            Dim TaxType As String = "" 'for getting tax type i.e. GST,IGST or CESS
            ' discountrs and DisForNet are selected as 0 in both queries, so RateTemp is 0 here.
            Dim RateTemp As Double = dtPur.Rows(voucherRowCount).Item("discountrs") + dtPur.Rows(voucherRowCount).Item("DisForNet")
            ' After this call, TaxType carries the tax components: entries separated by "|PMS|",
            ' each a ";" list read below by position.
            Dim Amttotal As Double = pmsCalTaxAmt(cn, dtPur.Rows(voucherRowCount).Item("taxper"), dtPur.Rows(voucherRowCount).Item("qtybilled"), dtPur.Rows(voucherRowCount).Item("purchaserate"), dtPur.Rows(voucherRowCount).Item("mrp"), dtPur.Rows(voucherRowCount).Item("qtyfree"), dtPur.Rows(voucherRowCount).Item("discountper"), 0, 0, 0, RateTemp, TaxType, dtTaxPlan, dtTaxPlanStructure, "PMS", 0, Nothing)
            Dim TaxClaim As Double = 0
            Dim TaxAbleSum As Double = 0
            Rate = 0
            OldRate = 0
            ' An empty TaxType leaves the line out of the rate, tax and taxable cells.
            If TaxType <> "" Then
                Dim perSplit1 As String() = Split(TaxType, "|PMS|")
                For i = 0 To perSplit1.Length - 1
                    ' Positions used: 0 is the taxable amount, 1 the rate, 2 the tax amount, 3
                    ' goes to asFilterParty and 5 is the GST type code.
                    Dim tmpAry As String() = Split(perSplit1(i), ";")
                    Dim strPartyTypewise As String = ""
                    strPartyTypewise = asFilterParty(dtLed, Val(tmpAry(3)))
                    TaxClaim = TaxClaim + Val(tmpAry(1))
                    ' Only the first non-zero taxable amount is kept. A line with 6% central and
                    ' 6% state on 100 adds 100 once, not 200.
                    If TaxAbleSum = 0 Then
                        TaxAbleSum = Val(tmpAry(0))
                    End If
                    ' Type 0 goes to State/UT tax. An empty field also gives Val 0, so it is
                    ' checked separately; such an entry matches no branch and is ignored.
                    If Val(tmpAry(5)) = 0 And tmpAry(5) <> "" Then
                        OldRate = OldRate + Val(tmpAry(1))
                        dg.Rows(ref).Cells(4).Value = Format(OldRate, "#######0.00")
                        splSgst = splSgst + Val(tmpAry(2))
                        dg.Rows(ref).Cells(8).Value = Format(splSgst, "#######0.00")
                    Else
                        ' 1 is integrated, 2 central and 4 cess. Cess adds no rate, and any other
                        ' code is ignored. OldRate restarts for each line, so 6% central plus 6%
                        ' state shows 12.00 in the Rate cell.
                        If Val(tmpAry(5)) = 1 Then
                            OldRate = OldRate + Val(tmpAry(1))
                            dg.Rows(ref).Cells(4).Value = Format(OldRate, "#######0.00")
                            splIGst = splIGst + Val(tmpAry(2))
                            dg.Rows(ref).Cells(6).Value = Format(splIGst, "#######0.00")
                        ElseIf Val(tmpAry(5)) = 2 Then
                            OldRate = OldRate + Val(tmpAry(1))
                            dg.Rows(ref).Cells(4).Value = Format(OldRate, "#######0.00")
                            splCgst = splCgst + Val(tmpAry(2))
                            dg.Rows(ref).Cells(7).Value = Format(splCgst, "#######0.00")
                        ElseIf Val(tmpAry(5)) = 4 Then
                            splCess = splCess + Val(tmpAry(2))
                            dg.Rows(ref).Cells(9).Value = Format(splCess, "#######0.00")
                        End If
                    End If
                Next

                ' SplRate is never reset, so it ends as the taxable total over all groups for the
                ' totals row; SplTaxAbleSum is the current group's running taxable value.
                SplRate = SplRate + Val(TaxAbleSum)
                SplTaxAbleSum = SplTaxAbleSum + Val(TaxAbleSum)
                dg.Rows(ref).Cells(5).Value = Format(SplTaxAbleSum, "#######0.00")
            End If


        Next

        ' The last group is never followed by a key change, so its sums are folded in here.
        SGst = SGst + splSgst
        CGst = CGst + splCgst
        IGst = IGst + splIGst
        TotCess = TotCess + splCess
        ' Two rows are added and ref jumps by two, leaving the spare row blank between the last
        ' group and the totals. With no data the totals land in row 1.
        dg.Rows.Add()
        dg.Rows.Add()
        ref = ref + 2
        ' Totals row: GSTIN count in column 0, document count in column 1, gross in column 3, and
        ' the taxable and tax sums in columns 5 to 9.
        dg.Rows(ref).Cells(0).Value = "Total:" & Val(PCount)
        dg.Rows(ref).Cells(0).Style.BackColor = Color.Yellow
        dg.Rows(ref).Cells(1).Value = InvNo
        dg.Rows(ref).Cells(1).Style.BackColor = Color.Yellow
        dg.Rows(ref).Cells(3).Value = Format(InvGross, "#######0.00")
        dg.Rows(ref).Cells(5).Value = Format(SplRate, "#######0.00")
        dg.Rows(ref).Cells(8).Value = Format(SGst, "#######0.00")
        dg.Rows(ref).Cells(7).Value = Format(CGst, "#######0.00")
        dg.Rows(ref).Cells(6).Value = Format(IGst, "#######0.00")
        dg.Rows(ref).Cells(9).Value = Format(TotCess, "#######0.00")

        ' Columns 3 through 9 are right-aligned, and Place of Supply, the last column, is made
        ' wider.
        dg.Columns(1).Width = 50
        For i = 3 To dg.Columns.Count - 2
            dg.Columns(i).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            dg.Columns(i).Width = 100
        Next
        dg.Columns(dg.Columns.Count - 1).Width = 120


    End Sub


End Module
