' Builds a CSV report in the file at InputFileName across several calls: StartReportProcessing
' truncates the file and writes a preamble of product, time and report headers, one or more append
' methods add a single column-header row and then data rows, and EndReportProcessing adds a
' no-data notice or legends. Each writing method opens its own StreamWriter on the path and closes
' it before returning, so the calls must run in that order and must not overlap on one instance.
' Rows come from a SqlDataReader, an OleDbDataReader, a DataGridView or a DataTable. The reader
' variants can mark the first cell of a matched row and add a highlight-comment field, and the
' compare-ACL variants also group rows with blank lines and blank out repeated folder paths. With
' IsEval set, a row counter caps the output, and the writing methods log errors through WriteToLog
' instead of throwing them.
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Runtime.InteropServices

''' <summary>
''' Holds per-report state across calls, so one instance should serve one report:
''' IsReportInitialized and DataAvailable are only ever set to True here, and StartReportProcessing
''' does not reset them. A second report from the same instance would therefore get no column-header
''' row and might skip the no-data line.
''' </summary>
Public Class CustomCSVExport

#Region "Variables"
    ''' <summary>
    ''' Passed to WriteToLog as the module label on every logged error, together with the name of
    ''' the method that failed.
    ''' </summary>
    Dim strModuleName As String = "Pelvera.ReportServices - CustomCSVExport"
#End Region

#Region "Public properties"
    Public Property ReportName As String
    ''' <summary>
    ''' Joined with ProductVersion as the first field of the preamble line; a name Tool and a
    ''' version 2.1 give "Tool v2.1".
    ''' </summary>
    Public Property Productname As String
    Public Property ProductVersion As String
    ''' <summary>
    ''' Path of the CSV file that every writing method opens: StartReportProcessing overwrites it,
    ''' and all the append methods and EndReportProcessing add to its end.
    ''' </summary>
    Public Property InputFileName As String
    ''' <summary>
    ''' Keys and values are stored as given; StartReportProcessing wraps each in double quotes.
    ''' </summary>
    Public Property ReportHeaders As New Dictionary(Of String, String)
    ''' <summary>
    ''' Defaults to True, so the EVAL_RECORD_COUNT row cap applies unless the caller sets this to
    ''' False before appending.
    ''' </summary>
    Public Property IsEval As Boolean = True
#End Region

#Region "Private properties"
    ''' <summary>
    ''' Set when any append method reads its first row, and it stays set across later calls;
    ''' EndReportProcessing reads it to decide whether to write the no-data line.
    ''' </summary>
    Private Property DataAvailable As Boolean
    ''' <summary>
    ''' Guards the column-header row: the first append method to run writes it and sets this flag,
    ''' so later appends add only data rows, even when their columns differ from the first call's.
    ''' </summary>
    Private Property IsReportInitialized As Boolean
    Private Property IsRecordSetAdded As Boolean
    ''' <summary>
    ''' Reassigned to a new writer at the start of every writing method and closed before that
    ''' method returns; no writer stays open between calls.
    ''' </summary>
    Private Property CSVWriter As System.IO.StreamWriter
    ''' <summary>
    ''' Set when the eval cap is reached. Only AppendDataFromGridView and AppendDataFromDatatable
    ''' read it, and once it is True they skip every row.
    ''' </summary>
    Private Property EvalLimiter As Boolean = False

#End Region

#Region "Public functions"
    ''' <summary>
    ''' Stores one pair for StartReportProcessing to write, so pairs added after that call never
    ''' reach the file. A duplicate or Nothing key makes Dictionary.Add throw; the error is logged
    ''' and the first value stays in place.
    ''' </summary>
    Public Sub AddReportHeader(ByVal HeaderName As String, ByVal HeaderValue As String)
        Try
            ReportHeaders.Add(HeaderName, HeaderValue)
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, strModuleName, "AddReportHeader")
        End Try
    End Sub
    ''' <summary>
    ''' Wraps a value in single quotes and doubles every single quote inside it, so it's becomes
    ''' 'it''s'. A Nothing argument throws from ToString, and this function has no Try to catch
    ''' that.
    ''' </summary>
    Public Function Quotes(ByVal data As Object) As String
        Dim res As String

        res = "'" & Replace(data.ToString(), "'", "''") & "'"
        Return res

    End Function

    ''' <summary>
    ''' Wraps the value's ToString text in double quotes without escaping anything inside it. The
    ''' append methods double embedded quotes before calling this, so a"b arrives as a""b and leaves
    ''' as "a""b". A Nothing argument throws from ToString.
    ''' </summary>
    Public Function DblQuotes(ByVal data As Object) As String
        Dim res As String
        res = Chr(34) & data.ToString & Chr(34)
        Return res
    End Function


    ''' <summary>
    ''' Appends every remaining row of an open SqlDataReader, taking the columns named in Headers in
    ''' that order. Each name must be a column of the reader; otherwise Item throws, the error is
    ''' logged and the rest of the call is abandoned. The reader is read here but not closed. With
    ''' IsHighlightNeeded, a row matched by any of the three highlight checks gets a marker on its
    ''' first cell and a trailing comment field.
    ''' </summary>
    Public Sub AppendDatareaderforSQL(ByVal dataReader As SqlClient.SqlDataReader, ByVal Headers As List(Of String), _
                                   Optional ByVal IsHighlightNeeded As Boolean = False, Optional ByVal ItemstoHighlightwithColor As Dictionary(Of String, String) = Nothing, _
                                                           Optional ByVal Columnkey As String = "", Optional ByVal ItemstoHiglight As List(Of String) = Nothing, Optional ByVal PermissionstoHighlight As List(Of String) = Nothing, Optional ByVal AccounttoHighlight As List(Of String) = Nothing, _
                                   Optional ByVal ItemstoHighlightwithBackColor As Dictionary(Of String, String) = Nothing)


        ' Reused for every row and cleared by setting Length to 0 after each line is written.
        Dim strline As New System.Text.StringBuilder
        'Summary creation
        Dim HighlightComment As String
        ' These three flags are passed to the highlight checks and then to GetHighlightcomments.
        ' They are set once here and never reset between rows in this method, so any value they
        ' take on one row carries into the rows after it.
        Dim booIsDirHighlighted, DirHasExceptions, booIsAccountHighlighted As Boolean
        Dim bootHighlightCommentRequired = False
        Dim DirIsHighlighted = False
        booIsDirHighlighted = False
        DirHasExceptions = False
        booIsAccountHighlighted = False
        HighlightComment = String.Empty
        Dim IsFirstoccu, IsOccurence As Boolean
        IsFirstoccu = False
        IsOccurence = False


        Try

            ' Opened in append mode, so rows land after the preamble and after any earlier
            ' appends; if the path cannot be opened, the constructor throws into the Catch.
            Me.CSVWriter = New System.IO.StreamWriter(InputFileName, True)

            With CSVWriter
                If IsReportInitialized = False Then
                    IsReportInitialized = True
                    'Append Headers
                    Dim strheader As New System.Text.StringBuilder
                    ' Names are quoted in Headers order, the same order that drives every row's
                    ' columns; inner quotes in the names are not doubled.
                    For Each Item In Headers
                        strheader.Append(DblQuotes(Item)).Append(",")
                    Next
                    'column names
                    If IsHighlightNeeded = True And ItemstoHiglight IsNot Nothing Then
                        ' Added only when IsHighlightNeeded is True and ItemstoHiglight is not
                        ' Nothing. A data row adds its comment field only when a match was found,
                        ' so an unmatched row has one field fewer than a header that carries this
                        ' column.
                        strheader.Append(DblQuotes("Highlight Comments")).Append(",")
                    End If
                    ' Drops the comma left after the last name; with an empty Headers list nothing
                    ' was appended, and an empty line is written.
                    If strheader.ToString.EndsWith(",") Then
                        strheader.Remove(strheader.Length - 1, 1)
                    End If
                    CSVWriter.WriteLine(strheader.ToString)
                End If

                Dim RowCount As Int64
                ' Reads until the reader runs out or the eval cap stops the loop; rows the reader
                ' consumed before this call are not seen.
                While dataReader.Read  'Write here


                    ' Marks that at least one row was read, so EndReportProcessing will not write
                    ' the no-data line.
                    If DataAvailable = False Then
                        DataAvailable = True
                    End If

                    'add highlight comments....

                    For Each Header In Headers
                        ' Both flags are reset for every header, so after this loop
                        ' bootHighlightCommentRequired is True only if the loop exited on a
                        ' matching header. Or, unlike OrElse, runs all three checks for each
                        ' header, so every helper still sees the value when an earlier one has
                        ' already matched. Headers after the first match are not checked for this
                        ' row.
                        bootHighlightCommentRequired = False
                        DirIsHighlighted = False
                        If IsHighlightNeeded = True AndAlso _
                             (IsListContaningItem(dataReader.Item(Header).ToString, ItemstoHiglight, Header, booIsDirHighlighted) _
                              Or IsListContaningPermissioons(dataReader.Item(Header).ToString, PermissionstoHighlight, Header, DirHasExceptions) _
                            Or IsListContaningselectedAccounts(dataReader.Item(Header).ToString, AccounttoHighlight, Header, booIsAccountHighlighted)) Then

                            bootHighlightCommentRequired = True

                            'break from going through the loop
                            Exit For
                        End If
                    Next

                    For Each Header In Headers
                        ' Headers.Count is at least 1 whenever this loop body runs, so every
                        ' header is written.
                        If Headers.Count >= 1 Then 'replace values
                            Dim Col_value As String = String.Empty
                            ' A value containing a CR LF pair is flattened onto one line by
                            ' turning each pair into a space; a lone CR or LF is left as it is.
                            If dataReader.Item(Header).ToString.Contains(vbCrLf) Then
                                'Replace it if the values coptain it

                                Col_value = dataReader.Item(Header).ToString.Replace(vbCrLf, " ")

                                If Col_value.Contains("""") Then
                                    ' Doubles each embedded quote for CSV by splitting on the
                                    ' quote and rejoining the parts with two quotes: ab"c splits
                                    ' into ab and c and becomes ab""c. A value that is only one
                                    ' quote splits into two empty parts and becomes two quotes.
                                    Dim strvalue() = Col_value.Split(Chr(34))
                                    Dim IsFirstPart As Boolean = True
                                    Col_value = ""
                                    For Each TempstrValue In strvalue
                                        If Not IsFirstPart Then
                                            Col_value = Col_value & Chr(34) & Chr(34)
                                        End If
                                        Col_value = Col_value & TempstrValue
                                        IsFirstPart = False
                                    Next


                                End If

                                ' Only the first column written gets the marker: DirIsHighlighted
                                ' is False on leaving the detection loop and is set here once the
                                ' marker is used. In this multi-line branch the marker is
                                ' ***Highlighted, or, when booIsDirHighlighted is True, the whole
                                ' value is replaced by ***ERROR.
                                If bootHighlightCommentRequired = True AndAlso DirIsHighlighted = False Then
                                    If booIsDirHighlighted = False Then
                                        Col_value = "***Highlighted " & Col_value
                                    Else
                                        Col_value = "***ERROR "
                                    End If

                                    DirIsHighlighted = True
                                End If


                                strline.Append(DblQuotes(CStr(Col_value))).Append(",")
                            Else

                                Col_value = dataReader.Item(Header).ToString

                                If Col_value.Contains("""") Then
                                    Dim strvalue() = Col_value.Split(Chr(34))
                                    Dim IsFirstPart As Boolean = True
                                    Col_value = ""
                                    For Each TempstrValue In strvalue
                                        If Not IsFirstPart Then
                                            Col_value = Col_value & Chr(34) & Chr(34)
                                        End If
                                        Col_value = Col_value & TempstrValue
                                        IsFirstPart = False
                                    Next

                                End If

                                ' Single-line values get the same quote doubling, but their marker
                                ' is ***SELECTED. Which marker a highlighted row gets therefore
                                ' depends on whether its first column contains a CR LF pair.
                                If bootHighlightCommentRequired = True AndAlso DirIsHighlighted = False Then
                                    Col_value = "***SELECTED " & Col_value

                                    DirIsHighlighted = True
                                End If

                                strline.Append(DblQuotes(CStr(Col_value))).Append(",")
                            End If

                        End If
                    Next
                    ' GetHighlightcomments builds the extra field from the three flags; an empty
                    ' result adds no field, which leaves the row one field short of the header.
                    If bootHighlightCommentRequired = True Then
                        HighlightComment = GetHighlightcomments(booIsDirHighlighted, DirHasExceptions, booIsAccountHighlighted)
                        If Not String.IsNullOrEmpty(HighlightComment) Then
                            strline.Append(DblQuotes(HighlightComment)).Append(",")
                        End If
                    End If

                    'Remove the last trailing comma
                    If strline.ToString.EndsWith(",") Then
                        ' Every field was appended with a trailing comma, so removing the last one
                        ' leaves exactly one comma between fields.
                        strline.Remove(strline.Length - 1, 1)
                    End If

                    ' The line is written before the cap check, so the row that reaches
                    ' EVAL_RECORD_COUNT is still in the file.
                    .WriteLine(strline.ToString)

                    ' EvalCounter is compared after it is incremented. With a cap of 3 and a
                    ' counter starting at 0, rows 1 to 3 are written and then the loop stops. If
                    ' the counter is already at or past the cap when this method starts, one more
                    ' row is still written before the loop stops.
                    If IsEval = True Then
                        EvalCounter = EvalCounter + 1
                        If EvalCounter >= EVAL_RECORD_COUNT Then
                            EvalLimiter = True
                            Exit While
                        End If
                    End If
                    RowCount = RowCount + 1
                    strline.Length = 0

                End While

            End With
            ' Flush and Close run only on success; the Catch closes the writer itself.
            CSVWriter.Flush()
            CSVWriter.Close()

        Catch ex As Exception
            ' The error is logged from the VB Err object and not rethrown, so the caller sees no
            ' failure; Close still flushes the lines written before the error into the file.
            WriteToLog(Err.Number, Err.Description, strModuleName, "AppendDataReaderforSQL")
            If CSVWriter IsNot Nothing Then
                CSVWriter.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors AppendDatareaderforSQL step for step, reading from an OleDbDataReader, so a change
    ''' to the row format belongs in both methods.
    ''' </summary>
    Public Sub AppendDatareaderforMDB(ByVal dataReader As OleDb.OleDbDataReader, ByVal Headers As List(Of String), _
                                     Optional ByVal IsHighlightNeeded As Boolean = False, Optional ByVal ItemstoHighlightwithColor As Dictionary(Of String, String) = Nothing, _
                                                             Optional ByVal Columnkey As String = "", Optional ByVal ItemstoHiglight As List(Of String) = Nothing, Optional ByVal PermissionstoHighlight As List(Of String) = Nothing, Optional ByVal AccounttoHighlight As List(Of String) = Nothing, _
                                     Optional ByVal ItemstoHighlightWithBackColor As Dictionary(Of String, String) = Nothing)

        Dim strline As New System.Text.StringBuilder
        'Summary creation
        Dim HighlightComment As String
        Dim booIsDirHighlighted, DirHasExceptions, booIsAccountHighlighted As Boolean
        Dim bootHighlightCommentRequired = False
        Dim DirIsHighlighted = False
        booIsDirHighlighted = False
        DirHasExceptions = False
        booIsAccountHighlighted = False
        HighlightComment = String.Empty
        Dim IsFirstoccu, IsOccurence As Boolean
        IsFirstoccu = False
        IsOccurence = False

        Try

            ' Opened in append mode after StartReportProcessing has created the file; like every
            ' writer here, it is opened and closed within this call.
            Me.CSVWriter = New System.IO.StreamWriter(InputFileName, True)

            With CSVWriter
                If IsReportInitialized = False Then
                    IsReportInitialized = True
                    'Append Headers
                    Dim strheader As New System.Text.StringBuilder
                    For Each Item In Headers
                        strheader.Append(DblQuotes(Item)).Append(",")
                    Next
                    'column names
                    If IsHighlightNeeded = True And ItemstoHiglight IsNot Nothing Then
                        strheader.Append(DblQuotes("Highlight Comments")).Append(",")
                    End If
                    If strheader.ToString.EndsWith(",") Then
                        strheader.Remove(strheader.Length - 1, 1)
                    End If
                    CSVWriter.WriteLine(strheader.ToString)
                End If


                Dim RowCount As Int64
                ' OleDbDataReader.Item by name throws when a header is not a column of the query,
                ' which ends this call in the Catch with the rows so far kept.
                While dataReader.Read  'Write here

                    If DataAvailable = False Then
                        DataAvailable = True
                    End If

                    'add highlight comments....

                    For Each Header In Headers
                        bootHighlightCommentRequired = False
                        DirIsHighlighted = False
                        ' Detection stops at the first header that matches; because the flags are
                        ' reset on each pass, a later non-matching header cannot clear an earlier
                        ' hit.
                        If IsHighlightNeeded = True AndAlso _
                             (IsListContaningItem(dataReader.Item(Header).ToString, ItemstoHiglight, Header, booIsDirHighlighted) _
                              Or IsListContaningPermissioons(dataReader.Item(Header).ToString, PermissionstoHighlight, Header, DirHasExceptions) _
                            Or IsListContaningselectedAccounts(dataReader.Item(Header).ToString, AccounttoHighlight, Header, booIsAccountHighlighted)) Then

                            bootHighlightCommentRequired = True

                            'break from going through the loop
                            Exit For

                        End If
                    Next

                    For Each Header In Headers
                        If Headers.Count >= 1 Then 'replace values

                            Dim Col_value As String = String.Empty
                            If dataReader.Item(Header).ToString.Contains(vbCrLf) Then
                                'Replace it if the values coptain it

                                Col_value = dataReader.Item(Header).ToString.Replace(vbCrLf, " ")

                                If Col_value.Contains("""") Then
                                    Dim strvalue() = Col_value.Split(Chr(34))
                                    Dim IsFirstPart As Boolean = True
                                    Col_value = ""
                                    For Each TempstrValue In strvalue
                                        If Not IsFirstPart Then
                                            Col_value = Col_value & Chr(34) & Chr(34)
                                        End If
                                        Col_value = Col_value & TempstrValue
                                        IsFirstPart = False
                                    Next


                                End If

                                ' The marker choice mirrors the SQL variant: a multi-line first
                                ' cell gets ***Highlighted, or is replaced by ***ERROR when
                                ' booIsDirHighlighted is True, while a single-line first cell gets
                                ' ***SELECTED.
                                If bootHighlightCommentRequired = True AndAlso DirIsHighlighted = False Then
                                    If booIsDirHighlighted = False Then
                                        Col_value = "***Highlighted " & Col_value
                                    Else
                                        Col_value = "***ERROR "
                                    End If

                                    DirIsHighlighted = True
                                End If
                                strline.Append(DblQuotes(CStr(Col_value))).Append(",")
                            Else

                                Col_value = dataReader.Item(Header).ToString

                                If Col_value.Contains("""") Then
                                    Dim strvalue() = Col_value.Split(Chr(34))
                                    Dim IsFirstPart As Boolean = True
                                    Col_value = ""
                                    For Each TempstrValue In strvalue
                                        If Not IsFirstPart Then
                                            Col_value = Col_value & Chr(34) & Chr(34)
                                        End If
                                        Col_value = Col_value & TempstrValue
                                        IsFirstPart = False
                                    Next


                                End If

                                If bootHighlightCommentRequired = True AndAlso DirIsHighlighted = False Then
                                    Col_value = "***SELECTED " & Col_value

                                    DirIsHighlighted = True
                                End If

                                strline.Append(DblQuotes(CStr(Col_value))).Append(",")
                            End If
                        End If
                    Next

                    If bootHighlightCommentRequired = True Then
                        HighlightComment = GetHighlightcomments(booIsDirHighlighted, DirHasExceptions, booIsAccountHighlighted)

                        If Not String.IsNullOrEmpty(HighlightComment) Then
                            strline.Append(DblQuotes(HighlightComment)).Append(",")
                        End If
                    End If

                    'Remove the last trailing comma
                    If strline.ToString.EndsWith(",") Then
                        strline.Remove(strline.Length - 1, 1)
                    End If

                    .WriteLine(strline.ToString)
                    ' Same cap rule as the SQL variant. EvalLimiter is set here but never read by
                    ' this method, so a later reader call still writes at least one row.
                    If IsEval = True Then
                        EvalCounter = EvalCounter + 1
                        If EvalCounter >= EVAL_RECORD_COUNT Then
                            EvalLimiter = True
                            Exit While
                        End If
                    End If
                    RowCount = RowCount + 1
                    strline.Length = 0

                End While

            End With
            CSVWriter.Flush()
            CSVWriter.Close()
        Catch ex As Exception
            ' Logged under the name AppendDataReaderforMDB; the Catch then closes the writer so
            ' the file is released.
            WriteToLog(Err.Number, Err.Description, strModuleName, "AppendDataReaderforMDB")
            If CSVWriter IsNot Nothing Then CSVWriter.Close()
        End Try
    End Sub

    ''' <summary>
    ''' ACL-comparison variant of AppendDatareaderforSQL. Columns from ColumnName onward are left
    ''' out, blank lines split rows into groups keyed on the ColumnName value, and Folder Path or
    ''' Sub-Folders values are blanked when the folder repeats the previous row's. With
    ''' IsCompareACLs, rows matched through IsListContaningValue get a *** prefix on their first
    ''' cell. The reader must expose a Folder Path column, which is read after every row.
    ''' </summary>
    Public Sub AppendDatareaderforCompareACLUsingSQL(ByVal dataReader As SqlClient.SqlDataReader, ByVal Headers As List(Of String), _
                                Optional ByVal IsHighlightNeeded As Boolean = False, Optional ByVal ItemstoHighlightwithColor As Dictionary(Of String, String) = Nothing, _
                                 Optional ByVal Columnkey As String = "", Optional ByVal ItemstoHiglight As List(Of String) = Nothing, Optional ByVal PermissionstoHighlight As List(Of String) = Nothing, Optional ByVal AccounttoHighlight As List(Of String) = Nothing, _
                                Optional ByVal IsCompareACLs As Boolean = False, Optional ByVal ItemstoHighlightwithBackColor As Dictionary(Of String, String) = Nothing, Optional ByVal ColumnName As String = "")

        Dim strline As New System.Text.StringBuilder
        ' Holds the previous row's Folder Path for the repeat check; it is empty before the first
        ' row.
        Dim strOldfolderpath As String = ""

        'Summary creation
        Dim HighlightComment As String
        Dim booIsDirHighlighted, DirHasExceptions, booIsAccountHighlighted As Boolean
        Dim bootHighlightCommentRequired = False
        Dim DirIsHighlighted = False
        booIsDirHighlighted = False
        DirHasExceptions = False
        booIsAccountHighlighted = False
        HighlightComment = String.Empty
        Dim CompareInherteed, IsFirstoccu, IsInherited As Boolean
        CompareInherteed = False
        IsFirstoccu = False
        ' Filled from the keys of ItemstoHighlightwithColor only when IsCompareACLs and
        ' IsHighlightNeeded are both True; otherwise it stays empty and no row gets the ***
        ' prefix.
        Dim ItemstoHighlight As New List(Of String)
        IsInherited = False
        ' Holds the value whose next appearance in the ColumnName column triggers a blank line; it
        ' starts at No.
        Dim AwaitedValue As String = "No"
        Dim booSamefolderpath As Boolean = False


        Try
            Me.CSVWriter = New System.IO.StreamWriter(InputFileName, True)
            With CSVWriter
                If IsReportInitialized = False Then
                    IsReportInitialized = True
                    'Append Headers
                    Dim strheader As New System.Text.StringBuilder
                    For Each Item In Headers
                        ' Header names stop at ColumnName, so that column and every header after
                        ' it are left out. With Headers A, B, Inherited, C and ColumnName
                        ' Inherited, the header row is "A","B". The default blank ColumnName
                        ' matches no non-empty header, so all headers are written.
                        If String.Equals(Item, ColumnName, StringComparison.InvariantCultureIgnoreCase) Then
                            Exit For
                        Else
                            strheader.Append(DblQuotes(Item)).Append(",")
                        End If
                    Next
                    'column names
                    If IsHighlightNeeded = True And ItemstoHiglight IsNot Nothing Then
                        strheader.Append(DblQuotes("Highlight Comments")).Append(",")
                    End If
                    If strheader.ToString.EndsWith(",") Then
                        strheader.Remove(strheader.Length - 1, 1)
                    End If
                    CSVWriter.WriteLine(strheader.ToString)
                End If

                If IsCompareACLs = True Then
                    If IsHighlightNeeded = True Then
                        If IsNothing(ItemstoHighlightwithColor) = False Then
                            For Each Item In ItemstoHighlightwithColor.Keys
                                ItemstoHighlight.Add(Item)
                            Next
                        End If
                    End If
                End If

                Dim RowCount As Int64
                While dataReader.Read  'Write here

                    If DataAvailable = False Then
                        DataAvailable = True
                    End If

                    'add highlight comments....

                    booSamefolderpath = False
                    ' Runs before any field of this row is built, so the grouping blank line lands
                    ' in the file ahead of the row, even though the ColumnName column itself is
                    ' not written.
                    For Each Header In Headers
                        If String.Equals(Header, ColumnName, StringComparison.InvariantCultureIgnoreCase) = True Then
                            ' A blank line is written before each row whose ColumnName value
                            ' equals AwaitedValue, and the expected value then flips between "No" and
                            ' "Yes". For values No, No, Yes, Yes, No, blank lines go before rows
                            ' 1, 3 and 5, separating the groups.
                            If String.Equals(dataReader.Item(Header).ToString, AwaitedValue, StringComparison.InvariantCultureIgnoreCase) = True Then
                                CSVWriter.WriteLine()
                                If AwaitedValue = "No" Then
                                    AwaitedValue = "Yes"
                                ElseIf AwaitedValue = "Yes" Then
                                    AwaitedValue = "No"
                                End If
                            End If
                        End If
                    Next
                    ' CompareInherteed is recomputed for each row, and IsFirstoccu is reset, so
                    ' the *** prefix lands on this row's first written cell.
                    If IsCompareACLs = True Then
                        CompareInherteed = False
                        IsFirstoccu = False
                        For Each Header In Headers
                            For Each item In ItemstoHighlight
                                ' Every header is tested against every item, so H headers and K
                                ' items make H times K calls; the loops do not stop after a match.
                                ' IsInherited is passed in and is not reset between rows.
                                If IsListContaningValue(dataReader.Item(Header).ToString, item, Header, Columnkey, IsInherited) Then
                                    CompareInherteed = True
                                End If
                            Next

                        Next
                    End If

                    For Each Header In Headers
                        bootHighlightCommentRequired = False
                        DirIsHighlighted = False
                        If IsHighlightNeeded = True AndAlso _
                             (IsListContaningItem(dataReader.Item(Header).ToString, ItemstoHiglight, Header, booIsDirHighlighted) _
                              Or IsListContaningPermissioons(dataReader.Item(Header).ToString, PermissionstoHighlight, Header, DirHasExceptions) _
                            Or IsListContaningselectedAccounts(dataReader.Item(Header).ToString, AccounttoHighlight, Header, booIsAccountHighlighted)) Then

                            bootHighlightCommentRequired = True

                            'break from going through the loop
                            Exit For
                        End If
                    Next

                    For Each Header In Headers
                        ' GoTo leaves the loop at ColumnName, so that column and every one after
                        ' it are dropped from the row, matching the header row. The jump lands at
                        ' SkipHeader, where the comment field is still added.
                        If String.Equals(Header, ColumnName, StringComparison.InvariantCultureIgnoreCase) = True Then
                            GoTo SkipHeader
                        End If
                        If Headers.Count >= 1 Then 'replace values
                            Dim Col_value As String = String.Empty
                            If dataReader.Item(Header).ToString.Contains(vbCrLf) Then
                                'Replace it if the values coptain it

                                Col_value = dataReader.Item(Header).ToString.Replace(vbCrLf, " ")

                                If Col_value.Contains("""") Then
                                    Dim strvalue() = Col_value.Split(Chr(34))
                                    Dim IsFirstPart As Boolean = True
                                    Col_value = ""
                                    For Each TempstrValue In strvalue
                                        If Not IsFirstPart Then
                                            Col_value = Col_value & Chr(34) & Chr(34)
                                        End If
                                        Col_value = Col_value & TempstrValue
                                        IsFirstPart = False
                                    Next


                                End If

                                If bootHighlightCommentRequired = True AndAlso DirIsHighlighted = False Then
                                    If booIsDirHighlighted = False Then
                                        Col_value = "***Highlighted " & Col_value
                                    Else
                                        Col_value = "***ERROR "
                                    End If

                                    DirIsHighlighted = True
                                End If

                                ' The *** prefix goes in front of any highlight marker already
                                ' applied: a matched and highlighted multi-line first cell x
                                ' becomes *** ***Highlighted x.
                                If CompareInherteed = True Then
                                    If IsFirstoccu = False Then
                                        Col_value = "*** " & Col_value
                                        IsFirstoccu = True
                                    End If

                                End If

                                strline.Append(DblQuotes(CStr(Col_value))).Append(",")
                            Else

                                Col_value = dataReader.Item(Header).ToString

                                If Col_value.Contains("""") Then
                                    Dim strvalue() = Col_value.Split(Chr(34))
                                    Dim IsFirstPart As Boolean = True
                                    Col_value = ""
                                    For Each TempstrValue In strvalue
                                        If Not IsFirstPart Then
                                            Col_value = Col_value & Chr(34) & Chr(34)
                                        End If
                                        Col_value = Col_value & TempstrValue
                                        IsFirstPart = False
                                    Next


                                End If

                                ' Folder blanking runs only for single-line values. When this
                                ' Folder Path or Sub-Folders value equals the previous row's
                                ' Folder Path, it is emptied and booSamefolderpath is set, which
                                ' also empties any later folder column in the same row. With a
                                ' previous folder C:\a, a current Folder Path C:\a and Sub-Folders
                                ' x give two empty fields.
                                If String.Equals(Header, "Folder Path", StringComparison.InvariantCultureIgnoreCase) Or String.Equals(Header, "Sub-Folders", StringComparison.InvariantCultureIgnoreCase) Then
                                    If String.Equals(strOldfolderpath, Col_value) Then
                                        Col_value = ""
                                        booSamefolderpath = True
                                    ElseIf booSamefolderpath = True Then
                                        Col_value = ""
                                    End If

                                End If
                                ' Blanking happens before the marker, so a repeated folder in the
                                ' first cell is written as the marker alone, ***SELECTED followed
                                ' by a space.
                                If bootHighlightCommentRequired = True AndAlso DirIsHighlighted = False Then

                                    Col_value = "***SELECTED " & Col_value

                                    DirIsHighlighted = True

                                End If


                                If CompareInherteed = True Then
                                    If IsFirstoccu = False Then
                                        Col_value = "*** " & Col_value
                                        IsFirstoccu = True
                                    End If

                                End If
                                strline.Append(DblQuotes(CStr(Col_value))).Append(",")
                            End If

                        End If
                    Next
' Reached both after the last header and by the GoTo at ColumnName, so every row gets the same
' ending steps.
SkipHeader:
                    If bootHighlightCommentRequired = True Then
                        HighlightComment = GetHighlightcomments(booIsDirHighlighted, DirHasExceptions, booIsAccountHighlighted)
                        If Not String.IsNullOrEmpty(HighlightComment) Then
                            strline.Append(DblQuotes(HighlightComment)).Append(",")
                        End If
                    End If

                    'Remove the last trailing comma
                    If strline.ToString.EndsWith(",") Then
                        strline.Remove(strline.Length - 1, 1)
                    End If

                    .WriteLine(strline.ToString)

                    If IsEval = True Then
                        EvalCounter = EvalCounter + 1
                        If EvalCounter >= EVAL_RECORD_COUNT Then
                            EvalLimiter = True
                            Exit While
                        End If
                    End If
                    RowCount = RowCount + 1
                    strline.Length = 0
                    ' Recorded after the line is written, for the next row's comparison. The
                    ' reader must have a Folder Path column even when it is not in Headers, or
                    ' Item throws and the call ends in the Catch.
                    strOldfolderpath = dataReader.Item("Folder Path").ToString
                End While

            End With
            CSVWriter.Flush()
            CSVWriter.Close()
        Catch ex As Exception
            ' Logged under the same method label as AppendDatareaderforSQL, so the log does not
            ' tell the two apart.
            WriteToLog(Err.Number, Err.Description, strModuleName, "AppendDataReaderforSQL")
            If CSVWriter IsNot Nothing Then CSVWriter.Close()
        End Try
    End Sub

    ''' <summary>
    ''' OleDbDataReader counterpart of AppendDatareaderforCompareACLUsingSQL, with the same cut at
    ''' ColumnName, blank-line grouping, folder blanking and prefixes.
    ''' </summary>
    Public Sub AppendDatareaderforCompareACLUsingMDB(ByVal dataReader As OleDb.OleDbDataReader, ByVal Headers As List(Of String), _
                                 Optional ByVal IsHighlightNeeded As Boolean = False, Optional ByVal ItemstoHighlightwithColor As Dictionary(Of String, String) = Nothing, _
                                  Optional ByVal Columnkey As String = "", Optional ByVal ItemstoHiglight As List(Of String) = Nothing, Optional ByVal PermissionstoHighlight As List(Of String) = Nothing, Optional ByVal AccounttoHighlight As List(Of String) = Nothing, _
                                 Optional ByVal IsCompareACLs As Boolean = False, Optional ByVal ItemstoHighlightwithBackColor As Dictionary(Of String, String) = Nothing, Optional ByVal ColumnName As String = "")

        Dim strline As New System.Text.StringBuilder
        Dim strOldfolderpath As String = ""

        'Summary creation
        Dim HighlightComment As String
        Dim booIsDirHighlighted, DirHasExceptions, booIsAccountHighlighted As Boolean
        Dim bootHighlightCommentRequired = False
        Dim DirIsHighlighted = False
        booIsDirHighlighted = False
        DirHasExceptions = False
        booIsAccountHighlighted = False
        HighlightComment = String.Empty
        Dim CompareInherteed, IsFirstoccu, IsInherited As Boolean
        CompareInherteed = False
        IsFirstoccu = False
        Dim ItemstoHighlight As New List(Of String)
        IsInherited = False
        Dim AwaitedValue As String = "No"
        Dim booSamefolderpath As Boolean = False


        Try
            ' Append mode, so this adds to whatever StartReportProcessing and earlier appends
            ' wrote.
            Me.CSVWriter = New System.IO.StreamWriter(InputFileName, True)
            With CSVWriter
                If IsReportInitialized = False Then
                    IsReportInitialized = True
                    'Append Headers
                    Dim strheader As New System.Text.StringBuilder
                    For Each Item In Headers
                        ' Exit For here, like the GoTo in the row loop below, cuts both the header
                        ' and every row at ColumnName, so their field counts stay aligned.
                        If String.Equals(Item, ColumnName, StringComparison.InvariantCultureIgnoreCase) Then
                            Exit For
                        Else
                            strheader.Append(DblQuotes(Item)).Append(",")
                        End If
                    Next
                    'column names
                    If IsHighlightNeeded = True And ItemstoHiglight IsNot Nothing Then
                        strheader.Append(DblQuotes("Highlight Comments")).Append(",")
                    End If
                    If strheader.ToString.EndsWith(",") Then
                        strheader.Remove(strheader.Length - 1, 1)
                    End If
                    CSVWriter.WriteLine(strheader.ToString)
                End If

                ' ItemstoHighlight is built only in comparison mode with highlighting on; a
                ' Nothing dictionary leaves it empty.
                If IsCompareACLs = True Then
                    If IsHighlightNeeded = True Then
                        If IsNothing(ItemstoHighlightwithColor) = False Then
                            For Each Item In ItemstoHighlightwithColor.Keys
                                ItemstoHighlight.Add(Item)
                            Next
                        End If
                    End If
                End If

                Dim RowCount As Int64
                While dataReader.Read  'Write here

                    If DataAvailable = False Then
                        DataAvailable = True
                    End If

                    'add highlight comments....
                    booSamefolderpath = False
                    For Each Header In Headers
                        If String.Equals(Header, ColumnName, StringComparison.InvariantCultureIgnoreCase) = True Then
                            ' Writes a blank line before each row whose ColumnName value equals
                            ' AwaitedValue, then flips AwaitedValue between "No" and "Yes". For No, No,
                            ' Yes, the blank lines go before rows 1 and 3.
                            If String.Equals(dataReader.Item(Header).ToString, AwaitedValue, StringComparison.InvariantCultureIgnoreCase) = True Then
                                CSVWriter.WriteLine()
                                If AwaitedValue = "No" Then
                                    AwaitedValue = "Yes"
                                ElseIf AwaitedValue = "Yes" Then
                                    AwaitedValue = "No"
                                End If
                            End If
                        End If
                    Next
                    ' Recomputed for each row: a match on any header against any item marks the
                    ' whole row.
                    If IsCompareACLs = True Then
                        CompareInherteed = False
                        IsFirstoccu = False
                        For Each Header In Headers
                            For Each item In ItemstoHighlight
                                If IsListContaningValue(dataReader.Item(Header).ToString, item, Header, Columnkey, IsInherited) Then
                                    CompareInherteed = True
                                End If
                            Next

                        Next
                    End If

                    For Each Header In Headers
                        bootHighlightCommentRequired = False
                        DirIsHighlighted = False
                        If IsHighlightNeeded = True AndAlso _
                             (IsListContaningItem(dataReader.Item(Header).ToString, ItemstoHiglight, Header, booIsDirHighlighted) _
                              Or IsListContaningPermissioons(dataReader.Item(Header).ToString, PermissionstoHighlight, Header, DirHasExceptions) _
                            Or IsListContaningselectedAccounts(dataReader.Item(Header).ToString, AccounttoHighlight, Header, booIsAccountHighlighted)) Then

                            bootHighlightCommentRequired = True

                            'break from going through the loop
                            Exit For
                        End If
                    Next

                    For Each Header In Headers
                        ' Same cut as the header row: at ColumnName the GoTo skips the rest of
                        ' this row's columns.
                        If String.Equals(Header, ColumnName, StringComparison.InvariantCultureIgnoreCase) = True Then
                            GoTo SkipHeader
                        End If
                        If Headers.Count >= 1 Then 'replace values
                            Dim Col_value As String = String.Empty
                            If dataReader.Item(Header).ToString.Contains(vbCrLf) Then
                                'Replace it if the values coptain it

                                Col_value = dataReader.Item(Header).ToString.Replace(vbCrLf, " ")

                                If Col_value.Contains("""") Then
                                    Dim strvalue() = Col_value.Split(Chr(34))
                                    Dim IsFirstPart As Boolean = True
                                    Col_value = ""
                                    For Each TempstrValue In strvalue
                                        If Not IsFirstPart Then
                                            Col_value = Col_value & Chr(34) & Chr(34)
                                        End If
                                        Col_value = Col_value & TempstrValue
                                        IsFirstPart = False
                                    Next


                                End If

                                If bootHighlightCommentRequired = True AndAlso DirIsHighlighted = False Then
                                    If booIsDirHighlighted = False Then
                                        Col_value = "***Highlighted " & Col_value
                                    Else
                                        Col_value = "***ERROR "
                                    End If

                                    DirIsHighlighted = True
                                End If

                                ' The prefixes are applied in order, highlight marker first and
                                ' then *** in front of it, once per row and only on the first
                                ' written cell.
                                If CompareInherteed = True Then
                                    If IsFirstoccu = False Then

                                        Col_value = "*** " & Col_value
                                        IsFirstoccu = True

                                    End If

                                End If


                                strline.Append(DblQuotes(CStr(Col_value))).Append(",")
                            Else

                                Col_value = dataReader.Item(Header).ToString

                                If Col_value.Contains("""") Then
                                    Dim strvalue() = Col_value.Split(Chr(34))
                                    Dim IsFirstPart As Boolean = True
                                    Col_value = ""
                                    For Each TempstrValue In strvalue
                                        If Not IsFirstPart Then
                                            Col_value = Col_value & Chr(34) & Chr(34)
                                        End If
                                        Col_value = Col_value & TempstrValue
                                        IsFirstPart = False
                                    Next


                                End If
                                ' Each value is compared only with the previous row's Folder Path.
                                ' The first matching folder column sets booSamefolderpath, which
                                ' blanks later folder columns in the same row even when they
                                ' differ.
                                If String.Equals(Header, "Folder Path", StringComparison.InvariantCultureIgnoreCase) Or String.Equals(Header, "Sub-Folders", StringComparison.InvariantCultureIgnoreCase) Then

                                    If String.Equals(strOldfolderpath, Col_value) Then
                                        Col_value = ""
                                        booSamefolderpath = True
                                    ElseIf booSamefolderpath = True Then
                                        Col_value = ""
                                    End If

                                End If
                                If bootHighlightCommentRequired = True AndAlso DirIsHighlighted = False Then
                                    Col_value = "***SELECTED " & Col_value

                                    DirIsHighlighted = True

                                End If

                                If CompareInherteed = True Then
                                    If IsFirstoccu = False Then
                                        Col_value = "*** " & Col_value
                                        IsFirstoccu = True
                                    End If

                                End If
                                strline.Append(DblQuotes(CStr(Col_value))).Append(",")
                            End If
                        End If
                    Next
' Both the normal end of the loop and the GoTo arrive here to add the optional comment field and
' write the line.
SkipHeader:
                    If bootHighlightCommentRequired = True Then
                        HighlightComment = GetHighlightcomments(booIsDirHighlighted, DirHasExceptions, booIsAccountHighlighted)

                        If Not String.IsNullOrEmpty(HighlightComment) Then
                            strline.Append(DblQuotes(HighlightComment)).Append(",")
                        End If
                    End If


                    'Remove the last trailing comma
                    If strline.ToString.EndsWith(",") Then
                        strline.Remove(strline.Length - 1, 1)
                    End If

                    .WriteLine(strline.ToString)

                    If IsEval = True Then
                        EvalCounter = EvalCounter + 1
                        If EvalCounter >= EVAL_RECORD_COUNT Then
                            EvalLimiter = True
                            Exit While
                        End If
                    End If
                    RowCount = RowCount + 1
                    strline.Length = 0
                    ' Read after the cap check, so the stored value always belongs to the row just
                    ' written; the column must exist in the reader.
                    strOldfolderpath = dataReader.Item("Folder Path").ToString
                End While

            End With
            CSVWriter.Flush()
            CSVWriter.Close()
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, strModuleName, "AppendDataReaderforMDB")
            If CSVWriter IsNot Nothing Then CSVWriter.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Appends the closing part of the report: a No data is available line when no append method
    ''' read a row, then a blank line and the legends text when legends is not empty. Call it once,
    ''' after the last append, because the DataAvailable flag it reads covers the whole instance.
    ''' </summary>
    Public Sub EndReportProcessing(Optional ByVal legends As String = "")
        Dim strLegends As String = ""
        Try
            Me.CSVWriter = New System.IO.StreamWriter(InputFileName, True)
            With CSVWriter
                If DataAvailable = False Then
                    .WriteLine("No data is available")
                End If

                ' An empty legends, the default, writes nothing. Otherwise the text goes in
                ' unquoted through one WriteLine, so any line breaks inside it become separate
                ' lines of the file.
                If Not String.Equals(String.Empty, legends, StringComparison.InvariantCultureIgnoreCase) Then
                    .WriteLine("")
                    strLegends = legends
                    .WriteLine(strLegends)
                End If
            End With
            CSVWriter.Flush()
            CSVWriter.Close()
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, strModuleName, "EndReportProcessing")
        End Try
    End Sub

    ''' <summary>
    ''' Must run first: it opens the file with append set to False, which discards any earlier
    ''' content, and then writes the preamble the append methods add to. ReportHeaders must be
    ''' filled before this call, and the inner quotes of its keys and values are not doubled.
    ''' </summary>
    Public Sub StartReportProcessing()
        Dim strkey, strVal As String
        Try
            'headers 
            Me.CSVWriter = New System.IO.StreamWriter(InputFileName, False)

            ' The first line holds product and version, then the current time as DateTime.ToString
            ' gives it in the current culture. A blank line separates that line from the header
            ' pairs, and another blank line follows them.
            With CSVWriter
                'Append Product Name and Version

                .WriteLine(DblQuotes(Productname + " v" + ProductVersion) + "," + DblQuotes(DateTime.Now))

                ' Add Report Headers
                .WriteLine()
                ' Each pair becomes one line of two fields; TryGetValue always finds the key,
                ' because the key comes from Keys.
                For Each strkey In ReportHeaders.Keys
                    strVal = String.Empty
                    ReportHeaders.TryGetValue(strkey, strVal)
                    .WriteLine(DblQuotes(strkey) + "," + DblQuotes(strVal))
                Next
                .WriteLine()
            End With
            ' Close flushes the buffered lines and releases the file for the append calls that
            ' follow.
            CSVWriter.Close()

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, strModuleName, "StartReportProcessing")

        End Try
    End Sub

    ''' <summary>
    ''' Writes every row of a DataGridView, using the column header texts as the header row. No
    ''' highlighting is applied, and inner double quotes are doubled.
    ''' </summary>
    Public Sub AppendDataFromGridView(ByRef grd As DataGridView)
        'start
        Dim strline As New System.Text.StringBuilder
        Dim rownum As Int64
        Try
            'Headers
            Me.CSVWriter = New System.IO.StreamWriter(InputFileName, True)

            With CSVWriter
                ' Header texts come from every column in the Columns collection, hidden columns
                ' included, in collection order; inner quotes are not doubled.
                If IsReportInitialized = False Then
                    IsReportInitialized = True
                    'Append Headers
                    Dim strheader As New System.Text.StringBuilder
                    For Each Item As DataGridViewColumn In grd.Columns
                        strheader.Append(DblQuotes(Item.HeaderText)).Append(",")
                    Next
                    'column names
                    If strheader.ToString.EndsWith(",") Then
                        strheader.Remove(strheader.Length - 1, 1)
                    End If
                    CSVWriter.WriteLine(strheader.ToString)
                End If


                ' When EvalLimiter is already True from an earlier call, every row is visited but
                ' skipped, so such a call writes at most the header row.
                For Each row As DataGridViewRow In grd.Rows
                    If EvalLimiter = True Then
                        Continue For
                    End If
                    ' Skips the placeholder row a grid shows for new entries, which holds no data.
                    If row.IsNewRow Then
                        Continue For
                    End If

                    If DataAvailable = False Then
                        DataAvailable = True
                    End If
                    'Write here
                    For i = 0 To grd.Columns.Count - 1 Step +1
                        ' Every column is written by index, hidden columns included, so each row
                        ' has as many fields as the header.
                        If grd.Columns.Count >= 1 Then

                            ' A cell whose Value is Nothing is written as an empty field. Only
                            ' the CRLF pair is replaced.
                            If Convert.ToString(row.Cells(i).Value).Contains(vbCrLf) Then

                                Dim Col_value As String = String.Empty
                                ' Replace doubles quotes here, with the same result as the
                                ' split-and-join in the reader methods: a"b becomes a""b.
                                Col_value = Convert.ToString(row.Cells(i).Value).Replace(vbCrLf, " ").Replace("""", """""")

                                strline.Append(DblQuotes(Col_value)).Append(",")
                            Else
                                strline.Append(DblQuotes(Convert.ToString(row.Cells(i).Value).Replace("""", """"""))).Append(",")
                            End If
                        End If
                    Next

                    'Remove the last trailing comma
                    If strline.ToString.EndsWith(",") Then
                        strline.Remove(strline.Length - 1, 1)
                    End If

                    .WriteLine(strline.ToString)

                    ' Exit For ends the grid loop once the cap is reached; the row that reached it
                    ' was already written.
                    If IsEval = True Then
                        EvalCounter = EvalCounter + 1
                        If EvalCounter >= EVAL_RECORD_COUNT Then
                            EvalLimiter = True
                            Exit For
                        End If
                    End If
                    rownum = rownum + 1
                    strline.Length = 0
                Next
            End With
            CSVWriter.Flush()
            CSVWriter.Close()
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, strModuleName, "AppendDataFromGridView")
            If CSVWriter IsNot Nothing Then CSVWriter.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Writes every row of a DataTable, using the column names as the header row. No highlighting
    ''' is applied, and inner double quotes are doubled.
    ''' </summary>
    Public Sub AppendDataFromDatatable(ByRef grd As DataTable)
        'start
        Dim strline As New System.Text.StringBuilder
        Dim rownum As Int64
        Try
            'Headers
            Me.CSVWriter = New System.IO.StreamWriter(InputFileName, True)

            With CSVWriter
                ' Header names are the DataColumn names, written only if no earlier append has
                ' written a header row.
                If IsReportInitialized = False Then
                    IsReportInitialized = True
                    'Append Headers
                    Dim strheader As New System.Text.StringBuilder
                    For Each Item As DataColumn In grd.Columns
                        strheader.Append(DblQuotes(Item.ColumnName)).Append(",")
                    Next
                    'column names
                    If strheader.ToString.EndsWith(",") Then
                        strheader.Remove(strheader.Length - 1, 1)
                    End If
                    CSVWriter.WriteLine(strheader.ToString)
                End If


                ' Row values are read by index; a row in Deleted state throws when read, which
                ' ends the call in the Catch.
                For Each row As DataRow In grd.Rows
                    If EvalLimiter = True Then
                        Continue For
                    End If

                    If DataAvailable = False Then
                        DataAvailable = True
                    End If
                    'Write here
                    For i = 0 To grd.Columns.Count - 1 Step +1
                        If grd.Columns.Count >= 1 Then

                            ' row(i).ToString gives an empty string for DBNull, so null values are
                            ' written as empty quoted fields.
                            If row(i).ToString.Contains(vbCrLf) Then

                                Dim Col_value As String = String.Empty
                                Col_value = row(i).ToString.Replace(vbCrLf, " ").Replace("""", """""")

                                strline.Append(DblQuotes(Col_value)).Append(",")
                            Else
                                strline.Append(DblQuotes(CStr(row(i).ToString.Replace("""", """""")))).Append(",")
                            End If
                        End If
                    Next

                    'Remove the last trailing comma
                    If strline.ToString.EndsWith(",") Then
                        strline.Remove(strline.Length - 1, 1)
                    End If

                    .WriteLine(strline.ToString)

                    ' Same cap rule as the grid method: the row that reaches the cap is written,
                    ' the loop exits, and later calls skip every row through EvalLimiter.
                    If IsEval = True Then
                        EvalCounter = EvalCounter + 1
                        If EvalCounter >= EVAL_RECORD_COUNT Then
                            EvalLimiter = True
                            Exit For
                        End If
                    End If
                    rownum = rownum + 1
                    strline.Length = 0
                Next
            End With
            CSVWriter.Flush()
            CSVWriter.Close()
        Catch ex As Exception
            ' Logged under the label AppendDataFromGridView, the same label the grid method uses.
            WriteToLog(Err.Number, Err.Description, strModuleName, "AppendDataFromGridView")
            If CSVWriter IsNot Nothing Then CSVWriter.Close()
        End Try
    End Sub

#End Region
End Class
