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

        ''' <summary>Creates or replaces the credential.</summary>
        Public Shared Sub Save(ByVal target As String, ByVal password As String, ByVal type As StoredCredentialType)
            CredentialStore.Write(target, type, password)
        End Sub

        ''' <summary>The stored password, or Nothing when the target has none.</summary>
        Public Shared Function GetPassword(ByVal target As String, ByVal type As StoredCredentialType) As String
            Return CredentialStore.Read(target, type)
        End Function

        Public Shared Function GetTargets(ByVal type As StoredCredentialType) As List(Of String)
            Return CredentialStore.Enumerate(type)
        End Function

    End Class

End Namespace
