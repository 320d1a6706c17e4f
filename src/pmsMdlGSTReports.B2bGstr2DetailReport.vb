' Produces the GSTR-2 B2B detail table of purchases from suppliers that have a GSTIN, with one row
' per invoice and tax rate. MR_B2BGST2 first turns the GST ledger accounts into SQL sum
' expressions, one group per tax type. It nests them in a three-level Access query that it runs
' through pmsFillTable. The result is stored as table "B2B DETAIL" in the shared gsthsn dataset
' and, when pflag is set, copied with its totals into a caller's grid table. That grid gets its 18
' positional columns from MR_CreateColumnForB2BGSTR2, which must run first because rows are copied
' by column index.
Imports System.Data.OleDb
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Drawing.Printing
Imports System.Math
Imports System.Reflection
Imports System.Windows.Forms.DataVisualization.Charting
Imports Newtonsoft.Json

Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' A query is built only when prjnm is "PMS"; apart from that, useCusParty and prjnm only set
    ''' comma3 and comma1. ssno1 and ssno2 pick the invoice number and date columns, the category
    ''' flags widen the product filter, and pflag asks for rows and totals to be written into
    ''' dtMain.
    ''' </summary>
    Private Sub MR_B2BGST2(ByVal dtMain As DataTable, ByVal FromDate As Date, ByVal ToDate As Date, ByVal asCon As OleDb.OleDbConnection, Optional ByVal useCusParty As Boolean = True, Optional ByVal ssno1 As Integer = 0, Optional ByVal ssno2 As Integer = 0, Optional ByVal ExNilAll As Boolean = False, Optional ByVal ExNilHsn As Boolean = False, Optional ByVal ExAll As Boolean = False, Optional ByVal ExHsn As Boolean = False, Optional ByVal NilAll As Boolean = False, Optional ByVal NilHsn As Boolean = False, Optional ByVal NonGstAll As Boolean = False, Optional ByVal NonGstHsn As Boolean = False, Optional ByVal NonOpt As Boolean = False, Optional ByVal pflag As Boolean = False, Optional ByVal prjnm As String = "PMS")
        ' Any statement that raises an error below, including a failing query, is skipped and
        ' execution continues with the next statement, so errors never reach the caller.
        On Error Resume Next
        Dim dr As DataRow
        Dim tempqrstr As String

        Dim TrnsRtList As DataTable = New DataTable
        Dim PartyMas As DataTable = New DataTable
        Dim CompanyList As DataTable = New DataTable
        Dim HSBTrnsList As DataTable = New DataTable
        TrnsRtList = pmsFillTable("Select * from taxplan", asCon)
        HSBTrnsList = pmsFillTable("select * from taxplanstructure", asCon)
        PartyMas = pmsFillTable("select * from Party", asCon)
        CompanyList = pmsFillTable("select * from Company", asCon)

        ' The query range always comes from P_Dt1 and P_Dt2, whatever FromDate and ToDate the
        ' caller passed.
        FromDate = P_Dt1
        ToDate = P_Dt2

        ' comma3 starts at 1 and no branch here sets another value, so the GROUP BY columns in the
        ' sonoBill block are always filled in.
        Dim comma3 As Integer = 1
        Dim comma1 As Integer = 0

        Dim NoOfData As Integer
        Dim TotalNoInvoice As Integer
        Dim TotalInvValue As Double = 0
        Dim TotalTaxValue As Double = 0
        Dim TotalIntegrated As Double = 0
        Dim TotalCentralTax As Double = 0
        Dim TotalStateTax As Double = 0
        Dim CESSAmount As Double = 0

        Dim InsAmt As String
        Dim InsPercent As String
        Dim InsAmtPer As String
        Dim ChrComIGST As String
        Dim ChrComCGST As String
        Dim ChrComSGST As String
        Dim ChrComCESS As String

        Dim ChrIGSTAmt As String
        Dim ChrCGSTAmt As String
        Dim ChrSGSTAmt As String
        Dim ChrCESSAmt As String
        Dim ChrSedAmt As String

        Dim PartyName As String
        Dim PartyCode As Long

        If useCusParty = True Then
            If UCase(prjnm) = "PMS" Or UCase(prjnm) = "TMS" Then
                comma3 = 1
            ElseIf UCase(prjnm) = "HMS" Then
                comma1 = 7
            End If
        End If

        Dim ds As DataTable = New DataTable

        ' Of these strings only ExNil1Str ever receives text; it is appended to the product
        ' category test in the WHERE clause, next to the always-allowed categories 0, 1 and null.
        Dim ExNil1Str As String = ""
        Dim ExNil2Str As String = ""
        Dim ExNil3Str As String = ""
        Dim NilAllStr As String = ""
        Dim NilHsnStr As String = ""
        Dim NilHsn1Str As String = ""
        Dim NilHsn2Str As String = ""
        Dim Nil3Str As String = ""

        ' The flags are checked in a fixed order and each later match overwrites ExNil1Str, so the
        ' last true flag decides. For example, ExNilAll and NilAll both true add only category 2,
        ' while ExAll alone adds category 3.
        If ExNilAll = True Then
            ExNil1Str = " or product.gstProdCategory=3 or product.gstProdCategory=2 "
        End If
        ' Each Hsn flag blanks every extra filter, cancelling a category added by an earlier All
        ' flag; an All flag checked later still adds its own category.
        If ExNilHsn = True Then
            ExNil1Str = ""
            ExNil2Str = ""
            ExNil3Str = ""
            NilAllStr = ""
            NilHsnStr = ""
            NilHsn1Str = ""
            NilHsn2Str = ""
            Nil3Str = ""
        End If
        If ExAll = True Then
            ExNil1Str = " or product.gstProdCategory=3 "
        End If
        If ExHsn = True Then
            ExNil1Str = ""
            ExNil2Str = ""
            ExNil3Str = ""
            NilAllStr = ""
            NilHsnStr = ""
            NilHsn1Str = ""
            NilHsn2Str = ""
            Nil3Str = ""
        End If

        If NilAll = True Then
            ExNil1Str = " or product.gstProdCategory=2 "
        End If
        If NilHsn = True Then
            ExNil1Str = ""
            ExNil2Str = ""
            ExNil3Str = ""
            NilAllStr = ""
            NilHsnStr = ""
            NilHsn1Str = ""
            NilHsn2Str = ""
            Nil3Str = ""
        End If

        If NonGstAll = True Then
            ExNil1Str = " or product.gstProdCategory=4 "
        End If
        If NonGstHsn = True Then
            ExNil1Str = ""
            ExNil2Str = ""
            ExNil3Str = ""
            NilAllStr = ""
            NilHsnStr = ""
            NilHsn1Str = ""
            NilHsn2Str = ""
            Nil3Str = ""
        End If

        ' NonOpt is checked last, so when it is true the query keeps only categories 0, 1 and
        ' null, whatever the other flags say.
        If NonOpt = True Then
            ExNil1Str = ""
            ExNil2Str = ""
            ExNil3Str = ""
            NilAllStr = ""
            NilHsnStr = ""
            NilHsn1Str = ""
            NilHsn2Str = ""
            Nil3Str = ""
        End If

        ' This test is case-sensitive, unlike the UCase checks above, so a lowercase "pms" builds
        ' no query and tempqrstr is left without text.
        If prjnm = "PMS" Then
            Dim strCGST As String = "[CGST]"
            Dim strSGST As String = "[SGST]"
            Dim strIGST As String = "[IGST]"
            Dim strCESS As String = "[CESS]"

            Dim TrnsCnt As Long = 0
            Dim TrnsCnt2 As Long = 0

            Dim GetBillTrns1 As String
            ' Lists each ledger of accounttype 20 with its taxplan rate and its structure's
            ' gsttype; the left joins keep ledgers that have neither, giving null percent or
            ' gsttype. Ordering by pcode puts all rows of one ledger next to each other.
            GetBillTrns1 = "select pname,pcode,percent,gsttype from(select distinct party.pname,party.pcode,taxplan.percent,taxplanstructure.StructureName,taxplanstructure.gsttype from ( party left join taxplan on party.pcode=taxplan.account) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where accounttype=20) order by pcode,percent"
            Dim PartyTrns1 As New DataTable
            PartyTrns1 = pmsFillTable(GetBillTrns1, asCon)
            Dim DTIGSTPP1() As DataRow
            ' TrnsCnt counts CGST rows with a positive rate and TrnsCnt2 counts SGST rows with a
            ' positive rate; together they decide below whether SGST ledgers feed the taxable
            ' value. If this query returns no rows, no tax expressions are built.
            If PartyTrns1.Rows.Count > 0 Then
                DTIGSTPP1 = PartyTrns1.Select("gsttype=2 and percent>0")
                TrnsCnt = DTIGSTPP1.Length
                DTIGSTPP1 = PartyTrns1.Select("gsttype=0 and percent>0")
                TrnsCnt2 = DTIGSTPP1.Length

                For zq As Integer = 0 To PartyTrns1.Rows.Count - 1
                    ' Rows for which MR_SameLedgerAsRowBefore returns true are skipped entirely
                    ' and add no term to any expression.
                    If MR_SameLedgerAsRowBefore(PartyTrns1, zq) Then Continue For
                    PartyName = PartyTrns1.Rows(zq)("pname").ToString
                    ' The ledger name becomes part of a column name: dots turn into @, spaces are
                    ' dropped, and the code plus an underscore is put in front. For pcode 105 and
                    ' name "Tax 9.5 In" this gives [105_Tax9@5In], so the joined tables must
                    ' expose a column of exactly that name, and an ON_AMT_ variant for the base
                    ' amount.
                    PartyName = PartyName.Replace(".", "@").Replace(" ", "")
                    PartyCode = Val(PartyTrns1.Rows(zq)("pcode").ToString)
                    If Not IsDBNull(PartyTrns1.Rows(zq)("gsttype")) Then
                        ' Types map as 0 to SGST, 2 to CGST, 1 to IGST and 4 to cess; any other
                        ' gsttype adds no tax term.
                        If PartyTrns1.Rows(zq)("gsttype") = 0 Then
                            If ChrComSGST = "" Then
                                ' Each term wraps SUM in iif(... is null,0,...) because in Access
                                ' SQL one null sum would make the whole + chain null. The first
                                ' term has no leading + because an unassigned String compares
                                ' equal to "" in VB, and later ledgers of the same type are joined
                                ' with +.
                                ChrComSGST = "iif(SUM([" & PartyCode & "_" & PartyName & "]) is null,0,SUM([" & PartyCode & "_" & PartyName & "]))"
                            Else
                                ChrComSGST = ChrComSGST & "+iif(SUM([" & PartyCode & "_" & PartyName & "]) is null,0,SUM([" & PartyCode & "_" & PartyName & "]))"
                            End If
                        End If
                        If PartyTrns1.Rows(zq)("gsttype") = 2 Then
                            If ChrComCGST = "" Then
                                ChrComCGST = "iif(SUM([" & PartyCode & "_" & PartyName & "]) is null,0,SUM([" & PartyCode & "_" & PartyName & "]))"
                            Else
                                ChrComCGST = ChrComCGST & "+iif(SUM([" & PartyCode & "_" & PartyName & "]) is null,0,SUM([" & PartyCode & "_" & PartyName & "]))"
                            End If
                        End If
                        If PartyTrns1.Rows(zq)("gsttype") = 1 Then
                            If ChrComIGST = "" Then
                                ChrComIGST = "iif(SUM([" & PartyCode & "_" & PartyName & "]) is null,0,SUM([" & PartyCode & "_" & PartyName & "]))"
                            Else
                                ChrComIGST = ChrComIGST & "+iif(SUM([" & PartyCode & "_" & PartyName & "]) is null,0,SUM([" & PartyCode & "_" & PartyName & "]))"
                            End If
                        End If
                        If PartyTrns1.Rows(zq)("gsttype") = 4 Then
                            If ChrComCESS = "" Then
                                ChrComCESS = "iif(SUM([" & PartyCode & "_" & PartyName & "]) is null,0,SUM([" & PartyCode & "_" & PartyName & "]))"
                            Else
                                ChrComCESS = ChrComCESS & "+iif(SUM([" & PartyCode & "_" & PartyName & "]) is null,0,SUM([" & PartyCode & "_" & PartyName & "]))"
                            End If
                        End If
                    End If

                    ' InsPercent gathers the ON_AMT_ columns that make up the taxable value; its =
                    ' "" test stays true until the first term is actually added.
                    InsAmt = "[ON AMT(T)]"
                    If InsPercent = "" Then
                        InsAmtPer = "iif(SUM([" & PartyCode & "_" & PartyName & "])is null,0,SUM([" & PartyCode & "_" & PartyName & "]))"
                        If Not IsDBNull(PartyTrns1.Rows(zq)("gsttype")) Then
                            ' A ledger's base amount counts if the ledger is CGST or IGST, or if
                            ' it is SGST when no CGST ledger has a rate but some SGST ledger does.
                            ' So when both CGST and SGST ledgers carry rates, the shared base is
                            ' taken from the CGST side only and is not added twice.
                            If ((PartyTrns1.Rows(zq)("gsttype") = 2 Or PartyTrns1.Rows(zq)("gsttype") = 1) Or (PartyTrns1.Rows(zq)("gsttype") = 0 And TrnsCnt = 0 And TrnsCnt2 >= 1)) Then
                                InsPercent = "iif(SUM([" & PartyCode & "_ON_AMT_" & PartyName & "]) is null,0,SUM([" & PartyCode & "_ON_AMT_" & PartyName & "]))"
                            Else
                                ' An SGST ledger with a zero rate still adds its base, while a
                                ' rated SGST ledger alongside rated CGST ledgers adds nothing.
                                If Val(PartyTrns1.Rows(zq)("gsttype").ToString) = 0 And Val(PartyTrns1.Rows(zq)("percent").ToString) = 0 Then
                                    InsPercent = "iif(SUM([" & PartyCode & "_ON_AMT_" & PartyName & "]) is null,0,SUM([" & PartyCode & "_ON_AMT_" & PartyName & "]))"
                                End If
                            End If
                        Else
                            ' A ledger with no structure row, and so a null gsttype, always adds
                            ' its base amount to the taxable value.
                            InsPercent = "iif(SUM([" & PartyCode & "_ON_AMT_" & PartyName & "]) is null,0,SUM([" & PartyCode & "_ON_AMT_" & PartyName & "]))"
                        End If
                    Else
                        InsAmtPer = InsAmtPer + "+iif(SUM([" & PartyCode & "_" & PartyName & "])is null,0,SUM([" & PartyCode & "_" & PartyName & "]))"
                        If Not IsDBNull(PartyTrns1.Rows(zq)("gsttype")) Then
                            ' Same selection rule as for the first term, now appended with a
                            ' leading +.
                            If ((PartyTrns1.Rows(zq)("gsttype") = 2 Or PartyTrns1.Rows(zq)("gsttype") = 1) Or (PartyTrns1.Rows(zq)("gsttype") = 0 And TrnsCnt = 0 And TrnsCnt2 >= 1)) Then
                                InsPercent = InsPercent & "+iif(SUM([" & PartyCode & "_ON_AMT_" & PartyName & "]) is null,0,SUM([" & PartyCode & "_ON_AMT_" & PartyName & "]))"
                            Else
                                If Val(PartyTrns1.Rows(zq)("gsttype").ToString) = 0 And Val(PartyTrns1.Rows(zq)("percent").ToString) = 0 Then
                                    InsPercent = InsPercent & "+iif(SUM([" & PartyCode & "_ON_AMT_" & PartyName & "]) is null,0,SUM([" & PartyCode & "_ON_AMT_" & PartyName & "]))"
                                End If
                            End If
                        Else
                            InsPercent = InsPercent & "+iif(SUM([" & PartyCode & "_ON_AMT_" & PartyName & "]) is null,0,SUM([" & PartyCode & "_ON_AMT_" & PartyName & "]))"
                        End If
                    End If

                Next
                ' The aliases of the tax columns come from the structure names. For each gsttype
                ' the last row read replaces the default [CGST], [SGST], [IGST] or [CESS], and the
                ' outer levels of the query refer to these aliases.
                GetBillTrns1 = "select distinct taxplanstructure.StructureName,taxplanstructure.gsttype from taxplanstructure"
                PartyTrns1 = pmsFillTable(GetBillTrns1, asCon)
                If PartyTrns1.Rows.Count > 0 Then
                    For zq As Integer = 0 To PartyTrns1.Rows.Count - 1
                        If Not IsDBNull(PartyTrns1.Rows(zq)("gsttype")) Then
                            If PartyTrns1.Rows(zq)("gsttype") = 0 Then
                                strSGST = "[" & PartyTrns1.Rows(zq)("StructureName").ToString & "]"
                            End If
                            If PartyTrns1.Rows(zq)("gsttype") = 2 Then
                                strCGST = "[" & PartyTrns1.Rows(zq)("StructureName").ToString & "]"
                            End If
                            If PartyTrns1.Rows(zq)("gsttype") = 1 Then
                                strIGST = "[" & PartyTrns1.Rows(zq)("StructureName").ToString & "]"
                            End If
                            If PartyTrns1.Rows(zq)("gsttype") = 4 Then
                                strCESS = "[" & PartyTrns1.Rows(zq)("StructureName").ToString & "]"
                            End If
                        End If
                    Next
                End If
                ' A tax type with no ledger becomes the constant column 0, and its outer sum
                ' becomes the literal 0. Otherwise the + chain is put in parentheses, given an
                ' alias, and summed again by that alias one level up: two SGST ledgers give
                ' (iif(...)+iif(...)) AS [SGST] inside and SUM([SGST]) outside.
                If ChrComCGST = "" Then
                    ChrComCGST = "0 AS " & strCGST
                    ' Assigning the number 0 to this String stores the text "0", which is pasted
                    ' into the query as a literal.
                    ChrCGSTAmt = 0
                Else
                    ChrComCGST = "(" & ChrComCGST & ")" & " AS " & strCGST
                    ChrCGSTAmt = "SUM(" & strCGST & ")"
                End If

                If ChrComSGST = "" Then
                    ChrComSGST = "0 AS " & strSGST
                    ChrSGSTAmt = 0
                Else
                    ChrComSGST = "(" & ChrComSGST & ")" & " AS " & strSGST
                    ChrSGSTAmt = "SUM(" & strSGST & ")"
                End If

                If ChrComIGST = "" Then
                    ChrComIGST = "0 AS " & strIGST
                    ChrIGSTAmt = 0
                Else
                    ChrComIGST = "(" & ChrComIGST & ")" & " AS " & strIGST
                    ChrIGSTAmt = "SUM(" & strIGST & ")"
                End If
                If ChrComCESS = "" Then
                    ChrComCESS = "0 AS " & strCESS
                    ChrCESSAmt = 0
                Else
                    ChrComCESS = "(" & ChrComCESS & ")" & " AS " & strCESS
                    ChrCESSAmt = "SUM(" & strCESS & ")"
                End If

                ' The taxable base chain gets the fixed alias [ON AMT(T)], and ChrSedAmt sums it
                ' in the middle query as [Taxable Value2].
                InsPercent = "(" & InsPercent & ")" & " AS " & InsAmt
                ChrSedAmt = "SUM(" & InsAmt & ")"
            End If

            Dim sno As String = ""
            Dim pdate As String = ""
            Dim sonoinvno As String = ""
            Dim invdate As String = ""
            Dim sonoBill As String = ""
            Dim invdateBill As String = ""

            ' ssno1 = 1 wins over ssno2 and reports sno as the invoice number with invdate. ssno2
            ' = 1 reports invno with invdate, and otherwise sno is used with sdate aliased as
            ' invdate. sonoinvno names the date column for the BETWEEN filter, so the chosen date
            ' also selects the period.
            If ssno1 = 1 Then
                sno = "purchase.Sno AS invno, purchase.invdate,"
                pdate = "transferin.Sno AS invno, transferin.invdate,"
                sonoinvno = "purchase.invdate"
                invdate = "transferin.invdate"
            Else
                If ssno2 = 1 Then
                    sno = "purchase.invno, purchase.invdate,"
                    pdate = "transferin.Invno, transferin.invdate,"
                    sonoinvno = "purchase.invdate"
                    invdate = "transferin.invdate"
                Else
                    sno = "purchase.sno AS invno, purchase.sdate AS invdate,"
                    pdate = "transferin.sno AS invno, transferin.sdate AS invdate,"
                    sonoinvno = "purchase.sdate"
                    invdate = "transferin.sdate"
                End If
            End If

            ' sonoBill repeats the chosen columns without aliases for the inner GROUP BY, because
            ' Access groups on source expressions; it must stay in step with the sno choice above.
            If comma3 = 1 Then
                If ssno1 = 1 Then
                    sonoBill = "purchase.Sno, purchase.invdate,"
                    invdateBill = "transferin.Sno, transferin.invdate,"
                Else
                    If ssno2 = 1 Then
                        sonoBill = "purchase.invno, purchase.invdate,"
                        invdateBill = "transferin.Invno, transferin.invdate,"
                    Else
                        sonoBill = "purchase.sno, purchase.sdate,"
                        invdateBill = "transferin.sno, transferin.sdate"
                    End If
                End If
            End If

            tempqrstr = ""
            ' The innermost select, mrsql3, joins purchases to tax rows, supplier, state, purchase
            ' lines and products. It keeps lines with a supplier GSTIN, a date in range, an
            ' allowed category, itc other than 2 and a billed quantity above 0. Tax rows match
            ' purchase lines on invoice, product, batch and position, with a null position read as
            ' 0 on both sides.
            Dim InsProdStr As String = ""
            ' mrsql4 gives each taxplan name the sum of its GST rates for types 0, 1 and 2, with
            ' cess adding 0. It is matched to the line's TAXPER, so a plan of 9% CGST and 9% SGST
            ' shows Rate 18. SEZTYPE 0, 4, null or unknown maps to Regular, and 1, 2, 3 and 5 map
            ' to the other labels. Since itc = 2 lines are filtered out, Ineligible appears only
            ' for other itc values. The Availed ITC columns repeat the tax paid sums.
            InsProdStr = "Select bstno as [GSTIN of Supplier] ,invno as [Invoice Number],invdate, gross as [Invoice Value],STATECODE & ' - ' & StateName as [Place Of Supply],'N' as [Reverse Charge],iif(SEZTYPE=0 or SEZTYPE=4 or SEZTYPE is NULL,'Regular',iif(SEZTYPE=1,'SEZ supplies with payment',iif(SEZTYPE=2,'SEZ supplies without payment',iif(SEZTYPE=3,'Deemed Exp',iif(SEZTYPE=5,'Intra-State supplies attracting IGST','Regular'))))) as [Invoice Type],mrsql4.taxwprcnt as [Rate], " & ChrSedAmt & " as [Taxable Value2]," & ChrIGSTAmt & " as [Integrated Tax Paid2], " & ChrCGSTAmt & " as [Central Tax Paid2], " & ChrSGSTAmt & " as [State/UT Tax Paid2], " & ChrCESSAmt & " as [Cess Paid2],iif(itc=0 or itc=1,iif(producttype='G','Inputs',iif(producttype='S','Input services','Inputs')),'Ineligible') as [Eligibility For ITC]," & ChrIGSTAmt & " as [Availed ITC Integrated Tax2], " & ChrCGSTAmt & " as [Availed ITC Central Tax2], " & ChrSGSTAmt & " as [Availed ITC State/UT Tax2], " & ChrCESSAmt & " as [Availed ITC Cess2],csno from(  Select distinct 'S' as doctype," & sno & " purchase.AutoInc as csno, Purchase.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,party.SEZTYPE,  StateMaster.StateName, Purchase.gross,product.pno1 as ProductCode,  product.pname as ProductName,  purchasedetail.TAXPER,product.producttype,product.itc,Pur_taxac.prodpos,purchasedetail.productpos,product.gstProdCategory, purchasedetail.batchno,  purchasedetail.qtybilled as quantity," & InsPercent & "," & ChrComCGST & "," & ChrComSGST & "," & ChrComIGST & "," & ChrComCESS & " from (((( Purchase left join Pur_TaxAc on Purchase.sno=Pur_TaxAc.invno )left join party on Purchase.pcode=party.pcode)left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode)  left JOIN PurchaseDETAIL ON (Pur_TAXaC.INVNO=PurchaseDETAIL.SNO AND Pur_TAXaC.PNO1=PurchaseDETAIL.PNO1 AND Pur_TAXaC.BATCHNO=PurchaseDETAIL.BATCHNO and iif(Pur_taxac.prodpos is null,0,Pur_taxac.prodpos)=iif(Purchasedetail.productpos is null,0,Purchasedetail.productpos)))  left join product on Purchasedetail.pno1=product.pno1 where party.bstno <>'' and " & sonoinvno & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and (product.gstProdCategory=1 or product.gstProdCategory=0 " & ExNil1Str & " " & ExNil2Str & " " & ExNil3Str & "  or product.gstProdCategory is null ) and Product.itc<>2 AND purchasedetail.qtybilled > 0  group by " & sonoBill & " purchase.AutoInc, purchase.pcode , party.pname , party.bstno, party.STATECODE,party.SEZTYPE,  StateMaster.StateName, purchase.gross,product.pno1,  Product.pname ,purchasedetail.TAXPER,product.producttype,product.itc ,Pur_taxac.prodpos,purchasedetail.productpos,product.gstProdCategory, purchasedetail.batchno, purchasedetail.qtybilled  ) as mrsql3 left join (select taxname,first(LessPerOnAmt) as lponamt, sum(txpercnt) as taxwprcnt from (  select distinct  taxplan.taxname,taxplan.LessPerOnAmt,taxplan.orderby,iif((taxplanstructure.GSTTYPE=0 or taxplanstructure.GSTTYPE=1 or taxplanstructure.GSTTYPE=2),taxplan.percent,0) as txpercnt  ,party.pname as tx,  taxplanstructure.GSTTYPE from ( taxplan inner join party on taxplan.account=party.pcode) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where applicablefor=2 order by orderby)  group by taxname) as mrsql4 on mrsql3.taxper=mrsql4.taxname group by bstno,producttype,itc, PartyName,invdate,invno, STATECODE,SEZTYPE,  StateName, gross,mrsql4.taxwprcnt,csno order by invdate,csno,mrsql4.taxwprcnt"
            ' The outer level sums the middle rows again per invoice, rate and eligibility label,
            ' merging rows that differed only in producttype or itc but map to the same label.
            ' csno, the purchase AutoInc, keeps two purchases with the same invoice number apart
            ' and is selected last so it can be dropped after the query runs. Dates are shown as
            ' dd-MMM-yy text.
            tempqrstr = "Select [GSTIN of Supplier] ,[Invoice Number],Format(invdate,'dd-MMM-yy') as [Invoice date], [Invoice Value],[Place Of Supply],[Reverse Charge],[Invoice Type], [Rate], sum([Taxable Value2]) as [Taxable Value],sum([Integrated Tax Paid2]) as [Integrated Tax Paid], sum([Central Tax Paid2]) as [Central Tax Paid], sum([State/UT Tax Paid2]) as [State/UT Tax Paid],  sum([Cess Paid2]) as [Cess Paid],[Eligibility For ITC],sum([Availed ITC Integrated Tax2]) as [Availed ITC Integrated Tax], sum([Availed ITC Central Tax2]) as [Availed ITC Central Tax],  sum([Availed ITC State/UT Tax2]) as [Availed ITC State/UT Tax], sum([Availed ITC Cess2]) as [Availed ITC Cess],csno" & " from( " & InsProdStr & ")  " & " group by [GSTIN of Supplier] ,[Invoice Number],invdate, [Invoice Value],[Place Of Supply],[Reverse Charge],[Invoice Type], [Rate],[Eligibility For ITC],csno " & "order by invdate,csno,[Rate]"
        End If

        ds.Clear()
        ds.Columns.Clear()
        ds.Dispose()
        ds = New DataTable
        ds = pmsFillTable(tempqrstr, asCon)
        ' Drops csno, the last selected column, leaving 18 columns whose positions match the grid
        ' from MR_CreateColumnForB2BGSTR2 and the indices used for the totals.
        ds.Columns.RemoveAt(ds.Columns.Count - 1)
        ' Null text cells become empty strings and null Double cells become 0, so the copied grid
        ' shows no DBNull; columns of other types keep their nulls.
        For Each row As DataRow In ds.Rows
            For Each column As DataColumn In ds.Columns
                If column.DataType Is GetType(String) AndAlso IsDBNull(row(column)) Then
                    row(column) = String.Empty
                ElseIf column.DataType Is GetType(Double) AndAlso IsDBNull(row(column)) Then
                    row(column) = 0
                End If
            Next
        Next
        ' The table name is the key read back from gsthsn below, and a DataSet accepts each table
        ' name only once.
        ds.TableName = "B2B DETAIL"
        gsthsn.Tables.Add(ds)
        If pflag = True Then
            ' Appends one blank row so that, on a grid holding only its caption row, row 1 exists
            ' for the totals written below.
            dr = dtMain.NewRow()
            dtMain.Rows.Add(dr)
            ds.Dispose()
            ds = New DataTable
            If gsthsn.Tables.Contains("B2B DETAIL") Then
                ds = gsthsn.Tables("B2B DETAIL")
                ' Result row n goes to grid row n + 3, and the While loop adds blank rows until
                ' that index exists. A grid with 2 rows receiving its first result row gains rows
                ' 2 and 3, and then row 3 is filled.
                For co1 As Integer = 0 To ds.Rows.Count - 1
                    While dtMain.Rows.Count <= co1 + 3
                        dr = dtMain.NewRow()
                        dtMain.Rows.Add(dr)
                    End While
                    ' Cells are copied by position, not by name, so dtMain needs at least as many
                    ' columns as the 18 result columns.
                    For co2 As Integer = 0 To ds.Columns.Count - 1
                        dtMain.Rows(co1 + 3)(co2) = ds.Rows(co1)(co2)
                    Next
                Next
            End If

            Dim dtB2Ss As DataTable = New DataTable
            ' NoOfData counts distinct supplier GSTINs, and TotalNoInvoice counts distinct invoice
            ' numbers; numbers are compared on their own, so two suppliers using the same invoice
            ' number count once.
            dtB2Ss = ds.DefaultView.ToTable(True, "GSTIN of Supplier")
            NoOfData = dtB2Ss.Rows.Count
            dtB2Ss.Dispose()
            dtB2Ss = New DataTable
            dtB2Ss = ds.DefaultView.ToTable(True, "Invoice Number")
            TotalNoInvoice = dtB2Ss.Rows.Count
            dtB2Ss.Dispose()
            dtB2Ss = New DataTable
            ' Distinct number-and-value pairs stop an invoice split over several rate rows from
            ' adding its value more than once: invoice 7 worth 1180 with rows at 5% and 18% adds
            ' 1180, not 2360. An empty table gives DBNull from Compute, which ToString and Val
            ' turn into 0.
            dtB2Ss = ds.DefaultView.ToTable(True, "Invoice Number", "Invoice Value")
            TotalInvValue = Val(dtB2Ss.Compute("sum([Invoice Value])", "").ToString)
            ' Taxable value and tax totals are summed over every row, since each rate row carries
            ' its own share.
            TotalTaxValue = Val(ds.Compute("sum([Taxable Value])", "").ToString)
            TotalIntegrated = Val(ds.Compute("sum([Integrated Tax Paid])", "").ToString)
            TotalCentralTax = Val(ds.Compute("sum([Central Tax Paid])", "").ToString)
            TotalStateTax = Val(ds.Compute("sum([State/UT Tax Paid])", "").ToString)
            CESSAmount = Val(ds.Compute("sum([Cess Paid])", "").ToString)

            ' Row 1 holds the totals under the captions of row 0: column 0 is distinct GSTINs, 1
            ' is distinct invoice numbers, 3 is invoice value, 8 to 12 are taxable value and
            ' taxes, and 14 to 17 are availed ITC. Amounts are text with two decimals and no
            ' grouping, so 12345.6 becomes "12345.60".
            dtMain.Rows(1)(0) = NoOfData
            dtMain.Rows(1)(1) = TotalNoInvoice
            dtMain.Rows(1)(3) = Format(TotalInvValue, "#########0.00")
            dtMain.Rows(1)(8) = Format(TotalTaxValue, "#########0.00")
            dtMain.Rows(1)(9) = Format(TotalIntegrated, "#########0.00")
            dtMain.Rows(1)(10) = Format(TotalCentralTax, "#########0.00")
            dtMain.Rows(1)(11) = Format(TotalStateTax, "#########0.00")
            dtMain.Rows(1)(12) = Format(CESSAmount, "#########0.00")

            dtMain.Rows(1)(14) = Format(TotalIntegrated, "#########0.00")
            dtMain.Rows(1)(15) = Format(TotalCentralTax, "#########0.00")
            dtMain.Rows(1)(16) = Format(TotalStateTax, "#########0.00")
            dtMain.Rows(1)(17) = Format(CESSAmount, "#########0.00")

            TotalTaxValue = 0
            TotalInvValue = 0
            TotalIntegrated = 0
            TotalCentralTax = 0
            TotalStateTax = 0
            CESSAmount = 0
        End If
    End Sub
    ''' <summary>
    ''' Gives the grid table 18 untyped columns, a caption column followed by A1 to A17, in the
    ''' order in which MR_B2BGST2 copies result columns by position and writes totals by index.
    ''' </summary>
    Private Sub MR_CreateColumnForB2BGSTR2(ByVal dtAdv As DataTable)
        On Error Resume Next
        dtAdv.Columns.Add(New DataColumn("Summary Of Supplies From Registered Suppliers B2B(3)", GetType(Object)))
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
        dtAdv.Columns.Add(New DataColumn("A13", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A14", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A15", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A16", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A17", GetType(Object)))

    End Sub
End Module
