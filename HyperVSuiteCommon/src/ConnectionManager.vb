' Keeps a keyed Collection of ConnectAsInfo objects, created empty by the constructor, with each
' key being the lower-cased connection ID. A caller gets a free ID from GetUniqueConnectionID,
' stores the object with AddConnection, replaces it with UpdateConnectionInfo or drops it with
' RemoveConnection. Stored data is read either as the whole object through GetConnectionObject or
' one value at a time through GetInfo, which passes each property to a private reader that looks
' up the entry and calls the object's own GetInfo. Most methods run under On Error Resume Next and
' test for a key by calling Item and checking Err.Number. A missing key therefore comes back as
' False, Nothing or a default value, not as an exception.
Option Strict Off
Imports System.Runtime.InteropServices
<ProgId("ConnectionManager_NET.ConnectionManager")> _
Public Class ConnectionManager
    ''' <summary>
    ''' Created in the constructor and set to Nothing only by RemoveAllConnections. After that,
    ''' AddConnection returns False and every lookup reports not found until a new manager is made.
    ''' </summary>
    Private mcolConnections As Collection
#Region " Enums "

    ''' <summary>
    ''' These numbers are shared with ConnectAsInfo.GetInfo and SetInfo. Changing or reordering a
    ''' value changes which field both classes read and write.
    ''' </summary>
    Public Enum ConMGRPropertyEnum
        ConMgrPropertyDomainName = 0
        ConMgrPropertyHostName = 1
        ConMgrPropertyUserName = 2
        ConMgrPropertyPassword = 3
        ConMgrPropertyLoginCanceled = 4
        ConMgrPropertyConnectionID = 5
        ConMgrPropertyConnectionStatus = 6
        ConMgrPropertyLastConnectionError = 7
        ConMgrPropertyLastConnectionErrorDesc = 8
    End Enum
    ''' <summary>
    ''' Unknown (-1) is what GetConnectionStatus returns when no entry matches the ID.
    ''' </summary>
    Public Enum ConMGRConnectionStatusEnum
        ConMGRConnectionStatusUnknown = -1
        ConMGRConnectionStatusNotConnected = 0
        ConMGRConnectionStatusConnected = 1
    End Enum


#End Region


    '----------------------------------------------------------------------------
    ' Declarations
    '----------------------------------------------------------------------------

    Public Sub GetUniqueConnectionID(ByRef strCurrentIDValue As String)

        ' Looking up an absent key makes Collection.Item raise an error. With Resume Next, that
        ' error is read from Err.Number to mean "ID is free" instead of stopping the method.
        On Error Resume Next

        '-------------------------------------------------------------
        ' Check Current Connection ID
        '-------------------------------------------------------------
        Dim TestID As String
        Dim varTestConnection As ConnectAsInfo
        Dim TestIndex As Short
        Dim blnID As Boolean

        '-------------------------------------------------------------
        ' Set TestID To the Current Connection ID
        '-------------------------------------------------------------
        TestID = LCase(strCurrentIDValue)


        ' When the collection is missing or empty, no clash is possible and the lower-cased input
        ' is returned as it is.
        If CheckForConnectionsCollection() Then
            '-------------------------------------------------------------
            ' Is ID Already in the Collection?
            '-------------------------------------------------------------
            Err.Clear()

            ' Err.Number 0 after this call means an entry already uses the ID, so a suffixed ID
            ' must be found.
            varTestConnection = mcolConnections.Item(TestID)

            If Err.Number = 0 Then

                '--- Entry With Current ID already exists ------

                '-------------------------------------------------------------
                ' Loop Until new ID is Established
                '-------------------------------------------------------------
                blnID = True
                TestIndex = 1

                ' Each candidate is built from this fixed base, so suffixes do not pile up. For
                ' example, "host" gives "host-1", then "host-2", and never "host-1-2".
                Dim strBaseKey As String = (TestID)

                ' Trace: with "host" and "host-1" stored and "Host" passed in, "host" is found,
                ' "host-1" is found, and "host-2" raises an error. The loop ends and the method
                ' returns "host-2".
                Do While blnID = True

                    '-------------------------------------------------------------
                    ' Create a Base Key and Then Increment for Test Indexing
                    '-------------------------------------------------------------
                    TestID = (strBaseKey & "-" & CStr(TestIndex))

                    Err.Clear()

                    varTestConnection = mcolConnections.Item(TestID)

                    ' Only a failed lookup ends the loop, so the first number with no entry is the
                    ' one chosen.
                    If Err.Number <> 0 Then
                        blnID = False
                    End If

                    TestIndex = TestIndex + 1


                Loop

            End If

        End If

        ' The result is passed back through the ByRef argument and is always lower-case, even when
        ' there was no clash.
        strCurrentIDValue = TestID

    End Sub
    ''' <summary>
    ''' Stores the object under its own ConnectionID property, lower-cased. It returns False when
    ''' the object is Nothing, when the collection is missing, or when that key is already used. It
    ''' does not call GetUniqueConnectionID, so the caller must make the ID unique before adding.
    ''' </summary>
    Public Function AddConnection(ByRef objConnectAsInfo As ConnectAsInfo) As Boolean

        On Error Resume Next

        '-------------------------------------------------------------
        ' Declarations 
        '-------------------------------------------------------------
        Dim blnResult As Boolean

        ' Initialization 
        blnResult = False

        '-------------------------------------------------------------
        ' Return False if Param Obj is NULL
        '-------------------------------------------------------------
        If objConnectAsInfo Is Nothing Then
            Exit Function
        End If

        ' This checks only that the collection exists, not whether it has items, so the first
        ' connection can be added to an empty collection.
        If mcolConnections Is Nothing Then
            Exit Function
        End If

        Dim strConnectionID As String = LCase(objConnectAsInfo.GetInfo(ConMGRPropertyEnum.ConMgrPropertyConnectionID))

        Dim varTestConnection As ConnectAsInfo

        '-------------------------------------------------------------
        ' Ensure that an Entry With This Key Does not
        ' Already Exist in the Collection
        '-------------------------------------------------------------
        Err.Clear()

        ' The presence test here is the result, not Err.Number. When the key is absent, Item
        ' raises, Resume Next skips the assignment, and varTestConnection keeps its initial
        ' Nothing, so the add goes ahead.
        varTestConnection = mcolConnections.Item(strConnectionID)

        If varTestConnection Is Nothing Then

            '-------------------------------------------------------------
            ' Add the Connection
            '-------------------------------------------------------------
            mcolConnections.Add(objConnectAsInfo, strConnectionID)
            blnResult = True

        End If

        ' Clears any lookup error so it does not leak to the caller's Err state.
        Err.Clear()

        AddConnection = blnResult

    End Function

    ''' <summary>
    ''' Returns True only when an entry with this ID, lower-cased, was actually removed. A blank ID,
    ''' an empty or missing collection, or an unknown key all give False.
    ''' </summary>
    Public Function RemoveConnection(ByVal strConnectionID As String) As Boolean

        On Error Resume Next

        '-------------------------------------------------------------
        ' Declarations 
        '-------------------------------------------------------------
        Dim blnResult As Boolean

        ' Initialization 
        blnResult = False

        '-------------------------------------------------------------
        ' Make Sure the String has a Length = to Catch a Missing ID
        '-------------------------------------------------------------
        If Len(Trim(strConnectionID)) = 0 Then
            Exit Function
        End If

        '-------------------------------------------------------------
        ' Is there Anything in the Collection?
        '-------------------------------------------------------------
        If CheckForConnectionsCollection() = False Then
            Exit Function
        End If

        '-------------------------------------------------------------
        ' Remove the Item if Exists
        '-------------------------------------------------------------
        Err.Clear()

        ' Remove raises for a key that is not present, and that error is what the check below
        ' detects.
        mcolConnections.Remove(LCase(strConnectionID))

        '-------------------------------------------------------------
        ' Returns no Error if Object was Removed
        '-------------------------------------------------------------
        If Err.Number = 0 Then
            blnResult = True
        End If

        Err.Clear()

        RemoveConnection = blnResult

    End Function

    ''' <summary>
    ''' Replaces the object stored under an existing ID. The key stays the lower-cased
    ''' strConnectionID, whatever ConnectionID the new object carries. The result is True whenever
    ''' the ID was found before the replacement.
    ''' </summary>
    Public Function UpdateConnectionInfo(ByVal strConnectionID As String, ByRef objConnectAsInfo As ConnectAsInfo) As Boolean

        On Error Resume Next

        '-------------------------------------------------------------
        ' Declarations 
        '-------------------------------------------------------------
        Dim blnResult As Boolean
        Dim objConnection As ConnectAsInfo

        ' Initialization 
        blnResult = False

        '-------------------------------------------------------------
        ' Make Sure the String has a Length = to Catch a Missing ID
        '-------------------------------------------------------------
        If Len(Trim(strConnectionID)) = 0 Then
            Exit Function
        End If

        '-------------------------------------------------------------
        ' Is there Anything in the Collection?
        '-------------------------------------------------------------
        If CheckForConnectionsCollection() = False Then
            Exit Function
        End If

        '-------------------------------------------------------------
        ' Get the Connection
        '-------------------------------------------------------------
        Err.Clear()

        ' The fetched object is used only as an existence test; its value is not otherwise used.
        objConnection = mcolConnections.Item(LCase(strConnectionID))

        If Err.Number = 0 Then
            ' Collection has no in-place replace, so the entry is removed and added again under
            ' the same key. As a result, the entry moves to the end of the collection's order.
            mcolConnections.Remove(LCase(strConnectionID))
            mcolConnections.Add(objConnectAsInfo, LCase(strConnectionID))
            blnResult = True
        End If

        Err.Clear()

        UpdateConnectionInfo = blnResult

    End Function
    ''' <summary>
    ''' The Nothing check keeps a second call from throwing away an existing collection and its
    ''' entries.
    ''' </summary>
    Private Sub InitializeClass()

        '------------------------------------------------------------------------
        ' Create a New Collection
        '------------------------------------------------------------------------
        If mcolConnections Is Nothing Then
            mcolConnections = New Collection
        End If


    End Sub
    Sub New()
        '------------------------------------------------------------------------
        ' Call the Class Initializer
        '------------------------------------------------------------------------
        InitializeClass()
    End Sub


    ''' <summary>
    ''' Empties the collection and then sets it to Nothing. After this,
    ''' CheckForConnectionsCollection is False and AddConnection fails, because nothing in the class
    ''' recreates the collection.
    ''' </summary>
    Private Sub RemoveAllConnections()
        '------------------------------------------------------------------------
        ' Dimension Variables
        '------------------------------------------------------------------------
        Dim lngIndex As Short

        '------------------------------------------------------------------------
        ' Remove All the Items
        '------------------------------------------------------------------------
        lngIndex = 0
        If Not mcolConnections Is Nothing Then
            Do While mcolConnections.Count > 0
                ' Index 1 is removed each time because Collection indexes start at 1 and move down
                ' after each removal.
                mcolConnections.Remove(1)
            Loop
        End If

        '------------------------------------------------------------------------
        ' Reset the Collection to Nothing
        '------------------------------------------------------------------------
        mcolConnections = Nothing
    End Sub

    ''' <summary>
    ''' Returns the host name of the entry with this ID, not its ID. An unknown ID gives Nothing. It
    ''' does no blank-ID check itself and relies on GetInfo to do that first.
    ''' </summary>
    Private Function ConnectionID(ByVal strConnectionID As String) As Object

        On Error Resume Next

        '-------------------------------------------------------------
        ' Declarations 
        '-------------------------------------------------------------
        Dim varResult As ConnectAsInfo
        Dim varValue As Object


        ' Initialization 
        varResult = Nothing

        '-------------------------------------------------------------
        ' Ensure Entry Exists in the Collection Before Attempting
        ' to Retrieve it
        '-------------------------------------------------------------
        Err.Clear()

        varResult = mcolConnections.Item(LCase(strConnectionID))

        If Err.Number = 0 Then
            ' Nothing from the host-name case in GetInfo means a missing entry cannot be told
            ' apart from an entry whose host was never set.
            varValue = varResult.GetInfo(ConMGRPropertyEnum.ConMgrPropertyHostName)
        Else
            varValue = Nothing
        End If

        Err.Clear()

        ConnectionID = varValue

    End Function


    ''' <summary>
    ''' Unlike the other readers, an unknown ID gives False here, not Nothing, because varValue
    ''' starts as False and is only overwritten on a successful lookup.
    ''' </summary>
    Private Function LoginCanceled(ByRef strConnectionID As String) As Object

        On Error Resume Next

        '-------------------------------------------------------------
        ' Declarations 
        '-------------------------------------------------------------
        Dim varResult As ConnectAsInfo
        Dim varValue As Object

        ' Initialization()
        varResult = Nothing
        varValue = False

        '-------------------------------------------------------------
        ' Ensure Entry Exists in the Collection Before Attempting
        ' to Retrieve it
        '-------------------------------------------------------------
        Err.Clear()

        varResult = mcolConnections.Item(LCase(strConnectionID))

        If Err.Number = 0 Then
            varValue = varResult.GetInfo(ConMGRPropertyEnum.ConMgrPropertyLoginCanceled)
        End If

        Err.Clear()

        LoginCanceled = varValue

    End Function
    ''' <summary>
    ''' Returns the stored password for the ID, or Nothing when no entry matches.
    ''' </summary>
    Private Function Password(ByRef strConnectionID As String) As Object

        On Error Resume Next

        '-------------------------------------------------------------
        ' Declarations 
        '-------------------------------------------------------------
        Dim varResult As ConnectAsInfo
        Dim varValue As Object


        ' Initialization 
        varResult = Nothing

        '-------------------------------------------------------------
        ' Ensure Entry Exists in the Collection Before Attempting
        ' to Retrieve it
        '-------------------------------------------------------------
        Err.Clear()

        varResult = mcolConnections.Item(LCase(strConnectionID))

        If Err.Number = 0 Then
            varValue = varResult.GetInfo(ConMGRPropertyEnum.ConMgrPropertyPassword)
        Else
            varValue = Nothing
        End If

        Err.Clear()

        Password = varValue

    End Function
    ''' <summary>
    ''' Returns the stored user name for the ID, or Nothing when no entry matches.
    ''' </summary>
    Private Function strUsername(ByRef strConnectionID As String) As Object

        On Error Resume Next

        '-------------------------------------------------------------
        ' Declarations 
        '-------------------------------------------------------------
        Dim varResult As ConnectAsInfo
        Dim varValue As Object


        ' Initialization 
        varResult = Nothing

        '-------------------------------------------------------------
        ' Ensure Entry Exists in the Collection Before Attempting
        ' to Retrieve it
        '-------------------------------------------------------------
        Err.Clear()

        varResult = mcolConnections.Item(LCase(strConnectionID))

        If Err.Number = 0 Then
            varValue = varResult.GetInfo(ConMGRPropertyEnum.ConMgrPropertyUserName)
        Else
            varValue = Nothing
        End If

        Err.Clear()

        strUsername = varValue

    End Function
    ''' <summary>
    ''' Reads one property of a stored connection. A blank ID, or a missing or empty collection,
    ''' gives Nothing. DomainName and ConnectionID have no case here, so they fall to Case Else and
    ''' also give Nothing. This method has no error handler; each private reader handles its own
    ''' lookup errors.
    ''' </summary>
    Public Function GetInfo(ByRef PropertyName As ConMGRPropertyEnum, ByRef strConnectionID As String) As Object

        Dim varPropValue As Object = Nothing


        '-------------------------------------------------------------
        ' Make Sure the String has a Length = to Catch a Missing ID
        '-------------------------------------------------------------
        If Len(Trim(strConnectionID)) = 0 Then
            GetInfo = varPropValue
            Exit Function
        End If

        '-------------------------------------------------------------
        ' Make Sure Collection is Initialized and has Something in it
        '-------------------------------------------------------------
        If CheckForConnectionsCollection() = False Then
            GetInfo = varPropValue
            Exit Function
        End If

        Dim varValue As Object

        Select Case PropertyName

            Case ConMGRPropertyEnum.ConMgrPropertyHostName

                varValue = ConnectionID(strConnectionID)

            Case ConMGRPropertyEnum.ConMgrPropertyUserName

                varValue = strUsername(strConnectionID)


            Case ConMGRPropertyEnum.ConMgrPropertyPassword

                varValue = Password(strConnectionID)

            Case ConMGRPropertyEnum.ConMgrPropertyConnectionStatus

                ' Goes through the public status reader, which returns Unknown (-1) for an ID that
                ' is not stored.
                varValue = GetConnectionStatus(strConnectionID)

            Case ConMGRPropertyEnum.ConMgrPropertyLoginCanceled

                varValue = LoginCanceled(strConnectionID)

            Case ConMGRPropertyEnum.ConMgrPropertyLastConnectionError

                ' An unknown ID gives 0. Reading a stored entry clears its error code through
                ' ConnectAsInfo's read-and-clear getter, so a second call returns 0.
                varValue = LastConnectionError(strConnectionID)

            Case ConMGRPropertyEnum.ConMgrPropertyLastConnectionErrorDesc

                ' Reading also clears the entry's stored error text, so the text can be read only
                ' once per SetInfo.
                varValue = LastConnectionErrorDesc(strConnectionID)

            Case Else

                varValue = Nothing

        End Select

        GetInfo = varValue

    End Function

    ''' <summary>
    ''' Returns True only when the collection exists and Count is greater than 0. Each early Exit
    ''' Function leaves the function's default value, False.
    ''' </summary>
    Private Function CheckForConnectionsCollection() As Boolean

        '------------------------------------------------------------------------
        ' Function will return True When a Collection Exists and has Something
        '------------------------------------------------------------------------


        '------------------------------------------------------------------------
        ' Initialize to a False Result
        '------------------------------------------------------------------------
        Dim blnCollectionHasItems As Boolean
        blnCollectionHasItems = False
        '------------------------------------------------------------------------
        ' Test for Instance of Collection
        '------------------------------------------------------------------------
        If mcolConnections Is Nothing Then
            Exit Function
        End If

        '------------------------------------------------------------------------
        ' Test to See if There is Anything In It
        '------------------------------------------------------------------------

        If mcolConnections.Count = 0 Then
            '------------------------------------------------------------------------
            ' Nothing in the Collection return a "False" Result
            '------------------------------------------------------------------------
            Exit Function
        End If

        '------------------------------------------------------------------------
        ' If Not then Return "True"
        '------------------------------------------------------------------------
        blnCollectionHasItems = True

        '------------------------------------------------------------------------
        ' Return the Result
        '------------------------------------------------------------------------
        CheckForConnectionsCollection = blnCollectionHasItems


    End Function
    ''' <summary>
    ''' Passes back the stored instance itself through the ByRef argument. Changes made through that
    ''' reference alter the stored entry directly, with no need for UpdateConnectionInfo.
    ''' </summary>
    Public Function GetConnectionObject(ByRef strConnectionID As String, ByRef ReferenceToConnectionObject As ConnectAsInfo) As Boolean

        On Error Resume Next


        ' Set first, so every False return leaves the caller's reference set to Nothing.
        ReferenceToConnectionObject = Nothing

        Dim blnResult As Boolean
        Dim objConnection As ConnectAsInfo

        ' Initialization 
        blnResult = False

        '-------------------------------------------------------------
        ' Make Sure the String has a Length = to Catch a Missing ID
        '-------------------------------------------------------------
        If Len(Trim(strConnectionID)) = 0 Then
            GetConnectionObject = blnResult
            Exit Function
        End If

        '-------------------------------------------------------------
        ' Make Sure Collection is Initialized and has Something in it
        '-------------------------------------------------------------
        If CheckForConnectionsCollection() = False Then
            GetConnectionObject = blnResult
            Exit Function
        End If

        '-------------------------------------------------------------
        ' Get the Connection
        '-------------------------------------------------------------
        Err.Clear()

        ' When the key is absent, Item raises, the assignment is skipped, and objConnection stays
        ' Nothing, so the result stays False.
        objConnection = mcolConnections.Item(LCase(strConnectionID))

        If Not objConnection Is Nothing Then
            ReferenceToConnectionObject = objConnection
            blnResult = True
        End If

        Err.Clear()

        GetConnectionObject = blnResult

    End Function

    ''' <summary>
    ''' Public and, unlike GetInfo, has no blank-ID or empty-collection check. A blank or unknown
    ''' ID, or a missing collection, makes Item fail and returns Unknown (-1).
    ''' </summary>
    Public Function GetConnectionStatus(ByRef strConnectionID As String) As Object

        On Error Resume Next
        '-------------------------------------------------------------
        ' Declarations 
        '-------------------------------------------------------------
        Dim varResult As ConnectAsInfo
        ' The status is returned boxed as an Object, so a caller gets the enum value, not a
        ' Boolean.
        Dim varValue As Object = ConMGRConnectionStatusEnum.ConMGRConnectionStatusUnknown


        '-------------------------------------------------------------
        ' Ensure Entry Exists in the Collection Before Attempting
        ' to Retrieve it
        '-------------------------------------------------------------
        Err.Clear()

        varResult = mcolConnections.Item(LCase(strConnectionID))

        If Err.Number = 0 Then
            varValue = varResult.GetInfo(ConMGRPropertyEnum.ConMgrPropertyConnectionStatus)

        End If

        Err.Clear()

        GetConnectionStatus = varValue

    End Function

    ''' <summary>
    ''' Returns the stored error code, or 0 when no entry matches the ID.
    ''' </summary>
    Private Function LastConnectionError(ByRef strConnectionID As String) As Object

        On Error Resume Next

        '-------------------------------------------------------------
        ' Declarations 
        '-------------------------------------------------------------
        Dim varResult As ConnectAsInfo
        Dim varValue As Object

        ' Initialization 
        varResult = Nothing
        varValue = 0

        '-------------------------------------------------------------
        ' Ensure Entry Exists in the Collection Before Attempting
        ' to Retrieve it
        '-------------------------------------------------------------
        Err.Clear()

        varResult = mcolConnections.Item(LCase(strConnectionID))

        If Err.Number = 0 Then
            varValue = varResult.GetInfo(ConMGRPropertyEnum.ConMgrPropertyLastConnectionError)
        End If

        Err.Clear()

        LastConnectionError = varValue

    End Function
    ''' <summary>
    ''' Returns the stored error text, or Nothing when no entry matches the ID.
    ''' </summary>
    Private Function LastConnectionErrorDesc(ByRef strConnectionID As String) As Object

        On Error Resume Next

        '-------------------------------------------------------------
        ' Declarations 
        '-------------------------------------------------------------
        Dim varResult As ConnectAsInfo
        Dim varValue As Object


        ' Initialization 
        varResult = Nothing

        '-------------------------------------------------------------
        ' Ensure Entry Exists in the Collection Before Attempting
        ' to Retrieve it
        '-------------------------------------------------------------
        Err.Clear()

        varResult = mcolConnections.Item(LCase(strConnectionID))

        If Err.Number = 0 Then
            varValue = varResult.GetInfo(ConMGRPropertyEnum.ConMgrPropertyLastConnectionErrorDesc)
        Else
            varValue = Nothing
        End If

        Err.Clear()

        LastConnectionErrorDesc = varValue

    End Function

End Class
