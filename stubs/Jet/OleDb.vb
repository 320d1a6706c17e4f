' Stand-in for System.Data.OleDb with the Microsoft Jet 4.0 provider (Mono's OleDb is not
' implemented): the members the program calls, over the SQLite engine in JetSql.vb. Connection
' strings keep the Jet form "Provider=...;Data Source=<file>"; Excel connection strings read the
' workbook through the Excel stand-in.
Imports System.Data.Common

Namespace Global.System.Data.OleDb

    ''' <summary>Jet's error, raised for every failing statement.</summary>
    Public Class OleDbException
        Inherits DbException
        Public Sub New(message As String, Optional inner As Exception = Nothing)
            MyBase.New(message, inner)
        End Sub
    End Class

    Public Class OleDbConnection
        Implements IDisposable

        Public Property ConnectionString As String = ""
        Private _state As ConnectionState = ConnectionState.Closed

        Public Sub New()
        End Sub

        Public Sub New(connectionString As String)
            Me.ConnectionString = connectionString
        End Sub

        Public ReadOnly Property State As ConnectionState
            Get
                Return _state
            End Get
        End Property

        ''' <summary>The Data Source of the connection string, as written there.</summary>
        Public ReadOnly Property DataSource As String
            Get
                Return JetEngine.ConnectionPart(ConnectionString, "Data Source")
            End Get
        End Property

        Public Sub Open()
            If _state = ConnectionState.Open Then Throw New InvalidOperationException("The connection is already open.")
            If JetEngine.IsExcel(ConnectionString) Then
                If Not IO.File.Exists(DataSource) Then Throw New OleDbException("Could not find file '" & DataSource & "'.")
            Else
                JetEngine.Open(ConnectionString)
            End If
            _state = ConnectionState.Open
        End Sub

        Public Sub Close()
            _state = ConnectionState.Closed
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub

        ''' <summary>Schema collection "Tables": one row per table (TABLE_NAME, TABLE_TYPE "TABLE").</summary>
        Public Function GetSchema(collectionName As String, Optional restrictionValues As String() = Nothing) As DataTable
            ' The collection name is only used as the table's name and the connection's State is
            ' never checked, so every name gives the table list even on a closed connection. OleDb
            ' throws for a closed connection and for an unknown collection.
            Dim dt As New DataTable(collectionName)
            dt.Columns.Add("TABLE_CATALOG", GetType(String))
            dt.Columns.Add("TABLE_SCHEMA", GetType(String))
            dt.Columns.Add("TABLE_NAME", GetType(String))
            dt.Columns.Add("TABLE_TYPE", GetType(String))
            For Each name In JetEngine.TableNames(ConnectionString)
                Dim r = dt.NewRow()
                r("TABLE_NAME") = name
                r("TABLE_TYPE") = "TABLE"
                Dim keep = True
                If restrictionValues IsNot Nothing Then
                    If restrictionValues.Length > 2 AndAlso Not String.IsNullOrEmpty(restrictionValues(2)) AndAlso
                       Not String.Equals(restrictionValues(2), name, StringComparison.OrdinalIgnoreCase) Then keep = False
                    If restrictionValues.Length > 3 AndAlso Not String.IsNullOrEmpty(restrictionValues(3)) AndAlso
                       Not String.Equals(restrictionValues(3), "TABLE", StringComparison.OrdinalIgnoreCase) Then keep = False
                End If
                If keep Then dt.Rows.Add(r)
            Next
            Return dt
        End Function
    End Class

    Public Class OleDbParameter
        Public Property ParameterName As String
        Public Property Value As Object
        Public Sub New()
        End Sub
        Public Sub New(name As String, value As Object)
            ParameterName = name
            Me.Value = value
        End Sub
    End Class

    ''' <summary>Parameters bind by position, as OleDb's do (the names are ignored).</summary>
    Public Class OleDbParameterCollection
        Inherits List(Of OleDbParameter)
        Public Function AddWithValue(parameterName As String, value As Object) As OleDbParameter
            Dim p As New OleDbParameter(parameterName, value)
            MyBase.Add(p)
            Return p
        End Function
        Public Overloads Function Add(p As OleDbParameter) As OleDbParameter
            MyBase.Add(p)
            Return p
        End Function
    End Class

    Public Class OleDbCommand
        Implements IDisposable

        Public Property CommandText As String = ""
        Public Property Connection As OleDbConnection
        Public ReadOnly Property Parameters As New OleDbParameterCollection()

        Public Sub New()
        End Sub

        Public Sub New(cmdText As String)
            CommandText = cmdText
        End Sub

        Public Sub New(cmdText As String, connection As OleDbConnection)
            CommandText = cmdText
            Me.Connection = connection
        End Sub

        Friend Function Run(ByRef affected As Integer) As DataTable
            If Connection Is Nothing Then Throw New InvalidOperationException("ExecuteReader: Connection property has not been initialized.")
            If Connection.State <> ConnectionState.Open Then Throw New InvalidOperationException("ExecuteReader requires an open and available Connection. The connection's current state is closed.")
            ' Excel queries are passed only the text, so any parameters added to the command are
            ' dropped, unlike OleDb, which binds them for Excel too.
            If JetEngine.IsExcel(Connection.ConnectionString) Then Return JetEngine.ExcelQuery(Connection.ConnectionString, CommandText)
            Return JetEngine.Run(Connection.ConnectionString, CommandText, Parameters.Select(Function(p) p.Value).ToList(), affected)
        End Function

        Public Function ExecuteNonQuery() As Integer
            Dim n As Integer
            Run(n)
            Return n
        End Function

        Public Function ExecuteReader() As OleDbDataReader
            Return New OleDbDataReader(Run(0))
        End Function

        Public Function ExecuteScalar() As Object
            Dim dt = Run(0)
            If dt.Rows.Count = 0 OrElse dt.Columns.Count = 0 Then Return Nothing
            Return dt.Rows(0)(0)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>A forward-only reader over the rows the statement returned.</summary>
    Public Class OleDbDataReader
        Implements IDisposable
        Private ReadOnly _dt As DataTable
        Private _pos As Integer = -1

        Friend Sub New(dt As DataTable)
            _dt = dt
        End Sub

        Public Function Read() As Boolean
            _pos += 1
            Return _pos < _dt.Rows.Count
        End Function

        Public ReadOnly Property HasRows As Boolean
            Get
                Return _dt.Rows.Count > 0
            End Get
        End Property

        Public ReadOnly Property FieldCount As Integer
            Get
                Return _dt.Columns.Count
            End Get
        End Property

        ''' <summary>
        ''' Reading a field before the first Read or after the last one fails with an out-of-range
        ''' index from the DataTable, where OleDb throws InvalidOperationException.
        ''' </summary>
        Default Public ReadOnly Property Item(i As Integer) As Object
            Get
                Return _dt.Rows(_pos)(i)
            End Get
        End Property

        Default Public ReadOnly Property Item(name As String) As Object
            Get
                Return _dt.Rows(_pos)(name)
            End Get
        End Property

        Public Function GetValue(i As Integer) As Object
            Return _dt.Rows(_pos)(i)
        End Function

        Public Function GetString(i As Integer) As String
            ' CStr converts non-string values such as numbers to text, where OleDb's GetString
            ' throws InvalidCastException for a column that is not a string.
            Return CStr(_dt.Rows(_pos)(i))
        End Function

        Public Function IsDBNull(i As Integer) As Boolean
            Return TypeOf _dt.Rows(_pos)(i) Is DBNull
        End Function

        Public Function GetName(i As Integer) As String
            Return _dt.Columns(i).ColumnName
        End Function

        ''' <summary>
        ''' Close does nothing here, so the rows can still be read after it, where OleDb marks the
        ''' reader closed and rejects further reads.
        ''' </summary>
        Public Sub Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class OleDbDataAdapter
        Implements IDisposable

        Public Property SelectCommand As OleDbCommand

        Public Sub New()
        End Sub

        Public Sub New(selectCommand As OleDbCommand)
            Me.SelectCommand = selectCommand
        End Sub

        Public Sub New(selectCommandText As String, selectConnection As OleDbConnection)
            SelectCommand = New OleDbCommand(selectCommandText, selectConnection)
        End Sub

        Public Sub New(selectCommandText As String, selectConnectionString As String)
            SelectCommand = New OleDbCommand(selectCommandText, New OleDbConnection(selectConnectionString))
        End Sub

        ''' <summary>Opens a closed connection for the fill and closes it again, as DbDataAdapter does.</summary>
        Private Function Query() As DataTable
            ' Without a SelectCommand this fails with NullReferenceException, where the OleDb
            ' adapter throws InvalidOperationException.
            Dim con = SelectCommand.Connection
            Dim wasClosed = con IsNot Nothing AndAlso con.State <> ConnectionState.Open
            If wasClosed Then con.Open()
            Try
                Return SelectCommand.Run(0)
            Finally
                If wasClosed Then con.Close()
            End Try
        End Function

        Public Function Fill(dataTable As DataTable) As Integer
            Return Merge(Query(), dataTable)
        End Function

        Public Function Fill(dataSet As DataSet) As Integer
            Return Fill(dataSet, "Table")
        End Function

        Public Function Fill(dataSet As DataSet, srcTable As String) As Integer
            Dim src = Query()
            If Not dataSet.Tables.Contains(srcTable) Then dataSet.Tables.Add(srcTable)
            Return Merge(src, dataSet.Tables(srcTable))
        End Function

        ''' <summary>Adds the rows to the table, adding the columns it does not have yet.</summary>
        Private Shared Function Merge(src As DataTable, dst As DataTable) As Integer
            If dst.Columns.Count = 0 AndAlso dst.Rows.Count = 0 Then
                For Each c As DataColumn In src.Columns
                    dst.Columns.Add(c.ColumnName, c.DataType)
                Next
            Else
                For Each c As DataColumn In src.Columns
                    If Not dst.Columns.Contains(c.ColumnName) Then dst.Columns.Add(c.ColumnName, c.DataType)
                Next
            End If
            dst.BeginLoadData()
            For Each r As DataRow In src.Rows
                Dim n = dst.NewRow()
                For Each c As DataColumn In src.Columns
                    n(c.ColumnName) = r(c)
                Next
                dst.Rows.Add(n)
            Next
            dst.EndLoadData()
            dst.AcceptChanges()
            Return src.Rows.Count
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
