' Sets up GST tax data in the database for one rate at a time, using a CheckBox whose Text and Tag
' supply the names and the rate. Each function first looks for a marker row in parameter2 and
' returns 0 if it finds one. Otherwise it adds tax accounts to party with consecutive pcodes after
' the current maximum, and hands each new code to asMakeTaxStructure where it builds a structure.
' It then inserts TAXPLAN rows in pairs that point at those codes and writes the marker last
' before returning 1. All work for a call goes through one connection from pmsOpenConnection. The
' three GSTTAX_ functions differ in naming, printname and the TaxOnFree flag, while the exempt one
' writes fixed 0 percent plans.
Imports System.Data.OleDb
Imports System.Collections

Partial Public Class pmsFrmGSTParameter
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Sets up one GST rate from a checkbox: three accounts in party (state, central, integrated),
    ''' two TAXPLAN rows for each, then a parameter2 marker. Returns 0 with nothing written when the
    ''' marker already exists, and 1 after a full run.
    ''' </summary>
    Private Function asCreateTaxPlan(obj As CheckBox) As Integer
        Dim query As String
        query = ""
        Dim cn As New OleDbConnection
        ' The connection opened here is closed by the Finally block below, so both the early
        ' Return 0 and an insert that throws leave it closed.
        Call pmsOpenConnection(cn)
        Try
        Dim dt As New DataTable
        Dim ws As String
        ws = ""
        ' This is the marker key for the rate. asCreateTaxPlanFree and asCreateTaxPlan_G260617
        ' build the same key from obj.Text, so once any of the three has run for a checkbox, the
        ' others return 0 for it.
        ws = "GSTTAX_" & obj.Text
        ' The stored name is upper-cased before the comparison, so a match needs ws itself in
        ' upper case. Doubling single quotes keeps obj.Text inside the string literal.
        query = "Select * from parameter2 where ucase(fieldname1)='" & Replace(ws, "'", "''") & "'"
        ' pmsFillTable runs the select on the open connection and returns its rows; no rows means
        ' the rate has no marker yet.
        dt = pmsFillTable(query, cn)
        Dim w As String
        w = ""
        ' Only the first matching row is looked at, and its value is converted to String on
        ' assignment.
        If dt.Rows.Count > 0 Then w = dt.Rows(0).Item("fieldname1")
        ' A row whose fieldname1 is empty counts as not set up.
        If w <> "" Then
            ' Return 0 still passes through Finally, which calls Close again on the already closed
            ' connection.
            cn.Close()
            Return 0
        End If
        Dim tp As ArrayList = New ArrayList
        Dim tpi As ArrayList = New ArrayList
        Dim tpv As ArrayList = New ArrayList
        Dim sgstname As String
        Dim cgstname As String
        Dim igstname As String
        sgstname = ""
        cgstname = ""
        igstname = ""
        ' The state and central accounts each carry half the rate. Tag "18" gives "SGST9%" and
        ' "CGST9%", and Tag "5" gives "SGST2.5%". Val reads the leading number in Tag and gives 0
        ' when there is none.
        sgstname = "SGST" + (Val(obj.Tag) / 2).ToString + "%"
        cgstname = "CGST" + (Val(obj.Tag) / 2).ToString + "%"
        igstname = "IGST" + obj.Text

        ' New accounts take consecutive codes after the highest existing pcode. With a maximum of
        ' 120, state gets 121, central 122 and integrated 123.
        query = "select max(pcode) as tot from party"
        ' dt still holds the marker lookup; it is cleared and replaced so the max query fills a
        ' fresh table.
        dt.Clear()
        dt = New DataTable
        dt = pmsFillTable(query, cn)
        ' tpno is the current account code: it is raised by one before each party insert, and
        ' every TAXPLAN insert after it puts that code in its account column.
        Dim tpno As Long
        tpno = 0
        If dt.Rows.Count > 0 Then tpno = dt.Rows(0).Item(0)
        tpno = tpno + 1
        Dim cmd As New OleDbCommand
        ' pcnt is set once before the state pair and reused unchanged by the central pair, so
        ' those two steps must stay in this order; it changes only before the integrated pair.
        Dim pcnt As Double
        pcnt = 0
        ' tax is the TAXPLAN taxname and is reassigned before every insert, switching between the
        ' plain name and the P-prefixed one.
        Dim tax As String
        tax = ""
        tax = "GST" & obj.Text
        Dim printname As String
        printname = ""
        ' The print name shows the full rate, even on the half-rate state and central plans.
        printname = obj.Tag & "%"
        ' pcode is written into the SQL text, while pname and prefby go in as ? parameters. OleDb
        ' binds ? by the order parameters are added, not by their @ names, so the AddWithValue
        ' calls must follow the column order.
        query = "Insert into party(pcode, pname,accounttype,prefby) values(" & tpno.ToString & ",?,20,?)"
        cmd = New OleDbCommand(query, cn)
        cmd.Parameters.AddWithValue("@pname", sgstname)
        ' prefby gets the marker key, so every account made by one run carries the same value as
        ' the marker row written at the end.
        cmd.Parameters.AddWithValue("@prefby", ws)
        cmd.ExecuteNonQuery()
        cmd.Dispose()
        ' Each tax structure is built with the code of the account inserted just before it.
        Call asMakeTaxStructure("SGST", tpno, cn)
        ' For Tag "18" this is 9 and for Tag "5" it is 2.5; the value is placed in the VALUES list
        ' as a numeric literal.
        pcnt = Val(obj.Tag) / 2
        ' This row has applicablefor 1 and taxplanaccount 3. The "P"-prefixed row below differs
        ' only in those two fields (2 and 2) and its name, and shares the same account and
        ' percent.
        query = "INSERT INTO TAXPLAN ([taxname],[applicablefor],[account],[percent],[taxsur],[afterbefore],[orderby],[taxplanaccount],[reimbursable], [TaxOnRate],[TaxOnFree],[CalculateOn],[interstatetax],printname) VALUES(?,1," & tpno.ToString & "," & pcnt.ToString & ",1,1,1,3,0,1,0,2,0,?)"
        cmd = New OleDbCommand
        cmd = New OleDbCommand(query, cn)
        ' These two calls fill the ? marks in order: taxname first, printname last.
        cmd.Parameters.AddWithValue("@taxname", tax)
        cmd.Parameters.AddWithValue("@printname", printname)
        cmd.ExecuteNonQuery()
        cmd.Dispose()

        tax = "PGST" & obj.Text
        query = "INSERT INTO TAXPLAN ([taxname],[applicablefor],[account],[percent],[taxsur],[afterbefore],[orderby],[taxplanaccount],[reimbursable], [TaxOnRate],[TaxOnFree],[CalculateOn],[interstatetax],printname) VALUES(?,2," & tpno.ToString & "," & pcnt.ToString & ",1,1,1,2,0,1,0,2,0,?)"
        cmd = New OleDbCommand
        cmd = New OleDbCommand(query, cn)
        cmd.Parameters.AddWithValue("@taxname", tax)
        cmd.Parameters.AddWithValue("@printname", printname)
        cmd.ExecuteNonQuery()
        cmd.Dispose()


        ' The code is only incremented, never read again, so the three codes assume no other party
        ' rows are added between the max query and these inserts.
        tpno = tpno + 1
        query = "Insert into party(pcode, pname,accounttype,prefby) values(" & tpno.ToString & ",?,20,?)"
        cmd = New OleDbCommand
        cmd = New OleDbCommand(query, cn)
        cmd.Parameters.AddWithValue("@pname", cgstname)
        cmd.Parameters.AddWithValue("@prefby", ws)
        cmd.ExecuteNonQuery()
        cmd.Dispose()
        Call asMakeTaxStructure("CGST", tpno, cn)
        ' tax is set back to the plain name because the previous step left it P-prefixed.
        tax = "GST" & obj.Text
        ' This row uses the same taxname as the state row but has orderby 2 instead of 1. One plan
        ' name therefore holds both halves, state first and central second, and 9 plus 9 gives the
        ' full 18.
        query = "INSERT INTO TAXPLAN ([taxname],[applicablefor],[account],[percent],[taxsur],[afterbefore],[orderby],[taxplanaccount],[reimbursable], [TaxOnRate],[TaxOnFree],[CalculateOn],[interstatetax],printname) VALUES(?,1," & tpno.ToString & "," & pcnt.ToString & ",1,1,2,3,0,1,0,2,0,?)"
        cmd = New OleDbCommand
        cmd = New OleDbCommand(query, cn)
        cmd.Parameters.AddWithValue("@taxname", tax)
        cmd.Parameters.AddWithValue("@printname", printname)
        cmd.ExecuteNonQuery()
        cmd.Dispose()

        ' The P-prefixed central row joins the P-prefixed state row under one name in the same
        ' way, with orderby 2 after it.
        tax = "PGST" & obj.Text
        query = "INSERT INTO TAXPLAN ([taxname],[applicablefor],[account],[percent],[taxsur],[afterbefore],[orderby],[taxplanaccount],[reimbursable], [TaxOnRate],[TaxOnFree],[CalculateOn],[interstatetax],printname) VALUES(?,2," & tpno.ToString & "," & pcnt.ToString & ",1,1,2,2,0,1,0,2,0,?)"
        cmd = New OleDbCommand
        cmd = New OleDbCommand(query, cn)
        cmd.Parameters.AddWithValue("@taxname", tax)
        cmd.Parameters.AddWithValue("@printname", printname)
        cmd.ExecuteNonQuery()
        cmd.Dispose()

        tpno = tpno + 1
        query = "Insert into party(pcode, pname,accounttype,prefby) values(" & tpno.ToString & ",?,20,?)"
        cmd = New OleDbCommand
        cmd = New OleDbCommand(query, cn)
        cmd.Parameters.AddWithValue("@pname", igstname)
        cmd.Parameters.AddWithValue("@prefby", ws)
        cmd.ExecuteNonQuery()
        cmd.Dispose()
        Call asMakeTaxStructure("IGST", tpno, cn)
        ' The integrated account takes the whole rate in a single pair of rows, for example 18 for
        ' Tag "18". That is why orderby stays 1.
        pcnt = Val(obj.Tag)
        ' The integrated rows use their own IGST and PIGST names, so they form plans apart from
        ' the GST and PGST ones.
        tax = "IGST" & obj.Text
        query = "INSERT INTO TAXPLAN ([taxname],[applicablefor],[account],[percent],[taxsur],[afterbefore],[orderby],[taxplanaccount],[reimbursable], [TaxOnRate],[TaxOnFree],[CalculateOn],[interstatetax],printname) VALUES(?,1," & tpno.ToString & "," & pcnt.ToString & ",1,1,1,3,0,1,0,2,0,?)"
        cmd = New OleDbCommand
        cmd = New OleDbCommand(query, cn)
        cmd.Parameters.AddWithValue("@taxname", tax)
        cmd.Parameters.AddWithValue("@printname", printname)
        cmd.ExecuteNonQuery()
        cmd.Dispose()
        tax = "PIGST" & obj.Text
        query = "INSERT INTO TAXPLAN ([taxname],[applicablefor],[account],[percent],[taxsur],[afterbefore],[orderby],[taxplanaccount],[reimbursable], [TaxOnRate],[TaxOnFree],[CalculateOn],[interstatetax],printname) VALUES(?,2," & tpno.ToString & "," & pcnt.ToString & ",1,1,1,2,0,1,0,2,0,?)"
        cmd = New OleDbCommand
        cmd = New OleDbCommand(query, cn)
        cmd.Parameters.AddWithValue("@taxname", tax)
        cmd.Parameters.AddWithValue("@printname", printname)
        cmd.ExecuteNonQuery()
        cmd.Dispose()
        ' The marker is written last, so a run that stops partway leaves no marker and the rate is
        ' not yet counted as set up. FiledValue2 receives the current time as a date literal.
        query = "Insert into parameter2 (fieldname1,fieldvalue1,FiledValue2)values(?,1,#" & Now.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "#)"
        cmd = New OleDbCommand
        cmd = New OleDbCommand(query, cn)
        ' fieldname1 receives ws exactly as built, which is the value compared by the check at the
        ' top of each GSTTAX_ function.
        cmd.Parameters.AddWithValue("@fieldname1", ws)
        cmd.ExecuteNonQuery()
        cmd.Dispose()
        ' Return 1 also passes through Finally, which closes the connection.
        Return 1
        Finally
            cn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Free-goods variant of asCreateTaxPlan. Every TAXPLAN row has TaxOnFree -1 (True) instead of
    ''' 0, and names end in "%F". It shares the "GSTTAX_" marker key with asCreateTaxPlan, so only
    ''' one of the two runs for a given checkbox.
    ''' </summary>
    Private Function asCreateTaxPlanFree(obj As CheckBox) As Integer
        Dim query As String
        query = ""
        Dim cn As New OleDbConnection
        ' As in asCreateTaxPlan, the Finally block closes the connection on every exit from the
        ' Try.
        Call pmsOpenConnection(cn)
        Try
        Dim dt As New DataTable
        Dim ws As String
        ws = ""
        ' The key is built from Text, like in the other GSTTAX_ functions, even though the names
        ' below come from Tag. A marker left by asCreateTaxPlan_G260617 for the same Text also
        ' stops this run.
        ws = "GSTTAX_" & obj.Text
        query = "Select * from parameter2 where ucase(fieldname1)='" & Replace(ws, "'", "''") & "'"
        dt = pmsFillTable(query, cn)
        Dim w As String
        w = ""
        If dt.Rows.Count > 0 Then w = dt.Rows(0).Item("fieldname1")
        If w <> "" Then
            cn.Close()
            Return 0
        End If
        Dim tp As ArrayList = New ArrayList
        Dim tpi As ArrayList = New ArrayList
        Dim tpv As ArrayList = New ArrayList
        Dim sgstname As String
        Dim cgstname As String
        Dim igstname As String
        sgstname = ""
        cgstname = ""
        igstname = ""
        ' Tag "18" gives "SGST9%F" and "CGST9%F"; Tag "5" gives "SGST2.5%F" and "CGST2.5%F".
        sgstname = "SGST" + (Val(obj.Tag) / 2).ToString + "%F"
        cgstname = "CGST" + (Val(obj.Tag) / 2).ToString + "%F"
        ' Unlike the state and central names, this one is built from Tag: Tag "18" gives
        ' "IGST18%F".
        igstname = "IGST" & obj.Tag & "%F"

        query = "select max(pcode) as tot from party"
        dt.Clear()
        dt = New DataTable
        dt = pmsFillTable(query, cn)
        Dim tpno As Long
        tpno = 0
        If dt.Rows.Count > 0 Then tpno = dt.Rows(0).Item(0)
        tpno = tpno + 1
        Dim cmd As New OleDbCommand
        Dim pcnt As Double
        pcnt = 0
        Dim tax As String
        tax = ""
        ' Plan names here come from Tag, not Text: Tag "18" gives "GST18%F" and "PGST18%F".
        tax = "GST" & obj.Tag & "%F"
        Dim printname As String
        printname = ""
        ' printname has no F suffix, so a free-goods plan prints the same as the regular plan for
        ' that Tag, for example "18%".
        printname = obj.Tag & "%"
        query = "Insert into party(pcode, pname,accounttype,prefby) values(" & tpno.ToString & ",?,20,?)"
        cmd = New OleDbCommand(query, cn)
        cmd.Parameters.AddWithValue("@pname", sgstname)
        cmd.Parameters.AddWithValue("@prefby", ws)
        cmd.ExecuteNonQuery()
        cmd.Dispose()
        Call asMakeTaxStructure("SGST", tpno, cn)
        ' Tag "18" gives 9 here, and the central pair below reuses the same value.
        pcnt = Val(obj.Tag) / 2
        ' TaxOnFree -1 is the only column value that differs from the matching row in
        ' asCreateTaxPlan.
        query = "INSERT INTO TAXPLAN ([taxname],[applicablefor],[account],[percent],[taxsur],[afterbefore],[orderby],[taxplanaccount],[reimbursable], [TaxOnRate],[TaxOnFree],[CalculateOn],[interstatetax],printname) VALUES(?,1," & tpno.ToString & "," & pcnt.ToString & ",1,1,1,3,0,1,-1,2,0,?)"
        cmd = New OleDbCommand
        cmd = New OleDbCommand(query, cn)
        cmd.Parameters.AddWithValue("@taxname", tax)
        cmd.Parameters.AddWithValue("@printname", printname)
        cmd.ExecuteNonQuery()
        cmd.Dispose()

        ' This is the P-prefixed row for the state account, with the same account and percent, and
        ' TaxOnFree still -1.
        tax = "PGST" & obj.Tag & "%F"
        query = "INSERT INTO TAXPLAN ([taxname],[applicablefor],[account],[percent],[taxsur],[afterbefore],[orderby],[taxplanaccount],[reimbursable], [TaxOnRate],[TaxOnFree],[CalculateOn],[interstatetax],printname) VALUES(?,2," & tpno.ToString & "," & pcnt.ToString & ",1,1,1,2,0,1,-1,2,0,?)"
        cmd = New OleDbCommand
        cmd = New OleDbCommand(query, cn)
        cmd.Parameters.AddWithValue("@taxname", tax)
        cmd.Parameters.AddWithValue("@printname", printname)
        cmd.ExecuteNonQuery()
        cmd.Dispose()


        tpno = tpno + 1
        query = "Insert into party(pcode, pname,accounttype,prefby) values(" & tpno.ToString & ",?,20,?)"
        cmd = New OleDbCommand
        cmd = New OleDbCommand(query, cn)
        cmd.Parameters.AddWithValue("@pname", cgstname)
        cmd.Parameters.AddWithValue("@prefby", ws)
        cmd.ExecuteNonQuery()
        cmd.Dispose()
        Call asMakeTaxStructure("CGST", tpno, cn)
        ' This row has the same taxname as the state row, "GST18%F" for Tag "18", with orderby 2
        ' so the central half follows the state half in that plan.
        tax = "GST" & obj.Tag & "%F"
        query = "INSERT INTO TAXPLAN ([taxname],[applicablefor],[account],[percent],[taxsur],[afterbefore],[orderby],[taxplanaccount],[reimbursable], [TaxOnRate],[TaxOnFree],[CalculateOn],[interstatetax],printname) VALUES(?,1," & tpno.ToString & "," & pcnt.ToString & ",1,1,2,3,0,1,-1,2,0,?)"
        cmd = New OleDbCommand
        cmd = New OleDbCommand(query, cn)
        cmd.Parameters.AddWithValue("@taxname", tax)
        cmd.Parameters.AddWithValue("@printname", printname)
        cmd.ExecuteNonQuery()
        cmd.Dispose()

        ' The P-prefixed central row pairs with the P-prefixed state row under "PGST18%F" for Tag
        ' "18", ordered 2.
        tax = "PGST" & obj.Tag & "%F"
        query = "INSERT INTO TAXPLAN ([taxname],[applicablefor],[account],[percent],[taxsur],[afterbefore],[orderby],[taxplanaccount],[reimbursable], [TaxOnRate],[TaxOnFree],[CalculateOn],[interstatetax],printname) VALUES(?,2," & tpno.ToString & "," & pcnt.ToString & ",1,1,2,2,0,1,-1,2,0,?)"
        cmd = New OleDbCommand
        cmd = New OleDbCommand(query, cn)
        cmd.Parameters.AddWithValue("@taxname", tax)
        cmd.Parameters.AddWithValue("@printname", printname)
        cmd.ExecuteNonQuery()
        cmd.Dispose()

        tpno = tpno + 1
        query = "Insert into party(pcode, pname,accounttype,prefby) values(" & tpno.ToString & ",?,20,?)"
        cmd = New OleDbCommand
        cmd = New OleDbCommand(query, cn)
        cmd.Parameters.AddWithValue("@pname", igstname)
        cmd.Parameters.AddWithValue("@prefby", ws)
        cmd.ExecuteNonQuery()
        cmd.Dispose()
        Call asMakeTaxStructure("IGST", tpno, cn)
        ' The integrated pair takes the full rate, 18 for Tag "18", and again sets TaxOnFree to
        ' -1.
        pcnt = Val(obj.Tag)
        tax = "IGST" & obj.Tag & "%F"
        query = "INSERT INTO TAXPLAN ([taxname],[applicablefor],[account],[percent],[taxsur],[afterbefore],[orderby],[taxplanaccount],[reimbursable], [TaxOnRate],[TaxOnFree],[CalculateOn],[interstatetax],printname) VALUES(?,1," & tpno.ToString & "," & pcnt.ToString & ",1,1,1,3,0,1,-1,2,0,?)"
        cmd = New OleDbCommand
        cmd = New OleDbCommand(query, cn)
        cmd.Parameters.AddWithValue("@taxname", tax)
        cmd.Parameters.AddWithValue("@printname", printname)
        cmd.ExecuteNonQuery()
        cmd.Dispose()
        tax = "PIGST" & obj.Tag & "%F"
        query = "INSERT INTO TAXPLAN ([taxname],[applicablefor],[account],[percent],[taxsur],[afterbefore],[orderby],[taxplanaccount],[reimbursable], [TaxOnRate],[TaxOnFree],[CalculateOn],[interstatetax],printname) VALUES(?,2," & tpno.ToString & "," & pcnt.ToString & ",1,1,1,2,0,1,-1,2,0,?)"
        cmd = New OleDbCommand
        cmd = New OleDbCommand(query, cn)
        cmd.Parameters.AddWithValue("@taxname", tax)
        cmd.Parameters.AddWithValue("@printname", printname)
        cmd.ExecuteNonQuery()
        cmd.Dispose()
        ' The marker is the GSTTAX_ key built from Text, written after all account and plan rows
        ' as in asCreateTaxPlan.
        query = "Insert into parameter2 (fieldname1,fieldvalue1,FiledValue2)values(?,1,#" & Now.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "#)"
        cmd = New OleDbCommand
        cmd = New OleDbCommand(query, cn)
        cmd.Parameters.AddWithValue("@fieldname1", ws)
        cmd.ExecuteNonQuery()
        cmd.Dispose()
        Return 1
        Finally
            cn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Same steps and column values as asCreateTaxPlan, with two differences. Account names carry
    ''' obj.Text as given, and no printname column is written.
    ''' </summary>
    Private Function asCreateTaxPlan_G260617(obj As CheckBox) As Integer
        Dim query As String
        query = ""
        Dim cn As New OleDbConnection
        ' Unlike the first two functions, this one closes the connection with explicit Close calls
        ' just before each Return.
        Call pmsOpenConnection(cn)
        Dim dt As New DataTable
        Dim ws As String
        ws = ""
        ws = "GSTTAX_" & obj.Text
        query = "Select * from parameter2 where ucase(fieldname1)='" & Replace(ws, "'", "''") & "'"
        dt = pmsFillTable(query, cn)
        Dim w As String
        w = ""
        If dt.Rows.Count > 0 Then w = dt.Rows(0).Item("fieldname1")
        If w <> "" Then
            cn.Close()
            Return 0
        End If

        Dim tp As ArrayList = New ArrayList
        Dim tpi As ArrayList = New ArrayList
        Dim tpv As ArrayList = New ArrayList
        Dim sgstname As String
        Dim cgstname As String
        Dim igstname As String
        sgstname = ""
        cgstname = ""
        igstname = ""
        ' With Text "18%" the accounts are named "SGST18%", "CGST18%" and "IGST18%", so the state
        ' and central names show the full rate rather than half of it.
        sgstname = "SGST" + obj.Text
        cgstname = "CGST" + obj.Text
        igstname = "IGST" + obj.Text

        query = "select max(pcode) as tot from party"
        dt.Clear()
        dt = New DataTable
        dt = pmsFillTable(query, cn)
        Dim tpno As Long
        tpno = 0
        If dt.Rows.Count > 0 Then tpno = dt.Rows(0).Item(0)
        tpno = tpno + 1
        Dim cmd As New OleDbCommand
        Dim pcnt As Double
        pcnt = 0
        Dim tax As String
        tax = ""
        ' Plan names match asCreateTaxPlan: GST, PGST, IGST and PIGST followed by Text.
        tax = "GST" & obj.Text

        query = "Insert into party(pcode, pname,accounttype,prefby) values(" & tpno.ToString & ",?,20,?)"
        cmd = New OleDbCommand(query, cn)
        cmd.Parameters.AddWithValue("@pname", sgstname)
        cmd.Parameters.AddWithValue("@prefby", ws)
        cmd.ExecuteNonQuery()
        cmd.Dispose()
        Call asMakeTaxStructure("SGST", tpno, cn)
        ' The percent is half of Tag, even though the state and central account names show
        ' obj.Text unchanged.
        pcnt = Val(obj.Tag) / 2
        ' printname is not in the column list, so this insert sets no value for it; the other
        ' column values match the state row of asCreateTaxPlan.
        query = "INSERT INTO TAXPLAN ([taxname],[applicablefor],[account],[percent],[taxsur],[afterbefore],[orderby],[taxplanaccount],[reimbursable], [TaxOnRate],[TaxOnFree],[CalculateOn],[interstatetax]) VALUES(?,1," & tpno.ToString & "," & pcnt.ToString & ",1,1,1,3,0,1,0,2,0)"
        cmd = New OleDbCommand
        cmd = New OleDbCommand(query, cn)
        cmd.Parameters.AddWithValue("@taxname", tax)
        cmd.ExecuteNonQuery()
        cmd.Dispose()

        tax = "PGST" & obj.Text
        query = "INSERT INTO TAXPLAN ([taxname],[applicablefor],[account],[percent],[taxsur],[afterbefore],[orderby],[taxplanaccount],[reimbursable], [TaxOnRate],[TaxOnFree],[CalculateOn],[interstatetax]) VALUES(?,2," & tpno.ToString & "," & pcnt.ToString & ",1,1,1,2,0,1,0,2,0)"
        cmd = New OleDbCommand
        cmd = New OleDbCommand(query, cn)
        cmd.Parameters.AddWithValue("@taxname", tax)
        cmd.ExecuteNonQuery()
        cmd.Dispose()


        ' The central account takes the code one above the state account.
        tpno = tpno + 1
        query = "Insert into party(pcode, pname,accounttype,prefby) values(" & tpno.ToString & ",?,20,?)"
        cmd = New OleDbCommand
        cmd = New OleDbCommand(query, cn)
        cmd.Parameters.AddWithValue("@pname", cgstname)
        cmd.Parameters.AddWithValue("@prefby", ws)
        cmd.ExecuteNonQuery()
        cmd.Dispose()
        Call asMakeTaxStructure("CGST", tpno, cn)
        ' The central rows again share the state rows' taxname and pcnt and use orderby 2, so each
        ' plan name lists state first and central second.
        tax = "GST" & obj.Text
        query = "INSERT INTO TAXPLAN ([taxname],[applicablefor],[account],[percent],[taxsur],[afterbefore],[orderby],[taxplanaccount],[reimbursable], [TaxOnRate],[TaxOnFree],[CalculateOn],[interstatetax]) VALUES(?,1," & tpno.ToString & "," & pcnt.ToString & ",1,1,2,3,0,1,0,2,0)"
        cmd = New OleDbCommand
        cmd = New OleDbCommand(query, cn)
        cmd.Parameters.AddWithValue("@taxname", tax)
        cmd.ExecuteNonQuery()
        cmd.Dispose()

        tax = "PGST" & obj.Text
        query = "INSERT INTO TAXPLAN ([taxname],[applicablefor],[account],[percent],[taxsur],[afterbefore],[orderby],[taxplanaccount],[reimbursable], [TaxOnRate],[TaxOnFree],[CalculateOn],[interstatetax]) VALUES(?,2," & tpno.ToString & "," & pcnt.ToString & ",1,1,2,2,0,1,0,2,0)"
        cmd = New OleDbCommand
        cmd = New OleDbCommand(query, cn)
        cmd.Parameters.AddWithValue("@taxname", tax)
        cmd.ExecuteNonQuery()
        cmd.Dispose()

        tpno = tpno + 1
        query = "Insert into party(pcode, pname,accounttype,prefby) values(" & tpno.ToString & ",?,20,?)"
        cmd = New OleDbCommand
        cmd = New OleDbCommand(query, cn)
        cmd.Parameters.AddWithValue("@pname", igstname)
        cmd.Parameters.AddWithValue("@prefby", ws)
        cmd.ExecuteNonQuery()
        cmd.Dispose()
        Call asMakeTaxStructure("IGST", tpno, cn)
        ' The integrated pair takes the whole of Tag, for example 18 for Tag "18", in a single
        ' pair with orderby 1.
        pcnt = Val(obj.Tag)
        tax = "IGST" & obj.Text
        query = "INSERT INTO TAXPLAN ([taxname],[applicablefor],[account],[percent],[taxsur],[afterbefore],[orderby],[taxplanaccount],[reimbursable], [TaxOnRate],[TaxOnFree],[CalculateOn],[interstatetax]) VALUES(?,1," & tpno.ToString & "," & pcnt.ToString & ",1,1,1,3,0,1,0,2,0)"
        cmd = New OleDbCommand
        cmd = New OleDbCommand(query, cn)
        cmd.Parameters.AddWithValue("@taxname", tax)
        cmd.ExecuteNonQuery()
        cmd.Dispose()
        tax = "PIGST" & obj.Text
        query = "INSERT INTO TAXPLAN ([taxname],[applicablefor],[account],[percent],[taxsur],[afterbefore],[orderby],[taxplanaccount],[reimbursable], [TaxOnRate],[TaxOnFree],[CalculateOn],[interstatetax]) VALUES(?,2," & tpno.ToString & "," & pcnt.ToString & ",1,1,1,2,0,1,0,2,0)"
        cmd = New OleDbCommand
        cmd = New OleDbCommand(query, cn)
        cmd.Parameters.AddWithValue("@taxname", tax)
        cmd.ExecuteNonQuery()
        cmd.Dispose()
        ' As in the other two functions, the marker is written only after all account and plan
        ' rows.
        query = "Insert into parameter2 (fieldname1,fieldvalue1,FiledValue2)values(?,1,#" & Now.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "#)"
        cmd = New OleDbCommand
        cmd = New OleDbCommand(query, cn)
        cmd.Parameters.AddWithValue("@fieldname1", ws)
        cmd.ExecuteNonQuery()
        cmd.Dispose()
        cn.Close()
        Return 1
    End Function
    ''' <summary>
    ''' Exempt items variant. It uses the fixed marker GSTEXEMPTED instead of anything from obj, so
    ''' it sets up once per database. It creates a state and an integrated account, no central one,
    ''' and four plans at 0 percent.
    ''' </summary>
    Private Function asCreateTaxPlanExempted(obj As CheckBox) As Integer
        Dim query As String
        query = ""
        Dim cn As New OleDbConnection
        ' As in asCreateTaxPlan_G260617, the connection is closed by explicit Close calls before
        ' each Return.
        Call pmsOpenConnection(cn)
        Dim dt As New DataTable
        Dim ws As String
        ws = ""
        ' obj is never read in this function; every name, plan and the key are fixed strings.
        ws = "GSTEXEMPTED"
        ' ws is fixed, has no quotes and no lower-case letters, so it goes straight into the SQL
        ' text and can match ucase(fieldname1).
        query = "Select * from parameter2 where ucase(fieldname1)='" & ws & "'"
        dt = pmsFillTable(query, cn)
        Dim w As String
        w = ""
        If dt.Rows.Count > 0 Then w = dt.Rows(0).Item("fieldname1")
        If w <> "" Then
            cn.Close()
            Return 0
        End If
        Dim tp As ArrayList = New ArrayList
        Dim tpi As ArrayList = New ArrayList
        Dim tpv As ArrayList = New ArrayList
        Dim sgstname As String
        Dim cgstname As String
        Dim igstname As String
        sgstname = ""
        cgstname = ""
        igstname = ""
        ' The names are fixed; cgstname is left empty and never used.
        sgstname = "SEXMPT0%"
        igstname = "IEXMPT0%"

        query = "select max(pcode) as tot from party"
        dt.Clear()
        dt = New DataTable
        dt = pmsFillTable(query, cn)
        Dim tpno As Long
        tpno = 0
        If dt.Rows.Count > 0 Then tpno = dt.Rows(0).Item(0)
        tpno = tpno + 1
        Dim cmd As New OleDbCommand
        Dim pcnt As Double
        pcnt = 0
        Dim tax As String
        tax = ""
        ' The plan names are also fixed: SEXEMPT and PEXEMPT for the state account, IEXEMPT and
        ' PIEXEMPT for the integrated one.
        tax = "SEXEMPT"
        ' The name and key are fixed strings with no quotes, so they are written into the SQL text
        ' as literals instead of parameters.
        query = "Insert into party(pcode, pname,accounttype,prefby) values(" & tpno.ToString & ",'" & sgstname & "',20,'" & ws & "')"
        cmd = New OleDbCommand(query, cn)
        cmd.ExecuteNonQuery()
        cmd.Dispose()
        ' pcnt was set to 0 above and nothing changes it, so this condition is false and no tax
        ' structure is made for the state account.
        If pcnt > 0 Then Call asMakeTaxStructure("SGST", tpno, cn)
        pcnt = 0
        ' The percent column gets 0, and every other column value matches the state row of
        ' asCreateTaxPlan.
        query = "INSERT INTO TAXPLAN ([taxname],[applicablefor],[account],[percent],[taxsur],[afterbefore],[orderby],[taxplanaccount],[reimbursable], [TaxOnRate],[TaxOnFree],[CalculateOn],[interstatetax]) VALUES('" & tax & "',1," & tpno.ToString & "," & pcnt.ToString & ",1,1,1,3,0,1,0,2,0)"
        cmd = New OleDbCommand
        cmd = New OleDbCommand(query, cn)
        cmd.ExecuteNonQuery()
        cmd.Dispose()

        tax = "PEXEMPT"
        ' applicablefor 2 and taxplanaccount 2, as in the P-prefixed rows of the other functions,
        ' on the same account at 0 percent.
        query = "INSERT INTO TAXPLAN ([taxname],[applicablefor],[account],[percent],[taxsur],[afterbefore],[orderby],[taxplanaccount],[reimbursable], [TaxOnRate],[TaxOnFree],[CalculateOn],[interstatetax]) VALUES('" & tax & "',2," & tpno.ToString & "," & pcnt.ToString & ",1,1,1,2,0,1,0,2,0)"
        cmd = New OleDbCommand
        cmd = New OleDbCommand(query, cn)
        cmd.ExecuteNonQuery()
        cmd.Dispose()


        ' The integrated exempt account takes the code right after the state one, for example 121
        ' and then 122.
        tpno = tpno + 1

        query = "Insert into party(pcode, pname,accounttype,prefby) values(" & tpno.ToString & ",'" & igstname & "',20,'" & ws & "')"
        cmd = New OleDbCommand
        cmd = New OleDbCommand(query, cn)
        cmd.ExecuteNonQuery()
        cmd.Dispose()
        ' pcnt is still 0, so the integrated exempt account gets no tax structure either.
        If pcnt > 0 Then Call asMakeTaxStructure("IGST", tpno, cn)
        tax = "IEXEMPT"
        ' The integrated pair also uses orderby 1 and 0 percent and points at the second code.
        query = "INSERT INTO TAXPLAN ([taxname],[applicablefor],[account],[percent],[taxsur],[afterbefore],[orderby],[taxplanaccount],[reimbursable], [TaxOnRate],[TaxOnFree],[CalculateOn],[interstatetax]) VALUES('" & tax & "',1," & tpno.ToString & "," & pcnt.ToString & ",1,1,1,3,0,1,0,2,0)"
        cmd = New OleDbCommand
        cmd = New OleDbCommand(query, cn)
        cmd.ExecuteNonQuery()
        cmd.Dispose()

        tax = "PIEXEMPT"
        query = "INSERT INTO TAXPLAN ([taxname],[applicablefor],[account],[percent],[taxsur],[afterbefore],[orderby],[taxplanaccount],[reimbursable], [TaxOnRate],[TaxOnFree],[CalculateOn],[interstatetax]) VALUES('" & tax & "',2," & tpno.ToString & "," & pcnt.ToString & ",1,1,1,2,0,1,0,2,0)"
        cmd = New OleDbCommand
        cmd = New OleDbCommand(query, cn)
        cmd.ExecuteNonQuery()
        cmd.Dispose()

        ' The marker is the fixed GSTEXEMPTED key, so after one full run every later call returns
        ' 0 at the check above, whatever checkbox is passed.
        query = "Insert into parameter2 (fieldname1,fieldvalue1,FiledValue2)values('" & ws & "',1,#" & Now.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "#)"
        cmd = New OleDbCommand
        cmd = New OleDbCommand(query, cn)
        cmd.ExecuteNonQuery()
        cmd.Dispose()
        cn.Close()
        Return 1
    End Function


End Class
