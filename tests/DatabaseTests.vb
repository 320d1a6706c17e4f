Public Class DatabaseTests
    ' The program's OleDb stand-in types share their names with System.Data's, so this file names
    ' none of them: statements go through pmsFillTable with the connection string.

    ''' <summary>A fresh database from the schema file, set as the program's database.</summary>
    Private Shared Sub NewDatabase()
        ' The "N" format gives the GUID's 32 hex digits with no hyphens, so each call names a new
        ' file and no test sees another's rows.
        Dim dbPath As String = Path.Combine(Path.GetTempPath(), "dbtest_" & Guid.NewGuid().ToString("N") & ".db")
        mdlCommon.pmsCreateDatabase(dbPath)
        mdlCommon.pmsConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & dbPath
    End Sub

    ''' <summary>
    ''' Inserts go through this too; only the tables returned by selects are checked.
    ''' </summary>
    Private Shared Function Fill(sql As String) As DataTable
        Return mdlCommon.pmsFillTable(sql, mdlCommon.pmsConnectionString)
    End Function

    ''' <summary>An OleDbCommand of the program on an open connection (late bound).</summary>
    Private Shared Function NewCommand(sql As String) As Object
        Dim asm = GetType(mdlCommon).Assembly
        Dim cn As Object = Activator.CreateInstance(asm.GetType("System.Data.OleDb.OleDbConnection"), mdlCommon.pmsConnectionString)
        ' cn is typed Object, so Open, and later Parameters and ExecuteNonQuery on the command,
        ' are bound at run time.
        cn.Open()
        Return Activator.CreateInstance(asm.GetType("System.Data.OleDb.OleDbCommand"), sql, cn)
    End Function

    <Fact>
    Public Sub TaxStructureList_ShowsEachStructureAccountWithItsPartyAndRate()
        NewDatabase()
        Fill("insert into party(pcode,pname,accounttype) values (101,'Out. CGST 9',20)")
        Fill("insert into party(pcode,pname,accounttype) values (102,'Out. SGST 9',20)")
        Fill("insert into taxplanstructure(StructureName,AccountNo,GSTTYPE) values ('GST 18',102,0)")
        Fill("insert into taxplanstructure(StructureName,AccountNo,GSTTYPE) values ('GST 18',101,2)")
        Fill("insert into taxplan(taxname,account,[percent]) values ('GST 18',101,9)")
        Using frm As New frmGSTNew
            mdlGSTR.GSTR_TaxStructureListReport(frm)
            ' Builds "account;name;rate" from the first three cells of the first two grid rows.
            Dim cells = Enumerable.Range(0, 2).Select(Function(r) String.Join(";", Enumerable.Range(0, 3).Select(Function(c) frm.dg.Rows(r).Cells(c).Value))).ToList()
            ' Account 102 has no taxplan row, so its rate is empty; 101 is listed first even
            ' though its structure row was inserted second.
            Assert.Equal({"101;Out. CGST 9;9", "102;Out. SGST 9;"}, cells)
            Assert.Equal(" TAX STRUCTURE LIST ", frm.lblGSTR.Text)
        End Using
    End Sub

    <Fact>
    Public Sub DateLiterals_AreReadMonthFirstThenDayFirst_AndComeBackAsDates()
        NewDatabase()
        ' MM/dd/yyyy, dd/MM/yyyy (13 is no month), yyyy/MM/dd, MM-dd-yyyy, dd/MM/yy, with a time
        For Each lit In {"04/01/2024", "13/04/2024", "2024/04/20", "04-21-2024", "22/04/24", "23/04/2024 10:30:00 AM"}
            ' Each literal is kept as text in invno and as a date in invdate.
            Fill("insert into sale(invno,invdate) values ('" & lit & "',#" & lit & "#)")
        Next
        Dim dt = Fill("select invno,invdate from sale where invdate between #04/01/2024# and #" & Format(New Date(2024, 4, 30), "MM/dd/yyyy") & "# order by invdate")
        Assert.Equal(GetType(Date), dt.Columns("invdate").DataType)
        ' "04/01/2024" is read month-first as 1 April, "13/04/2024" as 13 April because 13 is no
        ' month, and "22/04/24" as 22 April 2024.
        Assert.Equal({New Date(2024, 4, 1), New Date(2024, 4, 13), New Date(2024, 4, 20), New Date(2024, 4, 21), New Date(2024, 4, 22), New Date(2024, 4, 23, 10, 30, 0)},
                     dt.Rows.Cast(Of DataRow).Select(Function(r) CDate(r("invdate"))))
        ' The 'dd/MM/yy' pattern is expected to give dashes: 13 April 2024 comes back as
        ' "13-04-24".
        Assert.Equal("13-04-24", Fill("select format(invdate,'dd/MM/yy') from sale where invdate=#04/13/2024#").Rows(0)(0))
        ' text that holds a date formats as that date (e-invoice FORM B formats its formatted date again)
        Assert.Equal("13-04-2024", Fill("select format(format(invdate,'dd/MM/yyyy'),'dd/MM/yyyy') from sale where invdate=#04/13/2024#").Rows(0)(0))
        Assert.Equal(2024, CInt(Fill("select year(min(invdate)) from sale").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub Concatenation_TreatsNullAsEmpty_AndIsNullTestsOneValue()
        NewDatabase()
        ' The first party has a null bstno, so the second query's "P-" & "A" & null gives "P-A".
        Fill("insert into party(pcode,pname,bstno) values (1,'A',null)")
        Fill("insert into party(pcode,pname,bstno) values (2,'b','27AAA')")
        ' Only party 2 has a bstno, so exactly one row comes back.
        Dim dt = Fill("select 'P-' & pname & bstno as x from party where isnull(bstno)=false")
        Assert.Equal("P-b27AAA", Assert.Single(dt.Rows.Cast(Of DataRow))("x"))
        ' text compares without regard to case, as in Jet
        Assert.Equal("P-A", Fill("select 'P-' & pname & bstno as x from party where isnull(bstno) and pname='a'").Rows(0)("x"))
    End Sub

    <Fact>
    Public Sub YesNo_ComesBackBoolean_AndTrueFalseMatchJetValues()
        NewDatabase()
        Fill("insert into party(pcode,pname,Supplier) values (1,'S',true)")
        Fill("insert into party(pcode,pname,Supplier) values (2,'C',false)")
        Assert.Equal("S", Fill("select pname from party where Supplier = True").Rows(0)(0))
        ' "<> true" matches only the party stored as false.
        Assert.Equal("C", Fill("select pname from party where Supplier <> true").Rows(0)(0))
        Dim dt = Fill("select Supplier from party order by pcode")
        Assert.Equal({True, False}, dt.Rows.Cast(Of DataRow).Select(Function(r) CBool(r(0))))
        Assert.Equal(GetType(Boolean), dt.Columns(0).DataType)
    End Sub

    <Fact>
    Public Sub FirstLastTopUnionAndAliases_FollowJet()
        NewDatabase()
        ' The rows are A/1/10, A/2/20 and B/3/5, as series, invoice number and gross.
        For Each r In {"'A','1',10", "'A','2',20", "'B','3',5"}
            Fill("insert into sale(seriesname,invno,gross) values (" & r & ")")
        Next
        Dim dt = Fill("select seriesname,first(invno) as f,last(invno) as l,sum(gross) as g from sale group by seriesname order by seriesname")
        ' Series A gives first 1, last 2 and sum 30, so "A12 30"; B has one row, so "B33 5".
        Assert.Equal({"A12 30", "B33 5"}, dt.Rows.Cast(Of DataRow).Select(Function(r) String.Concat(r("seriesname"), r("f"), r("l"), " ", r("g"))))
        ' Invoice 2 has the largest gross, 20.
        Assert.Equal("2", Fill("select top 1 invno from sale order by gross desc").Rows(0)(0))
        ' TOP and ORDER BY inside a UNION branch
        dt = Fill("select top 1 invno from sale order by invno union all select invno from sale where seriesname='B' order by invno")
        ' The first branch's TOP 1 by invno keeps "1", and the second branch adds series B's "3".
        Assert.Equal({"1", "3"}, dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))))
        ' The parenthesised alias yields the text "0.00", and gross 5 is not over 100, so iif
        ' gives 'x'.
        Assert.Equal({"0.00", "x"}, Fill("select ('0.00' AS a) AS a, iif(gross>100,'y','x') as b from sale where invno='3'").Rows(0).ItemArray.Select(Function(v) CStr(v)))
        ' an alias used again in the same select list (GSTR-3B 4-B2 does so)
        Assert.Equal(2.5, Fill("select gross/2 as half, iif(len(half)>0,half,0) as h from sale where invno='3'").Rows(0)("h"))
        ' ... or one named further on (GSTR-3B debit note tax does so)
        Assert.Equal(2.5, Fill("select gross/two as half, iif(len(half)>0,half,0) as h, 2 as two from sale where invno='3'").Rows(0)("h"))
        ' ORDER BY after UNION names the first branch's columns (the electronic cash ledger does so)
        dt = Fill("select sale.invno, gross from sale where seriesname='A' union all select sale.invno, gross from sale where seriesname='B' order by invno desc")
        ' The outer ORDER BY sorts all three rows of both branches by invno, giving 3, 2, 1.
        Assert.Equal({"3", "2", "1"}, dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))))
    End Sub

    <Fact>
    Public Sub DerivedTableColumn_NamedWithTheInnerTablesQualifier_IsTheSubquerysColumn()
        ' as in the GSTR-1 HSN summary: product.producttype over (select ... product.producttype ...) as mrsql3
        NewDatabase()
        For Each r In {"'A',10", "'A',20", "'B',5"}
            Fill("insert into sale(seriesname,gross) values (" & r & ")")
        Next
        Dim dt = Fill("select sale.seriesname, sum(g) as t from (select sale.seriesname, sale.gross as g from sale) as m group by sale.seriesname order by sale.seriesname")
        ' The outer sale.seriesname groups the subquery's rows: A sums 10+20=30, B 5.
        Assert.Equal({"A 30", "B 5"}, dt.Rows.Cast(Of DataRow).Select(Function(r) r(0) & " " & r(1)))
    End Sub

    <Fact>
    Public Sub Parameters_BindByPosition_AndErrorsRaise()
        NewDatabase()
        Dim cmd As Object = NewCommand("insert into temp1(dstring,dinteger) values (?,?)")
        ' The names run @b then @a, yet values bind by position: "x" goes to dstring and 7 to
        ' dinteger.
        cmd.Parameters.AddWithValue("@b", "x")
        cmd.Parameters.AddWithValue("@a", 7)
        Assert.Equal(1, cmd.ExecuteNonQuery())
        Dim dt = Fill("select dstring,dinteger from temp1")
        ' Comparing ToString results checks the values without checking the stored integer type.
        Assert.Equal({"x", "7"}, dt.Rows(0).ItemArray.Select(Function(v) v.ToString()))
        Dim ex = Assert.ThrowsAny(Of Exception)(Function() Fill("select nosuchcolumn from temp1"))
        ' Only the simple name is compared, since the exception is the program's OleDbException
        ' type, not System.Data's.
        Assert.Equal("OleDbException", ex.GetType().Name)
        ' The table was created as temp1, so "TEMP1" shows that names match without regard to
        ' case.
        Assert.True(mdlCommon.MR_PMSCheckTable("TEMP1", mdlCommon.pmsConnectionString, True))
        Assert.False(mdlCommon.MR_PMSCheckTable("NoSuchTable", mdlCommon.pmsConnectionString, True))
    End Sub

End Class
