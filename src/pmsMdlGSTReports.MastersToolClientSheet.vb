' Builds a client sheet for the GST reports. One query covers the sale lines in the report period
' that have a positive quantity, joined to party, product, stock, unit, transport and tax-plan
' data. The outer level reduces the result to one row per distinct party, holding its registration
' status, GSTIN, address and contact fields. The result is stored in the shared gsthsn set as the
' table "Client Detail". When pflag is set, its rows are also copied into dtMain from row 3 on,
' with summary figures in row 1. Before the query is built, the tax ledgers are read to assemble
' per-ledger SUM expressions and column aliases for each GST type.
Imports CrystalDecisions.CrystalReports.Engine
Imports Newtonsoft.Json
Imports CrystalDecisions.Shared
Imports System.Data.OleDb
Imports System.Drawing
Imports System.Web.Script.Serialization
Partial Module pmsMdlGSTReports
#Region "Named getreports52gstr_w_bh3"
    ''' <summary>
    ''' FromDate and ToDate are overwritten from P_Dt1 and P_Dt2 before use. bill_no is pasted into
    ''' the SQL as it stands. dtMn must have at least eight rows, because row 7 column 1 is read.
    ''' The category flags are applied in a fixed order, described below. pflag decides whether
    ''' dtMain is filled. prjnm must be "PMS" for the query text to be built at all.
    ''' </summary>
    Private Sub MRV_CLIENTTOOL(ByVal dtMain As DataTable, ByVal FromDate As Date, ByVal ToDate As Date, ByVal asCon As OleDbConnection, ByVal bill_no As String, dtMn As DataTable,
        Optional ByVal useCusParty As Boolean = True, Optional ByVal ExNilAll As Boolean = False, Optional ByVal ExNilHsn As Boolean = False, Optional ByVal ExAll As Boolean = False,
                               Optional ByVal ExHsn As Boolean = False, Optional ByVal NilAll As Boolean = False, Optional ByVal NilHsn As Boolean = False,
                               Optional ByVal NonGstAll As Boolean = False, Optional ByVal NonGstHsn As Boolean = False, Optional ByVal NonOpt As Boolean = False, Optional pflag As Boolean = False, Optional ByVal prjnm As String = "PMS")

        ' A failing step ends the sheet with its message.
        On Error GoTo DataFailed
        Dim dtMK As New DataTable, dtPK As New DataTable, dtAK As New DataTable, drNew As DataRow, asstk As String, asbilldtr As Integer, i As Integer, j As Integer, k As Integer, R3 As Integer, asstk4 As String, astds1 As String, slNo As Integer _
       , arrayf() As String, ste3 As String, ggtd() As String, slNo2 As Integer, pan As Integer, gst As Integer, cin As Long, reg As Boolean, filepath As String, fstring As String, cntc2 As Integer, ste As String, agst As String, kk As Integer, invamt1 As Double _
        , invamt As Double, osamt As Double, prvinv As String, invamt2 As Double, ccnt1 As Integer, ccnt2 As Integer, ccnt3 As Integer, ccnt4 As Integer, ccnt5 As Integer, Joins As String, Joins2 As String, joins1 As String, _
        exnilform As String, fromnil As String, [select] As String, joins11 As String, joins22 As String
        Dim exa As String, exb As String, exc As String, exd As String, exe As String, exf As String, exg As String, exh As String
        Dim zenmevex As String, zenmevex1 As String, zenmevex2 As String, zenmevex3 As String, zenmevex4 As String, zenmevex5 As String, zenmevex8 As String, zenmevex9 As String, zenmevex10 As String
        Dim st0 As String, st1 As String, st2 As String, st3 As String, st4 As String, st5 As String
        Dim batch As String = "", batchm As String = "", batchm1 As String = "", asbatch As String = "", asbatch1 As String = ""
        Dim astds As String
        Dim ste1 As String
        Dim bsteig As String = ""
        Dim bgstnno As String = ""
        Dim bbank As String = ""
        Dim Bbankacno As String = ""
        Dim bifsc As String = ""
        Dim bskm As String = ""
        Dim bvntyp As String = ""
        Dim tqty As Double = 0
        Dim trate As Double = 0
        Dim ttax As Double = 0
        Dim tdisc As Double = 0
        Dim tamt1 As Double = 0
        Dim invsno As Integer = 0
        Dim tdisc1 As Double = 0
        Dim tamtl As Double = 0
        Dim dset3nm As DataSet
        Dim ddupchk As String = ""
        Dim dupdtr() As DataRow
        Dim betype() As DataRow, bgetype() As DataRow, prhsn As String = "", gr2bstr As String, gr2rbstr As String, gr2dstr As String, bcinc As Integer, sbyear As Integer, prytst As Boolean
        Dim gtab1 As DataTable, gtab2 As DataTable, gtab3 As DataTable, fbstr As String, bpn As String
        ' The three tax tables are read whole on the caller's connection. gtab2 feeds the first
        ' GSTTYPE=2 selection below.
        gtab1 = pmsFillTable("Select * from taxplan", asCon)
        gtab2 = pmsFillTable("select * from taxplanstructure", asCon)
        gtab3 = pmsFillTable("select * from Party", asCon)
        '********************** THE PART TO GET COMPANY DETAILS *****************************************************************************
        Dim dtCom As DataTable = pmsFillTable("select Company.name,Company.bstno,Company.address1,Company.address2,Company.city," & _
                                       "Company.pincode,Company.statecode as STCODE,statemaster.statename from Company left join statemaster on company.statecode=statemaster.statecode", asCon)
        ' Each company field is wrapped in single quotes, with inner quotes doubled, so it can go
        ' straight into the SELECT list as a constant column. Only row 0 of the joined Company
        ' query is read, so at least one company row must exist. Otherwise the error handler shows
        ' the failure and the sheet ends.
        Dim st As Object = 0, ass As Object = "", adds As Object = "", add1 As Object = "", add2 As Object = "", add3 As Object = "", add4 As Object = "", add5 As Object = ""
        add5 = "'" & dtCom.Rows(0).Item("bstno").ToString.Replace("'", "''") & "'"
        st = dtCom.Rows(0).Item("STCODE")
        ass = "'" & dtCom.Rows(0).Item("name").ToString.Replace("'", "''") & "'"
        adds = "'" & dtCom.Rows(0).Item("address1").ToString.Replace("'", "''") & "'"
        add1 = "'" & dtCom.Rows(0).Item("address2").ToString.Replace("'", "''") & "'"
        add2 = "'" & dtCom.Rows(0).Item("city").ToString.Replace("'", "''") & "'"
        add3 = "'" & dtCom.Rows(0).Item("pincode").ToString.Replace("'", "''") & "'"
        add4 = "'" & dtCom.Rows(0).Item("StateName").ToString.Replace("'", "''") & "'"
        Dim sTitleHead As String = ""
        '************************ DATE SELECTION *******************************************    
        'START 
        FromDate = CDate(P_Dt1)
        ' The FromDate and ToDate arguments are replaced here by the module values P_Dt1 and
        ' P_Dt2, so the period always comes from those and never from the caller's dates.
        ToDate = CDate(P_Dt2)
        'END        
        slNo = 1
        asstk = ""
        asstk4 = ""
        i = 0
        j = 0
        k = 0
        R3 = 0
        pan = 0
        gst = 0
        cin = 0
        reg = False
        invamt1 = 0
        invamt = 0
        osamt = 0
        prvinv = ""
        invamt2 = 0
        ste1 = ""
        exnilform = ""
        [select] = ""
        fromnil = ""
        'PMS
        Dim dtab1 As New DataTable, dtab2 As New DataTable, dtab3 As New DataTable, dtab4 As New DataTable, gstdtab1 As New DataTable
        ' strng1, strng3, bstr and the exa to exh filter fragments start empty. exb and exc are
        ' pasted into the WHERE clause later but are only ever set to empty in this method.
        Dim strng1, strng3, bstr As String
        strng1 = ""
        strng3 = ""
        bstr = ""
        exa = ""
        exb = ""
        exc = ""
        exd = ""
        exe = ""
        exf = ""
        exg = ""
        exh = ""
        sTitleHead = ""
        ' The flags are tested in this order and each one overwrites exa. An "All" flag sets the
        ' extra product categories, while an "Hsn" flag or NonOpt clears them, so the last true
        ' flag decides. For example, ExNilAll with NonGstAll gives only category 4, and ExAll with
        ' NilHsn gives no extra category.
        If ExNilAll = True Then
            exa = " or product.gstProdCategory=3 or product.gstProdCategory=2 "
        End If
        If ExNilHsn = True Then
            exa = ""
            exb = ""
            exc = ""
            exd = ""
            exe = ""
            exf = ""
            exg = ""
            exh = ""
        End If
        If ExAll = True Then
            exa = " or product.gstProdCategory=3 "
        End If
        If ExHsn = True Then
            exa = ""
            exb = ""
            exc = ""
            exd = ""
            exe = ""
            exf = ""
            exg = ""
            exh = ""
        End If
        If NilAll = True Then
            exa = " or product.gstProdCategory=2 "
        End If
        If NilHsn = True Then
            exa = ""
            exb = ""
            exc = ""
            exd = ""
            exe = ""
            exf = ""
            exg = ""
            exh = ""
        End If
        If NonGstAll = True Then
            exa = " or product.gstProdCategory=4 "
        End If
        If NonGstHsn = True Then
            exa = ""
            exb = ""
            exc = ""
            exd = ""
            exe = ""
            exf = ""
            exg = ""
            exh = ""
        End If
        If NonOpt = True Then
            exa = ""
            exb = ""
            exc = ""
            exd = ""
            exe = ""
            exf = ""
            exg = ""
            exh = ""
        End If
        ' The query text in astds is assigned only inside this branch, so any prjnm other than
        ' "PMS" leaves astds unset when it reaches pmsFillTable.
        If prjnm = "PMS" Then
            bgetype = gtab2.Select("GSTTYPE=2")
            Dim t1 As String = "[CGST]"
            Dim t2 As String = "[SGST]"
            Dim t3 As String = "[IGST]"
            Dim t4 As String = "[CESS]"
            Dim t5 As String = "[ADL CESS]"
            Dim gt1, gt2 As Long, db1, mstr As String
            gt1 = 0
            gt2 = 0
            ' Lists each tax ledger, meaning a party of accounttype 20, with its plan percent and
            ' GST type. The list is ordered by pcode then percent, so all rows of one ledger sit
            ' next to each other.
            db1 = "select pname,pcode,percent,gsttype from(select distinct party.pname,party.pcode,taxplan.percent,taxplanstructure.StructureName,taxplanstructure.gsttype from ( party left join taxplan on party.pcode=taxplan.account) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where accounttype=20) order by pcode,percent"
            gstdtab1 = pmsFillTable(db1, asCon)
            ' gt1 counts ledger rows of type 2 with a positive percent, and gt2 counts those of
            ' type 0. Together they decide below whether type 0 ledgers join the on-amount total.
            If gstdtab1.Rows.Count > 0 Then
                bgetype = gstdtab1.Select("gsttype=2 and percent>0")
                gt1 = bgetype.Length
                bgetype = gstdtab1.Select("gsttype=0 and percent>0")
                gt2 = bgetype.Length
                For z As Integer = 0 To gstdtab1.Rows.Count - 1
                    ' Rows flagged by MR_SameLedgerAsRowBefore are skipped, so each ledger
                    ' contributes its column names only once.
                    If MR_SameLedgerAsRowBefore(gstdtab1, z) Then Continue For
                    mstr = gstdtab1.Rows(z).Item("pname").ToString
                    ' The column name is pcode, an underscore, then the ledger name with dots
                    ' turned into "@" and spaces removed. For example, pcode 101 and name "Output
                    ' CGST 9" give [101_OutputCGST9].
                    mstr = mstr.Replace(".", "@").Replace(" ", "")
                    cin = Val(gstdtab1.Rows(z).Item("pcode").ToString)
                    If IsDBNull(gstdtab1.Rows(z).Item("gsttype")) = False Then
                        If gstdtab1.Rows(z).Item("gsttype") = 0 Then
                            ' Each ledger adds iif(SUM(col) is null,0,SUM(col)) to the expression
                            ' for its GST type. In SQL a null added to a number gives null, so one
                            ' empty column would otherwise blank the whole total. Type 0 goes to
                            ' zenmevex, 2 to zenmevex1, 1 to zenmevex3, 4 to zenmevex8 and 3 to
                            ' zenmevex9.
                            If zenmevex = "" Then
                                zenmevex = "iif(SUM([" & cin & "_" & mstr & "]) is null,0,SUM([" & cin & "_" & mstr & "]))"
                            Else
                                zenmevex = zenmevex & "+iif(SUM([" & cin & "_" & mstr & "]) is null,0,SUM([" & cin & "_" & mstr & "]))"
                            End If
                        End If
                        If gstdtab1.Rows(z).Item("gsttype") = 2 Then
                            If zenmevex1 = "" Then
                                zenmevex1 = "iif(SUM([" & cin & "_" & mstr & "]) is null,0,SUM([" & cin & "_" & mstr & "]))"
                            Else
                                zenmevex1 = zenmevex1 & "+iif(SUM([" & cin & "_" & mstr & "]) is null,0,SUM([" & cin & "_" & mstr & "]))"
                            End If
                        End If
                        If gstdtab1.Rows(z).Item("gsttype") = 1 Then
                            If zenmevex3 = "" Then
                                zenmevex3 = "iif(SUM([" & cin & "_" & mstr & "]) is null,0,SUM([" & cin & "_" & mstr & "]))"
                            Else
                                zenmevex3 = zenmevex3 & "+iif(SUM([" & cin & "_" & mstr & "]) is null,0,SUM([" & cin & "_" & mstr & "]))"
                            End If
                            ' Type 1 ledgers also build an OR-joined condition that holds when any
                            ' of their sums is above zero.
                            If zenmevex4 = "" Then
                                zenmevex4 = "val(iif(SUM([" & cin & "_" & mstr & "]) is null,0,SUM([" & cin & "_" & mstr & "])))>0"
                            Else
                                zenmevex4 = zenmevex4 & " or val(iif(SUM([" & cin & "_" & mstr & "]) is null,0,SUM([" & cin & "_" & mstr & "])))>0"
                            End If
                        End If
                        If gstdtab1.Rows(z).Item("gsttype") = 4 Then
                            If zenmevex8 = "" Then
                                zenmevex8 = "iif(SUM([" & cin & "_" & mstr & "]) is null,0,SUM([" & cin & "_" & mstr & "]))"
                            Else
                                zenmevex8 = zenmevex8 & "+iif(SUM([" & cin & "_" & mstr & "]) is null,0,SUM([" & cin & "_" & mstr & "]))"
                            End If
                        End If
                        If gstdtab1.Rows(z).Item("gsttype") = 3 Then
                            If zenmevex9 = "" Then
                                zenmevex9 = "iif(SUM([" & cin & "_" & mstr & "]) is null,0,SUM([" & cin & "_" & mstr & "]))"
                            Else
                                zenmevex9 = zenmevex9 & "+iif(SUM([" & cin & "_" & mstr & "]) is null,0,SUM([" & cin & "_" & mstr & "]))"
                            End If
                        End If
                    End If
                    ' zenmevex2 joins the plain sums of every ledger reached, whatever its type.
                    ' zenmevex5 joins the matching "_ON_AMT_" columns, and the empty check on
                    ' zenmevex5 picks between starting and appending.
                    zenmevex10 = "[ON AMT(T)]"
                    If zenmevex5 = "" Then
                        zenmevex2 = "iif(SUM([" & cin & "_" & mstr & "])is null,0,SUM([" & cin & "_" & mstr & "]))"
                        If IsDBNull(gstdtab1.Rows(z).Item("gsttype")) = False Then
                            ' An on-amount column is included when the type is null, 1 or 2, or
                            ' when it is 0 and there are no positive type 2 rows but at least one
                            ' positive type 0 row. A type 0 row with percent 0 is also included.
                            If gstdtab1.Rows(z).Item("gsttype") = 2 Or gstdtab1.Rows(z).Item("gsttype") = 1 Or (gstdtab1.Rows(z).Item("gsttype") = 0 And gt1 = 0 And gt2 >= 1) Then
                                zenmevex5 = "iif(SUM([" & cin & "_ON_AMT_" & mstr & "]) is null,0,SUM([" & cin & "_ON_AMT_" & mstr & "]))"
                            Else
                                If Val(gstdtab1.Rows(z).Item("gsttype").ToString) = 0 And Val(gstdtab1.Rows(z).Item("percent").ToString) = 0 Then
                                    zenmevex5 = "iif(SUM([" & cin & "_ON_AMT_" & mstr & "]) is null,0,SUM([" & cin & "_ON_AMT_" & mstr & "]))"
                                End If
                            End If
                        Else
                            zenmevex5 = "iif(SUM([" & cin & "_ON_AMT_" & mstr & "]) is null,0,SUM([" & cin & "_ON_AMT_" & mstr & "]))"
                        End If
                    Else
                        zenmevex2 = zenmevex2 & "+iif(SUM([" & cin & "_" & mstr & "])is null,0,SUM([" & cin & "_" & mstr & "]))"
                        If IsDBNull(gstdtab1.Rows(z).Item("gsttype")) = False Then
                            If gstdtab1.Rows(z).Item("gsttype") = 2 Or gstdtab1.Rows(z).Item("gsttype") = 1 Or (gstdtab1.Rows(z).Item("gsttype") = 0 And gt1 = 0 And gt2 >= 1) Then
                                zenmevex5 = zenmevex5 & "+iif(SUM([" & cin & "_ON_AMT_" & mstr & "]) is null,0,SUM([" & cin & "_ON_AMT_" & mstr & "]))"
                            Else
                                If Val(gstdtab1.Rows(z).Item("gsttype").ToString) = 0 And Val(gstdtab1.Rows(z).Item("percent").ToString) = 0 Then
                                    zenmevex5 = zenmevex5 & "+iif(SUM([" & cin & "_ON_AMT_" & mstr & "]) is null,0,SUM([" & cin & "_ON_AMT_" & mstr & "]))"
                                End If
                            End If
                        Else
                            zenmevex5 = zenmevex5 & "+iif(SUM([" & cin & "_ON_AMT_" & mstr & "]) is null,0,SUM([" & cin & "_ON_AMT_" & mstr & "]))"
                        End If
                    End If
                Next
                ' The default aliases [CGST], [SGST], [IGST], [CESS] and [ADL CESS] are replaced
                ' by the structure names found for types 2, 0, 1, 4 and 3. When several names
                ' share a type, the last row read wins.
                db1 = "select distinct taxplanstructure.StructureName,taxplanstructure.gsttype from taxplanstructure"
                gstdtab1 = New DataTable
                gstdtab1 = pmsFillTable(db1, asCon)
                If gstdtab1.Rows.Count > 0 Then
                    For z As Integer = 0 To gstdtab1.Rows.Count - 1
                        If IsDBNull(gstdtab1.Rows(z).Item("gsttype")) = False Then
                            If gstdtab1.Rows(z).Item("gsttype") = 0 Then
                                t2 = gstdtab1.Rows(z).Item("StructureName").ToString
                            End If
                            If gstdtab1.Rows(z).Item("gsttype") = 2 Then
                                t1 = gstdtab1.Rows(z).Item("StructureName").ToString
                            End If
                            If gstdtab1.Rows(z).Item("gsttype") = 1 Then
                                t3 = gstdtab1.Rows(z).Item("StructureName").ToString
                            End If
                            If gstdtab1.Rows(z).Item("gsttype") = 4 Then
                                t4 = gstdtab1.Rows(z).Item("StructureName").ToString
                            End If
                            If gstdtab1.Rows(z).Item("gsttype") = 3 Then
                                ' Only the type 3 name is bracketed here. The other names are used
                                ' exactly as stored, so a name with spaces gives an alias without
                                ' brackets.
                                t5 = "[" & gstdtab1.Rows(z).Item("StructureName").ToString & "]"
                            End If
                        End If
                    Next
                End If
                ' A type with no ledgers becomes the constant "0 AS alias" and its st value is 0.
                ' Otherwise the joined sums are put in parentheses under the alias, and the st
                ' value becomes "SUM(alias)" for use in an outer aggregate.
                If zenmevex1 = "" Then
                    zenmevex1 = "0 AS " & t1
                    st1 = 0
                Else
                    zenmevex1 = "(" & zenmevex1 & ") AS " & t1
                    st1 = "SUM(" & t1 & ")"
                End If
                If zenmevex = "" Then
                    zenmevex = "0 AS " & t2
                    st0 = 0
                Else
                    zenmevex = "(" & zenmevex & ") AS " & t2
                    st0 = "SUM(" & t2 & ")"
                End If
                If zenmevex3 = "" Then
                    zenmevex3 = "0 AS " & t3
                    st3 = 0
                Else
                    zenmevex3 = "(" & zenmevex3 & ") AS " & t3
                    st3 = "SUM(" & t3 & ")"
                End If
                If zenmevex8 = "" Then
                    zenmevex8 = "0 AS " & t4
                    st4 = 0
                Else
                    zenmevex8 = "(" & zenmevex8 & ") AS " & t4
                    st4 = "SUM(" & t4 & ")"
                End If
                If zenmevex9 = "" Then
                    zenmevex9 = "0 AS " & t5
                    st5 = 0
                Else
                    zenmevex9 = "(" & zenmevex9 & ") AS " & t5
                    st5 = "SUM(" & t5 & ")"
                End If
                ' The on-amount total always takes the alias [ON AMT(T)] set in the loop, and st2
                ' sums it under that name.
                zenmevex5 = "(" & zenmevex5 & ") AS " & zenmevex10
                st2 = "SUM(" & zenmevex10 & ")"
            End If

            ' The batch strings are filled only when row 7 of dtMn says "Yes" in column 1. They
            ' hold batch number and expiry columns for select and group lists, and are empty
            ' otherwise.
            If dtMn.Rows(7)(1) = "Yes" Then
                batch = ",Stock.batchno,stock.expdate"
                batchm = ",Stock.batchno,expdate"
                batchm1 = ",batchno,expdate"
                asbatch = ",batchno as [Batch Name],Format(expdate,'dd/MM/yyyy')  as [Batch Expiry Dt],'' as [Warranty Dt] "
                asbatch1 = ",batchno,expdate "
            Else
                batch = ""
                batchm = ""
                batchm1 = ""
                asbatch = ""
                asbatch1 = ""
            End If
            ' Both branches build the same three-level query and differ only in how invoices are
            ' chosen. This branch starts from Temp4 and keeps sales whose invno equals
            ' Temp4.string1, so Temp4 must already hold the wanted invoice numbers.
            If MRVJHN_GV > 8000 Then
                astds = ""
                ' The inner level, mrsql3, gives one row per sale detail line with the company
                ' constants and party fields. Transport mode 1 to 4 maps to Road, Rail, Air or
                ' Ship, and any other value gives empty text. The middle level groups by invoice,
                ' product and tax rate, summing quantities and net amounts. Discount is summed
                ' only when the plan's afterbefore is 2. The outer DISTINCT keeps one row per
                ' party, and iif treats a null GSTIN as false, so such parties show as UnReg.
                astds = "Select distinct iif([GSTIN]<>'','Reg','UnReg') as [Reg/UnReg],[GSTIN],[Legal Name],[Address1],[Address2]," & _
         "[Place],[PinCode],[Mobile No],[Email Id],[State],[Approximate Distance] from( " & _
         " Select [Supply Type *],[Sub Type *],[Doc Type *],[Doc No *],[Doc Date *]," & _
         "[From_OtherPartyName],[From_GSTIN *],[From_Address1],[From_Address2],[From_Place]," & _
         "[From_Pin Code *],[From_State *],[Dispatch State *],[Legal Name],[GSTIN],[Address1],[Address2]," & _
         "[Place],[PinCode],[State],[Product], [Description],[HSN *],([Quantity5 *]) as [Qty],([Free Quantity5]) as [Free Quantity],[Unit], " & _
     " [Gross Amount *],([Discount5]) as [Discount],([Other charges5]) as [Others],[Gross Amount *] as [Total Invoice Value *],[Ratetype],[cessperorqty],[Trans ID],[Trans Name],[Trans Mode*],[Distance (Km) *]," & _
     "[Trans DocNo],[Trans Date],[Vehicle No],[Vehicle Type],[Mobile No],[Email Id],[Approximate Distance],seriesname,csno , invdate from( " & _
     " Select [Supply Type *],[Sub Type *],[Doc Type *],[Doc No *],[Doc Date *]," & _
      "[From_OtherPartyName],[From_GSTIN *],[From_Address1],[From_Address2],[From_Place]," & _
        "[From_Pin Code *],[From_State *],[Dispatch State *],[Legal Name],[GSTIN],[Address1]," & _
          "[Address2],[Place],[PinCode],[State],[Product], [Description],[HSN *],sum(saledetail.quantity) as [Quantity5 *],sum(saledetail.freequantity) as [Free Quantity5]," & _
           "[Unit], " & _
            " sale.gross as [Gross Amount *],iif(afterbefore=2,sum(saledetail.discount),0) as [Discount5] ,0 as [Other charges5],sale.gross,sum(saledetail.netamount) as [Item Total5 *],mrsql4.GSTTYPE as [Ratetype]," & _
            "IIF(mrsql4.GSTTYPE=0 OR mrsql4.GSTTYPE=2,IIF(mrsql4.GSTTYPE=0,0,mrsql4.taxwprcnt)) as [Rate5],IIF(mrsql4.GSTTYPE=1,mrsql4.taxwprcnt,0) as [Rate5555],[cessperorqty],[Trans ID],[Trans Name],[Trans Mode*],[Distance (Km) *]," & _
            "[Trans DocNo],[Trans Date],[Vehicle No],[Vehicle Type],[Mobile No],[Email Id],[Approximate Distance],seriesname,csno , invdate from( " & _
             " Select distinct 'Outward' AS [Supply Type *],'Supply' AS [Sub Type *],'Tax Invoice' as [Doc Type *],sale.invno as [Doc No *], Format(sale.invdate,'dd/MM/yyyy') as [Doc Date *]," & _
             ass & " as [From_OtherPartyName]," & add5 & " AS [From_GSTIN *]," & adds & " as [From_Address1]," & add1 & " as [From_Address2]," & add2 & " as [From_Place]," & _
             add3 & " as [From_Pin Code *]," & add4 & " as [From_State *]," & add4 & " as [Dispatch State *], " & _
              " party.pname as [Legal Name], party.bstno as [GSTIN],party.address1 as [Address1],party.address2 as [Address2],party.City as [Place]," & _
              "party.pincode as [PinCode],Party.phone1 as [Mobile No],Party.email as [Email Id],StateMaster.StateName as [State],Party.PartyDistanceInKM as [Approximate Distance], " & _
              " 0 as [SlNo *],product.pname as [Product],'' as [Description],iif(Product.producttype='' or Product.producttype='G','No','Yes') as [Is_Service *],IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as [HSN *],product.pno as [Bar code]," & _
              "saledetail.quantity,saledetail.freequantity ,unit.unitname as [Unit],saledetail.rate as [Unit Price *], " & _
              " saledetail.amount ,saledetail.discount ,sale.otheradj,saledetail.netamount ,sale.roundedoff as [Round off],Stock.batchno,stock.expdate,'S' as doctype,sale.seriesname,sale.csno , sale.invdate," & _
                " sale.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,party.SEZTYPE,StateMaster.StateName," & _
                  " sale.gross,product.pno1 as ProductCode,SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos, " & _
                  " product.gstProdCategory, saledetail.batchno,TransportMaster.transId AS [Trans ID],sale.transport as [Trans Name],IIF(sale.TransModeNo=1,'Road',IIF(sale.TransModeNo=2,'Rail',IIF(sale.TransModeNo=3,'Air',IIF(sale.TransModeNo=4,'Ship','')))) AS [Trans Mode*]," & _
                  "sale.PartyDistanceInKM as [Distance (Km) *],sale.lrno as [Trans DocNo],sale.lrdate as [Trans Date],sale.VehicleNo as [Vehicle No],iif(sale.lrno is null or sale.lrno='','','Regular') as [Vehicle Type] from ((((((((((" & _
                  " Temp4 left join sale on Temp4.string1=sale.invno) left join Sale_TaxAc" & _
                  " on sale.invno=Sale_TaxAc.invno )left join party on sale.pcode=party.pcode)left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) " & _
                   " left JOIN SALEDETAIL ON (SALE_TAXaC.INVNO=SALEDETAIL.INVNO AND SALE_TAXaC.PNO1=SALEDETAIL.PNO1" & _
                   " AND SALE_TAXaC.BATCHNO=SALEDETAIL.BATCHNO and iif(sale_taxac.prodpos is null,0,sale_taxac.prodpos)=iif(saledetail.productpos is null,0,saledetail.productpos))) " & _
                   " left join product on Saledetail.pno1=product.pno1)left join stock on (saledetail.pno1=stock.pno1 and saledetail.batchno=stock.batchno))left join" & _
                   " [unit] on product.unit=[unit].unitno)LEFT JOIN TransportMaster on ltrim(rtrim(sale.Transport))=ltrim(rtrim(TransportMaster.Transportname)))LEFT JOIN statemaster as state1 on" & _
                     " sale.DELIVERYSTATE=state1.statecode)LEFT JOIN statemaster as state2 on sale.STATECODESUPPLY=state2.statecode " & _
                     " where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#" & _
                     " and (product.gstProdCategory=1 or product.gstProdCategory=0 " & exa & " " & exb & " " & exc & "  or product.gstProdCategory is null )" & _
                     " AND saledetail.quantity > 0 " & _
                      ") as mrsql3   " & _
                   " left join (select taxname,afterbefore,first(LessPerOnAmt) as lponamt, sum(txpercnt) as taxwprcnt,GSTTYPE,[cessperorqty] from ( " & _
                   " select distinct  taxplan.taxname,taxplan.LessPerOnAmt,taxplan.orderby,iif((taxplanstructure.GSTTYPE=0 or taxplanstructure.GSTTYPE=1 or taxplanstructure.GSTTYPE=2 or taxplanstructure.GSTTYPE=4),taxplan.percent,iif(taxplanstructure.GSTTYPE=3,taxplan.TAXINQTY,taxplan.percent)) as txpercnt," & _
                   "iif(taxplanstructure.GSTTYPE=4 and taxplan.percent<>0,1,iif(taxplanstructure.GSTTYPE=3 and taxplan.percent=0 and taxplan.TAXINQTY<>0,2,0)) as [cessperorqty] " & _
                    " ,party.pname as tx, " & _
                    " taxplanstructure.GSTTYPE,taxplan.afterbefore from ( taxplan inner join party on taxplan.account=party.pcode)" & _
                   " LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby) " & _
                   " group by taxname,GSTTYPE,afterbefore,[cessperorqty]) as mrsql4 on mrsql3.taxper=mrsql4.taxname" & _
             " group by [Supply Type *],[Sub Type *],[Doc Type *],[Doc No *],[Doc Date *]," & _
              "[From_OtherPartyName],[From_GSTIN *],[From_Address1],[From_Address2],[From_Place]," & _
                "[From_Pin Code *],[From_State *],[Dispatch State *],[Legal Name],[GSTIN],[Address1]," & _
                  "[Address2],[Place],[PinCode],[State], " & _
                  " [Product], [Description],[HSN *],[Unit],sale.gross,mrsql4.taxwprcnt,mrsql4.GSTTYPE,[cessperorqty] ," & _
                   " invdate,afterbefore,[Trans ID],[Trans Name],[Trans Mode*],[Trans DocNo],[Trans Date],[Vehicle No],[Vehicle Type],[Distance (Km) *],[Mobile No]," & _
                   "[Email Id],[Approximate Distance],seriesname,csno order by invdate,seriesname,csno,mrsql4.taxwprcnt)) order by [Legal Name]"
            Else
                astds = ""
                ' This branch filters with "sale.invno in (" & bill_no & ")". bill_no is inserted
                ' as it stands, so it must be a non-empty list already written as SQL values for
                ' that clause.
                astds = "Select distinct iif([GSTIN]<>'','Reg','UnReg') as [Reg/UnReg],[GSTIN],[Legal Name],[Address1],[Address2]," & _
             "[Place],[PinCode],[Mobile No],[Email Id],[State],[Approximate Distance] from( " & _
             " Select [Supply Type *],[Sub Type *],[Doc Type *],[Doc No *],[Doc Date *]," & _
             "[From_OtherPartyName],[From_GSTIN *],[From_Address1],[From_Address2],[From_Place]," & _
             "[From_Pin Code *],[From_State *],[Dispatch State *],[Legal Name],[GSTIN],[Address1],[Address2]," & _
             "[Place],[PinCode],[State],[Product], [Description],[HSN *],([Quantity5 *]) as [Qty],([Free Quantity5]) as [Free Quantity],[Unit], " & _
         " [Gross Amount *],([Discount5]) as [Discount],([Other charges5]) as [Others],[Gross Amount *] as [Total Invoice Value *],[Ratetype],[cessperorqty],[Trans ID],[Trans Name],[Trans Mode*],[Distance (Km) *]," & _
         "[Trans DocNo],[Trans Date],[Vehicle No],[Vehicle Type],[Mobile No],[Email Id],[Approximate Distance],seriesname,csno , invdate from( " & _
         " Select [Supply Type *],[Sub Type *],[Doc Type *],[Doc No *],[Doc Date *]," & _
          "[From_OtherPartyName],[From_GSTIN *],[From_Address1],[From_Address2],[From_Place]," & _
            "[From_Pin Code *],[From_State *],[Dispatch State *],[Legal Name],[GSTIN],[Address1]," & _
              "[Address2],[Place],[PinCode],[State],[Product], [Description],[HSN *],sum(saledetail.quantity) as [Quantity5 *],sum(saledetail.freequantity) as [Free Quantity5]," & _
               "[Unit], " & _
                " sale.gross as [Gross Amount *],iif(afterbefore=2,sum(saledetail.discount),0) as [Discount5] ,0 as [Other charges5],sale.gross,sum(saledetail.netamount) as [Item Total5 *],mrsql4.GSTTYPE as [Ratetype]," & _
                "IIF(mrsql4.GSTTYPE=0 OR mrsql4.GSTTYPE=2,IIF(mrsql4.GSTTYPE=0,0,mrsql4.taxwprcnt)) as [Rate5],IIF(mrsql4.GSTTYPE=1,mrsql4.taxwprcnt,0) as [Rate5555],[cessperorqty],[Trans ID],[Trans Name],[Trans Mode*],[Distance (Km) *]," & _
                "[Trans DocNo],[Trans Date],[Vehicle No],[Vehicle Type],[Mobile No],[Email Id],[Approximate Distance],seriesname,csno , invdate from( " & _
                 " Select distinct 'Outward' AS [Supply Type *],'Supply' AS [Sub Type *],'Tax Invoice' as [Doc Type *],sale.invno as [Doc No *], Format(sale.invdate,'dd/MM/yyyy') as [Doc Date *]," & _
                 ass & " as [From_OtherPartyName]," & add5 & " AS [From_GSTIN *]," & adds & " as [From_Address1]," & add1 & " as [From_Address2]," & add2 & " as [From_Place]," & _
                 add3 & " as [From_Pin Code *]," & add4 & " as [From_State *]," & add4 & " as [Dispatch State *], " & _
                  " party.pname as [Legal Name], party.bstno as [GSTIN],party.address1 as [Address1],party.address2 as [Address2],party.City as [Place]," & _
                  "party.pincode as [PinCode],Party.phone1 as [Mobile No],Party.email as [Email Id],StateMaster.StateName as [State],Party.PartyDistanceInKM as [Approximate Distance], " & _
                  " 0 as [SlNo *],product.pname as [Product],'' as [Description],iif(Product.producttype='' or Product.producttype='G','No','Yes') as [Is_Service *],IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as [HSN *],product.pno as [Bar code]," & _
                  "saledetail.quantity,saledetail.freequantity ,unit.unitname as [Unit],saledetail.rate as [Unit Price *], " & _
                  " saledetail.amount ,saledetail.discount ,sale.otheradj,saledetail.netamount ,sale.roundedoff as [Round off],Stock.batchno,stock.expdate,'S' as doctype,sale.seriesname,sale.csno , sale.invdate," & _
                    " sale.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,party.SEZTYPE,StateMaster.StateName," & _
                      " sale.gross,product.pno1 as ProductCode,SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos, " & _
                      " product.gstProdCategory, saledetail.batchno,TransportMaster.transId AS [Trans ID],sale.transport as [Trans Name],IIF(sale.TransModeNo=1,'Road',IIF(sale.TransModeNo=2,'Rail',IIF(sale.TransModeNo=3,'Air',IIF(sale.TransModeNo=4,'Ship','')))) AS [Trans Mode*]," & _
                  "sale.PartyDistanceInKM as [Distance (Km) *],sale.lrno as [Trans DocNo],sale.lrdate as [Trans Date],sale.VehicleNo as [Vehicle No],iif(sale.lrno is null or sale.lrno='','','Regular') as [Vehicle Type] from (((((((((" & _
                  " sale left join Sale_TaxAc on sale.invno=Sale_TaxAc.invno )left join party on sale.pcode=party.pcode)left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) " & _
                   " left JOIN SALEDETAIL ON (SALE_TAXaC.INVNO=SALEDETAIL.INVNO AND SALE_TAXaC.PNO1=SALEDETAIL.PNO1" & _
                   " AND SALE_TAXaC.BATCHNO=SALEDETAIL.BATCHNO and iif(sale_taxac.prodpos is null,0,sale_taxac.prodpos)=iif(saledetail.productpos is null,0,saledetail.productpos))) " & _
                   " left join product on Saledetail.pno1=product.pno1)left join stock on (saledetail.pno1=stock.pno1 and saledetail.batchno=stock.batchno))left join" & _
                   " [unit] on product.unit=[unit].unitno)LEFT JOIN TransportMaster on ltrim(rtrim(sale.Transport))=ltrim(rtrim(TransportMaster.Transportname)))LEFT JOIN statemaster as state1 on" & _
                     " sale.DELIVERYSTATE=state1.statecode)LEFT JOIN statemaster as state2 on sale.STATECODESUPPLY=state2.statecode " & _
                     " where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#" & _
                     " and (product.gstProdCategory=1 or product.gstProdCategory=0 " & exa & " " & exb & " " & exc & "  or product.gstProdCategory is null )" & _
                     " AND saledetail.quantity > 0 and sale.invno in (" & bill_no & ") ) as mrsql3   " & _
                   " left join (select taxname,afterbefore,first(LessPerOnAmt) as lponamt, sum(txpercnt) as taxwprcnt,GSTTYPE,[cessperorqty] from ( " & _
                   " select distinct  taxplan.taxname,taxplan.LessPerOnAmt,taxplan.orderby,iif((taxplanstructure.GSTTYPE=0 or taxplanstructure.GSTTYPE=1 or taxplanstructure.GSTTYPE=2 or taxplanstructure.GSTTYPE=4),taxplan.percent,iif(taxplanstructure.GSTTYPE=3,taxplan.TAXINQTY,taxplan.percent)) as txpercnt," & _
                   "iif(taxplanstructure.GSTTYPE=4 and taxplan.percent<>0,1,iif(taxplanstructure.GSTTYPE=3 and taxplan.percent=0 and taxplan.TAXINQTY<>0,2,0)) as [cessperorqty] " & _
                    " ,party.pname as tx, " & _
                    " taxplanstructure.GSTTYPE,taxplan.afterbefore from ( taxplan inner join party on taxplan.account=party.pcode)" & _
                   " LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby) " & _
                   " group by taxname,GSTTYPE,afterbefore,[cessperorqty]) as mrsql4 on mrsql3.taxper=mrsql4.taxname" & _
             " group by [Supply Type *],[Sub Type *],[Doc Type *],[Doc No *],[Doc Date *]," & _
              "[From_OtherPartyName],[From_GSTIN *],[From_Address1],[From_Address2],[From_Place]," & _
                "[From_Pin Code *],[From_State *],[Dispatch State *],[Legal Name],[GSTIN],[Address1]," & _
                  "[Address2],[Place],[PinCode],[State], " & _
                  " [Product], [Description],[HSN *],[Unit],sale.gross,mrsql4.taxwprcnt,mrsql4.GSTTYPE,[cessperorqty] ," & _
                   " invdate,afterbefore,[Trans ID],[Trans Name],[Trans Mode*],[Trans DocNo],[Trans Date],[Vehicle No],[Vehicle Type],[Distance (Km) *],[Mobile No]," & _
                   "[Email Id],[Approximate Distance],seriesname,csno order by invdate,seriesname,csno,mrsql4.taxwprcnt)) order by [Legal Name]"
            End If
        End If


        ' dtab4 is emptied and replaced by a fresh table, so the query result is the only content
        ' of the table added to gsthsn.
        dtab4.Clear()
        dtab4.Columns.Clear()
        dtab4.Dispose()
        dtab4 = New DataTable
        dtab4 = pmsFillTable(astds, asCon)

        ' Nulls are replaced by column type: an empty string for String, 0 for Double, and a fixed
        ' placeholder date for DateTime. Columns of any other type keep their nulls.
        For Each drow As DataRow In dtab4.Rows
            For Each dcol As DataColumn In dtab4.Columns
                If dcol.DataType Is GetType(System.String) AndAlso IsDBNull(drow(dcol)) Then
                    drow(dcol) = String.Empty
                ElseIf dcol.DataType Is GetType(System.Double) AndAlso IsDBNull(drow(dcol)) Then
                    drow(dcol) = 0
                ElseIf dcol.DataType Is GetType(System.DateTime) AndAlso IsDBNull(drow(dcol)) Then
                    drow(dcol) = "#01/01/2001#"
                End If
            Next
        Next
        ' Tables.Add on a DataSet raises an error when a table named "Client Detail" is already
        ' present. In that case control goes to DataFailed before any dtMain row is written.
        dtab4.TableName = "Client Detail"
        gsthsn.Tables.Add(dtab4)
        If pflag = True Then
            ' One row is added first. The loop below then pads dtMain until row J1+3 exists, so
            ' data always starts at row 3.
            drNew = dtMain.NewRow : dtMain.Rows.Add(drNew)
            dtab4.Dispose()
            dtab4 = New DataTable
            If gsthsn.Tables.Contains("Client Detail") Then
                dtab4 = gsthsn.Tables("Client Detail")
                For J1 As Integer = 0 To dtab4.Rows.Count - 1
                    ' For example, with dtMain empty on entry there is one row after the line
                    ' above. For J1 = 0, rows are added until the count reaches 4, and the first
                    ' client row lands in row 3.
                    Do While dtMain.Rows.Count <= J1 + 3
                        drNew = dtMain.NewRow : dtMain.Rows.Add(drNew)
                    Loop
                    ' Values are copied by position, so dtMain needs at least as many columns as
                    ' dtab4.
                    For J2 As Integer = 0 To dtab4.Columns.Count - 1
                        dtMain.Rows(J1 + 3)(J2) = dtab4.Rows(J1)(J2)
                        ' Columns 11 and 12 are rewritten as text with two decimals. Val turns an
                        ' empty or non-numeric value into 0.00.
                        If J2 = 11 Or J2 = 12 Then
                            dtMain.Rows(J1 + 3)(J2) = Format(Val(dtMain.Rows(J1 + 3)(J2).ToString), "########0.00")
                        End If
                    Next
                Next
            End If
            ' The summary counts distinct values through DefaultView.ToTable with distinct set to
            ' true. R3 is the number of recipients and i the number of invoice numbers.
            dtPK = New DataTable
            dtPK = dtab4.DefaultView.ToTable(True, "GSTIN/UIN of Recipient")
            R3 = dtPK.Rows.Count
            dtPK.Dispose()
            dtPK = New DataTable
            dtPK = dtab4.DefaultView.ToTable(True, "Invoice Number")
            i = dtPK.Rows.Count
            dtPK.Dispose()
            dtPK = New DataTable
            ' Invoice value is summed over distinct (number, value) pairs, so an invoice spread
            ' over several rows counts once. For example, invoice 7 on two rows with value 500
            ' adds 500, not 1000.
            dtPK = dtab4.DefaultView.ToTable(True, "Invoice Number", "Invoice Value")
            invamt1 = Val(dtPK.Compute("sum([Invoice Value])", "").ToString)
            ' Taxable value and cess are summed over every row, because each row carries its own
            ' share.
            invamt = Val(dtab4.Compute("sum([Taxable Value])", "").ToString)
            osamt = Val(dtab4.Compute("sum([Cess Amount])", "").ToString)
            ' Row 1 of dtMain holds the totals: recipients in column 0, invoices in column 2,
            ' invoice value in column 4, taxable value in column 11 and cess in column 12.
            dtMain.Rows(1)(0) = R3
            dtMain.Rows(1)(2) = i
            dtMain.Rows(1)(4) = Format(invamt1, "########0.00")
            dtMain.Rows(1)(11) = Format(invamt, "########0.00")
            dtMain.Rows(1)(12) = Format(osamt, "########0.00")
        End If
        ' Leaving here keeps a successful run from falling through into the error message below.
        Exit Sub
DataFailed:
        ' Any failing step jumps here. The user sees the error text, and dtMain keeps whatever
        ' rows were already written.
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub
#End Region


End Module
