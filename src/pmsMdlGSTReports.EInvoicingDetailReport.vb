' Builds an e-invoice detail sheet of sales invoices for the given bill numbers and date range. It
' assembles one nested Access SQL query, fills a DataTable from it and adds that table to gsthsn.
' With pflag set, it also copies the rows into dtMain and writes summary totals there. The tax
' columns are not fixed: each tax ledger (a party with accounttype 20) has its own columns named
' from its code and name. So the routine first reads those ledgers and their GST types and builds
' a SQL sum expression for each tax head, then writes the main query text. The company row
' supplies the dispatch fields and the home state code for the IGST-on-intra test.
Imports System.Data.OleDb
Imports System.IO.Compression
Partial Module pmsMdlGSTReports
    Private Sub MRV_EINVOICINGREPORT(dtMain As DataTable, FromDate As Date, ToDate As Date, asCon As OleDbConnection, bill_no As String, dtMn As DataTable, Optional useCusParty As Boolean = True, Optional ExNilAll As Boolean = False, Optional ExNilHsn As Boolean = False, Optional ExAll As Boolean = False, Optional ExHsn As Boolean = False, Optional NilAll As Boolean = False, Optional NilHsn As Boolean = False, Optional NonGstAll As Boolean = False, Optional NonGstHsn As Boolean = False, Optional NonOpt As Boolean = False, Optional pflag As Boolean = False, Optional ByVal prjnm As String = "PMS")
        ' A failing step ends the report with its message.
        On Error GoTo DataFailed
        Dim tblfilddet As New DataTable
        Dim rowDet As DataRow
        Dim tblprod As New DataTable
        Dim tblTax As New DataTable
        Dim dt6 As New DataTable
        Dim tpid As Integer, dtc As Integer
        Dim sql, sq2, EXPHSN, IMPHSN, HSN, HSN6, tbf3 As String
        Dim F1, F2, F3, F4, F5, F6, F7, F8 As String
        Dim CGST, SGST, IGST, CESS, CessNADVSETAMT, OTHAMT As String, RNDOF As String : Dim BR, BP, BD As String
        Dim cgstpor, igstpor, cessporadval, cessnadvalqty As Long
        Dim vals, hue, vals2, vals1, vals12, MvatAMT, caltype, NonGstQuantity As String
        ' These fragment strings start as Nothing. VB's = treats Nothing as equal to "", so the
        ' first ledger found for a tax head starts its list and later ones are appended with "+".
        Dim sqlcentral, sqlrow, sqlintegrated, sqlcessadvalrow, sqlcessnadvalrow, sqlcentralRename, sqlrowRename, sqlintegratedRename, sqlcessadvalrowRename, sqlcessnadvalrowRename, sqlonamtRename As String

        Dim tblx3 As New DataTable
        Dim tbls As New DataTable
        Dim tblp As New DataTable
        Dim tblparty As New DataTable
        Dim tblcom As New DataTable
        tbls = pmsFillTable("Select * from taxplan", asCon)
        tblp = pmsFillTable("select * from taxplanstructure", asCon)
        tblparty = pmsFillTable("select * from Party", asCon)
        ' Company is joined to statemaster so the company's state name and code come back in one
        ' row; STCODE is the alias read below.
        tblcom = pmsFillTable("select Company.name,Company.address1,Company.address2,Company.city,Company.pincode,Company.statecode as STCODE,statemaster.statename from Company left join statemaster on company.statecode=statemaster.statecode", asCon)

        Dim tbstno As Object = 0
        Dim FLDNMMESS, FLDNMADDRESS1, FLDNMADDRESS2, FLDNMCITY, FLDNMPINCODE, FLDNMSTATE As Object
        FLDNMMESS = ""
        FLDNMADDRESS1 = ""
        FLDNMADDRESS2 = ""
        FLDNMCITY = ""
        FLDNMPINCODE = ""
        FLDNMSTATE = ""


        ' Only the first company row is used. An empty Company table makes Rows(0) raise an error,
        ' which the handler turns into a message box.
        tbstno = tblcom.Rows(0).Item("STCODE")
        ' Each company value becomes a ready SQL string literal: embedded quotes are doubled and
        ' the whole value is wrapped in quotes. For example, Main's Store becomes 'Main''s Store',
        ' so it can be placed in the SELECT list as a constant column.
        FLDNMMESS = "'" & tblcom.Rows(0).Item("name").ToString.Replace("'", "''") & "'"

        FLDNMADDRESS1 = "'" & tblcom.Rows(0).Item("address1").ToString.Replace("'", "''") & "'"
        FLDNMADDRESS2 = "'" & tblcom.Rows(0).Item("address2").ToString.Replace("'", "''") & "'"
        FLDNMCITY = "'" & tblcom.Rows(0).Item("city").ToString.Replace("'", "''") & "'"
        FLDNMPINCODE = "'" & tblcom.Rows(0).Item("pincode").ToString.Replace("'", "''") & "'"
        FLDNMSTATE = "'" & tblcom.Rows(0).Item("StateName").ToString.Replace("'", "''") & "'"
        Dim TransModeNo As String = ""



        Dim billsrl As Integer = 1
        Dim serisfld, serisval As String
        serisfld = ""
        serisval = ""
        Dim dno, dno1 As Integer
        Dim staxty, servtype, itname, servname As String
        dno = 0
        dno1 = 0
        itname = ""
        staxty = ""
        servtype = ""
        servname = ""
        If useCusParty = True Then
            If UCase(prjnm) = "PMS" Or UCase(prjnm) = "TMS" Then
                billsrl = 1
            Else
                If UCase(prjnm) = "HMS" Then dno = 7
            End If
        End If
        Dim tbloname As New DataTable
        Dim tblexp As New DataTable
        Dim tblsheet, tblsheet1 As New DataTable
        Dim exnilsql1, exnilsql2, exnilsql3 As String
        exnilsql1 = ""
        exnilsql2 = ""
        exnilsql3 = ""
        If ExNilAll = True Then exnilsql1 = " or product.gstProdCategory=3 or product.gstProdCategory=2 "
        If ExNilHsn = True Then
            exnilsql1 = ""
        End If
        If ExAll = True Then
            exnilsql1 = " or product.gstProdCategory=3 "
        End If
        If ExHsn = True Then
            exnilsql1 = ""
        End If
        If NilAll = True Then
            exnilsql1 = " or product.gstProdCategory=2 "
        End If
        If NilHsn = True Then
            exnilsql1 = ""
        End If
        If NonGstAll = True Then
            exnilsql1 = " or product.gstProdCategory=4 "
        End If
        If NonGstHsn = True Then
            exnilsql1 = ""
        End If
        If NonOpt = True Then
            exnilsql1 = ""
        End If
        Dim TPER As String = ""
        Dim TCode As String = ""
        Dim GrossFig As String
        Dim GrossVal As String
        Dim nss As String
        ' The query is built only when prjnm is exactly "PMS". Unlike the UCase tests above, this
        ' comparison is case-sensitive.
        If prjnm = "PMS" Then
            ' Default column aliases for each tax head. They stay in force for any GST type that
            ' taxplanstructure gives no name for.
            CGST = "[CGST]" : SGST = "[SGST]" : IGST = "[IGST]" : CESS = "[CESS]" : CessNADVSETAMT = "[ADL CESS]"

            Dim tblnew As New DataTable
            Dim CGSTCOUNT, SGSTCOUNT As Long
            CGSTCOUNT = 0 : SGSTCOUNT = 0
            ' Lists the tax ledgers with each percent from taxplan and GST type from
            ' taxplanstructure. Ordering by pcode then percent puts all rows of one ledger next to
            ' each other.
            sql = "select pname,pcode,percent,gsttype from(select distinct party.pname,party.pcode,taxplan.percent,taxplanstructure.StructureName,taxplanstructure.gsttype from ( party left join taxplan on party.pcode=taxplan.account) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where accounttype=20) order by pcode,percent"
            tblnew = pmsFillTable(sql, asCon)
            If tblnew.Rows.Count > 0 Then
                Dim cr As DataRow()
                ' CGSTCOUNT and SGSTCOUNT count rows with a positive percent for GST types 2 and
                ' 0. They decide below whether SGST ledgers contribute their taxable base.
                cr = tblnew.Select("gsttype=2 and percent>0")
                CGSTCOUNT = cr.Length
                cr = tblnew.Select("gsttype=0 and percent>0")
                SGSTCOUNT = cr.Length
                For i As Integer = 0 To tblnew.Rows.Count - 1 Step 1
                    ' Rows for which MR_SameLedgerAsRowBefore returns True are skipped before any
                    ' expression is built from them.
                    If MR_SameLedgerAsRowBefore(tblnew, i) Then Continue For
                    Dim partyname As String
                    partyname = tblnew.Rows(i).Item("pname").ToString
                    ' The ledger name is turned into part of a column name: dots become @ and
                    ' spaces are dropped. Code 101 with name "Out. SGST" gives the columns
                    ' [101_Out@SGST] for tax and [101_ON_AMT_Out@SGST] for its base. Columns with
                    ' these names must exist in the joined tables, or the query fails.
                    partyname = partyname.Replace(".", "@").Replace(" ", "")
                    ' Val reads the leading number of pcode, so a code such as "101" gives 101 and
                    ' a non-numeric code gives 0.
                    cgstpor = Val(tblnew.Rows(i).Item("pcode").ToString)
                    If Not IsDBNull(tblnew.Rows(i).Item("gsttype")) Then
                        If tblnew.Rows(i).Item("gsttype") = 0 Then
                            If sqlrow = "" Then
                                ' Each term wraps the SUM in iif(... is null,0,...). A ledger with
                                ' no amounts on a line then adds 0 to the head's total instead of
                                ' turning it into Null.
                                sqlrow = "iif(SUM([" & cgstpor & "_" & partyname & "]) is null,0,SUM([" & cgstpor & "_" & partyname & "]))"
                            Else
                                sqlrow = sqlrow & "+iif(SUM([" & cgstpor & "_" & partyname & "]) is null,0,SUM([" & cgstpor & "_" & partyname & "]))"

                            End If
                        End If
                        If tblnew.Rows(i).Item("gsttype") = 2 Then
                            If sqlcentral = "" Then
                                sqlcentral = "iif(SUM([" & cgstpor & "_" & partyname & "]) is null,0,SUM([" & cgstpor & "_" & partyname & "]))"
                            Else
                                sqlcentral = sqlcentral & "+iif(SUM([" & cgstpor & "_" & partyname & "]) is null,0,SUM([" & cgstpor & "_" & partyname & "]))"

                            End If
                        End If
                        ' GST type 1 ledgers feed both the IGST total and caltype. caltype is an
                        ' OR of "this ledger's IGST sum is positive" tests, used for the Igst On
                        ' Intra column.
                        If tblnew.Rows(i).Item("gsttype") = 1 Then
                            If sqlintegrated = "" Then
                                sqlintegrated = "iif(SUM([" & cgstpor & "_" & partyname & "]) is null,0,SUM([" & cgstpor & "_" & partyname & "]))"
                            Else
                                sqlintegrated = sqlintegrated & "+iif(SUM([" & cgstpor & "_" & partyname & "]) is null,0,SUM([" & cgstpor & "_" & partyname & "]))"

                            End If

                            If caltype = "" Then
                                caltype = "val(iif(SUM([" & cgstpor & "_" & partyname & "]) is null,0,SUM([" & cgstpor & "_" & partyname & "])))>0"
                            Else
                                caltype = caltype & " or val(iif(SUM([" & cgstpor & "_" & partyname & "]) is null,0,SUM([" & cgstpor & "_" & partyname & "])))>0"
                            End If
                        End If
                        If tblnew.Rows(i).Item("gsttype") = 4 Then
                            If sqlcessadvalrow = "" Then
                                sqlcessadvalrow = "iif(SUM([" & cgstpor & "_" & partyname & "]) is null,0,SUM([" & cgstpor & "_" & partyname & "]))"
                            Else
                                sqlcessadvalrow = sqlcessadvalrow & "+iif(SUM([" & cgstpor & "_" & partyname & "]) is null,0,SUM([" & cgstpor & "_" & partyname & "]))"

                            End If
                        End If
                        If tblnew.Rows(i).Item("gsttype") = 3 Then
                            If sqlcessnadvalrow = "" Then
                                sqlcessnadvalrow = "iif(SUM([" & cgstpor & "_" & partyname & "]) is null,0,SUM([" & cgstpor & "_" & partyname & "]))"
                            Else
                                sqlcessnadvalrow = sqlcessnadvalrow & "+iif(SUM([" & cgstpor & "_" & partyname & "]) is null,0,SUM([" & cgstpor & "_" & partyname & "]))"

                            End If
                        End If
                    End If
                    F5 = "[ON AMT(T)]"

                    ' GrossVal collects the taxable-base (_ON_AMT_) columns into one expression.
                    ' The branch only decides whether to start the list or append to it.
                    If GrossVal = "" Then
                        GrossFig = "iif(SUM([" & cgstpor & "_" & partyname & "])is null,0,SUM([" & cgstpor & "_" & partyname & "]))"
                        If Not IsDBNull(tblnew.Rows(i).Item("gsttype")) Then
                            ' The base is taken from CGST (2) and IGST (1) ledgers, and from
                            ' ledgers with no GST type. SGST (0) ledgers add their base only when
                            ' no CGST ledger has a positive rate and at least one SGST ledger
                            ' does, or when the SGST row's own percent is 0. Where both heads
                            ' exist, the same base is then not added twice; cess ledgers (3, 4)
                            ' never add a base.
                            If tblnew.Rows(i).Item("gsttype") = 2 Or tblnew.Rows(i).Item("gsttype") = 1 Or (tblnew.Rows(i).Item("gsttype") = 0 And CGSTCOUNT = 0 And SGSTCOUNT >= 1) Then
                                GrossVal = "iif(SUM([" & cgstpor & "_ON_AMT_" & partyname & "]) is null,0,SUM([" & cgstpor & "_ON_AMT_" & partyname & "]))"
                            Else
                                If Val(tblnew.Rows(i).Item("gsttype").ToString) = 0 And Val(tblnew.Rows(i).Item("percent").ToString) = 0 Then
                                    GrossVal = "iif(SUM([" & cgstpor & "_ON_AMT_" & partyname & "]) is null,0,SUM([" & cgstpor & "_ON_AMT_" & partyname & "]))"
                                End If
                            End If
                        Else
                            GrossVal = "iif(SUM([" & cgstpor & "_ON_AMT_" & partyname & "]) is null,0,SUM([" & cgstpor & "_ON_AMT_" & partyname & "]))"
                        End If

                    Else
                        GrossFig = GrossFig & "+iif(SUM([" & cgstpor & "_" & partyname & "])is null,0,SUM([" & cgstpor & "_" & partyname & "]))"
                        If Not IsDBNull(tblnew.Rows(i).Item("gsttype")) Then
                            If tblnew.Rows(i).Item("gsttype") = 2 Or tblnew.Rows(i).Item("gsttype") = 1 Or (tblnew.Rows(i).Item("gsttype") = 0 And CGSTCOUNT = 0 And SGSTCOUNT >= 1) Then
                                GrossVal = GrossVal & "+iif(SUM([" & cgstpor & "_ON_AMT_" & partyname & "]) is null,0,SUM([" & cgstpor & "_ON_AMT_" & partyname & "]))"
                            Else
                                If Val(tblnew.Rows(i).Item("gsttype").ToString) = 0 And Val(tblnew.Rows(i).Item("percent").ToString) = 0 Then
                                    GrossVal = GrossVal & "+iif(SUM([" & cgstpor & "_ON_AMT_" & partyname & "]) is null,0,SUM([" & cgstpor & "_ON_AMT_" & partyname & "]))"
                                End If
                            End If
                        Else
                            GrossVal = GrossVal & "+iif(SUM([" & cgstpor & "_ON_AMT_" & partyname & "]) is null,0,SUM([" & cgstpor & "_ON_AMT_" & partyname & "]))"
                        End If

                    End If
                Next
                ' Re-reads the structure names per GST type to use as column aliases. If several
                ' structures share a type, the last one read wins.
                sql = "select distinct taxplanstructure.StructureName,taxplanstructure.gsttype from taxplanstructure"
                tblp = pmsFillTable(sql, asCon)
                If tblp.Rows.Count > 0 Then
                    For i As Integer = 0 To tblp.Rows.Count - 1
                        If Not IsDBNull(tblp.Rows(i).Item("gsttype")) Then
                            If tblp.Rows(i).Item("gsttype") = 0 Then SGST = "[" & tblp.Rows(i).Item("StructureName").ToString & "]"
                            If tblp.Rows(i).Item("gsttype") = 2 Then CGST = "[" & tblp.Rows(i).Item("StructureName").ToString & "]"
                            If tblp.Rows(i).Item("gsttype") = 1 Then IGST = "[" & tblp.Rows(i).Item("StructureName").ToString & "]"
                            If tblp.Rows(i).Item("gsttype") = 4 Then CESS = "[" & tblp.Rows(i).Item("StructureName").ToString & "]"
                            If tblp.Rows(i).Item("gsttype") = 3 Then CessNADVSETAMT = "[" & tblp.Rows(i).Item("StructureName").ToString & "]"
                        End If
                    Next
                End If
                ' In each single-line If, both statements after Then run together, as do both
                ' after Else. A head with no ledgers becomes the constant "0 AS [alias]" and its
                ' outer sum becomes the literal 0. Otherwise the head becomes "(terms) AS [alias]"
                ' and its outer sum becomes SUM([alias]).
                If sqlcentral = "" Then sqlcentral = "0 AS " & CGST : F8 = 0 Else sqlcentral = "(" & sqlcentral & ") AS " & CGST : F8 = "SUM(" & CGST & ")"

                If sqlrow = "" Then sqlrow = "0 AS " & SGST : F7 = 0 Else sqlrow = "(" & sqlrow & ") AS " & SGST : F7 = "SUM(" & SGST & ")"
                If sqlintegrated = "" Then sqlintegrated = "0 AS " & IGST : F6 = 0 Else sqlintegrated = "(" & sqlintegrated & ") AS " & IGST : F6 = "SUM(" & IGST & ")"
                If sqlcessadvalrow = "" Then sqlcessadvalrow = "0 AS " & CESS : sqlcessadvalrowRename = 0 Else sqlcessadvalrow = "(" & sqlcessadvalrow & ") AS " & CESS : sqlcessadvalrowRename = "SUM(" & CESS & ")"
                If sqlcessnadvalrow = "" Then sqlcessnadvalrow = "0 AS " & CessNADVSETAMT : sqlcessnadvalrowRename = 0 Else sqlcessnadvalrow = "(" & sqlcessnadvalrow & ") AS " & CessNADVSETAMT : sqlcessnadvalrowRename = "SUM(" & CessNADVSETAMT & ")"
                ' The summed taxable base is aliased [ON AMT(T)], and F4 sums it again at the
                ' middle query level.
                GrossVal = "(" & GrossVal & ") AS " & F5
                F4 = "SUM(" & F5 & ")"

            End If

            nss = ""

            ' The outer query groups per invoice and sums the per-rate tax values. Adval and
            ' non-adval cess are added into one Cess Amt. Export-related columns are fixed blanks,
            ' 'No' or 0. seriesname, csno and invdate come last only to order the rows and are
            ' removed after the fill.
            nss = "Select [Supply Type code *],[Reverse Charge],[e-Comm GSTIN],[Igst On Intra], [Document Type *],[Invoice Number] as [Document Number *],Format([Invoice date],'dd/MM/yyyy') as [Document Date (DD/MM/YYYY) *],[Buyer GSTIN *] ,[Buyer Legal Name *],'' as [Buyer Trade Name ],[Buyer POS *],[Buyer Addr1 *],[Buyer Addr2],[Buyer Location *],[Buyer Pin Code],[Buyer State *],[Buyer Phone Number],[Buyer Email Id],[Dispatch Name],[Dispatch Addr1],[Dispatch Addr2],[Dispatch Location], [Dispatch Pin Code],[Dispatch State],[Shipping GSTIN],[Shipping Legal Name],[Shipping Trade Name],[Shipping Addr1],[Shipping Addr2],[Shipping Location],[Shipping Pin Code],[Shipping State],SUM([Taxable Value5]) AS [Total Taxable value *],SUM([State/UT Tax5]) AS [Sgst Amt],SUM([Central Tax5]) AS [Cgst Amt],SUM([Integrated Tax5]) AS [Igst Amt],(SUM([Cess Amount5])+sum([Cess Non Adval Amount5])) AS [Cess Amt], SUM([State Cess Amt5]) AS [State Cess Amt],[Discount],[Other charges],[Round off], [Total Invoice value *],'' as [Shipping Bill No],'' as [Shipping Bill Dt],'' as [Port],'No' as [Supplier Refund],'' as [Foreign Currency],'' as [Country Code],0 as [Export Duty Amount],[Trans ID],[Trans Name],[Trans Mode],[Distance],[Trans Doc No],[Trans Doc Date],[Vehicle No],[Vehicle Type],seriesname,csno , invdate"
            ' The middle query joins each sale line to its tax plan rows (mrsql4). Each amount is
            ' kept only on the row of the matching GST type, so a line taxed by both CGST and SGST
            ' yields its base once, from the SGST (0) row. Discount is counted only when the
            ' plan's afterbefore is 2. Ratetype shows type 0 as 2.
            nss = nss & " from( Select [Supply Type code *],[Reverse Charge],[e-Comm GSTIN],[Igst On Intra], [Document Type *],[Buyer POS *],[Buyer Addr1 *],[Buyer Addr2],[Buyer Location *],[Buyer Pin Code],[Buyer Email Id],[Buyer Phone Number],[Buyer State *],[Dispatch Name],[Dispatch Addr1],[Dispatch Addr2],[Dispatch Location], [Dispatch Pin Code],[Dispatch State],[Shipping GSTIN],[Shipping Legal Name],[Shipping Trade Name],[Shipping Addr1],[Shipping Addr2],[Shipping Location],[Shipping Pin Code],[Shipping State],iif(afterbefore=2,sale.prodwisediscount,0) as[Discount],[Other charges],[Round off],bstno as [Buyer GSTIN *] ,PartyName as [Buyer Legal Name *],invno as [Invoice Number],Format(invdate,'dd/MM/yyyy') as [Invoice date], gross as [Total Invoice value *],STATECODE & ' - ' & StateName as [Place Of Supply],iif(mrsql4.GSTTYPE=0,2,mrsql4.GSTTYPE) as [Ratetype],mrsql4.taxwprcnt as [Rate5], iif(mrsql4.GSTTYPE=0 or mrsql4.GSTTYPE=1 or mrsql4.GSTTYPE is null," & F4 & ",0) as [Taxable Value5],iif(mrsql4.GSTTYPE=1," & F6 & ",0) as [Integrated Tax5], iif(mrsql4.GSTTYPE=2," & F8 & ",0) as [Central Tax5], iif(mrsql4.GSTTYPE=0," & F7 & ",0) as [State/UT Tax5], iif(mrsql4.GSTTYPE=4," & sqlcessadvalrowRename & ",0) as [Cess Amount5],iif(mrsql4.GSTTYPE=3," & sqlcessnadvalrowRename & ",0) AS [Cess Non Adval Amount5], 0 as [State Cess Amt5],[Trans ID],[Trans Name],[Trans Mode],[Distance],[Trans Doc No],[Trans Doc Date],[Vehicle No],[Vehicle Type],seriesname,csno , invdate from("
            ' Igst On Intra is 'Yes' only when the buyer's state code equals the company's and
            ' some IGST ledger sum is positive. With no IGST ledgers, "1=0" makes it always 'No'.
            nss = nss & "  Select distinct 'B2B' AS [Supply Type code *],'No' AS [Reverse Charge],'' AS [e-Comm GSTIN],iif((Party.STATECODE = '" & tbstno & "'"
            nss = nss & ") AND (" & IIf(caltype = "", "1=0", caltype) & "),'Yes','No') as [Igst On Intra],  "
            ' Buyer POS uses the sale's own supply state (state2) when STATECODESUPPLY is filled,
            ' else the party's state.
            nss = nss & " 'Tax Invoice' as [Document Type *],iif(sale.STATECODESUPPLY is null or sale.STATECODESUPPLY ='',StateMaster.StateName,state2.StateName) as [Buyer POS *],party.address1 as [Buyer Addr1 *],party.address2 as [Buyer Addr2],party.city as [Buyer Location *],party.pincode as [Buyer Pin Code],party.email as [Buyer Email Id],party.phone1 as [Buyer Phone Number],StateMaster.StateName as [Buyer State *]," & FLDNMMESS & " as [Dispatch Name]," & FLDNMADDRESS1 & " as [Dispatch Addr1]," & FLDNMADDRESS2 & " as [Dispatch Addr2]," & FLDNMCITY & " as [Dispatch Location]," & FLDNMPINCODE & " as [Dispatch Pin Code]," & FLDNMSTATE & " as [Dispatch State], "
            nss = nss & " party.bstno as [Shipping GSTIN],party.pname as [Shipping Legal Name],'' as [Shipping Trade Name], "

            ' The shipping fields use the party's address when SUPDELIVERYISSAME is 1, or when it
            ' is null or 0 and all four delivery fields are empty. Otherwise they use the sale's
            ' delivery address, place, state (state1) and pin code. In that case Shipping Addr2 is
            ' blank, since the sale carries no second delivery line.
            nss = nss & " IIf(sale.SUPDELIVERYISSAME = 1 OR ((sale.SUPDELIVERYISSAME IS NULL or sale.SUPDELIVERYISSAME=0) AND ((sale.ADDRESSOFDELIVERY IS NULL OR sale.ADDRESSOFDELIVERY='') AND (sale.PLACEOFDELIVERY IS NULL OR sale.PLACEOFDELIVERY='') AND (sale.DELIVERYSTATE IS NULL OR sale.DELIVERYSTATE='') AND (SALE.Deliverypincode is null or SALE.Deliverypincode=''))),party.address1,sale.ADDRESSOFDELIVERY) as [Shipping Addr1], "
            nss = nss & " iif(sale.SUPDELIVERYISSAME = 1 Or ((sale.SUPDELIVERYISSAME Is NULL Or sale.SUPDELIVERYISSAME=0) And ((sale.ADDRESSOFDELIVERY Is NULL Or sale.ADDRESSOFDELIVERY='') AND (sale.PLACEOFDELIVERY IS NULL OR sale.PLACEOFDELIVERY='') AND (sale.DELIVERYSTATE IS NULL OR sale.DELIVERYSTATE='') AND (SALE.Deliverypincode is null or SALE.Deliverypincode=''))),party.address2,'') as [Shipping Addr2], "
            nss = nss & " iif(sale.SUPDELIVERYISSAME = 1 OR ((sale.SUPDELIVERYISSAME IS NULL or sale.SUPDELIVERYISSAME=0) AND ((sale.ADDRESSOFDELIVERY IS NULL OR sale.ADDRESSOFDELIVERY='') AND (sale.PLACEOFDELIVERY IS NULL OR sale.PLACEOFDELIVERY='') AND (sale.DELIVERYSTATE IS NULL OR sale.DELIVERYSTATE='') AND (SALE.Deliverypincode is null or SALE.Deliverypincode=''))),party.City,sale.PLACEOFDELIVERY) as [Shipping Location], "
            nss = nss & " iif(sale.SUPDELIVERYISSAME = 1 Or ((sale.SUPDELIVERYISSAME Is NULL Or sale.SUPDELIVERYISSAME=0) And ((sale.ADDRESSOFDELIVERY Is NULL Or sale.ADDRESSOFDELIVERY='') AND (sale.PLACEOFDELIVERY IS NULL OR sale.PLACEOFDELIVERY='') AND (sale.DELIVERYSTATE IS NULL OR sale.DELIVERYSTATE='') AND (SALE.Deliverypincode is null or SALE.Deliverypincode=''))),party.pincode,SALE.Deliverypincode) as [Shipping Pin Code],  "
            nss = nss & " iif(sale.SUPDELIVERYISSAME = 1 OR ((sale.SUPDELIVERYISSAME IS NULL or sale.SUPDELIVERYISSAME=0) AND ((sale.ADDRESSOFDELIVERY IS NULL OR sale.ADDRESSOFDELIVERY='') AND (sale.PLACEOFDELIVERY IS NULL OR sale.PLACEOFDELIVERY='') AND (sale.DELIVERYSTATE IS NULL OR sale.DELIVERYSTATE='') AND (SALE.Deliverypincode is null or SALE.Deliverypincode=''))),StateMaster.StateName,state1.StateName) as [Shipping State], "
            nss = nss & " sale.prodwisediscount,(sale.frieght+sale.Otheradj) as [Other charges],sale.roundedoff as [Round off],'S' as doctype,sale.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,party.SEZTYPE,StateMaster.StateName, sale.gross,product.pno1 as ProductCode,  product.pname as ProductName,SALEDETAIL.TAXPER , "
            ' The sale line is matched to its tax row by invoice, product, batch and position,
            ' with a null position treated as 0. Only lines of buyers with a non-empty GSTIN,
            ' dated within the range (written as #MM/dd/yyyy# Jet date literals), with positive
            ' quantity and invno in bill_no are kept. bill_no is inserted as it stands, so it must
            ' already be a valid IN list. Trans Mode maps 1 to 4 to Road, Rail, Air and Ship, and
            ' anything else to ''. Vehicle Type is 'Regular' only when an LR number exists.
            nss = nss & " sale_taxac.prodpos,saledetail.productpos,product.gstProdCategory, saledetail.batchno,saledetail.quantity," & GrossVal & "," & sqlcentral & "," & sqlrow & "," & sqlintegrated & "," & sqlcessadvalrow & "," & sqlcessnadvalrow & ",TransportMaster.transId AS [Trans ID],sale.transport as [Trans Name],IIF(sale.TransModeNo=1,'Road',IIF(sale.TransModeNo=2,'Rail',IIF(sale.TransModeNo=3,'Air',IIF(sale.TransModeNo=4,'Ship','')))) AS [Trans Mode],sale.PartyDistanceInKM as [Distance],sale.lrno as [Trans Doc No],sale.lrdate as [Trans Doc Date],sale.VehicleNo as [Vehicle No],iif(sale.lrno is null or sale.lrno='','','Regular') as [Vehicle Type] from (((((((" & _
            " sale left join Sale_TaxAc on sale.invno=Sale_TaxAc.invno )left join party on sale.pcode=party.pcode)left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) " & _
                " left JOIN SALEDETAIL ON (SALE_TAXaC.INVNO=SALEDETAIL.INVNO AND SALE_TAXaC.PNO1=SALEDETAIL.PNO1 AND SALE_TAXaC.BATCHNO=SALEDETAIL.BATCHNO and iif(sale_taxac.prodpos is null,0,sale_taxac.prodpos)=iif(saledetail.productpos is null,0,saledetail.productpos))) " & _
                                " left join product on Saledetail.pno1=product.pno1)LEFT JOIN TransportMaster on ltrim(rtrim(sale.Transport))=ltrim(rtrim(TransportMaster.Transportname)))LEFT JOIN statemaster as state1 on sale.DELIVERYSTATE=state1.statecode)LEFT JOIN statemaster as state2 on sale.STATECODESUPPLY=state2.statecode where party.bstno " & "<>'' and sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and  saledetail.quantity > 0  and sale.invno in (" & bill_no & ") " & _
            " group by SALE.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode , party.pname , party.bstno, party.STATECODE,party.SEZTYPE,  StateMaster.StateName, sale.gross,product.pno1, " & _
            " Product.pname ,SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos,product.gstProdCategory, saledetail.batchno, " & _
            " saledetail.quantity ,  saledetail.freequantity , saledetail.repqty, saledetail.tax , saledetail.discountrs, saledetail.DisForNet,sale.PLACEOFSUPPLY,party.PLACEOFSUPPLY,party.address1,party.address2,party.city,party.pincode,party.email,party.phone1,sale.prodwisediscount,sale.frieght,sale.Otheradj,sale.roundedoff,TransportMaster.transId,sale.transport,sale.TransModeNo,sale.PartyDistanceInKM ,sale.lrno ,sale.lrdate,sale.VehicleNo,sale.SUPDELIVERYISSAME,sale.ADDRESSOFDELIVERY,sale.PLACEOFDELIVERY,state1.StateName,state2.StateName,sale.STATECODESUPPLY,sale.DELIVERYSTATE,sale.Deliverypincode ) as mrsql3 " & _
            " left join (select taxname,afterbefore,first(LessPerOnAmt) as lponamt, sum(txpercnt) as taxwprcnt,GSTTYPE from ( " & _
            " select distinct  taxplan.taxname,taxplan.LessPerOnAmt,taxplan.orderby,iif((taxplanstructure.GSTTYPE=0 or taxplanstructure.GSTTYPE=1 or taxplanstructure.GSTTYPE=2 or taxplanstructure.GSTTYPE=4),taxplan.percent,iif(taxplanstructure.GSTTYPE=3,taxplan.TAXINQTY,taxplan.percent)) as txpercnt  ,party.pname as tx, " & _
            " taxplanstructure.GSTTYPE,taxplan.afterbefore from ( taxplan inner join party on taxplan.account=party.pcode) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby) " & _
            " group by taxname,GSTTYPE,afterbefore) as mrsql4 on mrsql3.taxper=mrsql4.taxname group by [Supply Type code *],[Reverse Charge],[e-Comm GSTIN],[Igst On Intra], [Document Type *],[Buyer POS *],[Buyer Addr1 *],[Buyer Addr2],[Buyer Location *],[Buyer Pin Code],[Buyer Email Id],[Buyer Phone Number],[Buyer State *],[Dispatch Name],[Dispatch Addr1],[Dispatch Addr2],[Dispatch Location], " & _
            "[Dispatch Pin Code],[Dispatch State],[Shipping GSTIN],[Shipping Legal Name],[Shipping Trade Name],[Shipping Addr1],[Shipping Addr2],[Shipping Location],[Shipping Pin Code],[Shipping State],afterbefore,sale.prodwisediscount,[Other charges],[Round off],bstno ,  PartyName,invdate,invno, STATECODE,SEZTYPE,  StateName, gross,mrsql4.taxwprcnt,mrsql4.GSTTYPE,seriesname,csno,[Trans ID],[Trans Name],[Trans Mode],[Distance],[Trans Doc No],[Trans Doc Date],[Vehicle No],[Vehicle Type] order by invdate,seriesname,csno,mrsql4.taxwprcnt) " & _
            "GROUP BY [Supply Type code *],[Reverse Charge],[e-Comm GSTIN],[Igst On Intra], [Document Type *],[Buyer POS *],[Buyer Addr1 *],[Buyer Addr2],[Buyer Location *],[Buyer Pin Code],[Buyer Email Id],[Buyer Phone Number],[Buyer State *],[Dispatch Name],[Dispatch Addr1],[Dispatch Addr2],[Dispatch Location], " & _
            "[Dispatch Pin Code],[Dispatch State],[Shipping GSTIN],[Shipping Legal Name],[Shipping Trade Name],[Shipping Addr1],[Shipping Addr2],[Shipping Location],[Shipping Pin Code],[Shipping State],[Discount],[Other charges],[Round off],[Buyer GSTIN *] ,[Buyer Legal Name *],[Invoice Number],[Invoice date], [Total Invoice value *],seriesname,csno ,invdate,[Trans ID],[Trans Name],[Trans Mode],[Distance],[Trans Doc No],[Trans Doc Date],[Vehicle No],[Vehicle Type] order by invdate,seriesname,csno "

        End If


        tblfilddet.Clear()
        tblfilddet.Columns.Clear()
        tblfilddet.Dispose()
        tblfilddet = New DataTable
        tblfilddet = pmsFillTable(nss, asCon)

        ' Drops the trailing seriesname, csno and invdate columns, which are needed only for the
        ' ORDER BY.
        tblfilddet.Columns.RemoveAt(tblfilddet.Columns.Count - 1)
        tblfilddet.Columns.RemoveAt(tblfilddet.Columns.Count - 1)
        tblfilddet.Columns.RemoveAt(tblfilddet.Columns.Count - 1)


        ' Nulls in String columns become "" and in Double columns 0. Columns of other types keep
        ' their nulls.
        For Each row As DataRow In tblfilddet.Rows
            For Each col As DataColumn In tblfilddet.Columns
                If col.DataType = GetType(System.String) AndAlso IsDBNull(row(col)) Then
                    row(col) = String.Empty
                ElseIf col.DataType = GetType(System.Double) AndAlso IsDBNull(row(col)) Then
                    row(col) = 0
                End If
            Next
        Next
        tblfilddet.TableName = "eInvoice Detail"
        ' Adding a second table named "eInvoice Detail" to gsthsn raises a duplicate-name error. A
        ' repeated run therefore needs the earlier table removed first.
        gsthsn.Tables.Add(tblfilddet)
        If pflag = True Then
            ' Rows 0 to 2 of dtMain are kept for headings and totals, and detail row r is written
            ' to dtMain row r+3. The loop adds rows until that index exists: for r = 0 it needs at
            ' least four rows. Columns are copied by position, so dtMain needs at least as many
            ' columns as the detail table.
            rowDet = dtMain.NewRow
            dtMain.Rows.Add(rowDet)
            tblfilddet.Dispose()
            tblfilddet = New DataTable
            If gsthsn.Tables.Contains("eInvoice Detail") Then
                tblfilddet = gsthsn.Tables("eInvoice Detail")
                For r As Integer = 0 To tblfilddet.Rows.Count - 1
                    While dtMain.Rows.Count <= r + 3
                        rowDet = dtMain.NewRow
                        dtMain.Rows.Add(rowDet)
                    End While
                    For j As Integer = 0 To tblfilddet.Columns.Count - 1
                        dtMain.Rows.Item(r + 3).Item(j) = tblfilddet.Rows(r).Item(j)
                        If tblfilddet.Columns(j).ColumnName = "Total Invoice value *" Or tblfilddet.Columns(j).ColumnName = "Total Taxable value *" Or tblfilddet.Columns(j).ColumnName = "Cess Amt" Then
                            ' The three money columns are rewritten with two decimals, so 1234.5
                            ' becomes "1234.50".
                            dtMain.Rows.Item(r + 3).Item(j) = Format(Val(dtMain.Rows.Item(r + 3).Item(j).ToString), "########0.00")
                        End If
                    Next
                Next
            End If
            Dim dtb2b, dtb2c As New DataTable
            Dim b2bbill, b2cbill As Integer
            Dim invval, newvalB2b, newvalB2c, totb2b, totb2c As Double


            ' b2bbill counts distinct buyer GSTINs and b2cbill counts distinct document numbers.
            ' Two invoices to one buyer give 1 and 2.
            dtb2b = tblfilddet.DefaultView.ToTable(True, "Buyer GSTIN *")
            b2bbill = dtb2b.Rows.Count
            dtb2b.Dispose()
            dtb2b = New DataTable
            dtb2b = tblfilddet.DefaultView.ToTable(True, "Document Number *")
            b2cbill = dtb2b.Rows.Count
            dtb2b.Dispose()
            dtb2b = New DataTable
            ' The invoice total is summed over distinct (document number, value) pairs. An invoice
            ' spread over several grouped rows is then counted once. The taxable and cess totals
            ' below sum every row.
            dtb2b = tblfilddet.DefaultView.ToTable(True, "Document Number *", "Total Invoice value *")
            invval = Val(dtb2b.Compute("sum([Total Invoice value *])", "").ToString)
            totb2b = Val(tblfilddet.Compute("sum([Total Taxable value *])", "").ToString)
            totb2c = Val(tblfilddet.Compute("sum([Cess Amt])", "").ToString)


            ' The totals go into fixed columns 0, 2, 4, 11 and 12 of dtMain's second row. When no
            ' invoice matched, that row exists only if dtMain already had a row before this call.
            dtMain.Rows(1).Item(0) = b2bbill
            dtMain.Rows(1).Item(2) = b2cbill
            dtMain.Rows(1).Item(4) = Format(invval, "########0.00")
            dtMain.Rows(1).Item(11) = Format(totb2b, "########0.00")
            dtMain.Rows(1).Item(12) = Format(totb2c, "########0.00")

        End If
        Exit Sub
DataFailed:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub


End Module
