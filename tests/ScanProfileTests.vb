Imports System.Windows.Forms
Imports Hyper_V_Suite_Common
Imports HyperVSuiteDomainScanner
Imports Xunit

' 011's scan profiles over the Access stand-in (SavedProfiles.dat and Hosts.lst in a new data folder), called as the
' main program calls ScanProfile (002 mGlob.ScanProfiles: Initialize, InvokeDialog, GetSavedProfiles, GetProfileType,
' GetProfileDomainList, GetProfileComputerList; mGlob.Email: CreateProfileFromComputerList). The imports resolve the
' seed hosts through the directory stand-in (stubs/DirectoryServices), which .ci/run starts.
Public Class ScanProfileTests
    Private ReadOnly folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "hvsscan" & Guid.NewGuid.ToString("N"))
    Private ReadOnly profile As New ScanProfile

    Public Sub New()
        IO.Directory.CreateDirectory(IO.Path.Combine(folder, "Hyper-V Management Suite"))
        mGlob.CommonAppDataPath = folder
        ProductConfiguration.ConfigurationManager.ProductConfig.CommonAppPath = folder
        ProductConfiguration.ConfigurationManager.Serialize()
        ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB
        Assert.True(profile.Initialize(mGlob.CurrentPath(Nothing, True), mGlob.CurrentPath("HyperVSuiteErrorLog.Log", True), "1.0"))
        profile.Flags = ScanProfile.ScanProfileFlagsEnum.SP_FLAG_DONT_CHECK_COMPUTER_EXISTENCE
    End Sub

    ' Opens the profile dialog as the main program does and acts as the user: fill sets the new profile's controls
    ' (found by name) and clicks; message boxes are noted and answered with OK; a profile the dialog would not save is
    ' cancelled. The dialogs are disposed afterwards:
    ' Mono's finalizer of an owned form that is left undisposed lays out its finalized owner and ends the process.
    Private ReadOnly seen As New List(Of Form)
    Private saveTried As Boolean
    Private Function CreateInDialog(ByVal name As String, ByVal fill As Action(Of Form)) As List(Of String)
        Dim messages As New List(Of String)
        Dim filled As Boolean
        Dim t As New Timer With {.Interval = 300}
        AddHandler t.Tick, Sub()
                               Dim f As Form = Application.OpenForms(Application.OpenForms.Count - 1)
                               If Not seen.Contains(f) Then seen.Add(f)
                               If f.GetType().Name = "MessageBoxForm" Then
                                   messages.Add(CStr(f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f)))
                                   f.BeginInvoke(Sub() f.Controls.OfType(Of Button)().Last().PerformClick())
                               ElseIf f.GetType().Name = "ScanProfileForm" AndAlso Not filled Then
                                   filled = True
                                   f.Controls.Find("txtProfileName", True)(0).Text = name
                                   f.BeginInvoke(Sub() fill(f))
                               ElseIf f.GetType().Name = "ScanProfileForm" AndAlso saveTried AndAlso Not profile.ScanProfileExists(name) Then
                                   f.BeginInvoke(Sub() Click(f, "cmdCancel"))
                               End If
                           End Sub
        t.Start()
        Dim info As Object = Nothing
        Try
            Assert.Equal(ScanProfile.ScanProfileDialogResultEnum.spDialogResultApply, profile.InvokeDialog(ScanProfile.ScanProfileCreationDispositionEnum.spDispositionCreateNew, Nothing, info))
        Finally
            t.Dispose()
            For Each f In Enumerable.Reverse(seen)
                f.Dispose()
            Next
        End Try
        Assert.Equal(name, info.ProfileName)
        Return messages
    End Function

    Private Shared Sub Click(ByVal f As Form, ByVal button As String)
        CType(f.Controls.Find(button, True)(0), Button).PerformClick()
    End Sub

    Private Function ProfileType(ByVal name As String) As ScanProfile.ScanProfileTypeEnum
        Assert.True(profile.GetProfileType(name, ProfileType))
    End Function

    Private Function Computers(ByVal name As String, ByVal domain As String) As String()
        Dim list As Object = Nothing
        profile.GetProfileComputerList(name, domain, list, Nothing)
        Dim result = CType(list, Object()).Select(Function(c) CStr(c)).ToArray()
        Array.Sort(result)
        Return result
    End Function

    <Fact>
    Public Sub AComputerListProfileIsReadBackByDomainAndNotCreatedTwice()
        Dim hosts As Object = New Object() {"HVLAB\HV02", "CHILD\HV03", "HVLAB\HV01"}
        Assert.True(profile.CreateProfileFromComputerList("Favorites", ScanProfile.ScanProfileTypeEnum.spTypeSelectedComputerList, ScanProfile.ScanProfileCreationDispositionEnum.spDispositionCreateNew, hosts))
        ' A blank name is refused, so no nameless profile is saved beside it.
        Assert.ThrowsAny(Of Exception)(Sub() profile.CreateProfileFromComputerList(" ", ScanProfile.ScanProfileTypeEnum.spTypeSelectedComputerList, ScanProfile.ScanProfileCreationDispositionEnum.spDispositionCreateNew, hosts))
        Dim names As Object = Nothing, domains As Object = Nothing
        Assert.True(profile.GetSavedProfiles(names))
        Assert.Equal({"Favorites"}, CType(names, Object()).Select(Function(n) CStr(n)))
        Assert.Equal(ScanProfile.ScanProfileTypeEnum.spTypeSelectedComputerList, ProfileType("Favorites"))
        Assert.True(profile.GetProfileDomainList("Favorites", domains, Nothing))
        Assert.Equal({"CHILD", "HVLAB"}, CType(domains, Object()).Select(Function(d) UCase(CStr(d))).OrderBy(Function(d) d))
        Assert.Equal({"HV01", "HV02"}, Computers("Favorites", "HVLAB"))
        Assert.ThrowsAny(Of Exception)(Sub() profile.CreateProfileFromComputerList("Favorites", ScanProfile.ScanProfileTypeEnum.spTypeSelectedComputerList, ScanProfile.ScanProfileCreationDispositionEnum.spDispositionCreateNew, hosts))
    End Sub

    ' A Windows-version profile is kept as the mask of the checked versions; with "limit to domains" unchecked it
    ' is the type without domains, and the profile can be deleted again.
    <Fact>
    Public Sub AWindowsVersionProfileIsSavedFromTheDialogAndDeleted()
        Dim messages = CreateInDialog("Servers", Sub(f)
                                                     CType(f.Controls.Find("_optProfileType_1", True)(0), RadioButton).Checked = True
                                                     Dim versions = CType(f.Controls.Find("lstOSVersions", True)(0), CheckedListBox)
                                                     versions.SetItemChecked(3, True)
                                                     versions.SetItemChecked(5, True)
                                                     Click(f, "cmdOk")
                                                     saveTried = True
                                                 End Sub)
        Assert.Contains("Profile created successfully.", messages)
        Assert.Equal(ScanProfile.ScanProfileTypeEnum.spTypeGenericOSFilterWithoutDomains, ProfileType("Servers"))
        Assert.True(profile.DeleteProfile("Servers"))
        Assert.False(profile.ScanProfileExists("Servers"))
    End Sub

    ' Chooses the import profile type, picks the file through its browse button and file dialog, imports, and reads
    ' the entries (domain|host|address|status, a row each) from the ImportDialog the import shows for errors, or else
    ' from its Verify button; then saves the profile (first under the option okUnder, if given, and then under its own).
    ' A connection dialog the import opens is cancelled.
    Private Function ImportInDialog(ByVal name As String, ByVal kind As Integer, ByVal file As String, ByRef messages As List(Of String),
                                    Optional ByVal okUnder As Integer = 0) As List(Of String)
        Dim rows As New List(Of String)
        messages = CreateInDialog(name, Sub(f)
                                            CType(f.Controls.Find("_optProfileType_" & kind, True)(0), RadioButton).Checked = True
                                            Dim t As New Timer With {.Interval = 300}
                                            AddHandler t.Tick, Sub()
                                                                   Dim top As Form = Application.OpenForms(Application.OpenForms.Count - 1)
                                                                   If Not seen.Contains(top) Then seen.Add(top)
                                                                   If top.GetType().Name = "DialogForm" Then
                                                                       top.Controls.OfType(Of ComboBox)().First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = file
                                                                       top.BeginInvoke(Sub() top.Controls.OfType(Of Button)().First(Function(b) b.Text = "Open").PerformClick())
                                                                   ElseIf top.GetType().Name = "frmConnectionManager" Then
                                                                       top.BeginInvoke(Sub() top.CancelButton.PerformClick())
                                                                   ElseIf top.GetType().Name = "ImportDialog" Then
                                                                       For Each item As ListViewItem In CType(top.Controls.Find("lvwEntries", True)(0), ListView).Items
                                                                           rows.Add(String.Join("|", item.SubItems.Cast(Of ListViewItem.ListViewSubItem)().Select(Function(s) s.Text)))
                                                                       Next
                                                                       top.Close()
                                                                   End If
                                                               End Sub
                                            t.Start()
                                            Click(f, "_cmdBrowseFile_" & (kind - 2))
                                            Click(f, "_cmdImportEntries_" & (kind - 2))
                                            If rows.Count = 0 Then Click(f, "_cmdVerifyImportedList_" & (kind - 2))
                                            t.Dispose()
                                            If okUnder > 0 Then
                                                CType(f.Controls.Find("_optProfileType_" & okUnder, True)(0), RadioButton).Checked = True
                                                Click(f, "cmdOk")
                                                CType(f.Controls.Find("_optProfileType_" & kind, True)(0), RadioButton).Checked = True
                                            End If
                                            Click(f, "cmdOk")
                                            saveTried = True
                                        End Sub)
        Return rows
    End Function

    Private Sub ConnectDomains()
        For Each domain In {"HVLAB", "CHILD"}
            ADConnectionManager.SaveInConnectionTable(Nothing, domain, "hvlab.test", 0, False, domain & "\Administrator", False, "Connected", "HvLab#2024", True)
        Next
    End Sub

    ' An imported computer list: a line naming a host under the wrong domain is listed with its error, a line that is
    ' not Domain\Computer is skipped, and only the good entries are saved.
    <Fact>
    Public Sub AnImportedComputerListReportsTheBadLineAndSavesTheRest()
        Dim file = IO.Path.Combine(folder, "hosts.txt")
        IO.File.WriteAllText(file, "HVLAB\HV01" & vbLf & "CHILD\HV02" & vbLf & "not a computer entry" & vbLf & "HVLAB\HV02" & vbLf)
        ConnectDomains()
        Dim messages As List(Of String) = Nothing
        Dim rows = ImportInDialog("Imported", 2, file, messages)
        Assert.Equal(3, rows.Count)
        Assert.Equal("HVLAB|HV01||OK", rows(0))
        Assert.StartsWith("CHILD|HV02||The computer 'HV02' does not belong to 'CHILD' domain.", rows(1))
        Assert.Equal("HVLAB|HV02||OK", rows(2))
        Assert.Contains("Profile created successfully.", messages)
        Assert.Equal(ScanProfile.ScanProfileTypeEnum.spTypeImportedComputerList, ProfileType("Imported"))
        Assert.Equal({"HV01", "HV02"}, Computers("Imported", "HVLAB"))
    End Sub

    ' A computer list imported and then saved under the IP list option is not taken as the IP list: that option asks for
    ' its own import, and back under its own option the list is saved as the computer list it is.
    <Fact>
    Public Sub AnImportedComputerListIsNotSavedAsTheIPList()
        Dim file = IO.Path.Combine(folder, "hosts.txt")
        IO.File.WriteAllText(file, "HVLAB\HV01" & vbLf & "HVLAB\HV02" & vbLf)
        ConnectDomains()
        Dim messages As List(Of String) = Nothing
        Dim rows = ImportInDialog("Imported", 2, file, messages, 3)
        Assert.Equal({"HVLAB|HV01||OK", "HVLAB|HV02||OK"}, rows)
        Assert.Contains("Click 'Import' to import list of IP addresses from the selected file.", messages)
        Assert.Equal(ScanProfile.ScanProfileTypeEnum.spTypeImportedComputerList, ProfileType("Imported"))
        Assert.Equal({"HV01", "HV02"}, Computers("Imported", "HVLAB"))
    End Sub

    ' An imported IP list: each address is named by the computer it resolves back to (the seed hosts' own loopback
    ' addresses); an address of no computer, after a good one, is not listed or saved under that one's names; a line
    ' that is no address is skipped.
    <Fact>
    Public Sub AnImportedIPListNamesEachHostByItsOwnAddress()
        Dim file = IO.Path.Combine(folder, "addresses.txt")
        Dim hv01 = Net.Dns.GetHostAddresses("hv01.hvlab.test")(0).ToString(), hv03 = Net.Dns.GetHostAddresses("hv03.child.hvlab.test")(0).ToString()
        IO.File.WriteAllText(file, hv01 & vbLf & "no address" & vbLf & hv03 & vbLf & "127.0.9.9" & vbLf)
        ConnectDomains()
        Dim messages As List(Of String) = Nothing
        Dim rows = ImportInDialog("Addresses", 3, file, messages)
        Assert.Equal({"HVLAB|HV01|" & hv01 & "|OK", "CHILD|HV03|" & hv03 & "|OK"}, rows)
        Assert.Contains("Profile created successfully.", messages)
        Assert.Equal(ScanProfile.ScanProfileTypeEnum.spTypeImportedIPAddressList, ProfileType("Addresses"))
        Assert.Equal({"HV01"}, Computers("Addresses", "HVLAB"))
    End Sub
End Class
