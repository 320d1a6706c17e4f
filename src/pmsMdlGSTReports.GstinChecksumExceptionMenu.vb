' Builds GST turnover figures and GSTR-1 exception listings from the Access sales database over
' OleDb, and checks GSTIN check characters. pmsLoadGrossGSTR1 fills a one-row header table with
' firm details and with sale, credit and discount totals taken from the previous year's data file
' and from the current connection. IsValid matches a GSTIN against GSTIN_REGEX and then compares
' its last character with what GenerateCheckSum computes from the rest. RG_GstException_Main shows
' a pick list of exception reports, reads the checked row back from the picker form and calls one
' RG_* routine. Each RG_* routine clears the given DataGridView, runs its own query on a newly
' opened connection and writes the rows into the grid. The date-filtered routines read the
' module-level cdt1 and cdt2, so those must be set before the menu is used.
Imports System.Data.OleDb
Imports System.IO
Imports System.Text.RegularExpressions

Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' Collects one header row: firm name, GSTIN and authorised person from the first company row,
    ''' then three previous-year totals (items 5 to 7) from the data file named in companylist, and
    ''' three totals up to today (items 9 to 11) from asCon. The company table must hold at least
    ''' one row, because Rows(0) is read with no guard. The period dates are set to null.
    ''' </summary>
    Friend Sub pmsLoadGrossGSTR1(ByVal asCon As OleDbConnection)
        Dim lsSql As String = ""
        Dim adbtHeader As New DataTable
        adbtHeader = New DataTable
        adbtHeader.Rows.Clear()
        adbtHeader.Columns.Clear()
        adbtHeader.TableName = "Header"
        adbtHeader.Columns.Add(New DataColumn("FirmName", GetType(String)))
        adbtHeader.Columns.Add(New DataColumn("GSTIN", GetType(String)))
        adbtHeader.Columns.Add(New DataColumn("RegisteredPerson", GetType(String)))
        adbtHeader.Columns.Add(New DataColumn("ReturnPeriodFrom", GetType(Date)))
        adbtHeader.Columns.Add(New DataColumn("ReturnPeriodTo", GetType(Date)))
        ' Rows below are written by position: indexes 5 to 8 are the GrossTurnOverPrevYear columns
        ' and 9 to 11 the GrossTurnOverPrevQtr columns, so adding or reordering a column here
        ' shifts every Item(n) write.
        adbtHeader.Columns.Add(New DataColumn("GrossTurnOverPrevYear_SaleGross", GetType(Double)))
        adbtHeader.Columns.Add(New DataColumn("GrossTurnOverPrevYear_SaleGross-CreditGross", GetType(Double)))
        adbtHeader.Columns.Add(New DataColumn("GrossTurnOverPrevYear_SaleGross-SaleDiscount", GetType(Double)))
        adbtHeader.Columns.Add(New DataColumn("GrossTurnOverPrevYear_SaleGross-(Disc+Tax)", GetType(Double)))

        adbtHeader.Columns.Add(New DataColumn("GrossTurnOverPrevQtr_SaleGross", GetType(Double)))
        adbtHeader.Columns.Add(New DataColumn("GrossTurnOverPrevQtr_SaleGross-CreditGross", GetType(Double)))
        adbtHeader.Columns.Add(New DataColumn("GrossTurnOverPrevQtr_SaleGross-SaleDiscount", GetType(Double)))
        adbtHeader.Columns.Add(New DataColumn("GrossTurnOverPrevQtr_SaleGross-(Disc+Tax)", GetType(Double)))


        Dim adbtCompany As DataTable
        adbtCompany = New DataTable
        ' Every column of company is loaded, but only name, bstno and authorisedPerson of the
        ' first row are used.
        adbtCompany = pmsFillTable("Select * from company", asCon)
        Dim ldbSaleGross As Double = 0
        Dim lnCount As Integer = 0
        Dim ldrNew As DataRow = adbtHeader.NewRow
        ' The row is added before it is filled; the later Item(n) writes still reach the table
        ' because they go to this same DataRow object.
        adbtHeader.Rows.Add(ldrNew)
        Dim adbtCompanyList As DataTable
        adbtCompanyList = New DataTable
        ldrNew.Item(0) = adbtCompany.Rows(0)("name")
        ldrNew.Item(1) = adbtCompany.Rows(0)("bstno")
        ldrNew.Item(2) = adbtCompany.Rows(0)("authorisedPerson")
        ldrNew.Item(3) = DBNull.Value
        ldrNew.Item(4) = DBNull.Value
        Dim lsAnnualSaleConStr As String = ""
        ' Descending companyno puts the highest-numbered entry first, and only that entry's
        ' datafile name is used.
        lsSql = "Select * from companylist order by companyno desc"
        adbtCompanyList = pmsFillTable(lsSql, asCon)
        Dim lsDataFile As String = ""
        Dim adbtGSTR1 As DataTable
        adbtGSTR1 = New DataTable
        If adbtCompanyList.Rows.Count > 0 Then
            lsDataFile = adbtCompanyList.Rows(0)("datafile")
            lsAnnualSaleConStr = pmsConnectionString
            ' For a Jet connection DataSource is the .mdb path, so Parent is its folder; the
            ' previous-year file is looked for beside it, as that folder plus the datafile name
            ' plus ".mdb".
            Dim lsPath As String = asCon.DataSource
            Dim ldtaInfo As New DirectoryInfo(lsPath)
            Dim lsPreviousYearPath As String = ""
            lsPreviousYearPath = ldtaInfo.Parent.FullName & Path.DirectorySeparatorChar
            lsPreviousYearPath = lsPreviousYearPath & lsDataFile & ".mdb"
            If File.Exists(lsPreviousYearPath) Then
                lsAnnualSaleConStr = pmsConnectionString
                ' Swaps the current file path inside the shared connection string for the
                ' previous-year path and keeps the provider and other settings; the swap only
                ' takes effect if the connection string contains the DataSource text exactly.
                lsAnnualSaleConStr = lsAnnualSaleConStr.Replace(lsPath, lsPreviousYearPath)
                Dim lasLastYearCon As New OleDbConnection
                lasLastYearCon.ConnectionString = lsAnnualSaleConStr
                lasLastYearCon.Open()
                lsSql = ("select sum(gross) as tot from sale")
                adbtGSTR1 = pmsFillTable(lsSql, lasLastYearCon)
                pmsCloseConnection(lasLastYearCon)

                If adbtGSTR1.Rows.Count > 0 Then
                    ' A SUM over no rows is null; its ToString is "" and Val("") is 0, so an empty
                    ' sale table records 0.
                    ldbSaleGross = Val(adbtGSTR1.Rows(0)("tot").ToString)
                    ldrNew.Item(5) = ldbSaleGross
                End If
                ldbSaleGross = 0
                ' UNION drops duplicate rows, but the tp tag (1 for sale, 2 for credit) keeps the
                ' two totals apart even when they are equal; the loop adds tp 1 and subtracts tp
                ' 2, e.g. sale 1000 and credit 150 give 850.
                lsSql = "select 1 as tp, sum(gross) as tot from sale union select 2 as tp, sum(gross) as tot from credit"
                adbtGSTR1 = pmsFillTable(lsSql, lasLastYearCon)
                pmsCloseConnection(lasLastYearCon)
                For lnI As Integer = 0 To adbtGSTR1.Rows.Count - 1
                    If adbtGSTR1.Rows(lnI).Item("tp") = 1 Then 'sale
                        ldbSaleGross = ldbSaleGross + Val(adbtGSTR1.Rows(lnI).Item("tot").ToString)
                    Else
                        ldbSaleGross = ldbSaleGross - Val(adbtGSTR1.Rows(lnI).Item("tot").ToString)
                    End If
                Next
                ldrNew.Item(6) = ldbSaleGross
                ldbSaleGross = 0


                ' Sale gross less product-wise discount, e.g. 1000 - 40 = 960; if either SUM is
                ' null the difference is null, and Val turns it into 0.
                lsSql = ("select sum(gross)-sum(prodwisediscount) as tot from sale")
                adbtGSTR1 = pmsFillTable(lsSql, lasLastYearCon)
                pmsCloseConnection(lasLastYearCon)

                If adbtGSTR1.Rows.Count > 0 Then
                    ldbSaleGross = Val(adbtGSTR1.Rows(0)("tot").ToString)
                End If
                ldrNew.Item(7) = ldbSaleGross
                ldbSaleGross = 0

            End If
        End If

        Dim ldtCurrent As Date = Today.Date
        ' The escaped slashes make Format write literal slashes whatever the machine's date
        ' separator is, which gives the month/day/year order Access reads inside #...#; the fifth
        ' day of March is written 03/05/ followed by the year.
        lsSql = ("select sum(gross) as tot from sale where invdate<=#" & Format(ldtCurrent, "MM\/dd\/yyyy") & "#")
        adbtGSTR1 = pmsFillTable(lsSql, asCon)
        pmsCloseConnection(asCon)
        If adbtGSTR1.Rows.Count > 0 Then
            ldbSaleGross = Val(adbtGSTR1.Rows(0)("tot").ToString)
        End If
        ldrNew.Item(9) = ldbSaleGross
        ldbSaleGross = 0

        ' Only an upper bound of today is applied, so every sale and credit in the current file
        ' dated up to today counts.
        lsSql = "select 1 as tp, sum(gross) as tot from sale " & _
                " where invdate<=#" & Format(ldtCurrent, "MM\/dd\/yyyy") & "#" & _
                " union " & _
                "select 2 as tp, sum(gross) as tot from credit " & _
                " where creditdate<=#" & Format(ldtCurrent, "MM\/dd\/yyyy") & "#"
        adbtGSTR1 = pmsFillTable(lsSql, asCon)
        pmsCloseConnection(asCon)
        For lnI As Integer = 0 To adbtGSTR1.Rows.Count - 1
            If adbtGSTR1.Rows(lnI).Item("tp") = 1 Then 'sale
                ' Here a null total is replaced by 0 through IIf instead of Val, so a missing
                ' credit total subtracts nothing.
                ldbSaleGross = ldbSaleGross + IIf(IsDBNull(adbtGSTR1.Rows(lnI).Item("tot")), 0, adbtGSTR1.Rows(lnI).Item("tot"))
            Else
                ldbSaleGross = ldbSaleGross - IIf(IsDBNull(adbtGSTR1.Rows(lnI).Item("tot")), 0, adbtGSTR1.Rows(lnI).Item("tot"))
            End If
        Next
        ldrNew.Item(10) = ldbSaleGross
        ldbSaleGross = 0


        lsSql = ("select sum(gross)-sum(prodwisediscount) as tot from sale " & _
                 " where invdate<=#" & Format(ldtCurrent, "MM\/dd\/yyyy") & "#")
        adbtGSTR1 = pmsFillTable(lsSql, asCon)
        pmsCloseConnection(asCon)

        If adbtGSTR1.Rows.Count > 0 Then
            ldbSaleGross = Val(adbtGSTR1.Rows(0)("tot").ToString)
        End If
        ldrNew.Item(11) = ldbSaleGross

    End Sub
    ''' <summary>
    ''' Returns a message rather than a Boolean: "OK" when the trimmed GSTIN matches GSTIN_REGEX and
    ''' its last character equals the check character computed from the characters before it.
    ''' Otherwise it returns the empty message, the pattern message, or the checksum-failure
    ''' message.
    ''' </summary>
    Public Function IsValid(ByVal GSTIN As String) As String

        Dim lsMsg As String = ""
        Dim _isValid = False
        GSTIN = GSTIN.Trim
        If String.IsNullOrEmpty(GSTIN) Then
            lsMsg = "GSTIN is empty"
        Else

            If Regex.IsMatch(GSTIN, GSTIN_REGEX) Then
                ' Only the first Length-1 characters go to GenerateCheckSum, and the result is
                ' compared exactly with the final character.
                _isValid = GSTIN.Chars(GSTIN.Length - 1).Equals(GenerateCheckSum(GSTIN.Substring(0, GSTIN.Length - 1)))


                If _isValid = False Then
                    lsMsg = "PAN NO in GSTIN is wrong, plz verify."
                Else
                    lsMsg = "OK"
                End If
            Else
                lsMsg = "GSTIN doesn't match the pattern"
            End If
        End If
        Return lsMsg
    End Function
    ''' <summary>
    ''' Computes a Luhn mod N check character over CHECKSUM_CHARS, where N is the alphabet's length
    ''' and each character's value is its index in it. The input is upper-cased first, and a null or
    ''' empty string throws.
    ''' </summary>
    Public Function GenerateCheckSum(ByVal GSTIN As String) As Char
        Dim multiplier As Integer = 2
        Dim sum As Integer = 0
        Dim checkDigit As Integer = 0
        If String.IsNullOrEmpty(GSTIN) Then
            Throw New Exception("GSTIN supplied for checkdigit calculation is null")
        Else

            Dim _chars As Char() = CHECKSUM_CHARS.ToCharArray()
            Dim _inputChars As Char() = GSTIN.ToUpper().ToCharArray()
            Dim modulus = _chars.Length
            ' Walks from right to left with weights 2, 1, 2, ..., so the character that will sit
            ' next to the appended check character is doubled.
            For i = _inputChars.Length - 1 To 0 Step -1
                Dim codePoint = -1
                For j = 0 To _chars.Length - 1
                    If _chars(j) = _inputChars(i) Then
                        codePoint = j
                        Exit For
                    End If
                Next
                Dim productValue = multiplier * codePoint
                multiplier = If(multiplier = 2, 1, 2)
                ' Adds the base-N digits of the product; if the alphabet had 36 characters, a
                ' value of 20 doubled is 40, giving 40 \ 36 + 40 Mod 36 = 1 + 4 = 5.
                productValue = CInt(productValue \ modulus) + productValue Mod modulus
                sum += productValue
            Next

            ' The outer Mod maps a sum already divisible by N to index 0 instead of N, which keeps
            ' the index inside the alphabet; e.g. a sum of 77 with N = 36 gives (36 - 5) Mod 36 =
            ' 31.
            checkDigit = (modulus - (sum Mod modulus)) Mod modulus
            Return _chars(checkDigit)
        End If
    End Function
    ''' <summary>
    ''' After JK_LoadCusparty returns, runs the report chosen in the picker into dg and sets lbl to
    ''' its title. Returns the chosen label text, or "" when the picker's JK_Close flag is set or no
    ''' row is checked.
    ''' </summary>
    Public Function RG_GstException_Main(ByVal dg As DataGridView, ByVal lbl As Label, ByVal FromDate As Date, ByVal ToDate As Date) As String
        Dim lsNo As String
        Dim lsSql As String
        Dim lsChildkey As String
        Dim lsChildVal As String
        Dim adcon As New OleDbConnection
        pmsOpenConnection(adcon)
        ' Comma-separated option labels after a "|SL|" prefix; each label must match an ElseIf
        ' string below character for character, or choosing it runs nothing.
        lsNo = "|SL|WRONG GSTIN PARTY/SUPPLIER LIST,BILLING OF NIL RATED PRODUCT IN TAXABLE INVOICE TO REGISTERED PERSON,PRESENCE OF TAX STRUCTURE MASTER,TAX PLAN MISMATCH IE SALE VS MASTER,TAX APPLIED CGST+SGST TO INTER STATE & VICE VERSA AND NO PLACE OF SUPPLY ,PARTY/SUPPLIER HAVING NO PLACE OF SUPPLY,INVNO GREATER THAN 16 DIGIT,PRODUCT HAVING CATEGORY FOR TAX HAVING ZERO RATED/NIL RATED/EXEMPTED SHOULD HAVE 0% IN TAX PLAN,PRODUCT NOT HAVING HSN CODE,PRODUCT SOLD AT 0% & iN PRODUCT CATEGORY IS NOT NIL RATED/EXEMPTED/ZERO RATED,INVALID TRANSACTED TAX PLAN ACCOUNT,INVOICE ON UIN,IN SOLD PRODUCT NOT HAVING UQC,FIRM GSTNO & OTHER INFO IT SHOULD BE RECONCILE WITH INTER & INTRA STATE CONCEPT,BILLING SYSTEM FOR TAX NEED TO RECONCILE REGISTRATION TYPE OF FIRM,DAILY PURCHASE RCM"

        lsSql = "SELECT TYPE"
        lsChildkey = "1000"
        lsChildVal = "1"
        Dim lsValue As String = ""
        JK_ModCusparty.JK_LoadCusparty(lsNo, 1, lsSql, lsChildkey, lsChildVal, 2, adcon, 1, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)
        ' When the picker form's JK_Close flag is set, the connection is closed and the empty
        ' lsValue is returned without running a report.
        If JK_FrmCusparty.JK_Close Then
            adcon.Close()
            Return lsValue
        End If
        ' Column 0 holds the check box and column 1 the label; if several rows are checked, the
        ' last one in grid order wins.
        For L As Integer = 0 To JK_FrmCusparty.DataGridView1.Rows.Count - 1
            If JK_FrmCusparty.DataGridView1.Rows.Item(L).Cells(0).Value = True Then
                lsValue = JK_FrmCusparty.DataGridView1.Rows.Item(L).Cells(1).Value
            End If
        Next
        JK_FrmCusparty.Close()
        ' No matching branch leaves dg and lbl unchanged, but the chosen text is still returned.
        If lsValue = "WRONG GSTIN PARTY/SUPPLIER LIST" Then
            RG_WRONG_GSTINPARTY_LIST(dg)
            lbl.Text = "Report: GSTR-1 >WRONG GSTIN PARTY/SUPPLIER LIST"
        ElseIf lsValue = "BILLING OF NIL RATED PRODUCT IN TAXABLE INVOICE TO REGISTERED PERSON" Then
            RG_TAXABLE_INVOICE_WITH_NILRATED(dg)
            lbl.Text = "Report: GSTR-1 >BILLING OF NIL RATED PRODUCT IN TAXABLE INVOICE TO REGISTERED PERSON"
        ElseIf lsValue = "PRESENCE OF TAX STRUCTURE MASTER" Then
            RG_TAX_STRUCTURE_MASTER(dg)
            lbl.Text = "Report: GSTR-1 >PRESENCE OF TAX STRUCTURE MASTER"
        ElseIf lsValue = "INVALID TRANSACTED TAX PLAN ACCOUNT" Then
            RG_INVALID_TRANSACTED_ACCOUNT(dg)
            lbl.Text = "Report: GSTR-1 >INVALID TRANSACTED TAX PLAN ACCOUNT"
        ElseIf lsValue = "TAX PLAN MISMATCH IE SALE VS MASTER" Then
            RG_TaxDiff_MasterVsSale(dg)
            lbl.Text = "Report: GSTR-1 >TAX PLAN MISMATCH IE SALE VS MASTER"
        ElseIf lsValue = "TAX APPLIED CGST+SGST TO INTER STATE & VICE VERSA AND NO PLACE OF SUPPLY" Then
            RG_InterStateVsIntraState(dg)
            lbl.Text = "Report: GSTR-1 >TAX APPLIED CGST+SGST TO INTER STATE & VICE VERSA AND NO PLACE OF SUPPLY"
        ElseIf lsValue = "PARTY/SUPPLIER HAVING NO PLACE OF SUPPLY" Then
            RG_StateCodeBlank(dg)
            lbl.Text = "Report: GSTR-1 >PARTY/SUPPLIER HAVING NO PLACE OF SUPPLY"
        ElseIf lsValue = "INVOICE ON UIN" Then
            RG_ReportOnUIN(dg, 0)
            lbl.Text = "Report: GSTR-1 >INVOICE ON UIN"
        ElseIf lsValue = "INVNO GREATER THAN 16 DIGIT" Then
            RG_InvalidInvoice(dg)
            lbl.Text = "Report: GSTR-1 >INVNO GREATER THAN 16 DIGIT"
        ElseIf lsValue = "PRODUCT HAVING CATEGORY FOR TAX HAVING ZERO RATED/NIL RATED/EXEMPTED SHOULD HAVE 0% IN TAX PLAN" Then
            RG_NILRATED_TAXABLE_VALUE(dg)
            lbl.Text = "Report: GSTR-1 >PRODUCT HAVING CATEGORY FOR TAX HAVING ZERO RATED/NIL RATED/EXEMPTED SHOULD HAVE 0% IN TAX PLAN"
        ElseIf lsValue = "PRODUCT NOT HAVING HSN CODE" Then
            RG_ProductNotHavingHSN(dg)
            lbl.Text = "Report: GSTR-1 >PRODUCT NOT HAVING HSN CODE"
        ElseIf lsValue = "PRODUCT SOLD AT 0% & iN PRODUCT CATEGORY IS NOT NIL RATED/EXEMPTED/ZERO RATED" Then
            RG_NILRATED_SALE_MISS_PCATEGORY(dg)
            lbl.Text = "Report: GSTR-1 >PRODUCT SOLD AT 0% & iN PRODUCT CATEGORY IS NOT NIL RATED/EXEMPTED/ZERO RATED"
        ElseIf lsValue = "IN SOLD PRODUCT NOT HAVING UQC" Then
            RG_INVOICENOT_HAVING_UQC(dg)
            lbl.Text = "Report: GSTR-1 >IN SOLD PRODUCT NOT HAVING UQC"
        ElseIf lsValue = "FIRM GSTNO & OTHER INFO IT SHOULD BE RECONCILE WITH INTER & INTRA STATE CONCEPT" Then
            RG_CompanyState_PartyState_InterStateSale(dg)
            lbl.Text = "Report: GSTR-1 >FIRM GSTNO & OTHER INFO IT SHOULD BE RECONCILE WITH INTER & INTRA STATE CONCEPT"
        ElseIf lsValue = "BILLING SYSTEM FOR TAX NEED TO RECONCILE REGISTRATION TYPE OF FIRM" Then
            RG_Composite_Unregister_Company(dg)
            lbl.Text = "Report: GSTR-1 >BILLING SYSTEM FOR TAX NEED TO RECONCILE REGISTRATION TYPE OF FIRM"
        ElseIf lsValue = "DAILY PURCHASE RCM" Then
            RG_DailyPurchaseRCM(dg)
            lbl.Text = "Report: GSTR-1 >DAILY PURCHASE RCM"
        End If
        adcon.Close()
        lsNo = Nothing
        lsSql = Nothing
        lsChildkey = Nothing
        lsChildVal = Nothing
        Return lsValue
    End Function
    ''' <summary>
    ''' Lists each distinct sale line in the cdt1..cdt2 range whose product has no unit (null or 0),
    ''' with the product's GST category spelled out. On Error Resume Next skips any failing
    ''' statement silently, so a failed query leaves a partly built or empty grid instead of raising
    ''' an error.
    ''' </summary>
    Private Sub RG_INVOICENOT_HAVING_UQC(ByVal dg As DataGridView)
        On Error Resume Next
        Dim lsFdate, lsTdate As String
        Dim adtaGrid As New DataTable
        Dim adcon As New OleDbConnection
        pmsOpenConnection(adcon)

        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()

        ' BETWEEN includes both end dates; the dates use the same month/day/year form with escaped
        ' slashes as pmsLoadGrossGSTR1.
        lsFdate = Format(cdt1, "MM\/dd\/yyyy")
        lsTdate = Format(cdt2, "MM\/dd\/yyyy")
        Dim lsSelect As String = "SELECT DISTINCT sale.invno, sale.invdate, product.pname, saledetail.taxper, product.gstProdCategory,sale.csno FROM (sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1 where sale.invdate between #" & lsFdate & "# and #" & lsTdate & "# AND (product.[unit] is NULL or product.[unit]=0) order by invdate,csno"
        adtaGrid = pmsFillTable(lsSelect, adcon)

        dg.Columns.Add("1", "INV NO")
        dg.Columns.Add("2", "INV DATE")
        dg.Columns.Add("3", "PRODUCT")
        dg.Columns.Add("4", "CATEGORY")
        dg.Columns.Add("5", "SALE TAX%")

        ' The grid is kept one row ahead: a row is added before the loop and another after each
        ' fill, so row L always exists when it is written, and the grid ends with one blank row.
        dg.Rows.Add()
        For L As Integer = 0 To adtaGrid.Rows.Count - 1
            dg.Rows(L).Cells(0).Value = adtaGrid.Rows(L)("invno").ToString
            dg.Rows(L).Cells(1).Value = Format(adtaGrid.Rows(L)("invdate"), "dd/MM/yyyy")
            dg.Rows(L).Cells(2).Value = adtaGrid.Rows(L)("pname").ToString
            ' Category codes: 2 is nil rated, 3 exempted and 5 zero rated; anything else,
            ' including null (which ToString turns into ""), shows as GST APPLICABLE.
            If adtaGrid.Rows(L)("gstProdCategory").ToString = "2" Then
                dg.Rows(L).Cells(3).Value = "NIL RATED"
            Else
                If adtaGrid.Rows(L)("gstProdCategory").ToString = "3" Then
                    dg.Rows(L).Cells(3).Value = "EXEMPTED"
                Else
                    If adtaGrid.Rows(L)("gstProdCategory").ToString = "5" Then
                        dg.Rows(L).Cells(3).Value = "ZERO RATED"
                    Else
                        dg.Rows(L).Cells(3).Value = "GST APPLICABLE"
                    End If
                End If
            End If
            dg.Rows(L).Cells(4).Value = adtaGrid.Rows(L)("taxper").ToString
            dg.Rows.Add()
        Next

        dg.Columns(2).Width = 200

    End Sub
    ''' <summary>
    ''' Reports sale lines in the cdt1..cdt2 range billed under a zero-percent tax plan while the
    ''' product's gstProdCategory is 0, 1 or null, that is, not marked as nil rated, exempted or
    ''' zero rated.
    ''' </summary>
    Private Sub RG_NILRATED_SALE_MISS_PCATEGORY(ByVal dg As DataGridView)
        On Error Resume Next
        Dim lsFdate, lsTdate, lsSelect As String
        Dim adcon As New OleDbConnection
        pmsOpenConnection(adcon)

        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()

        lsFdate = Format(cdt1, "MM\/dd\/yyyy")
        lsTdate = Format(cdt2, "MM\/dd\/yyyy")
        ' First gathers the names of zero-percent plans that also appear in taxplanstructure;
        ' saledetail.taxper is matched against these names further down.
        lsSelect = "SELECT taxplan.taxname FROM taxplanstructure INNER JOIN taxplan ON taxplanstructure.AccountNo = taxplan.account where taxplan.percent=0"

        Dim adtaGrid As New DataTable
        adtaGrid = pmsFillTable(lsSelect, adcon)
        Dim lsTaxPlan As String = ""
        For L As Integer = 0 To adtaGrid.Rows.Count - 1
            If lsTaxPlan = "" Then
                ' Builds a quoted SQL list with embedded quotes doubled, e.g. the names A and B'C
                ' become 'A','B''C'.
                lsTaxPlan = "'" & adtaGrid.Rows(L)("taxname").ToString.Replace("'", "''") & "'"
            Else
                lsTaxPlan = lsTaxPlan & ",'" & adtaGrid.Rows(L)("taxname").ToString.Replace("'", "''") & "'"
            End If
        Next

        ' csno is selected only so the results can be ordered by invoice date and then csno.
        lsSelect = "SELECT DISTINCT sale.invno, sale.invdate, product.pname, saledetail.taxper, product.gstProdCategory,sale.csno FROM (sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1 where sale.invdate between #" & lsFdate & "# and #" & lsTdate & "# and saledetail.taxper in (" & lsTaxPlan & ") and (product.gstProdCategory in (0,1) OR gstProdCategory is null) order by invdate,csno"
        adtaGrid = pmsFillTable(lsSelect, adcon)

        dg.Columns.Add("1", "INV NO")
        dg.Columns.Add("2", "INV DATE")
        dg.Columns.Add("3", "PRODUCT")
        dg.Columns.Add("4", "CATEGORY")
        dg.Columns.Add("5", "SALE TAX%")

        dg.Rows.Add()
        For L As Integer = 0 To adtaGrid.Rows.Count - 1
            dg.Rows(L).Cells(0).Value = adtaGrid.Rows(L)("invno").ToString
            dg.Rows(L).Cells(1).Value = Format(adtaGrid.Rows(L)("invdate"), "dd/MM/yyyy")
            dg.Rows(L).Cells(2).Value = adtaGrid.Rows(L)("pname").ToString
            If adtaGrid.Rows(L)("gstProdCategory").ToString = "2" Then
                dg.Rows(L).Cells(3).Value = "NIL RATED"
            Else
                If adtaGrid.Rows(L)("gstProdCategory").ToString = "3" Then
                    dg.Rows(L).Cells(3).Value = "EXEMPTED"
                Else
                    If adtaGrid.Rows(L)("gstProdCategory").ToString = "5" Then
                        dg.Rows(L).Cells(3).Value = "ZERO RATED"
                    Else
                        dg.Rows(L).Cells(3).Value = "GST APPLICABLE"
                    End If
                End If
            End If
            dg.Rows(L).Cells(4).Value = adtaGrid.Rows(L)("taxper").ToString
            dg.Rows.Add()
        Next

        dg.Columns(2).Width = 200

        lsSelect = Nothing
        lsTaxPlan = Nothing
    End Sub
    ''' <summary>
    ''' Lists every product, with no date filter, whose ProdPack (shown in the HSN CODE column) is
    ''' null, empty or '0'. The LEFT JOIN keeps products whose company code has no party row, and
    ''' their COMPANY cell stays blank.
    ''' </summary>
    Private Sub RG_ProductNotHavingHSN(ByVal dg As DataGridView)
        On Error Resume Next
        Dim adcon As New OleDbConnection
        pmsOpenConnection(adcon)

        Dim lsSql As String
        Dim adtaGrid As New DataTable
        lsSql = "SELECT product.pno1, product.pname, product.pack1, product.pack2, party.pname AS companyname, product.SALETAX, product.PURCHASETAX, product.ProdPack ,gstProdCategory FROM product LEFT JOIN party ON product.company = party.pcode WHERE (((product.ProdPack) Is Null Or (product.ProdPack)='' Or (product.ProdPack)='0')) order by product.pname "
        adtaGrid = pmsFillTable(lsSql, adcon)

        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()

        dg.Columns.Add("1", "PCODE")
        dg.Columns.Add("2", "PRODUCT")
        dg.Columns.Add("3", "PACK")
        dg.Columns.Add("4", "P. CATEGORY")
        dg.Columns.Add("5", "COMPANY")
        dg.Columns.Add("6", "SALE TAX")
        dg.Columns.Add("7", "PUR TAX")
        dg.Columns.Add("8", "HSN CODE")
        dg.Rows.Add()

        For L As Integer = 0 To adtaGrid.Rows.Count - 1
            dg.Rows(L).Cells(0).Value = adtaGrid.Rows(L)("pno1").ToString
            dg.Rows(L).Cells(1).Value = adtaGrid.Rows(L)("pname").ToString
            ' Pack is shown as pack1 x pack2, e.g. 10 and 15 give "10x15".
            dg.Rows(L).Cells(2).Value = adtaGrid.Rows(L)("pack1").ToString & "x" & adtaGrid.Rows(L)("pack2").ToString
            ' Unlike the sale reports, categories other than 2, 3 and 5 leave this cell empty
            ' instead of showing GST APPLICABLE.
            If adtaGrid.Rows(L)("gstProdCategory").ToString = "2" Then
                dg.Rows(L).Cells(3).Value = "NIL RATED"
            Else
                If adtaGrid.Rows(L)("gstProdCategory").ToString = "3" Then
                    dg.Rows(L).Cells(3).Value = "EXEMPTED"
                Else
                    If adtaGrid.Rows(L)("gstProdCategory").ToString = "5" Then
                        dg.Rows(L).Cells(3).Value = "ZERO RATED"
                    End If
                End If
            End If
            dg.Rows(L).Cells(4).Value = adtaGrid.Rows(L)("companyname").ToString
            dg.Rows(L).Cells(5).Value = adtaGrid.Rows(L)("SALETAX").ToString
            dg.Rows(L).Cells(6).Value = adtaGrid.Rows(L)("PURCHASETAX").ToString
            dg.Rows(L).Cells(7).Value = adtaGrid.Rows(L)("ProdPack").ToString
            dg.Rows.Add()
        Next

        dg.Columns(1).Width = 200
        lsSql = Nothing
    End Sub

End Module
