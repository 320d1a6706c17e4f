' Builds the GST electronic cash ledger report and opens it in an external preview program.
' Account codes come from parameter2, and opening balances are computed as of cdt1. Every journal
' and voucher posting to the ledger account between cdt1 and cdt2 is then listed, and each entry's
' counter-lines are split across four liability heads plus a remaining party amount. One temp4 row
' is written per entry, with the opening figures repeated on each row, and RG_CustomWinPreview
' then shows company and temp4 through ECL1.rpt.
Partial Module pmsMdlGSTReports

    ''' <summary>
    ''' The report period is read from the module-level cdt1 and cdt2, and the grid only has empty
    ''' rows added as the method runs.
    ''' </summary>
    Public Sub RG_Electronic_Cash_Ledger(ByVal frm1 As Object, ByVal dg As DataGridView, ByVal lbl As Label, ByVal FromDate As Date, ByVal ToDate As Date, Optional ByVal defval As Integer = 1)
        ' Any runtime error skips its statement and leaves the target unchanged, so a missing
        ' parameter2 row (Rows(0) throws) leaves that account code at 0 and the report still runs.
        On Error Resume Next
        Dim cn As New OleDb.OleDbConnection
        pmsOpenConnection(cn)
        Dim qr As String, str As String
        Dim acode As String, bcode As String

        Dim strParty As String, strOpening As String
        Dim gstOpBal As Double, penTaxHead As Double, feeTaxHead As Double, intTaxHead As Double, othTaxHead As Double
        Dim ecs_ac_code As Double, pen_ac_code As Double, fee_ac_code As Double, oth_ac_code As Double, int_ac_code As Double

        Dim fddt As Date
        Dim ftdt As Date

        Dim v1 As String, v2 As String, v3 As String, v4 As String, v5 As String, v6 As String
        Dim v11 As String, v12 As String, v44 As String, v55 As String

        Dim tot_dr As Double = 0
        Dim tgst_dr As Double = 0, tcgst_dr As Double = 0, tsgst_dr As Double = 0, tcess_dr As Double = 0

        Dim dt As New DataTable
        mdlGSTR.dtTaxPlan = New DataTable
        mdlGSTR.dtTaxStructure = New DataTable
        mdlGSTR.dtParty = New DataTable
        mdlGSTR.dtCompany = New DataTable
        mdlGSTR.dtCompany.Rows.Clear()
        mdlGSTR.dtCompany.Columns.Clear()
        mdlGSTR.dtCompany = pmsFillTable("Select * from company", cn)
        Dim dtSale As New DataTable
        dtSale.Clear()
        dtSale.Columns.Clear()
        dtSale = New DataTable
        dtSale.TableName = "SaleTable"

        ' The escaped slash keeps a literal "/" whatever the culture, giving month-first dates for
        ' the # date literals in the queries below.
        Dim frdt As String = Format(cdt1, "MM\/dd\/yyyy")
        Dim todt As String = Format(cdt2, "MM\/dd\/yyyy")

        fddt = cdt1
        ftdt = cdt2

        tot_dr = 0 : tcgst_dr = 0 : tsgst_dr = 0 : tcess_dr = 0 : tgst_dr = 0
        ecs_ac_code = 0 : pen_ac_code = 0 : fee_ac_code = 0 : oth_ac_code = 0 : int_ac_code = 0

        qr = "select FieldValue1 from parameter2 where FieldName1='GST_ELCASHLEDGER_AC'"
        dt = pmsFillTable(qr, cn)
        ' The text value is converted implicitly to Double, so the code must be numeric; the later
        ' comparisons and SQL use this number.
        ecs_ac_code = dt.Rows(0)("FieldValue1").ToString()

        qr = "select FieldValue1 from parameter2 where FieldName1='GST_PENALTY_AC_LIABILITY'"
        dt = pmsFillTable(qr, cn)
        dg.Rows.Add()
        pen_ac_code = dt.Rows(0)("FieldValue1").ToString()

        qr = "select FieldValue1 from parameter2 where FieldName1='GST_FEE_AC_LIABILITY'"
        dt = pmsFillTable(qr, cn)
        dg.Rows.Add()
        fee_ac_code = dt.Rows(0)("FieldValue1").ToString()

        qr = "select FieldValue1 from parameter2 where FieldName1='GST_OTHERS_AC_LIABILITY'"
        dt = pmsFillTable(qr, cn)
        dg.Rows.Add()
        oth_ac_code = dt.Rows(0)("FieldValue1").ToString()

        qr = "select FieldValue1 from parameter2 where FieldName1='GST_INTEREST_AC_LIABILITY'"
        dt = pmsFillTable(qr, cn)
        dg.Rows.Add()
        int_ac_code = dt.Rows(0)("FieldValue1").ToString()


        '-------------------------------Tax Balance from ECS-------------------------------
        gstOpBal = 0 : penTaxHead = 0 : feeTaxHead = 0 : intTaxHead = 0 : othTaxHead = 0

        Dim bfxc As Date

        ' bfxc is never assigned, so the balance range starts at the Date default value and ends
        ' at cdt1.
        gstOpBal = RG_ReturnECS_TaxBalance(bfxc, cdt1)

        ' A positive balance is negated so every head is stored as zero or below; for example, 500
        ' becomes -500 while -200 stays -200.
        penTaxHead = ReturnBalance(Val(pen_ac_code), cdt1, 1, 1)
        If Val(penTaxHead) > 0 Then
            penTaxHead = penTaxHead * -1
        End If

        feeTaxHead = ReturnBalance(Val(fee_ac_code), cdt1, 1, 1)
        If Val(feeTaxHead) > 0 Then
            feeTaxHead = feeTaxHead * -1
        End If

        intTaxHead = ReturnBalance(Val(int_ac_code), cdt1, 1, 1)
        If Val(intTaxHead) > 0 Then
            intTaxHead = intTaxHead * -1
        End If

        othTaxHead = ReturnBalance(Val(oth_ac_code), cdt1, 1, 1)
        If Val(othTaxHead) > 0 Then
            othTaxHead = othTaxHead * -1
        End If

        strOpening = ""
        ' Journal lines are tagged tp 1 and voucher lines tp 2. Sorting by mdate, then tp, then
        ' mno lists journals before vouchers on the same day.
        str = "select 1 as tp, journaldetail.mno,journaldetail.dramount,journaldetail.cramount,journaldetail.acctype,journaldetail.mdate," _
              & "journal.mop,journal.narration, journal.mopdate,journal.mopno,journal.mopbank,journal.moppay, journal.cleardate,party.pname,party.pcode" _
              & " from (journaldetail inner join journal on journaldetail.mno =journal.mno)" _
              & " left join party on journaldetail.pcode = party.pcode" _
              & " where journaldetail.pcode =" & ecs_ac_code _
              & " AND journal.mdate between #" & frdt & "# and #" & todt & "#" _
              & " Union All" _
              & " select 2 as tp,voucherdetail.mno,voucherdetail.dramount,voucherdetail.cramount,voucherdetail.acctype,voucherdetail.mdate," _
              & "voucher.mop,voucher.narration, voucher.mopdate,voucher.mopno,voucher.mopbank,voucher.moppay,voucher.cleardate,party.pname,party.pcode " _
              & " from (voucherdetail inner join voucher on voucherdetail.mno =voucher.mno)" _
              & " left join party on voucherdetail.pcode = party.pcode" _
              & " where voucherdetail.pcode =" & ecs_ac_code _
              & " AND voucher.mdate between #" & frdt & "# and #" & todt & "#" _
              & " order by mdate,tp,mno"
        dt = pmsFillTable(str, cn)
        ' temp4 is emptied before filling so rows from an earlier run never reach the report.
        pmsFillTable("delete from temp4", cn)

        '------------------Opening Row-----------------------------
        dg.Rows.Add()
        ' The period label is stored in string10 of every row.
        Dim str3 As String = Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy")
        Dim i As Integer
        Dim debit As Double
        Dim dtDetail As DataTable
        For i = 0 To dt.Rows.Count - 1
            debit = 0
            ' The totals are reset for each entry so that each temp4 row carries only its own
            ' entry's split.
            tot_dr = 0 : tcgst_dr = 0 : tsgst_dr = 0 : tcess_dr = 0 : tgst_dr = 0
            strParty = ""

            If CDbl(dt.Rows(i)("tp").ToString) = 1 Then
                ' A journal takes the credit side of its other lines and a voucher takes the debit
                ' side. Lines on the ledger account itself are excluded by the pcode filter.
                str = "SELECT party.pname, party.pcode,cramount as amount FROM journaldetail INNER JOIN party ON journaldetail.pcode = party.pcode where party.pcode <> " & ecs_ac_code & " and journaldetail.mno='" & dt.Rows(i)("mno").ToString.Replace("'", "''") & "' "
            Else
                str = "SELECT party.pname,party.pcode,dramount as amount FROM voucherdetail INNER JOIN party ON voucherdetail.pcode = party.pcode where party.pcode <>  " & ecs_ac_code & " and voucherdetail.mno='" & dt.Rows(i)("mno").ToString.Replace("'", "''") & "' "
            End If

            dtDetail = pmsFillTable(str, cn)
            dg.Rows.Add()

            For j As Integer = 0 To dtDetail.Rows.Count - 1
                debit = CDbl(dtDetail.Rows(j)("amount").ToString)
                ' The penalty head goes to tcgst_dr, fee to tsgst_dr, others to tcess_dr and
                ' interest to tgst_dr. Any other line is added to tot_dr. For example, lines
                ' penalty 100 and party 900 give tcgst_dr=100 and tot_dr=900. With several party
                ' lines their amounts add up, but strParty keeps only the last name.
                If CDbl(dtDetail.Rows(j)("pcode").ToString) = pen_ac_code Then
                    tcgst_dr += debit
                ElseIf CDbl(dtDetail.Rows(j)("pcode").ToString) = fee_ac_code Then
                    tsgst_dr += debit
                ElseIf CDbl(dtDetail.Rows(j)("pcode").ToString) = oth_ac_code Then
                    tcess_dr += debit
                ElseIf CDbl(dtDetail.Rows(j)("pcode").ToString) = int_ac_code Then
                    tgst_dr += debit
                Else
                    tot_dr += debit
                    strParty = dtDetail.Rows(j)("pname").ToString().Replace("'", "''")
                End If
            Next

            ' Single quotes are doubled so the text can sit inside the quoted literals of the
            ' insert below.
            v11 = dt.Rows(i)("mno").ToString.Replace("'", "''")
            v1 = dt.Rows(i)("mdate").ToString.Replace("'", "''")
            v2 = dt.Rows(i)("mop").ToString.Replace("'", "''")
            v3 = dt.Rows(i)("mopdate").ToString.Replace("'", "''")
            v5 = dt.Rows(i)("mopno").ToString.Replace("'", "''")
            v44 = dt.Rows(i)("moppay").ToString.Replace("'", "''")
            v55 = dt.Rows(i)("mopbank").ToString
            acode = dt.Rows(i)("narration").ToString.Replace("'", "''")
            bcode = dt.Rows(i)("cleardate").ToString.Replace("'", "''")
            v4 = dt.Rows(i)("acctype").ToString.Replace("'", "''")
            v6 = dt.Rows(i)("pname").ToString.Replace("'", "''")
            v12 = dt.Rows(i)("pcode").ToString

            ' The columns are positional: string1–string11 hold date, mode, mode date, mode
            ' number, pay, narration, clear date, account type, party, period and counter party.
            ' double1 is the ledger pcode, double2–double6 are party, interest, penalty, fee and
            ' others, and double7–double11 are the opening values.
            strOpening = "insert into temp4(InvNo,string1,string2,string3,string4,string5,string6,string7,string8,string9,string10,string11,double1,double2,double3,double4,double5,double6,double7,double8,double9,double10,double11)" _
                                & " values('" & v11 & "','" & v1 & "','" & v2 & "','" & v3 & "','" & v5 & "'" _
                                & ", '" & v44 & "','" & acode & "','" & bcode & "','" & v4 & "','" & v6 & "','" & str3 & "','" & strParty & "'," & v12 & "," & tot_dr & "," & tgst_dr & "," & tcgst_dr _
                                & "," & tsgst_dr & "," & tcess_dr & "," & gstOpBal & "," & penTaxHead & "," & feeTaxHead & "," & intTaxHead & "," & othTaxHead & ")"

            pmsFillTable(strOpening, cn)
            dg.Rows.Add()

        Next
        ' The two queries are joined with "::" into one value passed as the query argument of the
        ' preview.
        v1 = "SELECT * FROM company" : v11 = "SELECT * FROM temp4"
        v5 = v1 & "::" & v11
        cn.Close()


        ' A tp of 0 selects the generic REPORT source tag.
        RG_CustomWinPreview(v5, "ECL1.rpt", cdt1, cdt2, "", 0)

    End Sub

    ''' <summary>
    ''' Returns the sum of journal credits minus voucher debits for parties with accounttype 20 in
    ''' the range. For example, credits 1,000 and debits 300 give 700. frdt is placed into the #
    ''' literal unchanged, so it must be text the database reads as a date. No return type is
    ''' declared, so the result is an Object.
    ''' </summary>
    Public Function RG_ReturnECS_TaxBalance(frdt As String, todt As Date)
        On Error Resume Next
        Dim cn As New OleDb.OleDbConnection
        pmsOpenConnection(cn)
        Dim tmpDr$, tmpCr$

        Dim toDtStr As String = Format(todt, "MM\/dd\/yyyy")
        tmpCr = "SELECT sum(cramount) as amount FROM journaldetail INNER JOIN party ON journaldetail.pcode = party.pcode where party.accounttype =20 and mdate between #" & frdt & "# and #" & toDtStr & "#"
        tmpDr = "SELECT sum(dramount)*(-1) as amount FROM voucherdetail INNER JOIN party ON voucherdetail.pcode = party.pcode where party.accounttype =20 and mdate between #" & frdt & "# and #" & toDtStr & "#"

        ' The sum query returns a single row, whose amt is null when no journal or voucher line
        ' falls in the range.
        Dim dtBal As DataTable = pmsFillTable("select sum(amount) AS amt from (" & tmpCr & " UNION ALL " & tmpDr & " )", cn)
        cn.Close()
        Dim taxBal As Double = 0
        taxBal = txcNum(dtBal.Rows(0)("amt"))

        Return taxBal
    End Function

    Public Sub RG_CustomWinPreview(ByVal pQr As String, ByVal pRpt As String, ByVal dt1 As Date, ByVal dt2 As Date, Optional ByVal ExtraStr As String = "", Optional tp As Integer = 0)
        On Error Resume Next
        Dim cn As New OleDb.OleDbConnection
        pmsOpenConnection(cn)

        Dim pHead As String, cmbPrint1 As Integer, Str1 As String
        Dim pAddress As String, cmbSort1 As Integer, cmbSort2 As Integer, FldSrt1 As String
        Dim opt1 As Integer, CustPrieviewSource As String

        pHead = ""
        Str1 = ""
        pAddress = ""
        FldSrt1 = ""

        Dim p As New Process
        Dim pstr As String
        Dim pExe As String = Application.StartupPath & "\pmsprtwn.exe"

        ' Values 1 to 4 pick a named source; any other value, including the default 0, gives
        ' REPORT.
        Select Case tp
            Case 1
                CustPrieviewSource = " CUST_PREVIEW@DAYBOOK"
            Case 2
                CustPrieviewSource = " CUST_PREVIEW@PASSBOOK"
            Case 3
                CustPrieviewSource = " CUST_PREVIEW@VANLOAD"
            Case 4
                CustPrieviewSource = " CUST_PREVIEW@VANLOADQ"
            Case Else
                CustPrieviewSource = " CUST_PREVIEW@REPORT"
        End Select

        ' The source tag, query, report name, dates and extra text are joined with "@", and the
        ' layout fields that follow are separated by "|PMS|". Those layout fields are still empty
        ' or zero here, and the dates use the current culture's ToString.
        pstr = CustPrieviewSource & "@" & pQr & "@" & pRpt & "@" & dt1.ToString & "@" & dt2.ToString & "@" & ExtraStr & "@|PMS|" & pHead & "|PMS|" & cmbPrint1 & "|PMS|" & Str1 & "|PMS|" & pAddress & "|PMS|" & cmbSort1 & "|PMS|" & cmbSort2 & "|PMS|" & FldSrt1 & "|PMS|" & "PMS1" & "|PMS|" & opt1 & "|PMS||PMS||PMS|" & jkPrinterSetting.PrinterName
        cn.Close()
        ' The executable is started from the application folder with the whole argument string.
        ' WaitForExit blocks the calling thread until the preview window is closed.
        p = Process.Start(pExe, pstr)
        p.WaitForExit()
        p.Dispose()
    End Sub

End Module
