''' <summary>
''' Runs the whole program from Program.Main without a save file, then checks that level one opens
''' with a visible form and play area, running timers, the expected first object set, a 30-unit
''' clock and five lives.
''' </summary>
Public Class StartTests
    <Fact>
    Public Sub ProgramMainOpensTheGameAtLevelOne()
        ' Remove any saved game so the start state does not depend on earlier runs.
        IO.File.Delete(Game.FilePath("savegame.txt"))
        Dim seen As New Dictionary(Of String, Object)
        ' Poll every 100 ms from the UI message loop that Program.Main runs.
        Dim look As New Timer With {.Interval = 100}
        AddHandler look.Tick,
            Sub()
                Dim form = Application.OpenForms.OfType(Of Form1)().FirstOrDefault()
                ' Wait while any modal dialog is still open.
                If form Is Nothing OrElse Application.OpenForms.Cast(Of Form)().Any(Function(f) f.Modal) Then Return
                look.Stop()
                Dim game As New Game(form)
                seen("visible") = form.Visible AndAlso form.Icon IsNot Nothing
                seen("play area") = game.PlayArea.Width > 0 AndAlso game.PlayArea.Height > 0 AndAlso game.PlayArea.Visible
                seen("running") = game.Field(Of Timer)("tmrMini").Enabled AndAlso game.Field(Of Timer)("tmrLevel").Enabled
                seen("objects") = game.Objects.Count
                seen("saucers") = game.Objects.Where(Function(o) o.IsAlienCraft).Count()
                seen("spawn count") = game.Field(Of Integer)("dSpawnCount")
                seen("level") = game.Field(Of Integer)("currentLevel")
                seen("time") = game.Field(Of Integer)("currentTime")
                seen("lives") = game.Field(Of Integer)("remainingLives")
                ' Closing the form lets Program.Main return, so the assertions below run.
                form.Close()
            End Sub
        look.Start()

        ' The only dialog expected is How to Play, answered with OK.
        Assert.Equal({"How to Play"}, Game.Answering(Sub() Program.Main(), Game.OK))

        Assert.True(CBool(seen("visible")))
        Assert.True(CBool(seen("play area")))
        Assert.True(CBool(seen("running")))
        ' The level-1 set: dSpawnCount objects, with at least 40% saucers and about half of them.
        Dim count = CInt(seen("spawn count"))
        Assert.Equal(count, seen("objects"))
        ' Math.Round rounds halves to even: with 5 objects, ceiling(2.0)=2 and Round(2.5)=2, so 2
        ' saucers; with 10 objects, max(4, 5)=5.
        Assert.Equal(Math.Max(CInt(Math.Ceiling(count * 0.4)), CInt(Math.Round(count * 0.5))), seen("saucers"))
        Assert.Equal(1, seen("level"))
        Assert.Equal(30, seen("time"))
        Assert.Equal(5, seen("lives"))
    End Sub
End Class
