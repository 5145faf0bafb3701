Namespace Pelvera.Windows.Management

    Public Enum StoredCredentialType
        Generic = 1
        GenericCredential = 1
    End Enum

    ''' <summary>
    ''' Passwords kept in the user's credential store under a target name (a profile's "domain\user").
    ''' </summary>
    Public Class StoredCredential

        Public Shared Function Exists(ByVal target As String, ByVal type As StoredCredentialType) As Boolean
            Return CredentialStore.Read(target, type) IsNot Nothing
        End Function

        Public Shared Sub Delete(ByVal target As String, ByVal type As StoredCredentialType)
            CredentialStore.Delete(target, type)
        End Sub

        ''' <summary>Creates or replaces the credential, with its comment.</summary>
        Public Shared Sub Save(ByVal target As String, ByVal password As String, ByVal type As StoredCredentialType, Optional ByVal comment As String = Nothing)
            CredentialStore.Write(target, type, password, comment)
        End Sub

        ''' <summary>The stored password, or Nothing when the target has none.</summary>
        Public Shared Function GetPassword(ByVal target As String, ByVal type As StoredCredentialType) As String
            Return CredentialStore.Read(target, type)
        End Function

        ''' <summary>The targets of the type; with a comment, only those saved with it.</summary>
        Public Shared Function GetTargets(ByVal type As StoredCredentialType, Optional ByVal comment As String = Nothing) As List(Of String)
            Return CredentialStore.Enumerate(type, comment)
        End Function

    End Class

End Namespace
