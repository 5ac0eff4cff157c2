' Runs the control loop for an RFID portal station. Reader, core-client and timer callbacks post
' SysEvent items to a shared queue, and one manager thread runs ProcessEvent on each item
' according to the current RunState. The handlers record connection, control and authentication
' flags. HandleStackLight turns those flags into the next RunState, and entering that state sets
' the lights and starts reads. Startup runs in a fixed order: the reader first, then the core
' client once the reader is Idle, then per-portal TagManagers once the core connects after
' authenticating. Tag reads are filtered through those TagManagers and logged to the core as
' observations.
Imports System.Threading
Imports Westwind.Utilities.Data
Imports NorthernApex.GalaxyTrack.Customer.Core
Imports NorthernApex.Logger
Imports NorthernApex.Utility

Public Class SystemManager
    Inherits NorthernApex.Threading.ThreadManager
    ''' <summary>
    ''' The seconds-to-milliseconds factor for intervals from the server.
    ''' </summary>
    Protected Const MS_PER_SECOND As Integer = 1000
    Protected Const ConfigFileName As String = "MelvirixMusteringService.xml"
    ''' <summary>
    ''' Used as the WaitAny timeout in ThreadMain. With no events arriving, HandleStackLight
    ''' therefore runs again about every 500 ms. The same value is passed to the queue constructor
    ''' and used as the on and off times of the audible blink.
    ''' </summary>
    Protected Const WakeUpInterval_ms As Integer = 500
    Protected Const MaxMsgHistoryCount As Integer = 100

#Region "Public Class Members"
    ''' <summary>
    ''' Kinds of work posted to the manager thread. ProcessEvent handles a code only in the
    ''' RunStates that list it, and drops it otherwise. For example, TagRead is dropped in Startup
    ''' and Idle, and BlinkWalkThru is handled only in Running.
    ''' </summary>
    Public Enum SysEventCode
        Initialize
        ReInitialize
        ReaderStartupTimerExpired
        AuthenticationChanged
        TagRead
        StopSystem
        RFIDConnectionStatusChanged
        RFIDStatusChanged
        CoreStatusChanged
        CoreIPAddressChanged
        InactivitySettingsChanged
        ReaderSettingsChanged
        NewFirmwareAvailable
        ResetFault
        BlinkWalkThru
        StackLightON_OFF
    End Enum
    'Digital Inputs
    Public Enum INPUTS
        INPUT0 = 0
        INPUT1 = 1
        INPUT2 = 2
        INPUT3 = 3
        INPUT4 = 4
        INPUT5 = 5
        INPUT6 = 6
        INPUT7 = 7
        INPUT8 = 8
        INPUT9 = 9
    End Enum
    'LEDs
    Public Enum LED
        SL_GREEN = 0
        SL_AMBER = 1
        SL_RED = 2
        SL_AUDIBLE = 3
        BOARD_1 = 10
        BOARD_2 = 11
    End Enum
    'Digital Outputs
    Public Enum OUTPUTS
        OUTPUT0 = 0
        OUTPUT1 = 1
        OUTPUT2 = 2
        OUTPUT3 = 3
        OUTPUT4 = 4
        OUTPUT5 = 5
        OUTPUT6 = 6
        OUTPUT7 = 7
        OUTPUT8 = 8
        OUTPUT9 = 9
    End Enum
#End Region

#Region "Public Class Data definitions"
    ''' <summary>
    ''' Immutable pair of an event code and an optional payload. The payload type depends on the
    ''' code: Boolean for connection changes, a reader CtrlState for RFIDStatusChanged, a tag
    ''' ArrayList for TagRead, and the output number 0 or 3 for the blink events.
    ''' </summary>
    Public Class SysEvent
        Private mEventCode As SysEventCode
        Private mData As Object
        Public ReadOnly Property EventCode As SysEventCode
            Get
                Return mEventCode
            End Get
        End Property
        Public ReadOnly Property Data As Object
            Get
                Return mData
            End Get
        End Property
        Public Sub New(EventCode As SysEventCode, Data As Object)
            mEventCode = EventCode
            mData = Data
        End Sub
        ''' <summary>
        ''' A payload of Nothing gives just the code name. For example, StackLightON_OFF with
        ''' payload 3 gives StackLightON_OFF, "3".
        ''' </summary>
        Public Overrides Function ToString() As String
            If Me.mData Is Nothing Then
                Return Me.mEventCode.ToString
            Else
                Return Me.mEventCode.ToString & ", """ & Me.mData.ToString & """"
            End If
        End Function
    End Class

    Public Class NetworkInfo
        Public Sub New(IPAdrs As String, CIDR As Byte)
            Me.IPAdrs = IPAdrs
            Me.CIDR = CIDR
        End Sub
        Public IPAdrs As String
        Public CIDR As Byte
    End Class

    ''' <summary>
    ''' While mStateChangeReq holds one of these, ProcessEvent dequeues events and discards them
    ''' without handling them.
    ''' </summary>
    Public Class StateChangeRequest
        Private mNewState As RunState
        Public Sub New(NewState As RunState)
            mNewState = NewState
        End Sub
        Public ReadOnly Property NewState As RunState
            Get
                Return mNewState
            End Get
        End Property
        Public Overrides Function ToString() As String
            Return mNewState.ToString
        End Function
    End Class

    Public Class EventError
        Private mMsg As String
        ''' <summary>
        ''' The message is formatted once, here. A format whose placeholders do not match Params
        ''' throws a FormatException from String.Format at construction.
        ''' </summary>
        Public Sub New(Format As String, ParamArray Params() As Object)
            mMsg = String.Format(Format, Params)
        End Sub

        Public ReadOnly Property Msg As String
            Get
                Return mMsg
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return mMsg
        End Function
    End Class

#End Region

#Region "Protected Class members and definitions"

    ''' <summary>
    ''' Manager states. HandleStackLight chooses among Startup, Idle, Running and Fault, and
    ''' ShutdownManager sets None. OnStateEntry maps each state to a light pattern.
    ''' </summary>
    Public Enum RunState
        None
        Startup
        Idle
        Running
        ReaderFault
        Fault
    End Enum

    ''' <summary>
    ''' Shared across every SystemManager instance, as are the other Shared fields here. It is
    ''' changed only through ChangeState, which records the old value in mPrevState.
    ''' </summary>
    Protected Shared mCurState As RunState = RunState.None

    Protected Shared mPrevState As RunState = RunState.None

    ''' <summary>
    ''' Any value other than Nothing makes ProcessEvent ignore every event.
    ''' </summary>
    Protected Shared mStateChangeReq As StateChangeRequest = Nothing
    Protected Shared mEventError As EventError = Nothing
    Protected Shared mReaderCanError As Boolean = False

    ''' <summary>
    ''' Created once in InitManager and never replaced. SendEvent calls made before it exists throw
    ''' a NullReferenceException.
    ''' </summary>
    Protected Shared mSysEventQueue As NorthernApex.Utility.BlockingQueue(Of SysEvent)
    ''' <summary>
    ''' One-shot 45 s reader-startup watchdog. It is recreated on each StartupRFIDReader and stopped
    ''' in HandleReaderConnectionStatusChanged once the reader connects.
    ''' </summary>
    Protected Shared mReaderStartupTimer As System.Threading.Timer

    Protected ReaderIsConnected As Boolean = False
    ''' <summary>
    ''' Last reader control state reported through RFIDStatusChanged. HandleStackLight reads it to
    ''' decide whether the reader side is Starting, OK or Fault.
    ''' </summary>
    Protected ReaderCtrlState As LLRPControl_New.CtrlState = LLRPControl_New.CtrlState.Initializing

    Protected CoreIsConnected As Boolean = False
    Protected CoreIsAuthenticated As Boolean = False
    ''' <summary>
    ''' Maps a portal index to its portal name. It is rebuilt in HandleCoreStatusChange, and
    ''' HandleTagRead uses it to label observations.
    ''' </summary>
    Protected StnPortals As Hashtable
    ''' <summary>
    ''' Highest portal index, counted from 0. mTagMgrs is sized with it as the upper bound, so it
    ''' holds PortalCount + 1 managers.
    ''' </summary>
    Protected PortalCount As Integer = 0
    ''' <summary>
    ''' Maps an antenna number to its portal index, which is also the index into mTagMgrs. It is
    ''' filled in HandleCoreStatusChange.
    ''' </summary>
    Protected TagMgrID_ByAntenna As Hashtable
    ''' <summary>
    ''' Comma-separated antenna ids copied from a successful auth reply. For example, "1,2,3" is
    ''' split and looked up in HandleCoreStatusChange.
    ''' </summary>
    Protected Stn_Ants As String = Nothing
    Protected AuthReply_Token As String = Nothing
    Protected StationName As String = String.Empty  'CoreClient Set Station Name 
    Protected PortalName As String = String.Empty
    ''' <summary>
    ''' AntennaMaster records fetched from the core for this station. Both antenna configuration
    ''' paths read them.
    ''' </summary>
    Protected StnAntennas As ArrayList
    ''' <summary>
    ''' Defaults in milliseconds, such as 4000 = 4 s. A successful auth reply replaces them, and
    ''' HandleCoreStatusChange pushes the three scan and idle values to the reader.
    ''' </summary>
    Protected mQuickScanInterval As Integer = 4000
    Protected mMusterScanInterval As Integer = 60000
    Protected mIdleInterval As Integer = 7000
    ''' <summary>
    ''' The duplicate-read and left-station times given to each new TagManager. Their defaults are
    ''' 300000 ms (5 min) and 1800000 ms (30 min).
    ''' </summary>
    Protected mDuplicateReadTime As Integer = 300000
    Protected mRemoveFromList As Integer = 1800000
    Protected AntennasByPortal As ArrayList
    ''' <summary>
    ''' VB declares the upper bound, so this array has 11 slots, indexed 0 to 10.
    ''' </summary>
    Protected Shared mAntConfigs(10) As AntennaConfig    'Current Antenna Configurations
    ''' <summary>
    ''' One TagManager per portal, indexed by the values in TagMgrID_ByAntenna. It is rebuilt on
    ''' each authenticated core connection.
    ''' </summary>
    Protected Shared mTagMgrs() As TagManager    'Tag Manager
    ''' <summary>
    ''' Public and shared so other code can reach the core client. It is created once, after the
    ''' reader first reports Idle, and is set to Nothing only during shutdown.
    ''' </summary>
    Public Shared mCoreCtrl As CoreClientControl
    Protected Shared mReaderCtrl As LLRPControl_New  'Reader Control Object
    Protected mG400_IOCtrl As G400_IO
    ''' <summary>
    ''' Delegate the watchdog timer calls on a thread-pool thread when the 45 s expire.
    ''' </summary>
    Protected cb_ReaderStartupExpire As New System.Threading.TimerCallback(AddressOf ReaderStartupExpire)

    ''' <summary>
    ''' Set on the first reader connection and never cleared. A later disconnect uses it only to
    ''' decide whether to log.
    ''' </summary>
    Protected ReaderWasConnected As Boolean
    ''' <summary>
    ''' Created disarmed, with an infinite due time and period. ProcessEvent arms it for 1600 ms
    ''' after each walk-through blink, and the callback disarms it again.
    ''' </summary>
    Protected tmrStackLightOn As New System.Threading.Timer(Sub() tmrStackLightOn_Callback(), Nothing, Timeout.Infinite, Timeout.Infinite)
    ''' <summary>
    ''' One-shot timers that end the green confirmation on each drive-station light. Each timer
    ''' disposes itself when it fires.
    ''' </summary>
    Protected tmrGreenLight1On As System.Threading.Timer
    Protected tmrGreenLight2On As System.Threading.Timer
    ''' <summary>
    ''' Mark which walk-through output, 0 for enter or 3 for exit, tmrStackLightOn_Callback should
    ''' switch back on once the blink ends.
    ''' </summary>
    Protected StackLight_EnterIsOff As Boolean = False
    Protected StackLight_ExitIsOff As Boolean = False
    ''' <summary>
    ''' While true, HandleTagRead skips reads from antennas 1 and 2 (light 1) or 3 and 4 (light 2).
    ''' This suppresses repeat logging while the green confirmation is showing.
    ''' </summary>
    Protected StackLight1IsGreen As Boolean = False
    Protected StackLight2IsGreen As Boolean = False
    Private Shared Path As String = Nothing
    Private Shared GreenLightTimer As System.Timers.Timer
#End Region

    ''' <summary>
    ''' Runs once before the first use of the class. It registers the Tag96 factory before any tag
    ''' conversion in HandleTagRead.
    ''' </summary>
    Shared Sub New()
        NorthernApex.GalaxyTrack.TagStructure.Tag96Factory.Register()
    End Sub

    Public Overrides ReadOnly Property Name As String
        Get
            Return "SystemManager"
        End Get
    End Property

    ''' <summary>
    ''' Setting this property writes the configuration file immediately, so the new host address
    ''' survives a restart.
    ''' </summary>
    Public Property HostServerIPAdrs As String
        Get
            Return App.Configuration.HostServerIPAdrs
        End Get
        Set(Value As String)
            App.Configuration.HostServerIPAdrs = Value : App.Configuration.Write()
        End Set
    End Property

    Public Property HostServerPort As Integer
        Get
            Return App.Configuration.HostServerPort
        End Get
        Set(Value As Integer)
            App.Configuration.HostServerPort = Value : App.Configuration.Write()
        End Set
    End Property

    ''' <summary>
    ''' Unlike the host address and port, these setters change only the in-memory configuration.
    ''' They persist only when some later call writes the configuration.
    ''' </summary>
    Public Property TransferScanTimeOut_Sec As Integer
        Get
            Return App.Configuration.TransferScanTimeout_sec
        End Get
        Set(value As Integer)
            App.Configuration.TransferScanTimeout_sec = value
        End Set
    End Property
    ''' <summary>
    ''' StartupRFIDReader reads the mode strings only when it builds the reader. A change takes
    ''' effect on the next InitManager, and unrecognised strings fall back to defaults there.
    ''' </summary>
    Public Property RFID_ReaderMode As String
        Get
            Return App.Configuration.RFID_ReaderMode
        End Get
        Set(ByVal value As String)
            App.Configuration.RFID_ReaderMode = value
        End Set

    End Property

    Public Property RFID_SearchMode As String
        Get
            Return App.Configuration.RFID_SearchMode
        End Get
        Set(value As String)
            App.Configuration.RFID_SearchMode = value
        End Set
    End Property
    ''' <summary>
    ''' Values of any type are stored as strings through CStr. They must match "Session0" to
    ''' "Session3" to select a session in StartupRFIDReader.
    ''' </summary>
    Public Property RFID_Session As Object
        Get
            Return App.Configuration.RFID_Session
        End Get
        Set(value As Object)
            App.Configuration.RFID_Session = CStr(value)
        End Set
    End Property

    ''' <summary>
    ''' Folds the reader and core flags into a RunState and applies it through ChangeState.
    ''' ThreadMain calls it on every idle wake-up, and the connection and status handlers call it
    ''' after each change. A drive station also gets its two stack lights set to red or amber here.
    ''' </summary>
    Private Sub HandleStackLight()
        Try
            ' Starts from the current state, so a flag combination that matches no branch below
            ' leaves the state unchanged.
            Dim NextRunState As RunState = mCurState
            Dim RdrStackLightState As String = "Starting"
            Dim CoreStackLightState As String = "Starting"
            ' Initializing keeps the reader at "Starting", any idle or running state counts as
            ' "OK", and Faulted or Stopped counts as "Fault".
            If Me.ReaderIsConnected Then
                Select Case Me.ReaderCtrlState
                    Case LLRPControl_New.CtrlState.Initializing
                        RdrStackLightState = "Starting"
                    Case LLRPControl_New.CtrlState.Idle, LLRPControl_New.CtrlState.Running, LLRPControl_New.CtrlState.RunningMusterScan, LLRPControl_New.CtrlState.RunningQuickScan
                        RdrStackLightState = "OK"
                    Case LLRPControl_New.CtrlState.Faulted, LLRPControl_New.CtrlState.Stopped
                        RdrStackLightState = "Fault"
                End Select
            Else
                ' A disconnected reader counts as "Fault" outside Startup. During Startup it stays
                ' "Starting", so the 45 s watchdog, not this method, decides when startup has
                ' failed.
                If mCurState <> RunState.Startup Then RdrStackLightState = "Fault"
            End If
            'Handle Core StackLight
            If RdrStackLightState = "OK" Then
                ' The core side is judged only when the reader is OK. Authenticated and connected
                ' gives "OK", and authenticated but disconnected gives "Fault". Not yet
                ' authenticated gives "Idle", which matches none of the branches below, so the
                ' state is kept.
                If CoreStackLightState = "Starting" Then
                    If Me.CoreIsAuthenticated And Me.CoreIsConnected Then
                        CoreStackLightState = "OK"
                    ElseIf Me.CoreIsAuthenticated And Me.CoreIsConnected = False Then
                        CoreStackLightState = "Fault"
                    ElseIf Me.CoreIsAuthenticated = False Then
                        CoreStackLightState = "Idle"
                    End If
                Else
                    If Me.CoreIsAuthenticated And Me.CoreIsConnected Then
                        CoreStackLightState = "OK"
                    Else
                        CoreStackLightState = "Fault"
                    End If
                End If
            End If
            ' Reader "Starting" with core "Starting" maps to Startup. A disconnected reader
            ' stays "Starting" above only during Startup; a reader lost later shows Fault.
            If RdrStackLightState = "Starting" And CoreStackLightState = "Starting" Then
                NextRunState = RunState.Startup
            ElseIf RdrStackLightState = "OK" And CoreStackLightState = "Starting" Then
                NextRunState = RunState.Idle
            ElseIf RdrStackLightState = "Fault" Then
                ' Drive stations, matched on the name in any case, show solid red on both lights
                ' and clear green and amber. Other stations get their fault pattern from
                ' OnStateEntry.
                If StationName.ToLower.Contains("drive") And mG400_IOCtrl IsNot Nothing Then
                    'Set Red
                    mG400_IOCtrl.SetSL1Red(True)
                    mG400_IOCtrl.SetSL1Green(False)
                    mG400_IOCtrl.SetSL1Amber(False)
                    'Set Red
                    mG400_IOCtrl.SetSL2Red(True)
                    mG400_IOCtrl.SetSL2Green(False)
                    mG400_IOCtrl.SetSL2Amber(False)
                End If
                NextRunState = RunState.Fault
            ElseIf CoreStackLightState = "Fault" Then
                If StationName.ToLower.Contains("drive") And mG400_IOCtrl IsNot Nothing Then
                    'Set Red
                    mG400_IOCtrl.SetSL1Red(True)
                    mG400_IOCtrl.SetSL1Green(False)
                    mG400_IOCtrl.SetSL1Amber(False)
                    'Set Red
                    mG400_IOCtrl.SetSL2Red(True)
                    mG400_IOCtrl.SetSL2Green(False)
                    mG400_IOCtrl.SetSL2Amber(False)
                End If
                NextRunState = RunState.Fault
            ElseIf CoreStackLightState = "OK" And RdrStackLightState = "OK" Then
                ' Green is left untouched here because LogObservation and the green timers own it.
                ' Amber therefore comes on beside any green confirmation already showing.
                If StationName.ToLower.Contains("drive") And mG400_IOCtrl IsNot Nothing Then
                    'Set Amber
                    mG400_IOCtrl.SetSL1Red(False)
                    mG400_IOCtrl.SetSL1Amber(True)
                    'Set Amber
                    mG400_IOCtrl.SetSL2Red(False)
                    mG400_IOCtrl.SetSL2Amber(True)
                End If
                NextRunState = RunState.Running
            End If
            ' ChangeState does nothing when the state is unchanged, so the 500 ms polling does not
            ' repeat the light patterns.
            ChangeState(NextRunState)
        Catch e As Exception
            AppLogger.LogMsg(Logger.LogLevel.Warning, "Exception in SystemManager.HandleStackLight: {0}", e)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on a timer thread 1600 ms after a walk-through blink event. It switches outputs 0 and 3
    ''' back on as their flags request, restoring the Running pattern after the blink.
    ''' </summary>
    Protected Sub tmrStackLightOn_Callback()
        AppLogger.LogMsg(Logger.LogLevel.Debug2, "SystemManager.tmrStackLightOn_Callback:  StackLight_EnterIsOff:  {0}", Me.StackLight_EnterIsOff.ToString())
        AppLogger.LogMsg(Logger.LogLevel.Debug2, "SystemManager.tmrStackLightOn_Callback:  StackLight_ExitIsOff:  {0}", Me.StackLight_ExitIsOff.ToString())
        ' Disarming the timer first makes the callback one-shot, even though ProcessEvent arms it
        ' with a 1600 ms period.
        tmrStackLightOn.Change(Timeout.Infinite, Timeout.Infinite)
        If Me.StackLight_EnterIsOff = True Then
            HandleStackLight_WalkThru(SysEventCode.StackLightON_OFF, 0)
        End If
        If Me.StackLight_ExitIsOff = True Then
            HandleStackLight_WalkThru(SysEventCode.StackLightON_OFF, 3)
        End If
    End Sub

    ''' <summary>
    ''' Ends the green confirmation on light 1. Clearing StackLight1IsGreen lets HandleTagRead
    ''' accept antennas 1 and 2 again, and the timer disposes itself because LogObservation creates
    ''' a new one for each confirmation.
    ''' </summary>
    Protected Sub tmrGreenLight1On_Callback()
        'end green on light
        If Me.mG400_IOCtrl IsNot Nothing Then
            Me.mG400_IOCtrl.SetSL1Green(False)
        End If
        Me.StackLight1IsGreen = False
        Me.tmrGreenLight1On.Dispose()
    End Sub

    Protected Sub tmrGreenLight2On_Callback()
        'end green on light
        If Me.mG400_IOCtrl IsNot Nothing Then
            Me.mG400_IOCtrl.SetSL2Green(False)
        End If
        Me.StackLight2IsGreen = False
        Me.tmrGreenLight2On.Dispose()
    End Sub

    ''' <summary>
    ''' BlinkWalkThru blinks the given output, with the audible output after it when configured. Any
    ''' other code turns the output on solid. The board is not null-checked here, so with no board
    ''' configured the call throws and the catch logs a warning.
    ''' </summary>
    Protected Sub HandleStackLight_WalkThru(Evnt As SysEventCode, OutPut As Integer)
        Try
            AppLogger.LogMsg(Logger.LogLevel.Debug2, "SystemManager.HandleStackLight_WalkThru:  Evnt:  {0}", Evnt.ToString)

            If Evnt = SysEventCode.BlinkWalkThru Then
                AppLogger.LogMsg(Logger.LogLevel.Debug2, "SystemManager.HandleStackLight_WalkThru BlinkWalkThru Output: {0}", OutPut.ToString)
                mG400_IOCtrl.Blink(OutPut, 250, 250, 3)
                If App.Configuration.UseAudio Then
                    ' The audible signal sits on the output after the light, so output 0 uses 1
                    ' and output 3 uses 4.
                    Dim AudibleOutPut As Integer = OutPut + 1
                    mG400_IOCtrl.Blink(AudibleOutPut, WakeUpInterval_ms, WakeUpInterval_ms, 1)
                End If
            Else
                AppLogger.LogMsg(Logger.LogLevel.Debug2, "SystemManager.HandleStackLight_WalkThru LED_OnOff Output: {0}", OutPut.ToString)
                mG400_IOCtrl.LED_OnOff(OutPut, "ON")
            End If

        Catch ex As Exception
            AppLogger.LogMsg(Logger.LogLevel.Warning, "Exception in SystemManager.HandleStackLight_WalkThru: {0}", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Does nothing if the state is unchanged. If OnStateExit throws, the state stays as it was.
    ''' Once the state is set, OnStateEntry catches its own failures.
    ''' </summary>
    Protected Sub ChangeState(NewState As RunState)
        If mCurState <> NewState Then
            Try
                OnStateExit(mCurState)
                mPrevState = mCurState
                mCurState = NewState
                OnStateEntry(mCurState)
            Catch ex As Exception
                AppLogger.LogMsg(Logger.LogLevel.Warning, "Exception in SystemManager.ChangeState: {0}", ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Applies the light pattern for the new state. Walk stations drive only outputs 0 (enter) and
    ''' 3 (exit), and other stations use the board's preset LED_* patterns. Entering Running also
    ''' restarts reading.
    ''' </summary>
    Protected Sub OnStateEntry(EnteringState As RunState)
        Try
            Select Case EnteringState
                Case RunState.Startup
                    If Me.mG400_IOCtrl IsNot Nothing Then
                        ' This "Walk" match, like "Drive" below, is case-sensitive, unlike the
                        ' lowercase "drive" checks that HandleStackLight and LogObservation use
                        ' for the stack lights.
                        If Me.StationName.Contains("Walk") Then
                            Me.mG400_IOCtrl.LED_OnOff(0, "OFF") 'Enter
                            Me.mG400_IOCtrl.LED_OnOff(3, "OFF") 'Exit step.  
                        Else
                            Me.mG400_IOCtrl.LED_Startup()
                        End If
                    End If
                Case RunState.None
                    If Me.mG400_IOCtrl IsNot Nothing Then
                        If Me.StationName.Contains("Walk") Then
                            Me.mG400_IOCtrl.LED_OnOff(0, "OFF")
                            Me.mG400_IOCtrl.LED_OnOff(3, "OFF")
                        Else
                            Me.mG400_IOCtrl.LED_Off()
                        End If
                        ' LED_Off runs for every station type on None, after the walk outputs are
                        ' switched off.
                        Me.mG400_IOCtrl.LED_Off()
                    End If

                Case RunState.Idle
                    If Me.mG400_IOCtrl IsNot Nothing Then
                        If Me.StationName.Contains("Walk") Then
                            Me.mG400_IOCtrl.LED_OnOff(0, "OFF")
                            Me.mG400_IOCtrl.LED_OnOff(3, "OFF")
                        Else
                            Me.mG400_IOCtrl.LED_Idle()
                        End If
                    End If
                Case RunState.Running
                    If Me.mG400_IOCtrl IsNot Nothing Then
                        If Me.StationName.Contains("Walk") Then
                            AppLogger.LogMsg(Logger.LogLevel.Debug2, "SystemManager.OnStateEntry: StationName=Walk Turn on LED 0 & 3")
                            Me.mG400_IOCtrl.LED_OnOff(0, "ON")
                            Me.mG400_IOCtrl.LED_OnOff(3, "ON")
                        Else
                            Me.mG400_IOCtrl.LED_Running()
                        End If

                    End If
                    ' ChangeState sets mCurState before calling here, so this holds on a real
                    ' entry. HandleReaderSettingsChanged calls here only while the state is
                    ' Running.
                    If mCurState = RunState.Running Then
                        AppLogger.LogMsg(Logger.LogLevel.Debug2, "SystemManager.OnStateEntry: StationName:{0}  ", Me.StationName)
                        ' Walk and Drive stations use EnableRead, and every other station uses
                        ' QuickRead, matching the choice in HandleCoreStatusChange.
                        If Me.StationName.Contains("Walk") Or Me.StationName.Contains("Drive") Then
                            mReaderCtrl.EnableRead(LLRPControl_New.CtrlEventId.EnableRead)
                        Else
                            mReaderCtrl.EnableRead(LLRPControl_New.CtrlEventId.QuickRead)
                        End If
                    End If

                Case RunState.ReaderFault
                    If Me.mG400_IOCtrl IsNot Nothing Then
                        If Me.StationName.Contains("Walk") Then
                            Me.mG400_IOCtrl.LED_OnOff(0, "OFF")
                            Me.mG400_IOCtrl.LED_OnOff(3, "OFF")
                        Else
                            Me.mG400_IOCtrl.LED_Faulted()
                        End If
                    End If
                Case RunState.Fault
                    If Me.mG400_IOCtrl IsNot Nothing Then
                        If Me.StationName.Contains("Walk") Then
                            Me.mG400_IOCtrl.LED_OnOff(0, "OFF")
                            Me.mG400_IOCtrl.LED_OnOff(3, "OFF")
                        Else
                            Me.mG400_IOCtrl.LED_Faulted()
                        End If
                    End If
            End Select
        Catch ex As Exception
            AppLogger.LogMsg(Logger.LogLevel.Warning, "Exception in SystemManager.OnStateEntry: {0}", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Hook that ChangeState calls before it switches state. It currently does nothing.
    ''' </summary>
    Protected Sub OnStateExit(ExitingState As RunState)
    End Sub

    ''' <summary>
    ''' Called from reader, core and timer callback threads. Queuing moves all handling onto the
    ''' manager thread, so handlers run one at a time.
    ''' </summary>
    Protected Sub SendEvent(EventCode As SysEventCode, Data As Object)
        mSysEventQueue.TryEnqueue(New SysEvent(EventCode, Data))
    End Sub

    Protected Sub SendEvent(Ev As SysEvent)
        mSysEventQueue.TryEnqueue(Ev)
    End Sub

    ''' <summary>
    ''' Runs InitManager on this thread, then loops: it drains all queued events, checks for
    ''' shutdown, and otherwise waits up to 500 ms for either a shutdown signal or a new event.
    ''' After the loop exits, ShutdownManager runs on the same thread.
    ''' </summary>
    Protected Overrides Sub ThreadMain()
        InitManager()

        ' Index 0 is the shutdown event and index 1 is the queue's handle, which matches the
        ' WaitAny result cases below.
        Dim WaitEventList() As Threading.WaitHandle = {Me.ShutdownEvent, mSysEventQueue.WaitDequeue}
        Dim Shutdown As Boolean = False
        Dim WaitResult As Integer = -1
        While Not Shutdown
            Try
                'process current events
                While Not mSysEventQueue.IsEmpty
                    ProcessEvent(mSysEventQueue.Dequeue())
                End While
                If Me.ShutdownEvent.WaitOne(0, False) Then
                    Shutdown = True
                Else
                    ' A new event or a shutdown only ends the wait. The next pass of the loop does
                    ' the work.
                    WaitResult = Threading.WaitHandle.WaitAny(WaitEventList, WakeUpInterval_ms, False)
                    Select Case WaitResult
                        Case 0    'Shutdown Event
                        Case 1    'New Logic Event in Queue
                        Case 2
                        Case WaitHandle.WaitTimeout        'wake interval has expired
                            ' Only a quiet 500 ms with no events triggers this polling pass. Busy
                            ' periods rely on the handlers calling HandleStackLight themselves.
                            Me.HandleStackLight()

                    End Select
                End If
            Catch e As Exception
                AppLogger.LogMsg(Logger.LogLevel.Warning, "SystemManager: Exception in ThreadMain: {0}", e)
            End Try
        End While
        ShutdownManager()
    End Sub

    ''' <summary>
    ''' Routes one event by the current RunState, then by its code. Codes not listed for the state
    ''' are dropped. Exceptions are logged at Debug1 with the event code, so one failed event does
    ''' not stop the loop.
    ''' </summary>
    Protected Sub ProcessEvent(ByVal Ev As SysEvent)
        Try
            ' mEventError is cleared before each event is handled. Nothing is done when a state
            ' change request is pending.
            If mStateChangeReq Is Nothing Then
                mEventError = Nothing
                Select Case mCurState
                    Case RunState.Startup
                        Select Case Ev.EventCode
                            Case SysEventCode.ReaderStartupTimerExpired
                                HandleReaderStartupTimeExpired()
                            Case SysEventCode.RFIDConnectionStatusChanged
                                HandleReaderConnectionStatusChanged(Ev.Data)
                            Case SysEventCode.RFIDStatusChanged
                                HandleReaderStatusChange(Ev.Data)
                            Case SysEventCode.CoreStatusChanged
                                HandleCoreStatusChange(Ev.Data)
                            ' In Startup and Idle a settings event passes the same payload to both
                            ' the reader-settings and core-address handlers. In the other states,
                            ' CoreIPAddressChanged is a separate event.
                            Case SysEventCode.ReaderSettingsChanged

                                HandleReaderSettingsChanged(Ev.Data)
                                HandleCoreIPAddressChanged(Ev.Data)

                            Case SysEventCode.AuthenticationChanged
                                HandleCoreAuthChange(Ev.Data)
                        End Select
                    Case RunState.Idle
                        Select Case Ev.EventCode
                            Case SysEventCode.ReInitialize
                            ' These codes are accepted in Idle but do nothing.
                            Case SysEventCode.ReaderStartupTimerExpired
                            Case SysEventCode.RFIDConnectionStatusChanged
                                HandleReaderConnectionStatusChanged(Ev.Data)
                            Case SysEventCode.RFIDStatusChanged
                                HandleReaderStatusChange(Ev.Data)
                            Case SysEventCode.CoreStatusChanged
                                HandleCoreStatusChange(Ev.Data)
                            Case SysEventCode.ReaderSettingsChanged
                                HandleReaderSettingsChanged(Ev.Data) 'Settings from Core may have Core's IP Address
                                HandleCoreIPAddressChanged(Ev.Data)   'Whenever Settings change see if we need to change the IP Address of Core
                            Case SysEventCode.AuthenticationChanged
                                HandleCoreAuthChange(Ev.Data)
                        End Select
                    Case RunState.Running
                        Select Case Ev.EventCode
                            Case SysEventCode.TagRead
                                Dim TimeStr As String = Now.Hour.ToString + ":" + Now.Minute.ToString + ":" + Now.Second.ToString + "." + Now.Millisecond.ToString
                                AppLogger.LogMsg(Logger.LogLevel.Debug2, "{0}: SystemManager.ProcessEvent - Running TagRead", TimeStr)
                                HandleTagRead(Ev.Data)

                            Case SysEventCode.RFIDConnectionStatusChanged
                                HandleReaderConnectionStatusChanged(Ev.Data)
                            Case SysEventCode.RFIDStatusChanged
                                HandleReaderStatusChange(Ev.Data)
                            Case SysEventCode.CoreStatusChanged
                                HandleCoreStatusChange(Ev.Data)
                            Case SysEventCode.ReaderSettingsChanged
                                HandleReaderSettingsChanged(Ev.Data)
                            Case SysEventCode.CoreIPAddressChanged
                                HandleCoreIPAddressChanged(Ev.Data)
                            Case SysEventCode.AuthenticationChanged
                                HandleCoreAuthChange(Ev.Data)
                            Case SysEventCode.BlinkWalkThru, SysEventCode.StackLightON_OFF

                                Try
                                    ' The payload is the output number from LogObservation: 0 for
                                    ' antenna 1 (enter) and 3 for any other antenna (exit).
                                    Dim Output As Integer = CType(Ev.Data, Integer)

                                    AppLogger.LogMsg(Logger.LogLevel.Debug2, "SystemManager.ProcessEvent - Running BlinkWalkThru Next HandleStackLight_WalkThru   Output: {0}", Output.ToString)
                                    HandleStackLight_WalkThru(Ev.EventCode, Output)
                                    ' Rearming the timer for 1600 ms lets the blink finish before
                                    ' tmrStackLightOn_Callback turns the output back on. A second
                                    ' blink within that time pushes the restore back.
                                    tmrStackLightOn.Change(1600, 1600)
                                    ' Output 0 marks the enter side. Any other value marks the
                                    ' exit side.
                                    If Output = 0 Then
                                        StackLight_EnterIsOff = True
                                    Else
                                        StackLight_ExitIsOff = True
                                    End If
                                    AppLogger.LogMsg(Logger.LogLevel.Debug2, "SystemManager.ProcessEvent - Running Back BlinkWalkThru Back From  StackLight_EnterIsOff: {0}", StackLight_EnterIsOff.ToString)
                                    AppLogger.LogMsg(Logger.LogLevel.Debug2, "SystemManager.ProcessEvent - Running Back BlinkWalkThru Back From  StackLight_ExitIsOff: {0}", StackLight_ExitIsOff.ToString)

                                Catch ex As Exception
                                    AppLogger.LogMsg(Logger.LogLevel.Error, "SystemManager.ProcessEvent - Running BlinkWalkThru/StackLightON_OFF   Error: {0}", ex.Message)
                                End Try


                        End Select
                    ' ReaderFault and Fault still process tag reads. In ReaderFault, HandleTagRead
                    ' also refreshes the reader connection flag.
                    Case RunState.ReaderFault
                        Select Case Ev.EventCode
                            Case SysEventCode.TagRead
                                HandleTagRead(Ev.Data)
                            Case SysEventCode.ReaderStartupTimerExpired
                                HandleReaderStartupTimeExpired()
                            Case SysEventCode.RFIDConnectionStatusChanged
                                HandleReaderConnectionStatusChanged(Ev.Data)  'Change from Connected=False to Connected=True
                            Case SysEventCode.RFIDStatusChanged
                                HandleReaderStatusChange(Ev.Data)
                            Case SysEventCode.CoreStatusChanged
                                HandleCoreStatusChange(Ev.Data)
                            Case SysEventCode.ReaderSettingsChanged
                                HandleReaderSettingsChanged(Ev.Data)
                            Case SysEventCode.CoreIPAddressChanged          'Handle Core IP Address Change Event
                                HandleCoreIPAddressChanged(Ev.Data)         'Update Core Config XML if CoreIP Address has changed
                            Case SysEventCode.AuthenticationChanged
                                HandleCoreAuthChange(Ev.Data)
                        End Select
                    Case RunState.Fault
                        Select Case Ev.EventCode
                            Case SysEventCode.TagRead
                                HandleTagRead(Ev.Data)
                            Case SysEventCode.RFIDConnectionStatusChanged
                                HandleReaderConnectionStatusChanged(Ev.Data)
                            Case SysEventCode.RFIDStatusChanged
                                HandleReaderStatusChange(Ev.Data)
                            Case SysEventCode.CoreStatusChanged
                                HandleCoreStatusChange(Ev.Data)
                            Case SysEventCode.ReaderSettingsChanged
                                HandleReaderSettingsChanged(Ev.Data)
                            Case SysEventCode.CoreIPAddressChanged
                                HandleCoreIPAddressChanged(Ev.Data)         'Update Core Config XML if CoreIP Address has changed
                            Case SysEventCode.AuthenticationChanged
                                HandleCoreAuthChange(Ev.Data)
                        End Select
                End Select
            End If

        Catch ex As Exception
            AppLogger.LogMsg(Logger.LogLevel.Debug1, "Exception Caught SystemManager.ProcessEvent: " + Ev.EventCode.ToString + "   " + ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Builds or rebuilds the hardware side: the optional I/O board, the event queue, the Startup
    ''' state and the reader with its watchdog. It runs at thread start and again from
    ''' HandleReaderStartupTimeExpired, both on the manager thread.
    ''' </summary>
    Protected Sub InitManager()
        'Show what software version started
        Dim StartupVar As String = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()

        AppLogger.LogMsg(Logger.LogLevel.Debug2, "System Manager.InitManager Startup")

        'Start G400 IO Control Interface
        If App.Configuration.UserG400 = True Then
            mG400_IOCtrl = New G400_IO(App.Configuration.G400IPAddress, App.Configuration.G400IPPort)
        Else
            mG400_IOCtrl = Nothing
        End If
        If mG400_IOCtrl IsNot Nothing Then
            mG400_IOCtrl.Start()
        End If

        'Init FSM ------------
        ' Made once: a reinitialisation keeps the queue, its events and the handle ThreadMain waits on.
        If mSysEventQueue Is Nothing Then mSysEventQueue = New NorthernApex.Utility.BlockingQueue(Of SysEvent)(WakeUpInterval_ms)
        'RFID Appliance ------------
        Thread.Sleep(250)   'Delay for Appliance to Initialize 
        'Antenna configurations
        Dim ant1TxPwr As Double = App.Configuration.Ant1TxPower_dBm
        Dim ant1RxSens As Integer = App.Configuration.Ant1RxSens_dBm
        Dim Ant1Enabled As Boolean = App.Configuration.Ant1Enabled

        ' The state is entered before the reader starts, so a reader that stays disconnected keeps
        ' the reader side at "Starting" instead of "Fault".
        ChangeState(RunState.Startup)   'Start the RFID Reader up
        StartupRFIDReader()

        AppLogger.LogMsg(Logger.LogLevel.Debug2, "System Manager.InitManager Complete")
    End Sub

    ''' <summary>
    ''' Stops everything in order: base-class thread shutdown, the None light pattern, the
    ''' TagManagers (graceful first, then Abort after 1 s), detaching the event handlers, then the
    ''' reader, the core client and finally the board with all its lights off. Any failure ends the
    ''' sequence and is logged at Debug1.
    ''' </summary>
    Protected Sub ShutdownManager()
        Try
            ShutdownThreads(10000, mReaderCtrl, mCoreCtrl)
            ChangeState(RunState.None)
            ' Each running manager gets up to 2000 ms to stop. The 1 s pause that follows comes
            ' before Abort is called on every one of them.
            If mTagMgrs IsNot Nothing Then
                For Each Mgr As TagManager In mTagMgrs
                    If Mgr IsNot Nothing Then
                        If Mgr.IsRunning Then
                            Mgr.ShutdownWithWait(2000)
                        End If

                    End If
                Next
                System.Threading.Thread.Sleep(1000)
                For Each Mgr As TagManager In mTagMgrs
                    If Mgr IsNot Nothing Then
                        Mgr.Abort()
                    End If
                    Mgr = Nothing

                Next
                mTagMgrs = Nothing
            End If

            ' The handlers are removed before the components are shut down, so late callbacks
            ' cannot queue events during teardown.
            If mReaderCtrl IsNot Nothing Then
                RemoveHandler mReaderCtrl.ConnectionStatusChanged, AddressOf mReaderCtrl_ConnectionStatusChanged
                RemoveHandler mReaderCtrl.StatusChange, AddressOf mReaderCtrl_StatusChange
                RemoveHandler mReaderCtrl.TagsObserved, AddressOf mReaderCtrl_RFIDTagsObserved
            End If
            If mCoreCtrl IsNot Nothing Then
                RemoveHandler mCoreCtrl.ConnectionStatusChanged, AddressOf mCoreCtrl_ConnectionStatusChanged
                RemoveHandler mCoreCtrl.AuthenticationChanged, AddressOf mCoreCtrl_AuthenticationChanged
            End If
            If mReaderCtrl IsNot Nothing Then
                If mReaderCtrl.IsRunning Then
                    mReaderCtrl.Shutdown()
                    System.Threading.Thread.Sleep(300)
                    mReaderCtrl = Nothing
                End If
            End If
            If mCoreCtrl IsNot Nothing Then
                If mCoreCtrl.IsRunning Then
                    mCoreCtrl.Shutdown()
                    System.Threading.Thread.Sleep(300)
                    mCoreCtrl = Nothing
                End If
            End If

            ' All six stack-light outputs are cleared before the board connection is closed, so
            ' the lights are not left on.
            If mG400_IOCtrl IsNot Nothing Then
                If mG400_IOCtrl.IsRunning Then

                    mG400_IOCtrl.SetSL1Red(False)
                    mG400_IOCtrl.SetSL1Green(False)
                    mG400_IOCtrl.SetSL1Amber(False)
                    mG400_IOCtrl.SetSL2Red(False)
                    mG400_IOCtrl.SetSL2Green(False)
                    mG400_IOCtrl.SetSL2Amber(False)

                    mG400_IOCtrl.Shutdown()
                    System.Threading.Thread.Sleep(300)
                    mG400_IOCtrl = Nothing

                End If
            End If

        Catch ex As Exception
            AppLogger.LogMsg(Logger.LogLevel.Debug1, "Exception Caught SystemManager.ShutdownManager: " + ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the configuration only when the address really differs, so repeated settings events
    ''' with the same address do not rewrite the file.
    ''' </summary>
    Protected Sub HandleCoreIPAddressChanged(CoreIPAdrs As String)


        If App.Configuration.HostServerIPAdrs <> CoreIPAdrs Then
            App.Configuration.HostServerIPAdrs = CoreIPAdrs

            App.Configuration.Write()

        End If

    End Sub

#Region "Startup RFID Reader"
    ''' <summary>
    ''' Creates the reader from the configured address and maps the three mode strings to reader
    ''' settings. It applies them and attaches handlers before Start so early events are not missed,
    ''' then arms the 45 s watchdog.
    ''' </summary>
    Private Sub StartupRFIDReader()
        mReaderCtrl = New LLRPControl_New(App.Configuration.Impinj_Reader_Address)
        Dim rfidMode As New LLRPControl_New.RFIDMode
        Select Case App.Configuration.RFID_ReaderMode
            Case "MaxThroughput"
                rfidMode.ReaderMode = LLRPControl_New.RFIDMode.RFIDModeIdentifier.MaxThroughput
            Case "HybridMode"
                rfidMode.ReaderMode = LLRPControl_New.RFIDMode.RFIDModeIdentifier.HybridMode
            Case "DenseReader_M4"
                rfidMode.ReaderMode = LLRPControl_New.RFIDMode.RFIDModeIdentifier.DenseReader_M4
            Case "DenseReader_M8"
                rfidMode.ReaderMode = LLRPControl_New.RFIDMode.RFIDModeIdentifier.DenseReader_M8
            Case "MaxMiller"
                rfidMode.ReaderMode = LLRPControl_New.RFIDMode.RFIDModeIdentifier.MaxMiller
            Case "AutoSet"
                rfidMode.ReaderMode = LLRPControl_New.RFIDMode.RFIDModeIdentifier.AutoSet
            Case "AutoSet_Statid"
                rfidMode.ReaderMode = LLRPControl_New.RFIDMode.RFIDModeIdentifier.AutoSet_Statid
            Case "AutoSet_Static_Fast"
                rfidMode.ReaderMode = LLRPControl_New.RFIDMode.RFIDModeIdentifier.AutoSet_Static_Fast
            Case "AutoSet_Static_DRM"
                rfidMode.ReaderMode = LLRPControl_New.RFIDMode.RFIDModeIdentifier.AutoSet_Static_DRM
            ' Unrecognised or empty values fall back to AutoSet for the reader mode, Single_Target
            ' for the search mode and Session1 for the session.
            Case Else
                rfidMode.ReaderMode = LLRPControl_New.RFIDMode.RFIDModeIdentifier.AutoSet
        End Select

        Select Case App.Configuration.RFID_SearchMode
            Case "Reader_Selected"
                rfidMode.SearchMode = LLRPControl_New.RFIDMode.RFIDSearchMode.Reader_Selected
            Case "Single_Target"
                rfidMode.SearchMode = LLRPControl_New.RFIDMode.RFIDSearchMode.Single_Target

            Case "Dual_Target"
                rfidMode.SearchMode = LLRPControl_New.RFIDMode.RFIDSearchMode.Dual_Target
            Case "Single_Target_With_Suppression"
                rfidMode.SearchMode = LLRPControl_New.RFIDMode.RFIDSearchMode.Single_Target_With_Suppression
            Case Else
                rfidMode.SearchMode = LLRPControl_New.RFIDMode.RFIDSearchMode.Single_Target
        End Select

        Select Case App.Configuration.RFID_Session
            Case "Session0"
                rfidMode.Session = LLRPControl_New.RFIDMode.RFIDSession.Session0
            Case "Session1"
                rfidMode.Session = LLRPControl_New.RFIDMode.RFIDSession.Session1
            Case "Session2"
                rfidMode.Session = LLRPControl_New.RFIDMode.RFIDSession.Session2
            Case "Session3"
                rfidMode.Session = LLRPControl_New.RFIDMode.RFIDSession.Session3
            Case Else
                rfidMode.Session = LLRPControl_New.RFIDMode.RFIDSession.Session1
        End Select


        mReaderCtrl.SetRFIDConfig(rfidMode.ReaderMode, rfidMode.Session, rfidMode.SearchMode)

        ' These callbacks only post events. Their handling waits for the manager thread, which is
        ' running this method inside InitManager, so the watchdog timer below exists before any of
        ' those events is handled.
        AddHandler mReaderCtrl.ConnectionStatusChanged, AddressOf mReaderCtrl_ConnectionStatusChanged
        AddHandler mReaderCtrl.StatusChange, AddressOf mReaderCtrl_StatusChange
        AddHandler mReaderCtrl.TagsObserved, AddressOf mReaderCtrl_RFIDTagsObserved
        mReaderCtrl.Start()

        ' A one-shot 45 s watchdog; an infinite period means no repeat. A reader connection
        ' cancels it. If it fires, the manager faults and reinitialises.
        mReaderStartupTimer = New System.Threading.Timer(cb_ReaderStartupExpire, Nothing, 45000, Timeout.Infinite)
    End Sub

#End Region
    ''' <summary>
    ''' Runs on the reader's thread and forwards the change as an event for the manager thread.
    ''' </summary>
    Private Sub mReaderCtrl_ConnectionStatusChanged(ByVal IsConnected As Boolean)
        SendEvent(SysEventCode.RFIDConnectionStatusChanged, IsConnected)
    End Sub

    ''' <summary>
    ''' Connecting cancels the startup watchdog and re-evaluates the lights. A disconnect
    ''' re-evaluates only: it shows Fault outside Startup and stays Starting during Startup.
    ''' </summary>
    Private Sub HandleReaderConnectionStatusChanged(isConnected As Boolean)
        Me.ReaderIsConnected = isConnected
        AppLogger.LogMsg(Logger.LogLevel.Debug2, "SystemManager.HandleReaderConnectionStatusChanged ReaderIsConnected?: {0}", Me.ReaderIsConnected.ToString)
        If isConnected Then
            ' Stopping the watchdog here is the only thing that prevents the fault and
            ' reinitialisation 45 s after StartupRFIDReader.
            mReaderStartupTimer.Change(Timeout.Infinite, Timeout.Infinite)
            ReaderWasConnected = True
            HandleStackLight()
        Else
            If ReaderWasConnected Then
                AppLogger.LogMsg(Logger.LogLevel.Debug2, "SystemManager.HandleReaderConnectionStatusChanged Start REaderStartupExpire   HandleReaderConnectionStatusChangedWasConnected: {0}", ReaderWasConnected.ToString)
            End If
            HandleStackLight()
        End If

    End Sub

    ''' <summary>
    ''' Runs on the reader's thread and forwards the new control state as an event.
    ''' </summary>
    Private Sub mReaderCtrl_StatusChange(ByVal sender As LLRPControl_New, ByVal RdrStatus As LLRPControl_New.CtrlState)
        SendEvent(SysEventCode.RFIDStatusChanged, RdrStatus)
    End Sub

    ''' <summary>
    ''' Stores the control state for HandleStackLight, but reacts only while the reader reports a
    ''' connection. Idle during Startup re-evaluates the lights, Faulted or Stopped re-evaluates
    ''' them at any time, and Idle creates the core client the first time.
    ''' </summary>
    Protected Sub HandleReaderStatusChange(RFIDReaderCtrlState As LLRPControl_New.CtrlState)
        Dim ConnectedState As Boolean = mReaderCtrl.IsConnected
        Me.ReaderCtrlState = RFIDReaderCtrlState
        If ConnectedState Then
            Select Case RFIDReaderCtrlState
                Case LLRPControl_New.CtrlState.Idle
                    If mCurState = RunState.Startup Then
                        HandleStackLight()
                    End If
                Case LLRPControl_New.CtrlState.Faulted, LLRPControl_New.CtrlState.Stopped
                    HandleStackLight()
                    AppLogger.LogMsg(Logger.LogLevel.Debug2, "SystemManager.HandleReaderConnectionStatusChanged Start REaderStartupExpire ")
            End Select
        End If
        If ConnectedState Then
            If RFIDReaderCtrlState = LLRPControl_New.CtrlState.Idle Then
                If mCoreCtrl Is Nothing Then
                    ' The core client is created only once. After a reader reinitialisation,
                    ' mCoreCtrl is still set, so the existing client is kept.
                    StartupCoreControl(mReaderCtrl.ActivationKey)
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread when the 45 s expire. The reset work is posted as an event so
    ''' it runs on the manager thread.
    ''' </summary>
    Private Sub ReaderStartupExpire(state As Object)
        mReaderCanError = True
        AppLogger.LogMsg(Logger.LogLevel.Debug2, "SystemManager.ReaderStartupExpire ")

        SendEvent(SysEventCode.ReaderStartupTimerExpired, Nothing)
    End Sub

    ''' <summary>
    ''' Handled only in Startup and ReaderFault. It faults the station, tears down the reader and
    ''' board, and rebuilds them through InitManager, which enters Startup again and arms a fresh
    ''' watchdog.
    ''' </summary>
    Protected Sub HandleReaderStartupTimeExpired()
        AppLogger.LogMsg(Logger.LogLevel.Debug2, "SystemManager.HandleReaderStartupTimeExpired ")
        ' Disarms the old timer, because InitManager creates its replacement.
        mReaderStartupTimer.Change(Timeout.Infinite, Timeout.Infinite)
        ChangeState(RunState.Fault)
        Me.ReaderIsConnected = False

        ' Reader Reset needed: the old reader and board are stopped, and the old reader's
        ' handlers removed, before InitManager creates new ones.
        RemoveHandler mReaderCtrl.ConnectionStatusChanged, AddressOf mReaderCtrl_ConnectionStatusChanged
        RemoveHandler mReaderCtrl.StatusChange, AddressOf mReaderCtrl_StatusChange
        RemoveHandler mReaderCtrl.TagsObserved, AddressOf mReaderCtrl_RFIDTagsObserved
        mReaderCtrl.Shutdown()
        ' The board is shut down here because InitManager constructs a new one whenever the board
        ' is enabled.
        If mG400_IOCtrl IsNot Nothing Then mG400_IOCtrl.Shutdown()
        InitManager()

    End Sub

    ''' <summary>
    ''' Saves the configuration, stops reads for up to 1500 ms, and rebuilds the antenna setup from
    ''' StnAntennas. In Running, it then restarts reads the same way entering Running does.
    ''' </summary>
    Protected Sub HandleReaderSettingsChanged(Config As AntennaConfig)
        App.Configuration.Write()

        ' Reads are stopped, waiting up to 1500 ms, before the antennas are reconfigured. The
        ' configuration is saved first. In Running, reads start again as on entering it.
        mReaderCtrl.DisableReadWithWait(1500)
        SetReaderAntennaConfiguration()
        If mCurState = RunState.Running Then OnStateEntry(RunState.Running)
    End Sub


    ''' <summary>
    ''' Runs on the reader's thread. The whole batch of observed tags becomes one TagRead event.
    ''' </summary>
    Private Sub mReaderCtrl_RFIDTagsObserved(sender As Object, TagList As System.Collections.ArrayList)
        SendEvent(SysEventCode.TagRead, TagList)
    End Sub

    ''' <summary>
    ''' For each tag in the batch: skip antennas whose drive light is showing green, find the
    ''' antenna's portal and TagManager, decode the EPC, and log an observation only for New or
    ''' ClearTimeExpired statuses. An exception on one tag ends the rest of the batch, because the
    ''' inner catch sits outside the loop.
    ''' </summary>
    Protected Sub HandleTagRead(TagList As System.Collections.ArrayList)
        Dim TimeStr As String
        TimeStr = Now.Hour.ToString + ":" + Now.Minute.ToString + ":" + Now.Second.ToString + "." + Now.Millisecond.ToString
        Try

            AppLogger.LogMsg(Logger.LogLevel.Debug2, "{0}: SystemManager.HandleTagRead - Start", TimeStr)
            ' In ReaderFault, each batch refreshes the reader connection flag and re-evaluates the
            ' lights.
            If mCurState = RunState.ReaderFault Then
                Me.ReaderIsConnected = mReaderCtrl.IsConnected()
                HandleStackLight()
            End If
            Try
                For Each ReadTag As LLRPControl_New.TagActivity In TagList

                    If StackLight1IsGreen = True Then
                        If ReadTag.Antenna = 1 Or ReadTag.Antenna = 2 Then
                            Continue For
                        End If
                    End If
                    If StackLight2IsGreen = True Then
                        If ReadTag.Antenna = 3 Or ReadTag.Antenna = 4 Then
                            Continue For
                        End If
                    End If

                    ' An antenna number missing from the map gives Nothing, which converts to
                    ' portal 0. If the map has not been built yet, the lookup throws and the batch
                    ' ends.
                    Dim TagMgrIdx As Integer = GetPortalIndexByAntenna(ReadTag.Antenna)
                    Dim AntennaPortalName As String = CStr(StnPortals(TagMgrIdx))
                    Dim TagStatus As TagManager.TagStatus = TagManager.TagStatus.New
                    ' The TagManager sees every tag, even those that fail to decode below. Its
                    ' returned status decides whether this read is logged.
                    TagStatus = mTagMgrs(TagMgrIdx).AddTag(ReadTag.EPCTag.GetHexStringFull)
                    AppLogger.LogMsg(Logger.LogLevel.Debug2, "SystemManager.HandleTagRead - Just added to TagMgr:  TS={0}  -  PortalIdx={1}  - EPC={2}", TagStatus.ToString, TagMgrIdx.ToString, ReadTag.EPCTag.GetHexStringFull)
                    Dim DecodedTag As NorthernApex.GalaxyTrack.TagStructure.Tag96 = Nothing
                    Try
                        ' A failed decode is logged and leaves DecodedTag as Nothing, so the read
                        ' is counted by the TagManager but not logged as an observation.
                        DecodedTag = NorthernApex.GalaxyTrack.TagStructure.Tag96.TryConvertTagHexToTag96(ReadTag.EPCTag.GetHexStringFull)

                    Catch ex As Exception
                        AppLogger.LogMsg(Logger.LogLevel.Error, "{0}: SystemManager.HandleTagRead - Convert to Melvirix Tag:  error: {0}", ex.Message)
                    End Try
                    'One Tag Manager per portal mitigates duplicate reads
                    If DecodedTag IsNot Nothing Then
                        ' Any other status returned by AddTag logs nothing for this read.
                        If TagStatus = TagManager.TagStatus.New Or TagStatus = TagManager.TagStatus.ClearTimeExpired Then
                            Dim ObsType As Observation.ObservationType = Observation.ObservationType.PortalRead

                            Dim EmpInfo As PeopleListResponse = Nothing 'Service Result
                            Dim FullName As String
                            ' A New tag is logged as PortalCreepRead and triggers an employee
                            ' lookup from the core. ClearTimeExpired keeps PortalRead. A lookup
                            ' failure only logs a warning, and the observation is still sent.
                            If TagStatus = TagManager.TagStatus.New Then
                                ObsType = Observation.ObservationType.PortalCreepRead
                                Try
                                    mCoreCtrl.GetEmployeeByEPC(DecodedTag.GetHexStringFull, EmpInfo)
                                    If EmpInfo IsNot Nothing Then
                                        If EmpInfo.People.Count > 0 Then
                                            FullName = EmpInfo.People(0).LastName.Trim + ", " + EmpInfo.People(0).FirstName.Trim
                                        End If
                                    End If
                                Catch e As Exception
                                    AppLogger.LogMsg(Logger.LogLevel.Warning, "Exception in SystemManager.HandleTagRead Getting Employee by EPC (disconnected?): {0}", e)
                                End Try
                            End If
                            TimeStr = Now.Hour.ToString + ":" + Now.Minute.ToString + ":" + Now.Second.ToString + "." + Now.Millisecond.ToString
                            AppLogger.LogMsg(Logger.LogLevel.Debug2, "{0}: SystemManager.HandleTagRead - LogObservation Next", TimeStr)
                            LogObservation(ReadTag, AntennaPortalName, ObsType)
                        End If
                    End If

                Next
            Catch ex As Exception
                AppLogger.LogMsg(Logger.LogLevel.Error, "{0}: SystemManager.HandleTagRead - TagList {0}", TimeStr, ex.Message)
            End Try

        Catch ex As Exception
            AppLogger.LogMsg(Logger.LogLevel.Error, "Exception in SystemManager.HandleTagRead: {0}", ex)
        End Try

    End Sub

#Region "Setup Reader and Initialize TagManager Objects - Called Once after Core Establishes Communication and only called again if Core IP address changes"
    ''' <summary>
    ''' Rebuilds the reader antenna setup from StnAntennas. With no antennas, it enables antenna 1
    ''' with the fixed power 15 and sensitivity -70, the same fallback HandleCoreStatusChange uses.
    ''' </summary>
    Private Sub SetReaderAntennaConfiguration()
        'Setup the Antennas based on the Antenna Configuration returned from the Station Configuration
        mReaderCtrl.ClearAntennaConfiguration()

        If Me.StnAntennas IsNot Nothing AndAlso Me.StnAntennas.Count > 0 Then
            For Each Ant As AntennaMaster In Me.StnAntennas

                mReaderCtrl.SetAntennaConfiguraton(Ant.RFIDAntenna, True, Ant.TxPower, Ant.RxSensitivity)  'SET THE Antennas Based on Setup in Core
            Next
        Else
            'Connected but configured antenna lists is empty
            mReaderCtrl.SetAntennaConfiguraton(1, True, 15, -70)

        End If
    End Sub

    ''' <summary>
    ''' Creates the core client for the "netTcp_CoreMain" endpoint, keyed by the reader's
    ''' ActivationKey, and attaches the connection and authentication handlers before Start. Callers
    ''' pass that same key as SerialNum.
    ''' </summary>
    Private Sub StartupCoreControl(SerialNum As String)
        mCoreCtrl = New CoreClientControl("netTcp_CoreMain", mReaderCtrl.ActivationKey)

        AddHandler mCoreCtrl.ConnectionStatusChanged, AddressOf mCoreCtrl_ConnectionStatusChanged
        AddHandler mCoreCtrl.AuthenticationChanged, AddressOf mCoreCtrl_AuthenticationChanged
        mCoreCtrl.Start()
    End Sub
#End Region
    ''' <summary>
    ''' Runs on the core client's thread and forwards the reply, possibly Nothing, as an
    ''' AuthenticationChanged event.
    ''' </summary>
    Private Sub mCoreCtrl_AuthenticationChanged(sender As Object, AuthReply As CoreAuthResponse)
        If AuthReply IsNot Nothing Then
            Dim StationAntennas As String = AuthReply.Antennas   'Debug Trap
        End If

        AppLogger.LogMsg(Logger.LogLevel.Debug2, "{0}: SystemManager.mCoreCtrl_AuthenticationChanged - LSendEvent(SysEventCode.AuthenticationChanged, AuthReply")
        SendEvent(SysEventCode.AuthenticationChanged, AuthReply)  'pass client info
    End Sub


    ''' <summary>
    ''' A reply of Nothing changes nothing. An error reply clears only the authenticated flag and
    ''' keeps the earlier intervals and token. A success reply stores the antenna list and the
    ''' intervals, and marks the station authenticated only when a token is present.
    ''' </summary>
    Protected Sub HandleCoreAuthChange(AuthReply As CoreAuthResponse)

        AppLogger.LogMsg(Logger.LogLevel.Debug2, "SystemManager.HandleCoreAuthChange - AuthReply: {0}",
                         If(AuthReply IsNot Nothing, AuthReply.ErrMsg, Nothing))
        If AuthReply IsNot Nothing Then
            If AuthReply.IsError Then
                Me.CoreIsAuthenticated = False
            Else

                ' Authentication only stores the antenna list. The antennas and TagManagers are
                ' built on the next connected CoreStatusChanged, which needs both this list and
                ' the token.
                Me.Stn_Ants = AuthReply.Antennas

                ' The server sends seconds, and MS_PER_SECOND converts them to
                ' milliseconds. For example, a quick scan of 4 gives 4000 ms, and a
                ' left-station time of 1800 gives 1800000 ms.
                Me.mQuickScanInterval = AuthReply.RFID_QuickScanInterval * MS_PER_SECOND
                Me.mIdleInterval = AuthReply.RFID_IdleInterval * MS_PER_SECOND
                Me.mMusterScanInterval = AuthReply.RFID_MusterScanInterval * MS_PER_SECOND
                Me.mRemoveFromList = AuthReply.RFID_LeftStationInterval * MS_PER_SECOND
                Me.mDuplicateReadTime = AuthReply.RFID_LogToCoreInterval * MS_PER_SECOND

                AppLogger.LogMsg(Logger.LogLevel.Debug2, "SystemManager.HandleCoreAuthChange - mRemoveFromList: {0}     mDuplicateReadTime:{1}", Me.mRemoveFromList.ToString, Me.mDuplicateReadTime.ToString)
                ' With no token, CoreIsAuthenticated keeps its previous value.
                If AuthReply.AuthToken IsNot Nothing Then
                    Me.AuthReply_Token = AuthReply.AuthToken
                    Me.CoreIsAuthenticated = True
                End If

            End If


        End If
    End Sub

    ''' <summary>
    ''' Runs on the core client's thread and forwards the connection state as an event.
    ''' </summary>
    Private Sub mCoreCtrl_ConnectionStatusChanged(sender As Object, IsConnected As Boolean)
        AppLogger.LogMsg(Logger.LogLevel.Debug2, "{0}: SystemManager.mCoreCtrl_ConnectionStatusChanged - IsConnected: {0}",
                      IsConnected.ToString)
        SendEvent(SysEventCode.CoreStatusChanged, IsConnected)
    End Sub

    ''' <summary>
    ''' On connect, reports the station status and pushes the scan intervals to the reader. If the
    ''' station is authenticated with an antenna list, it fetches each antenna and rebuilds the
    ''' antenna setup, the portal maps and the TagManagers, then starts reading if the reader is
    ''' connected. Every other path only re-evaluates the lights.
    ''' </summary>
    Protected Sub HandleCoreStatusChange(IsConnected As Boolean)
        AppLogger.LogMsg(Logger.LogLevel.Debug2, "{0}: SystemManager.HandleCoreStatusChange - IsConnected: {0}",
                      IsConnected.ToString)
        Me.CoreIsConnected = IsConnected
        'Determine if Connected.  Authenticated with Valid Stn_Ants.  Set Antenna Configuration based on Station Configuration of Antenna
        If IsConnected Then
            'Core Is Connected
            mCoreCtrl.SetStationStatus(mCurState = RunState.Running, mReaderCtrl.IsRunning)
            ' These are the values from the last successful auth reply, or the defaults if none
            ' has arrived.
            mReaderCtrl.QuickScanInterval = Me.mQuickScanInterval
            mReaderCtrl.IdleInterval = Me.mIdleInterval
            mReaderCtrl.MusterScanInterval = Me.mMusterScanInterval

            ' StnAntennas and StnPortals are replaced, not cleared, so a reconnect drops antennas
            ' that are no longer listed.
            If Me.Stn_Ants IsNot Nothing AndAlso Me.AuthReply_Token IsNot Nothing Then
                'Get Each Antenna and Fill StnAntennas object
                Me.StnAntennas = New ArrayList
                StnPortals = New Hashtable
                ' Empty pieces, as in "1,,2" or a trailing comma, are skipped. A piece that is not
                ' a number makes Convert.ToInt32 throw, and the whole rebuild stops with the error
                ' logged by ProcessEvent.
                For Each strAntID As String In Me.Stn_Ants.Split(",")
                    Dim StnAnt As AntennaMaster = Nothing
                    Dim AntId As Integer = 0

                    ' Antennas the core reports as errors are left out. StationName ends up as the
                    ' name from the last valid antenna in the list.
                    If Not String.IsNullOrEmpty(strAntID) Then
                        AntId = Convert.ToInt32(strAntID)
                        mCoreCtrl.GetAntennaMaster(AntId, StnAnt)
                        If Not StnAnt.IsError Then
                            'Handles multiple antennas for a single station 
                            StationName = StnAnt.StationName
                            AppLogger.LogMsg(Logger.LogLevel.Debug2, "SystemManager.HandleCoreStatusChange - Setting StationName: {0}   ", StationName)
                            Me.StnAntennas.Add(StnAnt)
                        End If
                    End If
                Next
                'Remove Antenna Configurations
                mReaderCtrl.ClearAntennaConfiguration()

                'Setup Antenna Configuration
                TagMgrID_ByAntenna = New Hashtable(11)  'Current Antenna Configurations
                ' Portal indexes are assigned in list order and increase whenever the portal name
                ' differs from the previous antenna's. For example, portals A, A, B give indexes
                ' 0, 0, 1 and PortalCount 1. A, B, A gives 0, 1, 2, so the same name gets two
                ' indexes.
                Dim LastPortalName As String = ""
                PortalCount = 0
                If Me.StnAntennas IsNot Nothing AndAlso Me.StnAntennas.Count > 0 Then

                    For Each Ant As AntennaMaster In Me.StnAntennas
                        If LastPortalName = "" Then LastPortalName = Ant.PortalName
                        If LastPortalName <> Ant.PortalName Then
                            LastPortalName = Ant.PortalName
                            PortalCount += 1
                        End If
                        mReaderCtrl.SetAntennaConfiguraton(Ant.RFIDAntenna, True, Ant.TxPower, Ant.RxSensitivity)  'SET THE Antennas Based on Setup in Core

                        ' Hashtable.Add throws on a repeated key, so two list entries for the same
                        ' antenna number stop the rebuild at that point.
                        TagMgrID_ByAntenna.Add(Ant.RFIDAntenna, PortalCount)

                        ' Only the first name seen for each portal index is stored.
                        If Not StnPortals.Contains(PortalCount) Then StnPortals.Add(PortalCount, LastPortalName)

                    Next
                Else
                    'Connected but configured antenna lists is empty
                    mReaderCtrl.SetAntennaConfiguraton(1, True, 15, -70)

                End If

                'Handles Instantiation of Tag Managers
                Dim TagMgrCount As Integer = 0
                ' VB takes the upper bound here, so PortalCount 1 gives two slots, 0 and 1, each
                ' filled by the loop below.
                ReDim mTagMgrs(Me.PortalCount)

                TagMgrCount = 0
                While TagMgrCount <= Me.PortalCount
                    ' Each manager gets the left-station time, the duplicate-read time and half
                    ' the duplicate-read time. For example, the defaults give 1800000, 300000 and
                    ' 150000 ms.
                    mTagMgrs(TagMgrCount) = New TagManager(0, mRemoveFromList, mDuplicateReadTime, CInt(mDuplicateReadTime / 2))
                    AppLogger.LogMsg(Logger.LogLevel.Debug2, "SystemManager.HandleCoreStatusChange - Create Tag Mgrs: Index: {0}   mRemoveFromList: {1}    mDuplicateReadTime: {2} ", TagMgrCount.ToString, mRemoveFromList.ToString, mDuplicateReadTime.ToString)
                    mTagMgrs(TagMgrCount).Start()
                    TagMgrCount += 1
                End While
                AppLogger.LogMsg(Logger.LogLevel.Debug2, "SystemManager.HandleCoreStatusChange - mReaderCtrl.IsConnected: {0}   mReaderCtrl.IsIdle: {1} ", mReaderCtrl.IsConnected.ToString, mReaderCtrl.IsIdle.ToString)
                ' Reading starts only if the reader is already connected. Otherwise it starts when
                ' Running is entered, through OnStateEntry.
                If mReaderCtrl.IsConnected Then
                    HandleStackLight()
                    AppLogger.LogMsg(Logger.LogLevel.Debug2, "SystemManager.HandleCoreStatusChange - Changing mReaderCtrl State  - Station Name: {0}   ", StationName)
                    If StationName.Contains("Walk") Or StationName.Contains("Drive") Then
                        mReaderCtrl.EnableRead(LLRPControl_New.CtrlEventId.EnableRead)
                    Else
                        mReaderCtrl.EnableRead(LLRPControl_New.CtrlEventId.QuickRead)
                    End If

                End If
            Else
                'Core Is Not Authenticated
                HandleStackLight()
            End If
        Else
            HandleStackLight()
        End If

        If mCoreCtrl Is Nothing Then
            StartupCoreControl(mReaderCtrl.ActivationKey)
        End If
    End Sub

    ''' <summary>
    ''' Returns the portal index for an antenna number. The Object result converts to Integer, so a
    ''' missing key gives 0.
    ''' </summary>
    Private Function GetPortalIndexByAntenna(Antenna As Integer) As Integer
        Return TagMgrID_ByAntenna(Antenna)
    End Function

    ''' <summary>
    ''' Reports a tag error to the core with code 1001 and type PortalError. This overload sets no
    ''' portal or station name.
    ''' </summary>
    Protected Sub LogObservationError(Tag As LLRPControl_New.TagData)
        Dim Obs As New Observation
        Obs.ObservationTime = Now
        Obs.TagId = Tag.EPCTag
        Obs.SerializedTID = ""
        Obs.Antenna = Tag.Antenna
        Obs.ObsType = Observation.ObservationType.PortalError
        Obs.UserId = Nothing
        Obs.ErrorCode = 1001
        Obs.Code1 = "Crestwood128 Decode Failed"
        mCoreCtrl.LogObservation(Obs)
    End Sub


    ''' <summary>
    ''' Like the overload above, but also records the station name and puts the portal name in
    ''' Code1.
    ''' </summary>
    Protected Sub LogObservationError(Tag As LLRPControl_New.TagActivity, Portal_Name As String)
        Dim Obs As New Observation
        Obs.ObservationTime = Now
        Obs.TagId = Tag.EPCTag
        ' A missing TID is stored as an empty string, so the observation never carries Nothing in
        ' that field.
        If Tag.SerializedTIDString() IsNot Nothing Then
            If Tag.SerializedTIDString() <> "" Then
                Obs.SerializedTID = Tag.SerializedTIDString()
            Else
                Obs.SerializedTID = ""
            End If
        Else
            Obs.SerializedTID = ""
        End If

        Obs.Portal = 0
        Obs.StationName = Me.StationName
        Obs.Antenna = Tag.Antenna
        Obs.ObsType = Observation.ObservationType.PortalError
        Obs.UserId = Nothing
        Obs.ErrorCode = 1001
        Obs.Code1 = Portal_Name
        mCoreCtrl.LogObservation(Obs)
    End Sub

    ''' <summary>
    ''' Sends a TagData read with type PortalError and error code 0. Portal, station name and Code1
    ''' are left unset.
    ''' </summary>
    Protected Sub LogObservation(Tag As LLRPControl_New.TagData)
        Dim Obs As New Observation
        Obs.ObservationTime = Now
        Obs.TagId = Tag.EPCTag
        Obs.SerializedTID = Tag.SerializedTIDString
        Obs.Antenna = Tag.Antenna
        Obs.ObsType = Observation.ObservationType.PortalError
        Obs.UserId = Nothing
        Obs.ErrorCode = 0
        Obs.Code1 = Nothing

        mCoreCtrl.LogObservation(Obs)


    End Sub

    ''' <summary>
    ''' Sends a portal read to the core. Only when the core accepts it does the station give
    ''' feedback: a timed green on the matching drive-station light, or a queued blink event for a
    ''' walk-through station. Failures are logged as errors and never reach HandleTagRead.
    ''' </summary>
    Protected Sub LogObservation(Tag As LLRPControl_New.TagActivity, Portal_Name As String, ObsvType As Observation.ObservationType)
        Try

            Dim Obs As New Observation
            Obs.ObservationTime = Now
            Obs.SerializedTID = Tag.SerializedTIDString()
            Obs.TagId = Tag.EPCTag
            Obs.Antenna = Tag.Antenna
            Obs.Portal = 0
            Obs.StationName = Me.StationName
            Obs.ObsType = ObsvType
            Obs.UserId = Nothing
            Obs.ErrorCode = 0
            Obs.Code1 = Portal_Name
            AppLogger.LogMsg(Logger.LogLevel.Debug2, "SystemManager.LogObservationStationName: {0}", StationName)

            If mCoreCtrl.LogObservation(Obs) = True Then
                If StationName.ToLower.Contains("drive") And mG400_IOCtrl IsNot Nothing Then
                    ' Antennas 1 and 2 belong to light 1, and every other antenna to light 2,
                    ' matching the skip rules in HandleTagRead.
                    If Tag.Antenna = 1 Or Tag.Antenna = 2 Then
                        'Set Green
                        mG400_IOCtrl.SetSL1Green(True)
                        Me.StackLight1IsGreen = True
                        ' The green stays on for App.Configuration.GreenStackReset milliseconds,
                        ' then the one-shot callback clears it and resumes reads on those
                        ' antennas.
                        tmrGreenLight1On = New System.Threading.Timer(Sub() tmrGreenLight1On_Callback(), Nothing, App.Configuration.GreenStackReset, Timeout.Infinite)
                    Else
                        mG400_IOCtrl.SetSL2Green(True)
                        Me.StackLight2IsGreen = True
                        tmrGreenLight2On = New System.Threading.Timer(Sub() tmrGreenLight2On_Callback(), Nothing, App.Configuration.GreenStackReset, Timeout.Infinite)
                    End If

                End If

                ' Antenna 1 blinks the enter output 0, and every other antenna the exit output 3.
                ' The blink is queued, so ProcessEvent performs it later on the manager thread,
                ' and only while the station is Running.
                If StationName.Contains("Walk") Then
                    If Tag.Antenna = 1 Then
                        AppLogger.LogMsg(Logger.LogLevel.Debug2, "SystemManager.LogObservation SendEvent Blink 0")
                        SendEvent(New SystemManager.SysEvent(SysEventCode.BlinkWalkThru, 0))
                    Else
                        AppLogger.LogMsg(Logger.LogLevel.Debug2, "SystemManager.LogObservation SendEvent Blink 3")
                        SendEvent(New SystemManager.SysEvent(SysEventCode.BlinkWalkThru, 3))
                    End If
                End If
            End If

        Catch ex As Exception
            AppLogger.LogMsg(Logger.LogLevel.Error, "SystemManager.LogObservation Error:  {0}", ex.Message)

        End Try


    End Sub
    ''' <summary>
    ''' Returns the state name, or Nothing for RunState.None, which no case lists.
    ''' </summary>
    Private Shared Function strCurState() As String
        Dim FuncResult As String = Nothing
        Select Case mCurState
            Case RunState.Startup : FuncResult = "Startup"
            Case RunState.Idle : FuncResult = "Idle"
            Case RunState.Running : FuncResult = "Running"
            Case RunState.ReaderFault : FuncResult = "ReaderFault"
            Case RunState.Fault : FuncResult = "Fault"
        End Select
        Return FuncResult
    End Function

End Class
