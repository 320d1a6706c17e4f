' Builds the B2CS summary grid of a GSTR-1 report as a seven-column table of untyped cells, where
' the top rows serve as headings. Two helpers add the columns and write three heading rows: row 0
' holds the captions for the totals, row 1 is blank and row 2 holds the column titles.
' MR_B2CSGST_Vr1_5 reads the year bounds from the first company row and prepares the data on one
' shared connection. It then binds the table to the grid and styles it by column and row index, so
' the column order must stay fixed.
Imports System.Data.OleDb
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Partial Module pmsMdlGSTReports
    Friend Sub MR_B2CSCOLUMN1_Vr1_5(ByVal dtAdv As DataTable)
        ' Adding a column name that already exists throws, and that error is skipped, so a second
        ' call keeps the existing columns and adds only missing ones.
        On Error Resume Next

        ' The caption column takes index 0 and A1 to A6 take indexes 1 to 6, which are the indexes
        ' the grid code styles.
        dtAdv.Columns.Add(New System.Data.DataColumn("Summary For B2CS(7)", GetType(Object)))

        dtAdv.Columns.Add(New System.Data.DataColumn("A1", GetType(Object)))
        dtAdv.Columns.Add(New System.Data.DataColumn("A2", GetType(Object)))
        dtAdv.Columns.Add(New System.Data.DataColumn("A3", GetType(Object)))
        dtAdv.Columns.Add(New System.Data.DataColumn("A4", GetType(Object)))
        dtAdv.Columns.Add(New System.Data.DataColumn("A5", GetType(Object)))
        dtAdv.Columns.Add(New System.Data.DataColumn("A6", GetType(Object)))

    End Sub

    Friend Sub MR_B2CSCOLUMN2_Vr1_5(ByVal dtAdv As DataTable)
        ' On a table with fewer than seven columns, each failing cell write is skipped and leaves
        ' that cell unset.
        On Error Resume Next
        Dim drr As DataRow
        ' Rows are appended, but the loop below writes to indexes 0 to 2, so the table must start
        ' empty. If two rows already exist, rows 2 to 4 are added while the headings overwrite
        ' rows 0 to 2.
        For Ctr As Integer = 0 To 2
            drr = dtAdv.NewRow()
            dtAdv.Rows.Add(drr)
        Next
        For Ctr As Integer = 0 To 2

            ' Row 2 gets the titles and row 0 the captions above the summed columns 4 and 5, while
            ' row 1 is left blank as a spacer.
            If Ctr = 2 Then
                dtAdv.Rows(Ctr)(0) = "Type"
                dtAdv.Rows(Ctr)(1) = "Place Of Supply"
                dtAdv.Rows(Ctr)(2) = "Applicable % of Tax Rate"
                dtAdv.Rows(Ctr)(3) = "Rate"
                dtAdv.Rows(Ctr)(4) = "Taxable Value"
                dtAdv.Rows(Ctr)(5) = "Cess Amount"
                dtAdv.Rows(Ctr)(6) = "E-Commerce GSTIN"
            Else

                If Ctr = 0 Then
                    dtAdv.Rows(Ctr)(0) = ""
                    dtAdv.Rows(Ctr)(1) = ""
                    dtAdv.Rows(Ctr)(2) = ""
                    dtAdv.Rows(Ctr)(3) = ""
                    dtAdv.Rows(Ctr)(4) = "Total Taxable  Value"
                    dtAdv.Rows(Ctr)(5) = "Total Cess"
                    dtAdv.Rows(Ctr)(6) = ""
                Else
                    dtAdv.Rows(Ctr)(0) = ""
                    dtAdv.Rows(Ctr)(1) = ""
                    dtAdv.Rows(Ctr)(2) = ""
                    dtAdv.Rows(Ctr)(3) = ""
                    dtAdv.Rows(Ctr)(4) = ""
                    dtAdv.Rows(Ctr)(5) = ""
                    dtAdv.Rows(Ctr)(6) = ""
                End If
            End If
        Next
        drr = Nothing
    End Sub
    Public Sub MR_B2CSGST_Vr1_5(ByVal dg As DataGridView, ByVal prjname As String, Optional ByVal src As Integer = 0, Optional ByVal b2cscdnr As Boolean = False, Optional ByVal ExNilAll As Boolean = False, Optional ByVal ExNilHsn As Boolean = False, Optional ByVal ExAll As Boolean = False, Optional ByVal ExHsn As Boolean = False, Optional ByVal NilAll As Boolean = False, Optional ByVal NilHsn As Boolean = False, Optional ByVal NonGstAll As Boolean = False, Optional ByVal NonGstHsn As Boolean = False, Optional ByVal NonOpt As Boolean = False)
        ' A failing step before the grid is bound, e.g. a company table without rows, is shown
        ' once and the grid still gets the heading rows. After that any failing statement is
        ' skipped and the next one runs.
        On Error GoTo DataFailed
        Dim ConGstr1 As New OleDbConnection
        pmsOpenConnection(ConGstr1)
        Dim SaleredTable As New DataTable
        Dim BSaleAssessable As New DataTable
        Dim AdvTable As New DataTable
        Dim CMPTable As New DataTable
        SaleredTable = New DataTable
        BSaleAssessable = New DataTable
        AdvTable = New DataTable
        CMPTable = New DataTable

        ' The emptied table is replaced by the filled one on the next line, and the year bounds
        ' come from its first row.
        CMPTable.Rows.Clear()
        CMPTable.Columns.Clear()
        CMPTable = pmsFillTable("Select * from company", ConGstr1)

        Dim AdvTable2 As New DataTable
        AdvTable2.Clear()
        AdvTable2.Columns.Clear()
        AdvTable2 = New DataTable
        AdvTable2.TableName = "SaleTable"
        Call pmsLoadGrossGSTR1(ConGstr1)
        ' Both column builders run on the same table before the data is prepared, and the
        ' index-based formatting below depends on the column order they produce.
        Call MR_CreateColumnForAdvanceDetailsGSTR33_Vr1_5(AdvTable2)
        Call MR_CreateColumnForAdvanceDetailsGSTR3_Vr1_5(AdvTable2) ''THIS IS B2CS TALBE
        ' When src is 0 the sixth argument is True, and for any other value it is False. Every
        ' other argument is the same in both calls.
        If src = 0 Then
            Call MR_PrepairDataTableWithqueryGSTR3_Vr1_5(AdvTable2, CDate(CMPTable.Rows(0).Item("yearfrom")), CDate(CMPTable.Rows(0).Item("yearto")), prjname, ConGstr1, True, b2cscdnr, ExNilAll, ExNilHsn, ExAll, ExHsn, NilAll, NilHsn, NonGstAll, NonGstHsn, NonOpt)
        Else
            Call MR_PrepairDataTableWithqueryGSTR3_Vr1_5(AdvTable2, CDate(CMPTable.Rows(0).Item("yearfrom")), CDate(CMPTable.Rows(0).Item("yearto")), prjname, ConGstr1, False, b2cscdnr, ExNilAll, ExNilHsn, ExAll, ExHsn, NilAll, NilHsn, NonGstAll, NonGstHsn, NonOpt)
        End If
DataPrepared:
        ' From here each failing formatting statement is skipped, so a table with fewer than seven
        ' columns or three rows is still shown with whatever styling succeeded.
        On Error Resume Next
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        ' Binding creates the grid's columns from AdvTable2, which is why the old columns are
        ' cleared first and then addressed by index.
        dg.DataSource = AdvTable2

        ' Column 0 keeps its header name, while the others are blanked because the heading rows
        ' carry the titles.
        dg.Columns(1).HeaderText = ""
        dg.Columns(2).HeaderText = ""
        dg.Columns(3).HeaderText = ""
        dg.Columns(4).HeaderText = ""
        dg.Columns(5).HeaderText = ""
        dg.Columns(6).HeaderText = ""
        dg.Columns(0).Width = 140 ''Type
        dg.Columns(1).Width = 105 ''Place of Suply
        dg.Columns(2).Width = 70 ''Aplicable tax rage
        dg.Columns(3).Width = 50 ''Rate
        dg.Columns(4).Width = 110 ''Taxable Value
        dg.Columns(5).Width = 90 ''CEss Amount
        dg.Columns(6).Width = 130
        dg.Columns(2).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns(3).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(4).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(5).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

        dg.Columns(0).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns(1).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns(2).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns(3).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns(4).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns(5).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns(6).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter

        ' Rows 0 and 2 are centered to match the caption and title layout that
        ' MR_B2CSCOLUMN2_Vr1_5 writes.
        dg.Rows(0).Cells(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(0).Cells(1).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(0).Cells(2).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(0).Cells(3).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(0).Cells(4).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(0).Cells(5).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(0).Cells(6).Style.Alignment = DataGridViewContentAlignment.MiddleCenter

        dg.Rows(2).Cells(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(2).Cells(1).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(2).Cells(2).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(2).Cells(3).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(2).Cells(4).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(2).Cells(5).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(2).Cells(6).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        ' Wrapping, together with the 30-pixel row height, lets a long title in the 70-pixel
        ' column 2 break over two lines.
        dg.Rows(2).Cells(2).Style.WrapMode = DataGridViewTriState.True

        dg.Rows(2).Height = 30

        ' This line is reached on the normal path and also after DataFailed resumes, so the
        ' connection is closed in both cases.
        ConGstr1.Close()
        Exit Sub
DataFailed:
        ' The preparation's own skipped errors do not come here; the grid is still bound, as the
        ' callers copy it to the b2cs sheet.
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
        ' Resuming at DataPrepared turns on Resume Next and binds whatever AdvTable2 holds at the
        ' point of failure.
        Resume DataPrepared
    End Sub
End Module
