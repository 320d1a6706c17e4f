' Builds a GSTR-3B style grid of inward supplies for the period cdt1 to cdt2 from registered
' parties of party type 1. Rows are split into a block headed "7A. Inter-State supplies" and a
' block headed "7B. Intra-State supplies", with per-document values in composition, exempt,
' nil-rated and non-GST columns. MR_INTERINTRAGST2 first rebuilds the shared temp table of tax
' names and rates. It then runs a purchase and/or transfer-in query joined to that table and walks
' the sorted rows once. Each line's taxable value comes from pmsCalTaxAmt, running sums are
' written straight into DataGridView cells, and Total rows are written when the block changes and
' at the end.
Imports CrystalDecisions.Shared
Imports System.Data.OleDb
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Web.Script.Serialization
Imports System.IO.Compression

Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' src 0 shows the party selection form and lets the user pick purchases, transfer-ins or both;
    ''' any other value goes straight to purchases only.
    ''' </summary>
    Private Sub MR_INTERINTRAGST2(ByVal dg As DataGridView, Optional ByVal src As Integer = 0)
        'src=0  Called By GSTR3B report
        'src=1  Called By Export GSTR3B

        On Error Resume Next

        Dim con As New OleDbConnection
        Call pmsOpenConnection(con)

        Dim dtCommon As New DataTable
        Dim DTb2c As New DataTable
        Dim DTb2b As New DataTable
        Dim dt0 As New DataTable
        Dim DTMain As New DataTable
        Dim DTTemp As New DataTable
        Dim DTInsert As New DataTable
        Dim DTItc As New DataTable
        Dim dtrcm As New DataTable
        Dim DTOther As New DataTable

        Dim totaltaxable, totaligst, TotalCgst, TotalItc, TotalSgst, Totalipi As Double
        Dim TotalCompValue, TotalExemptValue, TotalNonGstValue, TotalNilValue, TotalInvTemp As Double
        Dim InvCompValue, InvExemptValue, InvNonGstValue, InvNilValue As Double
        Dim radio, cntb2b, cntb2c, cnt, intcnt, rowcount, Icnt, InterCnt, IntraCnt, igstcnt As Integer
        Dim str, strQuery, Date1, Date2, StrFilter, StrTitle, StrWidth, StrOption As String
        Dim str0, StrPur, StrTin, StrImpg, strImps, StrItc As String
        Dim StCode, PrevStCode, Strb2c, Strb2b, strrcm, str5, DocNo, PrevDocNo As String

        Dim DtTaxPlan As New DataTable
        Dim DtTaxPlanStructure As New DataTable
        Dim DtParty As New DataTable
        Dim DtCompany As New DataTable

        totaltaxable = 0
        totaligst = 0
        TotalCgst = 0

        ' These tables are loaded once and passed to pmsCalTaxAmt on every detail line, so the
        ' calculation avoids a database round trip per line; DtParty feeds asFilterParty.
        DtTaxPlan = pmsFillTable("Select * from taxplan", con)
        DtTaxPlanStructure = pmsFillTable("select * from taxplanstructure", con)
        DtParty = pmsFillTable("select * from Party", con)
        DtCompany = pmsFillTable("select * from Company", con)

        Dim TaxParts() As String, TaxFields() As String
        Dim CompanyState As String = ""
        ' The state code from the company's first row is compared with each party's state code
        ' inside the queries to set stcode.
        CompanyState = CStr(DtCompany.Rows(0)("STATECODE"))

        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()

        ' Access date literals between # signs are read month first; the escaped slash keeps a
        ' literal "/" whatever the culture's date separator is.
        Date1 = Format(cdt1, "MM\/dd\/yyyy")
        Date2 = Format(cdt2, "MM\/dd\/yyyy")

        Dim ShowCusparty As Boolean = False
        If src = 0 Then
            ShowCusparty = True
        Else
            ShowCusparty = False
        End If

        radio = 1
        StrTin = ""
        StrPur = ""
        cntb2c = 0
        cntb2b = 0
        StrImpg = ""
        strImps = ""
        StrItc = ""
        str0 = ""

        If ShowCusparty Then
            StrFilter = "|SL|PURCHASE,TRANSFERIN"
            StrTitle = "Select All"
            StrWidth = "1000"
            StrOption = "1"
            JK_LoadCusparty(StrFilter, 1, StrTitle, StrWidth, StrOption, 1, con, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)
            ' Closing the form ends the routine with the grid already cleared above.
            If My.Forms.JK_FrmCusparty.JK_Close Then
                Exit Sub
            End If
            ' The first two rows of the form follow the order of the filter, PURCHASE then
            ' TRANSFERIN. Both ticked gives 3, only the first gives 1 and only the second gives 2;
            ' if neither is ticked, radio keeps its value of 1.
            If My.Forms.JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True And My.Forms.JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                radio = 3
            ElseIf My.Forms.JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
                radio = 1
            ElseIf My.Forms.JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                radio = 2
            End If
            My.Forms.JK_FrmCusparty.Close()
        Else
            radio = 1
        End If

        ' Temp is emptied first so rates left over from an earlier run cannot duplicate rows in
        ' the later join.
        str = "delete * from temp"
        DTTemp = pmsFillTable(str, con)

        ' The union gives the full percent for accounts with no GSTTYPE 1 structure, half the
        ' percent for accounts that have one, and every zero-percent plan; each result row becomes
        ' a temp row of tax name and rate.
        str = "select distinct taxname,percent as per1 from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where account not in (select AccountNo from taxplanstructure where GSTTYPE=1) "
        StrFilter = "select distinct taxname,percent/2 as per1  from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where account in (select AccountNo from taxplanstructure where GSTTYPE=1) order by per1,taxname"
        str0 = "select distinct taxname,percent as per1 from taxplan  where taxplan.percent=0 "
        DTTemp = pmsFillTable(str & " union all " & StrFilter & " union all " & str0, con)
        For k As Integer = 0 To DTTemp.Rows.Count - 1
            ' Quotes in the tax name are doubled, and the rate is written with the invariant
            ' culture so the SQL literal always uses a decimal point, e.g. 2.5 rather than 2,5.
            str = "insert into temp(dstring,ddouble) values ('" & Replace(DTTemp.Rows(k)(0).ToString(), "'", "''") & "'," & Convert.ToString(DTTemp.Rows(k)(1), System.Globalization.CultureInfo.InvariantCulture) & ")"
            DTInsert = pmsFillTable(str, con)
        Next
        DTTemp.Dispose()
        DTInsert.Dispose()

        ' Each detail line is joined to temp on tax name, so temp.ddouble carries its rate for
        ' sorting. stcode is 'E' when the party's state code equals the company's and 'I'
        ' otherwise. Rows need a non-blank bstno, party type 1 and a product category from 0 to 4
        ' or null.
        StrPur = "SELECT  'P' as doctype,party.partytype,iif((party.statecode)='" & Replace(CompanyState, "'", "''") & "','E','I') as stcode,purchase.sno , purchase.sdate, purchase.pcode as PartyCode, party.pname as PartyName, party.bstno, Party.STATECODE,  StateMaster.StateName, purchase.gross, product.pno1 as ProductCode,  product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, purchasedetail.batchno, purchasedetail.qtybilled,  purchasedetail.qtyfree, purchasedetail.qtyrepl,purchasedetail.total, purchasedetail.taxper, purchasedetail.tax,  purchasedetail.discountper, purchasedetail.discountamount as discountrs, 0 as DisForNet, purchasedetail.purchaserate, purchasedetail.mrp, '' as RetInvno, Null as RetInvDate,0 as  ReverseChargeBasis, temp.ddouble, temp.dinteger FROM ((((purchase LEFT JOIN purchasedetail ON purchase.sno = purchasedetail.sno) LEFT JOIN product ON purchasedetail.pno1 = product.pno1)  LEFT JOIN party ON purchase.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON purchasedetail.taxper = temp.dstring where party.bstno <>'' and party.partytype=1  and purchase.sdate between #" & Date1 & "# and #" & Date2 & "#  and (product.gstProdCategory=0 or product.gstProdCategory=1 or product.gstProdCategory=2 or product.gstProdCategory=3  or product.gstProdCategory=4 or product.gstProdCategory is null )  "
        ' This query has the same column list and order as StrPur so the two can be combined with
        ' UNION.
        StrTin = "SELECT  'TIN' as doctype,party.partytype,iif((party.statecode)='" & Replace(CompanyState, "'", "''") & "','E','I') as stcode,transferin.sno , transferin.sdate, transferin.pcode as PartyCode, party.pname as PartyName, party.bstno, Party.STATECODE,  StateMaster.StateName, transferin.gross, product.pno1 as ProductCode,  product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, transferindetail.batchno, transferindetail.qtybilled,  transferindetail.qtyfree, transferindetail.qtyrepl,transferindetail.total, transferindetail.taxper, transferindetail.tax,  transferindetail.discountper, transferindetail.discountamount as discountrs, 0 as DisForNet, transferindetail.purchaserate, transferindetail.mrp, '' as RetInvno, Null as RetInvDate,0 as  ReverseChargeBasis, temp.ddouble, temp.dinteger FROM ((((transferin LEFT JOIN transferindetail ON transferin.sno = transferindetail.sno) LEFT JOIN product ON transferindetail.pno1 = product.pno1)  LEFT JOIN party ON transferin.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON transferindetail.taxper = temp.dstring where party.bstno <>'' and party.partytype=1 and transferin.sdate between #" & Date1 & "# and #" & Date2 & "#  and (product.gstProdCategory=0 or product.gstProdCategory=1 or product.gstProdCategory=2 or product.gstProdCategory=3  or product.gstProdCategory=4 or product.gstProdCategory is null )  "

        strQuery = ""
        If radio = 3 Then
            ' UNION rather than UNION ALL drops rows that are identical in every column across the
            ' two sources.
            strQuery = StrPur & " union " & StrTin
        ElseIf radio = 2 Then
            strQuery = StrTin
        ElseIf radio = 1 Then
            strQuery = StrPur
        End If
        strQuery = "SELECT * from (" & strQuery & ")"
        ' Sorting by stcode first puts every 'E' row before every 'I' row, which the heading logic
        ' depends on because a heading is written only when stcode changes. Date and val(sno) keep
        ' one document's lines together, and val sorts numbers as numbers, e.g. 9 before 10.
        DTMain = pmsFillTable(strQuery & " order by  stcode,sdate,val(sno),doctype, ddouble,taxper", con)

        InterCnt = 1
        IntraCnt = 0
        igstcnt = 0
        intcnt = 0
        cnt = 0

        ' Column index 3 holds nil-rated and index 4 holds non-GST; the value cells below are
        ' addressed by these indexes.
        dg.Columns.Add("1", "Description")
        dg.Columns.Add("2", "Composition taxable person")
        dg.Columns.Add("3", "Exempt supply")
        dg.Columns.Add("4", "Nil Rated supply")
        dg.Columns.Add("5", "Non GST supply")
        ' Icnt starts at 0 and is raised before the first write, so row 0 stays blank and one
        ' spare row always exists past Icnt.
        dg.Rows.Add()
        dg.Rows.Add()

        StCode = ""
        PrevStCode = ""
        Strb2c = ""
        Strb2b = ""
        strrcm = ""
        str5 = ""
        DocNo = ""
        PrevDocNo = ""
        rowcount = 0
        ' InterCnt is reset here, replacing the 1 set above; from now on it counts 'E' detail
        ' lines.
        InterCnt = 0
        IntraCnt = 0
        Icnt = 0
        TotalSgst = 0
        Totalipi = 0
        TotalCompValue = 0
        TotalExemptValue = 0
        TotalNonGstValue = 0
        TotalNilValue = 0
        TotalInvTemp = 0
        InvCompValue = 0
        InvExemptValue = 0
        InvNonGstValue = 0
        InvNilValue = 0

        rowcount = 0
        For rowcount = 0 To DTMain.Rows.Count - 1
            If DTMain.Rows(rowcount)("doctype").ToString() = "P" Then
                DocNo = "PUR-" & DTMain.Rows(rowcount)("sno").ToString()
            ElseIf DTMain.Rows(rowcount)("doctype").ToString() = "TIN" Then
                DocNo = "TIN-" & DTMain.Rows(rowcount)("sno").ToString()
            End If

            ' A new document number adds a spare row, moves Icnt onto the next free row and clears
            ' the per-document sums. For the first record, Icnt goes to 1, the 7A heading takes
            ' row 1, and the document itself lands on row 2.
            If UCase(DocNo) <> UCase(PrevDocNo) Then
                dg.Rows.Add()
                InvCompValue = 0
                InvExemptValue = 0
                InvNonGstValue = 0
                InvNilValue = 0
                Icnt = Icnt + 1
            End If

            If DTMain.Rows(rowcount)("doctype").ToString() = "P" Then
                PrevDocNo = "PUR-" & DTMain.Rows(rowcount)("sno").ToString()
            ElseIf DTMain.Rows(rowcount)("doctype").ToString() = "TIN" Then
                PrevDocNo = "TIN-" & DTMain.Rows(rowcount)("sno").ToString()
            End If

            StCode = DTMain.Rows(rowcount)("stcode").ToString()
            If StCode = "E" Then
                ' These counters count detail lines, not documents; a block's Total row is written
                ' only when it has more than one line.
                InterCnt = InterCnt + 1
            ElseIf StCode = "I" Then
                IntraCnt = IntraCnt + 1
            End If

            If StCode <> PrevStCode Then
                If UCase(DTMain.Rows(rowcount)("stcode").ToString()) = "E" Then
                    dg.Rows(Icnt).Cells(0).Style.BackColor = Color.Yellow
                    dg.Rows(Icnt).Cells(0).Value = "7A. Inter-State supplies"
                    Icnt = Icnt + 1
                    dg.Rows.Add()
                ElseIf UCase(DTMain.Rows(rowcount)("stcode").ToString()) = "I" Then
                    ' With at least two 'E' lines, the inter-state total takes the current row
                    ' before the 7B heading. Block sums and InterCnt are then cleared, so the
                    ' end-of-loop InterCnt check fires only when no 'I' rows follow.
                    If InterCnt > 1 Then
                        dg.Rows(Icnt).Cells(0).Value = "Total:"
                        dg.Rows(Icnt).Cells(1).Value = Format(TotalCompValue, "########0.00")
                        dg.Rows(Icnt).Cells(2).Value = Format(TotalExemptValue, "########0.00")
                        dg.Rows(Icnt).Cells(4).Value = Format(TotalNonGstValue, "########0.00")
                        dg.Rows(Icnt).Cells(3).Value = Format(TotalNilValue, "########0.00")
                        Icnt = Icnt + 1
                        dg.Rows.Add()
                    End If
                    dg.Rows(Icnt).Cells(0).Style.BackColor = Color.Yellow
                    dg.Rows(Icnt).Cells(0).Value = "7B. Intra-State supplies"
                    Icnt = Icnt + 1
                    dg.Rows.Add()
                    TotalCompValue = 0
                    TotalExemptValue = 0
                    TotalNonGstValue = 0
                    TotalNilValue = 0
                    InterCnt = 0
                End If
            End If
            PrevStCode = DTMain.Rows(rowcount)("stcode").ToString()

            Dim ProdCategory As Integer = 0
            Dim PartyType As Integer = 0
            ' A null category is treated as 0 and therefore counted as composition.
            If Not IsDBNull(DTMain.Rows(rowcount)("gstProdCategory")) Then
                ProdCategory = CInt(Val(DTMain.Rows(rowcount)("gstProdCategory").ToString()))
            Else
                ProdCategory = 0
            End If
            PartyType = CInt(Val(DTMain.Rows(rowcount)("partytype").ToString()))

            If DTMain.Rows(rowcount)("doctype").ToString() = "P" Then
                dg.Rows(Icnt).Cells(0).Value = "PUR-" & DTMain.Rows(rowcount)("sno").ToString()
            ElseIf DTMain.Rows(rowcount)("doctype").ToString() = "TIN" Then
                dg.Rows(Icnt).Cells(0).Value = "TIN-" & DTMain.Rows(rowcount)("sno").ToString()
            End If

            Dim TaxString As String = ""
            Dim Discount As Double = 0
            ' The discount is passed to the tax calculation as an amount, the sum of discountrs
            ' and DisForNet.
            Discount = txcNum(DTMain.Rows(rowcount)("discountrs")) + txcNum(DTMain.Rows(rowcount)("DisForNet"))
            ' TaxString is read after this call as the breakdown of the line's tax, with parts
            ' separated by "|PMS|" and fields by ";".
            Dim TaxAmt As Double = pmsCalTaxAmt(con, CStr(DTMain.Rows(rowcount)("taxper")), CDbl(DTMain.Rows(rowcount)("qtybilled")), CDbl(DTMain.Rows(rowcount)("purchaserate")), CDbl(DTMain.Rows(rowcount)("mrp")), CDbl(DTMain.Rows(rowcount)("qtyfree")), CDbl(DTMain.Rows(rowcount)("discountper")), 0, 0, 0, Discount, TaxString, DtTaxPlan, DtTaxPlanStructure, "PMS", 0, Nothing)
            Dim TaxTotal As Double = 0
            Dim TaxableValue As Double = 0
            TotalItc = 0
            If TaxString <> "" Then
                ' Field 0 is taken as the taxable value, field 1 as the tax amount and field 3 as
                ' a party code. Only the first non-zero field 0 is kept, so two parts that each
                ' carry 1000 give a taxable value of 1000, not 2000.
                TaxParts = Split(TaxString, "|PMS|")
                For n As Integer = 0 To TaxParts.Length - 1
                    TaxFields = Split(TaxParts(n), ";")
                    Dim PartyFilter As String = ""
                    PartyFilter = asFilterParty(DtParty, CLng(Val(TaxFields(3))))
                    TaxTotal += Val(TaxFields(1))
                    If TaxableValue = 0 Then
                        TaxableValue = Val(TaxFields(0))
                    End If
                Next
            End If

            ' Each branch adds the line's value to both the block sum and the document sum, then
            ' rewrites the document's cell. For example, exempt lines of 100 and 50 on PUR-12 show
            ' 100.00 and then 150.00.
            If ProdCategory = 0 Or ProdCategory = 1 Then
                If PartyType = 1 Then
                    TotalCompValue += Val(TaxableValue)
                    InvCompValue += Val(TaxableValue)
                    dg.Rows(Icnt).Cells(1).Value = Format(InvCompValue, "########0.00")
                End If
            ElseIf ProdCategory = 3 Then
                TotalExemptValue += Val(TaxableValue)
                InvExemptValue += Val(TaxableValue)
                dg.Rows(Icnt).Cells(2).Value = Format(InvExemptValue, "########0.00")
            ElseIf ProdCategory = 4 Then
                TotalNonGstValue += Val(TaxableValue)
                InvNonGstValue += Val(TaxableValue)
                dg.Rows(Icnt).Cells(4).Value = Format(InvNonGstValue, "########0.00")
            ElseIf ProdCategory = 2 Then
                TotalNilValue += Val(TaxableValue)
                InvNilValue += Val(TaxableValue)
                dg.Rows(Icnt).Cells(3).Value = Format(InvNilValue, "########0.00")
            End If
        Next

        ' This check can fire only when the last block was 'E', because InterCnt is cleared on
        ' switching to 'I'. Icnt moves past the last document row onto the existing spare row,
        ' which takes the Total.
        If InterCnt > 1 Then
            Icnt = Icnt + 1
            dg.Rows.Add()
            dg.Rows(Icnt).Cells(0).Value = "Total:"
            dg.Rows(Icnt).Cells(1).Value = Format(TotalCompValue, "########0.00")
            dg.Rows(Icnt).Cells(2).Value = Format(TotalExemptValue, "########0.00")
            dg.Rows(Icnt).Cells(4).Value = Format(TotalNonGstValue, "########0.00")
            dg.Rows(Icnt).Cells(3).Value = Format(TotalNilValue, "########0.00")
            Icnt = Icnt + 1
            dg.Rows.Add()
        End If
        ' The block sums were cleared at the 7B heading, so this Total covers the 'I' rows only.
        If IntraCnt > 1 Then
            Icnt = Icnt + 1
            dg.Rows.Add()
            dg.Rows(Icnt).Cells(0).Value = "Total:"
            dg.Rows(Icnt).Cells(1).Value = Format(TotalCompValue, "########0.00")
            dg.Rows(Icnt).Cells(2).Value = Format(TotalExemptValue, "########0.00")
            dg.Rows(Icnt).Cells(4).Value = Format(TotalNonGstValue, "########0.00")
            dg.Rows(Icnt).Cells(3).Value = Format(TotalNilValue, "########0.00")
        End If
    End Sub

End Module
