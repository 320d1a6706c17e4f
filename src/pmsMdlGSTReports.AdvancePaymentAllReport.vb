' Builds an on-screen report of advance payments received between P_Dt1 and P_Dt2, written cell by
' cell into an unbound DataGridView. One joined query returns the payment detail lines. For each
' line, further parameterised lookups through FillTableWithValues fetch the amount posted against
' account types 16 and 17. They also fetch the adjustments that tie the payment to invoices,
' together with those invoices' dates. A second pass over the finished grid copies each amount
' into a column for its payment mode and keeps running totals. The pass ends by setting widths and
' header alignment.
Imports System.Data.OleDb
Imports System.Text

Partial Module pmsMdlGSTReports

    ''' <summary>
    ''' Fills dg in place and returns nothing. The grid is emptied first, so the output depends only
    ''' on the queries below and not on what the grid held before. The date window comes from P_Dt1
    ''' and P_Dt2.
    ''' </summary>
    Private Sub ar_AdvpaymentAll(frm1 As Object, dtMain As DataTable, dg As DataGridView, FromDate As Date, ToDate As Date, artype As Integer, exemptrate As Boolean, nilrate As Boolean, nongstrate As Boolean, oninvdt As Boolean, Optional useCusParty As Boolean = True, Optional lcr As Boolean = False, Optional lcrall As Boolean = False, Optional pflag As Boolean = False)
        ' Any runtime error moves straight to the next statement. A failed lookup or conversion
        ' leaves the affected cells unset and the report still finishes.
        On Error Resume Next
        Dim ocn As New OleDbConnection
        Dim or1 As OleDbDataReader
        Dim j As Integer
        Dim i As Integer
        Dim it As Integer

        ' One connection serves every query in this method and is handed to FillTableWithValues,
        ' which does not close it.
        pmsOpenConnection(ocn)
        ' The data source is detached before Rows and Columns are cleared, because a bound grid
        ' does not allow its rows to be cleared directly.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        Dim str As String
        Dim tc As Integer
        Dim dt As New DataTable
        str = ""
        Dim dtBalData, dtAmount, dtAdjust, dtDoc As New DataTable
        Dim itmqty As Double
        Dim inv1 As String
        Dim rbank As String
        Dim rbankt As Double
        Dim rbank1 As String
        Dim n1 As Integer
        Dim n2 As Integer
        Dim aragentName As String
        Dim n3 As Integer
        Dim ftst As String
        Dim mainMsg As String
        Dim mainMsg1 As String
        Dim mainMsg2 As String
        Dim DepositInTaxAmt As Double
        Dim ExemptTxaPayed As Double
        Dim NilPurchaseTxaPayed As Double
        Dim NonGstPurchaseTxaPayed As Double
        Dim RecievedFromGraSta As String = ""
        Dim RecievedFromGraPartyName As String = ""
        Dim RecievedFromGraPartyCity As String = ""
        Dim RecievedFromGraPartyState As String = ""
        Dim rvpeople As String
        Dim arr() As String
        Dim i1 As Integer


        Dim IntState As String = ""
        Dim IntInvno As Double = 0
        Dim curQty As Integer = 0
        Dim PState As String = ""
        Dim ONOF As Boolean = False
        Dim PrevCap As Double = 0
        Dim PrevGST As String = ""
        Dim CapGST As Dictionary(Of String, Double)

        Dim RESULT As DialogResult
        Dim IsRegistered As Boolean
        Dim PA_ThruVocNo As Decimal = 0
        Dim MainCps As Integer = 0

        Dim strgst As String = ""
        Dim txval, taxre, samt, camt, iamt, scm, acm, icm As Double
        Dim strstoqty, strgstoqty, strstamt, strgstamt, stroamt, stroqty As String


        Dim intCheck As Integer = 0
        Dim intInvlCheck As Integer = 0
        Dim dbLinAmt As Double = 0
        Dim dblLinNetAmt As Double = 0
        Dim invNoText As String = ""

        Dim sb As StringBuilder = New StringBuilder()

        Dim str1 As String = ""
        Dim st1 As String = ""
        ' salepersonno is set to empty, so the check below takes the Else branch. The salesperson
        ' grouping inside the main loop also does not run.
        Dim salepersonno As String = ""
        salepersonno = ""
        Dim sortstr As String
        salepersonno = ""
        If salepersonno <> "" Then
            sortstr = " and  money.SalesPersonNo in (" & salepersonno & ") order by  PARTY1.PNAME,MONEYDETAIL.[mdate],val(MONEYDETAIL.mno) "
        Else
            ' Val on the receipt number sorts it numerically within each date, so receipt 9 comes
            ' before receipt 10.
            sortstr = " order by MONEYDETAIL.[mdate],val(MONEYDETAIL.mno) "
        End If

        ' Only payments flagged isAdvancePayment=1 are selected, for parties whose ACCOUNTTYPE is
        ' 1. The date bounds go into Access-style # literals. Because the WHERE clause tests
        ' [MONEY] and PARTY columns, detail lines with no matching header or party are dropped
        ' despite the LEFT JOINs.
        str = "SELECT moneydetail.*, [MONEY].MOP, [MONEY].MOPNO, [MONEY].MOPDATE, " &
                    "PARTY.PNAME,[MONEY].salespersonno," &
                    "[money].narration , PARTY1.PNAME AS SALESMAN," &
                    "[MONEY].MRECNO FROM ((moneydetail LEFT JOIN [MONEY] ON [MONEY].MNO=MONEYDETAIL.MNO) LEFT JOIN PARTY ON MONEYDETAIL.PCODE=PARTY.PCODE) LEFT JOIN PARTY AS PARTY1 ON [MONEY].salespersonno=PARTY1.PCODE " &
                 "where [MONEY].isAdvancePayment=1 and MONEYDETAIL.mdate between # " & P_Dt1 & "# and # " & P_Dt2 & "# AND PARTY.ACCOUNTTYPE=1 " & sortstr & " "

        dtBalData = pmsFillTable(str, ocn)
        dg.Rows.Add()
        ' Each integer is converted to the column's name and the second argument becomes the
        ' header. The code addresses columns only by index 0 to 17.
        dg.Columns.Add(0, "DATE")
        dg.Columns.Add(1, "PARTICULARS")
        dg.Columns.Add(2, "MNO")
        dg.Columns.Add(3, "AMT")
        dg.Columns.Add(4, "PAY MODE")
        dg.Columns.Add(5, "DD/CH NO")
        dg.Columns.Add(6, "DD/CH DATE")
        dg.Columns.Add(7, "AGT INV")
        dg.Columns.Add(8, "INV DATE")
        dg.Columns.Add(9, "INV AMT")
        dg.Columns.Add(10, "NARRATION")
        dg.Columns.Add(11, "BANK NAME")
        dg.Columns.Add(12, "MBOOK NO")


        dg.Columns.Add(13, "CASH AMT")
        dg.Columns.Add(14, "CHQ AMT")
        dg.Columns.Add(15, "CARD AMT")
        dg.Columns.Add(16, "ESC AMT")
        dg.Columns.Add(17, "DRAFT AMT")

        dg.Rows.Add()

        Dim rcnt As Integer = 0

        Dim strToAccount As String
        Dim dblCashAmt As Double
        Dim dblCardAmt As Double
        Dim lngTCashAmt As Double = 0
        Dim lngTOtherAmt As Double = 0
        Dim lngTCardAmt As Double = 0
        Dim intTECSAmt As Integer = 0
        Dim intTDraftAmt As Integer = 0
        Dim intcashitemno As Integer = 0
        Dim strbankname As String
        Dim tbankamt As Double
        Dim strbank As String
        Dim sc As String = ""
        Dim sc1 As String = ""
        Dim lngSalesmanCount As Long
        ' Data row i is written to grid row i. Every pass adds at least one more grid row further
        ' down, so row i already exists when it is reached and the surplus rows stay blank.
        For i = 0 To dtBalData.Rows.Count - 1
            If salepersonno <> "" Then
                sc = dtBalData.Rows(i)("SALESMAN").ToString
                If sc <> sc1 Then
                    ' Subtotal rows are written only while grouping by salesman, which needs a
                    ' non-empty salepersonno.
                    If lngSalesmanCount > 1 Then
                        dg.Rows(i).Cells(1).Value = "S Total : "
                        dg.Rows(i).Cells(3).Value = dtBalData.Rows(i)("stot")
                        dg.Rows.Add()
                    End If
                    tbankamt = 0
                    lngSalesmanCount = 0
                    strbankname = dtBalData.Rows(i)("SALESMAN").ToString
                    dg.Rows.Add()
                End If
                sc1 = dtBalData.Rows(i)("SALESMAN").ToString
            End If
            dg.Rows(i).Cells(0).Value = dtBalData.Rows(i)("mdate").ToString
            strstoqty = ""
            strstamt = ""
            stroamt = ""
            ' The receipt number keys every later lookup for this row. It is trimmed wherever it
            ' is passed as a parameter.
            strToAccount = dtBalData.Rows(i)("mno").ToString
            ' Only detail lines with acctype "Cr" get the party name in PARTICULARS.
            If dtBalData.Rows(i)("acctype").ToString = "Cr" Then
                dg.Rows(i).Cells(1).Value = dtBalData.Rows(i)("pname").ToString
                ' Sums dramount over the detail lines of the same receipt whose party has account
                ' type 16 or 17, limited to the same date window.
                str = "select sum(dramount) as qa from moneydetail where  (mdate between # " & P_Dt1 & "# and # " & P_Dt2 & "#  and (pcode in (select party.pcode from party where (accounttype=16 or accounttype=17)) and mno=?))"


                dtAmount = FillTableWithValues(str, ocn, LTrim(RTrim(strToAccount)))
                dg.Rows.Add()
                If dtAmount.Rows(0)("QA") = False Then
                    dg.Rows(i).Cells(3).Value = dtAmount.Rows(0)("qa").ToString
                    lngTCashAmt = lngTCashAmt + dtAmount.Rows(0)("qa").ToString
                    tbankamt = tbankamt + dtAmount.Rows(0)("qa").ToString
                End If
            End If
            ' The receipt number is shown with an "MRT-" prefix.
            dg.Rows(i).Cells(2).Value = "MRT-" & dtBalData.Rows(i)("mno").ToString
            ' Codes C, D, H, E and R map to the mode text. Every code except C also copies the
            ' instrument number and date. Any other code leaves PAY MODE blank, and the second
            ' pass then gives the row no mode column.
            If dtBalData.Rows(i)("mop").ToString = "C" Then
                dg.Rows(i).Cells(4).Value = "Cash"
            ElseIf dtBalData.Rows(i)("mop").ToString = "D" Then
                dg.Rows(i).Cells(4).Value = "Draft"
                dg.Rows(i).Cells(5).Value = dtBalData.Rows(i)("mopno").ToString
                dg.Rows(i).Cells(6).Value = dtBalData.Rows(i)("mopdate").ToString
            ElseIf dtBalData.Rows(i)("mop").ToString = "H" Then
                dg.Rows(i).Cells(4).Value = "Chq."
                dg.Rows(i).Cells(5).Value = dtBalData.Rows(i)("mopno").ToString
                dg.Rows(i).Cells(6).Value = dtBalData.Rows(i)("mopdate").ToString
            ElseIf dtBalData.Rows(i)("mop").ToString = "E" Then
                dg.Rows(i).Cells(4).Value = "ECS"
                dg.Rows(i).Cells(5).Value = dtBalData.Rows(i)("mopno").ToString
                dg.Rows(i).Cells(6).Value = dtBalData.Rows(i)("mopdate").ToString
            ElseIf dtBalData.Rows(i)("mop").ToString = "R" Then
                dg.Rows(i).Cells(4).Value = "Card"
                dg.Rows(i).Cells(5).Value = dtBalData.Rows(i)("mopno").ToString
                dg.Rows(i).Cells(6).Value = dtBalData.Rows(i)("mopdate").ToString
            End If
            ' Only receipts with a positive paid value get invoice details. Three parallel
            ' comma-separated lists are built for invoice numbers, invoice dates and amounts.
            If dtBalData.Rows(i)("paid").ToString > 0 Then
                Dim stoinv As String, invdate As String, amt As String
                Dim inv As String = ""
                Dim invd As String = ""
                stoinv = ""
                amt = ""
                inv = ""
                invd = ""
                ' Fetches adjustments where this receipt is the target (tono, type 11) or the
                ' source (fromno, type 15), in orderby order. The same receipt number is bound to
                ' both placeholders.
                str = "select adjustvalue.* from adjustvalue where ((tono =? and type=11) or (fromno =? and type=15)) order by orderby"
                dtAdjust = FillTableWithValues(str, ocn, LTrim(RTrim(strToAccount)), LTrim(RTrim(strToAccount)))
                dg.Rows.Add()
                ' Only rows of type 11 or type 4 add to the lists. Rows of any other type are
                ' passed over.
                For j = 0 To dtAdjust.Rows.Count - 1
                    ' Type 11 takes the invoice number from fromno. "Opening" adds an O prefix and
                    ' a date from openingbalance. An empty or "Distribution" totype adds a D
                    ' prefix and a date from SALE.invdate. Any other totype adds the bare number
                    ' and no date.
                    If dtAdjust.Rows(j)("Type").ToString = 11 Then
                        ' A comma goes in only when the list already holds text. Adjustments
                        ' Opening 12 for 500, then Distribution 30 for 250, give "O12,D30" and
                        ' "500,250".
                        If Len(LTrim(RTrim(inv))) > 0 Then
                            inv = inv & ","
                        End If
                        If Len(LTrim(RTrim(invd))) > 0 Then
                            invd = invd & ","
                        End If
                        If dtAdjust.Rows(j)("totype").ToString = "Opening" Then
                            inv = inv & "O" & LTrim(RTrim(dtAdjust.Rows(j)("fromno").ToString))
                            inv1 = dtAdjust.Rows(j)("fromno").ToString
                            str = "select openingbalance.* from openingbalance where no1=? and type='Distribution'"
                            dtDoc = FillTableWithValues(str, ocn, LTrim(RTrim(inv1)))
                            dg.Rows.Add()
                            invd = invd & Format(CDate(dtDoc.Rows(0)("date")), "")
                        ElseIf dtAdjust.Rows(j)("totype").ToString = "" Or dtAdjust.Rows(j)("totype").ToString = "Distribution" Then
                            inv = inv & "D" & LTrim(RTrim(dtAdjust.Rows(j)("fromno").ToString))
                            str = "SELECT * FROM SALE WHERE SALE.INVNO=?"
                            dtDoc = FillTableWithValues(str, ocn, dtAdjust.Rows(j)("fromno").ToString)
                            dg.Rows.Add()
                            invd = invd & Format(CDate(dtDoc.Rows(0)("invdate")), "")
                        Else
                            inv = inv & LTrim(RTrim(dtAdjust.Rows(j)("fromno").ToString))
                        End If
                        If Len(LTrim(RTrim(amt))) > 0 Then
                            amt = amt & ","
                        End If
                        amt = amt & dtAdjust.Rows(j)("amount").ToString
                    ElseIf dtAdjust.Rows(j)("Type").ToString = 4 Then
                        If Len(LTrim(RTrim(inv))) > 0 Then
                            inv = inv & ","
                        End If
                        If Len(LTrim(RTrim(invd))) > 0 Then
                            invd = invd & ","
                        End If
                        If dtAdjust.Rows(j)("totype").ToString = "opening" Then
                            inv = inv & "O" & LTrim(RTrim(dtAdjust.Rows(j)("tono").ToString))
                            inv1 = dtAdjust.Rows(j)("tono").ToString
                            str = "select openingbalance.* from openingbalance where no1=? and type='Distribution'"
                            dtDoc = FillTableWithValues(str, ocn, LTrim(RTrim(inv1)))
                            dg.Rows.Add()
                            invd = invd & Format(CDate(dtDoc.Rows(0)("date").ToString), "")
                        ElseIf dtAdjust.Rows(j)("totype").ToString = "Distribution" Then
                            inv = inv & "D" & LTrim(RTrim(dtAdjust.Rows(j)("tono").ToString))
                            str = "SELECT * FROM SALE WHERE SALE.INVNO =?"
                            dtDoc = FillTableWithValues(str, ocn, dtAdjust.Rows(j)("tono").ToString)
                            dg.Rows.Add()
                            invd = invd & Format(CDate(dtDoc.Rows(0)("invdate").ToString), "")
                        Else
                            inv = inv & LTrim(RTrim(dtAdjust.Rows(j)("tono").ToString))
                        End If
                        If Len(LTrim(RTrim(amt))) > 0 Then
                            amt = amt & ","
                        End If
                        amt = amt & Format(Val(dtAdjust.Rows(j)("amount").ToString), "")
                    End If
                Next
                ' The three lists go into AGT INV, INV DATE and INV AMT of the same row.
                dg.Rows(i).Cells(7).Value = inv
                dg.Rows(i).Cells(8).Value = invd
                dg.Rows(i).Cells(9).Value = amt
            End If
            If Not IsDBNull(dtBalData.Rows(i)("Narration").ToString) Then
                dg.Rows(i).Cells(10).Value = dtBalData.Rows(i)("narration").ToString
            End If
            ' The 16/17 sum is recomputed for every row, not just "Cr" rows. It overwrites AMT, so
            ' column 3 always holds this sum.
            str = "select sum(dramount) as qa from moneydetail where  (mdate between # " & P_Dt1 & "# and # " & P_Dt2 & "#  and (pcode in (select party.pcode from party where (accounttype=16 or accounttype=17)) and mno=?))"


            dtAmount = FillTableWithValues(str, ocn, LTrim(RTrim(strToAccount)))
            dg.Rows.Add()

            dg.Rows(i).Cells(3).Value = dtAmount.Rows(0)("qa").ToString
            ' The book receipt number from [MONEY].MRECNO goes into MBOOK NO.
            dg.Rows(i).Cells(12).Value = IIf(IsDBNull(dtBalData.Rows(i)("mrecno").ToString), "", dtBalData.Rows(i)("mrecno").ToString)


            ' The counter is reset whenever the salesman changes. It decides whether a subtotal
            ' row is written before the next group.
            lngSalesmanCount = lngSalesmanCount + 1
        Next

        ' Totals built up in the first loop are cleared so the second pass starts its mode totals
        ' from zero.
        lngTCashAmt = 0
        lngTOtherAmt = 0

        intcashitemno = 1
        intTECSAmt = 0
        intTDraftAmt = 0

        Dim intNoOfRows As Integer = 0
        ' The count is taken once, after the first loop, so the second pass also visits the
        ' trailing blank rows.
        intNoOfRows = dg.Rows.Count - 1
        Dim lngcashnarration As String = ""
        ' Each grid row's AMT (column 3) is split by its mode.
        For n = 0 To intNoOfRows

            ' Branches are tested in order, so a row's mode wins over a "Total-" label. Rows Cash
            ' 500, Chq. 200 and Cash 100 give CASH AMT 500 and 100 with a cash total of 600. The
            ' Chq. row goes to CHQ AMT, with an other total of 200.
            If dg.Rows(n).Cells(4).Value = "Cash" Then
                dg.Rows(n).Cells(13).Value = dg.Rows(n).Cells(3).Value
                lngTCashAmt = lngTCashAmt + dg.Rows(n).Cells(3).Value
            ElseIf dg.Rows(n).Cells(4).Value = "Card" Then
                dg.Rows(n).Cells(15).Value = dg.Rows(n).Cells(3).Value
                lngTCardAmt = lngTCardAmt + dg.Rows(n).Cells(3).Value
            ElseIf dg.Rows(n).Cells(4).Value = "ECS" Then
                dg.Rows(n).Cells(16).Value = dg.Rows(n).Cells(3).Value
                intTECSAmt = intTECSAmt + dg.Rows(n).Cells(3).Value
            ElseIf dg.Rows(n).Cells(4).Value = "Draft" Then
                dg.Rows(n).Cells(17).Value = dg.Rows(n).Cells(3).Value
                intTDraftAmt = intTDraftAmt + dg.Rows(n).Cells(3).Value
            ElseIf Left(dg.Rows(n).Cells(1).Value, 6) = "Total-" Then
                dg.Rows(n).Cells(13).Value = lngTCashAmt.ToString
                dg.Rows(n).Cells(14).Value = lngTOtherAmt.ToString
                dg.Rows(n).Cells(15).Value = lngTCardAmt.ToString
                dg.Rows(n).Cells(16).Value = intTECSAmt.ToString
                dg.Rows(n).Cells(17).Value = intTDraftAmt.ToString
                lngTCashAmt = 0
                lngTOtherAmt = 0

                lngTCardAmt = 0
                intTECSAmt = 0
                intTDraftAmt = 0
            ElseIf dg.Rows(n).Cells(4).Value <> "" Then
                dg.Rows(n).Cells(14).Value = dg.Rows(n).Cells(3).Value
                lngTOtherAmt = lngTOtherAmt + dg.Rows(n).Cells(3).Value
            End If
        Next
        ' Numbers the first grid row's cells 1, 2, 3 and so on, one for each of the first tc
        ' columns.
        For n = 0 To tc - 1
            dg.Rows(0).Cells(n).Value = n + 1
        Next
        ' PARTICULARS, AGT INV and ESC AMT get 250 pixels. Every other column gets 150.
        dg.Columns(0).Width = 150
        dg.Columns(1).Width = 250
        dg.Columns(2).Width = 150
        dg.Columns(3).Width = 150
        dg.Columns(4).Width = 150
        dg.Columns(5).Width = 150
        dg.Columns(6).Width = 150
        dg.Columns(7).Width = 250
        dg.Columns(8).Width = 150
        dg.Columns(9).Width = 150
        dg.Columns(10).Width = 150
        dg.Columns(11).Width = 150
        dg.Columns(12).Width = 150
        dg.Columns(13).Width = 150
        dg.Columns(14).Width = 150
        dg.Columns(15).Width = 150
        dg.Columns(16).Width = 250
        dg.Columns(17).Width = 150

        ' Every header is left-aligned, overriding the grid's default header alignment.
        dg.Columns(0).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(1).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(2).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(3).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(4).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(5).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(6).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(7).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(8).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(9).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(10).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(11).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(12).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(13).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(14).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(15).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(16).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(17).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft

    End Sub

    ''' <summary>
    ''' Runs a query that uses positional ? placeholders and returns the result as a new DataTable.
    ''' OleDb ignores placeholder names, so values are bound strictly in the order given and must
    ''' match the order of the ? marks. Every value is passed as a string and left for the provider
    ''' to convert.
    ''' </summary>
    Private Function FillTableWithValues(sql As String, cn As OleDbConnection, ParamArray values() As String) As DataTable
        Dim tbl As New DataTable
        ' The Using blocks dispose the command and adapter but not the connection, which stays
        ' with the caller for the next query.
        Using cmd As New OleDbCommand(sql, cn)
            For Each v As String In values
                cmd.Parameters.AddWithValue("?", v)
            Next
            Using da As New OleDbDataAdapter(cmd)
                ' If the connection is closed, Fill opens it for this query and closes it again
                ' afterwards. If it is already open, Fill leaves it open.
                da.Fill(tbl)
            End Using
        End Using
        Return tbl
    End Function
End Module
