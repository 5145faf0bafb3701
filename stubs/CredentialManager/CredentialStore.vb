' Stand-in for the Windows Credential Manager (advapi32 CredWrite/CredRead/CredDelete/CredEnumerate)
' behind Pelvera.Windows.Management.StoredCredential. Off Windows the framework compiles this file in
' place of its advapi32 calls. Credentials are kept in Credentials.xml in the stand-ins' data folder:
' the folder the environment variable HYPERV_SUITE_STUB_DATA names, else the user's application data.
Imports System.IO
Imports System.Xml

Namespace Pelvera.Windows.Management

    ''' <summary>
    ''' Keeps credentials in an XML file, one Credential element per target (matched
    ''' case-insensitively) and type, with the comment as an attribute and the secret as plain text;
    ''' each call rereads the file and each change saves it.
    ''' </summary>
    Friend Module CredentialStore

        Private Function StoreFile() As String
            Dim strFolder As String = Environment.GetEnvironmentVariable("HYPERV_SUITE_STUB_DATA")
            If String.IsNullOrEmpty(strFolder) Then strFolder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "HyperVSuiteStandIns")
            Directory.CreateDirectory(strFolder)
            Return Path.Combine(strFolder, "Credentials.xml")
        End Function

        Private Function LoadStore() As XmlDocument
            Dim objDocument As New XmlDocument
            If File.Exists(StoreFile()) Then
                objDocument.Load(StoreFile())
            Else
                objDocument.AppendChild(objDocument.CreateElement("Credentials"))
            End If
            Return objDocument
        End Function

        Private Function FindCredential(ByVal objDocument As XmlDocument, ByVal target As String, ByVal type As Integer) As XmlElement
            For Each objCredential As XmlElement In objDocument.DocumentElement.ChildNodes
                If objCredential.GetAttribute("Type") = CStr(type) AndAlso String.Equals(objCredential.GetAttribute("Target"), target, StringComparison.OrdinalIgnoreCase) Then Return objCredential
            Next
            Return Nothing
        End Function

        Friend Sub Write(ByVal target As String, ByVal type As Integer, ByVal secret As String, ByVal comment As String)
            Dim objDocument As XmlDocument = LoadStore()
            Dim objCredential As XmlElement = FindCredential(objDocument, target, type)
            If objCredential Is Nothing Then
                objCredential = objDocument.CreateElement("Credential")
                objCredential.SetAttribute("Target", target)
                objCredential.SetAttribute("Type", CStr(type))
                objDocument.DocumentElement.AppendChild(objCredential)
            End If
            objCredential.SetAttribute("Comment", comment)
            objCredential.InnerText = secret
            objDocument.Save(StoreFile())
        End Sub

        Friend Function Read(ByVal target As String, ByVal type As Integer) As String
            Dim objCredential As XmlElement = FindCredential(LoadStore(), target, type)
            ' A missing credential gives Nothing here, whereas CredRead fails with a not-found
            ' error.
            Return If(objCredential Is Nothing, Nothing, objCredential.InnerText)
        End Function

        Friend Sub Delete(ByVal target As String, ByVal type As Integer)
            Dim objDocument As XmlDocument = LoadStore()
            Dim objCredential As XmlElement = FindCredential(objDocument, target, type)
            If objCredential Is Nothing Then Exit Sub
            objDocument.DocumentElement.RemoveChild(objCredential)
            objDocument.Save(StoreFile())
        End Sub

        Friend Function Enumerate(ByVal type As Integer, ByVal comment As String) As List(Of String)
            Dim lstTargets As New List(Of String)
            For Each objCredential As XmlElement In LoadStore().DocumentElement.ChildNodes
                If objCredential.GetAttribute("Type") = CStr(type) AndAlso (comment Is Nothing OrElse objCredential.GetAttribute("Comment") = comment) Then lstTargets.Add(objCredential.GetAttribute("Target"))
            Next
            Return lstTargets
        End Function

    End Module

End Namespace
