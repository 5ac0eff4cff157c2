Imports Xunit

Public Class ServiceTests
    ''' <summary>
    ''' Exposes the protected start, stop and manager members so a test can run the service
    ''' lifecycle directly.
    ''' </summary>
    Private Class Service
        Inherits SvcMain

        Public Sub StartService()
            OnStart(Nothing)
        End Sub

        Public Sub StopService()
            OnStop()
        End Sub

        Public ReadOnly Property Manager As SystemManager
            Get
                Return mSysMgr
            End Get
        End Property
    End Class

    <Fact>
    Public Sub HostServerAddressIsSavedInTheSettingsFile()
        Dim Manager As New SystemManager()
        Dim Saved = Manager.HostServerIPAdrs
        Manager.HostServerIPAdrs = "core.test"
        ' App.Read() reloads settings from the file, so a matching value shows the setter saved
        ' it; the old value is then written back.
        Assert.Equal("core.test", App.Read().HostServerIPAdrs)
        Manager.HostServerIPAdrs = Saved
    End Sub

    <Fact>
    Public Sub OnStartRunsTheManagerAndOnStopStopsItWithTheLightsOff()
        Using Board As New FakeDevice(), Reader As New FakeDevice("NOBODY")
            App.Configuration.UserG400 = True
            App.Configuration.G400IPPort = Board.Port
            App.Configuration.Impinj_Reader_Address = "127.0.0.1:" & Reader.Port
            ' Cleared through the type name as Station does, so no core control from an earlier
            ' test is reused.
            SystemManager.mCoreCtrl = Nothing
            Dim Svc As New Service()
            Svc.StartService()
            ' Three board lines mark startup as done; the first is expected to set output 2
            ' flashing at 500/500.
            Assert.True(FakeDevice.WaitUntil(Function() Board.Lines().Count >= 3))
            Assert.True(Svc.Manager.IsRunning)
            Assert.Contains("Output=""2"" State=""FlashOn"" OnTime=""500"" OffTime=""500""", Board.Lines()(0))

            Svc.StopService()
            Assert.False(Svc.Manager.IsRunning)
            ' Output 8 is awaited as the sign that the shutdown lines have arrived.
            Assert.True(FakeDevice.WaitUntil(Function() Board.Lines().Any(Function(L) L.Contains("Output=""8"" State=""Off"""))))
            ' Skipping the three startup lines keeps their states out of the check; joining them
            ' lets Contains search them all at once.
            Dim Shutdown = String.Join(vbLf, Board.Lines().Skip(3))
            ' Every output from 0 to 8 must be turned off on stop.
            For Each Output In {0, 1, 2, 3, 4, 5, 6, 7, 8}
                Assert.Contains(String.Format("Output=""{0}"" State=""Off""", Output), Shutdown)
            Next
        End Using
    End Sub
End Class
