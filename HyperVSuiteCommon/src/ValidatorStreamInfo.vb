' Bundles three StreamWriter handles with a task's start and end times, kept as strings, and turns
' those two times into elapsed-time text. The class only stores the writers and never opens,
' flushes or closes them.
Imports System
Imports System.IO
Imports System.Globalization

Public Class ValidatorStreamInfo
    Private _StreamWriter As StreamWriter
    Public Property OpenStream() As StreamWriter
        Get
            Return _StreamWriter
        End Get
        Set(ByVal value As StreamWriter)
            _StreamWriter = value
        End Set
    End Property

    Private _ValidatorStreamWriter As StreamWriter
    Public Property OpenValidatorStream() As StreamWriter
        Get
            Return _ValidatorStreamWriter
        End Get
        Set(ByVal value As StreamWriter)
            _ValidatorStreamWriter = value
        End Set
    End Property

    Private _OpenTaskUpdaterStream As StreamWriter

    Public Property OpenTaskUpdaterStream() As StreamWriter
        Get
            Return _OpenTaskUpdaterStream
        End Get
        Set(ByVal value As StreamWriter)
            _OpenTaskUpdaterStream = value
        End Set
    End Property

    ''' <summary>
    ''' Kept as text and parsed only when the elapsed time is requested.
    ''' </summary>
    Private _TaskStartTime As String
    Public Property TaskStartTime() As String
        Get
            Return _TaskStartTime
        End Get
        Set(ByVal value As String)
            _TaskStartTime = value
        End Set
    End Property

    Private _TaskEndTime As String
    Public Property TaskEndTime() As String
        Get
            Return _TaskEndTime
        End Get
        Set(ByVal value As String)
            _TaskEndTime = value
        End Set
    End Property
    ''' <summary>
    ''' Returns an empty string unless both times are set and parse; parsing uses the current
    ''' culture, so both strings must follow that culture's date format.
    ''' </summary>
    Public Function GetTotalTimeElapsed() As String
        Dim returnValue As String = String.Empty
        Try

            If Not String.IsNullOrEmpty(TaskStartTime) Then
                If Not String.IsNullOrEmpty(TaskEndTime) Then

                    Dim dtfi As CultureInfo = CultureInfo.CurrentCulture

                    Dim diff As TimeSpan = Convert.ToDateTime(TaskEndTime, dtfi).Subtract(Convert.ToDateTime(TaskStartTime, dtfi))
                    ' Gives days.hours:minutes:seconds: a start of 10:00:00 and an end at 12:30:05
                    ' the next day give 01.02:30:05.
                    returnValue = String.Format("{0:00}.{1:00}:{2:00}:{3:00}", diff.Days, diff.Hours, diff.Minutes, diff.Seconds)
                End If
            End If

        Catch ex As Exception
            ' A parse failure is logged here, and the empty string is still returned.
            WriteToLog(Err.Number, Err.Description, "ValidatorStreamInfo", "GetTotalTimeElapsed")
        End Try
        Return returnValue
    End Function
End Class
