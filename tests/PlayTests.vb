''' <summary>
''' Clicks on the play area: scoring, shields, misses and lives, power-ups, chain explosions,
''' adaptive difficulty and the rewards banner.
''' </summary>
Public Class PlayTests
    <Fact>
    Public Sub ShootingScoresEachBonus()
        Using game As New Game()
            game.Objects.Clear()
            game.SetField("permanentPointMultiplier", 1.5F)
            Dim medium = game.Saucer(100, 100, hitPoints:=2)
            Dim speed = medium.Velocity

            ' A 2-HP saucer's first click only flashes it and speeds it up.
            game.Shoot(medium)
            Assert.Equal(1, medium.HitPoints)
            Assert.Equal(New PointF(speed.X * 1.3F, speed.Y * 1.3F), medium.Velocity)
            Assert.Equal(0, game.Field(Of Integer)("totalPoints"))
            Assert.Contains(medium, game.Objects)

            ' The second destroys it: pointsUFO × multiplier and the medium type's 25.
            game.Shoot(medium)
            Assert.Equal(CInt(100 * 1.5F) + 25, game.Field(Of Integer)("totalPoints"))
            Assert.DoesNotContain(medium, game.Objects)

            ' A small saucer just spawned, hit right after: the quick-shot 200, the type's 75, the
            ' streak's 50 for one earlier hit, the follow-up bonus and the small-saucer bonus.
            Dim small = game.Saucer(300, 100, Form1.UFOType.SmallFast, radius:=18)
            small.SpawnTime = DateTime.Now
            game.Shoot(small)
            Dim followUp = CInt((100 + 1 * 8 + 2 * 12) * 1.5F)
            Dim smallBonus = CInt((50 + 1 * 3 + 2 * 5) * 1.5F)
            Assert.Equal(175 + 150 + 200 + 75 + 50 + followUp + smallBonus, game.Field(Of Integer)("totalPoints"))
            Assert.Equal(3, game.Field(Of Integer)("miniHits"))
        End Using
    End Sub

    <Fact>
    Public Sub ShieldArcTakesTheClick()
        Using game As New Game()
            game.Objects.Clear()
            ' An active arc from 300° across 0° to 50°, with two shield points.
            Dim shielded = game.Saucer(100, 100)
            shielded.HasShield = True
            shielded.ShieldAngle = 300
            shielded.ShieldArcSize = 110
            shielded.ShieldHP = 2
            shielded.MaxShieldHP = 2
            For Each angle In {330.0, 20.0}
                game.ClickAt(100 + CSng(Math.Cos(angle * Math.PI / 180) * 15), 100 + CSng(Math.Sin(angle * Math.PI / 180) * 15))
                Assert.Equal(0, game.Field(Of Integer)("totalPoints"))
                Assert.Equal(0, game.Field(Of Integer)("miniHits"))
                Assert.Equal(1, shielded.HitPoints)
                Assert.Contains(shielded, game.Objects)
            Next
            Assert.Equal(0, shielded.ShieldHP)
            Assert.False(shielded.HasShield)

            ' An arc from 10° to 100° does not cover a click at 120°: the saucer is destroyed.
            Dim other = game.Saucer(300, 100)
            other.HasShield = True
            other.ShieldAngle = 10
            other.ShieldArcSize = 90
            other.ShieldHP = 3
            game.ClickAt(300 + CSng(Math.Cos(120 * Math.PI / 180) * 15), 100 + CSng(Math.Sin(120 * Math.PI / 180) * 15))
            Assert.DoesNotContain(other, game.Objects)
            Assert.True(game.Field(Of Integer)("totalPoints") > 0)
        End Using
    End Sub

    <Fact>
    Public Sub MissesCostLivesAndEndTheGame()
        Using game As New Game()
            game.Objects.Clear()
            Dim decoy = game.Decoy(100, 100)
            game.SetField("hitStreak", 3)
            game.SetField("remainingLives", 2)
            Dim speed = game.Field(Of Single)("dUfoSpeed")
            Dim decoys = game.Field(Of Double)("dDecoyChance")

            ' A decoy: a miss, the streak ends, a life is lost, and at one life the game eases off.
            game.Shoot(decoy)
            Assert.Equal(1, game.Field(Of Integer)("miniMisses"))
            Assert.Equal(0, game.Field(Of Integer)("hitStreak"))
            Assert.Equal(1, game.Field(Of Integer)("remainingLives"))
            Assert.Equal(speed - 0.6F, game.Field(Of Single)("dUfoSpeed"))
            Assert.Equal(decoys - 0.1, game.Field(Of Double)("dDecoyChance"), 6)
            Assert.Contains(decoy, game.Objects)

            ' Empty space: the last life, and the game ends as Stop Game ends it.
            Dim boxes = Game.Answering(Sub() game.ClickAt(500, 300), Game.OK, Game.OK)
            Assert.Equal({"Interstellar Click Patrol Results", "High Scores"}, boxes)
            Assert.Equal(2, game.Field(Of Integer)("miniMisses"))
            Assert.Equal(0, game.Field(Of Integer)("remainingLives"))
            Assert.False(game.Field(Of Button)("btnStop").Enabled)
            Assert.Single(IO.File.ReadAllLines(Game.FilePath("scores.txt")))
        End Using
    End Sub

    <Fact>
    Public Sub PowerUpsAreConsumedAndWearOff()
        Using game As New Game()
            game.Objects.Clear()
            Dim saucer = game.Saucer(500, 300)
            Dim speed = saucer.Velocity
            Dim orbs = {Form1.SpecialPower.SlowTime, Form1.SpecialPower.BonusPoints, Form1.SpecialPower.FreezeUFOs}
            For Each power In orbs
                Dim orb = game.Saucer(100, 100)
                orb.IsSpecial = True
                orb.SpecialType = power
                game.Shoot(orb)
                ' Consumed and replaced by a decoy, without a hit or a miss.
                Assert.DoesNotContain(orb, game.Objects)
                Dim replacement = game.Objects.Last()
                Assert.False(replacement.IsAlienCraft)
                Assert.Equal(0, game.Field(Of Integer)("miniHits") + game.Field(Of Integer)("miniMisses"))
                Select Case power
                    Case Form1.SpecialPower.SlowTime
                        Assert.Equal(New PointF(speed.X * 0.3F, speed.Y * 0.3F), saucer.Velocity)
                        game.Tick(125)
                        Assert.False(game.Field(Of Boolean)("slowActive"))
                        Assert.Equal(speed, saucer.Velocity)
                        ' The decoy came after the slow began, and keeps moving when it ends.
                        Assert.NotEqual(PointF.Empty, replacement.Velocity)
                    Case Form1.SpecialPower.BonusPoints
                        Assert.Equal(300, game.Field(Of Integer)("totalPoints"))
                    Case Form1.SpecialPower.FreezeUFOs
                        Dim frozenAt = saucer.Position
                        game.Tick(99)
                        Assert.Equal(frozenAt, saucer.Position)
                        Assert.Equal(PointF.Empty, saucer.Velocity)
                        game.Tick()
                        Assert.False(saucer.IsFrozen)
                        Assert.Equal(speed, saucer.Velocity)
                        Assert.NotEqual(PointF.Empty, replacement.Velocity)
                End Select
            Next
        End Using
    End Sub

    <Fact>
    Public Sub DestroyingSaucerCountsOnceAndBlastsItsNeighbours()
        Using game As New Game()
            game.Objects.Clear()
            ' Alone: one hit, that saucer gone, the decoy listed after it kept, one replacement.
            Dim target = game.Saucer(100, 100)
            Dim decoy = game.Decoy(600, 350)
            game.Shoot(target)
            Assert.Equal(1, game.Field(Of Integer)("miniHits"))
            Assert.Equal(125, game.Field(Of Integer)("totalPoints"))
            Assert.DoesNotContain(target, game.Objects)
            Assert.Contains(decoy, game.Objects)
            Assert.Equal(2, game.Objects.Count)

            ' A volatile saucer at streak 11 always blasts twice; neighbours listed before it
            ' lose a point each time, and a 1-HP one is a chain kill worth 75% of pointsUFO.
            game.Objects.Clear()
            Dim near = game.Saucer(160, 100, Form1.UFOType.SmallFast)
            Dim large = game.Saucer(100, 190, Form1.UFOType.LargeSlow, hitPoints:=4)
            Dim volatile = game.Saucer(100, 100, Form1.UFOType.VolatileBlue)
            game.SetField("hitStreak", 11)
            game.SetField("hitTime", DateTime.MinValue)
            game.SetField("totalPoints", 0)
            game.Shoot(volatile)
            Assert.Equal(3, game.Field(Of Integer)("miniHits"))
            Assert.Equal(100 + 200 + 50 * 11 + 75, game.Field(Of Integer)("totalPoints"))
            Assert.Equal(2, large.HitPoints)
            Assert.DoesNotContain(near, game.Objects)
            Assert.DoesNotContain(volatile, game.Objects)
            Assert.Contains(large, game.Objects)
            Assert.Equal(3, game.Objects.Count)
        End Using
    End Sub

    <Fact>
    Public Sub DifficultyFollowsTheHitRate()
        Using game As New Game()
            game.Objects.Clear()
            Dim settings = {"dUfoSpeed", "dSpawnCount", "dDecoyChance", "spawnChance"}
            Dim read = Function() settings.Select(Function(name) CDbl(game.Field(Of Object)(name))).ToArray()
            Dim hitWith = Sub(hits As Integer, misses As Integer)
                              game.SetField("miniHits", hits)
                              game.SetField("miniMisses", misses)
                              game.Shoot(game.Saucer(100, 100))
                          End Sub
            Dim start = read()

            hitWith(3, 0) ' 4 of 4, but too few clicks
            Assert.Equal(start, read())
            hitWith(2, 2) ' 3 of 5, 60%: between the bands
            Assert.Equal(start, read())
            hitWith(3, 1) ' 4 of 5: harder
            Assert.Equal({start(0) + 0.4, start(1) + 1, start(2) + 0.03, start(3) - 0.01}, read(), New Near())

            game.SetField("dUfoSpeed", 11.9F)
            game.SetField("dSpawnCount", 40)
            game.SetField("dDecoyChance", 0.74)
            game.SetField("spawnChance", 0.065)
            hitWith(9, 0)
            Assert.Equal({12, 40, 0.75, 0.06}, read(), New Near())

            game.SetField("dUfoSpeed", 2.1F)
            game.SetField("dSpawnCount", 5)
            game.SetField("dDecoyChance", 0.26)
            game.SetField("spawnChance", 0.24)
            hitWith(1, 5) ' 2 of 7: easier
            Assert.Equal({2, 5, 0.25, 0.25}, read(), New Near())
        End Using
    End Sub

    <Fact>
    Public Sub RewardsShowOnceARun()
        Using game As New Game()
            game.Objects.Clear()
            Dim banner = game.Field(Of Label)("rewardLabel")
            game.SetField("miniHits", 24)
            game.Shoot(game.Saucer(100, 100))
            Assert.True(banner.Visible)
            Assert.Equal("Sharpshooter: 25 Hits!", banner.Text)
            ' On screen, the banner lies below the title, not under it.
            Dim title = game.Form.Controls.OfType(Of Label)().Single()
            Assert.True(banner.RectangleToScreen(banner.ClientRectangle).Top >= title.RectangleToScreen(title.ClientRectangle).Bottom)

            game.SetField("totalPoints", 5000)
            game.Shoot(game.Saucer(100, 100))
            Assert.Equal("5,000 Points! Bonus Achieved!", banner.Text)

            banner.Visible = False
            game.SetField("miniHits", 24)
            game.Shoot(game.Saucer(100, 100))
            Assert.False(banner.Visible)
        End Using
    End Sub

    ''' <summary>Compares readings to four places.</summary>
    Private Class Near
        Implements IEqualityComparer(Of Double)
        Public Overloads Function Equals(x As Double, y As Double) As Boolean Implements IEqualityComparer(Of Double).Equals
            Return Math.Abs(x - y) < 0.0001
        End Function
        Public Overloads Function GetHashCode(obj As Double) As Integer Implements IEqualityComparer(Of Double).GetHashCode
            Return 0
        End Function
    End Class
End Class
