Imports System.ComponentModel
Imports System.Runtime.InteropServices

Namespace Pelvera.Windows.Management

    ''' <summary>
    ''' The Windows Credential Manager (advapi32). Off Windows stubs/CredentialManager stands in.
    ''' </summary>
    Friend Module CredentialStore

        ''' <summary>
        ''' Keeps the credential beyond the current logon session, for this user on this machine.
        ''' </summary>
        Private Const CRED_PERSIST_LOCAL_MACHINE As Integer = 2
        ''' <summary>
        ''' CredDelete reports this when the target does not exist, and Delete treats it as success.
        ''' </summary>
        Private Const ERROR_NOT_FOUND As Integer = 1168

        ''' <summary>
        ''' Unicode sequential layout matching the native credential record, with strings marshaled
        ''' as wide-character pointers. The field order has to stay as it is.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
        Private Structure CREDENTIAL
            Public Flags As Integer
            Public Type As Integer
            Public TargetName As String
            Public Comment As String
            Public LastWritten As ComTypes.FILETIME
            Public CredentialBlobSize As Integer
            Public CredentialBlob As IntPtr
            Public Persist As Integer
            Public AttributeCount As Integer
            Public Attributes As IntPtr
            Public TargetAlias As String
            Public UserName As String
        End Structure

        Private Declare Unicode Function CredWrite Lib "advapi32.dll" Alias "CredWriteW" (ByRef credential As CREDENTIAL, ByVal flags As Integer) As Boolean
        Private Declare Unicode Function CredRead Lib "advapi32.dll" Alias "CredReadW" (ByVal target As String, ByVal type As Integer, ByVal flags As Integer, ByRef credential As IntPtr) As Boolean
        Private Declare Unicode Function CredDelete Lib "advapi32.dll" Alias "CredDeleteW" (ByVal target As String, ByVal type As Integer, ByVal flags As Integer) As Boolean
        Private Declare Unicode Function CredEnumerate Lib "advapi32.dll" Alias "CredEnumerateW" (ByVal filter As String, ByVal flags As Integer, ByRef count As Integer, ByRef credentials As IntPtr) As Boolean
        Private Declare Sub CredFree Lib "advapi32.dll" (ByVal buffer As IntPtr)

        ''' <summary>
        ''' Writing replaces any credential with the same target and type. The target is stored as
        ''' the UserName too.
        ''' </summary>
        Friend Sub Write(ByVal target As String, ByVal type As Integer, ByVal secret As String, ByVal comment As String)
            Dim objCredential As New CREDENTIAL
            objCredential.Type = type
            objCredential.TargetName = target
            objCredential.UserName = target
            objCredential.Comment = comment
            objCredential.Persist = CRED_PERSIST_LOCAL_MACHINE
            ' The password is copied to unmanaged memory as UTF-16. The size is given in bytes,
            ' two per character, so a three-character password gives 6.
            objCredential.CredentialBlob = Marshal.StringToCoTaskMemUni(secret)
            objCredential.CredentialBlobSize = secret.Length * 2
            Try
                If Not CredWrite(objCredential, 0) Then Throw New Win32Exception(Marshal.GetLastWin32Error())
            Finally
                ' Freed in Finally, so a failed write, which throws with the last Win32 error,
                ' still releases the copy.
                Marshal.FreeCoTaskMem(objCredential.CredentialBlob)
            End Try
        End Sub

        Friend Function Read(ByVal target As String, ByVal type As Integer) As String
            Dim pCredential As IntPtr
            ' Any read failure, not only a missing target, gives Nothing, and Exists reads that as
            ' absent.
            If Not CredRead(target, type, 0, pCredential) Then Return Nothing
            Try
                Dim objCredential As CREDENTIAL = CType(Marshal.PtrToStructure(pCredential, GetType(CREDENTIAL)), CREDENTIAL)
                ' The byte size is halved back to characters: 6 bytes are read as 3 characters.
                Return Marshal.PtrToStringUni(objCredential.CredentialBlob, objCredential.CredentialBlobSize \ 2)
            Finally
                ' The buffer belongs to the API and is released only after the string has been
                ' copied out of it.
                CredFree(pCredential)
            End Try
        End Function

        Friend Sub Delete(ByVal target As String, ByVal type As Integer)
            ' A missing target is not treated as an error, so deleting the same target twice does
            ' not throw.
            If Not CredDelete(target, type, 0) AndAlso Marshal.GetLastWin32Error() <> ERROR_NOT_FOUND Then Throw New Win32Exception(Marshal.GetLastWin32Error())
        End Sub

        Friend Function Enumerate(ByVal type As Integer, ByVal comment As String) As List(Of String)
            Dim lstTargets As New List(Of String)
            Dim iCount As Integer
            Dim pCredentials As IntPtr
            ' A Nothing filter asks for all of the user's credentials, and filtering by type and
            ' comment happens below. If the call fails, an empty list is returned.
            If Not CredEnumerate(Nothing, 0, iCount, pCredentials) Then Return lstTargets
            Try
                For i As Integer = 0 To iCount - 1
                    ' The result is an array of pointers to records, and element i sits i *
                    ' IntPtr.Size bytes in. For example, i = 2 is at offset 16 in a 64-bit
                    ' process.
                    Dim objCredential As CREDENTIAL = CType(Marshal.PtrToStructure(Marshal.ReadIntPtr(pCredentials, i * IntPtr.Size), GetType(CREDENTIAL)), CREDENTIAL)
                    ' A Nothing comment matches any comment; otherwise the comment has to be
                    ' equal.
                    If objCredential.Type = type AndAlso (comment Is Nothing OrElse objCredential.Comment = comment) Then lstTargets.Add(objCredential.TargetName)
                Next
            Finally
                CredFree(pCredentials)
            End Try
            Return lstTargets
        End Function

    End Module

End Namespace
