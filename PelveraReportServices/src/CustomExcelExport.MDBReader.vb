' Streams the records of an OLE DB data reader into the worksheet open on the shared
' ExcelReportwriter, one row per record and one cell per name in Headers. Class flags make the
' product line, the report header lines and the column header row appear only once: each flag is
' set on first use, so later calls only append data rows. Each record takes two passes over the
' columns. The first pass chooses the row's highlight from the lists and dictionaries given, and
' the second writes the cells, blanking leading values that repeat the row above through
' ColumnCells. When AddedRowIndex reaches RowsPerPage, output moves on to the next worksheet part
' in Items, and an evaluation run stops after EVAL_RECORD_COUNT rows.
Imports System.Text
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Drawing.Spreadsheet
Imports DocumentFormat.OpenXml.Spreadsheet
Imports System.Data.OleDb

Partial Public Class CustomExcelExport


    ''' <summary>
    ''' ExcelReportwriter must already be inside a worksheet's SheetData, because rows are written
    ''' straight to it. Each name in Headers is read from the reader by column name, so a name the
    ''' reader lacks throws. That exception is caught and logged below, which ends the call part way
    ''' through the data.
    ''' </summary>
    Public Sub AppendDatareaderforMDB(ByVal dataReader As OleDbDataReader, ByVal Headers As List(Of String), Optional ByVal IsHighlightNeeded As Boolean = False, Optional ByVal ItemstoHighlightwithColor As Dictionary(Of String, String) = Nothing, Optional ByVal Columnkey As String = "", Optional ByVal ItemstoHiglight As List(Of String) = Nothing, Optional ByVal PermissionstoHighlight As List(Of String) = Nothing, Optional ByVal AccounttoHighlight As List(Of String) = Nothing, Optional ByVal ItemstoHighlightWithBackColor As Dictionary(Of String, String) = Nothing)

        Dim rowstringBuilder As StringBuilder = New StringBuilder
        ' Set when a cell matches ItemstoHiglight, PermissionstoHighlight or AccounttoHighlight.
        ' It is the only flag that adds the comments cell at the end of the row.
        Dim IsHighlghtClored As Boolean = False

        Dim index As Integer
        Dim makebold As Boolean = False
        Dim MakeItalic As Boolean = False
        Dim MakeDoubleUnderline As Boolean = False
        Dim Highlightcomments As String = String.Empty
        Dim listofcolums As New List(Of String)
        ' Kept across records rather than reset, so a row marked colored uses the colour of its
        ' last match.
        Dim highlightcolor As String = "red"
        Dim colored As Boolean = False
        Dim isListfound As Boolean = False
        ' Counts matches on the "Modified" key across all records of this call, not per row.
        Dim highlgtColumnIndex As Integer = 0
        Dim isfoundkeycolumn As Boolean = False
        Dim bkCColor As String = ""
        Dim listofColumns As New List(Of String)
        ' Set when a cell matches a back colour entry. It is applied after the other styles, so it
        ' overrides them.
        Dim IsHighlightColored As Boolean = False

        Try

            ' Product line, styled 14, with the current local date and time, followed by an empty
            ' spacer row.
            If Not IsProductInfoWritten Then
                IsProductInfoWritten = True

                Dim rowStartElement As New Row()
                ExcelReportwriter.WriteStartElement(rowStartElement)
                Dim cellType As New Cell()
                cellType.DataType = CellValues.String
                cellType.StyleIndex = 14
                Dim cellvalue As New CellValue()
                cellvalue.Text = Productname + " v" + productVersion + " , " + Date.Now
                cellType.Append(cellvalue)
                ExcelReportwriter.WriteElement(cellType)
                ExcelReportwriter.WriteEndElement()

                Dim rowStartElement_1 As New Row()
                ExcelReportwriter.WriteStartElement(rowStartElement_1)
                ExcelReportwriter.WriteEndElement()
                rowStartElement = Nothing
                cellType = Nothing
                cellvalue = Nothing
                rowStartElement_1 = Nothing
            End If


            ' One row per ReportHeaders key, written as "key: value", then an empty row to
            ' separate them from the table.
            If Not IsHeaderWritten Then
                IsHeaderWritten = True

                Dim ReportHeaderstring As String = String.Empty
                Dim rowStartElement As New Row()
                For Each m_item In ReportHeaders.Keys
                    Dim celltype As New Cell()
                    Dim rowstartElement_1 As New Row()
                    Dim cellvalue_1 As New CellValue()
                    celltype.StyleIndex = 14
                    ExcelReportwriter.WriteStartElement(rowstartElement_1)
                    ReportHeaders.TryGetValue(m_item, ReportHeaderstring)
                    celltype.DataType = CellValues.String
                    cellvalue_1.Text = m_item + ": " + ReportHeaderstring
                    celltype.Append(cellvalue_1)
                    ExcelReportwriter.WriteElement(celltype)
                    ExcelReportwriter.WriteEndElement()
                    cellvalue_1 = Nothing
                    rowstartElement_1 = Nothing
                    celltype = Nothing
                Next

                ExcelReportwriter.WriteStartElement(rowStartElement)
                ExcelReportwriter.WriteEndElement()
                rowStartElement = Nothing
            End If


            ' Column header row, styled 13. It is skipped on later calls once the flag is set.
            If Not IsReportInitialized Then
                IsReportInitialized = True


                Dim rowStartElement As New Row()
                ExcelReportwriter.WriteStartElement(rowStartElement)


                For Each item In Headers

                    Dim cell As New Cell()
                    cell.DataType = CellValues.String
                    cell.StyleIndex = 13
                    Dim cellValue As New CellValue()
                    cellValue.Text = item
                    cell.Append(cellValue)
                    ExcelReportwriter.WriteElement(cell)
                    cell = Nothing
                    cellValue = Nothing

                Next

                ' The extra header is added only when highlighting is on and neither colour
                ' dictionary is given.
                If (IsHighlightNeeded And ItemstoHighlightwithColor Is Nothing) And ItemstoHighlightWithBackColor Is Nothing Then
                    Dim cell As New Cell()
                    cell.DataType = CellValues.String
                    Dim cellvalue As New CellValue()
                    cell.StyleIndex = 13
                    cellvalue.Text = "Highlight Comments"
                    cell.Append(cellvalue)
                    ExcelReportwriter.WriteElement(cell)

                End If

                rowStartElement = Nothing
                ExcelReportwriter.WriteEndElement()

            End If


            ' The dictionary keys are copied into lists that are walked for every cell of every
            ' record.
            If (IsHighlightNeeded And ItemstoHighlightwithColor IsNot Nothing) Then
                For Each item In ItemstoHighlightwithColor.Keys

                    listofcolums.Add(item)

                Next

            End If

            If (IsHighlightNeeded And ItemstoHighlightWithBackColor IsNot Nothing) Then
                For Each item In ItemstoHighlightWithBackColor.Keys

                    listofColumns.Add(item)

                Next

            End If

            While dataReader.Read()


                ' The row element stays open until the end of the loop body, so every exit path
                ' below must end it.
                Dim rowStartElement As New Row()
                ExcelReportwriter.WriteStartElement(rowStartElement)
                ' These flags are reset for every record, so a match in any column, such as the
                ' key column's colour or back colour, holds for the whole row.
                IsHighlghtClored = False
                IsHighlightColored = False
                colored = False
                For Each item In Headers


                    ' Pass one only decides styles for the whole row; nothing is written to the
                    ' sheet here.
                    If IsHighlightNeeded AndAlso ItemstoHighlightwithColor IsNot Nothing Then

                        For Each ItemtoHighlight In listofcolums
                            If mGlob.IsListContaningValue(dataReader(item).ToString, ItemtoHighlight, item, Columnkey, isListfound) Then
                                colored = True
                                ' Every third and fourth "Modified" match turns black, and the
                                ' fourth resets the count. Matches 1 and 2 take the dictionary
                                ' colour, 3 and 4 are Black, and 5 starts the cycle again.
                                If String.Equals("Modified", ItemtoHighlight, StringComparison.InvariantCultureIgnoreCase) Then
                                    highlgtColumnIndex += 1
                                    If highlgtColumnIndex = 3 Then
                                        highlightcolor = "Black"
                                    ElseIf highlgtColumnIndex = 4 Then
                                        highlightcolor = "Black"
                                        highlgtColumnIndex = 0
                                    Else
                                        highlightcolor = ItemstoHighlightwithColor(ItemtoHighlight)
                                    End If
                                Else
                                    highlightcolor = ItemstoHighlightwithColor(ItemtoHighlight)

                                End If
                                ' The first key that matches, in dictionary order, decides the
                                ' colour for this cell.
                                Exit For
                            End If
                        Next

                    ElseIf IsHighlightNeeded AndAlso (mGlob.IsListContaningItem(dataReader(item).ToString, ItemstoHiglight, item, makebold) Or mGlob.IsListContaningPermissioons(dataReader(item).ToString, PermissionstoHighlight, item, MakeItalic) Or mGlob.IsListContaningselectedAccounts(dataReader(item).ToString, AccounttoHighlight, item, MakeDoubleUnderline)) Then
                        ' Reached only when there is no colour dictionary. Because Or is used
                        ' instead of OrElse, all three checks run for the cell. Exit For then
                        ' leaves the column loop, so later columns get no back colour check.
                        IsHighlghtClored = True
                        Exit For

                    End If

                    If IsHighlightNeeded AndAlso ItemstoHighlightWithBackColor IsNot Nothing Then
                        For Each BackgroundColor In listofColumns
                            ' The last column whose value matches any back colour key sets
                            ' bkCColor, since later columns overwrite it.
                            If mGlob.IsValueContainingInListForBackColor(dataReader(item).ToString, BackgroundColor, item, Columnkey, isListfound) Then
                                bkCColor = ItemstoHighlightWithBackColor(BackgroundColor)
                                IsHighlightColored = True
                                Exit For
                            End If
                        Next

                    End If

                Next

                ' index walks ColumnCells in step with Headers, and isfoundkeycolumn records that
                ' a cell already differed from the row above.
                index = 0
                isfoundkeycolumn = False
                For Each item In Headers

                    Dim cell As New Cell()
                    cell.DataType = CellValues.String

                    Dim cellValue As New CellValue()
                    ' rowstringBuilder holds only the current cell's text and is cleared after
                    ' each column.
                    rowstringBuilder.Append(dataReader(item).ToString)

                    ' Later checks override earlier ones. Colour names map to styles 1, 7, 8 and
                    ' 0, other names leave the style as it is, and the back colour style 15 wins
                    ' over all of them.
                    If IsHighlghtClored Then
                        cell.StyleIndex = 1
                    End If
                    If colored Then
                        If highlightcolor = "Red" Then
                            cell.StyleIndex = 1
                        ElseIf highlightcolor = "Green" Then
                            cell.StyleIndex = 7
                        ElseIf highlightcolor = "Blue" Then
                            cell.StyleIndex = 8
                        ElseIf highlightcolor = "Black" Then
                            cell.StyleIndex = 0
                        End If
                    End If
                    If IsHighlightColored Then
                        cell.StyleIndex = 15
                    End If
                    ' ColumnCells keeps the previous row's values by column name. Once it holds one
                    ' entry per header, leading cells that match the row above (ignoring case) are
                    ' blanked until the first cell that differs, and every cell after that is
                    ' written. For example, with a previous row of "A","X","1", a current row of
                    ' "A","X","2" gives "", "", "2", and "A","Y","1" gives "", "Y", "1".
                    If ColumnCells.Count = Headers.Count Then
                        If Not isfoundkeycolumn Then
                            If String.Equals(ColumnCells.Values(index), rowstringBuilder.ToString, StringComparison.InvariantCultureIgnoreCase) Then

                                cellValue.Text = ""
                                cell.Append(cellValue)
                                ExcelReportwriter.WriteElement(cell)

                            Else

                                cellValue.Text = rowstringBuilder.ToString
                                cell.Append(cellValue)
                                ExcelReportwriter.WriteElement(cell)
                                isfoundkeycolumn = True

                            End If

                        Else
                            cellValue.Text = rowstringBuilder.ToString
                            cell.Append(cellValue)
                            ExcelReportwriter.WriteElement(cell)

                        End If

                        ' The stored value is replaced only when ColumnCells's key at this position is
                        ' this column.
                        If ColumnCells.Keys(index) = item Then
                            ColumnCells.Remove(item)
                            ColumnCells.Add(item, dataReader(item).ToString)
                        End If

                    Else

                        ' Until ColumnCells holds one value per header, cells are written in full
                        ' and their values are stored for comparison with the next row.
                        cellValue.Text = rowstringBuilder.ToString
                        cell.Append(cellValue)
                        ExcelReportwriter.WriteElement(cell)
                        ColumnCells.Add(item, dataReader(item).ToString)

                    End If
                    index += 1
                    rowstringBuilder.Length = 0

                    cell = Nothing
                    cellValue = Nothing

                Next


                ' The comments text comes from the flags set by the three list checks and goes
                ' into one extra cell styled 1. An empty result writes no cell.
                If IsHighlghtClored Then


                    Highlightcomments = mGlob.GetHighlightcomments(makebold, MakeItalic, MakeDoubleUnderline)

                    If Not String.IsNullOrEmpty(Highlightcomments) Then


                        Dim cell As New Cell()
                        Dim cellValue_highlightcomments As New CellValue()
                        cell.DataType = CellValues.String
                        cellValue_highlightcomments.Text = Highlightcomments

                        cell.Append(cellValue_highlightcomments)
                        cell.StyleIndex = 1
                        ExcelReportwriter.WriteElement(cell)

                    End If


                End If

                rowStartElement = Nothing
                ' Counted after the data row, so RowsPerPage limits data rows and not the header
                ' row.
                AddedRowIndex += 1

                ' AddedRowIndex counts data rows on this sheet only. When it reaches RowsPerPage,
                ' output moves to the next sheet from Items.
                If AddedRowIndex >= RowsPerPage Then
                    Dim relationid As String = CurrentWorkbookPart.GetIdOfPart(WorksheetPartItem)
                    StartIndex += 1
                    AddedRowIndex = 0


                    ' With more parts left in Items, the current sheet is finished and the writer
                    ' moves on. Otherwise the method stops.
                    If StartIndex > 0 AndAlso Items.Count > StartIndex Then
                        AddedRowIndex = 0
                        IsReportInitialized = False
                        ' The two end elements close the open data row and the element around it
                        ' before the writer is closed.
                        ExcelReportwriter.WriteEndElement()
                        ExcelReportwriter.WriteEndElement()
                        ExcelReportwriter.Close()
                        ' This also opens the writer on the new sheet, with Worksheet, the
                        ' column widths and SheetData started.
                        InsertNewSheetAndUpdateSheetsIndex()
                        ' StartIndex selects the worksheet part that later page breaks refer to.
                        WorksheetPartItem = Items.Item(CInt(StartIndex))
                        If Not IsReportInitialized Then
                            IsReportInitialized = True

                            Dim rowStartElement_1 As New Row()
                            ExcelReportwriter.WriteStartElement(rowStartElement_1)
                            For Each item In Headers


                                ' Header cells on a continuation sheet are written without a style
                                ' index, unlike the styled row on the first sheet.
                                Dim cell As New Cell()
                                cell.DataType = CellValues.String
                                Dim cellValue As New CellValue()
                                cellValue.Text = item
                                cell.Append(cellValue)
                                ExcelReportwriter.WriteElement(cell)
                                cell = Nothing
                                cellValue = Nothing

                            Next

                            ExcelReportwriter.WriteEndElement()
                            rowStartElement_1 = Nothing


                        End If
                        ' Opens a row so the end element after this block still has a row to
                        ' close. This leaves an empty row below the headers.
                        ExcelReportwriter.WriteStartElement(New Row())
                    Else
                        ' No sheet is left. The open row is ended and any records left in the
                        ' reader stay unread.
                        WriteToLog(Err.Number, "Exiting since there are no more sheets to fill data", MODULE_NAME, "AppendDatareaderforMDB")
                        ExcelReportwriter.WriteEndElement()
                        Exit Sub
                    End If

                End If
                ExcelReportwriter.WriteEndElement()
                ' Evaluation runs stop once EVAL_RECORD_COUNT rows have been written. EvalLimiter
                ' tells the caller that the limit was hit, and the current row is already closed.
                If IsEval Then
                    EvalCounter += 1
                    If EvalCounter >= EVAL_RECORD_COUNT Then
                        EvalLimiter = True
                        Exit Sub
                    End If
                End If
                rowstringBuilder.Length = 0
            End While

        Catch ex As Exception
            ' Errors are logged and not rethrown, so the caller cannot tell a failed export from a
            ' finished one.
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "AppendDataReaderforMDB")

        End Try
    End Sub


End Class
