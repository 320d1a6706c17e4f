' Builds the outward HSN summary for the annual return and, when asked, copies it into a
' caller-supplied table. MR_HSNSUMMARYOUTGSTR9V1_2 opens one OleDb connection.
' MR_HSNGSTR9COLUMN1V1_2 shapes a table named SaleTable, and MR_HSNGSTR9REPORTV1_2 fills it
' through that connection. The rows are then copied by column position into hsntable2, and the
' connection is closed in a Finally block. MR_CreateColumnIN and MR_CreateColumnForIN lay out a
' separate ten-column sheet with a title column and three heading rows; the second relies on the
' ten columns the first adds.
Imports brimeRa.pmsBusinessLayer
Imports System.Data.OleDb
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Imports System.Drawing
Imports System.Windows.Forms
Imports System.Resources
Imports System.Reflection
Partial Module pmsMdlGSTReports
#Region "HSN SUMMARY OUTWARD FOR GSTR9 VERSION 17 NILL &  EXEMPTED & NON-GST & WITHRCM"

    ''' <summary>
    ''' Only the first column gets a title; ADO.NET gives each empty-named column a default name
    ''' such as Column1, so repeating the empty name does not clash.
    ''' </summary>
    Private Sub MR_CreateColumnIN(ByVal dtAdv As DataTable)
        ' On Error Resume Next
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
    End Sub

    ''' <summary>
    ''' The three rows are filled by index, so the table must already have at least ten columns, as
    ''' MR_CreateColumnIN provides; row 0 holds the totals headings, row 1 stays blank and row 2
    ''' holds the per-HSN headings.
    ''' </summary>
    Private Sub MR_CreateColumnForIN(ByVal dtAdv As DataTable)
        ' On Error Resume Next
        Dim dr As DataRow
        Dim rw1 As Integer
        For rw1 = 0 To 2
            dr = dtAdv.NewRow
            dtAdv.Rows.Add(dr)
        Next
        Dim i As Integer
        For i = 0 To 2
            If i = 2 Then
                dtAdv.Rows(i)(0) = "HSN"
                dtAdv.Rows(i)(1) = "Description"
                dtAdv.Rows(i)(2) = "UQC"
                dtAdv.Rows(i)(3) = "Total Quantity"
                dtAdv.Rows(i)(4) = "Total Value"
                dtAdv.Rows(i)(5) = "Taxable Value"
                dtAdv.Rows(i)(6) = "Integrated Tax Amount"
                dtAdv.Rows(i)(7) = "Central Tax Amount"
                dtAdv.Rows(i)(8) = "State/UT Tax Amount"
                dtAdv.Rows(i)(9) = "Cess Amount"
            ElseIf i = 0 Then
                dtAdv.Rows(i)(0) = "No. of HSN"
                dtAdv.Rows(i)(1) = ""
                dtAdv.Rows(i)(2) = ""
                dtAdv.Rows(i)(3) = ""
                dtAdv.Rows(i)(4) = "Total Value"
                dtAdv.Rows(i)(5) = "Total Taxable Value"
                dtAdv.Rows(i)(6) = "Total Integrated Tax"
                dtAdv.Rows(i)(7) = "Total Central Tax"
                dtAdv.Rows(i)(8) = "Total State/UT Tax"
                dtAdv.Rows(i)(9) = "Total Cess"
            Else
                dtAdv.Rows(i)(0) = ""
                dtAdv.Rows(i)(1) = ""
                dtAdv.Rows(i)(2) = ""
                dtAdv.Rows(i)(3) = ""
                dtAdv.Rows(i)(4) = ""
                dtAdv.Rows(i)(5) = ""
                dtAdv.Rows(i)(6) = ""
                dtAdv.Rows(i)(7) = ""
                dtAdv.Rows(i)(8) = ""
                dtAdv.Rows(i)(9) = ""
            End If

        Next
        dr = Nothing
    End Sub

    Public Sub MR_HSNSUMMARYOUTGSTR9V1_2(ByVal dg As DataGridView, ByVal fromdate As Date, ByVal todate As Date,
                                      Optional ByVal src As Integer = 0, Optional ByVal lcr As Boolean = False, Optional ByVal lcrall As Boolean = False,
                                       Optional ByRef hsntable2 As DataTable = Nothing, Optional ByVal ExNilAll As Boolean = False, Optional ByVal ExNilHsn As Boolean = False,
                                       Optional ByVal ExAll As Boolean = False, Optional ByVal ExHsn As Boolean = False, Optional ByVal NilAll As Boolean = False,
                                       Optional ByVal NilHsn As Boolean = False, Optional ByVal NonGstAll As Boolean = False, Optional ByVal NonGstHsn As Boolean = False, Optional ByVal NonOpt As Boolean = False)

        Dim cnn As New OleDbConnection
        ' The connection is opened before Try, so the Finally close runs only once opening has
        ' returned; the report build below uses this same connection.
        mdlCommon.pmsOpenConnection(cnn)
        Try
        Dim dtb9 As New DataTable
        Dim dtb As New DataTable
        Dim dtExp As New DataTable
        Dim dtCList As New DataTable
        dtb9 = New DataTable
        dtb = New DataTable
        dtExp = New DataTable
        dtCList = New DataTable
        dtCList.Rows.Clear()
        dtCList.Columns.Clear()
        Dim sSql As String
        sSql = "Select * from company"
        dtCList = mdlCommon.pmsFillTable(sSql, cnn)

        Dim k, l As Integer
        Dim dt As New DataTable
        dt.Clear()
        dt.Columns.Clear()

        dt = New DataTable
        dt.TableName = "SaleTable"
        MR_HSNGSTR9COLUMN1V1_2(dt)
        ' The two calls differ only in the fourteenth argument: src = 0 passes True, and any other
        ' value passes False.
        If src = 0 Then
            MR_HSNGSTR9REPORTV1_2(dt, fromdate, todate, cnn, ExNilAll, ExNilHsn, ExAll, ExHsn, NilAll, NilHsn, NonGstAll, NonGstHsn, NonOpt, True, lcr, lcrall)

        Else
            Call MR_HSNGSTR9REPORTV1_2(dt, fromdate, todate, cnn, ExNilAll, ExNilHsn, ExAll, ExHsn, NilAll, NilHsn, NonGstAll, NonGstHsn, NonOpt, False, lcr, lcrall)
        End If
        If Not hsntable2 Is Nothing Then
            ' Clear removes hsntable2's rows but keeps its columns, so row k of hsntable2 is the
            ' row added on pass k of the loop below.
            hsntable2.Clear()
            k = 0 : l = 0
            ' When the caller's table has the concessional-rate column and dt does not, that
            ' column is inserted into dt at the same ordinal so positions line up. For example,
            ' with the column at index 5 in a 12-column hsntable2 and 11 columns in dt, dt's
            ' columns 5 to 10 move to 6 to 11. The new column holds no values, so its cells copy
            ' as DBNull.
            If dt.Columns.Count <> hsntable2.Columns.Count Then
                If hsntable2.Columns.Contains("Is supply applicable for concessional rate of tax*") Then
                    If dt.Columns.Contains("Is supply applicable for concessional rate of tax*") = False Then
                        Dim ColIndex As Integer = hsntable2.Columns.IndexOf("Is supply applicable for concessional rate of tax*")
                        dt.Columns.Add("Is supply applicable for concessional rate of tax*", hsntable2.Columns(ColIndex).DataType).SetOrdinal(ColIndex)

                    End If
                End If
            End If

            ' Cells are copied by position, not name, across dt's columns only, so hsntable2 needs
            ' at least as many columns as dt; any extra columns in hsntable2 keep their defaults.
            Do While k <= dt.Rows.Count - 1
                l = 0
                Dim r2 As DataRow = hsntable2.NewRow
                hsntable2.Rows.Add(r2)
                Do While l <= dt.Columns.Count - 1
                    hsntable2.Rows(k)(l) = dt.Rows(k)(l)
                    l = l + 1
                Loop
                k = k + 1
            Loop
        End If
        k = 0 : l = 0
        Finally
            cnn.Close()
        End Try

    End Sub


#End Region
End Module
