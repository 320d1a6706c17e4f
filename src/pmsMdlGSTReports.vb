' Builds Access SQL text for the HSN section of a GSTR-1 report, in two shapes each for sales and
' credit notes: distinct HSN and rate pairs, and per-invoice detail rows. Each builder limits
' headers to a date range and joins tax-account rows to detail lines. It then joins product for
' the HSN code and a subquery that sums tax percentages per tax plan name. The credit builders
' also join party and the returned sale, and pick a party filter from registeredParty. The private
' Fast flag chooses the join shape. The builders only return strings, and the callers run them.
Imports brimeRa.clsPmsErrorLog

Partial Module pmsMdlGSTReports

#Region "Common Private"

    Private dtFillTableCon, DtFillTableQuery As String

    Private dtFillTable As DataTable = New DataTable()

    Private exPath As String

    ''' <summary>
    ''' Unanchored 15-character pattern: 2 digits, 5 alphanumerics, 4 digits, a letter, a character
    ''' from 1-9 or a letter, one of ZDSCFNRM, then an alphanumeric. Because it has no anchors, a
    ''' match can sit inside a longer string.
    ''' </summary>
    Public Const GSTIN_REGEX As String = "[0-9]{2}[0-9a-zA-Z]{5}[0-9]{4}[a-zA-Z]{1}[1-9A-Za-z]{1}[ZDSCFNRM]{1}[0-9a-zA-Z]{1}"
    Public Const GSTIN_13th As String = "[1-9A-Za-z]{1}"
    ''' <summary>
    ''' The 36 characters run digits then uppercase letters, so a character's index is its value
    ''' 0–35.
    ''' </summary>
    Public Const CHECKSUM_CHARS As String = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ"
    ''' <summary>
    ''' Anchored, so the whole string must fit: 2 letters, 1–2 digits, 1–2 letters, 1–4 digits. For
    ''' example, "AB12CD3456" matches and "AB12CD34567" does not.
    ''' </summary>
    Public Const VCHNUM_REGEX As String = "^[A-Z|a-z]{2}[0-9]{1,2}[A-Z|a-z]{1,2}[0-9]{1,4}$"
    ''' <summary>
    ''' Matches only a string of 10 to 12 digits, with no spaces or signs.
    ''' </summary>
    Public Const PHNUM_REGEX As String = "^[0-9]{10,12}$"

    ''' <summary>
    ''' Win32 ShowWindow from user32. The result tells whether the window was visible before the
    ''' call.
    ''' </summary>
    <Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="ShowWindow")>
    Public Function ShowWindow(ByVal hWnd As IntPtr, ByVal nCmdShow As Integer) As Boolean
    End Function

    Public MRVJHN_GV As Long = 0

    Public gsthsn As DataSet = New DataSet

    Public gbool As Boolean = False
#End Region

#Region "Common Public"

    Public ZENMEVEX_SPD As Specialized.ListDictionary = New Specialized.ListDictionary

    Public vldhsn As String = "", vldhsnData As DataTable = Nothing, HSNVLD As Boolean = False

    ''' <summary>
    ''' True when row i of a tax ledger list names the same ledger (pcode) as the row before.
    ''' The list has a row per percent and structure, ordered by pcode and percent, so a loop
    ''' that skips these rows adds each ledger's columns once, from its lowest percent, and a
    ''' ledger that a plan uses at 0 percent keeps its taxable column.
    ''' </summary>
    Public Function MR_SameLedgerAsRowBefore(ByVal dt As DataTable, ByVal i As Integer) As Boolean
        ' Row 0 never counts as a repeat. Comparing ToString text makes two DBNull pcodes equal,
        ' since both give "".
        Return i > 0 AndAlso dt.Rows(i)("pcode").ToString = dt.Rows(i - 1)("pcode").ToString
    End Function

#End Region

    ''' <summary>
    ''' When True, tax rows join to detail lines through one stored position column. Otherwise they
    ''' join on invoice, product, batch and position. Each builder reads it at call time.
    ''' </summary>
    Private Fast As Boolean = False

    Private objErr As clsPmsErrorLog = New clsPmsErrorLog

#Region "MR GSTR-1 Common Functions"

    ''' <summary>
    ''' Lists distinct taxname, account, percent and txpercnt rows, then sums txpercnt per taxname.
    ''' A percent counts only when the ledger's structure GSTTYPE is 0, 1 or 2; otherwise it counts
    ''' as 0. For example, two ledgers at 9 with GSTTYPE 0 and 1 give 18. DISTINCT keeps duplicate
    ''' structure rows for one account from adding its percent twice. Every caller shown passes 1.
    ''' </summary>
    Private Function MR_GSTR1TaxRateSql(Optional applicableFor As Integer = 1) As String
        Return "(Select taxname, sum(txpercnt) As taxwprcnt from ( Select distinct taxplan.taxname,taxplan.account,taxplan.percent,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt " & _
                " from (taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=" & applicableFor & ") group by taxname)"
    End Function
    ''' <summary>
    ''' Keeps categories 0, 1 or null, plus whatever clauses the three strings add. They are pasted
    ''' in raw, so each must be empty or begin with " or " to keep the SQL valid.
    ''' </summary>
    Private Function MR_GSTR1HsnCategoryFilter(gststr1 As String, gststr2 As String, gststr3 As String) As String
        Return "(product.gstProdCategory=1 or product.gstProdCategory=0 " & gststr1 & " " & gststr2 & " " & gststr3 & " or product.gstProdCategory is null)"
    End Function
#Region "MR GSTR-1 9.Hsn Summary"

    Private Function MR_GSTR1SaleHsnRateSql(ByVal FromDate As Date, ByVal ToDate As Date, ByVal gststr1 As String, ByVal gststr2 As String, ByVal gststr3 As String) As String
        ' In the composite join, a null prodpos or productpos becomes 0, so lines with no position
        ' still pair.
        Dim SaleTaxConCheck As String = If(Fast, "SALE_TAXaC.RecPos = saledetail.recpos",
            "(SALE_TAXaC.INVNO=SALEDETAIL.INVNO And SALE_TAXaC.PNO1=SALEDETAIL.PNO1 And SALE_TAXaC.BATCHNO=SALEDETAIL.BATCHNO And iif(sale_taxac.prodpos Is null,0,sale_taxac.prodpos)=iif(saledetail.productpos Is null,0,saledetail.productpos))")
        ' Dates go inside # as MM/dd/yyyy for Access. The escaped slash keeps the culture's date
        ' separator from replacing it. The WHERE tests on product and saledetail drop lines with a
        ' blank HSN or a quantity of 0 or less, which also drops invoices with no matching detail.
        Return "Select distinct IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) AS HSNNO,mrsql4.taxwprcnt as [Rate] " &
               " from ((((Select invno,invdate,pcode from sale WHERE sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) as sale " &
               " left join Sale_TaxAc On sale.invno=Sale_TaxAc.invno) left JOIN SALEDETAIL On " & SaleTaxConCheck & ") " &
               " left join product On Saledetail.pno1=product.pno1) left join " & MR_GSTR1TaxRateSql(1) & " As mrsql4 On saledetail.taxper=mrsql4.taxname " &
               " where IIF(Product.prodpack IS NULL OR Product.prodpack ='','',Product.prodpack )<>'' and " & MR_GSTR1HsnCategoryFilter(gststr1, gststr2, gststr3) & " AND saledetail.quantity > 0"
    End Function

    Private Function MR_GSTR1CreditHsnRateSql(ByVal FromDate As Date, ByVal ToDate As Date, ByVal gststr1 As String, ByVal gststr2 As String, ByVal gststr3 As String, ByVal dtcompany As DataTable, ByVal registeredParty As Boolean) As String

        Dim CrTaxConCheck As String = If(Fast, "Credit_TaxAc.RecPos= creditdetail.AutoInc",
            "(Credit_TAXaC.INVNO=CreditDETAIL.CreditNO And Credit_TAXaC.PNO1=CreditDETAIL.PNO1 And Credit_TAXaC.BATCHNO=CreditDETAIL.BATCHNO And iif(Credit_taxac.prodpos Is null,0,Credit_taxac.prodpos)=iif(Creditdetail.productpos Is null,0,Creditdetail.productpos))")
        ' Links a credit line to the sale it returns. Fast mode prefixes each sale invno with
        ' 'SALE-'. The other mode strips that prefix from retinvno or compares as is, so
        ' "SALE-101" and "101" both reach sale 101. The trailing parenthesis closes the join
        ' nesting.
        Dim CrSalCon As String = If(Fast,
                                    " left join (select 'SALE-'+sale.invno as invno,gross from sale) as sale on creditdetail.retinvno=sale.invno) ",
                                    " left join sale on (IIF(Left(creditdetail.retinvno, 5) = 'SALE-', Mid(creditdetail.retinvno, 6), creditdetail.retinvno)=sale.invno or creditdetail.retinvno=sale.invno)) ")
        Dim FilterCreditNote As String = "trim(party.bstno) <> ''"
        ' When registeredParty is True, only parties with a non-blank bstno are kept. Otherwise
        ' only blank-bstno parties are kept. An out-of-state party among them (compared with
        ' STATECODE from dtcompany row 0, which must exist) passes only when the credit gross is
        ' above 0.
        If Not registeredParty Then FilterCreditNote = "iif((party.bstno IS NULL OR trim(party.bstno) = '') and Party.STATECODE <> '" & dtcompany.Rows(0).Item("STATECODE") &
            "',Credit.gross >0,(party.bstno IS NULL OR trim(party.bstno) = ''))"

        ' Same shape as the sale query, keyed on creditno and taxtype. Party is joined before the
        ' detail lines so the filter can read bstno and STATECODE.
        Return "Select distinct IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) AS HSNNO,mrsql4.taxwprcnt as [Rate] " &
            " from ((((((Select creditno,creditdate,pcode,gross from Credit WHERE Credit.Creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) as Credit " &
            " left join Credit_TaxAc On Credit.Creditno=Credit_TaxAc.invno) left join party On Credit.pcode=party.pcode) left JOIN CreditDETAIL On " & CrTaxConCheck & ") " &
            " left join product On Creditdetail.pno1=product.pno1)" & CrSalCon & " left join " & MR_GSTR1TaxRateSql(1) & " As mrsql4 On CreditDETAIL.taxtype=mrsql4.taxname " &
            " where " & FilterCreditNote & " AND IIF(Product.prodpack IS NULL OR Product.prodpack ='','',Product.prodpack )<>'' and " & MR_GSTR1HsnCategoryFilter(gststr1, gststr2, gststr3) & " AND Creditdetail.quantity>0"
    End Function

    ''' <summary>
    ''' Same joins and filters as the pair query. Adding invoice number, date and product name makes
    ''' DISTINCT yield one row per invoice, product, HSN and rate.
    ''' </summary>
    Private Function MR_GSTR1SaleHsnRateDetailSql(ByVal FromDate As Date, ByVal ToDate As Date, ByVal gststr1 As String, ByVal gststr2 As String, ByVal gststr3 As String) As String
        Dim SaleTaxConCheck As String = If(Fast, "SALE_TAXaC.RecPos = saledetail.recpos",
            "(SALE_TAXaC.INVNO=SALEDETAIL.INVNO And SALE_TAXaC.PNO1=SALEDETAIL.PNO1 And SALE_TAXaC.BATCHNO=SALEDETAIL.BATCHNO And iif(sale_taxac.prodpos Is null,0,sale_taxac.prodpos)=iif(saledetail.productpos Is null,0,saledetail.productpos))")
        Return "Select distinct sale.invno AS INVNO,sale.invdate AS INVDATE,product.pname AS ProductName,IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) AS HSNNO,mrsql4.taxwprcnt as [Rate] " &
            " from ((((Select invno,invdate,pcode from sale WHERE sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) as sale " &
            " left join Sale_TaxAc On sale.invno=Sale_TaxAc.invno) left JOIN SALEDETAIL On " & SaleTaxConCheck & ") " &
            " left join product On Saledetail.pno1=product.pno1) left join " & MR_GSTR1TaxRateSql(1) & " As mrsql4 On saledetail.taxper=mrsql4.taxname " &
            " where IIF(Product.prodpack IS NULL OR Product.prodpack ='','',Product.prodpack )<>'' and " & MR_GSTR1HsnCategoryFilter(gststr1, gststr2, gststr3) & " AND saledetail.quantity > 0"
    End Function

    Private Function MR_GSTR1CreditHsnRateDetailSql(ByVal FromDate As Date, ByVal ToDate As Date, ByVal gststr1 As String, ByVal gststr2 As String, ByVal gststr3 As String, ByVal dtcompany As DataTable, ByVal ugross As Double, ByVal registeredParty As Boolean) As String

        Dim CrTaxConCheck As String = If(Fast, "Credit_TaxAc.RecPos= creditdetail.AutoInc",
            "(Credit_TAXaC.INVNO=CreditDETAIL.CreditNO And Credit_TAXaC.PNO1=CreditDETAIL.PNO1 And Credit_TAXaC.BATCHNO=CreditDETAIL.BATCHNO And iif(Credit_taxac.prodpos Is null,0,Credit_taxac.prodpos)=iif(Creditdetail.productpos Is null,0,Creditdetail.productpos))")
        Dim CrSalCon As String = If(Fast,
                                    " left join (select 'SALE-'+sale.invno as invno,gross from sale) as sale on creditdetail.retinvno=sale.invno) ",
                                    " left join sale on (IIF(Left(creditdetail.retinvno, 5) = 'SALE-', Mid(creditdetail.retinvno, 6), creditdetail.retinvno)=sale.invno or creditdetail.retinvno=sale.invno)) ")
        Dim FilterCreditNote As String = "trim(party.bstno) <> ''"
        ' Unlike the pair query, out-of-state unregistered credits here compare the linked sale's
        ' gross with ugross. With ugross 250000, a sale of 300000 is kept. When no sale matches,
        ' sale.gross is null, the test is not true, and the row is dropped.
        If Not registeredParty Then FilterCreditNote = "iif((party.bstno IS NULL OR trim(party.bstno) = '') and Party.STATECODE <> '" & dtcompany.Rows(0).Item("STATECODE") & _
            "',sale.gross >" & ugross & ",(party.bstno IS NULL OR trim(party.bstno) = ''))"

        ' Gives per-credit-note detail rows in the same column layout as the sale detail query.
        Return "Select distinct Credit.creditno AS INVNO,Credit.creditdate AS INVDATE,product.pname AS ProductName,IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) AS HSNNO,mrsql4.taxwprcnt as [Rate] " &
            " from ((((((Select creditno,creditdate,pcode,gross from Credit WHERE Credit.Creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) as Credit " &
            " left join Credit_TaxAc On Credit.Creditno=Credit_TaxAc.invno) left join party On Credit.pcode=party.pcode) left JOIN CreditDETAIL On " & CrTaxConCheck & ") " &
            " left join product On Creditdetail.pno1=product.pno1)" & CrSalCon & " left join " & MR_GSTR1TaxRateSql(1) & " As mrsql4 On CreditDETAIL.taxtype=mrsql4.taxname " &
            " where " & FilterCreditNote & " AND IIF(Product.prodpack IS NULL OR Product.prodpack ='','',Product.prodpack )<>'' and " & MR_GSTR1HsnCategoryFilter(gststr1, gststr2, gststr3) & " AND Creditdetail.quantity>0"
    End Function
#End Region
#End Region

End Module
