' Builds advance-receipt reports into a DataGridView from an OLE DB database, and separately
' checks whether a table exists over an ADO connection. Each public _Main entry opens its own
' connection, closes JK_FrmCusparty, writes a heading into the label and hands the grid to a
' worker routine. The adjusted worker queries advance-payment vouchers for the range in
' JK_ModCommonForAll.P_Dt1 and P_Dt2. It fills one grid row per voucher, lists the adjustvalue
' entries and linked documents against each, then makes a second pass that copies amounts into
' per-payment-mode columns. Every routine here runs under On Error Resume Next, so a failing
' statement is skipped and execution continues with the next one.
Imports System.Data.OleDb

Partial Module dorlelioMdlGSTReports
    ''' <summary>
    ''' Returns True for an empty tblName as soon as the connection is open, without reading the
    ''' schema. Otherwise it walks the provider's table list and compares each TABLE_NAME to tblName
    ''' through LCase, so "Party" matches "PARTY". It returns True on the first match and False once
    ''' the schema recordset reaches EOF.
    ''' </summary>
    Public Function MR_CheckTableExistance(tblName As String, constring As String) As Boolean
        On Error Resume Next
        Dim adoConn As ADODB.Connection
        Dim adoRS As ADODB.Recordset
        adoConn = New ADODB.Connection
        adoConn.ConnectionString = constring
        adoConn.Open()
        If tblName = "" Then
            MR_CheckTableExistance = True
            Exit Function
        End If
        adoRS = New ADODB.Recordset
        ' OpenSchema replaces the Recordset created on the line above; with adSchemaTables it
        ' yields one row per table, each carrying a TABLE_NAME field.
        adoRS = adoConn.OpenSchema(ADODB.SchemaEnum.adSchemaTables)
        Do While Not adoRS.EOF
            If LCase(adoRS.Fields("TABLE_NAME").Value) = LCase(tblName) Then
                adoConn.Close()
                MR_CheckTableExistance = True
                Exit Function
            Else
                adoRS.MoveNext()
            End If
        Loop
        Return False
    End Function

    ''' <summary>
    ''' Entry point for the adjusted report. It loads the company table and prepares an empty
    ''' DataTable named SaleTable before delegating all grid work to ar_AdvancepaymentAdjusted on
    ''' the caller's grid.
    ''' </summary>
    Public Sub MR_AdvancepaymentAdjusted_Main(ByVal frm1 As Object, ByVal dg As DataGridView, ByVal lbl As Label, ByVal FromDate As Date, ByVal ToDate As Date, Optional defval As Integer = 1)
        On Error Resume Next
        Dim Acpt As OleDb.OleDbConnection
        Acpt = New OleDb.OleDbConnection
        dorlelioOpenConnection(Acpt)
        Dim dt As New DataTable
        Dim dt1 As New DataTable
        Dim dt2 As New DataTable
        Dim dtComp As New DataTable
        Dim dtMain As DataTable
        Dim lcr As Boolean = False
        Dim lcrall As Boolean = False
        Dim exemptrate As Boolean = False
        Dim nilrate As Boolean = False
        Dim nongstrate As Boolean = False
        Dim minqty As Integer
        Dim pflag As Boolean = False
        Dim oninvdt As Boolean = False

        dt = New DataTable
        dt1 = New DataTable
        dt2 = New DataTable
        dtComp = New DataTable
        dtComp.Rows.Clear()
        dtComp.Columns.Clear()
        dtComp = dorlelioFillTable("Select * from company", Acpt)
        dtMain = New DataTable
        dtMain.Clear()
        dtMain.Columns.Clear()
        dtMain = New DataTable
        dtMain.TableName = "SaleTable"
        minqty = 0
        JK_FrmCusparty.Close()
        ' The range shown in the heading comes from JK_ModCommonForAll.cdt1 and cdt2 in dd/MM/yyyy
        ' form, so 5 April 2024 shows as 05/04/2024. The FromDate and ToDate parameters are not
        ' used for it.
        lbl.Text = " Advance Receipt Report [Adjusted] From : [" & Format(JK_ModCommonForAll.cdt1, "dd/MM/yyyy") & " To " & Format(JK_ModCommonForAll.cdt2, "dd/MM/yyyy") & "]"
        ' minqty, which is 0 here, fills the artype position. useCusParty is passed True and pflag
        ' False, while lcr and lcrall keep their False values.
        ar_AdvancepaymentAdjusted(frm1, dtMain, dg, FromDate, ToDate, minqty, exemptrate, nilrate, nongstrate, oninvdt, True, lcr, lcrall, False)
        Acpt.Close()
    End Sub
    ''' <summary>
    ''' Fills dg in two passes. The first pass writes one row per advance voucher, with its party,
    ''' amount, pay mode and adjustment details. The second pass reads those rows back and copies
    ''' each amount into the column for its pay mode, keeping running totals. The grid is rebuilt
    ''' from scratch each call.
    ''' </summary>
    Private Sub ar_AdvancepaymentAdjusted(ByVal frm1 As Object, ByVal dtMain As DataTable, ByVal dg As DataGridView, ByVal FromDate As Date, ByVal ToDate As Date, artype As Integer, ByVal exemptrate As Boolean, ByVal nilrate As Boolean, ByVal nongstrate As Boolean, ByVal oninvdt As Boolean, Optional ByVal useCusParty As Boolean = True, Optional ByVal lcr As Boolean = False, Optional lcrall As Boolean = False, Optional ByVal pflag As Boolean = False)
        On Error Resume Next
        Dim Acpt As OleDbConnection
        Acpt = New OleDbConnection
        dorlelioOpenConnection(Acpt)
        Dim str As String
        Dim i, j, qcount As Integer
        Dim dt, dt1, dtAdjust, dtLinkedDoc As DataTable

        ' DataSource is cleared before Rows.Clear because a data-bound DataGridView refuses to
        ' clear its rows programmatically. This lets the same grid be reused after it showed a
        ' bound report.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()

        dt1 = New DataTable

        str = ""

        dt = New DataTable

        Dim ord As String
        Dim filterSalesPerson As String

        'Sales Person Filter
        filterSalesPerson = ""
        ' filterSalesPerson is set to an empty string just above, so the Else ordering is the one
        ' used. For the same reason, the salesman subtotal block in the loop below is not entered.
        If filterSalesPerson <> "" Then
            ord = " and  VOUCHER.SalesPersonNo in (" & filterSalesPerson & ") order by  PARTY1.PNAME" & ",VOUCHERDETAIL.[mdate],val(VOUCHERDETAIL.mno) "
        Else
            ord = " order by VOUCHERDETAIL.[mdate],val(VOUCHERDETAIL.mno) "
        End If

        ' The query keeps only Dr detail lines of vouchers flagged isAdvancePayment=1 with paid>0
        ' inside the P_Dt1–P_Dt2 range. The #…# delimiters make Access/Jet date literals, so those
        ' globals must hold text the provider parses as dates. val(mno) sorts voucher numbers
        ' numerically, so "9" comes before "10". MRECNO is selected as a constant empty string.
        str = "SELECT VOUCHERdetail.*, VOUCHER.MOP, VOUCHER.MOPNO, VOUCHER.MOPDATE, PARTY.PNAME,VOUCHER.salespersonno,VOUCHER.narration, " & _
            "PARTY1.PNAME AS SALESMAN,'' as MRECNO " & _
        "FROM ((VOUCHERdetail LEFT JOIN VOUCHER ON VOUCHER.MNO=VOUCHERDETAIL.MNO) " & _
        "LEFT JOIN PARTY ON VOUCHERDETAIL.PCODE=PARTY.PCODE) " & _
        "LEFT JOIN PARTY AS PARTY1 ON VOUCHER.salespersonno=PARTY1.PCODE" & _
        " where VOUCHER.isAdvancePayment=1 and VOUCHERDETAIL.mdate between # " & JK_ModCommonForAll.P_Dt1 & "# and # " & JK_ModCommonForAll.P_Dt2 & "# AND VOUCHERDETAIL.acctype='Dr' and VOUCHERdetail.paid>0 " & ord & ""
        dt = dorlelioFillTable(str, Acpt)
        dg.Rows.Add()
        ' The column names "0" to "17" match the cell indexes used below. Cells(3) is AMT,
        ' Cells(7) to Cells(9) hold the adjustment lists, and Cells(13) to Cells(17) are the
        ' per-mode amounts filled in the second pass.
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
        dg.Rows.Add()

        Dim NARR As String

        Dim cashamt, invamt As Double
        Dim totamt As Integer
        Dim prevname As String = ""
        Dim currname As String = ""
        Dim CNT As Long
        Dim Amount1 As Double
        Dim Discount As Double
        Dim fno As String
        Dim k As Integer
        ' Grid row i always receives source row i. The Rows.Add calls scattered through the loop
        ' only keep the grid ahead of the index, which leaves blank rows after the last filled
        ' one.
        For i = 0 To dt.Rows.Count - 1
            '------------Salesman Total Start----------------------------------
            If filterSalesPerson <> "" Then
                ' With a salesman filter active, a change in SALESMAN between consecutive rows
                ' would reset Amount1 and CNT. A subtotal line is written only when more than one
                ' row was counted for the previous salesman.
                currname = dt.Rows(i).Item("SALESMAN").ToString()
                If currname <> prevname Then
                    If CNT > 1 Then
                        dg.Rows(i).Cells(1).Value = "S Total : "
                        dg.Rows(i).Cells(3).Value = dt.Rows(i).Item("stot")
                        dg.Rows.Add()
                    End If
                    Amount1 = 0
                    CNT = 0
                    Dim uname1 = dt.Rows(i).Item("SALESMAN").ToString()
                    dg.Rows.Add()
                End If
                prevname = dt.Rows(i).Item("SALESMAN").ToString()
            End If

            dg.Rows(i).Cells(0).Value = dt.Rows(i).Item("mdate").ToString

            ' NARR holds this row's voucher number. Trimmed of spaces, it is the key for every
            ' lookup in this iteration.
            NARR = dt.Rows(i).Item("mno").ToString
            ' The main query already restricts rows to acctype 'Dr', so this branch is taken for
            ' every row.
            If dt.Rows(i).Item("acctype").ToString = "Dr" Then
                dg.Rows(i).Cells(1).Value = dt.Rows(i).Item("pname").ToString
                ' Sums the credit amounts on this voucher posted to parties whose accounttype is
                ' 16 or 17, limited to Cr lines within the report range.
                str = "select sum(Cramount) as qa from VOUCHERdetail where  (mdate between # " & JK_ModCommonForAll.P_Dt1 & "# and # " & JK_ModCommonForAll.P_Dt2 & "#  and (pcode in (select party.pcode from party where (accounttype=16 or accounttype=17)) and mno='" & LTrim(RTrim(NARR)) & "')) AND VOUCHERDETAIL.acctype='Cr'"
                dt1 = dorlelioFillTable(str, Acpt)
                dg.Rows.Add()
                If dt1.Rows(0).Item("QA") = False Then
                    dg.Rows(i).Cells(3).Value = dt1.Rows(0).Item("qa").ToString
                    cashamt = cashamt + dt1.Rows(0).Item("qa").ToString
                    Amount1 = Amount1 + dt1.Rows(0).Item("qa").ToString
                End If

            End If

            dg.Rows(i).Cells(2).Value = dt.Rows(i).Item("mno").ToString

            ' Maps the MOP code to a display name: C becomes Cash, D Draft, H Chq., E ECS and R
            ' Card. Every mode except Cash also copies MOPNO and MOPDATE into columns 5 and 6. Any
            ' other code leaves the pay mode cell empty, which keeps the row out of the second
            ' pass.
            If dt.Rows(i).Item("mop").ToString = "C" Then
                dg.Rows(i).Cells(4).Value = "Cash"

            ElseIf dt.Rows(i).Item("mop").ToString = "D" Then
                dg.Rows(i).Cells(4).Value = "Draft"
                dg.Rows(i).Cells(5).Value = dt.Rows(i).Item("mopno").ToString
                dg.Rows(i).Cells(6).Value = dt.Rows(i).Item("mopdate").ToString

            ElseIf dt.Rows(i).Item("mop").ToString = "H" Then
                dg.Rows(i).Cells(4).Value = "Chq."
                dg.Rows(i).Cells(5).Value = dt.Rows(i).Item("mopno").ToString
                dg.Rows(i).Cells(6).Value = dt.Rows(i).Item("mopdate").ToString

            ElseIf dt.Rows(i).Item("mop").ToString = "E" Then
                dg.Rows(i).Cells(4).Value = "ECS"
                dg.Rows(i).Cells(5).Value = dt.Rows(i).Item("mopno").ToString
                dg.Rows(i).Cells(6).Value = dt.Rows(i).Item("mopdate").ToString

            ElseIf dt.Rows(i).Item("mop").ToString = "R" Then
                dg.Rows(i).Cells(4).Value = "Card"
                dg.Rows(i).Cells(5).Value = dt.Rows(i).Item("mopno").ToString
                dg.Rows(i).Cells(6).Value = dt.Rows(i).Item("mopdate").ToString

            End If

            ' The WHERE clause already requires paid>0, so the adjustment lookup runs for every
            ' row.
            If dt.Rows(i).Item("paid").ToString > 0 Then

                Dim fromVouch As String = ""
                Dim invDate As String = ""
                Dim fAmt As String = ""
                ' Collects adjustments in both directions for this voucher. Type 7 rows name it in
                ' tono and point back through fromno, while type 4 rows name it in fromno and
                ' point forward through tono. Both are taken in orderby sequence.
                str = "select adjustvalue.* from adjustvalue where ((tono ='" & LTrim(RTrim(NARR)) & "' and type=7) or (fromno ='" & LTrim(RTrim(NARR)) & "' and type=4)) order by orderby"
                dtAdjust = dorlelioFillTable(str, Acpt)
                dg.Rows.Add()
                ' Builds three parallel comma-separated lists: linked document numbers, their
                ' dates and the adjusted amounts. For example, a Purchase entry with fromno 12 and
                ' amount 500, followed by an Opening entry with fromno 3 and amount 200, yields
                ' "D12,O3" and "500,200". A comma is added only when the list already has text.
                For k = 0 To dtAdjust.Rows.Count - 1
                    If dtAdjust.Rows(k).Item("Type").ToString = 7 Then
                        If Len(LTrim(RTrim(fromVouch))) > 0 Then
                            fromVouch = fromVouch & ","
                        End If
                        If Len(LTrim(RTrim(invDate))) > 0 Then
                            invDate = invDate & ","
                        End If
                        ' Opening-balance documents get an "O" prefix, and their date comes from
                        ' openingbalance.date where no1 matches and type is 'Purchase'. If no row
                        ' matches, Rows(0) raises an error that is skipped, and no date is
                        ' appended for that entry.
                        If dtAdjust.Rows(k).Item("totype").ToString = "Opening" Then
                            fromVouch = fromVouch & "O" & LTrim(RTrim(dtAdjust.Rows(k).Item("fromno").ToString))
                            fno = dtAdjust.Rows(k).Item("fromno").ToString
                            str = "select openingbalance.* from openingbalance where no1='" & LTrim(RTrim(fno)) & "' and type='Purchase'"
                            dtLinkedDoc = dorlelioFillTable(str, Acpt)
                            dg.Rows.Add()
                            invDate = invDate & Format(CDate(dtLinkedDoc.Rows(0).Item("date")), "")
                        ElseIf dtAdjust.Rows(k).Item("totype").ToString = "" Or dtAdjust.Rows(k).Item("totype").ToString = "Purchase" Then
                            fromVouch = fromVouch & "D" & LTrim(RTrim(dtAdjust.Rows(k).Item("fromno").ToString))
                            str = "SELECT * FROM PURCHASE WHERE PURCHASE.SNO='" & dtAdjust.Rows(k).Item("fromno").ToString & "'"
                            dtLinkedDoc = dorlelioFillTable(str, Acpt)
                            dg.Rows.Add()
                            invDate = invDate & Format(CDate(dtLinkedDoc.Rows(0).Item("sdate")), "")

                        Else
                            ' For any other totype, the bare document number is appended with no
                            ' prefix and no date.
                            fromVouch = fromVouch & LTrim(RTrim(dtAdjust.Rows(k).Item("fromno").ToString))
                        End If
                        If Len(LTrim(RTrim(fAmt))) > 0 Then
                            fAmt = fAmt & ","
                        End If
                        fAmt = fAmt & dtAdjust.Rows(k).Item("amount").ToString
                    ElseIf dtAdjust.Rows(k).Item("Type").ToString = 4 Then
                        If Len(LTrim(RTrim(fromVouch))) > 0 Then
                            fromVouch = fromVouch & ","
                        End If
                        If Len(LTrim(RTrim(invDate))) > 0 Then
                            invDate = invDate & ","
                        End If
                        ' In this branch the counterpart is tono, and the test is against
                        ' lower-case "opening". An empty totype is not treated as Purchase here,
                        ' so it falls to the bare-number Else branch.
                        If dtAdjust.Rows(k).Item("totype").ToString = "opening" Then
                            fromVouch = fromVouch & "O" & LTrim(RTrim(dtAdjust.Rows(k).Item("tono").ToString))
                            fno = dtAdjust.Rows(k).Item("tono").ToString
                            str = "select openingbalance.* from openingbalance where no1='" & LTrim(RTrim(fno)) & "' and type='Purchase'"
                            dtLinkedDoc = dorlelioFillTable(str, Acpt)
                            dg.Rows.Add()
                            invDate = invDate & Format(CDate(dtLinkedDoc.Rows(0).Item("date").ToString), "")
                        ElseIf dtAdjust.Rows(k).Item("totype").ToString = "Purchase" Then
                            fromVouch = fromVouch & "D" & LTrim(RTrim(dtAdjust.Rows(k).Item("tono").ToString))
                            str = "SELECT * FROM PURCHASE WHERE PURCHASE.SNO ='" & dtAdjust.Rows(k).Item("tono").ToString & "'"
                            dtLinkedDoc = dorlelioFillTable(str, Acpt)
                            dg.Rows.Add()
                            invDate = invDate & Format(CDate(dtLinkedDoc.Rows(0).Item("sdate").ToString), "")
                        Else
                            fromVouch = fromVouch & LTrim(RTrim(dtAdjust.Rows(k).Item("tono").ToString))
                        End If
                        If Len(LTrim(RTrim(fAmt))) > 0 Then
                            fAmt = fAmt & ","
                        End If
                        ' Val followed by Format with an empty pattern normalises the stored
                        ' amount. For example, "500.50" becomes "500.5". The type 7 branch appends
                        ' the raw text instead.
                        fAmt = fAmt & Format(Val(dtAdjust.Rows(k).Item("amount").ToString), "")
                    End If
                Next k
                ' The lists are written even when no adjustment rows exist, in which case the
                ' three cells receive empty strings.
                dg.Rows(i).Cells(7).Value = fromVouch
                dg.Rows(i).Cells(8).Value = invDate
                dg.Rows(i).Cells(9).Value = fAmt

            End If

            ' ToString turns a null narration into an empty string. IsDBNull on that string is
            ' therefore False, and the cell always receives text, which may be empty.
            If IsDBNull(dt.Rows(i).Item("Narration").ToString) = False Then
                dg.Rows(i).Cells(10).Value = dt.Rows(i).Item("narration").ToString
            End If
            ' This repeats the earlier credit sum without the acctype='Cr' condition. Its result
            ' overwrites column 3, so AMT finally shows this query's total for the voucher.
            str = "select sum(Cramount) as qa from VOUCHERdetail where (mdate between # " & JK_ModCommonForAll.P_Dt1 & "# and # " & JK_ModCommonForAll.P_Dt2 & "#  and (pcode in (select party.pcode from party where (accounttype=16 or accounttype=17)) and mno='" & LTrim(RTrim(NARR)) & "'))"
            dt1 = dorlelioFillTable(str, Acpt)
            dg.Rows.Add()
            dg.Rows(i).Cells(3).Value = dt1.Rows(0).Item("qa").ToString
            ' MRECNO is the constant '' from the main query, so column 12 receives an empty
            ' string.
            dg.Rows(i).Cells(12).Value = IIf(IsDBNull(dt.Rows(i).Item("mrecno").ToString), "", dt.Rows(i).Item("mrecno").ToString)

            ' CNT counts rows since the last salesman change. Only the salesman subtotal test
            ' reads it.
            CNT = CNT + 1

        Next i

        ' The second pass starts with its running totals at zero. Discount is not reset here and
        ' accumulates the Card amounts.
        cashamt = 0
        invamt = 0
        totamt = 1
        Dim echqamt As Integer = 0
        Dim dftamt As Integer = 0

        For i = 0 To dg.Rows.Count - 1
            ' Blank rows hold Nothing in column 4, which VB compares as equal to an empty string,
            ' so they match none of these branches. Cash amounts go to column 13, Card to 15, ECS
            ' to 16 and Draft to 17, each added to its own total.
            If dg.Rows(i).Cells(4).Value = "Cash" Then
                dg.Rows(i).Cells(13).Value = dg.Rows(i).Cells(3).Value
                cashamt = cashamt + dg.Rows(i).Cells(3).Value
            ElseIf dg.Rows(i).Cells(4).Value = "Card" Then
                dg.Rows(i).Cells(15).Value = dg.Rows(i).Cells(3).Value
                Discount = Discount + dg.Rows(i).Cells(3).Value
            ElseIf dg.Rows(i).Cells(4).Value = "ECS" Then
                dg.Rows(i).Cells(16).Value = dg.Rows(i).Cells(3).Value
                echqamt = echqamt + dg.Rows(i).Cells(3).Value
            ElseIf dg.Rows(i).Cells(4).Value = "Draft" Then
                dg.Rows(i).Cells(17).Value = dg.Rows(i).Cells(3).Value
                dftamt = dftamt + dg.Rows(i).Cells(3).Value

            ElseIf Left(dg.Rows(i).Cells(1).Value, 6) = "Total-" Then
                dg.Rows(i).Cells(13).Value = cashamt.ToString
                dg.Rows(i).Cells(14).Value = invamt.ToString
                dg.Rows(i).Cells(15).Value = Discount.ToString
                dg.Rows(i).Cells(16).Value = echqamt.ToString
                dg.Rows(i).Cells(17).Value = dftamt.ToString
                cashamt = 0
                invamt = 0
                Discount = 0
                echqamt = 0
                dftamt = 0
            ElseIf (dg.Rows(i).Cells(4).Value <> "") Then
                dg.Rows(i).Cells(14).Value = dg.Rows(i).Cells(3).Value
                invamt = invamt + dg.Rows(i).Cells(3).Value
            End If

        Next

        'Print Sr. No
        For J = 0 To qcount - 1
            dg.Rows(0).Cells(J).Value = J + 1
        Next J

        ' Widths are set by index in the same order the columns were added. Particulars, the
        ' against-invoice list and column 16 are wider than the rest.
        dg.Columns(0).Width = 150 ' "DATE")
        dg.Columns(1).Width = 250 ' "PARTICULARS")
        dg.Columns(2).Width = 150 ' "MNO")
        dg.Columns(3).Width = 150 '  "AMT")
        dg.Columns(4).Width = 150 '  "PAY MODE")
        dg.Columns(5).Width = 150 '  "DD/CH NO")
        dg.Columns(6).Width = 150 '  "DD/CH DATE")
        dg.Columns(7).Width = 250 ' "AGT INV")
        dg.Columns(8).Width = 150 '  "INV DATE")
        dg.Columns(9).Width = 150 ' "INV AMT")
        dg.Columns(10).Width = 150 '  "NARRATION")
        dg.Columns(11).Width = 150 '  "BANK NAME")
        dg.Columns(12).Width = 150 ' "MBOOK NO")
        dg.Columns(13).Width = 150 '  "CASH AMT")
        dg.Columns(14).Width = 150 ' "CHQ AMT")
        dg.Columns(15).Width = 150 ' "CARD AMT")
        dg.Columns(16).Width = 250 ' "ESC AMT")
        dg.Columns(17).Width = 150 '  "DRAFT AMT")

        ' All eighteen header cells are left-aligned, including those of the amount columns.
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
    ''' Entry point for the un-adjusted report. It prepares the connection, the company table and an
    ''' empty SaleTable exactly as the adjusted entry does. The only differences are the heading
    ''' text and handing the grid to ar_AdvancepaymentUnAdjusted.
    ''' </summary>
    Public Sub MR_AdvancepaymentUnAdjusted_Main(ByVal frm1 As Object, ByVal dg As DataGridView, ByVal lbl As Label, ByVal FromDate As Date, ByVal ToDate As Date, Optional defval As Integer = 1)
        On Error Resume Next
        Dim Acpt As OleDb.OleDbConnection
        Acpt = New OleDb.OleDbConnection
        dorlelioOpenConnection(Acpt)
        Dim dt As New DataTable
        Dim dt1 As New DataTable
        Dim dt2 As New DataTable
        Dim dtComp As New DataTable
        Dim dtMain As DataTable
        Dim lcr As Boolean = False
        Dim lcrall As Boolean = False
        Dim exemptrate As Boolean = False
        Dim nilrate As Boolean = False
        Dim nongstrate As Boolean = False
        Dim minqty As Integer
        Dim pflag As Boolean = False
        Dim oninvdt As Boolean = False

        dt = New DataTable
        dt1 = New DataTable
        dt2 = New DataTable
        dtComp = New DataTable
        dtComp.Rows.Clear()
        dtComp.Columns.Clear()
        dtComp = dorlelioFillTable("Select * from company", Acpt)
        dtMain = New DataTable
        dtMain.Clear()
        dtMain.Columns.Clear()
        dtMain = New DataTable
        dtMain.TableName = "SaleTable"
        minqty = 0
        JK_FrmCusparty.Close()
        ' The heading range again comes from JK_ModCommonForAll.cdt1 and cdt2, formatted
        ' dd/MM/yyyy, rather than from FromDate and ToDate.
        lbl.Text = " Advanced Receipt Report [Un-Adjusted] From : [" & Format(JK_ModCommonForAll.cdt1, "dd/MM/yyyy") & " To " & Format(JK_ModCommonForAll.cdt2, "dd/MM/yyyy") & "]"
        ' The arguments follow the same order and values as the adjusted call. minqty, at 0, fills
        ' the artype position, and useCusParty is passed True.
        ar_AdvancepaymentUnAdjusted(frm1, dtMain, dg, FromDate, ToDate, minqty, exemptrate, nilrate, nongstrate, oninvdt, True, lcr, lcrall, False)
        Acpt.Close()
    End Sub

End Module
