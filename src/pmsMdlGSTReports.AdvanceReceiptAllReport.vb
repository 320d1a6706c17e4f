' Builds an advance-payment receipt report in a DataGridView from an OleDb database.
' ar_AdvancepaymentAll selects the debit lines of advance-payment vouchers dated between the
' module-level P_Dt1 and P_Dt2. It writes one grid row per voucher with amount, pay mode,
' instrument details, linked adjustments and narration. A second pass then copies each amount into
' a column for its pay mode and keeps running totals. ar_AdvpaymentAdjusted_Main sets a caption
' from cdt1 and cdt2, then passes the work to ar_AdvpaymentAdjusted on its own connection and
' closes that connection afterwards.
Option Strict Off
Option Explicit On
Imports Newtonsoft.Json
Imports System.Math
Imports Newtonsoft.Json.Linq
Imports System.Data.OleDb
Imports System.Security.Cryptography
Imports Microsoft.VisualBasic
Imports System.Windows.Forms.DataVisualization.Charting
Imports System.IO.Compression
Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' Fills dg column by column rather than binding it. Grid row j always takes voucher row j of
    ''' dtMain1. Amounts come from extra per-voucher queries, not from the selected line itself. The
    ''' date window is read from P_Dt1 and P_Dt2.
    ''' </summary>
    Private Sub ar_AdvancepaymentAll(ByVal frm1 As Object, ByVal dtMain As DataTable, ByVal dg As DataGridView, ByVal FromDate As Date, ByVal ToDate As Date, ByVal artype As Integer, ByVal exemptrate As Boolean, ByVal nilrate As Boolean, ByVal nongstrate As Boolean, ByVal oninvdt As Boolean, Optional ByVal useCusParty As Boolean = True, Optional ByVal lcr As Boolean = False, Optional ByVal lcrall As Boolean = False, Optional ByVal pflag As Boolean = False)

        ' Any runtime error skips only the failing statement and the routine carries on. A missing
        ' lookup row or a bad conversion therefore leaves that cell blank instead of stopping the
        ' report.
        On Error Resume Next

        Dim cnAdo As New OleDbConnection
        ' The connection opened here serves every query in the routine, including the ones inside
        ' the per-voucher loop.
        pmsOpenConnection(cnAdo)

        Dim j, k1, k2, k3, k4 As Integer
        Dim sCrqty, sPRqty, sAmount, sGstvalue, sigstValue, sExemptvalue, sAlert, sCgstValue, sSgstValue As Double
        Dim sActrate, sprate, psale, snarration, sgstn, sStateCode, sigstn As String
        Dim i, serialNo As Integer
        Dim slGstrate As Double
        Dim sDelQty, sTotalRcdQty As Double
        Dim stype, sbillno, partyname, sMillName, sTransType, sTransport, sVehicleNo, StateName, GrpParty As String
        Dim incrP As Integer = 0
        Dim ssalesInvNo, sLrNo As String
        Dim dtSales, dtPurchase, dtExem As Date
        Dim dtMain1, dtRate, dtAmount, dtAdjust, dtDoc As DataTable
        Dim Doubletotal As Double = 0
        Dim CtmpTot As Double
        ' Detaching the DataSource first is needed because a data-bound DataGridView refuses
        ' Rows.Add and Rows.Clear. Dropping the columns lets the 18 report columns below be
        ' rebuilt from scratch on each run.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        Dim APIstring As String

        Dim serial As Integer
        Dim dt1 As DataTable
        Dim str As String
        Dim sB2B, sIEXP, sGrpCode As String
        Dim tmp As Double
        Dim dttemp, ssalesexlcr As DataTable
        Dim dtHsn As New DataTable
        Dim OtherStockable As String = ""
        Dim OtherStockable1 As String = ""
        Dim OtherStockable2 As String = ""
        Dim VoucherTypeQry As String = ""
        str = ""
        dtRate = New DataTable()
        dtMain1 = New DataTable()
        dt1 = New DataTable
        dttemp = New DataTable
        ssalesexlcr = New DataTable
        Dim dblSCREDIT As Double
        Dim CreditAmount As Double
        Dim CreditAmount1 As Double
        Dim SalesPersonID As String = ""
        Dim QrdtRec As DataTable
        Dim SalesPersonNm As String = ""
        Dim P_clause As String = ""
        Dim platform As Integer = 0
        Dim sCrqty1 As Double = 0
        Dim sCrqty2 As Double = 0
        Dim sCrqty3 As Double = 0
        Dim sCrqty4 As Double = 0
        Dim sCrqty5 As Double = 0
        Dim CashAmount As Double = 0
        Dim CardAmount As Double = 0
        Dim ECSAmount As Double = 0
        Dim ChqAmount As Double = 0
        Dim RrecAmount As Double = 0
        Dim draftAmount As Double = 0
        Dim TotcashAmount As Double = 0
        Dim TotcardAmount As Double = 0
        Dim TotECSAmount As Double = 0
        Dim TotchqAmount As Double = 0
        Dim TotRrecAmount As Double = 0
        Dim TotdraftAmount As Double = 0
        str = ""
        ' MRECNO is selected as an empty string literal, so the column exists in dtMain1 for the
        ' MBOOK NO cell. Both PARTY joins are LEFT JOINs, so a voucher whose party or salesperson
        ' code is missing still appears, with a null name.
        str = "SELECT VOUCHERdetail.*, VOUCHER.MOP, VOUCHER.MOPNO, VOUCHER.MOPDATE, PARTY.PNAME,VOUCHER.salespersonno,VOUCHER.narration "
        str = str & ", PARTY1.PNAME AS SALESMAN,'' as MRECNO "
        str = str & "FROM ((VOUCHERdetail LEFT JOIN VOUCHER ON VOUCHER.MNO=VOUCHERDETAIL.MNO) "
        str = str & "LEFT JOIN PARTY ON VOUCHERDETAIL.PCODE=PARTY.PCODE) LEFT JOIN PARTY AS PARTY1 ON VOUCHER.salespersonno=PARTY1.PCODE "
        ' Only debit lines of vouchers flagged isAdvancePayment=1 are kept. The dates go into
        ' Jet/Access # date literals, so P_Dt1 and P_Dt2 must render in a form the database parses
        ' as a date.
        str = str & "where VOUCHER.isAdvancePayment=1 and VOUCHERDETAIL.mdate between # " & P_Dt1 & "# and # " & P_Dt2 & "# AND VOUCHERDETAIL.acctype='Dr' "


        If SalesPersonID <> "" Then
            str = str & " and  VOUCHER.SalesPersonNo in (" + SalesPersonID + ") "
            str = str & "order by  PARTY1.PNAME,VOUCHERDETAIL.[mdate],val(VOUCHERDETAIL.mno) "
        Else
            ' val(mno) sorts voucher numbers numerically within a date, so "9" comes before "10"
            ' rather than after it as plain text order would put it.
            str = str & " order by VOUCHERDETAIL.[mdate],val(VOUCHERDETAIL.mno) "
        End If

        str = str & " "
        dtMain1 = pmsFillTable(str, cnAdo)

        dg.Rows.Add()
        ' Column keys are the text indices "0" to "17", and all later code addresses cells by
        ' position. The key, the position and the header must stay in step if a column is
        ' inserted.
        dg.Columns.Add("0", "DATE")
        dg.Columns.Add("1", "PARTICULARS")
        dg.Columns.Add("2", "MNO")
        dg.Columns.Add("3", "AMT")
        dg.Columns.Add("4", "PAY MODE")
        dg.Columns.Add("5", "DD/CH NO")
        dg.Columns.Add("6", "DD/CH DATE")
        dg.Columns.Add("7", "AGT INV")
        dg.Columns.Add("8", "INV DATE")
        dg.Columns.Add("9", "INV AMT")
        dg.Columns.Add("10", "NARRATION")
        dg.Columns.Add("11", "BANK NAME")
        dg.Columns.Add("12", "MBOOK NO")
        dg.Columns.Add("13", "CASH AMT")
        dg.Columns.Add("14", "CHQ AMT")
        dg.Columns.Add("15", "CARD AMT")
        dg.Columns.Add("16", "ESC AMT")
        dg.Columns.Add("17", "DRAFT AMT")
        Dim fErntrybgClr As Boolean = False

        dg.Rows.Add()
        Dim smno As String
        Dim spname As String
        Dim sstot As Double
        Dim sptotal As Double
        sptotal = 0
        Dim soldpty As String = ""
        Dim snewpty As String = ""
        Dim scount As Long
        Dim dadv As Double
        Dim totadv As Double
        Dim fdt As DataTable
        Dim fstr As String
        Dim s As Double
        Dim dt2 As DataTable
        Dim sadv As Double
        Dim str1 As String
        Dim srec As String
        Dim sactype As String
        Dim sbal As Double
        Dim sadvamt As Double
        Dim srcptno As String
        Dim sfrom As String
        Dim stype1 As Double
        Dim samt As Double
        Dim srcptdt As String
        Dim j1 As Integer
        Dim m1 As String
        Dim m2 As String
        Dim sfdt As String
        Dim spaymode As String
        Dim i1 As Integer
        Dim k As Integer
        Dim sjv As String
        Dim sinv As String
        Dim sinvamt As String
        Dim sdate As String
        Dim sdadv As Double
        Dim snewinvamt As String
        Dim qr As String
        Dim dt As DataTable

        ' One pass per selected voucher line. Row 0 exists from the Add above, and each pass adds
        ' at least one more row (the Add after the amount query), so dg.Rows(j) is always present
        ' when the pass for j starts.
        For j = 0 To dtMain1.Rows.Count - 1
            ''''''''''''sales person
            If SalesPersonID <> "" Then
                SalesPersonNm = dtMain1.Rows(j)("SALESMAN").ToString
                If SalesPersonNm <> snewpty Then
                    If scount > 1 Then
                        dg.Rows(j).Cells(1).Value = "S Total : "
                        dg.Rows(j).Cells(3).Value = dtMain1.Rows(j)("stot")
                        dg.Rows.Add()
                    End If
                    sstot = 0
                    scount = 0
                    SalesPersonNm = dtMain1.Rows(j)("SALESMAN").ToString
                    dg.Rows.Add()
                End If
                snewpty = dtMain1.Rows(j)("SALESMAN").ToString
            End If
            '''''''''date
            dg.Rows(j).Cells(0).Value = dtMain1.Rows(j)("mdate").ToString
            ' smno keys every later lookup for this voucher: the amount sums and the adjustvalue
            ' search.
            smno = dtMain1.Rows(j)("mno").ToString
            If dtMain1.Rows(j)("acctype").ToString = "Dr" Then
                dg.Rows(j).Cells(1).Value = dtMain1.Rows(j)("pname").ToString
                ' Sums the credit side of this voucher that was posted to parties whose
                ' accounttype is 16 or 17. Single quotes in the voucher number are doubled so the
                ' value stays inside the SQL literal.
                str = "select sum(Cramount) as qa from VOUCHERdetail where  (mdate between # " & P_Dt1 & "# and # " & P_Dt2 & "#  and (pcode in (select party.pcode from party where (accounttype=16 or accounttype=17)) and mno='" & Replace(LTrim(RTrim(smno)), "'", "''") & "')) AND VOUCHERDETAIL.acctype='Cr'"
                dtAmount = pmsFillTable(str, cnAdo)
                dg.Rows.Add()
                If dtAmount.Rows(0)("QA") = False Then
                    dg.Rows(j).Cells(3).Value = dtAmount.Rows(0)("qa").ToString
                    sptotal = sptotal + dtAmount.Rows(0)("qa").ToString
                    sstot = sstot + dtAmount.Rows(0)("qa").ToString
                End If
            End If
            dg.Rows(j).Cells(2).Value = dtMain1.Rows(j)("mno").ToString
            ' The one-letter MOP codes map to display text: C Cash, D Draft, H Chq., E ECS, R
            ' Card. Only non-cash modes copy the instrument number and date into cells 5 and 6. An
            ' unknown code leaves PAY MODE blank, which the second pass then treats as having no
            ' mode.
            If dtMain1.Rows(j)("mop").ToString = "C" Then
                dg.Rows(j).Cells(4).Value = "Cash"
            ElseIf dtMain1.Rows(j)("mop").ToString = "D" Then
                dg.Rows(j).Cells(4).Value = "Draft"
                dg.Rows(j).Cells(5).Value = dtMain1.Rows(j)("mopno").ToString
                dg.Rows(j).Cells(6).Value = dtMain1.Rows(j)("mopdate").ToString
            ElseIf dtMain1.Rows(j)("mop").ToString = "H" Then
                dg.Rows(j).Cells(4).Value = "Chq."
                dg.Rows(j).Cells(5).Value = dtMain1.Rows(j)("mopno").ToString
                dg.Rows(j).Cells(6).Value = dtMain1.Rows(j)("mopdate").ToString
            ElseIf dtMain1.Rows(j)("mop").ToString = "E" Then
                dg.Rows(j).Cells(4).Value = "ECS"
                dg.Rows(j).Cells(5).Value = dtMain1.Rows(j)("mopno").ToString
                dg.Rows(j).Cells(6).Value = dtMain1.Rows(j)("mopdate").ToString
            ElseIf dtMain1.Rows(j)("mop").ToString = "R" Then
                dg.Rows(j).Cells(4).Value = "Card"
                dg.Rows(j).Cells(5).Value = dtMain1.Rows(j)("mopno").ToString
                dg.Rows(j).Cells(6).Value = dtMain1.Rows(j)("mopdate").ToString
            End If

            ' Option Strict Off lets the text of paid convert to a number for this comparison.
            ' Only vouchers with a positive paid value get their adjustments listed.
            If dtMain1.Rows(j)("paid").ToString > 0 Then
                m1 = ""
                m2 = ""
                sfdt = ""
                ' Finds adjustments from both directions. Type 7 rows name this voucher as tono,
                ' so the linked document is in fromno. Type 4 rows name it as fromno, so the
                ' linked document is in tono. orderby fixes the order shared by the three lists
                ' built below.
                str = "select adjustvalue.* from adjustvalue where ((tono ='" & Replace(LTrim(RTrim(smno)), "'", "''") & "' and type=7) or (fromno ='" & Replace(LTrim(RTrim(smno)), "'", "''") & "' and type=4)) order by orderby"
                dtAdjust = pmsFillTable(str, cnAdo)
                dg.Rows.Add()

                ' Builds three parallel comma-separated strings: m1 holds document references,
                ' sfdt their dates and m2 their amounts. A comma is added only once a string
                ' already has content. Example: a type 7 purchase 12 for 400 followed by a type 4
                ' opening 3 for 100 gives m1 "D12,O3" and m2 "400,100".
                For j1 = 0 To dtAdjust.Rows.Count - 1
                    If dtAdjust.Rows(j1)("Type").ToString = 7 Then

                        If Len(LTrim(RTrim(m1))) > 0 Then
                            m1 = m1 + ","
                        End If
                        If Len(LTrim(RTrim(sfdt))) > 0 Then
                            sfdt = sfdt + ","
                        End If
                        ' An opening-balance link is prefixed "O" and dated from
                        ' openingbalance.date, found by no1 and type 'Purchase'. Format with an
                        ' empty pattern renders the date in the general date form.
                        If dtAdjust.Rows(j1)("totype").ToString = "Opening" Then
                            m1 = m1 + "O" + LTrim(RTrim(dtAdjust.Rows(j1)("fromno").ToString))
                            sfrom = dtAdjust.Rows(j1)("fromno").ToString
                            str = "select openingbalance.* from openingbalance where no1='" + Replace(LTrim(RTrim(sfrom)), "'", "''") + "' and type='Purchase'"
                            dtDoc = pmsFillTable(str, cnAdo)
                            dg.Rows.Add()
                            sfdt = sfdt + Format(CDate(dtDoc.Rows(0)("date")), "")
                        ElseIf dtAdjust.Rows(j1)("totype").ToString = "" Or dtAdjust.Rows(j1)("totype").ToString = "Purchase" Then
                            m1 = m1 + "D" + LTrim(RTrim(dtAdjust.Rows(j1)("fromno").ToString))
                            str = "SELECT * FROM PURCHASE WHERE PURCHASE.SNO='" & Replace(dtAdjust.Rows(j1)("fromno").ToString, "'", "''") & "'"
                            dtDoc = pmsFillTable(str, cnAdo)
                            dg.Rows.Add()
                            sfdt = sfdt + Format(CDate(dtDoc.Rows(0)("sdate")), "")
                        Else
                            ' Any other document type is listed by its bare number, with no prefix
                            ' and no date.
                            m1 = m1 + LTrim(RTrim(dtAdjust.Rows(j1)("fromno").ToString))
                        End If


                        If Len(LTrim(RTrim(m2))) > 0 Then
                            m2 = m2 + ","
                        End If
                        ' Type 7 amounts are copied as the raw text of the amount column.
                        m2 = m2 + dtAdjust.Rows(j1)("amount").ToString
                    ElseIf dtAdjust.Rows(j1)("Type").ToString = 4 Then

                        If Len(LTrim(RTrim(m1))) > 0 Then
                            m1 = m1 + ","
                        End If
                        If Len(LTrim(RTrim(sfdt))) > 0 Then
                            sfdt = sfdt + ","
                        End If
                        If dtAdjust.Rows(j1)("totype").ToString = "opening" Then
                            m1 = m1 + "O" + LTrim(RTrim(dtAdjust.Rows(j1)("tono").ToString))
                            sfrom = dtAdjust.Rows(j1)("tono").ToString
                            str = "select openingbalance.* from openingbalance where no1='" + Replace(LTrim(RTrim(sfrom)), "'", "''") + "' and type='Purchase'"
                            dtDoc = pmsFillTable(str, cnAdo)
                            dg.Rows.Add()
                            sfdt = sfdt + Format(CDate(dtDoc.Rows(0)("date").ToString), "")
                        ElseIf dtAdjust.Rows(j1)("totype").ToString = "Purchase" Then
                            m1 = m1 + "D" + LTrim(RTrim(dtAdjust.Rows(j1)("tono").ToString))
                            str = "SELECT * FROM PURCHASE WHERE PURCHASE.SNO ='" & Replace(dtAdjust.Rows(j1)("tono").ToString, "'", "''") & "'"
                            dtDoc = pmsFillTable(str, cnAdo)
                            dg.Rows.Add()
                            sfdt = sfdt + Format(CDate(dtDoc.Rows(0)("sdate").ToString), "")
                        Else
                            m1 = m1 + LTrim(RTrim(dtAdjust.Rows(j1)("tono").ToString))
                        End If


                        If Len(LTrim(RTrim(m2))) > 0 Then
                            m2 = m2 + ","
                        End If
                        ' Val parses the leading number in the text, and Format with an empty
                        ' pattern prints it in general form. For example, "400.50" becomes
                        ' "400.5".
                        m2 = m2 & Format(Val(dtAdjust.Rows(j1)("amount").ToString), "")
                    End If

                Next

                ' The AGT INV, INV DATE and INV AMT cells receive the joined lists. A voucher with
                ' no matching adjustments gets empty strings here.
                dg.Rows(j).Cells(7).Value = m1
                dg.Rows(j).Cells(8).Value = sfdt

                dg.Rows(j).Cells(9).Value = m2

            End If
            If Not IsDBNull(dtMain1.Rows(j)("Narration").ToString) Then
                dg.Rows(j).Cells(10).Value = dtMain1.Rows(j)("narration").ToString
            End If

            ' Unlike the earlier query, this one has no acctype filter. It sums Cramount over all
            ' lines of the voucher for accounttype 16 or 17 parties in the window.
            str = "select sum(Cramount) as qa from VOUCHERdetail where (mdate between # " & P_Dt1 & "# and # " & P_Dt2 & "#  and (pcode in (select party.pcode from party where (accounttype=16 or accounttype=17)) and mno='" & Replace(LTrim(RTrim(smno)), "'", "''") & "'))"
            dtAmount = pmsFillTable(str, cnAdo)
            dg.Rows.Add()
            ' This value overwrites whatever cell 3 received earlier, so AMT always shows the
            ' unfiltered sum. For example, two lines of 500 and 300 show 800. The second pass
            ' splits this figure into the pay-mode columns.
            dg.Rows(j).Cells(3).Value = dtAmount.Rows(0)("qa").ToString
            dg.Rows(j).Cells(12).Value = IIf(IsDBNull(dtMain1.Rows(j)("mrecno").ToString), "", dtMain1.Rows(j)("mrecno").ToString)

            scount = scount + 1


        Next

        ' Running totals start at zero before the split pass. Cheque totals are kept in ChqAmount,
        ' and ECS and draft totals in k and k1.
        TotcashAmount = 0
        TotcardAmount = 0
        ChqAmount = 0
        TotECSAmount = 0
        TotdraftAmount = 0

        i = 1
        k = 0
        k1 = 0
        ' Walks every grid row, including blank ones, and routes the AMT value by the PAY MODE
        ' text. A blank row has Nothing in cell 4, which matches no literal and is not unequal to
        ' "", so it is skipped.
        For j1 = 0 To dg.Rows.Count - 1
            ' Cash goes to column 13, Card to 15, ECS to 16 and Draft to 17. Each amount is also
            ' added to that mode's running total.
            If dg.Rows(j1).Cells(4).Value = "Cash" Then
                dg.Rows(j1).Cells(13).Value = dg.Rows(j1).Cells(3).Value
                TotcashAmount = TotcashAmount + dg.Rows(j1).Cells(3).Value

            ElseIf dg.Rows(j1).Cells(4).Value = "Card" Then
                dg.Rows(j1).Cells(15).Value = dg.Rows(j1).Cells(3).Value
                TotcardAmount = TotcardAmount + dg.Rows(j1).Cells(3).Value

            ElseIf dg.Rows(j1).Cells(4).Value = "ECS" Then
                dg.Rows(j1).Cells(16).Value = dg.Rows(j1).Cells(3).Value
                k = k + dg.Rows(j1).Cells(3).Value

            ElseIf dg.Rows(j1).Cells(4).Value = "Draft" Then
                dg.Rows(j1).Cells(17).Value = dg.Rows(j1).Cells(3).Value
                k1 = k1 + dg.Rows(j1).Cells(3).Value

            ElseIf Microsoft.VisualBasic.Left(dg.Rows(j1).Cells(1).Value, 6) = "Total-" Then
                dg.Rows(j1).Cells(13).Value = TotcashAmount.ToString
                dg.Rows(j1).Cells(14).Value = ChqAmount.ToString
                dg.Rows(j1).Cells(15).Value = TotcardAmount.ToString
                dg.Rows(j1).Cells(16).Value = k.ToString
                dg.Rows(j1).Cells(17).Value = k1.ToString

                TotcashAmount = 0
                ChqAmount = 0
                TotcardAmount = 0
                k = 0
                k1 = 0

            ElseIf dg.Rows(j1).Cells(4).Value <> "" Then
                dg.Rows(j1).Cells(14).Value = dg.Rows(j1).Cells(3).Value
                ChqAmount = ChqAmount + dg.Rows(j1).Cells(3).Value
            End If

        Next

        For i = 0 To serial - 1
            dg.Rows(0).Cells(i).Value = i + 1
        Next

        ' Widths and header alignment are set by position after the data is written, and assume
        ' all 18 columns were created above.
        dg.Columns.Item(0).Width = 150
        dg.Columns.Item(1).Width = 250
        dg.Columns.Item(2).Width = 150
        dg.Columns.Item(3).Width = 150
        dg.Columns.Item(4).Width = 150
        dg.Columns.Item(5).Width = 150
        dg.Columns.Item(6).Width = 150
        dg.Columns.Item(7).Width = 250
        dg.Columns.Item(8).Width = 150
        dg.Columns.Item(9).Width = 150
        dg.Columns.Item(10).Width = 150
        dg.Columns.Item(11).Width = 150
        dg.Columns.Item(12).Width = 150
        dg.Columns.Item(13).Width = 150
        dg.Columns.Item(14).Width = 150
        dg.Columns.Item(15).Width = 150
        dg.Columns.Item(16).Width = 250
        dg.Columns.Item(17).Width = 150

        dg.Columns.Item(0).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns.Item(1).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns.Item(2).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns.Item(3).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft

        dg.Columns.Item(4).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns.Item(5).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns.Item(6).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns.Item(7).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft

        dg.Columns.Item(8).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns.Item(9).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns.Item(10).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns.Item(11).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft

        dg.Columns.Item(12).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns.Item(13).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns.Item(14).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns.Item(15).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft

        dg.Columns.Item(16).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns.Item(17).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft

    End Sub

    ''' <summary>
    ''' Entry point for the adjusted variant. It prepares an empty SaleTable and default flags, sets
    ''' the caption and delegates the grid building. FromDate and ToDate are passed through, while
    ''' the caption text uses cdt1 and cdt2.
    ''' </summary>
    Public Sub ar_AdvpaymentAdjusted_Main(ByVal frm1 As Object, ByVal dg As DataGridView, ByVal lbl As Label, ByVal FromDate As Date, ByVal ToDate As Date, Optional ByVal defval As Integer = 1)
        ' Errors anywhere, including inside the delegated call's statements here, are skipped so
        ' that cnAdo.Close at the end is still reached.
        On Error Resume Next

        Dim cnAdo As New OleDbConnection
        pmsOpenConnection(cnAdo)

        Dim dtSale As New DataTable
        Dim dtSaleTax As New DataTable
        Dim dtExempted As New DataTable
        Dim dtCompany As New DataTable
        Dim itmnumber, i As Integer
        Dim inclusivebill As Boolean = False
        Dim inclusivebilllocal As Boolean = False
        Dim ACSIndustrybill As Boolean = False
        Dim Finalbill As Boolean = False
        Dim inclusivebilllocal2 As Boolean = False
        Dim CresteBillWithUnit As Boolean = False
        Dim outwardBill As Boolean = False


        dtSale = New DataTable
        dtSaleTax = New DataTable
        dtExempted = New DataTable
        dtCompany = New DataTable
        dtCompany.Rows.Clear()
        dtCompany.Columns.Clear()
        dtCompany = pmsFillTable("Select * from company", cnAdo)


        Dim dtItems As New DataTable
        dtItems.Clear()
        dtItems.Columns.Clear()

        dtItems = New DataTable
        dtItems.TableName = "SaleTable"

        itmnumber = 0

        ' JK_FrmCusparty is closed before the report is built.
        JK_FrmCusparty.Close()

        ' The caption shows the range as day/month/year, for example "From : [01/04/2024 To
        ' 31/03/2025]".
        lbl.Text = " Advance Payment Report [Adjusted] From : [" & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy") & "]"
        ' Passes the empty SaleTable with itmnumber 0, and every flag is False except the literal
        ' True in the eleventh position.
        ar_AdvpaymentAdjusted(frm1, dtItems, dg, FromDate, ToDate, itmnumber, ACSIndustrybill, Finalbill, inclusivebilllocal2, outwardBill, True, inclusivebill, inclusivebilllocal, False)

        ' Closes only this routine's connection, after the delegated report has finished.
        cnAdo.Close()

    End Sub

End Module
