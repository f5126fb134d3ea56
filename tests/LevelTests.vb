''' <summary>The level clock, the level-up screen, its rewards, and the boss levels.</summary>
Public Class LevelTests
    <Fact>
    Public Sub LevelClockEndsTheLevelAndSpaceStartsTheNext()
        Using game As New Game()
            Dim clocks = game.Clocks
            ' Game.New stops both clocks, so they are started here; otherwise the later check that
            ' the level-up screen stops them would pass on its own.
            Array.ForEach(clocks, Sub(clock) clock.Start())
            ' With two seconds left, the first level tick must leave level 1 running and the
            ' second must end it.
            game.SetField("currentTime", 2)
            game.LevelTick()
            Assert.Equal(1, game.Field(Of Integer)("currentLevel"))
            game.LevelTick()

            ' The level-up screen: level 2, the clock full again, play stopped and clicks ignored.
            Assert.Equal(2, game.Field(Of Integer)("currentLevel"))
            Assert.Equal("Time: 30s  Level: 2", game.Field(Of Label)("lblTime").Text)
            Assert.True(game.Field(Of Panel)("levelUpOverlay").Visible)
            Assert.DoesNotContain(clocks, Function(clock) clock.Enabled)
            ' ToList copies the current references, so the old objects can still be checked after
            ' Space sets up the new ones.
            Dim waiting = game.Objects.ToList()
            ' A click on a saucer while the overlay is up must not count as a hit, so miniHits
            ' stays at 0.
            game.Shoot(waiting.First(Function(o) o.IsAlienCraft))
            Assert.Equal(0, game.Field(Of Integer)("miniHits"))

            ' Space: a fresh set for level 2, and play goes on.
            game.PressSpace()
            Assert.False(game.Field(Of Panel)("levelUpOverlay").Visible)
            Assert.All(clocks, Sub(clock) Assert.True(clock.Enabled))
            ' The new level holds exactly dSpawnCount + 1 objects, and none of them is left over
            ' from level 1.
            Assert.Equal(game.Field(Of Integer)("dSpawnCount") + 1, game.Objects.Count)
            Assert.DoesNotContain(game.Objects, Function(o) waiting.Contains(o))

            ' ReachLevel sets currentLevel one below the target and currentTime to 1, so a single
            ' level tick lands on the target level before Space is pressed. Each level should show
            ' its own banner text.
            For Each reward In {(3, "Level 3 Rookie!"), (5, "Level 5 Master!"), (10, "Level 10 Legend!")}
                game.ReachLevel(reward.Item1)
                Assert.Equal(reward.Item2, game.Field(Of Label)("rewardLabel").Text)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub BossLevelBringsTheBossItsBurstAndMinions()
        Using game As New Game()
            game.ReachLevel(5)
            Dim boss = game.Objects.Single(Function(o) o.Type = Form1.UFOType.Boss)
            ' The boss on level 5 starts with 20 of 20 hit points.
            Assert.Equal(20, boss.HitPoints)
            Assert.Equal(20, boss.MaxHitPoints)

            ' Minions come as the boss drops to a multiple of five.
            Dim pending = game.Field(Of List(Of Form1.MovingObject))("pendingSpawns")
            ' From 16, one shot takes the boss to 15, a multiple of five, and three minions are
            ' queued. The next shot takes it to 14 and adds none. The same list reference is read
            ' after each shot.
            boss.HitPoints = 16
            game.Shoot(boss)
            Assert.Equal(3, pending.Count)
            game.Shoot(boss)
            Assert.Equal(3, pending.Count)
            Assert.Equal(14, boss.HitPoints)

            ' The radial burst: twelve projectiles, and clicking one costs a life.
            For attempt = 1 To 60
                boss.BossCooldown = 0
                game.Tick()
                If boss.BossAttack = Form1.BossAttackType.RadialBurst Then Exit For
            Next
            Dim projectiles = game.Objects.OfType(Of Form1.BossProjectile)().ToList()
            Assert.Equal(12, projectiles.Count)
            ' A click on a projectile is not a hit. Lives drop from the starting 5 to 4, and the
            ' click counts as one miss.
            game.Shoot(projectiles.Last())
            Assert.Equal(4, game.Field(Of Integer)("remainingLives"))
            Assert.Equal(1, game.Field(Of Integer)("miniMisses"))
        End Using
    End Sub

    <Fact>
    Public Sub KillingTheBossPaysItsBonusAndRemovesIt()
        Using game As New Game()
            game.ReachLevel(5)
            Dim boss = game.Objects.Single(Function(o) o.Type = Form1.UFOType.Boss)
            ' A saucer listed before the boss, within its blast.
            game.Objects.Clear()
            Dim near = game.Saucer(boss.Position.X - 90, boss.Position.Y, Form1.UFOType.SmallFast)
            game.Objects.Add(boss)
            boss.HitPoints = 1
            game.Shoot(boss)

            Assert.DoesNotContain(boss, game.Objects)
            Assert.DoesNotContain(near, game.Objects)
            Assert.Equal(2, game.Objects.Count)
            ' 1500 is paid for the boss and 75 for the small saucer caught in its blast. Lives
            ' rise from 5 to 6, and the point multiplier goes from 1 to 1.1.
            Assert.Equal(1500 + 75, game.Field(Of Integer)("totalPoints"))
            Assert.Equal(6, game.Field(Of Integer)("remainingLives"))
            Assert.Equal(1, game.Field(Of Integer)("bossKills"))
            Assert.Equal(1.1F, game.Field(Of Single)("permanentPointMultiplier"))
            Assert.StartsWith("BOSS DESTROYED!", game.Field(Of Label)("rewardLabel").Text)
        End Using
    End Sub

    <Fact>
    Public Sub BossMovesAndItsChargeEnds()
        Using game As New Game()
            game.ReachLevel(5)
            Dim boss = game.Objects.Single(Function(o) o.Type = Form1.UFOType.Boss)
            Dim start = boss.Position
            ' After 50 ticks the boss must have moved and must still be inside the play area on
            ' both axes.
            game.Tick(50)
            Assert.NotEqual(start, boss.Position)
            Assert.InRange(boss.Position.X, 0, game.PlayArea.Width)
            Assert.InRange(boss.Position.Y, 0, game.PlayArea.Height)

            For attempt = 1 To 60
                boss.BossCooldown = 0
                game.Tick()
                If boss.IsCharging Then Exit For
            Next
            Assert.True(boss.IsCharging)
            Dim ticks = 0
            Dim before As Double
            ' before holds the speed from the tick before the charge ends, and 100 caps the loop
            ' in case the charge never stops.
            While boss.IsCharging AndAlso ticks < 100
                before = Speed(boss)
                game.Tick()
                ticks += 1
            End While
            ' The countdown of 40 began on the tick that started the charge; its last tick
            ' cuts the velocity to 30%.
            Assert.Equal(39, ticks)
            ' The ±1 slack on before allows for the last tick's own change of speed. For example,
            ' when before is 10 the speed must lie between 2.25 and 3.3.
            Assert.InRange(Speed(boss), 0.25 * (before - 1), 0.3 * (before + 1))
        End Using
    End Sub

    ''' <summary>
    ''' The speed is the Euclidean length of the velocity.
    ''' </summary>
    Private Shared Function Speed(obj As Form1.MovingObject) As Double
        Return Math.Sqrt(obj.Velocity.X ^ 2 + obj.Velocity.Y ^ 2)
    End Function
End Class
