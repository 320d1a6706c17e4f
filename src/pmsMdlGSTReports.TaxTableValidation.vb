' Checks that the tax columns of the sale tax table add up to the sale detail value for the
' period, and returns True when they do to within 50. It reads every tax ledger (party accounttype
' 20) with its plan percent and GST type. Each ledger becomes a SUM expression over a column named
' from its code and name, and these are grouped by GST type. Tax plan structure names become the
' column aliases, and the pieces are spliced into one query over sale, Sale_TaxAc and SALEDETAIL
' whose outer select adds the taxable and tax amounts. A second query sums amount less discount
' plus tax from saledetail, and the two totals are compared, with the progress bar closed before
' either result is returned or in the error handler.
Imports System.Data.OleDb

Partial Module pmsMdlGSTReports

    ''' <summary>
    ''' Returns False on any runtime error, when JK_ReSetProgressbar returns True, or when the
    ''' tax-table total falls more than 50 below the sale total. BillNo, when not empty, is placed
    ''' unchanged inside an SQL IN list, so it must already be a comma-separated list of invoice
    ''' numbers written in SQL form.
    ''' </summary>
    Private Function MRV_ValidationOfTaxTable(FromDate As Date, ToDate As Date, asCon As OleDbConnection, Optional frm3 As Object = Nothing, Optional ByVal BillNo As String = "") As Boolean
        ' Every runtime error jumps to ErrVerifyTax. The normal path returns before reaching that
        ' label.
        On Error GoTo ErrVerifyTax
        Dim lcDt1 As DataTable = New DataTable, lcDt2 As DataTable = New DataTable, lcDt3 As DataTable = New DataTable
        Dim lcGrossTotRcRow As Integer
        Dim lcApplyTax As String
        Dim lcTmpSalDâtaTable As DataTable = New DataTable
        Dim lcTxNaration As String
        Dim lcCGST, lcSGST, lcIGST, lcCESS As String
        Dim lcCSGSTFNQ, lcSSGSTFNQ, lcIGST1FNQ, lcCESS1FNQ As String
        Dim lcIGST1, lcCESS1 As String
        Dim lcTotVal As Double

        Dim lcProdCode, lcProdName, lcTaxPer As String
        Dim lcGrossTotalTable As New DataTable

        Dim lcPnameTaxQry As String
        Dim lcTaxQrySumString, lcTaxQryReplaceString As String
        Dim lcSrno As Integer, lcToSrNo As Integer
        Dim lcExpQry, lcApplyTaxType, lcTotQty As String

        Dim lcCustNoOfAcct As Double
        Dim lcSaleTotalValueTable As DataTable = New DataTable
        '======================================================================================
        Dim lcPartyDtlTable As DataTable = New DataTable
        Dim lcTaxPlanTable As DataTable = New DataTable
        Dim lcTaxPlanStructureTable As DataTable = New DataTable

        Dim lcPFilter As String

        Dim lcCompanyDtlTable As DataTable = New DataTable
        '--------------------------------------------------------------------------------------------

        Gstr1AutoPerfLog("START tax-verify preload")
        lcTaxPlanTable = pmsFillTable("Select * from taxplan", asCon)
        Gstr1AutoPerfLog("PHASE tax-verify taxplan rows=" & lcTaxPlanTable.Rows.Count.ToString())

        lcTaxPlanStructureTable = pmsFillTable("select * from taxplanstructure", asCon)
        Gstr1AutoPerfLog("PHASE tax-verify taxplanstructure rows=" & lcTaxPlanStructureTable.Rows.Count.ToString())

        lcPartyDtlTable = pmsFillTable("select * from Party", asCon)
        Gstr1AutoPerfLog("PHASE tax-verify party rows=" & lcPartyDtlTable.Rows.Count.ToString())
        '========================================================================================

        lcCompanyDtlTable = pmsFillTable("select * from Company", asCon)
        Gstr1AutoPerfLog("END tax-verify preload companyRows=" & lcCompanyDtlTable.Rows.Count.ToString())
        lcPFilter = ""
        ' The FromDate and ToDate arguments are overwritten with P_Dt1 and P_Dt2, so the dates
        ' passed in have no effect on either query.
        FromDate = CDate(P_Dt1)
        ToDate = CDate(P_Dt2)
        lcTotVal = 0
        lcCustNoOfAcct = 0
        lcGrossTotRcRow = 1
        lcProdName = ""
        lcProdCode = ""
        lcSrno = 0
        lcToSrNo = 0
        lcTaxPer = ""
        lcTxNaration = ""
        lcApplyTax = ""
        lcApplyTaxType = ""
        lcTotQty = ""

        Gstr1AutoPerfLog("PHASE tax-verify show-progress")
        JK_ShowProgressbar("Verifying Your Tax... ", "Plz Wait...", frm3, 0, 0, "", False)

        ' These are the default column aliases. Each is replaced below by the name of a tax plan
        ' structure of the matching GST type, when one exists.
        lcCGST = "[CGST]"
        lcSGST = "[SGST]"
        lcIGST = "[IGST]"
        lcCESS = "[CESS]"

        Dim lcgsttaxcount As Long = 0, lcnongsttaxcount As Long = 0
        Dim pname As String
        Dim pcode As Long
        Dim gsttxtotamt As String
        Dim nongsttxtotamt As String

        'Accounts without an applicable percent are taken too, to keep the cess, cgst, igst, sgst ordering
        lcExpQry = "select pname,pcode,percent,gsttype from(select distinct party.pname,party.pcode,taxplan.percent,taxplanstructure.StructureName,taxplanstructure.gsttype from ( party left join taxplan on party.pcode=taxplan.account) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where accounttype=20) order by pcode,percent"

        ' The left joins give one row per tax ledger and plan percent. A ledger with no plan or
        ' structure still appears, with a null percent or gsttype, and the sort by pcode keeps
        ' each ledger's rows next to each other.
        Dim lcTaxVerifyTable = pmsFillTable(lcExpQry, asCon)
        Gstr1AutoPerfLog("PHASE tax-verify tax-account-join rows=" & lcTaxVerifyTable.Rows.Count.ToString())
        If lcTaxVerifyTable.Rows.Count > 0 Then
            ' These are the counts of type 2 and type 0 rows with a positive percent. Below they
            ' decide whether a type 0 ledger adds its taxable column, so the same taxable amount
            ' is not summed once for each tax head.
            Dim rows() As DataRow = lcTaxVerifyTable.Select("gsttype=2 and percent>0")
            lcgsttaxcount = rows.Length

            rows = lcTaxVerifyTable.Select("gsttype=0 and percent>0")
            lcnongsttaxcount = rows.Length

            '----For verifying taxes are already filled in tax table or not
            For I As Integer = 0 To lcTaxVerifyTable.Rows.Count - 1 Step 1
                ' Rows for which MR_SameLedgerAsRowBefore returns True are skipped before any
                ' expression is added for them.
                If MR_SameLedgerAsRowBefore(lcTaxVerifyTable, I) Then Continue For
                ' Returns False at once when JK_ReSetProgressbar returns True. The same check runs
                ' again at the end of each pass.
                If JK_ReSetProgressbar("Verifying Your Tax... ", "Plz Wait...", 0, 0, "", -1) = True Then Return False
                pname = lcTaxVerifyTable.Rows(I).Item("pname").ToString
                ' Builds the tax-table column name from code and name: dots become @ and spaces
                ' are removed. For example, code 12 with name "S.G.S.T 2.5" reads column
                ' [12_S@G@S@T2@5].
                pname = pname.Replace(".", "@").Replace(" ", "")
                pcode = Val(lcTaxVerifyTable.Rows(I).Item("pcode").ToString)

                ' GST type picks the bucket: 0 goes to the State/UT sum, 2 to Central, 1 to
                ' Integrated and 4 to cess. A null type or any other type joins no bucket.
                If (Not IsDBNull(lcTaxVerifyTable.Rows(I).Item("gsttype"))) Then
                    If (lcTaxVerifyTable.Rows(I).Item("gsttype") = 0) Then
                        If (nongsttxtotamt = "") Then
                            ' Each column is wrapped so that a SUM over only nulls counts as 0. In
                            ' Access SQL, Null plus a number gives Null, which would otherwise
                            ' blank the whole total.
                            nongsttxtotamt = "iif(SUM([" & pcode & "_" & pname & "]) is null,0,SUM([" & pcode & "_" & pname & "]))"
                        Else
                            nongsttxtotamt = nongsttxtotamt & "+iif(SUM([" & pcode & "_" & pname & "]) is null,0,SUM([" & pcode & "_" & pname & "]))"
                        End If

                    End If
                    If (lcTaxVerifyTable.Rows(I).Item("gsttype") = 2) Then
                        If (gsttxtotamt = "") Then
                            gsttxtotamt = "iif(SUM([" & pcode & "_" & pname & "]) is null,0,SUM([" & pcode & "_" & pname & "]))"
                        Else
                            gsttxtotamt = gsttxtotamt & "+iif(SUM([" & pcode & "_" & pname & "]) is null,0,SUM([" & pcode & "_" & pname & "]))"
                        End If

                    End If
                    If (lcTaxVerifyTable.Rows(I).Item("gsttype") = 1) Then
                        If lcIGST1 = "" Then
                            lcIGST1 = "iif(SUM([" & pcode & "_" & pname & "]) is null,0,SUM([" & pcode & "_" & pname & "]))"
                        Else
                            lcIGST1 = lcIGST1 & "+iif(SUM([" & pcode & "_" & pname & "]) is null,0,SUM([" & pcode & "_" & pname & "]))"
                        End If

                    End If
                    If (lcTaxVerifyTable.Rows(I).Item("gsttype") = 4) Then
                        If (lcCESS1 = "") Then
                            lcCESS1 = "iif(SUM([" & pcode & "_" & pname & "]) is null,0,SUM([" & pcode & "_" & pname & "]))"
                        Else
                            lcCESS1 = lcCESS1 & "+iif(SUM([" & pcode & "_" & pname & "]) is null,0,SUM([" & pcode & "_" & pname & "]))"
                        End If

                    End If
                End If
                lcPnameTaxQry = "[ON AMT(T)]"

                ' While the taxable string is still empty, this branch starts both strings afresh.
                ' lcTaxQrySumString is therefore restarted until the first ledger that adds a
                ' taxable column.
                If lcTaxQryReplaceString = "" Then
                    lcTaxQrySumString = "iif(SUM([" & pcode & "_" & pname & "]) is null,0,SUM([" & pcode & "_" & pname & "]))"
                    If (Not IsDBNull(lcTaxVerifyTable.Rows(I).Item("gsttype"))) Then

                        ' A ledger adds its [code_ON_AMT_name] column when its type is 2 or 1, or
                        ' when it is type 0 and no positive type 2 row exists but a positive type
                        ' 0 row does. Type 4 never adds one. For example, with Central and State
                        ' ledgers both at 2.5 percent, only the Central ledger's taxable amount is
                        ' summed.
                        If ((lcTaxVerifyTable.Rows(I).Item("gsttype") = 2) Or (lcTaxVerifyTable.Rows(I).Item("gsttype") = 1) Or (lcTaxVerifyTable.Rows(I).Item("gsttype") = 0 And lcgsttaxcount = 0 And lcnongsttaxcount >= 1)) Then
                            lcTaxQryReplaceString = "iif(SUM([" & pcode & "_ON_AMT_" & pname & "]) is null,0,SUM([" & pcode & "_ON_AMT_" & pname & "]))"
                        Else
                            ' A type 0 ledger with a percent of 0, or with no percent (Val of an
                            ' empty string gives 0), also adds its taxable column.
                            If Val(lcTaxVerifyTable.Rows(I).Item("gsttype").ToString) = 0 And Val(lcTaxVerifyTable.Rows(I).Item("percent").ToString) = 0 Then
                                lcTaxQryReplaceString = "iif(SUM([" & pcode & "_ON_AMT_" & pname & "]) is null,0,SUM([" & pcode & "_ON_AMT_" & pname & "]))"
                            End If
                        End If
                    Else
                        ' A ledger with no structure row, and so a null type, always adds its
                        ' taxable column.
                        lcTaxQryReplaceString = "iif(SUM([" & pcode & "_ON_AMT_" & pname & "]) is null,0,SUM([" & pcode & "_ON_AMT_" & pname & "]))"
                    End If
                Else

                    ' Later ledgers are appended with a plus sign, so each string becomes a single
                    ' sum expression.
                    lcTaxQrySumString = lcTaxQrySumString & "+iif(SUM([" & pcode & "_" & pname & "]) is null,0,SUM([" & pcode & "_" & pname & "]))"
                    If (Not IsDBNull(lcTaxVerifyTable.Rows(I).Item("gsttype"))) Then
                        If ((lcTaxVerifyTable.Rows(I).Item("gsttype") = 2) Or (lcTaxVerifyTable.Rows(I).Item("gsttype") = 1) Or (lcTaxVerifyTable.Rows(I).Item("gsttype") = 0 And lcgsttaxcount = 0 And lcnongsttaxcount >= 1)) Then
                            lcTaxQryReplaceString = lcTaxQryReplaceString & "+iif(SUM([" & pcode & "_ON_AMT_" & pname & "]) is null,0,SUM([" & pcode & "_ON_AMT_" & pname & "]))"
                        Else
                            If Val(lcTaxVerifyTable.Rows(I).Item("gsttype").ToString) = 0 And Val(lcTaxVerifyTable.Rows(I).Item("percent").ToString) = 0 Then
                                lcTaxQryReplaceString = lcTaxQryReplaceString & "+iif(SUM([" & pcode & "_ON_AMT_" & pname & "]) is null,0,SUM([" & pcode & "_ON_AMT_" & pname & "]))"
                            End If
                        End If
                    Else
                        lcTaxQryReplaceString = lcTaxQryReplaceString & "+iif(SUM([" & pcode & "_ON_AMT_" & pname & "]) is null,0,SUM([" & pcode & "_ON_AMT_" & pname & "]))"
                    End If
                End If

                If JK_ReSetProgressbar("Verifying Your Tax... ", "Plz Wait...", 0, 0, "", -1) = True Then Return False
            Next

            ' Second pass: each structure name becomes the alias for its GST type's bucket. When
            ' several structures share a type, the last row read wins.
            lcExpQry = "select distinct taxplanstructure.StructureName,taxplanstructure.gsttype from taxplanstructure"
            lcTaxVerifyTable = pmsFillTable(lcExpQry, asCon)
            Gstr1AutoPerfLog("PHASE tax-verify structures rows=" & lcTaxVerifyTable.Rows.Count.ToString())
            If (lcTaxVerifyTable.Rows.Count > 0) Then
                For I As Integer = 0 To lcTaxVerifyTable.Rows.Count - 1 Step 1

                    If JK_ReSetProgressbar("Verifying Your Tax... ", "Plz Wait...", 0, 0, "", -1) = True Then
                        Return False
                    End If


                    If (Not IsDBNull(lcTaxVerifyTable.Rows(I).Item("gsttype"))) Then
                        If (lcTaxVerifyTable.Rows(I).Item("gsttype") = 0) Then
                            lcSGST = "[" & lcTaxVerifyTable.Rows(I).Item("StructureName").ToString & "]"
                        End If
                        If (lcTaxVerifyTable.Rows(I).Item("gsttype") = 2) Then
                            lcCGST = "[" & lcTaxVerifyTable.Rows(I).Item("StructureName").ToString & "]"
                        End If
                        If (lcTaxVerifyTable.Rows(I).Item("gsttype") = 1) Then
                            lcIGST = "[" & lcTaxVerifyTable.Rows(I).Item("StructureName").ToString & "]"
                        End If
                        If (lcTaxVerifyTable.Rows(I).Item("gsttype") = 4) Then
                            lcCESS = "[" & lcTaxVerifyTable.Rows(I).Item("StructureName").ToString & "]"
                        End If
                    End If

                Next
            End If

            ' An empty bucket becomes a literal 0 column, and its outer term is the number 0
            ' stored as the string "0". The outer total expression therefore still has all five
            ' terms.
            If gsttxtotamt = "" Then
                gsttxtotamt = "0 AS " & lcCGST
                lcCSGSTFNQ = 0
            Else
                gsttxtotamt = "(" & gsttxtotamt & ") AS " & lcCGST
                ' Otherwise the inner query exposes the bucket under its alias, and the outer
                ' query sums that alias over all rows of mrsql3.
                lcCSGSTFNQ = "SUM(mrsql3." & lcCGST & ")"
            End If

            If nongsttxtotamt = "" Then
                nongsttxtotamt = "0 AS " & lcSGST
                lcSSGSTFNQ = 0
            Else
                nongsttxtotamt = "(" & nongsttxtotamt & ") AS " & lcSGST
                lcSSGSTFNQ = "SUM(mrsql3." & lcSGST & ")"
            End If

            If lcIGST1 = "" Then
                lcIGST1 = "0 AS " & lcIGST
                lcIGST1FNQ = 0
            Else
                lcIGST1 = "(" & lcIGST1 & ") AS " & lcIGST
                lcIGST1FNQ = "SUM(mrsql3." & lcIGST & ")"
            End If

            If lcCESS1 = "" Then
                lcCESS1 = "0 AS " & lcCESS
                lcCESS1FNQ = 0
            Else
                lcCESS1 = "(" & lcCESS1 & ") AS " & lcCESS
                lcCESS1FNQ = "SUM(mrsql3." & lcCESS & ")"
            End If

            ' The taxable columns become the single [ON AMT(T)] column. The earlier sum of plain
            ' tax columns is replaced by the outer SUM of that alias, so tax amounts are counted
            ' only through the four buckets.
            lcTaxQryReplaceString = "(" & lcTaxQryReplaceString & ") AS " & lcPnameTaxQry
            lcTaxQrySumString = "SUM(mrsql3." & lcPnameTaxQry & ")"
        End If

        Dim lcStrAcNam As String = ""
        Dim lcBillQry As String = String.Empty
        ' An empty BillNo checks every sale in the period; otherwise only the listed invoices are
        ' checked.
        If BillNo.Length > 0 Then
            ' The outer select adds the taxable, Integrated, Central, State/UT and cess sums into
            ' [Total Value]. The inner rows are the period's sale lines joined to their tax-table
            ' rows. Fast picks either a join on RecPos or a join on invoice, product, batch and
            ' product position, with null positions read as 0. mrsql4 is grouped by taxname, so it
            ' matches at most one row and cannot multiply the sums.
            lcBillQry = "Select  " & lcTaxQrySumString & " + " & lcIGST1FNQ & " + " & lcCSGSTFNQ & " + " & lcSSGSTFNQ & " + " & lcCESS1FNQ & " AS [Total Value]  " &
            " from (  " &
            "Select distinct 'S' as doctype,sale.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,party.SEZTYPE,  " &
            "StateMaster.StateName, sale.gross,product.pno1 as ProductCode,  product.pname as ProductName,  SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos,product.gstProdCategory, saledetail.batchno,  saledetail.quantity," & lcTaxQryReplaceString & "," & gsttxtotamt & "," & nongsttxtotamt & "," & lcIGST1 & "," & lcCESS1 &
            " from (((( (Select * from sale where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) as sale   left join Sale_TaxAc on sale.invno=Sale_TaxAc.invno )left join party on sale.pcode=party.pcode)left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode)  left JOIN SALEDETAIL ON " &
            If(Fast, "SALE_TAXaC.RecPos = saledetail.recpos", "(SALE_TAXaC.INVNO=SALEDETAIL.INVNO AND SALE_TAXaC.PNO1=SALEDETAIL.PNO1 AND SALE_TAXaC.BATCHNO=SALEDETAIL.BATCHNO and iif(sale_taxac.prodpos is null,0,sale_taxac.prodpos)=iif(saledetail.productpos is null,0,saledetail.productpos))") &
            ")  left join product on Saledetail.pno1=product.pno1  where  (product.gstProdCategory=1 or product.gstProdCategory=0 or product.gstProdCategory is null )" &
            " AND saledetail.quantity > 0 And sale.invno in (" & BillNo & ")" &
            " group by SALE.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode , party.pname , party.bstno, party.STATECODE,party.SEZTYPE,  " &
            "StateMaster.StateName, sale.gross,product.pno1,  Product.pname ,SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos,product.gstProdCategory, saledetail.batchno,  saledetail.quantity ,  " &
            "saledetail.freequantity , saledetail.repqty, saledetail.tax , saledetail.discountrs, saledetail.DisForNet" &
            ")  as mrsql3 " &
            " left join (select taxname,first(LessPerOnAmt) as lponamt, sum(txpercnt) as taxwprcnt" &
            " from (  select distinct  taxplan.taxname,taxplan.LessPerOnAmt,taxplan.orderby,iif((taxplanstructure.GSTTYPE=0 or taxplanstructure.GSTTYPE=1 or taxplanstructure.GSTTYPE=2),taxplan.percent,0) as txpercnt " &
            " ,party.pname as tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party on taxplan.account=party.pcode)" &
            " LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby)  group by taxname) as mrsql4 on mrsql3.taxper=mrsql4.taxname "
        Else
            ' This is the same query without the invoice filter.
            lcBillQry = "Select  " & lcTaxQrySumString & " + " & lcIGST1FNQ & " + " & lcCSGSTFNQ & " + " & lcSSGSTFNQ & " + " & lcCESS1FNQ & " AS [Total Value]  " &
            " from (  " &
            "Select distinct 'S' as doctype,sale.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,party.SEZTYPE,  " &
            "StateMaster.StateName, sale.gross,product.pno1 as ProductCode,  product.pname as ProductName,  SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos,product.gstProdCategory, saledetail.batchno,  saledetail.quantity," & lcTaxQryReplaceString & "," & gsttxtotamt & "," & nongsttxtotamt & "," & lcIGST1 & "," & lcCESS1 &
            " from (((( (Select * from sale where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) as sale   left join Sale_TaxAc on sale.invno=Sale_TaxAc.invno )left join party on sale.pcode=party.pcode)left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode)  left JOIN SALEDETAIL ON " &
            If(Fast, "SALE_TAXaC.RecPos = saledetail.recpos", "(SALE_TAXaC.INVNO=SALEDETAIL.INVNO AND SALE_TAXaC.PNO1=SALEDETAIL.PNO1 AND SALE_TAXaC.BATCHNO=SALEDETAIL.BATCHNO and iif(sale_taxac.prodpos is null,0,sale_taxac.prodpos)=iif(saledetail.productpos is null,0,saledetail.productpos))") &
            ")  left join product on Saledetail.pno1=product.pno1  where  (product.gstProdCategory=1 or product.gstProdCategory=0 or product.gstProdCategory is null )" &
            " AND saledetail.quantity > 0  " & "" &
            " group by SALE.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode , party.pname , party.bstno, party.STATECODE,party.SEZTYPE,  " &
            "StateMaster.StateName, sale.gross,product.pno1,  Product.pname ,SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos,product.gstProdCategory, saledetail.batchno,  saledetail.quantity ,  " &
            "saledetail.freequantity , saledetail.repqty, saledetail.tax , saledetail.discountrs, saledetail.DisForNet" &
            ")  as mrsql3 " &
            " left join (select taxname,first(LessPerOnAmt) as lponamt, sum(txpercnt) as taxwprcnt" &
            " from (  select distinct  taxplan.taxname,taxplan.LessPerOnAmt,taxplan.orderby,iif((taxplanstructure.GSTTYPE=0 or taxplanstructure.GSTTYPE=1 or taxplanstructure.GSTTYPE=2),taxplan.percent,0) as txpercnt " &
            " ,party.pname as tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party on taxplan.account=party.pcode)" &
            " LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby)  group by taxname) as mrsql4 on mrsql3.taxper=mrsql4.taxname "
        End If

        ' Returns False here, before either total query runs, when JK_ReSetProgressbar returns
        ' True.
        If JK_ReSetProgressbar("Verifying Your Tax... ", "Plz Wait...", 0, 0, "", -1) = True Then Exit Function

        Dim lcbilltotal As DataTable = New DataTable
        Gstr1AutoPerfLog("START tax-verify total-tax-query")
        lcbilltotal = pmsFillTable(lcBillQry, asCon.ConnectionString)
        Gstr1AutoPerfLog("END tax-verify total-tax-query rows=" & If(lcbilltotal Is Nothing, 0, lcbilltotal.Rows.Count).ToString())

        ' A missing result table, no rows or a DBNull total all give lcTotVal = 0.
        If (((lcbilltotal IsNot Nothing) AndAlso (lcbilltotal.Rows.Count > 0))) Then
            If Not IsDBNull(lcbilltotal.Rows(0).Item(0)) Then
                lcTotVal = Val(lcbilltotal.Rows(0).Item(0))
            Else
                lcTotVal = 0
            End If
        Else
            lcTotVal = 0
        End If


        ' This is the reference total: each saledetail line's amount less discount plus tax, over
        ' the same period, product categories and positive quantities. Dates are written month
        ' first with literal slashes inside # marks, which is the Access date literal form on any
        ' machine date setting.
        lcExpQry = "Select sum((saledetail.amount-saledetail.discount)+saledetail.tax) as [Total Value]" &
        " from (sale left join saledetail on sale.invno=saledetail.invno)left join product on saledetail.pno1=product.pno1" &
        " where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#" &
        " and (product.gstProdCategory=1 or product.gstProdCategory=0 or product.gstProdCategory is null ) AND saledetail.quantity > 0 "
        If BillNo.Length > 0 Then
            lcExpQry = "Select sum((saledetail.amount-saledetail.discount)+saledetail.tax) as [Total Value]" &
            " from (sale left join saledetail on sale.invno=saledetail.invno)left join product on saledetail.pno1=product.pno1" &
            " where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#" &
            " and (product.gstProdCategory=1 or product.gstProdCategory=0 or product.gstProdCategory is null ) AND saledetail.quantity > 0 AND sale.invno in (" & BillNo & ")"
        End If

        ' The reference table is cleared, disposed and replaced before the fill.
        lcSaleTotalValueTable.Clear()
        lcSaleTotalValueTable.Columns.Clear()
        lcSaleTotalValueTable.Dispose()
        lcSaleTotalValueTable = New DataTable()
        Gstr1AutoPerfLog("START tax-verify total-sale-query")
        lcSaleTotalValueTable = pmsFillTable(lcExpQry, asCon)
        Gstr1AutoPerfLog("END tax-verify total-sale-query rows=" & lcSaleTotalValueTable.Rows.Count.ToString())
        ' A null sum turns into an empty string, which Val reads as 0.
        If lcSaleTotalValueTable.Rows.Count > 0 Then lcCustNoOfAcct = Val(lcSaleTotalValueTable.Rows(0).Item(0).ToString())

        ' Passes when the tax-table total is at most 50 below the reference, and any higher total
        ' passes too. For example, with a reference of 10000, a total of 9960 passes because 9960
        ' >= 9950, while 9940 fails.
        If lcTotVal >= lcCustNoOfAcct - 50 Then
            JK_CloseProgressbar(True)
            Return True
        Else
            JK_CloseProgressbar(True)
            Return False
        End If

' Reached only through On Error. It closes the progress bar and returns False.
ErrVerifyTax:
        JK_CloseProgressbar(True)
        Return False
    End Function
End Module
