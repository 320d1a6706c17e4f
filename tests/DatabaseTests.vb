Imports System.Data.OleDb

Public Class DatabaseTests

    ''' <summary>A fresh database from the schema file, set as the program's database.</summary>
    Private Shared Function NewDatabase() As OleDbConnection
        Dim dbPath As String = Path.Combine(Path.GetTempPath(), "dbtest_" & Guid.NewGuid().ToString("N") & ".db")
        mdlCommon.pmsCreateDatabase(dbPath)
        mdlCommon.pmsConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & dbPath
        Dim cn As New OleDbConnection
        mdlCommon.pmsOpenConnection(cn)
        Return cn
    End Function

    Private Shared Function Fill(sql As String, cn As OleDbConnection) As DataTable
        Return mdlCommon.pmsFillTable(sql, cn)
    End Function

    <Fact>
    Public Sub TaxStructureList_ShowsEachStructureAccountWithItsPartyAndRate()
        Using cn As OleDbConnection = NewDatabase()
            mdlCommon.pmsRunQuery("insert into party(pcode,pname,accounttype) values (101,'Out. CGST 9',20)", cn)
            mdlCommon.pmsRunQuery("insert into party(pcode,pname,accounttype) values (102,'Out. SGST 9',20)", cn)
            mdlCommon.pmsRunQuery("insert into taxplanstructure(StructureName,AccountNo,GSTTYPE) values ('GST 18',102,0)", cn)
            mdlCommon.pmsRunQuery("insert into taxplanstructure(StructureName,AccountNo,GSTTYPE) values ('GST 18',101,2)", cn)
            mdlCommon.pmsRunQuery("insert into taxplan(taxname,account,[percent]) values ('GST 18',101,9)", cn)
            Using frm As New frmGSTNew
                mdlGSTR.GSTR_TaxStructureListReport(frm)
                Dim cells = Enumerable.Range(0, 2).Select(Function(r) String.Join(";", Enumerable.Range(0, 3).Select(Function(c) frm.dg.Rows(r).Cells(c).Value))).ToList()
                Assert.Equal({"101;Out. CGST 9;9", "102;Out. SGST 9;"}, cells)
                Assert.Equal(" TAX STRUCTURE LIST ", frm.lblGSTR.Text)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub DateLiterals_AreReadMonthFirstThenDayFirst_AndComeBackAsDates()
        Using cn As OleDbConnection = NewDatabase()
            ' MM/dd/yyyy, dd/MM/yyyy (13 is no month), yyyy/MM/dd, MM-dd-yyyy, dd/MM/yy, with a time
            For Each lit In {"04/01/2024", "13/04/2024", "2024/04/20", "04-21-2024", "22/04/24", "23/04/2024 10:30:00 AM"}
                mdlCommon.pmsRunQuery("insert into sale(invno,invdate) values ('" & lit & "',#" & lit & "#)", cn)
            Next
            Dim dt = Fill("select invno,invdate from sale where invdate between #04/01/2024# and #" & Format(New Date(2024, 4, 30), "MM/dd/yyyy") & "# order by invdate", cn)
            Assert.Equal(GetType(Date), dt.Columns("invdate").DataType)
            Assert.Equal({New Date(2024, 4, 1), New Date(2024, 4, 13), New Date(2024, 4, 20), New Date(2024, 4, 21), New Date(2024, 4, 22), New Date(2024, 4, 23, 10, 30, 0)},
                         dt.Rows.Cast(Of DataRow).Select(Function(r) CDate(r("invdate"))))
            Assert.Equal("13/04/24", Fill("select format(invdate,'dd/MM/yy') from sale where invdate=#04/13/2024#", cn).Rows(0)(0))
            Assert.Equal(2024, CInt(Fill("select year(min(invdate)) from sale", cn).Rows(0)(0)))
        End Using
    End Sub

    <Fact>
    Public Sub Concatenation_TreatsNullAsEmpty_AndIsNullTestsOneValue()
        Using cn As OleDbConnection = NewDatabase()
            mdlCommon.pmsRunQuery("insert into party(pcode,pname,bstno) values (1,'A',null)", cn)
            mdlCommon.pmsRunQuery("insert into party(pcode,pname,bstno) values (2,'b','27AAA')", cn)
            Dim dt = Fill("select 'P-' & pname & bstno as x from party where isnull(bstno)=false", cn)
            Assert.Equal("P-b27AAA", Assert.Single(dt.Rows.Cast(Of DataRow))("x"))
            ' text compares without regard to case, as in Jet
            Assert.Equal("P-A", Fill("select 'P-' & pname & bstno as x from party where isnull(bstno) and pname='a'", cn).Rows(0)("x"))
        End Using
    End Sub

    <Fact>
    Public Sub YesNo_ComesBackBoolean_AndTrueFalseMatchJetValues()
        Using cn As OleDbConnection = NewDatabase()
            mdlCommon.pmsRunQuery("insert into party(pcode,pname,Supplier) values (1,'S',true)", cn)
            mdlCommon.pmsRunQuery("insert into party(pcode,pname,Supplier) values (2,'C',false)", cn)
            Assert.Equal("S", Fill("select pname from party where Supplier = True", cn).Rows(0)(0))
            Assert.Equal("C", Fill("select pname from party where Supplier <> true", cn).Rows(0)(0))
            Dim dt = Fill("select Supplier from party order by pcode", cn)
            Assert.Equal({True, False}, dt.Rows.Cast(Of DataRow).Select(Function(r) CBool(r(0))))
            Assert.Equal(GetType(Boolean), dt.Columns(0).DataType)
        End Using
    End Sub

    <Fact>
    Public Sub FirstLastTopAndUnion_FollowJet()
        Using cn As OleDbConnection = NewDatabase()
            For Each r In {"'A','1',10", "'A','2',20", "'B','3',5"}
                mdlCommon.pmsRunQuery("insert into sale(seriesname,invno,gross) values (" & r & ")", cn)
            Next
            Dim dt = Fill("select seriesname,first(invno) as f,last(invno) as l,sum(gross) as g from sale group by seriesname order by seriesname", cn)
            Assert.Equal({"A12 30", "B33 5"}, dt.Rows.Cast(Of DataRow).Select(Function(r) r("seriesname") & r("f") & r("l") & " " & r("g")))
            Assert.Equal("2", Fill("select top 1 invno from sale order by gross desc", cn).Rows(0)(0))
            ' TOP and ORDER BY inside a UNION branch
            dt = Fill("select top 1 invno from sale order by invno union all select invno from sale where seriesname='B' order by invno", cn)
            Assert.Equal({"1", "3"}, dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))))
            Assert.Equal({"0.00", "x"}, Fill("select ('0.00' AS a) AS a, iif(gross>100,'y','x') as b from sale where invno='3'", cn).Rows(0).ItemArray)
        End Using
    End Sub

    <Fact>
    Public Sub Parameters_BindByPosition_AndErrorsRaise()
        Using cn As OleDbConnection = NewDatabase()
            Dim cmd As New OleDbCommand("insert into temp1(dstring,dinteger) values (?,?)", cn)
            cmd.Parameters.AddWithValue("@b", "x")
            cmd.Parameters.AddWithValue("@a", 7)
            Assert.Equal(1, cmd.ExecuteNonQuery())
            Dim dt = Fill("select dstring,dinteger from temp1", cn)
            Assert.Equal({"x", "7"}, dt.Rows(0).ItemArray.Select(Function(v) v.ToString()))
            Assert.Throws(Of OleDbException)(Function() Fill("select nosuchcolumn from temp1", cn))
            Assert.True(mdlCommon.MR_PMSCheckTable("TEMP1", cn.ConnectionString, True))
            Assert.False(mdlCommon.MR_PMSCheckTable("NoSuchTable", cn.ConnectionString, True))
        End Using
    End Sub

End Class
