Imports System.IO
Imports System.Xml

Namespace Pelvera.Windows.Application.Logging

    ''' <summary>
    ''' Only one file type exists, and CreateErrorLogWriter builds the XML writer for it.
    ''' </summary>
    Public Enum LogFileType
        XMLFile
    End Enum

    Public Interface IErrorLogWriter
        Property ProductName() As String
        Property ProductLongName() As String
        Property ProductVersion() As String
        Property ErrorLogPath() As String
        Sub WriteToLog(ByVal moduleName As String, ByVal procedureName As String, ByVal message As String)
        Sub WriteToLog(ByVal moduleName As String, ByVal procedureName As String, ByVal exception As Exception)
        Sub WriteToLog(ByVal moduleName As String, ByVal procedureName As String, ByVal detail As String, ByVal message As String)
    End Interface

    ''' <summary>
    ''' Creates the error log writer of the application; the last one created is the active one.
    ''' </summary>
    Public Class ErrorLog

        ''' <summary>
        ''' Shared across the application. Each CreateErrorLogWriter call sets it, and
        ''' CloseErrorLogWriter clears it only when it is given this same writer.
        ''' </summary>
        Private Shared m_ActiveErrorLogWriter As IErrorLogWriter

        Public Shared ReadOnly Property ActiveErrorLogWriter() As IErrorLogWriter
            Get
                Return m_ActiveErrorLogWriter
            End Get
        End Property

        ''' <summary>
        ''' Replaces any earlier active writer; code holding the earlier instance can still write
        ''' with it. Set ErrorLogPath and the product properties on the returned writer before the
        ''' first write, because the product attributes are stored only when the file is first
        ''' created.
        ''' </summary>
        Public Shared Function CreateErrorLogWriter(ByVal fileType As LogFileType) As IErrorLogWriter
            m_ActiveErrorLogWriter = New XmlErrorLogWriter()
            Return m_ActiveErrorLogWriter
        End Function

        Public Shared Sub CloseErrorLogWriter(ByVal writer As IErrorLogWriter)
            ' The comparison is by reference, so closing a writer that a newer one has already
            ' replaced leaves the newer one active.
            If writer Is m_ActiveErrorLogWriter Then m_ActiveErrorLogWriter = Nothing
        End Sub

    End Class

    ''' <summary>
    ''' Appends each entry as an Error element to the XML file HyperVSuiteErrorLog.txt in
    ''' ErrorLogPath, the file the uninstall wizard removes.
    ''' </summary>
    Friend Class XmlErrorLogWriter
        Implements IErrorLogWriter

        Private Const ERROR_LOG_FILE_NAME As String = "HyperVSuiteErrorLog.txt"

        Public Property ProductName() As String Implements IErrorLogWriter.ProductName
        Public Property ProductLongName() As String Implements IErrorLogWriter.ProductLongName
        Public Property ProductVersion() As String Implements IErrorLogWriter.ProductVersion
        ''' <summary>
        ''' Empty by default. Path.Combine then yields the bare file name, so the log lands in the
        ''' current working directory.
        ''' </summary>
        Public Property ErrorLogPath() As String = String.Empty Implements IErrorLogWriter.ErrorLogPath

        Public Sub WriteToLog(ByVal moduleName As String, ByVal procedureName As String, ByVal message As String) Implements IErrorLogWriter.WriteToLog
            WriteEntry(moduleName, procedureName, String.Empty, message)
        End Sub

        Public Sub WriteToLog(ByVal moduleName As String, ByVal procedureName As String, ByVal exception As Exception) Implements IErrorLogWriter.WriteToLog
            ' Exception entries use the full type name as Detail and the whole ToString text,
            ' stack trace included, as the element text.
            WriteEntry(moduleName, procedureName, exception.GetType().FullName, exception.ToString())
        End Sub

        Public Sub WriteToLog(ByVal moduleName As String, ByVal procedureName As String, ByVal detail As String, ByVal message As String) Implements IErrorLogWriter.WriteToLog
            WriteEntry(moduleName, procedureName, detail, message)
        End Sub

        Private Sub WriteEntry(ByVal moduleName As String, ByVal procedureName As String, ByVal detail As String, ByVal message As String)
            Dim strFile As String = Path.Combine(ErrorLogPath, ERROR_LOG_FILE_NAME)
            Dim objDocument As New XmlDocument
            ' Each write reloads, appends to and rewrites the whole file. The lock is on this
            ' instance, so it orders writes that go through one writer object and keeps one thread
            ' from losing another's entry.
            SyncLock Me
                If File.Exists(strFile) Then
                    objDocument.Load(strFile)
                Else
                    ' On the first write, the root ErrorLog element takes the product name, long
                    ' name and version as they are at that moment; later changes to them do not
                    ' reach an existing file.
                    objDocument.AppendChild(objDocument.CreateElement("ErrorLog"))
                    objDocument.DocumentElement.SetAttribute("ProductName", ProductName)
                    objDocument.DocumentElement.SetAttribute("ProductLongName", ProductLongName)
                    objDocument.DocumentElement.SetAttribute("ProductVersion", ProductVersion)
                End If
                Dim objEntry As XmlElement = objDocument.CreateElement("Error")
                ' Local time in the sortable pattern yyyy-MM-ddTHH:mm:ss, with no time zone.
                objEntry.SetAttribute("Time", DateTime.Now.ToString("s"))
                objEntry.SetAttribute("Module", moduleName)
                objEntry.SetAttribute("Procedure", procedureName)
                objEntry.SetAttribute("Detail", detail)
                ' InnerText escapes markup characters, so a message containing < or & is stored as
                ' plain text.
                objEntry.InnerText = message
                objDocument.DocumentElement.AppendChild(objEntry)
                ' The folder is created just before saving, so a missing log directory does not
                ' fail the first write. With an empty path nothing is created and the current
                ' directory is used.
                If Not String.IsNullOrEmpty(ErrorLogPath) Then Directory.CreateDirectory(ErrorLogPath)
                objDocument.Save(strFile)
            End SyncLock
        End Sub

    End Class

End Namespace
