''' <summary>
''' GST Parameters, the GST form (Show / Preview / Send), the GSTR-3B auto dialog and the GSTR-1
''' JSON, on a database with a Maharashtra (27) company and GST plans as "Auto GST Tax Creation"
''' makes them: GST18% = SGST 9 (account 101) + CGST 9 (102), IGST18% = IGST 18 (103). Modal
''' dialogs are answered by DialogAnswers.
''' </summary>
Public Class GstFormsTests

    Friend Shared ReadOnly D1 As Date = #7/1/2017#
    Friend Shared ReadOnly D2 As Date = #7/31/2017#

    ''' <summary>
    ''' Each call makes a new database in the temp folder, named by a fresh GUID. It points the
    ''' shared pmsConnectionString at that file, so every later Sql call and Param2 read in the same
    ''' test uses it.
    ''' </summary>
    Friend Shared Sub NewGstDatabase()
        Dim dbPath As String = Path.Combine(Path.GetTempPath(), "gstforms_" & Guid.NewGuid().ToString("N") & ".db")
        TestFolder.CopyOperationFiles()
        mdlCommon.pmsCreateDatabase(dbPath)
        ' This uses the Jet 4.0 OLE DB provider. The static keeps pointing at this file until the
        ' next NewGstDatabase.
        mdlCommon.pmsConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & dbPath
        ' The company is in state 27, which makes S1 in-state and S2 (state 24) inter-state.
        ' Accounts 101 to 103 are the ones the structures and plans below refer to.
        Sql("insert into company(name, bstno, STATECODE, yearfrom, yearto) values('Test Firm', '27AAAAA0000A1Z5', '27', #04/01/2017#, #03/31/2018#)",
            "insert into StateMaster(StateCode, StateName, StateShortCode) values('24', 'Gujarat', 'GJ')",
            "insert into StateMaster(StateCode, StateName, StateShortCode) values('27', 'Maharashtra', 'MH')",
            "insert into party(pcode, pname, accounttype) values(101, 'SGST9%', 20)",
            "insert into party(pcode, pname, accounttype) values(102, 'CGST9%', 20)",
            "insert into party(pcode, pname, accounttype) values(103, 'IGST18%', 20)",
            "insert into taxplanstructure(AccountNo, GSTTYPE, StructureName) values(102, 2, 'CGST')",
            "insert into taxplanstructure(AccountNo, GSTTYPE, StructureName) values(103, 1, 'IGST')",
            "insert into taxplanstructure(AccountNo, GSTTYPE, StructureName) values(101, 0, 'SGST')")
        ' Each entry gives taxname, account, percent and orderby. GST18% gets two rows, 9% to 101
        ' then 9% to 102, and IGST18% gets one row of 18% to 103. The other nine values are the
        ' same for all three. These three rows are the baseline later tests count.
        For Each p In {"'GST18%',101,9,1", "'GST18%',102,9,2", "'IGST18%',103,18,1"}
            Sql("insert into taxplan(taxname, account, percent, orderby, applicablefor, taxsur, afterbefore, TaxOnRate, TaxOnFree, CalculateOn, LessPerOnAmt, TAXINQTY, interstatetax) values(" & p & ",1,1,1,1,0,2,0,0,0)")
        Next
    End Sub

    ''' <summary>Two July 2017 invoices: S1 to a Maharashtra dealer (GST18%), S2 to a Gujarat dealer (IGST18%).</summary>
    Friend Shared Sub AddTwoInvoices()
        ' S1 is 10 × 100 = 1000 at GST18%, with 90 SGST, 90 CGST and a gross of 1180. S2 is 20 ×
        ' 100 = 2000 at IGST18%, with 360 IGST and a gross of 2360. Both sell product 1, whose
        ' prodpack 8471 is the code the HSN sheets show.
        Sql("insert into party(pcode, pname, accounttype, bstno, STATECODE, state) values(201, 'Local Buyer', 2, '27BBBBB1111B1Z5', '27', 'Maharashtra')",
            "insert into party(pcode, pname, accounttype, bstno, STATECODE, state) values(202, 'Outside Buyer', 2, '24CCCCC2222C1Z5', '24', 'Gujarat')",
            "insert into product(pno1, pname, prodpack, producttype, gstProdCategory) values(1, 'Widget', '8471', 'G', 1)",
            "insert into sale(invno, invdate, pcode, gross) values('S1', #07/10/2017#, 201, 1180)",
            "insert into sale(invno, invdate, pcode, gross) values('S2', #07/12/2017#, 202, 2360)",
            "insert into saledetail(invno, pno1, productpos, batchno, TAXPER, quantity, rate, mrp, freequantity, discountper, discountrs, DisForNet) values('S1', 1, 1, 'B', 'GST18%', 10, 100, 0, 0, 0, 0, 0)",
            "insert into saledetail(invno, pno1, productpos, batchno, TAXPER, quantity, rate, mrp, freequantity, discountper, discountrs, DisForNet) values('S2', 1, 1, 'B', 'IGST18%', 20, 100, 0, 0, 0, 0, 0)")
    End Sub

    ''' <summary>
    ''' Runs each statement in turn through pmsFillTable against the current connection string.
    ''' Order matters, since later statements may use columns or rows that earlier ones created.
    ''' </summary>
    Friend Shared Sub Sql(ParamArray statements() As String)
        For Each s As String In statements
            mdlCommon.pmsFillTable(s, mdlCommon.pmsConnectionString)
        Next
    End Sub

    Private Shared Function Param2(name As String) As DataRow
        ' SingleOrDefault returns Nothing when no row has the key, which tests use to show nothing
        ' was stored. It throws if the key appears twice.
        Return mdlCommon.pmsFillTable("select * from parameter2 where fieldname1='" & name & "'", mdlCommon.pmsConnectionString).Rows.Cast(Of DataRow)().SingleOrDefault()
    End Function

    Private Shared Function Find(Of T As Control)(f As Control, name As String) As T
        ' Searches all nested controls. Single throws on no match or on several, so a renamed or
        ' duplicated control fails at the lookup.
        Return DirectCast(f.Controls.Find(name, True).Single(), T)
    End Function

    ' Picks the return and the test period on the GST form and lists it, as a user does.
    Private Shared Sub ListReturn(frm As asFrmGST, gstType As String)
        ' cmbGSTType picks the return, dtp1 and dtp2 the period, and Button1 lists it. The grids
        ' reflect the data as it stood at that click.
        Find(Of ComboBox)(frm, "cmbGSTType").Text = gstType
        Find(Of DateTimePicker)(frm, "dtp1").Value = D1
        Find(Of DateTimePicker)(frm, "dtp2").Value = D2
        Find(Of Button)(frm, "Button1").PerformClick()
    End Sub

    Private Shared Function AllControls(c As Control) As IEnumerable(Of Control)
        ' Works depth first: each control is followed by all of its descendants, evaluated lazily
        ' as the sequence is read.
        Return c.Controls.Cast(Of Control)().SelectMany(Function(x) {x}.Concat(AllControls(x)))
    End Function

    Private Shared Function ByText(Of T As Control)(f As Control, text As String) As T
        ' Matches exact text over the whole control tree; Single demands exactly one control with
        ' that caption.
        Return AllControls(f).OfType(Of T)().Single(Function(x) x.Text = text)
    End Function

    ''' <summary>
    ''' Answers modal dialogs while alive: message boxes with the given button texts in turn ("OK"
    ''' when none is left), the period dialog with July 2017, pickers with their defaults; a
    ''' report viewer is closed after its texts are kept in Viewed.
    ''' </summary>
    Friend Class DialogAnswers
        Implements IDisposable
        ''' <summary>
        ''' Holds the button texts given to the constructor, taken in order by message boxes only.
        ''' </summary>
        Private ReadOnly answers As New Queue(Of String)
        ''' <summary>
        ''' Records when each form was last answered. A form answered less than 400 ms ago is
        ''' skipped, which is about eight ticks at 50 ms. This stops a box that is still closing
        ''' from being clicked twice and from using up a second queued answer.
        ''' </summary>
        Private ReadOnly answered As New Dictionary(Of Form, Date)
        ''' <summary>
        ''' WithEvents lets Tick be wired with Handles. As a Windows Forms timer it ticks on the UI
        ''' thread, also while a modal dialog runs its own loop.
        ''' </summary>
        Private WithEvents tmr As New Timer With {.Interval = 50}
        ''' <summary>
        ''' Collects the label texts of every report viewer closed, in the order they were closed.
        ''' </summary>
        Public ReadOnly Viewed As New List(Of String)
        ''' <summary>
        ''' The timer starts at construction, so the object must exist before the click that opens a
        ''' dialog. That is why tests wrap the click in a Using.
        ''' </summary>
        Public Sub New(ParamArray buttonTexts() As String)
            For Each a In buttonTexts : answers.Enqueue(a) : Next
            tmr.Start()
        End Sub
        Private Sub Tick(sender As Object, e As EventArgs) Handles tmr.Tick
            ' Handles every open form, not only modal ones as ExcelTests' RunJob does, so the
            ' report viewer is caught too. ToList guards against forms closing during the loop.
            For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                If Not f.Visible OrElse (answered.ContainsKey(f) AndAlso (Now - answered(f)).TotalMilliseconds < 400) Then Continue For
                If TypeOf f Is Sk_FrmDateDialog Then
                    Dim dd = DirectCast(f, Sk_FrmDateDialog)
                    dd.dtpFrom.Value = D1 : dd.dtpTo.Value = D2
                    dd.btnOK.PerformClick()
                ElseIf TypeOf f Is JK_FrmCusparty Then
                    DirectCast(f, JK_FrmCusparty).btnOK.PerformClick()
                ElseIf TypeOf f Is pmsReportViewer Then
                    Viewed.AddRange(AllControls(f).OfType(Of Label)().Select(Function(l) l.Text))
                    f.Close()
                ElseIf f.GetType().Name.Contains("MessageBox") Then
                    ' Once the queue is empty, every further box gets OK.
                    Dim want As String = If(answers.Count > 0, answers.Dequeue(), "OK")
                    Dim b = f.Controls.OfType(Of Button)().FirstOrDefault(Function(x) x.Text.Replace("&", "") = want)
                    ' When the wanted button is absent, the box is closed instead, and the answer
                    ' is still used up.
                    If b IsNot Nothing Then b.PerformClick() Else f.Close()
                Else
                    ' Other forms, such as the form under test, are neither touched nor recorded
                    ' in answered.
                    Continue For
                End If
                answered(f) = Now
            Next
        End Sub
        ''' <summary>
        ''' Only the timer is stopped; answers left in the queue are dropped.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            tmr.Stop()
        End Sub
    End Class

    <Fact>
    Public Sub GstParameters_OpensFilled_AndSavesActivationDateLimitAndReverseCharge()
        NewGstDatabase()
        Using frm As New pmsFrmGSTParameter
            frm.Show()
            Application.DoEvents()
            Assert.Equal("2", Find(Of TextBox)(frm, "txtStateNo").Text)

            Find(Of DateTimePicker)(frm, "DateTimePicker1").Value = D1
            Find(Of CheckBox)(frm, "cbGSTActivate").Checked = True
            ' Answers Yes to the first box the save raises and OK to the second.
            Using New DialogAnswers("Yes", "OK")
                Find(Of Button)(frm, "btn1").PerformClick()
            End Using
            ' The activation date is stored as text in the FiledValue2 column, with dashes between
            ' day, month and year.
            Assert.Equal("01-07-2017", Param2("GSTACTIVE")("FiledValue2"))

            Find(Of TextBox)(frm, "txtUnRegValue").Text = "250000"
            ' With no queued answers, every box that appears gets OK.
            Using New DialogAnswers()
                Find(Of Button)(frm, "btn3").PerformClick()
            End Using
            ' Numbers go in FieldValue1; CDbl makes the assert independent of how the column
            ' stores them.
            Assert.Equal(250000.0, CDbl(Param2("GSTUNREGINVOICEVALUE")("FieldValue1")))

            Find(Of TextBox)(frm, "txtReverseChargeLimit").Text = "5000"
            Using New DialogAnswers()
                Find(Of Button)(frm, "btnSaveReverseCharge").PerformClick()
            End Using
            Assert.Equal(5000.0, CDbl(Param2("GSTREVERSEAPPLYGROSSLIMIT")("FieldValue1")))
        End Using
        ' Opened again, the form shows the saved activation.
        Using frm As New pmsFrmGSTParameter
            ' A fresh form reads the stored rows, so this checks what was saved rather than the
            ' first form's state.
            frm.Show()
            Application.DoEvents()
            Assert.True(frm.cbGSTActivate.Checked)
            Assert.Equal("01/07/2017", frm.txtGSTDate.Text)
        End Using
    End Sub

    <Fact>
    Public Sub GstParameters_BillSeriesSave_AddsOnlyTheNewSeries()
        NewGstDatabase()
        ' GL exists before the form opens; only GI is new.
        Sql("insert into BillSeries(SeriesName, PrintRecordNameWin, PrintRecordName, SeriesSize) values('GL', 'SALEGST-LOCAL', 'DF10-LOCAL', '2')")
        Using frm As New pmsFrmGSTParameter
            frm.Show()
            Application.DoEvents()
            Find(Of TextBox)(frm, "txtBillSeriesI").Text = "GI"
            ' The second click checks that a series already present, GI after the first click, is
            ' not added again. The result is one GI beside the untouched GL.
            Find(Of Button)(frm, "btn6").PerformClick()
            Find(Of Button)(frm, "btn6").PerformClick()
        End Using
        Dim rows = mdlCommon.pmsFillTable("select SeriesName from BillSeries order by SeriesName", mdlCommon.pmsConnectionString)
        Assert.Equal({"GI", "GL"}, rows.Rows.Cast(Of DataRow)().Select(Function(r) r(0).ToString()))
    End Sub

    <Fact>
    Public Sub GstParameters_CreateBillSeries_SaleInvoicesExist_OtherSeriesAreKept()
        NewGstDatabase()
        AddTwoInvoices()
        Sql("insert into BillSeries(SeriesName, billtype, seriessize, invoicetype, serialno) values('OL', 'SALE', 1, 1, 1)")
        Using frm As New pmsFrmGSTParameter
            frm.Show()
            Application.DoEvents()
            Find(Of TextBox)(frm, "txtBillSeriesLocal").Text = "GL"
            ' Yes to creating, Yes to deleting the other series; the sales then stop creation.
            Using New DialogAnswers("Yes", "Yes", "OK")
                Find(Of Button)(frm, "btnCreateBillSeries").PerformClick()
            End Using
        End Using
        Dim rows = mdlCommon.pmsFillTable("select SeriesName from BillSeries", mdlCommon.pmsConnectionString)
        ' Only OL is left: the existing sales stop GL being created, and OL stays although Yes was
        ' given to deleting the other series.
        Assert.Equal({"OL"}, rows.Rows.Cast(Of DataRow)().Select(Function(r) r(0).ToString()))
    End Sub

    <Fact>
    Public Sub GstLedgers_PickedAccountIsSavedUnderItsKey_BlankComboKeepsNothing_ReopenShowsTheSaved()
        NewGstDatabase()
        Sql("insert into party(pcode, pname, accounttype) values(301, 'GST Interest', 5)",
            "insert into party(pcode, pname, accounttype) values(303, 'GST Fee', 5)",
            "insert into party(pcode, pname, accounttype) values(304, 'GST Other', 5)")
        ' Each entry pairs a combo name with the account name picked in it; the penalty combo's
        ' pick is blank.
        Dim picks = {"cmbInterst|GST Interest", "cmbFee|GST Fee", "cmbOther|GST Other", "cmbPenalty|"}
        Using frm As New pmsFrmGSTParameter
            frm.Show()
            Application.DoEvents()
            ' Only the first three are picked; cmbPenalty stays empty.
            For Each p In picks.Take(3)
                Dim combo = Find(Of ComboBox)(frm, p.Split("|"c)(0))
                ' FindStringExact gives the item index of the account name, and setting
                ' SelectedIndex picks it as a user would.
                combo.SelectedIndex = combo.FindStringExact(p.Split("|"c)(1))
            Next
            Using New DialogAnswers("Yes", "OK")
                Find(Of Button)(frm, "btn7").PerformClick()
            End Using
            ' The interest account is stored as its pcode, 301, not as its name.
            Assert.Equal(301.0, CDbl(Param2("GST_INTEREST_AC_LIABILITY")("FieldValue1")))
            ' For the blank combo no parameter2 row is written at all.
            Assert.Null(Param2("GST_PENALTY_AC_LIABILITY"))
        End Using
        Using frm As New pmsFrmGSTParameter
            frm.Show()
            Application.DoEvents()
            ' After reopening, every combo shows its pick again and the penalty combo is still
            ' empty, so the whole array matches.
            Assert.Equal(picks, picks.Select(Function(p) p.Split("|"c)(0) & "|" & Find(Of ComboBox)(frm, p.Split("|"c)(0)).Text))
        End Using
    End Sub

    <Fact>
    Public Sub CreditSetting_ShowsStoredFlags_AndCreatesTheMissingRow()
        NewGstDatabase()
        ' Only the registered-party flag exists, set to 1; the unregistered-party flag has no row.
        Sql("insert into parameter2(fieldname1, FieldValue1) values('GSTCREDITLESSREGPARTY', 1)")
        Using frm As New pmsFrmGSTParameter
            ' Called directly on the form without showing it.
            MRV_CreditSetting4regunregparty(frm, mdlCommon.pmsConnectionString)
            Assert.True(frm.CheckBox3.Checked)
            Assert.False(frm.CheckBox4.Checked)
            ' The absent unregistered-party row has been created with 0.
            Assert.Equal(0.0, CDbl(Param2("GSTCREDITLESSUNREGPARTY")("FieldValue1")))
            ' With the row there, ticking the box is stored.
            frm.CheckBox4.Checked = True
            Assert.Equal(1.0, CDbl(Param2("GSTCREDITLESSUNREGPARTY")("FieldValue1")))
        End Using
    End Sub

    <Fact>
    Public Sub GstForm_ShowFillsTaxPerLine_PreviewShowsIt_SendWritesTheReturnFile()
        NewGstDatabase()
        AddTwoInvoices()
        ' S1 gets a second line; S3 is a two-line B2C sale above 2.5 lakh to Gujarat, S4 a two-line
        ' local B2C sale, the list's last row; credit note 7 takes back part of S1.
        Sql("insert into party(pcode, pname, accounttype, STATECODE, state) values(203, 'Retail Customer', 2, '24', 'Gujarat')",
            "insert into party(pcode, pname, accounttype, STATECODE, state) values(204, 'Walk-in Customer', 2, '27', 'Maharashtra')",
            "insert into sale(invno, invdate, pcode, gross) values('S3', #07/03/2017#, 203, 295000)",
            "insert into sale(invno, invdate, pcode, gross) values('S4', #07/04/2017#, 204, 118)",
            "insert into credit(creditno, creditdate, pcode) values('7', #07/20/2017#, 201)",
            "insert into creditdetail(creditno, retinvno, RetInvDate, taxtype, quantity, quantityfree, rate1, rate2, mrp, discountper, productpos) values('7', 'S1', #07/10/2017#, 'GST18%', 1, 0, 100, 100, 0, 0, 1)")
        ' Each entry gives invno, productpos, TAXPER and quantity, at rate 100. S1's second line
        ' is 5 × 100 = 500. S3's two lines are 1250 × 100 = 125000 each, 250000 in all, and adding
        ' 18% gives its gross of 295000. S4's lines are 1 × 100 each.
        For Each l In {"'S1', 2, 'GST18%', 5", "'S3', 1, 'IGST18%', 1250", "'S3', 2, 'IGST18%', 1250", "'S4', 1, 'GST18%', 1", "'S4', 2, 'GST18%', 1"}
            Sql("insert into saledetail(invno, productpos, TAXPER, quantity, pno1, batchno, rate, mrp, freequantity, discountper, discountrs, DisForNet) values(" & l & ", 1, 'B', 100, 0, 0, 0, 0, 0)")
        Next
        Using frm As New asFrmGST
            frm.Show()
            Application.DoEvents()
            ListReturn(frm, "GSTR-1")
            ' IsNewRow drops the grid's empty entry row.
            Dim rows = Find(Of DataGridView)(frm, "Dg").Rows.Cast(Of DataGridViewRow)().Where(Function(r) Not r.IsNewRow).ToList()
            Dim local = rows.Single(Function(r) r.Cells("INV NO").Value.ToString = "S1")
            ' These are S1's first-line figures: 9% of 10 × 100 = 1000 gives 90.00 each for SGST
            ' and CGST. The IGST cell stays empty for the in-state sale.
            Assert.Equal({"1000", "9", "90.00", "9", "90.00", ""}, {"SGST ON AMT", "SGST TAX PER", "SGST TAX AMT", "CGST TAX PER", "CGST TAX AMT", "IGST TAX AMT"}.Select(Function(c) local.Cells(c).Value.ToString))
            Dim outside = rows.Single(Function(r) r.Cells("INV NO").Value.ToString = "S2")
            ' S2 pays 18% of 2000 = 360.00 IGST and nothing on the SGST side.
            Assert.Equal({"18", "360.00", ""}, {"IGST TAX PER", "IGST TAX AMT", "SGST TAX AMT"}.Select(Function(c) outside.Cells(c).Value.ToString))

            ' The preview opens a report viewer. DialogAnswers closes it and keeps its label
            ' texts, among which the report file name must appear.
            Using viewer As New DialogAnswers()
                Find(Of Button)(frm, "btnPreview").PerformClick()
                Assert.Contains("Gstr1.rpt", viewer.Viewed)
            End Using

            ' Any earlier gstr1.txt is removed, so the parse below can only read this run's
            ' output.
            Dim file As String = Application.StartupPath & "\gstr1.txt"
            If IO.File.Exists(file) Then IO.File.Delete(file)
            Using New DialogAnswers()
                Find(Of Button)(frm, "btnSend").PerformClick()
            End Using
            ' In the b2b list below, each party's GSTIN is ctin and its invoices sit under inv. S1
            ' reports both its lines as 2 items and S2 reports 1.
            Dim json = Newtonsoft.Json.Linq.JObject.Parse(IO.File.ReadAllText(file))
            ' fp is the period's month in two digits followed by its year in four.
            Assert.Equal("072017", json("fp").ToString)
            ' b2b: each B2B invoice once, with its own lines, dated dd-MM-yyyy.
            Assert.Equal({"27BBBBB1111B1Z5 S1 10-07-2017 2", "24CCCCC2222C1Z5 S2 12-07-2017 1"},
                         json("b2b").SelectMany(Function(p) p("inv").Select(Function(i) p("ctin").ToString & " " & i("inum").ToString & " " & i("idt").ToString & " " & i("itms").Count)))
            Dim b2cl = json("b2cl").SelectMany(Function(s) s("inv")).Select(Function(i) i("inum").ToString & " " & i("itms").Count).ToList()
            Assert.Contains("S3 2", b2cl)
            Assert.Contains("S4 2", b2cl)
            ' An invoice with an empty inum would render with a leading space, so this catches a
            ' b2cl entry that lost its number.
            Assert.DoesNotContain(b2cl, Function(i) i.StartsWith(" "))
            ' Credit note 7 is listed under party 201's GSTIN as B2B and points at S1.
            Assert.Equal({"27BBBBB1111B1Z5 B2B 7 S1"}, json("cdn").SelectMany(Function(p) p("cdn").Select(Function(n) p("cgstin").ToString & " " & p("typ").ToString & " " & n("nt_num").ToString & " " & n("inum").ToString)))
        End Using
    End Sub

    <Fact>
    Public Sub GstForm_Gstr2_ShowsItcPerLine_SendWritesTheReturnFile_CdnOnlyWithDebitNotes()
        NewGstDatabase()
        AddTwoInvoices()
        ' P0, bought in June, gives an IGST opening ITC of 180. P2, two lines from P1's supplier, is
        ' the list's last row.
        Sql("insert into taxplan(taxname, account, percent, orderby, applicablefor, taxsur, afterbefore, TaxOnRate, TaxOnFree, CalculateOn) values('PIGST18%',103,18,1,2,1,1,1,0,2)",
            "insert into purchase(sno, invno, invdate, sdate, pcode, gross, autoinc) values('P1','T-1',#07/05/2017#,#07/05/2017#,202,1180,1)",
            "insert into purchasedetail(sno, pno1, batchno, taxper, qtybilled, qtyfree, purchaserate, mrp, discountper, productpos) values('P1',1,'B','PIGST18%',10,0,100,0,0,1)",
            "insert into purchase(sno, invno, invdate, sdate, pcode, gross, autoinc) values('P0','T-0',#06/20/2017#,#06/20/2017#,202,1180,0)",
            "insert into purchasedetail(sno, pno1, batchno, taxper, qtybilled, qtyfree, purchaserate, mrp, discountper, productpos) values('P0',1,'B','PIGST18%',10,0,100,0,0,1)",
            "insert into purchase(sno, invno, invdate, sdate, pcode, gross, autoinc) values('P2','T-2',#07/15/2017#,#07/15/2017#,202,2360,2)",
            "insert into purchasedetail(sno, pno1, batchno, taxper, qtybilled, qtyfree, purchaserate, mrp, discountper, productpos) values('P2',1,'B','PIGST18%',10,0,100,0,0,1)",
            "insert into purchasedetail(sno, pno1, batchno, taxper, qtybilled, qtyfree, purchaserate, mrp, discountper, productpos) values('P2',1,'B','PIGST18%',10,0,100,0,0,2)")
        ' Returns the six ITC fields in a fixed order, the three tx_ values then the three tc_
        ' values, each in i, c, s order.
        Dim itc = Function(t As Newtonsoft.Json.Linq.JToken) {"tx_i", "tx_c", "tx_s", "tc_i", "tc_c", "tc_s"}.Select(Function(k) CDbl(t(k)))
        ' The purchases use PIGST18%, an 18% plan on account 103. P0 lies before the period and
        ' only feeds the opening ITC; autoinc orders P0, P1, P2.
        Using frm As New asFrmGST
            frm.Show()
            Application.DoEvents()
            ListReturn(frm, "GSTR-2")
            ' The first row is P1: 18% of 10 × 100 = 1000 gives 180.00, and all of it is shown as
            ' available ITC.
            Dim p1 = Find(Of DataGridView)(frm, "Dg").Rows.Cast(Of DataGridViewRow)().First()
            Assert.Equal({"1000.00", "18", "180.00", "180.00", "180.00"}, {"IGST ON AMT", "IGST RATE", "IGST TAX AMT", "IGST ITC (Total Tax Available)", "IGST (Total ITC available This Month)"}.Select(Function(c) p1.Cells(c).Value.ToString))

            Dim file As String = Application.StartupPath & "\gstr2.txt"
            If IO.File.Exists(file) Then IO.File.Delete(file)
            Using New DialogAnswers()
                Find(Of Button)(frm, "btnSend").PerformClick()
            End Using
            Dim json = Newtonsoft.Json.Linq.JObject.Parse(IO.File.ReadAllText(file))
            ' There is one supplier entry. P1 has one line, P2 has two, and P0 is outside the
            ' period.
            Assert.Equal({"P1 1", "P2 2"}, json("b2b").Single()("inv").Select(Function(i) i("num").ToString & " " & i("itms").Count))
            Dim inv = json("b2b")(0)("inv")(0)
            Assert.Equal({"24CCCCC2222C1Z5", "P1"}, {json("b2b")(0)("ctin").ToString, inv("num").ToString})
            ' P1's single item carries 180 in tx_i and tc_i and zero everywhere else.
            Assert.Equal({180.0, 0, 0, 180, 0, 0}, itc(inv("itms").Single()("itc")))
            ' Without debit notes the file has no cdn key, and the JObject indexer returns Nothing
            ' for an absent key.
            Assert.Null(json("cdn"))

            ' Debit note 9 returns one piece of P1: the return gets its cdn, ITC this month 18. P2 loses
            ' its second line, so the list ends in two one-line purchases from one supplier: one entry.
            Sql("delete from purchasedetail where sno='P2' and productpos=2",
                "insert into debit(creditno, creditdate, pcode) values('9', #07/25/2017#, 202)",
                "insert into debitdetail(creditno, retinvno, retinvdate, taxtype, quantity, quantityfree, rate1, rate2, mrp, discountper, productpos, status, amount, taxamount) values('9','T-1',#07/05/2017#,'PIGST18%',1,0,100,100,0,0,1,'R',118,18)")
            ' The grid is listed again so the send uses the changed data.
            Find(Of Button)(frm, "Button1").PerformClick()
            Using New DialogAnswers()
                Find(Of Button)(frm, "btnSend").PerformClick()
            End Using
            json = Newtonsoft.Json.Linq.JObject.Parse(IO.File.ReadAllText(file))
            ' There is still one entry for the one supplier, holding both purchases.
            Assert.Equal({"P1", "P2"}, json("b2b").Single()("inv").Select(Function(i) i("num").ToString))
            Dim note = json("cdn").Single()("cdn_data").Single()("cdn").Single()
            Assert.Equal({"9", "T-1"}, {note("nt_num").ToString, note("i_num").ToString})
            ' tc_i is 18, the 18% on the single piece of 100 returned, while tx_i stays 180.
            Assert.Equal({180.0, 0, 0, 18, 0, 0}, itc(note("itc")))
        End Using
    End Sub

    <Fact>
    Public Sub GstForm_Gstr2_StructureWithTwoGstTypes_OpeningItcStaysWithItsStructure()
        NewGstDatabase()
        AddTwoInvoices()
        ' IGST also names account 104 with gsttype 3, so the opening table has four rows for three
        ' structures. P0, bought in June, gives IGST an opening ITC of 180.
        Sql("insert into party(pcode, pname, accounttype) values(104, 'IGST Other', 20)",
            "insert into taxplanstructure(AccountNo, GSTTYPE, StructureName) values(104, 3, 'IGST')",
            "insert into taxplan(taxname, account, percent, orderby, applicablefor, taxsur, afterbefore, TaxOnRate, TaxOnFree, CalculateOn) values('PIGST18%',103,18,1,2,1,1,1,0,2)",
            "insert into purchase(sno, invno, invdate, sdate, pcode, gross, autoinc) values('P0','T-0',#06/20/2017#,#06/20/2017#,202,1180,0)",
            "insert into purchasedetail(sno, pno1, batchno, taxper, qtybilled, qtyfree, purchaserate, mrp, discountper, productpos) values('P0',1,'B','PIGST18%',10,0,100,0,0,1)",
            "insert into purchase(sno, invno, invdate, sdate, pcode, gross, autoinc) values('P1','T-1',#07/05/2017#,#07/05/2017#,202,1180,1)",
            "insert into purchasedetail(sno, pno1, batchno, taxper, qtybilled, qtyfree, purchaserate, mrp, discountper, productpos) values('P1',1,'B','PIGST18%',10,0,100,0,0,1)")
        Using frm As New asFrmGST
            frm.Show()
            Application.DoEvents()
            ListReturn(frm, "GSTR-2")
            ' Despite the extra structure row for IGST, the opening 180 stays with IGST. That is
            ' 18% of P0's 10 × 100 = 1000, and CGST and SGST show 0.00.
            Dim p1 = Find(Of DataGridView)(frm, "Dg").Rows.Cast(Of DataGridViewRow)().First()
            Assert.Equal({"180.00", "0.00", "0.00"}, {"IGST ITC (Total Tax Available)", "CGST ITC (Total Tax Available)", "SGST ITC (Total Tax Available)"}.Select(Function(c) p1.Cells(c).Value.ToString))
        End Using
    End Sub

    <Fact>
    Public Sub GstForm_NoSaleYet_OpensWithAGrossOfZero()
        NewGstDatabase()
        Using frm As New asFrmGST
            frm.Show()
            Application.DoEvents()
            ' With no sales, the gross still shows two decimals: 0.00.
            Assert.Equal("0.00", Find(Of TextBox)(frm, "txtGross").Text)
        End Using
    End Sub

    <Fact>
    Public Sub GstForm_PreviousYear_ShowsTheGrossOfTheFileCompanylistNames()
        ' The previous year's file, next to the current one, has a sale of 8000.
        NewGstDatabase()
        ' The database path is the text after the last = in the connection string.
        Dim dbPath = mdlCommon.pmsConnectionString.Split("="c).Last()
        Dim lastYear = "gstforms_last_" & Guid.NewGuid().ToString("N")
        ' The previous-year file is created beside the current one, with a .mdb extension.
        Dim lastYearPath = Path.Combine(Path.GetDirectoryName(dbPath), lastYear & ".mdb")
        mdlCommon.pmsCreateDatabase(lastYearPath)
        ' The sale of 8000 goes into that file by swapping its path into the connection string;
        ' the current database gets nothing.
        mdlCommon.pmsFillTable("insert into sale(invno, invdate, pcode, gross) values('L1', #01/10/2017#, 201, 8000)", mdlCommon.pmsConnectionString.Replace(dbPath, lastYearPath))
        ' companylist names the file only by its base name, without folder or extension. The
        ' assert below shows the form finds it from that.
        Sql("insert into companylist(companyno, datafile) values('1', '" & lastYear & "')")
        Using frm As New asFrmGST
            frm.Show()
            Application.DoEvents()
            ' Choosing the previous-year option shows that file's gross, 8000.00.
            Find(Of RadioButton)(frm, "rbPY").PerformClick()
            Assert.Equal("8000.00", Find(Of TextBox)(frm, "txtGross").Text)
        End Using
    End Sub

    <Fact>
    Public Sub GstForm_Send_UnregisteredRowsBetweenRegisteredParties_EachInvoiceAndNoteStaysWithItsParty()
        NewGstDatabase()
        ' Listed by party name: Chennai (B2B) K-105 and K-101 with two lines each, Kochi (B2C) K-102,
        ' Mangalore (B2B) K-104, Walk-in (B2C) K-103; credit notes 7 (Chennai), 8 (Kochi), 9
        ' (Mangalore); debit notes 2 and 4, both Madurai Mills', are the note list's last two rows.
        Sql("insert into party(pcode, pname, accounttype, bstno, STATECODE) values(301, 'Chennai Wholesale', 2, '33TTTTT5678T1Z9', '33')",
            "insert into party(pcode, pname, accounttype, STATECODE) values(302, 'Kochi Retail Buyer', 2, '32')",
            "insert into party(pcode, pname, accounttype, bstno, STATECODE) values(303, 'Mangalore Dealers', 2, '29GGGGG1111G1Z5', '29')",
            "insert into party(pcode, pname, accounttype, STATECODE) values(304, 'Walk-in Customer', 2, '27')",
            "insert into party(pcode, pname, accounttype, bstno, STATECODE) values(305, 'Madurai Mills', 2, '33DDDDD8765D1Z2', '33')",
            "insert into product(pno1, pname, prodpack, producttype, gstProdCategory) values(1, 'Widget', '8471', 'G', 1)",
            "insert into taxplan(taxname, account, percent, orderby, applicablefor, taxsur, afterbefore, TaxOnRate, TaxOnFree, CalculateOn) values('PIGST18%',103,18,1,2,1,1,1,0,2)")
        ' Each entry gives invno, date and pcode, and every sale has a gross of 1180. K-105 and
        ' K-101 both belong to party 301 and are not adjacent by date.
        For Each s In {"'K-105', #07/15/2017#, 301", "'K-101', #07/03/2017#, 301", "'K-102', #07/04/2017#, 302", "'K-104', #07/06/2017#, 303", "'K-103', #07/05/2017#, 304"}
            Sql("insert into sale(invno, invdate, pcode, gross) values(" & s & ", 1180)")
        Next
        ' Each entry gives invno and productpos, and every line is 5 × 100 at IGST18%. K-105 and
        ' K-101 get two lines each.
        For Each l In {"'K-105', 1", "'K-105', 2", "'K-101', 1", "'K-101', 2", "'K-102', 1", "'K-104', 1", "'K-103', 1"}
            Sql("insert into saledetail(invno, productpos, TAXPER, quantity, pno1, batchno, rate, mrp, freequantity, discountper, discountrs, DisForNet) values(" & l & ", 'IGST18%', 5, 1, 'B', 100, 0, 0, 0, 0, 0)")
        Next
        ' Each entry gives note, party and invoice, so every credit note is against an invoice of
        ' its own party.
        For Each c In {"'7', 301, 'K-101'", "'8', 302, 'K-102'", "'9', 303, 'K-104'"}
            Dim v = c.Split(","c)
            Sql("insert into credit(creditno, creditdate, pcode) values(" & v(0) & ", #07/20/2017#, " & v(1) & ")",
                "insert into creditdetail(creditno, retinvno, RetInvDate, taxtype, quantity, quantityfree, rate1, rate2, mrp, discountper, productpos) values(" & v(0) & ", " & v(2) & ", #07/03/2017#, 'IGST18%', 1, 0, 100, 100, 0, 0, 1)")
        Next
        ' Both debit notes go to supplier 305 against MM-900.
        For Each d In {"'2'", "'4'"}
            Sql("insert into debit(creditno, creditdate, pcode) values(" & d & ", #07/25/2017#, 305)",
                "insert into debitdetail(creditno, retinvno, retinvdate, taxtype, quantity, quantityfree, rate1, rate2, mrp, discountper, productpos, status, amount, taxamount) values(" & d & ",'MM-900',#07/05/2017#,'PIGST18%',1,0,100,100,0,0,1,'R',118,18)")
        Next
        Using frm As New asFrmGST
            frm.Show()
            Application.DoEvents()
            ' The period is set once; send only changes the return type, lists again and sends.
            Find(Of DateTimePicker)(frm, "dtp1").Value = D1
            Find(Of DateTimePicker)(frm, "dtp2").Value = D2
            Dim send = Function(type As String, file As String)
                           Find(Of ComboBox)(frm, "cmbGSTType").Text = type
                           Find(Of Button)(frm, "Button1").PerformClick()
                           Using New DialogAnswers()
                               Find(Of Button)(frm, "btnSend").PerformClick()
                           End Using
                           ' Reads the file the send wrote in the program folder.
                           Return Newtonsoft.Json.Linq.JObject.Parse(IO.File.ReadAllText(Application.StartupPath & "\" & file))
                       End Function
            Dim json = send("GSTR-1", "gstr1.txt")
            ' b2b: K-101 is closed before Kochi's B2C row and stays with K-105 under Chennai, once.
            Assert.Equal({"33TTTTT5678T1Z9: K-105 2, K-101 2", "29GGGGG1111G1Z5: K-104 1"},
                         json("b2b").Select(Function(p) p("ctin").ToString & ": " & String.Join(", ", p("inv").Select(Function(i) i("inum").ToString & " " & i("itms").Count))))
            ' The list is sorted because the order of b2cl entries is not asserted. In the cdn
            ' check below, B2C entries have an empty cgstin, so their string starts with a space
            ' and carries cname instead.
            Assert.Equal({"K-102", "K-103"}, json("b2cl").SelectMany(Function(x) x("inv")).Select(Function(i) i("inum").ToString).OrderBy(Function(i) i))
            ' cdn: note 7 closes before Kochi's note, so each note is under its own party.
            Assert.Equal({"33TTTTT5678T1Z9 B2B : K-101", " B2C Kochi Retail Buyer: K-102", "29GGGGG1111G1Z5 B2B : K-104"},
                         json("cdn").Select(Function(p) p("cgstin").ToString & " " & p("typ").ToString & " " & p("cname").ToString & ": " & String.Join(", ", p("cdn").Select(Function(n) n("inum").ToString))))

            ' The GSTR-2 send puts debit notes 2 and 4 in a single supplier entry, in note order.
            json = send("GSTR-2", "gstr2.txt")
            ' The last two debit notes share a supplier: one entry.
            Assert.Equal({"33DDDDD8765D1Z2: 2, 4"}, json("cdn").Single()("cdn_data").Select(Function(p) p("cgstin").ToString & ": " & String.Join(", ", p("cdn").Select(Function(n) n("nt_num").ToString))))
        End Using
    End Sub

    <Fact>
    Public Sub Gstr3bAutoDialog_OptionsFollowTheBoxes_AndReachTheWorkbook()
        NewGstDatabase()
        Using dlg As New pmsFrmGSTR3BAutoGenerate
            dlg.Show()
            Application.DoEvents()
            ' The first two date pickers in control-tree order are taken as from and to.
            Dim pickers = AllControls(dlg).OfType(Of DateTimePicker)().ToList()
            pickers(0).Value = D1 : pickers(1).Value = D2
            Dim all = ByText(Of CheckBox)(dlg, "Select All")
            ' Ticking Select All ticks every option. Unticking one option then clears Select All
            ' while the rest stay ticked.
            all.Checked = True
            ByText(Of CheckBox)(dlg, "Registered Party Report (Include Credit)").Checked = False
            Assert.False(all.Checked)
            Assert.True(ByText(Of CheckBox)(dlg, "UnRegistered Party Report (Include Credit)").Checked)

            Dim generate = ByText(Of Button)(dlg, "Generate")
            ' Generate stays disabled until the confirmation box is ticked.
            Assert.False(generate.Enabled)
            ByText(Of CheckBox)(dlg, "Yes, everything OK. Generate GST-3B Excel report.").Checked = True
            ByText(Of RadioButton)(dlg, "By Invdate").Checked = True
            generate.PerformClick()
            ' Generate closes the dialog with OK, and Options carries the period and the three
            ' choices made.
            Assert.Equal(DialogResult.OK, dlg.DialogResult)
            Assert.Equal({D1, D2}, {dlg.Options.FromDate, dlg.Options.ToDate})
            Assert.Equal({False, True, True}, {dlg.Options.RegisteredPartyIncludeCredit, dlg.Options.UnregisteredPartyIncludeCredit, dlg.Options.UseInvoiceDate})

            ' One second is taken off as a margin, so a file written right after this point is not
            ' missed through timestamp rounding.
            Dim started As Date = Now.AddSeconds(-1)
            Using job As New frmGSTNew, answers As New DialogAnswers()
                job.Show()
                ' The job runs on the dialog's Options while DialogAnswers answers any box with
                ' OK.
                mdlGSTR.GSTR3_GSTR3BExcelUtility_Auto(job, dlg.Options)
            End Using
            ' The workbook counts only if it was written since the start.
            Assert.Contains(Directory.GetFiles(Application.StartupPath & "\OPERATION\GSTUPDATE", "GSTR3B_EXCEL_SHEET_31Jul17*.xlsm"), Function(f) IO.File.GetLastWriteTime(f) >= started)
        End Using
    End Sub

    <Fact>
    Public Sub Gstr1AutoRunWithJson_WritesTheWorkbooksB2BInvoices()
        NewGstDatabase()
        AddTwoInvoices()
        ' What the program's tax account preparation leaves: one column per tax account and pattern.
        For Each c In {"101_SGST9%", "101_ON_AMT_SGST9%", "102_CGST9%", "102_ON_AMT_CGST9%", "103_IGST18%", "103_ON_AMT_IGST18%"}
            ' Adds each column as REAL before the inserts below name them.
            Sql("alter table Sale_TaxAc add column [" & c & "] REAL")
        Next
        ' S1 stores 90 SGST and 90 CGST on 1000, and S2 stores 360 IGST on 2000, the same figures
        ' the sales lines give.
        Sql("insert into Sale_TaxAc(invno, PNO1, BATCHNO, prodpos, [101_SGST9%], [101_ON_AMT_SGST9%], [102_CGST9%], [102_ON_AMT_CGST9%]) values('S1', 1, 'B', 1, 90, 1000, 90, 1000)",
            "insert into Sale_TaxAc(invno, PNO1, BATCHNO, prodpos, [103_IGST18%], [103_ON_AMT_IGST18%]) values('S2', 1, 'B', 1, 360, 2000)")
        Dim started As Date = Now.AddSeconds(-1)
        Using job As New frmGSTNew, answers As New DialogAnswers()
            job.Show()
            mdlGSTR.GSTR1_GenerateExcelForOfflineUtilityV22_Auto(job, New GSTR1AutoGenerateOptions With {.FromDate = D1, .ToDate = D2})
        End Using
        Dim outDir As String = Application.StartupPath & "\OPERATION\GSTUPDATE"
        ' Returns the latest file matching the pattern written since the start; Last throws if
        ' there is none.
        Dim newest = Function(pattern As String) Directory.GetFiles(outDir, pattern).Where(Function(f) IO.File.GetLastWriteTime(f) >= started).OrderBy(Function(f) IO.File.GetLastWriteTime(f)).Last()

        ' The b2b sheet: three heading rows, then one row per invoice and rate.
        Dim sheet = mdlCommon.pmsFillTable("select * from [b2b,sez,de$]", "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & newest("Multi_Section_Sheet31Jul17*.xlsx") & ";Extended Properties=Excel 12.0")
        ' The ACE OLE DB provider reads the b2b,sez,de worksheet, which the $ suffix names. Past
        ' three heading rows, cell 2 is the invoice number and cell 11 its taxable value. Val
        ' turns the text into a number, so 1000 prints plainly.
        Dim inSheet = sheet.Rows.Cast(Of DataRow)().Skip(3).Select(Function(r) r(2).ToString & "=" & Val(r(11).ToString)).ToList()
        Assert.Equal({"S1=1000", "S2=2000"}, inSheet)

        ' The upload file's name carries the company GSTIN from NewGstDatabase; newest picks this
        ' run's copy.
        Dim json = Newtonsoft.Json.Linq.JObject.Parse(IO.File.ReadAllText(newest("returns_*_R1_27AAAAA0000A1Z5_portal_upload.json")))
        Assert.Equal("072017", json("fp").ToString)
        ' Sums each invoice's txval across its items and formats it like the sheet entries. The
        ' two lists must then agree entry for entry: S1=1000, S2=2000.
        Dim inJson = json("b2b").SelectMany(Function(p) p("inv")).Select(Function(i) i("inum").ToString & "=" & i("itms").Sum(Function(t) CDbl(t("itm_det")("txval")))).ToList()
        Assert.Equal(inSheet, inJson)
        Dim s1 = json("b2b").SelectMany(Function(p) p("inv")).Single(Function(i) i("inum").ToString = "S1")("itms")(0)("itm_det")
        ' 9% of 1000 is 90 for each of CGST and SGST.
        Assert.Equal({90.0, 90.0}, {CDbl(s1("camt")), CDbl(s1("samt"))})
    End Sub

    ' GST Parameters: the state update and the tax plan repair.
    <Fact>
    Public Sub GstParameters_UpdateWritesTheChosenStateNameAndCodeToPartiesAndSuppliers()
        NewGstDatabase()
        ' The company moves to state 24. Party 401 is a plain party and 402 a supplier.
        Sql("update company set STATECODE='24'",
            "insert into party(pcode, pname, accounttype) values(401, 'Buyer', 1)",
            "insert into party(pcode, pname, accounttype, Supplier) values(402, 'Seller', 2, True)")
        Using frm As New pmsFrmGSTParameter
            frm.Show()
            Application.DoEvents()
            ' The company's state, the list's first: its code in the list, its name in the label.
            Assert.Equal({"24", "Gujarat"}, {frm.cmbStateCode.Text, frm.lblStateName.Text})
            ' The party update writes the selected state, 24 with its name, to parties.
            frm.cbPartyState.Checked = True
            Using New DialogAnswers("Yes", "OK")
                frm.btnUpdateParty.PerformClick()
            End Using
            ' Switching to 27 before the supplier update shows that each button writes the state
            ' selected at its own click.
            frm.cmbStateCode.SelectedIndex = frm.cmbStateCode.FindStringExact("27")
            frm.cbSupplierState.Checked = True
            Using New DialogAnswers("Yes", "OK")
                frm.btnUpdateSupplier.PerformClick()
            End Using
        End Using
        Dim states = mdlCommon.pmsFillTable("select state, statecode from party where pcode in (401, 402) order by pcode", mdlCommon.pmsConnectionString)
        ' 401 keeps Gujarat|24 and 402 gets Maharashtra|27. So the supplier update left the party
        ' alone, and each code came with its StateMaster name.
        Assert.Equal({"Gujarat|24", "Maharashtra|27"}, states.Rows.Cast(Of DataRow)().Select(Function(r) r(0) & "|" & r(1)))
    End Sub

    <Fact>
    Public Sub GstParameters_StateGrid_PartyWithoutStateOrCodeTakesTheChosenState()
        NewGstDatabase()
        Sql("insert into party(pcode, pname, accounttype) values(401, 'Buyer', 1)")
        Using frm As New pmsFrmGSTParameter
            frm.Show()
            Application.DoEvents()
            ' The state grid sits on TabPage3, and the fill button lists the parties into it.
            frm.TabControl1.SelectedTab = frm.TabPage3
            frm.btnTab3FillState.PerformClick()
            ' The grid's one row, the buyer with no state and no code, is given Maharashtra.
            frm.dgStateMaster.Rows(0).Cells(3).Value = "27" : frm.dgStateMaster.Rows(0).Cells(4).Value = "27"
            Using New DialogAnswers("OK")
                frm.btnOIUpdateStates.PerformClick()
            End Using
        End Using
        ' The buyer's statecode is now 27.
        Assert.Equal("27", mdlCommon.pmsFillTable("select statecode from party where pcode=401", mdlCommon.pmsConnectionString).Rows(0)(0))
    End Sub

    <Fact>
    Public Sub GstParameters_RepairTaxPlan_RemovesTheDuplicateAndKeepsEveryPlanWithItsValues()
        NewGstDatabase()
        ' IGST18% gets non-default values so their survival can be checked. The INSERT ... SELECT
        ' copies GST18%'s account-101 row whole, making an exact duplicate.
        Sql("update taxplan set TAXINQTY=2.5, showkot='K' where taxname='IGST18%'",
            "insert into taxplan select * from taxplan where taxname='GST18%' and account=101")
        ' Turns each plan row into its values joined by '|', ordered by taxname and account, so
        ' rows compare as strings.
        Dim plans = Function() mdlCommon.pmsFillTable("select * from taxplan order by taxname, account", mdlCommon.pmsConnectionString).Rows.Cast(Of DataRow)().Select(Function(r) String.Join("|", r.ItemArray)).ToList()
        ' Distinct drops the duplicate: four rows become three distinct ones.
        Dim before = plans().Distinct().ToList()
        Using frm As New pmsFrmGSTParameter
            frm.Show()
            Application.DoEvents()
            Using New DialogAnswers("Yes", "OK")
                ' OnLinkClicked is protected on LinkLabel, so it is invoked by reflection with the
                ' first link. It raises LinkClicked as a user's click does.
                GetType(LinkLabel).GetMethod("OnLinkClicked", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(frm.btnRepairTaxPlan, {New LinkLabelLinkClickedEventArgs(frm.btnRepairTaxPlan.Links(0))})
            End Using
        End Using
        Assert.Equal(3, before.Count)
        ' After the repair the table holds exactly the three distinct rows, including 2.5 and K.
        Assert.Equal(before, plans())
    End Sub

    <Fact>
    Public Sub GstForm_StructuresEnteredSgstCgstIgst_ShowListsNotesToo_AndButtonsComeBack()
        NewGstDatabase()
        AddTwoInvoices()
        ' The structures are re-entered in SGST, CGST, IGST order. Credit note C1 against S1,
        ' purchase P1 and debit note D1 against T-1 fill both lists.
        Sql("delete from taxplanstructure",
            "insert into taxplanstructure(AccountNo, GSTTYPE, StructureName) values(101, 0, 'SGST')",
            "insert into taxplanstructure(AccountNo, GSTTYPE, StructureName) values(102, 2, 'CGST')",
            "insert into taxplanstructure(AccountNo, GSTTYPE, StructureName) values(103, 1, 'IGST')",
            "insert into credit(creditno, creditdate, pcode) values('C1', #07/20/2017#, 201)",
            "insert into creditdetail(creditno, retinvno, RetInvDate, pno1, taxtype, quantity, quantityfree, rate1, rate2, mrp, discountper, taxamount) values('C1', 'S1', #07/10/2017#, 1, 'GST18%', 1, 0, 100, 0, 0, 0, 18)",
            "insert into taxplan(taxname, account, percent, orderby, applicablefor, taxsur, afterbefore, TaxOnRate, TaxOnFree, CalculateOn) values('PIGST18%',103,18,1,2,1,1,1,0,2)",
            "insert into purchase(sno, invno, invdate, sdate, pcode, gross, autoinc) values('P1','T-1',#07/05/2017#,#07/05/2017#,202,1180,1)",
            "insert into purchasedetail(sno, pno1, batchno, taxper, qtybilled, qtyfree, purchaserate, mrp, discountper, productpos) values('P1',1,'B','PIGST18%',10,0,100,0,0,1)",
            "insert into debit(creditno, creditdate, pcode) values('D1', #07/25/2017#, 202)",
            "insert into debitdetail(creditno, retinvno, retinvdate, pno1, taxtype, quantity, quantityfree, rate1, rate2, mrp, discountper, taxamount, amount) values('D1', 'T-1', #07/05/2017#, 1, 'PIGST18%', 1, 0, 100, 0, 0, 0, 18, 100)")
        Using frm As New asFrmGST
            frm.Show()
            Application.DoEvents()
            Dim listed = New List(Of Integer)
            For Each gstr In {"GSTR-1", "GSTR-2"}
                ListReturn(frm, gstr)
                ' Listing each return leaves Send enabled.
                Assert.True(Find(Of Button)(frm, "btnSend").Enabled)
                ' Dg counts the invoices or purchases, and dg1 the notes.
                listed.Add(Find(Of DataGridView)(frm, "Dg").Rows.Cast(Of DataGridViewRow)().Count(Function(r) Not r.IsNewRow))
                listed.Add(Find(Of DataGridView)(frm, "dg1").Rows.Cast(Of DataGridViewRow)().Count(Function(r) Not r.IsNewRow))
            Next
            ' GSTR-1 lists two sales and credit note C1; GSTR-2 lists purchase P1 and debit note
            ' D1.
            Assert.Equal({2, 1, 1, 1}, listed)
        End Using
    End Sub

    <Fact>
    Public Sub AutoGstTaxCreation_SecondClickWithTheSameRates_CreatesNoSecondSet()
        NewGstDatabase()
        Dim plans = Function() CInt(mdlCommon.pmsFillTable("select count(*) from taxplan", mdlCommon.pmsConnectionString).Rows(0)(0))
        Using frm As New pmsFrmGSTParameter
            frm.Show()
            Application.DoEvents()
            ' Two rate boxes are ticked before the first creation.
            Find(Of CheckBox)(frm, "cb12").Checked = True
            Find(Of CheckBox)(frm, "cb5Free").Checked = True
            Using New DialogAnswers()
                Find(Of Button)(frm, "btn2").PerformClick()
            End Using
            Dim created = plans()
            ' The count is the three plans NewGstDatabase seeded plus twelve created by the first
            ' click.
            Assert.Equal(3 + 6 + 6, created)
            Using New DialogAnswers()
                Find(Of Button)(frm, "btn2").PerformClick()
            End Using
            ' A second click with the same boxes adds no plans.
            Assert.Equal(created, plans())
        End Using
    End Sub

End Class
