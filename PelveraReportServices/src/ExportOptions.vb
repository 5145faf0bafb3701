' Runs a dialog where the user picks an export format, destination folder and file name, checks
' the input, and records the choices in an ExportSettingsInfo object. The constructor stores that
' object, and the Load handler fills the format list and then calls LoadExportDetails to prefill
' the controls from it. cmdOk_Click validates the path, the file name and, for MDB, the table
' name. It can add a timestamped subfolder and asks before replacing an existing file or dropping
' an existing Access table. On success it writes the values back into the settings object and
' closes with DialogResult OK; a failure inside that handler closes it with Cancel.
Imports System.IO
Imports System.Security.AccessControl
Imports System.Security.Principal

Public Class ExportOptions
#Region "Variable Declarations"
    ''' <summary>
    ''' Passed as the source argument to every WriteToLog call so that log entries from this dialog
    ''' can be told apart.
    ''' </summary>
    Dim SOURCEFILE As String = "Pelvera.ReportServices - frmExportOptions"
    Dim tempstr As String = ""
    Dim ii As String = ""
    Dim defaultTempFolderPath As String = ""
    Dim currDefaultTable As String = ""
    Dim defaultfname As String = ""
    ''' <summary>
    ''' Shared settings object, read when the form loads and written by cmdOk_Click once every check
    ''' has passed.
    ''' </summary>
    Public Property _exporSettingsInfo As ExportSettingsInfo
#End Region

    Public Sub New(ByVal exportSettings As ExportSettingsInfo)
        InitializeComponent()
        _exporSettingsInfo = exportSettings
    End Sub

#Region "Load Event"
    Private Sub frmExportOptions_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The format list must be filled before LoadExportDetails runs, because that method looks
        ' up the saved format in Items and falls back to Items(0).
        Try
            ''Export Augmentation
            ''modifying drop downs(file format)

            Me.cmbFileType.Items.Clear()

            Me.cmbFileType.Items.Add("HTML")
            Me.cmbFileType.Items.Add("CSV")
            Me.cmbFileType.Items.Add("XLSX")
            ' SQL is offered only when the settings ask for it, so a saved SQL format with this
            ' flag off falls back to the first entry, HTML.
            If Me._exporSettingsInfo.IncludeSQLFormat Then
                Me.cmbFileType.Items.Add("SQL")
            End If
            LoadExportDetails("", "")
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number.ToString, ex.Message, SOURCEFILE, "Load")
        End Try
    End Sub
#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Each failed check shows a message, moves focus to the offending box and exits with the
    ''' dialog still open, so the user can correct the value and press OK again.
    ''' </summary>
    Public Sub cmdOk_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdOk.Click

        Dim index As Integer
        Dim lFileName As String = ""
        Dim lFileType As String = ""
        Dim lExportPath As String = ""
        Dim lTableName As String = ""
        Dim invalidchar As String = ""
        Dim invalidchar1 As String = ""
        Dim invalidchar2 As String = ""
        Dim exportfilename As String = ""

        Try

            lFileName = Trim(txtFileName.Text)
            lFileType = cmbFileType.Text
            lExportPath = Trim(txtPath.Text)
            lTableName = Trim(txtTableName.Text)

            'Remove extra backslash (\) in the export path
            If lExportPath.EndsWith("\") Then
                ' Only one trailing backslash is removed, e.g. "C:\Out\" becomes "C:\Out", so that
                ' later joins with "\" do not produce a double separator.
                lExportPath = Mid(lExportPath, 1, Len(lExportPath) - 1)
            End If

            If lExportPath = "" Then
                MessageBox.Show("Specify a valid export path.", mGlob.ProductShortName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                txtPath.Focus()
                Exit Sub
            ElseIf Not Directory.Exists(lExportPath) Then
                MessageBox.Show("The given export path does not exist. Select or enter a valid export path.", mGlob.ProductShortName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                txtPath.Focus()
                Exit Sub
            End If

            If lFileName = "" Then
                MessageBox.Show("Specify a valid file name.", mGlob.ProductShortName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                txtFileName.Focus()
                Exit Sub
            ElseIf Len(lFileName) > 100 Then
                MessageBox.Show("The file name you specified is invalid or too long.", mGlob.ProductShortName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                txtFileName.Focus()
                Exit Sub
            Else
                If lFileType <> "MDB" Then
                    invalidchar = "/\|<>*?:" + Chr(34)
                    Dim len2 As Integer = Len(invalidchar)
                    ' Mid is 1-based, so the loop tests each forbidden character in turn; the tab
                    ' test does not depend on index and is simply repeated on every pass.
                    For index = 1 To len2

                        If InStr(lFileName, Mid(invalidchar, index, 1)) <> 0 OrElse InStr(lFileName, Chr(9)) > 0 Then
                            MessageBox.Show("File Name cannot contain the following characters: " & Chr(13) + Chr(10) & invalidchar, mGlob.ProductShortName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                            txtFileName.Focus()
                            Exit Sub
                        End If
                    Next
                Else
                    ' The MDB list is the general list plus the semicolon.
                    invalidchar1 = "/\|<>*?:;" + Chr(34)
                    Dim len2 As Integer = Len(invalidchar1)
                    For index = 1 To len2
                        If InStr(lFileName, Mid(invalidchar1, index, 1)) <> 0 OrElse InStr(lFileName, Chr(9)) > 0 Then
                            MessageBox.Show("File Name cannot contain the following characters: " & Chr(13) + Chr(10) & invalidchar1, mGlob.ProductShortName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                            txtFileName.Focus()
                            Exit Sub
                        End If
                    Next
                End If
            End If

            If lFileType = "MDB" Then
                If lTableName = "" Then
                    System.Windows.Forms.MessageBox.Show("Specify a valid table name.", mGlob.Productname, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    txtTableName.Focus()
                    Exit Sub
                Else
                    Dim len3 As Integer
                    ' Table names are checked against Access's reserved characters plus the single
                    ' and double quote, then limited to 50 characters.
                    invalidchar2 = "`![]'.""" 'Invalid characters from Access help: They cannot contain any spaces or the following characters: ".", "!", "`", "[", or "]"
                    len3 = Len(invalidchar2)
                    For index = 1 To len3
                        If InStr(lTableName, Mid(invalidchar2, index, 1)) <> 0 OrElse InStr(lTableName, Chr(9)) > 0 Then
                            System.Windows.Forms.MessageBox.Show("Table Name cannot contain the following characters: " & Chr(13) + Chr(10) & invalidchar2, mGlob.ProductShortName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                            txtTableName.Focus()
                            Exit Sub
                        End If
                    Next index
                    If lTableName.Length > 50 Then
                        System.Windows.Forms.MessageBox.Show("Table name cannot exceed 50 characters. Specify a different name.", mGlob.ProductShortName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        txtTableName.Focus()
                        Exit Sub
                    End If
                End If
            End If

            If chkExporttoTimeStampFolder.Checked = True Then

                ' create a directory named from the current timestamp
                lExportPath = lExportPath + "\" + System.DateTime.Now.Year.ToString("00") + "-" + System.DateTime.Now.Month.ToString("00") + "-" + System.DateTime.Now.Day.ToString("00") + " " + System.DateTime.Now.Hour.ToString("00") + "." + System.DateTime.Now.Minute.ToString("00") + "." + System.DateTime.Now.Second.ToString("00")

                ' For SQL the timestamped path is computed but not created on disk, since that
                ' format does not write into the chosen folder.
                If Not String.Equals(lFileType, "SQL", StringComparison.InvariantCultureIgnoreCase) Then
                    If Not Directory.Exists(lExportPath) Then
                        Directory.CreateDirectory(lExportPath)
                    End If
                End If
            End If

            'Check for the existing filename
            exportfilename = ""

            ' These values are stored before the overwrite prompt, so they already hold the new
            ' entries if the user answers No and the dialog stays open.
            _exporSettingsInfo.ApplicationDirectoryPath = lExportPath
            _exporSettingsInfo.ReportName = lFileName
            _exporSettingsInfo.XLSVersion = Me.cmbExcelVersion.Text
            _exporSettingsInfo.ExportFormat = lFileType

            ' The extension is the format text itself, e.g. "C:\Out", "Sales" and "CSV" give
            ' "C:\Out\Sales.CSV".
            exportfilename = lExportPath + "\" + lFileName + "." + lFileType

            If File.Exists(exportfilename) Then
                Select Case lFileType
                    ' For MDB an existing database file is expected; only a clash with an existing
                    ' table is asked about, and that table is dropped before the dialog closes.
                    Case "MDB"
                        If TableExists(exportfilename, lTableName) = True Then
                            If System.Windows.Forms.MessageBox.Show("A table with the name " & Me.Quotes(lTableName) & " already exists. Do you want to replace it?", mGlob.ProductShortName, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.No Then
                                txtTableName.Focus()
                                Exit Sub
                            End If
                            If DropTable(exportfilename, lTableName) = False Then
                                txtTableName.Focus()
                                Exit Sub
                            End If
                        End If
                    ' Every other format asks before replacing the whole file; answering No just
                    ' returns and leaves the dialog open.
                    Case Else
                        If MessageBox.Show("A file with the name " & Me.Quotes(lFileName + "." + lFileType) & " already exists in the given path. Would you like to replace it?", mGlob.ProductShortName, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.No Then
                            Exit Sub
                        End If
                End Select
            End If

            Cursor = Cursors.WaitCursor
            Me.DialogResult = Windows.Forms.DialogResult.OK
            Cursor = Cursors.Default
            Me.Close()

        Catch ex As Exception

            ' Any unexpected error is logged and the dialog closes with Cancel, so the caller does
            ' not go on with a half-built setup.
            WriteToLog(Err.Number, Err.Description, SOURCEFILE, "cmdOk_Click")
            Me.DialogResult = Windows.Forms.DialogResult.Cancel
            Me.Close()

        End Try

    End Sub

    ''' <summary>
    ''' Adds an allow rule for the world SID with full control; with InheritOnly and both
    ''' inheritance flags it applies to the files and subfolders created inside the folder, not to
    ''' the folder entry itself.
    ''' </summary>
    Public Sub AddDirectorySecurity(ByRef folderPath As String)
        Dim folder As DirectoryInfo = New DirectoryInfo(folderPath)

        Dim dirSec As DirectorySecurity = folder.GetAccessControl()
        Dim allowAllUsers As New FileSystemAccessRule(New SecurityIdentifier(WellKnownSidType.WorldSid, Nothing), FileSystemRights.FullControl, InheritanceFlags.ObjectInherit Or InheritanceFlags.ContainerInherit, PropagationFlags.InheritOnly, AccessControlType.Allow)
        dirSec.AddAccessRule(allowAllUsers)
        ' The rule is added to the security descriptor read from the folder and has no effect
        ' until it is written back here.
        folder.SetAccessControl(dirSec)
    End Sub

#End Region

#Region "Private Methods"

#Region "Command Button Events"

    Private Sub cmdBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdBrowse.Click
        'Call this event to select the export folder path
        FolderBrowserDialog1.Description = "Select the destination folder to export the data."
        If FolderBrowserDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Me.txtPath.Text = FolderBrowserDialog1.SelectedPath
        End If
        ' Focus moves to OK whether or not a folder was picked, so Enter confirms the dialog next.
        Me.cmdOk.Select()
    End Sub

    Private Sub CmdCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Try
            Me.Close()
        Catch ex As Exception
            WriteToLog(Err.Number.ToString, ex.Message, SOURCEFILE, "CmdCancel_Click")
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Updates which controls are visible and enabled for the chosen format; it runs whenever
    ''' LoadExportDetails or the user changes the selection.
    ''' </summary>
    Private Sub cmbFileType_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbFileType.SelectedIndexChanged
        If cmbFileType.Text = "MDB" Then
            lblTableName.Visible = False
            txtTableName.Visible = False
            txtTableName.Text = currDefaultTable
        ElseIf (cmbFileType.Text = "XLS") Then
            Me.lblExcelVersion.Visible = True
            cmbExcelVersion.Visible = True
            ' Picking XLS shows the Excel version box and resets it to its first item; that text
            ' is what cmdOk_Click stores as XLSVersion.
            Me.cmbExcelVersion.Text = Me.cmbExcelVersion.Items(0).ToString
        Else
            lblTableName.Visible = False
            txtTableName.Visible = False

            ' Formats other than MDB and XLS clear the table name, so an old value is not carried
            ' into the next export.
            txtTableName.Text = ""
            Me.lblExcelVersion.Visible = False
            cmbExcelVersion.Visible = False
        End If


        ' For SQL the path, browse button and file name are locked and the timestamp option is
        ' hidden, although cmdOk_Click still checks those boxes.
        If cmbFileType.Text = "SQL" Then
            txtPath.Enabled = False
            cmdBrowse.Enabled = False
            txtFileName.Enabled = False
            chkExporttoTimeStampFolder.Visible = False
        Else
            txtPath.Enabled = True
            cmdBrowse.Enabled = True
            txtFileName.Enabled = True
            chkExporttoTimeStampFolder.Visible = True
        End If
    End Sub

#Region "Private Functions"

    ''' <summary>
    ''' Opens the Access file through the Jet OLE DB provider and scans the ADOX catalog for a table
    ''' of the given name; an empty path returns False without opening anything.
    ''' </summary>
    Private Function TableExists(ByVal dbName As String, ByVal tblName As String) As Boolean
        ' ------------------------------------------------------------
        ' PURPOSE:  Check whether the specified table exists in the
        '           specified database.
        ' ARGUMENTS:  dbName - Path of the database
        '             tblName - Name of table to check
        ' RETURNS:  True or False
        ' ------------------------------------------------------------
        Dim obj, objTab, Cn As Object
        Dim bExists As Boolean = False

        obj = Nothing

        objTab = Nothing
        Cn = Nothing

        Try
            obj = CreateObject("ADOX.Catalog")
            objTab = CreateObject("ADOX.Table")
            Cn = CreateObject("ADODB.Connection")
            TableExists = False

            If Len(dbName) = 0 Then
                Exit Function
            End If
            Cn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & dbName)  'Open Connection to execute SQL
            If Not Cn Is Nothing Then
                ' ADO reports state 1 when the connection is open; any other state skips the scan
                ' and leaves the result False.
                If Cn.state = 1 Then
                    If Not obj Is Nothing Then
                        obj.ActiveConnection = Cn
                    End If
                    If Not objTab Is Nothing Then
                        For Each objTab In obj.Tables
                            ' Only entries of type "TABLE" count, so views and system tables with
                            ' the same name do not cause a replace prompt.
                            If objTab.Type = "TABLE" Then
                                If objTab.Name = tblName Then
                                    bExists = True
                                End If
                            End If
                        Next
                    End If
                    Cn.close()
                End If
            End If
        Catch ex As Exception
            ' A failed open or scan is shown to the user and logged, and the function returns
            ' False, so cmdOk_Click then goes on as if no table were there.
            bExists = False
            Windows.Forms.MessageBox.Show("The following error occurred while examining " & Me.Quotes(dbName) & ": " & Chr(13) & Chr(10) & Chr(13) & Chr(10) & ex.Message, mGlob.Productname, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            mGlob.WriteToLog(Err.Number.ToString, "The following error occurred while examining " & Me.Quotes(dbName) & ": " & Chr(13) & Chr(10) & Chr(13) & Chr(10) & ex.Message, SOURCEFILE, "TableExists")
        Finally
            If Not obj Is Nothing Then
                obj = Nothing
            End If
            If Not (Cn Is Nothing) Then
                Cn = Nothing
            End If
            If Not objTab Is Nothing Then
                objTab = Nothing
            End If
        End Try
        Return bExists
    End Function

    ''' <summary>
    ''' Runs DROP TABLE on the named table in the Access file and returns True only when the
    ''' connection opened and the statement ran without error.
    ''' </summary>
    Private Function DropTable(ByVal dbName As String, ByVal tblName As String) As Boolean

        Dim bExists As Boolean = False
        Dim abTables As System.Object
        Dim ACN As System.Object
        abTables = Nothing
        ACN = Nothing
        Try
            abTables = CreateObject("ADOX.Table")
            ACN = CreateObject("ADODB.Connection")
            bExists = False
            If Len(dbName) = 0 Then
                Exit Function
            End If

            ' An empty path leaves the function before this point, and an unset Boolean function
            ' result is False.
            ACN.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & dbName)  'Open Connection to execute SQL
            If Not ACN Is Nothing Then
                If ACN.state = 1 Then
                    ' The name is wrapped in square brackets so names containing spaces still
                    ' parse; the characters rejected in cmdOk_Click include the brackets.
                    ACN.execute("Drop table [" & tblName & "]")
                    ACN.close()
                    bExists = True
                End If
            Else
                Windows.Forms.MessageBox.Show("Unable to open " & Me.Quotes(dbName), Productname, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                bExists = False
            End If
        Catch ex As Exception
            Windows.Forms.MessageBox.Show("The following error occurred while overwriting " & Me.Quotes(tblName) & ": " & Chr(13) & Chr(10) & Chr(13) & Chr(10) & ex.Message, Productname, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            bExists = False
        Finally

            ' Closes the connection here too in case the DROP raised an error while it was open.
            If Not ACN Is Nothing Then
                If ACN.state = 1 Then
                    ACN.close()
                End If
                ACN = Nothing
            End If
            If Not abTables Is Nothing Then
                abTables = Nothing
            End If
        End Try
        Return bExists
    End Function

    ''' <summary>
    ''' Wraps a value in single quotes and doubles any quote inside it, e.g. it's becomes 'it''s';
    ''' it is used to quote names in messages.
    ''' </summary>
    Public Function Quotes(ByVal data As Object) As String

        Dim returnvalue As String
        returnvalue = "'" & data.ToString.Replace("'", "''") & "'"
        Return returnvalue

    End Function
#End Region

#Region "LoadExportDetails"
    ''' <summary>
    ''' Prefills the form from the settings object: report name, folder, format, evaluation note.
    ''' The folder is created on disk if it does not exist.
    ''' </summary>
    Public Sub LoadExportDetails(ByVal FileName As String, ByVal ReportName As String)
        Try
            If _exporSettingsInfo.ReportName.ToString <> "" Then
                defaultfname = _exporSettingsInfo.ReportName.ToString
            Else
                defaultfname = ""
            End If
            ' Makes the default folder an Export subfolder of the stored path, e.g. "C:\App" gives
            ' "C:\App\Export", while a path already ending in "\Export" is used as is.
            If Not _exporSettingsInfo.ApplicationDirectoryPath.EndsWith("\Export") Then
                defaultTempFolderPath = Path.Combine(_exporSettingsInfo.ApplicationDirectoryPath, "Export")
            Else
                defaultTempFolderPath = _exporSettingsInfo.ApplicationDirectoryPath
            End If
            txtPath.Text = defaultTempFolderPath
            ' An empty report name leaves whatever the file name box already holds.
            If defaultfname <> "" Then
                txtFileName.Text = defaultfname
            End If
            If Not String.IsNullOrEmpty(_exporSettingsInfo.ExportFormat) Then
                ' A saved format that is not in the list falls back to the first entry.
                If Me.cmbFileType.Items.Contains(_exporSettingsInfo.ExportFormat) Then
                    Me.cmbFileType.Text = _exporSettingsInfo.ExportFormat
                Else
                    Me.cmbFileType.Text = Me.cmbFileType.Items(0).ToString
                End If
            Else
                Me.cmbFileType.Text = Me.cmbFileType.Items(0).ToString
            End If


            ' Creating the folder here means the OK check for an existing path passes for the
            ' default value.
            If Not Directory.Exists(txtPath.Text) Then
                Directory.CreateDirectory(txtPath.Text)
            End If

            ' For an evaluation build the label shows the record limit; otherwise it is hidden and
            ' the form shrinks by the label's height plus 5 pixels to close the gap.
            If _exporSettingsInfo.IsEval = True Then
                Me.lblEvalInfo.Text = "Note: This evaluation version exports only " & _exporSettingsInfo.MaxEvalRecordCount & " records."
            Else
                Me.lblEvalInfo.Visible = False
                Me.Height = Me.Height - Me.lblEvalInfo.Height - 5
            End If
        Catch ex As Exception
            ' The current method name is looked up through reflection for the log entry, and any
            ' error in prefilling is logged but still lets the form open.
            WriteToLog(Err.Number.ToString, ex.Message, SOURCEFILE, System.Reflection.MethodBase.GetCurrentMethod.Name)

        End Try
    End Sub
#End Region

#End Region


End Class
