' Helpers that read and write records through Utilidades.ConexionBD or a raw OleDbConnection, with
' every SQL text taken from StringResources and every inserted value escaped by SqlText.
' AssignNextNumber works out a record id and a proposed number for a text box, then calls
' FetchLongValue over and over to move that number past values the lookup still reports.
' SaveAuditRecord reads one record and one settings row and writes them through a second
' ConexionBD built on a target connection. FillReportGrid loads a report into a DataSet, merges
' adjacent rows that share two column values, and hands each merged block to AddGridRows, which
' splits it into grid rows of at most 85 characters.
Imports System.Data.OleDb

Module ReportService
    ''' <summary>
    ''' recordId is an output: it becomes 1 when the first query returns no row or a count of zero,
    ''' otherwise the returned value plus one (count 3, value 17 gives 18). numberBox.Text is then
    ''' filled from a second query and pushed upward until FetchLongValue returns zero for it.
    ''' </summary>
    Public Sub AssignNextNumber(ByVal connection As Utilidades.ConexionBD, ByRef recordId As Long, ByVal numberBox As TextBox)

        Dim sql As String = StringResources.GetString(69390)
        Dim reader As DataTableReader

        reader = connection.ConsultaBD_DataTableReader(sql)

        If reader.Read() Then
            Dim recordCount As Integer = IIf(IsDBNull(reader(StringResources.GetString(69513))), 0, reader(StringResources.GetString(69513)))

            If recordCount > 0 Then
                recordId = IIf(IsDBNull(Long.Parse(reader(StringResources.GetString(69530)))) = True, 0, Long.Parse(reader(StringResources.GetString(69530))) + 1)
            Else
                recordId = 1
            End If
        Else
            recordId = 1
        End If

        reader.Close()

        sql = StringResources.GetString(69537)

        ' The query text switches to a second variant when the lower-cased connection string
        ' contains either of two resource strings; FillReportGrid makes the same test to pick its
        ' date syntax.
        If LCase(connection._conexion.ConnectionString).Contains(StringResources.GetString(324)) Or LCase(connection._conexion.ConnectionString).Contains(StringResources.GetString(333)) Then
            sql = StringResources.GetString(69743)
        End If

        reader = connection.ConsultaBD_DataTableReader(sql)

        ' A numeric value is incremented (41 becomes "42"), a non-numeric value blanks the box,
        ' and a null value or no row at all falls back to a resource default.
        If reader.Read() Then
            If IsDBNull(reader(StringResources.GetString(69973))) = False Then
                If IsNumeric(reader(StringResources.GetString(69973))) = False Then
                    numberBox.Text = ""
                Else
                    numberBox.Text = reader(StringResources.GetString(69973)) + 1
                End If
            Else
                numberBox.Text = StringResources.GetString(36078)
            End If
        Else
            numberBox.Text = StringResources.GetString(36078)
        End If

        reader.Close()

        ' If the lookup for the proposed number returns a positive value, the box first takes that
        ' returned value, which may differ from the proposal. It then counts up by one until the
        ' lookup returns zero. Example: the box holds "42", the lookup returns 42, and 42 is still
        ' reported, so 43, 44 and onward are tried until one returns zero.
        Dim existingNumber As Long = FetchLongValue(connection, numberBox.Text, recordId)
        If existingNumber > 0 Then
            numberBox.Text = existingNumber
            If FetchLongValue(connection, numberBox.Text, recordId) > 0 Then
                Dim nextNumber As Long = existingNumber + 1
                numberBox.Text = CStr(nextNumber)
                While FetchLongValue(connection, numberBox.Text, recordId) > 0
                    nextNumber = nextNumber + 1
                    numberBox.Text = CStr(nextNumber)
                End While
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the first row's result column converted to Long, or 0 when the query returns no row.
    ''' The number text is quote-escaped and the record id is concatenated as is.
    ''' </summary>
    Public Function FetchLongValue(ByVal connection As Utilidades.ConexionBD, ByVal numberText As String, ByVal recordId As Long) As Long

        Dim reader As DataTableReader
        reader = connection.ConsultaBD_DataTableReader(StringResources.GetString(69982) & SqlText(numberText) & StringResources.GetString(70085) & recordId & StringResources.GetString(70118))

        FetchLongValue = 0

        If reader.Read = True Then FetchLongValue = reader(StringResources.GetString(21501))
        reader.Close()

        Return FetchLongValue

    End Function

    ''' <summary>
    ''' Returns the description column of the first matching row, or an empty string when no row
    ''' matches.
    ''' </summary>
    Public Function GetDescriptionById(ByVal connection As Utilidades.ConexionBD, ByVal recordId As Long) As String

        GetDescriptionById = ""
        Dim reader As DataTableReader
        reader = connection.ConsultaBD_DataTableReader(StringResources.GetString(70157) & recordId)
        If reader.Read = True Then GetDescriptionById = reader(StringResources.GetString(70295))
        reader.Close()

    End Function

    ''' <summary>
    ''' Writes only when both the record row and the settings row exist; otherwise nothing reaches
    ''' the target connection. The settings reader is opened while the record reader is still open,
    ''' and both are closed in reverse order.
    ''' </summary>
    Public Sub SaveAuditRecord(ByVal connection As Utilidades.ConexionBD, ByVal targetConnection As OleDbConnection, ByVal recordId As Long)

        Dim auditType As String = StringResources.GetString(70302)
        Dim sql As String = StringResources.GetString(70319) & recordId

        Dim recordReader As DataTableReader
        Dim settingsReader As DataTableReader
        Dim targetDb As Utilidades.ConexionBD

        recordReader = connection.ConsultaBD_DataTableReader(sql)

        If recordReader.Read() = True Then
            Dim notes As String = IIf(IsDBNull(recordReader(StringResources.GetString(35425))), "", recordReader(StringResources.GetString(35425)))

            settingsReader = connection.ConsultaBD_DataTableReader(StringResources.GetString(70396))

            If settingsReader.Read() = True Then
                ' The target connection is opened only from the Closed state and is left open
                ' afterwards. A fixed statement runs on it before the insert.
                If targetConnection.State = ConnectionState.Closed Then targetConnection.Open()
                targetDb = New Utilidades.ConexionBD(targetConnection)
                targetDb.GrabacionBD(StringResources.GetString(70560))

                Dim extraColumn As String = ""
                Dim extraValue As String = ""

                ' The extra column and its quoted value are added only when the settings column is
                ' non-null and non-empty; otherwise both stay empty strings and add nothing to the
                ' statement.
                If IsDBNull(settingsReader(StringResources.GetString(70605))) = False Then
                    If settingsReader(StringResources.GetString(70605)).ToString.Length > 0 Then
                        extraColumn = StringResources.GetString(70636)
                        extraValue = StringResources.GetString(36249) & SqlText(settingsReader(StringResources.GetString(70605))) & StringResources.GetString(2909)
                        auditType = StringResources.GetString(70649)
                    End If
                End If

                ' The statement is built by concatenation, so every value goes through SqlText
                ' (O'Neil becomes O''Neil) to keep the single-quoted literals intact.
                sql = StringResources.GetString(70664) & extraColumn & StringResources.GetString(70771) & SqlText(recordReader(StringResources.GetString(21469))) & StringResources.GetString(3076) & SqlText(recordReader(StringResources.GetString(21482))) & StringResources.GetString(70796) & StringResources.GetString(2909) & SqlText(notes) & StringResources.GetString(70796) & StringResources.GetString(2909) & SqlText(settingsReader(StringResources.GetString(21469))) & StringResources.GetString(70796) & StringResources.GetString(2909) & SqlText(settingsReader(StringResources.GetString(1779))) & StringResources.GetString(3076) & SqlText(settingsReader(StringResources.GetString(35401))) & StringResources.GetString(3076) & SqlText(settingsReader(StringResources.GetString(35363))) & StringResources.GetString(3076) & SqlText(settingsReader(StringResources.GetString(35382))) & StringResources.GetString(70803) & extraValue & StringResources.GetString(70808)


                targetDb.GrabacionBD(sql)
            End If
            settingsReader.Close()
        End If
        recordReader.Close()
    End Sub

    ''' <summary>
    ''' Both dates default to 1/1/1900, and the date range is added only when both are later than
    ''' 1/1/1980, so omitting either one drops the date condition. applyFilter picks the query
    ''' variant that also matches filterValue.
    ''' </summary>
    Public Sub FillReportGrid(ByVal connection As OleDbConnection, ByVal clientId As Long, ByVal grid As DataGridView, ByVal filterValue As String, ByVal applyFilter As Boolean, Optional ByVal fromDate As Date = #1/1/1900#, Optional ByVal toDate As Date = #1/1/1900#)

        Dim rowIndex As Long = 0
        Dim adapter As OleDbDataAdapter
        Dim reportData As New DataSet()

        Dim sql As String
        Dim currentGroup As String = ""
        Dim currentKey As String = ""
        Dim groupText As String = ""
        Dim groupValue As String = ""
        Dim groupLabel As String = ""
        Dim rowGroup As String
        Dim rowKey As String

        Dim dateFormat As String = StringResources.GetString(20932)
        Dim useAlternateSyntax As Boolean = False

        If LCase(connection.ConnectionString).Contains(StringResources.GetString(324)) Or LCase(connection.ConnectionString).Contains(StringResources.GetString(333)) Then
            useAlternateSyntax = True
            dateFormat = StringResources.GetString(20953)
        End If

        If applyFilter = True Then
            sql = StringResources.GetString(70811) & clientId & StringResources.GetString(71325) & SqlText(filterValue) & StringResources.GetString(2909)
        Else
            sql = StringResources.GetString(71394) & clientId & StringResources.GetString(71910)
        End If

        If fromDate > #1/1/1980# And toDate > #1/1/1980# Then
            If useAlternateSyntax Then
                sql = sql & StringResources.GetString(71915) & Format(fromDate, dateFormat) & StringResources.GetString(71958) & Format(toDate, dateFormat) & StringResources.GetString(71973)
            Else
                sql = sql & StringResources.GetString(71978) & Format(fromDate, dateFormat) & StringResources.GetString(26277) & Format(toDate, dateFormat) & StringResources.GetString(72021)
            End If
        End If

        sql = sql + StringResources.GetString(72026)
        adapter = New OleDbDataAdapter(sql, connection)
        ' The grid rows are cleared even when the query returns nothing; in that case the column
        ' layout is left untouched.
        reportData.Reset()
        adapter.Fill(reportData, StringResources.GetString(72256))
        grid.Rows.Clear()

        If reportData.Tables(StringResources.GetString(72256)).Rows.Count > 0 Then
            ' Six columns with 0, 1 and 4 hidden; AddGridRows fills cells 0 to 5 in this same
            ' order, so both methods must change together.
            grid.ColumnCount = 6
            grid.Columns(0).Visible = False
            grid.Columns(1).Visible = False
            grid.Columns(4).Visible = False
            grid.ColumnHeadersVisible = False
            grid.RowHeadersVisible = False
            grid.Columns(2).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            grid.Columns(3).FillWeight = 30
            grid.Columns(5).AutoSizeMode = DataGridViewAutoSizeColumnMode.NotSet

            ' Only adjacent rows with equal group and key values are merged, so the same pair
            ' appearing again later starts a new block. Within a block, a row whose flag column
            ' equals 1 is preceded by a separator before its text is appended.
            While rowIndex < reportData.Tables(StringResources.GetString(72256)).Rows.Count
                rowGroup = IIf(IsDBNull(reportData.Tables(StringResources.GetString(72256)).Rows(rowIndex).Item(StringResources.GetString(39184))) = True, "", reportData.Tables(StringResources.GetString(72256)).Rows(rowIndex).Item(StringResources.GetString(39184)))
                rowKey = IIf(IsDBNull(reportData.Tables(StringResources.GetString(72256)).Rows(rowIndex).Item(StringResources.GetString(21469))) = True, "", reportData.Tables(StringResources.GetString(72256)).Rows(rowIndex).Item(StringResources.GetString(21469)))

                ' On the first row the current values are still empty strings, so a first row
                ' whose group and key are both null or empty is appended to an empty block with no
                ' label or value.
                If currentGroup = rowGroup And currentKey = rowKey Then
                    If reportData.Tables(StringResources.GetString(72256)).Rows(rowIndex).Item(StringResources.GetString(4795)) = 1 Then
                        groupText &= StringResources.GetString(23773)
                    End If
                    groupText = groupText & reportData.Tables(StringResources.GetString(72256)).Rows(rowIndex).Item(StringResources.GetString(72283))
                Else
                    ' The call on the first new block passes an empty text, which AddGridRows
                    ' ignores, so no blank row appears.
                    AddGridRows(groupText, currentGroup, groupValue, grid, groupLabel)
                    groupValue = reportData.Tables(StringResources.GetString(72256)).Rows(rowIndex).Item(StringResources.GetString(2912))
                    currentGroup = rowGroup
                    currentKey = rowKey
                    ' The label is the key column (or a resource fallback when null), a separator,
                    ' and characters 2 to 4 of the second column; "ABCDEF" contributes "BCD".
                    groupLabel = IIf(IsDBNull(reportData.Tables(StringResources.GetString(72256)).Rows(rowIndex).Item(StringResources.GetString(21469))), StringResources.GetString(4778), reportData.Tables(StringResources.GetString(72256)).Rows(rowIndex).Item(StringResources.GetString(21469))) & StringResources.GetString(3076) & Mid(IIf(IsDBNull(reportData.Tables(StringResources.GetString(72256)).Rows(rowIndex).Item(StringResources.GetString(21482))), StringResources.GetString(72306), reportData.Tables(StringResources.GetString(72256)).Rows(rowIndex).Item(StringResources.GetString(21482))), 2, 3)
                    groupText = reportData.Tables(StringResources.GetString(72256)).Rows(rowIndex).Item(StringResources.GetString(72283))
                End If
                rowIndex += 1
            End While

            ' Flushes the last block, which the loop never reaches on its own.
            AddGridRows(groupText, currentGroup, groupValue, grid, groupLabel)
        End If

    End Sub

    ''' <summary>
    ''' The text is first normalised by replacing one resource string with another. That version is
    ''' kept whole in cell 3 before separators become break markers.
    ''' </summary>
    Public Sub AddGridRows(ByVal text As String, ByVal groupName As String, ByVal groupValue As String, ByVal grid As DataGridView, ByVal header As String)

        Dim position As Integer
        Dim chunkLength As Integer
        Dim fullText As String = ""
        Dim line As String = ""
        Dim originalText As String = ""

        text = Replace(text, StringResources.GetString(23975), StringResources.GetString(23972))

        originalText = text

        text = Replace(text, StringResources.GetString(23773), StringResources.GetString(72323))

        If text <> "" Then

            ' Chunks are taken from the header plus the text, stepping 85 characters at a time. A
            ' 200-character text with no marker gives rows starting at 1, 86 and 171.
            fullText = header & StringResources.GetString(72328) & text
            chunkLength = 85
            position = 1

            While position <= Len(fullText)
                chunkLength = 85
                line = Mid(fullText, position, chunkLength)

                ' A marker inside the chunk cuts the line just before it, and the step includes
                ' the marker itself. With the marker at character 30, the line holds 29 characters
                ' and the next chunk starts 30 further on.
                If InStr(line, StringResources.GetString(72323)) > 0 Then
                    chunkLength = InStr(line, StringResources.GetString(72323)) - 1
                    line = Mid(line, 1, chunkLength)
                    chunkLength = chunkLength + 1
                End If

                line = Replace(line, StringResources.GetString(72333), "")

                If line IsNot vbNullString Then
                    If line.Length > 1 Then
                        ' A two-character resource prefix is stripped from the start of each line
                        ' after the other resource string has been removed.
                        If line.Substring(0, 2) = StringResources.GetString(72336) Then line = Mid(line, 3)
                    End If
                End If

                Dim newRow As DataGridViewRow = New DataGridViewRow
                newRow.CreateCells(grid)
                newRow.Cells(0).Value = ""
                newRow.Cells(1).Value = line
                newRow.Cells(2).Value = groupValue
                newRow.Cells(3).Value = originalText
                newRow.Cells(4).Value = groupName
                ' Cell 5 gets the group name only on the first chunk, so continuation rows show it
                ' once.
                If position = 1 Then newRow.Cells(5).Value = groupName
                ' Each row is inserted at Count - 1, just ahead of the grid's final row, so chunks
                ' keep their order.
                grid.Rows.Insert(grid.Rows.Count - 1, newRow)
                position = chunkLength + position
            End While

        End If
    End Sub

    ''' <summary>
    ''' Hides the panel when the text contains the resource string; it never makes it visible.
    ''' </summary>
    Public Sub HidePanelIfMatch(ByVal text As String, ByVal panel As Panel)
        If text.Contains(StringResources.GetString(25133)) Then
            panel.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Nothing and DBNull both become an empty string; any other value is converted with CStr and
    ''' has each single quote doubled for use inside a quoted SQL literal.
    ''' </summary>
    Private Function SqlText(ByVal value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then Return ""
        Return Replace(CStr(value), "'", "''")
    End Function
End Module
