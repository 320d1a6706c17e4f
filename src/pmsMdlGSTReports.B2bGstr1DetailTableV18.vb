' Builds the B2B detail table of a GSTR-1 style GST report, with rows per recipient invoice and
' tax rate, from a database read over OleDb in Jet/Access SQL. It can also copy that table into a
' summary grid with totals. For the PMS project the tax columns are not fixed: tax ledger accounts
' and their tax plan structures are read first, and their names become the column names summed
' into the taxable-value and cess expressions of the sale query. Other projects read challans
' instead. The result goes into the shared gsthsn dataset as "B2B DETAIL"; when pflag is set it is
' read back from there into dtMain, which needs the thirteen-column layout MR_B2BCOLUMN1 creates
' and at least two rows beforehand.
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports brimeRa.mdlConstants
Imports System.Data.OleDb
Imports System.Data.OleDb.OleDbType
Imports brimeRa.mdlCommon
Imports brimeRa.mdlGSTReports
Imports brimeRa.modGlobalDeclare
Imports System.Math
Imports brimeRa.pmsMdlGSTReports
Imports Microsoft.VisualBasic.PowerPacks.Vs
Partial Module pmsMdlGSTReports

    ''' <summary>
    ''' Fills gsthsn with the B2B detail table and, when pflag is True, writes the detail rows from
    ''' dtMain row 3 onward and the totals into dtMain row 1. The passed FromDate and ToDate are
    ''' replaced by the module dates below, and dtMain's columns are addressed by index 0 to 12.
    ''' </summary>
    Private Sub MR_B2BGSTREPORT_Vr1_8(ByVal dtMain As DataTable, ByVal FromDate As Date, ByVal ToDate As Date, ByVal asCon As OleDbConnection, Optional ByVal useCusParty As Boolean = True, Optional ByVal ExNilAll As Boolean = False, Optional ByVal ExNilHsn As Boolean = False, Optional ByVal ExAll As Boolean = False, Optional ByVal ExHsn As Boolean = False, Optional ByVal NilAll As Boolean = False, Optional ByVal NilHsn As Boolean = False, Optional ByVal NonGstAll As Boolean = False, Optional ByVal NonGstHsn As Boolean = False, Optional ByVal NonOpt As Boolean = False, Optional ByVal pflag As Boolean = False, Optional ByVal prjnm As String = "PMS")
        ' Every failing statement is skipped and execution continues. A query that does not run
        ' passes silently, and later steps work on whatever the variables hold at that point.
        On Error Resume Next
        Dim odtPrinting As New DataTable
        Dim odtPartyGst As New DataTable
        Dim odtPartyGSTIn As New DataTable
        Dim objRow As DataRow
        Dim ss As String
        Dim sqlord As String
        Dim sqltt As String

        Dim dt4 As New DataTable
        Dim invTot As Double = 0
        Dim taxTot As Double = 0
        Dim cessTot As Double = 0
        Dim lpTot As Double = 0
        Dim rpTot As Double = 0
        Dim dscTot As Double = 0
        Dim disnetTot As Double = 0
        Dim dr4() As DataRow
        Dim odtoice As New DataTable
        Dim ssempty As String = "", ssempty2 As String = ""
        Dim taxq As String
        Dim taxq2 As String
        Dim taxq3 As String
        Dim taxq4 As String

        Dim odtTax As New DataTable
        Dim odtTp As New DataTable
        Dim odtpname As New DataTable
        Dim odtcomp As New DataTable
        Dim odtfill1 As New DataTable
        Dim odtGstTp As New DataTable


        odtTax = pmsFillTable("Select * from taxplan", asCon)
        odtTp = pmsFillTable("select * from taxplanstructure", asCon)
        odtpname = pmsFillTable("select * from Party", asCon)
        odtcomp = pmsFillTable("select * from Company", asCon)

        Dim vatform As String = ""

        ' The period actually reported is the one held in JK_ModCommonForAll, not the values
        ' passed in.
        FromDate = JK_ModCommonForAll.P_Dt1
        ToDate = JK_ModCommonForAll.P_Dt2
        Dim ph As Integer = 1
        Dim sPartyName As String = ""
        Dim sPartyCode As String = ""
        Dim OrdPos As Integer = 0
        Dim ISSPos As Integer = 0
        Dim iss As String = ""
        Dim Proditem As String = ""
        Dim Purditem As String = ""
        Dim HSNIN As String = ""
        Dim HSN As String = ""
        If useCusParty Then
            If UCase(prjnm) = "PMS" Or UCase(prjnm) = "TMS" Then
                ph = 1
            ElseIf UCase(prjnm) = "HMS" Then
                OrdPos = 7
            End If
        End If

        Dim odtItemgst As New DataTable
        Dim odtPartyGst2 As New DataTable
        Dim dtPrinting2 As New DataTable
        Dim OdtGST As New DataTable
        Dim pdt4 As New DataTable
        Dim extraCon As String = ""
        Dim extraConHsn As String = ""
        Dim extraCon2 As String = ""
        Dim extraCon3 As String = ""
        Dim extraCon4 As String = ""
        Dim extraCon5 As String = ""
        Dim extraCon6 As String = ""
        Dim extraCon7 As String = ""
        ' The flags are tested in this fixed order, so the last true one decides extraCon. The All
        ' flags widen the category filter of the sale query beyond categories 0, 1 and null
        ' (ExNilAll adds 3 and 2, ExAll 3, NilAll 2, NonGstAll 4), while the Hsn flags and NonOpt
        ' clear it. Example: ExAll and NonGstAll both True give " or product.gstProdCategory=4 ".
        ' Only extraCon is ever given a value here.
        If ExNilAll Then
            extraCon = " or product.gstProdCategory=3 or product.gstProdCategory=2 "
        End If
        If ExNilHsn Then
            extraCon = ""
            extraConHsn = ""
            extraCon2 = ""
            extraCon3 = ""
            extraCon4 = ""
            extraCon5 = ""
            extraCon6 = ""
            extraCon7 = ""
        End If
        If ExAll Then
            extraCon = " or product.gstProdCategory=3 "
        End If
        If ExHsn Then
            extraCon = ""
            extraConHsn = ""
            extraCon2 = ""
            extraCon3 = ""
            extraCon4 = ""
            extraCon5 = ""
            extraCon6 = ""
            extraCon7 = ""
        End If
        If NilAll Then
            extraCon = " or product.gstProdCategory=2 "
        End If
        If NilHsn Then
            extraCon = ""
            extraConHsn = ""
            extraCon2 = ""
            extraCon3 = ""
            extraCon4 = ""
            extraCon5 = ""
            extraCon6 = ""
            extraCon7 = ""
        End If
        If NonGstAll Then
            extraCon = " or product.gstProdCategory=4 "
        End If
        If NonGstHsn Then
            extraCon = ""
            extraConHsn = ""
            extraCon2 = ""
            extraCon3 = ""
            extraCon4 = ""
            extraCon5 = ""
            extraCon6 = ""
            extraCon7 = ""
        End If
        If NonOpt Then
            extraCon = ""
            extraConHsn = ""
            extraCon2 = ""
            extraCon3 = ""
            extraCon4 = ""
            extraCon5 = ""
            extraCon6 = ""
            extraCon7 = ""
        End If
        '************************TAXPLAN INTEGRATION

        If prjnm = "PMS" Then
            Dim apcess As String = "[CGST]"
            Dim acsgst As String = "[SGST]"
            Dim aigst As String = "[IGST]"
            Dim abcess As String = "[CESS]"
            Dim tabname As String
            Dim lstacqu As String
            Dim noindtax As Long = 0
            Dim indtax As Long = 0
            Dim shw As String
            Dim ch As String
            Dim chigst As String
            Dim chcess As String
            Dim cou As String
            ' Lists every account of accounttype 20 with its tax plan percent and structure
            ' gsttype, ordered by pcode then percent. A party with several percents or structures
            ' yields several rows.
            tabname = "select pname,pcode,percent,gsttype from(select distinct party.pname,party.pcode,taxplan.percent,taxplanstructure.StructureName,taxplanstructure.gsttype from ( party left join taxplan on party.pcode=taxplan.account) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where accounttype=20) order by pcode,percent"
            odtGstTp = pmsFillTable(tabname, asCon)
            If odtGstTp.Rows.Count > 0 Then
                ' noindtax counts gsttype 2 rows with a positive percent and indtax counts gsttype
                ' 0 rows with a positive percent. Both feed the rule that decides which on-amount
                ' columns count as taxable value.
                dr4 = odtGstTp.Select("gsttype=2 and percent>0")
                noindtax = dr4.Length
                dr4 = odtGstTp.Select("gsttype=0 and percent>0")
                indtax = dr4.Length

                ' Each account adds a term to the expression for its gsttype: 0 to shw, 2 to ch, 1
                ' to chigst, 4 to chcess. Its on-amount column may also be added to iss, which
                ' becomes the taxable value. Rows for which MR_SameLedgerAsRowBefore returns True
                ' add nothing.
                For b = 0 To odtGstTp.Rows.Count - 1
                    If MR_SameLedgerAsRowBefore(odtGstTp, b) Then Continue For
                    lstacqu = odtGstTp.Rows(b)("pname").ToString()
                    ' Derives the column-name suffix the query expects. Example: pcode 105 and
                    ' pname "Out. Tax" give "Out@Tax", so the columns are [105_Out@Tax] for the
                    ' tax amount and [105_ON_AMT_Out@Tax] for its on-amount.
                    lstacqu = lstacqu.Replace(".", "@").Replace(" ", "")
                    Dim pcode As Long = Val(odtGstTp.Rows(b)("pcode").ToString)
                    If IsDBNull(odtGstTp.Rows(b)("gsttype")) = False Then
                        If (odtGstTp.Rows(b)("gsttype") = 0) Then
                            ' shw, ch, chigst and chcess start as Nothing, which VB treats as
                            ' equal to "". The first term is therefore written without a leading
                            ' plus. Each term turns a null SUM into 0, so one empty column does
                            ' not null the whole total.
                            If (shw = "") Then
                                shw = "iif(SUM([" & pcode & "_" & lstacqu & "]) is null,0,SUM([" & pcode & "_" & lstacqu & "]))"
                            Else
                                shw += "+iif(SUM([" & pcode & "_" & lstacqu & "]) is null,0,SUM([" & pcode & "_" & lstacqu & "]))"
                            End If
                        End If

                        If (odtGstTp.Rows(b)("gsttype") = 2) Then
                            If (ch = "") Then
                                ch = "iif(SUM([" & pcode & "_" & lstacqu & "]) is null,0,SUM([" & pcode & "_" & lstacqu & "]))"
                            Else
                                ch += "+iif(SUM([" & pcode & "_" & lstacqu & "]) is null,0,SUM([" & pcode & "_" & lstacqu & "]))"
                            End If

                        End If

                        If (odtGstTp.Rows(b)("gsttype") = 1) Then
                            If (chigst = "") Then
                                chigst = "iif(SUM([" & pcode & "_" & lstacqu & "]) is null,0,SUM([" & pcode & "_" & lstacqu & "]))"
                            Else
                                chigst += "+iif(SUM([" & pcode & "_" & lstacqu & "]) is null,0,SUM([" & pcode & "_" & lstacqu & "]))"
                            End If
                        End If
                        If (odtGstTp.Rows(b)("gsttype") = 4) Then
                            If (chcess = "") Then
                                chcess = "iif(SUM([" & pcode & "_" & lstacqu & "]) is null,0,SUM([" & pcode & "_" & lstacqu & "]))"
                            Else
                                chcess += "+iif(SUM([" & pcode & "_" & lstacqu & "]) is null,0,SUM([" & pcode & "_" & lstacqu & "]))"
                            End If
                        End If
                    End If

                    ' iss stays "" while every row so far has been excluded by the rule below. The
                    ' next row then starts the expression afresh instead of appending to it.
                    If iss = "" Then
                        Proditem = "iif(SUM([" & pcode & "_" & lstacqu & "])is null,0,SUM([" & pcode & "_" & lstacqu & "]))"
                        If IsDBNull(odtGstTp.Rows(b)("gsttype")) = False Then

                            ' If no gsttype 2 account has a percent and at least one gsttype 0
                            ' account does, every gsttype 0 on-amount goes into the taxable sum.
                            ' Otherwise only gsttype 1 or 2, zero-percent gsttype 0, or accounts
                            ' with no gsttype are counted.
                            If (((odtGstTp.Rows(b)("gsttype") = 2) Or (odtGstTp.Rows(b)("gsttype") = 1)) Or (odtGstTp.Rows(b)("gsttype") = 0 And noindtax = 0 And indtax >= 1)) Then

                                iss = "iif(SUM([" & pcode & "_ON_AMT_" & lstacqu & "]) is null,0,SUM([" & pcode & "_ON_AMT_" & lstacqu & "]))"

                            Else
                                If (Val(odtGstTp.Rows(b)("gsttype").ToString) = 0 And Val(odtGstTp.Rows(b)("percent").ToString) = 0) Then

                                    iss = "iif(SUM([" & pcode & "_ON_AMT_" & lstacqu & "]) is null,0,SUM([" & pcode & "_ON_AMT_" & lstacqu & "]))"

                                End If
                            End If
                        Else
                            iss = "iif(SUM([" & pcode & "_ON_AMT_" & lstacqu & "]) is null,0,SUM([" & pcode & "_ON_AMT_" & lstacqu & "]))"
                        End If
                    Else
                        Proditem += "+iif(SUM([" & pcode & "_" & lstacqu & "])is null,0,SUM([" & pcode & "_" & lstacqu & "]))"
                        If IsDBNull(odtGstTp.Rows(b)("gsttype")) = False Then

                            If (((odtGstTp.Rows(b)("gsttype") = 2) Or (odtGstTp.Rows(b)("gsttype") = 1)) Or (odtGstTp.Rows(b)("gsttype") = 0 And noindtax = 0 And indtax >= 1)) Then

                                iss += "+iif(SUM([" & pcode & "_ON_AMT_" & lstacqu & "]) is null,0,SUM([" & pcode & "_ON_AMT_" & lstacqu & "]))"

                            Else
                                If (Val(odtGstTp.Rows(b)("gsttype").ToString) = 0 And Val(odtGstTp.Rows(b)("percent").ToString) = 0) Then

                                    iss += "+iif(SUM([" & pcode & "_ON_AMT_" & lstacqu & "]) is null,0,SUM([" & pcode & "_ON_AMT_" & lstacqu & "]))"

                                End If
                            End If
                        Else
                            iss += "+iif(SUM([" & pcode & "_ON_AMT_" & lstacqu & "]) is null,0,SUM([" & pcode & "_ON_AMT_" & lstacqu & "]))"
                        End If

                    End If
                Next
                ' Picks the output column names for each gsttype from the structure names. When a
                ' gsttype has several structures, the last row read wins; with none, the bracketed
                ' defaults set above remain.
                tabname = "select distinct taxplanstructure.StructureName,taxplanstructure.gsttype from taxplanstructure"
                odtGstTp = pmsFillTable(tabname, asCon)
                If odtGstTp.Rows.Count > 0 Then
                    For b = 0 To odtGstTp.Rows.Count - 1
                        If IsDBNull(odtGstTp.Rows(b)("gsttype")) = False Then
                            If odtGstTp.Rows(b)("gsttype") = 0 Then
                                acsgst = odtGstTp.Rows(b)("StructureName").ToString
                            End If
                            If (odtGstTp.Rows(b)("gsttype") = 2) Then
                                apcess = odtGstTp.Rows(b)("StructureName").ToString
                            End If
                            If (odtGstTp.Rows(b)("gsttype") = 1) Then
                                aigst = odtGstTp.Rows(b)("StructureName").ToString
                            End If
                            If (odtGstTp.Rows(b)("gsttype") = 4) Then
                                ' Only the cess name is wrapped in brackets here, because taxq4
                                ' later refers to it inside SUM() in the outer query.
                                abcess = "[" & odtGstTp.Rows(b)("StructureName").ToString & "]"
                            End If
                        End If
                    Next
                End If
            End If
                ' Turns each collected expression into a named select item, or "0 AS name" when no
                ' account of that gsttype exists. taxq to taxq4 hold either "0" or a SUM over that
                ' name for an outer query.
                If ch = "" Then
                    ch = "0" + " AS " + apcess
                    taxq = 0
                Else
                    ch = "(" & ch & ")" + " AS " + apcess
                    taxq = "SUM(" & apcess & ")"
                End If
                If shw = "" Then
                    shw = "0" + " AS " + acsgst
                    taxq2 = 0
                Else
                    shw = "(" & shw & ")" + " AS " + acsgst
                    taxq2 = "SUM(" & acsgst & ")"
                End If
                If chigst = "" Then
                    chigst = "0" + " AS " + aigst
                    taxq3 = 0
                Else
                    chigst = "(" & chigst & ")" + " AS " + aigst
                    taxq3 = "SUM(" & aigst & ")"
                End If
                If chcess = "" Then
                    chcess = "0" + " AS " + abcess
                    taxq4 = 0
                Else
                    chcess = "(" & chcess & ")" + " AS " + abcess
                    taxq4 = "SUM(" & abcess & ")"
                End If
                cou = "[ON AMT(T)]"
                ' With no qualifying account, the taxable value becomes the literal 0. HSNIN sums
                ' the inner [ON AMT(T)] column per output row.
                If iss = "" Then iss = "0"
                iss = "(" & iss & ")" + " AS " + cou
                HSNIN = "SUM(" & cou & ")"

            ss = ""

            ' The inner query joins each sale to its tax-account row and sale line, matching on
            ' invoice, product, batch and line position; null positions count as 0 on both sides.
            ' It keeps only parties with a non-empty GSTIN, dates within the period written as
            ' #MM/dd/yyyy# literals, lines with quantity above 0, and product category 0, 1, null
            ' or those added by extraCon. The prefix "product." is stripped because the outer
            ' filter sees the aliased column.
            ss = "Select bstno as [GSTIN/UIN of Recipient] ,PartyName as [Receiver Name],invno as [Invoice Number],Format(invdate,'dd-MMM-yy') as [Invoice date], gross as [Invoice Value],STATECODE & ' - ' & StateName as [Place Of Supply],'N' as [Reverse Charge],iif(val(FIRST(lponamt))>0,(100-FIRST(lponamt)),'') as [Applicable % of Tax Rate],iif(SEZTYPE=0 or SEZTYPE=4 or SEZTYPE is NULL,'Regular',iif(SEZTYPE=1,'SEZ supplies with payment',iif(SEZTYPE=2,'SEZ supplies without payment',iif(SEZTYPE=3,'Deemed Exp',iif(SEZTYPE=5,'Intra-State supplies attracting IGST','Regular'))))) as [Invoice Type],'' as [E-Commerce GSTIN],mrsql4.taxwprcnt as [Rate], " & HSNIN & " as [Taxable Value], " & taxq4 & " as [Cess Amount] from( select * from(" &
            " Select distinct 'S' as doctype,sale.invno,sale.seriesname,sale.csno ," &
            " sale.invdate, sale.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,party.SEZTYPE, " &
            " StateMaster.StateName, sale.gross," &
            "product.pno1 as ProductCode, " &
            " product.pname as ProductName, " &
            " SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos,product.gstProdCategory, saledetail.batchno, " &
            " saledetail.quantity," & iss & "," & chcess &
            " from (((( sale left join Sale_TaxAc on sale.invno=Sale_TaxAc.invno )left join party on sale.pcode=party.pcode)left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode)  left JOIN SALEDETAIL ON (SALE_TAXaC.INVNO=SALEDETAIL.INVNO AND SALE_TAXaC.PNO1=SALEDETAIL.PNO1 AND SALE_TAXaC.BATCHNO=SALEDETAIL.BATCHNO and iif(sale_taxac.prodpos is null,0,sale_taxac.prodpos)=iif(saledetail.productpos is null,0,saledetail.productpos)))  left join product on Saledetail.pno1=product.pno1 where party.bstno <>'' and sale.invdate between #" & Strings.Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Strings.Format(ToDate, "MM\/dd\/yyyy") & "#  " &
            " group by SALE.invno,sale.seriesname,sale.csno ," &
            " sale.invdate, sale.pcode , party.pname , party.bstno, party.STATECODE,party.SEZTYPE, " &
            " StateMaster.StateName, sale.gross," &
            "product.pno1, " &
            " Product.pname ," &
            "SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos,product.gstProdCategory, saledetail.batchno, " &
            " saledetail.quantity ," &
            "  saledetail.freequantity , saledetail.repqty, saledetail.tax , saledetail.discountrs, saledetail.DisForNet" &
            ") where  (gstProdCategory=1 or gstProdCategory=0 " & extraCon.Replace("product.", "") & " " & extraConHsn.Replace("product.", "") & " " & extraCon2.Replace("product.", "") & "  or gstProdCategory is null ) AND quantity > 0 ) as mrsql3  left join (select taxname,first(LessPerOnAmt) as lponamt, sum(txpercnt) as taxwprcnt from ( " &
             " select distinct  taxplan.taxname,taxplan.LessPerOnAmt,taxplan.orderby,iif((taxplanstructure.GSTTYPE=0 or taxplanstructure.GSTTYPE=1 or taxplanstructure.GSTTYPE=2),taxplan.percent,0) as txpercnt " &
              " ,party.pname as tx, " &
             " taxplanstructure.GSTTYPE from ( " &
             " taxplan inner join party on taxplan.account=party.pcode) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby)  group by taxname) as mrsql4 on mrsql3.taxper=mrsql4.taxname " &
                "group by bstno ,  PartyName,invdate,invno, STATECODE,SEZTYPE,  StateName, gross,mrsql4.taxwprcnt,seriesname,csno order by invdate,seriesname,csno,mrsql4.taxwprcnt"
        Else
            '************CHANGES FOR CHALAN

            ss = ""
            ' Challans of type B or P, with the party taken from ccode. Invoice value, rate,
            ' taxable value and cess come straight from the challan header columns, and csno is
            ' fixed at 0.
            sqlord = " Select distinct 'S' as doctype,Chalan.cno as invno,Chalan.seriesname,0 as csno , Chalan.cdate as invdate, Party.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,party.SEZTYPE,  StateMaster.StateName, chalan.rtotal as gross, chalan.TAXPER , chalan.Pks as quantity,chalan.GTotal,chalan.ETaxAmount  from (((Chalan left join Chalandetail on Chalan.cno=Chalandetail.cno)left join party on Chalan.ccode=Party.pcode)left join itemgoods on chalandetail.desc=itemgoods.name)left join statemaster on party.statecode=statemaster.statecode where chalan.ctype in('B','P') and party.bstno <>'' and Chalan.cdate between #" & Strings.Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Strings.Format(ToDate, "MM\/dd\/yyyy") & "#  "
            ' Challans of type T use the same columns, but the party is taken from cecode instead
            ' of ccode.
            sqltt = "Select distinct 'S' as doctype,Chalan.cno as invno,Chalan.seriesname,0 as csno , Chalan.cdate as invdate, Party.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,party.SEZTYPE,  StateMaster.StateName, chalan.rtotal as gross, chalan.TAXPER , chalan.Pks as quantity,chalan.GTotal,chalan.ETaxAmount  from (((Chalan left join Chalandetail on Chalan.cno=Chalandetail.cno)left join party on Chalan.cecode=Party.pcode)left join itemgoods on chalandetail.desc=itemgoods.name)left join statemaster on party.statecode=statemaster.statecode where chalan.ctype in('T') and party.bstno <>''  and Chalan.cdate between #" & Strings.Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Strings.Format(ToDate, "MM\/dd\/yyyy") & "#  "
            ' Combines both challan sets and selects invdate as a fourteenth column so the union
            ' can be sorted by date. That column is dropped after loading.
            ss = "Select distinct bstno as [GSTIN/UIN of Recipient] ,PartyName as [Receiver Name],invno as [Invoice Number],Format(invdate,'dd-MMM-yy') as [Invoice date], gross as [Invoice Value],STATECODE & ' - ' & StateName as [Place Of Supply],'N' as [Reverse Charge],'' as [Applicable % of Tax Rate],  iif(SEZTYPE=0 or SEZTYPE=4 or SEZTYPE is NULL,'Regular',iif(SEZTYPE=1,'SEZ supplies with payment',iif(SEZTYPE=2,'SEZ supplies without payment',iif(SEZTYPE=3,'Deemed Exp',iif(SEZTYPE=5,'Intra-State supplies attracting IGST','Regular'))))) as [Invoice Type],'' as [E-Commerce GSTIN],Taxper as [Rate],  GTotal as [Taxable Value], ETaxAmount as [Cess Amount],invdate from( " & sqlord & vbCr & " union all " & vbCr & sqltt & ") order by invdate,invno,Taxper"

        End If

        'Retrieving B2B data
        dtPrinting2.Clear()
        ' Starts from an empty table, so no columns or rows from a previous use of the variable
        ' are carried into the new result.
        dtPrinting2.Columns.Clear()
        dtPrinting2.Dispose()
        dtPrinting2 = New DataTable
        dtPrinting2 = pmsFillTable(ss, asCon)
        ' For any project other than PMS the trailing invdate column from the challan query is
        ' dropped. This leaves the thirteen report columns.
        If prjnm <> "PMS" Then
            dtPrinting2.Columns.RemoveAt(dtPrinting2.Columns.Count - 1)
        End If
        ' Replaces nulls in String columns with empty text and in Double columns with 0. Columns
        ' of any other type keep their nulls.
        For Each orow As DataRow In dtPrinting2.Rows
            For Each ocol As DataColumn In dtPrinting2.Columns
                If ocol.DataType() Is GetType(String) Then
                    If IsDBNull(orow(ocol)) Then orow(ocol) = String.Empty
                ElseIf ocol.DataType() Is GetType(Double) Then
                    If IsDBNull(orow(ocol)) Then orow(ocol) = 0
                End If
            Next
        Next
        dtPrinting2.TableName = "B2B DETAIL"
        ' gsthsn must not already hold a table named "B2B DETAIL". Otherwise Tables.Add raises an
        ' error that On Error Resume Next passes over, and the read-back below returns the earlier
        ' table.
        gsthsn.Tables.Add(dtPrinting2)
        ' Without pflag the detail table is only placed in gsthsn, and dtMain is left unchanged.
        If pflag Then

            ' This extra row means that, with exactly two rows in dtMain beforehand, row 2 stays
            ' empty and detail row i lands on the row just added at index i + 3. Any extra rows
            ' already present are overwritten instead.
            objRow = dtMain.NewRow
            dtMain.Rows.Add(objRow)

            dtPrinting2.Dispose()
            dtPrinting2 = New DataTable

            If gsthsn.Tables.Contains("B2B DETAIL") Then
                dtPrinting2 = gsthsn.Tables("B2B DETAIL")
                For i = 0 To dtPrinting2.Rows.Count - 1
                    ' A new dtMain row is added once per detail row.
                    objRow = dtMain.NewRow
                    dtMain.Rows.Add(objRow)
                    For j As Integer = 0 To dtPrinting2.Columns.Count - 1

                        ' Copies by position, so detail column j must line up with dtMain column
                        ' j. Both have thirteen.
                        dtMain.Rows(i + 3)(j) = dtPrinting2.Rows(i)(j)
                        If j = 4 Or j = 11 Or j = 12 Then

                            ' Columns 4, 11 and 12 are Invoice Value, Taxable Value and Cess
                            ' Amount. The "########0.00" format writes, for example, 1234.5 as
                            ' "1234.50", with no thousands separator.
                            dtMain.Rows(i + 3)(j) = Strings.Format((Val(dtMain.Rows(i + 3)(j).ToString)), "########0.00")
                        End If


                    Next
                Next
            End If
            'Calculate values for Total No of Recipient and Invoices
            dt4 = dtPrinting2.DefaultView.ToTable(True, New String() {"GSTIN/UIN of Recipient"})
            ' Counts distinct GSTINs, so one recipient with several invoices counts once.
            Dim rpTot2 As Integer = dt4.Rows.Count
            dt4.Dispose()
            dt4 = New DataTable
            ' Counts distinct invoice numbers. An invoice split over several rate rows is one
            ' invoice.
            dt4 = dtPrinting2.DefaultView.ToTable(True, New String() {"Invoice Number"})
            Dim iTot2 As Integer = dt4.Rows.Count
            dt4.Dispose()
            dt4 = New DataTable
            ' Taking distinct invoice number and value pairs keeps an invoice's value from being
            ' summed once per rate row. For example, invoice 101 worth 1180 on two rows adds 1180,
            ' not 2360.
            dt4 = dtPrinting2.DefaultView.ToTable(True, New String() {"Invoice Number", "Invoice Value"})

            invTot = Val(dt4.Compute("sum([Invoice Value])", "").ToString)
            ' Taxable value and cess differ per rate row, so they are summed over all detail rows
            ' rather than over the distinct pairs.
            taxTot = Val(dtPrinting2.Compute("sum([Taxable Value])", "").ToString)
            cessTot = Val(dtPrinting2.Compute("sum([Cess Amount])", "").ToString)
            ' Row 1 of dtMain is the totals row. Counts go in columns 0 and 2, and formatted
            ' amounts in columns 4, 11 and 12, matching the detail columns below them.
            dtMain.Rows(1)(0) = rpTot2
            dtMain.Rows(1)(2) = iTot2
            dtMain.Rows(1)(4) = Strings.Format(invTot, "########0.00")
            dtMain.Rows(1)(11) = Strings.Format(taxTot, "########0.00")
            dtMain.Rows(1)(12) = Strings.Format(cessTot, "########0.00")
        End If
    End Sub
    ''' <summary>
    ''' Gives dtAdv the thirteen Object columns, a title column plus A1 to A12, that the detail and
    ''' totals rows are written into by index. A repeated call hits the existing column names and
    ''' raises an error that On Error Resume Next skips, so the first set of columns remains.
    ''' </summary>
    Private Sub MR_B2BCOLUMN1(ByVal dtAdv As DataTable)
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
        dtAdv.Columns.Add(New DataColumn("A11", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A12", GetType(Object)))
    End Sub


End Module
