' Streams the rows of an OleDb data reader into an Excel worksheet through the shared OpenXML
' writer, for reports that compare access control lists. A title row and a block of report-header
' rows are written once per export, guarded by shared flags. A column heading row is written once
' per sheet, and then one row per record. For each record the code first asks mGlob helpers
' whether any value should be highlighted, then picks style indexes and blanks repeated folder
' paths. Data rows are counted, and when RowsPerPage is reached the output moves to the next
' worksheet part already held in Items, where the heading row is repeated.
#Region "Imports"

Imports System.Text
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet
Imports System.Data.OleDb
Imports System.Collections.Generic
Imports System.IO
Imports DocumentFormat.OpenXml.Drawing.Spreadsheet

#End Region

Partial Public Class CustomExcelExport

#Region "Variables"
#End Region

    ''' <summary>
    ''' ColumnName acts as a cut-off: only the Headers entries before the first one equal to it
    ''' (ignoring case) become columns, and its own value drives the separator rows. If no header
    ''' matches it, every header is written. ItemstoHighlightwithColor keys are matched against cell
    ''' values through Columnkey and set the text colour. ItemstoHighlightwithBackColor keys are
    ''' matched through ColumnName and set the background. When no text-colour dictionary is given,
    ''' the item, permission and account lists are used instead.
    ''' </summary>
    Public Sub AppendDatareaderforCompareACLUsingMDB(ByVal dataReader As OleDbDataReader, ByVal Headers As System.Collections.Generic.List(Of String), Optional ByVal IsHighlightNeeded As Boolean = False, Optional ByVal ItemstoHighlightwithColor As Dictionary(Of String, String) = Nothing, Optional ByVal Columnkey As String = "", Optional ByVal ItemstoHiglight As List(Of String) = Nothing, Optional ByVal PermissionstoHighlight As List(Of String) = Nothing, Optional ByVal AccounttoHighlight As List(Of String) = Nothing, Optional ByVal IsCompareACLs As Boolean = False, Optional ByVal ItemstoHighlightwithBackColor As Dictionary(Of String, String) = Nothing, Optional ByVal ColumnName As String = "")
        ' str buffers one cell's text at a time. Path holds the previous record's Folder Path, so
        ' a repeated path can be written as a blank cell.
        Dim str As New StringBuilder
        Dim Path As String = ""
        Try
            Dim Styletoset As String = String.Empty
            Dim IsHighlitPermission As Boolean = False
            Dim IsHighlightItem As Boolean = False

            ' SetColor and SetBackColor are not reset between records, so a record with no match
            ' keeps the last assigned value. Only the values "Blue", "LightGray" and "White"
            ' change styles below.
            Dim SetColor As String = "red"
            Dim isHighlitAccount As Boolean = False
            Dim IsTextcolorHighlightNeeded As Boolean = False
            Dim IsHighlightColumnExists As Boolean = False
            Dim counter As Integer = 0
            Dim SetList As New List(Of String)
            Dim IsBackColorColumnExists As Boolean = False
            Dim IsItemourofList As Boolean = False
            Dim SetBackColor As String = ""

            Dim IsHeaderSet As Boolean = False
            Dim ItemHighlightdetails As New List(Of String)

            ''Get First level headers
            Dim cell As DocumentFormat.OpenXml.Spreadsheet.Cell
            Dim row As DocumentFormat.OpenXml.Spreadsheet.Row
            Dim cellValue As DocumentFormat.OpenXml.Spreadsheet.CellValue

            ' The shared flag makes the product and version title row appear once per export, even
            ' over several calls; an empty spacer row follows it.
            If Not IsProductInfoWritten Then
                IsProductInfoWritten = True
                row = New Row()
                ExcelReportwriter.WriteStartElement(row)

                cell = New DocumentFormat.OpenXml.Spreadsheet.Cell()
                cell.DataType = CellValues.String
                cell.StyleIndex = 14
                cellValue = New CellValue
                ' DateTime.Now is concatenated using the current culture's default date and time
                ' format.
                cellValue.Text = "" & Productname & " v" & productVersion & " , " & DateTime.Now

                cell.Append(cellValue)
                ExcelReportwriter.WriteElement(cell)

                ExcelReportwriter.WriteEndElement()

                Dim rowb As New Row()
                ExcelReportwriter.WriteStartElement(rowb)
                ExcelReportwriter.WriteEndElement()

                row = Nothing
                cell = Nothing
                cellValue = Nothing
                rowb = Nothing
            End If
            'append product details,description as header
            If Not IsHeaderWritten Then


                ' Each ReportHeaders entry becomes its own row of the form "Key: value". The blank
                ' row written after the loop separates this block from the column headings.
                IsHeaderWritten = True
                Dim Headervalue As String = String.Empty
                Dim rowa As Row = New Row()
                Dim Page_Header As String

                'append report headers 
                For Each Page_Header In ReportHeaders.Keys
                    Dim CellHeader As New Cell()
                    Dim rowHeader As New Row()
                    Dim CellValueHeader As New CellValue()
                    CellHeader.StyleIndex = 14
                    ExcelReportwriter.WriteStartElement(rowHeader)
                    ReportHeaders.TryGetValue(Page_Header, Headervalue)
                    CellHeader.DataType = CellValues.String
                    CellValueHeader.Text = "" & Page_Header & ": " & Headervalue & ""
                    CellHeader.Append(CellValueHeader)
                    ExcelReportwriter.WriteElement(CellHeader)
                    ExcelReportwriter.WriteEndElement()
                    CellValueHeader = Nothing
                    rowHeader = Nothing
                    CellHeader = Nothing
                Next Page_Header
                ExcelReportwriter.WriteStartElement(rowa)

                ExcelReportwriter.WriteEndElement()
                rowa = Nothing

            End If
            ' IsReportInitialized is cleared again when the output moves to a new sheet, but this
            ' branch only runs at the start of a call. Later sheets get their headings from the
            ' copy inside the paging block.
            If Not IsReportInitialized Then
                IsReportInitialized = True

                ''get column header and insert into the xml writer
                Dim newheaderrow As New Row()
                ExcelReportwriter.WriteStartElement(newheaderrow)
                For Each columnheader As String In Headers
                    If String.Equals(columnheader, ColumnName, StringComparison.InvariantCultureIgnoreCase) Then Exit For
                    Dim newheadercell As New Cell()
                    newheadercell.DataType = CellValues.String
                    Dim newheadercellvalue As New CellValue()
                    newheadercell.StyleIndex = 14
                    newheadercellvalue.Text = columnheader
                    newheadercell.Append(newheadercellvalue)
                    ExcelReportwriter.WriteElement(newheadercell)
                    newheadercell = Nothing
                    newheadercellvalue = Nothing
                Next columnheader
                ' The extra "Highlight Comments" heading is added only for the list-based
                ' highlighting mode. No data cell is ever written under it.
                If IsHighlightNeeded = True And ItemstoHighlightwithColor Is Nothing Then
                    Dim newheadercell As New Cell()
                    newheadercell.DataType = CellValues.String
                    Dim newheadercellvalue As New CellValue()
                    newheadercellvalue.Text = "Highlight Comments"
                    newheadercell.Append(newheadercellvalue)
                    ExcelReportwriter.WriteElement(newheadercell)
                End If

                newheaderrow = Nothing
                ExcelReportwriter.WriteEndElement()
            End If
            ' Key lists are copied up front so that the per-record loops iterate over fixed lists
            ' instead of the dictionaries.
            If IsHighlightNeeded = True And IsNothing(ItemstoHighlightwithColor) = False Then
                For Each key As String In ItemstoHighlightwithColor.Keys
                    SetList.Add(key)
                Next
            End If
            If IsHighlightNeeded = True And IsNothing(ItemstoHighlightwithBackColor) = False Then
                For Each key As String In ItemstoHighlightwithBackColor.Keys
                    ItemHighlightdetails.Add(key)
                Next
            End If

            ' Separator rows mark each change of the ColumnName value. A blank row is written
            ' when the value equals AwaitedValue, and AwaitedValue then flips. For the sequence Yes, No,
            ' No, Yes, No, separators go before the first No, the second Yes and the last No.
            ' Leading Yes rows get none.
            Dim AwaitedValue As String = "No"

            While dataReader.Read()

                For Each columnheader In Headers
                    ' The comparison with AwaitedValue is ordinal and case-sensitive, so values
                    ' such as "yes" or "NO" never trigger a separator.
                    If String.Equals(columnheader, ColumnName, StringComparison.InvariantCultureIgnoreCase) AndAlso String.Equals(dataReader(columnheader).ToString, AwaitedValue) Then

                        Dim newheaderrow1 As New Row()

                        ExcelReportwriter.WriteStartElement(newheaderrow1)

                        For Each field In Headers
                            Dim newheadercell1 As New Cell()
                            newheadercell1.DataType = CellValues.String
                            Dim newheadercellvalue1 As New CellValue()
                            ' This check runs after the cell objects are created, so the objects
                            ' for the ColumnName position are simply dropped. The separator row
                            ' has the same width as the data rows.
                            If String.Equals(field, ColumnName, StringComparison.InvariantCultureIgnoreCase) Then Exit For
                            newheadercell1.StyleIndex = 11


                            newheadercellvalue1.Text = ""
                            newheadercell1.Append(newheadercellvalue1)
                            ExcelReportwriter.WriteElement(newheadercell1)
                            newheadercell1 = Nothing
                            newheadercellvalue1 = Nothing
                        Next field


                        newheaderrow1 = Nothing
                        ExcelReportwriter.WriteEndElement()
                        If AwaitedValue = "No" Then
                            AwaitedValue = "Yes"
                        ElseIf AwaitedValue = "Yes" Then
                            AwaitedValue = "No"
                        End If


                    End If
                Next
                Dim newheaderrow As New Row()
                ExcelReportwriter.WriteStartElement(newheaderrow)
                IsHeaderSet = False
                IsBackColorColumnExists = False
                ' Background pass: every header's value is tested against every key. A later match
                ' overwrites SetBackColor, so the last matching header and key win. A matching key
                ' other than Yes or No sets the flag but leaves SetBackColor unchanged.
                For Each newheadercell In Headers
                    If IsHighlightNeeded = True AndAlso IsNothing(ItemstoHighlightwithBackColor) = False Then

                        For Each strdetail In ItemHighlightdetails

                            If mGlob.IsListContaningValueForBackColor(dataReader(newheadercell).ToString, strdetail, newheadercell, ColumnName, IsHighlightColumnExists) Then
                                IsBackColorColumnExists = True
                                If String.Equals("Yes", strdetail, StringComparison.InvariantCultureIgnoreCase) Then
                                    SetBackColor = ItemstoHighlightwithBackColor(strdetail)
                                ElseIf String.Equals("No", strdetail, StringComparison.InvariantCultureIgnoreCase) Then
                                    SetBackColor = ItemstoHighlightwithBackColor(strdetail)
                                End If
                            End If
                        Next
                    End If

                Next

                IsItemourofList = False
                IsTextcolorHighlightNeeded = False
                ' Text-colour pass: within one header, the first matching key sets SetColor. The
                ' outer loop still continues, so the colour comes from the last header that has a
                ' match.
                For Each newheadercell In Headers

                    If IsHighlightNeeded = True AndAlso IsNothing(ItemstoHighlightwithColor) = False Then

                        For Each strdetail In SetList
                            If mGlob.IsListContaningValue(dataReader(newheadercell).ToString, strdetail, newheadercell, Columnkey, IsHighlightColumnExists) Then
                                IsTextcolorHighlightNeeded = True
                                If String.Equals("Modified", strdetail, StringComparison.InvariantCultureIgnoreCase) Then
                                    SetColor = ItemstoHighlightwithColor(strdetail)
                                    Exit For
                                Else
                                    SetColor = ItemstoHighlightwithColor(strdetail)
                                    Exit For
                                End If
                            End If
                        Next

                    Else
                        ' Or does not short-circuit, so all three mGlob checks run for each
                        ' header. Any one returning True marks the whole row.
                        If IsHighlightNeeded = True AndAlso CBool(mGlob.IsListContaningItem(dataReader(newheadercell).ToString, ItemstoHiglight, newheadercell, IsHighlightItem) Or mGlob.IsListContaningPermissioons(dataReader(newheadercell).ToString, PermissionstoHighlight, newheadercell, IsHighlitPermission) Or mGlob.IsListContaningselectedAccounts(dataReader(newheadercell).ToString, AccounttoHighlight, newheadercell, isHighlitAccount)) Then
                            IsItemourofList = True
                            ' The scan stops at the first header that matches.
                            Exit For
                        End If

                    End If
                Next
                ' Style assignments later in this loop overwrite earlier ones. For example, with
                ' SetColor "Blue" and SetBackColor "White", a "Folder Path" cell gets 11 and any
                ' other cell gets 12. With only the background flag and "LightGray", every cell
                ' gets 9.
                For Each item In Headers
                    If String.Equals(item, ColumnName, StringComparison.InvariantCultureIgnoreCase) Then Exit For
                    Dim newcell As New Cell()
                    newcell.DataType = CellValues.String
                    Dim newcellValue As New CellValue()
                    str.Append(dataReader(item).ToString)
                    If IsItemourofList = True Then
                        newcell.StyleIndex = 1
                    End If
                    If IsTextcolorHighlightNeeded = True AndAlso SetColor = "Blue" Then
                        If SetBackColor = "LightGray" Then
                            ' This comparison is ordinal and case-sensitive, unlike the
                            ' Sub-Folders test further down, which ignores case.
                            If String.Equals(item, ("Folder Path")) Or String.Equals(item, ("Sub-Folders")) Then
                                newcell.StyleIndex = 9
                            Else
                                newcell.StyleIndex = 10
                            End If
                        ElseIf SetBackColor = "White" Then
                            If String.Equals(item, ("Folder Path")) Or String.Equals(item, ("Sub-Folders")) Then
                                newcell.StyleIndex = 11
                            Else
                                newcell.StyleIndex = 12
                            End If

                        End If
                    End If
                    If IsBackColorColumnExists = True And IsTextcolorHighlightNeeded = False Then
                        If SetBackColor = "LightGray" Then
                            newcell.StyleIndex = 9
                        ElseIf SetBackColor = "White" Then
                            newcell.StyleIndex = 11
                        End If
                    End If

                    ' Folder Path and Sub-Folders cells are blanked when their text equals the
                    ' previous record's Folder Path, ignoring case. Once one is blanked,
                    ' IsHeaderSet also blanks the other column later in the same row. For example,
                    ' with previous path X and current Folder Path X, both cells come out empty
                    ' even if Sub-Folders differs.
                    If (String.Equals(item, "Folder Path", StringComparison.InvariantCulture)) Or String.Equals(item, ("Sub-Folders"), StringComparison.InvariantCultureIgnoreCase) Then
                        If String.Equals(Path, str.ToString, StringComparison.InvariantCultureIgnoreCase) Then
                            newcellValue.Text = ""
                            newcell.Append(newcellValue)
                            ExcelReportwriter.WriteElement(newcell)
                            IsHeaderSet = True
                        Else
                            If IsHeaderSet = True Then
                                newcellValue.Text = ""
                                newcell.Append(newcellValue)
                                ExcelReportwriter.WriteElement(newcell)
                            Else
                                newcellValue.Text = str.ToString
                                newcell.Append(newcellValue)
                                ExcelReportwriter.WriteElement(newcell)
                            End If

                        End If
                    Else
                        newcellValue.Text = str.ToString
                        newcell.Append(newcellValue)
                        ExcelReportwriter.WriteElement(newcell)
                    End If
                    ' Clearing the buffer after each cell keeps one cell's text from leaking into
                    ' the next comparison or value.
                    str.Length = 0
                    newcell = Nothing
                    newcellValue = Nothing
                Next item
                newheaderrow = Nothing
                ' AddedRowIndex counts data rows only. Title, header and separator rows do not count
                ' toward RowsPerPage.
                AddedRowIndex += 1
                ' Paging happens while the current data row is still open. The branches below must
                ' either close it here or open a replacement row for the WriteEndElement after
                ' this block.
                If AddedRowIndex >= RowsPerPage Then
                    'process to add new sheet in xls
                    Dim rid As String = CurrentWorkbookPart.GetIdOfPart(WorksheetPartItem)
                    ' StartIndex moves to the next part in Items, so the check below decides
                    ' whether a further sheet exists.
                    StartIndex += 1
                    AddedRowIndex = 0
                    ' Sheets are never created here. The next part must already be in
                    ' Items at index StartIndex; otherwise the remaining reader
                    ' rows are not written.
                    If StartIndex > 0 AndAlso Items.Count > StartIndex Then
                        AddedRowIndex = 0
                        IsReportInitialized = False
                        ' The first end call closes the open data row and the second closes its
                        ' enclosing element before the writer is closed. The writer must be
                        ' replaced by InsertNewSheetAndUpdateSheetsIndex before any further write.
                        ExcelReportwriter.WriteEndElement()
                        ExcelReportwriter.WriteEndElement()
                        ExcelReportwriter.Close()

                        ' This also opens the writer on the new sheet, with Worksheet, the
                        ' column widths and SheetData started.
                        InsertNewSheetAndUpdateSheetsIndex()
                        WorksheetPartItem = Items(StartIndex)


                        If Not IsReportInitialized Then
                            IsReportInitialized = True

                            ''get column header and insert into the xml writer
                            Dim sheetheaderrow As New Row()
                            ExcelReportwriter.WriteStartElement(sheetheaderrow)
                            ' Headings on later sheets list the entries of Headers before
                            ' ColumnName, with no style index.
                            For Each columnheader As String In Headers
                                If String.Equals(columnheader, ColumnName, StringComparison.InvariantCultureIgnoreCase) Then Exit For
                                Dim newheadercell As New Cell()
                                newheadercell.DataType = CellValues.String
                                Dim newheadercellvalue As New CellValue()
                                newheadercellvalue.Text = columnheader
                                newheadercell.Append(newheadercellvalue)
                                ExcelReportwriter.WriteElement(newheadercell)
                                newheadercell = Nothing
                                newheadercellvalue = Nothing
                            Next columnheader
                            ExcelReportwriter.WriteEndElement()
                            sheetheaderrow = Nothing
                        End If
                        ' This row is opened only so that the shared WriteEndElement after this
                        ' block has a row to close. As a result, each new sheet shows one empty
                        ' row under its headings.
                        ExcelReportwriter.WriteStartElement(New Row)

                    Else
                        ' Closing the open data row keeps the sheet's structure balanced. The
                        ' method then returns and leaves the remaining records unread.
                        Call mGlob.WriteToLog(Err.Number, "Exiting since there are no more sheets to fill data", MODULE_NAME, "AppendDatareaderforMDB")
                        ExcelReportwriter.WriteEndElement()
                        Exit Sub
                    End If

                End If
                ExcelReportwriter.WriteEndElement()
                ' The evaluation counter lives in mGlob, so the limit spans all calls and sheets.
                ' The exit comes after the row is closed but before Path is updated, and
                ' EvalLimiter lets the caller see why output stopped.
                If IsEval Then
                    mGlob.EvalCounter = mGlob.EvalCounter + 1
                    If mGlob.EvalCounter >= mGlob.EVAL_RECORD_COUNT Then
                        EvalLimiter = True
                        Exit Sub
                    End If
                End If
                str.Length = 0
                ' The reader must expose a "Folder Path" column. Without it, an exception is
                ' raised after the first row and the catch below ends the export of this reader.
                Path = dataReader("Folder Path").ToString

            End While

        Catch ex As Exception
            ' The exception is logged and not rethrown, so the caller sees a normal return. The
            ' writer may be left inside an unfinished row.
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "AppendDataReaderforMDB")

        End Try
    End Sub

End Class
