' Builds the B2CS detail table of the GSTR-1 report, which holds documents of parties with a blank
' bstno, totalled per place of supply and tax rate, and publishes it in gsthsn as "B2CS DETAIL".
' For the PMS project it first reads the tax ledger accounts and their structures and turns them
' into null-safe SQL sum expressions over per-account columns. The sale query, or the sale and
' credit-note union when b2cscdnr is set, then groups by those expressions; other projects total
' chalan records instead. Every query keeps same-state documents of any positive gross and
' other-state ones only up to a limit read from parameter2. When pflag is set, the grouped rows
' and their totals are also copied into dtMain, and On Error Resume Next lets every later step run
' after any failing one.
Imports System.Data.OleDb

Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' dtMain is touched only when pflag is True. b2cscdnr switches the PMS path to sales net of
    ''' credit notes. The nine category flags only change the product category filter. prjnm chooses
    ''' between the ledger-based PMS path and the chalan path.
    ''' </summary>
    Private Sub MR_B2CSGSTREPORT(ByVal dtMain As DataTable, ByVal FromDate As DateTime, ByVal ToDate As DateTime, ByVal asCon As OleDbConnection, Optional ByVal useCusParty As Boolean = True, Optional ByVal b2cscdnr As Boolean = False, Optional ByVal ExNilAll As Boolean = False, Optional ByVal ExNilHsn As Boolean = False, Optional ByVal ExAll As Boolean = False, Optional ByVal ExHsn As Boolean = False, Optional ByVal NilAll As Boolean = False, Optional ByVal NilHsn As Boolean = False, Optional ByVal NonGstAll As Boolean = False, Optional ByVal NonGstHsn As Boolean = False, Optional ByVal NonOpt As Boolean = False, Optional ByVal pflag As Boolean = False, Optional ByVal prjnm As String = "PMS")
        ' Any statement that throws is skipped and the next one runs, so bad SQL, an empty Company
        ' table or a failed table add never raise out of this method; they show up only as missing
        ' or partial rows.
        On Error Resume Next
        Dim Ltab As New DataTable
        Dim Litab As New DataTable
        Dim ltAdc As New DataTable
        Dim ltAddC As New DataTable
        Dim ltaxplan As New DataTable
        Dim ltaxplanstructure As New DataTable
        Dim lt As New DataTable
        Dim lt1 As New DataTable
        Dim Irow As DataRow

        Dim ltemp As New DataTable
        Dim Amount As Double
        Dim pFrm, pTodt, sql1, sql2, pFrmDt, chgcond As String
        Dim iRec As Integer
        Dim iRecCount As Integer
        Dim iBrk As Boolean
        Dim dAmount As Double
        Dim lupperlimit As Double
        Dim lBstRegNo, lBstState, lBstCompName, lBstCompAddr As String
        Dim col1, col2, colheader1, colheader2, col1sum, col2sum, qrymain, qrymain1, qrymain2, gstfields, selectstr As String
        Dim pageno, statecode, untype As Integer
        Dim pPartyNameWithoutSpace, colheader3, col3, col3sum, colheader4, col4, col4sum, onamt, onamtsum, str As String
        Dim i, notnull As Integer
        Dim gsttype As Long
        Dim cgstfields, sgstfields, igstfields, cessfields As String
        Dim cgstfields1, sgstfields1, igstfields1, cessfields1 As String
        Dim igstsum1 As String
        Dim ltaxac As New DataTable
        Dim x1 As Double
        Dim pcgsttot, psgsttot, pigsttot, pcesstot As Double
        Dim pcgsttotrs, psgsttotrs, pigsttotrs, pcesstotrs As Double 'RS

        Dim pcgstidx As Integer
        Dim pArr() As DataRow
        Dim ltaxplan1 As New DataTable
        Dim summaxrate As Double
        Dim igstper As Double
        Dim cgstper As Double
        Dim sgstper As Double
        Dim cessper As Double
        Dim tcgstper As Double
        Dim tsgstper As Double
        Dim tigstper As Double
        Dim tcessper As Double
        Dim CP5CondQ As String
        Dim pnewGSTCheck As Boolean
        Dim GoodsCond As String
        Dim ServiceCond As String
        Dim CFilter As String
        Dim TFilter As String
        Dim TFilter1 As String
        Dim TFilter2 As String
        Dim TFilter3 As String
        Dim ltdcredit As New DataTable
        Dim ltdcredit1 As New DataTable
        Dim noval As String
        If b2cscdnr = True Then
            CP5CondQ = " case when party.bstno is NULL or len(trim(party.bstno))=0 then 0 else 1 end=1"
        Else
            CP5CondQ = " case when party.bstno is not NULL and len(trim(party.bstno))>0 then 1 else 0 end=1"
        End If
        ltaxplan = pmsFillTable("Select * from taxplan", asCon)

        ' The other-state ceiling comes from the GSTUNREGINVOICEVALUE row of parameter2. A missing
        ' row, or a value of zero or less, falls back to 250000. Example: a stored 100000 makes
        ' lupperlimit 100000, so an other-state sale with a gross of 120000 is left out of every
        ' query below.
        selectstr = "Select FieldValue1 as ugross from parameter2 where ucase(FieldName1)='GSTUNREGINVOICEVALUE'"
        Litab = pmsFillTable(selectstr, asCon)
        If Litab.Rows.Count > 0 Then
            If Val(Litab.Rows(0)("ugross")) > 0 Then
                lupperlimit = Litab.Rows(0)("ugross")
                Litab.Dispose()
            Else
                lupperlimit = 250000
            End If
        Else
            lupperlimit = 250000
        End If
        ltaxplanstructure = pmsFillTable("select * from taxplanstructure", asCon)
        ltemp = pmsFillTable("select * from Party", asCon)
        ' Only the first Company row is used: its STATECODE is the home state in every query
        ' below, with single quotes doubled so it can sit inside a SQL string literal.
        lt = pmsFillTable("select * from Company", asCon)
        Dim blankrow As String = ""

        '======================================================================================================
        'B2CS (B TO C OTHER SUPPLIES)
        '======================================================================================================
        FromDate = CDate(P_Dt1)
        ' Both date arguments are replaced here from P_Dt1 and P_Dt2, so those two values, not the
        ' caller's, bound every date filter below.
        ToDate = CDate(P_Dt2)
        pageno = 1
        colheader2 = ""
        Dim ifield As Integer
        ifield = 0
        If UCase(prjnm) = "PMS" Or UCase(prjnm) = "JMS" Or UCase(prjnm) = "TRA" Then
            pageno = 1
        ElseIf UCase(prjnm) = "HMS" Then
            ifield = 7
        End If

        ltAdc.Clear()
        ltAdc.Columns.Clear()

        Dim ltlement As New DataTable
        Dim ltcharge As New DataTable
        Dim ltBdcredit12 As New DataTable
        Dim ltBdcredit As New DataTable

        noval = ""
        GoodsCond = ""
        ServiceCond = ""
        CFilter = ""
        TFilter = ""
        TFilter1 = ""
        TFilter2 = ""
        TFilter3 = ""
        ' GoodsCond is spliced into the product category test of each PMS query, widening the
        ' default of categories 0, 1 and null. The flags are tested in this fixed order and each
        ' true one replaces GoodsCond, so the last true flag wins. With ExAll and NilAll both set
        ' only category 2 is added, and NonOpt empties it again. ServiceCond and CFilter are
        ' spliced in as well but stay empty.
        If ExNilAll = True Then
            GoodsCond = " or product.gstProdCategory=3 or product.gstProdCategory=2 "

        End If
        If ExNilHsn = True Then
            GoodsCond = ""
            ServiceCond = ""
            CFilter = ""
            TFilter = ""
            TFilter1 = ""
            TFilter2 = ""
            TFilter3 = ""
            GoodsCond = " or product.gstProdCategory=3 or product.gstProdCategory=2 "

        End If
        If ExAll = True Then
            GoodsCond = " or product.gstProdCategory=3 "

        End If
        If ExHsn = True Then
            GoodsCond = ""
            ServiceCond = ""
            CFilter = ""
            TFilter = ""
            TFilter1 = ""
            TFilter2 = ""
            TFilter3 = ""
            GoodsCond = " or product.gstProdCategory=3 "

        End If
        If NilAll = True Then
            GoodsCond = " or product.gstProdCategory=2 "

        End If
        If NilHsn = True Then
            GoodsCond = ""
            ServiceCond = ""
            CFilter = ""
            TFilter = ""
            TFilter1 = ""
            TFilter2 = ""
            TFilter3 = ""
            GoodsCond = " or product.gstProdCategory=2 "

        End If
        If NonGstAll = True Then
            GoodsCond = " or product.gstProdCategory=4 "

        End If
        If NonGstHsn = True Then
            GoodsCond = ""
            ServiceCond = ""
            CFilter = ""
            TFilter = ""
            TFilter1 = ""
            TFilter2 = ""
            TFilter3 = ""
            GoodsCond = " or product.gstProdCategory=4 "

        End If
        If NonOpt = True Then
            GoodsCond = ""
            ServiceCond = ""
            CFilter = ""
            TFilter = ""
            TFilter1 = ""
            TFilter2 = ""
            TFilter3 = ""
        End If
        ' This test is case-sensitive, unlike the UCase tests above, so only exactly "PMS" takes
        ' the ledger-based sale path; every other value, "TMS" included, goes to the chalan
        ' queries.
        If prjnm = "PMS" Then
            Dim pcgsttaxname, psgsttaxname, pigsttaxname, pcesstaxname As String
            pcgsttaxname = "[CGST]"
            psgsttaxname = "[SGST]"
            pigsttaxname = "[IGST]"
            pcesstaxname = "[CESS]"
            Dim pgsttypeonamt As String
            Dim pigstcode, psgstcode, pcgstcode, pcesscode As Long
            pigstcode = 0
            psgstcode = 0
            ' One row per distinct tax account (accounttype 20), rate and structure, in pcode
            ' and rate order. The order sets the order of the terms in each built sum.
            selectstr = "select pname,pcode,percent,gsttype from(select distinct party.pname,party.pcode,taxplan.percent,taxplanstructure.StructureName,taxplanstructure.gsttype from ( party left join taxplan on party.pcode=taxplan.account) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where accounttype=20) order by pcode,percent"
            ' ltaxac is reused: after the loop it is refilled with structure names, so nothing
            ' after that point can read these ledger rows.
            ltaxac = pmsFillTable(selectstr, asCon)

            If ltaxac.Rows.Count > 0 Then
                ' pigstcode counts rated accounts of gsttype 2 and psgstcode counts rated accounts
                ' of gsttype 0; they only steer the ON_AMT test below. Example: one 9% type 2 and
                ' one 9% type 0 account give 1 and 1.
                pArr = ltaxac.Select("gsttype=2 and percent>0")
                pigstcode = pArr.Length
                pArr = ltaxac.Select("gsttype=0 and percent>0")
                psgstcode = pArr.Length

                pcgstidx = 0
                ' Each row adds a SUM term over its own tax column to one of four lists, chosen by
                ' gsttype: 0 goes to sgstfields, 2 to cgstfields, 1 to igstfields and 4 to
                ' cessfields. A null gsttype adds to none of them.
                Do While pcgstidx <= ltaxac.Rows.Count - 1
                    ' Rows for which MR_SameLedgerAsRowBefore returns True are passed over, so
                    ' they add no term to any list or to onamt.
                    If MR_SameLedgerAsRowBefore(ltaxac, pcgstidx) Then
                        pcgstidx = pcgstidx + 1
                        Continue Do
                    End If
                    pPartyNameWithoutSpace = ltaxac.Rows(pcgstidx)("pname").ToString
                    ' The bracketed names built from this must exist as columns of the joined tax
                    ' tables or the whole query fails. Example: pcode 205 with pname "Out C.GST"
                    ' gives [205_OutC@GST], and for its base amount [205_ON_AMT_OutC@GST].
                    pPartyNameWithoutSpace = pPartyNameWithoutSpace.Replace(".", "@").Replace(" ", "")
                    ' Val keeps only a leading number, so a pcode of "12A" puts 12 into the column
                    ' name.
                    pcgstcode = Val(ltaxac.Rows(pcgstidx)("pcode").ToString)


                    If Not IsDBNull(ltaxac.Rows(pcgstidx)("gsttype")) Then

                        If ltaxac.Rows(pcgstidx)("gsttype") = 0 Then
                            If sgstfields = "" Then
                                ' The iif turns a SUM over only nulls into 0, so one empty column
                                ' cannot make the whole added total null.
                                sgstfields = "iif(SUM([" & pcgstcode & "_" & pPartyNameWithoutSpace & "]) is null,0,SUM([" & pcgstcode & "_" & pPartyNameWithoutSpace & "]))"
                            Else
                                sgstfields = sgstfields & "+iif(SUM([" & pcgstcode & "_" & pPartyNameWithoutSpace & "]) is null,0,SUM([" & pcgstcode & "_" & pPartyNameWithoutSpace & "]))"
                            End If
                        End If
                        If ltaxac.Rows(pcgstidx)("gsttype") = 2 Then
                            If cgstfields = "" Then
                                cgstfields = "iif(SUM([" & pcgstcode & "_" & pPartyNameWithoutSpace & "]) is null,0,SUM([" & pcgstcode & "_" & pPartyNameWithoutSpace & "]))"
                            Else
                                cgstfields = cgstfields & "+iif(SUM([" & pcgstcode & "_" & pPartyNameWithoutSpace & "]) is null,0,SUM([" & pcgstcode & "_" & pPartyNameWithoutSpace & "]))"
                            End If
                        End If
                        If ltaxac.Rows(pcgstidx)("gsttype") = 1 Then
                            If igstfields = "" Then
                                igstfields = "iif(SUM([" & pcgstcode & "_" & pPartyNameWithoutSpace & "]) is null,0,SUM([" & pcgstcode & "_" & pPartyNameWithoutSpace & "]))"
                            Else
                                igstfields = igstfields & "+iif(SUM([" & pcgstcode & "_" & pPartyNameWithoutSpace & "]) is null,0,SUM([" & pcgstcode & "_" & pPartyNameWithoutSpace & "]))"
                            End If
                        End If
                        If ltaxac.Rows(pcgstidx)("gsttype") = 4 Then
                            If cessfields = "" Then
                                cessfields = "iif(SUM([" & pcgstcode & "_" & pPartyNameWithoutSpace & "]) is null,0,SUM([" & pcgstcode & "_" & pPartyNameWithoutSpace & "]))"
                            Else
                                cessfields = cessfields & "+iif(SUM([" & pcgstcode & "_" & pPartyNameWithoutSpace & "]) is null,0,SUM([" & pcgstcode & "_" & pPartyNameWithoutSpace & "]))"
                            End If
                        End If
                    End If
                    'ON AMT(T)
                    pgsttypeonamt = "[ON AMT(T)]"
                    ' The onamtsum built here is overwritten after the loop, so only onamt carries
                    ' through. onamt is started by the first row that passes the test and extended
                    ' by later ones. While it is still empty, a later row starts it afresh.
                    If onamt = "" Then
                        onamtsum = "iif(SUM([" & pcgstcode & "_" & pPartyNameWithoutSpace & "])is null,0,SUM([" & pcgstcode & "_" & pPartyNameWithoutSpace & "]))"
                        If Not IsDBNull(ltaxac.Rows(pcgstidx)("gsttype")) Then
                            ' This test reads: gsttype 2, or gsttype 1, or (gsttype 0, no gsttype 2
                            ' account with a rate and at least one gsttype 0 account with a rate).
                            ' Changing it changes which ON_AMT columns make up the taxable value.
                            If ltaxac.Rows(pcgstidx)("gsttype") = 2 Or ltaxac.Rows(pcgstidx)("gsttype") = 1 Or (ltaxac.Rows(pcgstidx)("gsttype") = 0 And pigstcode = 0 And psgstcode >= 1) Then
                                onamt = "iif(SUM([" & pcgstcode & "_ON_AMT_" & pPartyNameWithoutSpace & "]) is null,0,SUM([" & pcgstcode & "_ON_AMT_" & pPartyNameWithoutSpace & "]))"
                            Else
                                ' A gsttype 0 account with no rate still adds its base. Rows of
                                ' gsttype 4, and rated gsttype 0 rows when a rated gsttype 2
                                ' account exists, add nothing. Example: 101 (type 2, 9%), 102
                                ' (type 0, 9%), 103 (type 1, 18%) and 104 (type 4, 1%) give onamt
                                ' = ON_AMT of 101 + ON_AMT of 103.
                                If Val(ltaxac.Rows(pcgstidx)("gsttype").ToString) = 0 And Val(ltaxac.Rows(pcgstidx)("percent").ToString) = 0 Then
                                    onamt = "iif(SUM([" & pcgstcode & "_ON_AMT_" & pPartyNameWithoutSpace & "]) is null,0,SUM([" & pcgstcode & "_ON_AMT_" & pPartyNameWithoutSpace & "]))"
                                End If

                            End If
                        Else
                            ' A row whose gsttype is null always adds its base column.
                            onamt = "iif(SUM([" & pcgstcode & "_ON_AMT_" & pPartyNameWithoutSpace & "]) is null,0,SUM([" & pcgstcode & "_ON_AMT_" & pPartyNameWithoutSpace & "]))"
                        End If
                    Else
                        onamtsum = onamtsum & "+iif(SUM([" & pcgstcode & "_" & pPartyNameWithoutSpace & "])is null,0,SUM([" & pcgstcode & "_" & pPartyNameWithoutSpace & "]))"
                        If Not IsDBNull(ltaxac.Rows(pcgstidx)("gsttype")) Then
                            If ltaxac.Rows(pcgstidx)("gsttype") = 2 Or ltaxac.Rows(pcgstidx)("gsttype") = 1 Or (ltaxac.Rows(pcgstidx)("gsttype") = 0 And pigstcode = 0 And psgstcode >= 1) Then
                                onamt = onamt & "+iif(SUM([" & pcgstcode & "_ON_AMT_" & pPartyNameWithoutSpace & "]) is null,0,SUM([" & pcgstcode & "_ON_AMT_" & pPartyNameWithoutSpace & "]))"
                            Else
                                If Val(ltaxac.Rows(pcgstidx)("gsttype").ToString) = 0 And Val(ltaxac.Rows(pcgstidx)("percent").ToString) = 0 Then
                                    onamt = onamt & "+iif(SUM([" & pcgstcode & "_ON_AMT_" & pPartyNameWithoutSpace & "]) is null,0,SUM([" & pcgstcode & "_ON_AMT_" & pPartyNameWithoutSpace & "]))"
                                End If

                            End If
                        Else
                            onamt = onamt & "+iif(SUM([" & pcgstcode & "_ON_AMT_" & pPartyNameWithoutSpace & "]) is null,0,SUM([" & pcgstcode & "_ON_AMT_" & pPartyNameWithoutSpace & "]))"
                        End If

                    End If

                    pcgstidx = pcgstidx + 1
                Loop

                ' Column aliases come from taxplanstructure names per gsttype. When several
                ' structures share a gsttype, the last one read wins, and a gsttype with no
                ' structure keeps its default such as [CGST].
                selectstr = "select distinct taxplanstructure.StructureName,taxplanstructure.gsttype from taxplanstructure"
                ltaxac = pmsFillTable(selectstr, asCon)
                If ltaxac.Rows.Count > 0 Then
                    pcgstidx = 0

                    Do While pcgstidx <= ltaxac.Rows.Count - 1
                        If Not IsDBNull(ltaxac.Rows(pcgstidx)("gsttype")) Then
                            If ltaxac.Rows(pcgstidx)("gsttype") = 0 Then
                                psgsttaxname = "[" & ltaxac.Rows(pcgstidx)("StructureName").ToString & "]"
                            End If
                            If ltaxac.Rows(pcgstidx)("gsttype") = 2 Then
                                pcgsttaxname = "[" & ltaxac.Rows(pcgstidx)("StructureName").ToString & "]"
                            End If
                            If ltaxac.Rows(pcgstidx)("gsttype") = 1 Then
                                pigsttaxname = "[" & ltaxac.Rows(pcgstidx)("StructureName").ToString & "]"
                            End If
                            If ltaxac.Rows(pcgstidx)("gsttype") = 4 Then
                                pcesstaxname = "[" & ltaxac.Rows(pcgstidx)("StructureName").ToString & "]"
                            End If
                        End If
                        pcgstidx = pcgstidx + 1
                    Loop
                End If

                ' Each list becomes one aliased column of the inner query, or a literal 0 under
                ' the same alias when no account fed it, so the inner select always has all four
                ' columns. The strings ending in 1 are what the outer query sums; an empty list
                ' makes them the text "0".
                If cgstfields = "" Then
                    cgstfields = "0 AS " & pcgsttaxname
                    cgstfields1 = 0
                Else

                    cgstfields = "(" & cgstfields & ") AS " & pcgsttaxname
                    cgstfields1 = "SUM(" & pcgsttaxname & ")"
                End If
                If sgstfields = "" Then
                    sgstfields = "0 AS " & psgsttaxname
                    sgstfields1 = 0
                Else
                    sgstfields = "(" & sgstfields & ") AS " & psgsttaxname
                    sgstfields1 = "SUM(" & psgsttaxname & ")"
                End If
                If igstfields = "" Then
                    igstfields = "0 AS " & pigsttaxname
                    igstfields1 = 0
                Else
                    igstfields = "(" & igstfields & ") AS " & pigsttaxname
                    igstfields1 = "SUM(" & pigsttaxname & ")"
                End If
                If cessfields = "" Then
                    cessfields = "0 AS " & pcesstaxname
                    cessfields1 = 0
                Else
                    cessfields = "(" & cessfields & ") AS " & pcesstaxname
                    cessfields1 = "SUM(" & pcesstaxname & ")"
                End If
                ' onamt becomes the per-line base column [ON AMT(T)] of the inner query, and
                ' onamtsum its outer SUM, which is the Taxable Value of each state and rate group.
                onamt = "(" & onamt & ") AS " & pgsttypeonamt
                onamtsum = "SUM(" & pgsttypeonamt & ")"
            End If
            ' mrsql4 gives each tax name a rate equal to the sum of its percents on structures of
            ' gsttype 0, 1 or 2, so 9% type 2 plus 9% type 0 give 18 and a cess row adds 0. Sale
            ' lines whose TAXPER matches no tax name, or whose rate is 0, drop out through the
            ' final WHERE.
            qrymain = ""
            ' mrsql3 keeps one row per sale line in the date range for parties with a blank bstno,
            ' products of category 0, 1, null or GoodsCond, and a positive quantity. Its GROUP BY
            ' turns the tax and ON_AMT sums into per-line amounts. The iif keeps same-state sales
            ' of any positive gross and other-state sales only up to lupperlimit, so with 250000
            ' an other-state gross of 260000 is dropped. With Fast set, lines join tax rows by
            ' RecPos alone; otherwise they join by invoice, product, batch and position, with a
            ' null position read as 0. Applicable % shows 100 minus LessPerOnAmt when that is
            ' positive, so 35 gives 65.
            qrymain = "Select 'OE' as [Type] ,STATECODE & ' - ' & StateName as [Place Of Supply],iif(val(FIRST(lponamt))>0,(100-FIRST(lponamt)),'') as [Applicable % of Tax Rate],mrsql4.taxwprcnt as [Rate], " & onamtsum & " as [Taxable Value], " & cessfields1 & " as [Cess Amount],'' as [E-Commerce GSTIN] from(" & " Select distinct 'S' as doctype,sale.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE, " & " StateMaster.StateName, sale.gross,product.pno1 as ProductCode, " & " product.pname as ProductName, " & " SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos,product.gstProdCategory, saledetail.batchno, " & " saledetail.quantity," & onamt & "," & cessfields & " from (((( (Select * from sale WHERE sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# ) as sale left join Sale_TaxAc on sale.invno=Sale_TaxAc.invno )left join party on sale.pcode=party.pcode)left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) " & " left JOIN SALEDETAIL ON " & If(Fast, "SALE_TAXaC.RecPos = saledetail.recpos", " (SALE_TAXaC.INVNO=SALEDETAIL.INVNO AND SALE_TAXaC.PNO1=SALEDETAIL.PNO1 AND SALE_TAXaC.BATCHNO=SALEDETAIL.BATCHNO and iif(sale_taxac.prodpos is null,0,sale_taxac.prodpos)=iif(saledetail.productpos is null,0,saledetail.productpos))") & ") " & _
                " left join product on Saledetail.pno1=product.pno1 " & _
                "where (party.bstno IS NULL OR  len(trim(party.bstno)) = 0) and iif((Party.STATECODE = '" & lt.Rows(0)("STATECODE").ToString.Replace("'", "''") & "'),sale.gross > 0,sale.gross <= " & lupperlimit & ") And (product.gstProdCategory=1 or product.gstProdCategory=0 " & GoodsCond & " " & ServiceCond & " " & CFilter & "  or product.gstProdCategory is null )  AND saledetail.quantity > 0  " & _
                " group by SALE.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode , party.pname , party.bstno, party.STATECODE, " & _
                " StateMaster.StateName, sale.gross,product.pno1, " & _
                " Product.pname ,SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos,product.gstProdCategory, saledetail.batchno, " & _
                " saledetail.quantity ,  saledetail.freequantity , saledetail.repqty, saledetail.tax , saledetail.discountrs, saledetail.DisForNet ) as mrsql3 " & _
                " left join (select taxname,first(LessPerOnAmt) as lponamt, sum(txpercnt) as taxwprcnt from ( " & _
                " select distinct  taxplan.taxname,taxplan.LessPerOnAmt,taxplan.orderby,iif((taxplanstructure.GSTTYPE=0 or taxplanstructure.GSTTYPE=1 or taxplanstructure.GSTTYPE=2),taxplan.percent,0) as txpercnt  ,party.pname as tx, " & _
                " taxplanstructure.GSTTYPE from ( " & _
                " taxplan inner join party on taxplan.account=party.pcode) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby) " & _
                " group by taxname) as mrsql4 on mrsql3.taxper=mrsql4.taxname WHERE mrsql4.taxwprcnt <> 0 group by  STATECODE,  StateName,mrsql4.taxwprcnt order by StateName,STATECODE,mrsql4.taxwprcnt"

            gstfields = ""
            ' qrymain1 is qrymain with its value columns renamed with a 2 and a zero [Taxable
            ' Value3] added. Its eight columns therefore line up by position with the credit-note
            ' query for the UNION ALL below, and it is used only when b2cscdnr is set.
            qrymain1 = "Select 'OE' as [Type] ,STATECODE & ' - ' & StateName as [Place Of Supply],iif(val(FIRST(lponamt))>0,(100-FIRST(lponamt)),'') as [Applicable % of Tax Rate2],mrsql4.taxwprcnt as [Rate], " & onamtsum & " as [Taxable Value2], " & cessfields1 & " as [Cess Amount2],'' as [E-Commerce GSTIN],0 as [Taxable Value3] from(" & " Select distinct 'S' as doctype,sale.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE, " & " StateMaster.StateName, sale.gross,product.pno1 as ProductCode, " & " product.pname as ProductName, " & " SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos,product.gstProdCategory, saledetail.batchno, " & " saledetail.quantity," & onamt & "," & cessfields & " from (((( (Select * from sale WHERE sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# ) as sale left join Sale_TaxAc on sale.invno=Sale_TaxAc.invno )left join party on sale.pcode=party.pcode)left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) " & " left JOIN SALEDETAIL ON " & If(Fast, " SALE_TAXaC.RecPos = saledetail.recpos", "(SALE_TAXaC.INVNO=SALEDETAIL.INVNO AND SALE_TAXaC.PNO1=SALEDETAIL.PNO1 AND SALE_TAXaC.BATCHNO=SALEDETAIL.BATCHNO and iif(sale_taxac.prodpos is null,0,sale_taxac.prodpos)=iif(saledetail.productpos is null,0,saledetail.productpos))") & ") " & _
                " left join product on Saledetail.pno1=product.pno1 " & _
                "where (party.bstno IS NULL OR  len(trim(party.bstno)) = 0) and iif((Party.STATECODE = '" & lt.Rows(0)("STATECODE").ToString.Replace("'", "''") & "'),sale.gross > 0,sale.gross <= " & lupperlimit & ")  And (product.gstProdCategory=1 or product.gstProdCategory=0 " & GoodsCond & " " & ServiceCond & " " & CFilter & "  or product.gstProdCategory is null )  AND saledetail.quantity > 0  " & _
                "  " & _
                " group by SALE.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode , party.pname , party.bstno, party.STATECODE, " & _
                " StateMaster.StateName, sale.gross,product.pno1, " & _
                " Product.pname ,SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos,product.gstProdCategory, saledetail.batchno, " & _
                " saledetail.quantity ,  saledetail.freequantity , saledetail.repqty, saledetail.tax , saledetail.discountrs, saledetail.DisForNet ) as mrsql3 " & _
                " left join (select taxname,first(LessPerOnAmt) as lponamt, sum(txpercnt) as taxwprcnt from ( " & _
                " select distinct  taxplan.taxname,taxplan.LessPerOnAmt,taxplan.orderby,iif((taxplanstructure.GSTTYPE=0 or taxplanstructure.GSTTYPE=1 or taxplanstructure.GSTTYPE=2),taxplan.percent,0) as txpercnt  ,party.pname as tx, " & _
                " taxplanstructure.GSTTYPE from ( " & _
                " taxplan inner join party on taxplan.account=party.pcode) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby) " & _
                " group by taxname) as mrsql4 on mrsql3.taxper=mrsql4.taxname WHERE mrsql4.taxwprcnt <> 0 group by  STATECODE,  StateName,mrsql4.taxwprcnt order by StateName,STATECODE,mrsql4.taxwprcnt"


            'CreditNote
            qrymain2 = "Select 'OE' as [Type] ,STATECODE & ' - ' & StateName as [Place Of Supply],iif(val(FIRST(lponamt))>0,(100-FIRST(lponamt)),'') as [Applicable % of Tax Rate2],mrsql4.taxwprcnt as [Rate], " & onamtsum & "*(-1) as [Taxable Value2], " &
                " " & cessfields1 & "*(-1) as [Cess Amount2],'' as [E-Commerce GSTIN]," & onamtsum & " as [Taxable Value3]  from(" & " Select distinct 'S' as doctype," & " Credit.creditno as invno,'' as seriesname,credit.csno ,Credit.creditdate as invdate, Credit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE, " & " StateMaster.StateName, Credit.gross,product.pno1 as ProductCode, " & " product.pname as ProductName,unit.unitname, " & " IIF(Product.prodpack is null or product.prodpack='','BLANK',product.prodpack) as HSNCODE, " & " CreditDETAIL.taxtype as TAXPER ,Credit_taxac.prodpos,Creditdetail.productpos, product.producttype,product.gstProdCategory, Creditdetail.batchno, " & " '' as StateType, Creditdetail.quantity ,  " & " Creditdetail.quantityfree as freequantity , Creditdetail.qtyrepl as repqty, Creditdetail.taxamount as tax , Creditdetail.discount as discountrs, '0.00' as DisForNet," &
                " " & onamt & "," & cgstfields & "," & sgstfields & "," & igstfields & "," & cessfields & " from ((((((" &
                " (Select * from Credit WHERE Credit.Creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# ) as Credit left join Credit_TaxAc On Credit.Creditno=Credit_TaxAc.invno )left join party On Credit.pcode=party.pcode)" &
                "left JOIN StateMaster On party.STATECODE = StateMaster.StateCode) " &
                " left JOIN CreditDETAIL On " & If(Fast, " Credit_TaxAc.RecPos= creditdetail.AutoInc", "(Credit_TAXaC.INVNO=CreditDETAIL.CreditNO And Credit_TAXaC.PNO1=CreditDETAIL.PNO1 And Credit_TAXaC.BATCHNO=CreditDETAIL.BATCHNO And iif(Credit_taxac.prodpos Is null,0,Credit_taxac.prodpos)=iif(Creditdetail.productpos Is null,0,Creditdetail.productpos))") & ")  " & " " &
                "left join product On Creditdetail.pno1=product.pno1)" &
                "" & If(Fast, " left join (select 'SALE-'+sale.invno as invno,gross from  sale) as sale on creditdetail.retinvno=sale.invno) ", " left join sale on (((ucase(left(creditdetail.retinvno,5))='SALE-' or ucase(left(creditdetail.retinvno,5))='TOUT-') and mid(creditdetail.retinvno,6,len(creditdetail.retinvno))=sale.invno) or creditdetail.retinvno=sale.invno))") &
                " left join [unit] on product.unit=[unit].unitno where (party.bstno IS NULL OR  len(trim(party.bstno)) = 0) and iif((Party.STATECODE = '" & lt.Rows(0)("STATECODE").ToString.Replace("'", "''") & "'),credit.gross > 0,credit.gross <= " & lupperlimit & ")" &
                " and (product.gstProdCategory=1 or product.gstProdCategory=0 " & GoodsCond & " " & ServiceCond & " " & CFilter & "  or product.gstProdCategory is null )  AND Creditdetail.quantity > 0  " &
                " " &
                " group by Credit.creditno,Credit.csno ,Credit.creditdate, Credit.pcode , party.pname , party.bstno, party.STATECODE, " &
                " StateMaster.StateName, Credit.gross,product.pno1, " &
                " Product.pname,unit.unitname,product.prodpack ,CreditDETAIL.TAXTYPE ,Credit_taxac.prodpos,Creditdetail.productpos, product.producttype,product.gstProdCategory, Creditdetail.batchno, " &
                " Creditdetail.quantity ,  Creditdetail.quantityfree , Creditdetail.qtyrepl, Creditdetail.taxamount , Creditdetail.discount) As mrsql3 " &
                " left join (Select taxname,first(LessPerOnAmt) as lponamt, sum(txpercnt) As taxwprcnt" &
                " from (  Select distinct  taxplan.taxname,taxplan.LessPerOnAmt,taxplan.orderby,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx, " &
                " taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby)  group by taxname) As mrsql4 On mrsql3.taxper=mrsql4.taxname where mrsql4.taxwprcnt <> 0  group by StateName,STATECODE,mrsql4.taxwprcnt"

            ' Only in this case are credit notes netted in. qrymain2 negates their taxable value
            ' and cess and repeats the positive taxable value as [Taxable Value3], which is summed
            ' into onamt4msg. For example, sales of 10000 and credits of 1500 at one state and
            ' rate give a Taxable Value of 8500 and an onamt4msg of 1500. Credit notes are tested
            ' against credit.gross, not the sale's gross. Their retinvno is matched to the sale
            ' either as "SALE-"+invno or by dropping a "SALE-" or "TOUT-" prefix, so "SALE-1042"
            ' matches invno 1042.
            If b2cscdnr = True Then
                ' Grouping is by type, place, rate and applicable percent, so a state and rate
                ' with only credit notes comes out negative; credits of 1500 alone give a Taxable
                ' Value of -1500. Unlike the plain sale result, this one carries an eighth column,
                ' onamt4msg.
                qrymain = "Select [Type] ,[Place Of Supply],[Applicable % of Tax Rate2] as [Applicable % of Tax Rate],[Rate], sum([Taxable Value2]) as [Taxable Value], sum([Cess Amount2]) as [Cess Amount],[E-Commerce GSTIN],sum([Taxable Value3]) as [onamt4msg]  from( " & qrymain1 & " union all " & qrymain2 & ") group by [Type] ,[Place Of Supply],[Rate],[Applicable % of Tax Rate2],[E-Commerce GSTIN] order by [Place Of Supply],[Rate]"
            End If
        Else
            qrymain = ""
            ' Non-PMS projects total chalans instead. sql1 takes ctype B and P and finds the party
            ' by ccode; sql2 takes ctype T and finds it by cecode. Both keep only blank-bstno
            ' parties and apply the same gross rule to rtotal. Here a bstno of only spaces counts
            ' as filled, unlike the trimmed test in the PMS queries.
            sql1 = " Select distinct 'S' as doctype,Chalan.cno as invno,Chalan.seriesname,0 as csno , Chalan.cdate as invdate, Party.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,party.SEZTYPE,  StateMaster.StateName, chalan.rtotal as gross, chalan.TAXPER , chalan.Pks as quantity,chalan.GTotal,chalan.ETaxAmount  " & _
                "from (((Chalan left join Chalandetail on Chalan.cno=Chalandetail.cno)left join party on Chalan.ccode=Party.pcode)left join itemgoods on chalandetail.desc=itemgoods.name)left join statemaster on party.statecode=statemaster.statecode " & _
                "where chalan.ctype in('B','P') and (party.bstno IS NULL OR  party.bstno = '') and iif((Party.STATECODE = '" & lt.Rows(0)("STATECODE").ToString.Replace("'", "''") & "'),chalan.rtotal > 0,chalan.rtotal <= " & lupperlimit & ") and  Chalan.cdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  "
            ' DISTINCT over columns that all belong to the chalan or its party folds a chalan's
            ' detail and item rows into one row. A chalan with three detail lines therefore adds
            ' its GTotal only once.
            sql2 = "Select distinct 'S' as doctype,Chalan.cno as invno,Chalan.seriesname,0 as csno , Chalan.cdate as invdate, Party.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,party.SEZTYPE,  StateMaster.StateName, chalan.rtotal as gross, chalan.TAXPER , chalan.Pks as quantity,chalan.GTotal,chalan.ETaxAmount  " & _
                "from (((Chalan left join Chalandetail on Chalan.cno=Chalandetail.cno)left join party on Chalan.cecode=Party.pcode)left join itemgoods on chalandetail.desc=itemgoods.name)left join statemaster on party.statecode=statemaster.statecode " & _
                "where chalan.ctype in('T')  and (party.bstno IS NULL OR  party.bstno = '') and iif((Party.STATECODE = '" & lt.Rows(0)("STATECODE").ToString.Replace("'", "''") & "'),chalan.rtotal > 0,chalan.rtotal <= " & lupperlimit & ") and Chalan.cdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
            ' Taxable Value is the sum of GTotal and Cess Amount the sum of ETaxAmount per tax
            ' rate and state. The trailing StateName and STATECODE columns exist only for grouping
            ' and ordering.
            qrymain = "Select distinct 'OE' as [Type] ,STATECODE & ' - ' & StateName as [Place Of Supply],'' as [Applicable % of Tax Rate],Taxper as [Rate],  sum(GTotal) as [Taxable Value], sum(ETaxAmount) as [Cess Amount],'' as [E-Commerce GSTIN],StateName,STATECODE from( " & sql1 & vbCr & " union all " & vbCr & sql2 & ") group by Taxper,StateName,STATECODE order by StateName,STATECODE,Taxper"
        End If

        ltAdc = pmsFillTable(qrymain, asCon)
        ' TMS reaches the chalan branch, and these two removals drop its trailing StateName and
        ' STATECODE so the table keeps the seven B2CS columns. Other non-PMS projects keep both
        ' extra columns.
        If prjnm = "TMS" Then
            ltAdc.Columns.RemoveAt(ltAdc.Columns.Count - 1)
            ltAdc.Columns.RemoveAt(ltAdc.Columns.Count - 1)
        End If
        ' Null strings become empty and null doubles become 0, so the copy and Compute below see
        ' values. Columns of any other type, such as Decimal, keep their nulls.
        For Each dr As DataRow In ltAdc.Rows
            For Each col As DataColumn In ltAdc.Columns
                If col.DataType = GetType(String) AndAlso IsDBNull(dr(col)) Then
                    dr(col) = String.Empty
                ElseIf col.DataType = GetType(Double) AndAlso IsDBNull(dr(col)) Then
                    dr(col) = 0
                End If
            Next
        Next
        ltAdc.TableName = "B2CS DETAIL"
        ' If gsthsn already holds a table of this name the add throws and On Error Resume Next
        ' moves on. The read-back below then finds whichever table already holds the name.
        gsthsn.Tables.Add(ltAdc)
        If pflag Then
            ' This leaves a blank row in dtMain. The copy below writes result row ii to index
            ' ii+3, which is the row just added only when dtMain held two rows on entry; row 1
            ' receives the totals.
            Irow = dtMain.NewRow
            dtMain.Rows.Add(Irow)
            ltAdc.Dispose()
            ltAdc = New DataTable

            If gsthsn.Tables.Contains("B2CS DETAIL") Then
                ltAdc = gsthsn.Tables("B2CS DETAIL")
                Dim ii As Integer
                For ii = 0 To ltAdc.Rows.Count - 1
                    Dim ii1 As Integer
                    Irow = dtMain.NewRow
                    dtMain.Rows.Add(Irow)
                    For ii1 = 0 To ltAdc.Columns.Count - 1
                        ' Columns are copied by position, so dtMain needs at least as many columns
                        ' as the result, eight when b2cscdnr added onamt4msg.
                        dtMain.Rows(ii + 3)(ii1) = ltAdc.Rows(ii)(ii1)
                        ' Columns 4 and 5, Taxable Value and Cess Amount, are rewritten as
                        ' two-decimal text with no grouping separator: 8500 becomes "8500.00" and
                        ' 1234567.5 becomes "1234567.50".
                        If ii1 = 4 Or ii1 = 5 Then
                            dtMain.Rows(ii + 3)(ii1) = Format(Val(dtMain.Rows(ii + 3)(ii1).ToString), "########0.00")
                        End If
                    Next
                Next
            End If

            ' Compute over an empty table returns DBNull, which ToString and Val turn into 0, so
            ' the totals then read 0.00. pcgsttot holds the Taxable Value total and psgsttot the
            ' Cess Amount total.
            pcgsttot = Val(ltAdc.Compute("sum([Taxable Value])", "").ToString)
            psgsttot = Val(ltAdc.Compute("sum([Cess Amount])", "").ToString)

            ' Row 1 gets the grand totals in the same format, so groups of 8500 and 1500 give
            ' "10000.00".
            dtMain.Rows(1)(4) = Format(pcgsttot, "########0.00")
            dtMain.Rows(1)(5) = Format(psgsttot, "########0.00")

        End If
    End Sub

End Module
