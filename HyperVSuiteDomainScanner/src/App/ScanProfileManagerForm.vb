Imports VB = Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic.Compatibility
Imports Microsoft.VisualBasic.Compatibility.VB6
Imports Hyper_V_Suite_Common
Imports HyperVSuiteDomainScanner

Namespace App
''' <summary>
''' Lists saved scan profiles and passes the selected one to child dialogs through a shared
''' ScanProfile object. ProfileObject must be set before the form is shown, because first activation
''' and every button use it. DialogStyle must be set before Load, where the button captions are
''' chosen.
''' </summary>
Friend Class ScanProfileManagerForm
#Region "Private Constants"

	Private Const BUTTON_TEXT_APPLY As String = "&Apply"
	Private Const BUTTON_TEXT_CANCEL As String = "&Cancel"
	Private Const BUTTON_TEXT_OK As String = "&OK"
	Private Const BUTTON_TEXT_CLOSE As String = "&Close"
	''' <summary>
	''' Matches the designer's form Name and is the module tag written to the error log.
	''' </summary>
	Private Const MODULE_NAME As String = "frmScanProfileMgr"
	Private Const MSG_PROFILE_DETAILS As String = "You can setup Scan Profiles to scan a subset of host computers in the network and save these profiles for repeated use." & vbCrLf & vbCrLf & "This window lists available profiles. Click New to create a new profile. Click Edit to modify selected profile. Click Delete to delete a profile. Click Preview to view the contents of a profile."
	Private Const MSG_APPLY_PROFILE_VIEW_DETAILS As String = "This window lists available profiles. Select a Scan Profile, and then click Apply button to apply the selected profile. "
    Private Const MSG_ADD_HOSTS As String = "You can setup Scan Profiles to scan a subset of computers in the network and save these profiles for repeated use while generating reports (useful for repeatedly scanning and reporting on different subsets of computers)." & vbCrLf & vbCrLf & "You can create Scan Profiles in one of the following ways:" & vbCrLf & "* Selecting specific computers in the network" & vbCrLf & _
                    "* Selecting specific Windows versions" & vbCrLf & _
                    "* Importing list of computers from a text file" & vbCrLf & _
                    "* Importing list of IP addresses from a text file" & vbCrLf & vbCrLf
#End Region 
#Region "Private variables and objects"

    ''' <summary>
    ''' Shared with every child dialog, which report back through its DialogResult, IsDirty and
    ''' profile name.
    ''' </summary>
    Private mobjScanProfile As ScanProfile
	Private mstrErrorLogFileName As String
	Private mstrAppPath As String
    Private mblnFormHasActivated As Boolean
    Private mstrProfile As String
    Private mlngFlags As Integer
	Private mblnNoProfilesAvailable As Boolean
	Private mblnShowAbout As Boolean
	Private mdialogtype As ScanProfile.ScanProfileDialogStyleEnum
#End Region 
#Region "Public Properties"

	''' <summary>
	''' Not read here; it is passed unchanged to the New and Edit dialogs.
	''' </summary>
	Public Property Flags() As Integer
		Get
			Flags = mlngFlags
		End Get
		Set(ByVal Value As Integer)
			mlngFlags = Value
		End Set
	End Property

	Public Property DialogStyle() As ScanProfile.ScanProfileDialogStyleEnum
		Get
			DialogStyle = mdialogtype
		End Get
		Set(ByVal Value As ScanProfile.ScanProfileDialogStyleEnum)
			mdialogtype = Value
		End Set
	End Property

	Public Property ProfileObject() As ScanProfile
		Get
			ProfileObject = mobjScanProfile
		End Get
		Set(ByVal Value As ScanProfile)
			mobjScanProfile = Value
		End Set
	End Property

	Public Property ProfileName() As String
		Get
			ProfileName = mstrProfile
		End Get
		Set(ByVal Value As String)
			mstrProfile = Value
		End Set
	End Property

	Public Property AppPath() As String
		Get
			AppPath = mstrAppPath
		End Get
		Set(ByVal Value As String)
			mstrAppPath = Value
		End Set
	End Property

	''' <summary>
	''' The On Error handlers skip logging when ISEmpty reports this empty.
	''' </summary>
	Public Property ErrorLogFileName() As String
		Get
			ErrorLogFileName = mstrErrorLogFileName
		End Get
		Set(ByVal Value As String)
			mstrErrorLogFileName = Value
		End Set
	End Property
#End Region 
#Region "Eventhandlers"

	Private Sub cmdApply_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdApply.Click
		Dim blnExportAll As Boolean
		Dim strName As String
        Dim lngOsTypeMask As Integer
        Dim lngProfileType As ScanProfile.ScanProfileTypeEnum
        Dim blnCloseView As Boolean
		On Error GoTo ERR_SECTION

		blnCloseView = False

		If lstProfiles.SelectedIndex >= 0 Then
			strName = GetItemString(lstProfiles, lstProfiles.SelectedIndex)

			' Only item data -1 gives False. Loaded items carry 0 and new or edited ones carry 1.
			If GetItemData(lstProfiles, lstProfiles.SelectedIndex) <> -1 Then
				blnExportAll = True
			Else
				blnExportAll = False
			End If

			lngProfileType = ScanProfile.ScanProfileTypeEnum.spTypeUnknown

			' Make sure the profile name is not empty or null
			If Not ISEmpty(strName) Then
				' Set the dialog result property for the object to Apply
				' This is used while creating a new profile from within the edit profile dialog
				' to figure out if Apply or Cancel button has been clicked!
				'
				mobjScanProfile.DialogResult = ScanProfile.ScanProfileDialogResultEnum.spDialogResultApply
				'
				' Get the profile type
				'
                If mobjScanProfile.GetProfileType(strName, lngProfileType) = True Then
                    If lngProfileType = ScanProfile.ScanProfileTypeEnum.spTypeGenericOSFilterWithDomains Or lngProfileType = ScanProfile.ScanProfileTypeEnum.spTypeGenericOSFilterWithoutDomains Then
                        ' For other profile types lngOsTypeMask stays 0, and 0 is what
                        ' SetProfileSettings receives.
                        Call mobjScanProfile.GetOSVersionMask(strName, lngOsTypeMask)
                    End If

                    Call mobjScanProfile.SetProfileSettings(strName, lngProfileType, blnExportAll, lngOsTypeMask)
                End If
				' The form closes even when GetProfileType returns False. It stays open only when
				' nothing is selected, the name is empty, or an error jumps to ERR_SECTION before
				' this line.
				blnCloseView = True
			End If
		End If
ERR_SECTION_EXIT:
		If blnCloseView = True Then
			Me.Close()
		End If
		Exit Sub

ERR_SECTION:
		If Not ISEmpty(mstrErrorLogFileName) Then
            Call WriteToLogFile(mstrErrorLogFileName, Err.Number, Err.Description, MODULE_NAME, "cmdApply_Click", Nothing)
		End If
		Resume ERR_SECTION_EXIT
	End Sub

	Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
		mobjScanProfile.DialogResult = ScanProfile.ScanProfileDialogResultEnum.spDialogResultCancel
		Me.Close()
	End Sub

	Private Sub cmdDelete_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdDelete.Click
		Dim strName As String
		Dim ivItemIndex As Short
		On Error GoTo ERR_SECTION
		'
		If lstProfiles.Items.Count > 0 Then
			If lstProfiles.SelectedIndex <> -1 Then
				'
				strName = GetItemString(lstProfiles, lstProfiles.SelectedIndex)

                If MsgBox("Do you want to delete profile " & Quotes(strName) & "?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question Or MsgBoxStyle.DefaultButton2, "Scan Profile (Host Computers)") = MsgBoxResult.Yes Then
                    If mobjScanProfile.DeleteProfile(strName) = True Then
                        ' The index is captured before RemoveAt, while it still points at the
                        ' deleted row. If DeleteProfile returns False this line is skipped,
                        ' ivItemIndex keeps 0, and the selection below moves to the first item.
                        ivItemIndex = lstProfiles.SelectedIndex
                        lstProfiles.Items.RemoveAt((ivItemIndex))
                    End If
                    '
                    ' See if there are profiles available. If not, disable the edit, delete and apply buttons
                    '
                    If lstProfiles.Items.Count = 0 Then
                        EnableDisableControls(False)
                    Else
                        EnableDisableControls(True)
                        '
                        ' If the item selected is last item, then reduce the remove selected index
                        '
                        If ivItemIndex = lstProfiles.Items.Count Then ivItemIndex = ivItemIndex - 1
                        ' Deleting index 2 of 3 items leaves Count 2. The index then equals Count,
                        ' so the selection moves back to 1.
                        lstProfiles.SelectedIndex = ivItemIndex
                    End If
                End If

			End If
		End If
		' The placeholder text is a plain list item. mblnNoProfilesAvailable marks it so cmdNew
		' removes it before adding a real name.
		If lstProfiles.Items.Count = 0 Then
			lstProfiles.Items.Add("No Profiles available. Please Click New to create a profile...")
			lstProfiles.SelectedIndex = 0
			mblnNoProfilesAvailable = True
		End If
ERR_SECTION_EXIT:
		Exit Sub

ERR_SECTION:
		If Not ISEmpty(mstrErrorLogFileName) Then
            Call WriteToLogFile(mstrErrorLogFileName, Err.Number, Err.Description, MODULE_NAME, "cmdDelete_Click", Nothing)
		End If
	End Sub

	Private Sub cmdEdit_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdEdit.Click
		Dim varDialog As Object
		Dim profile As String
		On Error GoTo ERR_SECTION

		If lstProfiles.Items.Count > 0 Then
			If lstProfiles.SelectedIndex <> -1 Then
				profile = GetItemString(lstProfiles, lstProfiles.SelectedIndex)

				varDialog = New ScanProfileForm
				With varDialog
					.creationDisposition = ScanProfile.ScanProfileCreationDispositionEnum.spDispositionEditExisting
					.AppPath = AppPath
					.ProfileName = profile
					.ErrorLogFileName = ErrorLogFileName
					.Flags = Flags
					.ProfileObject = ProfileObject
					.ShowDialog()
				End With
				varDialog = Nothing
				' The edit dialog receives the same ProfileObject, so IsDirty here reflects its
				' changes. Item data 1 marks the row as changed and 0 as unchanged.
				If mobjScanProfile.IsDirty = True Then
                    SetItemData(lstProfiles, lstProfiles.SelectedIndex, 1)
                Else
                    SetItemData(lstProfiles, lstProfiles.SelectedIndex, 0)
				End If
			End If
		End If
ERR_SECTION_EXIT:
		Exit Sub

ERR_SECTION:
		If Not ISEmpty(mstrErrorLogFileName) Then
			Call WriteToLogFile(mstrErrorLogFileName, Err.Number, Err.Description, MODULE_NAME, "cmdEdit_Click", Nothing)
		End If
	End Sub

	Private Sub cmdNew_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdNew.Click
		Dim nRow As Integer
		Dim nIndex As Integer
		Dim strProfileName As String

		strProfileName = ""

		Dim varDialog As ScanProfileForm
		varDialog = New ScanProfileForm
		With varDialog
			.AppPath = AppPath
			.creationDisposition = ScanProfile.ScanProfileCreationDispositionEnum.spDispositionCreateNew
			.ErrorLogFileName = mstrErrorLogFileName
			.ProfileObject = ProfileObject
			.Flags = Flags
            .ShowDialog()
		End With
		varDialog = Nothing
		' Refresh the view
		Me.Refresh()

		' Only an Apply result, recorded on the shared profile object, changes the list. Any other
		' result leaves the list as it was.
		If mobjScanProfile.DialogResult = ScanProfile.ScanProfileDialogResultEnum.spDialogResultApply Then
			'
			' Get the new profile name
			'
            If mobjScanProfile.TryGetProfileName(strProfileName) = True Then

                ' The placeholder must be removed before the Add. Left in the sorted list, it
                ' would shift the index returned for the new name and be counted as a profile.
                If mblnNoProfilesAvailable = True Then
                    lstProfiles.Items.RemoveAt(0)
                    mblnNoProfilesAvailable = False
                End If

                ' The list is Sorted, so Add returns the sorted position of the new name rather
                ' than the last index. That returned index is the one to tag and select.
                nIndex = lstProfiles.Items.Add(strProfileName)
                nRow = nIndex
                SetItemData(lstProfiles, nRow, 1)
            End If
			'
			' See if there are profiles available. If not, disable the edit, delete and apply buttons
			'
			If lstProfiles.Items.Count > 0 Then
				EnableDisableControls(True)
				' If TryGetProfileName returned False, nRow is still 0 and the first item is
				' selected.
				lstProfiles.SelectedIndex = nRow
			Else
				EnableDisableControls(False)
				lstProfiles.Items.Add("No Profiles available. Please Click New to create a profile...")
				lstProfiles.SelectedIndex = 0
                mblnNoProfilesAvailable = True
			End If
		End If
	End Sub

	Private Sub cmdPreview_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdPreview.Click
		' This overwrites mstrProfile, so ProfileName returns the last previewed name after the
		' dialog closes.
		mstrProfile = GetItemString(lstProfiles, lstProfiles.SelectedIndex)
		'
		Dim varDialog As PreviewProfileForm
		varDialog = New PreviewProfileForm
		With varDialog
			.ProfileObject = ProfileObject
			.ProfileName = mstrProfile
			.AppPath = AppPath
			.ErrorLogFileName = ErrorLogFileName
            .ShowDialog()
		End With
		varDialog = Nothing
	End Sub

    Private Sub Form_Activate(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Me.Activated
        ' Activated fires again each time the form regains focus, for example after a child dialog
        ' closes. This flag limits loading to the first activation, so the list and its item data
        ' are not rebuilt.
        If mblnFormHasActivated = False Then
            mblnFormHasActivated = True

            Call LoadProfiles()

            If lstProfiles.Items.Count > 0 Then
                lstProfiles.SelectedIndex = 0
                EnableDisableControls(True)
            Else
                '
                ' Disable Delete, Edit and apply Buttons
                '
                EnableDisableControls(False)
                lstProfiles.Items.Add("No Profiles available. Please Click New to create a profile...")
                lstProfiles.SelectedIndex = 0
                mblnNoProfilesAvailable = True
            End If

        End If
    End Sub

    Private Sub Form_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        '
        ' Set the caption text for the form
        '
        Me.Text = "Scan Profiles Manager (Host Computers)"
        '
        ' Load other defaults
        '
        cmdApply.Visible = True
        cmdCancel.Visible = True

        ' 385 is the collapsed height. The description box (top at 357) and the help link stay
        ' below the visible area until the About timer expands the form.
        Me.Height = 385
        '
        ' Set default state.
        '
        cmdAbout.Image = pbDown.Image


        Select Case mdialogtype
            Case ScanProfile.ScanProfileDialogStyleEnum.spDialogStyleApplyCancel
                cmdApply.Text = BUTTON_TEXT_APPLY
                cmdCancel.Text = BUTTON_TEXT_CANCEL

            Case ScanProfile.ScanProfileDialogStyleEnum.spDialogStyleOKCancel
                cmdApply.Text = BUTTON_TEXT_OK
                cmdCancel.Text = BUTTON_TEXT_CANCEL

            Case ScanProfile.ScanProfileDialogStyleEnum.spDialogStyleClose
                ' Close style hides Apply and renames Cancel. EnableDisableControls still sets
                ' Apply's Enabled state but never its visibility.
                cmdCancel.Text = BUTTON_TEXT_CLOSE
                cmdApply.Visible = False

            Case Else
                cmdApply.Text = BUTTON_TEXT_APPLY
                cmdCancel.Text = BUTTON_TEXT_CANCEL

        End Select

        ' Load runs before the first Activated, so resetting the flag here makes Form_Activate
        ' load the list once per showing.
        mblnFormHasActivated = False

        lblBanner.Text = MSG_PROFILE_DETAILS

    End Sub

    Private Function LoadProfiles() As Boolean
		Dim lngCount As Integer
		Dim blnReturnValue As Boolean
		Dim SavedProfiles As Object

		On Error GoTo ERR_SECTION

		blnReturnValue = False

		SavedProfiles = Nothing

		lstProfiles.Items.Clear()


        ' The function returns False when GetSavedProfiles fails or yields Nothing. Form_Activate
        ' ignores the result and decides from the item count.
        If mobjScanProfile.GetSavedProfiles(SavedProfiles) = True Then
            If IsNothing(SavedProfiles) = False Then
                '
                ' Remove the dummy profile.
                ' This message gets displayed when no profiles are available
                '
                If mblnNoProfilesAvailable Then
                    lstProfiles.Items.RemoveAt(0)
                    mblnNoProfilesAvailable = False
                End If

                ' SavedProfiles is late bound and must be an array here. UBound on anything else
                ' raises an error, which is logged and makes the function return False.
                For lngCount = 0 To UBound(SavedProfiles)
                    ' Each loaded profile gets item data 0. cmdEdit later sets it to 1 when the
                    ' edit dialog leaves the profile object dirty.
                    lstProfiles.Items.Add(New VB6.ListBoxItem(SavedProfiles(lngCount), 0))
                Next

                blnReturnValue = True
            End If
        End If

ERR_SECTION_EXIT:
		LoadProfiles = blnReturnValue
		If Not IsNothing(SavedProfiles) Then SavedProfiles = Nothing
		Exit Function

ERR_SECTION:
		If Not ISEmpty(mstrErrorLogFileName) Then
            Call WriteToLogFile(mstrErrorLogFileName, Err.Number, Err.Description, MODULE_NAME, "LoadProfiles", Nothing)
		End If
		blnReturnValue = False
		Resume ERR_SECTION_EXIT

	End Function
#End Region
#Region " Private Subroutines"

    ''' <summary>
    ''' Called with True when real profiles are listed, and with False while only the placeholder is
    ''' shown.
    ''' </summary>
    Private Sub EnableDisableControls(ByVal Status As Boolean)
        cmdEdit.Enabled = Status
        cmdDelete.Enabled = Status
        cmdPreview.Enabled = Status
        cmdApply.Enabled = Status
    End Sub
#End Region
#Region " Help"
    Private Sub lblOPenHelpFile_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lblOPenHelpFile.LinkClicked
        ' hh.exe takes the help file path from the startup folder, followed by ::/ and the topic
        ' path inside the compiled help file.
        Process.Start("hh.exe", Application.StartupPath + "\NTFS Security Management Suite 2014.chm::/how-do-i-use-ntfs-security-auditor/scan-profiles/about-scan-profiles.htm")
    End Sub
#End Region

#Region "Implemented Methods"
    Private Sub cmdAbout_Click(sender As System.Object, e As System.EventArgs) Handles cmdAbout.Click
        '
        ' Do the appropriate action based on the image that the button is set to
        ' We will use the UP and Down Image properties to figure out if the help is to be displayed
        '
        If cmdAbout.Image Is pbDown.Image Then
            ' Display the help text
            ' Down arrow is display, meaning that the user would expect the help text to be shown
            ' So set the timer and expand
            '
            mblnShowAbout = True
            tmrExpand.Start()
            cmdAbout.Image = pbUP.Image
        Else
            ' Collapse the screen
            ' We do this by starting the timer. See the timer control's procedure for further
            ' instructions on what happens when the timer fires
            '
            mblnShowAbout = False
            tmrExpand.Start()
            cmdAbout.Image = pbDown.Image
        End If

    End Sub
    ''' <summary>
    ''' Each 20 ms tick moves the form 10 pixels. Expanding from 385 takes 15 steps to 535, then one
    ''' more tick clamps it to 530. Collapsing from 530 reaches 380 after 15 steps, then one tick
    ''' sets 382. A click during the animation only flips mblnShowAbout, and the running timer
    ''' reverses direction.
    ''' </summary>
    Private Sub tmrExpand_Tick(sender As Object, e As System.EventArgs) Handles tmrExpand.Tick
        If mblnShowAbout Then
            '
            ' Showing the description text
            ' Expand the screen by 10 pixels every time the timer fires
            ' If height is greater than / equal to 530, stop the timer
            '
            If Me.Height < 530 Then
                Me.Height = Me.Height + 10
            Else
                tmrExpand.Stop()
                Me.Height = 530
            End If
        Else
            '
            ' Hide the description text
            ' Collapse the screen by 10 pixels every time the timer fires
            ' If height is not greater than the default size (385), stop the timer
            '
            If Me.Height > 385 Then
                Me.Height = Me.Height - 10
            Else
                tmrExpand.Stop()
                Me.Height = 382
            End If
        End If
    End Sub
#End Region

    '------------------------------------To migrate all SavedProfiles into a database table-------------------------------------------------------------
    Private Sub CopyComputerSavedProfileDetails()
        '
        ' Database allocation for storing all SavedProfileDetails is in Add computers mode - admin mode
        ' To migrate into a database, create the recordset with all SavedProfileDetails - automatically storing into our database file format
        ' Btw, copy and store all SavedProfileDetails at once into the "SavedProfileDetails" table in the Computers database file
        '
        Dim computerSavedProfileDetailsCon As Object = Nothing
        Dim computerSavedProfileDetailsRecordSet As Object = Nothing
        Dim computerSavedProfileDetailsConOpen As Boolean = False
        Dim ComputerSavedProfileDetailsRSOpen As Boolean = False
        Dim DBName As String = String.Empty
        Dim DBPath As String = String.Empty
        Dim SQL As String

        Dim computerSavedProfileDetailsTable As New DataTable
        Dim ComputerSavedProfileDetailsRow As DataRow = Nothing

        Dim profileName As New DataColumn("Profile Name", System.Type.GetType("System.String"))
        Dim profileType As New DataColumn("Profile Type", System.Type.GetType("System.Int32"))
        Dim osTypeMask As New DataColumn("OS Type Mask", System.Type.GetType("System.Int32"))
        Dim domainName As New DataColumn("Domain Name", System.Type.GetType("System.String"))
        Dim hostName As New DataColumn("Host Name", System.Type.GetType("System.String"))
        Dim ipAddress As New DataColumn("IP Address", System.Type.GetType("System.String"))
        Dim dataSource As New DataColumn("Data Source", System.Type.GetType("System.String"))
        '
        ' Sets each record that has been entered into a computerSavedProfileDetailsRow as DataRow 
        '
        Try
            computerSavedProfileDetailsTable.Columns.Add(profileName)       ' Add the column to the table
            computerSavedProfileDetailsTable.Columns.Add(profileType)
            computerSavedProfileDetailsTable.Columns.Add(osTypeMask)
            computerSavedProfileDetailsTable.Columns.Add(domainName)
            computerSavedProfileDetailsTable.Columns.Add(hostName)
            computerSavedProfileDetailsTable.Columns.Add(ipAddress)
            computerSavedProfileDetailsTable.Columns.Add(dataSource)

            ' The copy runs only when BackEndDatabase is SQL. For any other value nothing is read or
            ' written.
            If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.SQL Then
                DBName = (ADConnectionManager.GetSQLDBName())
                ' Both copy helpers read this same local file, one from tblSavedProfileDetails and
                ' the other from tblSavedProfiles.
                DBPath = CurrentPath("SavedProfiles.dat", True)
                '
                ' To empty a table before starting to migarate
                '
                ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & "SCPRCOMPtblSavedProfileDetails]", DBName, "")
                '   
                ' Open the SavedProfileDetails database file and start migarating
                ' Code for selecting only the columns that got recorded and populate with changes made (opening and closing)
                '
                SQL = "SELECT * FROM [tblSavedProfileDetails]"
                ' The destination table is already empty at this point. If the file cannot be
                ' opened or read, the SQL table ends with no rows rather than its previous ones.
                computerSavedProfileDetailsCon = CreateObject("ADODB.Connection")
                computerSavedProfileDetailsConOpen = OpenConnection(computerSavedProfileDetailsCon, DBPath)
                If computerSavedProfileDetailsConOpen Then
                    computerSavedProfileDetailsRecordSet = CreateObject("ADODB.Recordset")
                    ' Forward-only and read-only is enough, because the loop reads each record
                    ' once.
                    ComputerSavedProfileDetailsRSOpen = OpenRecordSet(computerSavedProfileDetailsRecordSet, SQL, computerSavedProfileDetailsCon, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient)
                    If ComputerSavedProfileDetailsRSOpen Then
                        '
                        ' Add only the columns that got added into the Dataset (code is useful if any new column gets added or deleted in the module as this will always add all recorded columns into database file) - Opening and Recording
                        '
                        Do While Not computerSavedProfileDetailsRecordSet.EOF
                            ComputerSavedProfileDetailsRow = computerSavedProfileDetailsTable.NewRow()              ' A row in record set, i.e., a row in the table
                            Dim nIndex As Integer
                            Dim nItem As Integer = 0
                            For nIndex = nItem To computerSavedProfileDetailsRecordSet.Fields.Count - 1
                                ' Fields are stored by name, so every field in
                                ' tblSavedProfileDetails must match a DataTable column name. An
                                ' unknown name throws, the catch only logs it, and the SQL table
                                ' has already been emptied.
                                ComputerSavedProfileDetailsRow(computerSavedProfileDetailsRecordSet.Fields.Item(nIndex).Name) = computerSavedProfileDetailsRecordSet.Fields(nIndex).Value     ' Adding all the column values from a row in the record set as a new row in the table
                            Next
                            computerSavedProfileDetailsTable.Rows.Add(ComputerSavedProfileDetailsRow)     ' Closing - column values are appended from row to row in table, which follows to add this new row now completed after adding each row in for loop
                            computerSavedProfileDetailsRecordSet.MoveNext()
                        Loop
                        '
                        ' Build and Migrate the database with all saved profile details at one shot - fastest option is setting bulkcopy
                        '
                        CopyToComputerSavedProfileDetails(computerSavedProfileDetailsTable)      ' Transfers the recorded data set from saved profiles to the computer saved profile details database file in one shot
                        Call CloseRecordset(computerSavedProfileDetailsRecordSet, True)
                    End If
                    Call CloseConnection(computerSavedProfileDetailsCon)
                End If
            End If

        Catch ex As Exception
            Call WriteToLogFile(ErrorLogFileName, Err.Number, Err.Description, MODULE_NAME, "CopyComputerSavedProfileDetails", Nothing)
        Finally
            '
            ' Dispose the variables on this method after migration completes
            '
            computerSavedProfileDetailsCon = Nothing
            computerSavedProfileDetailsRecordSet = Nothing
            computerSavedProfileDetailsConOpen = False
            ComputerSavedProfileDetailsRSOpen = False
            computerSavedProfileDetailsTable = Nothing
            DBName = Nothing
            DBPath = Nothing
            ComputerSavedProfileDetailsRow = Nothing
            profileName = Nothing
            profileType = Nothing
            osTypeMask = Nothing
            domainName = Nothing
            hostName = Nothing
            ipAddress = Nothing
            dataSource = Nothing
        End Try

        '
        ' End Try ----------------------------------------------------------------------------------
        '
    End Sub
    '
    ' BulkCopy - copy and insert the current saved profile detail from set (database file) into the computer saved profile details (SQL table)
    ' End Sub ----------------------------------------------------------------------------------
    '
    Private Sub CopyToComputerSavedProfileDetails(ByVal computerSavedProfileDetailsDT As DataTable)
        '
        ' Directly insert a dataset - BULKCOPY - DataSources for updating values into the table - 1 by 1 
        '
        Dim computerSavedProfileDetailsCon As SqlConnection = Nothing
        Dim computerSavedProfileDetailsOpen As Boolean = False

        Try
            computerSavedProfileDetailsOpen = OpenSQLConnection(computerSavedProfileDetailsCon, ADConnectionManager.GetSQLDBName)
            ' A missing or empty DataTable skips the copy, leaving the destination table with no
            ' rows.
            If IsNothing(computerSavedProfileDetailsDT) = False AndAlso computerSavedProfileDetailsDT.Rows.Count > 0 Then     ' datatable is not empty
                '
                ' Get the columns that are added in the dataset and add it to ComputerSavedProfileDetails datatable.
                ' ComputerSavedProfileDetails datatable will dynamically added the columns according to it's column count.
                ' Create and add the columns and values in the data table which has been already made on the field value sources
                '
                Using computerSavedProfileDetailsTblBulkCopy As SqlBulkCopy = New SqlBulkCopy(computerSavedProfileDetailsCon)     ' SQL bulkcopy object to add get the saved profile details from data source's and add in the SQL table source with rows - values and corresponding column(with column name)
                    ' No column mappings are set, so the seven DataTable columns are matched to
                    ' the destination table by position. They must stay in that table's column
                    ' order.
                    computerSavedProfileDetailsTblBulkCopy.DestinationTableName = "[dbo].[" & ADConnectionManager.GetSQLTablesName & "SCPRCOMPtblSavedProfileDetails]"
                    ' With no transaction, each batch is committed on its own. With 120 rows the
                    ' server receives 50, 50 and 20, and a failure in the third batch leaves the
                    ' first 100 rows in the table.
                    computerSavedProfileDetailsTblBulkCopy.BatchSize = 50                  ' batch size is 50 means, if the amount of data is 100 records then it updates 50 per batch, that is 50 records get inserted at once in every 2 go
                    computerSavedProfileDetailsTblBulkCopy.WriteToServer(computerSavedProfileDetailsDT)    ' writes the data's into the table by mentioned name with destination (table that is being created and updated with field values on the row and added column value with column name)
                End Using
            End If

            Call CloseSQLConnection(computerSavedProfileDetailsCon, False)
        Catch ex As Exception
            Call WriteToLogFile(ErrorLogFileName, Err.Number, Err.Description, MODULE_NAME, "CopyToComputerSavedProfileDetails", Nothing)
        Finally
            computerSavedProfileDetailsCon = Nothing
            computerSavedProfileDetailsOpen = Nothing
        End Try

        '
        ' End Try ----------------------------------------------------------------------------------
        '
    End Sub


    Private Sub CopyComputerSavedProfiles()
        '
        ' Database allocation for storing all SavedProfiles is in Add computers mode - admin mode
        ' To migrate into a database, create the recordset with all SavedProfiles - automatically storing into our database file format
        ' Btw, copy and store all SavedProfiles at once into the "SavedProfiles" table in the Computers database file
        '
        Dim computersavedProfilesCon As Object = Nothing
        Dim computersavedProfilesRecordSet As Object = Nothing
        Dim computersavedProfilesConOpen As Boolean = False
        Dim ComputerSavedProfilesRSOpen As Boolean = False
        Dim DBName As String = String.Empty
        Dim DBPath As String = String.Empty
        Dim SQL As String

        Dim computerSavedProfilesTable As New DataTable
        Dim ComputerSavedProfilesRow As DataRow = Nothing

        Dim profileName As New DataColumn("Profile Name", System.Type.GetType("System.String"))
        Dim profileType As New DataColumn("Profile Type", System.Type.GetType("System.Int32"))
        Dim computerversion As New DataColumn("Version", System.Type.GetType("System.String"))
        Dim obsolete As New DataColumn("Obsolete", System.Type.GetType("System.Boolean"))
        '
        ' Sets each record that has been entered into a computerSavedProfilesRow as DataRow 
        '
        Try
            computerSavedProfilesTable.Columns.Add(profileName)       ' Add the column to the table
            computerSavedProfilesTable.Columns.Add(profileType)
            computerSavedProfilesTable.Columns.Add(computerversion)
            computerSavedProfilesTable.Columns.Add(obsolete)

            ' The copy runs only when BackEndDatabase is SQL. For any other value nothing is read or
            ' written.
            If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.SQL Then
                DBName = (ADConnectionManager.GetSQLDBName())
                DBPath = CurrentPath("SavedProfiles.dat", True)
                '
                ' To empty a table before starting to migarate
                '
                ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & "SCPRCOMPtblSavedProfiles]", DBName, "")
                '   
                ' Open the SavedProfiles database file and start migarating
                ' Code for selecting only the columns that got recorded and populate with changes made (opening and closing)
                '
                SQL = "SELECT * FROM [tblSavedProfiles]"
                ' The destination table is already empty here. If the file cannot be opened or
                ' read, the SQL table is left with no rows.
                computersavedProfilesCon = CreateObject("ADODB.Connection")
                computersavedProfilesConOpen = OpenConnection(computersavedProfilesCon, DBPath)
                If computersavedProfilesConOpen Then
                    computersavedProfilesRecordSet = CreateObject("ADODB.Recordset")
                    ComputerSavedProfilesRSOpen = OpenRecordSet(computersavedProfilesRecordSet, SQL, computersavedProfilesCon, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient)
                    If ComputerSavedProfilesRSOpen Then
                        '
                        ' Add only the columns that got added into the Dataset (code is useful if any new column gets added or deleted in the module as this will always add all recorded columns into database file) - Opening and Recording
                        '
                        Do While Not computersavedProfilesRecordSet.EOF
                            ComputerSavedProfilesRow = computerSavedProfilesTable.NewRow()              ' A row in record set, i.e., a row in the table
                            Dim nIndex As Integer
                            Dim nItem As Integer = 0
                            For nIndex = nItem To computersavedProfilesRecordSet.Fields.Count - 1
                                ' Fields are stored by name, so every field in tblSavedProfiles
                                ' must match a DataTable column name. An unknown name throws, the
                                ' catch only logs it, and the SQL table is left emptied.
                                ComputerSavedProfilesRow(computersavedProfilesRecordSet.Fields.Item(nIndex).Name) = computersavedProfilesRecordSet.Fields(nIndex).Value     ' Adding all the column values from a row in the record set as a new row in the table
                            Next
                            computerSavedProfilesTable.Rows.Add(ComputerSavedProfilesRow)     ' Closing - column values are appended from row to row in table, which follows to add this new row now completed after adding each row in for loop
                            computersavedProfilesRecordSet.MoveNext()
                        Loop
                        '
                        ' Build and Migrate the database with all saved profiles at one shot - fastest option is setting bulkcopy
                        '
                        CopyToComputerSavedProfiles(computerSavedProfilesTable)      ' Transfers the recorded data set from saved profiles to the computer saved profiles database file in one shot
                        Call CloseRecordset(computersavedProfilesRecordSet, True)
                    End If
                    Call CloseConnection(computersavedProfilesCon)
                End If
            End If

        Catch ex As Exception
            Call WriteToLogFile(ErrorLogFileName, Err.Number, Err.Description, MODULE_NAME, "CopyComputerSavedProfiles", Nothing)
        Finally
            '
            ' Dispose the variables on this method after migration completes
            '
            computersavedProfilesCon = Nothing
            computersavedProfilesRecordSet = Nothing
            computersavedProfilesConOpen = Nothing
            ComputerSavedProfilesRSOpen = Nothing
            computerSavedProfilesTable = Nothing
            DBName = Nothing
            DBPath = Nothing
            ComputerSavedProfilesRow = Nothing
            profileName = Nothing
            profileType = Nothing
            computerversion = Nothing
            obsolete = Nothing
        End Try

        '
        ' End Try ----------------------------------------------------------------------------------
        '
    End Sub
    '
    ' BulkCopy - copy and insert the current saved profile from set (database file) into the computer saved profiles (SQL table)
    ' End Sub ----------------------------------------------------------------------------------
    '
    Private Sub CopyToComputerSavedProfiles(ByVal computerSavedProfilesDT As DataTable)
        '
        ' Directly insert a dataset - BULKCOPY - DataSources for updating values into the table - 1 by 1 
        '
        Dim computersavedProfilesCon As SqlConnection = Nothing
        Dim computersavedProfilesOpen As Boolean = False

        Try
            computersavedProfilesOpen = OpenSQLConnection(computersavedProfilesCon, ADConnectionManager.GetSQLDBName)
            If IsNothing(computerSavedProfilesDT) = False AndAlso computerSavedProfilesDT.Rows.Count > 0 Then     ' datatable is not empty
                '
                ' Get the columns that are added in the dataset and add it to computerSavedProfiles datatable.
                ' computerSavedProfiles datatable will dynamically added the columns according to it's column count.
                ' Create and add the columns and values in the data table which has been already made on the field value sources
                '
                Using computerSavedProfileDetailsTblBulkCopy As SqlBulkCopy = New SqlBulkCopy(computersavedProfilesCon)     ' SQL bulkcopy object to add get the saved profiles from data source's and add in the SQL table source with rows - values and corresponding column(with column name)
                    ' SqlBulkCopy has no column mappings here, so columns match by position. The
                    ' DataTable built in CopyComputerSavedProfiles must keep the destination
                    ' table's column order. Renaming a DataTable column alone changes nothing in
                    ' the copy.
                    computerSavedProfileDetailsTblBulkCopy.DestinationTableName = "[dbo].[" & ADConnectionManager.GetSQLTablesName & "SCPRCOMPtblSavedProfiles]"
                    ' Batches of 50 are committed one by one here too, so a failure part way keeps
                    ' the rows of the batches already sent.
                    computerSavedProfileDetailsTblBulkCopy.BatchSize = 50                  ' batch size is 50 means, if the amount of data is 100 records then it updates 50 per batch, that is 50 records get inserted at once in every 2 go
                    computerSavedProfileDetailsTblBulkCopy.WriteToServer(computerSavedProfilesDT)    ' writes the data's into the table by mentioned name with destination (table that is being created and updated with field values on the row and added column value with column name)
                End Using
            End If

            Call CloseSQLConnection(computersavedProfilesCon, False)
        Catch ex As Exception
            Call WriteToLogFile(ErrorLogFileName, Err.Number, Err.Description, MODULE_NAME, "CopyToComputerSavedProfiles", Nothing)
        Finally
            computersavedProfilesCon = Nothing
            computersavedProfilesOpen = Nothing
        End Try

        '
        ' End Try ----------------------------------------------------------------------------------
        '
    End Sub
End Class
End Namespace
