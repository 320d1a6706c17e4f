' Builds GST exception reports, each of which fills a DataGridView supplied by the caller with
' rows read through OleDb using Access SQL (date literals in #, isnull, format, last). Every
' report opens its own connection with pmsOpenConnection and resets the grid's binding, rows and
' columns. It then runs its queries through pmsFillTable and either binds the resulting table or
' copies values into cells one by one. Several reports first read the tax plan tables to build an
' IN list, and the main sale query depends on that list, so the lookup must run first.
' Date-bounded reports take their range from cdt1 and cdt2.
Imports System.Data.OleDb

Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' Lists sale lines billed under a tax name with a positive percent while the product's
    ''' gstProdCategory is 2, 3 or 5. The grid is filled cell by cell rather than bound, so the
    ''' category code can be turned into a label.
    ''' </summary>
    Private Sub RG_NILRATED_TAXABLE_VALUE(ByVal dg As DataGridView)
        ' With Resume Next, any failing statement is skipped and the next one runs, so a failed
        ' query or cell write leaves the grid partly filled instead of raising an error.
        On Error Resume Next
        Dim cn As New OleDbConnection
        Call pmsOpenConnection(cn)
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        ' The backslashes make the slashes literal instead of the locale's date separator, and
        ' Access reads #...# literals month first, so the 5th of March becomes 03/05 followed by
        ' the year.
        Dim dt1 As String = Format(cdt1, "MM\/dd\/yyyy")
        Dim dt2 As String = Format(cdt2, "MM\/dd\/yyyy")
        Dim strQ As String, dtTaxGl As New DataTable, strAccountNo As String
        strQ = "SELECT taxplan.taxname FROM taxplanstructure INNER JOIN taxplan ON taxplanstructure.AccountNo = taxplan.account where taxplan.percent>0"
        dtTaxGl = pmsFillTable(strQ, cn)
        strAccountNo = ""
        ' Joins the tax names into a quoted list for the IN clause; two names A and B give
        ' 'A','B'.
        For i As Integer = 0 To dtTaxGl.Rows.Count - 1
            If strAccountNo = "" Then
                strAccountNo = "'" & dtTaxGl.Rows(i)("taxname").ToString() & "'"
            Else
                strAccountNo = strAccountNo & ",'" & dtTaxGl.Rows(i)("taxname").ToString() & "'"
            End If
        Next

        ' csno is selected because Access requires ORDER BY fields to appear in the select list
        ' when DISTINCT is used. DISTINCT collapses repeated lines of the same product and rate on
        ' one invoice.
        strQ = "SELECT DISTINCT sale.invno, sale.invdate, product.pname, saledetail.taxper, product.gstProdCategory,csno" _
            & " FROM (sale INNER JOIN saledetail ON sale.invno = saledetail.invno)" _
            & " INNER JOIN product ON saledetail.pno1 = product.pno1" _
            & " where sale.invdate between #" & dt1 & "# and #" & dt2 & "# and saledetail.taxper in (" & strAccountNo & ") and" _
            & " product.gstProdCategory in (2,3,5)" _
            & " order by invdate,csno"

        dtTaxGl = pmsFillTable(strQ, cn)


        dg.Columns.Add("1", "INV NO")
        dg.Columns.Add("2", "INV DATE")
        dg.Columns.Add("3", "PRODUCT")
        dg.Columns.Add("4", "CATEGORY")
        dg.Columns.Add("5", "TAX%")
        ' One empty row is added ahead so that Rows(i) exists when row i is written; each pass
        ' appends the next one, which leaves one empty row at the end.
        dg.Rows.Add()

        For i As Integer = 0 To dtTaxGl.Rows.Count - 1
            dg.Rows(i).Cells(0).Value = dtTaxGl.Rows(i)("invno").ToString()
            ' Dates are shown day first for display, unlike the month-first form used in the
            ' query.
            dg.Rows(i).Cells(1).Value = Format(dtTaxGl.Rows(i)("invdate"), "dd/MM/yyyy")
            dg.Rows(i).Cells(2).Value = dtTaxGl.Rows(i)("pname").ToString()


            ' Category codes map to labels: 2 is NIL RATED, 3 is EXEMPTED and 5 is ZERO RATED. The
            ' query only returns these three, so the cell is never left empty here.
            If dtTaxGl.Rows(i)("gstProdCategory").ToString() = "2" Then
                dg.Rows(i).Cells(3).Value = "NIL RATED"
            Else
                If dtTaxGl.Rows(i)("gstProdCategory").ToString() = "3" Then
                    dg.Rows(i).Cells(3).Value = "EXEMPTED"
                Else
                    If dtTaxGl.Rows(i)("gstProdCategory").ToString() = "5" Then
                        dg.Rows(i).Cells(3).Value = "ZERO RATED"
                    End If
                End If

            End If

            dg.Rows(i).Cells(4).Value = dtTaxGl.Rows(i)("taxper").ToString()
            dg.Rows.Add()

        Next

        ' Widens the product name column, which is the widest text in this report.
        dg.Columns(2).Width = 200

        strQ = Nothing
        strAccountNo = Nothing
        cn.Dispose()

    End Sub
    ''' <summary>
    ''' Lists invoices in the date range whose number is longer than 16 characters. The left join
    ''' keeps an invoice even when its party code has no match.
    ''' </summary>
    Private Sub RG_InvalidInvoice(ByVal dg As DataGridView)
        On Error Resume Next
        Dim cn As New OleDbConnection
        Call pmsOpenConnection(cn)

        Dim dt1 As Date = cdt1
        Dim dt2 As Date = cdt2
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()

        Dim strQ As String
        ' The format pattern makes gross always show two decimals with at least one integer digit,
        ' so 1234.5 shows as 1234.50 and 0.5 as 0.50.
        strQ = "select invno as INVNO,invdate as INVDATE,party.pname as PARTYNAME, party.address1 as ADDRESS,party.bstno as [GST NO],format(gross,'########0.00') as GROSS from sale left join party on sale.pcode=party.pcode where len(invno)>16 and invdate between #" & Format(dt1, "MM\/dd\/yyyy") & "# and #" & Format(dt2, "MM\/dd\/yyyy") & "# "
        dg.DataSource = pmsFillTable(strQ, cn)
        cn.Dispose()

    End Sub
    ''' <summary>
    ''' Lists parties of account type 1 or 2 whose GST number is filled in but is not exactly 15
    ''' characters long. This report does not filter by date, and the dates read below are not used
    ''' in the query.
    ''' </summary>
    Private Sub RG_WRONG_GSTINPARTY_LIST(ByVal dg As DataGridView)
        On Error Resume Next
        Dim cn As New OleDbConnection
        Call pmsOpenConnection(cn)
        Dim dtTemp As New DataTable

        Dim dt1 As Date = cdt1
        Dim dt2 As Date = cdt2
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()

        Dim strQ As String
        ' The isnull and empty-string tests together exclude both missing and blank numbers.
        ' Checking the length for less than or greater than 15 keeps only the wrong lengths.
        strQ = "SELECT  party.pcode as PCODE, party.pname AS [PARTY NAME], party.address1 AS ADDRESS,state AS [STATE NAME],statecode AS  [STATE CODE], party.bstno AS  [GST NO] ,groupaccount.groupname as [ACCOUNT GROUP]" _
         & " FROM party left join groupaccount on party.accounttype=groupaccount.groupaccno" _
         & " where (party.accounttype=1 OR party.accounttype=2) AND (isnull( party.bstno)=false and party.bstno<>'') and ( len(party.bstno)<15 or len(party.bstno)>15 ) " _
         & " "
        dtTemp = pmsFillTable(strQ, cn)
        dg.DataSource = dtTemp
        ' The column indexes follow the select order: 0 is PCODE, 1 is PARTY NAME, 2 is ADDRESS, 5
        ' is GST NO and 6 is ACCOUNT GROUP.
        dg.Columns(0).Width = 70
        dg.Columns(1).Width = 300
        dg.Columns(2).Width = 200
        dg.Columns(5).Width = 150
        dg.Columns(6).Width = 150
        cn.Dispose()



    End Sub
    ''' <summary>
    ''' Finds invoices to registered parties that mix taxed and zero-rate lines, and shows only the
    ''' lines whose tax name is not among the positive-percent names.
    ''' </summary>
    Private Sub RG_TAXABLE_INVOICE_WITH_NILRATED(ByVal dg As DataGridView)
        On Error Resume Next
        Dim cn As New OleDbConnection
        Call pmsOpenConnection(cn)

        Dim dtAdv As New DataTable

        Dim dt1 As Date = cdt1
        Dim dt2 As Date = cdt2
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()


        Dim strAccList As String
        Dim strQ As String
        strQ = "SELECT taxplan.taxname as AccountNo FROM taxplanstructure INNER JOIN taxplan ON taxplanstructure.AccountNo = taxplan.account where taxplan.[percent]>0"
        dtAdv = pmsFillTable(strQ, cn)
        Dim i As Integer = 0

        strAccList = ""
        ' Collects the positive-percent tax names as a quoted list, in the same way as the
        ' nil-rated report.
        Do While i <= dtAdv.Rows.Count - 1
            If strAccList = "" Then
                strAccList = "'" & dtAdv.Rows(i)("AccountNo").ToString() & "'"
            Else
                strAccList = strAccList & ",'" & dtAdv.Rows(i)("AccountNo").ToString() & "'"
            End If

            i = i + 1
        Loop

        Dim strQ1 As String
        strQ1 = "SELECT sale.invno AS [INV NO], sale.invdate AS INVDATE, party.pname AS PARTYNAME, product.pname AS [PRODUCT NAME], saledetail.taxper AS [TAX %], format(sale.gross,'########0.00') AS GROSS" _
         & " FROM (((sale LEFT OUTER JOIN party ON sale.pcode = party.pcode) LEFT OUTER JOIN saledetail ON sale.invno = saledetail.invno) LEFT OUTER JOIN product ON saledetail.pno1 = product.pno1)" _
         & " WHERE (sale.invdate BETWEEN #" & Format(dt1, "MM\/dd\/yyyy") & "# AND #" & Format(dt2, "MM\/dd\/yyyy") & "#) and saledetail.taxper not in (" & strAccList & ") and (party.bstno<>'' and isnull(party.bstno)=false ) "

        ' Each half of the union yields at most one row per invoice: one when the invoice has a
        ' positive-rate line and one when it has a zero-rate line. An invoice with lines at 12%
        ' and 0% therefore counts 2 and is kept. An invoice with only 12% lines counts 1 and is
        ' dropped.
        strQ = strQ1 & " and SALE.invno in (select inv from ( select count(inv ) as invv ,inv from (SELECT last( saledetail.invno) as inv  FROM saledetail INNER JOIN taxplan ON saledetail.taxper = taxplan.taxname where taxplan.percent>0 group by saledetail.invno union all SELECT last( saledetail.invno) as inv FROM saledetail INNER JOIN taxplan ON saledetail.taxper = taxplan.taxname where taxplan.percent=0 group by saledetail.invno ) group by inv ) where invv=2 )" _
                  & " ORDER BY invdate,SALE.invno"

        dtAdv = pmsFillTable(strQ, cn)
        dg.DataSource = dtAdv
        dg.Columns(0).Width = 70
        dg.Columns(1).Width = 100
        dg.Columns(2).Width = 250
        dg.Columns(3).Width = 300
        dg.Columns(4).Width = 130

        strAccList = Nothing
        cn.Dispose()

    End Sub
    ''' <summary>
    ''' Shows each tax structure name next to the party account it points to, ordered by GST type.
    ''' The inner join drops structures whose AccountNo matches no party code.
    ''' </summary>
    Private Sub RG_TAX_STRUCTURE_MASTER(ByVal dg As DataGridView)
        On Error Resume Next
        Dim cn As New OleDbConnection
        Call pmsOpenConnection(cn)

        Dim dt1 As Date = cdt1
        Dim dt2 As Date = cdt2
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()

        Dim dtTemp As New DataTable

        Dim strQ As String
        strQ = "SELECT taxplanstructure.StructureName AS [GST TYPE], party.pname AS ACCOUNT" _
        & " FROM taxplanstructure INNER JOIN party ON taxplanstructure.AccountNo = party.pcode" _
        & " ORDER BY taxplanstructure.GSTTYPE"
        dtTemp = pmsFillTable(strQ, cn)
        dg.DataSource = dtTemp
        cn.Dispose()


    End Sub
    ''' <summary>
    ''' Finds sale lines whose tax name belongs to a tax plan whose account is not one of the
    ''' structure accounts. No date filter is applied.
    ''' </summary>
    Private Sub RG_INVALID_TRANSACTED_ACCOUNT(ByVal dg As DataGridView)

        On Error Resume Next
        Dim cn As New OleDbConnection
        Call pmsOpenConnection(cn)

        Dim dt1 As Date = cdt1
        Dim dt2 As Date = cdt2
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()

        Dim strAccList As String
        Dim strQ As String

        Dim dtAdv As New DataTable
        strQ = "SELECT taxplanstructure.AccountNo from taxplanstructure"
        dtAdv = pmsFillTable(strQ, cn)
        Dim i As Integer = 0

        strAccList = ""
        Do While i <= dtAdv.Rows.Count - 1
            If strAccList = "" Then
                ' The account numbers are joined without quotes, so this list is compared as
                ' numbers against taxplan.account.
                strAccList = dtAdv.Rows(i)("AccountNo").ToString()
            Else
                strAccList = strAccList & "," & dtAdv.Rows(i)("AccountNo").ToString()
            End If

            i = i + 1
        Loop

        dtAdv = pmsFillTable(strQ, cn)
        strQ = "select taxname from taxplan where account not in (" & strAccList & ")"
        dtAdv = New DataTable
        dtAdv = pmsFillTable(strQ, cn)
        strAccList = ""


        For i = 0 To dtAdv.Rows.Count - 1
            If strAccList = "" Then
                strAccList = "'" & dtAdv.Rows(i)("taxname").ToString() & "'"
            Else
                strAccList = strAccList & ",'" & dtAdv.Rows(i)("taxname").ToString() & "'"
            End If

        Next

        ' When every tax plan account is in the structure, the list would be empty. The '0'
        ' placeholder keeps the IN clause valid, and the query then matches only lines whose
        ' taxper is '0'.
        If strAccList = "" Then
            strAccList = "'0'"
        End If


        ' The condition on taxper drops sales without detail lines, even though the join to
        ' saledetail is a left join.
        strQ = "select sale.invno as INVNO,sale.invdate as INVDATE,party.pname as PARTYNAME, party.address1 as ADDRESS,party.bstno as [GST NO],format(sale.gross,'########0.00') as GROSS,TAXPER AS [TAX] from (sale left join party on sale.pcode=party.pcode ) left join saledetail on sale.invno=saledetail.invno where taxper in (" & strAccList & ") "
        dtAdv = New DataTable
        dtAdv = pmsFillTable(strQ, cn)
        dg.DataSource = dtAdv
        dg.Columns(0).Width = 70
        dg.Columns(1).Width = 100
        dg.Columns(2).Width = 200
        dg.Columns(3).Width = 250
        dg.Columns(4).Width = 130
        strAccList = Nothing
        cn.Dispose()

    End Sub
    ''' <summary>
    ''' Lists sale lines in the date range whose billed tax name differs from the product master's
    ''' SALETAX. For each line it shows the billed tax amount next to a tax recomputed at the master
    ''' rate, and ends with a totals row.
    ''' </summary>
    Public Sub RG_TaxDiff_MasterVsSale(ByVal dg As DataGridView)
        On Error Resume Next
        Dim cn As New OleDbConnection
        Call pmsOpenConnection(cn)
        Dim dr As DataRow

        Dim dtAdv As New DataTable
        dtAdv.Clear()
        dtAdv.Columns.Clear()
        dtAdv = New DataTable
        dtAdv.TableName = "SaleTable"

        Call pmsLoadGrossGSTR1(cn)
        ' Column positions created here must match the order in which the loop fills dr by index
        ' k.
        Call MR_CreateColumnForTaxDiff(dtAdv)

        Dim dt1 As Date = cdt1
        Dim dt2 As Date = cdt2
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()

        Dim strQ As String

        strQ = "SELECT saledetail.discountper, saledetail.quantity, saledetail.freequantity, saledetail.Rate, saledetail.orgrate, saledetail.mrp, product.pname as product" _
             & ",product.prodpack" _
             & ",sale.invno, sale.invdate,saledetail.tax, saledetail.taxper, product.SALETAX, party.pname, party.address1" _
             & " FROM ((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno)" _
             & " LEFT JOIN product ON saledetail.pno1 = product.pno1) LEFT JOIN party ON" _
             & " sale.pcode = party.pcode" _
            & " where saledetail.taxper <> product.SALETAX AND sale.invdate between #" & Format(dt1, "MM\/dd\/yyyy") & "# and #" & Format(dt2, "MM\/dd\/yyyy") _
            & "# order by invdate,sale.csno"


        Dim i As Integer = 1
        Dim k As Integer = 0
        Dim x As Integer = 0
        Dim tMatserTax As Double = 0, tMasterTaxAmt As Double = 0
        Dim cOrgRate As Double = 0, crate As Double = 0, cQty As Double = 0, cFreeQty As Double = 0, cmrp As Double = 0, ddp As Double = 0, ctax As Double = 0
        Dim dtTemp As New DataTable

        dtTemp = pmsFillTable(strQ, cn)
        Do While x <= dtTemp.Rows.Count - 1
            dr = dtAdv.NewRow
            k = 0
            ' Fields are written into columns 0 to 8 in the order set by
            ' MR_CreateColumnForTaxDiff, so prodpack lands in the HSN column and taxper in SALE
            ' TAX.
            dr(k) = dtTemp.Rows(x)("invno").ToString()
            k = k + 1
            dr(k) = Format(dtTemp.Rows(x)("invdate"), "dd/MM/yyyy")
            k = k + 1
            dr(k) = dtTemp.Rows(x)("pname").ToString()
            k = k + 1
            dr(k) = dtTemp.Rows(x)("address1").ToString()
            k = k + 1
            dr(k) = dtTemp.Rows(x)("product").ToString()
            k = k + 1
            dr(k) = dtTemp.Rows(x)("prodpack").ToString()
            k = k + 1
            dr(k) = dtTemp.Rows(x)("taxper").ToString()
            k = k + 1
            dr(k) = Format(Val(dtTemp.Rows(x)("tax").ToString()), "########0.00")
            k = k + 1
            dr(k) = dtTemp.Rows(x)("saletax").ToString()
            k = k + 1


            ' The line values are reset on every pass so that nothing carries over from the
            ' previous row.
            cOrgRate = 0 : crate = 0 : cQty = 0 : cFreeQty = 0 : cmrp = 0 : ddp = 0 : ctax = 0

            ' Val of the text of a null orgrate yields 0.
            If IsDBNull(dtTemp.Rows(x)("orgrate").ToString()) = False Then
                cOrgRate = Val(dtTemp.Rows(x)("orgrate").ToString())
            End If

            crate = Val(dtTemp.Rows(x)("rate").ToString())
            cQty = Val(dtTemp.Rows(x)("quantity").ToString())
            cFreeQty = Val(dtTemp.Rows(x)("freequantity").ToString())
            cmrp = Val(dtTemp.Rows(x)("mrp").ToString())
            ddp = Val(dtTemp.Rows(x)("discountper").ToString())
            ' TaxCal receives the line's rate, mrp, quantity, free quantity and discount percent
            ' together with the product master's SALETAX. Its result is used as the tax amount at
            ' the master rate.
            ctax = dorlelioMdlGSTReports.TaxCal(Val(crate), Val(cmrp), Val(cQty), Val(cFreeQty), Val(ddp), dtTemp.Rows(x)("saletax"), 0, 0, 0, 0, cn)


            ' The two running totals feed the footer: the billed tax and the recomputed tax.
            tMatserTax = tMatserTax + Val(dtTemp.Rows(x)("tax").ToString())
            tMasterTaxAmt = tMasterTaxAmt + Val(ctax)

            dr(k) = Format(Val(ctax), "########0.00")
            k = k + 1

            ' The difference is the billed tax minus the recomputed tax, so a billed 18.00 against
            ' a recomputed 12.00 shows 6.00.
            dr(k) = Format(Val(dtTemp.Rows(x)("tax").ToString()) - Val(ctax), "########0.00")
            k = k + 1

            dtAdv.Rows.Add(dr)
            i = i + 1
            x = x + 1
        Loop

        ' A blank row separates the detail lines from the totals row that follows.
        dr = dtAdv.NewRow
        dtAdv.Rows.Add(dr)
        dr = dtAdv.NewRow
        i = i + 1

        ' The label sits under PRODUCT. The sums go under TAX AMT, TAX AMT. and DIFF AMT, which
        ' are columns 7, 9 and 10.
        dr(4) = "TOTAL: "

        dr(7) = Format(tMatserTax, "########0.00")

        dr(9) = Format(tMasterTaxAmt, "########0.00")
        dr(10) = Format(tMatserTax - tMasterTaxAmt, "########0.00")
        dtAdv.Rows.Add(dr)

        ' The grid is cleared again before binding so that no columns from an earlier report
        ' remain. Column 10 keeps its default width.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        dg.DataSource = dtAdv


        dg.Columns(0).Width = 50
        dg.Columns(1).Width = 80
        dg.Columns(2).Width = 180
        dg.Columns(3).Width = 180
        dg.Columns(4).Width = 140
        dg.Columns(5).Width = 100
        dg.Columns(6).Width = 90
        dg.Columns(7).Width = 90
        dg.Columns(8).Width = 90
        dg.Columns(9).Width = 90

        dg.Columns(0).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(1).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(2).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(3).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(4).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(5).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(6).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        ' The headers of the amount columns 7 to 9 are right-aligned.
        dg.Columns(7).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(8).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(9).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight

        strQ = Nothing

        i = 0
        k = 0
        x = 0

        tMatserTax = 0 : cOrgRate = 0 : crate = 0 : cQty = 0 : cFreeQty = 0 : cmrp = 0 : ctax = 0 : ddp = 0 : tMasterTaxAmt = 0
        cn.Dispose()
    End Sub
    ''' <summary>
    ''' Adds the eleven report columns in display order. Object type lets formatted strings and
    ''' blank footer cells share a column. The trailing dot in "TAX AMT." keeps that name distinct
    ''' from "TAX AMT", because a DataTable rejects duplicate column names.
    ''' </summary>
    Private Sub MR_CreateColumnForTaxDiff(ByVal dtAdv As DataTable)
        On Error Resume Next

        dtAdv.Columns.Add(New DataColumn("INV NO", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("INV DATE", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("PARTY", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("ADDRESS", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("PRODUCT", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("HSN", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("SALE TAX", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("TAX AMT", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("MASTER TAX", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("TAX AMT.", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("DIFF AMT", GetType(Object)))


    End Sub

End Module
