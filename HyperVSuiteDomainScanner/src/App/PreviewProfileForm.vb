' Previews a scan profile as a tree under a single "Enterprise" root, with one node per domain and
' the computers of each domain loaded only when that node is expanded. The caller sets
' ProfileObject, ProfileName and ErrorLogFileName before showing the form. Load reads the profile
' type and adds the root node. The first Activated event adds the domain nodes, each with a
' "torch" placeholder child. Expanding a domain node that still has the placeholder calls
' PrepareComputerList, which replaces the placeholder with computers. Each handler catches its own
' errors, passes them to WriteToLogFile unless ISEmpty flags the log name, and lets the form carry
' on.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Namespace App
Friend Class PreviewProfileForm
	Inherits System.Windows.Forms.Form
	Private m_sScanProfileName As String
    Private m_oScanProfile As HyperVSuiteDomainScanner.ScanProfile
	''' <summary>
	''' Activated fires every time the form regains focus, so this flag limits the profile lookup
	''' and tree fill to the first activation.
	''' </summary>
	Private m_bRefreshed As Boolean
    Private m_sErrorfileName As String
    Private m_sAppPath As String
    Private m_eScanProfileType As HyperVSuiteDomainScanner.ScanProfile.ScanProfileTypeEnum
    ''' <summary>
    ''' The form never assigns this directly; it is only passed to GetProfileSettings and on to
    ''' PrepareComputerList.
    ''' </summary>
    Private m_hwndFilterToShow As Integer

    ''' <summary>
    ''' Identifies this form in the error log entries written by each handler.
    ''' </summary>
    Const cMyErrorHandlingConstant As String = "frmPreviewProfile"
	
    Public Property ProfileName() As String
        Get
            ProfileName = m_sScanProfileName
        End Get
        Set(ByVal Value As String)
            m_sScanProfileName = Value
        End Set
    End Property

    Public Property ErrorLogFileName() As String
        Get
            ErrorLogFileName = m_sErrorfileName
        End Get
        Set(ByVal Value As String)
            m_sErrorfileName = Value
        End Set
    End Property
	
    ''' <summary>
    ''' Must be set before the form loads, because Load calls GetProfileType on this object straight
    ''' away.
    ''' </summary>
    Public WriteOnly Property ProfileObject() As HyperVSuiteDomainScanner.ScanProfile
        Set(ByVal Value As HyperVSuiteDomainScanner.ScanProfile)
            m_oScanProfile = Value
        End Set
    End Property
	
    Public Property AppPath() As String
        Get
            AppPath = m_sAppPath
        End Get
        Set(ByVal Value As String)
            m_sAppPath = Value
        End Set
    End Property
	Private Sub cmdClose_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdClose.Click
		Me.Close()
	End Sub
    Private Sub frmPreviewProfile_Activated(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Activated
        On Error GoTo ErrorHandler
        Dim oProfileComputers As Object = Nothing
        Dim oOU As Object = Nothing

        If Not m_bRefreshed Then
            ' Paints the form before the slow profile lookup, so the user does not see a blank
            ' window.
            Me.Refresh()
            m_bRefreshed = True
            System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
            ' The type was read in Load, so an unknown type means that lookup failed or the
            ' profile is unrecognised; no tree is built in that case.
            If m_eScanProfileType <> HyperVSuiteDomainScanner.ScanProfile.ScanProfileTypeEnum.spTypeUnknown Then
                If m_eScanProfileType = HyperVSuiteDomainScanner.ScanProfile.ScanProfileTypeEnum.spTypeGenericOSFilterWithDomains Or m_eScanProfileType = HyperVSuiteDomainScanner.ScanProfile.ScanProfileTypeEnum.spTypeGenericOSFilterWithoutDomains Then
                    ' Only the two generic OS filter types read their profile settings here; the
                    ' other types go straight to the domain list.
                    Call m_oScanProfile.GetProfileSettings(m_sScanProfileName, m_eScanProfileType, m_hwndFilterToShow, "Nothing")
                End If
                If m_oScanProfile.GetProfileDomainList(m_sScanProfileName, oProfileComputers, oOU) Then
                    ' Passing True adds each domain with a placeholder child, so its computers are
                    ' fetched only when the node is expanded.
                    Call FillTreeViewWithNodes(oProfileComputers, tvwEnterprise.Nodes.Item(0), True, "computers")
                End If
                tvwEnterprise.Sorted = True
                ' Expanding the root raises AfterExpand for the root too, but its first child is a
                ' domain node with the "computers" image rather than "torch", so nothing is
                ' fetched.
                Call tvwEnterprise.Nodes.Item(0).Expand()
            Else
                MsgBox("Invalid profile type.", MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "Scan Profile (Host Computers)")
            End If
        End If
' Reached both at the normal end and through Resume CleanUp after an error, so the wait cursor is
' reset on either path.
CleanUp:
        System.Windows.Forms.Cursor.Current = Cursors.Default
        If Not IsNothing(oProfileComputers) Then
            oProfileComputers = Nothing
        End If
        Exit Sub
ErrorHandler:
        If Not ISEmpty(m_sErrorfileName) Then
            Call WriteToLogFile(m_sErrorfileName, Err.Number, Err.Description, cMyErrorHandlingConstant, "Form_Activate", Nothing)
        End If
        Resume CleanUp
    End Sub
    Public Sub frmPreviewProfile_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        Dim oRoot As TreeNode

        On Error GoTo ErrorHandler
        m_bRefreshed = False
        Me.Text = "Preview" & " - " & m_sScanProfileName
        ' Sets m_eScanProfileType, which Activated and PrepareComputerList use to choose how data
        ' is read.
        Call m_oScanProfile.GetProfileType(m_sScanProfileName, m_eScanProfileType)
        tvwEnterprise.ImageList = Me.img16by16
        ' Activated uses Nodes.Item(0) as the root, so this must be the first top-level node
        ' added.
        oRoot = tvwEnterprise.Nodes.Add("", "Enterprise", "net", "net")
        oRoot.ForeColor = System.Drawing.SystemColors.Highlight
        Exit Sub
ErrorHandler:
        If Not ISEmpty(m_sErrorfileName) Then
            Call WriteToLogFile(m_sErrorfileName, Err.Number, Err.Description, cMyErrorHandlingConstant, "Form_Load", Nothing)
        End If
    End Sub
	''' <summary>
	''' p_objcoledit is indexed as a zero-based array up to UBound. With p_boolAddDummyChildNode
	''' True, it adds domain nodes, each with a placeholder child. With False, it swaps a domain's
	''' placeholder for computer nodes. A Nothing list in that mode turns the placeholder into an
	''' error entry instead.
	''' </summary>
	Private Sub FillTreeViewWithNodes(ByRef p_objcoledit As Object, ByVal nodRoot As System.Windows.Forms.TreeNode, ByVal p_boolAddDummyChildNode As Boolean, ByVal p_sImageKey As String)
		
		On Error GoTo ErrorHandler
		Dim nodX As System.Windows.Forms.TreeNode
		Dim nodDomain As System.Windows.Forms.TreeNode = Nothing
		nodX = Nothing
		Dim iStartIndex As Short
		Dim l_Counter As Integer
        Dim sKey, sKeyText, sNodeText As String
        Dim formHandle As System.IntPtr = Me.Handle
        ' Stops the form from redrawing while many nodes are added; CleanUp releases it on both
        ' the normal and the error path.
        LockWindowUpdate(formHandle.ToInt32())
		If p_boolAddDummyChildNode Then
			If Not IsNothing(p_objcoledit) Then
				For l_Counter = 0 To UBound(p_objcoledit)
					sKeyText = p_objcoledit(l_Counter)
					nodDomain = nodRoot.Nodes.Add(LCase(sKeyText), UCase(sKeyText), p_sImageKey, p_sImageKey)
					' The "torch" image key is the marker AfterExpand checks to decide whether
					' this domain still needs loading.
					nodDomain.Nodes.Add("", "Searching for computers...", "torch", "torch")
				Next l_Counter
			End If
		Else
			If Not IsNothing(p_objcoledit) Then
                ' Removes the placeholder first, so the domain's first child is no longer "torch"
                ' and later expansions do not fetch again.
                tvwEnterprise.Nodes.Remove(nodRoot.FirstNode)
				For l_Counter = 0 To UBound(p_objcoledit)
					sKey = p_objcoledit(l_Counter)
					' InStr returns a 1-based position, or 0 when there is no backslash.
					iStartIndex = InStr(1, sKey, "\", CompareMethod.Binary)
					If iStartIndex <> 0 Then
						' Keeps only the part after the first backslash, e.g. key "corp\pc01" gets
						' the node text "PC01".
						sNodeText = Mid(sKey, iStartIndex + 1)
					Else
						sNodeText = sKey
					End If
					nodX = nodRoot.Nodes.Add(LCase(sKey), UCase(sNodeText), p_sImageKey, p_sImageKey)
					nodX.SelectedImageKey = "greencomputersel"
				Next l_Counter
			Else
                ' Reusing the placeholder for the error also changes its image from "torch", so an
                ' empty domain is not queried again on the next expansion.
                nodRoot.FirstNode.Text = "No Workstations/Servers found."
                nodRoot.FirstNode.ImageKey = "computererror"
                nodRoot.FirstNode.SelectedImageKey = "computererror"
                nodRoot.ImageKey = "domainerror"
                nodRoot.SelectedImageKey = "domainerror"
			End If
		End If
CleanUp:
		LockWindowUpdate(0)
		Exit Sub
ErrorHandler:
		If Not ISEmpty(m_sErrorfileName) Then
			Call WriteToLogFile(m_sErrorfileName, Err.Number, Err.Description, cMyErrorHandlingConstant, "FillTreeViewWithNodes", Nothing)
		End If
		Resume CleanUp
	End Sub
	
	''' <summary>
	''' Loads computers only while the expanded node's first child is still the placeholder; after
	''' one fill, the first child is a computer or an error entry.
	''' </summary>
	Private Sub tvwEnterprise_AfterExpand(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.TreeViewEventArgs) Handles tvwEnterprise.AfterExpand
        Dim oNode As TreeNode = eventArgs.Node
        If oNode.GetNodeCount(False) > 0 Then
            If oNode.FirstNode.ImageKey = "torch" Then
                System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
                ' Lets the wait cursor and the expanded placeholder paint before the lookup blocks
                ' the UI thread.
                System.Windows.Forms.Application.DoEvents()
                Call PrepareComputerList(m_sScanProfileName, m_hwndFilterToShow, m_eScanProfileType, oNode)
                System.Windows.Forms.Cursor.Current = Cursors.Default
            End If
        End If
    End Sub

    ''' <summary>
    ''' The node text, which FillTreeViewWithNodes made upper case, is used as the domain or OU name
    ''' for the lookup. Imported IP address lists are read through ReadSelectedIPAddressList; every
    ''' other type uses GetProfileComputerList.
    ''' </summary>
    Private Sub PrepareComputerList(ByVal p_ProfileName As String, ByVal p_hwndfilter As Integer, ByVal p_eScanProfileType As HyperVSuiteDomainScanner.ScanProfile.ScanProfileTypeEnum, ByRef p_nodCurrent As System.Windows.Forms.TreeNode)
        On Error GoTo ErrorHandler
        Dim sOUName As String

        Dim oComputerList As Object = Nothing
        Dim oSubList As Object = Nothing
        ' A profile name that is blank after trimming skips the lookup, and the placeholder stays
        ' in place.
        If Not ISEmpty(Trim(p_ProfileName)) Then
            If Not p_nodCurrent Is Nothing Then
                sOUName = p_nodCurrent.Text
                If p_eScanProfileType <> HyperVSuiteDomainScanner.ScanProfile.ScanProfileTypeEnum.spTypeImportedIPAddressList Then
                    Call m_oScanProfile.GetProfileComputerList(p_ProfileName, sOUName, oComputerList, oSubList)
                Else
                    Call m_oScanProfile.ReadSelectedIPAddressList(p_ProfileName, sOUName, oComputerList, oSubList, ScanConstants.IpAddressAttributes.SP_ADDL_INFO_IPADDRESS)
                End If
                Call FillTreeViewWithNodes(oComputerList, p_nodCurrent, False, "greencomputer")
            End If
        End If
CleanUp:
        If Not IsNothing(oComputerList) Then
            oComputerList = Nothing
        End If
        Exit Sub
ErrorHandler:
        If Not ISEmpty(m_sErrorfileName) Then
            Call WriteToLogFile(m_sErrorfileName, Err.Number, Err.Description, cMyErrorHandlingConstant, "PrepareComputerList", Nothing)
        End If
        Resume CleanUp
    End Sub
End Class
End Namespace
