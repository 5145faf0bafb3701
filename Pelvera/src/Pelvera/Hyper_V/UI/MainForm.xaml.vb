' Main WPF window of a Hyper-V reporting suite: a ribbon and a file-menu panel (GridFile with
' ListMenu) open report tabs, configuration, scheduling, help and licence dialogs. Each ribbon
' button looks in MainTabControl for a tab with a matching Name and selects it; only when none
' exists does OpenForm build a new tab, whose CloseButton calls back through IActions.CloseTab.
' Licence state lives in shared module globals (gVssEvalType, gblnEvalExpired, gstrLicenseType,
' blnIsPathChanged), read on first activation and again after the About dialog. ActivateForm does
' its work once, on the first Activated event, and the constructor closes the window when another
' copy runs in the same session.
Imports System.IO
Imports System.Drawing
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Drawing.Drawing2D
Imports System.Resources
Imports System.Threading
Imports Pelvera.Hyper_V.UI
Imports App.Scheduling.UI

Imports Hyper_V_Suite_Common.mGlob
Imports Hyper_V_Suite_Common.mVariables
Imports Hyper_V_Suite_Common.clsDbConnector
Imports Hyper_V_Suite_Common.clsTaskMonitor
Imports Hyper_V_Suite_Common.GUI_ScanProfiles

Namespace Pelvera.Hyper_V.UI
Public Class MainForm
    Implements IActions

    ''' <summary>
    ''' Set by ActivateForm on its first run so that later Activated events, which fire each time
    ''' the window regains focus, return at once instead of showing the licence dialog again.
    ''' </summary>
    Dim IsInit As Boolean = False
#Region "Initialize GUI"

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        ' Counts same-named processes in this user session, including this one. Any count other
        ' than 1 means another copy runs here; copies in other sessions are ignored.
        Dim SessionCopies As Integer
        ' Using disposes only curProc; the processes returned by GetProcessesByName are disposed
        ' one by one in the loop below.
        Using curProc As Process = Process.GetCurrentProcess
            Dim procs() As Process = Process.GetProcessesByName(curProc.ProcessName)
            SessionCopies = procs.Where(Function(proc) proc.SessionId = curProc.SessionId).Count
            For Each p As Process In procs
                p.Dispose()
            Next
        End Using
        ' A second copy in the same session closes itself here rather than running alongside the
        ' first.
        If SessionCopies <> 1 Then
            Me.Close()
        End If
    End Sub

    Private Sub Window_SizeChanged(sender As Object, e As System.Windows.SizeChangedEventArgs)
    End Sub
    Private Sub MainForm_Loaded(sender As Object, e As System.Windows.RoutedEventArgs)

        ' Turns on visual styles for Windows Forms controls that this WPF window opens.
        System.Windows.Forms.Application.EnableVisualStyles()

    End Sub
    Private Sub MainForm_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs)
    End Sub

    ''' <summary>
    ''' Activated fires on every activation; the IsInit guard in ActivateForm makes only the first
    ''' one do any work.
    ''' </summary>
    Private Sub MainForm_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        ActivateForm()
    End Sub

    ''' <summary>
    ''' Keeps the ribbon expanded whenever its size changes by resetting IsMinimized, and marks the
    ''' event handled so it does not bubble further.
    ''' </summary>
    Private Sub PART_RIBBON_SizeChanged(ByVal sender As Object, ByVal e As System.Windows.SizeChangedEventArgs)
        Dim ribbon As Microsoft.Windows.Controls.Ribbon.Ribbon = TryCast(sender, Microsoft.Windows.Controls.Ribbon.Ribbon)
        If ribbon IsNot Nothing Then
            ribbon.IsMinimized = False
        End If
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Hides the first row of the ribbon template's root Grid by setting its height to zero. This
    ''' relies on the ribbon's first visual child being a Grid; any other template makes the CType
    ''' throw.
    ''' </summary>
    Private Sub PART_RIBBON_LOADED(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim ribbon As Microsoft.Windows.Controls.Ribbon.Ribbon = CType(sender, Microsoft.Windows.Controls.Ribbon.Ribbon)
        Dim grid As Grid = CType(VisualTreeHelper.GetChild(ribbon, 0L), Grid)
        grid.RowDefinitions(0L).Height = New System.Windows.GridLength(0.0)
    End Sub

    ''' <summary>
    ''' Swallowing the double-click stops the ribbon from reacting to it, which together with the
    ''' SizeChanged handler keeps the ribbon expanded.
    ''' </summary>
    Private Sub PART_RIBBON_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Dispatches on the Name of the selected menu entry, resolved late-bound, so every item in
    ''' ListMenu must expose a Name. The handler also runs when ToggleButton_Click sets
    ''' SelectedIndex to 0.
    ''' </summary>
    Private Sub listMenu_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        Dim listBox As ListBox = CType(sender, ListBox)
        Dim selectedValue As String = listBox.SelectedItem.Name.ToString()

        ' Help and activation entries swap the two panels, so exactly one of them is visible.
        If selectedValue = "HelpItem" Then
            HelpPanel.Visibility = System.Windows.Visibility.Visible
            ProductActivationPanel.Visibility = System.Windows.Visibility.Collapsed

        ElseIf selectedValue = "ProActivation" Then
            HelpPanel.Visibility = System.Windows.Visibility.Collapsed
            ProductActivationPanel.Visibility = System.Windows.Visibility.Visible
        ElseIf selectedValue = "ProAboutItem" Then
            HelpPanel.Visibility = System.Windows.Visibility.Collapsed
            ' frmSplash is created only to supply the first image of its LogoImageList to the
            ' About dialog, and is disposed after ShowAboutDialog returns.
            Dim frm As New frmSplash
            ShowAboutDialog(Nothing, frm.LogoImageList.Images(0), False)
            frm.Dispose()

            ' blnIsPathChanged is a shared flag; when set, InitializeForAppChanges runs and the
            ' flag is cleared, so the re-initialization happens once per change.
            If blnIsPathChanged Then
                InitializeForAppChanges()
                blnIsPathChanged = False
            End If
            ' The title is refreshed here because licence state may have changed while the About
            ' dialog was open.
            If (gVssEvalType = VSSEvalType.VssEvalTypeEval) Or (gVssEvalType = VSSEvalType.VssEvalTypeEval) Then
                Me.Title = "Hyper-V Management Suite  (Evaluation Version)"
            Else
                Me.Title = "Hyper-V Management Suite "
            End If

            ' An expired evaluation, or a licence type that is Nothing, closes the main window
            ' after the About dialog.
            If (gVssEvalType = VSSEvalType.VSSEvalTypeExpired) Or (gblnEvalExpired = True) Or (IsNothing(gstrLicenseType) = True) Then
                Me.Close()

            End If

        ElseIf selectedValue = "ExitItem" Then

            ' Exit shuts down the whole application, not just this window.
            System.Windows.Application.Current.Shutdown()
        End If

    End Sub

    ''' <summary>
    ''' Shows the file menu over the main panel and selects the first entry. If index 0 is already
    ''' selected no SelectionChanged fires, so the panels keep the state they had last time.
    ''' </summary>
    Private Sub ToggleButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        GridFile.Visibility = System.Windows.Visibility.Visible
        MainPanel.Visibility = System.Windows.Visibility.Collapsed
        ListMenu.SelectedIndex = 0
    End Sub
    ''' <summary>
    ''' Reverses ToggleButton_Click without touching the menu selection.
    ''' </summary>
    Private Sub BackButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        GridFile.Visibility = System.Windows.Visibility.Collapsed
        MainPanel.Visibility = System.Windows.Visibility.Visible
    End Sub

#End Region
    ' For showing help as .chm
    Private Sub btnHelp_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim FilePath As String

        Try

            ' The file's existence is checked first so that a missing help file gives a warning
            ' naming the folder instead of an exception; Process.Start hands the .chm to its
            ' associated viewer.
            FilePath = ProgramFilePath("Hyper-V Management Suite.chm", True)
            If System.IO.File.Exists(FilePath) Then

                Process.Start(FilePath)
            Else
                MessageBox.Show("Unable to show help contents as help document('Hyper-V Management Suite.chm') is not found in '" & ProgramFilePath("", True) & "'.", "Hyper-V Management Suite", MessageBoxButton.OK, MessageBoxImage.Warning)
            End If
        Catch ex As Exception
            ' Chr(13) & Chr(10) puts the exception text on its own line below the fixed message.
            MessageBox.Show("The following error occurred while launching help file: " & Chr(13) & Chr(10) & ex.Message, "Hyper-V Management Suite", MessageBoxButton.OK, MessageBoxImage.Error)

        End Try

    End Sub

    Private Sub tbContactUs_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Process.Start with a web address hands it to the shell, which opens it in the default
        ' browser.
        Process.Start("http://www.software-vendor.example/contact-us.htm")
    End Sub

    Private Sub btnChangeProductKey_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Process.Start("http://www.software-vendor.example/products/hyperv-management-suite/hyper-v-reporting-tool.htm")
    End Sub

    Private Sub btChangeAppData_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

    End Sub

    Private Sub tbActivation_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

    End Sub

    Private Sub btActivation_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

    End Sub
    Private Sub btnNewRelease_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Process.Start("http://www.software-vendor.example/products/hyperv-management-suite/hyper-v-reporting-tool-whats-new.htm")
    End Sub
    ''' <summary>
    ''' Find-or-open pattern shared by the ribbon buttons below: a tab's Name equals the FormName
    ''' passed to OpenForm, so the literal here must match the one passed there. For example, the
    ''' first click adds a "ConfigSettings" tab and a second click only selects it.
    ''' </summary>
    Private Sub ribConfiguration_Open(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        Dim blnNotOpened As Boolean = True

        For Each ti As TabItem In MainTabControl.Items
            If ti.Name = "ConfigSettings" Then
                blnNotOpened = False
                MainTabControl.SelectedItem = ti
                Exit For
            End If
        Next

        If blnNotOpened = True Then
            OpenForm("ConfigSettings")
        End If

    End Sub
    ''' <summary>
    ''' Opens the scan profile manager. Any exception is logged through WriteToLog using the VB Err
    ''' object, which holds the number and description of the caught exception, and the user sees
    ''' nothing.
    ''' </summary>
    Private Sub ribConfiguration_Discovery(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        Dim objST As ScanProfileDialogStyleEnum = ScanProfileDialogStyleEnum.spDialogStyleClose
        Dim objDR As New ScanProfileDialogResultEnum
        Try
            InvokeScanProfileMgr(objST, objDR, Nothing, "IsMissing", "IsMissing")
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "mdifrm", "ScanProfilesToolStripMenuItem")
        End Try
    End Sub
    ''' <summary>
    ''' The tab is named "Summary", but GetTabHeader gives it the header "Discovery".
    ''' </summary>
    Private Sub btnSummary_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        Dim blnNotOpened As Boolean = True

        For Each ti As TabItem In MainTabControl.Items
            If ti.Name = "Summary" Then
                blnNotOpened = False
                MainTabControl.SelectedItem = ti
                Exit For
            End If
        Next

        If blnNotOpened = True Then
            OpenForm("Summary")
        End If

    End Sub
    Private Sub btnMemory_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        Dim blnNotOpened As Boolean = True

        For Each ti As TabItem In MainTabControl.Items
            If ti.Name = "Memory" Then
                blnNotOpened = False
                MainTabControl.SelectedItem = ti
                Exit For
            End If
        Next

        If blnNotOpened = True Then
            OpenForm("Memory")
        End If
    End Sub
    Private Sub btnNetworking_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        Dim blnNotOpened As Boolean = True

        For Each ti As TabItem In MainTabControl.Items
            If ti.Name = "Networking" Then
                blnNotOpened = False
                MainTabControl.SelectedItem = ti
                Exit For
            End If
        Next

        If blnNotOpened = True Then
            OpenForm("Networking")
        End If
    End Sub
    Private Sub btnProcessor_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        Dim blnNotOpened As Boolean = True

        For Each ti As TabItem In MainTabControl.Items
            If ti.Name = "Processor" Then
                blnNotOpened = False
                MainTabControl.SelectedItem = ti
                Exit For
            End If
        Next

        If blnNotOpened = True Then
            OpenForm("Processor")
        End If
    End Sub
    Private Sub btnReplication_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        Dim blnNotOpened As Boolean = True

        For Each ti As TabItem In MainTabControl.Items
            If ti.Name = "Replication" Then
                blnNotOpened = False
                MainTabControl.SelectedItem = ti
                Exit For
            End If
        Next

        If blnNotOpened = True Then
            OpenForm("Replication")
        End If
    End Sub
    Private Sub btnCurrentStatus_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        Dim blnNotOpened As Boolean = True

        For Each ti As TabItem In MainTabControl.Items
            If ti.Name = "CurrentStatus" Then
                blnNotOpened = False
                MainTabControl.SelectedItem = ti
                Exit For
            End If
        Next

        If blnNotOpened = True Then
            OpenForm("CurrentStatus")
        End If
    End Sub
    Private Sub btnSnapshots_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        Dim blnNotOpened As Boolean = True

        For Each ti As TabItem In MainTabControl.Items
            If ti.Name = "Snapshots" Then
                blnNotOpened = False
                MainTabControl.SelectedItem = ti
                Exit For
            End If
        Next

        If blnNotOpened = True Then
            OpenForm("Snapshots")
        End If
    End Sub
    ''' <summary>
    ''' The tab name "HardDisk" differs from the button name; GetTabHeader shows it as "Virtual Hard
    ''' Disks".
    ''' </summary>
    Private Sub btnVirtualHardDisk_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        Dim blnNotOpened As Boolean = True

        For Each ti As TabItem In MainTabControl.Items
            If ti.Name = "HardDisk" Then
                blnNotOpened = False
                MainTabControl.SelectedItem = ti
                Exit For
            End If
        Next

        If blnNotOpened = True Then
            OpenForm("HardDisk")
        End If
    End Sub
    Private Sub btnIntegerationServices_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        Dim blnNotOpened As Boolean = True

        For Each ti As TabItem In MainTabControl.Items
            If ti.Name = "IntegrationServices" Then
                blnNotOpened = False
                MainTabControl.SelectedItem = ti
                Exit For
            End If
        Next

        If blnNotOpened = True Then
            OpenForm("IntegrationServices")
        End If
    End Sub
    Private Sub btnDVDDrives_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        Dim blnNotOpened As Boolean = True

        For Each ti As TabItem In MainTabControl.Items
            If ti.Name = "DVDDrive" Then
                blnNotOpened = False
                MainTabControl.SelectedItem = ti
                Exit For
            End If
        Next

        If blnNotOpened = True Then
            OpenForm("DVDDrive")
        End If
    End Sub
    Private Sub btnVMSettings_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        Dim blnNotOpened As Boolean = True

        For Each ti As TabItem In MainTabControl.Items
            If ti.Name = "VMSettings" Then
                blnNotOpened = False
                MainTabControl.SelectedItem = ti
                Exit For
            End If
        Next

        If blnNotOpened = True Then
            OpenForm("VMSettings")
        End If
    End Sub
    ''' <summary>
    ''' The scheduler opens as a modal window; ShowDialog blocks until the user closes it, and no
    ''' tab is added.
    ''' </summary>
    Private Sub btnScheduleReport_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        Dim schedulerWindow As Scheduler = New Scheduler()
        schedulerWindow.ShowDialog()
        schedulerWindow.Close()

    End Sub
    ''' <summary>
    ''' Wired through Handles on BtnScheduledTasks rather than by name alone; it follows the same
    ''' find-or-open pattern for the "Schedule" tab.
    ''' </summary>
    Private Sub btnScheduledTasks_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles BtnScheduledTasks.Click

        Dim blnNotOpened As Boolean = True

        For Each ti As TabItem In MainTabControl.Items
            If ti.Name = "Schedule" Then
                blnNotOpened = False
                MainTabControl.SelectedItem = ti
                Exit For
            End If
        Next

        If blnNotOpened = True Then
            OpenForm("Schedule")
        End If
    End Sub

    ''' <summary>
    ''' SelectionChanged is a routed event, so selection changes in lists inside a tab's content
    ''' also reach this handler. Each one hides the file menu and shows the main panel.
    ''' </summary>
    Private Sub MainTabControl_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        MainPanel.Visibility = System.Windows.Visibility.Visible
        GridFile.Visibility = System.Windows.Visibility.Collapsed
    End Sub

#Region "Open Forms"

    ''' <summary>
    ''' Builds a closable tab. The header is a horizontal StackPanel holding a styled TextBlock and
    ''' a CloseButton tied to this window, and the content is chosen by FormName. If anything
    ''' throws, the message is shown in a message box and no tab is added.
    ''' </summary>
    Private Sub OpenForm(ByVal FormName As String)

        Dim newTab As New System.Windows.Controls.TabItem()
        Dim mygrid As New StackPanel()
        Dim mytxt As New System.Windows.Controls.TextBlock()
        Dim myClose As New CloseButton(Me)
        Dim TabHeader As String = ""
        Dim Style As New Style()
        Dim strTag As Object
        Try
            TabHeader = GetTabHeader(FormName)
            Style = Me.Resources("TextBlockTitle")
            mytxt.Style = Style
            ' Two trailing spaces leave a gap between the title text and the close button.
            mytxt.Text = TabHeader & Space(2)
            mygrid.Orientation = Orientation.Horizontal
            mygrid.Children.Add(mytxt)
            mygrid.Children.Add(myClose)

            With newTab
                .Name = FormName
                .Visibility = System.Windows.Visibility.Visible
                .IsSelected = True
                .Header = mygrid
                ' Only four names get their own window type. Every other name, such as "Memory" or
                ' "Snapshots", becomes a Reportswindow built from that same name, and strTag holds
                ' the tab's content.
                Select Case FormName
                    Case "ConfigSettings"
                        strTag = New ToolsSettings(Me)
                    Case "VMSettings"
                        strTag = New VMSettingsReport(FormName)
                    Case "Schedule"
                        strTag = New Schedule(Me)
                    Case "ScheduleReport"
                        strTag = New Scheduler()
                    Case Else
                        strTag = New Reportswindow(FormName)
                End Select

                .Content = strTag
            End With

            ' Inserting at index 0 places new tabs leftmost, and IsSelected set above makes the
            ' new tab the current one.
            MainTabControl.Items.Insert(0, newTab)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Called through IActions, so the CloseButton in each tab header can remove its own tab
    ''' without knowing this window's type.
    ''' </summary>
    Public Sub CloseTab(ByVal tabItem As TabItem) Implements IActions.CloseTab
        MainTabControl.Items.Remove(tabItem)
    End Sub

    ' The report a tab shows is kept by its Reportswindow; the main window holds none of its own.
    Public Property ReportName As String Implements IActions.ReportName
    Public Property ReportStatus As String Implements IActions.ReportStatus
    Public Property ReportDate As String Implements IActions.ReportDate
    Public Property ReportViewerSQLQuery As String Implements IActions.ReportViewerSQLQuery
    Public Property ReportDBName As String Implements IActions.ReportDBName

    ''' <summary>
    ''' Maps a tab name to its display header. For example, "HardDisk" gives "Virtual Hard Disks",
    ''' while names such as "Memory" are shown unchanged. A name not listed returns an empty string,
    ''' so the header shows only the two padding spaces.
    ''' </summary>
    Private Function GetTabHeader(ByVal FormName As String) As String
        Dim value As String = ""
        Select Case FormName
            Case "Summary"
                value = "Discovery"
            Case "Memory"
                value = FormName
            Case "Networking"
                value = FormName
            Case "Processor"
                value = FormName
            Case "Replication"
                value = FormName
            Case "CurrentStatus"
                value = "Current Status"
            Case "Snapshots"
                value = FormName
            Case "HardDisk"
                value = "Virtual Hard Disks"
            Case "IntegrationServices"
                value = "Integration Services"
            Case "DVDDrive"
                value = "DVD Drives"
            Case "VMSettings"
                value = "VM Settings"
            Case "ConfigSettings"
                value = "Configuration Settings"
            Case "Schedule"
                value = "Scheduled Tasks"
            Case "ScheduleReport"
                value = "Schedule Report"
        End Select
        Return value
    End Function

#End Region '#Region "Open Forms"
#Region " Initial activities of the forms"
    ''' <summary>
    ''' IsInit is set before the licence dialog is shown, because closing that modal dialog
    ''' reactivates this window and would otherwise call ActivateForm again.
    ''' </summary>
    Sub ActivateForm() Implements IActions.ActivateForm
        If IsInit Then Exit Sub
        Me.Show()
        IsInit = True
        Dim blnOpenSettingsForm As Boolean
        If gVssEvalType = VSSEvalType.VssEvalTypeEval Or gVssEvalType = VSSEvalType.VssEvalTypeEval Or _
           gVssEvalType = VSSEvalType.VSSEvalTypeExpired Or gblnEvalExpired Then
            'Display product activation and obtaining license key details dialog
            Dim objDialogStyle As mVariables.DialogButtonStyleEnum
            If gVssEvalType = VSSEvalType.VSSEvalTypeExpired Or gblnEvalExpired Then
                objDialogStyle = mVariables.DialogButtonStyleEnum.BUTTON_ABOUT_ONLY
            Else
                objDialogStyle = mVariables.DialogButtonStyleEnum.BUTTON_ABOUT_CANCEL
            End If
            'Using code managed dialog
            Dim objImage As New System.Windows.Controls.Image
            ' frmSplash supplies the logo image for the About dialog, shown here with True where
            ' the menu path passes False.
            Dim objhead As New frmSplash

            ShowAboutDialog(Nothing, objhead.LogoImageList.Images(0), True)

            If blnIsPathChanged Then
                InitializeForAppChanges()
                blnIsPathChanged = False
            End If

        End If

        If (gVssEvalType = VSSEvalType.VssEvalTypeEval) Or (gVssEvalType = VSSEvalType.VssEvalTypeEval) Then
            Me.Title = "Hyper-V Management Suite v1.0 (Evaluation Version)"
        Else
            Me.Title = "Hyper-V Management Suite v1.0"
        End If
        'Close the form if license is not present
        If (gVssEvalType = VSSEvalType.VSSEvalTypeExpired) Or (gblnEvalExpired = True) Or (IsNothing(Trim(gstrLicenseType)) = True) Then
            ' With blnOpenSettingsForm False, the window is closed at the end of this method
            ' instead of opening configuration.
            blnOpenSettingsForm = False

        Else
            If gVssEvalType = VSSEvalType.VssEvalTypeEval Then
                blnOpenSettingsForm = True
            Else
                blnOpenSettingsForm = True
            End If

        End If
        'Open the out form if the license is acquired or eval version
        If blnOpenSettingsForm = True Then
            ' IsFirstTimeLoad is a shared flag; the configuration tab opens automatically only
            ' while it is set, and otherwise the window starts with no tabs.
            If IsFirstTimeLoad Then
                OpenForm("ConfigSettings")
            End If
        Else
            Me.Close()

        End If
    End Sub
#End Region
End Class
End Namespace
