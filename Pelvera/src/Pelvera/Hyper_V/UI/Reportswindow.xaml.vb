Imports System.ComponentModel
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.DataVisualization.Charting
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports App.Scheduling.UI
Imports Hyper_V_Suite_Common
Imports Pelvera.Windows.Application.UI

Namespace Pelvera.Hyper_V.UI
    Partial Public Class Reportswindow
        Inherits System.Windows.Controls.UserControl
        Implements IActions
        Const CONST_REPORTS_TYPE As String = "Reportswindow"

        Private _ReportName As String
        ''' <summary>
        ''' Guards the Loaded handler so that tab reshaping, database checks and domain enumeration
        ''' run once per instance, even though WPF raises Loaded again whenever the control
        ''' re-enters the visual tree.
        ''' </summary>
        Private isLoaded As Boolean = False
        ''' <summary>
        ''' Set from the constructor argument and used as the key for the data handler, the
        ''' database-name lookup in the chart code, the chart field list and the default file name
        ''' when saving a chart image.
        ''' </summary>
        Public ResourceCategoryName As String
        ''' <summary>
        ''' Set to the current time on first load and to mGlob.TreeLastRefreshed whenever
        ''' RefreshDomain rebuilds the tree.
        ''' </summary>
        Public GDt_TreeLastRefresh As DateTime

        ''' <summary>
        ''' Domain names from the browser-service or Active Directory enumeration; cleared before
        ''' each fill and then handed to BindTreeView.
        ''' </summary>
        Private listDomains As New List(Of String)
        Private _SelectedDomain As String
        ''' <summary>
        ''' Receives the VM names produced by the "LoadVMs" process and is read by AddVMNodes
        ''' straight after that process is started.
        ''' </summary>
        Private aImportHyperVData As New List(Of String)
        Private _SelectedHost As String
        Private _SelectedVM As String

        ''' <summary>
        ''' Header of the column sorted last, compared by reference so that a second click on the
        ''' same header reverses the direction.
        ''' </summary>
        Private GCol_ListViewColumnSortOrderx As GridViewColumnHeader = Nothing
        ''' <summary>
        ''' Direction applied to the column in GCol_ListViewColumnSortOrderx; the first sort of any
        ''' column starts Ascending.
        ''' </summary>
        Private GDirection_ListViewColumnSortOrder As ListSortDirection = ListSortDirection.Ascending

        Private _ReportStatus As String
        Private _ReportDate As String
        Private _ReportViewerSQLQuery As String
        Private _ReportDBName As String
        Private _ScanProfileName As String

        ''' <summary>
        ''' True while NodeClicked or TabClicked is between the start of report generation and the
        ''' final status update.
        ''' </summary>
        Private bReportInProgress As Boolean

        ''' <summary>
        ''' Loads host nodes under a domain node, either through the browser service or through
        ''' Active Directory, depending on the enumeration mode.
        ''' </summary>
        Private DomainsData As New mGlob.GetDomainsData
        ''' <summary>
        ''' Returned as the result of LoadServers.
        ''' </summary>
        Private dicServers As New Dictionary(Of String, String)

        Private _Username As String
        Private _Password As String
        ''' <summary>
        ''' Backing field for IsLocalCredential; the public property exposes it as a String.
        ''' </summary>
        Dim _IsLocalCredential As Boolean
        ''' <summary>
        ''' Header text of the tab last handled by the SelectionChanged handler, so that re-raising
        ''' the event for the same tab does not regenerate the report.
        ''' </summary>
        Private cPreviousTab As String

        ''' <summary>
        ''' StartProcess on this updater raises ProcessStart, which objStatusUpdater_ProcessStart
        ''' handles by process name ("LoadServers", "LoadVMs" or "ConnectDomain").
        ''' </summary>
        Private WithEvents objStatusUpdater As New ProcessStatusUpdater(False)

        ''' <summary>
        ''' Tree items whose children have already been loaded; tvwDomain_Expanded returns early for
        ''' these, and RefreshDomain clears the list once the tree is rebuilt.
        ''' </summary>
        Public AlreadyExpandedList As New List(Of TreeViewItem)

        ''' <summary>
        ''' Item most recently expanded; LoadServers also writes computers under this node on the
        ''' Active Directory path.
        ''' </summary>
        Private ReportNode As TreeViewItem

        Public Property Username() As String
            Get
                Return _Username
            End Get
            Set(ByVal value As String)
                _Username = value
            End Set
        End Property

        Public Property Password() As String
            Get
                Return _Password
            End Get
            Set(ByVal value As String)
                _Password = value
            End Set
        End Property

        ''' <summary>
        ''' Exposes the Boolean field as a String, so reads return "True" or "False", and a set must
        ''' pass text that VB can convert to Boolean or an InvalidCastException is thrown.
        ''' </summary>
        Public Property IsLocalCredential() As String
            Get
                Return _IsLocalCredential
            End Get
            Set(ByVal value As String)
                _IsLocalCredential = value
            End Set
        End Property

#Region "Getset"
        ''' <summary>
        ''' Property that holds the Report name
        ''' </summary>
        ''' <value>Report name</value>
        ''' <returns>Report name</returns>
        ''' <remarks></remarks>
        Public Property ReportName() As String Implements IActions.ReportName
            Get
                Return _ReportName
            End Get
            Set(ByVal value As String)
                _ReportName = value
            End Set
        End Property

        ''' <summary>
        ''' Holds the Selected Domain name.
        ''' </summary>
        ''' <value>Selected Domain Name</value>
        ''' <returns>Selected Domain Name</returns>
        ''' <remarks></remarks>
        Public Property SelectedDomain() As String
            Get
                Return _SelectedDomain
            End Get
            Set(ByVal value As String)
                _SelectedDomain = value
            End Set
        End Property

        ''' <summary>
        ''' Holds the Selected Host name.
        ''' </summary>
        ''' <value>Selected Host Name</value>
        ''' <returns>Selected Host Name</returns>
        ''' <remarks></remarks>
        Public Property SelectedHost() As String
            Get
                Return _SelectedHost
            End Get
            Set(ByVal value As String)
                _SelectedHost = value
            End Set
        End Property

        ''' <summary>
        ''' Holds the Selected VM name.
        ''' </summary>
        ''' <value>Selected VM Name</value>
        ''' <returns>Selected VM Name</returns>
        ''' <remarks></remarks>
        Public Property SelectedVM() As String
            Get
                Return _SelectedVM
            End Get
            Set(ByVal value As String)
                _SelectedVM = value
            End Set
        End Property

        ''' <summary>
        ''' Property that holds the Report generated status
        ''' </summary>
        ''' <value>Report generation status</value>
        ''' <returns>Report generation status</returns>
        ''' <remarks></remarks>
        Public Property ReportStatus() As String Implements IActions.ReportStatus
            Get
                Return _ReportStatus
            End Get
            Set(ByVal value As String)
                _ReportStatus = value
            End Set
        End Property

        ''' <summary>
        ''' Property that holds the Report Generated time
        ''' </summary>
        ''' <value>Report generated date and time</value>
        ''' <returns>Report generated date and time</returns>
        ''' <remarks></remarks>
        Public Property ReportDate() As String Implements IActions.ReportDate
            Get
                Return _ReportDate
            End Get
            Set(ByVal value As String)
                _ReportDate = value
            End Set
        End Property

        ''' <summary>
        ''' Property holding SQL query for the report generation in SQL Server Report Viewer
        ''' </summary>
        ''' <value>SQL Query</value>
        ''' <returns>SQL Query</returns>
        ''' <remarks></remarks>
        Public Property ReportViewerSQLQuery() As String Implements IActions.ReportViewerSQLQuery
            Get
                Return _ReportViewerSQLQuery
            End Get
            Set(ByVal value As String)
                _ReportViewerSQLQuery = value
            End Set
        End Property

        ''' <summary>
        ''' Property holding Report's database name
        ''' </summary>
        ''' <value>Database name</value>
        ''' <returns>Database name</returns>
        ''' <remarks></remarks>
        Public Property ReportDBName() As String Implements IActions.ReportDBName
            Get
                Return _ReportDBName
            End Get
            Set(ByVal value As String)
                _ReportDBName = value
            End Set
        End Property

        Public Property ScanProfileName() As String
            Get
                Return _ScanProfileName
            End Get
            Set(ByVal value As String)
                _ScanProfileName = value
            End Set
        End Property

#End Region

#Region "Constructor"

        ''' <summary>
        '''  Constructor
        ''' </summary>
        ''' <param name="strReportName">Selected Report name</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal strReportName As String)

            ' This call is required by the designer.
            InitializeComponent()

            ' Add any initialization after the InitializeComponent() call.

            If Not String.IsNullOrEmpty(strReportName) Then
                ' Both names start as the same string: ShowReport switches on ReportName, while
                ' the data handler, database lookups and chart fields use ResourceCategoryName. A
                ' null or empty argument leaves both Nothing, so ShowReport matches no case and
                ' the tabs keep their designer layout.
                Me.ReportName = strReportName
                Me.ResourceCategoryName = strReportName
            End If

        End Sub

#End Region

#Region "Page Load"

        ''' <summary>
        ''' Loads the structure of the Report tree view and report tab control.
        ''' </summary>
        ''' <param name="sender">Window Load event handle</param>
        ''' <param name="e">Window Load event arguments</param>
        ''' <remarks></remarks>
        Private Sub ReportsUserControl_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

            ' Resets to the first tab every time Loaded fires, including later loads that skip the
            ' one-time setup below.
            ReportTabControl.SelectedIndex = 0
            If Not isLoaded Then

                ' Reshapes the tab set before anything reads ReportTabControl.SelectedItem,
                ' because the toolbar and list lookups depend on which panel type each tab holds.
                ShowReport()
                GDt_TreeLastRefresh = DateTime.Now
                ' Registers this control with the data handler for the category; the CheckDb or
                ' CheckSQLDBTables call and every later mGlob.GObj_DataHandler access rely on it
                ' being done first.
                mGlob.SetDataHandler(Me, ResourceCategoryName)
                ' The back-end setting picks the check: MDB files go through CheckDb and anything
                ' else is treated as SQL Server tables.
                If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                    mGlob.GObj_DataHandler.CheckDb(ResourceCategoryName)
                Else
                    mGlob.GObj_DataHandler.CheckSQLDBTables(ResourceCategoryName)
                End If

                listDomains.Clear()
                ' Mode 0 enumerates through the browser service and mode 1 through Active
                ' Directory; any other value leaves listDomains empty, and BindTreeView then
                ' returns without touching the tree.
                If (ADConnectionManager.EnumerationMode) = 0 Then
                    mGlob.GetDomainsForBrowserService(listDomains, "computers", False)
                ElseIf (ADConnectionManager.EnumerationMode) = 1 Then
                    mGlob.GetDomainsAD(listDomains, "computers", False)
                End If
                BindTreeView(listDomains)

                ' Set only after the tree is bound, so an exception thrown above leaves the flag
                ' False and the setup runs again on the next Loaded.
                isLoaded = True

                ' Adding a domain only applies to Active Directory enumeration; Hidden rather than
                ' Collapsed keeps the button's space in the toolbar layout.
                If ADConnectionManager.EnumerationMode = ServerEnumeration.ActiveDirectory Then
                    AddDomainButton.Visibility = System.Windows.Visibility.Visible
                Else
                    AddDomainButton.Visibility = System.Windows.Visibility.Hidden
                End If
                ' With no report generated yet, the list is empty, so this disables the export,
                ' email, customize and filter buttons.
                ValidateToolBarControls()
            End If
        End Sub

        Private Sub btnApplyProfile_Click(sender As Object, e As RoutedEventArgs)

        End Sub

        Private Sub btnGenerate_Click(sender As Object, e As RoutedEventArgs)
            ' Needs a selected field, because SelectedItem.ToString() is called on it directly;
            ' the host comes from the combo's Text, so a typed name is matched as-is against the
            ' "Host Name" column.
            FillChart(FieldsComboBox.SelectedItem.ToString(), HostComboBox.Text)
        End Sub

        Private Sub btnSave_Click(sender As Object, e As RoutedEventArgs)
            ' Picks the chart that matches the style combo, which is the one FillChart last made
            ' visible.
            Dim ReportViewerChart As Chart = ValidateChart()
            Dim SaveFileDialog As New Microsoft.Win32.SaveFileDialog

            Try
                With SaveFileDialog
                    .CheckFileExists = False
                    ' Each display-text/pattern pair is one filter entry, so the list holds seven
                    ' entries in this order: all images, BMP, JPG, GIF, TIFF, PNG and all files.
                    .Filter = "Image Files (*.BMP;*.JPG;*.GIF)" + "|*.BMP;*.JPG;*.GIF|" + "Bitmap Image Files (*.BMP)" + "|*.BMP|" + "JPEG Image Files (*.JPG)" _
                    + "|*.JPG|" + "GIF Image Files (*.GIF)" + "|*.GIF|" + "TIFF Image Files (*.TIF;*.TIFF)" + "|*.TIF;*.TIFF|" + "PNG Image Files (*.PNG)|*.PNG|" + "All Files (*.*)|*.*"
                    ' Proposes the report category as the file name, for example "Memory" for the
                    ' Memory report.
                    .FileName = ResourceCategoryName
                    ' FilterIndex is one-based, so 2 preselects the "Bitmap Image Files (*.BMP)"
                    ' entry.
                    .FilterIndex = 2
                    .OverwritePrompt = True
                    .InitialDirectory = Hyper_V_Suite_Common.mGlob.CurrentPath("", True)
                End With
                If SaveFileDialog.ShowDialog() = True Then
                    'save the chart as an image
                    Dim chartBitmap As RenderTargetBitmap = New RenderTargetBitmap(CInt(ReportViewerChart.ActualWidth), CInt(ReportViewerChart.ActualHeight), 96, 96, PixelFormats.Pbgra32)
                    ' The bitmap is ActualWidth by ActualHeight pixels, and at 96 DPI the content
                    ' fills it one unit per pixel. A chart that was never laid out has zero size,
                    ' which RenderTargetBitmap rejects; that exception is only logged below.
                    chartBitmap.Render(ReportViewerChart)
                    Dim chartEncoder As BitmapEncoder
                    ' The extension is upper-cased with the invariant culture, so "chart.jpg" and
                    ' "chart.JPEG" both reach the JPEG encoder and "chart.tiff" reaches the TIFF
                    ' encoder.
                    Select Case Path.GetExtension(SaveFileDialog.FileName).ToUpperInvariant()
                        Case ".BMP"
                            chartEncoder = New BmpBitmapEncoder()
                        Case ".JPG", ".JPEG"
                            chartEncoder = New JpegBitmapEncoder()
                        Case ".GIF"
                            chartEncoder = New GifBitmapEncoder()
                        Case ".TIF", ".TIFF"
                            chartEncoder = New TiffBitmapEncoder()
                        Case Else
                            chartEncoder = New PngBitmapEncoder()
                    End Select
                    ' Each encoder gets exactly one frame, the rendered chart.
                    chartEncoder.Frames.Add(BitmapFrame.Create(chartBitmap))
                    ' The encoder follows the file's extension; any other extension receives PNG
                    ' data.
                    Using fs As FileStream = New FileStream(SaveFileDialog.FileName, FileMode.Create)
                        chartEncoder.Save(fs)
                    End Using
                End If
            Catch ex As Exception
                ' Err.Number and Err.Description are filled from the caught exception by the VB
                ' runtime, so the log entry carries this exception's details.
                Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "frmVMInfo", "btnSave_Click")
            Finally
                ReportViewerChart = Nothing
                SaveFileDialog = Nothing
            End Try
        End Sub

        Private Sub btnAddDomain_Click(sender As Object, e As RoutedEventArgs)
            If ADConnectionManager.EnumerationMode = ServerEnumeration.ActiveDirectory Then
                ' Opens the binding options with an empty domain name, then RefreshDomain
                ' re-enumerates the domains and rebuilds the tree.
                ADConnectionManager.GetBindingOptions("", False, Nothing)
                RefreshDomain()
            Else
                MessageBox.Show("This option is applicable for enumerating computers in a domain using Active Directory Services.", Hyper_V_Suite_Common.mGlob.PRODUCT_NAME, MessageBoxButton.OK, MessageBoxImage.Information)
            End If
        End Sub

#End Region

#Region "Reports Tab Selection Changed Event"

        Private Sub ReportTabControl_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles ReportTabControl.SelectionChanged
            ' SelectionChanged is a routed event, so selection changes in combo boxes or list
            ' views inside the tabs bubble up here too; only events whose original source is named
            ' ReportTabControl are handled.
            If String.Equals(e.OriginalSource.Name.ToString, "ReportTabControl", StringComparison.InvariantCultureIgnoreCase) Then
                ValidateToolBarControls()
                ' VB's And does not short-circuit, so the tab header is read even when the tree is
                ' empty; ReportTabControl.SelectedItem must therefore be set whenever this runs.
                ' Regeneration happens only for a real node selection and a tab that differs from
                ' cPreviousTab.
                If EnterpriseTree.Items.Count >= 1 And EnterpriseTree.SelectedItem IsNot ParentNode And EnterpriseTree.SelectedItem IsNot Nothing And Not (cPreviousTab = ReportTabControl.SelectedItem.Header.trim) Then
                    'Checks tab changed only
                    cPreviousTab = ReportTabControl.SelectedItem.Header.trim
                    ' Chart order matters: LoadHost fills HostComboBox and FillComboBoxes selects
                    ' a field before FillChart reads both. Selecting the first style raises
                    ' ChartStyleComboBox_SelectionChanged, which draws the chart as well when the
                    ' selection actually changes.
                    If ReportTabControl.SelectedItem.Header.trim = "Chart" Then
                        LoadHost()
                        FillComboBoxes()
                        If (ChartStyleComboBox.Items.Count >= 1) Then
                            ChartStyleComboBox.SelectedItem = ChartStyleComboBox.Items(0)
                        End If
                        FillChart(FieldsComboBox.SelectedItem.ToString(), HostComboBox.Text)
                        SetStatus()
                    Else
                        ' Any other tab pushes the current selection to mGlob and regenerates that
                        ' tab through TabClicked without showing a dialog.
                        mGlob.SetNodeSel(SelectedDomain, SelectedHost, SelectedVM, Me)
                        TabClicked(True, ReportDate, ReportStatus, False)
                    End If
                End If
            End If
        End Sub

        Private Sub EnterpriseTree_SelectedItemChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Object)) Handles EnterpriseTree.SelectedItemChanged
            ' Ignores selection changes on the ParentNode item or in an empty tree.
            If EnterpriseTree.Items.Count >= 1 And EnterpriseTree.SelectedItem IsNot ParentNode Then
                Dim Node As TreeView
                ' SelectedItemChanged is raised by the TreeView itself, so the original source is
                ' the tree and not the clicked item.
                Node = CType(e.OriginalSource, TreeView)
                ' The task does nothing but queue NodeClicked on the dispatcher, so this handler
                ' returns at once and the report work runs later on the UI thread.
                Dim objTask As New Task(Sub() TaskRun(Node))
                objTask.Start()
            End If
        End Sub

        Private Sub TaskRun(ByVal Node As TreeView)
            Try
                ' ReportDate and ReportStatus are properties passed ByRef; VB copies them in and
                ' writes NodeClicked's results back into the properties when the call returns.
                Me.Dispatcher.BeginInvoke(New Action(Sub() NodeClicked(True, ReportDate, ReportStatus, False, Node)))
            Catch ex As Exception
                Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Reportswindow", "TaskRun")
            End Try
        End Sub

        Private Sub TaskNodeSelected(ByVal Node As TreeView)
            Try
                ' Queues the selection read on the UI thread, because it touches tree items, which
                ' only the dispatcher thread may access.
                Me.Dispatcher.BeginInvoke(New Action(Sub() SelectReportDomainthroughTree(Node)))
            Catch ex As Exception
                Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Reportswindow", "TaskNodeSelected")
            End Try
        End Sub

        ''' <summary>
        ''' Reads the domain, host and VM names of the selected tree node.
        ''' </summary>
        ''' <param name="Node">the tree view</param>
        ''' <remarks></remarks>
        Private Sub SelectReportDomainthroughTree(ByVal Node As TreeView)
            ' Each node header is a StackPanel of an Image and a TextBlock; the loops below take
            ' the text of the last TextBlock found. Domain, host and VM names are read from the
            ' selected node and from its ancestors in the tree.
            Dim nstkPanel As New TextBlock
            Dim stkPanel As New StackPanel
            Dim pTreeview As TreeViewItem
            Dim gview As GridView
            Dim lview As ListView
            Dim cTreeview As TreeViewItem
            Dim vTreeview As TreeViewItem

            Try
                Mouse.OverrideCursor = Cursors.Wait
                If Node.SelectedItem.Tag = "HOST" Then
                    ' For a host node, the parent item is its domain.
                    pTreeview = CType(Node.SelectedItem.Parent, TreeViewItem)
                    stkPanel = CType(pTreeview.Header, StackPanel)
                    For Each item As Object In stkPanel.Children
                        If item.GetType().ToString = "System.Windows.Controls.TextBlock" Then
                            nstkPanel = CType(item, TextBlock)
                            SelectedDomain = nstkPanel.Text
                        End If
                    Next

                    pTreeview = CType(Node.SelectedItem, TreeViewItem)
                    stkPanel = New StackPanel
                    stkPanel = CType(pTreeview.Header, StackPanel)
                    For Each item As Object In stkPanel.Children
                        If item.GetType().ToString = "System.Windows.Controls.TextBlock" Then
                            nstkPanel = CType(item, TextBlock)
                            SelectedHost = nstkPanel.Text
                        End If
                    Next

                    ' Exactly one resource flag is left True; NodeClicked and TabClicked use it to
                    ' pick the host, domain or VM report generator.
                    mVariables.IS_RESOURCE_HOST = True
                    mVariables.IS_RESOURCE_DOMAIN = False
                    mVariables.IS_RESOURCE_VM = False
                    mGlob.SetNodeSel(SelectedDomain, SelectedHost, SelectedVM, Me)

                ElseIf Node.SelectedItem.Tag = "Domain" Then
                    lview = New ListView
                    gview = New GridView
                    stkPanel = CType(Node.SelectedItem.Header, StackPanel)
                    ' Removes the placeholder child and any hosts loaded earlier before the hosts
                    ' are loaded again.
                    Node.SelectedItem.Items.Clear()

                    ' Tabs created by CreateNewTab hold a JobPanel whose own Content holds the
                    ' panel, one level deeper than the designer tab's panel; this two-path lookup
                    ' recurs throughout the control.
                    If TypeOf ReportTabControl.SelectedItem.content Is JobPanel Then
                        For Each ico As Object In ReportTabControl.SelectedItem.content.content.children
                            If ico.GetType().ToString = "System.Windows.Controls.ListView" Then
                                lview = CType(ico, ListView)
                                gview = TryCast(ico.view, GridView)
                            End If
                        Next
                    Else
                        For Each ico As Object In ReportTabControl.SelectedItem.content.children
                            If ico.GetType().ToString = "System.Windows.Controls.ListView" Then
                                lview = CType(ico, ListView)
                                gview = TryCast(ico.view, GridView)
                            End If
                        Next
                    End If
                    ' Clears the previous report from the list so that a domain node, which
                    ' produces no report, does not show stale rows.
                    lview.ItemsSource = Nothing
                    gview.Columns.Clear()
                    ValidateToolBarControls()

                    For Each item As Object In stkPanel.Children
                        If item.GetType().ToString = "System.Windows.Controls.TextBlock" Then
                            nstkPanel = CType(item, TextBlock)
                            SelectedDomain = nstkPanel.Text
                        End If
                    Next

                    ' Without an applied scan profile, the hosts come from the enumeration mode;
                    ' with a profile, mGlob loads only the profile's computers for this domain.
                    If IsNothing(ScanProfileName) Then
                        If ADConnectionManager.EnumerationMode = ServerEnumeration.BrowserService Then
                            ' The "ConnectDomain" handler fetches the binding credentials into
                            ' Username, Password and IsLocalCredential, which the browser-service
                            ' host lookup on the next lines reads.
                            objStatusUpdater.StartProcess(Nothing, "ConnectDomain", Nothing)
                            Mouse.OverrideCursor = Cursors.Wait
                            DomainsData.GetHostsinDomainForBrowserService(SelectedDomain, CType(Node.SelectedItem, TreeViewItem), Username, Password, CBool(IsLocalCredential))
                        ElseIf ADConnectionManager.EnumerationMode = ServerEnumeration.ActiveDirectory Then
                            objStatusUpdater.StartProcess(Nothing, "LoadServers", Nothing)
                            Mouse.OverrideCursor = Cursors.Wait
                            DomainsData.AddNodesForAD(CType(Node.SelectedItem, TreeViewItem), SelectedDomain, "Computers", False)
                        End If
                    Else
                        Mouse.OverrideCursor = Cursors.Wait
                        mGlob.LoadHostComputersForScanProfile(CType(Node.SelectedItem, TreeViewItem), ScanProfileName, SelectedDomain)
                    End If

                    cTreeview = New TreeViewItem
                    cTreeview = CType(Node.SelectedItem, TreeViewItem)
                    ' Expanding raises the Expanded event only if the item was collapsed;
                    ' tvwDomain_Expanded then skips the item when it is already in
                    ' AlreadyExpandedList.
                    cTreeview.IsExpanded = True

                ElseIf Node.SelectedItem.Tag = "VM" Then
                    ' A VM node sits under its host, which sits under its domain, so Parent.Parent
                    ' is the domain item and Parent is the host item.
                    vTreeview = CType(Node.SelectedItem.Parent.Parent, TreeViewItem)
                    stkPanel = CType(vTreeview.Header, StackPanel)
                    For Each item As Object In stkPanel.Children
                        If item.GetType().ToString = "System.Windows.Controls.TextBlock" Then
                            nstkPanel = CType(item, TextBlock)
                            SelectedDomain = nstkPanel.Text
                        End If
                    Next

                    vTreeview = CType(Node.SelectedItem.Parent, TreeViewItem)
                    stkPanel = New StackPanel
                    stkPanel = CType(vTreeview.Header, StackPanel)
                    For Each item As Object In stkPanel.Children
                        If item.GetType().ToString = "System.Windows.Controls.TextBlock" Then
                            nstkPanel = CType(item, TextBlock)
                            SelectedHost = nstkPanel.Text
                        End If
                    Next

                    vTreeview = CType(Node.SelectedItem, TreeViewItem)
                    stkPanel = New StackPanel
                    stkPanel = CType(vTreeview.Header, StackPanel)
                    For Each item As Object In stkPanel.Children
                        If item.GetType().ToString = "System.Windows.Controls.TextBlock" Then
                            nstkPanel = CType(item, TextBlock)
                            SelectedVM = nstkPanel.Text
                        End If
                    Next

                    mVariables.IS_RESOURCE_HOST = False
                    mVariables.IS_RESOURCE_DOMAIN = False
                    mVariables.IS_RESOURCE_VM = True
                    mGlob.SetNodeSel(SelectedDomain, SelectedHost, SelectedVM, Me)
                End If
            Catch ex As Exception
            Finally
                Mouse.OverrideCursor = Nothing
            End Try
        End Sub

        Private Sub objStatusUpdater_ProcessStart(ByVal sender As Object, ByVal e As ProcessStartEventArgs) Handles objStatusUpdater.ProcessStart
            ' Status display for these processes is a marquee that the user cannot cancel.
            objStatusUpdater.CanCancel = False
            objStatusUpdater.MarqueeStyle = True
            Try
                Select Case e.ProcessName
                    Case "LoadServers"
                        LoadServers()
                    Case "LoadVMs"
                        ' LoadVMs reads SelectedHost, so the caller must set it before starting
                        ' "LoadVMs".
                        aImportHyperVData = LoadVMs(SelectedHost)
                    Case "ConnectDomain"
                        ' Invoke blocks until the status text has been set on the UI thread.
                        Me.Dispatcher.Invoke(New Action(Sub()
                                                            objStatusUpdater.OnProcessStatusUpdate("Contacting '" & SelectedDomain & "' Domain...")
                                                        End Sub))
                        ' Credentials are copied only when binding options are returned for the
                        ' domain; otherwise Username, Password and IsLocalCredential keep their
                        ' earlier values.
                        If ADConnectionManager.GetBindingOptions(SelectedDomain, False, Nothing) Then
                            ADConnectionManager.GetBindingCredentials(SelectedDomain, Username, Password, IsLocalCredential)
                            ' CBool converts the "True"/"False" text that the String-typed
                            ' IsLocalCredential property returns.
                            ADConnectionManager.IsLocalBinding = CBool(IsLocalCredential)
                        End If
                End Select
            Catch ex As Exception
                Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "VMSettingsReport", "objStatusUpdater_ProcessStart")
            End Try
        End Sub

        Public Sub ValidateToolBarColor()
            ' The throwaway buttons are replaced by FindName results; FindName returns Nothing for
            ' a name it does not find, and the resulting exception is only logged.
            Dim EditFilterbtn As New System.Windows.Controls.Button
            Dim Customizebtn As New System.Windows.Controls.Button

            Try
                ' JobPanel tabs name their buttons btnCustomize and BtnFilter, while the designer
                ' tab uses CustomizeButton and FilterButton.
                If TypeOf ReportTabControl.SelectedItem.Content Is JobPanel Then
                    For Each obj As Object In ReportTabControl.SelectedItem.content.content.children
                        If obj.GetType().ToString = "System.Windows.Controls.StackPanel" Then
                            For Each child As Object In obj.Children
                                If child.GetType().ToString = "System.Windows.Controls.ToolBar" Then
                                    Customizebtn = child.FindName("btnCustomize")
                                    EditFilterbtn = child.FindName("BtnFilter")
                                    ' Exit For leaves only the inner loop over toolbar children;
                                    ' the outer loop keeps scanning the remaining panel children.
                                    Exit For
                                End If
                            Next
                        End If
                    Next
                Else
                    For Each obj As Object In ReportTabControl.SelectedItem.content.children
                        If obj.GetType().ToString = "System.Windows.Controls.StackPanel" Then
                            For Each child As Object In obj.Children
                                If child.GetType().ToString = "System.Windows.Controls.ToolBar" Then
                                    Customizebtn = child.FindName("CustomizeButton")
                                    EditFilterbtn = child.FindName("FilterButton")
                                    Exit For
                                End If
                            Next
                        End If
                    Next
                End If
                ' A customized or filtered report highlights its button in coral and re-enables
                ' it, even when ValidateToolBarControls disabled it for an empty list; without
                ' customization only the background is cleared and IsEnabled is left unchanged.
                If ReportContext.IsCustomized Then
                    Customizebtn.Background = System.Windows.Media.Brushes.Coral
                    Customizebtn.IsEnabled = True
                Else
                    Customizebtn.Background = Nothing
                End If
                If ReportContext.IsFiltered Then
                    EditFilterbtn.Background = System.Windows.Media.Brushes.Coral
                    EditFilterbtn.IsEnabled = True
                Else
                    EditFilterbtn.Background = Nothing
                End If
            Catch ex As Exception
                Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Reportswindow", "ValidatedToolBarColor")
            End Try
        End Sub

        Public Sub SetStatus()
            ' Labels are found by Name inside the tab's StackPanels. The fresh TextBlocks stand in
            ' for any label that is not found, so writes to a missing label go to a detached block
            ' and show nowhere.
            Dim mytxt As System.Windows.Controls.TextBlock
            Dim mytxtFiltered As System.Windows.Controls.TextBlock
            Dim mytxtGenerate As System.Windows.Controls.TextBlock
            Dim reportgenerationstatus As String = String.Empty

            mytxt = New System.Windows.Controls.TextBlock
            mytxtFiltered = New System.Windows.Controls.TextBlock
            mytxtGenerate = New System.Windows.Controls.TextBlock

            If TypeOf ReportTabControl.SelectedItem.content Is JobPanel Then
                For Each obj As Object In ReportTabControl.SelectedItem.content.content.children
                    If obj.GetType().ToString = "System.Windows.Controls.StackPanel" Then
                        For Each child As Object In obj.Children
                            If child.GetType().ToString = "System.Windows.Controls.TextBlock" Then
                                Select Case child.Name
                                    Case "lblDcStatus"
                                        mytxt = CType(child, System.Windows.Controls.TextBlock)
                                    Case "lblGenerate"
                                        mytxtGenerate = CType(child, System.Windows.Controls.TextBlock)
                                    Case "lblFiltered"
                                        mytxtFiltered = CType(child, System.Windows.Controls.TextBlock)
                                End Select
                            End If
                        Next
                    End If
                Next

            Else

                For Each obj As Object In ReportTabControl.SelectedItem.content.children
                    If obj.GetType().ToString = "System.Windows.Controls.StackPanel" Then
                        For Each child As Object In obj.Children
                            If child.GetType().ToString = "System.Windows.Controls.TextBlock" Then
                                Select Case child.Name
                                    Case "lblDcStatus"
                                        mytxt = CType(child, System.Windows.Controls.TextBlock)
                                    Case "lblGenerate"
                                        mytxtGenerate = CType(child, System.Windows.Controls.TextBlock)
                                    Case "lblFiltered"
                                        mytxtFiltered = CType(child, System.Windows.Controls.TextBlock)
                                End Select
                            End If
                        Next
                    End If
                Next
            End If

            ' Nothing is written until a resource name has been set on the data handler.
            If Not String.IsNullOrWhiteSpace(mGlob.GObj_DataHandler.GStr_Resource) Then
                ' InStr returns 0 when the letter is absent and a position otherwise, which VB
                ' treats as False or True. "C" wins over "D": a Tag of "CD" shows Canceled, and
                ' "DF" shows Success with the filter applied.
                If InStr(Me.Tag, "C") Then
                    mytxt.Text = "Status: Canceled"
                ElseIf InStr(Me.Tag, "D") Then
                    mytxt.Text = "Status: Success"
                Else
                    mytxt.Text = "Status: " & ReportStatus
                End If

                If InStr(Me.Tag, "F") Then
                    mytxtFiltered.Text = "Filter: Applied"
                Else
                    mytxtFiltered.Text = "Filter: Not Applied"
                End If

                ' The date is shown as it was last stored in ReportDate.
                mytxtGenerate.Text = "Generated on: " & ReportDate
            End If

        End Sub

#Region "Browse Domain"
        Private Sub BindTreeView(ByVal xmlData As List(Of String))

            Dim tvwRoot As TreeViewItem
            Dim tvwHost As TreeViewItem
            Dim tvItem As TreeViewItem = Nothing
            tvwHost = Nothing
            ' The tree's first item is the root under which each domain is added.
            tvwRoot = EnterpriseTree.Items.Item(0)

            Dim stkPanel As StackPanel
            ' An empty list returns before the root is cleared, so the tree keeps its previous
            ' domains.
            If xmlData.Count = 0 Then Exit Sub

            ' Each call attaches the handler again, so after a refresh one expansion can run
            ' tvwDomain_Expanded more than once; the AlreadyExpandedList check returns early for
            ' every run after the first.
            EnterpriseTree.AddHandler(TreeViewItem.ExpandedEvent, New RoutedEventHandler(AddressOf tvwDomain_Expanded))
            tvwRoot.Items.Clear()

            For Each strDomainName As String In xmlData
                stkPanel = New StackPanel()

                stkPanel.Orientation = Orientation.Horizontal
                stkPanel.Height = 15
                stkPanel.Width = 150
                Dim tb As New TextBlock
                Dim imgSource As New BitmapImage
                imgSource.UriSource = New Uri("/Images/domain.png", UriKind.Relative)
                Dim img As New Image
                img.Source = New BitmapImage(New Uri("/Images/domain.png", UriKind.Relative))
                img.Height = 15

                Dim pbStatus As New ProgressBar
                pbStatus.Visibility = System.Windows.Visibility.Hidden
                pbStatus.Orientation = Orientation.Vertical
                pbStatus.Width = 50

                stkPanel.Children.Add(img)
                tb.Text = strDomainName
                stkPanel.Children.Add(tb)

                tvItem = New TreeViewItem()

                tvwHost = New TreeViewItem()

                tvItem.Header = stkPanel
                tvItem.Visibility = System.Windows.Visibility.Visible
                tvItem.Tag = "Domain"

                ' The empty child item makes the domain show an expander arrow before its hosts
                ' are known; it is cleared when the node is expanded or selected.
                tvItem.Items.Add(tvwHost)
                tvItem.Items.Add(pbStatus)

                tvItem.Margin = New Thickness(4)
                tvwRoot.Items.Add(tvItem)
                stkPanel = Nothing
            Next
        End Sub

        ''' <summary>
        ''' Expanded bubbles up from any TreeViewItem, so e.OriginalSource is the item actually
        ''' expanded. Domains load their hosts and hosts load their VMs, each only once until
        ''' RefreshDomain clears AlreadyExpandedList.
        ''' </summary>
        Private Sub tvwDomain_Expanded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
            Dim pTreeview As TreeViewItem
            Dim cTreeview As New TreeViewItem
            Dim nstkPanel As New TextBlock
            Dim stkPanel As New StackPanel
            Dim img As New Image

            Try
                Mouse.OverrideCursor = Cursors.Wait
                ReportNode = e.OriginalSource
                ' Exit Sub inside Try still runs the Finally block, so the wait cursor is cleared.
                If AlreadyExpandedList.Contains(ReportNode) Then Exit Sub
                ' The item is marked as expanded before loading, so a failed load is not retried
                ' on the next expansion.
                AlreadyExpandedList.Add(ReportNode)

                If ReportNode.Tag = "Domain" Then

                    Try
                        stkPanel = CType(ReportNode.Header, StackPanel)
                        ReportNode.Items.Clear()

                        For Each item As Object In stkPanel.Children
                            If item.GetType().ToString = "System.Windows.Controls.TextBlock" Then
                                nstkPanel = CType(item, TextBlock)
                                SelectedDomain = nstkPanel.Text
                            End If
                            If item.GetType().ToString = "System.Windows.Controls.Image" Then
                                img = CType(item, Image)
                                ' The domain icon is swapped for a loading animation while hosts
                                ' are fetched and restored afterwards, including on failure in the
                                ' Catch below.
                                item.Source = New BitmapImage(New Uri("/Images/loadingcirclests16.gif", UriKind.Relative))
                                item.Height = 15
                            End If
                        Next

                        ' Uses the same source selection as the selection path: the enumeration
                        ' mode without a profile, or the profile's computers with one.
                        If IsNothing(ScanProfileName) Then
                            If ADConnectionManager.EnumerationMode = ServerEnumeration.BrowserService Then
                                objStatusUpdater.StartProcess(Nothing, "ConnectDomain", Nothing)

                                Mouse.OverrideCursor = Cursors.Wait
                                DomainsData.GetHostsinDomainForBrowserService(SelectedDomain, ReportNode, Username, Password, CBool(IsLocalCredential))
                            ElseIf ADConnectionManager.EnumerationMode = ServerEnumeration.ActiveDirectory Then
                                objStatusUpdater.StartProcess(Nothing, "LoadServers", Nothing)

                                Mouse.OverrideCursor = Cursors.Wait
                                DomainsData.AddNodesForAD(ReportNode, SelectedDomain, "Computers", False)
                            End If
                        Else
                            mGlob.LoadHostComputersForScanProfile(ReportNode, ScanProfileName, SelectedDomain)
                        End If

                        For Each item As Object In stkPanel.Children
                            If item.GetType().ToString = "System.Windows.Controls.Image" Then
                                img = CType(item, Image)
                                item.Source = New BitmapImage(New Uri("/Images/domain.png", UriKind.Relative))
                                item.Height = 15
                            End If
                        Next

                        ' An empty result gets a "No Host Found" child tagged "NoHost", which
                        ' NodeClicked and TabClicked ignore when it is selected.
                        If ReportNode.Items.Count = 0 Then
                            stkPanel = New StackPanel
                            stkPanel.Orientation = Orientation.Horizontal
                            nstkPanel = New TextBlock
                            Dim img1 As New Image()
                            img1.Source = New BitmapImage(New Uri("/Images/nodomain.png", UriKind.Relative))
                            img1.Height = 15
                            stkPanel.Children.Add(img1)
                            nstkPanel.Text = "No Host Found"
                            stkPanel.Children.Add(nstkPanel)

                            cTreeview.Header = stkPanel
                            cTreeview.Tag = "NoHost"
                            cTreeview.Margin = New Thickness(4)
                            ReportNode.Items.Add(cTreeview)
                            ReportNode.IsExpanded = True
                        End If
                    Catch ex As Exception
                        For Each item As Object In stkPanel.Children
                            If item.GetType().ToString = "System.Windows.Controls.Image" Then
                                img = CType(item, Image)
                                item.Source = New BitmapImage(New Uri("/Images/domain.png", UriKind.Relative))
                                item.Height = 15
                            End If
                        Next
                        Exit Sub
                    End Try

                ElseIf ReportNode.Tag = "HOST" Then
                    ' For a host node, the parent item carries the domain name.
                    pTreeview = CType(ReportNode.Parent, System.Windows.Controls.TreeViewItem)

                    stkPanel = CType(pTreeview.Header, StackPanel)
                    ReportNode.Items.Clear()
                    For Each item As Object In stkPanel.Children
                        If item.GetType().ToString = "System.Windows.Controls.TextBlock" Then
                            nstkPanel = CType(item, TextBlock)
                            SelectedDomain = nstkPanel.Text
                        End If
                    Next

                    stkPanel = CType(ReportNode.Header, StackPanel)
                    ReportNode.Items.Clear()
                    For Each item As Object In stkPanel.Children
                        If item.GetType().ToString = "System.Windows.Controls.TextBlock" Then
                            nstkPanel = CType(item, TextBlock)
                            SelectedHost = nstkPanel.Text
                        End If
                    Next

                    ' The "LoadVMs" handler stores the host's VM names in aImportHyperVData, which
                    ' AddVMNodes reads on the next line.
                    objStatusUpdater.StartProcess(Nothing, "LoadVMs", Nothing)
                    AddVMNodes(ReportNode, aImportHyperVData)
                End If
            Catch ex As Exception
                Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "VMSettingsReport", "ParentNode_Expanded")
            Finally
                Mouse.OverrideCursor = Nothing
            End Try

        End Sub

        ''' <summary>
        ''' Adds the VM nodes below a host node.
        ''' </summary>
        ''' <param name="tvwHost">the host node</param>
        ''' <param name="lstVMs">the list of VMs</param>
        ''' <remarks></remarks>
        Private Sub AddVMNodes(ByVal tvwHost As TreeViewItem, ByVal lstVMs As List(Of String))
            ' One child item per VM name is added under the host, each with an icon and text
            ' header and the "VM" tag that the selection code looks for. An empty list adds
            ' nothing, and on an exception the items added so far stay in the tree.
            Dim tvwVM As New TreeViewItem
            Dim stkPanel As StackPanel
            Dim txtVM As New TextBlock
            stkPanel = New StackPanel
            Dim img As Image

            Try
                For Each strVM As String In lstVMs
                    stkPanel = New StackPanel
                    stkPanel.Orientation = Orientation.Horizontal
                    txtVM = New TextBlock
                    img = New Image
                    img.Source = New BitmapImage(New Uri("/Images/computers.png", UriKind.Relative))
                    img.Height = 15
                    stkPanel.Children.Add(img)
                    txtVM.Text = strVM
                    stkPanel.Children.Add(txtVM)

                    tvwVM = New TreeViewItem
                    tvwVM.Header = stkPanel
                    tvwVM.Tag = "VM"
                    tvwVM.Margin = New Thickness(4)
                    tvwHost.Items.Add(tvwVM)
                Next
            Catch ex As Exception
                tvwVM = Nothing
                txtVM = Nothing
                stkPanel = Nothing
            End Try
        End Sub

#End Region

#End Region

#Region "CloseView"

        ''' <summary>
        ''' Removes a tab from the tab control.
        ''' </summary>
        ''' <param name="tabItem">tabItem to remove</param>
        ''' <remarks></remarks>
        Public Sub CloseTab(ByVal tabItem As System.Windows.Controls.TabItem) Implements IActions.CloseTab
            ' ItemCollection.Remove leaves the tabs unchanged if the item is not in the
            ' collection.
            ReportTabControl.Items.Remove(tabItem)
        End Sub

        ''' <summary>
        ''' The licence check and first-run settings belong to MainForm.ActivateForm; a report tab has
        ''' nothing of its own to do on activation.
        ''' </summary>
        Public Sub ActivateForm() Implements IActions.ActivateForm
        End Sub

#End Region

#Region "RightclickContextMenu"

        Private Sub right_mouse_button_click(sender As Object, e As RoutedEventArgs)
            ' The sender is late-bound and must carry a ContextMenu; the menu is opened directly
            ' below the clicked element.
            sender.ContextMenu.IsEnabled = True
            sender.ContextMenu.PlacementTarget = sender
            'set the menu with bottom and lefttop corner of placement target
            sender.ContextMenu.Placement = System.Windows.Controls.Primitives.PlacementMode.Bottom
            sender.contextmenu.IsOpen = True

        End Sub

#End Region

        Private Sub btnRefreshDomain_Click(sender As Object, e As RoutedEventArgs)
            ' The button text doubles as the profile state, so refreshing domains also drops any
            ' applied scan profile and goes back to plain enumeration.
            If ApplyScanText.Text = "Clear Profile" Then
                ApplyScanText.Text = "Apply Profile"
                ScanProfileName = Nothing
            End If
            RefreshDomain()
        End Sub

        Private Sub btnRefresh_Click(sender As Object, e As RoutedEventArgs)
            RefreshData()
        End Sub

        Private Sub btnExport_Click(sender As Object, e As RoutedEventArgs)
            Dim c As ExportSettingsInfo = New ExportSettingsInfo
            c.DomainName = SelectedDomain
            c.ReportGenerateDate = ReportDate
            c.ApplicationDirectoryPath = Hyper_V_Suite_Common.mGlob.CurrentPath("", True)

            ' This permanently renames the "Summary" report to "Discovery" on this control; for
            ' example, the Management tab then exports as "Discovery-Management".
            If ReportName = "Summary" Then ReportName = "Discovery"
            c.ReportName = ReportName & "-" & ReportTabControl.SelectedItem.Header.Trim

            mGlob.ExportReportUsingReportServices(c, ReportDBName, ReportViewerSQLQuery, False)

        End Sub

        Private Sub btnCustomize_Click(sender As Object, e As RoutedEventArgs)
            Dim CustomizeReport As New CustomViewDialog
            CustomizeReport.SelectedDom = SelectedDomain
            ' The dialog returns a Windows Forms DialogResult; only OK regenerates the current
            ' tab.
            Dim dr As System.Windows.Forms.DialogResult = CustomizeReport.ShowDialog()
            If dr = System.Windows.Forms.DialogResult.OK Then
                ' The empty literals are passed ByRef as temporaries, so the date and status that
                ' TabClicked returns are discarded here.
                TabClicked(True, "", "", False)
            End If
        End Sub

        Private Sub btnFilter_Click(sender As Object, e As RoutedEventArgs)
            Dim FilterReports As New FilterForm
            FilterReports.SelectedDom = SelectedDomain
            Dim dr As System.Windows.Forms.DialogResult = FilterReports.ShowDialog()
            If dr = System.Windows.Forms.DialogResult.OK Then
                TabClicked(True, "", "", False)
            End If
            FilterReports = Nothing
        End Sub

        Private Sub btnEmail_Click(sender As Object, e As RoutedEventArgs)
            ' Uses the same "Summary" to "Discovery" renaming and tab-suffix naming as the export.
            If ReportName = "Summary" Then ReportName = "Discovery"
            mGlob.EmailReportViewerDataEXUpdated(ReportName & "-" & ReportTabControl.SelectedItem.Header.Trim, ReportViewerSQLQuery, ReportDBName, "", SelectedDomain, "", False, False, ReportDate, Nothing, False)
        End Sub

        Private Sub btnPrint_ReportViewer_BrowseDomain_Click(sender As Object, e As RoutedEventArgs)
            ' Printing from this view only shows a message box.
            MsgBox("No Data Found")
        End Sub

        ''' <summary> 
        ''' Removes the items which doesn't fit a specific resource category. 
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub ShowReport()
            Dim sScanProfileName As String = ""
            Select Case ReportName
                Case "Summary"
                    ReportTabControl.Items.RemoveAt(1)
                    CreateNewTab("Management")

                Case "Memory"
                Case "Networking"
                    ReportTabControl.Items.RemoveAt(1)
                    CreateNewTab("Advanced Features")

                Case "Processor"
                    ReportTabControl.Items.RemoveAt(1)
                    CreateNewTab("NUMA Topology")
                    CreateNewTab("Configuration")

                Case "Replication"
                    ReportTabControl.Items.RemoveAt(1)

                Case "CurrentStatus"
                Case "Snapshots"
                    ReportTabControl.Items.RemoveAt(1)
                    CreateNewTab("Memory")
                    CreateNewTab("Processor")
                    CreateNewTab("Integration Services")
                    CreateNewTab("Management Actions")
                    CreateNewTab("Permissions")
                    CreateNewTab("Show All")

                Case "HardDisk"
                    CreateNewTab("Permissions", True)

                Case "IntegrationServices"
                    ReportTabControl.Items.RemoveAt(1)

                Case "DVDDrive"
                    ReportTabControl.Items.RemoveAt(1)

            End Select

        End Sub

        ''' <summary> 
        ''' Creates a new tab in the ReportTab
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub CreateNewTab(ByVal strTabName As String, Optional ByVal bInsertAtLastIndex As Boolean = False)
            ' Element names may not contain spaces, so "Show All" becomes the name "ShowAll" while
            ' the header keeps the spaces. The JobPanel content is what the rest of the control
            ' tests for when deciding how deep to look for the list and toolbar.
            Dim objNewTabItem As System.Windows.Controls.TabItem = Nothing
            Try

                objNewTabItem = New TabItem
                Dim objStackPanel As New JobPanel

                With objNewTabItem
                    .Name = strTabName.Replace(" ", "")
                    .Visibility = System.Windows.Visibility.Visible
                    .Header = strTabName
                    .Content = objStackPanel
                    .VerticalAlignment = VerticalAlignment.Stretch
                    .HorizontalAlignment = HorizontalAlignment.Stretch
                    .VerticalContentAlignment = VerticalAlignment.Stretch
                    .HorizontalContentAlignment = HorizontalAlignment.Stretch
                End With

                If bInsertAtLastIndex Then
                    ' Count - 1 places the tab before the current last tab; with three tabs it
                    ' goes in at index 2.
                    ReportTabControl.Items.Insert(ReportTabControl.Items.Count - 1, objNewTabItem)
                Else
                    ReportTabControl.Items.Add(objNewTabItem)
                End If

            Catch ex As Exception
                ' Tab creation errors are shown to the user instead of being logged.
                MsgBox(ex.Message)
            End Try

        End Sub

#Region "Private methods"

        ''' <summary> 
        '''  Shows the requested View in the Report Tab
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub NodeClicked(ByVal ABForced As Boolean, ByRef ReportGenerated As String, ByRef ReportStatus As String, Optional ByVal ABShowDialog As Boolean = True, Optional ByVal Node As TreeView = Nothing)
            ' ReportGenerated and ReportStatus are passed ByRef to the mGlob generator, which can
            ' return the generated date and status through them. With no Node, nothing runs.
            Dim lview As New ListView
            Dim gview As New GridView

            Try
                Mouse.OverrideCursor = Cursors.Wait

                If Not IsNothing(Node) Then

                    ' Reading the selection first sets the Selected* names and the resource flags
                    ' that the rest of this method depends on.
                    SelectReportDomainthroughTree(Node)
                    ' Domain, "No Host Found" and scan-profile items produce no report; host and
                    ' VM items do. VB's Or evaluates all three comparisons.
                    If Not (Node.SelectedItem.Tag = "Domain" Or Node.SelectedItem.Tag = "NoHost" Or Node.SelectedItem.Tag = "ScanProfiles") Then

                        bReportInProgress = True
                        If Not String.IsNullOrEmpty(SelectedDomain) Then
                            ' An empty domain leaves the handler's and ReportContext's domain at
                            ' their previous values.
                            mGlob.GObj_DataHandler.GstrCustomDomainName = SelectedDomain
                            ReportContext.RDomainName = SelectedDomain
                        End If
                        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                            mGlob.GObj_DataHandler.CheckDb(".")
                        ElseIf ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
                            mGlob.GObj_DataHandler.CheckSQLDBTables(".")
                        End If
                        ' Tells the generator which tab's data is wanted, using the trimmed header
                        ' text such as "Management".
                        mGlob.GObj_DataHandler.GStr_Tab = ReportTabControl.SelectedItem.Header.Trim

                        If TypeOf ReportTabControl.SelectedItem.content Is JobPanel Then

                            For Each ico As Object In ReportTabControl.SelectedItem.content.content.children

                                If ico.GetType().ToString = "System.Windows.Controls.ListView" Then
                                    lview = CType(ico, System.Windows.Controls.ListView)
                                    gview = TryCast(ico.view, System.Windows.Controls.GridView)

                                End If
                            Next
                        Else

                            For Each ico As Object In ReportTabControl.SelectedItem.content.children

                                If ico.GetType().ToString = "System.Windows.Controls.ListView" Then
                                    lview = CType(ico, System.Windows.Controls.ListView)
                                    gview = TryCast(ico.view, System.Windows.Controls.GridView)

                                End If
                            Next

                        End If
                        ' Empties the list before generation so that a failed generation does not
                        ' leave the previous report on screen.
                        lview.ItemsSource = Nothing
                        gview.Columns.Clear()

                        ' If none of the three flags is set, no generator runs, but the list is
                        ' still filled from the current query.
                        If mVariables.IS_RESOURCE_HOST Then
                            mGlob.GenerateReportForHost(ABForced, ABShowDialog, ReportGenerated, ReportStatus)
                        ElseIf mVariables.IS_RESOURCE_DOMAIN Then
                            mGlob.ShowReport(ABForced, ABShowDialog, ReportGenerated, ReportStatus)
                        ElseIf mVariables.IS_RESOURCE_VM Then
                            mGlob.GenerateReportForVM(ABForced, ABShowDialog, ReportGenerated, ReportStatus)
                        End If

                        ' The list is filled from this control's own ReportViewerSQLQuery and
                        ' ReportDBName, which the generator is expected to have updated.
                        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                            'Fills the list view used in the report
                            mGlob.FillDGridEx(lview, gview, ReportViewerSQLQuery, ReportDBName, "", False, True, False)
                        Else
                            'Fills the list view used in the report
                            mGlob.FillDGridSQLEX(lview, gview, ReportViewerSQLQuery, ReportDBName, "", False, True, False)
                        End If
                        ' Stores the query, database and date in ReportContext alongside the
                        ' report name built below.
                        ReportContext.ReportViewerQuery = ReportViewerSQLQuery
                        ReportContext.RDBName = ReportDBName
                        ReportContext.RGeneratedDate = ReportDate

                        ' "Summary" is published as "Discovery" with the tab suffix, matching the
                        ' names used by export and email.
                        If mGlob.GObj_DataHandler.GStr_Resource = "Summary" Then
                            ReportContext.RReportName = "Discovery" & "-" & ReportTabControl.SelectedItem.Header.Trim
                        Else
                            ReportContext.RReportName = mGlob.GObj_DataHandler.GStr_Resource & "-" & ReportTabControl.SelectedItem.Header.Trim
                        End If

                        ' Swaps between the list and its empty-state grid according to the row
                        ' count.
                        ValidateListView(lview)

                        ' Enabling runs before coloring, so a customized or filtered button ends
                        ' up enabled even when the list is empty.
                        ValidateToolBarControls()
                        ValidateToolBarColor()

                        SetStatus()
                        bReportInProgress = False

                    End If
                End If
            Catch ex As Exception
                Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Reportswindow", "NodeClicked")
            Finally
                Mouse.OverrideCursor = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' Regenerates the current tab for the tree's current selection. Unlike NodeClicked, it
        ''' reads the query and database name through mGlob.GObj_DataHandler.GFrm, sets no wait
        ''' cursor, does not update ReportContext's domain and does not call ValidateListView. With
        ''' no selected tree item, the exception is logged.
        ''' </summary>
        Public Sub TabClicked(ByVal ABForced As Boolean, ByRef ReportGenerated As String, ByRef ReportStatus As String, Optional ByVal ABShowDialog As Boolean = True)
            Dim lview As New ListView
            Dim gview As New GridView
            Dim Node As TreeView

            Try
                Node = EnterpriseTree
                SelectReportDomainthroughTree(Node)

                If Not (Node.SelectedItem.Tag = "Domain" Or Node.SelectedItem.Tag = "NoHost" Or Node.SelectedItem.Tag = "ScanProfiles") Then

                    bReportInProgress = True
                    If Not String.IsNullOrEmpty(SelectedDomain) Then
                        mGlob.GObj_DataHandler.GstrCustomDomainName = SelectedDomain
                    End If
                    If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                        mGlob.GObj_DataHandler.CheckDb(".")
                    ElseIf ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
                        mGlob.GObj_DataHandler.CheckSQLDBTables(".")
                    End If
                    mGlob.GObj_DataHandler.GStr_Tab = ReportTabControl.SelectedItem.Header.Trim

                    If TypeOf ReportTabControl.SelectedItem.content Is JobPanel Then

                        For Each ico As Object In ReportTabControl.SelectedItem.content.content.children

                            If ico.GetType().ToString = "System.Windows.Controls.ListView" Then
                                lview = CType(ico, System.Windows.Controls.ListView)
                                gview = TryCast(ico.view, System.Windows.Controls.GridView)

                            End If
                        Next
                    Else

                        For Each ico As Object In ReportTabControl.SelectedItem.content.children

                            If ico.GetType().ToString = "System.Windows.Controls.ListView" Then
                                lview = CType(ico, System.Windows.Controls.ListView)
                                gview = TryCast(ico.view, System.Windows.Controls.GridView)

                            End If
                        Next

                    End If
                    lview.ItemsSource = Nothing
                    gview.Columns.Clear()

                    If mVariables.IS_RESOURCE_HOST Then
                        mGlob.GenerateReportForHost(ABForced, ABShowDialog, ReportGenerated, ReportStatus)
                    ElseIf mVariables.IS_RESOURCE_DOMAIN Then
                        mGlob.ShowReport(ABForced, ABShowDialog, ReportGenerated, ReportStatus)
                    ElseIf mVariables.IS_RESOURCE_VM Then
                        mGlob.GenerateReportForVM(ABForced, ABShowDialog, ReportGenerated, ReportStatus)
                    End If

                    ' The query and database name are taken from the data handler's GFrm instead
                    ' of this control's own properties.
                    If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                        'Fills the list view used in the report
                        mGlob.FillDGridEx(lview, gview, mGlob.GObj_DataHandler.GFrm.ReportViewerSQLQuery, mGlob.GObj_DataHandler.GFrm.ReportDBName, "", False, True, False)
                    Else
                        'Fills the list view used in the report
                        mGlob.FillDGridSQLEX(lview, gview, mGlob.GObj_DataHandler.GFrm.ReportViewerSQLQuery, mGlob.GObj_DataHandler.GFrm.ReportDBName, "", False, True, False)
                    End If
                    ReportContext.ReportViewerQuery = mGlob.GObj_DataHandler.GFrm.ReportViewerSQLQuery
                    ReportContext.RDBName = mGlob.GObj_DataHandler.GFrm.ReportDBName
                    ReportContext.RGeneratedDate = ReportDate

                    If mGlob.GObj_DataHandler.GStr_Resource = "Summary" Then
                        ReportContext.RReportName = "Discovery" & "-" & ReportTabControl.SelectedItem.Header.Trim
                    Else
                        ReportContext.RReportName = mGlob.GObj_DataHandler.GStr_Resource & "-" & ReportTabControl.SelectedItem.Header.Trim
                    End If

                    ValidateToolBarControls()
                    ValidateToolBarColor()

                    SetStatus()
                    bReportInProgress = False

                End If
            Catch ex As Exception
                Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Reportswindow", "NodeClicked")
            End Try
        End Sub

        Public Sub ValidateToolBarControls()
            Dim bEnableToolBarObjects As Boolean = False
            Dim objListView As System.Windows.Controls.ListView = Nothing

            ' FindName returns Nothing for a name it does not find, so the toolbar must contain
            ' all four named buttons for the assignments at the end to succeed.
            Dim ExportIcon As New System.Windows.Controls.Button
            Dim Emailicon As New System.Windows.Controls.Button
            Dim CustomizeIcon As New System.Windows.Controls.Button
            Dim btnEditFilter As New System.Windows.Controls.Button
            ' Validate Grid
            If TypeOf ReportTabControl.SelectedItem.content Is JobPanel Then
                ' Publishes the tree and tab control to mGlob, but only when a JobPanel tab is
                ' selected.
                mGlob.ReportTreeView = EnterpriseTree
                mGlob.ReportTab = ReportTabControl

                For Each obj As Object In ReportTabControl.SelectedItem.Content.Content.Children

                    If obj.GetType().ToString = "System.Windows.Controls.ListView" Then
                        objListView = CType(obj, System.Windows.Controls.ListView)
                        Exit For
                    End If
                Next
            Else

                For Each obj As Object In ReportTabControl.SelectedItem.Content.Children

                    If obj.GetType().ToString = "System.Windows.Controls.ListView" Then
                        objListView = CType(obj, System.Windows.Controls.ListView)
                        Exit For
                    End If
                Next
            End If

            ' The four buttons are enabled only when the tab's list has rows; a missing list
            ' counts as empty.
            If Not objListView Is Nothing Then
                If objListView.HasItems Then
                    bEnableToolBarObjects = True
                Else
                    bEnableToolBarObjects = False
                End If
            Else
                bEnableToolBarObjects = False
            End If
            '***********End of validate Grid******************

            If TypeOf ReportTabControl.SelectedItem.Content Is JobPanel Then

                For Each child As Object In ReportTabControl.SelectedItem.content.content.children
                    If child.GetType().ToString = "System.Windows.Controls.StackPanel" Then
                        For Each obj As Object In child.Children
                            If obj.GetType().ToString = "System.Windows.Controls.ToolBar" Then
                                ExportIcon = obj.FindName("btnExport")
                                Emailicon = obj.FindName("btnEmail")
                                CustomizeIcon = obj.FindName("btnCustomize")
                                btnEditFilter = obj.FindName("BtnFilter")
                                ' Exit For ends only the inner loop over the StackPanel's
                                ' children.
                                Exit For
                            End If
                        Next
                    End If
                Next

            Else

                For Each obj As Object In ReportTabControl.SelectedItem.content.children
                    If obj.GetType().ToString = "System.Windows.Controls.StackPanel" Then
                        For Each child As Object In obj.Children
                            If child.GetType().ToString = "System.Windows.Controls.ToolBar" Then
                                ' The designer tab's toolbar uses the ...Button names, while
                                ' JobPanel tabs use the btn... names above.
                                ExportIcon = child.FindName("ExportButton")
                                Emailicon = child.FindName("EmailButton")
                                CustomizeIcon = child.FindName("CustomizeButton")
                                btnEditFilter = child.FindName("FilterButton")
                                Exit For
                            End If
                        Next
                    End If
                Next

            End If
            ExportIcon.IsEnabled = bEnableToolBarObjects
            Emailicon.IsEnabled = bEnableToolBarObjects
            btnEditFilter.IsEnabled = bEnableToolBarObjects
            CustomizeIcon.IsEnabled = bEnableToolBarObjects
        End Sub

        Public Sub ValidateListView(ByVal objListview As ListView)
            ' The last Grid child of the tab's panel is taken as the empty-state view; the
            ' throwaway Grid stands in when there is none.
            Dim CustomizeIcon As New Grid

            If TypeOf ReportTabControl.SelectedItem.Content Is JobPanel Then

                For Each obj As Object In ReportTabControl.SelectedItem.content.content.Children
                    If obj.GetType().ToString = "System.Windows.Controls.Grid" Then
                        CustomizeIcon = obj
                    End If
                Next
            Else

                For Each obj As Object In ReportTabControl.SelectedItem.content.Children
                    If obj.GetType().ToString = "System.Windows.Controls.Grid" Then
                        CustomizeIcon = obj
                    End If
                Next
            End If
            If Not objListview Is Nothing Then
                ' A list with rows hides the grid and shows the list, and an empty list does the
                ' reverse; a Nothing list changes nothing.
                If objListview.Items.Count > 0 Then
                    CustomizeIcon.Visibility = System.Windows.Visibility.Collapsed
                    objListview.Visibility = System.Windows.Visibility.Visible
                Else
                    CustomizeIcon.Visibility = System.Windows.Visibility.Visible
                    objListview.Visibility = System.Windows.Visibility.Collapsed
                End If
            End If

        End Sub

#Region "Server Configuration Remote"

        ''' <summary>
        ''' Collects the computers of the selected domain through Active Directory.
        ''' </summary>
        ''' <returns>the server list</returns>
        ''' <remarks></remarks>
        Public Function LoadServers() As Dictionary(Of String, String)
            ' Posts the status text on the UI thread, then loads the domain's computers under
            ' ReportNode. After an exception the function returns Nothing, the default for an
            ' unassigned VB function result.
            Try
                Me.Dispatcher.Invoke(New Action(Sub()
                                                    objStatusUpdater.OnProcessStatusUpdate("Collecting host list for '" & SelectedDomain & "' Domain...")
                                                End Sub))
                DomainsData.GetComputerinDomainAD(ReportNode, SelectedDomain, "Computers", False)
                LoadServers = dicServers
            Catch ex As Exception
                Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "VMSettingReport", "LoadServers")
            End Try
        End Function

#End Region

        ''' <summary>
        ''' Gets the VM list for a given HOST and returns a list. This method is
        ''' called from other sections to check the availability of the Hyper-V server.
        ''' </summary>
        ''' <param name="strHost">The name of the HOST computer</param>
        ''' <returns>the list of VMs</returns>
        ''' <remarks></remarks>
        Function LoadVMs(ByVal strHost As String) As List(Of String)
            ' Returns an empty list when no binding options exist for SelectedDomain; otherwise
            ' the domain's user name and password are used to query the host. The status text is
            ' set first through the dispatcher.
            Me.Dispatcher.Invoke(New Action(Sub()
                                                objStatusUpdater.OnProcessStatusUpdate("Collecting VM list for '" & strHost & "' Host...")
                                            End Sub))
            Dim strDomainUserName As String
            Dim strDomainPassword As String
            strDomainUserName = String.Empty
            strDomainPassword = String.Empty
            LoadVMs = New List(Of String)

            'Get the Credential for the Domain.
            If ADConnectionManager.GetBindingOptions(SelectedDomain, False, Nothing) = True Then
                ADConnectionManager.GetUserNamePasswordForDomain(SelectedDomain, strDomainUserName, strDomainPassword)
                LoadVMs = Hyper_V_Suite_Common.mGlob.GetVMList(strHost, strDomainUserName, strDomainPassword)
            End If
        End Function

#End Region

#Region "Customize"

        ''' <summary>
        ''' Clicking the same header alternates Ascending, Descending, Ascending; clicking a
        ''' different header starts again at Ascending and removes the arrow template from the
        ''' previous column.
        ''' </summary>
        Private Sub lvwColumnHeader_columnheaderclick(sender As Object, e As System.Windows.RoutedEventArgs)

            Dim newSortOrder As System.ComponentModel.ListSortDirection
            'Check that the header that was clicked is gridviewcolumnheader. The OriginalSource will be the border if clicked on border
            'this can be ignored so only if clicked on columnheader will the code proceed
            Dim headerClicked As GridViewColumnHeader = TryCast(e.OriginalSource, GridViewColumnHeader)
            'verify that the column was not a padding
            If headerClicked Is Nothing OrElse headerClicked.Role = GridViewColumnHeaderRole.Padding Then Return
            'Reverse the sort order if the current column is the same column that was clicked last time.
            If (headerClicked IsNot GCol_ListViewColumnSortOrderx) Then
                newSortOrder = ListSortDirection.Ascending
            Else
                If (GDirection_ListViewColumnSortOrder = ListSortDirection.Ascending) Then
                    newSortOrder = ListSortDirection.Descending
                Else
                    newSortOrder = ListSortDirection.Ascending
                End If
            End If
            'Get what binding the list view column was bound to and sort
            Dim sortBy As String = TryCast(headerClicked.Column.Header, String)
            SortListView(sortBy, newSortOrder)
            'Define the datatemplates that will be applied to the columnheaders corresponding to the sort order
            If (newSortOrder = ListSortDirection.Ascending) Then
                headerClicked.Column.HeaderTemplate = TryCast(Me.Resources("HeaderTemplateArrowUp"), DataTemplate)
            Else
                headerClicked.Column.HeaderTemplate = TryCast(Me.Resources("HeaderTemplateArrowDown"), DataTemplate)
            End If
            'Remove datatemplate for the column that was previously sort by.
            If (GCol_ListViewColumnSortOrderx IsNot Nothing) Then
                If (GCol_ListViewColumnSortOrderx IsNot headerClicked) Then
                    GCol_ListViewColumnSortOrderx.Column.HeaderTemplate = Nothing
                End If
            End If
            'Update the reference to the current sortcolumn and current sort order
            GCol_ListViewColumnSortOrderx = headerClicked
            GDirection_ListViewColumnSortOrder = newSortOrder

        End Sub

        ''' <summary>
        ''' sorting the grid view column
        ''' </summary>
        ''' <param name="sortBy">text in column</param>
        ''' <param name="direction">direction of the column</param>
        ''' <remarks></remarks>
        Private Sub SortListView(ByVal sortBy As String, ByVal direction As ListSortDirection)

            ' Sorts through DisplayList's default collection view, which every control bound to
            ' the same source shares; the existing descriptions are cleared first so that only one
            ' column drives the order.
            Dim dataView As ICollectionView = CollectionViewSource.GetDefaultView(DisplayList.ItemsSource)
            dataView.SortDescriptions.Clear()
            Dim sortdesc As SortDescription
            sortdesc = New SortDescription(sortBy, direction)
            dataView.SortDescriptions.Add(sortdesc)
            dataView.Refresh()

        End Sub
#End Region

        ''' <summary>
        ''' CStr(True) passes the text "True" as a temporary, so the returned status is discarded;
        ''' rtDate receives the generated date, and an empty result keeps the previous ReportDate.
        ''' </summary>
        Public Sub RefreshData()
            Dim rtDate As String = String.Empty
            TabClicked(True, rtDate, CStr(True), True)
            If Not String.IsNullOrEmpty(rtDate) Then
                ReportDate = rtDate
            End If
        End Sub

        ''' <summary>
        ''' Re-enumerates the domains, rebuilds the tree and re-selects the current resource tab.
        ''' NeedDomains is True for the listed resource names, in which case sScanProfileName stays
        ''' Nothing.
        ''' </summary>
        Public Sub RefreshDomain()
            Dim NeedDomains As Boolean
            If mGlob.GObj_DataHandler.GStr_Resource = "Domains" Or mGlob.GObj_DataHandler.GStr_Resource = "NetworkConfigurations" Or mGlob.GObj_DataHandler.GStr_Resource = "Replication" _
                Or mGlob.GObj_DataHandler.GStr_Resource = "Memory" Or mGlob.GObj_DataHandler.GStr_Resource = "CurrentStatus" Or mGlob.GObj_DataHandler.GStr_Resource = "DVDDrive" _
                Or mGlob.GObj_DataHandler.GStr_Resource = "IntegrationServices" Or mGlob.GObj_DataHandler.GStr_Resource = "Summary" Or mGlob.GObj_DataHandler.GStr_Resource = "Processor" _
                Or mGlob.GObj_DataHandler.GStr_Resource = "Networking" Or mGlob.GObj_DataHandler.GStr_Resource = "Snapshots" Or mGlob.GObj_DataHandler.GStr_Resource = "HardDisk" Then
                NeedDomains = True
            Else
                NeedDomains = False
            End If
            Dim sScanProfileName As String = Nothing
            If Not NeedDomains Then
                sScanProfileName = ScanProfileName
            End If

            listDomains.Clear()

            If (ADConnectionManager.EnumerationMode) = 0 Then
                mGlob.GetDomainsForBrowserService(listDomains, "computers", False)
            ElseIf (ADConnectionManager.EnumerationMode) = 1 Then
                mGlob.GetDomainsAD(listDomains, "computers", False)
            End If
            BindTreeView(listDomains)
            ' Cleared after rebinding, because the old items are no longer in the tree and the new
            ' domains must load their hosts when first expanded.
            AlreadyExpandedList.Clear()
            GDt_TreeLastRefresh = Hyper_V_Suite_Common.mGlob.TreeLastRefreshed
            mGlob.SetTabSel(Me, mGlob.GObj_DataHandler.GStr_Resource, True)
        End Sub

#Region "Chart"

        ''' <summary>
        ''' Runs the current report query and lists the distinct, non-blank "Host Name" values in
        ''' row order, then selects the first one; for example, rows H1, H2, H1 give H1 and H2.
        ''' </summary>
        Private Sub LoadHost()
            Dim dt As DataTable
            Dim objConnection As Object = Nothing
            Dim strDBName As String
            strDBName = String.Empty
            dt = New DataTable

            Try
                HostComboBox.Items.Clear()
                ' IIf evaluates both arguments, so DbName and SingleSQLDbName are both called
                ' whichever back end is active.
                strDBName = IIf(ADConnectionManager.BackEndDatabase = DatabaseOption.MDB, mGlob.GObj_DataHandler.DbName(ResourceCategoryName), mGlob.GObj_DataHandler.SingleSQLDbName(ResourceCategoryName))

                Dim scmd = ReportViewerSQLQuery

                If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                    Dim strConnectionString As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & strDBName
                    Dim sda As OleDbDataAdapter = New OleDbDataAdapter(scmd, strConnectionString)
                    Dim cb As OleDbCommandBuilder = New OleDbCommandBuilder(sda)
                    dt = New DataTable()
                    sda.Fill(dt)
                ElseIf ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
                    Hyper_V_Suite_Common.mGlob.OpenSQLConnection(objConnection, strDBName)
                    Dim scommand As SqlCommand = New SqlCommand(scmd, objConnection)
                    Dim oda As New SqlDataAdapter(scommand)
                    dt = New DataTable
                    oda.Fill(dt)
                End If

                ' VB treats Nothing as equal to "", so a NULL host name, which Field(Of String)
                ' returns as Nothing, is excluded together with empty strings.
                Dim oRow = From row In dt Where Not (row.Field(Of String)("Host Name") = "") Select New With {.HostName = row.Field(Of String)("Host Name")}

                For Each row In oRow
                    If (Not String.IsNullOrWhiteSpace(row.HostName) And Not HostComboBox.Items.Contains(row.HostName)) Then
                        HostComboBox.Items.Add(row.HostName)
                    End If
                Next

                ' A non-zero count converts to True, so the first host is selected whenever any
                ' host was found.
                If HostComboBox.Items.Count Then
                    HostComboBox.SelectedItem = HostComboBox.Items(0)
                End If
            Catch ex As Exception
                Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "frmVMInfo", "LoadHost")
            Finally
                ' The SQL connection opened by OpenSQLConnection is disposed here whether or not
                ' the fill succeeded.
                If TypeOf objConnection Is IDisposable Then CType(objConnection, IDisposable).Dispose()
                objConnection = Nothing
                strDBName = Nothing
                dt = Nothing
            End Try

        End Sub

        ''' <summary>
        ''' Each label is also the name of the result column that FillChart plots, so it must match
        ''' the query's column names exactly. Categories not listed leave the field list unchanged.
        ''' </summary>
        Private Sub FillComboBoxes()
            Select Case ResourceCategoryName
                Case "HardDisk"
                    FieldsComboBox.Items.Clear()
                    With FieldsComboBox.Items
                        .Add("Current File Size (GB)")
                        .Add("Maximum Disk Size (GB)")
                    End With
                Case "Memory"
                    FieldsComboBox.Items.Clear()
                    With FieldsComboBox.Items
                        .Add("Minimum Memory (MB)")
                        .Add("Maximum Memory (MB)")
                        .Add("Assigned Memory (MB)")
                        .Add("Memory Demand (MB)")
                        .Add("Memory Buffer (%)")
                        .Add("Memory Weight")
                    End With
                Case "CurrentStatus"
                    FieldsComboBox.Items.Clear()
                    With FieldsComboBox.Items
                        .Add("CPU Usage (%)")
                        .Add("Memory Usage (MB)")
                    End With
                Case "Summary"
                    FieldsComboBox.Items.Clear()
                    With FieldsComboBox.Items
                        .Add("Created Date")
                    End With
            End Select
            If FieldsComboBox.Items.Count >= 1 Then
                FieldsComboBox.SelectedItem = FieldsComboBox.Items(0)
            End If
        End Sub

        ''' <summary>
        ''' Strips the unit text "GB", "MB" and "%" and returns the rest; blank input returns "0".
        ''' For example, "12.5 GB" gives "12.5 ", and a number such as 40 passes through as "40".
        ''' </summary>
        Private Function GetFieldValueForChart(ByVal sField As String) As String
            'To remove the unit from the field value
            Dim strReturnField As String = String.Empty
            Try
                If Not String.IsNullOrWhiteSpace(sField) Then
                    sField = sField.Replace("GB", "")
                    sField = sField.Replace("MB", "")
                    sField = sField.Replace("%", "")

                    strReturnField = sField
                Else
                    strReturnField = "0"
                End If
            Catch ex As Exception
                Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "frmVMInfo", "GetFieldValueForChart")
            End Try

            Return strReturnField

        End Function

        Private Sub FillChart(ByVal strComapreField As String, ByVal sHostName As String)
            Dim dt As DataTable
            Dim objConnection As Object = Nothing
            Dim strDBName As String
            strDBName = String.Empty
            dt = New DataTable
            Dim lsrchartPoints As New List(Of KeyValuePair(Of String, Double))

            Try
                strDBName = IIf(ADConnectionManager.BackEndDatabase = DatabaseOption.MDB, mGlob.GObj_DataHandler.DbName(ResourceCategoryName), mGlob.GObj_DataHandler.SingleSQLDbName(ResourceCategoryName))

                Dim scmd = ReportViewerSQLQuery

                If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                    Dim strConnectionString As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & strDBName
                    Dim sda As OleDbDataAdapter = New OleDbDataAdapter(scmd, strConnectionString)
                    Dim cb As OleDbCommandBuilder = New OleDbCommandBuilder(sda)
                    dt = New DataTable()
                    sda.Fill(dt)
                ElseIf ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
                    Hyper_V_Suite_Common.mGlob.OpenSQLConnection(objConnection, strDBName)
                    Dim scommand As SqlCommand = New SqlCommand(scmd, objConnection)
                    Dim oda As New SqlDataAdapter(scommand)
                    dt = New DataTable
                    oda.Fill(dt)
                End If

                ' Keeps the rows of the chosen host whose compare column is not NULL. The column
                ' must hold Double values: Field(Of Double?) throws InvalidCastException for other
                ' types, and the Catch below only logs it.
                Dim ofilterrow = From row In dt
                                 Where row.Field(Of String)("Host Name") = sHostName And row.Field(Of Double?)(strComapreField) IsNot Nothing
                                 Select VMName = row.Field(Of String)("VM Name"), CompareField = row.Field(Of Double)(strComapreField)

                For Each row In (ofilterrow)
                    If Not IsNothing(row.CompareField) Then
                        ' The returned string is converted implicitly back to Double, so a value
                        ' of 40 plots as 40.0 against its VM name.
                        lsrchartPoints.Add(New KeyValuePair(Of String, Double)(row.VMName, GetFieldValueForChart(row.CompareField)))
                    Else
                        lsrchartPoints.Add(New KeyValuePair(Of String, Double)(row.VMName, 0))
                    End If
                Next

                ' The style combo holds items whose Content is the style text; the matching chart
                ' is shown and the other four are hidden.
                If ChartStyleComboBox.SelectedItem.content = "Pie Chart" Then
                    'Default chart
                    ColumnChart.Visibility = System.Windows.Visibility.Hidden
                    AreaChart.Visibility = System.Windows.Visibility.Hidden
                    BarChart.Visibility = System.Windows.Visibility.Hidden
                    LineChart.Visibility = System.Windows.Visibility.Hidden
                    PieChart.Visibility = System.Windows.Visibility.Visible
                    PieChart.Title = strComapreField
                    PieChart.DataContext = lsrchartPoints
                ElseIf ChartStyleComboBox.SelectedItem.content = "Column Chart" Then
                    PieChart.Visibility = System.Windows.Visibility.Hidden
                    AreaChart.Visibility = System.Windows.Visibility.Hidden
                    BarChart.Visibility = System.Windows.Visibility.Hidden
                    LineChart.Visibility = System.Windows.Visibility.Hidden
                    ColumnChart.Visibility = System.Windows.Visibility.Visible
                    ColumnChart.Title = strComapreField
                    ColumnChart.DataContext = lsrchartPoints
                    ' Besides the chart's DataContext, these chart types also bind the first
                    ' series, so each must declare at least one series of the matching type.
                    Dim bindedColumnSeries As ColumnSeries = CType(ColumnChart.Series(0), ColumnSeries)
                    bindedColumnSeries.DataContext = lsrchartPoints
                ElseIf ChartStyleComboBox.SelectedItem.content = "Area Chart" Then
                    PieChart.Visibility = System.Windows.Visibility.Hidden
                    ColumnChart.Visibility = System.Windows.Visibility.Hidden
                    BarChart.Visibility = System.Windows.Visibility.Hidden
                    LineChart.Visibility = System.Windows.Visibility.Hidden
                    AreaChart.Visibility = System.Windows.Visibility.Visible
                    AreaChart.Title = strComapreField
                    AreaChart.DataContext = lsrchartPoints
                    Dim bindedColumnSeries As AreaSeries = CType(AreaChart.Series(0), AreaSeries)
                    bindedColumnSeries.DataContext = lsrchartPoints
                ElseIf ChartStyleComboBox.SelectedItem.content = "Bar Chart" Then
                    ColumnChart.Visibility = System.Windows.Visibility.Hidden
                    AreaChart.Visibility = System.Windows.Visibility.Hidden
                    PieChart.Visibility = System.Windows.Visibility.Hidden
                    LineChart.Visibility = System.Windows.Visibility.Hidden
                    BarChart.Visibility = System.Windows.Visibility.Visible
                    BarChart.Title = strComapreField
                    BarChart.DataContext = lsrchartPoints
                    Dim bindedColumnSeries As BarSeries = CType(BarChart.Series(0), BarSeries)
                    bindedColumnSeries.DataContext = lsrchartPoints
                ElseIf ChartStyleComboBox.SelectedItem.content = "Line Chart" Then
                    ColumnChart.Visibility = System.Windows.Visibility.Hidden
                    AreaChart.Visibility = System.Windows.Visibility.Hidden
                    PieChart.Visibility = System.Windows.Visibility.Hidden
                    BarChart.Visibility = System.Windows.Visibility.Hidden
                    LineChart.Visibility = System.Windows.Visibility.Visible
                    LineChart.Title = strComapreField
                    LineChart.DataContext = lsrchartPoints
                    Dim bindedColumnSeries As LineSeries = CType(LineChart.Series(0), LineSeries)
                    bindedColumnSeries.DataContext = lsrchartPoints
                End If
            Catch ex As Exception
                Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "frmVMInfo", "FillChart")
            Finally
                If TypeOf objConnection Is IDisposable Then CType(objConnection, IDisposable).Dispose()
                objConnection = Nothing
                strDBName = Nothing
                dt = Nothing
                ' The chart still holds the point list through its DataContext, so clearing the
                ' local reference does not clear the display.
                lsrchartPoints = Nothing
            End Try

        End Sub

        ''' <summary>
        ''' Maps the style text to the chart that FillChart shows for it; text matching no case
        ''' returns Nothing, the default of the unassigned function result.
        ''' </summary>
        Private Function ValidateChart() As Chart

            Select Case ChartStyleComboBox.SelectedItem.content
                Case "Pie Chart"
                    ValidateChart = PieChart
                Case "Column Chart"
                    ValidateChart = ColumnChart
                Case "Area Chart"
                    ValidateChart = AreaChart
                Case "Bar Chart"
                    ValidateChart = BarChart
                Case "Line Chart"
                    ValidateChart = LineChart
            End Select

            Return ValidateChart

        End Function

        Private Sub ChartTab_Loaded(sender As Object, e As RoutedEventArgs) Handles ChartTab.Loaded

        End Sub

        Private Sub ChartStyleComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ChartStyleComboBox.SelectionChanged
            ' Redraws for the new style using the selected field and the host text, so a field
            ' must already be selected.
            FillChart(FieldsComboBox.SelectedItem.ToString(), HostComboBox.Text)
        End Sub

#End Region

        Private Sub btnApply_Click(sender As Object, e As RoutedEventArgs)

            Dim sProfileName As String = ""
            Dim sColProfile As String = ""
            Dim ProfileDomains As New List(Of String)

            ' The button text doubles as the mode: "Apply Profile" picks and applies a profile,
            ' and "Clear Profile" removes it and rebuilds the plain domain tree.
            Select Case ApplyScanText.Text

                Case "Apply Profile"
                    Dim bResult As Boolean
                    Dim dlgResult As ScanProfileDialogResultEnum
                    bResult = mGlob.InvokeScanProfileMgr(ScanProfileDialogStyleEnum.spDialogStyleApplyCancel, dlgResult, Nothing, ScanProfileName, sProfileName)

                    ' Either an Apply result from the dialog or a True return from
                    ' InvokeScanProfileMgr is enough to apply the chosen profile.
                    If dlgResult = ScanProfileDialogResultEnum.spDialogResultApply Or bResult = True Then
                        ' Fills ProfileDomains with the profile's domains; ScanProfileName is set
                        ' before LoadScanProfile, because that method shows the name in the
                        ' profile node's header.
                        mGlob.ApplyScanProfile(ProfileDomains, sProfileName)
                        ScanProfileName = sProfileName
                        LoadScanProfile(ProfileDomains)
                        ApplyScanText.Text = "Clear Profile"
                    End If

                Case "Clear Profile"
                    ScanProfileName = Nothing
                    RefreshDomain()

                    ApplyScanText.Text = "Apply Profile"
            End Select
        End Sub

        '''<summary>
        ''' Lists the domains of the applied scan profile in the tree view.
        '''</summary>
        '''<remarks></remarks>
        Private Sub LoadScanProfile(ByVal vDomains As List(Of String))

            Dim NewNode As TreeViewItem = Nothing
            Dim NewNode2 As TreeViewItem = Nothing
            Dim NewNode3 As TreeViewItem = Nothing
            Dim ScanProfileNode As TreeViewItem = Nothing
            Dim NewNodePanel As StackPanel = Nothing
            NewNode3 = Nothing
            NewNode = EnterpriseTree.Items.Item(0)

            If vDomains.Count = 0 Then Exit Sub
            ' Attaches the expansion handler again, so domain nodes under the profile load their
            ' hosts through tvwDomain_Expanded.
            EnterpriseTree.AddHandler(TreeViewItem.ExpandedEvent, New RoutedEventHandler(AddressOf tvwDomain_Expanded))

            NewNode.Items.Clear()

            NewNodePanel = New StackPanel()

            NewNodePanel.Orientation = Orientation.Horizontal
            NewNodePanel.Height = 15
            NewNodePanel.Width = 150
            Dim tbProfile As New TextBlock
            Dim imgSource As New BitmapImage
            imgSource.UriSource = New Uri("/Images/domain.png", UriKind.Relative)
            Dim imgProfile As New Image
            imgProfile.Source = New BitmapImage(New Uri("/Images/domain.png", UriKind.Relative))
            imgProfile.Height = 15
            NewNodePanel.Children.Add(imgProfile)
            tbProfile.Text = "Scan Profiles (" & Me.ScanProfileName & ")"
            NewNodePanel.Children.Add(tbProfile)

            ScanProfileNode = New TreeViewItem
            ScanProfileNode.Header = NewNodePanel
            ScanProfileNode.Visibility = System.Windows.Visibility.Visible
            ' The "ScanProfiles" tag keeps NodeClicked and TabClicked from generating a report
            ' when this node is selected.
            ScanProfileNode.Tag = "ScanProfiles"
            ScanProfileNode.Margin = New Thickness(4)

            ' The node is expanded before it joins the tree, so its domains are visible at once.
            ScanProfileNode.IsExpanded = True
            NewNodePanel = Nothing
            NewNode.Items.Add(ScanProfileNode)

            For Each strDomainName As String In vDomains

                NewNodePanel = New StackPanel()

                NewNodePanel.Orientation = Orientation.Horizontal
                NewNodePanel.Height = 15
                NewNodePanel.Width = 150
                Dim tb As New TextBlock
                Dim imgSource2 As New BitmapImage
                imgSource2.UriSource = New Uri("/Images/domain.png", UriKind.Relative)
                Dim img As New Image
                img.Source = New BitmapImage(New Uri("/Images/domain.png", UriKind.Relative))
                img.Height = 15
                Dim pbStatus As New ProgressBar
                pbStatus.Visibility = System.Windows.Visibility.Hidden
                pbStatus.Orientation = Orientation.Vertical
                pbStatus.Width = 50

                NewNodePanel.Children.Add(img)
                tb.Text = strDomainName
                NewNodePanel.Children.Add(tb)

                NewNode = New TreeViewItem()
                NewNode2 = New TreeViewItem()
                NewNode3 = New TreeViewItem()

                NewNode.Header = NewNodePanel
                NewNode.Visibility = System.Windows.Visibility.Visible
                NewNode.Tag = "Domain"

                NewNode.Margin = New Thickness(4)

                ' The empty child gives each domain an expander; on expansion, tvwDomain_Expanded
                ' sees ScanProfileName set and loads the profile's computers for that domain.
                NewNode.Items.Add(NewNode2)
                ScanProfileNode.Items.Add(NewNode)
                NewNodePanel = Nothing

            Next

        End Sub

    End Class
End Namespace
