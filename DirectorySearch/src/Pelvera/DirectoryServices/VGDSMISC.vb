' Holds a plain record for a picked directory object and a status enum, and runs directory
' queries. AdSearcher reads its settings when StartSearch runs, so they must be set beforehand.
' StartSearch queries RootPath and raises ResultFound once per hit. When ADSpecificaion is on, it
' then runs SearchAdditionalPath, which raises the same event for a second root and filter.
' SearchCompleted is raised last. The m_threadStopped flag, set through ISThreadStoped, is checked
' before each hit and ends both loops early.
Imports System.DirectoryServices

#Region " DirectoryInfo Helper Object "
Namespace Pelvera.DirectoryServices
    ''' <summary>
    ''' Plain holder of strings describing one directory object; every property is Nothing until
    ''' assigned.
    ''' </summary>
    Public Class RecipientSelectionInfo
        Public Property Name() As String
            Get
                Return m_name
            End Get
            Set(ByVal Value As String)
                m_name = Value
            End Set
        End Property
        Public Property ObjectPath() As String
            Get
                Return m_objectPath
            End Get
            Set(ByVal Value As String)
                m_objectPath = Value
            End Set
        End Property
        Public Property ObjectDN() As String
            Get
                Return m_objectDN
            End Get
            Set(ByVal Value As String)
                m_objectDN = Value
            End Set
        End Property
        Public Property ObjectType() As String
            Get
                Return m_objectType
            End Get
            Set(ByVal Value As String)
                m_objectType = Value
            End Set
        End Property
        Public Property ObjectSid() As String
            Get
                Return m_objectSid
            End Get
            Set(ByVal Value As String)
                m_objectSid = Value
            End Set
        End Property
        Private m_name As String
        Private m_objectPath As String
        Private m_objectDN As String
        Private m_objectType As String
        Private m_objectSid As String
    End Class


    ''' <summary>
    ''' Members carry explicit values, so the integer stored or compared for each status does not
    ''' depend on declaration order; None is the only negative one.
    ''' </summary>
    Public Enum EMailStaus

        Failure = 1
        Success = 0
        None = -1
        OK = 2
        Cancel = 3

    End Enum

End Namespace
#End Region

Namespace DirectorySearch
    ''' <summary>
    ''' Delivers results through events rather than a return value, so callers must attach handlers
    ''' before calling StartSearch.
    ''' </summary>
    Friend Class AdSearcher
        Public Delegate Sub SearchCompletedHandler()
        Public Delegate Sub ResultFoundHandler(ByVal result As SearchResult)

        Public Event ResultFound As ResultFoundHandler
        Public Event SearchCompleted As SearchCompletedHandler
        Public Property IntegratedAuthentication() As Boolean
            Get
                Return m_integratedAuthentication
            End Get
            Set(ByVal Value As Boolean)
                m_integratedAuthentication = Value
            End Set
        End Property
        Public Property UserID() As String
            Get
                Return m_userID
            End Get
            Set(ByVal Value As String)
                m_userID = Value
            End Set
        End Property
        Public Property Password() As String
            Get
                Return m_password
            End Get
            Set(ByVal Value As String)
                m_password = Value
            End Set
        End Property

        Public Property PropertiesToLoad() As String()
            Get
                Return m_propertiesToLoad
            End Get
            Set(ByVal Value As String())
                m_propertiesToLoad = Value
            End Set
        End Property

        Public Property FilterString() As String
            Get
                Return m_filterString
            End Get
            Set(ByVal Value As String)
                m_filterString = Value
            End Set
        End Property

        Public Property PageSize() As Integer
            Get
                PageSize = m_pageSize
            End Get
            Set(ByVal Value As Integer)
                m_pageSize = Value
            End Set
        End Property

        Public Property RootPath() As String
            Get
                Return m_rootPath
            End Get
            Set(ByVal Value As String)
                m_rootPath = Value
            End Set
        End Property
        ''' <summary>
        ''' Setting this True stops delivery of further results and skips the additional-path
        ''' search; SearchCompleted is still raised.
        ''' </summary>
        Public Property ISThreadStoped() As Boolean
            Get
                Return m_threadStopped
            End Get
            Set(ByVal value As Boolean)
                m_threadStopped = value
            End Set
        End Property

        ''' <summary>
        ''' Runs on the calling thread until every result is delivered, the stop flag is seen, or
        ''' enumeration reports an error.
        ''' </summary>
        Public Sub StartSearch()
            Dim results As SearchResultCollection
            Dim result As SearchResult
            ' Errors never leave this method, which is why SearchCompleted at the end is always
            ' reached.
            On Error Resume Next

            Dim rootEntry As DirectoryEntry

            rootEntry = New DirectoryEntry(RootPath)
            ' Explicit credentials are applied only when IntegratedAuthentication is True;
            ' otherwise the entry binds with its defaults.
            If (IntegratedAuthentication) Then
                rootEntry.Username = UserID
                rootEntry.Password = Password
            End If


            Dim searcher As DirectorySearcher
            searcher = New DirectorySearcher(rootEntry)

            ' An empty list makes DirectorySearcher return all properties; a PageSize of 0 leaves
            ' paging off.
            searcher.PropertiesToLoad.AddRange(PropertiesToLoad)
            searcher.PageSize = PageSize
            searcher.Filter = FilterString

            ' Cleared so a nonzero Err.Number afterwards comes from FindAll or enumeration, not
            ' from setup.
            Err.Clear()
            results = searcher.FindAll
            Dim resultEnumerator As IEnumerator = results.GetEnumerator
            Do While (resultEnumerator.MoveNext)
                ' Catches a failure raised by MoveNext, since the loop condition cannot report it.
                If Err.Number <> 0 Then Exit Do
                result = CType(resultEnumerator.Current, SearchResult)
                If (Not m_threadStopped) Then
                    RaiseEvent ResultFound(result)
                Else
                    Exit Do
                End If
                ' Clears any error thrown inside a ResultFound handler, so one failing handler
                ' call does not end the loop.
                Err.Clear()

            Loop
            ' Objects are released in reverse order of creation: enumerator, results, searcher,
            ' then the root entry.
            If TypeOf resultEnumerator Is System.IDisposable Then
                TryCast(resultEnumerator, IDisposable).Dispose()
            End If
            If results IsNot Nothing Then results.Dispose()
            If searcher IsNot Nothing Then searcher.Dispose()
            If rootEntry IsNot Nothing Then rootEntry.Dispose()
            ' For example, with ADSpecificaion True, AdditionalAdsPath set and no stop requested,
            ' a second query runs before SearchCompleted; if any of these fails, the second query
            ' is skipped.
            If ADSpecificaion Then
                If Not String.IsNullOrEmpty(AdditionalAdsPath) And Not m_threadStopped Then
                    SearchAdditionalPath(AdditionalAdsPath, AdditionalAdsPathFilter)
                End If
            End If
            RaiseEvent SearchCompleted()
        End Sub
        ''' <summary>
        ''' Mirrors StartSearch, but its root and filter come from the arguments. It reuses the
        ''' credentials, properties and page size. It raises no completion event of its own, and its
        ''' hits reach the same ResultFound handlers.
        ''' </summary>
        Private Sub SearchAdditionalPath(ByVal path As String, ByVal filter As String)
            Dim results As SearchResultCollection
            Dim result As SearchResult
            On Error Resume Next

            Dim rootEntry As DirectoryEntry

            rootEntry = New DirectoryEntry(path)
            If (IntegratedAuthentication) Then
                rootEntry.Username = UserID
                rootEntry.Password = Password
            End If


            Dim searcher As DirectorySearcher
            searcher = New DirectorySearcher(rootEntry)

            searcher.PropertiesToLoad.AddRange(PropertiesToLoad)
            searcher.PageSize = PageSize
            searcher.Filter = filter

            Err.Clear()
            results = searcher.FindAll
            Dim resultEnumerator As IEnumerator = results.GetEnumerator
            Do While (resultEnumerator.MoveNext)
                ' As in StartSearch, an error from MoveNext ends the loop instead of skipping one
                ' result.
                If Err.Number <> 0 Then Exit Do
                result = CType(resultEnumerator.Current, SearchResult)
                If (Not m_threadStopped) Then
                    RaiseEvent ResultFound(result)
                Else
                    Exit Do
                End If
                ' Resets errors from handlers so later results are still delivered.
                Err.Clear()
            Loop
            If TypeOf resultEnumerator Is System.IDisposable Then
                TryCast(resultEnumerator, IDisposable).Dispose()
            End If
            If results IsNot Nothing Then results.Dispose()
            If searcher IsNot Nothing Then searcher.Dispose()
            If rootEntry IsNot Nothing Then rootEntry.Dispose()
        End Sub

        Private m_filterString As String
        Private m_pageSize As Integer
        Private m_rootPath As String
        Private m_propertiesToLoad As String()
        Private m_integratedAuthentication As Boolean ' IntegratedAuthentication
        Private m_userID As String ' str_UserID
        Private m_password As String ' str_Password
        Private m_additionalAdsPath As String
        Private m_additionalAdsPathFilter As String
        Public Property AdditionalAdsPath() As String
            Get
                Return m_additionalAdsPath
            End Get
            Set(ByVal value As String)
                m_additionalAdsPath = value
            End Set
        End Property

        Public Property AdditionalAdsPathFilter() As String
            Get
                Return m_additionalAdsPathFilter
            End Get
            Set(ByVal value As String)
                m_additionalAdsPathFilter = value
            End Set
        End Property
        Private m_adSpecification As Boolean
        ''' <summary>
        ''' Gates the second search; AdditionalAdsPath and AdditionalAdsPathFilter are read only
        ''' when this is True.
        ''' </summary>
        Public Property ADSpecificaion() As Boolean
            Get
                Return m_adSpecification
            End Get
            Set(ByVal value As Boolean)
                m_adSpecification = value
            End Set
        End Property
        ''' <summary>
        ''' Starts False on each instance; nothing in StartSearch resets it, so once set it stays
        ''' set for later searches on the same instance.
        ''' </summary>
        Private m_threadStopped As Boolean = False
    End Class
End Namespace
