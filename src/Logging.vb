Option Explicit On
Imports System.Diagnostics

Public Module Logging

    ''' <summary>
    ''' Writes Entry to LogName under source AppName, creating the source the first time. Any
    ''' failure returns False instead of throwing, including lacking rights to create a source.
    ''' </summary>
    Public Function WriteToEventLog(ByVal Entry As String, Optional ByVal AppName As String = "aoweb", Optional ByVal EventType As _
        EventLogEntryType = EventLogEntryType.Information, Optional ByVal LogName As String = "Application") As Boolean

        'Passing only the entry is legal since the other arguments are Optional.

        Dim objEventLog As New EventLog

        Try
            'Register the App as an Event Source
            If Not EventLog.SourceExists(AppName) Then
                EventLog.CreateEventSource(AppName, LogName)
            End If

            objEventLog.Source = AppName

            objEventLog.WriteEntry(Entry, EventType)
            Return True
        Catch Ex As Exception
            Return False
        Finally
            objEventLog.Dispose()
        End Try
    End Function

End Module
