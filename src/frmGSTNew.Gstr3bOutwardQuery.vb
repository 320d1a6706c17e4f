' Builds one Access SQL statement for GST outward-supply lines and loads its rows into the form's
' dtMain table. Its one method first reads a gross limit from parameter2, the company's state code
' and the list of tax accounts. It then turns each tax account into SUM expressions over columns
' named from the account's numeric code and cleaned name, sorted into state, central, integrated
' and cess groups by gsttype. The same nine expressions and the same outer select shape are pasted
' into every query part, so the sales part and the credit-note parts can be joined with UNION ALL
' by position. TP and lesscrdr then choose which parts are joined, and the text runs on the given
' connection through pmsFillTable, which also serves the earlier lookups.
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Drawing.Printing
Imports CrystalDecisions.Shared
Imports Newtonsoft.Json


Partial Public Class frmGSTNew
    Inherits System.Windows.Forms.Form



    ''' <summary>
    ''' Builds one Access query over sales invoice lines between FromDate and ToDate and loads its
    ''' result into dtMain. Each line gets taxable and tax columns for every tax account, summed
    ''' into state, central, integrated and cess groups. TP picks the parts: "ALL" gives sales plus
    ''' the credit-note queries chosen by lesscrdr, and "INVOICES" gives sales only. lesscrdr 3 adds
    ''' credit notes for registered and unregistered parties, 1 for registered only, and 2 for
    ''' unregistered only. Any other value adds none.
    ''' </summary>
    Private Sub MR_PrepairQueryForGSTR3BOut(dtMainn As DataTable, TP As String, ByVal FromDate As Date, ByVal ToDate As Date, asCon As OleDb.OleDbConnection, Optional lesscrdr As Integer = 0)
        ' Every failing statement is skipped and the next one runs, so no error reaches the
        ' caller. A variable whose assignment failed keeps its earlier value.
        On Error Resume Next

        ' MainQry receives the credit-note parts chosen by lesscrdr, each already led by " UNION
        ' ALL ", and stays "" when lesscrdr picks none. SaleQry holds the sales part that the
        ' "ALL" and "INVOICES" texts both begin with.
        Dim MainQry As String = ""
        Dim SaleQry As String = ""
        ' dttax is filled twice. First it holds one row per tax account and plan percent, and
        ' after the first loop it is refilled with the distinct structure names per gsttype. The
        ' first contents are gone once the second fill runs, so nothing after that point may read
        ' them.
        Dim dt As New DataTable, dttax As New DataTable
        ' QryString is the final text handed to pmsFillTable. XX, YY, XX1 and XX2 end up holding
        ' the structure names shown for the state, central, integrated and cess groups. XX3, XX4
        ' and YY3 hold whole reverse-charge query texts.
        Dim QryString As String = "", XX As String = "", YY As String = "", XX1 As String = "", YY1 As String = "", XX2 As String = "", YY2 As String = "", XX3 As String = "", YY3 As String = "", XX4 As String = "", YY4 As String = "", MainString As String = "", RateString As String = ""
        ' Example: company Statecode 27 and a party with STATECODE "29" give StateType 2 in the
        ' sales query when invtype is Null or 0. A party with "27" gives 1, and a stored invtype
        ' of 3 gives 3 whatever the states are.
        Dim StateCode As String = ""
        ' These start as Nothing. VB's = treats Nothing as equal to "", so tests like L1onAMT = ""
        ' hold until the first term is appended.
        Dim L1onAMT As String, L1agOnAmt As String, L1Sgst As String, L1Sgstamount As String, CGST_Amt As String
        ' The digits in these names do not pair up by group. L2onAMT (gsttype 2) is summed in the
        ' outer select by L3CGstamount, and L3onAMT (gsttype 1) by L2IGstamount. L1onAMT pairs
        ' with L1Sgstamount and L4onAMT with L4CESSamount.
        Dim L2onAMT As String, L2agOnAmt As String, L2IGst As String, L2IGstamount As String, IGST_Amt As String
        Dim L3onAMT As String, L3agOnAmt As String, L3CGst As String, L3CGstamount As String, SGST_Amt As String
        Dim L4onAMT As String, L4agOnAmt As String, L4CESS As String, L4CESSamount As String, CESS_Amt As String

        ' These are untyped, so they are Object. GSTSatateCode holds the Double from Val and
        ' becomes text again when it is concatenated into a column name.
        Dim dtstru, GSTSatateCode, SouceState

        ' Each QTYS ends up either as the quoted constant '0.00' or as SUM over an inner taxable
        ' alias. The outer selects wrap it in val(), so both forms give a number, and the
        ' structure-name test val(...)>0 is false for the constant.
        Dim QTYS1 As String = ""
        Dim QTYS2 As String = ""
        Dim QTYS3 As String = ""
        Dim QTYS4 As String = ""

        Dim MainString_ As String = ""

        '++++++++++++++CHECK DEFINEd invoamt +++++++++++++
        Dim dtGr_Unreg As New DataTable
        ' This is the gross-value limit for credit notes of unregistered parties in another state.
        ' It defaults to 250000 and is replaced by parameter2's GSTUNREGINVOICEVALUE when that
        ' value parses to more than zero. Only the first matching row is read. A blank,
        ' non-numeric or zero value keeps the default, because Val returns 0 for it.
        Dim defiined_grossamt, strgrsamt_unreg As Object
        defiined_grossamt = 250000
        ' ucase makes the FieldName1 match case-insensitive. FieldValue1 is later spliced into the
        ' SQL as it stands, so it must be numeric text.
        strgrsamt_unreg = "Select FieldValue1 as ugross from parameter2 where ucase(FieldName1)='GSTUNREGINVOICEVALUE'"
        dtGr_Unreg = pmsFillTable(strgrsamt_unreg, asCon)
        If dtGr_Unreg.Rows.Count > 0 Then
            If Val(dtGr_Unreg.Rows(0)("ugross")) > 0 Then
                ' The raw field value is kept, not the Val result, and it is later written into
                ' the credit-note WHERE text as it stands. For example, a stored "300000" becomes
                ' "sale.gross >300000".
                defiined_grossamt = dtGr_Unreg.Rows(0)("ugross")
                dtGr_Unreg.Dispose()
            Else
                defiined_grossamt = 250000
            End If
        Else
            defiined_grossamt = 250000
        End If

        ' Only the first Company row counts. Its Statecode is spliced unquoted into the sales
        ' query and compared with val(party.STATECODE), so it must be numeric text.
        dtCompany = pmsFillTable("select * from Company", asCon)
        StateCode = dtCompany.Rows(0)("Statecode")

        ' These four are the SQL aliases for the tax-amount columns. The loop over
        ' taxplanstructure replaces each one with a structure name. The names do not match what
        ' they carry: invmin holds gsttype 2, invmax gsttype 1, invRangeMin gsttype 0 and
        ' invRangeMax gsttype 4. A replacing name is bracketed like the defaults.
        Dim invmin As String = "[CGST]", invRangeMin As String = "[SGST]"
        Dim invmax As String = "[IGST]", invRangeMax As String = "[CESS]"
        ' Despite its name, InvLabelMin ends up as the STATEONAMT taxable expression for gsttype 0
        ' accounts.
        Dim InvLabelMin As String = "", InvLabelMax As String = ""
        Dim invmode, pnoSize, pnoColor, pnoStyle As String
        invmode = ""
        pnoSize = ""
        pnoColor = ""
        pnoStyle = ""

        ' XX, YY, XX1 and XX2 stay empty when no account of their gsttype exists. The outer iif
        ' then shows '' for that group's structure name, because its taxable value is the constant
        ' '0.00'.
        XX = ""
        YY = ""

        XX1 = ""
        YY1 = ""

        XX2 = ""
        YY2 = ""

        XX3 = ""
        YY3 = ""

        XX4 = ""
        YY4 = ""

        ' One As clause types every name in the list, so TaxOn2 and TaxOn1 are both Integer.
        Dim TaxOn2, TaxOn1 As Integer

        TaxOn1 = 0
        TaxOn2 = 0

        ' This returns one row per tax account (accounttype 20) with its plan percent and
        ' structure. The left joins keep accounts that have no plan or structure; their percent
        ' and gsttype are Null. Ordering by pcode fixes the order of the terms in every generated
        ' sum.
        strgrsamt_unreg = "select pname,pcode,percent,gsttype,StructureName from(select distinct party.pname,party.pcode,taxplan.percent,taxplanstructure.StructureName,taxplanstructure.gsttype from ( party left join taxplan on party.pcode=taxplan.account) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where accounttype=20) order by pcode,percent"


        ' The rows are read below by column name, so the aliases pname, pcode, percent, gsttype
        ' and StructureName must stay as written. Example: an account 105 with plan rows at 2.5
        ' and 6 returns two rows for 105, one per percent.
        dttax = pmsFillTable(strgrsamt_unreg, asCon)

        ' MainQuery1 is untyped. It holds the DataRow array that DataTable.Select returns, and
        ' only its Length is used.
        Dim MainQuery1
        Dim I As Object
        ' Every fragment spliced into the query texts below is assigned only inside this block. At
        ' least one tax account row is needed for those texts to be complete.
        If dttax.Rows.Count > 0 Then

            ' TaxOn1 counts gsttype 2 accounts with a positive rate, and TaxOn2 counts gsttype 0
            ' accounts with a positive rate. Together they decide which accounts enter the total
            ' taxable column below.
            MainQuery1 = dttax.Select("gsttype=2 and percent>0")
            ' DataTable.Select treats a Null percent as failing percent>0, so accounts without a
            ' plan count in neither TaxOn1 nor TaxOn2. An account with two positive plan rows
            ' counts twice, but the counts are only compared with 0 and 1 below.
            TaxOn1 = MainQuery1.Length
            ' Example: gsttype 0 accounts at 9% and 0% give TaxOn2 1, because the 0% row fails
            ' percent>0.
            MainQuery1 = dttax.Select("gsttype=0 and percent>0")
            TaxOn2 = MainQuery1.Length

            ' For each account, two column names come from its code and name. "<code>_<name>"
            ' holds the tax and "<code>_ON_AMT_<name>" holds the taxable amount. These names must
            ' resolve in the FROM list of every query the fragments are spliced into.
            For I = 0 To dttax.Rows.Count - 1
                ' An account can appear on several rows, one per distinct plan percent or
                ' structure, and the ORDER BY places them next to each other. When
                ' MR_SameLedgerAsRowBefore returns True for index I, the row adds no term to any
                ' expression and the rest of the pass is skipped.
                If MR_SameLedgerAsRowBefore(dttax, I) Then Continue For
                SouceState = dttax.Rows(I)("pname").ToString
                ' Dots become @ and spaces are removed. For example, pname "Out Tax 2.5" becomes
                ' "OutTax2@5".
                SouceState = SouceState.Replace(".", "@").Replace(" ", "")
                ' Val keeps only the leading number. "0105" gives 105 and "12A" gives 12, so the
                ' code part of the column name is the numeric value of pcode.
                GSTSatateCode = Val(dttax.Rows(I)("pcode").ToString)
                ' A row whose gsttype is Null skips all four group blocks but still reaches the
                ' total taxable expression below. The group tests compare the stored value with
                ' integers through late binding.
                If Not IsDBNull(dttax.Rows(I)("gsttype")) Then
                    ' gsttype 0 accounts feed the STATEONAMT taxable sum (InvLabelMin) and the tax
                    ' sum aliased invRangeMin (L1onAMT). XX keeps the structure name of the last
                    ' such row. Each SUM is wrapped in iif(... is null,0,...) because in Access
                    ' Null plus a number is Null, and one empty column would otherwise blank the
                    ' whole chain.
                    If dttax.Rows(I)("gsttype") = 0 Then
                        ' This text is later placed inside single quotes in the outer select, so a
                        ' structure name must not contain a quote. With several gsttype 0
                        ' accounts, one name, the last in pcode order, labels the whole State
                        ' group.
                        XX = dttax.Rows(I)("StructureName").ToString
                        InvLabelMax = dttax.Rows(I)("pcode").ToString
                        ' L1onAMT and InvLabelMin always grow together, so testing one of them is
                        ' enough to tell the first gsttype 0 account from later ones. The same
                        ' holds for each pair in the other three groups.
                        If L1onAMT = "" Then
                            InvLabelMax = dttax.Rows(I)("pcode").ToString
                            ' The first matching account starts the expression and later ones
                            ' append "+term". Example: codes 105 and 107 give
                            ' iif(SUM([105_ON_AMT_x]) is null,0,...)+iif(SUM([107_ON_AMT_y]) is
                            ' null,0,...).
                            InvLabelMin = "iif(SUM([" & GSTSatateCode & "_" & "ON_AMT_" & SouceState & "]) is null,0,SUM([" & GSTSatateCode & "_" & "ON_AMT_" & SouceState & "]))"
                            ' L1onAMT sums the tax columns [code_name], while InvLabelMin sums the
                            ' taxable columns [code_ON_AMT_name]. Together they give the State
                            ' group's tax and taxable amount for one line.
                            L1onAMT = "iif(SUM([" & GSTSatateCode & "_" & SouceState & "]) is null,0,SUM([" & GSTSatateCode & "_" & SouceState & "]))"
                        Else
                            InvLabelMax = InvLabelMax & "," & dttax.Rows(I)("pcode").ToString
                            InvLabelMin = InvLabelMin & "+iif(SUM([" & GSTSatateCode & "_" & "ON_AMT_" & SouceState & "]) is null,0,SUM([" & GSTSatateCode & "_" & "ON_AMT_" & SouceState & "]))"
                            ' Example: accounts 105 "SGST 2.5" and 107 "SGST 6" make L1onAMT
                            ' iif(SUM([105_SGST2@5]) is
                            ' null,0,SUM([105_SGST2@5]))+iif(SUM([107_SGST6]) is
                            ' null,0,SUM([107_SGST6])).
                            L1onAMT = L1onAMT & "+iif(SUM([" & GSTSatateCode & "_" & SouceState & "]) is null,0,SUM([" & GSTSatateCode & "_" & SouceState & "]))"
                        End If
                    End If
                    ' gsttype 2 accounts feed CENTRALONAMT (RateString) and the tax sum aliased
                    ' invmin (L2onAMT). YY keeps the last structure name.
                    If dttax.Rows(I)("gsttype") = 2 Then
                        YY = dttax.Rows(I)("StructureName").ToString
                        ' Example: pcode "0203" and pname "Central Tax 9" give RateString
                        ' iif(SUM([203_ON_AMT_CentralTax9]) is
                        ' null,0,SUM([203_ON_AMT_CentralTax9])). L2onAMT is the same over
                        ' [203_CentralTax9].
                        If L2onAMT = "" Then
                            RateString = "iif(SUM([" & GSTSatateCode & "_" & "ON_AMT_" & SouceState & "]) is null,0,SUM([" & GSTSatateCode & "_" & "ON_AMT_" & SouceState & "]))"
                            L2onAMT = "iif(SUM([" & GSTSatateCode & "_" & SouceState & "]) is null,0,SUM([" & GSTSatateCode & "_" & SouceState & "]))"
                        Else
                            RateString = RateString & "+iif(SUM([" & GSTSatateCode & "_" & "ON_AMT_" & SouceState & "]) is null,0,SUM([" & GSTSatateCode & "_" & "ON_AMT_" & SouceState & "]))"
                            L2onAMT = L2onAMT & "+iif(SUM([" & GSTSatateCode & "_" & SouceState & "]) is null,0,SUM([" & GSTSatateCode & "_" & SouceState & "]))"
                        End If
                    End If
                    ' gsttype 1 accounts feed INTERSTATEONAMT (CGST_Amt) and the tax sum aliased
                    ' invmax (L3onAMT). XX1 keeps the last structure name.
                    If dttax.Rows(I)("gsttype") = 1 Then
                        XX1 = dttax.Rows(I)("StructureName").ToString
                        If L3onAMT = "" Then
                            ' CGST_Amt gets the taxable sum of gsttype 1 accounts, and L3onAMT
                            ' their tax sum. Both are later aliased and summed in the outer select
                            ' as the Integrated columns.
                            CGST_Amt = "iif(SUM([" & GSTSatateCode & "_" & "ON_AMT_" & SouceState & "]) is null,0,SUM([" & GSTSatateCode & "_" & "ON_AMT_" & SouceState & "]))"
                            L3onAMT = "iif(SUM([" & GSTSatateCode & "_" & SouceState & "]) is null,0,SUM([" & GSTSatateCode & "_" & SouceState & "]))"
                        Else
                            CGST_Amt = CGST_Amt & "+iif(SUM([" & GSTSatateCode & "_" & "ON_AMT_" & SouceState & "]) is null,0,SUM([" & GSTSatateCode & "_" & "ON_AMT_" & SouceState & "]))"
                            L3onAMT = L3onAMT & "+iif(SUM([" & GSTSatateCode & "_" & SouceState & "]) is null,0,SUM([" & GSTSatateCode & "_" & SouceState & "]))"
                        End If
                    End If
                    ' gsttype 4 accounts feed CESSTAXABLE (CESS_Amt) and the tax sum aliased
                    ' invRangeMax (L4onAMT). XX2 keeps the last structure name.
                    If dttax.Rows(I)("gsttype") = 4 Then
                        XX2 = dttax.Rows(I)("StructureName").ToString
                        If L4onAMT = "" Then
                            ' Cess expressions exist only when some account has gsttype 4.
                            ' Otherwise CESSTAXABLE and the cess alias become '0.00' constants
                            ' further down.
                            CESS_Amt = "iif(SUM([" & GSTSatateCode & "_" & "ON_AMT_" & SouceState & "]) is null,0,SUM([" & GSTSatateCode & "_" & "ON_AMT_" & SouceState & "]))"
                            L4onAMT = "iif(SUM([" & GSTSatateCode & "_" & SouceState & "]) is null,0,SUM([" & GSTSatateCode & "_" & SouceState & "]))"
                        Else
                            CESS_Amt = CESS_Amt & "+iif(SUM([" & GSTSatateCode & "_" & "ON_AMT_" & SouceState & "]) is null,0,SUM([" & GSTSatateCode & "_" & "ON_AMT_" & SouceState & "]))"
                            L4onAMT = L4onAMT & "+iif(SUM([" & GSTSatateCode & "_" & SouceState & "]) is null,0,SUM([" & GSTSatateCode & "_" & SouceState & "]))"
                        End If
                    End If
                End If


                ' This is the alias of the total taxable column. It is the same on every pass.
                L4agOnAmt = "[ON AMT(T)]"


                ' L1agOnAmt sums the ON_AMT columns that count toward the total taxable amount. An
                ' account is left out only when the condition below rejects it. In that case the
                ' expression stays empty and the next included account starts it.
                If L1agOnAmt = "" Then

                    MainString = "iif(SUM([" & GSTSatateCode & "_" & SouceState & "])is null,0,SUM([" & GSTSatateCode & "_" & SouceState & "]))"
                    ' The first included account starts L1agOnAmt, and the Else branch below
                    ' applies the same inclusion rule to later accounts. A change to the rule must
                    ' be made in both places.
                    If Not IsDBNull(dttax.Rows(I)("gsttype")) Then
                        ' Accounts of gsttype 2 or 1 are always included. When no gsttype 2
                        ' account has a positive rate but some gsttype 0 account does, every
                        ' gsttype 0 account is included too. Example: A (gsttype 2, 9%), B
                        ' (gsttype 0, 9%) and C (gsttype 1, 18%) give a total of ON_AMT A +
                        ' ON_AMT C, because TaxOn1 is 1.
                        If (dttax.Rows(I)("gsttype") = 2 Or dttax.Rows(I)("gsttype") = 1) Or (dttax.Rows(I)("gsttype") = 0 And TaxOn1 = 0 And TaxOn2 >= 1) Then
                            ' Example: with only gsttype 0 accounts at 9% and 0% (TaxOn1 0, TaxOn2
                            ' 1) plus a gsttype 1 account at 18%, all three ON_AMT columns enter
                            ' the total. The gsttype 0 ones pass on the counts, and the gsttype 1
                            ' one passes on its type.
                            L1agOnAmt = "iif(SUM([" & GSTSatateCode & "_" & "ON_AMT_" & SouceState & "]) is null,0,SUM([" & GSTSatateCode & "_" & "ON_AMT_" & SouceState & "]))"
                        Else
                            ' Otherwise a gsttype 0 account counts only at 0%. gsttype 0 accounts
                            ' with a positive rate, and gsttype 4 accounts, are left out.
                            If Val(dttax.Rows(I)("gsttype").ToString()) = 0 And Val(dttax.Rows(I)("percent").ToString()) = 0 Then
                                ' Val reads a Null percent as 0, so a gsttype 0 account with no
                                ' plan row counts as 0% and is included. Example with TaxOn1 1: a
                                ' gsttype 0 account at 0% is included, and one at 2.5% is not.
                                L1agOnAmt = "iif(SUM([" & GSTSatateCode & "_" & "ON_AMT_" & SouceState & "]) is null,0,SUM([" & GSTSatateCode & "_" & "ON_AMT_" & SouceState & "]))"
                            End If

                        End If

                    Else
                        ' An account with no structure (Null gsttype) always counts toward the
                        ' total.
                        L1agOnAmt = "iif(SUM([" & GSTSatateCode & "_" & "ON_AMT_" & SouceState & "]) is null,0,SUM([" & GSTSatateCode & "_" & "ON_AMT_" & SouceState & "]))"
                    End If
                Else
                    MainString = MainString & "+iif(SUM([" & GSTSatateCode & "_" & SouceState & "])is null,0,SUM([" & GSTSatateCode & "_" & SouceState & "]))"
                    If Not IsDBNull(dttax.Rows(I)("gsttype")) Then
                        ' TaxOn1 and TaxOn2 are fixed before the loop, so every row of one call is
                        ' judged by the same counts. VB's And and Or evaluate both sides, so these
                        ' comparisons run only on a non-Null gsttype because of the IsDBNull test
                        ' just above.
                        If (dttax.Rows(I)("gsttype") = 2 Or dttax.Rows(I)("gsttype") = 1) Or (dttax.Rows(I)("gsttype") = 0 And TaxOn1 = 0 And TaxOn2 >= 1) Then
                            L1agOnAmt = L1agOnAmt & "+iif(SUM([" & GSTSatateCode & "_" & "ON_AMT_" & SouceState & "]) is null,0,SUM([" & GSTSatateCode & "_" & "ON_AMT_" & SouceState & "]))"
                        Else
                            If Val(dttax.Rows(I)("gsttype").ToString()) = 0 And Val(dttax.Rows(I)("percent").ToString()) = 0 Then
                                L1agOnAmt = L1agOnAmt & "+iif(SUM([" & GSTSatateCode & "_" & "ON_AMT_" & SouceState & "]) is null,0,SUM([" & GSTSatateCode & "_" & "ON_AMT_" & SouceState & "]))"
                            End If
                        End If
                    Else
                        L1agOnAmt = L1agOnAmt & "+iif(SUM([" & GSTSatateCode & "_" & "ON_AMT_" & SouceState & "]) is null,0,SUM([" & GSTSatateCode & "_" & "ON_AMT_" & SouceState & "]))"
                    End If
                End If
            Next I


            ' This second pass takes the alias names from taxplanstructure. When several
            ' structures share a gsttype, the last row returned wins.
            strgrsamt_unreg = "select distinct taxplanstructure.StructureName,taxplanstructure.gsttype from taxplanstructure"
            ' Rows with a Null gsttype are skipped below and leave every alias at its earlier
            ' value. With no rows at all, the four defaults stay.
            dttax = pmsFillTable(strgrsamt_unreg, asCon)

            If dttax.Rows.Count > 0 Then
                For I = 0 To dttax.Rows.Count - 1
                    If Not IsDBNull(dttax.Rows(I)("gsttype")) Then

                        If dttax.Rows(I)("gsttype") = 0 Then
                            ' A name such as "SGST 9%" becomes "[SGST 9%]". The four names serve
                            ' both as inner aliases and as SUM targets in the outer select. They
                            ' must differ from each other and from every other inner column, and
                            ' must not contain "]".
                            invRangeMin = "[" & dttax.Rows(I)("StructureName").ToString & "]"
                        End If
                        ' Example: gsttype 2 structures "Central 9" and "Central 6", returned in
                        ' that order, leave invmin as "[Central 6]". The alias chosen here and the
                        ' name held in YY come from different queries and need not match.
                        If dttax.Rows(I)("gsttype") = 2 Then
                            invmin = "[" & dttax.Rows(I)("StructureName").ToString & "]"
                        End If
                        If dttax.Rows(I)("gsttype") = 1 Then
                            invmax = "[" & dttax.Rows(I)("StructureName").ToString & "]"
                        End If
                        If dttax.Rows(I)("gsttype") = 4 Then
                            invRangeMax = "[" & dttax.Rows(I)("StructureName").ToString & "]"
                        End If
                    End If
                Next I
            End If

            ' For each of the four groups that has no account, constant '0.00' parts stand in. The
            ' outer select still finds its alias names and SUM targets, and val() turns them into
            ' 0. The outer mapping is: QTYS1 and L2IGstamount (gsttype 1) go to the Integrated
            ' columns, QTYS2 and L3CGstamount (gsttype 2) to Central, QTYS3 and L1Sgstamount
            ' (gsttype 0) to State, and QTYS4 and L4CESSamount (gsttype 4) to Cess.
            If L2onAMT = "" Then
                ' Example: with no gsttype 2 account, the inner select gets '0.00' AS
                ' [CENTRALONAMT] and '0.00' AS [CGST]. The outer CentralTaxOnAmount and
                ' CentralTaxAmount become val('0.00'), which is 0, and no SUM is taken over the
                ' constants.
                RateString = "'0.00' AS [CENTRALONAMT]"
                QTYS2 = "'0.00'"
                L2onAMT = "'0.00' AS " & invmin
                L3CGstamount = "'0.00'"
            Else
                ' The inner query names the summed taxable value; the outer query sums that alias
                ' again across the grouped line.
                RateString = "(" & RateString & ")" & " AS [CENTRALONAMT]"
                ' Example: two inner lines with CENTRALONAMT 500 and 300 that share every outer
                ' GROUP BY value come out as one row with CentralTaxOnAmount 800.
                QTYS2 = "SUM([CENTRALONAMT])"
                L2onAMT = "(" & L2onAMT & ") AS " & invmin
                ' With the default alias this is SUM([CGST]), which the outer select reports as
                ' CentralTaxAmount.
                L3CGstamount = "SUM(" & invmin & ")"
            End If

            ' The State group repeats the same pattern with invRangeMin as its alias, [SGST] by
            ' default, so its fallback reads '0.00' AS [SGST].
            If L1onAMT = "" Then
                InvLabelMin = "'0.00' AS [STATEONAMT]"
                QTYS3 = "'0.00'"
                L1onAMT = "'0.00' AS " & invRangeMin
                L1Sgstamount = "'0.00'"
            Else
                InvLabelMin = "(" & InvLabelMin & ")" & " AS [STATEONAMT]"
                QTYS3 = "SUM([STATEONAMT])"
                L1onAMT = "(" & L1onAMT & ") AS " & invRangeMin
                L1Sgstamount = "SUM(" & invRangeMin & ")"
            End If

            ' The Integrated group uses invmax as its alias, [IGST] by default. Its outer sum, for
            ' example SUM([IGST]), becomes IntegratedTaxAmount.
            If L3onAMT = "" Then
                CGST_Amt = "'0.00' AS [INTERSTATEONAMT]"
                QTYS1 = "'0.00'"
                L3onAMT = "'0.00' AS " & invmax
                L2IGstamount = "'0.00'"
            Else
                CGST_Amt = "(" & CGST_Amt & ")" & " AS [INTERSTATEONAMT]"
                QTYS1 = "SUM([INTERSTATEONAMT])"
                L3onAMT = "(" & L3onAMT & ") AS " & invmax
                L2IGstamount = "SUM(" & invmax & ")"
            End If
            ' The Cess group uses invRangeMax, [CESS] by default, for the tax side and CESSTAXABLE
            ' for the taxable side.
            If L4onAMT = "" Then
                CESS_Amt = "'0.00' AS [CESSTAXABLE]"
                QTYS4 = "'0.00'"
                L4onAMT = "'0.00' AS " & invRangeMax
                L4CESSamount = "'0.00'"
            Else
                CESS_Amt = "(" & CESS_Amt & ")" & " AS [CESSTAXABLE]"
                QTYS4 = "SUM([CESSTAXABLE])"
                L4onAMT = "(" & L4onAMT & ") AS " & invRangeMax
                L4CESSamount = "SUM(" & invRangeMax & ")"
            End If

            ' The total taxable expression is aliased [ON AMT(T)] in every inner select.
            L1agOnAmt = "(" & L1agOnAmt & ")" & " AS " & L4agOnAmt

            MainString_ = "SUM(" & L4agOnAmt & ")"

        End If

        ' Every row of the outer select has the same fixed shape. Operator is always 1 and
        ' IsReverseChargeBasis always 2, and each group's account, account name and percent are 0
        ' or ''. ProductCategoryName maps 2 to NIL RATED, 3 to EXEMPTED and 4 to NONE GST, and
        ' anything else, including a Null category, which the inner select reads as 1, to GST. ITC
        ' is 0 when the product's ITC is Null or empty.
        SaleQry = ""
        ' Sales part. Each invoice line comes from Sale_TaxAc joined to SaleDetail on invno, pno1
        ' and batchno, and on prodpos with Null read as 0. Dates are written MM/dd/yyyy inside #
        ' because Access reads # literals in US order whatever the locale. BETWEEN includes both
        ' ends. The quantity > 0 test also drops lines with no SaleDetail match, since a Null
        ' comparison is not true. StateType follows a stored non-zero invtype. When invtype is
        ' Null or 0, it is 2 if the party state differs from the company's and 1 if they match.
        ' partytaxnature is B2B when the party has a GSTIN (bstno) and B2C otherwise. A structure
        ' name is shown only when its taxable sum is above 0.
        SaleQry = "Select " & _
                " ITC, no1, " & _
                " tp,1 AS [Operator],2 AS [IsReverseChargeBasis], DocType as [DocumentType],INVMODE, invno," & _
                "SERIESNAME, invdate,PartyCode as [PartyCode_Ref], PartyName as [PartyName_Ref], bstno,bstno as GSTIN,STATECODE, StateName, gross, ProductCode, " & _
                " ProductName, HSNCode, " & _
                " producttype,[ProductCategory],IIF([ProductCategory]=1,'GST',IIF([ProductCategory]=2,'NIL RATED',IIF([ProductCategory]=3,'EXEMPTED',IIF([ProductCategory]=4,'NONE GST','GST')))) AS [ProductCategoryName], batchno, taxper as [TaxPlan], " & _
                " orderno, orderdate, discountper, rate, orgrate, " & _
                " status, " & _
                " scheme,rate1,rate2, mrp,StateType, RetInvno as [InvoiceNo_Ref], " & _
                " RetInvDate as [InvoiceDate_Ref], " & _
                "  NetRate, partytaxnature,pancardno,Aadhaarno,unitname as [UQC], " & _
                " sum(QTY) as quantity, " & _
                " sum(FRQTY) as freequantity," & _
                " sum(repqty) as [RPLQuantity],sum(tax) as  STAX,sum(discountrs) as  DISRS, sum(DisForNet) as disfrnet, " & _
                " sum(netamt) as NetAmount,iif(val(" & QTYS1 & ")>0,'" & XX1 & "','') as [IntegratedTaxStructureName],0 as [IntegratedTaxAccount],'' as [IntegratedTaxAccountName],0 as [IntegratedTaxPercent],val(" & QTYS1 & ") as [IntegratedTaxOnAmount], val(" & L2IGstamount & ") as [IntegratedTaxAmount],iif(val(" & QTYS2 & ")>0,'" & YY & "','') as [CentralTaxStructureName],0 as [CentralTaxAccount],'' as [CentralTaxAccountName],0 as [CentralTaxPercent],val(" & QTYS2 & ") as [CentralTaxOnAmount], val(" & L3CGstamount & ") as [CentralTaxAmount],iif(val(" & QTYS3 & ")>0,'" & XX & "','') as [StateTaxStructureName],0 as [StateTaxAccount],'' as [StateTaxAccountName],0 as [StateTaxPercent],val(" & QTYS3 & ") as [StateTaxOnAmount], val(" & L1Sgstamount & ") as [StateTaxAmount],iif(val(" & QTYS4 & ")>0,'" & XX2 & "','') as [CessTaxStructureName],0 as [CessTaxAccount],'' as [CessTaxAccountName],0 as [CessTaxPercent],val(" & QTYS4 & ") as [CessTaxOnAmount], val(" & L4CESSamount & ") as [CessTaxAmount] from( " & _
                " Select distinct iif(product.ITC is null or len(product.ITC)<=0,0,product.ITC) AS ITC, CSNO as no1,SALE.SERIESNAME, " & _
        " 1 as tp, 'SALE' AS DocType,sale.INVMODE, sale.invno, sale.invdate, sale.pcode as PartyCode, party.pname as PartyName, " & _
        " party.bstno, party.STATECODE,  StateMaster.StateName, sale.gross, product.pno1 as ProductCode,  product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,IIF(product.gstProdCategory IS NULL,1,product.gstProdCategory) AS [ProductCategory], " & _
        " saledetail.batchno,saledetail.productpos, saledetail.quantity as qty,  saledetail.freequantity as frqty, saledetail.repqty, saledetail.taxper, saledetail.tax,  sale.orderno, sale.orderdate, saledetail.discountper, " & _
        " saledetail.discountrs, saledetail.DisForNet, saledetail.rate, 0 as orgrate, '' as status, '' as scheme,0 as rate1,0 as rate2, saledetail.mrp,iif((sale.invtype is null or sale.invtype=0) and (" & StateCode & " <> val(party.STATECODE)),2,iif((sale.invtype is null or sale.invtype=0) and (" & StateCode & " = val(party.STATECODE)),1,sale.invtype)) as StateType, '' as RetInvno, Null as RetInvDate,  " & _
        " SaleDetail.NetRate,SaleDetail.NetAmount as netamt,iif(party.bstno is null or party.bstno='','B2C','B2B') as partytaxnature,party.pancardno,party.Aadhaarno,unit.unitname," & L1agOnAmt & "," & RateString & "," & L2onAMT & "," & InvLabelMin & "," & L1onAMT & "," & CGST_Amt & "," & L3onAMT & "," & CESS_Amt & "," & L4onAMT & " from (((((" & _
        " (Select * from sale WHERE invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# ) as sale left join Sale_TaxAc on sale.invno=Sale_TaxAc.invno )left join party on sale.pcode=party.pcode)left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) " & _
        " left JOIN SALEDETAIL ON (SALE_TAXaC.INVNO=SALEDETAIL.INVNO AND SALE_TAXaC.PNO1=SALEDETAIL.PNO1 AND SALE_TAXaC.BATCHNO=SALEDETAIL.BATCHNO and iif(sale_taxac.prodpos is null,0,sale_taxac.prodpos)=iif(saledetail.productpos is null,0,saledetail.productpos))) " & _
        " left join product on Saledetail.pno1=product.pno1) LEFT JOIN UNIT ON product.unit=unit.unitno where  saledetail.quantity > 0 " & _
        " group by product.ITC, CSNO,SALE.SERIESNAME,sale.INVMODE, sale.invno, sale.invdate, sale.pcode , party.pname, party.bstno, party.STATECODE,  StateMaster.StateName, sale.gross, product.pno1 ,  product.pname , product.ProdPack , product.producttype, " & _
        " product.gstProdCategory, saledetail.batchno,saledetail.productpos, saledetail.quantity,  saledetail.freequantity, saledetail.repqty, saledetail.taxper, saledetail.tax,  sale.orderno, sale.orderdate, saledetail.discountper, " & _
        " saledetail.discountrs, saledetail.DisForNet, saledetail.rate, saledetail.mrp,sale.invtype,  SaleDetail.NetRate,SaleDetail.NetAmount ,party.pancardno,party.Aadhaarno,unit.unitname ) " & _
        " group by  ITC, no1,  tp, DocType,INVMODE, invno,SERIESNAME, invdate,PartyCode, PartyName, bstno,STATECODE, StateName, gross, ProductCode,  ProductName, HSNCode, producttype,[ProductCategory], batchno, taxper,  orderno, orderdate, discountper, rate, orgrate,  status,  scheme,rate1,rate2, mrp,StateType, RetInvno,  RetInvDate,   NetRate,partytaxnature,pancardno,Aadhaarno,unitname "


        XX3 = ""
        ' This text selects the reverse-charge purchase lines: purchases whose sdate lies in the
        ' range with ReverseChargeBasis 1, read through Purrev_TaxAc and purrevchargedetail with
        ' the same four-key match and quantity > 0 filter as sales. gross and netamt both come
        ' from ReverseChargeBasisAmount, StateType is 0 and partytaxnature is party.partytype.
        ' mrsql4 groups the applicablefor 1 plan rows by taxname and is left-joined on taxper. The
        ' select list carries SNO and SDATE in place of SERIESNAME and ends with its own ORDER BY.
        XX3 = "Select " & _
                " ITC, no1, " & _
                " tp,1 AS [Operator],2 AS [IsReverseChargeBasis], DocType as [DocumentType],INVMODE,SNO,SDATE, invno, invdate,PartyCode as [PartyCode_Ref], PartyName as [PartyName_Ref], bstno,bstno as GSTIN,STATECODE, StateName, gross, ProductCode, " & _
                " ProductName, HSNCode, " & _
                " producttype,[ProductCategory],IIF([ProductCategory]=1,'GST',IIF([ProductCategory]=2,'NIL RATED',IIF([ProductCategory]=3,'EXEMPTED',IIF([ProductCategory]=4,'NONE GST','GST')))) AS [ProductCategoryName], batchno, taxper as [TaxPlan], " & _
                " orderno, orderdate, discountper, rate, orgrate, " & _
                " status, " & _
                " scheme,rate1,rate2, mrp,StateType, RetInvno as [InvoiceNo_Ref], " & _
                " RetInvDate as [InvoiceDate_Ref], " & _
                "  NetRate, partytaxnature,pancardno,Aadhaarno,[UQC], " & _
                " sum(QTY) as quantity, " & _
                " sum(FRQTY) as freequantity," & _
                " sum(repqty) As [RPLQuantity],sum(tax) As  STAX,sum(discountrs) As  DISRS, sum(DisForNet) As disfrnet, " & _
                " sum(netamt) As NetAmount,iif(val(" & QTYS1 & ")>0,'" & XX1 & "','') as [IntegratedTaxStructureName],0 as [IntegratedTaxAccount],'' as [IntegratedTaxAccountName],0 as [IntegratedTaxPercent],val(" & QTYS1 & ") as [IntegratedTaxOnAmount], val(" & L2IGstamount & ") as [IntegratedTaxAmount],iif(val(" & QTYS2 & ")>0,'" & YY & "','') as [CentralTaxStructureName],0 as [CentralTaxAccount],'' as [CentralTaxAccountName],0 as [CentralTaxPercent],val(" & QTYS2 & ") as [CentralTaxOnAmount], val(" & L3CGstamount & ") as [CentralTaxAmount],iif(val(" & QTYS3 & ")>0,'" & XX & "','') as [StateTaxStructureName],0 as [StateTaxAccount],'' as [StateTaxAccountName],0 as [StateTaxPercent],val(" & QTYS3 & ") as [StateTaxOnAmount], val(" & L1Sgstamount & ") as [StateTaxAmount],iif(val(" & QTYS4 & ")>0,'" & XX2 & "','') as [CessTaxStructureName],0 as [CessTaxAccount],'' as [CessTaxAccountName],0 as [CessTaxPercent],val(" & QTYS4 & ") as [CessTaxOnAmount], val(" & L4CESSamount & ") as [CessTaxAmount] from( " & _
                " SELECT distinct iif(product.ITC is null or len(product.ITC)<=0,0,product.ITC) AS ITC, purchase.AutoInc as no1, 1 as tp, 'PURREVERCE' AS DocType,purchase.INVMODE, purchase.sno, purchase.sdate, purchase.invno, purchase.invdate, party.pcode as PartyCode, party.pname PartyName, " & _
                " party.bstno, party.STATECODE, statemaster.StateName, Purchase.ReverseChargeBasisAmount as gross, product.pno1 as ProductCode,  product.pname As ProductName, product.ProdPack As HSNCode, product.producttype,IIF(product.gstProdCategory IS NULL,1,product.gstProdCategory) AS [ProductCategory], " & _
                " purrevchargedetail.batchno,purrevchargedetail.productpos,  purrevchargedetail.quantity as qty, purrevchargedetail.freequantity as frqty, 0 As repqty, purrevchargedetail.taxplan as taxper, purrevchargedetail.taxamt as tax, purchase.orderno, null As orderdate, purrevchargedetail.discountper, " & _
                " 0 As discountrs, 0 As DisForNet, purrevchargedetail.purchaserate as  rate, 0 as orgrate, '' as status, purchasedetail.scheme,0 as rate1,0 as rate2,  purrevchargedetail.mrp, 0 As StateType,  '' as RetInvno, Null as RetInvDate,  " & _
                " 0 As netrate,Purchase.ReverseChargeBasisAmount as netamt,party.partytype as partytaxnature,party.pancardno,party.Aadhaarno,unit.unitname as [UQC]," & L1agOnAmt & "," & RateString & "," & L2onAMT & "," & InvLabelMin & "," & L1onAMT & "," & CGST_Amt & "," & L3onAMT & "," & CESS_Amt & "," & L4onAMT & " from (((((" & _
                " (Select * from Purchase WHERE purchase.sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) as Purchase left join Purrev_TaxAc on Purchase.sno=Purrev_TaxAc.invno) left JOIN purrevchargedetail ON (Purrev_TAXaC.INVNO=purrevchargedetail.sNO AND Purrev_TAXaC.PNO1=purrevchargedetail.PNO1 AND Purrev_TAXaC.BATCHNO=purrevchargedetail.BATCHNO and iif(Purrev_taxac.prodpos is null,0,Purrev_taxac.prodpos)=iif(purrevchargedetail.productpos is null,0,purrevchargedetail.productpos))) " & _
                " left join product on purrevchargedetail.pno1=product.pno1)left JOIN party on Purchase.pcode=party.pcode ) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN UNIT ON product.unit=unit.unitno where purchase.ReverseChargeBasis=1   AND purrevchargedetail.quantity > 0 " & _
                " group by product.ITC , purchase.AutoInc,purchase.INVMODE, purchase.sno, purchase.sdate, purchase.invno, purchase.invdate, party.pcode , party.pname,party.bstno, party.STATECODE, statemaster.StateName,party.partytype,party.pancardno,party.Aadhaarno,unit.unitname, Purchase.ReverseChargeBasisAmount, product.pno1,  product.pname , product.ProdPack , product.producttype,product.gstProdCategory, purrevchargedetail.batchno, purrevchargedetail.quantity ,purrevchargedetail.freequantity, " & _
                " purrevchargedetail.taxplan, purrevchargedetail.taxamt, purchase.orderno,  purrevchargedetail.discountper, purrevchargedetail.purchaserate , purrevchargedetail.mrp, purchasedetail.scheme ) as mrsql3 " & _
                " left join (select taxname,first(LessPerOnAmt) as lponamt, sum(txpercnt) as taxwprcnt from ( " & _
                " select distinct  taxplan.taxname,taxplan.LessPerOnAmt,taxplan.orderby,iif((taxplanstructure.GSTTYPE=0 or taxplanstructure.GSTTYPE=1 or taxplanstructure.GSTTYPE=2),taxplan.percent,0) as txpercnt  ,party.pname as tx, " & _
                " taxplanstructure.GSTTYPE from ( " & _
                " taxplan inner join party on taxplan.account=party.pcode) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby) " & _
                " group by taxname) as mrsql4 on mrsql3.taxper=mrsql4.taxname group by  ITC, no1,  tp, DocType,INVMODE,sno,sdate, invno, invdate,PartyCode, PartyName, bstno,STATECODE, StateName, gross, ProductCode,  ProductName, HSNCode, producttype,[ProductCategory], batchno, taxper,  orderno, orderdate, discountper, rate, orgrate,  status,  scheme,rate1,rate2, mrp,StateType, RetInvno,  RetInvDate,  NetRate,partytaxnature,pancardno,Aadhaarno,[UQC] ORDER BY SDATE,NO1,ProductName,batchno"
        '--------- RCM Query
        '************************************************** REVERE CHARGE BURCHASE ENTRY ON [13NOV2017]  ******************************************************************************

        '---- REVERE STOCK
        XX4 = ""
        ' This voucher text reads vouchers in the range with voucherstate 2 and ReverseChargeBasis
        ' 1. It takes the party from Dr rows of voucherdetail and the product from ProductServe. A
        ' Null gstProdCategory fails IN (0,1), so such lines drop out even though the select would
        ' show Null as category 1. UQC is always '', and a voucher with Dr rows for different
        ' parties yields separate groups per party.
        XX4 = "Select " & _
                " ITC, no1, " & _
                " tp,1 AS [Operator],2 AS [IsReverseChargeBasis], DocType as [DocumentType],INVMODE,SNO,SDATE, invno, invdate,PartyCode as [PartyCode_Ref], PartyName as [PartyName_Ref], bstno,bstno as GSTIN,STATECODE, StateName, gross, ProductCode, " & _
                " ProductName, HSNCode, " & _
                " producttype,[ProductCategory],IIF([ProductCategory]=1,'GST',IIF([ProductCategory]=2,'NIL RATED',IIF([ProductCategory]=3,'EXEMPTED',IIF([ProductCategory]=4,'NONE GST','GST')))) AS [ProductCategoryName], batchno, taxper as [TaxPlan], " & _
                " orderno, orderdate, discountper, rate, orgrate, " & _
                " status, " & _
                " scheme,rate1,rate2, mrp,StateType, RetInvno as [InvoiceNo_Ref], " & _
                " RetInvDate as [InvoiceDate_Ref], " & _
                "  NetRate, partytaxnature,pancardno,Aadhaarno,'' as [UQC], " & _
                " sum(QTY) as quantity, " & _
                " sum(FRQTY) as freequantity," & _
                " sum(repqty) As [RPLQuantity],sum(tax) As  STAX,sum(discountrs) As  DISRS, sum(DisForNet) As disfrnet, " & _
                " sum(netamt) As NetAmount,iif(val(" & QTYS1 & ")>0,'" & XX1 & "','') as [IntegratedTaxStructureName],0 as [IntegratedTaxAccount],'' as [IntegratedTaxAccountName],0 as [IntegratedTaxPercent],val(" & QTYS1 & ") as [IntegratedTaxOnAmount], val(" & L2IGstamount & ") as [IntegratedTaxAmount],iif(val(" & QTYS2 & ")>0,'" & YY & "','') as [CentralTaxStructureName],0 as [CentralTaxAccount],'' as [CentralTaxAccountName],0 as [CentralTaxPercent],val(" & QTYS2 & ") as [CentralTaxOnAmount], val(" & L3CGstamount & ") as [CentralTaxAmount],iif(val(" & QTYS3 & ")>0,'" & XX & "','') as [StateTaxStructureName],0 as [StateTaxAccount],'' as [StateTaxAccountName],0 as [StateTaxPercent],val(" & QTYS3 & ") as [StateTaxOnAmount], val(" & L1Sgstamount & ") as [StateTaxAmount],iif(val(" & QTYS4 & ")>0,'" & XX2 & "','') as [CessTaxStructureName],0 as [CessTaxAccount],'' as [CessTaxAccountName],0 as [CessTaxPercent],val(" & QTYS4 & ") as [CessTaxOnAmount], val(" & L4CESSamount & ") as [CessTaxAmount] from( " & _
                " SELECT distinct iif(productServe.ITC is null or len(productServe.ITC)<=0,0,productServe.ITC) AS ITC, voucher.CSNO as no1, 1 as tp, 'PURREVERCE' AS DocType,'' as INVMODE, '' as sno, NULL as sdate, voucher.mno as invno, voucher.mdate as invdate, voucherdetail.pcode as PartyCode, party.pname as PartyName, " & _
                " party.bstno, party.STATECODE, StateMaster.StateName, voucher.TotalAmt as gross, ProductServe.itemno as ProductCode,  ProductServe.itemname As ProductName, ProductServe.ProdPack As HSNCode, '' as producttype,IIF(ProductServe.gstProdCategory IS NULL,1,ProductServe.gstProdCategory) AS [ProductCategory], " & _
                " voucherrevchargedetail.batchno,voucherrevchargedetail.productpos,  voucherrevchargedetail.quantity as qty, voucherrevchargedetail.freequantity as frqty, 0 As repqty, voucherrevchargedetail.taxplan as taxper, voucherrevchargedetail.taxamt as tax, '' as orderno, null As orderdate, voucherrevchargedetail.discountper, " & _
                " 0 As discountrs, 0 As DisForNet, voucherrevchargedetail.purchaserate as  rate, 0 as orgrate, '' as status, '' as scheme,0 as rate1,0 as rate2,  voucherrevchargedetail.mrp, 0 As StateType,  '' as RetInvno, Null as RetInvDate,  " & _
                " 0 As netrate,voucher.ReverseChargeBasisAmount as netamt,party.partytype as partytaxnature,party.pancardno,party.Aadhaarno," & L1agOnAmt & "," & RateString & "," & L2onAMT & "," & InvLabelMin & "," & L1onAMT & "," & CGST_Amt & "," & L3onAMT & "," & CESS_Amt & "," & L4onAMT & " from (((((( " & _
                " (Select * from VOUCHER WHERE voucher.mdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# ) as VOUCHER left join VOUCHERREV_TaxAc on voucher.mno=VOUCHERREV_TaxAc.INVNO) LEFT JOIN voucherdetail ON voucher.mno = voucherdetail.mno) LEFT JOIN voucherrevchargedetail ON  (VOUCHERREV_TaxAc.INVNO=voucherrevchargedetail.SNO AND VOUCHERREV_TaxAc.PNO1=voucherrevchargedetail.PNO1 AND VOUCHERREV_TaxAc.BATCHNO=voucherrevchargedetail.BATCHNO and iif(VOUCHERREV_TaxAc.prodpos is null,0,VOUCHERREV_TaxAc.prodpos)=iif(voucherrevchargedetail.productpos is null,0,voucherrevchargedetail.productpos))) " & _
                " LEFT JOIN ProductServe ON voucherrevchargedetail.pno1 = ProductServe.Itemno) LEFT JOIN party ON voucherdetail.pcode = party.pcode) LEFT JOIN StateMaster ON party.statecode = StateMaster.StateCode) " & _
                " where ProductServe.gstProdCategory In (0,1) and voucherdetail.acctype='Dr' and voucher.voucherstate=2 and voucher.ReverseChargeBasis=1  AND voucherrevchargedetail.quantity > 0 " & _
                " group by ProductServe.ITC , voucher.CSNO, voucher.mno, voucher.mdate,voucherdetail.pcode , party.pname ,  party.bstno, party.STATECODE, StateMaster.StateName,party.partytype,party.pancardno,party.Aadhaarno, voucher.TotalAmt, voucher.ReverseChargeBasisAmount, ProductServe.itemno,  ProductServe.itemname , ProductServe.ProdPack ,ProductServe.gstProdCategory, voucherrevchargedetail.batchno,voucherrevchargedetail.productpos, voucherrevchargedetail.quantity ,voucherrevchargedetail.freequantity, " & _
                " voucherrevchargedetail.taxplan, voucherrevchargedetail.taxamt,  voucherrevchargedetail.discountper, voucherrevchargedetail.purchaserate , voucherrevchargedetail.mrp )as mrsql3 " & _
                " left join (select taxname,first(LessPerOnAmt) as lponamt, sum(txpercnt) as taxwprcnt from ( " & _
                " select distinct  taxplan.taxname,taxplan.LessPerOnAmt,taxplan.orderby,iif((taxplanstructure.GSTTYPE=0 or taxplanstructure.GSTTYPE=1 or taxplanstructure.GSTTYPE=2),taxplan.percent,0) as txpercnt  ,party.pname as tx, " & _
                " taxplanstructure.GSTTYPE from ( " & _
                " taxplan inner join party on taxplan.account=party.pcode) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby) " & _
                " group by taxname) as mrsql4 on mrsql3.taxper=mrsql4.taxname group by  ITC, no1,  tp, DocType,INVMODE,sno,sdate, invno, invdate,PartyCode, PartyName, bstno,STATECODE, StateName, gross, ProductCode,  ProductName, HSNCode, producttype,[ProductCategory], batchno, taxper,  orderno, orderdate, discountper, rate, orgrate,  status,  scheme,rate1,rate2, mrp,StateType, RetInvno,  RetInvDate,  NetRate,partytaxnature,pancardno,Aadhaarno ORDER BY SDATE,NO1,ProductName,batchno"

        '------------- RECHARGE JOURNAL ENTRY
        YY3 = ""
        ' This journal text follows the voucher pattern with MJOURNAL in the range, the party from
        ' Dr rows of Mjournaldetail and the lines from mjournalrevchargedetail. gross and netamt
        ' both come from MJOURNAL.ReverseChargeBasisAmount.
        YY3 = "Select " & _
                " ITC, no1, " & _
                " tp,1 AS [Operator],2 AS [IsReverseChargeBasis], DocType as [DocumentType],INVMODE,SNO,SDATE, invno, invdate,PartyCode as [PartyCode_Ref], PartyName as [PartyName_Ref], bstno,bstno as GSTIN,STATECODE, StateName, gross, ProductCode, " & _
                " ProductName, HSNCode, " & _
                " producttype,[ProductCategory],IIF([ProductCategory]=1,'GST',IIF([ProductCategory]=2,'NIL RATED',IIF([ProductCategory]=3,'EXEMPTED',IIF([ProductCategory]=4,'NONE GST','GST')))) AS [ProductCategoryName], batchno, taxper as [TaxPlan], " & _
                " orderno, orderdate, discountper, rate, orgrate, " & _
                " status, " & _
                " scheme,rate1,rate2, mrp,StateType, RetInvno as [InvoiceNo_Ref], " & _
                " RetInvDate as [InvoiceDate_Ref], " & _
                "  NetRate, partytaxnature,pancardno,Aadhaarno,''  as [UQC], " & _
                " sum(QTY) as quantity, " & _
                " sum(FRQTY) as freequantity," & _
                " sum(repqty) As [RPLQuantity],sum(tax) As  STAX,sum(discountrs) As  DISRS, sum(DisForNet) As disfrnet, " & _
                " sum(netamt) As NetAmount,iif(val(" & QTYS1 & ")>0,'" & XX1 & "','') as [IntegratedTaxStructureName],0 as [IntegratedTaxAccount],'' as [IntegratedTaxAccountName],0 as [IntegratedTaxPercent],val(" & QTYS1 & ") as [IntegratedTaxOnAmount], val(" & L2IGstamount & ") as [IntegratedTaxAmount],iif(val(" & QTYS2 & ")>0,'" & YY & "','') as [CentralTaxStructureName],0 as [CentralTaxAccount],'' as [CentralTaxAccountName],0 as [CentralTaxPercent],val(" & QTYS2 & ") as [CentralTaxOnAmount], val(" & L3CGstamount & ") as [CentralTaxAmount],iif(val(" & QTYS3 & ")>0,'" & XX & "','') as [StateTaxStructureName],0 as [StateTaxAccount],'' as [StateTaxAccountName],0 as [StateTaxPercent],val(" & QTYS3 & ") as [StateTaxOnAmount], val(" & L1Sgstamount & ") as [StateTaxAmount],iif(val(" & QTYS4 & ")>0,'" & XX2 & "','') as [CessTaxStructureName],0 as [CessTaxAccount],'' as [CessTaxAccountName],0 as [CessTaxPercent],val(" & QTYS4 & ") as [CessTaxOnAmount], val(" & L4CESSamount & ") as [CessTaxAmount] from( " & _
                " SELECT distinct iif(productServe.ITC is null or len(productServe.ITC)<=0,0,productServe.ITC) AS ITC, MJOURNAL.AutoInc as no1, 1 as tp, 'PURREVERCE' AS DocType,'' as INVMODE, '' as sno, NULL as sdate, MJOURNAL.mno as invno, MJOURNAL.mdate as invdate, party.pcode as PartyCode, party.pname as PartyName, " & _
                " party.bstno, party.STATECODE, statemaster.StateName, MJOURNAL.ReverseChargeBasisAmount as gross, ProductServe.itemno as ProductCode,  ProductServe.itemname As ProductName, ProductServe.ProdPack As HSNCode, '' as producttype,IIF(ProductServe.gstProdCategory IS NULL,1,ProductServe.gstProdCategory) AS [ProductCategory], " & _
                " mjournalrevchargedetail.batchno,mjournalrevchargedetail.productpos,  mjournalrevchargedetail.quantity as qty, mjournalrevchargedetail.freequantity as frqty, 0 As repqty, mjournalrevchargedetail.taxplan as taxper, mjournalrevchargedetail.taxamt as tax, '' as orderno, null As orderdate, mjournalrevchargedetail.discountper, " & _
                " 0 As discountrs, 0 As DisForNet, mjournalrevchargedetail.purchaserate as  rate, 0 as orgrate, '' as status, '' as scheme,0 as rate1,0 as rate2,  mjournalrevchargedetail.mrp, 0 As StateType,  '' as RetInvno, Null as RetInvDate,  " & _
                " 0 As netrate,MJOURNAL.ReverseChargeBasisAmount as netamt,party.partytype as partytaxnature,party.pancardno,party.Aadhaarno," & L1agOnAmt & "," & RateString & "," & L2onAMT & "," & InvLabelMin & "," & L1onAMT & "," & CGST_Amt & "," & L3onAMT & "," & CESS_Amt & "," & L4onAMT & " from (((((( " & _
                "(Select * from MJOURNAL WHERE MJOURNAL.mdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# ) as MJOURNAL left join MJOURNALREV_TaxAc on MJOURNAL.mno=MJOURNALREV_TaxAc.INVNO ) LEFT JOIN Mjournaldetail ON Mjournal.mno = Mjournaldetail.mno) LEFT JOIN mjournalrevchargedetail ON (MJOURNALREV_TaxAc.INVNO=mjournalrevchargedetail.sNO AND MJOURNALREV_TaxAc.PNO1=mjournalrevchargedetail.PNO1 AND MJOURNALREV_TaxAc.BATCHNO=mjournalrevchargedetail.BATCHNO and iif(MJOURNALREV_TaxAc.prodpos is null,0,MJOURNALREV_TaxAc.prodpos)=iif(mjournalrevchargedetail.productpos is null,0,mjournalrevchargedetail.productpos))) " & _
                " LEFT JOIN ProductServe ON mjournalrevchargedetail.pno1 = ProductServe.Itemno) LEFT JOIN party ON Mjournaldetail.pcode = party.pcode) LEFT JOIN StateMaster ON party.statecode = StateMaster.StateCode) " & _
                " where ProductServe.gstProdCategory In (0,1) and Mjournaldetail.acctype='Dr' and Mjournal.voucherstate=2 and Mjournal.ReverseChargeBasis = 1  AND mjournalrevchargedetail.quantity > 0 " & _
                " group by ProductServe.ITC , MJOURNAL.AutoInc, MJOURNAL.mno, MJOURNAL.mdate, party.pcode , party.pname,party.bstno, party.STATECODE, statemaster.StateName,party.partytype,party.pancardno,party.Aadhaarno, MJOURNAL.ReverseChargeBasisAmount, ProductServe.itemno,  ProductServe.itemname , ProductServe.ProdPack ,ProductServe.gstProdCategory, mjournalrevchargedetail.batchno,mjournalrevchargedetail.productpos, mjournalrevchargedetail.quantity ,mjournalrevchargedetail.freequantity, " & _
                " mjournalrevchargedetail.taxplan, mjournalrevchargedetail.taxamt,  mjournalrevchargedetail.discountper, mjournalrevchargedetail.purchaserate , mjournalrevchargedetail.mrp ) as mrsql3 " & _
                " left join (select taxname,first(LessPerOnAmt) as lponamt, sum(txpercnt) as taxwprcnt from ( " & _
                " select distinct  taxplan.taxname,taxplan.LessPerOnAmt,taxplan.orderby,iif((taxplanstructure.GSTTYPE=0 or taxplanstructure.GSTTYPE=1 or taxplanstructure.GSTTYPE=2),taxplan.percent,0) as txpercnt  ,party.pname as tx, " & _
                " taxplanstructure.GSTTYPE from ( " & _
                " taxplan inner join party on taxplan.account=party.pcode) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby) " & _
                " group by taxname) as mrsql4 on mrsql3.taxper=mrsql4.taxname group by  ITC, no1,  tp, DocType,INVMODE,sno,sdate, invno, invdate,PartyCode, PartyName, bstno,STATECODE, StateName, gross, ProductCode,  ProductName, HSNCode, producttype,[ProductCategory], batchno, taxper,  orderno, orderdate, discountper, rate, orgrate,  status,  scheme,rate1,rate2, mrp,StateType, RetInvno,  RetInvDate,  NetRate,partytaxnature,pancardno,Aadhaarno ORDER BY SDATE,NO1,ProductName,batchno"

        '*************************************************  REVERSE CHARGE SALE RETURN 
        Dim qrySR As String = ""
        Dim qrySR1 As String = ""
        Dim qrySR2 As String = ""


        ' Credit-note parts. Each branch is appended after SaleQry with UNION ALL, so its select
        ' list must keep SaleQry's column count and order. Columns are matched by position, not by
        ' name.
        If lesscrdr = 3 Then

            ' Registered parties only. The WHERE already requires party.bstno <> '', so the iif
            ' always takes its last branch. A Null bstno fails <> '' and is left out.
            qrySR = "Select  ITC, no1, " & _
             " tp,1 AS [Operator],2 AS [IsReverseChargeBasis], DocType as [DocumentType],INVMODE, invno,SERIESNAME, invdate,PartyCode as [PartyCode_Ref], PartyName as [PartyName_Ref], bstno,bstno as GSTIN,STATECODE, StateName, gross2  as [gross], ProductCode, " & _
             " ProductName, HSNCode, " & _
             " producttype,[ProductCategory],IIF([ProductCategory]=1,'GST',IIF([ProductCategory]=2,'NIL RATED',IIF([ProductCategory]=3,'EXEMPTED',IIF([ProductCategory]=4,'NONE GST','GST')))) AS [ProductCategoryName], batchno, taxper as [TaxPlan], " & _
             " orderno, orderdate, discountper, rate, orgrate, " & _
             " status, " & _
             " scheme,rate1,rate2, mrp,StateType, RetInvno as [InvoiceNo_Ref], " & _
             " RetInvDate as [InvoiceDate_Ref], " & _
             "  NetRate, partytaxnature,pancardno,Aadhaarno,unitname as [UQC], " & _
             " sum(QTY) as quantity, " & _
             " sum(FRQTY) as freequantity," & _
             " sum(repqty)  as [RPLQuantity],sum(tax)  as  STAX,sum(discountrs)  as  DISRS, sum(DisForNet)  as disfrnet, " & _
             " sum(netamt)  as NetAmount,iif(val(" & QTYS1 & ")>0,'" & XX1 & "','') as [IntegratedTaxStructureName],0 as [IntegratedTaxAccount],'' as [IntegratedTaxAccountName],0 as [IntegratedTaxPercent],val(" & QTYS1 & ")  as [IntegratedTaxOnAmount], val(" & L2IGstamount & ")  as [IntegratedTaxAmount],iif(val(" & QTYS2 & ")>0,'" & YY & "','') as [CentralTaxStructureName],0 as [CentralTaxAccount],'' as [CentralTaxAccountName],0 as [CentralTaxPercent],val(" & QTYS2 & ")  as [CentralTaxOnAmount], val(" & L3CGstamount & ")  as [CentralTaxAmount],iif(val(" & QTYS3 & ")>0,'" & XX & "','') as [StateTaxStructureName],0 as [StateTaxAccount],'' as [StateTaxAccountName],0 as [StateTaxPercent],val(" & QTYS3 & ")  as [StateTaxOnAmount], val(" & L1Sgstamount & ")  as [StateTaxAmount],iif(val(" & QTYS4 & ")>0,'" & XX2 & "','') as [CessTaxStructureName],0 as [CessTaxAccount],'' as [CessTaxAccountName],0 as [CessTaxPercent],val(" & QTYS4 & ")  as [CessTaxOnAmount], val(" & L4CESSamount & ")  as [CessTaxAmount] from( " & _
            " Select distinct iif(product.ITC is null or len(product.ITC)<=0,0,product.ITC) AS ITC, credit.CSNO as no1,'' AS SERIESNAME, " & _
            " 1 as tp, 'CREDIT' AS DocType,CREDIT.INVMODE, credit.creditno as invno, credit.creditdate as invdate, credit.pcode as PartyCode, party.pname as PartyName, " & _
            " party.bstno, party.STATECODE,  StateMaster.StateName, credit.gross as gross2, product.pno1 as ProductCode,  product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,IIF(product.gstProdCategory IS NULL,1,product.gstProdCategory) AS [ProductCategory], " & _
            " creditdetail.batchno,creditdetail.productpos, creditdetail.quantity as qty,  creditdetail.quantityfree as frqty, creditdetail.qtyrepl as repqty, creditdetail.taxtype as taxper, creditdetail.taxamount as tax,  '' as orderno, Null as orderdate, creditdetail.discountper, " & _
            " 0 as discountrs, 0 as DisForNet, creditdetail.rate1 as rate, creditdetail.orgrate, creditdetail.status, creditdetail.scheme,creditdetail.rate1,creditdetail.rate2, creditdetail.mrp,0 as StateType, creditdetail.RetInvno, creditdetail.RetInvDate,  " & _
            "  0 as NetRate,(((creditdetail.quantity*creditdetail.rate1)-creditdetail.discount)+creditdetail.taxamount) as netamt,iif(party.bstno is null or party.bstno='','B2C','B2B') as partytaxnature,party.pancardno,party.Aadhaarno,unit.unitname," & L1agOnAmt & "," & RateString & "," & L2onAMT & "," & InvLabelMin & "," & L1onAMT & "," & CGST_Amt & "," & L3onAMT & "," & CESS_Amt & "," & L4onAMT & " from ((((((" & _
            " (Select * from Credit WHERE Credit.Creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) as Credit left join Credit_TaxAc On Credit.Creditno=Credit_TaxAc.invno )left join party On Credit.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode) " & _
            " left JOIN CreditDETAIL On (Credit_TAXaC.INVNO=CreditDETAIL.CreditNO And Credit_TAXaC.PNO1=CreditDETAIL.PNO1 And Credit_TAXaC.BATCHNO=CreditDETAIL.BATCHNO And iif(Credit_taxac.prodpos Is null,0,Credit_taxac.prodpos)=iif(Creditdetail.productpos Is null,0,Creditdetail.productpos)))  " & _
            " left join product On Creditdetail.pno1=product.pno1) left join sale on (((ucase(left(creditdetail.retinvno,5))='SALE-' or ucase(left(creditdetail.retinvno,5))='TOUT-') and mid(creditdetail.retinvno,6,len(creditdetail.retinvno))=sale.invno) or creditdetail.retinvno=sale.invno))left join [unit] on product.unit=[unit].unitno where party.bstno <> ''  and iif((party.bstno IS NULL OR  party.bstno = '') and Party.STATECODE <> '" & dtCompany.Rows(0)("STATECODE") & "',sale.gross >" & defiined_grossamt & ",party.bstno <> '') AND Creditdetail.quantity>0 " & _
            " group by product.ITC , credit.CSNO,CREDIT.INVMODE, credit.creditno , credit.creditdate , credit.pcode , party.pname ,party.bstno, party.STATECODE,  StateMaster.StateName, credit.gross,product.pno1 ,  product.pname , product.ProdPack , product.producttype,product.gstProdCategory, " & _
            " creditdetail.batchno,creditdetail.productpos, creditdetail.quantity,  creditdetail.quantityfree , creditdetail.qtyrepl , creditdetail.taxtype , creditdetail.taxamount, creditdetail.discountper,creditdetail.rate1 , creditdetail.orgrate, creditdetail.status, creditdetail.scheme,creditdetail.rate1,creditdetail.rate2, " & _
            " creditdetail.mrp, creditdetail.RetInvno, creditdetail.RetInvDate,creditdetail.discount,party.pancardno,party.Aadhaarno,unit.unitname ) " & _
            " group by  ITC, no1,  tp, DocType,INVMODE, invno,SERIESNAME, invdate,PartyCode, PartyName, bstno,STATECODE, StateName, gross2, ProductCode,  ProductName, HSNCode, producttype,[ProductCategory], batchno, taxper,  orderno, orderdate, discountper, rate, orgrate,  status,  scheme,rate1,rate2, mrp,StateType, RetInvno,  RetInvDate,   NetRate,partytaxnature,pancardno,Aadhaarno,unitname"


            ' Unregistered parties. Those in the company's state are always included. Those in
            ' another state are included only when the linked sale's gross exceeds
            ' defiined_grossamt. Example with the 250000 default: a sale gross of 300000 is kept,
            ' 200000 is dropped, and no matching sale (Null gross) is dropped. A credit note is
            ' tied to a sale when RetInvno equals sale.invno, or when RetInvno less a "SALE-" or
            ' "TOUT-" prefix equals it. netamt is quantity × rate1 − discount + taxamount, for
            ' example 10 × 50 − 20 + 86.40 = 566.40.
            qrySR1 = "Select " & _
                    " ITC, no1, " & _
                    " tp,1 AS [Operator],2 AS [IsReverseChargeBasis], DocType as [DocumentType],INVMODE, invno,SERIESNAME, invdate,PartyCode as [PartyCode_Ref], PartyName as [PartyName_Ref], bstno,bstno as GSTIN,STATECODE, StateName, gross2  as [gross], ProductCode, " & _
                    " ProductName, HSNCode, " & _
                    " producttype,[ProductCategory],IIF([ProductCategory]=1,'GST',IIF([ProductCategory]=2,'NIL RATED',IIF([ProductCategory]=3,'EXEMPTED',IIF([ProductCategory]=4,'NONE GST','GST')))) AS [ProductCategoryName], batchno, taxper as [TaxPlan], " & _
                    " orderno, orderdate, discountper, rate, orgrate, " & _
                    " status, " & _
                    " scheme,rate1,rate2, mrp,StateType, RetInvno as [InvoiceNo_Ref], " & _
                    " RetInvDate as [InvoiceDate_Ref], " & _
                    "  NetRate, partytaxnature,pancardno,Aadhaarno,unitname as [UQC], " & _
                    " sum(QTY) as quantity, " & _
                    " sum(FRQTY) as freequantity," & _
                    " sum(repqty)  as [RPLQuantity],sum(tax)  as  STAX,sum(discountrs)  as  DISRS, sum(DisForNet)  as disfrnet, " & _
                    " sum(netamt)  as NetAmount,iif(val(" & QTYS1 & ")>0,'" & XX1 & "','') as [IntegratedTaxStructureName],0 as [IntegratedTaxAccount],'' as [IntegratedTaxAccountName],0 as [IntegratedTaxPercent],val(" & QTYS1 & ")  as [IntegratedTaxOnAmount], val(" & L2IGstamount & ")  as [IntegratedTaxAmount],iif(val(" & QTYS2 & ")>0,'" & YY & "','') as [CentralTaxStructureName],0 as [CentralTaxAccount],'' as [CentralTaxAccountName],0 as [CentralTaxPercent],val(" & QTYS2 & ")  as [CentralTaxOnAmount], val(" & L3CGstamount & ")  as [CentralTaxAmount],iif(val(" & QTYS3 & ")>0,'" & XX & "','') as [StateTaxStructureName],0 as [StateTaxAccount],'' as [StateTaxAccountName],0 as [StateTaxPercent],val(" & QTYS3 & ")  as [StateTaxOnAmount], val(" & L1Sgstamount & ")  as [StateTaxAmount],iif(val(" & QTYS4 & ")>0,'" & XX2 & "','') as [CessTaxStructureName],0 as [CessTaxAccount],'' as [CessTaxAccountName],0 as [CessTaxPercent],val(" & QTYS4 & ")  as [CessTaxOnAmount], val(" & L4CESSamount & ")  as [CessTaxAmount] from( " & _
                " Select distinct iif(product.ITC is null or len(product.ITC)<=0,0,product.ITC) AS ITC, credit.CSNO as no1,'' AS SERIESNAME, " & _
                " 1 as tp, 'CREDIT' AS DocType,CREDIT.INVMODE, credit.creditno as invno, credit.creditdate as invdate, credit.pcode as PartyCode, party.pname as PartyName, " & _
                " party.bstno, party.STATECODE,  StateMaster.StateName, credit.gross as gross2, product.pno1 as ProductCode,  product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,IIF(product.gstProdCategory IS NULL,1,product.gstProdCategory) AS [ProductCategory], " & _
                " creditdetail.batchno,creditdetail.productpos, creditdetail.quantity as qty,  creditdetail.quantityfree as frqty, creditdetail.qtyrepl as repqty, creditdetail.taxtype as taxper, creditdetail.taxamount as tax,  '' as orderno, Null as orderdate, creditdetail.discountper, " & _
                " 0 as discountrs, 0 as DisForNet, creditdetail.rate1 as rate, creditdetail.orgrate, creditdetail.status, creditdetail.scheme,creditdetail.rate1,creditdetail.rate2, creditdetail.mrp,0 as StateType, creditdetail.RetInvno, creditdetail.RetInvDate,  " & _
                " 0 as NetRate,(((creditdetail.quantity*creditdetail.rate1)-creditdetail.discount)+creditdetail.taxamount) as netamt,iif(party.bstno is null or party.bstno='','B2C','B2B') as partytaxnature,party.pancardno,party.Aadhaarno,unit.unitname," & L1agOnAmt & "," & RateString & "," & L2onAMT & "," & InvLabelMin & "," & L1onAMT & "," & CGST_Amt & "," & L3onAMT & "," & CESS_Amt & "," & L4onAMT & " from ((((((" & _
                 "(Select * from Credit WHERE Credit.Creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) as Credit  left join Credit_TaxAc On Credit.Creditno=Credit_TaxAc.invno )left join party On Credit.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode) " & _
                " left JOIN CreditDETAIL On (Credit_TAXaC.INVNO=CreditDETAIL.CreditNO And Credit_TAXaC.PNO1=CreditDETAIL.PNO1 And Credit_TAXaC.BATCHNO=CreditDETAIL.BATCHNO And iif(Credit_taxac.prodpos Is null,0,Credit_taxac.prodpos)=iif(Creditdetail.productpos Is null,0,Creditdetail.productpos)))  " & _
                " left join product On Creditdetail.pno1=product.pno1) left join sale on (((ucase(left(creditdetail.retinvno,5))='SALE-' or ucase(left(creditdetail.retinvno,5))='TOUT-') and mid(creditdetail.retinvno,6,len(creditdetail.retinvno))=sale.invno) or creditdetail.retinvno=sale.invno))left join [unit] on product.unit=[unit].unitno where iif((party.bstno IS NULL OR  party.bstno = '') and Party.STATECODE <> '" & dtCompany.Rows(0)("STATECODE") & "',sale.gross >" & defiined_grossamt & ",(party.bstno IS NULL OR  party.bstno = ''))   AND Creditdetail.quantity>0 " & _
                " group by product.ITC , credit.CSNO,CREDIT.INVMODE, credit.creditno , credit.creditdate , credit.pcode , party.pname ,party.bstno, party.STATECODE,  StateMaster.StateName, credit.gross,product.pno1 ,  product.pname , product.ProdPack , product.producttype,product.gstProdCategory, " & _
                " creditdetail.batchno,creditdetail.productpos, creditdetail.quantity,  creditdetail.quantityfree , creditdetail.qtyrepl , creditdetail.taxtype , creditdetail.taxamount, creditdetail.discountper,creditdetail.rate1 , creditdetail.orgrate, creditdetail.status, creditdetail.scheme,creditdetail.rate1,creditdetail.rate2, " & _
                " creditdetail.mrp, creditdetail.RetInvno, creditdetail.RetInvDate,creditdetail.discount,party.pancardno,party.Aadhaarno,unit.unitname )  " & _
                " group by  ITC, no1,  tp, DocType,INVMODE, invno,SERIESNAME, invdate,PartyCode, PartyName, bstno,STATECODE, StateName, gross2, ProductCode,  ProductName, HSNCode, producttype,[ProductCategory], batchno, taxper,  orderno, orderdate, discountper, rate, orgrate,  status,  scheme,rate1,rate2, mrp,StateType, RetInvno,  RetInvDate,   NetRate,partytaxnature,pancardno,Aadhaarno,unitname"

            ' No credit branch negates its amounts. Credit rows carry quantity, tax and netamt
            ' with the sign stored in the credit tables, and only DocumentType 'CREDIT' sets them
            ' apart from sales in the result.
            MainQry = ""
            ' qrySR needs a GSTIN and qrySR1 needs none, so the two sets never overlap and UNION
            ' ALL adds no line twice.
            MainQry = " UNION ALL " & vbCrLf & qrySR & vbCrLf & " UNION ALL " & vbCrLf & qrySR1

        Else
            ' lesscrdr 1 uses the same registered-party query as qrySR. Keep the texts in step.
            If lesscrdr = 1 Then

                ' In every credit part StateType is always 0, rate is creditdetail.rate1,
                ' discountrs and DisForNet are 0, SERIESNAME and orderno are '' and orderdate is
                ' Null. invno and invdate come from creditno and creditdate, and gross comes from
                ' credit.gross through the gross2 alias.
                qrySR1 = "Select " & _
                      " ITC, no1, " & _
                      " tp,1 AS [Operator],2 AS [IsReverseChargeBasis], DocType as [DocumentType],INVMODE, invno,SERIESNAME, invdate,PartyCode as [PartyCode_Ref], PartyName as [PartyName_Ref], bstno,bstno as GSTIN,STATECODE, StateName, gross2  as [gross], ProductCode, " & _
                       " ProductName, HSNCode, " & _
                       " producttype,[ProductCategory],IIF([ProductCategory]=1,'GST',IIF([ProductCategory]=2,'NIL RATED',IIF([ProductCategory]=3,'EXEMPTED',IIF([ProductCategory]=4,'NONE GST','GST')))) AS [ProductCategoryName], batchno, taxper as [TaxPlan], " & _
                       " orderno, orderdate, discountper, rate, orgrate, " & _
                       " status, " & _
                       " scheme,rate1,rate2, mrp,StateType, RetInvno as [InvoiceNo_Ref], " & _
                       " RetInvDate as [InvoiceDate_Ref], " & _
                       "  NetRate, partytaxnature,pancardno,Aadhaarno,unitname as [UQC], " & _
                       " sum(QTY) as quantity, " & _
                       " sum(FRQTY) as freequantity," & _
                       " sum(repqty)  as [RPLQuantity],sum(tax)  as  STAX,sum(discountrs)  as  DISRS, sum(DisForNet)  as disfrnet, " & _
                       " sum(netamt)  as NetAmount,iif(val(" & QTYS1 & ")>0,'" & XX1 & "','') as [IntegratedTaxStructureName],0 as [IntegratedTaxAccount],'' as [IntegratedTaxAccountName],0 as [IntegratedTaxPercent],val(" & QTYS1 & ")  as [IntegratedTaxOnAmount], val(" & L2IGstamount & ")  as [IntegratedTaxAmount],iif(val(" & QTYS2 & ")>0,'" & YY & "','') as [CentralTaxStructureName],0 as [CentralTaxAccount],'' as [CentralTaxAccountName],0 as [CentralTaxPercent],val(" & QTYS2 & ")  as [CentralTaxOnAmount], val(" & L3CGstamount & ")  as [CentralTaxAmount],iif(val(" & QTYS3 & ")>0,'" & XX & "','') as [StateTaxStructureName],0 as [StateTaxAccount],'' as [StateTaxAccountName],0 as [StateTaxPercent],val(" & QTYS3 & ")  as [StateTaxOnAmount], val(" & L1Sgstamount & ")  as [StateTaxAmount],iif(val(" & QTYS4 & ")>0,'" & XX2 & "','') as [CessTaxStructureName],0 as [CessTaxAccount],'' as [CessTaxAccountName],0 as [CessTaxPercent],val(" & QTYS4 & ")  as [CessTaxOnAmount], val(" & L4CESSamount & ")  as [CessTaxAmount] from( " & _
                    " Select distinct iif(product.ITC is null or len(product.ITC)<=0,0,product.ITC) AS ITC, credit.CSNO as no1,'' AS SERIESNAME, " & _
                    " 1 as tp, 'CREDIT' AS DocType,CREDIT.INVMODE, credit.creditno as invno, credit.creditdate as invdate, credit.pcode as PartyCode, party.pname as PartyName, " & _
                    " party.bstno, party.STATECODE,  StateMaster.StateName, credit.gross as gross2, product.pno1 as ProductCode,  product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,IIF(product.gstProdCategory IS NULL,1,product.gstProdCategory) AS [ProductCategory], " & _
                    " creditdetail.batchno,creditdetail.productpos, creditdetail.quantity as qty,  creditdetail.quantityfree as frqty, creditdetail.qtyrepl as repqty, creditdetail.taxtype as taxper, creditdetail.taxamount as tax,  '' as orderno, Null as orderdate, creditdetail.discountper, " & _
                    " 0 as discountrs, 0 as DisForNet, creditdetail.rate1 as rate, creditdetail.orgrate, creditdetail.status, creditdetail.scheme,creditdetail.rate1,creditdetail.rate2, creditdetail.mrp,0 as StateType, creditdetail.RetInvno, creditdetail.RetInvDate,  " & _
                    "  0 as NetRate,(((creditdetail.quantity*creditdetail.rate1)-creditdetail.discount)+creditdetail.taxamount) as netamt,iif(party.bstno is null or party.bstno='','B2C','B2B') as partytaxnature,party.pancardno,party.Aadhaarno,unit.unitname," & L1agOnAmt & "," & RateString & "," & L2onAMT & "," & InvLabelMin & "," & L1onAMT & "," & CGST_Amt & "," & L3onAMT & "," & CESS_Amt & "," & L4onAMT & " from ((((((" & _
                    " (Select * from Credit WHERE Credit.Creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# ) as Credit left join Credit_TaxAc On Credit.Creditno=Credit_TaxAc.invno )left join party On Credit.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode) " & _
                    " left JOIN CreditDETAIL On (Credit_TAXaC.INVNO=CreditDETAIL.CreditNO And Credit_TAXaC.PNO1=CreditDETAIL.PNO1 And Credit_TAXaC.BATCHNO=CreditDETAIL.BATCHNO And iif(Credit_taxac.prodpos Is null,0,Credit_taxac.prodpos)=iif(Creditdetail.productpos Is null,0,Creditdetail.productpos)))  " & _
                    " left join product On Creditdetail.pno1=product.pno1) left join sale on (((ucase(left(creditdetail.retinvno,5))='SALE-' or ucase(left(creditdetail.retinvno,5))='TOUT-') and mid(creditdetail.retinvno,6,len(creditdetail.retinvno))=sale.invno) or creditdetail.retinvno=sale.invno))left join [unit] on product.unit=[unit].unitno where party.bstno <> ''  and iif((party.bstno IS NULL OR  party.bstno = '') and Party.STATECODE <> '" & dtCompany.Rows(0)("STATECODE") & "',sale.gross >" & defiined_grossamt & ",party.bstno <> '') AND Creditdetail.quantity>0 " & _
                    " group by product.ITC , credit.CSNO,CREDIT.INVMODE, credit.creditno , credit.creditdate , credit.pcode , party.pname ,party.bstno, party.STATECODE,  StateMaster.StateName, credit.gross,product.pno1 ,  product.pname , product.ProdPack , product.producttype,product.gstProdCategory, " & _
                    " creditdetail.batchno,creditdetail.productpos, creditdetail.quantity,  creditdetail.quantityfree , creditdetail.qtyrepl , creditdetail.taxtype , creditdetail.taxamount, creditdetail.discountper,creditdetail.rate1 , creditdetail.orgrate, creditdetail.status, creditdetail.scheme,creditdetail.rate1,creditdetail.rate2, " & _
                    " creditdetail.mrp, creditdetail.RetInvno, creditdetail.RetInvDate,creditdetail.discount,party.pancardno,party.Aadhaarno,unit.unitname ) " & _
                    " group by  ITC, no1,  tp, DocType,INVMODE, invno,SERIESNAME, invdate,PartyCode, PartyName, bstno,STATECODE, StateName, gross2, ProductCode,  ProductName, HSNCode, producttype,[ProductCategory], batchno, taxper,  orderno, orderdate, discountper, rate, orgrate,  status,  scheme,rate1,rate2, mrp,StateType, RetInvno,  RetInvDate,   NetRate,partytaxnature,pancardno,Aadhaarno,unitname"


                MainQry = ""
                ' Here qrySR1 holds the registered-party text. In the lesscrdr 3 branch the same
                ' variable holds the unregistered one.
                MainQry = " UNION ALL " & qrySR1

            Else
                ' lesscrdr 2 uses the same unregistered-party query as qrySR1, including the gross
                ' limit for other states.
                If lesscrdr = 2 Then

                    ' Unlike the sales StateType, these credit parts compare Party.STATECODE with
                    ' the company code as quoted text, so "027" and "27" count as different states
                    ' here. ucase makes the prefix test case-insensitive, so "sale-1023" and
                    ' "SALE-1023" both match invno "1023".
                    qrySR2 = "Select " & _
                               " ITC, no1, " & _
                               " tp,1 AS [Operator],2 AS [IsReverseChargeBasis], DocType as [DocumentType],INVMODE, invno,SERIESNAME, invdate,PartyCode as [PartyCode_Ref], PartyName as [PartyName_Ref], bstno,bstno as GSTIN,STATECODE, StateName, gross2  as [gross], ProductCode, " & _
                               " ProductName, HSNCode, " & _
                               " producttype,[ProductCategory],IIF([ProductCategory]=1,'GST',IIF([ProductCategory]=2,'NIL RATED',IIF([ProductCategory]=3,'EXEMPTED',IIF([ProductCategory]=4,'NONE GST','GST')))) AS [ProductCategoryName], batchno, taxper as [TaxPlan], " & _
                               " orderno, orderdate, discountper, rate, orgrate, " & _
                               " status, " & _
                               " scheme,rate1,rate2, mrp,StateType, RetInvno as [InvoiceNo_Ref], " & _
                               " RetInvDate as [InvoiceDate_Ref], " & _
                               "  NetRate, partytaxnature,pancardno,Aadhaarno,unitname as [UQC], " & _
                               " sum(QTY) as quantity, " & _
                               " sum(FRQTY) as freequantity," & _
                               " sum(repqty)  as [RPLQuantity],sum(tax)  as  STAX,sum(discountrs)  as  DISRS, sum(DisForNet)  as disfrnet, " & _
                               " sum(netamt)  as NetAmount,iif(val(" & QTYS1 & ")>0,'" & XX1 & "','') as [IntegratedTaxStructureName],0 as [IntegratedTaxAccount],'' as [IntegratedTaxAccountName],0 as [IntegratedTaxPercent],val(" & QTYS1 & ")  as [IntegratedTaxOnAmount], val(" & L2IGstamount & ")  as [IntegratedTaxAmount],iif(val(" & QTYS2 & ")>0,'" & YY & "','') as [CentralTaxStructureName],0 as [CentralTaxAccount],'' as [CentralTaxAccountName],0 as [CentralTaxPercent],val(" & QTYS2 & ")  as [CentralTaxOnAmount], val(" & L3CGstamount & ")  as [CentralTaxAmount],iif(val(" & QTYS3 & ")>0,'" & XX & "','') as [StateTaxStructureName],0 as [StateTaxAccount],'' as [StateTaxAccountName],0 as [StateTaxPercent],val(" & QTYS3 & ")  as [StateTaxOnAmount], val(" & L1Sgstamount & ")  as [StateTaxAmount],iif(val(" & QTYS4 & ")>0,'" & XX2 & "','') as [CessTaxStructureName],0 as [CessTaxAccount],'' as [CessTaxAccountName],0 as [CessTaxPercent],val(" & QTYS4 & ")  as [CessTaxOnAmount], val(" & L4CESSamount & ")  as [CessTaxAmount] from( " & _
                            " Select distinct iif(product.ITC is null or len(product.ITC)<=0,0,product.ITC) AS ITC, credit.CSNO as no1,'' AS SERIESNAME, " & _
                            " 1 as tp, 'CREDIT' AS DocType,CREDIT.INVMODE, credit.creditno as invno, credit.creditdate as invdate, credit.pcode as PartyCode, party.pname as PartyName, " & _
                            " party.bstno, party.STATECODE,  StateMaster.StateName, credit.gross as gross2, product.pno1 as ProductCode,  product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,IIF(product.gstProdCategory IS NULL,1,product.gstProdCategory) AS [ProductCategory], " & _
                            " creditdetail.batchno,creditdetail.productpos, creditdetail.quantity as qty,  creditdetail.quantityfree as frqty, creditdetail.qtyrepl as repqty, creditdetail.taxtype as taxper, creditdetail.taxamount as tax,  '' as orderno, Null as orderdate, creditdetail.discountper, " & _
                            " 0 as discountrs, 0 as DisForNet, creditdetail.rate1 as rate, creditdetail.orgrate, creditdetail.status, creditdetail.scheme,creditdetail.rate1,creditdetail.rate2, creditdetail.mrp,0 as StateType, creditdetail.RetInvno, creditdetail.RetInvDate,  " & _
                            " 0 as NetRate,(((creditdetail.quantity*creditdetail.rate1)-creditdetail.discount)+creditdetail.taxamount) as netamt,iif(party.bstno is null or party.bstno='','B2C','B2B') as partytaxnature,party.pancardno,party.Aadhaarno,unit.unitname," & L1agOnAmt & "," & RateString & "," & L2onAMT & "," & InvLabelMin & "," & L1onAMT & "," & CGST_Amt & "," & L3onAMT & "," & CESS_Amt & "," & L4onAMT & " from ((((((" & _
                            "(Select * from Credit WHERE Credit.Creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# ) as Credit left join Credit_TaxAc On Credit.Creditno=Credit_TaxAc.invno )left join party On Credit.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode) " & _
                            " left JOIN CreditDETAIL On (Credit_TAXaC.INVNO=CreditDETAIL.CreditNO And Credit_TAXaC.PNO1=CreditDETAIL.PNO1 And Credit_TAXaC.BATCHNO=CreditDETAIL.BATCHNO And iif(Credit_taxac.prodpos Is null,0,Credit_taxac.prodpos)=iif(Creditdetail.productpos Is null,0,Creditdetail.productpos)))  " & _
                        " left join product On Creditdetail.pno1=product.pno1) left join sale on (((ucase(left(creditdetail.retinvno,5))='SALE-' or ucase(left(creditdetail.retinvno,5))='TOUT-') and mid(creditdetail.retinvno,6,len(creditdetail.retinvno))=sale.invno) or creditdetail.retinvno=sale.invno))left join [unit] on product.unit=[unit].unitno where iif((party.bstno IS NULL OR  party.bstno = '') and Party.STATECODE <> '" & dtCompany.Rows(0)("STATECODE") & "',sale.gross >" & defiined_grossamt & ",(party.bstno IS NULL OR  party.bstno = ''))  AND Creditdetail.quantity>0 " & _
                        " group by product.ITC , credit.CSNO,CREDIT.INVMODE, credit.creditno , credit.creditdate , credit.pcode , party.pname ,party.bstno, party.STATECODE,  StateMaster.StateName, credit.gross,product.pno1 ,  product.pname , product.ProdPack , product.producttype,product.gstProdCategory, " & _
                        " creditdetail.batchno,creditdetail.productpos, creditdetail.quantity,  creditdetail.quantityfree , creditdetail.qtyrepl , creditdetail.taxtype , creditdetail.taxamount, creditdetail.discountper,creditdetail.rate1 , creditdetail.orgrate, creditdetail.status, creditdetail.scheme,creditdetail.rate1,creditdetail.rate2, " & _
                        " creditdetail.mrp, creditdetail.RetInvno, creditdetail.RetInvDate,creditdetail.discount,party.pancardno,party.Aadhaarno,unit.unitname )  " & _
                        " group by  ITC, no1,  tp, DocType,INVMODE, invno,SERIESNAME, invdate,PartyCode, PartyName, bstno,STATECODE, StateName, gross2, ProductCode,  ProductName, HSNCode, producttype,[ProductCategory], batchno, taxper,  orderno, orderdate, discountper, rate, orgrate,  status,  scheme,rate1,rate2, mrp,StateType, RetInvno,  RetInvDate,   NetRate,partytaxnature,pancardno,Aadhaarno,unitname"

                    ' MainQry begins with " UNION ALL " so it can follow SaleQry directly. With
                    ' lesscrdr outside 1 to 3 it stays "" and only sales remain.
                    MainQry = " UNION ALL " & qrySR2
                End If
            End If
        End If

        ' TP is compared exactly as given. Every query text above is built on each call whatever
        ' its value, and only the chosen one reaches pmsFillTable.
        If TP = "ALL" Then
            ' The ORDER BY after the last branch sorts the whole union using SaleQry's column
            ' names. Every branch sets tp to 1, so the order is in effect invdate, then no1.
            QryString = SaleQry & MainQry & " order by tp,invdate,no1"
        Else
            If TP = "INVOICES" Then
                ' "INVOICES" ignores lesscrdr; any credit-note text built above is not used.
                QryString = SaleQry & _
                              "  order by invdate,no1"
            Else
                If TP = "DEBITCREDIT" Then
                    QryString = YY1 & _
                    "  order by creditdate,CSNO"
                Else
                    ' For "RTI" the method returns before the fill, so dtMain keeps whatever it
                    ' held before the call. For a TP not named in these tests, QryString stays ""
                    ' and is passed to pmsFillTable as it stands.
                    If TP = "RTI" Then
                        Exit Sub
                        QryString = XX3 & _
                        "  order by invdate,autoinc"
                    End If
                End If
            End If
        End If
        ' dtMain is replaced on each call, not appended to.
        dtMain = pmsFillTable(QryString, asCon)
        ' The name is applied after the fill, to whatever table pmsFillTable returned on this
        ' call.
        dtMain.TableName = "SaleTable"

    End Sub





End Class
