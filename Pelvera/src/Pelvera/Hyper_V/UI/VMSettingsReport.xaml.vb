' Drives a report window whose left side is a tree of domains, hosts and virtual machines and
' whose right side is a grid filled from a report query. On load it checks the backing database
' tables, enumerates domains through either Browser Service or Active Directory, and builds one
' expandable node per domain. Expanding a domain or host node fetches its children on demand by
' calling objStatusUpdater.StartProcess with a process name that objStatusUpdater_ProcessStart
' switches on, then adds the results to the tree. Selecting a host or VM node records
' SelectedDomain, SelectedHost and SelectedVM from the node headers and calls NodeClicked, which
' generates the report and fills the grid. The Selected* properties, LstHosts, tvwSenderNode and
' the credentials are shared between the tree handlers and the process handlers, so each
' StartProcess call must come before the code that reads what it sets.
Imports Hyper_V_Suite_Common
Imports Pelvera.Windows.Application.UI
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Namespace Pelvera.Hyper_V.UI
Partial Public Class VMSettingsReport
    'General Variables
    Private _Report As String
    ''' <summary>
    ''' Guards the one-time work in the Loaded handler; it is set True after the first tree build,
    ''' so later Loaded events (which WPF raises again when the control is re-shown) do not rebuild
    ''' the tree or re-check tables.
    ''' </summary>
    Private _IsSubReportForcedlyClicked As Boolean = False
    ''' <summary>
    ''' Set by the constructor to the report name and passed to SetDataHandler, to the table checks
    ''' in the Loaded handler, and to GObj_DataHandler.GStr_Tab in NodeClicked.
    ''' </summary>
    Public ResourceCategoryName As String 'Need to set For Report Categorization
    ''' <summary>
    ''' Set only by RefreshDomain, from mGlob.TreeLastRefreshed, after the domain tree is rebuilt.
    ''' </summary>
    Public GDt_TreeLastRefresh As DateTime

    ''' <summary>
    ''' Filled by the domain enumeration calls and cleared before each fill, so it always holds only
    ''' the latest enumeration.
    ''' </summary>
    Private LstDomains As New List(Of String)
    ''' <summary>
    ''' Holds whatever LoadVMs returned for the most recently expanded host node;
    ''' EnterpriseTree_LoadVMs reads it right after the "LoadVMs" process finishes.
    ''' </summary>
    Private LstHosts As New List(Of String)

#Region "Properties"
    ''' <summary>
    ''' Filled with the domain's binding credentials by the "ConnectDomain" process and then passed
    ''' to GetHostsinDomainForBrowserService.
    ''' </summary>
    Public Property Username As String

    Public Property Password As String

    Private _IsLocalCredential As Boolean

    ''' <summary>
    ''' Exposed as String but stored as Boolean, so the getter yields "True" or "False" text and the
    ''' setter relies on VB's implicit String-to-Boolean conversion; callers pass it back into
    ''' Boolean parameters the same way.
    ''' </summary>
    Public Property IsLocalCredential As String
        Get
            Return _IsLocalCredential
        End Get
        Set(ByVal value As String)
            _IsLocalCredential = value
        End Set
    End Property

    'Report Properties
    Public Property ReportName As String
        Get
            Return _Report
        End Get
        Set(ByVal value As String)
            _Report = value
        End Set
    End Property

    ''' <summary>
    ''' Set from the TextBlock in a domain node's header whenever a domain, host or VM node is
    ''' expanded or selected.
    ''' </summary>
    Public Property SelectedDomain As String

    Public Property SelectedHost As String

    ''' <summary>
    ''' Set only when a VM node is selected; host selection passes an empty VM to SetNodeSel instead
    ''' of clearing this property.
    ''' </summary>
    Public Property SelectedVM As String

    Public Property ReportStatus As String

    ''' <summary>
    ''' Passed ByRef into NodeClicked by the tree selection handler, so report generation can write
    ''' the generated date back here.
    ''' </summary>
    Public Property ReportDate As String

    Public Property ReportHeaderName As String

    ''' <summary>
    ''' To maintain Query For ReportViewer
    ''' </summary>
    Public Property ReportViewerSQLQuery As String ' this variable is used to export data

    ''' <summary>
    ''' Paired with ReportViewerSQLQuery when the grid is filled and when the report is emailed or
    ''' exported.
    ''' </summary>
    Public Property ReportDBName As String
#End Region

    Private WithEvents mBackgroundWorker As System.ComponentModel.BackgroundWorker
    Private WithEvents objProcessingDlg As ProgressDialog
    ''' <summary>
    ''' Shared enumerator used by RefreshDomain and by the expansion handler; the Loaded handler
    ''' uses its own local instance for the first build.
    ''' </summary>
    Private DomainsData As New GetDomainsData
    Private LstServers As New Dictionary(Of String, String)
    ''' <summary>
    ''' Its ProcessStart event is handled by objStatusUpdater_ProcessStart, where each named step
    ''' requested by StartProcess is carried out.
    ''' </summary>
    Private WithEvents objStatusUpdater As New ProcessStatusUpdater(False)
    ''' <summary>
    ''' Tree nodes whose children have already been loaded; ParentNode_Expanded returns early for
    ''' any node in this list, and RefreshDomain clears it when the tree is rebuilt.
    ''' </summary>
    Public AlreadyExpandedList As New List(Of TreeViewItem)
    ''' <summary>
    ''' The node currently being expanded; LoadServers reads it while running under the
    ''' "LoadServers" process, so it must be set before StartProcess is called.
    ''' </summary>
    Private tvwSenderNode As TreeViewItem

    ''' <summary>
    ''' The report name serves both as the display name and as the resource category used for table
    ''' checks and report categorization.
    ''' </summary>
    Public Sub New(ByVal strReportName As String)
        Me.InitializeComponent()
        _Report = strReportName
        ResourceCategoryName = strReportName
    End Sub

    Public Property ScanProfileName As String

    Private Sub VMSettingsReport_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs)
        ' Always shows the first tab on load, even when the one-time initialization below is
        ' skipped.
        ReportTabControl.SelectedIndex = 0
        If _IsSubReportForcedlyClicked = False Then
            SetDataHandler(Me, ResourceCategoryName)
            LstDomains.Clear()

            ' The table check depends on the configured back end: MDB uses CheckDb, any other back
            ' end uses CheckSQLDBTables.
            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                GObj_DataHandler.CheckDb(ResourceCategoryName)
            Else
                GObj_DataHandler.CheckSQLDBTables(ResourceCategoryName)
            End If

            Dim objDomainsData As New GetDomainsData

            ' If the enumeration mode is neither Browser Service nor Active Directory, LstDomains
            ' stays empty and CopyDomainsData leaves the tree unchanged.
            If ADConnectionManager.EnumerationMode = ServerEnumeration.BrowserService Then
                objDomainsData.GetDomainsForBrowserService(LstDomains, "computers", False)
            ElseIf ADConnectionManager.EnumerationMode = ServerEnumeration.ActiveDirectory Then
                objDomainsData.GetDomainsAD(LstDomains, "computers", False)
            End If

            CopyDomainsData(LstDomains)
            _IsSubReportForcedlyClicked = True

            ' Adding domains is only offered in Active Directory mode; BtnAddDomain_Click repeats
            ' this check and shows a message in other modes.
            If ADConnectionManager.EnumerationMode = ServerEnumeration.ActiveDirectory Then
                AddDomainButton.Visibility = Visibility.Visible
            Else
                AddDomainButton.Visibility = Visibility.Hidden
            End If

        End If
    End Sub
    ''' <summary>
    ''' Opens the sender's own context menu directly below it; sender is late-bound, so this only
    ''' works for a sender that has a ContextMenu set.
    ''' </summary>
    Private Sub MenuItemTemp_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        sender.ContextMenu.IsEnabled = True
        sender.ContextMenu.PlacementTarget = sender
        sender.ContextMenu.Placement = System.Windows.Controls.Primitives.PlacementMode.Bottom
        sender.ContextMenu.IsOpen = True
    End Sub
    Private Sub BtnRefresh_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' A scan profile being applied shows as "Clear Profile"; it is cleared first because
        ' ParentNode_Expanded loads profile hosts instead of domain hosts whenever ScanProfileName
        ' is set, and RefreshDomain does not reset it.
        If Me.ApplyScanText.Text = "Clear Profile" Then
            Me.ScanProfileName = Nothing
            Me.ApplyScanText.Text = "Apply Profile"
        End If
        Me.RefreshDomain()
    End Sub

    ''' <summary>
    ''' Re-runs the report for the current selection without rebuilding the tree.
    ''' </summary>
    Private Sub BtnRefresh_Click1(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.RefreshData()
    End Sub
    Private Sub BtnEmail_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Emails the report using the current query, database, domain, host and report date.
        EmailReportViewerDataEXUpdated(ReportName, ReportViewerSQLQuery, ReportDBName, "", SelectedDomain, "", False, False, ReportDate, SelectedHost, True)
    End Sub
    Private Sub BtnExport_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim ObjExportInfo As New ExportSettingsInfo()
        ObjExportInfo.DomainName = SelectedDomain
        ObjExportInfo.HostName = SelectedHost
        ObjExportInfo.ReportGenerateDate = ReportDate
        ' The export goes to the application directory returned by CurrentPath, with the current
        ' domain, host, date and report name as metadata.
        ObjExportInfo.ApplicationDirectoryPath = Hyper_V_Suite_Common.mGlob.CurrentPath("", True)
        ObjExportInfo.ReportName = ReportName
        ExportReportUsingReportServices(ObjExportInfo, ReportDBName, ReportViewerSQLQuery, True)
    End Sub


    Private Sub btnAddHost_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    End Sub

    Private Sub btnImportHost_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    End Sub

    Private Sub ReportTabControl_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles ReportTabControl.SelectionChanged
        ' SelectionChanged bubbles up from nested selectors such as lists inside the tabs, so only
        ' events raised by the tab control itself are acted on.
        If String.Equals(e.OriginalSource.Name.ToString, "ReportTabControl", StringComparison.InvariantCultureIgnoreCase) Then
            Dim SelectedIndex As String = Me.ReportTabControl.SelectedIndex.ToString
        End If
    End Sub

    Private Sub BtnAddDomain_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If ADConnectionManager.EnumerationMode = ServerEnumeration.ActiveDirectory Then
            ' Lets the user pick binding options with an empty domain name, then rebuilds the
            ' domain tree so a newly added domain appears.
            ADConnectionManager.GetBindingOptions("", False, Nothing)
            RefreshDomain()
        Else
            MessageBox.Show("This option is applicable for enumerating computers in a domain using Active Directory Services.", Hyper_V_Suite_Common.mGlob.PRODUCT_NAME, MessageBoxButton.OK, MessageBoxImage.Information)
        End If
    End Sub

    ''' <summary>
    ''' Create Treenodes for Each Domain  (Level 2) 
    ''' </summary>
    Private Sub CopyDomainsData(ByVal LstDomains As List(Of String))
        Dim objSubItem As TreeViewItem = Nothing
        Dim ChildItem As TreeViewItem = Nothing
        ' The first item of EnterpriseTree is the root node; each domain becomes one of its
        ' children.
        Dim SubNode As TreeViewItem = EnterpriseTree.Items.Item(0)
        ' An empty list leaves the root's existing children in place instead of clearing them.
        If LstDomains.Count <> 0 Then
            'Assign an Event Handler for Expanded Event
            EnterpriseTree.AddHandler(TreeViewItem.ExpandedEvent, New RoutedEventHandler(AddressOf ParentNode_Expanded))
            SubNode.Items.Clear()
            For Each StrDomainName In LstDomains
                Dim ParentStackPanel As New StackPanel()
                ParentStackPanel.Orientation = Orientation.Horizontal
                ParentStackPanel.Height = 15
                ParentStackPanel.Width = 150

                Dim tb As New TextBlock()
                Dim myBitmapImage As New System.Windows.Media.Imaging.BitmapImage()
                myBitmapImage.UriSource = New Uri("/Images/domain.png", UriKind.Relative)
                Dim myImage As New Image()
                myImage.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/Images/domain.png", UriKind.Relative))
                myImage.Height = 15
                ' The hidden progress bar becomes a second child of the domain node, next to the
                ' placeholder.
                Dim myProgBar As New ProgressBar()
                myProgBar.Visibility = Visibility.Hidden
                myProgBar.Orientation = Orientation.Vertical
                myProgBar.Width = 50
                ParentStackPanel.Children.Add(myImage)
                tb.Text = StrDomainName
                ParentStackPanel.Children.Add(tb)
                objSubItem = New TreeViewItem()
                ' An empty placeholder child gives the domain node an expander arrow before its
                ' hosts are known; ParentNode_Expanded clears it before loading real children.
                ChildItem = New TreeViewItem()
                objSubItem.Header = ParentStackPanel
                objSubItem.Visibility = Visibility.Visible
                ' ParentNode_Expanded branches on this tag to treat the node as a domain.
                objSubItem.Tag = "Domain"
                objSubItem.Items.Add(ChildItem)
                objSubItem.Items.Add(myProgBar)

                objSubItem.Margin = New System.Windows.Thickness(4)
                SubNode.Items.Add(objSubItem)
                ParentStackPanel = Nothing

            Next
        End If
    End Sub
    ''' <summary>
    ''' Handles the bubbling Expanded event for every node in the tree, loading hosts under a domain
    ''' node or VMs under a host node the first time each is expanded.
    ''' </summary>
    Private Sub ParentNode_Expanded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim ObjSubItem As New TreeViewItem
        Dim TextBlock As New TextBlock()
        Dim ParentStackPanel As New StackPanel()
        Try
            Mouse.OverrideCursor = Cursors.Wait
            ' e.OriginalSource is the node that was actually expanded, not the tree that handles
            ' the bubbled event.
            tvwSenderNode = e.OriginalSource
            ' Marking the node before loading means a failed load is not retried until
            ' RefreshDomain clears the list.
            If AlreadyExpandedList.Contains(tvwSenderNode) Then
                Exit Sub
            Else
                AlreadyExpandedList.Add(tvwSenderNode)
            End If

            If tvwSenderNode.Tag = "Domain" Then

                ParentStackPanel = CType(tvwSenderNode.Header(), StackPanel)
                tvwSenderNode.Items.Clear()
                ' The header is an image plus one TextBlock; the last TextBlock found supplies the
                ' domain name.
                For Each TxtChild In ParentStackPanel.Children
                    If TxtChild.GetType().ToString = "System.Windows.Controls.TextBlock" Then
                        TextBlock = CType(TxtChild, TextBlock)
                        SelectedDomain = TextBlock.Text
                    End If
                Next

                ' Without a scan profile, hosts come from the enumeration mode; with one, only the
                ' profile's hosts for this node are loaded.
                If IsNothing(ScanProfileName) Then
                    If ADConnectionManager.EnumerationMode = ServerEnumeration.BrowserService Then
                        ' The "ConnectDomain" process fills Username, Password and
                        ' IsLocalCredential, so it must run before the host lookup that uses them.
                        Me.objStatusUpdater.StartProcess(Nothing, "ConnectDomain", Nothing)

                        DomainsData.GetHostsinDomainForBrowserService(SelectedDomain, tvwSenderNode, Username, Password, IsLocalCredential)

                    ElseIf ADConnectionManager.EnumerationMode = ServerEnumeration.ActiveDirectory Then
                        ' The "LoadServers" process adds computers to tvwSenderNode, which was set
                        ' just above, before AddNodesForAD runs for the same node.
                        Me.objStatusUpdater.StartProcess(Nothing, "LoadServers", Nothing)
                        DomainsData.AddNodesForAD(tvwSenderNode, SelectedDomain, "Computers", False)
                    End If
                Else

                    LoadHostComputersForScanProfile(tvwSenderNode, ScanProfileName, SelectedDomain)
                End If

                ' When nothing was added, a "No Host Found" child is shown instead; its "NoHost"
                ' tag matches no branch in the expansion or selection handlers, so it does nothing
                ' when clicked.
                If tvwSenderNode.Items.Count = 0 Then

                    ParentStackPanel = New StackPanel()
                    ParentStackPanel.Orientation = Orientation.Horizontal
                    TextBlock = New TextBlock()

                    Dim MyImage As New Image()
                    MyImage.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/Images/nodomain.png", UriKind.Relative))
                    MyImage.Height = 15
                    ParentStackPanel.Children.Add(MyImage)
                    TextBlock.Text = "No Host Found"
                    ParentStackPanel.Children.Add(TextBlock)

                    ObjSubItem.Header = ParentStackPanel
                    ObjSubItem.Tag = "NoHost"
                    ObjSubItem.Margin = New System.Windows.Thickness(4)
                    tvwSenderNode.Items.Add(ObjSubItem)
                    ' Re-expanding raises Expanded again, but the node is already in
                    ' AlreadyExpandedList, so that call exits at once.
                    tvwSenderNode.IsExpanded = True
                    ' Exit Sub inside Try still runs the Finally block, so the wait cursor is
                    ' always reset.
                    Exit Sub

                End If

            ElseIf tvwSenderNode.Tag = "HOST" Then
                Dim ObjDomain As TreeViewItem
                ' A host node sits directly under its domain node, so the parent's header supplies
                ' SelectedDomain before the host's own header supplies SelectedHost.
                ObjDomain = tvwSenderNode.Parent
                ParentStackPanel = ObjDomain.Header
                tvwSenderNode.Items.Clear()
                For Each TxtChild In ParentStackPanel.Children
                    If TxtChild.GetType().ToString = "System.Windows.Controls.TextBlock" Then
                        TextBlock = CType(TxtChild, TextBlock)
                        SelectedDomain = TextBlock.Text
                    End If
                Next
                ParentStackPanel = CType(tvwSenderNode.Header(), StackPanel)
                tvwSenderNode.Items.Clear()
                For Each TxtChild In ParentStackPanel.Children
                    If TxtChild.GetType().ToString = "System.Windows.Controls.TextBlock" Then
                        TextBlock = CType(TxtChild, TextBlock)
                        SelectedHost = TextBlock.Text
                    End If
                Next

                ' The "LoadVMs" process replaces LstHosts with the VM names for SelectedHost,
                ' which EnterpriseTree_LoadVMs then adds as children; swapping these two calls
                ' would show the previous host's VMs.
                Me.objStatusUpdater.StartProcess(Nothing, "LoadVMs", Nothing)
                EnterpriseTree_LoadVMs(tvwSenderNode, LstHosts)

            End If
        Catch ex As Exception
            ' Errors are logged and not rethrown, so a failed expansion leaves the node with
            ' whatever children were added before the failure.
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "VMSettingsReport", "ParentNode_Expanded")
        Finally
            Mouse.OverrideCursor = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Adds one child per name, tagged "VM" and with no placeholder, so VM nodes have no expander;
    ''' an empty list adds nothing, and on an error the children already added remain.
    ''' </summary>
    Private Sub EnterpriseTree_LoadVMs(ByVal Node As TreeViewItem, ByVal LstHosts As List(Of String))
        Dim ObjSubItem As New TreeViewItem
        Dim TextBlock As New TextBlock()
        Dim ParentStackPanel As New StackPanel()
        Try
            For Each StrHost As String In LstHosts
                ParentStackPanel = New StackPanel()
                ParentStackPanel.Orientation = Orientation.Horizontal
                TextBlock = New TextBlock()

                Dim MyImage As New Image()
                MyImage.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/Images/computers.png", UriKind.Relative))
                MyImage.Height = 15
                ParentStackPanel.Children.Add(MyImage)
                TextBlock.Text = StrHost
                ParentStackPanel.Children.Add(TextBlock)

                ObjSubItem = New TreeViewItem()

                ObjSubItem.Header = ParentStackPanel
                ObjSubItem.Tag = "VM"
                ObjSubItem.Margin = New System.Windows.Thickness(4)
                Node.Items.Add(ObjSubItem)

            Next
        Catch ex As Exception
            ObjSubItem = Nothing
            TextBlock = Nothing
            ParentStackPanel = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Turns a host or VM selection into a report: it reads names from the node headers, sets the
    ''' shared IS_RESOURCE_* flags and calls NodeClicked; selecting a domain, profile or "No Host
    ''' Found" node runs no report.
    ''' </summary>
    Private Sub EnterpriseTree_SelectedItemChanged(ByVal sender As System.Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of System.Object)) Handles EnterpriseTree.SelectedItemChanged
        ' Only events raised by the tree itself are handled, matching the tab control's check.
        If String.Equals(e.OriginalSource.Name.ToString, "EnterpriseTree", StringComparison.InvariantCultureIgnoreCase) Then
            Dim tvDomain As TreeView
            tvDomain = e.OriginalSource
            Dim ParentStackPanel As New StackPanel
            Dim TextBlock As New TextBlock()
            Dim ObjStackPanel As New StackPanel
            Dim objTextBlock_DomainName As New TextBlock()
            Dim TextBlockProfile As New StackPanel
            Dim TextBlock_Profile As New TextBlock()


            Try
                'Node : Host
                If tvDomain.SelectedItem.Tag = "HOST" Then
                    ParentStackPanel = CType(tvDomain.SelectedItem.Header, StackPanel)
                    For Each TxtChild In ParentStackPanel.Children
                        If TxtChild.GetType().ToString = "System.Windows.Controls.TextBlock" Then
                            TextBlock = CType(TxtChild, TextBlock)
                            SelectedHost = TextBlock.Text
                        End If
                    Next
                    ' For a host node, the parent node's header holds the domain name.
                    ObjStackPanel = CType(tvDomain.SelectedItem.Parent.Header, StackPanel)
                    For Each TxtChild In ObjStackPanel.Children
                        If TxtChild.GetType().ToString = "System.Windows.Controls.TextBlock" Then
                            objTextBlock_DomainName = CType(TxtChild, TextBlock)
                            SelectedDomain = objTextBlock_DomainName.Text
                        End If
                    Next
                    ' Exactly one resource flag is set so NodeClicked picks the host report.
                    IS_RESOURCE_HOST = True
                    IS_RESOURCE_DOMAIN = False
                    IS_RESOURCE_VM = False
                    SetNodeSel(SelectedDomain, SelectedHost, "", Me)
                    NodeClicked(False, ReportDate, ReportStatus)
                ElseIf tvDomain.SelectedItem.Tag = "VM" Then
                    Dim TreeHost As TreeViewItem
                    ' A VM node sits two levels under its domain; for a tree Domain1 > Host1 >
                    ' VM1, selecting VM1 reads Domain1 from the grandparent, Host1 from the parent
                    ' and VM1 from the node itself.
                    TreeHost = tvDomain.SelectedItem.Parent.Parent
                    ObjStackPanel = TreeHost.Header
                    For Each TxtChild In ObjStackPanel.Children
                        If TxtChild.GetType().ToString = "System.Windows.Controls.TextBlock" Then
                            objTextBlock_DomainName = CType(TxtChild, TextBlock)
                            SelectedDomain = objTextBlock_DomainName.Text
                        End If
                    Next

                    TreeHost = tvDomain.SelectedItem.Parent
                    ParentStackPanel = New StackPanel()
                    ParentStackPanel = TreeHost.Header
                    For Each TxtChild In ParentStackPanel.Children
                        If TxtChild.GetType().ToString = "System.Windows.Controls.TextBlock" Then
                            TextBlock = CType(TxtChild, TextBlock)
                            SelectedHost = TextBlock.Text
                        End If
                    Next

                    TreeHost = tvDomain.SelectedItem

                    TextBlockProfile = New StackPanel()

                    TextBlockProfile = TreeHost.Header

                    For Each TxtChild In TextBlockProfile.Children
                        If TxtChild.GetType().ToString = "System.Windows.Controls.TextBlock" Then
                            TextBlock_Profile = CType(TxtChild, TextBlock)
                            SelectedVM = TextBlock_Profile.Text
                        End If
                    Next


                    IS_RESOURCE_HOST = False
                    IS_RESOURCE_DOMAIN = False
                    IS_RESOURCE_VM = True
                    SetNodeSel(SelectedDomain, SelectedHost, SelectedVM, Me)
                    ' The VM path passes True as ABForced while the host path passes False;
                    ' ReportDate and ReportStatus are passed ByRef so the report step can update
                    ' them.
                    NodeClicked(True, ReportDate, ReportStatus)
                End If
            Catch ex As Exception
                Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "VMSettingsReport", "tvwEnterprise_SelectedItemChanged")
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Pushes the current selection into the shared data handler, checks the tables, clears the
    ''' grid, generates the report chosen by the IS_RESOURCE_* flags, refills the grid from
    ''' ReportViewerSQLQuery and enables the action buttons to match the row count.
    ''' </summary>
    Public Sub NodeClicked(ByVal ABForced As Boolean, ByRef ReportGenerated As String, ByRef ReportStatus As String)
        Try
            Mouse.OverrideCursor = Cursors.Wait
            ' With no domain selected, the data handler keeps whatever domain and host it held
            ' before.
            If String.IsNullOrEmpty(SelectedDomain) = False Then
                GObj_DataHandler.GstrCustomDomainName = SelectedDomain
                GObj_DataHandler.GStr_Host = SelectedHost
            End If

            ' Here the table check is given "." rather than the resource category used on load,
            ' and it runs only for the MDB or SQL back end.
            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                GObj_DataHandler.CheckDb(".")
            ElseIf ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
                GObj_DataHandler.CheckSQLDBTables(".")
            End If

            GObj_DataHandler.GStr_Tab = ResourceCategoryName

            ' ItemsSource must be cleared before Items.Clear, because WPF does not allow the Items
            ' collection to be changed while ItemsSource is set.
            Me.DisplayList.ItemsSource = Nothing
            Me.DisplayList.Items.Clear()
            Me.DisplayGridView.Columns.Clear()

            ' Host takes priority over domain, then VM; if no flag is set no report is generated,
            ' but the grid is still filled from the query already stored.
            If IS_RESOURCE_HOST = True Then
                GenerateReportForHost(ABForced, True, ReportGenerated, ReportStatus)
            ElseIf IS_RESOURCE_DOMAIN Then
                ShowReport(ABForced, True, ReportGenerated, ReportStatus)
            ElseIf IS_RESOURCE_VM Then
                GenerateReportForVM(ABForced, True, ReportGenerated, ReportStatus)
            End If

            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                FillDGridEx(Me.DisplayList, Me.DisplayGridView, Me.ReportViewerSQLQuery, Me.ReportDBName, "", False, False, True)
            Else
                FillDGridSQLEX(Me.DisplayList, Me.DisplayGridView, Me.ReportViewerSQLQuery, Me.ReportDBName, "", False, False, True)
            End If
            ' Overwrites the report name passed to the constructor, so later email and export
            ' calls use "VM Settings".
            Me.ReportName = "VM Settings"

            ' The Refresh button is only ever enabled here; when the grid is empty, Email and
            ' Export are disabled but Refresh keeps its state.
            If Me.DisplayList.Items.Count > 0 Then
                Me.EmailButton.IsEnabled = True
                Me.ExportButton.IsEnabled = True
                Me.RefreshButton.IsEnabled = True
            Else

                Me.ExportButton.IsEnabled = False
                Me.EmailButton.IsEnabled = False
            End If

        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "VMSettingsReport", "NodeClicked")
        Finally
            Mouse.OverrideCursor = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Re-enumerates domains, rebuilds the domain nodes, forgets which nodes were expanded and
    ''' records the refresh time before updating the tab selection.
    ''' </summary>
    Public Sub RefreshDomain()
        Dim blnIsQueryProcessingRequired As Boolean
        If GObj_DataHandler.GStr_Resource = "Domains" Or _
            GObj_DataHandler.GStr_Resource = "NetworkConfigurations" Or _
            GObj_DataHandler.GStr_Resource = "Replication" Or _
            GObj_DataHandler.GStr_Resource = "Memory" Or _
            GObj_DataHandler.GStr_Resource = "CurrentStatus" Or _
            GObj_DataHandler.GStr_Resource = "DVDDrive" Or _
            GObj_DataHandler.GStr_Resource = "IntegrationServices" Or _
            GObj_DataHandler.GStr_Resource = "Summary" Or _
            GObj_DataHandler.GStr_Resource = "Processor" Or _
            GObj_DataHandler.GStr_Resource = "Networking" Or _
            GObj_DataHandler.GStr_Resource = "Snapshots" Or _
            GObj_DataHandler.GStr_Resource = "HardDisk" Then
            blnIsQueryProcessingRequired = True
        Else
            blnIsQueryProcessingRequired = False
        End If
        LstDomains.Clear()
        If ADConnectionManager.EnumerationMode = ServerEnumeration.BrowserService Then
            DomainsData.GetDomainsForBrowserService(LstDomains, "computers", False)
        ElseIf ADConnectionManager.EnumerationMode = ServerEnumeration.ActiveDirectory Then
            DomainsData.GetDomainsAD(LstDomains, "computers", False)
        End If
        CopyDomainsData(LstDomains)
        ' Cleared after the rebuild because the old nodes are gone; if the enumeration returned no
        ' domains, the old nodes stay and will load again on their next expansion.
        AlreadyExpandedList.Clear()
        GDt_TreeLastRefresh = Hyper_V_Suite_Common.mGlob.TreeLastRefreshed
        SetTabSel(Me, GObj_DataHandler.GStr_Resource, True)
    End Sub
    Public Sub RefreshData()
        Dim StrReportDate As String = String.Empty
        ' The literal True is passed to the ByRef String ReportStatus, so it arrives as "True" and
        ' any change made to it is discarded.
        NodeClicked(True, StrReportDate, True)
        ' The stored ReportDate is kept when report generation did not supply a new date.
        If String.IsNullOrEmpty(StrReportDate) = False Then
            ReportDate = StrReportDate
        End If
    End Sub
#Region "Process Management"
    Private Sub objStatusUpdater_ProcessStart(ByVal sender As Object, ByVal e As ProcessStartEventArgs) Handles objStatusUpdater.ProcessStart
        ' Each step runs as a non-cancellable marquee-style process, since no step reports
        ' measurable progress.
        objStatusUpdater.CanCancel = False
        objStatusUpdater.MarqueeStyle = True

        Try
            ' The names match the StartProcess calls in ParentNode_Expanded; any other name does
            ' nothing.
            Select Case e.ProcessName
                Case "LoadServers"
                    LoadServers()
                Case "LoadVMs"
                    LstHosts = LoadVMs(SelectedHost)
                Case "ConnectDomain"
                    ' Status text is passed through the Dispatcher so the update reaches the UI
                    ' thread, whichever thread raises ProcessStart.
                    Me.Dispatcher.Invoke(DirectCast(Sub()
                                                        objStatusUpdater.OnProcessStatusUpdate("Contacting '" & SelectedDomain & "' Domain...")
                                                    End Sub, Action))

                    ' Credentials are read only when binding options exist for the domain;
                    ' otherwise Username, Password and IsLocalCredential keep their earlier
                    ' values.
                    If ADConnectionManager.GetBindingOptions(SelectedDomain, False, Nothing) Then
                        ADConnectionManager.GetBindingCredentials(SelectedDomain, Username, Password, IsLocalCredential)
                        ADConnectionManager.IsLocalBinding = IsLocalCredential
                    End If
            End Select
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "VMSettingsReport", "objStatusUpdater_ProcessStart")
        End Try
    End Sub
    ''' <summary>
    ''' Adds the Active Directory computers of SelectedDomain under tvwSenderNode; on an error it
    ''' logs the failure and returns Nothing.
    ''' </summary>
    Public Function LoadServers() As Dictionary(Of String, String)
        Try
            Me.Dispatcher.Invoke(DirectCast(Sub()
                                                objStatusUpdater.OnProcessStatusUpdate("Collecting server list for '" & SelectedDomain & "' Domain...")
                                            End Sub, Action))
            DomainsData.GetComputerinDomainAD(tvwSenderNode, SelectedDomain, "Computers", False)
            Return LstServers
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "VMSettingReport", "LoadServers")
        End Try
    End Function
    ''' <summary>
    ''' Looks up the stored credentials for SelectedDomain and asks GetVMList for the host's VMs;
    ''' when no binding options exist for the domain it returns an empty list.
    ''' </summary>
    Public Function LoadVMs(ByVal strHost As String) As List(Of String)
        Me.Dispatcher.Invoke(DirectCast(Sub()
                                            objStatusUpdater.OnProcessStatusUpdate("Collecting VM list for '" & strHost & "' Host...")
                                        End Sub, Action))
        Dim strUsername As String = String.Empty
        Dim strPassword As String = String.Empty
        Dim lstStatus As New List(Of String)
        If ADConnectionManager.GetBindingOptions(SelectedDomain, False, Nothing) Then
            ADConnectionManager.GetUserNamePasswordForDomain(SelectedDomain, strUsername, strPassword)
            lstStatus = Hyper_V_Suite_Common.mGlob.GetVMList(strHost, strUsername, strPassword)
        End If
        Return lstStatus
    End Function
#End Region
    ''' <summary>
    ''' The button's caption serves as its state: "Apply Profile" runs the profile dialog and loads
    ''' its hosts, while "Clear Profile" drops the profile and rebuilds the domain tree.
    ''' </summary>
    Private Sub ScanProfileButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim blnApplyProfileClickStatus As Boolean
        Dim ProfileApplyResult As ScanProfileDialogResultEnum
        Dim StrProfileName As String = ""
        Dim strProfilePath As String = ""
        Dim lstProfileHosts As New List(Of String)
        Select Case Me.ApplyScanText.Text
            Case "Apply Profile"
                Dim Style As ScanProfileDialogStyleEnum = ScanProfileDialogStyleEnum.spDialogStyleApplyCancel
                blnApplyProfileClickStatus = InvokeScanProfileMgr(Style, ProfileApplyResult, Nothing, Me.ScanProfileName, StrProfileName)
                ' The profile is applied when the dialog reports spDialogResultApply or when the
                ' call itself returns True.
                If ProfileApplyResult = ScanProfileDialogResultEnum.spDialogResultApply Or blnApplyProfileClickStatus = True Then
                    ' ApplyScanProfile fills lstProfileHosts with the profile's hosts.
                    mGlob.ApplyScanProfile(lstProfileHosts, StrProfileName)
                    ' ScanProfileName is set before CopyDomainsData1 runs because that method puts
                    ' the name in the new node's header, and ParentNode_Expanded relies on it to
                    ' load profile hosts.
                    Me.ScanProfileName = StrProfileName

                    CopyDomainsData1(lstProfileHosts)
                    Me.ApplyScanText.Text = "Clear Profile"
                End If

            Case "Clear Profile"
                Me.ScanProfileName = Nothing
                Me.RefreshDomain()
                Me.ApplyScanText.Text = "Apply Profile"
        End Select
    End Sub
    ''' <summary>
    ''' Create Treenodes for Each Domain  (Level 2) 
    ''' </summary>
    Private Sub CopyDomainsData1(ByVal LstDomains As List(Of String))
        Dim objSubItem As TreeViewItem = Nothing
        Dim ChildItem As TreeViewItem = Nothing
        ' Replaces the root's children with one "Scan Profiles (name)" node holding one child per
        ' profile host; an empty host list leaves the tree unchanged although the caption still
        ' changes to "Clear Profile".
        Dim SubNode As TreeViewItem = EnterpriseTree.Items.Item(0)
        Dim objSubItemProfile As TreeViewItem = Nothing
        Dim objSubItemHost As TreeViewItem = Nothing
        If LstDomains.Count <> 0 Then
            'Assign an Event Handler for Expanded Event
            EnterpriseTree.AddHandler(TreeViewItem.ExpandedEvent, New RoutedEventHandler(AddressOf ParentNode_Expanded))
            SubNode.Items.Clear()


            Dim ParentStackPanel As New StackPanel()
            ParentStackPanel.Orientation = Orientation.Horizontal
            ParentStackPanel.Height = 15
            ParentStackPanel.Width = 150

            Dim tb As New TextBlock()
            Dim myBitmapImage As New System.Windows.Media.Imaging.BitmapImage()
            myBitmapImage.UriSource = New Uri("/Images/domain.png", UriKind.Relative)
            Dim myImage As New Image()
            myImage.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/Images/domain.png", UriKind.Relative))
            myImage.Height = 15


            ParentStackPanel.Children.Add(myImage)
            tb.Text = "Scan Profiles (" & Me.ScanProfileName & ")"

            ParentStackPanel.Children.Add(tb)


            objSubItem = New TreeViewItem()
            objSubItem.Header = ParentStackPanel
            objSubItem.Visibility = Visibility.Visible
            objSubItem.Tag = "ScanProfiles"
            objSubItem.Margin = New System.Windows.Thickness(4)
            ' The profile node is added already expanded, so the host nodes under it show at once.
            objSubItem.IsExpanded = True
            ParentStackPanel = Nothing
            SubNode.Items.Add(objSubItem)

            For Each StrHostName In LstDomains
                ParentStackPanel = New StackPanel()
                ParentStackPanel.Orientation = Orientation.Horizontal
                ParentStackPanel.Height = 15
                ParentStackPanel.Width = 150

                tb = New TextBlock()
                myBitmapImage = New System.Windows.Media.Imaging.BitmapImage()
                myBitmapImage.UriSource = New Uri("/Images/domain.png", UriKind.Relative)
                myImage = New Image()
                myImage.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/Images/domain.png", UriKind.Relative))
                myImage.Height = 15
                Dim myProgBar As New ProgressBar()
                myProgBar.Visibility = Visibility.Hidden
                myProgBar.Orientation = Orientation.Vertical
                myProgBar.Width = 50
                ParentStackPanel.Children.Add(myImage)
                tb.Text = StrHostName
                ParentStackPanel.Children.Add(tb)
                ' SubNode is reused for each host node, since the root reference is no longer
                ' needed after the profile node was added.
                SubNode = New TreeViewItem()
                objSubItemHost = New TreeViewItem()
                ChildItem = New TreeViewItem()
                SubNode.Header = ParentStackPanel
                SubNode.Visibility = Visibility.Visible
                ' Host nodes carry the "Domain" tag, so expanding one runs the domain branch of
                ' ParentNode_Expanded, which takes this text as SelectedDomain and, with
                ' ScanProfileName set, calls LoadHostComputersForScanProfile.
                SubNode.Tag = "Domain"
                SubNode.Margin = New System.Windows.Thickness(4)
                ' The empty child gives the host node an expander arrow until its real children
                ' are loaded.
                SubNode.Items.Add(objSubItemHost)
                objSubItem.Items.Add(SubNode)
                ParentStackPanel = Nothing
            Next
        End If
    End Sub

    Public Class MyTreeItem
        Public Property Img As Image

        Public Property Name As String
    End Class
End Class
End Namespace
