' Stand-in for System.DirectoryServices.ActiveDirectory (DirectoryContext, Forest, Domain, DomainController and
' their collections), which Mono's System.DirectoryServices leaves unimplemented: only the members the suite
' calls. They answer over LDAP through Mono's DirectoryEntry/DirectorySearcher from the server the context
' names (a domain's or forest's DNS name reaches its domain controllers, as AD's DNS does); GetCurrentForest
' asks the directory on this machine (localhost, where Mono's DirectoryEntry sends binds with no path). The forest's domains are the domain crossRef
' objects under cn=Partitions of the configuration naming context. Each project that uses it links it in:
' <Compile Include="..\..\stubs\DirectoryServices\ActiveDirectory.vb" Condition="'$(OS)' != 'Windows_NT'" Link="ActiveDirectory.vb"/>
' The types are Friend, so the copy in each assembly stays its own.
Imports System.Collections
Imports System.DirectoryServices

Namespace Global.System.DirectoryServices.ActiveDirectory

    Friend Enum DirectoryContextType
        Domain = 0
        Forest = 1
        DirectoryServer = 2
        ConfigurationSet = 3
        ApplicationPartition = 4
    End Enum

    Friend Class DirectoryContext
        Private ReadOnly _type As DirectoryContextType
        Private ReadOnly _name As String
        Private ReadOnly _userName As String
        Private ReadOnly _password As String

        Public Sub New(ByVal contextType As DirectoryContextType, ByVal name As String)
            Me.New(contextType, name, Nothing, Nothing)
        End Sub

        Public Sub New(ByVal contextType As DirectoryContextType, ByVal name As String, ByVal username As String, ByVal password As String)
            _type = contextType
            _name = name
            _userName = username
            _password = password
        End Sub

        Public ReadOnly Property ContextType As DirectoryContextType
            Get
                Return _type
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return _name
            End Get
        End Property

        Public ReadOnly Property UserName As String
            Get
                Return _userName
            End Get
        End Property

        ' An entry on the given server (none: this machine's directory) with this context's credentials.
        Friend Function Entry(ByVal server As String, ByVal dn As String) As DirectoryEntry
            Dim path As String = "LDAP://" & If(String.IsNullOrEmpty(server), "localhost", server) & "/" & dn
            If _userName Is Nothing Then Return New DirectoryEntry(path)
            Return New DirectoryEntry(path, _userName, _password)
        End Function

        Friend Function RootDseValue(ByVal server As String, ByVal attribute As String) As String
            Dim value As Object = Entry(server, "RootDSE").Properties(attribute).Value
            If value Is Nothing Then Throw New ActiveDirectoryObjectNotFoundException("The server " & server & " has no " & attribute & ".")
            Return CStr(value)
        End Function

        Friend Function FindAll(ByVal server As String, ByVal baseDn As String, ByVal filter As String, ByVal scope As SearchScope, ByVal ParamArray attributes As String()) As SearchResultCollection
            Dim searcher As New DirectorySearcher(Entry(server, baseDn), filter, attributes, scope)
            Return searcher.FindAll()
        End Function

        Friend Shared Function DnsNameOf(ByVal dn As String) As String
            Dim parts As New Generic.List(Of String)
            For Each rdn As String In dn.Split(","c)
                If rdn.Trim.StartsWith("DC=", StringComparison.OrdinalIgnoreCase) Then parts.Add(rdn.Trim.Substring(3))
            Next
            Return String.Join(".", parts.ToArray).ToLowerInvariant
        End Function

        Friend Shared Function DnOf(ByVal dnsName As String) As String
            Return "DC=" & String.Join(",DC=", dnsName.Split("."c))
        End Function
    End Class

    Friend Class ActiveDirectoryObjectNotFoundException
        Inherits Exception

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    ' What Forest, Domain and DomainController share: the context, the server they are asked on, their DNS name.
    Friend MustInherit Class ActiveDirectoryObject
        Implements IDisposable
        Protected ReadOnly Context As DirectoryContext
        Protected ReadOnly Server As String
        Private ReadOnly _name As String

        Protected Sub New(ByVal context As DirectoryContext, ByVal server As String, ByVal name As String)
            Me.Context = context
            Me.Server = server
            _name = name
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return _name
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Friend Class Forest
        Inherits ActiveDirectoryObject

        Friend Sub New(ByVal context As DirectoryContext, ByVal server As String)
            MyBase.New(context, server, DirectoryContext.DnsNameOf(context.RootDseValue(server, "rootDomainNamingContext")))
        End Sub

        Public Shared Function GetCurrentForest() As Forest
            Return New Forest(New DirectoryContext(DirectoryContextType.Forest, Nothing), Nothing)
        End Function

        Public Shared Function GetForest(ByVal context As DirectoryContext) As Forest
            If context.ContextType <> DirectoryContextType.Forest AndAlso context.ContextType <> DirectoryContextType.DirectoryServer Then Throw New ArgumentException("The context must name a forest or a directory server.", "context")
            Return New Forest(context, context.Name)
        End Function

        ' The domain crossRefs (systemFlags bit 2) of the forest's partitions container.
        Public ReadOnly Property Domains As DomainCollection
            Get
                Dim list As New DomainCollection
                Dim partitions As String = "CN=Partitions," & Context.RootDseValue(Server, "configurationNamingContext")
                For Each result As SearchResult In Context.FindAll(Server, partitions, "(&(objectCategory=crossRef)(systemFlags:1.2.840.113556.1.4.803:=2))", SearchScope.OneLevel, "dnsRoot")
                    list.Add(New Domain(Context, Server, CStr(result.Properties("dnsRoot")(0)).ToLowerInvariant))
                Next
                Return list
            End Get
        End Property
    End Class

    Friend Class Domain
        Inherits ActiveDirectoryObject

        Friend Sub New(ByVal context As DirectoryContext, ByVal server As String, ByVal name As String)
            MyBase.New(context, server, name)
        End Sub

        ' A domain context names the domain. A directory server reached by a domain's DNS name (as the DC locator
        ' names it) serves that domain; one reached by its own name serves its default naming context.
        Public Shared Function GetDomain(ByVal context As DirectoryContext) As Domain
            If context.ContextType <> DirectoryContextType.Domain AndAlso context.ContextType <> DirectoryContextType.DirectoryServer Then Throw New ArgumentException("The context must name a domain or a directory server.", "context")
            For Each d As Domain In New Forest(context, context.Name).Domains
                If String.Equals(d.Name, context.Name, StringComparison.OrdinalIgnoreCase) Then Return New Domain(context, context.Name, d.Name)
            Next
            If context.ContextType = DirectoryContextType.Domain Then Throw New ActiveDirectoryObjectNotFoundException("The domain " & context.Name & " does not exist.")
            Return New Domain(context, context.Name, DirectoryContext.DnsNameOf(context.RootDseValue(context.Name, "defaultNamingContext")))
        End Function

        Public Function GetDirectoryEntry() As DirectoryEntry
            Return Context.Entry(Server, DirectoryContext.DnOf(Name))
        End Function

        ' Domain controllers are the domain's computer accounts with the server trust bit (0x2000).
        Public ReadOnly Property DomainControllers As DomainControllerCollection
            Get
                Dim list As New DomainControllerCollection
                For Each result As SearchResult In Context.FindAll(Server, DirectoryContext.DnOf(Name), "(&(objectCategory=computer)(userAccountControl:1.2.840.113556.1.4.803:=8192))", SearchScope.Subtree, "dNSHostName", "distinguishedName")
                    list.Add(New DomainController(Context, CStr(result.Properties("dNSHostName")(0)), CStr(result.Properties("distinguishedName")(0))))
                Next
                Return list
            End Get
        End Property

        ' The PDC role holder is the server whose NTDS Settings object the domain's fSMORoleOwner names.
        Public ReadOnly Property PdcRoleOwner As DomainController
            Get
                Dim owner As String = CStr(GetDirectoryEntry().Properties("fSMORoleOwner").Value)
                Dim serverDn As String = owner.Substring(owner.IndexOf(","c) + 1)
                Return New DomainController(Context, CStr(Context.Entry(Server, serverDn).Properties("dNSHostName").Value), serverDn)
            End Get
        End Property
    End Class

    Friend Class DomainController
        Inherits ActiveDirectoryObject
        Private ReadOnly _dn As String

        Friend Sub New(ByVal context As DirectoryContext, ByVal name As String, ByVal dn As String)
            MyBase.New(context, name, name)
            _dn = dn
        End Sub

        Public Function GetDirectoryEntry() As DirectoryEntry
            Return Context.Entry(Server, _dn)
        End Function
    End Class

    ' The collections list the objects found, in the order found.
    Friend Class ActiveDirectoryCollection(Of T)
        Inherits ReadOnlyCollectionBase

        Friend Sub Add(ByVal item As T)
            InnerList.Add(item)
        End Sub

        Default Public ReadOnly Property Item(ByVal index As Integer) As T
            Get
                Return CType(InnerList(index), T)
            End Get
        End Property
    End Class

    Friend Class DomainCollection
        Inherits ActiveDirectoryCollection(Of Domain)
    End Class

    Friend Class DomainControllerCollection
        Inherits ActiveDirectoryCollection(Of DomainController)
    End Class

End Namespace
