Imports System.ComponentModel
Imports System.ServiceModel
Imports System.ServiceProcess
Imports NorthernApex
Imports NorthernApex.GalaxyTrack
Imports NorthernApex.GalaxyTrack.TagStructure
Imports NorthernApex.Logger

<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Public Class SvcMain
    Inherits ServiceBase

    Public Const EVENTLOGGER_SOURCE As String = "GalaxyTrack.MelvirixMustering"
    Public Const EVENTLOGGER_LOGNAME As String = "GalaxyTrack"

    Protected mSysMgr As SystemManager
    Protected mCoreHost As ServiceHost

    Public Sub New()
        Try
            ' This call is required by the designer.
            InitializeComponent()

            ' Add any initialization after the _InitializeComponent() call.
            EventLog.Log = EVENTLOGGER_LOGNAME
            EventLog.Source = EVENTLOGGER_SOURCE

            ' Gives the constructor a Debug-level log before the event source is known to exist.
            AppLogger.Add(New FileLogger(LogLevel.Debug))
            AppLogger.LogMsgUncond(LogLevel.Debug, "GalaxyTrack.svcMain.New")

            ' If Source does not exists in the Application Event Log, create it
            If Not EventLog.SourceExists(EVENTLOGGER_SOURCE) Then
                AppLogger.LogMsgUncond(LogLevel.Debug, "GalaxyTrack.svcMain.New- EventLog Don't exist - Ready to create")
                EventLog.CreateEventSource(EVENTLOGGER_SOURCE, EVENTLOGGER_LOGNAME)
            End If

            ' increase the maximum file size to 10 MB 
            If EventLog.MaximumKilobytes < 10240 Then
                AppLogger.LogMsgUncond(LogLevel.Debug, "GalaxyTrack.svcMain.New- Not EventLog.MaximumKilobytes >= 10240- Ready to change")
                ' This only raises the limit to 10240 KB (10 MB) and never lowers a larger one.
                EventLog.MaximumKilobytes = 10240
            End If

        Catch ex As Exception
            ' Constructor errors are only recorded here, so construction still completes.
            EventLog.WriteEntry("Error Integer SvcMain.New: " & ex.Message)
        End Try
    End Sub ' New

    Protected Overrides Sub OnStart(ByVal args As String())
        Try
            ' Removes the FileLogger added in New, so from here on messages go only to the event
            ' logger that SetLogger adds.
            AppLogger.Clear()
            SetLogger()	'' Centralized Logger Configuration

            '--------------------------------------------------------------------------------------------------------
            '-- NOTE: HERE
            '-- Register classes prior to creating SystemHosts here
            '--------------------------------------------------------------------------------------------------------
            Tag96Factory.Register()

            Dim v = My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor.ToString() & "." & My.Application.Info.Version.Build.ToString & "." & My.Application.Info.Version.Revision.ToString
            AppLogger.LogMsgUncond(LogLevel.Debug, "GalaxyTrack Melvirix Mustering: SvcMain: OnStart (Beginning) VER:  {0}", v)

            '-------------------------------------------------------------------------------------------------------------------------------
            ' NOTE: HERE
            ' Creates and starts the system manager.
            '-------------------------------------------------------------------------------------------------------------------------------

            mSysMgr = New SystemManager()
            mSysMgr.Start()

        Catch ex As Exception
            ' The exception is logged and rethrown, so the service reports a failed start.
            AppLogger.LogMsgUncond(LogLevel.Error, "GalaxyTrack Customer Core: SvcMain: OnStart Error: {0}", ex.Message)
            Throw
        End Try
    End Sub ' OnStart

    Protected Overrides Sub OnStop()
        ' mSysMgr stays Nothing if OnStart failed before creating it.
        If mSysMgr IsNot Nothing Then
            mSysMgr.ShutdownWithWait(System.Threading.Timeout.Infinite)
        End If
    End Sub

    ''' <summary>
    ''' Replaces every registered logger and always returns True.
    ''' </summary>
    Friend Shared Function SetLogger()
        Dim level = LogLevel.Error
        ' Without verbose logging, only Error-level messages reach the event log.
        If App.Configuration.VerboseLoggingEnabled Then level = LogLevel.Debug

        AppLogger.Clear()
        AppLogger.Add(New WindowsEventLogLogger(level, EVENTLOGGER_SOURCE, EVENTLOGGER_LOGNAME))
        Return True
    End Function 'SetLogger 

    <DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If (disposing AndAlso Not (components Is Nothing)) Then components.Dispose()
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' The main entry point for the process
    <MTAThread()>
    <DebuggerNonUserCode()>
    Shared Sub Main()

        Dim ServicesToRun() As ServiceBase

        '' More than one NT Service may run within the same process. To add
        '' another service to this process, add a second service object
        '' to the following array.
        ServicesToRun = New ServiceBase() {New SvcMain}
        ' Blocks until every service in the array has stopped.
        ServiceBase.Run(ServicesToRun)

    End Sub

    ' Required by the Component Designer
    Private components As IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.  Do not modify it
    ' using the code editor.
    <DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New Container()
        Me.ServiceName = "Service1"
    End Sub

End Class
