Public Class GstFormsTests

    ''' <summary>A fresh database with the company (state 27), two states and GST plans as "Auto
    ''' GST Tax Creation" makes them: GST18% (SGST 101 + CGST 102) and IGST18% (103).</summary>
    Friend Shared Function NewGstDatabase() As String
        Dim dbPath As String = Path.Combine(Path.GetTempPath(), "gstforms_" & Guid.NewGuid().ToString("N") & ".db")
        mdlCommon.pmsCreateDatabase(dbPath)
        mdlCommon.pmsConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & dbPath
        Sql("insert into company(name, bstno, STATECODE, yearfrom, yearto) values('Test Firm', '27AAAAA0000A1Z5', '27', #04/01/2017#, #03/31/2018#)",
            "insert into StateMaster(StateCode, StateName, StateShortCode) values('24', 'Gujarat', 'GJ')",
            "insert into StateMaster(StateCode, StateName, StateShortCode) values('27', 'Maharashtra', 'MH')",
            "insert into party(pcode, pname, accounttype) values(101, 'SGST9%', 20)",
            "insert into party(pcode, pname, accounttype) values(102, 'CGST9%', 20)",
            "insert into party(pcode, pname, accounttype) values(103, 'IGST18%', 20)",
            "insert into taxplanstructure(AccountNo, GSTTYPE, StructureName) values(102, 2, 'CGST')",
            "insert into taxplanstructure(AccountNo, GSTTYPE, StructureName) values(103, 1, 'IGST')",
            "insert into taxplanstructure(AccountNo, GSTTYPE, StructureName) values(101, 0, 'SGST')")
        For Each p In {"'GST18%',101,9,1", "'GST18%',102,9,2", "'IGST18%',103,18,1"}
            Sql("insert into taxplan(taxname, account, percent, orderby, applicablefor, taxsur, afterbefore, TaxOnRate, TaxOnFree, CalculateOn, interstatetax) values(" &
                p.Split(","c)(0) & "," & p.Split(","c)(1) & "," & p.Split(","c)(2) & "," & p.Split(","c)(3) & ",1,1,1,1,0,2,0)")
        Next
        Return dbPath
    End Function

    ''' <summary>Adds two July 2017 invoices: one to a Maharashtra buyer (GST18%), one to a Gujarat buyer (IGST18%).</summary>
    Friend Shared Sub AddTwoInvoices()
        Sql("insert into party(pcode, pname, accounttype, bstno, STATECODE, state) values(201, 'Local Buyer', 2, '27BBBBB1111B1Z5', '27', 'Maharashtra')",
            "insert into party(pcode, pname, accounttype, bstno, STATECODE, state) values(202, 'Outside Buyer', 2, '24CCCCC2222C1Z5', '24', 'Gujarat')",
            "insert into product(pno1, pname, prodpack, producttype, gstProdCategory) values(1, 'Widget', '8471', 'G', 1)",
            "insert into sale(invno, invdate, pcode, gross) values('S1', #07/10/2017#, 201, 1180)",
            "insert into sale(invno, invdate, pcode, gross) values('S2', #07/12/2017#, 202, 2360)",
            "insert into saledetail(invno, pno1, productpos, batchno, TAXPER, quantity, rate, mrp, freequantity, discountper, discountrs, DisForNet) values('S1', 1, 1, 'B', 'GST18%', 10, 100, 0, 0, 0, 0, 0)",
            "insert into saledetail(invno, pno1, productpos, batchno, TAXPER, quantity, rate, mrp, freequantity, discountper, discountrs, DisForNet) values('S2', 1, 1, 'B', 'IGST18%', 20, 100, 0, 0, 0, 0, 0)")
    End Sub

    Friend Shared Sub Sql(ParamArray statements() As String)
        For Each s As String In statements
            mdlCommon.pmsFillTable(s, mdlCommon.pmsConnectionString)
        Next
    End Sub

    Private Shared Function Param2(name As String) As DataRow
        Return mdlCommon.pmsFillTable("select * from parameter2 where fieldname1='" & name & "'", mdlCommon.pmsConnectionString).Rows.Cast(Of DataRow)().SingleOrDefault()
    End Function

    Private Shared Function Find(Of T As Control)(f As Control, name As String) As T
        Return DirectCast(f.Controls.Find(name, True).Single(), T)
    End Function

    ''' <summary>Answers the message boxes a click raises, in order ("Yes", "OK", ...), and records their captions.</summary>
    Friend Class MessageBoxAnswers
        Implements IDisposable
        Private ReadOnly answers As New Queue(Of String)
        Private WithEvents tmr As New Timer With {.Interval = 50}
        Public ReadOnly Captions As New List(Of String)
        Public Sub New(ParamArray answerTexts() As String)
            For Each a In answerTexts : answers.Enqueue(a) : Next
            tmr.Start()
        End Sub
        Private Sub Tick(sender As Object, e As EventArgs) Handles tmr.Tick
            For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                If f.GetType().Name.Contains("MessageBox") AndAlso f.Visible Then
                    Captions.Add(f.Text)
                    Dim want As String = If(answers.Count > 0, answers.Dequeue(), "OK")
                    Dim b = f.Controls.OfType(Of Button)().FirstOrDefault(Function(x) x.Text.Replace("&", "") = want)
                    If b IsNot Nothing Then b.PerformClick() Else f.Close()
                End If
            Next
        End Sub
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
            ' The rate whose plan exists is ticked and locked.
            Assert.False(Find(Of CheckBox)(frm, "cb18").Enabled)

            Find(Of DateTimePicker)(frm, "DateTimePicker1").Value = #7/1/2017#
            Find(Of CheckBox)(frm, "cbGSTActivate").Checked = True
            Using New MessageBoxAnswers("Yes", "OK")
                Find(Of Button)(frm, "btn1").PerformClick()
            End Using
            Assert.Equal("01/07/2017", Param2("GSTACTIVE")("FiledValue2"))

            Find(Of TextBox)(frm, "txtUnRegValue").Text = "250000"
            Using New MessageBoxAnswers("OK")
                Find(Of Button)(frm, "btn3").PerformClick()
            End Using
            Assert.Equal(250000.0, CDbl(Param2("GSTUNREGINVOICEVALUE")("FieldValue1")))

            Find(Of TextBox)(frm, "txtReverseChargeLimit").Text = "5000"
            Using New MessageBoxAnswers("OK")
                Find(Of Button)(frm, "btnSaveReverseCharge").PerformClick()
            End Using
            Assert.Equal(5000.0, CDbl(Param2("GSTREVERSEAPPLYGROSSLIMIT")("FieldValue1")))
        End Using
    End Sub

    <Fact>
    Public Sub CreditSetting_ShowsStoredFlags_AndCreatesTheMissingRow()
        NewGstDatabase()
        Sql("insert into parameter2(fieldname1, FieldValue1) values('GSTCREDITLESSREGPARTY', 1)")
        Using frm As New pmsFrmGSTParameter
            MRV_CreditSetting4regunregparty(frm, mdlCommon.pmsConnectionString)
            Assert.True(frm.CheckBox3.Checked)
            Assert.False(frm.CheckBox4.Checked)
            Assert.Equal(0.0, CDbl(Param2("GSTCREDITLESSUNREGPARTY")("FieldValue1")))
            ' Unticking now updates the stored flag.
            frm.CheckBox3.Checked = False
            Assert.Equal(0.0, CDbl(Param2("GSTCREDITLESSREGPARTY")("FieldValue1")))
        End Using
    End Sub

    <Fact>
    Public Sub GstLedgers_TypedNewAccountIsCreatedAndSaved()
        NewGstDatabase()
        Using frm As New pmsFrmGSTParameter
            frm.Show()
            Application.DoEvents()
            Find(Of ComboBox)(frm, "cmbInterst").Text = "GST Interest"
            Using New MessageBoxAnswers("Yes", "OK")
                Find(Of Button)(frm, "btn7").PerformClick()
            End Using
            Dim acc = mdlCommon.pmsFillTable("select pcode from party where pname='GST Interest' and accounttype=5", mdlCommon.pmsConnectionString)
            Assert.Equal(1, acc.Rows.Count)
            Assert.Equal(CDbl(acc.Rows(0)(0)), CDbl(Param2("GST_INTEREST_AC_LIABILITY")("FieldValue1")))
            Assert.Null(Param2("GST_PENALTY_AC_LIABILITY"))
        End Using
    End Sub

    <Fact>
    Public Sub GstForm_ShowFillsTaxPerLine_SendWritesTheReturnFile()
        NewGstDatabase()
        AddTwoInvoices()
        Using frm As New asFrmGST
            frm.Show()
            Application.DoEvents()
            Find(Of ComboBox)(frm, "cmbGSTType").Text = "GSTR-1"
            Find(Of DateTimePicker)(frm, "dtp1").Value = #7/1/2017#
            Find(Of DateTimePicker)(frm, "dtp2").Value = #7/31/2017#
            Find(Of Button)(frm, "Button1").PerformClick()
            Dim grid = Find(Of DataGridView)(frm, "Dg")
            Dim rows = grid.Rows.Cast(Of DataGridViewRow)().Where(Function(r) Not r.IsNewRow).ToList()
            Assert.Equal(2, rows.Count)
            Dim local = rows.Single(Function(r) r.Cells("INV NO").Value.ToString = "S1")
            Assert.Equal("90.00", local.Cells("SGST TAX AMT").Value.ToString)
            Assert.Equal("90.00", local.Cells("CGST TAX AMT").Value.ToString)
            Assert.Equal("", local.Cells("IGST TAX AMT").Value.ToString)
            Dim outside = rows.Single(Function(r) r.Cells("INV NO").Value.ToString = "S2")
            Assert.Equal("360.00", outside.Cells("IGST TAX AMT").Value.ToString)

            Dim file As String = Path.Combine(Application.StartupPath, "gstr1.txt")
            If IO.File.Exists(file) Then IO.File.Delete(file)
            Using New MessageBoxAnswers("OK", "OK")
                Find(Of Button)(frm, "btnSend").PerformClick()
            End Using
            Dim text As String = IO.File.ReadAllText(file)
            Assert.Contains("""fp"":""072017""", text)
            Assert.Contains("24CCCCC2222C1Z5", text)
        End Using
    End Sub

    Private Shared Function AllControls(c As Control) As IEnumerable(Of Control)
        Return c.Controls.Cast(Of Control)().SelectMany(Function(x) {x}.Concat(AllControls(x)))
    End Function

    Private Shared Function ByText(Of T As Control)(f As Control, text As String) As T
        Return AllControls(f).OfType(Of T)().Single(Function(x) x.Text = text)
    End Function

    <Fact>
    Public Sub Gstr3bAutoDialog_GeneratesOnlyAfterConfirm_WithChosenOptions()
        Using dlg As New pmsFrmGSTR3BAutoGenerate
            dlg.Show()
            Application.DoEvents()
            Dim pickers = AllControls(dlg).OfType(Of DateTimePicker)().ToList()
            pickers(0).Value = #7/1/2017# : pickers(1).Value = #7/31/2017#
            Dim all = ByText(Of CheckBox)(dlg, "Select All")
            all.Checked = True
            Assert.True(ByText(Of CheckBox)(dlg, "UnRegistered Party Report (Include Credit)").Checked)
            ByText(Of CheckBox)(dlg, "Registered Party Report (Include Credit)").Checked = False
            Assert.False(all.Checked)
            Assert.True(ByText(Of CheckBox)(dlg, "UnRegistered Party Report (Include Credit)").Checked)

            Dim generate = ByText(Of Button)(dlg, "Generate")
            Assert.False(generate.Enabled)
            ByText(Of CheckBox)(dlg, "Yes, everything OK. Generate GST-3B Excel report.").Checked = True
            ByText(Of RadioButton)(dlg, "By Invdate").Checked = True
            ByText(Of RadioButton)(dlg, "Continue anyway").Checked = True
            generate.PerformClick()
            Assert.Equal(DialogResult.OK, dlg.DialogResult)
            Assert.Equal(#7/31/2017#, dlg.Options.ToDate)
            Assert.False(dlg.Options.RegisteredPartyIncludeCredit)
            Assert.True(dlg.Options.UnregisteredPartyIncludeCredit)
            Assert.True(dlg.Options.UseInvoiceDate)
            Assert.True(dlg.Options.ContinueAnyway)
        End Using
    End Sub

End Class
