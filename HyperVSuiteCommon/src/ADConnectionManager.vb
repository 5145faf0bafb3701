' Holds the shared state and entry points for connecting to Active Directory domains and filling
' grids, trees and combo boxes with domain data. Most Show methods copy their arguments into
' shared properties and then call the one shared ProcessStatusUpdater with a keyword such as
' "enumerate" or "BIND". StartProcess receives only that keyword, so the other inputs travel
' through the shared properties, and each call overwrites the values left by the previous one.
' ShowProcessStatusForWPFUI opens a modal progress dialog with this instance as its data
' collector, and PrepareReport reads the dialog and the selection it left behind. GetDomainsAD and
' LoadADDomainList_temp read and write the domain tables in either the MDB file or the SQL
' database, as BackEndDatabase selects.
Imports Pelvera.Windows.Application.UI
Imports System.DirectoryServices.AccountManagement
Imports System.Windows.Forms


Partial Public Class ADConnectionManager

    Public Shared Property isCancelled As Boolean
    Public Const MODULE_NAME As String = "HyperV-Suite-Main-ADConnectionManager"

    Public Shared Property SQLDatabaseCreation As mGlob.SQLDatabaseCreation

    ''' <summary>
    ''' Win32 call that cancels a network connection by name; fForce set to True drops it even while
    ''' files on it are open.
    ''' </summary>
    Private Declare Auto Function WNetCancelConnection2 Lib "mpr.dll" (ByVal lpName As String, ByVal dwFlags As Integer, ByVal fForce As Boolean) As Integer

#Region "Timer Events for Screen Refresh"

    ''' <summary>
    ''' One updater is shared by every caller, so every Show method below starts its work on this
    ''' same instance.
    ''' </summary>
    Private Shared WithEvents processupdater As New ProcessStatusUpdater(False)

    Public Shared Property CommonEventid As String = String.Empty
    Public Shared Property CommonGrid As DataGridView

    ''' <summary>
    ''' The ByRef grid is only stored in CommonGrid, never reassigned, so the caller's variable is
    ''' unchanged.
    ''' </summary>
    Public Shared Sub ShowProcessStatus(ByVal id As String, ByRef dgGrid As DataGridView)
        Try
            CommonEventid = id
            CommonGrid = dgGrid
            processupdater.StartProcess(Nothing, id, Nothing)
        Catch exp As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ShowProcessStatus")
        End Try
    End Sub

    ''' <summary>
    ''' Uses the fixed keyword "LoadExistingConnections" and leaves CommonEventid holding whatever
    ''' an earlier call set.
    ''' </summary>
    Public Shared Sub ShowStatus(ByRef dgGrid As DataGridView)
        Try
            CommonGrid = dgGrid
            processupdater.StartProcess(Nothing, "LoadExistingConnections", Nothing)
        Catch exp As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ShowStatus")
        End Try
    End Sub

    Private Shared WithEvents objProcessingDlg As ProgressDialogWPFUI.ProcessingDialog

    Public Shared Property SelectedDomain As String = String.Empty
    Public Shared Property SelectedUser As String = String.Empty
    Public Shared Property IsConnected As Boolean = False

    ''' <summary>
    ''' The ByRef arguments are only copied into shared properties and never written back. A new
    ''' dialog replaces objProcessingDlg on every call, and ShowDialog blocks until the dialog
    ''' closes.
    ''' </summary>
    Public Sub ShowProcessStatusForWPFUI(ByVal id As String, ByRef DomainName As String, ByRef UserName As String, ByRef blnIsConnected As Boolean)
        Try
            CommonEventid = id
            SelectedDomain = DomainName
            SelectedUser = UserName
            IsConnected = blnIsConnected

            objProcessingDlg = New ProgressDialogWPFUI.ProcessingDialog
            Dim objProcessStatus As New ProgressDialogWPFUI.ProcessStatus
            objProcessingDlg.ProgressDialog = objProcessStatus

            ' Hands this instance to the dialog, which is how it can reach PrepareReport and the
            ' selection stored above.
            objProcessingDlg.DataCollectorObject = Me

            objProcessingDlg.IsScheduleMode = False
            objProcessingDlg.CancelButtonEnabled = False
            objProcessingDlg.ShowDialog()
        Catch exp As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ShowProcessStatus")
        End Try
    End Sub

    ''' <summary>
    ''' Depends on ShowProcessStatusForWPFUI having set objProcessingDlg and the selection first. If
    ''' objProcessingDlg is Nothing, the first call fails, the error is logged at L1, and only the
    ''' cursor change at L0 still runs.
    ''' </summary>
    Sub PrepareReport()
        On Error GoTo L1
        Dim sResult As String = String.Empty

        objProcessingDlg.SetReportDescription("Preparing...")

        Cursor.Current = Cursors.Default

        Call EstablishLDAPConnectionForWPF(SelectedDomain, SelectedUser, IsConnected)

        ' If EstablishLDAPConnectionForWPF raises an error, On Error jumps straight to L1, so this
        ' close is skipped.
        objProcessingDlg.CloseDialog()

L0:
        ' Reached both on success and after an error through Resume L0, so the cursor ends as
        ' WaitCursor on either path.
        Cursor.Current = Cursors.WaitCursor

        Exit Sub
L1:
        WriteToLog(Err.Number, Err.Description, MODULE_NAME, "PrepareReport")
        Resume L0
    End Sub

    Public Shared Sub AddRow(ByVal ContentGrid As DataGridView, ByVal values() As Object)
        Try
            Dim Row As DataGridViewRow

            Row = New DataGridViewRow

            ' CreateCells builds one cell per column of ContentGrid and fills them from values in
            ' column order.
            Row.CreateCells(ContentGrid, values)

            ContentGrid.Rows.Add(Row)

        Catch exp As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "AddRow")
        End Try
    End Sub


    ''' <summary>
    ''' The result is set to True once and never changed, so it returns True even after an error.
    ''' Errors anywhere, including a tree not on a form or with no root node, end the work and are
    ''' logged.
    ''' </summary>
    Public Shared Function GetDomainsAD(ByRef ATree As TreeView, ByRef ABOnlyDomains As Boolean, ByRef ABWithRoot As Boolean, ByRef AStr_SelPict As String, ByRef ABForced As Boolean) As Boolean
        On Error GoTo L1

        Dim ObjADOConnection As Object = Nothing
        Dim ObjADORecordset As Object = Nothing
        Dim ANode_CurrentDomain As New TreeNode
        Dim ABConnectionOpened As Boolean = False
        Dim ABRecordSetOpened As Boolean = False
        Dim strSQLDBPrefix As String = String.Empty

        GetDomainsAD = True

        ' A forced refresh empties both the domain and server tables before the list is reloaded,
        ' in the MDB file or in the SQL database.
        If ABForced = True Then
            If BackEndDatabase = DatabaseOption.MDB Then

                Zap("tblADDomains", CurrentPath("HyperVMain.lst", True), "")

                Zap("tblADServers", CurrentPath("HyperVMain.lst", True), "")

            ElseIf BackEndDatabase = DatabaseOption.SQL Then

                ZapSQLTable("[" & GetSQLTablesName() & "MainDBtblADDomains]", GetSQLDBName(), "")

                ZapSQLTable("[" & GetSQLTablesName() & "MainDBtblADServers]", GetSQLDBName(), "")

            End If


        End If

        If BackEndDatabase = DatabaseOption.SQL Then
            ' Only the SQL table names carry "MainDB". With GetSQLTablesName returning "X_", the
            ' query below reads [X_MainDBtblADDomains], the same table the forced clear empties.
            strSQLDBPrefix = "MainDB"

        End If

        ' Only the "greencomputer" picture records the refresh time in TreeLastRefreshed.
        If AStr_SelPict = "greencomputer" Then TreeLastRefreshed = Now


        LoadADDomainList()

        If BackEndDatabase = DatabaseOption.MDB Then
            ' Only the MDB path creates the ADODB objects here. The SQL path passes them, still
            ' Nothing, to OpenDBConnectionEx and OpenRecordsetEx.
            ObjADOConnection = CreateObject("ADODB.Connection")
            ObjADORecordset = CreateObject("ADODB.Recordset")

            ABConnectionOpened = OpenConnection(ObjADOConnection, CurrentPath("HyperVMain.lst", True))
        ElseIf BackEndDatabase = DatabaseOption.SQL Then
            ABConnectionOpened = OpenDBConnectionEx(ObjADOConnection, GetSQLDBName())
        End If

        If ABConnectionOpened = True Then
            If BackEndDatabase = DatabaseOption.MDB Then
                ' The distinct read removes duplicate rows, since LoadADDomainList_temp appends
                ' without checking what is already stored.
                ABRecordSetOpened = OpenRecordSet(ObjADORecordset, "Select distinct * from tblADDomains", ObjADOConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
            ElseIf BackEndDatabase = DatabaseOption.SQL Then
                ABRecordSetOpened = OpenRecordsetEx(ObjADOConnection, ObjADORecordset, "Select distinct * from [" & GetSQLTablesName() & strSQLDBPrefix & "tblADDomains]")
            End If

            If ABRecordSetOpened = True Then
                While Not ObjADORecordset.EOF
                    Dim strNodeKey As String = ObjADORecordset("Domain Name").Value
                    ' FindForm returns Nothing for a tree not placed on a form, and reading its
                    ' Name then fails and ends the loop through L1.
                    If ABOnlyDomains = False AndAlso ATree.FindForm.Name = "frmChooseComputers" Then strNodeKey = "D" & strNodeKey
                    If ABWithRoot = True Then

                        ' The node key is the domain name, or "D" plus it on frmChooseComputers,
                        ' so a name already in the tree adds no node. ANode_CurrentDomain then
                        ' still holds the node from the previous row, or the detached starting
                        ' node on the first row.
                        If ATree.Nodes(0).Nodes.ContainsKey(strNodeKey) = False Then

                            ' The node's key and text are both the plain domain name, with
                            ' AStr_SelPict used for both its normal and selected image. Nodes(0)
                            ' must exist when ABWithRoot is True.
                            ANode_CurrentDomain = ATree.Nodes(0).Nodes.Add(ObjADORecordset("Domain Name").Value, ObjADORecordset("Domain Name").Value, AStr_SelPict, AStr_SelPict)
                        End If

                    Else
                        If ATree.Nodes.ContainsKey(strNodeKey) = False Then

                            ANode_CurrentDomain = ATree.Nodes.Add(ObjADORecordset("Domain Name").Value, ObjADORecordset("Domain Name").Value, AStr_SelPict, AStr_SelPict)
                        End If

                    End If
                    If ABOnlyDomains = False Then

                        ' Adds a single "torch" placeholder child, so repeated calls on the same
                        ' node do not stack placeholders.
                        If Not ANode_CurrentDomain.Nodes.ContainsKey("Searching computers...") Then
                            ANode_CurrentDomain.Nodes.Add("Searching computers...", "Searching computers...", "torch", "torch")
                        End If

                        ' On frmChooseComputers the node's Name gets a "D" prefix, so a domain
                        ' "CORP" is keyed "DCORP". The ContainsKey checks above look for that
                        ' key, so a later call finds the node and adds no second one.
                        If ATree.FindForm.Name = "frmChooseComputers" Then
                            ANode_CurrentDomain.Name = "D" & ANode_CurrentDomain.Text
                        End If
                    Else
                        ' With only domains shown, the key is reset to the plain text, undoing any
                        ' "D" prefix from an earlier call.
                        ANode_CurrentDomain.Name = ANode_CurrentDomain.Text
                    End If
                    ObjADORecordset.MoveNext()
                End While
            End If
        End If
' Cleanup runs after a normal finish and after an error. Any BackEndDatabase value other than MDB
' takes the Ex close calls.
L0:
        If BackEndDatabase = DatabaseOption.MDB Then
            CloseRecordset(ObjADORecordset, True)
        Else
            CloseRecordsetEx(ObjADORecordset)
        End If

        If BackEndDatabase = DatabaseOption.MDB Then
            CloseConnection(ObjADOConnection)
        Else
            CloseDBConnectionEx(ObjADOConnection)
        End If


        Exit Function

L1:
        ' Entries from this function are logged under "Hyper-V Suite Common-mGlob", not
        ' MODULE_NAME.
        WriteToLog(Err.Number, Err.Description, "Hyper-V Suite Common-mGlob", "GetDomainsAD")

        ' Nodes added before the error stay in the tree, because the loop simply stops.
        Resume L0

    End Function

    ''' <summary>
    ''' Appends one row per domain found through the WinNT provider. It does not clear the table or
    ''' skip names already stored.
    ''' </summary>
    Public Shared Sub LoadADDomainList_temp()

        Dim objDomain As New DirectoryServices.DirectoryEntry
        Dim objCon As Object = Nothing
        Dim objRS As Object = Nothing
        Dim entity As DirectoryServices.DirectoryEntry
        Dim blnRecordsetOpened As Boolean = False

        Dim blnConnectionOpened As Boolean = False

        Try

            If BackEndDatabase = DatabaseOption.MDB Then
                objCon = CreateObject("ADODB.Connection")
                objRS = CreateObject("ADODB.Recordset")
                blnConnectionOpened = OpenConnection(objCon, CurrentPath("HyperVMain.lst", True))

            ElseIf BackEndDatabase = DatabaseOption.SQL Then
                blnConnectionOpened = OpenDBConnectionEx(objCon, GetSQLDBName)

            End If

            If blnConnectionOpened = True Then

                If BackEndDatabase = DatabaseOption.MDB Then
                    ' The condition 1=2 returns no rows, only the column layout, giving an empty
                    ' recordset to add new rows to. The optimistic lock on the MDB path lets those
                    ' rows be written.
                    blnRecordsetOpened = OpenRecordSet(objRS, "select * from [tblADDomains] where 1=2", objCon, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
                ElseIf BackEndDatabase = DatabaseOption.SQL Then
                    blnRecordsetOpened = OpenRecordsetEx(objCon, objRS, "select * from [" & GetSQLTablesName & "MainDBtblADDomains] where 1=2")
                End If

                If blnRecordsetOpened Then
                    ' The root of the WinNT provider lists its top-level entries, and only those
                    ' whose schema class is "Domain" are kept below.
                    objDomain.Path = "WinNT:"

                    For Each entity In objDomain.Children
                        If entity.SchemaClassName = "Domain" Then
                            If Not String.IsNullOrEmpty(entity.Name) Then
                                ' Each name is added and saved on its own, so an error partway
                                ' through keeps the rows already updated.
                                objRS.Addnew()
                                objRS("Domain Name") = entity.Name
                                objRS.Update()
                            End If
                        End If
                    Next


                End If

                If BackEndDatabase = DatabaseOption.MDB Then
                    CloseRecordset(objRS, True)
                Else
                    CloseRecordsetEx(objRS)
                End If

            End If

            If BackEndDatabase = DatabaseOption.MDB Then
                CloseConnection(objCon)
            Else
                CloseDBConnectionEx(objCon)
            End If
        Catch exp As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "LoadADDomainList_temp")

            ' Closes here as well, because an error skips the close calls at the end of the Try
            ' block.
            If BackEndDatabase = DatabaseOption.MDB Then
                CloseRecordset(objRS, True)
                CloseConnection(objCon)
            Else
                CloseRecordsetEx(objRS)
                CloseDBConnectionEx(objCon)
            End If

        Finally
            ' Only the references are released here. Closing is done in the Try path above, or in Catch on error.
            If objCon IsNot Nothing Then objCon = Nothing
            If objRS IsNot Nothing Then objRS = Nothing

        End Try


    End Sub


    ' ABWithRoot = If true then 'Domains' root node is inserted under which domains are added

    Public Shared Sub ShowStatusEnumeration(ByVal id As String, ByVal stUserName As String, ByVal stPassword As String, ByVal blLocalBinding As Boolean, ByRef trATree As TreeView, ByRef tnANodeDomain As TreeNode, ByRef blABWithSelectedPicture As Boolean, ByRef stAStr_SelPict As String, Optional ByRef stAStr_DomainName As String = "", Optional ByRef blABWithRoot As Boolean = True)
        ' Stores every argument in shared properties for the "enumerate" keyword. The ByRef tree
        ' and node are only read, never reassigned.
        Try

            CommonEventid = id
            UserName = stUserName
            ' VB names are not case sensitive, so this sets the shared Password property.
            password = stPassword
            LocalBinding = blLocalBinding
            ATree = trATree
            ANodeDomain = tnANodeDomain
            ABWithSelectedPicture = blABWithSelectedPicture
            AStr_SelPict = stAStr_SelPict
            AStr_DomainName = stAStr_DomainName
            ABWithRoot = blABWithRoot

            processupdater.StartProcess(Nothing, "enumerate", Nothing)
        Catch exp As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ShowStatusEnumeration")
        End Try
    End Sub

    Public Shared Sub ShowStatusEnumerationCombo(ByVal strDCName As String, ByVal id As String, ByVal stUserName As String, ByVal stPassword As String, ByVal blLocalBinding As Boolean, ByRef cboRefenceCombo As Windows.Forms.ComboBox, ByRef strANodeDomain As String, ByRef blABWithSelectedPicture As Boolean, ByRef stAStr_SelPict As String, Optional ByRef stAStr_DomainName As String = "", Optional ByRef blABWithRoot As Boolean = True)
        Try

            CommonEventid = id
            UserName = stUserName
            password = stPassword
            LocalBinding = blLocalBinding
            ' Shares UserName, Password, AStr_SelPict and the other shared properties with
            ' ShowStatusEnumeration, so whichever runs last sets the values both read.
            ReferenceCombo = cboRefenceCombo
            ANodeDomainName = strANodeDomain
            ABWithSelectedPicture = blABWithSelectedPicture
            AStr_SelPict = stAStr_SelPict
            AStr_DomainName = stAStr_DomainName
            ABWithRoot = blABWithRoot

            processupdater.StartProcess(Nothing, "enumerateCombo", Nothing)

        Catch exp As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ShowStatusEnumerationCombo")
        End Try
    End Sub

    Public Shared Property BuiltDomainName As String = String.Empty
    Public Shared Property DomainMachines As Dictionary(Of String, String)

    Public Shared Sub ShowStatusForAllDomains(ByVal strDomainName As String, ByRef dctMachines As Dictionary(Of String, String))
        Try
            BuiltDomainName = strDomainName
            ' Stores the caller's dictionary object itself, so entries added through
            ' DomainMachines appear in the caller's dictionary.
            DomainMachines = dctMachines
            processupdater.StartProcess(Nothing, "AllDomains", Nothing)
        Catch exp As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ShowStatusForAllDomains")
        End Try
    End Sub

#End Region


#Region " Starting the Domain Binding process "


    ''' <summary>
    ''' Set by ShowStatusEnumeration, ShowStatusEnumerationCombo and ShowBinding, and each call
    ''' overwrites the previous values.
    ''' </summary>
    Public Shared Property UserName As String = String.Empty
    Public Shared Property Password As String = String.Empty
    Public Shared Property LocalBinding As Boolean = False

    Private Shared BindingServerName As String = String.Empty
    Public Shared Property BuiltServerName As String = String.Empty

    ''' <summary>
    ''' Sets BuiltDomainName, which ShowStatusForAllDomains also sets, and leaves LocalBinding as
    ''' the last caller set it.
    ''' </summary>
    Public Shared Sub ShowBinding(ByVal strDomainName As String, ByVal strUserName As String, ByVal strPassword As String)
        Try

            BuiltDomainName = strDomainName
            UserName = strUserName
            Password = strPassword

            processupdater.StartProcess(Nothing, "BIND", Nothing)

        Catch exp As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ShowBinding")
        End Try
    End Sub
#End Region

    Public Shared Property ATree As TreeView
    Public Shared Property ReferenceCombo As ComboBox
    Public Shared Property ANodeDomainName As String
    Public Shared Property ANodeDomain As TreeNode

    Public Shared Property ABWithSelectedPicture As Boolean
    Public Shared Property AStr_SelPict As String
    Public Shared Property AStr_DomainName As String
    Public Shared Property ABWithRoot As Boolean

    ''' <summary>
    ''' A detached TreeView, created once when the class is first used.
    ''' </summary>
    Public Shared Property DomainTree As New TreeView
    Public Shared Property OnlyDomains As Boolean = False
    Public Shared Property DomainWithRoot As Boolean = False
    Public Shared Property DomainSelPict As String = String.Empty
    Public Shared Property DomainForced As Boolean = False
    ''' <summary>
    ''' Each of these four tables is a separate instance created once, although two share the name
    ''' "Profile Details" and two share "ProfileTable".
    ''' </summary>
    Public Shared Property ForestConnectionTable As New DataTable("Profile Details")
    Public Shared Property ConnectionTable As New DataTable("Profile Details")
    Public Shared Property ForestTempProfileTable As New DataTable("ProfileTable")
    Public Shared Property TempProfileTable As New DataTable("ProfileTable")

    ''' <summary>
    ''' This is compared with mGlob.DatabaseOption values (MDB = 0, SQL = 1). At the default of 0, GetDomainsAD and
    ''' LoadADDomainList_temp close with the Ex calls.
    ''' </summary>
    Public Shared Property BackEndDatabase As Integer = 0
    Public Shared Property DisplayModules As Integer = 0

    ' SQL Server Name
    Public Shared Property SQLServerName As String = String.Empty

    ' SQL Server User Password
    Public Shared Property SQLServerUserPassword As String = String.Empty

    ' SQL Server User Name
    Public Shared Property SQLServerUserName As String = String.Empty

    Public Shared Property CurrentAuthMode As Integer = 0

    ''' <summary>
    ''' Passes values straight to and from iEnumerationMode with no range check, so any integer is
    ''' stored.
    ''' </summary>
    Public Shared Property EnumerationMode() As Integer
        Get
            Return iEnumerationMode
        End Get
        Set(ByVal value As Integer)
            iEnumerationMode = value
        End Set
    End Property

    Public Shared Property ForestEnumUserName As String = String.Empty
    Public Shared Property ForestEnumPassword As String = String.Empty

    Public Shared Property ServerEnumUserName As String = String.Empty
    Public Shared Property ServerEnumPassword As String = String.Empty
    Public Shared Property IsLocalBinding As Boolean = False

    Private Shared ProcessCount As Integer

End Class
