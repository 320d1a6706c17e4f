' Builds the consolidated e-way bill preparation sheet from sales in a date range, with one row
' per distinct vehicle, delivery place, transport mode, state and transport document. The routine
' reads the company row into quoted SQL constants and turns the product-category flags into extra
' filter text. For prjnm PMS it also assembles tax-ledger sum expressions and a nested Access SQL
' query. The result has its nulls replaced, is added to gsthsn.Tables as "EwayBill Detail" and,
' when pflag is set, is copied into dtMain from row 3 on, with totals in row 1. Any failing step
' jumps to a single handler that shows the error text.
Imports System.Data.OleDb
Imports CrystalDecisions.CrystalReports
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine
Imports Newtonsoft.Json
Imports System.Data.SqlTypes

Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' Fills the e-way bill detail table and, with pflag, copies it into dtMain. Preconditions:
    ''' asCon is open, Company has at least one row and dtMn has at least eight rows. bill_no is
    ''' read only when MRVJHN_GV is 8000 or less.
    ''' </summary>
    Private Sub MRV_CEWBPREPARATIONTOOL(ByVal dtMain As DataTable, ByVal FromDate As DateTime, ByVal ToDate As DateTime, ByVal asCon As OleDbConnection, ByVal bill_no As String, ByVal dtMn As DataTable, Optional ByVal useCusParty As Boolean = True, Optional ByVal ExNilAll As Boolean = False, Optional ByVal ExNilHsn As Boolean = False, Optional ByVal ExAll As Boolean = False, Optional ByVal ExHsn As Boolean = False, Optional ByVal NilAll As Boolean = False, Optional ByVal NilHsn As Boolean = False, Optional ByVal NonGstAll As Boolean = False, Optional ByVal NonGstHsn As Boolean = False, Optional ByVal NonOpt As Boolean = False, Optional ByVal pflag As Boolean = False, Optional ByVal prjnm As String = "PMS")
        ' A failing step ends the sheet with its message.
        On Error GoTo DataFailed
        Dim dt3 As New DataTable
        Dim dt4 As New DataTable
        Dim dt5 As New DataTable
        Dim dt1 As DataTable
        Dim nr As DataRow
        Dim q As String
        Dim cntr, cgstfld, sgstfld, GssW, GssZ, rowNo As Integer
        Dim gTxCp, gTxCgAmtp, gTxSgAmtp, gTxIgAmtp, gTxCsAmtp, gTxAdCsAmtp, gTxStAmtp As String
        Dim gTxCuAmtp, gTxAdsp, gTxDsp As String
        Dim cnfld, cntddte, SupplierGstin, CrnUsr, SuppName, SupplierAddr1 As String
        Dim SuppStateCode, SppName, igstfld, csmfld, gdlcsfld As String
        Dim TxblTotTAx, TxblTotCsTAx, TotPrdTAx, TotCsPrdTAx As String
        Dim TxProductAddl, TxblProductAddl, CustName, PrdName, ChrgOth, gTxFnl As String
        Dim BtchNo, ActvtPnt, ActvtPntText, SaleType, CnfgType, BtchExpDt, BtchWrrntyDt As String
        Dim gBuyCode, gBuyName, gStateCode, StateCodeText, SupplierStateCode As String
        Dim gBuyStateCode, gBuySText, gBuyAddr1, gBuyAddr2, gBuyAddr3, Temp, gSlGstin As String
        Dim gBuyPin, gBuyCST, gBuyGSTIN, gBuyPAN, Style As String
        Dim gsupstcd, gsupaddr, gsupaddr2, gsupaddr3, gsupst, gsupctct As String
        Dim gsppin, gsupphno, gsupmobn, gsupmail, gsupfssai, gsupemail As String
        Dim propstr3 As String = ""
        Dim propstr6 As String = ""
        Dim pritycode As String = ""
        Dim propstr As String = ""
        Dim propstr2 As String = ""
        Dim dtv As New DataTable
        Dim gTxCpct As Double = 0
        Dim GssY As Double = 0
        Dim GssX As Double = 0
        Dim gTxIgAmtpct As Double = 0
        Dim gTxCsAmtpct As Double = 0
        Dim gTxAdCsAmtpct As Double = 0
        Dim GssU As Double = 0
        Dim xtxrs() As DataRow
        Dim dt10 As New DataTable
        Dim gBuyDist As String = ""
        Dim SlSign As String = ""
        Dim FormatedFromDate
        Dim FormatedToDate
        Dim Party_Aut, Party_Service, Party_HSN, Party_Emb, bhsn As String
        Dim dtTaxPlanCess As New DataTable
        Dim dtTaxPlanStruct As New DataTable
        Dim dtParty As New DataTable
        Dim dtCompany As New DataTable
        Dim dtplnStructure As New DataTable
        Dim dtplnstrucrateee As New DataTable

        dtTaxPlanCess = mdlCommon.pmsFillTable("Select * from taxplan", asCon)
        dtTaxPlanStruct = mdlCommon.pmsFillTable("select * from taxplanstructure", asCon)
        dtParty = mdlCommon.pmsFillTable("select * from Party", asCon)
        ' Only the first Company row is read. Its state name comes through a left join, so a state
        ' code missing from statemaster gives an empty state name rather than dropping the
        ' company. An empty Company table makes Rows(0) fail and jumps to the handler.
        dtCompany = mdlCommon.pmsFillTable("select Company.name,Company.bstno,Company.address1,Company.address2,Company.city,Company.pincode,Company.statecode as STCODE,statemaster.statename from Company left join statemaster on company.statecode=statemaster.statecode", asCon)

        Dim ComPanyStateCode, ComPanyName, ComPanyGSTIN, ComPanyAddress1, ComPanyAddress2, ComPanyCity, ComPanyPincode, ComPanyStateName As Object
        ComPanyStateCode = 0
        ComPanyName = ""
        ComPanyGSTIN = ""
        ComPanyAddress1 = ""
        ComPanyAddress2 = ""
        ComPanyCity = ""
        ComPanyPincode = ""
        ComPanyStateName = ""
        ' Each company value is wrapped in single quotes with embedded quotes doubled, so it can
        ' be placed in the SELECT list as a constant. For example, It's Mart becomes 'It''s Mart'.
        ComPanyGSTIN = "'" & dtCompany.Rows(0).Item("bstno").ToString.Replace("'", "''") & "'"
        ComPanyStateCode = dtCompany.Rows(0).Item("STCODE")
        ComPanyName = "'" & dtCompany.Rows(0).Item("name").ToString.Replace("'", "''") & "'"
        ComPanyAddress1 = "'" & dtCompany.Rows(0).Item("address1").ToString.Replace("'", "''") & "'"
        ComPanyAddress2 = "'" & dtCompany.Rows(0).Item("address2").ToString.Replace("'", "''") & "'"
        ComPanyCity = "'" & dtCompany.Rows(0).Item("city").ToString.Replace("'", "''") & "'"
        ComPanyPincode = "'" & dtCompany.Rows(0).Item("pincode").ToString.Replace("'", "''") & "'"
        ComPanyStateName = "'" & dtCompany.Rows(0).Item("StateName").ToString.Replace("'", "''") & "'"

        Dim validationMsg As String = ""

        ' The FromDate and ToDate arguments are replaced here by P_Dt1 and P_Dt2, so the dates a
        ' caller passes do not reach the query.
        FromDate = P_Dt1
        ToDate = P_Dt2

        cntr = 1
        cnfld = ""
        cntddte = ""
        cgstfld = 0
        sgstfld = 0
        SupplierStateCode = ""
        igstfld = ""
        gBuyPin = ""
        gBuyGSTIN = ""
        gBuyAddr1 = ""

        Dim dtsub As New DataTable
        Dim dtorg As New DataTable
        Dim dt101 As New DataTable
        Dim dtEpm As New DataTable
        Dim dtepm1 As New DataTable

        Dim exnilnonoptprdctpttn As String
        Dim exnilnonoptprdctpttn1 As String
        Dim prodqty As String
        Dim prodfreeqty As String
        Dim prodttprice As String
        Dim prodamount As String
        Dim prodtax As String
        Dim prodnetamt As String

        exnilnonoptprdctpttn = ""
        exnilnonoptprdctpttn1 = ""
        prodqty = ""
        prodfreeqty = ""
        prodttprice = ""
        prodamount = ""
        prodtax = ""
        prodnetamt = ""

        ' The category flags are applied in this fixed order and each one replaces the filter
        ' text, so the last flag that is set decides it. With ExNilAll and NonGstAll both set,
        ' only category 4 is added. A later Hsn or NonOpt flag clears whatever an earlier All flag
        ' added.
        If ExNilAll = True Then
            exnilnonoptprdctpttn = " or product.gstProdCategory=3 or product.gstProdCategory=2 "
        End If
        ' The Hsn flags and NonOpt empty the extra filter and the other fragments, which leaves
        ' only categories 0, 1 and null in the query's product test.
        If ExNilHsn = True Then
            exnilnonoptprdctpttn = ""
            exnilnonoptprdctpttn1 = ""
            prodqty = ""
            prodfreeqty = ""
            prodttprice = ""
            prodamount = ""
            prodtax = ""
            prodnetamt = ""
        End If
        If ExAll = True Then
            exnilnonoptprdctpttn = " or product.gstProdCategory=3 "
        End If
        If ExHsn = True Then
            exnilnonoptprdctpttn = ""
            exnilnonoptprdctpttn1 = ""
            prodqty = ""
            prodfreeqty = ""
            prodttprice = ""
            prodamount = ""
            prodtax = ""
            prodnetamt = ""
        End If
        If NilAll = True Then
            exnilnonoptprdctpttn = " or product.gstProdCategory=2 "
        End If
        If NilHsn = True Then
            exnilnonoptprdctpttn = ""
            exnilnonoptprdctpttn1 = ""
            prodqty = ""
            prodfreeqty = ""
            prodttprice = ""
            prodamount = ""
            prodtax = ""
            prodnetamt = ""
        End If
        If NonGstAll = True Then
            exnilnonoptprdctpttn = " or product.gstProdCategory=4 "
        End If
        If NonGstHsn = True Then
            exnilnonoptprdctpttn = ""
            exnilnonoptprdctpttn1 = ""
            prodqty = ""
            prodfreeqty = ""
            prodttprice = ""
            prodamount = ""
            prodtax = ""
            prodnetamt = ""
        End If
        If NonOpt = True Then
            exnilnonoptprdctpttn = ""
            exnilnonoptprdctpttn1 = ""
            prodqty = ""
            prodfreeqty = ""
            prodttprice = ""
            prodamount = ""
            prodtax = ""
            prodnetamt = ""
        End If

        ' Only prjnm equal to PMS builds the ledger expressions and the query. For any other value
        ' q is never assigned before the fill below.
        If prjnm = "PMS" Then
            Dim counnume As Long
            Dim counnumeex As String

            Dim qtl1 As String
            Dim qtl2 As String
            Dim qtl3 As String
            Dim qtl4 As String
            Dim qtl5 As String
            Dim qtl6 As String
            Dim Fstr As String = ""
            Dim Fstr11 As String = ""
            Dim Fstr1 As String = ""
            Dim Fstr7 As String = ""
            Dim Fstr2 As String = ""
            Dim Fstr3 As String = ""
            Dim Fstr4 As String = ""
            Dim Fstr5 As String = ""
            Dim Fstr6 As String = ""

            Dim Ftit As String
            Dim Ftit11 As String
            Dim Ftit1 As String
            Dim Ftit7 As String
            Dim Ftit2 As String
            Dim Ftit3 As String
            Dim Ftit4 As String
            Dim Ftit5 As String
            Dim Ftit6 As String
            Dim counnume1 As Long
            Dim counnumeex1 As Long

            qtl1 = "[CGST]"
            qtl2 = "[SGST]"
            qtl3 = "[IGST]"
            qtl4 = "[CESS]"
            qtl5 = "[ADL CESS]"

            counnume1 = 0
            counnumeex1 = 0
            Dim sql As String
            ' Lists each ledger whose party has accounttype 20, with its tax plan percent and
            ' structure gsttype. Sorting by pcode and percent keeps the rows of one ledger next to
            ' each other.
            sql = "select pname,pcode,percent,gsttype from(select distinct party.pname,party.pcode,taxplan.percent,taxplanstructure.StructureName,taxplanstructure.gsttype from ( party left join taxplan on party.pcode=taxplan.account) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where accounttype=20) order by pcode,percent"
            dtplnstrucrateee = mdlCommon.pmsFillTable(sql, asCon)
            ' When no accounttype 20 ledger is found, every expression string stays empty and the
            ' structure aliases keep their defaults.
            If dtplnstrucrateee.Rows.Count > 0 Then

                ' counnume1 counts gsttype 2 rows with a positive percent, and counnumeex1 counts
                ' gsttype 0 rows with a positive percent. Together they decide below whether
                ' gsttype 0 ledgers join the on-amount total.
                xtxrs = dtplnstrucrateee.Select("gsttype=2 and percent>0")
                counnume1 = xtxrs.Length
                xtxrs = dtplnstrucrateee.Select("gsttype=0 and percent>0")
                counnumeex1 = xtxrs.Length
                rowNo = 0
                While rowNo <= dtplnstrucrateee.Rows.Count - 1
                    ' Rows for which MR_SameLedgerAsRowBefore returns True add nothing. rowNo must
                    ' be advanced before Continue While, because the loop has no other step and
                    ' would repeat the same row forever.
                    If MR_SameLedgerAsRowBefore(dtplnstrucrateee, rowNo) Then
                        rowNo = rowNo + 1
                        Continue While
                    End If


                    ' Builds the ledger's column name from its code and its name. Example: pcode
                    ' 12 and pname "Out. GST 9" give Fstr11 "Out@GST9", the column [12_Out@GST9]
                    ' and the on-amount column [12_ON_AMT_Out@GST9]. A non-numeric pcode makes Val
                    ' return 0.
                    Fstr11 = (dtplnstrucrateee.Rows(rowNo)("pname").ToString).Replace(".", "@").Replace(" ", "")
                    counnume = Val(dtplnstrucrateee.Rows(rowNo)("pcode").ToString)
                    ' Each gsttype adds a SUM term of the ledger column to its own expression: 0
                    ' to Fstr7, 2 to Fstr1, 1 to Fstr2, 4 to Fstr4 and 3 to Fstr5. A null gsttype
                    ' adds to none of them. The iif turns a NULL sum into 0, so one ledger with no
                    ' postings cannot make the whole added total NULL.
                    If IsDBNull(dtplnstrucrateee.Rows(rowNo)("gsttype")) = False Then
                        If dtplnstrucrateee.Rows(rowNo)("gsttype") = 0 Then
                            If Fstr7 = "" Then
                                Fstr7 = "iif(SUM([" & counnume & "_" & Fstr11 & "]) is null,0,SUM([" & counnume & "_" & Fstr11 & "]))"
                            Else
                                Fstr7 = Fstr7 + "+iif(SUM([" & counnume & "_" & Fstr11 & "]) is null,0,SUM([" & counnume & "_" & Fstr11 & "]))"
                            End If
                        End If
                        If dtplnstrucrateee.Rows(rowNo)("gsttype") = 2 Then
                            If Fstr1 = "" Then
                                Fstr1 = "iif(SUM([" & counnume & "_" & Fstr11 & "]) is null,0,SUM([" & counnume & "_" & Fstr11 & "]))"
                            Else
                                Fstr1 = Fstr1 + "+iif(SUM([" & counnume & "_" & Fstr11 & "]) is null,0,SUM([" & counnume & "_" & Fstr11 & "]))"
                            End If
                        End If
                        ' gsttype 1 ledgers also build Fstr6, an OR of tests that is true when any
                        ' of their sums is above zero.
                        If dtplnstrucrateee.Rows(rowNo)("gsttype") = 1 Then
                            If Fstr2 = "" Then
                                Fstr2 = "iif(SUM([" & counnume & "_" & Fstr11 & "]) is null,0,SUM([" & counnume & "_" & Fstr11 & "]))"
                            Else
                                Fstr2 = Fstr2 + "+iif(SUM([" & counnume & "_" & Fstr11 & "]) is null,0,SUM([" & counnume & "_" & Fstr11 & "]))"
                            End If

                            If Fstr6 = "" Then
                                Fstr6 = "val(iif(SUM([" & counnume & "_" & Fstr11 & "]) is null,0,SUM([" & counnume & "_" & Fstr11 & "])))>0"
                            Else
                                Fstr6 = Fstr6 + " or val(iif(SUM([" & counnume & "_" & Fstr11 & "]) is null,0,SUM([" & counnume & "_" & Fstr11 & "])))>0"
                            End If

                        End If
                        If dtplnstrucrateee.Rows(rowNo)("gsttype") = 4 Then
                            If Fstr4 = "" Then
                                Fstr4 = "iif(SUM([" & counnume & "_" & Fstr11 & "]) is null,0,SUM([" & counnume & "_" & Fstr11 & "]))"
                            Else
                                Fstr4 = Fstr4 + "+iif(SUM([" & counnume & "_" & Fstr11 & "]) is null,0,SUM([" & counnume & "_" & Fstr11 & "]))"
                            End If
                        End If
                        If dtplnstrucrateee.Rows(rowNo)("gsttype") = 3 Then
                            If Fstr5 = "" Then
                                Fstr5 = "iif(SUM([" & counnume & "_" & Fstr11 & "]) is null,0,SUM([" & counnume & "_" & Fstr11 & "]))"
                            Else
                                Fstr5 = Fstr5 + "+iif(SUM([" & counnume & "_" & Fstr11 & "]) is null,0,SUM([" & counnume & "_" & Fstr11 & "]))"
                            End If
                        End If
                    End If

                    Ftit6 = "[ON AMT(T)]"


                    ' The branch depends on whether Fstr has a term yet. While Fstr is still
                    ' empty, both Fstr3 and Fstr are assigned rather than appended to; after that,
                    ' terms are added with a plus sign. Fstr3 takes the ledger column of each row
                    ' that gets here, while Fstr takes only the on-amount columns chosen below.
                    If Fstr = "" Then
                        Fstr3 = "iif(SUM([" & counnume & "_" & Fstr11 & "])is null,0,SUM([" & counnume & "_" & Fstr11 & "]))"

                        If IsDBNull(dtplnstrucrateee.Rows(rowNo)("gsttype")) = False Then
                            ' An on-amount column is added for gsttype 2 or 1. For gsttype 0 it is
                            ' added only when no gsttype 2 ledger has a positive percent and at
                            ' least one gsttype 0 ledger does. Example: with counnume1 = 0 and
                            ' counnumeex1 = 2, a gsttype 0 row is added; with counnume1 = 1 it is
                            ' left out unless its own percent is 0. gsttype 3 and 4 rows add
                            ' nothing here.
                            If dtplnstrucrateee.Rows(rowNo)("gsttype") = 2 Or dtplnstrucrateee.Rows(rowNo)("gsttype") = 1 Or (dtplnstrucrateee.Rows(rowNo)("gsttype") = 0 And counnume1 = 0 And counnumeex1 >= 1) Then
                                Fstr = "iif(SUM([" & counnume & "_ON_AMT_" & Fstr11 & "]) is null,0,SUM([" & counnume & "_ON_AMT_" & Fstr11 & "]))"
                            Else
                                ' A gsttype 0 ledger with a zero percent still contributes its
                                ' on-amount column, whatever the counts above are.
                                If Val(dtplnstrucrateee.Rows(rowNo)("gsttype").ToString) = 0 And Val(dtplnstrucrateee.Rows(rowNo)("percent").ToString) = 0 Then
                                    Fstr = "iif(SUM([" & counnume & "_ON_AMT_" & Fstr11 & "]) is null,0,SUM([" & counnume & "_ON_AMT_" & Fstr11 & "]))"
                                End If
                            End If
                        Else
                            ' A ledger with no structure gsttype always contributes its on-amount
                            ' column.
                            Fstr = "iif(SUM([" & counnume & "_ON_AMT_" & Fstr11 & "]) is null,0,SUM([" & counnume & "_ON_AMT_" & Fstr11 & "]))"
                        End If

                    Else

                        Fstr3 = Fstr3 + "+iif(SUM([" & counnume & "_" & Fstr11 & "])is null,0,SUM([" & counnume & "_" & Fstr11 & "]))"
                        If IsDBNull(dtplnstrucrateee.Rows(rowNo)("gsttype")) = False Then
                            If dtplnstrucrateee.Rows(rowNo)("gsttype") = 2 Or dtplnstrucrateee.Rows(rowNo)("gsttype") = 1 Or (dtplnstrucrateee.Rows(rowNo)("gsttype") = 0 And counnume1 = 0 And counnumeex1 >= 1) Then
                                Fstr = Fstr + "+iif(SUM([" & counnume & "_ON_AMT_" & Fstr11 & "]) is null,0,SUM([" & counnume & "_ON_AMT_" & Fstr11 & "]))"
                            Else
                                If Val(dtplnstrucrateee.Rows(rowNo)("gsttype").ToString) = 0 And Val(dtplnstrucrateee.Rows(rowNo)("percent").ToString) = 0 Then
                                    Fstr = Fstr + "+iif(SUM([" & counnume & "_ON_AMT_" & Fstr11 & "]) is null,0,SUM([" & counnume & "_ON_AMT_" & Fstr11 & "]))"
                                End If
                            End If
                        Else
                            Fstr = Fstr + "+iif(SUM([" & counnume & "_ON_AMT_" & Fstr11 & "]) is null,0,SUM([" & counnume & "_ON_AMT_" & Fstr11 & "]))"
                        End If

                    End If
                    rowNo = rowNo + 1
                End While

                ' Maps each gsttype to a bracketed structure name that is used as the alias of its
                ' total. gsttype 2 sets qtl1, 0 sets qtl2, 1 sets qtl3, 4 sets qtl4 and 3 sets
                ' qtl5. If several structures share a gsttype, the one read last wins.
                sql = "select distinct taxplanstructure.StructureName,taxplanstructure.gsttype from taxplanstructure"
                dtplnstrucrateee = mdlCommon.pmsFillTable(sql, asCon)
                If dtplnstrucrateee.Rows.Count > 0 Then
                    rowNo = 0
                    While rowNo <= dtplnstrucrateee.Rows.Count - 1
                        If IsDBNull(dtplnstrucrateee.Rows(rowNo)("gsttype")) = False Then
                            If dtplnstrucrateee.Rows(rowNo)("gsttype") = 0 Then
                                qtl2 = "[" & dtplnstrucrateee.Rows(rowNo)("StructureName").ToString & "]"
                            End If
                            If dtplnstrucrateee.Rows(rowNo)("gsttype") = 2 Then
                                qtl1 = "[" & dtplnstrucrateee.Rows(rowNo)("StructureName").ToString & "]"
                            End If
                            If dtplnstrucrateee.Rows(rowNo)("gsttype") = 1 Then
                                qtl3 = "[" & dtplnstrucrateee.Rows(rowNo)("StructureName").ToString & "]"
                            End If
                            If dtplnstrucrateee.Rows(rowNo)("gsttype") = 4 Then
                                qtl4 = "[" & dtplnstrucrateee.Rows(rowNo)("StructureName").ToString & "]"
                            End If
                            If dtplnstrucrateee.Rows(rowNo)("gsttype") = 3 Then
                                qtl5 = "[" & dtplnstrucrateee.Rows(rowNo)("StructureName").ToString & "]"
                            End If
                        End If
                        rowNo = rowNo + 1
                    End While
                End If
                ' Each total becomes a SELECT item aliased with its structure name. A gsttype with
                ' no ledger yields the constant 0, so the alias still exists, and its Ftit becomes
                ' the string "0" instead of a SUM. Example: Fstr1 "a+b" becomes "(a+b) AS [CGST]"
                ' and Ftit1 becomes "SUM([CGST])".
                If Fstr1 = "" Then
                    Fstr1 = "0 AS " & qtl1
                    Ftit1 = 0
                Else
                    Fstr1 = "(" & Fstr1 & ") AS " & qtl1
                    Ftit1 = "SUM(" & qtl1 & ")"
                End If
                If Fstr7 = "" Then
                    Fstr7 = "0 AS " & qtl2
                    Ftit7 = 0
                Else
                    Fstr7 = "(" & Fstr7 & ") AS " & qtl2
                    Ftit7 = "SUM(" & qtl2 & ")"
                End If
                If Fstr2 = "" Then
                    Fstr2 = "0 AS " & qtl3
                    Ftit2 = 0
                Else
                    Fstr2 = "(" & Fstr2 & ") AS " & qtl3
                    Ftit2 = "SUM(" & qtl3 & ")"
                End If
                If Fstr4 = "" Then
                    Fstr4 = "0 AS " & qtl4
                    Ftit4 = 0
                Else
                    Fstr4 = "(" & Fstr4 & ") AS " & qtl4
                    Ftit4 = "SUM(" & qtl4 & ")"
                End If
                If Fstr5 = "" Then
                    Fstr5 = "0 AS " & qtl5
                    Ftit5 = 0
                Else
                    Fstr5 = "(" & Fstr5 & ") AS " & qtl5
                    Ftit5 = "SUM(" & qtl5 & ")"
                End If

                ' The on-amount total is aliased [ON AMT(T)], and Ftit11 sums that alias again for
                ' an outer level.
                Fstr = "(" & Fstr & ") AS " & Ftit6
                Ftit11 = "SUM(" & Ftit6 & ")"

            End If

            ' Row 7, column 1 of dtMn holds the batch setting. Yes fills the batch fragments with
            ' batch number and expiry date, which propstr3 shows as dd/MM/yyyy. Any other value
            ' leaves all five fragments empty.
            If dtMn.Rows(7)(1) = "Yes" Then
                pritycode = ",Stock.batchno,stock.expdate"
                propstr = ",Stock.batchno,expdate"
                propstr2 = ",batchno,expdate"
                propstr3 = ",batchno as [Batch Name],Format(expdate,'dd/MM/yyyy')  as [Batch Expiry Dt],'' as [Warranty Dt] "
                propstr6 = ",batchno,expdate "

            Else
                pritycode = ""
                propstr = ""
                propstr2 = ""
                propstr3 = ""
                propstr6 = ""
            End If
            ' Above 8000, the invoices are chosen by joining Temp4 to sale on string1 = invno.
            ' Otherwise they are listed inline through bill_no. Both versions also apply the
            ' invoice date range.
            If MRVJHN_GV > 8000 Then
                ' The query has nested layers. mrsql3 gives one row per matching sale line, with
                ' company, buyer, delivery and transport fields. mrsql4 groups tax plans and is
                ' joined on the line's taxper. The next layer groups by invoice, product and rate,
                ' summing quantity, free quantity, net amount and, when afterbefore is 2,
                ' discount. Outer layers keep rows that have a transport mode and a vehicle number
                ' or transport document, and return distinct vehicle, place, mode, state and
                ' document values with an empty E-Way Bill No.
                q = ""
                ' Delivery fields come from the party when SUPDELIVERYISSAME is 1. They also come
                ' from the party when it is null or 0 and the delivery address, place, state and
                ' pin code are all null or empty. Otherwise the sale's delivery values are used,
                ' with the state name taken through the state1 alias. TransModeNo 1 to 4 map to
                ' Road, Rail, Air and Ship, and any other value gives an empty mode that the outer
                ' filter drops. Lines need a quantity above 0.
                q = "Select distinct [Vehicle No],[Place*],[Trans Mode*],[State*],'' as [E-Way Bill No*],[Trans DocNo],[Trans Date] from(  Select [Supply Type *],[Sub Type *],[Doc Type *],[Doc No *],[Doc Date *],[From_OtherPartyName],[From_GSTIN *],[From_Address1],[From_Address2],[From_Place],[From_Pin Code *],[From_State *],[Dispatch State *],[To_OtherPartyName],[To_GSTIN *],[To_Address1],[To_Address2],[Place*],[To_Pin Code *],[State*],[Ship To State *],[Product], [Description],[HSN *],([Quantity5 *]) as [Qty],([Free Quantity5]) as [Free Quantity],[Unit],  [Gross Amount *],([Discount5]) as [Discount],([Other charges5]) as [Others],[Gross Amount *] as [Total Invoice Value *],[Ratetype],[cessperorqty],[Trans ID],[Trans Name],[Trans Mode*],[Distance (Km) *],[Trans DocNo],[Trans Date],[Vehicle No],[Vehicle Type],seriesname,csno , invdate from(  Select [Supply Type *],[Sub Type *],[Doc Type *],[Doc No *],[Doc Date *],[From_OtherPartyName],[From_GSTIN *],[From_Address1],[From_Address2],[From_Place],[From_Pin Code *],[From_State *],[Dispatch State *],[To_OtherPartyName],[To_GSTIN *],[To_Address1],[To_Address2],[Place*],[To_Pin Code *],[State*],[Ship To State *],[Product], [Description],[HSN *],sum(saledetail.quantity) as [Quantity5 *],sum(saledetail.freequantity) as [Free Quantity5],[Unit],  sale.gross as [Gross Amount *],iif(afterbefore=2,sum(saledetail.discount),0) as [Discount5] ,0 as [Other charges5],sale.gross,sum(saledetail.netamount) as [Item Total5 *],mrsql4.GSTTYPE as [Ratetype],IIF(mrsql4.GSTTYPE=0 OR mrsql4.GSTTYPE=2,IIF(mrsql4.GSTTYPE=0,0,mrsql4.taxwprcnt)) as [Rate5],IIF(mrsql4.GSTTYPE=1,mrsql4.taxwprcnt,0) as [Rate5555],[cessperorqty],[Trans ID],[Trans Name],[Trans Mode*],[Distance (Km) *],[Trans DocNo],[Trans Date],[Vehicle No],[Vehicle Type],seriesname,csno , invdate from(  Select distinct 'Outward' AS [Supply Type *],'Supply' AS [Sub Type *],'Tax Invoice' as [Doc Type *],sale.invno as [Doc No *], Format(sale.invdate,'dd/MM/yyyy') as [Doc Date *]," & ComPanyName & " as [From_OtherPartyName]," & ComPanyGSTIN & " AS [From_GSTIN *]," & ComPanyAddress1 & " as [From_Address1]," & ComPanyAddress2 & " as [From_Address2]," & ComPanyCity & " as [From_Place]," & ComPanyPincode & " as [From_Pin Code *]," & ComPanyStateName & " as [From_State *]," & ComPanyStateName & " as [Dispatch State *], " &
                    " party.pname as [To_OtherPartyName], party.bstno as [To_GSTIN *],IIf(sale.SUPDELIVERYISSAME = 1 OR ((sale.SUPDELIVERYISSAME IS NULL or sale.SUPDELIVERYISSAME=0) AND ((sale.ADDRESSOFDELIVERY IS NULL OR sale.ADDRESSOFDELIVERY='') AND (sale.PLACEOFDELIVERY IS NULL OR sale.PLACEOFDELIVERY='') AND (sale.DELIVERYSTATE IS NULL OR sale.DELIVERYSTATE='') AND (SALE.Deliverypincode is null or SALE.Deliverypincode=''))),party.address1,sale.ADDRESSOFDELIVERY) as [To_Address1], " &
                    " iif(sale.SUPDELIVERYISSAME = 1 Or ((sale.SUPDELIVERYISSAME Is NULL Or sale.SUPDELIVERYISSAME=0) And ((sale.ADDRESSOFDELIVERY Is NULL Or sale.ADDRESSOFDELIVERY='') AND (sale.PLACEOFDELIVERY IS NULL OR sale.PLACEOFDELIVERY='') AND (sale.DELIVERYSTATE IS NULL OR sale.DELIVERYSTATE='') AND (SALE.Deliverypincode is null or SALE.Deliverypincode=''))),party.address2,'') as [To_Address2], " &
                    " iif(sale.SUPDELIVERYISSAME = 1 OR ((sale.SUPDELIVERYISSAME IS NULL or sale.SUPDELIVERYISSAME=0) AND ((sale.ADDRESSOFDELIVERY IS NULL OR sale.ADDRESSOFDELIVERY='') AND (sale.PLACEOFDELIVERY IS NULL OR sale.PLACEOFDELIVERY='') AND (sale.DELIVERYSTATE IS NULL OR sale.DELIVERYSTATE='') AND (SALE.Deliverypincode is null or SALE.Deliverypincode=''))),party.City,sale.PLACEOFDELIVERY) as [Place*], " &
                    " iif(sale.SUPDELIVERYISSAME = 1 Or ((sale.SUPDELIVERYISSAME Is NULL Or sale.SUPDELIVERYISSAME=0) And ((sale.ADDRESSOFDELIVERY Is NULL Or sale.ADDRESSOFDELIVERY='') AND (sale.PLACEOFDELIVERY IS NULL OR sale.PLACEOFDELIVERY='') AND (sale.DELIVERYSTATE IS NULL OR sale.DELIVERYSTATE='') AND (SALE.Deliverypincode is null or SALE.Deliverypincode=''))),party.pincode,SALE.Deliverypincode) as [To_Pin Code *],  " &
                    " iif(sale.SUPDELIVERYISSAME = 1 OR ((sale.SUPDELIVERYISSAME IS NULL or sale.SUPDELIVERYISSAME=0) AND ((sale.ADDRESSOFDELIVERY IS NULL OR sale.ADDRESSOFDELIVERY='') AND (sale.PLACEOFDELIVERY IS NULL OR sale.PLACEOFDELIVERY='') AND (sale.DELIVERYSTATE IS NULL OR sale.DELIVERYSTATE='') AND (SALE.Deliverypincode is null or SALE.Deliverypincode=''))),StateMaster.StateName,state1.StateName) as [State*], " &
                    " iif(sale.SUPDELIVERYISSAME = 1 OR ((sale.SUPDELIVERYISSAME IS NULL or sale.SUPDELIVERYISSAME=0) AND ((sale.ADDRESSOFDELIVERY IS NULL OR sale.ADDRESSOFDELIVERY='') AND (sale.PLACEOFDELIVERY IS NULL OR sale.PLACEOFDELIVERY='') AND (sale.DELIVERYSTATE IS NULL OR sale.DELIVERYSTATE='') AND (SALE.Deliverypincode is null or SALE.Deliverypincode=''))),StateMaster.StateName,state1.StateName) as [Ship To State *], " &
                    " 0 as [SlNo *],product.pname as [Product],'' as [Description],iif(Product.producttype='' or Product.producttype='G','No','Yes') as [Is_Service *],IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as [HSN *],product.pno as [Bar code],saledetail.quantity,saledetail.freequantity ,unit.unitname as [Unit],saledetail.rate as [Unit Price *], " &
                    " saledetail.amount ,saledetail.discount ,sale.otheradj,saledetail.netamount ,sale.roundedoff as [Round off],Stock.batchno,stock.expdate,'S' as doctype,sale.seriesname,sale.csno , sale.invdate, sale.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,party.SEZTYPE,StateMaster.StateName, sale.gross,product.pno1 as ProductCode,SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos, " &
                    " product.gstProdCategory, saledetail.batchno,TransportMaster.transId AS [Trans ID],sale.transport as [Trans Name],IIF(sale.TransModeNo=1,'Road',IIF(sale.TransModeNo=2,'Rail',IIF(sale.TransModeNo=3,'Air',IIF(sale.TransModeNo=4,'Ship','')))) AS [Trans Mode*],sale.PartyDistanceInKM as [Distance (Km) *],sale.lrno as [Trans DocNo],sale.lrdate as [Trans Date],sale.VehicleNo as [Vehicle No],iif(sale.lrno is null or sale.lrno='','','Regular') as [Vehicle Type] from ((((((((((" &
                    " Temp4 left join sale on Temp4.string1=sale.invno) left join Sale_TaxAc on sale.invno=Sale_TaxAc.invno )left join party on sale.pcode=party.pcode)left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) " &
                    " left JOIN SALEDETAIL ON (SALE_TAXaC.INVNO=SALEDETAIL.INVNO AND SALE_TAXaC.PNO1=SALEDETAIL.PNO1 AND SALE_TAXaC.BATCHNO=SALEDETAIL.BATCHNO and iif(sale_taxac.prodpos is null,0,sale_taxac.prodpos)=iif(saledetail.productpos is null,0,saledetail.productpos))) " &
                    " left join product on Saledetail.pno1=product.pno1)left join stock on (saledetail.pno1=stock.pno1 and saledetail.batchno=stock.batchno))left join [unit] on product.unit=[unit].unitno)LEFT JOIN TransportMaster on ltrim(rtrim(sale.Transport))=ltrim(rtrim(TransportMaster.Transportname)))LEFT JOIN statemaster as state1 on sale.DELIVERYSTATE=state1.statecode)LEFT JOIN statemaster as state2 on sale.STATECODESUPPLY=state2.statecode " &
                    " where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and (product.gstProdCategory=1 or product.gstProdCategory=0 " & exnilnonoptprdctpttn & " " & exnilnonoptprdctpttn1 & " " & prodqty & "  or product.gstProdCategory is null ) AND saledetail.quantity > 0 ) as mrsql3   " &
                    " left join (select taxname,afterbefore,first(LessPerOnAmt) as lponamt, sum(txpercnt) as taxwprcnt,GSTTYPE,[cessperorqty] from ( " &
                    " select distinct  taxplan.taxname,taxplan.LessPerOnAmt,taxplan.orderby,iif((taxplanstructure.GSTTYPE=0 or taxplanstructure.GSTTYPE=1 or taxplanstructure.GSTTYPE=2 or taxplanstructure.GSTTYPE=4),taxplan.percent,iif(taxplanstructure.GSTTYPE=3,taxplan.TAXINQTY,taxplan.percent)) as txpercnt,iif(taxplanstructure.GSTTYPE=4 and taxplan.percent<>0,1,iif(taxplanstructure.GSTTYPE=3 and taxplan.percent=0 and taxplan.TAXINQTY<>0,2,0)) as [cessperorqty]  ,party.pname as tx, " &
                    " taxplanstructure.GSTTYPE,taxplan.afterbefore from ( taxplan inner join party on taxplan.account=party.pcode) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby) " &
                    " group by taxname,GSTTYPE,afterbefore,[cessperorqty]) as mrsql4 on mrsql3.taxper=mrsql4.taxname group by [Supply Type *],[Sub Type *],[Doc Type *],[Doc No *],[Doc Date *],[From_OtherPartyName],[From_GSTIN *],[From_Address1],[From_Address2],[From_Place],[From_Pin Code *],[From_State *],[Dispatch State *],[To_OtherPartyName],[To_GSTIN *],[To_Address1],[To_Address2],[Place*],[To_Pin Code *],[State*],[Ship To State *], " &
                    " [Product], [Description],[HSN *],[Unit],sale.gross,mrsql4.taxwprcnt,mrsql4.GSTTYPE,[cessperorqty] , invdate,afterbefore,[Trans ID],[Trans Name],[Trans Mode*],[Distance (Km) *],[Trans DocNo],[Trans Date],[Vehicle No],[Vehicle Type],seriesname,csno order by invdate,seriesname,csno,mrsql4.taxwprcnt) WHERE [Trans Mode*]<>'' AND ([Vehicle No]<>'' OR [Trans DocNo]<>''))"

            Else
                ' In mrsql4, only plans with applicablefor 1 are used. A gsttype 3 plan gives
                ' TAXINQTY as its rate and every other gsttype gives percent. Rates are summed per
                ' tax name, gsttype, afterbefore and cessperorqty. cessperorqty is 1 for a gsttype
                ' 4 plan with a nonzero percent, 2 for a gsttype 3 plan with zero percent and
                ' nonzero TAXINQTY, and 0 otherwise.
                q = ""
                ' The query is the same as the Temp4 version, except that sale is the first table
                ' and the invoices are limited by sale.invno in (bill_no). bill_no is inserted as
                ' given, so it must already be a comma-separated list of SQL values such as
                ' 'A1','A2'.
                q = "Select distinct [Vehicle No],[Place*],[Trans Mode*],[State*],'' as [E-Way Bill No*],[Trans DocNo],[Trans Date] from(  Select [Supply Type *],[Sub Type *],[Doc Type *],[Doc No *],[Doc Date *],[From_OtherPartyName],[From_GSTIN *],[From_Address1],[From_Address2],[From_Place],[From_Pin Code *],[From_State *],[Dispatch State *],[To_OtherPartyName],[To_GSTIN *],[To_Address1],[To_Address2],[Place*],[To_Pin Code *],[State*],[Ship To State *],[Product], [Description],[HSN *],([Quantity5 *]) as [Qty],([Free Quantity5]) as [Free Quantity],[Unit],  [Gross Amount *],([Discount5]) as [Discount],([Other charges5]) as [Others],[Gross Amount *] as [Total Invoice Value *],[Ratetype],[cessperorqty],[Trans ID],[Trans Name],[Trans Mode*],[Distance (Km) *],[Trans DocNo],[Trans Date],[Vehicle No],[Vehicle Type],seriesname,csno , invdate from(  Select [Supply Type *],[Sub Type *],[Doc Type *],[Doc No *],[Doc Date *],[From_OtherPartyName],[From_GSTIN *],[From_Address1],[From_Address2],[From_Place],[From_Pin Code *],[From_State *],[Dispatch State *],[To_OtherPartyName],[To_GSTIN *],[To_Address1],[To_Address2],[Place*],[To_Pin Code *],[State*],[Ship To State *],[Product], [Description],[HSN *],sum(saledetail.quantity) as [Quantity5 *],sum(saledetail.freequantity) as [Free Quantity5],[Unit],  sale.gross as [Gross Amount *],iif(afterbefore=2,sum(saledetail.discount),0) as [Discount5] ,0 as [Other charges5],sale.gross,sum(saledetail.netamount) as [Item Total5 *],mrsql4.GSTTYPE as [Ratetype],IIF(mrsql4.GSTTYPE=0 OR mrsql4.GSTTYPE=2,IIF(mrsql4.GSTTYPE=0,0,mrsql4.taxwprcnt)) as [Rate5],IIF(mrsql4.GSTTYPE=1,mrsql4.taxwprcnt,0) as [Rate5555],[cessperorqty],[Trans ID],[Trans Name],[Trans Mode*],[Distance (Km) *],[Trans DocNo],[Trans Date],[Vehicle No],[Vehicle Type],seriesname,csno , invdate from(  Select distinct 'Outward' AS [Supply Type *],'Supply' AS [Sub Type *],'Tax Invoice' as [Doc Type *],sale.invno as [Doc No *], Format(sale.invdate,'dd/MM/yyyy') as [Doc Date *]," & ComPanyName & " as [From_OtherPartyName]," & ComPanyGSTIN & " AS [From_GSTIN *]," & ComPanyAddress1 & " as [From_Address1]," & ComPanyAddress2 & " as [From_Address2]," & ComPanyCity & " as [From_Place]," & ComPanyPincode & " as [From_Pin Code *]," & ComPanyStateName & " as [From_State *]," & ComPanyStateName & " as [Dispatch State *], " &
                    " party.pname as [To_OtherPartyName], party.bstno as [To_GSTIN *],IIf(sale.SUPDELIVERYISSAME = 1 OR ((sale.SUPDELIVERYISSAME IS NULL or sale.SUPDELIVERYISSAME=0) AND ((sale.ADDRESSOFDELIVERY IS NULL OR sale.ADDRESSOFDELIVERY='') AND (sale.PLACEOFDELIVERY IS NULL OR sale.PLACEOFDELIVERY='') AND (sale.DELIVERYSTATE IS NULL OR sale.DELIVERYSTATE='') AND (SALE.Deliverypincode is null or SALE.Deliverypincode=''))),party.address1,sale.ADDRESSOFDELIVERY) as [To_Address1], " &
                    " iif(sale.SUPDELIVERYISSAME = 1 Or ((sale.SUPDELIVERYISSAME Is NULL Or sale.SUPDELIVERYISSAME=0) And ((sale.ADDRESSOFDELIVERY Is NULL Or sale.ADDRESSOFDELIVERY='') AND (sale.PLACEOFDELIVERY IS NULL OR sale.PLACEOFDELIVERY='') AND (sale.DELIVERYSTATE IS NULL OR sale.DELIVERYSTATE='') AND (SALE.Deliverypincode is null or SALE.Deliverypincode=''))),party.address2,'') as [To_Address2], " &
                    " iif(sale.SUPDELIVERYISSAME = 1 OR ((sale.SUPDELIVERYISSAME IS NULL or sale.SUPDELIVERYISSAME=0) AND ((sale.ADDRESSOFDELIVERY IS NULL OR sale.ADDRESSOFDELIVERY='') AND (sale.PLACEOFDELIVERY IS NULL OR sale.PLACEOFDELIVERY='') AND (sale.DELIVERYSTATE IS NULL OR sale.DELIVERYSTATE='') AND (SALE.Deliverypincode is null or SALE.Deliverypincode=''))),party.City,sale.PLACEOFDELIVERY) as [Place*], " &
                    " iif(sale.SUPDELIVERYISSAME = 1 Or ((sale.SUPDELIVERYISSAME Is NULL Or sale.SUPDELIVERYISSAME=0) And ((sale.ADDRESSOFDELIVERY Is NULL Or sale.ADDRESSOFDELIVERY='') AND (sale.PLACEOFDELIVERY IS NULL OR sale.PLACEOFDELIVERY='') AND (sale.DELIVERYSTATE IS NULL OR sale.DELIVERYSTATE='') AND (SALE.Deliverypincode is null or SALE.Deliverypincode=''))),party.pincode,SALE.Deliverypincode) as [To_Pin Code *],  " &
                    " iif(sale.SUPDELIVERYISSAME = 1 OR ((sale.SUPDELIVERYISSAME IS NULL or sale.SUPDELIVERYISSAME=0) AND ((sale.ADDRESSOFDELIVERY IS NULL OR sale.ADDRESSOFDELIVERY='') AND (sale.PLACEOFDELIVERY IS NULL OR sale.PLACEOFDELIVERY='') AND (sale.DELIVERYSTATE IS NULL OR sale.DELIVERYSTATE='') AND (SALE.Deliverypincode is null or SALE.Deliverypincode=''))),StateMaster.StateName,state1.StateName) as [State*], " &
                    " iif(sale.SUPDELIVERYISSAME = 1 OR ((sale.SUPDELIVERYISSAME IS NULL or sale.SUPDELIVERYISSAME=0) AND ((sale.ADDRESSOFDELIVERY IS NULL OR sale.ADDRESSOFDELIVERY='') AND (sale.PLACEOFDELIVERY IS NULL OR sale.PLACEOFDELIVERY='') AND (sale.DELIVERYSTATE IS NULL OR sale.DELIVERYSTATE='') AND (SALE.Deliverypincode is null or SALE.Deliverypincode=''))),StateMaster.StateName,state1.StateName) as [Ship To State *], " &
                    " 0 as [SlNo *],product.pname as [Product],'' as [Description],iif(Product.producttype='' or Product.producttype='G','No','Yes') as [Is_Service *],IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as [HSN *],product.pno as [Bar code],saledetail.quantity,saledetail.freequantity ,unit.unitname as [Unit],saledetail.rate as [Unit Price *], " &
                    " saledetail.amount ,saledetail.discount ,sale.otheradj,saledetail.netamount ,sale.roundedoff as [Round off],Stock.batchno,stock.expdate,'S' as doctype,sale.seriesname,sale.csno , sale.invdate, sale.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,party.SEZTYPE,StateMaster.StateName, sale.gross,product.pno1 as ProductCode,SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos, " &
                    " product.gstProdCategory, saledetail.batchno,TransportMaster.transId AS [Trans ID],sale.transport as [Trans Name],IIF(sale.TransModeNo=1,'Road',IIF(sale.TransModeNo=2,'Rail',IIF(sale.TransModeNo=3,'Air',IIF(sale.TransModeNo=4,'Ship','')))) AS [Trans Mode*],sale.PartyDistanceInKM as [Distance (Km) *],sale.lrno as [Trans DocNo],sale.lrdate as [Trans Date],sale.VehicleNo as [Vehicle No],iif(sale.lrno is null or sale.lrno='','','Regular') as [Vehicle Type] from (((((((((" &
                    " sale left join Sale_TaxAc on sale.invno=Sale_TaxAc.invno )left join party on sale.pcode=party.pcode)left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) " &
                    " left JOIN SALEDETAIL ON (SALE_TAXaC.INVNO=SALEDETAIL.INVNO AND SALE_TAXaC.PNO1=SALEDETAIL.PNO1 AND SALE_TAXaC.BATCHNO=SALEDETAIL.BATCHNO and iif(sale_taxac.prodpos is null,0,sale_taxac.prodpos)=iif(saledetail.productpos is null,0,saledetail.productpos))) " &
                    " left join product on Saledetail.pno1=product.pno1)left join stock on (saledetail.pno1=stock.pno1 and saledetail.batchno=stock.batchno))left join [unit] on product.unit=[unit].unitno)LEFT JOIN TransportMaster on ltrim(rtrim(sale.Transport))=ltrim(rtrim(TransportMaster.Transportname)))LEFT JOIN statemaster as state1 on sale.DELIVERYSTATE=state1.statecode)LEFT JOIN statemaster as state2 on sale.STATECODESUPPLY=state2.statecode " &
                    " where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and (product.gstProdCategory=1 or product.gstProdCategory=0 " & exnilnonoptprdctpttn & " " & exnilnonoptprdctpttn1 & " " & prodqty & "  or product.gstProdCategory is null ) AND saledetail.quantity > 0 and sale.invno in (" & bill_no & ") ) as mrsql3   " &
                    " left join (select taxname,afterbefore,first(LessPerOnAmt) as lponamt, sum(txpercnt) as taxwprcnt,GSTTYPE,[cessperorqty] from ( " &
                    " select distinct  taxplan.taxname,taxplan.LessPerOnAmt,taxplan.orderby,iif((taxplanstructure.GSTTYPE=0 or taxplanstructure.GSTTYPE=1 or taxplanstructure.GSTTYPE=2 or taxplanstructure.GSTTYPE=4),taxplan.percent,iif(taxplanstructure.GSTTYPE=3,taxplan.TAXINQTY,taxplan.percent)) as txpercnt,iif(taxplanstructure.GSTTYPE=4 and taxplan.percent<>0,1,iif(taxplanstructure.GSTTYPE=3 and taxplan.percent=0 and taxplan.TAXINQTY<>0,2,0)) as [cessperorqty]  ,party.pname as tx, " &
                    " taxplanstructure.GSTTYPE,taxplan.afterbefore from ( taxplan inner join party on taxplan.account=party.pcode) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby) " &
                    " group by taxname,GSTTYPE,afterbefore,[cessperorqty]) as mrsql4 on mrsql3.taxper=mrsql4.taxname group by [Supply Type *],[Sub Type *],[Doc Type *],[Doc No *],[Doc Date *],[From_OtherPartyName],[From_GSTIN *],[From_Address1],[From_Address2],[From_Place],[From_Pin Code *],[From_State *],[Dispatch State *],[To_OtherPartyName],[To_GSTIN *],[To_Address1],[To_Address2],[Place*],[To_Pin Code *],[State*],[Ship To State *], " &
                    " [Product], [Description],[HSN *],[Unit],sale.gross,mrsql4.taxwprcnt,mrsql4.GSTTYPE,[cessperorqty] , invdate,afterbefore,[Trans ID],[Trans Name],[Trans Mode*],[Distance (Km) *],[Trans DocNo],[Trans Date],[Vehicle No],[Vehicle Type],seriesname,csno order by invdate,seriesname,csno,mrsql4.taxwprcnt) WHERE [Trans Mode*]<>'' AND ([Vehicle No]<>'' OR [Trans DocNo]<>''))"

            End If
        End If

        ' dtsub is replaced by a fresh table before the fill, so no columns or rows of an earlier
        ' table carry over.
        dtsub.Clear()
        dtsub.Columns.Clear()
        dtsub.Dispose()
        dtsub = New DataTable
        dtsub = mdlCommon.pmsFillTable(q, asCon)
        ' Null cells are replaced by type: an empty string for text, 0 for Double and 1 January
        ' 2001 for dates. Columns of any other type, such as Decimal or Integer, keep DBNull. This
        ' runs before the table is shared, so the copies and sums below see the replacements.
        For Each dr200 As DataRow In dtsub.Rows
            For Each col200 As DataColumn In dtsub.Columns
                If col200.DataType = GetType(String) AndAlso IsDBNull(dr200(col200)) = True Then
                    dr200(col200) = String.Empty
                ElseIf col200.DataType = GetType(Double) AndAlso IsDBNull(dr200(col200)) = True Then
                    dr200(col200) = 0
                ElseIf col200.DataType = GetType(Date) AndAlso IsDBNull(dr200(col200)) = True Then
                    dr200(col200) = New Date(2001, 1, 1)
                End If
            Next
        Next

        ' The table is added to gsthsn.Tables under a fixed name, and that collection rejects a
        ' second table with the same name. An earlier "EwayBill Detail" must therefore be removed
        ' before this routine runs again, or the add fails and the handler shows the message.
        dtsub.TableName = "EwayBill Detail"
        gsthsn.Tables.Add(dtsub)
        ' With pflag set, one row is added to dtMain first. dtsub is then read back from gsthsn by
        ' name, which returns the same table that was just added.
        If pflag = True Then
            nr = dtMain.NewRow
            dtMain.Rows.Add(nr)
            dtsub.Dispose()
            dtsub = New DataTable
            If gsthsn.Tables.Contains("EwayBill Detail") Then
                dtsub = gsthsn.Tables("EwayBill Detail")

                For i As Integer = 0 To dtsub.Rows.Count - 1
                    ' Rows are added until index i + 3 exists, so the data starts at row 3 and
                    ' rows 0 to 2 stay free for captions and totals. Example: an empty dtMain has
                    ' one row after the add above, grows to four rows for i = 0, and row 3 takes
                    ' the first sheet row; for i = 1 one more row is added.
                    While dtMain.Rows.Count <= i + 3
                        nr = dtMain.NewRow
                        dtMain.Rows.Add(nr)
                    End While
                    ' Columns are copied by position, not by name, so dtMain needs at least as
                    ' many columns as dtsub, in the same order.
                    For col As Integer = 0 To dtsub.Columns.Count - 1
                        dtMain.Rows(i + 3)(col) = dtsub.Rows(i)(col)

                    Next
                Next
            End If
            ' GssZ counts the distinct recipient GSTIN values and GssW counts the distinct invoice
            ' numbers, each from a distinct projection of dtsub.
            dt10 = dtsub.DefaultView.ToTable(True, "GSTIN/UIN of Recipient")

            GssZ = dt10.Rows.Count
            dt10.Dispose()
            dt10 = New DataTable
            dt10 = dtsub.DefaultView.ToTable(True, "Invoice Number")
            GssW = dt10.Rows.Count
            dt10.Dispose()
            dt10 = New DataTable

            ' The invoice value is summed over distinct pairs of invoice number and value, so an
            ' invoice spread over several lines counts once. Example: three lines of one invoice,
            ' each carrying 1000, add 1000, not 3000. Val turns the DBNull sum of an empty table
            ' into 0.
            dt10 = dtsub.DefaultView.ToTable(True, "Invoice Number", "Invoice Value")

            GssY = Val(dt10.Compute("sum([Invoice Value])", "").ToString)

            ' Taxable value and cess are summed over every row of dtsub, with no removal of
            ' repeated invoices.
            GssX = Val(dtsub.Compute("sum([Taxable Value])", "").ToString)

            GssU = Val(dtsub.Compute("sum([Cess Amount])", "").ToString)

            ' The totals go into row 1 at fixed columns 0, 2, 4, 11 and 12, so dtMain needs at
            ' least 13 columns. The counts are stored as numbers and the amounts as text.
            dtMain.Rows(1)(0) = GssZ
            dtMain.Rows(1)(2) = GssW
            ' The format keeps two decimals and has no thousands separator, so 1234.5 becomes
            ' 1234.50, 0 becomes 0.00 and 0.5 becomes 0.50.
            dtMain.Rows(1)(4) = Format(GssY, "########0.00")
            dtMain.Rows(1)(11) = Format(GssX, "########0.00")
            dtMain.Rows(1)(12) = Format(GssU, "########0.00")

        End If
        ' Exit Sub keeps a normal run from falling into the handler below.
        Exit Sub
DataFailed:
        ' The handler only shows the error text. Rows already added to dtMain, and a table already
        ' added to gsthsn, stay in place.
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub
End Module
