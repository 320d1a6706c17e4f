' Builds a purchase HSN bill copy report from options the user picks in two successive
' JK_FrmCusparty dialogs. Each dialog is opened by JK_LoadCusparty, read through its grid
' checkboxes, then closed. The choices become a transaction-type code and several Boolean flags,
' which are passed with an empty table and a shared OleDb connection to MR_HSNBILLCOPYIN.
Imports System.Drawing.Printing
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Web
Imports Newtonsoft.Json.Linq
Imports System.Net.Mail
Imports Newtonsoft.Json
Imports System.Security.Cryptography
Partial Module pmsMdlGSTReports
        Public Sub MR_HSNBILLCOPYIN_MAIN(ByVal frm1 As Object, ByVal dg As DataGridView, ByVal lbl As Label, ByVal FromDate As Date, ByVal ToDate As Date, Optional ByVal defval As Integer = 1)
            ' Any runtime error, such as a grid row that does not exist, is skipped and execution
            ' continues with the next statement.
            On Error Resume Next
            Dim cnE As New OleDb.OleDbConnection
            pmsOpenConnection(cnE)
            Dim DtblSon As New DataTable
            Dim DtblProduct As New DataTable
            Dim DtblGroup As New DataTable
            Dim dtbl2 As New DataTable
            Dim ST As Integer
            Dim c1, c2, c3, c4, c7 As Boolean
            Dim D, SameState As Boolean
            c1 = False
            c2 = False
            c3 = False
            c4 = False
            c7 = False
            D = False
            SameState = False
            DtblSon = New DataTable
            DtblProduct = New DataTable
            DtblGroup = New DataTable
            dtbl2 = New DataTable
            dtbl2.Rows.Clear()
            dtbl2.Columns.Clear()
            dtbl2 = pmsFillTable("Select * from company", cnE)
            Dim dtbl As New DataTable
            dtbl.Clear()
            dtbl.Columns.Clear()
            dtbl = New DataTable
            ' This empty table is handed to MR_HSNBILLCOPYIN along with the grid and label.
            dtbl.TableName = "SaleTable"
            ST = 1
            Dim CSql, CHead, CItems, CItems1, CBtn As String
            Dim CSize1 As String
            Dim cSize2 As String
            Dim c1Def As String

            CHead = "|SL|PURCHASE,TRANSFERIN"
            CItems = "Select All"
            CBtn = "1000"
            c1Def = "1"
            ''Purc Party



            JK_LoadCusparty(CHead, 1, CItems, CBtn, c1Def, 1, cnE, 0, "", "", "|SL|Rec Date,Inv Date", 1, "Select:", "600", "1", 2, cnE, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)

            ' When the dialog reports JK_Close, the sub returns and no report is built.
            If JK_FrmCusparty.JK_Close Then Exit Sub
            ' Rows 0 and 1 follow the order of CHead. Both checked gives ST 3, only row 0 gives 1,
            ' and only row 1 gives 2. If neither is checked, ST keeps its default of 1.
            If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True And JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                ST = 3
            ElseIf JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
                ST = 1
            ElseIf JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                ST = 2
            End If
            ' Row 1 of DataGridView2 sets SameState; otherwise it stays False.
            If JK_FrmCusparty.DataGridView2.Rows(1).Cells(0).Value = True Then
                SameState = True
            End If

            JK_FrmCusparty.Close()
            ' The second dialog puts the single CSql option in DataGridView1 and the three CHead
            ' options in DataGridView3.
            CHead = "Include Exempted,Include Nilrated,Include Non-Gst"
            CItems = "Select All"
            CBtn = "1000"
            c1Def = "1"
            CSql = "|SL|Less All UnRegister Debit From HSN"
            CItems1 = "Select All"
            CSize1 = "600"
            cSize2 = "1"
            JK_LoadCusparty(CSql, 1, CItems1, CSize1, cSize2, 2, cnE, 1, "", "", "", 0, "", "", "", 0, Nothing, CHead, 1, CItems, CBtn, c1Def, 2, cnE, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)
            If JK_FrmCusparty.JK_Close Then Exit Sub


            ' D is True whenever the second dialog was not closed.
            D = True
            If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
                c1 = True
                c7 = True
            End If
            ' DataGridView3 rows 0, 1 and 2 map in CHead order to c2, c3 and c4.
            If JK_FrmCusparty.DataGridView3.Rows(0).Cells(0).Value = True Then
                c2 = True
            End If
            If JK_FrmCusparty.DataGridView3.Rows(1).Cells(0).Value = True Then
                c3 = True
            End If
            If JK_FrmCusparty.DataGridView3.Rows(2).Cells(0).Value = True Then
                c4 = True
            End If
            JK_FrmCusparty.Close()

            lbl.Text = "BILL WISE PURCHASE HSN BILL COPY REPORT [" & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy") & "]"
            MR_HSNBILLCOPYIN(frm1, dtbl, dg, FromDate, ToDate, ST, cnE, c2, c3, c4, SameState, True, D, c1, True)
            cnE.Close()
        End Sub
    End Module
