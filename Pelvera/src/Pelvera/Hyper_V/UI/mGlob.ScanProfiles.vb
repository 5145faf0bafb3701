' Helpers that connect the UI to the ScanProfile component. They add root nodes to a tree view,
' look up a profile's type, save a profile's computer list into a table, and show the profile
' dialogs, then refresh a profiles combo afterwards. Every ScanProfile-based function creates a
' new ScanProfile and calls Initialize with the application path, the error log path and "1.0"
' before any other call; if Initialize fails, the function returns its preset default. The two
' save functions run the same chain: zap the profile's rows, get its type, get its computer list,
' then append one row per host. Errors are logged through WriteToLog and then fall through to the
' ExitProcedure cleanup.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports Hyper_V_Suite_Common
Imports HyperVSuiteDomainScanner

Namespace Pelvera.Hyper_V.UI
Partial Public Module mGlob

    '#######################################################################################################
    'Purpose        :   This Function adds the root nodes to the treeview
    'Arguments      :   1.Treeview Object
    '                   2.Internal resource name
    '                   3.Root node reference
    '                   4.Node ImageKey
    'Return Value   :   Boolean
    'Added on       :   30-07-2009
    '#######################################################################################################
    Public Function AddRootTreeNode(ByRef objTreeview As TreeView, strInternalResourceName As String, ByRef RootNodeReference As TreeNode, Optional strNodeImage As String = "net") As Boolean
        On Error GoTo error_handler

        ' The ByRef output is reset first, so a caller passing a null tree view or a blank name
        ' gets Nothing back along with False.
        RootNodeReference = Nothing
        AddRootTreeNode = False

        ' And does not short-circuit, so both tests run; neither depends on the other, so a null
        ' tree view is still safe here.
        If Not objTreeview Is Nothing And Not ISEmpty(Trim(strInternalResourceName)) Then
            ' The comparison ignores case. "configurations" gets the label "Enterprise -
            ' VMCONFIGURATIONS", while e.g. "hosts" gets "Enterprise - HOSTS".
            If VB.UCase(strInternalResourceName) = VB.UCase("Configurations") Then
                ' The node key is empty and the same image is used for normal and selected states,
                ' so callers must keep the returned RootNodeReference rather than look the node up
                ' by key.
                RootNodeReference = objTreeview.Nodes.Add("", "Enterprise - " & VB.UCase("VMConfigurations"), strNodeImage, strNodeImage)
            Else
                RootNodeReference = objTreeview.Nodes.Add("", "Enterprise - " & VB.UCase(strInternalResourceName), strNodeImage, strNodeImage)
            End If

            AddRootTreeNode = True
        End If

        Exit Function
error_handler:
        WriteToLog(Err.Number, Err.Description, "HyperVManagementSuite-mMain", "AddRootTreeNode")
        AddRootTreeNode = False
    End Function

    ''' <summary>
    ''' Returns True only if the profile store initializes and reports a type; on any failure
    ''' ProfileType stays spTypeUnknown.
    ''' </summary>
    Public Function GetScanProfileType(strProfileName As String, ByRef ProfileType As ScanProfileTypeEnum) As Boolean
        On Error GoTo error_handler

        Dim objScanProfile As ScanProfile

        ProfileType = ScanProfileTypeEnum.spTypeUnknown
        GetScanProfileType = False

        objScanProfile = New ScanProfile

        ' Initialize must succeed before GetProfileType is called; otherwise the preset False and
        ' spTypeUnknown are what the caller sees.
        If objScanProfile.Initialize(CurrentPath(Nothing, True), CurrentPath("HyperVSuiteErrorLog.Log", True), "1.0") = True Then
            GetScanProfileType = objScanProfile.GetProfileType(strProfileName, ProfileType)
        End If
ExitProcedure:
        objScanProfile = Nothing
        Exit Function
error_handler:
        WriteToLog(Err.Number, Err.Description, "HyperVManagementSuite-mMain", "GetScanProfileType")
        ' Resuming at ExitProcedure clears the error and returns whatever GetScanProfileType held,
        ' which is False unless GetProfileType had already returned.
        Resume ExitProcedure
    End Function

    ''' <summary>
    ''' Rebuilds the Access-side tblProfileComputerList rows for one profile through ADODB late
    ''' binding. Returns True only after the insert loop completes; a blank profile name returns
    ''' False without touching the table.
    ''' </summary>
    Public Function SaveComputerListForScanProfile(strDatabaseName As String, strProfileName As String, strDomainName As String) As Boolean
        On Error GoTo error_handler

        Dim iProfileType As ScanProfileTypeEnum
        ' Only the last name carries the type, but in VB.NET all three variables are declared As
        ' Object, so recordset calls below are late-bound.
        Dim oComputerList, objConnection, objRecordSet As Object
        Dim strComputerName As String

        oComputerList = Nothing
        objConnection = Nothing
        objRecordSet = Nothing

        SaveComputerListForScanProfile = False

        ' A fresh list is passed to GetComputerListForScanProfile to be filled with host names.
        oComputerList = New List(Of String)

        If Not ISEmpty(Trim(strProfileName)) Then
            ' zap runs before the type and computer-list lookups, so it runs even when those
            ' lookups or the insert later fail.
            zap("tblProfileComputerList", strDatabaseName, "[Profile Name] = " & Quotes(strProfileName))

            If GetScanProfileType(strProfileName, iProfileType) = True Then
                If GetComputerListForScanProfile(strProfileName, strDomainName, oComputerList, Nothing) = True Then
                    If Not IsNothing(oComputerList) Then
                        objConnection = CreateObject("ADODB.Connection")

                        If OpenConnection(objConnection, strDatabaseName) = True Then
                            objRecordSet = CreateObject("ADODB.Recordset")

                            ' The WHERE 1=2 filter returns no rows. The recordset is opened only
                            ' as an empty, updatable client-side target for AddNew.
                            If OpenRecordSet(objRecordSet, "SELECT * FROM tblProfileComputerList WHERE 1=2", _
                                             objConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient) = True Then
                                ' Each list entry becomes its own row stamped with the same
                                ' profile name, type and domain. An empty list inserts nothing,
                                ' yet the function still returns True.
                                For Each strComputerName In oComputerList
                                    objRecordSet.AddNew()
                                    objRecordSet("Profile Name") = strProfileName
                                    objRecordSet("Profile Type") = iProfileType
                                    objRecordSet("Domain Name") = strDomainName
                                    objRecordSet("Host Name") = strComputerName
                                    objRecordSet.Update()
                                Next

                                SaveComputerListForScanProfile = True

                                CloseRecordSet(objRecordSet, True)
                            End If

                            CloseConnection(objConnection)
                        End If
                    End If
                End If
            End If
        End If
ExitProcedure:
        ' These checks close any recordset or connection that is still set. This covers the error
        ' path, where the normal close calls inside the If blocks were skipped.
        If Not objRecordSet Is Nothing Then
            CloseRecordSet(objRecordSet, True)
        End If

        If Not objConnection Is Nothing Then
            CloseConnection(objConnection)
        End If

        If Not oComputerList Is Nothing Then
            oComputerList = Nothing
        End If

        Exit Function
error_handler:
        WriteToLog(Err.Number, Err.Description, "HyperVManagementSuite-mMain", "SaveComputerListForScanProfile")
        Resume ExitProcedure
    End Function
    '##############################################################################################################
    'Purpose: To save the computer list which come under the scan profile.
    '   Argument: strProfileName   :  Profile name
    '      --> strDomainName       :  Domain name
    ' Returns: Boolean: True if success
    '         False if fails
    '##############################################################################################################
    Public Function SaveComputerListForScanProfileSQL(ByVal strDatabaseName As String, _
                ByVal strProfileName As String, ByVal strDomainName As String, ByVal StrResName As String) As Boolean
        ' Same flow as the Access version, but it uses the Ex connection helpers and a table whose
        ' name is prefixed per resource.
        On Error GoTo error_handler

        Dim iProfileType As ScanProfileTypeEnum
        Dim oComputerList, objConnection, objRecordSet As Object
        Dim strComputerName As String

        oComputerList = Nothing
        objConnection = Nothing
        objRecordSet = Nothing

        SaveComputerListForScanProfileSQL = False

        oComputerList = New List(Of String)

        If Not ISEmpty(Trim(strProfileName)) Then
            ' The table name is the SQL table prefix, then StrResName, then
            ' tblProfileComputerList, all in one bracket. For example, prefix "X" and resource "Y"
            ' give [XYtblProfileComputerList]. The same name is rebuilt in the SELECT below, so
            ' the two must stay in step.
            zapSQLTable("[" + ADConnectionManager.GetSQLTablesName + StrResName + "tblProfileComputerList]", strDatabaseName, "[Profile Name] = " + Quotes(strProfileName))

            If GetScanProfileType(strProfileName, iProfileType) = True Then
                If GetComputerListForScanProfile(strProfileName, strDomainName, oComputerList, Nothing) = True Then
                    If Not IsNothing(oComputerList) Then
                        If OpenDBConnectionEx(objConnection, strDatabaseName) = True Then
                            ' OpenRecordsetEx receives the connection opened above plus the
                            ' empty-result query. Rows are appended exactly as in the Access
                            ' version.
                            If OpenRecordsetEx(objConnection, objRecordSet, _
                                               "SELECT * FROM [" + ADConnectionManager.GetSQLTablesName + StrResName + "tblProfileComputerList] WHERE 1=2") = True Then
                                For Each strComputerName In oComputerList
                                    objRecordSet.AddNew()
                                    objRecordSet("Profile Name") = strProfileName
                                    objRecordSet("Profile Type") = iProfileType
                                    objRecordSet("Domain Name") = strDomainName
                                    objRecordSet("Host Name") = strComputerName
                                    objRecordSet.Update()
                                Next

                                SaveComputerListForScanProfileSQL = True

                                CloseRecordSetEx(objRecordSet)
                            End If

                            CloseDBConnectionEx(objConnection)
                        End If
                    End If
                End If
            End If
        End If
ExitProcedure:
        ' Cleanup mirrors the Access version, using the Ex close helpers instead.
        If Not objRecordSet Is Nothing Then
            CloseRecordSetEx(objRecordSet)
        End If

        If Not objConnection Is Nothing Then
            CloseDBConnectionEx(objConnection)
        End If

        If Not oComputerList Is Nothing Then
            oComputerList = Nothing
        End If

        Exit Function
error_handler:
        WriteToLog(Err.Number, Err.Description, "HyperVManagementSuite-mMain", "SaveComputerListForScanProfileSQL")
        Resume ExitProcedure
    End Function
    ''' <summary>
    ''' Returns spDialogResultCancel unless Initialize succeeds and InvokeDialog returns a result.
    ''' varProfileInfo is passed straight through, so the dialog fills it for the caller.
    ''' </summary>
    Public Function ShowScanProfileDialog(creationDisposition As ScanProfileCreationDispositionEnum, _
    strProfileName As String, ByRef varProfileInfo As Object, _
    Optional spFlags As Integer = 1) _
    As ScanProfileDialogResultEnum

        On Error GoTo error_handler

        Dim objScanProfile As ScanProfile

        ShowScanProfileDialog = ScanProfileDialogResultEnum.spDialogResultCancel

        objScanProfile = New ScanProfile

        If objScanProfile.Initialize(CurrentPath(Nothing, True), CurrentPath("HyperVSuiteErrorLog.Log", True), "1.0") = True Then
            ' Flags must be set before InvokeDialog, since the dialog is invoked on this same
            ' instance.
            objScanProfile.Flags = spFlags

            ShowScanProfileDialog = objScanProfile.InvokeDialog(creationDisposition, strProfileName, varProfileInfo)
        End If
ExitProcedure:
        Exit Function
error_handler:
        WriteToLog(Err.Number, Err.Description, "HyperVManagementSuite-mMain", "ShowScanProfileDialog")
        Resume ExitProcedure
    End Function


    Public Function ShowProfileManagerDialog(dialogButtons As ScanProfileDialogStyleEnum, _
        ByRef varProfileInfo As Object, Optional ByVal spFlags As Integer = 1) As ScanProfileDialogResultEnum

        On Error GoTo error_handler

        Dim objScanProfile As ScanProfile

        ShowProfileManagerDialog = ScanProfileDialogResultEnum.spDialogResultCancel

        objScanProfile = New ScanProfile

        If objScanProfile.Initialize(CurrentPath(Nothing, True), CurrentPath("HyperVSuiteErrorLog.Log", True), "1.0") = True Then
            objScanProfile.ProfileDialogButtons = dialogButtons
            objScanProfile.Flags = spFlags

            ' With a SQL backend, the global setting is switched to MDB only for the second
            ' Initialize, then restored. ScanProfile therefore picks up MDB while the rest of the
            ' application keeps seeing SQL.
            If ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
                ADConnectionManager.BackEndDatabase = DatabaseOption.MDB
                'Firing Initialize of ScanProfile class just to refresh the DBType variable of ScanProfile class
                objScanProfile.Initialize(CurrentPath(Nothing, True), CurrentPath("HyperVSuiteErrorLog.Log", True), "1.0")
                ADConnectionManager.BackEndDatabase = DatabaseOption.SQL
            End If

            ' The result and varProfileInfo come from the manager dialog. Any earlier failure
            ' leaves the preset Cancel.
            ShowProfileManagerDialog = objScanProfile.ShowProfileMgrDialog(varProfileInfo)
        End If
ExitProcedure:
        Exit Function
error_handler:
        WriteToLog(Err.Number, Err.Description, "HyperVManagementSuite-mMain", "ShowProfileManagerDialog")
        Resume ExitProcedure
    End Function

    ''' <summary>
    ''' "IsMissing" is a sentinel default for the optional strings, letting the function tell an
    ''' omitted argument from a real one. Returns True when the applied profile changed, or when the
    ''' combo had to fall back to its first item.
    ''' </summary>
    Public Function InvokeScanProfileMgr(dialogButtons As ScanProfileDialogStyleEnum, ByRef dialogResult As ScanProfileDialogResultEnum, _
                            Optional ByRef objProfilesCombo As ComboBox = Nothing, _
                            Optional ByVal strCurrentlyAppliedProfileName As String = "IsMissing", _
                            Optional ByRef varNewlyAppliedProfileName As String = "IsMissing") As Boolean

        On Error GoTo error_handler

        Dim objProfileInfo As Object
        Dim blnProfileApplied As Boolean

        objProfileInfo = Nothing
        blnProfileApplied = False

        ' A supplied output variable is cleared first, so a Cancel or Close leaves it empty rather
        ' than holding a stale name.
        If varNewlyAppliedProfileName <> "IsMissing" Then
            varNewlyAppliedProfileName = vbNullString
        End If


        dialogResult = ShowProfileManagerDialog(dialogButtons, objProfileInfo)

        If dialogResult = ScanProfileDialogResultEnum.spDialogResultApply Then
            If varNewlyAppliedProfileName <> "IsMissing" Then
                ' objProfileInfo is late-bound, so ProfileName and IsDirty are resolved at run
                ' time on whatever the dialog returned.
                varNewlyAppliedProfileName = objProfileInfo.ProfileName
            End If

            ' Apply counts as a change only when the returned profile reports IsDirty, not just
            ' because Apply was pressed.
            blnProfileApplied = objProfileInfo.IsDirty
        End If

        ' The combo is reloaded whatever the dialog result was, because profiles may have been
        ' added or deleted in the manager.
        If Not objProfilesCombo Is Nothing Then
            'The following is
            'to populate the profiles combo after a certain action from the Profile Manager Dilog.

            LoadSavedProfiles(objProfilesCombo)

            If blnProfileApplied Then
                objProfilesCombo.Text = objProfileInfo.ProfileName
            Else
                ' With no current profile name, the combo is left as LoadSavedProfiles set it.
                If ISEmpty(Trim(strCurrentlyAppliedProfileName)) = False Then
                    If IsItemPresentInList(objProfilesCombo, strCurrentlyAppliedProfileName, Nothing) = False Then
                        'this case happens when the profile found in the combo previously, was deleted from the profile manager dialog.

                        objProfilesCombo.SelectedIndex = 0
                        ' Falling back to the first item is reported as an applied change, so the
                        ' caller re-reads the selection. If the reloaded combo is empty, setting
                        ' SelectedIndex to 0 raises ArgumentOutOfRangeException; the error is
                        ' logged and False is returned, because this flag is not yet set.
                        blnProfileApplied = True
                    Else
                        objProfilesCombo.Text = strCurrentlyAppliedProfileName
                    End If
                End If
            End If
        End If
ExitProcedure:
        If Not objProfileInfo Is Nothing Then
            objProfileInfo = Nothing
        End If

        ' The return value is assigned after the label, so the error path also returns the flag as
        ' it stood when the error occurred.
        InvokeScanProfileMgr = blnProfileApplied

        Exit Function
error_handler:
        WriteToLog(Err.Number, Err.Description, "HyperVManagementSuite-mMain", "InvokeScanProfileMgr")
        Resume ExitProcedure
    End Function

    ''' <summary>
    ''' Opens the single-profile dialog to create or edit a profile, then refreshes the combo the
    ''' same way InvokeScanProfileMgr does.
    ''' </summary>
    Public Function InvokeScanProfileDialog(ByRef objProfilesCombo As ComboBox, ByVal strCurrentlyAppliedProfileName As String, _
                            creationDisposition As ScanProfileCreationDispositionEnum, _
                            ByRef strNewlyAppliedProfileName As String, Optional ByVal spFlags As Integer = 1) As Boolean
        On Error GoTo error_handler

        Dim objProfileInfo As Object
        Dim dialogResult As ScanProfileDialogResultEnum
        Dim blnProfileApplied As Boolean

        objProfileInfo = Nothing
        blnProfileApplied = False
        ' The output is cleared up front, so anything other than Apply leaves it Nothing.
        strNewlyAppliedProfileName = Nothing

        ' Only CreateNew, which passes no name, and EditExisting, which passes the current name,
        ' open a dialog. For any other disposition, dialogResult keeps its default value and only
        ' the combo refresh runs.
        If creationDisposition = ScanProfileCreationDispositionEnum.spDispositionCreateNew Then
            dialogResult = ShowScanProfileDialog(creationDisposition, vbNullString, objProfileInfo, spFlags)
        ElseIf creationDisposition = ScanProfileCreationDispositionEnum.spDispositionEditExisting Then
            dialogResult = ShowScanProfileDialog(creationDisposition, strCurrentlyAppliedProfileName, objProfileInfo, spFlags)
        End If

        ' Unlike the manager path, Apply here always counts as applied; IsDirty is not checked.
        If dialogResult = ScanProfileDialogResultEnum.spDialogResultApply Then
            strNewlyAppliedProfileName = objProfileInfo.ProfileName    'Current applied Profile object property
            blnProfileApplied = True
        End If

        If Not objProfilesCombo Is Nothing Then
            'The following is
            'to populate the profiles combo after a certain action from the Profile Manager Dilog.

            LoadSavedProfiles(objProfilesCombo)

            If blnProfileApplied Then
                objProfilesCombo.Text = objProfileInfo.ProfileName
            Else
                If ISEmpty(Trim(strCurrentlyAppliedProfileName)) = False Then
                    If IsItemPresentInList(objProfilesCombo, strCurrentlyAppliedProfileName, Nothing) = False Then
                        'this case happens when the profile found in the combo previously, was deleted from the profile manager dialog.

                        objProfilesCombo.SelectedIndex = 0
                        ' As in InvokeScanProfileMgr, falling back to the first item is reported
                        ' as applied, and an empty combo ends in the error handler with False.
                        blnProfileApplied = True
                    Else
                        objProfilesCombo.Text = strCurrentlyAppliedProfileName
                    End If
                End If
            End If
        End If
ExitProcedure:
        If Not objProfileInfo Is Nothing Then
            objProfileInfo = Nothing
        End If

        InvokeScanProfileDialog = blnProfileApplied

        Exit Function
error_handler:
        WriteToLog(Err.Number, Err.Description, "HyperVManagementSuite-mMain", "InvokeScanProfileDialog")
        Resume ExitProcedure
    End Function

    ''' <summary>
    ''' Fills varProfiles through a freshly initialized ScanProfile. Returns False if Initialize
    ''' fails or any error is raised.
    ''' </summary>
    Public Function GetSavedProfiles(ByRef varProfiles As Object) As Boolean
        On Error GoTo error_handler

        Dim objScanProfile As ScanProfile

        GetSavedProfiles = False

        objScanProfile = New ScanProfile

        If objScanProfile.Initialize(CurrentPath(Nothing, True), CurrentPath("HyperVSuiteErrorLog.Log", True), "1.0") Then
            GetSavedProfiles = objScanProfile.GetSavedProfiles(varProfiles)
        End If
ExitProcedure:
        Exit Function
error_handler:
        WriteToLog(Err.Number, Err.Description, "HyperVManagementSuite-mMain", "GetSavedProfiles")
        ' False is set again here even though it was preset, so an error raised after
        ' GetSavedProfiles had returned True still reports failure.
        GetSavedProfiles = False
        Resume ExitProcedure
    End Function
End Module
End Namespace
