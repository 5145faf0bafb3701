' Collects Hyper-V host and virtual machine details over WMI, and records report status and errors
' in an Access (MDB) or SQL back end, chosen by ADConnectionManager.BackEndDatabase. Several VM
' queries follow one path. GetWindowsVersion reads the host's OS version. A "6.0" or "6.1" prefix
' picks EstablishVirtualConnection on root\virtualization, and anything else, including the empty
' string a failed lookup returns, picks EstablishVirtualV2Connection. The VM name is then resolved
' through VirtualMachineGUID, and the result is used as SystemName in a second WMI query. Failures
' are logged through WriteToLog and not rethrown, so callers get empty strings, zero, False,
' unchanged ByRef values or partial dictionaries.
Imports System.IO
Imports System.Net.NetworkInformation
Imports System.Runtime.InteropServices
Imports System.Text
Imports Microsoft.Win32

Imports System.Management
Imports System.Security.AccessControl

Imports Hyper_V_Suite_Common
Imports System.Security.Principal

Namespace HyperVMonitoring
''' <summary>
''' A module, so every member is shared and callable without an instance; the only module-level
''' state is the constant below.
''' </summary>
Module HyperVFunctions


    ''' <summary>
    ''' Source label passed to WriteToLog; only SetReportCollectionStatus uses it, while most other
    ''' methods pass the same text as a literal.
    ''' </summary>
    Private Const CLS_NAME As String = "DataCom-mFunctions"

#Region "Common Functions"

#Region "SetReportCollectionStatus"

    ''' <summary>
    ''' Updates the status table on collecting info about server
    ''' </summary>
    ''' <param name="strResourceName">Name of the server</param>
    ''' <param name="strReportID">ID of the report which will be passed to other else functions</param>
    ''' <param name="strReportName">Report Time</param>
    ''' <param name="strReportDBName">The name of the Report Database</param>
    ''' <param name="strStatus">Text eg: Collecting Info started</param>
    ''' <param name="ReportName"></param>
    ''' <param name="TimeStamp"></param>
    ''' <param name="strReportDate"></param>
    ''' <remarks></remarks>
    Public Sub SetReportCollectionStatus(ByRef strResourceName As String, ByRef strReportID As String, ByRef strReportName As String, ByRef strReportDBName As String, ByRef strStatus As String,
                                         ByVal ReportName As String, ByVal TimeStamp As String, Optional ByVal strReportDate As String = Nothing)
        ' Any failure jumps to ErrTrap, which logs and resumes at ErrHandler, so the connection is
        ' still closed and the caller never sees the error.
        On Error GoTo ErrTrap
        Dim strHostName As String
        Dim strConnection As Object = Nothing
        strHostName = String.Empty
        ' A late-bound ADODB connection; the backend-specific open helpers below receive this
        ' object and open it against strReportDBName.
        strConnection = CreateObject("ADODB.Connection")
        strHostName = strResourceName
        ' An MDB back end writes to a plain tblStatus table; every other back end writes to a
        ' table whose name starts with the prefix GetSQLTablesPrefixName returns for this
        ' ReportName and TimeStamp.
        Select Case ADConnectionManager.BackEndDatabase
            Case mGlob.DatabaseOption.MDB
                If OpenConnection(strConnection, strReportDBName) = True Then
                    ' Each value goes through Quotes before concatenation; an omitted
                    ' strReportDate stays Nothing and is passed to Quotes as such.
                    ' adExecuteNoRecords tells ADO that no rowset comes back from the insert.
                    strConnection.Execute("Insert into tblStatus ([Src], [ReportName], [ReportStatus],[ReportDate]) " & _
                                        "Values(" & Quotes(strHostName) & "," & Quotes(strReportName) & "," _
                                        & Quotes(strStatus) & "," & Quotes(strReportDate) & ")", ,
                                        adExecuteNoRecords)
                    CloseConnection(strConnection)
                End If
            Case Else
                If OpenDBConnectionEx(strConnection, strReportDBName) Then
                    strConnection.Execute("Insert into [" & GetSQLTablesPrefixName(ReportName, TimeStamp) & "tblStatus] ([Src], [ReportName], [ReportStatus],[ReportDate])" & _
                                                           " Values(" & Quotes(strHostName) & "," & Quotes(strReportName) & "," _
                                                & Quotes(strStatus) & "," & Quotes(strReportDate) & ")", , _
                                                adExecuteNoRecords)
                    CloseDBConnectionEx(strConnection)
                End If
        End Select
' Reached by falling through after the Select and by Resume from ErrTrap, so this close runs on
' both paths; a SQL back end closes with CloseDBConnectionEx and any other value with
' CloseConnection.
ErrHandler:
        If Not strConnection Is Nothing Then
            If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.SQL Then
                CloseDBConnectionEx(strConnection)
            Else
                CloseConnection(strConnection)
            End If
        End If
        Exit Sub
ErrTrap:
        ' The error is only logged; the status row is simply missing and the caller continues.
        WriteToLog(Err.Number, Err.Description, CLS_NAME, "SetReportCollectionStatus")
        Resume ErrHandler
    End Sub
#End Region

#Region "GetComputersInDomain"

    ''' <summary>
    ''' To get the Domain Details in the Status Table
    ''' </summary>
    ''' <param name="strDomainName"></param>
    ''' <param name="strDatabaseName"></param>
    ''' <param name="ReportName"></param>
    ''' <param name="TimeStamp"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetComputersInDomain(ByVal strDomainName As String,
                                         ByVal strDatabaseName As String,
                                         ByVal ReportName As String,
                                         ByVal TimeStamp As String) As Boolean
        ' Errors go to ErrTrap, which logs and resumes at ErrHandler; the return value is not
        ' touched there.
        On Error GoTo ErrTrap
        Dim rsObj As Object = Nothing
        Dim oConn As Object = Nothing
        Dim bRes As Boolean = False
        Dim bExist As Boolean = False
        Dim strQuery As String = String.Empty
        Dim strDB As String
        Dim rsObj1 As Object = Nothing
        Dim oConn1 As Object = Nothing
        ' Set to True here and never assigned again, so every caller gets True whether or not the
        ' lookup or enumeration succeeded.
        GetComputersInDomain = True
        ' Chooses the servers table for the back end; if BackEndDatabase is neither MDB nor SQL,
        ' strQuery stays empty.
        If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
            strQuery = "Select * from [tblServers]"
        Else
            If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.SQL Then
                strQuery = "Select * from [" & GetSQLTablesPrefixName(ReportName, TimeStamp) & "tblServers]"
            End If
        End If

        Dim strCondition As String
        ' Single quotes in the domain are doubled before it is embedded, e.g. ab'c becomes [Domain
        ' Name]='ab''c', so the literal stays closed.
        strCondition = strQuery & " where [Domain Name]='" & Replace(strDomainName, "'", "''") & "'"
        ' HasData checks the report database file for MDB, and for SQL the database name from
        ' ADConnectionManager.GetSQLDBName().
        strDB = IIf((ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB), strDatabaseName, ADConnectionManager.GetSQLDBName())
        ' Only when no server row for this domain is stored yet is the domain enumerated; a second
        ' call for the same domain then finds rows and skips the work. The unfiltered query is
        ' what gets passed on.
        If Not mGlob.HasData(strCondition, strDB) Then
            Utilities.GetComputersInDomain(strDomainName, strDatabaseName, strQuery)
        End If
ErrHandler:
        Exit Function
ErrTrap:
        WriteToLog(Err.Number, Err.Description, "mfunctions", "GetComputersInDomain")
        Resume ErrHandler
    End Function

#End Region

#Region "GetRecordCount"

    ''' <summary>
    ''' Gets the number of records in a table
    ''' </summary>
    ''' <param name="strTableName"></param>
    ''' <param name="strDatabase"></param>
    ''' <param name="ReportName"></param>
    ''' <param name="strCondition"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetRecordCount(ByRef strTableName As String, ByRef strDatabase As String,
                                   ByVal ReportName As String, ByVal strCondition As String) As Integer
        ' Any failure lands in ErrTrap, which forces the count to 0 before the cleanup block.
        On Error GoTo ErrTrap
        Dim lngCount As Integer
        Dim objCn As Object = Nothing
        Dim objRs As Object = Nothing
        Dim blnFlag As Boolean
        Dim blnIsExist As Boolean = False

        ' blnIsExist records whether the connection opened; without it no query is run and 0 is
        ' returned.
        If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
            blnIsExist = OpenConnection(objCn, strDatabase)
        Else
            blnIsExist = OpenDBConnectionEx(objCn, strDatabase)
            objRs = CreateObject("ADODB.RecordSet")
        End If
        lngCount = 0

        If blnIsExist = True Then
            ' With strTableName "tblServers" and strCondition "Src='X'" this runs "Select count(*)
            ' as Field1 from tblServers Where Src='X'"; an empty condition adds no Where. The
            ' table name is not bracketed, so any brackets or SQL prefix must come from the
            ' caller.
            objRs = objCn.Execute("Select count(*) as Field1 from " & strTableName & IIf(Len(strCondition) > 0, " Where " & strCondition, ""))
            If Not objRs Is Nothing Then
                ' State is nonzero only for an open recordset, and the EOF check guards an empty
                ' result, leaving the count at 0.
                If objRs.State Then
                    If Not objRs.EOF Then
                        lngCount = objRs("Field1").Value
                    End If
                    ' The MDB recordset is closed right away; for SQL the recordset is left to the
                    ' cleanup block below.
                    If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                        blnFlag = True
                        CloseRecordset(objRs, blnFlag)
                    End If
                End If
            End If
            If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                CloseConnection(objCn)
            End If
        End If
ErrHandler:
        ' The count is assigned here so both the normal value and the 0 set in ErrTrap reach the
        ' caller.
        GetRecordCount = lngCount
        ' This cleanup runs after the normal path as well as after an error, closing with the
        ' helper that matches the back end.
        If Not objCn Is Nothing Then
            If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                CloseConnection(objCn)
            Else
                CloseDBConnectionEx(objCn)
            End If
        End If
        If Not objCn Is Nothing Then
            If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                blnFlag = True
                CloseRecordset(objRs, blnFlag)
            Else
                CloseRecordsetEx(objRs)
            End If
        End If
        Exit Function
ErrTrap:
        WriteToLog(Err.Number, Err.Description, "DataCom-mFunctions", "GetRecordCount")
        lngCount = 0
        Resume ErrHandler
    End Function
#End Region
#End Region
#Region "Set Error Message"
#Region "SetErrorInfo"


    ''' <summary>
    '''***************************************************************************************************
    '''* Procedure                    : SetErrorInfo
    '''* Purpose                      : Handle Error Information
    '''* Parameters                   : strDatabaseName    --  Database Name
    '''*                                strResourceName    -- Resource Name of Report
    '''*                                strErrorItemDesc   -- ErorItem Description
    '''*                                lngErrorNumber     -- Error Number
    '''*                                strErrorMessage    -- Error Message
    '''*                                strModuleName      -- Module Name
    '''*                                strFunctionName    -- Function Name
    '''* Returns                      : Nothing
    '''***************************************************************************************************
    ''' </summary>
    ''' <param name="strReportDBName"></param>
    ''' <param name="strHostName"></param>
    ''' <param name="strReportID"></param>
    ''' <param name="strErrorItemDesc"></param>
    ''' <param name="lngErrorNumber"></param>
    ''' <param name="strErrorMessage"></param>
    ''' <param name="strModuleName"></param>
    ''' <param name="strFunctionName"></param>
    ''' <param name="ReportName"></param>
    ''' <param name="TimeStamp"></param>
    ''' <remarks></remarks>
    Public Sub SetErrorInfo(ByVal strReportDBName As String,
                            ByVal strHostName As String,
                            ByVal strReportID As String,
                            ByVal strErrorItemDesc As String,
                            ByVal lngErrorNumber As Integer,
                            ByVal strErrorMessage As String,
                            ByVal strModuleName As String,
                            ByVal strFunctionName As String,
                            ByVal ReportName As String,
                            ByVal TimeStamp As String)

        ' Failures go to ErrTrap, which logs through WriteToLog and resumes at the cleanup label;
        ' nothing is rethrown.
        On Error GoTo ErrTrap
        Dim blnIsExist As Boolean
        Dim objConn As Object = Nothing
        Dim rsError As Object = Nothing
        Dim blnFlag As Boolean = False
        Dim blnIsError As Boolean
        blnIsExist = False
        ' The text log is written first, before any database work, so the error is kept in the
        ' file even when the report database cannot be opened.
        LogError(strHostName, lngErrorNumber, strErrorMessage, strErrorItemDesc, strModuleName, strFunctionName)
        If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
            blnIsExist = OpenConnection(objConn, strReportDBName)
        Else
            blnIsExist = OpenDBConnectionEx(objConn, strReportDBName)
        End If

        If blnIsExist = True Then
            If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                ' "where 1=2" matches no row, giving an empty updatable recordset that still
                ' carries the table's columns; it is used only to append one new row. The client
                ' cursor with optimistic locking allows AddNew and Update on it.
                blnFlag = OpenRecordSet(rsError, "Select * from [tblError] where 1=2", objConn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
            Else
                ' The SQL back end writes into the tblError table carrying this report's prefix.
                blnFlag = OpenRecordsetEx(objConn, rsError,
                        "Select * from [" & GetSQLTablesPrefixName(ReportName, TimeStamp) & "tblError] where 1=2")
            End If
            If blnFlag = True Then

                ' Src gets the host and the ReportName column gets strReportID; the module and
                ' function names go only to the text log written above.
                rsError.AddNew()
                rsError("Src") = strHostName
                rsError("ReportName") = strReportID
                rsError("ErrorNumber") = lngErrorNumber
                rsError("ErrorItemName") = strErrorItemDesc
                rsError("ErrorMessage") = strErrorMessage

                ' Update commits the appended row; if it fails, ErrTrap logs it and the cleanup
                ' block still closes recordset and connection.
                rsError.Update()
                If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                    blnIsError = True
                    CloseRecordset(rsError, blnIsError)
                Else
                    CloseRecordsetEx(rsError)
                End If
            End If
            ' The normal path closes here, and ErrHandler below closes again whenever the
            ' variables are still set.
            If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                CloseConnection(objConn)
            Else
                CloseDBConnectionEx(objConn)
            End If
        End If
ErrHandler:
        If Not rsError Is Nothing Then
            If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                blnIsError = True
                CloseRecordset(rsError, blnIsError)
            Else
                CloseRecordsetEx(rsError)
            End If
        End If
        If Not objConn Is Nothing Then
            If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                CloseConnection(objConn)
            Else
                CloseDBConnectionEx(objConn)
            End If
        End If
        Exit Sub
ErrTrap:
        WriteToLog(Err.Number, Err.Description, "DataCom-mFunctions", "SetErrorInfo")
        Resume ErrHandler

    End Sub

#End Region

#Region "LogError"

    ''' <summary>
    ''' LogError Handle Error Information
    ''' </summary>
    ''' <param name="strHostName">- Host Name</param>
    ''' <param name="lngErrorNumber">- Error Number</param>
    ''' <param name="strErrorMessage">- Error Message</param>
    ''' <param name="strErrorItemDesc">- ErorItem Description</param>
    ''' <param name="strModuleName">- Module Name</param>
    ''' <param name="strFunctionName">-Function Name</param>
    ''' <remarks></remarks>
    Private Sub LogError(ByVal strHostName As String,
                         ByVal lngErrorNumber As Integer,
                         ByVal strErrorMessage As String,
                         ByVal strErrorItemDesc As String,
                         ByVal strModuleName As String,
                         ByVal strFunctionName As String)

        ' Every failing step is skipped, so writing the log can never raise an error back into
        ' SetErrorInfo.
        On Error Resume Next
        Dim intFileNo As Short
        Dim intPadding As Short
        Dim blnPrintHeader As Boolean

        ' Dir returns an empty string when the log file is absent; the read-only, hidden and
        ' system attributes are included so such a file still counts as present. Only a new file
        ' gets the header.
        If Len(Dir(CurrentPath("HyperVSuiteErrorLog.Log", True), FileAttribute.ReadOnly Or FileAttribute.Hidden Or FileAttribute.System)) = 0 Then
            blnPrintHeader = True
        Else
            blnPrintHeader = False
        End If
        ' FreeFile hands out the next unused file number for this open.
        intFileNo = FreeFile()

        ' Append mode creates the file when it is missing and otherwise adds to its end.
        FileOpen(intFileNo, CurrentPath("HyperVSuiteErrorLog.Log", True), OpenMode.Append)
        If blnPrintHeader = True Then
            PrintLine(intFileNo, Space(24) & "Hyper-V Management Suite " & Space(1) & "Error Log")
            PrintLine(intFileNo, "-----------------------------------------------------------------------------------------------------------")
            PrintLine(intFileNo, "Copyright © 2015 Contoso Corporation. All Rights Reserved.")
            PrintLine(intFileNo, "-----------------------------------------------------------------------------------------------------------")

        End If
        intPadding = 90 - Len(strModuleName + "-" + strFunctionName + Space(8) + strHostName)

        ' Print writes the timestamp without ending the line, in the invariant culture "G" format,
        ' so the text is the same on every locale. PrintLine then completes the same line. With
        ' module M, function F, host H1, error 5, message Bad and item Disk the line reads "<time>
        ' M-F<tab>H1<tab>5<tab>Bad<tab>Disk".
        Print(intFileNo, System.DateTime.Now.ToString("G", System.Globalization.CultureInfo.InvariantCulture))
        PrintLine(intFileNo, Space(3) + strModuleName + "-" + strFunctionName + vbTab & strHostName & vbTab & CStr(lngErrorNumber) & vbTab & strErrorMessage & vbTab & strErrorItemDesc)
        ' Closing releases the file number so the next call can reopen the file.
        FileClose(intFileNo)
    End Sub

#End Region

#End Region

#Region "IsHostPinging"

    ''' <summary>
    ''' Returns whether the host replies to a ping
    ''' </summary>
    ''' <param name="strHostName"></param>
    ''' <param name="replyStatus"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function IsHostPinging(ByVal strHostName As String, ByRef replyStatus As Long) As Boolean
        ' Stays False unless a reply arrives with Success, including when Send throws.
        Dim bIsPinging As Boolean = False
        Dim myPing As Ping = New Ping()
        Dim options As PingOptions = New PingOptions()
        ' The payload is the 11 ASCII bytes of the text below.
        Dim buffer() As Byte = System.Text.Encoding.ASCII.GetBytes("Data Buffer")
        Dim reply As PingReply = Nothing
        Try
            ' With DontFragment set, a packet larger than the path allows is not fragmented and
            ' comes back with a non-success status.
            options.DontFragment = True
            ' The 2000 ms timeout caps how long one host check blocks the caller.
            reply = myPing.Send(strHostName, 2000, buffer, options)
            If reply.Status = IPStatus.Success Then
                bIsPinging = True
            End If
            ' replyStatus receives the numeric IPStatus for any reply, successful or not; when
            ' Send throws, it keeps the caller's value.
            replyStatus = CInt(reply.Status)
        Catch ex As Exception
            ' The host name is put in front of the message so the log shows which host failed.
            WriteToLog(Err.Number, strHostName & Space(3) & Err.Description, "DataCom-mFunctions", "IsHostPinging")
        Finally
            ' The Ping is disposed in Finally on every path.
            myPing.Dispose()
            myPing = Nothing
            options = Nothing
        End Try
        IsHostPinging = bIsPinging
    End Function

#End Region

#Region "GetVirtualMachines"


    ''' <summary>
    ''' Get vm state
    ''' </summary>
    ''' <param name="strComp"></param>
    ''' <param name="strUser"></param>
    ''' <param name="strPwd"></param>
    ''' <param name="strVersion"></param>
    ''' <param name="VMName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetVMState(ByVal strComp As String, ByVal strUser As String, ByVal strPwd As String, ByVal strVersion As String, Optional ByVal VMName As String = "", Optional lstScheduleVMCollection As List(Of String) = Nothing) As Dictionary(Of String, String)
        Dim result As Boolean
        Dim strState As String
        Dim dictReturn As New Dictionary(Of String, String)
        Dim ms0 As System.Management.ManagementScope = Nothing
        Dim mp As System.Management.ManagementPath = Nothing
        Try
            dictReturn = New Dictionary(Of String, String)

            ' The version comes from the caller, not from the host; a Nothing strVersion makes
            ' StartsWith throw, which the Catch logs, returning an empty dictionary.
            If strVersion.StartsWith("6.0") Or strVersion.StartsWith("6.1") Then
                result = EstablishVirtualConnection(strComp, strUser, strPwd, ms0)
            Else
                result = EstablishVirtualV2Connection(strComp, strUser, strPwd, ms0)
            End If

            ' When the connection fails, nothing is queried and the empty dictionary is returned.
            If result Then
                Dim objectCollection As System.Management.ManagementObjectCollection
                Dim query0 As Object
                If Not String.IsNullOrEmpty(VMName) Then
                    ' Backslashes and single quotes are escaped for WQL; a VM named a'b\c is
                    ' searched as ElementName='a\'b\\c'.
                    query0 = New System.Management.ObjectQuery("SELECT * FROM Msvm_ComputerSystem Where ElementName='" & VMName.Replace("\", "\\").Replace("'", "\'") & "'")
                Else
                    ' Without a name, every Msvm_ComputerSystem instance in the namespace is read.
                    query0 = New System.Management.ObjectQuery("SELECT * FROM Msvm_ComputerSystem")
                End If

                Dim mos As New Management.ManagementObjectSearcher(ms0, query0)
                objectCollection = mos.Get()

                For Each mo0 As Management.ManagementObject In objectCollection
                    ' EnabledState is mapped to text; for example 2 gives "Running" and 32769
                    ' gives "Saved", while any value not listed, such as 6, gives an empty string.
                    Dim state As String = mo0.Item("EnabledState").ToString()
                    If state = "2" Then
                        strState = "Running"
                    ElseIf state = "3" Then
                        strState = "Turned off"
                    ElseIf state = "4" Then
                        strState = "Shutting Down"
                    ElseIf state = "32768" Then
                        strState = "Paused"
                    ElseIf state = "32769" Then
                        strState = "Saved"
                    ElseIf state = "32770" Then
                        strState = "Starting"
                    ElseIf state = "32773" Then
                        strState = "Saving"
                    ElseIf state = "32774" Then
                        strState = "Stopping"
                    ElseIf state = "32776" Then
                        strState = "Pausing"
                    ElseIf state = "32777" Then
                        strState = "Resuming"
                    Else
                        strState = ""
                    End If

                    ' A list that is Nothing or empty lets every instance through; a non-empty
                    ' list keeps only names it contains, compared case-sensitively by
                    ' List.Contains.
                    If Not IsNothing(lstScheduleVMCollection) Then
                        If lstScheduleVMCollection.Count <> 0 Then
                            If lstScheduleVMCollection.Contains(mo0.Item("ElementName").ToString()) Then
                                ' Entries are keyed by ElementName; a second instance with the
                                ' same name makes Add throw, and the Catch returns the entries
                                ' gathered so far.
                                dictReturn.Add(mo0.Item("ElementName").ToString(), strState)
                            End If
                        Else
                            dictReturn.Add(mo0.Item("ElementName").ToString(), strState)
                        End If
                    Else
                        dictReturn.Add(mo0.Item("ElementName").ToString(), strState)
                    End If
                Next
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, strComp & Space(3) & ex.Message, "DataCom-mFunctions", "GetVMState")
        Finally
        End Try
        ' The dictionary is never Nothing; it may be empty.
        GetVMState = dictReturn
    End Function

#End Region


#Region "GetNumberofNUMAnodes"

    ''' <summary>
    ''' Get the number of virtual numa nodes
    ''' </summary>
    ''' <param name="strHostName"></param>
    ''' <param name="strVMName"></param>
    ''' <param name="strUser"></param>
    ''' <param name="strPwd"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetNumberofNUMAnodes(ByVal strHostName As String, ByVal strVMName As String, ByVal strUser As String, ByVal strPwd As String) As UInt16
        ' 0 is returned when the VM is not found or any WMI step fails.
        Dim numberofnodes As UInt16 = 0
        Dim ms As System.Management.ManagementScope = Nothing
        Dim mp As System.Management.ManagementPath = Nothing
        ms = Nothing
        Try
            ' The credentials are attached only on the remote branch below.
            Dim co As New System.Management.ConnectionOptions()
            co.Username = strUser
            co.Password = strPwd
            If String.Equals(strHostName, System.Environment.MachineName, StringComparison.OrdinalIgnoreCase) Then
                ' This machine's name, in any case, connects without credentials, because WMI
                ' rejects credentials on a local connection.
                ms = New Management.ManagementScope("\\" & strHostName & "\root\virtualization\v2")
            Else
                ' The v2 namespace is used whatever the host's OS version is.
                mp = New Management.ManagementPath("\\" & strHostName & "\root\virtualization\v2")
                ms = New Management.ManagementScope(mp, co)
            End If

            ms.Connect()
            Dim vmClass As System.Management.ManagementClass = New System.Management.ManagementClass("Msvm_ComputerSystem")
            vmClass.Scope = ms
            ' The instance list is fetched once for the Count check and again for the loop below.
            Dim vmCollection As System.Management.ManagementObjectCollection = vmClass.GetInstances()
            If vmCollection.Count <> 0 Then
                For Each vm As Management.ManagementObject In vmClass.GetInstances()
                    ' The VM name matches case-insensitively and the first match returns at once,
                    ' so later instances with the same name are ignored.
                    If String.Equals(vm("ElementName").ToString(), strVMName, StringComparison.InvariantCultureIgnoreCase) Then
                        ' NumberOfNumaNodes is converted to UInt16 on assignment.
                        numberofnodes = vm("NumberOfNumaNodes")
                        Return numberofnodes
                    End If
                Next
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, strVMName & Space(3) & ex.Message, "DataCom-mFunctions", "GetNumberofNUMAnodes")
        Finally
        End Try
        Return numberofnodes
    End Function

#End Region

#Region "Get GetReplicationDetails"

    ''' <summary>
    ''' Get the replication detail of the vm
    ''' </summary>
    ''' <param name="strHostName"></param>
    ''' <param name="strVMName"></param>
    ''' <param name="strUser"></param>
    ''' <param name="strPwd"></param>
    ''' <param name="ReplicationState"></param>
    ''' <remarks></remarks>
    Public Sub GetReplicationDetails(ByVal strHostName As String, ByVal strVMName As String, ByVal strUser As String, ByVal strPwd As String, ByRef ReplicationState As String)
        ' This connects to the v2 namespace like GetNumberofNUMAnodes, leaving credentials out
        ' when the host is this machine.
        Dim ms As System.Management.ManagementScope = Nothing
        Dim mp As System.Management.ManagementPath = Nothing
        ms = Nothing
        Try
            Dim co As New System.Management.ConnectionOptions()
            co.Username = strUser
            co.Password = strPwd
            If String.Equals(strHostName, System.Environment.MachineName, StringComparison.OrdinalIgnoreCase) Then
                ms = New Management.ManagementScope("\\" & strHostName & "\root\virtualization\v2")
            Else
                mp = New Management.ManagementPath("\\" & strHostName & "\root\virtualization\v2")
                ms = New Management.ManagementScope(mp, co)
            End If

            ms.Connect()
            Dim vmClass As System.Management.ManagementClass = New System.Management.ManagementClass("Msvm_ComputerSystem")
            vmClass.Scope = ms
            Dim vmCollection As System.Management.ManagementObjectCollection = vmClass.GetInstances()
            If vmCollection.Count <> 0 Then
                For Each vm As Management.ManagementObject In vmClass.GetInstances()
                    If String.Equals(vm("ElementName").ToString(), strVMName, StringComparison.InvariantCultureIgnoreCase) Then
                        ' The first case-insensitive name match sets the raw number as text, e.g.
                        ' "3"; unlike GetReplicationInfo, no enum name is applied.
                        ReplicationState = vm("ReplicationState").ToString()
                        Return
                    End If
                Next
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, strVMName & Space(3) & ex.Message, "DataCom-mFunctions", "GetReplicationDetails")
        Finally
        End Try
        ' When no VM matches or an error occurs, ReplicationState keeps the value the caller
        ' passed in.
        Return
    End Sub

#End Region

#Region "Get GetVMProcessorInfo"

    ''' <summary>
    ''' Get the processor info
    ''' </summary>
    ''' <param name="strComp"></param>
    ''' <param name="strVMName"></param>
    ''' <param name="strUser"></param>
    ''' <param name="strPwd"></param>
    ''' <param name="Role"></param>
    ''' <param name="LoadPercentage"></param>
    ''' <param name="characteristics"></param>
    ''' <param name="ClockSpeed"></param>
    ''' <param name="strExternalBusClockSpeed"></param>
    ''' <remarks></remarks>
    Public Sub GetVMProcessorInfo(ByVal strComp As String, ByVal strVMName As String, ByVal strUser As String, ByVal strPwd As String, ByRef Role As String, ByRef LoadPercentage As String, ByRef characteristics As String, ByRef ClockSpeed As String, ByRef strExternalBusClockSpeed As String)

        Dim result As Boolean
        Dim objMSManagementScope As Management.ManagementScope = Nothing
        Dim strVMSystem As String = String.Empty
        Dim intLoadPercentage As UInt16
        Dim intAddressWidth As UInt16
        Dim uintClockSpeed As UInt32
        Dim uintExternalBusClockSpeed As UInt32
        Try
            Dim version As String = String.Empty
            ' Each call reads the host version over a separate WMI connection before opening the
            ' virtualization namespace.
            version = GetWindowsVersion(strComp, strUser, strPwd)
            If version.StartsWith("6.0") Or version.StartsWith("6.1") Then
                result = EstablishVirtualConnection(strComp, strUser, strPwd, objMSManagementScope)
            Else
                result = EstablishVirtualV2Connection(strComp, strUser, strPwd, objMSManagementScope)
            End If

            If result Then
                ' VirtualMachineGUID resolves the display name; an empty result means no VM
                ' matched, and no output is touched.
                strVMSystem = VirtualMachineGUID(strVMName, objMSManagementScope)

                If Not String.IsNullOrEmpty(strVMSystem) Then
                    ' Lists the virtual processors whose SystemName is the VM identifier.
                    Dim oSC As System.Management.ObjectQuery = New System.Management.ObjectQuery("SELECT * FROM Msvm_Processor Where SystemName='" & strVMSystem & "'")
                    Dim oS As Management.ManagementObjectSearcher = New Management.ManagementObjectSearcher(objMSManagementScope, oSC)
                    Dim oCol As Management.ManagementObjectCollection = oS.Get()


                    ' Each processor overwrites the ByRef outputs, so with several processors the
                    ' values of the last one returned remain; with none, the outputs keep the
                    ' caller's values.
                    For Each oM As Management.ManagementObject In oCol
                        Role = oM.GetPropertyValue("Role").ToString()
                        intLoadPercentage = oM.GetPropertyValue("LoadPercentage")
                        If Not IsNothing(intLoadPercentage) Then
                            LoadPercentage = intLoadPercentage.ToString()
                        End If

                        intAddressWidth = oM.GetPropertyValue("AddressWidth")
                        If Not IsNothing(intAddressWidth) Then
                            ' An AddressWidth of 64 becomes "64 bit capable", and a
                            ' CurrentClockSpeed of 2400 becomes "2400 megahertz".
                            characteristics = intAddressWidth.ToString() + " bit capable"
                        End If

                        uintClockSpeed = oM.GetPropertyValue("CurrentClockSpeed")
                        If Not IsNothing(uintClockSpeed) Then
                            ClockSpeed = uintClockSpeed.ToString() + " megahertz"
                        End If

                        uintExternalBusClockSpeed = oM.GetPropertyValue("ExternalBusClockSpeed")
                        If Not IsNothing(uintExternalBusClockSpeed) Then
                            strExternalBusClockSpeed = uintExternalBusClockSpeed.ToString() + " megahertz"
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            ' After a failure, outputs already set by earlier iterations keep those values.
            WriteToLog(Err.Number, Err.Description, "DataCom-mFunctions", "GetVMProcessorInfo")
        Finally
        End Try
    End Sub

#End Region

#Region "Get GetVMProcessorStatus"

    ''' <summary>
    ''' Get the processor status of the vm
    ''' </summary>
    ''' <param name="strComp"></param>
    ''' <param name="strVMName"></param>
    ''' <param name="strUser"></param>
    ''' <param name="strPwd"></param>
    ''' <param name="Status"></param>
    ''' <remarks></remarks>
    Public Sub GetVMProcessorStatus(ByVal strComp As String, ByVal strVMName As String, ByVal strUser As String, ByVal strPwd As String, ByRef Status As String)

        Dim result As Boolean
        Dim objMSManagementScope As Management.ManagementScope = Nothing
        Dim strVMSystem As String = String.Empty

        Try
            Dim version As String = String.Empty
            ' The host version picks the v1 or v2 namespace in the same way as the other VM
            ' queries.
            version = GetWindowsVersion(strComp, strUser, strPwd)
            If version.StartsWith("6.0") Or version.StartsWith("6.1") Then
                result = EstablishVirtualConnection(strComp, strUser, strPwd, objMSManagementScope)
            Else
                result = EstablishVirtualV2Connection(strComp, strUser, strPwd, objMSManagementScope)
            End If

            If result Then
                strVMSystem = VirtualMachineGUID(strVMName, objMSManagementScope)

                If Not String.IsNullOrEmpty(strVMSystem) Then
                    Dim oSC As System.Management.ObjectQuery = New System.Management.ObjectQuery("SELECT * FROM Msvm_Processor Where SystemName='" & strVMSystem & "'")
                    Dim oS As Management.ManagementObjectSearcher = New Management.ManagementObjectSearcher(objMSManagementScope, oSC)
                    Dim oCol As Management.ManagementObjectCollection = oS.Get()

                    For Each oM As Management.ManagementObject In oCol
                        ' As with processor info, the Status of the last processor returned is
                        ' what the caller receives.
                        Status = oM.GetPropertyValue("Status").ToString()
                    Next
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "DataCom-mFunctions", "GetVMProcessorStatus")
        End Try

    End Sub

#End Region

#Region "Get GetVMMemoryStatus"

    ''' <summary>
    ''' Get the Memory info
    ''' </summary>
    ''' <param name="strComp"></param>
    ''' <param name="strVMName"></param>
    ''' <param name="strUser"></param>
    ''' <param name="strPwd"></param>
    ''' <param name="Status"></param>
    ''' <remarks></remarks>
    Public Sub GetVMMemoryStatus(ByVal strComp As String, ByVal strVMName As String, ByVal strUser As String, ByVal strPwd As String, ByRef Status As String)

        Dim result As Boolean
        Dim objMSManagementScope As Management.ManagementScope = Nothing
        Dim strVMSystem As String = String.Empty
        Try
            Dim version As String
            ' The namespace is chosen from the host version, as in the processor queries.
            version = GetWindowsVersion(strComp, strUser, strPwd)
            If version.StartsWith("6.0") Or version.StartsWith("6.1") Then
                result = EstablishVirtualConnection(strComp, strUser, strPwd, objMSManagementScope)
            Else
                result = EstablishVirtualV2Connection(strComp, strUser, strPwd, objMSManagementScope)
            End If
            If result Then
                strVMSystem = VirtualMachineGUID(strVMName, objMSManagementScope)

                If Not String.IsNullOrEmpty(strVMSystem) Then
                    ' Reads the VM's Msvm_Memory instances; the Status of the last one returned is
                    ' kept.
                    Dim oSC As System.Management.ObjectQuery = New System.Management.ObjectQuery("SELECT * FROM Msvm_Memory Where SystemName='" & strVMSystem & "'")
                    Dim oS As Management.ManagementObjectSearcher = New Management.ManagementObjectSearcher(objMSManagementScope, oSC)

                    Dim oCol As Management.ManagementObjectCollection = oS.Get()

                    For Each oM As Management.ManagementObject In oCol
                        Status = oM.GetPropertyValue("Status").ToString()
                    Next
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "DataCom-mFunctions", "GetVMProcessorInfo")
        Finally
        End Try
    End Sub

#End Region

#Region "Establish V1 connection"


    ''' <summary>
    ''' Establish Version 1 Connection
    ''' </summary>
    ''' <param name="HostName"></param>
    ''' <param name="strUser"></param>
    ''' <param name="strPwd"></param>
    ''' <param name="msc"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function EstablishVirtualConnection(ByVal HostName As String, ByVal strUser As String, ByVal strPwd As String, ByRef msc As System.Management.ManagementScope) As Boolean
        Dim result As Boolean = False
        Dim mp As System.Management.ManagementPath = Nothing

        Try
            ' The credentials are always attached here, even when HostName is this machine.
            Dim co As New System.Management.ConnectionOptions()
            co.Username = strUser
            co.Password = strPwd

            mp = New Management.ManagementPath("\\" & HostName & "\root\virtualization")
            ' msc is assigned before Connect, so the caller gets a scope object even when the
            ' connection then fails.
            msc = New Management.ManagementScope(mp, co)

            msc.Connect()
            ' IsConnected is read after Connect, so the result reflects the attempt just made.
            If msc.IsConnected Then
                result = True
            Else
                result = False
            End If
        Catch ex As Exception
            ' A failed connect leaves result False; callers check it before querying with msc.
            WriteToLog(Err.Number, Err.Description, "DataCom-mFunctions", "EstablishVirtualConnection")
        End Try
        EstablishVirtualConnection = result
    End Function

#End Region

#Region "Establish V2 connection"

    ''' <summary>
    ''' Establish version 2 Connection
    ''' </summary>
    ''' <param name="HostName"></param>
    ''' <param name="strUser"></param>
    ''' <param name="strPwd"></param>
    ''' <param name="msc"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function EstablishVirtualV2Connection(ByVal HostName As String, ByVal strUser As String, ByVal strPwd As String, ByRef msc As System.Management.ManagementScope)
        ' No return type is declared, so the Boolean comes back as Object; callers use it directly
        ' in If, which converts it back.
        Dim result As Boolean = False
        Dim mp As System.Management.ManagementPath = Nothing

        Try
            Dim co As New System.Management.ConnectionOptions()
            co.Username = strUser
            co.Password = strPwd

            ' The same steps as EstablishVirtualConnection, but for the root\virtualization\v2
            ' namespace.
            mp = New Management.ManagementPath("\\" & HostName & "\root\virtualization\v2")
            msc = New Management.ManagementScope(mp, co)

            msc.Connect()
            If msc.IsConnected Then
                result = True
            Else
                result = False
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "DataCom-mFunctions", "EstablishVirtualV2Connection")
        End Try
        EstablishVirtualV2Connection = result
    End Function

#End Region

#Region "GetVirtualSystemDNS"

    ''' <summary>
    ''' Get the virtual system dns
    ''' </summary>
    ''' <param name="vmName"></param>
    ''' <param name="strHostName"></param>
    ''' <param name="strUserName"></param>
    ''' <param name="strPassword"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetVirtualSystemDNS(ByVal vmName As String, ByVal strHostName As String, ByVal strUserName As String, ByVal strPassword As String) As String
        Dim vxd0 As Object
        Dim node As Object
        Dim nodes0 As Object
        Dim nodeList As Object
        Dim mo As Object
        Dim oReq As Object
        Dim objMSManagementScope As Management.ManagementScope = Nothing
        Dim result As Boolean
        Dim strDNS As String = String.Empty
        Dim strVirtualMachine As String
        strVirtualMachine = String.Empty
        Try
            ' An MSXML DOM parses each exchange item; async is turned off so loadXML finishes
            ' before selectSingleNode runs.
            vxd0 = CreateObject("Microsoft.XMLDOM")
            vxd0.async = False
            Dim strVersion As String
            strVersion = GetWindowsVersion(strHostName, strUserName, strPassword)
            If strVersion.StartsWith("6.0") Or strVersion.StartsWith("6.1") Then
                result = EstablishVirtualConnection(strHostName, strUserName, strPassword, objMSManagementScope)
            Else
                result = EstablishVirtualV2Connection(strHostName, strUserName, strPassword, objMSManagementScope)
            End If
            If result Then
                strVirtualMachine = VirtualMachineGUID(vmName, objMSManagementScope)
                If Not String.IsNullOrEmpty(strVirtualMachine) Then
                    ' Reads the VM's KVP exchange component, whose intrinsic items carry values
                    ' reported by the guest.
                    oReq = New System.Management.ObjectQuery("SELECT * FROM Msvm_KvpExchangeComponent Where SystemName='" & strVirtualMachine & "'")
                    Dim oReqs As Management.ManagementObjectSearcher = New Management.ManagementObjectSearcher(objMSManagementScope, oReq)
                    Dim oRes As Management.ManagementObjectCollection = oReqs.Get()

                    For Each oRe As Management.ManagementObject In oRes
                        ' GuestIntrinsicExchangeItems is an array of XML strings, each describing
                        ' one item with Name and Data properties.
                        nodeList = oRe("GuestIntrinsicExchangeItems")

                        For Each node In nodeList
                            vxd0.loadXML(node)

                            ' An item matches when its Name property value is
                            ' FullyQualifiedDomainName; only then is its Data value read.
                            nodes0 = "/INSTANCE/PROPERTY[@NAME='Name']/VALUE[child:text() = 'FullyQualifiedDomainName']"
                            mo = vxd0.selectSingleNode(nodes0)

                            If Not (mo Is Nothing) Then
                                nodes0 = "/INSTANCE/PROPERTY[@NAME='Data']/VALUE/child:text()"
                                mo = vxd0.selectSingleNode(nodes0)
                                strDNS = mo.Text
                                ' Exit For leaves only the inner loop; if another component also
                                ' holds a match, its value replaces the earlier one.
                                Exit For
                            End If
                        Next
                    Next
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "DataCom-mFunctions", "GetVirtualSystemDNS")
        End Try
        ' An empty string means the VM, the component or the FQDN item was not found, or an error
        ' occurred.
        GetVirtualSystemDNS = strDNS
    End Function

#End Region

#Region "GetVirtualMachineIPAddress"


    ''' <summary>
    ''' Get IP address of vm
    ''' </summary>
    ''' <param name="vmName"></param>
    ''' <param name="strHostName"></param>
    ''' <param name="strUserName"></param>
    ''' <param name="strPassword"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetVMIPAddress(ByVal vmName As String, ByVal strHostName As String, ByVal strUserName As String, ByVal strPassword As String) As String
        Dim vxd0 As Object
        Dim node As Object
        Dim nodes0 As Object
        Dim nodeList As Object
        Dim mo As Object
        Dim oReq As Object
        Dim objMSManagementScope As Management.ManagementScope = Nothing
        Dim result As Boolean
        Dim strIPAdress As String = String.Empty
        Dim strVirtualMachine As String
        strVirtualMachine = String.Empty
        Try
            vxd0 = CreateObject("Microsoft.XMLDOM")
            vxd0.async = False
            Dim strVersion As String = String.Empty
            strVersion = GetWindowsVersion(strHostName, strUserName, strPassword)
            If strVersion.StartsWith("6.0") Or strVersion.StartsWith("6.1") Then
                result = EstablishVirtualConnection(strHostName, strUserName, strPassword, objMSManagementScope)
            Else
                result = EstablishVirtualV2Connection(strHostName, strUserName, strPassword, objMSManagementScope)
            End If
            If result Then
                strVirtualMachine = VirtualMachineGUID(vmName, objMSManagementScope)
                If Not String.IsNullOrEmpty(strVirtualMachine) Then
                    oReq = New System.Management.ObjectQuery("SELECT * FROM Msvm_KvpExchangeComponent Where SystemName='" & strVirtualMachine & "'")
                    Dim oReqs As Management.ManagementObjectSearcher = New Management.ManagementObjectSearcher(objMSManagementScope, oReq)
                    Dim oRes As Management.ManagementObjectCollection = oReqs.Get()

                    For Each oRe As Management.ManagementObject In oRes
                        nodeList = oRe("GuestIntrinsicExchangeItems")

                        ' Every item is tested for both the IPv4 and the IPv6 name, so both kinds
                        ' of address are collected in the order the items come.
                        For Each node In nodeList
                            vxd0.loadXML(node)

                            nodes0 = "/INSTANCE/PROPERTY[@NAME='Name']/VALUE[child:text() = 'NetworkAddressIPv4']"
                            mo = vxd0.selectSingleNode(nodes0)

                            If Not (mo Is Nothing) Then
                                nodes0 = "/INSTANCE/PROPERTY[@NAME='Data']/VALUE/child:text()"
                                mo = vxd0.selectSingleNode(nodes0)
                                ' A separator is added only when text is already collected and the
                                ' new text is not blank; an IPv4 value A followed by an IPv6 value
                                ' B gives "A, B", and a blank IPv6 value leaves "A".
                                If Not String.IsNullOrWhiteSpace(strIPAdress) And Not String.IsNullOrWhiteSpace(mo.Text) Then
                                    strIPAdress += ", "
                                End If
                                ' The Data text is appended as the guest reported it, without
                                ' splitting or checking it.
                                strIPAdress += mo.Text
                            End If

                            nodes0 = "/INSTANCE/PROPERTY[@NAME='Name']/VALUE[child:text() = 'NetworkAddressIPv6']"
                            mo = vxd0.selectSingleNode(nodes0)

                            If Not (mo Is Nothing) Then
                                nodes0 = "/INSTANCE/PROPERTY[@NAME='Data']/VALUE/child:text()"
                                mo = vxd0.selectSingleNode(nodes0)
                                If Not String.IsNullOrWhiteSpace(strIPAdress) And Not String.IsNullOrWhiteSpace(mo.Text) Then
                                    strIPAdress += ", "
                                End If
                                strIPAdress += mo.Text
                            End If
                        Next
                    Next
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "DataCom-mFunctions", "GetVMIPAddress")
        End Try
        ' An empty string means no address item was found or an error occurred.
        GetVMIPAddress = strIPAdress
    End Function

#End Region

#Region "VirtualMachineSnapshotEoot"


    ''' <summary>
    ''' Get snapshot root
    ''' </summary>
    ''' <param name="strVMName"></param>
    ''' <param name="msc"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function VirtualMachineSnapshotEoot(ByVal strVMName As String, ByVal msc As System.Management.ManagementScope) As String
        Dim strVMGuid As String = String.Empty
        Dim vmCollection As Management.ManagementObjectCollection
        Dim query0 As Management.ObjectQuery
        Try
            ' The display name is escaped for WQL the same way as in GetVMState before the exact
            ' ElementName match.
            query0 = New Management.ObjectQuery("SELECT * FROM Msvm_ComputerSystem Where ElementName='" & strVMName.Replace("\", "\\").Replace("'", "\'") & "'")
            Dim mos0 As New Management.ManagementObjectSearcher(msc, query0)
            vmCollection = mos0.Get()

            For Each mo0 As Management.ManagementObject In vmCollection
                ' With several VMs sharing the name, the Name of the last one returned is kept;
                ' with none, an empty string is returned.
                strVMGuid = mo0.GetPropertyValue("Name").ToString()
            Next
        Catch ex As Exception
            ' Errors here are logged under the label VirtualMachineGUID.
            WriteToLog(Err.Number, Err.Description, "DataCom-mFunctions", "VirtualMachineGUID")
        End Try

        VirtualMachineSnapshotEoot = strVMGuid
    End Function

#End Region


#Region "GetVMIntegerationServices"

    ''' <summary>
    ''' Get the Servcies status of vm
    ''' </summary>
    ''' <param name="strComp"></param>
    ''' <param name="strVMName"></param>
    ''' <param name="strUser"></param>
    ''' <param name="strPwd"></param>
    ''' <param name="strOSShutDown"></param>
    ''' <param name="TimeSynchronization"></param>
    ''' <param name="DataExchange"></param>
    ''' <param name="Heartbeat"></param>
    ''' <param name="Backup"></param>
    ''' <remarks></remarks>
    Public Sub GetVMIntegerationServices(ByVal strComp As String, ByVal strVMName As String, ByVal strUser As String, ByVal strPwd As String, ByRef strOSShutDown As String, ByRef TimeSynchronization As String, ByRef DataExchange As String, ByRef Heartbeat As String, ByRef Backup As String)

        Dim result As Boolean
        Dim objMSManagementScope As Management.ManagementScope = Nothing
        Dim strVMSystem As String = String.Empty
        Dim strElement As String = String.Empty

        Try
            Dim version As String = String.Empty
            ' The host version picks the namespace before the VM identifier is resolved.
            version = GetWindowsVersion(strComp, strUser, strPwd)
            If version.StartsWith("6.0") Or version.StartsWith("6.1") Then
                result = EstablishVirtualConnection(strComp, strUser, strPwd, objMSManagementScope)
            Else
                result = EstablishVirtualV2Connection(strComp, strUser, strPwd, objMSManagementScope)
            End If

            If result Then
                strVMSystem = VirtualMachineGUID(strVMName, objMSManagementScope)

                If Not String.IsNullOrEmpty(strVMSystem) Then
                    ' Each service is a separate query on its own component class, filtered by the
                    ' VM identifier; a VM without that component yields an empty string for it.
                    strOSShutDown = GetIntegerationSeriviceState(objMSManagementScope, "Msvm_ShutdownComponent", strVMSystem)
                    TimeSynchronization = GetIntegerationSeriviceState(objMSManagementScope, "Msvm_TimeSyncComponent", strVMSystem)
                    DataExchange = GetIntegerationSeriviceState(objMSManagementScope, "Msvm_KvpExchangeComponent", strVMSystem)
                    Heartbeat = GetIntegerationSeriviceState(objMSManagementScope, "Msvm_HeartbeatComponent", strVMSystem)
                    Backup = GetIntegerationSeriviceState(objMSManagementScope, "Msvm_VssComponent ", strVMSystem)
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "DataCom-mFunctions", "GetVMProcessorInfo")
        Finally
            ' Only locals are cleared; the ByRef outputs keep whatever was set before.
            objMSManagementScope = Nothing
            strVMSystem = Nothing
            strElement = Nothing
        End Try
    End Sub

#End Region

#Region "Get GetIntegerationSeriviceState"

    ''' <summary>
    ''' Get the service status of vm
    ''' </summary>
    ''' <param name="msc"></param>
    ''' <param name="ManagementClass"></param>
    ''' <param name="GUID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetIntegerationSeriviceState(ByVal msc As System.Management.ManagementScope, ByVal ManagementClass As String, ByVal GUID As String) As String
        Dim strName As String = String.Empty
        Dim vmCollection As Management.ManagementObjectCollection
        Dim query0 As Management.ObjectQuery
        Try
            ' The class name and identifier are placed in the query as given, e.g. "SELECT * FROM
            ' Msvm_HeartbeatComponent Where SystemName='<id>'".
            query0 = New Management.ObjectQuery("SELECT * FROM " & ManagementClass & " Where SystemName='" & GUID & "'")
            Dim mos0 As New Management.ManagementObjectSearcher(msc, query0)
            vmCollection = mos0.Get()

            For Each mo0 As Management.ManagementObject In vmCollection
                ' EnabledState is converted to UInt16 for the lookup; with several instances, the
                ' text for the last one is kept.
                strName = GetIntegerationSeriviceStatus(mo0.GetPropertyValue("EnabledState"))
            Next
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "DataCom-mFunctions", "GetIntegerationSeriviceState")
        End Try

        ' An empty string is returned when no instance matched or the query failed.
        GetIntegerationSeriviceState = strName
    End Function

#End Region

#Region "Get GetIntegerationSeriviceStatus"

    ''' <summary>
    ''' Get the service status of vm
    ''' </summary>
    ''' <param name="State"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetIntegerationSeriviceStatus(ByVal State As UInt16) As String
        ' Only an exact value from 0 to 10 gets its own text; for example 6 gives "Enabled but
        ' Offline".
        Dim strState As String = String.Empty
        If State = 0 Then
            strState = "Unknown"
        ElseIf State = 1 Then
            strState = "Other"
        ElseIf State = 2 Then
            strState = "Enabled"
        ElseIf State = 3 Then
            strState = "Disabled"
        ElseIf State = 4 Then
            strState = "Shutting Down"
        ElseIf State = 5 Then
            strState = "Not Applicable"
        ElseIf State = 6 Then
            strState = "Enabled but Offline"
        ElseIf State = 7 Then
            strState = "In Test"
        ElseIf State = 8 Then
            strState = "Deferred"
        ElseIf State = 9 Then
            strState = "Quiesce"
        ElseIf State = 10 Then
            strState = "Starting"
        ElseIf State >= 11 And State <= 32767 Then
            strState = "Reserved"
        ElseIf State >= 32768 Then
            strState = "Reserved"
        End If
        ' Every UInt16 value has a branch above; 11 and up are reported as Reserved.
        GetIntegerationSeriviceStatus = strState
    End Function

#End Region

#Region "WMIDateToString"

    ''' <summary>
    ''' convert wmi date to string format
    ''' </summary>
    ''' <param name="dtmDate"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function WMIDateToString(ByVal dtmDate As Object) As Date
        ' Despite the name, the result is a Date; the input is expected as a WMI DMTF datetime
        ' string, which ManagementDateTimeConverter parses.
        Dim strDate As Date
        Try
            ' The Object argument is converted to String for the blank check; Nothing or blank
            ' input yields the sentinel date below without any parse attempt.
            If Not String.IsNullOrWhiteSpace(dtmDate) Then
                strDate = Management.ManagementDateTimeConverter.ToDateTime(dtmDate)
            Else
                strDate = #1/1/1601#
            End If
        Catch ex As Exception
            ' A value that cannot be parsed also yields the sentinel, so callers can tell a
            ' missing or bad time from a real one.
            strDate = #1/1/1601#
            WriteToLog(Err.Number, Err.Description, "DataCom-mFunctions", "WMIDateToString")
        End Try
        Return strDate
    End Function

#End Region

#Region "GetCurrentUsers"

    ''' <summary>
    ''' Get the connected user details of the vm
    ''' </summary>
    ''' <param name="strVmName"></param>
    ''' <param name="mstrUserName"></param>
    ''' <param name="mstrPassword"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetCurrentUsers(ByVal strVmName As String,
                                    ByVal mstrUserName As String,
                                    ByVal mstrPassword As String) As Dictionary(Of String, LoggedOnUsersDetails)

        Dim UserDetails As LoggedOnUsersDetails = Nothing
        Dim dictUserDetails As Dictionary(Of String, LoggedOnUsersDetails) = Nothing
        Dim query As Management.ObjectQuery = Nothing
        Dim searcher As Management.ManagementObjectSearcher = Nothing
        Dim processes As Management.ManagementObjectCollection = Nothing
        Dim relatedProcesses As Management.ManagementObjectCollection = Nothing
        Dim objOwner As Management.ManagementBaseObject = Nothing
        Dim strLogonId As String = Nothing
        Dim dtStartTime As DateTime
        UserDetails = Nothing
        dictUserDetails = New Dictionary(Of String, LoggedOnUsersDetails)
        Try
            Dim ms As Management.ManagementScope = Nothing
            ' The VM name is used as a network host name, so the guest itself must answer WMI on
            ' root\cimv2.
            ms = New Management.ManagementScope("\\" & strVmName & "\root\cimv2")
            ' Credentials are applied only when both are supplied and the target is not this
            ' machine, compared case-insensitively.
            If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not strVmName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                ms.Options.Username = mstrUserName
                ms.Options.Password = mstrPassword
            End If
            ms.Connect()
            If ms.IsConnected Then
                ' Only sessions whose LogonType is 2 or 10 are read.
                query = New Management.ObjectQuery("Select LogonType, LogonId, StartTime, AuthenticationPackage from Win32_LogonSession Where (LogonType = 2 OR LogonType = 10)")
                searcher = New Management.ManagementObjectSearcher(ms, query)
                processes = searcher.Get()
                If processes.Count > 0 Then
                    For Each proc As Management.ManagementObject In processes
                        strLogonId = proc.GetPropertyValue("LogonId")
                        ' StartTime arrives as a DMTF string and is converted to a DateTime used
                        ' as the dictionary key below.
                        dtStartTime = Management.ManagementDateTimeConverter.ToDateTime(proc.GetPropertyValue("StartTime"))
                        ' GetRelated returns the Win32_Process instances associated with this
                        ' logon session.
                        relatedProcesses = proc.GetRelated("Win32_Process")
                        If relatedProcesses.Count > 0 Then
                            ' Select runs before Where, so GetOwner is invoked for every related
                            ' process; only rows whose name is explorer.exe are kept.
                            Dim procInstances As Object = From processInstance As Management.ManagementObject In relatedProcesses
                                                          Select processName = processInstance.Properties("Name").Value,
                                                                 userNameObj = processInstance.InvokeMethod("GetOwner", Nothing, Nothing)
                                                          Where processName = "explorer.exe"

                            For Each instance As Object In procInstances
                                UserDetails = New LoggedOnUsersDetails()
                                UserDetails.sessionStartTime = dtStartTime
                                objOwner = instance.userNameObj
                                ' The owner is written as Domain\User from the properties GetOwner
                                ' returns.
                                UserDetails.userName = objOwner.GetPropertyValue("Domain") & "\" & objOwner.GetPropertyValue("User")
                                ' The key is the session start time as text; a second explorer.exe
                                ' in the same session, or another session started in the same
                                ' second, is skipped, and the first entry stays.
                                If Not dictUserDetails.ContainsKey(dtStartTime.ToString()) Then
                                    dictUserDetails.Add(dtStartTime.ToString(), UserDetails)
                                End If
                                objOwner = Nothing
                                UserDetails = Nothing
                            Next
                            procInstances = Nothing
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            ' A failure part-way through returns the users already collected.
            WriteToLog(Err.Number, Err.Description, "DataCom-mFunctions", "GetCurrentUsers")
        End Try
        GetCurrentUsers = dictUserDetails
    End Function

#End Region
#Region "GetReplicationHealth"

    ''' <summary>
    ''' Get Replication Health of vm
    ''' </summary>
    ''' <param name="strComp"></param>
    ''' <param name="strVMName"></param>
    ''' <param name="strUser"></param>
    ''' <param name="strPwd"></param>
    ''' <param name="repHealth"></param>
    ''' <remarks></remarks>
    Public Sub GetReplicationHealth(ByVal strComp As String, ByVal strVMName As String, ByVal strUser As String, ByVal strPwd As String, ByRef repHealth As String)
        Dim strVMSystem As String = String.Empty
        Dim objMSManagementScope As Management.ManagementScope = Nothing
        Dim vmCollection As Management.ManagementObjectCollection

        Dim query0 As Management.ObjectQuery
        Dim mo0 As Management.ManagementObject
        Try
            ' The v2 namespace is used here without checking the host version.
            If EstablishVirtualV2Connection(strComp, strUser, strPwd, objMSManagementScope) Then
                ' The identifier only acts as an existence check; the query below matches on the
                ' escaped display name again.
                strVMSystem = VirtualMachineGUID(strVMName, objMSManagementScope)
                If Not String.IsNullOrEmpty(strVMSystem) Then
                    query0 = New Management.ObjectQuery("SELECT * FROM Msvm_ComputerSystem Where ElementName='" & strVMName.Replace("\", "\\").Replace("'", "\'") & "'")
                    Dim mos0 As New Management.ManagementObjectSearcher(objMSManagementScope, query0)
                    vmCollection = mos0.Get()

                    For Each mo0 In vmCollection
                        ' The raw number is cast to ReplicationHealth, so 2 prints as "Warning"; a
                        ' value not defined in the enum prints as its digits. With several
                        ' matches, the last one wins.
                        Dim intReplicationHealth As ReplicationHealth = mo0.GetPropertyValue("ReplicationHealth")
                        repHealth = intReplicationHealth.ToString()
                    Next
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "DataCom-mFunctions", "GetReplicationHealth")
        End Try
    End Sub

#End Region
#Region "GetReplicationInfo"


    ''' <summary>
    ''' Get Replication details of vm
    ''' </summary>
    ''' <param name="strComp"></param>
    ''' <param name="strVMName"></param>
    ''' <param name="strUser"></param>
    ''' <param name="strPwd"></param>
    ''' <param name="repState"></param>
    ''' <param name="repHealth"></param>
    ''' <param name="repMode"></param>
    ''' <param name="LastRepTime"></param>
    ''' <remarks></remarks>
    Public Sub GetReplicationInfo(ByVal strComp As String, ByVal strVMName As String, ByVal strUser As String, ByVal strPwd As String, ByRef repState As String, ByRef repHealth As String, ByRef repMode As String, ByRef LastRepTime As String)
        Dim strVMSystem As String = String.Empty
        Dim objMSManagementScope As Management.ManagementScope = Nothing
        Dim vmCollection As Management.ManagementObjectCollection

        Dim query0 As Management.ObjectQuery
        Dim mo0 As Management.ManagementObject
        Try
            ' Like GetReplicationHealth, this needs the v2 namespace and a resolved VM identifier
            ' before reading anything.
            If EstablishVirtualV2Connection(strComp, strUser, strPwd, objMSManagementScope) Then
                strVMSystem = VirtualMachineGUID(strVMName, objMSManagementScope)
                If Not String.IsNullOrEmpty(strVMSystem) Then
                    query0 = New Management.ObjectQuery("SELECT * FROM Msvm_ComputerSystem Where ElementName='" & strVMName.Replace("\", "\\").Replace("'", "\'") & "'")
                    Dim mos0 As New Management.ManagementObjectSearcher(objMSManagementScope, query0)
                    vmCollection = mos0.Get()

                    For Each mo0 In vmCollection
                        ' Each raw value is cast to its enum for the name, e.g. ReplicationState 3
                        ' gives "Replicating" and ReplicationMode 1 gives "Primary".
                        Dim intReplicationState As ReplicationState = mo0.GetPropertyValue("ReplicationState")
                        repState = intReplicationState.ToString()
                        Dim intReplicationHealth As ReplicationHealth = mo0.GetPropertyValue("ReplicationHealth")
                        repHealth = intReplicationHealth.ToString()
                        Dim intReplicationMode As ReplicationMode = mo0.GetPropertyValue("ReplicationMode")
                        repMode = intReplicationMode.ToString()
                        ' A blank LastReplicationTime gives ""; otherwise the Date from
                        ' WMIDateToString is turned into text in the current culture, and an
                        ' unparseable value shows as the sentinel date.
                        If Not String.IsNullOrWhiteSpace(mo0.GetPropertyValue("LastReplicationTime")) Then
                            LastRepTime = WMIDateToString(mo0.GetPropertyValue("LastReplicationTime"))
                        Else
                            LastRepTime = ""
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "DataCom-mFunctions", "GetReplicationInfo")
        End Try
    End Sub

#End Region
#Region "GetReplicationSettings"


    ''' <summary>
    ''' Get replication setting of vm
    ''' </summary>
    ''' <param name="strComp"></param>
    ''' <param name="strVMName"></param>
    ''' <param name="strUser"></param>
    ''' <param name="strPwd"></param>
    ''' <param name="PrimaryServer"></param>
    ''' <param name="ReplicaServer"></param>
    ''' <remarks></remarks>
    Public Sub GetReplicationSettings(ByVal strComp As String, ByVal strVMName As String, ByVal strUser As String, ByVal strPwd As String, ByRef PrimaryServer As String, ByRef ReplicaServer As String)
        Dim objMSManagementScope As Management.ManagementScope = Nothing
        Dim vmCollection As Management.ManagementObjectCollection
        Dim query0 As Management.ObjectQuery
        Dim mo0 As Management.ManagementObject
        Try
            If EstablishVirtualV2Connection(strComp, strUser, strPwd, objMSManagementScope) Then
                ' The replication settings are matched on the escaped VM display name, with no
                ' identifier lookup first.
                query0 = New Management.ObjectQuery("SELECT * FROM Msvm_ReplicationSettingData Where ElementName='" & strVMName.Replace("\", "\\").Replace("'", "\'") & "'")
                Dim mos0 As New Management.ManagementObjectSearcher(objMSManagementScope, query0)
                vmCollection = mos0.Get()

                For Each mo0 In vmCollection
                    ' With several matching instances, the last one's host names are kept; with
                    ' none, both outputs keep the caller's values.
                    PrimaryServer = mo0.GetPropertyValue("PrimaryHostSystem")
                    ReplicaServer = mo0.GetPropertyValue("RecoveryHostSystem")
                Next
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "DataCom-mFunctions", "GetReplicationSettings")
        End Try
    End Sub

#End Region

#Region "CheckOSInfo"


    ''' <summary>
    ''' Version of the host
    ''' </summary>
    ''' <param name="strHostName"></param>
    ''' <param name="strUserName"></param>
    ''' <param name="strPassword"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetWindowsVersion(ByVal strHostName As String,
                                      ByVal strUserName As String,
                                      ByVal strPassword As String) As String

        ' Declare variables
        Dim objWMIConnection As Object = Nothing
        ' Filled by WMIOpenObjectEx only when the connect fails.
        Dim objErrorInfo As Object = Nothing
        Dim objResults As Object
        Dim objItem As Object
        Dim strWindowsVersion As String
        Dim strOSCaption As String

        ' Initialize variable
        objResults = Nothing
        strWindowsVersion = String.Empty
        strOSCaption = String.Empty
        Try
            ' Verify a connection to the target machine is possible, otherwise
            ' log error and pass Not Responding flag
            If WMIOpenObjectEx(strHostName, "root\cimv2", strUserName, strPassword, objWMIConnection, objErrorInfo) Then

                ' enumerate objects
                objResults = objWMIConnection.ExecQuery("SELECT * FROM Win32_OperatingSystem")

                ' Check if works

                If Not objResults Is Nothing Then

                    ' Work through each instance
                    If objResults.Count > 0 Then
                        ' Every Win32_OperatingSystem instance is visited, and the last one's
                        ' Version is what the function returns.
                        For Each objItem In objResults
                            strWindowsVersion = Nothing
                            ' Err is cleared before each property read, so the Err.Number test
                            ' after it reflects only that read.
                            Err.Clear()
                            If Not IsDBNull(objItem.Version) Then
                                strWindowsVersion = objItem.Version
                            End If
                            If Err.Number Then WriteToLog(Err.Number, Err.Description, "DataCom-mFunctions", "GetOSInfo-Version")

                            strOSCaption = Nothing
                            Err.Clear()

                            If Not IsDBNull(objItem.Caption) Then
                                strOSCaption = objItem.Caption
                            End If
                            If Err.Number Then WriteToLog(Err.Number, Err.Description, "DataCom-mFunctions", "GetOSInfo-Operating System")
                        Next objItem

                    Else
                        ' No instance writes an event log entry
                        WriteToLog(-1, "No Operating System information available or WMI returned an error.", "DataCom-mFunctions", "GetWindowsVersion")
                    End If
                End If
            Else
                ' On a failed connect, and when no locator could be created, objErrorInfo holds
                ' the two-element error array filled by WMIOpenObjectEx.
                If Not IsNothing(objErrorInfo) Then
                    WriteToLog(objErrorInfo(0), objErrorInfo(1) & vbTab & "Connect to computer", "DataCom-mFunctions", "GetWindowsVersion")
                End If

            End If


        Catch ex As Exception

            WriteToLog(Err.Number, strHostName & Space(3) & ex.Message, "DataCom-mFunctions", "GetWindowsVersion")
        Finally
            objWMIConnection = Nothing
            objErrorInfo = Nothing
            objResults = Nothing

        End Try
        ' The result is an empty string when the connect fails, no instance exists or an exception
        ' occurs; callers then take the v2 branch, since an empty string starts with neither "6.0"
        ' nor "6.1".
        GetWindowsVersion = strWindowsVersion

    End Function

#End Region

#Region "Connect to WMI"


    ''' <summary>
    ''' Function connects to a WMI service and return object to a connected service
    ''' </summary>
    ''' <param name="strHostName"> Name of computer whom service we connect to</param>
    ''' <param name="strWMINameSpace">Namespace of WML service</param>
    ''' <param name="strUserName">Provate name</param>
    ''' <param name="strPassword">Private password</param>
    ''' <param name="objBindedObjectReference">Object reference</param>
    ''' <param name="varErrorInfo">Error information</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function WMIOpenObjectEx(ByVal strHostName As String,
                                    ByVal strWMINameSpace As String,
                                    ByVal strUserName As String,
                                    ByVal strPassword As String,
                                    ByRef objBindedObjectReference As Object,
                                    ByRef varErrorInfo As Object) As Boolean

        ' Disable error checking
        On Error Resume Next

        ' Declare variables
        Dim lngErrNumber As Integer
        Dim strErrDescrtiption As String
        ' A late-bound WMI scripting locator; ConnectServer on it returns the bound service
        ' object.
        Dim objSWbemLocator As Object

        ' Initialize variables
        WMIOpenObjectEx = True

        ' The result starts as True and turns False when no locator can be created, or when an
        ' error is still set after the connect and its retry. Callers must check both the return
        ' value and whether the bound reference is set.
        objSWbemLocator = CreateObject("WbemScripting.SWbemLocator")
        If Not objSWbemLocator Is Nothing Then
            Err.Clear()

            ' Credentials are passed only when both are non-empty; otherwise the connection uses
            ' the current process identity.
            If Not String.IsNullOrEmpty(strUserName) And Not String.IsNullOrEmpty(strPassword) Then
                objBindedObjectReference = objSWbemLocator.ConnectServer(strHostName, strWMINameSpace, strUserName, strPassword)
            Else
                objBindedObjectReference = objSWbemLocator.ConnectServer(strHostName, strWMINameSpace)
            End If

            ' Credentials are not accepted for a local connection
            If Err.Number = &H80041064 Then
                ' Retry with simpler connectivity rules
                Err.Clear()
                ' Leaving out the server argument connects to the local computer, here with empty
                ' credentials.
                objBindedObjectReference = objSWbemLocator.ConnectServer(, strWMINameSpace, "", "")

            End If

            ' determine success or failure of the above
            If Err.Number Then

                ' Return error information to a passed referenced variant array
                lngErrNumber = Err.Number
                strErrDescrtiption = Err.Description
                ' The array is built only on failure; after a successful connect, varErrorInfo
                ' keeps the caller's value.
                varErrorInfo = New Object(1) {}

                ' Slot 0 holds Err.Number and slot 1 the Err description. GetWindowsVersion reads
                ' both slots when it logs a failed connect.
                varErrorInfo(0) = lngErrNumber
                varErrorInfo(1) = strErrDescrtiption
                WMIOpenObjectEx = False
            End If

            ' Use impersonation on the connected service
            If Not objBindedObjectReference Is Nothing Then
                objBindedObjectReference.Security_.ImpersonationLevel = 3 'wbemImpersonationLevelImpersonate
            End If
        Else
            ' When the locator cannot be created, the error from CreateObject is returned in the
            ' same two-slot layout.
            varErrorInfo = New Object(1) {}
            varErrorInfo(0) = Err.Number
            varErrorInfo(1) = Err.Description
            WMIOpenObjectEx = False
        End If

    End Function
#End Region

#Region "IsHostingComputerSystem"
    ''' <summary>
    ''' Decides whether the named computer is a Hyper-V host by asking its virtualization namespace
    ''' for a Msvm_ComputerSystem whose ElementName is the computer name and whose Caption is
    ''' "Hosting Computer System"; any failure, such as a missing namespace, yields False.
    ''' </summary>
    Public Function IsHostingComputerSystem(ByVal strComputerName As String, ByVal strUserName As String, ByVal strPassword As String, Optional ByVal strDomainName As String = "") As Boolean
        Dim result As Boolean = False
        Dim mp As System.Management.ManagementPath = Nothing
        Dim ms0 As System.Management.ManagementScope = Nothing
        Try
            ' Stored domain credentials are looked up only when both credential strings are blank
            ' and a domain name is given.
            If String.IsNullOrWhiteSpace(strUserName) And String.IsNullOrWhiteSpace(strPassword) Then
                If Not String.IsNullOrWhiteSpace(strDomainName) Then
                    ADConnectionManager.GetUserNamePasswordForDomain(strDomainName, strUserName, strPassword)
                End If
            End If

            Dim co As New System.Management.ConnectionOptions()
            co.Username = strUserName
            co.Password = strPassword

            Dim query0 As Management.ObjectQuery
            Dim vmCollection As Management.ManagementObjectCollection
            ' The version picks root\virtualization or its v2 namespace, and the credentials are
            ' attached only on the remote branch.
            Dim version As String = GetWindowsVersion(strComputerName, strUserName, strPassword)
            ' This machine's name, in any case, decides whether credentials are left out.
            If String.Equals(strComputerName, System.Environment.MachineName, StringComparison.OrdinalIgnoreCase) Then
                If (version.StartsWith("6.0") Or version.StartsWith("6.1")) Then
                    ms0 = New Management.ManagementScope("\\" & strComputerName & "\root\virtualization")
                Else
                    ms0 = New Management.ManagementScope("\\" & strComputerName & "\root\virtualization\v2")
                End If
            Else
                If (version.StartsWith("6.0") Or version.StartsWith("6.1")) Then
                    mp = New Management.ManagementPath("\\" & strComputerName & "\root\virtualization")
                    ms0 = New Management.ManagementScope(mp, co)
                Else
                    mp = New Management.ManagementPath("\\" & strComputerName & "\root\virtualization\v2")
                    ms0 = New Management.ManagementScope(mp, co)
                End If
            End If
            ms0.Connect()

            ' The host's own entry carries the computer name as its ElementName.
            query0 = New Management.ObjectQuery("SELECT * FROM Msvm_ComputerSystem Where ElementName='" & strComputerName & "'")

            Dim mos0 As New Management.ManagementObjectSearcher(ms0, query0)
            vmCollection = mos0.Get()

            For Each mo0 As Management.ManagementObject In vmCollection
                ' The first instance with that caption returns True at once.
                If mo0("Caption") = "Hosting Computer System" Then
                    Return True
                End If
            Next
        Catch ex As Exception
            ' Exceptions give False without anything being logged.
            result = False
        End Try
        Return result
    End Function
#End Region

#Region "GetVMHardDiskInfo"
    ''' <summary>
    ''' Get hard drive information of the vm
    ''' </summary>
    ''' <param name="strVMName"></param>
    ''' <param name="msc"></param>
    ''' <param name="strHardDiskName"></param>
    ''' <param name="Format"></param>
    ''' <param name="strType"></param>
    ''' <param name="Location"></param>
    ''' <param name="Size"></param>
    ''' <param name="ParentPath"></param>
    ''' <remarks></remarks>
    Public Sub GetVMHardDiskInfo(ByVal strVMName As String, ByVal msc As System.Management.ManagementScope, ByRef strHardDiskName As String, ByRef Format As String, ByRef strType As String, ByRef Location As String, ByRef Size As Long, ByRef ParentPath As String)
        Dim strVMsystem As String = String.Empty
        Dim vmCollection As Management.ManagementObjectCollection
        Dim query0 As Management.ObjectQuery
        Try
            ' The caller supplies an already connected scope; the VM name is resolved within it.
            strVMsystem = VirtualMachineGUID(strVMName, msc)

            If Not String.IsNullOrEmpty(strVMsystem) Then
                ' Lists the VM's virtual hard disk info entries by identifier.
                query0 = New Management.ObjectQuery("SELECT * FROM Msvm_VirtualHardDiskInfo Where SystemName='" & strVMsystem & "'")
                Dim mos0 As New Management.ManagementObjectSearcher(msc, query0)
                vmCollection = mos0.Get()

                ' Every disk overwrites the ByRef outputs, so with several disks the last one
                ' returned is reported.
                For Each mo0 As Management.ManagementObject In vmCollection
                    Location = mo0.GetPropertyValue("Path")
                    ' The name is the text after the last backslash, e.g. D:\VMs\a.vhd gives
                    ' a.vhd; a path with no backslash gives LastIndexOf -1, so the whole path is
                    ' kept.
                    strHardDiskName = Location.Substring(Location.LastIndexOf("\") + 1)
                    ' Format is always "VHD", whatever the file's extension.
                    Format = "VHD"
                    ' FileSize is turned into text and then converted implicitly to Long for the
                    ' ByRef output.
                    Size = mo0.GetPropertyValue("FileSize").ToString()

                    ' Type is cast to VirtualHardDiskType, so 2, 3 and 4 print as Fixed, Dynamic
                    ' and Differencing, and other values print as digits.
                    Dim type As VirtualHardDiskType = mo0.GetPropertyValue("Type")
                    strType = type.ToString()
                    ParentPath = mo0.GetPropertyValue("ParentPath")
                Next
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "DataCom-mFunctions", "GetVMProcessorInfo")
        Finally
        End Try
    End Sub

#End Region

#Region "Fetch content from vm"

    ''' <summary>
    ''' Fetch content from vm and store in monitor db
    ''' </summary>
    ''' <param name="DBName"></param>
    ''' <param name="TableName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function MoveContentToMonitorDB(ByVal DBName As String, ByVal TableName As String)
        Dim sqlConn As Object = Nothing
        Dim dtObj As DataTable
        Dim strConnectionString As String
        Dim strSQLQuery As String = String.Empty
        Dim sqlComm As SqlClient.SqlCommand = Nothing
        Dim sqlAdap As SqlClient.SqlDataAdapter = Nothing
        Dim strFolder As String = String.Empty

        Try
            ' For MDB, the monitor database path comes from CurrentPath("HyperVMonitor", True) and
            ' becomes the Jet data source; for SQL it stays an empty string.
            strFolder = IIf(ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB, mGlob.CurrentPath("HyperVMonitor", True), "")
            If (ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB) Then
                strConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & strFolder & ""
                ' In Jet SQL, DBName names a second database, so "insert into T select * from
                ' D.[T]" copies every row of table T from database D into the same-named table of
                ' the monitor database. Because of select *, the columns must line up by position.
                strSQLQuery = "insert into " & TableName & " select * from " & DBName & ".[" & TableName & "]"

                Dim myCom As OleDb.OleDbCommand = New OleDb.OleDbCommand()

                myCom.CommandText = strSQLQuery
                ' Using closes the OleDb connection even when ExecuteNonQuery throws.
                Using myConn As OleDb.OleDbConnection = New OleDb.OleDbConnection(strConnectionString)
                    myCom.Connection = myConn
                    myConn.Open()
                    myCom.ExecuteNonQuery()
                End Using

            ElseIf (ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.SQL) Then
                OpenSQLConnection(sqlConn, strFolder)
                sqlComm = New SqlClient.SqlCommand(strSQLQuery, sqlConn)
                sqlAdap = New SqlClient.SqlDataAdapter(sqlComm)
                dtObj = New DataTable()
                sqlAdap.Fill(dtObj)
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "DataCom-mFunctions", "MoveContentToMonitorDB")
        Finally
            ' The SQL objects are disposed when they were created; sqlConn is late-bound, so it is
            ' disposed only if it implements IDisposable.
            dtObj = Nothing
            If Not sqlAdap Is Nothing Then sqlAdap.Dispose()
            If Not sqlComm Is Nothing Then sqlComm.Dispose()
            If TypeOf sqlConn Is IDisposable Then CType(sqlConn, IDisposable).Dispose()
            sqlConn = Nothing
        End Try

    End Function


#End Region

#Region "Path permission"


    ''' <summary>
    ''' Get the permission of the file paths
    ''' </summary>
    ''' <param name="strSystemName"></param>
    ''' <param name="objR"></param>
    ''' <param name="permission"></param>
    ''' <param name="accesstype"></param>
    ''' <param name="username"></param>
    ''' <param name="IsInherited"></param>
    ''' <remarks></remarks>
    Public Sub GetPathPermissions(ByVal strSystemName As String, ByVal objR As FileSystemAccessRule, ByRef permission As String, ByRef accesstype As String, ByRef username As String, ByRef IsInherited As String)
        Dim objsidr As SecurityIdentifier
        Try
            ' The cast needs the rule to carry a SecurityIdentifier; any other identity type
            ' throws, and the Catch logs it with the outputs unchanged.
            objsidr = CType(objR.IdentityReference, SecurityIdentifier)
            ' TranslateAccountSid resolves the SID on strSystemName and fills username.
            TranslateAccountSid(objsidr, strSystemName, username, " ")
            If username = "Unknown Account" Then
                ' An unresolved account keeps its SID in the text, giving "Unknown Account(<SID
                ' string>)".
                username = "Unknown Account(" & objsidr.ToString & ")"
            End If

            ' GetRights first normalizes the raw value, and FileSystemRights.ToString then yields
            ' a name such as "Modify", or a comma-separated list of flag names.
            permission = GetRights(objR).ToString

            ' Both values are stored as text, e.g. "True" or "False", and "Allow" or "Deny".
            IsInherited = objR.IsInherited.ToString
            accesstype = objR.AccessControlType.ToString
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "DataCom-mFunctions", "GetPathPermissions")
        End Try
    End Sub

#End Region

#Region "GetRights"

    ''' <summary>
    ''' Get the rights of file
    ''' </summary>
    ''' <param name="objright"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetRights(ByVal objright As FileSystemAccessRule) As FileSystemRights
        Try
            ' Only the exact raw values below are replaced; for example 268435456 returns
            ' FullControl, and 270467583 or -535625281 return Modify. Any other value is returned
            ' unchanged.
            If objright.FileSystemRights = 268435456 Then
                Return FileSystemRights.FullControl
            ElseIf objright.FileSystemRights = -536805376 Then
                Return FileSystemRights.ReadData Or FileSystemRights.WriteData Or FileSystemRights.AppendData Or FileSystemRights.ReadExtendedAttributes Or
               FileSystemRights.WriteExtendedAttributes Or FileSystemRights.ExecuteFile Or FileSystemRights.ReadAttributes Or
               FileSystemRights.WriteAttributes Or FileSystemRights.Delete Or FileSystemRights.ReadPermissions Or FileSystemRights.Synchronize
            ElseIf objright.FileSystemRights = -1610612736 Then
                Return FileSystemRights.ReadData Or FileSystemRights.ReadExtendedAttributes Or
                FileSystemRights.ExecuteFile Or FileSystemRights.ReadAttributes Or FileSystemRights.ReadPermissions Or FileSystemRights.Synchronize
            ElseIf objright.FileSystemRights = 270467583 Or objright.FileSystemRights = -535625281 Then
                Return FileSystemRights.Modify
            End If
            Return objright.FileSystemRights
        Catch ex As Exception
            ' After a logged error, the function falls off its end and returns the default
            ' FileSystemRights value, 0.
            WriteToLog(Err.Number, Err.Description, "DataCom-mFunctions", "GetPermissionRights")
        End Try
    End Function

#End Region

#Region "Translate Account"


    ''' <summary>
    ''' Translate the account
    ''' </summary>
    ''' <param name="sid"></param>
    ''' <param name="systemname"></param>
    ''' <param name="username"></param>
    ''' <param name="Type"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function TranslateAccountSid(ByVal sid As SecurityIdentifier, ByVal systemname As String, ByRef username As String, ByRef Type As String) As String
        Dim slot As Long
        ' A 101-byte buffer receives the SID's binary form at offset 0, as GetBinaryForm writes
        ' it.
        Dim sidBytes(100) As Byte
        Dim R As Integer
        Dim sl As Long
        Dim SIDStr As String = ""
        sl = 0
        Dim nt As String
        Dim sdom As String = String.Empty
        nt = String.Empty
        Dim RDL As Integer = 0
        R = 0
        Try
            ' Cleared first, so an exception anywhere below returns an empty string rather than
            ' "Unknown Account".
            username = ""
            'Convert the SID to its binary form
            sid.GetBinaryForm(sidBytes, 0)

            'first call to LookupAccountSid with superblank buffer
            'to get right size for nt and sdom Then reinit them
            sl = LookupAccountSid(systemname, sidBytes, sdom, RDL, nt, R, slot)
            ' Each buffer is refilled with spaces, one character longer than the reported length,
            ' before the second call.
            sdom = StrDup(RDL + 1, " ") : nt = StrDup(R + 1, " ")

            'second call to get full domain and name
            sl = LookupAccountSid(systemname, sidBytes, sdom, RDL, nt, R, slot)
            ' Joins the two parts around a backslash. When the first part is empty and the second
            ' is X, the result is "\X"; the leading backslash makes the next step remove every
            ' backslash and trim, leaving "X". Both parts empty give "\", which becomes "" and so
            ' "Unknown Account".
            SIDStr = nt.Substring(0, R) & "\" & sdom.Substring(0, RDL)
            If SIDStr.StartsWith("\") Then
                SIDStr = Trim$(SIDStr.Replace("\", ""))
            End If
            If String.IsNullOrEmpty(SIDStr) Then
                username = "Unknown Account"
            Else
                username = SIDStr
            End If

        Catch e As Exception
            SIDStr = ""
        Finally
            sdom = Nothing
            nt = Nothing
        End Try
        ' The return value repeats the text placed in the ByRef username.
        Return username

    End Function

#End Region

#Region "Enums"

    ''' <summary>
    ''' Numeric Type values of Msvm_VirtualHardDiskInfo; GetVMHardDiskInfo casts the raw number to
    ''' this enum to print its name.
    ''' </summary>
    Public Enum VirtualHardDiskType
        Fixed = 2
        Dynamic = 3
        Differencing = 4
    End Enum

    ''' <summary>
    ''' GetReplicationInfo casts the raw ReplicationState to this enum for its name; a value outside
    ''' 0 to 14 prints as digits.
    ''' </summary>
    Public Enum ReplicationState
        Disabled = &H0
        Ready = &H1
        WaitingForIrCompletion = &H2
        Replicating = &H3
        PrimarySyncedReplicationComplete = &H4
        RecoveryRecovered = &H5
        RecoveryCommitted = &H6
        Suspended = &H7
        Critical = &H8
        WaitingForStartResynchronize = &H9
        Resynchronizing = &HA
        ResynchronizeSuspended = &HB
        RecoveryInProgress = &HC
        FailbackInProgress = &HD
        FailbackComplete = &HE
    End Enum

    ''' <summary>
    ''' GetReplicationInfo uses these names for ReplicationMode; an undefined value prints as its
    ''' number.
    ''' </summary>
    Public Enum ReplicationMode
        None = &H0
        Primary = &H1
        Recovery = &H2
        Replica = &H3
        ExtendedReplica = &H4
    End Enum

    ''' <summary>
    ''' Both GetReplicationHealth and GetReplicationInfo cast the raw ReplicationHealth to this
    ''' enum, so 0 to 3 print as names and other values as digits.
    ''' </summary>
    Public Enum ReplicationHealth
        NotApplicable = &H0
        Ok = &H1
        Warning = &H2
        Critical = &H3
    End Enum

#End Region
End Module
End Namespace
