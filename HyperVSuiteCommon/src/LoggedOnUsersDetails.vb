' Pairs a user name with the start time of that user's session.
Imports System
Imports System.Management
Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement

Public Class LoggedOnUsersDetails
    Public userName As String
    Public sessionStartTime As DateTime
End Class
