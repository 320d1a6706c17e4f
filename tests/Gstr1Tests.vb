''' <summary>
''' GSTR-1 jobs on a database with one period (April 2024): a B2B invoice to a Gujarat dealer,
''' a B2C large invoice to an unregistered Delhi buyer, a B2C small local invoice, a credit note
''' against the B2B invoice, a reverse-charge purchase and an advance receipt, with the rows the
''' program's tax account preparation leaves in the *_TaxAc tables. Modal dialogs are answered by
''' a timer: the period dialog gets April 2024, pickers keep their default ticks (or pick(grid)
''' first), popups take their second option (New style / Continue).
''' </summary>
Public Class Gstr1Tests

    Private Shared ReadOnly D1 As Date = #4/1/2024#
    Private Shared ReadOnly D2 As Date = #4/30/2024#

    ' Maharashtra (27) company; SGST 101 / CGST 102 / IGST 103 are the GST tax accounts.
    Private Shared ReadOnly Seed As String() = {
        "insert into Company(STATECODE,name,bstno,address1,city,pincode,STATE,partytype,yearfrom,yearto) values('27','Test Traders','27AAAAA0000A1Z5','Road 1','Pune','411001','Maharashtra',1,#2024/04/01#,#2025/03/31#)",
        "insert into StateMaster(StateCode,StateName) values('27','Maharashtra')",
        "insert into StateMaster(StateCode,StateName) values('24','Gujarat')",
        "insert into StateMaster(StateCode,StateName) values('07','Delhi')",
        "insert into party(pcode,pname,bstno,STATECODE,accounttype,partytype,address1,city,phone1,pincode) values(1,'Gujarat Dealer','24CCCCC2222C1Z5','24',1,0,'GIDC','Surat','1','395001')",
        "insert into party(pcode,pname,bstno,STATECODE,accounttype,partytype,address1,city,phone1,pincode) values(2,'Delhi Buyer','','07',1,0,'CP','Delhi','2','110001')",
        "insert into party(pcode,pname,bstno,STATECODE,accounttype,partytype,address1,city,phone1,pincode) values(3,'Local Buyer','','27',1,0,'MG Road','Pune','3','411001')",
        "insert into party(pcode,pname,accounttype) values(101,'SGST',20)",
        "insert into party(pcode,pname,accounttype) values(102,'CGST',20)",
        "insert into party(pcode,pname,accounttype) values(103,'IGST',20)",
        "insert into taxplanstructure(AccountNo,GSTTYPE,StructureName) values(101,0,'SGST')",
        "insert into taxplanstructure(AccountNo,GSTTYPE,StructureName) values(102,2,'CGST')",
        "insert into taxplanstructure(AccountNo,GSTTYPE,StructureName) values(103,1,'IGST')",
        "insert into taxplan(taxname,applicablefor,account,percent,taxsur,afterbefore,orderby,printname,TaxOnRate,TaxOnFree,CalculateOn,LessPerOnAmt,TAXINQTY,schemewisetaxplan) values('GST18%',1,101,9,1,1,1,'18%',1,0,2,0,0,0)",
        "insert into taxplan(taxname,applicablefor,account,percent,taxsur,afterbefore,orderby,printname,TaxOnRate,TaxOnFree,CalculateOn,LessPerOnAmt,TAXINQTY,schemewisetaxplan) values('GST18%',1,102,9,1,1,2,'18%',1,0,2,0,0,0)",
        "insert into taxplan(taxname,applicablefor,account,percent,taxsur,afterbefore,orderby,printname,TaxOnRate,TaxOnFree,CalculateOn,LessPerOnAmt,TAXINQTY,schemewisetaxplan) values('IGST18%',1,103,18,1,1,1,'18%',1,0,2,0,0,0)",
        "insert into unit(unitno,unitname) values(1,'NOS')",
        "insert into product(pno1,pno,pname,prodpack,unit,gstProdCategory,itc,producttype,SaleTax,PURCHASETAX) values(1,'P1','Widget','8471',1,1,1,'G',18,18)",
        "insert into sale(invno,seriesname,csno,invdate,pcode,gross,total,TAXPLAN,invtype) values('S1','A','1',#2024/04/05#,1,11800,11800,'IGST18%',2)",
        "insert into SALEDETAIL(invno,pno1,batchno,TAXPER,quantity,freequantity,rate,mrp,discountper,discount,discountrs,DisForNet,amount,netamount,productpos,repqty,orgrate) values('S1',1,'B1','IGST18%',10,0,1000,1500,0,0,0,0,10000,11800,1,0,0)",
        "insert into sale(invno,seriesname,csno,invdate,pcode,gross,total,TAXPLAN,invtype) values('S2','A','2',#2024/04/10#,2,354000,354000,'IGST18%',2)",
        "insert into SALEDETAIL(invno,pno1,batchno,TAXPER,quantity,freequantity,rate,mrp,discountper,discount,discountrs,DisForNet,amount,netamount,productpos,repqty,orgrate) values('S2',1,'B1','IGST18%',300,0,1000,1500,0,0,0,0,300000,354000,1,0,0)",
        "insert into sale(invno,seriesname,csno,invdate,pcode,gross,total,TAXPLAN,invtype) values('S3','A','3',#2024/04/12#,3,590,590,'GST18%',1)",
        "insert into SALEDETAIL(invno,pno1,batchno,TAXPER,quantity,freequantity,rate,mrp,discountper,discount,discountrs,DisForNet,amount,netamount,productpos,repqty,orgrate) values('S3',1,'B1','GST18%',5,0,100,150,0,0,0,0,500,590,1,0,0)",
        "insert into Credit(creditno,csno,creditdate,pcode,gross,amount,postinginaccount) values('C1','1',#2024/04/15#,1,1180,1180,-1)",
        "insert into CreditDETAIL(creditno,pno1,batchno,taxtype,quantity,quantityfree,qtyrepl,rate1,rate2,orgrate,mrp,discountper,discount,amount,taxamount,retinvno,retinvdate,status,scheme) values('C1',1,'B1','IGST18%',1,0,0,1000,0,0,1500,0,0,1000,180,'S1',#2024/04/05#,0,'')",
        "insert into party(pcode,pname,bstno,STATECODE,accounttype,partytype,address1,city,phone1,pincode) values(5,'Transport Co','','27',2,0,'Depot','Pune','5','411002')",
        "insert into purchase(sno,invno,invdate,sdate,pcode,gross,total,ReverseChargeBasis,ReverseChargeBasisAmount,autoinc) values('P1','T-1',#2024/04/18#,#2024/04/18#,5,1000,1000,1,1000,1)",
        "insert into purrevchargedetail(sno,pno1,batchno,taxplan,quantity,freequantity,purchaserate,mrp,discountper,taxamt,total) values('P1',1,'R1','GST18%',1,0,1000,0,0,180,1000)",
        "update SALEDETAIL set recpos=1 where invno='S1'", "update SALEDETAIL set recpos=2 where invno='S2'", "update SALEDETAIL set recpos=3 where invno='S3'",
        "update CreditDETAIL set AutoInc=1 where creditno='C1'",
        "insert into Sale_TaxAc(invno,PNO1,BATCHNO,prodpos,RecPos,[103_IGST],[103_ON_AMT_IGST],[103_NET_SALE_IGST]) values('S1',1,'B1',1,1,1800,10000,11800)",
        "insert into Sale_TaxAc(invno,PNO1,BATCHNO,prodpos,RecPos,[103_IGST],[103_ON_AMT_IGST],[103_NET_SALE_IGST]) values('S2',1,'B1',1,2,54000,300000,354000)",
        "insert into Sale_TaxAc(invno,PNO1,BATCHNO,prodpos,RecPos,[101_SGST],[101_ON_AMT_SGST],[101_NET_SALE_SGST],[102_CGST],[102_ON_AMT_CGST],[102_NET_SALE_CGST]) values('S3',1,'B1',1,3,45,500,545,45,500,545)",
        "insert into Credit_TaxAc(invno,PNO1,BATCHNO,prodpos,RecPos,[103_IGST],[103_ON_AMT_IGST],[103_NET_SALE_IGST]) values('C1',1,'B1',1,1,180,1000,1180)",
        "insert into money(mno,csno,mdate,isAdvancePayment,ProductCode,AdvanceAmount,AdvanceTaxAmount,AdvanceTaxOnAmount,TaxPlanAdvance) values('M1','1',#2024/04/20#,1,1,1180,180,1000,'GST18%')",
        "insert into moneydetail(mno,pcode,acctype,cramount,dramount,mdate,paid) values('M1',3,'Cr',1180,0,#2024/04/20#,1180)"}

    ' The insert statements up to their values, for the tests' own credit notes and sales.
    Private Const CreditDetailInsert As String = "insert into CreditDETAIL(creditno,pno1,batchno,taxtype,quantity,quantityfree,qtyrepl,rate1,rate2,orgrate,mrp,discountper,discount,amount,taxamount,retinvno,retinvdate,status,scheme) values"
    Private Const CreditInsert As String = "insert into Credit(creditno,csno,creditdate,pcode,gross,amount,postinginaccount) values"
    Private Const SaleInsert As String = "insert into sale(invno,seriesname,csno,invdate,pcode,gross,total,TAXPLAN,invtype) values"

    ' The sales and notes C2 and C3 of the CDNUR NoteFollowsItsOwnInvoice tests (described there).
    Private Shared ReadOnly CdnurOwnInvoiceSeed As String() = {
        SaleInsert & "('100007','A','7',#2024/04/11#,2,1180,1180,'IGST18%',2)", SaleInsert & "('7','A','8',#2024/04/11#,1,300000,300000,'IGST18%',2)",
        CreditInsert & "('C2','2',#2024/04/16#,2,1180,1180,-1)", CreditDetailInsert & "('C2',1,'B1','IGST18%',1,0,0,1000,0,0,1500,0,0,1000,180,'100007',#2024/04/11#,'0','')",
        CreditInsert & "('C3','3',#2024/04/17#,2,2360,2360,-1)", CreditDetailInsert & "('C3',1,'B1','IGST18%',1,0,0,1000,0,0,1500,0,0,1000,180,'S2',#2024/04/10#,'0','')",
        CreditDetailInsert & "('C3',1,'B1','IGST18%',1,0,0,1000,0,0,1500,0,0,1000,180,'S2',#2024/04/10#,'0','')"}

    ' Nil-rated (category 2) Grain sold to the Gujarat dealer as S5 under a 0% plan that no exempt
    ' (category 3) line uses.
    Private Shared ReadOnly NilRatedSaleSeed As String() = {
        "insert into taxplan(taxname,applicablefor,account,percent,taxsur,afterbefore,orderby,printname,TaxOnRate,TaxOnFree,CalculateOn,LessPerOnAmt,TAXINQTY,schemewisetaxplan) values('IGST0%',1,103,0,1,1,1,'0%',1,0,2,0,0,0)",
        "insert into product(pno1,pno,pname,prodpack,unit,gstProdCategory) values(4,'P4','Grain','1001',1,2)",
        SaleInsert & "('S5','A','5',#2024/04/16#,1,500,500,'IGST0%',2)",
        "insert into SALEDETAIL(invno,pno1,batchno,TAXPER,quantity,freequantity,rate,mrp,discountper,discount,discountrs,DisForNet,amount,netamount,productpos,repqty,orgrate) values('S5',4,'B1','IGST0%',10,0,50,60,0,0,0,0,500,500,1,0,0)"}

    Private Shared Function NewDatabase(ParamArray extra As String()) As String
        Dim dbPath As String = Path.Combine(Path.GetTempPath(), "gstr1_" & Guid.NewGuid().ToString("N") & ".db")
        TestFolder.CopyOperationFiles()
        mdlCommon.pmsCreateDatabase(dbPath)
        mdlCommon.pmsConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & dbPath
        ' What the program's tax account preparation leaves: one column per tax account and
        ' pattern on the *_TaxAc tables (and one row per bill line, in Seed).
        Dim taxCols = From t In {"Sale_TaxAc", "Credit_TaxAc", "Tout_TaxAc"}, a In {"101_?SGST", "102_?CGST", "103_?IGST"}, p In {"", "ON_AMT_", "NET_SALE_"}
                      Select "alter table " & t & " add column [" & a.Replace("?", p) & "] REAL"
        For Each s As String In taxCols.Concat(Seed).Concat(extra)
            mdlCommon.pmsFillTable(s, mdlCommon.pmsConnectionString)
        Next
        JK_ModCommonForAll.cdt1 = D1 : JK_ModCommonForAll.cdt2 = D2
        JK_ModCommonForAll.P_Dt1 = Format(D1, "yyyy/MM/dd") : JK_ModCommonForAll.P_Dt2 = Format(D2, "yyyy/MM/dd")
        Return dbPath
    End Function

    ''' <summary>
    ''' Runs job with a job window, answering every modal dialog: the period dialog with April
    ''' 2024, the picker with its defaults (or pick(grid) first), other popups with their second
    ''' option or OK.
    ''' </summary>
    Private Shared Function RunJob(job As Action(Of frmGSTNew), Optional pick As Action(Of JK_FrmCusparty) = Nothing) As frmGSTNew
        Dim frm As New frmGSTNew
        frm.Show()
        Messages = New HashSet(Of Form)
        ' A picker form is shown again by the next picker, so a form is answered again once its
        ' last answer is past.
        Dim answered As New Dictionary(Of Form, Date)
        Dim t As New Timer With {.Interval = 50}
        AddHandler t.Tick, Sub()
                               For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                   If Not f.Visible OrElse Not f.Modal Then Continue For
                                   If answered.ContainsKey(f) AndAlso (Now - answered(f)).TotalMilliseconds < 400 Then Continue For
                                   answered(f) = Now
                                   If TypeOf f Is Sk_FrmDateDialog Then
                                       Dim dd = DirectCast(f, Sk_FrmDateDialog)
                                       dd.dtpFrom.Value = D1 : dd.dtpTo.Value = D2
                                       dd.btnOK.PerformClick()
                                   ElseIf TypeOf f Is JK_FrmCusparty Then
                                       If pick IsNot Nothing Then pick(DirectCast(f, JK_FrmCusparty))
                                       DirectCast(f, JK_FrmCusparty).btnOK.PerformClick()
                                   Else
                                       If f.GetType().Name.Contains("MessageBox") Then Messages.Add(f)
                                       Dim b = f.Controls.Find("btnOption2", True).FirstOrDefault()
                                       If b IsNot Nothing Then DirectCast(b, Button).PerformClick() Else f.Close()
                                   End If
                               Next
                           End Sub
        t.Start()
        Try
            job(frm)
        Finally
            t.Stop()
        End Try
        Return frm
    End Function

    ''' <summary>The message boxes RunJob closed in its last run.</summary>
    Private Shared Messages As New HashSet(Of Form)

    Private Shared Function Tick(text As String) As Action(Of JK_FrmCusparty)
        Return Sub(p)
                   For Each r As DataGridViewRow In p.DataGridView1.Rows
                       r.Cells(0).Value = r.Cells(1).Value IsNot Nothing AndAlso r.Cells(1).Value.ToString.StartsWith(text)
                   Next
               End Sub
    End Function

    Private Shared ReadOnly TickAll As Action(Of JK_FrmCusparty) = Sub(p)
                                                                        For Each r As DataGridViewRow In p.DataGridView1.Rows
                                                                            r.Cells(0).Value = True
                                                                        Next
                                                                    End Sub

    Private Shared Function GridText(dg As DataGridView) As String
        Dim dt As DataTable = TryCast(dg.DataSource, DataTable)
        If dt Is Nothing Then Return ""
        Return String.Join("|", dt.Rows.Cast(Of DataRow)().Select(Function(r) String.Join(";", r.ItemArray)))
    End Function

    <Fact>
    Public Sub Gstr1All_FillsSaleCreditAndAdvanceGrids()
        NewDatabase()
        Using frm = RunJob(Sub(f) mdlGSTR.GSTR1_All(f, "All", Nothing))
            Dim dt As DataTable = DirectCast(frm.dg.DataSource, DataTable)
            Assert.Equal({"CREDIT", "PURREVERCE", "SALE", "SALE", "SALE"}, dt.Rows.Cast(Of DataRow)().Select(Function(r) r("Documenttype").ToString).OrderBy(Function(s) s).ToArray())
            ' B2B S1: 10000 at IGST 18%.
            Dim s1 = dt.Select("InvNo='S1'").Single()
            Assert.Equal("B2B", s1("InvoiceType"))
            Assert.Equal(1800.0, s1("IntegratedTaxAmount"))
            ' Advance M1 from the local buyer: 1000 at CGST/SGST 9% each.
            Dim adv As DataTable = DirectCast(frm.dg1.DataSource, DataTable)
            Dim m1 = adv.Rows.Cast(Of DataRow)().Single()
            Assert.Equal("MRT", m1("DocType"))
            Assert.Equal(90.0, m1("StateTaxAmount"))
            Assert.Equal(90.0, m1("CentralTaxAmount"))
            Assert.Equal("GSTR1", frm.btnCRReport.Tag)
            Assert.StartsWith("GSTR-1 (All)", frm.lblGSTR.Text)
            ' The print set cuts the sections from the same rows: B2B, B2C large.
            Assert.Equal("S1", mdlGSTR.dsGSTR1Print.Tables("tblGSTR1_4A").Rows.Cast(Of DataRow)().Single()("InvNo"))
            Assert.Equal("S2", mdlGSTR.dsGSTR1Print.Tables("tblGSTR1_5A").Rows.Cast(Of DataRow)().Single()("InvNo"))
        End Using
    End Sub

    <Fact>
    Public Sub Gstr1All_HeaderHasThePreviousQuarterTurnoverInItsColumns()
        ' March, the quarter before April: a sale of 5000 less 200 discount and a credit note of 500.
        NewDatabase(SaleInsert & "('S0','A','0',#2024/03/20#,3,5000,5000,'GST18%',1)", "update sale set prodwisediscount=200 where invno='S0'", CreditInsert & "('C0','0',#2024/03/25#,3,500,500,-1)")
        RunJob(Sub(f) mdlGSTR.GSTR1_All(f, "All", Nothing)).Dispose()
        Assert.Equal("5000|4500|4800", String.Join("|", mdlGSTR.dtHeader.Rows(0).ItemArray.Skip(9).Take(3)))
    End Sub

    <Fact>
    Public Sub Gstr1AllMenuItemHandler_LeavesReportAndSyncOnForGstr1()
        NewDatabase()
        Dim item As New ToolStripMenuItem("All") With {.Tag = "ALL"}
        Dim handler = GetType(frmGSTNew).GetMethod("mnuGSTR1ALL_Click", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Using frm = RunJob(Sub(f) handler.Invoke(f, {item, EventArgs.Empty}))
            Assert.True(frm.btnCRReport.Enabled AndAlso frm.btnSync.Enabled)
            Assert.Equal({"GSTR1", "GSTR1"}, {frm.btnCRReport.Tag, frm.btnSync.Tag})
        End Using
    End Sub

    <Fact>
    Public Sub Gstr1All_SaleLineWithARupeeDiscountAndNoDisForNet_IsTaxedOnTheDiscountedValue()
        ' S1 less a 1000 rupee discount, its DisForNet never set (Null): IGST 18% of 9000.
        NewDatabase("update SALEDETAIL set discountrs=1000, DisForNet=Null where invno='S1'")
        Using frm = RunJob(Sub(f) mdlGSTR.GSTR1_All(f, "All", Nothing))
            Assert.Equal(1620.0, DirectCast(frm.dg.DataSource, DataTable).Select("InvNo='S1'").Single()("IntegratedTaxAmount"))
        End Using
    End Sub

    <Fact>
    Public Sub Gstr1CreditDebitNote_ListsOnlyCreditNotes()
        NewDatabase()
        Using frm = RunJob(Sub(f) mdlGSTR.GSTR1_All(f, "Credit / Debit Note", Nothing))
            Dim dt As DataTable = DirectCast(frm.dg.DataSource, DataTable)
            Assert.Equal("C1", dt.Rows.Cast(Of DataRow)().Single()("InvNo"))
            Assert.True(frm.SplitContainer1.Panel2Collapsed)
        End Using
    End Sub

    <Fact>
    Public Sub Gstr1CreditDebitNoteAfterAll_PrintsNoAdvanceOfTheEarlierRun()
        NewDatabase()
        Using frm = RunJob(Sub(f) mdlGSTR.GSTR1_All(f, "All", Nothing))
            Assert.Equal(1, mdlGSTR.dsGSTR1Print.Tables("tblGSTR1_11A_1").Rows.Count)
        End Using
        ' A run without advances prints an empty 11A, not the advance M1 of the run before.
        Using frm = RunJob(Sub(f) mdlGSTR.GSTR1_All(f, "Credit / Debit Note", Nothing))
            Assert.Equal(0, mdlGSTR.dsGSTR1Print.Tables("tblGSTR1_11A_1").Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub Gstr1AdvanceTaxReceipt_ShowsOnlyAdvanceGrid()
        NewDatabase()
        Using frm = RunJob(Sub(f) mdlGSTR.GSTR1_All(f, "Advance Tax Receipt", Nothing))
            Assert.Equal("M1", DirectCast(frm.dg1.DataSource, DataTable).Rows(0)("MNO"))
            Assert.True(frm.SplitContainer1.Panel1Collapsed)
        End Using
    End Sub

    <Fact>
    Public Sub Gstr1ReverseTaxInput_ListsReverseChargePurchase()
        NewDatabase()
        Using frm = RunJob(Sub(f) mdlGSTR.GSTR1_All(f, "Reverse Tax Input", Nothing))
            Dim r = DirectCast(frm.dg.DataSource, DataTable).Rows.Cast(Of DataRow)().Single()
            Assert.Equal("PURREVERCE", r("Documenttype"))
            Assert.Equal(90.0, r("StateTaxAmount"))
            Assert.Equal("GSTR1", frm.btnCRReport.Tag)
        End Using
    End Sub

    <Fact>
    Public Sub Gstr1All_FirstRunSaysNothing_LinesThatCannotBeReadAreSaid()
        NewDatabase()
        ' As at the start of a session, before any job has made the detail tables.
        mdlGSTR.dtMain = Nothing : mdlGSTR.dtAdvancePayment = Nothing
        RunJob(Sub(f) mdlGSTR.GSTR1_All(f, "All", Nothing)).Dispose()
        Assert.Empty(Messages)
        ' A database without the journal reverse-charge lines: the sale lines fail to load.
        mdlCommon.pmsFillTable("drop table mjournalrevchargedetail", mdlCommon.pmsConnectionString)
        RunJob(Sub(f) mdlGSTR.GSTR1_All(f, "All", Nothing)).Dispose()
        Assert.Equal(1, Messages.Count)
    End Sub

    <Fact>
    Public Sub Gstr1Report280817_ListsTheDocumentsIssued()
        NewDatabase()
        Using frm = RunJob(Sub(f) f.pmsGSTR1_280817("", "ALL", 1))
            Dim docs = mdlGSTR.dsGSTR1Print.Tables("docs").Rows.Cast(Of DataRow)().Select(Function(r) r("NatureOfDocument") & ";" & r("SrFrom") & ";" & r("SrTo") & ";" & r("TotalNo")).ToList()
            Assert.Equal(12, docs.Count)
            Assert.Equal("Invoices for outward supply;1;3;3", docs(0))
            Assert.Contains("Credit Note;1;1;1", docs)
        End Using
    End Sub

    <Fact>
    Public Sub Gstr1Report280817_FirstRunSaysNothing_ACompanyWithoutItsRowIsSaid()
        NewDatabase()
        ' As at the start of a session, before any job has made the detail tables.
        mdlGSTR.dtMain = Nothing : mdlGSTR.dtAdvancePayment = Nothing
        RunJob(Sub(f) f.pmsGSTR1_280817("", "ALL", 1)).Dispose()
        Assert.Empty(Messages)
        ' Without the company row there is no home state to cut the sale lines and the sections
        ' by, and each says so.
        mdlCommon.pmsFillTable("delete from Company", mdlCommon.pmsConnectionString)
        RunJob(Sub(f) f.pmsGSTR1_280817("", "ALL", 1)).Dispose()
        Assert.Equal(2, Messages.Count)
        Assert.Null(mdlGSTR.dsGSTR1Print.Tables("tblGSTR1_7A1"))
    End Sub

    <Fact>
    Public Sub DataValidationForUpdate_ListsEveryCheckAndTheWrongGstin()
        NewDatabase("insert into party(pcode,pname,bstno,STATECODE,accounttype) values(4,'Bad Gst','27ABC','27',1)")
        Using frm = RunJob(Sub(f) mdlGSTR.GSTR1_DataValidationForUpdate(f), TickAll)
            Dim text = GridText(frm.dg)
            Assert.Contains("1. LIST OF PARTY HAVING WRONG GST NO", text)
            Assert.Contains("Bad Gst", text)
            Assert.Contains("22. COMPANY INFORMATION IS NOT CORRECT;;;;NO EXCEPTION FOUND", text)
            Assert.StartsWith("DATA EXCEPTION REPORT[01-04-2024", frm.lblGSTR.Text)
        End Using
    End Sub

    <Fact>
    Public Sub AdditionalReport_WrongGstinList()
        NewDatabase("insert into party(pcode,pname,bstno,STATECODE,accounttype) values(4,'Bad Gst','27ABC','27',1)")
        Using frm = RunJob(Sub(f) mdlGSTR.GSTR1_AdditionalReports(f), Tick("WRONG GSTIN"))
            Assert.Contains("Bad Gst", GridText(frm.dg))
            Assert.Equal("WRONG GSTIN PARTY/SUPPLIER LIST", frm.lblSheetName.Text)
        End Using
    End Sub

    <Fact>
    Public Sub HsnBillWise_FillsHsnRows()
        NewDatabase()
        Using frm = RunJob(Sub(f) mdlGSTR.GSTR1_HSNBILLWISE(f), Tick("SALE"))
            Assert.Contains("8471", GridText(frm.dg))
        End Using
    End Sub

    <Fact>
    Public Sub WindowReports_B2BSection_Vr17AndVr15_PreviousYearFileWithoutSales()
        ' The previous year's file that companylist names holds no sale yet, so its sums are empty.
        Dim dbPath = NewDatabase()
        Dim lastYear = "gstr1_last_" & Guid.NewGuid().ToString("N")
        mdlCommon.pmsCreateDatabase(Path.Combine(Path.GetDirectoryName(dbPath), lastYear & ".mdb"))
        mdlCommon.pmsFillTable("insert into companylist(companyno,datafile) values('1','" & lastYear & "')", mdlCommon.pmsConnectionString)
        Using frm = RunJob(Sub(f) mdlGSTR.GSTR1_WindowReports(f), Tick("B2B"))
            Assert.Contains("24CCCCC2222C1Z5", GridText(frm.dg))
            Assert.Equal("B2B", frm.lblSheetName.Text)
        End Using
        Using frm = RunJob(Sub(f) mdlGSTR.GSTR1_WindowReports_Vr1_5(f), Tick("B2CL"))
            Assert.Contains("S2", GridText(frm.dg))
        End Using
    End Sub

    <Fact>
    Public Sub WindowReportsVr15_ExportAll_TemplateThatIsNoWorkbook_IsSaidOnce()
        NewDatabase()
        ' The template in OPERATION is no workbook (e.g. a copy cut short), and no month file is
        ' there yet.
        IO.File.WriteAllText(Path.Combine(Application.StartupPath, "OPERATION", "GSTR1_Excel_Workbook_Template_V1.5.xlsx"), "not a workbook")
        Dim monthFile As String = Path.Combine(Application.StartupPath, "OPERATION", "GSTUPDATE", "Multi_Section_Sheet" & MonthName(D2.Month) & D2.Year & ".xlsx")
        If IO.File.Exists(monthFile) Then IO.File.Delete(monthFile)
        Try
            RunJob(Sub(f) mdlGSTR.GSTR1_WindowReports_Vr1_5(f), Tick("EXPORT ALL")).Dispose()
        Finally
            TestFolder.CopyOperationFiles()
        End Try
        ' The workbook that cannot be opened is said once, not each sheet that then cannot be written.
        Assert.Single(Messages)
    End Sub

    ''' <summary>
    ''' The window reports' pickers: the section picked, and "Include Exempted & Nilrated In B2B &
    ''' B2CL & B2CS And HSN" in the options.
    ''' </summary>
    Private Shared Function ExemptAndNilRated(section As String) As Action(Of JK_FrmCusparty)
        Return Sub(p)
                   Tick(section)(p)
                   For Each r As DataGridViewRow In p.DataGridView2.Rows
                       r.Cells(0).Value = Convert.ToString(r.Cells(1).Value).StartsWith("Include Exempted & Nilrated In B2B")
                   Next
               End Sub
    End Function

    <Fact>
    Public Sub WindowReportsVr15_B2B_ExemptAndNilRatedIncluded_ListsANilRatedSale()
        NewDatabase(NilRatedSaleSeed)
        Using frm = RunJob(Sub(f) mdlGSTR.GSTR1_WindowReports_Vr1_5(f), ExemptAndNilRated("B2B"))
            Assert.Contains(GridText(frm.dg).Split("|"c), Function(r) r.StartsWith("24CCCCC2222C1Z5;Gujarat Dealer;S5;"))
        End Using
    End Sub

    <Fact>
    Public Sub B2bVr15_HotelProject_ListsTheCheckoutOfARegisteredGuest()
        ' The hotel project (HMS) takes checkouts, restaurant bills and food and service bills.
        NewDatabase("insert into checkin(checkinno,STATECODE,bstno,name) values('K1','24','24CCCCC2222C1Z5','Gujarat Dealer')",
                    "insert into checkout(checkinno,CheckOutNo,CheckOutDate,gross) values('K1','1',#2024/04/08#,2360)",
                    "insert into checkoutdetail(CheckOutNo,roomno,TaxPer,Days,Disper,Rate) values('1','R1','IGST18%','2',0,1000)",
                    "insert into room(roomno,gstProdCategory) values('R1',1)")
        Using dg As New DataGridView
            pmsMdlGSTReports.MR_B2BGST_Vr1_5(dg, "HMS", 1)
            Assert.Contains(GridText(dg).Split("|"c), Function(r) r.StartsWith("24CCCCC2222C1Z5;Gujarat Dealer;CHKOUT-1;"))
        End Using
    End Sub

    <Fact>
    Public Sub WindowReportsB2CS_LessCredit_DeductsTheNoteFromItsOwnRateOnly()
        ' A local 5% sale of 1000 with a credit note of 100, beside the local 18% sale S3 of 500.
        NewDatabase("insert into taxplan(taxname,applicablefor,account,percent,taxsur,afterbefore,orderby,printname,TaxOnRate,TaxOnFree,CalculateOn,LessPerOnAmt,TAXINQTY,schemewisetaxplan) values('GST5%',1,101,2.5,1,1,1,'5%',1,0,2,0,0,0)",
                    "insert into taxplan(taxname,applicablefor,account,percent,taxsur,afterbefore,orderby,printname,TaxOnRate,TaxOnFree,CalculateOn,LessPerOnAmt,TAXINQTY,schemewisetaxplan) values('GST5%',1,102,2.5,1,1,2,'5%',1,0,2,0,0,0)",
                    "insert into sale(invno,seriesname,csno,invdate,pcode,gross,total,TAXPLAN,invtype) values('S4','A','4',#2024/04/13#,3,1050,1050,'GST5%',1)",
                    "insert into SALEDETAIL(invno,pno1,batchno,TAXPER,quantity,freequantity,rate,mrp,discountper,discount,discountrs,DisForNet,amount,netamount,productpos,repqty,orgrate) values('S4',1,'B1','GST5%',10,0,100,150,0,0,0,0,1000,1050,1,0,0)",
                    "insert into Credit(creditno,csno,creditdate,pcode,gross,amount,postinginaccount) values('C2','2',#2024/04/16#,3,105,105,-1)",
                    "insert into CreditDETAIL(creditno,pno1,batchno,taxtype,quantity,quantityfree,qtyrepl,rate1,rate2,orgrate,mrp,discountper,discount,amount,taxamount,retinvno,retinvdate,status,scheme) values('C2',1,'B1','GST5%',1,0,0,100,0,0,150,0,0,100,5,'S4',#2024/04/13#,0,'')")
        Using frm = RunJob(Sub(f) mdlGSTR.GSTR1_WindowReports(f),
                           Sub(p)
                               Tick("B2CS")(p)
                               p.Check1.Checked = True
                           End Sub)
            Dim rows = GridText(frm.dg).Split("|"c)
            Assert.Contains(rows, Function(r) r.StartsWith("OE;27-Maharashtra;") AndAlso r.Contains(";900.00;"))
            Assert.Contains(rows, Function(r) r.StartsWith("OE;27-Maharashtra;") AndAlso r.Contains(";500.00;"))
            Assert.Contains(";1400.00;", rows(1))
        End Using
    End Sub

    <Fact>
    Public Sub WindowReportsB2CS_NoGstType1Structure_StillListsTheLocalSale()
        ' A trader without an IGST structure: the local sale S3 is still a B2CS row.
        NewDatabase("delete from taxplanstructure where GSTTYPE=1")
        Using frm = RunJob(Sub(f) mdlGSTR.GSTR1_WindowReports(f), Tick("B2CS"))
            Assert.Contains(GridText(frm.dg).Split("|"c), Function(r) r.StartsWith("OE;27-Maharashtra;") AndAlso r.Contains(";500.00;"))
        End Using
    End Sub

    <Fact>
    Public Sub WindowReports_Cdnr_SchemeWithoutPlusIsValuedAtRate1()
        ' A free-goods line whose scheme is a single number: 1000 at IGST 18%.
        NewDatabase("update CreditDETAIL set status='F', scheme='10' where creditno='C1'")
        Using frm = RunJob(Sub(f) mdlGSTR.GSTR1_WindowReports(f), Tick("CDNR"))
            Dim r = DirectCast(frm.dg.DataSource, DataTable).Rows(3)
            Assert.Equal("1000.00", r(11))
        End Using
    End Sub

    <Fact>
    Public Sub WindowReports_Cdnr_LineWithoutStatusOrReturnInvoice_IsValuedAtItsRateAndSaysNothing_Vr17AndVr15()
        ' C1's line as saved with the product's scheme but no status (no free goods) and no return invoice.
        NewDatabase("update CreditDETAIL set status=null, scheme='10+2', retinvno=null, retinvdate=null where creditno='C1'")
        For Each job As Action(Of frmGSTNew) In {Sub(f) mdlGSTR.GSTR1_WindowReports(f), Sub(f) mdlGSTR.GSTR1_WindowReports_Vr1_5(f)}
            Using frm = RunJob(job, Tick("CDNR"))
                Assert.Equal("C1;1000.00", DirectCast(frm.dg.DataSource, DataTable).Rows(3)(4).ToString & ";" & DirectCast(frm.dg.DataSource, DataTable).Rows(3)(11).ToString)
                Assert.Empty(Messages)
            End Using
        Next
    End Sub

    <Fact>
    Public Sub WindowReports_Cdnur_SchemeWithoutPlusIsValuedAtRate1()
        ' Note C2 to the unregistered Delhi buyer against S2: a free-goods line of 1000 whose
        ' scheme is a single number and a line of 500, both at IGST 18%, make one row.
        NewDatabase("insert into Credit(creditno,csno,creditdate,pcode,gross,amount,postinginaccount) values('C2','2',#2024/04/16#,2,1770,1770,-1)",
                    CreditDetailInsert & "('C2',1,'B1','IGST18%',1,0,0,1000,0,0,1500,0,0,1000,180,'S2',#2024/04/10#,'F','10')",
                    CreditDetailInsert & "('C2',1,'B2','IGST18%',1,0,0,500,0,0,1500,0,0,500,90,'S2',#2024/04/10#,'0','')")
        Using frm = RunJob(Sub(f) mdlGSTR.GSTR1_WindowReports(f), Tick("CDNUR"))
            Dim r = DirectCast(frm.dg.DataSource, DataTable).Rows(3)
            Assert.Equal("18.00", r(9))
            Assert.Equal("1500.00", r(10))
        End Using
    End Sub

    <Fact>
    Public Sub WindowReports_Cdnur_NoteFollowsItsOwnInvoice_IdenticalLinesBothCount()
        ' To the Delhi buyer: C2 against the small invoice 100007 (a B2CS return; sale 7 of
        ' another party is large) and C3 against S2 with two identical lines of 1000.
        NewDatabase(CdnurOwnInvoiceSeed)
        Using frm = RunJob(Sub(f) mdlGSTR.GSTR1_WindowReports(f), Tick("CDNUR"))
            Dim rows = DirectCast(frm.dg.DataSource, DataTable).Rows.Cast(Of DataRow)().Skip(3)
            Assert.Equal({"C3;2000.00"}, rows.Select(Function(r) r(1).ToString & ";" & r(10).ToString))
        End Using
    End Sub

    <Fact>
    Public Sub WindowReportsVr15_Cdnur_NoteFollowsItsOwnInvoice_IdenticalLinesBothCount()
        ' To the Delhi buyer: C2 against the small invoice 100007 (a B2CS return; sale 7 of
        ' another party is large), C3 against S2 with two identical lines of 1000, and C4 against
        ' S2 returning 2 free units only (paid quantity 0) of a plan taxing free goods.
        NewDatabase(CdnurOwnInvoiceSeed.Concat({"update taxplan set TaxOnFree=1 where taxname='IGST18%'",
                    CreditInsert & "('C4','4',#2024/04/18#,2,2360,2360,-1)", CreditDetailInsert & "('C4',1,'B1','IGST18%',0,2,0,1000,0,0,1500,0,0,0,360,'S2',#2024/04/10#,'F','')"}).ToArray())
        Using frm = RunJob(Sub(f) mdlGSTR.GSTR1_WindowReports_Vr1_5(f), Tick("CDNUR"))
            Dim rows = DirectCast(frm.dg.DataSource, DataTable).Rows.Cast(Of DataRow)().Skip(3)
            Assert.Equal({"C3;2000.00", "C4;2000.00"}, rows.Select(Function(r) r(1).ToString & ";" & r(10).ToString))
        End Using
    End Sub

    <Fact>
    Public Sub CdnurNewStyleVr15_LedgerOfTwoPlans_CountsItsTaxableValueOnce()
        ' IGST ledger 103 also serves a 5% plan; note C2 of 1000 at 18% to the Delhi buyer
        ' against S2. The Excel V1.5 export (new style) takes the note from "CDNUR DETAIL".
        NewDatabase("insert into taxplan(taxname,applicablefor,account,percent,taxsur,afterbefore,orderby,printname,TaxOnRate,TaxOnFree,CalculateOn,LessPerOnAmt,TAXINQTY,schemewisetaxplan) values('IGST5%',1,103,5,1,1,1,'5%',1,0,2,0,0,0)",
                    "insert into Credit(creditno,csno,creditdate,pcode,gross,amount,postinginaccount) values('C2','2',#2024/04/16#,2,1180,1180,-1)",
                    "insert into CreditDETAIL(creditno,pno1,batchno,taxtype,quantity,quantityfree,qtyrepl,rate1,rate2,orgrate,mrp,discountper,discount,amount,taxamount,retinvno,retinvdate,status,scheme,productpos) values('C2',1,'B1','IGST18%',1,0,0,1000,0,0,1500,0,0,1000,180,'S2',#2024/04/10#,'0','',1)",
                    "insert into Credit_TaxAc(invno,PNO1,BATCHNO,prodpos,RecPos,[103_IGST],[103_ON_AMT_IGST],[103_NET_SALE_IGST]) values('C2',1,'B1',1,2,180,1000,1180)")
        pmsMdlGSTReports.gsthsn.Tables.Clear()
        RunJob(Sub(f) pmsMdlGSTReports.MR_CDNURGST_MAIN_Vr1_5(f.dg, False)).Dispose()
        Assert.Equal(1000.0, CDbl(pmsMdlGSTReports.gsthsn.Tables("CDNUR DETAIL").Rows(0)("Taxable Value")))
    End Sub

    ' The Credit_TaxAc insert up to its values, for the new-style tests' own notes at IGST 18%.
    Private Const CreditTaxAcInsert As String = "insert into Credit_TaxAc(invno,PNO1,BATCHNO,prodpos,RecPos,[103_IGST],[103_ON_AMT_IGST],[103_NET_SALE_IGST]) values"

    <Fact>
    Public Sub CdnrAndCdnurNewStyleVr15_SecondRunShowsTheNotesLeft_ATaxLedgerWithoutColumnsIsSaid()
        ' C1 to the Gujarat dealer (CDNR) and C2 to the Delhi buyer against the large S2 (CDNUR).
        NewDatabase(CreditInsert & "('C2','2',#2024/04/16#,2,1180,1180,-1)", CreditDetailInsert & "('C2',1,'B1','IGST18%',1,0,0,1000,0,0,1500,0,0,1000,180,'S2',#2024/04/10#,'0','')",
                    "update CreditDETAIL set productpos=1", CreditTaxAcInsert & "('C2',1,'B1',1,2,180,1000,1180)")
        pmsMdlGSTReports.gsthsn.Tables.Clear()
        Dim shown As New List(Of String)
        Using frm As New frmGSTNew, answers As New ReportsTests.DialogAnswers(shown)
            frm.Show()
            ' As the V1.5 window reports' new-style CDNR and CDNUR branches call them, after the notes
            ' are deleted and after a tax ledger is added that has no [104_ON_AMT_Cess] column on
            ' Credit_TaxAc.
            For Each change In {"", "delete from Credit", "insert into party(pcode,pname,accounttype) values(104,'Cess',20)"}
                If change <> "" Then mdlCommon.pmsFillTable(change, mdlCommon.pmsConnectionString)
                dorlelioMdlGSTReports.MR_CDNRGST_MAIN_Vr1_5(frm.dg, True)
                Application.DoEvents()
                Assert.Equal(change = "", GridText(frm.dg).Contains(";C1;"))
                pmsMdlGSTReports.MR_CDNURGST_MAIN_Vr1_5(frm.dg, True)
                Application.DoEvents()
                Assert.Equal(change = "", GridText(frm.dg).Contains(";C2;"))
                Assert.Equal(If(change.Contains("104"), 2, 0), shown.Count)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub CdnurNewStyleVr15_NoteAgainstASmallInvoice_IsNoCdnurNote()
        ' To the Delhi buyer: C2 against the small invoice 100007 (1180, a B2CS sale) and C3
        ' against the large S2. The Excel V1.5 export (new style) takes the notes from "CDNUR DETAIL".
        NewDatabase(SaleInsert & "('100007','A','7',#2024/04/11#,2,1180,1180,'IGST18%',2)",
                    CreditInsert & "('C2','2',#2024/04/16#,2,1180,1180,-1)", CreditDetailInsert & "('C2',1,'B1','IGST18%',1,0,0,1000,0,0,1500,0,0,1000,180,'100007',#2024/04/11#,'0','')",
                    CreditInsert & "('C3','3',#2024/04/17#,2,1180,1180,-1)", CreditDetailInsert & "('C3',1,'B1','IGST18%',1,0,0,1000,0,0,1500,0,0,1000,180,'S2',#2024/04/10#,'0','')",
                    "update CreditDETAIL set productpos=1", CreditTaxAcInsert & "('C2',1,'B1',1,2,180,1000,1180)", CreditTaxAcInsert & "('C3',1,'B1',1,3,180,1000,1180)")
        pmsMdlGSTReports.gsthsn.Tables.Clear()
        RunJob(Sub(f) pmsMdlGSTReports.MR_CDNURGST_MAIN_Vr1_5(f.dg, False)).Dispose()
        Assert.Equal({"C3"}, pmsMdlGSTReports.gsthsn.Tables("CDNUR DETAIL").Rows.Cast(Of DataRow)().Select(Function(r) r("Note/Refund Voucher Number").ToString))
    End Sub

    <Fact>
    Public Sub WindowReports_At_AdjustmentOfAnotherTypeLeavesTheAdvanceUnadjusted()
        ' A type 5 adjustment that names advance M1 as fromno is no type 15 adjustment of it.
        NewDatabase("insert into adjustvalue(tono,type,fromno,totype,amount,orderby) values('X1',5,'M1','Sale',1180,1)")
        Using frm = RunJob(Sub(f) mdlGSTR.GSTR1_WindowReports(f), Sub(p) p.DataGridView1.Rows.Cast(Of DataGridViewRow)().ToList().ForEach(Sub(r) r.Cells(0).Value = (r.Cells(1).Value IsNot Nothing AndAlso r.Cells(1).Value.ToString = "AT")))
            Assert.Equal("1000.00", DirectCast(frm.dg.DataSource, DataTable).Rows(3)(3))
        End Using
    End Sub

    <Fact>
    Public Sub Gstr1ExcelV22Auto_WritesWorkbookAndJson()
        ' Adds a credit note against the B2C large invoice (and the note lines' positions).
        NewDatabase("update CreditDETAIL set productpos=1",
                    "insert into Credit(creditno,csno,creditdate,pcode,gross,amount,postinginaccount) values('C2','2',#2024/04/16#,2,2360,2360,-1)",
                    "insert into CreditDETAIL(creditno,pno1,batchno,taxtype,quantity,quantityfree,qtyrepl,rate1,amount,taxamount,retinvno,retinvdate,productpos,AutoInc) values('C2',1,'B1','IGST18%',2,0,0,1000,2000,360,'S2',#2024/04/10#,1,2)",
                    "insert into Credit_TaxAc(invno,PNO1,BATCHNO,prodpos,RecPos,[103_IGST],[103_ON_AMT_IGST],[103_NET_SALE_IGST]) values('C2',1,'B1',1,2,360,2000,2360)")
        Dim outDir As String = Path.Combine(Application.StartupPath, "OPERATION", "GSTUPDATE")
        ' Each credit option writes its cdnr or cdnur sheet in another layout.
        For Each reg In {True, False}
            For Each unreg In {True, False}
                ' The date dialog's period of an earlier job (May) must not reach the at sheet.
                JK_ModCommonForAll.cdt1 = #5/1/2024# : JK_ModCommonForAll.cdt2 = #5/31/2024#
                Dim since As Date = Now
                Using frm = RunJob(Sub(f) mdlGSTR.GSTR1_GenerateExcelForOfflineUtilityV22_Auto(f, New GSTR1AutoGenerateOptions With {.FromDate = D1, .ToDate = D2, .GenerateJson = True, .RegisteredPartyIncludeCredit = reg, .UnregisteredPartyIncludeCredit = unreg}))
                End Using
                Dim made = Directory.GetFiles(outDir).Where(Function(p) File.GetLastWriteTime(p) >= since).ToList()
                Assert.Contains(made, Function(p) Path.GetFileName(p).StartsWith("Multi_Section_Sheet"))
                ' A strict parser: a stray comma or quote fails it.
                Dim json As Object = New Web.Script.Serialization.JavaScriptSerializer().DeserializeObject(File.ReadAllText(made.Single(Function(p) p.EndsWith("_portal_upload.json"))))
                Dim numbers() As String = {json("b2b")(0)("inv")(0)("inum"), json("b2cl")(0)("inv")(0)("inum"), json("cdnr")(0)("nt")(0)("nt_num"), json("cdnur")(0)("nt_num"), json("at")(0)("pos")}
                Assert.Equal({"S1", "S2", "C1", "C2", "27"}, numbers)
                Dim at As Object = json("at")(0)("itms")(0)
                Dim amounts() As Double = {at("ad_amt"), at("rt"), at("camt"), at("samt")}
                Assert.Equal({1000.0, 18.0, 90.0, 90.0}, amounts)
            Next
        Next
    End Sub

    <Fact>
    Public Sub Gstr1ExcelV22Auto_TaxStructureNameWithASpace_StillWritesTheCreditNote()
        NewDatabase("update taxplanstructure set StructureName='Integrated Tax' where gsttype=1", "update CreditDETAIL set productpos=1")
        Dim outDir As String = Path.Combine(Application.StartupPath, "OPERATION", "GSTUPDATE")
        Dim since As Date = Now
        RunJob(Sub(f) mdlGSTR.GSTR1_GenerateExcelForOfflineUtilityV22_Auto(f, New GSTR1AutoGenerateOptions With {.FromDate = D1, .ToDate = D2, .GenerateJson = True, .RegisteredPartyIncludeCredit = True})).Dispose()
        Dim json As Object = New Web.Script.Serialization.JavaScriptSerializer().DeserializeObject(File.ReadAllText(Directory.GetFiles(outDir, "*_portal_upload.json").Single(Function(p) File.GetLastWriteTime(p) >= since)))
        Assert.Equal("C1", json("cdnr")(0)("nt")(0)("nt_num"))
    End Sub

    <Fact>
    Public Sub GenerateExcelForEWayBill_WritesMonthWorkbook()
        NewDatabase()
        Dim file As String = Path.Combine(Application.StartupPath, "OPERATION", "GSTUPDATE", "eWayBillForm_Offline_UtilityApril2024.xlsm")
        Dim since As Date = Now.AddSeconds(-2)
        Using frm = RunJob(Sub(f) mdlGSTR.GSTR1_GenerateExcelForEWayBill(f))
        End Using
        Assert.True(IO.File.GetLastWriteTime(file) >= since)
    End Sub

    <Fact>
    Public Sub GenerateExcelForEWayBill_SystemSheet_TwoLinesOfOneHsn_OneRowWithTheirPaiseAndTheInvoiceGrossAndDistance()
        ' S1 goes by vehicle with a second line of Widget's HSN, Gadget of 1001.25, and IGST18% takes a 1% cess.
        ' S8, 300 km away, has Widget twice on two like lines.
        NewDatabase("update sale set VehicleNo='GJ05XY9999' where invno='S1'",
                    SaleInsert & "('S8','A','8',#2024/04/18#,1,236,236,'IGST18%',2)", "update sale set VehicleNo='GJ05XY9999',PartyDistanceInKM=300 where invno='S8'",
                    "insert into SALEDETAIL(invno,pno1,batchno,TAXPER,quantity,freequantity,rate,mrp,discountper,discount,discountrs,DisForNet,amount,netamount,productpos,repqty,orgrate) values('S8',1,'B1','IGST18%',1,0,100,150,0,0,0,0,100,118,1,0,0)",
                    "insert into SALEDETAIL(invno,pno1,batchno,TAXPER,quantity,freequantity,rate,mrp,discountper,discount,discountrs,DisForNet,amount,netamount,productpos,repqty,orgrate) values('S8',1,'B1','IGST18%',1,0,100,150,0,0,0,0,100,118,2,0,0)",
                    "insert into product(pno1,pno,pname,prodpack,unit,gstProdCategory,itc,producttype,SaleTax,PURCHASETAX) values(2,'P2','Gadget','8471',1,1,1,'G',18,18)",
                    "insert into SALEDETAIL(invno,pno1,batchno,TAXPER,quantity,freequantity,rate,mrp,discountper,discount,discountrs,DisForNet,amount,netamount,productpos,repqty,orgrate) values('S1',2,'B7','IGST18%',5,0,200.25,300,0,0,0,0,1001.25,1181.48,2,0,0)",
                    "insert into party(pcode,pname,accounttype) values(104,'CESS',20)",
                    "insert into taxplanstructure(AccountNo,GSTTYPE,StructureName) values(104,4,'CESS')",
                    "insert into taxplan(taxname,applicablefor,account,percent,taxsur,afterbefore,orderby,printname,TaxOnRate,TaxOnFree,CalculateOn,LessPerOnAmt,TAXINQTY,schemewisetaxplan) values('IGST18%',1,104,1,1,1,2,'18%',1,0,2,0,0,0)")
        ' The second list's third row is the e-way bill system workbook, whose table the grid shows.
        Using frm = RunJob(Sub(f) mdlGSTR.GSTR1_GenerateExcelForEWayBill(f), Sub(p) p.DataGridView2.Rows.Cast(Of DataGridViewRow)().ToList().ForEach(Sub(r) r.Cells(0).Value = (r.Index = 2)))
            Dim dt As DataTable = DirectCast(frm.dg.DataSource, DataTable)
            Assert.Equal({"S1|11001.25|110.01||11800.00", "S8|200.00|2.00|300|236.00"}, dt.Rows.Cast(Of DataRow)().Select(Function(r) String.Join("|", {"Doc No", "Assessable value", "CESS Amount", "Distance level(km)", "Gross"}.Select(Function(c) r(c).ToString))))
        End Using
    End Sub

    ' ---- rules and branches ----

    <Fact>
    Public Sub MenuTextPicksTp_TagWins()
        Assert.Equal("ALL", mdlGSTR.GSTR1_TPFromMenu("&All", Nothing))
        Assert.Equal("DEBITCREDIT", mdlGSTR.GSTR1_TPFromMenu("Credit / Debit Note", Nothing))
        Assert.Equal("RTI", mdlGSTR.GSTR1_TPFromMenu("Reverse Tax Input", ""))
        Assert.Equal("AT", mdlGSTR.GSTR1_TPFromMenu("Advance Tax Receipt", Nothing))
        Assert.Equal("INVOICES", mdlGSTR.GSTR1_TPFromMenu("All", "INVOICES"))
    End Sub

    <Fact>
    Public Sub GstinCheck_FormAndStatePrefix()
        Assert.True(pmsMdlGSTReports.ZenGstinValid("24CCCCC2222C1Z5", "24"))
        Assert.False(pmsMdlGSTReports.ZenGstinValid("24CCCCC2222C1Z5", "27"))
        Assert.False(pmsMdlGSTReports.ZenGstinValid("24CCCCC2222C1X5", ""))
    End Sub

    <Fact>
    Public Sub TaxBreakup_RolesByGstType_CessAddsUp()
        Dim dt As New DataTable
        pmsMdlGSTReports.asCreateColumnForAdvanceDetailsGSTR1(dt)
        Dim r = dt.NewRow
        Dim pct = pmsMdlGSTReports.asSplitTaxStrip(r, "1000;9;90;101;SGST;0|PMS|1000;9;90;102;CGST;2|PMS|1000;1;10;104;CESS;4|PMS|1000;0;5;105;CESS2;3", New DataTable)
        Assert.Equal(18.0, pct)
        Assert.Equal(90.0, r("StateTaxAmount"))
        Assert.Equal(90.0, r("CentralTaxAmount"))
        Assert.Equal(15.0, r("CessTaxAmount"))
    End Sub

    <Fact>
    Public Sub Validation_NoFindingsLeavesGridEmptyForGenerators()
        NewDatabase()
        pmsMdlGSTReports.ZENMEVEX_SPD.Clear()
        pmsMdlGSTReports.ZENMEVEX_SPD.Add("1", "1. LIST OF PARTY HAVING WRONG GST NO")
        pmsMdlGSTReports.ZENMEVEX_SPD.Add("28", "28. LIST OF PRODUCT HAVING HSN WITH MULTI RATES")
        Dim dg As New DataGridView
        pmsMdlGSTReports.ZENMEVEX_GstValidationReport(dg, D1, D2, False, Nothing, "", "GST_VALIDATION", 1, Nothing, False, "", Nothing, "Register Wise")
        Assert.Equal(0, dg.RowCount)
    End Sub

    <Fact>
    Public Sub InterStateVsIntraState_CompanyStateCodeZero_IsNotDefined()
        ' State code 0 means no state: the report stops at "StateCode not Defined Of Company".
        NewDatabase("update Company set STATECODE='0'")
        Using frm = RunJob(Sub(f) pmsMdlGSTReports.RG_InterStateVsIntraState(f.dg))
            Assert.Equal(0, frm.dg.Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub Validation_CreditNoteChecks_MultipleAndMissingReturnInvoice()
        NewDatabase("insert into CreditDETAIL(creditno,pno1,batchno,taxtype,quantity,rate1,amount,taxamount,retinvno) values('C1',1,'B1','IGST18%',1,1000,1000,180,'S2')",
                    "insert into Credit(creditno,creditdate,pcode,gross,postinginaccount) values('C2',#2024/04/16#,3,590,0)",
                    "insert into CreditDETAIL(creditno,pno1,batchno,taxtype,quantity,rate1,amount,taxamount,retinvno) values('C2',1,'B1','GST18%',5,100,500,90,'')")
        ' The program's OleDb stand-in shares System.Data's type names, so it is created late bound.
        Dim cn As Object = Activator.CreateInstance(GetType(mdlCommon).Assembly.GetType("System.Data.OleDb.OleDbConnection"), mdlCommon.pmsConnectionString)
        Dim d As New pmsMdlGSTReports.ZenValidationData(cn, D1, D2, "")
        Assert.Equal("C1", pmsMdlGSTReports.ZenRunValidation(14, d).Single()(0))
        Assert.Equal("C2", pmsMdlGSTReports.ZenRunValidation(15, d).Single()(0))
        Assert.Equal("C2", pmsMdlGSTReports.ZenRunValidation(4, d).Single()(0))
    End Sub

    <Fact>
    Public Sub Gstr1ExcelVr15_PickedHsnAndNilRated_WritesTheHsnSheet()
        NewDatabase("insert into parameter2(fieldname1,FieldValue1) values('GSTVALFORREPORT',1)")
        Dim outDir As String = Path.Combine(Application.StartupPath, "OPERATION", "GSTUPDATE")
        Dim since As Date = Now.AddSeconds(-1)
        ' gbool (the validation's Continue Anyway) skips the "No Error Found" prompt. The section
        ' picker gets HSN SUMMARY and NIL RATED ticked; the options picker none.
        pmsMdlGSTReports.gbool = True
        Try
            RunJob(Sub(f) mdlGSTR.GSTR1_GenerateExcelForOfflineUtility_Vr1_5(f),
                   Sub(p)
                       For Each r As DataGridViewRow In p.DataGridView1.Rows
                           r.Cells(0).Value = {"HSN", "NIL"}.Any(Function(x) Convert.ToString(r.Cells(1).Value).StartsWith(x))
                       Next
                   End Sub).Dispose()
        Finally
            pmsMdlGSTReports.gbool = False
        End Try
        Dim file = Directory.GetFiles(outDir, "Multi_Section_Sheet30Apr24*.xlsx").Single(Function(p) IO.File.GetLastWriteTime(p) >= since)
        Assert.Contains(Sheet(file, "hsn"), Function(r) r.StartsWith("8471|"))
    End Sub

    <Fact>
    Public Sub Gstr1ExcelVr15_OldStyleExemptAndNilRatedIncluded_ListsTheNilRatedSaleOnB2B()
        ' Without tax account preparation (no *_TaxAc tables) the export takes the old style; its
        ' options picker gets only "Include Exempted & Nilrated In B2B & B2CL & B2CS And HSN"
        ' ticked.
        NewDatabase({"drop table Sale_TaxAc", "drop table Credit_TaxAc", "drop table Tout_TaxAc"}.Concat(NilRatedSaleSeed).ToArray())
        Dim since As Date = Now.AddSeconds(-1)
        pmsMdlGSTReports.gbool = True
        Try
            RunJob(Sub(f) mdlGSTR.GSTR1_GenerateExcelForOfflineUtility_Vr1_5(f), ExemptAndNilRated("B2B")).Dispose()
        Finally
            pmsMdlGSTReports.gbool = False
        End Try
        ' Only the "Excel file created" box: the options are read from the picker's grid that holds them.
        Assert.Equal({"PMS"}, Messages.Select(Function(m) m.Text))
        Dim file = Directory.GetFiles(Path.Combine(Application.StartupPath, "OPERATION", "GSTUPDATE"), "Multi_Section_Sheet30Apr24*.xlsx").Single(Function(p) IO.File.GetLastWriteTime(p) >= since)
        Assert.Equal({"S1", "S5"}, Sheet(file, "b2b").Skip(3).Select(Function(r) r.Split("|"c)(2)))
    End Sub

    <Fact>
    Public Sub NilExemptedNonGst_DiscountsAndUnregisteredCreditNotes_AreNetted()
        ' Non-GST (category 4) Tarpaulin: 1000 less a 100 discount to the Gujarat dealer, 300 to a
        ' local buyer less a 100 note; nil-rated (category 2) Grain: 500 to a Delhi buyer, less a
        ' 100 note. The two buyers have no GSTIN at all (Null).
        Dim note = "insert into CreditDETAIL(creditno,pno1,batchno,taxtype,quantity,quantityfree,qtyrepl,rate1,discount,taxamount) values"
        NewDatabase("insert into product(pno1,pno,pname,prodpack,unit,gstProdCategory) values(2,'P2','Tarpaulin','6306',1,4)",
                    "insert into product(pno1,pno,pname,prodpack,unit,gstProdCategory) values(3,'P3','Grain','1001',1,2)",
                    "insert into party(pcode,pname,STATECODE,accounttype) values(6,'Delhi Walk-in','07',1)",
                    "insert into party(pcode,pname,STATECODE,accounttype) values(7,'Pune Walk-in','27',1)",
                    "insert into sale(invno,invdate,pcode) values('S5',#2024/04/06#,1)",
                    "insert into SALEDETAIL(invno,pno1,TAXPER,quantity,freequantity,rate,mrp,discountper,discountrs,DisForNet,netamount) values('S5',2,'IGST18%',10,0,100,0,0,100,0,900)",
                    "insert into sale(invno,invdate,pcode) values('S6',#2024/04/07#,6)",
                    "insert into SALEDETAIL(invno,pno1,TAXPER,quantity,freequantity,rate,mrp,discountper,discountrs,DisForNet,netamount) values('S6',3,'IGST18%',5,0,100,0,0,0,0,500)",
                    "insert into sale(invno,invdate,pcode) values('S7',#2024/04/08#,7)",
                    "insert into SALEDETAIL(invno,pno1,TAXPER,quantity,freequantity,rate,mrp,discountper,discountrs,DisForNet,netamount) values('S7',2,'GST18%',3,0,100,0,0,0,0,300)",
                    "insert into Credit(creditno,creditdate,pcode) values('C3',#2024/04/16#,6)", note & "('C3',3,'B1','IGST18%',1,0,0,100,0,0)",
                    "insert into Credit(creditno,creditdate,pcode) values('C4',#2024/04/17#,7)", note & "('C4',2,'B1','GST18%',1,0,0,100,0,0)")
        ' The GSTR-1 builders (2.x and 1.5), all credit notes taken.
        For Each build As Action(Of DataGridView) In {Sub(dg) dorlelioMdlGSTReports.MR_NILEXEMPTEDNONGSTSUPPLIES(dg, False, True), Sub(dg) pmsMdlGSTReports.MR_NILEXEMPTEDNONGSTSUPPLIES_Vr1_5(dg, False, True)}
            Using dg As New DataGridView
                build(dg)
                Assert.Equal({";400.00;0.00;1100.00", "Inter-State supplies to registered persons;0.00;0.00;900.00", "Inter-State supplies to unregistered persons;400.00;0.00;0.00", "Intra-State supplies to unregistered persons;0.00;0.00;200.00"},
                             GridText(dg).Split("|"c).Where(Function(r, i) i = 1 OrElse i > 2))
            End Using
        Next
    End Sub

    <Fact>
    Public Sub Export_RowsSitUnderTheirCaptions()
        ' Advance M1 is adjusted (type 11) against the B2C large invoice S2.
        NewDatabase("update money set type=1", "insert into advancetax(mno,invtype) values('M1',1)",
                    "insert into adjustvalue(tono,type,fromno,totype,amount,orderby) values('M1',11,'S2','Sale',1180,1)")
        Using dg As New DataGridView
            pmsMdlGSTReports.MR_EXPORT(dg)
            Dim r = DirectCast(dg.DataSource, DataTable).Rows(3)
            Assert.Equal({"", "S2", "354000.00", "", "", "", "18", "300000.00"}, {0, 1, 3, 4, 5, 6, 7, 8}.Select(Function(c) r(c).ToString))
        End Using
    End Sub

    ''' <summary>
    ''' The "HSN DETAIL" table that an HSN summary builder leaves in gsthsn for the Excel sheets, with
    ''' the message box of a failed build answered.
    ''' </summary>
    Private Shared Function HsnDetail(build As Action(Of DataGridView)) As DataTable
        pmsMdlGSTReports.HSNVLD = False
        pmsMdlGSTReports.gsthsn.Tables.Clear()
        Using dg As New DataGridView, answers As New GstFormsTests.DialogAnswers()
            build(dg)
        End Using
        Return pmsMdlGSTReports.gsthsn.Tables("HSN DETAIL")
    End Function

    <Fact>
    Public Sub HsnSummary_CessLedgerAndIgstLedgerOfTwoPlans_CountedOnce()
        ' S3 goes on SGST 9% plus a 1% cess (no central ledger), and the IGST ledger also serves
        ' a 12% plan. Taxable: S1 10000 + S2 300000 + S3 500; IGST 1800 + 54000.
        NewDatabase("insert into party(pcode,pname,accounttype) values(104,'CESS',20)",
                    "insert into taxplanstructure(AccountNo,GSTTYPE,StructureName) values(104,4,'CESS')",
                    "insert into taxplan(taxname,applicablefor,account,percent,orderby) values('SGST9%',1,101,9,1)",
                    "insert into taxplan(taxname,applicablefor,account,percent,orderby) values('SGST9%',1,104,1,2)",
                    "insert into taxplan(taxname,applicablefor,account,percent,orderby) values('IGST12%',1,103,12,1)",
                    "alter table Sale_TaxAc add column [104_CESS] REAL", "alter table Sale_TaxAc add column [104_ON_AMT_CESS] REAL",
                    "update SALEDETAIL set TAXPER='SGST9%' where invno='S3'",
                    "update Sale_TaxAc set [102_CGST]=null,[102_ON_AMT_CGST]=null,[104_CESS]=5,[104_ON_AMT_CESS]=500 where invno='S3'")
        For Each build As Action(Of DataGridView) In {Sub(dg) pmsMdlGSTReports.MR_HSNSUMMARYGST_MAIN(dg, src:=1), Sub(dg) pmsMdlGSTReports.MR_HSNSUMMARYGST_MAIN_B2B_B2C(dg, src:=1)}
            Dim hsn = HsnDetail(build)
            Assert.Equal({310500.0, 55800.0}, {CDbl(hsn.Compute("sum([Taxable Value])", "")), CDbl(hsn.Compute("sum([Integrated Tax Amount])", ""))})
        Next
        Dim vr15 = HsnDetail(Sub(dg) pmsMdlGSTReports.MR_HSNSUMMARYGST_MAIN_Vr1_5(dg, src:=1))
        Assert.Equal({"8471|310500|55800|45|5"}, vr15.Rows.Cast(Of DataRow)().Select(Function(r) String.Join("|", {"HSNNO", "Taxable Value", "Integrated Tax Amount", "State/UT Tax Amount", "Cess Amount"}.Select(Function(c) r(c)))))
    End Sub

    <Fact>
    Public Sub HsnSummary_TaxStructureNameWithASpace_StillSumsTheTax()
        NewDatabase("update taxplanstructure set StructureName='Integrated Tax' where gsttype=1")
        ' S1 and S2 are 8471 at IGST 18%: 1800 + 54000.
        Dim hsn = HsnDetail(Sub(dg) pmsMdlGSTReports.MR_HSNSUMMARYGST_MAIN(dg, src:=1))
        Assert.Equal(55800.0, CDbl(hsn.Compute("sum([Integrated Tax Amount])", "")))
        hsn = HsnDetail(Sub(dg) pmsMdlGSTReports.MR_HSNSUMMARYGST_MAIN_B2B_B2C(dg, src:=1))
        Assert.Equal(55800.0, CDbl(hsn.Compute("sum([Integrated Tax Amount])", "")))
    End Sub

    <Fact>
    Public Sub HsnSummaryWindow_PackNullOrStoredAsBlank_CountsInTheBlankRow()
        ' Gadget has no pack (Null) and Sprocket's pack is stored as the text Blank. S4 sells 2 and
        ' 3 of them to the local buyer at 100, GST 18%: 500 taxable, 45 central and 45 state tax.
        Dim line = "insert into SALEDETAIL(invno,pno1,batchno,TAXPER,quantity,freequantity,rate,mrp,discountper,discount,discountrs,DisForNet,amount,netamount,productpos,repqty,orgrate) values"
        NewDatabase("insert into product(pno1,pno,pname,prodpack,unit,gstProdCategory) values(2,'P2','Gadget',Null,1,1)",
                    "insert into product(pno1,pno,pname,prodpack,unit,gstProdCategory) values(3,'P3','Sprocket','Blank',1,1)",
                    SaleInsert & "('S4','A','4',#2024/04/14#,3,590,590,'GST18%',1)",
                    line & "('S4',2,'B1','GST18%',2,0,100,150,0,0,0,0,200,236,1,0,0)", line & "('S4',3,'B1','GST18%',3,0,100,150,0,0,0,0,300,354,2,0,0)")
        ' The window's HSN summary, V1.5 and V1.7.
        For Each build As Action(Of DataGridView) In {Sub(dg) pmsMdlGSTReports.MR_HSNSUMMARY_Vr1_5(dg, src:=1), Sub(dg) pmsMdlGSTReports.MR_HSNSUMMARY(dg, src:=1)}
            Using dg As New DataGridView, answers As New GstFormsTests.DialogAnswers()
                build(dg)
                Dim blank = DirectCast(dg.DataSource, DataTable).Rows.Cast(Of DataRow)().Skip(3).Where(Function(r) r(0).ToString = "")
                Assert.Equal({"5;500.00;45.00;45.00"}, blank.Select(Function(r) String.Join(";", r(3), r(5), r(7), r(8))))
            End Using
        Next
    End Sub

    <Fact>
    Public Sub HsnSummaryWindow_SaleLineWithARupeeDiscountAndNoDisForNet_IsTaxedOnTheDiscountedValue_Vr17AndVr15()
        ' S1 less a 1000 rupee discount, its DisForNet never set (Null): 8471 is 9000 + 300000 + 500
        ' taxable, with IGST 1620 + 54000.
        NewDatabase("update SALEDETAIL set discountrs=1000, DisForNet=Null where invno='S1'")
        For Each build As Action(Of DataGridView) In {Sub(dg) pmsMdlGSTReports.MR_HSNSUMMARY_Vr1_5(dg, src:=1), Sub(dg) pmsMdlGSTReports.MR_HSNSUMMARY(dg, src:=1)}
            Using dg As New DataGridView, answers As New GstFormsTests.DialogAnswers()
                build(dg)
                Dim row = DirectCast(dg.DataSource, DataTable).Rows(3)
                Assert.Equal("8471;309500.00;55620.00", String.Join(";", row(0), row(5), row(6)))
            End Using
        Next
    End Sub

    <Fact>
    Public Sub HsnSummary_CreditNoteOfAProductWithoutHsn_IsNettedWithItsSales()
        ' Widget loses its HSN code; C1 takes 1 of the 10 sold to the registered dealer back.
        NewDatabase("update product set prodpack=''", "update CreditDETAIL set productpos=1")
        Dim hsn = HsnDetail(Sub(dg) pmsMdlGSTReports.MR_HSNSUMMARYGST_MAIN(dg, src:=1, lcr:=True))
        Assert.Equal({"BLANK|Widget|314"}, hsn.Rows.Cast(Of DataRow)().Select(Function(r) r("HSNNO") & "|" & r("Description") & "|" & r("Total Quantity")))
        hsn = HsnDetail(Sub(dg) pmsMdlGSTReports.MR_HSNSUMMARYGST_MAIN_B2B_B2C(dg, src:=1, lcr:=True))
        Assert.Equal({"BLANK|Widget|9"}, hsn.Select("Isbstn=1").Select(Function(r) r("HSNNO") & "|" & r("Description") & "|" & r("Total Quantity")))
    End Sub

    <Fact>
    Public Sub HsnSummaryVr1_5_BlankHsnOnTwoRows_IsTakenOffTheCountOnce()
        ' No product has an HSN code, and C1 returns Gadget instead of Widget, so the sales and the
        ' credit note give two BLANK rows. The distinct codes are BLANK alone: 1 - 1 = 0.
        NewDatabase("update product set prodpack=''",
                    "insert into product(pno1,pno,pname,prodpack,unit,gstProdCategory,itc,producttype,SaleTax,PURCHASETAX) values(2,'P2','Gadget','',1,1,1,'G',18,18)",
                    "update CreditDETAIL set pno1=2,productpos=1", "update Credit_TaxAc set PNO1=2")
        Dim main As DataTable = Nothing
        Dim hsn = HsnDetail(Sub(dg)
                                pmsMdlGSTReports.MR_HSNSUMMARYGST_MAIN_Vr1_5(dg, src:=1, lcr:=True, mrflag:=True)
                                main = DirectCast(dg.DataSource, DataTable)
                            End Sub)
        Assert.Equal({"BLANK|Gadget", "BLANK|Widget"}, hsn.Rows.Cast(Of DataRow)().Select(Function(r) r("HSNNO") & "|" & r("Description")).OrderBy(Function(x) x))
        Assert.Equal("0", main.Rows(1)(0).ToString)
    End Sub

    <Fact>
    Public Sub HsnSummaryVr1_5_TransferOutTicked_ReportsTransfersAloneOrWithSales()
        ' T1 transfers 2 Widgets (8471) out to the Gujarat dealer at IGST 18%: 2000 taxable, 360
        ' tax. With both rows ticked, S1 to S3 join it: 10 + 300 + 5 + 2, 310500 + 2000, 55800 + 360.
        NewDatabase("insert into transferout(invno,seriesname,csno,invdate,pcode,gross,total,invtype) values('T1','A','1',#2024/04/08#,1,2360,2360,2)",
                    "insert into transferoutdetail(invno,pno1,batchno,taxper,quantity,freequantity,rate,mrp,discountper,discount,discountrs,DisForNet,amount,netamount,productpos,repqty,orgrate) values('T1',1,'B1','IGST18%',2,0,1000,1500,0,0,0,0,2000,2360,1,0,0)",
                    "insert into Tout_TaxAc(invno,PNO1,BATCHNO,prodpos,RecPos,[103_IGST],[103_ON_AMT_IGST],[103_NET_SALE_IGST]) values('T1',1,'B1',1,1,360,2000,2360)")
        Dim picks = {Tick("TRANSFEROUT"), TickAll}
        Dim want = {"8471|2|2000|360", "8471|317|312500|56160"}
        ' The earlier V1.5 HSN detail builder, which no menu calls, asks the same picker. The
        ' program's OleDb stand-in shares System.Data's type names, so its connection is created
        ' late bound.
        Dim backup = GetType(pmsMdlGSTReports).GetMethod("MR_GSTHSNREPORT_Backup30102019_Vr1_5", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        Dim cn As Object = Activator.CreateInstance(GetType(mdlCommon).Assembly.GetType("System.Data.OleDb.OleDbConnection"), mdlCommon.pmsConnectionString)
        For Each build As Action(Of frmGSTNew) In {Sub(f) pmsMdlGSTReports.MR_HSNSUMMARYGST_MAIN_Vr1_5(f.dg, src:=0),
                                                  Sub(f) backup.Invoke(Nothing, New Object() {New DataTable, D1, D2, cn, False, False, False, False, False, False, False, False, False, True, False, False, False})}
            For i = 0 To 1
                pmsMdlGSTReports.gsthsn.Tables.Clear()
                RunJob(build, picks(i)).Dispose()
                ' HSN code, Total Quantity, Taxable Value and Integrated Tax Amount.
                Dim hsn = pmsMdlGSTReports.gsthsn.Tables("HSN DETAIL")
                Assert.Equal({want(i)}, hsn.Rows.Cast(Of DataRow)().Select(Function(r) String.Join("|", {0, 3, 5, 6}.Select(Function(c) Val(r(c).ToString)))))
            Next
        Next
    End Sub

    <Fact>
    Public Sub HsnDetail_SecondRunShowsTheSalesLeft_ATaxLedgerWithoutColumnsIsSaid_Vr17AndVr15()
        Dim backup = GetType(pmsMdlGSTReports).GetMethod("MR_GSTHSNREPORT_Backup30102019_Vr1_5", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        ' The earlier V1.5 builder and the ones the V1.5 and V1.7 HSN summaries use (new style),
        ' sales only.
        For Each build As Action(Of DataGridView) In {Sub(dg) backup.Invoke(Nothing, New Object() {New DataTable, D1, D2, Activator.CreateInstance(GetType(mdlCommon).Assembly.GetType("System.Data.OleDb.OleDbConnection"), mdlCommon.pmsConnectionString), False, False, False, False, False, False, False, False, False, False, False, False, False}),
                                                      Sub(dg) pmsMdlGSTReports.MR_HSNSUMMARYGST_MAIN_Vr1_5(dg, src:=1), Sub(dg) pmsMdlGSTReports.MR_HSNSUMMARYGST_MAIN(dg, src:=1)}
            NewDatabase()
            pmsMdlGSTReports.gsthsn.Tables.Clear()
            Dim shown As New List(Of String)
            Using dg As New DataGridView, answers As New ReportsTests.DialogAnswers(shown)
                ' On the seed (10 + 300 + 5 Widgets), after S1 is deleted, and after the IGST plan
                ' also books a Cess ledger that has no [104_Cess] column on Sale_TaxAc.
                For Each change As String() In {New String() {}, New String() {"delete from sale where invno='S1'"},
                                                New String() {"insert into party(pcode,pname,accounttype) values(104,'Cess',20)", "insert into taxplan(taxname,applicablefor,account,percent,orderby) values('IGST18%',1,104,0,2)"}}
                    For Each q In change
                        mdlCommon.pmsFillTable(q, mdlCommon.pmsConnectionString)
                    Next
                    build(dg)
                    If change.Length < 2 Then Assert.Equal(If(change.Length = 0, 315, 305), Val(pmsMdlGSTReports.gsthsn.Tables("HSN DETAIL").Rows(0)("Total Quantity").ToString))
                    Assert.Equal(If(change.Length = 2, 1, 0), shown.Count)
                Next
            End Using
        Next
    End Sub

    <Fact>
    Public Sub SectionBuilders_CompanyWithoutYear_SayItOnceAndStillLayOutTheirSection()
        NewDatabase("update Company set yearfrom=null, yearto=null")
        Dim shown As New List(Of String)
        Using frm As New frmGSTNew, answers As New ReportsTests.DialogAnswers(shown)
            frm.Show()
            ' Each builder as its caller calls it, on a grid still holding the section before (the
            ' Export All jobs copy the grid to the section's sheet whatever it holds).
            For Each build As Action(Of DataGridView) In {Sub(dg) pmsMdlGSTReports.MR_B2BGST_Vr1_5(dg, "PMS", 1), Sub(dg) pmsMdlGSTReports.MR_B2CLGST_Vr1_5(dg, "PMS", 1),
                                                          Sub(dg) pmsMdlGSTReports.MR_GST4_Vr1_5(dg), Sub(dg) pmsMdlGSTReports.MR_CDNURGST_MAIN_Vr1_5(dg, False),
                                                          Sub(dg) pmsMdlGSTReports.MR_CDUNREGISTERED(dg), Sub(dg) pmsMdlGSTReports.MR_DOCS_Vr1_5(dg, False),
                                                          Sub(dg) pmsMdlGSTReports.MR_HSNSUMMARYIN(dg, 0), Sub(dg) pmsMdlGSTReports.MR_B2CSGST_Vr1_5(dg, "PMS", 1),
                                                          Sub(dg) dorlelioMdlGSTReports.MR_CDNRGST_MAIN_Vr1_5(dg, False)}
                Dim before As New DataTable
                before.Columns.Add("Previous section")
                frm.dg.DataSource = before
                shown.Clear()
                build(frm.dg)
                Assert.Single(shown)
                Assert.NotSame(before, frm.dg.DataSource)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub B2bMain_SecondRunShowsTheBillsLeft_ATaxLedgerWithoutColumnsIsSaid_Vr17AndVr15()
        For Each build As Action(Of DataGridView) In {Sub(dg) pmsMdlGSTReports.MR_B2BGST_MAIN(dg, "PMS", 1, mrflag:=True),
                                                      Sub(dg) pmsMdlGSTReports.MR_B2BGST_MAIN_Vr1_5(dg, "PMS", 1, mrflag:=True)}
            NewDatabase()
            pmsMdlGSTReports.gsthsn.Tables.Clear()
            Dim shown As New List(Of String)
            Using frm As New frmGSTNew, answers As New ReportsTests.DialogAnswers(shown)
                frm.Show()
                ' As the B2B button calls it (MR_GST and MR_GST_Vr1_5 with the new style), on the
                ' seed, after S1 is deleted and after a tax ledger is added that has no
                ' [104_ON_AMT_Cess] column on Sale_TaxAc.
                For Each change In {"", "delete from sale where invno='S1'", "insert into party(pcode,pname,accounttype) values(104,'Cess',20)"}
                    If change <> "" Then mdlCommon.pmsFillTable(change, mdlCommon.pmsConnectionString)
                    build(frm.dg)
                    Application.DoEvents()
                    Assert.Equal(change = "", GridText(frm.dg).Contains("S1"))
                    Assert.Equal(If(change.Contains("104"), 1, 0), shown.Count)
                Next
            End Using
        Next
    End Sub

    <Fact>
    Public Sub B2clMain_SecondRunShowsTheBillsLeft_ATaxLedgerWithoutColumnsIsSaid()
        NewDatabase()
        pmsMdlGSTReports.gsthsn.Tables.Clear()
        Dim shown As New List(Of String)
        Using frm As New frmGSTNew, answers As New ReportsTests.DialogAnswers(shown)
            frm.Show()
            ' As the B2CL button calls it, on the seed, after S2 is deleted and after a tax ledger
            ' is added that has no [104_ON_AMT_Cess] column on Sale_TaxAc.
            For Each change In {"", "delete from sale where invno='S2'", "insert into party(pcode,pname,accounttype) values(104,'Cess',20)"}
                If change <> "" Then mdlCommon.pmsFillTable(change, mdlCommon.pmsConnectionString)
                pmsMdlGSTReports.MR_B2CLGST_MAIN(frm.dg, "PMS", 1, mrflag:=True)
                Application.DoEvents()
                Assert.Equal(change = "", GridText(frm.dg).Contains("S2"))
                Assert.Equal(If(change.Contains("104"), 1, 0), shown.Count)
            Next
        End Using
    End Sub
End Class
