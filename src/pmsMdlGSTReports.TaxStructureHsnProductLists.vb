' Builds three reports into a caller-supplied DataGridView: a tax structure list, an HSN and
' product tax list, and a reverse charge report. Each of the three public entry points opens its
' own connection, loads the company table, prepares an empty table named SaleTable and all-false
' flags, and sets the caption label. Each then hands off to a builder. The two list builders fill
' the grid by hand from a single join query. The reverse charge entry first collects purchase
' types and tax account codes through two passes of the shared JK_FrmCusparty picker, then calls
' MR_ReverseChargeReport with them. Every routine runs under On Error Resume Next, so a failing
' statement is skipped rather than raised, and the grid can end up partly filled.
Imports System.Data.OleDb
Imports System.Math
Imports System.Drawing.Printing
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Text.RegularExpressions
Imports System.Security.Cryptography
Imports System.Web.Script.Serialization
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' Prepares the inputs and hands them to arTaxStructureList, which opens a second connection of
    ''' its own to fill the grid. Because of On Error Resume Next, a failed connection or query
    ''' leaves the label set and the grid empty or partial, with no error shown.
    ''' </summary>
    Sub MR_TaxStructureList_Main(frm1 As Object, dg As DataGridView, lbl As Label, FromDate As Date, ToDate As Date, Optional defval As Integer = 1)
        On Error Resume Next
        Dim Cn As New OleDbConnection
        pmsOpenConnection(Cn)
        Dim dtData As New DataTable, dtCmp As New DataTable, i As Integer, CheckStr As String
        Dim flgLineItem As Boolean, cdt1 As Date, cdt2 As Date
        Dim flgRateOK As Boolean, cnt As Double, dtIn As New DataTable, dtTemp As New DataTable
        Dim sm As Double, nm As Double, qty As Double, stockon As Integer
        Dim cmysqty As Double, cmysval As Double, opsqty As Double, opsval As Double
        Dim Ssqty As Double, Ssval As Double, Psqty As Double, Pval As Double
        Dim PRsqty As Double, Psval As Double, SRsqty As Double, Srval As Double
        Dim ostr As String, B As Integer, C As Integer, usf As Boolean

        Dim exemptrate As Boolean = False, nilrate As Boolean = False, nongstrate As Boolean = False
        Dim Oninvdt As Boolean = False, useCusParty As Boolean = False
        Dim lcr As Boolean = False, lcrall As Boolean = False
        dtData = New DataTable
        dtCmp = New DataTable
        dtIn = New DataTable
        dtTemp = New DataTable
        dtCmp.Rows.Clear()
        dtCmp.Columns.Clear()
        dtCmp = pmsFillTable("Select * from company", Cn)

        Dim dt1 As DataTable = New DataTable
        dt1.Clear()
        dt1.Columns.Clear()
        dt1 = New DataTable
        dt1.TableName = "SaleTable"

        stockon = 1

        ' Closes the shared picker form, which the reverse charge report loads and reads, before
        ' this list replaces the grid contents.
        JK_FrmCusparty.Close()
        lbl.Text = " TAX STRUCTURE LIST "
        ' Passes stockon 1, False for every rate flag and True for useCusParty. pflag is named
        ' because the positional list stops at lcrall.
        arTaxStructureList(frm1, dt1, dg, FromDate, ToDate, stockon, exemptrate, nilrate, nongstrate, Oninvdt, True, lcr, lcrall, pflag:=False)
        Cn.Close()
    End Sub
    ''' <summary>
    ''' Rebuilds dg as an unbound three-column grid with one row per tax plan structure entry. None
    ''' of the dates or flags passed in reach the query, so the list is the same for any period.
    ''' </summary>
    Private Sub arTaxStructureList(frm1 As Object, ByVal dtMain As DataTable, ByVal dg As DataGridView, FromDate As Date, ToDate As Date, ByVal qtype As Integer, ByVal exemptrate As Boolean, ByVal nilrate As Boolean, ByVal nongstrate As Boolean, _
    ByVal oninvdt As Boolean, Optional ByVal useCusParty As Boolean = True, Optional lcr As Boolean = False, Optional ByVal lcrall As Boolean = False, Optional ByVal pflag As Boolean = False)
        On Error Resume Next
        Dim i As System.Int32
        Dim Cn As New OleDbConnection
        pmsOpenConnection(Cn)

        ' DataSource is cleared first because the rows of a data-bound DataGridView cannot be
        ' cleared or added by hand.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()

        Dim StrQ As String
        Dim dtQ As New DataTable
        Dim TSR As Long
        StrQ = ""
        Dim dttax As DataTable = New DataTable
        dg.Columns.Add("0", "PCODE")
        dg.Columns.Add("1", "TAXNAME")
        dg.Columns.Add("2", "PERCENT")
        dg.Rows.Add()
        Dim rw As Integer
        Dim SSCode As Integer = 0
        Dim ssname As String = ""
        Dim pSSname As String = "", qcode As String
        ' Both joins are left joins, so a structure account with no party or tax plan row still
        ' appears, with an empty name or percent. DISTINCT drops repeated combinations. Ordering
        ' by structurename and then accountno keeps each structure's accounts together, even
        ' though structurename is not copied into the grid.
        StrQ = "SELECT distinct structurename,accountno,party.pname,taxplan.percent from (taxplanstructure left join party on taxplanstructure.accountno=party.pcode)left join taxplan on taxplanstructure.accountno=taxplan.account order by structurename,accountno"
        dttax = pmsFillTable(StrQ, Cn)

        ' With the Rows.Add above, two rows exist before the loop, and each pass adds one after
        ' filling row rw, so row rw always exists when written. For example, three result rows
        ' leave rows 0 to 2 filled and rows 3 and 4 blank.
        dg.Rows.Add()
        For rw = 0 To dttax.Rows.Count - 1
            If UCase(ssname) <> UCase(pSSname) Then
                dg.Rows(rw).Cells(1).Value = "Total :  "
            End If
            ' ToString turns the DBNull values from the left joins into empty strings, so
            ' unmatched accounts show blank cells instead of failing.
            dg.Rows(rw).Cells(0).Value = dttax.Rows(rw)("accountno").ToString
            dg.Rows(rw).Cells(1).Value = dttax.Rows(rw)("pname").ToString
            dg.Rows(rw).Cells(2).Value = dttax.Rows(rw)("percent").ToString

            dg.Rows.Add()
        Next
        ' The column indexes 0 to 2 follow the order of the Columns.Add calls above, so the widths
        ' and alignments must change with them.
        dg.Columns(0).Width = 150
        dg.Columns(1).Width = 250
        dg.Columns(2).Width = 150

        dg.Columns(0).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(1).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(2).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft

    End Sub
    ''' <summary>
    ''' Follows the same preparation as MR_TaxStructureList_Main but hands off to arHSNProdList. As
    ''' there, any failing statement is skipped, and the connection opened here is used only for the
    ''' company table.
    ''' </summary>
    Sub MR_HSNProdList_Main(frm1 As Object, dg As DataGridView, lbl As Label, FromDate As Date, ToDate As Date, Optional defval As Integer = 1)
        On Error Resume Next
        Dim Cn As New OleDbConnection
        pmsOpenConnection(Cn)
        Dim dtData As New DataTable, dtCmp As New DataTable, i As Integer, CheckStr As String
        Dim flgLineItem As Boolean, cdt1 As Date, cdt2 As Date
        Dim flgRateOK As Boolean, cnt As Double, dtIn As New DataTable, dtTemp As New DataTable
        Dim sm As Double, nm As Double, qty As Double, stockon As Integer
        Dim cmysqty As Double, cmysval As Double, opsqty As Double, opsval As Double
        Dim Ssqty As Double, Ssval As Double, Psqty As Double, Pval As Double
        Dim PRsqty As Double, Psval As Double, SRsqty As Double, Srval As Double
        Dim ostr As String, B As Integer, C As Integer, usf As Boolean

        Dim exemptrate As Boolean = False, nilrate As Boolean = False, nongstrate As Boolean = False
        Dim Oninvdt As Boolean = False, useCusParty As Boolean = False
        Dim lcr As Boolean = False, lcrall As Boolean = False
        dtData = New DataTable
        dtCmp = New DataTable
        dtIn = New DataTable
        dtTemp = New DataTable
        dtCmp.Rows.Clear()
        dtCmp.Columns.Clear()
        dtCmp = pmsFillTable("Select * from company", Cn)

        Dim dt1 As DataTable = New DataTable
        dt1.Clear()
        dt1.Columns.Clear()
        dt1 = New DataTable
        dt1.TableName = "SaleTable"

        stockon = 1

        JK_FrmCusparty.Close()
        lbl.Text = " HSN WISE TAX LIST WITH TAX PLAN "
        arHSNProdList(frm1, dt1, dg, FromDate, ToDate, stockon, exemptrate, nilrate, nongstrate, Oninvdt, True, lcr, lcrall, pflag:=False)
        Cn.Close()
    End Sub
    ''' <summary>
    ''' Rebuilds dg with six columns and one row per product. The product's company code is replaced
    ''' by the matching party name, and the stored purchase and sale tax values are shown beside it.
    ''' </summary>
    Private Sub arHSNProdList(frm1 As Object, ByVal dtMain As DataTable, ByVal dg As DataGridView, FromDate As Date, ToDate As Date, ByVal qtype As Integer, ByVal exemptrate As Boolean, ByVal nilrate As Boolean, ByVal nongstrate As Boolean, _
    ByVal oninvdt As Boolean, Optional ByVal useCusParty As Boolean = True, Optional lcr As Boolean = False, Optional ByVal lcrall As Boolean = False, Optional ByVal pflag As Boolean = False)
        On Error Resume Next
        Dim i As System.Int32
        Dim Cn As New OleDbConnection
        pmsOpenConnection(Cn)
        dg.DataSource = Nothing

        dg.Rows.Clear()
        dg.Columns.Clear()

        Dim StrQ As String
        Dim dtQ As New DataTable
        Dim TSR As Long
        StrQ = ""
        Dim dttax As DataTable = New DataTable
        dg.Columns.Add("0", "PNO1")
        dg.Columns.Add("1", "HSN / PRODUCT")
        dg.Columns.Add("2", "GROUP")
        dg.Columns.Add("3", "COMPANY")
        dg.Columns.Add("4", "PURCHASE TAX")
        dg.Columns.Add("5", "SALE TAX")
        dg.Rows.Add()
        Dim rw As Integer
        Dim SSCode As Integer = 0
        Dim ssname As String = ""
        Dim pSSname As String = "", qcode As String

        ' iif and isnull are Access SQL functions; a null or empty prodpack comes back as Blank in
        ' ppack. ORDER BY uses the raw prodpack, so products are grouped by pack and then sorted
        ' by name, although neither pack column is copied into the grid. The left join keeps
        ' products whose company has no party row, and their company shows as empty.
        StrQ = "select pno1,product.pname,product.groupname,product.PURCHASETAX,product.SALETAX,iif(isnull(product.prodpack) or product.prodpack='','Blank',product.prodpack) as ppack,party.pname as company from product left join party on product.company=party.pcode order by prodpack,product.pname"

        dttax = pmsFillTable(StrQ, Cn)

        ' As in arTaxStructureList, two rows exist before the loop and each pass adds one, so row
        ' rw is always present and two blank rows trail the data.
        dg.Rows.Add()
        For rw = 0 To dttax.Rows.Count - 1
            If UCase(ssname) <> UCase(pSSname) Then
                dg.Rows(rw).Cells(1).Value = "Total :  "
            End If
            dg.Rows(rw).Cells(0).Value = dttax.Rows(rw)("pno1").ToString
            dg.Rows(rw).Cells(1).Value = dttax.Rows(rw)("pname").ToString
            dg.Rows(rw).Cells(2).Value = dttax.Rows(rw)("groupname").ToString
            dg.Rows(rw).Cells(3).Value = dttax.Rows(rw)("company").ToString
            ' PURCHASETAX and SALETAX are written as stored, through ToString, with no lookup
            ' against the tax plan; a null shows as an empty cell.
            dg.Rows(rw).Cells(4).Value = dttax.Rows(rw)("PURCHASETAX").ToString
            dg.Rows(rw).Cells(5).Value = dttax.Rows(rw)("SALETAX").ToString

            dg.Rows.Add()
        Next
        dg.Columns(0).Width = 150
        dg.Columns(1).Width = 250
        dg.Columns(2).Width = 150
        dg.Columns(3).Width = 150
        dg.Columns(4).Width = 150
        dg.Columns(5).Width = 150

        dg.Columns(0).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(1).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(2).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(3).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(4).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(5).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
    End Sub
    ''' <summary>
    ''' Gathers the report choices through two passes of the shared picker form and then calls
    ''' MR_ReverseChargeReport. Cancelling either picker ends the sub before the label or grid is
    ''' touched.
    ''' </summary>
    Public Sub MR_ReverseChargeReport_Main(frm1 As Object, dg As DataGridView, lbl As Label, FromDate As Date, ToDate As Date, Optional defval As Integer = 1)
        On Error Resume Next
        Dim Cn As New OleDbConnection
        pmsOpenConnection(Cn)
        Dim dtData As New DataTable, dtCmp As New DataTable, i As Integer, CheckStr As String
        Dim flgLineItem As Boolean
        Dim flgRateOK As Boolean, cnt As Double, dtIn As New DataTable, dtTemp As New DataTable
        Dim sm As Double, nm As Double, qty As Double, stockon As Integer
        Dim cmysqty As Double, cmysval As Double, opsqty As Double, opsval As Double
        Dim Ssqty As Double, Ssval As Double, Psqty As Double, Pval As Double
        Dim PRsqty As Double, Psval As Double, SRsqty As Double, Srval As Double
        Dim ostr As String, B As Integer, C As Integer, usf As Boolean

        Dim exemptrate As Boolean = False, nilrate As Boolean = False, nongstrate As Boolean = False
        Dim Oninvdt As Boolean = False, useCusParty As Boolean = False
        Dim lcr As Boolean = False, lcrall As Boolean = False
        dtData = New DataTable
        dtCmp = New DataTable
        dtIn = New DataTable
        dtTemp = New DataTable

        dtCmp.Rows.Clear()
        dtCmp.Columns.Clear()
        dtCmp = pmsFillTable("Select * from company", Cn)

        Dim dt1 As DataTable = New DataTable
        dt1.Clear()
        dt1.Columns.Clear()
        dt1 = New DataTable
        dt1.TableName = "SaleTable"
        stockon = 1
        Dim Selstr As String

        Dim EDLG_Title As String = "|SL|PURCHASE, VOUCHER,MJOURNAL"
        Dim EDLG_Label As String = "PURCHASE TYPE"
        Dim EDLG_Filter As String = "2000"
        Dim EDLG_Grid As String = "1"

        ' The first picker is loaded from EDLG_Title with the heading SELECT TYPE. Only the ticks
        ' in its first three rows are read below, into stockon.
        JK_LoadCusparty(EDLG_Title, 1, "SELECT TYPE", "3000", "1", 1, Cn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)
        ' A cancelled picker (JK_Close) stops the report here; the same check is repeated after
        ' the second dialog.
        If JK_FrmCusparty.JK_Close Then Exit Sub
        stockon = 1
        ' stockon packs the ticks in rows 0 to 2 as 4, 2 and 1. For example, rows 0 and 2 ticked
        ' gives 4 + 1 = 5. With no row ticked the value is 7, the same as all three ticked.
        If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
            If JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                If JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True Then
                    stockon = 7
                Else
                    stockon = 6
                End If
            Else
                If JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True Then
                    stockon = 5
                Else
                    stockon = 4
                End If
            End If
        Else
            If JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                If JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True Then
                    stockon = 3
                Else
                    stockon = 2
                End If
            Else
                If JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True Then
                    stockon = 1
                Else
                    stockon = 7
                End If
            End If
        End If
        Dim Oprdt As String = "Invdate"

        ' EDLG_Title is reused as the SQL for the second picker: party rows whose accounttype is
        ' 20, sorted by name, under the headers TAX and Code. Its further arguments add the
        ' Transacted Tax and Select texts. Row 0 of the picker's second grid is later read into
        ' FiltStr3.
        EDLG_Title = "SELECT party.pname,party.pcode FROM party " _
        & " WHERE party.accounttype=20" _
        & " ORDER BY party.pname"
        JK_LoadCusparty(EDLG_Title, 0, "TAX, Code", "3000,800", "1,1", 1, Cn, 0, "", "", "Transacted Tax", 1, "Select", "1800", "1", 1, Cn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)

        Dim cnt1 As Integer, cnt11 As Integer, usrstr1 As String = ""
        Dim nu As Integer, ouratedayslimit As Double, T1 As Date, sysT1 As Date, rpath As String, P() As String, PP() As String
        Dim sysdir1 As String, frepath As String, ipath As String, CnCompany As OleDbConnection, strSql As String, dtser As DataTable
        cnt11 = 0
        If JK_FrmCusparty.JK_Close Then Exit Sub

        ' Row 0 holds the column titles, so only rows from 1 on are read. Cell 2 (the code) of
        ' each ticked row adds its code to a comma-separated list.
        For i = 1 To JK_FrmCusparty.DataGridView1.Rows.Count - 1
            If JK_FrmCusparty.DataGridView1.Rows(i).Cells(0).Value = True Then
                If usrstr1 = "" Then
                    usrstr1 = JK_FrmCusparty.DataGridView1.Rows(i).Cells(2).Value
                Else
                    usrstr1 = usrstr1 & "," & JK_FrmCusparty.DataGridView1.Rows(i).Cells(2).Value
                End If
                cnt1 = cnt1 + 1
                cnt11 = cnt11 + 1
            End If
        Next

        ' With no row ticked, the code of every listed row from row 1 on is joined instead, so an
        ' empty selection covers all listed accounts. For example, codes 101 and 105 ticked give
        ' 101,105, while none ticked among 101, 105 and 110 gives 101,105,110. cnt1 counts the
        ' codes added in either case; cnt11 counts only the ticked ones.
        If cnt11 = 0 Then
            For i = 1 To JK_FrmCusparty.DataGridView1.Rows.Count - 1
                If usrstr1 = "" Then
                    usrstr1 = JK_FrmCusparty.DataGridView1.Rows(i).Cells(2).Value
                Else
                    usrstr1 = usrstr1 & "," & JK_FrmCusparty.DataGridView1.Rows(i).Cells(2).Value
                End If
                cnt1 = cnt1 + 1
            Next
        End If
        Dim FiltStr3 As Boolean = False
        If JK_FrmCusparty.DataGridView2.Rows(0).Cells(0).Value = True Then FiltStr3 = True

        ' Every picker value is read before this Close. The report call below receives them only
        ' through stockon, Oprdt, usrstr1 and FiltStr3.
        JK_FrmCusparty.Close()
        lbl.Text = " REVERSE CHARGE REPORT FROM : [" & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy") & "]"
        ' Oprdt carries the text Invdate and usrstr1 the comma-separated codes, both passed on
        ' unchanged. Unlike the two list reports, which pass False in the last position, this call
        ' passes True.
        MR_ReverseChargeReport(frm1, dt1, dg, FromDate, ToDate, stockon, Oprdt, usrstr1, FiltStr3, Oninvdt, True, lcr, lcrall, True)
        Cn.Close()
    End Sub

End Module
