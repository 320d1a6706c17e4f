' Fills dtMain with one row of inward (purchase and/or transfer-in) GST figures per product pack
' value over the reporting period, then writes grand totals into its second row. A selection grid
' first decides whether purchases, transfers in, or both are read; that choice (usr) steers every
' later query. Tax-ledger parties found in the period's tax plans fix the per-ledger arrays, and
' the period's distinct pack values are staged through the temp table. For each pack with any
' quantity, every detail line is run through its tax-plan rows in order, and each computed amount
' is added to a column chosen by the row's GSTTYPE. Running totals across all packs feed the final
' summary row.
Imports System.Data.OleDb
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports Newtonsoft.Json

Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' dtMain must already hold at least two rows and a column named "Summary For HSN(12)", because
    ''' the method appends data rows after them and overwrites row index 1 with totals. FromDate and
    ''' ToDate are replaced by P_Dt1 and P_Dt2 before use. When useCusParty is False, no selection
    ''' form is shown and only purchases are read.
    ''' </summary>
    Private Sub MR_PrepairDataTableIN(dtMain As DataTable, FromDate As Date, ToDate As Date, ByVal asCon As OleDb.OleDbConnection, Optional useCusParty As Boolean = True)
        ' Any runtime error skips to the next statement instead of stopping. A failed query or a
        ' missing column leaves the previous value of the variable in place, and the report
        ' carries on.
        On Error Resume Next

        Dim dt As New DataTable
        Dim dt1 As New DataTable
        Dim dt2 As New DataTable
        Dim dt11 As New DataTable
        Dim dt111 As New DataTable
        Dim dr As DataRow
        Dim dt3 As New DataTable
        Dim dt4 As New DataTable
        Dim dt5 As New DataTable
        Dim dt6 As New DataTable
        Dim dt7 As New DataTable
        Dim dt8 As New DataTable
        Dim store As Double
        Dim orgrate As Double
        Dim oldtotal As Double
        Dim usr As Integer
        Dim iii As Integer
        Dim jjj As Integer
        Dim qq1 As String
        Dim qq2 As String
        Dim qq3 As String
        Dim qq4 As String
        Dim qq5 As String
        Dim dt9 As New DataTable
        Dim dt10 As New DataTable
        Dim dt12 As New DataTable
        Dim dt13 As New DataTable
        ' dt9 is reassigned later to the product name and unit lookup for each pack, so this tax
        ' plan load is not what the loop reads.
        dt9 = pmsFillTable("Select * from taxplan", asCon)
        dt10 = pmsFillTable("select * from taxplanstructure", asCon)
        dt12 = pmsFillTable("select * from Party", asCon)
        dt13 = pmsFillTable("select * from Company", asCon)
        Dim companystateExempted As Boolean
        Dim lessamount As Double
        Dim taxsurchargeamt1 As Double
        Dim taxsurchargeamt2 As Double
        Dim taxsurchargeamt3 As Double
        Dim saleamountwofree As Double
        Dim saleamountwfree As Double
        Dim taxable As Double
        Dim cstaxable As Double
        Dim cstaxabledis As Double
        Dim taxamount As Double
        Dim surchargeamt1 As Double
        Dim surchargeamt2 As Double
        Dim surchargeamt3 As Double
        Dim schrgeamt1 As Double
        Dim schrgeamt11 As Double
        Dim schrgeamt2 As Double
        Dim schrgeamt3 As Double
        Dim cess As Double
        Dim ccess As Double
        Dim ssss As Double
        Dim mrp As Double
        Dim cscess As Double
        Dim qty As Double
        Dim qtyacpt As Double
        Dim qtyfree As Double
        Dim qtyrepl As Double
        Dim rate As Double
        Dim tax As Double
        Dim Discper As Double
        Dim totau As Double
        Dim totalvat As Double
        Dim totalcst As Double

        Dim total As Double
        Dim amt As Double
        Dim dmt As Double
        Dim gmt As Double
        Dim pmt As Double
        Dim allyamt As Double
        Dim allynamt As Double
        Dim netamt As Double
        Dim cstaxamt As Double
        Dim discamt As Double
        Dim lessperon As Double
        Dim entrytotafrate As Double
        Dim repl As Double
        Dim lessfrompro As Double
        Dim totau1 As Double
        Dim cmbroundof As String = ""
        ' The date arguments are always replaced by P_Dt1 and P_Dt2, so the values the caller
        ' passes have no effect.
        FromDate = P_Dt1
        ToDate = P_Dt2
        Dim er As Double
        Dim ertotal As Double
        Dim totalqty As Double
        Dim LSTSALE As Double
        Dim CSTSALE As Double
        Dim totalcst1 As Double
        Dim vatvatcess As Double
        Dim cstvatcess As Double
        Dim nilsale As Double
        Dim exmptsale As Double
        Dim dtWork1 As New DataTable
        Dim dtWork2 As New DataTable
        Dim dtWork3 As New DataTable

        iii = 0
        jjj = 0
        usr = 1
        ' The selection form is loaded with a list naming purchase and transfer-in. Grid row 0
        ' checked gives usr 1 (purchases), row 1 checked gives usr 2 (transfers in), and both give
        ' usr 3 (both sources). If neither is checked, usr keeps its starting value of 1.
        If useCusParty = True Then
            qq2 = "|SL|PURCHASE,TRANSFERIN"
            qq3 = "Select All"
            qq4 = "1000"
            qq5 = "1"
            JK_LoadCusparty(qq2, 1, qq3, qq4, qq5, 1, asCon, 0)
            ' Closing the form this way ends the method before any row is added or any total is
            ' written.
            If JK_FrmCusparty.JK_Close = True Then
                Exit Sub
            End If
            If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True And JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                usr = 3
            Else
                If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
                    usr = 1
                Else
                    If JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                        usr = 2
                    End If
                End If
            End If
            JK_FrmCusparty.Close()
        Else
            usr = 1

        End If
        qq1 = ""
        Dim i, j, k, m, qq6 As Integer
        Dim dt14 As New DataTable

        ' Collects the distinct tax-plan accounts that detail lines in the period refer to through
        ' taxper. For usr 3 the purchase and transfer-in queries are joined with UNION, which also
        ' removes duplicates.
        If usr = 1 Then
            qq1 = "select distinct taxplan.account as acc_cd from (purchase inner join purchasedetail on purchase.sno=purchasedetail.sno) inner join taxplan on purchasedetail.taxper=taxplan.taxname where sdate between #" & P_Dt1 & "# and #" & P_Dt2 & "# "
        Else
            If usr = 2 Then
                qq1 = "select distinct taxplan.account as acc_cd from (transferin inner join transferindetail on transferin.sno=transferindetail.sno) inner join taxplan on transferindetail.taxper=taxplan.taxname where sdate between #" & P_Dt1 & "# and #" & P_Dt2 & "# "
            Else
                If usr = 3 Then
                    qq2 = "select distinct taxplan.account as acc_cd from (purchase inner join purchasedetail on purchase.sno=purchasedetail.sno) inner join taxplan on purchasedetail.taxper=taxplan.taxname where sdate between #" & P_Dt1 & "# and #" & P_Dt2 & "# "
                    qq3 = "select distinct taxplan.account as acc_cd from (transferin inner join transferindetail on transferin.sno=transferindetail.sno) inner join taxplan on transferindetail.taxper=taxplan.taxname where sdate between #" & P_Dt1 & "# and #" & P_Dt2 & "# "
                    qq1 = qq2 & " UNION " & qq3
                End If
            End If
        End If
        dt14 = pmsFillTable(qq1, asCon)
        qq2 = ""
        ' Builds a comma-separated list of account codes, for example 101,205,310, to drop into
        ' the IN clause of the ledger queries below.
        For i = 0 To dt14.Rows.Count - 1
            If qq2 = "" Then
                qq2 = dt14.Rows(i).Item("acc_cd")
            Else
                qq2 = qq2 & "," & dt14.Rows(i).Item("acc_cd")
            End If
        Next
        ' If the period has no taxed detail lines, the user is told so and nothing is added to
        ' dtMain.
        If qq2 = "" Then
            MsgBox("No Transaction Exist")
            Exit Sub
        End If
        ' Counts the accounttype 20 parties among those accounts. Three times that count sizes
        ' every per-ledger array. For 4 ledgers qq6 is 12, and New Object(12) gives indexes 0 to
        ' 12.
        dt8 = pmsFillTable("select count(*) as qq from party where accounttype=20 and pcode in (" & qq2 & ")", asCon)
        qq6 = dt8.Rows(0).Item("qq")
        qq6 = qq6 * 3

        dt8.Dispose()
        ' Ordering by pcode fixes each ledger's position. That position, counted from 1, is the
        ' loop2 index into the per-ledger arrays, so the arrays and dt8 must be walked in the same
        ' order.
        dt8 = pmsFillTable("select party.* from party where accounttype=20 and pcode in (" & qq2 & ") order by pcode", asCon)
        totau1 = 0
        Dim tcstvatcess As Double = 0
        nilsale = 0
        exmptsale = 0
        cstaxamt = 0
        netamt = 0
        cstvatcess = 0
        ccess = 0

        Dim cstvat_rs() As Object = New Object(qq6) {}
        Dim cstvat_total() As Object = New Object(qq6) {}
        Dim cst_rs() As Object = New Object(qq6) {}
        Dim cst_total() As Object = New Object(qq6) {}
        Dim lsttax() As Object = New Object(qq6) {}
        Dim lsttxble() As Object = New Object(qq6) {}
        Dim lsttxble1() As Object = New Object(qq6) {}
        Dim lsttxble2() As Object = New Object(qq6) {}
        Dim subcst() As Object = New Object(qq6) {}
        Dim lsttxbleexcld() As Object = New Object(qq6) {}
        Dim lsttaxable() As Object = New Object(qq6) {}
        Dim subcst1() As Object = New Object(qq6) {}
        Dim Lsttotal() As Object = New Object(qq6) {}
        Dim nilsalet() As Object = New Object(qq6) {}
        Dim exmptsalet() As Object = New Object(qq6) {}
        Dim cstvat_rs1() As Object = New Object(qq6) {}
        Dim cstvat_total1() As Object = New Object(qq6) {}
        Dim cst_rs1() As Object = New Object(qq6) {}
        Dim cst_total1() As Object = New Object(qq6) {}
        Dim lsttax1() As Object = New Object(qq6) {}
        Dim loop2 As Integer = 1
        LSTSALE = 0.0
        totalcst1 = 0.0
        CSTSALE = 0.0
        cscess = 0.0
        ertotal = 0.0
        Dim tlttotal As Double = 0.0
        amt = 0.0
        dmt = 0.0
        pmt = 0.0
        gmt = 0.0
        dt4 = New DataTable
        dt5 = New DataTable
        dt6 = New DataTable
        dt7 = New DataTable
        dt11 = New DataTable
        dt111 = New DataTable
        qq2 = ""

        ' Lists the product numbers on detail lines in the period, using the same source choice as
        ' above. Its transfer-in date literals carry spaces inside the # delimiters.
        If usr = 1 Then
            qq2 = "select pno1 from purchasedetail where sno in (select sno from purchase where sdate between #" & P_Dt1 & "# and #" & P_Dt2 & "#) "
        Else
            If usr = 2 Then
                qq2 = "select pno1 from transferindetail where sno in (select sno from transferin where sdate between #" & P_Dt1 & "# and # " & P_Dt2 & " #) "
            Else
                If usr = 3 Then
                    qq2 = "select pno1 from purchasedetail where sno in (select sno from purchase where sdate between #" & P_Dt1 & "# and #" & P_Dt2 & "#) " & _
                    "Union " & _
                    "select pno1 from transferindetail where sno in (select sno from transferin where sdate between #" & P_Dt1 & "# and # " & P_Dt2 & " #) "
                End If
            End If
        End If

        Dim qq As String = ""

        dt4 = pmsFillTable(qq2, asCon)
        For i = 0 To dt4.Rows.Count - 1
            If qq = "" Then
                qq = dt4.Rows(i).Item("pno1")
            Else
                qq = qq & "," & dt4.Rows(i).Item("pno1")
            End If
        Next
        ' With no detail lines, "0" keeps the IN clause of the product query valid instead of
        ' leaving it empty.
        If qq = "" Then
            qq = "0"
        End If

        ' Only products whose gstProdCategory is 1, 0 or null are included. A null or empty pack
        ' is reported under the sentinel text 'Blank' so it can be stored and sorted with the
        ' rest.
        qq1 = "SELECT  iif(isnull(product.ProdPack) or product.ProdPack ='','Blank',product.ProdPack ) as ProdPack  FROM product where product.pno1 in (" & qq & ") and (product.gstProdCategory=1 or product.gstProdCategory=0  or product.gstProdCategory is null ) order by ProdPack "
        dt = pmsFillTable(qq1, asCon)
        qq1 = ""
        ' The product query returns one row per product, so packs repeat. Each pack is written
        ' into the shared temp table, with single quotes doubled, after all rows in temp are
        ' deleted. Reading it back with DISTINCT gives each pack once, in sorted order.
        qq1 = "delete * from temp"
        dt6 = pmsFillTable(qq1, asCon)
        For i = 0 To dt.Rows.Count - 1
            qq1 = "insert into temp(dstring1) values('" & Replace(dt.Rows(i).Item("ProdPack").ToString, "'", "''") & "')"
            dt6 = pmsFillTable(qq1, asCon)
        Next

        qq1 = "select distinct dstring1 as ProdPack from temp order by dstring1"
        dt = pmsFillTable(qq1, asCon)
        lessamount = 0.0
        Dim prodcd As String
        Dim taxamt, saletotax, saletotaxdis, entrytotaxfree As Double
        Dim qtybilledentry, freetax, repltax As Double
        Dim purchasemrp As Double
        ' Each pass handles one pack. The per-pack tax totals amt, dmt, pmt and gmt, the quantity
        ' sums and the sale sums start again at zero here. LSTSALE, CSTSALE, cscess, totalcst1,
        ' ertotal and tlttotal keep growing across all packs for the summary row.
        For i = 0 To dt.Rows.Count - 1
            amt = 0
            dmt = 0
            pmt = 0
            gmt = 0
            ' The 'Blank' sentinel becomes an empty string, and quotes are doubled for use inside
            ' SQL literals. Every pack filter below maps a null pack or one stored as 'Blank' to
            ' an empty string before it compares, so empty and 'Blank' products fall together.
            prodcd = IIf(dt.Rows(i).Item("ProdPack") = "Blank", "", dt.Rows(i).Item("ProdPack"))
            prodcd = Replace(prodcd, "'", "''")
            totau = 0
            qtyfree = 0
            qtyrepl = 0
            saletotax = 0
            saletotaxdis = 0
            entrytotaxfree = 0
            loop2 = 1

            Dim cst As Double
            ' Clears only three per-ledger arrays for the new pack, at indexes 1 to the ledger
            ' count. The other per-ledger arrays keep adding up across packs.
            If dt8.Rows.Count > 0 Then
                For j = 0 To dt8.Rows.Count - 1
                    cstvat_total(loop2) = 0
                    cst_total(loop2) = 0
                    lsttxble2(loop2) = 0
                    cst = 0
                    loop2 = loop2 + 1
                Next
            End If

            ' Sums billed, free and replacement quantities, line totals, discounts and free
            ' quantity times NETrate for this pack. For usr 3 the purchase sums and the
            ' transfer-in sums are added together. When a SUM finds no rows it returns null. Its
            ' ToString is an empty string, and Val of that is 0, so a missing source adds nothing.
            If usr = 3 Then
                dt3 = pmsFillTable("select sum(qtybilled) as ss,sum(qtyfree) as ssfree,sum(qtyrepl) as ssrepl,sum(total) as sss,sum(discountamount) as sssdis,sum(qtyfree*NETrate) as esssfree from purchasedetail where sno in (select purchase.sno from purchase where sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prodcd & "')", asCon)
                If Not IsDBNull(dt3.Rows(0).Item("ss").ToString) Then
                    totau = totau + Val(dt3.Rows(0).Item("ss").ToString)
                End If
                If Not IsDBNull(dt3.Rows(0).Item("ssfree").ToString) Then
                    qtyfree = qtyfree + Val(dt3.Rows(0).Item("ssfree").ToString)
                End If
                If Not IsDBNull(dt3.Rows(0).Item("ssrepl").ToString) Then
                    qtyrepl = qtyrepl + Val(dt3.Rows(0).Item("ssrepl").ToString)
                End If
                If Not IsDBNull(dt3.Rows(0).Item("SSS").ToString) Then
                    saletotax = saletotax + Val(dt3.Rows(0).Item("SSS").ToString)
                End If
                If Not IsDBNull(dt3.Rows(0).Item("sssdis").ToString) Then
                    saletotaxdis = saletotaxdis + Val(dt3.Rows(0).Item("sssdis").ToString)
                End If
                If Not IsDBNull(dt3.Rows(0).Item("esssfree").ToString) Then
                    entrytotaxfree = entrytotaxfree + Val(dt3.Rows(0).Item("esssfree").ToString)
                End If
                dt5 = pmsFillTable("select sum(qtybilled) as ss,sum(qtyfree) as ssfree,sum(qtyrepl) as ssrepl,sum(total) as sss,sum(discountamount) as sssdis,sum(qtyfree*NETrate) as esssfree from transferindetail where sno in (select transferin.sno from transferin where sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prodcd & "')", asCon)
                If Not IsDBNull(dt5.Rows(0).Item("ss").ToString) Then
                    totau = totau + Val(dt5.Rows(0).Item("ss").ToString)
                End If
                If Not IsDBNull(dt5.Rows(0).Item("ssfree").ToString) Then
                    qtyfree = qtyfree + Val(dt5.Rows(0).Item("ssfree").ToString)
                End If
                If Not IsDBNull(dt5.Rows(0).Item("ssrepl").ToString) Then
                    qtyrepl = qtyrepl + Val(dt5.Rows(0).Item("ssrepl").ToString)
                End If
                If Not IsDBNull(dt5.Rows(0).Item("SSS").ToString) Then
                    saletotax = saletotax + Val(dt5.Rows(0).Item("SSS").ToString)
                End If
                If Not IsDBNull(dt5.Rows(0).Item("sssdis").ToString) Then
                    saletotaxdis = saletotaxdis + Val(dt5.Rows(0).Item("sssdis").ToString)
                End If
                If Not IsDBNull(dt5.Rows(0).Item("esssfree").ToString) Then
                    entrytotaxfree = entrytotaxfree + Val(dt5.Rows(0).Item("esssfree").ToString)
                End If
            Else
                If usr = 1 Then
                    dt3 = pmsFillTable("select sum(qtybilled) as ss,sum(qtyfree) as ssfree,sum(qtyrepl) as ssrepl,sum(total) as sss,sum(discountamount) as sssdis,sum(qtyfree*NETrate) as esssfree from purchasedetail where sno in (select purchase.sno from purchase where sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prodcd & "')", asCon)
                    If Not IsDBNull(dt3.Rows(0).Item("ss").ToString) Then
                        totau = totau + Val(dt3.Rows(0).Item("ss").ToString)
                    End If
                    If Not IsDBNull(dt3.Rows(0).Item("ssfree").ToString) Then
                        qtyfree = qtyfree + Val(dt3.Rows(0).Item("ssfree").ToString)
                    End If
                    If Not IsDBNull(dt3.Rows(0).Item("ssrepl").ToString) Then
                        qtyrepl = qtyrepl + Val(dt3.Rows(0).Item("ssrepl").ToString)
                    End If
                    If Not IsDBNull(dt3.Rows(0).Item("SSS").ToString) Then
                        saletotax = saletotax + Val(dt3.Rows(0).Item("SSS").ToString)
                    End If
                    If Not IsDBNull(dt3.Rows(0).Item("sssdis").ToString) Then
                        saletotaxdis = saletotaxdis + Val(dt3.Rows(0).Item("sssdis").ToString)
                    End If
                    If Not IsDBNull(dt3.Rows(0).Item("esssfree").ToString) Then
                        entrytotaxfree = entrytotaxfree + Val(dt3.Rows(0).Item("esssfree").ToString)
                    End If
                Else
                    If usr = 2 Then
                        dt5 = pmsFillTable("select sum(qtybilled) as ss,sum(qtyfree) as ssfree,sum(qtyrepl) as ssrepl,sum(total) as sss,sum(discountamount) as sssdis,sum(qtyfree*NETrate) as esssfree from transferindetail where sno in (select transferin.sno from transferin where sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prodcd & "')", asCon)
                        If Not IsDBNull(dt5.Rows(0).Item("ss").ToString) Then
                            totau = totau + Val(dt5.Rows(0).Item("ss").ToString)
                        End If
                        If Not IsDBNull(dt5.Rows(0).Item("ssfree").ToString) Then
                            qtyfree = qtyfree + Val(dt5.Rows(0).Item("ssfree").ToString)
                        End If
                        If Not IsDBNull(dt5.Rows(0).Item("ssrepl").ToString) Then
                            qtyrepl = qtyrepl + Val(dt5.Rows(0).Item("ssrepl").ToString)
                        End If
                        If Not IsDBNull(dt5.Rows(0).Item("SSS").ToString) Then
                            saletotax = saletotax + Val(dt5.Rows(0).Item("SSS").ToString)
                        End If
                        If Not IsDBNull(dt5.Rows(0).Item("sssdis").ToString) Then
                            saletotaxdis = saletotaxdis + Val(dt5.Rows(0).Item("sssdis").ToString)
                        End If
                        If Not IsDBNull(dt5.Rows(0).Item("esssfree").ToString) Then
                            entrytotaxfree = entrytotaxfree + Val(dt5.Rows(0).Item("esssfree").ToString)
                        End If
                    End If
                End If
            End If
            ' A pack only gets a row when some billed, free or replacement quantity was found.
            ' Packs whose lines are all zero are left out of the report.
            If totau > 0 Or qtyfree > 0 Or qtyrepl > 0 Then
                dr = dtMain.NewRow
                dr(0) = IIf(dt.Rows(i).Item("ProdPack").ToString = "Blank", "", dt.Rows(i).Item("ProdPack"))

                If usr = 3 Then
                    ' Looks up a product name and unit name for the pack with Access's Last
                    ' aggregate. For usr 3 the two sources are joined with UNION ALL, which can
                    ' return two rows, and only the first returned row is read below.
                    qq1 = "select last(pname) as ProductName,last([unit].unitname) as unitname from  ((purchase LEFT JOIN purchasedetail ON purchase.sno = purchasedetail.sno) LEFT JOIN product ON purchasedetail.pno1 = product.pno1) left join [unit] on product.unit=[unit].unitno where purchase.sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and purchasedetail.pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prodcd & "' ) "

                    qq2 = "select last(pname) as ProductName,last([unit].unitname) as unitname from ((transferin LEFT JOIN transferindetail ON transferin.sno = transferindetail.sno) LEFT JOIN product ON transferindetail.pno1 = product.pno1) left join [unit] on product.unit=[unit].unitno where transferin.sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and transferindetail.pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prodcd & "' ) "
                    qq1 = qq1 & " UNION ALL " & qq2
                Else
                    If usr = 1 Then
                        qq1 = "select last(pname) as ProductName,last([unit].unitname) as unitname from  ((purchase LEFT JOIN purchasedetail ON purchase.sno = purchasedetail.sno) LEFT JOIN product ON purchasedetail.pno1 = product.pno1) left join [unit] on product.unit=[unit].unitno where purchase.sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and purchasedetail.pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prodcd & "' ) "
                    Else
                        If usr = 2 Then
                            qq1 = "select last(pname) as ProductName,last([unit].unitname) as unitname from ((transferin LEFT JOIN transferindetail ON transferin.sno = transferindetail.sno) LEFT JOIN product ON transferindetail.pno1 = product.pno1) left join [unit] on product.unit=[unit].unitno where transferin.sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and transferindetail.pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prodcd & "' ) "
                        End If
                    End If
                End If

                dt9 = pmsFillTable(qq1, asCon)


                ' Builds the gross netamount sum for the pack. For usr 3 the two source sums are
                ' added by an outer SUM over the UNION ALL.
                If usr = 3 Then
                    qq1 = "SELECT  sum(purchasedetail.netamount) AS gross from (purchase left join purchasedetail on purchase.sno=purchasedetail.sno) where pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prodcd & "' ) and purchase.sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
                    qq2 = "SELECT  sum(transferindetail.netamount) AS gross from (transferin left join transferindetail on transferin.sno=transferindetail.sno) where pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prodcd & "' ) and transferin.sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
                    qq1 = "Select sum(gross) as gross from ( " & qq1 & " UNION ALL " & qq2 & " )"
                Else
                    If usr = 1 Then
                        qq1 = "SELECT  sum(purchasedetail.netamount) AS gross from (purchase left join purchasedetail on purchase.sno=purchasedetail.sno) where pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prodcd & "' ) and purchase.sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
                    Else
                        If usr = 2 Then
                            qq1 = "SELECT  sum(transferindetail.netamount) AS gross from (transferin left join transferindetail on transferin.sno=transferindetail.sno) where pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prodcd & "' ) and transferin.sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
                        End If
                    End If
                End If


                dt11 = pmsFillTable(qq1, asCon)
                ' Only rows for the 'Blank' pack show a product name, with the characters * ( ) /
                ' removed. Rows for named packs leave column 1 empty, because column 0 already
                ' shows the pack.
                If dt.Rows(i).Item("ProdPack").ToString = "Blank" Then
                    dr(1) = dt9.Rows(0).Item("ProductName").ToString.Replace("*", "").Replace("(", "").Replace(")", "").Replace("/", "")
                Else
                    dr(1) = ""
                End If
                ' Column 2 takes the looked-up unit name as returned by findstr.
                dr(2) = findstr(dt9.Rows(0).Item("unitname").ToString)
                If totau > 0 Then
                    ' The billed quantity is shown with one decimal, so 12.34 appears as 12.3. The
                    ' unrounded value goes into totau1.
                    If Int(totau) - totau <> 0 Then
                        totau = Val(totau)
                    End If
                    dr(3) = Format(totau, "########0.0")
                    totau1 = totau1 + totau
                Else
                    dr(3) = 0
                End If

                Dim j1 As Integer = 0
                Dim k1 As Integer = 0
                Dim j1rate As Integer = 7
                Dim freetotalrate As Double = 0.0
                Dim replrate As Double = 0.0
                If usr = 3 Then
                    ' These line queries take their date range from cdt1 and cdt2, not from the
                    ' period dates used above. Characters 4–5, 1–2 and 7–10 are rearranged, so a
                    ' dd/mm/yyyy-style string becomes the mm-dd-yyyy order of an Access date
                    ' literal. The orgrate column is the literal 0 for every line.
                    qq1 = "select total,discountamount,taxper,qtybilled,qtyfree,purchaserate,discountper,mrp,0 as orgrate from Purchasedetail where sno in (select Purchase.sno from Purchase where sdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#) and pno1 IN (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prodcd & "') "
                    qq2 = "select total,discountamount,taxper,qtybilled,qtyfree,purchaserate,discountper,mrp,0 as orgrate from transferindetail where sno in (select transferin.sno from transferin where sdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#) and pno1 IN (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prodcd & "') "
                    qq1 = qq1 & " UNION ALL " & qq2
                Else
                    If usr = 1 Then
                        qq1 = "select total,discountamount,taxper,qtybilled,qtyfree,purchaserate,discountper,mrp,0 as orgrate from Purchasedetail where sno in (select Purchase.sno from Purchase where sdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#) and pno1 IN (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prodcd & "') "
                    Else
                        If usr = 2 Then
                            qq1 = "select total,discountamount,taxper,qtybilled,qtyfree,purchaserate,discountper,mrp,0 as orgrate from transferindetail where sno in (select transferin.sno from transferin where sdate between #" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#) and pno1 IN (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prodcd & "') "
                        End If
                    End If
                End If
                dt1 = pmsFillTable(qq1, asCon)

                Dim ff3 As Double = 0.0
                Dim ff4 As Double = 0.0
                k = 0
                For k = 0 To dt1.Rows.Count - 1
                    ' Several variables hold columns other than their names suggest. qty gets the
                    ' line total, total gets the discount amount, prodcd now holds the tax plan
                    ' name (every pack-filtered query for this pack has already run, and the next
                    ' pack reassigns it), qtyacpt is the billed quantity and qtybilledentry is the
                    ' free quantity.
                    qty = dt1.Rows(k).Item("total")
                    total = dt1.Rows(k).Item("discountamount")
                    taxsurchargeamt1 = 0
                    prodcd = dt1.Rows(k).Item("taxper")
                    qtyacpt = dt1.Rows(k).Item("qtybilled")
                    qtybilledentry = dt1.Rows(k).Item("qtyfree")
                    store = dt1.Rows(k).Item("purchaserate")
                    Discper = dt1.Rows(k).Item("discountper")
                    purchasemrp = dt1.Rows(k).Item("mrp")
                    ' Loads every tax-plan row for the line's tax name, together with its ledger
                    ' party name and GSTTYPE. The orderby sort matters, because later rows build
                    ' on amounts the earlier rows added up, as with the surcharge base and
                    ' cstaxabledis.
                    dt7 = pmsFillTable("select taxplan.*,party.pname as tx, taxplanstructure.GSTTYPE from (taxplan inner join party on  taxplan.account=party.pcode) INNER JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where taxname ='" & Replace(LTrim(RTrim(prodcd)), "'", "''") & "' order by orderby", asCon)
                    orgrate = 0
                    If Not IsDBNull(dt1.Rows(k).Item("orgrate")) Then
                        orgrate = Val(dt1.Rows(k).Item("orgrate"))
                    End If
                    ' The rate used for rate-based tax comes from RG_GetSaleRate, given the zero
                    ' orgrate, the line's purchase rate and the tax plan rows. It replaces the
                    ' purchaserate value read just above.
                    store = RG_GetSaleRate(asCon, orgrate, dt1.Rows(k).Item("purchaserate"), dt7)

                    freetotalrate = 0
                    Dim taxtotal, taxsurcharge, taxonrate, taxonfree, calculateon, afterbefore As Double
                    Dim taxrate As Double

                    taxamt = 0
                    taxrate = 0
                    taxtotal = 0
                    cstaxable = 0
                    taxsurchargeamt3 = 0
                    taxsurchargeamt1 = 0
                    saleamountwfree = 0
                    oldtotal = 0
                    j = 0
                    taxamt = 0
                    taxrate = 0
                    taxtotal = 0
                    cstaxable = 0
                    taxsurchargeamt3 = 0
                    cstaxabledis = 0
                    taxsurchargeamt1 = 0
                    saleamountwfree = 0
                    oldtotal = 0
                    replrate = 0
                    ' Runs through the tax plan rows in order. taxsurchargeamt3 and
                    ' taxsurchargeamt1 add up the tax computed so far on this line, so a later row
                    ' can use it as part of its base. Both are reset to zero for each new line.
                    For j = 0 To Val(dt7.Rows.Count - 1)
                        lessamount = 0.0
                        oldtotal += taxsurchargeamt3
                        taxsurcharge = dt7.Rows(j).Item("taxsur")
                        afterbefore = dt7.Rows(j).Item("afterbefore")
                        taxonrate = dt7.Rows(j).Item("taxonrate")
                        taxonfree = dt7.Rows(j).Item("taxonfree")
                        calculateon = dt7.Rows(j).Item("calculateon")
                        lessamount = dt7.Rows(j).Item("lessperonamt")
                        ' taxonrate picks the base. 1 means rate times quantity, with the discount
                        ' percent turned into the total to deduct. 2 means MRP times quantity. 3
                        ' means MRP with this row's percent taken out. Free quantity joins the
                        ' quantity when taxonfree is nonzero and companystateExempted is False,
                        ' and that local is never set here, so it stays False.
                        If taxonrate = 1 Then
                            If taxonfree = 0 Then
                                saleamountwfree = store * qtyacpt
                                saleamountwofree = store * qtyacpt
                            Else
                                If companystateExempted = False Then
                                    saleamountwfree = store * (qtyacpt + qtybilledentry)
                                    saleamountwofree = store * (qtyacpt + qtybilledentry)
                                Else
                                    saleamountwfree = store * qtyacpt
                                    saleamountwofree = store * qtyacpt
                                End If
                            End If
                            If lessperon > 0 Then
                                total = lessperon
                            Else
                                ' With a rate of 100, quantity 5 and Discper 10, the base is 500
                                ' and total becomes 50.00, to be deducted before a percent is
                                ' applied when afterbefore is 1.
                                total = Format((saleamountwofree * Discper) / 100, "##########0.00")
                            End If
                            If entrytotafrate > 0 Then
                                total = total + entrytotafrate
                            End If
                        Else
                            If taxonrate = 2 Then
                                If taxonfree = 0 Then
                                    saleamountwfree = purchasemrp * qtyacpt
                                Else
                                    If companystateExempted = True Then
                                        saleamountwfree = purchasemrp * qtyacpt
                                    Else
                                        saleamountwfree = purchasemrp * (qtyacpt + qtybilledentry)
                                    End If
                                End If
                                total = 0
                            Else
                                If taxonrate = 3 Then
                                    If taxonfree = 0 Then
                                        ' Takes the row's tax out of MRP. With percent 12, MRP 112
                                        ' and quantity 1, the base is 100/112 × 112 = 100. No
                                        ' discount is deducted for MRP-based bases.
                                        saleamountwfree = (100 / (100 + Val(dt7.Rows(j).Item("percent")))) * purchasemrp * qtyacpt
                                    Else
                                        If companystateExempted = True Then
                                            saleamountwfree = (100 / (100 + Val(dt7.Rows(j).Item("percent")))) * purchasemrp * qtyacpt
                                        Else
                                            saleamountwfree = (100 / (100 + Val(dt7.Rows(j).Item("percent")))) * purchasemrp * (qtyacpt + qtybilledentry)
                                        End If
                                    End If
                                    total = 0
                                End If
                            End If
                        End If
                        ' Unless calculateon is 2, the base also includes all tax from earlier
                        ' rows on this line. If an earlier row added 45 to a base of 500, this row
                        ' is computed on 545.
                        If calculateon = 2 Then
                            saleamountwfree = saleamountwfree
                        Else
                            saleamountwfree = saleamountwfree + taxsurchargeamt3
                        End If
                        ' lessperonamt is a percent taken off the base. A base of 500 with 10
                        ' becomes 450.
                        If lessamount <> 0 Then
                            saleamountwfree = saleamountwfree - ((saleamountwfree * lessamount) / 100)
                        End If
                        If repl <> 0 Then
                            saleamountwfree = saleamountwfree + (repl * qtyacpt)
                        End If
                        If lessfrompro > 0 Then
                            total = total - ((total * lessfrompro) / 100)
                        End If
                        discamt = 0
                        taxable = saleamountwfree
                        cstaxable = taxable
                        ' Rows with a negative percent are skipped. A taxsur 2 row uses an earlier
                        ' amount as its base. With calculateon 2 that is cstaxabledis, set after
                        ' the first row that computes tax. Otherwise it is the running
                        ' taxsurchargeamt1.
                        If Val(dt7.Rows(j).Item("percent")) >= 0 Then
                            If dt7.Rows(j).Item("taxsur") = 2 Then
                                If calculateon = 2 Then
                                    cstaxable = cstaxabledis
                                Else
                                    cstaxable = taxsurchargeamt1
                                End If
                            End If
                            ' With afterbefore 1 the discount comes off before the percent. Base
                            ' 500, total 50 and percent 9 give discamt (500−50)×9/100 = 40.5 and
                            ' taxamt 450. With any other afterbefore the same row gives discamt 45
                            ' and taxamt 500. A taxsur 3 row takes its amount off taxable instead,
                            ' and leaves discamt and taxamt as they were.
                            If dt7.Rows(j).Item("afterbefore") = 1 Then
                                If dt7.Rows(j).Item("taxsur") = 3 Then
                                    taxsurchargeamt2 = taxsurchargeamt1 - taxsurchargeamt2 + (((cstaxable) - (total)) * (dt7.Rows(j).Item("percent")) / 100)
                                    surchargeamt2 += (((cstaxable) - (total)) * (dt7.Rows(j).Item("percent")) / 100)
                                    taxable = taxable - (((cstaxable) - (total)) * (dt7.Rows(j).Item("percent")) / 100)
                                Else
                                    taxsurchargeamt1 = taxsurchargeamt1 - taxsurchargeamt2 + (((cstaxable) - (total)) * (dt7.Rows(j).Item("percent")) / 100)
                                    taxsurchargeamt3 = taxsurchargeamt3 + (((cstaxable) - (total)) * (dt7.Rows(j).Item("percent")) / 100)
                                    discamt = (((cstaxable) - (total)) * (dt7.Rows(j).Item("percent")) / 100)
                                    taxable = taxable + (((cstaxable) - (total)) * (dt7.Rows(j).Item("percent")) / 100)
                                    taxamt = cstaxable - total
                                End If
                            Else
                                If dt7.Rows(j).Item("taxsur") = 3 Then
                                    taxsurchargeamt2 = taxsurchargeamt1 - taxsurchargeamt2 + (((cstaxable) - (total)) * (dt7.Rows(j).Item("percent")) / 100)
                                    surchargeamt2 += (((cstaxable) - (total)) * (dt7.Rows(j).Item("percent")) / 100)
                                    taxable = taxable - (((cstaxable) - (total)) * (dt7.Rows(j).Item("percent")) / 100)
                                Else
                                    taxsurchargeamt1 = taxsurchargeamt1 - taxsurchargeamt2 + ((cstaxable) * (dt7.Rows(j).Item("percent")) / 100)
                                    taxsurchargeamt3 = taxsurchargeamt3 + ((cstaxable) * (dt7.Rows(j).Item("percent")) / 100)
                                    discamt = ((cstaxable) * (dt7.Rows(j).Item("percent")) / 100)
                                    taxable = taxable + ((cstaxable) * (dt7.Rows(j).Item("percent")) / 100)
                                    taxamt = cstaxable
                                End If
                            End If
                            ' cstaxabledis keeps the running tax total from the first row that
                            ' sets it. Later rows on the same line do not move it, so a taxsur 2
                            ' row with calculateon 2 uses that first figure.
                            If cstaxabledis = 0 Then
                                cstaxabledis = taxsurchargeamt3
                            End If
                            If dt7.Rows(j).Item("taxsur") = 1 Then
                                cstaxable = taxable
                            Else
                                If dt7.Rows(j).Item("taxsur") = 3 Then
                                    cstaxable = taxable
                                End If
                            End If
                            k1 = 0
                            loop2 = 1
                            m = 0
                            ' Only a tax row whose ledger party name matches a tax-ledger party in
                            ' dt8 is added up. loop2 counts up alongside m, so each ledger's
                            ' per-ledger array slot lines up with its place in dt8.
                            For m = 0 To dt8.Rows.Count - 1
                                If dt7.Rows(j).Item("tx") = dt8.Rows(m).Item("pname") Then
                                    ' Val of an empty GSTTYPE is also 0, so the extra empty-string
                                    ' test keeps blank types out of the type 0 column. Each amount
                                    ' is rounded to two decimals through Format before it is
                                    ' added. Type 0 goes to dmt and cscess, 1 to pmt and LSTSALE,
                                    ' 2 to amt and CSTSALE, and 4 to gmt and totalcst1. Any other
                                    ' type adds to no column.
                                    If Val(dt7.Rows(j).Item("GSTTYPE").ToString) = 0 And dt7.Rows(j).Item("GSTTYPE").ToString <> "" Then
                                        dmt = dmt + CDbl(Format(Val(discamt), "########0.00"))
                                        cscess = cscess + CDbl(Format(Val(discamt), "########0.00"))
                                    Else
                                        If Val(dt7.Rows(j).Item("GSTTYPE").ToString) = 1 Then
                                            pmt = pmt + CDbl(Format(Val(discamt), "########0.00"))
                                            LSTSALE = LSTSALE + CDbl(Format(Val(discamt), "########0.00"))
                                        Else
                                            If Val(dt7.Rows(j).Item("GSTTYPE").ToString) = 2 Then
                                                amt = amt + CDbl(Format(Val(discamt), "########0.00"))
                                                CSTSALE = CSTSALE + CDbl(Format(Val(discamt), "########0.00"))
                                            Else
                                                If Val(dt7.Rows(j).Item("GSTTYPE").ToString) = 4 Then
                                                    gmt = gmt + CDbl(Format(Val(discamt), "########0.00"))
                                                    totalcst1 = totalcst1 + CDbl(Format(Val(discamt), "########0.00"))
                                                End If
                                            End If
                                        End If
                                    End If

                                    ' taxamt, the base the percent was applied to, is added to
                                    ' vatvatcess for every matched row except GSTTYPE 0
                                    ' (non-blank) and 4. A line with two such rows adds its base
                                    ' twice.
                                    cstvat_total(loop2) = Val(cstvat_total(loop2)) + CDbl(Format(Val(discamt), "########0.00"))
                                    If Val(dt7.Rows(j).Item("GSTTYPE").ToString) = 0 And dt7.Rows(j).Item("GSTTYPE").ToString <> "" Then
                                        vatvatcess = vatvatcess + 0
                                    Else
                                        If Val(dt7.Rows(j).Item("GSTTYPE").ToString) = 2 Then
                                            vatvatcess = vatvatcess + Val(taxamt)
                                        Else
                                            If Val(dt7.Rows(j).Item("GSTTYPE").ToString) = 4 Then
                                                vatvatcess = vatvatcess + 0
                                            Else
                                                vatvatcess = vatvatcess + Val(taxamt)
                                            End If
                                        End If
                                    End If

                                    cst_total(loop2) = Val(cst_total(loop2)) + CDbl(Format(Val(taxamt), "########0.00"))
                                    ' The per-ledger arrays also collect the line's total minus
                                    ' its discount amount, taken straight from the line and not
                                    ' from the computed base.
                                    lsttxble2(loop2) = Val(lsttxble2(loop2)) + (dt1.Rows(k).Item("total") - dt1.Rows(k).Item("discountamount"))
                                    cst_rs(loop2) = Val(cst_rs(loop2)) + CDbl(Format(Val(discamt), "########0.00"))
                                    lsttax(loop2) = Val(lsttax(loop2)) + CDbl(Format(Val(taxamt), "########0.00"))
                                    subcst(loop2) = Val(subcst(loop2)) + (dt1.Rows(k).Item("total") - dt1.Rows(k).Item("discountamount"))
                                End If
                                loop2 = loop2 + 1
                            Next
                        End If

                    Next

                Next
                k1 = j1rate
                j1 = 1
                m = j1
                ' Columns are filled from the per-pack totals: 6 from type 1, 7 from type 2, 8
                ' from type 0, 9 from type 4, and 5 from the taxable value in vatvatcess. Column 4
                ' is their sum with one decimal. For example 450 + 20.25 + 20.25 gives 490.5.
                dr(7) = Format(Val(amt), "########0.00")
                dr(8) = Format(Val(dmt), "########0.00")
                dr(9) = Format(Val(gmt), "########0.00")
                dr(6) = Format(Val(pmt), "########0.00")
                dr(5) = Format(Val(vatvatcess), "########0.00")
                tlttotal = tlttotal + Val(vatvatcess)
                dr(4) = Format(Val(vatvatcess) + Val(amt) + Val(dmt) + Val(pmt) + Val(gmt), "########0.0")
                ertotal = ertotal + Val(vatvatcess) + Val(amt) + Val(dmt) + Val(pmt) + Val(gmt)
                allyamt = vatvatcess + allyamt
                allynamt = allynamt + er
                ' vatvatcess is cleared here, after the row is built, because the per-pack reset
                ' at the top of the loop does not include it.
                vatvatcess = 0
                er = 0
                dtMain.Rows.Add(dr)
                iii = iii + 1
            End If
        Next
        Dim asad As Integer = 0
        ' Counts the distinct values in the "Summary For HSN(12)" column of dtMain, taken over the
        ' rows it held before this call and the rows just added.
        Dim prd As DataTable = dtMain.DefaultView.ToTable(True, "Summary For HSN(12)")

        asad = prd.Rows.Count
        ' The second row of dtMain is overwritten with that distinct count less 3 and with the
        ' grand totals gathered across all packs. If dtMain has fewer than two rows, these
        ' assignments fail and the error handling skips them.
        dtMain.Rows(1).Item(0) = asad - 3
        dtMain.Rows(1).Item(4) = Format(ertotal, "#######0.00")
        dtMain.Rows(1).Item(5) = Format(tlttotal, "#######0.00")
        dtMain.Rows(1).Item(6) = Format(LSTSALE, "#######0.00")
        dtMain.Rows(1).Item(7) = Format(CSTSALE, "#######0.00")
        dtMain.Rows(1).Item(8) = Format(cscess, "#######0.00")
        dtMain.Rows(1).Item(9) = Format(totalcst1, "#######0.00")

    End Sub

End Module
