' Connects to WMI and looks up domain controllers, and also fills a user-name combo box and helps
' with tree-view checkbox handling. Each method works alone, with no shared state, and hands back
' results through return values and ByRef arguments. The WMI routine reports failures through its
' varErrorInfo array. The profile and domain-controller routines pass caught exceptions to
' WriteToLog.
Imports System.Collections.Generic
Imports System.Security.Cryptography
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.DirectoryServices
Imports System.Management
Imports System.ComponentModel
Imports System.XML
Imports System.Linq

Partial Public Module mGlob

    Public Function WMIOpenObjectEx(ByVal strHostName As String, ByVal strWMINameSpace As String, ByVal strUserName As String, ByVal strPassword As String, ByRef objBindedObjectReference As Object, ByRef varErrorInfo As Object) As Boolean
        ' With Resume Next, failures in CreateObject or ConnectServer do not throw, so each step
        ' is checked through Err.Number afterwards.
        On Error Resume Next

        Dim lngErrorNumber As Integer
        Dim objWMILocator As Object
        Dim strErrorDescription As String
        Dim blnReturnValue As Boolean = True
        WMIOpenObjectEx = True

        objWMILocator = CreateObject("WbemScripting.SWbemLocator")
        If objWMILocator IsNot Nothing Then
            ' Clearing here keeps an earlier error from being mistaken for a connection failure.
            Err.Clear()
            ' Credentials are sent only when both are non-empty; otherwise the connection uses the
            ' caller's own account.
            If Not String.IsNullOrEmpty(strUserName) And Not String.IsNullOrEmpty(strPassword) Then ' check to see if username and password were provided
                objBindedObjectReference = objWMILocator.ConnectServer(strHostName, strWMINameSpace, strUserName, strPassword)
            Else
                objBindedObjectReference = objWMILocator.ConnectServer(strHostName, strWMINameSpace)
            End If
            ' this situation arises when we work on local machine to get the performance counter values when UAC is enabled
            If Err.Number = -2147217308 Then ' this error occurs when user account control is enabled
                Err.Clear()
                ' The retry leaves the host argument missing, so the locator connects to the local
                ' machine with empty credentials; if the retry also fails, its error is the one
                ' reported.
                objBindedObjectReference = objWMILocator.ConnectServer(System.Reflection.Missing.Value, strWMINameSpace, "", "")
            End If
            ' On failure varErrorInfo becomes a two-element array holding the error number and
            ' then its description.
            If Err.Number Then
                lngErrorNumber = Err.Number
                strErrorDescription = Err.Description
                ReDim varErrorInfo(1)
                varErrorInfo(0) = lngErrorNumber
                varErrorInfo(1) = strErrorDescription
                blnReturnValue = False
            End If
            ' Level 3 is WMI's Impersonate level, set only when a services object was returned.
            If Not objBindedObjectReference Is Nothing Then objBindedObjectReference.Security_.ImpersonationLevel = 3
        Else
            ' Here Err holds the CreateObject failure, because Resume Next suppressed it.
            ReDim varErrorInfo(1)
            varErrorInfo(0) = Err.Number
            varErrorInfo(1) = Err.Description
            blnReturnValue = False
        End If

        WMIOpenObjectEx = blnReturnValue
    End Function
    ''' <summary>
    ''' Replaces the list with the stored profiles, makes sure the current Windows user is present,
    ''' then selects that user.
    ''' </summary>
    Public Sub LoadExistingProfiles(ByRef cboUserName As ComboBox)
        Dim lstProfiles As New List(Of String)
        Dim intCurrentUserCount As Integer = 0
        Try
            cboUserName.Items.Clear()
            lstProfiles = ProfileManagment.GetProfiles()
            cboUserName.Items.AddRange(lstProfiles.ToArray)
            If cboUserName.Items.Count > 0 Then
                ' FindStringExact ignores case and returns -1 when no item matches.
                intCurrentUserCount = cboUserName.FindStringExact(My.User.Name)
                If intCurrentUserCount = -1 Then
                    cboUserName.Items.Add(My.User.Name)
                End If
            Else
                cboUserName.Items.Add(My.User.Name)
            End If
            ' Always true at this point, since the current user was added if missing.
            If cboUserName.Items.Count > 0 Then
                Dim indx As Integer = 0
                indx = cboUserName.FindStringExact(My.User.Name)
                cboUserName.SelectedIndex = indx
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "HyperVManagementSuite-Common-mGlob", "LoadExistingProfiles")
        End Try
    End Sub
    ''' <summary>
    ''' Returns False only for Return and Space, so callers act on those keys and ignore the rest.
    ''' </summary>
    Public Function IgnoreKeyboardInputForNodeSelection(ByRef KeyCode As Short) As Boolean
        Select Case KeyCode
            Case Keys.Return, Keys.Space
                IgnoreKeyboardInputForNodeSelection = False
            Case Else
                IgnoreKeyboardInputForNodeSelection = True
        End Select
    End Function

    ''' <summary>
    ''' Counts only direct children whose checkbox is set; a node with no children gives 0.
    ''' </summary>
    Public Function GetChildSelCount(ByRef ANode As TreeNode) As Short
        Dim Node As TreeNode
        Dim TotalChildSelCount As Short
        Node = ANode.FirstNode
        Do While Node IsNot Nothing
            If Node.Checked Then TotalChildSelCount = TotalChildSelCount + 1
            Node = Node.NextNode()
        Loop
        GetChildSelCount = TotalChildSelCount
    End Function

    ''' <summary>
    ''' Asks DsGetDcName for any controller of the domain, with no flags. It returns that
    ''' controller's name, or the field's default value when the domain is empty or the call fails.
    ''' </summary>
    Public Function GetPDCName(ByVal strInputtedDomainName As String, Optional ByRef blnIsDNS As Boolean = False) As String
        Dim Ptr As IntPtr = IntPtr.Zero
        Dim dcInfo As New DOMAIN_CONTROLLER_INFO

        Try
            If Not String.IsNullOrEmpty(strInputtedDomainName) Then
                Dim result As Integer

                result = DsGetDcName("", strInputtedDomainName, 0, "", DS_FLAG.DS_FLAGS_NONE, Ptr)

                ' Zero means success; on any other result Ptr is not read and blnIsDNS keeps its
                ' incoming value.
                If result = 0 Then
                    dcInfo = DirectCast(Marshal.PtrToStructure(Ptr, GetType(DOMAIN_CONTROLLER_INFO)), DOMAIN_CONTROLLER_INFO)
                    ' Fields are read from the copy in dcInfo, which is taken before NetApiBufferFree
                    ' receives Ptr.
                    NetApiBufferFree(Ptr)
                    If dcInfo.DomainControllerAddressType = DS_INET.DS_INET_ADDRESS Then
                        blnIsDNS = True
                    Else
                        blnIsDNS = False
                    End If
                End If

            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "HyperVManagementSuite-Common-mGlob", "GetPDCName")
        End Try

        GetPDCName = dcInfo.DomainControllerName

    End Function


End Module
