Imports Pelvera.Windows.Management

''' <summary>
''' User profiles ("domain\user" and password) kept in the Windows stored user names and passwords
''' as generic credentials named by the profile.
''' </summary>
Public Class ProfileManagment

    Private Const MODULE_NAME As String = "HyperVManagementSuite-Common-ProfileManagment"
    ' Marks the credentials saved as the suite's profiles among the user's other credentials.
    Private Const PROFILE_COMMENT As String = "HyperVManagementSuite user profile"

    Public Shared Function IsProfileExists(ByVal strProfileName As String) As Boolean
        Try
            IsProfileExists = StoredCredential.Exists(strProfileName, StoredCredentialType.Generic)
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "IsProfileExists")
        End Try
    End Function

    Public Shared Function GetPasswordForProfile(ByVal strProfileName As String) As String
        GetPasswordForProfile = String.Empty
        Try
            GetPasswordForProfile = StoredCredential.GetPassword(strProfileName, StoredCredentialType.Generic)
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetPasswordForProfile")
        End Try
    End Function

    Public Shared Function GetProfiles() As List(Of String)
        GetProfiles = New List(Of String)
        Try
            GetProfiles = StoredCredential.GetTargets(StoredCredentialType.Generic, PROFILE_COMMENT)
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetProfiles")
        End Try
    End Function

    ''' <summary>
    ''' Creates the profile or replaces its password.
    ''' </summary>
    Public Shared Function AddProfile(ByVal strProfileName As String, ByVal strPassword As String) As Boolean
        Try
            StoredCredential.Save(strProfileName, strPassword, StoredCredentialType.Generic, PROFILE_COMMENT)
            AddProfile = True
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "AddProfile")
        End Try
    End Function

End Class
