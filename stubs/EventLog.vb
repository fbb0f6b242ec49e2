' Stand-in for the Windows Event Log, which machines other than Windows lack; the .vbproj builds
' it off Windows only, and on Windows the real event log is used. Program.CreateHostBuilder's
' lb.AddEventLog() binds here: each entry is appended as text to eventlog.txt in the working
' directory.
Public Module EventLogStandIn
    <System.Runtime.CompilerServices.Extension>
    Public Function AddEventLog(builder As ILoggingBuilder) As ILoggingBuilder
        Return builder.AddProvider(New EventLogFileProvider())
    End Function
End Module

Friend Class EventLogFileProvider
    Implements ILoggerProvider

    Public Function CreateLogger(categoryName As String) As ILogger Implements ILoggerProvider.CreateLogger
        Return New EventLogFileLogger(categoryName)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class

Friend Class EventLogFileLogger
    Implements ILogger

    Private Shared ReadOnly FileLock As New Object()
    Private ReadOnly _category As String

    Public Sub New(category As String)
        _category = category
    End Sub

    Public Function BeginScope(Of TState)(state As TState) As IDisposable Implements ILogger.BeginScope
        Return Nothing
    End Function

    Public Function IsEnabled(logLevel As LogLevel) As Boolean Implements ILogger.IsEnabled
        Return logLevel <> LogLevel.None
    End Function

    Public Sub Log(Of TState)(logLevel As LogLevel, eventId As EventId, state As TState, exception As Exception, formatter As Func(Of TState, Exception, String)) Implements ILogger.Log
        If Not IsEnabled(logLevel) Then Return
        Dim entry = $"{DateTime.Now:yyyy-MM-dd HH:mm:ss} {logLevel} {_category}: {formatter(state, exception)}"
        If exception IsNot Nothing Then entry &= $" {exception}"
        SyncLock FileLock
            System.IO.File.AppendAllText("eventlog.txt", entry & Environment.NewLine)
        End SyncLock
    End Sub
End Class
