' Lets the user pick computers from an Enterprise → domain → computer tree and writes the chosen
' ones back into a caller-owned list box as uppercase DOMAIN\COMPUTER entries. The caller must set
' the profile, paths, error log and list box before the form loads, because Load builds the
' ComputerScanner from them. On first activation the domains are loaded, either from the scan
' profile or from Active Directory depending on the enumeration mode. The list box's existing
' entries are then mirrored into the hidden tree, and computers are loaded for those domains. Each
' domain starts with a "torch" placeholder child, which is replaced by real computers on expand or
' on OK.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic.Compatibility
Imports Hyper_V_Suite_Common

Namespace App
Friend Partial Class BrowseComputersForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Scan profile supplied by the caller; it is handed to the scanner in Load and supplies the
    ''' domain list in LoadDomainsToTree.
    ''' </summary>
    Private mProfile As HyperVSuiteDomainScanner.ScanProfile

    Private mAppPath As String
    Private mErrorLogFile As String
    ''' <summary>
    ''' Caller's list box, which is both read and written. Its entries seed the hidden tree on first
    ''' activation, and OK appends the newly checked computers to it.
    ''' </summary>
    Private mSourceListBox As System.Windows.Forms.ListBox
    Private mProfileName As String
    ''' <summary>
    ''' Guards the Activated handler so that the trees are built only once, even though Activated
    ''' fires every time the form regains focus.
    ''' </summary>
    Private mTreeLoaded As Boolean
    ''' <summary>
    ''' Set by the KeyDown handler; when it is True, the next NodeMouseClick is swallowed once and
    ''' the flag is reset.
    ''' </summary>
    Private mIgnoreNodeClick As Boolean
    ''' <summary>
    ''' Module name written into each error-log entry from this form.
    ''' </summary>
    Private Const FormName As String = "frmBrowseComputers"
    ''' <summary>
    ''' Created in Load, passed to LoadComputersToTree for browser-service enumeration, and released
    ''' when the form closes.
    ''' </summary>
    Private mScanner As ComputerScanner

#Region "Constructor "
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call.

    End Sub
#End Region

#Region "Public Properties "
    ''' <summary>
    ''' Write-only; it must be set before Load, which copies it into the scanner.
    ''' </summary>
    Public WriteOnly Property ProfileObject() As HyperVSuiteDomainScanner.ScanProfile
        Set(ByVal Value As HyperVSuiteDomainScanner.ScanProfile)
            mProfile = Value
        End Set
    End Property

    Public Property ProfileName() As String
        Get
            ProfileName = mProfileName
        End Get
        Set(ByVal Value As String)
            mProfileName = Value
        End Set
    End Property

    Public Property AppPath() As String
        Get
            AppPath = mAppPath
        End Get
        Set(ByVal Value As String)
            mAppPath = Value
        End Set
    End Property

    ''' <summary>
    ''' Write-only; cmdOK_Click and the Activated handler use it without a null check, so it must be
    ''' set before the form is shown.
    ''' </summary>
    Public WriteOnly Property SourceComputerListBox() As System.Windows.Forms.ListBox
        Set(ByVal Value As System.Windows.Forms.ListBox)
            mSourceListBox = Value
        End Set
    End Property

    Public Property ErrorLogFileName() As String
        Get
            ErrorLogFileName = mErrorLogFile
        End Get
        Set(ByVal Value As String)
            mErrorLogFile = Value
        End Set
    End Property

#End Region

#Region "Public Methods "
    ''' <summary>
    ''' Closes without touching the list box, so checks made in the tree are discarded.
    ''' </summary>
    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Walks every domain under the root. A checked domain whose computers were never loaded (its
    ''' first child is still the "torch" placeholder) is loaded now and has all its children
    ''' checked. The checked computers of every domain are then copied to the list box, including
    ''' those checked individually under an unchecked domain.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
        Dim domainNode As System.Windows.Forms.TreeNode
        If Me.tvwEnterprise.Nodes.Count > 0 Then

            domainNode = Me.tvwEnterprise.Nodes.Item(0).FirstNode
            While Not domainNode Is Nothing
                If domainNode.Checked = True Then
                    If domainNode.GetNodeCount(False) > 0 Then
                        If domainNode.FirstNode.ImageKey = "torch" Then
                            ' The two branches differ: in a mode that is neither browser service
                            ' nor Active Directory, the placeholder stays and nothing is loaded
                            ' for that domain.
                            If (ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.BrowserService) Then
                                ' IIf is an ordinary function, so CurrentPath and GetSQLDBName are
                                ' both evaluated before one result is chosen.
                                DomainScannerHelper.LoadComputersToTree((IIf(ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB, mGlob.CurrentPath("Hosts.lst", True), ADConnectionManager.GetSQLDBName)), domainNode, mScanner, tvwEnterprise, mErrorLogFile, "SCPRCOMP")
                            ElseIf (ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.ActiveDirectory) Then
                                DomainScannerHelper.LoadComputersToTreeForAD(domainNode, tvwEnterprise, mErrorLogFile, "SCPRCOMP")
                            End If
                            ' Loading replaced the placeholder with fresh, unchecked computer
                            ' nodes, so the domain's checked state is pushed down to them here.
                            SetChildNodeState(domainNode, True)
                        End If
                    End If
                End If
                TransferChildNodes(domainNode)
                domainNode = domainNode.NextNode
            End While
            ' Selects the first entry so that the list box has a selection after the dialog
            ' returns; an empty list is left alone.
            If mSourceListBox.Items.Count > 0 Then
                mSourceListBox.SelectedIndex = 0
            End If
        End If
        Me.Close()

    End Sub

    ''' <summary>
    ''' Builds each entry as the domain text, a backslash and the computer text, uppercased. For
    ''' example, domain "corp" and computer "host1" give "CORP\HOST1". Because the entries are
    ''' uppercased, the Contains check matches regardless of tree casing, and entries already
    ''' present are not added twice.
    ''' </summary>
    Private Sub TransferChildNodes(ByRef tn As System.Windows.Forms.TreeNode)
        Dim i As System.Windows.Forms.TreeNode

        i = tn.FirstNode
        While Not i Is Nothing
            If i.Checked = True Then
                With mSourceListBox.Items
                    If (.Contains(UCase(tn.Text & "\" & i.Text)) = False) Then
                        mSourceListBox.Items.Add(UCase(tn.Text & "\" & i.Text))
                    End If
                End With
            End If
            i = i.NextNode
        End While
    End Sub

    ''' <summary>
    ''' Counts only the checked direct children; grandchildren are not visited. A node with no
    ''' children, or a Nothing node, gives 0.
    ''' </summary>
    Private Function GetChildNodeCount(ByRef tn As System.Windows.Forms.TreeNode) As Short
        Dim i As System.Windows.Forms.TreeNode, count As Integer
        count = 0
        If tn Is Nothing Then
            Return CShort(count)
        End If

        i = tn.FirstNode
        While Not i Is Nothing
            If i.Checked = True Then
                count = count + 1
            End If
            i = i.NextNode
        End While
        Return CShort(count)
    End Function

    ''' <summary>
    ''' Checks the parent only when every direct child is checked. With 3 children of which 2 are
    ''' checked, 2 ≠ 3, so the parent is unchecked. A root node with no parent is left untouched.
    ''' </summary>
    Private Sub SetParentNodeState(ByRef tn As System.Windows.Forms.TreeNode)
        Dim ParentNode As System.Windows.Forms.TreeNode, siblings As Integer, sibchk As Integer

        ParentNode = tn.Parent
        If ParentNode Is Nothing Then Exit Sub
        siblings = GetChildNodeCount(ParentNode)
        sibchk = ParentNode.GetNodeCount(False)
        If (siblings = sibchk) Then
            ParentNode.Checked = True
        Else
            ParentNode.Checked = False
        End If
    End Sub

    ''' <summary>
    ''' Sets every direct child to checkedState. The node must have at least one child, because
    ''' FirstNode is read before the loop; both callers test the child count first.
    ''' </summary>
    Private Sub SetChildNodeState(ByRef tn As System.Windows.Forms.TreeNode, ByVal checkedState As Boolean)
        Dim i As System.Windows.Forms.TreeNode
        If tn Is Nothing Then Exit Sub

        i = tn.FirstNode
        If i.Checked = True Or i.Checked = False Then
            While Not i Is Nothing
                If checkedState = True Then
                    i.Checked = True
                Else
                    i.Checked = False
                End If
                i = i.NextNode
            End While
        End If

    End Sub


    ''' <summary>
    ''' The order matters: domains must exist in tvwEnterprise before RenewADTree looks them up by
    ''' key, and the hidden tree must already mirror the list box that RenewADTree walks.
    ''' </summary>
    Private Sub frmEnterprises_Activated(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Activated

        If Not mTreeLoaded Then
            ' Set before loading, so any Activated event raised during the long load does not
            ' start a second load.
            mTreeLoaded = True
            If (ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.ActiveDirectory) Then
                LoadDomainsToTreeForAD(tvwEnterprise)
            Else
                LoadDomainsToTree(tvwEnterprise)
            End If
            TransferSelectedServers(mSourceListBox, tvwHiddenSource)
            RenewADTree()
        End If

    End Sub

    ''' <summary>
    ''' Resets the click and load flags and creates the scanner from the properties set by the
    ''' caller. It then deletes the records in the servers table, which is "[tblServers]" for the
    ''' MDB back end or the SQL table prefix followed by "SCPRCOMPtblServers" otherwise.
    ''' </summary>
    Private Sub frmEnterprises_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        Dim tmpStr As String
        Dim rs As Object = Nothing
        tmpStr = String.Empty
        mIgnoreNodeClick = False
        mTreeLoaded = False
        Me.tvwHiddenSource.ImageList = Me.img16by16
        mScanner = New ComputerScanner
        mScanner.AppPath = AppPath
        mScanner.ErrorLogFileName = ErrorLogFileName
        mScanner.ProfileObject = mProfile

        If (ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.ActiveDirectory) Then
            'Show Add Domain Button
            NewDirectoryButton.Visible = True
        Else
            ' The add-directory button is offered only in Active Directory mode, matching the only
            ' mode cmdNewDirectoryContext_Click acts on.
            NewDirectoryButton.Visible = False
        End If

        If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
            tmpStr = "[tblServers]"
        Else
            tmpStr = "[" & ADConnectionManager.GetSQLTablesName() & "SCPRCOMPtblServers]"
        End If

        mScanner.DeleteRecords(tmpStr, (IIf(ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB, mGlob.CurrentPath("Hosts.lst", True), ADConnectionManager.GetSQLDBName)), "")

    End Sub

    Private Sub frmEnterprises_FormClosed(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed

        mScanner = Nothing

    End Sub

    ''' <summary>
    ''' Loads the computers of a domain only while its first child is still the "torch" placeholder,
    ''' so expanding a second time does not reload them. Any mode other than browser service takes
    ''' the Active Directory path here.
    ''' </summary>
    Public Sub tvwEnterprise_AfterExpand(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.TreeViewEventArgs) Handles tvwEnterprise.AfterExpand
        Dim tmpNode As System.Windows.Forms.TreeNode
        tmpNode = eventArgs.Node
        tvwEnterprise.SelectedNode = tmpNode
        If tmpNode.GetNodeCount(False) > 0 Then
            If tmpNode.FirstNode.ImageKey = "torch" Then
                ' Pending messages are processed first; window repainting is then locked during
                ' the load and unlocked after it.
                System.Windows.Forms.Application.DoEvents()
                mGlob.LockWindowUpdate(Me.Handle.ToInt32)
                If (ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.BrowserService) Then
                    DomainScannerHelper.LoadComputersToTree((IIf(ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB, mGlob.CurrentPath("Hosts.lst", True), ADConnectionManager.GetSQLDBName)), tmpNode, mScanner, tvwEnterprise, mErrorLogFile, "SCPRCOMP")
                Else
                    DomainScannerHelper.LoadComputersToTreeForAD(tmpNode, tvwEnterprise, mErrorLogFile, "SCPRCOMP")
                End If
                mGlob.LockWindowUpdate(0)
            End If
        End If

    End Sub

    Private Sub tvwEnterprise_KeyDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyEventArgs) Handles tvwEnterprise.KeyDown
        Dim keyCode As Short, shiftState As Short
        keyCode = eventArgs.KeyCode
        ' KeyData holds the modifier flags above the low 16 bits, so integer division by &H10000
        ' yields them as 1 for Shift, 2 for Control and 4 for Alt.
        shiftState = eventArgs.KeyData \ &H10000
        mIgnoreNodeClick = False
        If (Me.tvwEnterprise.SelectedNode Is Nothing) = False Then
            ' Keys that IgnoreKeyboardInputForNodeSelection rejects set the flag, so the next node
            ' click is skipped once. Other keys replay a click on the selected node, so that the
            ' check cascade also runs from the keyboard.
            mIgnoreNodeClick = mGlob.IgnoreKeyboardInputForNodeSelection(keyCode)
            If mIgnoreNodeClick = False Then
                keyCode = 0
                tvwEnterprise_NodeMouseClick(Me.tvwEnterprise, New System.Windows.Forms.TreeNodeMouseClickEventArgs(tvwEnterprise.SelectedNode, System.Windows.Forms.MouseButtons.None, 0, 0, 0))
            End If
        End If
    End Sub

    ''' <summary>
    ''' For a computer (leaf) node, the parent's check box is recomputed from its children. For a
    ''' domain node, the domain's current check state is copied to all of its computers.
    ''' </summary>
    Private Sub tvwEnterprise_NodeMouseClick(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles tvwEnterprise.NodeMouseClick
        Dim tn As System.Windows.Forms.TreeNode
        tn = eventArgs.Node

        If mIgnoreNodeClick = True Then
            mIgnoreNodeClick = False
            Exit Sub
        End If

        If tn.GetNodeCount(False) = 0 Then
            SetParentNodeState(tn)
        ElseIf tn.Checked = True Then
            SetChildNodeState(tn, True)
        Else
            SetChildNodeState(tn, False)
        End If
    End Sub

    ''' <summary>
    ''' For the hidden-tree node whose key matches tn.Name, finds each child's counterpart in
    ''' tvwEnterprise by key and replays a click on it, which applies that node's cascade rule.
    ''' </summary>
    Private Sub TransferSelectedComputers(ByRef tn As System.Windows.Forms.TreeNode)
        Dim oNode As System.Windows.Forms.TreeNode = Nothing
        Dim oNode1 As System.Windows.Forms.TreeNode
        Dim CloneNode As System.Windows.Forms.TreeNode = Nothing
        oNode1 = Nothing
        DomainScannerHelper.GetTreeNode(tn.Name, tvwHiddenSource, oNode)
        If Not (oNode Is Nothing) Then
            If Not oNode.GetNodeCount(False) = 0 Then
                oNode1 = oNode.FirstNode
                While Not oNode1 Is Nothing
                    DomainScannerHelper.GetTreeNode(oNode1.Name, tvwEnterprise, CloneNode)
                    If Not (CloneNode Is Nothing) Then
                        tvwEnterprise_NodeMouseClick(tvwEnterprise, New System.Windows.Forms.TreeNodeMouseClickEventArgs(CloneNode, System.Windows.Forms.MouseButtons.None, 0, 0, 0))
                    End If
                    oNode1 = oNode1.NextNode
                End While
            End If
        End If

    End Sub

    ''' <summary>
    ''' Builds a mirror of the list box in tv: an "Enterprise" root with one node per domain, keyed
    ''' by the lowercase domain name. Under each domain is one node per computer, keyed by the
    ''' lowercase full path. For "CORP\HOST1", InStr gives 5, the domain is "CORP" and the computer
    ''' is "HOST1", so the keys are "corp" and "corp\host1".
    ''' </summary>
    Private Sub TransferSelectedServers(ByRef lstbox As System.Windows.Forms.ListBox, ByRef tv As System.Windows.Forms.TreeView)
        On Error GoTo ErrorHandler
        Dim oEnterpriseNode As System.Windows.Forms.TreeNode = Nothing
        Dim oDomainNode As System.Windows.Forms.TreeNode = Nothing
        Dim iSlashPos As Short
        Dim iIndex As Integer
        Dim Total As Integer
        Dim ServerPath As String
        Dim ServerDomain As String
        Dim ServerName As String

        If (lstbox.Items.Count > 0) Then
            Total = lstbox.Items.Count - 1
            oEnterpriseNode = tv.Nodes.Add("Enterprise")
            Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

            For iIndex = 0 To Total
                ServerPath = VB6.GetItemString(lstbox, iIndex)
                iSlashPos = InStr(ServerPath, "\")
                ' An entry without a backslash makes InStr return 0 and Mid fail here. The error
                ' handler then logs the failure and leaves, so the entries after it are not
                ' mirrored.
                ServerDomain = Mid(ServerPath, 1, iSlashPos - 1)
                ServerName = Mid(ServerPath, iSlashPos + 1)
                ' The lowercase key lets this find the domain node created for an earlier entry of
                ' the same domain, so each domain gets one node.
                Call DomainScannerHelper.GetTreeNode(LCase(ServerDomain), tv, oDomainNode)
                If ((oDomainNode Is Nothing) = True) Then
                    oDomainNode = oEnterpriseNode.Nodes.Add(LCase(ServerDomain), UCase(ServerDomain))
                End If
                If oDomainNode Is Nothing = False Then
                    ' Nodes.Find searches every level of tv and takes the first node with the
                    ' domain's key.
                    tv.Nodes.Find(oDomainNode.Name, True)(0).Nodes.Add(LCase(ServerPath), UCase(ServerName))
                End If
            Next
        End If

ExitProc:
        ' Reached on both normal completion and error, so the wait cursor is always restored.
        Cursor.Current = System.Windows.Forms.Cursors.Default
        Exit Sub

ErrorHandler:
        If mGlob.ISEmpty(mErrorLogFile) = False Then
            DomainScannerHelper.WriteToLogFile(mErrorLogFile, Err.Number, Err.Description, FormName, "TransferSelectedServers", Nothing)
        End If
        Resume ExitProc

    End Sub

    ''' <summary>
    ''' Rebuilds tv from the profile's domain list: a "net" Enterprise root with one "aunchecked"
    ''' node per domain, keyed lowercase and shown uppercase. Each domain node gets a "torch"
    ''' placeholder child, which the expand and OK handlers use to tell that its computers are not
    ''' loaded yet.
    ''' </summary>
    Private Sub LoadDomainsToTree(ByRef tv As System.Windows.Forms.TreeView)
        On Error GoTo ErrorHandler
        Dim oDomainPathNode As System.Windows.Forms.TreeNode
        Dim lcnt As Integer
        Dim lLastIndex As Integer
        Dim oEnterpriseNode As System.Windows.Forms.TreeNode
        Dim vsHostServer As String
        Dim vDomains As Object = Nothing
        Dim vlDomainCount As Object = Nothing

        oEnterpriseNode = Nothing
        oDomainPathNode = Nothing
        Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Dim formHandle As IntPtr = Me.Handle
        mGlob.LockWindowUpdate(formHandle.ToInt32)
        tv.Nodes.Clear()
        tv.ImageList = Me.img16by16
        oEnterpriseNode = tv.Nodes.Add("" _
                        , "Enterprise" _
                        , "net" _
                        , "net")
        ' GetDomains fills the array and its count; with a count of 0 the loop does not run and
        ' only the root remains.
        If mProfile.GetDomains(vDomains, vlDomainCount) = True Then
            If Not IsNothing(vDomains) Then
                lLastIndex = vlDomainCount - 1
                For lcnt = 0 To lLastIndex
                    vsHostServer = vDomains(lcnt)
                    oDomainPathNode = oEnterpriseNode.Nodes.Add(LCase(vsHostServer) _
                                                     , UCase(vsHostServer) _
                                                     , "aunchecked" _
                                                     , "aunchecked")
                    oDomainPathNode.Nodes.Add("" _
                                     , "Searching for Computers..." _
                                     , "torch" _
                                     , "torch")
                Next
                tv.Nodes(0).Expand()
                tv.Nodes(0).ForeColor = System.Drawing.SystemColors.Highlight
            End If
        End If

ExitProc:
        ' ExitProc is reached after errors too, so the window lock taken above is always released.
        mGlob.LockWindowUpdate(0)
        Cursor.Current = System.Windows.Forms.Cursors.Default

        If IsNothing(vDomains) = False Then
            vDomains = Nothing
        End If
        Exit Sub

ErrorHandler:
        If mGlob.ISEmpty(mErrorLogFile) = False Then
            DomainScannerHelper.WriteToLogFile(mErrorLogFile, Err.Number, Err.Description, FormName, "LoadDomainsToTree", Nothing)
        End If
        Resume ExitProc

    End Sub

    ''' <summary>
    ''' For each domain in the hidden tree (that is, each domain already in the list box), finds the
    ''' matching domain node in tvwEnterprise by its lowercase key and loads that domain's
    ''' computers. Domains with no matching node are skipped.
    ''' </summary>
    Private Sub RenewADTree()

        Dim oDomainPathNode As System.Windows.Forms.TreeNode
        Dim oNode As System.Windows.Forms.TreeNode = Nothing

        oDomainPathNode = Nothing

        If tvwHiddenSource.Nodes.Count > 0 Then
            oNode = tvwHiddenSource.Nodes(0).FirstNode
            While Not oNode Is Nothing
                DomainScannerHelper.GetTreeNode(oNode.Name, tvwEnterprise, oDomainPathNode)
                If Not oDomainPathNode Is Nothing Then
                    If (ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.BrowserService) Then
                        DomainScannerHelper.LoadComputersToTree((IIf(ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB, mGlob.CurrentPath("Hosts.lst", True), ADConnectionManager.GetSQLDBName)), oDomainPathNode, mScanner, tvwEnterprise, mErrorLogFile, "SCPRCOMP")
                    Else
                        DomainScannerHelper.LoadComputersToTreeForAD(oDomainPathNode, tvwEnterprise, mErrorLogFile, "SCPRCOMP")
                    End If
                End If
                oNode = oNode.NextNode
            End While
        End If

    End Sub

    ''' <summary>
    ''' Calls GetBindingOptions and then rebuilds tvwEnterprise from Active Directory. Rebuilding
    ''' clears the tree, so the checks and loaded computers in it are lost.
    ''' </summary>
    Private Sub cmdNewDirectoryContext_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles NewDirectoryButton.Click
        Try

            If (ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.ActiveDirectory) Then
                Dim strDomain As String = ""
                Dim UsePresentCredentials As Boolean = False
                ADConnectionManager.GetBindingOptions(strDomain, UsePresentCredentials, Nothing)
                LoadDomainsToTreeForAD(tvwEnterprise)
            End If

        Catch exc As System.Exception
            If mGlob.ISEmpty(mErrorLogFile) = False Then
                DomainScannerHelper.WriteToLogFile(mErrorLogFile, Err.Number, Err.Description, FormName, "cmdNewDirectoryContext_Click", Nothing)
            End If
        End Try


    End Sub

    ''' <summary>
    ''' Same structure as LoadDomainsToTree, but the domain names come from
    ''' GetDomainsADForScanProfile. Keys are again the lowercase domain names, so RenewADTree and
    ''' TransferSelectedServers can match them.
    ''' </summary>
    Private Sub LoadDomainsToTreeForAD(ByRef tv As System.Windows.Forms.TreeView)
        On Error GoTo ErrorHandler
        Dim oNode As System.Windows.Forms.TreeNode
        Dim DomainList As New List(Of String)
        Dim oEnterpriseNode As System.Windows.Forms.TreeNode
        Dim vDomains As Object = Nothing
        Dim QueryRC As Boolean

        oEnterpriseNode = Nothing
        oNode = Nothing

        Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Dim strDomain As String
        Dim formHandle As IntPtr = Me.Handle
        mGlob.LockWindowUpdate(formHandle.ToInt32)
        tv.Nodes.Clear()
        tv.ImageList = Me.img16by16
        oEnterpriseNode = tv.Nodes.Add("" _
                        , "Enterprise" _
                        , "net" _
                        , "net")

        QueryRC = True
        ' If the query reports failure, only the bare Enterprise root is left in the tree.
        If ADConnectionManager.GetDomainsADForScanProfile(DomainList, QueryRC) = True Then
            For Each strDomain In DomainList
                oNode = oEnterpriseNode.Nodes.Add(LCase(strDomain) _
                                                 , UCase(strDomain) _
                                                 , "aunchecked" _
                                                 , "aunchecked")
                oNode.Nodes.Add("" _
                                 , "Searching for Computers..." _
                                 , "torch" _
                                 , "torch")
            Next
            tv.Nodes(0).Expand()
            tv.Nodes(0).ForeColor = System.Drawing.SystemColors.Highlight
        End If

ExitProc:
        ' Releases the window lock and restores the cursor whether the load succeeded or failed.
        mGlob.LockWindowUpdate(0)
        Cursor.Current = System.Windows.Forms.Cursors.Default
        Exit Sub

ErrorHandler:
        If mGlob.ISEmpty(mErrorLogFile) = False Then
            DomainScannerHelper.WriteToLogFile(mErrorLogFile, Err.Number, Err.Description, FormName, "LoadDomainsToTreeForAD", Nothing)
        End If
        Resume ExitProc

    End Sub

#End Region

End Class
End Namespace
