' Builds an Excel workbook with the Open XML SDK and streams a worksheet into it.
' StartReportProcessing creates the file, inserts one or two worksheets, then reopens the package.
' It picks the worksheet part at StartIndex and starts an OpenXmlWriter on it. The writer is left
' inside an open Worksheet and SheetData, so rows can be appended through the shared writer and
' the elements closed afterwards. CreateStylesheet supplies the fixed set of cell formats that row
' styles refer to by StyleIndex.
Option Strict Off
Option Explicit On

Imports System.IO, System.Text
Imports System.Runtime.InteropServices

Imports DocumentFormat.OpenXml.Spreadsheet
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml


Partial Public Class CustomExcelExport
    ''' <summary>
    ''' Passed to WriteToLog so that logged errors name this class as their source.
    ''' </summary>
    Public Const MODULE_NAME As String = "Pelvera.ReportServices - CustomExcelExport"

    Private _IsRecordSetAdded As Boolean
    Private _ItemWriter As IO.StreamWriter
    Private _IsReportInitialized As Boolean
    ''' <summary>
    ''' Created with the object so that AddReportHeader can be called before anything else without a
    ''' null reference.
    ''' </summary>
    Private _ReportHeaders As Dictionary(Of String, String) = New Dictionary(Of String, String)
    Private _InputFileName As String = String.Empty
    Private _DataAvailable As Boolean = False
    Private _IsHeaderWritten As Boolean
    Private _IsProductInfoWritten As Boolean
    Private _XLSVersion As String
    ''' <summary>
    ''' Row budget per worksheet; the constructor sets it and GetRowsPerSheetInfo is called right
    ''' after the workbook is created.
    ''' </summary>
    Private _RowsPerPage As Long
    Private _Productname As String
    Private _productVersion As String
    Private _Reportname As String
    Private _IsEval As Boolean
    Private _EvalLimiter As Boolean
    Private _ColumnCells As Dictionary(Of String, String)
    ''' <summary>
    ''' Holds the streaming writer between calls, with the Worksheet and SheetData elements still
    ''' open after StartReportProcessing returns.
    ''' </summary>
    Private _ExcelReportwriter As DocumentFormat.OpenXml.OpenXmlWriter
    Private _Items As List(Of DocumentFormat.OpenXml.Packaging.WorksheetPart)
    Private _worksheetPartItem As DocumentFormat.OpenXml.Packaging.WorksheetPart
    Private _ReportDocument As DocumentFormat.OpenXml.Packaging.SpreadsheetDocument
    Private _CurrentWorkbookPart As DocumentFormat.OpenXml.Packaging.WorkbookPart
    ''' <summary>
    ''' Zero-based position in Items of the worksheet part the writer is created on; it defaults to
    ''' 0, the first part.
    ''' </summary>
    Private _StartIndex As Long
    Private _AddedRowIndex As Long
    Private _RemoveItems As List(Of DocumentFormat.OpenXml.Packaging.WorksheetPart)

    ''' <summary>
    ''' 1048576 is the Excel row limit for one worksheet. IsEval starts True, so two worksheets are
    ''' inserted unless the caller sets it to False before StartReportProcessing.
    ''' </summary>
    Public Sub New()
        IsHeaderWritten = False
        IsProductInfoWritten = False
        RowsPerPage = 1048576
        IsEval = True
        EvalLimiter = False
        ColumnCells = New Dictionary(Of String, String)
    End Sub

#Region " Properties "
    Private Property IsHeaderWritten As Boolean
        Get
            Return _IsHeaderWritten
        End Get
        Set(value As Boolean)
            _IsHeaderWritten = value
        End Set
    End Property
    Private Property IsProductInfoWritten As Boolean
        Get
            Return _IsProductInfoWritten
        End Get
        Set(value As Boolean)
            _IsProductInfoWritten = value
        End Set
    End Property
    Public Property XLSVersion As String
        Get
            Return _XLSVersion
        End Get
        Set(ByVal value As String)
            _XLSVersion = value
        End Set
    End Property
    Private Property RowsPerPage As Long
        Get
            Return _RowsPerPage
        End Get
        Set(value As Long)
            _RowsPerPage = value
        End Set
    End Property
    Public Property Productname As String
        Get
            Return _Productname
        End Get
        Set(value As String)
            _Productname = value
        End Set
    End Property
    Public Property productVersion As String
        Get
            Return _productVersion
        End Get
        Set(value As String)
            _productVersion = value
        End Set
    End Property
    Public Property Reportname As String
        Get
            Return _Reportname
        End Get
        Set(value As String)
            _Reportname = value
        End Set
    End Property
    Public Property IsEval As Boolean
        Get
            Return _IsEval
        End Get
        Set(value As Boolean)
            _IsEval = value
        End Set
    End Property
    Private Property EvalLimiter As Boolean
        Get
            Return _EvalLimiter
        End Get
        Set(value As Boolean)
            _EvalLimiter = value
        End Set
    End Property
    Private Property ColumnCells As Dictionary(Of String, String)
        Get
            Return _ColumnCells
        End Get
        Set(value As Dictionary(Of String, String))
            _ColumnCells = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Dictionary.Add throws ArgumentException if HeaderName is already present and
    ''' ArgumentNullException if it is Nothing, so each header name can be added only once.
    ''' </summary>
    Public Sub AddReportHeader(ByVal HeaderName As String, ByVal HeaderValue As String)
        ReportHeaders.Add(HeaderName, HeaderValue)
    End Sub

    Public Property DataAvailable As Boolean
        Get
            Return _DataAvailable
        End Get
        Set(value As Boolean)
            _DataAvailable = value
        End Set
    End Property
    Public Property InputFileName As String
        Get
            Return _InputFileName
        End Get
        Set(value As String)
            _InputFileName = value
        End Set
    End Property
    Public Property IsRecordSetAdded As Boolean
        Get
            Return _IsRecordSetAdded
        End Get
        Set(value As Boolean)
            _IsRecordSetAdded = value
        End Set
    End Property
    Public Property IsReportInitialized As Boolean
        Get
            Return _IsReportInitialized
        End Get
        Set(value As Boolean)
            _IsReportInitialized = value
        End Set
    End Property
    Public Property ItemWriter As IO.StreamWriter
        Get
            Return _ItemWriter
        End Get
        Set(value As IO.StreamWriter)
            _ItemWriter = value
        End Set
    End Property
    Public Property ReportHeaders As Dictionary(Of String, String)
        Get
            Return _ReportHeaders
        End Get
        Set(value As Dictionary(Of String, String))
            _ReportHeaders = value
        End Set
    End Property

    ''' <summary>
    ''' Order matters here: the file must exist and hold its worksheets before it is reopened, and
    ''' the writer must open Worksheet, then the optional Columns, then SheetData, because
    ''' SpreadsheetML puts the column definitions before the sheet data.
    ''' </summary>
    Public Sub StartReportProcessing()
        Try
            CreateSpreadsheetWorkbook(InputFileName)
            GetRowsPerSheetInfo(ReportFormat)
            ' Both loops have fixed bounds. With IsEval False, InsertWorksheet runs once; with
            ' IsEval True it runs twice on the same file.
            If (Not IsEval) Then
                Dim i As Integer
                For i = 1 To 1
                    InsertWorksheet(InputFileName)
                Next i
            Else
                Dim j As Integer
                For j = 1 To 2
                    InsertWorksheet(InputFileName)
                Next j
            End If
            ' Opened with write access because the writer below replaces a worksheet part's
            ' content. The document stays open in ReportDocument for later writing.
            ReportDocument = DocumentFormat.OpenXml.Packaging.SpreadsheetDocument.Open(InputFileName, True)
            CurrentWorkbookPart = ReportDocument.WorkbookPart
            ' Snapshot of the package's worksheet parts in enumeration order; StartIndex indexes
            ' into this list.
            Items = ((From item In CurrentWorkbookPart.WorksheetParts Select item).ToList)
            ' With no parts, WorksheetPartItem keeps its earlier value, which is Nothing on first
            ' use. A StartIndex past the end throws, and the Catch below handles it.
            If Items.Count > 0 Then
                WorksheetPartItem = Items(CInt((StartIndex)))
            End If
            ' A writer created on a part writes that part's content from scratch, so whatever
            ' InsertWorksheet put there is replaced by what is streamed here.
            ExcelReportwriter = DocumentFormat.OpenXml.OpenXmlWriter.Create(WorksheetPartItem)
            ExcelReportwriter.WriteStartElement(New DocumentFormat.OpenXml.Spreadsheet.Worksheet)
            ' A single col element covers all columns. For example, an ExcelColumnCount of 5
            ' writes min="1" max="5" width="25" bestFit="1". With a count of 0, no Columns element
            ' is written at all.
            If ExcelColumnCount <> 0 Then
                ExcelReportwriter.WriteStartElement(New DocumentFormat.OpenXml.Spreadsheet.Columns)
                Dim attributes As List(Of DocumentFormat.OpenXml.OpenXmlAttribute) = New List(Of DocumentFormat.OpenXml.OpenXmlAttribute)()
                attributes.Add(New DocumentFormat.OpenXml.OpenXmlAttribute("min", Nothing, "1"))
                attributes.Add(New DocumentFormat.OpenXml.OpenXmlAttribute("max", Nothing, CStr(ExcelColumnCount)))
                attributes.Add(New DocumentFormat.OpenXml.OpenXmlAttribute("width", Nothing, "25"))
                attributes.Add(New DocumentFormat.OpenXml.OpenXmlAttribute("bestFit", Nothing, "1"))
                ExcelReportwriter.WriteStartElement(New DocumentFormat.OpenXml.Spreadsheet.Column, attributes)
                ' The first WriteEndElement closes Column and the second closes Columns; SheetData
                ' must then follow as a sibling inside Worksheet.
                ExcelReportwriter.WriteEndElement()
                ExcelReportwriter.WriteEndElement()
            End If
            ' Deliberately not closed, so that rows can be written next. SheetData, then
            ' Worksheet, must be ended and the writer closed before the package is saved.
            ExcelReportwriter.WriteStartElement(New DocumentFormat.OpenXml.Spreadsheet.SheetData)
        Catch cErr As Exception
            ' Err.Number and Err.Description are filled from the caught exception. The exception
            ' does not propagate, so the caller learns of a failure only through the log.
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "StartReportProcessing")
        End Try
    End Sub
#Region "Variables"
    ''' <summary>
    ''' These properties carry the open document, its workbook part, the worksheet list and the
    ''' current writer from StartReportProcessing to the code that writes rows.
    ''' </summary>
    Private Property ExcelReportwriter As DocumentFormat.OpenXml.OpenXmlWriter
        Get
            Return _ExcelReportwriter
        End Get
        Set(value As DocumentFormat.OpenXml.OpenXmlWriter)
            _ExcelReportwriter = value
        End Set
    End Property
    Private Property Items As List(Of DocumentFormat.OpenXml.Packaging.WorksheetPart)
        Get
            Return _Items
        End Get
        Set(value As List(Of DocumentFormat.OpenXml.Packaging.WorksheetPart))
            _Items = value
        End Set
    End Property
    Private Property WorksheetPartItem As DocumentFormat.OpenXml.Packaging.WorksheetPart
        Get
            Return _worksheetPartItem
        End Get
        Set(value As DocumentFormat.OpenXml.Packaging.WorksheetPart)
            _worksheetPartItem = value
        End Set
    End Property
    Private Property ReportDocument As DocumentFormat.OpenXml.Packaging.SpreadsheetDocument
        Get
            Return _ReportDocument
        End Get
        Set(value As DocumentFormat.OpenXml.Packaging.SpreadsheetDocument)
            _ReportDocument = value
        End Set
    End Property
    Private Property CurrentWorkbookPart As DocumentFormat.OpenXml.Packaging.WorkbookPart
        Get
            Return _CurrentWorkbookPart
        End Get
        Set(value As DocumentFormat.OpenXml.Packaging.WorkbookPart)
            _CurrentWorkbookPart = value
        End Set
    End Property
    Private Property StartIndex As Long
        Get
            Return _StartIndex
        End Get
        Set(value As Long)
            _StartIndex = value
        End Set
    End Property
    Private Property AddedRowIndex As Long
        Get
            Return _AddedRowIndex
        End Get
        Set(value As Long)
            _AddedRowIndex = value
        End Set
    End Property
    Private Property RemoveItems As List(Of DocumentFormat.OpenXml.Packaging.WorksheetPart)
        Get
            Return _RemoveItems
        End Get
        Set(value As List(Of DocumentFormat.OpenXml.Packaging.WorksheetPart))
            _RemoveItems = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' The cell formats at the StyleIndex values the Append methods set: 0 default, 1 red, 7 green,
    ''' 8 blue, 9 to 12 the compare-ACL colours (light gray or white back colour, black or blue
    ''' text), 13 column heading, 14 title and report headers, 15 back colour (Bisque). 2 to 6 are
    ''' not used and keep the default.
    ''' </summary>
    Private Function CreateStylesheet() As Stylesheet
        ' Fonts 0 to 4: default, red, green, blue, bold. Fills 0 and 1 are the two Excel requires,
        ' then 2 light gray, 3 white, 4 bisque.
        Dim oFonts As New Fonts()
        For Each rgb As String In {"FF000000", "FFFF0000", "FF008000", "FF0000FF", "FF000000"}
            oFonts.Append(New Font(New FontSize() With {.Val = 11}, New Color() With {.Rgb = rgb}, New FontName() With {.Val = "Calibri"}))
        Next
        ' Prepending Bold to the last font, index 4, makes it a bold copy of font 0; StyleIndex 13
        ' and 14 use it.
        oFonts.Elements(Of Font)().Last().PrependChild(New Bold())
        Dim oFills As New Fills(New Fill(New PatternFill() With {.PatternType = PatternValues.None}), New Fill(New PatternFill() With {.PatternType = PatternValues.Gray125}))
        For Each rgb As String In {"FFD3D3D3", "FFFFFFFF", "FFFFE4C4"}
            ' A solid pattern fill takes its colour from the foreground colour, so only
            ' ForegroundColor is set.
            oFills.Append(New Fill(New PatternFill(New ForegroundColor() With {.Rgb = rgb}) With {.PatternType = PatternValues.Solid}))
        Next
        Dim oFormats As New CellFormats()
        ' Font and fill of each StyleIndex, 0 to 15.
        Dim fontIds() As UInteger = {0, 1, 0, 0, 0, 0, 0, 2, 3, 0, 3, 0, 3, 4, 4, 0}
        ' These run parallel to fontIds and must keep the same length, because the loop is bounded
        ' by fontIds.Length. For example, StyleIndex 10 gets font 3 (blue) and fill 2 (light
        ' gray).
        Dim fillIds() As UInteger = {0, 0, 0, 0, 0, 0, 0, 0, 0, 2, 2, 3, 3, 2, 0, 4}
        For i As Integer = 0 To fontIds.Length - 1
            ' ApplyFill is True only for the formats with a real fill (ids 2 to 4). Every BorderId
            ' is 0, the one empty Border defined below.
            oFormats.Append(New CellFormat() With {.FontId = fontIds(i), .FillId = fillIds(i), .BorderId = 0UI, .ApplyFont = True, .ApplyFill = fillIds(i) > 0})
        Next
        ' The children are passed in the order the stylesheet schema requires: fonts, fills,
        ' borders, then cell formats.
        Return New Stylesheet(oFonts, oFills, New Borders(New Border()), oFormats)
    End Function

End Class
