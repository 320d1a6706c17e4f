' Builds the B2B invoice detail of the GST return for sales to parties that have a GSTIN, over the
' period held in P_Dt1 and P_Dt2. For the PMS project it first reads the tax ledgers and their GST
' types to compose per-ledger sum expressions. It then runs one query that groups sale lines into
' one row per invoice and combined tax rate. Other projects read chalan headers instead. The
' result is stored in the shared gsthsn DataSet as "B2B DETAIL", and when pflag is set its rows
' and totals are also copied into the caller's dtMain at fixed row and column positions.
Imports System.Data.OleDb

Partial Module pmsMdlGSTReports
#Region "VARIABLES"
#End Region
#Region "FORMS04"
    ''' <summary>
    ''' Only prjnm, asCon, pflag, dtMain and the category flags shape the result, along with the
    ''' module's Fast setting, which picks the sale-detail join. With pflag False the table is only
    ''' stored in gsthsn.
    ''' </summary>
    Private Sub MR_B2BGSTREPORT(ByVal dtMain As DataTable, ByVal FromDate As Date, ByVal ToDate As Date, ByVal asCon As OleDbConnection, Optional ByVal useCusParty As Boolean = True, Optional ByVal ExNilAll As Boolean = False, Optional ByVal ExNilHsn As Boolean = False, Optional ByVal ExAll As Boolean = False, Optional ByVal ExHsn As Boolean = False, Optional ByVal NilAll As Boolean = False, Optional ByVal NilHsn As Boolean = False, Optional ByVal NonGstAll As Boolean = False, Optional ByVal NonGstHsn As Boolean = False, Optional ByVal NonOpt As Boolean = False, Optional ByVal pflag As Boolean = False, Optional ByVal prjnm As String = "PMS")
        ' A failing step, such as a failed query, ends the report with its message.
        On Error GoTo DataFailed
        Dim dr As DataRow
        Dim dcol As DataColumn

        Dim d As New DataTable
        Dim dt As New DataTable
        Dim syncdt As New DataTable

        Dim mgsthsn As New DataTable

        Dim Totalavl_pack As Double = 0.0
        Dim TotInvVal As Double = 0.0
        Dim totArea As Double = 0.0
        Dim TotalOpBal_pack As Double = 0.0
        Dim Total_Close_Pack As Double = 0.0
        Dim TotalRcpts_pack As Double = 0.0
        Dim totOBuyCost As Double = 0.0

        Dim dr1() As DataRow

        Dim mgsthsn1 As New DataTable
        Dim ppos1 As String = ""
        Dim ppos2 As String = ""

        Dim strsqry As String

        Dim ptaxplan As New DataTable
        Dim taxplanstrct As New DataTable
        Dim tparty As New DataTable
        Dim tcompany As New DataTable
        Dim mgsthsn2 As New DataTable
        Dim mgsthsnq As New DataTable

        ptaxplan = pmsFillTable("Select * from taxplan", asCon)
        taxplanstrct = pmsFillTable("select * from taxplanstructure", asCon)
        tparty = pmsFillTable("select * from Party", asCon)
        tcompany = pmsFillTable("select * from Company", asCon)

        Dim saleqry As String = ""
        Dim CNQRY As String = ""

        ' The period always comes from P_Dt1 and P_Dt2, and whatever dates the caller passes are
        ' replaced here.
        FromDate = P_Dt1
        ToDate = P_Dt2

        Dim GstinField As Integer = 1
        Dim srType As String = ""
        Dim gstovrdnefld As String = ""
        Dim gstovrdnecol As Integer = 0
        Dim gsthsncustcol As Integer = 0
        Dim gstovrdnefld1 As String = ""
        Dim gstovrdnefld2 As String = ""
        Dim gstovrdnefld3 As String = ""
        Dim bstno2 As String = ""
        Dim bstno3 As String = ""
        Dim Gsthsncount As Integer

        If useCusParty = True Then
            If UCase(prjnm) = "PMS" Or UCase(prjnm) = "TMS" Then
                GstinField = 1
            ElseIf UCase(prjnm) = "HMS" Then
                gsthsncustcol = 7
            End If
        End If

        Dim DPrdMdt As New DataTable
        Dim DSaleMdt As New DataTable
        Dim dttmp As New DataTable
        Dim DCNMdt As New DataTable
        Dim DDnMdt As New DataTable


        Dim clfld As String = ""
        Dim gstgr1 As String = ""
        Dim gstgr2 As String = ""
        Dim gstgr3 As String = ""
        Dim gstgr4 As String = ""
        Dim gstgr5 As String = ""
        Dim gstgr6 As String = ""
        Dim gstgr7 As String = ""
        Dim qryksum As String

        ' The flags are checked in this order, so the last one set wins: ExAll and NilAll both
        ' True leave " or gstProdCategory=2 ". clfld is appended to the base filter that keeps
        ' categories 0, 1 and null, and NonOpt clears it so only that base remains. gstgr1 and
        ' gstgr2 are spliced into the same filter and are empty on every path.
        If ExNilAll = True Then
            clfld = " or gstProdCategory=3 or gstProdCategory=2 "
        End If

        If ExNilHsn = True Then
            clfld = ""
            gstgr1 = ""
            gstgr2 = ""
            gstgr3 = ""
            gstgr4 = ""
            gstgr5 = ""
            gstgr6 = ""
            gstgr7 = ""

            clfld = " or gstProdCategory=3 or gstProdCategory=2 "
        End If

        If ExAll = True Then
            clfld = " or gstProdCategory=3 "
        End If

        If ExHsn = True Then
            clfld = ""
            gstgr1 = ""
            gstgr2 = ""
            gstgr3 = ""
            gstgr4 = ""
            gstgr5 = ""
            gstgr6 = ""
            gstgr7 = ""

            clfld = " or gstProdCategory=3 "
        End If

        If NilAll = True Then
            clfld = " or gstProdCategory=2 "
        End If
        If NilHsn = True Then
            clfld = ""
            gstgr1 = ""
            gstgr2 = ""
            gstgr3 = ""
            gstgr4 = ""
            gstgr5 = ""
            gstgr6 = ""
            gstgr7 = ""

            clfld = " or gstProdCategory=2 "
        End If


        If NonGstAll = True Then
            clfld = " or gstProdCategory=4 "
        End If

        If NonGstHsn = True Then
            clfld = ""
            gstgr1 = ""
            gstgr2 = ""
            gstgr3 = ""
            gstgr4 = ""
            gstgr5 = ""
            gstgr6 = ""
            gstgr7 = ""

            clfld = " or gstProdCategory=4 "
        End If


        If NonOpt = True Then
            clfld = ""
            gstgr1 = ""
            gstgr2 = ""
            gstgr3 = ""
            gstgr4 = ""
            gstgr5 = ""
            gstgr6 = ""
            gstgr7 = ""


        End If


        ' Only the exact upper-case "PMS" takes the sale-based query. Every other prjnm, including
        ' "TMS", "HMS" or a lower-case spelling, reads chalans instead.
        If prjnm = "PMS" Then


            Dim cgstp As String = "[CGST]"
            Dim sgstp As String = "[SGST]"
            Dim igstp As String = "[IGST]"
            Dim cessp As String = "[CESS]"
            Dim cgstsum As String, sgstsum As String, igstsum As String, cesssum As String
            Dim cgsttot As String, sgsttot As String, igsttot As String, cesstot As String
            Dim qrytaxsum As String
            Dim qrydistNqty As String
            Dim txamtp As String
            Dim centp As Long = 0
            Dim statep As Long = 0
            Dim qry As String

            ' Lists tax ledgers (accounttype 20) with each rate from taxplan and GST type from
            ' taxplanstructure. Ordering by pcode keeps one ledger's rows adjacent for the loop
            ' below.
            qry = "select pname,pcode,percent,gsttype from(select distinct party.pname,party.pcode,taxplan.percent,taxplanstructure.StructureName,taxplanstructure.gsttype from ( party " &
           "left join taxplan on party.pcode=taxplan.account) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where accounttype=20) order by pcode,percent"

            mgsthsnq = pmsFillTable(qry, asCon)
            If mgsthsnq.Rows.Count > 0 Then

                ' centp counts type 2 rows with a positive rate and statep counts type 0 rows with
                ' a positive rate. Together they decide below whether type 0 ledgers add taxable
                ' base.
                dr1 = mgsthsnq.Select("gsttype=2 and percent>0")
                centp = dr1.Length
                dr1 = mgsthsnq.Select("gsttype=0 and percent>0")
                statep = dr1.Length

                Dim n As Integer = 0
                Do While n <= mgsthsnq.Rows.Count - 1
                    ' Rows for which MR_SameLedgerAsRowBefore returns True are skipped without
                    ' adding any expression.
                    If MR_SameLedgerAsRowBefore(mgsthsnq, n) Then
                        n = n + 1
                        Continue Do
                    End If

                    Dim pname = mgsthsnq.Rows(n)("pname").ToString
                    ' Column names come from the ledger code and name, with dots turned to @ and
                    ' spaces removed. Pcode 12 named "Out. Tax" gives [12_Out@Tax] for the tax and
                    ' [12_ON_AMT_Out@Tax] for its taxable base.
                    pname = pname.Replace(".", "@").Replace(" ", "")
                    Dim pcode As Long

                    pcode = Val(mgsthsnq.Rows(n)("pcode").ToString)

                    ' Each ledger's tax column joins the running sum for its type: 0 into SGST, 2
                    ' CGST, 1 IGST and 4 cess. The iif(... is null,0,...) wrapper makes an empty
                    ' ledger add zero instead of nulling the whole sum. The sum strings start as
                    ' Nothing, which VB's = treats as equal to "".
                    If IsDBNull(mgsthsnq.Rows(n)("gsttype")) = False Then
                        If mgsthsnq.Rows(n)("gsttype") = 0 Then
                            If sgstsum = "" Then
                                sgstsum = "iif(SUM([" & pcode & "_" & pname & "]) is null,0,SUM([" & pcode & "_" & pname & "]))"
                            Else
                                sgstsum = sgstsum & "+iif(SUM([" & pcode & "_" & pname & "]) is null,0,SUM([" & pcode & "_" & pname & "]))"
                            End If
                        End If
                        If mgsthsnq.Rows(n)("gsttype") = 2 Then
                            If cgstsum = "" Then
                                cgstsum = "iif(SUM([" & pcode & "_" & pname & "]) is null,0,SUM([" & pcode & "_" & pname & "]))"
                            Else
                                cgstsum = cgstsum & "+iif(SUM([" & pcode & "_" & pname & "]) is null,0,SUM([" & pcode & "_" & pname & "]))"
                            End If
                        End If
                        If mgsthsnq.Rows(n)("gsttype") = 1 Then
                            If igstsum = "" Then
                                igstsum = "iif(SUM([" & pcode & "_" & pname & "]) is null,0,SUM([" & pcode & "_" & pname & "]))"
                            Else
                                igstsum = igstsum & "+iif(SUM([" & pcode & "_" & pname & "]) is null,0,SUM([" & pcode & "_" & pname & "]))"
                            End If
                        End If
                        If mgsthsnq.Rows(n)("gsttype") = 4 Then
                            If cesssum = "" Then
                                cesssum = "iif(SUM([" & pcode & "_" & pname & "]) is null,0,SUM([" & pcode & "_" & pname & "]))"
                            Else
                                cesssum = cesssum & "+iif(SUM([" & pcode & "_" & pname & "]) is null,0,SUM([" & pcode & "_" & pname & "]))"
                            End If
                        End If
                    End If

                    ' Example: with a type 2 ledger at 9% and a type 0 ledger at 9%, centp is 1,
                    ' so only the type 2 base is added and a 1000 sale counts 1000, not 2000. A
                    ' type 4 ledger falls to the inner test, fails it, and adds no base.
                    If qryksum = "" Then
                        qrytaxsum = "iif(SUM([" & pcode & "_" & pname & "])is null,0,SUM([" & pcode & "_" & pname & "]))"
                        If IsDBNull(mgsthsnq.Rows(n)("gsttype")) = False Then
                            ' Adds the taxable base of central (2) and integrated (1) accounts.
                            ' When no central account has a rate, it adds every state account
                            ' too. A state account with a nonzero rate is left out whenever a
                            ' central account exists, so its base is not added again. Accounts
                            ' with no type always add their base.
                            If (mgsthsnq.Rows(n)("gsttype") = 2 Or mgsthsnq.Rows(n)("gsttype") = 1 Or (mgsthsnq.Rows(n)("gsttype") = 0 And centp = 0 And statep >= 1)) Then
                                qryksum = "iif(SUM([" & pcode & "_ON_AMT_" & pname & "]) is null,0,SUM([" & pcode & "_ON_AMT_" & pname & "]))"
                            Else
                                If Val(mgsthsnq.Rows(n)("gsttype").ToString) = 0 And Val(mgsthsnq.Rows(n)("percent").ToString) = 0 Then
                                    qryksum = "iif(SUM([" & pcode & "_ON_AMT_" & pname & "]) is null,0,SUM([" & pcode & "_ON_AMT_" & pname & "]))"
                                End If
                            End If
                        Else
                            qryksum = "iif(SUM([" & pcode & "_ON_AMT_" & pname & "]) is null,0,SUM([" & pcode & "_ON_AMT_" & pname & "]))"
                        End If
                    Else
                        qrytaxsum = qrytaxsum & "+iif(SUM([" & pcode & "_" & pname & "])is null,0,SUM([" & pcode & "_" & pname & "]))"
                        If IsDBNull(mgsthsnq.Rows(n)("gsttype")) = False Then
                            If (mgsthsnq.Rows(n)("gsttype") = 2 Or mgsthsnq.Rows(n)("gsttype") = 1 Or (mgsthsnq.Rows(n)("gsttype") = 0 And centp = 0 And statep >= 1)) Then
                                qryksum = qryksum & "+iif(SUM([" & pcode & "_ON_AMT_" & pname & "]) is null,0,SUM([" & pcode & "_ON_AMT_" & pname & "]))"
                            Else
                                If Val(mgsthsnq.Rows(n)("gsttype").ToString) = 0 And Val(mgsthsnq.Rows(n)("percent").ToString) = 0 Then
                                    qryksum = qryksum & "+iif(SUM([" & pcode & "_ON_AMT_" & pname & "]) is null,0,SUM([" & pcode & "_ON_AMT_" & pname & "]))"
                                End If
                            End If
                        Else
                            qryksum = qryksum & "+iif(SUM([" & pcode & "_ON_AMT_" & pname & "]) is null,0,SUM([" & pcode & "_ON_AMT_" & pname & "]))"
                        End If
                    End If
                    n = n + 1

                Loop

                ' For each gsttype, the last StructureName read becomes the column alias,
                ' replacing the bracketed default. The cess name, the one the query uses, is put
                ' in brackets, so a name with a space is still a valid alias.
                qry = "select distinct taxplanstructure.StructureName,taxplanstructure.gsttype from taxplanstructure"
                mgsthsnq = pmsFillTable(qry, asCon)
                If mgsthsnq.Rows.Count > 0 Then
                    n = 0
                    Do While n <= mgsthsnq.Rows.Count - 1
                        If IsDBNull(mgsthsnq.Rows(n)("gsttype")) = False Then
                            If mgsthsnq.Rows(n)("gsttype") = 0 Then
                                sgstp = mgsthsnq.Rows(n)("StructureName").ToString
                            End If
                            If mgsthsnq.Rows(n)("gsttype") = 2 Then
                                cgstp = mgsthsnq.Rows(n)("StructureName").ToString
                            End If
                            If mgsthsnq.Rows(n)("gsttype") = 1 Then
                                igstp = mgsthsnq.Rows(n)("StructureName").ToString
                            End If
                            If mgsthsnq.Rows(n)("gsttype") = 4 Then
                                cessp = "[" & mgsthsnq.Rows(n)("StructureName").ToString & "]"
                            End If
                        End If
                        n = n + 1
                    Loop
                End If
            End If

                ' Each per-type sum becomes a select item "(...) AS alias". A type with no ledger
                ' becomes "0 AS alias", so its column exists anyway.
                If cgstsum = "" Then
                    cgstsum = "0 AS " & cgstp
                    cgsttot = 0
                Else
                    cgstsum = "(" & cgstsum & ") AS " & cgstp
                    cgsttot = "SUM(" & cgstp & ")"
                End If

                If sgstsum = "" Then
                    sgstsum = "0 AS " & sgstp
                    sgsttot = 0
                Else
                    sgstsum = "(" & sgstsum & ") AS " & sgstp
                    sgsttot = "SUM(" & sgstp & ")"
                End If

                If igstsum = "" Then
                    igstsum = "0 AS " & igstp
                    igsttot = 0
                Else
                    igstsum = "(" & igstsum & ") AS " & igstp
                    igsttot = "SUM(" & igstp & ")"
                End If

                ' The cess item is placed in the per-line query, and cesstot sums it over each
                ' invoice and rate as [Cess Amount].
                If cesssum = "" Then
                    cesssum = "0 AS " & cessp
                    cesstot = 0
                Else
                    cesssum = "(" & cesssum & ") AS " & cessp
                    cesstot = "SUM(" & cessp & ")"
                End If

                ' The taxable base is aliased [ON AMT(T)] per line and summed per invoice and rate
                ' as [Taxable Value]. With no ledgers it is the constant 0.
                txamtp = "[ON AMT(T)]"
                If qryksum = "" Then qryksum = "0"
                qryksum = "(" & qryksum & ") AS " & txamtp
                qrydistNqty = "SUM(" & txamtp & ")"

            ' Applicable % is 100 minus the plan's LessPerOnAmt when that is positive, so 35 gives
            ' 65, and 0 otherwise. SEZTYPE picks the invoice type: 1 and 2 are SEZ with or without
            ' payment, 3 is deemed export, and 5 is intra-state with IGST plus reverse charge Y.
            ' Anything else is Regular B2B. The escaped slashes in the date format keep the #
            ' literals month/day/year whatever the culture's separator.
            strsqry = ""
            ' mrsql3 holds one row per sale line in the period for parties with a non-blank GSTIN
            ' and quantity above 0. Each line is tied to its tax posting by RecPos when Fast is
            ' set, or else by invoice, product, batch and position, with null positions read as 0.
            ' mrsql4 gives each plan a rate summing its type 0, 1 and 2 percents, so 9% plus 9%
            ' gives Rate 18, and cess is excluded. Zero-rate lines are dropped, and the outer
            ' grouping yields one row per invoice and rate, each repeating the invoice's gross.
            strsqry = "Select bstno as [GSTIN/UIN of Recipient] ,PartyName as [Receiver Name],invno as [Invoice Number],Format(invdate,'dd-MMM-yyyy') as [Invoice date], gross as [Invoice Value],STATECODE & '-' & StateName as [Place Of Supply],iif(SEZTYPE=5,'Y','N') as [Reverse Charge],iif(FIRST(lponamt)>0,(100-FIRST(lponamt)),0) as [Applicable % of Tax Rate],iif(SEZTYPE=0 or SEZTYPE=4 or SEZTYPE is NULL,'Regular B2B',iif(SEZTYPE=1,'SEZ supplies with payment',iif(SEZTYPE=2,'SEZ supplies without payment',iif(SEZTYPE=3,'Deemed Exp',iif(SEZTYPE=5,'Intra-State supplies attracting IGST','Regular B2B'))))) as [Invoice Type],'' as [E-Commerce GSTIN],mrsql4.taxwprcnt as [Rate], " & qrydistNqty & " as [Taxable Value], " & cesstot & " as [Cess Amount] from( Select distinct 'S' as doctype,sale.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,party.SEZTYPE, " &
            " StateMaster.StateName, sale.gross,product.pno1 as ProductCode," &
            "  product.pname as ProductName,  SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos,product.gstProdCategory, saledetail.batchno, " &
            " saledetail.quantity," & qryksum & "," & cesssum & " from (((( (Select * from sale WHERE sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) " &
            "as sale left join Sale_TaxAc on sale.invno=Sale_TaxAc.invno )left join party on sale.pcode=party.pcode)left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) " &
            " left JOIN SALEDETAIL ON " & If(Fast, "SALE_TAXaC.RecPos = saledetail.recpos", "(SALE_TAXaC.INVNO=SALEDETAIL.INVNO AND SALE_TAXaC.PNO1=SALEDETAIL.PNO1 AND SALE_TAXaC.BATCHNO=SALEDETAIL.BATCHNO and iif(sale_taxac.prodpos is null,0,sale_taxac.prodpos)=iif(saledetail.productpos is null,0,saledetail.productpos))") & ") " &
            " left join product on Saledetail.pno1=product.pno1 where len(trim(party.bstno)) > 0 And (gstProdCategory=1 or gstProdCategory=0 " & clfld & " " & gstgr1 & " " & gstgr2 & "  or gstProdCategory is null ) AND quantity > 0   group by SALE.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode ," &
            " party.pname , party.bstno, party.STATECODE,party.SEZTYPE,  StateMaster.StateName, sale.gross,product.pno1, " &
            " Product.pname ,SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos,product.gstProdCategory, saledetail.batchno, " &
            " saledetail.quantity , " & " saledetail.freequantity , saledetail.repqty, saledetail.tax , saledetail.discountrs, saledetail.DisForNet) as mrsql3 " &
            " left join (select taxname,first(LessPerOnAmt) as lponamt, sum(txpercnt) as taxwprcnt from ( " &
            " select distinct  taxplan.taxname,taxplan.LessPerOnAmt,taxplan.orderby,iif((taxplanstructure.GSTTYPE=0 or taxplanstructure.GSTTYPE=1 or taxplanstructure.GSTTYPE=2),taxplan.percent,0) as txpercnt " &
            " ,party.pname as tx,  taxplanstructure.GSTTYPE from ( " & " taxplan inner join party on taxplan.account=party.pcode)" &
            " LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby) " &
            " group by taxname" & ") as mrsql4 on mrsql3.taxper=mrsql4.taxname WHERE mrsql4.taxwprcnt <> 0 " &
            " group by bstno , " &
            " PartyName,invdate,invno, STATECODE,SEZTYPE, " &
            " StateName, gross,mrsql4.taxwprcnt,seriesname,csno order by invdate,seriesname,csno,mrsql4.taxwprcnt"
            '*** End of PMS Reports

        Else


            strsqry = ""
            ' Chalans of types B and P are tied to the party through ccode, and type T chalans
            ' (CNQRY) through cecode. Only header fields are selected, so DISTINCT folds the
            ' repeats made by the detail and itemgoods joins into one row per chalan.
            saleqry = " Select distinct 'S' as doctype,Chalan.cno as invno,Chalan.seriesname,0 as csno , Chalan.cdate as invdate, Party.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,party.SEZTYPE, " &
            " StateMaster.StateName, chalan.rtotal as gross, chalan.TAXPER , chalan.Pks as quantity,chalan.GTotal,chalan.ETaxAmount  from (((Chalan left join Chalandetail on Chalan.cno=Chalandetail.cno)left join party on Chalan.ccode=Party.pcode)left join itemgoods on chalandetail.desc=itemgoods.name)left join statemaster on party.statecode=statemaster.statecode where chalan.ctype in('B','P') and party.bstno <>'' and Chalan.cdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  "

            CNQRY = "Select distinct 'S' as doctype,Chalan.cno as invno,Chalan.seriesname,0 as csno , Chalan.cdate as invdate, Party.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,party.SEZTYPE, " &
            " StateMaster.StateName, chalan.rtotal as gross, chalan.TAXPER , chalan.Pks as quantity,chalan.GTotal,chalan.ETaxAmount  from (((Chalan left join Chalandetail on Chalan.cno=Chalandetail.cno)left join party on Chalan.cecode=Party.pcode)left join itemgoods on chalandetail.desc=itemgoods.name)left join statemaster on party.statecode=statemaster.statecode where chalan.ctype in('T') and party.bstno <>''  and Chalan.cdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  "

            ' Reverse Charge is always N and Applicable % is blank. Taxable Value is GTotal and
            ' Cess Amount is ETaxAmount. A trailing invdate column is kept for the ordering.
            strsqry = "Select distinct bstno as [GSTIN/UIN of Recipient] ,PartyName as [Receiver Name],invno as [Invoice Number],Format(invdate,'dd-MMM-yyyy') as [Invoice date], gross as [Invoice Value],STATECODE & ' - ' & StateName as [Place Of Supply],'N' as [Reverse Charge],'' as [Applicable % of Tax Rate]," &
            "  iif(SEZTYPE=0 or SEZTYPE=4 or SEZTYPE is NULL,'Regular',iif(SEZTYPE=1,'SEZ supplies with payment',iif(SEZTYPE=2,'SEZ supplies without payment',iif(SEZTYPE=3,'Deemed Exp',iif(SEZTYPE=5,'Intra-State supplies attracting IGST','Regular'))))) as [Invoice Type],'' as [E-Commerce GSTIN],Taxper as [Rate], " &
            " GTotal as [Taxable Value], ETaxAmount as [Cess Amount],invdate from( " & saleqry & vbCr & " union all " & vbCr & CNQRY & ") order by invdate,invno,Taxper"
        End If

        dttmp.Clear()
        dttmp.Columns.Clear()

        dttmp.Dispose()
        dttmp = New DataTable

        dttmp = pmsFillTable(strsqry, asCon)
        ' For TMS the trailing invdate column is removed, leaving the same thirteen columns as the
        ' PMS layout. Other non-PMS projects keep it.
        If prjnm = "TMS" Then dttmp.Columns.RemoveAt(dttmp.Columns.Count - 1)


        ' Null text cells become empty strings and null Double cells become 0, so later Val and
        ' Format calls and the copy into dtMain see values. Other column types keep their nulls.
        For Each dr In dttmp.Rows
            For Each dcol In dttmp.Columns
                If dcol.DataType Is GetType(String) Then
                    If IsDBNull(dr(dcol)) Then
                        dr(dcol) = String.Empty
                    End If
                ElseIf dcol.DataType Is GetType(Double) Then
                    If IsDBNull(dr(dcol)) Then
                        dr(dcol) = 0
                    End If
                End If
            Next
        Next
        dttmp.TableName = "B2B DETAIL"
        ' A table of this name from an earlier run is replaced, since DataSet table names are
        ' unique.
        If gsthsn.Tables.Contains("B2B DETAIL") Then gsthsn.Tables.Remove("B2B DETAIL")
        gsthsn.Tables.Add(dttmp)

        If pflag = True Then
            ' Writing at index rr+3 hits the row just added only when dtMain held two rows on
            ' entry. Row 1 takes the totals below, this blank row becomes index 2, and detail row
            ' rr lands at rr+3. dtMain also needs the detail table's columns in the same order.
            dr = dtMain.NewRow

            dtMain.Rows.Add(dr)

            dttmp.Dispose()
            dttmp = New DataTable
            If gsthsn.Tables.Contains("B2B DETAIL") Then
                dttmp = gsthsn.Tables("B2B DETAIL")
                For rr As Integer = 0 To dttmp.Rows.Count - 1
                    dr = dtMain.NewRow
                    dtMain.Rows.Add(dr)
                    For bb As Integer = 0 To dttmp.Columns.Count - 1
                        dtMain.Rows(rr + 3)(bb) = dttmp.Rows(rr)(bb)
                        ' Columns 4, 11 and 12 are Invoice Value, Taxable Value and Cess Amount,
                        ' rewritten as two-decimal text without grouping, so 1234.5 becomes
                        ' 1234.50.
                        If bb = 4 Or bb = 11 Or bb = 12 Then
                            dtMain.Rows(rr + 3)(bb) = Format(Val(dtMain.Rows(rr + 3)(bb).ToString), "########0.00")
                        End If
                    Next
                Next
            End If

            ' Counts distinct recipient GSTINs for the totals row.
            mgsthsn = dttmp.DefaultView.ToTable(True, New String() {"GSTIN/UIN of Recipient"})
            GstinField = mgsthsn.Rows.Count
            mgsthsn.Dispose()

            mgsthsn = New DataTable
            ' Counts distinct invoice numbers, so an invoice split across several rates counts
            ' once.
            mgsthsn = dttmp.DefaultView.ToTable(True, New String() {"Invoice Number"})
            Gsthsncount = mgsthsn.Rows.Count
            mgsthsn.Dispose()

            mgsthsn = New DataTable
            ' Distinct invoice/value pairs stop an invoice's value from being summed once per rate
            ' row. Invoice 101 worth 1180 with rows at 5% and 18% adds 1180, not 2360.
            mgsthsn = dttmp.DefaultView.ToTable(True, New String() {"Invoice Number", "Invoice Value"})

            ' On an empty table Compute returns DBNull, whose text Val reads as 0, so no rows give
            ' totals of 0.
            TotInvVal = Val(mgsthsn.Compute("sum([Invoice Value])", "").ToString)

            ' Taxable value and cess are summed over every row, because each rate row carries its
            ' own share.
            totArea = Val(dttmp.Compute("sum([Taxable Value])", "").ToString)

            totOBuyCost = Val(dttmp.Compute("sum([Cess Amount])", "").ToString)

            ' Totals go into row 1, under the same column positions as the detail values they sum.
            dtMain.Rows(1)(0) = GstinField
            dtMain.Rows(1)(2) = Gsthsncount
            dtMain.Rows(1)(4) = Format(TotInvVal, "########0.00")
            dtMain.Rows(1)(11) = Format(totArea, "########0.00")
            dtMain.Rows(1)(12) = Format(totOBuyCost, "########0.00")
        End If
        Exit Sub
DataFailed:
        ' The handler only reports the error. Rows already added to dtMain or gsthsn stay as they
        ' are.
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub
#End Region
End Module
