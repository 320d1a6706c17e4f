' Builds a GSTR-1 return JSON file from an Excel workbook. pmsGenerateGstr1Json picks the workbook
' and reads it through a temporary copy. It takes the GSTIN and home state code from the company
' table, then calls one builder per worksheet section: b2b, b2cs, cdnr, b2cl, at, cdnur, nil,
' doc_issue and hsn. Each builder opens the copy through the ACE OLE DB provider, renames columns
' by position, groups rows with distinct DataView tables and appends a "key":value fragment to a
' StringBuilder, returning "" when nothing was written. The orchestrator joins non-empty fragments
' with commas inside one object, picks builders and the file suffix by ver, and writes under
' OPERATION\GSTUPDATE; HSN descriptions come from HSN.json through getHSNDesc.
Imports System.IO
Imports System.Text
Imports System.Data.OleDb
Imports Newtonsoft.Json
Public Class pmsClsGstrJSON

    ''' <summary>
    ''' Returns the path of a private copy of the workbook in the user's temp folder, or "" when the
    ''' source is missing or cannot be copied. pmsGenerateGstr1Json passes this path, not the
    ''' original, to every section builder.
    ''' </summary>
    Private Function dmCreateJsonReadWorkbookCopy(ByVal sourcePath As String) As String
        Dim tempPath As String
        Dim errorMessage As String
        Dim retry As Integer

        ' A null, blank or non-existent path returns "" at once, without the locked-file warning
        ' shown further down.
        If sourcePath Is Nothing OrElse sourcePath.Trim() = "" OrElse Not System.IO.File.Exists(sourcePath) Then
            Return ""
        End If

        ' The name is the source's base name, then _jsonread_, then a stamp down to milliseconds
        ' (yyyyMMddHHmmssfff), then the source's own extension, so each call gets a distinct file
        ' of the same type.
        tempPath = System.IO.Path.Combine(System.IO.Path.GetTempPath(), System.IO.Path.GetFileNameWithoutExtension(sourcePath) & "_jsonread_" & Format(Now, "yyyyMMddHHmmssfff") & System.IO.Path.GetExtension(sourcePath))
        errorMessage = ""

        ' Up to 10 attempts with a 500 ms pause after each failure, including the last, so a
        ' workbook that stays locked is given about five seconds in total.
        For retry = 1 To 10
            Try
                System.IO.File.Copy(sourcePath, tempPath, True)
                Return tempPath
            Catch ex As Exception
                ' Only the last attempt's exception message is kept; it is the one that reaches
                ' the log and the warning.
                errorMessage = ex.Message
                Threading.Thread.Sleep(500)
            End Try
        Next

        ' Failure is reported twice, through asCreateLog and a warning box; the caller then stops
        ' on the empty result without showing anything more.
        asCreateLog(vbCrLf & Now.ToString & " GSTR1 JSON: Unable to create workbook read copy." & vbCrLf & sourcePath & vbCrLf & errorMessage, 0)
        MessageBox.Show("GSTR-1 JSON not generated because Excel workbook is still locked." & vbCrLf & sourcePath & vbCrLf & errorMessage, "GSTR1 JSON", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Return ""
    End Function

    ' for JSON file format next version of return B2B
    Private Function dmB2BjsonFormat(ByVal flFullName As String, ByVal stateCode As String) As String
        ' A statement that raises is skipped and the next one runs, here and in every builder that
        ' starts this way. For example, a CDate failure on invDate drops that whole Append, so the
        ' invoice is written without idt and the function still returns its text.
        On Error Resume Next

        Dim dtHeadB2B As New DataTable
        Dim dtinvNoB2B As New DataTable
        Dim dtAmt As New DataTable
        Dim dvHeadB2B As New DataView
        Dim dtData As New DataTable
        Dim qry As String
        Dim dr() As DataRow
        Dim d() As DataRow
        Dim str As New StringBuilder
        Dim flgOk As Boolean = False
        Dim garno As Int64 = 0.0
        Dim rnk As Integer = 0
        Dim aggAmt As Double = 0.0, aggIgst As Double = 0.0, aggCgst As Double = 0.0, Updated As Boolean = False

        ' dtB2B never holds rows. It only lists the 13 names given by position to the sheet's
        ' first 13 columns, so the Select filters and row lookups below can say gstno, invNo, rate
        ' and so on.
        Dim dtB2B As New DataTable()
        dtB2B.Columns.Add("gstno")
        dtB2B.Columns.Add("recName")
        dtB2B.Columns.Add("invNo")
        dtB2B.Columns.Add("invDate")
        dtB2B.Columns.Add("invValue")
        dtB2B.Columns.Add("POS")
        dtB2B.Columns.Add("RVCHR")
        dtB2B.Columns.Add("AppTaxRate")
        dtB2B.Columns.Add("invType")
        dtB2B.Columns.Add("ecomgstNo")
        dtB2B.Columns.Add("rate")
        dtB2B.Columns.Add("taxableVal")
        dtB2B.Columns.Add("cessAmt")

        ' No HDR setting is given, so the provider's default treats the sheet's first row as
        ' column headers; that is why the WHERE clause names a title cell from that row.
        Using oconn As New System.Data.OleDb.OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" + flFullName + ";Extended Properties=Excel 12.0")

            ' Keeps only rows where the column headed with the B2B section title is non-blank.
            qry = "select * from [b2b,sez,de$] where [Summary For B2B(4)] <> ''"
            Using cmd As New System.Data.OleDb.OleDbDataAdapter(qry, oconn)
                cmd.Fill(dtData)
                ' The first three rows returned are dropped before any grouping, highest index
                ' first, so each RemoveAt still points at the row it was meant for.
                If dtData.Rows.Count > 0 Then
                    If dtData.Rows.Count > 1 Then
                        dtData.Rows.RemoveAt(2)
                        dtData.Rows.RemoveAt(1)
                        dtData.Rows.RemoveAt(0)
                    End If

                    ' Renaming is by position only, so the sheet's columns must come in the order
                    ' of the names in dtB2B.
                    For i As Integer = 0 To 12
                        dtData.Columns(i).ColumnName = dtB2B.Columns(i).ColumnName
                    Next
                    dvHeadB2B = dtData.DefaultView
                End If
            End Using

        End Using

        ' An empty sheet ends here with "", which pmsGenerateGstr1Json reads as leaving b2b out of
        ' the file.
        If dtData.Rows.Count = 0 Then Return ""
        ' ToTable(True, ...) keeps distinct values in first-seen order: one row per recipient
        ' GSTIN, and one per GSTIN and invoice pair. For example, lines (G1,INV1,5%),
        ' (G1,INV1,18%) and (G2,INV7,12%) give heads G1 and G2 and pairs (G1,INV1) and (G2,INV7).
        dtHeadB2B = dvHeadB2B.ToTable(True, "gstno")
        dtinvNoB2B = dvHeadB2B.ToTable(True, "gstno", "invNo")

        ' The fragment starts with its key and no opening brace; the caller places it inside the
        ' root object after a comma.
        str.Append("""b2b"":[")

        For i As Integer = 0 To dtHeadB2B.Rows.Count - 1
            ' dr lists the invoice numbers of the current GSTIN; dr(0) is used only for the ctin
            ' text.
            dr = dtinvNoB2B.Select("gstno='" & dtHeadB2B.Rows(i)("gstno") & "'")
            str.Append("{")
            str.Append("""ctin"":""" & dr(0)("gstno").ToString & """,")
            str.Append("""inv"":[")
            For j As Integer = 0 To dr.Length - 1
                ' All lines of the invoice are fetched by invNo alone, so invoice numbers are
                ' taken to be unique across recipients. d(0), the first matching line, supplies
                ' every invoice-level field written below.
                d = dtData.Select("invNo='" & dr(j)("invNo") & "'")
                str.Append("{")

                str.Append("""inum"":""" & d(0)("invNo").ToString & """,")
                ' invDate goes through CDate and is written as dd-MM-yyyy; val is the cell's text
                ' as read, not reformatted.
                str.Append("""idt"":""" & Format(CDate(d(0)("invDate")), "dd-MM-yyyy") & """,")
                str.Append("""val"":" & d(0)("invValue").ToString & ",")
                ' pos keeps only the first two characters of the place-of-supply cell, so
                ' '09-Name' gives '09'. The same two characters are compared with stateCode
                ' further down.
                str.Append("""pos"":""" + Mid(d(0)("POS").ToString, 1, 2) & """,")
                str.Append("""rchrg"":""" + d(0)("RVCHR").ToString + """,")
                Dim invTyp As String = d(0)("invType").ToString.ToUpper
                ' inv_typ is the short code GetNoteSupplyType returns for the sheet's type text;
                ' blank or unknown text gives R.
                str.Append("""inv_typ"":""" + GetNoteSupplyType(invTyp) + """,")
                str.Append("""itms"":[")
                Dim count As Integer = 0
                For Each row As DataRow In d
                    str.Append("{")
                    ' Only rates 5, 12, 18 and 28 get a num field. Any other rate, 0 included,
                    ' writes the item without one.
                    If row("rate") = 5 Then
                        str.Append("""num"":501,")
                    ElseIf row("rate") = 12 Then
                        str.Append("""num"":1201,")
                    ElseIf row("rate") = 18 Then
                        str.Append("""num"":1801,")
                    ElseIf row("rate") = 28 Then
                        str.Append("""num"":2801,")
                    End If

                    str.Append("""itm_det"":{")
                    str.Append("""txval"":" & row("taxableVal") & ",")
                    str.Append("""rt"":" & row("rate") & ",")
                    ' Home-state test: when the two-character POS equals stateCode, half the rate
                    ' goes to each of camt and samt; otherwise the whole rate goes to iamt. For
                    ' example, txval 1234 at 18% gives 1234*9/100 = 111.06 each at home, and
                    ' 1234*18/100 = 222.12 as iamt elsewhere.
                    If stateCode = Mid(d(0)("POS").ToString, 1, 2) Then
                        Dim igstAmt, camt, samt As Double
                        igstAmt = Val(row("taxableVal")) * Val(row("rate") / 2) / 100
                        ' Format rounds to two decimals as text, and the assignment turns that
                        ' text back into a Double. The JSON therefore shows the rounded number
                        ' without trailing zeros, for example 90 rather than 90.00.
                        igstAmt = Format(igstAmt, "#######0.00")
                        camt = igstAmt
                        samt = igstAmt
                        str.Append("""camt"":" & camt & ",")
                        str.Append("""samt"":" & samt & ",")
                    Else
                        Dim igstAmt As Double
                        igstAmt = Val(row("taxableVal")) * Val(row("rate")) / 100
                        igstAmt = Format(igstAmt, "#######0.00")

                        Dim camt As Double = igstAmt
                        str.Append("""iamt"":" & camt & ",")

                    End If

                    ' csamt is Val of the cess cell, so a blank or non-numeric cell gives 0.
                    str.Append("""csamt"":" + Val(row("cessAmt").ToString).ToString)
                    str.Append("}}")
                    ' count is the index of the current line within d, so the comma goes after
                    ' every line but the last. Invoices (j) and GSTINs (i) follow the same rule
                    ' below.
                    If count < d.Length - 1 Then
                        str.Append(",")
                    End If
                    count += 1
                Next
                str.Append("]}")

                If j < dr.Length - 1 Then
                    str.Append(",")
                End If
                ' flgOk turns on once any invoice has been closed. Without it the function returns
                ' "" rather than an empty b2b array.
                flgOk = True
            Next
            str.Append("]")
            If i < dtHeadB2B.Rows.Count - 1 Then
                str.Append("},")
            Else
                str.Append("}")
            End If
        Next
        str.Append("]")

        If Not flgOk Then
            Return ""
        Else
            Return str.ToString
        End If
    End Function

    ''' <summary>
    ''' Builds b2b like dmB2BjsonFormat and is chosen when ver is 1_9 or 2_1. It filters on a wider
    ''' title cell that also covers SEZ and deemed-export rows, numbers rate 0 lines as num 1, and
    ''' splits tax into camt and samt only for R and DE invoices in the home state. Amounts use the
    ''' #######0.## format.
    ''' </summary>
    Private Function dmB2BjsonFormat_VR1_9(ByVal flFullName As String, ByVal stateCode As String) As String
        On Error Resume Next

        Dim dtHeadB2B As New DataTable
        Dim dtinvNoB2B As New DataTable
        Dim dtAmt As New DataTable
        Dim dvHeadB2B As New DataView
        Dim dtData As New DataTable
        Dim qry As String
        Dim dr() As DataRow
        Dim d() As DataRow
        Dim str As New StringBuilder
        Dim flgOk As Boolean = False
        Dim garno As Int64 = 0.0
        Dim rnk As Integer = 0
        Dim aggAmt As Double = 0.0, aggIgst As Double = 0.0, aggCgst As Double = 0.0, Updated As Boolean = False

        Dim dtB2B As New DataTable()
        dtB2B.Columns.Add("gstno")
        dtB2B.Columns.Add("recName")
        dtB2B.Columns.Add("invNo")
        dtB2B.Columns.Add("invDate")
        dtB2B.Columns.Add("invValue")
        dtB2B.Columns.Add("POS")
        dtB2B.Columns.Add("RVCHR")
        dtB2B.Columns.Add("AppTaxRate")
        dtB2B.Columns.Add("invType")
        dtB2B.Columns.Add("ecomgstNo")
        dtB2B.Columns.Add("rate")
        dtB2B.Columns.Add("taxableVal")
        dtB2B.Columns.Add("cessAmt")

        Using oconn As New System.Data.OleDb.OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" + flFullName + ";Extended Properties=Excel 12.0")

            qry = "select * from [b2b,sez,de$] where [Summary For B2B, SEZ, DE (4A, 4B, 6B, 6C)] <> ''"
            Using cmd As New System.Data.OleDb.OleDbDataAdapter(qry, oconn)
                cmd.Fill(dtData)
                If dtData.Rows.Count > 0 Then
                    If dtData.Rows.Count > 1 Then
                        dtData.Rows.RemoveAt(2)
                        dtData.Rows.RemoveAt(1)
                        dtData.Rows.RemoveAt(0)
                    End If

                    For i As Integer = 0 To 12
                        dtData.Columns(i).ColumnName = dtB2B.Columns(i).ColumnName
                    Next
                    dvHeadB2B = dtData.DefaultView
                End If
            End Using

        End Using

        If dtData.Rows.Count = 0 Then Return ""
        dtHeadB2B = dvHeadB2B.ToTable(True, "gstno")
        dtinvNoB2B = dvHeadB2B.ToTable(True, "gstno", "invNo")

        str.Append("""b2b"":[")

        For i As Integer = 0 To dtHeadB2B.Rows.Count - 1
            dr = dtinvNoB2B.Select("gstno='" & dtHeadB2B.Rows(i)("gstno") & "'")
            str.Append("{")
            str.Append("""ctin"":""" & dr(0)("gstno").ToString & """,")
            str.Append("""inv"":[")
            For j As Integer = 0 To dr.Length - 1
                d = dtData.Select("invNo='" & dr(j)("invNo") & "'")
                str.Append("{")

                str.Append("""inum"":""" & d(0)("invNo").ToString & """,")
                str.Append("""idt"":""" & Format(CDate(d(0)("invDate")), "dd-MM-yyyy") & """,")
                str.Append("""val"":" & d(0)("invValue").ToString & ",")
                str.Append("""pos"":""" + Mid(d(0)("POS").ToString, 1, 2) & """,")
                Dim invTyp As String = d(0)("invType").ToString.ToUpper
                Dim note_supplyTyp As String = GetNoteSupplyType(invTyp)
                ' A home-state POS with the CBW type writes rchrg Y whatever the RVCHR cell holds;
                ' every other case copies RVCHR as it is.
                If stateCode = Mid(d(0)("POS").ToString, 1, 2) And note_supplyTyp = "CBW" Then
                    str.Append("""rchrg"":""Y"",")
                Else
                    str.Append("""rchrg"":""" + d(0)("RVCHR").ToString + """,")
                End If
                str.Append("""inv_typ"":""" + note_supplyTyp + """,")
                str.Append("""itms"":[")
                Dim count As Integer = 0
                For Each row As DataRow In d
                    str.Append("{")
                    If row("rate") = 5 Then
                        str.Append("""num"":501,")
                    ElseIf row("rate") = 12 Then
                        str.Append("""num"":1201,")
                    ElseIf row("rate") = 18 Then
                        str.Append("""num"":1801,")
                    ElseIf row("rate") = 28 Then
                        str.Append("""num"":2801,")
                    ElseIf row("rate") = 0 Then
                        str.Append("""num"":1,")
                    End If

                    str.Append("""itm_det"":{")
                    str.Append("""txval"":" & row("taxableVal") & ",")
                    str.Append("""rt"":" & row("rate") & ",")
                    ' Both conditions are needed for the split. A home-state SEWP invoice of 1000
                    ' at 18% still writes iamt 180, while a home-state R invoice of the same
                    ' amount writes camt 90 and samt 90.
                    If stateCode = Mid(d(0)("POS").ToString, 1, 2) And (note_supplyTyp = "R" Or note_supplyTyp = "DE") Then
                        Dim igstAmt, camt, samt As Double
                        igstAmt = Val(row("taxableVal")) * Val(row("rate") / 2) / 100
                        igstAmt = Format(igstAmt, "#######0.##")
                        camt = igstAmt
                        samt = igstAmt
                        str.Append("""camt"":" & camt & ",")
                        str.Append("""samt"":" & samt & ",")
                    Else
                        Dim igstAmt As Double
                        igstAmt = Val(row("taxableVal")) * Val(row("rate")) / 100
                        igstAmt = Format(igstAmt, "#######0.##")

                        Dim camt As Double = igstAmt
                        str.Append("""iamt"":" & camt & ",")

                    End If

                    str.Append("""csamt"":" + Val(row("cessAmt").ToString).ToString)
                    str.Append("}}")
                    If count < d.Length - 1 Then
                        str.Append(",")
                    End If
                    count += 1
                Next
                str.Append("]}")

                If j < dr.Length - 1 Then
                    str.Append(",")
                End If
                flgOk = True
            Next
            str.Append("]")
            If i < dtHeadB2B.Rows.Count - 1 Then
                str.Append("},")
            Else
                str.Append("}")
            End If
        Next
        str.Append("]")

        If Not flgOk Then
            Return ""
        Else
            Return str.ToString
        End If
    End Function

    ''' <summary>
    ''' Builds the HSN summary from one sheet. With version 2_1 it reads the sheet named by sheet
    ''' and returns an "hsn_b2b" or "hsn_b2c" array, which pmsGenerateGstr1Json wraps into one hsn
    ''' object. With any other version it reads the hsn sheet and returns the whole
    ''' "hsn":{"data":[...]} member.
    ''' </summary>
    Private Function dmHSNjsonFormat(ByVal flFullName As String, Optional ByVal version As String = "1_9", Optional ByVal sheet As String = "hsn") As String
        On Error Resume Next

        Dim dvData As New DataView
        Dim dtData As New DataTable()
        Dim qry As String = String.Empty
        Dim flgOk As Boolean = False
        Dim hsnemp As Boolean = False

        Dim dthsn As New DataTable()
        dthsn.Columns.Add("hsn")
        dthsn.Columns.Add("pname")
        dthsn.Columns.Add("uqc")
        dthsn.Columns.Add("totalQty")
        dthsn.Columns.Add("totalVal")
        dthsn.Columns.Add("hsnrate")
        dthsn.Columns.Add("taxableVal")
        dthsn.Columns.Add("igstAmt")
        dthsn.Columns.Add("cgstAmt")
        dthsn.Columns.Add("sgstAmt")
        dthsn.Columns.Add("cessAmt")

        Using oconn As New System.Data.OleDb.OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" + flFullName + ";Extended Properties=Excel 12.0;")
            If version = "2_1" Then
                qry = "select * from [" + sheet + "$]"
            Else
                qry = "select * from [hsn$]"
            End If
            Using cmd As New System.Data.OleDb.OleDbDataAdapter(qry, oconn)
                cmd.Fill(dtData)
                If dtData.Rows.Count > 0 Then
                    ' As in the b2b builders, the first three rows are dropped highest index
                    ' first, so the loop starts at the first data row and num counts from 1.
                    If dtData.Rows.Count > 1 Then
                        dtData.Rows.RemoveAt(2)
                        dtData.Rows.RemoveAt(1)
                        dtData.Rows.RemoveAt(0)
                    End If

                    ' Eleven names are given by position; hsnrate is the sixth column and is the
                    ' one the rt field reads.
                    For i As Integer = 0 To 10
                        dtData.Columns(i).ColumnName = dthsn.Columns(i).ColumnName
                    Next
                    dvData = dtData.DefaultView
                End If
            End Using
        End Using

        If dtData.Rows.Count = 0 Then Return ""
        Dim str As New StringBuilder
        Dim hsnStr As String = String.Empty

        If version = "2_1" Then
            If sheet.ToLower = "hsn(b2b)".ToLower Then
                str.Append("""hsn_b2b"":[")
            ElseIf sheet.ToLower = "hsn(b2c)".ToLower Then
                str.Append("""hsn_b2c"":[")
            End If
        Else
            str.Append("""hsn"":{""data"":[")
        End If

        Dim count As Integer
        Dim hsnrate As Double
        Dim flgHsnDescMissing As Boolean = False
        ' The first row with a blank uqc ends the list; rows after it are never read, even if they
        ' are filled.
        For i As Integer = 0 To dtData.Rows.Count - 1
            If dtData.Rows(i)("uqc").ToString.Trim = "" Then
                Exit For
            End If

            ' A missing product name is only noted here. The row is still written, and the warning
            ' appears once after the loop.
            If dtData.Rows(i)("pname").ToString.Trim = "" Then
                flgHsnDescMissing = True
            End If

            str.Append("{")
            str.Append("""num"":" & i + 1 & ",")

            If version = "2_1" Then
                Dim HSN As String = dtData.Rows(i)("hsn").ToString.Trim
                Dim desc As String = ""

                ' For 2_1 the description is the HSN.json entry for the code; if that is empty, or
                ' there is no code, the sheet's product name is used. JsonConvert.ToString adds
                ' the surrounding quotes and escapes quotes and backslashes in the text.
                If HSN <> "" Then
                    desc = getHSNDesc(HSN).Trim()
                    If desc = "" Then
                        If Not IsDBNull(dtData.Rows(i)("pname")) Then
                            desc = dtData.Rows(i)("pname").ToString().Trim()
                        End If
                    End If
                Else
                    If Not IsDBNull(dtData.Rows(i)("pname")) Then
                        desc = dtData.Rows(i)("pname").ToString().Trim()
                    End If
                End If
                str.Append("""hsn_sc"":" & Newtonsoft.Json.JsonConvert.ToString(HSN) & ",")
                str.Append("""desc"":" & Newtonsoft.Json.JsonConvert.ToString(desc) & ",")
            Else
                ' Without 2_1, hsn_sc, user_desc and desc are written as the raw cell or lookup
                ' text. user_desc comes from the sheet and desc from HSN.json, and a row with no
                ' code carries user_desc only.
                If dtData.Rows(i)("hsn").ToString.Trim <> "" Then
                    str.Append("""hsn_sc"":""" + dtData.Rows(i)("hsn").ToString() & """,")
                    If Not IsDBNull(dtData.Rows(i)("pname")) Then
                        str.Append("""user_desc"":""" & dtData.Rows(i)("pname").ToString().Trim() & """,")
                    End If
                    str.Append("""desc"":""" + getHSNDesc(dtData.Rows(i)("hsn").ToString()).Trim() & """,")
                Else
                    If Not IsDBNull(dtData.Rows(i)("pname")) Then
                        str.Append("""user_desc"":""" & dtData.Rows(i)("pname").ToString().Trim() & """,")
                    End If
                End If
            End If

            ' uqc depends on quantity. A positive quantity writes the unit text before the first
            ' '-' ('NOS-NUMBERS' gives 'NOS'), or the whole trimmed cell if it has no '-'. A zero,
            ' negative or non-numeric quantity writes NA.
            If Val(dtData.Rows(i)("totalQty").ToString) > 0 Then

                If (Split(dtData.Rows(i)("uqc").ToString(), "-").Length > 1) Then
                    str.Append("""uqc"":""" & Split(dtData.Rows(i)("uqc").ToString(), "-").GetValue(0) & """,")
                Else
                    str.Append("""uqc"":""" + dtData.Rows(i)("uqc").ToString.Trim & """,")
                End If
            Else
                str.Append("""uqc"":""" + "NA" & """,")
            End If

            ' Numeric fields go through Val, so blanks become 0, and #######0.## drops unneeded
            ' decimals: 12.50 is written 12.5 and 3.00 is written 3. rt is written as Val returns
            ' it, without Format.
            str.Append("""qty"":" + Format(Val(dtData.Rows(i)("totalQty").ToString()), "#######0.##") & ",")
            str.Append("""rt"":" & Val(dtData.Rows(i)("hsnrate").ToString()) & ",")
            str.Append("""txval"":" + Format(Val(dtData.Rows(i)("taxableVal").ToString()), "#######0.##") & ",")
            str.Append("""iamt"":" + Format(Val(dtData.Rows(i)("igstAmt").ToString()), "#######0.##") & ",")
            str.Append("""samt"":" + Format(Val(dtData.Rows(i)("sgstAmt").ToString()), "#######0.##") & ",")
            str.Append("""camt"":" + Format(Val(dtData.Rows(i)("cgstAmt").ToString()), "#######0.##") & ",")
            str.Append("""csamt"":" + Format(Val(dtData.Rows(i)("cessAmt").ToString()), "#######0.##"))

            ' A comma follows the row unless it is the table's last row or the next row has a
            ' blank uqc. In that case the object is closed here and the next pass ends the loop.
            If i < dtData.Rows.Count - 1 Then
                If Not (i + 1 > dtData.Rows.Count - 1) Then
                    If dtData.Rows(i + 1)("uqc").ToString.Trim = "" Then
                        str.Append("}")
                        Continue For
                    End If
                End If

                str.Append("},")
                flgOk = True
            Else
                str.Append("}")
                flgOk = False
            End If

            ' hsnemp is set only on rows that reach this line, and it decides whether the text or
            ' "" is returned.
            hsnemp = True
        Next
        ' The closing depends on sheet alone: the two 2_1 sheet names close only their array, and
        ' any other name also closes the data object opened above.
        If sheet.ToLower = "hsn(b2b)".ToLower Then
            str.Append("]")
        ElseIf sheet.ToLower = "hsn(b2c)".ToLower Then
            str.Append("]")
        Else
            str.Append("]}")
        End If

        ' The notice goes through ShowCustomeMsgBoxJK once per call, and the fragment is still
        ' returned afterwards.
        If flgHsnDescMissing Then
            Dim msg As String = String.Empty
            msg = "Some HSN Have Blank Description, So Please Add It In Hsn Master (Master Creation->Product->HSN/SAC Entry)." & vbNewLine & _
                     "In Case Of Blank Description JSON File Will Not Accept  By GST Portal."
            ShowCustomeMsgBoxJK(msg, "OK", "HSN Description Is Mandatory!", "", 1, JK_ModCustomeMsgBox.enmMsgBoxStyle.MsgInfo, 0, Nothing, Nothing, Nothing)
        End If


        If Not hsnemp Then
            Return ""
        Else
            Return str.ToString
        End If
    End Function


    ''' <summary>
    ''' Builds the hsn data array without dropping rows first. The loop starts at row 3 and numbers
    ''' entries i - 2, so the first written row is num 1. It uses 10 columns with no rate, writes
    ''' val from totalVal, and writes desc from the product name only when the HSN cell is blank.
    ''' #######0.00 keeps two decimals, so 12.5 is written 12.50.
    ''' </summary>
    Private Function dmHSNjsonFormat_madhavsiroriginal(ByVal flFullName As String) As String
        On Error Resume Next

        Dim dvData As New DataView
        Dim dtData As New DataTable()
        Dim qry As String
        Dim hsnemp As Boolean = False

        Dim dthsn As New DataTable()
        dthsn.Columns.Add("hsn")
        dthsn.Columns.Add("pname")
        dthsn.Columns.Add("uqc")
        dthsn.Columns.Add("totalQty")
        dthsn.Columns.Add("totalVal")
        dthsn.Columns.Add("taxableVal")
        dthsn.Columns.Add("igstAmt")
        dthsn.Columns.Add("cgstAmt")
        dthsn.Columns.Add("sgstAmt")
        dthsn.Columns.Add("cessAmt")

        Using oconn As New System.Data.OleDb.OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" + flFullName + ";Extended Properties=Excel 12.0;")

            qry = "select * from [hsn$]"
            Using cmd As New System.Data.OleDb.OleDbDataAdapter(qry, oconn)
                cmd.Fill(dtData)
                If dtData.Rows.Count > 0 Then

                    For i As Integer = 0 To 9
                        dtData.Columns(i).ColumnName = dthsn.Columns(i).ColumnName
                    Next
                    dvData = dtData.DefaultView
                End If
            End Using

        End Using


        If dtData.Rows.Count = 0 Then Return ""
        Dim str As New StringBuilder
        Dim hsnStr As String = String.Empty
        str.Append("""hsn"":{")
        str.Append("""data"":[")
        Dim count As Integer
        For i As Integer = 3 To dtData.Rows.Count - 1
            If dtData.Rows(i)("uqc").ToString.Trim = "" Then
                Exit For
            End If
            str.Append("{")
            str.Append("""num"":" & i - 2 & ",")
            If dtData.Rows(i)("hsn").ToString.Trim <> "" Then
                str.Append("""hsn_sc"":""" + dtData.Rows(i)("hsn").ToString() & """,")
            Else
                str.Append("""desc"":""" + dtData.Rows(i)("pname").ToString() & """,")
            End If

            If (Split(dtData.Rows(i)("uqc").ToString(), "-").Length > 1) Then
                str.Append("""uqc"":""" & Split(dtData.Rows(i)("uqc").ToString(), "-").GetValue(0) & """,")
            Else
                str.Append("""uqc"":""" + dtData.Rows(i)("uqc").ToString() & """,")
            End If
            str.Append("""qty"":" + Format(Val(dtData.Rows(i)("totalQty").ToString()), "#######0.00") & ",")
            str.Append("""val"":" + Format(Val(dtData.Rows(i)("totalVal").ToString()), "#######0.00") & ",")
            str.Append("""txval"":" + Format(Val(dtData.Rows(i)("taxableVal").ToString()), "#######0.00") & ",")
            str.Append("""iamt"":" + Format(Val(dtData.Rows(i)("igstAmt").ToString()), "#######0.00") & ",")
            str.Append("""samt"":" + Format(Val(dtData.Rows(i)("sgstAmt").ToString()), "#######0.00") & ",")
            str.Append("""camt"":" + Format(Val(dtData.Rows(i)("cgstAmt").ToString()), "#######0.00") & ",")
            str.Append("""csamt"":" + Format(Val(dtData.Rows(i)("cessAmt").ToString()), "#######0.00"))
            If i < dtData.Rows.Count - 1 Then
                If Not (i + 1 > dtData.Rows.Count - 1) Then
                    If dtData.Rows(i + 1)("uqc").ToString.Trim = "" Then
                        str.Append("}")
                        Continue For
                    End If
                End If
                str.Append("},")
            Else
                str.Append("}")
            End If

            hsnemp = True
        Next
        str.Append("]}")

        If Not hsnemp Then
            Return ""
        Else
            Return str.ToString
        End If
    End Function
    ''' <summary>
    ''' Builds the b2cs array with one entry per sheet row rather than per group, each with typ OE.
    ''' stateCode is an Int32 compared with the two-character POS text, which Visual Basic converts
    ''' to a number, so '07' and 7 match.
    ''' </summary>
    Private Function dmB2CSjsonFormat(ByVal flFullName As String, ByVal stateCode As Int32) As String
        On Error Resume Next

        Dim dtHeadB2B As New DataTable
        Dim dtGARNo As New DataTable
        Dim dtRNK As New DataTable
        Dim dvHeadB2B As New DataView
        Dim dtData As New DataTable
        Dim qry As String
        Dim flgOk As Boolean = False
        Dim garno As Int64 = 0.0
        Dim rnk As Integer = 0
        Dim aggAmt As Double = 0.0, aggIgst As Double = 0.0, aggCgst As Double = 0.0, Updated As Boolean = False
        Dim dtB2CS As New DataTable
        dtB2CS.Columns.Add("b2cs")
        dtB2CS.Columns.Add("pos")
        dtB2CS.Columns.Add("appTaxPer")
        dtB2CS.Columns.Add("taxRate")
        dtB2CS.Columns.Add("taxVal")
        dtB2CS.Columns.Add("cess")
        dtB2CS.Columns.Add("ecomGst")
        Dim str As New StringBuilder
        Dim taxRateVal As Decimal
        Dim taxAmt As Decimal
        Dim taxVal As Decimal
        Dim tax As Decimal

        Using oconn As New System.Data.OleDb.OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" + flFullName + ";Extended Properties=Excel 12.0;")
            qry = "select * from [b2cs$] where [Summary For B2CS(7)] <> ''"
            Using cmd As New System.Data.OleDb.OleDbDataAdapter(qry, oconn)
                cmd.Fill(dtData)
                ' Unlike the b2b builders, no rows are dropped here; the loop below starts at
                ' index 1, so only the first returned row is skipped.
                If dtData.Rows.Count > 0 Then
                    For i As Integer = 0 To 6
                        dtData.Columns(i).ColumnName = dtB2CS.Columns(i).ColumnName
                    Next
                    dvHeadB2B = dtData.DefaultView
                End If
            End Using
        End Using
        If dtData.Rows.Count = 0 Then Return ""

        str.Append("""b2cs"":[")
        For i As Integer = 1 To dtData.Rows.Count - 1
            str.Append("{")
            If stateCode = Mid(dtData.Rows(i)("pos").ToString(), 1, 2) Then
                str.Append("""sply_ty"":""INTRA"",")
            Else
                str.Append("""sply_ty"":""INTER"",")
            End If

            str.Append("""rt"":" & dtData.Rows(i)("taxRate") & ",")
            str.Append("""typ"":""OE"",")
            str.Append("""pos"":""" + Mid(dtData.Rows(i)("pos").ToString(), 1, 2) & """,")


            str.Append("""txval"":" + Format(Val(dtData.Rows(i)("taxVal").ToString()), "#######0.##") & ",")

            ' Tax is worked in Decimal. For example, taxVal 1000 at taxRate 18 gives 90 each as
            ' camt and samt at home, or 180 as iamt elsewhere; the text from Format is converted
            ' back to Decimal before it is written.
            taxVal = Val(dtData.Rows(i)("taxVal").ToString())

            taxRateVal = Val(dtData.Rows(i)("taxRate").ToString())
            If stateCode = Mid(dtData.Rows(i)("pos").ToString(), 1, 2) Then
                tax = (taxVal * (taxRateVal / 2)) / 100
                tax = Format(CDec(tax), "#######0.##")

                taxAmt = tax

                str.Append("""camt"":" & tax & ",")
                str.Append("""samt"":" & taxAmt & ",")
            Else

                tax = (taxVal * taxRateVal) / 100
                tax = Format(CDec(tax), "#######0.##")

                str.Append("""iamt"":" & tax & ",")
            End If

            ' Appending & Nothing adds no text. csamt is Val of the cess cell, so a blank cell
            ' gives 0.
            str.Append("""csamt"":" + Val(dtData.Rows(i)("cess").ToString()).ToString & Nothing)

            If i < dtData.Rows.Count - 1 Then
                str.Append("},")
            Else
                str.Append("}")
            End If

            flgOk = True
        Next

        str.Append("]")

        If Not flgOk Then
            Return ""
        Else
            Return str.ToString
        End If

    End Function

    ''' <summary>
    ''' Builds the nil object from the exemp sheet. Each row after the first becomes one inv entry,
    ''' with sply_ty chosen by matching the description cell against four fixed texts. expt_amt,
    ''' nil_amt and ngsup_amt go through Val, so blanks become 0.
    ''' </summary>
    Private Function dmNILRATEDjsonFormat(ByVal flFullName As String) As String
        On Error Resume Next

        Dim str As New StringBuilder
        Dim query As String = String.Empty
        Dim dtdata As New DataTable
        Dim dvdata As New DataView
        Dim flgOk As Boolean = False
        Dim dtNILRATED As New DataTable
        dtNILRATED.Columns.Add("description")
        dtNILRATED.Columns.Add("NilRtSpl")
        dtNILRATED.Columns.Add("totalExmptSpl")
        dtNILRATED.Columns.Add("totalNonGstSpl")

        Dim invTyp As String
        Using oconn As New System.Data.OleDb.OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" + flFullName + ";Extended Properties=Excel 12.0;")

            query = "select * from [exemp$]  where [Summary For Nil rated, exempted and non GST outward supplies (8)] <> ''"

            Using cmd As New System.Data.OleDb.OleDbDataAdapter(query, oconn)
                cmd.Fill(dtdata)

                If dtdata.Rows.Count > 0 Then
                    For j As Integer = 0 To 3
                        dtdata.Columns(j).ColumnName = dtNILRATED.Columns(j).ColumnName
                    Next
                    dvdata = dtdata.DefaultView
                End If

            End Using
        End Using

        invTyp = String.Empty
        ' Unlike the other builders, an empty sheet does not return early; with no rows flgOk
        ' stays False and "" is returned.
        If dtdata.Rows.Count > 0 Then
            str.Append("""nil"":{")
            str.Append("""inv"":[")
            For i As Integer = 1 To dtdata.Rows.Count - 1
                str.Append("{")

                ' The four descriptions map to INTRB2B, INTRAB2B, INTRB2C and INTRAB2C, compared
                ' with = against the texts exactly as written here.
                If dtdata.Rows(i)("description") = "Inter-State supplies to registered persons" Then
                    invTyp = "INTRB2B"
                ElseIf dtdata.Rows(i)("description") = "Intra-State supplies to registered persons" Then
                    invTyp = "INTRAB2B"
                ElseIf dtdata.Rows(i)("description") = "Inter-State supplies to unregistered persons" Then
                    invTyp = "INTRB2C"
                ElseIf dtdata.Rows(i)("description") = "Intra-State supplies to unregistered persons" Then
                    invTyp = "INTRAB2C"
                End If


                str.Append("""sply_ty"":""" & invTyp & """,")
                str.Append("""expt_amt"":" & Val(dtdata.Rows(i)("totalExmptSpl").ToString()) & ",")
                str.Append("""nil_amt"":" & Val(dtdata.Rows(i)("NilRtSpl").ToString()) & ",")
                str.Append("""ngsup_amt"":" + Val(dtdata.Rows(i)("totalNonGstSpl").ToString()).ToString & Nothing)
                ' i <= Count - 2 puts a comma after every row except the last.
                If i <= dtdata.Rows.Count - 2 Then
                    str.Append("},")
                Else
                    str.Append("}")
                End If

                flgOk = True
            Next
            str.Append("]")
            str.Append("}")

        End If

        If Not flgOk Then
            Return ""
        Else
            Return str.ToString
        End If
    End Function

    ''' <summary>
    ''' Same as dmNILRATEDjsonFormat, except that the two inter-state descriptions map to INTERB2B
    ''' and INTERB2C.
    ''' </summary>
    Private Function dmNILRATEDjsonFormat_madhavsiroriginal(ByVal flFullName As String) As String
        On Error Resume Next

        Dim str As New StringBuilder
        Dim query As String = String.Empty
        Dim dtdata As New DataTable
        Dim dvdata As New DataView
        Dim flgOk As Boolean = False
        Dim dtNILRATED As New DataTable
        dtNILRATED.Columns.Add("description")
        dtNILRATED.Columns.Add("NilRtSpl")
        dtNILRATED.Columns.Add("totalExmptSpl")
        dtNILRATED.Columns.Add("totalNonGstSpl")

        Dim invTyp As String
        Using oconn As New System.Data.OleDb.OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" + flFullName + ";Extended Properties=Excel 12.0;")

            query = "select * from [exemp$]  where [Summary For Nil rated, exempted and non GST outward supplies (8)] <> ''"

            Using cmd As New System.Data.OleDb.OleDbDataAdapter(query, oconn)
                cmd.Fill(dtdata)

                If dtdata.Rows.Count > 0 Then
                    For j As Integer = 0 To 3
                        dtdata.Columns(j).ColumnName = dtNILRATED.Columns(j).ColumnName
                    Next
                    dvdata = dtdata.DefaultView
                End If

            End Using
        End Using

        invTyp = String.Empty
        If dtdata.Rows.Count > 0 Then
            str.Append("""nil"":{")
            str.Append("""inv"":[")
            For i As Integer = 1 To dtdata.Rows.Count - 1
                str.Append("{")

                If dtdata.Rows(i)("description") = "Inter-State supplies to registered persons" Then
                    invTyp = "INTERB2B"
                ElseIf dtdata.Rows(i)("description") = "Intra-State supplies to registered persons" Then
                    invTyp = "INTRAB2B"
                ElseIf dtdata.Rows(i)("description") = "Inter-State supplies to unregistered persons" Then
                    invTyp = "INTERB2C"
                ElseIf dtdata.Rows(i)("description") = "Intra-State supplies to unregistered persons" Then
                    invTyp = "INTRAB2C"
                End If


                str.Append("""sply_ty"":""" & invTyp & """,")
                str.Append("""expt_amt"":" & Val(dtdata.Rows(i)("totalExmptSpl").ToString()) & ",")
                str.Append("""nil_amt"":" & Val(dtdata.Rows(i)("NilRtSpl").ToString()) & ",")
                str.Append("""ngsup_amt"":" + Val(dtdata.Rows(i)("totalNonGstSpl").ToString()).ToString & Nothing)
                If i <= dtdata.Rows.Count - 2 Then
                    str.Append("},")
                Else
                    str.Append("}")
                End If

                flgOk = True
            Next
            str.Append("]")
            str.Append("}")

        End If

        If Not flgOk Then
            Return ""
        Else
            Return str.ToString
        End If
    End Function
    ''' <summary>
    ''' Builds the cdnr array when ver is blank. Notes are grouped by recipient GSTIN, then by note
    ''' number cno, with one itms entry per sheet line. inv_typ is always R, and tax is split by
    ''' comparing the POS prefix with stateCode as in dmB2BjsonFormat.
    ''' </summary>
    Private Function dmCDNRjsonFormat(ByVal flFullName As String, ByVal stateCode As String) As String
        On Error Resume Next

        Dim dtHeadCDNR As New DataTable
        Dim dtinvNoCDNR As New DataTable
        Dim dvHeadCDNR As New DataView
        Dim dr() As DataRow
        Dim str As New StringBuilder
        Dim d() As DataRow
        Dim qry As String
        Dim dtData As New DataTable

        Dim flgOk As Boolean = False
        Dim dtCDNR As New DataTable
        dtCDNR.Columns.Add("gstno")
        dtCDNR.Columns.Add("recName")
        dtCDNR.Columns.Add("cno")
        dtCDNR.Columns.Add("cdate")
        dtCDNR.Columns.Add("DocType")
        dtCDNR.Columns.Add("Pos")
        dtCDNR.Columns.Add("rchrg")
        dtCDNR.Columns.Add("inv_typ")
        dtCDNR.Columns.Add("invAmt")
        dtCDNR.Columns.Add("AppTaxRate")
        dtCDNR.Columns.Add("rate")
        dtCDNR.Columns.Add("taxVal")
        dtCDNR.Columns.Add("cessAmt")

        Using oconn As New System.Data.OleDb.OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" + flFullName + ";Extended Properties=Excel 12.0;")
            qry = "select * from [cdnr$] where [Summary For CDNR(9B)] <> ''"
            Using cmd As New System.Data.OleDb.OleDbDataAdapter(qry, oconn)
                cmd.Fill(dtData)
                ' Columns are renamed before the row count is checked. No rows are dropped, so the
                ' grouping loop skips leading values instead.
                For i As Integer = 0 To 12
                    dtData.Columns(i).ColumnName = dtCDNR.Columns(i).ColumnName
                Next
                If dtData.Rows.Count > 0 Then
                    dvHeadCDNR = dtData.DefaultView
                End If

            End Using
        End Using

        If dtData.Rows.Count = 0 Then Return ""

        dtHeadCDNR = dvHeadCDNR.ToTable(True, "gstno")
        dtinvNoCDNR = dvHeadCDNR.ToTable(True, "gstno", "cno")

        str.Append("""cdnr"":[")
        ' Starting at 3 skips the first three distinct gstno values, which ToTable lists in the
        ' order the rows were read.
        For i As Integer = 3 To dtHeadCDNR.Rows.Count - 1


            dr = dtinvNoCDNR.Select("gstno='" & dtHeadCDNR.Rows(i)("gstno") & "'")
            str.Append("{")
            str.Append("""ctin"":""" & dr(0)("gstno").ToString & """,")
            str.Append("""nt"":[")
            For j As Integer = 0 To dr.Length - 1
                ' Lines are fetched by cno alone; d(0) supplies the note's date, type, value, POS
                ' and reverse-charge fields.
                d = dtData.Select("cno='" & dr(j)("cno") & "'")
                str.Append("{")
                str.Append("""nt_num"":""" & d(0)("cno").ToString & """,")
                str.Append("""nt_dt"":""" & Format(CDate(d(0)("cdate")), "dd-MM-yyyy") & """,")
                str.Append("""ntty"":""" & d(0)("DocType").ToString & """,")
                ' val and ntty are copied from the cells as text; nt_dt goes through CDate and is
                ' written as dd-MM-yyyy.
                str.Append("""val"":" & d(0)("invAmt").ToString & ",")
                str.Append("""pos"":""" + Mid(d(0)("pos").ToString, 1, 2) & """,")
                str.Append("""rchrg"":""" + d(0)("rchrg").ToString & """,")
                str.Append("""inv_typ"":""R"",")
                str.Append("""itms"":[")
                Dim count As Integer = 0
                For Each row As DataRow In d
                    str.Append("{")
                    If row("rate") = 5 Then
                        str.Append("""num"":501,")
                    ElseIf row("rate") = 12 Then
                        str.Append("""num"":1201,")
                    ElseIf row("rate") = 18 Then
                        str.Append("""num"":1801,")
                    ElseIf row("rate") = 28 Then
                        str.Append("""num"":2801,")
                    End If
                    str.Append("""itm_det"":{")
                    str.Append("""txval"":" & row("taxVal") & ",")
                    str.Append("""rt"":" & row("rate") & ",")
                    If stateCode = Mid(d(0)("pos").ToString, 1, 2) Then
                        Dim igstAmt, camt, samt As Double
                        igstAmt = Val(row("taxVal")) * Val(row("rate") / 2) / 100
                        igstAmt = Format(igstAmt, "#######0.00")
                        camt = igstAmt
                        samt = igstAmt
                        str.Append("""camt"":" & camt & ",")
                        str.Append("""samt"":" & samt & ",")
                    Else
                        Dim igstAmt As Double
                        igstAmt = Val(row("taxVal")) * Val(row("rate")) / 100
                        igstAmt = Format(igstAmt, "#######0.00")
                        Dim camt As Double = igstAmt
                        str.Append("""iamt"":" & camt & ",")

                    End If

                    str.Append("""csamt"":" & Val(row("cessAmt").ToString()))
                    str.Append("}}")
                    If count < d.Length - 1 Then
                        str.Append(",")
                    End If
                    count += 1
                    flgOk = True
                Next
                str.Append("]}")
                If j < dr.Length - 1 Then
                    str.Append(",")
                End If
            Next
            str.Append("]")
            If i < dtHeadCDNR.Rows.Count - 1 Then
                str.Append("},")
            Else
                str.Append("}")
            End If
        Next
        str.Append("]")

        If Not flgOk Then
            Return ""
        Else
            Return str.ToString
        End If
    End Function

    ''' <summary>
    ''' Used for any non-blank ver. There is no On Error Resume Next here, unlike the other section
    ''' builders. A bad date or a missing column raises to pmsGenerateGstr1Json, which has no
    ''' handler around this call.
    ''' </summary>
    Private Function dmCDNRjsonFormat_Vr1_5(ByVal flFullName As String, ByVal stateCode As String) As String
        Dim str As New StringBuilder
        Dim dtHeadCDNR As New DataTable
        Dim dtinvNoCDNR As New DataTable
        Dim dvHeadCDNR As New DataView
        Dim dr() As DataRow
        Dim d() As DataRow
        Dim qry As String
        Dim dtData As New DataTable
        Dim flgOk As Boolean = False
        Dim dtCDNR As New DataTable

        dtCDNR.Columns.Add("gstno")
        dtCDNR.Columns.Add("recName")
        dtCDNR.Columns.Add("invNo")
        dtCDNR.Columns.Add("invDate")
        dtCDNR.Columns.Add("DocType")
        dtCDNR.Columns.Add("Pos")
        dtCDNR.Columns.Add("rchrg")
        dtCDNR.Columns.Add("inv_typ")
        dtCDNR.Columns.Add("invAmt")
        dtCDNR.Columns.Add("AppTaxRate")
        dtCDNR.Columns.Add("rate")
        dtCDNR.Columns.Add("taxVal")
        dtCDNR.Columns.Add("cessAmt")

        Using oconn As New System.Data.OleDb.OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" + flFullName + ";Extended Properties=Excel 12.0;")
            qry = "select * from [cdnr$] where [Summary For CDNR(9B)] <> ''"
            Using cmd As New System.Data.OleDb.OleDbDataAdapter(qry, oconn)
                cmd.Fill(dtData)
                ' The sheet without registered-party credit has 14 columns: the invoice number and
                ' date before the note's, Pre GST last, and no reverse charge or supply type.
                If dtData.Columns.Count = 14 Then
                    ' Removing 13, 3 and 2 in that order keeps the lower indexes valid. With the
                    ' two columns added, the table is back to 13 columns to match dtCDNR. Every
                    ' row gets rchrg N from the column expression, and inv_typ stays empty, which
                    ' GetNoteSupplyType turns into R.
                    dtData.Columns.RemoveAt(13) : dtData.Columns.RemoveAt(3) : dtData.Columns.RemoveAt(2)
                    dtData.Columns.Add("rchrg", GetType(String), "'N'").SetOrdinal(6)
                    dtData.Columns.Add("inv_typ").SetOrdinal(7)
                End If

                ' The first three rows are dropped highest index first, as in the b2b builders, so
                ' grouping starts at the first note line.
                If dtData.Rows.Count > 1 Then
                    dtData.Rows.RemoveAt(2)
                    dtData.Rows.RemoveAt(1)
                    dtData.Rows.RemoveAt(0)
                End If

                ' The loop runs over every sheet column, so the sheet may have at most the 13
                ' names held in dtCDNR.
                For i As Integer = 0 To dtData.Columns.Count - 1
                    dtData.Columns(i).ColumnName = dtCDNR.Columns(i).ColumnName
                Next

                If dtData.Rows.Count > 0 Then
                    dvHeadCDNR = dtData.DefaultView
                End If
            End Using
        End Using

        If dtData.Rows.Count = 0 Then Return ""

        dtHeadCDNR = dvHeadCDNR.ToTable(True, "gstno")
        ' In this table the note number and date sit in the columns named invNo and invDate; they
        ' are written below as nt_num and nt_dt.
        dtinvNoCDNR = dvHeadCDNR.ToTable(True, "gstno", "invNo")

        str.Append("""cdnr"":[")

        For i As Integer = 0 To dtHeadCDNR.Rows.Count - 1
            dr = dtinvNoCDNR.Select("gstno='" & dtHeadCDNR.Rows(i)("gstno") & "'")

            str.Append("{")
            str.Append("""ctin"":""" & dr(0)("gstno").ToString & """,")
            str.Append("""nt"":[")

            For j As Integer = 0 To dr.Length - 1
                d = dtData.Select("invNo='" & dr(j)("invNo") & "'")

                str.Append("{")
                str.Append("""nt_num"":""" & d(0)("invNo").ToString & """,")
                str.Append("""nt_dt"":""" & Format(CDate(d(0)("invDate")), "dd-MM-yyyy") & """,")
                str.Append("""ntty"":""" & d(0)("DocType").ToString & """,")
                str.Append("""val"":" & d(0)("invAmt").ToString & ",")

                ' pos is the text before the first '-', trimmed, so '27 - Name' gives '27' and a
                ' cell without '-' is written whole. The home-state test below still uses the
                ' first two characters.
                Dim pos As String = d(0)("Pos").ToString
                Dim parts() As String = pos.Split(New Char() {"-"c})
                Dim action As String = parts(0).Trim()

                str.Append("""pos"":""" & action & """,")
                str.Append("""rchrg"":""" + d(0)("rchrg").ToString & """,")

                ' A blank inv_typ, as produced for the 14-column layout, yields R, so those notes
                ' can still take the camt and samt split.
                Dim invTyp As String = d(0)("inv_typ").ToString.ToUpper
                Dim note_supplyTyp As String = GetNoteSupplyType(invTyp)

                str.Append("""inv_typ"":""" & note_supplyTyp & """,")
                str.Append("""itms"":[")
                Dim count As Integer = 0
                For Each row As DataRow In d
                    str.Append("{")
                    ' Rate 0 maps to num 1 here, in addition to the four rates handled by
                    ' dmCDNRjsonFormat.
                    If row("rate") = 0 Then
                        str.Append("""num"":1,")
                    ElseIf row("rate") = 5 Then
                        str.Append("""num"":501,")
                    ElseIf row("rate") = 12 Then
                        str.Append("""num"":1201,")
                    ElseIf row("rate") = 18 Then
                        str.Append("""num"":1801,")
                    ElseIf row("rate") = 28 Then
                        str.Append("""num"":2801,")
                    End If

                    str.Append("""itm_det"":{")
                    str.Append("""txval"":" & row("taxVal") & ",")
                    str.Append("""rt"":" & row("rate") & ",")

                    ' Same condition as dmB2BjsonFormat_VR1_9: the split needs both a home-state
                    ' POS and an R or DE type. A home-state SEWOP note of 500 at 12% is written as
                    ' iamt 60.
                    If stateCode = Mid(d(0)("Pos").ToString, 1, 2) And (note_supplyTyp = "R" Or note_supplyTyp = "DE") Then

                        Dim igstAmt As Double

                        igstAmt = Val(row("taxVal")) * Val(row("rate") / 2) / 100
                        igstAmt = Format(igstAmt, "#######0.##")

                        Dim camt As Double = igstAmt
                        Dim samt As Double = igstAmt

                        str.Append("""camt"":" & camt & ",")
                        str.Append("""samt"":" & samt & ",")

                    Else

                        Dim igstAmt As Double
                        igstAmt = Val(row("taxVal")) * Val(row("rate")) / 100
                        igstAmt = Format(igstAmt, "#######0.##")

                        Dim camt As Double = igstAmt

                        str.Append("""iamt"":" & camt & ",")
                    End If

                    str.Append("""csamt"":" & Val(row("cessAmt").ToString()))
                    str.Append("}}")

                    If count < d.Length - 1 Then
                        str.Append(",")
                    End If
                    count += 1
                    flgOk = True
                Next

                str.Append("]}")
                If j < dr.Length - 1 Then
                    str.Append(",")
                End If
            Next

            str.Append("]")
            If i < dtHeadCDNR.Rows.Count - 1 Then
                str.Append("},")
            Else
                str.Append("}")
            End If
        Next

        str.Append("]")

        If Not flgOk Then
            Return ""
        Else
            Return str.ToString
        End If
    End Function

    ''' <summary>
    ''' Maps the sheet's invoice or note type text to the short codes written as inv_typ. Matching
    ''' trims and upper-cases first, so ' Deemed Exp ' gives DE. Nothing, blank and any unknown text
    ''' give R, so callers always get a non-empty code.
    ''' </summary>
    Public Function GetNoteSupplyType(SEZTYPE As String) As String
        Dim note_SEZTYPE As String = ""

        If String.IsNullOrWhiteSpace(SEZTYPE) Then
            Return "R"
        Else
            Select Case SEZTYPE.Trim().ToUpper()
                Case "REGULAR B2B"
                    note_SEZTYPE = "R"
                Case "SEZ SUPPLIES WITHOUT PAYMENT"
                    note_SEZTYPE = "SEWOP"
                Case "DEEMED EXP"
                    note_SEZTYPE = "DE"
                Case "SEZ SUPPLIES WITH PAYMENT"
                    note_SEZTYPE = "SEWP"
                Case "INTRA-STATE SUPPLIES ATTRACTING IGST"
                    note_SEZTYPE = "CBW"
                Case Else ' For Any Other Type of SOURCTYPE 
                    note_SEZTYPE = "R"
            End Select
        End If
        Return note_SEZTYPE
    End Function

    ''' <summary>
    ''' Shape that HSN.json is deserialized into: an object whose data array holds entries.
    ''' getHSNDesc compares each entry's c with the code sought and returns that entry's n.
    ''' </summary>
    Public Class Root
        Public Property data As List(Of Item)
    End Class

    Public Class Item
        Public Property c As String
        Public Property n As String
    End Class

    ''' <summary>
    ''' Returns the description for an HSN code from HSN.json, or "" when the code is BLANK, blank
    ''' or not found, or when anything fails. It reads the copy under OPERATION, refreshed from the
    ''' file beside the executable when that one is newer. The whole file is read and parsed on
    ''' every call, once per coded row in dmHSNjsonFormat.
    ''' </summary>
    Public Function getHSNDesc(ByVal searchCode As String) As String
        Dim objError As New clsPmsErrorLog
        If searchCode = "BLANK" Then Return "" ' This Scenario Is From GSTR Offline Utility Called
        If String.IsNullOrWhiteSpace(searchCode) Then Return ""
        Try
            Dim operationJsonPath As String = IO.Path.Combine(Application.StartupPath, "HSN.json")
            Dim sourceJsonPath As String = IO.Path.Combine(Application.StartupPath, "OPERATION\HSN.json")

            ' If the OPERATION copy is missing, it is created from the file beside the executable.
            ' If both are missing, the exception thrown is caught below and "" is returned after
            ' logging.
            If Not IO.File.Exists(sourceJsonPath) Then
                If Not IO.File.Exists(operationJsonPath) Then
                    Throw New ApplicationException("HSN.json file is missing in source path")
                End If
                IO.File.Copy(operationJsonPath, sourceJsonPath, True)
            Else
                ' sourceInfo reads operationJsonPath, the file beside the executable, and
                ' OperationInfo reads the OPERATION copy; a later creation time on the former
                ' triggers the refresh. For a missing file, FileInfo reports a fixed early time,
                ' so no copy is attempted.
                Dim sourceInfo As New FileInfo(operationJsonPath)
                Dim OperationInfo As New FileInfo(sourceJsonPath)
                If sourceInfo.CreationTime > OperationInfo.CreationTime Then
                    IO.File.Copy(operationJsonPath, sourceJsonPath, True)
                End If
            End If

            Dim json As String = System.IO.File.ReadAllText(sourceJsonPath)
            Dim hsnRoot As Root = JsonConvert.DeserializeObject(Of Root)(json)

            ' The code is matched against c exactly, with no trimming on either side; the first
            ' matching entry wins.
            Dim hsnItem = hsnRoot.data.FirstOrDefault(Function(x) x.c = searchCode)

            If hsnItem IsNot Nothing Then
                Return hsnItem.n.Trim()
            Else
                Return ""
            End If

        Catch ex As Exception
            ' Failures are logged through clsPmsErrorLog under the label shown, and the caller
            ' sees an empty description.
            objError.pmsRuntimeExceptionTracker(Err, "dmGenerateExcelforOfflineItility", True)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Builds the cdnur array for the 10-column sheet layout. It is called when ver is blank, or
    ''' from dmCDNURjsonFormatVr1_5. Notes are grouped by cno alone, and each is written with typ
    ''' B2CL and its lines as itms.
    ''' </summary>
    Private Function dmCDNURjsonFormat(ByVal flFullName As String, ByVal stateCode As Int32) As String
        On Error Resume Next

        Dim dtHeadCDNUR As New DataTable
        Dim dtinvNoCDNUR As New DataTable
        Dim dvHeadCDNUR As New DataView
        Dim dr() As DataRow
        Dim str As New StringBuilder
        Dim d() As DataRow
        Dim qry As String
        Dim flgOk As Boolean = False
        Dim dtData As New DataTable
        Dim dtCDNUR As New DataTable
        dtCDNUR.Columns.Add("Urtype")
        dtCDNUR.Columns.Add("cno")
        dtCDNUR.Columns.Add("cdate")
        dtCDNUR.Columns.Add("DocType")
        dtCDNUR.Columns.Add("pos")
        dtCDNUR.Columns.Add("invAmt")
        dtCDNUR.Columns.Add("AppTaxRate")
        dtCDNUR.Columns.Add("Rate")
        dtCDNUR.Columns.Add("taxVal")
        dtCDNUR.Columns.Add("cessAmt")


        Using oconn As New System.Data.OleDb.OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" + flFullName + ";Extended Properties=Excel 12.0;")
            qry = "select * from [cdnur$] where [Summary For CDNUR(9B)] <> ''"
            Using cmd As New System.Data.OleDb.OleDbDataAdapter(qry, oconn)
                cmd.Fill(dtData)
                If dtData.Rows.Count > 0 Then
                    For i As Integer = 0 To 9
                        dtData.Columns(i).ColumnName = dtCDNUR.Columns(i).ColumnName
                    Next
                    dvHeadCDNUR = dtData.DefaultView
                End If
            End Using
        End Using
        If dtData.Rows.Count = 0 Then Return ""

        dvHeadCDNUR = dtData.DefaultView
        dtHeadCDNUR = dvHeadCDNUR.ToTable(True, "cno")

        str.Append("""cdnur"":[")


        ' Starting at 1 skips the first distinct cno, the value of the first row read, because
        ' this builder drops no rows.
        For i As Integer = 1 To dtHeadCDNUR.Rows.Count - 1

            ' dr and d select the same rows; dr only supplies the line count used for separators.
            dr = dtData.Select("cno='" & dtHeadCDNUR.Rows(i)("cno") & "'")
            d = dtData.Select("cno='" & dtHeadCDNUR.Rows(i)("cno") & "'")
            str.Append("{")
            str.Append("""nt_num"":""" & d(0)("cno").ToString & """,")
            str.Append("""nt_dt"":""" & Format(CDate(d(0)("cdate")), "dd-MM-yyyy") & """,")
            str.Append("""ntty"":""" & d(0)("DocType").ToString & """,")
            str.Append("""val"":" & d(0)("invAmt").ToString & ",")
            str.Append("""typ"":""B2CL"",")
            str.Append("""pos"":""" + Mid(d(0)("pos").ToString, 1, 2) & """,")
            str.Append("""itms"":[")
            Dim count As Integer = 0
            For Each row As DataRow In d
                str.Append("{")
                If row("rate") = 5 Then
                    str.Append("""num"":501,")
                ElseIf row("rate") = 12 Then
                    str.Append("""num"":1201,")
                ElseIf row("rate") = 18 Then
                    str.Append("""num"":1801,")
                ElseIf row("rate") = 28 Then
                    str.Append("""num"":2801,")
                End If
                str.Append("""itm_det"":{")
                str.Append("""txval"":" & row("taxVal") & ",")
                str.Append("""rt"":" & row("rate") & ",")

                ' Both halves are computed first. When the POS prefix differs from stateCode they
                ' are discarded and the full rate is written as iamt. For example, taxVal 2000 at
                ' 5% gives camt and samt 50 at home, or iamt 100 elsewhere.
                Dim camt, samt, igstAmt As Double

                igstAmt = Val(row("taxVal")) * Val(row("rate") / 2) / 100
                igstAmt = Format(igstAmt, "#######0.00")

                camt = igstAmt
                samt = igstAmt
                If stateCode <> Mid(d(0)("pos").ToString, 1, 2) Then
                    igstAmt = Val(row("taxVal")) * Val(row("rate")) / 100
                    igstAmt = Format(igstAmt, "#######0.00")

                    str.Append("""iamt"":" & igstAmt & ",")
                Else
                    str.Append("""camt"":" & camt & ",")
                    str.Append("""samt"":" & samt & ",")
                End If
                str.Append("""csamt"":" & Val(row("cessAmt").ToString()))
                str.Append("}")
                count += 1

                str.Append("}")
                ' count has already been incremented, so count < dr.Length holds for every line
                ' but the last.
                If count < dr.Length Then
                    str.Append(",")
                End If

                flgOk = True
            Next

            str.Append("]")
            If i < dtHeadCDNUR.Rows.Count - 1 Then
                str.Append("},")
            Else
                str.Append("}")
            End If
        Next
        str.Append("]")

        If Not flgOk Then
            Return ""
        Else
            Return str.ToString
        End If
    End Function

    ''' <summary>
    ''' Builds "cdnur" for any non-blank ver. It adds inum and idt from invNo and invDate, pgst from
    ''' the PreGst column, and typ "CDNUR". Every line is written as equal camt and samt, with no
    ''' iamt. A sheet of 10 columns, the layout without invoice number, date and Pre GST, is
    ''' built by dmCDNURjsonFormat instead.
    ''' </summary>
    Private Function dmCDNURjsonFormatVr1_5(ByVal flFullName As String, ByVal stateCode As Int32) As String
        On Error Resume Next

        Dim dtHeadCDNUR As New DataTable
        Dim dtinvNoCDNUR As New DataTable
        Dim dvHeadCDNUR As New DataView
        Dim dr() As DataRow
        Dim str As New StringBuilder
        Dim d() As DataRow
        Dim qry As String
        Dim flgOk As Boolean = False
        Dim dtData As New DataTable

        Dim dtCDNUR As New DataTable
        dtCDNUR.Columns.Add("Urtype")
        dtCDNUR.Columns.Add("cno")
        dtCDNUR.Columns.Add("cdate")
        dtCDNUR.Columns.Add("DocType")
        dtCDNUR.Columns.Add("invNo")
        dtCDNUR.Columns.Add("invDate")
        dtCDNUR.Columns.Add("pos")
        dtCDNUR.Columns.Add("invAmt")
        dtCDNUR.Columns.Add("AppTaxRate")
        dtCDNUR.Columns.Add("Rate")
        dtCDNUR.Columns.Add("taxVal")
        dtCDNUR.Columns.Add("cessAmt")
        dtCDNUR.Columns.Add("PreGst")


        Using oconn As New System.Data.OleDb.OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" + flFullName + ";Extended Properties=Excel 12.0;")
            qry = "select * from [cdnur$] where [Summary For CDNUR(9B)] <> ''"
            Using cmd As New System.Data.OleDb.OleDbDataAdapter(qry, oconn)
                cmd.Fill(dtData)
                If dtData.Columns.Count = 10 Then Return dmCDNURjsonFormat(flFullName, stateCode)
                If dtData.Rows.Count > 0 Then
                    ' Every sheet column is renamed against the 13 names of dtCDNUR, PreGst
                    ' included.
                    For i As Integer = 0 To dtData.Columns.Count - 1
                        dtData.Columns(i).ColumnName = dtCDNUR.Columns(i).ColumnName
                    Next
                    dvHeadCDNUR = dtData.DefaultView
                End If
            End Using
        End Using
        If dtData.Rows.Count = 0 Then Return ""

        dvHeadCDNUR = dtData.DefaultView
        dtHeadCDNUR = dvHeadCDNUR.ToTable(True, "cno")

        str.Append("""cdnur"":[")


        ' As in dmCDNURjsonFormat, starting at 1 skips the first distinct cno.
        For i As Integer = 1 To dtHeadCDNUR.Rows.Count - 1

            dr = dtData.Select("cno='" & dtHeadCDNUR.Rows(i)("cno") & "'")
            d = dtData.Select("cno='" & dtHeadCDNUR.Rows(i)("cno") & "'")
            str.Append("{")
            str.Append("""nt_num"":""" & d(0)("cno").ToString & """,")
            str.Append("""nt_dt"":""" & Format(CDate(d(0)("cdate")), "dd-MM-yyyy") & """,")
            ' invno and invdate are written here in a different case from the declared invNo and
            ' invDate. DataRow name lookup ignores case when there is no exact match, so the same
            ' columns are read.
            str.Append("""inum"":""" & d(0)("invno").ToString & """,")
            str.Append("""ntty"":""" & d(0)("DocType").ToString & """,")
            str.Append("""idt"":""" & Format(CDate(d(0)("invdate")), "dd-MM-yyyy") & """,")
            str.Append("""val"":" & d(0)("invAmt").ToString & ",")
            ' pgst is copied from the PreGst cell as text, inside quotes.
            str.Append("""pgst"":""" & d(0)("PreGst").ToString & """,")
            str.Append("""typ"":""CDNUR"",")
            str.Append("""itms"":[")
            Dim count As Integer = 0
            For Each row As DataRow In d
                str.Append("{")
                If row("rate") = 5 Then
                    str.Append("""num"":501,")
                ElseIf row("rate") = 12 Then
                    str.Append("""num"":1201,")
                ElseIf row("rate") = 18 Then
                    str.Append("""num"":1801,")
                ElseIf row("rate") = 28 Then
                    str.Append("""num"":2801,")
                End If
                str.Append("""itm_det"":{")
                str.Append("""txval"":" & row("taxVal") & ",")
                str.Append("""rt"":" & row("rate") & ",")

                Dim camt, samt, igstAmt As Double

                ' For example, taxVal 1000 at rate 12 writes camt 60 and samt 60, whatever the
                ' POS.
                igstAmt = Val(row("taxVal")) * Val(row("rate") / 2) / 100
                igstAmt = Format(igstAmt, "#######0.##")
                camt = igstAmt
                samt = igstAmt

                str.Append("""camt"":" & camt & ",")
                str.Append("""samt"":" & samt & ",")

                str.Append("""csamt"":" & Val(row("cessAmt").ToString()))
                str.Append("}")
                count += 1

                str.Append("}")
                If count < dr.Length Then
                    str.Append(",")
                End If

                flgOk = True

            Next
            str.Append("]")

            If i < dtHeadCDNUR.Rows.Count - 1 Then
                str.Append("},")
            Else
                str.Append("}")
            End If
        Next

        str.Append("]")

        If Not flgOk Then
            Return ""
        Else
            Return str.ToString
        End If
    End Function

    ''' <summary>
    ''' Builds doc_issue from the docs sheet. There is one doc_det entry per nature-of-document text
    ''' that has at least one row with a to-serial, and each entry carries its serial ranges as
    ''' numbered docs.
    ''' </summary>
    Private Function dmDOCSJsonFormat(ByVal flFullName As String) As String
        On Error Resume Next

        Dim dtNatDoc As New DataTable
        Dim dtSlno As New DataTable
        Dim dvNatDoc As New DataView
        Dim qry As String
        Dim dtData As New DataTable
        Dim d() As DataRow
        Dim str As New StringBuilder
        Dim flgOk As Boolean = False
        Dim dtDocs As New DataTable

        dtDocs.Columns.Add("NatureDoc")
        dtDocs.Columns.Add("srfrom")
        dtDocs.Columns.Add("srto")
        dtDocs.Columns.Add("total")
        dtDocs.Columns.Add("cancelled")

        Using oconn As New System.Data.OleDb.OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" + flFullName + ";Extended Properties=Excel 12.0;")
            qry = "select * from [docs$] where [Summary of documents issued during the tax period (13)] <> ''"
            Using cmd As New System.Data.OleDb.OleDbDataAdapter(qry, oconn)
                cmd.Fill(dtData)
                If dtData.Rows.Count > 0 Then
                    For i As Integer = 0 To 4
                        dtData.Columns(i).ColumnName = dtDocs.Columns(i).ColumnName
                    Next
                    dvNatDoc = dtData.DefaultView
                End If
            End Using
        End Using

        If dtData.Rows.Count = 0 Then Return ""

        dtNatDoc = dvNatDoc.ToTable(True, "NatureDoc")
        Dim slNo As Integer = 0              ' Start serial number from 0
        str.Append("""doc_issue"":{")
        str.Append("""doc_det"":[")
        ' Starting at 1 skips the first distinct NatureDoc value, the one from the first row read.
        For i As Integer = 1 To dtNatDoc.Rows.Count - 1
            ' Apostrophes in the nature text are doubled so the filter string stays valid; rows
            ' with no srto value are left out.
            d = dtData.Select("NatureDoc='" & dtNatDoc.Rows(i)("NatureDoc").ToString.Replace("'", "''") & "' AND srto IS NOT NULL")
            If d.Length = 0 Then
                ' Skip this item
                If str.Length > 0 AndAlso str.Chars(str.Length - 1) = ","c Then
                    str.Remove(str.Length - 1, 1)   ' Remove the comma
                End If
            Else
                ' The comma goes before every written entry but the first, keyed on slNo, so
                ' natures skipped above leave no empty slot and no stray comma.
                If slNo > 0 Then
                    str.Append(",")    ' Add a comma before the next entry
                End If
                str.Append("{")
                ' doc_num comes from comparing the upper-cased nature with twelve fixed texts,
                ' spelled exactly as written here; text that matches none writes the entry without
                ' doc_num.
                If dtNatDoc.Rows(i)("NatureDoc").ToString.ToUpper = "INVOICES FOR OUTWARD SUPPLY" Then
                    str.Append("""doc_num"":1,")
                ElseIf dtNatDoc.Rows(i)("NatureDoc").ToString.ToUpper = "DEBIT NOTE" Then
                    str.Append("""doc_num"":4,")
                ElseIf dtNatDoc.Rows(i)("NatureDoc").ToString.ToUpper = "INVOICE FOR INWARD SUPPLY FROM UNREGISTER PERSON" Then
                    str.Append("""doc_num"":2,")
                ElseIf dtNatDoc.Rows(i)("NatureDoc").ToString.ToUpper = "REVISED INVOICE" Then
                    str.Append("""doc_num"":3,")
                ElseIf dtNatDoc.Rows(i)("NatureDoc").ToString.ToUpper = "CREDIT NOTE" Then
                    str.Append("""doc_num"":5,")
                ElseIf dtNatDoc.Rows(i)("NatureDoc").ToString.ToUpper = "RECEIPT VOUCHER" Then
                    str.Append("""doc_num"":6,")
                ElseIf dtNatDoc.Rows(i)("NatureDoc").ToString.ToUpper = "PAYMENT VOUCHER" Then
                    str.Append("""doc_num"":7,")
                ElseIf dtNatDoc.Rows(i)("NatureDoc").ToString.ToUpper = "REFOUND VOUCHER" Then
                    str.Append("""doc_num"":8,")
                ElseIf dtNatDoc.Rows(i)("NatureDoc").ToString.ToUpper = "DELIVERY CHALLAN FOR JOB WORK" Then
                    str.Append("""doc_num"":9,")
                ElseIf dtNatDoc.Rows(i)("NatureDoc").ToString.ToUpper = "DELIVERY FOR SUPPLY ON APPROVAL" Then
                    str.Append("""doc_num"":10,")
                ElseIf dtNatDoc.Rows(i)("NatureDoc").ToString.ToUpper = "DELIVERY CHALLAN IN CASE OF LIQUID GAS" Then
                    str.Append("""doc_num"":11,")
                ElseIf dtNatDoc.Rows(i)("NatureDoc").ToString.ToUpper = "DELIVERY CHALLAN IN CASE OHTER THAN BY WAY OF SUPPLY (EXCLUDING AT S NO.9 TO 11)" Then
                    str.Append("""doc_num"":12,")
                End If

                str.Append("""doc_typ"":""" & dtNatDoc.Rows(i)("NatureDoc").ToString & """,")

                Dim slNoChild As Integer = 1
                str.Append("""docs"":[")
                For Each row As DataRow In d
                    str.Append("{")        ' doc
                    str.Append("""num"":" & slNoChild & ",")
                    ' from and to are written as quoted strings; the & "" adds nothing.
                    str.Append("""from"":""" & row("srfrom") & "" & """" & ",")
                    str.Append("""to"":""" & row("srto") & "" & """" & ",")
                    str.Append("""totnum"":" & Val(row("total").ToString()) & ",")
                    str.Append("""cancel"":" & Val(row("cancelled").ToString()) & ",")
                    ' net_issue is total minus cancelled, both through Val; for example, total 120
                    ' and cancelled 3 give 117.
                    Dim netIss As Decimal = CDec(Val(row("total").ToString()) - Val(row("cancelled").ToString()))
                    str.Append("""net_issue"":" & netIss)
                    str.Append("}")          ' close doc
                    If slNoChild - 1 < d.Length - 1 Then            ' -1 from slno child as child serial number is pre-incremented
                        str.Append(",")      ' Add a comma before incrementing serial number
                    End If
                    slNoChild += 1
                    flgOk = True
                Next
                str.Append("]")
                str.Append("}")
                slNo += 1              ' Increment the serial number
            End If
        Next
        str.Append("]")
        str.Append("}")
        If Not flgOk Then
            Return ""
        Else
            Return str.ToString
        End If
    End Function

    ''' <summary>
    ''' Builds the at array for advances received. Rows are grouped by the full POS cell text, and
    ''' each group becomes one entry with sply_ty INTRA or INTER and one item per row, ad_amt taken
    ''' from the GAR column.
    ''' </summary>
    Private Function dmATJsonFormat(ByVal flFullName As String, ByVal stateCode As Int32) As String
        On Error Resume Next

        Dim dtATHead As New DataTable
        Dim dtPOS As New DataTable
        Dim dvATHead As New DataView
        Dim Str As New StringBuilder
        Dim qry As String = String.Empty
        Dim dtData As New DataTable
        Dim strATHead As String = String.Empty
        Dim dr() As DataRow
        Dim i As Integer
        Dim camt As Double
        Dim samt As Double
        Dim csamt As Double
        Dim flgOK As Boolean = False
        Dim dtAT As New DataTable

        dtAT.Columns.Add("pos")
        dtAT.Columns.Add("AppTaxRate")
        dtAT.Columns.Add("rate")
        dtAT.Columns.Add("GAR")
        dtAT.Columns.Add("cessAmt")

        Using oconn As New OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" + flFullName + ";Extended Properties=Excel 12.0;")
            strATHead = "select  * from [at$] where [Summary For Advance Received (11B)] <> ''"

            Using cmd As New OleDbDataAdapter(strATHead, oconn)
                cmd.Fill(dtData)
                If dtData.Rows.Count > 0 Then
                    For i = 0 To 4
                        dtData.Columns(i).ColumnName = dtAT.Columns(i).ColumnName
                    Next

                    dvATHead = dtData.DefaultView
                End If
            End Using
        End Using

        If dtData.Rows.Count = 0 Then Return ""
        dtATHead = dvATHead.ToTable(True, "pos")
        Str.Append("""at"":[")
        ' Starting at 1 skips the first distinct pos value, as in the other builders that drop no
        ' rows.
        For j = 1 To dtATHead.Rows.Count - 1

            ' Rows are selected by the full POS text, while pos and the home-state test use only
            ' its first two characters. Two different texts with the same prefix therefore give
            ' two entries with the same pos.
            dr = dtData.Select("pos='" & dtATHead.Rows(j)("pos") & "'")

            Str.Append("{")
            Str.Append("""pos"":""" & Mid(dtATHead.Rows(j)("pos"), 1, 2) & """,")
            ' stateCode is an Int32, so the two-character prefix is compared as a number.
            Str.Append("""sply_ty"":""" & IIf(stateCode = Mid(dtATHead.Rows(j)("pos"), 1, 2), "INTRA", "INTER") & """,")
            Str.Append("""itms"":[")
            ' csamt counts the items written for this place of supply.
            csamt = 0

            For Each row As DataRow In dr
                Str.Append("{")
                Str.Append("""ad_amt"":" & Val(row("GAR").ToString()) & ",")
                Str.Append("""rt"":" & row("rate") & ",")

                ' Split as in b2cs: half the rate each to camt and samt in the home state, the
                ' whole rate to iamt otherwise.
                If stateCode = Mid(dtATHead.Rows(j)("pos"), 1, 2) Then
                    ' For example, GAR 10000 at rate 18 gives 900 each as camt and samt at home,
                    ' and iamt 1800 elsewhere.
                    camt = Format(Val(row("GAR").ToString()) * Val(row("rate").ToString()) / 2 / 100, "#######0.##")
                    samt = camt
                    Str.Append("""camt"":" & camt & ",")
                    Str.Append("""samt"":" & samt & ",")
                Else
                    Str.Append("""iamt"":" & Format(Val(row("GAR").ToString()) * Val(row("rate").ToString()) / 100, "#######0.##") & ",")
                End If
                Str.Append("""csamt"":" & Val(row("cessAmt").ToString()))
                Str.Append("}")

                If csamt < dr.Length - 1 Then
                    Str.Append(",")
                End If
                csamt += 1
                flgOK = True
            Next

            Str.Append("]")

            If j < dtATHead.Rows.Count - 1 Then
                Str.Append("},")
            Else
                Str.Append("}")
            End If

        Next
        Str.Append("]")

        If Not flgOK Then
            Return ""
        Else
            Return Str.ToString
        End If
    End Function

    Private Function dmEWAYBILLConsolidatedjsonFormat(ByVal DT As DataTable) As StringBuilder
        On Error Resume Next
        Dim dt_EWAYBILLConsolidate_UserGSTIN As New DataTable
        Dim dt_EWAYBILLConsolidate_InvoiceNo As New DataTable
        Dim dv_EWAYBILLConsolidate As New DataView
        dv_EWAYBILLConsolidate = DT.DefaultView
        dt_EWAYBILLConsolidate_UserGSTIN = dv_EWAYBILLConsolidate.ToTable(True, "gstno")
        dt_EWAYBILLConsolidate_InvoiceNo = dv_EWAYBILLConsolidate.ToTable(True, "gstno", "invNo")
        Dim Str As StringBuilder
        Str.Append("""userGstin"":")
        Str.Append("""vehicleNo"":")
        Str.Append("""transDocNo"":")
        Str.Append("""transDocDate"":")
        Str.Append("""fromPlace"":")
        Str.Append("""transMode"":")
        Str.Append("""fromState"":")
        Str.Append("""tripSheeptEwbBill"":")
        Str.Append("{")
        Str.Append("""ewbno"":")
        Str.Append("}")
        Str.Append("]")
        Str.Append("{")
        Str.Append("""userGstin"":")
        Str.Append("""vehicleNo"":")
        Str.Append("""transDocNo"":")
        Str.Append("""transDocDate"":")
        Str.Append("""fromPlace"":")
        Str.Append("""transMode"":")
        Str.Append("""fromState"":")
        Str.Append("""tripSheeptEwbBill"":")
        Str.Append("[")
        Str.Append("{")
        Str.Append("""ewbno"":")
        Str.Append("}")
        Str.Append("{")
        Str.Append("""ewbno"":")
        Str.Append("}")
        Str.Append("]")
        Dim i As Integer
        If i < dt_EWAYBILLConsolidate_UserGSTIN.Rows.Count - 1 Then
            Str.Append("},")
        Else
            Str.Append("}")
        End If
        Str.Append("]")
        IO.File.WriteAllText(System.Windows.Forms.Application.StartupPath & "\GSTRJSON.json", Str.ToString)

    End Function

    ''' <summary>
    ''' Builds b2cl when ver is blank. Invoices are grouped by POS, then by invoice number, with one
    ''' itms entry per sheet line, and POS is written as its first two characters.
    ''' </summary>
    Private Function dmB2CLjsonFormat(ByVal flFullName As String, ByVal stateCode As Int32) As String
        On Error Resume Next

        Dim dtHeadB2CL As New DataTable
        Dim dtinvNoB2CL As New DataTable
        Dim dvHeadB2CL As New DataView
        Dim dtData As New DataTable
        Dim dr() As DataRow
        Dim d() As DataRow
        Dim str As New StringBuilder
        Dim qry As String
        Dim flgOk As Boolean = False

        Dim dtB2CL As New DataTable
        dtB2CL.Columns.Add("invno")
        dtB2CL.Columns.Add("invDate")
        dtB2CL.Columns.Add("invValue")
        dtB2CL.Columns.Add("POS")
        dtB2CL.Columns.Add("AppTaxRate")
        dtB2CL.Columns.Add("rate")
        dtB2CL.Columns.Add("taxableVal")
        dtB2CL.Columns.Add("cessAmt")
        dtB2CL.Columns.Add("ecomgstNo")

        Using oconn As New System.Data.OleDb.OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" + flFullName + ";Extended Properties=Excel 12.0;")
            ' F4 is the name the provider gives a fourth column whose header cell is empty; the
            ' filter keeps rows where that column is filled.
            qry = "SELECT * FROM [b2cl$] where F4 <> ''"

            Using cmd As New System.Data.OleDb.OleDbDataAdapter(qry, oconn)
                cmd.Fill(dtData)
                For i As Integer = 0 To 8
                    dtData.Columns(i).ColumnName = dtB2CL.Columns(i).ColumnName
                Next
                If dtData.Rows.Count > 0 Then
                    dvHeadB2CL = dtData.DefaultView
                End If
            End Using
        End Using


        If dtData.Rows.Count = 0 Then Return ""
        dvHeadB2CL = dtData.DefaultView
        dtHeadB2CL = dvHeadB2CL.ToTable(True, "pos")
        dtinvNoB2CL = dvHeadB2CL.ToTable(True, "pos", "invNo")

        str.Append("""b2cl"":[")
        ' Starting at 1 skips the first distinct pos value, since no rows were dropped after
        ' reading.
        For i As Integer = 1 To dtHeadB2CL.Rows.Count - 1

            dr = dtinvNoB2CL.Select("pos='" & dtHeadB2CL.Rows(i)("pos") & "'")

            str.Append("{")
            str.Append("""pos"":""" & Mid(dtHeadB2CL.Rows(i)("pos"), 1, 2) & """,")
            str.Append("""inv"":[")
            For j As Integer = 0 To dr.Length - 1
                ' Lines are fetched by invNo alone, so invoice numbers are taken to be unique
                ' across places of supply.
                d = dtData.Select("invNo='" & dr(j)("invNo") & "'")

                str.Append("{")
                str.Append("""inum"":""" & d(0)("invNo").ToString & """,")
                str.Append("""idt"":""" & Format(CDate(d(0)("invDate")), "dd-MM-yyyy") & """,")
                str.Append("""val"":" & d(0)("invValue").ToString & ",")
                str.Append("""itms"":[")
                Dim count As Integer = 0
                For Each row As DataRow In d
                    str.Append("{")

                    If row("rate") = 5 Then
                        str.Append("""num"":501,")
                    ElseIf row("rate") = 12 Then
                        str.Append("""num"":1201,")
                    ElseIf row("rate") = 18 Then
                        str.Append("""num"":1801,")
                    ElseIf row("rate") = 28 Then
                        str.Append("""num"":2801,")
                    End If
                    str.Append("""itm_det"":{")
                    str.Append("""txval"":" & row("taxableVal") & ",")
                    str.Append("""rt"":" & row("rate") & ",")

                    Dim camt, samt, igstAmt As Double
                    ' The split works as in dmCDNURjsonFormat, but the home-state test reads each
                    ' line's own POS cell rather than the group's.
                    igstAmt = Val(row("taxableVal")) * Val(row("rate") / 2) / 100
                    igstAmt = Format(igstAmt, "#######0.00")
                    camt = igstAmt
                    samt = igstAmt
                    If stateCode <> Mid(row("pos").ToString(), 1, 2) Then
                        igstAmt = Val(row("taxableVal")) * Val(row("rate")) / 100
                        igstAmt = Format(igstAmt, "#######0.00")
                        str.Append("""iamt"":" & igstAmt & ",")
                    Else
                        str.Append("""camt"":" & camt & ",")
                        str.Append("""samt"":" & samt & ",")
                    End If
                    str.Append("""csamt"":" & Val(row("cessAmt")))
                    str.Append("}}")

                    If count < d.Length - 1 Then
                        str.Append(",")
                    End If
                    count += 1
                Next

                str.Append("]}")

                If j < dr.Length - 1 Then
                    str.Append(",")
                End If

                flgOk = True
            Next
            str.Append("]")
            If i < dtHeadB2CL.Rows.Count - 1 Then
                str.Append("},")
            Else
                str.Append("}")
            End If
        Next
        str.Append("]")

        If Not flgOk Then
            Return ""
        Else
            Return str.ToString
        End If

    End Function

    ''' <summary>
    ''' Builds b2cl for any non-blank ver. It reads the whole sheet with headers on, renames every
    ''' column to the ten names in dtB2CL, and keeps rows with a non-blank POS. Rate 0 lines get num
    ''' 1, and stateCode is compared as a string with the group's two-character POS.
    ''' </summary>
    Private Function dmB2CLjsonFormat_Vr1_5(ByVal flFullName As String, ByVal stateCode As String) As String
        On Error Resume Next

        Dim dtHeadB2CL As New DataTable
        Dim dtinvNoB2CL As New DataTable
        Dim dvHeadB2CL As New DataView
        Dim dtData As New DataTable
        Dim dr() As DataRow
        Dim d() As DataRow
        Dim str As New StringBuilder
        Dim qry As String
        Dim flgOk As Boolean = False

        Dim dtB2CL As New DataTable
        dtB2CL.Columns.Add("invno")
        dtB2CL.Columns.Add("invDate")
        dtB2CL.Columns.Add("invValue")
        dtB2CL.Columns.Add("POS")
        dtB2CL.Columns.Add("AppTaxRate")
        dtB2CL.Columns.Add("rate")
        dtB2CL.Columns.Add("taxableVal")
        dtB2CL.Columns.Add("cessAmt")
        dtB2CL.Columns.Add("ecomgstNo")
        dtB2CL.Columns.Add("wh")


        Using oconn As New System.Data.OleDb.OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" + flFullName + ";Extended Properties='Excel 12.0;HDR=YES;'")
            qry = "select * from [b2cl$]"

            Using cmd As New System.Data.OleDb.OleDbDataAdapter(qry, oconn)
                cmd.Fill(dtData)
                Dim i As Integer
                For i = 0 To dtData.Columns.Count - 1
                    dtData.Columns(i).ColumnName = dtB2CL.Columns(i).ColumnName
                Next

                If dtData.Rows.Count > 0 Then
                    dvHeadB2CL = dtData.DefaultView
                    ' RowFilter drops rows with a blank POS. ToTable(True) then also keeps one
                    ' copy of rows that are identical in every column, so two identical lines on
                    ' one invoice become one.
                    dvHeadB2CL.RowFilter = "POS <> ''"
                    dtData = dvHeadB2CL.ToTable(True)
                    dvHeadB2CL = dtData.DefaultView
                End If
            End Using
        End Using

        If dtData.Rows.Count = 0 Then Return ""
        dvHeadB2CL = dtData.DefaultView

        dtHeadB2CL = dvHeadB2CL.ToTable(True, "pos")
        dtinvNoB2CL = dvHeadB2CL.ToTable(True, "pos", "invNo")

        str.Append("""b2cl"":[")
        ' Starting at 1 skips the first distinct pos value among the filtered rows.
        For i As Integer = 1 To dtHeadB2CL.Rows.Count - 1

            dr = dtinvNoB2CL.Select("pos='" & dtHeadB2CL.Rows(i)("pos") & "'")

            str.Append("{")
            str.Append("""pos"":""" & Mid(dtHeadB2CL.Rows(i)("pos"), 1, 2) & """,")
            str.Append("""inv"":[")
            For j As Integer = 0 To dr.Length - 1
                d = dtData.Select("invNo='" & dr(j)("invNo") & "'")

                str.Append("{")
                str.Append("""inum"":""" & d(0)("invNo").ToString & """,")
                str.Append("""idt"":""" & Format(CDate(d(0)("invDate")), "dd-MM-yyyy") & """,")
                str.Append("""val"":" & d(0)("invValue").ToString & ",")
                str.Append("""itms"":[")
                Dim count As Integer = 0
                For Each row As DataRow In d
                    str.Append("{")

                    If row("rate") = 0 Then
                        str.Append("""num"":1,")
                    ElseIf row("rate") = 5 Then
                        str.Append("""num"":501,")
                    ElseIf row("rate") = 12 Then
                        str.Append("""num"":1201,")
                    ElseIf row("rate") = 18 Then
                        str.Append("""num"":1801,")
                    ElseIf row("rate") = 28 Then
                        str.Append("""num"":2801,")
                    End If

                    str.Append("""itm_det"":{")
                    str.Append("""txval"":" & row("taxableVal") & ",")
                    str.Append("""rt"":" & row("rate") & ",")
                    ' stateCode is a String here, so the comparison is textual: a state code of
                    ' '7' does not match a POS that starts with '07'.
                    If stateCode <> Mid(dtHeadB2CL.Rows(i)("pos"), 1, 2) Then
                        Dim igstAmt As Double

                        igstAmt = Val(row("taxableVal")) * Val(row("rate")) / 100
                        igstAmt = Format(igstAmt, "#######0.##")

                        Dim camt As Double
                        Dim samt As Double
                        camt = igstAmt
                        samt = igstAmt

                        str.Append("""iamt"":" & camt & ",")
                    Else
                        Dim igstAmt As Double

                        igstAmt = Val(row("taxableVal")) * Val(row("rate") / 2) / 100
                        igstAmt = Format(igstAmt, "#######0.##")

                        Dim camt As Double
                        Dim samt As Double
                        camt = igstAmt
                        samt = igstAmt

                        str.Append("""camt"":" & camt & ",")
                        str.Append("""samt"":" & samt & ",")
                    End If

                    str.Append("""csamt"":" & Val(row("cessAmt")))
                    str.Append("}}")

                    If count < d.Length - 1 Then
                        str.Append(",")
                    End If
                    count += 1
                Next

                str.Append("]}")

                If j < dr.Length - 1 Then
                    str.Append(",")
                End If

                flgOk = True
            Next

            str.Append("]")

            If i < dtHeadB2CL.Rows.Count - 1 Then
                str.Append("},")
            Else
                str.Append("}")
            End If
        Next
        str.Append("]")

        If Not flgOk Then
            Return ""
        Else
            Return str.ToString
        End If

    End Function

    ''' <summary>
    ''' Lets the user pick one .xls or .xlsx file; cancelling the dialog returns Nothing.
    ''' </summary>
    Public Function dmReadExcelFileOfGSTR()
        ' Create OpenFileDialog 
        On Error Resume Next
        Dim objDlg As New OpenFileDialog()
        Dim GSTRPath As String = String.Empty
        Dim fileName As String = String.Empty



        ' Set file extension filters which file you want to select
        ' Add multiple filters by seperating each filter with Pipe
        objDlg.Filter = "Excel 2003(*.xls)|*.xls|Excel 2007(*.xlsx)|*.xlsx"
        objDlg.Multiselect = False
        'Open the dialog
        If objDlg.ShowDialog() = DialogResult.OK Then
            'Retrieves the file name from the specified path.
            fileName = objDlg.SafeFileName
            GSTRPath = objDlg.FileName
        Else
            Return Nothing
        End If
        Dim dtData As DataTable
        If Trim(GSTRPath) <> "" Then
            Dim OlDBconString As String = String.Empty
            Dim sqlQuery As String = String.Empty
            sqlQuery = "select [Summary For HSN(12)] as hsn,NoName as pname,NoName1 as uqc,NoName2 as totalQty,NoName3 as totalVal,NoName4 as taxableVal,NoName5 as igstAmt,NoName6 as cgstAmt,NoName7 as sgstAmt ,NoName8 as cessAmt from [hsn$] where NoName1 <> ''"
            sqlQuery = "select [Summary For B2CS(7)] as b2cs,NoName as pos,NoName1 as appTaxPer ,NoName2 as taxRate,NoName3 as taxVal,NoName4 as cess,NoName5 as ecomGst from [b2cs$] where NoName <> ''"
            sqlQuery = "select [Summary For B2CS(7)] as b2cs,NoName as pos,NoName1 as appTaxPer ,NoName2 as taxRate,NoName3 as taxVal,NoName4 as cess,NoName5 as ecomGst from [b2cs$] where NoName <> ''"
            sqlQuery = "select [Summary For B2CL(5)] as invno,NoName as invDate,NoName1 as invValue ,NoName2 as POS,NoName3 as AppTaxRate,NoName4 as rate,NoName5 as taxableVal,NoName6 as cessAmt,NoName7 as ecomgstNo from [b2cl$] where NoName1 <> ''"
            sqlQuery = "select [Summary For CDNUR(9B)] as gstno,NoName as recName,NoName1 as invNo,NoName2 as invDate,NoName3 as invValue,NoName4 as POS,NoName5 as RVCHR,NoName6 as AppTaxRate,NoName7 as invType ,NoName8 as ecomgstNo,NoName9 as rate,NoName10 as taxableVal ,NoName11 as cessAmt from [cdnur$] where NoName1 <> ''"
            sqlQuery = "select [Summary of documents issued during the tax period (13)] as docs,NoName as pos,NoName1 as appTaxPer ,NoName2 as taxRate,NoName3 as taxVal,NoName4 as cess from [docs$] where NoName <> ''"

            If dtData.Rows.Count > 0 Then
            End If
        End If
    End Function

    ''' <summary>
    ''' Reads the b2b sheet through Excel automation instead of OLE DB. It opens the workbook chosen
    ''' in a file picker, copies columns 1 to 13 of each row from row 5 on into a DataTable, and
    ''' closes the workbook.
    ''' </summary>
    Public Function dmReadExcelFileOfGSTRByLoop() As Object
        ' Create OpenFileDialog 
        On Error Resume Next
        Dim objDlg As New OpenFileDialog()
        Dim GSTRPath As String = String.Empty
        Dim fileName As String = String.Empty



        ' Set file extension filters which file you want to select
        ' Add multiple filters by seperating each filter with Pipe
        objDlg.Filter = "Excel 2003(*.xls)|*.xls|Excel 2007(*.xlsx)|*.xlsx"
        objDlg.Multiselect = False
        'Open the dialog
        If objDlg.ShowDialog() = DialogResult.OK Then
            'Retrieves the file name from the specified path.
            fileName = objDlg.SafeFileName
            GSTRPath = objDlg.FileName
        Else
            Return Nothing
        End If
        '' Instantiate new instance of application
        ''------------------------------------------------------
        Dim dtData As New DataTable
        If Trim(GSTRPath) <> "" Then
            Dim OlDBconString As String = String.Empty
            Dim sqlQuery As String = String.Empty
            Dim excelApp As New Microsoft.Office.Interop.Excel.Application
            ''------------------------------------------------------
            ''for opening workbook
            Dim xlWrkBk As Microsoft.Office.Interop.Excel.Workbook
            xlWrkBk = excelApp.Workbooks.Open(GSTRPath)
            ''------------------------------------------------------
            ''for reading b2b sheet
            Dim XlWrkst As Microsoft.Office.Interop.Excel.Worksheet
            XlWrkst = xlWrkBk.Worksheets("b2b")
            ''------------------------------------------------------
            ''for object of used range of excel file
            Dim xlRange As Microsoft.Office.Interop.Excel.Range
            xlRange = XlWrkst.UsedRange
            ''------------------------------------------------------
            Dim uname As String = String.Empty
            Dim dr As DataRow

            For j As Integer = 1 To 13
                ' Columns.Add receives the loop number converted to text, so the columns are named
                ' '1' to '13'.
                dtData.Columns.Add(j)
            Next
            Dim l1 As Integer = xlRange.Rows.Count
            ' Rows 1 to 4 are skipped. The first row whose column A is empty ends reading, because
            ' an empty cell's Value is Nothing and Nothing = "" is True in Visual Basic.
            For i As Integer = 5 To l1

                If xlRange.Cells(i, 1).Value = "" Then
                    Exit For
                End If
                dr = dtData.NewRow
                dr(0) = xlRange.Cells(i, 1).Value
                dr(1) = xlRange.Cells(i, 2).Value
                dr(2) = xlRange.Cells(i, 3).Value
                dr(3) = xlRange.Cells(i, 4).Value
                dr(4) = xlRange.Cells(i, 5).Value
                dr(5) = xlRange.Cells(i, 6).Value
                dr(6) = xlRange.Cells(i, 7).Value
                dr(7) = xlRange.Cells(i, 8).Value
                dr(8) = xlRange.Cells(i, 9).Value
                dr(9) = xlRange.Cells(i, 10).Value
                dr(10) = xlRange.Cells(i, 11).Value
                dr(11) = xlRange.Cells(i, 12).Value
                dr(12) = xlRange.Cells(i, 13).Value
                dtData.Rows.Add(dr)

            Next
            xlWrkBk.Close()


        End If
    End Function

    ''' <summary>
    ''' Produces the GSTR-1 JSON file for the workbook at flPath, or for one picked in a dialog when
    ''' flPath is blank. 1_9 and 2_1 select dmB2BjsonFormat_VR1_9, and any non-blank ver selects the
    ''' Vr1_5 cdnr, b2cl and cdnur builders. 2_1 also splits HSN into b2b and b2c sheets, moves
    ''' doc_issue after hsn and names the file _portal_upload instead of _offline.
    ''' </summary>
    Public Function pmsGenerateGstr1Json(Optional ByVal flPath As String = "", Optional ByVal ver As String = "") As String
        Dim objDlg As New OpenFileDialog()
        Dim GSTRPath As String = String.Empty
        Dim fileName As String = String.Empty
        Dim sql As String = String.Empty
        Dim gstno As String = String.Empty
        Dim statecode As String = String.Empty

        objDlg.Filter = "Excel 2007(*.xlsx)|*.xlsx"
        objDlg.Multiselect = False

        If flPath.Trim = "" Then
            If objDlg.ShowDialog() = DialogResult.OK Then
                GSTRPath = objDlg.FileName
            Else
                Exit Function
            End If
        Else
            GSTRPath = flPath
        End If

        ' A given path that does not exist stops the run with a message before any copy is made.
        If Not System.IO.File.Exists(GSTRPath) Then
            MessageBox.Show("File Path:" + GSTRPath + "." + vbCrLf + "Not Exist!")
            Exit Function
        End If

        ' All reading is done on the temp copy. An empty result means no copy could be made, and
        ' the user has already been warned.
        Dim workCopyPath As String = dmCreateJsonReadWorkbookCopy(GSTRPath)
        If workCopyPath.Trim = "" Then Return ""
        GSTRPath = workCopyPath

        Dim dtCompany As New DataTable()
        Dim qry As String = String.Empty
        ' Only the first company row is used: bstno becomes the gstin field and part of the file
        ' name, and statecode becomes the home-state code every builder compares POS with. With no
        ' company row the run ends before anything is written.
        qry = "select bstno,statecode from company"
        Dim cmd As New OleDbDataAdapter(qry, pmsConnectionString)
        cmd.Fill(dtCompany)
        If dtCompany.Rows.Count > 0 Then
            gstno = dtCompany.Rows(0)("bstno").ToString()
            statecode = dtCompany.Rows(0)("statecode").ToString()
        Else
            Exit Function
        End If

        Dim JsonB2B, JsonB2CS, JsonClub As String
        JsonB2B = String.Empty : JsonB2CS = String.Empty : JsonClub = String.Empty
        Dim str As New System.Text.StringBuilder
        Dim ymStr As String
        ' The return period is cdt2 unless P_Dt2 parses as a date. fp is the month padded to two
        ' digits followed by the four-digit year, so month 4 gives '04' and then the year.
        Dim dtPeriod As Date = cdt2
        Dim parsedDate As DateTime
        If P_Dt2 IsNot Nothing AndAlso DateTime.TryParse(P_Dt2.ToString(), parsedDate) Then
            dtPeriod = parsedDate
        End If
        ymStr = IIf(dtPeriod.Month.ToString().Length = 1, "0" & dtPeriod.Month.ToString(), dtPeriod.Month.ToString()) & dtPeriod.Year.ToString()

        ' The header ends without a comma; each non-empty section below is preceded by one, so
        ' empty builders leave no stray separator.
        str.Append("{")
        str.Append("""gstin"":""" & gstno & """,")
        str.Append("""fp"":""" & ymStr & """,")
        str.Append("""version"":""GST3.2.4"",")
        str.Append("""hash"":""hash""")

        If ver = "1_9" Or ver = "2_1" Then
            JsonB2B = dmB2BjsonFormat_VR1_9(GSTRPath, statecode)
        Else
            JsonB2B = dmB2BjsonFormat(GSTRPath, statecode)
        End If
        If JsonB2B.Trim <> "" Then
            str.Append(",")
            str.Append(JsonB2B)
        End If

        ' b2cs has a single builder for every ver; statecode is converted here to the builder's
        ' Int32 parameter.
        JsonB2CS = dmB2CSjsonFormat(GSTRPath, statecode)
        If JsonB2CS.Trim <> "" Then
            str.Append(",")
            str.Append(JsonB2CS)
        End If

        ' Any non-blank ver, 1_9 included, takes the Vr1_5 cdnr builder.
        If ver.Trim = "" Then
            JsonClub = dmCDNRjsonFormat(GSTRPath, statecode)
        Else
            JsonClub = dmCDNRjsonFormat_Vr1_5(GSTRPath, statecode)
        End If

        If JsonClub.Trim <> "" Then
            str.Append(",")
            str.Append(JsonClub)
        End If

        ' JsonB2CS is reused as the holder for each remaining section's fragment.
        If ver.Trim = "" Then
            JsonB2CS = dmB2CLjsonFormat(GSTRPath, statecode)
        Else
            JsonB2CS = dmB2CLjsonFormat_Vr1_5(GSTRPath, statecode)
        End If

        If JsonB2CS.Trim <> "" Then
            str.Append(",")
            str.Append(JsonB2CS)
        End If


        JsonB2CS = dmATJsonFormat(GSTRPath, statecode)
        If JsonB2CS.Trim <> "" Then
            str.Append(",")
            str.Append(JsonB2CS)
        End If


        If ver.Trim = "" Then
            JsonB2CS = dmCDNURjsonFormat(GSTRPath, statecode)
        Else
            JsonB2CS = dmCDNURjsonFormatVr1_5(GSTRPath, statecode)
        End If

        If JsonB2CS.Trim <> "" Then
            str.Append(",")
            str.Append(JsonB2CS)

        End If

        JsonB2CS = dmNILRATEDjsonFormat(GSTRPath)
        If JsonB2CS.Trim <> "" Then
            str.Append(",")
            str.Append(JsonB2CS)
        End If

        ' Without 2_1, doc_issue comes before hsn; with 2_1 it is appended after hsn further down.
        If ver <> "2_1" Then
            JsonB2CS = dmDOCSJsonFormat(GSTRPath)
            If JsonB2CS.Trim <> "" Then
                str.Append(",")
                str.Append(JsonB2CS)
            End If
        End If

        Dim HSNjson As String = ""
        ' For 2_1 the two sheet fragments are wrapped in one hsn object that keeps whichever are
        ' non-empty; for example, only hsn(b2b) filled gives "hsn":{"hsn_b2b":[...]}.
        If ver = "2_1" Then
            Dim hsn_b2b As String = dmHSNjsonFormat(GSTRPath, "2_1", "hsn(b2b)")
            Dim hsn_b2c As String = dmHSNjsonFormat(GSTRPath, "2_1", "hsn(b2c)")
            If hsn_b2b.Trim <> "" AndAlso hsn_b2c.Trim <> "" Then
                HSNjson = """hsn"":{" & hsn_b2b & "," & hsn_b2c & "}"
            ElseIf hsn_b2b.Trim <> "" Then
                HSNjson = """hsn"":{" & hsn_b2b & "}"
            ElseIf hsn_b2c.Trim <> "" Then
                HSNjson = """hsn"":{" & hsn_b2c & "}"
            Else
                HSNjson = ""
            End If
        Else
            HSNjson = dmHSNjsonFormat(GSTRPath, "1_9", "hsn")
        End If

        If HSNjson.Trim <> "" Then
            str.Append(",")
            str.Append(HSNjson)
        End If


        If ver = "2_1" Then
            JsonB2CS = dmDOCSJsonFormat(GSTRPath)
            If JsonB2CS.Trim <> "" Then
                str.Append(",")
                str.Append(JsonB2CS)
            End If
        End If

        str.Append("}")

        Dim FilePath = String.Empty
        If ver = "2_1" Then
            ' The name is returns_, today as ddMMyyyy, _R1_, the GSTIN and a suffix chosen by ver.
            ' The file goes under OPERATION\GSTUPDATE beside the executable, and a write failure
            ' such as a missing folder is shown in a message box.
            FilePath = "returns_" & Format(Now(), "ddMMyyyy") & "_R1_" & gstno & "_portal_upload.json"
        Else
            FilePath = "returns_" & Format(Now(), "ddMMyyyy") & "_R1_" & gstno & "_offline.json"
        End If
        Try
            IO.File.WriteAllText(Application.StartupPath & "\OPERATION\GSTUPDATE\" & FilePath, str.ToString)
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' One-time copy of product HSN codes into HSNMaster, guarded by an InternalPara row named
    ''' AddHsnMasterFromProduct. If that row exists with a non-zero FieldValue1, the function exits
    ''' at once; with a zero value it does nothing. Without the row, it inserts each distinct
    ''' non-empty ProdPack as an HSNNo and then adds the row with value 1, so later calls exit
    ''' early.
    ''' </summary>
    Public Function dmAddHsnFromProductMasterToHsnMaster()
        On Error Resume Next

        Dim objcmd As OleDbCommand
        Dim dtvstkrpt As New DataView
        Dim dtstkrpt As New DataTable
        Dim WhereClause As String = String.Empty
        Dim olecon As New OleDb.OleDbConnection
        Dim oAdp As OleDb.OleDbDataAdapter = Nothing
        Dim flgAddHsnMasterFromProduct As Boolean
        Dim sql As String = String.Empty
        Dim RecordCnt As Long
        Dim messageStr As String = String.Empty
        Dim strqry As String = String.Empty
        Dim Msg As String = String.Empty
        Dim rslt As Short
        Dim dtHsnFromProduct As New DataTable
        olecon.ConnectionString = pmsConnectionString

        WhereClause = "select * from internalpara where fieldname1='AddHsnMasterFromProduct'"
        oAdp = New OleDbDataAdapter(WhereClause, pmsConnectionString)
        oAdp.Fill(dtHsnFromProduct)
        If dtHsnFromProduct.Rows.Count > 0 Then
            If Val(dtHsnFromProduct.Rows(0)("FieldValue1").ToString) = 0 Then
                flgAddHsnMasterFromProduct = False
            Else
                flgAddHsnMasterFromProduct = True
                Exit Function

            End If
        Else
            ' The connection is opened only on this branch, reused by every insert below and
            ' closed at the branch's end.
            If olecon.State = ConnectionState.Closed Then olecon.Open()

            Msg = "HSN/SAC MASTER: Now, You Can Add Description Of HSN Through HSN Master." + vbNewLine + _
                                    "(Menu: Master Creation->Product->HSN/SAC Entry)." + vbNewLine + _
                                    "Gather All HSN From Product Master To HSN Master. Then You Can Able To Select HSN In Product Master."

            rslt = ShowCustomeMsgBoxJK(Msg, " &OK", "HSN/SAC Master.", "", 1, JK_ModCustomeMsgBox.enmMsgBoxStyle.MsgInfo, 0, Nothing, Nothing, Nothing)

            JK_ShowProgressbar("HSN/SAC Data Preparing For New System.", "Please Wait...", Me, 0, 0, "", False)

            sql = "select distinct ProdPack from product"

            oAdp = New OleDbDataAdapter(sql, pmsConnectionString)
            oAdp.Fill(dtstkrpt)

            Dim dr7 As DataRow
            dr7 = dtstkrpt.NewRow()
            ' Under On Error Resume Next a failing insert is skipped and the loop moves on to the
            ' next code.
            For Each dr7 In dtstkrpt.Rows
                RecordCnt += 1
                If Not dr7("ProdPack").ToString = "" Then

                    sql = "insert into HSNMaster (HSNNo) values(?)"
                    objcmd = New OleDbCommand(sql, olecon)
                    ' The code is passed as a parameter rather than joined into the SQL text.
                    objcmd.Parameters.AddWithValue("@HSNNo", dr7("ProdPack").ToString)
                    objcmd.ExecuteNonQuery()

                End If


                ' Progress is reported with the row total and RecordCnt, which counts every row,
                ' blank ones included.
                If JK_ReSetProgressbar("", "Updating HSN/SAC Record From Product...", dtstkrpt.Rows.Count(), RecordCnt, "", -1) Then
                End If
            Next

            ' The guard row is written only after the loop, so it appears once every insert has
            ' been attempted.
            objcmd = New OleDbCommand("Insert  into InternalPara (FieldName1,FieldValue1) values('AddHsnMasterFromProduct',1)", olecon)
            objcmd.ExecuteNonQuery()
            JK_CloseProgressbar(True)

            olecon.Close()
        End If

        If flgAddHsnMasterFromProduct = True Then

        End If

    End Function


End Class
