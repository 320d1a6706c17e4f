' Builds the B2CS detail sheet of a GST purchase report. It covers purchases in the reporting
' period from suppliers with no registration number (party.bstno empty or null), summed per
' invoice and tax rate, with central, state/UT, integrated and cess tax in separate columns. Tax
' ledger accounts are read first to build per-ledger SUM expressions, which are then spliced into
' Access-dialect SQL over purchase lines and, optionally, debit notes, and the result is filled
' through pmsFillTable. The SQL expects one column per ledger in the joined tax-account tables,
' named from the ledger's code and name. The finished table is added to gsthsn as "B2CS DETAIL"
' and, when pflag is set, copied into dtMain beneath a summary row.
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Data.OleDb
Imports System.Math
Imports System.Data.SqlClient
Imports System.Linq.Enumerable

Partial Module pmsMdlGSTReports

    ''' <summary>
    ''' ssno1 and ssno2 choose which number and date identify an invoice. The Ex, Nil, NonGst and
    ''' NonOpt flags widen or reset the product-category filter, b2cscdnr nets debit notes into the
    ''' result, and pflag also writes rows and totals into dtMain. Report queries are composed only
    ''' when prjnm is "PMS".
    ''' </summary>
    Private Sub MR_B2CSGST2(dtMain As DataTable, FromDate As Date, ToDate As Date, prjname As String, asCon As OleDbConnection, Optional useCusParty As Boolean = True, Optional ssno1 As Integer = 0, Optional ssno2 As Integer = 0, Optional b2cscdnr As Boolean = False, Optional ExNilAll As Boolean = False, Optional ExNilHsn As Boolean = False, Optional ExAll As Boolean = False, Optional ExHsn As Boolean = False, Optional NilAll As Boolean = False, Optional NilHsn As Boolean = False, Optional NonGstAll As Boolean = False, Optional NonGstHsn As Boolean = False, Optional NonOpt As Boolean = False, Optional pflag As Boolean = False, Optional prjnm As String = "PMS")

        ' A failing statement is skipped and execution continues with the next one, so a failed
        ' query leaves its target variables holding their previous values instead of stopping the
        ' report.
        On Error Resume Next

        Dim dtTP As New DataTable
        Dim dtTPS As New DataTable
        Dim dt As New DataTable
        Dim dtParty As New DataTable
        Dim dtCmst As New DataTable
        Dim dtPCRow As DataRow
        Dim icnt As Integer, istNo As Integer, SlNo As Integer, istRow As Integer, inRow As Integer

        Dim oSql As String
        Dim jstr As String
        Dim as1 As String, as2 As Long, as3 As String, as4 As String, as5 As String, as6 As String, as7 As String, as8 As String

        Dim dtpcash As New DataTable
        Dim dtmvat As New DataTable
        Dim dtpcashstr As New DataTable
        Dim dtmvatstr As New DataTable
        Dim dtstax As New DataTable
        Dim dtcardrow As DataView
        Dim dtcardr As New DataTable
        Dim ilast As String, clast As String, vlast As String, elast As String, eplast As String, slast As String
        Dim Max1 As Integer = 0
        Dim itot As Integer = 0
        Dim boolB2cs As Boolean = False
        Dim invlimit As Double = 0
        Dim satline As String, satline2 As String, myn As String
        Dim lcsz1 As String, lcsz2 As String, lcsz3 As String, lcsz4 As String, lcsz5 As String, lcsz6 As String, lcsz7 As String, lcsz8 As String, lcsz9 As String
        Dim lcsz21 As String
        Dim lcsz10 As String, lcsz11 As String, lcsz12 As String, lcsz13 As String, lcsz14 As String, lcsz15 As String, lcsz16 As String, lcsz17 As String, lcsz18 As String, lcsz19 As String, lcsz20 As String
        Dim nT1 As String = "", nt2 As String = "", nt3 As String = ""
        Dim iTP As Integer = 0
        Dim lCnt As Long = 0
        Dim aW As String = "", aW1 As String = "", aW2 As String = ""
        Dim dtGST As New DataTable
        Dim pCount9 As Long, pCount2 As Long, pCount0 As Long
        Dim ds As DataSet = New DataSet
        Dim fc16r2, sc16r2, fc16r24 As String
        Dim isTable As Integer = False
        Dim tots As Double = 0
        Dim mdrow As DataRow
        Dim distinctInvoices As Integer = 0, mfldValue As String = ""
        Dim misEInvoice As Boolean = False

        Dim sbCGST, sbSGST, sbIGST, sbCESS As String
        Dim sbCGSTNm, sbSGSTNm, sbIGSTNm, sbCESSNm As String
        Dim sbCGSTADD, sbSGSTADD, sbIGSTADD, sbCESSADD, sbSlbrADD As String
        Dim sbSlabCnt As Long, sbSlbr As String
        Dim b2csdetail As String

        Dim sZZ2, sZZ3 As String, sZZ As String, tstS As String = ""

        Dim CurRow As Integer = 0

        If b2cscdnr Then
            itot = 1
        End If

        dtTP = pmsFillTable("Select * from taxplan", asCon)

        ' The invoice limit comes from the GSTUNREGINVOICEVALUE row of parameter2; a missing row,
        ' or a stored value of zero or less, falls back to 250000.
        oSql = "Select FieldValue1 as ugross from parameter2 where ucase(FieldName1)='GSTUNREGINVOICEVALUE'"
        dt = pmsFillTable(oSql, asCon)
        If dt.Rows.Count > 0 Then
            If Val(dt.Rows(0)("ugross")) > 0 Then
                invlimit = dt.Rows(0)("ugross")
                dt.Dispose()
            Else
                invlimit = 250000
            End If
        Else
            invlimit = 250000
        End If

        dtTPS = pmsFillTable("select * from taxplanstructure", asCon)
        dtParty = pmsFillTable("select * from Party", asCon)
        dtCmst = pmsFillTable("select * from Company", asCon)

        Dim dtFindData As New DataTable

        dtGST.Clear()
        dtGST.Columns.Clear()
        dtGST = New DataTable

        dtCardrow = New DataView

        Dim iCurD As Date, iPreD As Date

        ' The FromDate and ToDate arguments are overwritten here, so the period always comes from
        ' P_Dt1 and P_Dt2.
        FromDate = P_Dt1
        ToDate = P_Dt2

        Dim NoChk As Boolean = False

        isTable = True

        lCnt = 1

        aW1 = ""
        Dim aLike As Integer = 0
        ' lCnt is already 1 and no branch here changes it, so the group-by column prefix built
        ' further down is set on every run.
        If UCase(prjname) = "PMS" Or UCase(prjname) = "JMS" Or UCase(prjname) = "TRA" Then
            lCnt = 1
        Else
            If UCase(prjname) = "HMS" Then
                aLike = 7
            End If
        End If

        Dim dtTaxStruct As New DataTable
        Dim dtSchemeDetail As New DataTable
        Dim dtbilldetail As New DataTable

        Dim iwz As String = ""
        Dim iwz1 As String = ""
        Dim iwz2 As String = ""

        Dim oSql1 As String = "", oSql2 As String = "", oSql3 As String = "", oSql4 As String = ""
        Dim oSql5 As String = "", oSql6 As String = "", oSql7 As String = "", oSql8 As String = ""

        '3
        If ExNilAll = True Then
            ' The base filter admits categories 0, 1 and null; oSql1 appends extra categories, 3
            ' and 2 here. The blocks run in order, each later setter overwrites oSql1 and every
            ' Hsn flag clears it, so the last applicable flag wins. ExNilAll with NilAll gives
            ' category 2 only, and ExNilAll with ExHsn gives no extra category.
            oSql1 = " or product.gstProdCategory=3 or product.gstProdCategory=2 "  'exempted
        End If
        ' Only oSql1 to oSql3 reach the SQL, so clearing all eight drops every extra category, and
        ' oSql4 to oSql8 stay empty either way.
        If ExNilHsn Then
            oSql1 = ""
            oSql2 = ""
            oSql3 = ""
            oSql4 = ""
            oSql5 = ""
            oSql6 = ""
            oSql7 = ""
            oSql8 = ""
        End If

        '4
        If ExAll = True Then
            ' Exempted only; this replaces whatever ExNilAll added.
            oSql1 = " or product.gstProdCategory=3 "  'exempted
        End If
        If ExHsn = True Then
            oSql1 = ""
            oSql2 = ""
            oSql3 = ""
            oSql4 = ""
            oSql5 = ""
            oSql6 = ""
            oSql7 = ""
            oSql8 = ""
        End If
        '---------------------------------------------------------------------------------
        '5
        If NilAll = True Then
            ' Nil-rated only, overwriting any exempted categories set above.
            oSql1 = " or product.gstProdCategory=2 " 'nilrated
        End If
        If NilHsn Then
            oSql1 = ""
            oSql2 = ""
            oSql3 = ""
            oSql4 = ""
            oSql5 = ""
            oSql6 = ""
            oSql7 = ""
            oSql8 = ""
        End If
        '---------------------------------------------------------------------------------
        '6
        If NonGstAll = True Then
            ' Non-GST category 4 only; as the last setter it overrides ExNilAll, ExAll and NilAll
            ' unless NonGstHsn or NonOpt clears it.
            oSql1 = " or product.gstProdCategory=4 " 'nongst
        End If
        If NonGstHsn = True Then
            oSql1 = ""
            oSql2 = ""
            oSql3 = ""
            oSql4 = ""
            oSql5 = ""
            oSql6 = ""
            oSql7 = ""
            oSql8 = ""
        End If
        '------------For Product without GST Optional------------------------------------
        '7
        If NonOpt Then
            ' NonOpt is checked last, so it removes the extra categories whatever the other flags
            ' chose.
            oSql1 = ""
            oSql2 = ""
            oSql3 = ""
            oSql4 = ""
            oSql5 = ""
            oSql6 = ""
            oSql7 = ""
            oSql8 = ""
        End If

        dtFindData.Dispose()
        dtFindData = New DataTable

        If prjnm = "PMS" Then

            ' Default column aliases; the structure-name loop below replaces each one for which
            ' taxplanstructure has a matching gsttype.
            sbCGSTNm = "[CGST]"
            sbSGSTNm = "[SGST]"
            sbIGSTNm = "[IGST]"
            sbCESSNm = "[CESS]"

            Dim sbCGSTCnt As Long = 0, sbSGSTCnt As Long = 0

            ' Tax ledgers are party rows with accounttype 20, joined to their tax-plan percent and
            ' structure gsttype. Gsttype 2 is collected as central, 0 as state/UT, 1 as integrated
            ' and 4 as cess. Ordering by pcode, then percent, keeps all rows of one ledger
            ' adjacent.
            dt = pmsFillTable("select pname,pcode,percent,gsttype from(select distinct party.pname,party.pcode,taxplan.percent,taxplanstructure.StructureName,taxplanstructure.gsttype from ( party left join taxplan on party.pcode=taxplan.account) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where accounttype=20) order by pcode,percent", asCon)
            If dt.Rows.Count > 0 Then
                Dim drR() As DataRow

                ' These counts of positive-rate central and state ledgers decide below whether
                ' state ledgers add to the taxable value.
                drR = dt.Select("gsttype=2 and percent>0")
                sbCGSTCnt = drR.Length
                drR = dt.Select("gsttype=0 and percent>0")
                sbSGSTCnt = drR.Length
                istRow = 0
                Do While istRow <= dt.Rows.Count - 1
                    ' Rows that MR_SameLedgerAsRowBefore flags are skipped, so they add no second
                    ' term for a ledger.
                    If MR_SameLedgerAsRowBefore(dt, istRow) Then
                        istRow = istRow + 1
                        Continue Do
                    End If
                    ' The ledger's SQL column name is pcode, an underscore, then the name with
                    ' dots turned to "@" and spaces removed. For example, pcode 12 with name
                    ' "C.G.S.T 9" yields [12_C@G@S@T9] for the tax amount and [12_ON_AMT_C@G@S@T9]
                    ' for its taxable amount. Val turns a code with no leading digits into 0.
                    as1 = dt.Rows(istRow)("pname").ToString
                    as1 = as1.Replace(".", "@").Replace(" ", "")
                    as2 = Val(dt.Rows(istRow)("pcode").ToString)

                    If Not IsDBNull(dt.Rows(istRow)("gsttype")) Then
                        If dt.Rows(istRow)("gsttype") = 0 Then
                            ' sbSGST and its siblings start as Nothing, which this VB string
                            ' comparison treats as equal to "". The first ledger of a type
                            ' therefore starts the expression and later ones are joined with "+".
                            ' Each term is wrapped in iif(... is null,0,...) because in Access SQL
                            ' a single null term would make the whole sum null.
                            If sbSGST = "" Then
                                sbSGST = "iif(SUM([" & as2 & "_" & as1 & "]) is null,0,SUM([" & as2 & "_" & as1 & "]))"
                            Else
                                sbSGST = sbSGST + "+" + "iif(SUM([" & as2 & "_" & as1 & "]) is null,0,SUM([" & as2 & "_" & as1 & "]))"
                            End If
                        End If
                        If dt.Rows(istRow)("gsttype") = 2 Then
                            If sbCGST = "" Then
                                sbCGST = "iif(SUM([" & as2 & "_" & as1 & "]) is null,0,SUM([" & as2 & "_" & as1 & "]))"
                            Else
                                sbCGST = sbCGST + "+" + "iif(SUM([" & as2 & "_" & as1 & "]) is null,0,SUM([" & as2 & "_" & as1 & "]))"
                            End If
                        End If
                        If dt.Rows(istRow)("gsttype") = 1 Then
                            If sbIGST = "" Then
                                sbIGST = "iif(SUM([" & as2 & "_" & as1 & "]) is null,0,SUM([" & as2 & "_" & as1 & "]))"
                            Else
                                sbIGST = sbIGST + "+" + "iif(SUM([" & as2 & "_" & as1 & "]) is null,0,SUM([" & as2 & "_" & as1 & "]))"
                            End If
                        End If
                        If dt.Rows(istRow)("gsttype") = 4 Then
                            If sbCESS = "" Then
                                sbCESS = "iif(SUM([" & as2 & "_" & as1 & "]) is null,0,SUM([" & as2 & "_" & as1 & "]))"
                            Else
                                sbCESS = sbCESS + "+" + "iif(SUM([" & as2 & "_" & as1 & "]) is null,0,SUM([" & as2 & "_" & as1 & "]))"
                            End If
                        End If
                    End If

                    as8 = "[ON AMT(T)]"
                    aW2 = "[ON AMT(T)]"
                    ' Central (2) and integrated (1) ledgers always add their ON_AMT column to the
                    ' taxable value, and so does a ledger with no structure. A state ledger (0)
                    ' adds it only when there is no positive-rate central ledger and at least one
                    ' positive-rate state ledger, or when its own rate is zero; cess (4) never
                    ' adds it. With CGST 9% and SGST 9% ledgers, only the CGST taxable amount is
                    ' summed. sbSlbr stays empty until some ledger contributes, so the first
                    ' contributing ledger, not the first row, starts the expression.
                    If sbSlbr = "" Then
                        sc16r2 = "iif(SUM([" & as2 & "_" & as1 & "])is null,0,SUM([" & as2 & "_" & as1 & "]))"

                        If Not IsDBNull(dt.Rows(istRow)("gsttype")) Then

                            If dt.Rows(istRow)("gsttype") = 2 Or dt.Rows(istRow)("gsttype") = 1 Or (dt.Rows(istRow)("gsttype") = 0 And sbCGSTCnt = 0 And sbSGSTCnt >= 1) Then
                                sbSlbr = "iif(SUM([" & as2 & "_ON_AMT_" & as1 & "]) is null,0,SUM([" & as2 & "_ON_AMT_" & as1 & "]))"
                            Else
                                If Val(dt.Rows(istRow)("gsttype").ToString) = 0 And Val(dt.Rows(istRow)("percent").ToString) = 0 Then
                                    sbSlbr = "iif(SUM([" & as2 & "_ON_AMT_" & as1 & "]) is null,0,SUM([" & as2 & "_ON_AMT_" & as1 & "]))"
                                End If
                            End If
                        Else
                            sbSlbr = "iif(SUM([" & as2 & "_ON_AMT_" & as1 & "]) is null,0,SUM([" & as2 & "_ON_AMT_" & as1 & "]))"
                        End If
                    Else
                        sc16r2 = sc16r2 & "+iif(SUM([" & as2 & "_" & as1 & "])is null,0,SUM([" & as2 & "_" & as1 & "]))"
                        If Not IsDBNull(dt.Rows(istRow)("gsttype")) Then

                            If dt.Rows(istRow)("gsttype") = 2 Or dt.Rows(istRow)("gsttype") = 1 Or (dt.Rows(istRow)("gsttype") = 0 And sbCGSTCnt = 0 And sbSGSTCnt >= 1) Then
                                sbSlbr = sbSlbr & "+iif(SUM([" & as2 & "_ON_AMT_" & as1 & "]) is null,0,SUM([" & as2 & "_ON_AMT_" & as1 & "]))"
                            Else
                                If Val(dt.Rows(istRow)("gsttype").ToString) = 0 And Val(dt.Rows(istRow)("percent").ToString) = 0 Then
                                    sbSlbr = sbSlbr & "+iif(SUM([" & as2 & "_ON_AMT_" & as1 & "]) is null,0,SUM([" & as2 & "_ON_AMT_" & as1 & "]))"
                                End If
                            End If
                        Else
                            sbSlbr = sbSlbr & "+iif(SUM([" & as2 & "_ON_AMT_" & as1 & "]) is null,0,SUM([" & as2 & "_ON_AMT_" & as1 & "]))"
                        End If
                    End If
                    istRow = istRow + 1
                Loop

                ' Each gsttype's column alias becomes its structure name in brackets; when several
                ' structures share a gsttype, the last one returned wins.
                oSql = "select distinct taxplanstructure.StructureName,taxplanstructure.gsttype from taxplanstructure"
                dt = pmsFillTable(oSql, asCon)
                If dt.Rows.Count > 0 Then
                    istRow = 0
                    Do While istRow <= dt.Rows.Count - 1
                        If Not IsDBNull(dt.Rows(istRow)("gsttype")) Then
                            If dt.Rows(istRow)("gsttype") = 0 Then
                                sbSGSTNm = "[" & dt.Rows(istRow)("StructureName").ToString & "]"
                            End If
                            If dt.Rows(istRow)("gsttype") = 2 Then
                                sbCGSTNm = "[" & dt.Rows(istRow)("StructureName").ToString & "]"
                            End If
                            If dt.Rows(istRow)("gsttype") = 1 Then
                                sbIGSTNm = "[" & dt.Rows(istRow)("StructureName").ToString & "]"
                            End If
                            If dt.Rows(istRow)("gsttype") = 4 Then
                                sbCESSNm = "[" & dt.Rows(istRow)("StructureName").ToString & "]"
                            End If
                        End If
                        istRow = istRow + 1
                    Loop
                End If
                ' A type with no ledger becomes a literal 0 column in the inner query and a plain
                ' 0 in the outer one, since the integer converts to "0". Otherwise the inner query
                ' carries the parenthesised sum under the alias, and the outer query sums that
                ' alias per invoice and rate.
                If sbCGST = "" Then
                    sbCGST = "0" & " AS " & sbCGSTNm
                    sbCGSTADD = 0
                Else
                    sbCGST = "(" & sbCGST & ") AS " & sbCGSTNm
                    sbCGSTADD = "SUM(" & sbCGSTNm & ")"
                End If
                If sbSGST = "" Then
                    sbSGST = "0" & " AS " & sbSGSTNm
                    sbSGSTADD = 0
                Else
                    sbSGST = "(" & sbSGST & ") AS " & sbSGSTNm
                    sbSGSTADD = "SUM(" & sbSGSTNm & ")"
                End If
                If sbIGST = "" Then
                    sbIGST = "0" & " AS " & sbIGSTNm
                    sbIGSTADD = 0
                Else
                    sbIGST = "(" & sbIGST & ") AS " & sbIGSTNm
                    sbIGSTADD = "SUM(" & sbIGSTNm & ")"
                End If
                If sbCESS = "" Then
                    sbCESS = "0" & " AS " & sbCESSNm
                    sbCESSADD = 0
                Else
                    sbCESS = "(" & sbCESS & ") AS " & sbCESSNm
                    sbCESSADD = "SUM(" & sbCESSNm & ")"
                End If
                ' The summed taxable amount is named [ON AMT(T)] inside the inner query and summed
                ' again by that name outside it.
                sbSlbr = "(" & sbSlbr & ") AS " & as8
                sbSlbrADD = "SUM(" & as8 & ")"
            End If
            Dim sBL As String = ""
            sBL = ""
            Dim groupby As String = ""

            Dim sbInv As String = ""
            Dim sbInv1 As String = ""
            Dim sbIDt As String = ""
            Dim sbIDt1 As String = ""
            Dim sbInv2 As String = ""
            Dim sbInv3 As String = ""

            Dim sbCDNR, sbCDNRT As String

            ' With ssno1 = 1, purchase.Sno and invdate identify the invoice; with ssno2 = 1, the
            ' supplier's invno and invdate do; otherwise Sno with sdate is used. ssno1 wins when
            ' both are 1. sbIDt, the column the period filter tests, follows the same choice.
            If ssno1 = 1 Then
                sbInv = "purchase.Sno AS invno, purchase.invdate,"
                sbInv1 = "transferin.Sno AS invno, transferin.invdate,"
                sbIDt = "purchase.invdate"
                sbIDt1 = "transferin.invdate"
            Else
                If ssno2 = 1 Then
                    sbInv = "purchase.invno, purchase.invdate,"
                    sbInv1 = "transferin.Invno, transferin.invdate,"
                    sbIDt = "purchase.invdate"
                    sbIDt1 = "transferin.invdate"
                Else
                    sbInv = "purchase.sno AS invno, purchase.sdate AS invdate,"
                    sbInv1 = "transferin.sno AS invno, transferin.sdate AS invdate,"
                    sbIDt = "purchase.sdate"
                    sbIDt1 = "transferin.sdate"
                End If
            End If

            If lCnt = 1 Then

                ' sbInv2 repeats the chosen columns without aliases for the inner GROUP BY,
                ' because Access cannot group on select-list aliases.
                If ssno1 = 1 Then
                    sbInv2 = "purchase.Sno, purchase.invdate,"
                    sbInv3 = "transferin.Sno, transferin.invdate,"
                Else
                    If ssno2 = 1 Then
                        sbInv2 = "purchase.invno, purchase.invdate,"
                        sbInv3 = "transferin.Invno, transferin.invdate,"
                    Else
                        sbInv2 = "purchase.sno, purchase.sdate,"
                        sbInv3 = "transferin.sno, transferin.sdate"
                    End If
                End If

            End If

            sBL = ""

            b2csdetail = ""

            ' Inner query mrsql3 yields one row per purchase tax line, matched to its detail line
            ' on invoice, product, batch and position (a null position counts as 0 on both sides).
            ' It is limited to unregistered suppliers, the period, the category filter, itc other
            ' than 2 and billed quantity above 0. Supply type is Intra State when the supplier's
            ' state code equals the first Company row's. mrsql4 adds, per tax name with
            ' applicablefor = 2, only the central, state and integrated percents, so CGST 9, SGST
            ' 9 and cess 1 give Rate 18. Eligibility is Inputs for itc 0 or 1 (Input services for
            ' type S), otherwise Ineligible.
            oSql = "Select PartyName as [Supplier Name] ,invno as [Invoice Number],invdate, gross as [Invoice Value],STATECODE & ' - ' & StateName as [Place Of Supply]," & _
                    "[Supply Type],mrsql4.taxwprcnt as [Rate], " + sbSlbrADD + " as [Taxable Value2]," + sbIGSTADD + " as [Integrated Tax Paid2], " + sbCGSTADD + " as [Central Tax Paid2], " + sbSGSTADD + " as [State/UT Tax Paid2], " + sbCESSADD + " as [Cess Paid2]," +
                    "iif(itc=0 or itc=1,iif(producttype='G','Inputs',iif(producttype='S','Input services','Inputs')),'Ineligible') as [Eligibility For ITC]," + sbIGSTADD + " as [Availed ITC Integrated Tax2], " + sbCGSTADD + " as [Availed ITC Central Tax2], " +
                    sbSGSTADD + " as [Availed ITC State/UT Tax2], " + sbCESSADD + " as [Availed ITC Cess2],csno" +
                 " from(  Select distinct 'S' as doctype," & sbInv & " purchase.AutoInc as csno, Purchase.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,party.SEZTYPE, " & _
                 " StateMaster.StateName, Purchase.gross,product.pno1 as ProductCode, " & _
                 " product.pname as ProductName,iif((Party.STATECODE = '" & dtCmst.Rows(0)("STATECODE") & "'),'Intra State','Inter State') as [Supply Type], " & _
                 " purchasedetail.TAXPER,product.producttype,product.itc,Pur_taxac.prodpos,purchasedetail.productpos,product.gstProdCategory, purchasedetail.batchno, " & _
                 " purchasedetail.qtybilled as quantity," & sbSlbr & "," & sbCGST & "," & sbSGST & "," & sbIGST & "," & sbCESS & " from ((((" & _
                 " Purchase left join Pur_TaxAc on Purchase.sno=Pur_TaxAc.invno )left join party on Purchase.pcode=party.pcode)left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) " & _
                 " left JOIN PurchaseDETAIL ON (Pur_TAXaC.INVNO=PurchaseDETAIL.SNO AND Pur_TAXaC.PNO1=PurchaseDETAIL.PNO1 AND Pur_TAXaC.BATCHNO=PurchaseDETAIL.BATCHNO and iif(Pur_taxac.prodpos is null,0,Pur_taxac.prodpos)=iif(Purchasedetail.productpos is null,0,Purchasedetail.productpos))) " & _
                 " left join product on Purchasedetail.pno1=product.pno1 where (party.bstno IS NULL OR  party.bstno = '') and " & sbIDt & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and (product.gstProdCategory=1 or product.gstProdCategory=0 " & oSql1 & " " & oSql2 & " " & oSql3 & "  or product.gstProdCategory is null ) and Product.itc<>2 AND purchasedetail.qtybilled > 0 " &
                 " group by " & sbInv2 & " purchase.AutoInc, purchase.pcode , party.pname , party.bstno, party.STATECODE,party.SEZTYPE,  StateMaster.StateName, purchase.gross,product.pno1, " & _
                 " Product.pname ,purchasedetail.TAXPER,product.producttype,product.itc ,Pur_taxac.prodpos,purchasedetail.productpos,product.gstProdCategory, purchasedetail.batchno, purchasedetail.qtybilled  ) as mrsql3 left join (select taxname,first(LessPerOnAmt) as lponamt, sum(txpercnt) as taxwprcnt from ( " & _
                 " select distinct  taxplan.taxname,taxplan.LessPerOnAmt,taxplan.orderby,iif((taxplanstructure.GSTTYPE=0 or taxplanstructure.GSTTYPE=1 or taxplanstructure.GSTTYPE=2),taxplan.percent,0) as txpercnt  ,party.pname as tx, " & _
                 " taxplanstructure.GSTTYPE from ( taxplan inner join party on taxplan.account=party.pcode) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where applicablefor=2 order by orderby) " & _
                 " group by taxname) as mrsql4 on mrsql3.taxper=mrsql4.taxname " &
                 "group by PartyName,producttype,itc, PartyName,invdate,invno, STATECODE,SEZTYPE,[Supply Type],  StateName, gross,mrsql4.taxwprcnt,csno order by invdate,csno,mrsql4.taxwprcnt"

            ' This groups the rate rows again per invoice and rate, turns invdate into dd-MMM-yy
            ' text and orders by date, csno and rate. csno sits last here and in every other
            ' variant, so it can be dropped after the fill by removing the final column.
            b2csdetail = "Select [Supplier Name] ,[Invoice Number],Format(invdate,'dd-MMM-yy') as [Invoice date], [Invoice Value],[Place Of Supply],[Supply Type], [Rate], sum([Taxable Value2]) as [Taxable Value],sum([Integrated Tax Paid2]) as [Integrated Tax Paid], sum([Central Tax Paid2]) as [Central Tax Paid], sum([State/UT Tax Paid2]) as [State/UT Tax Paid],  sum([Cess Paid2]) as [Cess Paid],[Eligibility For ITC],sum([Availed ITC Integrated Tax2]) as [Availed ITC Integrated Tax], sum([Availed ITC Central Tax2]) as [Availed ITC Central Tax],  sum([Availed ITC State/UT Tax2]) as [Availed ITC State/UT Tax], sum([Availed ITC Cess2]) as [Availed ITC Cess],csno from( " & oSql & ")  group by [Supplier Name] ,[Invoice Number],invdate, [Invoice Value],[Place Of Supply],[Supply Type], [Rate],[Eligibility For ITC],csno order by invdate,csno,[Rate]"

            Dim b2csDetailRet As String = ""
            ' Same grouping with columns suffixed 4 and a constant 0 for [Taxable Value3], so its
            ' column list lines up one for one with the debit-note query for UNION ALL.
            b2csDetailRet = "Select [Supplier Name] ,[Invoice Number],Format(invdate,'dd-MMM-yy') as [Invoice date], [Invoice Value],[Place Of Supply],[Supply Type], [Rate], sum([Taxable Value2]) as [Taxable Value4],sum([Integrated Tax Paid2]) as [Integrated Tax Paid4], sum([Central Tax Paid2]) as [Central Tax Paid4], sum([State/UT Tax Paid2]) as [State/UT Tax Paid4],  sum([Cess Paid2]) as [Cess Paid4],[Eligibility For ITC],sum([Availed ITC Integrated Tax2]) as [Availed ITC Integrated Tax4], sum([Availed ITC Central Tax2]) as [Availed ITC Central Tax4],  sum([Availed ITC State/UT Tax2]) as [Availed ITC State/UT Tax4], sum([Availed ITC Cess2]) as [Availed ITC Cess4],0 as [Taxable Value3],csno from( " & oSql & ")  group by [Supplier Name] ,[Invoice Number],invdate, [Invoice Value],[Place Of Supply],[Supply Type], [Rate],[Eligibility For ITC],csno order by invdate,csno,[Rate]"

            Dim b2csDetailCDNRT As String = "", sbCDNRAddT
            sbCDNR = ""
            sbCDNRT = "" : sbCDNRAddT = ""

            Dim sRep As String = ""

            sBL = ""

            sBL = ""

            ' The debit-note query has the same shape as the purchase one, with the note's
            ' creditno and creditdate standing as invoice number and date, Debit_TaxAc and
            ' DebitDETAIL as the lines, and quantity above 0 as the line filter. Its extra
            ' [Taxable Value33] carries the taxable amount unsigned. The # date literals are
            ' written month first, and the escaped slashes keep "/" whatever the culture's date
            ' separator.
            oSql = "Select PartyName as [Supplier Name] ,invno as [Invoice Number],invdate, gross as [Invoice Value],STATECODE & ' - ' & StateName as [Place Of Supply]," & _
                "[Supply Type],mrsql4.taxwprcnt as [Rate], " + sbSlbrADD + " as [Taxable Value2]," + sbIGSTADD + " as [Integrated Tax Paid2], " + sbCGSTADD + " as [Central Tax Paid2], " + sbSGSTADD + " as [State/UT Tax Paid2], " + sbCESSADD + " as [Cess Paid2]," +
                "iif(itc=0 or itc=1,iif(producttype='G','Inputs',iif(producttype='S','Input services','Inputs')),'Ineligible') as [Eligibility For ITC]," + sbIGSTADD + " as [Availed ITC Integrated Tax2], " + sbCGSTADD + " as [Availed ITC Central Tax2], " +
                sbSGSTADD + " as [Availed ITC State/UT Tax2], " + sbCESSADD + " as [Availed ITC Cess2]," + sbSlbrADD + " as [Taxable Value33],csno " +
             " from(  Select distinct 'S' as doctype, Debit.creditno as invno,'' as seriesname,Debit.csno ,Debit.creditdate as invdate, Debit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE, " & _
             " StateMaster.StateName, Debit.gross,product.pno1 as ProductCode, " & _
             " product.pname as ProductName,product.producttype,product.itc,unit.unitname,iif((Party.STATECODE = '" & dtCmst.Rows(0)("STATECODE") & "'),'Intra State','Inter State') as [Supply Type], " & _
             " IIF(Product.prodpack is null or product.prodpack='','BLANK',product.prodpack) as HSNCODE,  DebitDETAIL.taxtype as TAXPER ,Debit_taxac.prodpos,Debitdetail.productpos, product.producttype,product.gstProdCategory, Debitdetail.batchno,  '' as StateType, Debitdetail.quantity ,  " & _
             " Debitdetail.quantityfree as freequantity , 0 as repqty, Debitdetail.taxamount as tax , Debitdetail.discount as discountrs, '0.00' as DisForNet, " & sbSlbr & "," & sbCGST & "," & sbSGST & "," & sbIGST & "," & sbCESS &
             " from (((((( Debit left join Debit_TaxAc On Debit.Creditno=Debit_TaxAc.invno )left join party On Debit.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN DebitDETAIL On (Debit_TAXaC.INVNO=DebitDETAIL.CreditNO And Debit_TAXaC.PNO1=DebitDETAIL.PNO1 And Debit_TAXaC.BATCHNO=DebitDETAIL.BATCHNO And iif(Debit_taxac.prodpos Is null,0,Debit_taxac.prodpos)=iif(Debitdetail.productpos Is null,0,Debitdetail.productpos)))  " & _
             " left join product On Debitdetail.pno1=product.pno1) left join PURCHASE on (Debitdetail.retinvno & Debitdetail.retinvdate=purchase.invno & purchase.invdate))left join [unit] on product.unit=[unit].unitno where (party.bstno IS NULL OR  party.bstno = '')  and (product.gstProdCategory=1 or product.gstProdCategory=0 " & oSql1 & " " & oSql2 & " " & oSql3 & "  or product.gstProdCategory is null ) and Debit.Creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and Product.itc<>2 AND Debitdetail.quantity>0 " &
             " group by Debit.creditno,Debit.csno ,Debit.creditdate, Debit.pcode , party.pname , party.bstno, party.STATECODE, " &
             " StateMaster.StateName, Debit.gross,product.pno1, " &
             " Product.pname,product.producttype,product.itc,unit.unitname,product.prodpack ,DebitDETAIL.TAXTYPE ,Debit_taxac.prodpos,Debitdetail.productpos, product.producttype,product.gstProdCategory, Debitdetail.batchno, Debitdetail.quantity , " &
             " Debitdetail.quantityfree , Debitdetail.taxamount , Debitdetail.discount ) As mrsql3 left join (Select taxname,first(LessPerOnAmt) as lponamt, sum(txpercnt) As taxwprcnt " &
             " from (  Select distinct  taxplan.taxname,taxplan.LessPerOnAmt,taxplan.orderby,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx, " &
             " taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=2 order by orderby) " &
             " group by taxname) As mrsql4 On mrsql3.taxper=mrsql4.taxname " &
             " group by PartyName ,invno,invdate, gross,csno,producttype,itc,[Supply Type],StateName,STATECODE,mrsql4.taxwprcnt"

            ' Every amount is multiplied by -1 so debit notes reduce the purchase totals, except
            ' [Taxable Value3], which keeps the notes' positive taxable amount.
            b2csDetailCDNRT = "Select [Supplier Name] ,[Invoice Number],Format(invdate,'dd-MMM-yy') as [Invoice date], [Invoice Value],[Place Of Supply],[Supply Type], [Rate], sum([Taxable Value2])*(-1) as [Taxable Value4],sum([Integrated Tax Paid2])*(-1) as [Integrated Tax Paid4], sum([Central Tax Paid2])*(-1) as [Central Tax Paid4], sum([State/UT Tax Paid2])*(-1) as [State/UT Tax Paid4],  sum([Cess Paid2])*(-1) as [Cess Paid4],[Eligibility For ITC],sum([Availed ITC Integrated Tax2])*(-1) as [Availed ITC Integrated Tax4], sum([Availed ITC Central Tax2])*(-1) as [Availed ITC Central Tax4],  sum([Availed ITC State/UT Tax2])*(-1) as [Availed ITC State/UT Tax4], sum([Availed ITC Cess2])*(-1) as [Availed ITC Cess4],sum([Taxable Value33]) as [Taxable Value3],csno from( " & oSql & ")  group by [Supplier Name] ,[Invoice Number],invdate, [Invoice Value],[Place Of Supply],[Supply Type], [Rate],[Eligibility For ITC],csno "

            ' This union replaces the purchase-only query only when b2cscdnr is True. Rows that
            ' agree on supplier, number, date, value, place, type, rate, eligibility and csno are
            ' then summed into one, and onamt4msg holds the notes' unsigned taxable total (0 for
            ' purchases). csno stays last, so onamt4msg survives the column removal.
            If b2cscdnr = True Then
                b2csdetail = "Select " & _
                "[Supplier Name] ,[Invoice Number],[Invoice date],[Invoice Value],[Place Of Supply],[Supply Type],[Rate], " & _
                "sum([Taxable Value4]) as [Taxable Value], " & _
                "sum([Integrated Tax Paid4]) as [Integrated Tax Paid]," & _
                "sum([Central Tax Paid4]) as [Central Tax Paid],  " & _
                "sum([State/UT Tax Paid4]) as [State/UT Tax Paid]," & _
                "sum([Cess Paid4]) as [Cess Paid]," & _
                "[Eligibility For ITC],  " & _
                "sum([Availed ITC Integrated Tax4]) as [Availed ITC Integrated Tax]," & _
                "sum([Availed ITC Central Tax4]) as [Availed ITC Central Tax],  " & _
                "sum([Availed ITC State/UT Tax4]) as [Availed ITC State/UT Tax]," & _
                "sum([Availed ITC Cess4]) as [Availed ITC Cess]," & _
                "sum([Taxable Value3]) as [onamt4msg]," & _
                "csno  from( " & b2csDetailRet & " union all " & b2csDetailCDNRT & ")  " & _
                "group by [Supplier Name] ,[Invoice Number],[Invoice date],[Invoice Value],[Place Of Supply],[Supply Type],[Rate],[Eligibility For ITC],csno " & _
                "order by [Invoice date],csno,[Rate]"
            End If
        End If

        dtGST.Clear()
        dtGST.Columns.Clear()
        dtGST.Dispose()

        dtGST = New DataTable
        dtGST = pmsFillTable(b2csdetail, asCon)
        ' Drops csno, the final column of whichever query ran.
        dtGST.Columns.RemoveAt(dtGST.Columns.Count - 1)

        ' Null text cells become "" and null Double cells become 0; columns of any other type keep
        ' their nulls.
        For Each mRow As DataRow In dtGST.Rows
            For Each mCol As DataColumn In dtGST.Columns
                If mCol.DataType Is GetType(String) Then
                    If IsDBNull(mRow(mCol)) Then
                        mRow(mCol) = ""
                    End If
                ElseIf mCol.DataType Is GetType(Double) Then
                    If IsDBNull(mRow(mCol)) Then
                        mRow(mCol) = 0
                    End If
                End If
            Next
        Next

        ' This name is the key used to read the table back from gsthsn below.
        dtGST.TableName = "B2CS DETAIL"

        gsthsn.Tables.Add(dtGST)

        If pflag = True Then
            '2
            mdRow = dtMain.NewRow()
            dtMain.Rows.Add(mdRow)
            dtGST.Dispose()
            dtGST = New DataTable
            ' The rows are read back from gsthsn by table name, not from the local variable.
            If gsthsn.Tables.Contains("B2CS DETAIL") Then
                dtGST = gsthsn.Tables("B2CS DETAIL")
                For I As Integer = 0 To dtGST.Rows.Count - 1
                    While dtMain.Rows.Count <= I + 3
                        mdrow = dtMain.NewRow()
                        dtMain.Rows.Add(mdrow)
                    End While
                    For j As Integer = 0 To dtGST.Columns.Count - 1
                        dtMain.Rows(I + 3)(j) = dtGST.Rows(I)(j)
                    Next
                Next
            End If

            dtCardR.Dispose()
            dtCardR = New DataTable
            ' ToTable with distinct set to True keeps one row per invoice number, so its row count
            ' is the invoice count.
            dtCardR = dtGST.DefaultView.ToTable(True, "Invoice Number")
            distinctInvoices = dtCardR.Rows.Count

            dtCardR.Dispose()
            dtCardR = New DataTable
            ' The invoice total sums distinct number-value pairs, so an invoice split over several
            ' rate rows counts once. Invoice 101 worth 1180 with rows at 5 and 18 percent adds
            ' 1180, not 2360.
            dtCardR = dtGST.DefaultView.ToTable(True, "Invoice Number", "Invoice Value")


            Dim invTotal As Double = 0
            Dim onAmtVal As Double = 0
            Dim integAmtVal As Double = 0
            Dim cenAmtVal As Double = 0
            Dim stAmtVal As Double = 0
            Dim cessVal As Double = 0
            ' Compute over no rows returns DBNull, whose text is empty, and Val turns that into 0,
            ' so an empty report writes 0.00 totals.
            invTotal = Val(dtCardR.Compute("sum([Invoice Value])", "").ToString())
            onAmtVal = Val(dtGST.Compute("sum([Taxable Value])", "").ToString())
            integAmtVal = Val(dtGST.Compute("sum([Integrated Tax Paid])", "").ToString())
            cenAmtVal = Val(dtGST.Compute("sum([Central Tax Paid])", "").ToString())
            stAmtVal = Val(dtGST.Compute("sum([State/UT Tax Paid])", "").ToString())
            cessVal = Val(dtGST.Compute("sum([Cess Paid])", "").ToString())

            ' Summary row 1 layout, under the captions of row 0: column 1 holds the invoice
            ' count, 3 the invoice total and 7 the taxable value. Columns 8 to 11 hold integrated,
            ' central, state/UT and cess tax, and columns 13 to 16 repeat those taxes as availed
            ' ITC.
            dtMain.Rows(1)(1) = distinctInvoices
            ' The format gives two decimals and no group separators: 1234.5 becomes "1234.50" and
            ' 0 becomes "0.00".
            dtMain.Rows(1)(3) = Format(invTotal, "#########0.00")
            dtMain.Rows(1)(7) = Format(onAmtVal, "#########0.00")
            dtMain.Rows(1)(8) = Format(integAmtVal, "#########0.00")
            dtMain.Rows(1)(9) = Format(cenAmtVal, "#########0.00")
            dtMain.Rows(1)(10) = Format(stAmtVal, "#########0.00")
            dtMain.Rows(1)(11) = Format(cessVal, "#########0.00")

            dtMain.Rows(1)(13) = Format(integAmtVal, "#########0.00")
            dtMain.Rows(1)(14) = Format(cenAmtVal, "#########0.00")
            dtMain.Rows(1)(15) = Format(stAmtVal, "#########0.00")
            dtMain.Rows(1)(16) = Format(cessVal, "#########0.00")

            onAmtVal = 0 : invTotal = 0 : integAmtVal = 0 : cenAmtVal = 0 : stAmtVal = 0 : cessVal = 0
        End If

    End Sub

End Module
