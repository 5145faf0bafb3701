' Declares a COM interface that exposes one 64-bit value as two 32-bit Integer halves, bound by
' its GUID and dispatch IDs 2 and 3.
Imports Hyper_V_Suite_Common
Imports System
Imports System.Management
Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement

Namespace Global.ActiveDs
<System.Runtime.InteropServices.ComImport()> _
<System.Runtime.InteropServices.TypeIdentifier()> _
<System.Runtime.InteropServices.Guid("9068270B-0939-11D1-8BE1-00C04FD8D503")> _
Public Interface IADsLargeInteger

    <System.Runtime.InteropServices.DispId(2)> _
    Property HighPart() As Integer

    ''' <summary>
    ''' LowPart is signed, so a combined value must read it as unsigned: LowPart -1 stands for
    ''' 4294967295.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(3)> _
    Property LowPart() As Integer
End Interface
End Namespace
