' Builds GST return tables for display: one routine writes three caption rows into a table for
' credit/debit notes, and another fills a DataGridView with a table named "EXEMPT" for nil-rated,
' exempted and non-GST supplies. The grid routine reads the financial year from the company table,
' runs MR_NILRATED_EXEMPTED_NONGST4GST2 and MR_NILRATED_EXEMPTED_NONGST4GST22 on the new table in
' a fixed order, binds it, and can then restyle the first four columns. Both routines use On Error
' Resume Next, so a failing statement is passed over and the rest still runs.
Imports VB = Microsoft.VisualBasic
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Data.OleDb
Imports System.Math

Partial Module pmsMdlGSTReports

    ''' <summary>
    ''' Writes a three-row caption block into dtMain: row 0 holds the summary captions, row 1 is
    ''' blank and row 2 holds the 13 column captions. dtMain must have at least 13 columns.
    ''' </summary>
    Private Sub MR_CDNURCOLUMNGST22(ByVal dtMain As DataTable)
        On Error Resume Next
        Dim dtrowMain As DataRow
        ' The three new rows are appended to the end of the table, but the loop below uses indexes
        ' 0 to 2, so the captions land on the new rows only when dtMain starts empty.
        For j As Integer = 0 To 2
            dtrowMain = dtMain.NewRow()
            dtMain.Rows.Add(dtrowMain)
        Next

        For R As Integer = 0 To 2
            If R = 2 Then
                dtMain.Rows(R).Item(0) = "GSTIN/UIN of Recipient"
                dtMain.Rows(R).Item(1) = "Receiver Name"
                dtMain.Rows(R).Item(2) = "Note Number"
                dtMain.Rows(R).Item(3) = "Note Date"
                dtMain.Rows(R).Item(4) = "Note Type"
                dtMain.Rows(R).Item(5) = "Place Of Supply"
                dtMain.Rows(R).Item(6) = "Reverse Charge"
                dtMain.Rows(R).Item(7) = "Note Supply Type"
                dtMain.Rows(R).Item(8) = "Note Value"
                dtMain.Rows(R).Item(9) = "Applicable % of Tax Rate"
                dtMain.Rows(R).Item(10) = "Rate"
                dtMain.Rows(R).Item(11) = "Taxable Value"
                dtMain.Rows(R).Item(12) = "Cess Amount"
            Else
                ' Row 0 captions sit above the columns they summarise, e.g. "Total Note Value" in
                ' column 8 above "Note Value".
                If R = 0 Then
                    dtMain.Rows(R).Item(0) = "No. of Recipients"
                    dtMain.Rows(R).Item(1) = ""
                    dtMain.Rows(R).Item(2) = "No. of Notes"
                    dtMain.Rows(R).Item(3) = ""
                    dtMain.Rows(R).Item(4) = ""
                    dtMain.Rows(R).Item(5) = ""
                    dtMain.Rows(R).Item(6) = ""
                    dtMain.Rows(R).Item(7) = ""
                    dtMain.Rows(R).Item(8) = "Total Note Value"
                    dtMain.Rows(R).Item(9) = ""
                    dtMain.Rows(R).Item(10) = ""
                    dtMain.Rows(R).Item(11) = "Total Taxable Value"
                    dtMain.Rows(R).Item(12) = "Total Cess"
                Else
                    dtMain.Rows(R).Item(0) = ""
                    dtMain.Rows(R).Item(1) = ""
                    dtMain.Rows(R).Item(2) = ""
                    dtMain.Rows(R).Item(3) = ""
                    dtMain.Rows(R).Item(4) = ""
                    dtMain.Rows(R).Item(5) = ""
                    dtMain.Rows(R).Item(6) = ""
                    dtMain.Rows(R).Item(7) = ""
                    dtMain.Rows(R).Item(8) = ""
                    dtMain.Rows(R).Item(9) = ""
                    dtMain.Rows(R).Item(10) = ""
                    dtMain.Rows(R).Item(11) = ""
                    dtMain.Rows(R).Item(12) = ""
                End If
            End If
        Next R
        dtrowMain = Nothing
    End Sub

    ''' <summary>
    ''' Fills dg with the EXEMPT table; lcr and lcrall are passed on to the dated call, and mrflag
    ''' turns on the layout below.
    ''' </summary>
    Public Sub MR_NILEXEMPTEDNONGSTSUPPLIES4GST2(dg As DataGridView,
                        Optional lcr As Boolean = False, Optional lcrall As Boolean = False, Optional mrflag As Boolean = False)
        On Error Resume Next
        Dim dt1 As New DataTable : Dim dt2 As New DataTable
        Dim dt3 As New DataTable : Dim dtc As New DataTable
        ' The open connection is shared by the company query and the dated call, and is closed at
        ' the end of the routine.
        Dim cnt As New OleDbConnection : pmsOpenConnection(cnt)

        dt1 = New DataTable : dt2 = New DataTable : dt3 = New DataTable : dtc = New DataTable
        ' Only row 0 of the company table is used, for its yearfrom and yearto dates.
        dtc.Rows.Clear() : dtc.Columns.Clear() : dtc = pmsFillTable("Select * from company", cnt)

        Dim dtm As New DataTable : dtm.Clear() : dtm.Columns.Clear() : dtm = New DataTable
        dtm.TableName = "EXEMPT"

        ' The two undated calls run before the dated one, all on the same table.
        MR_NILRATED_EXEMPTED_NONGST4GST2(dtm)
        MR_NILRATED_EXEMPTED_NONGST4GST22(dtm)

        ' The period runs from the company's yearfrom to yearto; if the company table has no rows,
        ' this statement raises an error and is passed over.
        MR_NILRATED_EXEMPTED_NONGST4GST2(dtm, CDate(dtc.Rows(0)("yearfrom")), CDate(dtc.Rows(0)("yearto")), lcr, lcrall, cnt)

        ' Unbinding first lets Rows.Clear and Columns.Clear run, since the rows of a bound grid
        ' cannot be cleared directly.
        dg.DataSource = Nothing : dg.Rows.Clear() : dg.Columns.Clear() : dg.DataSource = dtm

        If mrflag Then
            ' Headers of columns 1 to 3 are blanked; this block needs at least four columns and
            ' three rows.
            dg.Columns(1).HeaderText = "" : dg.Columns(2).HeaderText = "" : dg.Columns(3).HeaderText = ""

            dg.Columns(0).Width = 240
            dg.Columns(1).Width = 130 : dg.Columns(2).Width = 130 : dg.Columns(3).Width = 130

            ' Value columns are right-aligned, while rows 0 and 2 below are centred, which
            ' overrides the column alignment for those two rows.
            dg.Columns(1).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            dg.Columns(2).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            dg.Columns(3).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

            dg.Columns(0).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(1).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(2).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(3).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter

            dg.Rows(0).Cells(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(0).Cells(1).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(0).Cells(2).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(0).Cells(3).Style.Alignment = DataGridViewContentAlignment.MiddleCenter

            dg.Rows(2).Cells(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(1).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(2).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(3).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            ' Wrapping row 2, column 2 together with AllCellsExceptHeaders auto-sizing lets that
            ' row grow to fit its longer text.
            dg.Rows(2).Cells(2).Style.WrapMode = DataGridViewTriState.True

            dg.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCellsExceptHeaders
        End If

        cnt.Close()
    End Sub

End Module
