' Stand-in for the maker's reader control (NorthernApex.GalaxyTrack.Customer.Core), which cannot be had.
' It speaks plain text lines with the reader stand-in: the reader greets with its activation key, then
' sends "antenna EPC [TID]" a read, or FAULT; it is sent MODE, ANTENNAS CLEAR, ANTENNA, START and STOP.
Imports NorthernApex.GalaxyTrack.TagStructure

Namespace GalaxyTrack.Customer.Core

    Public Class LLRPControl_New
        Inherits Threading.ThreadManager

        Public Enum CtrlState
            Initializing
            Idle
            Running
            RunningQuickScan
            RunningMusterScan
            Faulted
            Stopped
        End Enum

        Public Enum CtrlEventId
            EnableRead
            QuickRead
        End Enum

        Public Class RFIDMode
            Public Enum RFIDModeIdentifier
                MaxThroughput
                HybridMode
                DenseReader_M4
                DenseReader_M8
                MaxMiller
                AutoSet
                AutoSet_Statid
                AutoSet_Static_Fast
                AutoSet_Static_DRM
            End Enum

            Public Enum RFIDSearchMode
                Reader_Selected
                Single_Target
                Dual_Target
                Single_Target_With_Suppression
            End Enum

            Public Enum RFIDSession
                Session0
                Session1
                Session2
                Session3
            End Enum

            Public ReaderMode As RFIDModeIdentifier
            Public SearchMode As RFIDSearchMode
            Public Session As RFIDSession
        End Class

        Public Class TagActivity
            Public Antenna As Integer
            Public EPCTag As EPC
            Friend TID As String = ""

            Public Function SerializedTIDString() As String
                Return TID
            End Function
        End Class

        Public Class TagData
            Public Antenna As Integer
            Public EPCTag As EPC
            Public SerializedTIDString As String
        End Class

        Public Event ConnectionStatusChanged(IsConnected As Boolean)
        Public Event StatusChange(sender As LLRPControl_New, Status As CtrlState)
        Public Event TagsObserved(sender As Object, TagList As ArrayList)

        Public Const DefaultPort As Integer = 5084
        Public Property QuickScanInterval As Integer
        Public Property IdleInterval As Integer
        Public Property MusterScanInterval As Integer

        Private ReadOnly mAddress As String
        Private mReader As LineConnection
        Private mActivationKey As String
        Private mModeLine As String
        Private mState As CtrlState = CtrlState.Initializing
        Private mReadStart As DateTime
        Private ReadOnly mAntennas As New SortedDictionary(Of Integer, String)

        ''' <summary>
        ''' ReaderAddress is "host" or "host:port".
        ''' </summary>
        Public Sub New(ReaderAddress As String)
            mAddress = ReaderAddress
        End Sub

        Public ReadOnly Property ActivationKey As String
            Get
                Return mActivationKey
            End Get
        End Property

        Public ReadOnly Property IsConnected As Boolean
            Get
                Return mReader IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property IsIdle As Boolean
            Get
                Return mState = CtrlState.Idle
            End Get
        End Property

        ''' <summary>
        ''' Sent to the reader on each connection.
        ''' </summary>
        Public Sub SetRFIDConfig(ReaderMode As RFIDMode.RFIDModeIdentifier, Session As RFIDMode.RFIDSession, SearchMode As RFIDMode.RFIDSearchMode)
            mModeLine = String.Format("MODE {0} {1} {2}", ReaderMode, SearchMode, Session)
            Send(mModeLine)
        End Sub

        Public Sub ClearAntennaConfiguration()
            SyncLock mAntennas
                mAntennas.Clear()
            End SyncLock
            Send("ANTENNAS CLEAR")
        End Sub

        ''' <summary>
        ''' Only enabled antennas report reads.
        ''' </summary>
        Public Sub SetAntennaConfiguraton(Antenna As Integer, Enabled As Boolean, TxPower As Double, RxSensitivity As Integer)
            Dim Line = String.Format("ANTENNA {0} {1} {2} {3}", Antenna, If(Enabled, "ON", "OFF"), TxPower, RxSensitivity)
            SyncLock mAntennas
                If Enabled Then mAntennas(Antenna) = Line Else mAntennas.Remove(Antenna)
            End SyncLock
            Send(Line)
        End Sub

        ''' <summary>
        ''' EnableRead reads without pause; QuickRead reads for QuickScanInterval ms, then rests for
        ''' IdleInterval ms, over and over.
        ''' </summary>
        Public Sub EnableRead(Mode As CtrlEventId)
            mReadStart = DateTime.Now
            Send(If(Mode = CtrlEventId.QuickRead, "START QUICKSCAN " & QuickScanInterval & " " & IdleInterval, "START CONTINUOUS"))
            SetState(If(Mode = CtrlEventId.QuickRead, CtrlState.RunningQuickScan, CtrlState.Running))
        End Sub

        Public Function DisableReadWithWait(Timeout_ms As Integer) As Boolean
            Send("STOP")
            SetState(CtrlState.Idle)
            Return True
        End Function

        Private Sub SetState(State As CtrlState)
            mState = State
            RaiseEvent StatusChange(Me, State)
        End Sub

        Private Sub Send(Line As String)
            SyncLock mAntennas
                Try
                    If mReader IsNot Nothing Then mReader.SendLine(Line)
                Catch ex As Exception
                End Try
            End SyncLock
        End Sub

        Private Function IsReading() As Boolean
            If mState = CtrlState.Running Then Return True
            If mState <> CtrlState.RunningQuickScan Then Return False
            Return (DateTime.Now - mReadStart).TotalMilliseconds Mod (QuickScanInterval + IdleInterval) < QuickScanInterval
        End Function

        Private Sub HandleLine(Line As String)
            Dim Fields = Line.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            Dim Antenna As Integer
            If Line = "FAULT" Then
                SetState(CtrlState.Faulted)
            ElseIf Fields.Length >= 2 AndAlso Integer.TryParse(Fields(0), Antenna) AndAlso IsReading() AndAlso mAntennas.ContainsKey(Antenna) Then
                Dim Read As New TagActivity With {.Antenna = Antenna, .EPCTag = New EPC(Fields(1))}
                If Fields.Length > 2 Then Read.TID = Fields(2)
                RaiseEvent TagsObserved(Me, New ArrayList From {Read})
            End If
        End Sub

        ''' <summary>
        ''' Connects, takes the greeting, sends the mode and antennas, reports Idle, then passes on
        ''' what the reader sends. A lost or refused connection is tried again every 2 s.
        ''' </summary>
        Protected Overrides Sub ThreadMain()
            While Not ShutdownEvent.WaitOne(0)
                Dim Reader As LineConnection = Nothing
                Try
                    Reader = New LineConnection(mAddress, DefaultPort)
                    Dim Greeting = ""
                    While Greeting = ""
                        If ShutdownEvent.WaitOne(0) Then Exit Try
                        Greeting = Reader.ReadLine(500)
                    End While
                    mActivationKey = Greeting
                    SyncLock mAntennas
                        mReader = Reader
                        If mModeLine IsNot Nothing Then Reader.SendLine(mModeLine)
                        For Each Line In mAntennas.Values
                            Reader.SendLine(Line)
                        Next
                    End SyncLock
                    RaiseEvent ConnectionStatusChanged(True)
                    SetState(CtrlState.Idle)
                    While Not ShutdownEvent.WaitOne(0)
                        Dim Line = Reader.ReadLine(500)
                        SyncLock mAntennas
                            HandleLine(Line)
                        End SyncLock
                    End While
                Catch ex As Exception
                    If mReader IsNot Nothing Then
                        mReader = Nothing
                        mState = CtrlState.Initializing
                        RaiseEvent ConnectionStatusChanged(False)
                    End If
                    ShutdownEvent.WaitOne(2000)
                Finally
                    If Reader IsNot Nothing Then Reader.Close()
                End Try
            End While
            mReader = Nothing
            mState = CtrlState.Stopped
        End Sub
    End Class

End Namespace
