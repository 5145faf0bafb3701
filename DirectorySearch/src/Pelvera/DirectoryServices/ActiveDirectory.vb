Imports System.DirectoryServices
Imports DirectorySearch

Namespace Pelvera.DirectoryServices
    ''' <summary>
    ''' Resolves the names typed or picked as mail recipients (users, groups, contacts) to their e-mail
    ''' addresses in the directory of the current domain.
    ''' </summary>
    Public Class ActiveDirectory
        Private Const Module_Name As String = " Pelvera.DirectoryServices.ActiveDirectory"

        Public Sub New(ByVal ProductLongName As String, ByVal ProductShortName As String, ByVal ErrorLogFileName As String)
            DirectoryHelper.gProductLongName = ProductLongName
            DirectoryHelper.gProductShortName = ProductShortName
            DirectoryHelper.gErrorLogFileName = ErrorLogFileName
        End Sub

        ''' <summary>
        ''' Sets EMailAddress to the mail attribute of the first object whose cn, displayName or
        ''' sAMAccountName is ADObjectName. When none is found EMailAddress is left as it was.
        ''' </summary>
        Public Sub GetEMailAddressForADObjects(ByVal ADObjectName As String, ByRef EMailAddress As String)
            Dim objDirectorySearcher As DirectorySearcher = Nothing
            Dim objResult As SearchResult
            Dim strName As String
            Try
                strName = ADObjectName.Trim.Replace("\", "\5c").Replace("(", "\28").Replace(")", "\29").Replace("*", "\2a").Replace(ChrW(0), "\00")
                ' An entry with no path binds to the default naming context of the current domain.
                If DirectoryHelper.OpenDirectorySearcher(New DirectoryEntry(), SearchScope.Subtree, New String() {"mail"}, "(&(mail=*)(|(cn=" & strName & ")(displayName=" & strName & ")(sAMAccountName=" & strName & ")))", objDirectorySearcher) Then
                    objResult = objDirectorySearcher.FindOne()
                    If objResult IsNot Nothing Then EMailAddress = objResult.Properties("mail")(0).ToString
                End If
            Catch ex As Exception
                DirectoryHelper.WriteToLogFile(Module_Name, "GetEMailAddressForADObjects", ex.Message, DirectoryHelper.gErrorLogFileName)
            End Try
        End Sub
    End Class
End Namespace
