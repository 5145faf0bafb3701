Imports System.Data
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet
Imports System.IO
Imports System.Text
Imports System.Windows.Forms

Partial Public Class CustomExcelExport


#Region "Methods"

	Public Sub InsertWorksheet(ByVal docName As String)
		Try
			Dim mySheets As Sheets
			' Open the document for editing.
			Using spreadSheet As SpreadsheetDocument = SpreadsheetDocument.Open(docName, True)
				'Add new worksheet part to the workbook
				Dim newWorksheetPart As WorksheetPart = spreadSheet.WorkbookPart.AddNewPart(Of WorksheetPart)()
				newWorksheetPart.Worksheet = New Worksheet(New SheetData())
				newWorksheetPart.Worksheet.Save()

				'append newly added sheet to the end of the sheets collection
				mySheets = spreadSheet.WorkbookPart.Workbook.GetFirstChild(Of Sheets)()
				' This relationship id links the new sheet entry to its worksheet part.
				Dim Id As String = spreadSheet.WorkbookPart.GetIdOfPart(newWorksheetPart)

				'set sheet id as one more than the highest existing one
				Dim Sheetid As UInt32 = 1
				If mySheets.Elements(Of Sheet)().Count > 0 Then
					' A new id one above the highest keeps ids unique. With ids 1 to 3 the sheet
					' becomes 4, named "Sheet4".
					Sheetid = mySheets.Elements(Of Sheet)().Select(Function(S) S.SheetId.Value).Max() + 1
				End If
				Dim SheetName As String = "Sheet" & Sheetid
				Dim newSheet As New Sheet
				newSheet.Id = Id
				newSheet.SheetId = Sheetid
				newSheet.Name = SheetName
				mySheets.Append(newSheet) 'add newly created sheet
				spreadSheet.WorkbookPart.Workbook.Save()
			End Using
		Catch ex As Exception
			' Errors are only logged and not rethrown, so callers see no failure.
			WriteToLog(Err.Number, Err.Description, MODULE_NAME, NameOf(InsertWorksheet))
		End Try
	End Sub

	Public Sub ExportContentsToExcelUsingCSV()
		Dim i As Long = 0, SheetWriteCount As Long = 0
		Dim TotalSheets As Long = 0
		Dim xmlWriter As OpenXmlWriter
		Try
			Using mySpreadsheet As SpreadsheetDocument = SpreadsheetDocument.Open(InputFileName, True)
				Dim mySheet As WorkbookPart = mySpreadsheet.WorkbookPart

				Dim WorksheetsList As New List(Of WorksheetPart)
				WorksheetsList = mySheet.WorksheetParts.Select(Function(W) W).ToList

				Dim currentSheetPart As WorksheetPart
				If WorksheetsList.Count > 0 Then
					' The first worksheet part receives the first rows. The writer replaces that
					' part's existing sheet content.
					currentSheetPart = WorksheetsList(SheetWriteCount)
				End If

				xmlWriter = OpenXmlWriter.Create(currentSheetPart)
				xmlWriter.WriteStartElement(New Worksheet())
				xmlWriter.WriteStartElement(New SheetData())

				'Read data from CSV stream and export it to the Excel file
				Using sr As StreamReader = New StreamReader(InputFileName)
					While (Not sr.EndOfStream)
						Dim newRow = New Row()
						xmlWriter.WriteStartElement(newRow)
						' Empty fields are kept, so "a,,b" yields three cells and each value stays in
						' its own column.
						For Each lineItem As String In sr.ReadLine().Split({","c}, StringSplitOptions.None).Select(Function(L) L)
							Dim newCell As Cell = New Cell()
							newCell.DataType = CellValues.String
							Dim newCellValue As CellValue = New CellValue()
							newCellValue.Text = lineItem
							newCell.Append(newCellValue)
							xmlWriter.WriteElement(newCell)
						Next
						i = i + 1
						' After 1,000,000 rows, writing moves to the next worksheet part in
						' workbook order. If none is left, the export is logged and stops, and the
						' remaining lines are not written.
						If i >= 1000000 Then
							'Get the id of this sheet from which first row was copied
							Dim InputSheetId As String = mySheet.GetIdOfPart(currentSheetPart)
							'Reset the counter
							SheetWriteCount = SheetWriteCount + 1
							i = 0
							If SheetWriteCount > 0 AndAlso WorksheetsList.Count > SheetWriteCount Then
								i = 0
								currentSheetPart = WorksheetsList(SheetWriteCount)
								'Close all the container
								xmlWriter.WriteEndElement()
								xmlWriter.WriteEndElement()
								xmlWriter.Close()
								'Prepare for the next sheet
								'Create a new OpenXmlWriter which will be flushed for every 1 million records
								xmlWriter = OpenXmlWriter.Create(currentSheetPart)
								xmlWriter.WriteStartElement(New Worksheet())
								xmlWriter.WriteStartElement(New SheetData())
								' This row is opened so that the end-of-row call below has an
								' element to close.
								xmlWriter.WriteStartElement(New Row())
							Else
								WriteToLog(Err.Number, "Exiting since there are no more sheets to fill data", MODULE_NAME, NameOf(ExportContentsToExcelUsingCSV))
								' Closing the writer ends the open row, SheetData and Worksheet.
								xmlWriter.Close()
								Exit Sub
							End If
						End If
						xmlWriter.WriteEndElement()
					End While
				End Using
				'Need to be closed twice first for sheetdata and then for worksheet	
				xmlWriter.WriteEndElement()
				xmlWriter.WriteEndElement()
				xmlWriter.Close()
			End Using
		Catch ex As Exception
			' Errors are only logged. The writer state after a failure is whatever was reached.
			WriteToLog(Err.Number, Err.Description, MODULE_NAME, NameOf(ExportContentsToExcelUsingCSV))
		End Try
	End Sub

	Public Sub GetRowsPerSheetInfo(ByRef XLSFormat As String)
		Try
			Select Case XLSFormat
				Case "XLS"
					' This is the number of data rows per sheet before continuing on the next
					' sheet. Any other format leaves RowsPerPage unchanged.
					RowsPerPage = 1048576
				Case "XLSX"
					RowsPerPage = 1048576
			End Select
		Catch ex As Exception
			WriteToLog(Err.Number, Err.Description, MODULE_NAME, NameOf(GetRowsPerSheetInfo))
		End Try
	End Sub

	Public Sub AppendDataFromGridView(ByVal grd As DataGridView)
		Dim CellText As New StringBuilder
		Try
			' The flag is set first, so the title line is written only once per export. An empty
			' spacer row follows it.
			If Not IsProductInfoWritten Then
				IsProductInfoWritten = True
				Dim r As DocumentFormat.OpenXml.Spreadsheet.Row = New DocumentFormat.OpenXml.Spreadsheet.Row()
				ExcelReportwriter.WriteStartElement(r)
				'Add the summary line
				Dim c1 As New Cell
				c1.DataType = CellValues.String

				Dim cv As New CellValue
				cv.Text = Productname & " v" & productVersion & " , " & Date.Now

				c1.Append(cv)
				ExcelReportwriter.WriteElement(c1)
				ExcelReportwriter.WriteEndElement()

				Dim r1 As New Row
				ExcelReportwriter.WriteStartElement(r1)
				ExcelReportwriter.WriteEndElement()

				r = Nothing
				cv = Nothing
				c1 = Nothing
				r1 = Nothing
			End If

			' Each header goes on its own row as "key: value", in dictionary order, for example
			' "Region: North". An empty row follows.
			If Not IsHeaderWritten Then
				IsHeaderWritten = True
				Dim vals As String = String.Empty
				Dim r1 As DocumentFormat.OpenXml.Spreadsheet.Row = New DocumentFormat.OpenXml.Spreadsheet.Row()
				For Each keys As String In ReportHeaders.Keys
					Dim v As DocumentFormat.OpenXml.Spreadsheet.CellValue = New DocumentFormat.OpenXml.Spreadsheet.CellValue()
					Dim tr As DocumentFormat.OpenXml.Spreadsheet.Row = New DocumentFormat.OpenXml.Spreadsheet.Row()
					Dim tc As New Cell
					ExcelReportwriter.WriteStartElement(tr)
					ReportHeaders.TryGetValue(keys, vals)
					tc.DataType = CellValues.String
					v.Text = keys & ": " & vals
					tc.Append(v)
					ExcelReportwriter.WriteElement(tc)
					ExcelReportwriter.WriteEndElement()

					v = Nothing
					tr = Nothing
					tc = Nothing
				Next
				ExcelReportwriter.WriteStartElement(r1)
				ExcelReportwriter.WriteEndElement()
				r1 = Nothing
			End If

			' The caption row is written once, from the grid's column header texts.
			If Not IsReportInitialized Then
				IsReportInitialized = True
				Dim r As DocumentFormat.OpenXml.Spreadsheet.Row = New DocumentFormat.OpenXml.Spreadsheet.Row()
				ExcelReportwriter.WriteStartElement(r)
				For Each col As DataGridViewColumn In grd.Columns
					Dim c1 As New Cell
					c1.DataType = CellValues.String
					Dim v As New CellValue
					v.Text = col.HeaderText.ToString
					c1.Append(v)
					ExcelReportwriter.WriteElement(c1)
					c1 = Nothing
					v = Nothing
				Next
				r = Nothing
				ExcelReportwriter.WriteEndElement()
			End If
			For Each gridRow As DataGridViewRow In grd.Rows
				If Not EvalLimiter Then
					Dim r1 As DocumentFormat.OpenXml.Spreadsheet.Row = New DocumentFormat.OpenXml.Spreadsheet.Row()
					ExcelReportwriter.WriteStartElement(r1)
					For j As Integer = 0 To grd.Columns.Count - 1
						' This stays False when the grid has no rows or no columns.
						If Not DataAvailable Then DataAvailable = True
						Dim c As New Cell
						c.DataType = CellValues.String
						Dim v As New CellValue
						' DBNull and Nothing both become an empty cell. Every value is written as
						' string text, numbers included.
						If IsDBNull(gridRow.Cells(j).Value) OrElse gridRow.Cells(j).Value Is Nothing Then
							CellText.Length = 0
							CellText.Append("")
						Else
							CellText.Append(gridRow.Cells(j).Value.ToString)
						End If
						v.Text = CellText.ToString
						c.Append(v)
						ExcelReportwriter.WriteElement(c)
						CellText.Length = 0
						c = Nothing
						v = Nothing
					Next
					r1 = Nothing

					AddedRowIndex = AddedRowIndex + 1
					' Only data rows are counted, not summary, header or caption rows. With
					' 1048576 per sheet, a new sheet is started after that many grid rows.
					If AddedRowIndex >= RowsPerPage Then
						StartIndex = StartIndex + 1
						AddedRowIndex = 0
						If StartIndex > 0 AndAlso Items.Count > StartIndex Then
							AddedRowIndex = 0
							' This is reset so the column captions are repeated at the top of each
							' new sheet.
							IsReportInitialized = False
							ExcelReportwriter.WriteEndElement()
							ExcelReportwriter.WriteEndElement()
							ExcelReportwriter.Close()
							' This also opens the writer on the new sheet, with Worksheet, the
							' column widths and SheetData started.
							InsertNewSheetAndUpdateSheetsIndex()
							WorksheetPartItem = Items(StartIndex)
							If Not IsReportInitialized Then
								IsReportInitialized = True
								Dim rn As DocumentFormat.OpenXml.Spreadsheet.Row = New DocumentFormat.OpenXml.Spreadsheet.Row()
								ExcelReportwriter.WriteStartElement(rn)
								For Each col As DataGridViewColumn In grd.Columns
									Dim c1 As New Cell
									c1.DataType = CellValues.String
									Dim v As New CellValue
									v.Text = col.HeaderText.ToString
									c1.Append(v)
									ExcelReportwriter.WriteElement(c1)
									c1 = Nothing
									v = Nothing
								Next
								ExcelReportwriter.WriteEndElement()
								rn = Nothing
							End If
							' This row is opened so the end-of-row call below has an element to
							' close.
							ExcelReportwriter.WriteStartElement(New Row())
						Else
							WriteToLog(Err.Number, "Exiting since there are no more sheets to fill data", MODULE_NAME, NameOf(AppendDataFromGridView))
							ExcelReportwriter.WriteEndElement()
							Exit Sub
						End If
					End If

					'End of row
					ExcelReportwriter.WriteEndElement()
					' The evaluation counter lives in mGlob, so it carries across calls. Once it
					' reaches EVAL_RECORD_COUNT, EvalLimiter makes every later call skip its
					' rows.
					If IsEval Then
						mGlob.EvalCounter += 1
						If mGlob.EvalCounter >= EVAL_RECORD_COUNT Then
							EvalLimiter = True
							Exit Sub
						End If
					End If
					CellText.Length = 0
				End If
			Next

		Catch ex As Exception
			WriteToLog(Err.Number, Err.Description, MODULE_NAME, NameOf(AppendDataFromGridView))
		End Try
	End Sub

#End Region

End Class
