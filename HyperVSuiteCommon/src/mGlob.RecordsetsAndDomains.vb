' Database, list and domain helpers share this module. OpenRecordSet, CloseRecordset and
' CloseConnection wrap late-bound ADODB objects, and the evaluation-domain routines build on them.
' Domain names are read from and written to the tblEvalInfo table in HyperVevn.dat. They are kept
' in an array that callers pass ByRef, and a global count tracks its size. IsValidHostSelection
' and IsValidComboHostSelection check a chosen domain against the global array
' gvarAppEvaluationDomainList, so that array must be filled first, for example by
' GetAppEvalDomainList.
Imports System.Runtime.InteropServices
Imports System.Security
Imports System.Management
Imports vb = Microsoft.VisualBasic
Partial Public Module mGlob
    'General Functions

#Region "Enums"

#End Region

#Region "Functions Implementation"


#Region " Database Functions "
    ''*******************************************************************************************************************************
    '* COMMON FUNCTIONS
    ''*******************************************************************************************************************************
    
    Public Function OpenRecordSet(ByRef aObjRs As Object, ByVal AStr_Query As String, _
                                     ByVal aObjCn As Object, Optional ByVal AE_CursorType As CursorTypeEnum = CursorTypeEnum.adOpenDynamic, _
                                         Optional ByVal AE_LockType As LockTypeEnum = LockTypeEnum.adLockPessimistic, Optional _
                                                 ByVal AE_CursorLocation As CursorLocationEnum = CursorLocationEnum.adUseClient) As Boolean
        ' Any failure below, including the Open, jumps to ErrorSection, which returns False and
        ' logs the error; the True set next only stands if every step succeeds.
        On Error GoTo ErrorSection
        OpenRecordSet = True
        If (aObjRs Is Nothing) Then
            ' A caller may pass Nothing and receive a new recordset back through the ByRef
            ' parameter.
            aObjRs = CreateObject("ADODB.Recordset")
        End If
        If Not aObjRs Is Nothing Then
            With aObjRs
                .LockType = AE_LockType
                .CursorType = AE_CursorType
                .CursorLocation = AE_CursorLocation
                ' The properties are set before Open because ADO fixes cursor and lock settings
                ' when the recordset opens.
                .ActiveConnection = aObjCn
                .Open(AStr_Query)
            End With
        End If
        Exit Function
ErrorSection:
        OpenRecordSet = False
        WriteToLog(Err.Number, Err.Description, "HyperVManagementSuite-Common-mGlob", "OpenRecordset")
    End Function


    Public Sub CloseConnection(ByRef aObjCn As Object)
        On Error GoTo ErrorSection
        If aObjCn Is Nothing Then
            Exit Sub
        End If
        ' A state of 1 means open; a closed connection is only released.
        If aObjCn.state = 1 Then
            aObjCn.Close()
        End If
        aObjCn = Nothing
        Exit Sub
ErrorSection:
        WriteToLog(Err.Number, Err.Description, "mGlob", "CloseConnection")
        ' Resume Next continues at the statement after the failing one, so a failed Close still
        ' reaches the line that releases the reference.
        Resume Next
    End Sub

    Public Sub CloseRecordset(ByRef aObjRs As Object, Optional ByRef abSetNothing As Boolean = True)
        On Error GoTo ErrorSection
        If aObjRs Is Nothing Then
            Exit Sub
        End If
        If aObjRs.state = 1 Then
            aObjRs.Close()
            If Err.Number <> 0 Then
                aObjRs.CancelUpdate()
            End If
        End If
        ' Passing False closes the recordset but keeps the caller's reference for reuse.
        If abSetNothing Then
            aObjRs = Nothing
        End If
        Exit Sub
ErrorSection:
        WriteToLog(Err.Number, Err.Description, "mGlob", "CloseRecordset")
        Resume Next
    End Sub

    Public Function IsFieldPresentInGrid(ByRef objGrid As Object, ByVal strFieldName As String) As Short
        Dim iTemp As Short
        Dim ReturnValue As Short

        ReturnValue = -1
        For iTemp = 0 To objGrid.ColumnCount - 1
            ' Headers are wrapped in square brackets before comparing, and the match is
            ' case-sensitive: a column headed Name matches "[Name]" but not "Name" or "[name]".
            ' The first matching index is returned, or -1 if none matches.
            If "[" & objGrid.Columns(iTemp).HeaderText & "]" = strFieldName Then
                ReturnValue = iTemp
                Exit For
            End If
        Next
        IsFieldPresentInGrid = ReturnValue
    End Function

    Public Function IsItemPresentInList(ByRef SourceControl As Object, ByVal strItem As String, Optional ByRef varIndex As Object = Nothing) As Boolean
        Dim iTemp As Short
        IsItemPresentInList = True
        For iTemp = 0 To SourceControl.Items.Count - 1
            ' The match ignores case, so "host1" finds "HOST1"; the loop stops at the first match.
            If UCase$(SourceControl.Items(iTemp).ToString) = UCase$(strItem) Then
                ' The index is written back only when the caller passed something other than
                ' Nothing.
                If Not IsNothing(varIndex) Then
                    varIndex = iTemp
                End If
                Exit Function
            End If
        Next
        IsItemPresentInList = False
    End Function

    Public Function IsDomainResourceName(ByVal strResourceName As String) As Boolean
        ' Blank or whitespace-only input skips the check, and the function returns its default
        ' False.
        If Not ISEmpty(Trim$(strResourceName)) Then
            ' The match is exact and case-sensitive against the thirteen names listed.
            If strResourceName = "Domains" Or strResourceName = "Memory" Or _
                    strResourceName = "NetworkConfigurations" Or strResourceName = "EnvironmentInfos" Or _
                    strResourceName = "CurrentStatus" Or strResourceName = "DVDDrive" Or _
                    strResourceName = "IntegrationServices" Or strResourceName = "HardDisk" Or _
                    strResourceName = "Networking" Or strResourceName = "Summary" Or _
                    strResourceName = "Processor" Or strResourceName = "Replication" Or _
                    strResourceName = "Snapshots" Then
                IsDomainResourceName = True
            Else
                IsDomainResourceName = False
            End If
        End If
    End Function

    Public Function GetComputerDomainName(ByVal strComputerName As String, ByVal strUserName As String, _
              ByVal strPassword As String, ByVal blnShowConnectAsDlg As Boolean, ByVal lngHandletoWindow As Integer, _
              ByRef strNetbiosDomainName As String, ByRef strNetbiosComputerName As String, ByRef varErrorInfo As Object) As Boolean
        On Error GoTo ErrorSection
        Dim strMessage As String
        Dim lngSuccess As Integer
        Dim objARKInfo As Object


        strMessage = ""
        objARKInfo = CreateObject("HyperVSuiteSupport.ARKInfo")
        With objARKInfo
            .ErrorLogFileName = CurrentPath("HyperVSuiteErrorLog.Log", True)
            .WindowHWND = lngHandletoWindow
            ' GetNETBIOSName fills both NetBIOS names and strMessage through its arguments; its
            ' return code decides success (0) or failure.
            lngSuccess = .GetNETBIOSName(strComputerName, strUserName, strPassword, blnShowConnectAsDlg, _
                            strNetbiosComputerName, strNetbiosDomainName, strMessage)

            If lngSuccess = 0 Then
                GetComputerDomainName = True
            Else
                If lngSuccess = -1 Then
                    strMessage = "An exception occurred."
                End If
                ' On failure varErrorInfo becomes a two-element array: element 0 holds the code
                ' and element 1 the message. The error handler below builds the same layout from
                ' Err.
                ReDim varErrorInfo(1)
                varErrorInfo(0) = lngSuccess
                If ISEmpty(strMessage) Then
                    strMessage = "An unknown error occurred."
                End If
                varErrorInfo(1) = strMessage
                GetComputerDomainName = False
                WriteToLog(lngSuccess, strMessage, "HyperVManagementSuite-Common-mGlob", "GetComputerDomainName")
            End If
        End With
ExitSection:
        objARKInfo = Nothing
        Exit Function
ErrorSection:
        lngSuccess = Err.Number
        strMessage = Err.Description
        ReDim varErrorInfo(1)
        varErrorInfo(0) = lngSuccess
        varErrorInfo(1) = strMessage
        GetComputerDomainName = False
        WriteToLog(lngSuccess, strMessage, "HyperVManagementSuite-Common-mGlob", "GetComputerDomainName")
        ' Resuming at ExitSection makes the success, failure and error paths all release the
        ' support object.
        Resume ExitSection
    End Function

    Public Function LookupEvaluationDomainList(ByVal strDomainName As String, ByRef varEvalDomainList As Object) As Boolean
        Dim iCount As Short
        ' By default set the return value to False
        On Error GoTo ErrorSection
        LookupEvaluationDomainList = False
        If Not ISEmpty(vb.Trim$(strDomainName)) Then
            If Not IsNothing(varEvalDomainList) Then
                ' The loop does not stop at a match, so every element is compared; the test
                ' ignores case.
                For iCount = 0 To UBound(varEvalDomainList)
                    If LCase$(strDomainName) = LCase(varEvalDomainList(iCount)) Then
                        LookupEvaluationDomainList = True
                    End If
                Next
            End If
        End If
ExitSection:
        Exit Function
ErrorSection:
        ' After an error the function returns whatever value it held when the error occurred.
        WriteToLog(Err.Number, Err.Description, "HyperVManagementSuite-Common-mGlob", "LookupEvaluationDomainList")
        Resume ExitSection
    End Function

    Public Function UpdateAppEvalDomainList(ByRef varAppEvaluationDomainList As Object, ByVal strDomainName As String) As Boolean
        Dim iDomainCount As Short

      
        If Not ISEmpty(vb.Trim$(strDomainName)) Then
            ' An empty list becomes a one-element array. Otherwise one slot is added at the end: a
            ' list with UBound 1 grows to UBound 2, the name goes in index 2, and the count
            ' becomes 3.
            If IsNothing(varAppEvaluationDomainList) Then
                iDomainCount = 0
                ReDim varAppEvaluationDomainList(iDomainCount)
                varAppEvaluationDomainList(iDomainCount) = strDomainName
            Else
                iDomainCount = UBound(varAppEvaluationDomainList)
                ' No duplicate check is made, so adding a name that is already present appends it
                ' again.
                ReDim Preserve varAppEvaluationDomainList(iDomainCount + 1)
                varAppEvaluationDomainList(iDomainCount + 1) = strDomainName
            End If
            If Not IsNothing(varAppEvaluationDomainList) Then
                SetAppEvalDomainCount(UBound(varAppEvaluationDomainList) + 1)
            End If
        End If
    End Function

    Public Function SetAppEvalDomainCount(ByVal iDomainCount As Short) As Boolean
        ' By default return false
        If iDomainCount > 0 Then
            giAppEvaluationDomainCount = iDomainCount
            SetAppEvalDomainCount = True
        Else
            SetAppEvalDomainCount = False
        End If
    End Function

    Public Function SaveEvaluationDomainName(ByVal strFlatDomainName As String) As Boolean
        On Error GoTo ErrorSection
        Dim objCN As Object = Nothing
        Dim objRS As Object = Nothing
        Dim bOpenCnt As Boolean = False
        Dim bOpenRs As Boolean = False

    
        ' By default return False
        SaveEvaluationDomainName = False
        If Not ISEmpty(vb.Trim$(strFlatDomainName)) Then

            objCN = CreateObject("ADODB.Connection")
            bOpenCnt = OpenConnection(objCN, CurrentPath("HyperVevn.dat", True))
            If bOpenCnt Then
                objRS = CreateObject("ADODB.Recordset")
                ' WHERE 1=2 matches no rows, so the recordset carries only the table layout needed
                ' for AddNew without reading existing data.
                bOpenRs = OpenRecordSet(objRS, "SELECT * FROM [tblEvalInfo] WHERE 1=2", objCN, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
                If bOpenRs Then
                    objRS.AddNew()
                    objRS("Domain Name") = strFlatDomainName
                    objRS.Update()
                    SaveEvaluationDomainName = True
                End If
            End If
        End If
ExitSection:
        ' Objects are closed and released only when the back end is MDB; on any other back end
        ' they are left as they are.
        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
            CloseRecordset(objRS)
        End If
        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
            CloseConnection(objCN)
        End If
        Exit Function
ErrorSection:
        WriteToLog(Err.Number, Err.Description, "HyperVManagementSuite-Common-mGlob", "SaveEvaluationDomainName")
        SaveEvaluationDomainName = False
        Resume ExitSection
    End Function

    Public Function GetAppEvalDomainList(ByRef varEvaluationDomainList As Object) As Boolean
        On Error GoTo ErrorSection
        Dim objCN As Object = Nothing
        Dim objRS As Object = Nothing
        Dim bOpenCnt As Boolean = False
        Dim bOpenRs As Boolean = False
        Dim iCount As Int16

        GetAppEvalDomainList = False
        If Not IsNothing(varEvaluationDomainList) Then
            ' The incoming list is cleared first. If no row is read it stays Nothing, even though
            ' the function still returns True.
            varEvaluationDomainList = Nothing
        End If

        objCN = CreateObject("ADODB.Connection")
        bOpenCnt = OpenConnection(objCN, CurrentPath("HyperVevn.dat", True))

        If bOpenCnt Then
            objRS = CreateObject("ADODB.Recordset")
            objRS.CursorLocation = 3
            bOpenRs = OpenRecordSet(objRS, "SELECT * FROM [tblEvalInfo]", objCN, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
            If bOpenRs Then
                ' The array is created only when at least one row exists, so the assignment in the
                ' loop always has a slot.
                If (Not objRS.EOF) And (Not objRS.Bof) Then
                    ReDim varEvaluationDomainList(0)
                End If
                iCount = 0
                ' The iCount < 1 limit reads only the first row. For example, a table with three
                ' rows yields a one-element array holding the first row's Domain Name.
                Do While (Not objRS.EOF) And iCount < 1
                    ' Nvl substitutes Nothing for a null Domain Name value.
                    varEvaluationDomainList(iCount) = Nvl(objRS("Domain Name").Value, Nothing)
                    iCount = iCount + 1
                    objRS.MoveNext()
                Loop
                GetAppEvalDomainList = True
            End If
        End If

ExitSection:
        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
            CloseRecordset(objRS)
        End If
        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
            CloseConnection(objCN)
        End If
        Exit Function
ErrorSection:
        WriteToLog(Err.Number, Err.Description, "HyperVManagementSuite-Common-mGlob", "GetAppEvalDomainList")
        GetAppEvalDomainList = False
        Resume ExitSection
    End Function

    Public Function IsValidHostSelection(ByRef objTreeNode As TreeNode) As Boolean
        Dim strDomainName As String = ""

        If Not objTreeNode Is Nothing Then
            ' A "computers" node is itself the domain, so its text is used; for a "greencomputer"
            ' host node the domain is taken from the parent node's text.
            If objTreeNode.ImageKey = "computers" Then
                strDomainName = objTreeNode.Text
            ElseIf objTreeNode.ImageKey = "greencomputer" Then
                If Not objTreeNode.Parent Is Nothing Then
                    strDomainName = objTreeNode.Parent.Text
                End If
            End If
        End If

        ' Any other node, Nothing or a host without a parent leaves the name empty, and the
        ' function returns its default False.
        If Not ISEmpty(strDomainName) Then
            IsValidHostSelection = LookupEvaluationDomainList(strDomainName, _
                            gvarAppEvaluationDomainList)
        End If
    End Function

    Public Function IsValidComboHostSelection(ByRef strDomainName As String) As Boolean
        If Not ISEmpty(strDomainName) Then
            ' This does the same check as IsValidHostSelection for a name taken straight from a
            ' combo box. An empty name returns False without a lookup.
            IsValidComboHostSelection = LookupEvaluationDomainList(strDomainName, _
                            gvarAppEvaluationDomainList)
        End If
    End Function
#End Region

#End Region

End Module
