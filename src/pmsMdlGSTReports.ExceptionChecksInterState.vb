' Builds three GST exception reports of sales for the date range P_Dt1 to P_Dt2 and shows them in
' a DataGridView passed in by the caller. Each method opens its own OleDb connection through
' pmsOpenConnection, runs Access-style SQL through pmsFillTable, fills the grid, sizes and aligns
' its columns, and closes the connection. The first method builds a DataTable with coloured group
' headings and count rows and binds it to the grid; the other two add grid rows directly. No state
' is kept between the methods, so they can be called in any order. All three run under On Error
' Resume Next and show the most recent error's description once, before the grid is laid out.
Imports brimeRa.mdlCommon
Imports brimeRa.JK_ModCommonForAll
Imports System.Data.Odbc
Imports System.IO.File
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports Microsoft.VisualBasic.ApplicationServices
Imports NewtonSoft.JSON

Partial Module pmsMdlGSTReports

    ''' <summary>
    ''' Sorts the period's sales into three groups: party in the company's state but with a sale
    ''' line in the first tax list, party in another state with a line outside that list, and party
    ''' with no state code. It writes a heading row before each group and a "TOTAL BILL" count row
    ''' after it, then highlights the heading rows in the grid.
    ''' </summary>
    Public Sub RG_InterStateVsIntraState(dg As DataGridView)
        ' On Error Resume Next skips any failing statement and runs the next one; an error raised
        ' while the rows are built is reported once before the grid is bound.
        On Error Resume Next
        ' The connection is opened here and closed on each exit path: the missing-state-code exit
        ' and the end of the method.
        Dim mOleCon As New OleDb.OleDbConnection

        pmsOpenConnection(mOleCon)

        Dim mdt_ As New DataTable
        mdt_.Clear()
        mdt_.Columns.Clear()
        mdt_ = New DataTable
        ' MR_CreateColumnForInterIntra must give this table at least seven columns, because the
        ' loop below writes cells 0 to 6.
        mdt_.TableName = "SaleTable"
        pmsLoadGrossGSTR1(mOleCon)

        MR_CreateColumnForInterIntra(mdt_)

        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()

        Dim smonth As Date, emonth As Date
        smonth = cdt1
        emonth = cdt2

        Dim count, scode As Integer
        Dim sql, str1, str2, str3 As String
        Dim drN As DataRow

        Dim tblcompany As New DataTable
        ' Only the first company row with a usable state code is read; later rows are ignored.
        tblcompany = pmsFillTable("select statecode from company where (((company.statecode)<>'0')) AND (((IsNull([company].[STATECODE]))=False))", mOleCon)
        count = 0
        count = tblcompany.Rows.Count

        If count = 0 Then
            MsgBox("StateCode not Defined Of Company")
            mOleCon.Close()
            Exit Sub
        Else
            scode = tblcompany.Rows(0).Item("statecode")
            tblcompany.Dispose()
        End If

        ' Distinct tax names whose plan structure has gsttype 1; the loop below joins them into an
        ' SQL IN list.
        tblcompany = pmsFillTable("SELECT distinct  taxplan.taxname FROM taxplan INNER JOIN taxplanstructure ON taxplan.account = taxplanstructure.AccountNo where taxplanstructure.gsttype=1", mOleCon)

        Dim taxname As String
        taxname = ""
        Dim fg As Integer
        fg = 0
        ' Each name is quoted, and any quote inside it is doubled. Names A and B's give
        ' 'A','B''s'. With no names the list stays empty.
        While fg <= tblcompany.Rows.Count - 1
            If taxname = "" Then
                taxname = "'" & tblcompany.Rows(fg).Item("taxname").ToString.Replace("'", "''") & "'"
            Else
                taxname = taxname & ",'" & tblcompany.Rows(fg).Item("taxname").ToString.Replace("'", "''") & "'"
            End If
            fg = fg + 1
        End While

        ' Group 1 (ttp '1'): party state equals the company state, but a sale line's taxper is in
        ' the gsttype 1 list.
        str1 = "SELECT statemaster.StateName,statemaster.StateCode,'1' as ttp,sale.csno, sale.invno as INVNO, sale.invdate AS INVDATE, sale.gross AS GROSS,party.pname AS PARTY, party.address1 AS ADDRESS, party.phone1 AS PHONE, party.bstno AS [GST NO] " &
            "FROM ((sale LEFT JOIN party ON sale.pcode = party.pcode) left join saledetail on sale.invno=saledetail.invno ) left join statemaster on party.statecode=statemaster.StateCode WHERE party.statecode='" & scode & "' and gross>0 AND party.statecode<>'' AND (((party.statecode)<>'0')) and (((IsNull([party].[STATECODE]))=False)) and saledetail.taxper in (" & taxname & ") and sale.invdate between #" & P_Dt1 & "# and #" & P_Dt2 & "# "
        ' Group 2 (ttp '2'): party state differs from the company state, but a sale line's taxper
        ' is outside the gsttype 1 list.
        str2 = "SELECT statemaster.StateName,statemaster.StateCode,'2' as ttp,sale.csno, sale.invno as INVNO, sale.invdate AS INVDATE, sale.gross AS GROSS,party.pname AS PARTY, party.address1 AS ADDRESS, party.phone1 AS PHONE, party.bstno AS [GST NO] " &
            "FROM ((sale LEFT JOIN party ON sale.pcode = party.pcode) left join saledetail on sale.invno=saledetail.invno ) left join statemaster on party.statecode=statemaster.StateCode WHERE party.statecode<>'" & scode & "' and gross>0 AND party.statecode<>'' AND (((party.statecode)<>'0')) and (((IsNull([party].[STATECODE]))=False)) and saledetail.taxper not in (" & taxname & ") and sale.invdate between #" & P_Dt1 & "# and #" & P_Dt2 & "# "
        ' Group 3 (ttp '3'): the party state code is '0', empty or null. This query has no
        ' saledetail join, and the state columns are blank.
        str3 = "SELECT '' AS StateName,'' AS StateCode,'3' as ttp,sale.csno, sale.invno as INVNO, sale.invdate AS INVDATE, sale.gross AS GROSS,party.pname AS PARTY, party.address1 AS ADDRESS, party.phone1 AS PHONE, party.bstno AS [GST NO] " &
            "FROM sale LEFT JOIN party ON sale.pcode = party.pcode WHERE gross>0 AND (party.statecode='0' OR party.statecode='' OR IsNull([party].[STATECODE])=TRUE) and sale.invdate between #" & P_Dt1 & "# and #" & P_Dt2 & "# "

        ' UNION without ALL removes identical rows, so an invoice joined to several matching
        ' saledetail lines shows once in its group. The order by ttp keeps each group together, so
        ' the loop can spot group changes.
        sql = str1 & " union " & str2 & " union " & str3 & " order by ttp,invdate,csno"
        Dim vat As New DataTable
        vat = pmsFillTable(sql, mOleCon)
        Dim showrow As String
        Dim pevenrow, partycrt, savepevenrow As Integer
        Dim pttp, ottp As String
        ' pevenrow holds the grid index of the last row added, and showrow collects the indexes of
        ' the heading rows. partycrt counts invoices in the current group, and ottp holds the
        ' previous row's group.
        showrow = "" : pevenrow = 0 : savepevenrow = 2 : pttp = "" : ottp = "" : partycrt = 0

        fg = 0
        While fg <= vat.Rows.Count - 1
            drN = mdt_.NewRow

            pttp = vat.Rows(fg).Item("ttp")
            ' A new group begins when ttp differs from the previous row's. The first row always
            ' starts one, because ottp begins empty.
            If pttp <> ottp Then
                ' The count row for the group just finished is written only when it held more than
                ' one invoice. A single-invoice group is followed directly by the next heading.
                If partycrt > 1 Then
                    drN = mdt_.NewRow
                    drN(0) = "TOTAL BILL : " & partycrt
                    mdt_.Rows.Add(drN)
                    savepevenrow = savepevenrow + 1
                    pevenrow = pevenrow + 1
                End If
                drN = mdt_.NewRow
                If vat.Rows(fg).Item("ttp") = "1" Then
                    drN(0) = "INTRA STATE TO INTER STATE SALE"
                ElseIf vat.Rows(fg).Item("ttp") = "2" Then
                    drN(0) = "INTER STATE TO INTRA STATE SALE"
                Else
                    drN(0) = "NO PLACE OF SUPPLY"
                End If

                ' Trace: heading at index 0, invoices at 1 and 2, count row at 3 (pevenrow 3). The
                ' next heading then gets pevenrow 4, so showrow becomes "0,4". At fg 0 no
                ' increment is needed, because the first heading is index 0.
                If fg > 0 Then
                    pevenrow = pevenrow + 1
                End If
                If showrow = "" Then
                    showrow = pevenrow
                Else
                    showrow = showrow & "," & pevenrow
                End If

                mdt_.Rows.Add(drN)
                savepevenrow = savepevenrow + 1
                partycrt = 0
            End If
            ottp = vat.Rows(fg).Item("ttp")

            ' The invoice row is added after pevenrow is advanced, so pevenrow again matches its
            ' index.
            pevenrow = pevenrow + 1
            partycrt = partycrt + 1

            drN = mdt_.NewRow
            drN(0) = vat.Rows(fg).Item("PARTY")
            drN(1) = vat.Rows(fg).Item("ADDRESS")
            drN(2) = vat.Rows(fg).Item("StateName")
            drN(3) = vat.Rows(fg).Item("StateCode")
            drN(4) = vat.Rows(fg).Item("INVNO")
            ' Dates show as day/month/two-digit year. Gross 1234.5 shows as 1234.50.
            drN(5) = Format(vat.Rows(fg).Item("INVDATE"), "dd/MM/yy")
            drN(6) = Format(vat.Rows(fg).Item("GROSS"), "########0.00")

            mdt_.Rows.Add(drN)
            savepevenrow = savepevenrow + 1
            fg = fg + 1
        End While

        ' The last group gets its count row whenever it has at least one invoice, unlike the check
        ' inside the loop.
        If partycrt > 0 Then
            drN = mdt_.NewRow
            drN(0) = "TOTAL BILL : " & partycrt
            mdt_.Rows.Add(drN)
            savepevenrow = savepevenrow + 1
        End If

        If Err.Number <> 0 Then
            MsgBox(Err.Description)
            Err.Clear()
        End If

        ' Binding must come before the colouring, because the row indexes in showrow refer to rows
        ' of the bound table.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        dg.DataSource = mdt_
        ' With no sale rows, showrow is empty and Split yields one empty element. The lookup that
        ' fails for it is passed over by On Error Resume Next.
        Dim spll() As String = Split(showrow, ",")
        For pp = 0 To UBound(spll)
            dg.Rows(spll(pp)).Cells(0).Style.BackColor = Color.Yellow
        Next
        ' Column 6 holds the gross amount, so both its header and its cells are right-aligned.
        dg.Columns(0).Width = 220
        dg.Columns(0).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(1).Width = 140
        dg.Columns(1).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(2).Width = 100
        dg.Columns(2).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(3).Width = 60
        dg.Columns(3).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(4).Width = 100
        dg.Columns(4).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(5).Width = 100
        dg.Columns(5).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(6).Width = 80
        dg.Columns(6).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(6).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

        count = 0 : scode = 0 : fg = 0 : pevenrow = 0 : partycrt = 0 : savepevenrow = 0
        taxname = Nothing
        sql = Nothing
        str1 = Nothing : str2 = Nothing : str3 = Nothing
        pttp = Nothing : ottp = Nothing
        mOleCon.Close()
    End Sub

    ''' <summary>
    ''' Lists group 1 sales from the method above: parties in the company's state with a sale line
    ''' taxed under a gsttype 1 tax name. It adds the rows straight to an unbound grid and prefixes
    ''' each row with the company's state name and code.
    ''' </summary>
    Public Sub RG_CompanyState_PartyState_InterStateSale(dg As DataGridView)
        On Error Resume Next
        Dim mOleCon As New OleDb.OleDbConnection

        pmsOpenConnection(mOleCon)

        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        Dim smonth As Date, emonth As Date
        ' The queries filter on P_Dt1 and P_Dt2, not on these copies.
        smonth = cdt1
        emonth = cdt2
        Dim swtype As String
        Dim count, scode As Integer
        Dim sql, str1, str2, str3, itrqry As String

        Dim oldgstno As String
        Dim tblcompany As New DataTable
        ' STATE is read along with the code, so that the first column can show both.
        tblcompany = pmsFillTable("select statecode,STATE from company where (((company.statecode)<>'0')) AND (((IsNull([company].[STATECODE]))=False))", mOleCon)
        count = 0
        count = tblcompany.Rows.Count

        If count = 0 Then
            MsgBox("StateCode not Defined Of Company")
            mOleCon.Close()
            Exit Sub
        Else
            scode = tblcompany.Rows(0).Item("statecode")
            swtype = tblcompany.Rows(0).Item("state")
            tblcompany.Dispose()
        End If

        tblcompany = pmsFillTable("SELECT distinct  taxplan.taxname FROM taxplan INNER JOIN taxplanstructure ON taxplan.account = taxplanstructure.AccountNo where taxplanstructure.gsttype=1", mOleCon)

        Dim taxname As String
        taxname = ""
        Dim fg As Integer
        fg = 0
        ' The same quoted, comma-separated IN list is built as in RG_InterStateVsIntraState.
        While fg <= tblcompany.Rows.Count - 1
            If taxname = "" Then
                taxname = "'" & tblcompany.Rows(fg).Item("taxname").ToString.Replace("'", "''") & "'"
            Else
                taxname = taxname & ",'" & tblcompany.Rows(fg).Item("taxname").ToString.Replace("'", "''") & "'"
            End If
            fg = fg + 1
        End While

        str1 = "SELECT statemaster.StateName,statemaster.StateCode,'1' as ttp,sale.csno, sale.invno as INVNO, sale.invdate AS INVDATE, sale.gross AS GROSS,party.pname AS PARTY, party.address1 AS ADDRESS, party.phone1 AS PHONE, party.bstno   " &
            "FROM ((sale LEFT JOIN party ON sale.pcode = party.pcode) left join saledetail on sale.invno=saledetail.invno ) left join statemaster on party.statecode=statemaster.StateCode WHERE party.statecode='" & scode & "' and gross>0 AND party.statecode<>'' AND (((party.statecode)<>'0')) and (((IsNull([party].[STATECODE]))=False)) and saledetail.taxper in (" & taxname & ") and sale.invdate between #" & P_Dt1 & "# and #" & P_Dt2 & "# "

        ' Without the union of the method above, an invoice appears once for each matching
        ' saledetail line.
        sql = str1 & " order by invdate,csno"
        Dim vat As New DataTable
        vat = pmsFillTable(sql, mOleCon)

        dg.Columns.Add("1", "FIRM STATE NAME&CODE")
        dg.Columns.Add("2", "INV NO")
        dg.Columns.Add("3", "INV DATE")
        dg.Columns.Add("4", "PARTY")
        dg.Columns.Add("5", "ADDRESS")
        dg.Columns.Add("6", "STATE NAME")
        dg.Columns.Add("7", "STATE CODE")
        dg.Columns.Add("8", "GST NO")
        dg.Columns.Add("9", "GROSS")
        ' This blank row exists before the loop, so that dg.Rows(i) is valid for i = 0. Each pass
        ' adds the next row, which leaves one empty row after the last filled one.
        dg.Rows.Add()

        For i = 0 To vat.Rows.Count - 1
            ' A company state "X" with code 24 gives "X-24" in every row.
            dg.Rows(i).Cells(0).Value = swtype & "-" & scode
            dg.Rows(i).Cells(1).Value = vat.Rows(i).Item("invno").ToString
            ' The date goes through its string form and CDate before being formatted as
            ' dd/MM/yyyy.
            dg.Rows(i).Cells(2).Value = Format(CDate(vat.Rows(i).Item("invdate").ToString), "dd/MM/yyyy")
            dg.Rows(i).Cells(3).Value = vat.Rows(i).Item("PARTY").ToString
            dg.Rows(i).Cells(4).Value = vat.Rows(i).Item("ADDRESS").ToString
            dg.Rows(i).Cells(5).Value = vat.Rows(i).Item("StateName").ToString
            dg.Rows(i).Cells(6).Value = vat.Rows(i).Item("StateCode").ToString
            dg.Rows(i).Cells(7).Value = vat.Rows(i).Item("bstno").ToString
            ' Val turns an empty or non-numeric gross into 0, which shows as 0.00.
            dg.Rows(i).Cells(8).Value = Format(Val(vat.Rows(i).Item("gross").ToString), "########0.00")

            dg.Rows.Add()
        Next

        ' Errors raised later, while the columns are laid out, are not reported.
        If Err.Number <> 0 Then
            MsgBox(Err.Description)
            Err.Clear()
        End If

        dg.Columns(3).Width = 150
        dg.Columns(4).Width = 150
        dg.Columns(6).Width = 60

        dg.Columns(0).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(1).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(2).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(3).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(4).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(5).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(8).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(8).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        count = 0 : scode = 0 : fg = 0
        taxname = Nothing
        sql = Nothing
        str1 = Nothing : str2 = Nothing : str3 = Nothing : itrqry = Nothing
        oldgstno = Nothing
        swtype = Nothing
        mOleCon.Close()
    End Sub

    ''' <summary>
    ''' Lists sales with a positive prodwisetax in the period, but only when the company's partytype
    ''' is 1 or 2. For any other type, the grid gets its headers and one blank row.
    ''' </summary>
    Public Sub RG_Composite_Unregister_Company(dg As DataGridView)
        On Error Resume Next
        Dim mOleCon As New OleDb.OleDbConnection
        pmsOpenConnection(mOleCon)

        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        Dim smonth As Date, emonth As Date
        smonth = cdt1
        emonth = cdt2

        Dim partytype As Integer
        Dim strqry As String

        Dim tblpartytype As New DataTable
        tblpartytype = pmsFillTable("select partytype from company", mOleCon)
        ' If the company table has no rows, this read fails and is skipped. partytype then stays
        ' 0, and the query below is not run.
        partytype = tblpartytype.Rows(0).Item("partytype")
        tblpartytype.Dispose()

        strqry = ""

        ' The table starts empty, so when the query is skipped the fill loop does not run.
        Dim tblcomprgadata As New DataTable
        If partytype = 1 Or partytype = 2 Then

            strqry = "SELECT party.pname, " &
                    "party.bstno, party.statecode, party.state, sale.invno, sale.invdate,sale.gross,party.address1 " &
                    "FROM sale INNER JOIN party ON sale.pcode = party.pcode " &
                    "WHERE sale.prodwisetax>0 AND sale.invdate between #" & P_Dt1 & "# and #" & P_Dt2 & "#  "

            tblcomprgadata = pmsFillTable(strqry, mOleCon)
        End If

        If Err.Number <> 0 Then
            MsgBox(Err.Description)
            Err.Clear()
        End If

        ' There is no firm state column here, so the invoice number takes column 0 and gross takes
        ' column 7.
        dg.Columns.Add("2", "INV NO")
        dg.Columns.Add("3", "INV DATE")
        dg.Columns.Add("4", "PARTY")
        dg.Columns.Add("5", "ADDRESS")
        dg.Columns.Add("6", "STATE NAME")
        dg.Columns.Add("7", "STATE CODE")
        dg.Columns.Add("8", "GST NO")
        dg.Columns.Add("9", "GROSS")
        ' As in the method above, the blank row lets dg.Rows(i) exist for the first pass, and each
        ' pass adds the row for the next one.
        dg.Rows.Add()

        For i = 0 To tblcomprgadata.Rows.Count - 1

            dg.Rows(i).Cells(0).Value = tblcomprgadata.Rows(i).Item("invno").ToString
            dg.Rows(i).Cells(1).Value = Format(CDate(tblcomprgadata.Rows(i).Item("invdate").ToString), "dd/MM/yyyy")
            dg.Rows(i).Cells(2).Value = tblcomprgadata.Rows(i).Item("pname").ToString
            dg.Rows(i).Cells(3).Value = tblcomprgadata.Rows(i).Item("address1").ToString
            ' The state name comes from party.state, not from statemaster as in the other two
            ' reports.
            dg.Rows(i).Cells(4).Value = tblcomprgadata.Rows(i).Item("state").ToString
            dg.Rows(i).Cells(5).Value = tblcomprgadata.Rows(i).Item("StateCode").ToString
            dg.Rows(i).Cells(6).Value = tblcomprgadata.Rows(i).Item("bstno").ToString
            dg.Rows(i).Cells(7).Value = Format(Val(tblcomprgadata.Rows(i).Item("gross").ToString), "########0.00")

            dg.Rows.Add()
        Next

        ' Columns 2 and 3 hold party and address, and column 5 holds the state code.
        dg.Columns(2).Width = 150
        dg.Columns(3).Width = 150
        dg.Columns(5).Width = 60

        dg.Columns(0).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(1).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(2).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(3).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(4).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(5).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft

        dg.Columns(7).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(7).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

        partytype = 0
        mOleCon.Close()

    End Sub

End Module
