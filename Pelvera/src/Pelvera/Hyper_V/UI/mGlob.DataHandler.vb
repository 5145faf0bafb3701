' Keeps the current view's context in the shared GObj_DataHandler object (form, resource, domain,
' host, VM and table timestamp) and fills domain trees. SetDataHandler binds a form and resource,
' clears the old domain and host, calls SetTabSel, and then hands any selection the form already
' holds to SetNodeSel. SetNodeSel copies that selection into the shared object before calling
' SetCaption. FillTreeWithDomains adds an optional root node and loads domains from the source
' that the enumeration mode picks, while SetDomain_Host reads the domain or host from the selected
' node text. SetEnumerationSetting writes the current connection and enumeration choices to
' SQLServerDetails.xml.
Option Strict Off
Option Explicit On
Imports System.Windows.Forms
Imports System.Xml
Imports System.Drawing
Imports Hyper_V_Suite_Common

Namespace Pelvera.Hyper_V.UI
Partial Module mGlob
    '-----------------------------------------------------------------------------------------------------------
    '-----------------------------------------------------------------------------------------------------------
    Public Sub SetEnumerationSetting()

        Dim LCon_VirtualizationSuite As Object
        Dim LRS_Details As Object
        Try
            ' IIf turns the enums into stored strings: MDB gives "MDB" and any other backend gives
            ' "SQL", Windows authentication gives True, and ShowAll gives "ShowAll" while any
            ' other option gives "LicensedOnly".
            Call CheckandCreateDatabaseSettings(System.IO.Path.Combine(CurrentPath("Settings", True), "SQLServerDetails.xml"), _
                                                 IIf(ADConnectionManager.BackEndDatabase = DatabaseOption.MDB, "MDB", "SQL"), _
                                                   CBool(IIf(ADConnectionManager.CurrentAuthMode = AuthenticationMode.WindowsAuthentication, True, False)), _
                                                     ADConnectionManager.SQLServerName, ADConnectionManager.SQLServerUserName, ADConnectionManager.EnumerationMode, _
                                                       ADConnectionManager.SQLDatabaseCreation, IIf(ADConnectionManager.DisplayModules = MoudlesShowOption.ShowAll, "ShowAll", "LicensedOnly"))

        Catch ex As Exception
            ' The error is logged and not rethrown, so callers carry on as if the save succeeded.
            WriteToLog(Err.Number, Err.Description, "mGlob", "SetEnumerationSetting")
        Finally

            ' The close routine follows the backend: MDB uses CloseRecordset and CloseConnection,
            ' and any other backend uses the Ex variants.
            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                Call CloseRecordset(LRS_Details, True)
            Else
                Call CloseRecordsetEx(LRS_Details)
            End If
            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                Call CloseConnection(LCon_VirtualizationSuite)
            Else
                Call CloseDBConnectionEx(LCon_VirtualizationSuite)
            End If
        End Try
    End Sub
    '-----------------------------------------------------------------------------------------------------------
    Public Sub SetDataHandler(ByRef AFrm As Object, ByVal AStr_Resource As String)
        Dim LObj_DataHandler As Object
        ' The form is reached through an Object variable, so SelectedDomain, SelectedHost and
        ' SelectedVM are resolved at run time; a form without them raises a missing-member error.
        LObj_DataHandler = AFrm
        GObj_DataHandler.GFrm = AFrm
        ' Domain and host are reset so the previous form's selection does not remain if this form
        ' has none.
        GObj_DataHandler.GStr_Domain = ""
        GObj_DataHandler.GStr_Host = ""
        GObj_DataHandler.GStr_Resource = AStr_Resource
        GObj_DataHandler.Gstr_TableTimeStamp = vbNullString
        ' Tab selection runs before node selection, so SetNodeSel sees the resource and form that
        ' were just stored.
        SetTabSel(AFrm, AStr_Resource, False)
        If LObj_DataHandler.SelectedDomain IsNot Nothing Then
            SetNodeSel(LObj_DataHandler.SelectedDomain, LObj_DataHandler.SelectedHost, LObj_DataHandler.SelectedVM, AFrm)
        End If
        LObj_DataHandler = Nothing
    End Sub
    '-----------------------------------------------------------------------------------------------------------
#Region "Old Code "
    Public Sub FillTreeWithDomains(ByRef ATTreeView As TreeView, ByRef ABOnlyDomains As Boolean, ByRef imgList As ImageList, Optional ByRef ABWithRoot As Boolean = True, Optional ByRef AStr_SelPict As String = "computers", Optional ByRef AB_Forced As Boolean = False)
        Dim LObj_Node As TreeNode
        ' Painting is suspended by LockWindowUpdate and released by passing 0 at the end, with
        ' Processing raised for the whole fill.
        Cursor.Current = Cursors.WaitCursor
        ATTreeView.Refresh()
        LockWindowUpdate(ATTreeView.FindForm.Handle.ToInt32)
        Processing = True
        ' Without AB_Forced the existing nodes stay, and new ones are added beside them.
        If AB_Forced Then Call ATTreeView.Nodes.Clear()
        ATTreeView.ImageList = imgList
        If ABWithRoot Then
            ' AddRootTreeNode hands the node back through the ByRef LObj_Node; on
            ' frmChooseComputers its label becomes "Enterprise".
            If AddRootTreeNode(ATTreeView, GObj_DataHandler.GStr_Resource, LObj_Node, "net") Then
                If ATTreeView.FindForm.Name = "frmChooseComputers" Then
                    LObj_Node.Text = ("Enterprise")
                End If
                LObj_Node.ForeColor = SystemColors.Highlight
                LObj_Node.NodeFont = New Font(Control.DefaultFont, FontStyle.Bold)
                LObj_Node.Text = LObj_Node.Text & String.Empty
            End If
        End If
        DomainProfileName = String.Empty
        If String.IsNullOrEmpty(DomainProfileName) Then
            ' Only BrowserService and ActiveDirectory load domains; any other mode leaves the tree
            ' with at most the root.
            If ADConnectionManager.EnumerationMode = ServerEnumeration.BrowserService Then
                GetDomains(ATTreeView, ABOnlyDomains, ABWithRoot, AStr_SelPict, AB_Forced)
            ElseIf ADConnectionManager.EnumerationMode = ServerEnumeration.ActiveDirectory Then
                Call ADConnectionManager.GetDomainsAD(ATTreeView, ABOnlyDomains, ABWithRoot, AStr_SelPict, AB_Forced)
            End If
        End If
        If ABWithRoot Then
            ' The root is expanded and selected after its children are added, so the loaded
            ' domains are shown.
            If LObj_Node Is Nothing = False Then
                LObj_Node.Expand()
                ATTreeView.SelectedNode = LObj_Node
            End If
        End If
        Processing = False
        LockWindowUpdate(0)
        Cursor.Current = Cursors.Default
    End Sub
    '-----------------------------------------------------------------------------------------------------------
    Public Sub SetNodeSel(ByRef SelectedDomain As String, ByRef SelectedHost As String, ByRef SelectedVM As String, ByRef objFrm As Object)
        Dim blnIsDomain As Boolean
        ' These resources are the ones treated as domain-level views.
        If GObj_DataHandler.GStr_Resource = "Domains" Or GObj_DataHandler.GStr_Resource = "NetworkConfigurations" Or GObj_DataHandler.GStr_Resource = "Replication" Or GObj_DataHandler.GStr_Resource = "Memory" Or GObj_DataHandler.GStr_Resource = "CurrentStatus" Or GObj_DataHandler.GStr_Resource = "DVDDrive" Or GObj_DataHandler.GStr_Resource = "IntegrationServices" Or GObj_DataHandler.GStr_Resource = "Summary" Or GObj_DataHandler.GStr_Resource = "Processor" Or GObj_DataHandler.GStr_Resource = "Networking" Or GObj_DataHandler.GStr_Resource = "Snapshots" Or GObj_DataHandler.GStr_Resource = "HardDisk" Then
            blnIsDomain = True
        Else
            blnIsDomain = False
        End If
        ' The selection is stored as given, including empty or Nothing values, before SetCaption
        ' is called with the form.
        GObj_DataHandler.GStr_Domain = SelectedDomain
        GObj_DataHandler.GStr_Host = SelectedHost
        GObj_DataHandler.Gstr_VM = SelectedVM
        SetCaption(objFrm, False)
    End Sub
    '-----------------------------------------------------------------------------------------------------------
    Public Sub SetDomain_Host(ByRef ATree As TreeView, ByRef AStr_Resource As String)
        On Error GoTo L0
        Dim LObj_Tree As TreeView
        ' With no tree the shared domain and host are left untouched.
        If ATree Is Nothing Then Exit Sub
        LObj_Tree = ATree
        ' For these resources the selected node names a domain and the host is cleared; for every
        ' other resource the node names a host and the domain is cleared.
        If AStr_Resource = "NetworkConfigurations" Or AStr_Resource = "Memory" Or AStr_Resource = "IntegrationServices" Or AStr_Resource = "CurrentStatus" Or AStr_Resource = "DVDDrive" Or AStr_Resource = "HardDisk" Or AStr_Resource = "Replication" Or AStr_Resource = "Summary" Or AStr_Resource = "Processor" Or AStr_Resource = "Networking" Or AStr_Resource = "Snapshots" Then
            GObj_DataHandler.GStr_Domain = LObj_Tree.SelectedNode.Text
            GObj_DataHandler.GStr_Host = ""
        Else
            ' Text after the first backslash is kept: "CORP\HV01" gives "HV01", and "HV01" has
            ' InStr 0 so it is used whole.
            GObj_DataHandler.GStr_Host = IIf(InStr(LObj_Tree.SelectedNode.Text, "\") = 0, LObj_Tree.SelectedNode.Text, Mid(LObj_Tree.SelectedNode.Text, InStr(LObj_Tree.SelectedNode.Text, "\") + 1))
            GObj_DataHandler.GStr_Domain = ""
        End If
        LObj_Tree = Nothing
        Exit Sub
' An error, such as a tree with no selected node, jumps here and is only logged.
L0:
        WriteToLog(Err.Number, Err.Description, "mGlob", "SetDomain_Host")
    End Sub
#End Region

End Module
End Namespace
