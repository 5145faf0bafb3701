' Streams the rows of SQL data readers into an Open XML spreadsheet through the shared writer
' ExcelReportwriter, which AppendDatareaderforSQL expects to be open inside SheetData.
' CreateSpreadsheetWorkbook builds and closes a one-sheet package with its stylesheet.
' AppendDatareaderforSQL can then be called once per reader; flags, the ColumnCells cache,
' AddedRowIndex and StartIndex are class state, so they carry over from call to call. When a sheet
' reaches RowsPerPage rows, writing moves on to the next worksheet part in Items.
' EndReportProcessing comes last, writing an optional legend and closing the elements, the writer
' and ReportDocument.
Imports System.IO
Imports System.Text
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet
Imports System.Data.SqlClient


Partial Public Class CustomExcelExport

#Region "8. Public methods................................................................................................"
    ''' <summary>
    ''' Streams one reader's rows into the open sheet through ExcelReportwriter. The title line, report
    ''' headers and column headings are each written only once, guarded by their flags, so later
    ''' calls only add data rows. Any exception is logged and swallowed, so the caller gets no
    ''' failure signal and the writer may be left inside an open element.
    ''' </summary>
    Public Sub AppendDatareaderforSQL(ByVal dataReader As SqlDataReader, ByVal Headers As List(Of String), Optional ByVal IsHighlightNeeded As Boolean = False, Optional ByVal ItemstoHighlightwithColor As Dictionary(Of String, String) = Nothing, Optional ByVal Columnkey As String = "", Optional ByVal ItemstoHiglight As List(Of String) = Nothing, Optional ByVal PermissionstoHighlight As List(Of String) = Nothing, Optional ByVal AccounttoHighlight As List(Of String) = Nothing, Optional ByVal ItemstoHighlightwithBackColor As Dictionary(Of String, String) = Nothing)
        ' Position of the current column within Headers, used to read ColumnCells by position.
        Dim columnIndex As Integer
        ' Holds one cell's text at a time; it is cleared after each cell and again after each row.
        Dim reportRowBuilder As StringBuilder = New StringBuilder
        Dim highlight As Boolean
        Dim Color As String
        Dim isHighlightcomments As String
        ' Counts "Modified" matches over the whole call, not per row, to cycle their colour.
        Dim counter As Integer
        ' These flags are passed to the mGlob matchers and then to GetHighlightcomments; this
        ' method never resets them between rows.
        Dim IsAccountAssigned, Isline, IsAccountSelected, ispermissionAssigned As Boolean
        Dim highlightingkeys As List(Of String)
        Dim IsDataFilled As Boolean = False
        IsAccountAssigned = False
        ispermissionAssigned = False
        IsAccountSelected = False
        isHighlightcomments = String.Empty
        highlightingkeys = New List(Of String)
        Color = "red"
        highlight = False
        Isline = False
        counter = 0
        Dim BackColor As String = ""
        Dim IsItemToHighLightWithBackColor As Boolean = False
        Dim CreateNewRow As Boolean = False
        Dim highlightingBackKeys As List(Of String) = New List(Of String)
        Try
            'Write some sheet related information once only(Platform name ,current date)
            If IsProductInfoWritten = False Then
                ' The flag is set before writing, so the title is not written a second time even
                ' if a write below throws.
                IsProductInfoWritten = True

                Dim CreateSheetdetails As Row = New Row()
                ExcelReportwriter.WriteStartElement(CreateSheetdetails)
                Dim cells As Cell = New Cell()
                cells.DataType = CellValues.String
                ' StyleIndex values are positions in the stylesheet that CreateSpreadsheetWorkbook
                ' installs from CreateStylesheet.
                cells.StyleIndex = 14
                Dim cellValue As New CellValue()
                ' With Productname "X" and productVersion "2.1" the text is "X v2.1 , " followed
                ' by the current date and time in the current culture's format.
                cellValue.Text = String.Concat(Productname, " v", productVersion, " , ", CStr(DateTime.Now))
                cells.Append(cellValue)
                ExcelReportwriter.WriteElement(cells)
                ExcelReportwriter.WriteEndElement()

                ' An empty row separates the title from the report headers.
                Dim emptyrow As Row = New Row
                ExcelReportwriter.WriteStartElement(emptyrow)
                ExcelReportwriter.WriteEndElement()
                CreateSheetdetails = Nothing
                cells = Nothing
                cellValue = Nothing
                emptyrow = Nothing

            End If
            If IsHeaderWritten = False Then
                IsHeaderWritten = True
                Dim HeaderName As String = String.Empty
                Dim ReportHeader As Row = New Row
                ' Writes one row per ReportHeaders entry as "key: value"; key "Server" with value
                ' "DB1" gives "Server: DB1". Rows follow the dictionary's key order.
                For Each item In ReportHeaders.Keys
                    Dim cell As Cell = New Cell()
                    Dim newrow As Row = New Row
                    Dim cellValue As New CellValue()
                    cell.StyleIndex = 14
                    ExcelReportwriter.WriteStartElement(newrow)
                    ReportHeaders.TryGetValue(item, HeaderName)
                    cell.DataType = CellValues.String
                    cellValue.Text = String.Concat(item, ": ", HeaderName)
                    cell.Append(cellValue)
                    ExcelReportwriter.WriteElement(cell)
                    ExcelReportwriter.WriteEndElement()
                    cellValue = Nothing
                    newrow = Nothing
                    cell = Nothing
                Next
                ' A blank row separates the report headers from the column headings.
                ExcelReportwriter.WriteStartElement(ReportHeader)
                ExcelReportwriter.WriteEndElement()
                ReportHeader = Nothing
            End If
            'Write headers at first once
            If IsReportInitialized = False Then
                IsReportInitialized = True
                Dim rowElement As Row = New Row()
                ExcelReportwriter.WriteStartElement(rowElement)
                ' Heading cells follow Headers order, which is also the order of every data cell
                ' below.
                For Each colName In Headers
                    Dim cell As Cell = New Cell()
                    cell.DataType = CellValues.String
                    cell.StyleIndex = 13
                    Dim cellValue As New CellValue()
                    cellValue.Text = colName
                    cell.Append(cellValue)
                    ExcelReportwriter.WriteElement(cell)
                    cell = Nothing
                    cellValue = Nothing
                Next
                ' The extra heading is written only in list-based highlighting mode, with neither
                ' colour dictionary given; it sits above the comment cell that is added for rows
                ' matched in that mode.
                If (IsHighlightNeeded = True And ItemstoHighlightwithColor Is Nothing And ItemstoHighlightwithBackColor Is Nothing) Then
                    Dim cell As Cell = New Cell()
                    cell.DataType = CellValues.String
                    cell.StyleIndex = 13
                    Dim cellValue As New CellValue()
                    cellValue.Text = "Highlight Comments"
                    cell.Append(cellValue)
                    ExcelReportwriter.WriteElement(cell)
                End If
                rowElement = Nothing
                ExcelReportwriter.WriteEndElement()
            End If
            ' The dictionary keys are copied into lists once, before the row loop, and scanned for
            ' every column.
            If (IsHighlightNeeded = True And Not IsNothing(ItemstoHighlightwithColor)) Then
                For Each key In ItemstoHighlightwithColor.Keys
                    highlightingkeys.Add(key)
                Next
            End If
            If (IsHighlightNeeded = True And Not IsNothing(ItemstoHighlightwithBackColor)) Then
                For Each key In ItemstoHighlightwithBackColor.Keys
                    highlightingBackKeys.Add(key)
                Next
            End If
            While (dataReader.Read())
                '2. here create Row node in xml
                Dim newRow2 As Row = New Row()
                ExcelReportwriter.WriteStartElement(newRow2)
                ' This first pass only chooses one style for the whole row. Flags are reset for
                ' each column, and the first match leaves the loop, so the first matching column
                ' and key decide the style.
                For Each column In Headers
                    IsDataFilled = False
                    highlight = False
                    IsItemToHighLightWithBackColor = False
                    If (IsHighlightNeeded AndAlso Not IsNothing(ItemstoHighlightwithColor)) Then
                        For Each highlightKey As String In highlightingkeys
                            If (mGlob.IsListContaningValue(dataReader(column).ToString(), highlightKey, column, Columnkey, Isline)) Then
                                highlight = True
                                ' "Modified" matches follow a cycle: with counter at 1 and 2 the
                                ' mapped colour is used, at 3 and 4 it is "Black", and at 4 the
                                ' counter goes back to 0, so the fifth match uses the mapped
                                ' colour again.
                                If (String.Equals("Modified", highlightKey, StringComparison.InvariantCultureIgnoreCase) = True) Then
                                    counter = counter + 1
                                    If (counter = 3) Then
                                        Color = "Black"
                                    ElseIf (counter = 4) Then
                                        Color = "Black"
                                        counter = 0
                                    Else : Color = ItemstoHighlightwithColor(highlightKey)
                                    End If
                                    GoTo ColumnScanCompleted
                                Else : Color = ItemstoHighlightwithColor(highlightKey)
                                    GoTo ColumnScanCompleted
                                End If
                            End If

                        Next
                    ElseIf (IsHighlightNeeded AndAlso (mGlob.IsListContaningItem(dataReader(column).ToString(), ItemstoHiglight, column, IsAccountAssigned) Or mGlob.IsListContaningPermissioons(dataReader(column).ToString(), PermissionstoHighlight, column, ispermissionAssigned) Or mGlob.IsListContaningselectedAccounts(dataReader(column).ToString(), AccounttoHighlight, column, IsAccountSelected))) Then
                        ' List mode: every cell in this row gets style 1, and a comment cell is
                        ' added after the row's cells.
                        IsDataFilled = True
                        Exit For
                    End If
                    ' A column is checked for a back colour only when no text colour matched it,
                    ' since a text-colour match jumps straight to the label.
                    If (IsHighlightNeeded AndAlso Not IsNothing(ItemstoHighlightwithBackColor)) Then
                        For Each highlightKey As String In highlightingBackKeys
                            If (mGlob.IsValueContainingInListForBackColor(dataReader(column).ToString(), highlightKey, column, Columnkey, Isline)) Then
                                BackColor = ItemstoHighlightwithBackColor(highlightKey)
                                IsItemToHighLightWithBackColor = True
                                GoTo ColumnScanCompleted
                            End If
                        Next
                    End If
                Next
' Reached either by a GoTo on a match or when the scan finishes with no match.
ColumnScanCompleted:
                columnIndex = 0
                CreateNewRow = False
                ' Second pass: writes one cell per heading with the style chosen above and
                ' repeated-value suppression.
                For Each column In Headers
                    Dim newcell As Cell = New Cell()
                    newcell.DataType = CellValues.String
                    Dim newcellValue As New CellValue()
                    reportRowBuilder.Append(dataReader(column).ToString())
                    ' Later assignments win, so back colour (style 15) overrides a text colour,
                    ' and a text colour overrides list mode.
                    If (IsDataFilled = True) Then newcell.StyleIndex = 1

                    If (highlight = True) Then
                        ' Colour names are compared case-sensitively; any other spelling leaves
                        ' the style that was set before.
                        If (Color = "Red") Then
                            newcell.StyleIndex = 1
                        ElseIf (Color = "Green") Then
                            newcell.StyleIndex = 7
                        ElseIf (Color = "Blue") Then
                            newcell.StyleIndex = 8
                        ElseIf (Color = "Black") Then
                            newcell.StyleIndex = 0
                        End If
                    End If
                    If IsItemToHighLightWithBackColor = True Then
                        newcell.StyleIndex = 15
                    End If
                    'compare with rowdetailcahce
                    If (ColumnCells.Count = Headers.Count) Then
                        If (CreateNewRow = False) Then
                            If (String.Equals(ColumnCells.Values(columnIndex), reportRowBuilder.ToString(), StringComparison.InvariantCultureIgnoreCase) = True) Then
                                newcellValue.Text = ""
                                newcell.Append(newcellValue)
                                ExcelReportwriter.WriteElement(newcell)
                            Else : newcellValue.Text = reportRowBuilder.ToString()
                                newcell.Append(newcellValue)
                                ExcelReportwriter.WriteElement(newcell)
                                CreateNewRow = True
                            End If
                        Else : newcellValue.Text = reportRowBuilder.ToString()
                            newcell.Append(newcellValue)
                            ExcelReportwriter.WriteElement(newcell)
                        End If

                        'Recapture the value if there is change
                        If (ColumnCells.Keys(columnIndex) = column) Then
                            ColumnCells.Remove(column)
                            ColumnCells.Add(column, dataReader(column).ToString())
                        End If
                    Else
                        newcellValue.Text = reportRowBuilder.ToString()
                        newcell.Append(newcellValue)
                        ExcelReportwriter.WriteElement(newcell)
                        ' First data row, or a cache that is not yet complete: write the full
                        ' value and start caching it.
                        ColumnCells.Add(column, dataReader(column).ToString())
                    End If

                    columnIndex = columnIndex + 1
                    reportRowBuilder.Length = 0
                    newcell = Nothing
                    newcellValue = Nothing
                Next
                'For highlight comments
                If (IsDataFilled = True) Then
                    ' The comment text comes from the three flags; an empty result adds no cell.
                    isHighlightcomments = mGlob.GetHighlightcomments(IsAccountAssigned, ispermissionAssigned, IsAccountSelected)
                    If (String.IsNullOrEmpty(isHighlightcomments) = False) Then
                        Dim newhighlightcomment As Cell = New Cell()
                        newhighlightcomment.DataType = CellValues.String
                        Dim newhighlightcommentValue As New CellValue()
                        newhighlightcommentValue.Text = isHighlightcomments
                        newhighlightcomment.Append(newhighlightcommentValue)
                        newhighlightcomment.StyleIndex = 1
                        ExcelReportwriter.WriteElement(newhighlightcomment)
                    End If
                End If
                newRow2 = Nothing
                ' AddedRowIndex counts data rows in the current sheet and persists between calls.
                AddedRowIndex += 1


                'Creating new sheet if rowcount reaches max allowed rowcount in a sheet
                If (AddedRowIndex >= RowsPerPage) Then
                    Dim workSheetPartID As String = CurrentWorkbookPart.GetIdOfPart(WorksheetPartItem)
                    StartIndex += 1
                    AddedRowIndex = 0
                    ' Only sheet parts already in Items can be used. When they run
                    ' out, the method logs and stops, and the rows left in the reader are
                    ' never read.
                    If (StartIndex > 0 AndAlso Items.Count > StartIndex) Then
                        AddedRowIndex = 0
                        ' Cleared so that the column headings are repeated at the top of the new
                        ' sheet.
                        IsReportInitialized = False
                        ' Closes the current row and then SheetData, before the writer of the
                        ' finished part is closed.
                        ExcelReportwriter.WriteEndElement()
                        ExcelReportwriter.WriteEndElement()
                        ExcelReportwriter.Close()
                        ' This also opens the writer on the new sheet, with Worksheet, the
                        ' column widths and SheetData started.
                        InsertNewSheetAndUpdateSheetsIndex()
                        WorksheetPartItem = Items(CInt(StartIndex))
                        If (IsReportInitialized = False) Then
                            IsReportInitialized = True
                            Dim newRowheadeing As Row = New Row()
                            ExcelReportwriter.WriteStartElement(newRowheadeing)
                            For Each colName In Headers
                                Dim columnHeading As Cell = New Cell()
                                columnHeading.DataType = CellValues.String
                                Dim columnHeadingValue As New CellValue()
                                columnHeadingValue.Text = colName
                                columnHeading.Append(columnHeadingValue)
                                ExcelReportwriter.WriteElement(columnHeading)
                                columnHeading = Nothing
                                columnHeadingValue = Nothing
                            Next
                            ExcelReportwriter.WriteEndElement()
                            newRowheadeing = Nothing
                        End If
                        ' Opens a placeholder row so that the WriteEndElement after this block
                        ' still closes a row and starts and ends stay balanced.
                        ExcelReportwriter.WriteStartElement(New Row())
                    Else
                        ' The row is closed, but SheetData and Worksheet are left open for
                        ' EndReportProcessing to close.
                        mGlob.WriteToLog(CStr(Err.Number), "Exiting since there are no more sheets to fill data", MODULE_NAME, "AppendDatareaderforSQL")
                        ExcelReportwriter.WriteEndElement()
                        Exit Sub
                    End If

                End If

                ' Ends the row started for this record, or the placeholder row on a new sheet.
                ExcelReportwriter.WriteEndElement()

                ' mGlob.EvalCounter is shared across calls. Once it reaches EVAL_RECORD_COUNT,
                ' EvalLimiter is set and the method returns after the row is closed, leaving the
                ' remaining reader rows unread.
                If (IsEval) Then
                    mGlob.EvalCounter += 1
                    If mGlob.EvalCounter >= mGlob.EVAL_RECORD_COUNT Then
                        EvalLimiter = True
                        Exit Sub
                    End If
                End If
                'clear main string builder for next loop
                reportRowBuilder.Length = 0
            End While
        Catch ex As Exception
            ' Err.Number and Err.Description describe the exception caught here.
            mGlob.WriteToLog(CStr(Err.Number), Err.Description, MODULE_NAME, "AppendDatareaderforSQL")
        End Try
    End Sub
    ''' <summary>
    ''' Call this once, after the last append. It adds an optional legend after a blank row,
    ''' closes SheetData and Worksheet, and then closes the writers. Any later write to ExcelReportwriter
    ''' will fail.
    ''' </summary>
    Public Sub EndReportProcessing(Optional ByVal legends As String = "")
        Dim legend As String = ""
        Dim reportRowBuilder As StringBuilder = New StringBuilder

        Try
            ' Only a legend that is not empty is written: a blank row first, then the legend text
            ' in the first cell of its own row.
            If (String.Equals(String.Empty, legends, StringComparison.InvariantCultureIgnoreCase) = False) Then


                ExcelReportwriter.WriteStartElement(New Row)
                ExcelReportwriter.WriteEndElement()
                legend = legends
                ExcelReportwriter.WriteStartElement(New Row)
                Dim cells As Cell = New Cell()
                cells.DataType = CellValues.String
                Dim cellValue As New CellValue()
                reportRowBuilder.Append(legend.ToString())
                cellValue.Text = reportRowBuilder.ToString()
                cells.Append(cellValue)
                ExcelReportwriter.WriteElement(cells)
                ExcelReportwriter.WriteEndElement()

            End If
            ' Closes SheetData and then Worksheet; this assumes no row is open, which is the case
            ' after an append returns normally.
            ExcelReportwriter.WriteEndElement()
            ExcelReportwriter.WriteEndElement()

            ' The writer is finished and released before the document is closed, so the part
            ' content is complete when the package is saved.
            ExcelReportwriter.Close()
            ExcelReportwriter.Dispose()
            ReportDocument.Close()

        Catch ex As Exception
            mGlob.WriteToLog(CStr(Err.Number), Err.Description, MODULE_NAME, "EndReportProcessing")
        End Try
    End Sub

    ''' <summary>
    ''' Creates the file as a package with one empty sheet named "Sheet1" and a stylesheet that the
    ''' StyleIndex values refer to, then closes it. Any failure is only logged, so the caller cannot
    ''' tell whether the file was created.
    ''' </summary>
    Public Sub CreateSpreadsheetWorkbook(ByVal filepath As String)
        Try
            ' Create a spreadsheet document by supplying the filepath. 
            ' By default, AutoSave = true, Editable = true, and Type = xlsx. 
            Dim spreadsheetDocument As SpreadsheetDocument = SpreadsheetDocument.Create(filepath, SpreadsheetDocumentType.Workbook)

            ' Add a WorkbookPart to the document. 
            Dim workbookpart As WorkbookPart = spreadsheetDocument.AddWorkbookPart()
            ' The workbook starts empty; the Sheets collection is added below.
            workbookpart.Workbook = New Workbook()

            ' Add a WorksheetPart to the WorkbookPart. 
            Dim worksheetPart As WorksheetPart = workbookpart.AddNewPart(Of WorksheetPart)()
            ' The worksheet begins with an empty SheetData, which receives the rows.
            worksheetPart.Worksheet = New Worksheet(New SheetData())

            ' Add Sheets to the Workbook.
            Dim sheets As Sheets = spreadsheetDocument.WorkbookPart.Workbook.AppendChild(Of Sheets)(New Sheets())

            ' Append a new worksheet and associate it with the workbook.
            Dim sheet As Sheet = New Sheet()
            ' The relationship id links the Sheet entry to the worksheet part added above.
            sheet.Id = spreadsheetDocument.WorkbookPart.GetIdOfPart(worksheetPart)
            sheet.SheetId = 1
            sheet.Name = "Sheet" & sheet.SheetId.ToString()
            sheets.Append(sheet)

            ' The workbook is saved before the styles part is added; the stylesheet is saved on
            ' its own.
            workbookpart.Workbook.Save()

            Dim stylesPart = workbookpart.AddNewPart(Of WorkbookStylesPart)()
            stylesPart.Stylesheet = CreateStylesheet()
            stylesPart.Stylesheet.Save()

            ' Closing writes the package to filepath, and no writer stays open on it afterwards.
            spreadsheetDocument.Close()
        Catch ex As Exception
            mGlob.WriteToLog(CStr(Err.Number), Err.Description, MODULE_NAME, "CreateSpreadsheetWorkbook")
        End Try
    End Sub
#End Region

End Class
