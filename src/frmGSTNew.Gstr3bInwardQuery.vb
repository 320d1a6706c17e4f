' Builds one Access SQL statement for the purchase side of the summary return and loads its result
' into the form's dtMain table. The type 20 tax accounts are read first, and each becomes a pair
' of SUM terms. These terms are grouped by gsttype into central, state, integrated and cess
' expressions, plus a taxable total. Those expressions, the date range and the chosen date column
' are spliced into several SELECT texts that share one column layout. TP and lesscrdr decide which
' texts are joined with UNION ALL and passed to pmsFillTable, after which each UQC cell is
' rewritten through findstr.
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Drawing.Printing
Imports System.Text.RegularExpressions
Imports System.Data.OleDb
Imports System.Security.Cryptography
Imports System.Net.Mail
Imports System.Windows.Forms.DataVisualization.Charting
Imports brimeRa.frmDataMaint

Partial Public Class frmGSTNew
    Inherits Form

    ''' <summary>
    ''' Builds the purchase-side rows for the summary return over FromDate to ToDate and fills
    ''' dtMain with them. The tax columns are not fixed: they are generated at run time from the
    ''' type 20 tax accounts, so adding such an account adds a term to every query. TP selects which
    ''' document sets are returned, oninvdt selects the date column used for purchases, and lesscrdr
    ''' selects which debit notes are appended.
    ''' </summary>
    Private Sub MR_PrepairqueryForGSTR3BIn(ByRef dtMainn As DataTable, ByVal TP As String, ByVal FromDate As Date, ByVal ToDate As Date, ByVal asCon As OleDbConnection, Optional ByVal oninvdt As Boolean = False, Optional ByVal lesscrdr As Integer = 0)
        ' With On Error Resume Next every failing statement, including a failing query, is
        ' skipped. The method carries on with whatever the variables already held, and no error
        ' reaches the caller.
        On Error Resume Next

        ' These tables are reloaded on every call into form-level fields, so anything else reading
        ' them sees the rows of this connection as of this call.
        dtTaxPlan = pmsFillTable("Select * from taxplan", asCon)
        ' Each reload is a plain assignment under On Error Resume Next. If pmsFillTable raises an
        ' error, the assignment is skipped and the field keeps the table it held before this call,
        ' so a failed reload is not visible to the code that reads the field later.
        dtTaxStructure = pmsFillTable("select * from taxplanstructure", asCon)

        ' dtParty gets the whole Party table. The tax accounts this method works with are rows of
        ' that same table, picked out later by accounttype 20 in the account list query, which
        ' reads Party from the database again rather than from this field.
        dtParty = pmsFillTable("select * from Party", asCon)

        ' All four reloads run before any parameter is inspected, so every call refreshes them.
        ' This includes a call whose TP matches none of the recognised values and so leaves sql
        ' empty.
        dtCompany = pmsFillTable("select * from Company", asCon)

        ' strSQL is reused for each helper query in turn: the parameter lookup, the account list
        ' and the structure list. CGST, SGST, IGST and CESS hold a bracketed alias such as [CGST].
        ' That alias names the inner tax-amount column and is repeated inside the outer SUM, so
        ' both places always use the same text.
        Dim strSQL, CGST, SGST, IGST, CESS As Object
        ' The *ACNM values are bare structure names. They are pasted between single quotes into
        ' the outer SELECT, where the iif shows them only when the matching taxable sum for the
        ' output group is above zero.
        Dim CGSTACNM, SGSTACNM, IGSTACNM, CESSACNM As Object
        Dim gstIGSTACOUNT, isSGSTAcnm, gstCGSTACOUNT, gstSGSTACOUNT, gstCESSACOUNT, isIGSTAcnm, isCGSTAcnm, isCESSAcnm, igstCodes, cgstCodes, cessCodes, LoadingList As Object
        ' dt holds the type 20 account list until the structure pass overwrites it. ignoredrecord
        ' receives the DataRow arrays from dt.Select and is read only for its Length. i indexes dt
        ' in both loops and is reset to 0 before the second one.
        Dim iteration, loopcounter, dt, ignoredrecord, i, pname, pcode As Object
        ' These are declared As Object, so they are late bound: & and = are resolved at run time.
        ' An unassigned one holds Nothing, which the "" checks below treat as empty.
        Dim SGSTAmt, SGSTOnAmt, CGSTAmt, CGSTOnAmt, IGSTAmt, IGSTOnAmt, CESSAmt, CESSOnAmt, aa, TotalOnAmt, TotalAmt As Object
        ' Each *Sum variable holds outer-query text. It is SUM over the inner alias when at least
        ' one account of that gsttype produced a term, or the bare literal '0.00' otherwise, and
        ' the val() around it in the outer SELECT accepts either form.
        Dim CGSTOnAmtSum, CGSTAmtSum, SGSTOnAmtSum, SGSTAmtSum, IGSTOnAmtSum, IGSTAmtSum, CESSOnAmtSum, CESSAmtSum As Object
        Dim TotalOnAmtSum, strVoucher, unionSQL, strJournal As Object

        ' sql is the only text passed to pmsFillTable for dtMain. Because it starts as "", a TP
        ' matching none of the branches sends an empty string.
        Dim sql As String = ""
        ' strSQL1 ends up holding the ordinary purchase text. The ALL, INVOICES and INVOICES+DEBIT
        ' values of TP all start their statement with it.
        Dim strSQL1 As String = ""
        Dim strSQL2 As String = ""
        ' strSQL3 and strSQL4 stay empty unless lesscrdr selects the registered or the
        ' unregistered debit-note text. For lesscrdr 3 both are filled.
        Dim strSQL3 As String = ""
        Dim strSQL4 As String = ""
        ' Filled with the reverse-charge purchase text, which is the only text the RTI value of TP
        ' returns.
        Dim strRevPurchase As String = ""
        Dim bstr As String = ""
        ' Filled near the end with the tp 3 reverse-charge voucher text.
        Dim strVoucherRev As String = ""
        ' invdate holds a column name, not a date value. It is pasted straight into the WHERE of
        ' the ordinary and the reverse-charge purchase texts, so it must name a column those FROM
        ' clauses can resolve.
        Dim invdate As String = ""
        Dim retdate As String = ""

        Dim UGrossLimit As Double = 0
        ' The new empty table matters only when the parameter fill fails. The assignment is then
        ' skipped and this table stays, so Rows.Count is 0 and the limit falls back to 250000.
        Dim dtmain1 As New DataTable

        ' The default is assigned before the lookup. Whichever later statement fails and is
        ' skipped, UGrossLimit still ends up with a usable value.
        UGrossLimit = 250000

        ' ucase on the stored key makes the lookup independent of how FieldName1 was cased.
        strSQL = "Select FieldValue1 as ugross from parameter2 where ucase(FieldName1)='GSTUNREGINVOICEVALUE'"
        ' Only the first returned row is read below. If parameter2 holds several rows with this
        ' name, whichever row the provider returns first decides the limit.
        dtmain1 = pmsFillTable(strSQL, asCon)

        ' The configured limit is used only when it parses to a positive number. A missing row,
        ' zero, a negative or a non-numeric value all leave 250000.
        If dtmain1.Rows.Count > 0 Then
            ' Val reads only a leading number and stops at the first character it cannot use.
            ' "300000" gives 300000, while "abc" gives 0 and falls to the default branch.
            If Val(dtmain1.Rows(0).Item("ugross")) > 0 Then
                ' The assignment converts the raw cell, not the Val result. Text that Val accepts
                ' but a Double conversion rejects, such as "300000abc", raises an error here.
                ' Resume Next skips the assignment, and the 250000 set before the lookup stays.
                UGrossLimit = dtmain1.Rows(0).Item("ugross")
                dtmain1.Dispose()
            Else
                UGrossLimit = 250000
            End If
        Else
            UGrossLimit = 250000
        End If

        ' oninvdt chooses whether purchases are filtered on the supplier's invoice date or on the
        ' entry date (sdate). Debit notes always filter on creditdate, whatever this flag says.
        If oninvdt = True Then
            ' Only the ordinary purchase text and the reverse-charge purchase text use invdate.
            ' The voucher and journal texts filter on their own mdate column, whatever oninvdt
            ' says.
            invdate = "purchase.invdate"
            retdate = "Transferin.invdate"
        Else
            invdate = "purchase.sdate"
            retdate = "Transferin.sdate"
        End If

        ' Default aliases, kept only when the structure pass below finds no structure of that
        ' gsttype.
        CGST = "[CGST]"
        ' The brackets are part of the stored text because the value is pasted both after AS and
        ' inside SUM( ). A structure name with spaces would not parse as a column name without
        ' them. The structure pass below rebuilds each alias with the same brackets.
        SGST = "[SGST]"
        IGST = "[IGST]"
        CESS = "[CESS]"

        ' These start as "" and change only inside the account loop. A gsttype with no account row
        ' therefore puts '' between the quotes of its structure-name literal.
        CGSTACNM = ""
        SGSTACNM = ""
        IGSTACNM = ""
        CESSACNM = ""

        gstIGSTACOUNT = ""
        isSGSTAcnm = ""
        gstCGSTACOUNT = ""
        gstSGSTACOUNT = ""
        gstCESSACOUNT = ""
        isIGSTAcnm = ""
        isCGSTAcnm = ""
        isCESSAcnm = ""
        igstCodes = ""
        cgstCodes = ""
        cessCodes = ""
        LoadingList = ""

        ' Both counters start at 0 and are recomputed only when the account list has rows. The
        ' TotalOnAmt rule compares iteration with 0 and loopcounter with 1.
        iteration = 0
        loopcounter = 0

        ' Lists every account of type 20 with its tax percent and structure. Both joins are left
        ' joins, so an account with no tax plan or no structure still appears, with Null percent
        ' or gsttype. Each distinct combination is one row, so an account tied to two percents or
        ' two structures appears twice; the loop below adds its columns once.
        strSQL = "select pname,pcode,percent,gsttype,StructureName from(select distinct party.pname,party.pcode,taxplan.percent,taxplanstructure.StructureName,taxplanstructure.gsttype from ( party left join taxplan on party.pcode=taxplan.account) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where accounttype=20) order by pcode,percent"

        ' The rows come back ordered by pcode, then percent. The rows of one account are therefore
        ' adjacent, and the loop sees accounts in ascending pcode order. The last-row-wins choice
        ' of structure names relies on this order.
        dt = pmsFillTable(strSQL, asCon)

        ' strOrder is appended only when TP is ALL.
        Dim strOrder As String

        ' Everything up to the matching End If, including the alias and expression setup, runs
        ' only when at least one type 20 account exists.
        If dt.Rows.Count > 0 Then
            ' iteration counts gsttype 2 accounts with a positive rate, and loopcounter counts
            ' gsttype 0 accounts with a positive rate. Both are counted before the loop because
            ' the TotalOnAmt rule below depends on the whole account list, not on the row in hand.
            ignoredrecord = dt.Select("gsttype=2 and percent>0")
            ' dt.Select counts rows, not accounts, and a Null percent fails percent>0. Example:
            ' accounts 101 (gsttype 2, rate 9), 102 (gsttype 0, rate 9) and 103 (gsttype 1, rate
            ' 18) give iteration 1 and loopcounter 1.
            iteration = ignoredrecord.Length

            ignoredrecord = dt.Select("gsttype=0 and percent>0")
            ' An account listed with two positive percents, say 9 and 14, adds 2 here. Later code
            ' only tests whether loopcounter reaches 1, so this doubling does not change the
            ' result.
            loopcounter = ignoredrecord.Length

            ' i is an Object, so the increment and the comparison with Rows.Count - 1 are late
            ' bound. It holds an Integer throughout both loops.
            i = 0
            ' The bound Rows.Count - 1 is evaluated on each test. dt is not modified inside this
            ' loop, so the bound stays fixed until the structure pass replaces dt.
            Do While i <= dt.Rows.Count - 1
                ' When MR_SameLedgerAsRowBefore(dt, i) returns True, the row adds nothing at all:
                ' no per-type term, no TotalOnAmt or TotalAmt term and no structure name.
                If MR_SameLedgerAsRowBefore(dt, i) Then
                    ' The skip path must advance i itself before Continue Do. The Do While loop
                    ' has no automatic step, and without this increment the same row would be
                    ' tested again forever.
                    i = i + 1
                    Continue Do
                End If
                ' ToString turns a DBNull pname into "", which would yield column names such as
                ' [105_] and [105_ON_AMT_].
                pname = dt.Rows(i).Item("pname").ToString
                ' The tax columns are named <pcode>_<name> and <pcode>_ON_AMT_<name>, so the
                ' tax-account tables joined below must expose columns under exactly these names.
                ' Dots become @ and spaces are dropped: a party "In Tax.9" with pcode 105 gives
                ' [105_InTax@9] and [105_ON_AMT_InTax@9].
                pname = pname.Replace(".", "@").Replace(" ", "")

                ' Val reads only a leading number: a pcode "105A" becomes 105, and a non-numeric
                ' one becomes 0. That value is then used as the prefix of the column name.
                pcode = Val(dt.Rows(i).Item("pcode").ToString)

                ' A row with Null gsttype, meaning an account with no structure, skips all four
                ' per-type chains. It still reaches the TotalOnAmt step, where its taxable column
                ' is added with no rate check.
                If Not (IsDBNull(dt.Rows(i).Item("gsttype"))) Then
                    ' gsttype is a late-bound Object compared with a number, so the column value
                    ' is compared numerically. The four If blocks all test the same value, so each
                    ' row feeds at most one of the per-type chains.
                    If dt.Rows(i).Item("gsttype") = 0 Then
                        ' The structure name kept is the one from the last gsttype 0 row. Rows
                        ' arrive in pcode order, so the highest pcode of that type wins. CGSTACNM,
                        ' IGSTACNM and CESSACNM follow the same rule.
                        SGSTACNM = dt.Rows(i).Item("StructureName").ToString
                        isSGSTAcnm = dt.Rows(i).Item("pcode").ToString
                        ' SGSTAmt starts as Nothing. Because it is a late-bound Object, Nothing
                        ' compares equal to "", so the first gsttype 0 row opens the expression
                        ' and each later row appends "+term". CGSTAmt, IGSTAmt, CESSAmt and
                        ' TotalOnAmt rely on the same rule further down.
                        If SGSTAmt = "" Then
                            isSGSTAcnm = dt.Rows(i).Item("pcode").ToString
                            ' Each term wraps SUM in iif(... is null,0,...). A tax column with no
                            ' values in a group sums to Null, and one Null inside the "+" chain
                            ' would make the whole total Null. For pcode 105 the taxable term
                            ' reads iif(SUM([105_ON_AMT_InTax@9]) is
                            ' null,0,SUM([105_ON_AMT_InTax@9])).
                            SGSTOnAmt = "iif(SUM([" & pcode & "_" & "ON_AMT_" & pname & "]) is null,0,SUM([" & pcode & "_" & "ON_AMT_" & pname & "]))"
                            ' The tax term pairs with the taxable term on the line above. For
                            ' pcode 105 it reads iif(SUM([105_InTax@9]) is
                            ' null,0,SUM([105_InTax@9])). The two strings are always extended
                            ' together, so a tax chain and its taxable chain list the same
                            ' accounts.
                            SGSTAmt = "iif(SUM([" & pcode & "_" & pname & "]) is null,0,SUM([" & pcode & "_" & pname & "]))"
                        Else
                            isSGSTAcnm = isSGSTAcnm & "," & dt.Rows(i).Item("pcode").ToString
                            ' Later terms are joined with a bare "+" and no brackets. The whole
                            ' chain is wrapped in parentheses only after the loop, when its alias
                            ' is attached.
                            SGSTOnAmt = SGSTOnAmt & "+" & "iif(SUM([" & pcode & "_" & "ON_AMT_" & pname & "]) is null,0,SUM([" & pcode & "_" & "ON_AMT_" & pname & "]))"
                            ' Example: state accounts 105 and 107 give term(105)+term(107) in
                            ' SGSTAmt and the matching ON_AMT pair in SGSTOnAmt. Both chains
                            ' follow the pcode order in which the rows arrived.
                            SGSTAmt = SGSTAmt & "+" & "iif(SUM([" & pcode & "_" & pname & "]) is null,0,SUM([" & pcode & "_" & pname & "]))"
                        End If
                    End If
                    ' gsttype 2 feeds the central columns, 1 the integrated columns and 4 the cess
                    ' columns. Any other value adds nothing to the per-type expressions but can
                    ' still count toward TotalOnAmt.
                    If dt.Rows(i).Item("gsttype") = 2 Then
                        CGSTACNM = dt.Rows(i).Item("StructureName").ToString
                        ' Only CGSTAmt decides between opening and appending, so CGSTOnAmt must
                        ' always be set in the same branch, or the two chains would list different
                        ' accounts. Example: central accounts 101 and 111 give
                        ' term(101)+term(111), so CentralTaxAmount adds both accounts' tax for
                        ' each line.
                        If CGSTAmt = "" Then
                            CGSTOnAmt = "iif(SUM([" & pcode & "_" & "ON_AMT_" & pname & "]) is null,0,SUM([" & pcode & "_" & "ON_AMT_" & pname & "]))"
                            CGSTAmt = "iif(SUM([" & pcode & "_" & pname & "]) is null,0,SUM([" & pcode & "_" & pname & "]))"
                        Else
                            CGSTOnAmt = CGSTOnAmt & "+" & "iif(SUM([" & pcode & "_" & "ON_AMT_" & pname & "]) is null,0,SUM([" & pcode & "_" & "ON_AMT_" & pname & "]))"
                            CGSTAmt = CGSTAmt & "+" & "iif(SUM([" & pcode & "_" & pname & "]) is null,0,SUM([" & pcode & "_" & pname & "]))"
                        End If
                    End If
                    ' Integrated rows build their chains the same way. IGSTACNM, set here, is
                    ' shown in IntegratedTaxStructureName only for output groups whose integrated
                    ' taxable sum is positive.
                    If dt.Rows(i).Item("gsttype") = 1 Then
                        IGSTACNM = dt.Rows(i).Item("StructureName").ToString
                        If IGSTAmt = "" Then
                            IGSTOnAmt = "iif(SUM([" & pcode & "_" & "ON_AMT_" & pname & "]) is null,0,SUM([" & pcode & "_" & "ON_AMT_" & pname & "]))"
                            IGSTAmt = "iif(SUM([" & pcode & "_" & pname & "]) is null,0,SUM([" & pcode & "_" & pname & "]))"
                        Else
                            IGSTOnAmt = IGSTOnAmt & "+" & "iif(SUM([" & pcode & "_" & "ON_AMT_" & pname & "]) is null,0,SUM([" & pcode & "_" & "ON_AMT_" & pname & "]))"
                            IGSTAmt = IGSTAmt & "+" & "iif(SUM([" & pcode & "_" & pname & "]) is null,0,SUM([" & pcode & "_" & pname & "]))"
                        End If
                    End If
                    ' Cess rows feed only the cess chains. Under the TotalOnAmt rule below, their
                    ' taxable column is never part of [ON AMT(T)], because gsttype 4 passes
                    ' neither the first test nor the zero-type second test.
                    If dt.Rows(i).Item("gsttype") = 4 Then
                        CESSACNM = dt.Rows(i).Item("StructureName").ToString
                        If CESSAmt = "" Then
                            CESSOnAmt = "iif(SUM([" & pcode & "_" & "ON_AMT_" & pname & "]) is null,0,SUM([" & pcode & "_" & "ON_AMT_" & pname & "]))"
                            CESSAmt = "iif(SUM([" & pcode & "_" & pname & "]) is null,0,SUM([" & pcode & "_" & pname & "]))"
                        Else
                            CESSOnAmt = CESSOnAmt & "+" & "iif(SUM([" & pcode & "_" & "ON_AMT_" & pname & "]) is null,0,SUM([" & pcode & "_" & "ON_AMT_" & pname & "]))"
                            CESSAmt = CESSAmt & "+" & "iif(SUM([" & pcode & "_" & pname & "]) is null,0,SUM([" & pcode & "_" & pname & "]))"
                        End If
                    End If
                End If

                ' The alias holds a space and parentheses, so it has to stay bracketed wherever it
                ' is used.
                aa = "[ON AMT(T)]"

                ' An empty TotalOnAmt means no term has been added yet, not that this is the first
                ' row. If the first rows are gsttype 4 they add nothing, and the next row still
                ' takes this branch and opens the chain.
                If TotalOnAmt = "" Then
                    TotalAmt = "iif(SUM([" & pcode & "_" & pname & "])is null,0,SUM([" & pcode & "_" & pname & "]))"
                    If Not (IsDBNull(dt.Rows(i).Item("gsttype"))) Then
                        ' A typed row adds its taxable column to TotalOnAmt when its gsttype is 1
                        ' or 2. A gsttype 0 row also adds it when no positive-rate gsttype 2
                        ' account exists and at least one positive-rate gsttype 0 account does.
                        ' With two positive gsttype 2 accounts, a positive-rate gsttype 0 row
                        ' stays out of the total; with none, it goes in.
                        If (dt.Rows(i).Item("gsttype") = 2 Or dt.Rows(i).Item("gsttype") = 1 Or (dt.Rows(i).Item("gsttype") = 0 And iteration = 0 And loopcounter >= 1)) Then
                            ' Traced with example accounts 101 (gsttype 2), 102 (gsttype 0) and
                            ' 103 (gsttype 1). 101 opens the chain. 102 fails because iteration is
                            ' 1 and its rate is not 0. 103 is appended, giving
                            ' term(101)+term(103).
                            TotalOnAmt = "iif(SUM([" & pcode & "_" & "ON_AMT_" & pname & "]) is null,0,SUM([" & pcode & "_" & "ON_AMT_" & pname & "]))"
                        ElseIf Val(dt.Rows(i).Item("gsttype").ToString) = 0 And Val(dt.Rows(i).Item("percent").ToString) = 0 Then
                            TotalOnAmt = "iif(SUM([" & pcode & "_" & "ON_AMT_" & pname & "]) is null,0,SUM([" & pcode & "_" & "ON_AMT_" & pname & "]))"
                        End If
                    Else
                        ' With no gsttype, the row's taxable column is added unconditionally,
                        ' whatever the counters say.
                        TotalOnAmt = "iif(SUM([" & pcode & "_" & "ON_AMT_" & pname & "]) is null,0,SUM([" & pcode & "_" & "ON_AMT_" & pname & "]))"
                    End If
                Else
                    TotalAmt = TotalAmt & "+" & "iif(SUM([" & pcode & "_" & pname & "])is null,0,SUM([" & pcode & "_" & pname & "]))"
                    If Not (IsDBNull(dt.Rows(i).Item("gsttype"))) Then
                        ' Example without central accounts: 102 (gsttype 0, rate 9) and 103
                        ' (gsttype 1, rate 18) give iteration 0 and loopcounter 1. 102 opens the
                        ' chain and 103 is appended here, giving term(102)+term(103).
                        If (dt.Rows(i).Item("gsttype") = 2 Or dt.Rows(i).Item("gsttype") = 1 Or (dt.Rows(i).Item("gsttype") = 0 And iteration = 0 And loopcounter >= 1)) Then
                            TotalOnAmt = TotalOnAmt & "+" & "iif(SUM([" & pcode & "_" & "ON_AMT_" & pname & "]) is null,0,SUM([" & pcode & "_" & "ON_AMT_" & pname & "]))"
                        ElseIf Val(dt.Rows(i).Item("gsttype").ToString) = 0 And Val(dt.Rows(i).Item("percent").ToString) = 0 Then
                            TotalOnAmt = TotalOnAmt & "+" & "iif(SUM([" & pcode & "_" & "ON_AMT_" & pname & "]) is null,0,SUM([" & pcode & "_" & "ON_AMT_" & pname & "]))"
                        End If
                    Else
                        TotalOnAmt = TotalOnAmt & "+" & "iif(SUM([" & pcode & "_" & "ON_AMT_" & pname & "]) is null,0,SUM([" & pcode & "_" & "ON_AMT_" & pname & "]))"
                    End If
                End If
                ' This is the increment for the normal path. The skip path has its own, so every
                ' pass advances i by exactly one.
                i = i + 1
            Loop

            ' This second pass reads every structure, not only those tied to type 20 accounts. The
            ' last StructureName seen per gsttype, in brackets, replaces the bracketed default alias.
            strSQL = "select distinct taxplanstructure.StructureName,taxplanstructure.gsttype from taxplanstructure"

            ' dt now holds the structure list, so nothing after this point can read the account
            ' rows. Any rule that needs them has to run inside the loop above.
            dt = pmsFillTable(strSQL, asCon)

            ' The aliases must be final before the alias-building steps below. CGSTAmt, CGSTAmtSum
            ' and their siblings paste CGST, SGST, IGST and CESS as they stand at that moment.
            If dt.Rows.Count > 0 Then
                i = 0
                ' This loop uses the same manual stepping as the account loop. i was reset to 0
                ' and is advanced only at the bottom, since this loop has no skip path.
                Do While i <= dt.Rows.Count - 1
                    ' A structure with Null gsttype, or with a gsttype other than 0, 1, 2 or 4,
                    ' leaves every alias unchanged.
                    If Not (IsDBNull(dt.Rows(i).Item("gsttype"))) Then
                        ' The query has no ORDER BY. When two structures share a gsttype, which
                        ' name becomes the alias depends on the order the provider returns them.
                        If dt.Rows(i).Item("gsttype") = 0 Then
                            ' This alias can differ from SGSTACNM. The alias comes from any
                            ' structure of gsttype 0, while SGSTACNM comes from a structure tied
                            ' to a type 20 account. Only the alias names a column; SGSTACNM is
                            ' only shown as text.
                            SGST = "[" & dt.Rows(i).Item("StructureName").ToString & "]"
                        End If
                        If dt.Rows(i).Item("gsttype") = 2 Then
                            CGST = "[" & dt.Rows(i).Item("StructureName").ToString & "]"
                        End If
                        If dt.Rows(i).Item("gsttype") = 1 Then
                            IGST = "[" & dt.Rows(i).Item("StructureName").ToString & "]"
                        End If
                        If dt.Rows(i).Item("gsttype") = 4 Then
                            CESS = "[" & dt.Rows(i).Item("StructureName").ToString & "]"
                        End If
                    End If
                    i = i + 1
                Loop
            End If

            ' With no account of this type, a '0.00' literal stands in under the same alias. This
            ' keeps the column count and order identical in every SELECT joined by UNION ALL. The
            ' outer Sum string is the literal itself, which val() turns into 0.
            If (CGSTAmt = "") Then
                ' '0.00' is a text literal, so in this branch the inner columns are text. In the
                ' outer SELECT val('0.00') is 0, so the tax columns read 0 and the iif on the
                ' structure name yields ''.
                CGSTOnAmt = "'0.00' AS [CENTRALONAMT]"
                CGSTOnAmtSum = "'0.00'"
                ' After this block each of these variables is a complete select-list item ending
                ' in AS alias. They are pasted after TotalOnAmt in every inner SELECT in the same
                ' order: the central pair, then the state, integrated and cess pairs.
                CGSTAmt = "'0.00' AS " & CGST
                CGSTAmtSum = "'0.00'"
            Else
                ' Otherwise the per-account terms are added in the inner query under one alias,
                ' then summed again by the outer grouping.
                CGSTOnAmt = "(" & CGSTOnAmt & ") AS [CENTRALONAMT]"
                ' The outer SUM adds per-line values within each output group. Two inner rows in
                ' one group with central taxable 1000 and 500 give CentralTaxOnAmount val(1500) =
                ' 1500. The structure name appears because 1500 is above 0.
                CGSTOnAmtSum = "SUM([CENTRALONAMT])"
                ' When no structure of gsttype 2 exists at all, CGST is still the default. The
                ' inner column is then [CGST] and the outer sum is SUM([CGST]).
                CGSTAmt = "(" & CGSTAmt & ") AS " & CGST
                ' The SUM here must name the same alias given to the inner column, which is why
                ' both are built from the CGST variable.
                CGSTAmtSum = "SUM(" & CGST & ")"
            End If

            ' State columns follow the central pattern. The taxable alias is [STATEONAMT], and the
            ' amount alias is whatever SGST holds after the structure pass.
            If (SGSTAmt = "") Then
                SGSTOnAmt = "'0.00' AS [STATEONAMT]"
                SGSTOnAmtSum = "'0.00'"
                SGSTAmt = "'0.00' AS " & SGST
                SGSTAmtSum = "'0.00'"
            Else
                SGSTOnAmt = "(" & SGSTOnAmt & ") AS [STATEONAMT]"
                SGSTOnAmtSum = "SUM([STATEONAMT])"
                SGSTAmt = "(" & SGSTAmt & ") AS " & SGST
                SGSTAmtSum = "SUM(" & SGST & ")"
            End If

            ' Integrated columns follow the same pattern, with [INTERSTATEONAMT] as the taxable
            ' alias and IGST as the amount alias.
            If (IGSTAmt = "") Then
                IGSTOnAmt = "'0.00' AS [INTERSTATEONAMT]"
                IGSTOnAmtSum = "'0.00'"
                IGSTAmt = "'0.00' AS " & IGST
                IGSTAmtSum = "'0.00'"
            Else
                IGSTOnAmt = "(" & IGSTOnAmt & ") AS [INTERSTATEONAMT]"
                IGSTOnAmtSum = "SUM([INTERSTATEONAMT])"
                IGSTAmt = "(" & IGSTAmt & ") AS " & IGST
                IGSTAmtSum = "SUM(" & IGST & ")"
            End If

            ' Cess columns follow the same pattern with [CESSTAXABLE] and CESS. Because cess rows
            ' never feed TotalOnAmt, the cess taxable amount is carried only in this column.
            If (CESSAmt = "") Then
                CESSOnAmt = "'0.00' AS [CESSTAXABLE]"
                CESSOnAmtSum = "'0.00'"
                CESSAmt = "'0.00' AS " & CESS
                CESSAmtSum = "'0.00'"
            Else
                CESSOnAmt = "(" & CESSOnAmt & ") AS [CESSTAXABLE]"
                CESSOnAmtSum = "SUM([CESSTAXABLE])"
                CESSAmt = "(" & CESSAmt & ") AS " & CESS
                CESSAmtSum = "SUM(" & CESS & ")"
            End If

            ' [ON AMT(T)] is an inner-query column. TotalOnAmtSum names the same bracketed alias
            ' through aa, so the two stay in step.
            TotalOnAmt = "(" & TotalOnAmt & ") AS " & aa
            TotalOnAmtSum = "SUM(" & aa & ")"
        End If

        strSQL1 = ""

        ' Ordinary purchases (ReverseChargeBasis Null or 0), emitted as tp 1. The inner query
        ' gives one row per purchase line, with that line's tax columns summed from Pur_TaxAc. The
        ' outer query groups again and adds the aliased tax columns into the Integrated, Central,
        ' State and Cess output columns. Lines with qtybilled of 0 or less are dropped. The
        ' Pur_TaxAc join treats a Null prodpos as 0 on both sides, so lines without a position
        ' still match. A party with Null or empty bstno is marked B2C, otherwise B2B. A Null
        ' product category counts as 1: 3 is named 'EXEMPTED', while 1, Null, or any value outside
        ' 1 to 4 (such as 7) is named 'GST'. Dates go into # literals as MM/dd/yyyy because Access
        ' SQL reads them month first, and BETWEEN includes both ends.
        strSQL1 = "Select " & _
               " ITC, no1, " & _
               " tp,1 AS [Operator],2 AS [IsReverseChargeBasis], DocType as [DocumentType],INVMODE,SNO,SDATE, invno, invdate," & _
               "PartyCode as [PartyCode_Ref], PartyName as [PartyName_Ref], bstno,STATECODE, StateName, gross, " & _
               "ProductCode,  ProductName, HSNCode,  producttype," & _
               "[ProductCategory],IIF([ProductCategory]=1,'GST',IIF([ProductCategory]=2,'NIL RATED',IIF([ProductCategory]=3,'EXEMPTED',IIF([ProductCategory]=4,'NONE GST','GST')))) AS [ProductCategoryName], batchno, taxper as [TaxPlan], " & _
               " orderno, orderdate, discountper, rate, orgrate,  status,  scheme,rate1,rate2, mrp,StateType, RetInvno as [InvoiceNo_Ref],  RetInvDate as [InvoiceDate_Ref],  " & _
               " NetRate, partytaxnature,pancardno,Aadhaarno,UIDNO,unitname as [UQC],sum(QTY) as quantity, " & _
               " sum(FRQTY) as freequantity, sum(repqty) As [RPLQuantity],sum(tax) As  STAX,sum(discountrs) As  DISRS, sum(DisForNet) As disfrnet,sum(netamt) As NetAmount," & _
               "iif(val(" & IGSTOnAmtSum & ")>0,'" & IGSTACNM & "','') as [IntegratedTaxStructureName],0 as [IntegratedTaxAccount],'' as [IntegratedTaxAccountName],0 as [IntegratedTaxPercent],val(" & IGSTOnAmtSum & ") as [IntegratedTaxOnAmount], val(" & IGSTAmtSum & ") as [IntegratedTaxAmount]," & _
               "iif(val(" & CGSTOnAmtSum & ")>0,'" & CGSTACNM & "','') as [CentralTaxStructureName],0 as [CentralTaxAccount],'' as [CentralTaxAccountName],0 as [CentralTaxPercent],val(" & CGSTOnAmtSum & ") as [CentralTaxOnAmount], val(" & CGSTAmtSum & ") as [CentralTaxAmount]," & _
               "iif(val(" & SGSTOnAmtSum & ")>0,'" & SGSTACNM & "','') as [StateTaxStructureName],0 as [StateTaxAccount],'' as [StateTaxAccountName],0 as [StateTaxPercent],val(" & SGSTOnAmtSum & ") as [StateTaxOnAmount], val(" & SGSTAmtSum & ") as [StateTaxAmount]," & _
               "iif(val(" & CESSOnAmtSum & ")>0,'" & CESSACNM & "','') as [CessTaxStructureName],0 as [CessTaxAccount],'' as [CessTaxAccountName],0 as [CessTaxPercent],val(" & CESSOnAmtSum & ") as [CessTaxOnAmount], val(" & CESSAmtSum & ") as [CessTaxAmount] from( " & _
               " SELECT distinct product.ITC AS ITC, purchase.AutoInc as no1, 1 as tp, 'PUR' AS DocType,purchase.INVMODE, purchase.sno, purchase.sdate, purchase.invno, purchase.invdate, Purchase.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE, StateMaster.StateName, purchase.gross, product.pno1 as ProductCode, " & _
               " product.pname As ProductName, product.ProdPack As HSNCode, product.producttype,IIF(product.gstProdCategory IS NULL,1,product.gstProdCategory) AS [ProductCategory], purchasedetail.batchno,purchasedetail.productpos, purchasedetail.qtybilled as qty, " & _
               " purchasedetail.qtyfree As frqty, purchasedetail.qtyrepl As repqty, purchasedetail.taxper, purchasedetail.tax,  '' as RetInvno, Null as RetInvDate, " & _
               " purchase.orderno, null As orderdate, purchasedetail.discountper, 0 As discountrs, 0 As DisForNet, purchasedetail.purchaserate As rate, 0 As StateType, " & _
               " purchasedetail.mrp, purchasedetail.netrate, purchasedetail.netamount as netamt,iif(party.bstno is null or party.bstno='','B2C','B2B') as partytaxnature,party.pancardno,party.Aadhaarno, " & _
               " unit.unitname,'' as UIDNO,'' as SeriesName, 0 as orgrate, '' as status, purchasedetail.scheme,0 as rate1,0 as rate2 ," & _
               TotalOnAmt & "," & CGSTOnAmt & "," & CGSTAmt & "," & SGSTOnAmt & "," & SGSTAmt & "," & IGSTOnAmt & "," & IGSTAmt & "," & CESSOnAmt & "," & CESSAmt & _
               " from (((((" & _
               " Purchase left join Pur_TaxAc on Purchase.sno=Pur_TaxAc.invno )left join party on Purchase.pcode=party.pcode)left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode)  left JOIN purchaseDETAIL ON (Pur_TAXaC.INVNO=PurchaseDETAIL.sNO AND Pur_TAXaC.PNO1=PurchaseDETAIL.PNO1 AND Pur_TAXaC.BATCHNO=PurchaseDETAIL.BATCHNO and iif(Pur_taxac.prodpos is null,0,Pur_taxac.prodpos)=iif(Purchasedetail.productpos is null,0,Purchasedetail.productpos)))  " & _
               " left join product on Purchasedetail.pno1=product.pno1) LEFT JOIN UNIT ON product.unit=unit.unitno  where " & _
               invdate & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & _
               "#  AND PURCHASEdetail.qtybilled > 0 and iif(purchase.ReverseChargeBasis is null,0,purchase.ReverseChargeBasis) =0 " & _
               " group by product.ITC , purchase.AutoInc,purchase.INVMODE, purchase.sno, purchase.sdate, purchase.invno, purchase.invdate, Purchase.pcode , party.pname , party.bstno, party.STATECODE, StateMaster.StateName, purchase.gross, product.pno1, " & _
               " product.pname , product.ProdPack , product.producttype,product.gstProdCategory, purchasedetail.batchno,purchasedetail.productpos, purchasedetail.qtybilled ,purchasedetail.qtyfree , purchasedetail.qtyrepl , purchasedetail.taxper, purchasedetail.tax, purchase.orderno, " & _
               " purchasedetail.discountper, purchasedetail.purchaserate , purchasedetail.mrp,  purchasedetail.netrate, purchasedetail.netamount ,party.pancardno,party.Aadhaarno, unit.unitname, purchasedetail.scheme )  " & _
               " group by  ITC, no1,  tp, DocType,INVMODE,sno,sdate, invno, invdate,PartyCode, PartyName, bstno,STATECODE, StateName, gross, ProductCode,  ProductName, HSNCode, producttype,[ProductCategory], batchno, taxper,  orderno, orderdate, discountper, rate, orgrate,  status,  scheme,rate1,rate2, mrp,StateType, RetInvno,  RetInvDate,  NetRate,partytaxnature,pancardno,Aadhaarno,unitname,UIDNO ORDER BY SDATE,NO1,ProductName,batchno"

        ' strVoucher, like every text below, is rebuilt on each call from the expressions above.
        ' All of them carry the same nine tax columns in the same order.
        strVoucher = ""

        ' This SELECT's column list and order set the shape every UNION ALL branch must match.
        ' UNION pairs columns by position and takes the column names from the first SELECT.
        strVoucher = "Select " & _
               " ITC, no1, " & _
               " tp,1 AS [Operator],2 AS [IsReverseChargeBasis], DocType as [DocumentType],INVMODE,SNO,SDATE, invno, invdate," & _
               "PartyCode as [PartyCode_Ref], PartyName as [PartyName_Ref], bstno,STATECODE, StateName, gross, " & _
               "ProductCode,  ProductName, HSNCode,  producttype," & _
               "[ProductCategory],IIF([ProductCategory]=1,'GST',IIF([ProductCategory]=2,'NIL RATED',IIF([ProductCategory]=3,'EXEMPTED',IIF([ProductCategory]=4,'NONE GST','GST')))) AS [ProductCategoryName], batchno, taxper as [TaxPlan], " & _
               " orderno, orderdate, discountper, rate, orgrate,  status,  scheme,rate1,rate2, mrp,StateType, RetInvno as [InvoiceNo_Ref],  RetInvDate as [InvoiceDate_Ref],  " & _
               " NetRate, partytaxnature,pancardno,Aadhaarno,'' as UIDNO,'' as [UQC],  sum(QTY) as quantity, " & _
               " sum(FRQTY) as freequantity, sum(repqty) As [RPLQuantity],sum(tax) As  STAX,sum(discountrs) As  DISRS, sum(DisForNet) As disfrnet,  sum(netamt) As NetAmount," & _
               "iif(val(" & IGSTOnAmtSum & ")>0,'" & IGSTACNM & "','') as [IntegratedTaxStructureName],0 as [IntegratedTaxAccount],'' as [IntegratedTaxAccountName],0 as [IntegratedTaxPercent],val(" & IGSTOnAmtSum & ") as [IntegratedTaxOnAmount], val(" & IGSTAmtSum & ") as [IntegratedTaxAmount]," & _
               "iif(val(" & CGSTOnAmtSum & ")>0,'" & CGSTACNM & "','') as [CentralTaxStructureName],0 as [CentralTaxAccount],'' as [CentralTaxAccountName],0 as [CentralTaxPercent],val(" & CGSTOnAmtSum & ") as [CentralTaxOnAmount], val(" & CGSTAmtSum & ") as [CentralTaxAmount]," & _
               "iif(val(" & SGSTOnAmtSum & ")>0,'" & SGSTACNM & "','') as [StateTaxStructureName],0 as [StateTaxAccount],'' as [StateTaxAccountName],0 as [StateTaxPercent],val(" & SGSTOnAmtSum & ") as [StateTaxOnAmount], val(" & SGSTAmtSum & ") as [StateTaxAmount]," & _
               "iif(val(" & CESSOnAmtSum & ")>0,'" & CESSACNM & "','') as [CessTaxStructureName],0 as [CessTaxAccount],'' as [CessTaxAccountName],0 as [CessTaxPercent],val(" & CESSOnAmtSum & ") as [CessTaxOnAmount], val(" & CESSAmtSum & ") as [CessTaxAmount] from( " & _
               " SELECT distinct iif(productServe.ITC is null or len(productServe.ITC)<=0,0,productServe.ITC) AS ITC, voucher.CSNO as no1, 1 as tp, 'PURREVERCE' AS DocType,'' as INVMODE, voucher.mno as sno, voucher.mdate as sdate, voucher.mno as invno, voucher.mdate as invdate, voucherdetail.pcode as PartyCode, party.pname as PartyName, " & _
               " party.bstno, party.STATECODE, StateMaster.StateName, voucher.TotalAmt as gross, ProductServe.itemno as ProductCode,  ProductServe.itemname As ProductName, ProductServe.ProdPack As HSNCode, '' as producttype,IIF(ProductServe.gstProdCategory IS NULL,1,ProductServe.gstProdCategory) AS [ProductCategory], " & _
               " voucherrevchargedetail.batchno,voucherrevchargedetail.productpos,  voucherrevchargedetail.quantity as qty, voucherrevchargedetail.freequantity as frqty, 0 As repqty, voucherrevchargedetail.taxplan as taxper, voucherrevchargedetail.taxamt as tax, '' as orderno, null As orderdate, voucherrevchargedetail.discountper, " & _
               " 0 As discountrs, 0 As DisForNet, voucherrevchargedetail.purchaserate as  rate, 0 as orgrate, '' as status, '' as scheme,0 as rate1,0 as rate2,  voucherrevchargedetail.mrp, 0 As StateType,  '' as RetInvno, Null as RetInvDate,  " & _
               " 0 As netrate,voucher.ReverseChargeBasisAmount as netamt,party.partytype as partytaxnature,party.pancardno,party.Aadhaarno," & _
               TotalOnAmt & "," & CGSTOnAmt & "," & CGSTAmt & "," & SGSTOnAmt & "," & SGSTAmt & "," & IGSTOnAmt & "," & IGSTAmt & "," & CESSOnAmt & "," & CESSAmt & _
               " from (((((( " & _
               " VOUCHER left join VOUCHERREV_TaxAc on voucher.mno=VOUCHERREV_TaxAc.INVNO) LEFT JOIN voucherdetail ON voucher.mno = voucherdetail.mno) LEFT JOIN voucherrevchargedetail ON  (VOUCHERREV_TaxAc.INVNO=voucherrevchargedetail.SNO AND VOUCHERREV_TaxAc.PNO1=voucherrevchargedetail.PNO1 AND VOUCHERREV_TaxAc.BATCHNO=voucherrevchargedetail.BATCHNO and iif(VOUCHERREV_TaxAc.prodpos is null,0,VOUCHERREV_TaxAc.prodpos)=iif(voucherrevchargedetail.productpos is null,0,voucherrevchargedetail.productpos))) " & _
               " LEFT JOIN ProductServe ON voucherrevchargedetail.pno1 = ProductServe.Itemno) LEFT JOIN party ON voucherdetail.pcode = party.pcode) LEFT JOIN StateMaster ON party.statecode = StateMaster.StateCode) " & _
               " where ProductServe.gstProdCategory In (0,1) and voucherdetail.acctype='Dr' and voucher.voucherstate=2 and iif(voucher.ReverseChargeBasis is null,0,voucher.ReverseChargeBasis)=0 and  voucher.mdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & _
               "#  AND voucherrevchargedetail.quantity > 0 " & _
               " group by ProductServe.ITC , voucher.CSNO, voucher.mno, voucher.mdate,voucherdetail.pcode , party.pname ,  party.bstno, party.STATECODE,party.partytype ,party.pancardno,party.Aadhaarno, StateMaster.StateName, voucher.TotalAmt, voucher.ReverseChargeBasisAmount, ProductServe.itemno,  ProductServe.itemname , ProductServe.ProdPack ,ProductServe.gstProdCategory, voucherrevchargedetail.batchno,voucherrevchargedetail.productpos, voucherrevchargedetail.quantity ,voucherrevchargedetail.freequantity, " & _
               " voucherrevchargedetail.taxplan, voucherrevchargedetail.taxamt,  voucherrevchargedetail.discountper, voucherrevchargedetail.purchaserate , voucherrevchargedetail.mrp )as mrsql3 " & _
               " left join (select taxname,first(LessPerOnAmt) as lponamt, sum(txpercnt) as taxwprcnt from ( " & _
               " select distinct  taxplan.taxname,taxplan.LessPerOnAmt,taxplan.orderby,iif((taxplanstructure.GSTTYPE=0 or taxplanstructure.GSTTYPE=1 or taxplanstructure.GSTTYPE=2),taxplan.percent,0) as txpercnt  ,party.pname as tx, " & _
               " taxplanstructure.GSTTYPE from ( " & _
               " taxplan inner join party on taxplan.account=party.pcode) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby) " & _
               " group by taxname) as mrsql4 on mrsql3.taxper=mrsql4.taxname group by  ITC, no1,  tp, DocType,INVMODE,sno,sdate, invno, invdate,PartyCode, PartyName, bstno,STATECODE, StateName, gross, ProductCode,  ProductName, HSNCode, producttype,[ProductCategory], batchno, taxper,  orderno, orderdate, discountper, rate, orgrate,  status,  scheme,rate1,rate2, mrp,StateType, RetInvno,  RetInvDate,  NetRate,partytaxnature,pancardno,Aadhaarno ORDER BY SDATE,NO1,ProductName,batchno"

        ' strRevPurchase carries tp 2 and its own UQC and UIDNO values, and these also appear in
        ' its outer GROUP BY; the other texts emit '' for UIDNO. ALL and INVOICES never include
        ' these reverse-charge purchases; only RTI returns them.
        strRevPurchase = ""

        ' Reverse-charge purchases (ReverseChargeBasis = 1), emitted as tp 2 with DocType
        ' 'PURREVERCE'. Gross and net amount both come from ReverseChargeBasisAmount. Tax columns
        ' come from Purrev_TaxAc joined to purrevchargedetail on invoice, product, batch and
        ' position, with a Null position counting as 0. Rows with quantity 0 or less are dropped.
        ' The mrsql4 join attaches tax-plan figures by taxname; a row whose taxper has no matching
        ' plan keeps its place because the join is a left join.
        strRevPurchase = "Select " & _
               " ITC, no1, " & _
               " tp,1 AS [Operator],2 AS [IsReverseChargeBasis], DocType as [DocumentType],INVMODE,SNO,SDATE, invno, invdate," & _
               "PartyCode as [PartyCode_Ref], PartyName as [PartyName_Ref], bstno,STATECODE, StateName, gross, " & _
               "ProductCode,  ProductName, HSNCode,  producttype," & _
               "[ProductCategory],IIF([ProductCategory]=1,'GST',IIF([ProductCategory]=2,'NIL RATED',IIF([ProductCategory]=3,'EXEMPTED',IIF([ProductCategory]=4,'NONE GST','GST')))) AS [ProductCategoryName], batchno, taxper as [TaxPlan], " & _
               " orderno, orderdate, discountper, rate, orgrate,  status,  scheme,rate1,rate2, mrp,StateType, RetInvno as [InvoiceNo_Ref],  RetInvDate as [InvoiceDate_Ref],  " & _
               " NetRate, partytaxnature,pancardno,Aadhaarno,[UIDNO],[UQC],  sum(QTY) as quantity, " & _
               " sum(FRQTY) as freequantity, sum(repqty) As [RPLQuantity],sum(tax) As  STAX,sum(discountrs) As  DISRS, sum(DisForNet) As disfrnet,  sum(netamt) As NetAmount," & _
               "iif(val(" & IGSTOnAmtSum & ")>0,'" & IGSTACNM & "','') as [IntegratedTaxStructureName],0 as [IntegratedTaxAccount],'' as [IntegratedTaxAccountName],0 as [IntegratedTaxPercent],val(" & IGSTOnAmtSum & ") as [IntegratedTaxOnAmount], val(" & IGSTAmtSum & ") as [IntegratedTaxAmount]," & _
               "iif(val(" & CGSTOnAmtSum & ")>0,'" & CGSTACNM & "','') as [CentralTaxStructureName],0 as [CentralTaxAccount],'' as [CentralTaxAccountName],0 as [CentralTaxPercent],val(" & CGSTOnAmtSum & ") as [CentralTaxOnAmount], val(" & CGSTAmtSum & ") as [CentralTaxAmount]," & _
               "iif(val(" & SGSTOnAmtSum & ")>0,'" & SGSTACNM & "','') as [StateTaxStructureName],0 as [StateTaxAccount],'' as [StateTaxAccountName],0 as [StateTaxPercent],val(" & SGSTOnAmtSum & ") as [StateTaxOnAmount], val(" & SGSTAmtSum & ") as [StateTaxAmount]," & _
               "iif(val(" & CESSOnAmtSum & ")>0,'" & CESSACNM & "','') as [CessTaxStructureName],0 as [CessTaxAccount],'' as [CessTaxAccountName],0 as [CessTaxPercent],val(" & CESSOnAmtSum & ") as [CessTaxOnAmount], val(" & CESSAmtSum & ") as [CessTaxAmount] from( " & _
               " SELECT distinct iif(product.ITC is null or len(product.ITC)<=0,0,product.ITC) AS ITC, purchase.AutoInc as no1, 2 as tp, 'PURREVERCE' AS DocType,purchase.INVMODE, purchase.sno, purchase.sdate, purchase.invno, purchase.invdate, Party.pcode as PartyCode, party.pname as PartyName, " & _
               " party.bstno, party.STATECODE, statemaster.StateName, Purchase.ReverseChargeBasisAmount as gross, product.pno1 as ProductCode,  product.pname As ProductName, product.ProdPack As HSNCode, product.producttype,IIF(product.gstProdCategory IS NULL,1,product.gstProdCategory) AS [ProductCategory], " & _
               " purrevchargedetail.batchno,purrevchargedetail.productpos,  purrevchargedetail.quantity as qty, purrevchargedetail.freequantity as frqty, 0 As repqty, purrevchargedetail.taxplan as taxper, purrevchargedetail.taxamt as tax, purchase.orderno, null As orderdate, purrevchargedetail.discountper, " & _
               " 0 As discountrs, 0 As DisForNet, purrevchargedetail.purchaserate as  rate, 0 as orgrate, '' as status, '' as scheme,0 as rate1,0 as rate2,  purrevchargedetail.mrp, 0 As StateType,  '' as RetInvno, Null as RetInvDate,  " & _
               " 0 As netrate,Purchase.ReverseChargeBasisAmount As netamt,party.partytype as partytaxnature,party.pancardno,party.Aadhaarno,unit.unitname as [UQC],purrevchargedetail.UIDNO," & _
               TotalOnAmt & "," & CGSTOnAmt & "," & CGSTAmt & "," & SGSTOnAmt & "," & SGSTAmt & "," & IGSTOnAmt & "," & IGSTAmt & "," & CESSOnAmt & "," & CESSAmt & _
               " from (((((" & _
               " Purchase left join Purrev_TaxAc on Purchase.sno=Purrev_TaxAc.invno) left JOIN purrevchargedetail ON (Purrev_TAXaC.INVNO=purrevchargedetail.sNO AND Purrev_TAXaC.PNO1=purrevchargedetail.PNO1 AND Purrev_TAXaC.BATCHNO=purrevchargedetail.BATCHNO and iif(Purrev_taxac.prodpos is null,0,Purrev_taxac.prodpos)=iif(purrevchargedetail.productpos is null,0,purrevchargedetail.productpos))) " & _
               " left join product on purrevchargedetail.pno1=product.pno1)left JOIN party on Purchase.pcode=party.pcode ) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN UNIT ON product.unit=unit.unitno  where purchase.ReverseChargeBasis=1 and " & _
               invdate & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & _
               "#  AND purrevchargedetail.quantity > 0 " & _
               " group by product.ITC , purchase.AutoInc,purchase.INVMODE, purchase.sno, purchase.sdate, party.pcode , party.pname,party.bstno, party.STATECODE, statemaster.StateName,party.partytype,party.pancardno,party.Aadhaarno,unit.unitname ,purrevchargedetail.UIDNO, purchase.invno, purchase.invdate, Purchase.ReverseChargeBasisAmount, product.pno1,  product.pname , product.ProdPack , product.producttype,product.gstProdCategory, purrevchargedetail.batchno,purrevchargedetail.productpos, purrevchargedetail.quantity ,purrevchargedetail.freequantity, " & _
               " purrevchargedetail.taxplan, purrevchargedetail.taxamt, purchase.orderno,  purrevchargedetail.discountper, purrevchargedetail.purchaserate , purrevchargedetail.mrp ) as mrsql3 " & _
               " left join (select taxname,first(LessPerOnAmt) as lponamt, sum(txpercnt) as taxwprcnt from ( " & _
               " select distinct  taxplan.taxname,taxplan.LessPerOnAmt,taxplan.orderby,iif((taxplanstructure.GSTTYPE=0 or taxplanstructure.GSTTYPE=1 or taxplanstructure.GSTTYPE=2),taxplan.percent,0) as txpercnt  ,party.pname as tx, " & _
               " taxplanstructure.GSTTYPE from ( " & _
               " taxplan inner join party on taxplan.account=party.pcode) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby) " & _
               " group by taxname) as mrsql4 on mrsql3.taxper=mrsql4.taxname group by  ITC, no1,  tp, DocType,INVMODE,sno,sdate, invno, invdate,PartyCode, PartyName, bstno,STATECODE, StateName, gross, ProductCode,  ProductName, HSNCode, producttype,[ProductCategory], batchno, taxper,  orderno, orderdate, discountper, rate, orgrate,  status,  scheme,rate1,rate2, mrp,StateType, RetInvno,  RetInvDate,  NetRate,partytaxnature,pancardno,Aadhaarno,[UIDNO],[UQC] ORDER BY SDATE,NO1,ProductName,batchno"

        ' Starting empty is what makes ALL and INVOICES+DEBIT return purchases alone when no debit
        ' notes are chosen, since strSQL1 & "" adds nothing.
        unionSQL = ""

        ' lesscrdr decides which debit notes are appended. 3 adds both registered (non-empty
        ' bstno) and unregistered notes, 1 adds only registered ones, and 2 adds only unregistered
        ' ones. Any other value, including the default 0, appends none.
        If lesscrdr = 3 Then
            ' Debit notes from parties with a non-empty bstno; a Null bstno fails the <>'' test,
            ' so those notes belong to the unregistered query. Net amount is rebuilt from each
            ' detail line as quantity × rate1 − discount + taxamount, for example 10 × 50 − 20 +
            ' 24 = 504. Only lines with a positive quantity are kept. These rows carry tp 1, the
            ' same value as ordinary purchases.
            strSQL3 = "Select " & _
               " ITC, no1, " & _
               " tp,1 AS [Operator],2 AS [IsReverseChargeBasis], DocType as [DocumentType],INVMODE,SNO,SDATE, invno, invdate," & _
               "PartyCode as [PartyCode_Ref], PartyName as [PartyName_Ref], bstno,STATECODE, StateName, gross2  as [gross], " & _
               "ProductCode,  ProductName, HSNCode,  producttype," & _
               "[ProductCategory],IIF([ProductCategory]=1,'GST',IIF([ProductCategory]=2,'NIL RATED',IIF([ProductCategory]=3,'EXEMPTED',IIF([ProductCategory]=4,'NONE GST','GST')))) AS [ProductCategoryName], batchno, taxper as [TaxPlan], " & _
               " orderno, orderdate, discountper, rate, orgrate,  status,  scheme,rate1,rate2, mrp,StateType, RetInvno as [InvoiceNo_Ref],  RetInvDate as [InvoiceDate_Ref],  " & _
               " NetRate, partytaxnature,pancardno,Aadhaarno,'' AS [UIDNO],unitname as [UQC],  sum(QTY) as quantity, " & _
               " sum(FRQTY) as freequantity, sum(repqty)  as [RPLQuantity],sum(tax)  as  STAX,sum(discountrs)  as  DISRS, sum(DisForNet)  as disfrnet,  sum(netamt)  as NetAmount," & _
               "iif(val(" & IGSTOnAmtSum & ")>0,'" & IGSTACNM & "','') as [IntegratedTaxStructureName],0 as [IntegratedTaxAccount],'' as [IntegratedTaxAccountName],0 as [IntegratedTaxPercent],val(" & IGSTOnAmtSum & ")  as [IntegratedTaxOnAmount], val(" & IGSTAmtSum & ")  as [IntegratedTaxAmount]," & _
               "iif(val(" & CGSTOnAmtSum & ")>0,'" & CGSTACNM & "','') as [CentralTaxStructureName],0 as [CentralTaxAccount],'' as [CentralTaxAccountName],0 as [CentralTaxPercent],val(" & CGSTOnAmtSum & ")  as [CentralTaxOnAmount], val(" & CGSTAmtSum & ")  as [CentralTaxAmount]," & _
               "iif(val(" & SGSTOnAmtSum & ")>0,'" & SGSTACNM & "','') as [StateTaxStructureName],0 as [StateTaxAccount],'' as [StateTaxAccountName],0 as [StateTaxPercent],val(" & SGSTOnAmtSum & ")  as [StateTaxOnAmount], val(" & SGSTAmtSum & ")  as [StateTaxAmount]," & _
               "iif(val(" & CESSOnAmtSum & ")>0,'" & CESSACNM & "','') as [CessTaxStructureName],0 as [CessTaxAccount],'' as [CessTaxAccountName],0 as [CessTaxPercent],val(" & CESSOnAmtSum & ")  as [CessTaxOnAmount], val(" & CESSAmtSum & ")  as [CessTaxAmount] from( " & _
               " Select distinct iif(product.ITC is null or len(product.ITC)<=0,0,product.ITC) AS ITC, DEBIT.CSNO as no1,'' AS SERIESNAME,  1 as tp, 'DEBIT' AS DocType,DEBIT.INVMODE, DEBIT.creditno as sno,DEBIT.creditdate as sdate, DEBIT.creditno as invno, DEBIT.creditdate as invdate, DEBIT.pcode as PartyCode, party.pname as PartyName, " & _
               " party.bstno, party.STATECODE,  StateMaster.StateName, DEBIT.gross as gross2, product.pno1 as ProductCode,  product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,IIF(product.gstProdCategory IS NULL,1,product.gstProdCategory) AS [ProductCategory], " & _
               " DEBITDETAIL.batchno,DEBITDETAIL.productpos, DEBITDETAIL.quantity as qty,  DEBITDETAIL.quantityfree as frqty, 0 as repqty, DEBITDETAIL.taxtype as taxper, DEBITDETAIL.taxamount as tax,  '' as orderno, Null as orderdate, DEBITDETAIL.discountper, " & _
               " 0 as discountrs, 0 as DisForNet, DEBITDETAIL.rate1 as rate, DEBITDETAIL.orgrate, DEBITDETAIL.status, DEBITDETAIL.scheme,DEBITDETAIL.rate1,DEBITDETAIL.rate2, DEBITDETAIL.mrp,0 as StateType, DEBITDETAIL.RetInvno, DEBITDETAIL.RetInvDate,  " & _
               "  0 as NetRate,(((DEBITDETAIL.quantity*DEBITDETAIL.rate1)-DEBITDETAIL.discount)+DEBITDETAIL.taxamount) As netamt,iif(party.bstno is null or party.bstno='','B2C','B2B') as partytaxnature,party.pancardno,party.Aadhaarno,unit.unitname," & _
               TotalOnAmt & "," & CGSTOnAmt & "," & CGSTAmt & "," & SGSTOnAmt & "," & SGSTAmt & "," & IGSTOnAmt & "," & IGSTAmt & "," & CESSOnAmt & "," & CESSAmt & _
               " from ((((((" & _
               " DEBIT left join DEBIT_TaxAc On DEBIT.Creditno=DEBIT_TaxAc.invno )left join party On DEBIT.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN DEBITDETAIL On (DEBIT_TaxAc.INVNO=DEBITDETAIL.CreditNO And DEBIT_TaxAc.PNO1=DEBITDETAIL.PNO1 And DEBIT_TaxAc.BATCHNO=DEBITDETAIL.BATCHNO And iif(DEBIT_TaxAc.prodpos Is null,0,DEBIT_TaxAc.prodpos)=iif(DEBITDETAIL.productpos Is null,0,DEBITDETAIL.productpos)))  " & _
               " left join product On DEBITDETAIL.pno1=product.pno1) left join PURCHASE on (Debitdetail.retinvno & Debitdetail.retinvdate=purchase.invno & purchase.invdate))left join [unit] on product.unit=[unit].unitno where party.bstno <>'' AND DEBIT.Creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & _
               "# and  DEBITDETAIL.quantity>0 " & _
               " group by product.ITC , DEBIT.CSNO,DEBIT.INVMODE, DEBIT.creditno , DEBIT.creditdate , DEBIT.pcode , party.pname ,party.bstno, party.STATECODE,  StateMaster.StateName, DEBIT.gross,product.pno1 ,  product.pname , product.ProdPack , product.producttype,product.gstProdCategory, " & _
               " DEBITDETAIL.batchno,DEBITDETAIL.productpos, DEBITDETAIL.quantity,  DEBITDETAIL.quantityfree , DEBITDETAIL.taxtype , DEBITDETAIL.taxamount, DEBITDETAIL.discountper,DEBITDETAIL.rate1 , DEBITDETAIL.orgrate, DEBITDETAIL.status, DEBITDETAIL.scheme,DEBITDETAIL.rate1,DEBITDETAIL.rate2, " & _
               " DEBITDETAIL.mrp, DEBITDETAIL.RetInvno, DEBITDETAIL.RetInvDate,DEBITDETAIL.discount,party.pancardno,party.Aadhaarno,unit.unitname ) " & _
               " group by  ITC, no1,  tp, DocType,INVMODE,SNO,SDATE, invno, invdate,PartyCode, PartyName, bstno,STATECODE, StateName, gross2, ProductCode,  ProductName, HSNCode, producttype,[ProductCategory], batchno, taxper,  orderno, orderdate, discountper, rate, orgrate,  status,  scheme,rate1,rate2, mrp,StateType, RetInvno,  RetInvDate,   NetRate,partytaxnature,pancardno,Aadhaarno,unitname"

            ' Debit notes from parties with Null or empty bstno. Unlike the registered query, this
            ' one does not require a positive quantity, so zero-quantity lines stay in.
            strSQL4 = "Select " & _
               " ITC, no1, " & _
               " tp,1 AS [Operator],2 AS [IsReverseChargeBasis], DocType as [DocumentType],INVMODE,SNO,SDATE, invno, invdate," & _
               "PartyCode as [PartyCode_Ref], PartyName as [PartyName_Ref], bstno,STATECODE, StateName, gross2  as [gross], " & _
               "ProductCode,  ProductName, HSNCode,  producttype," & _
               "[ProductCategory],IIF([ProductCategory]=1,'GST',IIF([ProductCategory]=2,'NIL RATED',IIF([ProductCategory]=3,'EXEMPTED',IIF([ProductCategory]=4,'NONE GST','GST')))) AS [ProductCategoryName], batchno, taxper as [TaxPlan], " & _
               " orderno, orderdate, discountper, rate, orgrate,  status,  scheme,rate1,rate2, mrp,StateType, RetInvno as [InvoiceNo_Ref],  RetInvDate as [InvoiceDate_Ref],  " & _
               " NetRate, partytaxnature,pancardno,Aadhaarno,'' AS [UIDNO],unitname as [UQC],  sum(QTY) as quantity, " & _
               " sum(FRQTY) as freequantity, sum(repqty)  as [RPLQuantity],sum(tax)  as  STAX,sum(discountrs)  as  DISRS, sum(DisForNet)  as disfrnet,  sum(netamt) as NetAmount," & _
               "iif(val(" & IGSTOnAmtSum & ")>0,'" & IGSTACNM & "','') as [IntegratedTaxStructureName],0 as [IntegratedTaxAccount],'' as [IntegratedTaxAccountName],0 as [IntegratedTaxPercent],val(" & IGSTOnAmtSum & ")  as [IntegratedTaxOnAmount], val(" & IGSTAmtSum & ")  as [IntegratedTaxAmount]," & _
               "iif(val(" & CGSTOnAmtSum & ")>0,'" & CGSTACNM & "','') as [CentralTaxStructureName],0 as [CentralTaxAccount],'' as [CentralTaxAccountName],0 as [CentralTaxPercent],val(" & CGSTOnAmtSum & ")  as [CentralTaxOnAmount], val(" & CGSTAmtSum & ")  as [CentralTaxAmount]," & _
               "iif(val(" & SGSTOnAmtSum & ")>0,'" & SGSTACNM & "','') as [StateTaxStructureName],0 as [StateTaxAccount],'' as [StateTaxAccountName],0 as [StateTaxPercent],val(" & SGSTOnAmtSum & ")  as [StateTaxOnAmount], val(" & SGSTAmtSum & ")  as [StateTaxAmount]," & _
               "iif(val(" & CESSOnAmtSum & ")>0,'" & CESSACNM & "','') as [CessTaxStructureName],0 as [CessTaxAccount],'' as [CessTaxAccountName],0 as [CessTaxPercent],val(" & CESSOnAmtSum & ")  as [CessTaxOnAmount], val(" & CESSAmtSum & ")  as [CessTaxAmount] from( " & _
               " Select distinct iif(product.ITC is null or len(product.ITC)<=0,0,product.ITC) AS ITC, DEBIT.CSNO as no1,'' AS SERIESNAME,  1 as tp, 'DEBIT' AS DocType,DEBIT.INVMODE, DEBIT.creditno as sno,DEBIT.creditdate as sdate, DEBIT.creditno as invno, DEBIT.creditdate as invdate, DEBIT.pcode as PartyCode, party.pname as PartyName, " & _
               " party.bstno, party.STATECODE,  StateMaster.StateName, DEBIT.gross as gross2, product.pno1 as ProductCode,  product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,IIF(product.gstProdCategory IS NULL,1,product.gstProdCategory) AS [ProductCategory], " & _
               " DEBITDETAIL.batchno,DEBITDETAIL.productpos, DEBITDETAIL.quantity as qty,  DEBITDETAIL.quantityfree as frqty, 0 as repqty, DEBITDETAIL.taxtype as taxper, DEBITDETAIL.taxamount as tax,  '' as orderno, Null as orderdate, DEBITDETAIL.discountper, " & _
               " 0 as discountrs, 0 as DisForNet, DEBITDETAIL.rate1 as rate, DEBITDETAIL.orgrate, DEBITDETAIL.status, DEBITDETAIL.scheme,DEBITDETAIL.rate1,DEBITDETAIL.rate2, DEBITDETAIL.mrp,0 as StateType, DEBITDETAIL.RetInvno, DEBITDETAIL.RetInvDate,  " & _
               "  0 as NetRate,(((DEBITDETAIL.quantity*DEBITDETAIL.rate1)-DEBITDETAIL.discount)+DEBITDETAIL.taxamount) as netamt,iif(party.bstno is null or party.bstno='','B2C','B2B') as partytaxnature,party.pancardno,party.Aadhaarno,unit.unitname," & _
               TotalOnAmt & "," & CGSTOnAmt & "," & CGSTAmt & "," & SGSTOnAmt & "," & SGSTAmt & "," & IGSTOnAmt & "," & IGSTAmt & "," & CESSOnAmt & "," & CESSAmt & _
               " from ((((((" & _
               " DEBIT left join DEBIT_TaxAc On DEBIT.Creditno=DEBIT_TaxAc.invno )left join party On DEBIT.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN DEBITDETAIL On (DEBIT_TaxAc.INVNO=DEBITDETAIL.CreditNO And DEBIT_TaxAc.PNO1=DEBITDETAIL.PNO1 And DEBIT_TaxAc.BATCHNO=DEBITDETAIL.BATCHNO And iif(DEBIT_TaxAc.prodpos Is null,0,DEBIT_TaxAc.prodpos)=iif(DEBITDETAIL.productpos Is null,0,DEBITDETAIL.productpos)))  " & _
               " left join product On DEBITDETAIL.pno1=product.pno1) left join PURCHASE on (Debitdetail.retinvno & Debitdetail.retinvdate=purchase.invno & purchase.invdate))left join [unit] on product.unit=[unit].unitno where (party.bstno IS NULL OR  party.bstno = '') AND DEBIT.Creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & _
               "#  " & _
               " group by product.ITC , DEBIT.CSNO,DEBIT.INVMODE, DEBIT.creditno , DEBIT.creditdate , DEBIT.pcode , party.pname ,party.bstno, party.STATECODE,  StateMaster.StateName, DEBIT.gross,product.pno1 ,  product.pname , product.ProdPack , product.producttype,product.gstProdCategory, " & _
               " DEBITDETAIL.batchno,DEBITDETAIL.productpos, DEBITDETAIL.quantity,  DEBITDETAIL.quantityfree , DEBITDETAIL.taxtype , DEBITDETAIL.taxamount, DEBITDETAIL.discountper,DEBITDETAIL.rate1 , DEBITDETAIL.orgrate, DEBITDETAIL.status, DEBITDETAIL.scheme,DEBITDETAIL.rate1,DEBITDETAIL.rate2, " & _
               " DEBITDETAIL.mrp, DEBITDETAIL.RetInvno, DEBITDETAIL.RetInvDate,DEBITDETAIL.discount,party.pancardno,party.Aadhaarno,unit.unitname ) " & _
               " group by  ITC, no1,  tp, DocType,INVMODE,SNO,SDATE, invno, invdate,PartyCode, PartyName, bstno,STATECODE, StateName, gross2, ProductCode,  ProductName, HSNCode, producttype,[ProductCategory], batchno, taxper,  orderno, orderdate, discountper, rate, orgrate,  status,  scheme,rate1,rate2, mrp,StateType, RetInvno,  RetInvDate,   NetRate,partytaxnature,pancardno,Aadhaarno,unitname"

            ' UNION ALL keeps duplicate rows. The two bstno filters cannot both match one party,
            ' so no note is counted twice here.
            unionSQL = " UNION ALL " & vbCrLf & strSQL3 & vbCrLf & " UNION ALL " & vbCrLf & strSQL4
        ElseIf lesscrdr = 1 Then
            ' Same text as the registered debit-note query in the lesscrdr = 3 branch; a change to
            ' one copy has to be made to the other.
            strSQL3 = "Select " & _
               " ITC, no1, " & _
               " tp,1 AS [Operator],2 AS [IsReverseChargeBasis], DocType as [DocumentType],INVMODE,SNO,SDATE, invno, invdate," & _
               "PartyCode as [PartyCode_Ref], PartyName as [PartyName_Ref], bstno,STATECODE, StateName, gross2  as [gross], " & _
               "ProductCode,  ProductName, HSNCode,  producttype," & _
               "[ProductCategory],IIF([ProductCategory]=1,'GST',IIF([ProductCategory]=2,'NIL RATED',IIF([ProductCategory]=3,'EXEMPTED',IIF([ProductCategory]=4,'NONE GST','GST')))) AS [ProductCategoryName], batchno, taxper as [TaxPlan], " & _
               " orderno, orderdate, discountper, rate, orgrate,  status,  scheme,rate1,rate2, mrp,StateType, RetInvno as [InvoiceNo_Ref],  RetInvDate as [InvoiceDate_Ref],  " & _
               " NetRate, partytaxnature,pancardno,Aadhaarno,'' AS [UIDNO],unitname as [UQC],  sum(QTY) as quantity, " & _
               " sum(FRQTY) as freequantity, sum(repqty)  as [RPLQuantity],sum(tax)  as  STAX,sum(discountrs)  as  DISRS, sum(DisForNet)  as disfrnet,  sum(netamt)  as NetAmount," & _
               "iif(val(" & IGSTOnAmtSum & ")>0,'" & IGSTACNM & "','') as [IntegratedTaxStructureName],0 as [IntegratedTaxAccount],'' as [IntegratedTaxAccountName],0 as [IntegratedTaxPercent],val(" & IGSTOnAmtSum & ")  as [IntegratedTaxOnAmount], val(" & IGSTAmtSum & ")  as [IntegratedTaxAmount]," & _
               "iif(val(" & CGSTOnAmtSum & ")>0,'" & CGSTACNM & "','') as [CentralTaxStructureName],0 as [CentralTaxAccount],'' as [CentralTaxAccountName],0 as [CentralTaxPercent],val(" & CGSTOnAmtSum & ")  as [CentralTaxOnAmount], val(" & CGSTAmtSum & ")  as [CentralTaxAmount]," & _
               "iif(val(" & SGSTOnAmtSum & ")>0,'" & SGSTACNM & "','') as [StateTaxStructureName],0 as [StateTaxAccount],'' as [StateTaxAccountName],0 as [StateTaxPercent],val(" & SGSTOnAmtSum & ")  as [StateTaxOnAmount], val(" & SGSTAmtSum & ")  as [StateTaxAmount]," & _
               "iif(val(" & CESSOnAmtSum & ")>0,'" & CESSACNM & "','') as [CessTaxStructureName],0 as [CessTaxAccount],'' as [CessTaxAccountName],0 as [CessTaxPercent],val(" & CESSOnAmtSum & ")  as [CessTaxOnAmount], val(" & CESSAmtSum & ")  as [CessTaxAmount] from( " & _
               " Select distinct iif(product.ITC is null or len(product.ITC)<=0,0,product.ITC) AS ITC, DEBIT.CSNO as no1,'' AS SERIESNAME,  1 as tp, 'DEBIT' AS DocType,DEBIT.INVMODE, DEBIT.creditno as sno,DEBIT.creditdate as sdate, DEBIT.creditno as invno, DEBIT.creditdate as invdate, DEBIT.pcode as PartyCode, party.pname as PartyName, " & _
               " party.bstno, party.STATECODE,  StateMaster.StateName, DEBIT.gross as gross2, product.pno1 as ProductCode,  product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,IIF(product.gstProdCategory IS NULL,1,product.gstProdCategory) AS [ProductCategory], " & _
               " DEBITDETAIL.batchno,DEBITDETAIL.productpos, DEBITDETAIL.quantity as qty,  DEBITDETAIL.quantityfree as frqty, 0 as repqty, DEBITDETAIL.taxtype as taxper, DEBITDETAIL.taxamount as tax,  '' as orderno, Null as orderdate, DEBITDETAIL.discountper, " & _
               " 0 as discountrs, 0 as DisForNet, DEBITDETAIL.rate1 as rate, DEBITDETAIL.orgrate, DEBITDETAIL.status, DEBITDETAIL.scheme,DEBITDETAIL.rate1,DEBITDETAIL.rate2, DEBITDETAIL.mrp,0 as StateType, DEBITDETAIL.RetInvno, DEBITDETAIL.RetInvDate,  " & _
               "  0 as NetRate,(((DEBITDETAIL.quantity*DEBITDETAIL.rate1)-DEBITDETAIL.discount)+DEBITDETAIL.taxamount) As netamt,iif(party.bstno is null or party.bstno='','B2C','B2B') as partytaxnature,party.pancardno,party.Aadhaarno,unit.unitname," & _
               TotalOnAmt & "," & CGSTOnAmt & "," & CGSTAmt & "," & SGSTOnAmt & "," & SGSTAmt & "," & IGSTOnAmt & "," & IGSTAmt & "," & CESSOnAmt & "," & CESSAmt & _
               " from ((((((" & _
               " DEBIT left join DEBIT_TaxAc On DEBIT.Creditno=DEBIT_TaxAc.invno )left join party On DEBIT.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN DEBITDETAIL On (DEBIT_TaxAc.INVNO=DEBITDETAIL.CreditNO And DEBIT_TaxAc.PNO1=DEBITDETAIL.PNO1 And DEBIT_TaxAc.BATCHNO=DEBITDETAIL.BATCHNO And iif(DEBIT_TaxAc.prodpos Is null,0,DEBIT_TaxAc.prodpos)=iif(DEBITDETAIL.productpos Is null,0,DEBITDETAIL.productpos)))  " & _
               " left join product On DEBITDETAIL.pno1=product.pno1) left join PURCHASE on (Debitdetail.retinvno & Debitdetail.retinvdate=purchase.invno & purchase.invdate))left join [unit] on product.unit=[unit].unitno where party.bstno <>'' AND DEBIT.Creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & _
               "# and  DEBITDETAIL.quantity>0 " & _
               " group by product.ITC , DEBIT.CSNO,DEBIT.INVMODE, DEBIT.creditno , DEBIT.creditdate , DEBIT.pcode , party.pname ,party.bstno, party.STATECODE,  StateMaster.StateName, DEBIT.gross,product.pno1 ,  product.pname , product.ProdPack , product.producttype,product.gstProdCategory, " & _
               " DEBITDETAIL.batchno,DEBITDETAIL.productpos, DEBITDETAIL.quantity,  DEBITDETAIL.quantityfree , DEBITDETAIL.taxtype , DEBITDETAIL.taxamount, DEBITDETAIL.discountper,DEBITDETAIL.rate1 , DEBITDETAIL.orgrate, DEBITDETAIL.status, DEBITDETAIL.scheme,DEBITDETAIL.rate1,DEBITDETAIL.rate2, " & _
               " DEBITDETAIL.mrp, DEBITDETAIL.RetInvno, DEBITDETAIL.RetInvDate,DEBITDETAIL.discount,party.pancardno,party.Aadhaarno,unit.unitname ) " & _
               " group by  ITC, no1,  tp, DocType,INVMODE,SNO,SDATE, invno, invdate,PartyCode, PartyName, bstno,STATECODE, StateName, gross2, ProductCode,  ProductName, HSNCode, producttype,[ProductCategory], batchno, taxper,  orderno, orderdate, discountper, rate, orgrate,  status,  scheme,rate1,rate2, mrp,StateType, RetInvno,  RetInvDate,   NetRate,partytaxnature,pancardno,Aadhaarno,unitname"

            ' Each unionSQL value begins with " UNION ALL " so it can follow strSQL1 directly.
            ' vbCrLf only separates the parts and is whitespace to the SQL parser.
            unionSQL = " UNION ALL " & vbCrLf & strSQL3
        ElseIf lesscrdr = 2 Then
            ' Same text as the unregistered debit-note query in the lesscrdr = 3 branch; a change
            ' to one copy has to be made to the other.
            strSQL4 = "Select " & _
               " ITC, no1, " & _
               " tp,1 AS [Operator],2 AS [IsReverseChargeBasis], DocType as [DocumentType],INVMODE,SNO,SDATE, invno, invdate," & _
               "PartyCode as [PartyCode_Ref], PartyName as [PartyName_Ref], bstno,STATECODE, StateName, gross2  as [gross], " & _
               "ProductCode,  ProductName, HSNCode,  producttype," & _
               "[ProductCategory],IIF([ProductCategory]=1,'GST',IIF([ProductCategory]=2,'NIL RATED',IIF([ProductCategory]=3,'EXEMPTED',IIF([ProductCategory]=4,'NONE GST','GST')))) AS [ProductCategoryName], batchno, taxper as [TaxPlan], " & _
               " orderno, orderdate, discountper, rate, orgrate,  status,  scheme,rate1,rate2, mrp,StateType, RetInvno as [InvoiceNo_Ref],  RetInvDate as [InvoiceDate_Ref],  " & _
               " NetRate, partytaxnature,pancardno,Aadhaarno,'' AS [UIDNO],unitname as [UQC],  sum(QTY) as quantity, " & _
               " sum(FRQTY) as freequantity, sum(repqty)  as [RPLQuantity],sum(tax)  as  STAX,sum(discountrs)  as  DISRS, sum(DisForNet)  as disfrnet,  sum(netamt) as NetAmount," & _
               "iif(val(" & IGSTOnAmtSum & ")>0,'" & IGSTACNM & "','') as [IntegratedTaxStructureName],0 as [IntegratedTaxAccount],'' as [IntegratedTaxAccountName],0 as [IntegratedTaxPercent],val(" & IGSTOnAmtSum & ")  as [IntegratedTaxOnAmount], val(" & IGSTAmtSum & ")  as [IntegratedTaxAmount]," & _
               "iif(val(" & CGSTOnAmtSum & ")>0,'" & CGSTACNM & "','') as [CentralTaxStructureName],0 as [CentralTaxAccount],'' as [CentralTaxAccountName],0 as [CentralTaxPercent],val(" & CGSTOnAmtSum & ")  as [CentralTaxOnAmount], val(" & CGSTAmtSum & ")  as [CentralTaxAmount]," & _
               "iif(val(" & SGSTOnAmtSum & ")>0,'" & SGSTACNM & "','') as [StateTaxStructureName],0 as [StateTaxAccount],'' as [StateTaxAccountName],0 as [StateTaxPercent],val(" & SGSTOnAmtSum & ")  as [StateTaxOnAmount], val(" & SGSTAmtSum & ")  as [StateTaxAmount]," & _
               "iif(val(" & CESSOnAmtSum & ")>0,'" & CESSACNM & "','') as [CessTaxStructureName],0 as [CessTaxAccount],'' as [CessTaxAccountName],0 as [CessTaxPercent],val(" & CESSOnAmtSum & ")  as [CessTaxOnAmount], val(" & CESSAmtSum & ")  as [CessTaxAmount] from( " & _
               " Select distinct iif(product.ITC is null or len(product.ITC)<=0,0,product.ITC) AS ITC, DEBIT.CSNO as no1,'' AS SERIESNAME,  1 as tp, 'DEBIT' AS DocType,DEBIT.INVMODE, DEBIT.creditno as sno,DEBIT.creditdate as sdate, DEBIT.creditno as invno, DEBIT.creditdate as invdate, DEBIT.pcode as PartyCode, party.pname as PartyName, " & _
               " party.bstno, party.STATECODE,  StateMaster.StateName, DEBIT.gross as gross2, product.pno1 as ProductCode,  product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,IIF(product.gstProdCategory IS NULL,1,product.gstProdCategory) AS [ProductCategory], " & _
               " DEBITDETAIL.batchno,DEBITDETAIL.productpos, DEBITDETAIL.quantity as qty,  DEBITDETAIL.quantityfree as frqty, 0 as repqty, DEBITDETAIL.taxtype as taxper, DEBITDETAIL.taxamount as tax,  '' as orderno, Null as orderdate, DEBITDETAIL.discountper, " & _
               " 0 as discountrs, 0 as DisForNet, DEBITDETAIL.rate1 as rate, DEBITDETAIL.orgrate, DEBITDETAIL.status, DEBITDETAIL.scheme,DEBITDETAIL.rate1,DEBITDETAIL.rate2, DEBITDETAIL.mrp,0 as StateType, DEBITDETAIL.RetInvno, DEBITDETAIL.RetInvDate,  " & _
               "  0 as NetRate,(((DEBITDETAIL.quantity*DEBITDETAIL.rate1)-DEBITDETAIL.discount)+DEBITDETAIL.taxamount) as netamt,iif(party.bstno is null or party.bstno='','B2C','B2B') as partytaxnature,party.pancardno,party.Aadhaarno,unit.unitname," & _
               TotalOnAmt & "," & CGSTOnAmt & "," & CGSTAmt & "," & SGSTOnAmt & "," & SGSTAmt & "," & IGSTOnAmt & "," & IGSTAmt & "," & CESSOnAmt & "," & CESSAmt & _
               " from ((((((" & _
               " DEBIT left join DEBIT_TaxAc On DEBIT.Creditno=DEBIT_TaxAc.invno )left join party On DEBIT.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN DEBITDETAIL On (DEBIT_TaxAc.INVNO=DEBITDETAIL.CreditNO And DEBIT_TaxAc.PNO1=DEBITDETAIL.PNO1 And DEBIT_TaxAc.BATCHNO=DEBITDETAIL.BATCHNO And iif(DEBIT_TaxAc.prodpos Is null,0,DEBIT_TaxAc.prodpos)=iif(DEBITDETAIL.productpos Is null,0,DEBITDETAIL.productpos)))  " & _
               " left join product On DEBITDETAIL.pno1=product.pno1) left join PURCHASE on (Debitdetail.retinvno & Debitdetail.retinvdate=purchase.invno & purchase.invdate))left join [unit] on product.unit=[unit].unitno where (party.bstno IS NULL OR  party.bstno = '') AND DEBIT.Creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & _
               "#  " & _
               " group by product.ITC , DEBIT.CSNO,DEBIT.INVMODE, DEBIT.creditno , DEBIT.creditdate , DEBIT.pcode , party.pname ,party.bstno, party.STATECODE,  StateMaster.StateName, DEBIT.gross,product.pno1 ,  product.pname , product.ProdPack , product.producttype,product.gstProdCategory, " & _
               " DEBITDETAIL.batchno,DEBITDETAIL.productpos, DEBITDETAIL.quantity,  DEBITDETAIL.quantityfree , DEBITDETAIL.taxtype , DEBITDETAIL.taxamount, DEBITDETAIL.discountper,DEBITDETAIL.rate1 , DEBITDETAIL.orgrate, DEBITDETAIL.status, DEBITDETAIL.scheme,DEBITDETAIL.rate1,DEBITDETAIL.rate2, " & _
               " DEBITDETAIL.mrp, DEBITDETAIL.RetInvno, DEBITDETAIL.RetInvDate,DEBITDETAIL.discount,party.pancardno,party.Aadhaarno,unit.unitname ) " & _
               " group by  ITC, no1,  tp, DocType,INVMODE,SNO,SDATE, invno, invdate,PartyCode, PartyName, bstno,STATECODE, StateName, gross2, ProductCode,  ProductName, HSNCode, producttype,[ProductCategory], batchno, taxper,  orderno, orderdate, discountper, rate, orgrate,  status,  scheme,rate1,rate2, mrp,StateType, RetInvno,  RetInvDate,   NetRate,partytaxnature,pancardno,Aadhaarno,unitname"

            ' With lesscrdr = 2, strSQL3 stays empty, so only the unregistered notes follow the
            ' purchases.
            unionSQL = " UNION ALL " & vbCrLf & strSQL4
        End If

        strJournal = ""

        ' Reverse-charge journal entries are emitted as tp 4 with DocType 'PURREVERCE'. A row
        ' needs a Dr journal detail line, ReverseChargeBasis = 1, mdate in range and a positive
        ' quantity. The party comes from the journal detail line, and gross and net amount both
        ' come from MJOURNAL.ReverseChargeBasisAmount.
        strJournal = "Select " & _
               " ITC, no1, " & _
               " tp,1 AS [Operator],2 AS [IsReverseChargeBasis], DocType as [DocumentType],INVMODE,SNO,SDATE, invno, invdate," & _
               "PartyCode as [PartyCode_Ref], PartyName as [PartyName_Ref], bstno,STATECODE, StateName, gross, " & _
               "ProductCode,  ProductName, HSNCode,  producttype," & _
               "[ProductCategory],IIF([ProductCategory]=1,'GST',IIF([ProductCategory]=2,'NIL RATED',IIF([ProductCategory]=3,'EXEMPTED',IIF([ProductCategory]=4,'NONE GST','GST')))) AS [ProductCategoryName], batchno, taxper as [TaxPlan], " & _
               " orderno, orderdate, discountper, rate, orgrate,  status,  scheme,rate1,rate2, mrp,StateType, RetInvno as [InvoiceNo_Ref],  RetInvDate as [InvoiceDate_Ref],  " & _
               " NetRate, partytaxnature,pancardno,Aadhaarno,'' AS [UIDNO],''  as [UQC],  sum(QTY) as quantity, " & _
               " sum(FRQTY) as freequantity, sum(repqty) As [RPLQuantity],sum(tax) As  STAX,sum(discountrs) As  DISRS, sum(DisForNet) As disfrnet,  sum(netamt) As NetAmount," & _
               "iif(val(" & IGSTOnAmtSum & ")>0,'" & IGSTACNM & "','') as [IntegratedTaxStructureName],0 as [IntegratedTaxAccount],'' as [IntegratedTaxAccountName],0 as [IntegratedTaxPercent],val(" & IGSTOnAmtSum & ") as [IntegratedTaxOnAmount], val(" & IGSTAmtSum & ") as [IntegratedTaxAmount]," & _
               "iif(val(" & CGSTOnAmtSum & ")>0,'" & CGSTACNM & "','') as [CentralTaxStructureName],0 as [CentralTaxAccount],'' as [CentralTaxAccountName],0 as [CentralTaxPercent],val(" & CGSTOnAmtSum & ") as [CentralTaxOnAmount], val(" & CGSTAmtSum & ") as [CentralTaxAmount]," & _
               "iif(val(" & SGSTOnAmtSum & ")>0,'" & SGSTACNM & "','') as [StateTaxStructureName],0 as [StateTaxAccount],'' as [StateTaxAccountName],0 as [StateTaxPercent],val(" & SGSTOnAmtSum & ") as [StateTaxOnAmount], val(" & SGSTAmtSum & ") as [StateTaxAmount]," & _
               "iif(val(" & CESSOnAmtSum & ")>0,'" & CESSACNM & "','') as [CessTaxStructureName],0 as [CessTaxAccount],'' as [CessTaxAccountName],0 as [CessTaxPercent],val(" & CESSOnAmtSum & ") as [CessTaxOnAmount], val(" & CESSAmtSum & ") as [CessTaxAmount] from( " & _
               " SELECT distinct iif(productServe.ITC is null or len(productServe.ITC)<=0,0,productServe.ITC) AS ITC, MJOURNAL.AutoInc as no1, 4 as tp, 'PURREVERCE' AS DocType,'' as INVMODE, MJOURNAL.mno as sno, MJOURNAL.mdate as sdate, MJOURNAL.mno as invno, MJOURNAL.mdate as invdate, party.pcode as PartyCode, party.pname as PartyName, " & _
               " party.bstno, party.STATECODE, statemaster.StateName, MJOURNAL.ReverseChargeBasisAmount as gross, ProductServe.itemno as ProductCode,  ProductServe.itemname As ProductName, ProductServe.ProdPack As HSNCode, '' as producttype,IIF(ProductServe.gstProdCategory IS NULL,1,ProductServe.gstProdCategory) AS [ProductCategory], " & _
               " mjournalrevchargedetail.batchno,mjournalrevchargedetail.productpos,  mjournalrevchargedetail.quantity as qty, mjournalrevchargedetail.freequantity as frqty, 0 As repqty, mjournalrevchargedetail.taxplan as taxper, mjournalrevchargedetail.taxamt as tax, '' as orderno, null As orderdate, mjournalrevchargedetail.discountper, " & _
               " 0 As discountrs, 0 As DisForNet, mjournalrevchargedetail.purchaserate as  rate, 0 as orgrate, '' as status, '' as scheme,0 as rate1,0 as rate2,  mjournalrevchargedetail.mrp, 0 As StateType,  '' as RetInvno, Null as RetInvDate,  " & _
               " 0 As netrate,MJOURNAL.ReverseChargeBasisAmount As netamt,party.partytype as partytaxnature,party.pancardno,party.Aadhaarno," & _
               TotalOnAmt & "," & CGSTOnAmt & "," & CGSTAmt & "," & SGSTOnAmt & "," & SGSTAmt & "," & IGSTOnAmt & "," & IGSTAmt & "," & CESSOnAmt & "," & CESSAmt & _
               " from (((((( " & _
               " MJOURNAL left join MJOURNALREV_TaxAc on MJOURNAL.mno=MJOURNALREV_TaxAc.INVNO ) LEFT JOIN Mjournaldetail ON Mjournal.mno = Mjournaldetail.mno) LEFT JOIN mjournalrevchargedetail ON (MJOURNALREV_TaxAc.INVNO=mjournalrevchargedetail.sNO AND MJOURNALREV_TaxAc.PNO1=mjournalrevchargedetail.PNO1 AND MJOURNALREV_TaxAc.BATCHNO=mjournalrevchargedetail.BATCHNO and iif(MJOURNALREV_TaxAc.prodpos is null,0,MJOURNALREV_TaxAc.prodpos)=iif(mjournalrevchargedetail.productpos is null,0,mjournalrevchargedetail.productpos))) " & _
               " LEFT JOIN ProductServe ON mjournalrevchargedetail.pno1 = ProductServe.Itemno) LEFT JOIN party ON Mjournaldetail.pcode = party.pcode) LEFT JOIN StateMaster ON party.statecode = StateMaster.StateCode) " & _
               " where Mjournaldetail.acctype='Dr' and Mjournal.ReverseChargeBasis = 1 and MJOURNAL.mdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & _
               "#  AND mjournalrevchargedetail.quantity > 0 " & _
               " group by ProductServe.ITC , MJOURNAL.AutoInc, MJOURNAL.mno, MJOURNAL.mdate, party.pcode , party.pname,party.bstno, party.STATECODE, statemaster.StateName,party.partytype,party.pancardno,party.Aadhaarno, MJOURNAL.ReverseChargeBasisAmount, ProductServe.itemno,  ProductServe.itemname , ProductServe.ProdPack ,ProductServe.gstProdCategory, mjournalrevchargedetail.batchno,mjournalrevchargedetail.productpos, mjournalrevchargedetail.quantity ,mjournalrevchargedetail.freequantity, " & _
               " mjournalrevchargedetail.taxplan, mjournalrevchargedetail.taxamt,  mjournalrevchargedetail.discountper, mjournalrevchargedetail.purchaserate , mjournalrevchargedetail.mrp ) as mrsql3 " & _
               " left join (select taxname,first(LessPerOnAmt) as lponamt, sum(txpercnt) as taxwprcnt from ( " & _
               " select distinct  taxplan.taxname,taxplan.LessPerOnAmt,taxplan.orderby,iif((taxplanstructure.GSTTYPE=0 or taxplanstructure.GSTTYPE=1 or taxplanstructure.GSTTYPE=2),taxplan.percent,0) as txpercnt  ,party.pname as tx, " & _
               " taxplanstructure.GSTTYPE from ( " & _
               " taxplan inner join party on taxplan.account=party.pcode) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby) " & _
               " group by taxname) as mrsql4 on mrsql3.taxper=mrsql4.taxname group by  ITC, no1,  tp, DocType,INVMODE,sno,sdate, invno, invdate,PartyCode, PartyName, bstno,STATECODE, StateName, gross, ProductCode,  ProductName, HSNCode, producttype,[ProductCategory], batchno, taxper,  orderno, orderdate, discountper, rate, orgrate,  status,  scheme,rate1,rate2, mrp,StateType, RetInvno,  RetInvDate,  NetRate,partytaxnature,pancardno,Aadhaarno ORDER BY SDATE,NO1,ProductName,batchno"

        ' Reverse-charge vouchers are emitted as tp 3. Unlike strVoucher, this text requires
        ' ReverseChargeBasis = 1 and has neither the product-category nor the voucherstate filter.
        ' Gross comes from voucher.TotalAmt and net amount from ReverseChargeBasisAmount, with the
        ' party taken from the Dr detail line.
        strVoucherRev = "Select " & _
               " ITC, no1, " & _
               " tp,1 AS [Operator],2 AS [IsReverseChargeBasis], DocType as [DocumentType],INVMODE,SNO,SDATE, invno, invdate," & _
               "PartyCode as [PartyCode_Ref], PartyName as [PartyName_Ref], bstno,STATECODE, StateName, gross, " & _
               "ProductCode,  ProductName, HSNCode,  producttype," & _
               "[ProductCategory],IIF([ProductCategory]=1,'GST',IIF([ProductCategory]=2,'NIL RATED',IIF([ProductCategory]=3,'EXEMPTED',IIF([ProductCategory]=4,'NONE GST','GST')))) AS [ProductCategoryName], batchno, taxper as [TaxPlan], " & _
               " orderno, orderdate, discountper, rate, orgrate,  status,  scheme,rate1,rate2, mrp,StateType, RetInvno as [InvoiceNo_Ref],  RetInvDate as [InvoiceDate_Ref],  " & _
               " NetRate, partytaxnature,pancardno,Aadhaarno,'' AS [UIDNO],'' as [UQC],  sum(QTY) as quantity, " & _
               " sum(FRQTY) as freequantity, sum(repqty) As [RPLQuantity],sum(tax) As  STAX,sum(discountrs) As  DISRS, sum(DisForNet) As disfrnet,  sum(netamt) As NetAmount," & _
               "iif(val(" & IGSTOnAmtSum & ")>0,'" & IGSTACNM & "','') as [IntegratedTaxStructureName],0 as [IntegratedTaxAccount],'' as [IntegratedTaxAccountName],0 as [IntegratedTaxPercent],val(" & IGSTOnAmtSum & ") as [IntegratedTaxOnAmount], val(" & IGSTAmtSum & ") as [IntegratedTaxAmount]," & _
               "iif(val(" & CGSTOnAmtSum & ")>0,'" & CGSTACNM & "','') as [CentralTaxStructureName],0 as [CentralTaxAccount],'' as [CentralTaxAccountName],0 as [CentralTaxPercent],val(" & CGSTOnAmtSum & ") as [CentralTaxOnAmount], val(" & CGSTAmtSum & ") as [CentralTaxAmount]," & _
               "iif(val(" & SGSTOnAmtSum & ")>0,'" & SGSTACNM & "','') as [StateTaxStructureName],0 as [StateTaxAccount],'' as [StateTaxAccountName],0 as [StateTaxPercent],val(" & SGSTOnAmtSum & ") as [StateTaxOnAmount], val(" & SGSTAmtSum & ") as [StateTaxAmount]," & _
               "iif(val(" & CESSOnAmtSum & ")>0,'" & CESSACNM & "','') as [CessTaxStructureName],0 as [CessTaxAccount],'' as [CessTaxAccountName],0 as [CessTaxPercent],val(" & CESSOnAmtSum & ") as [CessTaxOnAmount], val(" & CESSAmtSum & ") as [CessTaxAmount] from( " & _
               " SELECT distinct iif(productServe.ITC is null or len(productServe.ITC)<=0,0,productServe.ITC) AS ITC, voucher.CSNO as no1, 3 as tp, 'PURREVERCE' AS DocType,'' as INVMODE, voucher.mno as sno, voucher.mdate as sdate, voucher.mno as invno, voucher.mdate as invdate, voucherdetail.pcode as PartyCode, party.pname as PartyName, " & _
               " party.bstno, party.STATECODE, StateMaster.StateName, voucher.TotalAmt as gross, ProductServe.itemno as ProductCode,  ProductServe.itemname As ProductName, ProductServe.ProdPack As HSNCode, '' as producttype,IIF(ProductServe.gstProdCategory IS NULL,1,ProductServe.gstProdCategory) AS [ProductCategory], " & _
               " voucherrevchargedetail.batchno,voucherrevchargedetail.productpos,  voucherrevchargedetail.quantity as qty, voucherrevchargedetail.freequantity as frqty, 0 As repqty, voucherrevchargedetail.taxplan as taxper, voucherrevchargedetail.taxamt as tax, '' as orderno, null As orderdate, voucherrevchargedetail.discountper, " & _
               " 0 As discountrs, 0 As DisForNet, voucherrevchargedetail.purchaserate as  rate, 0 as orgrate, '' as status, '' as scheme,0 as rate1,0 as rate2,  voucherrevchargedetail.mrp, 0 As StateType,  '' as RetInvno, Null as RetInvDate,  " & _
               " 0 As netrate,voucher.ReverseChargeBasisAmount As netamt,party.partytype as partytaxnature,party.pancardno,party.Aadhaarno," & _
               TotalOnAmt & "," & CGSTOnAmt & "," & CGSTAmt & "," & SGSTOnAmt & "," & SGSTAmt & "," & IGSTOnAmt & "," & IGSTAmt & "," & CESSOnAmt & "," & CESSAmt & _
               " from (((((( " & _
               " VOUCHER left join VOUCHERREV_TaxAc on voucher.mno=VOUCHERREV_TaxAc.INVNO) LEFT JOIN voucherdetail ON voucher.mno = voucherdetail.mno) LEFT JOIN voucherrevchargedetail ON  (VOUCHERREV_TaxAc.INVNO=voucherrevchargedetail.SNO AND VOUCHERREV_TaxAc.PNO1=voucherrevchargedetail.PNO1 AND VOUCHERREV_TaxAc.BATCHNO=voucherrevchargedetail.BATCHNO and iif(VOUCHERREV_TaxAc.prodpos is null,0,VOUCHERREV_TaxAc.prodpos)=iif(voucherrevchargedetail.productpos is null,0,voucherrevchargedetail.productpos))) " & _
               " LEFT JOIN ProductServe ON voucherrevchargedetail.pno1 = ProductServe.Itemno) LEFT JOIN party ON voucherdetail.pcode = party.pcode) LEFT JOIN StateMaster ON party.statecode = StateMaster.StateCode) " & _
               " where voucherdetail.acctype='Dr' and voucher.ReverseChargeBasis = 1 and  voucher.mdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & _
               "#  AND voucherrevchargedetail.quantity > 0 " & _
               " group by ProductServe.ITC , voucher.CSNO, voucher.mno, voucher.mdate,voucherdetail.pcode , party.pname ,  party.bstno, party.STATECODE, StateMaster.StateName,party.partytype,party.pancardno,party.Aadhaarno, voucher.TotalAmt, voucher.ReverseChargeBasisAmount, ProductServe.itemno,  ProductServe.itemname , ProductServe.ProdPack ,ProductServe.gstProdCategory, voucherrevchargedetail.batchno,voucherrevchargedetail.productpos, voucherrevchargedetail.quantity ,voucherrevchargedetail.freequantity, " & _
               " voucherrevchargedetail.taxplan, voucherrevchargedetail.taxamt,  voucherrevchargedetail.discountper, voucherrevchargedetail.purchaserate , voucherrevchargedetail.mrp )as mrsql3 " & _
               " left join (select taxname,first(LessPerOnAmt) as lponamt, sum(txpercnt) as taxwprcnt from ( " & _
               " select distinct  taxplan.taxname,taxplan.LessPerOnAmt,taxplan.orderby,iif((taxplanstructure.GSTTYPE=0 or taxplanstructure.GSTTYPE=1 or taxplanstructure.GSTTYPE=2),taxplan.percent,0) as txpercnt  ,party.pname as tx, " & _
               " taxplanstructure.GSTTYPE from ( " & _
               " taxplan inner join party on taxplan.account=party.pcode) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby) " & _
               " group by taxname) as mrsql4 on mrsql3.taxper=mrsql4.taxname group by  ITC, no1,  tp, DocType,INVMODE,sno,sdate, invno, invdate,PartyCode, PartyName, bstno,STATECODE, StateName, gross, ProductCode,  ProductName, HSNCode, producttype,[ProductCategory], batchno, taxper,  orderno, orderdate, discountper, rate, orgrate,  status,  scheme,rate1,rate2, mrp,StateType, RetInvno,  RetInvDate,  NetRate,partytaxnature,pancardno,Aadhaarno ORDER BY SDATE,NO1,ProductName,batchno"

        ' TP picks what is returned. ALL and INVOICES+DEBIT give purchases plus whatever debit
        ' notes lesscrdr appended, and only ALL adds the tp, invoice date, no1 ordering. INVOICES
        ' gives purchases alone, and RTI gives only reverse-charge purchases. Any other value
        ' leaves sql as an empty string.
        strOrder = " order by tp,invdate,no1"
        ' The choices differ only in which finished texts are concatenated. Nothing built above is
        ' recomputed here, so the tax columns are identical whichever TP is chosen.
        If TP = "ALL" Then
            sql = strSQL1 & unionSQL & strOrder
        ElseIf TP = "INVOICES" Then
            ' INVOICES appends neither unionSQL nor strOrder, so lesscrdr has no effect on it.
            sql = strSQL1 & " order by invdate,no1"
        ElseIf TP = "DEBITCREDIT" Then
            sql = strSQL2 & " order by creditdate,debit.CSNO"
        ElseIf TP = "RTI" Then
            sql = strRevPurchase & " order by sdate,purchase.AutoInc"
        ElseIf TP = "INVOICES+DEBIT" Then
            ' INVOICES+DEBIT gives the ALL text without the trailing strOrder.
            sql = strSQL1 & unionSQL
        End If

        ' The fill goes into the shared dtMain table and replaces whatever it held. If the fill
        ' raises an error, On Error Resume Next skips the assignment and dtMain keeps its previous
        ' contents.
        dtMain = pmsFillTable(sql, asCon)
        ' The name is set after every fill, whichever query produced the rows.
        dtMain.TableName = "PurchaseTable"
        ' The loop only rewrites UQC values and never adds or removes rows, so the indexes stay
        ' valid. Rows.Count is read once when the For starts. ToString turns a DBNull UQC into ""
        ' before it reaches findstr.
        For j As Integer = 0 To dtMain.Rows.Count - 1
            ' UQC comes back from the query as the raw unit name and is rewritten in place, row by
            ' row, through findstr after the fill. Branches that emit '' as UQC pass an empty
            ' string.
            dtMain.Rows(j)("UQC") = findstr(dtMain.Rows(j)("UQC").ToString)
        Next

    End Sub

End Class
