Namespace Database
''' <summary>
''' Helpers here use late-bound ADO COM objects made with CreateObject, so every call on them is
''' resolved at run time.
''' </summary>
Friend Module DatabaseHelper

    Public Const PRODUCT_VERSION_NUMBER As String = "1.0"

    ''' <summary>
    ''' The desktop shortcut file deleted at uninstall; it must match the installed shortcut name
    ''' exactly.
    ''' </summary>
    Public Const PRODUCT_VERSION_SHORTCUT As String = "Hyper-V Management Suitev1.0.lnk"

    Public Const DB_NAME_SETTINGS_DATABASE As String = "HyperVInfo.src"

    Public Const SQLDB_NAME_SETTINGS_DATABASE As String = "HyperV"

    Public Const DATABASE_PROFILE As String = "DATABASEPROFILE"

    Public Const DATABASE_PROFILE_FILE As String = "DATABASEPROFILE.XML"

    Public Const DATABASE_DETAILS As String = "Database Details"

    Public Const DB_NAME_ENUMERATION_DATABASE As String = "HyperVMain.lst"

    Public Const SQL_SERVER_SETTINGS As String = "SQLServerDetails.xml"

    Private mdbName As String = String.Empty

    Enum DatabaseType

        MDB = 0

        SQL = 1

    End Enum

    '-------------------------------------------------------------------------------------'
    ' Procedure Name        :   OpenDBConnectionEx
    ' Inputs                :   objCnSrc = Connection object to be created and opened
    '                           strDestDBId = Name of the database (Initial Catalog)
    ' Outputs               :   Boolean
    ' Function Description  :   Function to consolidate code to create DB connections
    '                           according to Windows authentication or SQL authentication
    '-------------------------------------------------------------------------------------'
    Public Function OpenDBConnectionEx(ByRef objCnSrc As Object, ByVal strDestDBId As String) As Boolean
        Dim ErrNumber As Integer
        Dim ErrDescription As String
        Dim strSQLUserName As String = String.Empty
        Dim strSQLUserPassword As String = String.Empty
        Dim strSQLServerName As String = String.Empty
        Dim lngErrorNo As Integer
        ' The caller's variable is replaced first. On failure it may still hold a created but
        ' unopened connection, so pass it to CloseDBConnectionEx either way.
        OpenDBConnectionEx = False
        objCnSrc = Nothing
        Try
            objCnSrc = CreateObject("ADODB.Connection")

            ' If CurrentAuthMode is neither mode, no connection string is set, open fails and the
            ' result is False.
            If Hyper_V_Suite_Common.ADConnectionManager.CurrentAuthMode = AuthenticationMode.SQLAuthentication Then
                objCnSrc.ConnectionString = "Provider=sqloledb;Data Source=" & Hyper_V_Suite_Common.ADConnectionManager.SQLServerName & ";Initial Catalog=" & strDestDBId & ";User ID=" & Hyper_V_Suite_Common.ADConnectionManager.SQLServerUserName & ";Password=" & Hyper_V_Suite_Common.ADConnectionManager.SQLServerUserPassword
            ElseIf Hyper_V_Suite_Common.ADConnectionManager.CurrentAuthMode = AuthenticationMode.WindowsAuthentication Then
                ' SSPI connects as the Windows account running this process.
                objCnSrc.ConnectionString = "Provider=sqloledb;Data Source=" & Hyper_V_Suite_Common.ADConnectionManager.SQLServerName & ";Initial Catalog=" & strDestDBId & ";Integrated Security=SSPI"
            End If
            objCnSrc.open()
            OpenDBConnectionEx = True

        Catch e As Exception

            lngErrorNo = Err.Number
            Dim strErrDesc As String = Err.Description
            OpenDBConnectionEx = False

        End Try

    End Function

    '-------------------------------------------------------------------------------------'
    ' Procedure Name        :   CloseDBConnectionEx
    ' Inputs                :   objCnSrc = Connection object to be closed
    ' Outputs               :   
    ' Function Description  :   This function is used to close DB Connection objects
    '-------------------------------------------------------------------------------------'
    Public Sub CloseDBConnectionEx(ByRef objCnSrc As Object)

        ' To avoid Errors
        On Error Resume Next

        ' On Error Resume Next means this never raises, whatever the object passed in.
        Err.Clear()

        '--Error Handling Starts Here--'
        If Not objCnSrc Is Nothing Then

            Err.Clear()
            ' State 1 is adStateOpen; objects in any other state are released without Close.
            If objCnSrc.state = 1 Then
                objCnSrc.Close()
            End If
            Err.Clear()
            ' ByRef, so the caller's own variable becomes Nothing.
            objCnSrc = Nothing

        End If
        '---Error Handling Ends Here---'

    End Sub

    '-------------------------------------------------------------------------------------'
    ' Procedure Name        :   CloseRecordsetEx
    ' Inputs                :   objRsSrc = Recordset to be closed.
    ' Outputs               :   
    ' Function Description  :   A sub to consolidate code to close a recordset.
    '-------------------------------------------------------------------------------------'
    Public Sub CloseRecordsetEx(ByRef objRsSrc As Object)

        ' To avoid Errors
        On Error Resume Next

        Err.Clear()

        '--Error Handling Starts Here--'
        If Not objRsSrc Is Nothing Then

            Err.Clear()
            If objRsSrc.state = 1 Then
                objRsSrc.Close()
            End If
            Err.Clear()
            objRsSrc = Nothing

        End If
        '---Error Handling Ends Here---'

    End Sub


    '-------------------------------------------------------------------------------------'
    ' Procedure Name        :   OpenRecordsetEx
    ' Inputs                :   objCnSrc = Connection object
    '                           objRsSrc = Recordset to be opened.
    '                           strQuery = Query to be executed
    ' Outputs               :   Boolean
    ' Function Description  :   This function executes the defined query in the given connection
    '                           object, assigns the same to the given recordset and returns 
    '                           a true value.
    '-------------------------------------------------------------------------------------'
    Public Function OpenRecordsetEx(ByRef objCnSrc As Object, ByRef objRsSrc As Object, ByVal strQuery As String) As Boolean

        ' Reuses the caller's recordset when one is given, closing it first if open. On failure
        ' the result is False and objRsSrc may hold an unopened recordset.
        OpenRecordsetEx = False


        Try

            If objRsSrc Is Nothing Then
                objRsSrc = CreateObject("ADODB.Recordset")
            End If

            If objRsSrc.state = 1 Then
                objRsSrc.Close()
            End If

            Err.Clear()
            ' A keyset cursor with optimistic locking gives an updatable recordset that locks rows
            ' only when updates are saved.
            objRsSrc.open(strQuery, objCnSrc, CursorType.adOpenKeyset, LockType.adLockOptimistic)
            OpenRecordsetEx = True

        Catch e As Exception

            OpenRecordsetEx = False

        End Try

    End Function

    ''' <summary>
    ''' Values must equal ADO's own constants, as they reach the COM object as plain integers.
    ''' </summary>
    Public Enum LockType As Integer

        adLockReadOnly = 1

        adLockPessimistic = 2

        adLockOptimistic = 3

        adLockBatchOptimistic = 4

    End Enum

    Public Enum CursorType As Integer

        adOpenForwardOnly = 0

        adOpenKeyset = 1

        adOpenDynamic = 2

        adOpenStatic = 3

    End Enum

    ''' <summary>
    ''' Compared against ADConnectionManager.CurrentAuthMode when the connection string is built.
    ''' </summary>
    Public Enum AuthenticationMode As Integer

        WindowsAuthentication = 0

        SQLAuthentication = 1

    End Enum
End Module
End Namespace
