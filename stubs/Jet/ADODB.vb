' Stand-in for the ADODB library (ActiveX Data Objects 2.x): the Connection and Recordset members the
' program calls, over the same SQLite engine as the OleDb stand-in (JetSql.vb).
Imports System.Data.OleDb

Namespace Global.ADODB

    Public Enum EventStatusEnum
        adStatusOK = 1
        adStatusErrorsOccurred = 2
        adStatusCantDeny = 3
        adStatusCancel = 4
        adStatusUnwantedEvent = 5
    End Enum

    Public Enum CursorTypeEnum
        adOpenUnspecified = -1
        adOpenForwardOnly = 0
        adOpenKeyset = 1
        adOpenDynamic = 2
        adOpenStatic = 3
    End Enum

    Public Enum LockTypeEnum
        adLockUnspecified = -1
        adLockReadOnly = 1
        adLockPessimistic = 2
        adLockOptimistic = 3
        adLockBatchOptimistic = 4
    End Enum

    Public Enum SchemaEnum
        adSchemaTables = 20
    End Enum

    Public Class Connection
        Public Property ConnectionString As String = ""
        Public Property State As Integer

        ''' <summary>
        ''' Takes no arguments, unlike ADO's Connection.Open, which also accepts a connection
        ''' string, user ID, password and options.
        ''' </summary>
        Public Sub Open()
            JetEngine.Open(ConnectionString)
            State = 1
        End Sub

        Public Sub Close()
            State = 0
        End Sub

        ''' <summary>adSchemaTables: one row per table (TABLE_NAME, TABLE_TYPE).</summary>
        Public Function OpenSchema(schema As SchemaEnum) As Recordset
            Dim rs As New Recordset()
            Using c As New OleDbConnection(ConnectionString)
                ' The schema argument is ignored, so every call returns the table list, whereas
                ' ADO returns the rowset of the schema that was asked for.
                rs.Load(c.GetSchema("Tables"))
            End Using
            Return rs
        End Function
    End Class

    Public Class Field
        Private ReadOnly _rs As Recordset
        Private ReadOnly _col As Integer
        Friend Sub New(rs As Recordset, col As Integer)
            _rs = rs : _col = col
        End Sub
        Public ReadOnly Property Name As String
            Get
                Return _rs.Table.Columns(_col).ColumnName
            End Get
        End Property
        ''' <summary>
        ''' Read-only in this stub, whereas ADO's Field.Value can also be assigned.
        ''' </summary>
        Public ReadOnly Property Value As Object
            Get
                Return _rs.CurrentRow(_col)
            End Get
        End Property
    End Class

    Public Class Fields
        Private ReadOnly _rs As Recordset
        Friend Sub New(rs As Recordset)
            _rs = rs
        End Sub
        Default Public ReadOnly Property Item(index As Object) As Field
            Get
                Dim t = _rs.Table
                If TypeOf index Is String Then
                    If Not t.Columns.Contains(CStr(index)) Then Throw New IndexOutOfRangeException("Item cannot be found in the collection corresponding to the requested name or ordinal.")
                    Return New Field(_rs, t.Columns(CStr(index)).Ordinal)
                End If
                Return New Field(_rs, CInt(index))
            End Get
        End Property
        Public ReadOnly Property Count As Integer
            Get
                Return _rs.Table.Columns.Count
            End Get
        End Property
    End Class

    ''' <summary>A static, read-only recordset: all rows are read when it opens.</summary>
    Public Class Recordset
        Friend Table As DataTable
        Private _pos As Integer

        ''' <summary>Source is the SQL; ActiveConnection an ADODB.Connection, OleDbConnection or connection string.</summary>
        Public Sub Open(Source As Object, Optional ActiveConnection As Object = Nothing, Optional CursorType As CursorTypeEnum = CursorTypeEnum.adOpenUnspecified,
                        Optional LockType As LockTypeEnum = LockTypeEnum.adLockUnspecified, Optional Options As Integer = -1)
            Dim cs As String
            If TypeOf ActiveConnection Is Connection Then
                cs = CType(ActiveConnection, Connection).ConnectionString
            ElseIf TypeOf ActiveConnection Is OleDbConnection Then
                cs = CType(ActiveConnection, OleDbConnection).ConnectionString
            Else
                cs = CStr(ActiveConnection)
            End If
            ' CursorType, LockType and Options are ignored, and the result is always a static
            ' snapshot, so RecordCount gives the row count even where ADO, with its default
            ' forward-only cursor, reports -1.
            Load(JetEngine.Run(cs, CStr(Source), Nothing, 0))
        End Sub

        Friend Sub Load(dt As DataTable)
            Table = dt
            _pos = 0
        End Sub

        Private Sub CheckOpen()
            If Table Is Nothing Then Throw New InvalidOperationException("Operation is not allowed when the object is closed.")
        End Sub

        Friend ReadOnly Property CurrentRow As DataRow
            Get
                CheckOpen()
                If _pos >= Table.Rows.Count Then Throw New InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted.")
                Return Table.Rows(_pos)
            End Get
        End Property

        Public ReadOnly Property EOF As Boolean
            Get
                CheckOpen()
                Return _pos >= Table.Rows.Count
            End Get
        End Property

        Public ReadOnly Property RecordCount As Integer
            Get
                CheckOpen()
                Return Table.Rows.Count
            End Get
        End Property

        Public ReadOnly Property Fields As Fields
            Get
                CheckOpen()
                Return New Fields(Me)
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Object) As Field
            Get
                Return Fields(index)
            End Get
        End Property

        Public Sub MoveNext()
            CheckOpen()
            If _pos >= Table.Rows.Count Then Throw New InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted.")
            _pos += 1
        End Sub

        Public Sub Close()
            CheckOpen()
            Table = Nothing
        End Sub
    End Class

End Namespace
