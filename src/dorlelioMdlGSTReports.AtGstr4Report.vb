' Builds the advance-received tax summary shown in a grid and, optionally, a second table with the
' same figures plus a supply type. MR_ATGSTR4 opens the connection, shapes an empty table and
' hands both to MR_PrepairDataTableATGSTR4. That step queries advance-payment vouchers, groups
' them by state and rate, and writes per-group and overall tax amounts into fixed row positions.
' Rows 0 and 2 hold captions, row 1 the totals, and rows 3 onward one line per group, so the
' column and heading helpers must run before the prepare step. The prepare step also rebuilds the
' scratch table temp, which its voucher query then joins. A separate pair of helpers shapes an
' eleven-column B2B table in the same three-heading-row layout.
Partial Module dorlelioMdlGSTReports
    ''' <summary>
    ''' Gives the B2B table eleven Object columns: the caption column followed by A1 to A10. Adding
    ''' a name the table already has raises an error that On Error Resume Next skips, so a second
    ''' call leaves the columns as they were.
    ''' </summary>
    Friend Sub MR_CreateColumnTXOSGSTR4(ByVal dtAdv As DataTable)
        On Error Resume Next
        dtAdv.Columns.Add(New DataColumn("Summary For B2B(4)", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A1", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A2", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A3", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A4", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A5", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A6", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A7", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A8", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A9", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A10", GetType(Object)))
    End Sub
    ''' <summary>
    ''' Appends three rows and fills them as headings: row 0 gets the total captions, row 1 is
    ''' blanked for totals and row 2 gets the column captions. It writes indexes 0 to 10, so it
    ''' expects the eleven columns from MR_CreateColumnTXOSGSTR4; with fewer columns, each
    ''' out-of-range write fails and is skipped. Captions go by index 0 to 2, so they land on the
    ''' new rows only when the table starts empty.
    ''' </summary>
    Friend Sub MR_CreateColumnForTXOSGSTR4(ByVal dtMain As DataTable)
        On Error Resume Next
        Dim dr As DataRow
        Dim ad As Integer
        For ad = 0 To 2
            dr = dtMain.NewRow
            dtMain.Rows.Add(dr)
        Next
        For ad = 0 To 2
            If ad = 2 Then
                dtMain.Rows(ad).Item(0) = "GSTIN/UIN of Recipient"
                dtMain.Rows(ad).Item(1) = "Invoice Number"
                dtMain.Rows(ad).Item(2) = "Invoice date"
                dtMain.Rows(ad).Item(3) = "Invoice Value"
                dtMain.Rows(ad).Item(4) = "Place Of Supply"
                dtMain.Rows(ad).Item(5) = "Reverse Charge"
                dtMain.Rows(ad).Item(6) = "Invoice Type"
                dtMain.Rows(ad).Item(7) = "E-Commerce GSTIN"
                dtMain.Rows(ad).Item(8) = "Rate"
                dtMain.Rows(ad).Item(9) = "Taxable Value"
                dtMain.Rows(ad).Item(10) = "Cess Amount"
            ElseIf ad = 0 Then
                dtMain.Rows(ad).Item(0) = "No. of Recipients"
                dtMain.Rows(ad).Item(1) = "No. of Invoices"
                dtMain.Rows(ad).Item(2) = ""
                dtMain.Rows(ad).Item(3) = "Total Invoice Value"
                dtMain.Rows(ad).Item(4) = ""
                dtMain.Rows(ad).Item(5) = ""
                dtMain.Rows(ad).Item(6) = ""
                dtMain.Rows(ad).Item(7) = ""
                dtMain.Rows(ad).Item(8) = ""
                dtMain.Rows(ad).Item(9) = "Total Taxable Value"
                dtMain.Rows(ad).Item(10) = "Total Cess"
            Else
                dtMain.Rows(ad).Item(0) = ""
                dtMain.Rows(ad).Item(1) = ""
                dtMain.Rows(ad).Item(2) = ""
                dtMain.Rows(ad).Item(3) = ""
                dtMain.Rows(ad).Item(4) = ""
                dtMain.Rows(ad).Item(5) = ""
                dtMain.Rows(ad).Item(6) = ""
                dtMain.Rows(ad).Item(7) = ""
                dtMain.Rows(ad).Item(8) = ""
                dtMain.Rows(ad).Item(9) = ""
                dtMain.Rows(ad).Item(10) = ""
            End If
        Next
        dr = Nothing
    End Sub
    ''' <summary>
    ''' Fills the grid dg with the advance summary; when flag is True, dtmain2 also receives a copy
    ''' with supply-type columns. The connection opened here serves every query of the build and is
    ''' closed at the end; with On Error Resume Next a failing step is skipped and Close is still
    ''' reached.
    ''' </summary>
    Public Sub MR_ATGSTR4(ByVal dg As DataGridView, Optional ByRef dtmain2 As DataTable = Nothing, Optional ByVal flag As Boolean = False)
        On Error Resume Next
        Dim dtDate As New DataTable
        Dim dtAdv As New DataTable
        Dim dtPur As New DataTable
        Dim dtCom As New DataTable
        Dim Con As New OleDb.OleDbConnection
        dorlelioOpenConnection(Con)
        dtDate = New DataTable
        dtAdv = New DataTable
        dtPur = New DataTable
        dtCom = New DataTable
        dtCom.Rows.Clear()
        dtCom.Columns.Clear()
        ' Only the first company row is read; its yearfrom and yearto are passed to the prepare
        ' step.
        dtCom = dorlelioFillTable("Select * from company", Con)
        Dim dtMain As New DataTable
        dtMain.Clear()
        dtMain.Columns.Clear()
        dtMain = New DataTable
        dtMain.TableName = "SaleTable"
        pmsLoadGrossGSTR1(Con)
        MR_CreateColumnATGSTR4(dtMain)
        MR_CreateColumnForATGSTR4(dtMain)
        ' The prepare step writes totals into row 1 and groups from row 3, so the two calls above
        ' must first give dtMain its columns and its three heading rows.
        MR_PrepairDataTableATGSTR4(dtMain, dtCom.Rows(0).Item("yearfrom"), dtCom.Rows(0).Item("yearto"), Con, dtmain2, flag)
        ' DataSource is cleared before Rows.Clear and Columns.Clear, because a bound DataGridView
        ' does not allow its rows to be cleared. Rebinding then builds the columns from dtMain.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        dg.DataSource = dtMain
        ' The headers of columns 1 to 8 are blanked, since the real captions are in data rows 0
        ' and 2.
        dg.Columns.Item(1).HeaderText = ""
        dg.Columns.Item(2).HeaderText = ""
        dg.Columns.Item(3).HeaderText = ""
        dg.Columns.Item(4).HeaderText = ""
        dg.Columns.Item(5).HeaderText = ""
        dg.Columns.Item(6).HeaderText = ""
        dg.Columns.Item(7).HeaderText = ""
        dg.Columns.Item(8).HeaderText = ""
        dg.Columns.Item(0).Width = 140
        dg.Columns.Item(1).Width = 50
        dg.Columns.Item(2).Width = 150
        dg.Columns.Item(3).Width = 90
        ' Columns 1 to 3 hold supply type, rate and gross amount and are right-aligned; the
        ' caption cells of heading rows 0 and 2 are centred below to override that.
        dg.Columns(1).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(2).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(3).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(0).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns(1).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns(2).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns(3).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(0).Cells(2).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(0).Cells(3).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(2).Cells(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(2).Cells(1).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(2).Cells(2).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(2).Cells(3).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        Con.Close()
    End Sub
    ''' <summary>
    ''' Queries the period's advance vouchers, groups them by state name and temp rate, and writes
    ''' one dtMain row per group plus overall totals in row 1. When flag is True it also rebuilds
    ''' dtmain2 with the same rows and a supply type. It needs dtMain to have at least three rows
    ''' and nine columns, and it replaces the contents of the shared table temp.
    ''' </summary>
    Private Sub MR_PrepairDataTableATGSTR4(ByVal dtMain As DataTable, ByVal FromDate As Date, ByVal ToDate As Date, ByVal asCon As OleDb.OleDbConnection, Optional ByRef dtmain2 As DataTable = Nothing, Optional ByVal flag As Boolean = False)
        On Error Resume Next
        Dim dtDate As New DataTable
        Dim dtAdv As New DataTable
        Dim dtPur As New DataTable
        Dim dtCom As New DataTable
        Dim drMain As DataRow
        Dim ad As Integer
        Dim strQry As String
        Dim dtMas As New DataTable
        Dim dtMas1 As New DataTable
        Dim dtMas2, dtMas3 As New DataTable
        dtMas = dorlelioFillTable("Select * from taxplan", asCon)
        dtMas1 = dorlelioFillTable("select * from taxplanstructure", asCon)
        dtMas2 = dorlelioFillTable("select * from Party", asCon)
        dtMas3 = dorlelioFillTable("select * from Company", asCon)
        ' With flag set, dtmain2 is emptied here and given its columns near the end, so the
        ' row-by-row copy starts from an empty table.
        If flag Then
            dtmain2.Clear()
            dtmain2.Columns.Clear()
        End If
        Dim strwhere As String = ""
        Dim adv, no1, adv1 As Double
        Dim st, et, DocType, df As String
        Dim lst, [let] As String
        Dim advcri As Double = 0

        ' The period comes from cdt1 and cdt2, written month first for the Access date literals
        ' between # signs.
        st = Format(cdt1, "MM\/dd\/yyyy")
        et = Format(cdt2, "MM\/dd\/yyyy")
        FromDate = P_Dt1
        ToDate = P_Dt2
        Dim i As Integer
        Dim grosstotal, netpur, taxtotal, tax As Double
        Dim dtref, dtRef1 As New DataTable
        Dim dtVou As New DataTable
        Dim dtser As New DataTable
        ' Advances are listed only when their amount is above this limit; a FieldValue1 that Val
        ' cannot read counts as 0, so every positive advance passes.
        strQry = "Select FieldValue1 from parameter2 where ucase(fieldname1)='GSTREVERSEAPPLYGROSSLIMIT'"
        dtref = dorlelioFillTable(strQry, asCon)
        advcri = Val(dtref.Rows(0).Item("FieldValue1").ToString)

        ' temp is rebuilt on each run as a tax-name lookup holding name, rate and GST type.
        strQry = "delete * from temp"
        dtRef1 = dorlelioFillTable(strQry, asCon)
        ' Plans with no GSTTYPE 1 structure keep their full percent, while plans that have one are
        ' listed at half the percent. An 18 percent plan with a type 1 part is therefore stored as
        ' 9.
        strQry = "select distinct taxname,percent as per1,taxplanstructure.gsttype from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where account not in (select AccountNo from taxplanstructure where GSTTYPE=1) and gsttype<>0"
        DocType = "select distinct taxname,percent/2 as per1,taxplanstructure.gsttype  from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where account in (select AccountNo from taxplanstructure where GSTTYPE=1) order by per1,taxname"
        dtVou = dorlelioFillTable(strQry + " union all " & DocType, asCon)
        For i = 0 To dtVou.Rows.Count - 1
            ' Quotes in tax names are doubled so the literal stays valid; the rate and type are
            ' inserted unquoted, as numbers.
            strQry = "insert into temp(dstring,ddouble,dinteger) values ('" & Replace(dtVou.Rows(i).Item(0).ToString, "'", "''") & "'," & dtVou.Rows(i).Item(1) & "," & dtVou.Rows(i).Item(2) & ")"
            dtser = dorlelioFillTable(strQry, asCon)
        Next
        dtVou.Dispose()
        dtser.Dispose()
        ' Collects the numbers linked through adjustvalue to purchases dated in the period: type 7
        ' rows lead from a purchase to tono, type 4 rows from a purchase back to fromno. Those
        ' vouchers are left out of the advance list below.
        strQry = "select distinct adjustvalue.tono from adjustvalue left join PURCHASE on (adjustvalue.fromno=PURCHASE.SNO and adjustvalue.type=7) where PURCHASE.Sdate between #" & st & "# and #" & et & "#"
        DocType = "select distinct  adjustvalue.fromno as tono from adjustvalue left join PURCHASE on (adjustvalue.tono=PURCHASE.SNO and adjustvalue.type=4) where PURCHASE.Sdate between #" & st & "# and #" & et & "#"
        strQry = "select distinct tono from (" & strQry & " union all " & DocType & ")"

        dtref = dorlelioFillTable(strQry, asCon)
        df = ""
        ' The numbers are joined into a quoted, comma-separated list; for example, A1 and B'2
        ' become 'A1','B''2'.
        For i = 0 To dtref.Rows.Count - 1
            If df = "" Then
                df = "'" & Replace(dtref.Rows(i).Item("tono").ToString, "'", "''") & "'"
            Else
                df = df + ",'" & Replace(dtref.Rows(i).Item("tono").ToString, "'", "''") & "'"
            End If
        Next
        ' With no adjusted voucher the list holds '0' alone, as an empty NOT IN list is no valid SQL.
        If df = "" Then
            df = "'0'"
        End If
        Dim ItemType As Integer = 0
        ' The company partytype is spliced into the SQL as the literal test partytype=1. Any other
        ' value, for example 2 giving 2=1, makes the query return no rows and leaves the report
        ' empty.
        ItemType = Val(dtMas3.Rows(0).Item("partytype").ToString)
        If IsDBNull(ItemType) Then
            ItemType = 0
        Else
            ItemType = Val(dtMas3.Rows(0).Item("partytype").ToString)
        End If
        ' Picks advance-payment vouchers of the period from parties with no GSTIN, account type 2,
        ' debit detail lines and tax plans applicable for 2. It skips adjusted vouchers, products
        ' outside GST categories 0 and 1, and temp rows of type 4. Rate and MRP both carry
        ' AdvanceTaxOnAmount, and quantity 1 and zero discounts are constants passed on to
        ' dorlelioCalTaxAmt.
        strwhere = "SELECT DISTINCT VOUCHER.mno as invno ,  VOUCHER.mdate as invdate  ,  VOUCHERdetail.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, VOUCHER.AdvanceAmount, VOUCHER.ProductCode as ProductCode,  product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory,1 AS QUANTITY,  0 as freequantity, Taxplan.taxname as taxper,  voucher.AdvanceTaxAmount as tax,voucher.AdvanceTaxOnAmount ,voucher.AdvanceTaxOnAmount AS RATE,voucher.AdvanceTaxOnAmount AS MRP,   '' as orderno, Null as orderdate, 0 as discountper, 0 as discountrs, 0 as DisForNet,0 as StateType ,temp.ddouble, temp.dinteger FROM ((((((voucher LEFT JOIN voucherdetail ON voucher.mno = voucherdetail.mno) LEFT JOIN product ON voucher.ProductCode = product.pno1)  LEFT JOIN party ON voucherdetail.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode)left join advancetax on voucher.mno=advancetax.mno)left join taxplan on advancetax.accountno=taxplan.account)LEFT JOIN temp ON  Taxplan.taxname = temp.dstring  where (party.bstno IS NULL OR  party.bstno = '') and voucher.isAdvancePayment=1 and party.accounttype=2 AND " & ItemType & "=1 and VOUCHER.AdvanceAmount > " & advcri & " and voucherdetail.acctype='Dr' AND taxplan.applicablefor=2 and  VOUCHER.mno not in (" & df & ") and  voucher.mdate between #" & st & "# and #" & et & "# and (product.gstProdCategory=1 or product.gstProdCategory=0  or product.gstProdCategory is null ) and temp.dinteger <> 4 "
        ' Ordering by state and then temp rate keeps each state-and-rate group contiguous, which
        ' both grouping loops below rely on.
        dtPur = dorlelioFillTable(strwhere + " ORDER by PARTY.STATECODE,StateMaster.StateName,temp.ddouble,taxname", asCon)
        Dim sno, irn, adj As String
        sno = "" : irn = "" : adj = ""
        Dim glt As String
        lst = "" : [let] = "" : glt = ""
        Dim srno As Integer = 0
        Dim prodcnt As Integer = 0
        Dim step1 As Integer = 0
        Dim advtotal As Double = 0
        Dim gst, cgst1, sgst1, gst1, igst1, origtotal, origcgst, origsgst, origigst, taxtotal1 As Double
        Dim totig As Double = 0
        grosstotal = 0
        adv = 0
        origtotal = 0
        taxtotal = 0
        netpur = 0
        gst1 = 0
        Dim discGST, accgst, acsgst, acigst, discper1, quantity, rate, mrp1, freequantity, discountper, releaseval, DisForNet, StateType, totaltax As Double
        ' The first pass only adds rows: a new row appears whenever state name plus rate differs
        ' from the previous voucher's, compared case-insensitively. Vouchers in Goa 18, Goa 18 and
        ' Goa 28 add two rows, at indexes 3 and 4 after the heading rows.
        For i = 0 To dtPur.Rows.Count - 1
            [let] = dtPur.Rows(i).Item("StateName").ToString + " " & dtPur.Rows(i).Item("ddouble")
            If UCase([let]) <> UCase(glt) Then
                drMain = dtMain.NewRow
                dtMain.Rows.Add(drMain)
            End If
            glt = dtPur.Rows(i).Item("StateName").ToString + " " & dtPur.Rows(i).Item("ddouble")
        Next
        [let] = ""
        glt = ""
        ' srno starts at 2 and rises on each group change, so the second pass writes into the same
        ' rows the first pass added, beginning at 3.
        srno = 2
        For i = 0 To dtPur.Rows.Count - 1
            [let] = dtPur.Rows(i).Item("StateName").ToString + " " & dtPur.Rows(i).Item("ddouble")
            If UCase([let]) <> UCase(glt) Then
                srno = srno + 1
                ' The tax and cess columns show that group's amounts, while totig and the orig
                ' totals keep the overall totals for row 1.
                gst1 = 0
                igst1 = 0
                sgst1 = 0
                taxtotal1 = 0
                netpur = 0
                taxtotal = 0
            End If
            glt = dtPur.Rows(i).Item("StateName").ToString + " " & dtPur.Rows(i).Item("ddouble")
            ' adv sums the rate fields of one voucher's entries, so it restarts for every voucher.
            adv = 0
            ' A voucher whose party has no state code or name leaves the place of supply as it
            ' was.
            If Not IsDBNull(dtPur.Rows(i).Item("StateCode")) And Not IsDBNull(dtPur.Rows(i).Item("StateName")) Then _
                dtMain.Rows(srno).Item(0) = dtPur.Rows(i).Item("StateCode") & "-" & dtPur.Rows(i).Item("StateName")
            ' Column 3 is the running gross for the current group; for example, advances of 1000
            ' and 500 in one group show 1500.00. origtotal keeps the grand total for row 1.
            taxtotal = taxtotal + Val(dtPur.Rows(i).Item("AdvanceTaxOnAmount"))
            dtMain.Rows(srno).Item(3) = Format(taxtotal, "########0.00")
            origtotal = origtotal + Val(dtPur.Rows(i).Item("AdvanceTaxOnAmount"))
            Dim taxstring1 As String = ""
            Dim disc, nettotal As Double
            nettotal = 0
            ' The discount columns are selected as 0, so nettotal is 0 here.
            nettotal = dtPur.Rows(i).Item("discountrs") + dtPur.Rows(i).Item("DisForNet")
            ' taxstring1 is declared empty on each pass; if it is still empty after the call, no
            ' tax column is touched for this voucher.
            disc = dorlelioCalTaxAmt(asCon, dtPur.Rows(i).Item("taxper"), dtPur.Rows(i).Item("quantity"), dtPur.Rows(i).Item("rate"), dtPur.Rows(i).Item("mrp"), dtPur.Rows(i).Item("freequantity"), dtPur.Rows(i).Item("discountper"), 0, 0, 0, nettotal, taxstring1, dtMas, dtMas1, "DORLELIO", 0, Nothing)
            Dim subtot, maintax As Double
            subtot = 0
            maintax = 0
            If taxstring1 <> "" Then
                Dim vsplit1() As String
                ' Entries are separated by "|DORLELIO|" and fields by ";". Field 1 is the amount,
                ' field 2 the tax and field 5 a type code. Code 1 is written to column 4, code 2
                ' to column 5, code 0 to column 6 and code 4 to column 7. These match the
                ' Integrated, Central, State/UT and Cess headings set for dtmain2.
                vsplit1 = Split(taxstring1, "|DORLELIO|")
                For j = 0 To vsplit1.Length - 1
                    Dim vSplit() As String
                    vSplit = Split(vsplit1(j), ";")
                    Dim vFilter As String = ""
                    vFilter = asFilterParty(dtMas2, Val(vSplit(3)))
                    subtot = subtot + Val(vSplit(1))
                    If maintax = 0 Then
                        maintax = Val(vSplit(0))
                    End If
                    ' An entry with an empty type code puts 0.00 in column 1; the copy loop later
                    ' overwrites column 1 of every group row with the supply type.
                    If vSplit(5) = "" Then
                        dtMain.Rows(srno).Item(1) = "0.00"
                    End If
                    ' Central and state halves both add to adv, so 9 and 9 give a rate of 18.00 in
                    ' column 2, while an integrated entry writes its rate as is.
                    If Val(vSplit(5)) = 0 And vSplit(5) <> "" Then
                        adv = adv + Val(vSplit(1))
                        dtMain.Rows(srno).Item(2) = Format(adv, "#######0.00")
                        taxtotal1 = taxtotal1 + Val(vSplit(2))
                        origsgst = origsgst + Val(vSplit(2))
                        dtMain.Rows(srno).Item(6) = Format(taxtotal1, "#######0.00")
                    ElseIf Val(vSplit(5)) = 1 Then
                        dtMain.Rows(srno).Item(2) = Format(Val(vSplit(1)), "#######0.00")
                        igst1 = igst1 + Val(vSplit(2))
                        origigst = origigst + Val(vSplit(2))
                        dtMain.Rows(srno).Item(4) = Format(igst1, "#######0.00")
                    ElseIf Val(vSplit(5)) = 2 Then
                        adv = adv + Val(vSplit(1))
                        dtMain.Rows(srno).Item(2) = Format(adv, "#######0.00")
                        sgst1 = sgst1 + Val(vSplit(2))
                        origcgst = origcgst + Val(vSplit(2))
                        dtMain.Rows(srno).Item(5) = Format(sgst1, "#######0.00")
                    End If
                    ' Cess entries, code 4, are summed under their own test, so their rate never
                    ' enters column 2.
                    If vSplit(5) <> "" Then
                        If Val(vSplit(5)) = 4 Then
                            gst1 = gst1 + Val(vSplit(2))
                            dtMain.Rows(srno).Item(7) = Format(gst1, "#######0.00")
                            totig = totig + Val(vSplit(2))
                        End If
                    End If
                Next
            End If
            ' Column 8 stays Add in dtMain; in dtmain2 the copy loop replaces it with the supply
            ' type.
            dtMain.Rows(srno).Item(8) = "Add"

        Next
        ' Row 1 holds the grand totals over all groups: gross, integrated, central, state and
        ' cess.
        dtMain.Rows(1).Item(3) = Format(origtotal, "#######0.00")
        dtMain.Rows(1).Item(4) = Format(origigst, "#######0.00")
        dtMain.Rows(1).Item(5) = Format(origcgst, "#######0.00")
        dtMain.Rows(1).Item(6) = Format(origsgst, "#######0.00")
        dtMain.Rows(1).Item(7) = Format(totig, "#######0.00")
        ' dtmain2 gets ten columns, one more than dtMain's nine, so the positional copy fits.
        If flag Then
            dtmain2.Columns.Add(New DataColumn("Summary For Advance Paid (11B)", GetType(Object)))
            dtmain2.Columns.Add(New DataColumn("A1", GetType(Object)))
            dtmain2.Columns.Add(New DataColumn("A2", GetType(Object)))
            dtmain2.Columns.Add(New DataColumn("A3", GetType(Object)))
            dtmain2.Columns.Add(New DataColumn("A4", GetType(Object)))
            dtmain2.Columns.Add(New DataColumn("A5", GetType(Object)))
            dtmain2.Columns.Add(New DataColumn("A6", GetType(Object)))
            dtmain2.Columns.Add(New DataColumn("A7", GetType(Object)))
            dtmain2.Columns.Add(New DataColumn("A8", GetType(Object)))
            dtmain2.Columns.Add(New DataColumn("A9", GetType(Object)))
        End If
        ' Three heading rows are appended and then captioned by index, so they land at 0 to 2 only
        ' when dtmain2 started empty, as it does with flag set.
        For ad = 0 To 2
            drMain = dtmain2.NewRow
            dtmain2.Rows.Add(drMain)
        Next
        For ad = 0 To 2
            If ad = 2 Then
                dtmain2.Rows(ad).Item(0) = "Place Of Supply"
                dtmain2.Rows(ad).Item(1) = "Supply Type"
                dtmain2.Rows(ad).Item(2) = "Rate"
                dtmain2.Rows(ad).Item(3) = "Gross Advance Received"
                dtmain2.Rows(ad).Item(4) = "Integrated Tax"
                dtmain2.Rows(ad).Item(5) = "Central Tax"
                dtmain2.Rows(ad).Item(6) = "State/UT Tax"
                dtmain2.Rows(ad).Item(7) = "Cess Amount"
                dtmain2.Rows(ad).Item(8) = "Supply Type"
            ElseIf ad = 0 Then
                dtmain2.Rows(ad).Item(0) = ""
                dtmain2.Rows(ad).Item(1) = ""
                dtmain2.Rows(ad).Item(2) = ""
                dtmain2.Rows(ad).Item(3) = "Total Advance Paid"
                dtmain2.Rows(ad).Item(4) = "Total Integrated Tax Paid"
                dtmain2.Rows(ad).Item(5) = "Total Central Tax Paid"
                dtmain2.Rows(ad).Item(6) = "Total State/UT Tax Paid"
                dtmain2.Rows(ad).Item(7) = "Total Cess"
                dtmain2.Rows(ad).Item(8) = ""
            Else
                dtmain2.Rows(ad).Item(0) = ""
                dtmain2.Rows(ad).Item(1) = ""
                dtmain2.Rows(ad).Item(2) = ""
                dtmain2.Rows(ad).Item(3) = ""
                dtmain2.Rows(ad).Item(4) = ""
                dtmain2.Rows(ad).Item(5) = ""
                dtmain2.Rows(ad).Item(6) = ""
                dtmain2.Rows(ad).Item(7) = ""
                dtmain2.Rows(ad).Item(8) = ""
            End If
        Next

        ' When flag is True, dtmain2 started empty, so dtMain row ad is copied to dtmain2 row ad.
        ' The heading rows 0 and 2 just added are kept, and the totals of row 1 are copied. The
        ' positional copy needs at least as many columns in dtmain2 as in dtMain.
        For ad = 0 To dtMain.Rows.Count - 1
            ' Each group row beyond the headings gets a fresh dtmain2 row, so dtmain2 row ad lines
            ' up with dtMain row ad.
            If ad > 2 Then
                drMain = dtmain2.NewRow
                dtmain2.Rows.Add(drMain)
            End If
            For ab = 0 To dtMain.Columns.Count - 1
                If ad = 1 Or ad > 2 Then
                    dtmain2.Rows(ad).Item(ab) = dtMain.Rows(ad).Item(ab)
                End If
                If ad > 2 Then
                    Dim vsplitState1() As String
                    ' The place of supply is split at the hyphen, and the part before it is
                    ' compared with the company STATECODE. With a company code of 07, 07-Delhi
                    ' gives Intra State and 29-Karnataka gives Inter State.
                    vsplitState1 = Split(dtMain.Rows(ad).Item(0).ToString, "-")
                    If vsplitState1(0) <> dtMas3.Rows(0).Item("STATECODE") Then
                        ' The supply type goes to A1 and A8 of dtmain2 and to column 1 of dtMain,
                        ' so the grid shows it too. It is written after each column copy, so
                        ' copying column 8 cannot leave Add in A8.
                        dtmain2.Rows(ad).Item("A1") = "Inter State"
                        dtmain2.Rows(ad).Item("A8") = "Inter State"
                        dtMain.Rows(ad).Item(1) = "Inter State"
                    ElseIf vsplitState1(0) = dtMas3.Rows(0).Item("STATECODE") Then
                        dtmain2.Rows(ad).Item("A1") = "Intra State"
                        dtmain2.Rows(ad).Item("A8") = "Intra State"
                        dtMain.Rows(ad).Item(1) = "Intra State"
                    End If
                End If
            Next
        Next
    End Sub
    ''' <summary>
    ''' Gives the advance table nine Object columns: the caption column and eight with empty names.
    ''' DataTable gives each empty name a default such as Column1, so these adds do not clash, and
    ''' the grid later blanks those headers.
    ''' </summary>
    Private Sub MR_CreateColumnATGSTR4(ByVal dtAdv As DataTable)
        On Error Resume Next
        dtAdv.Columns.Add(New DataColumn("Summary For Advance Received (11B)", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
    End Sub
End Module
