Imports System.IO

''' <summary>The buttons under the play area, and the files they keep.</summary>
Public Class MenuTests
    ''' <summary>
    ''' These are the same paths that Game.New deletes unless keepFiles is set, so each test starts
    ''' without scores or a save game.
    ''' </summary>
    Private Shared ReadOnly Scores As String = Game.FilePath("scores.txt")
    Private Shared ReadOnly SaveGame As String = Game.FilePath("savegame.txt")

    <Fact>
    Public Sub PauseHoldsThePlayAndResumeGivesItBack()
        Using game As New Game()
            game.Objects.Clear()
            Dim saucer = game.Saucer(100, 100)
            ' PointF is a structure, so speed keeps the velocity from before the pause.
            Dim speed = saucer.Velocity
            Dim clocks = game.Clocks
            ' The clocks are started so that Pause has running timers to stop.
            Array.ForEach(clocks, Sub(clock) clock.Start())

            game.Press("Pause")
            Assert.DoesNotContain(clocks, Function(clock) clock.Enabled)
            ' Pause zeroes each saucer's velocity, and a click while paused neither destroys the
            ' saucer nor counts a hit. Resume must give back the exact velocity from before.
            Assert.Equal(PointF.Empty, saucer.Velocity)
            game.Shoot(saucer)
            Assert.Contains(saucer, game.Objects)
            Assert.Equal(0, game.Field(Of Integer)("miniHits"))

            game.Press("Resume")
            Assert.All(clocks, Sub(clock) Assert.True(clock.Enabled))
            Assert.Equal(speed, saucer.Velocity)
            Assert.Equal("Pause", game.Field(Of Button)("btnPause").Text)
        End Using
    End Sub

    <Fact>
    Public Sub StopGameShowsResultsAndRecordsTheScore()
        Using game As New Game()
            game.SetField("totalPoints", 4321)
            Dim listed As New List(Of String)
            ' Stop Game opens the results box, answered with OK, and then the High Scores box,
            ' whose listed lines are copied into listed.
            Dim boxes = Game.Answering(Sub() game.Press("Stop Game"), Game.OK, Game.ListInto(listed))
            Assert.Equal({"Interstellar Click Patrol Results", "High Scores"}, boxes)
            Dim line = File.ReadAllLines(Scores).Single()
            ' The single recorded line is a timestamp followed by "| 4321 points", and it is the
            ' one line the High Scores box shows.
            Assert.Matches("^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d \| 4321 points$", line)
            Assert.Equal({line}, listed)
            ' After the run ends, both Stop and Pause are disabled.
            Assert.False(game.Field(Of Button)("btnStop").Enabled)
            Assert.False(game.Field(Of Button)("btnPause").Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub RestartBeginsAFreshRunSavingFirst()
        Using game As New Game()
            game.ReachLevel(3)
            game.SetField("totalPoints", 900)
            game.SetField("miniHits", 7)
            game.SetField("miniMisses", 2)
            game.SetField("remainingLives", 3)
            game.Field(Of CheckBox)("chkAutoSave").Checked = True
            Dim oldArea = game.PlayArea

            ' Restart shows the help box again, and it is answered here. The fresh run's timers
            ' are stopped straight after, because Clocks reads the current fields.
            Assert.Equal({"How to Play"}, Game.Answering(Sub() game.Press("Restart"), Game.OK))
            game.StopClocks()
            ' With auto-save on, Restart first saves the run as
            ' level|points|lives|time|hits|misses|boss kills|multiplier. Here that is level 3, 900
            ' points, 3 lives, the 30 s ReachLevel refilled, 7 hits, 2 misses, 0 boss kills and a
            ' multiplier of 1.
            Assert.Equal("3|900|3|30|7|2|0|1", File.ReadAllText(SaveGame))
            Assert.Equal({1, 30, 5, 0, 0, 0}, {"currentLevel", "currentTime", "remainingLives", "totalPoints", "miniHits", "miniMisses"}.Select(Function(name) game.Field(Of Integer)(name)))
            Assert.Empty(game.Field(Of HashSet(Of String))("unlockedRewards"))
            ' Restart puts in a new play area; the old one is detached from the form and the new
            ' one belongs to it.
            Assert.NotSame(oldArea, game.PlayArea)
            Assert.Null(oldArea.FindForm())
            Assert.Same(game.Form, game.PlayArea.FindForm())
        End Using
    End Sub

    <Fact>
    Public Sub QuitAsksAndClosesSavingFirst()
        Using game As New Game()
            Dim clock = game.Field(Of Timer)("tmrMini")
            clock.Start()
            ' Answering No leaves the form shown and the 40 ms clock running.
            Assert.Equal({"Quit"}, Game.Answering(Sub() game.Press("Quit"), Game.No))
            Assert.True(game.Form.Visible)
            Assert.True(clock.Enabled)

            game.Field(Of CheckBox)("chkAutoSave").Checked = True
            game.SetField("totalPoints", 77)
            ' Answering Yes disposes the form and stops its clock, so Game.Dispose skips it.
            ' Auto-save still writes a fresh run's level 1, the 77 points and 5 lives first.
            Assert.Equal({"Quit"}, Game.Answering(Sub() game.Press("Quit"), Game.Yes))
            Assert.True(game.Form.IsDisposed)
            Assert.False(clock.Enabled)
            Assert.StartsWith("1|77|5|", File.ReadAllText(SaveGame))
        End Using
    End Sub

    <Fact>
    Public Sub HighScoresListTheBestTenAndResetEmptiesThem()
        Using game As New Game()
            ' Each line has its own date, and its points are i × 37 mod 100, so the twelve scores
            ' are all different.
            Dim lines = Enumerable.Range(1, 12).Select(Function(i) $"2026-01-{i:00} 10:00:00 | {i * 37 Mod 100} points").ToArray()
            File.WriteAllLines(Scores, lines)
            Dim listed As New List(Of String), afterReset As New List(Of String)
            Game.Answering(Sub() game.Press("View High Scores"), Game.ListInto(listed))
            ' Points 37, 74, 11, 48, 85, 22, 59, 96, 33, 70, 7 and 44: the ten highest, in order.
            Assert.Equal({7, 4, 1, 9, 6, 3, 11, 0, 8, 5}.Select(Function(i) lines(i)), listed)

            ' Reset empties the list in the box it was pressed in.
            Dim boxes = Game.Answering(Sub() game.Press("View High Scores"),
                                       Sub(box)
                                           ' Reset is pressed inside the open box, and that same
                                           ' box is then read. Its list must be empty and the
                                           ' scores file gone.
                                           Game.Press(box, "Reset")
                                           Game.ListInto(afterReset)(box)
                                       End Sub)
            Assert.Equal({"High Scores"}, boxes)
            Assert.False(File.Exists(Scores))
            Assert.Empty(afterReset)
            ' Exactly one Form1 is open after the box closes.
            Assert.Single(Application.OpenForms.OfType(Of Form1)())
        End Using
    End Sub

    <Fact>
    Public Sub SoundOnPlaysThroughTheDeviceAndSoundOffPlaysNone()
        Dim device = Game.FilePath("sound.raw")
        ' The environment variable is set before the game is built, and it names the file the
        ' plays check watches.
        Environment.SetEnvironmentVariable("ALIENS_SOUND_FILE", device)
        Using game As New Game()
            game.Objects.Clear()
            ' True when the stand-in device receives samples within two seconds.
            Dim plays = Function(action As Action) As Boolean
                            File.Delete(device)
                            action()
                            Dim watch = Stopwatch.StartNew()
                            Do Until File.Exists(device) AndAlso New FileInfo(device).Length > 0
                                If watch.ElapsedMilliseconds > 2000 Then Return False
                                Threading.Thread.Sleep(50)
                            Loop
                            Return True
                        End Function
            Dim miss = Sub() game.ClickAt(500, 300)
            Dim levelUp = Sub()
                              game.SetField("currentTime", 1)
                              game.LevelTick()
                          End Sub

            ' Sound starts off, so a miss writes nothing.
            Assert.False(plays(miss))
            game.Press("Sound On")
            Assert.Equal("Sound Off", game.Field(Of Button)("btnMute").Text)
            Assert.True(plays(Sub() game.Shoot(game.Saucer(100, 100))))
            Assert.True(plays(miss))
            Assert.True(plays(levelUp))
            game.Press("Sound Off")
            ' Once sound is off, even a level-up writes nothing.
            Assert.False(plays(levelUp))

            ' After Restart the button still tells whether a hit plays, and one click turns it on.
            game.Press("Sound On")
            Game.Answering(Sub() game.Press("Restart"), Game.OK)
            game.StopClocks()
            game.Objects.Clear()
            ' After Restart, the button reads "Sound On" and a miss stays silent, so one press is
            ' enough to turn sound on again.
            Assert.Equal("Sound On", game.Field(Of Button)("btnMute").Text)
            Assert.False(plays(miss))
            game.Press("Sound On")
            Assert.True(plays(miss))
        End Using
    End Sub

    <Fact>
    Public Sub AutoSaveKeepsTheRunForTheNextStart()
        ' The fields follow the order used in the Restart test, ending with one boss kill and a
        ' multiplier of 1.5.
        Dim saved = "4|1234|3|17|9|2|1|1.5"
        Using game As New Game()
            game.Field(Of CheckBox)("chkAutoSave").Checked = True
            For Each pair In {("currentLevel", 4), ("totalPoints", 1234), ("remainingLives", 3), ("currentTime", 17), ("miniHits", 9), ("miniMisses", 2), ("bossKills", 1)}
                game.SetField(pair.Item1, pair.Item2)
            Next
            game.SetField("permanentPointMultiplier", 1.5F)
            ' Both boxes, the results and the High Scores, are answered with OK.
            Game.Answering(Sub() game.Press("Stop Game"), Game.OK, Game.OK)
        End Using
        Assert.Equal(saved, File.ReadAllText(SaveGame))
        ' The run is also copied into savedgames, which holds just this one file.
        Assert.Equal({saved}, Directory.GetFiles(Game.FilePath("savedgames")).Select(AddressOf File.ReadAllText))

        ' A game built with keepFiles loads the saved run, shows its time and level, and deletes
        ' savegame.txt.
        Using restored As New Game(keepFiles:=True)
            Assert.Equal({4, 1234, 3, 17, 9, 2, 1}, {"currentLevel", "totalPoints", "remainingLives", "currentTime", "miniHits", "miniMisses", "bossKills"}.Select(Function(name) restored.Field(Of Integer)(name)))
            Assert.Equal(1.5F, restored.Field(Of Single)("permanentPointMultiplier"))
            Assert.Equal("Time: 17s  Level: 4", restored.Field(Of Label)("lblTime").Text)
            Assert.False(File.Exists(SaveGame))
        End Using

        ' A save with only three fields is not loaded; the game starts fresh at level 1 with 0
        ' points and leaves the file in place.
        File.WriteAllText(SaveGame, "2|300|4")
        Using ignored As New Game(keepFiles:=True)
            Assert.Equal(1, ignored.Field(Of Integer)("currentLevel"))
            Assert.Equal(0, ignored.Field(Of Integer)("totalPoints"))
            Assert.True(File.Exists(SaveGame))
        End Using
    End Sub
End Class
