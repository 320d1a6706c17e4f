' Builds the B2CS detail section of a GST report. It covers sales to parties with no GSTIN, summed
' by place of supply and tax rate, and can be netted against credit-note returns. The sub first
' reads the unregistered-invoice threshold and the tax ledger accounts, turning each ledger into
' SQL sum expressions over per-ledger columns named from its code and name. Those expressions are
' spliced into Access SQL over the sale tables, and over the credit tables when b2cscdnr is set.
' The result is stored in the shared gsthsn dataset as "B2CS DETAIL"; when pflag is set, it is
' also copied into dtMain from row 3, with totals on row 1.
Imports System.Data.OleDb

Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' The result goes into gsthsn, and also into dtMain when pflag is True. The exclusion flags
    ''' only choose which extra gstProdCategory values join categories 0, 1 and null in the product
    ''' filter. FromDate and ToDate are overwritten below, so the passed values never reach the SQL.
    ''' </summary>
    Friend Sub MR_B2CSGSTREPORT_Vr1_5(dtMain As DataTable, FromDate As Date, ToDate As Date, prjname As String, asCon As OleDbConnection, Optional useCusParty As Boolean = True, Optional b2cscdnr As Boolean = False, Optional ExNilAll As Boolean = False, Optional ExNilHsn As Boolean = False, Optional ExAll As Boolean = False, Optional ExHsn As Boolean = False, Optional NilAll As Boolean = False, Optional NilHsn As Boolean = False, Optional NonGstAll As Boolean = False, Optional NonGstHsn As Boolean = False, Optional NonOpt As Boolean = False, Optional pflag As Boolean = False)
        ' Any statement that raises is skipped and execution goes on. A failed query therefore
        ' leaves its table empty instead of stopping the report.
        On Error Resume Next
        Dim dtCsv As New DataTable
        Dim dtclass As New DataTable
        Dim dtClassComp As New DataTable
        Dim dtTax As New DataTable
        Dim drNew As DataRow
        Dim i As Integer, cnt As Integer
        Dim gCondstr As String, gCondstrs As String, gCondstrs1 As String, SQL As String, sqlhsn As String, ContineousDoc As String
        Dim vCaption As String, vWidth As String, vMode As String
        Dim TaxAccount As New DataTable, Prefix As New DataTable, StateName As New DataTable, Unit As New DataTable, dtParty7a As New DataTable
        Dim a As Integer, series As Integer, vStr As String = "", CriteriaNilExst As String = ""
        Dim dv As New DataView, dtCrate As New DataTable
        Dim dtInvno As String, dtStaxType As String, dtPartyType As String, dtpos As String, dtpos1 As String, hsnc As String, pop As String, pos As String
        Dim isinvnof As String, orimp As Integer = 0, tdcs As Integer = 0, cgstloop As Boolean = False, uamt As Double = 0
        Dim cstcgst As String, cstsgst As String, cstigst As String, cstcess As String, cstrate As String, totalg As String, cnt1 As Integer, chk As Integer
        Dim csttxbl As String, cstcess1 As String, cstcgst1 As String, cstsgst1 As String, cstigst1 As String, dtlacc As String, dtsgst As String, dtcgst As String, dtigst As String, dtcess As String
        Dim ks As Integer, dtlacc1 As String, dtsgst1 As String, dtcgst1 As String, dtigst1 As String, dtcess1 As String
        Dim dtPartyCodeL As Long, ProdCode1(), sgst1(), cgst1(), igst1(), cess1() As String
        Dim sgst11 As String, cgst11 As String, igst11 As String, cess11 As String
        Dim szSgstAcc As String, szCgstAcc As String, szIgstAcc As String, szCessAcc As String
        Dim dtNTP As Long, dtNIP As Long
        Dim dtWTNT As New DataTable

        If b2cscdnr = True Then
            tdcs = 1
        End If

        'Load taxplan
        dtclass = pmsFillTable("Select * from taxplan", asCon)

        ' Reads the invoice value limit for interstate unregistered sales. A missing row, or a
        ' value that Val reads as 0 or less, falls back to 250000. For example, FieldValue1 "0"
        ' gives uamt = 250000.
        SQL = "Select FieldValue1 as ugross from parameter2 where ucase(FieldName1)='GSTUNREGINVOICEVALUE'"
        dtTax = pmsFillTable(SQL, asCon)
        If dtTax.Rows.Count > 0 Then
            If Val(dtTax.Rows(0)("ugross")) > 0 Then
                uamt = dtTax.Rows(0)("ugross")
                dtTax.Dispose()
            Else
                uamt = 250000
            End If
        Else
            uamt = 250000
        End If

        dtClassComp = pmsFillTable("select * from taxplanstructure", asCon)

        StateName = pmsFillTable("select * from Party", asCon)
        ' The first Company row's STATECODE is treated as the home state. Every query below
        ' compares the party's state code against it to choose the gross-value rule.
        Unit = pmsFillTable("select * from Company", asCon)

        Dim dtRow() As DataRow = Nothing
        Dim dtPartyCod1 As String = ""
        ' The report period always comes from these shared values, replacing whatever dates the
        ' caller passed.
        FromDate = JK_ModCommonForAll.P_Dt1
        ToDate = JK_ModCommonForAll.P_Dt2
        series = 1
        gCondstrs = ""
        cnt = 0
        ' With useCusParty, a selection form is shown for the project type. If the form reports
        ' JK_Close, the sub exits before anything is built.
        If useCusParty = True Then
            If UCase(prjname) = "PMS" Or UCase(prjname) = "JMS" Then
                vStr = "|SL|SALE,TRANSFEROUT"
                vCaption = "Select All"
                vWidth = "1000"
                vMode = "1"
                ''load customer party
                JK_LoadCusparty(vStr, 1, vCaption, vWidth, vMode, 1, asCon, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)
                If JK_FrmCusparty.JK_Close Then Exit Sub
                ' Grid rows 0 and 1 are the two document types listed in vStr. Both ticked gives
                ' series 3, only row 0 gives 1, and only row 1 gives 2. If neither is ticked,
                ' series keeps its default of 1.
                If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True And JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                    series = 3
                Else
                    If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
                        series = 1
                    ElseIf JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                        series = 2
                    End If
                End If
                JK_FrmCusparty.Close()
            ElseIf UCase(prjname) = "TRA" Then
                vStr = "|SL|BILL,CONSIGNMENT"
                vCaption = "Select All"
                vWidth = "1000"
                vMode = "1"
                ''load customer party
                JK_LoadCusparty(vStr, 1, vCaption, vWidth, vMode, 1, asCon, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)
                If JK_FrmCusparty.JK_Close Then Exit Sub
                If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True And JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                    series = 3
                Else
                    If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
                        series = 1
                    ElseIf JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                        series = 2
                    End If
                End If
                JK_FrmCusparty.Close()
            ElseIf UCase(prjname) = "HMS" Then
                vStr = "|SL|CHECKOUT,RESTAURENT,FOOD&SERVICE"
                vCaption = "Select All"
                vWidth = "1000"
                vMode = "1"
                ''load customer party
                JK_LoadCusparty(vStr, 1, vCaption, vWidth, vMode, 1, asCon, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)
                If JK_FrmCusparty.JK_Close Then Exit Sub
                ' For HMS the three ticks are packed into cnt like bits: row 0 counts 4, row 1
                ' counts 2 and row 2 counts 1. Rows 0 and 2 ticked give 5. No ticks give 7, the
                ' same as all three.
                If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
                    If JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                        If JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True Then
                            cnt = 7
                        Else
                            cnt = 6
                        End If
                    Else
                        If JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True Then
                            cnt = 5
                        Else
                            cnt = 4
                        End If
                    End If
                Else
                    If JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                        If JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True Then
                            cnt = 3
                        Else
                            cnt = 2
                        End If
                    Else
                        If JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True Then
                            cnt = 1
                        Else
                            cnt = 7
                        End If
                    End If
                End If
                JK_FrmCusparty.Close()
            End If
        Else
            ' Without the selection form, PMS, JMS and TRA use series 1 and HMS uses cnt 7,
            ' matching "all selected" for HMS.
            If UCase(prjname) = "PMS" Or UCase(prjname) = "JMS" Or UCase(prjname) = "TRA" Then
                series = 1
            ElseIf UCase(prjname) = "HMS" Then
                cnt = 7
            End If
        End If
        Dim dtCond As New DataTable
        Dim dtCond1 As New DataTable
        Dim dtCond2 As New DataTable
        Dim dtCond1and2 As New DataTable
        Dim dtExcl As New DataTable

        Dim condop As String, condopn As String, condopi As String, Exclcond1 As String, Exclcond2 As String, Exclcond3 As String, Exclcond4 As String, Exclcond5 As String
        condop = ""
        condopn = ""
        condopi = ""
        Exclcond1 = ""
        Exclcond2 = ""
        Exclcond3 = ""
        Exclcond4 = ""
        Exclcond5 = ""

        ' These flags are checked in a fixed order, and the last one that applies decides condop.
        ' For example, ExAll and NilAll both True leave only " or product.gstProdCategory=2 ".
        If ExNilAll = True Then
            condop = " or product.gstProdCategory=3 or product.gstProdCategory=2 "
        End If
        ' Each *Hsn flag, and NonOpt, empties condop again. Any "All" flag checked earlier is
        ' undone, and the filter drops back to categories 0, 1 and null.
        If ExNilHsn = True Then
            condop = ""
            condopn = ""
            condopi = ""
            Exclcond1 = ""
            Exclcond2 = ""
            Exclcond3 = ""
            Exclcond4 = ""
            Exclcond5 = ""
        End If

        If ExAll = True Then
            condop = " or product.gstProdCategory=3 "
        End If
        If ExHsn = True Then
            condop = ""
            condopn = ""
            condopi = ""
            Exclcond1 = ""
            Exclcond2 = ""
            Exclcond3 = ""
            Exclcond4 = ""
            Exclcond5 = ""
        End If

        If NilAll = True Then
            condop = " or product.gstProdCategory=2 "
        End If
        If NilHsn = True Then
            condop = ""
            condopn = ""
            condopi = ""
            Exclcond1 = ""
            Exclcond2 = ""
            Exclcond3 = ""
            Exclcond4 = ""
            Exclcond5 = ""
        End If

        If NonGstAll = True Then
            condop = " or product.gstProdCategory=4 "
        End If
        If NonGstHsn = True Then
            condop = ""
            condopn = ""
            condopi = ""
            Exclcond1 = ""
            Exclcond2 = ""
            Exclcond3 = ""
            Exclcond4 = ""
            Exclcond5 = ""
        End If

        ' NonOpt is checked last, so when it is set the extra category filter is always empty,
        ' whatever the other flags say.
        If NonOpt = True Then
            condop = ""
            condopn = ""
            condopi = ""
            Exclcond1 = ""
            Exclcond2 = ""
            Exclcond3 = ""
            Exclcond4 = ""
            Exclcond5 = ""
        End If

        Dim cgstcondstr As String, sgstcondstr As String, igstcondstr As String, cessrcondstr As String
        Dim cgstcondstr1 As String, sgstcondstr1 As String, igstcondstr1 As String
        Dim dtlIgst As Long, dtlsgst As Long
        ' These are the default column aliases for the four GST types. They are replaced below by
        ' taxplanstructure names when that table has a row of the matching gsttype.
        cgstcondstr = "[CGST]"
        sgstcondstr = "[SGST]"
        igstcondstr = "[IGST]"
        cessrcondstr = "[CESS]"
        dtlIgst = 0
        dtlsgst = 0

        ' Lists every tax ledger (accounttype 20) with its rate and GST type. It is ordered by
        ' pcode so that all rows of one ledger sit next to each other.
        SQL = "select pname,pcode,percent,gsttype " & _
            "from(select distinct party.pname,party.pcode,taxplan.percent,taxplanstructure.StructureName,taxplanstructure.gsttype " & _
            "from ( party left join taxplan on party.pcode=taxplan.account) " & _
            "LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo " & _
            "where accounttype=20) order by pcode,percent"

        TaxAccount = pmsFillTable(SQL, asCon)
        If TaxAccount.Rows.Count > 0 Then
            ' These counts drive the rule below. When no gsttype 2 account has a positive
            ' percent but some gsttype 0 account does, every gsttype 0 account's on-amount column is
            ' added into the taxable value.
            dtRow = TaxAccount.Select("gsttype=2 and percent>0")
            dtlIgst = dtRow.Length
            dtRow = TaxAccount.Select("gsttype=0 and percent>0")
            dtlsgst = dtRow.Length
            a = 0

            ' A row is skipped when MR_SameLedgerAsRowBefore returns True. Because rows are sorted
            ' by pcode, this stops a ledger that appears with several rates from adding its column
            ' to the sums twice.
            While a <= TaxAccount.Rows.Count - 1
                If MR_SameLedgerAsRowBefore(TaxAccount, a) Then
                    a = a + 1
                    Continue While
                End If
                dtPartyCod1 = TaxAccount.Rows(a)("pname").ToString
                ' The per-ledger column name is pcode, an underscore, then pname with dots turned
                ' into "@" and spaces removed. For example, pcode 12 with pname "C. GST" addresses
                ' column [12_C@GST], and its on-amount column is [12_ON_AMT_C@GST].
                dtPartyCod1 = dtPartyCod1.Replace(".", "@").Replace(" ", "")
                dtPartyCodeL = Val(TaxAccount.Rows(a)("pcode").ToString)
                If Not IsDBNull(TaxAccount.Rows(a)("gsttype")) Then
                    ' The tax amount columns are summed by GST type: type 0 into cstsgst1, 2 into
                    ' cstcgst1, 1 into cstigst1 and 4 into cstcess1. Each SUM is wrapped in
                    ' iif(... is null, 0, ...) so a ledger with no postings adds 0 instead of
                    ' turning the whole sum null.
                    If TaxAccount.Rows(a)("gsttype") = 0 Then
                        If cstsgst1 = "" Then
                            cstsgst1 = "iif(SUM([" & dtPartyCodeL & "_" & dtPartyCod1 & "]) is null,0,SUM([" & dtPartyCodeL & "_" & dtPartyCod1 & "]))"
                        Else
                            cstsgst1 = cstsgst1 & "+iif(SUM([" & dtPartyCodeL & "_" & dtPartyCod1 & "]) is null,0,SUM([" & dtPartyCodeL & "_" & dtPartyCod1 & "]))"
                        End If
                    End If
                    If TaxAccount.Rows(a)("gsttype") = 2 Then
                        If cstcgst1 = "" Then
                            cstcgst1 = "iif(SUM([" & dtPartyCodeL & "_" & dtPartyCod1 & "]) is null,0,SUM([" & dtPartyCodeL & "_" & dtPartyCod1 & "]))"
                        Else
                            cstcgst1 = cstcgst1 & "+iif(SUM([" & dtPartyCodeL & "_" & dtPartyCod1 & "]) is null,0,SUM([" & dtPartyCodeL & "_" & dtPartyCod1 & "]))"
                        End If
                    End If
                    If TaxAccount.Rows(a)("gsttype") = 1 Then
                        If cstigst1 = "" Then
                            cstigst1 = "iif(SUM([" & dtPartyCodeL & "_" & dtPartyCod1 & "]) is null,0,SUM([" & dtPartyCodeL & "_" & dtPartyCod1 & "]))"
                        Else
                            cstigst1 = cstigst1 & "+iif(SUM([" & dtPartyCodeL & "_" & dtPartyCod1 & "]) is null,0,SUM([" & dtPartyCodeL & "_" & dtPartyCod1 & "]))"
                        End If
                    End If
                    If TaxAccount.Rows(a)("gsttype") = 4 Then
                        If cstcess1 = "" Then
                            cstcess1 = "iif(SUM([" & dtPartyCodeL & "_" & dtPartyCod1 & "]) is null,0,SUM([" & dtPartyCodeL & "_" & dtPartyCod1 & "]))"
                        Else
                            cstcess1 = cstcess1 & "+iif(SUM([" & dtPartyCodeL & "_" & dtPartyCod1 & "]) is null,0,SUM([" & dtPartyCodeL & "_" & dtPartyCod1 & "]))"
                        End If
                    End If
                End If

                ' The on-amount columns are accumulated into igstcondstr1, which later becomes the
                ' taxable value. The first term is assigned and later terms are appended with "+",
                ' so the expression never starts with an operator.
                cgstcondstr1 = "[ON AMT(T)]"
                If igstcondstr1 = "" Then
                    sgstcondstr1 = "iif(SUM([" & dtPartyCodeL & "_" & dtPartyCod1 & "])is null,0,SUM([" & dtPartyCodeL & "_" & dtPartyCod1 & "]))"
                    If Not IsDBNull(TaxAccount.Rows(a)("gsttype")) Then
                        ' An account's on-amount is counted when its gsttype is 1 or 2, or
                        ' when its gsttype is 0 and there are no positive gsttype 2 accounts
                        ' but at least one positive gsttype 0 account.
                        If TaxAccount.Rows(a)("gsttype") = 2 Or TaxAccount.Rows(a)("gsttype") = 1 Or (TaxAccount.Rows(a)("gsttype") = 0 And dtlIgst = 0 And dtlsgst >= 1) Then
                            igstcondstr1 = "iif(SUM([" & dtPartyCodeL & "_ON_AMT_" & dtPartyCod1 & "]) is null,0,SUM([" & dtPartyCodeL & "_ON_AMT_" & dtPartyCod1 & "]))"
                        Else
                            ' A type-0 ledger that misses the rule above is still counted when its
                            ' own rate is 0. Type-4 (cess) on-amounts are never added here.
                            If Val(TaxAccount.Rows(a)("gsttype").ToString) = 0 And Val(TaxAccount.Rows(a)("percent").ToString) = 0 Then
                                igstcondstr1 = "iif(SUM([" & dtPartyCodeL & "_ON_AMT_" & dtPartyCod1 & "]) is null,0,SUM([" & dtPartyCodeL & "_ON_AMT_" & dtPartyCod1 & "]))"
                            End If
                        End If
                    Else
                        ' A ledger without a taxplanstructure row has a null gsttype, and its
                        ' on-amount is always included.
                        igstcondstr1 = "iif(SUM([" & dtPartyCodeL & "_ON_AMT_" & dtPartyCod1 & "]) is null,0,SUM([" & dtPartyCodeL & "_ON_AMT_" & dtPartyCod1 & "]))"
                    End If
                Else
                    sgstcondstr1 = sgstcondstr1 & "+iif(SUM([" & dtPartyCodeL & "_" & dtPartyCod1 & "])is null,0,SUM([" & dtPartyCodeL & "_" & dtPartyCod1 & "]))"
                    If Not IsDBNull(TaxAccount.Rows(a)("gsttype")) Then
                        If TaxAccount.Rows(a)("gsttype") = 2 Or TaxAccount.Rows(a)("gsttype") = 1 Or (TaxAccount.Rows(a)("gsttype") = 0 And dtlIgst = 0 And dtlsgst >= 1) Then
                            igstcondstr1 = igstcondstr1 & "+iif(SUM([" & dtPartyCodeL & "_ON_AMT_" & dtPartyCod1 & "]) is null,0,SUM([" & dtPartyCodeL & "_ON_AMT_" & dtPartyCod1 & "]))"
                        Else
                            If Val(TaxAccount.Rows(a)("gsttype").ToString) = 0 And Val(TaxAccount.Rows(a)("percent").ToString) = 0 Then
                                igstcondstr1 = igstcondstr1 & "+iif(SUM([" & dtPartyCodeL & "_ON_AMT_" & dtPartyCod1 & "]) is null,0,SUM([" & dtPartyCodeL & "_ON_AMT_" & dtPartyCod1 & "]))"
                            End If
                        End If
                    Else
                        igstcondstr1 = igstcondstr1 & "+iif(SUM([" & dtPartyCodeL & "_ON_AMT_" & dtPartyCod1 & "]) is null,0,SUM([" & dtPartyCodeL & "_ON_AMT_" & dtPartyCod1 & "]))"
                    End If
                End If
                a = a + 1
            End While

            ' Takes each GST type's display name from taxplanstructure. When several structures
            ' share a gsttype, the last row read sets the alias.
            SQL = "select distinct taxplanstructure.StructureName,taxplanstructure.gsttype from taxplanstructure"
            TaxAccount = pmsFillTable(SQL, asCon)
            If TaxAccount.Rows.Count > 0 Then
                a = 0
                While a <= TaxAccount.Rows.Count - 1
                    If Not IsDBNull(TaxAccount.Rows(a)("gsttype")) Then
                        If TaxAccount.Rows(a)("gsttype") = 0 Then
                            sgstcondstr = "[" & TaxAccount.Rows(a)("StructureName").ToString & "]"
                        End If
                        If TaxAccount.Rows(a)("gsttype") = 2 Then
                            cgstcondstr = "[" & TaxAccount.Rows(a)("StructureName").ToString & "]"
                        End If
                        If TaxAccount.Rows(a)("gsttype") = 1 Then
                            igstcondstr = "[" & TaxAccount.Rows(a)("StructureName").ToString & "]"
                        End If
                        If TaxAccount.Rows(a)("gsttype") = 4 Then
                            cessrcondstr = "[" & TaxAccount.Rows(a)("StructureName").ToString & "]"
                        End If
                    End If
                    a = a + 1
                End While
            End If

            ' Each type either becomes "(sum expression) AS [alias]" for the inner query plus
            ' "SUM([alias])" for the outer one, or, with no ledger of that type, a constant 0
            ' under the same alias. Either way the column the outer query refers to exists.
            If cstcgst1 = "" Then
                cstcgst1 = "0 AS " & cgstcondstr
                cstcgst = 0
            Else
                cstcgst1 = "(" & cstcgst1 & ") AS " & cgstcondstr
                cstcgst = "SUM(" & cgstcondstr & ")"
            End If

            If cstsgst1 = "" Then
                cstsgst1 = "0 AS " & sgstcondstr
                cstsgst = 0
            Else
                cstsgst1 = "(" & cstsgst1 & ") AS " & sgstcondstr
                cstsgst = "SUM(" & sgstcondstr & ")"
            End If

            If cstigst1 = "" Then
                cstigst1 = "0 AS " & igstcondstr
                cstigst = 0
            Else
                cstigst1 = "(" & cstigst1 & ") AS " & igstcondstr
                cstigst = "SUM(" & igstcondstr & ")"
            End If

            If cstcess1 = "" Then
                cstcess1 = "0 AS " & cessrcondstr
                cstcess = 0
            Else
                cstcess1 = "(" & cstcess1 & ") AS " & cessrcondstr
                cstcess = "SUM(" & cessrcondstr & ")"
            End If

            ' The combined on-amount is exposed as [ON AMT(T)], and its outer SUM is what every
            ' query below reports as the taxable value.
            igstcondstr1 = "(" & igstcondstr1 & ") AS " & cgstcondstr1
            cstrate = "SUM(" & cgstcondstr1 & ")"
        End If

        Dim cuSql As String = ""

        ' The inner query (mrsql3) has one row per invoice line, kept only for parties with an
        ' empty or null bstno. Same-state invoices qualify at any gross above 0; other states only
        ' up to uamt, so a 300000 interstate invoice is left out when uamt is 250000. Dates are
        ' written as #MM/dd/yyyy# literals, with the slash escaped so the culture cannot change
        ' it. mrsql4 gives each tax name its summed GST type 0/1/2 rate. A positive LessPerOnAmt
        ' of 35 shows 65 as the applicable percent. Output is grouped by state and rate.
        cuSql = "Select 'OE' as [Type] ,STATECODE & ' - ' & StateName as [Place Of Supply],iif(val(FIRST(lponamt))>0,(100-FIRST(lponamt)),'') as [Applicable % of Tax Rate]," _
            & "mrsql4.taxwprcnt as [Rate], " & cstrate & " as [Taxable Value], " & cstcess & " as [Cess Amount],'' as [E-Commerce GSTIN] " _
            & "from(  Select distinct 'S' as doctype,sale.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE, " _
            & " StateMaster.StateName, sale.gross,product.pno1 as ProductCode,  product.pname as ProductName,  SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos,product.gstProdCategory, saledetail.batchno, " _
            & " saledetail.quantity," & igstcondstr1 & "," & cstcess1 _
            & " from (((( sale left join Sale_TaxAc on sale.invno=Sale_TaxAc.invno )left join party on sale.pcode=party.pcode)left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) " _
            & " left JOIN SALEDETAIL ON (SALE_TAXaC.INVNO=SALEDETAIL.INVNO AND SALE_TAXaC.PNO1=SALEDETAIL.PNO1 AND SALE_TAXaC.BATCHNO=SALEDETAIL.BATCHNO and iif(sale_taxac.prodpos is null,0,sale_taxac.prodpos)=iif(saledetail.productpos is null,0,saledetail.productpos))) " _
            & " left join product on Saledetail.pno1=product.pno1" _
            & " where (party.bstno IS NULL OR  party.bstno = '') and iif((Party.STATECODE = '" & Unit.Rows(0)("STATECODE") & "'),sale.gross > 0,sale.gross <= " & uamt _
            & ") and sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") _
            & "# and (product.gstProdCategory=1 or product.gstProdCategory=0 " & condop & " " & condopn & " " & condopi & "  or product.gstProdCategory is null ) AND saledetail.quantity > 0 " _
            & " group by SALE.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, sale.gross,product.pno1, " _
            & " Product.pname ,SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos,product.gstProdCategory, saledetail.batchno, " _
            & " saledetail.quantity ,  saledetail.freequantity , saledetail.repqty, saledetail.tax , saledetail.discountrs, saledetail.DisForNet ) as mrsql3 " _
            & " left join (select taxname,first(LessPerOnAmt) as lponamt, sum(txpercnt) as taxwprcnt from ( " _
            & " select distinct  taxplan.taxname,taxplan.LessPerOnAmt,taxplan.orderby,iif((taxplanstructure.GSTTYPE=0 or taxplanstructure.GSTTYPE=1 or taxplanstructure.GSTTYPE=2),taxplan.percent,0) as txpercnt  ,party.pname as tx, " _
            & " taxplanstructure.GSTTYPE from ( " _
            & " taxplan inner join party on taxplan.account=party.pcode) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby) " _
            & " group by taxname) as mrsql4 on mrsql3.taxper=mrsql4.taxname group by  STATECODE,  StateName,mrsql4.taxwprcnt order by StateName,STATECODE,mrsql4.taxwprcnt"

        Dim cuSqlCdnr As String, CuSql1 As String, CuSql2 As String
        ' Same sales query as cuSql, but the value columns carry a "2" suffix and a constant
        ' [Taxable Value3] of 0. This gives it the same eight columns in the same order as CuSql3,
        ' which UNION ALL needs.
        CuSql1 = "Select 'OE' as [Type] ,STATECODE & ' - ' & StateName as [Place Of Supply],iif(val(FIRST(lponamt))>0,(100-FIRST(lponamt)),'') as [Applicable % of Tax Rate2]," _
            & "mrsql4.taxwprcnt as [Rate], " & cstrate & " as [Taxable Value2], " & cstcess & " as [Cess Amount2],'' as [E-Commerce GSTIN],0 as [Taxable Value3] " _
            & "from(  Select distinct 'S' as doctype,sale.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE, " _
            & " StateMaster.StateName, sale.gross,product.pno1 as ProductCode,  product.pname as ProductName,  SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos,product.gstProdCategory, saledetail.batchno, " _
            & " saledetail.quantity," & igstcondstr1 & "," & cstcess1 _
            & " from (((( sale left join Sale_TaxAc on sale.invno=Sale_TaxAc.invno )left join party on sale.pcode=party.pcode)left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) " _
            & " left JOIN SALEDETAIL ON (SALE_TAXaC.INVNO=SALEDETAIL.INVNO AND SALE_TAXaC.PNO1=SALEDETAIL.PNO1 AND SALE_TAXaC.BATCHNO=SALEDETAIL.BATCHNO and iif(sale_taxac.prodpos is null,0,sale_taxac.prodpos)=iif(saledetail.productpos is null,0,saledetail.productpos))) " _
            & " left join product on Saledetail.pno1=product.pno1" _
            & " where (party.bstno IS NULL OR  party.bstno = '') and iif((Party.STATECODE = '" & Unit.Rows(0)("STATECODE") & "'),sale.gross > 0,sale.gross <= " & uamt _
            & ") and sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") _
            & "# and (product.gstProdCategory=1 or product.gstProdCategory=0 " & condop & " " & condopn & " " & condopi & "  or product.gstProdCategory is null ) AND saledetail.quantity > 0 " _
            & " group by SALE.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, sale.gross,product.pno1, " _
            & " Product.pname ,SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos,product.gstProdCategory, saledetail.batchno, " _
            & " saledetail.quantity ,  saledetail.freequantity , saledetail.repqty, saledetail.tax , saledetail.discountrs, saledetail.DisForNet ) as mrsql3 " _
            & " left join (select taxname,first(LessPerOnAmt) as lponamt, sum(txpercnt) as taxwprcnt from ( " _
            & " select distinct  taxplan.taxname,taxplan.LessPerOnAmt,taxplan.orderby,iif((taxplanstructure.GSTTYPE=0 or taxplanstructure.GSTTYPE=1 or taxplanstructure.GSTTYPE=2),taxplan.percent,0) as txpercnt  ,party.pname as tx, " _
            & " taxplanstructure.GSTTYPE from ( " _
            & " taxplan inner join party on taxplan.account=party.pcode) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby) " _
            & " group by taxname) as mrsql4 on mrsql3.taxper=mrsql4.taxname group by  STATECODE,  StateName,mrsql4.taxwprcnt order by StateName,STATECODE,mrsql4.taxwprcnt"

        'Return Sales
        Dim CuSql3 As String
        ' Credit notes are selected with the same party, state-threshold, category and date rules
        ' as sales. Taxable value and cess are negated so that they subtract when unioned, while
        ' [Taxable Value3] keeps the positive returned amount. A return is linked to its sale when
        ' retinvno, with any leading "SALE-" or "TOUT-" removed, or retinvno unchanged, equals
        ' sale.invno.
        CuSql3 = "Select 'OE' as [Type] ,STATECODE & ' - ' & StateName as [Place Of Supply],iif(val(FIRST(lponamt))>0,(100-FIRST(lponamt)),'') as [Applicable % of Tax Rate2]," _
            & "mrsql4.taxwprcnt as [Rate], " & cstrate & "*(-1) as [Taxable Value2], " & cstcess & "*(-1) as [Cess Amount2],'' as [E-Commerce GSTIN]," & cstrate & " as [Taxable Value3] " _
            & " from(  Select distinct 'S' as doctype, Credit.creditno as invno,'' as seriesname,credit.csno ,Credit.creditdate as invdate, Credit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE, " _
            & " StateMaster.StateName, Credit.gross,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname, " _
            & " IIF(Product.prodpack is null or product.prodpack='','BLANK',product.prodpack) as HSNCODE, " _
            & " CreditDETAIL.taxtype as TAXPER ,Credit_taxac.prodpos,Creditdetail.productpos, product.producttype,product.gstProdCategory, Creditdetail.batchno, " _
            & " '' as StateType, Creditdetail.quantity ,   Creditdetail.quantityfree as freequantity , Creditdetail.qtyrepl as repqty, Creditdetail.taxamount as tax , Creditdetail.discount as discountrs, '0.00' as DisForNet, " _
            & igstcondstr1 & "," & cstcgst1 & "," & cstsgst1 & "," & cstigst1 & "," & cstcess1 _
            & " from (((((( Credit left join Credit_TaxAc On Credit.Creditno=Credit_TaxAc.invno )left join party On Credit.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode) " _
            & " left JOIN CreditDETAIL On (Credit_TAXaC.INVNO=CreditDETAIL.CreditNO And Credit_TAXaC.PNO1=CreditDETAIL.PNO1 And Credit_TAXaC.BATCHNO=CreditDETAIL.BATCHNO And iif(Credit_taxac.prodpos Is null,0,Credit_taxac.prodpos)=iif(Creditdetail.productpos Is null,0,Creditdetail.productpos))) " _
            & "  left join product On Creditdetail.pno1=product.pno1) left join sale on (((ucase(left(creditdetail.retinvno,5))='SALE-' or ucase(left(creditdetail.retinvno,5))='TOUT-') and mid(creditdetail.retinvno,6,len(creditdetail.retinvno))=sale.invno) or creditdetail.retinvno=sale.invno))left join [unit] on product.unit=[unit].unitno" _
            & " where (party.bstno IS NULL OR  party.bstno = '') and iif((Party.STATECODE = '" & Unit.Rows(0)("STATECODE") & "'),credit.gross > 0,credit.gross <= " & uamt _
            & ") and (product.gstProdCategory=1 or product.gstProdCategory=0 " & condop & " " & condopn & " " & condopi & "  or product.gstProdCategory is null ) and Credit.Creditdate between #" _
            & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# AND Creditdetail.quantity>0 " _
            & " group by Credit.creditno,Credit.csno ,Credit.creditdate, Credit.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, Credit.gross,product.pno1, " _
            & " Product.pname,unit.unitname,product.prodpack ,CreditDETAIL.TAXTYPE ,Credit_taxac.prodpos,Creditdetail.productpos, product.producttype,product.gstProdCategory, Creditdetail.batchno, Creditdetail.quantity ,  Creditdetail.quantityfree , Creditdetail.qtyrepl, Creditdetail.taxamount , Creditdetail.discount ) As mrsql3 " _
            & "left join (Select taxname,first(LessPerOnAmt) as lponamt, sum(txpercnt) As taxwprcnt " _
            & " from (  Select distinct  taxplan.taxname,taxplan.LessPerOnAmt,taxplan.orderby,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx, " _
            & " taxplanstructure.GSTTYPE from ( " _
            & " taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby) " _
            & " group by taxname) As mrsql4 On mrsql3.taxper=mrsql4.taxname " _
            & " group by StateName,STATECODE,mrsql4.taxwprcnt"

        ' With b2cscdnr, sales and returns are unioned and summed per type, state, rate and
        ' applicable percent. For example, sales of 1000 and a return of 200 in the same group
        ' give Taxable Value 800 and onamt4msg 200. Without it, cuSql stays the sales-only query.
        If b2cscdnr Then
            cuSql = "Select [Type] ,[Place Of Supply],[Applicable % of Tax Rate2] as [Applicable % of Tax Rate],[Rate], sum([Taxable Value2]) as [Taxable Value], sum([Cess Amount2]) as [Cess Amount],[E-Commerce GSTIN],sum([Taxable Value3]) as [onamt4msg] " _
                    & " from( " & CuSql1 & " union all " & CuSql3 & ") group by [Type] ,[Place Of Supply],[Rate],[Applicable % of Tax Rate2],[E-Commerce GSTIN] order by [Place Of Supply],[Rate]"
        End If
        dtWTNT.Clear()
        dtWTNT.Columns.Clear()
        dtWTNT.Dispose()
        dtWTNT = New DataTable
        ' The freshly filled table replaces the emptied one, so no columns or rows from an earlier
        ' use of dtWTNT remain.
        dtWTNT = pmsFillTable(cuSql, asCon)

        ' Null text cells become "" and null Double cells become 0 so that later formatting and
        ' sums see values. Cells of other types are left as they are.
        For Each dr As DataRow In dtWTNT.Rows
            For Each dc As DataColumn In dtWTNT.Columns

                If dc.DataType Is GetType(String) AndAlso IsDBNull(dr(dc)) Then
                    dr(dc) = String.Empty

                ElseIf dc.DataType Is GetType(Double) AndAlso IsDBNull(dr(dc)) Then
                    dr(dc) = 0
                End If
            Next
        Next
        ' The name must be free in gsthsn. If a table of this name is already there, Add raises
        ' and the error is skipped, and the block below then reads the table already in the
        ' dataset.
        dtWTNT.TableName = "B2CS DETAIL"
        gsthsn.Tables.Add(dtWTNT)


        ' dtMain is filled by column position. Rows 0 to 2 are left for headings and totals, so
        ' result row 0 lands on dtMain row 3.
        If pflag = True Then
            drNew = dtMain.NewRow
            dtMain.Rows.Add(drNew)
            dtWTNT.Dispose()
            dtWTNT = New DataTable
            Dim fsi As Integer
            Dim fsj As Integer
            Dim c As Double, c1 As Double, c2 As Double, c3 As Double, c4 As Double, c5 As Double, c6 As Double, c7 As Double
            If gsthsn.Tables.Contains("B2CS DETAIL") Then
                dtWTNT = gsthsn.Tables("B2CS DETAIL")
                For fsi = 0 To dtWTNT.Rows.Count - 1
                    ' Rows are added until dtMain has at least fsi + 4 rows, so row fsi + 3
                    ' exists. With two result rows, dtMain ends with at least five rows.
                    While dtMain.Rows.Count <= fsi + 3
                        drNew = dtMain.NewRow
                        dtMain.Rows.Add(drNew)
                    End While
                    For fsj = 0 To dtWTNT.Columns.Count - 1
                        dtMain.Rows(fsi + 3)(fsj) = dtWTNT.Rows(fsi)(fsj)
                        ' Columns 4 and 5 are Taxable Value and Cess Amount, written with two
                        ' decimals and no grouping; for example, 1234.5 becomes "1234.50".
                        If fsj = 4 Or fsj = 5 Then
                            dtMain.Rows(fsi + 3)(fsj) = Format(Val(dtMain.Rows(fsi + 3)(fsj).ToString), "########0.00")
                        End If
                    Next fsj
                Next fsi
            End If

            ' Val over ToString turns a null sum from an empty table into 0, so the totals row
            ' still shows 0.00.
            c3 = Val(dtWTNT.Compute("sum([Taxable Value])", "").ToString)

            c6 = Val(dtWTNT.Compute("sum([Cess Amount])", "").ToString)

            ' Row 1 holds the grand totals in the same columns as the detail values they add up.
            dtMain.Rows(1)(4) = Format(c3, "########0.00")
            dtMain.Rows(1)(5) = Format(c6, "########0.00")
        End If

    End Sub

End Module
