' Builds an HTML report file in steps that each reopen the file named by InputFileName.
' StartReportProcessing overwrites the file with the page head, styles, a product banner and a
' table of report header pairs, then leaves a data table and its header row open. Each Append
' method reopens the file for appending: the first one on the instance writes the column header
' cells, and every call writes one table row per record from a SQL or OLE DB reader, a
' DataGridView or a DataTable. The reader-based methods can also colour rows from caller-supplied
' lists and colour dictionaries and add a comments column, and their compare variants insert
' separator rows and blank out repeated folder paths. EndReportProcessing appends a no-data notice
' if nothing was written, an optional legend and the closing tags, while instance flags carry
' state between calls and an evaluation counter caps the rows written while IsEval is true.
#Region " Imports "
Imports System.Text
Imports System.IO
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Linq
Imports System.Windows.Forms
Imports System.ComponentModel.Design
Imports System.ComponentModel.Design.Serialization
Imports System.ComponentModel
Imports Microsoft.VisualBasic
#End Region

''' <summary>
''' One instance describes one report file. The calls are expected to run in the order
''' StartReportProcessing, one or more Append methods, then EndReportProcessing. Nothing in this
''' class resets IsReportInitialized, DataAvailable or the comment-column flag, so a second report
''' needs a new instance.
''' </summary>
Public Class CustomHTMLExport

#Region " Declarations & Properties "

    ''' <summary>
    ''' Report title, product name and version are placed into the page head and banner by
    ''' StartReportProcessing exactly as given, with no escaping, so any markup they contain reaches
    ''' the page as markup.
    ''' </summary>
    Private _ReportName As String
    Private _Productname As String
    Private _ProductVersion As String
    ''' <summary>
    ''' Path of the report being written. Every method opens a new StreamWriter on it;
    ''' StartReportProcessing opens it in overwrite mode and all other methods open it in append
    ''' mode.
    ''' </summary>
    Private _InputFileName As String
    ''' <summary>
    ''' Label and value pairs printed at the top of the report. AddReportHeader fills it with
    ''' Dictionary.Add, so each label can appear only once.
    ''' </summary>
    Private _ReportHeaders As New Dictionary(Of String, String)
    ''' <summary>
    ''' Defaults to true, so the row cap applies unless a caller sets IsEval to false before
    ''' appending.
    ''' </summary>
    Private _IsEval As Boolean = True
    ''' <summary>
    ''' Set by the Append methods when they write their first record. EndReportProcessing reads it
    ''' to decide whether to print the no-data notice.
    ''' </summary>
    Private Property DataAvailable() As Boolean
        Get
            Return _DataAvailable
        End Get
        Set(ByVal value As Boolean)
            _DataAvailable = value
        End Set
    End Property

    ''' <summary>
    ''' Makes the column header cells appear once per report. The first Append call writes them and
    ''' sets this flag, so later calls only add rows, even if they pass a different column list.
    ''' </summary>
    Private Property IsReportInitialized() As Boolean
        Get
            Return _IsReportInitialized
        End Get
        Set(ByVal value As Boolean)
            _IsReportInitialized = value
        End Set
    End Property

    Private Property IsRecordSetAdded() As Boolean
        Get
            Return _IsRecordSetAdded
        End Get
        Set(ByVal value As Boolean)
            _IsRecordSetAdded = value
        End Set
    End Property

    ''' <summary>
    ''' Becomes true when the evaluation counter reaches EVAL_RECORD_COUNT. From then on the grid
    ''' and table methods skip every remaining row, both in the current call and in later ones.
    ''' </summary>
    Private Property EvalLimiter() As Boolean
        Get
            Return _EvalLimiter
        End Get
        Set(ByVal value As Boolean)
            _EvalLimiter = value
        End Set
    End Property

    ''' <summary>
    ''' Holds the writer for whichever method is running. Each method replaces it with a new writer
    ''' on the same file and closes it at the end of its normal path, so no writer stays open
    ''' between successful calls.
    ''' </summary>
    Private Property HTMLWriter() As StreamWriter
        Get
            Return _HTMLWriter
        End Get
        Set(ByVal value As StreamWriter)
            _HTMLWriter = value
        End Set
    End Property

    Public Property IsEval() As Boolean
        Get
            Return _IsEval
        End Get
        Set(ByVal value As Boolean)
            _IsEval = value
        End Set
    End Property

    ''' <summary>
    ''' Assigning a new dictionary discards the pairs added through AddReportHeader. A null
    ''' dictionary makes StartReportProcessing throw inside its try block, where the failure is
    ''' logged.
    ''' </summary>
    Public Property ReportHeaders() As Dictionary(Of String, String)
        Get
            Return _ReportHeaders
        End Get
        Set(ByVal value As Dictionary(Of String, String))
            _ReportHeaders = value
        End Set
    End Property

    Public Property ReportName() As String
        Get
            Return _ReportName
        End Get
        Set(ByVal value As String)
            _ReportName = value
        End Set
    End Property

    Public Property Productname() As String
        Get
            Return _Productname
        End Get
        Set(ByVal value As String)
            _Productname = value
        End Set
    End Property

    Public Property ProductVersion() As String
        Get
            Return _ProductVersion
        End Get
        Set(ByVal value As String)
            _ProductVersion = value
        End Set
    End Property

    Public Property InputFileName() As String
        Get
            Return _InputFileName
        End Get
        Set(ByVal value As String)
            _InputFileName = value
        End Set
    End Property

    Private _EvalLimiter As Boolean = False

    ''' <summary>
    ''' Passed as the source argument to every WriteToLog call in this class, together with a label
    ''' for the method that failed.
    ''' </summary>
    Dim strsourceNames As String = "Pelvera.ReportServices - CustomHTMLExport"

    Private _DataAvailable As Boolean
    Private _IsReportInitialized As Boolean
    Private _IsRecordSetAdded As Boolean
    Private _HTMLWriter As StreamWriter
    ''' <summary>
    ''' Set only while the header row is being written. Once set, every later row written by a
    ''' reader-based Append method on this instance ends with a comment cell, so the rows keep the
    ''' same number of cells as the header.
    ''' </summary>
    Private _IsCommentColumnAdded As Boolean
#End Region

#Region " Public Methods "
    ''' <summary>
    ''' Must run before StartReportProcessing, because that is where the pairs are printed.
    ''' Dictionary.Add throws for a repeated or null name; the catch logs the error and keeps the
    ''' existing entry, so the first value added under a name is the one shown.
    ''' </summary>
    Public Sub AddReportHeader(ByVal HeaderName As String, ByVal HeaderValue As String)
        Try
            Me.ReportHeaders.Add(HeaderName, HeaderValue)
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, strsourceNames, "AddReportHeader")
        End Try
    End Sub

    ''' <summary>
    ''' Writes one row per SqlDataReader record, using only the Headers entries that come before
    ''' columnName. That marker column drives the separator rows but is never printed itself. Every
    ''' Headers entry must be a field of the reader, and so must "Folder Path", which is read after
    ''' each row. A missing field throws, and the catch logs it and closes the file, keeping the
    ''' rows written so far.
    ''' </summary>
    Public Sub AppendDatareaderforCompareACLUsingSQL(ByVal dataReader As SqlDataReader, ByVal Headers As List(Of String), Optional ByVal IsHighlightNeeded As Boolean = False, Optional ByVal ItemstoHighlightwithColor As Dictionary(Of String, String) = Nothing, Optional ByVal Columnkey As String = "", Optional ByVal ItemstoHiglight As List(Of String) = Nothing, Optional ByVal PermissionstoHighlight As List(Of String) = Nothing, Optional ByVal AccounttoHighlight As List(Of String) = Nothing, Optional ByVal IsCompareACLs As Boolean = False, Optional ByVal ItemstoHighlightwithBackColor As Dictionary(Of String, String) = Nothing, Optional ByVal columnName As String = "")
        Dim strHtmlData As New StringBuilder()
        Const temp_String As String = ""
        Dim ishighlight As Boolean = False
        Dim isItemHighlight As Boolean = False
        Dim isPermissionHighlight As Boolean = False
        Dim isAccountHighlight As Boolean = False
        Dim iCol As Integer = 0
        Dim colorkeys As List(Of String) = New List(Of String)
        Dim str_Highlight As String = ""
        Dim IsHighlightNeed As Boolean = False
        Dim breaklines As Boolean = False
        Dim highlightColumn As String = ""
        Dim Highlightitems As String = Nothing
        Dim colorkeysforbackcolor As List(Of String) = New List(Of String)
        Dim recordsTraversed As Long

        Try
            ' Opened in append mode, so StartReportProcessing must already have written the page
            ' head and the open header row that the header cells below go into.
            HTMLWriter = New StreamWriter(InputFileName, True)

            With HTMLWriter
                ' Only the first Append call on the instance gets here. StartReportProcessing left
                ' a <Tr> open, and the </Tr> written below closes it after the header cells.
                If IsReportInitialized = False Then
                    IsReportInitialized = True

                    '-- Add Header section
                    For Each columnheader As String In Headers
                        If Headers.Count >= 1 Then
                            ' Header cells stop at the marker column, and every data loop below
                            ' stops there too, so columns listed after it are dropped from both
                            ' the header and the rows. When columnName matches no header, all
                            ' headers are written.
                            If String.Equals(columnheader, columnName, StringComparison.InvariantCultureIgnoreCase) Then Exit For
                            HTMLWriter.WriteLine("     <Th>" + columnheader + "</Th>")

                        End If
                    Next

                    ' In the compare variants, whether the comment column appears depends only on
                    ' the font-colour dictionary being absent. Passing a back-colour dictionary
                    ' does not suppress it.
                    If (IsHighlightNeeded And ItemstoHighlightwithColor Is Nothing) = True Then
                        HTMLWriter.WriteLine("  <Th>Highlight Comments </Th>")
                        _IsCommentColumnAdded = True
                    End If

                    HTMLWriter.WriteLine("    </Tr>")
                End If

                '-- Add Data Section
                If IsHighlightNeeded And Not IsNothing(ItemstoHighlightwithColor) Then
                    ' Keys are copied once per call so that the record loop tests them in the
                    ' dictionary's enumeration order. The first key that matches in a column
                    ' decides the font colour.
                    For Each s As String In ItemstoHighlightwithColor.Keys

                        colorkeys.Add(s)
                    Next
                End If
                ' Back-colour keys are gathered the same way. Below, only the keys "Yes" and "No",
                ' compared without regard to case, ever set a background colour.
                If IsHighlightNeeded And Not IsNothing(ItemstoHighlightwithBackColor) Then
                    For Each strKeys As String In ItemstoHighlightwithBackColor.Keys
                        colorkeysforbackcolor.Add(strKeys)
                    Next
                End If

                ' The marker value that triggers the next separator row. It starts at "No" and
                ' flips after each separator, so a separator appears each time the marker column
                ' changes value. Example: markers Yes, No, No, Yes give separators before the
                ' second and fourth rows and none before the first. The comparison is
                ' case-sensitive.
                Dim AwaitedValue As String = "No"
                ' Set when a Folder Path or Sub-Folders cell in this row is blanked as a repeat.
                ' It is reset at the start of each row, and while it is set, any later path cell
                ' in the same row is blanked too.
                Dim iscolorforFolderpathAvailable As Boolean = False
                ' Holds the previous row's raw "Folder Path" value. It is empty before the first
                ' record, and an empty cell is written as &nbsp;, so the first row never counts as
                ' a repeat.
                Dim folderpath As String = ""
                While dataReader.Read()
                    ' Set on the first record so that EndReportProcessing leaves out its no-data
                    ' notice.
                    If Me.DataAvailable = False Then Me.DataAvailable = True

                    For Each c As String In Headers
                        ' The scan covers all headers, not only those before the marker, because
                        ' the marker column's own value is read here. A matching record first gets
                        ' a separator row with one black cell for each printed column, and then
                        ' its own row.
                        If String.Equals(c, columnName, StringComparison.InvariantCultureIgnoreCase) AndAlso String.Equals(dataReader(c).ToString(), AwaitedValue) Then
                            HTMLWriter.WriteLine("    <Tr Class='Tr'>")
                            For Each columnheader As String In Headers
                                If String.Equals(columnheader, columnName, StringComparison.InvariantCultureIgnoreCase) Then Exit For
                                HTMLWriter.WriteLine("     <Td Style=background-color:Black> </Td>")
                            Next
                            HTMLWriter.WriteLine("    </Tr>")

                            If AwaitedValue = "No" Then AwaitedValue = "Yes" Else If AwaitedValue = "Yes" Then AwaitedValue = "No"
                        End If
                    Next

                    HTMLWriter.WriteLine("    <Tr Class='Tr'>")
                    iscolorforFolderpathAvailable = False
                    ' Picks the row's background colour by testing every header against every
                    ' back-colour key. There is no early exit, so the last match in header order
                    ' wins. str_Highlight lives outside the record loop, so a row with no match
                    ' keeps the previous row's colour, and before the first match the style
                    ' carries an empty colour value.
                    For Each c As String In Headers
                        If IsHighlightNeeded = True AndAlso Not IsNothing(ItemstoHighlightwithBackColor) Then
                            For Each strKeys As String In colorkeysforbackcolor
                                If IsListContaningValueForBackColor(dataReader(c).ToString(), strKeys, c, columnName, breaklines) Then
                                    If String.Equals("Yes", strKeys, StringComparison.InvariantCultureIgnoreCase) Then
                                        str_Highlight = ItemstoHighlightwithBackColor(strKeys)
                                    ElseIf String.Equals("No", strKeys, StringComparison.InvariantCultureIgnoreCase) Then
                                        str_Highlight = ItemstoHighlightwithBackColor(strKeys)

                                    End If
                                End If
                            Next
                        End If
                    Next
                    ' Decides the highlight for the whole row. The flags are reset at each header
                    ' and the loop exits at the first header that matches, so afterwards at most
                    ' one of IsHighlightNeed and ishighlight is true. When a font-colour
                    ' dictionary is given, its keys are tested and the three list checks are never
                    ' used; without it, the list checks apply instead.
                    For Each c As String In Headers

                        ishighlight = False
                        IsHighlightNeed = False
                        If IsHighlightNeeded = True AndAlso Not IsNothing(ItemstoHighlightwithColor) Then

                            For Each strValues As String In colorkeys
                                If IsListContaningValue(dataReader(c).ToString(), strValues, c, Columnkey, breaklines) Then
                                    IsHighlightNeed = True
                                    If (String.Equals("Modified", strValues, StringComparison.InvariantCultureIgnoreCase)) Then
                                        highlightColumn = ItemstoHighlightwithColor(strValues)
                                        Exit For
                                    Else
                                        highlightColumn = ItemstoHighlightwithColor(strValues)
                                        Exit For
                                    End If
                                End If
                            Next
                            If IsHighlightNeed Then Exit For
                            Continue For
                        ElseIf IsHighlightNeeded AndAlso (IsListContaningItem(dataReader(c).ToString(), ItemstoHiglight, c, isItemHighlight) Or IsListContaningPermissioons(dataReader(c).ToString(), PermissionstoHighlight, c, isPermissionHighlight) Or IsListContaningselectedAccounts(dataReader(c).ToString(), AccounttoHighlight, c, isAccountHighlight)) Then
                            ishighlight = True
                            Exit For
                        End If
                    Next

                    ' Writes one cell per header up to the marker column. A row marked by the list
                    ' checks gets red text in every cell. Otherwise each cell gets the row
                    ' background from str_Highlight, plus the matched key's font colour when a
                    ' dictionary key matched.
                    For Each c As String In Headers


                        If String.Equals(c, columnName, StringComparison.InvariantCultureIgnoreCase) Then Exit For
                        If Headers.Count >= 1 Then

                            If IsDBNull(dataReader(c).ToString()) Then

                                strHtmlData.Append(Replace((Replace((Replace(temp_String, "<", "&lt;")), ">", "&gt;")), vbCrLf, "<Br/>"))
                                If strHtmlData.ToString() = "" Then
                                    strHtmlData.Append("&nbsp;")
                                End If
                                HTMLWriter.WriteLine("     <Td >" + strHtmlData.ToString() + "</Td>")
                            Else

                                ' Angle brackets are escaped before CRLF becomes <Br/>, so the
                                ' inserted tag is not itself escaped. A DBNull value converts to
                                ' an empty string and becomes &nbsp;, which keeps the empty cell
                                ' from collapsing.
                                strHtmlData.Append(Replace((Replace((Replace(dataReader(c).ToString(), "<", "&lt;")), ">", "&gt;")), vbCrLf, "<Br/>"))
                                If strHtmlData.ToString() = "" Then
                                    strHtmlData.Append("&nbsp;")
                                End If

                                If ishighlight Then
                                    HTMLWriter.WriteLine("     <Td> <font color=red>" + strHtmlData.ToString() + "</font></Td>")
                                Else

                                    If IsHighlightNeed Then

                                        ' Folder Path and Sub-Folders cells collapse repeats. The
                                        ' escaped cell text is compared, ignoring case, with the
                                        ' previous row's Folder Path; a match writes an empty
                                        ' coloured cell and sets the flag. Example: Folder Path
                                        ' values C:\A, C:\A, C:\B are shown as C:\A, blank, C:\B.
                                        ' A Sub-Folders header listed before Folder Path is
                                        ' compared on its own.
                                        If (String.Equals(c, "Folder Path", StringComparison.InvariantCultureIgnoreCase)) Or (String.Equals(c, "Sub-Folders", StringComparison.InvariantCultureIgnoreCase)) Then


                                            If String.Equals(folderpath, strHtmlData.ToString(), StringComparison.InvariantCultureIgnoreCase) Then

                                                HTMLWriter.WriteLine("     <Td style=background-color:" + str_Highlight + "> </font></Td>")
                                                iscolorforFolderpathAvailable = True

                                            Else
                                                If iscolorforFolderpathAvailable Then
                                                    HTMLWriter.WriteLine("     <Td style=background-color:" + str_Highlight + "> </font></Td>")

                                                Else
                                                    HTMLWriter.WriteLine("     <Td style=background-color:" + str_Highlight + ">" + strHtmlData.ToString() + "</font></Td>")
                                                End If

                                            End If

                                        Else
                                            ' Columns other than the path columns keep their text,
                                            ' drawn in the matched key's font colour over the row
                                            ' background.
                                            HTMLWriter.WriteLine("     <Td style=background-color:" + str_Highlight + "> <font color=" + highlightColumn + ">" + strHtmlData.ToString() + "</font></Td>")

                                        End If

                                    Else

                                        ' The same repeat collapsing for path columns, applied to
                                        ' rows with no font-colour match, so only the background
                                        ' is styled.
                                        If (String.Equals(c, "Folder Path", StringComparison.InvariantCultureIgnoreCase)) Or (String.Equals(c, "Sub-Folders", StringComparison.InvariantCultureIgnoreCase)) Then


                                            If String.Equals(folderpath, strHtmlData.ToString(), StringComparison.InvariantCultureIgnoreCase) Then

                                                HTMLWriter.WriteLine("     <Td style=background-color:" + str_Highlight + "> </Td>")
                                                iscolorforFolderpathAvailable = True

                                            Else
                                                If iscolorforFolderpathAvailable Then
                                                    HTMLWriter.WriteLine("     <Td style=background-color:" + str_Highlight + "> </Td>")

                                                Else
                                                    HTMLWriter.WriteLine("     <Td style=background-color:" + str_Highlight + ">" + strHtmlData.ToString() + "</Td>")
                                                End If

                                            End If


                                        Else

                                            HTMLWriter.WriteLine("     <Td style=background-color:" + str_Highlight + ">" + strHtmlData.ToString() + "</Td>")
                                        End If


                                    End If

                                End If
                            End If
                        End If
                        ' Cleared after every cell so that one column's text never ends up at the
                        ' front of the next column's text.
                        strHtmlData.Length = 0
                    Next
                    ' The comment cell is written only when the header row has a comment column,
                    ' which keeps the cell counts aligned. For red rows its text comes from
                    ' GetHighlightcomments, using the three flags the list checks passed along.
                    If _IsCommentColumnAdded Then
                        If ishighlight Then
                            HTMLWriter.WriteLine("     <Td> <font color=red>" + GetHighlightcomments(isItemHighlight, isPermissionHighlight, isAccountHighlight) + "</font></Td>")
                        Else
                            HTMLWriter.WriteLine("     <Td> </Td>")
                        End If
                    End If
                    HTMLWriter.WriteLine("    </Tr>")

                    recordsTraversed += 1
                    ' The cap is checked after the row is closed, so the last row written is
                    ' always complete. This class never resets EvalCounter, so the cap counts rows
                    ' across all Append calls. This method does not test EvalLimiter before
                    ' reading, so a call made after the cap was reached writes one row and then
                    ' stops.
                    If IsEval = True Then
                        EvalCounter += 1
                        If EvalCounter >= EVAL_RECORD_COUNT Then
                            Me.EvalLimiter = True
                            Exit While
                        End If
                    End If

                    strHtmlData.Length = 0
                    ' Saved after the row so the next row can detect a repeated path. This read
                    ' needs a "Folder Path" field even when that column is not in Headers.
                    folderpath = dataReader("Folder Path").ToString
                End While


            End With
            ' Closing releases the file so that the next Append call or EndReportProcessing can
            ' reopen it.
            HTMLWriter.Flush()
            HTMLWriter.Close()

        Catch ex As Exception
            ' Any exception ends the call here, for example a field name the reader lacks. The
            ' exception is logged with this method's label and the file is closed, so the rows
            ' already written stay in the report and the caller sees no exception.
            WriteToLog(Err.Number, Err.Description, strsourceNames, "AppendDataReaderComparisonforSQL")
            If HTMLWriter IsNot Nothing Then HTMLWriter.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Follows AppendDatareaderforCompareACLUsingSQL step for step, reading an OleDbDataReader
    ''' instead: the same marker column, separator rows, folder-path collapsing, row styling and
    ''' evaluation cap. Its parameters are in the same order, so a caller can switch data source
    ''' without changing the other arguments.
    ''' </summary>
    Public Sub AppendDatareaderforCompareACLUsingMDB(ByVal dataReader As OleDbDataReader, ByVal Headers As List(Of String), Optional ByVal IsHighlightNeeded As Boolean = False, Optional ByVal ItemstoHighlightwithColor As Dictionary(Of String, String) = Nothing, Optional ByVal Columnkey As String = "", Optional ByVal ItemstoHiglight As List(Of String) = Nothing, Optional ByVal PermissionstoHighlight As List(Of String) = Nothing, Optional ByVal AccounttoHighlight As List(Of String) = Nothing, Optional ByVal IsCompareACLs As Boolean = False, Optional ByVal ItemstoHighlightwithBackColor As Dictionary(Of String, String) = Nothing, Optional ByVal ColumnName As String = "")
        Dim strHtmlData As New StringBuilder()
        Const temp_String As String = ""
        Dim ishighlight As Boolean = False
        Dim isItemHighlight As Boolean = False
        Dim isPermissionHighlight As Boolean = False
        Dim isAccountHighlight As Boolean = False
        Dim iCol As Integer = 0
        Dim colorkeys As List(Of String) = New List(Of String)

        Dim IsHighlightNeed As Boolean = False
        Dim breaklines As Boolean = False
        Dim highlightColumn As String = ""
        Dim Highlightitems As String = Nothing
        Dim colorkeysforbackcolor As List(Of String) = New List(Of String)
        Dim str_Highlight As String = ""
        Dim recordsTraversed As Long
        Try
            ' Appends to the file, which StartReportProcessing must already have created with an
            ' open header row.
            HTMLWriter = New StreamWriter(Me.InputFileName, True)

            With HTMLWriter
                If Me.IsReportInitialized = False Then
                    Me.IsReportInitialized = True

                    '-- Add Header section
                    For Each columnheader As String In Headers
                        If Headers.Count >= 1 Then
                            ' As in the SQL variant, the header stops at ColumnName, so the marker
                            ' column and every column after it are left out of the table.
                            If String.Equals(columnheader, ColumnName, StringComparison.InvariantCultureIgnoreCase) Then Exit For
                            HTMLWriter.WriteLine("     <Th>" + columnheader + "</Th>")

                        End If
                    Next

                    ' The comment column is added only when plain highlighting is requested and no
                    ' font-colour dictionary is passed; a back-colour dictionary makes no
                    ' difference here.
                    If (IsHighlightNeeded And ItemstoHighlightwithColor Is Nothing) = True Then
                        HTMLWriter.WriteLine("  <Th>Highlight Comments </Th>")
                        _IsCommentColumnAdded = True
                    End If

                    HTMLWriter.WriteLine("    </Tr>")
                End If

                '-- Add Data Section
                If IsHighlightNeeded And Not IsNothing(ItemstoHighlightwithColor) Then
                    For Each s As String In ItemstoHighlightwithColor.Keys

                        colorkeys.Add(s)
                    Next
                End If
                If IsHighlightNeeded And Not IsNothing(ItemstoHighlightwithBackColor) Then
                    For Each strKeys As String In ItemstoHighlightwithBackColor.Keys
                        colorkeysforbackcolor.Add(strKeys)
                    Next
                End If

                ' A separator row is written whenever the marker column changes from the awaited
                ' value, starting with "No". A first record marked "Yes" gets no separator before
                ' it.
                Dim AwaitedValue As String = "No"
                Dim iscolorforFolderpathAvailable As Boolean = False
                Dim folderpath As String = ""
                While dataReader.Read()
                    If Me.DataAvailable = False Then Me.DataAvailable = True

                    For Each c As String In Headers
                        If String.Equals(c, ColumnName, StringComparison.InvariantCultureIgnoreCase) AndAlso String.Equals(dataReader(c).ToString(), AwaitedValue) Then
                            HTMLWriter.WriteLine("    <Tr Class='Tr'>")
                            For Each columnheader As String In Headers
                                If String.Equals(columnheader, ColumnName, StringComparison.InvariantCultureIgnoreCase) Then Exit For
                                HTMLWriter.WriteLine("     <Td Style=background-color:Black> </Td>")
                            Next
                            HTMLWriter.WriteLine("    </Tr>")

                            If AwaitedValue = "No" Then AwaitedValue = "Yes" Else If AwaitedValue = "Yes" Then AwaitedValue = "No"
                        End If
                    Next

                    HTMLWriter.WriteLine("    <Tr Class='Tr'>")
                    iscolorforFolderpathAvailable = False
                    ' The background colour is chosen by the last "Yes" or "No" key that matches
                    ' any header in this record, and it carries over to the next record when none
                    ' matches.
                    For Each c As String In Headers
                        If IsHighlightNeeded = True AndAlso Not IsNothing(ItemstoHighlightwithBackColor) Then
                            For Each strKeys As String In colorkeysforbackcolor
                                If IsListContaningValueForBackColor(dataReader(c).ToString(), strKeys, c, ColumnName, breaklines) Then
                                    If String.Equals("Yes", strKeys, StringComparison.InvariantCultureIgnoreCase) Then
                                        str_Highlight = ItemstoHighlightwithBackColor(strKeys)
                                    ElseIf String.Equals("No", strKeys, StringComparison.InvariantCultureIgnoreCase) Then
                                        str_Highlight = ItemstoHighlightwithBackColor(strKeys)

                                    End If
                                End If
                            Next
                        End If
                    Next
                    ' The font highlight for the row comes from the first header that matches,
                    ' with the dictionary path taking precedence over the three list checks.
                    For Each c As String In Headers

                        ishighlight = False
                        IsHighlightNeed = False
                        If IsHighlightNeeded = True AndAlso Not IsNothing(ItemstoHighlightwithColor) Then

                            For Each strValues As String In colorkeys
                                If IsListContaningValue(dataReader(c).ToString(), strValues, c, Columnkey, breaklines) Then
                                    IsHighlightNeed = True
                                    If (String.Equals("Modified", strValues, StringComparison.InvariantCultureIgnoreCase)) Then
                                        highlightColumn = ItemstoHighlightwithColor(strValues)
                                        Exit For
                                    Else
                                        highlightColumn = ItemstoHighlightwithColor(strValues)
                                        Exit For
                                    End If
                                End If
                            Next
                            If IsHighlightNeed Then Exit For
                            Continue For
                        ElseIf IsHighlightNeeded AndAlso (IsListContaningItem(dataReader(c).ToString(), ItemstoHiglight, c, isItemHighlight) Or IsListContaningPermissioons(dataReader(c).ToString(), PermissionstoHighlight, c, isPermissionHighlight) Or IsListContaningselectedAccounts(dataReader(c).ToString(), AccounttoHighlight, c, isAccountHighlight)) Then
                            ishighlight = True
                            Exit For
                        End If
                    Next

                    ' Cells stop at the marker column. Path cells whose text matches the previous
                    ' record's Folder Path are written empty, and so is any path cell after one
                    ' that was blanked in the same row.
                    For Each c As String In Headers


                        If String.Equals(c, ColumnName, StringComparison.InvariantCultureIgnoreCase) Then Exit For
                        If Headers.Count >= 1 Then

                            If IsDBNull(dataReader(c).ToString()) Then

                                strHtmlData.Append(Replace((Replace((Replace(temp_String, "<", "&lt;")), ">", "&gt;")), vbCrLf, "<Br/>"))
                                If strHtmlData.ToString() = "" Then
                                    strHtmlData.Append("&nbsp;")
                                End If
                                HTMLWriter.WriteLine("     <Td >" + strHtmlData.ToString() + "</Td>")
                            Else

                                ' Escaping comes before the CRLF swap, and an empty value becomes
                                ' &nbsp;.
                                strHtmlData.Append(Replace((Replace((Replace(dataReader(c).ToString(), "<", "&lt;")), ">", "&gt;")), vbCrLf, "<Br/>"))
                                If strHtmlData.ToString() = "" Then
                                    strHtmlData.Append("&nbsp;")
                                End If

                                If ishighlight Then
                                    HTMLWriter.WriteLine("     <Td> <font color=red>" + strHtmlData.ToString() + "</font></Td>")
                                Else

                                    If IsHighlightNeed Then

                                        If (String.Equals(c, "Folder Path", StringComparison.InvariantCultureIgnoreCase)) Or (String.Equals(c, "Sub-Folders", StringComparison.InvariantCultureIgnoreCase)) Then


                                            If String.Equals(folderpath, strHtmlData.ToString(), StringComparison.InvariantCultureIgnoreCase) Then

                                                HTMLWriter.WriteLine("     <Td style=background-color:" + str_Highlight + "> </font></Td>")
                                                iscolorforFolderpathAvailable = True

                                            Else
                                                If iscolorforFolderpathAvailable Then
                                                    HTMLWriter.WriteLine("     <Td style=background-color:" + str_Highlight + ">  </font></Td>")

                                                Else
                                                    HTMLWriter.WriteLine("     <Td style=background-color:" + str_Highlight + ">" + strHtmlData.ToString + "</font></Td>")
                                                End If

                                            End If

                                        Else
                                            HTMLWriter.WriteLine("     <Td style=background-color:" + str_Highlight + "> <font color=" + highlightColumn + ">" + strHtmlData.ToString + "</font></Td>")

                                        End If

                                    Else

                                        If (String.Equals(c, "Folder Path", StringComparison.InvariantCultureIgnoreCase)) Or (String.Equals(c, "Sub-Folders", StringComparison.InvariantCultureIgnoreCase)) Then


                                            If String.Equals(folderpath, strHtmlData.ToString(), StringComparison.InvariantCultureIgnoreCase) Then

                                                HTMLWriter.WriteLine("     <Td style=background-color:" + str_Highlight + "> </Td>")
                                                iscolorforFolderpathAvailable = True

                                            Else
                                                If iscolorforFolderpathAvailable Then
                                                    HTMLWriter.WriteLine("     <Td style=background-color:" + str_Highlight + "> </Td>")

                                                Else
                                                    HTMLWriter.WriteLine("     <Td style=background-color:" + str_Highlight + ">" + strHtmlData.ToString + "</Td>")
                                                End If

                                            End If


                                        Else

                                            HTMLWriter.WriteLine("     <Td style=background-color:" + str_Highlight + ">" + strHtmlData.ToString + "</Td>")
                                        End If


                                    End If

                                End If
                            End If
                        End If
                        strHtmlData.Length = 0
                    Next
                    ' The comment cell keeps the row the same width as a header row that has a
                    ' comment column.
                    If _IsCommentColumnAdded Then
                        If ishighlight Then
                            HTMLWriter.WriteLine("     <Td> <font color=red>" + GetHighlightcomments(isItemHighlight, isPermissionHighlight, isAccountHighlight) + "</font></Td>")
                        Else
                            HTMLWriter.WriteLine("     <Td> </Td>")
                        End If
                    End If
                    HTMLWriter.WriteLine("    </Tr>")

                    recordsTraversed += 1
                    ' Each record counts toward the shared evaluation cap. When the cap is
                    ' reached, EvalLimiter is set and the record loop stops.
                    If IsEval = True Then
                        EvalCounter += 1
                        If EvalCounter >= EVAL_RECORD_COUNT Then
                            Me.EvalLimiter = True
                            Exit While
                        End If
                    End If

                    strHtmlData.Length = 0
                    ' Stored for the repeat test on the next record. A reader without a "Folder
                    ' Path" field throws here, which the catch logs.
                    folderpath = dataReader("Folder Path").ToString
                End While


            End With
            HTMLWriter.Flush()
            HTMLWriter.Close()

        Catch ex As Exception
            ' The exception is logged under the label for the MDB comparison, and the writer is
            ' closed so the file is not left locked.
            WriteToLog(Err.Number, Err.Description, strsourceNames, "AppendDataReaderComparisonforMDB")
            If HTMLWriter IsNot Nothing Then HTMLWriter.Close()
        End Try
    End Sub


    ''' <summary>
    ''' Writes every Headers column for each OLE DB record, with no marker column and no separators.
    ''' Each row gets at most one style, chosen by the first header that triggers one: a font colour
    ''' from ItemstoHighlightwithColor, red text from the three lists, or a background from
    ''' ItemstoHighlightwithBackColor.
    ''' </summary>
    Public Sub AppendDatareaderforMDB(ByVal dataReader As OleDbDataReader, ByVal Headers As List(Of String), Optional ByVal IsHighlightNeeded As Boolean = False, Optional ByVal ItemstoHighlightwithColor As Dictionary(Of String, String) = Nothing, Optional ByVal Columnkey As String = "", Optional ByVal ItemstoHiglight As List(Of String) = Nothing, Optional ByVal PermissionstoHighlight As List(Of String) = Nothing, Optional ByVal AccounttoHighlight As List(Of String) = Nothing, Optional ByVal ItemstoHighlightwithBackColor As Dictionary(Of String, String) = Nothing)
        Dim strHtmlData As New StringBuilder()
        Const temp_String As String = ""

        Dim ishighlight As Boolean = False
        Dim colorkeys As List(Of String) = New List(Of String)
        Dim highlightColumn As String = "red"
        Dim colorkeysforbackcolor As New List(Of String)
        Dim str_Highlight As String = ""
        Dim IsHighlightNeed As Boolean = False
        Dim IsBackColorNeed As Boolean = False
        Dim breaklines As Boolean = False
        ' Counts "Modified" matches across all rows of this call and drives the colour cycle
        ' below. It starts at zero on every call.
        Dim highlightItems As Integer = 0
        Dim isItemHighlight As Boolean = False
        Dim isPermissionHighlight As Boolean = False
        Dim isAccountHighlight As Boolean = False
        Dim recordsTraversed As Long
        Try
            HTMLWriter = New StreamWriter(Me.InputFileName, True)
            With HTMLWriter
                If Me.IsReportInitialized = False Then
                    Me.IsReportInitialized = True

                    '-- Add Header section
                    For Each c As String In Headers
                        If Headers.Count >= 1 Then
                            HTMLWriter.WriteLine("     <Th>" + c + "</Th>")

                        End If
                    Next
                    ' The comment column appears only for plain highlighting with neither colour
                    ' dictionary. It is recorded for the instance, so later append calls on the
                    ' same report also write a comment cell.
                    If (IsHighlightNeeded And ItemstoHighlightwithColor Is Nothing And ItemstoHighlightwithBackColor Is Nothing) = True Then
                        HTMLWriter.WriteLine("  <Th>Highlight Comments </Th>")
                        _IsCommentColumnAdded = True
                    End If

                    HTMLWriter.WriteLine("    </Tr>")
                End If

                '-- Add Data Section


                If IsHighlightNeeded And Not IsNothing(ItemstoHighlightwithColor) Then
                    ' Keys are copied in the dictionary's enumeration order; in each column, the
                    ' first key that matches decides the colour.
                    For Each c As String In ItemstoHighlightwithColor.Keys

                        colorkeys.Add(c)
                    Next
                End If
                If IsHighlightNeeded And Not IsNothing(ItemstoHighlightwithBackColor) Then
                    For Each strKeys As String In ItemstoHighlightwithBackColor.Keys
                        colorkeysforbackcolor.Add(strKeys)
                    Next
                End If
                While dataReader.Read()
                    If Me.DataAvailable = False Then Me.DataAvailable = True
                    HTMLWriter.WriteLine("    <Tr Class='Tr'>")
                    ' Flags are reset at each header, and the loop exits at the first header that
                    ' sets one, so the whole row gets one style or none. Within a column the
                    ' font-colour keys are tried first, then the three lists (only when there is
                    ' no font-colour dictionary), then the background keys.
                    For Each c As String In Headers
                        ishighlight = False
                        IsHighlightNeed = False
                        IsBackColorNeed = False
                        If IsHighlightNeeded = True AndAlso Not IsNothing(ItemstoHighlightwithColor) Then

                            For Each strValues As String In colorkeys
                                If IsListContaningValue(dataReader(c).ToString(), strValues, c, Columnkey, breaklines) Then
                                    IsHighlightNeed = True
                                    ' Successive "Modified" matches cycle in fours: the first and
                                    ' second take the dictionary colour, the third and fourth take
                                    ' Black, and then the count resets. Example: five Modified
                                    ' rows in one call get colour, colour, Black, Black, colour.
                                    ' Only one match per row can count, because the header loop
                                    ' exits on the first one.
                                    If (String.Equals("Modified", strValues, StringComparison.InvariantCultureIgnoreCase)) Then
                                        highlightItems = highlightItems + 1
                                        If highlightItems = 3 Then
                                            highlightColumn = "Black"
                                            Exit For
                                        ElseIf highlightItems = 4 Then
                                            highlightColumn = "Black"
                                            highlightItems = 0
                                            Exit For
                                        Else
                                            highlightColumn = ItemstoHighlightwithColor(strValues)
                                            Exit For
                                        End If

                                    Else
                                        highlightColumn = ItemstoHighlightwithColor(strValues)
                                        Exit For
                                    End If
                                End If
                            Next
                            If IsHighlightNeed Then Exit For
                        ElseIf IsHighlightNeeded AndAlso (IsListContaningItem(dataReader(c).ToString(), ItemstoHiglight, c, isItemHighlight) Or IsListContaningPermissioons(dataReader(c).ToString(), PermissionstoHighlight, c, isPermissionHighlight) Or IsListContaningselectedAccounts(dataReader(c).ToString(), AccounttoHighlight, c, isAccountHighlight)) Then
                            ishighlight = True
                            Exit For
                        End If
                        ' Reached only when the column set no font highlight. The first background
                        ' key accepted by IsValueContainingInListForBackColor gives the row its
                        ' background and ends the search.
                        If IsHighlightNeeded = True AndAlso Not IsNothing(ItemstoHighlightwithBackColor) Then
                            For Each strKeys As String In colorkeysforbackcolor
                                If IsValueContainingInListForBackColor(dataReader(c).ToString(), strKeys, c, Columnkey, breaklines) Then
                                    str_Highlight = ItemstoHighlightwithBackColor(strKeys)
                                    IsBackColorNeed = True
                                    Exit For
                                End If
                            Next
                            If IsBackColorNeed Then Exit For
                        End If
                    Next

                    ' Cells are written for every header. A cell with no style gets a bare <Td>,
                    ' so no empty background style is written in this method.
                    For Each c As String In Headers


                        If Headers.Count >= 1 Then

                            If IsDBNull(dataReader(c).ToString()) Then

                                strHtmlData.Append(Replace((Replace((Replace(temp_String, "<", "&lt;")), ">", "&gt;")), vbCrLf, "<Br/>"))
                                If strHtmlData.ToString() = "" Then
                                    strHtmlData.Append("&nbsp;")
                                End If
                                HTMLWriter.WriteLine("     <Td >" + strHtmlData.ToString() + "</Td>")
                            Else

                                ' Escaping comes before the CRLF swap so the inserted <Br/>
                                ' survives. An empty or DBNull value becomes &nbsp;.
                                strHtmlData.Append(Replace((Replace((Replace(dataReader(c).ToString(), "<", "&lt;")), ">", "&gt;")), vbCrLf, "<Br/>"))
                                If strHtmlData.ToString() = "" Then
                                    strHtmlData.Append("&nbsp;")
                                End If

                                If ishighlight Then
                                    HTMLWriter.WriteLine("     <Td> <font color=red>" + strHtmlData.ToString() + "</font></Td>")
                                Else

                                    If IsHighlightNeed Then
                                        HTMLWriter.WriteLine("     <Td> <font color=" + highlightColumn + ">" + strHtmlData.ToString() + "</font></Td>")

                                    Else
                                        If IsBackColorNeed = True Then

                                            HTMLWriter.WriteLine("     <Td style=background-color:" + str_Highlight + ">" + strHtmlData.ToString() + "</Td>")
                                        Else
                                            HTMLWriter.WriteLine("     <Td>" + strHtmlData.ToString() + "</Td>")
                                        End If



                                    End If

                                End If


                            End If


                        End If
                        strHtmlData.Length = 0
                    Next
                    ' For a red row, a non-empty remark from GetHighlightcomments fills the
                    ' comment cell; an empty remark writes no comment cell. Rows that are not red
                    ' get an empty cell.
                    If _IsCommentColumnAdded Then
                        If ishighlight Then
                            Dim remark As String = GetHighlightcomments(isItemHighlight, isPermissionHighlight, isAccountHighlight)
                            If Not String.IsNullOrEmpty(remark) Then
                                HTMLWriter.WriteLine("     <Td> <font color=red>" + remark.ToString() + "</font></Td>")
                            End If
                        Else
                            HTMLWriter.WriteLine("     <Td> </Td>")
                        End If
                    End If


                    HTMLWriter.WriteLine("    </Tr>")

                    recordsTraversed += 1
                    ' Each row counts toward the evaluation cap. When the cap is reached, the loop
                    ' stops after the completed row and EvalLimiter is set for later calls.
                    If IsEval = True Then
                        EvalCounter += 1
                        If EvalCounter >= EVAL_RECORD_COUNT Then
                            Me.EvalLimiter = True
                            Exit While
                        End If
                    End If

                    strHtmlData.Length = 0
                End While


            End With
            HTMLWriter.Flush()
            HTMLWriter.Close()

        Catch ex As Exception
            ' Any failure is logged and the writer is closed, keeping the rows already written;
            ' the method returns normally.
            WriteToLog(Err.Number, Err.Description, strsourceNames, "AppendDataReaderforMDB")
            If HTMLWriter IsNot Nothing Then HTMLWriter.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Produces the same markup as AppendDatareaderforMDB from a SqlDataReader: no marker column,
    ''' one style per row chosen by the first triggering header, and a comment cell when the header
    ''' row has one. Every Headers entry must be a field name of the reader.
    ''' </summary>
    Public Sub AppendDatareaderforSQL(ByVal dataReader As SqlDataReader, ByVal Headers As List(Of String), Optional ByVal IsHighlightNeeded As Boolean = False, Optional ByVal ItemstoHighlightwithColor As Dictionary(Of String, String) = Nothing, Optional ByVal Columnkey As String = "", Optional ByVal ItemstoHiglight As List(Of String) = Nothing, Optional ByVal PermissionstoHighlight As List(Of String) = Nothing, Optional ByVal AccounttoHighlight As List(Of String) = Nothing, Optional ByVal ItemstoHighlightwithBackColor As Dictionary(Of String, String) = Nothing)
        Dim strHtmlData As New StringBuilder()
        Const temp_String As String = ""

        Dim ishighlight As Boolean = False
        Dim colorkeys As List(Of String) = New List(Of String)
        Dim highlightColumn As String = "red"
        Dim str_Highlight As String = ""
        Dim IsHighlightNeed As Boolean = False
        Dim IsBackColorNeed As Boolean = False
        Dim breaklines As Boolean = False
        ' Starts at zero on each call, so the Modified colour cycle restarts with every call
        ' rather than continuing across the report.
        Dim highlightItems As Integer = 0
        Dim colorkeysforbackcolor As New List(Of String)
        Dim isItemHighlight As Boolean = False
        Dim isPermissionHighlight As Boolean = False
        Dim isAccountHighlight As Boolean = False
        Dim recordsTraversed As Long
        Try
            HTMLWriter = New StreamWriter(Me.InputFileName, True)
            With HTMLWriter
                If Me.IsReportInitialized = False Then
                    Me.IsReportInitialized = True

                    '-- Add Header section
                    For Each c As String In Headers
                        If Headers.Count >= 1 Then
                            HTMLWriter.WriteLine("     <Th>" + c + "</Th>")

                        End If
                    Next
                    ' Comment column only for plain highlighting. It is recorded for the instance,
                    ' so later append calls on the same report also write a comment cell.
                    If (IsHighlightNeeded And ItemstoHighlightwithColor Is Nothing And ItemstoHighlightwithBackColor Is Nothing) = True Then
                        HTMLWriter.WriteLine("  <Th>Highlight Comments </Th>")
                        _IsCommentColumnAdded = True
                    End If

                    HTMLWriter.WriteLine("    </Tr>")
                End If

                '-- Add Data Section


                If IsHighlightNeeded And Not IsNothing(ItemstoHighlightwithColor) Then
                    For Each c As String In ItemstoHighlightwithColor.Keys

                        colorkeys.Add(c)
                    Next
                End If
                If IsHighlightNeeded And Not IsNothing(ItemstoHighlightwithBackColor) Then
                    For Each strKeys As String In ItemstoHighlightwithBackColor.Keys
                        colorkeysforbackcolor.Add(strKeys)
                    Next
                End If
                While dataReader.Read()
                    If Me.DataAvailable = False Then Me.DataAvailable = True
                    HTMLWriter.WriteLine("    <Tr Class='Tr'>")
                    For Each c As String In Headers
                        ishighlight = False
                        IsHighlightNeed = False
                        IsBackColorNeed = False
                        If IsHighlightNeeded = True AndAlso Not IsNothing(ItemstoHighlightwithColor) Then

                            ' The first font-colour key that matches in a column wins. "Modified"
                            ' matches run through the cycle of two dictionary colours followed by
                            ' two Black.
                            For Each strValues As String In colorkeys
                                If IsListContaningValue(dataReader(c).ToString(), strValues, c, Columnkey, breaklines) Then
                                    IsHighlightNeed = True
                                    If (String.Equals("Modified", strValues, StringComparison.InvariantCultureIgnoreCase)) Then
                                        highlightItems = highlightItems + 1
                                        If highlightItems = 3 Then
                                            highlightColumn = "Black"
                                            Exit For
                                        ElseIf highlightItems = 4 Then
                                            highlightColumn = "Black"
                                            highlightItems = 0
                                            Exit For
                                        Else
                                            highlightColumn = ItemstoHighlightwithColor(strValues)
                                            Exit For
                                        End If

                                    Else
                                        highlightColumn = ItemstoHighlightwithColor(strValues)
                                        Exit For
                                    End If
                                End If
                            Next
                            If IsHighlightNeed Then Exit For
                        ElseIf IsHighlightNeeded AndAlso (IsListContaningItem(dataReader(c).ToString(), ItemstoHiglight, c, isItemHighlight) Or IsListContaningPermissioons(dataReader(c).ToString(), PermissionstoHighlight, c, isPermissionHighlight) Or IsListContaningselectedAccounts(dataReader(c).ToString(), AccounttoHighlight, c, isAccountHighlight)) Then
                            ishighlight = True
                            Exit For
                        End If
                        ' Background keys are tried only for a column that produced no font
                        ' highlight, and the first accepted key ends both loops.
                        If IsHighlightNeeded = True AndAlso Not IsNothing(ItemstoHighlightwithBackColor) Then
                            For Each strKeys As String In colorkeysforbackcolor
                                If IsValueContainingInListForBackColor(dataReader(c).ToString(), strKeys, c, Columnkey, breaklines) Then
                                    str_Highlight = ItemstoHighlightwithBackColor(strKeys)
                                    IsBackColorNeed = True
                                    Exit For
                                End If
                            Next
                            If IsBackColorNeed Then Exit For
                        End If
                    Next

                    ' Styles apply to the whole row: red text, the matched font colour, the
                    ' matched background, or none.
                    For Each c As String In Headers


                        If Headers.Count >= 1 Then

                            If IsDBNull(dataReader(c).ToString()) Then

                                strHtmlData.Append(Replace((Replace((Replace(temp_String, "<", "&lt;")), ">", "&gt;")), vbCrLf, "<Br/>"))
                                If strHtmlData.ToString() = "" Then
                                    strHtmlData.Append("&nbsp;")
                                End If
                                HTMLWriter.WriteLine("     <Td >" + strHtmlData.ToString() + "</Td>")
                            Else

                                ' Escaping comes before the CRLF swap, and an empty or DBNull
                                ' value becomes &nbsp;.
                                strHtmlData.Append(Replace((Replace((Replace(dataReader(c).ToString(), "<", "&lt;")), ">", "&gt;")), vbCrLf, "<Br/>"))
                                If strHtmlData.ToString() = "" Then
                                    strHtmlData.Append("&nbsp;")
                                End If

                                If ishighlight Then
                                    HTMLWriter.WriteLine("     <Td> <font color=red>" + strHtmlData.ToString() + "</font></Td>")
                                Else

                                    If IsHighlightNeed Then
                                        HTMLWriter.WriteLine("     <Td> <font color=" + highlightColumn + ">" + strHtmlData.ToString() + "</font></Td>")

                                    Else
                                        If IsBackColorNeed = True Then

                                            HTMLWriter.WriteLine("     <Td style=background-color:" + str_Highlight + ">" + strHtmlData.ToString() + "</Td>")
                                        Else
                                            HTMLWriter.WriteLine("     <Td>" + strHtmlData.ToString() + "</Td>")
                                        End If



                                    End If

                                End If


                            End If


                        End If
                        strHtmlData.Length = 0
                    Next

                    ' The comment cell is written only when the header row has a comment column;
                    ' an empty remark leaves a red row without that cell.
                    If _IsCommentColumnAdded Then
                        If ishighlight Then
                            Dim remark As String = GetHighlightcomments(isItemHighlight, isPermissionHighlight, isAccountHighlight)
                            If Not String.IsNullOrEmpty(remark) Then
                                HTMLWriter.WriteLine("     <Td> <font color=red>" + remark.ToString() + "</font></Td>")
                            End If
                        Else
                            HTMLWriter.WriteLine("     <Td> </Td>")
                        End If
                    End If

                    HTMLWriter.WriteLine("    </Tr>")

                    recordsTraversed += 1
                    ' Each row counts toward the evaluation cap. Reaching it sets EvalLimiter and
                    ' ends the read loop after the current row.
                    If IsEval = True Then
                        EvalCounter += 1
                        If EvalCounter >= EVAL_RECORD_COUNT Then
                            Me.EvalLimiter = True
                            Exit While
                        End If
                    End If

                    strHtmlData.Length = 0
                End While


            End With
            HTMLWriter.Flush()
            HTMLWriter.Close()

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, strsourceNames, "AppendDataReaderforSql")
            If HTMLWriter IsNot Nothing Then HTMLWriter.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Must run once, after the last Append call. It appends the table close, an optional legend
    ''' and the closing body and html tags. legends is written without escaping, so it can carry its
    ''' own markup, such as coloured key text.
    ''' </summary>
    Public Sub EndReportProcessing(Optional ByVal legends As String = "")

        Try
            HTMLWriter = New StreamWriter(Me.InputFileName, True)
            Dim HightlightContent As String = ""
            With HTMLWriter
                ' DataAvailable stays false when no Append call wrote a record, including when
                ' none was made. In that case the notice follows an extra table close.
                If Me.DataAvailable = False Then
                    .WriteLine("   </Table>")
                    .WriteLine("   <Br/>")
                    .WriteLine("   <Font Color='Red'>No data is available</Font><Br><Br>")
                End If

                .WriteLine("   </Table>")
                .WriteLine("   <Br/>")
                ' Only a non-empty legend is written. The default value leaves the legend line
                ' out.
                If Not String.Equals(String.Empty, legends, StringComparison.InvariantCultureIgnoreCase) Then
                    HightlightContent = legends
                    .WriteLine(" <Br/><Font Style='width:100%;text-align:left'>" + HightlightContent + "</Font>")
                End If
                .WriteLine("   <Br/><Font style='width:100%;background-color:#ffeee0;text-align:center'>End of report</Font>")
                .WriteLine(" </Body>")
                .WriteLine("</Html>")
            End With
            HTMLWriter.Flush()
            HTMLWriter.Close()

        Catch ex As Exception
            ' Failures are logged. Whatever was written before the failure stays in the file.
            WriteToLog(Err.Number, Err.Description, strsourceNames, "EndReportProcessing")
        End Try
    End Sub

    ''' <summary>
    ''' Must be the first call for a report. It opens the file in overwrite mode, replacing any
    ''' earlier content at InputFileName, and it ends by opening the data table and its header row
    ''' for the first Append call to fill.
    ''' </summary>
    Public Sub StartReportProcessing()
        Dim count As Integer
        Dim sValue As String
        Dim item As String
        Try
            HTMLWriter = New StreamWriter(Me.InputFileName, False)
            With HTMLWriter
                .WriteLine("<Html>")
                .WriteLine(" <Head>")
                .WriteLine("  <Title>" + Me.ReportName + "</Title>")
                .WriteLine(" </Head>")
                .WriteLine("  <Style>")
                .WriteLine("  <!--")
                .WriteLine("  HR     {Height:1Px;Width:100%;}")
                .WriteLine("  Table  {Width:100%;Border-Collapse:Collapse;Border:1px Outset}")
                .WriteLine("  TH     {background-color:#d4d0c8;Border:1Px Outset}")
                .WriteLine("  TR     {Text-Align:Left;Vertical-Align:Top;Font-Size:14;Font-Weight:regular}")
                .WriteLine("  TD     {Border-Right:1Px Solid;;Vertical-Align:Top;Font-Size:16;}")
                .WriteLine("  .TableNone {Width:100%;Border:0Px}")
                .WriteLine("  .TableInfo {Width:0%;Border:0Px}")
                .WriteLine("  .TdNone {Border:0Px}")
                .WriteLine("  .Tr0    {BackGround-Color:#FFFFFF}")
                .WriteLine("  .Tr1    {BackGround-Color:#EEEEEE}")


                .WriteLine("  -->")
                .WriteLine("  </Style>")
                .WriteLine(" <Body>")
                .WriteLine("  <Table Class='TableNone'Border='1'>")
                .WriteLine("    <Tr>")
                .WriteLine("    <Td Class='TdNone'><Font Size='4'><B>" + Productname + " v" + ProductVersion + "</B></Font></Td>")
                ' The generation time is turned into text by Visual Basic's string conversion,
                ' which follows the current culture.
                .WriteLine("    <Td Class='TdNone' Align='Right'>" + Date.Now + "</Td>")
                .WriteLine("    </Tr>")
                .WriteLine("    <Tr><Td Class='TdNone' Colspan='3'><Hr/></Td></Tr>")
                .WriteLine("    <Tr>")
                .WriteLine("    <Td Class='TdNone' ColSpan='3'>")
                .WriteLine("    <Table Border='1' Class='TableInfo'>")
                .WriteLine("    </Tr>")

                ' Header pairs are written in the dictionary's enumeration order, one label cell
                ' and one value cell per row. With more than three headers, a horizontal rule and
                ' a new info table start before the sixth and eighth entries, when count is 5 and
                ' 7. Example: eight headers appear in groups of five, two and one.
                count = 0
                For Each sValue In ReportHeaders.Keys
                    If ReportHeaders.Keys.Count > 3 Then
                        If count = 5 Or count = 7 Then
                            .WriteLine("  <Table Class='TableNone'>")
                            .WriteLine("   <Tr><Td Class='TdNone' Colspan='2'><Hr/></Td></Tr>")
                            .WriteLine("  </Table>")

                            .WriteLine("    <Tr>")

                            .WriteLine("    <Td Class='TdNone' ColSpan='3'>")
                            .WriteLine("    <Table Border='1' Class='TableInfo'>")
                            .WriteLine("    </Tr>")
                        End If
                    End If

                    item = String.Empty
                    ' Values have < and > escaped, but labels are written as given. A header added
                    ' with a Nothing value makes Replace throw, and the catch logs it.
                    ReportHeaders.TryGetValue(sValue, item)
                    .WriteLine("    <Tr>")
                    .WriteLine("    <Td Class='TdNone' VAlign='Top'><B>" + sValue + ":&nbsp;</B></Td>")
                    .WriteLine("    <Td Class='TdNone'>" + item.Replace("<", "&lt;").Replace(">", "&gt;") + "</Td>")
                    .WriteLine("    </Tr>")

                    count = count + 1

                Next

                ' Closes the info table and the banner, then opens the data table and a header
                ' row. The first Append call completes that row with its header cells and </Tr>.
                .WriteLine("    </Table>")
                .WriteLine("    </Td>")
                .WriteLine("    </Table>")
                .WriteLine("   <Br>")
                .WriteLine("   <Table>")
                .WriteLine("    <Tr>")
            End With
            ' Close also flushes the buffered text, so the head is on disk before the first Append
            ' call reopens the file.
            HTMLWriter.Close()
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, strsourceNames, "StartReportProcessing")
        End Try
    End Sub

    ''' <summary>
    ''' Writes the grid's columns and rows as a plain table with no highlighting. Header cells use
    ''' HeaderText unescaped. Every column is written, hidden ones included, because the loops go
    ''' over Columns without checking Visible.
    ''' </summary>
    Public Sub AppendDataFromGridView(ByRef objRecords As DataGridView)
        Dim recordsTraversed As Long
        Dim strHtmlData As New StringBuilder()
        Try

            HTMLWriter = New StreamWriter(Me.InputFileName, True)
            With HTMLWriter
                If Me.IsReportInitialized = False Then
                    Me.IsReportInitialized = True

                    For Each column As DataGridViewColumn In objRecords.Columns
                        If objRecords.Columns.Count >= 1 Then
                            HTMLWriter.WriteLine("     <Th>" + column.HeaderText + "</Th>")
                        End If
                    Next

                    HTMLWriter.WriteLine("    </Tr>")
                End If

                ' Once EvalLimiter is set, in this call or an earlier one, every remaining row is
                ' skipped, but the file is still closed normally. A grid that allows adding rows
                ' includes its empty new-row placeholder in Rows, and that row comes out as &nbsp;
                ' cells.
                For Each row As DataGridViewRow In objRecords.Rows
                    If Me.EvalLimiter() = True Then Continue For
                    If Me.DataAvailable() = False Then Me.DataAvailable() = True

                    .WriteLine("    <Tr Class='Tr'>")

                    For iCol As Integer = 0 To (objRecords.Columns.Count - 1)

                        If objRecords.Columns.Count >= 1 Then

                            ' Nothing and DBNull are both treated as empty. The empty string stays
                            ' empty through the replacements, so the cell gets &nbsp;.
                            If IsDBNull(row.Cells(iCol).Value) OrElse row.Cells(iCol).Value Is Nothing Then
                                strHtmlData.Append(Replace((Replace((Replace("", "<", "&lt;")), ">", "&gt;")), vbCrLf, "<Br/>"))
                                If strHtmlData.ToString() = "" Then
                                    strHtmlData.Append("&nbsp;")
                                End If
                                .WriteLine("     <Td>" + strHtmlData.ToString() + "</Td>")
                            Else
                                ' Escaping comes before the CRLF swap so the inserted <Br/>
                                ' survives. An empty value becomes &nbsp;.
                                strHtmlData.Append(Replace((Replace((Replace(row.Cells(iCol).Value.ToString(), "<", "&lt;")), ">", "&gt;")), vbCrLf, "<Br/>"))
                                If strHtmlData.ToString() = "" Then
                                    strHtmlData.Append("&nbsp;")
                                End If
                                .WriteLine("     <Td>" + strHtmlData.ToString() + "</Td>")
                            End If
                        End If

                        ' Cleared per cell so that text from one column never leads into the next.
                        strHtmlData.Length = 0
                    Next

                    .WriteLine("    </Tr>")
                    recordsTraversed += 1
                    ' The counter is the same one the reader methods use. Combined with the
                    ' EvalLimiter test at the top of the loop, no rows are written once the cap
                    ' has been reached.
                    If Me.IsEval() = True Then
                        EvalCounter += 1
                        If EvalCounter >= EVAL_RECORD_COUNT Then
                            Me.EvalLimiter() = True
                            Exit For
                        End If
                    End If

                    strHtmlData.Length = 0
                Next
            End With
            HTMLWriter.Flush()
            HTMLWriter.Close()

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, strsourceNames, "AppendDataFromGridView")
            If HTMLWriter IsNot Nothing Then HTMLWriter.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Produces the same plain table as AppendDataFromGridView from a DataTable. Column names
    ''' become the header cells and each row's items are written in column order. A row marked as
    ''' deleted throws when its items are read, which ends the call through the catch.
    ''' </summary>
    Public Sub AppendDataFromDataTable(ByRef objRecords As DataTable)
        Dim recordsTraversed As Long
        Dim strHtmlData As New StringBuilder()

        Try
            HTMLWriter = New StreamWriter(Me.InputFileName, True)
            With HTMLWriter
                If Me.IsReportInitialized = False Then
                    Me.IsReportInitialized = True

                    For Each column As DataColumn In objRecords.Columns
                        If objRecords.Columns.Count >= 1 Then
                            HTMLWriter.WriteLine("     <Th>" + column.ColumnName + "</Th>")
                        End If
                    Next
                    HTMLWriter.WriteLine("    </Tr>")
                End If

                For Each row As DataRow In objRecords.Rows
                    ' Once the cap has been reached, in this call or an earlier one, every row is
                    ' skipped, but the method still closes the file.
                    If Me.EvalLimiter() = True Then Continue For
                    If Me.DataAvailable() = False Then Me.DataAvailable() = True

                    .WriteLine("    <Tr Class='Tr'>")

                    For iCol As Integer = 0 To (objRecords.Columns.Count - 1)

                        If objRecords.Columns.Count >= 1 Then

                            If IsDBNull(row(iCol).ToString()) Then
                                strHtmlData.Append(Replace((Replace((Replace("", "<", "&lt;")), ">", "&gt;")), vbCrLf, "<Br/>"))
                                If strHtmlData.ToString() = "" Then
                                    strHtmlData.Append("&nbsp;")
                                End If
                                .WriteLine("     <Td>" + strHtmlData.ToString() + "</Td>")
                            Else
                                ' A DBNull value converts to an empty string and becomes &nbsp;.
                                ' Escaping comes before the CRLF swap.
                                strHtmlData.Append(Replace((Replace((Replace(row(iCol).ToString(), "<", "&lt;")), ">", "&gt;")), vbCrLf, "<Br/>"))
                                If strHtmlData.ToString() = "" Then
                                    strHtmlData.Append("&nbsp;")
                                End If
                                .WriteLine("     <Td>" + strHtmlData.ToString() + "</Td>")
                            End If
                        End If

                        strHtmlData.Length = 0
                    Next

                    .WriteLine("    </Tr>")
                    recordsTraversed += 1
                    ' Each written row counts toward the evaluation cap. Reaching it sets
                    ' EvalLimiter, and the loop exits after the current row.
                    If Me.IsEval() = True Then
                        EvalCounter += 1
                        If EvalCounter >= EVAL_RECORD_COUNT Then
                            Me.EvalLimiter() = True
                            Exit For
                        End If
                    End If

                    strHtmlData.Length = 0
                Next
            End With
            HTMLWriter.Flush()
            HTMLWriter.Close()

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, strsourceNames, "AppendDataFromGridView")
            ' The writer is closed after logging so that EndReportProcessing can still reopen the
            ' file and finish the page.
            If HTMLWriter IsNot Nothing Then HTMLWriter.Close()
        End Try
    End Sub

#End Region

End Class
