' Shows a selection form for the outward HSN bill copy report, reads the ticked options back from
' that form's grids, and passes them to MR_HSNBILLCOPYOUT with the date range. One connection is
' opened at the start, shared by the picker loader and the report call, and closed on both exit
' paths. The form must be loaded before its grids are read and closed only after every value is
' taken.
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports Microsoft.VisualBasic.VBMath
Imports System.Data.OleDb
Imports System.Data.Common
Partial Module pmsMdlGSTReports
    Public Sub MR_HSNBILLCOPYOUT_MAIN(ByVal frm1 As Object, ByVal dg As DataGridView, ByVal lbl As Label, ByVal FromDate As Date, ByVal ToDate As Date, Optional ByVal defval As Integer = 1)
        ' Any statement that raises an error is skipped and execution carries on at the next one.
        On Error Resume Next
        Dim cn As New OleDbConnection
        Call pmsOpenConnection(cn)
        Dim dt1, dt2, dt3, dt4 As DataTable
        dt1 = New DataTable
        dt2 = New DataTable
        dt3 = New DataTable
        dt4 = New DataTable
        Dim isex, isnil, isng, issn As Boolean
        Dim rowcount As Int32
        isex = False
        isnil = False
        isng = False
        issn = False
        Dim condi1 As Boolean = False
        Dim isselected As Boolean = False
        dt1 = New DataTable
        dt2 = New DataTable
        dt3 = New DataTable
        dt4 = New DataTable
        dt4.Rows.Clear()
        dt4.Columns.Clear()
        dt4 = pmsFillTable("Select * from company", cn)
        Dim dt5 As New DataTable
        dt5.Clear()
        dt5.Columns.Clear()
        dt5 = New DataTable
        dt5.TableName = "SaleTable"
        rowcount = 1
        Dim RecType As String
        RecType = "|SL|SALE,TRANSFEROUT"
        Dim ALL1, ALL2, ALL3, ALL4, ALL5, ALL6, ALL7 As String
        ALL5 = "Select All"
        ALL6 = "1000"
        ALL7 = "1"
        ALL1 = "Less All UnRegister Credit From HSN"
        ALL2 = "Select All"
        ALL3 = "600"
        ALL4 = "1"
        ' The last string names three inclusion options, whose ticks are read back from
        ' DataGridView4 rows 0, 1 and 2 in that order.
        Call JK_LoadCusparty(ALL1, 1, ALL2, ALL3, ALL4, 2, cn, 1, "", "", "", 0, "", "", "", 0, Nothing, RecType, 1, ALL5, ALL6, ALL7, 1, cn, "Include Exempted,Include Nilrated,Include Non-Gst", 1, "Select:", "600", "1", 2, cn)
        ' If the picker was closed without confirming, the report is dropped and the connection
        ' released.
        If My.Forms.JK_FrmCusparty.JK_Close Then
            cn.Close()
            Exit Sub
        End If
        isselected = True
        ' Row 0 of DataGridView1 sets both condi1 and issn, but only condi1 is forwarded.
        If My.Forms.JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
            condi1 = True
            issn = True
        End If
        If My.Forms.JK_FrmCusparty.DataGridView4.Rows(0).Cells(0).Value = True Then
            isex = True
        End If
        If My.Forms.JK_FrmCusparty.DataGridView4.Rows(1).Cells(0).Value = True Then
            isnil = True
        End If
        If My.Forms.JK_FrmCusparty.DataGridView4.Rows(2).Cells(0).Value = True Then
            isng = True
        End If
        ' Both rows ticked gives 3, only row 0 gives 1, only row 1 gives 2. With neither ticked,
        ' rowcount keeps its starting value of 1.
        If My.Forms.JK_FrmCusparty.DataGridView3.Rows(0).Cells(0).Value = True And My.Forms.JK_FrmCusparty.DataGridView3.Rows(1).Cells(0).Value = True Then
            rowcount = 3
        ElseIf My.Forms.JK_FrmCusparty.DataGridView3.Rows(0).Cells(0).Value = True Then
            rowcount = 1
        ElseIf My.Forms.JK_FrmCusparty.DataGridView3.Rows(1).Cells(0).Value = True Then
            rowcount = 2
        End If
        My.Forms.JK_FrmCusparty.Close()
        lbl.Text = "BILL WISE SALE HSN BILL COPY REPORT [" & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy") & "]"
        ' dt5 is still an empty table named "SaleTable". isselected is always True here because
        ' the cancel path has already exited.
        Call MR_HSNBILLCOPYOUT(frm1, dt5, dg, FromDate, ToDate, rowcount, cn, isex, isnil, isng, True, isselected, condi1, True)
        cn.Close()
    End Sub
End Module
