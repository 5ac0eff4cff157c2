' Stand-in for the maker's NorthernApex.Logger library, which cannot be had.
Imports System.IO

Namespace Logger

    ''' <summary>
    ''' A logger passes a message whose level is at or below its own: Error passes only errors,
    ''' Debug1 and Debug2 add their own trace, and Debug passes every level.
    ''' </summary>
    Public Enum LogLevel
        [Error] = 0
        Warning = 1
        Debug1 = 2
        Debug2 = 3
        Debug = 4
    End Enum

    Public MustInherit Class LoggerBase
        Public ReadOnly Level As LogLevel

        Protected Sub New(Level As LogLevel)
            Me.Level = Level
        End Sub

        Public MustOverride Sub Write(Level As LogLevel, Msg As String)
    End Class

    ''' <summary>
    ''' The process's loggers. Logging never throws.
    ''' </summary>
    Public Class AppLogger
        Private Shared ReadOnly mLoggers As New List(Of LoggerBase)

        Public Shared Sub Add(Logger As LoggerBase)
            SyncLock mLoggers
                mLoggers.Add(Logger)
            End SyncLock
        End Sub

        Public Shared Sub Clear()
            SyncLock mLoggers
                mLoggers.Clear()
            End SyncLock
        End Sub

        Public Shared Sub LogMsg(Level As LogLevel, Format As String, ParamArray Args() As Object)
            Write(Level, False, Format, Args)
        End Sub

        ''' <summary>
        ''' Written by every logger, whatever its level.
        ''' </summary>
        Public Shared Sub LogMsgUncond(Level As LogLevel, Format As String, ParamArray Args() As Object)
            Write(Level, True, Format, Args)
        End Sub

        Private Shared Sub Write(Level As LogLevel, Uncond As Boolean, Format As String, Args() As Object)
            Dim Msg As String = Format
            Try
                If Args IsNot Nothing AndAlso Args.Length > 0 Then Msg = String.Format(Format, Args)
            Catch ex As FormatException
            End Try
            SyncLock mLoggers
                For Each Sink In mLoggers
                    If Uncond OrElse Level <= Sink.Level Then
                        Try
                            Sink.Write(Level, Msg)
                        Catch ex As Exception
                        End Try
                    End If
                Next
            End SyncLock
        End Sub
    End Class

    ''' <summary>
    ''' Appends to NorthernApex.log in the program's folder.
    ''' </summary>
    Public Class FileLogger
        Inherits LoggerBase

        Public Sub New(Level As LogLevel)
            MyBase.New(Level)
        End Sub

        Public Overrides Sub Write(Level As LogLevel, Msg As String)
            File.AppendAllText(Path.ChangeExtension(GetType(FileLogger).Assembly.Location, ".log"),
                               String.Format("{0:yyyy-MM-dd HH:mm:ss.fff} {1}: {2}{3}", Now, Level, Msg, Environment.NewLine))
        End Sub
    End Class

    Public Class WindowsEventLogLogger
        Inherits LoggerBase
        Private ReadOnly mSource As String

        Public Sub New(Level As LogLevel, Source As String, LogName As String)
            MyBase.New(Level)
            mSource = Source
            Try
                If Not EventLog.SourceExists(Source) Then EventLog.CreateEventSource(Source, LogName)
            Catch ex As Exception
            End Try
        End Sub

        Public Overrides Sub Write(Level As LogLevel, Msg As String)
            Dim EntryType = EventLogEntryType.Information
            If Level = LogLevel.Error Then EntryType = EventLogEntryType.Error
            If Level = LogLevel.Warning Then EntryType = EventLogEntryType.Warning
            EventLog.WriteEntry(mSource, Msg, EntryType)
        End Sub
    End Class

End Namespace
