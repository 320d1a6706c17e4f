' Converts flat, spreadsheet-like DataTables of sales, credit notes and purchases into nested
' dictionaries and arrays, writes them as JSON to a text file in the startup folder, and passes
' that file to dmUploaGSTFileToWeb, whose "OK" triggers a success message. dmSaveGSTR_1_Data and
' dmSaveGSTR_2_Data drive the process, and each section comes from a dmSaveGSTR_* function that
' first calls its dmGstr_*AllRecord* builder. Builders walk the rows once with a one-row
' look-ahead, closing item lines into invoices or notes and those into party or state groups, kept
' as DataTables nested in Object columns. Save functions read the builders' column names back as
' dictionary keys, and no state lives on the class.
Imports Newtonsoft.Json

Imports System
Imports System.IO
Imports System.Text
Imports System.Web
Imports System.Windows.Forms

Imports CrystalDecisions
Imports CrystalDecisions.CrystalReports
Imports CrystalDecisions.Shared

Public Class dorlelioClsGSTFileUpload

    ''' <summary>
    ''' Builds the GSTR_1 dictionary from gstin, fp, gt and the present sections, then serializes
    ''' it. fp is formatted "MMyyyy", giving six digits with the month before the year. gt becomes a
    ''' two-decimal string, so 1234.5 is written as "1234.50", a string rather than a number in the
    ''' JSON. ds feeds b2b and b2cl, and dsCrd feeds cdn. The function always returns Nothing, and
    ''' success is reported only through the message box.
    ''' </summary>
    Function dmSaveGSTR_1_Data(ByVal gstin As String, ByVal fp As Date, ByVal gt As Double, ByVal ds As DataSet, ByVal dsCrd As DataSet) As String

        Dim b2b As Object = New Object
        Dim js As New System.Web.Script.Serialization.JavaScriptSerializer()
        ' Raised to Int32.MaxValue because Serialize throws once the output passes the
        ' serializer's default length limit, which a large return can do.
        js.MaxJsonLength = Int32.MaxValue
        Dim MultiRecords(0) As Object
        Dim objDictionary As New Dictionary(Of Object, Object)
        objDictionary.Add("gstin", gstin)
        objDictionary.Add("fp", Format(fp, "MMyyyy"))
        objDictionary.Add("gt", Format(gt, "0.00"))
        ' The B2B step is not wrapped in Try, so an exception while grouping or converting sales
        ' rows propagates out and no file is written. The b2cl and cdn steps below swallow their
        ' exceptions, and their key is then simply left out.
        If ds.Tables(0).Rows.Count > 0 Then
            b2b = dmSaveGSTR_1_B2B(ds)
            If Not b2b Is Nothing Then
                objDictionary.Add("b2b", b2b)
            End If
        End If

        If ds.Tables(0).Rows.Count > 0 Then
            b2b = New Object
            Try
                ' The state code passed here is written to every B2CL invoice row and to the
                ' single state group, so the "b2cl" array holds one entry keyed by it.
                b2b = dmSaveGSTR_1_B2CL(ds, "01")
                If Not b2b Is Nothing Then
                    objDictionary.Add("b2cl", b2b)
                End If
            Catch ex As Exception

            End Try
        End If

        ' Credit notes come from the first table of dsCrd, independent of the sales DataSet.
        If dsCrd.Tables(0).Rows.Count > 0 Then
            b2b = New Object
            Try
                b2b = dmSaveGSTR_1_CDN(dsCrd)
                If Not b2b Is Nothing Then
                    objDictionary.Add("cdn", b2b)
                End If
            Catch ex As Exception

            End Try

        End If

        MultiRecords(0) = objDictionary
        ' WriteAllText with append set to False overwrites gstr1.txt on each run, so the file
        ' holds only the latest payload.
        My.Computer.FileSystem.WriteAllText(Application.StartupPath & "\gstr1.txt", js.Serialize(objDictionary), False)
        Dim jsonResponse As String
        ' The helper returns "OK" only when the file could be opened and read in full. An empty
        ' string shows no message at all, and UCase makes the comparison ignore case.
        jsonResponse = dmUploaGSTFileToWeb(Application.StartupPath & "\gstr1.txt")
        If UCase(jsonResponse) = "OK" Then
            MessageBox.Show("Uploaded successfully.")
        End If

        Return Nothing

    End Function
    ''' <summary>
    ''' Produces the "b2b" array: one dictionary per party group from dmGstr_1AllRecordB2B, each
    ''' holding ctin and an "inv" array of invoice dictionaries with their "itms". It returns
    ''' Nothing when the builder produced no group, which makes the caller omit the key.
    ''' Invoice-level val, idt and pos pass through as the text stored in the builder's untyped
    ''' columns, so val is a JSON string. Item rates and amounts go through Val and serialize as
    ''' numbers: a txval of "1500.50" becomes 1500.5, and a blank cell becomes 0.
    ''' </summary>
    Function dmSaveGSTR_1_B2B(ByVal ds As DataSet) As Object

        Dim invNo As String = String.Empty
        Dim MultiRecords(0) As Object
        Dim b2Bdic As New Dictionary(Of String, Object)
        Dim invDic As New Dictionary(Of String, Object)
        Dim invItmDic As New Dictionary(Of String, Object)
        Dim ItmList(1) As Object
        Dim js As New System.Web.Script.Serialization.JavaScriptSerializer()
        Dim allItm(0) As Object
        Dim dsGstr1 As New DataSet
        Dim dtGstr1 As New DataTable
        Dim dtb2blst As New DataTable
        Dim dtitmlst As New DataTable


        dsGstr1 = dmGstr_1AllRecordB2B(ds)
        dtGstr1 = dsGstr1.Tables(0)

        Dim countb2b As Long
        Dim countInv As Long
        Dim countitm As Long

        If dtGstr1.Rows.Count = 0 Then
            Return Nothing
        End If
        dtb2blst = dtGstr1.Rows(0).Item("b2bLst")
        ' One slot per party group. countb2b is a Long that starts at 0 and fills the slots in
        ' order.
        ReDim MultiRecords(dtGstr1.Rows.Count - 1)

        For Each ar As DataRow In dtGstr1.Rows
            b2Bdic = New Dictionary(Of String, Object)
            b2Bdic.Add("ctin", ar("ctin"))

            dtb2blst = New DataTable
            dtb2blst = ar("b2bLst")

            countInv = 0
            ' Each party's nested table holds only the invoices closed while that party was
            ' current. The cstin filter still drops any invoice whose cstin differs from the
            ' group's ctin, and the same Select is run again below to size the array.
            For Each ar1 As DataRow In dtb2blst.Select("cstin = '" & ar("ctin") & "'")
                countitm = 0
                If countInv = 0 Then
                    ' ReDim without Preserve allocates a fresh array for each party, so every
                    ' b2Bdic gets its own "inv" array. Reusing one array would leave all parties
                    ' pointing at the last party's invoices.
                    ReDim ItmList(dtb2blst.Select("cstin = '" & ar("ctin") & "'").Length - 1)
                End If
                dtitmlst = New DataTable
                dtitmlst = ar1("itmList")
                ' Items are matched to their invoice through inum. The builder set inum to the
                ' invoice's INV NO on every line, continuation lines included.
                For Each ar2 As DataRow In dtitmlst.Select("inum = '" & ar1("inum") & "'")
                    If countitm = 0 Then
                        ' A fresh items array for each invoice, for the same reason as the ReDim
                        ' of ItmList above.
                        ReDim allItm(dtitmlst.Select("inum = '" & ar1("inum") & "'").Length - 1)
                    End If

                    invItmDic = New Dictionary(Of String, Object)
                    ' num, status, ty and hsn_sc stay as the text the builder stored. num was
                    ' already reduced by Val in the builder, so a PRD SNO of "3a" arrives here as
                    ' "3", and status is always "A".
                    invItmDic.Add("num", ar2("num"))
                    invItmDic.Add("status", ar2("status"))
                    invItmDic.Add("ty", ar2("ty"))
                    invItmDic.Add("hsn_sc", ar2("hsn_sc"))
                    invItmDic.Add("txval", Val(ar2("txval")))
                    invItmDic.Add("irt", Val(ar2("irt")))
                    invItmDic.Add("iamt", Val(ar2("iamt")))

                    invItmDic.Add("crt", Val(ar2("crt")))
                    invItmDic.Add("camt", Val(ar2("camt")))
                    invItmDic.Add("srt", Val(ar2("srt")))
                    invItmDic.Add("samt", Val(ar2("samt")))


                    allItm(countitm) = invItmDic
                    countitm = countitm + 1
                Next

                invDic = New Dictionary(Of String, Object)
                ' flag and chksum are always empty strings and pro_ass is always "Y", as the
                ' builder writes them. idt is already dd-MM-yyyy text, and rchrg is "N" when the
                ' sheet left REVERSE CHRG empty.
                invDic.Add("flag", ar1("flag"))
                invDic.Add("chksum", ar1("chksum"))
                invDic.Add("inum", ar1("inum"))
                invDic.Add("idt", ar1("idt"))
                invDic.Add("val", ar1("val"))
                invDic.Add("pos", ar1("pos"))
                invDic.Add("rchrg", ar1("rchrg"))
                invDic.Add("pro_ass", ar1("pro_ass"))
                invDic.Add("itms", allItm)

                ItmList(countInv) = invDic
                countInv = countInv + 1
            Next

            b2Bdic.Add("inv", ItmList)
            MultiRecords(countb2b) = b2Bdic
            countb2b = countb2b + 1
        Next
        Return (MultiRecords)

    End Function

    ''' <summary>
    ''' Produces the "b2cl" array the same way as the B2B conversion, but grouped by state_cd, with
    ''' the party name as cname on each invoice and no item status. dmGstr_1AllRecordB2CL always
    ''' adds exactly one state row, so the result is a one-element array whose state_cd is
    ''' StateCode. Item num goes through Val here, so unlike the B2B items it serializes as a
    ''' number.
    ''' </summary>
    Function dmSaveGSTR_1_B2CL(ByVal ds As DataSet, ByVal StateCode As String) As Object

        Dim invNo As String = String.Empty
        Dim MultiRecords(0) As Object
        Dim b2Bdic As New Dictionary(Of String, Object)
        Dim invDic As New Dictionary(Of String, Object)
        Dim invItmDic As New Dictionary(Of String, Object)
        Dim ItmList(1) As Object
        Dim js As New System.Web.Script.Serialization.JavaScriptSerializer()
        Dim allItm(0) As Object
        Dim dsGstr1 As New DataSet
        Dim dtGstr1 As New DataTable
        Dim dtb2blst As New DataTable
        Dim dtitmlst As New DataTable


        dsGstr1 = dmGstr_1AllRecordB2CL(ds, StateCode)
        dtGstr1 = dsGstr1.Tables(0)

        Dim countb2b As Long
        Dim countInv As Long
        Dim countitm As Long

        If dtGstr1.Rows.Count = 0 Then
            Return Nothing
        End If
        dtb2blst = dtGstr1.Rows(0).Item("b2bLst")
        ReDim MultiRecords(dtGstr1.Rows.Count - 1)

        For Each ar As DataRow In dtGstr1.Rows
            b2Bdic = New Dictionary(Of String, Object)
            b2Bdic.Add("state_cd", ar("state_cd"))

            dtb2blst = New DataTable
            dtb2blst = ar("b2bLst")

            countInv = 0
            ' Every invoice row carries the same StateCode, so this filter selects all B2CL
            ' invoices.
            For Each ar1 As DataRow In dtb2blst.Select("state_cd = '" & ar("state_cd") & "'")
                countitm = 0
                If countInv = 0 Then
                    ReDim ItmList(dtb2blst.Select("state_cd = '" & ar("state_cd") & "'").Length - 1)
                End If
                dtitmlst = New DataTable
                dtitmlst = ar1("itmList")
                ' Here the inum filter is what separates the invoices. The builder hands every
                ' invoice row the same item table, which is never cleared and so accumulates the
                ' lines of all B2C invoices. INV NO therefore has to be unique among B2C rows, or
                ' two invoices with the same number would each list the other's lines.
                For Each ar2 As DataRow In dtitmlst.Select("inum = '" & ar1("inum") & "'")
                    If countitm = 0 Then
                        ReDim allItm(dtitmlst.Select("inum = '" & ar1("inum") & "'").Length - 1)
                    End If

                    invItmDic = New Dictionary(Of String, Object)


                    invItmDic.Add("num", Val(ar2("num")))
                    invItmDic.Add("ty", ar2("ty"))
                    invItmDic.Add("hsn_sc", ar2("hsn_sc"))
                    invItmDic.Add("txval", Val(ar2("txval")))
                    invItmDic.Add("irt", Val(ar2("irt")))
                    invItmDic.Add("iamt", Val(ar2("iamt")))

                    invItmDic.Add("crt", Val(ar2("crt")))
                    invItmDic.Add("camt", Val(ar2("camt")))
                    invItmDic.Add("srt", Val(ar2("srt")))
                    invItmDic.Add("samt", Val(ar2("samt")))


                    allItm(countitm) = invItmDic
                    countitm = countitm + 1
                Next

                invDic = New Dictionary(Of String, Object)
                invDic.Add("flag", ar1("flag"))
                invDic.Add("chksum", ar1("chksum"))
                ' cname is the PARTY NAME that the builder kept in its PartyCstin variable.
                invDic.Add("cname", ar1("cname"))
                invDic.Add("inum", ar1("inum"))
                invDic.Add("idt", ar1("idt"))
                invDic.Add("val", ar1("val"))
                invDic.Add("pos", ar1("pos"))
                invDic.Add("pro_ass", ar1("pro_ass"))
                invDic.Add("itms", allItm)

                ItmList(countInv) = invDic
                countInv = countInv + 1
            Next

            b2Bdic.Add("inv", ItmList)
            MultiRecords(countb2b) = b2Bdic
            countb2b = countb2b + 1
        Next
        Return (MultiRecords)

    End Function
    ''' <summary>
    ''' Returns a fixed one-element skeleton with the same keys as a data-driven B2CL entry: one
    ''' state holding one invoice with one item. Its strings are empty and every item value is 1,
    ''' and the output does not depend on invNo.
    ''' </summary>
    Function dmSaveGSTR_1_B2CL(ByVal invNo As String) As Object

        Dim MultiRecords(0) As Object
        Dim b2cldic As New Dictionary(Of Object, Object)
        Dim invdic As New Dictionary(Of Object, Object)
        Dim itmdic As New Dictionary(Of Object, Object)
        Dim ItmList(0) As Object
        Dim js As New System.Web.Script.Serialization.JavaScriptSerializer()
        Dim allItm(0) As Object


        b2cldic.Add("state_cd", "")

        invdic.Add("flag", "")
        invdic.Add("chksum", "")
        invdic.Add("cname", "")
        invdic.Add("inum", "")
        invdic.Add("idt", "")
        invdic.Add("val", "")
        invdic.Add("pos", "")
        invdic.Add("pro_ass", "")

        itmdic.Add("num", 1)
        itmdic.Add("ty", 1)
        itmdic.Add("hsn_sc", 1)
        itmdic.Add("txval", 1)
        itmdic.Add("irt", 1)
        itmdic.Add("iamt", 1)
        itmdic.Add("crt", 1)
        itmdic.Add("camt", 1)
        itmdic.Add("srt", 1)
        itmdic.Add("samt", 1)

        allItm(0) = itmdic
        invdic.Add("itms", allItm)


        ItmList(0) = invdic

        b2cldic.Add("inv", ItmList)

        MultiRecords(0) = b2cldic

        Return (MultiRecords)
    End Function
    ''' <summary>
    ''' Returns a one-element array holding a single flat B2CS record with placeholder values. flag,
    ''' chksum and state_cd are empty strings, every other key is 1, and invNo is not read.
    ''' </summary>
    Function dmSaveGSTR_1_B2CS(ByVal invNo As String) As Object

        Dim MultiRecords(0) As Object
        Dim b2csdic As New Dictionary(Of Object, Object)
        Dim js As New System.Web.Script.Serialization.JavaScriptSerializer()

        b2csdic.Add("flag", "")
        b2csdic.Add("chksum", "")
        b2csdic.Add("state_cd", "")
        b2csdic.Add("ty", 1)
        b2csdic.Add("hsn_sc", 1)
        b2csdic.Add("txval", 1)
        b2csdic.Add("irt", 1)
        b2csdic.Add("iamt", 1)
        b2csdic.Add("crt", 1)
        b2csdic.Add("camt", 1)
        b2csdic.Add("srt", 1)
        b2csdic.Add("samt", 1)
        b2csdic.Add("pro_ass", 1)

        MultiRecords(0) = b2csdic

        Return (MultiRecords)
    End Function
    ''' <summary>
    ''' Groups the credit-note sheet through dmGstr_1AllRecordCDN into one row per party (cgstin,
    ''' typ, cname) with a nested table of notes in the CDN column. It returns Nothing when no
    ''' party was grouped.
    ''' </summary>
    Function dmSaveGSTR_1_CDN(ByVal ds As DataSet) As Object

        Dim invNo As String = String.Empty
        Dim MultiRecords(0) As Object
        Dim b2Bdic As New Dictionary(Of String, Object)
        Dim invDic As New Dictionary(Of String, Object)
        Dim ItmList(0) As Object
        Dim js As New System.Web.Script.Serialization.JavaScriptSerializer()
        Dim dsInvs As New DataTable
        Dim dtitmlst As New DataTable

        dsInvs = dmGstr_1AllRecordCDN(ds).Tables(0)
        Dim CountB2B As Integer
        Dim CountINV As Integer

        If dsInvs.Rows.Count = 0 Then
            Return Nothing
        End If
        ReDim MultiRecords(dsInvs.Rows.Count - 1)
        CountB2B = 0
        CountINV = 0
        For Each ar As DataRow In dsInvs.Rows
            CountINV = 0
            b2Bdic = New Dictionary(Of String, Object)
            b2Bdic.Add("cgstin", ar("cgstin").ToString)
            b2Bdic.Add("typ", ar("typ").ToString)
            ' The cname key is always present but filled only for B2C groups. typ is the B2B or
            ' B2C label the builder derived from whether PARTY CGSTIN was blank.
            If ar("typ") = "B2C" Then
                b2Bdic.Add("cname", ar("cname").ToString)
            Else
                b2Bdic.Add("cname", "")
            End If
            dtitmlst = New DataTable
            dtitmlst = ar("CDN")
            ' Sized from the group's note count. Each group holds at least one note because the
            ' builder adds the current line before it may close the group.
            ReDim ItmList(dtitmlst.Rows.Count - 1)
            For Each ar1 As DataRow In dtitmlst.Rows
                invDic = New Dictionary(Of String, Object)

                invDic.Add("ntty", ar1("ntty").ToString)
                ' Val keeps only the leading number, so a note number "45A" becomes 45, and one
                ' that starts with letters, such as "CN45", becomes 0.
                invDic.Add("nt_num", Val(ar1("nt_num")))
                invDic.Add("nt_dt", ar1("nt_dt"))
                ' Reasons are cut to their first 30 characters, so a 45-character REASON keeps
                ' characters 1 to 30. nt_dt and idt pass on as the text the builder stored.
                invDic.Add("rsn", Mid(ar1("rsn"), 1, 30).ToString)
                invDic.Add("inum", ar1("inum").ToString)
                invDic.Add("idt", ar1("idt"))
                invDic.Add("val", Val(ar1("val")))
                invDic.Add("irt", Val(ar1("irt")))
                invDic.Add("iamt", Val(ar1("iamt")))
                invDic.Add("crt", Val(ar1("crt")))
                invDic.Add("camt", Val(ar1("camt")))
                invDic.Add("srt", Val(ar1("srt")))
                invDic.Add("samt", Val(ar1("samt")))

                ItmList(CountINV) = invDic
                CountINV = CountINV + 1
            Next

            b2Bdic.Add("cdn", ItmList)
            MultiRecords(CountB2B) = b2Bdic
            CountB2B = CountB2B + 1
        Next
        Return (MultiRecords)

    End Function
    ''' <summary>
    ''' Groups the B2B rows of ds.Tables(0) into a "B2B" table of (ctin, b2bLst). Each b2bLst is a
    ''' table of invoice rows, and each invoice's itmList is a table of its lines. PARTY CSTIN is
    ''' kept from the last row that filled it. Invoices and groups are closed by looking at the next
    ''' row, and whatever is still open after the loop is closed there.
    ''' </summary>
    Function dmGstr_1AllRecordB2B(ByVal ds As DataSet) As DataSet

        Dim dsNew As New DataSet("GSTR1")
        Dim dt As New DataTable
        Dim dtExcel As New DataTable("finalB2B")
        Dim dtInv As New DataTable("Invoice")
        Dim dtb2b As New DataTable("B2B")
        Dim dtInvItm As New DataTable("InvoiceItm")

        dt = ds.Tables(0).Copy

        Dim invDate As Date
        Dim invTotVal As Double
        Dim InvPos As String = ""
        Dim InvRev As String = ""
        Dim InvType As String = ""

        dtb2b.Columns.Add("ctin")
        dtb2b.Columns.Add("b2bLst", type:=System.Type.GetType("System.Object"))
        dtInv.Columns.Add("cstin")
        dtInv.Columns.Add("flag")
        dtInv.Columns.Add("chksum")
        dtInv.Columns.Add("inum")
        dtInv.Columns.Add("idt")
        dtInv.Columns.Add("val")
        dtInv.Columns.Add("pos")
        dtInv.Columns.Add("rchrg")
        dtInv.Columns.Add("pro_ass")
        dtInv.Columns.Add("itmList", type:=System.Type.GetType("System.Object"))

        dtInvItm.Columns.Add("inum")
        dtInvItm.Columns.Add("num")
        dtInvItm.Columns.Add("status")
        dtInvItm.Columns.Add("ty")
        dtInvItm.Columns.Add("hsn_sc")
        dtInvItm.Columns.Add("txval")
        dtInvItm.Columns.Add("irt")
        dtInvItm.Columns.Add("iamt")
        dtInvItm.Columns.Add("crt")
        dtInvItm.Columns.Add("camt")
        dtInvItm.Columns.Add("srt")
        dtInvItm.Columns.Add("samt")


        Dim tempInv As String = String.Empty
        Dim tempCstin As String = String.Empty
        Dim isAllNewInv As Boolean = False 'true means - > we have to add all items for this invoice
        Dim isNextNewInv As Boolean = False 'true means - > we set invno dt etc. detail
        Dim PartyCstin As String = String.Empty
        Dim addb2bitm As Boolean
        Dim addb2bInv As Boolean
        Dim drRows() As DataRow
        Dim cnt As Long
        ' Worked example: R1 is party A, INV 1; R2 is a continuation line with blank TYPE, party
        ' and INV NO; R3 is party A, INV 2; R4 is party B, INV 3. R1 sees a blank INV NO ahead and
        ' stays open. R2 sees INV 2 ahead and closes invoice 1 with two lines; the party ahead is
        ' still A, so the group stays open. R3 closes invoice 2 and, seeing B ahead, closes group
        ' A with invoices 1 and 2. R4 looks at itself and closes invoice 3, and the lines after
        ' the loop add group B.
        For Each dr As DataRow In dt.Rows
            ' cnt is the index of the next row. On the last row it is clamped so the look-ahead is
            ' dr itself: with four rows, dr at index 2 and dr at index 3 both look at index 3.
            cnt = cnt + 1
            If dt.Rows.Count = cnt Then
                cnt = dt.Rows.Count - 1
            End If
            ' A row with a blank TYPE is a continuation line and keeps the type of the invoice
            ' above it, so that it stays with its invoice.
            If dr("TYPE").ToString <> "" Then InvType = dr("TYPE").ToString
            If InvType = "B2B" Then
                If Not dr("PARTY CSTIN").ToString.Trim = "" Then
                    PartyCstin = dr("PARTY CSTIN").ToString.Trim
                End If
                ' The invoice built so far is closed when the look-ahead row starts another
                ' invoice (INV NO filled), of this or any other type. Continuation rows with a
                ' blank INV NO keep adding items to the open invoice.
                If dt.Rows(cnt)("INV NO").ToString.Trim <> "" Then
                    addb2bitm = True
                End If
                If dr("INV NO").ToString.Trim = "" Then
                    isAllNewInv = True
                Else
                    ' Only a row with INV NO sets the invoice header, and continuation lines reuse
                    ' its number, date, value, POS and reverse charge. INV DATE is assigned to a
                    ' Date, so a blank or non-date cell on such a row makes the conversion throw.
                    tempInv = dr("INV NO")
                    invDate = dr("INV DATE")
                    invTotVal = Val(dr("INV VALUE"))
                    InvPos = dr("POS").ToString
                    ' A missing REVERSE CHRG defaults to "N", and a present value is kept as it
                    ' is.
                    InvRev = IIf(IsDBNull(dr("REVERSE CHRG")), "N", dr("REVERSE CHRG"))
                    isAllNewInv = False
                    isNextNewInv = True
                End If
                With dr
                    ' Every B2B line, header or continuation, becomes an item of the open invoice
                    ' with status "A". PRD SNO passes through Val, so a blank serial becomes 0.
                    dtInvItm.Rows.Add(tempInv, Val(.Item("PRD SNO").ToString), "A", .Item("ITEM TYPE").ToString, .Item("HSN NO").ToString, .Item("TAXABLE VALUE"), .Item("IGST TAX PER"), .Item("IGST TAX AMT"), .Item("CGST TAX PER"), .Item("CGST TAX AMT"), .Item("SGST TAX PER"), .Item("SGST TAX AMT"))
                End With
                If addb2bitm Then
                    With dr
                        ' The item table is copied before it is cleared, so each invoice row keeps
                        ' its own lines. Storing dtInvItm itself would leave every invoice
                        ' pointing at the emptied, reused table.
                        dtInv.Rows.Add(PartyCstin, "", "", tempInv, Format(invDate, "dd-MM-yyyy"), invTotVal, InvPos, InvRev, "Y", dtInvItm.Copy)
                        dtInvItm.Rows.Clear()
                    End With

                    If Not dt.Rows(cnt) Is dr Then

                        ' The party group (PartyCstin) is closed when the look-ahead row names
                        ' another party, or none (an unregistered buyer). On the last row the
                        ' look-ahead is dr itself, and the group is closed after the loop.
                        If PartyCstin <> dt.Rows(cnt)("PARTY CSTIN").ToString.Trim Then
                            addb2bInv = True
                        End If
                    End If
                    addb2bitm = False
                End If
                If addb2bInv Then
                    ' Copied and then cleared for the same reason, so the next party starts with
                    ' an empty invoice table.
                    dtb2b.Rows.Add(PartyCstin, dtInv.Copy)
                    dtInv.Rows.Clear()
                    addb2bInv = False
                End If
            End If
        Next
        ' The look-ahead never closes the last invoice or the last party group, so they are closed here.
        If dtInvItm.Rows.Count > 0 Then dtInv.Rows.Add(PartyCstin, "", "", tempInv, Format(invDate, "dd-MM-yyyy"), invTotVal, InvPos, InvRev, "Y", dtInvItm.Copy)
        If dtInv.Rows.Count > 0 Then dtb2b.Rows.Add(PartyCstin, dtInv.Copy)

        dsNew.Tables.Add(dtb2b)

        Return dsNew
    End Function
    ''' <summary>
    ''' Groups B2C sales rows and their continuation lines into invoices under one state_cd
    ''' row. Grouping follows the same look-ahead scheme as the B2B builder.
    ''' </summary>
    Function dmGstr_1AllRecordB2CL(ByVal ds As DataSet, ByVal stateCode As String) As DataSet 'if b2c not contain gst no and anot add in all b2c than data will lost.....

        Dim dsNew As New DataSet("GSTR1")
        Dim dt As New DataTable
        Dim dtExcel As New DataTable("finalB2B")
        Dim dtInv As New DataTable("Invoice")
        Dim dtb2b As New DataTable("B2B")
        Dim dtInvItm As New DataTable("InvoiceItm")

        dt = ds.Tables(0).Copy

        Dim invDate As Date
        Dim invTotVal As Double
        Dim InvPos As String = ""
        Dim InvRev As String = ""
        Dim InvType As String = ""

        dtb2b.Columns.Add("state_cd")
        dtb2b.Columns.Add("b2bLst", type:=System.Type.GetType("System.Object"))
        dtInv.Columns.Add("state_cd")
        dtInv.Columns.Add("flag")
        dtInv.Columns.Add("chksum")
        dtInv.Columns.Add("cname")
        dtInv.Columns.Add("inum")
        dtInv.Columns.Add("idt")
        dtInv.Columns.Add("val")
        dtInv.Columns.Add("pos")
        dtInv.Columns.Add("pro_ass")
        dtInv.Columns.Add("itmList", type:=System.Type.GetType("System.Object"))


        dtInvItm.Columns.Add("inum")
        dtInvItm.Columns.Add("num")
        dtInvItm.Columns.Add("ty")
        dtInvItm.Columns.Add("hsn_sc")
        dtInvItm.Columns.Add("txval")
        dtInvItm.Columns.Add("irt")
        dtInvItm.Columns.Add("iamt")
        dtInvItm.Columns.Add("crt")
        dtInvItm.Columns.Add("camt")
        dtInvItm.Columns.Add("srt")
        dtInvItm.Columns.Add("samt")

        Dim tempInv As String = String.Empty
        Dim tempCstin As String = String.Empty
        Dim isAllNewInv As Boolean = False 'true means - > we have to add all items for this invoice
        Dim isNextNewInv As Boolean = False 'true means - > we set invno dt etc. detail
        Dim PartyCstin As String = String.Empty
        Dim addb2bitm As Boolean
        Dim addb2bInv As Boolean
        Dim drRows() As DataRow
        Dim cnt As Long

        For Each dr As DataRow In dt.Rows
            cnt = cnt + 1
            If dt.Rows.Count = cnt Then
                cnt = dt.Rows.Count - 1
            End If
            ' B2C rows are grouped by PARTY NAME, which is kept in PartyCstin and written to
            ' the cname column. Continuation lines keep the type of the invoice above them.
            If dr("TYPE").ToString <> "" Then InvType = dr("TYPE").ToString
            If InvType = "B2C" Then
                If Not dr("PARTY NAME").ToString.Trim = "" Then
                    PartyCstin = dr("PARTY NAME").ToString.Trim
                End If
                ' The invoice is closed when the look-ahead row has INV NO and PARTY NAME
                ' filled, and on the last row, where the look-ahead is dr itself.
                If dt.Rows(cnt)("INV NO").ToString.Trim <> "" And dt.Rows(cnt)("PARTY NAME").ToString.Trim <> "" Or dt.Rows(cnt) Is dr Then
                    addb2bitm = True
                End If
                If dr("INV NO").ToString.Trim = "" Then
                    isAllNewInv = True
                Else
                    tempInv = dr("INV NO")
                    invDate = dr("INV DATE")
                    invTotVal = Val(dr("INV VALUE"))
                    InvPos = dr("POS").ToString
                    InvRev = IIf(IsDBNull(dr("REVERSE CHRG")), "N", dr("REVERSE CHRG"))
                    isAllNewInv = False
                    isNextNewInv = True
                End If
                With dr
                    dtInvItm.Rows.Add(tempInv, Val(.Item("PRD SNO").ToString), .Item("ITEM TYPE").ToString, .Item("HSN NO").ToString, .Item("TAXABLE VALUE"), .Item("IGST TAX PER"), .Item("IGST TAX AMT"), .Item("CGST TAX PER"), .Item("CGST TAX AMT"), .Item("SGST TAX PER"), .Item("SGST TAX AMT"))
                End With

                If addb2bitm Then
                    With dr
                        ' Unlike the B2B builder, this stores the item table itself and never
                        ' clears it. Every invoice row therefore references one table holding all
                        ' B2C lines seen so far, and dmSaveGSTR_1_B2CL separates them again by
                        ' inum. The first column is the stateCode argument, not a value read from
                        ' the row.
                        dtInv.Rows.Add(stateCode, "", "", PartyCstin, tempInv, (Format(invDate, "dd-MM-yyyy")), invTotVal, InvPos, "Y", dtInvItm)
                    End With

                    If Not dt.Rows(cnt)("PARTY CSTIN").ToString.Trim = "" Then

                        If dr("PARTY CSTIN").ToString.Trim <> dt.Rows(cnt)("PARTY CSTIN").ToString.Trim Then
                            addb2bInv = True
                        End If
                    End If
                    addb2bitm = False
                End If
            End If
        Next

        ' One state row is always added, even when no B2C row exists, so the result has exactly
        ' one group, possibly with an empty invoice table.
        dtb2b.Rows.Add(stateCode, dtInv)
        dsNew.Tables.Add(dtb2b)

        Return dsNew
    End Function

    ''' <summary>
    ''' Walks every row of ds.Tables(0) with no TYPE filter and turns each row into one note line.
    ''' Lines gather into a group until the look-ahead closes it, and each group row stores
    ''' PartyCstin, cname, PartyName and a copy of the lines. The variable cname holds the B2B or
    ''' B2C label and goes to the typ column, while PartyName goes to the cname column.
    ''' </summary>
    Function dmGstr_1AllRecordCDN(ByVal ds As DataSet) As DataSet

        Dim dsNew As New DataSet("GSTR1")
        Dim dt As New DataTable
        Dim dtExcel As New DataTable("finalB2B")
        Dim dtInv As New DataTable("Invoice")
        Dim dtb2b As New DataTable("CDN")
        Dim dtInvItm As New DataTable("InvoiceItm")

        dt = ds.Tables(0).Copy

        Dim invDate As Date
        Dim invTotVal As Double
        Dim InvPos As String = ""
        Dim InvRev As String = ""

        dtb2b.Columns.Add("cgstin")
        dtb2b.Columns.Add("typ")
        dtb2b.Columns.Add("cname")
        dtb2b.Columns.Add("cdn", type:=System.Type.GetType("System.Object"))

        dtInvItm.Columns.Add("ntty")
        dtInvItm.Columns.Add("nt_num")
        dtInvItm.Columns.Add("nt_dt")
        dtInvItm.Columns.Add("rsn")
        dtInvItm.Columns.Add("inum")
        dtInvItm.Columns.Add("idt")
        dtInvItm.Columns.Add("val")
        dtInvItm.Columns.Add("irt")
        dtInvItm.Columns.Add("iamt")
        dtInvItm.Columns.Add("crt")
        dtInvItm.Columns.Add("camt")
        dtInvItm.Columns.Add("srt")
        dtInvItm.Columns.Add("samt")

        Dim cname As String

        Dim tempInv As String = String.Empty
        Dim tempCstin As String = String.Empty
        Dim isAllNewInv As Boolean = False 'true means - > we have to add all items for this invoice
        Dim isNextNewInv As Boolean = False 'true means - > we set invno dt etc. detail
        Dim PartyCstin As String = String.Empty
        Dim PartyName As String = String.Empty
        Dim addb2bitm As Boolean
        Dim cnt As Long
        For Each dr As DataRow In dt.Rows

            cnt = cnt + 1
            If dt.Rows.Count = cnt Then
                cnt = dt.Rows.Count - 1
            End If

            ' Party fields change only on a row that names a party, and both are overwritten
            ' together. A row with only PARTY NAME therefore clears the GSTIN and marks the group
            ' B2C.
            If dr("PARTY CGSTIN").ToString.Trim <> "" Or dr("PARTY NAME").ToString.Trim <> "" Then
                PartyCstin = dr("PARTY CGSTIN").ToString.Trim
                PartyName = dr("PARTY NAME").ToString.Trim
                If PartyCstin.Trim = "" Then
                    cname = "B2C"
                Else
                    cname = "B2B"

                End If
            End If

            ' The note group is closed when the look-ahead row has ORG INV NO and names a party
            ' (PARTY CGSTIN or PARTY NAME), and on the last row, where the look-ahead is dr itself.
            If dt.Rows(cnt)("ORG INV NO").ToString.Trim <> "" And (dt.Rows(cnt)("PARTY CGSTIN").ToString.Trim <> "" Or dt.Rows(cnt)("PARTY NAME").ToString.Trim <> "") Or dt.Rows(cnt) Is dr Then
                ' A group closes whenever the next row names a party and an original invoice. The
                ' same party on two such consecutive rows therefore yields two separate groups of
                ' one note each. Only rows lacking ORG INV NO, or lacking both party cells, join
                ' the open group.
                addb2bitm = True
            End If

            With dr
                ' CDT NO and CDT DATE are stored as text, while ORG INV NO and ORG INV DATE go raw
                ' into the untyped columns.
                dtInvItm.Rows.Add(.Item("CR TYPE"), (.Item("CDT NO").ToString), .Item("CDT DATE").ToString, .Item("REASON").ToString, .Item("ORG INV NO"), .Item("ORG INV DATE"), .Item("TAXABLE VALUE"), .Item("IGST TAX PER"), .Item("IGST TAX AMT"), .Item("CGST TAX PER"), .Item("CGST TAX AMT"), .Item("SGST TAX PER"), .Item("SGST TAX AMT"))

                If addb2bitm Then
                    ' Copied before the Clear so that each group keeps its own lines.
                    dtb2b.Rows.Add(PartyCstin, cname, PartyName, dtInvItm.Copy)

                    dtInvItm.Rows.Clear()

                    addb2bitm = False
                End If

            End With

        Next


        dsNew.Tables.Add(dtb2b)


        Return dsNew
    End Function

    '''''''''''''''''''''Do not TOUCH'''''''''''''''''''''''''''
    Function dmGstr_1AllRecord(ByVal ds As DataSet, ByVal stateCode As String) As DataSet

        ' Builds the same state-grouped invoice tables as dmGstr_1AllRecordB2CL, but it selects
        ' rows whose own TYPE is "B2C" or blank instead of carrying the type forward. It closes an
        ' invoice only when the look-ahead has both INV NO and PARTY NAME. On the last row the
        ' look-ahead is that row itself, so a final continuation line without INV NO leaves its
        ' invoice out. The item table is shared and never cleared, and exactly one state row is
        ' returned.
        Dim dsNew As New DataSet("GSTR1")
        Dim dt As New DataTable
        Dim dtExcel As New DataTable("finalB2B")
        Dim dtInv As New DataTable("Invoice")
        Dim dtb2b As New DataTable("B2B")
        Dim dtInvItm As New DataTable("InvoiceItm")

        dt = ds.Tables(0).Copy

        Dim invDate As Date
        Dim invTotVal As Double
        Dim InvPos As String = ""
        Dim InvRev As String = ""

        dtb2b.Columns.Add("state_cd")
        dtb2b.Columns.Add("b2bLst", type:=System.Type.GetType("System.Object"))
        dtInv.Columns.Add("state_cd")
        dtInv.Columns.Add("flag")
        dtInv.Columns.Add("chksum")
        dtInv.Columns.Add("cname")
        dtInv.Columns.Add("inum")
        dtInv.Columns.Add("idt")
        dtInv.Columns.Add("val")
        dtInv.Columns.Add("pos")
        dtInv.Columns.Add("pro_ass")
        dtInv.Columns.Add("itmList", type:=System.Type.GetType("System.Object"))


        dtInvItm.Columns.Add("inum")
        dtInvItm.Columns.Add("num")
        dtInvItm.Columns.Add("ty")
        dtInvItm.Columns.Add("hsn_sc")
        dtInvItm.Columns.Add("txval")
        dtInvItm.Columns.Add("irt")
        dtInvItm.Columns.Add("iamt")
        dtInvItm.Columns.Add("crt")
        dtInvItm.Columns.Add("camt")
        dtInvItm.Columns.Add("srt")
        dtInvItm.Columns.Add("samt")

        Dim tempInv As String = String.Empty
        Dim tempCstin As String = String.Empty
        Dim isAllNewInv As Boolean = False 'true means - > we have to add all items for this invoice
        Dim isNextNewInv As Boolean = False 'true means - > we set invno dt etc. detail
        Dim PartyCstin As String = String.Empty
        Dim addb2bitm As Boolean
        Dim addb2bInv As Boolean
        Dim drRows() As DataRow
        Dim cnt As Long

        For Each dr As DataRow In dt.Rows
            cnt = cnt + 1
            If dt.Rows.Count = cnt Then
                cnt = dt.Rows.Count - 1
            End If
            If dr("TYPE").ToString = "B2C" Or dr("TYPE").ToString = "" Then
                If Not dr("PARTY NAME").ToString.Trim = "" Then
                    PartyCstin = dr("PARTY NAME").ToString.Trim
                End If
                If dt.Rows(cnt)("INV NO").ToString.Trim <> "" And dt.Rows(cnt)("PARTY NAME").ToString.Trim <> "" Then
                    addb2bitm = True
                End If
                If dr("INV NO").ToString.Trim = "" Then
                    isAllNewInv = True
                Else
                    tempInv = dr("INV NO")
                    invDate = dr("INV DATE")
                    invTotVal = Val(dr("INV VALUE"))
                    InvPos = dr("POS").ToString
                    InvRev = IIf(IsDBNull(dr("REVERSE CHRG")), "N", dr("REVERSE CHRG"))
                    isAllNewInv = False
                    isNextNewInv = True
                End If
                With dr
                    dtInvItm.Rows.Add(tempInv, Val(.Item("PRD SNO").ToString), .Item("ITEM TYPE").ToString, .Item("HSN NO").ToString, .Item("TAXABLE VALUE"), .Item("IGST TAX PER"), .Item("IGST TAX AMT"), .Item("CGST TAX PER"), .Item("CGST TAX AMT"), .Item("SGST TAX PER"), .Item("SGST TAX AMT"))
                End With

                If addb2bitm Then
                    With dr
                        dtInv.Rows.Add(stateCode, "", "", PartyCstin, tempInv, Format(invDate, "dd-MM-yyyy"), invTotVal, InvPos, "Y", dtInvItm)
                    End With

                    If Not dt.Rows(cnt)("PARTY CSTIN").ToString.Trim = "" Then

                        If dr("PARTY CSTIN").ToString.Trim <> dt.Rows(cnt)("PARTY CSTIN").ToString.Trim Then
                            addb2bInv = True
                        End If
                    End If
                    addb2bitm = False
                End If
            End If
        Next

        dtb2b.Rows.Add(stateCode, dtInv)
        dsNew.Tables.Add(dtb2b)


        Return dsNew
    End Function
    '''''''''''''''''''''Do not TOUCH'''''''''''''''''''''''''''

    Function dmUploaGSTFileToWeb(ByVal FLPath As String) As String

        ' Checks that FLPath is given, then reads the whole file into a byte array. It returns
        ' "OK" once the read finishes and an empty string if opening or reading throws, for
        ' example when the file does not exist. A file over Int32.MaxValue bytes (2,147,483,647)
        ' makes Convert.ToInt32 throw, which also yields an empty string. An empty or Nothing path
        ' is not caught, so the ArgumentException reaches the caller.
        Dim imgdata As Byte() = Nothing
        If String.IsNullOrEmpty(FLPath) Then
            Throw New ArgumentException("File name can not be null or empty.", "Image file path")
        Else
            Dim objFile As New System.IO.FileInfo(FLPath)
            Try
                Dim numBytes As Long = objFile.Length()
                Dim fstream As New System.IO.FileStream(FLPath, System.IO.FileMode.Open, System.IO.FileAccess.Read)
                Dim br As New IO.BinaryReader(fstream)
                Dim strFileName_Renamed As String = ""
                strFileName_Renamed = objFile.Name

                imgdata = br.ReadBytes(System.Convert.ToInt32(numBytes))
                objFile = Nothing
                fstream.Close()
                fstream.Dispose()
                br.Close()

                Return "OK"
            Catch ex As Exception
                Return ""
            End Try
        End If
    End Function

    ''' <summary>
    ''' Builds the GSTR_2 payload and writes it to gstr2.txt the same way as the GSTR_1 version. An
    ''' extra ttl key repeats the formatted gt, so 980 gives "980.00" for both keys. Sections are
    ''' gated by named tables, but the builders read by position: purchases from ds.Tables(0) and
    ''' debit notes from ds.Tables(1), so "PUR" and "DEBIT" must sit at those indexes. No step is
    ''' wrapped in Try. On "OK" it shows the raw response and then the success message, and it
    ''' always returns Nothing.
    ''' </summary>
    Function dmSaveGSTR_2_Data(ByVal gstin As String, ByVal fp As Date, ByVal gt As Double, ByVal ds As DataSet) As String

        Dim b2b As Object = New Object
        Dim js As New System.Web.Script.Serialization.JavaScriptSerializer()
        js.MaxJsonLength = Int32.MaxValue
        Dim MultiRecords(0) As Object
        Dim objDictionary As New Dictionary(Of Object, Object)

        objDictionary.Add("gstin", gstin)
        objDictionary.Add("fp", Format(fp, "MMyyyy"))
        objDictionary.Add("gt", Format(gt, "0.00"))
        objDictionary.Add("ttl", Format(gt, "0.00"))

        ' The section keys are added only when a table with that name exists and has rows.
        If ds.Tables.Contains("PUR") AndAlso ds.Tables("PUR").Rows.Count > 0 Then
            b2b = New Object
            b2b = dmSaveGSTR_2_B2B(ds)
            ' Added without a Nothing check. dmSaveGSTR_2_B2B never returns Nothing; it throws
            ' when no party group was built.
            objDictionary.Add("b2b", b2b)
        End If
        If ds.Tables.Contains("DEBIT") AndAlso ds.Tables("DEBIT").Rows.Count > 0 Then
            b2b = New Object
            b2b = dmSaveGSTR_2_CDN(ds)
            objDictionary.Add("cdn", b2b)
        End If

        If ds.Tables(0).Rows.Count > 0 Then
        End If

        MultiRecords(0) = objDictionary
        ' Overwrites gstr2.txt on each run.
        My.Computer.FileSystem.WriteAllText(Application.StartupPath & "\gstr2.txt", js.Serialize(objDictionary), False)
        Dim jsonResponse As String
        jsonResponse = dmUploaGSTFileToWeb(Application.StartupPath & "\gstr2.txt")
        If UCase(jsonResponse) = "OK" Then
            MessageBox.Show(jsonResponse)
            MessageBox.Show("Uploaded successfully.")
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Groups the purchase rows of ds.Tables(0) whose own INV TYPE is "B2B" or blank into invoices
    ''' keyed by SNO and party groups keyed by CGTIN, returning a "B2B" table of (ctin, b2bLst).
    ''' Each line becomes an item row holding the invoice number, LINE NO, STATUS and two one-row
    ''' nested tables: the six ITC amounts and the nine item-detail values. An invoice closes when
    ''' the look-ahead row has both SNO and CGTIN.
    ''' </summary>
    Function dmGstr_2AllRecordB2B(ByVal ds As DataSet) As DataSet

        Dim dsNew As New DataSet("GSTR2")
        Dim dt As New DataTable
        Dim dtExcel As New DataTable("finalB2B")
        Dim dtInv As New DataTable("Invoice")
        Dim dtb2b As New DataTable("B2B")
        Dim dtInvItm As New DataTable("InvoiceItm")
        Dim dtITC As New DataTable("ITC")
        Dim dtITMDet As New DataTable("ITMDet")

        dt = ds.Tables(0).Copy

        Dim invDate As Date
        Dim invTotVal As Double
        Dim InvPos As String = ""
        Dim InvRev As String = ""

        dtb2b.Columns.Add("ctin")
        dtb2b.Columns.Add("b2bLst", type:=System.Type.GetType("System.Object"))
        dtInv.Columns.Add("cstin")
        dtInv.Columns.Add("flag")
        dtInv.Columns.Add("chksum")
        dtInv.Columns.Add("num")
        dtInv.Columns.Add("dt")
        dtInv.Columns.Add("val")
        dtInv.Columns.Add("pos")
        dtInv.Columns.Add("rchrg")
        dtInv.Columns.Add("itmList", type:=System.Type.GetType("System.Object"))

        dtInvItm.Columns.Add("inum")
        dtInvItm.Columns.Add("lineno")
        dtInvItm.Columns.Add("status")
        dtInvItm.Columns.Add("itc", type:=System.Type.GetType("System.Object"))
        dtInvItm.Columns.Add("itm_det", type:=System.Type.GetType("System.Object"))
        dtITC.Columns.Add("tx_i")
        dtITC.Columns.Add("tx_c")
        dtITC.Columns.Add("tx_s")
        dtITC.Columns.Add("tc_i")
        dtITC.Columns.Add("tc_c")
        dtITC.Columns.Add("tc_s")
        dtITMDet.Columns.Add("ty")
        dtITMDet.Columns.Add("hsn_sc")
        dtITMDet.Columns.Add("txval")
        dtITMDet.Columns.Add("irt")
        dtITMDet.Columns.Add("iamt")
        dtITMDet.Columns.Add("crt")
        dtITMDet.Columns.Add("camt")
        dtITMDet.Columns.Add("srt")
        dtITMDet.Columns.Add("samt")

        Dim tempInv As String = String.Empty
        Dim tempCstin As String = String.Empty
        Dim isAllNewInv As Boolean = False 'true means - > we have to add all items for this invoice
        Dim isNextNewInv As Boolean = False 'true means - > we set invno dt etc. detail
        Dim PartyCstin As String = String.Empty
        Dim addb2bitm As Boolean
        Dim addb2bInv As Boolean
        Dim drRows() As DataRow
        Dim cnt As Long
        For Each dr As DataRow In dt.Rows
            cnt = cnt + 1
            If dt.Rows.Count = cnt Then
                cnt = dt.Rows.Count - 1
            End If
            If dr("INV TYPE").ToString = "B2B" Or dr("INV TYPE").ToString = "" Then
                If Not dr("CGTIN").ToString.Trim = "" Then
                    PartyCstin = dr("CGTIN").ToString.Trim
                End If
                ' A next row that has SNO but a blank CGTIN does not close the open invoice. Its
                ' header fields then replace tempInv and the others, and its line goes into the
                ' same item table.
                If dt.Rows(cnt)("SNO").ToString.Trim <> "" And dt.Rows(cnt)("CGTIN").ToString.Trim <> "" Then
                    addb2bitm = True
                End If
                If dr("SNO").ToString.Trim = "" Then
                    isAllNewInv = True
                Else
                    tempInv = dr("SNO")
                    invDate = dr("SDATE")
                    invTotVal = Val(dr("INV VALUE"))
                    InvPos = dr("POS").ToString
                    InvRev = IIf(IsDBNull(dr("REVERSE CHRG")), "N", dr("REVERSE CHRG"))
                    isAllNewInv = False
                    isNextNewInv = True
                End If
                With dr

                    ' Values go in the order of dtITC's columns: the IGST, CGST and SGST of the
                    ' total tax available, then the same three for this month.
                    dtITC.Rows.Add(.Item("IGST ITC (TOTAL TAX AVAILABLE)"), .Item("CGST ITC (TOTAL TAX AVAILABLE)"), .Item("SGST ITC (TOTAL TAX AVAILABLE)"), .Item("IGST (TOTAL ITC AVAILABLE THIS MONTH)"), .Item("CGST (TOTAL ITC AVAILABLE THIS MONTH)"), .Item("SGST (TOTAL ITC AVAILABLE THIS MONTH)"))
                    dtITMDet.Rows.Add(.Item("ITEM TYPE"), .Item("HSN NO"), .Item("TAXABLE VALUE"), .Item("IGST RATE"), .Item("IGST TAX AMT"), .Item("CGST RATE"), .Item("CGST TAX AMT"), .Item("SGST RATE"), .Item("SGST TAX AMT"))
                    ' dtITC and dtITMDet each hold exactly one row at this point. They are copied
                    ' into the item and then cleared, so dmSaveGSTR_2_B2B can read Rows(0) of
                    ' each.
                    dtInvItm.Rows.Add(tempInv, dr.Item("LINE NO"), dr.Item("STATUS"), dtITC.Copy, dtITMDet.Copy)
                    dtITMDet.Rows.Clear()
                    dtITC.Rows.Clear()
                End With
                If addb2bitm Then
                    With dr

                        ' The nested item table is copied before the Clear below, so each invoice
                        ' keeps its own lines. The num column receives the SNO, and the dt column
                        ' receives the formatted SDATE.
                        dtInv.Rows.Add(PartyCstin, "", "", tempInv, Format(invDate, "dd-MM-yyyy"), invTotVal, InvPos, InvRev, dtInvItm.Copy)
                        dtInvItm.Rows.Clear()
                    End With

                    If Not dt.Rows(cnt)("CGTIN").ToString.Trim = "" Then

                        ' This compares the current row's own CGTIN, not PartyCstin. When an
                        ' invoice ends on a continuation line with a blank CGTIN, any non-blank
                        ' party on the next row closes the group, even the same party, which then
                        ' starts a second group.
                        If dr("CGTIN").ToString.Trim <> dt.Rows(cnt)("CGTIN").ToString.Trim Then
                            addb2bInv = True
                        ' cnt is clamped, so it is Count - 1 on the last two rows; only on the
                        ' last row is the look-ahead dr itself.
                        ElseIf dt.Rows(cnt)("CGTIN").ToString.Trim <> "" And dt.Rows(cnt) Is dr Then
                            addb2bInv = True
                        End If
                    End If
                    addb2bitm = False
                End If
                If addb2bInv Then
                    dtb2b.Rows.Add(PartyCstin, dtInv.Copy)
                    dtInv.Rows.Clear()
                    addb2bInv = False
                End If
            End If
        Next
        ' A last purchase that ends in a continuation line is never closed by the look-ahead, so it and its party are closed here.
        If dtInvItm.Rows.Count > 0 Then dtInv.Rows.Add(PartyCstin, "", "", tempInv, Format(invDate, "dd-MM-yyyy"), invTotVal, InvPos, InvRev, dtInvItm.Copy)
        If dtInv.Rows.Count > 0 Then dtb2b.Rows.Add(PartyCstin, dtInv.Copy)

        dsNew.Tables.Add(dtb2b)


        Return dsNew
    End Function

    ''' <summary>
    ''' Turns the purchase groups into the "b2b" array. Each party gets ctin and an "inv" array.
    ''' Each invoice gets num, dt, val (numeric through Val), pos, rchrg and "itms". Each item gets
    ''' status and nested "itc" and "itm_det" dictionaries, the latter with an empty elg. Rows(0) of
    ''' the builder's result is read before the loop, so an empty grouping throws
    ''' IndexOutOfRangeException instead of returning Nothing.
    ''' </summary>
    Function dmSaveGSTR_2_B2B(ByVal ds As DataSet) As Object

        Dim invNo As String = String.Empty
        Dim MultiRecords(0) As Object
        Dim b2Bdic As New Dictionary(Of String, Object)
        Dim invDic As New Dictionary(Of String, Object)
        Dim invItmDic As New Dictionary(Of String, Object)
        Dim invItmItcDic As New Dictionary(Of String, Object)
        Dim invItmDetDic As New Dictionary(Of String, Object)
        Dim ItmList(1) As Object
        Dim js As New System.Web.Script.Serialization.JavaScriptSerializer()
        Dim allItm(0) As Object
        Dim allItmItc(0) As Object
        Dim allItmDet(0) As Object
        Dim dsGstr1 As New DataSet
        Dim dtGstr1 As New DataTable

        Dim dtb2blst As New DataTable
        Dim dtitmlst As New DataTable
        Dim dtITC As New DataTable
        Dim dtITMDet As New DataTable


        dsGstr1 = dmGstr_2AllRecordB2B(ds)
        dtGstr1 = dsGstr1.Tables(0)

        dtb2blst = dtGstr1.Rows(0).Item("b2bLst")
        ReDim MultiRecords(dtGstr1.Rows.Count - 1)

        Dim countb2b As Long
        Dim countInv As Long
        Dim countitm As Long

        For Each ar As DataRow In dtGstr1.Rows
            b2Bdic = New Dictionary(Of String, Object)
            b2Bdic.Add("ctin", ar("ctin"))

            dtb2blst = New DataTable
            dtb2blst = ar("b2bLst")

            countInv = 0
            ' Invoices are selected again by a cstin equal to the group's ctin. The same Select
            ' sizes the array on the first match, giving each party a fresh array.
            For Each ar1 As DataRow In dtb2blst.Select("cstin = '" & ar("ctin") & "'")
                countitm = 0
                If countInv = 0 Then
                    ReDim ItmList(dtb2blst.Select("cstin = '" & ar("ctin") & "'").Length - 1)
                End If
                dtitmlst = New DataTable
                dtitmlst = ar1("itmList")
                ' Items link to their invoice through inum, which holds the SNO the builder also
                ' wrote to the invoice's num column.
                For Each ar2 As DataRow In dtitmlst.Select("inum = '" & ar1("num") & "'")
                    If countitm = 0 Then
                        ReDim allItm(dtitmlst.Select("inum = '" & ar1("num") & "'").Length - 1)
                    End If

                    invItmDic = New Dictionary(Of String, Object)
                    invItmItcDic = New Dictionary(Of String, Object)
                    invItmDetDic = New Dictionary(Of String, Object)
                    invItmDic.Add("lineno", ar2("inum"))
                    invItmDic.Add("status", ar2("status"))

                    dtITC = ar2("itc")
                    ' Only the first ITC row is read, and the builder puts exactly one there.
                    ' Amounts go through ToString and then Val, so a DBNull cell becomes 0.
                    invItmItcDic.Add("tx_i", Val(dtITC.Rows(0).Item("tx_i").ToString))
                    invItmItcDic.Add("tx_c", Val(dtITC.Rows(0).Item("tx_c").ToString))
                    invItmItcDic.Add("tx_s", Val(dtITC.Rows(0).Item("tx_s").ToString))
                    invItmItcDic.Add("tc_i", Val(dtITC.Rows(0).Item("tc_i").ToString))
                    invItmItcDic.Add("tc_c", Val(dtITC.Rows(0).Item("tc_c").ToString))
                    invItmItcDic.Add("tc_s", Val(dtITC.Rows(0).Item("tc_s").ToString))

                    dtITMDet = ar2("itm_det")
                    ' ty and hsn_sc stay as text, while the rates and amounts become numbers
                    ' through Val.
                    invItmDetDic.Add("ty", dtITMDet.Rows(0).Item("ty"))
                    invItmDetDic.Add("hsn_sc", dtITMDet.Rows(0).Item("hsn_sc"))
                    invItmDetDic.Add("txval", Val(dtITMDet.Rows(0).Item("txval")))
                    invItmDetDic.Add("irt", Val(dtITMDet.Rows(0).Item("irt")))
                    invItmDetDic.Add("iamt", Val(dtITMDet.Rows(0).Item("iamt")))
                    invItmDetDic.Add("crt", Val(dtITMDet.Rows(0).Item("crt")))
                    invItmDetDic.Add("camt", Val(dtITMDet.Rows(0).Item("camt")))
                    invItmDetDic.Add("srt", Val(dtITMDet.Rows(0).Item("srt")))
                    invItmDetDic.Add("samt", Val(dtITMDet.Rows(0).Item("samt")))
                    invItmDetDic.Add("elg", "")

                    invItmDic.Add("itc", invItmItcDic)
                    invItmDic.Add("itm_det", invItmDetDic)


                    allItm(countitm) = invItmDic
                    countitm = countitm + 1
                Next

                invDic = New Dictionary(Of String, Object)
                invDic.Add("flag", ar1("flag"))
                invDic.Add("chksum", ar1("chksum"))
                invDic.Add("num", ar1("num"))
                invDic.Add("dt", ar1("dt"))
                invDic.Add("val", Val(ar1("val")))
                invDic.Add("pos", ar1("pos"))
                invDic.Add("rchrg", ar1("rchrg"))
                invDic.Add("itms", allItm)

                ItmList(countInv) = invDic
                countInv = countInv + 1
            Next

            b2Bdic.Add("inv", ItmList)
            MultiRecords(countb2b) = b2Bdic
            countb2b = countb2b + 1
        Next
        Return (MultiRecords)

    End Function

    ''' <summary>
    ''' Turns the debit-note groups into dictionaries holding cgstin, typ, cname and a "cdn" array
    ''' of notes. It then wraps all groups in one dictionary under cdn_data, inside a one-element
    ''' array. The payload's "cdn" value is therefore an array holding one object whose cdn_data is
    ''' the list of groups. Each note carries its amounts through Val and one nested itc dictionary.
    ''' An empty grouping makes Rows(0) throw.
    ''' </summary>
    Function dmSaveGSTR_2_CDN(ByVal ds As DataSet) As Object

        Dim invNo As String = String.Empty
        Dim MultiRecords(0) As Object
        Dim CDBdic As New Dictionary(Of String, Object)
        Dim invDic As New Dictionary(Of String, Object)
        Dim invItmDic As New Dictionary(Of String, Object)
        Dim invItmItcDic As New Dictionary(Of String, Object)
        Dim invItmDetDic As New Dictionary(Of String, Object)
        Dim ItmList(1) As Object
        Dim js As New System.Web.Script.Serialization.JavaScriptSerializer()
        Dim allItm(0) As Object
        Dim allItmItc(0) As Object
        Dim allItmDet(0) As Object
        Dim dsGstr1 As New DataSet
        Dim dtGstr1 As New DataTable

        Dim dtb2blst As New DataTable
        Dim dtITC As New DataTable
        Dim dtITMDet As New DataTable


        dsGstr1 = dmGstr_2AllRecordCDN(ds)
        dtGstr1 = dsGstr1.Tables(0)

        dtb2blst = dtGstr1.Rows(0).Item("cdn")
        ReDim MultiRecords(dtGstr1.Rows.Count - 1)

        Dim countb2b As Long
        Dim countInv As Long
        Dim countitm As Long
        Dim cndtin As String = String.Empty

        For Each ar As DataRow In dtGstr1.Rows
            cndtin = ""
            CDBdic = New Dictionary(Of String, Object)
            CDBdic.Add("cgstin", ar("cgstin"))
            CDBdic.Add("typ", ar("typ"))
            CDBdic.Add("cname", ar("cname"))

            ' Notes are selected by GSTIN, or by party name when the group's GSTIN is blank, so
            ' B2C groups still find their notes.
            cndtin = "cgstin = '" & ar("cgstin") & "'"
            If ar("cgstin").ToString.Trim = "" Then
                cndtin = "cname = '" & ar("cname") & "'"
            End If

            dtb2blst = New DataTable
            ' The column is named cdn. DataRow lookup by name falls back to a case-insensitive
            ' match, so "CDN" finds it.
            dtb2blst = ar("CDN")

            countInv = 0
            For Each ar1 As DataRow In dtb2blst.Select(cndtin)
                countitm = 0
                If countInv = 0 Then
                    ReDim ItmList(dtb2blst.Select(cndtin).Length - 1)
                End If
                dtITMDet = New DataTable
                ' itcList may hold several rows, because the builder adds one ITC row for every
                ' line of a note before copying. Only the first row is read here.
                dtITMDet = ar1("itcList")

                invItmItcDic = New Dictionary(Of String, Object)
                invItmItcDic.Add("tx_c", Val(dtITMDet.Rows(0).Item("tx_c").ToString))
                invItmItcDic.Add("tx_i", Val(dtITMDet.Rows(0).Item("tx_i").ToString))
                invItmItcDic.Add("tx_s", Val(dtITMDet.Rows(0).Item("tx_s").ToString))
                invItmItcDic.Add("tc_c", Val(dtITMDet.Rows(0).Item("tc_c").ToString))
                invItmItcDic.Add("tc_i", Val(dtITMDet.Rows(0).Item("tc_i").ToString))
                invItmItcDic.Add("tc_s", Val(dtITMDet.Rows(0).Item("tc_s").ToString))


                invDic = New Dictionary(Of String, Object)
                invDic.Add("flag", ar1("flag"))
                invDic.Add("chksum", ar1("chksum"))
                invDic.Add("ty", ar1("ty"))
                invDic.Add("nt_num", ar1("nt_num"))
                invDic.Add("nt_dt", ar1("nt_dt"))
                invDic.Add("i_num", ar1("i_num"))
                invDic.Add("i_dt", ar1("i_dt"))
                invDic.Add("rsn", ar1("rsn"))
                invDic.Add("val", Val(ar1("val").ToString))
                invDic.Add("irt", Val(ar1("irt").ToString))
                invDic.Add("iamt", Val(ar1("iamt").ToString))
                invDic.Add("crt", Val(ar1("crt").ToString))
                invDic.Add("camt", Val(ar1("camt").ToString))
                invDic.Add("srt", Val(ar1("srt").ToString))
                invDic.Add("samt", Val(ar1("samt").ToString))
                invDic.Add("elg", ar1("elg"))
                invDic.Add("itc", invItmItcDic)

                ItmList(countInv) = invDic
                countInv = countInv + 1
            Next

            CDBdic.Add("cdn", ItmList)
            MultiRecords(countb2b) = CDBdic
            countb2b = countb2b + 1
        Next
        Dim mcdn(0) As Object
        Dim mdic As New Dictionary(Of String, Object)
        mdic.Add("cdn_data", MultiRecords)
        mcdn(0) = mdic
        Return (mcdn)


    End Function
    ''' <summary>
    ''' Groups the debit-note rows of ds.Tables(1) whose own type is exactly "B2B" or "B2C" into
    ''' notes and party groups. A note closes when the look-ahead row has both sno and cgtin. It
    ''' takes the ITC rows gathered since the last close. Groups close by the same comparison of the
    ''' current row's CGTIN as in the purchase builder. Nothing is added after the loop, so a
    ''' trailing note or group that the look-ahead did not close is left out.
    ''' </summary>
    Function dmGstr_2AllRecordCDN(ByVal ds As DataSet) As DataSet

        Dim dsNew As New DataSet("GSTR2")
        Dim dt As New DataTable
        Dim dtExcel As New DataTable("finalCDN")
        Dim dtInv As New DataTable("Invoice")
        Dim dtb2b As New DataTable("CDN")
        Dim dtInvItm As New DataTable("InvoiceItm")
        Dim dtITC As New DataTable("ITC")

        Dim btwB2bOrB2C As String = String.Empty

        ' Reads the second table by position, not by the "DEBIT" name the caller checks.
        dt = ds.Tables(1).Copy

        Dim invDate As Date
        Dim invTotVal As Double
        Dim InvPos As String = ""
        Dim InvRev As String = ""

        dtb2b.Columns.Add("cgstin")
        dtb2b.Columns.Add("typ")
        dtb2b.Columns.Add("cname")
        dtb2b.Columns.Add("cdn", type:=System.Type.GetType("System.Object"))
        dtInv.Columns.Add("cgstin")
        dtInv.Columns.Add("flag")
        dtInv.Columns.Add("chksum")
        dtInv.Columns.Add("ty")
        dtInv.Columns.Add("nt_num")
        dtInv.Columns.Add("nt_dt")
        dtInv.Columns.Add("i_num")
        dtInv.Columns.Add("i_dt")
        dtInv.Columns.Add("rsn")
        dtInv.Columns.Add("val")
        dtInv.Columns.Add("irt")
        dtInv.Columns.Add("iamt")
        dtInv.Columns.Add("crt")
        dtInv.Columns.Add("camt")
        dtInv.Columns.Add("srt")
        dtInv.Columns.Add("samt")
        dtInv.Columns.Add("elg")
        dtInv.Columns.Add("itcList", type:=System.Type.GetType("System.Object"))


        dtITC.Columns.Add("tx_c")
        dtITC.Columns.Add("tx_i")
        dtITC.Columns.Add("tx_s")
        dtITC.Columns.Add("tc_c")
        dtITC.Columns.Add("tc_i")
        dtITC.Columns.Add("tc_s")

        Dim tempInv As String = String.Empty
        Dim tempCgtin As String = String.Empty
        Dim isAllNewInv As Boolean = False 'true means - > we have to add all items for this invoice
        Dim isNextNewInv As Boolean = False 'true means - > we set invno dt etc. detail
        Dim PartyCstin As String = String.Empty
        Dim addb2bitm As Boolean
        Dim addb2bInv As Boolean
        Dim drRows() As DataRow
        Dim cnt As Long
        Dim b2cCgtin As String = String.Empty

        For Each dr As DataRow In dt.Rows

            cnt = cnt + 1

            If dt.Rows.Count = cnt Then
                cnt = dt.Rows.Count - 1
            End If

            ' Rows of any other type, blank continuation cells included, are skipped here, though
            ' they still serve as the look-ahead for the row before them.
            If dr("type").ToString = "B2B" Or dr("type").ToString = "B2C" Then

                If Not dr("cgtin").ToString.Trim = "" Then
                    PartyCstin = dr("cgtin").ToString.Trim
                    btwB2bOrB2C = "b2b"
                End If

                ' When a row has both cgtin and cname, this check runs second, so the group is
                ' labelled b2c. b2cCgtin is never reset, so a later b2b group still carries the
                ' last name seen.
                If Not dr("cname").ToString.Trim = "" Then
                    b2cCgtin = dr("cname").ToString
                    btwB2bOrB2C = "b2c"
                End If

                If dt.Rows(cnt)("sno").ToString.Trim <> "" And dt.Rows(cnt)("cgtin").ToString.Trim <> "" Then
                    addb2bitm = True
                End If

                If dr("SNO").ToString.Trim = "" Then
                    isAllNewInv = True
                Else
                    tempInv = dr("SNO")
                    invDate = dr("SDATE")
                    invTotVal = Val(dr("value"))
                    InvPos = ""
                    isAllNewInv = False
                    isNextNewInv = True
                End If
                With dr


                    ' Values go in the order of dtITC's columns here, with CGST before IGST,
                    ' whereas the purchase builder lists IGST first; each key still receives its
                    ' own source column.
                    dtITC.Rows.Add(.Item("CGST ITC (TOTAL TAX AVAILABLE)"), .Item("IGST ITC (TOTAL TAX AVAILABLE)"), .Item("SGST ITC (TOTAL TAX AVAILABLE)"), .Item("CGST (TOTAL ITC AVAILABLE THIS MONTH)"), .Item("IGST (TOTAL ITC AVAILABLE THIS MONTH)"), .Item("SGST (TOTAL ITC AVAILABLE THIS MONTH)"))
                End With
                If addb2bitm Then
                    With dr

                        ' Every note field comes from dr, the closing row, not from the header
                        ' captured on the SNO row. elg is always empty, and the collected ITC rows
                        ' are copied before the Clear.
                        dtInv.Rows.Add(PartyCstin, "", "", dr("inv type"), dr("sno"), dr("sdate"), dr("inv no"), dr("inv date"), dr("rsn"), dr("value"), dr("igst rate"), dr("igst tax amt"), dr("cgst rate"), dr("cgst tax amt"), dr("sgst rate"), dr("sgst tax amt"), "", dtITC.Copy)
                        dtITC.Rows.Clear()
                    End With

                    If Not dt.Rows(cnt)("CGTIN").ToString.Trim = "" Then

                        If dr("CGTIN").ToString.Trim <> dt.Rows(cnt)("CGTIN").ToString.Trim Then
                            addb2bInv = True
                        ' cnt is clamped, so it is Count - 1 on the last two rows; only on the
                        ' last row is the look-ahead dr itself.
                        ElseIf dt.Rows(cnt)("CGTIN").ToString.Trim <> "" And dt.Rows(cnt) Is dr Then
                            addb2bInv = True
                        End If
                    End If
                    addb2bitm = False
                End If
                If addb2bInv Then
                    ' Each group row takes the current PartyCstin, the type label, the last name
                    ' seen and a copy of the notes, after which the note table starts empty.
                    dtb2b.Rows.Add(PartyCstin, btwB2bOrB2C, b2cCgtin, dtInv.Copy)
                    dtInv.Rows.Clear()
                    addb2bInv = False
                End If
            End If

        Next

        dsNew.Tables.Add(dtb2b)
        Return dsNew

    End Function
End Class
