' Holds the inputs and progress state for a data-collection run: paths, credentials, host, VM and
' resource names, report ID and database name, scan option, a client window handle, and canceled
' and complete flags. It is made only of auto-properties and has no logic.
Option Strict Off
Public Class DataCollectionBase


    Const IDM_HARDWARE As String = "HardwareInfo"
    Public Property mstrAppPath As String
    Public Property mstrUserName As String
    Public Property mstrPassword As String
    Public Property mstrDomainName As String
    Public Property mstrVMName As String
    Public Property mstrResourceName As String
    Public Property mstrTabName As String
    Public Property mstrHostName As String
    Public Property mstrErrorLogFile As String
    Public Property mstrReportID As String
    Public Property mstrReportDBName As String
    Public Property miScanOption As Short
    Public Property mClientWndHandle As Integer
    Public Property mblnReportCollectionCanceled As Boolean
    Public Property mblnReportCollectionComplete As Boolean
    Public Property TimeStamp As String
End Class
