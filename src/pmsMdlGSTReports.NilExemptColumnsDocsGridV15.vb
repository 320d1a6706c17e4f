' Builds the header block of a nil rated, exempted and non GST summary table, and fills a
' DataGridView with document details for the company's year range. The two private helpers work as
' a pair: the first adds four columns and the second writes labels into them by position, so the
' first must run first. The public routine reads the company row, passes one connection to the
' loading helpers, binds the result to the grid and can optionally set its layout.
Imports System.Data.OleDb
Imports brimeRa.mdlCommon
Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' Only the first column has a caption, so code reaches the other three by index.
    ''' </summary>
    Private Sub MR_NILRATED_EXEMPTED_NONGSTCOL1_Vr1_5(ByVal dtAdv As DataTable)
        On Error Resume Next
        dtAdv.Columns.Add(New DataColumn("Summary For Nil rated, exempted and non GST outward supplies (8)", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))

    End Sub
    ''' <summary>
    ''' Row 0 holds the total captions, row 1 stays blank as a spacer and row 2 holds the
    ''' description captions. The table needs at least four columns, or the resume skips those
    ''' labels.
    ''' </summary>
    Private Sub MR_NILRATED_EXEMPTED_NONGSTCOL2_Vr1_5(ByVal dtMain As DataTable)
        On Error Resume Next
        Dim dr As DataRow = Nothing
        ' Rows are added before any are written, so the second loop can use Rows(0) to Rows(2). If
        ' the table already had rows, those indexes would land on the older rows.
        For i As Integer = 0 To 2
            dr = dtMain.NewRow
            dtMain.Rows.Add(dr)
        Next
        For i As Integer = 0 To 2
            If i = 2 Then
                dtMain.Rows(i)(0) = "Description"
                dtMain.Rows(i)(1) = "Nil Rated Supplies"
                dtMain.Rows(i)(2) = "Exempted (other than nil rated/non GST supply )"
                dtMain.Rows(i)(3) = "Non-GST supplies"
            Else
                If i = 0 Then
                    dtMain.Rows(i)(0) = ""
                    dtMain.Rows(i)(1) = "Total Nil Rated Supplies"
                    dtMain.Rows(i)(2) = "Total Exempted Supplies"
                    dtMain.Rows(i)(3) = "Total Non-GST Supplies"
                Else
                    dtMain.Rows(i)(0) = ""
                    dtMain.Rows(i)(1) = ""
                    dtMain.Rows(i)(2) = ""
                    dtMain.Rows(i)(3) = ""
                End If
            End If
        Next

    End Sub
    Public Sub MR_DOCS_Vr1_5(ByVal dg As DataGridView, Optional ByVal mrflag As Boolean = False)
        ' Errors jump to LoadFailed only until DataPrepared, where the handler becomes On Error
        ' Resume Next.
        On Error GoTo LoadFailed
        Dim prGSTdt1 As New DataTable
        Dim prGSTdt2 As New DataTable
        Dim prGSTdt3 As New DataTable
        Dim prGSTCompanySetting As New DataTable
        Dim cnAdmin As New OleDbConnection()
        ' This one connection serves every loader call below and is closed once, at the end.
        pmsOpenConnection(cnAdmin)
        prGSTdt1 = New DataTable
        prGSTdt2 = New DataTable
        prGSTdt3 = New DataTable
        prGSTCompanySetting = New DataTable
        prGSTCompanySetting.Rows.Clear()
        prGSTCompanySetting.Columns.Clear()
        prGSTCompanySetting = pmsFillTable("Select * from company", cnAdmin)
        Dim dtAdv As New DataTable
        dtAdv.Clear()
        dtAdv.Columns.Clear()
        dtAdv = New DataTable
        dtAdv.TableName = "DOCS DETAILS"
        pmsLoadGrossGSTR1(cnAdmin)

        MR_CreateColumnForAdvanceDetailsGSTR122_Vr1_5(dtAdv)
        MR_CreateColumnForAdvanceDetailsGSTR12_Vr1_5(dtAdv)
        ' The date range comes from the first company row, so an empty company table fails here.
        MR_PrepairDataTableWithqueryGSTR12_Vr1_5(dtAdv, CDate(prGSTCompanySetting.Rows(0)("yearfrom")), CDate(prGSTCompanySetting.Rows(0)("yearto")), cnAdmin)
DataPrepared:
        On Error Resume Next
        ' The source is unbound first, because a bound grid does not let its rows be cleared.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        dg.DataSource = dtAdv

        ' The layout expects five columns and at least three rows. Widths total 255+80+80+85+95 =
        ' 595 pixels.
        If mrflag = True Then
            dg.Columns(1).HeaderText = ""
            dg.Columns(2).HeaderText = ""
            dg.Columns(3).HeaderText = ""
            dg.Columns(4).HeaderText = ""

            dg.Columns(0).Width = 255
            dg.Columns(1).Width = 80
            dg.Columns(2).Width = 80
            dg.Columns(3).Width = 85
            dg.Columns(4).Width = 95

            dg.Columns(1).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
            dg.Columns(2).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
            dg.Columns(3).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            dg.Columns(4).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

            dg.Columns(0).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(1).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(2).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(3).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(4).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter


            ' Rows 0 and 2 are caption rows, so their cells are centred over the column alignment.
            dg.Rows(0).Cells(2).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(0).Cells(3).Style.Alignment = DataGridViewContentAlignment.MiddleCenter


            dg.Rows(2).Cells(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(1).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(2).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(3).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(4).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        End If

        ' Runs on both paths, since LoadFailed resumes at DataPrepared.
        cnAdmin.Close()
        Exit Sub
LoadFailed:
        ' A failure before the data is prepared, e.g. an empty company table, is shown once; the
        ' loader's own skipped errors do not come here. The grid is still bound, as the callers
        ' copy it to the docs sheet.
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
        Resume DataPrepared
    End Sub
End Module
