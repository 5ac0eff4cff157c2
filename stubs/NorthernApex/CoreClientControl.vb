' Stand-in for the maker's core client (NorthernApex.GalaxyTrack.Customer.Core), which cannot be had,
' and for the core server behind it: the server's records are the data file <endpoint>.xml in the
' program's folder (stations by activation key with their antennas, and people), and it appends every
' observation and station status to <endpoint>.store.txt beside it. A missing data file is a core
' that cannot be reached.
Imports System.IO
Imports System.Xml.Linq
Imports NorthernApex.GalaxyTrack.TagStructure

Namespace GalaxyTrack.Customer.Core

    Public Class CoreAuthResponse
        Public IsError As Boolean
        Public ErrMsg As String
        Public AuthToken As String
        Public Antennas As String
        Public RFID_QuickScanInterval As Integer
        Public RFID_IdleInterval As Integer
        Public RFID_MusterScanInterval As Integer
        Public RFID_LeftStationInterval As Integer
        Public RFID_LogToCoreInterval As Integer
    End Class

    Public Class AntennaMaster
        Public IsError As Boolean
        Public RFIDAntenna As Integer
        Public StationName As String
        Public PortalName As String
        Public TxPower As Double
        Public RxSensitivity As Integer
    End Class

    Public Class Person
        Public FirstName As String
        Public LastName As String
    End Class

    Public Class PeopleListResponse
        Public People As List(Of Person)
    End Class

    Public Class Observation
        Public Enum ObservationType
            PortalRead
            PortalCreepRead
            PortalError
        End Enum

        Public ObservationTime As DateTime
        Public TagId As EPC
        Public SerializedTID As String
        Public Antenna As Integer
        Public Portal As Integer
        Public StationName As String
        Public ObsType As ObservationType
        Public UserId As String
        Public ErrorCode As Integer
        Public Code1 As String
    End Class

    ''' <summary>
    ''' An antenna configuration as the core hands it out.
    ''' </summary>
    Public Class AntennaConfig
    End Class

    Public Class CoreClientControl
        Inherits Threading.ThreadManager

        Public Event AuthenticationChanged(sender As Object, AuthReply As CoreAuthResponse)
        Public Event ConnectionStatusChanged(sender As Object, IsConnected As Boolean)

        Private ReadOnly mDataFile As String
        Private ReadOnly mStoreFile As String
        Private ReadOnly mActivationKey As String

        Public Sub New(EndpointName As String, ActivationKey As String)
            Dim Folder = Path.GetDirectoryName(GetType(CoreClientControl).Assembly.Location)
            mDataFile = Path.Combine(Folder, EndpointName & ".xml")
            mStoreFile = Path.Combine(Folder, EndpointName & ".store.txt")
            mActivationKey = ActivationKey
        End Sub

        ''' <summary>
        ''' Authenticates on each (re)connection; checks the core every 2 s.
        ''' </summary>
        Protected Overrides Sub ThreadMain()
            Dim WasReachable As Boolean? = Nothing
            Do
                Dim Reachable = File.Exists(mDataFile)
                If Not Reachable.Equals(WasReachable) Then
                    If Reachable Then RaiseEvent AuthenticationChanged(Me, Authenticate())
                    RaiseEvent ConnectionStatusChanged(Me, Reachable)
                End If
                WasReachable = Reachable
            Loop Until ShutdownEvent.WaitOne(2000)
        End Sub

        Private Function Data() As XElement
            Return XElement.Load(mDataFile)
        End Function

        Private Function Authenticate() As CoreAuthResponse
            Dim Station = Data().<Station>.FirstOrDefault(Function(S) S.@ActivationKey = mActivationKey)
            If Station Is Nothing Then
                Return New CoreAuthResponse With {.IsError = True, .ErrMsg = "Unknown activation key: " & mActivationKey}
            End If
            Return New CoreAuthResponse With {
                .AuthToken = Guid.NewGuid().ToString(),
                .Antennas = String.Join(",", Station.<Antenna>.Select(Function(A) A.@Id)),
                .RFID_QuickScanInterval = CInt(Station.@QuickScanInterval),
                .RFID_IdleInterval = CInt(Station.@IdleInterval),
                .RFID_MusterScanInterval = CInt(Station.@MusterScanInterval),
                .RFID_LeftStationInterval = CInt(Station.@LeftStationInterval),
                .RFID_LogToCoreInterval = CInt(Station.@LogToCoreInterval)}
        End Function

        ''' <summary>
        ''' Always sets Antenna: IsError when the core holds no antenna with that Id.
        ''' </summary>
        Public Sub GetAntennaMaster(Id As Integer, ByRef Antenna As AntennaMaster)
            Dim Found = Data().<Station>.<Antenna>.FirstOrDefault(Function(A) CInt(A.@Id) = Id)
            If Found Is Nothing Then
                Antenna = New AntennaMaster With {.IsError = True}
            Else
                Antenna = New AntennaMaster With {
                    .RFIDAntenna = CInt(Found.@Number), .StationName = Found.Parent.@Name, .PortalName = Found.@Portal,
                    .TxPower = CDbl(Found.@TxPower), .RxSensitivity = CInt(Found.@RxSensitivity)}
            End If
        End Sub

        Public Sub GetEmployeeByEPC(EPC As String, ByRef People As PeopleListResponse)
            People = New PeopleListResponse With {.People = Data().<Person>.
                Where(Function(P) String.Equals(P.@EPC, EPC, StringComparison.OrdinalIgnoreCase)).
                Select(Function(P) New Person With {.FirstName = P.@FirstName, .LastName = P.@LastName}).ToList()}
        End Sub

        ''' <summary>
        ''' True once the observation is stored.
        ''' </summary>
        Public Function LogObservation(Obs As Observation) As Boolean
            Return Store(Obs.ObservationTime, String.Format("OBSERVATION {0} Station=""{1}"" Portal=""{2}"" Antenna={3} EPC={4} TID={5} Error={6}",
                                       Obs.ObsType, Obs.StationName, Obs.Code1, Obs.Antenna, Obs.TagId.GetHexStringFull(), Obs.SerializedTID, Obs.ErrorCode))
        End Function

        Public Sub SetStationStatus(Running As Boolean, ReaderRunning As Boolean)
            Store(DateTime.Now, String.Format("STATUS Key={0} Running={1} ReaderRunning={2}", mActivationKey, Running, ReaderRunning))
        End Sub

        Private Function Store(Time As DateTime, Line As String) As Boolean
            Try
                If Not File.Exists(mDataFile) Then Return False
                SyncLock Me
                    File.AppendAllText(mStoreFile, String.Format("{0:yyyy-MM-dd HH:mm:ss.fff} {1}{2}", Time, Line, Environment.NewLine))
                End SyncLock
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function
    End Class

End Namespace
