''' <summary>
''' Tests of VoiceVideo playlist playback against the QuartzTypeLib stub, so the WAVE files from
''' MakeWav set each item's duration by their length. Every Action event is recorded in order and
''' PositionChanged events are counted; both may arrive from the player's polling thread, so the
''' list is locked and the counter is raised with Interlocked. Each test gets a fresh player, which
''' Dispose ends. Graph reaches the private _FilterGraph2 field by reflection, so renaming that
''' field breaks the tests that use it.
''' </summary>
Public Class VoiceVideoTests
    Implements IDisposable
    Private ReadOnly Player As New VoiceVideo
    Private ReadOnly Actions As New List(Of VoiceVideo.ngActionType)
    Private Positions As Integer

    Public Sub New()
        AddHandler Player.Action, AddressOf OnAction
        AddHandler Player.PositionChanged, Sub() Interlocked.Increment(Positions)
    End Sub

    Private Sub OnAction(ByVal actionType As VoiceVideo.ngActionType)
        ' The lock keeps adds from the polling thread and the test thread from corrupting the
        ' list.
        SyncLock Actions
            Actions.Add(actionType)
        End SyncLock
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Player.Dispose()
    End Sub

    ''' <summary>
    ''' The filter graph that the player holds, where a job's result lies only there.
    ''' </summary>
    Private Function Graph() As FilgraphManagerClass
        Return GetType(VoiceVideo).GetField("_FilterGraph2", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Player)
    End Function

    <Fact>
    Public Sub PlaysTheListInOrderAndFinishesWithoutLoop()
        Player.PlayLoop = False
        Player.Items.Add(New VoiceVideoFile(MakeWav("one.wav", 1), 100))
        Player.Items.Add(New VoiceVideoFile(MakeWav("two.wav", 1), 100))
        Assert.True(Player.PlayStart())
        Assert.Equal(0, Player.CurrentPlayIndex)
        Assert.True(Player.ISPlaying)
        ' Two 1-second files: the index moves to 1 when the first ends.
        Assert.True(WaitFor(Function() Player.CurrentPlayIndex = 1, 3))
        Assert.True(WaitFor(Function() Actions.Contains(VoiceVideo.ngActionType.Finished), 3))
        Assert.False(Player.ISPlaying)
        Assert.Equal(-1, Player.CurrentPlayIndex)
        ' Each item raises PlayStart; at the end of the list without loop the player raises
        ' PlayStop and then Finished, and the index goes to -1.
        Assert.Equal("PlayStart PlayStart PlayStop Finished", String.Join(" ", Actions))
        Assert.True(Positions > 0)
    End Sub

    <Fact>
    Public Sub LoopStartsTheListAgain()
        ' PlayLoop is left at its default, which this test expects to loop.
        Player.Items.Add(New VoiceVideoFile(MakeWav("short.wav", 0.3), 100))
        Assert.True(Player.PlayStart())
        ' A second action within 3 s of a 0.3-second file means the list began again, back at
        ' index 0.
        Assert.True(WaitFor(Function() Actions.Count >= 2, 3))
        Assert.Equal(0, Player.CurrentPlayIndex)
        Assert.True(Player.ISPlaying)
    End Sub

    <Fact>
    Public Sub StopAndDisposeEndPlayback()
        Player.Items.Add(New VoiceVideoFile(MakeWav("stop.wav", 2), 100))
        Assert.True(Player.PlayStart())
        Thread.Sleep(100)
        Assert.True(Player.PlayStop())
        Assert.False(Player.ISPlaying)
        Assert.Equal(-1, Player.CurrentPlayIndex)
        Assert.True(Player.PlayStart())
        ' The first start's poll thread, asleep through the stop and this start, ends: one thread polls.
        Positions = 0
        WaitFor(Function() False, 1.2)
        Assert.InRange(Positions, 1, 3)
        Player.Dispose()
        Assert.False(Player.ISPlaying)
        ' Dispose raises PlayStop just as the explicit stop does.
        Assert.Equal("PlayStart PlayStop PlayStart PlayStop", String.Join(" ", Actions))
    End Sub

    <Fact>
    Public Sub PauseHoldsThePositionAndResumeGoesOn()
        Player.Items.Add(New VoiceVideoFile(MakeWav("pause.wav", 2), 100))
        Player.PlayStart()
        Thread.Sleep(200)
        Assert.True(Player.PlayPause())
        Assert.True(Player.ISPause)
        Dim held As Long = Player.CurrentPosition
        Thread.Sleep(300)
        ' While paused the stub's clock is stopped, so the position does not move.
        Assert.Equal(held, Player.CurrentPosition)
        Assert.True(Player.PlayPause())
        Assert.False(Player.ISPause)
        Thread.Sleep(300)
        Assert.True(Player.CurrentPosition > held)
        ' PlayPause toggles: the second call resumes and raises PlayStart, not a separate resume
        ' action.
        Assert.Equal("PlayStart Pause PlayStart", String.Join(" ", Actions))
        Player.PlayPause()
        ' Both PlayStart and PlayStop must clear the paused state.
        Player.PlayStart()
        Assert.False(Player.ISPause)
        Player.PlayPause()
        Player.PlayStop()
        Assert.False(Player.ISPause)
    End Sub

    <Fact>
    Public Sub PlayNextMovesOnAndWrapsOnlyWithLoop()
        Player.PlayLoop = False
        ' With an empty list there is nothing to move to, so the result is False.
        Assert.False(Player.PlayNext())
        Player.Items.Add(New VoiceVideoFile(MakeWav("next1.wav", 2), 100))
        Player.Items.Add(New VoiceVideoFile(MakeWav("next2.wav", 2), 100))
        Player.PlayStart()
        Assert.True(Player.PlayNext())
        Assert.Equal(1, Player.CurrentPlayIndex)
        ' At the last item without loop there is no next item.
        Assert.False(Player.PlayNext())
        Player.PlayLoop = True
        ' With loop on, the last index wraps to 0.
        Player.CurrentPlayIndex = 1
        Assert.True(Player.PlayNext())
        Assert.Equal(0, Player.CurrentPlayIndex)
    End Sub

    <Fact>
    Public Sub SeeksInSecondsAndRoundTripsThePosition()
        Player.Items.Add(New VoiceVideoFile(MakeWav("seek.wav", 2), 100))
        ' Duration is 0 before any file has been rendered.
        Assert.Equal(0L, Player.Duration)
        Player.PlayStart()
        ' Pausing stops the stub's clock, so the positions below compare exactly.
        Player.PlayPause()
        ' The 2-second file gives a stub duration of 16000 / 8000 = 2.0 s, which the player
        ' reports as 2 * 4260 = 8520.
        Assert.Equal(2 * 4260, Player.Duration)
        Dim start As Long = Player.CurrentPosition
        Assert.True(Player.Foreward(1))
        Assert.Equal(start + 4260, Player.CurrentPosition)
        Assert.True(Player.Backward(1))
        Assert.Equal(start, Player.CurrentPosition)
        ' Half of 8520 is 4260, and it must read back unchanged.
        Player.CurrentPosition = Player.Duration \ 2
        Assert.Equal(Player.Duration \ 2, Player.CurrentPosition)
        Assert.True(Player.ISPlaying)
    End Sub

    <Fact>
    Public Sub ItemVolumeMuteAndUnMuteReachTheGraph()
        Player.Items.Add(New VoiceVideoFile(MakeWav("volume.wav", 5), 60))
        Player.PlayStart()
        ' Item volume 60 reaches the graph as -4000 when playback starts; with 30 giving -7000,
        ' these figures step 100 graph units per volume unit.
        Assert.Equal(-4000, Graph().Volume)
        Player.Volume = 60
        Player.Mute()
        Assert.Equal(-5000, Graph().Volume)
        Player.UnMute()
        Assert.Equal(-4000, Graph().Volume)
        Player.Volume = 30
        Assert.Equal(-7000, Graph().Volume)
    End Sub

    <Fact>
    Public Sub VideoGoesIntoTheOwnerWindow()
        Using owner As New Panel
            ' Reading Handle creates the panel's window, so the player gets a real number to pass
            ' on.
            Player.OwnerHandle = owner.Handle.ToInt32()
            Player.Items.Add(New VoiceVideoFile(MakeWav("video.wav", 2), 100))
            Assert.True(Player.PlayStart())
            Assert.Equal(Player.OwnerHandle, Graph().Owner)
            Assert.Equal(Player.OwnerHandle, Graph().MessageDrain)
        End Using
    End Sub

    <Fact>
    Public Sub EmptyListAndMissingFileDoNotPlay()
        Assert.False(Player.PlayStart())
        ' A missing file must make PlayStart return False and leave the player stopped.
        Player.Items.Add(New VoiceVideoFile(Path.Combine(Path.GetTempPath(), "no-such-file.wav"), 100))
        Assert.False(Player.PlayStart())
        Assert.False(Player.ISPlaying)
    End Sub

    <Fact>
    Public Sub FileThatCannotBeRenderedIsSkipped()
        Dim notWave As String = MakeWav("not-wave.wav", 1)
        ' The content is overwritten so the RIFF check fails and the stub's RenderFile throws.
        File.WriteAllText(notWave, "not a wave file")
        Player.Items.Add(New VoiceVideoFile(notWave, 100))
        Player.Items.Add(New VoiceVideoFile(MakeWav("after.wav", 2), 100))
        ' PlayStart reports False for the failed first item, but playback moves on and plays the
        ' second.
        Assert.False(Player.PlayStart())
        Assert.Equal(1, Player.CurrentPlayIndex)
        Assert.True(Player.ISPlaying)
        ' An unrenderable last item: the index goes back to the start of the list.
        Player.Items.Add(New VoiceVideoFile(notWave, 100))
        Player.CurrentPlayIndex = 2
        Assert.False(Player.PlayStart())
        Assert.Equal(0, Player.CurrentPlayIndex)
    End Sub
End Class
