''' <summary>
''' The "Generate Excel" jobs on a July 2017 database (GstFormsTests' company, tax plans and two B2B
''' sales, plus two purchases, and the tax account rows the program keeps beside them): each job
''' fills its template copy, and the written workbook is read back.
''' </summary>
Public Class ExcelTests

    ''' <summary>
    ''' D1 and D2 are the period RunJob enters in every date dialog; the file-name stems asserted
    ''' below carry a stamp matching D2.
    ''' </summary>
    Private Shared ReadOnly D1 As Date = #7/1/2017#
    Private Shared ReadOnly D2 As Date = #7/31/2017#

    ''' <summary>
    ''' Builds on GstFormsTests' database and its two sales. It then adds what the GSTR-2 and GSTR-4
    ''' jobs read: two suppliers, one in the company's state 27 and one in state 24, one purchase
    ''' from each, and tax account rows for the two sales and the two purchases.
    ''' </summary>
    Private Shared Sub NewDatabase()
        GstFormsTests.NewGstDatabase()
        GstFormsTests.AddTwoInvoices()
        ' Purchase 1 is 10 × 100 = 1000 at GST18% from the in-state supplier. Purchase 2 is 20 ×
        ' 100 = 2000 at IGST18% from the other state. Their totals of 1180 and 2360 add 18%. The
        ' list runs in order, so the ALTERs appended below come before the inserts that name the
        ' new columns.
        Dim sql As New List(Of String) From {
            "update company set partytype=1",
            "update product set itc=1",
            "insert into party(pcode, pname, accounttype, bstno, STATECODE, state) values(301, 'Local Supplier', 2, '27EEEEE4444E1Z5', '27', 'Maharashtra')",
            "insert into party(pcode, pname, accounttype, bstno, STATECODE, state) values(302, 'Gujarat Supplier', 2, '24FFFFF5555F1Z5', '24', 'Gujarat')",
            "insert into purchase(sno,invno,invdate,sdate,pcode,gross,total,ReverseChargeBasis,actualrate,orgmrp,Excise,CstSuffered) values('1','A-11',#07/05/2017#,#07/05/2017#,301,1180,1180,0,0,0,'0','0')",
            "insert into purchase(sno,invno,invdate,sdate,pcode,gross,total,ReverseChargeBasis,actualrate,orgmrp,Excise,CstSuffered) values('2','G-7',#07/10/2017#,#07/10/2017#,302,2360,2360,0,0,0,'0','0')",
            "insert into purchasedetail(sno,pno1,batchno,taxper,qtybilled,qtyfree,qtyrepl,purchaserate,mrp,discountper,productpos) values('1',1,'B','GST18%',10,0,0,100,150,0,1)",
            "insert into purchasedetail(sno,pno1,batchno,taxper,qtybilled,qtyfree,qtyrepl,purchaserate,mrp,discountper,productpos) values('2',1,'B','IGST18%',20,0,0,100,150,0,1)"}
        ' One column per tax account and pattern, as the program's tax account preparation leaves them.
        For Each t In {"Sale_TaxAc", "pur_TaxAc"}
            ' Each account gets a tax column and an ON_AMT column. The inserts below put the tax
            ' in the first and the amount it is charged on in the second, for example 90 on 1000.
            For Each c In {"101_SGST9%", "101_ON_AMT_SGST9%", "102_CGST9%", "102_ON_AMT_CGST9%", "103_IGST18%", "103_ON_AMT_IGST18%"}
                sql.Add("alter table " & t & " add column [" & c & "] REAL")
            Next
        Next
        ' Each key is a table name, an opening parenthesis and the quoted invoice or serial
        ' number, so one Split on '(' yields both parts.
        For Each k In {"Sale_TaxAc('S1'", "Sale_TaxAc('S2'", "pur_TaxAc('1'", "pur_TaxAc('2'"}
            ' Keys ending in 1' ('S1', '1') are the in-state documents and get SGST and CGST
            ' columns; 'S2' and '2' get IGST.
            Dim local As Boolean = k.EndsWith("1'")
            ' In-state rows store 9% of 1000 = 90 for each of SGST and CGST. The others store 18%
            ' of 2000 = 360. These match the sale and purchase lines.
            sql.Add("insert into " & k.Split("("c)(0) & "(invno, PNO1, BATCHNO, prodpos, " &
                    If(local, "[101_SGST9%], [101_ON_AMT_SGST9%], [102_CGST9%], [102_ON_AMT_CGST9%]) values(", "[103_IGST18%], [103_ON_AMT_IGST18%]) values(") &
                    k.Split("("c)(1) & ", 1, 'B', 1, " & If(local, "90, 1000, 90, 1000)", "360, 2000)"))
        Next
        GstFormsTests.Sql(sql.ToArray())
    End Sub

    ''' <summary>
    ''' Runs a menu job in a job window and answers its dialogs: the period gets July 2017, pickers
    ''' and two-button boxes their defaults, message boxes Yes or OK. Returns the files the job
    ''' wrote under OPERATION\GSTUPDATE.
    ''' </summary>
    Private Shared Function RunJob(job As Action(Of frmGSTNew), Optional afterJob As Action(Of frmGSTNew) = Nothing) As List(Of String)
        ' The output folder is deleted and recreated, so the list returned at the end holds only
        ' files this run wrote.
        Dim outDir As String = Path.Combine(Application.StartupPath, "OPERATION", "GSTUPDATE")
        If Directory.Exists(outDir) Then Directory.Delete(outDir, True)
        Directory.CreateDirectory(outDir)
        ' CopyOperationFiles runs after the output folder exists; FirstRun's job deletes the whole
        ' OPERATION folder after this point.
        TestFolder.CopyOperationFiles()
        ' A Windows Forms timer ticks on the UI thread. The message loop of a modal dialog keeps
        ' dispatching its ticks while the job waits, which is how each dialog gets answered during
        ' the synchronous job call.
        Dim t As New Timer With {.Interval = 50}
        AddHandler t.Tick, Sub()
                               ' Only visible modal forms are handled, so the job window itself is
                               ' left alone. ToList snapshots OpenForms because clicking a button
                               ' closes a form and changes that collection.
                               For Each f As Form In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.Visible AndAlso x.Modal).ToList()
                                   If TypeOf f Is Sk_FrmDateDialog Then
                                       Dim dd = DirectCast(f, Sk_FrmDateDialog)
                                       dd.dtpFrom.Value = D1 : dd.dtpTo.Value = D2
                                       dd.btnOK.PerformClick()
                                   ElseIf TypeOf f Is JK_FrmCusparty Then
                                       DirectCast(f, JK_FrmCusparty).btnOK.PerformClick()
                                   Else
                                       ' btnOption2 is searched through all nested controls first.
                                       ' Failing that, a top-level Yes or OK button is taken, with
                                       ' the & mnemonic marker stripped from its text.
                                       Dim b = f.Controls.Find("btnOption2", True).FirstOrDefault()
                                       If b Is Nothing Then b = f.Controls.OfType(Of Button)().FirstOrDefault(Function(x) x.Text.Replace("&", "") = "Yes" OrElse x.Text.Replace("&", "") = "OK")
                                       ' A form with neither button is closed instead, so an
                                       ' unexpected dialog does not hold the job up.
                                       If b IsNot Nothing Then DirectCast(b, Button).PerformClick() Else f.Close()
                                   End If
                               Next
                           End Sub
        t.Start()
        ' The Finally stops the timer even when the job throws, so it cannot click dialogs of
        ' later tests. The Using disposes the job window before the files are listed.
        Try
            Using frm As New frmGSTNew
                frm.Show()
                job(frm)
                ' afterJob runs on the same window while the timer still answers dialogs.
                If afterJob IsNot Nothing Then afterJob(frm)
            End Using
        Finally
            t.Stop()
        End Try
        ' Returns the full paths of every file in the output folder. FirstRun's job removes this
        ' folder too, so the list then shows only what the job created anew.
        Return Directory.GetFiles(outDir).ToList()
    End Function

    ''' <summary>RunJob as a first run: no OPERATION folder yet, the template in the program folder.</summary>
    Private Shared Function FirstRun(template As String, job As Action(Of frmGSTNew)) As List(Of String)
        ' RunJob prepares the folders first. The wrapped job then deletes OPERATION and copies the
        ' template beside the program before the real job starts. The copy comes from the
        ' OPERATION folder under the application domain's base directory.
        Return RunJob(Sub(f)
                          Directory.Delete(Path.Combine(Application.StartupPath, "OPERATION"), True)
                          File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "OPERATION", template), Path.Combine(Application.StartupPath, template), True)
                          job(f)
                      End Sub)
    End Function

    ''' <summary>The sheet as the program reads it back (row 1 gives the column names).</summary>
    <Fact>
    Public Sub Gstr1ExcelVr22Old_WritesTheB2BInvoicesBelowTheSectionHeadings()
        NewDatabase()
        ' Clearing party 202's GSTIN makes S2 an unregistered sale. Only S1 is then expected on
        ' the B2B sheet, and S2's HSN line moves to hsn(b2c).
        GstFormsTests.Sql("update party set bstno='' where pcode=202")
        Dim files = RunJob(Sub(f) mdlGSTR.GSTR1_GenerateExcelForOfflineUtilityV22(f))
        ' Single fails if the job wrote no file with this stem, or more than one.
        Dim file = files.Single(Function(f) Path.GetFileName(f).StartsWith("Multi_Section_Sheet31Jul17"))
        ' Rows come back as cells joined by '|'. Rows 0 to 2 are headings and data starts at row
        ' 3.
        Dim rows = Sheet(file, "b2b,sez,de")
        ' Row 2 holds the column titles. On the HSN sheets checked next, cell 0 is the product's
        ' code 8471 and cell 3 the quantity: 10 for S1 and 20 for S2.
        Assert.StartsWith("GSTIN/UIN of Recipient|Receiver Name|Invoice Number", rows(2))
        Assert.Equal({"27BBBBB1111B1Z5|Local Buyer|S1"}, rows.Skip(3).Select(Function(r) String.Join("|", r.Split("|"c).Take(3))))
        ' The registered buyer's HSN row goes on hsn(b2b), the unregistered one's on hsn(b2c), each ending at Cess Amount (K).
        Assert.Equal({"8471|10|11", "8471|20|11"}, {"hsn(b2b)", "hsn(b2c)"}.SelectMany(Function(h) Sheet(file, h).Skip(3).Select(Function(r) r.Split("|"c)(0) & "|" & r.Split("|"c)(3) & "|" & r.Split("|"c).Length)))
    End Sub

    <Fact>
    Public Sub Gstr1ExcelVr19_WritesTheB2BInvoices()
        NewDatabase()
        ' False here and True in the next test pick the two variants named by the two test names.
        Dim files = RunJob(Sub(f) mdlGSTR.GSTR1_GenerateExcelForOfflineUtility(f, False))
        Dim rows = Sheet(files.Single(Function(f) Path.GetFileName(f).StartsWith("Multi_Section_Sheet")), "b2b,sez,de")
        ' A row starting with party 202's GSTIN shows that S2 reached the B2B sheet.
        Assert.Contains(rows, Function(r) r.StartsWith("24CCCCC2222C1Z5|"))
    End Sub

    <Fact>
    Public Sub Gstr1ExcelVr19Fast_WritesTheB2BInvoices()
        NewDatabase()
        ' The fast joins meet the tax rows on RecPos, which the tax account preparation fills.
        GstFormsTests.Sql("update saledetail set recpos=1 where invno='S1'", "update saledetail set recpos=2 where invno='S2'",
                          "update Sale_TaxAc set RecPos=1 where invno='S1'", "update Sale_TaxAc set RecPos=2 where invno='S2'")
        Dim files = RunJob(Sub(f) mdlGSTR.GSTR1_GenerateExcelForOfflineUtility(f, True))
        Dim rows = Sheet(files.Single(Function(f) Path.GetFileName(f).StartsWith("Multi_Section_Sheet")), "b2b,sez,de")
        Assert.Contains(rows, Function(r) r.StartsWith("24CCCCC2222C1Z5|"))
    End Sub

    <Fact>
    Public Sub Gstr1ExcelVr20_WritesTheB2BInvoices()
        NewDatabase()
        Dim files = RunJob(Sub(f) mdlGSTR.GSTR1_GenerateExcelForOfflineUtilityV20(f))
        Dim rows = Sheet(files.Single(Function(f) Path.GetFileName(f).StartsWith("Multi_Section_Sheet")), "b2b,sez,de")
        Assert.Contains(rows, Function(r) r.StartsWith("24CCCCC2222C1Z5|"))
    End Sub

    <Fact>
    Public Sub Gstr2OfflineUtility_WritesTheSupplierInvoicesOnB2B()
        NewDatabase()
        Dim files = RunJob(Sub(f) mdlGSTR.GSTR2_GenerateGSTR2OfflineUtility(f))
        Dim rows = Sheet(files.Single(Function(f) Path.GetFileName(f).StartsWith("Multi_Section_SheetGstr2")), "b2b")
        ' Data rows follow the purchases, with the in-state supplier first.
        Assert.Equal({"27EEEEE4444E1Z5", "24FFFFF5555F1Z5"}, rows.Skip(3).Select(Function(r) r.Split("|"c)(0)))
        ' Cell 8 holds the taxable value, 10 × 100 = 1000 and 20 × 100 = 2000, not the totals of
        ' 1180 and 2360.
        Assert.Equal({"1000", "2000"}, rows.Skip(3).Select(Function(r) r.Split("|"c)(8)))
    End Sub

    ''' <summary>A first run: the template is in the program folder and there is no OPERATION folder yet.</summary>
    <Fact>
    Public Sub FirstRun_MovesTheTemplateIntoANewOperationFolder_AndWritesTheWorkbook()
        NewDatabase()
        ' Each FirstRun clears the output again, so the GSTR-2 run below sees no files from the
        ' GSTR-1 run.
        Dim files = FirstRun("GSTR1_Excel_Workbook_Template_V1.5.xlsx", Sub(f) mdlGSTR.GSTR1_GenerateExcelForOfflineUtility_Vr1_5(f))
        Assert.Contains(Sheet(files.Single(Function(f) Path.GetFileName(f).StartsWith("Multi_Section_Sheet31Jul17")), "b2b"), Function(r) r.StartsWith("24CCCCC2222C1Z5|"))
        files = FirstRun("GSTR2_Excel_Workbook_TemplateNew_V1.1.xlsx", Sub(f) mdlGSTR.GSTR2_GenerateGSTR2OfflineUtility(f))
        Assert.Equal({"27EEEEE4444E1Z5", "24FFFFF5555F1Z5"}, Sheet(files.Single(Function(f) Path.GetFileName(f).StartsWith("Multi_Section_SheetGstr2")), "b2b").Skip(3).Select(Function(r) r.Split("|"c)(0)))
    End Sub

    ''' <summary>The same first run for the 2.x job, which copies the template into OPERATION.</summary>
    <Fact>
    Public Sub FirstRunVr22_CopiesTheTemplateIntoANewOperationFolder_AndWritesTheWorkbook()
        NewDatabase()
        Const template As String = "GSTR1_Excel_Workbook_Template_V2.2.xlsx"
        Dim files = FirstRun(template, Sub(f) mdlGSTR.GSTR1_GenerateExcelForOfflineUtilityV22(f))
        ' Besides writing the workbook, the job must leave the template under OPERATION.
        Assert.True(File.Exists(Path.Combine(Application.StartupPath, "OPERATION", template)))
        Assert.Contains(Sheet(files.Single(Function(f) Path.GetFileName(f).StartsWith("Multi_Section_Sheet31Jul17")), "b2b,sez,de"), Function(r) r.StartsWith("24CCCCC2222C1Z5|"))
    End Sub

    <Fact>
    Public Sub Gstr4OfflineUtility_FillsTheXlsUtilityWithThePurchases()
        NewDatabase()
        Dim files = RunJob(Sub(f) mdlGSTR.GSTR4_GSTR4OfflineUtility(f))
        ' EndsWith narrows the match to the .xls workbook among the files with this stem.
        Dim xls = files.Single(Function(f) Path.GetFileName(f).StartsWith("GSTR_4_Excel_Utility31Jul17") AndAlso f.EndsWith(".xls"))
        ' Cell 1 holds the supplier invoice number, A-11 then G-7, in purchase order.
        Assert.Equal({"A-11", "G-7"}, Sheet(xls, "4-A&B(B2B)").Skip(3).Select(Function(r) r.Split("|"c)(1)))
    End Sub

    <Fact>
    Public Sub Gstr4OfflineUtility_NoteSheetsKeepTheirHeadingRowsAboveTheTotalsAndNotes()
        NewDatabase()
        ' A debit note to an unregistered supplier (5B CDNUR) and one to the registered local supplier (5B CDNR).
        GstFormsTests.Sql("insert into party(pcode, pname, accounttype, bstno, STATECODE, state, partytype) values(303, 'Cash Supplier', 2, '', '27', 'Maharashtra', 0)",
                          "insert into Debit(creditno,csno,creditdate,pcode,gross,amount,prodtax,GSTUPLOADED,PREGST) values('D1','1',#07/15/2017#,303,118,118,18,0,0)",
                          "insert into DebitDETAIL(creditno,pno1,batchno,taxtype,quantity,quantityfree,rate1,mrp,discountper,amount,taxamount,retinvno,retinvdate,productpos,status,scheme) values('D1',1,'B','GST18%',1,0,100,150,0,100,18,'1',#07/05/2017#,1,'','')",
                          "update party set partytype=0 where pcode=301",
                          "insert into Debit(creditno,csno,creditdate,pcode,gross,amount,prodtax,GSTUPLOADED,PREGST) values('D2','2',#07/16/2017#,301,118,118,18,0,0)",
                          "insert into DebitDETAIL(creditno,pno1,batchno,taxtype,quantity,quantityfree,rate1,mrp,discountper,amount,taxamount,retinvno,retinvdate,productpos,status,scheme) values('D2',1,'B','GST18%',1,0,100,150,0,100,18,'A-11',#07/05/2017#,1,'','')")
        ' Party 303 has an empty GSTIN and party 301 has one. Each note is 100 plus 18 tax = 118,
        ' against a purchase of its supplier.
        Dim files = RunJob(Sub(f) mdlGSTR.GSTR4_GSTR4OfflineUtility(f))
        Dim xls = files.Single(Function(f) Path.GetFileName(f).StartsWith("GSTR_4_Excel_Utility31Jul17") AndAlso f.EndsWith(".xls"))
        ' Heading row, totals row (count of notes, then the note value), column headings, then the note.
        Dim cdnur = Sheet(xls, "5B(CDNUR)")
        ' On the totals row, cell 0 counts the notes (1). The note value 118.00 is in cell 7 on
        ' CDNUR and cell 8 on CDNR. On data rows, the note number is in cell 0 on CDNUR and cell 1
        ' on CDNR.
        Assert.Equal({"1", "118.00"}, {cdnur(1).Split("|"c)(0), cdnur(1).Split("|"c)(7)})
        Assert.EndsWith("|Action", cdnur(2))
        Assert.Equal({"D1"}, cdnur.Skip(3).Select(Function(r) r.Split("|"c)(0)))
        Dim cdnr = Sheet(xls, "5B(CDNR)")
        Assert.Equal({"1", "118.00"}, {cdnr(1).Split("|"c)(0), cdnr(1).Split("|"c)(8)})
        Assert.EndsWith("|Action", cdnr(2))
        Assert.Equal({"D2"}, cdnr.Skip(3).Select(Function(r) r.Split("|"c)(1)))
    End Sub

    <Fact>
    Public Sub Gstr4OfflineUtility_CdnrDebitNote_TakesReverseChargeFromItsInvoice()
        NewDatabase()
        ' A debit note of 16 July to the registered local supplier against A-11 of 5 July, a
        ' reverse-charge purchase here.
        GstFormsTests.Sql("update party set partytype=0 where pcode=301",
                          "update purchase set ReverseChargeBasis=1 where invno='A-11'",
                          "insert into Debit(creditno,csno,creditdate,pcode,gross,amount,prodtax,GSTUPLOADED,PREGST) values('D2','2',#07/16/2017#,301,118,118,18,0,0)",
                          "insert into DebitDETAIL(creditno,pno1,batchno,taxtype,quantity,quantityfree,rate1,mrp,discountper,amount,taxamount,retinvno,retinvdate,productpos) values('D2',1,'B','GST18%',1,0,100,150,0,100,18,'A-11',#07/05/2017#,1)")
        Dim files = RunJob(Sub(f) mdlGSTR.GSTR4_GSTR4OfflineUtility(f))
        ' In the assert below, cell 7 reads Yes because A-11, the invoice named in retinvno, now
        ' has ReverseChargeBasis=1.
        Dim xls = files.Single(Function(f) Path.GetFileName(f).StartsWith("GSTR_4_Excel_Utility31Jul17") AndAlso f.EndsWith(".xls"))
        ' Note number and Reverse Charge.
        Assert.Equal({"D2|Yes"}, Sheet(xls, "5B(CDNR)").Skip(3).Select(Function(r) r.Split("|"c)(1) & "|" & r.Split("|"c)(7)))
    End Sub

    ''' <summary>A first run with only the older v3.2 utility in the program folder.</summary>
    <Fact>
    Public Sub Gstr4OfflineUtility_FirstRunWithOnlyTheV32Utility_SaysItIsOlder()
        NewDatabase()
        Dim operation As String = Path.Combine(Application.StartupPath, "OPERATION")
        Dim template As String = Path.Combine(Application.StartupPath, "GSTR_4_Offline_Utility_v3.2.xls")
        ' With OPERATION gone and only the v3.2 utility beside the program, the job meets a first
        ' run with the older file.
        If Directory.Exists(operation) Then Directory.Delete(operation, True)
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "OPERATION", "GSTR_4_Offline_Utility_v3.2.xls"), template, True)
        Dim shown As New List(Of String)
        Try
            ' Dialogs are answered by ReportsTests' DialogAnswers, which is handed the list that
            ' afterwards holds the messages shown.
            Using frm As New frmGSTNew, answers As New ReportsTests.DialogAnswers(shown)
                frm.Show()
                mdlGSTR.GSTR4_GSTR4OfflineUtility(frm)
            End Using
            ' Exactly one message is expected, and it starts with the older-version text.
            Assert.StartsWith(" You have older Version of Excel", Assert.Single(shown))
        Finally
            ' This test deleted OPERATION itself. So whether or not the assert passes, the copied
            ' utility is removed and CopyOperationFiles runs again.
            File.Delete(template)
            TestFolder.CopyOperationFiles()
        End Try
    End Sub

    ''' <summary>A company whose type was never set is not of composition type; a company table without its row is said.</summary>
    <Fact>
    Public Sub Gstr4OfflineUtility_CompanyWithoutItsTypeIsNotComposition_MissingCompanyRowIsSaid()
        NewDatabase()
        Dim shown As New List(Of String)
        Using frm As New frmGSTNew, answers As New ReportsTests.DialogAnswers(shown)
            frm.Show()
            ' The NULL type is set after the window opens and before the job, so the job reads it
            ' when it runs.
            GstFormsTests.Sql("update company set partytype=null")
            mdlGSTR.GSTR4_GSTR4OfflineUtility(frm)
            ' The copy that run left would be offered for replacing when the next one starts in the same second.
            Directory.Delete(Path.Combine(Application.StartupPath, "OPERATION", "GSTUPDATE"), True)
            ' With no company row, reading row 0 of the company table fails, and that .NET message
            ' is what the dialog shows.
            GstFormsTests.Sql("delete from company")
            mdlGSTR.GSTR4_GSTR4OfflineUtility(frm)
        End Using
        ' Messages are asserted in run order: the NULL type first, the missing row second.
        Assert.Equal({"Your Organisation in not of Composition Type, Exiting!", "There is no row at position 0."}, shown)
    End Sub

    <Fact>
    Public Sub GridExportToExcel_AddsEachGridAsASheetOfTheOneWorkbook()
        NewDatabase()
        Dim files = RunJob(Sub(f)
                               For Each sheetName In {"B2B", "HSN"}
                                   ' Each pass binds a fresh two-column table to the window's grid
                                   ' and names the sheet through lblSheetName before exporting.
                                   ' DoEvents lets the binding reach the grid before the click.
                                   Dim t As New DataTable
                                   t.Columns.Add("Invoice") : t.Columns.Add("Value", GetType(Double))
                                   t.Rows.Add(sheetName & "-1", 1180) : t.Rows.Add(sheetName & "-2", 2360)
                                   f.dg.DataSource = t
                                   f.lblSheetName.Text = sheetName
                                   f.lblGSTR.Text = "Report: " & sheetName
                                   Application.DoEvents()
                                   f.ExportToExcelToolStripMenuItem.PerformClick()
                               Next
                           End Sub)
        ' Both exports end in one file with this exact name, one sheet per pass.
        Dim xls = files.Single(Function(f) Path.GetFileName(f) = "Multi_section_sheet.xls")
        ' Each sheet opens with the column names, and the Double 1180 reads back without decimals.
        Assert.Equal({"Invoice|Value", "B2B-1|1180", "B2B-2|2360"}, Sheet(xls, "B2B"))
        Assert.Equal({"Invoice|Value", "HSN-1|1180", "HSN-2|2360"}, Sheet(xls, "HSN"))
    End Sub

End Class
