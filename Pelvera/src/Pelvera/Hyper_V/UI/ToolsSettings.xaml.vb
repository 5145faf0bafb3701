' Hosts the application's settings as a tab: a side list of five sections, each shown as a page in
' a frame, with Back and Next stepping through them in list order. On load the pages are filled
' from stored settings and from the shared ADConnectionManager state. OK checks the e-mail fields
' and the database choice, saves enumeration mode, database options, the startup-wizard flag and
' connection details, then asks the host to close the tab. Every navigation first runs
' ValidateEmailSettings, so a half-filled e-mail page blocks leaving it. When SQL is chosen,
' validation checks the server and starts a status-tracked process named "SQLDB", whose
' ProcessStart handler creates the database tables.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports Pelvera.Windows.Application.UI

Namespace Pelvera.Hyper_V.UI
Public Class ToolsSettings
    ''' <summary>
    ''' Host supplied to the constructor; this class uses it only to close its own tab through
    ''' CloseTab(Me.Parent) from OK and Cancel.
    ''' </summary>
    Dim actions As IActions
    Private mainWindow As New MainForm
    ''' <summary>
    ''' Each page is created once per settings tab and reused on every navigation, so values typed
    ''' on a page survive switching sections until the tab is closed.
    ''' </summary>
    Dim configSettingsPage As New pgConfigSettings
    Dim conManagerPage As New ConnectionManagerPage
    Dim profileManagerPage As New pgProfileManager
    Dim emailSettingsPage As New pgEmailSettings
    Dim sqlCredentialsPage As New pgSQLCredentials
    ''' <summary>
    ''' Passed to WriteToLog as the source of each error logged by this class, except in
    ''' SetDisplaySettings, which logs under "mGlob".
    ''' </summary>
    Public MODULE_NAME As String = Hyper_V_Suite_Common.mVariables.GStr_MsgCap & "HyperVManagementSuite-Main-frmConfigurationSettings"
    ''' <summary>
    ''' Declared WithEvents so that statusupdater_ProcessStart handles its ProcessStart event;
    ''' StartProcess with the name "SQLDB" leads to InitializeSQLDB.
    ''' </summary>
    WithEvents statusupdater As New ProcessStatusUpdater(False)
    ''' <summary>
    ''' Set to True by CreatePreliminarySQLDatabases once it has started table creation. OK then
    ''' skips that call for the rest of this tab's life, because nothing resets the flag.
    ''' </summary>
    Private databasesCreated As Boolean = False
    ''' <summary>
    ''' Assigned in SelectionChanged only when the selected entry is a StackPanel; if that panel
    ''' holds several Label children, the last one wins.
    ''' </summary>
    Dim selectedLabel As New Label

#Region "InitializeComponent"

    ''' <summary>
    ''' Builds the five section entries, binds them to the list and stores the host actions. No page
    ''' is shown yet, because nothing is selected until Loaded sets the index.
    ''' </summary>
    Public Sub New(ByVal action As IActions)

        ' This call is required by the designer.

        InitializeComponent()

        ' The order of these adds matters. Back and Next move the selection by index minus or plus
        ' one, and their Select Case blocks map each text to its neighbour, so a reordering must
        ' be made in all three places.
        Dim lstSettings As New List(Of SettingsItem)
        Dim computerItem, domainItem, databaseItem, emailItem As SettingsItem

        computerItem = New SettingsItem()
        computerItem.Text = "Computer Enumeration"
        ' Pack URIs load the icons from resources built into the Hyper-VManagementSuite assembly,
        ' not from files on disk.
        computerItem.ImageSource = New System.Windows.Media.Imaging.BitmapImage(New Uri("pack://application:,,,/Hyper-VManagementSuite;component/Images/computers.png"))
        lstSettings.Add(computerItem)

        domainItem = New SettingsItem()
        domainItem.Text = "Domain Credentials"
        domainItem.ImageSource = New System.Windows.Media.Imaging.BitmapImage(New Uri("pack://application:,,,/Hyper-VManagementSuite;component/Images/domain.png"))
        lstSettings.Add(domainItem)

        Dim profileItem As SettingsItem = New SettingsItem()
        profileItem.Text = "User Connection Profiles"
        profileItem.ImageSource = New System.Windows.Media.Imaging.BitmapImage(New Uri("pack://application:,,,/Hyper-VManagementSuite;component/Images/userprofile.png"))
        lstSettings.Add(profileItem)

        emailItem = New SettingsItem()
        emailItem.Text = "Email Settings"
        emailItem.ImageSource = New System.Windows.Media.Imaging.BitmapImage(New Uri("pack://application:,,,/Hyper-VManagementSuite;component/Images/Email.png"))
        lstSettings.Add(emailItem)

        databaseItem = New SettingsItem
        databaseItem.Text = "Database Settings"
        databaseItem.ImageSource = New System.Windows.Media.Imaging.BitmapImage(New Uri("pack://application:,,,/Hyper-VManagementSuite;component/Images/database.png"))
        lstSettings.Add(databaseItem)

        ' Binding the list does not select anything; Loaded sets SelectedIndex to 0, which raises
        ' SelectionChanged and shows the first page.
        SettingsList.ItemsSource = lstSettings

        actions = action

    End Sub
#End Region

#Region "--UI Events--"

    ''' <summary>
    ''' Maps the selected entry's text to its page, header text and description. It also sets Back
    ''' and Next visibility, hiding Back on the first entry and Next on the last, which keeps the
    ''' index arithmetic in the navigation buttons within the list.
    ''' </summary>
    Private Sub SettingsList_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles SettingsList.SelectionChanged

        ' Runs before any page switch. If the e-mail fields are partly filled or the From address
        ' fails the check, the frame is sent to the e-mail page and the handler stops, so the
        ' other steps here are skipped.
        If (Not ValidateEmailSettings()) Then
            PageFrame.Navigate(emailSettingsPage)
            HeaderLabel.Content = "E-mail Settings"
            HeaderDescription.Text = "Specify the SMTP Server name and Sender (From) e-mail address to send the generated reports through e-mail."
            Exit Sub
        End If

        Dim listItem As New System.Windows.Controls.ListViewItem
        Dim selectedItem As Object = SettingsList.SelectedItem
        ' The type is compared by its full name as a string, so only an exact StackPanel matches;
        ' the SettingsItem entries built in the constructor never enter this branch.
        If (selectedItem.GetType().ToString() = "System.Windows.Controls.StackPanel") Then
            For Each childele As Object In selectedItem.Children
                If (childele.GetType().ToString() = "System.Windows.Controls.Label") Then
                    selectedLabel = childele
                End If
            Next
        End If
        ' The .Text lookup is late bound on an Object and is compared with the exact strings given
        ' in the constructor. An entry whose text matches no case changes nothing but the focus.
        Select Case selectedItem.Text
            Case "Computer Enumeration"
                PageFrame.Navigate(configSettingsPage)
                HeaderLabel.Content = "Computer Enumeration"
                HeaderDescription.Text = "Select an option for enumerating computers in your domain. In order to automatically enumerate computers in your network, the application may be configured to use either the Computer Browser Service (uses Windows Network APIs) or your Active Directory (queries your AD for Computer Accounts)."
                ' Hidden, unlike Collapsed, keeps the button's layout space, so the other buttons
                ' do not shift as sections change.
                BackButton.Visibility = System.Windows.Visibility.Hidden
                NextButton.Visibility = System.Windows.Visibility.Visible
            Case "Domain Credentials"
                PageFrame.Navigate(conManagerPage)
                HeaderLabel.Content = "Domain Credentials"
                HeaderDescription.Text = "Manage alternate credentials for Domain / Directory Servers. The application by default uses the currently logged on user context to enumerate computers. If you want to specify alternate Domain Administrator credentials you may do so by clicking on the 'Add ' button below. Click 'Add domains from forest' option to enumerate domains from a different forest and then supply necessary credentials for the selected domain."
                BackButton.Visibility = System.Windows.Visibility.Visible
                NextButton.Visibility = System.Windows.Visibility.Visible
            Case "User Connection Profiles"
                PageFrame.Navigate(profileManagerPage)
                HeaderLabel.Content = "User Connection Profiles"
                HeaderDescription.Text = "Hyper-V Management Suite can store user credential information as user profiles for Directory Servers using Windows Stored User Name and Passwords applet. To add a user profile, click Add. To delete a user profile, click Remove."
                BackButton.Visibility = System.Windows.Visibility.Visible
                NextButton.Visibility = System.Windows.Visibility.Visible
            Case "Email Settings"
                PageFrame.Navigate(emailSettingsPage)
                HeaderLabel.Content = "E-mail Settings"
                HeaderDescription.Text = "Specify the SMTP Server name and Sender (From) e-mail address to send the generated reports through e-mail."
                BackButton.Visibility = System.Windows.Visibility.Visible
                NextButton.Visibility = System.Windows.Visibility.Visible
            Case "Database Settings"
                PageFrame.Navigate(sqlCredentialsPage)
                HeaderLabel.Content = "Database Settings"
                HeaderDescription.Text = "Select an option for storing the application data either in MS Access or SQL server. If you choose SQL server, enter a SQL server running SQL Server 2005 / 2008 / 2012 (Enterprise / Standard / Express) edition and the user credential having sufficient privileges to connect, create and delete database in the specified SQL server."
                BackButton.Visibility = System.Windows.Visibility.Visible
                NextButton.Visibility = System.Windows.Visibility.Hidden
        End Select
        ' Returns focus to the list so the arrow keys keep moving through the sections after a
        ' page has loaded.
        SettingsList.Focus()

    End Sub


#End Region

#Region "--Frame Events--"

    ''' <summary>
    ''' Fills every page from stored settings when the tab appears. The first step selects entry 0
    ''' while the e-mail boxes are still empty. ValidateEmailSettings then sees both fields empty
    ''' and returns True, so the first page is shown before the stored e-mail values are filled in.
    ''' </summary>
    Private Sub ToolsSettings_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        Dim start As String = String.Empty
        Dim end1 As String = String.Empty
        Dim NextOnStart As String = String.Empty
        Dim StrDef As String = ""

        Try
            SettingsList.SelectedIndex = 0
            ' The checkbox is ticked only when the stored value is exactly "Y". If the read
            ' reports failure, the checkbox keeps its default from the markup.
            If mGlob.GetStartupWizardSetting(NextOnStart, StrDef) Then
                StartupCheckBox.IsChecked = IIf(NextOnStart = "Y", True, False)
            End If
            ' The two values fill the server and From boxes, which ValidateEmailSettings later
            ' reads as the SMTP server and the sender address.
            mGlob.GetPreviousSettings(start, end1)
            emailSettingsPage.ServerNameTextBox.Text = start
            emailSettingsPage.ServerDescriptionTextBox.Text = end1

            profileManagerPage.LoadExistingProfiles()
            ' The domain credentials page is given the connection table held in the shared
            ' ADConnectionManager.
            conManagerPage.LoadConnection(Hyper_V_Suite_Common.ADConnectionManager.ConnectionTable)
            InitializeEnumSettings()
            ' The database branch below reads BackEndDatabase, CurrentAuthMode and
            ' SQLDatabaseCreation from ADConnectionManager after this call.
            mGlob.GetConfigOptions()
            ' Fills the user name list with the stored profiles plus the saved SQL user name and
            ' selects it. The call is made again under SQL authentication.
            LoadUserCreatedProfiles(sqlCredentialsPage.UserNameComboBox, Hyper_V_Suite_Common.ADConnectionManager.SQLServerUserName)
            ' The radio buttons mirror the saved back end. For SQL they show the server name, the
            ' auth mode and single or multiple databases. For any other back end only the MDB
            ' option is checked. An auth mode that is neither of the two values checks no auth
            ' option.
            If (Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.SQL) Then
                sqlCredentialsPage.SqlDatabaseOption.IsChecked = True
                sqlCredentialsPage.ServerNameTextBox.Text = Hyper_V_Suite_Common.ADConnectionManager.SQLServerName
                If (Hyper_V_Suite_Common.ADConnectionManager.CurrentAuthMode = Hyper_V_Suite_Common.mGlob.AuthenticationMode.WindowsAuthentication) Then
                    sqlCredentialsPage.WindowsAuthOption.IsChecked = True
                ElseIf (Hyper_V_Suite_Common.ADConnectionManager.CurrentAuthMode = Hyper_V_Suite_Common.mGlob.AuthenticationMode.SQLAuthentication) Then
                    sqlCredentialsPage.SqlAuthOption.IsChecked = True
                    LoadUserCreatedProfiles(sqlCredentialsPage.UserNameComboBox, Hyper_V_Suite_Common.ADConnectionManager.SQLServerUserName)
                End If
                ' Any value other than MultipleDB selects the single database option.
                If (Hyper_V_Suite_Common.ADConnectionManager.SQLDatabaseCreation = Hyper_V_Suite_Common.mGlob.SQLDatabaseCreation.MultipleDB) Then
                    sqlCredentialsPage.MultipleDatabaseOption.IsChecked = True
                Else
                    sqlCredentialsPage.SingleDatabaseOption.IsChecked = True
                End If
            Else
                sqlCredentialsPage.MdbDatabaseOption.IsChecked = True
            End If
        Catch ex As Exception
            ' An exception stops the remaining steps, so the pages after the failing step keep
            ' their defaults. The VB Err object carries the caught error's number and text into
            ' the log.
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "frmConfigurationSettings_Load")
        End Try
    End Sub

#End Region

#Region "--Navigation Methods--"

    ''' <summary>
    ''' Shows the previous section's page and then moves the list selection back by one. Moving the
    ''' selection raises SelectionChanged, which shows that page again and sets the button
    ''' visibility. Example: on "Email Settings" (index 3) the profile page is shown, the selection
    ''' moves to index 2, and SelectionChanged leaves both Back and Next visible.
    ''' </summary>
    Private Sub BackButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles BackButton.Click

        If (Not ValidateEmailSettings()) Then
            PageFrame.Navigate(emailSettingsPage)
            HeaderLabel.Content = "E-mail Settings"
            HeaderDescription.Text = "Specify the SMTP Server name and Sender (From) e-mail address to send the generated reports through e-mail."
            Exit Sub
        End If
        Dim selectedItem As Object = SettingsList.SelectedItem

        ' There is no case for "Computer Enumeration" because SelectionChanged hides Back on that
        ' first entry.
        Select Case selectedItem.Text
            Case "Domain Credentials"
                PageFrame.Navigate(configSettingsPage)
                HeaderLabel.Content = "Computer Enumeration"
                HeaderDescription.Text = "Select an option for enumerating computers in your domain. In order to automatically enumerate computers in your network, the application may be configured to use either the Computer Browser Service (uses Windows Network APIs) or your Active Directory (queries your AD for Computer Accounts)."
            Case "User Connection Profiles"
                PageFrame.Navigate(conManagerPage)
                HeaderLabel.Content = "Domain Credentials"
                HeaderDescription.Text = "Manage alternate credentials for Domain / Directory Servers. The application by default uses the currently logged on user context to enumerate computers. If you want to specify alternate Domain Administrator credentials you may do so by clicking on the 'Add ' button below. Click 'Add domains from forest' option to enumerate domains from a different forest and then supply necessary credentials for the selected domain."
            Case "Email Settings"
                PageFrame.Navigate(profileManagerPage)
                HeaderLabel.Content = "User Connection Profiles"
                HeaderDescription.Text = "Hyper-V Management Suite can store user credential information as user profiles for Directory Servers using Windows Stored User Name and Passwords applet. To add a user profile, click Add. To delete a user profile, click Remove."
            Case "Database Settings"
                PageFrame.Navigate(emailSettingsPage)
                HeaderLabel.Content = "E-mail Settings"
                HeaderDescription.Text = "Specify the SMTP Server name and Sender (From) e-mail address to send the generated reports through e-mail."
        End Select
        ' For example, a SelectedIndex of 4 on "Database Settings" selects item 3, "Email
        ' Settings".
        SettingsList.SelectedItem = SettingsList.Items.Item(SettingsList.SelectedIndex - 1)

    End Sub

    ''' <summary>
    ''' Mirrors BackButton_Click in the other direction. Next is hidden on "Database Settings", the
    ''' last entry, so that text has no case here.
    ''' </summary>
    Private Sub NextButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles NextButton.Click

        If (Not ValidateEmailSettings()) Then
            PageFrame.Navigate(emailSettingsPage)
            HeaderLabel.Content = "E-mail Settings"
            HeaderDescription.Text = "Specify the SMTP Server name and Sender (From) e-mail address to send the generated reports through e-mail."
            Exit Sub
        End If

        Dim selectedItem As Object = SettingsList.SelectedItem

        Select Case selectedItem.Text
            Case "Computer Enumeration"
                PageFrame.Navigate(conManagerPage)
                HeaderLabel.Content = "Domain Credentials"
                HeaderDescription.Text = "Manage alternate credentials for Domain / Directory Servers. The application by default uses the currently logged on user context to enumerate computers. If you want to specify alternate Domain Administrator credentials you may do so by clicking on the 'Add ' button below. Click 'Add domains from forest' option to enumerate domains from a different forest and then supply necessary credentials for the selected domain."
            Case "Domain Credentials"
                PageFrame.Navigate(profileManagerPage)
                HeaderLabel.Content = "User Connection Profiles"
                HeaderDescription.Text = "Hyper-V Management Suite can store user credential information as user profiles for Directory Servers using Windows Stored User Name and Passwords applet. To add a user profile, click Add. To delete a user profile, click Remove."
            Case "User Connection Profiles"
                PageFrame.Navigate(emailSettingsPage)
                HeaderLabel.Content = "E-mail Settings"
                HeaderDescription.Text = "Specify the SMTP Server name and Sender (From) e-mail address to send the generated reports through e-mail."
            Case "Email Settings"
                PageFrame.Navigate(sqlCredentialsPage)
                HeaderLabel.Content = "Database Settings"
                HeaderDescription.Text = "Select an option for storing the application data either in MS Access or SQL server. If you choose SQL server, enter a SQL server running SQL Server 2005 / 2008 / 2012 (Enterprise / Standard / Express) edition and the user credential having sufficient privileges to connect, create and delete database in the specified SQL server."
        End Select
        ' For example, SelectedIndex 0 on "Computer Enumeration" selects item 1, "Domain
        ' Credentials", and SelectionChanged then shows Back.
        SettingsList.SelectedItem = SettingsList.Items.Item(SettingsList.SelectedIndex + 1)

    End Sub

#End Region

#Region "--Button Events--"


    ''' <summary>
    ''' Saves and closes in a fixed order: e-mail check, enumeration mode, database validation,
    ''' config options, enumeration setting, startup wizard flag, SQLServerDetails.xml and
    ''' ConnectionDetails.xml. Only then is the tab closed. Any exception is logged and the tab
    ''' stays open with what was already saved.
    ''' </summary>
    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles OkButton.Click
        Try
            If (Not ValidateEmailSettings()) Then
                PageFrame.Navigate(emailSettingsPage)
                HeaderLabel.Content = "E-mail Settings"
                HeaderDescription.Text = "Specify the SMTP Server name and Sender (From) e-mail address to send the generated reports through e-mail."
                Exit Sub
            End If
            ' If neither radio is checked, EnumerationMode keeps the value that
            ' InitializeEnumSettings set during Loaded.
            If (configSettingsPage.OptNetBrowser.IsChecked = True) Then
                Hyper_V_Suite_Common.ADConnectionManager.EnumerationMode = Hyper_V_Suite_Common.mGlob.ServerEnumeration.BrowserService
            ElseIf (configSettingsPage.OptAD.IsChecked = True) Then
                Hyper_V_Suite_Common.ADConnectionManager.EnumerationMode = Hyper_V_Suite_Common.mGlob.ServerEnumeration.ActiveDirectory
            End If

            Dim databaseType As String = String.Empty
            Dim dbProcessed As Boolean = False
            ' With the MDB option checked, ValidateSQLSettings is not called here, and only the
            ' "MDB" type string reaches SetConfigOptions.
            If (sqlCredentialsPage.MdbDatabaseOption.IsChecked = True) Then
                databaseType = "MDB"
            Else
                databaseType = "SQL"
                ' A failed SQL validation shows its own message. The steps below are skipped
                ' and the tab stays open.
                If ValidateSQLSettings() Then
                    dbProcessed = False
                    ' After a successful validation BackEndDatabase is SQL, so on the first OK
                    ' CreatePreliminarySQLDatabases runs. With SQL authentication,
                    ' StartProcess("SQLDB") is then reached both in ValidateSQLSettings and in
                    ' CreatePreliminarySQLDatabases.
                    If (Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.SQL) Then
                        If Not databasesCreated Then
                            CreatePreliminarySQLDatabases()
                        End If
                    End If
                Else
                    Exit Sub
                End If


            End If
            ' Receives "MDB" or "SQL" as chosen above.
            mGlob.SetConfigOptions(databaseType)
            mGlob.SetEnumerationSetting()

            ' The checkbox state is read once, saved, and written back to the same checkbox.
            Dim showWizard As Boolean = StartupCheckBox.IsChecked
            mGlob.SetStartupWizardVisibleSetting(showWizard)
            StartupCheckBox.IsChecked = showWizard

            ' Rewrites SQLServerDetails.xml from the ADConnectionManager values that the
            ' validation and creation steps above have just updated.
            SetDisplaySettings()

            Dim strPath As String = "Settings"

            ' Resolves the Settings folder through CurrentPath("Settings", True) and writes
            ' ConnectionDetails.xml inside it.
            mGlob.WriteExistingConnection(System.IO.Path.Combine(Hyper_V_Suite_Common.mGlob.CurrentPath(strPath, True), "ConnectionDetails.xml"))

            actions.CloseTab(Me.Parent)

        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "OK_Button_Click")
        End Try

    End Sub


    ''' <summary>
    ''' Closes without saving the page values. Any earlier navigation that passed
    ''' ValidateEmailSettings with both e-mail fields filled has already stored them through
    ''' StoreConfigSettings.
    ''' </summary>
    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CancelButton.Click
        Try
            actions.CloseTab(Me.Parent)
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "Cancel_Button_Click")
        End Try
    End Sub

#End Region

#Region "--Private Methods--"
    ''' <summary>
    ''' Rewrites SQLServerDetails.xml from the shared state alone. Any back end other than MDB is
    ''' written as "SQL", Windows authentication as True, any creation mode other than SingleDB as
    ''' multiple databases (True), and DisplayModules 0 as "ShowAll", with every other value written
    ''' as "LicensedOnly".
    ''' </summary>
    Public Sub SetDisplaySettings()

        Try
            Dim strPath As String = "Settings"

            Hyper_V_Suite_Common.mGlob.CheckandCreateDatabaseSettings(System.IO.Path.Combine(Hyper_V_Suite_Common.mGlob.CurrentPath(strPath, True), "SQLServerDetails.xml"), IIf(Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB, "MDB", "SQL"), IIf(Hyper_V_Suite_Common.ADConnectionManager.CurrentAuthMode = Hyper_V_Suite_Common.mGlob.AuthenticationMode.WindowsAuthentication, True, False), Hyper_V_Suite_Common.ADConnectionManager.SQLServerName, Hyper_V_Suite_Common.ADConnectionManager.SQLServerUserName, Hyper_V_Suite_Common.ADConnectionManager.EnumerationMode, IIf(Hyper_V_Suite_Common.ADConnectionManager.SQLDatabaseCreation = Hyper_V_Suite_Common.mGlob.SQLDatabaseCreation.SingleDB, False, True), IIf(Hyper_V_Suite_Common.ADConnectionManager.DisplayModules = 0, "ShowAll", "LicensedOnly"))
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "mGlob", "SetDisplaySettings")
        End Try
    End Sub


    ''' <summary>
    ''' Fills the given combo with the stored profiles plus strUserNameToFind, selects that name,
    ''' and loads its stored password into the SQL page. The password step always reads
    ''' sqlCredentialsPage.UserNameComboBox, which is also the combo both callers here pass in.
    ''' </summary>
    Public Sub LoadUserCreatedProfiles(ByRef cboUserName As ComboBox, ByVal strUserNameToFind As String)

        Dim profileList As New List(Of String)
        Dim index As Integer = 0

        Try

            ' WPF does not allow Items.Add while ItemsSource is set. Clearing the binding first
            ' lets the code either bind an array or add the name directly when no profiles exist.
            cboUserName.ItemsSource = Nothing

            profileList = Hyper_V_Suite_Common.ProfileManagment.GetProfiles()
            ' Example: profiles {"a","b"} and name "c" bind {"a","b","c"}. Items then already
            ' contains "c", so no Add follows. With no profiles, the list stays unbound and "c" is
            ' added as the only item; an empty name is added as an empty entry.
            If (profileList.Count <> 0) Then
                If (Not profileList.Contains(strUserNameToFind)) Then
                    profileList.Add(strUserNameToFind)
                End If
                cboUserName.ItemsSource = profileList.ToArray()
            End If
            If (cboUserName.Items.Count > 0) Then
                If (Not cboUserName.Items.Contains(strUserNameToFind)) Then
                    cboUserName.Items.Add(strUserNameToFind)
                End If
            Else
                cboUserName.Items.Add(strUserNameToFind)
            End If
            If (cboUserName.Items.Count > 0) Then
                ' The names in the list are unique because of the Contains checks above, so at
                ' most one item matches and is selected.
                For Each profile As String In cboUserName.Items
                    If (profile = strUserNameToFind) Then
                        cboUserName.SelectedItem = profile
                    End If
                Next
                ' Without a SelectedValuePath, SelectedValue is the selected string itself. If a
                ' profile exists for it, its stored password fills both the password box and
                ' userPassword, the field that ValidateSQLSettings and
                ' CreatePreliminarySQLDatabases read. Otherwise only the box is cleared.
                If (Not String.IsNullOrEmpty(sqlCredentialsPage.UserNameComboBox.SelectedValue)) Then
                    If (Hyper_V_Suite_Common.ProfileManagment.IsProfileExists(sqlCredentialsPage.UserNameComboBox.SelectedValue)) Then
                        sqlCredentialsPage.PasswordInput.Password = String.Empty
                        sqlCredentialsPage.PasswordInput.Password = Hyper_V_Suite_Common.ProfileManagment.GetPasswordForProfile(sqlCredentialsPage.UserNameComboBox.SelectedValue)
                        sqlCredentialsPage.userPassword = Hyper_V_Suite_Common.ProfileManagment.GetPasswordForProfile(sqlCredentialsPage.UserNameComboBox.SelectedValue)
                    Else
                        sqlCredentialsPage.PasswordInput.Password = String.Empty
                    End If
                End If
            End If

        Catch
            ' Errors are logged and the combo is left in whatever state it had reached.
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "LoadUserCreatedProfiles")
        End Try


    End Sub

    ''' <summary>
    ''' Reads the saved enumeration mode number from SQLServerDetails.xml, stores it in
    ''' ADConnectionManager as browser service (0) or Active Directory (anything else), and checks
    ''' the matching radio. Both branches of the StartupWizard test apply the same mapping, so the
    ''' outcome depends only on [ENum].
    ''' </summary>
    Public Sub InitializeEnumSettings()

        Dim [ENum] As Integer
        Dim StartupWizard As String = String.Empty
        Dim StrDef As String = String.Empty

        Try

            mGlob.GetConfigPaneSetting(StartupWizard, StrDef)
            Dim strPath As String = "Settings"
            mGlob.FindEnumMode(System.IO.Path.Combine(Hyper_V_Suite_Common.mGlob.CurrentPath(strPath, True), "SQLServerDetails.xml"), [ENum])
            If (IIf(StartupWizard = "Y", True, False)) Then
                ' [ENum] starts at 0, so if FindEnumMode leaves it unchanged the browser service
                ' mode is chosen. A value of 1 or any other non-zero value selects Active
                ' Directory and checks OptAD.
                If ([ENum] = 0) Then
                    Hyper_V_Suite_Common.ADConnectionManager.EnumerationMode = Hyper_V_Suite_Common.mGlob.ServerEnumeration.BrowserService
                Else
                    Hyper_V_Suite_Common.ADConnectionManager.EnumerationMode = Hyper_V_Suite_Common.mGlob.ServerEnumeration.ActiveDirectory
                End If
                If (Hyper_V_Suite_Common.ADConnectionManager.EnumerationMode = Hyper_V_Suite_Common.mGlob.ServerEnumeration.BrowserService) Then
                    configSettingsPage.OptNetBrowser.IsChecked = True
                ElseIf (Hyper_V_Suite_Common.ADConnectionManager.EnumerationMode = Hyper_V_Suite_Common.mGlob.ServerEnumeration.ActiveDirectory) Then
                    configSettingsPage.OptAD.IsChecked = True
                End If
            Else
                If ([ENum] = 0) Then
                    Hyper_V_Suite_Common.ADConnectionManager.EnumerationMode = Hyper_V_Suite_Common.mGlob.ServerEnumeration.BrowserService
                Else
                    Hyper_V_Suite_Common.ADConnectionManager.EnumerationMode = Hyper_V_Suite_Common.mGlob.ServerEnumeration.ActiveDirectory
                End If
                If (Hyper_V_Suite_Common.ADConnectionManager.EnumerationMode = Hyper_V_Suite_Common.mGlob.ServerEnumeration.BrowserService) Then
                    configSettingsPage.OptNetBrowser.IsChecked = True
                ElseIf (Hyper_V_Suite_Common.ADConnectionManager.EnumerationMode = Hyper_V_Suite_Common.mGlob.ServerEnumeration.ActiveDirectory) Then
                    configSettingsPage.OptAD.IsChecked = True
                End If
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "InitializeEnumSettings")
        End Try
    End Sub

    ''' <summary>
    ''' Creates or checks the application tables for the current back end and posts progress text to
    ''' statusupdater. Each message goes through Dispatcher.Invoke, which runs it synchronously on
    ''' the control's UI thread whichever thread this method runs on.
    ''' </summary>
    Public Sub InitializeSQLDB()

        Dispatcher.Invoke(New Action(Sub()
                                         statusupdater.OnProcessStatusUpdate("Creating databases.....")
                                     End Sub))
        ' A new handler is made per call for the table checks. The SavedProfiles check below goes
        ' through mGlob's GObj_DataHandler instead.
        Dim GObj_DataHandler As New Hyper_V_Suite_Reporter_Analyzer.DataHandler

        If (Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.SQL) Then
            GObj_DataHandler.CheckSQLDBTables("DomainList")
            GObj_DataHandler.CheckSQLDBTables("DomainList")
            GObj_DataHandler.CheckSQLDBTables("Filter")
            GObj_DataHandler.CheckSQLDBTables("Schedule")
            mGlob.GObj_DataHandler.CheckSQLDBTables("SavedProfiles")
            Dispatcher.Invoke(New Action(Sub()
                                             statusupdater.OnProcessStatusUpdate("Finishing database creation.....")
                                         End Sub))
        ElseIf (Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB) Then
            ' For MDB the handler is pointed at the folder returned by CurrentPath("", True)
            ' before each database is checked.
            GObj_DataHandler.GStr_Path = Hyper_V_Suite_Common.mGlob.CurrentPath("", True)
            GObj_DataHandler.CheckDb("DomainList")
            GObj_DataHandler.CheckDb("Filter")
            GObj_DataHandler.CheckDb("Schedule")
        End If

        ' This final message is posted for every back end value, including one that matches
        ' neither branch.
        Dispatcher.Invoke(New Action(Sub()
                                         statusupdater.OnProcessStatusUpdate("Checking evaluation status.....")
                                     End Sub))
    End Sub


    ''' <summary>
    ''' Turns on the marquee display and dispatches on the process name. Only "SQLDB", started by
    ''' ValidateSQLSettings and CreatePreliminarySQLDatabases, has work here.
    ''' </summary>
    Private Sub statusupdater_ProcessStart(ByVal sender As Object, ByVal e As ProcessStartEventArgs) Handles statusupdater.ProcessStart
        statusupdater.MarqueeStyle = True
        Dim strFunctionName As String = e.ProcessName
        Select Case strFunctionName
            Case "SQLDB"
                InitializeSQLDB()
        End Select

    End Sub
#End Region

#Region "SQL Database settings"

    ''' <summary>
    ''' Does nothing unless the back end is already SQL. It then reads server, user and password
    ''' from the SQL page, sets the auth mode from the radio, rewrites the settings file, stores the
    ''' credentials as a profile, updates the shared SQL values, starts "SQLDB" and sets
    ''' databasesCreated. No return value is assigned, so the result is False; OK ignores it.
    ''' </summary>
    Public Function CreatePreliminarySQLDatabases() As Boolean

        Dim strSQLServerName As String = String.Empty
        Dim strSQLUserName As String = String.Empty
        Dim strSQLPassword As String = String.Empty
        Dim SettingsFilePath As String = String.Empty
        Dim WindowsAuth As Boolean = False

        Try
            If (Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.SQL) Then
                strSQLServerName = sqlCredentialsPage.ServerNameTextBox.Text.Trim
                strSQLUserName = sqlCredentialsPage.UserNameComboBox.Text.Trim
                ' Uses userPassword, the same value ValidateSQLSettings reads.
                strSQLPassword = sqlCredentialsPage.userPassword

                If (sqlCredentialsPage.WindowsAuthOption.IsChecked = True) Then
                    Hyper_V_Suite_Common.ADConnectionManager.CurrentAuthMode = Hyper_V_Suite_Common.mGlob.AuthenticationMode.WindowsAuthentication
                    WindowsAuth = True
                Else
                    Hyper_V_Suite_Common.ADConnectionManager.CurrentAuthMode = Hyper_V_Suite_Common.mGlob.AuthenticationMode.SQLAuthentication
                End If

                Dim strPath As String = "Settings"
                SettingsFilePath = System.IO.Path.Combine(Hyper_V_Suite_Common.mGlob.CurrentPath(strPath, True), "SQLServerDetails.xml")

                Hyper_V_Suite_Common.mGlob.CheckandCreateDatabaseSettings(SettingsFilePath, "SQL", WindowsAuth, strSQLServerName, strSQLUserName, Hyper_V_Suite_Common.ADConnectionManager.EnumerationMode, IIf(Hyper_V_Suite_Common.ADConnectionManager.SQLDatabaseCreation = Hyper_V_Suite_Common.mGlob.SQLDatabaseCreation.SingleDB, False, True), IIf(Hyper_V_Suite_Common.ADConnectionManager.DisplayModules = 0, "ShowAll", "LicensedOnly"))
                ' The credentials are stored as a profile even under Windows authentication. The
                ' password given to ADConnectionManager is then read back from the profile store,
                ' not taken from the page.
                Hyper_V_Suite_Common.ProfileManagment.AddProfile(strSQLUserName, strSQLPassword)


                Hyper_V_Suite_Common.ADConnectionManager.SQLServerName = strSQLServerName
                Hyper_V_Suite_Common.ADConnectionManager.SQLServerUserName = strSQLUserName
                Hyper_V_Suite_Common.ADConnectionManager.SQLServerUserPassword = Hyper_V_Suite_Common.ProfileManagment.GetPasswordForProfile(strSQLUserName)
                Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.SQL  'SQL
                statusupdater.StartProcess(Nothing, "SQLDB", Nothing)
                ' Set only after StartProcess returns. An exception before this point leaves the
                ' flag False, so the next OK tries again.
                databasesCreated = True
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "CreatePreliminarySQLDatabases")
        End Try
    End Function

    ''' <summary>
    ''' E-mail is optional: both fields empty is valid and nothing is stored. Both filled with an
    ''' address that passes IsValidMailAddress stores them and returns True. Otherwise a message
    ''' names the missing part, focus moves to it and the result is False. Example: server "smtp"
    ''' with an empty From gives "Enter 'From' address.".
    ''' </summary>
    Public Function ValidateEmailSettings() As Boolean
        Dim smtpServer As String = String.Empty
        Dim fromAddress As String = String.Empty
        Dim ReturnValue As Boolean = False

        Try
            smtpServer = emailSettingsPage.ServerNameTextBox.Text
            fromAddress = emailSettingsPage.ServerDescriptionTextBox.Text

            ' IsNullOrEmpty treats a value of only spaces as filled, so such a server name passes
            ' these checks.
            If (String.IsNullOrEmpty(smtpServer) AndAlso String.IsNullOrEmpty(fromAddress)) Then
                ReturnValue = True
                Return ReturnValue
            End If

            If (Not String.IsNullOrEmpty(smtpServer)) Then
                If (Not String.IsNullOrEmpty(fromAddress)) Then
                    If (IsValidMailAddress(fromAddress)) Then
                        ' Stores the settings on every successful call, including the ones made by
                        ' each list or button navigation, not only on OK.
                        mGlob.StoreConfigSettings(smtpServer, fromAddress)
                        ReturnValue = True
                    Else
                        MsgBox("Enter a valid From address in someone@example.com format.", MsgBoxStyle.Exclamation, "HyperVManagementSuite")
                    End If
                Else
                    MsgBox("Enter 'From' address.", MsgBoxStyle.Exclamation, "HyperVManagementSuite")
                    emailSettingsPage.ServerDescriptionTextBox.Focus()
                End If
            Else
                MsgBox("Enter SMTP server name.", MsgBoxStyle.Exclamation, "HyperVManagementSuite")
                emailSettingsPage.ServerNameTextBox.Focus()
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ValidateEmailSettings")
        End Try
        Return ReturnValue
    End Function
    Public Function IsValidMailAddress(ByVal EmailAddress As String) As Boolean
        Dim Temp() As String
        Dim strEmail As String
        Dim ReturnValue As Boolean = False
        ReDim Temp(-1)
        Try
            If (Not String.IsNullOrEmpty(EmailAddress)) Then
                strEmail = EmailAddress.Trim()
                If (strEmail.Contains("@")) Then
                    If (strEmail.StartsWith(".") = False) Then
                        If (strEmail.EndsWith(".") = False) Then
                            If (strEmail.Contains("..") = False) Then
                                If (strEmail.StartsWith("@") = False) Then
                                    If (strEmail.EndsWith("@") = False) Then
                                        Temp = strEmail.Split(CChar("@"))
                                        ' An upper bound of 1 or less means at most one '@'. Since
                                        ' the address contains '@' and neither starts nor ends
                                        ' with it, there are exactly two parts here, so Temp(1)
                                        ' exists.
                                        If (Temp.GetUpperBound(0) <= 1) Then
                                            If (Temp(1).Contains(".")) Then
                                                If (Not Temp(1).StartsWith("-")) Then
                                                    If (Not Temp(0).EndsWith(".")) Then
                                                        ReturnValue = True
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "IsValidMailAddress")
            ReturnValue = False
        Finally
            ' The result is assigned to the function name in Finally, so it is returned on both
            ' the normal path and the exception path.
            IsValidMailAddress = ReturnValue
        End Try
    End Function
    ''' <summary>
    ''' Branches on the SQL option. For SQL, a server name is required, and SQL authentication also
    ''' needs a user and a password. CheckSQLExistence must then succeed before the settings file
    ''' and shared state are updated and True is returned. Any other choice writes the settings as
    ''' "MDB", sets the MDB back end and returns True unless an exception occurs.
    ''' </summary>
    Public Function ValidateSQLSettings() As Boolean

        Dim strSQLServerName As String = String.Empty
        Dim strSQLUserName As String = String.Empty
        Dim isValid As Boolean = False
        Dim WindowsAuth As Boolean = False
        Dim strSQLPassword As String = String.Empty
        Dim SettingsFilePath As String = String.Empty
        Dim multipleDatabases As Boolean = False

        Try
            Dim strPath As String = "Settings"
            SettingsFilePath = System.IO.Path.Combine(Hyper_V_Suite_Common.mGlob.CurrentPath(strPath, True), "SQLServerDetails.xml")

            If (sqlCredentialsPage.SqlDatabaseOption.IsChecked = True) Then
                strSQLServerName = sqlCredentialsPage.ServerNameTextBox.Text.Trim
                strSQLUserName = sqlCredentialsPage.UserNameComboBox.Text.Trim
                ' The password comes from the page's userPassword field, which
                ' LoadUserCreatedProfiles fills from the stored profile, not straight from the
                ' password box.
                strSQLPassword = sqlCredentialsPage.userPassword
                If (sqlCredentialsPage.MultipleDatabaseOption.IsChecked = True) Then
                    multipleDatabases = True
                Else
                    multipleDatabases = False
                End If
                If (Not String.IsNullOrEmpty(strSQLServerName)) Then
                    If (sqlCredentialsPage.SqlAuthOption.IsChecked = True) Then
                        If (Not String.IsNullOrEmpty(strSQLUserName)) Then
                            If (Not String.IsNullOrEmpty(strSQLPassword)) Then

                                WindowsAuth = False

                                ' The SQL authentication branch passes 1 here and the Windows
                                ' branch below passes 0. A False result leaves isValid False
                                ' without a message from this method.
                                If (Hyper_V_Suite_Common.mGlob.CheckSQLExistence(strSQLServerName, Hyper_V_Suite_Common.ADConnectionManager.GetSQLDBName(), 1, strSQLUserName, strSQLPassword)) Then
                                    Hyper_V_Suite_Common.mGlob.CheckandCreateDatabaseSettings(SettingsFilePath, "SQL", WindowsAuth, strSQLServerName, strSQLUserName, Hyper_V_Suite_Common.ADConnectionManager.EnumerationMode, multipleDatabases, IIf(Hyper_V_Suite_Common.ADConnectionManager.DisplayModules = 0, "ShowAll", "LicensedOnly"))

                                    Hyper_V_Suite_Common.ProfileManagment.AddProfile(strSQLUserName, strSQLPassword)
                                    Hyper_V_Suite_Common.ADConnectionManager.SQLServerName = strSQLServerName
                                    Hyper_V_Suite_Common.ADConnectionManager.SQLServerUserName = strSQLUserName
                                    Hyper_V_Suite_Common.ADConnectionManager.SQLServerUserPassword = Hyper_V_Suite_Common.ProfileManagment.GetPasswordForProfile(strSQLUserName)
                                    Hyper_V_Suite_Common.ADConnectionManager.CurrentAuthMode = Hyper_V_Suite_Common.mGlob.AuthenticationMode.SQLAuthentication
                                    Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.SQL  'SQL
                                    isValid = True
                                    ' Only this SQL authentication branch starts "SQLDB" from
                                    ' here; the Windows authentication branch below does not.
                                    statusupdater.StartProcess(Nothing, "SQLDB", Nothing)
                                End If
                            Else
                                MessageBox.Show("For SQL authentication, password should not be empty.", "Invalid", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                            End If
                        Else
                            MessageBox.Show("Enter user name.", "Invalid", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                        End If
                    Else
                        ' Under Windows authentication the user name and password are still passed
                        ' to CheckSQLExistence and written to the file. No profile is stored, and
                        ' SQLServerUserName is left unchanged.
                        WindowsAuth = True


                        If (Hyper_V_Suite_Common.mGlob.CheckSQLExistence(strSQLServerName, Hyper_V_Suite_Common.ADConnectionManager.GetSQLDBName(), 0, strSQLUserName, strSQLPassword)) Then

                            Hyper_V_Suite_Common.mGlob.CheckandCreateDatabaseSettings(SettingsFilePath, "SQL", WindowsAuth, strSQLServerName, strSQLUserName, Hyper_V_Suite_Common.ADConnectionManager.EnumerationMode, multipleDatabases, IIf(Hyper_V_Suite_Common.ADConnectionManager.DisplayModules = 0, "ShowAll", "LicensedOnly"))
                            Hyper_V_Suite_Common.ADConnectionManager.SQLServerName = strSQLServerName
                            Hyper_V_Suite_Common.ADConnectionManager.CurrentAuthMode = Hyper_V_Suite_Common.mGlob.AuthenticationMode.WindowsAuthentication
                            Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.SQL  'SQL
                            isValid = True
                        End If
                    End If
                Else
                    MessageBox.Show("Enter SQL server name.", "Invalid", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                End If
            Else
                strSQLServerName = sqlCredentialsPage.ServerNameTextBox.Text.Trim
                strSQLUserName = sqlCredentialsPage.UserNameComboBox.Text.Trim
                strSQLPassword = sqlCredentialsPage.userPassword
                If (sqlCredentialsPage.MultipleDatabaseOption.IsChecked = True) Then
                    multipleDatabases = True
                Else
                    multipleDatabases = False
                End If
                If (sqlCredentialsPage.WindowsAuthOption.IsChecked = True) Then
                    WindowsAuth = True
                Else
                    WindowsAuth = False
                End If
                ' The MDB branch still writes the server, user and auth choices shown on the page
                ' into the settings file.
                Hyper_V_Suite_Common.mGlob.CheckandCreateDatabaseSettings(SettingsFilePath, "MDB", WindowsAuth, strSQLServerName, strSQLUserName, Hyper_V_Suite_Common.ADConnectionManager.EnumerationMode, multipleDatabases, IIf(Hyper_V_Suite_Common.ADConnectionManager.DisplayModules = 0, "ShowAll", "LicensedOnly"))
                Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB
                isValid = True
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ValidateSQLSettings")
        End Try

        Return isValid
    End Function


    ''' <summary>
    ''' Reads SQLServerDetails-style XML into a DataSet. It takes the rows of "SQLProfile Details"
    ''' whose SQLServerName is not empty and hands back, through the ByRef arguments, the values of
    ''' the last such row. The returned string is String.Empty in every path.
    ''' </summary>
    Function FindSQLServerDetails(ByVal strFilePath As String, ByRef strSQLServerName As String, ByRef IsWindows As Boolean, ByRef strSQLUserName As String) As String
        Dim strSQLPassword As String = String.Empty
        Dim objDataSet As New DataSet("SQLPROFILE")

        Try
            If (System.IO.File.Exists(strFilePath)) Then
                objDataSet.ReadXml(strFilePath)
                If (objDataSet.Tables.Count > 0) Then
                    ' If the file has tables but none with this name, the table lookup gives
                    ' Nothing, and the Select call raises an error that is logged.
                    Dim selectedRows() As DataRow = objDataSet.Tables("SQLProfile Details").Select("[SQLServerName]<>''")
                    For Each row As DataRow In selectedRows
                        strSQLServerName = row("SQLServerName").ToString()
                        ' The stored text is converted to Boolean. "True" or "False" converts, but
                        ' other text raises an error. The server name from the same row has
                        ' already been assigned by then.
                        IsWindows = row("SQLISWINDOWS").ToString()
                        strSQLUserName = row("SQLUserName").ToString()

                    Next
                End If
            End If

        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "FindSQLServerDetails")
        End Try

        Return strSQLPassword
    End Function


#End Region

End Class

#Region "Setting Page Data"
#End Region

End Namespace
