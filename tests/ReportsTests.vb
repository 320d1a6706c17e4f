' Checks the sales graph and report jobs against a small known data set, and provides helpers
' other test classes share. NewDatabase creates a temp database, points the shared connection
' string at it and fills it over a direct SQLite connection. DialogAnswers answers modal windows
' from a timer while a job blocks, and Shown copies a viewer's labels and grids into plain
' strings. ViewerOf combines the two to capture and then close the report viewer a job opens.
' Every expected monthly figure follows from the seven bills NewDatabase inserts.
Imports Mono.Data.Sqlite

Public Class ReportsTests

    ''' <summary>
    ''' This is the period answered into the date dialog and set on the chart form: 1 April to 30
    ''' June 2026.
    ''' </summary>
    Friend Shared ReadOnly D1 As New Date(2026, 4, 1), D2 As New Date(2026, 6, 30)

    ''' <summary>
    ''' A fresh database with a firm and seven sale bills: cash (type 1) and credit (type 2) in April,
    ''' May and June 2026, and one bill of another type, which the sale totals leave out.
    ''' </summary>
    Friend Shared Sub NewDatabase()
        Dim dbPath As String = Path.Combine(Path.GetTempPath(), "rptest_" & Guid.NewGuid().ToString("N") & ".db")
        mdlCommon.pmsCreateDatabase(dbPath)
        mdlCommon.pmsConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & dbPath
        Using cn As New SqliteConnection("Data Source=" & dbPath)
            cn.Open()
            Dim sql As New List(Of String) From {"insert into company(name,address1,city,bstno,STATECODE) values ('Demo Traders','1 Main Road','Pune','27AAAAA0000A1Z5','27')",
                                                 "insert into parameter(CustomHeadReport,PageEjectReport,tearoff,defaultprintmode,defaultprintdestination) values (0,0,0,'1','1')"}
            ' Each string is invoice number, ISO date, invoice type and gross. April holds bills 1
            ' to 3, May holds bill 4, and June holds bills 5 to 7, bill 7 being of type 3.
            For Each b In {"1,'2026-04-05',1,1000", "2,'2026-04-05',2,2500", "3,'2026-04-20',1,700", "4,'2026-05-02',2,1200",
                           "5,'2026-06-15',1,300", "6,'2026-06-16',2,4000", "7,'2026-06-16',3,999"}
                sql.Add("insert into sale(invno,invdate,invoicetype,gross) values (" & b & ")")
            Next
            For Each q In sql
                Using cmd As New SqliteCommand(q, cn) : cmd.ExecuteNonQuery() : End Using
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Answers the program's modal windows while alive: the period dialog with D1 to D2, pickers
    ''' with their defaults, and the given handler for any other window (it returns True when it
    ''' has dealt with the window).
    ''' </summary>
    Friend Class DialogAnswers
        Implements IDisposable
        ''' <summary>
        ''' Called with each visible window not yet answered. Returning False leaves that window to
        ''' be offered again on later ticks.
        ''' </summary>
        Private ReadOnly other As Func(Of Form, Boolean)
        ''' <summary>
        ''' Holds the windows already answered, so a window still visible after its button click is
        ''' not clicked again.
        ''' </summary>
        Private ReadOnly done As New HashSet(Of Form)
        ''' <summary>
        ''' A WinForms timer ticks on the UI thread, so it fires while a modal window's message loop
        ''' runs inside the job under test.
        ''' </summary>
        Private WithEvents tmr As New Timer With {.Interval = 50}
        Public Sub New(other As Func(Of Form, Boolean))
            Me.other = other
            tmr.Start()
        End Sub
        ' Closes each message box and keeps its text in shown (Mono's message box holds it in msgbox_text).
        Public Sub New(shown As List(Of String))
            Me.New(Function(f)
                       If Not f.GetType().Name.Contains("MessageBox") Then Return False
                       shown.Add(CStr(f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f)))
                       f.Close() : Return True
                   End Function)
        End Sub
        Private Sub Tick(sender As Object, e As EventArgs) Handles tmr.Tick
            ' A snapshot list is walked because clicking OK or closing a window changes OpenForms
            ' during the loop.
            For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                If Not f.Visible OrElse done.Contains(f) Then Continue For
                If TypeOf f Is Sk_FrmDateDialog Then
                    Dim dd = DirectCast(f, Sk_FrmDateDialog)
                    ' Period dialogs always get D1 to D2, before the custom handler is asked.
                    dd.dtpFrom.Value = D1 : dd.dtpTo.Value = D2
                    dd.btnOK.PerformClick()
                ElseIf TypeOf f Is JK_FrmCusparty Then
                    DirectCast(f, JK_FrmCusparty).btnOK.PerformClick()
                ElseIf Not other(f) Then
                    Continue For
                End If
                ' A window is marked done only once it has been answered.
                done.Add(f)
            Next
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Stopping the timer ends the answering, so windows opened afterwards are left alone.
            tmr.Stop()
        End Sub
    End Class

    ''' <summary>What a report viewer shows: its lines of text and its tables, as "a|b|c" rows.</summary>
    Friend Class Shown
        Public ReadOnly Lines As New List(Of String)
        Public ReadOnly Tables As New Dictionary(Of String, List(Of String))
        ''' <summary>
        ''' Only the viewer's direct child controls are read, in their order. Each label becomes the
        ''' caption for the grids that follow it.
        ''' </summary>
        Public Sub Keep(viewer As Control)
            Dim caption As String = ""
            For Each c As Control In viewer.Controls
                If TypeOf c Is Label Then
                    caption = c.Text : Lines.Add(caption)
                ElseIf TypeOf c Is DataGridView Then
                    ' The grid must be bound to a DataTable. Each row is joined with | in column
                    ' order, so cells 1, B1 and 100 become 1|B1|100.
                    Dim dt = DirectCast(DirectCast(c, DataGridView).DataSource, DataTable)
                    ' A later grid under the same caption replaces the rows of the earlier one.
                    Tables(caption) = dt.Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray)).ToList()
                End If
            Next
        End Sub
    End Class

    ''' <summary>Runs a job and keeps what the report viewer it opens shows, then closes the viewer.</summary>
    Private Shared Function ViewerOf(job As Action) As Shown
        Dim seen As New Shown
        Using New DialogAnswers(Function(f)
                                    If TypeOf f IsNot pmsReportViewer Then Return False
                                    seen.Keep(DirectCast(f, pmsReportViewer).CrystalReportViewer1)
                                    f.Close()
                                    Return True
                                End Function)
            job()
        End Using
        Return seen
    End Function

    <Fact>
    Public Sub GraphDemo_PreviewsCashCreditAndTotalSalePerMonth()
        NewDatabase()
        Using frm As New frmGSTNew
            Dim seen = ViewerOf(Sub() mdlGSTR.GSTR4_GRAPHDemo(frm))
            Assert.Contains(CStr(D2), seen.Lines)
            ' April: cash 1000 + 700 = 1700, credit 2500, total 4200. May: cash 0, credit 1200.
            ' June: cash 300, credit 4000, total 4300. Bill 7 (type 3, gross 999) appears in none
            ' of them.
            Assert.Equal({Format(D1, "MMM-yy") & "|1700|2500|4200", Format(D1.AddMonths(1), "MMM-yy") & "|0|1200|1200", Format(D2, "MMM-yy") & "|300|4000|4300"},
                         seen.Tables.Values.Single())
        End Using
    End Sub

    <Fact>
    Public Sub DMWGraph_LabelsEachMonthOnAMonthFirstMachine()
        NewDatabase()
        Dim saved = Threading.Thread.CurrentThread.CurrentCulture
        ' Under a month-first culture, the ISO-dated bills must still be labelled Apr, May and
        ' Jun.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-US")
        Try
            Dim seen = ViewerOf(Sub() ModGraph.RG_DMWGraphReport())
            Assert.Equal({"Apr-26|1700|2500|4200", "May-26|0|1200|1200", "Jun-26|300|4000|4300"}, seen.Tables.Values.Single())
        Finally
            ' The culture is restored in Finally so later tests on this thread keep their own.
            Threading.Thread.CurrentThread.CurrentCulture = saved
        End Try
    End Sub

    <Fact>
    Public Sub CRReportButton_PreviewsTheGstr1TablesByItsTag()
        ' Fresh data sets replace whatever an earlier test left in these shared fields.
        mdlGSTR.dsGSTR1 = New DataSet : mdlGSTR.dsGSTR1Print = New DataSet
        For Each t In {"Company", "Header"}
            Dim dt = mdlGSTR.dsGSTR1.Tables.Add(t) : dt.Columns.Add("name") : dt.Rows.Add(t & " row")
        Next
        For Each t In {"tblGSTR1_4A", "tblGSTR1_4B", "HSN"}
            Dim dt = mdlGSTR.dsGSTR1Print.Tables.Add(t) : dt.Columns.Add("value") : dt.Rows.Add(t & " value")
        Next
        Using frm As New frmGSTNew
            frm.Show()
            ' An empty tag previews nothing.
            frm.btnCRReport.Enabled = True
            Assert.Empty(ViewerOf(Sub() frm.btnCRReport.PerformClick()).Tables)
            frm.btnCRReport.Tag = "GSTR1"
            Dim seen = ViewerOf(Sub() frm.btnCRReport.PerformClick())
            ' Tables are keyed by the caption label above each grid, so the keys show which tables
            ' the GSTR1 tag previews.
            Assert.Equal({"Company", "Header", "tblGSTR1_4A", "SREPORT1 - tblGSTR1_4B", "SREPORT6 - Company", "SREPORT13 - HSN"}, seen.Tables.Keys)
            Assert.Equal({"HSN value"}, seen.Tables("SREPORT13 - HSN"))
        End Using
    End Sub

    <Fact>
    Public Sub GraphDemo2_ChartsSaleTotalsPerMonthAndPerYear()
        NewDatabase()
        Using frm As New ChartForm
            frm.Show()
            frm.dtpFrom.Value = D1 : frm.dtpTo.Value = D2
            frm.btnShow.PerformClick()
            ' Defined as a function, so each call reads the table the totals grid is bound to at
            ' that moment.
            Dim rows = Function() DirectCast(frm.dgTotals.DataSource, DataTable).Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray)).ToList()
            Assert.Equal({Format(D1, "MMM-yy") & "|1700|2500|4200", Format(D1.AddMonths(1), "MMM-yy") & "|0|1200|1200", Format(D2, "MMM-yy") & "|300|4000|4300"}, rows())
            frm.cmbBasis.Text = "Year Wise"
            frm.btnShow.PerformClick()
            ' Year wise the months add up: cash 1700 + 0 + 300 = 2000, credit 2500 + 1200 + 4000 =
            ' 7700, total 9700.
            Assert.Equal({"2026|2000|7700|9700"}, rows())
        End Using
    End Sub

    <Fact>
    Public Sub Gstr4OfflineUtility_CountsOneDebitNoteOnTheCdnrSheet()
        GstFormsTests.NewGstDatabase()
        GstFormsTests.Sql("update company set partytype=1",
            "insert into party(pcode, pname, accounttype, partytype, bstno, STATECODE, state) values(301, 'Local Supplier', 2, 0, '27EEEEE4444E1Z5', '27', 'Maharashtra')",
            "insert into product(pno1, pname, prodpack, producttype, gstProdCategory, itc) values(1, 'Widget', '8471', 'G', 1, 1)",
            "insert into Debit(creditno,creditdate,pcode,gross,amount,prodtax) values('D1',#07/12/2017#,301,118,118,18)",
            "insert into DebitDETAIL(creditno,pno1,batchno,taxtype,quantity,quantityfree,rate1,mrp,discountper,amount,taxamount,retinvno,retinvdate,productpos) values('D1',1,'B','GST18%',1,0,100,150,0,100,18,'1',#07/05/2017#,1)")
        ' The folder is emptied and recreated, so the single file matched below is the one this
        ' run wrote.
        Dim outDir As String = Application.StartupPath & "\OPERATION\GSTUPDATE"
        If Directory.Exists(outDir) Then Directory.Delete(outDir, True)
        Directory.CreateDirectory(outDir)
        Using frm As New frmGSTNew, answers As New GstFormsTests.DialogAnswers()
            frm.Show()
            mdlGSTR.GSTR4_GSTR4OfflineUtility(frm)
        End Using
        ' Reads the sheet named 5B(CDNR) of the written workbook as a table.
        Dim sheet = Microsoft.Office.Interop.Excel.ExcelStandInReader.ReadSheetAsTable(Directory.GetFiles(outDir, "GSTR_4_Excel_Utility*.xls").Single(), "5B(CDNR)")
        ' The summary row: suppliers, notes, invoices.
        Assert.Equal({"1", "1", "1"}, {0, 1, 3}.Select(Function(k) sheet.Rows(1)(k).ToString))
    End Sub
End Class
