' Builds the B2B invoice detail of a GSTR-1 report: sales to parties with a non-empty bstno, dated
' within P_Dt1 to P_Dt2, returned as one row per invoice and tax rate. The method may first show
' the JK_FrmCusparty selection form and read its check boxes. It then reads tax ledgers (party
' accounttype 20) and turns each one into Access SQL sum expressions, grouped by gsttype, for tax
' and taxable amounts. These expressions are spliced into one grouped query over sale, Sale_TaxAc,
' SALEDETAIL, product and party. The result replaces the "B2B DETAIL" table in the module-level
' gsthsn DataSet, and when pflag is set it is also copied into dtMain with totals in row 1.
Imports System.Data
Imports System.Data.OleDb
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports Microsoft.Win32

Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' asCon serves every query. The product-category flags are applied in a fixed order, so the
    ''' last true flag wins. FromDate and ToDate are overwritten before use, and dtMain is written
    ''' to only when pflag is True.
    ''' </summary>
    Private Sub MR_B2BGSTREPORT_Vr1_5(dtMain As DataTable, FromDate As Date, ToDate As Date, prjname As String, asCon As OleDbConnection, Optional useCusParty As Boolean = True, Optional ExNilAll As Boolean = False, Optional ExNilHsn As Boolean = False, Optional ExAll As Boolean = False, Optional ExHsn As Boolean = False, Optional NilAll As Boolean = False, Optional NilHsn As Boolean = False, Optional NonGstAll As Boolean = False, Optional NonGstHsn As Boolean = False, Optional NonOpt As Boolean = False, Optional pflag As Boolean = False)
            ' A failing step, such as a failed query or a missing grid row, ends the report with
            ' its message.
            On Error GoTo DataFailed
            Dim sqlstr, sqlstr1, sqlstr2, sqlstr3 As String
            Dim sqlrs, sqlrs3, sqlrs4 As New DataTable
            Dim row1 As DataRow
            Dim i, multigst, nil, hsn As Integer
            Dim where1, where2, CustBuyType, CustBuyType1, sqlfld, oldpname, newpname, oldpname1, sql1, srno, billdate, cname As String
            Dim cin, cpan, ccompcsno, cgst, csgst, cigst, ccess, cutgst, ctax, ctax1, ctax2, ctax3, ctax4, cformxx As String

            Dim dtBDetail As New DataTable

            Dim igst3, sgst2, gst1, gst2, bilgst As String

            Dim pcode, da, da1 As Long

            Dim dtTaxPlan, dtTaxPlanStr, dtParty, dtCompany, dtPt, dtSP As New DataTable
            dtTaxPlan = pmsFillTable("Select * from taxplan", asCon)
            dtTaxPlanStr = pmsFillTable("select * from taxplanstructure", asCon)
            dtParty = pmsFillTable("select * from Party", asCon)
            dtCompany = pmsFillTable("select * from Company", asCon)

            Dim cust As String = ""


            ' The query's date range comes from P_Dt1 and P_Dt2, which replace whatever dates were
            ' passed in.
            FromDate = P_Dt1
            ToDate = P_Dt2

            ' multigst and hsn keep these defaults unless the selection form or the project branch
            ' below sets them.
            multigst = 1 : where2 = "" : CustBuyType1 = "" : nil = 0 : hsn = 0
            cin = "" : cformxx = "" : gst2 = "" : cpan = "" : ccompcsno = ""

            ' With useCusParty set, the project name chooses which list JK_LoadCusparty shows, and
            ' the ticks in the first grid column are read back before the form is closed.
            If useCusParty Then
                ' Ask Product Type
                If UCase(prjname) = "PMS" Or UCase(prjname) = "JMS" Then
                    CustBuyType = "|SL|SALE,TRANSFEROUT" : sqlstr1 = "Select All" : sqlstr2 = "1000" : sqlstr3 = "1"
                    'determine row
                    JK_ModCusparty.JK_LoadCusparty(CustBuyType, 1, sqlstr1, sqlstr2, sqlstr3, 1, asCon, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)
                    ' When the form reports JK_Close, the method returns before any query runs, so
                    ' gsthsn and dtMain stay as they were.
                    If JK_FrmCusparty.JK_Close Then Exit Sub
                    ' The ticks in rows 0 and 1 map to multigst: both gives 3, only row 0 gives 1,
                    ' only row 1 gives 2, and neither leaves the default of 1.
                    If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True And JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                        multigst = 3
                    Else
                        If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
                            multigst = 1
                        Else
                            If JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                                multigst = 2
                            End If
                        End If
                    End If
                    ' The grid is read before Close because the values come from the form's own
                    ' DataGridView.
                    JK_FrmCusparty.Close()
                ElseIf UCase(prjname) = "TRA" Then  ' Ask Product Type
                    CustBuyType = "|SL|BILL,CONSIGNMENT" : sqlstr1 = "Select All" : sqlstr2 = "1000" : sqlstr3 = "1"
                    'determine row
                    JK_ModCusparty.JK_LoadCusparty(CustBuyType, 1, sqlstr1, sqlstr2, sqlstr3, 1, asCon, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)
                    If JK_FrmCusparty.JK_Close Then Exit Sub
                    ' The TRA list uses the same two-row mapping to multigst as PMS and JMS.
                    If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True And JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                        multigst = 3
                    Else
                        If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
                            multigst = 1
                        Else
                            If JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                                multigst = 2
                            End If
                        End If
                    End If
                    JK_FrmCusparty.Close()
                ElseIf UCase(prjname) = "HMS" Then
                    CustBuyType = "|SL|CHECKOUT,RESTAURENT,FOOD&SERVICE" : sqlstr1 = "Select All" : sqlstr2 = "1000" : sqlstr3 = "1"
                    'determine row
                    JK_ModCusparty.JK_LoadCusparty(CustBuyType, 1, sqlstr1, sqlstr2, sqlstr3, 1, asCon, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)
                    If JK_FrmCusparty.JK_Close Then Exit Sub
                    ' The three ticks act as bits: row 0 is worth 4, row 1 is 2 and row 2 is 1.
                    ' For example, rows 0 and 2 give 5, and no ticks at all gives 7, the same as
                    ' all three.
                    If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
                        If JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                            If JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True Then
                                hsn = 7
                            Else
                                hsn = 6
                            End If
                        Else
                            If JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True Then
                                hsn = 5
                            Else
                                hsn = 4
                            End If
                        End If
                    Else
                        If JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                            If JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True Then
                                hsn = 3
                            Else
                                hsn = 2
                            End If

                        Else
                            If JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True Then
                                hsn = 1
                            Else
                                hsn = 7
                            End If
                        End If
                    End If
                    JK_FrmCusparty.Close()
                End If
            Else
                ' for other projects
                If UCase(prjname) = "PMS" Or UCase(prjname) = "JMS" Or UCase(prjname) = "TRA" Then
                    multigst = 1
                ElseIf UCase(prjname) = "HMS" Then
                    hsn = 7
                End If
            End If

            Dim dtSale, dtptotal, sqlrs2, dtOP, dtQp As New DataTable
            sql1 = "" : where1 = "" : sqlfld = "" : oldpname = "" : newpname = ""
            srno = "" : billdate = "" : oldpname1 = ""
            ' sql1 adds gstProdCategory values to the base filter of 0, 1 or null. Because the
            ' checks run in sequence, a later true flag overwrites an earlier one; for example,
            ' ExAll plus NilAll leaves only category 2 added.
            If ExNilAll Then
                sql1 = " or product.gstProdCategory=3 or product.gstProdCategory=2 "
            End If
            ' The Hsn variants and NonOpt reset sql1 and the other splice strings to empty, which
            ' cancels any category that an earlier All flag added.
            If ExNilHsn Then
                sql1 = "" : where1 = "" : sqlfld = "" : oldpname = "" : newpname = ""
                srno = "" : billdate = "" : oldpname1 = ""
            End If
            If ExAll Then
                sql1 = " or product.gstProdCategory=3 "
            End If
            If ExHsn Then
                sql1 = "" : where1 = "" : sqlfld = "" : oldpname = "" : newpname = ""
                srno = "" : billdate = "" : oldpname1 = ""
            End If
            If NilAll Then
                sql1 = " or product.gstProdCategory=2 "
            End If
            If NilHsn Then
                sql1 = "" : where1 = "" : sqlfld = "" : oldpname = "" : newpname = ""
                srno = "" : billdate = "" : oldpname1 = ""
            End If
            If NonGstAll Then
                sql1 = " or product.gstProdCategory=4 "
            End If
            If NonGstHsn Then
                sql1 = "" : where1 = "" : sqlfld = "" : oldpname = "" : newpname = ""
                srno = "" : billdate = "" : oldpname1 = ""
            End If
            If NonOpt Then
                sql1 = "" : where1 = "" : sqlfld = "" : oldpname = "" : newpname = ""
                srno = "" : billdate = "" : oldpname1 = ""
            End If

            ' These are default column aliases. gst1 names the gsttype 2 sum, sgst2 the gsttype 0
            ' sum, bilgst the gsttype 1 sum and igst3 the gsttype 4 sum; structure names read
            ' below replace them.
            gst1 = "[CGST]" : sgst2 = "[SGST]" : bilgst = "[IGST]" : igst3 = "[CESS]"

            'start new 
            Dim cog, cog1, cessexstr As String

            ' da counts gsttype 2 ledger rows with a positive percent, and da1 counts gsttype 0
            ' ones. Together they decide whether gsttype 0 taxable amounts are summed.
            da = 0 : da1 = 0

            ' Ordering by pcode and percent keeps every row of one ledger together, which the
            ' adjacent-row skip in the loop relies on.
            cog = "select pname,pcode,percent,gsttype from(select distinct party.pname,party.pcode,taxplan.percent,taxplanstructure.StructureName,taxplanstructure.gsttype from ( party left join taxplan on party.pcode=taxplan.account) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where accounttype=20) order by pcode,percent"

            dtSP = pmsFillTable(cog, asCon)

            If dtSP.Rows.Count > 0 Then
                Dim rowcnt() As DataRow
                rowcnt = dtSP.Select("gsttype=2 and percent>0")
                da = rowcnt.Length
                rowcnt = dtSP.Select("gsttype=0 and percent>0")
                da1 = rowcnt.Length

                i = 0

                Do While i <= (dtSP.Rows.Count - 1)
                    ' Rows for which MR_SameLedgerAsRowBefore returns True add nothing, so each
                    ' ledger contributes its column terms at most once per run of adjacent rows.
                    If MR_SameLedgerAsRowBefore(dtSP, i) Then
                        i = i + 1
                        Continue Do
                    End If

                    cname = dtSP.Rows(i)("pname").ToString 'pname

                    ' The ledger's column name is pcode, an underscore and the cleaned name. For
                    ' example, pcode 105 with the name "Out. Tax 9" gives [105_Out@Tax9], and its
                    ' taxable column is [105_ON_AMT_Out@Tax9].
                    cname = cname.Replace(".", "@").Replace(" ", "")

                    pcode = Val(dtSP.Rows(i)("pcode").ToString)
                    ' A ledger with a null gsttype joins none of the four tax sums, but it still
                    ' reaches the taxable-amount branch below.
                    If IsDBNull(dtSP.Rows(i)("gsttype")) Then
                    Else
                        ' These strings start as Nothing, which VB's = treats as equal to "", so
                        ' the first term is written without a leading plus. Each term maps a null
                        ' SUM to 0 so that one empty column does not null the whole total.
                        If dtSP.Rows(i)("gsttype") = 0 Then
                            If csgst = "" Then
                                csgst = "iif(SUM([" & pcode & "_" & cname & "]) is null,0,SUM([" & pcode & "_" & cname & "]))"
                            Else
                                csgst = csgst & "+iif(SUM([" & pcode & "_" & cname & "]) is null,0,SUM([" & pcode & "_" & cname & "]))"
                            End If

                        End If
                        If dtSP.Rows(i)("gsttype") = 2 Then
                            If cgst = "" Then
                                cgst = "iif(SUM([" & pcode & "_" & cname & "]) is null,0,SUM([" & pcode & "_" & cname & "]))"
                            Else
                                cgst = cgst & "+iif(SUM([" & pcode & "_" & cname & "]) is null,0,SUM([" & pcode & "_" & cname & "]))"
                            End If

                        End If
                        If dtSP.Rows(i)("gsttype") = 1 Then
                            If cigst = "" Then
                                cigst = "iif(SUM([" & pcode & "_" & cname & "]) is null,0,SUM([" & pcode & "_" & cname & "]))"
                            Else
                                cigst = cigst & "+iif(SUM([" & pcode & "_" & cname & "]) is null,0,SUM([" & pcode & "_" & cname & "]))"
                            End If
                        End If

                        If dtSP.Rows(i)("gsttype") = 4 Then
                            If ccess = "" Then
                                ccess = "iif(SUM([" & pcode & "_" & cname & "]) is null,0,SUM([" & pcode & "_" & cname & "]))"
                            Else
                                ccess = ccess & "+iif(SUM([" & pcode & "_" & cname & "]) is null,0,SUM([" & pcode & "_" & cname & "]))"
                            End If
                        End If
                    End If

                    cutgst = "[ON AMT(T)]"


                    ' cog1 collects the ON_AMT columns that make up the taxable value; ctax1 is
                    ' built in step with it. While cog1 is still empty, ctax1 is restarted on the
                    ' next ledger.
                    If cog1 = "" Then
                        ctax1 = "iif(SUM([" & pcode & "_" & cname & "])is null,0,SUM([" & pcode & "_" & cname & "]))"
                        If IsDBNull(dtSP.Rows(i)("gsttype")) = True Then
                            cog1 = "iif(SUM([" & pcode & "_ON_AMT_" & cname & "]) is null,0,SUM([" & pcode & "_ON_AMT_" & cname & "]))"
                        Else
                            ' gsttype 2 and 1 ledgers always add their taxable column. A gsttype 0
                            ' ledger with a positive percent adds it only when no gsttype 2 ledger
                            ' has a positive percent: with one 9% type-2 ledger and one 9% type-0
                            ' ledger, da is 1, so only the type-2 amount is counted. gsttype 4
                            ' ledgers never add it.
                            If dtSP.Rows(i)("gsttype") = 2 Or dtSP.Rows(i)("gsttype") = 1 Or (dtSP.Rows(i)("gsttype") = 0 And da = 0 And da1 >= 1) Then
                                cog1 = "iif(SUM([" & pcode & "_ON_AMT_" & cname & "]) is null,0,SUM([" & pcode & "_ON_AMT_" & cname & "]))"
                            ElseIf Val(dtSP.Rows(i)("gsttype").ToString) = 0 And Val(dtSP.Rows(i)("percent").ToString) = 0 Then
                                cog1 = "iif(SUM([" & pcode & "_ON_AMT_" & cname & "]) is null,0,SUM([" & pcode & "_ON_AMT_" & cname & "]))"
                            End If
                        End If
                    Else
                        ctax1 = ctax1 & "+iif(SUM([" & pcode & "_" & cname & "])is null,0,SUM([" & pcode & "_" & cname & "]))"

                        If IsDBNull(dtSP.Rows(i)("gsttype")) = True Then
                            cog1 = cog1 & "+iif(SUM([" & pcode & "_ON_AMT_" & cname & "]) is null,0,SUM([" & pcode & "_ON_AMT_" & cname & "]))"
                        Else
                            If dtSP.Rows(i)("gsttype") = 2 Or dtSP.Rows(i)("gsttype") = 1 Or (dtSP.Rows(i)("gsttype") = 0 And da = 0 And da1 >= 1) Then
                                cog1 = cog1 & "+iif(SUM([" & pcode & "_ON_AMT_" & cname & "]) is null,0,SUM([" & pcode & "_ON_AMT_" & cname & "]))"
                            ElseIf Val(dtSP.Rows(i)("gsttype").ToString) = 0 And Val(dtSP.Rows(i)("percent").ToString) = 0 Then
                                cog1 = cog1 & "+iif(SUM([" & pcode & "_ON_AMT_" & cname & "]) is null,0,SUM([" & pcode & "_ON_AMT_" & cname & "]))"
                            End If
                        End If
                    End If

                    i = i + 1

                Loop

                ' Each gsttype's alias becomes the structure name read for it; if several names
                ' share a gsttype, the last row read wins.
                cog = "select distinct taxplanstructure.StructureName,taxplanstructure.gsttype from taxplanstructure"

                dtSP = pmsFillTable(cog, asCon)
                If dtSP.Rows.Count > 0 Then
                    i = 0
                    Do While i <= (dtSP.Rows.Count - 1)
                        If IsDBNull(dtSP.Rows(i)("gsttype")) Then
                        Else
                            If dtSP.Rows(i)("gsttype") = 0 Then
                                sgst2 = "[" & dtSP.Rows(i)("StructureName").ToString & "]"
                            End If
                            If dtSP.Rows(i)("gsttype") = 2 Then
                                gst1 = "[" & dtSP.Rows(i)("StructureName").ToString & "]"
                            End If
                            If dtSP.Rows(i)("gsttype") = 1 Then
                                bilgst = "[" & dtSP.Rows(i)("StructureName").ToString & "]"
                            End If
                            If dtSP.Rows(i)("gsttype") = 4 Then
                                igst3 = "[" & dtSP.Rows(i)("StructureName").ToString & "]"
                            End If

                        End If
                        i = i + 1
                    Loop
                End If

                ' Each sum is wrapped as "(terms) AS [alias]", or "0 AS [alias]" when no ledger
                ' matched. The matching outer expression is SUM([alias]) or the literal 0.
                If cgst = "" Then
                    cgst = "0" & " AS " & gst1
                    cessexstr = 0
                Else
                    cgst = "(" & cgst & ")" & " AS " & gst1
                    cessexstr = "SUM(" & gst1 & ")"
                End If

                If csgst = "" Then
                    csgst = "0" & " AS " & sgst2
                    ctax3 = 0
                Else
                    csgst = "(" & csgst & ")" & " AS " & sgst2
                    ctax3 = "SUM(" & sgst2 & ")"
                End If

                If cigst = "" Then
                    cigst = "0" & " AS " & bilgst
                    ctax4 = 0
                Else
                    cigst = "(" & cigst & ")" & " AS " & bilgst
                    ctax4 = "SUM(" & bilgst & ")"
                End If

                If ccess = "" Then
                    ccess = "0" & " AS " & igst3
                    ctax2 = 0
                Else
                    ccess = "(" & ccess & ")" & " AS " & igst3
                    ctax2 = "SUM(" & igst3 & ")"
                End If

                ' ctax sums the per-line taxable amount into the report's Taxable Value, and ctax2
                ' does the same for the cess column to give Cess Amount.
                cog1 = "(" & cog1 & ")" & " AS " & cutgst
                ctax = "SUM(" & cutgst & ")"

            End If
            ' The inner query mrsql3 yields one row per sale line. SALEDETAIL is matched on invno,
            ' pno1, batchno and position, with a null position treated as 0. Only lines with
            ' quantity above 0 for a party with a non-empty bstno are kept. The date literals use
            ' escaped slashes, so the Access #MM/dd/yyyy# form does not depend on the culture's
            ' date separator.
            sqlstr = ""
            ' mrsql4 gives each taxname its rate as the sum of the percents of its gsttype 0, 1
            ' and 2 ledgers with applicablefor=1, so 9 plus 9 gives 18. Grouping by invoice and
            ' that rate yields one row per rate within an invoice. The applicable percent is 100
            ' minus LessPerOnAmt when that value is positive, and blank otherwise.
            sqlstr = "Select bstno as [GSTIN/UIN of Recipient] ,PartyName as [Receiver Name],invno as [Invoice Number],Format(invdate,'dd-MMM-yy') as [Invoice date], gross as [Invoice Value],STATECODE & ' - ' & StateName as [Place Of Supply],'N' as [Reverse Charge],iif(val(FIRST(lponamt))>0,(100-FIRST(lponamt)),'') as [Applicable % of Tax Rate],'Regular' as [Invoice Type],'' as [E-Commerce GSTIN],mrsql4.taxwprcnt as [Rate], " & ctax & " as [Taxable Value], " & ctax2 & " as [Cess Amount] from(  Select distinct 'S' as doctype,sale.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, sale.gross,product.pno1 as ProductCode, " & _
                " product.pname as ProductName, " & _
                " SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos,product.gstProdCategory, saledetail.batchno,  saledetail.quantity," & cog1 & "," & ccess & " from (((( sale left join Sale_TaxAc on sale.invno=Sale_TaxAc.invno )left join party on sale.pcode=party.pcode)left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode)  left JOIN SALEDETAIL ON (SALE_TAXaC.INVNO=SALEDETAIL.INVNO AND SALE_TAXaC.PNO1=SALEDETAIL.PNO1 AND SALE_TAXaC.BATCHNO=SALEDETAIL.BATCHNO and iif(sale_taxac.prodpos is null,0,sale_taxac.prodpos)=iif(saledetail.productpos is null,0,saledetail.productpos)))  left join product on Saledetail.pno1=product.pno1 where party.bstno <>'' and sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and (product.gstProdCategory=1 or product.gstProdCategory=0 " & sql1 & " " & where1 & " " & sqlfld & "  or product.gstProdCategory is null ) AND saledetail.quantity > 0  group by SALE.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, sale.gross,product.pno1, " & _
                " Product.pname ,SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos,product.gstProdCategory, saledetail.batchno,  saledetail.quantity ,  saledetail.freequantity , saledetail.repqty, saledetail.tax , saledetail.discountrs, saledetail.DisForNet" & _
                " ) as mrsql3  left join (select taxname,first(LessPerOnAmt) as lponamt, sum(txpercnt) as taxwprcnt from (  select distinct  taxplan.taxname,taxplan.LessPerOnAmt,taxplan.orderby,iif((taxplanstructure.GSTTYPE=0 or taxplanstructure.GSTTYPE=1 or taxplanstructure.GSTTYPE=2),taxplan.percent,0) as txpercnt  ,party.pname as tx, " & _
                                 " taxplanstructure.GSTTYPE from (  taxplan inner join party on taxplan.account=party.pcode) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby)  group by taxname) as mrsql4 on mrsql3.taxper=mrsql4.taxname group by bstno ,  PartyName,invdate,invno, STATECODE,  StateName, gross,mrsql4.taxwprcnt,seriesname,csno order by invdate,seriesname,csno,mrsql4.taxwprcnt"

            ' The previous table is cleared and replaced, not reused, so columns from an earlier
            ' run cannot linger.
            sqlrs2.Clear()
            sqlrs2.Columns.Clear()
            sqlrs2.Dispose()

            sqlrs2 = New DataTable
            sqlrs2 = pmsFillTable(sqlstr, asCon)
            ' Null strings become "" and null doubles become 0, so later copies and Val calls see
            ' plain values.
            For Each row As DataRow In sqlrs2.Rows
                For Each col As DataColumn In sqlrs2.Columns
                    If col.DataType Is GetType(String) AndAlso IsDBNull(row(col)) Then
                        row(col) = String.Empty
                    ElseIf col.DataType Is GetType(Double) AndAlso IsDBNull(row(col)) Then
                        row(col) = 0
                    End If
                Next
            Next
            ' Other code finds the result in gsthsn under the name "B2B DETAIL".
            sqlrs2.TableName = "B2B DETAIL"
            ' gsthsn must already exist; a table named "B2B DETAIL" from an earlier run is
            ' replaced, because DataSet rejects a duplicate table name.
            If gsthsn.Tables.Contains("B2B DETAIL") Then gsthsn.Tables.Remove("B2B DETAIL")
            gsthsn.Tables.Add(sqlrs2)

            If pflag Then
                ' This new row and the rows added below give dtMain room for the summary in row 1
                ' and details from row 3 onward.
                row1 = dtMain.NewRow
                dtMain.Rows.Add(row1)

                Dim rcount, icount As Integer
                Dim ptot, ptax, pcess, pigst As Double
                Dim ptot1, ptax1 As Double

                sqlrs2.Dispose()
                sqlrs2 = New DataTable
                If gsthsn.Tables.Contains("B2B DETAIL") Then
                    sqlrs2 = gsthsn.Tables("B2B DETAIL")
                    For i = 0 To sqlrs2.Rows.Count - 1
                        ' dtMain grows one row at a time until row i+3 exists; for an empty dtMain
                        ' and i = 0, that means four rows.
                        While dtMain.Rows.Count <= i + 3
                            row1 = dtMain.NewRow
                            dtMain.Rows.Add(row1)
                        End While
                        ' Columns are copied by position, so dtMain needs at least as many columns
                        ' as the query returns, in the same order.
                        For j As Integer = 0 To sqlrs2.Columns.Count - 1
                            dtMain.Rows(i + 3).Item(j) = sqlrs2.Rows(i).Item(j)
                            ' Positions 4, 11 and 12 hold Invoice Value, Taxable Value and Cess
                            ' Amount, written as fixed two-decimal text without separators: 1234.5
                            ' becomes "1234.50".
                            If j = 4 Or j = 11 Or j = 12 Then
                                dtMain.Rows(i + 3).Item(j) = Format(Val(dtMain.Rows(i + 3).Item(j).ToString), "########0.00")
                            End If
                        Next
                    Next
                End If
                ' rcount is the number of distinct recipients and icount the number of distinct
                ' invoices in the detail rows.
                dtBDetail = sqlrs2.DefaultView.ToTable(True, "GSTIN/UIN of Recipient")
                rcount = dtBDetail.Rows.Count : dtBDetail.Dispose() : dtBDetail = New DataTable
                dtBDetail = sqlrs2.DefaultView.ToTable(True, "Invoice Number")
                icount = dtBDetail.Rows.Count : dtBDetail.Dispose() : dtBDetail = New DataTable
                ' Invoice Value repeats on every rate row of an invoice. Summing distinct (number,
                ' value) pairs counts invoice 101 at 1180 once, even when it has two rate rows.
                dtBDetail = sqlrs2.DefaultView.ToTable(True, "Invoice Number", "Invoice Value")
                pigst = Val(dtBDetail.Compute("sum([Invoice Value])", "").ToString)
                ' Compute over zero rows returns DBNull, which Val turns into 0 through its empty
                ' string.
                ptot = Val(sqlrs2.Compute("sum([Taxable Value])", "").ToString)
                pcess = Val(sqlrs2.Compute("sum([Cess Amount])", "").ToString)

                ' Row 1 carries the totals under the same column positions as the details they
                ' summarise.
                dtMain.Rows(1).Item(0) = rcount
                dtMain.Rows(1).Item(2) = icount
                dtMain.Rows(1).Item(4) = Format(pigst, "########0.00")
                dtMain.Rows(1).Item(11) = Format(ptot, "########0.00")
                dtMain.Rows(1).Item(12) = Format(pcess, "########0.00")
            End If
            ' Exit Sub keeps a successful run from falling into the error handler.
            Exit Sub
DataFailed:
            ' Only the error text is shown. Tables already placed in gsthsn or dtMain before the
            ' failure stay as they are.
            MsgBox(Err.Description, MsgBoxStyle.Exclamation)
        End Sub


    End Module
