Imports System
Imports System.Text
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet
Imports Pelvera.ReportServices.mGlob
Imports System.Collections.Generic
Imports System.Linq


Partial Public Class CustomExcelExport


#Region " Public Methods "

    ''' <summary>
    ''' This method reads the data from the SQLDatareader and writes it to the worksheet of the ACL comparison report.
    ''' </summary>   
    ''' <param name="dataReader">Mandatory Argument of the method .Type SqlDataReader.The name of SQLDatareader</param>
    ''' <param name="Headers">Mandatory Argument of the method .Type List(Of String).List containing the Headers of the Report.</param>

    Public Sub AppendDatareaderforCompareACLUsingSQL(ByVal dataReader As SqlClient.SqlDataReader, ByVal Headers As List(Of String), Optional ByVal IsHighlightNeeded As Boolean = False, Optional ByVal ItemstoHighlightwithColor As Dictionary(Of String, String) = Nothing, Optional ByVal Columnkey As String = "", Optional ByVal ItemstoHiglight As List(Of String) = Nothing, Optional ByVal PermissionstoHighlight As List(Of String) = Nothing, Optional ByVal AccounttoHighlight As List(Of String) = Nothing, Optional ByVal IsCompareACLs As Boolean = False, Optional ByVal ItemstoHighlightwithBackColor As Dictionary(Of String, String) = Nothing, Optional ByVal ColumnName As String = "")
        Try

            Dim oSB As New StringBuilder
            Dim Flag As Boolean = False
            Dim IsExtendedProperty As Boolean = False
            Dim IsSpecialPermissionsPresent As Boolean = False
            Dim IsSelectedPermissioncolumn As Boolean = False
            Dim IstagColor As Boolean = False
            Dim textcolor As String
            Dim IsFoundbool As Boolean = False
            Dim IsFoundInList As Boolean = False
            Dim HeaderList As New List(Of String)
            Dim HeaderList1 As New List(Of String)
            Dim foldername As String = String.Empty
            Dim IsSubFolder As Boolean = False
            Dim foundElement As String = ""
            Dim AwaitedValue As String = "No"
            ' The title row and the blank row after it are written once, because the flag
            ' keeps its value across calls.
            If Not IsProductInfoWritten Then
                IsProductInfoWritten = True
                Dim oRow As New DocumentFormat.OpenXml.Spreadsheet.Row()
                ExcelReportwriter.WriteStartElement(oRow)
                Dim osheader As New DocumentFormat.OpenXml.Spreadsheet.Cell()
                osheader.DataType = CellValues.String
                osheader.StyleIndex = 14 'Specify formatting options for Header style .
                Dim oheader As New CellValue()
                ' The title shows the product name, version and local time when the export
                ' ran.
                oheader.Text = Productname & " v" & productVersion & " , " & DateTime.Now
                osheader.Append(oheader)
                ExcelReportwriter.WriteElement(osheader)
                ExcelReportwriter.WriteEndElement()
                Dim oRow1 = New DocumentFormat.OpenXml.Spreadsheet.Row()
                ExcelReportwriter.WriteStartElement(oRow1)
                ExcelReportwriter.WriteEndElement()
                oRow = Nothing
                osheader = Nothing
                oheader = Nothing
                oRow1 = Nothing

            End If
            ' One report-detail row is written for each ReportHeaders entry, followed by a
            ' blank row. Like the title, this is written only once.
            If Not IsHeaderWritten Then
                IsHeaderWritten = True
                Dim reportvalue As String = String.Empty
                Dim oRow1 As New DocumentFormat.OpenXml.Spreadsheet.Row()
                For Each datakey As String In ReportHeaders.Keys
                    Dim ocellreport As New DocumentFormat.OpenXml.Spreadsheet.Cell()
                    Dim oreportrow As New DocumentFormat.OpenXml.Spreadsheet.Row()
                    Dim oReportheader As New CellValue()
                    ocellreport.StyleIndex = 14
                    ExcelReportwriter.WriteStartElement(oreportrow)
                    ReportHeaders.TryGetValue(datakey, reportvalue)
                    ocellreport.DataType = CellValues.String
                    oReportheader.Text = datakey & ": " & reportvalue
                    ocellreport.Append(oReportheader)
                    ExcelReportwriter.WriteElement(ocellreport)
                    ExcelReportwriter.WriteEndElement()
                    oReportheader = Nothing
                    oreportrow = Nothing
                    ocellreport = Nothing
                Next
                'Ending Report Header
                ExcelReportwriter.WriteStartElement(oRow1)
                ExcelReportwriter.WriteEndElement()
                oRow1 = Nothing
            End If

            'Specify formatting options for Header style .
            If Not IsReportInitialized Then
                IsReportInitialized = True
                Dim oRow1 = New DocumentFormat.OpenXml.Spreadsheet.Row()
                ExcelReportwriter.WriteStartElement(oRow1)
                For Each sHeader As String In Headers
                    ' The grouping column only controls separator rows, so it is left out of
                    ' the header row and the data rows.
                    If String.Equals(sHeader, ColumnName, StringComparison.InvariantCultureIgnoreCase) Then Continue For
                    Dim ocell = New DocumentFormat.OpenXml.Spreadsheet.Cell()
                    ocell.DataType = CellValues.String
                    Dim oHCell = New CellValue()
                    ocell.StyleIndex = 14 'Specify formatting options for Header style .
                    oHCell.Text = sHeader
                    ocell.Append(oHCell)
                    ExcelReportwriter.WriteElement(ocell)
                    ocell = Nothing
                    oHCell = Nothing
                Next
                ' A "Highlight Comments" header is added only when highlighting uses the lists
                ' instead of a colour dictionary.
                If IsHighlightNeeded And ItemstoHighlightwithColor Is Nothing Then
                    Dim ocell = New DocumentFormat.OpenXml.Spreadsheet.Cell()
                    ocell.DataType = CellValues.String
                    Dim ocommentHeader = New CellValue()
                    ocommentHeader.Text = "Highlight Comments"
                    ocell.Append(ocommentHeader)
                    ExcelReportwriter.WriteElement(ocell)
                End If
                oRow1 = Nothing
                ExcelReportwriter.WriteEndElement()
            End If
            ' The dictionary keys are the cell values to look for. Their values are the colour
            ' names applied.
            If IsHighlightNeeded And Not IsNothing(ItemstoHighlightwithColor) Then
                For Each color As String In ItemstoHighlightwithColor.Keys
                    HeaderList.Add(color)
                Next
            End If
            'Building List for highlight values with background color 
            If IsHighlightNeeded And Not IsNothing(ItemstoHighlightwithBackColor) Then
                For Each color As String In ItemstoHighlightwithBackColor.Keys
                    HeaderList1.Add(color)
                Next
            End If

            ' Every name in Headers must be a column in the reader, because every loop below
            ' reads dataReader(header).
            Do While dataReader.Read()

                For Each sHead1 As String In Headers
                    ' A blank separator row is written each time the grouping column
                    ' (ColumnName) equals AwaitedValue, and then AwaitedValue flips between "No" and
                    ' "Yes". For example, values No, No, Yes, Yes, No put blank rows before
                    ' rows 1, 3 and 5. The comparison is case-sensitive, and nothing matches
                    ' when ColumnName is empty.
                    If (String.Equals(sHead1, ColumnName, StringComparison.InvariantCultureIgnoreCase) AndAlso String.Equals(dataReader(sHead1).ToString(), AwaitedValue)) Then
                        Dim oRowcolumn = New DocumentFormat.OpenXml.Spreadsheet.Row()
                        ExcelReportwriter.WriteStartElement(oRowcolumn)
                        For Each sHeader As String In Headers
                            Dim ocell = New DocumentFormat.OpenXml.Spreadsheet.Cell()
                            ocell.DataType = CellValues.String
                            Dim ocellvalue = New CellValue()
                            If (String.Equals(sHeader, ColumnName, StringComparison.InvariantCultureIgnoreCase)) Then Continue For
                            ocell.StyleIndex = 11
                            ocellvalue.Text = ""
                            ocell.Append(ocellvalue)
                            ExcelReportwriter.WriteElement(ocell)
                            ocell = Nothing
                            ocellvalue = Nothing

                        Next
                        oRowcolumn = Nothing
                        ExcelReportwriter.WriteEndElement()
                        If AwaitedValue = "No" Then
                            AwaitedValue = "Yes"
                        ElseIf AwaitedValue = "Yes" Then
                            AwaitedValue = "No"
                        End If
                    End If
                Next
                ' This row stays open through the sheet-full check below and is closed after
                ' it.
                Dim oRow = New DocumentFormat.OpenXml.Spreadsheet.Row()
                ExcelReportwriter.WriteStartElement(oRow)
                ' Both flags are cleared for every record so that blanking and back colour
                ' from one row never carry into the next. foundElement is not cleared, so a
                ' row with no match keeps the last colour found.
                IsSubFolder = False
                IsFoundInList = False
                For Each scurrentheader As String In Headers
                    If (IsHighlightNeeded AndAlso Not IsNothing(ItemstoHighlightwithBackColor)) Then
                        For Each items As String In HeaderList1
                            ' This pass only decides the row's back colour. Only the "Yes" and
                            ' "No" keys set foundElement, and its value is the colour name
                            ' looked up from the dictionary.
                            If (mGlob.IsListContaningValueForBackColor(dataReader(scurrentheader).ToString(), items, scurrentheader, ColumnName, IsFoundbool)) Then
                                IsFoundInList = True
                                If String.Equals("Yes", items, StringComparison.InvariantCultureIgnoreCase) Then
                                    foundElement = ItemstoHighlightwithBackColor.Item(items)
                                ElseIf String.Equals("No", items, StringComparison.InvariantCultureIgnoreCase) Then
                                    foundElement = ItemstoHighlightwithBackColor.Item(items)
                                End If

                            End If
                        Next
                    End If
                Next
                Flag = False
                IstagColor = False
                For Each sHeader As String In Headers
                    ' When a text-colour dictionary is given, Continue For skips the list
                    ' checks below, so the two highlighting modes never combine. Only the
                    ' first key that matches a cell sets textcolor.
                    If (IsHighlightNeeded AndAlso Not IsNothing(ItemstoHighlightwithColor)) Then
                        For Each items As String In HeaderList
                            If (mGlob.IsListContaningValue(dataReader(sHeader).ToString(), items, sHeader, Columnkey, IsFoundbool)) Then
                                IstagColor = True
                                If String.Equals("Modified", items, StringComparison.InvariantCultureIgnoreCase) Then
                                    textcolor = ItemstoHighlightwithColor.Item(items)
                                    Exit For
                                Else
                                    textcolor = ItemstoHighlightwithColor.Item(items)
                                    Exit For
                                End If
                            End If
                        Next
                        Continue For
                    End If
                    ' If one column matches the item, permission or account lists, the whole
                    ' row is highlighted, so the search stops at the first hit.
                    If (IsHighlightNeeded AndAlso (mGlob.IsListContaningItem(dataReader(sHeader).ToString(), ItemstoHiglight, sHeader, IsExtendedProperty) Or mGlob.IsListContaningPermissioons(dataReader(sHeader).ToString(), PermissionstoHighlight, sHeader, IsSpecialPermissionsPresent) Or mGlob.IsListContaningselectedAccounts(dataReader(sHeader).ToString(), AccounttoHighlight, sHeader, IsSelectedPermissioncolumn))) Then
                        Flag = True
                        Exit For
                    End If

                Next
                For Each currentheader As String In Headers
                    If (String.Equals(currentheader, ColumnName, StringComparison.InvariantCultureIgnoreCase)) Then Continue For
                    Dim ocell = New DocumentFormat.OpenXml.Spreadsheet.Cell()
                    ocell.DataType = CellValues.String
                    Dim ocellvalue = New CellValue()
                    ' The value is built in oSB and cleared after each cell, so every cell
                    ' gets only its own column's text.
                    oSB.Append(dataReader(currentheader).ToString())
                    If Flag Then
                        ocell.StyleIndex = 1 'Applying  Highlighting for side by side ACL Comparision'
                    End If
                    ' Later StyleIndex assignments override earlier ones. A Blue tag therefore
                    ' replaces the list highlight (1), and folder columns get a different
                    ' index from the other columns.
                    If (IstagColor = True) Then
                        If textcolor = "Blue" Then
                            If foundElement = "LightGray" Then
                                If (String.Equals(currentheader, "Folder Path") Or String.Equals(currentheader, "Sub-Folders")) Then
                                    ocell.StyleIndex = 9 ' For background color with backcolor light gray'
                                Else
                                    ocell.StyleIndex = 10 ' For background color with backcolor light gray'
                                End If
                            ElseIf foundElement = "White" Then
                                If (String.Equals(currentheader, "Folder Path") Or String.Equals(currentheader, "Sub-Folders")) Then
                                    ocell.StyleIndex = 11 ' For background color with backcolor white'
                                Else
                                    ocell.StyleIndex = 12 ' For background color with backcolor white'
                                End If
                            End If
                        End If
                    End If
                    ' The back colour from the Yes/No dictionary is used only when no
                    ' text-colour tag applied to the row.
                    If (IsFoundInList <> False And IstagColor = False) Then
                        If foundElement = "LightGray" Then
                            ocell.StyleIndex = 9
                        ElseIf foundElement = "White" Then
                            ocell.StyleIndex = 11
                        End If
                    End If
                    ' "Folder Path" is matched with case, but "Sub-Folders" is matched without
                    ' case.
                    If (String.Equals(currentheader, "Folder Path", StringComparison.InvariantCulture) Or String.Equals(currentheader, "Sub-Folders", StringComparison.InvariantCultureIgnoreCase)) Then
                        ' A folder path that repeats the previous row's path is written as an
                        ' empty cell. IsSubFolder then blanks the Sub-Folders cell too, so
                        ' "Folder Path" must come before "Sub-Folders" in Headers.
                        If (String.Equals(foldername, oSB.ToString(), StringComparison.InvariantCultureIgnoreCase)) Then
                            ocellvalue.Text = ""
                            ocell.Append(ocellvalue)
                            ExcelReportwriter.WriteElement(ocell)
                            IsSubFolder = True
                        ElseIf (IsSubFolder) Then
                            ocellvalue.Text = ""
                            ocell.Append(ocellvalue)
                            ExcelReportwriter.WriteElement(ocell)
                        Else
                            ocellvalue.Text = oSB.ToString()
                            ocell.Append(ocellvalue)
                            ExcelReportwriter.WriteElement(ocell)
                        End If
                    Else
                        ocellvalue.Text = oSB.ToString()
                        ocell.Append(ocellvalue)
                        ExcelReportwriter.WriteElement(ocell)
                    End If
                    oSB.Length = 0
                    ocell = Nothing
                    ocellvalue = Nothing
                Next
                oRow = Nothing

                AddedRowIndex = AddedRowIndex + 1


                ' A full sheet is closed and writing continues on the next WorksheetPart
                ' already in Items. AddedRowIndex counts data rows only and starts
                ' again at 0 on each sheet.
                If AddedRowIndex >= RowsPerPage Then
                    'get the ID of the part (to be used later) before opening a new worksheet
                    Dim relationshipId As String = CurrentWorkbookPart.GetIdOfPart(WorksheetPartItem)

                    'increment the worksheet number and reset the row index
                    StartIndex = StartIndex + 1
                    AddedRowIndex = 0

                    'set the end of the data. This can be done after the element was written
                    If StartIndex > 0 AndAlso Items.Count > StartIndex Then
                        AddedRowIndex = 0 'reset the AddedRowIndex here
                        ' Clearing this flag makes the column-header row be written again at
                        ' the top of the new sheet.
                        IsReportInitialized = False ' reset value after every worksheet
                        ExcelReportwriter.WriteEndElement() ' the open data row
                        ExcelReportwriter.WriteEndElement() ' SheetData

                        'toggle state to Reader and close the ExcelWriter instance, which ends the Worksheet
                        ExcelReportwriter.Close()

                        'create a new ExcelWriter instance based on a new WorksheetPart from the existing Items,
                        'with the Worksheet, column widths and SheetData elements started
                        InsertNewSheetAndUpdateSheetsIndex()

                        'set the internal WorksheetPartItem variable to the WorksheetPart at the given index
                        WorksheetPartItem = Items(CInt(StartIndex))
                        'For single and multiple account merging (Same folder structure with Different accounts) We need to write Headers for each worksheet
                        If Not IsReportInitialized Then
                            IsReportInitialized = True
                            Dim oRow1 = New DocumentFormat.OpenXml.Spreadsheet.Row()
                            ExcelReportwriter.WriteStartElement(oRow1)
                            For Each sHeader As String In Headers
                                If String.Equals(sHeader, ColumnName, StringComparison.InvariantCultureIgnoreCase) Then Continue For
                                Dim ocell = New DocumentFormat.OpenXml.Spreadsheet.Cell()
                                ocell.DataType = CellValues.String
                                Dim oHCell = New CellValue()
                                oHCell.Text = sHeader
                                ocell.Append(oHCell)
                                ExcelReportwriter.WriteElement(ocell)
                                ocell = Nothing
                                oHCell = Nothing
                            Next
                            ExcelReportwriter.WriteEndElement()
                            oRow1 = Nothing
                        End If
                        'begin the row
                        ExcelReportwriter.WriteStartElement(New Row())

                    Else
                        'no more sheets to fill data, exit
                        WriteToLog(Err.Number, "Exiting since there are no more sheets to fill data", MODULE_NAME, "AppendDatareaderforMDB")
                        ' There are no more sheets, so any rows still in the reader are left
                        ' unread and are not exported. The open data row is closed first.
                        ExcelReportwriter.WriteEndElement()
                        Exit Sub
                    End If

                End If

                ExcelReportwriter.WriteEndElement()
                ' EvalCounter is not reset here, so the trial limit counts records across
                ' calls and sheets. The record just written counts toward it. With a limit of
                ' 100, exactly 100 data rows are exported before EvalLimiter stops the
                ' export. Separator rows are not counted.
                If IsEval = True Then
                    EvalCounter += 1
                    If EvalCounter >= EVAL_RECORD_COUNT Then
                        EvalLimiter = True
                        Exit Sub
                    End If
                End If
                oSB.Length = 0
                ' The path is saved only after the row is written, so the next row is compared
                ' with this one. The reader must have a "Folder Path" column. If it doesn't,
                ' the lookup throws and the Catch block ends the export.
                foldername = dataReader.Item("Folder Path").ToString()


            Loop
        Catch ex As Exception
            ' Any error is logged and not rethrown, so the caller gets no failure signal. The
            ' writer may also be left partway through a row.
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "AppendDataReaderforSQL")

        End Try
    End Sub
#End Region
End Class
