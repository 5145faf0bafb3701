' Opens and closes ADO recordsets according to the configured backend database, fills tree nodes
' with a domain's domain controllers, copies a grid row into a list view, and appends error
' entries to a text log file. The recordset helpers act only when
' ADConnectionManager.BackEndDatabase is SQL. GetComputersInDomainOnlyDC builds on them for the
' SQL path and on the OpenConnection/OpenRecordSet family for the MDB path. Most routines route
' their failures into WriteToLog, which calls InitLog first so that a newly created log file
' starts with a header.
#Region "Imports"
Imports System.IO
Imports System.Xml.Serialization
Imports System.Runtime.InteropServices
Imports System.Security.Principal
Imports Microsoft.Win32
Imports System.Net.NetworkInformation
Imports Pelvera.Management.Hyper_V
Imports System.ComponentModel
Imports System.IO.Compression
Imports System.DirectoryServices
Imports Pelvera.Management
Imports System.Data.SqlClient
Imports Pelvera.Common.Utilities
Imports System.Runtime.Serialization.Formatters.Soap
Imports System.Management
Imports System.Windows.Forms
Imports Pelvera.Windows.Application
Imports VssUtilLib
Imports System.DirectoryServices.AccountManagement
Imports VsWebSP
#End Region

Partial Public Module mGlob

    ''' <summary>
    ''' Errors jump to ErrHnd, which logs and resumes at the statement after the failing one, so a
    ''' Close that fails still ends with the caller's variable cleared.
    ''' </summary>
    Public Sub CloseRecordsetEx(ByRef objRsSrc As Object)

        'Function to close the Recordset based on backend.

        On Error GoTo ErrHnd

        ' Only the SQL backend is closed here; for any other backend the reference
        ' is left untouched and still set.
        If ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then

            Err.Clear()

            If objRsSrc Is Nothing = False Then
                Err.Clear()

                ' A state of 1 is ADO's open state, so Close runs only on an open recordset and a
                ' closed one is just released.
                If objRsSrc.state = 1 Then
                    objRsSrc.Close()
                End If

                Err.Clear()

                objRsSrc = Nothing
            End If
        End If

        Exit Sub
ErrHnd:
        WriteToLog(Err.Number, Err.Description, "HyperVManagementSuite-Common-mGlob", "CloseRecordsetEx")
        Resume Next

    End Sub

    ''' <summary>
    ''' Returns True only when the backend is SQL and the open succeeded; for any other backend it
    ''' returns False and leaves both references untouched. A missing recordset is created, and an
    ''' open one passed in is closed and reused. In both cases it opens with a keyset cursor and
    ''' optimistic locking.
    ''' </summary>
    Public Function OpenRecordsetEx(ByRef objCnSrc As Object, ByRef objRsSrc As Object, ByVal strQuery As String) As Boolean

        'Function to Open the Recordset based on backend.
        Try
            OpenRecordsetEx = False

            If ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then

                If objRsSrc Is Nothing = True Then
                    objRsSrc = CreateObject("ADODB.Recordset")
                End If

                If objRsSrc.state = 1 Then
                    objRsSrc.Close()
                End If

                Err.Clear()

                objRsSrc.open(strQuery, objCnSrc, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic)

                OpenRecordsetEx = True

            End If
        Catch ex As Exception
            OpenRecordsetEx = False

            ' This one error number is not written to the log; the function still returns False
            ' for it.
            If Err.Number = -2147217900 Then
            Else
                WriteToLog(Err.Number, Err.Description, "HyperVManagementSuite-Common-mGlob", "OpenRecordsetEx")
            End If

        End Try
    End Function

    ''' <summary>
    ''' Same flow as OpenRecordsetEx, except that Location is applied only to a recordset created
    ''' here, before it is opened; a recordset passed in keeps whatever cursor location it already
    ''' has.
    ''' </summary>
    Public Function OpenRecordsetExWithLocation(ByRef objCnSrc As Object, ByRef objRsSrc As Object, ByVal strQuery As String, ByVal Location As CursorLocationEnum) As Boolean

        'Function to Open the Recordset based on backend.
        Try
            OpenRecordsetExWithLocation = False

            If ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then

                If objRsSrc Is Nothing = True Then
                    objRsSrc = CreateObject("ADODB.Recordset")
                    objRsSrc.CursorLocation = Location
                End If

                If objRsSrc.state = 1 Then
                    objRsSrc.Close()
                End If

                Err.Clear()

                objRsSrc.open(strQuery, objCnSrc, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic)

                OpenRecordsetExWithLocation = True

            End If
        Catch ex As Exception
            OpenRecordsetExWithLocation = False

            ' Unlike OpenRecordsetEx, every error number is logged here.
            WriteToLog(Err.Number, Err.Description, "HyperVManagementSuite-Common-mGlob", "OpenRecordsetExWithLocation")

        End Try
    End Function

    ''' <summary>
    ''' Opens the connection by database name and then the query on it. True reflects only that the
    ''' connection opened, because OpenRecordsetEx's result is not checked, so callers needing rows
    ''' should test the recordset itself.
    ''' </summary>
    Public Function GetSQLRecordSet(ByRef objCnSRC As Object, ByRef objSQLRS As Object, ByVal strSQLDatabaseName As String, ByVal strQuery As String) As Boolean

        'procedure to Open SQL Tables based on query
        Try
            GetSQLRecordSet = False

            If OpenDBConnectionEx(objCnSRC, strSQLDatabaseName) Then

                OpenRecordsetEx(objCnSRC, objSQLRS, strQuery)

                GetSQLRecordSet = True
            End If
        Catch ex As Exception

            WriteToLog(Err.Number, Err.Description, "HyperVManagementSuite-Common-mGlob", "GetSQLRecordSet")
        End Try
    End Function

    Public Function GetComputersInDomainOnlyDC(ByRef ATree As TreeView,
ByRef ANodeDomain As TreeNode,
ByRef ABWithSelectedPicture As Boolean,
ByRef AStr_SelPict As String,
Optional ByRef AStr_DomainName As String = "",
Optional ByRef ABWithRoot As Boolean = True) As Boolean

        'Function To Get The Domain Controllers Of The Domain
        'Parameters: ATree(In/Out):The Tree To Fill When Not Adding Under The Domain Node,ANodeDomain(In):The Node Corresponding To The Domain
        '            ABWithSelectedPicture(In):Whether To Set The Selected Image,AStr_SelPict (In):Default Image,
        '            AStr_DomainName(In):The Domain Name,ABWithRoot(In):Whether To Add Under The Domain Node
        Dim objCnSrc As Object = Nothing
        Dim objRsSrc As Object = Nothing
        Dim TmpNode As TreeNode
        Dim objCom As Object
        Dim strServersQuery As String = String.Empty
        Dim objSQLRS As Object = Nothing
        Dim objSQLCon As Object = Nothing
        Dim bReturn As Boolean = False
        Dim bAdd As Boolean = False
        Dim strDomain As String

        On Error GoTo ErrHnd

        ' With a domain node and ABWithRoot set, the node text is the domain name; otherwise the
        ' AStr_DomainName argument is used.
        If ABWithRoot = True And ANodeDomain Is Nothing = False Then
            'Get the Domain Name
            strDomain = ANodeDomain.Text
        Else
            strDomain = AStr_DomainName
        End If

        GetComputersInDomainOnlyDC = True

        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
            strServersQuery = NTFS_MDB_COMPUTER_QUERY
        ElseIf ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
            strServersQuery = "Select * from [" & ADConnectionManager.GetSQLTablesName() & "MainDBtblServers]"
        End If
        ' Quotes are doubled before being placed in the SQL literal, so a domain a'b becomes
        ' 'a''b'. IIf evaluates both branches, so CurrentPath and GetSQLDBName are both called
        ' whatever the backend. When the domain has no server rows, the COM component below is
        ' asked to gather them first.
        If HasData(strServersQuery & " where [Domain Name]='" & Replace(strDomain, "'", "''") & "'", IIf(ADConnectionManager.BackEndDatabase = DatabaseOption.MDB, CurrentPath("HyperVMain.lst", True), ADConnectionManager.GetSQLDBName())) = False Then
            'To Activate The Log
            objCom = CreateObject("HyperVSuiteSupport.ARKInfo")
            objCom.ErrorLogFileName = CurrentPath("HyperVSuiteErrorLog.Log", True)

            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                objCom.IsMDB = True
            ElseIf ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
                objCom.IsMDB = False
                ' The condition 1=2 matches no rows, so this yields an empty recordset with the
                ' servers table's columns, which is handed to the component as rsSQLConnct.
                If GetSQLRecordSet(objSQLCon, objSQLRS, ADConnectionManager.GetSQLDBName(), "Select * from [" & ADConnectionManager.GetSQLTablesName() & "MainDBtblServers] where 1=2") = False Then
                    GetComputersInDomainOnlyDC = False
                    Exit Function
                End If
                objCom.rsSQLConnct = objSQLRS
            End If

            'To Get The Servers Added To The Domains
            objCom.GetComputersInDomain(strDomain, CurrentPath("HyperVMain.lst", True), 0)

            ' These SQL objects are closed here as soon as the component is done. Cleanup closes
            ' them again, and CloseRecordsetEx does nothing when its reference is already Nothing.
            If ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
                CloseRecordsetEx(objSQLRS)
                CloseDBConnectionEx(objSQLCon)
            End If

            objCom = Nothing

        End If

        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
            'Open The Lst Connection
            objCnSrc = CreateObject("ADODB.Connection")
            objRsSrc = CreateObject("ADODB.Recordset")

            'Opening The Lst Connection
            OpenConnection(objCnSrc, CurrentPath("HyperVMain.lst", True))
            OpenRecordSet(objRsSrc, "Select * from tblServers where [Domain Name]='" & Replace(strDomain, "'", "''") _
            & "' and [Server Type]='DC'", objCnSrc, CursorTypeEnum.adOpenForwardOnly, _
            LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
        ElseIf ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then

            If OpenDBConnectionEx(objCnSrc, ADConnectionManager.GetSQLDBName()) Then

                OpenRecordsetEx(objCnSrc, objRsSrc, "Select * from [" & ADConnectionManager.GetSQLTablesName() & "MainDBtblServers] where [Domain Name]='" & Replace(strDomain, "'", "''") _
             & "' and [Server Type]='DC'")

            End If

        End If

        'Fill The Lst Nodes
        If ABWithRoot = True And ANodeDomain Is Nothing = False Then
            ' The domain node must already have a child placeholder. With no rows it is relabelled
            ' and given error images; otherwise it is removed and one child is added per row.
            ' Without a placeholder, FirstNode is Nothing and the error path runs.
            If objRsSrc.EOF = True Then
                ANodeDomain.FirstNode.Text = "No Servers/Workstations found"
                ANodeDomain.ImageKey = "domainerror"
                ANodeDomain.FirstNode.ImageKey = "computererror"
                ANodeDomain.FirstNode.SelectedImageKey = "computererror"
            Else
                'Remove The Dummy Node
                ANodeDomain.Nodes(0).Remove()
                Do While objRsSrc.EOF = False
                    ' Node keys combine D, the domain and the host name, so domain corp and host
                    ' srv1 give the key Dcorp\srv1.
                    TmpNode = ANodeDomain.Nodes.Add("D" & ANodeDomain.Text & "\" & objRsSrc("Host Name").value, objRsSrc("Host Name").value, AStr_SelPict, AStr_SelPict)
                    If ABWithSelectedPicture = True Then
                        TmpNode.SelectedImageKey = "greencomputersel"
                    End If
                    objRsSrc.MoveNext()
                Loop
            End If
        Else
            ' Without a root node the whole tree is replaced: it is cleared, then filled with
            ' either the hosts or a single placeholder with an empty key.
            ATree.Nodes.Clear()
            If objRsSrc.EOF = True Then
                ATree.Nodes.Add("", "No Servers/Workstations found", "domainerror")
            Else
                Do While objRsSrc.EOF = False
                    TmpNode = ATree.Nodes.Add("D" & strDomain & "\" & objRsSrc("Host Name").Value, objRsSrc("Host Name").Value, AStr_SelPict, AStr_SelPict)
                    If ABWithSelectedPicture = True Then
                        TmpNode.SelectedImageKey = "greencomputersel"
                    End If
                    objRsSrc.MoveNext()
                Loop
            End If
        End If

' Reached both after normal filling and from ErrHnd through Resume cleanup, so the connection
' objects are closed on both paths.
cleanup:
        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
            'Clean Up
            CloseRecordset(objRsSrc, True)
            CloseConnection(objCnSrc)
        Else
            CloseRecordsetEx(objRsSrc)
            CloseDBConnectionEx(objCnSrc)
            CloseRecordsetEx(objSQLRS)
            CloseDBConnectionEx(objSQLCon)
        End If

        Exit Function
ErrHnd:
        WriteToLog(Err.Number, Err.Description, "mGlob", "GetComputersInDomainOnlyDC")
        ' Resume cleanup clears the error and continues at cleanup, so a failed lookup still
        ' closes its objects and returns False.
        GetComputersInDomainOnlyDC = False
        Resume cleanup
    End Function

    Public Sub AddSelectedRowsToListView(ByRef objlistview As ListView, ByRef row As DataGridViewRow)
        Dim item As ListViewItem
        Dim Subitem As ListViewItem.ListViewSubItem

        ' The new item takes its key and text from cell 0 and has no image key. Cell values are
        ' converted with ToString without a null check, and any exception goes to the caller.
        item = objlistview.Items.Add(row.Cells(0).Value.ToString, row.Cells(0).Value.ToString, "")
        If item.SubItems.Count > 1 Then
            item.SubItems(0).Text = row.Cells(1).Value.ToString
            item.SubItems(0).Tag = row.Cells(2).Value.ToString
        Else
            ' A newly added item holds only its own text as SubItems(0), so this branch normally
            ' runs and inserts the second column from cell 1, tagged with cell 2.
            Subitem = New ListViewItem.ListViewSubItem
            Subitem.Text = row.Cells(1).Value.ToString
            Subitem.Tag = row.Cells(2).Value.ToString
            item.SubItems.Insert(1, Subitem)
        End If
    End Sub

    ''' <summary>
    ''' Each entry is one line: the date as MM-DD-YYYY, the time as HH:MM:SS, three spaces,
    ''' object-function, then the error number and message separated by tabs. Any failure jumps to
    ''' cleanup without logging, so a logging error cannot recurse into WriteToLog.
    ''' </summary>
    Public Sub WriteToLog(ByVal aErrorNumber As Integer, ByVal aErrorMessage As String,
ByVal aObjectName As String, ByVal aFunctionName As String)
        'Sub to Write the Errors in to the Log File
        On Error GoTo ErrHnd

        'Call the function that checks whether the error log file
        'has been initialised or initialse if not
        InitLog()

        Dim iFileNumber As Short
        ' FreeFile supplies an unused file number, which cleanup closes when it is nonzero.
        iFileNumber = FreeFile()
        Dim k As Short

        FileOpen(iFileNumber, CurrentPath("HyperVSuiteErrorLog.Log", True), OpenMode.Append)

        k = 90 - Len(aObjectName & "-" & aFunctionName)

        ' Print writes without a line break, so the date and time share one line, which the
        ' following PrintLine ends.
        Print(iFileNumber, Format(Month(Now), "0#") & "-" & _
        Format(DateAndTime.Day(Now), "0#") & "-" & _
        Format(Year(Now), "####"))

        Print(iFileNumber, " " & Format(Hour(Now), "0#") & ":" & _
        Format(Minute(Now), "0#") & ":" & _
        Format(Second(Now), "0#"))

        PrintLine(iFileNumber, Space(3) & aObjectName & "-" & aFunctionName & vbTab & aErrorNumber & vbTab & aErrorMessage)

cleanup:
        If iFileNumber <> 0 Then
            FileClose(iFileNumber)
        End If

        Exit Sub
ErrHnd:
        Resume cleanup

    End Sub

    ''' <summary>
    ''' Writes the header only when the log file does not yet exist. On Error Resume Next skips any
    ''' failing step, so this never raises to WriteToLog.
    ''' </summary>
    Public Sub InitLog()
        'Sub to initialise the Log File with the Header that contains the Software Name,Version, Copy Right
        'and System Information about the System which was running the tool
        On Error Resume Next

        Dim fLogNonExistent As Boolean
        Dim fl_iFileNumber As Short

        fl_iFileNumber = FreeFile()

        ' Dir returns an empty string when no file matches. The check must come before FileOpen,
        ' because opening in Append mode creates the file.
        fLogNonExistent = Len(Dir(CurrentPath("HyperVSuiteErrorLog.Log", True))) = 0

        FileOpen(fl_iFileNumber, CurrentPath("HyperVSuiteErrorLog.Log", True), OpenMode.Append)
        If fLogNonExistent Then

            PrintLine(fl_iFileNumber, Space(24) & DefaultCaption & Space(1) & "v1.0" & Space(1))
            PrintLine(fl_iFileNumber, "-----------------------------------------------------------------------------------------------------------")
            PrintLine(fl_iFileNumber, CopyRight)
            PrintLine(fl_iFileNumber, "-----------------------------------------------------------------------------------------------------------")
            PrintLine(fl_iFileNumber, "Current Server   : " & Environ("COMPUTERNAME"))
            PrintLine(fl_iFileNumber, "Operating System : " & My.Computer.Info.OSFullName)
            PrintLine(fl_iFileNumber, "-----------------------------------------------------------------------------------------------------------")
        End If

        FileClose(fl_iFileNumber)
    End Sub

End Module
