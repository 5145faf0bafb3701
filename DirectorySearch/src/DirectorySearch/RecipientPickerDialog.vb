' Presents a modal picker that searches a directory server over LDAP and lets the user choose one
' or more objects, handed back through RecipientObjectsInfo. On first activation, and on each Find
' or Clear, FillRecipientsListView builds a filter, reads the default naming context from rootDSE,
' configures a fresh AdSearcher and runs its StartSearch on a new thread. Each ResultFound event
' is turned into display fields and marshalled to the UI thread, where items are buffered and
' added to the list view in batches. SearchCompleted adds the remainder and re-enables the
' controls. Whether SubReportSpecification equals "AD" decides the columns, the properties read
' from each result and the fields filled on OK.
Imports System.Security.Principal
Imports System.Collections.ObjectModel
Imports Pelvera.DirectoryServices

Namespace DirectorySearch
Public Class RecipientPickerDialog

#Region " Private Variables "

    Private ServerName As String
    ''' <summary>
    ''' Passed to every DirectoryHelper.WriteToLogFile call in this form, so failures are logged
    ''' instead of shown to the user.
    ''' </summary>
    Private LogFilePath As String = Hyper_V_Suite_Common.mGlob.CurrentPath("HyperVSuiteErrorLog.Log", True)
    Private OrgName As String
    Private RecipientTypeName As String
    Private UserName As String
    Private Password As String
    ''' <summary>
    ''' Compared against "AD" throughout; any other value, including Nothing, selects the two-column
    ''' name/organizational unit layout.
    ''' </summary>
    Private SubReportSpecification As String

    ''' <summary>
    ''' Replaced only when OK is clicked with at least one selection, so on Cancel the caller still
    ''' sees whatever it assigned before showing the dialog.
    ''' </summary>
    Private RecipientObjectsInfoCollection As Collection(Of RecipientSelectionInfo)
    ''' <summary>
    ''' Set on the first Activated event so that re-activating the dialog does not start a new
    ''' enumeration.
    ''' </summary>
    Private IsLoaded As Boolean

    Private PickerDialogText As String
    Private PickerDialogDescriptionText As String

    Private ActiveDirectoryPath As String
    Private ActiveDirectoryPathFilter As String
    ''' <summary>
    ''' UI-thread buffer of pending rows; it is set back to Nothing after each flush into the list
    ''' view and at the start of each search.
    ''' </summary>
    Private searchItems() As ListViewItem

    ''' <summary>
    ''' Only the latest thread is kept; earlier threads are never joined, and the searcher's
    ''' ISThreadStoped flag is the only way they are stopped.
    ''' </summary>
    Private searchThread As Threading.Thread

    ''' <summary>
    ''' Declared WithEvents, so reassigning it moves the ResultFound and SearchCompleted handlers to
    ''' the new instance.
    ''' </summary>
    Private WithEvents bkgSearch As New AdSearcher

    ''' <summary>
    ''' The two-argument and four-argument callbacks match the two AddItemToBkgResult overloads, so
    ''' the delegate type chosen decides which overload Invoke runs.
    ''' </summary>
    Private Delegate Sub PlainResultCallback(ByVal ObjectName As String, ByVal ObjectPath As String)
    Private Delegate Sub SearchCompletedCallback()
    Private Delegate Sub AdResultCallback(ByVal ObjectName As String, ByVal ObjectDN As String, ByVal ObjectType As String, ByVal objectSid As String)

#End Region

#Region " New "
    ''' <summary>
    ''' Public Constructor
    ''' </summary>
    ''' <param name="strServerNameWithPortNo"></param>
    ''' <param name="strOrganizationName"></param>
    ''' <param name="strRecipientObjectClassName"></param>
    ''' <param name="strUserName"></param>
    ''' <param name="strPassword"></param>
    ''' <param name="lngHandle"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal strServerNameWithPortNo As String, ByVal strOrganizationName As String, ByVal strRecipientObjectClassName As String, ByVal strUserName As String, _
              ByVal strPassword As String, ByVal lngHandle As Long)
        InitializeComponent()
        ServerName = strServerNameWithPortNo
        OrgName = strOrganizationName
        RecipientTypeName = strRecipientObjectClassName
        UserName = strUserName
        Password = strPassword
    End Sub

    ''' <summary>
    ''' Used when the caller needs the AD layout, a custom title and description, or an extra
    ''' directory path with its own filter; the first constructor leaves these fields at Nothing.
    ''' </summary>
    Public Sub New(ByVal strServerNameWithPortNo As String, ByVal strOrganizationName As String, ByVal strRecipientObjectClassName As String, ByVal strUserName As String, _
             ByVal strPassword As String, ByVal strSpecification As String, ByVal strPickerDialogText As String, ByVal strPickerDialogDesc As String, ByVal lngHandle As Long, _
             Optional ByVal strAdsPath As String = Nothing, Optional ByVal strAdsPathFilter As String = Nothing)
        InitializeComponent()
        ServerName = strServerNameWithPortNo
        OrgName = strOrganizationName
        RecipientTypeName = strRecipientObjectClassName
        UserName = strUserName
        Password = strPassword
        SubReportSpecification = strSpecification
        Me.PickerDialogText = strPickerDialogText
        Me.PickerDialogDescriptionText = strPickerDialogDesc
        ActiveDirectoryPath = strAdsPath
        ActiveDirectoryPathFilter = strAdsPathFilter
    End Sub

#End Region

#Region "Properities"

    Public Property RecipientObjectsInfo() As System.Collections.ObjectModel.Collection(Of RecipientSelectionInfo)
        Get
            Return RecipientObjectsInfoCollection
        End Get
        Set(ByVal value As System.Collections.ObjectModel.Collection(Of RecipientSelectionInfo))
            RecipientObjectsInfoCollection = value
        End Set
    End Property

#End Region
#Region " OK_Button_Click "

    ''' <summary>
    ''' OK_Button_Click , on clicking the OK button list of selected items are added to the RecipientObjectsInfo collection.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OkButton.Click
        ' Nothing is changed when there is no selection; the message box is shown and the dialog
        ' stays open.
        If RecipientsListView.SelectedItems.Count > 0 Then
            Me.RecipientObjectsInfo = Nothing
            Me.RecipientObjectsInfo = New Collection(Of RecipientSelectionInfo)
            Dim itm As RecipientSelectionInfo
            Dim Item As ListViewItem
            For Each Item In RecipientsListView.SelectedItems

                itm = New RecipientSelectionInfo()
                itm.Name = Item.Text
                If Me.SubReportSpecification = "AD" Then

                    ' For AD rows, subitem 1 is the distinguished name column, subitem 2 is the
                    ' type column and Tag holds the SID string set in the four-argument
                    ' AddItemToBkgResult.
                    itm.ObjectDN = Item.SubItems(1).Text
                    itm.ObjectType = Item.SubItems(2).Text
                    itm.ObjectSid = CStr(Item.Tag)

                Else
                    ' In the non-AD layout, column 1 shows the distinguished name, which is stored
                    ' here as ObjectPath.
                    itm.ObjectPath = Item.SubItems(1).Text
                End If
                Me.RecipientObjectsInfo.Add(itm)
                itm = Nothing
            Next
            Me.DialogResult = DialogResult.OK
            ' Stops the search before closing so that no further results are invoked onto a form
            ' that is being disposed.
            Call StopSearchthreadsynchronized()
            Me.Close()

        Else
            MessageBox.Show("Select atleast one object to proceed", "Recipient Picker", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

    End Sub

#End Region

#Region " Cancel_Button_Click "

    ''' <summary>
    ''' Cancel_Button_Click ,on clicking cancel button handles thread and closes form
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CancelButton.Click
        ' The FormClosing handler also stops the search; calling it twice only sets the same flag
        ' again.
        Call StopSearchthreadsynchronized()
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

#End Region

#Region " frmPelveraSpecificationPickers_Activated "

    ''' <summary>
    ''' frmPelveraSpecificationPickers_Activated ,on form activation it will fill the listview
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub frmPelveraSpecificationPickers_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated

        If Not IsLoaded Then
            IsLoaded = True
            Me.ProgressBar.Visible = True
            ' The empty search text means the first enumeration lists every object the base filter
            ' matches.
            FillRecipientsListView(String.Empty)
        End If
    End Sub

#End Region

#Region " InitializeRecipientsListview "

    ''' <summary>
    ''' Initializes the Recipients SearchListview 
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub InitializeRecipientsListview()

        ' Runs at load and again before every search, clearing both items and columns so the
        ' layout always matches SubReportSpecification.
        With RecipientsListView
            .Items.Clear()
            .Columns.Clear()
            .View = View.Details
            .LabelEdit = False
            .HideSelection = False
            .FullRowSelect = True
            .MultiSelect = True
            ' Row icons are looked up by ImageKey: the object type in AD mode, or
            ' RecipientTypeName otherwise.
            .SmallImageList = imgListReports
            If String.Compare(SubReportSpecification, "AD") = 0 Then
                .Columns.Add("", "Name", 150)
                .Columns.Add("", "Distinguished Name", 325)
                .Columns.Add("", "Type", 175)
            Else
                .Columns.Add("", "Name", 150)
                .Columns.Add("", "Organizational Unit", 200)
            End If
        End With

    End Sub

#End Region

#Region " EnumerateRecipients "

    ''' <summary>
    ''' Function to begin the recipients selection dialog thread populates the recipients listview 
    ''' </summary>
    ''' <param name="searchText"></param>
    ''' <remarks></remarks>
    Private Sub FillRecipientsListView(ByVal searchText As String)
        Dim ldapfilter As String = String.Empty
        Dim ADSPath As String = String.Empty
        Dim rootDN As String = String.Empty
        Dim Itempath As String = String.Empty
        Dim itemType As String = String.Empty
        Dim additionalAdspathFilter As String = String.Empty
        Dim MydirectoryEntry As System.DirectoryServices.DirectoryEntry = Nothing

        Try
            ' Without an object class no filter can be built, so the method logs the problem and
            ' returns without starting a search or changing the list.
            If String.IsNullOrEmpty(RecipientTypeName) Then
                Call DirectoryHelper.WriteToLogFile("DirectoryServices", "EnumerateRecipients", "ReceipientObjectClassName can not be Empty", LogFilePath, 0)
                Exit Sub
            End If

            ' Each search uses its own searcher, so a stopped one keeps its flag set and its
            ' events no longer reach this form.
            bkgSearch = New AdSearcher
            searchItems = Nothing
            If String.Compare(SubReportSpecification, "AD") = 0 Then
                ldapfilter = DirectoryHelper.GetLDAPFilterString(RecipientTypeName, "AD")
                bkgSearch.ADSpecificaion = True
            Else
                ldapfilter = DirectoryHelper.GetLDAPFilterString(RecipientTypeName, "")
                bkgSearch.ADSpecificaion = False
            End If


            ' The additional path filter starts as the caller's filter and gets the same search
            ' clause as the main filter, but only when an additional path was supplied.
            additionalAdspathFilter = ActiveDirectoryPathFilter
            If Not String.IsNullOrEmpty(searchText) Then
                ' With "|" in the class name, the whole filter is wrapped in an AND with the
                ' search text. For example, "(A)" and "(cn=ab*)" become "(&(A)(cn=ab*))".
                If RecipientTypeName.Contains("|") Then
                    ldapfilter = ldapfilter.Insert(0, "(&")
                    ldapfilter = ldapfilter & searchText & ")"

                    If Not String.IsNullOrEmpty(ActiveDirectoryPath) Then
                        additionalAdspathFilter = additionalAdspathFilter.Insert(0, "(&")
                        additionalAdspathFilter = additionalAdspathFilter & searchText & ")"
                    End If
                Else
                    ' Otherwise the search text goes just before the filter's final character. For
                    ' example, "(&(objectClass=user))" with "(cn=ab*)" becomes
                    ' "(&(objectClass=user)(cn=ab*))".
                    ldapfilter = ldapfilter.Insert(ldapfilter.Length - 1, searchText)
                    If Not String.IsNullOrEmpty(ActiveDirectoryPath) Then
                        additionalAdspathFilter = additionalAdspathFilter.Insert(additionalAdspathFilter.Length - 1, searchText)
                    End If
                End If
            End If

            If Not String.IsNullOrEmpty(ldapfilter) Then
                ADSPath = "LDAP://" & ServerName & "/rootDSE"

                If DirectoryHelper.OpenDirectoryEntryObject(ADSPath, UserName, Password, System.DirectoryServices.AuthenticationTypes.Secure, MydirectoryEntry) Then
                    ' If the attribute is missing, the exception is caught below and logged, and
                    ' no search starts.
                    rootDN = MydirectoryEntry.Properties("defaultNamingContext")(0).ToString()

                    If Not String.IsNullOrEmpty(rootDN) Then
                        ADSPath = "LDAP://" & ServerName & "/" & rootDN

                        MydirectoryEntry.Close()

                        ' Set to Nothing after Close so that the Finally block does not close the
                        ' same entry again.
                        MydirectoryEntry = Nothing
                        With bkgSearch
                            .RootPath = ADSPath
                            .FilterString = ldapfilter
                            .AdditionalAdsPath = ActiveDirectoryPath
                            .AdditionalAdsPathFilter = additionalAdspathFilter
                            ' When UserName is empty, none of these are assigned, so bkgSearch
                            ' keeps the credentials it was created with.
                            If Not String.IsNullOrEmpty(UserName) Then
                                .UserID = UserName
                                .Password = Password
                                .IntegratedAuthentication = True
                            End If

                            ' The list, the selection label and the buffer are reset before the
                            ' new thread starts, so rows from an earlier search never mix with new
                            ' ones.
                            Me.RecipientsListView.Items.Clear()
                            Me.SelectedObjectLabel.Text = String.Empty
                            .PageSize = 1000
                            ' The AD branch of the result handler reads cn, name, ou,
                            ' distinguishedName and objectSid. The non-AD branch reads cn, name
                            ' and distinguishedName.
                            .PropertiesToLoad = New String() {"distinguishedName", "name", "cn", "ADsPath", "ou", "objectClass", "objectSid"}

                            ' Disables the search box and Find while the search runs, and turns
                            ' the Clear button into Stop.
                            Me.EnableDisableCtrls(False)
                            Call InitializeRecipientsListview()
                            ' The flag is cleared before the thread starts.
                            bkgSearch.ISThreadStoped = False
                            ' The thread runs StartSearch on this searcher instance, so a later
                            ' reassignment of bkgSearch does not affect it.
                            Me.searchThread = New Threading.Thread(AddressOf .StartSearch)

                            Me.searchThread.Start()
                        End With
                    End If
                End If
            End If
        Catch objException As Exception
            ' Any failure here is logged and swallowed. If it happens before
            ' EnableDisableCtrls(False), the controls stay enabled and no search runs.
            Call DirectoryHelper.WriteToLogFile("BrowseForReceipientsDialog", "EnumerateRecipients", objException.Message, LogFilePath, 0)
        Finally
            If MydirectoryEntry IsNot Nothing Then
                MydirectoryEntry.Close()
            End If
        End Try

    End Sub

#End Region

#Region "EnableDisableCtrls"
    ''' <summary>
    ''' Passing False puts the dialog in searching mode. Passing True restores the Clear label and
    ''' hides the progress bar but leaves ProgressLabel unchanged.
    ''' </summary>
    Private Sub EnableDisableCtrls(ByVal status As Boolean)

        SearchTextBox.Enabled = status
        FindNowButton.Enabled = status

        If Not status Then
            ' ClearButton_Click reads this caption to decide between stopping the search and
            ' clearing it.
            ClearButton.Text = "Stop"
            Me.ProgressLabel.Text = "Enumerating..."
            Me.ProgressBar.Visible = True
        Else
            ClearButton.Text = "Clear"
            Me.ProgressBar.Visible = False
        End If


    End Sub

#End Region

#Region "bkgSearch_ResultFound"
    ''' <summary>
    ''' Raised by the searcher for each entry. The UI is touched only through Invoke, which runs the
    ''' callback on the form's thread and waits for it to return.
    ''' </summary>
    Private Sub bkgSearch_ResultFound(ByVal sr As System.DirectoryServices.SearchResult) Handles bkgSearch.ResultFound

        Dim itm As New ListViewItem
        Dim displayName As String = String.Empty
        Dim objectPath As String = String.Empty
        Dim ObjectDN As String = String.Empty
        Dim ObjectType As String = String.Empty
        Dim SchemaClass As String
        Dim objectSid As String = Nothing
        Dim sidBytes As Byte()
        sidBytes = Nothing
        If String.Compare(SubReportSpecification, "AD") = 0 Then

            ' An entry with cn is treated as a named object that may carry a SID. An entry with
            ' only ou is treated as an organizational unit and gets an empty SID.
            If sr.Properties.Contains("cn") And sr.Properties.Contains("distinguishedName") Then

                If sr.Properties.Contains("objectSid") Then
                    sidBytes = CType(sr.Properties("objectSid")(0), Byte())

                Else
                    sidBytes = Nothing
                End If
                ' The name attribute is used only when cn is present but empty.
                If Not String.IsNullOrEmpty(sr.Properties("cn")(0).ToString) Then
                    displayName = sr.Properties("cn")(0).ToString

                Else
                    displayName = sr.Properties("name")(0).ToString
                End If
            ElseIf sr.Properties.Contains("ou") And sr.Properties.Contains("distinguishedName") Then
                sidBytes = Nothing

                If Not String.IsNullOrEmpty(sr.Properties("ou")(0).ToString) Then
                    displayName = sr.Properties("ou")(0).ToString

                Else
                    displayName = sr.Properties("name")(0).ToString
                End If
            End If
            objectSid = GetSid(sidBytes)
            ObjectDN = sr.Properties("distinguishedName")(0).ToString

            ' Opens a DirectoryEntry for the result to read its schema class. The capitalized
            ' class name becomes both the Type column and the row's image key.
            SchemaClass = sr.GetDirectoryEntry().SchemaClassName.ToString()
            ObjectType = DirectoryHelper.ConvertFirstLetterToCapital(SchemaClass)
            Dim del As New AdResultCallback(AddressOf AddItemToBkgResult)
            Invoke(del, displayName, ObjectDN, ObjectType, objectSid)
        Else
            ' In non-AD mode, entries without both cn and distinguishedName are skipped and no row
            ' is added.
            If sr.Properties.Contains("cn") And sr.Properties.Contains("distinguishedName") Then
                If Not String.IsNullOrEmpty(sr.Properties("cn")(0).ToString) Then
                    displayName = sr.Properties("cn")(0).ToString

                Else
                    displayName = sr.Properties("name")(0).ToString
                End If
                objectPath = sr.Properties("distinguishedName")(0).ToString
                Dim del As New PlainResultCallback(AddressOf AddItemToBkgResult)
                Invoke(del, displayName, objectPath)
            End If
        End If

    End Sub

#End Region

#Region "GetSid"
    ''' <summary>
    ''' returns a string that is equivalent to the object SID in the Active Directory
    ''' </summary>
    ''' <param name="sidBytes"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetSid(ByRef sidBytes() As Byte) As String
        ' Converts the binary objectSid through SecurityIdentifier, whose ToString gives the
        ' "S-1-..." string form. Missing bytes give an empty string, which is stored as the row
        ' Tag.
        Dim objSecurityID As Object
        If sidBytes IsNot Nothing Then
            objSecurityID = New SecurityIdentifier(sidBytes, 0)
            Return (objSecurityID.ToString)
        Else
            Return String.Empty
        End If

    End Function

#End Region

#Region "AddItemToBkgResult - for receipients picker dialog"
    ''' <summary>
    ''' Synchronized delegate AddItemToBkgResult 
    ''' </summary>
    ''' <param name="ObjectName"></param>
    ''' <param name="ObjectPath"></param>
    ''' <remarks></remarks>
    Private Sub AddItemToBkgResult(ByVal ObjectName As String, ByVal ObjectPath As String)

        Dim itm As New ListViewItem
        ' The first result creates a one-slot array. Later results grow it by one with ReDim
        ' Preserve, copying the array on each add.
        If searchItems Is Nothing Then
            ReDim Preserve searchItems(0)
            itm.Text = ObjectName
            itm.ImageKey = RecipientTypeName
            itm.SubItems.Add(ObjectPath)
            searchItems(searchItems.GetUpperBound(0)) = itm
        Else
            ReDim Preserve searchItems(searchItems.GetUpperBound(0) + 1)
            itm.Text = ObjectName
            itm.ImageKey = RecipientTypeName
            itm.SubItems.Add(ObjectPath)
            searchItems(searchItems.GetUpperBound(0)) = itm
            ' An upper bound of 299 means 300 buffered rows, so rows are added to the list view
            ' 300 at a time, updating the count label with each batch.
            If searchItems.GetUpperBound(0) >= 299 Then
                RecipientsListView.Items.AddRange(searchItems)
                Me.ProgressLabel.Text = CStr(RecipientsListView.Items.Count) & " object(s) found."
                searchItems = Nothing
            End If
        End If
        itm = Nothing
    End Sub

#End Region

#Region "bkgSearchCompleted"
    ''' <summary>
    ''' Runs on the UI thread, either through Invoke from SearchCompleted or directly when Stop is
    ''' clicked. It adds whatever is still buffered, since fewer than 300 rows are never flushed by
    ''' the add callbacks.
    ''' </summary>
    Private Sub bkgSearchCompleted()
        Me.ProgressBar.Visible = False
        If Not searchItems Is Nothing Then
            RecipientsListView.Items.AddRange(searchItems)
            Me.ProgressLabel.Text = CStr(RecipientsListView.Items.Count) & " object(s) found."
            searchItems = Nothing
        End If

        ' An empty result shows the no-data label and blanks the count. Otherwise the first row is
        ' selected, which fires SelectedIndexChanged and enables OK.
        If RecipientsListView.Items.Count = 0 Then
            NoDataLabel.Visible = True
            NoDataLabel.BringToFront()

            Me.ProgressLabel.Text = String.Empty
        Else
            RecipientsListView.Items(0).Selected = True
            NoDataLabel.Visible = False
            NoDataLabel.SendToBack()

        End If
        EnableDisableCtrls(True)
    End Sub

#End Region

#Region "AddItemToBkgResult - for receipients picker dialog"
    ''' <summary>
    ''' Synchronized delegate AddItemToBkgResult 
    ''' </summary>
    ''' <param name="ObjectName"></param>
    ''' <param name="ObjectDN"></param>
    ''' <param name="ObjectType"></param>
    ''' <param name="objectSid"></param>
    ''' <remarks></remarks>
    Private Sub AddItemToBkgResult(ByVal ObjectName As String, ByVal ObjectDN As String, ByVal ObjectType As String, ByVal objectSid As String)
        ' Same batching as the two-argument overload, but each row also carries the SID in Tag and
        ' the object type as a second column and image key.
        Dim itm As New ListViewItem

        If searchItems Is Nothing Then
            ReDim Preserve searchItems(0)
            itm.Text = ObjectName
            itm.Tag = objectSid
            itm.ImageKey = ObjectType
            itm.SubItems.Add(ObjectDN)
            itm.SubItems.Add(ObjectType)
            searchItems(searchItems.GetUpperBound(0)) = itm
        Else
            ReDim Preserve searchItems(searchItems.GetUpperBound(0) + 1)
            itm.Text = ObjectName
            itm.Tag = objectSid
            itm.ImageKey = ObjectType
            itm.SubItems.Add(ObjectDN)
            itm.SubItems.Add(ObjectType)
            searchItems(searchItems.GetUpperBound(0)) = itm
            ' The flush happens only on the add that fills the 300th slot; the completion handler
            ' picks up any remainder.
            If searchItems.GetUpperBound(0) >= 299 Then
                RecipientsListView.Items.AddRange(searchItems)
                Me.ProgressLabel.Text = CStr(RecipientsListView.Items.Count) & " object(s) found."
                searchItems = Nothing
            End If
        End If
        itm = Nothing
    End Sub

#End Region

#Region "frmPelveraSpecificationPickers_Closing"
    ''' <summary>
    ''' Runs for OK, Cancel and the window's close box alike, so every way out of the dialog stops
    ''' the search.
    ''' </summary>
    Private Sub frmPelveraSpecificationPickers_Closing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        Call StopSearchthreadsynchronized()
    End Sub

#End Region

#Region "frmPelveraSpecificationPickers_Load"
    Private Sub frmPelveraSpecificationPickers_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The custom title and description apply only in AD mode and only when a title was given.
        ' An empty description still replaces the label when a title is set.
        If String.Compare(SubReportSpecification, "AD") = 0 Then
            If Not String.IsNullOrEmpty(Me.PickerDialogText) Then
                Me.Text = Me.PickerDialogText
                Me.DescriptionLabel.Text = Me.PickerDialogDescriptionText
            End If
        End If
        InitializeRecipientsListview()

    End Sub

#End Region

#Region "RecipientsListview_SelectedIndexChanged"
    Private Sub RecipientsListview_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles RecipientsListView.SelectedIndexChanged

        SelectedObjectLabel.Text = RecipientsListView.SelectedItems.Count & " object(s) selected."
        ' OK stays disabled until something is selected, which matches the empty-selection check
        ' in OK_Button_Click.
        OkButton.Enabled = (RecipientsListView.SelectedItems.Count > 0)

    End Sub

#End Region

#Region "bkgSearch_SearchCompleted"
    ''' <summary>
    ''' Raised by the searcher and marshalled to bkgSearchCompleted through Invoke, because it
    ''' updates controls.
    ''' </summary>
    Private Sub bkgSearch_SearchCompleted() Handles bkgSearch.SearchCompleted
        Dim del As New SearchCompletedCallback(AddressOf bkgSearchCompleted)
        Invoke(del)
    End Sub

#End Region

#Region "FindNowButton_Click"
    Private Sub FindNowButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FindNowButton.Click
        Dim searchText As String = String.Empty
        ' Stops any running search before starting a new one. The old searcher keeps its stop flag
        ' set after bkgSearch is replaced.
        Call StopSearchthreadsynchronized()

        NoDataLabel.Visible = False
        If Not String.IsNullOrEmpty(SearchTextBox.Text) Then
            ' Backslash is escaped first so that the "\28" and "\29" escapes added next are not
            ' escaped again. For example, "a(b" becomes "(cn=a\28b*)". A box of only spaces trims
            ' to "(cn=*)".
            searchText = "(cn=" & SearchTextBox.Text.Trim.Replace("\", "\5c").Replace("(", "\28").Replace(")", "\29").Replace(ChrW(0), "\00") & "*)"

            Me.ProgressBar.Visible = True
        End If

        ' An empty box passes an empty string, which lists everything again just like the first
        ' enumeration.
        Call FillRecipientsListView(searchText)


    End Sub

#End Region

#Region "SearchTextbox_KeyPress"


    Private Sub SearchTextbox_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles SearchTextBox.KeyPress
        ' Pressing Enter in the search box runs the same path as clicking Find Now.
        If e.KeyChar = Chr(13) Then
            Call FindNowButton_Click(FindNowButton, New System.EventArgs)
        End If


    End Sub

#End Region

#Region "ClearButton_Click"

    Private Sub ClearButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ClearButton.Click
        ' While searching, the button reads "Stop": it stops the search and adds the rows already
        ' buffered. Otherwise it empties the box and runs an unfiltered search.
        If ClearButton.Text.ToLower = "Stop".ToLower Then
            Call StopSearchthreadsynchronized()
            bkgSearchCompleted()
            Call EnableDisableCtrls(True)
        Else
            SearchTextBox.Clear()
            Call FindNowButton_Click(FindNowButton, New System.EventArgs)
        End If

    End Sub

#End Region

#Region "StopSearchthreadsynchronized"
    Private Sub StopSearchthreadsynchronized()
        ' Only signals the searcher through its flag; the thread is neither joined nor aborted,
        ' and this method returns at once.
        bkgSearch.ISThreadStoped = True
    End Sub

#End Region

End Class
End Namespace
