' Manages saved user profiles on a WPF page. Each profile is a name and password handled through
' ProfileManagment and StoredCredential, plus a description kept as a row in ProfileDetails.xml
' under the Settings path. The add, edit and remove handlers change the credential store first,
' then the XML file, and then call LoadExistingProfiles. That method rebuilds the list from
' ProfileManagment.GetProfiles and looks up each description with FindDescription. Clicking a
' column header sorts through Sort, and lastHeaderClicked and lastDirection keep that sort across
' reloads. Each handler catches its own exceptions and logs them with WriteToLog.
Imports Pelvera.Windows.Management
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Media.Imaging
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports Hyper_V_Suite_Common
Namespace Pelvera.Hyper_V.UI
''' <summary>
''' Holds a name with an image, which defaults to the user icon loaded from a relative resource URI.
''' </summary>
Public Class User
    Private _img As New BitmapImage(New Uri("/Images/user.ico", UriKind.Relative))
    Private _Name As String
    Public Property Name() As String
        Get
            Return Me._Name
        End Get
        Set(ByVal value As String)
            Me._Name = value
        End Set
    End Property
    Public Property Image() As BitmapImage
        Get
            Return _img
        End Get
        Set(ByVal value As BitmapImage)
            _img = value
        End Set
    End Property
End Class
Partial Public Class pgProfileManager
    Inherits Page
    ''' <summary>
    ''' Remembers the header that was sorted last, so a second click on it reverses the order and a
    ''' reload can sort again; Nothing until the first click.
    ''' </summary>
    Private lastHeaderClicked As GridViewColumnHeader = Nothing
    Private lastDirection As ComponentModel.ListSortDirection = ListSortDirection.Ascending
    ''' <summary>
    ''' Nothing is saved unless the dialog returns OK and AddProfile reports success, so a cancelled
    ''' or rejected profile leaves the XML file untouched.
    ''' </summary>
    Private Sub AddProfile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AddProfileButton.Click
        Dim frm As frmNewUserProfile
        Dim Path As String = String.Empty
        Try
            frm = New frmNewUserProfile
            frm.ShowDialog()
            If frm.DialogResult = System.Windows.Forms.DialogResult.OK Then
                If ProfileManagment.AddProfile(frm.txtUserName.Text, frm.txtPassword.Text) = True Then
                    LoadExistingProfiles()
                    ' The credential gets the raw user name text, while the XML row below gets it
                    ' trimmed.
                    Path = System.IO.Path.Combine(Hyper_V_Suite_Common.mGlob.CurrentPath("Settings", True), "ProfileDetails.xml")
                    ' The Settings folder is created first because writing the XML file into a
                    ' missing folder would throw.
                    If System.IO.Directory.Exists(Hyper_V_Suite_Common.mGlob.CurrentPath("Settings", True)) = False Then
                        MkDir(Hyper_V_Suite_Common.mGlob.CurrentPath("Settings", True))
                    End If
                    CheckandCreateProfileSettings(Path, frm.txtUserName.Text.Trim(), frm.txtDescription.Text.Trim())
                End If
                LoadExistingProfiles()
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "pgProfileManager", "AddProfile_Click")
        End Try
    End Sub
    ''' <summary>
    ''' The prompt speaks of several profiles, but only the first selected item has its credential
    ''' and XML row removed.
    ''' </summary>
    Private Sub RemoveProfile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RemoveProfileButton.Click
        Try
            If ProfilesListView.SelectedItems.Count > 0 Then
                If MessageBox.Show("Are you sure you want to remove the selected user profile(s)?", "Remove Profile", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                    ' SelectedItems holds Object, so .Profile is resolved late at run time; the
                    ' items are the MyProfile objects built by LoadExistingProfiles.
                    Pelvera.Windows.Management.StoredCredential.Delete(ProfilesListView.SelectedItems(0).Profile, StoredCredentialType.Generic)
                    RemoveProfileDetails(ProfilesListView.SelectedItems(0).Profile, System.IO.Path.Combine(Hyper_V_Suite_Common.mGlob.CurrentPath("Settings", True), "ProfileDetails.xml"))
                    LoadExistingProfiles()
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "pgProfileManager", "RemoveProfile_Click")
        End Try
    End Sub
    ''' <summary>
    ''' Builds a fresh MyProfile collection on each call instead of editing the old one, because
    ''' MyProfile raises no change notifications.
    ''' </summary>
    Public Sub LoadExistingProfiles()
        Dim lstPeofiles As List(Of String) = New List(Of String)
        Dim count As Int32 = 0
        Dim iTotalProfiles As Int32 = 0
        Dim Description As String
        Dim lstMyProfiles As New ObservableCollection(Of MyProfile)()
        Dim objProfile As MyProfile
        Try
            ' The list is detached first so it never shows a half-built collection.
            ProfilesListView.ItemsSource = Nothing
            lstPeofiles = ProfileManagment.GetProfiles()
            iTotalProfiles = lstPeofiles.Count
            For Each profile As String In lstPeofiles
                count += 1
                Description = String.Empty
                ' FindDescription reads the XML file again for every profile, and a profile with
                ' no row there gets an empty description.
                Description = FindDescription(profile, System.IO.Path.Combine(Hyper_V_Suite_Common.mGlob.CurrentPath("Settings", True), "ProfileDetails.xml"))
                objProfile = New MyProfile
                objProfile.Profile = profile
                objProfile.Description = Description
                lstMyProfiles.Add(objProfile)
            Next
            ProfilesListView.ItemsSource = lstMyProfiles
            ' The new list is sorted again by the last header chosen.
            If lastHeaderClicked IsNot Nothing Then
                ' Sort needs ItemsSource to be set, which is why this runs only after the
                ' assignment above.
                Sort(TryCast(lastHeaderClicked.Column.Header, String), lastDirection)
            End If
            ' Remove is enabled only when at least one row exists, and the first row is selected
            ' so Edit and Remove have a target.
            If ProfilesListView.Items.Count > 0 Then
                RemoveProfileButton.IsEnabled = True
                ProfilesListView.SelectedIndex = 0
            Else
                RemoveProfileButton.IsEnabled = False
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "pgProfileManager", "LoadExistingProfiles")
        End Try
    End Sub
    ''' <summary>
    ''' If the file is missing, an empty DataSet is written to it so that the ReadXml call in
    ''' CreateProfileXMLFile always has a file to read.
    ''' </summary>
    Private Sub CheckandCreateProfileSettings(ByVal strFilePath As String, ByVal ProfileName As String, ByVal Description As String)
        Dim DS As New DataSet("NTFSSecurityAuditorProfile")
        Try
            If IO.File.Exists(strFilePath) = False Then
                DS.WriteXml(strFilePath)
            End If
            CreateProfileXMLFile(strFilePath, ProfileName, Description)
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "pgProfileManager", "CheckandCreateProfileSettings")
        Finally
            DS = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Appends one row to the profile details table. On a new file, ReadXml finds no tables, so the
    ''' "Profile Details" table is built with its two columns; otherwise the row goes into table 0,
    ''' with column 0 as the name and column 1 as the description.
    ''' </summary>
    Private Sub CreateProfileXMLFile(ByVal strFilePath As String, ByVal ProfileName As String, ByVal Description As String)
        Dim DS As New DataSet("NTFSSecurityAuditorProfile")
        Dim DT As DataTable
        Dim DR As DataRow
        Try
            DS.ReadXml(strFilePath)
            If DS.Tables.Count <= 0 Then
                DT = New DataTable("Profile Details")
                DT.Columns.Add("Profile Name")
                DT.Columns.Add("Description")
                DR = DT.NewRow()
                DR(0) = ProfileName
                DR(1) = Description
                DT.Rows.Add(DR)
                DR = Nothing
                If DS.Tables.Contains(DT.TableName) = False Then
                    DS.Tables.Add(DT)
                End If
                DT = Nothing
            Else
                DR = DS.Tables(0).NewRow
                DR(0) = ProfileName
                DR(1) = Description
                DS.Tables(0).Rows.Add(DR)
                DR = Nothing
            End If
            ' AcceptChanges marks the new row as committed before the whole DataSet is written
            ' back over the file.
            DS.AcceptChanges()
            DS.WriteXml(strFilePath)
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "pgProfileManager", "CreateProfileXMLFile")
        Finally
            DS = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Returns the description of the first row whose Profile Name matches, or an empty string when
    ''' the file, the tables or a matching row are missing. For example, a file holding the row
    ''' ("admin", "lab box") gives "lab box" for "admin". Errors are logged and also give an empty
    ''' string.
    ''' </summary>
    Public Function FindDescription(ByVal ProfileName As String, ByVal FilePath As String) As String
        Dim Description As String = String.Empty
        Dim DS As New DataSet("NTFSSecurityAuditorProfile")
        Dim dr() As DataRow
        Try
            If IO.File.Exists(FilePath) = True Then
                DS.ReadXml(FilePath)
                If DS.Tables.Count > 0 Then
                    ' The filter is built as "[Profile Name]=" followed by the result of Quotes,
                    ' so the match is on the whole column value.
                    dr = DS.Tables("Profile Details").Select("[Profile Name]=" + Quotes(ProfileName))
                    For Each drs As DataRow In dr
                        Description = drs("Description").ToString
                        Exit For
                    Next
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "pgProfileManager", "FindDescription")
        End Try
        Return Description
    End Function

    ''' <summary>
    ''' Deletes every row whose name matches and then rewrites the file, even when no row matched.
    ''' The returned string is never set, so it is always empty.
    ''' </summary>
    Public Function RemoveProfileDetails(ByVal ProfileName As String, ByVal FilePath As String) As String
        Dim Description As String = String.Empty
        Dim DS As New DataSet("NTFSSecurityAuditorProfile")
        Dim dr() As DataRow
        Try
            If IO.File.Exists(FilePath) = True Then
                DS.ReadXml(FilePath)
                If DS.Tables.Count > 0 Then
                    dr = DS.Tables("Profile Details").Select("[Profile Name]=" + Quotes(ProfileName))
                    ' Select returns an array rather than the live row collection, so removing
                    ' rows inside this loop does not disturb it.
                    For Each drs As DataRow In dr
                        DS.Tables("Profile Details").Rows.Remove(drs)
                        DS.AcceptChanges()
                    Next
                    DS.WriteXml(FilePath)
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "pgProfileManager", "RemoveProfileDetails")
        End Try
        Return Description
    End Function
    ''' <summary>
    ''' Fills the shared profile dialog with the selected profile's name, its saved password (twice,
    ''' for the confirm box) and its description, then saves by deleting and adding the profile
    ''' again.
    ''' </summary>
    Private Sub EditProfile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles EditProfileButton.Click
        Dim frm As frmNewUserProfile
        Dim Path As String = String.Empty
        Try
            If ProfilesListView.SelectedItems.Count > 0 Then
                frm = New frmNewUserProfile
                frm.txtUserName.Text = ProfilesListView.SelectedItems(0).Profile
                frm.txtPassword.Text = ProfileManagment.GetPasswordForProfile(ProfilesListView.SelectedItems(0).Profile)
                frm.txtxConfirmPassword.Text = ProfileManagment.GetPasswordForProfile(ProfilesListView.SelectedItems(0).Profile)
                frm.txtDescription.Text = FindDescription(ProfilesListView.SelectedItems(0).Profile, System.IO.Path.Combine(Hyper_V_Suite_Common.mGlob.CurrentPath("Settings", True), "ProfileDetails.xml"))
                frm.IsEdit = True
                frm.ShowDialog()
                If frm.DialogResult = System.Windows.Forms.DialogResult.OK Then
                    ' The delete uses the name in the text box after the dialog closes, not the
                    ' name that was selected, so if the name was changed the old entry is left in
                    ' place.
                    If ProfileManagment.IsProfileExists(frm.txtUserName.Text) = True Then
                        Pelvera.Windows.Management.StoredCredential.Delete(frm.txtUserName.Text, StoredCredentialType.Generic)
                        RemoveProfileDetails(frm.txtUserName.Text, System.IO.Path.Combine(Hyper_V_Suite_Common.mGlob.CurrentPath("Settings", True), "ProfileDetails.xml"))
                    End If
                    If ProfileManagment.AddProfile(frm.txtUserName.Text, frm.txtPassword.Text) = True Then
                        LoadExistingProfiles()
                        Path = System.IO.Path.Combine(Hyper_V_Suite_Common.mGlob.CurrentPath("Settings", True), "ProfileDetails.xml")
                        If System.IO.Directory.Exists(Hyper_V_Suite_Common.mGlob.CurrentPath("Settings", True)) = False Then
                            MkDir(Hyper_V_Suite_Common.mGlob.CurrentPath("Settings", True))
                        End If
                        CheckandCreateProfileSettings(Path, frm.txtUserName.Text.Trim(), frm.txtDescription.Text.Trim())
                    End If
                    LoadExistingProfiles()
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "pgProfileManager", "AddProfile_Click")
        End Try
    End Sub

    Private Sub Page_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded

    End Sub

    ''' <summary>
    ''' A new header starts ascending and each further click on the same header flips the direction.
    ''' For example, clicking Profile sorts ascending, clicking it again sorts descending, and then
    ''' clicking Description sorts ascending and clears the arrow on Profile.
    ''' </summary>
    Private Sub lstHeaderClick(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim headerClicked As GridViewColumnHeader = TryCast(e.OriginalSource, GridViewColumnHeader)
        Dim direction As ComponentModel.ListSortDirection
        If (Not headerClicked Is Nothing) Then
            ' Padding is the filler header beyond the last column, and it has no column to sort.
            If (headerClicked.Role <> GridViewColumnHeaderRole.Padding) Then

                If (headerClicked IsNot lastHeaderClicked) Then

                    direction = ListSortDirection.Ascending
                Else
                    If (lastDirection = ListSortDirection.Ascending) Then
                        direction = ListSortDirection.Descending
                    Else
                        direction = ListSortDirection.Ascending
                    End If
                End If
                ' The header text is used as the property name to sort on, so column headers must
                ' match MyProfile property names such as Profile or Description.
                Dim columnBinding As String = TryCast(headerClicked.Column.Header, String)
                Sort(columnBinding, direction)

                If (direction = ListSortDirection.Ascending) Then
                    ' The arrow templates are looked up in the page resources; if a key is
                    ' missing, TryCast gives Nothing and the header shows its default look.
                    headerClicked.Column.HeaderTemplate = TryCast(Resources("HeaderTemplateArrowUp"), DataTemplate)
                Else
                    headerClicked.Column.HeaderTemplate = TryCast(Resources("HeaderTemplateArrowDown"), DataTemplate)
                End If


                If ((Not lastHeaderClicked Is Nothing) AndAlso (lastHeaderClicked IsNot headerClicked)) Then lastHeaderClicked.Column.HeaderTemplate = Nothing

                lastHeaderClicked = headerClicked
                lastDirection = direction
            End If
        End If
    End Sub

    ''' <summary>
    ''' Clears any earlier sort descriptions so that only one key applies, then refreshes the
    ''' default view so the ListView reorders without rebuilding its items.
    ''' </summary>
    Private Sub Sort(ByVal sortBy As String, ByVal direction As ComponentModel.ListSortDirection)
        Dim dataView As ComponentModel.ICollectionView = CollectionViewSource.GetDefaultView(Me.ProfilesListView.ItemsSource)
        dataView.SortDescriptions.Clear()
        Dim sortDescription As SortDescription = New SortDescription(sortBy, direction)
        dataView.SortDescriptions.Add(sortDescription)
        dataView.Refresh()
    End Sub
End Class
''' <summary>
''' One row of the profile list, holding the credential name and its description from the XML file;
''' its plain properties raise no change events.
''' </summary>
Public Class MyProfile
    Private _Profile As String
    Private _Description As String
    Public Property Profile() As String
        Get
            Return _Profile
        End Get
        Set(ByVal Value As String)
            _Profile = Value
        End Set
    End Property
    Public Property Description() As String
        Get
            Return _Description
        End Get
        Set(ByVal Value As String)
            _Description = Value
        End Set
    End Property
End Class
End Namespace
