Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Xml.Linq
Imports NorthernApex.GalaxyTrack.Customer.Core

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A TcpListener on 127.0.0.1 standing in for the board or the reader: it greets each new connection
''' with Greeting, if any, counts the open ones and keeps every line it receives.
''' </summary>
Public Class FakeDevice
    Implements IDisposable
    ''' <summary>
    ''' Port 0 asks the OS for any free loopback port; the Port property reads back the one chosen,
    ''' which is why Station configures the manager from Board.Port and Reader.Port rather than
    ''' fixed numbers.
    ''' </summary>
    Private ReadOnly mListener As New TcpListener(IPAddress.Loopback, 0)
    ''' <summary>
    ''' Shared by every per-connection reader thread and by Lines(), so every access goes through
    ''' SyncLock on this list.
    ''' </summary>
    Private ReadOnly mLines As New List(Of String)
    ''' <summary>
    ''' Replaced on each accept, so Send writes only to the most recently accepted connection.
    ''' </summary>
    Private mWriter As StreamWriter
    ''' <summary>
    ''' Read when each connection is accepted, not when the device is built, so changing it affects
    ''' only later connections; the startup-watchdog test relies on this for the reconnect.
    ''' </summary>
    Public Greeting As String
    ''' <summary>
    ''' Raised by the accept thread and lowered by reader threads while tests poll it, hence the
    ''' Interlocked calls; a connection counts until its reader sees the stream end.
    ''' </summary>
    Public Connections As Integer

    Public Sub New(Optional Greeting As String = Nothing)
        Me.Greeting = Greeting
        ' Started before the accept thread so AcceptTcpClient can run and Port is valid as soon as
        ' the constructor returns.
        mListener.Start()
        Dim Accept As New Thread(
            Sub()
                ' Dispose stops the listener, which makes the blocked AcceptTcpClient throw a
                ' SocketException; catching it ends this loop and the thread quietly.
                Try
                    Do
                        Dim Client = mListener.AcceptTcpClient()
                        Interlocked.Increment(Connections)
                        ' AutoFlush makes each WriteLine reach the client at once; without it the
                        ' greeting and Send lines could sit in the buffer and the manager would
                        ' never see them.
                        mWriter = New StreamWriter(Client.GetStream()) With {.AutoFlush = True}
                        If Me.Greeting IsNot Nothing Then mWriter.WriteLine(Me.Greeting)
                        ' One background reader per connection, so lines from a client that
                        ' reconnects are added to the same list as its earlier ones.
                        Dim Reader As New Thread(
                            Sub()
                                Dim Input As New StreamReader(Client.GetStream())
                                Do
                                    Dim Line = Input.ReadLine()
                                    ' ReadLine returns Nothing once the client closes its side,
                                    ' which ends the loop and lowers Connections.
                                    If Line Is Nothing Then Exit Do
                                    SyncLock mLines
                                        mLines.Add(Line)
                                    End SyncLock
                                Loop
                                Interlocked.Decrement(Connections)
                            End Sub) With {.IsBackground = True}
                        Reader.Start()
                    Loop
                Catch ex As SocketException
                End Try
            End Sub) With {.IsBackground = True}
        Accept.Start()
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(mListener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Public Function Lines() As List(Of String)
        SyncLock mLines
            ' Returns a copy so callers can index and enumerate it while reader threads keep
            ' adding lines.
            Return mLines.ToList()
        End SyncLock
    End Function

    Public Sub Send(Line As String)
        mWriter.WriteLine(Line)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stopping the listener ends the accept loop through the exception caught above.
        mListener.Stop()
    End Sub

    ''' <summary>
    ''' Waits up to Timeout_ms for Condition to hold.
    ''' </summary>
    Public Shared Function WaitUntil(Condition As Func(Of Boolean), Optional Timeout_ms As Integer = 10000) As Boolean
        ' Polls every 50 ms; the condition is tested before any sleep, so one that already holds
        ' returns True at once, and with the default 10000 ms a never-true condition gives up
        ' after roughly 200 polls.
        Dim Watch = Stopwatch.StartNew()
        While Not Condition()
            If Watch.ElapsedMilliseconds > Timeout_ms Then Return False
            Thread.Sleep(50)
        End While
        Return True
    End Function
End Class

''' <summary>
''' A SystemManager started as the service starts it, on a fake board, a fake reader that greets
''' with ActivationKey, and the tests' own core data file.
''' </summary>
Public Class Station
    Inherits SystemManager
    Implements IDisposable
    ''' <summary>
    ''' The core data file and the store file both sit in the folder of the assembly that holds App.
    ''' </summary>
    Private Shared ReadOnly Folder As String = Path.GetDirectoryName(GetType(App).Assembly.Location)
    ''' <summary>
    ''' Each ActivationKey matches a greeting the tests give the fake reader; a key such as NOBODY
    ''' matches no station.
    ''' </summary>
    Private Shared ReadOnly CoreData As XElement =
        <Core>
            <Station ActivationKey="WALK-T" Name="Test Walk" QuickScanInterval="1" IdleInterval="1"
                MusterScanInterval="1" LeftStationInterval="2" LogToCoreInterval="1">
                <Antenna Id="1" Number="1" Portal="Enter" TxPower="30" RxSensitivity="-70"/>
                <Antenna Id="2" Number="2" Portal="Exit" TxPower="30" RxSensitivity="-70"/>
            </Station>
            <Station ActivationKey="DRIVE-T" Name="Test Drive" QuickScanInterval="1" IdleInterval="1"
                MusterScanInterval="1" LeftStationInterval="2" LogToCoreInterval="1">
                <Antenna Id="3" Number="1" Portal="Lane 1" TxPower="30" RxSensitivity="-70"/>
                <Antenna Id="4" Number="2" Portal="Lane 1" TxPower="30" RxSensitivity="-70"/>
                <Antenna Id="5" Number="3" Portal="Lane 2" TxPower="30" RxSensitivity="-70"/>
                <Antenna Id="6" Number="4" Portal="Lane 2" TxPower="30" RxSensitivity="-70"/>
            </Station>
            <Station ActivationKey="MUSTER-T" Name="Test Muster Point" QuickScanInterval="1" IdleInterval="1"
                MusterScanInterval="1" LeftStationInterval="2" LogToCoreInterval="1">
                <Antenna Id="7" Number="1" Portal="Point" TxPower="30" RxSensitivity="-70"/>
            </Station>
            <Person EPC="E28011700000020A1B2C3D01" FirstName="Ada" LastName="Lovelace"/>
        </Core>
    ''' <summary>
    ''' Built during field initialisation, before the constructor body, so its port is known when
    ''' the configuration is set.
    ''' </summary>
    Public ReadOnly Board As New FakeDevice()
    Public ReadOnly Reader As FakeDevice
    Private ReadOnly mStoreStart As Integer

    Public Sub New(ActivationKey As String)
        ' Rewritten for every Station, so each run starts from this same core data.
        CoreData.Save(Path.Combine(Folder, "netTcp_CoreMain.xml"))
        ' The store file outlives each Station, so the line count taken here lets Stored skip
        ' everything written by earlier tests.
        mStoreStart = Store().Length
        ' The reader sends ActivationKey as its greeting on every connection; Nothing means no
        ' greeting at all.
        Reader = New FakeDevice(ActivationKey)
        App.Configuration.UserG400 = True
        App.Configuration.G400IPPort = Board.Port
        App.Configuration.Impinj_Reader_Address = "127.0.0.1:" & Reader.Port
        ' Both are cleared before Start so that nothing left from an earlier station is reused,
        ' and so ExpireReaderStartup waits for the timer this Start creates.
        mCoreCtrl = Nothing
        mReaderStartupTimer = Nothing
        Start()
    End Sub

    ''' <summary>
    ''' These three properties expose the manager's protected state so tests can poll it.
    ''' </summary>
    Public ReadOnly Property State As RunState
        Get
            Return mCurState
        End Get
    End Property

    Public ReadOnly Property IsReaderConnected As Boolean
        Get
            Return ReaderIsConnected
        End Get
    End Property

    Public ReadOnly Property ReaderState As LLRPControl_New.CtrlState
        Get
            Return ReaderCtrlState
        End Get
    End Property

    ''' <summary>
    ''' Lets the reader's 45 s startup watchdog expire now.
    ''' </summary>
    Public Sub ExpireReaderStartup()
        FakeDevice.WaitUntil(Function() mReaderStartupTimer IsNot Nothing)
        ' Due time 0 with period Infinite fires the timer's callback once, immediately, and never
        ' again.
        mReaderStartupTimer.Change(0, Timeout.Infinite)
    End Sub

    Private Shared Function Store() As String()
        Dim StoreFile = Path.Combine(Folder, "netTcp_CoreMain.store.txt")
        ' A missing store file gives an empty array, so mStoreStart is 0 on a first run.
        Return If(File.Exists(StoreFile), File.ReadAllLines(StoreFile), {})
    End Function

    ''' <summary>
    ''' What the core stored since this station started: observations, or status lines.
    ''' </summary>
    Public Function Stored(Optional Kind As String = "OBSERVATION") As List(Of String)
        ' Kind is a substring match anywhere in a line, so Stored("STATUS") finds status lines and
        ' the default finds observations.
        Return Store().Skip(mStoreStart).Where(Function(L) L.Contains(Kind)).ToList()
    End Function

    Public Function WaitForRunning() As Boolean
        Return FakeDevice.WaitUntil(Function() State = RunState.Running)
    End Function

    ''' <summary>
    ''' Types a read at the reader: antenna, EPC and a TID.
    ''' </summary>
    Public Sub Read(Antenna As Integer, EPC As String)
        ' For example, Read(1, Ada) sends "1 E28011700000020A1B2C3D01 E2003412"; the fixed TID
        ' shows up as TID=E2003412 in stored observations.
        Reader.Send(Antenna & " " & EPC & " E2003412")
    End Sub

    Public Function WaitForStored(Count As Integer) As List(Of String)
        ' The wait's result is ignored; after up to 10 s whatever is stored is returned, so a
        ' timeout surfaces in the caller's count or index asserts.
        FakeDevice.WaitUntil(Function() Stored().Count >= Count)
        Return Stored()
    End Function

    ''' <summary>
    ''' Waits for the board to be told Output's State, given as in the packet: "On", "FlashOn"...
    ''' </summary>
    Public Function WaitForBoard(Output As Integer, State As String, Optional Timeout_ms As Integer = 10000) As Boolean
        ' Output 2 with "On" gives Output="2" State="On"; a substring match still finds lines with
        ' OnTime or Count attributes, but not State="FlashOn".
        Dim Packet = String.Format("Output=""{0}"" State=""{1}""", Output, State)
        ' Searches every line the board has received, including ones sent before this call.
        Return FakeDevice.WaitUntil(Function() Board.Lines().Any(Function(L) L.Contains(Packet)), Timeout_ms)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The manager is shut down first so it stops while both fake devices are still listening.
        ShutdownWithWait(-1)
        Board.Dispose()
        Reader.Dispose()
    End Sub
End Class
