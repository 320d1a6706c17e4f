' Runs the program's GST return, ledger and export jobs end to end against a throwaway Jet
' database that holds one April 2024 period of purchases, notes, vouchers, receipts and sales.
' NewDatabase creates and seeds that database, adds the per-account tax columns, and points the
' program's shared connection string and period globals at it; every test calls it first. RunJob
' then shows a frmGSTNew window and runs the job while a 50 ms timer answers each modal dialog,
' leaving the last preview's tables in Previewed and the closed message boxes in Messages. Tests
' read results from the window's grid (GridTable, GridRows), from Previewed, from the temp4 table,
' or from workbooks gathered by WrittenFiles and read through Sheet and Under. Previewed and
' Messages are replaced by each RunJob, PopupChoice is put back to 2 in a Finally wherever a test
' changes it, and the period globals are rewritten by each NewDatabase.
Imports System.Collections.Specialized

''' <summary>
''' GSTR-2 / 3B / 4 / 9, e-way bill and GST Report jobs on a database with one period (April
''' 2024) of purchases, a debit note, a reverse-charge voucher, an advance payment and a receipt.
''' Modal dialogs are answered by a timer: the period dialog gets April 2024, pickers keep their
''' default ticks, the Old/New style popup takes New (PopupChoice), report previews are closed and
''' their tables kept (Previewed).
''' </summary>
Public Class Gstr2Tests

    ''' <summary>
    ''' The single reporting period. NewDatabase writes it into the program's date globals and
    ''' RunJob types it into every date dialog, so code that reads the globals and code that asks
    ''' the user both see the same April 2024 range.
    ''' </summary>
    Private Shared ReadOnly D1 As Date = #4/1/2024#
    Private Shared ReadOnly D2 As Date = #4/30/2024#

    ' Maharashtra (27) company. Output tax accounts SGST 101 / CGST 102 / IGST 103 (sale plans,
    ' applicablefor 1), input tax accounts ISGST 104 / ICGST 105 / IIGST 106 (purchase plans).
    Private Shared ReadOnly Seed As String() = {
        "insert into Company(STATECODE,name,bstno,address1,city,pincode,STATE,partytype,yearfrom,yearto) values('27','Test Traders','27AAAAA0000A1Z5','Road 1','Pune','411001','Maharashtra',1,#2024/04/01#,#2025/03/31#)",
        "insert into StateMaster(StateCode,StateName) values('27','Maharashtra')",
        "insert into StateMaster(StateCode,StateName) values('24','Gujarat')",
        "insert into party(pcode,pname,bstno,STATECODE,accounttype,partytype) values(1,'Local Supplier','27BBBBB1111B1Z5','27',2,0)",
        "insert into party(pcode,pname,bstno,STATECODE,accounttype,partytype) values(2,'Gujarat Supplier','24CCCCC2222C1Z5','24',2,0)",
        "insert into party(pcode,pname,bstno,STATECODE,accounttype,partytype) values(3,'Cash Supplier','','27',2,0)",
        "insert into party(pcode,pname,bstno,STATECODE,accounttype,partytype) values(4,'Gujarat Customer','','24',1,0)",
        "insert into party(pcode,pname,bstno,STATECODE,accounttype,partytype,address1,city,pincode) values(5,'Local Customer','27DDDDD3333D1Z5','27',1,0,'Lane 2','Pune','411002')",
        "insert into party(pcode,pname,accounttype) values(101,'SGST',20)",
        "insert into party(pcode,pname,accounttype) values(102,'CGST',20)",
        "insert into party(pcode,pname,accounttype) values(103,'IGST',20)",
        "insert into party(pcode,pname,accounttype) values(104,'ISGST',20)",
        "insert into party(pcode,pname,accounttype) values(105,'ICGST',20)",
        "insert into party(pcode,pname,accounttype) values(106,'IIGST',20)",
        "insert into taxplanstructure(AccountNo,GSTTYPE,StructureName) values(101,0,'SGST')",
        "insert into taxplanstructure(AccountNo,GSTTYPE,StructureName) values(102,2,'CGST')",
        "insert into taxplanstructure(AccountNo,GSTTYPE,StructureName) values(103,1,'IGST')",
        "insert into taxplanstructure(AccountNo,GSTTYPE,StructureName) values(104,0,'SGST')",
        "insert into taxplanstructure(AccountNo,GSTTYPE,StructureName) values(105,2,'CGST')",
        "insert into taxplanstructure(AccountNo,GSTTYPE,StructureName) values(106,1,'IGST')",
        "insert into taxplan(taxname,applicablefor,account,percent,taxsur,afterbefore,orderby,printname,TaxOnRate,TaxOnFree,CalculateOn,LessPerOnAmt,TAXINQTY,schemewisetaxplan) values('GST18%',1,101,9,1,1,1,'18%',1,0,2,0,0,0)",
        "insert into taxplan(taxname,applicablefor,account,percent,taxsur,afterbefore,orderby,printname,TaxOnRate,TaxOnFree,CalculateOn,LessPerOnAmt,TAXINQTY,schemewisetaxplan) values('GST18%',1,102,9,1,1,2,'18%',1,0,2,0,0,0)",
        "insert into taxplan(taxname,applicablefor,account,percent,taxsur,afterbefore,orderby,printname,TaxOnRate,TaxOnFree,CalculateOn,LessPerOnAmt,TAXINQTY,schemewisetaxplan) values('IGST18%',1,103,18,1,1,1,'18%',1,0,2,0,0,0)",
        "insert into taxplan(taxname,applicablefor,account,percent,taxsur,afterbefore,orderby,printname,TaxOnRate,TaxOnFree,CalculateOn,LessPerOnAmt,TAXINQTY,schemewisetaxplan) values('PGST18%',2,104,9,1,1,1,'18%',1,0,2,0,0,0)",
        "insert into taxplan(taxname,applicablefor,account,percent,taxsur,afterbefore,orderby,printname,TaxOnRate,TaxOnFree,CalculateOn,LessPerOnAmt,TAXINQTY,schemewisetaxplan) values('PGST18%',2,105,9,1,1,2,'18%',1,0,2,0,0,0)",
        "insert into taxplan(taxname,applicablefor,account,percent,taxsur,afterbefore,orderby,printname,TaxOnRate,TaxOnFree,CalculateOn,LessPerOnAmt,TAXINQTY,schemewisetaxplan) values('PIGST18%',2,106,18,1,1,1,'18%',1,0,2,0,0,0)",
        "insert into unit(unitno,unitname) values(1,'NOS')",
        "insert into product(pno1,pno,pname,prodpack,unit,gstProdCategory,itc,producttype,SaleTax,PURCHASETAX) values(1,'P1','Widget','8471',1,1,1,'G',18,18)",
        "insert into ProductServe(itemno,itemname,gstProdCategory,ITC,ProdPack) values('S1','Freight',1,'1','9965')",
        "insert into parameter2(fieldname1,FieldValue1) values('GSTREVERSEAPPLYGROSSLIMIT',0)",
        "insert into parameter2(fieldname1,FieldValue1) values('GST_ELCASHLEDGER_AC',107)",
        "insert into party(pcode,pname,accounttype) values(107,'Electronic Cash Ledger',3)",
        "insert into party(pcode,pname,accounttype) values(108,'Bank',3)",
        "insert into voucher(mno,mdate,voucherstate,narration,MOP) values('V3',#2024/04/28#,1,'GST deposit','Bank')",
        "insert into voucherdetail(mno,pcode,acctype,dramount,Cramount,mdate,paid) values('V3',107,'Dr',1000,0,#2024/04/28#,0)",
        "insert into voucherdetail(mno,pcode,acctype,dramount,Cramount,mdate,paid) values('V3',108,'Cr',0,1000,#2024/04/28#,0)",
        "insert into parameter2(fieldname1,FieldValue1) values('GSTCREDITLESSREGPARTY',1)",
        "insert into parameter2(fieldname1,FieldValue1) values('GSTCREDITLESSUNREGPARTY',1)",
        "insert into purchase(sno,invno,invdate,sdate,pcode,gross,total,ReverseChargeBasis,actualrate,orgmrp,Excise,CstSuffered) values('1','A-11',#2024/04/05#,#2024/04/05#,1,1180,1180,0,0,0,'0','0')",
        "insert into purchasedetail(sno,pno1,batchno,taxper,qtybilled,qtyfree,qtyrepl,purchaserate,mrp,discountper,productpos) values('1',1,'B1','PGST18%',10,0,0,100,150,0,1)",
        "insert into purchase(sno,invno,invdate,sdate,pcode,gross,total,ReverseChargeBasis,actualrate,orgmrp,Excise,CstSuffered) values('2','G-7',#2024/04/10#,#2024/04/10#,2,2360,2360,0,0,0,'0','0')",
        "insert into purchasedetail(sno,pno1,batchno,taxper,qtybilled,qtyfree,qtyrepl,purchaserate,mrp,discountper,productpos) values('2',1,'B2','PIGST18%',20,0,0,100,150,0,1)",
        "insert into Debit(creditno,creditdate,pcode,gross,amount,prodtax) values('D1',#2024/04/12#,1,118,118,18)",
        "insert into DebitDETAIL(creditno,pno1,batchno,taxtype,quantity,quantityfree,rate1,mrp,discountper,amount,taxamount,retinvno,retinvdate,productpos) values('D1',1,'B1','PGST18%',1,0,100,150,0,100,18,'1',#2024/04/05#,1)",
        "insert into voucher(mno,mdate,voucherstate,ReverseChargeBasis,isAdvancePayment,TotalAmt) values('V1',#2024/04/15#,2,1,0,500)",
        "insert into voucherdetail(mno,pcode,acctype,dramount,Cramount,mdate,paid) values('V1',3,'Dr',500,0,#2024/04/15#,0)",
        "insert into voucherrevchargedetail(sno,pno1,batchno,productpos,taxplan,quantity,freequantity,purchaserate,mrp,discountper,discountamount,total,taxamt,invtype,gstProdCategory) values('V1','S1','R1',1,'PGST18%',1,0,500,0,0,0,500,90,'VHR',1)",
        "insert into voucher(mno,mdate,voucherstate,isAdvancePayment,ProductCode,AdvanceAmount,AdvanceTaxAmount,AdvanceTaxOnAmount,TaxPlanAdvance) values('V2',#2024/04/18#,2,1,1,1180,180,1000,'PGST18%')",
        "insert into voucherdetail(mno,pcode,acctype,dramount,Cramount,mdate,paid) values('V2',3,'Dr',1180,0,#2024/04/18#,0)",
        "insert into advancetax(mno,accountno,invtype) values('V2',104,2)",
        "insert into money(mno,mdate,isAdvancePayment,ProductCode,AdvanceAmount,AdvanceTaxAmount,AdvanceTaxOnAmount,TaxPlanAdvance) values('M1',#2024/04/20#,1,1,2360,360,2000,'IGST18%')",
        "insert into moneydetail(mno,pcode,acctype,cramount,dramount,mdate,paid) values('M1',4,'Cr',2360,0,#2024/04/20#,0)",
        "insert into sale(invno,seriesname,csno,invdate,pcode,gross,total,TAXPLAN,TotalPks) values('S1','A','1',#2024/04/22#,4,3540,3540,'IGST18%',30)",
        "insert into SALEDETAIL(invno,pno1,batchno,TAXPER,quantity,freequantity,rate,mrp,discountper,discountrs,DisForNet,amount,netamount,productpos) values('S1',1,'B2','IGST18%',30,0,100,150,0,0,0,3000,3000,1)",
        "insert into sale(invno,seriesname,csno,invdate,pcode,gross,total,TAXPLAN,TotalPks) values('S2','A','2',#2024/04/25#,5,1180,1180,'GST18%',10)",
        "insert into SALEDETAIL(invno,pno1,batchno,TAXPER,quantity,freequantity,rate,mrp,discountper,discountrs,DisForNet,amount,netamount,productpos) values('S2',1,'B1','GST18%',10,0,100,150,0,0,0,1000,1000,1)"}

    ''' <summary>
    ''' Per-line tax figures for sales S1 and S2, purchases 1 and 2, debit note D1 and voucher V1.
    ''' Each tax is the plan's rate on the ON_AMT value (S1: 18% of 3000 = 540; D1: 9% of 100 = 9),
    ''' and each NET_SALE value is the ON_AMT value plus that one tax (S2: 1000 + 90 = 1090). These
    ''' inserts name columns that NewDatabase adds in its alter-table loop, so they run only after
    ''' that loop.
    ''' </summary>
    Private Shared ReadOnly TaxAc As String() = {
        "insert into Sale_TaxAc(invno,PNO1,BATCHNO,prodpos,[103_IGST],[103_ON_AMT_IGST],[103_NET_SALE_IGST]) values('S1',1,'B2',1,540,3000,3540)",
        "insert into Sale_TaxAc(invno,PNO1,BATCHNO,prodpos,[101_SGST],[101_ON_AMT_SGST],[101_NET_SALE_SGST],[102_CGST],[102_ON_AMT_CGST],[102_NET_SALE_CGST]) values('S2',1,'B1',1,90,1000,1090,90,1000,1090)",
        "insert into pur_TaxAc(invno,PNO1,BATCHNO,prodpos,[104_ISGST],[104_ON_AMT_ISGST],[104_NET_SALE_ISGST],[105_ICGST],[105_ON_AMT_ICGST],[105_NET_SALE_ICGST]) values('1',1,'B1',1,90,1000,1090,90,1000,1090)",
        "insert into pur_TaxAc(invno,PNO1,BATCHNO,prodpos,[106_IIGST],[106_ON_AMT_IIGST],[106_NET_SALE_IIGST]) values('2',1,'B2',1,360,2000,2360)",
        "insert into Debit_TaxAc(invno,PNO1,BATCHNO,prodpos,[104_ISGST],[104_ON_AMT_ISGST],[104_NET_SALE_ISGST],[105_ICGST],[105_ON_AMT_ICGST],[105_NET_SALE_ICGST]) values('D1',1,'B1',1,9,100,109,9,100,109)",
        "insert into VOUCHERREV_TaxAc(INVNO,PNO1,BATCHNO,prodpos,[104_ISGST],[104_ON_AMT_ISGST],[104_NET_SALE_ISGST],[105_ICGST],[105_ON_AMT_ICGST],[105_NET_SALE_ICGST]) values('V1','S1','R1',1,45,500,545,45,500,545)"}

    ''' <summary>
    ''' Builds a fresh database for one test and returns its path; any extra rows a test needs go in
    ''' afterwards through Query on the same connection.
    ''' </summary>
    Private Shared Function NewDatabase() As String
        ' A new GUID in the file name gives each call its own database in the temp folder, so one
        ' test never reads rows another test inserted.
        Dim dbPath As String = Path.Combine(Path.GetTempPath(), "gstr2_" & Guid.NewGuid().ToString("N") & ".db")
        TestFolder.CopyOperationFiles()
        mdlCommon.pmsCreateDatabase(dbPath)
        ' From here on every Query, and the explicit pmsFillTable calls below, go to this
        ' database; the previous-year test builds a second connection string by swapping dbPath
        ' inside this one.
        mdlCommon.pmsConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & dbPath
        ' The seed statements run in array order: company, states, parties, tax ledgers and plans,
        ' unit and products first, then the vouchers, purchases, notes, receipt and sales that
        ' refer to them.
        For Each s As String In Seed
            mdlCommon.pmsFillTable(s, mdlCommon.pmsConnectionString)
        Next
        ' Tax preparation: the *_TaxAc tables carry, per tax account, "<pcode>_<name>" (tax),
        ' "<pcode>_ON_AMT_<name>" (taxable) and "<pcode>_NET_SALE_<name>" for each document line.
        For Each t As String In {"Sale_TaxAc", "Credit_TaxAc", "pur_TaxAc", "Debit_TaxAc", "Purrev_TaxAc", "VOUCHERREV_TaxAc"}
            ' Six tables times six accounts times three columns gives 108 alter statements.
            ' Replace swaps every underscore, and each account name has exactly one, so
            ' "104_ISGST" yields "104_ON_AMT_ISGST" and "104_NET_SALE_ISGST". A cess ledger such
            ' as 109 is not in this list; the test that uses one adds its columns itself.
            For Each a As String In {"101_SGST", "102_CGST", "103_IGST", "104_ISGST", "105_ICGST", "106_IIGST"}
                mdlCommon.pmsFillTable("alter table " & t & " add column [" & a & "] double", mdlCommon.pmsConnectionString)
                mdlCommon.pmsFillTable("alter table " & t & " add column [" & a.Replace("_", "_ON_AMT_") & "] double", mdlCommon.pmsConnectionString)
                mdlCommon.pmsFillTable("alter table " & t & " add column [" & a.Replace("_", "_NET_SALE_") & "] double", mdlCommon.pmsConnectionString)
            Next
        Next
        ' Runs only after every column above exists, since each insert names the tax columns of
        ' its table.
        For Each s As String In TaxAc
            mdlCommon.pmsFillTable(s, mdlCommon.pmsConnectionString)
        Next
        ' The program-wide period: cdt1 and cdt2 as dates, P_Dt1 and P_Dt2 as "yyyy/MM/dd" text. A
        ' test that needs another period overwrites all four after NewDatabase returns, as the
        ' January 2025 advance test does.
        JK_ModCommonForAll.cdt1 = D1 : JK_ModCommonForAll.cdt2 = D2
        JK_ModCommonForAll.P_Dt1 = Format(D1, "yyyy/MM/dd") : JK_ModCommonForAll.P_Dt2 = Format(D2, "yyyy/MM/dd")
        ' Only the previous-year test uses the returned path, to place its second database in the
        ' same folder.
        Return dbPath
    End Function

    ''' <summary>
    ''' Runs any SQL on the current test database through the program's own helper; for inserts,
    ''' updates, alters and drops the returned table is simply ignored by the callers.
    ''' </summary>
    Private Shared Function Query(sql As String) As DataTable
        Return mdlCommon.pmsFillTable(sql, mdlCommon.pmsConnectionString)
    End Function

    ''' <summary>
    ''' Runs job with a job window, answering every modal dialog: the period dialog with April
    ''' 2024, the picker with its defaults (or pick(grid) first), the style popup with New.
    ''' </summary>
    Private Shared Function RunJob(job As Action(Of frmGSTNew), Optional pick As Action(Of JK_FrmCusparty) = Nothing) As frmGSTNew
        ' Shown modeless: the timer below answers only modal forms, so it never closes this
        ' window, which stays open for the caller to read its grid dg and label lblGSTR.
        Dim frm As New frmGSTNew
        frm.Show()
        ' Both are replaced, not cleared, at the start of each run, so afterwards they hold only
        ' this run's preview tables and message boxes; tests that compare Messages.Count after a
        ' second run on a changed database rely on this.
        Previewed = New List(Of DataTable)
        Messages = New HashSet(Of Form)
        ' Pickers that pick has already been applied to; it keeps pick from running again on a
        ' later tick while the same picker is still open.
        Dim picked As New HashSet(Of Form)
        ' A Windows Forms timer: its Tick runs on the UI thread and only while messages are
        ' pumped, so it fires while the job waits inside a modal dialog's message loop, which is
        ' exactly when a dialog needs answering.
        Dim t As New Timer With {.Interval = 50}
        ' A dialog is answered on every tick until it closes (a click that comes before the dialog
        ' can take it is ignored).
        AddHandler t.Tick, Sub()
                               ' OpenForms is copied with ToList first because closing a form
                               ' inside the loop changes the collection being walked.
                               For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                   ' Hidden and modeless forms are skipped, which leaves the job
                                   ' window itself alone.
                                   If Not f.Visible OrElse Not f.Modal Then Continue For
                                   If TypeOf f Is Sk_FrmDateDialog Then
                                       Dim dd = DirectCast(f, Sk_FrmDateDialog)
                                       ' Both pickers are set to April 2024 before OK, on every
                                       ' tick the dialog is still open; a click the dialog ignores
                                       ' is simply repeated on the next tick.
                                       dd.dtpFrom.Value = D1 : dd.dtpTo.Value = D2
                                       dd.btnOK.PerformClick()
                                   ElseIf TypeOf f Is JK_FrmCusparty Then
                                       ' picked.Add returns False for a form it already holds, so
                                       ' pick re-ticks the picker's rows only once; OK is then
                                       ' clicked on every tick until the picker closes, with the
                                       ' default ticks kept when pick is Nothing.
                                       If pick IsNot Nothing AndAlso picked.Add(f) Then pick(DirectCast(f, JK_FrmCusparty))
                                       DirectCast(f, JK_FrmCusparty).btnOK.PerformClick()
                                   ElseIf TypeOf f Is AS_FrmPopUp Then
                                       ' PopupChoice 1 clicks the first option (Old), any other
                                       ' value the second (New); tests that set 1 put it back to 2
                                       ' in a Finally so later tests get the New style.
                                       If PopupChoice = 1 Then DirectCast(f, AS_FrmPopUp).btnOption1.PerformClick() Else DirectCast(f, AS_FrmPopUp).btnOption2.PerformClick()
                                   ElseIf TypeOf f Is pmsReportViewer Then
                                       ' The preview's tables, as its grids show them.
                                       Previewed = AllControls(f).OfType(Of DataGridView)().Select(Function(g) TryCast(g.DataSource, DataTable)).Where(Function(x) x IsNot Nothing).ToList()
                                       f.Close()
                                   ElseIf f.GetType().Name.Contains("MessageBox") Then
                                       Messages.Add(f)
                                       f.Close()
                                   End If
                               Next
                           End Sub
        ' Started just before job, so even a dialog opened by the job's first statement is
        ' answered within one 50 ms tick.
        t.Start()
        Try
            job(frm)
        Finally
            ' Stopped even when job throws, so the failure reaches the test and no timer keeps
            ' clicking dialogs after this run.
            t.Stop()
        End Try
        ' The window is returned still open; callers dispose it with Using or Dispose after
        ' reading its grid and label.
        Return frm
    End Function

    ''' <summary>The tables of the last report preview RunJob closed.</summary>
    Private Shared Previewed As New List(Of DataTable)
    ''' <summary>The message boxes RunJob closed in its last run.</summary>
    Private Shared Messages As New HashSet(Of Form)
    ''' <summary>The Old (1) / New (2) style RunJob picks.</summary>
    Private Shared PopupChoice As Integer = 2

    ''' <summary>
    ''' Every descendant control, depth first, each child listed before its own children. The query
    ''' is lazy, so the tree is walked only when the caller enumerates it, inside the tick that
    ''' found the viewer.
    ''' </summary>
    Private Shared Function AllControls(c As Control) As IEnumerable(Of Control)
        Return c.Controls.Cast(Of Control)().SelectMany(Function(x) {x}.Concat(AllControls(x)))
    End Function

    ''' <summary>The grid's cells, row by row, "|" between cells.</summary>
    Private Shared Function GridRows(frm As frmGSTNew) As List(Of String)
        ' A Nothing cell value becomes "", so a blank row reads as a run of "|" alone; AdvanceRows
        ' and the cheque test drop such rows by trimming the bars.
        Return frm.dg.Rows.Cast(Of DataGridViewRow)().Select(Function(r) String.Join("|", r.Cells.Cast(Of DataGridViewCell)().Select(Function(c) If(c.Value, "").ToString))).ToList()
    End Function

    ''' <summary>
    ''' Runs job (as RunJob) with the workbook templates in the program folder's OPERATION (under the
    ''' test host that is the host's folder) and returns the files it wrote under OPERATION\GSTUPDATE.
    ''' </summary>
    Private Shared Function WrittenFiles(job As Action(Of frmGSTNew), Optional pick As Action(Of JK_FrmCusparty) = Nothing) As List(Of String)
        ' The output folder under the program folder is deleted and made again before the job
        ' runs, so the files returned are only those this job wrote.
        Dim outDir As String = Path.Combine(Application.StartupPath, "OPERATION", "GSTUPDATE")
        If Directory.Exists(outDir) Then Directory.Delete(outDir, True)
        Directory.CreateDirectory(outDir)
        ' The templates are copied after the folder reset and before the job, so a job that opens
        ' a template finds it.
        TestFolder.CopyOperationFiles()
        RunJob(job, pick).Dispose()
        ' Only files directly in GSTUPDATE are listed; a job that writes nothing yields an empty
        ' list, which the missing-company tests assert.
        Return Directory.GetFiles(outDir).ToList()
    End Function

    ''' <summary>
    ''' DirectCast needs the grid's DataSource to be a DataTable and throws for any other type; with
    ''' no DataSource it returns Nothing, which the first test checks for.
    ''' </summary>
    Private Shared Function GridTable(frm As frmGSTNew) As DataTable
        Return DirectCast(frm.dg.DataSource, DataTable)
    End Function

    <Fact>
    Public Sub Gstr2DataPreparation_All_FillsPurchasesAndDebitNote()
        ' The seed alone is enough: purchases A-11 and G-7 give PUR rows and debit note D1 gives a
        ' DEBIT row.
        NewDatabase()
        Using frm = RunJob(Sub(f) mdlGSTR.GSTR2_All(f, "All", "ALL"))
            Dim dt As DataTable = GridTable(frm)
            Assert.NotNull(dt)
            ' Distinct keeps each DocumentType value once, so the checks below only ask that each
            ' kind appears, not how many rows it has.
            Dim docs = dt.Rows.Cast(Of DataRow)().Select(Function(r) r("DocumentType").ToString).Distinct().ToList()
            Assert.Contains("PUR", docs)
            Assert.Contains("DEBIT", docs)
            ' GSTR2_All leaves "GSTR2" in the report button's Tag and a caption starting "GSTR-2
            ' (All)" in lblGSTR.
            Assert.Equal("GSTR2", frm.btnCRReport.Tag)
            Assert.StartsWith("GSTR-2 (All)", frm.lblGSTR.Text)
        End Using
    End Sub

    <Fact>
    Public Sub Gstr2DataPreparation_All_HeaderHasThePreviousQuarterTurnoverInItsColumns()
        ' March, the quarter before April: a sale of 5000 less 200 discount and a credit note of 500.
        NewDatabase()
        ' Sale S0 and credit note C0 both go to the local customer 5 in March, before the April
        ' period the rest of the seed uses.
        Query("insert into sale(invno,invdate,pcode,gross,prodwisediscount) values('S0',#2024/03/20#,5,5000,200)")
        Query("insert into credit(creditno,creditdate,pcode,gross) values('C0',#2024/03/25#,5,500)")
        RunJob(Sub(f) mdlGSTR.GSTR2_All(f, "All", "ALL")).Dispose()
        ' Columns 9 to 11 of the header's first row. The expected triple matches the sale's gross
        ' 5000, 5000 less the 500 credit note (4500) and 5000 less the 200 discount (4800).
        Assert.Equal("5000|4500|4800", String.Join("|", mdlGSTR.dtHeader.Rows(0).ItemArray.Skip(9).Take(3)))
    End Sub

    <Fact>
    Public Sub Gstr2DataPreparation_All_HeaderHasThePreviousYearTurnoverOfTheFileCompanylistNames()
        ' The previous year's file, next to the current one: a sale of 8000 less 300 discount and
        ' a credit note of 1000.
        Dim dbPath = NewDatabase()
        ' The previous year's database gets a random base name; companylist stores that name
        ' without the ".mdb" extension the file itself is given.
        Dim lastYear = "gstr2_last_" & Guid.NewGuid().ToString("N")
        Dim lastYearPath = Path.Combine(Path.GetDirectoryName(dbPath), lastYear & ".mdb")
        mdlCommon.pmsCreateDatabase(lastYearPath)
        ' Rows go into the second file through a copy of the connection string with dbPath swapped
        ' for lastYearPath; the shared connection string itself still points at this year's
        ' database.
        mdlCommon.pmsFillTable("insert into sale(invno,invdate,pcode,gross,prodwisediscount) values('L1',#2024/01/10#,5,8000,300)", mdlCommon.pmsConnectionString.Replace(dbPath, lastYearPath))
        mdlCommon.pmsFillTable("insert into credit(creditno,creditdate,pcode,gross) values('LC1',#2024/02/10#,5,1000)", mdlCommon.pmsConnectionString.Replace(dbPath, lastYearPath))
        Query("insert into companylist(companyno,datafile) values('1','" & lastYear & "')")
        RunJob(Sub(f) mdlGSTR.GSTR2_All(f, "All", "ALL")).Dispose()
        ' Columns 5 to 7 of the header row: gross 8000, 8000 less the 1000 credit note (7000) and
        ' 8000 less the 300 discount (7700).
        Assert.Equal("8000|7000|7700", String.Join("|", mdlGSTR.dtHeader.Rows(0).ItemArray.Skip(5).Take(3)))
    End Sub

    <Fact>
    Public Sub Gstr2DataPreparation_DebitNote_SupplierWithoutGstinIsB2C()
        NewDatabase()
        ' Party 9's insert leaves out bstno entirely, so the column is null, unlike the seed's
        ' Cash Supplier whose GSTIN is an empty string.
        Query("insert into party(pcode,pname,STATECODE,accounttype,partytype) values(9,'New Supplier','27',2,0)")
        Query("insert into Debit(creditno,creditdate,pcode,gross,amount,prodtax) values('D3',#2024/04/14#,9,118,118,18)")
        Query("insert into DebitDETAIL(creditno,pno1,batchno,taxtype,quantity,quantityfree,rate1,mrp,discountper,amount,taxamount,retinvno,retinvdate,productpos) values('D3',1,'B1','PGST18%',1,0,100,150,0,100,18,'1',#2024/04/05#,1)")
        ' The supplier has no bstno at all (null): its note is B2C, under its own number.
        Using frm = RunJob(Sub(f) mdlGSTR.GSTR2_All(f, "Credit / Debit Note", "DEBITCREDIT"))
            ' Single fails if the note is missing for this supplier or listed more than once.
            Dim r = GridTable(frm).Rows.Cast(Of DataRow)().Single(Function(x) x("PartyName").ToString = "New Supplier")
            Assert.Equal({"B2C", "D3"}, {r("InvoiceType").ToString, r("InvNo").ToString})
        End Using
    End Sub

    <Fact>
    Public Sub Gstr2DataPreparation_LinesThatCannotBeRead_AreSaid()
        ' The debit note D1 has no status or scheme and the bill 4 no lines: nothing to say.
        NewDatabase()
        ' Bill 4 is a purchase header with a zero total and no purchasedetail rows; the first run
        ' must still raise no message box.
        Query("insert into purchase(sno,invno,invdate,sdate,pcode,gross,total,ReverseChargeBasis,autoinc) values('4','A-12',#2024/04/06#,#2024/04/06#,1,0,0,0,4)")
        RunJob(Sub(f) mdlGSTR.GSTR2_All(f, "All", "ALL")).Dispose()
        Assert.Empty(Messages)
        ' A database without the journal reverse-charge lines: the purchase lines fail to load,
        ' and that is said.
        Query("drop table mjournalrevchargedetail")
        ' Messages holds only this second run's boxes, so a count of one means the failed load was
        ' reported exactly once.
        RunJob(Sub(f) mdlGSTR.GSTR2_All(f, "All", "ALL")).Dispose()
        Assert.Equal(1, Messages.Count)
    End Sub

    <Fact>
    Public Sub Gstr2WindowReports_B2B_ListsRegisteredSupplierInvoices()
        ' Both April purchases come from suppliers with a GSTIN: A-11 from the Maharashtra
        ' supplier and G-7 from the Gujarat one.
        NewDatabase()
        Using frm = RunJob(Sub(f) mdlGSTR.GSTR2_WindowReports(f))
            Dim dt As DataTable = GridTable(frm)
            Dim text As String = String.Join("|", dt.Rows.Cast(Of DataRow)().Select(Function(r) String.Join(";", r.ItemArray)))
            Assert.Contains("A-11", text)
            Assert.Contains("G-7", text)
            Assert.Contains("B2B", frm.lblGSTR.Text)
        End Using
    End Sub

    <Fact>
    Public Sub B2bGstr2Section_TotalsRowCountsAndSumsTheInvoicesUnderItsCaptions()
        ' The GSTR-2 B2B section with its totals row (mrflag): row 0 captions, row 1 totals.
        NewDatabase()
        ' gsthsn is shared by the report module, so its tables are cleared first, leaving none
        ' from an earlier call in the same process.
        pmsMdlGSTReports.gsthsn.Tables.Clear()
        Using dg As New DataGridView
            ' Called straight on a bare grid, outside RunJob, so no dialog is expected and none
            ' would be answered.
            pmsMdlGSTReports.MR_B2BGST2_Main(dg, "PMS", 1, mrflag:=True)
            Dim dt = DirectCast(dg.DataSource, DataTable)
            ' Worked from the seed: suppliers 2 (local and Gujarat), invoices 2, value 1180 + 2360
            ' = 3540, taxable 1000 + 2000 = 3000, and integrated tax 360 from G-7 alone. Each
            ' expected entry pairs the caption in row 0 with the total in row 1 of the same
            ' column.
            Assert.Equal({"No. of Suppliers=2", "No. of Invoices=2", "Total Invoice Value=3540.00", "Total Taxable Value=3000.00", "Total Integrated Tax Paid=360.00", "Total Availed ITC Cess=0.00"},
                         {0, 1, 3, 8, 9, 17}.Select(Function(c) dt.Rows(0)(c).ToString & "=" & dt.Rows(1)(c).ToString))
        End Using
    End Sub

    <Fact>
    Public Sub B2csGstr2Section_TotalsRowCountsAndSumsTheInvoicesUnderItsCaptions()
        ' The GSTR-2 B2C section with its totals row (mrflag): U-5 from the supplier without a GSTIN.
        NewDatabase()
        ' U-5 from the cash supplier, whose GSTIN is empty: five units at 100, so 500 taxable plus
        ' central and state tax of 9% each, 45 + 45, for 590 in all.
        Query("insert into purchase(sno,invno,invdate,sdate,pcode,gross,total,ReverseChargeBasis,actualrate,orgmrp,Excise,CstSuffered) values('5','U-5',#2024/04/09#,#2024/04/09#,3,590,590,0,0,0,'0','0')")
        Query("insert into purchasedetail(sno,pno1,batchno,taxper,qtybilled,qtyfree,qtyrepl,purchaserate,mrp,discountper,productpos) values('5',1,'B5','PGST18%',5,0,0,100,150,0,1)")
        Query("insert into pur_TaxAc(invno,PNO1,BATCHNO,prodpos,[104_ISGST],[104_ON_AMT_ISGST],[104_NET_SALE_ISGST],[105_ICGST],[105_ON_AMT_ICGST],[105_NET_SALE_ICGST]) values('5',1,'B5',1,45,500,545,45,500,545)")
        pmsMdlGSTReports.gsthsn.Tables.Clear()
        Using dg As New DataGridView
            ' Same call shape as the B2B section, with gsthsn cleared again and a grid owned by
            ' this test.
            pmsMdlGSTReports.MR_B2CSGST2_Main(dg, "PMS", 1, mrflag:=True)
            Dim dt = DirectCast(dg.DataSource, DataTable)
            ' Only U-5 is counted, so every total equals its own figures: one invoice, 590, 500
            ' and 45.
            Assert.Equal({"No. of Invoices (Of Reg Recipient)=1", "Total Invoice Value=590.00", "Total Taxable Value=500.00", "Total Central Tax Paid=45.00", "Total Availed ITC State/UT Tax=45.00"},
                         {1, 3, 7, 9, 15}.Select(Function(c) dt.Rows(0)(c).ToString & "=" & dt.Rows(1)(c).ToString))
        End Using
    End Sub

    <Fact>
    Public Sub Gstr3BTables_NetDebitNoteOutOfItc_AndListInterStateSalesPerState()
        NewDatabase()
        Dim ld As ListDictionary = Nothing
        ' The lambda stores the result in ld, declared outside the job so the assertions can read
        ' it after RunJob returns.
        Using frm = RunJob(Sub(f) ld = pmsMdlGSTReports.MR_GSTR3B(f, f.dg, f.lblGSTR, 2, New GSTR3BAutoGenerateOptions With {.FromDate = D1, .ToDate = D2}))
            ' Key "3" is read as a Boolean and must be False on the seed data.
            Assert.False(CBool(ld("3")))
            ' Key "1" holds the boxes in one row, each box a "|"-joined string under its column
            ' name. Worked for 3-1A: taxable 3000 + 1000 = 4000, IGST 540 on S1, CGST and SGST 90
            ' each on S2, cess 0.
            Dim box As DataTable = ld("1")
            ' Sales: S1 to Gujarat 3000 at IGST 18% (540), S2 local 1000 at CGST 9% + SGST 9%.
            Assert.Equal("4000|540|90|90|0", box.Rows(0)("3-1A"))
            ' ITC: IGST 360 on G-7; CGST/SGST 90 each on A-11 less 9 each on debit note D1.
            Assert.Equal("360|81|81|0", box.Rows(0)("4-A5"))
            Dim st As DataTable = ld("2")
            ' Key "2" lists inter-state supplies by state: S1 to Gujarat (code 24), 3000 taxable
            ' and 540 tax, under type "a".
            Assert.Equal({"a", "Gujarat 24", "3000", "540"}, st.Rows(0).ItemArray.Select(Function(v) v.ToString).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub GstInputOutputReport_ShowsTaxPerAccountAndNet()
        NewDatabase()
        ' One row per tax type and ledger account, found below by the Type and Tax Account
        ' columns.
        Using frm = RunJob(Sub(f) mdlGSTR.GstR_InputOutputReport(f))
            Dim dt As DataTable = GridTable(frm)
            ' Single fails when a type and account pair is missing or appears twice.
            Dim row = Function(t As String, a As String) dt.Select("Type='" & t & "' and [Tax Account]='" & a & "'").Single()
            ' 360 is G-7's integrated input tax, 18% of 2000.
            Assert.Equal(360.0, row("INPUT", "IIGST")("Tax Amount"))
            ' Sale S1 (540) and the receipt advance M1 (18% of 2000).
            Assert.Equal(900.0, row("OUTPUT", "IGST")("Tax Amount"))
        End Using
    End Sub

    <Fact>
    Public Sub GstInputOutputReport_LinesThatCannotBeRead_AreSaid()
        NewDatabase()
        ' The seed run must raise no message box.
        RunJob(Sub(f) mdlGSTR.GstR_InputOutputReport(f)).Dispose()
        Assert.Empty(Messages)
        ' Without the reverse-charge purchase lines the input and the output lines fail to load,
        ' and each preparation says so.
        Query("drop table purrevchargedetail")
        ' Messages holds only this run's boxes: two, one per preparation that reads the dropped
        ' table.
        RunJob(Sub(f) mdlGSTR.GstR_InputOutputReport(f)).Dispose()
        Assert.Equal(2, Messages.Count)
    End Sub
    <Fact>
    Public Sub Gstr3BReport_PreviewsTheBoxesAndTheInterStateTable()
        NewDatabase()
        ' Preview tables are picked by a column they contain, not by their place in Previewed,
        ' since that order follows the viewer's control tree.
        Using frm = RunJob(Sub(f) mdlGSTR.GSTR3_GSTR3BReport(f, "All"))
            Dim box As DataTable = Previewed.Single(Function(t) t.Columns.Contains("3-1A"))
            Assert.Equal("4000|540|90|90|0", box.Rows(0)("3-1A"))
            ' The inter-state table's first row is of type "a", the same row MR_GSTR3B returns
            ' under key "2".
            Assert.Equal("a", Previewed.Single(Function(t) t.Columns.Contains("3-2A")).Rows(0)("_TYPE"))
        End Using
    End Sub

    <Fact>
    Public Sub Gstr3BReport_OrdinaryRunSaysNothing_MissingCompanyRowIsSaid()
        NewDatabase()
        ' With PopupChoice at 2 the popup takes the New style; the ordinary run says nothing.
        RunJob(Sub(f) mdlGSTR.GSTR3_GSTR3BReport(f, "All")).Dispose()
        Assert.Empty(Messages)
        ' PopupChoice is shared, so the Old style run sits in a Try whose Finally puts 2 back even
        ' when the run throws.
        PopupChoice = 1
        Try
            RunJob(Sub(f) mdlGSTR.GSTR3_GSTR3BReport(f, "All")).Dispose()
        Finally
            PopupChoice = 2
        End Try
        Assert.Empty(Messages)
        ' Without the company row the home state cannot be read: that is said, and no preview.
        Query("delete from company")
        ' Previewed is replaced at the start of this run, so an empty list afterwards means this
        ' run opened no preview.
        RunJob(Sub(f) mdlGSTR.GSTR3_GSTR3BReport(f, "All")).Dispose()
        Assert.NotEmpty(Messages)
        Assert.Empty(Previewed)
    End Sub

    <Fact>
    Public Sub Gstr3BReport_CompositionSupplierNilRatedPurchaseCountsOnceIn5A()
        NewDatabase()
        ' Party 9 has a GSTIN but partytype 1, the value the Old style reads as the party's tax
        ' nature.
        Query("insert into party(pcode,pname,bstno,STATECODE,accounttype,partytype) values(9,'Composition Supplier','27GGGGG6666G1Z5','27',2,1)")
        ' Product 2 carries gstProdCategory 2 and no sale or purchase tax.
        Query("insert into product(pno1,pno,pname,prodpack,unit,gstProdCategory,itc,producttype) values(2,'P2','Rice','1006',1,2,1,'G')")
        Query("insert into purchase(sno,invno,invdate,sdate,pcode,gross,total,ReverseChargeBasis,actualrate,orgmrp,Excise,CstSuffered) values('5','N-1',#2024/04/08#,#2024/04/08#,9,1000,1000,0,0,0,'0','0')")
        ' N-1's single line has an empty tax plan and a netamount of 1000: ten units at 100.
        Query("insert into purchasedetail(sno,pno1,batchno,taxper,qtybilled,qtyfree,qtyrepl,purchaserate,mrp,discountper,productpos,netamount) values('5',2,'N1','',10,0,0,100,100,0,1,1000)")
        ' The old style reads the party's tax nature (1, composition).
        PopupChoice = 1
        Try
            Using frm = RunJob(Sub(f) mdlGSTR.GSTR3_GSTR3BReport(f, "All"))
                ' "0|1000": N-1's 1000 appears once, in the second part of 5-A, and nowhere else
                ' in that box.
                Assert.Equal("0|1000", Previewed.Single(Function(t) t.Columns.Contains("5-A")).Rows(0)("5-A"))
            End Using
        Finally
            PopupChoice = 2
        End Try
    End Sub

    <Fact>
    Public Sub Gstr3_CreditNoteSchemeWithoutPlusKeepsRate1()
        NewDatabase()
        ' A free-goods line whose scheme is a single number is valued at rate1: 1000 at CGST 9%.
        Query("insert into Credit(creditno,csno,creditdate,pcode,gross,amount) values('C1','1',#2024/04/26#,5,1180,1180)")
        ' Worked: rate1 is 1000 under GST18%, whose central part is 9%, so 1000 × 9% = 90; rate2
        ' and orgrate are 0 here, so only rate1 can give that figure.
        Query("insert into CreditDETAIL(creditno,pno1,batchno,taxtype,quantity,quantityfree,qtyrepl,rate1,rate2,orgrate,mrp,discountper,discount,amount,taxamount,retinvno,retinvdate,status,scheme) values('C1',1,'B1','GST18%',1,0,0,1000,0,0,1500,0,0,1000,180,'S2',#2024/04/25#,'F','10')")
        Using frm = RunJob(Sub(f) mdlGSTR.GSTR3_GSTR3T(f))
            ' The sales preview is found by its TableName, and it must hold exactly one CREDIT
            ' row, C1.
            Dim c1 = Previewed.Single(Function(t) t.TableName = "GSTR3_SALE").Select("Documenttype='CREDIT'").Single()
            Assert.Equal(90.0, c1("CentralTaxAmount"))
        End Using
    End Sub

    <Fact>
    Public Sub Gstr3AndGstr4_PreviewSalesAndPurchases()
        NewDatabase()
        ' GSTR-3 and GSTR-4 run in separate RunJob calls, each with its own window; Previewed is
        ' replaced by the second run before its check.
        Using frm = RunJob(Sub(f) mdlGSTR.GSTR3_GSTR3T(f))
            ' Every preview table that has a Documenttype column is read, so sales and purchases
            ' are found whether they share a table or not.
            Dim docs = Previewed.Where(Function(t) t.Columns.Contains("Documenttype")).SelectMany(Function(t) t.Rows.Cast(Of DataRow)()).Select(Function(r) r("Documenttype") & ":" & r("InvNo")).ToList()
            Assert.Contains("SALE:S1", docs)
            Assert.Contains("PUR:A-11", docs)
        End Using
        Using frm = RunJob(Sub(f) mdlGSTR.GSTR4_GSTR4(f))
            ' G-7 must appear in a previewed row of a table that has an InvNo column; tables
            ' without that column are skipped by the predicate.
            Assert.Contains(Previewed.SelectMany(Function(t) t.Rows.Cast(Of DataRow)()), Function(r) r.Table.Columns.Contains("InvNo") AndAlso r("InvNo").ToString = "G-7")
        End Using
    End Sub

    <Fact>
    Public Sub Gstr4_LinesThatCannotBeRead_AreSaid()
        ' The debit note D1 has no status or scheme and the voucher V1 no party: nothing to say.
        NewDatabase()
        ' The seed run raises no message box.
        RunJob(Sub(f) mdlGSTR.GSTR4_GSTR4(f)).Dispose()
        Assert.Empty(Messages)
        ' A database without the journal reverse-charge lines: the sale and the purchase lines
        ' both fail to load, and each says so.
        Query("drop table mjournalrevchargedetail")
        RunJob(Sub(f) mdlGSTR.GSTR4_GSTR4(f)).Dispose()
        ' Two boxes: one from the sale load and one from the purchase load, both reading the
        ' dropped table.
        Assert.Equal(2, Messages.Count)
    End Sub

    <Fact>
    Public Sub Gstr4_MissingCompanyRow_IsSaidAndNothingPreviewed()
        ' Without the company row the year start and home state cannot be read: that is said,
        ' and no preview.
        NewDatabase()
        Query("delete from company")
        ' With the company row gone, the run is expected to report it and stop before any preview.
        RunJob(Sub(f) mdlGSTR.GSTR4_GSTR4(f)).Dispose()
        Assert.NotEmpty(Messages)
        Assert.Empty(Previewed)
    End Sub

    <Fact>
    Public Sub Gstr4_AdvancePaymentsOfThePeriodIn8A_AndEarlierAdjustedOnesIn8B1()
        NewDatabase()
        ' The year starts in January. Advance V0 (March, 1000 at 18% to the local supplier) is
        ' adjusted in full against purchase 1; advance V2 is April's own.
        Query("update Company set yearfrom=#2024/01/01#")
        ' V0: 1180 paid in March, 180 tax on 1000 under PGST18%, inside the year that now starts
        ' in January but before the April period.
        Query("insert into voucher(mno,mdate,voucherstate,isAdvancePayment,ProductCode,AdvanceAmount,AdvanceTaxAmount,AdvanceTaxOnAmount,TaxPlanAdvance) values('V0',#2024/03/10#,2,1,1,1180,180,1000,'PGST18%')")
        Query("insert into voucherdetail(mno,pcode,acctype,dramount,Cramount,mdate,paid) values('V0',3,'Dr',1180,0,#2024/03/10#,0)")
        ' The adjustvalue row ties V0 to purchase 1 for its whole 1180.
        Query("insert into adjustvalue(tono,type,fromno,totype,amount,orderby) values('V0',7,'1','Purchase',1180,1)")
        Using frm = RunJob(Sub(f) mdlGSTR.GSTR4_GSTR4(f))
            ' Returns the MNO of every row of the named preview table, in table order; Single
            ' fails if that table name is missing or repeated.
            Dim mnos = Function(name As String) Previewed.Single(Function(t) t.TableName = name).Rows.Cast(Of DataRow)().Select(Function(r) r("MNO").ToString).ToArray()
            ' 8A lists only V2, paid in April; V0, paid in March and adjusted in April, appears
            ' only in 8B_1.
            Assert.Equal({"V2"}, mnos("GSTR4_8A"))
            Assert.Equal({"V0"}, mnos("GSTR4_8B_1"))
        End Using
    End Sub

    <Fact>
    Public Sub Gstr4B2B_OneRowPerRegisteredSupplierInvoiceWithTotals()
        NewDatabase()
        ' MR_PGST4 fills the window's grid directly; no picker is expected.
        Using frm = RunJob(Sub(f) pmsMdlGSTReports.MR_PGST4(f.dg, "PMS"))
            ' Totals row worked from the seed: value 1180 + 2360 = 3540, taxable 1000 + 2000 =
            ' 3000, integrated 360 on G-7, central and state 90 each on A-11.
            Dim dt As DataTable = GridTable(frm)
            ' Row 1: suppliers, invoices, value, taxable, IGST, CGST, SGST.
            Assert.Equal({"2", "2", "3540.00", "3000.00", "360.00", "90.00", "90.00"}, {0, 1, 3, 8, 9, 10, 11}.Select(Function(c) dt.Rows(1)(c).ToString).ToArray())
            ' Row 3 is A-11's line: the local supplier's GSTIN, invoice number, "N" in column 5,
            ' rate 18.00 and taxable 1000.00.
            Assert.Equal({"27BBBBB1111B1Z5", "A-11", "N", "18.00", "1000.00"}, {0, 1, 5, 7, 8}.Select(Function(c) dt.Rows(3)(c).ToString).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub B2csVr15_ExemptAndNilLessCredit_ListsNilSaleAndNetsTheTotal()
        NewDatabase()
        ' A nil-rated local sale of 1000 beside S1 (Gujarat, 3000), and a credit note of 1000 on S1.
        Query("insert into taxplan(taxname,applicablefor,account,percent,taxsur,afterbefore,orderby,printname,TaxOnRate,TaxOnFree,CalculateOn,LessPerOnAmt,TAXINQTY,schemewisetaxplan) values('NIL0%',1,101,0,1,1,1,'0%',1,0,2,0,0,0)")
        Query("insert into product(pno1,pno,pname,prodpack,unit,gstProdCategory,itc,producttype) values(2,'P2','Rice','1006',1,2,1,'G')")
        ' Walk-in has an empty GSTIN and the Maharashtra state code 27.
        Query("insert into party(pcode,pname,bstno,STATECODE,accounttype,partytype) values(9,'Walk-in','','27',1,0)")
        ' S5: ten units of P2 at 100, 1000 taxable at 0%.
        Query("insert into sale(invno,seriesname,csno,invdate,pcode,gross,total,TAXPLAN,TotalPks) values('S5','A','5',#2024/04/23#,9,1000,1000,'NIL0%',10)")
        Query("insert into SALEDETAIL(invno,pno1,batchno,TAXPER,quantity,freequantity,rate,mrp,discountper,discountrs,DisForNet,amount,netamount,productpos) values('S5',2,'R1','NIL0%',10,0,100,100,0,0,0,1000,1000,1)")
        Query("insert into Credit(creditno,csno,creditdate,pcode,gross,amount) values('C1','1',#2024/04/24#,4,1180,1180)")
        ' C1 takes 1000 of taxable value back from S1, the Gujarat customer's sale.
        Query("insert into CreditDETAIL(creditno,pno1,batchno,taxtype,quantity,quantityfree,qtyrepl,rate1,rate2,orgrate,mrp,discountper,discount,amount,taxamount,retinvno,retinvdate,status,scheme) values('C1',1,'B2','IGST18%',1,0,0,1000,0,0,1500,0,0,1000,180,'S1',#2024/04/22#,'0','')")
        ' Less Credit From B2CS, and Include Exempted & Nilrated, as MR_GST_Vr1_5 passes them.
        Using frm = RunJob(Sub(f) pmsMdlGSTReports.MR_B2CSGST_Vr1_5(f.dg, "PMS", 1, True, True))
            Dim dt As DataTable = GridTable(frm)
            ' Worked: Gujarat's 3000 from S1 less the 1000 of C1 gives 2000.
            Assert.Equal({"24-Gujarat", "2000.00"}, {dt.Rows(3)(1).ToString, dt.Rows(3)(4).ToString})
            ' Maharashtra's row is S5's 1000 of nil-rated value.
            Assert.Equal({"27-Maharashtra", "1000.00"}, {dt.Rows(4)(1).ToString, dt.Rows(4)(4).ToString})
            ' The total row is 2000 + 1000 = 3000.
            Assert.Equal("3000.00", dt.Rows(1)(4))
        End Using
    End Sub

    <Fact>
    Public Sub AdvanceAdjustedVr15_January_ListsTheAdvanceOfTheMonthsBefore()
        NewDatabase()
        ' Advance M1 (April 2024, 2000 at IGST) is adjusted in January 2025 against sale S9.
        Query("insert into sale(invno,seriesname,csno,invdate,pcode,gross,total,TAXPLAN,TotalPks) values('S9','A','9',#2025/01/15#,4,2360,2360,'IGST18%',20)")
        ' The adjustment row ties M1 to S9 for 2360.
        Query("insert into adjustvalue(tono,type,fromno,totype,amount,orderby) values('M1',11,'S9','Sale',2360,1)")
        ' NewDatabase set April 2024; all four period globals are overwritten here, after it, so
        ' the report runs on January 2025.
        JK_ModCommonForAll.cdt1 = #1/1/2025# : JK_ModCommonForAll.cdt2 = #1/31/2025#
        JK_ModCommonForAll.P_Dt1 = "2025/01/01" : JK_ModCommonForAll.P_Dt2 = "2025/01/31"
        Using frm = RunJob(Sub(f) pmsMdlGSTReports.MR_ADVANCEADJUSTED_Vr1_5(f.dg, True))
            Dim dt As DataTable = GridTable(frm)
            ' Row 3 shows M1 under Gujarat with its 2000 taxable value, though M1 itself was
            ' received in April.
            Assert.Equal({"24-Gujarat", "2000.00"}, {dt.Rows(3)(0).ToString, dt.Rows(3)(3).ToString})
        End Using
    End Sub

    <Fact>
    Public Sub Gstr9_SummaryOfOutwardInwardAndTaxPayable()
        NewDatabase()
        Dim ld As ListDictionary = Nothing
        ' MR_GSTR9FinancialYear takes the period as arguments and returns its tables in ld.
        Using frm = RunJob(Sub(f) ld = pmsMdlGSTReports.MR_GSTR9FinancialYear(f.dg, D1, D2))
            ' Key "4" is read as a Boolean and must be False on the seed data.
            Assert.False(CBool(ld("4")))
            Dim sum As DataTable = ld("1")
            ' Summary rows are found by their Pt code; Single fails on a missing or repeated code.
            Dim row = Function(pt As String) sum.Select("Pt='" & pt & "'").Single()
            ' 4A's 3000 is S1's taxable value.
            Assert.Equal(3000.0, row("4A")("Taxable Value"))
            ' 4B's central tax of 90 is S2's CGST.
            Assert.Equal(90.0, row("4B")("Central Tax"))
            ' ITC 6B: CGST 90 on A-11; 9 Tax Payable: IGST 540.
            Assert.Equal(90.0, row("6B")("Central Tax"))
            ' The payable integrated tax of 540 is S1's IGST.
            Assert.Equal(540.0, row("9")("Integrated Tax"))
        End Using
    End Sub

    <Fact>
    Public Sub Gstr9Hsn_CessLedgerAndIgstLedgerOfTwoPlans_CountedOnce()
        NewDatabase()
        ' S2 goes on SGST 9% plus a 1% cess (no central ledger), and the IGST ledger also serves
        ' a 12% plan. Purchase A-11 does the same with the input ledgers.
        For Each s In {"insert into party(pcode,pname,accounttype) values(109,'CESS',20)",
                       "insert into taxplanstructure(AccountNo,GSTTYPE,StructureName) values(109,4,'CESS')",
                       "insert into taxplan(taxname,applicablefor,account,percent,orderby) values('SGST9%',1,101,9,1)",
                       "insert into taxplan(taxname,applicablefor,account,percent,orderby) values('SGST9%',1,109,1,2)",
                       "insert into taxplan(taxname,applicablefor,account,percent,orderby) values('IGST12%',1,103,12,1)",
                       "alter table Sale_TaxAc add column [109_CESS] double", "alter table Sale_TaxAc add column [109_ON_AMT_CESS] double",
                       "update SALEDETAIL set TAXPER='SGST9%' where invno='S2'",
                       "update Sale_TaxAc set [102_CGST]=null,[102_ON_AMT_CGST]=null,[109_CESS]=10,[109_ON_AMT_CESS]=1000 where invno='S2'",
                       "insert into taxplan(taxname,applicablefor,account,percent,orderby) values('PSGST9%',2,104,9,1)",
                       "insert into taxplan(taxname,applicablefor,account,percent,orderby) values('PSGST9%',2,109,1,2)",
                       "insert into taxplan(taxname,applicablefor,account,percent,orderby) values('PIGST12%',2,106,12,1)",
                       "alter table pur_TaxAc add column [109_CESS] double", "alter table pur_TaxAc add column [109_ON_AMT_CESS] double",
                       "update purchasedetail set taxper='PSGST9%' where sno='1'",
                       "update pur_TaxAc set [105_ICGST]=null,[105_ON_AMT_ICGST]=null,[109_CESS]=10,[109_ON_AMT_CESS]=1000 where invno='1'"}
            ' The statements run in array order: ledger, structure and plans first, then the new
            ' columns, then the updates that move S2 and A-11 onto the new plans and their
            ' figures.
            Query(s)
        Next
        Dim ld As ListDictionary = Nothing
        ' Keys "2" and "3" hold the outward and inward HSN tables.
        RunJob(Sub(f) ld = pmsMdlGSTReports.MR_GSTR9FinancialYear(f.dg, D1, D2)).Dispose()
        ' HSN, taxable value, rate, integrated tax, state tax, cess.
        Dim rows = DirectCast(ld("2"), DataTable).Rows.Cast(Of DataRow)().Select(Function(r) String.Join("|", {0, 4, 6, 7, 9, 10}.Select(Function(c) r(c)))).OrderBy(Function(r) r)
        ' Sorting makes the comparison independent of row order. Worked outward: S2's 1000 now at
        ' state 9% (90) plus cess 1% (10), with no central tax; S1's 3000 at IGST 18% (540). The
        ' 12% plan on the same IGST ledger adds no third row.
        Assert.Equal({"8471|1000|9|0|90|10", "8471|3000|18|540|0|0"}, rows)
        rows = DirectCast(ld("3"), DataTable).Rows.Cast(Of DataRow)().Select(Function(r) String.Join("|", {0, 4, 6, 7, 9, 10}.Select(Function(c) r(c)))).OrderBy(Function(r) r)
        ' Inward, the same shape: A-11's 1000 at state 90 plus cess 10, and G-7's 2000 at IGST
        ' 360.
        Assert.Equal({"8471|1000|9|0|90|10", "8471|2000|18|360|0|0"}, rows)
    End Sub

    <Fact>
    Public Sub Gstr3BAndGstr9_BuyerWithNullGstinCountsAsUnregistered()
        NewDatabase()
        ' The Gujarat buyer of S1 (3000 at IGST 540) has no bstno at all (null), not ''.
        Query("update party set bstno=null where pcode=4")
        ' Three reports read the same null GSTIN in turn: the GSTR-3B preview, the tables
        ' MR_GSTR3B returns and the GSTR-9 summary.
        Using frm = RunJob(Sub(f) mdlGSTR.GSTR3_GSTR3BReport(f, "All"))
            Dim st As DataTable = Previewed.Single(Function(t) t.Columns.Contains("3-2A"))
            ' The same first row the seed gives with an empty GSTIN: type "a", Gujarat 24, 3000
            ' and 540.
            Assert.Equal({"a", "Gujarat 24", "3000", "540"}, st.Rows(0).ItemArray.Select(Function(v) v.ToString).ToArray())
        End Using
        Dim ld As ListDictionary = Nothing
        Using frm = RunJob(Sub(f) ld = pmsMdlGSTReports.MR_GSTR3B(f, f.dg, f.lblGSTR, 2, New GSTR3BAutoGenerateOptions With {.FromDate = D1, .ToDate = D2}))
            Assert.Equal({"a", "Gujarat 24", "3000", "540"}, DirectCast(ld("2"), DataTable).Rows(0).ItemArray.Select(Function(v) v.ToString).ToArray())
        End Using
        Using frm = RunJob(Sub(f) ld = pmsMdlGSTReports.MR_GSTR9FinancialYear(f.dg, D1, D2))
            ' S1's 3000 still lands in 4A.
            Assert.Equal(3000.0, DirectCast(ld("1"), DataTable).Select("Pt='4A'").Single()("Taxable Value"))
        End Using
    End Sub

    <Fact>
    Public Sub GstReport_TaxStructureHsnAdvancePaymentAndInterStateGrids()
        NewDatabase()
        Using frm = RunJob(Sub(f) mdlGSTR.GSTR_TaxStructureListReport(f))
            ' The tax structure list's row for ledger 106: name IIGST, rate 18.
            Assert.Contains("106|IIGST|18", GridRows(frm))
        End Using
        Using frm = RunJob(Sub(f) mdlGSTR.GSTR_HSNSUMMARYOUTREPORT(f))
            ' HSN 8471 out: 40 units, taxable 4000.
            Assert.StartsWith("8471|0.00|0.00|40.00|0.00||4000.00|", GridRows(frm)(0))
        End Using
        Using frm = RunJob(Sub(f) mdlGSTR.GSTR_HSNBILLCOPYINREPORT(f))
            ' First row of the inward bill copy: purchase 1, A-11 of 05-04-24 from the local
            ' supplier.
            Assert.StartsWith("1|05-04-24|A-11|05-04-24|Local Supplier|", GridRows(frm)(0))
        End Using
        Using frm = RunJob(Sub(f) mdlGSTR.GstR_AdvPaymentReportAll(f))
            ' First row of the advance payment report is receipt M1 of 20 April from the Gujarat
            ' customer.
            Assert.StartsWith("20-04-2024 00:00:00|Gujarat Customer|", GridRows(frm)(0))
        End Using
        Using frm = RunJob(Sub(f) mdlGSTR.GstR_InterstateInOut(f))
            ' First row of the inter-state report is G-7, the Gujarat supplier's purchase.
            Assert.StartsWith("G-7|", GridRows(frm)(0))
        End Using
    End Sub

    ' Transfer T1 of two lines, one of them a second product with its own HSN code.
    Private Shared ReadOnly TransferSeed As String() = {
        "insert into product(pno1,pno,pname,prodpack,unit,gstProdCategory,itc,producttype,SaleTax,PURCHASETAX) values(2,'P2','Gadget','8473',1,1,1,'G',18,18)",
        "insert into transferout(invno,seriesname,csno,invdate,pcode,gross) values('T1','A','3',#2024/04/26#,5,590)",
        "insert into transferoutdetail(invno,pno1,batchno,taxper,quantity,freequantity,repqty,rate,amount,discount,productpos) values('T1',1,'B1','GST18%',2,0,0,100,200,0,1)",
        "insert into transferoutdetail(invno,pno1,batchno,taxper,quantity,freequantity,repqty,rate,amount,discount,productpos) values('T1',2,'B3','GST18%',3,0,0,100,300,0,2)",
        "insert into Sale_TaxAc(invno,PNO1,BATCHNO,prodpos,[101_SGST],[101_ON_AMT_SGST],[101_NET_SALE_SGST],[102_CGST],[102_ON_AMT_CGST],[102_NET_SALE_CGST]) values('T1',1,'B1',1,18,200,218,18,200,218)",
        "insert into Sale_TaxAc(invno,PNO1,BATCHNO,prodpos,[101_SGST],[101_ON_AMT_SGST],[101_NET_SALE_SGST],[102_CGST],[102_ON_AMT_CGST],[102_NET_SALE_CGST]) values('T1',2,'B3',2,27,300,327,27,300,327)"}

    <Fact>
    Public Sub HsnBillCopyOut_SalesAndTransfersWithoutCreditNotes_TotalsEachBill()
        NewDatabase()
        ' The transfer rows are added on top of the seed, so T1 sits beside sales S1 and S2.
        For Each q In TransferSeed
            Query(q)
        Next
        ' The report picker always asks for credit notes, so the report without them (sales and
        ' transfers, qtype 3) is built directly.
        ' The program's OleDb stand-in shares System.Data's type names, so it is created late bound.
        Dim cn As Object = Activator.CreateInstance(GetType(mdlCommon).Assembly.GetType("System.Data.OleDb.OleDbConnection"), mdlCommon.pmsConnectionString)
        Using frm As New frmGSTNew
            frm.Show()
            ' MR_HSNBILLCOPYOUT is private and shared, so it is called through reflection with its
            ' fourteen arguments in declared order; qtype 3 is the sixth.
            GetType(pmsMdlGSTReports).GetMethod("MR_HSNBILLCOPYOUT", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).Invoke(Nothing, {frm, New DataTable, frm.dg, D1, D2, 3, cn, False, False, False, True, False, False, True})
            Dim rows = GridTable(frm).Rows.Cast(Of DataRow)().Select(Function(r) r("INVNO").ToString & "|" & r("HSNNO").ToString & "|" & r("QTY").ToString).ToList()
            ' Worked: one row per bill line, S1 30 and S2 10 units of 8471, T1 2 of 8471 and 3 of
            ' 8473. Only T1, the one bill with two lines, gets a total row, 2 + 3 = 5, and the
            ' grand total is 30 + 10 + 2 + 3 = 45; each "||" row is a blank separator.
            Assert.Equal({"S1|8471|30.00", "S2|8471|10.00", "T1|8471|2.00", "T1|8473|3.00", "|TOTAL:2|5.00", "||", "|GTOTAL|45.00", "||"}, rows)
        End Using
    End Sub

    <Fact>
    Public Sub HsnSummaryOut_SalesAndTransfersWithoutCreditNotes_TotalsTheirRows()
        NewDatabase()
        For Each q In TransferSeed
            Query(q)
        Next
        ' The report picker always asks for credit notes, so the summary without them (sales and
        ' transfers, qtype 3) is built directly, as its bill copy twin above.
        Dim cn As Object = Activator.CreateInstance(GetType(mdlCommon).Assembly.GetType("System.Data.OleDb.OleDbConnection"), mdlCommon.pmsConnectionString)
        Using frm As New frmGSTNew
            frm.Show()
            ' The same fourteen arguments as the bill copy call, against MR_HSNSUMMARYOUT.
            GetType(pmsMdlGSTReports).GetMethod("MR_HSNSUMMARYOUT", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).Invoke(Nothing, {frm, New DataTable, frm.dg, D1, D2, 3, cn, False, False, False, True, False, False, True})
            Dim rows = GridTable(frm).Rows.Cast(Of DataRow)().Select(Function(r) r("HSNNO").ToString & "|" & r("QTY").ToString & "|" & r("TAXABLE VALUE").ToString).ToList()
            ' Worked: 8471 gathers 30 + 10 + 2 = 42 units and 3000 + 1000 + 200 = 4200 taxable;
            ' 8473 is T1's 3 units and 300; the total row is 45 units and 4500.
            Assert.Equal({"8471|42.00|4200.00", "8473|3.00|300.00", "||", "TOTAL|45.00|4500.00", "||"}, rows)
        End Using
    End Sub

    <Fact>
    Public Sub Gstr2WindowReports_Cdnur_ListsUnregisteredSupplierDebitNote()
        NewDatabase()
        ' D2 goes to the cash supplier, whose GSTIN is empty, and is marked not uploaded.
        Query("insert into Debit(creditno,creditdate,pcode,gross,amount,prodtax,GSTUPLOADED) values('D2',#2024/04/14#,3,118,118,18,0)")
        Query("insert into DebitDETAIL(creditno,pno1,batchno,taxtype,quantity,quantityfree,rate1,mrp,discountper,amount,taxamount,retinvno,retinvdate,productpos) values('D2',1,'B1','PGST18%',1,0,100,150,0,100,18,'1',#2024/04/05#,1)")
        ' Row 3 of the report list is CDNUR.
        Using frm = RunJob(Sub(f) mdlGSTR.GSTR2_WindowReports(f), Sub(p) p.DataGridView1.Rows.Cast(Of DataGridViewRow)().ToList().ForEach(Sub(r) r.Cells(0).Value = (r.Index = 3)))
            Dim rows = GridTable(frm).Rows.Cast(Of DataRow)().Select(Function(r) String.Join("|", r.ItemArray)).ToList()
            ' D2's expected line: 118 = 100 taxable + 18 tax, split into 9 central and 9 state,
            ' against invoice 1 of 5 April, intra-state since the supplier and the company share
            ' state 27.
            Assert.Contains(rows, Function(r) r.StartsWith("D2|14-Apr-2024|1|05-Apr-2024|DEBIT NOTE|Intra State|B2BUR|118.00|18.00|100.00||9.00|9.00|"))
            ' Summary row: one note, against one invoice.
            Assert.Equal({"1", "1"}, {0, 2}.Select(Function(c) GridTable(frm).Rows(1)(c).ToString))
        End Using
    End Sub

    <Fact>
    Public Sub Gstr2WindowReports_CdnrAndCdnur_LinesWithoutStatusOrReturnInvoiceSayNothing_NoteLinesThatCannotBeReadAreSaid()
        ' The seed's note D1 to the registered local supplier and the note D2 to the unregistered
        ' cash supplier have no status or scheme, nor a return invoice: each is listed in its
        ' section (CDNR, row 2 of the list; CDNUR, row 3), nothing said. Without the note line
        ' table the notes cannot be read: said, where an empty section was shown.
        NewDatabase()
        ' D1 is marked not uploaded and its return invoice is cleared, so it now has no status,
        ' scheme or return invoice.
        Query("update Debit set GSTUPLOADED=0 where creditno='D1'")
        Query("update DebitDETAIL set retinvno=null, retinvdate=null where creditno='D1'")
        ' D2 goes to the unregistered cash supplier, also without a return invoice.
        Query("insert into Debit(creditno,creditdate,pcode,gross,amount,prodtax,GSTUPLOADED) values('D2',#2024/04/14#,3,118,118,18,0)")
        Query("insert into DebitDETAIL(creditno,pno1,batchno,taxtype,quantity,quantityfree,rate1,mrp,discountper,amount,taxamount,productpos) values('D2',1,'B1','PGST18%',1,0,100,150,0,100,18,1)")
        ' Builds a pick delegate that ticks only row k; CType gives the lambda the Action(Of
        ' JK_FrmCusparty) type RunJob takes.
        Dim section = Function(k As Integer) CType(Sub(p As JK_FrmCusparty) p.DataGridView1.Rows.Cast(Of DataGridViewRow)().ToList().ForEach(Sub(r) r.Cells(0).Value = (r.Index = k)), Action(Of JK_FrmCusparty))
        ' Each pair is a section's row in the report list and the start of a line expected in it:
        ' D1 under CDNR after its supplier's GSTIN, D2 at the start of a CDNUR line.
        For Each c In {(2, "27BBBBB1111B1Z5|D1|"), (3, "D2|")}
            Using frm = RunJob(Sub(f) mdlGSTR.GSTR2_WindowReports(f), section(c.Item1))
                Assert.Contains(GridRows(frm), Function(r) r.StartsWith(c.Item2))
            End Using
            ' Messages is replaced by each RunJob, so this checks each section's own run.
            Assert.Empty(Messages)
        Next
        ' With the note lines table gone, reading the notes fails in both sections.
        Query("drop table DebitDETAIL")
        For Each k In {2, 3}
            RunJob(Sub(f) mdlGSTR.GSTR2_WindowReports(f), section(k)).Dispose()
            ' Exactly one box per section run.
            Assert.Single(Messages)
        Next
    End Sub

    <Fact>
    Public Sub Gstr2WindowReports_B2bur_ListsPurchaseOfProductWithoutGstCategory()
        NewDatabase()
        ' P2's insert leaves out gstProdCategory, so its category is null.
        Query("insert into product(pno1,pno,pname,prodpack,unit,itc,producttype,SaleTax,PURCHASETAX) values(2,'P2','Gadget','8473',1,1,'G',18,18)")
        Query("insert into purchase(sno,invno,invdate,sdate,pcode,gross,total,ReverseChargeBasis,actualrate,orgmrp,Excise,CstSuffered) values('5','U-5',#2024/04/09#,#2024/04/09#,3,590,590,0,0,0,'0','0')")
        ' U-5: five units of P2 at 100, 500 taxable plus 18% = 590.
        Query("insert into purchasedetail(sno,pno1,batchno,taxper,qtybilled,qtyfree,qtyrepl,purchaserate,mrp,discountper,productpos) values('5',2,'B5','PGST18%',5,0,0,100,150,0,1)")
        ' Row 1 of the report list is B2BUR; the source picker keeps its ticks.
        Using frm = RunJob(Sub(f) mdlGSTR.GSTR2_WindowReports(f), Sub(p) If p.DataGridView1.Rows.Count > 2 Then p.DataGridView1.Rows.Cast(Of DataGridViewRow)().ToList().ForEach(Sub(r) r.Cells(0).Value = (r.Index = 1)))
            Dim rows = GridTable(frm).Rows.Cast(Of DataRow)().Select(Function(r) String.Join("|", r.ItemArray)).ToList()
            ' U-5 under the cash supplier, dated 9 April, for 590.
            Assert.Contains(rows, Function(r) r.StartsWith("Cash Supplier|U-5|09-Apr-2024|590.00|"))
        End Using
    End Sub

    <Fact>
    Public Sub Gstr2WindowReports_AdvancesAdjusted_ShowSupplyTypeAndTaxTotals()
        NewDatabase()
        ' The cash supplier, who paid advance V2, gets partytype 1.
        Query("update party set partytype=1 where pcode=3")
        ' V2 is adjusted against purchase 1 for its full 1180.
        Query("insert into adjustvalue(tono,type,fromno,totype,amount,orderby) values('V2',7,'1','Purchase',1180,1)")
        ' Row 9 of the report list is (10) advances paid/adjusted.
        Using frm = RunJob(Sub(f) mdlGSTR.GSTR2_WindowReports(f), Sub(p) p.DataGridView1.Rows.Cast(Of DataGridViewRow)().ToList().ForEach(Sub(r) r.Cells(0).Value = (r.Index = 9)))
            ' The adjusted part: tax totals under their captions, and V2 (CGST and SGST 90 each on
            ' 1000 from a local party) as an intra-state row.
            Dim rows = GridRows(frm)
            ' Tax total row: taxable 1000, IGST 0, CGST and SGST 90 each, cess 0.
            Assert.Contains("|||1000.00|0.00|90.00|90.00|0.00||", rows)
            ' Single fails if V2's state row is missing or repeated.
            Dim v2 = rows.Single(Function(r) r.StartsWith("27-Maharashtra|")).Split("|"c)
            Assert.Equal({"Intra State", "1000.00", "90.00", "Intra State"}, {1, 3, 6, 8}.Select(Function(k) v2(k)))
        End Using
    End Sub

    <Fact>
    Public Sub Gstr2WindowReports_AdvancesPaid_NoneAdjusted_EachStateAndRateWithItsOwnTax()
        ' No advance is adjusted in April. V2 (1000 from the local cash supplier) and V5 (2000 at
        ' IGST from an unregistered Gujarat supplier) each make a group with its own tax.
        NewDatabase()
        ' Supplier 6 is in Gujarat with an empty GSTIN.
        Query("insert into party(pcode,pname,bstno,STATECODE,accounttype,partytype) values(6,'Gujarat Cash Supplier','','24',2,0)")
        ' V5: 2360 paid, 360 IGST at 18% of 2000 under PIGST18%.
        Query("insert into voucher(mno,mdate,voucherstate,isAdvancePayment,ProductCode,AdvanceAmount,AdvanceTaxAmount,AdvanceTaxOnAmount,TaxPlanAdvance) values('V5',#2024/04/19#,2,1,1,2360,360,2000,'PIGST18%')")
        Query("insert into voucherdetail(mno,pcode,acctype,dramount,Cramount,mdate,paid) values('V5',6,'Dr',2360,0,#2024/04/19#,0)")
        ' An advance tax row for V5 on the IIGST ledger 106, as the seed has for V2 on ledger 104.
        Query("insert into advancetax(mno,accountno,invtype) values('V5',106,2)")
        Using frm = RunJob(Sub(f) mdlGSTR.GSTR2_WindowReports(f), Sub(p) p.DataGridView1.Rows.Cast(Of DataGridViewRow)().ToList().ForEach(Sub(r) r.Cells(0).Value = (r.Index = 9)))
            Dim rows = GridRows(frm)
            ' The Gujarat group holds only integrated tax, 18% of 2000 = 360.
            Assert.Contains("24-Gujarat|Inter State|18.00|2000.00|360.00||||Inter State|", rows)
            ' The Maharashtra group holds V2's central and state tax, 9% of 1000 = 90 each.
            Assert.Contains("27-Maharashtra|Intra State|18.00|1000.00||90.00|90.00||Intra State|", rows)
        End Using
    End Sub

    <Fact>
    Public Sub ReverseChargeReport_ListsReverseChargePurchaseLine()
        NewDatabase()
        ' RC-1 from the cash supplier on reverse charge: 500 for five units.
        Query("insert into purchase(sno,invno,invdate,sdate,pcode,gross,total,ReverseChargeBasis,ReverseChargeBasisAmount) values('3','RC-1',#2024/04/08#,#2024/04/08#,3,500,500,1,500)")
        ' Its line under PGST18%: 90 tax, 45 state plus 45 central.
        Query("insert into purrevchargedetail(sno,UIDNO,revdate,pno1,batchno,productpos,taxplan,quantity,freequantity,purchaserate,mrp,discountper,discountamount,total,taxamt) values('3','RC/1',#2024/04/08#,1,'RB',1,'PGST18%',5,0,100,0,0,0,500,90)")
        ' RC-2: two units for 200 under PIGST18%, 36 integrated tax.
        Query("insert into purchase(sno,invno,invdate,sdate,pcode,gross,total,ReverseChargeBasis,ReverseChargeBasisAmount) values('4','RC-2',#2024/04/16#,#2024/04/16#,3,200,200,1,200)")
        Query("insert into purrevchargedetail(sno,UIDNO,revdate,pno1,batchno,productpos,taxplan,quantity,freequantity,purchaserate,mrp,discountper,discountamount,total,taxamt) values('4','RC/2',#2024/04/16#,1,'RB',1,'PIGST18%',2,0,100,0,0,0,200,36)")
        Query("insert into parameter(LocalTaxName,CentralTaxName) values('TIN','CST')")
        ' The cash supplier gets an address and city, which must show on the RC-1 line and stay
        ' blank on the total row.
        Query("update party set address1='Shop 3',city='Nashik' where pcode=3")
        ' The picker keeps its preset PURCHASE tick and all tax accounts.
        Using frm = RunJob(Sub(f) mdlGSTR.GstR_ReverseChargeReport(f))
            ' A line starts with its unique number, then the purchase number.
            Assert.StartsWith("RC/1|RC-1|", GridRows(frm)(0))
            ' Cell 3 is "PUR-" joined to the purchase's sno, 3.
            Assert.Equal("PUR-3", frm.dg.Rows(0).Cells(3).Value)
            ' INV DATE, REC DT, party and amount; then the ISGST (104) and ICGST (105) groups at cells
            ' 35 and 40: PUR VAL, NET PUR, ON AMT (none for GSTTYPE 0), tax 9% of 500, ON AMT+.
            Dim c = frm.dg.Rows(0).Cells
            ' Both dates are RC-1's 8 April, the party is the cash supplier and the amount is its
            ' 500.
            Assert.Equal({"08-04-24", "08-04-24", "Cash Supplier", "500.00"}, {2, 4, 5, 13}.Select(Function(k) CStr(c(k).Value)))
            Assert.Equal({"500.00", "500.00", "0.00", "45.00", "545.00", "500.00", "500.00", "500.00", "45.00", "545.00"}, Enumerable.Range(35, 10).Select(Function(k) CStr(c(k).Value)))
            ' Each title over its value: ADDRESS, CITY, PURCHASE, the ISGST / IIGST tax, TAX(T), CGST.
            Dim titled = Function(r As Integer) {6, 7, 13, 38, 48, 57, 62}.Select(Function(k) frm.dg.Columns(k).HeaderText & "=" & CStr(frm.dg.Rows(r).Cells(k).Value))
            ' Worked for RC-1: ISGST 45 and CGST 45 are each 9% of 500, IIGST is 0 and the tax
            ' total is 90.
            Assert.Equal({"ADDRESS=Shop 3", "CITY=Nashik", "PURCHASE=500.00", "ISGST=45.00", "IIGST=0.00", "TAX(T)=90.00", "CGST=45.00"}, titled(0))
            Assert.StartsWith("RC/2|RC-2|", GridRows(frm)(1))
            ' Worked for the total row: purchase 500 + 200 = 700, ISGST 45 from RC-1 only, IIGST
            ' 36 from RC-2, tax 90 + 36 = 126; no address or city.
            Assert.Equal({"ADDRESS=", "CITY=", "PURCHASE=700.00", "ISGST=45.00", "IIGST=36.00", "TAX(T)=126.00", "CGST=45.00"}, titled(2))
            ' Cell 1 counts the two lines and cell 64 totals the integrated tax, 36.
            Assert.Equal({"G TOTAL : 2", "36.00"}, {1, 64}.Select(Function(k) CStr(frm.dg.Rows(2).Cells(k).Value)))
            ' Two lines plus the total row, with no blank or extra row.
            Assert.Equal(3, frm.dg.Rows.Count)
        End Using
    End Sub

    ' Advances with a cash (accounttype 16) line: voucher V2 (open) and V4 (600 adjusted against
    ' purchase 1), receipt M1 (open) and 12 (1000 adjusted against sale S2).
    Private Shared ReadOnly AdvanceSeed As String() = {
        "insert into party(pcode,pname,accounttype) values(109,'Cash',16)",
        "update voucher set MOP='C' where mno='V2'",
        "insert into voucherdetail(mno,pcode,acctype,dramount,Cramount,mdate,paid) values('V2',109,'Cr',0,1180,#2024/04/18#,0)",
        "insert into voucher(mno,mdate,voucherstate,isAdvancePayment,MOP,narration) values('V4',#2024/04/19#,2,1,'C','adv V4')",
        "insert into voucherdetail(mno,pcode,acctype,dramount,Cramount,mdate,paid) values('V4',1,'Dr',1000,0,#2024/04/19#,600)",
        "insert into voucherdetail(mno,pcode,acctype,dramount,Cramount,mdate,paid) values('V4',109,'Cr',0,1000,#2024/04/19#,0)",
        "insert into adjustvalue(tono,type,fromno,totype,amount,orderby) values('V4',7,'1','Purchase',600,1)",
        "update [money] set MOP='C' where mno='M1'",
        "insert into moneydetail(mno,pcode,acctype,cramount,dramount,mdate,paid) values('M1',109,'Dr',0,2360,#2024/04/20#,0)",
        "insert into [money](mno,mdate,isAdvancePayment,MOP,narration) values('12',#2024/04/21#,1,'C','adv 12')",
        "insert into moneydetail(mno,pcode,acctype,cramount,dramount,mdate,paid) values('12',5,'Cr',1180,0,#2024/04/21#,1000)",
        "insert into moneydetail(mno,pcode,acctype,cramount,dramount,mdate,paid) values('12',109,'Dr',0,1180,#2024/04/21#,0)",
        "insert into adjustvalue(tono,type,fromno,totype,amount,orderby) values('12',11,'S2','Distribution',1000,1)"}

    ''' <summary>The non-blank grid rows of each job, in order, on the advance data.</summary>
    Private Shared Function AdvanceRows(ParamArray jobs As Action(Of frmGSTNew)()) As List(Of List(Of String))
        ' Each call gets a fresh database with AdvanceSeed on top of the seed, then runs every job
        ' on that same data in turn.
        NewDatabase()
        For Each q In AdvanceSeed
            Query(q)
        Next
        ' Jobs run one after another in array order, and the result lists keep that order.
        Return jobs.Select(Function(job)
                               ' The Return inside Using reads the rows before the window is
                               ' disposed.
                               Using frm = RunJob(job)
                                   ' Rows whose cells are all blank are dropped.
                                   Return GridRows(frm).Where(Function(r) r.Trim("|"c) <> "").ToList()
                               End Using
                           End Function).ToList()
    End Function

    <Fact>
    Public Sub AdvanceReceiptReports_ShowAdvanceAdjustmentAndModeAmount()
        ' Three jobs on one database: adjusted, unadjusted and all.
        Dim g = AdvanceRows(Sub(f) mdlGSTR.GstR_AdvanceReceiptReportAdjusted(f), Sub(f) mdlGSTR.GstR_AdvanceReceiptReportUnAdjusted(f), Sub(f) mdlGSTR.GstR_AdvanceReceiptReportAll(f))
        Dim v2 As String = "18-04-2024 00:00:00|Cash Supplier|V2|1180|Cash|||||||||1180||||"
        ' V4 (1000 paid in cash) was adjusted 600 against purchase 1, shown as D1 with that
        ' purchase's date of 5 April and V4's narration.
        Dim v4 As String = "19-04-2024 00:00:00|Local Supplier|V4|1000|Cash|||D1|05-04-2024|600|adv V4|||1000||||"
        ' Adjusted lists only V4; unadjusted only V2, which has no adjustvalue row; all lists
        ' both, V2 first.
        Assert.Equal({v4}, g(0))
        Assert.Equal({v2}, g(1))
        Assert.Equal({v2, v4}, g(2))
    End Sub

    <Fact>
    Public Sub AdvancePaymentReports_ShowAdvanceAdjustmentAndModeAmount()
        Dim g = AdvanceRows(Sub(f) mdlGSTR.GstR_AdvPaymentReportAdjusted(f), Sub(f) mdlGSTR.GstR_AdvPaymentReportUnAdjusted(f), Sub(f) mdlGSTR.GstR_AdvPaymentReportAll(f))
        ' M1 (2360 in cash from the Gujarat customer) is shown with "MRT-" before its number.
        Dim m1 As String = "20-04-2024 00:00:00|Gujarat Customer|MRT-M1|2360|Cash|||||||||2360||||"
        ' Receipt 12 was adjusted 1000 against sale S2, shown as DS2 with S2's date of 25 April.
        Dim m12 As String = "21-04-2024 00:00:00|Local Customer|MRT-12|1180|Cash|||DS2|25-04-2024|1000|adv 12|||1180||||"
        ' Adjusted lists only 12, unadjusted only M1, all both.
        Assert.Equal({m12}, g(0))
        Assert.Equal({m1}, g(1))
        Assert.Equal({m1, m12}, g(2))
    End Sub

    <Fact>
    Public Sub AdvancePaymentReports_ChequeReceipt_PutsItsAmountInChequeColumn()
        NewDatabase()
        ' The extra update turns M1 and receipt 12 into cheque receipts CH1 of 20 April.
        For Each q In AdvanceSeed.Concat({"update [money] set MOP='H', MOPNO='CH1', MOPDATE=#2024/04/20# where mno in ('M1','12')"})
            Query(q)
        Next
        ' Built inline rather than through AdvanceRows, which seeds without that update; each job
        ' is run and its blank rows dropped the same way.
        Dim g = {Sub(f As frmGSTNew) mdlGSTR.GstR_AdvPaymentReportAdjusted(f), Sub(f As frmGSTNew) mdlGSTR.GstR_AdvPaymentReportUnAdjusted(f), Sub(f As frmGSTNew) mdlGSTR.GstR_AdvPaymentReportAll(f)}.Select(
            Function(job)
                Using frm = RunJob(job)
                    Return GridRows(frm).Where(Function(r) r.Trim("|"c) <> "").ToList()
                End Using
            End Function).ToList()
        ' The mode reads "Chq." with the cheque number and date, and the amount sits in a later
        ' column than in the cash run.
        Dim m1 As String = "20-04-2024 00:00:00|Gujarat Customer|MRT-M1|2360|Chq.|CH1|20-04-2024 00:00:00||||||||2360|||"
        Dim m12 As String = "21-04-2024 00:00:00|Local Customer|MRT-12|1180|Chq.|CH1|20-04-2024 00:00:00|DS2|25-04-2024|1000|adv 12||||1180|||"
        Assert.Equal({m12}, g(0))
        Assert.Equal({m1}, g(1))
        Assert.Equal({m1, m12}, g(2))
    End Sub

    <Fact>
    Public Sub AdvanceReports_AdvanceAdjustedAgainstTwoBillsAndATransfer_MarkOnlyTheBillsWithD()
        ' Advance V4 is also adjusted against purchase 2 and transfer-in T5, receipt 12 against sale
        ' S1 and transfer-out T9: a transfer is listed by its number alone.
        NewDatabase()
        ' Two more adjustments each for V4 and receipt 12; orderby places them after the seed's
        ' first ones.
        For Each q In AdvanceSeed.Concat({
            "insert into adjustvalue(tono,type,fromno,totype,amount,orderby) values('V4',7,'2','Purchase',300,2)",
            "insert into adjustvalue(tono,type,fromno,totype,amount,orderby) values('V4',7,'T5','TransferIn',50,3)",
            "insert into adjustvalue(tono,type,fromno,totype,amount,orderby) values('12',11,'S1','Distribution',150,2)",
            "insert into adjustvalue(tono,type,fromno,totype,amount,orderby) values('12',11,'T9','TransferOut',30,3)"})
            Query(q)
        Next
        ' Finds the one row whose cells include the voucher number and returns its cells 7 to 9:
        ' the bill numbers, their dates and the amounts.
        Dim agtInv = Function(job As Action(Of frmGSTNew), mno As String)
                         Using frm = RunJob(job)
                             Return GridRows(frm).Single(Function(r) r.Contains("|" & mno & "|")).Split("|"c).Skip(7).Take(3).ToArray()
                         End Using
                     End Function
        For Each job In {Sub(f As frmGSTNew) mdlGSTR.GstR_AdvanceReceiptReportAdjusted(f), Sub(f As frmGSTNew) mdlGSTR.GstR_AdvanceReceiptReportAll(f)}
            ' Worked: purchase 1 as D1 dated 5 April for 600, purchase 2 as D2 dated 10 April for
            ' 300, and T5 with no date for 50; 600 + 300 + 50 = 950 of V4's 1000.
            Assert.Equal({"D1,D2,T5", "05-04-2024,10-04-2024,", "600,300,50"}, agtInv(job, "V4"))
        Next
        For Each job In {Sub(f As frmGSTNew) mdlGSTR.GstR_AdvPaymentReportAdjusted(f), Sub(f As frmGSTNew) mdlGSTR.GstR_AdvPaymentReportAll(f)}
            ' Sale S2 as DS2 for 1000, S1 as DS1 dated 22 April for 150, and T9 with no date for
            ' 30.
            Assert.Equal({"DS2,DS1,T9", "25-04-2024,22-04-2024,", "1000,150,30"}, agtInv(job, "MRT-12"))
        Next
    End Sub

    <Fact>
    Public Sub ElectronicCreditLedger_CreditsItcAndDebitsSetOffPerAccount()
        NewDatabase()
        ' This ledger leaves its rows in temp4, which the test reads while the window is still
        ' open.
        Using frm = RunJob(Sub(f) mdlGSTR.GstR_ElectronicCreditLedgerOfRegisteredPerson(f))
            ' val(InvNo) sorts by the number in InvNo rather than by its text.
            Dim t4 As DataTable = Query("select string2, string3, string4, double1, double5 from temp4 order by val(InvNo)")
            Dim first As DataRow = t4.Select("string3='IIGST'").First()
            ' The first IIGST row is the ITC credit of 360 on G-7.
            Assert.Equal({"ITC Availed", "Cr", "360"}, {first("string2"), first("string4"), first("double5")}.Select(Function(v) v.ToString).ToArray())
            ' A tax set-off row on IGST for 540, S1's output tax.
            Assert.Contains(t4.Rows.Cast(Of DataRow)(), Function(r) r("string2").ToString = "Tax Set Off" And r("string3").ToString = "IGST" And Val(r("double1").ToString) = 540)
        End Using
        ' The cash ledger run next previews only its own row: the deposit V3.
        RunJob(Sub(f) mdlGSTR.GstR_ElectronicCashLedger(f)).Dispose()
        ' temp4 now holds only the cash ledger's row: the deposit V3 with its narration.
        Assert.Equal({"V3|GST deposit"}, Query("select InvNo, string6 from temp4").Rows.Cast(Of DataRow)().Select(Function(r) r(0) & "|" & r(1)))
    End Sub

    <Fact>
    Public Sub ElectronicCashLedger_EntryWithOnlyAPenaltyLine_NamesNoParty()
        NewDatabase()
        ' The penalty liability head is account 109.
        Query("insert into parameter2(fieldname1,FieldValue1) values('GST_PENALTY_AC_LIABILITY',109)")
        Query("insert into party(pcode,pname,accounttype) values(109,'GST Penalty',3)")
        Query("insert into voucher(mno,mdate,voucherstate,narration,MOP) values('V4',#2024/04/29#,1,'Penalty paid','Bank')")
        Query("insert into voucherdetail(mno,pcode,acctype,dramount,Cramount,mdate,paid) values('V4',107,'Cr',0,200,#2024/04/29#,0)")
        ' V4 moves 200 out of the electronic cash ledger 107 onto the penalty head.
        Query("insert into voucherdetail(mno,pcode,acctype,dramount,Cramount,mdate,paid) values('V4',109,'Dr',200,0,#2024/04/29#,0)")
        ' The cash ledger's rows are read from temp4 afterwards, ordered by InvNo.
        RunJob(Sub(f) mdlGSTR.GstR_ElectronicCashLedger(f)).Dispose()
        ' V3's other line is the bank; V4's is the penalty head, which is a tax column, not a party.
        Assert.Equal({"V3|Bank", "V4|"}, Query("select InvNo, string11 from temp4 order by InvNo").Rows.Cast(Of DataRow)().Select(Function(r) r(0) & "|" & r(1)))
    End Sub

    <Fact>
    Public Sub ElectronicCashLedger_PenaltyHeadCreditOpening_IsItsBalanceOnTheFirstDay()
        NewDatabase()
        Query("insert into parameter2(fieldname1,FieldValue1) values('GST_PENALTY_AC_LIABILITY',109)")
        ' The penalty head opens with a 500 credit and no debit.
        Query("insert into party(pcode,pname,accounttype,dropening,cropening) values(109,'GST Penalty',3,0,500)")
        ' No entry touches account 109, so only its opening counts.
        RunJob(Sub(f) mdlGSTR.GstR_ElectronicCashLedger(f)).Dispose()
        ' The period starts on the first day of the year, so the penalty head's balance is its
        ' credit opening of 500, shown as a liability.
        Assert.Equal({"V3|-500"}, Query("select InvNo, double8 from temp4").Rows.Cast(Of DataRow)().Select(Function(r) r(0) & "|" & r(1)))
    End Sub

    <Fact>
    Public Sub ElectronicCashLedger_PenaltyBookedBeforeThePeriod_IsThePenaltyHeadBalance_WithoutEntriesAdjustedAgainstUnpostedTransfers()
        ' Before the period the penalty head has a voucher credit of 300 (V4), a receipt credit of
        ' 300 (M5) adjusted against transfer-out T5 and a payment debit of 200 (V5) adjusted against
        ' transfer-in T6; neither transfer is posted in accounts, so M5 and V5 are left out as well.
        NewDatabase()
        ' The year starts in March, so the March entries below fall inside the year but before the
        ' April period.
        Query("update Company set yearfrom=#2024/03/01#")
        Query("insert into parameter2(fieldname1,FieldValue1) values('GST_PENALTY_AC_LIABILITY',109)")
        Query("insert into party(pcode,pname,accounttype) values(109,'GST Penalty',3)")
        Query("insert into voucher(mno,mdate,voucherstate,narration,MOP) values('V4',#2024/03/20#,1,'Penalty booked','Bank')")
        ' V4 credits the head 300; of the three entries it is the only one kept.
        Query("insert into voucherdetail(mno,pcode,acctype,dramount,Cramount,mdate,paid) values('V4',109,'Cr',0,300,#2024/03/20#,0)")
        Query("insert into voucherdetail(mno,pcode,acctype,dramount,Cramount,mdate,paid) values('V4',108,'Dr',300,0,#2024/03/20#,0)")
        Query("insert into money(mno,mdate) values('M5',#2024/03/21#)")
        Query("insert into moneydetail(mno,pcode,acctype,cramount,dramount,mdate,paid) values('M5',109,'Cr',300,0,#2024/03/21#,0)")
        Query("insert into transferout(invno,invdate,pcode,postinginaccount) values('T5',#2024/03/21#,5,false)")
        ' M5 is adjusted against T5, which is not posted in accounts.
        Query("insert into adjustvalue(tono,type,fromno,totype,amount,orderby) values('T5',11,'M5','TransferOut',300,1)")
        Query("insert into voucher(mno,mdate,voucherstate,narration,MOP) values('V5',#2024/03/22#,2,'Branch paid','Bank')")
        Query("insert into voucherdetail(mno,pcode,acctype,dramount,Cramount,mdate,paid) values('V5',109,'Dr',200,0,#2024/03/22#,0)")
        Query("insert into transferin(invno,invdate,pcode,postinginaccount) values('T6',#2024/03/22#,1,false)")
        ' V5 is adjusted against T6, also not posted.
        Query("insert into adjustvalue(tono,type,fromno,totype,amount,orderby) values('T6',7,'V5','TransferIn',200,1)")
        RunJob(Sub(f) mdlGSTR.GstR_ElectronicCashLedger(f)).Dispose()
        ' Worked: only V4's 300 credit counts, giving -300; counting M5 and V5 as well would give
        ' -300 - 300 + 200 = -400.
        Assert.Equal({"V3|-300"}, Query("select InvNo, double8 from temp4").Rows.Cast(Of DataRow)().Select(Function(r) r(0) & "|" & r(1)))
        ' Leaving those entries out raises no message box.
        Assert.Empty(Messages)
    End Sub

    <Fact>
    Public Sub ElectronicCashLedger_PenaltyHeadBalanceThatCannotBeSummed_IsSaid()
        ' The year starts before the period, so the penalty head's balance sums its earlier lines;
        ' on a database without the footer lines that sum fails, and that is said.
        NewDatabase()
        ' A March year start makes the run sum the head's lines before the period.
        Query("update Company set yearfrom=#2024/03/01#")
        Query("insert into parameter2(fieldname1,FieldValue1) values('GST_PENALTY_AC_LIABILITY',109)")
        Query("insert into party(pcode,pname,accounttype) values(109,'GST Penalty',3)")
        ' The footer lines table is dropped so that sum fails.
        Query("drop table footerdetail")
        RunJob(Sub(f) mdlGSTR.GstR_ElectronicCashLedger(f)).Dispose()
        ' One box, for the failed sum.
        Assert.Equal(1, Messages.Count)
    End Sub

    <Fact>
    Public Sub Gstr3BExcelUtilityAuto_WritesTheBoxesOnTheGstr3BSheet()
        NewDatabase()
        ' The Auto job takes its period from the options instead of asking.
        Dim files = WrittenFiles(Sub(f) mdlGSTR.GSTR3_GSTR3BExcelUtility_Auto(f, New GSTR3BAutoGenerateOptions With {.FromDate = D1, .ToDate = D2}))
        ' The workbook is found by its name prefix, which carries D2 as 30Apr24.
        Dim rows = Sheet(files.Single(Function(f) Path.GetFileName(f).StartsWith("GSTR3B_EXCEL_SHEET_30Apr24")), "GSTR-3B")
        ' The box row as in the preview: 4000, 540, 90, 90, 0.
        Assert.Contains(rows, Function(r) r.StartsWith("4000|540|90|90|0|"))
        ' The inter-state row: Gujarat, 3000, 540.
        Assert.Contains(rows, Function(r) r.StartsWith("a|Gujarat 24|3000|540|"))
    End Sub

    <Fact>
    Public Sub Gstr3BExcelUtility_AsksThePeriod_AndWritesTheBoxes()
        NewDatabase()
        ' This job asks for the period, and RunJob answers with April 2024.
        Dim files = WrittenFiles(Sub(f) mdlGSTR.GSTR3_GSTR3BExcelUtility(f))
        Dim rows = Sheet(files.Single(Function(f) Path.GetFileName(f).StartsWith("GSTR3B_EXCEL_SHEET_30Apr24")), "GSTR-3B")
        Assert.Contains(rows, Function(r) r.StartsWith("4000|540|90|90|0|"))
    End Sub

    <Fact>
    Public Sub Gstr9GenerateExcel_OldStyle_WritesOutwardItcAndHsnSheets()
        NewDatabase()
        ' Old style for this block, put back to New in the Finally.
        PopupChoice = 1
        Try
            ' The Old style writes PMSGstr9_April2024.xlsm, found by exact name.
            Dim file = WrittenFiles(Sub(f) mdlGSTR.GSTR9_GenerateExcelForOfflineUtility(f)).Single(Function(f) Path.GetFileName(f) = "PMSGstr9_April2024.xlsm")
            ' 4B's 1000 taxable with 90 and 90 is S2.
            Assert.Contains(Sheet(file, "4 Outward"), Function(r) r.StartsWith("4B|") And r.Contains("|1000|90|90|"))
            Assert.Contains(Sheet(file, "6 ITC availed"), Function(r) r.StartsWith("6B|"))
            Assert.Contains(Sheet(file, "17 HSN Outward"), Function(r) r.StartsWith("8471|"))
        Finally
            PopupChoice = 2
        End Try
        ' New style (v1.2 tool): each HSN value sits under the heading that names it.
        Dim v12 = WrittenFiles(Sub(f) mdlGSTR.GSTR9_GenerateExcelForOfflineUtility(f)).Single(Function(f) Path.GetFileName(f).StartsWith("PMSGstr9(v1.2)"))
        ' Each entry is a sheet name, then the expected taxable value and integrated tax.
        For Each s In {"17 HSN Outward|4000|540", "18 HSN Inward|3000|360"}
            Dim t = Microsoft.Office.Interop.Excel.ExcelStandInReader.ReadSheetAsTable(v12, s.Split("|"c)(0))
            ' The expected triple appends the 18% rate: outward 3000 + 1000 = 4000 with S1's 540;
            ' inward 1000 + 2000 = 3000 with G-7's 360.
            Assert.Equal(s.Split("|"c).Skip(1).Append("18"), {"Total Taxable value (₹)*", "Integrated Tax (₹)", "Rate of Tax (%)*"}.Select(Function(c) t.Rows(0)(c).ToString))
        Next
    End Sub

    ''' <summary>The rows of a tool workbook's sheet, each as its values under the headings heads, "|" between.</summary>
    Private Shared Function Under(file As String, name As String, ParamArray heads As String()) As List(Of String)
        ' Reads the sheet as a table whose columns are its headings; a heading missing from the
        ' sheet makes the DataRow indexer throw.
        Return Microsoft.Office.Interop.Excel.ExcelStandInReader.ReadSheetAsTable(file, name).Rows.Cast(Of DataRow)() _
            .Select(Function(r) String.Join("|", heads.Select(Function(h) r(h).ToString))).ToList()
    End Function

    ' Sale S1 goes by road in a vehicle, the product names its sale tax plans, suppliers 1 and 2 are
    ' flagged as suppliers, and S1's transporter is in the transport master.
    Private Shared ReadOnly ToolSeed As String() = {
        "update sale set transport='Fast Movers',TransModeNo=1,VehicleNo='MH12AB1234',PartyDistanceInKM=150 where invno='S1'",
        "update product set SaleTax='GST18%',SaleTaxRetail='IGST18%' where pno1=1",
        "update party set Supplier=-1 where pcode in (1,2)",
        "insert into TransportMaster(transId,Transportname,statecode,phone1) values('27TRANS1234T1Z5','Fast Movers','27','9000000000')"}

    <Fact>
    Public Sub EInvoiceFormB_ListsTheB2BInvoiceAndItsLines()
        NewDatabase()
        Dim grid As List(Of String) = Nothing
        ' The grid is copied inside the job because WrittenFiles disposes the window once the job
        ' returns.
        Dim file As String = WrittenFiles(Sub(f)
                                              mdlGSTR.MRV_EInvoicingSystemFormB(f)
                                              grid = GridRows(f)
                                          End Sub).Single(Function(f) Path.GetFileName(f) = "EInvoice_FormB_April2024.xls")
        ' Row 1 is the title, row 2 the headings.
        Dim cols = Function(sh As String, heads As String())
                       ' The first sheet row gives the headings; each later row's cells are picked
                       ' by a heading's position in it.
                       Dim h As String() = Sheet(file, sh)(0).Split("|"c)
                       Return Sheet(file, sh).Skip(1).Select(Function(r) String.Join("|", heads.Select(Function(x) r.Split("|"c)(Array.IndexOf(h, x))))).ToList()
                   End Function
        ' Only S2, whose buyer has a GSTIN: 1000 taxable, 90 central tax, 1180 in all.
        Assert.Equal({"S2|27DDDDD3333D1Z5|1000|90|1180"}, cols("Invoice", {"Document Number *", "Buyer GSTIN *", "Total Taxable value *", "Cgst Amt", "Total Invoice value *"}))
        ' Format turns "/" into the current culture's date separator, so the expected date is
        ' built the same way rather than written as text.
        Assert.Equal({Format(#4/25/2024#, "dd/MM/yyyy")}, cols("Invoice", {"Document Date (DD/MM/YYYY) *"}))
        ' S2's one line: Widget, ten units, 1000 taxable.
        Assert.Equal({"S2|Widget|10|1000"}, cols("Items", {"Document Number *", "Product Description", "Quantity *", "Taxable value *"}))
        Assert.Equal(1, grid.Count)
        ' The grid's single row starts with B2B and a tax invoice for S2.
        Assert.StartsWith("B2B|No||No|Tax Invoice|S2|", grid(0))
    End Sub

    <Fact>
    Public Sub EInvoiceFormB_StructureNameWithSpaceAndNoIgstStructure_ListsTheInvoiceAndItsLines()
        NewDatabase()
        ' The central structure's name now holds a space, and the integrated structures are
        ' removed.
        Query("update taxplanstructure set StructureName='Central GST' where GSTTYPE=2")
        Query("delete from taxplanstructure where GSTTYPE=1")
        Dim file As String = WrittenFiles(Sub(f) mdlGSTR.MRV_EInvoicingSystemFormB(f)).Single(Function(f) Path.GetFileName(f) = "EInvoice_FormB_April2024.xls")
        ' After the heading row, exactly one Invoice row carries S2 and its buyer's GSTIN.
        Assert.Single(Sheet(file, "Invoice").Skip(1), Function(r) r.Contains("|S2|") And r.Contains("|27DDDDD3333D1Z5|"))
        Assert.Single(Sheet(file, "Items").Skip(1), Function(r) r.Contains("|S2|") And r.Contains("|Widget|"))
    End Sub

    <Fact>
    Public Sub EInvoiceFormB_InvoicesThatCannotBeRead_AreSaid()
        ' The ordinary run says only that it exported the two sheets.
        NewDatabase()
        ' The ordinary run leaves two boxes.
        WrittenFiles(Sub(f) mdlGSTR.MRV_EInvoicingSystemFormB(f))
        Assert.Equal(2, Messages.Count)
        ' A database without the transport master: the invoices fail to load, and that is said.
        Query("drop table TransportMaster")
        ' Three boxes: the failed load besides the two export notices.
        WrittenFiles(Sub(f) mdlGSTR.MRV_EInvoicingSystemFormB(f))
        Assert.Equal(3, Messages.Count)
        ' Without the company row the invoice lines cannot be read: that alone is said, and no
        ' workbook is written.
        Query("delete from company")
        ' An empty list: no workbook was written.
        Assert.Empty(WrittenFiles(Sub(f) mdlGSTR.MRV_EInvoicingSystemFormB(f)))
        Assert.Equal(1, Messages.Count)
    End Sub

    <Fact>
    Public Sub EwbPreparationTool_ListsTheSaleLinesOfThePickedParties()
        NewDatabase()
        ' The picker's rows are All, Register Wise and UnRegister Wise; only choice is ticked.
        Dim lines = Function(choice As String) Under(WrittenFiles(Sub(f) mdlGSTR.MRV_EWAYBILLSYSTEM(f, 1), Sub(p) p.DataGridView1.Rows.Cast(Of DataGridViewRow)().ToList().ForEach(Sub(r) r.Cells(0).Value = (CStr(r.Cells(1).Value) = choice))).Single(Function(f) Path.GetFileName(f) = "EWB_Preparation_Tool_April2024.xlsm"),
                                                    "eWayBill", "Doc No *", "To_GSTIN *", "Qty", "Assessable Value *", "IGST Amount", "Total Invoice Value *")
        ' S1 has no To_GSTIN since its buyer's GSTIN is empty; 3000 + 540 = 3540. S2: 1000 with no
        ' IGST, 1180 in all.
        Dim s1 As String = "S1||30|3000|540|3540", s2 As String = "S2|27DDDDD3333D1Z5|10|1000|0|1180"
        ' All lists both; Register Wise only S2; UnRegister Wise only S1.
        Assert.Equal({s1, s2}, lines("All"))
        Assert.Equal({s2}, lines("Register Wise"))
        Assert.Equal({s1}, lines("UnRegister Wise"))
    End Sub

    <Fact>
    Public Sub EwbPreparationTool_StructureNameWithSpace_ListsTheSaleLines()
        NewDatabase()
        Query("update taxplanstructure set StructureName='Central GST' where GSTTYPE=2")
        ' Ticks only the All row.
        Dim file As String = WrittenFiles(Sub(f) mdlGSTR.MRV_EWAYBILLSYSTEM(f, 1), Sub(p) p.DataGridView1.Rows.Cast(Of DataGridViewRow)().ToList().ForEach(Sub(r) r.Cells(0).Value = (CStr(r.Cells(1).Value) = "All"))).Single(Function(f) Path.GetFileName(f) = "EWB_Preparation_Tool_April2024.xlsm")
        ' S2's central tax 90 is still found under the renamed structure; S1 has only IGST 540.
        Assert.Equal({"S1|0|540", "S2|90|0"}, Under(file, "eWayBill", "Doc No *", "CGST Amount", "IGST Amount"))
    End Sub

    <Fact>
    Public Sub CewbPreparationTool_ListsSalesWithTransportModeAndVehicle()
        NewDatabase()
        ' ToolSeed on top of the seed.
        ToolSeed.ToList().ForEach(Sub(q) Query(q))
        Dim file As String = WrittenFiles(Sub(f) mdlGSTR.MRV_EWAYBILLSYSTEM(f, 2)).Single(Function(f) Path.GetFileName(f) = "CEWB_Preparation_Tool_April2024.xlsm")
        ' One sale line: S1's vehicle, mode Road, to Gujarat.
        Assert.Equal({"MH12AB1234|Road|Gujarat"}, Under(file, "eWayBill", "Vehicle No", "Trans Mode*", "State*"))
    End Sub

    <Fact>
    Public Sub CewbPreparationTool_SalesThatCannotBeRead_AreSaid()
        ' The ordinary run says only that it wrote the workbook.
        NewDatabase()
        ToolSeed.ToList().ForEach(Sub(q) Query(q))
        ' The ordinary run leaves one box.
        WrittenFiles(Sub(f) mdlGSTR.MRV_EWAYBILLSYSTEM(f, 2))
        Assert.Equal(1, Messages.Count)
        ' A database without the transport master: the sales fail to load, and that is said.
        Query("drop table TransportMaster")
        WrittenFiles(Sub(f) mdlGSTR.MRV_EWAYBILLSYSTEM(f, 2))
        ' Two boxes: the failed load besides the workbook notice.
        Assert.Equal(2, Messages.Count)
    End Sub

    <Fact>
    Public Sub MastersPreparationTool_ListsClientsProductsSuppliersAndTransporters()
        NewDatabase()
        ' ToolSeed also names product 1's sale plans, which the products sheet reads.
        ToolSeed.ToList().ForEach(Sub(q) Query(q))
        ' A structure name with a space is the alias of its rate column in the products query.
        Query("update taxplanstructure set StructureName='Central Tax' where GSTTYPE=2")
        Dim file As String = WrittenFiles(Sub(f) mdlGSTR.MRV_EWAYBILLSYSTEM(f, 3)).Single(Function(f) Path.GetFileName(f) = "Masters_Preparation_Tool_April2024.xlsm")
        ' GST18% gives 9% central and 9% state; IGST18% gives 18%.
        Assert.Equal({"Widget|NOS|8471|9|9|18"}, Under(file, "Products", "Product Name *", "Measuring Unit *", "HSN Code *", "CGST Rate *", "SGST Rate *", "IGST Rate *"))
        ' The two customers: the Gujarat one without GSTIN as UnReg, the local one with its GSTIN
        ' as Reg.
        Assert.Equal({"UnReg||Gujarat Customer|Gujarat", "Reg|27DDDDD3333D1Z5|Local Customer|Maharashtra"}, Under(file, "Clients", "Reg/UnReg", "GSTIN", "Legal Name", "State"))
        ' Suppliers 1 and 2, flagged with -1 in ToolSeed, both with a GSTIN.
        Assert.Equal({"Reg|24CCCCC2222C1Z5|Gujarat Supplier", "Reg|27BBBBB1111B1Z5|Local Supplier"}, Under(file, "Suppliers", "Reg/UnReg", "GSTIN", "Legal Name"))
        ' The transporter row from ToolSeed's transport master.
        Assert.Equal({"27TRANS1234T1Z5|Fast Movers|9000000000|Maharashtra"}, Under(file, "Tranporter", "Transporter ID *", "Transporter Name *", "Mobile No *", "State *"))
    End Sub

    <Fact>
    Public Sub MastersPreparationTool_ProductsAndSuppliersThatCannotBeRead_AreSaid()
        ' A database without the unit master: the products, the suppliers and the transporters
        ' fail to load as the clients do, and each is said besides the written workbook.
        NewDatabase()
        Query("drop table [unit]")
        WrittenFiles(Sub(f) mdlGSTR.MRV_EWAYBILLSYSTEM(f, 3))
        ' Four load boxes besides the workbook notice make five.
        Assert.Equal(5, Messages.Count)
        ' Without the company row the products cannot be read: that alone is said, and no
        ' workbook is written.
        Query("delete from company")
        Assert.Empty(WrittenFiles(Sub(f) mdlGSTR.MRV_EWAYBILLSYSTEM(f, 3)))
        ' One box, and an empty file list above.
        Assert.Equal(1, Messages.Count)
    End Sub

    <Fact>
    Public Sub MastersPreparationTool_ClientsThatCannotBeRead_AreSaid()
        ' The ordinary run says only that it wrote the workbook.
        NewDatabase()
        WrittenFiles(Sub(f) mdlGSTR.MRV_EWAYBILLSYSTEM(f, 3))
        ' The ordinary run leaves one box.
        Assert.Equal(1, Messages.Count)
        ' A database without the transport master: the clients and the transporters fail to load,
        ' and each is said.
        Query("drop table TransportMaster")
        WrittenFiles(Sub(f) mdlGSTR.MRV_EWAYBILLSYSTEM(f, 3))
        ' Three boxes: two failed loads besides the workbook notice.
        Assert.Equal(3, Messages.Count)
    End Sub

End Class
