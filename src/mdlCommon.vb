Imports System.Data.OleDb
Imports System.IO

''' <summary>
''' Connection helpers every job calls: the connection string of the accounting database, opening
''' and closing connections, filling a DataTable from SQL, running a statement, and the checks for
''' a table's existence. The database file is an SQLite file read through the Jet stand-in
''' (stubs/Jet); the connection string keeps the Jet form so DataSource can be swapped for the
''' previous year's file.
''' </summary>
Partial Module mdlCommon

    ' pmsFrmMDI's Load sets it: "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=<file>".
    Public pmsConnectionString As String = ""

    ' The dorlelio modules read the same database.
    Public ReadOnly Property dorlelioConnectionString As String
        Get
            Return pmsConnectionString
        End Get
    End Property

    Public Sub pmsOpenConnection(ByVal con As OleDbConnection)
        If con.State = ConnectionState.Open Then Exit Sub
        con.ConnectionString = pmsConnectionString
        con.Open()
    End Sub

    Public Sub dorlelioOpenConnection(ByVal con As OleDbConnection)
        If con.State = ConnectionState.Open Then Exit Sub
        con.ConnectionString = dorlelioConnectionString
        con.Open()
    End Sub

    Public Sub pmsCloseConnection(ByVal con As OleDbConnection)
        If con.State = ConnectionState.Open Then con.Close()
    End Sub

    Public Sub dorlelioCloseConnection(ByVal con As OleDbConnection)
        If con.State = ConnectionState.Open Then con.Close()
    End Sub

    ''' <summary>
    ''' Returns the rows of the SQL. con is an OleDbConnection or a connection string. Statements
    ''' that return no rows (delete/insert) run too and give an empty table. Errors reach the caller.
    ''' </summary>
    Public Function pmsFillTable(ByVal sql As String, ByVal con As Object) As DataTable
        Dim dt As New DataTable
        Dim cn As OleDbConnection
        If TypeOf con Is String Then
            cn = New OleDbConnection(CStr(con))
        Else
            cn = con
        End If
        Using da As New OleDbDataAdapter(sql, cn)
            da.Fill(dt)
        End Using
        Return dt
    End Function

    Public Function dorlelioFillTable(ByVal sql As String, ByVal con As Object) As DataTable
        Return pmsFillTable(sql, con)
    End Function

    ''' <summary>Runs a statement on the connection and returns the number of rows it changed.</summary>
    Public Function pmsRunQuery(ByVal sql As String, ByVal con As OleDbConnection) As Integer
        If con.State <> ConnectionState.Open Then pmsOpenConnection(con)
        Using cmd As New OleDbCommand(sql, con)
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    ''' <summary>True when the database reached through connStr has the table (any letter case).</summary>
    Public Function MR_PMSCheckTable(ByVal tableName As String, ByVal connStr As String, ByVal blnFlag As Boolean) As Boolean
        Return TableExists_GetSchema(tableName, connStr)
    End Function

    Public Function MR_DORLELIOCheckTable(ByVal tableName As String, ByVal connStr As String, ByVal blnFlag As Boolean) As Boolean
        Return TableExists_GetSchema(tableName, connStr)
    End Function

    Public Function asCheckTableExistance(ByVal tableName As String) As Boolean
        Return TableExists_GetSchema(tableName, pmsConnectionString)
    End Function

    Public Function TableExists_GetSchema(ByVal tableName As String, ByVal connStr As String) As Boolean
        Using cn As New OleDbConnection(connStr)
            cn.Open()
            Return cn.GetSchema("Tables", New String() {Nothing, Nothing, tableName, "TABLE"}).Rows.Count > 0
        End Using
    End Function

    ''' <summary>The project this database belongs to; this program is the PMS build.</summary>
    Public Function MR_PMSPROJECTTYPE(ByVal con As OleDbConnection) As String
        Return "PMS"
    End Function

    ''' <summary>
    ''' Creates the database file at path from Database\schema.sql next to the program, when the
    ''' file does not exist yet.
    ''' </summary>
    Public Sub pmsCreateDatabase(ByVal path As String)
        If File.Exists(path) Then Exit Sub
        Dim schemaFile = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Database", "schema.sql")
        Dim script = File.ReadAllText(schemaFile)
        Dim dir = IO.Path.GetDirectoryName(IO.Path.GetFullPath(path))
        If Not Directory.Exists(dir) Then Directory.CreateDirectory(dir)
        File.WriteAllBytes(path, New Byte() {})
        Using cn As New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & path)
            cn.Open()
            For Each stmt In script.Split(";"c)
                Dim lines = stmt.Split({vbLf}, StringSplitOptions.None).Select(Function(l) If(l.Contains("--"), l.Substring(0, l.IndexOf("--")), l))
                Dim sql = String.Join(vbLf, lines).Trim()
                If sql <> "" Then
                    Using cmd As New OleDbCommand(sql, cn)
                        cmd.ExecuteNonQuery()
                    End Using
                End If
            Next
        End Using
    End Sub

End Module
