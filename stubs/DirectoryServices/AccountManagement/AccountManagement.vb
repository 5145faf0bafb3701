' Stand-in for System.DirectoryServices.AccountManagement (PrincipalContext, Principal, AuthenticablePrincipal),
' which Mono lacks: only the members the suite calls, over LDAP through Mono's System.DirectoryServices.
' A domain context binds to the named server when it is made, with the given credentials, as the framework's does.
Imports System.DirectoryServices

Namespace System.DirectoryServices.AccountManagement

    Public Enum ContextType
        Machine = 0
        Domain = 1
        ApplicationDirectory = 2
    End Enum

    Public Enum IdentityType
        SamAccountName = 0
        Name = 1
        UserPrincipalName = 2
        DistinguishedName = 3
        Sid = 4
        Guid = 5
    End Enum

    Public Class PrincipalContext
        Implements IDisposable
        Private ReadOnly _domainEntry As DirectoryEntry

        Public Sub New(ByVal contextType As ContextType, ByVal name As String)
            Me.New(contextType, name, Nothing, Nothing)
        End Sub

        Public Sub New(ByVal contextType As ContextType, ByVal name As String, ByVal userName As String, ByVal password As String)
            ' Machine and ApplicationDirectory contexts throw NotSupportedException in this stub,
            ' though the framework serves them.
            If contextType <> ContextType.Domain Then Throw New NotSupportedException("Only domain contexts are served here.")
            Dim server As String = "LDAP://" & name & "/"
            Dim rootDse As New DirectoryEntry(server & "RootDSE", userName, password)
            _domainEntry = New DirectoryEntry(server & CStr(rootDse.Properties("defaultNamingContext").Value), userName, password)
        End Sub

        Friend ReadOnly Property DomainEntry As DirectoryEntry
            Get
                Return _domainEntry
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public MustInherit Class Principal
        Implements IDisposable
        Private _entry As DirectoryEntry
        Private _guid As Nullable(Of Guid)

        Public ReadOnly Property Guid As Nullable(Of Guid)
            Get
                Return _guid
            End Get
        End Property

        Public Function GetUnderlyingObject() As Object
            Return _entry
        End Function

        ' Only lookups by objectGUID are called; the value is a GUID string.
        Public Shared Function FindByIdentity(ByVal context As PrincipalContext, ByVal identityType As IdentityType, ByVal identityValue As String) As Principal
            If identityType <> IdentityType.Guid Then Throw New NotSupportedException("Only lookups by GUID are served here.")
            Dim filter As New Text.StringBuilder("(objectGUID=")
            For Each b As Byte In New Guid(identityValue).ToByteArray
                filter.Append("\" & b.ToString("x2"))
            Next
            Dim searcher As New DirectorySearcher(context.DomainEntry, filter.Append(")").ToString)
            Dim result As SearchResult = searcher.FindOne
            If result Is Nothing Then Return Nothing
            ' Every match comes back as a plain AuthenticablePrincipal in this stub, whereas the
            ' framework returns the subtype for the object's class, such as UserPrincipal or
            ' GroupPrincipal.
            Dim found As New AuthenticablePrincipal
            found._entry = result.GetDirectoryEntry
            found._guid = New Guid(identityValue)
            Return found
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class AuthenticablePrincipal
        Inherits Principal
    End Class

End Namespace
