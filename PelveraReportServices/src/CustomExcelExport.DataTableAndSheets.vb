' Streams DataTable rows into an Excel workbook through the shared ExcelReportwriter. When a sheet
' reaches its row limit, it closes the document, appends a worksheet to the file on disk, reopens
' it and carries on in the next worksheet part. AppendDataFromDataTable drives the writing and
' calls InsertNewSheetAndUpdateSheetsIndex, which uses InsertNewWorksheets and then rebuilds
' ReportDocument, CurrentWorkbookPart, Items, WorksheetPartItem and the writer. Flags kept across
' calls put the preamble rows in once per workbook and the column headers once per sheet. Two
' other methods remove a named sheet along with the defined names that refer to it.
Imports System.Text
Imports DocumentFormat.OpenXml.Spreadsheet
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml


Partial Public Class CustomExcelExport


    ''' <summary>
    ''' Can be called repeatedly for successive tables. Rows go into whatever element
    ''' ExcelReportwriter has open, and InsertNewSheetAndUpdateSheetsIndex leaves a SheetData open
    ''' for this. Every value is written as a string cell. Any exception is logged and the method
    ''' returns with the writer wherever it stopped.
    ''' </summary>
    Public Sub AppendDataFromDataTable(ByVal grd As DataTable)
        Dim aFieldValue As New StringBuilder
        Dim aCell As Cell
        Dim aRow As Row
        Dim aCellValue As CellValue
        Try
            ' The preamble is written once per workbook: a row with product name, version and
            ' current timestamp, then an empty spacer row.
            If IsProductInfoWritten = False Then
                IsProductInfoWritten = True
                aRow = New Row
                ExcelReportwriter.WriteStartElement(aRow)
                aCell = New Cell
                aCell.DataType = CellValues.String
                aCellValue = New CellValue
                aCellValue.Text = Productname & " v" & productVersion & " , " & DateTime.Now
                aCell.Append(aCellValue)
                ExcelReportwriter.WriteElement(aCell)
                ExcelReportwriter.WriteEndElement()
                aRow = New Row
                ExcelReportwriter.WriteStartElement(aRow)
                ExcelReportwriter.WriteEndElement()
            End If

            If IsHeaderWritten = False Then
                IsHeaderWritten = True
                ' Each header entry becomes its own "key: value" row, in Keys enumeration order,
                ' followed by one blank spacer row. TryGetValue always finds the key because it
                ' comes from Keys.
                For Each objKeyValuePair In ReportHeaders.Keys
                    Dim aKey As String = objKeyValuePair
                    Dim aRowh As New Row()
                    ExcelReportwriter.WriteStartElement(aRowh)
                    Dim strValue As String = String.Empty
                    ReportHeaders.TryGetValue(aKey, strValue)

                    Dim aCellh As New Cell
                    aCellh.DataType = CellValues.String
                    Dim aCellValueh As New CellValue
                    aCellValueh.Text = aKey & ": " & strValue
                    aCellh.Append(aCellValueh)
                    ExcelReportwriter.WriteElement(aCellh)
                    ExcelReportwriter.WriteEndElement()
                Next
                aRow = New Row
                ExcelReportwriter.WriteStartElement(aRow)
                ExcelReportwriter.WriteEndElement()
            End If

            ' This column-name row appears once per sheet. The flag is reset when switching sheets
            ' so the header is repeated there.
            If IsReportInitialized = False Then
                IsReportInitialized = True
                Dim sb As New StringBuilder()
                Dim aRowHead As New Row
                ExcelReportwriter.WriteStartElement(aRowHead)
                For Each col As DataColumn In grd.Columns
                    Dim aCellH As New Cell
                    aCellH.DataType = CellValues.String
                    Dim aCellValueH As New CellValue
                    aCellValueH.Text = col.ColumnName.ToString()
                    aCellH.Append(aCellValueH)
                    ExcelReportwriter.WriteElement(aCellH)
                Next
                ExcelReportwriter.WriteEndElement()
            End If

            For Each aRowData As DataRow In grd.Rows
                ' Once the evaluation limit is reached, this call leaves the loop. Later calls
                ' walk their rows without writing any of them.
                If EvalLimiter Then
                    Continue For
                End If
                Dim aRowD As New Row
                ExcelReportwriter.WriteStartElement(aRowD)
                For aColIndex = 0 To grd.Columns.Count - 1
                    If DataAvailable = False Then
                        DataAvailable = True
                    End If
                    Dim aCellData As New Cell
                    aCellData.DataType = CellValues.String
                    Dim aCellValDat As New CellValue
                    If IsDBNull(aRowData.Item(aColIndex).ToString()) Then
                        aFieldValue.Length = 0
                        aFieldValue.Append("")
                    Else
                        aFieldValue.Append(aRowData.Item(aColIndex).ToString())
                    End If
                    aCellValDat.Text = aFieldValue.ToString
                    aCellData.Append(aCellValDat)
                    ExcelReportwriter.WriteElement(aCellData)

                    ' The builder is cleared after every cell so values do not accumulate across
                    ' columns.
                    aFieldValue.Length = 0
                Next

                ' AddedRowIndex counts data rows only, not header or spacer rows. With
                ' RowsPerPage = 1000, the 1000th data row triggers the move to the next
                ' sheet.
                AddedRowIndex += 1
                ' At the limit StartIndex moves to the next worksheet part. The switch proceeds
                ' only if Items, read before any sheet is added, has more entries than the new
                ' StartIndex. For example, with two parts and StartIndex going from 0 to 1 it
                ' proceeds; with one part it logs and stops.
                If AddedRowIndex >= RowsPerPage Then
                    Dim relId As String = CurrentWorkbookPart.GetIdOfPart(WorksheetPartItem)
                    StartIndex += 1
                    AddedRowIndex = 0

                    If StartIndex > 0 AndAlso Items.Count > StartIndex Then
                        AddedRowIndex = 0
                        IsReportInitialized = False
                        ' The first call closes the data row just written and the second closes
                        ' SheetData, before the writer is closed.
                        ExcelReportwriter.WriteEndElement()
                        ExcelReportwriter.WriteEndElement()

                        ExcelReportwriter.Close()

                        ' This closes and reopens ReportDocument, which is why
                        ' CurrentWorkbookPart, Items and WorksheetPartItem are read
                        ' again afterwards. It also opens the writer on the new sheet, with
                        ' Worksheet, the column widths and SheetData started.
                        InsertNewSheetAndUpdateSheetsIndex()
                        WorksheetPartItem = Items(CInt(StartIndex))

                        If IsReportInitialized = False Then
                            IsReportInitialized = True
                            Dim aRowhead As New Row
                            ExcelReportwriter.WriteStartElement(aRowhead)
                            For Each col As DataColumn In grd.Columns
                                Dim aCELLhead As New Cell
                                aCELLhead.DataType = CellValues.String
                                Dim aCellValuehead As New CellValue
                                aCellValuehead.Text = col.ColumnName.ToString()
                                aCELLhead.Append(aCellValuehead)
                                ExcelReportwriter.WriteElement(aCELLhead)
                            Next
                            ExcelReportwriter.WriteEndElement()
                        End If

                        ' Opens an empty row so the WriteEndElement after this block, shared with
                        ' the normal path, has a row to close. Each new sheet therefore gets an
                        ' empty row after its header.
                        ExcelReportwriter.WriteStartElement(New Row)
                    Else
                        WriteToLog(Err.Number, "Exiting since there are no more sheets to fill data", MODULE_NAME, "AppendDatafromDataTable")
                        ' This closes only the current data row. Remaining rows are not written
                        ' and SheetData and Worksheet stay open.
                        ExcelReportwriter.WriteEndElement()
                        Exit Sub
                    End If
                End If
                ExcelReportwriter.WriteEndElement()

                ' Only rows actually written count toward the evaluation limit.
                If IsEval = True Then
                    EvalCounter += 1
                    If EvalCounter >= EVAL_RECORD_COUNT Then
                        EvalLimiter = True
                        Exit For
                    End If
                End If
                aFieldValue.Length = 0
            Next
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "AppendDataFromDataTable")
        End Try
    End Sub


    ''' <summary>
    ''' Looks the sheet up by newsheetName and does nothing if none matches. Otherwise it removes
    ''' the Sheet entry and its part, drops defined names mentioning "name!", and removes
    ''' calculation-chain cells carrying that SheetId, then saves.
    ''' </summary>
    Private Sub DeleteSecondWorkSheet(existingSheetName As String, newsheetName As String)

        Dim sds As DefinedNames
        Dim result = From worksheetPart In ReportDocument.WorkbookPart.Workbook.Descendants(Of Sheet)() Where worksheetPart.Name = newsheetName
        Dim deletesheet As Sheet = result.FirstOrDefault()
        If result.FirstOrDefault IsNot Nothing Then
            Dim existingsheetid As String = deletesheet.SheetId

            Dim existingworksheetPart As WorksheetPart = ReportDocument.WorkbookPart.GetPartById(deletesheet.Id)
            deletesheet.Remove()
            ReportDocument.WorkbookPart.DeletePart(existingworksheetPart)
            sds = ReportDocument.WorkbookPart.Workbook.Descendants(Of DefinedNames).FirstOrDefault()

            If sds IsNot Nothing Then
                ' ToList takes a snapshot so nodes can be removed while iterating.
                For Each aNode As DefinedName In sds.ToList()
                    ' The match is purely textual, so deleting "Data" also removes names referring
                    ' to "MyData!".
                    If aNode.Text.Contains(newsheetName & "!") Then
                        aNode.Remove()
                    End If
                Next
            End If
            Dim workbookPart As WorkbookPart = ReportDocument.WorkbookPart
            Dim calculationChainPart = workbookPart.CalculationChainPart
            If calculationChainPart IsNot Nothing Then
                ' Materialised before removal so the chain is not modified during enumeration.
                Dim calculationCellsToDelete = calculationChainPart.CalculationChain.Descendants(Of CalculationCell)().Where(Function(calc) calc.SheetId = existingsheetid).ToList()

                For Each calculationCell In calculationCellsToDelete
                    calculationCell.Remove()
                Next

                ' A calculation chain left with no cells is deleted rather than kept empty.
                If calculationChainPart.CalculationChain.Count() = 0 Then
                    workbookPart.DeletePart(calculationChainPart)
                End If
            End If
            ReportDocument.WorkbookPart.Workbook.Save()
        End If

    End Sub

    ''' <summary>
    ''' Does the same removal without touching the calculation chain. If no sheet matches, reading
    ''' SheetId throws, the error is logged and the workbook is left unchanged.
    ''' </summary>
    Private Sub DeleteAWorkSheet(ByVal existingSheetName As String, newsheetName As String)
        Try

            Dim myIdVal As String = ""
            Dim aBook = ReportDocument.WorkbookPart
            Dim result = From worksheetPart In aBook.Workbook.Descendants(Of Sheet)() Where worksheetPart.Name = newsheetName
            Dim deletesheet As Sheet = result.FirstOrDefault()
            Dim sds As DefinedNames
            myIdVal = deletesheet.SheetId

            Dim existingworksheetPart As WorksheetPart = aBook.GetPartById(deletesheet.Id)
            deletesheet.Remove()
            aBook.DeletePart(existingworksheetPart)
            sds = aBook.Workbook.Descendants(Of DefinedNames).FirstOrDefault()

            If sds IsNot Nothing Then
                For Each aNode As DefinedName In sds.ToList()
                    If aNode.Text.Contains(newsheetName & "!") Then
                        aNode.Remove()
                    End If
                Next
            End If

            aBook.Workbook.Save()
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "DeleteAWorkSheet")
        End Try
    End Sub

    Private Sub InsertNewSheetAndUpdateSheetsIndex()
        Try
            ' Closing first lets InsertNewWorksheets open the same file for editing. The document
            ' is then reopened so the added part is visible.
            ReportDocument.Close()

            ' Runs once, so each call adds exactly one worksheet.
            For i As Integer = 1 To 1
                InsertNewWorksheets(InputFileName)
            Next

            Items = CurrentWorkbookPart.WorksheetParts.[Select](Function(x) x).ToList()
            ' reopen the document because in new file we have to select the new worksheet
            ReportDocument = SpreadsheetDocument.Open(InputFileName, True)
            CurrentWorkbookPart = ReportDocument.WorkbookPart
            ' get worksheets
            Items = CurrentWorkbookPart.WorksheetParts.[Select](Function(x) x).ToList()
            ' StartIndex must be a valid index into Items here, or the lookup throws
            ' and the error is only logged.
            If Items.Count > 0 Then
                WorksheetPartItem = Items(CInt(StartIndex))
            End If
            ' Starts Worksheet, optional Columns and SheetData on the part at StartIndex, leaving
            ' Worksheet and SheetData open for AppendDataFromDataTable's rows.
            ExcelReportwriter = OpenXmlWriter.Create(WorksheetPartItem)
            ExcelReportwriter.WriteStartElement(New Worksheet())

            ' Columns must precede SheetData in a worksheet. A single Column element spans every
            ' column. For example, ExcelColumnCount 8 gives min 1, max 8, width 25.
            If ExcelColumnCount <> 0 Then
                ExcelReportwriter.WriteStartElement(New Columns())
                Dim attributes As New List(Of OpenXmlAttribute)
                attributes.Add(New OpenXmlAttribute("min", Nothing, "1"))
                attributes.Add(New OpenXmlAttribute("max", Nothing, CStr(ExcelColumnCount)))
                attributes.Add(New OpenXmlAttribute("width", Nothing, "25"))
                attributes.Add(New OpenXmlAttribute("bestFit", Nothing, "1"))
                ExcelReportwriter.WriteStartElement(New Column(), attributes)
                ExcelReportwriter.WriteEndElement() ' column
                ExcelReportwriter.WriteEndElement() ' columns
            End If

            ExcelReportwriter.WriteStartElement(New SheetData())
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "InsertNewSheetAndUpdateSheetsIndex")
        End Try
    End Sub

    ''' <summary>
    ''' Opens the file independently of ReportDocument, so the file must not be held open elsewhere.
    ''' Adds a worksheet part with empty SheetData, links it through a new relationship id and
    ''' registers a Sheet entry.
    ''' </summary>
    Public Sub InsertNewWorksheets(ByVal docName As String)

        ' Open the document for editing.
        Try
            Using document As SpreadsheetDocument = SpreadsheetDocument.Open(docName, True)
                ' Add a new worksheet part to the workbook.
                Dim newWorksheetPart As WorksheetPart = document.WorkbookPart.AddNewPart(Of WorksheetPart)()
                newWorksheetPart.Worksheet = New Worksheet(New SheetData())
                newWorksheetPart.Worksheet.Save()

                Dim sheets As Sheets = document.WorkbookPart.Workbook.GetFirstChild(Of Sheets)()
                Dim relationshipId As String = document.WorkbookPart.GetIdOfPart(newWorksheetPart)

                ' Get a unique ID for the new worksheet.
                Dim sheetId As UInteger = 1
                If sheets.Elements(Of Sheet)().Count() > 0 Then
                    ' Using max plus one keeps the id unique despite gaps. For example, ids 1, 2
                    ' and 5 give 6 and the name "Sheet6".
                    sheetId = (From s In sheets.Elements(Of Sheet)() Select s.SheetId.Value).Max() + 1
                End If

                ' Append the new worksheet and associate it with the workbook.
                Dim sheetName As String = "Sheet" & sheetId
                Dim sheet As New Sheet()
                sheet.Id = relationshipId
                sheet.SheetId = sheetId
                sheet.Name = sheetName

                sheets.Append(sheet)
                document.WorkbookPart.Workbook.Save()
            End Using
        Catch ex As Exception
            ' The failure is logged under the name InsertWorksheet and the method returns
            ' normally, so the caller goes on to reopen the document regardless.
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "InsertWorksheet")
            Return
        End Try
    End Sub

End Class
