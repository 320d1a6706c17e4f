' Builds the tables behind GST return grids. Two private helpers lay out a twelve-column HSN
' summary sheet: one adds the columns, and the other adds three caption rows into them, so the
' columns must exist first. The public routine reads the first Company row for the financial year
' bounds. It then has other routines in the module add the B2B columns and fill the rows over one
' shared OleDb connection, and binds the result to a DataGridView whose headers, widths and
' alignment it sets. Apart from that connection, they share nothing but the table passed in.
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Web.Script.Serialization
Imports System.Data.OleDb
Imports Newtonsoft.Json

Partial Module pmsMdlGSTReports

    ''' <summary>
    ''' Adds twelve string columns, and only the first gets a caption. The other eleven are given
    ''' empty names, which DataColumnCollection replaces with generated ones such as Column1 and
    ''' Column2, so repeating "" raises no duplicate-name error. MR_CreateColumnForGSTR9 then writes
    ''' to these columns by position, 0 to 11, so their names do not matter there.
    ''' </summary>
    Private Sub MR_CreateColumnForGSTR99(ByVal dtAdv As DataTable)
        ' With Resume Next, a failing Add is skipped and the table simply ends up with fewer
        ' columns; the caller gets no error.
        On Error Resume Next

        dtAdv.Columns.Add(New DataColumn("Summary For HSN(12)", Type.GetType("System.String")))
        dtAdv.Columns.Add(New DataColumn("", Type.GetType("System.String")))
        dtAdv.Columns.Add(New DataColumn("", Type.GetType("System.String")))
        dtAdv.Columns.Add(New DataColumn("", Type.GetType("System.String")))
        dtAdv.Columns.Add(New DataColumn("", Type.GetType("System.String")))
        dtAdv.Columns.Add(New DataColumn("", Type.GetType("System.String")))
        dtAdv.Columns.Add(New DataColumn("", Type.GetType("System.String")))
        dtAdv.Columns.Add(New DataColumn("", Type.GetType("System.String")))
        dtAdv.Columns.Add(New DataColumn("", Type.GetType("System.String")))
        dtAdv.Columns.Add(New DataColumn("", Type.GetType("System.String")))
        dtAdv.Columns.Add(New DataColumn("", Type.GetType("System.String")))
        dtAdv.Columns.Add(New DataColumn("", Type.GetType("System.String")))

        Exit Sub
err_Renamed:
    End Sub

    ''' <summary>
    ''' Appends three rows and writes caption text into them by column index 0 to 11, so the table
    ''' needs at least the twelve columns that MR_CreateColumnForGSTR99 adds; under Resume Next a
    ''' write to a missing column is skipped quietly. Rows already present are kept, and if there
    ''' were any, the captions land in them rather than in the three new rows, since they go to
    ''' Rows(0) to Rows(2).
    ''' </summary>
    Private Sub MR_CreateColumnForGSTR9(ByVal dtAdv As DataTable)
        On Error Resume Next
        Dim drowadv As DataRow
        Dim i As Integer
        ' The rows are added empty first so the second loop can address them as Rows(i).
        For i = 0 To 2
            drowadv = dtAdv.NewRow
            dtAdv.Rows.Add(drowadv)
        Next

        For i = 0 To 2
            ' Row 2 holds the per-HSN column headings, one for each of the twelve columns.
            If i = 2 Then
                dtAdv.Rows(i).Item(0) = "HSN"
                dtAdv.Rows(i).Item(1) = "DESCRIPTION"
                dtAdv.Rows(i).Item(2) = "UQC"
                dtAdv.Rows(i).Item(3) = "Total Quantity"
                dtAdv.Rows(i).Item(4) = "Taxable Value"
                dtAdv.Rows(i).Item(5) = "Is supply applicable for concessional rate of tax"
                dtAdv.Rows(i).Item(6) = "Rate of Tax"
                dtAdv.Rows(i).Item(7) = "Central Tax Amount"
                dtAdv.Rows(i).Item(8) = "State/UT Tax Amount"
                dtAdv.Rows(i).Item(9) = "Integrated Tax Amount"
                dtAdv.Rows(i).Item(10) = "Cess Amount"
                dtAdv.Rows(i).Item(11) = "Action"
            ElseIf i = 0 Then
                dtAdv.Rows(i).Item(0) = "No. of HSN"
                dtAdv.Rows(i).Item(1) = ""
                dtAdv.Rows(i).Item(2) = ""
                dtAdv.Rows(i).Item(3) = ""
                dtAdv.Rows(i).Item(4) = "Total Taxable Value"
                dtAdv.Rows(i).Item(7) = "Total Central Tax"
                dtAdv.Rows(i).Item(8) = "Total State/UT Tax"
                dtAdv.Rows(i).Item(9) = "Total Integrated Tax"
                dtAdv.Rows(i).Item(10) = "Total Cess"
            Else
                dtAdv.Rows(i).Item(0) = ""
                dtAdv.Rows(i).Item(1) = ""
                dtAdv.Rows(i).Item(2) = ""
                dtAdv.Rows(i).Item(3) = ""
                dtAdv.Rows(i).Item(4) = ""
                dtAdv.Rows(i).Item(5) = ""
                dtAdv.Rows(i).Item(6) = ""
                dtAdv.Rows(i).Item(7) = ""
                dtAdv.Rows(i).Item(8) = ""
                dtAdv.Rows(i).Item(9) = ""
                dtAdv.Rows(i).Item(10) = ""
                dtAdv.Rows(i).Item(11) = ""
            End If

        Next
        drowadv = Nothing

        Exit Sub
err_Renamed:
    End Sub


#Region "B2B GSTR-2"

    ''' <summary>
    ''' Rebuilds the B2B GSTR-2 grid from scratch on each call. src only chooses the Boolean passed
    ''' as the fifth argument of MR_B2BGST2: 0 passes True, any other value passes False. The
    ''' numbered and Boolean options are passed through unchanged, and prjname is not read here.
    ''' </summary>
    Public Sub MR_B2BGST2_Main(ByVal dg As DataGridView, ByVal prjname As String, Optional ByVal src As Integer = 0, Optional ByVal ssno1 As Integer = 0, Optional ByVal ssno2 As Integer = 0, Optional ByVal ExNilAll As Boolean = False, Optional ByVal ExNilHsn As Boolean = False, Optional ByVal ExAll As Boolean = False, Optional ByVal ExHsn As Boolean = False, Optional ByVal NilAll As Boolean = False, Optional ByVal NilHsn As Boolean = False, Optional ByVal NonGstAll As Boolean = False, Optional ByVal NonGstHsn As Boolean = False, Optional ByVal NonOpt As Boolean = False, Optional ByVal mrflag As Boolean = False, Optional ByVal prjnm As String = "PMS")
        On Error Resume Next
        Dim dtData As New DataTable
        Dim dtData11 As New DataTable
        Dim dtData22 As New DataTable
        Dim dtMain As New DataTable
        Dim cn As New OleDbConnection

        ' One connection serves both the Company read and the fill below.
        pmsOpenConnection(cn)

        dtData = New DataTable
        dtData11 = New DataTable
        dtData22 = New DataTable
        dtMain = New DataTable

        dtMain.Rows.Clear()
        dtMain.Columns.Clear()

        Dim dtMain1 As New DataTable

        ' Only the first Company row is used, for its yearfrom and yearto values.
        dtMain1 = pmsFillTable("Select * from Company", cn)

        ' A fresh table is built on each call so no rows or columns from an earlier report remain;
        ' column creation still runs under Resume Next, so a failure there leaves fewer columns
        ' without stopping.
        dtMain = New DataTable
        dtMain.TableName = "SaleTable"
        MR_CreateColumnForB2BGSTR2(dtMain)
        MR_CreateColumnForB2BGSTR22(dtMain)

        ' From here an error jumps to DataFailed. That includes an empty Company table, since
        ' Rows(0) is evaluated in the calls below; the message is shown and the grid is bound with
        ' whatever dtMain then holds.
        On Error GoTo DataFailed
        If src = 0 Then
            MR_B2BGST2(dtMain, dtMain1.Rows(0).Item("yearfrom"), dtMain1.Rows(0).Item("yearto"), cn, True, ssno1, ssno2, ExNilAll, ExNilHsn, ExAll, ExHsn, NilAll, NilHsn, NonGstAll, NonGstHsn, NonOpt, mrflag, prjnm)
        Else
            MR_B2BGST2(dtMain, dtMain1.Rows(0).Item("yearfrom"), dtMain1.Rows(0).Item("yearto"), cn, False, ssno1, ssno2, ExNilAll, ExNilHsn, ExAll, ExHsn, NilAll, NilHsn, NonGstAll, NonGstHsn, NonOpt, mrflag, prjnm)
        End If

DataPrepared:
        ' Formatting runs under Resume Next because it addresses columns 0 to 17 and rows 0 to 2
        ' by index; any that the table lacks are skipped one statement at a time.
        On Error Resume Next

        ' Unbinding comes first because a DataGridView does not allow Rows.Clear while it is bound
        ' to a data source.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()

        ' Rebinding generates the grid columns from dtMain's columns in order, which is what every
        ' index-based setting below relies on.
        dg.DataSource = dtMain
        ' Column headers 1 to 17 are blanked; only column 0 keeps its column name as header text.
        dg.Columns(1).HeaderText = ""
        dg.Columns(2).HeaderText = ""
        dg.Columns(3).HeaderText = ""
        dg.Columns(4).HeaderText = ""
        dg.Columns(5).HeaderText = ""
        dg.Columns(6).HeaderText = ""
        dg.Columns(7).HeaderText = ""
        dg.Columns(8).HeaderText = ""
        dg.Columns(9).HeaderText = ""
        dg.Columns(10).HeaderText = ""
        dg.Columns(11).HeaderText = ""
        dg.Columns(12).HeaderText = ""
        dg.Columns(13).HeaderText = ""
        dg.Columns(14).HeaderText = ""
        dg.Columns(15).HeaderText = ""
        dg.Columns(16).HeaderText = ""
        dg.Columns(17).HeaderText = ""

        ' Widths are fixed per column index, so a column added to or moved in the B2B table shifts
        ' every width after it.
        dg.Columns(0).Width = 120
        dg.Columns(1).Width = 105
        dg.Columns(2).Width = 75
        dg.Columns(3).Width = 130
        dg.Columns(4).Width = 120
        dg.Columns(5).Width = 100
        dg.Columns(6).Width = 70
        dg.Columns(7).Width = 75
        dg.Columns(8).Width = 130
        dg.Columns(9).Width = 140
        dg.Columns(10).Width = 140
        dg.Columns(11).Width = 140
        dg.Columns(12).Width = 100
        dg.Columns(13).Width = 120
        dg.Columns(14).Width = 170
        dg.Columns(15).Width = 160
        dg.Columns(16).Width = 160
        dg.Columns(17).Width = 140

        ' Columns 3, 8 to 11 and 14 to 17 are right-aligned and 5 and 12 centred; the rest keep
        ' the grid default.
        dg.Columns(3).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(5).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns(8).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(9).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(10).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(11).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(12).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns(14).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(15).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(16).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(17).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

        ' Every header cell from 0 to 17 is centred.
        dg.Columns(0).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns(1).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns(2).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns(3).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns(4).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns(5).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns(6).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns(7).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns(8).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns(9).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns(10).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns(11).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns(12).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns(13).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns(14).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns(15).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns(16).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns(17).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter

        ' Cell-level styles in the first three rows override the column alignment above: row 0 is
        ' centred in columns 0 to 10, row 1 only in columns 0 and 1, and row 2 in columns 0 to 10,
        ' while their other cells keep the column setting. For example, row 0 column 3 shows
        ' centred although column 3 is right-aligned.
        dg.Rows(0).Cells(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(0).Cells(1).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(0).Cells(2).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(0).Cells(3).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(0).Cells(4).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(0).Cells(5).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(0).Cells(6).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(0).Cells(7).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(0).Cells(8).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(0).Cells(9).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(0).Cells(10).Style.Alignment = DataGridViewContentAlignment.MiddleCenter

        dg.Rows(1).Cells(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(1).Cells(1).Style.Alignment = DataGridViewContentAlignment.MiddleCenter

        dg.Rows(2).Cells(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(2).Cells(1).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(2).Cells(2).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(2).Cells(3).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(2).Cells(4).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(2).Cells(5).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(2).Cells(6).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(2).Cells(7).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(2).Cells(8).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(2).Cells(9).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(2).Cells(10).Style.Alignment = DataGridViewContentAlignment.MiddleCenter

        ' Reached after a failed fill too, since the handler resumes at DataPrepared, so the
        ' connection is closed on both paths.
        cn.Close()

        Exit Sub
DataFailed:
        ' The loader's own skipped errors do not come here. The grid is still bound, as the
        ' callers copy it.
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
        ' Resume clears the error and continues with the formatting block, so the failure path
        ' ends at the same Exit Sub as a successful run.
        Resume DataPrepared
err_Renamed:
    End Sub

#End Region

End Module
