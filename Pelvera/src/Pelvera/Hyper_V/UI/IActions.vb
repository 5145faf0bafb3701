Imports System.Windows.Controls

Namespace Pelvera.Hyper_V.UI
    ''' <summary>
    ''' What a tab's content asks of the window that holds it: MainForm and Reportswindow each close
    ''' their own tabs, and Reportswindow keeps the current report's name, status, date, query and
    ''' database.
    ''' </summary>
    Public Interface IActions
        Sub ActivateForm()
        Sub CloseTab(ByVal tabItem As TabItem)
        Property ReportName() As String
        Property ReportStatus() As String
        Property ReportDate() As String
        Property ReportViewerSQLQuery() As String
        Property ReportDBName() As String
    End Interface
End Namespace
