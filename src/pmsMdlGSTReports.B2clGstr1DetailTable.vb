' Builds the B2CL detail table of a GST report from invoices that pass three tests: the party has
' a blank or null bstno, the party's state code differs from the company's, and the gross exceeds
' a threshold read from parameter2. For the "PMS" project it reads sale, sale line and tax-account
' data, and it builds the tax columns at run time from the tax accounts in taxplan and
' taxplanstructure. Every other project reads chalan records instead. The result is stored in the
' shared gsthsn data set as "B2CL DETAIL", replacing any earlier copy. When pflag is set, the rows
' are also copied into dtMain, and dtMain's second row gets the invoice count and the value,
' taxable and cess totals.
Partial Module pmsMdlGSTReports
    Private Sub MR_B2CLGSTREPORT(ByVal dtMain As DataTable, ByVal FromDate As Date, ByVal ToDate As Date, ByVal asCon As OleDb.OleDbConnection, Optional ByVal useCusParty As Boolean = True, Optional ByVal ExNilAll As Boolean = False, Optional ByVal ExNilHsn As Boolean = False, Optional ByVal ExAll As Boolean = False, Optional ByVal ExHsn As Boolean = False, Optional ByVal NilAll As Boolean = False, Optional ByVal NilHsn As Boolean = False, Optional ByVal NonGstAll As Boolean = False, Optional ByVal NonGstHsn As Boolean = False, Optional ByVal NonOpt As Boolean = False, Optional ByVal pflag As Boolean = False, Optional ByVal prjnm As String = "PMS")
        ' A failing step, such as a failed query or a missing row, ends the method with its
        ' message.
        On Error GoTo DataFailed
        Dim dtstk As New DataTable
        Dim dsty As New DataTable
        Dim dtty As New DataTable
        Dim dRow As DataRow
        Dim myrows() As DataRow
        Dim UnregGSTValue As Double
        Dim i, j, k, n, c1, c2 As Integer
        Dim strsql, structname, qry As String
        Dim qry1, qry2 As String
        Dim qry3, qrygst, qrysgst, qryigst, qrycess As String
        Dim flds, slds, tlds, sldsName, strQ, orderby, accName, orderby2, acName As String
        Dim acccd, accnm, qryon, qryonper, strsale, ssql, strsaleRemark As String
        Dim num As Long
        Dim rate1, rate, rate2, rate3, prdper, rateN As String
        Dim dt1, dt2, dt3 As String
        Dim dtmain2200 As DataTable
        Dim qrysplit As String
        Dim D2200 As Double = 0
        Dim D2200N As Double = 0
        Dim d2210 As Double = 0
        Dim D2220 As Double = 0
        Dim D2221 As Double = 0
        Dim D2222 As Double = 0
        Dim d2230 As Double = 0
        Dim d2240 As Double = 0
        Dim ds As DataSet
        Dim dta As DataTable
        Dim dta1 As DataTable
        Dim mrsPur As DataTable
        Dim dtparty As DataTable
        Dim dtcom As DataTable
        Dim dtplanstr As DataTable
        Dim dttaxplan As DataTable
        Dim dtpar As DataTable
        Dim TypeQ As String
        dttaxplan = pmsFillTable("Select * from taxplan", asCon)
        Dim mrsref As DataTable
        Dim Pnametemp As String
        Dim partycd As Long
        Dim dtline4rate As DataTable
        Dim sqrytaxwpercent As String
        Dim sqrytaxper As String
        Dim qrycuspur As String
        Dim StatewisePur As String
        Dim qrymrs As String
        Dim acval As String
        Dim poarr() As DataRow
        Dim dtl4accname As DataTable
        Dim drl4accname() As DataRow
        Dim sLine4SameRate As String
        Dim cnt As Integer
        Dim GTotal As Double
        Dim qrysplitname, qrysplitval As String
        Dim sqrysplitname As String
        Dim sqrysplitval As String
        Dim sqrysumamtcess As String
        Dim qrycolnameL1, qrycolnameL2, qrycolnameL3 As String
        Dim qrycolnameL4 As String
        Dim qrycolsuml1 As String
        Dim qrycolsuml2 As String
        Dim qrycolsuml3 As String
        Dim qrysumamtcess As String
        Dim qrycolsuml4 As String
        Dim sumgrandtotal As String
        Dim sumcolname As String
        Dim roundoff As String
        Dim roundoffcol As String
        Dim roundoffsum As String
        Dim qrygrandsum As String
        Dim qrygrandsumname As String
        Dim qrystraight As String
        Dim ssql1 As String
        Dim qrycesssum As String
        Dim qryleaftax As Double
        Dim qrymulti As String
        Dim qryadvtax As Double
        Dim leafrs1 As DataTable
        Dim leafrs2 As DataTable
        Dim leaf1 As Double
        Dim leaf2 As Double
        Dim taxmlti As Double
        Dim taxplanper As DataRow()
        Dim leafrs3 As DataTable
        Dim chklessonamt As String
        Dim cntleaf As Double


        ds = New DataSet
        qrystraight = ""
        qrymrs = ""
        qrymulti = ""
        sLine4SameRate = ""
        cnt = 0
        Dim mrsl4 As DataTable

        ' Only the first Company row is read below, for the company's state code. If Company has
        ' no rows, that read fails and control goes to the handler.
        dtpar = pmsFillTable("select * from taxplanstructure", asCon)
        dta = pmsFillTable("select * from Party", asCon)
        dtcom = pmsFillTable("select * from Company", asCon)
        Dim mformula As String
        mrsPur = New DataTable
        mformula = ""
        ' The date range actually used comes from P_Dt1 and P_Dt2. The FromDate and ToDate values
        ' passed in are replaced here, and these are the dates written into both branches'
        ' queries.
        FromDate = P_Dt1
        ToDate = P_Dt2
        i = 1
        structname = ""
        orderby = ""
        cntleaf = 0
        k = 0
        c1 = 0
        c2 = 0
        qrycolnameL1 = ""
        qrycolnameL2 = ""
        qrycolnameL3 = ""
        qrycolnameL4 = ""
        qrysplitval = ""
        qrysplitname = ""

        If UCase(prjnm) = "PMS" Or UCase(prjnm) = "JMS" Or UCase(prjnm) = "TRA" Then
            i = 1
        ElseIf UCase(prjnm) = "HMS" Then
            k = 7
        End If


        Dim dtpro As New DataTable
        qry1 = "" : qry2 = "" : qryon = "" : qryonper = ""

        Dim dtstk1 As New DataTable

        qry1 = "" : qry2 = "" : qryon = "" : qryonper = ""

        qry1 = ""
        qry2 = ""
        qryon = ""
        qryonper = ""

        Dim sAllExceptHsn As String
        sAllExceptHsn = ""


        qry3 = "" : qrygst = "" : qrysgst = "" : qryigst = "" : qrycess = ""

        ' Each flag that is set replaces sAllExceptHsn, so the last set flag in this order wins.
        ' With ExAll and NilAll both True, only category 2 is added. NonOpt, checked last, clears
        ' it. The text is spliced into the sale query's product category test as extra OR terms,
        ' next to categories 0, 1 and null, which are always included.
        If ExNilAll = True Then
            sAllExceptHsn = " or product.gstProdCategory=3 or product.gstProdCategory=2 "
        End If
        If ExNilHsn = True Then
            sAllExceptHsn = "" : qry1 = "" : qry2 = "" : qry3 = "" : qrygst = "" : qrysgst = "" : qryigst = "" : qrycess = ""
            sAllExceptHsn = " or product.gstProdCategory=3 or product.gstProdCategory=2 "
        End If
        If ExAll = True Then
            sAllExceptHsn = " or product.gstProdCategory=3 "
        End If
        If ExHsn = True Then
            sAllExceptHsn = "" : qry1 = "" : qry2 = "" : qry3 = "" : qrygst = "" : qrysgst = "" : qryigst = "" : qrycess = ""
            sAllExceptHsn = " or product.gstProdCategory=3 "
        End If
        If NilAll = True Then
            sAllExceptHsn = " or product.gstProdCategory=2 "
        End If
        If NilHsn = True Then
            sAllExceptHsn = "" : qry1 = "" : qry2 = "" : qry3 = "" : qrygst = "" : qrysgst = "" : qryigst = "" : qrycess = ""
            sAllExceptHsn = " or product.gstProdCategory=2 "
        End If
        If NonGstAll = True Then
            sAllExceptHsn = " or product.gstProdCategory=4 "
        End If
        If NonGstHsn = True Then
            sAllExceptHsn = "" : qry1 = "" : qry2 = "" : qry3 = "" : qrygst = "" : qrysgst = "" : qryigst = "" : qrycess = ""
            sAllExceptHsn = " or product.gstProdCategory=4 "
        End If
        If NonOpt = True Then
            sAllExceptHsn = "" : qry1 = "" : qry2 = "" : qry3 = "" : qrygst = "" : qrysgst = "" : qryigst = "" : qrycess = ""
        End If

        flds = "" : slds = "" : tlds = "" : sldsName = "" : strQ = ""
        orderby = "" : accName = "" : orderby2 = "" : acName = ""
        acccd = "" : accnm = "" : qryon = "" : qryonper = "" : strsale = "" : ssql = "" : strsaleRemark = ""
        num = 0
        rate1 = "" : rate = "" : rate2 = "" : rate3 = "" : prdper = "" : rateN = ""
        dt1 = "" : dt2 = "" : dt3 = ""
        qrysplit = ""
        qrysplitval = ""
        qrysumamtcess = ""

        qrycolnameL1 = ""
        qrycolnameL2 = ""
        qrycolnameL3 = ""
        qrycolnameL4 = ""


        qrycolsuml1 = ""
        qrycolsuml2 = ""
        qrycolsuml3 = ""
        qrycolsuml4 = ""

        sumgrandtotal = ""
        sumcolname = ""
        roundoff = ""
        roundoffcol = ""
        roundoffsum = ""
        qrygrandsum = ""
        qrygrandsumname = ""


        qryleaftax = 0
        qrymulti = ""
        qryadvtax = 0

        chklessonamt = ""


        Dim SRate As String
        Dim CSTRate As String
        Dim qryHalfTaxS As String
        Dim qryHalfTaxC As String

        Dim UnregGSTValueGrossWise As Double

        Dim dtUse As DataTable

        ' FieldName1 is matched case-insensitively. Val turns a blank or non-numeric FieldValue1
        ' into 0, so that case, a value of zero or less, and a missing row all fall back to
        ' 250000. Invoices qualify only when their gross or rtotal is strictly greater than this
        ' value.
        dtUse = pmsFillTable("Select FieldValue1 as ugross from parameter2 where ucase(FieldName1)='GSTUNREGINVOICEVALUE'", asCon)
        If dtUse.Rows.Count > 0 Then
            If Val(dtUse.Rows(0).Item("ugross")) > 0 Then
                UnregGSTValueGrossWise = dtUse.Rows(0).Item("ugross")
                dtUse.Dispose()
            Else
                UnregGSTValueGrossWise = 250000
            End If

        Else
            UnregGSTValueGrossWise = 250000
        End If

        qrystraight = ""


        ' This test is case-sensitive, unlike the UCase tests above, so only the exact text "PMS"
        ' takes the sale-based branch.
        If prjnm = ("PMS") Then ' for taxplan new

            ' These are the default aliases for the four tax sums. A taxplanstructure row of the
            ' matching gsttype replaces them below. L1 goes with gsttype 2, L2 with 0, L3 with 1
            ' and L4 with 4.
            qrycolnameL1 = "[CGST]"
            qrycolnameL2 = "[SGST]"
            qrycolnameL3 = "[IGST]"
            qrycolnameL4 = "[CESS]"


            Dim mrstax As DataTable

            Dim taxpl As DataTable
            Dim taxlsgst As Long
            Dim taxlcgst As Long
            Dim crate As String
            Dim tname As String
            Dim prsql As String
            Dim taxsrate As String
            Dim taxcrate As String
            Dim rateT As String
            taxlsgst = 0
            taxlcgst = 0


            ' This lists every accounttype-20 party with each taxplan percent and structure
            ' gsttype. Through the left joins, a party with no plan or structure still appears,
            ' with null percent and gsttype. Ordering by pcode keeps a party's rows next to each
            ' other.
            strsql = "select pname,pcode,percent,gsttype from(select distinct party.pname,party.pcode,taxplan.percent,taxplanstructure.StructureName,taxplanstructure.gsttype from ( party left join taxplan on party.pcode=taxplan.account) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where accounttype=20) order by pcode,percent"

            taxpl = pmsFillTable(strsql, asCon)
            If taxpl.Rows.Count > 0 Then

                ' taxlsgst counts gsttype-2 rows with a positive percent, and taxlcgst counts
                ' gsttype-0 rows with one. The on-amount test below reads these two counts.
                taxplanper = taxpl.Select("gsttype=2 and percent>0")
                taxlsgst = taxplanper.Length
                taxplanper = taxpl.Select("gsttype=0 and percent>0")
                taxlcgst = taxplanper.Length

                For j = 0 To taxpl.Rows.Count - 1
                    ' A row that MR_SameLedgerAsRowBefore reports on is skipped entirely, so it
                    ' adds no term to any sum below.
                    If MR_SameLedgerAsRowBefore(taxpl, j) Then Continue For

                    tname = taxpl.Rows(j).Item("pname").ToString

                    ' The column name pairs the party code with the party name, with dots turned
                    ' to "@" and spaces dropped. For example, pcode 12 and name "Out. GST 9" give
                    ' [12_Out@GST9] and [12_ON_AMT_Out@GST9]. The sale query expects columns of
                    ' these names among its joined tables.
                    tname = tname.Replace(".", "@").Replace(" ", "")
                    partycd = Val(taxpl.Rows(j).Item("pcode").ToString)
                    If Not IsDBNull(taxpl.Rows(j).Item("gsttype")) Then
                        If taxpl.Rows(j).Item("gsttype") = 0 Then
                            ' Each account adds a null-safe SUM of its tax column to the bucket
                            ' for its gsttype. Accounts with a null gsttype, or a gsttype other
                            ' than 0, 1, 2 or 4, join no bucket.
                            If sqrysplitname = "" Then
                                sqrysplitname = "iif(SUM([" & partycd & "_" & tname & "]) is null,0,SUM([" & partycd & "_" & tname & "]))"
                            Else
                                sqrysplitname = sqrysplitname & "+iif(SUM([" & partycd & "_" & tname & "]) is null,0,SUM([" & partycd & "_" & tname & "]))"
                            End If
                        End If
                        If taxpl.Rows(j).Item("gsttype") = 2 Then
                            If sqrysplitval = "" Then
                                sqrysplitval = "iif(SUM([" & partycd & "_" & tname & "]) is null,0,SUM([" & partycd & "_" & tname & "]))"
                            Else
                                sqrysplitval = sqrysplitval & "+iif(SUM([" & partycd & "_" & tname & "]) is null,0,SUM([" & partycd & "_" & tname & "]))"
                            End If
                        End If
                        If taxpl.Rows(j).Item("gsttype") = 1 Then
                            If sqrysumamtcess = "" Then
                                sqrysumamtcess = "iif(SUM([" & partycd & "_" & tname & "]) is null,0,SUM([" & partycd & "_" & tname & "]))"
                            Else
                                sqrysumamtcess = sqrysumamtcess & "+iif(SUM([" & partycd & "_" & tname & "]) is null,0,SUM([" & partycd & "_" & tname & "]))"
                            End If
                        End If
                        If taxpl.Rows(j).Item("gsttype") = 4 Then
                            If qrycesssum = "" Then
                                qrycesssum = "iif(SUM([" & partycd & "_" & tname & "]) is null,0,SUM([" & partycd & "_" & tname & "]))"
                            Else
                                qrycesssum = qrycesssum & "+iif(SUM([" & partycd & "_" & tname & "]) is null,0,SUM([" & partycd & "_" & tname & "]))"
                            End If
                        End If
                    End If

                    ' This alias holds the summed on-amount, read back below as the taxable value.
                    qrystraight = "[ON AMT(T)]" 'Linetaxamount

                    ' While qryon is still empty, each row restarts qryonper and may start qryon.
                    ' So qryon's first term comes from the first row that passes the test, and
                    ' later rows append with "+".
                    If qryon = "" Then

                        qryonper = "iif(SUM([" & partycd & "_" & tname & "])is null,0,SUM([" & partycd & "_" & tname & "]))"


                        If Not IsDBNull(taxpl.Rows(j).Item("gsttype")) Then
                            ' This reads as gsttype 2, or gsttype 1, or (gsttype 0, no gsttype-2
                            ' account with a rate and at least one gsttype-0 account with a rate).
                            If taxpl.Rows(j).Item("gsttype") = 2 Or taxpl.Rows(j).Item("gsttype") = 1 Or (taxpl.Rows(j).Item("gsttype") = 0 And taxlsgst = 0 And taxlcgst >= 1) Then 'IGST
                                qryon = "iif(SUM([" & partycd & "_ON_AMT_" & tname & "]) is null,0,SUM([" & partycd & "_ON_AMT_" & tname & "]))"
                            Else
                                ' A gsttype-0 account that fails the test above still adds its
                                ' on-amount when its percent is 0. Val treats a null percent as 0.
                                If Val(taxpl.Rows(j).Item("gsttype").ToString) = 0 And Val(taxpl.Rows(j).Item("percent").ToString) = 0 Then
                                    qryon = "iif(SUM([" & partycd & "_ON_AMT_" & tname & "]) is null,0,SUM([" & partycd & "_ON_AMT_" & tname & "]))"
                                End If
                            End If
                        Else
                            ' An account with a null gsttype always adds its on-amount term.
                            qryon = "iif(SUM([" & partycd & "_ON_AMT_" & tname & "]) is null,0,SUM([" & partycd & "_ON_AMT_" & tname & "]))"
                        End If
                    Else
                        qryonper = qryonper & "+iif(SUM([" & partycd & "_" & tname & "])is null,0,SUM([" & partycd & "_" & tname & "]))"

                        If Not IsDBNull(taxpl.Rows(j).Item("gsttype")) Then
                            If taxpl.Rows(j).Item("gsttype") = 2 Or taxpl.Rows(j).Item("gsttype") = 1 Or (taxpl.Rows(j).Item("gsttype") = 0 And taxlsgst = 0 And taxlcgst >= 1) Then 'IGST
                                qryon = qryon & "+iif(SUM([" & partycd & "_ON_AMT_" & tname & "]) is null,0,SUM([" & partycd & "_ON_AMT_" & tname & "]))"
                            Else
                                If Val(taxpl.Rows(j).Item("gsttype").ToString) = 0 And Val(taxpl.Rows(j).Item("percent").ToString) = 0 Then
                                    qryon = qryon & "+iif(SUM([" & partycd & "_ON_AMT_" & tname & "]) is null,0,SUM([" & partycd & "_ON_AMT_" & tname & "]))"
                                End If
                            End If
                        Else
                            qryon = qryon & "+iif(SUM([" & partycd & "_ON_AMT_" & tname & "]) is null,0,SUM([" & partycd & "_ON_AMT_" & tname & "]))"
                        End If
                    End If
                Next
                ' Each structure of gsttype 0, 1 or 2 gives its name as the alias of the matching
                ' bucket, and gsttype 4 gives its name in brackets. When several structures share
                ' a gsttype, the last one read wins.
                strsql = "select distinct taxplanstructure.StructureName,taxplanstructure.gsttype from taxplanstructure"

                taxpl = pmsFillTable(strsql, asCon)
                If taxpl.Rows.Count > 0 Then
                    For j = 0 To taxpl.Rows.Count - 1
                        If Not IsDBNull(taxpl.Rows(j).Item("gsttype")) Then
                            If taxpl.Rows(j).Item("gsttype") = 0 Then
                                qrycolnameL2 = taxpl.Rows(j).Item("StructureName").ToString
                            End If
                            If taxpl.Rows(j).Item("gsttype") = 2 Then
                                qrycolnameL1 = taxpl.Rows(j).Item("StructureName").ToString
                            End If
                            If taxpl.Rows(j).Item("gsttype") = 1 Then
                                qrycolnameL3 = taxpl.Rows(j).Item("StructureName").ToString
                            End If
                            If taxpl.Rows(j).Item("gsttype") = 4 Then
                                qrycolnameL4 = "[" & taxpl.Rows(j).Item("StructureName").ToString & "]"
                            End If
                        End If
                    Next
                End If


                ' An empty bucket becomes a constant 0 column, and its outer sum is then the
                ' literal 0 instead of a SUM over the alias.
                If sqrysplitval = "" Then
                    sqrysplitval = "0 AS " & qrycolnameL1
                    qrycolsuml1 = 0
                Else
                    sqrysplitval = "(" & sqrysplitval & ")" & " AS " & qrycolnameL1
                    qrycolsuml1 = "SUM(" & qrycolnameL1 & ")"
                End If

                If sqrysplitname = "" Then
                    sqrysplitname = "0 AS " & qrycolnameL2
                    qrycolsuml2 = 0
                Else
                    sqrysplitname = "(" & sqrysplitname & ")" & " AS " & qrycolnameL2
                    qrycolsuml2 = "SUM(" & qrycolnameL2 & ")"
                End If

                If sqrysumamtcess = "" Then
                    sqrysumamtcess = "0 AS " & qrycolnameL3
                    qrycolsuml3 = 0
                Else
                    sqrysumamtcess = "(" & sqrysumamtcess & ")" & " AS " & qrycolnameL3
                    qrycolsuml3 = "SUM(" & qrycolnameL3 & ")"
                End If

                If qrycesssum = "" Then 'for cess amount
                    qrycesssum = "0 AS " & qrycolnameL4
                    qrycolsuml4 = 0
                Else
                    qrycesssum = "(" & qrycesssum & ")" & " AS " & qrycolnameL4
                    qrycolsuml4 = "SUM(" & qrycolnameL4 & ")"
                End If

                ' This wraps the on-amount terms as one aliased column in the inner select. The
                ' outer select sums that alias per invoice and rate.
                qryon = "(" & qryon & ")" & " AS " & qrystraight
                qrygrandsum = "SUM(" & qrystraight & ")"
            End If
            ' The inner query, mrsql3, yields one row per sale line in the date range. Sale_TaxAc
            ' is matched to saledetail on invoice, product, batch and position, with a null
            ' position read as 0 on both sides. It keeps only lines with positive quantity from
            ' qualifying parties. The company state code has its quotes doubled before it is
            ' spliced in, and dates are written as #MM/dd/yyyy# literals.
            strsale = ""

            ' mrsql4 gives, for each taxname with applicablefor=1, the first LessPerOnAmt and the
            ' sum of its gsttype 0, 1 and 2 percents. Cess accounts add 0 to that sum, so CGST 9
            ' plus SGST 9 give a Rate of 18. Rows whose rate sums to 0 are dropped. Grouping gives
            ' one row per invoice and rate. A LessPerOnAmt of 35 shows an applicable percentage of
            ' 65.
            strsale = "Select invno as [Invoice Number],Format(invdate,'dd-MMM-yy') as [Invoice date], gross as [Invoice Value],STATECODE & ' - ' & StateName as [Place Of Supply],iif(val(lponamt)>0,(100-lponamt),'') as [Applicable % of Tax Rate],mrsql4.taxwprcnt as [Rate], " & qrygrandsum & " as [Taxable Value], " & qrycolsuml4 & " as [Cess Amount],'' as [E-Commerce GSTIN] " &
                            "from(  Select distinct 'S' as doctype,sale.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, sale.gross," &
                                                  "product.pno1 as ProductCode, " &
                           " product.pname as ProductName, " &
                           " SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos,product.gstProdCategory," &
                           " saledetail.batchno, " &
                           " saledetail.quantity," & qryon & "," & qrycesssum &
                           " from (((( (Select * from sale WHERE sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# ) as sale" &
                             " left join Sale_TaxAc on sale.invno=Sale_TaxAc.invno )left join party on sale.pcode=party.pcode)left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) " &
                             " left JOIN SALEDETAIL ON (SALE_TAXaC.INVNO=SALEDETAIL.INVNO AND SALE_TAXaC.PNO1=SALEDETAIL.PNO1 AND SALE_TAXaC.BATCHNO=SALEDETAIL.BATCHNO and iif(sale_taxac.prodpos is null,0,sale_taxac.prodpos)=iif(saledetail.productpos is null,0,saledetail.productpos))) " &
                             " left join product on Saledetail.pno1=product.pno1" &
                           " where (party.bstno IS NULL OR  trim(party.bstno) = '') and Party.STATECODE <> '" & Replace(dtcom.Rows(0).Item("STATECODE").ToString, "'", "''") & "' and sale.gross > " & UnregGSTValueGrossWise & "  and (product.gstProdCategory=1 or product.gstProdCategory=0  " & sAllExceptHsn & " " & qry1 & " " & qry2 & "  or product.gstProdCategory is null )" & "" &
                           " AND saledetail.quantity > 0 " &
                           " group by SALE.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, sale.gross,product.pno1, " &
                           " Product.pname ,SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos,product.gstProdCategory, saledetail.batchno, " &
                           " saledetail.quantity ,  saledetail.freequantity , saledetail.repqty, saledetail.tax , saledetail.discountrs, saledetail.DisForNet ) as mrsql3 " &
                           " left join (select taxname,first(LessPerOnAmt) as lponamt, sum(txpercnt) as taxwprcnt from ( " &
                                        " select distinct  taxplan.taxname,taxplan.LessPerOnAmt,taxplan.orderby,iif((taxplanstructure.GSTTYPE=0 or taxplanstructure.GSTTYPE=1 or taxplanstructure.GSTTYPE=2),taxplan.percent,0) as txpercnt  ,party.pname as tx, " &
                                        " taxplanstructure.GSTTYPE from ( " &
                                        " taxplan inner join party on taxplan.account=party.pcode) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby) " &
                                        " group by taxname) as mrsql4 on mrsql3.taxper=mrsql4.taxname" &
                                        " WHERE mrsql4.taxwprcnt <> 0" &
                                        " group by invdate,invno, STATECODE,  StateName, gross,lponamt,mrsql4.taxwprcnt,seriesname,csno" &
                                        " order by invdate,seriesname,csno,mrsql4.taxwprcnt"
        Else
            strsale = "" 'for others

            Dim strDC As String

            ' This covers chalans of ctype B or P, with the party taken from ccode. rtotal serves
            ' as the invoice value, and TAXPER, GTotal and ETaxAmount become the rate, taxable
            ' value and cess.
            ssql = " Select distinct 'S' as doctype,Chalan.cno as invno,Chalan.seriesname,0 as csno , Chalan.cdate as invdate, Party.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,party.SEZTYPE,  StateMaster.StateName, chalan.rtotal as gross, chalan.TAXPER , chalan.Pks as quantity,chalan.GTotal,chalan.ETaxAmount " &
                   " from (((Chalan left join Chalandetail on Chalan.cno=Chalandetail.cno)left join party on Chalan.ccode=Party.pcode)left join itemgoods on chalandetail.desc=itemgoods.name)left join statemaster on party.statecode=statemaster.statecode where " &
                    "chalan.ctype in('B','P') and (party.bstno IS NULL OR  party.bstno = '') and Party.STATECODE <> '" & Replace(dtcom.Rows(0).Item("STATECODE").ToString, "'", "''") & "' and Chalan.rtotal > " & UnregGSTValueGrossWise & " and " &
                    " Chalan.cdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  "

            ' This has the same columns and filters as ssql, but for ctype T, with the party taken
            ' from cecode.
            strDC = "Select distinct 'S' as doctype,Chalan.cno as invno,Chalan.seriesname,0 as csno , Chalan.cdate as invdate, Party.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,party.SEZTYPE,  StateMaster.StateName, chalan.rtotal as gross, chalan.TAXPER , chalan.Pks as quantity,chalan.GTotal,chalan.ETaxAmount " &
                   " from (((Chalan left join Chalandetail on Chalan.cno=Chalandetail.cno)left join party on Chalan.cecode=Party.pcode)left join itemgoods on chalandetail.desc=itemgoods.name)left join statemaster on party.statecode=statemaster.statecode where " &
                    "chalan.ctype in('T') and (party.bstno IS NULL OR  party.bstno = '') and Party.STATECODE <> '" & Replace(dtcom.Rows(0).Item("STATECODE").ToString, "'", "''") & "' and Chalan.rtotal > " & UnregGSTValueGrossWise & " and Chalan.cdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  "

            ' The two chalan selects are joined with UNION ALL, and DISTINCT then folds duplicates
            ' that come from one row per Chalandetail line. The trailing invdate column is there
            ' for the ORDER BY.
            strsale = "Select distinct invno as [Invoice Number],Format(invdate,'dd-MMM-yy') as [Invoice date], gross as [Invoice Value],STATECODE & ' - ' & StateName as [Place Of Supply],'' as [Applicable % of Tax Rate],Taxper as [Rate], " &
                 " GTotal as [Taxable Value], ETaxAmount as [Cess Amount],'' as [E-Commerce GSTIN],invdate" &
                 " from( " & ssql & vbCr & " union all " & vbCr & strDC & ") order by invdate,invno,Taxper"

        End If

        ' dtty is cleared and replaced, so each call starts from a fresh table filled only by the
        ' query.
        dtty.Clear()
        dtty.Columns.Clear()
        dtty.Dispose()
        dtty = New DataTable
        dtty = pmsFillTable(strsale, asCon)
        ' Only non-"PMS" projects reach this point with the chalan query. For TMS, dropping the
        ' last column removes the trailing invdate and leaves the nine report columns. Other
        ' non-PMS projects keep it.
        If prjnm = "TMS" Then
            dtty.Columns.RemoveAt(dtty.Columns.Count - 1)

        End If
        ' Null strings become empty text and null doubles become 0, so later Val and Compute calls
        ' see values. Columns of any other type keep their nulls.
        For Each dr As DataRow In dtty.Rows
            For Each dc As DataColumn In dtty.Columns
                If dc.DataType Is GetType(String) AndAlso IsDBNull(dr(dc)) Then
                    dr(dc) = String.Empty
                ElseIf dc.DataType Is GetType(Double) AndAlso IsDBNull(dr(dc)) Then
                    dr(dc) = 0
                End If
            Next
        Next


        ' This name is the key read back below. gsthsn must already be set; a table of this name
        ' from an earlier run is replaced, since DataSet table names are unique.
        dtty.TableName = "B2CL DETAIL"
        If gsthsn.Tables.Contains("B2CL DETAIL") Then gsthsn.Tables.Remove("B2CL DETAIL")
        gsthsn.Tables.Add(dtty)
        ' dtMain must already hold at least two rows and at least as many columns as dtty, since
        ' columns are copied by position. One blank row is added before the detail rows.
        If pflag = True Then
            dRow = dtMain.NewRow
            dtMain.Rows.Add(dRow)
            dtty.Dispose()
            dtty = New DataTable
            If gsthsn.Tables.Contains("B2CL DETAIL") Then
                dtty = gsthsn.Tables("B2CL DETAIL")
                For i = 0 To dtty.Rows.Count - 1
                    dRow = dtMain.NewRow
                    dtMain.Rows.Add(dRow)
                    For j = 0 To dtty.Columns.Count - 1
                        ' Detail row i goes to Rows(i + 3). With two rows in dtMain on entry, the
                        ' blank row above and the first row added here make Rows(3) exist for i =
                        ' 0. One new row is added per detail row.
                        dtMain.Rows(i + 3).Item(j) = dtty.Rows(i).Item(j)
                        ' Columns 2, 6 and 7 are Invoice Value, Taxable Value and Cess Amount.
                        ' They are rewritten as text with two decimals and no grouping, so 1234.5
                        ' becomes "1234.50".
                        If j = 2 Or j = 6 Or j = 7 Then
                            dtMain.Rows(i + 3).Item(j) = Format(Val(dtMain.Rows(i + 3).Item(j).ToString), "########0.00")
                        End If
                    Next
                Next
            End If

            dtstk.Dispose()
            dtstk = New DataTable
            ' c1 counts distinct invoice numbers, so an invoice split over two rates counts once.
            dtstk = dtty.DefaultView.ToTable(True, "Invoice Number")
            c1 = dtstk.Rows.Count
            dtstk.Dispose()
            dtstk = New DataTable
            ' Invoice value is summed over distinct number-and-value pairs. For example, invoice
            ' 101 with gross 300000 and rows at 12% and 18% adds 300000 once, while its taxable
            ' and cess values are summed over both rows.
            dtstk = dtty.DefaultView.ToTable(True, "Invoice Number", "Invoice Value")
            D2200 = Val(dtstk.Compute("sum([Invoice Value])", "").ToString)
            d2210 = Val(dtty.Compute("sum([Taxable Value])", "").ToString)
            d2240 = Val(dtty.Compute("sum([Cess Amount])", "").ToString)
            ' dtMain's second row is the summary row. It gets the invoice count in column 0 and
            ' the three totals in the same columns as the detail amounts.
            dtMain.Rows(1).Item(0) = c1
            dtMain.Rows(1).Item(2) = Format(D2200, "########0.00")
            dtMain.Rows(1).Item(6) = Format(d2210, "########0.00")
            dtMain.Rows(1).Item(7) = Format(d2240, "########0.00")
        End If
        ' This keeps the normal path from falling into the handler below.
        Exit Sub
DataFailed:
        ' Rows already added to dtMain or gsthsn before the failure stay in place.
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub
End Module
