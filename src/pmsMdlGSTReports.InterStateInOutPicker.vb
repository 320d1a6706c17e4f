' Collects the options for an inter/intra-state in/out register through a series of JK_FrmCusparty
' picker dialogs, then hands them to MR_InterstateInOut to fill the grid. The first dialog chooses
' the direction (IN or OUT), the state scope and an amount. The direction decides whether the
' second dialog offers purchase-side or sale-side transaction types, along with registration and
' comparison choices. A third dialog lists tax parties. Each dialog is read through the shared
' JK_FrmCusparty form after JK_LoadCusparty returns, and is closed before the next one opens, so
' the order of loading, reading and closing matters.
Imports System.Data.OleDb

Partial Module pmsMdlGSTReports

    Sub MR_InterStateInOut_Main(ByVal frm1 As Object, ByVal dg As DataGridView, lbl As Label, _
                             ByVal FromDate As Date, ByVal ToDate As Date, Optional ByVal defval As Integer = 1)
        ' Any runtime error moves on to the next statement, so a failed picker read leaves its
        ' flag at the value set earlier instead of stopping the report.
        On Error Resume Next
        Dim cn As New OleDbConnection
        pmsOpenConnection(cn)
        Dim dt As New DataTable
        Dim dt1 As New DataTable
        Dim dt2 As New DataTable
        Dim dt3 As New DataTable
        Dim sql, sql1, sql2, strcol, strwidth, strformat, sql3 As String
        Dim bywhat As String
        Dim checkstate As Boolean = False
        Dim checkcat As Boolean = False
        Dim decimalno As Integer
        dt = New DataTable
        dt1 = New DataTable
        dt2 = New DataTable
        dt3 = New DataTable
        dt3.Rows.Clear()
        dt3.Columns.Clear()
        dt3 = pmsFillTable("Select * from company", cn)
        Dim dtSale As New DataTable
        dtSale.Clear()
        dtSale.Columns.Clear()
        dtSale = New DataTable
        dtSale.TableName = "SaleTable"
        decimalno = 0
        ' Preset the amount box to zero so that an untouched entry yields amt1 = 0.
        JK_FrmCusparty.Text1.Text = "0"
        sql = "|SL|IN,OUT"
        strcol = "Select Type"
        strwidth = "1000"
        strformat = "1"
        sql1 = "|SL|InterState,IntraState"
        sql2 = "SELECT "
        sql3 = "2000"
        strformat = "1"
        ' Loads the first picker: the IN/OUT list into the first grid, the InterState/IntraState
        ' list into the second, plus the amount box. The results are read back from JK_FrmCusparty
        ' below.
        JK_LoadCusparty(sql, 1, strcol, strwidth, strformat, 2, cn, , "Enter Amt", , sql1, 1, sql2, sql3, strformat, 1, cn)
        Dim chk1, chk2 As Integer
        Dim amt1 As Double
        Dim ii As Integer
        ' A first grid holding just one row is taken as no usable choice, and the routine returns
        ' without building the report.
        If JK_FrmCusparty.DataGridView1.RowCount = 1 Then
            Exit Sub
        End If
        ' Row 0 is IN. chk1 = 1 selects the purchase-side branch; anything else (OUT) gives 2 and
        ' the sale-side branch.
        If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
            chk1 = 1
        Else
            chk1 = 2
        End If
        ' chk2 encodes the state scope: only InterState gives 1, only IntraState gives 2, and both
        ' or neither give 3.
        If JK_FrmCusparty.DataGridView2.Rows(0).Cells(0).Value = True And _
        JK_FrmCusparty.DataGridView2.Rows(1).Cells(0).Value = True Then
            chk2 = 3
        Else
            If JK_FrmCusparty.DataGridView2.Rows(0).Cells(0).Value = True Then
                chk2 = 1
            Else
                If JK_FrmCusparty.DataGridView2.Rows(1).Cells(0).Value = True Then
                    chk2 = 2
                Else
                    chk2 = 3
                End If
            End If
        End If
        ' Val parses the trimmed text, so zero, negative or non-numeric input all end up as 0.
        If Val(LTrim(RTrim(JK_FrmCusparty.Text1.Text))) > 0 Then
            amt1 = Val(LTrim(RTrim(JK_FrmCusparty.Text1.Text)))
        Else
            amt1 = 0
        End If
        If JK_FrmCusparty.DataGridView1.RowCount = 0 Then
            Exit Sub
        End If
        JK_FrmCusparty.Close()
        Dim ChkVal As Integer
        Dim gg1 As String
        Dim chk4, chk5 As Integer
        If chk1 = 1 Then
            'Loading Purchase
            sql = "|SL|Purchase,Transferin,Credit"
            strcol = "SELECT TYPE"
            strwidth = "2000"
            strformat = "1"
            sql1 = "|SL|Register,UnRegister"
            sql2 = "SELECT "
            sql3 = "2000"
            strformat = "1"
            bywhat = "|SL|>,<="
            Dim strcola As String = "SELECT"
            Dim strwidtha As String = "1500"
            Dim formata As String = "1"

            ' Second picker: three transaction types in grid 1, Register/UnRegister in grid 2 and
            ' the > / <= comparison in grid 3.
            JK_LoadCusparty(sql, 1, strcol, strwidth, strformat, 1, cn, , , , sql1, 1, sql2, sql3, strformat, 2, cn, bywhat, 1, strcola, strwidtha, formata, 2, cn)
            If JK_FrmCusparty.DataGridView1.RowCount = 1 Then
                Exit Sub
            End If
            ' ChkVal weights the three type rows as 4, 2 and 1 and adds the checked ones. For
            ' example, Purchase and Credit checked gives 4 + 1 = 5. No row checked is treated as
            ' all three, giving 7.
            ChkVal = 1
            If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
                If JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                    If JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True Then
                        ChkVal = 7
                    Else
                        ChkVal = 6
                    End If
                Else
                    If JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True Then
                        ChkVal = 5
                    Else
                        ChkVal = 4
                    End If
                End If

            Else
                If JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                    If JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True Then
                        ChkVal = 3
                    Else
                        ChkVal = 2
                    End If
                Else
                    If JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True Then
                        ChkVal = 1
                    Else
                        ChkVal = 7
                    End If
                End If
            End If
            gg1 = "Invdate"
        ElseIf chk1 = 2 Then
            'Loading Sale
            sql = "|SL|Sale,Transferout,Debit"
            ' Mirrors the purchase branch with the sale-side types, so ChkVal keeps the same 4/2/1
            ' meaning here.
            strcol = "SELECT TYPE"
            strwidth = "2000"
            strformat = "1"
            sql1 = "|SL|Register,UnRegister"
            sql2 = "SELECT S"
            sql3 = "2000"
            strformat = "1"
            bywhat = "|SL|>,<="
            Dim strcola As String = "SELECT"
            Dim strwidtha As String = "1500"
            Dim formata As String = "1"

            JK_LoadCusparty(sql, 1, strcol, strwidth, strformat, 1, cn, , , , sql1, 1, sql2, sql3, strformat, 2, cn, bywhat, 1, strcola, strwidtha, formata, 2, cn)
            If JK_FrmCusparty.DataGridView1.RowCount = 1 Then
                Exit Sub
            End If
            ChkVal = 1
            If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
                If JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                    If JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True Then
                        ChkVal = 7
                    Else
                        ChkVal = 6
                    End If
                Else
                    If JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True Then
                        ChkVal = 5
                    Else
                        ChkVal = 4
                    End If
                End If

            Else
                If JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                    If JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True Then
                        ChkVal = 3
                    Else
                        ChkVal = 2
                    End If
                Else
                    If JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True Then
                        ChkVal = 1
                    Else
                        ChkVal = 7
                    End If
                End If
            End If
            gg1 = "Invdate"
        End If
        chk4 = 1
        ' chk4 is 1 when Register (row 0 of grid 2) is checked, otherwise 2, which covers
        ' UnRegister only or nothing checked.
        If JK_FrmCusparty.DataGridView2.Rows(0).Cells(0).Value = True Then
            chk4 = 1
        Else
            chk4 = 2
        End If
        chk5 = 1
        ' chk5 is 1 when > (row 0 of grid 3) is checked, otherwise 2.
        If JK_FrmCusparty.DataGridView3.Rows(0).Cells(0).Value = True Then
            chk5 = 1
        Else
            chk5 = 2
        End If
        If JK_FrmCusparty.DataGridView1.RowCount = 1 Then
            Exit Sub
        End If
        ' The type picker is closed only after all three grids are read, because the checks above
        ' come from its controls.
        JK_FrmCusparty.Close()
        sql = "SELECT party.pname,party.pcode FROM party " & _
                " WHERE party.accounttype=20 " & _
                " ORDER BY party.pname"

        ' Third picker lists parties with accounttype 20, shown under a TAX column and sorted by
        ' name.
        JK_LoadCusparty(sql, 0, "TAX, Code", "3000,800", "1,1", 1, cn)
        Dim NewPName As String = ""
        Dim ii1 As Integer = 0
        Dim ii2 As Integer = 0
        If JK_FrmCusparty.DataGridView1.RowCount = 1 Then
            Exit Sub
        End If
        ' Scanning starts at row 1 and takes the value in column 2 of each checked row, building a
        ' comma-separated list. ii2 counts the checked rows.
        For ii = 1 To JK_FrmCusparty.DataGridView1.RowCount - 1
            If JK_FrmCusparty.DataGridView1.Rows(ii).Cells(0).Value = True Then
                If NewPName = "" Then
                    NewPName = JK_FrmCusparty.DataGridView1.Rows(ii).Cells(2).Value
                Else
                    NewPName = NewPName & "," & JK_FrmCusparty.DataGridView1.Rows(ii).Cells(2).Value
                End If
                ii1 = ii1 + 1
                ii2 = ii2 + 1
            End If
        Next ii
        ' When nothing was checked, every listed row is used, so an empty choice means all tax
        ' parties.
        If ii2 = 0 Then
            For ii = 1 To JK_FrmCusparty.DataGridView1.RowCount - 1
                If NewPName = "" Then
                    NewPName = JK_FrmCusparty.DataGridView1.Rows(ii).Cells(2).Value
                Else
                    NewPName = NewPName & "," & JK_FrmCusparty.DataGridView1.Rows(ii).Cells(2).Value
                End If
                ii1 = ii1 + 1
            Next ii
        End If
        JK_FrmCusparty.Close()
        ' The heading dates come from cdt1 and cdt2, formatted dd/MM/yyyy.
        lbl.Text = " Inter/Intra State In/Out Register From : " & _
                "[" & Format(cdt1, "dd/MM/yyyy") & " To " & _
                Format(cdt2, "dd/MM/yyyy") & "]"
        ' All gathered choices go to MR_InterstateInOut together with the empty dtSale table and
        ' the target grid. The connection is closed only after it returns.
        MR_InterstateInOut(frm1, dtSale, dg, FromDate, ToDate, ChkVal, gg1, NewPName, chk4, chk5, amt1, chk1, chk2, checkstate, True, False, False, False)
        cn.Close()
        Exit Sub
    End Sub

End Module
