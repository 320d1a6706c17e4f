' Lays out and fetches an HSN summary table (table 12). MR_HSNSUMMARYINGSTR9V1_2 opens a
' connection and prepares an empty table named SaleTable through MR_HSNGSTR9INCOLUMN1V1_2.
' MR_HSNGSTR9INREPORTV1_2 then fills it for the date range and option flags, and the rows are
' copied into a caller-supplied table by column position. The two helpers shape a separate grid:
' MR_CreateColumnForGSTRSALE99 gives it twelve columns, which MR_CreateColumnForGSTRSALE9 needs
' for its three header rows, so the column routine must run first.
Option Strict Off
Option Explicit On

Imports System
Imports System.Reflection
Imports Microsoft.VisualBasic.Strings
Imports System.Data.OleDb
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Partial Module dorlelioMdlGSTReports
#Region "GSTR-9"

    ''' <summary>
    ''' Gives the table twelve columns: a titled first one and eleven blank-named ones, which
    ''' DataTable names by default so they do not clash. Under On Error Resume Next, a failed Add is
    ''' skipped silently.
    ''' </summary>
    Friend Sub MR_CreateColumnForGSTRSALE99(ByVal dtAdv As DataTable)
        On Error Resume Next
        dtAdv.Columns.Add(New DataColumn("Summary For HSN(12)", GetType(Object)))

        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))

        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))

        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
    End Sub


    ''' <summary>
    ''' Appends three rows and labels them: row 0 holds the total captions, row 1 is a blank spacer,
    ''' and row 2 holds the twelve headings. Cells are written by index 0 to 11, so the table needs
    ''' the columns from MR_CreateColumnForGSTRSALE99, and writes past a narrower table are skipped.
    ''' Rows(c) addresses rows 0 to 2, so on a table that already has rows the labels overwrite
    ''' those rows rather than the new ones.
    ''' </summary>
    Friend Sub MR_CreateColumnForGSTRSALE9(ByVal dtAdv As DataTable)
        On Error Resume Next
        Dim drow As DataRow
        For r = 0 To 2
            drow = dtAdv.NewRow()
            dtAdv.Rows.Add(drow)
        Next r
        For c = 0 To 2
            If c = 2 Then
                dtAdv.Rows(c)(0) = "HSN"
                dtAdv.Rows(c)(1) = "DESCRIPTION"
                dtAdv.Rows(c)(2) = "UQC"
                dtAdv.Rows(c)(3) = "Total Quantity"
                dtAdv.Rows(c)(4) = "Taxable Value"
                dtAdv.Rows(c)(5) = "Is supply applicable for concessional rate of tax"
                dtAdv.Rows(c)(6) = "Rate of Tax"
                dtAdv.Rows(c)(7) = "Central Tax Amount"
                dtAdv.Rows(c)(8) = "State/UT Tax Amount"
                dtAdv.Rows(c)(9) = "Integrated Tax Amount"
                dtAdv.Rows(c)(10) = "Cess Amount"
                dtAdv.Rows(c)(11) = "Action"
            Else

                If c = 0 Then
                    dtAdv.Rows(c)(0) = "No. of HSN"
                    dtAdv.Rows(c)(1) = ""
                    dtAdv.Rows(c)(2) = ""
                    dtAdv.Rows(c)(3) = ""
                    ' Columns 5, 6 and 11 are not set on this row, so they stay DBNull rather than
                    ' empty strings.
                    dtAdv.Rows(c)(4) = "Total Taxable Value"
                    dtAdv.Rows(c)(7) = "Total Central Tax"
                    dtAdv.Rows(c)(8) = "Total State/UT Tax"
                    dtAdv.Rows(c)(9) = "Total Integrated Tax"
                    dtAdv.Rows(c)(10) = "Total Cess"
                Else
                    dtAdv.Rows(c)(0) = ""
                    dtAdv.Rows(c)(1) = ""
                    dtAdv.Rows(c)(2) = ""
                    dtAdv.Rows(c)(3) = ""
                    dtAdv.Rows(c)(4) = ""
                    dtAdv.Rows(c)(5) = ""
                    dtAdv.Rows(c)(6) = ""
                    dtAdv.Rows(c)(7) = ""
                    dtAdv.Rows(c)(8) = ""
                    dtAdv.Rows(c)(9) = ""
                    dtAdv.Rows(c)(10) = ""
                    dtAdv.Rows(c)(11) = ""
                End If
            End If
        Next c
        drow = Nothing
    End Sub

    ''' <summary>
    ''' Results reach the caller only through the ByRef hsntable2; when it is Nothing, the fetched
    ''' rows are dropped after the fill.
    ''' </summary>
    Public Sub MR_HSNSUMMARYINGSTR9V1_2(ByVal dg As DataGridView, ByVal fromdate As Date, ByVal todate As Date, ByVal oninvdt As Boolean, Optional ByVal src As Integer = 0, Optional ByVal lcr As Boolean = False, Optional ByVal lcrall As Boolean = False, Optional ByRef hsntable2 As DataTable = Nothing, Optional ByVal ExNilAll As Boolean = False, Optional ByVal ExNilHsn As Boolean = False, Optional ByVal ExAll As Boolean = False, Optional ByVal ExHsn As Boolean = False, Optional ByVal NilAll As Boolean = False, Optional ByVal NilHsn As Boolean = False, Optional ByVal NonGstAll As Boolean = False, Optional ByVal NonGstHsn As Boolean = False, Optional ByVal NonOpt As Boolean = False)
        On Error Resume Next
        Dim cn As New OleDbConnection
        mdlCommon.dorlelioOpenConnection(cn)

        Dim dtExemptNil As New DataTable
        Dim dtNonGst As New DataTable
        Dim dtCreditDebit As New DataTable
        Dim dtAdv As New DataTable
        dtExemptNil = New DataTable
        dtNonGst = New DataTable
        dtCreditDebit = New DataTable
        dtAdv = New DataTable
        dtAdv.Rows.Clear()
        dtAdv.Columns.Clear()
        dtAdv = mdlCommon.dorlelioFillTable("Select * from company", cn)
        Dim x As Integer
        Dim y As Integer
        Dim dtHSN As New DataTable
        dtHSN.Clear()
        dtHSN.Columns.Clear()
        dtHSN = New DataTable
        dtHSN.TableName = "SaleTable"
        ' Columns are set up before MR_HSNGSTR9INREPORTV1_2 receives dtHSN, and the rows copied
        ' afterwards are read from this same table object.
        MR_HSNGSTR9INCOLUMN1V1_2(dtHSN)
        ' src = 0 passes True as the flag after NonOpt and any other value passes False; the two
        ' calls are otherwise identical.
        If src = 0 Then
            Call MR_HSNGSTR9INREPORTV1_2(dtHSN, fromdate, todate, oninvdt, cn, ExNilAll, ExNilHsn, ExAll, ExHsn, NilAll, NilHsn, NonGstAll, NonGstHsn, NonOpt, True, lcr, lcrall)
        Else
            Call MR_HSNGSTR9INREPORTV1_2(dtHSN, fromdate, todate, oninvdt, cn, ExNilAll, ExNilHsn, ExAll, ExHsn, NilAll, NilHsn, NonGstAll, NonGstHsn, NonOpt, False, lcr, lcrall)
        End If
        If hsntable2 IsNot Nothing Then
            ' Clearing first means the row added on pass x is Rows(x), keeping both tables aligned
            ' row for row.
            hsntable2.Clear()

            x = 0
            y = 0
            While x <= dtHSN.Rows.Count - 1
                y = 0
                Dim row As DataRow = hsntable2.NewRow()
                hsntable2.Rows.Add(row)
                While y <= dtHSN.Columns.Count - 1
                    ' Values are copied by column position, not name, so hsntable2 needs at least
                    ' as many columns as dtHSN. A cell that has no matching column or fails to
                    ' convert is skipped by On Error Resume Next.
                    hsntable2.Rows(x)(y) = dtHSN.Rows(x)(y)
                    y = y + 1
                End While
                x = x + 1
            End While
        End If
        ' The connection is closed only here, and because errors resume, this line is still
        ' reached if the fill failed.
        cn.Close()
        x = 0

        y = 0
    End Sub
#End Region
End Module
