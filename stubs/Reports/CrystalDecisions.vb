' A stand-in for the Crystal Reports runtime (CrystalDecisions.*), which can't be had here.
' It has only the members the program calls. A ReportDocument keeps its file name, title, text
' objects, paper orientation and the tables bound to it and to its subreports; it reads no .rpt
' file. CrystalReportViewer shows what a ReportDocument holds: the title and text objects, then
' each bound table in a grid.

Namespace Global.CrystalDecisions
End Namespace

Namespace Global.CrystalDecisions.ReportSource
End Namespace

Namespace Global.CrystalDecisions.Reporting
End Namespace

Namespace Global.CrystalDecisions.Shared

    Public Enum PaperOrientation
        DefaultPaperOrientation = 0
        Portrait = 1
        Landscape = 2
    End Enum

End Namespace

Namespace Global.CrystalDecisions.CrystalReports.Engine

    Public Class ReportDocument
        Public Property FileName As String = ""
        Public ReadOnly Property Name As String = ""
        Public ReadOnly Property Database As New Database
        Public ReadOnly Property SummaryInfo As New SummaryInfo
        Public ReadOnly Property PrintOptions As New PrintOptions
        Public ReadOnly Property ReportDefinition As New ReportDefinition
        ' Subreports in the order the program opened them.
        Friend ReadOnly Subreports As New List(Of ReportDocument)

        Public Sub New()
        End Sub

        Private Sub New(subreportName As String)
            _Name = subreportName
        End Sub

        ' Without a layout, a subreport exists once it is opened; opening it again returns the same one.
        Public Function OpenSubreport(subreportName As String) As ReportDocument
            For Each s As ReportDocument In Subreports
                If String.Equals(s.Name, subreportName, StringComparison.OrdinalIgnoreCase) Then Return s
            Next
            Dim sr As New ReportDocument(subreportName)
            Subreports.Add(sr)
            Return sr
        End Function

        ' The tables are read when they are bound, so there is nothing to refresh or verify.
        Public Sub Refresh()
        End Sub

        Public Sub VerifyDatabase()
        End Sub

        ' No engine, file or print job stands behind the document here, so closing it frees nothing.
        Public Sub Close()
        End Sub

        Public Sub Dispose()
        End Sub
    End Class

    Public Class Database
        Public ReadOnly Property Tables As New Tables
    End Class

    ' The layout would fix the tables; here table i exists once the program uses it, and a report
    ' has at least one table.
    Public Class Tables
        Private ReadOnly mItems As New List(Of Table)

        Default Public ReadOnly Property Item(index As Integer) As Table
            Get
                Do While mItems.Count <= index
                    mItems.Add(New Table)
                Loop
                Return mItems(index)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return Math.Max(1, mItems.Count)
            End Get
        End Property
    End Class

    Public Class Table
        ' The rows bound to this report table, read when they are bound, as the engine does.
        Friend DataSource As DataTable

        Public Sub SetDataSource(val As Object)
            DataSource = AsTable(val)
        End Sub

        ' A recordset is read once, through its Fields, row by row from where it stands.
        Private Shared Function AsTable(src As Object) As DataTable
            If src Is Nothing Then Return Nothing
            If TypeOf src Is DataTable Then Return DirectCast(src, DataTable)
            If TypeOf src Is DataSet Then
                Dim ds As DataSet = DirectCast(src, DataSet)
                Return If(ds.Tables.Count > 0, ds.Tables(0), Nothing)
            End If
            If TypeOf src Is DataView Then Return DirectCast(src, DataView).ToTable()
            Try
                Dim dt As New DataTable
                Dim flds As Object = src.Fields
                For f As Integer = 0 To flds.Count - 1
                    dt.Columns.Add(CStr(flds(f).Name), GetType(Object))
                Next
                If dt.Columns.Count = 0 Then Return Nothing
                Do While Not CBool(src.EOF)
                    Dim r As DataRow = dt.NewRow()
                    For f As Integer = 0 To dt.Columns.Count - 1
                        r(f) = flds(f).Value
                    Next
                    dt.Rows.Add(r)
                    src.MoveNext()
                Loop
                Return dt
            Catch
                Return Nothing
            End Try
        End Function
    End Class

    Public Class SummaryInfo
        Public Property ReportTitle As String = ""
    End Class

    Public Class PrintOptions
        Public Property PaperOrientation As Global.CrystalDecisions.Shared.PaperOrientation = Global.CrystalDecisions.Shared.PaperOrientation.DefaultPaperOrientation
    End Class

    Public Class ReportDefinition
        Public ReadOnly Property ReportObjects As New ReportObjects
    End Class

    ' Report objects named by the program; a named object is a text object the program fills.
    Public Class ReportObjects
        Friend ReadOnly Items As New List(Of ReportObject)

        Default Public ReadOnly Property Item(name As String) As ReportObject
            Get
                For Each o As ReportObject In Items
                    If String.Equals(o.Name, name, StringComparison.OrdinalIgnoreCase) Then Return o
                Next
                Dim t As New TextObject(name)
                Items.Add(t)
                Return t
            End Get
        End Property
    End Class

    Public Class ReportObject
        Public ReadOnly Property Name As String

        Public Sub New(objectName As String)
            Name = objectName
        End Sub
    End Class

    Public Class TextObject
        Inherits ReportObject
        Public Property Text As String = ""

        Public Sub New(objectName As String)
            MyBase.New(objectName)
        End Sub
    End Class

End Namespace

Namespace Global.CrystalDecisions.Windows.Forms

    Public Class CrystalReportViewer
        Inherits System.Windows.Forms.Panel

        Private mSource As Object
        Private mZoom As Integer = 100

        Public Property DisplayGroupTree As Boolean = True
        Public Property ShowGroupTreeButton As Boolean = True

        Public Sub New()
            AutoScroll = True
            BackColor = System.Drawing.Color.White
        End Sub

        Public Property ReportSource As Object
            Get
                Return mSource
            End Get
            Set(value As Object)
                mSource = value
                ShowReport()
            End Set
        End Property

        ' Zoom is a percentage of the normal text size.
        Public Sub Zoom(zoomLevel As Integer)
            If zoomLevel > 0 Then mZoom = zoomLevel
            ShowReport()
        End Sub

        Private Sub ShowReport()
            SuspendLayout()
            For Each c As System.Windows.Forms.Control In Controls.Cast(Of System.Windows.Forms.Control).ToList()
                Controls.Remove(c)
                c.Dispose()
            Next
            Dim rpt As Global.CrystalDecisions.CrystalReports.Engine.ReportDocument = TryCast(mSource, Global.CrystalDecisions.CrystalReports.Engine.ReportDocument)
            If rpt IsNot Nothing Then
                Dim top As Integer = 8
                Dim fontSize As Single = 10.0F * mZoom / 100.0F
                If fontSize < 6 Then fontSize = 6
                AddLine(rpt.SummaryInfo.ReportTitle, fontSize + 3, True, top)
                If rpt.FileName <> "" Then AddLine(System.IO.Path.GetFileName(rpt.FileName.Replace("\", "/")), fontSize, False, top)
                ShowParts(rpt, "", fontSize, top)
            End If
            ResumeLayout()
        End Sub

        Private Sub ShowParts(rpt As Global.CrystalDecisions.CrystalReports.Engine.ReportDocument, caption As String, fontSize As Single, ByRef top As Integer)
            For Each o In rpt.ReportDefinition.ReportObjects.Items
                Dim t = TryCast(o, Global.CrystalDecisions.CrystalReports.Engine.TextObject)
                If t IsNot Nothing Then AddLine(t.Text, fontSize + 1, True, top)
            Next
            For i As Integer = 0 To rpt.Database.Tables.Count - 1
                Dim dt As DataTable = rpt.Database.Tables(i).DataSource
                If dt Is Nothing Then Continue For
                Dim name As String = If(dt.TableName = "", "Table " & (i + 1), dt.TableName)
                AddLine(If(caption = "", name, caption & " - " & name), fontSize, True, top)
                AddGrid(dt, fontSize, top)
            Next
            For Each sr In rpt.Subreports
                ShowParts(sr, sr.Name, fontSize, top)
            Next
        End Sub

        Private Sub AddLine(text As String, size As Single, bold As Boolean, ByRef top As Integer)
            If String.IsNullOrEmpty(text) Then Return
            Dim l As New System.Windows.Forms.Label
            l.AutoSize = True
            l.Font = New System.Drawing.Font("Arial", size, If(bold, System.Drawing.FontStyle.Bold, System.Drawing.FontStyle.Regular))
            l.Text = text
            l.Location = New System.Drawing.Point(8, top + AutoScrollPosition.Y)
            Controls.Add(l)
            top += l.PreferredHeight + 4
        End Sub

        ' Each column is as wide as its header and its widest value among the first rows.
        Private Shared Sub SizeColumns(sender As Object, e As System.Windows.Forms.DataGridViewBindingCompleteEventArgs)
            Dim g = DirectCast(sender, System.Windows.Forms.DataGridView)
            For Each c As System.Windows.Forms.DataGridViewColumn In g.Columns
                Dim w As Integer = System.Windows.Forms.TextRenderer.MeasureText(c.HeaderText, g.Font).Width
                For r As Integer = 0 To Math.Min(g.Rows.Count, 200) - 1
                    w = Math.Max(w, System.Windows.Forms.TextRenderer.MeasureText(Convert.ToString(g.Rows(r).Cells(c.Index).Value), g.Font).Width)
                Next
                c.Width = Math.Min(400, CInt(w * 1.25) + 12)
            Next
        End Sub

        Private Sub AddGrid(dt As DataTable, size As Single, ByRef top As Integer)
            Dim g As New System.Windows.Forms.DataGridView
            g.ReadOnly = True
            g.AllowUserToAddRows = False
            g.AllowUserToDeleteRows = False
            g.RowHeadersVisible = False
            g.BackgroundColor = System.Drawing.Color.White
            g.DefaultCellStyle.SelectionBackColor = System.Drawing.Color.White
            g.DefaultCellStyle.SelectionForeColor = System.Drawing.Color.Black
            g.Font = New System.Drawing.Font("Arial", size)
            g.Location = New System.Drawing.Point(8, top + AutoScrollPosition.Y)
            g.Width = Math.Max(200, ClientSize.Width - 30)
            g.Anchor = System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right
            Dim rowH As Integer = CInt(size * 2.2F) + 4
            g.RowTemplate.Height = rowH
            g.ColumnHeadersHeight = rowH + 4
            g.Height = Math.Min(400, g.ColumnHeadersHeight + rowH * Math.Max(1, dt.Rows.Count) + 20)
            AddHandler g.DataBindingComplete, AddressOf SizeColumns
            Controls.Add(g)
            g.DataSource = dt
            top += g.Height + 12
        End Sub
    End Class

End Namespace
