Namespace HyperVMonitoring
''' <summary>
''' State shared by the collectors: the application folder, the connection state values, the report
''' categories and the input check the collection loops use before pumping messages.
''' </summary>
Module ApplicationState

    Public gstrAppPath As String

    Public Enum ConnectionStatus
        ConMGRConnectionStatusNotConnected = 0
    End Enum

    Public Enum CategoryType
        Replication
    End Enum

    Public Declare Function GetInputState Lib "user32" () As Integer

End Module
End Namespace
