Imports System.Runtime.InteropServices
Imports System.Security.Principal
Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement
Imports System.DirectoryServices.ActiveDirectory

''' <summary>
''' Most members are Shared; GetNetBiosName and LookupIPAddress are instance methods and need an
''' instance. The four shared dictionaries near the end are filled once, on the first read of their
''' property, and the same object is returned afterwards, so a caller that edits one changes what
''' every later caller sees.
''' </summary>
Public Class Utilities

    ''' <summary>
    ''' This method is used to get the NetBIOS domain name and computer name of a computer
    ''' Name : GetNetBiosName()
    ''' Parameter 1 : ServerName (string)( computer name / computerIP / Domain Name /Domain IP ),
    ''' Parameter 2 : UserName(string)(To know the Connection Credentials)
    ''' Parameter 3 : Password(string)(To know the Connection Credentials)
    ''' Parameter 4 : NetBiosDomainName(string)(returns the computer Domain name)
    ''' Parameter 5 : NetBiosComputerName(string)(return the computer Name)
    ''' Parameter 6 : ErrorMessage(string)
    ''' </summary>
    ''' <param name="ServerName"></param>
    ''' <param name="UserName"></param>
    ''' <param name="Password"></param>
    ''' <param name="NetBiosDomainName"></param>
    ''' <param name="NetBiosComputerName"></param>
    ''' <param name="ErrorMessage"></param>
    ''' <param name="blnEstablishSession"></param>
    ''' <param name="blnIsQuickSessionEstablish"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetNetBiosName(ServerName As String, ByRef UserName As String, ByRef Password As String, ByRef NetBiosDomainName As String, ByRef NetBiosComputerName As String, ByRef ErrorMessage As String, ByVal blnEstablishSession As Boolean, ByVal blnIsQuickSessionEstablish As Boolean) As Boolean
        ' Returns True and fills NetBiosDomainName and NetBiosComputerName only when
        ' NetWkstaGetInfo finally succeeds. On failure the two names keep whatever the caller
        ' passed in, and ErrorMessage receives the system text for the Win32 code. UserName and
        ' Password are read only on the access-denied retry, when blnEstablishSession allows an
        ' IPC$ connection to be opened first.
        Dim bnRet As Boolean = False
        Dim wksinfo As WKSTA_INFO_100
        ' lngHandle holds no handle: EstablishSession and RemoveSession write their WNet result
        ' codes into it, and this method never reads it.
        Dim lngHandle As Integer

        ' objStruct starts at zero and becomes nonzero only when a NetWkstaGetInfo call allocates
        ' a result buffer, which is what the free at the end tests for.
        Dim objStruct As New IntPtr
        ' Level 100 selects the WKSTA_INFO_100 layout. The call goes to the workstation service of
        ' the named computer, and on success the system allocates the result buffer and stores its
        ' address in objStruct.
        Dim nRet As Integer = NetWkstaGetInfo(ServerName, 100, objStruct)
        ' Only code 5 leads to a retry, and only when blnEstablishSession is set; any other
        ' failure, such as an unreachable host, goes straight to the error branch with its own
        ' code.
        If nRet = 5 Then 'Access Denied
            If blnEstablishSession Then
                ' The IPC$ connection authenticates this process to the server with UserName and
                ' Password, so the repeated NetWkstaGetInfo runs under those credentials. The
                ' connect result lands in lngHandle and is not checked, so a failed connect
                ' surfaces only through the retry's own result code.
                EstablishSession(ServerName, UserName, Password, lngHandle)
                nRet = NetWkstaGetInfo(ServerName, 100, objStruct)
            End If
        End If
        ' Any nonzero code, whether from the first call or from the retry, ends here; for example,
        ' a retry that is still refused leaves nRet at 5, and the method returns False.
        If nRet <> 0 Then
            ' A Win32Exception built from a code looks up the system message text for it, giving
            ' ErrorMessage a readable, localized description instead of a bare number.
            Dim w32Err As New System.ComponentModel.Win32Exception(nRet)
            ErrorMessage = w32Err.Message
            WriteToLog(Err.Number, "Error occurred while binding to the computer: " & ServerName + "-" & w32Err.Message, "ARKWECommon.Utilities", "GetNetBiosName")
            w32Err = Nothing
            bnRet = False
        Else
            ' This test is true whenever it is reached, since the outer test has already sent
            ' every nonzero code to the branch above.
            If nRet = 0 Then
                ' PtrToStructure copies the two integers and converts both LPWStr pointers into
                ' managed strings, so the names survive the NetApiBufferFree further down; reading
                ' the structure after that free would read released memory.
                wksinfo = CType(System.Runtime.InteropServices.Marshal.PtrToStructure(objStruct, GetType(WKSTA_INFO_100)), WKSTA_INFO_100)
                ' wki100_langroup is the NetBIOS name of the domain or workgroup the target
                ' belongs to, and wki100_computername is the target's NetBIOS computer name.
                NetBiosDomainName = wksinfo.wki100_langroup
                NetBiosComputerName = wksinfo.wki100_computername
                bnRet = True
            End If
        End If
        wksinfo = New WKSTA_INFO_100
        ' The IPC$ connection is dropped only after a successful read and only when
        ' blnIsQuickSessionEstablish is set; otherwise a connection opened above stays open for
        ' later calls to the same server. RemoveSession cancels any IPC$ connection to ServerName,
        ' including one that this method did not open.
        If nRet = 0 Then
            If blnIsQuickSessionEstablish Then
                RemoveSession(ServerName, lngHandle)
            End If
        End If
        ' The buffer is freed on success and on failure alike. When both calls failed before
        ' allocating, objStruct is still zero and no free is attempted.
        If objStruct <> System.IntPtr.Zero Then
            NetApiBufferFree(objStruct)
            objStruct = New IntPtr
        End If
        ' Assigning to the function name sets the return value, which has the same effect as
        ' Return bnRet.
        GetNetBiosName = bnRet
    End Function

    Public Shared Function GetNetBiosNameEX(handle As Integer, ServerName As String, ByRef UserName As String, ByRef Password As String, blnShowConnectAsDlg As Boolean, ByRef NetBiosDomainName As String, ByRef NetBiosComputerName As String, ByRef ErrorMessage As String) As Integer
        ' Returns a Win32 code instead of a Boolean: 0 when the names were read, otherwise the
        ' code from NetWkstaGetInfo or from the credential prompt. handle is the owner window for
        ' the prompt. UserName and Password are not used on any path, and a connection made by the
        ' prompt is left in place.
        Dim lngRet As Integer = 0
        Dim wksinfo As WKSTA_INFO_100

        Dim objStruct As New IntPtr
        Dim nRet As Integer = NetWkstaGetInfo(ServerName, 100, objStruct)
        ' On access denied with blnShowConnectAsDlg set, the system credential prompt is shown,
        ' and if its connection succeeds the read is tried once more. If the prompt fails or is
        ' dismissed, its WNet code replaces 5, so the message built below describes that failure
        ' rather than the original denial.
        If nRet = 5 Then 'Access Denied
            If blnShowConnectAsDlg Then
                If ShowWindowsConnectionDialog(handle, ServerName, lngRet) Then
                    nRet = NetWkstaGetInfo(ServerName, 100, objStruct)
                Else
                    ' lngRet here is the sessionStatus written by ShowWindowsConnectionDialog,
                    ' which carries the WNetAddConnection3 failure code.
                    nRet = lngRet
                End If
            End If
        End If
        If nRet <> 0 Then
            Dim w32Err As New System.ComponentModel.Win32Exception(nRet)
            ErrorMessage = w32Err.Message
            WriteToLog(Err.Number, "Error occurred while binding to the computer: " & ServerName + "-" & w32Err.Message, "ARKWECommon.Utilities", "GetNetBiosNameEX")
            w32Err = Nothing
            ' The caller gets the raw code; for example, it gets 5 when access is still denied
            ' after the prompt.
            lngRet = nRet
        Else
            If nRet = 0 Then
                wksinfo = CType(System.Runtime.InteropServices.Marshal.PtrToStructure(objStruct, GetType(WKSTA_INFO_100)), WKSTA_INFO_100)
                NetBiosDomainName = wksinfo.wki100_langroup
                NetBiosComputerName = wksinfo.wki100_computername
                lngRet = nRet
            End If
        End If
        wksinfo = New WKSTA_INFO_100
        If nRet = 0 Then
            If blnShowConnectAsDlg Then
            End If
        End If
        ' The cleanup is the same as in GetNetBiosName: the NetApi buffer is released once the
        ' strings have been copied out, and a zero pointer means there is nothing to free.
        If objStruct <> System.IntPtr.Zero Then
            NetApiBufferFree(objStruct)
            objStruct = New IntPtr
        End If
        GetNetBiosNameEX = lngRet
    End Function

    'Public Structures and public constants
    Public Const CONNECT_UPDATE_PROFILE As Integer = &H1
    ''' <summary>
    ''' Combined with CONNECT_UPDATE_PROFILE in ShowWindowsConnectionDialog.
    ''' </summary>
    Public Const CONNECT_INTERACTIVE As Integer = &H8
    ''' <summary>
    ''' Module tag that most methods pass to WriteToLog; GetNetBiosName and GetNetBiosNameEX pass
    ''' the same text as a literal instead.
    ''' </summary>
    Private Const MODULE_NAME As String = "ARKWECommon.Utilities"
    ''' <summary>
    ''' Flags for the FormatMessage declaration below: FROM_SYSTEM takes the text from the system
    ''' message table, and FROM_HMODULE takes it from a module passed as lpSource.
    ''' </summary>
    Public Const FORMAT_MESSAGE_FROM_SYSTEM As UInt32 = &H1000
    Public Const FORMAT_MESSAGE_FROM_HMODULE As Integer = &H800
    ''' <summary>
    ''' The FILTER_* values choose which kinds of account NetUserEnum returns; each is a single bit,
    ''' so they can be combined with Or.
    ''' </summary>
    Public Const FILTER_TEMP_DUPLICATE_ACCOUNT As Integer = &H1
    Public Const FILTER_NORMAL_ACCOUNT As Integer = &H2
    Public Const FILTER_INTERDOMAIN_TRUST_ACCOUNT As Integer = &H8
    Public Const FILTER_WORKSTATION_TRUST_ACCOUNT As Integer = &H10
    Public Const FILTER_SERVER_TRUST_ACCOUNT As Integer = &H20

    Private Shared objShareCollection As Utilities.ShareCollection

    ' List Domain's sv_type 
    Public Const SV_TYPE_SERVER As Integer = &H2
    ''' <summary>
    ''' As an Integer literal, &amp;H80000000 is negative, but NetServerEnum receives the same
    ''' 32-bit pattern, which asks for domain names instead of servers. GetDomainList and
    ''' GetDomainsCollections pass it as the type filter.
    ''' </summary>
    Public Const SV_TYPE_DOMAIN_ENUM As Integer = &H80000000
    ''' <summary>
    ''' SV_TYPE_DOMAIN_CTRL and SV_TYPE_DOMAIN_BAKCTRL are tested together: a server with either bit
    ''' is labelled "DC" by GetComputersInDomain and counts as a domain controller in CheckIsDC.
    ''' SV_TYPE_SERVER is the type filter for the per-domain server scans.
    ''' </summary>
    Public Const SV_TYPE_DOMAIN_CTRL As Integer = &H8
    Public Const SV_TYPE_DOMAIN_BAKCTRL As Integer = &H10

    ''' <summary>
    ''' The NetServerEnum callers treat ERROR_MORE_DATA like ERROR_SUCCESS and keep the entriesread
    ''' records already returned. No resume handle is passed, so no further records are fetched
    ''' afterwards.
    ''' </summary>
    Public Const ERROR_MORE_DATA As Integer = 234
    Public Const ERROR_SUCCESS As Integer = 0

    ''' <summary>
    ''' OS_TYPE_ALL is 0, and every other OS_TYPE_* value is a distinct single bit, so a filter mask
    ''' is an Or of them. GetOSType returns one of these values as text, and
    ''' GetComputersCollectionsInDomain treats a mask of 0 as no filter.
    ''' </summary>
    Public Const OS_TYPE_ALL As Integer = 0
    Public Const OS_TYPE_WINDOWS_NT_SERVER As Integer = 1
    Public Const OS_TYPE_WINDOWS_NT_WORKSTATION As Integer = 2
    Public Const OS_TYPE_WINDOWS_2000_SERVER As Integer = 4
    Public Const OS_TYPE_WINDOWS_2000_PROFESSIONAL As Integer = 8
    Public Const OS_TYPE_WINDOWS_XP_PROFESSIONAL As Integer = &H10
    Public Const OS_TYPE_WINDOWS_2003_SERVER As Integer = &H20
    Public Const OS_TYPE_WINDOWS_VISTA As Integer = &H40
    Public Const OS_TYPE_WINDOWS_2008_SERVER As Integer = &H80
    Public Const OS_TYPE_WINDOWS_7 As Integer = &H100
    Public Const OS_TYPE_WINDOWS_2008_SERVER_R2 As Integer = &H200
    Public Const OS_TYPE_WINDOWS_8 As Integer = &H400
    Public Const OS_TYPE_WINDOWS_SERVER_2012 As Integer = &H800
    ''' <summary>
    ''' LSA policy access masks for the DesiredAccess argument of LsaOpenPolicy; several masks can
    ''' be combined with Or to request more than one kind of access.
    ''' </summary>
    Public Const POLICY_VIEW_AUDIT_INFORMATION As Integer = &H2
    Public Const POLICY_ALL_ACCESS As Integer = &HF07FF
    Public Const POLICY_LOOKUP_NAMES As Integer = &H800
    Public Const POLICY_VIEW_LOCAL_INFORMATION As Integer = &H1
    ''' <summary>
    ''' These are declared As Integer, so the &amp;H8000... literals are negative numbers that carry
    ''' the same 32-bit pattern as the status codes they name.
    ''' </summary>
    Public Const EERROR_NO_MORE_ITEMS As Integer = &H8000001A
    Public Const ERROR_PRIV_NOT_AVAIL As Integer = &H80004005
    ''' <summary>
    ''' Relative IDs kept as text: 500 is the well-known RID of the built-in Administrator account,
    ''' and 501 is the RID of the built-in Guest account.
    ''' </summary>
    Public Const Administrator_RID As String = "500"
    Public Const Guest_RID As String = "501"

    ''' <summary>
    ''' The flag values mirror the server-type bits in SERVER_INFO_101.sv101_Type. Server 2,
    ''' DomainController 8 and BackupDomainController 16 equal SV_TYPE_SERVER, SV_TYPE_DOMAIN_CTRL
    ''' and SV_TYPE_DOMAIN_BAKCTRL. UnixOrXenix 2048 is the &amp;H800 bit that the domain scans
    ''' skip, and ServerNT 32768 is the &amp;H8000 bit that GetOSType tests.
    ''' </summary>
    <Flags()> _
    Public Enum MACHINETYPE As Integer
        Workstation = 1
        Server = 2
        SQLServer = 4
        DomainController = 8
        BackupDomainController = 16
        TimeSource = 32
        AppleFileProtocolServer = 64
        NovellServer = 128
        DomainMember = 256
        PrintServer = 512
        DialinServer = 1024
        UnixOrXenix = 2048
        NT_2K_XP = 4096
        WinForWorkgroups = 8192
        ServerFilePrintForNetware = 16384
        ServerNT = 32768
        PotentialBrowser = 65536
        BackupBrowser = 131072
        MasterBrowser = 262144
        DomainMaster = 524288
        ServerOSF = 1048576
        ServerVMS = 2097152
        Windows95OrHigher = 4194304
        DFSRoot = 8388608
        ClusterNode = 16777216
        TerminalServer = 33554432
        ClusterVirtualServer = 67108864
    End Enum

    ''' <summary>
    ''' Bit flags: a combined value is an Or of the members, and NoMinium 0 means that no bit is
    ''' set. FutureEncryptionTypes, &amp;H7FFFFFE0, sets bits 5 through 30, which is every position
    ''' above AES256_HMAC_SHA1 (16, bit 4) except the sign bit.
    ''' </summary>
    Public Enum EncryptionTypes As Integer
        NoMinium = 0
        DES_CBC_CRC = 1
        DES_CBC_MD5 = 2
        RC4_HMAC_MD5 = 4
        AES128_HMAC_SHA1 = 8
        AES256_HMAC_SHA1 = 16
        FutureEncryptionTypes = &H7FFFFFE0
    End Enum

    ''' <summary>
    ''' Used as the declared return type of NetGetDCName, so GetDCName can compare the result
    ''' directly with these members; DCNotFound is 2453 in decimal.
    ''' </summary>
    Public Enum NetApiStatus
        Success = 0
        DCNotFound = &H995
    End Enum


#Region "Public Variable Declarations, Enum, Class and Structure definitions"
    ''' <summary>
    ''' Structure to collection shares details
    ''' </summary>
    ''' <remarks></remarks>
    Public Structure ShareCollection
        ''' <summary>
        ''' Shares is Nothing until the first Add and grows by one element per Add; it holds every
        ''' share added, of any type.
        ''' </summary>
        Public Shares() As ShareType
        ''' <summary>
        ''' ShareCount counts only the shares whose Type equals STYPE_DISKTREE, so it can be smaller
        ''' than Shares.Length.
        ''' </summary>
        Public ShareCount As Integer

        ''' <summary>
        ''' Clear drops only the array; ShareCount keeps its current value.
        ''' </summary>
        Public Sub Clear()
            Shares = Nothing

        End Sub

        Public Sub Add(ByVal Name As String, ByVal Path As String, ByVal Type As Integer, ByVal Remark As String)
            ' The first Add creates a one-element array and each later Add extends it by one, so
            ' after the first Add, Shares.Length equals the number of Add calls since the array
            ' was last Nothing.
            If Shares Is Nothing Then
                'First entry
                ReDim Shares(0)
                Shares(0).Name = Name
                Shares(0).Path = Path
                Shares(0).Type = Type
                Shares(0).Remark = Remark
            Else
                'Second or subsequent entry
                ReDim Preserve Shares(Shares.Length)
                ' ReDim Preserve Shares(Shares.Length) raises the upper bound to the old length,
                ' which adds exactly one slot. With 3 entries the bound becomes 3, and the new
                ' entry goes to index 3, which is Shares.Length - 1 after the resize. Each Add
                ' copies the whole array.
                Shares(Shares.Length - 1).Name = Name
                Shares(Shares.Length - 1).Path = Path
                Shares(Shares.Length - 1).Type = Type
                Shares(Shares.Length - 1).Remark = Remark
            End If
            ' A share whose type carries the STYPE_SPECIAL bit, such as a hidden administrative
            ' disk share, has a nonzero Type and is not counted; print queues, devices and IPC
            ' shares are not counted either.
            If Type = Utilities.SHARE_TYPE.STYPE_DISKTREE Then
                ShareCount += 1
            End If
        End Sub

    End Structure

    ''' <summary>
    ''' Structure provides information about the contents an ACL(Access Control List).
    ''' </summary>
    ''' <remarks></remarks>
    Public Structure ACL_SIZE_INFORMATION
        ''' <summary>
        ''' GetAclInformation fills this structure when it is called with AclSizeInformation.
        ''' AceCount then gives the number of entries, and the valid indexes for GetAce run from 0
        ''' to AceCount - 1.
        ''' </summary>
        Public AceCount As UInt32
        Public AclBytesInUse As UInt32
        Public AclBytesFree As UInt32
    End Structure

    ''' <summary>
    ''' Structure specifies AccessControlList(ACL) header information.
    ''' </summary>
    ''' <remarks></remarks>
    Public Structure ACL
        Public AclRevision As Byte
        Public Sbz1 As Byte
        ' Alignment
        Public AcliSize As Int32
        Public AceCount As Int32
        Public Sbz2 As Int32
        ' Alignment
    End Structure

    ''' <summary>
    ''' Structure specifies the AceType, Ace header control flags and Ace size information.
    ''' </summary>
    ''' <remarks></remarks>
    Public Structure ACE_HEADER
        ''' <summary>
        ''' AceSize is the size in bytes of the whole entry, including this header.
        ''' </summary>
        Public AceType As Byte
        Public AceFlags As Byte
        Public AceSize As Int16
    End Structure

    ''' <summary>
    ''' Structure specifies an AccessControlEntry(ACE) that controls a user or group's given information.
    ''' </summary>
    ''' <remarks></remarks>
    Public Structure ACCESS_ALLOWED_ACE
        ''' <summary>
        ''' SidStart covers only the first four bytes of the SID that begins at that offset; the
        ''' full SID runs past the end of this structure in native memory.
        ''' </summary>
        Public Header As ACE_HEADER
        Public Mask As Int32
        Public SidStart As Int32
    End Structure

    ''' <summary>
    ''' Enumeration specifies the ACL_INFORMATION class.
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum ACL_INFORMATION_CLASS
        ''' <summary>
        ''' AclSizeInformation takes the value 2 by following 1, and it is the class that makes
        ''' GetAclInformation fill ACL_SIZE_INFORMATION.
        ''' </summary>
        AclRevisionInformation = 1
        AclSizeInformation
    End Enum

    ''' <summary>
    ''' Length and MaximumLength are byte counts, not character counts; InitLsaString sets them from
    ''' the string's UTF-16 length.
    ''' </summary>
    Public Structure LSA_UNICODE_STRING
        Public Length As Int16
        Public MaximumLength As Int16
        <MarshalAs(UnmanagedType.LPTStr)>
        Public Buffer As String
    End Structure

    ''' <summary>
    ''' The members of this structure are reserved by LsaOpenPolicy, so a zeroed instance with only
    ''' Length set, or left at zero, is the usual argument.
    ''' </summary>
    Public Structure LSA_OBJECT_ATTRIBUTES
        Public Length As Integer
        Public RootDirectory As IntPtr
        Public ObjectName As IntPtr
        Public Attributes As Integer
        Public SecurityDescriptor As IntPtr
        Public SecurityQualityOfService As IntPtr
    End Structure

    ''' <summary>
    ''' LsaEnumerateAccountsWithUserRight returns an array of these, one SID pointer per account, in
    ''' a buffer that is released with LsaFreeMemory.
    ''' </summary>
    Public Structure LSA_ENUMERATION_INFORMATION
        Public PSid As IntPtr
    End Structure

    ''' <summary>
    ''' Layout of NetUserModalsGet level 3: the lockout duration and observation window are in
    ''' seconds, and the threshold is a count of bad password attempts.
    ''' </summary>
    Public Structure USER_MODALS_INFO_3
        Public usrmod3_lockout_duration As Integer
        Public usrmod3_lockout_observation_window As Integer
        Public usrmod3_lockout_threshold As Integer
    End Structure

    ''' <summary>
    ''' Numbering starts at 1 and rises by one, so PolicyAuditEventsInformation is 2 and
    ''' PolicyDnsDomainInformation is 12; LsaQueryInformationPolicy receives the number as a
    ''' UInteger.
    ''' </summary>
    Public Enum POLICY_INFORMATION_CLASS As Long
        PolicyAuditLogInformation = 1
        PolicyAuditEventsInformation
        PolicyPrimaryDomainInformation
        PolicyPdAccountInformation
        PolicyAccountDomainInformation
        PolicyLsaServerRoleInformation
        PolicyReplicaSourceInformation
        PolicyDefaultQuotaInformation
        PolicyModificationInformation
        PolicyAuditFullSetInformation
        PolicyAuditFullQueryInformation
        PolicyDnsDomainInformation
    End Enum

    ''' <summary>
    ''' Values start at 0, in the same order as the nine names returned by GetAuditPolicies, so a
    ''' category value indexes that array; for example, AuditCategoryLogon, 1, gives "Audit logon
    ''' events".
    ''' </summary>
    Public Enum Policy_Audit_Event_Type As Integer
        AuditCategorySystem
        AuditCategoryLogon
        AuditCategoryObjectAccess
        AuditCategoryPrivilegeUse
        AuditCategoryDetailedTracking
        AuditCategoryPolicyChange
        AuditCategoryAccountManagement
        AuditCategoryDirectoryServiceAccess
        AuditCategoryAccountLogon
    End Enum

    Public Structure Policy_Audit_Events_Info
        Public AuditingMode As Boolean
        Public EventAuditingOptions As Policy_Audit_Event_Type
        Public MaximumAuditEventCount As Long
    End Structure

    ''' <summary>
    ''' Layout of NetUserModalsGet level 0: the password ages and the forced-logoff time are in
    ''' seconds, min_passwd_len is in characters, and password_hist_len is the number of remembered
    ''' passwords.
    ''' </summary>
    Public Structure USER_MODALS_INFO_0
        Public usrmod0_min_passwd_len As Integer
        Public usrmod0_max_passwd_age As Integer
        Public usrmod0_min_passwd_age As Integer
        Public usrmod0_force_logoff As Integer
        Public usrmod0_password_hist_len As Integer
    End Structure

    ''' <summary>
    ''' Values by position: User 1, Group 2, WellKnownGroup 3, DeletedAccount 4, Unknown 5. After
    ''' Group these do not match SidNameUse1, where Domain is 3 and WellKnownGroup is 5.
    ''' </summary>
    Public Enum SidNameUse As Integer
        User = 1
        Group
        WellKnownGroup
        DeletedAccount
        Unknown

    End Enum

    ''' <summary>
    ''' Values by position run from User 1 to Label 10, with Domain 3, Alias 4, WellKnownGroup 5,
    ''' DeletedAccount 6, Invalid 7, Unknown 8 and Computer 9.
    ''' </summary>
    Public Enum SidNameUse1 As Integer
        User = 1
        Group
        Domain
        [Alias]
        WellKnownGroup
        DeletedAccount
        Invalid
        Unknown
        Computer
        Label
    End Enum

    ''' <summary>
    ''' Each nonzero member is a single bit, so a setting is an Or of members, and NoMinium 0 means
    ''' that none is required.
    ''' </summary>
    Public Enum MinimumSessionSecurityNTLM As Integer
        NoMinium = 0
        RequireMessageIntegrity = &H10
        RequireMessageConfidentiality = &H20
        RequireNTLMv2SessionSecurity = &H80000
        Require128BitEncryption = &H20000000


    End Enum

    ''' <summary>
    ''' Members run from 1 to 6 in order; GetSecEditKeysDisplayNames stores these numbers as the
    ''' third string of each entry, for example "4" for Choices.
    ''' </summary>
    Public Enum PolicyDisplayType As Integer
        Bool = 1
        Numeric
        Text
        Choices
        MultiText
        ChoicesWithCheck

    End Enum

    ''' <summary>
    ''' Managed counterpart of LOCALGROUP_MEMBERS_INFO_2, with the SID and the DOMAIN\name held as
    ''' strings instead of native pointers.
    ''' </summary>
    Public Structure ManagedMemberInfo
        Public Sid As String
        Public SidUsage As SidNameUse
        Public DomainAndName As String
    End Structure

#End Region

    ''' <summary>
    ''' The field order must match the native level-100 record, because PtrToStructure reads the
    ''' fields in sequence; reordering them would shift the two name pointers onto the wrong data.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Private Structure WKSTA_INFO_100
        Public wki100_platform_id As Int32
        <MarshalAs(UnmanagedType.LPWStr)> Public wki100_computername As String
        <MarshalAs(UnmanagedType.LPWStr)> Public wki100_langroup As String
        Public wki100_ver_major As Int32
        Public wki100_ver_minor As Int32
    End Structure

    ''' <summary>
    ''' Takes the FORMAT_MESSAGE_* flags declared above; the W entry point with a Unicode charset
    ''' returns the message as a UTF-16 string.
    ''' </summary>
    <DllImport("Kernel32.dll", EntryPoint:="FormatMessageW", CharSet:=CharSet.Unicode, SetLastError:=True, CallingConvention:=CallingConvention.StdCall)> _
    Public Shared Function FormatMessage(ByVal dwFlags As Integer, ByRef lpSource As IntPtr, ByVal dwMessageId As Integer, ByVal dwLanguageId As Integer, ByRef lpBuffer As String, ByVal nSize As Integer, ByRef Arguments As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' Declared Unicode so ServerName goes out as a wide string; passing Nothing as the server name
    ''' queries the local computer.
    ''' </summary>
    Public Declare Unicode Function NetWkstaGetInfo Lib "netapi32.dll" (ByVal ServerName As String, ByVal level As Integer, ByRef BufPtr As IntPtr) As Integer

    ''' <summary>
    ''' Releases the buffers that the Net* calls here allocate, such as those from NetWkstaGetInfo,
    ''' NetServerEnum, NetServerGetInfo and NetGetDCName.
    ''' </summary>
    Public Declare Unicode Function NetApiBufferFree Lib "netapi32.dll" (ByVal buffer As IntPtr) As Integer

    <DllImport("advapi32.dll", EntryPoint:="GetSecurityDescriptorDacl", SetLastError:=True)> _
    Public Shared Function GetSecurityDescriptorDacl(ByVal pSD As IntPtr, <Out()> ByRef daclPresent As [Boolean], <Out()> ByRef pDacl As IntPtr, <Out()> ByRef daclDefaulted As [Boolean]) As Boolean

    End Function

    <DllImport("advapi32.dll", EntryPoint:="GetAclInformation", SetLastError:=True)> _
    Public Shared Function GetAclInformation(ByVal pAcl As IntPtr, ByRef pAclInformation As Utilities.ACL_SIZE_INFORMATION, ByVal nAclInformationLength As UInteger, ByVal dwAclInformationClass As Utilities.ACL_INFORMATION_CLASS) As Boolean

    End Function

    ''' <summary>
    ''' Returns nonzero on success as an Integer, unlike the Boolean-returning GetAclInformation.
    ''' acePtr then points inside the ACL itself, so it must not be freed separately, and it stays
    ''' valid only as long as the ACL does.
    ''' </summary>
    <DllImport("advapi32.dll", EntryPoint:="GetAce", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Shared Function GetAce( _
         ByVal aclPtr As IntPtr, _
         ByVal aceIndex As Integer, _
         ByRef acePtr As IntPtr) As Integer

    End Function

    ''' <summary>
    ''' ANSI entry point: the account and domain names come back as single-byte text in preallocated
    ''' String buffers whose sizes go in the two ByRef counts. The final argument receives the
    ''' SID-use value.
    ''' </summary>
    Public Declare Ansi Function LookupAccountSid Lib "advapi32.dll" Alias "LookupAccountSidA" (ByVal systemName As String, ByVal psid() As Byte, ByVal accountName As String, ByRef cbAccount As Integer, ByVal domainName As String, ByRef cbDomainName As Integer, ByRef use As Integer) As Boolean

    ''' <summary>
    ''' Level-0 records returned by the group enumeration calls, which carry only a name; the field
    ''' is called username in both this structure and LOCALGROUP_INFO_0.
    ''' </summary>
    Public Structure GROUP_INFO_0
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPWStr)> _
        Public username As String
    End Structure


    Public Structure LOCALGROUP_INFO_0
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPWStr)> _
        Public username As String
    End Structure

    ''' <summary>
    ''' DomainAndName points to a wide "DOMAIN\name" string inside the NetLocalGroupGetMembers
    ''' buffer, so it must be read before that buffer is freed.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)> _
    Public Structure LOCALGROUP_MEMBERS_INFO_2
        Public Sid As System.IntPtr
        Public SidUsage As SidNameUse
        Public DomainAndName As IntPtr
    End Structure

    'Represent a Server
    Public Structure SERVER_INFO_100  'server name structure
        ''' <summary>
        ''' Level-100 record returned by NetServerEnum in the domain scans; its marshaled size is
        ''' the step used to move from one record to the next in the buffer.
        ''' </summary>
        Public sv100_platform_id As Integer
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPWStr)> _
        Public sv100_name As String
    End Structure

    Public Structure SERVER_INFO_101  'server name structure

        ''' <summary>
        ''' Level-101 record: sv101_Type is the bit set tested against the SV_TYPE_* and MACHINETYPE
        ''' values, and the version pair is passed to GetOSType.
        ''' </summary>
        Public sv101_platform_id As Integer
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPWStr)> _
        Public sv101_name As String
        Public sv101_version_major As Integer
        Public sv101_version_minor As Integer
        Public sv101_Type As Integer
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPWStr)> _
        Public sv101_commment As String
    End Structure


    'Represent a USER Info
    Public Structure USER_INFO_0
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPWStr)> _
        Public username As String
    End Structure


    ''' <summary>
    ''' Scope values for network-resource enumeration; RESOURCE_CONNECTED, RESOURCE_GLOBALNET and
    ''' RESOURCE_REMEMBERED are 1, 2 and 3.
    ''' </summary>
    Public Enum ResourceScope As Integer
        RESOURCE_CONNECTED = 1  'Only currently connected resources
        RESOURCE_GLOBALNET = 2  'All resources
        RESOURCE_REMEMBERED = 3 'Only remembered connections
        'Windows for Workgroups:
        RESOURCE_RECENT = 4
        RESOURCE_CONTEXT = 5
    End Enum

    Public Enum ResourceType As Integer
        RESOURCETYPE_ANY = 0
        RESOURCETYPE_DISK = 1
        RESOURCETYPE_PRINT = 2
        RESOURCETYPE_RESERVED = 3
    End Enum

    Public Enum ResourceDisplayType As Integer
        RESOURCEDISPLAYTYPE_GENERIC = 0
        RESOURCEDISPLAYTYPE_DOMAIN = 1
        RESOURCEDISPLAYTYPE_SERVER = 2
        RESOURCEDISPLAYTYPE_SHARE = 3
        RESOURCEDISPLAYTYPE_FILE = 4
        RESOURCEDISPLAYTYPE_GROUP = 5
        RESOURCEDISPLAYTYPE_NETWORK = 6
        RESOURCEDISPLAYTYPE_ROOT = 7
        RESOURCEDISPLAYTYPE_SHAREADMIN = 8
        RESOURCEDISPLAYTYPE_DIRECTORY = 9
        RESOURCEDISPLAYTYPE_TREE = 10
        RESOURCEDISPLAYTYPE_NDSCONTAINER = 11
    End Enum

    ''' <summary>
    ''' RESOURCEUSAGE_ALL is 1 Or 2 Or 16, which is 19; it leaves out NOLOCALDEVICE and SIBLING.
    ''' </summary>
    Public Enum ResourceUsage As Integer
        RESOURCEUSAGE_CONNECTABLE = 1
        RESOURCEUSAGE_CONTAINER = 2
        RESOURCEUSAGE_NOLOCALDEVICE = 4
        'W95:
        RESOURCEUSAGE_SIBLING = 8
        RESOURCEUSAGE_ATTACHED = &H10
        'combination
        RESOURCEUSAGE_ALL = (RESOURCEUSAGE_CONNECTABLE Or RESOURCEUSAGE_CONTAINER Or RESOURCEUSAGE_ATTACHED)
    End Enum

    ''' <summary>
    ''' EstablishSession and ShowWindowsConnectionDialog set only dwType and lpRemoteName, so every
    ''' other field is passed as 0 or Nothing.
    ''' </summary>
    Public Structure NETRESOURCE
        Public dwScope As Integer
        Public dwType As Integer
        Public dwDisplayType As Integer
        Public dwUsage As Integer
        Public lpLocalName As String
        Public lpRemoteName As String
        Public lpComment As String
        Public lpProvider As String
    End Structure

    ''' <summary>
    ''' Filter takes the FILTER_* constants declared above; entriesread and totalentries tell how
    ''' many records came back and how many exist.
    ''' </summary>
    Public Declare Unicode Function NetUserEnum Lib "netapi32.dll" (ByVal ServerName As String, ByVal level As Integer, ByVal Filter As Integer, ByRef BufPtr As IntPtr, ByVal prefmaxbufferlen As Integer, ByRef entriesread As Integer, ByRef totalentries As Integer, ByRef resume_handle As Integer) As Integer

    Public Declare Unicode Function NetLocalGroupEnum Lib "netapi32.dll" (ByVal ServerName As String, ByVal level As Integer, ByRef BufPtr As IntPtr, ByVal prefmaxbufferlen As Integer, ByRef entriesread As Integer, ByRef totalentries As Integer, ByRef resume_handle As Integer) As Integer

    Public Declare Unicode Function NetGroupEnum Lib "netapi32.dll" (ByVal ServerName As String, ByVal level As Integer, ByRef BufPtr As IntPtr, ByVal prefmaxbufferlen As Integer, ByRef entriesread As Integer, ByRef totalentries As Integer, ByRef resume_handle As Integer) As Integer

    ''' <summary>
    ''' Share records at three levels: level 1 gives the name, type and remark; level 2 adds
    ''' permissions, use counts, the path and the password; level 502 also adds a
    ''' security-descriptor pointer.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure SHARE_INFO_1
        <MarshalAs(UnmanagedType.LPWStr)> Public netname As String
        Public ShareType As Integer
        <MarshalAs(UnmanagedType.LPWStr)> Public Remark As String
    End Structure
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure SHARE_INFO_2
        <MarshalAs(UnmanagedType.LPWStr)> Public shi2_netname As String
        Public shi2_type As Integer
        <MarshalAs(UnmanagedType.LPWStr)> Public shi2_remark As String
        Public shi2_permissions As Integer
        Public shi2_max_uses As Integer
        Public shi2_current_uses As Integer
        <MarshalAs(UnmanagedType.LPWStr)> Public shi2_path As String
        <MarshalAs(UnmanagedType.LPWStr)> Public shi2_passwd As String
    End Structure


    <StructLayout(LayoutKind.Sequential)> _
    Public Structure SHARE_INFO_502
        <MarshalAs(UnmanagedType.LPWStr)> Public shi502_netname As String
        Public shi502_type As Integer
        <MarshalAs(UnmanagedType.LPWStr)> Public shi502_remark As String
        Public shi502_permissions As Integer
        Public shi502_max_uses As Integer
        Public shi502_current_uses As Integer
        <MarshalAs(UnmanagedType.LPWStr)> Public shi502_path As String
        <MarshalAs(UnmanagedType.LPWStr)> Public shi502_passwd As String
        Public shi502_reserved As Integer
        Public shi502_security_descriptor As IntPtr
    End Structure

    ''' <summary>
    ''' The low values name the basic kind of share, and STYPE_SPECIAL is a high bit Or'ed onto
    ''' them, so a special disk share has a value different from STYPE_DISKTREE.
    ''' </summary>
    Public Enum SHARE_TYPE As Long
        STYPE_DISKTREE = &H0
        STYPE_PRINTQ = &H1
        STYPE_DEVICE = &H2
        STYPE_IPC = &H3
        STYPE_SPECIAL = &H80000000
    End Enum

    ''' <summary>
    ''' Managed entry stored by ShareCollection.Add, with the same four values the Add call
    ''' receives.
    ''' </summary>
    Public Structure ShareType
        Public Name As String
        Public Path As String
        Public Type As Integer
        Public Remark As String
    End Structure

    ''' <summary>
    ''' Private declaration; no method shown here calls it.
    ''' </summary>
    <DllImport("Mpr.dll", EntryPoint:="WNetUseConnection")> _
    Private Shared Function WNetUseConnection(ByVal hwndOwner As IntPtr, ByVal lpNetResource As NETRESOURCE, ByVal lpPassword As String, ByVal lpUserID As String, ByVal dwFlags As Integer, ByVal lpAccessName As String, ByVal lpBufferSize As String, ByVal lpResult As String) As Integer
    End Function

    ''' <summary>
    ''' ANSI alias: the NETRESOURCE strings, the password and the user name are passed as
    ''' single-byte text, and CONNECT_* flags go in dwFlags.
    ''' </summary>
    Public Declare Function WNetAddConnection2 Lib "Mpr.dll" Alias "WNetAddConnection2A" (ByRef lpNetResource As NETRESOURCE, ByVal lpPassword As String, ByVal lpUserName As String, ByVal dwFlags As Integer) As Integer

    ''' <summary>
    ''' hwndOwner is the window that owns any credential prompt; ShowWindowsConnectionDialog passes
    ''' its handle argument here.
    ''' </summary>
    Public Declare Function WNetAddConnection3 Lib "Mpr.dll" Alias "WNetAddConnection3A" (ByVal hwndOwner As Int32, ByRef lpNetResource As NETRESOURCE, ByVal lpPassword As String, ByVal lpUserName As String, ByVal dwFlags As Int32) As Integer

    ''' <summary>
    ''' The Auto charset picks the Unicode entry point on current Windows. dwFlags 0 leaves the
    ''' remembered-connection state as it is, and fForce decides whether open files or jobs on the
    ''' connection block the cancel.
    ''' </summary>
    Private Declare Auto Function WNetCancelConnection2 Lib "mpr.dll" (ByVal lpName As String, ByVal dwFlags As Integer, ByVal fForce As Boolean) As Integer

    ''' <summary>
    ''' Share enumeration with the same buffer and count arguments as NetUserEnum; the record layout
    ''' follows the SHARE_INFO_* level passed.
    ''' </summary>
    Public Declare Unicode Function NetShareEnum Lib "netapi32.dll" (ByVal ServerName As String, ByVal level As Integer, _
     ByRef BufPtr As IntPtr, ByVal prefmaxbufferlen As Integer, ByRef entriesread As Integer, ByRef totalentries As Integer, _
     ByRef resume_handle As Integer) As Integer

    Public Declare Unicode Function NetUserModalsGet Lib "netapi32.dll" (ByVal servername As String, ByVal level As UInteger, ByRef bufptr As IntPtr) As Integer

    Public Declare Unicode Function NetShareGetInfo Lib "netapi32.dll" (ByVal ServerName As String, ByVal ShareName As String, ByVal Level As Integer, ByRef BufPtr As IntPtr) As Integer

    ''' <summary>
    ''' Members of a local group come back as LOCALGROUP_MEMBERS_INFO_* records in one buffer, which
    ''' is released with NetApiBufferFree.
    ''' </summary>
    Public Declare Unicode Function NetLocalGroupGetMembers Lib "netapi32.dll" (ByVal ServerName As String, ByVal localGroupName As String, ByVal level As Integer, ByRef BufPtr As IntPtr, ByVal prefmaxbufferlen As Integer, ByRef entriesread As Integer, ByRef totalentries As Integer, ByRef resume_handle As Integer) _
    As Integer

    ''' <summary>
    ''' Writes the address of a "\\name" string to bufptr; GetDCName strips the backslashes and
    ''' frees the buffer.
    ''' </summary>
    <DllImport("Netapi32.dll", EntryPoint:="NetGetDCName", CharSet:=CharSet.Unicode)> _
    Private Shared Function NetGetDCName(ByVal servername As String, ByVal domainname As String, ByRef bufptr As IntPtr) As NetApiStatus
    End Function

    Public Declare Unicode Function NetServerGetInfo Lib "Netapi32" ( _
                   <MarshalAs(UnmanagedType.LPTStr)> ByVal servername As String, _
                   ByVal level As Integer, _
                   ByRef resultbuf As IntPtr) As Integer

    ''' <summary>
    ''' Servername, Domain and ResumeHandle are IntPtr so that zero can be passed. The callers pass
    ''' IntPtr.Zero as the domain to list the primary domain, or a pointer from
    ''' Marshal.StringToHGlobalAuto to scan one named domain.
    ''' </summary>
    Public Declare Unicode Function NetServerEnum Lib "netapi32" (ByVal Servername As IntPtr, _
                ByVal Level As Integer, _
                ByRef bufptr As IntPtr, _
                ByVal PrefMaxLen As Integer, _
                ByRef entriesread As Integer, _
                ByRef TotalEntries As Integer, _
                ByVal serverType As Integer, _
                ByVal Domain As IntPtr, _
                ByVal ResumeHandle As IntPtr) As Integer

    ''' <summary>
    ''' Returns an NTSTATUS value rather than a Win32 code; LsaNtStatusToWinError below converts it.
    ''' </summary>
    Public Declare Unicode Function LsaOpenPolicy Lib "advapi32.dll" (ByRef SystemName As LSA_UNICODE_STRING, _
    ByRef ObjectAttributes As LSA_OBJECT_ATTRIBUTES, _
    ByVal DesiredAccess As Integer, _
    ByRef PolicyHandle As IntPtr) As Integer

    Public Declare Ansi Function LsaClose Lib "advapi32.dll" (ByVal ObjectHandle As IntPtr) As Integer

    Public Declare Ansi Function LsaFreeMemory Lib "advapi32.dll" (ByVal buffer As IntPtr) As Integer

    ''' <summary>
    ''' The accounts holding userRight come back as an array of LSA_ENUMERATION_INFORMATION, and
    ''' CountReturned gives its length.
    ''' </summary>
    Public Declare Ansi Function LsaEnumerateAccountsWithUserRight Lib "advapi32.dll" (ByVal PolicyHandle As IntPtr, ByRef userRight As LSA_UNICODE_STRING, ByRef EnumerationBuffer As IntPtr, ByRef CountReturned As Integer) As Integer

    Public Declare Ansi Function LsaQueryInformationPolicy Lib "advapi32.dll" (ByVal PolicyHandle As IntPtr, ByVal InformationClass As UInteger, ByRef Buffer As IntPtr) As Integer

    ''' <summary>
    ''' Converts an NTSTATUS from the Lsa* calls into a Win32 error code, which Win32Exception can
    ''' then describe.
    ''' </summary>
    Public Declare Ansi Function LsaNtStatusToWinError Lib "advapi32.dll" (ByVal Status As Integer) As Integer

    ''' <summary>
    ''' This method establishes an IPC$ session with the server using the given credentials
    ''' Name : EstablishSession()
    ''' Parameter 1 : ServerName (string)
    ''' Parameter 2 : UserName(string)
    ''' Parameter 3 : Password(string)
    ''' Parameter 4 : lErrorCode(Integer) result of the connection call
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub EstablishSession(ByVal ServerName As String, ByVal UserName As String, ByVal Password As String, ByRef lErrorCode As Integer, Optional ByVal WindowHandle As Long = 0)
        ' Connects to the server's IPC$ share with the given credentials and reports the WNet
        ' result through lErrorCode: 0 on success, a Win32 error code on failure, or -1 after an
        ' exception. WindowHandle is not used. The connection is added with
        ' CONNECT_UPDATE_PROFILE, which asks Windows to remember it in the user's profile.
        Dim RetVal As Integer
        Try
            Dim Resource As New NETRESOURCE()
            Dim RemotePath As String
            'Set Remote Path
            RemotePath = ""
            ' The UNC path names the server's IPC$ share; for example, the server name FS01 gives
            ' \\FS01\IPC$. Any existing connection to that path is cancelled first without
            ' forcing, so the following add starts fresh under UserName and Password; Windows
            ' refuses a second connection to one server under different credentials from the same
            ' logon session.
            RemotePath = "\\" & ServerName & "\IPC$"
            'cancel any previous session
            RetVal = WNetCancelConnection2(RemotePath, 0, False)
            'Set NetResource variable
            Resource.dwType = ResourceType.RESOURCETYPE_ANY
            ' The return code of the connect call that follows, 0 on success, becomes lErrorCode.
            Resource.lpRemoteName = RemotePath
            'Make the connection
            RetVal = WNetAddConnection2(Resource, Password, UserName, CONNECT_UPDATE_PROFILE)
        Catch ex As Exception
            ' The exception is not logged; the caller sees only -1 in lErrorCode.
            RetVal = -1
        End Try
        lErrorCode = RetVal
    End Sub

    Public Shared Sub RemoveSession(ByVal ServerName As String, ByRef lErrorCode As Integer)
        ' Cancels the IPC$ connection to ServerName without forcing it and writes the WNet code (0
        ' on success) into lErrorCode, or -1 after an exception. Because fForce is False, a
        ' connection still in use by open files or jobs is not cancelled, and the code reports
        ' that failure.
        Dim RetVal As Integer
        Try
            Dim strPathName As String = ""
            strPathName = "\\" & ServerName & "\IPC$"
            'cancel any previous session
            RetVal = WNetCancelConnection2(strPathName, 0, False)
        Catch ex As Exception
            RetVal = -1
        End Try
        lErrorCode = RetVal
    End Sub

    Public Shared Function ShowWindowsConnectionDialog(ByVal handle As Integer, ByVal Servername As String, Optional ByRef sessionStatus As Integer = 0) As Boolean
        ' Returns True only when WNetAddConnection3 returns 0. On a nonzero result the code is
        ' written to sessionStatus, while on success sessionStatus keeps the caller's value. The
        ' connection made here is not removed by this method.
        Dim nr As New NETRESOURCE
        Dim blnstatus As Boolean = False
        Dim lngstatus As Integer
        Dim strpathname As String = String.Empty
        Try
            strpathname = "\\" & Servername
            ' The remote name is the bare \\server rather than a share.
            nr.dwType = ResourceType.RESOURCETYPE_DISK
            nr.lpRemoteName = strpathname
            ' With no user name or password given, the system may prompt the user with a
            ' credential dialog owned by handle.
            lngstatus = WNetAddConnection3(handle, nr, Nothing, Nothing, CONNECT_INTERACTIVE Or CONNECT_UPDATE_PROFILE)
            If lngstatus = 0 Then
                blnstatus = True
            Else
                sessionStatus = lngstatus
                blnstatus = False
            End If
        Catch ex As Exception
            ' After an exception, a forced cancel of \\Servername removes any connection that may
            ' have been made. sessionStatus is not set on this path, and the method returns False.
            lngstatus = WNetCancelConnection2(strpathname, 0, True)
            blnstatus = False
        End Try
        Return blnstatus
    End Function
    ''' <summary>
    ''' This method is used retrieve the DC Name on the ServerName and FromDomain passed of it is not null, else on the current domain
    ''' Name : GetDCName
    ''' Parameter1 : ServerName(String)
    ''' Parameter2 : FromDomain(String)
    ''' Return Type : DCName(String)
    ''' </summary>
    ''' <param name="strServername"></param>
    ''' <param name="strDomainname"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetDCName(ByVal strServername As String, ByVal strDomainname As String) As String
        ' Returns the name that NetGetDCName reports for strDomainname, without the leading
        ' backslashes, or an empty string when the lookup fails. The server argument is passed as
        ' Nothing, so the lookup is made from the local computer, and strServername is not read.
        Dim ErrCode As NetApiStatus
        Dim bufPtr As IntPtr = IntPtr.Zero
        GetDCName = String.Empty
        Try
            ' NetGetDCName returns the primary domain controller of the domain; a domain name of
            ' Nothing means the local computer's primary domain.
            ErrCode = NetGetDCName(Nothing, strDomainname, bufPtr)
            If ErrCode = NetApiStatus.Success Then
                GetDCName = Marshal.PtrToStringAuto(bufPtr)
                ' Replace removes every "\\" pair, not just the leading one; for a plain host name
                ' only the prefix matches, so \\DC01 becomes DC01.
                If GetDCName.StartsWith("\\") Then
                    GetDCName = GetDCName.Replace("\\", "").Trim()
                End If
            ElseIf ErrCode = NetApiStatus.DCNotFound Then
                'DC not found in the specifed domain
                WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetDCName1")
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetDCName2")
        Finally
            ' The buffer is freed on every path, including when the call failed and bufPtr is
            ' still zero.
            NetApiBufferFree(bufPtr)
        End Try
        Return GetDCName
    End Function

    Public Shared Function GetDomainList(ByVal StrDatabasePath As String) As Integer
        ' Enumerates the domains visible on the network and appends one row per domain name to the
        ' domains table of the configured back end. Returns 0 on success, the NetServerEnum code
        ' when enumeration fails, or Err.Number after an exception. Nothing here checks for names
        ' already in the table.
        Dim pBuf As System.IntPtr
        Dim entriesread, totalentries As Integer
        ' prefMaxLen -1 asks the system to allocate a buffer as large as the result needs, so the
        ' records come back in one buffer.
        Dim prefMaxLen As Integer = -1
        Dim Level As Integer = 100
        Dim ResultCode As Integer
        Dim DomainDetail As SERVER_INFO_100            ' The user record(returned by the system)
        Dim iCounter As Integer
        Dim retpuncode As Integer = 0
        Dim objcn As Object = Nothing
        Dim objrs As Object = Nothing
        Dim blnrs As Boolean = False
        Dim iret As Boolean = False
        Try
            pBuf = Nothing
            ' Level 100 returns SERVER_INFO_100 records. SV_TYPE_DOMAIN_ENUM turns the server list
            ' into a list of domain names, and IntPtr.Zero as the domain means the primary domain.
            ' The resume handle is Zero, so nothing continues after ERROR_MORE_DATA.
            ResultCode = NetServerEnum(IntPtr.Zero, Level, pBuf, prefMaxLen, entriesread, totalentries, Utilities.SV_TYPE_DOMAIN_ENUM, IntPtr.Zero, IntPtr.Zero)
            If ResultCode = 0 Or ResultCode = Utilities.ERROR_MORE_DATA Then
                Dim iptr As IntPtr = pBuf
                Try
                    ' BackEndDatabase chooses the store: an MDB file at StrDatabasePath, opened
                    ' with OpenConnection and OpenRecordSet, or the SQL database named by
                    ' GetSQLDBName, opened with the Ex helpers. Any other setting opens nothing,
                    ' and no rows are written.
                    If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                        iret = OpenConnection(objcn, StrDatabasePath)
                        If iret = True Then
                            ' The clause where 1=2 matches no rows, so the recordset opens empty
                            ' but with the table's columns, ready for AddNew; it is opened
                            ' dynamic, pessimistic and client-side.
                            blnrs = OpenRecordSet(objrs, "Select * from tblDomains where 1=2", objcn, mGlob.CursorTypeEnum.adOpenDynamic, mGlob.LockTypeEnum.adLockPessimistic, mGlob.CursorLocationEnum.adUseClient)
                        End If
                    ElseIf ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
                        iret = OpenDBConnectionEx(objcn, ADConnectionManager.GetSQLDBName)
                        If iret = True Then
                            ' The SQL table name is a prefix from GetSQLTablesName followed by
                            ' MainDBtblDomains, in brackets so that it may contain spaces.
                            blnrs = OpenRecordsetEx(objcn, objrs, "Select * from [" & ADConnectionManager.GetSQLTablesName & "MainDBtblDomains" & "] where 1=2")
                        End If
                    End If
                    ' If the connection or the recordset failed to open, the loop still walks
                    ' every record but writes nothing, and the method still returns 0.
                    For iCounter = 0 To entriesread - 1
                        ' The records sit back to back in the unmanaged buffer, so advancing iptr
                        ' by the marshaled size of one SERVER_INFO_100 reaches the next one. That
                        ' size is 16 bytes in a 64-bit process (an Int32 padded to 8, then a
                        ' pointer) and 8 bytes in a 32-bit process.
                        DomainDetail = CType(Marshal.PtrToStructure(iptr, GetType(SERVER_INFO_100)), SERVER_INFO_100)
                        If iret = True Then
                            If blnrs = True Then
                                objrs.AddNew()
                                ' Only the name column is set; the other columns of the new row
                                ' take their table defaults.
                                objrs("Domain Name") = DomainDetail.sv100_name
                                objrs.Update()
                            End If
                        End If
                        ' Move the pointer forward
                        iptr = New System.IntPtr(iptr.ToInt64() + Marshal.SizeOf(DomainDetail))
                    Next
                    ' The recordset is closed before its connection, and the back-end choice again
                    ' picks the matching pair of helpers.
                    If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                        CloseRecordset(objrs, True)
                    Else
                        CloseRecordsetEx(objrs)
                    End If
                    If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                        CloseConnection(objcn)
                    Else
                        CloseDBConnectionEx(objcn)
                    End If
                Catch ex As Exception
                    ' Err.Number is set from the caught exception, so the caller receives a VB
                    ' error number here rather than a Win32 code.
                    retpuncode = Err.Number
                    WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetDomainList1")
                End Try
            Else
                retpuncode = ResultCode
            End If
        Catch ex As Exception
            retpuncode = Err.Number
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetDomainList")
        Finally
            ' The NetApi buffer is released whether or not the database work succeeded.
            If IntPtr.Zero <> pBuf Then
                NetApiBufferFree(pBuf)

            End If
        End Try
        Return retpuncode
    End Function

    Public Shared Function GetDomainsCollections(ByRef lstDomaainList As List(Of String)) As Boolean
        ' Adds the names of visible domains to lstDomaainList, skipping names already present, and
        ' returns True when the list holds at least one name afterwards. Names that were in the
        ' list before the call count too, so True does not prove that the enumeration worked. If
        ' lstDomaainList is Nothing, Contains or Count throws, the exception is logged, and the
        ' result is False.
        Dim pBuf As System.IntPtr
        Dim entriesread, totalentries As Integer
        Dim prefMaxLen As Integer = -1
        Dim Level As Integer = 100
        Dim ResultCode As Integer
        Dim DomainDetail As SERVER_INFO_100 = Nothing
        Dim i As Integer
        Dim retpuncode As Integer = 0
        Dim blnGetDomainCollection As Boolean = False

        Try
            pBuf = Nothing
            ResultCode = NetServerEnum(IntPtr.Zero, Level, pBuf, prefMaxLen, entriesread, totalentries, Utilities.SV_TYPE_DOMAIN_ENUM, IntPtr.Zero, IntPtr.Zero)
            If ResultCode = 0 Or ResultCode = Utilities.ERROR_MORE_DATA Then
                Dim iptr As IntPtr = pBuf
                Try
                    For i = 0 To entriesread - 1
                        DomainDetail = CType(Marshal.PtrToStructure(iptr, GetType(SERVER_INFO_100)), SERVER_INFO_100)
                        ' Contains is a linear, case-sensitive comparison, so "CORP" and "corp"
                        ' would both be kept, and each check costs time in proportion to the list
                        ' length.
                        If Not lstDomaainList.Contains(DomainDetail.sv100_name) Then
                            lstDomaainList.Add(DomainDetail.sv100_name)
                        End If
                        ' Move the pointer forward
                        iptr = New System.IntPtr(iptr.ToInt64() + Marshal.SizeOf(DomainDetail))
                    Next

                Catch ex As Exception
                    retpuncode = Err.Number
                    WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetDomainsCollections2")
                End Try
            Else
                retpuncode = ResultCode
            End If
            If lstDomaainList.Count > 0 Then
                blnGetDomainCollection = True
            End If
        Catch ex As Exception
            retpuncode = Err.Number
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetDomainsCollections1")
        Finally
            If IntPtr.Zero <> pBuf Then
                NetApiBufferFree(pBuf)
            End If
        End Try
        Return blnGetDomainCollection
    End Function
    ''' <summary>
    ''' API to retrieve the Computer objects in the domain(Nt-2000-xp-server3,xp-server6)with the details of Domain Name,Host Name and Server Type
    ''' Name : GetComputersInDomain
    ''' Parameter1 : DomainName(String)
    ''' Parameter2 : StrDataBasePath(String)
    ''' Return Type : Integer (1 on success, 0 on failure)
    ''' </summary>
    ''' <param name="DomainName"></param>
    ''' <param name="StrDataBasePath"></param>
    ''' <param name="blnLocalCred"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetComputersInDomain(ByVal DomainName As String, ByVal StrDataBasePath As String, ByVal Username As String, ByVal Password As String, ByVal blnLocalCred As Boolean) As Integer
        ' Enumerates the servers in DomainName and appends one row per kept server to the servers
        ' table of the configured back end, with the domain, the host name and "DC" or "Member".
        ' Returns 1 when the enumeration succeeded and no exception was caught, and 0 otherwise.
        ' Servers with the Unix/Xenix bit are skipped, and when credentials are given or
        ' blnLocalCred is set, each host must also pass IsHostingComputerSystem.
        Dim pBuf As System.IntPtr
        Dim entriesread, totalentries As Integer
        Dim prefMaxLen As Integer = -1
        Dim Level As Integer = 101
        Dim ResultCode As Integer
        Dim DomainDetail As SERVER_INFO_101  ' The user record(returned by the system)
        Dim i As Integer
        Dim retpuncode As Integer = 0
        Dim objresultdata As Integer = 0
        Dim objcn As Object = Nothing
        Dim objrs As Object = Nothing
        Dim objosname As Integer = 0
        Dim blnrs As Boolean = False
        Dim blncn As Boolean = False

        Try
            pBuf = Nothing
            ' Level 101 adds version and type bits to each record. StringToHGlobalAuto copies the
            ' domain name into unmanaged memory as a wide string, matching the Unicode
            ' declaration.
            ResultCode = NetServerEnum(IntPtr.Zero, Level, pBuf, prefMaxLen, entriesread, totalentries, Utilities.SV_TYPE_SERVER, Marshal.StringToHGlobalAuto(DomainName), IntPtr.Zero)
            If ResultCode = 0 Or ResultCode = Utilities.ERROR_MORE_DATA Then
                Dim iptr As IntPtr = pBuf
                Try
                    If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                        blncn = OpenConnection(objcn, StrDataBasePath)
                        If blncn = True Then
                            blnrs = OpenRecordSet(objrs, "Select * from tblServers where 1=2", objcn, mGlob.CursorTypeEnum.adOpenDynamic, mGlob.LockTypeEnum.adLockPessimistic, mGlob.CursorLocationEnum.adUseClient)
                        End If
                    ElseIf ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
                        blncn = OpenDBConnectionEx(objcn, ADConnectionManager.GetSQLDBName)
                        If blncn = True Then
                            blnrs = OpenRecordsetEx(objcn, objrs, "Select * from [" & ADConnectionManager.GetSQLTablesName & "MainDBtblServers" & "] where 1=2")
                        End If
                    End If
                    For i = 0 To entriesread - 1
                        DomainDetail = CType(Marshal.PtrToStructure(iptr, GetType(SERVER_INFO_101)), SERVER_INFO_101)
                        ' &H800 is MACHINETYPE.UnixOrXenix; servers carrying it are passed over,
                        ' but the pointer still advances at the bottom of the loop.
                        If (DomainDetail.sv101_Type And &H800) = 0 Then
                            objosname = GetOSType(DomainDetail.sv101_version_major, DomainDetail.sv101_version_minor, DomainDetail.sv101_Type)
                            ' objresultdata is 0 in this overload, so (objresultdata And 0) is 0,
                            ' AndAlso short-circuits to False, False And objosname gives 0, and
                            ' Not 0 is True. The GetOSType result therefore does not change the
                            ' outcome, and a row is written exactly when both blncn and blnrs are
                            ' True.
                            If Not (((objresultdata And 0) AndAlso objresultdata) And objosname) AndAlso (blncn And blnrs) Then
                                Dim strdnsname As String = String.Empty
                                ' Host checking runs when both credentials are non-blank or
                                ' blnLocalCred is set. When only one of the two is supplied and
                                ' blnLocalCred is False, every remaining server is written without
                                ' a check.
                                If (Not String.IsNullOrWhiteSpace(Username) And Not String.IsNullOrWhiteSpace(Password)) Or blnLocalCred Then
                                    ' A host is written only when IsHostingComputerSystem returns
                                    ' True for it; Username and Password are passed on as given,
                                    ' and they may be blank when blnLocalCred is set.
                                    If IsHostingComputerSystem(DomainDetail.sv101_name, Username, Password, DomainName) Then
                                        strdnsname = DomainDetail.sv101_name
                                    Else
                                        ' Move the pointer forward
                                        iptr = New System.IntPtr(iptr.ToInt64() + Marshal.SizeOf(DomainDetail))
                                        ' Continue For skips the pointer step at the end of the
                                        ' loop body, which is why the pointer is advanced just
                                        ' above. Without that step the next pass would read the
                                        ' same record again, and the last records would never be
                                        ' read.
                                        Continue For
                                    End If
                                Else
                                    strdnsname = DomainDetail.sv101_name
                                End If

                                objrs.AddNew()
                                objrs("Domain Name") = DomainName
                                objrs("Host Name") = strdnsname
                                ' A server with either the domain-controller or the
                                ' backup-domain-controller bit is labelled "DC"; all other kept
                                ' servers are labelled "Member".
                                If (DomainDetail.sv101_Type And SV_TYPE_DOMAIN_CTRL) <> 0 OrElse (DomainDetail.sv101_Type And SV_TYPE_DOMAIN_BAKCTRL) <> 0 Then
                                    objrs("Server Type") = "DC"
                                Else
                                    objrs("Server Type") = "Member"
                                End If
                                objrs.Update()
                            End If
                        End If
                        ' Move the pointer forward
                        iptr = New System.IntPtr(iptr.ToInt64() + Marshal.SizeOf(DomainDetail))
                    Next
                Catch ex As Exception
                    retpuncode = Err.Number
                    WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetComputersInDomain 2P1")
                End Try
            Else
                retpuncode = ResultCode
                WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetComputersInDomain 2P2")
            End If
        Catch ex As Exception
            retpuncode = Err.Number
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetComputersInDomain 2P")
        Finally
            ' The cleanup runs on every path, so the close helpers are called even when
            ' enumeration failed and objrs and objcn are still Nothing.
            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                CloseRecordset(objrs, True)
            Else
                CloseRecordsetEx(objrs)
            End If
            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                CloseConnection(objcn)
            Else
                CloseDBConnectionEx(objcn)
            End If
            If IntPtr.Zero <> pBuf Then
                NetApiBufferFree(pBuf)
            End If
        End Try
        ' A run in which the connection or recordset failed to open still returns 1, because only
        ' a failing enumeration call or a caught exception sets retpuncode.
        If retpuncode = 0 Then
            GetComputersInDomain = 1
        Else
            GetComputersInDomain = 0
        End If
        Return GetComputersInDomain
    End Function
    ''' <summary>
    ''' API to retrieve the Computer objects in the domain(Nt-2000-xp-server3,xp-server6)with the details of Domain Name,Host Name and Server Type
    ''' Name : GetComputersInDomain
    ''' Parameter1 : DomainName(String)
    ''' Parameter2 : StrDataBasePath(String)
    ''' Parameter3 : QueryName(string)
    ''' Return Type : Integer (1 on success, 0 on failure)
    ''' </summary>
    ''' <param name="DomainName"></param>
    ''' <param name="StrDataBasePath"></param>
    ''' <param name="strQuery"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetComputersInDomain(ByVal DomainName As String, ByVal StrDataBasePath As String, ByVal strQuery As String) As Integer
        ' Runs the same scan as the five-argument overload, but the target table comes from
        ' strQuery and no host check is made. Every listed server without the Unix/Xenix bit is
        ' written, provided the connection and recordset opened.
        Dim pBuf As System.IntPtr
        Dim entriesread, totalentries As Integer
        Dim prefMaxLen As Integer = -1
        Dim Level As Integer = 101
        Dim ResultCode As Integer
        Dim DomainDetail As SERVER_INFO_101  ' The user record(returned by the system)
        Dim i As Integer
        Dim retpuncode As Integer = 0
        Dim objresultdata As Integer = 0
        Dim objcn As Object = Nothing
        Dim objrs As Object = Nothing
        Dim objosname As Integer = 0
        Dim blnrs As Boolean = False
        Dim blncn As Boolean = False

        Try
            pBuf = Nothing
            ResultCode = NetServerEnum(IntPtr.Zero, Level, pBuf, prefMaxLen, entriesread, totalentries, Utilities.SV_TYPE_SERVER, Marshal.StringToHGlobalAuto(DomainName), IntPtr.Zero)
            If ResultCode = 0 Or ResultCode = Utilities.ERROR_MORE_DATA Then
                Dim iptr As IntPtr = pBuf
                Try
                    If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                        blncn = OpenConnection(objcn, StrDataBasePath)
                        If blncn = True Then
                            ' strQuery must be a SELECT with no WHERE clause, because " where 1=2"
                            ' is appended: "Select * from tblServers" becomes "Select * from
                            ' tblServers where 1=2", an empty recordset with that table's columns.
                            ' The same text is used for both back ends, so it has to name a table
                            ' that exists in whichever one is configured.
                            blnrs = OpenRecordSet(objrs, strQuery & " where 1=2", objcn, mGlob.CursorTypeEnum.adOpenDynamic, mGlob.LockTypeEnum.adLockPessimistic, mGlob.CursorLocationEnum.adUseClient)
                        End If
                    ElseIf ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
                        blncn = OpenDBConnectionEx(objcn, ADConnectionManager.GetSQLDBName)
                        If blncn = True Then
                            blnrs = OpenRecordsetEx(objcn, objrs, strQuery & " where 1=2")
                        End If
                    End If
                    For i = 0 To entriesread - 1
                        DomainDetail = CType(Marshal.PtrToStructure(iptr, GetType(SERVER_INFO_101)), SERVER_INFO_101)
                        If (DomainDetail.sv101_Type And &H800) = 0 Then
                            objosname = GetOSType(DomainDetail.sv101_version_major, DomainDetail.sv101_version_minor, DomainDetail.sv101_Type)
                            ' The same reduction applies as in the five-argument overload: with
                            ' objresultdata at 0, the left side is True, so only blncn And blnrs
                            ' decides whether a row is written.
                            If Not (((objresultdata And 0) AndAlso objresultdata) And objosname) AndAlso (blncn And blnrs) Then
                                objrs.AddNew()
                                objrs("Domain Name") = DomainName
                                objrs("Host Name") = DomainDetail.sv101_name
                                If (DomainDetail.sv101_Type And SV_TYPE_DOMAIN_CTRL) <> 0 OrElse (DomainDetail.sv101_Type And SV_TYPE_DOMAIN_BAKCTRL) <> 0 Then
                                    objrs("Server Type") = "DC"
                                Else
                                    objrs("Server Type") = "Member"
                                End If
                                objrs.Update()
                            End If
                        End If
                        ' Move the pointer forward
                        iptr = New System.IntPtr(iptr.ToInt64() + Marshal.SizeOf(DomainDetail))
                    Next
                Catch ex As Exception
                    retpuncode = Err.Number
                    WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetComputersInDomain 3P1")
                End Try
            Else
                retpuncode = ResultCode
                WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetComputersInDomain 3P2")
            End If
        Catch ex As Exception
            retpuncode = Err.Number
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetComputersInDomain 3P")
        Finally
            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                CloseRecordset(objrs, True)
            Else
                CloseRecordsetEx(objrs)
            End If
            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                CloseConnection(objcn)
            Else
                CloseDBConnectionEx(objcn)
            End If
            If IntPtr.Zero <> pBuf Then
                NetApiBufferFree(pBuf)
            End If
        End Try
        If retpuncode = 0 Then
            GetComputersInDomain = 1
        Else
            GetComputersInDomain = 0
        End If
        Return GetComputersInDomain
    End Function

    ''' <summary>
    ''' Unix and Xenix servers are skipped. lngOSType 0 keeps every other listed server. Otherwise it
    ''' is an Or of OS_TYPE_* constants, and a server is kept only when its GetOSType value shares a
    ''' bit with it.
    ''' </summary>
    Public Shared Function GetComputersCollectionsInDomain(ByVal DomainName As String, ByRef ComputerItems As List(Of String), ByVal lngOSType As Integer) As Integer
        ' Adds to ComputerItems the names of servers in DomainName that pass the OS filter and
        ' IsHostingComputerSystem, skipping names already listed. The result is -1 on success and
        ' 0 on failure, because CInt converts a Boolean True to -1.
        Dim pBuf As System.IntPtr
        Dim entriesread, totalentries As Integer
        Dim prefMaxLen As Integer = -1
        Dim Level As Integer = 101
        Dim ResultCode As Integer
        Dim DomainDetail As SERVER_INFO_101  ' The user record(returned by the system)
        Dim i As Integer
        Dim retpuncode As Integer = 0
        Dim objresultdata As Integer = 0
        Dim GetOSType1 As Integer = 0

        Try
            ' A Nothing list is replaced by a new one, and because ComputerItems is ByRef the
            ' caller receives that list.
            If IsNothing(ComputerItems) Then
                ComputerItems = New List(Of String)
            End If
            objresultdata = lngOSType
            pBuf = Nothing
            ResultCode = NetServerEnum(IntPtr.Zero, Level, pBuf, prefMaxLen, entriesread, totalentries, Utilities.SV_TYPE_SERVER, Marshal.StringToHGlobalAuto(DomainName), IntPtr.Zero)
            If ResultCode = 0 Or ResultCode = Utilities.ERROR_MORE_DATA Then
                Dim iptr As IntPtr = pBuf
                Try
                    For i = 0 To entriesread - 1
                        DomainDetail = CType(Marshal.PtrToStructure(iptr, GetType(SERVER_INFO_101)), SERVER_INFO_101)
                        If (DomainDetail.sv101_Type And &H800) = 0 Then
                            ' The OS filter applies only to a nonzero mask; when lngOSType is 0,
                            ' GetOSType is not called at all.
                            If objresultdata <> 0 Then
                                ' GetOSType returns text, which the implicit conversion turns back
                                ' into an Integer; an unrecognised version gives "0" and so fails
                                ' every nonzero mask.
                                GetOSType1 = GetOSType(DomainDetail.sv101_version_major, DomainDetail.sv101_version_minor, DomainDetail.sv101_Type)
                                ' Example: a mask of OS_TYPE_WINDOWS_7 Or
                                ' OS_TYPE_WINDOWS_2008_SERVER_R2 is &H300. A 6.1 server with the
                                ' &H8000 bit maps to &H200, and &H300 And &H200 is &H200, which is
                                ' nonzero, so the server is kept; a 6.0 workstation maps to &H40,
                                ' which shares no bit with the mask and is dropped.
                                If (objresultdata And GetOSType1) <> 0 Then
                                    ' AndAlso runs the cheap Contains check first, so
                                    ' IsHostingComputerSystem is not called for a name already in
                                    ' the list; empty strings are passed for the user name and
                                    ' password.
                                    If (Not ComputerItems.Contains(DomainDetail.sv101_name)) AndAlso IsHostingComputerSystem(DomainDetail.sv101_name, "", "", DomainName) Then
                                        ComputerItems.Add(DomainDetail.sv101_name)
                                    End If
                                End If
                            Else
                                If (Not ComputerItems.Contains(DomainDetail.sv101_name)) AndAlso IsHostingComputerSystem(DomainDetail.sv101_name, "", "", DomainName) Then
                                    ComputerItems.Add(DomainDetail.sv101_name)
                                End If
                            End If
                        End If
                        ' Move the pointer forward
                        iptr = New System.IntPtr(iptr.ToInt64() + Marshal.SizeOf(DomainDetail))
                    Next
                Catch ex As Exception
                    retpuncode = Err.Number
                    WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetComputersCollectionsInDomain1")
                End Try
            Else
                retpuncode = ResultCode
                WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetComputersCollectionsInDomain2")
            End If

        Catch ex As Exception
            retpuncode = Err.Number
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetComputersCollectionsInDomain")
        Finally
            If IntPtr.Zero <> pBuf Then
                NetApiBufferFree(pBuf)
            End If
        End Try
        Dim blnRet As Boolean
        ' This line assigns a comparison to blnRet rather than making a double assignment.
        ' CInt(True) is -1, so success returns -1 and failure returns 0, and callers must test for
        ' a nonzero result rather than for 1.
        blnRet = retpuncode = 0
        Return CInt(blnRet)

    End Function

    Public Shared Function CheckIsDC(ByVal hostName As String) As Boolean
        ' Asks hostName for its level-101 server information and returns True when the type bits
        ' include domain controller or backup domain controller. Any failure, including an
        ' unreachable host or a refused call, returns False.
        Dim objServerInfo As IntPtr
        Dim Si As SERVER_INFO_101
        Dim ReturnStatus As Integer = 0
        Dim IsdcStatus As Boolean = False
        Try
            objServerInfo = Nothing
            ReturnStatus = NetServerGetInfo(hostName, 101, objServerInfo)
            If ReturnStatus = 0 Then
                Si = New SERVER_INFO_101
                Si = CType(Marshal.PtrToStructure(objServerInfo, GetType(SERVER_INFO_101)), SERVER_INFO_101)
                If (Si.sv101_Type And SV_TYPE_DOMAIN_CTRL) <> 0 OrElse (Si.sv101_Type And SV_TYPE_DOMAIN_BAKCTRL) <> 0 Then
                    IsdcStatus = True
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "CheckIsDC")
        Finally
            ' The buffer is freed whether or not the call succeeded; a failed call leaves
            ' objServerInfo at zero, and the free is skipped.
            If IntPtr.Zero <> objServerInfo Then
                NetApiBufferFree(objServerInfo)
            End If
        End Try
        Return IsdcStatus
    End Function

    Public Shared Function ConvertComObjectToDate(ByVal input As Object) As Date
        ' Turns an ADSI large-integer value into a local Date. Nothing gives the year-1601 value
        ' built below, which callers use as a no-value marker. An input that cannot be cast or
        ' converted is logged, and the function then returns Date's default value, since no Return
        ' runs after the Catch.
        Dim obj As ActiveDs.IADsLargeInteger
        Dim LowDate As Date = New Date(1601, 1, 1, 0, 0, 0, 0, 0)
        Dim longTimeBytes As Byte() = New Byte(7) {}
        Try
            If IsNothing(input) Then
                Return LowDate
            End If
            obj = CType(input, ActiveDs.IADsLargeInteger)
            ' Copying the raw bytes treats LowPart as unsigned. Arithmetic such as HighPart * 2^32
            ' + LowPart would subtract 2^32 whenever LowPart has its top bit set, because LowPart
            ' is a signed Int32. Little-endian order puts LowPart in bytes 0-3 and HighPart in
            ' bytes 4-7.
            BitConverter.GetBytes(obj.LowPart).CopyTo(longTimeBytes, 0)
            BitConverter.GetBytes(obj.HighPart).CopyTo(longTimeBytes, 4)
            ' FromFileTime reads the 64-bit count of 100-nanosecond intervals since the start of
            ' 1601 UTC and converts it to local time. For example, HighPart 0 and LowPart 10000000
            ' give one second after that epoch, shifted to the local zone, and a count of 0 gives
            ' the epoch itself.
            Return Date.FromFileTime(BitConverter.ToInt64(longTimeBytes, 0))
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ConvertComObjectToDate")
        Finally
            longTimeBytes = Nothing
            obj = Nothing
        End Try
    End Function


    Public Shared Function GetOSType(ByVal majorversion As Integer, ByVal minorversion As Integer, ByVal ostype As Integer) As String
        ' Maps a server's major and minor version and its type bits to one OS_TYPE_* value and
        ' returns it as text, for example "512". Server editions are recognised by ServerNT
        ' &H8000, DomainController &H8 or BackupDomainController &H10, and workstation editions by
        ' Server &H2. A version outside 5.0–5.2 and 6.0–6.2, or a type with none of the tested
        ' bits, gives "0".
        Dim intRet As Integer = 0
        Dim intResult1 As Integer
        Dim intResult2 As Integer
        Dim intResult3 As Integer
        Dim intResult4 As Integer
        Try
            Select Case majorversion
                Case 5
                    Select Case minorversion
                        Case 0
                            intResult1 = ostype And &H8000
                            intResult2 = ostype And &H8
                            intResult3 = ostype And &H10
                            intResult4 = ostype And &H2
                            ' For version 5.0, any of the three server bits means Windows 2000
                            ' Server, and only without them does the &H2 bit mean Professional, so
                            ' a domain controller cannot map to the workstation edition.
                            If intResult1 > 0 Or intResult2 > 0 Or intResult3 > 0 Then
                                intRet = Utilities.OS_TYPE_WINDOWS_2000_SERVER
                            ElseIf intResult4 > 0 Then
                                intRet = Utilities.OS_TYPE_WINDOWS_2000_PROFESSIONAL
                            End If
                        ' Version 5.1 has no server edition in this mapping: with the &H2 bit it
                        ' maps to XP Professional, even when server bits are also set.
                        Case 1
                            intResult1 = ostype And &H2
                            If intResult1 > 0 Then
                                intRet = Utilities.OS_TYPE_WINDOWS_XP_PROFESSIONAL
                            End If

                        ' Version 5.2 has no workstation branch, so a 5.2 machine without any of
                        ' the three server bits returns "0".
                        Case 2
                            intResult1 = ostype And &H8000
                            intResult2 = ostype And &H8
                            intResult3 = ostype And &H10
                            If intResult1 > 0 Or intResult2 > 0 Or intResult3 > 0 Then
                                intRet = Utilities.OS_TYPE_WINDOWS_2003_SERVER
                            End If
                    End Select
                Case 6
                    Select Case minorversion
                        Case 0
                            intResult1 = ostype And &H8000
                            intResult2 = ostype And &H8
                            intResult3 = ostype And &H10
                            intResult4 = ostype And &H2
                            If intResult1 > 0 Or intResult2 > 0 Or intResult3 > 0 Then
                                intRet = Utilities.OS_TYPE_WINDOWS_2008_SERVER
                            ElseIf intResult4 > 0 Then
                                intRet = Utilities.OS_TYPE_WINDOWS_VISTA
                            End If

                        ' Example: major 6, minor 1 and sv101_Type &H8002 (ServerNT plus Server)
                        ' has &H8000 set, so the result is OS_TYPE_WINDOWS_2008_SERVER_R2, &H200,
                        ' returned as "512". With type &H1002 no server bit is set but &H2 is,
                        ' giving OS_TYPE_WINDOWS_7, returned as "256".
                        Case 1
                            intResult1 = ostype And &H8000
                            intResult2 = ostype And &H8
                            intResult3 = ostype And &H10
                            intResult4 = ostype And &H2
                            If intResult1 > 0 Or intResult2 > 0 Or intResult3 > 0 Then
                                intRet = Utilities.OS_TYPE_WINDOWS_2008_SERVER_R2
                            ElseIf intResult4 > 0 Then
                                intRet = Utilities.OS_TYPE_WINDOWS_7
                            End If
                        Case 2

                            intResult1 = ostype And &H8000
                            intResult2 = ostype And &H8
                            intResult3 = ostype And &H10
                            intResult4 = ostype And &H2
                            If intResult1 > 0 Or intResult2 > 0 Or intResult3 > 0 Then
                                intRet = Utilities.OS_TYPE_WINDOWS_SERVER_2012
                            ElseIf intResult4 > 0 Then
                                intRet = Utilities.OS_TYPE_WINDOWS_8
                            End If
                    End Select
            End Select
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetOSType")
        End Try
        ' CStr gives the decimal text of the flag; callers that assign the result to an Integer
        ' rely on the implicit conversion back, so "0" means that nothing matched.
        Return CStr(intRet)
    End Function
    ''' <summary>
    ''' This function is used to get the computer Domain NAme
    ''' Name : GetComputerDomainName
    ''' Parameter1 : strComputerName(string)
    ''' Parameter2 : blnEstablishSession(Boolean)
    ''' Parameter3 : strUserName(string)
    ''' Parameter4 : strpassword(string)
    ''' Parameter5 : strNetBiosDomainName(string)
    ''' Parameter6 : varErrorInfo(object) error information
    ''' Returm Type :Boolean
    ''' </summary>
    ''' <param name="strComputerName"></param>
    ''' <param name="blnEstablishSession"></param>
    ''' <param name="strUserName"></param>
    ''' <param name="strPassword"></param>
    ''' <param name="strNetBiosDomainName"></param>
    ''' <param name="varErrorInfo"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetComputerDomainName(ByVal strComputerName As String, ByVal blnEstablishSession As Boolean, ByVal strUserName As String, ByVal strPassword As String, ByRef strNetBiosDomainName As String, ByRef varErrorInfo As Object) As Boolean
        ' Resolves strComputerName through DNS, pings its first address and then reads the NetBIOS
        ' domain name through GetNetBiosDomainName. Blank input returns False without any network
        ' call. A name that DNS cannot resolve makes GetHostEntry throw, and since this method
        ' does not catch it, the exception reaches the caller.
        Dim hostInfo As Net.IPHostEntry = Nothing
        Dim strNetBiosComputerName As String = Nothing
        Dim strIPAddress As String = Nothing

        GetComputerDomainName = False
        If Not String.IsNullOrWhiteSpace(strComputerName) Then
            hostInfo = Net.Dns.GetHostEntry(strComputerName)
            If Not IsNothing(hostInfo) Then
                'Ping from App Server to the DC
                PingIPAddress(hostInfo.AddressList(0).ToString())

                ' The ping result is ignored: the lookup goes ahead whether or not the host
                ' answered, and it targets the name as given rather than the resolved address.
                ' varErrorInfo is filled only when GetNetBiosDomainName fails.
                GetComputerDomainName = GetNetBiosDomainName(strComputerName, strUserName, strPassword, strNetBiosDomainName, blnEstablishSession, varErrorInfo)
            End If
        End If
        Return GetComputerDomainName
    End Function
    ''' <summary>
    ''' This method used to retrieve the Net Bios Domain Name(child, Parent Domain Name)
    ''' </summary>
    ''' <param name="ServerName"></param>
    ''' <param name="UserName"></param>
    ''' <param name="Password"></param>
    ''' <param name="NetBiosDomainName"></param>
    ''' <param name="blnEstablishSession">Getting Current Windows Credentials</param>    
    ''' <param name="varErrorInfo">ErrorInfo</param>
    Public Shared Function GetNetBiosDomainName(ByVal ServerName As String, ByRef UserName As String, ByRef Password As String, ByRef NetBiosDomainName As String, ByVal blnEstablishSession As Boolean, ByRef varErrorInfo As Object, Optional ByRef netBiosComputerName As String = Nothing) As Boolean
        ' Shared variant of GetNetBiosName that reports failure through varErrorInfo as a
        ' two-element array, index 0 holding the code and index 1 the message. It also returns the
        ' computer name when the optional argument is given. After every successful read it calls
        ' RemoveSession, so an IPC$ connection to ServerName is cancelled even if it existed
        ' before this call.
        Dim bnRet As Boolean = False
        Dim strErrInfo As String = String.Empty
        Dim wksinfo As WKSTA_INFO_100
        Dim lngHandle As Integer
        Try
            Dim objStruct As New IntPtr
            Dim nRet As Integer = NetWkstaGetInfo(ServerName, 100, objStruct)
            If nRet = 5 Then 'Access Denied
                If blnEstablishSession Then
                    EstablishSession(ServerName, UserName, Password, lngHandle)
                    nRet = NetWkstaGetInfo(ServerName, 100, objStruct)
                End If
            End If
            If nRet <> 0 Then
                Dim w32Err As New System.ComponentModel.Win32Exception(nRet)
                strErrInfo = w32Err.Message
                ' On this branch index 0 holds the Win32 code, for example 5; in the Catch below
                ' it holds Err.Number instead.
                varErrorInfo = New Object(1) {}
                varErrorInfo(0) = nRet
                varErrorInfo(1) = strErrInfo
                WriteToLog(Err.Number, "Error occurred while binding to the computer: " + ServerName + "-" + w32Err.Message, MODULE_NAME, "GetNetBiosName")
                w32Err = Nothing
                bnRet = False
            Else
                If nRet = 0 Then
                    wksinfo = CType(System.Runtime.InteropServices.Marshal.PtrToStructure(objStruct, GetType(WKSTA_INFO_100)), WKSTA_INFO_100)
                    NetBiosDomainName = wksinfo.wki100_langroup
                    netBiosComputerName = wksinfo.wki100_computername
                    bnRet = True
                End If
            End If
            wksinfo = New WKSTA_INFO_100
            If nRet = 0 Then
                RemoveSession(ServerName, lngHandle)
            End If
            If objStruct <> System.IntPtr.Zero Then
                NetApiBufferFree(objStruct)
                objStruct = New IntPtr
            End If
            GetNetBiosDomainName = bnRet
        Catch ex As Exception
            ' Any exception, including one from marshaling, yields False, with Err.Number and
            ' Err.Description in the same two-slot layout as the Win32 failure branch.
            varErrorInfo = New Object(1) {}
            varErrorInfo(0) = Err.Number
            varErrorInfo(1) = Err.Description
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetNetBiosDomainName")

            GetNetBiosDomainName = False
        End Try
    End Function
    ''' <summary>
    ''' This function is used to the Ipaddress and Ping
    ''' </summary>
    ''' <param name="strIpAddress"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function PingIPAddress(ByVal strIpAddress As String) As Boolean
        ' Sends one ICMP echo request with a 120-millisecond timeout and an 11-byte ASCII payload
        ' sent with DontFragment set, and returns True only when the reply status is Success. A
        ' timeout, an unreachable host or an exception, which is logged, all give False.
        Dim pingStatus As Boolean = False
        Dim pingtime As Net.NetworkInformation.Ping
        Dim po As Net.NetworkInformation.PingOptions
        Dim data As Byte()
        Dim pr As Net.NetworkInformation.PingReply
        pingtime = New Net.NetworkInformation.Ping()
        po = New Net.NetworkInformation.PingOptions()
        data = System.Text.Encoding.ASCII.GetBytes("Data Buffer")

        Try
            po.DontFragment = True
            pr = pingtime.Send(strIpAddress, 120, data, po)
            If pr.Status = Net.NetworkInformation.IPStatus.Success Then
                pingStatus = True
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "PingIPAddress")
        End Try
        Return pingStatus
    End Function
    ''' <summary>
    ''' This method is used to lookup the IPAddress and try process the IPAddress and resolve the NetbiosName and returns the DomainName and ComputerName
    ''' </summary>
    ''' <param name="strIPaddress"></param>
    ''' <param name="blnEstablishSession">Flag Establishing Current Logon Windows User Credentials</param>
    ''' <param name="strNetbiosDomainName">NetBios Domain Name</param>
    ''' <param name="strNETBIOSComputerName">NetBios Computer Name</param>
    ''' <param name="VarerrInfo">ErrorInfo</param>
    Public Function LookupIPAddress(ByVal strIPaddress As String, ByVal blnEstablishSession As Boolean, ByRef strNetbiosDomainName As String, ByRef strNETBIOSComputerName As String, ByRef VarerrInfo As Object) As Boolean
        ' Instance method that pings strIPaddress and then asks that address for its NetBIOS
        ' domain and computer names through GetNetBiosDomainName. It passes empty credentials and
        ' turns session establishment off, so an access-denied reply ends in False without a
        ' retry. blnEstablishSession is not passed on.
        Dim strUserName As String = String.Empty
        Dim strPassword As String = String.Empty
        Dim strlookUpIPAddress As String = String.Empty
        LookupIPAddress = False
        Try
            'Ping from App Server to the DC
            PingIPAddress(strIPaddress)
            'Get NetBios Computer and Domain Name
            If GetNetBiosDomainName(strIPaddress, strUserName, strPassword, strNetbiosDomainName, False, VarerrInfo, strNETBIOSComputerName) = True Then
                LookupIPAddress = True
            Else
                LookupIPAddress = False
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "LookupIPAddress")
            ' VarerrInfo gets the same code-and-message layout that GetNetBiosDomainName uses, and
            ' the result stays False because it was set before the Try.
            VarerrInfo = New Object(1) {}
            VarerrInfo(0) = Err.Number
            VarerrInfo(1) = Err.Description
        End Try
    End Function


    ''' <summary>
    ''' This function is used to retrieve the Windows PDC
    ''' Name of the Function : GetPDCName
    ''' Return Type : String
    ''' Parameters : 
    ''' 1. strDomainName as String
    ''' </summary>
    ''' <param name="strDomainName"></param>
    ''' <param name="strUserName"></param>
    ''' <param name="strPassword"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetPDCName(ByVal strDomainName As String, Optional ByVal strUserName As String = Nothing, Optional ByVal strPassword As String = Nothing) As String
        ' Finds the domain's PDC role owner through Active Directory and returns that server's
        ' name attribute, or an empty string on any failure. Explicit credentials are used only
        ' when both the user name and the password are non-blank; otherwise the context carries no
        ' credentials and the current security context is used.
        Dim objDomainContext As DirectoryContext = Nothing
        Dim objDomain As Domain = Nothing
        Dim objPDC As DomainController = Nothing
        Dim objResultName As String = String.Empty
        Dim strPdcName As String = String.Empty
        GetPDCName = String.Empty
        Try
            If (Not (String.IsNullOrWhiteSpace(strUserName))) And (Not (String.IsNullOrWhiteSpace(strPassword))) Then
                objDomainContext = New DirectoryContext(DirectoryContextType.Domain, strDomainName, strUserName, strPassword)
            Else
                objDomainContext = New DirectoryContext(DirectoryContextType.Domain, strDomainName)
            End If
            objDomain = Domain.GetDomain(objDomainContext)
            objPDC = objDomain.PdcRoleOwner
            ' The name attribute of the DC's directory entry is read here, rather than
            ' DomainController.Name, which holds the DNS host name.
            objResultName = CStr(objPDC.GetDirectoryEntry.Properties("name").Value)
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetPDCName")
        Finally
            ' Domain and DomainController are disposed in Finally, so their directory connections
            ' are released even after an exception; DirectoryContext is not disposable.
            If Not objDomain Is Nothing Then objDomain.Dispose()
            If Not objPDC Is Nothing Then objPDC.Dispose()

        End Try
        strPdcName = objResultName
        Return strPdcName
    End Function

    ''' <summary>
    ''' This function is used to get the domain DCNames by passing parameters.
    ''' </summary>
    ''' <param name="strDomainName"></param>
    ''' <param name="strUserName"></param>
    ''' <param name="strPassword"></param>
    ''' <param name="actualDCList"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetDomainDCNames(ByVal strDomainName As String, ByVal strUserName As String, ByVal strPassword As String, Optional ByRef actualDCList As List(Of String) = Nothing) As List(Of String)
        ' Returns the DCs of strDomainName that BindDC could reach, and passes back every DC name
        ' seen through actualDCList, with both lists in enumeration order. If the enumeration
        ' fails part-way, both lists hold what was gathered before the exception, and actualDCList
        ' is set in either case.
        Dim bindDCList As New List(Of String)
        Dim dcList As New List(Of String)
        Dim dcHostName As String
        Dim context As DirectoryContext = Nothing
        dcHostName = String.Empty
        Dim allDomainDC As DomainControllerCollection = Nothing


        Try
            If (Not (String.IsNullOrWhiteSpace(strUserName))) And (Not (String.IsNullOrWhiteSpace(strPassword))) Then
                context = New DirectoryContext(DirectoryContextType.Domain, strDomainName, strUserName, strPassword)
            Else
                context = New DirectoryContext(DirectoryContextType.Domain, strDomainName)
            End If
            ' Each DomainController yields the name attribute of its directory entry, the same
            ' kind of name that GetPDCName returns.
            allDomainDC = (Domain.GetDomain(context)).DomainControllers
            For Each dc As DomainController In allDomainDC
                dcHostName = CStr(dc.GetDirectoryEntry.Properties("name").Value)
                dcList.Add(dcHostName)
                ' A DC whose bind fails is logged by BindDC and left out of the returned list but
                ' kept in actualDCList, so the difference between the two lists is the set of DCs
                ' that could not be bound.
                If BindDC(dcHostName, strUserName, strPassword) Then
                    bindDCList.Add(dcHostName)
                End If
                dcHostName = String.Empty
            Next
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetDomainDCNames")
        End Try
        actualDCList = dcList
        Return bindDCList
    End Function
    ''' <summary>
    ''' This function is used to bind the DC and returns true or false we are binding the DC if the DC binding is successful then the excuting operation is run or else not run
    ''' </summary>
    ''' <param name="dcName"></param>
    ''' <param name="strUserName"></param>
    ''' <param name="strPassword"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function BindDC(ByVal dcName As String, ByVal strUserName As String, ByVal strPassword As String) As Boolean
        ' Returns True when a PrincipalContext for dcName can be constructed, and False after any
        ' exception, which is logged. Credentials are used only when both are non-blank; if either
        ' is blank, the context uses the current identity. The context serves only as this test
        ' and is not used further.
        Dim principalContext As PrincipalContext = Nothing
        Try
            If String.IsNullOrWhiteSpace(strUserName) Or String.IsNullOrWhiteSpace(strPassword) Then
                principalContext = New PrincipalContext(ContextType.Domain, dcName)
            Else
                principalContext = New PrincipalContext(ContextType.Domain, dcName, strUserName, strPassword)
            End If
            BindDC = True
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "BindDC")
            BindDC = False
        End Try
    End Function

    Public Shared Function GetUpdatedLastLogonValue(ByVal dcsList As List(Of String), ByVal principalObj As AuthenticablePrincipal, ByVal userName As String, ByVal password As String) As Date
        ' lastLogon is recorded by each domain controller separately and not replicated, so the
        ' account is looked up by GUID on every DC in dcsList, and the latest value is returned.
        ' DCs where the lookup fails, or where the value is missing and converts to year 1601, are
        ' left out; when none remain, the 1601 marker date is returned.
        Dim principalContext As PrincipalContext = Nothing
        Dim updatedlastLogonValueList As New List(Of Date)
        Dim usr As AuthenticablePrincipal = Nothing
        Dim lastLogonVal As Object = Nothing
        Dim date1 As Date
        Dim lowDate As Date = New Date(1601, 1, 1, 0, 0, 0, 0, 0)
        For Each dc As String In dcsList
            Try
                If String.IsNullOrWhiteSpace(userName) Or String.IsNullOrWhiteSpace(password) Then
                    principalContext = New PrincipalContext(ContextType.Domain, dc)
                Else
                    principalContext = New PrincipalContext(ContextType.Domain, dc, userName, password)
                End If
                ' Searching by GUID finds the same object on every DC even after a rename or move.
                ' If no match is found, usr is Nothing, the next line throws, and that DC is
                ' skipped after logging.
                usr = CType(Principal.FindByIdentity(principalContext, IdentityType.Guid, principalObj.Guid.ToString), AuthenticablePrincipal)
                lastLogonVal = (CType(usr.GetUnderlyingObject, DirectoryServices.DirectoryEntry)).Properties("lastLogon").Value
                date1 = ConvertComObjectToDate(lastLogonVal)
                If date1.Year <> 1601 Then
                    updatedlastLogonValueList.Add(date1)
                End If
            Catch ex As Exception
                WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetUpdatedLastLogonValue")
            End Try
        Next
        If updatedlastLogonValueList.Count > 0 Then
            ' Max picks the latest logon; for example, with three DCs of which one has no value,
            ' two dates remain, and the later one is returned.
            Return updatedlastLogonValueList.Max
        Else
            Return lowDate
        End If

    End Function
    ''' <summary>
    ''' This function is used to convert the SID to Account (Domain_Name\Account_Name or Account_name)
    ''' </summary>
    ''' <param name="SID"></param>
    ''' <param name="ServerName"></param>
    ''' <param name="strAccountName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ConvertSIDToAccountName(ByVal SID As SecurityIdentifier, ByVal ServerName As String, ByRef strAccountName As String) As Boolean
        ' Resolves the SID on ServerName to "DOMAIN\account", or to the bare account when no
        ' domain comes back, and returns True. When the lookup fails, strAccountName gets the
        ' SID's string form, beginning S-1-, and the result is False. After an exception the
        ' result is False and strAccountName is left unchanged.
        Dim sAccount As String = ""
        Dim sDomain As String = ""
        Dim psid() As Byte
        Dim cbAccount As Long
        Dim result As Boolean
        'This should be big enough to fit on a SID structure
        ReDim psid(100)                                         ' Allocate enough room for the SID structure pointer

        ' psid has 101 bytes, enough for the largest SID, which is 68 bytes; GetBinaryForm needs
        ' the array to hold the whole binary form starting at offset 0.
        Try
            ConvertSIDToAccountName = False
            SID.GetBinaryForm(psid, 0)      ' assign SID structure pointer to the Buffer
            'Look up the domain and username for that SID
            result = Utilities.LookupAccountSid(ServerName, psid, sAccount, Len(sAccount), sDomain, Len(sDomain), cbAccount)

            ' The first lookup above runs with zero-length buffers and its result is overwritten,
            ' so only the second call, with 255-character buffers, decides the outcome. A name
            ' longer than its buffer makes that call fail, and the SID string is returned instead.
            sAccount = StrDup(255, " ")                            ' Allocate memory to get output
            sDomain = StrDup(255, " ")                             ' Allocate memory to get output
            ' Look up the domain and username for that SID - 2nd time.  Actual GET
            result = Utilities.LookupAccountSid(ServerName, psid, sAccount, Len(sAccount), sDomain, Len(sDomain), cbAccount)

            If result = True Then                          ' If lookup was successful then....
                ' The ANSI call writes a null-terminated name into the space-filled buffer, so
                ' taking the text before the first null drops both the terminator and the trailing
                ' spaces; for example, "CORP", a null and spaces give "CORP".
                sDomain = Left(sDomain, InStr(sDomain, vbNullChar) - 1)
                sAccount = Left(sAccount, InStr(sAccount, vbNullChar) - 1)      ' Strip out null character(s)
                ' Some accounts, such as well-known groups, come back with an empty domain, and
                ' then only the account name is returned.
                If Not String.IsNullOrEmpty(sDomain) Then
                    strAccountName = sDomain + "\" + sAccount
                Else
                    strAccountName = sAccount
                End If
                ConvertSIDToAccountName = True
            Else                                                ' Otherwise return the SID
                strAccountName = SID.Value
                ConvertSIDToAccountName = False
            End If
        Catch ex As Exception
            ConvertSIDToAccountName = False
        Finally

        End Try

    End Function
    ''' <summary>
    ''' This function is used to convert the SID to Account (Account_name) or returns the same sid value
    ''' </summary>
    ''' <param name="SID"></param>
    ''' <param name="ServerName"></param>
    ''' <param name="strAccountName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ConvertSIDToAccountNameEX(ByVal SID As SecurityIdentifier, ByVal ServerName As String, ByRef strAccountName As String) As Boolean
        ' Performs the same two-step lookup as ConvertSIDToAccountName but returns only the
        ' account part, dropping the domain. result is an Integer, so the Boolean from
        ' LookupAccountSid arrives as -1 for True and 0 for False.
        Dim sAccount As String = ""
        Dim sDomain As String = ""
        Dim psid() As Byte
        Dim cbAccount As Short
        Dim result As Integer
        'This should be big enough to fit on a SID structure
        ReDim psid(100)                                         ' Allocate enough room for the SID structure pointer

        Try
            ConvertSIDToAccountNameEX = False
            SID.GetBinaryForm(psid, 0)      ' assign SID structure pointer to the Buffer
            'Look up the domain and username for that SID
            result = Utilities.LookupAccountSid(ServerName, psid, sAccount, Len(sAccount), sDomain, Len(sDomain), cbAccount)

            sAccount = StrDup(255, " ")                            ' Allocate memory to get output
            sDomain = StrDup(255, " ")                             ' Allocate memory to get output
            ' Look up the domain and username for that SID - 2nd time.  Actual GET
            result = Utilities.LookupAccountSid(ServerName, psid, sAccount, Len(sAccount), sDomain, Len(sDomain), cbAccount)

            ' Comparing with False compares with 0, so any nonzero result counts as success.
            If result <> False Then                          ' If lookup was successful then....
                sDomain = Left(sDomain, InStr(sDomain, vbNullChar) - 1)
                sAccount = Left(sAccount, InStr(sAccount, vbNullChar) - 1)      ' Strip out null character(s)
                strAccountName = sAccount
                ConvertSIDToAccountNameEX = True
            Else                                                ' Otherwise return the SID
                strAccountName = SID.Value
                ConvertSIDToAccountNameEX = False
            End If
        Catch ex As Exception
            ConvertSIDToAccountNameEX = False
        Finally

        End Try

    End Function

    ''' <summary>
    ''' This fucntion returns the Audit Policy Names
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property GetAuditPolicies() As String()
        Get
            ' Builds a new nine-element array on each read and returns a clone of it. The
            ' positions follow Policy_Audit_Event_Type, so index 0 is system events and index 8 is
            ' account logon events.
            Dim arrPolicies() As String = Nothing

            ReDim arrPolicies(8)
            arrPolicies(0) = "Audit system events"
            arrPolicies(1) = "Audit logon events"
            arrPolicies(2) = "Audit object access"
            arrPolicies(3) = "Audit privilege use"
            arrPolicies(4) = "Audit process tracking"
            arrPolicies(5) = "Audit policy change"
            arrPolicies(6) = "Audit account management"
            arrPolicies(7) = "Audit directory service access"
            arrPolicies(8) = "Audit account logon events"
            Return CType(arrPolicies.Clone, String())
        End Get
    End Property

    Public Shared Function InitLsaString(ByVal value As String) As LSA_UNICODE_STRING
        ' Wraps value in an LSA_UNICODE_STRING with byte lengths. For example, "SeDebugPrivilege"
        ' has 16 characters, so Length is 32 and MaximumLength, which includes the terminator, is
        ' 34. A Nothing value throws on value.Length, which is logged, and the struct comes back
        ' with zero lengths.
        Dim lsaString As New LSA_UNICODE_STRING
        Try
            lsaString = New LSA_UNICODE_STRING

            lsaString.Buffer = value
            ' The Int16 fields limit the length: a string of 16383 or more characters overflows
            ' MaximumLength, the OverflowException is logged, and the struct is returned partly
            ' filled.
            lsaString.Length = CType((value.Length * 2), Int16)
            lsaString.MaximumLength = CType(((value.Length + 1) * 2), Int16)
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "InitLsaString")
        End Try
        Return lsaString
    End Function
    ''' <summary>
    ''' Cache for GetUserRigths, which is Nothing until the property is first read. Because the
    ''' field is public and writable, setting it back to Nothing makes the next read rebuild the
    ''' table.
    ''' </summary>
    Public Shared privilegeCollection As Dictionary(Of String, String()) = Nothing

    ''' <summary>
    ''' This function return the user rigth privileges collections
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property GetUserRigths() As Dictionary(Of String, String())
        Get
            ' The table is built once, on the first read, and reused afterwards. Keys use the
            ' default case-sensitive comparer, unlike the three registry tables below, so lookups
            ' must match the privilege constant's exact casing. Each value repeats the constant
            ' name at index 0 and holds its display text at index 1.
            If privilegeCollection Is Nothing Then
                privilegeCollection = New Dictionary(Of String, String())
                privilegeCollection("SeAssignPrimaryTokenPrivilege") = New String() {"SeAssignPrimaryTokenPrivilege", "Replace a process level token"}
                privilegeCollection("SeAuditPrivilege") = New String() {"SeAuditPrivilege", "Generate security audits"}
                privilegeCollection("SeBackupPrivilege") = New String() {"SeBackupPrivilege", "Back up files and directories"}
                privilegeCollection("SeBatchLogonRight") = New String() {"SeBatchLogonRight", "Log on as a batch job"}
                privilegeCollection("SeChangeNotifyPrivilege") = New String() {"SeChangeNotifyPrivilege", "Bypass traverse checking"}
                privilegeCollection("SeCreatePagefilePrivilege") = New String() {"SeCreatePagefilePrivilege", "Create a pagefile"}
                privilegeCollection("SeDebugPrivilege") = New String() {"SeDebugPrivilege", "Debug programs"}
                privilegeCollection("SeEnableDelegationPrivilege") = New String() {"SeEnableDelegationPrivilege", "Enable computer and user accounts to be trusted for delegation"}
                privilegeCollection("SeIncreaseBasePriorityPrivilege") = New String() {"SeIncreaseBasePriorityPrivilege", "Increase scheduling priority"}
                privilegeCollection("SeIncreaseQuotaPrivilege") = New String() {"SeIncreaseQuotaPrivilege", "Adjust memory quotas for a process"}
                privilegeCollection("SeInteractiveLogonRight") = New String() {"SeInteractiveLogonRight", "Allow log on locally"}
                privilegeCollection("SeLoadDriverPrivilege") = New String() {"SeLoadDriverPrivilege", "Load and unload device drivers"}
                privilegeCollection("SeMachineAccountPrivilege") = New String() {"SeMachineAccountPrivilege", "Add workstations to domain"}
                privilegeCollection("SeNetworkLogonRight") = New String() {"SeNetworkLogonRight", "Access this computer from the network"}
                privilegeCollection("SeProfileSingleProcessPrivilege") = New String() {"SeProfileSingleProcessPrivilege", "Profile single process"}
                privilegeCollection("SeRemoteInteractiveLogonRight") = New String() {"SeRemoteInteractiveLogonRight", "Allow log on through Remote Desktop Services"}
                privilegeCollection("SeRemoteShutdownPrivilege") = New String() {"SeRemoteShutdownPrivilege", "Force shutdown from a remote system"}
                privilegeCollection("SeRestorePrivilege") = New String() {"SeRestorePrivilege", "Restore files and directories"}
                privilegeCollection("SeSecurityPrivilege") = New String() {"SeSecurityPrivilege", "Manage auditing and security log"}
                privilegeCollection("SeShutdownPrivilege") = New String() {"SeShutdownPrivilege", "Shut down the system"}
                privilegeCollection("SeSystemEnvironmentPrivilege") = New String() {"SeSystemEnvironmentPrivilege", "Modify firmware environment values"}
                privilegeCollection("SeSystemProfilePrivilege") = New String() {"SeSystemProfilePrivilege", "Profile system performance"}
                privilegeCollection("SeSystemTimePrivilege") = New String() {"SeSystemTimePrivilege", "Change the system time"}
                privilegeCollection("SeTakeOwnershipPrivilege") = New String() {"SeTakeOwnershipPrivilege", "Take ownership of files or other objects"}
                privilegeCollection("SeUndockPrivilege") = New String() {"SeUndockPrivilege", "Remove computer from docking station"}
                privilegeCollection("SeCreatePermanentPrivilege") = New String() {"SeCreatePermanentPrivilege", "Create permanent shared objects"}
                privilegeCollection("SeCreateTokenPrivilege") = New String() {"SeCreateTokenPrivilege", "Create a token object"}
                privilegeCollection("SeDenyBatchLogonRight") = New String() {"SeDenyBatchLogonRight", "Deny log on as a batch job"}
                privilegeCollection("SeDenyInteractiveLogonRight") = New String() {"SeDenyInteractiveLogonRight", "Deny log on locally"}
                privilegeCollection("SeDenyNetworkLogonRight") = New String() {"SeDenyNetworkLogonRight", "Deny access to this computer from the network"}
                privilegeCollection("SeDenyServiceLogonRight") = New String() {"SeDenyServiceLogonRight", "Deny log on as a service"}
                privilegeCollection("SeLockMemoryPrivilege") = New String() {"SeLockMemoryPrivilege", "Lock pages in memory"}
                privilegeCollection("SeServiceLogonRight") = New String() {"SeServiceLogonRight", "Log on as a service"}
                privilegeCollection("SeSyncAgentPrivilege") = New String() {"SeSyncAgentPrivilege", "Synchronize directory service data"}
                privilegeCollection("SeTcbPrivilege") = New String() {"SeTcbPrivilege", "Act as part of the operating system"}
                privilegeCollection("SeCreateGlobalPrivilege") = New String() {"SeCreateGlobalPrivilege", "Create global objects"}
                privilegeCollection("SeCreateSymbolicLinkPrivilege") = New String() {"SeCreateSymbolicLinkPrivilege", "Create symbolic links"}
                privilegeCollection("SeDenyRemoteInteractiveLogonRight") = New String() {"SeDenyRemoteInteractiveLogonRight", "Deny log on through Remote Desktop Services"}
                privilegeCollection("SeImpersonatePrivilege") = New String() {"SeImpersonatePrivilege", "Impersonate a client after authentication"}
                privilegeCollection("SeIncreaseWorkingSetPrivilege") = New String() {"SeIncreaseWorkingSetPrivilege", "Increase a process working set"}
                privilegeCollection("SeManageVolumePrivilege") = New String() {"SeManageVolumePrivilege", "Perform volume maintenance tasks"}
                privilegeCollection("SeRelabelPrivilege") = New String() {"SeRelabelPrivilege", "Modify an object label"}
                privilegeCollection("SeTimeZonePrivilege") = New String() {"SeTimeZonePrivilege", "Change the time zone"}
                privilegeCollection("SeTrustedCredManAccessPrivilege") = New String() {"SeTrustedCredManAccessPrivilege", "Access Credential Manager as a trusted caller"}
            End If
            Return privilegeCollection
        End Get
    End Property
    ''' <summary>
    ''' This function returns the local system secedit registry KeyDisplayNames
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared secEditRegistryCollection As Dictionary(Of String, String()) = Nothing
    ''' <summary>
    ''' secEditRegistryCollection caches this table. Keys are full registry value paths, and each
    ''' value is the parent key path, the display text and the display type, in that order. The
    ''' display type is stored as text because the PolicyDisplayType value converts to its number:
    ''' Bool entries hold "1", Numeric "2", Text "3", Choices "4", MultiText "5" and
    ''' ChoicesWithCheck "6".
    ''' </summary>
    Public Shared ReadOnly Property GetSecEditKeysDisplayNames() As Dictionary(Of String, String())
        Get
            If secEditRegistryCollection Is Nothing Then
                ' Keys compare case-insensitively under the current culture, so "Machine\..." and
                ' "MACHINE\..." name the same entry. Entries are set through the indexer, so a
                ' repeated key would overwrite the earlier value rather than throw.
                secEditRegistryCollection = New Dictionary(Of String, String())(StringComparer.CurrentCultureIgnoreCase)
                secEditRegistryCollection("Machine\System\CurrentControlSet\Control\Lsa\LimitBlankPasswordUse") = New String() {"MACHINE\System\CurrentControlSet\Control\Lsa", "Accounts: Limit local account use of blank passwords to console logon only", PolicyDisplayType.Bool}
                secEditRegistryCollection("Machine\System\CurrentControlSet\Control\Lsa\AuditBaseObjects") = New String() {"MACHINE\System\CurrentControlSet\Control\Lsa", "Audit: Audit the accesss of global system objects", PolicyDisplayType.Bool}
                secEditRegistryCollection("MACHINE\System\CurrentControlSet\Control\Lsa\FullPrivilegeAuditing") = New String() {"MACHINE\System\CurrentControlSet\Control\Lsa", "Audit: Audit the use of Backup and Restore privilege", PolicyDisplayType.Bool}
                secEditRegistryCollection("MACHINE\System\CurrentControlSet\Control\Lsa\SCENoApplyLegacyAuditPolicy") = New String() {"MACHINE\System\CurrentControlSet\Control\Lsa", "Audit: Force audit policy subcategory settings (Windows Vista or later) to override audit policy category settings", PolicyDisplayType.Bool}
                secEditRegistryCollection("MACHINE\System\CurrentControlSet\Control\Lsa\CrashOnAuditFail") = New String() {"MACHINE\System\CurrentControlSet\Control\Lsa", "Audit: Shut down system immediately if unable to log security audits", PolicyDisplayType.Bool}
                secEditRegistryCollection("MACHINE\Software\Policies\Microsoft\Windows NT\DCOM\MachineAccessRestriction") = New String() {"MACHINE\Software\policies\Microsoft\windows NT\DCOM", "DCOM: Machine Access Restrictions in Security Descriptor Definition Language (SDDL) syntax", PolicyDisplayType.Text}
                secEditRegistryCollection("MACHINE\Software\Policies\Microsoft\Windows NT\DCOM\MachineLaunchRestriction") = New String() {"MACHINE\Software\policies\Microsoft\windows NT\DCOM", "DCOM: Machine Launch Restrictions in Security Descriptor Definition Language (SDDL) syntax", PolicyDisplayType.Text}
                secEditRegistryCollection("MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System\UndockWithoutLogon") = New String() {"MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System", "Devices: Allow undock without having to log on", PolicyDisplayType.Bool}
                secEditRegistryCollection("MACHINE\Software\Microsoft\Windows NT\CurrentVersion\Winlogon\AllocateDASD") = New String() {"MACHINE\Software\Microsoft\Windows NT\CurrentVersion\Winlogon", "Devices: Allowed to format and eject removable media", PolicyDisplayType.Choices}
                secEditRegistryCollection("MACHINE\System\CurrentControlSet\Control\Print\Providers\LanMan Print Services\Servers\AddPrinterDrivers") = New String() {"MACHINE\System\CurrentControlSet\Control\Print\Providers\LanMan Print Services\Servers", "Devices: Prevent users from installing printer drivers", PolicyDisplayType.Bool}
                secEditRegistryCollection("MACHINE\Software\Microsoft\Windows NT\CurrentVersion\Winlogon\AllocateCDRoms") = New String() {"MACHINE\Software\Microsoft\Windows NT\CurrentVersion\Winlogon", "Devices: Restrict CD-ROM access to locally logged-on user only", PolicyDisplayType.Bool}
                secEditRegistryCollection("MACHINE\Software\Microsoft\Windows NT\CurrentVersion\Winlogon\AllocateFloppies") = New String() {"MACHINE\Software\Microsoft\Windows NT\CurrentVersion\Winlogon", "Devices: Restrict floppy access to locally logged-on user only", PolicyDisplayType.Bool}
                secEditRegistryCollection("MACHINE\Software\Microsoft\Driver Signing\Policy") = New String() {"MACHINE\Software\Microsoft\Driver Signing", "Devices: Unsigned driver installation behavior", PolicyDisplayType.Choices}
                secEditRegistryCollection("MACHINE\System\CurrentControlSet\Control\Lsa\SubmitControl") = New String() {"MACHINE\System\CurrentControlSet\Control\Lsa", "Domain controller: Allow server operators to schedule tasks", PolicyDisplayType.Bool}
                secEditRegistryCollection("MACHINE\System\CurrentControlSet\Services\NTDS\Parameters\LDAPServerIntegrity") = New String() {"MACHINE\System\CurrentControlSet\Services\NTDS\Parameters", "Domain controller: LDAP server signing requirements", PolicyDisplayType.Choices}
                secEditRegistryCollection("MACHINE\System\CurrentControlSet\Services\Netlogon\Parameters\RefusePasswordChange") = New String() {"MACHINE\System\CurrentControlSet\Services\Netlogon\Parameters", "Domain controller: Refuse machine account password changes", PolicyDisplayType.Bool}
                secEditRegistryCollection("MACHINE\System\CurrentControlSet\Services\Netlogon\Parameters\RequireSignOrSeal") = New String() {"MACHINE\System\CurrentControlSet\Services\Netlogon\Parameters", "Domain member: Digitally encrypt or sign secure channel data (always)", PolicyDisplayType.Bool}
                secEditRegistryCollection("MACHINE\System\CurrentControlSet\Services\Netlogon\Parameters\SealSecureChannel") = New String() {"MACHINE\System\CurrentControlSet\Services\Netlogon\Parameters", "Domain member: Digitally encrypt secure channel data (when possible)", PolicyDisplayType.Bool}
                secEditRegistryCollection("MACHINE\System\CurrentControlSet\Services\Netlogon\Parameters\SignSecureChannel") = New String() {"MACHINE\System\CurrentControlSet\Services\Netlogon\Parameters", "Domain member: Digitally sign secure channel data (when possible)", PolicyDisplayType.Bool}
                secEditRegistryCollection("MACHINE\System\CurrentControlSet\Services\Netlogon\Parameters\DisablePasswordChange") = New String() {"MACHINE\System\CurrentControlSet\Services\Netlogon\Parameters", "Domain member: Disable machine account password changes", PolicyDisplayType.Bool}
                secEditRegistryCollection("MACHINE\System\CurrentControlSet\Services\Netlogon\Parameters\MaximumPasswordAge") = New String() {"MACHINE\System\CurrentControlSet\Services\Netlogon\Parameters", "Domain member: Maximum machine account password age", PolicyDisplayType.Numeric}
                secEditRegistryCollection("MACHINE\System\CurrentControlSet\Services\Netlogon\Parameters\RequireStrongKey") = New String() {"MACHINE\System\CurrentControlSet\Services\Netlogon\Parameters", "Domain member: Require strong (Windows 2000 or later) session key", PolicyDisplayType.Bool}
                secEditRegistryCollection("MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System\DontDisplayLastUserName") = New String() {"MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System", "Interactive logon: Do not display last user name", PolicyDisplayType.Bool}
                secEditRegistryCollection("MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System\DontDisplayLockedUserId") = New String() {"Machine\Software\Microsoft\Windows\CurrentVersion\Policies\System", "Interactive Logon: Display user information when the session is locked", PolicyDisplayType.Choices}
                secEditRegistryCollection("MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System\DisableCAD") = New String() {"MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System", "Interactive logon: Do not require CTRL+ALT+DELETE", PolicyDisplayType.Bool}
                secEditRegistryCollection("MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System\LegalNoticeText") = New String() {"MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System", "Interactive logon: Message text for users attempting to logon", PolicyDisplayType.Text}
                secEditRegistryCollection("MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System\LegalNoticeCaption") = New String() {"MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System", "Interactive logon: Message title for users attempting to logon", PolicyDisplayType.Text}
                secEditRegistryCollection("MACHINE\Software\Microsoft\Windows NT\CurrentVersion\Winlogon\CachedLogonsCount") = New String() {"MACHINE\Software\Microsoft\Windows NT\CurrentVersion\Winlogon", "Interactive logon: Number of previous logons to cache (in case domain controller is not available)", PolicyDisplayType.Numeric}
                secEditRegistryCollection("MACHINE\Software\Microsoft\Windows NT\CurrentVersion\Winlogon\PasswordExpiryWarning") = New String() {"MACHINE\Software\Microsoft\Windows NT\CurrentVersion\Winlogon", "Interactive logon: Prompt user to change password before expiration", PolicyDisplayType.Numeric}
                secEditRegistryCollection("MACHINE\Software\Microsoft\Windows NT\CurrentVersion\Winlogon\ForceUnlockLogon") = New String() {"MACHINE\Software\Microsoft\Windows NT\CurrentVersion\Winlogon", "Interactive logon: Require Domain Controller authentication to unlock workstation", PolicyDisplayType.Bool}
                secEditRegistryCollection("MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System\ScForceOption") = New String() {"MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System", "Interactive logon: Require smart card", PolicyDisplayType.Bool}
                secEditRegistryCollection("MACHINE\Software\Microsoft\Windows NT\CurrentVersion\Winlogon\ScRemoveOption") = New String() {"MACHINE\Software\Microsoft\Windows NT\CurrentVersion\Winlogon", "Interactive logon: Smart card removal behavior", PolicyDisplayType.Choices}
                secEditRegistryCollection("MACHINE\System\CurrentControlSet\Services\LanmanWorkstation\Parameters\RequireSecuritySignature") = New String() {"MACHINE\System\CurrentControlSet\Services\LanmanWorkstation\Parameters", "Microsoft network client: Digitally sign communications (always)", PolicyDisplayType.Bool}
                secEditRegistryCollection("MACHINE\System\CurrentControlSet\Services\LanmanWorkstation\Parameters\EnableSecuritySignature") = New String() {"MACHINE\System\CurrentControlSet\Services\LanmanWorkstation\Parameters", "Microsoft network client: Digitally sign communications (if server agrees)", PolicyDisplayType.Bool}
                secEditRegistryCollection("MACHINE\System\CurrentControlSet\Services\LanmanWorkstation\Parameters\EnablePlainTextPassword") = New String() {"MACHINE\System\CurrentControlSet\Services\LanmanWorkstation\Parameters", "Microsoft network client: Send unencrypted password to third-party SMB servers", PolicyDisplayType.Bool}
                secEditRegistryCollection("MACHINE\System\CurrentControlSet\Services\LanManServer\Parameters\AutoDisconnect") = New String() {"MACHINE\System\CurrentControlSet\Services\LanManServer\Parameters", "Microsoft network server: Amount of idle time required before suspending session", PolicyDisplayType.Numeric}
                secEditRegistryCollection("MACHINE\System\CurrentControlSet\Services\LanManServer\Parameters\RequireSecuritySignature") = New String() {"MACHINE\System\CurrentControlSet\Services\LanManServer\Parameters", "Microsoft network server: Digitally sign communications (always)", PolicyDisplayType.Bool}
                secEditRegistryCollection("MACHINE\System\CurrentControlSet\Services\LanManServer\Parameters\EnableSecuritySignature") = New String() {"MACHINE\System\CurrentControlSet\Services\LanManServer\Parameters", "Microsoft network server: Digitally sign communications (if client agrees)", PolicyDisplayType.Bool}
                secEditRegistryCollection("MACHINE\System\CurrentControlSet\Services\LanManServer\Parameters\EnableForcedLogOff") = New String() {"MACHINE\System\CurrentControlSet\Services\LanManServer\Parameters", "Microsoft network server: Disconnect clients when logon hours expire", PolicyDisplayType.Bool}
                secEditRegistryCollection("MACHINE\System\CurrentControlSet\Services\LanManServer\Parameters\SmbServerNameHardeningLevel") = New String() {"MACHINE\System\CurrentControlSet\Services\LanManServer\Parameters", "Microsoft network server: Server SPN target name validation level", PolicyDisplayType.Choices}
                secEditRegistryCollection("MACHINE\System\CurrentControlSet\Control\Lsa\RestrictAnonymousSAM") = New String() {"MACHINE\System\CurrentControlSet\Control\Lsa", "Network access: Do not allow anonymous enumeration of SAM accounts", PolicyDisplayType.Bool}
                secEditRegistryCollection("MACHINE\System\CurrentControlSet\Control\Lsa\RestrictAnonymous") = New String() {"MACHINE\System\CurrentControlSet\Control\Lsa", "Network access: Do not allow anonymous enumeration of SAM accounts and shares", PolicyDisplayType.Bool}
                secEditRegistryCollection("MACHINE\System\CurrentControlSet\Control\Lsa\DisableDomainCreds") = New String() {"MACHINE\System\CurrentControlSet\Control\Lsa", "Network access: Do not allow storage of passwords and credentials for network authentication", PolicyDisplayType.Bool}
                secEditRegistryCollection("MACHINE\System\CurrentControlSet\Control\Lsa\EveryoneIncludesAnonymous") = New String() {"MACHINE\System\CurrentControlSet\Control\Lsa", "Network access: Let Everyone permissions apply to anonymous users", PolicyDisplayType.Bool}
                secEditRegistryCollection("MACHINE\System\CurrentControlSet\Services\LanManServer\Parameters\NullSessionPipes") = New String() {"MACHINE\System\CurrentControlSet\Services\LanManServer\Parameters", "Network access: Named Pipes that can be accessed anonymously", PolicyDisplayType.MultiText}
                secEditRegistryCollection("MACHINE\System\CurrentControlSet\Control\SecurePipeServers\Winreg\AllowedPaths\Machine") = New String() {"MACHINE\System\CurrentControlSet\Control\SecurePipeServers\Winreg\AllowedPaths", "Network access: Remotely accessible registry paths", PolicyDisplayType.MultiText}
                secEditRegistryCollection("MACHINE\System\CurrentControlSet\Control\SecurePipeServers\Winreg\AllowedExactPaths\Machine") = New String() {"MACHINE\System\CurrentControlSet\Control\SecurePipeServers\Winreg\AllowedExactPaths", "Network access: Remotely accessible registry paths and sub-paths", PolicyDisplayType.MultiText}
                secEditRegistryCollection("MACHINE\System\CurrentControlSet\Services\LanManServer\Parameters\RestrictNullSessAccess") = New String() {"MACHINE\System\CurrentControlSet\Services\LanManServer\Parameters", "Network access: Restrict anonymous access to Named Pipes and Shares", PolicyDisplayType.Bool}
                secEditRegistryCollection("MACHINE\System\CurrentControlSet\Services\LanManServer\Parameters\NullSessionShares") = New String() {"MACHINE\System\CurrentControlSet\Services\LanManServer\Parameters", "Network access: Shares that can be accessed anonymously", PolicyDisplayType.MultiText}
                secEditRegistryCollection("MACHINE\System\CurrentControlSet\Control\Lsa\ForceGuest") = New String() {"MACHINE\System\CurrentControlSet\Control\Lsa", "Network access: Sharing and security model for local accounts", PolicyDisplayType.Choices}
                secEditRegistryCollection("MACHINE\System\CurrentControlSet\Control\Lsa\NoLMHash") = New String() {"MACHINE\System\CurrentControlSet\Control\Lsa", "Network security: Do not store LAN Manager hash value on next password change", PolicyDisplayType.Bool}
                secEditRegistryCollection("MACHINE\System\CurrentControlSet\Control\Lsa\LmCompatibilityLevel") = New String() {"MACHINE\System\CurrentControlSet\Control\Lsa", "Network security: LAN Manager authentication level", PolicyDisplayType.Choices}
                secEditRegistryCollection("MACHINE\System\CurrentControlSet\Services\LDAP\LDAPClientIntegrity") = New String() {"MACHINE\System\CurrentControlSet\Services\LDAP", "Network security: LDAP client signing requirements", PolicyDisplayType.Choices}
                secEditRegistryCollection("MACHINE\System\CurrentControlSet\Control\Lsa\MSV1_0\NTLMMinClientSec") = New String() {"MACHINE\System\CurrentControlSet\Control\Lsa\MSV1_0", "Network security: Minimum session security for NTLM SSP based (including secure RPC) clients", PolicyDisplayType.ChoicesWithCheck}
                secEditRegistryCollection("MACHINE\System\CurrentControlSet\Control\Lsa\MSV1_0\NTLMMinServerSec") = New String() {"MACHINE\System\CurrentControlSet\Control\Lsa\MSV1_0", "Network security: Minimum session security for NTLM SSP based (including secure RPC) servers", PolicyDisplayType.ChoicesWithCheck}
                secEditRegistryCollection("MACHINE\System\CurrentControlSet\Control\Lsa\MSV1_0\RestrictSendingNTLMTraffic") = New String() {"MACHINE\System\CurrentControlSet\Control\Lsa\MSV1_0", "Network security: Restrict NTLM: Outgoing NTLM traffic to remote servers", PolicyDisplayType.Choices}
                secEditRegistryCollection("MACHINE\System\CurrentControlSet\Control\Lsa\MSV1_0\RestrictReceivingNTLMTraffic") = New String() {"MACHINE\System\CurrentControlSet\Control\Lsa\MSV1_0", "Network security: Restrict NTLM: Incoming NTLM traffic", PolicyDisplayType.Choices}
                secEditRegistryCollection("MACHINE\System\CurrentControlSet\Control\Lsa\MSV1_0\AuditReceivingNTLMTraffic") = New String() {"MACHINE\System\CurrentControlSet\Control\Lsa\MSV1_0", "Network security: Restrict NTLM: Audit Incoming NTLM Traffic", PolicyDisplayType.Choices}
                secEditRegistryCollection("MACHINE\System\CurrentControlSet\Services\Netlogon\Parameters\RestrictNTLMInDomain") = New String() {"MACHINE\System\CurrentControlSet\Services\Netlogon\Parameters", "Network security: Restrict NTLM: NTLM authentication in this domain", PolicyDisplayType.Choices}
                secEditRegistryCollection("MACHINE\System\CurrentControlSet\Services\Netlogon\Parameters\AuditNTLMInDomain") = New String() {"MACHINE\System\CurrentControlSet\Services\Netlogon\Parameters", "Network security: Restrict NTLM: Audit NTLM authentication in this domain", PolicyDisplayType.Choices}
                secEditRegistryCollection("MACHINE\System\CurrentControlSet\Control\Lsa\MSV1_0\ClientAllowedNTLMServers") = New String() {"MACHINE\System\CurrentControlSet\Control\Lsa\MSV1_0", "Network security: Restrict NTLM: Add remote server exceptions for NTLM authentication", PolicyDisplayType.MultiText}
                secEditRegistryCollection("MACHINE\System\CurrentControlSet\Services\Netlogon\Parameters\DCAllowedNTLMServers") = New String() {"MACHINE\System\CurrentControlSet\Services\Netlogon\Parameters", "Network security: Restrict NTLM: Add server exceptions in this domain", PolicyDisplayType.MultiText}
                secEditRegistryCollection("MACHINE\System\CurrentControlSet\Control\Lsa\MSV1_0\allownullsessionfallback") = New String() {"MACHINE\System\CurrentControlSet\Control\Lsa\MSV1_0", "Network security: Allow LocalSystem NULL session fallback", PolicyDisplayType.Bool}
                secEditRegistryCollection("MACHINE\System\CurrentControlSet\Control\Lsa\UseMachineId") = New String() {"MACHINE\System\CurrentControlSet\Control\Lsa", "Network security: Allow Local System to use computer identity for NTLM", PolicyDisplayType.Bool}
                secEditRegistryCollection("MACHINE\System\CurrentControlSet\Control\Lsa\pku2u\AllowOnlineID") = New String() {"MACHINE\System\CurrentControlSet\Control\Lsa\pku2u", "Network security: Allow PKU2U authentication requests to this computer to use online identities", PolicyDisplayType.Bool}
                secEditRegistryCollection("MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System\Kerberos\Parameters\SupportedEncryptionTypes") = New String() {"MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System\Kerberos\Parameters", "Network security: Configure encryption types allowed for Kerberos", PolicyDisplayType.ChoicesWithCheck}
                secEditRegistryCollection("MACHINE\Software\Microsoft\Windows NT\CurrentVersion\Setup\RecoveryConsole\SecurityLevel") = New String() {"MACHINE\Software\Microsoft\Windows NT\CurrentVersion\Setup\RecoveryConsole", "Recovery console: Allow automatic administrative logon", PolicyDisplayType.Bool}
                secEditRegistryCollection("MACHINE\Software\Microsoft\Windows NT\CurrentVersion\Setup\RecoveryConsole\SetCommand") = New String() {"MACHINE\Software\Microsoft\Windows NT\CurrentVersion\Setup\RecoveryConsole", "Recovery console: Allow floppy copy and access to all drives and all folders", PolicyDisplayType.Bool}
                secEditRegistryCollection("MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System\ShutdownWithoutLogon") = New String() {"MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System", "Shutdown: Allow system to be shut down without having to log on", PolicyDisplayType.Bool}
                secEditRegistryCollection("MACHINE\System\CurrentControlSet\Control\Session Manager\Memory Management\ClearPageFileAtShutdown") = New String() {"MACHINE\System\CurrentControlSet\Control\Session Manager\Memory Management", "Shutdown: Clear virtual memory pagefile", PolicyDisplayType.Bool}
                secEditRegistryCollection("MACHINE\System\CurrentControlSet\Control\Lsa\FIPSAlgorithmPolicy\Enabled") = New String() {"MACHINE\System\CurrentControlSet\Control\Lsa\FIPSAlgorithmPolicy", "System cryptography: Use FIPS compliant algorithms for encryption, hashing, and signing", PolicyDisplayType.Bool}
                ' This key and the FIPSAlgorithmPolicy\Enabled key just above are different
                ' entries with the same display text, so a search by display text can match either
                ' one.
                secEditRegistryCollection("MACHINE\SYSTEM\CurrentControlSet\Control\Lsa\FipsAlgorithmPolicy") = New String() {"MACHINE\System\CurrentControlSet\Control\Lsa", "System cryptography: Use FIPS compliant algorithms for encryption, hashing, and signing", PolicyDisplayType.Bool}
                secEditRegistryCollection("MACHINE\Software\Policies\Microsoft\Cryptography\ForceKeyProtection") = New String() {"MACHINE\Software\Policies\Microsoft\Cryptography", "System Cryptography: Force strong key protection for user keys stored on the computer", PolicyDisplayType.Choices}
                secEditRegistryCollection("MACHINE\System\CurrentControlSet\Control\Lsa\NoDefaultAdminOwner") = New String() {"MACHINE\System\CurrentControlSet\Control\Lsa", "System objects: Default owner for objects created by members of the Administrators group", PolicyDisplayType.Choices}
                secEditRegistryCollection("MACHINE\System\CurrentControlSet\Control\Session Manager\Kernel\ObCaseInsensitive") = New String() {"MACHINE\System\CurrentControlSet\Control\Session Manager\Kernel", "System objects: Require case insensitivity for non-Windows subsystems", PolicyDisplayType.Bool}
                secEditRegistryCollection("MACHINE\System\CurrentControlSet\Control\Session Manager\ProtectionMode") = New String() {"MACHINE\System\CurrentControlSet\Control\Session Manager", "System objects: Strengthen default permissions of internal system objects (e.g. Symbolic Links)", PolicyDisplayType.Bool}
                secEditRegistryCollection("MACHINE\System\CurrentControlSet\Control\Session Manager\SubSystems\optional") = New String() {"MACHINE\System\CurrentControlSet\Control\Session Manager\SubSystems", "System settings: Optional subsystems", PolicyDisplayType.MultiText}
                secEditRegistryCollection("MACHINE\Software\Policies\Microsoft\Windows\Safer\CodeIdentifiers\AuthenticodeEnabled") = New String() {"MACHINE\Software\Policies\Microsoft\Windows\Safer\CodeIdentifiers", "System settings: Use Certificate Rules on Windows Executables for Software Restriction Policies", PolicyDisplayType.Bool}
                secEditRegistryCollection("MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System\FilterAdministratorToken") = New String() {"MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System", "User Account Control: Admin Approval Mode for the Built-in Administrator account", PolicyDisplayType.Bool}
                secEditRegistryCollection("MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System\ConsentPromptBehaviorAdmin") = New String() {"MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System", "User Account Control: Behavior of the elevation prompt for administrators in Admin Approval Mode", PolicyDisplayType.Choices}
                secEditRegistryCollection("MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System\ConsentPromptBehaviorUser") = New String() {"MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System", "User Account Control: Behavior of the elevation prompt for standard users", PolicyDisplayType.Choices}
                secEditRegistryCollection("MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System\EnableInstallerDetection") = New String() {"MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System", "User Account Control: Detect application installations and prompt for elevation", PolicyDisplayType.Bool}
                secEditRegistryCollection("MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System\ValidateAdminCodeSignatures") = New String() {"MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System", "User Account Control: Only elevate executables that are signed and validated", PolicyDisplayType.Bool}
                secEditRegistryCollection("MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System\EnableSecureUIAPaths") = New String() {"MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System", "User Account Control: Only elevate UIAccess applications that are installed in secure locations", PolicyDisplayType.Bool}
                secEditRegistryCollection("MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System\EnableLUA") = New String() {"MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System", "User Account Control: Run all administrators in Admin Approval Mode", PolicyDisplayType.Bool}
                secEditRegistryCollection("MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System\PromptOnSecureDesktop") = New String() {"MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System", "User Account Control: Switch to the secure desktop when prompting for elevation", PolicyDisplayType.Bool}
                secEditRegistryCollection("MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System\EnableVirtualization") = New String() {"MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System", "User Account Control: Virtualize file and registry write failures to per-user locations", PolicyDisplayType.Bool}
                secEditRegistryCollection("MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System\EnableUIADesktopToggle") = New String() {"MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System", "User Account Control: Allow UIAccess applications to prompt for elevation without using the secure desktop", PolicyDisplayType.Bool}
                ' Both of these entries are Numeric; GetPolicyValueDisplayUnit gives them the
                ' units "seconds" and "invalid logon attempts".
                secEditRegistryCollection("MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System\InactivityTimeoutSecs") = New String() {"MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System", "Interactive logon: Machine inactivity limit", PolicyDisplayType.Numeric}
                secEditRegistryCollection("MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System\MaxDevicePasswordFailedAttempts") = New String() {"MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System", "Interactive logon: Machine account lockout threshold", PolicyDisplayType.Numeric}
                secEditRegistryCollection("MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System\NoConnectedUser") = New String() {"MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System", "Accounts: Block Microsoft accounts", PolicyDisplayType.Choices}
                secEditRegistryCollection("MACHINE\System\CurrentControlSet\Services\LanManServer\Parameters\EnableS4U2SelfForClaims") = New String() {"MACHINE\System\CurrentControlSet\Services\LanManServer\Parameters", "Microsoft network server: Attempt S4U2Self to obtain claim information", PolicyDisplayType.Choices}
            End If
            Return secEditRegistryCollection

        End Get
    End Property


    ''' <summary>
    ''' Cache for GetSecurityOptionsValueChoices, which is Nothing until the first read.
    ''' </summary>
    Public Shared SecurityOptionsPolicyValuesChoices As Dictionary(Of String, String()) = Nothing
    ''' <summary>
    ''' This function returns the secedit registry value choices
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property GetSecurityOptionsValueChoices() As Dictionary(Of String, String())
        Get
            If SecurityOptionsPolicyValuesChoices Is Nothing Then
                ' The dictionary is assigned to the field before it is filled with Add, so a
                ' repeated key would throw ArgumentException part-way through, and later reads
                ' would return the partly filled table.
                SecurityOptionsPolicyValuesChoices = New Dictionary(Of String, String())(StringComparer.CurrentCultureIgnoreCase)
                ' Each key here is one of the twenty Choices entries of
                ' GetSecEditKeysDisplayNames, and each of those entries has a list here. The three
                ' ChoicesWithCheck entries have no list.
                With SecurityOptionsPolicyValuesChoices
                    .Add("MACHINE\Software\Microsoft\Windows NT\CurrentVersion\Winlogon\AllocateDASD", New String() {"Administrators", "Administrators and Power Users", "Administrators and Interactive Users"})
                    ' The lists are positional, with empty strings keeping later labels at their
                    ' index; here "None" is at index 1 and "Require signing" at index 2, with
                    ' nothing at index 0.
                    .Add("MACHINE\System\CurrentControlSet\Services\NTDS\Parameters\LDAPServerIntegrity", New String() {"", "None", "Require signing"})
                    .Add("MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System\DontDisplayLockedUserId", New String() {"", "User display name, domain and user names", "User display name only", "Do not display user information"})
                    .Add("MACHINE\Software\Microsoft\Windows NT\CurrentVersion\Winlogon\ScRemoveOption", New String() {"No Action", "Lock Workstation", "Force Logoff", "Disconnect if a remote Remote Desktop Services session"})
                    .Add("MACHINE\System\CurrentControlSet\Services\LanManServer\Parameters\SmbServerNameHardeningLevel", New String() {"Off", "Accept if provided by client", "Required from client"})
                    .Add("MACHINE\System\CurrentControlSet\Control\Lsa\ForceGuest", New String() {"Classic - local users authenticate as themselves", "Guest only - local users authenticate as Guest"})
                    .Add("MACHINE\System\CurrentControlSet\Control\Lsa\LmCompatibilityLevel", New String() {"Send LM & NTLM responses", "Send LM & NTLM - use NTLMv2 session security if negotiated", "Send NTLM response only", "Send NTLMv2 response only", "Send NTLMv2 response only. Refuse LM", "Send NTLMv2 response only. Refuse LM & NTLM"})
                    .Add("MACHINE\System\CurrentControlSet\Services\LDAP\LDAPClientIntegrity", New String() {"None", "Negotiate signing", "Require signing"})
                    .Add("MACHINE\System\CurrentControlSet\Control\Lsa\MSV1_0\RestrictSendingNTLMTraffic", New String() {"Allow all", "Audit all", "Deny all"})
                    .Add("MACHINE\System\CurrentControlSet\Control\Lsa\MSV1_0\RestrictReceivingNTLMTraffic", New String() {"Allow all", "Deny all domain accounts", "Deny all accounts"})
                    .Add("MACHINE\System\CurrentControlSet\Control\Lsa\MSV1_0\AuditReceivingNTLMTraffic", New String() {"Disable", "Enable auditing for domain accounts", "Enable auditing for all accounts"})
                    ' Placeholders at indexes 2, 4 and 6 keep "Deny for domain accounts" at index
                    ' 3, "Deny for domain servers" at index 5 and "Deny all" at index 7; the audit
                    ' list below has the same layout.
                    .Add("MACHINE\System\CurrentControlSet\Services\Netlogon\Parameters\RestrictNTLMInDomain", New String() {"Disable", "Deny for domain accounts to domain servers", "", "Deny for domain accounts", "", "Deny for domain servers", "", "Deny all"})
                    .Add("MACHINE\System\CurrentControlSet\Services\Netlogon\Parameters\AuditNTLMInDomain", New String() {"Disable", "Enable for domain accounts to domain servers", "", "Enable for domain accounts", "", "Enable for domain servers", "", "Enable all"})
                    .Add("MACHINE\Software\Policies\Microsoft\Cryptography\ForceKeyProtection", New String() {"User input is not required when new keys are stored and used", "User is prompted when the key is first used", "User must enter a password each time they use a key"})
                    .Add("MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System\ConsentPromptBehaviorAdmin", New String() {"Elevate without prompting", "Prompt for credentials on the secure desktop", "Prompt for consent on the secure desktop", "Prompt for credentials", "Prompt for consent", "Prompt for consent for non-Windows binaries"})
                    ' Index 2 is blank, so "Prompt for credentials" sits at index 3.
                    .Add("MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System\ConsentPromptBehaviorUser", New String() {"Automatically deny elevation requests", "Prompt for credentials on the secure desktop", "", "Prompt for credentials"})
                    .Add("MACHINE\Software\Microsoft\Driver Signing\Policy", New String() {"Silently succeed", "Warn but allow installation", "Do not allow installation"})
                    .Add("MACHINE\System\CurrentControlSet\Control\Lsa\NoDefaultAdminOwner", New String() {"Administrators group", "Object creator"})
                    ' Index 2 is blank, leaving the last label at index 3. The labels use a
                    ' typographic apostrophe, which any text compared with them must also use.
                    .Add("MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System\NoConnectedUser", New String() {"This policy is disabled", "Users can’t add Microsoft accounts", "", "Users can’t add or log on with Microsoft accounts"})
                    .Add("MACHINE\System\CurrentControlSet\Services\LanManServer\Parameters\EnableS4U2SelfForClaims", New String() {"Default", "Enabled", "Disabled"})
                End With
            End If
            Return SecurityOptionsPolicyValuesChoices
        End Get
    End Property
    ''' <summary>
    ''' This function returns the secedit values with respective units of values
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared PolicyValuesDisplayUnits As Dictionary(Of String, String) = Nothing
    ''' <summary>
    ''' Gives the unit word for each numeric policy. Its six keys are exactly the six Numeric
    ''' entries of GetSecEditKeysDisplayNames, so every numeric value has a unit. Keys compare
    ''' case-insensitively, like the other registry tables, and the cache field is filled with Add
    ''' on the first read.
    ''' </summary>
    Public Shared ReadOnly Property GetPolicyValueDisplayUnit() As Dictionary(Of String, String)
        Get
            If PolicyValuesDisplayUnits Is Nothing Then
                PolicyValuesDisplayUnits = New Dictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase)
                With PolicyValuesDisplayUnits
                    .Add("MACHINE\System\CurrentControlSet\Services\Netlogon\Parameters\MaximumPasswordAge", "days")
                    .Add("MACHINE\Software\Microsoft\Windows NT\CurrentVersion\Winlogon\CachedLogonsCount", "logons")
                    .Add("MACHINE\Software\Microsoft\Windows NT\CurrentVersion\Winlogon\PasswordExpiryWarning", "days")
                    .Add("MACHINE\System\CurrentControlSet\Services\LanManServer\Parameters\AutoDisconnect", "minutes")
                    .Add("MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System\MaxDevicePasswordFailedAttempts", "invalid logon attempts")
                    .Add("MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System\InactivityTimeoutSecs", "seconds")
                End With
            End If
            Return PolicyValuesDisplayUnits
        End Get
    End Property
End Class
