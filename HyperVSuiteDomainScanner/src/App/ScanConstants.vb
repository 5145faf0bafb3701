' Shared constants and enumerations for the scanner: profile change flags, storage file and key
' names, message captions, bit-valued operating system types, report status codes and numeric
' option sets for connections, imports and recordsets. No logic runs here, and gstrAppPath is the
' only mutable member. ProcessingDialog.SetCancel writes DB_REPORT_STATUS_CANCELLED into its
' hidden text box to mark a cancelled collection.
Imports System.Data.SqlClient
Imports System.DirectoryServices


Namespace App
Module ScanConstants

    Public Const FLAG_PROFILE_CHANGED As Short = 1
    Public Const FLAG_PROFILE_UNCHANGED As Short = 0

    ''' <summary>
    ''' A negative sentinel, so it cannot collide with zero or positive handle values.
    ''' </summary>
    Public Const INVALID_HOSTINFO_HANDLE_VALUE As Short = -1

    ''' <summary>
    ''' Shared by all code in the application, and Nothing until some code assigns it.
    ''' </summary>
    Public gstrAppPath As String

    Public Const ENTERPRISE_PROFILE_DB_NAME As String = "SavedProfiles.dat"     ' This will be used as profile in ENTERPRISE version
    Public Const ENTERPRISE_PROFILE_HOSTS_DB_NAME As String = "Hosts.lst"       ' This name will be used to save the host name list
    Public Const NTFS_AUDITOR As String = "HyperVManagementSuite"

    Public Const MsgBoxCaption As String = "Scan Profile (Host Computers)"
    Public Const DOM_CAPTION As String = "Domain Profile"

    Public Const SAVED_PROFILES As String = "SAVEDPROF"
    Public Const SAVED_HOST As String = "SAVEDHOST"
    Public Const SCANPROF_COMPUTER As String = "SCPRCOMP"
    Public Const SCANPROF_USER As String = "SCPRUSER"
    Public Const SCANPROF_DOMAIN As String = "SCPRDOMAIN"
    Public Const SCANPROF_SHARE As String = "SCPRSHARE"
    Public Const ENUMERATOR_DB As String = "Enumeration"
    Public Const PRODUCT_SHORT_NAME As String = "Hyper-V Management Suite"

    ''' <summary>
    ''' Each value after OS_TYPE_ALL is a distinct power of two, so types can be combined with Or
    ''' and tested with And; OS_TYPE_ALL is 0 and carries no bit. For example, Windows 7 plus 2008
    ''' R2 gives 256 Or 512 = 768, and the highest value, 8192, fits within a Short.
    ''' </summary>
    Public Const OS_TYPE_ALL As Short = 0
    Public Const OS_TYPE_WINDOWS_NT_SERVER As Short = 1
    Public Const OS_TYPE_WINDOWS_NT_WORKSTATION As Short = 2
    Public Const OS_TYPE_WINDOWS_2000_SERVER As Short = 4
    Public Const OS_TYPE_WINDOWS_2000_PROFESSIONAL As Short = 8
    Public Const OS_TYPE_WINDOWS_XP_PROFESSIONAL As Short = 16
    Public Const OS_TYPE_WINDOWS_2003_SERVER As Short = 32
    Public Const OS_TYPE_WINDOWS_VISTA As Short = 64
    Public Const OS_TYPE_WINDOWS_2008_SERVER As Short = 128
    Public Const OS_TYPE_WINDOWS_7_ENTERPRISE As Short = 256
    Public Const OS_TYPE_WINDOWS_2008_R2 As Short = 512
    Public Const OS_TYPE_WINDOWS_8 As Short = 1024
    Public Const OS_TYPE_WINDOWS_2012 As Short = 2048
    Public Const OS_TYPE_WINDOWS_8_1 As Short = 4096
    Public Const OS_TYPE_WINDOWS_2012_R2 As Short = 8192

    Public Const DB_REPORT_STATUS_COLLECTED As String = "D"
    Public Const DB_REPORT_STATUS_CANCELLED As String = "C"
    Public Enum ConnectionProperty
        ConMGRPropertyDomainName = 0
        ConMGRPropertyHostName = 1
        ConMGRPropertyUserName = 2
        ConMGRPropertyPassword = 3
        ConMGRPropertyLoginCanceled = 4
        ConMGRPropertyConnectionID = 5
        ConMGRPropertyConnectionStatus = 6
    End Enum

    Public Enum ConnectionStatus
        ''' <summary>
        ''' Unknown is -1, kept apart from NotConnected at 0, so a status that was never checked
        ''' differs from a known disconnection.
        ''' </summary>
        ConMGRConnectionStatusUnknown = -1
        ConMGRConnectionStatusNotConnected = 0
        ConMGRConnectionStatusConnected = 1
    End Enum

    Public Enum IpAddressAttributes
        SP_ADDL_INFO_UNSPECIFIED = 0
        SP_ADDL_INFO_IPADDRESS = 1
    End Enum

    Public Enum ImportDataSource
        ''' <summary>
        ''' -1 means no source was chosen, which leaves 0 and 1 for the two real sources.
        ''' </summary>
        ImportDataSourceUnspecified = -1
        ImportDataFromDatabase = 0
        ImportDataFromTextFile = 1
    End Enum

    Public Enum CursorType
        adOpenForwardOnly = 0
        adOpenKeyset = 1
        adOpenDynamic = 2
        adOpenStatic = 3
    End Enum

    Public Enum LockType
        adLockReadOnly = 1
        adLockPessimistic = 2
        adLockOptimistic = 3
        adLockBatchOptimistic = 4
    End Enum

    Public Enum CursorLocation
        adUseNone = 1
        adUseServer = 2
        adUseClient = 3
    End Enum

    Public Const adExecuteNoRecords As Short = 128


    Public Const REPORT_FIELD_LEN As Short = 90

End Module
End Namespace
