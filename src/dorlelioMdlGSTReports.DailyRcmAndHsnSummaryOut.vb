' Builds GST report output for a grid from an OleDb database. The daily purchase routine first
' finds the dates in the P_Dt1 to P_Dt2 range whose summed gross from unregistered suppliers
' reaches 5000. It then queries each such date's invoices and writes them into the grid, with a
' yellow date header, a per-day total and a grand total. A helper adds seven Object-typed columns
' to a caller's DataTable. The HSN entry routine shows the JK_FrmCusparty selection form, turns
' its checkbox cells into flags and a category code, and passes them with a fresh empty table to
' MR_HSNSUMMARYOUT.
Imports Newtonsoft.Json
Imports System.Data.OleDb
Imports System.Math
Imports System.Security.Cryptography
Imports System.Web.Script.Serialization

Partial Module dorlelioMdlGSTReports
    ''' <summary>
    ''' Clears the grid's data source, rows and columns, then fills it by writing into a trailing
    ''' blank row tracked by crow and adding a new blank row after it. crow always points at the
    ''' last, still-empty row, so the grid ends with one blank row.
    ''' </summary>
    Public Sub RG_DailyPurchaseRCM(ByVal dg As DataGridView)
        On Error Resume Next
        Dim cn As New OleDbConnection
        dorlelioOpenConnection(cn)
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()

        Dim strsql As String
        Dim rsreg As New DataTable
        Dim SNO As String
        SNO = ""
        Dim n As New DataTable
        ' Cells are addressed below by index 0 to 5 in this order, not by these keys.
        dg.Columns.Add("2", "DATE/SNO")
        dg.Columns.Add("4", "SUPPLIER")
        dg.Columns.Add("5", "ADDRESS")
        dg.Columns.Add("6", "STATE NAME")
        dg.Columns.Add("7", "STATE CODE")
        dg.Columns.Add("9", "GROSS")
        ' Seeds the first blank row so that crow = 0 has a row to write into.
        dg.Rows.Add()

        ' Sums gross per purchase date for unregistered parties (empty or null bstno),
        ' non-reverse-charge purchases, product category 0 or 1 and prodtax 0. The outer filter
        ' keeps only dates whose sum is at least 5000. The sum runs over the joined detail rows,
        ' so an invoice counts its gross once per matching line.
        strsql = "SELECT AMT, sdate FROM (SELECT SUM(purchase.gross) AS AMT, purchase.sdate FROM ((purchase LEFT OUTER JOIN purchasedetail ON purchase.sno = purchasedetail.sno) LEFT OUTER JOIN party ON purchase.pcode = party.pcode) LEFT OUTER JOIN product ON purchasedetail.pno1 = product.pno1 WHERE (party.bstno = '' OR party.bstno IS NULL) AND (purchase.sdate BETWEEN #" & P_Dt1 & "# AND #" & P_Dt2 & "#) AND " & _
        "(purchase.ReverseChargeBasis = 0) and (product.gstProdCategory=1 or product.gstProdCategory=0) AND prodtax= 0 GROUP BY purchase.sdate) xxx WHERE(AMT >= 5000)"


        Dim i As Integer
        i = 0
        Dim gross, tgross As Double
        gross = 0
        tgross = 0
        Dim sdt1, sdt2, olddat As String
        Dim totinvsum As Integer
        totinvsum = 0
        Dim crow As Integer
        crow = 0
        Dim rowf As Integer
        rowf = 0

        n = dorlelioFillTable(strsql, cn)
        For k = 0 To n.Rows.Count - 1
            ' sdt1 is month-first because it becomes an Access # date literal in the per-day
            ' query; sdt2 is the day-first form that is compared with olddat.
            sdt1 = Format(CDate(n.Rows(k)("sdate").ToString), "MM\/dd\/yyyy")
            sdt2 = Format(CDate(n.Rows(k)("sdate").ToString), "dd/MM/yyyy")
            ' olddat starts as Nothing, so the first date always opens a group. Because the outer
            ' query groups by sdate, each row of n is a new date.
            If (sdt2 <> olddat) Then
                ' Closes the previous day, but only if it had two or more invoices. For example,
                ' three invoices of 2000 give "Total : 3" and 6000.00, while a single invoice gets
                ' no Total row.
                If (i > 1) Then
                    dg.Rows(crow).Cells(0).Value = "Total : " & i
                    dg.Rows(crow).Cells(5).Value = gross.ToString("########0.00")
                    dg.Rows.Add()
                    crow = crow + 1
                End If
                dg.Rows(crow).Cells(0).Value = Format(CDate(n.Rows(k)("sdate").ToString), "dd/MM/yyyy")
                dg.Rows(crow).Cells(0).Style.BackColor = Color.Yellow
                dg.Rows.Add()
                crow = crow + 1
                i = 0
                ' Counts the dates listed; this decides later whether a grand total appears.
                totinvsum = totinvsum + 1
                gross = 0
            End If

            ' INNER joins with DISTINCT list each invoice of the date once, even when it has
            ' several matching detail lines. The filters repeat those of the date query.
            strsql = "SELECT DISTINCT purchase.sdate, purchase.sno, party.pname, party.statecode, party.state, purchase.gross,party.address1 FROM ((purchase INNER JOIN purchasedetail ON purchase.sno = purchasedetail.sno) INNER JOIN party ON purchase.pcode = party.pcode) INNER JOIN product ON " & _
        "purchasedetail.pno1 = product.pno1 WHERE (party.bstno='' OR party.bstno Is Null) AND purchase.sdate=#" & sdt1 & "# AND purchase.ReverseChargeBasis=0 AND (gstProdCategory=1 OR gstProdCategory=0) " & _
        " AND prodtax= 0 "


            rsreg = dorlelioFillTable(strsql, cn)
            For rowf = 0 To rsreg.Rows.Count - 1
                i = i + 1
                dg.Rows(crow).Cells(0).Value = rsreg.Rows(rowf)("sno").ToString
                dg.Rows(crow).Cells(1).Value = rsreg.Rows(rowf)("pname").ToString
                dg.Rows(crow).Cells(2).Value = rsreg.Rows(rowf)("address1").ToString
                dg.Rows(crow).Cells(3).Value = rsreg.Rows(rowf)("state").ToString
                dg.Rows(crow).Cells(4).Value = rsreg.Rows(rowf)("StateCode").ToString
                ' Val reads the leading number of the text and gives 0 for empty or non-numeric
                ' gross. The same value feeds the row, the day subtotal and the grand total.
                dg.Rows(crow).Cells(5).Value = Format(Val(rsreg.Rows(rowf)("gross").ToString), "########0.00")
                gross = gross + Val(rsreg.Rows(rowf)("gross").ToString)
                tgross = tgross + Val(rsreg.Rows(rowf)("gross").ToString)
                dg.Rows.Add()
                crow = crow + 1
            Next
            olddat = Format(CDate(n.Rows(k)("sdate").ToString), "dd/MM/yyyy")
        Next


        ' Writes the last day's subtotal, which the loop never writes because a subtotal is only
        ' written when the next date begins.
        If (i > 1) Then
            dg.Rows(crow).Cells(0).Value = "Total : " & i
            dg.Rows(crow).Cells(5).Value = gross.ToString("########0.00")
            dg.Rows.Add()
            crow = crow + 1
        End If
        ' The grand total appears only when more than one date was listed.
        If (totinvsum > 1) Then
            dg.Rows(crow).Cells(0).Style.BackColor = Color.Yellow
            dg.Rows(crow).Cells(5).Style.BackColor = Color.Yellow
            dg.Rows(crow).Cells(0).Value = "G.Total : "
            dg.Rows(crow).Cells(5).Value = tgross.ToString("########0.00")
            dg.Rows.Add()
            crow = crow + 1
        End If
        ' Widths are set by index and match the six columns added above.
        dg.Columns(1).Width = 180
        dg.Columns(2).Width = 180
        dg.Columns(4).Width = 60
        dg.Columns(5).Width = 80
        dg.Columns(5).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(5).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

        SNO = Nothing
        strsql = Nothing
    End Sub

    ''' <summary>
    ''' Appends seven Object-typed columns to the caller's table in a fixed order. If a column with
    ''' one of these names already exists, Add throws and On Error Resume Next moves on to the next
    ''' column.
    ''' </summary>
    Friend Sub MR_CreateColumnForInterIntra(ByVal dtAdv As DataTable)
        On Error Resume Next

        Dim dcol As New DataColumn
        dcol = New DataColumn("PARTY")
        dcol.DataType = GetType(Object)
        dtAdv.Columns.Add(dcol)

        dcol = New DataColumn("ADDRESS")
        dcol.DataType = GetType(Object)
        dtAdv.Columns.Add(dcol)


        dcol = New DataColumn("STATE NAME")
        dcol.DataType = GetType(Object)
        dtAdv.Columns.Add(dcol)

        dcol = New DataColumn("STATE CODE")
        dcol.DataType = GetType(Object)
        dtAdv.Columns.Add(dcol)


        dcol = New DataColumn("INV NO")
        dcol.DataType = GetType(Object)
        dtAdv.Columns.Add(dcol)

        dcol = New DataColumn("INV DATE")
        dcol.DataType = GetType(Object)
        dtAdv.Columns.Add(dcol)

        dcol = New DataColumn("GROSS")
        dcol.DataType = GetType(Object)
        dtAdv.Columns.Add(dcol)
    End Sub

    '=============================NEW HSN SUMMARY CREATED ON 02082021 =================================

    Public Sub MR_HSNSUMMARYOUT_MAIN(ByVal frm1 As Object, ByVal dg As DataGridView, ByVal lbl As Label, ByVal FromDate As Date, ByVal ToDate As Date, Optional defval As Integer = 1)
        ' Collects report options from the selection form and runs MR_HSNSUMMARYOUT. The
        ' connection opened here is passed to both calls and closed at the end.
        On Error Resume Next
        Dim cn As New OleDbConnection
        dorlelioOpenConnection(cn)
        Dim dt As New DataTable
        Dim dt2 As New DataTable
        Dim CusPartyT As New DataTable
        Dim BillDt As New DataTable
        Dim cval As Integer
        Dim textcap, textsql, msgcaption, defcusval, maxlevel As String
        Dim newDefCusval, newDefCusval2, newDefCusval3 As String
        Dim ECOMMCHK As Boolean
        Dim CUSTPRTY As Boolean
        Dim checkIfArnCompany As Boolean
        Dim checkIfArnCompany4ByIgst As Boolean
        Dim checksaleRegWithECOMMER As Boolean
        Dim reverseChargeBasis As Boolean

        ECOMMCHK = False
        CUSTPRTY = False
        checkIfArnCompany = False
        checkIfArnCompany4ByIgst = False
        checksaleRegWithECOMMER = False
        reverseChargeBasis = False

        dt = New DataTable
        dt2 = New DataTable
        CusPartyT = New DataTable
        BillDt = New DataTable
        BillDt.Rows.Clear()
        BillDt.Columns.Clear()
        BillDt = dorlelioFillTable("Select * from company", cn)
        Dim SaleTable As New DataTable

        SaleTable.Clear()
        SaleTable.Columns.Clear()

        SaleTable = New DataTable
        SaleTable.TableName = "SaleTable"

        cval = 1
        maxlevel = "|SL|SALE,TRANSFEROUT"
        newDefCusval = "Select All"
        newDefCusval2 = "1000"
        newDefCusval3 = "1"
        textcap = "Less All UnRegister Credit From HSN"
        defcusval = "Select All"
        textsql = "600"
        msgcaption = "1"

        ' Shows the selection form with these captions, defaults and option list. Its grids are
        ' read below, before the form is closed.
        JK_LoadCusparty(textcap, 1, defcusval, textsql, msgcaption, 2, cn, 1, "", "", "", 0,
        "", "", "", 0, Nothing, maxlevel, 1, newDefCusval, newDefCusval2, newDefCusval3, 1, cn, "Include Exempted,Include Nilrated,Include Non-Gst", 1, "Select:", "600", "1", 2, cn,
        "", 0, 0, 0, 0, 0, 0, 0)

        ' If the form reports it was closed, the routine ends with no report and leaves the label
        ' and grid unchanged.
        If JK_FrmCusparty.JK_Close = True Then
            Exit Sub
        End If
        CUSTPRTY = True 'when frmcustparty opens then set this =true just for the string formation as in sql it will add(),() etwhich is reserved in string..if not prefix by [ 
        ' Each flag comes from the column-0 checkbox in a fixed row of one of the form's grids.
        ' Row 0 of DataGridView1 sets both e-commerce flags.
        If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
            ECOMMCHK = True
            checksaleRegWithECOMMER = True 'adddede here as sale 2 report
        End If
        If JK_FrmCusparty.DataGridView4.Rows(0).Cells(0).Value = True Then
            checkIfArnCompany = True
        End If
        If JK_FrmCusparty.DataGridView4.Rows(1).Cells(0).Value = True Then
            checkIfArnCompany4ByIgst = True
        End If
        If JK_FrmCusparty.DataGridView4.Rows(2).Cells(0).Value = True Then
            reverseChargeBasis = True
        End If

        ' cval encodes the two DataGridView3 checkboxes: both ticked gives 3, only row 0 gives 1,
        ' and only row 1 gives 2. Neither ticked leaves the initial 1.
        If (JK_FrmCusparty.DataGridView3.Rows(0).Cells(0).Value = True And JK_FrmCusparty.DataGridView3.Rows(1).Cells(0).Value = True) Then
            cval = 3
        ElseIf JK_FrmCusparty.DataGridView3.Rows(0).Cells(0).Value = True Then
            cval = 1
        ElseIf JK_FrmCusparty.DataGridView3.Rows(1).Cells(0).Value = True Then
            cval = 2
        End If
        JK_FrmCusparty.Close()
        ' The caption dates come from cdt1 and cdt2, while FromDate and ToDate are what the report
        ' call receives.
        lbl.Text = "SALE HSN SUMMARY REPORT " & "[" & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy") & "]"
        ' SaleTable is a new, empty table named SaleTable. The flags and the two True literals are
        ' passed by position, so their order must match MR_HSNSUMMARYOUT's parameters.
        MR_HSNSUMMARYOUT(frm1, SaleTable, dg, FromDate, ToDate, cval, cn, checkIfArnCompany, checkIfArnCompany4ByIgst, reverseChargeBasis, True, CUSTPRTY, ECOMMCHK, True)
        cn.Close()

    End Sub
End Module
