' Builds a WPF tree of domains, hosts and virtual machines with a checkbox on each host and VM,
' and records what is ticked in shared dictionaries for the rest of the program to read. The
' constructor either enumerates domains and adds lazy domain nodes, or in edit mode reads a saved
' task's rows and builds hosts and VMs already ticked. Expanding a node runs ParentNode_Expanded,
' which fills a domain with hosts (from a servers table, a directory servers table or a scan
' profile) or a host with VMs, sending slow steps through objStatusUpdater.StartProcess to the
' ProcessStart handler by process name. The checkbox handlers keep Hostlist and HostsDomain in
' step, AlreadyExpandedList stops a node being filled twice, and HostsCredentials caches one
' credential string per domain.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Imaging
Imports System.Windows.Input
Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Common.ADConnectionManager
Imports Hyper_V_Suite_Common.Constants

Namespace Pelvera.Hyper_V.UI
Partial Public Class pgDomainSelection
    Inherits System.Windows.Controls.Page
    ''' <summary>
    ''' Domain names gathered by GetDomainsForBrowserService or GetDomainsAD; it is cleared before
    ''' each refill so FillDomains gets only the current enumeration.
    ''' </summary>
    Dim DomainList As New List(Of String)
    ''' <summary>
    ''' Declared WithEvents so its ProcessStart event reaches objStatusUpdater_ProcessStart, where
    ''' the named steps (ConnectDomain, LoadServers, LoadVMs and others) are run.
    ''' </summary>
    Private WithEvents objStatusUpdater As Global.Pelvera.Windows.Application.UI.ProcessStatusUpdater = New Global.Pelvera.Windows.Application.UI.ProcessStatusUpdater(False)
    ''' <summary>
    ''' Used only by AddNodesForAD to pull the computers of a domain when binding options exist for
    ''' it.
    ''' </summary>
    Dim DomainsData As New GetDomainsData

    ''' <summary>
    ''' Backing store for IsLocalCredential, which exposes this Boolean as a String.
    ''' </summary>
    Private _isLocalCredential As Boolean

    ''' <summary>
    ''' VM names of the host loaded by the LoadVMs step; ParentNode_Expanded hands this list to
    ''' FillVMsCheckBox right after starting that step.
    ''' </summary>
    Private vmList As New List(Of String)
    Public Property Username As String
    Public Property Password As String
    ''' <summary>
    ''' The getter yields "True" or "False" through CStr, and the setter parses with CBool, so any
    ''' text that is not a Boolean or a number throws InvalidCastException. When passed ByRef, as in
    ''' the ConnectDomain step, Visual Basic copies the value back through this setter.
    ''' </summary>
    Public Property IsLocalCredential As String
        Get
            Return CStr(_isLocalCredential)
        End Get
        Set(value As String)
            _isLocalCredential = CBool(value)
        End Set
    End Property
    ''' <summary>
    ''' Set by ParentNode_Expanded from the expanded node's header and read by the status steps and
    ''' LoadVMs, so it always names the domain of the node being filled.
    ''' </summary>
    Public Property SelectedDomain As String
    ''' <summary>
    ''' Taken from the host checkbox's Content when a host node expands; the LoadVMs step reads it.
    ''' </summary>
    Public Property SelectedHost As String
    Public Property SelectedVM As String

    ''' <summary>
    ''' While this holds a profile name, expanding a domain node loads hosts from that profile
    ''' instead of enumerating the domain; Nothing restores normal enumeration.
    ''' </summary>
    Public Property ScanProfileName As String

    Private Sub pgDomainSelection_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

    End Sub
    ''' <summary>
    ''' With IsEdit False the page lists all domains as lazy nodes; with IsEdit True it rebuilds the
    ''' selections saved under TaskName, reading them from the schedule store.
    ''' </summary>
    Public Sub New(ByVal IsEdit As Boolean, Optional ByVal TaskName As String = "")
        InitializeComponent()

        If IsEdit = False Then
            DomainList.Clear()
            ' The global enumeration mode picks the domain source; if it is neither mode,
            ' DomainList stays empty and FillDomains leaves the tree as it is.
            If ADConnectionManager.EnumerationMode = ServerEnumeration.BrowserService Then
                GetDomainsForBrowserService(DomainList, "computers", False)
            ElseIf ADConnectionManager.EnumerationMode = ServerEnumeration.ActiveDirectory Then
                GetDomainsAD(DomainList, "computers", False)
            End If

            FillDomains(DomainList)
        Else
            ' Edit mode adds no Expanded handler here; the nodes it builds are also put in
            ' AlreadyExpandedList, so a later handler leaves their saved children in place.
            RootNode.Items.Clear()
            Dim DomainHost As New Dictionary(Of String, String)

            ' The MDB back end reads the HyperVInfo.src file under CurrentPath, the other back end
            ' the "Schedule" SQL database; IIf evaluates both arguments, so both helpers are
            ' called whichever back end is set.
            Call GetHostDomain(IIf(ADConnectionManager.BackEndDatabase = DatabaseOption.MDB, CurrentPath("HyperVInfo.src"), GObj_DataHandler.SingleSQLDbName("Schedule")), TaskName, DomainHost)
            FillDomainsOnLoad(DomainHost, TaskName)
        End If

    End Sub

    ''' <summary>
    ''' hostDomainMap maps a host name to a domain name, as read by GetHostDomain.
    ''' </summary>
    Private Sub FillDomainsOnLoad(hostDomainMap As Dictionary(Of String, String), ByVal taskName As String)
        ' Collects the distinct domain names in the order they first appear, for example {h1: d1,
        ' h2: d2, h3: d1} gives [d1, d2], one tree node per domain.
        Dim tmpDomain = New List(Of String)

        For Each i In hostDomainMap.Values
            If Not tmpDomain.Contains(i) Then
                tmpDomain.Add(i)
            End If
        Next

        Dim tvItem As TreeViewItem
        Dim DomainItem As TreeViewItem = Nothing

        ' The first item of EnterpriseTreeView must be a TreeViewItem; DirectCast throws
        ' otherwise.
        tvItem = DirectCast(EnterpriseTreeView.Items.Item(0), TreeViewItem)

        For Each s As String In tmpDomain
            Dim stkPnlDomain As New StackPanel
            stkPnlDomain.Orientation = Controls.Orientation.Horizontal
            stkPnlDomain.Height = 15
            stkPnlDomain.Width = 150

            Dim NameDomain As New TextBlock
            Dim b As New BitmapImage
            b.UriSource = New Uri("/Images/domain.png", UriKind.Relative)

            Dim DomainImage As New Image
            DomainImage.Source = New BitmapImage(New Uri("/Images/domain.png", UriKind.Relative))
            DomainImage.Height = 15
            ' The progress bar gets Visibility 1, which is Hidden, so it keeps its space without
            ' showing; the domain node itself gets 0, Visible.
            Dim obj As New ProgressBar
            obj.Visibility = 1
            obj.Orientation = System.Windows.Controls.Orientation.Vertical
            obj.Width = 50
            stkPnlDomain.Children.Add(DomainImage)

            NameDomain.Text = s

            stkPnlDomain.Children.Add(NameDomain)
            DomainItem = New TreeViewItem
            DomainItem.Header = stkPnlDomain
            DomainItem.Visibility = 0

            DomainItem.Tag = "Domain"

            Dim obDomain = New List(Of String)
            ' Picks the hosts whose mapped domain is s; as dictionary keys they are already
            ' unique, so each host appears once under its domain.
            For Each selecteditem In hostDomainMap.Where(Function(cbItem) cbItem.Value = s)
                If (Not obDomain.Contains(selecteditem.Key)) Then
                    obDomain.Add(selecteditem.Key)
                End If
            Next

            ' FillHostsCheckBox clears DomainItem first, so the hidden progress bar is added after
            ' it to end up as the last child.
            Call FillHostsCheckBox(DomainItem, obDomain, s, taskName)
            DomainItem.Items.Add(obj)
            DomainItem.Margin = New Thickness(4)
            tvItem.Items.Add(DomainItem)
            ' Listing the node makes ParentNode_Expanded return early for it, so expanding it
            ' later does not clear the saved hosts and enumerate the domain again.
            AlreadyExpandedList.Add(DomainItem)
            stkPnlDomain = Nothing
        Next
    End Sub

    ''' <summary>
    ''' For each non-blank host name, adds a ticked HOST node whose checkbox is tagged with
    ''' DomainName, then adds that host's saved VMs under it, also ticked. An exception is logged
    ''' and ends the loop, keeping nodes already added; the function returns Nothing.
    ''' </summary>
    Private Function FillHostsCheckBox(ByRef DomainItem As TreeViewItem, ByVal lstHosts As List(Of String), ByVal DomainName As String, ByVal taskName As String) As Object
        Try
            Dim chkList = New TreeViewItem

            DomainItem.Items.Clear()
            For Each lstValue As String In lstHosts
                If Not String.IsNullOrWhiteSpace(lstValue) Then
                    Dim cb As New CheckBox

                    ' The handlers are attached before IsChecked is set below, so the programmatic
                    ' tick fires cboHostMapped_Checked and records the host in Hostlist and
                    ' HostsDomain.
                    AddHandler cb.Checked, AddressOf cboHostMapped_Checked
                    AddHandler cb.Unchecked, AddressOf cboHostMapped_Unchecked
                    Dim stkHost As New StackPanel
                    stkHost.Orientation = Controls.Orientation.Horizontal

                    If Not DomainItem.Items.Contains(lstValue) Then
                        stkHost = New StackPanel
                        stkHost.Orientation = Controls.Orientation.Horizontal
                        cb.Height = 15
                        cb.Content = lstValue
                        cb.Margin = New Thickness(5, 0, 0, 0)
                        cb.Tag = DomainName
                        stkHost.Children.Add(cb)
                        chkList = New TreeViewItem
                        chkList.Header = stkHost
                        chkList.Tag = "HOST"
                        chkList.Margin = New Thickness(4)
                        ' The host node joins the domain node before its VMs are ticked, because
                        ' the VM Checked handler walks up through this node's parents to find the
                        ' domain.
                        DomainItem.Items.Add(chkList)

                        ' Setting IsChecked to True raises Checked, giving Hostlist[host] = "" and
                        ' HostsDomain[host] = DomainName.
                        cb.IsChecked = True

                        Dim lstVMS As New List(Of String)

                        ' Reads the distinct VM names saved for this task and host from the same
                        ' store the constructor used.
                        GetSelectedHostVMS(IIf(ADConnectionManager.BackEndDatabase = DatabaseOption.MDB, CurrentPath("HyperVInfo.src"), GObj_DataHandler.SingleSQLDbName("Schedule")), taskName, lstValue, lstVMS)
                        If (Not lstVMS.Count = 0) Then
                            ' Passing True ticks each VM, so cboVMMapped_Checked records each VM
                            ' against this host.
                            Call FillVMsCheckBox(chkList, lstVMS, True)
                        End If

                        ' Stops a later expansion from replacing the saved VM list with a fresh
                        ' enumeration.
                        AlreadyExpandedList.Add(chkList)
                    End If

                    stkHost = Nothing
                End If
            Next

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "mGlob", "AddNodesForAD")
        End Try
    End Function

    ''' <summary>
    ''' Fills DomainHost with host-to-domain pairs from the task's rows in the schedule details
    ''' table; a host that appears on several rows keeps the domain of the first row read. Under SQL
    ''' the table name gets "Info" inserted, so with a prefix P it reads
    ''' [PInfotblScheduleTaskDetails], and under MDB [PtblScheduleTaskDetails].
    ''' </summary>
    Public Sub GetHostDomain(ByVal strDatabaseName As String, ByVal strTaskName As String, ByRef DomainHost As Dictionary(Of String, String))
        ' Any runtime error jumps to ErrorHandler, which resumes at ExitS to close the recordset
        ' and connection; DomainHost keeps the rows read before the error.
        On Error GoTo ErrorHandler
        Dim blnFlag As Boolean
        Dim cn As Object = Nothing
        Dim rs As Object = Nothing
        Dim blnOpened As Boolean
        Dim strTable As String
        Dim strCriteria As String
        blnFlag = False
        blnOpened = False

        Dim UI As String = String.Empty
        If ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
            UI = "Info"
        End If

        strTable = "[" & ADConnectionManager.GetSQLTablesName & UI & "tblScheduleTaskDetails]"
        strCriteria = " WHERE [TaskName] = " & Quotes(strTaskName)

        ' Both back ends follow the same steps, open connection, open a forward-only read-only
        ' recordset, read, close, but through different helper sets, so each step branches on
        ' BackEndDatabase.
        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
            cn = CreateObject("ADODB.Connection")
            blnFlag = OpenConnection(cn, strDatabaseName)
        Else
            blnFlag = OpenDBConnectionEx(cn, strDatabaseName)
        End If
        If blnFlag Then
            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                rs = CreateObject("ADODB.Recordset")
                blnOpened = OpenRecordSet(rs, "SELECT [Domain Name], [Host Name] FROM " & strTable & strCriteria, cn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
            Else
                blnOpened = OpenRecordsetEx(cn, rs, "SELECT [Domain Name], [Host Name] FROM " & strTable & strCriteria)
            End If
            If blnOpened Then
                Do While Not rs.eof
                    ' Skipping keys already present avoids the ArgumentException Dictionary.Add
                    ' throws for a duplicate host.
                    If Not DomainHost.Keys.Contains(rs("Host Name").Value) Then
                        DomainHost.Add(rs("Host Name").Value, rs("Domain Name").Value)
                    End If
                    rs.MoveNext()
                Loop
            End If
            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                CloseRecordset(rs)
            Else
                CloseRecordsetEx(rs)
            End If
        End If
        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
            CloseConnection(cn)
        Else
            CloseDBConnectionEx(cn)
        End If
' The normal path also falls through here, so the close helpers are called a second time on the
' same objects.
ExitS:
        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
            CloseRecordset(rs)
        Else
            CloseRecordsetEx(rs)
        End If
        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
            CloseConnection(cn)
        Else
            CloseDBConnectionEx(cn)
        End If
        Exit Sub
ErrorHandler:
        Resume ExitS
    End Sub

    ''' <summary>
    ''' Appends to lstVMs the distinct VM names saved for one task and host; the list is not cleared
    ''' first, so names the caller already put in it stay and are not added again.
    ''' </summary>
    Public Sub GetSelectedHostVMS(ByVal strDatabaseName As String, ByVal strTaskName As String, ByVal strHostName As String, ByRef lstVMs As List(Of String))
        On Error GoTo ErrorHandler
        Dim blnFlag As Boolean
        Dim cn As Object = Nothing
        Dim rs As Object = Nothing
        Dim blnOpened As Boolean
        Dim strTable As String
        Dim strCriteria As String
        blnFlag = False
        blnOpened = False

        Dim UI As String = String.Empty
        If ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
            UI = "Info"
        End If

        strTable = "[" & ADConnectionManager.GetSQLTablesName & UI & "tblScheduleTaskDetails]"
        ' Both values go through Quotes before being placed in the SQL text, and the two
        ' conditions narrow the rows to one host of one task.
        strCriteria = " WHERE [TaskName] = " & Quotes(strTaskName) & " And [Host Name] = " & Quotes(strHostName)

        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
            cn = CreateObject("ADODB.Connection")
            blnFlag = OpenConnection(cn, strDatabaseName)
        Else
            blnFlag = OpenDBConnectionEx(cn, strDatabaseName)
        End If
        If blnFlag Then
            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                rs = CreateObject("ADODB.Recordset")
                blnOpened = OpenRecordSet(rs, "SELECT [VM Name] FROM " & strTable & strCriteria, cn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
            Else
                blnOpened = OpenRecordsetEx(cn, rs, "SELECT [VM Name] FROM " & strTable & strCriteria)
            End If
            If blnOpened Then
                Do While Not rs.eof
                    ' One VM can be stored on several rows, so the Contains check keeps each name
                    ' once in the order first read.
                    If Not lstVMs.Contains(rs("VM Name").Value) Then

                        lstVMs.Add(rs("VM Name").Value)
                    End If
                    rs.MoveNext()
                Loop

                If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                    CloseRecordset(rs)
                Else
                    CloseRecordsetEx(rs)
                End If
            End If
            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                CloseConnection(cn)
            Else
                CloseDBConnectionEx(cn)
            End If
        End If
' As in GetHostDomain, this runs on success and after an error, so the close helpers may run
' twice.
ExitS:
        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
            CloseRecordset(rs)
        Else
            CloseRecordsetEx(rs)
        End If
        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
            CloseConnection(cn)
        Else
            CloseDBConnectionEx(cn)
        End If
        Exit Sub
ErrorHandler:
        Resume ExitS
    End Sub
    ''' <summary>
    ''' Builds one lazy domain node per name, each holding an empty placeholder child so the tree
    ''' shows an expander; ParentNode_Expanded clears the placeholder and fills real hosts. An empty
    ''' list leaves the tree and the handlers as they were.
    ''' </summary>
    Private Sub FillDomains(ByVal DomainCollection As List(Of String))

        Dim DomainItem As TreeViewItem = Nothing
        Dim HostItem As TreeViewItem = Nothing

        Dim tvItem As TreeViewItem
        tvItem = DirectCast(EnterpriseTreeView.Items.Item(0), TreeViewItem)

        If (DomainCollection.Count <> 0) Then
            'added for lazy loading
            EnterpriseTreeView.AddHandler(TreeViewItem.ExpandedEvent, New RoutedEventHandler(AddressOf ParentNode_Expanded))

            ' The old domains are removed only when there is a new list to show.
            tvItem.Items.Clear()

            For Each s As String In DomainCollection

                Dim stkPnlDomain As New StackPanel
                stkPnlDomain.Orientation = Controls.Orientation.Horizontal
                stkPnlDomain.Height = 15
                stkPnlDomain.Width = 150

                Dim NameDomain As New TextBlock
                Dim b As New BitmapImage
                b.UriSource = New Uri("/Images/domain.png", UriKind.Relative)

                Dim DomainImage As New Image
                DomainImage.Source = New BitmapImage(New Uri("/Images/domain.png", UriKind.Relative))
                DomainImage.Height = 15
                Dim obj As New ProgressBar
                obj.Visibility = 1
                obj.Orientation = System.Windows.Controls.Orientation.Vertical
                obj.Width = 50
                stkPnlDomain.Children.Add(DomainImage)

                NameDomain.Text = s

                stkPnlDomain.Children.Add(NameDomain)
                DomainItem = New TreeViewItem
                HostItem = New TreeViewItem

                DomainItem.Header = stkPnlDomain
                DomainItem.Visibility = 0

                DomainItem.Tag = "Domain"

                ' The placeholder is what makes the node expandable before any host is known.
                DomainItem.Items.Add(HostItem)

                DomainItem.Items.Add(obj)

                DomainItem.Margin = New Thickness(4)
                tvItem.Items.Add(DomainItem)

                stkPnlDomain = Nothing
            Next

        End If
    End Sub

    ''' <summary>
    ''' Adds a VM node under the host node aTreeView for each non-blank name, tagging each checkbox
    ''' with the host name read from the host header's checkbox. For example, host "HV01" with ["a",
    ''' "", "b"] gives two VM nodes tagged "HV01". An exception ends the loop silently, keeping
    ''' nodes already added.
    ''' </summary>
    Private Sub FillVMsCheckBox(ByVal aTreeView As TreeViewItem, ByVal vmList As List(Of String), Optional ByVal IsChecked As Boolean = False)
        Dim chkList = New TreeViewItem
        Dim vmListNestedStack As New StackPanel
        Dim StkPnlNode As New StackPanel
        Try
            For Each s As String In vmList

                If Not String.IsNullOrWhiteSpace(s) Then
                    vmListNestedStack = New StackPanel
                    vmListNestedStack.Orientation = Controls.Orientation.Horizontal
                    Dim cb As New CheckBox

                    AddHandler cb.Checked, AddressOf cboVMMapped_Checked
                    AddHandler cb.Unchecked, AddressOf cboVMMapped_Unchecked
                    cb.Height = 15
                    cb.Content = s
                    cb.Margin = New Thickness(5, 0, 0, 0)
                    ' Host headers are StackPanels holding one checkbox whose Content is the host
                    ' name; that Content becomes the VM checkbox's Tag.
                    StkPnlNode = aTreeView.Header
                    For Each v In StkPnlNode.Children
                        If v.GetType.ToString = "System.Windows.Controls.CheckBox" Then
                            cb.Tag = v.Content
                        End If
                    Next
                    vmListNestedStack.Children.Add(cb)

                    chkList = New TreeViewItem
                    chkList.Header = vmListNestedStack
                    chkList.Tag = "VM"
                    chkList.Margin = New Thickness(4)
                    ' The VM node is attached before the tick below, so the Checked handler can
                    ' already walk from the checkbox up to the host node.
                    aTreeView.Items.Add(chkList)

                    ' With IsChecked True, ticking raises Checked and records each VM; with False,
                    ' the boxes stay unticked and nothing is recorded.
                    If IsChecked = True Then
                        cb.IsChecked = True
                    End If
                End If
            Next
        Catch ex As Exception
            chkList = Nothing
            vmListNestedStack = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Records a ticked VM: the VM name maps to its host in Hostlist and the host maps to its
    ''' domain in HostsDomain. Ticking "web" under host "HV01" in domain "corp" gives
    ''' Hostlist["web"] = "HV01" and HostsDomain["HV01"] = "corp".
    ''' </summary>
    Private Sub cboVMMapped_Checked(ByVal sender As Object, ByVal e As RoutedEventArgs)

        Dim chkList = New CheckBox
        Dim vmListNestedStack As New StackPanel
        Dim StkPnlNode As New StackPanel
        Dim hostName As String = String.Empty
        Dim domainName As String = String.Empty

        ' The event is raised on the checkbox itself, so OriginalSource is the VM checkbox; its
        ' Parent is the StackPanel that forms the VM node's header.
        chkList = e.OriginalSource
        vmListNestedStack = chkList.Parent

        ' The only checkbox in that panel is this one, and its Tag holds the host name set by
        ' FillVMsCheckBox.
        For Each v In vmListNestedStack.Children
            If (v.GetType.ToString = "System.Windows.Controls.CheckBox") Then
                hostName = v.Tag
            End If
        Next
        ' Three logical parents up from the checkbox (StackPanel, VM node, host node) is the host
        ' node, whose header checkbox carries the domain in its Tag.
        StkPnlNode = e.OriginalSource.Parent.Parent.Parent.Header

        For Each s As Object In StkPnlNode.Children

            Dim d As String = s.GetType.ToString
            If s.GetType.ToString = "System.Windows.Controls.CheckBox" Then
                domainName = s.Tag
            End If

        Next

        ' GetValueOrDefault turns an indeterminate (Nothing) state into False, so only a real tick
        ' records anything.
        If chkList.IsChecked.GetValueOrDefault Then

            ' Existing keys are left alone, so a VM name already recorded, or equal to a ticked
            ' host's name, keeps its first entry.
            If Not Hostlist.ContainsKey(chkList.Content) Then
                Hostlist.Add(chkList.Content, hostName)
            End If

            If Not HostsDomain.ContainsKey(hostName) Then
                HostsDomain.Add(hostName, domainName)
            End If

        End If
    End Sub
    ''' <summary>
    ''' Undoes cboVMMapped_Checked: it removes the VM's entry, and then the host's domain entry only
    ''' when nothing else keeps it. For example, with {"HV01": "", "web": "HV01"}, unticking "web"
    ''' removes only "web", and HV01 stays in HostsDomain because its own key remains.
    ''' </summary>
    Private Sub cboVMMapped_Unchecked(ByVal sender As Object, ByVal e As RoutedEventArgs)

        Dim chkList = New CheckBox
        Dim vmListNestedStack As New StackPanel
        Dim StkPnlNode As New StackPanel
        Dim hostName As String = String.Empty
        Dim DomainName As String = String.Empty

        chkList = e.OriginalSource
        vmListNestedStack = chkList.Parent

        For Each v In vmListNestedStack.Children
            If (v.GetType.ToString = "System.Windows.Controls.CheckBox") Then
                hostName = v.Tag
            End If
        Next
        StkPnlNode = e.OriginalSource.Parent.Parent.Parent.Header

        For Each s As Object In StkPnlNode.Children

            Dim d As String = s.GetType.ToString
            If s.GetType.ToString = "System.Windows.Controls.CheckBox" Then
                DomainName = s.Tag
            End If

        Next

        ' Comparing a Nullable Boolean gives Nothing for the indeterminate state, which If treats
        ' as not true, so only a real untick removes entries.
        If chkList.IsChecked = False Then
            If Hostlist.ContainsKey(chkList.Content) Then
                Hostlist.Remove(chkList.Content)
            End If
            ' The host leaves HostsDomain only when neither its own checkbox nor another of its
            ' VMs is still ticked.
            If HostsDomain.ContainsKey(hostName) AndAlso Not Hostlist.ContainsKey(hostName) AndAlso Not Hostlist.ContainsValue(hostName) Then
                HostsDomain.Remove(hostName)
            End If

        End If
    End Sub

    ''' <summary>
    ''' Ticked names: a host maps to "" and a VM maps to its host. Hosts and VMs share this one key
    ''' space.
    ''' </summary>
    Public Hostlist As New Dictionary(Of String, String)
    ''' <summary>
    ''' Host name to domain name for every host that is ticked itself or has a ticked VM.
    ''' </summary>
    Public HostsDomain As New Dictionary(Of String, String)
    ''' <summary>
    ''' Domain name to "user|password|isLocal"; only the first credentials found for a domain are
    ''' kept.
    ''' </summary>
    Public HostsCredentials As New Dictionary(Of String, String)

    ''' <summary>
    ''' Records a ticked host: its checkbox Content is the host name and its Tag the domain, giving
    ''' Hostlist[host] = "" and HostsDomain[host] = domain.
    ''' </summary>
    Private Sub cboHostMapped_Checked(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim chkList = New CheckBox
        Dim hostName As String = String.Empty
        Dim domainName As String = String.Empty

        chkList = e.OriginalSource
        hostName = chkList.Content
        domainName = chkList.Tag

        If chkList.IsChecked.GetValueOrDefault Then

            If Not Hostlist.ContainsKey(chkList.Content) Then
                ' The empty value marks a host entry, as opposed to a VM entry, whose value is its
                ' host.
                Hostlist.Add(hostName, "")
            End If

            If Not HostsDomain.ContainsKey(hostName) Then
                HostsDomain.Add(hostName, domainName)
            End If

        End If
    End Sub
    ''' <summary>
    ''' Removes a host's own entry; unticking a host does not untick its VMs, so their entries stay.
    ''' </summary>
    Private Sub cboHostMapped_Unchecked(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim chkList = New CheckBox
        Dim hostName As String = String.Empty
        Dim domainName As String = String.Empty

        chkList = e.OriginalSource
        hostName = chkList.Content
        domainName = chkList.Tag

        If chkList.IsChecked = False Then
            If Hostlist.ContainsKey(chkList.Content) Then
                Hostlist.Remove(hostName)
            End If
            ' A host with a VM still ticked stays in HostsDomain.
            If HostsDomain.ContainsKey(hostName) AndAlso Not Hostlist.ContainsValue(hostName) Then
                HostsDomain.Remove(hostName)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Nodes already filled; ParentNode_Expanded returns early for any node listed here, and
    ''' RefreshDomain empties the list.
    ''' </summary>
    Public AlreadyExpandedList As New List(Of TreeViewItem)

    ''' <summary>
    ''' The node most recently expanded; the LoadServers, GetHostsinDomainForBrowserService,
    ''' AddNodesForAD and FillVMNode steps fill this node, so it must be set before StartProcess
    ''' runs them.
    ''' </summary>
    Dim TaskNode As TreeViewItem

    ''' <summary>
    ''' Expanded bubbles up from every TreeViewItem to the handler on EnterpriseTreeView, so
    ''' OriginalSource is the item the user opened. Domain nodes get hosts and HOST nodes get VMs;
    ''' any other tag, such as the scan-profile node, is only added to the expanded list.
    ''' </summary>
    Private Sub ParentNode_Expanded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim dataValue As New TextBlock
        Dim stkPnlNode As New StackPanel
        Dim ChildNode As New TreeViewItem
        Try
            Mouse.OverrideCursor = Cursors.Wait
            TaskNode = e.OriginalSource
            ' Exit Sub inside Try still runs the Finally block, so the wait cursor set above is
            ' always cleared.
            If AlreadyExpandedList.Contains(TaskNode) Then
                Exit Sub
            Else
                AlreadyExpandedList.Add(TaskNode)
            End If
            If TaskNode.Tag = "Domain" Then
                stkPnlNode = TaskNode.Header
                ' Removes the placeholder and hidden progress bar before real hosts are added.
                TaskNode.Items.Clear()
                For Each obj In stkPnlNode.Children
                    If (obj.GetType.ToString = "System.Windows.Controls.TextBlock") Then
                        dataValue = obj
                        SelectedDomain = dataValue.Text

                    End If
                Next

                ' Without a scan profile, the enumeration mode decides where the hosts come from.
                If IsNothing(ScanProfileName) Then

                    If ADConnectionManager.EnumerationMode = ServerEnumeration.BrowserService Then
                        ' The ConnectDomain step looks up the domain's credentials into Username,
                        ' Password and IsLocalCredential, which the next call then passes on.
                        objStatusUpdater.StartProcess(Nothing, "ConnectDomain")
                        Mouse.OverrideCursor = Cursors.Wait
                        GetHostsinDomainForBrowserService(SelectedDomain, TaskNode, Username, Password, IsLocalCredential)
                    ElseIf ADConnectionManager.EnumerationMode = ServerEnumeration.ActiveDirectory Then
                        objStatusUpdater.StartProcess(Nothing, "LoadServers")
                        Mouse.OverrideCursor = Cursors.Wait
                        ' LoadServers has already filled or refreshed the directory servers table
                        ' for this domain; AddNodesADHosts clears TaskNode and rebuilds it from
                        ' that table, so this second pass adds no duplicates.
                        AddNodesADHosts(TaskNode, SelectedDomain, "Computers", False)
                    End If
                Else
                    Mouse.OverrideCursor = Cursors.Wait
                    LoadHostForScanProfile(TaskNode, ScanProfileName, SelectedDomain)
                End If
            ElseIf TaskNode.Tag = "HOST" Then
                ' A host node's parent is its domain node, whose header TextBlock gives the domain
                ' that LoadVMs needs for credentials.
                Dim parentNode As TreeViewItem = TaskNode.Parent
                stkPnlNode = parentNode.Header
                For Each obj In stkPnlNode.Children
                    If (obj.GetType.ToString = "System.Windows.Controls.TextBlock") Then
                        dataValue = obj
                        SelectedDomain = dataValue.Text
                    End If
                Next
                stkPnlNode = TaskNode.Header
                TaskNode.Items.Clear()
                For Each obj In stkPnlNode.Children
                    If (obj.GetType.ToString = "System.Windows.Controls.CheckBox") Then
                        SelectedHost = obj.Content
                    End If
                Next
                ' The LoadVMs step stores the host's VMs in vmList, which the FillVMsCheckBox call
                ' below reads.
                objStatusUpdater.StartProcess(Nothing, "LoadVMs")
                Mouse.OverrideCursor = Cursors.Wait
                FillVMsCheckBox(TaskNode, vmList, False)
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "VMSettingsReport", "ParentNode_Expanded")
        Finally
            Mouse.OverrideCursor = Nothing

        End Try
    End Sub

    ''' <summary>
    ''' Makes sure the servers table holds rows for the domain, calling
    ''' Utilities.GetComputersInDomain to fill it when it does not, then adds one HOST node with a
    ''' placeholder child per host row. The result is set to True first and stays True even when an
    ''' exception is swallowed.
    ''' </summary>
    Private Function GetHostsinDomainForBrowserService(ByRef strDomainName As String, ByRef objComputers As TreeViewItem, ByVal strUserName As String, ByVal strPassword As String, ByVal isLocal As Boolean) As Boolean
        Dim cnn As Object = Nothing
        Dim rst As Object = Nothing
        Dim strQuery As String = String.Empty
        Dim blnOpened As Boolean = False
        Dim hostNode As New TreeViewItem
        Dim cb As New CheckBox
        Dim strDomain As String
        Try
            strDomain = strDomainName
            GetHostsinDomainForBrowserService = True
            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                strQuery = "Select * from [tblServers]"
            ElseIf ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
                strQuery = "Select * from [" & ADConnectionManager.GetSQLTablesName & "MainDBtblServers]"
            End If

            ' Single quotes in the domain are doubled for the SQL literal, so "O'Neil" becomes
            ' 'O''Neil'.
            If Not HasData(strQuery & " where [Domain Name]='" & Replace(strDomain, "'", "''") & "'", CStr(IIf(ADConnectionManager.BackEndDatabase = DatabaseOption.MDB, CurrentPath("HyperVMain.lst"), ADConnectionManager.GetSQLDBName))) Then
                Utilities.GetComputersInDomain(strDomain, CurrentPath("HyperVMain.lst"), strUserName, strPassword, isLocal)
            End If

            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                cnn = CreateObject("ADODB.Connection")
                rst = CreateObject("ADODB.Recordset")
                OpenConnection(cnn, CurrentPath("HyperVMain.lst"))
                OpenRecordSet(rst, "Select * from tblServers where [Domain Name]='" & Replace(strDomain, "'", "''") & "'", cnn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
            ElseIf ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
                If OpenDBConnectionEx(cnn, ADConnectionManager.GetSQLDBName) Then
                    OpenRecordsetEx(cnn, rst, "Select * from [" & ADConnectionManager.GetSQLTablesName & "MainDBtblServers] where [Domain Name]='" & Replace(strDomain, "'", "''") & "'")
                End If
            End If

            Do While Not rst.EOF
                Dim stkHost As New StackPanel
                stkHost.Orientation = Controls.Orientation.Horizontal
                Dim tb As New TextBlock

                ' Blank host names are skipped, so every host node has a real name for LoadVMs to
                ' use.
                If Not objComputers.Items.Contains(rst("Host Name").value) And Not String.IsNullOrWhiteSpace(rst("Host Name").value) Then
                    stkHost = New StackPanel
                    stkHost.Orientation = Controls.Orientation.Horizontal
                    tb = New TextBlock
                    cb = New CheckBox

                    AddHandler cb.Checked, AddressOf cboHostMapped_Checked
                    AddHandler cb.Unchecked, AddressOf cboHostMapped_Unchecked

                    cb.Height = 15
                    cb.Content = rst("Host Name").Value
                    cb.Margin = New Thickness(5, 0, 0, 0)
                    cb.Tag = strDomain

                    stkHost.Children.Add(cb)
                    hostNode = New TreeViewItem
                    Dim blankNode As New TreeViewItem
                    hostNode.Header = stkHost
                    hostNode.Tag = "HOST"
                    ' The placeholder lets the host node show an expander until
                    ' ParentNode_Expanded fills its VMs.
                    hostNode.Items.Add(blankNode)
                    hostNode.Margin = New Thickness(4)
                    objComputers.Items.Add(hostNode)
                End If
                rst.MoveNext()
            Loop

            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                CloseRecordset(rst)
            Else
                CloseRecordsetEx(rst)
            End If
            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                CloseConnection(cnn)
            Else
                CloseDBConnectionEx(cnn)
            End If
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Runs the step named by e.ProcessName; names matching no case do nothing, and any exception
    ''' is logged. UI changes are made through Dispatcher.Invoke so status text reaches the page's
    ''' thread.
    ''' </summary>
    Private Sub objStatusUpdater_ProcessStart(ByVal sender As Object, ByVal e As Global.Pelvera.Windows.Application.UI.ProcessStartEventArgs) Handles objStatusUpdater.ProcessStart
        objStatusUpdater.CanCancel = False
        objStatusUpdater.MarqueeStyle = True
        Try
            Select Case e.ProcessName
                Case "LoadServers"
                    LoadServers()
                Case "LoadVMs"
                    vmList = LoadVMs(SelectedHost)
                Case "ConnectDomain"
                    Dispatcher.Invoke(Sub()
                                          objStatusUpdater.OnProcessStatusUpdate("Contacting '" & SelectedDomain & "' Domain...")
                                      End Sub)
                    ' Credentials are read only when binding options exist for the domain;
                    ' otherwise Username, Password and IsLocalCredential keep whatever they held
                    ' before.
                    If ADConnectionManager.GetBindingOptions(SelectedDomain) Then
                        ADConnectionManager.GetBindingCredentials(SelectedDomain, Username, Password, IsLocalCredential)
                        ADConnectionManager.IsLocalBinding = IsLocalCredential
                        If Not HostsCredentials.ContainsKey(SelectedDomain) Then
                            ' Stored as user, password and local flag joined by "|", for example
                            ' "admin|pw|True".
                            HostsCredentials.Add(SelectedDomain, Username & "|" & Password & "|" & IsLocalCredential.ToString())
                        End If
                    End If
                Case "GetHostsinDomainForBrowserService"
                    GetHostsinDomainForBrowserService(SelectedDomain, TaskNode, Username, Password, IsLocalCredential)
                Case "AddNodesForAD"
                    AddNodesADHosts(TaskNode, SelectedDomain, "Computers", False)
                Case "FillVMNode"
                    FillVMsCheckBox(TaskNode, vmList, False)
            End Select
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "VMSettingsReport", "objStatusUpdater_ProcessStart")
        End Try
    End Sub

    ''' <summary>
    ''' Initializes a scan profile from the program's folder, gets the profile's computers for
    ''' strDomain, caches the domain's credentials, and adds one HOST node with a placeholder child
    ''' per computer. If Initialize fails, no node is added; the returned value is blnResult, which
    ''' is False on every path.
    ''' </summary>
    Public Function LoadHostForScanProfile(ByRef ATRee As TreeViewItem, ByVal strProfileName As String, ByVal strDomain As String) As Object
        Dim blnResult As Boolean
        Dim chkHost As CheckBox
        Dim i As Integer
        Dim hostNode As TreeViewItem
        Dim objScanProfile As HyperVSuiteDomainScanner.ScanProfile
        Dim arrComputers As Object = Nothing
        Dim arrOther As Object = Nothing
        blnResult = False
        hostNode = New TreeViewItem
        arrComputers = New List(Of String)
        objScanProfile = New HyperVSuiteDomainScanner.ScanProfile

        If objScanProfile.Initialize(CurrentPath(""), CurrentPath("HyperVSuiteErrorLog.Log"), "1.0") Then
            ' Fills arrComputers, and arrOther, for this profile and domain; the loop below walks
            ' arrComputers from 0 to UBound.
            GetComputerListForScanProfile(strProfileName, strDomain, arrComputers, arrOther)
            If ADConnectionManager.GetBindingOptions(strDomain) Then
                ADConnectionManager.GetBindingCredentials(strDomain, Username, Password, IsLocalCredential)
                ADConnectionManager.IsLocalBinding = IsLocalCredential
                If Not HostsCredentials.ContainsKey(strDomain) Then
                    HostsCredentials.Add(strDomain, Username & "|" & Password & "|" & IsLocalCredential.ToString())
                End If
            End If
            If Not IsNothing(arrComputers) Then
                For i = 0 To UBound(arrComputers)
                    Dim stkHost As New StackPanel
                    stkHost.Orientation = Controls.Orientation.Horizontal
                    chkHost = New CheckBox

                    AddHandler chkHost.Checked, AddressOf cboHostMapped_Checked
                    AddHandler chkHost.Unchecked, AddressOf cboHostMapped_Unchecked

                    chkHost.Height = 15
                    chkHost.Content = arrComputers(i)
                    chkHost.Margin = New Thickness(5, 0, 0, 0)
                    ' Tagging with strDomain lets cboHostMapped_Checked record the host's domain
                    ' when it is ticked.
                    chkHost.Tag = strDomain

                    stkHost.Children.Add(chkHost)
                    hostNode = New TreeViewItem
                    Dim blankNode As New TreeViewItem
                    hostNode.Header = stkHost
                    hostNode.Tag = "HOST"
                    hostNode.Margin = New Thickness(4)
                    ATRee.Items.Add(hostNode)
                    hostNode.Items.Add(blankNode)
                Next
            End If
        End If
        If Not IsNothing(arrComputers) Then
            arrComputers = Nothing
        End If
        LoadHostForScanProfile = blnResult
    End Function

    ''' <summary>
    ''' Posts a status line for the domain, then fills TaskNode through AddNodesForAD; errors are
    ''' logged and the function returns Nothing.
    ''' </summary>
    Public Function LoadServers() As Dictionary(Of String, String)
        Try
            Dispatcher.Invoke(Sub()
                                  objStatusUpdater.OnProcessStatusUpdate("Collecting host list for '" & SelectedDomain & "' Domain...")
                              End Sub)
            AddNodesForAD(TaskNode, SelectedDomain, "Computers", False)
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "VMSettingReport", "LoadServers")
        End Try
    End Function

    ''' <summary>
    ''' When binding options exist, this resolves the domain's credentials into
    ''' ADConnectionManager's enumeration fields, caches them, and asks DomainsData for the domain's
    ''' computers. Otherwise it deletes the domain's rows from the directory servers table and
    ''' rebuilds the node from that table. Exceptions are swallowed.
    ''' </summary>
    Private Function AddNodesForAD(ByRef TV As TreeViewItem, ByRef strDomainName As String, Optional ByRef strComputers As String = "computers", Optional ByRef blnRefresh As Boolean = False) As Object
        Try
            Dim tNode As New System.Windows.Forms.TreeNode
            Dim strDomain As String = String.Empty
            Dim DbInfo As String

            strDomain = strDomainName

            DbInfo = String.Empty
            If ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
                DbInfo = "MainDB"
            End If

            If ADConnectionManager.GetBindingOptions(strDomain) Then
                ' Both fields are emptied first, so the lookup below starts from empty strings
                ' rather than another domain's values.
                ADConnectionManager.ServerEnumUserName = String.Empty
                ADConnectionManager.ServerEnumPassword = String.Empty
                Dim bIsLocal As Boolean = False
                Dim enumUserName As String = ADConnectionManager.ServerEnumUserName
                Dim nPassword As String = ADConnectionManager.ServerEnumPassword
                ' Local copies are passed ByRef and then written back to the shared fields, which
                ' later calls to the connection manager read.
                ADConnectionManager.GetBindingCredentials(strDomain, enumUserName, nPassword, bIsLocal)
                ADConnectionManager.ServerEnumPassword = nPassword
                ADConnectionManager.ServerEnumUserName = enumUserName
                ADConnectionManager.IsLocalBinding = bIsLocal
                If Not HostsCredentials.ContainsKey(strDomain) Then
                    HostsCredentials.Add(strDomain, ADConnectionManager.ServerEnumUserName & "|" & ADConnectionManager.ServerEnumPassword & "|" & bIsLocal.ToString())
                End If

                ' The WinForms TreeNode is a fresh scratch node passed along with the WPF item TV.
                DomainsData.GetADComputersInDomain(ADConnectionManager.ServerEnumUserName, ADConnectionManager.ServerEnumPassword, bIsLocal, TV, tNode, False, strComputers, strDomainName, True)
            Else
                If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                    ' Under SQL the table name gets "MainDB" inserted, so with prefix P it is
                    ' [PMainDBtblADServers]; under MDB the table is in the HyperVMain.lst file.
                    Zap("tblADServers", CurrentPath("HyperVMain.lst"), "[Domain Name]=" & Quotes(strDomain))
                Else
                    ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName & DbInfo & "tblADServers]", ADConnectionManager.GetSQLDBName, "[Domain Name]=" & Quotes(strDomain))
                End If
                AddNodesADHosts(TV, strDomainName, strComputers, blnRefresh)
            End If
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Clears TV, then adds one HOST node with a placeholder child for each row of the directory
    ''' servers table whose domain matches strDomain. The connection and recordset are closed only
    ''' after a successful open; errors are logged.
    ''' </summary>
    Private Function AddNodesADHosts(ByRef TV As TreeViewItem, ByRef strDomain As String, Optional ByRef strComputers As String = "computers", Optional ByRef blnRefresh As Boolean = False) As Object
        Dim cn As Object = Nothing
        Dim rs As Object = Nothing
        Dim strComp As String = String.Empty
        Dim blnOpened As Boolean = False
        Dim blnRsOpened As Boolean = False
        Dim chkList = New TreeViewItem
        Dim cb As New CheckBox
        Dim vmListNestedStack As StackPanel
        Dim TreeNodeCollection As TreeViewItem
        Try
            TV.Items.Clear()

            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                cn = CreateObject("ADODB.Connection")
                rs = CreateObject("ADODB.Recordset")
                blnOpened = OpenConnection(cn, CurrentPath("HyperVMain.lst"))
            Else
                blnOpened = OpenDBConnectionEx(cn, ADConnectionManager.GetSQLDBName)
            End If
            If blnOpened Then
                If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                    ' DISTINCT applies across all columns, and quotes in the domain are doubled as
                    ' in the servers-table query.
                    blnRsOpened = OpenRecordSet(rs, "Select distinct * from tblADServers where [Domain Name]='" & Replace(strDomain, "'", "''") & "'", cn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
                Else
                    blnRsOpened = OpenRecordsetEx(cn, rs, "Select distinct * from [" & ADConnectionManager.GetSQLTablesName & "MainDBtblADServers] where [Domain Name]='" & Replace(strDomain, "'", "''") & "'")
                End If

                If blnRsOpened Then
                    Do While Not rs.EOF
                        vmListNestedStack = New StackPanel
                        vmListNestedStack.Orientation = Controls.Orientation.Horizontal

                        If Not TV.Items.Contains(rs("Host Name").value) Then

                            vmListNestedStack = New StackPanel
                            vmListNestedStack.Orientation = Controls.Orientation.Horizontal
                            cb = New CheckBox

                            AddHandler cb.Checked, AddressOf cboHostMapped_Checked
                            AddHandler cb.Unchecked, AddressOf cboHostMapped_Unchecked

                            cb.Height = 15
                            cb.Content = rs("Host Name").value
                            cb.Margin = New Thickness(5, 0, 0, 0)
                            ' Tagging with strDomain gives cboHostMapped_Checked the domain to
                            ' record for this host.
                            cb.Tag = strDomain

                            vmListNestedStack.Children.Add(cb)
                            chkList = New TreeViewItem
                            TreeNodeCollection = New TreeViewItem
                            chkList.Header = vmListNestedStack
                            chkList.Tag = "HOST"
                            chkList.Margin = New Thickness(4)
                            TV.Items.Add(chkList)
                            chkList.Items.Add(TreeNodeCollection)
                        End If
                        vmListNestedStack = Nothing
                        rs.MoveNext()
                    Loop
                End If
                If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                    CloseRecordset(rs)
                Else
                    CloseRecordsetEx(rs)
                End If
                If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                    CloseConnection(cn)
                Else
                    CloseDBConnectionEx(cn)
                End If

            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "mGlob", "AddNodesForAD")
        End Try
    End Function

    ''' <summary>
    ''' Returns the VM names of strHost through GetVMList, using the user and password stored for
    ''' SelectedDomain; if that domain has no binding options, the list is empty. SelectedDomain
    ''' must already name the host's domain, which ParentNode_Expanded sets before starting LoadVMs.
    ''' </summary>
    Public Function LoadVMs(ByVal strHost As String) As List(Of String)
        Dispatcher.Invoke(Sub()
                              objStatusUpdater.OnProcessStatusUpdate("Collecting VM list for '" & strHost & "' Host...")
                          End Sub)
        Dim strUser As String = String.Empty
        Dim strPwd As String = String.Empty
        Dim hostVMs As New List(Of String)
        If ADConnectionManager.GetBindingOptions(SelectedDomain) Then
            ADConnectionManager.GetUserNamePasswordForDomain(SelectedDomain, strUser, strPwd)
            hostVMs = GetVMList(strHost, strUser, strPwd)
        End If
        Return hostVMs
    End Function

    ''' <summary>
    ''' A refresh also drops an applied scan profile: the button text returns to "Apply Profile" and
    ''' ScanProfileName to Nothing, so later expansions enumerate domains again.
    ''' </summary>
    Private Sub btnRefreshDomain_Click(sender As Object, e As RoutedEventArgs) Handles RefreshDomainButton.Click
        If ApplyScanProfileTextBlock.Text = "Clear Profile" Then
            ApplyScanProfileTextBlock.Text = "Apply Profile"
            ScanProfileName = Nothing
        End If
        RefreshDomain()
    End Sub

    ''' <summary>
    ''' Rebuilds the tree from a fresh domain enumeration.
    ''' </summary>
    Public Sub RefreshDomain()
        RootNode.Items.Clear()
        ' The tree is rebuilt unchecked, so the selections made in the old tree go with it.
        Hostlist.Clear()
        HostsDomain.Clear()
        DomainList.Clear()
        If ADConnectionManager.EnumerationMode = ServerEnumeration.BrowserService Then

            GetDomainsForBrowserService(DomainList, "computers", False)
        ElseIf ADConnectionManager.EnumerationMode = ServerEnumeration.ActiveDirectory Then
            GetDomainsAD(DomainList, "computers", False)
        End If
        FillDomains(DomainList)
        ' Entries point at nodes of the discarded tree; emptying the list lets the new nodes be
        ' filled when first expanded.
        AlreadyExpandedList.Clear()
    End Sub

    ''' <summary>
    ''' The button text acts as a toggle: "Apply Profile" opens the scan profile manager and shows
    ''' the chosen profile's tree, and "Clear Profile" drops the profile and rebuilds the normal
    ''' domain tree.
    ''' </summary>
    Private Sub btnScanProfiles_Click(sender As Object, e As RoutedEventArgs)
        Dim blnResult As Boolean
        Dim dialgueResult As ScanProfileDialogResultEnum
        Dim profileName As String = ""
        Dim servers As String = ""
        Dim serverList As New List(Of String)
        If CStr(ApplyScanProfileTextBlock.Text) = "Apply Profile" Then
            blnResult = InvokeScanProfileMgr(ScanProfileDialogStyleEnum.spDialogStyleApplyCancel, dialgueResult, Nothing, ScanProfileName, profileName)
            ' Proceeds when the dialog returned Apply or the call itself returned True; Or
            ' evaluates both sides.
            If dialgueResult = ScanProfileDialogResultEnum.spDialogResultApply Or blnResult Then
                ApplyScanProfile(serverList, profileName)
                ' ScanProfileName is set before the tree is built because its header text uses the
                ' name and domain expansion checks it to load profile hosts.
                ScanProfileName = profileName
                Call LoadScanProfileNode(serverList)
                ApplyScanProfileTextBlock.Text = "Clear Profile"
            End If
        ElseIf CStr(ApplyScanProfileTextBlock.Text) = "Clear Profile" Then
            ScanProfileName = Nothing
            RefreshDomain()
            ApplyScanProfileTextBlock.Text = "Apply Profile"
        End If

    End Sub

    ''' <summary>
    ''' Replaces the tree's contents with one expanded "Scan Profiles (name)" node holding a lazy
    ''' "Domain" child per entry, and clears all recorded selections. With profile "Nightly" the
    ''' header reads "Scan Profiles (Nightly)". An empty list leaves the tree and selections as they
    ''' were.
    ''' </summary>
    Private Sub LoadScanProfileNode(ByVal ScanProfileList As List(Of String))

        Dim tvItem As TreeViewItem
        Dim DomainItem As TreeViewItem = Nothing
        Dim HostItem As TreeViewItem = Nothing

        tvItem = DirectCast(EnterpriseTreeView.Items.Item(0), TreeViewItem)
        Dim profileNode As TreeViewItem = Nothing
        Dim blank As TreeViewItem = Nothing
        If (ScanProfileList.Count <> 0) Then
            'added for lazy loading
            EnterpriseTreeView.AddHandler(TreeViewItem.ExpandedEvent, New RoutedEventHandler(AddressOf ParentNode_Expanded))

            tvItem.Items.Clear()
            Hostlist.Clear()
            HostsDomain.Clear()
            Dim stkPnlDomain As New StackPanel
            stkPnlDomain.Orientation = Controls.Orientation.Horizontal
            stkPnlDomain.Height = 15
            stkPnlDomain.Width = 150

            Dim NameDomain As New TextBlock
            Dim b As New BitmapImage
            b.UriSource = New Uri("/Images/domain.png", UriKind.Relative)

            Dim DomainImage As New Image
            DomainImage.Source = New BitmapImage(New Uri("/Images/domain.png", UriKind.Relative))
            DomainImage.Height = 15

            stkPnlDomain.Children.Add(DomainImage)

            NameDomain.Text = "Scan Profiles (" & ScanProfileName & ")"

            stkPnlDomain.Children.Add(NameDomain)

            profileNode = New TreeViewItem
            profileNode.Header = stkPnlDomain
            profileNode.Visibility = 0
            ' The "ScanProfiles" tag matches neither branch of ParentNode_Expanded, so this node
            ' is never cleared or refilled.
            profileNode.Tag = "ScanProfiles"
            profileNode.Margin = New Thickness(4)
            profileNode.IsExpanded = True
            stkPnlDomain = Nothing
            tvItem.Items.Add(profileNode)

            For Each s As String In ScanProfileList

                stkPnlDomain = New StackPanel
                stkPnlDomain.Orientation = Controls.Orientation.Horizontal
                stkPnlDomain.Height = 15
                stkPnlDomain.Width = 150

                NameDomain = New TextBlock
                b = New BitmapImage
                b.UriSource = New Uri("/Images/domain.png", UriKind.Relative)

                DomainImage = New Image
                DomainImage.Source = New BitmapImage(New Uri("/Images/domain.png", UriKind.Relative))
                DomainImage.Height = 15
                Dim obj As New ProgressBar
                obj.Visibility = 1
                obj.Orientation = System.Windows.Controls.Orientation.Vertical
                obj.Width = 50
                stkPnlDomain.Children.Add(DomainImage)

                NameDomain.Text = s

                stkPnlDomain.Children.Add(NameDomain)
                DomainItem = New TreeViewItem
                HostItem = New TreeViewItem
                blank = New TreeViewItem

                DomainItem.Header = stkPnlDomain
                DomainItem.Visibility = 0

                ' Each entry is tagged "Domain", so expanding it runs the domain branch, which
                ' loads hosts through LoadHostForScanProfile while ScanProfileName is set.
                DomainItem.Tag = "Domain"
                DomainItem.Margin = New Thickness(4)

                ' Only the placeholder is added here, so a profile domain has an expander until
                ' its hosts are loaded.
                DomainItem.Items.Add(HostItem)

                profileNode.Items.Add(DomainItem)

                stkPnlDomain = Nothing
            Next

        End If
    End Sub

End Class
End Namespace
