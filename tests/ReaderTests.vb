Imports Xunit
Imports NorthernApex.GalaxyTrack.Customer.Core

Public Class ReaderTests
    <Fact>
    Public Sub ReaderGetsTheConfiguredModeAndReportsIdle()
        ' Restored in the Finally below so later tests see "Unknown" again even when an assert
        ' fails.
        App.Configuration.RFID_ReaderMode = "DenseReader_M8"
        App.Configuration.RFID_SearchMode = "Dual_Target"
        App.Configuration.RFID_Session = "Session 9"
        Try
            Using Stn As New Station("NOBODY")
                Assert.True(FakeDevice.WaitUntil(Function() Stn.ReaderState = LLRPControl_New.CtrlState.Idle))
                Assert.True(Stn.IsReaderConnected)
                ' The reader mode and search mode are expected to pass through unchanged, yet the
                ' session is expected as Session1 even though "Session 9" was configured.
                Assert.Equal("MODE DenseReader_M8 Dual_Target Session1", Stn.Reader.Lines()(0))
            End Using
        Finally
            App.Configuration.RFID_ReaderMode = "Unknown"
            App.Configuration.RFID_SearchMode = "Unknown"
            App.Configuration.RFID_Session = "Unknown"
        End Try
        ' With every setting "Unknown", the first command sent to the reader is expected to carry
        ' AutoSet, Single_Target and Session1.
        Using Stn As New Station("NOBODY")
            Assert.True(FakeDevice.WaitUntil(Function() Stn.Reader.Lines().Count > 0))
            Assert.Equal("MODE AutoSet Single_Target Session1", Stn.Reader.Lines()(0))
        End Using
    End Sub

    <Fact>
    Public Sub StartupWatchdogShowsFaultThenRestartsReaderAndBoard()
        Using Stn As New Station(Nothing)
            ' With no greeting the station never gets a key, so its startup watchdog is left
            ' pending.
            Assert.True(FakeDevice.WaitUntil(Function() Stn.Reader.Connections = 1))
            ' Set before the watchdog fires, so the reconnection that follows is greeted with a
            ' valid key.
            Stn.Reader.Greeting = "WALK-T"
            Stn.ExpireReaderStartup()
            Assert.True(Stn.WaitForBoard(2, "On"))
            Assert.True(Stn.WaitForRunning())
            ' Counts of exactly 1 show each fake device holds a single open connection once the
            ' restart is over.
            Assert.True(FakeDevice.WaitUntil(Function() Stn.Board.Connections = 1 AndAlso Stn.Reader.Connections = 1))
        End Using
    End Sub
End Class
