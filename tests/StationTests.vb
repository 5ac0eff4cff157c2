Imports Xunit

Public Class StationTests
    Private Const Ada As String = "E28011700000020A1B2C3D01"
    ''' <summary>
    ''' Only Ada is a Person in the core data; Bob's reads are still expected to be stored.
    ''' </summary>
    Private Const Bob As String = "E28011700000020A1B2C3D02"

    <Fact>
    Public Sub UnknownActivationKeyStaysUnauthenticatedWithNoObservations()
        Using Stn As New Station("NOBODY")
            ' A STATUS line in the store shows the station has reported before any read is sent.
            Assert.True(FakeDevice.WaitUntil(Function() Stn.Stored("STATUS").Count > 0))
            Stn.Read(1, Ada)
            ' The second of waiting gives the read time to be handled; an unauthenticated station
            ' is expected to stay in Startup, store nothing and never send START.
            Threading.Thread.Sleep(1000)
            Assert.Equal(SystemManager.RunState.Startup, Stn.State)
            Assert.Empty(Stn.Stored())
            Assert.DoesNotContain(Stn.Reader.Lines(), Function(L) L.StartsWith("START"))
        End Using
    End Sub

    <Fact>
    Public Sub ReadsBecomeObservationsByTheDuplicateAndLeftStationRules()
        Using Stn As New Station("WALK-T")
            Assert.True(Stn.WaitForRunning())
            Assert.Contains("ANTENNA 2 ON 30 -70", Stn.Reader.Lines())
            Assert.Contains("START CONTINUOUS", Stn.Reader.Lines())
            ' Ada's second read at once and the "ABCD" read are both expected to be dropped,
            ' leaving exactly two observations.
            Stn.Read(1, Ada)
            Stn.Read(1, Ada)
            Stn.Read(1, "ABCD")
            Stn.Read(2, Bob)
            Dim Stored = Stn.WaitForStored(2)
            Assert.Equal(2, Stored.Count)
            Assert.Contains("OBSERVATION PortalCreepRead Station=""Test Walk"" Portal=""Enter"" Antenna=1 EPC=" & Ada & " TID=E2003412", Stored(0))
            Assert.Contains("Portal=""Exit"" Antenna=2 EPC=" & Bob, Stored(1))

            ' After 1.2 s the same read is expected as a PortalRead rather than the first read's
            ' PortalCreepRead.
            Threading.Thread.Sleep(1200)
            Stn.Read(1, Ada)
            Assert.Contains("OBSERVATION PortalRead Station=""Test Walk"" Portal=""Enter""", Stn.WaitForStored(3)(2))

            ' After 4 s, well past LeftStationInterval, Ada's read is again expected as a
            ' PortalCreepRead.
            Threading.Thread.Sleep(4000)
            Stn.Read(1, Ada)
            Assert.Contains("OBSERVATION PortalCreepRead", Stn.WaitForStored(4)(3))
        End Using
    End Sub

    <Fact>
    Public Sub WalkThroughLightsAndBlinkDifferFromOtherStations()
        Using Stn As New Station("WALK-T")
            Assert.True(Stn.WaitForRunning())
            Assert.True(Stn.WaitForBoard(0, "On"))
            Assert.True(Stn.WaitForBoard(3, "On"))
            ' Taken so the blink check below looks only at lines sent after the read.
            Dim Before = Stn.Board.Lines().Count
            Stn.Read(1, Ada)
            Assert.True(Stn.WaitForBoard(0, "FlashOn"))
            ' The blink is expected as three lines: output 0 flashing three times at 250/250,
            ' output 1 once at 500/500, then output 0 steady on.
            Assert.True(FakeDevice.WaitUntil(Function() Stn.Board.Lines().Count >= Before + 3, 3000))
            Dim Blink = Stn.Board.Lines().Skip(Before).ToList()
            Assert.Contains("Output=""0"" State=""FlashOn"" OnTime=""250"" OffTime=""250"" Count=""3""", Blink(0))
            Assert.Contains("Output=""1"" State=""FlashOn"" OnTime=""500"" OffTime=""500"" Count=""1""", Blink(1))
            Assert.Contains("Output=""0"" State=""On""", Blink(2))
        End Using
        Using Stn As New Station("MUSTER-T")
            Assert.True(Stn.WaitForRunning())
            Assert.True(FakeDevice.WaitUntil(Function() Stn.Reader.Lines().Contains("START QUICKSCAN 1000 1000")))
            Assert.True(FakeDevice.WaitUntil(Function() Stn.Board.Lines().Count >= 6))
            Dim Lights = Stn.Board.Lines()
            Assert.Contains("Output=""2"" State=""Off""", Lights(3))
            Assert.Contains("Output=""1"" State=""Off""", Lights(4))
            Assert.Contains("Output=""0"" State=""On""", Lights(5))
            Assert.DoesNotContain(Stn.Board.Lines(), Function(L) L.Contains("Output=""3"""))
        End Using
    End Sub

    <Fact>
    Public Sub DriveStackLightsShowRunningFaultAndAGreenLane()
        ' Set before the Station so the manager starts with a 1000 ms value.
        App.Configuration.GreenStackReset = 1000
        Using Stn As New Station("DRIVE-T")
            Assert.True(Stn.WaitForRunning())
            Assert.True(Stn.WaitForBoard(4, "On"))
            Assert.True(Stn.WaitForBoard(7, "On"))

            ' Antenna 2 is on Lane 1, and the read is expected to turn output 3 on.
            Stn.Read(2, Ada)
            Assert.True(Stn.WaitForBoard(3, "On"))
            ' Bob's antenna-1 read on Lane 1 is expected to be dropped while output 3 is on, so
            ' only Ada's read and Bob's Lane 2 read are stored.
            Stn.Read(1, Bob)
            Stn.Read(3, Bob)
            Dim Stored = Stn.WaitForStored(2)
            Assert.Equal(2, Stored.Count)
            Assert.Contains("Portal=""Lane 1"" Antenna=2", Stored(0))
            Assert.Contains("Portal=""Lane 2"" Antenna=3", Stored(1))
            ' Output 3 is expected to go off again; Bob's next Lane 1 read is then stored.
            Assert.True(Stn.WaitForBoard(3, "Off"))
            Stn.Read(1, Bob)
            Assert.Contains("Portal=""Lane 1"" Antenna=1", Stn.WaitForStored(3)(2))

            ' A FAULT line from the reader is expected to light outputs 5 and 8 and put the
            ' manager into Fault.
            Stn.Reader.Send("FAULT")
            Assert.True(Stn.WaitForBoard(5, "On"))
            Assert.True(Stn.WaitForBoard(8, "On"))
            Assert.Equal(SystemManager.RunState.Fault, Stn.State)
        End Using
    End Sub
End Class
