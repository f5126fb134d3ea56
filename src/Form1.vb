''' <summary>
''' A click-target arcade game that builds all of its own controls and runs on two timers. A 40 ms
''' tick moves, bounces and animates the shared movingObjects list and repaints it. A 1 s tick
''' counts down each level and opens a level-up screen that waits for Space. Mouse clicks hit-test
''' the list from the topmost object down, then apply shields, power-ups, damage, chain blasts and
''' scoring; destroyed saucers are replaced, and misses cost lives. Each click also passes through
''' AdjustDifficulty, whose fields later spawns read. Every fifth level adds a boss whose
''' projectiles and minions queue in pendingSpawns and join at the end of a tick; scores append to a
''' text file, and game state can be saved and resumed from a '|'-separated file.
''' </summary>
Public Class Form1

    ' ------------------- PROPERTIES -------------------
    Public Class MovingObject
        ''' <summary>
        ''' Centre of the object in play-area pixels. Drawing, click tests, wall clamping and
        ''' obstacle push-out all measure from this point; BounceOffset is added only when drawing.
        ''' </summary>
        Public Property Position As PointF
        ''' <summary>
        ''' Pixels moved per 40 ms tick. MiniTimerTick adds Accel, multiplies by Friction, caps the
        ''' length at MaxSpeed and then adds the result to Position; slow, freeze and pause
        ''' overwrite it and later restore it from the snapshots below.
        ''' </summary>
        Public Property Velocity As PointF
        ''' <summary>
        ''' A click counts when its distance from Position is at most Radius. The wall step keeps
        ''' Position at least Radius inside each edge, and obstacle checks treat the object as a
        ''' square of side 2 × Radius.
        ''' </summary>
        Public Property Radius As Integer
        ''' <summary>
        ''' True for saucers, the boss and minions spawned as saucers. Clicking a non-special object
        ''' with this False counts as a miss and costs a life, and chain blasts damage only objects
        ''' with it True.
        ''' </summary>
        Public Property IsAlienCraft As Boolean
        ''' <summary>
        ''' Velocity snapshot taken by PauseMiniGame and written back on resume.
        ''' </summary>
        Public Property StoredVelocity As PointF
        ''' <summary>
        ''' Snapshot taken when a SlowTime orb is clicked; the slow expiry writes it back unless it
        ''' is (0, 0).
        ''' </summary>
        Public Property StoredSlowVelocity As PointF
        ''' <summary>
        ''' Snapshot taken when a FreezeUFOs orb is clicked; written back to each object still
        ''' flagged IsFrozen when the freeze ends.
        ''' </summary>
        Public Property StoredFreezeVelocity As PointF
        ''' <summary>
        ''' Only saucers can become special, with chance spawnChance at spawn. A special orb is
        ''' drawn as a blue disc with a cyan ring and, when clicked, runs its SpecialType effect
        ''' before any shield or hit-point logic.
        ''' </summary>
        Public Property IsSpecial As Boolean = False
        Public Property SpecialType As SpecialPower = SpecialPower.None
        ''' <summary>
        ''' Degrees. The animation loop adds 5 per tick to every object, which turns the saucer
        ''' dome. For the boss, ApplyBossMovementPattern adds another 0.8 and uses the angle as its
        ''' push direction, so the boss turns 5.8 degrees per tick.
        ''' </summary>
        Public Property RotationAngle As Single = 0
        ''' <summary>
        ''' Counts 0 to 19 and wraps. Saucer lights are bright for phases 0–9 and dim for 10–19, and
        ''' the volatile halo shows on phases 0, 6, 12 and 18.
        ''' </summary>
        Public Property BlinkPhase As Integer = 0
        ''' <summary>
        ''' Vertical drawing offset that moves 0.6 px per tick and reverses once it passes ±4, so it
        ''' swings between about −4.2 and 4.2. Hit tests never use it.
        ''' </summary>
        Public Property BounceOffset As Single = 0
        Public Property BounceDirection As Integer = 1
        ''' <summary>
        ''' Decoys keep the default MediumNormal, so Type alone can't tell a decoy from a saucer.
        ''' Paint, click handling and chain blasts all test IsAlienCraft before Type.
        ''' </summary>
        Public Property Type As UFOType = UFOType.MediumNormal
        ''' <summary>
        ''' Lowered by 1 for each unshielded click and by ChainExplosionDamage for each blast; the
        ''' object is destroyed at 0 or below.
        ''' </summary>
        Public Property HitPoints As Integer = 1
        ''' <summary>
        ''' Feeds the two-colour health ring of saucers with more than 1 HP and the boss bar.
        ''' </summary>
        Public Property MaxHitPoints As Integer = 1
        ''' <summary>
        ''' Read only when the starting velocity is computed; later ticks ignore it.
        ''' </summary>
        Public Property SpeedMultiplier As Single = 1
        Public Property BossAttack As BossAttackType = BossAttackType.None
        ''' <summary>
        ''' Ticks left before HandleBossBehavior may pick the next attack.
        ''' </summary>
        Public Property BossCooldown As Integer = 0
        ''' <summary>
        ''' Ticks left in a charge dash, counted down in MiniTimerTick only while IsCharging is set.
        ''' </summary>
        Public Property BossAttackTimer As Integer = 0
        Public Property IsCharging As Boolean = False
        ''' <summary>
        ''' BossMinionInterval is 160 ticks, or 6.4 s at the 40 ms tick, between timed minion waves.
        ''' </summary>
        Public Property BossMinionTimer As Integer = BossMinionInterval
        ''' <summary>
        ''' Added to Velocity each tick before Friction. Saucers get a new random value every tick;
        ''' other objects leave it at (0, 0).
        ''' </summary>
        Public Property Accel As PointF = New PointF(0, 0)
        Public Property MaxSpeed As Single = 12
        ''' <summary>
        ''' Per-tick velocity factor. Without acceleration, a decoy keeps 0.98^50 ≈ 36% of its speed
        ''' after 50 ticks (2 s), so decoys and projectiles coast down toward rest.
        ''' </summary>
        Public Property Friction As Single = 0.98
        ''' <summary>
        ''' Destroying the saucer within 800 ms of this moment earns 200 extra points.
        ''' </summary>
        Public Property SpawnTime As DateTime
        ''' <summary>
        ''' Frozen objects skip the whole movement step, including wall and obstacle checks, but
        ''' still animate.
        ''' </summary>
        Public Property IsFrozen As Boolean = False
        Public Property HasShield As Boolean = False
        ''' <summary>
        ''' Start of the shield arc in degrees, measured clockwise from +X because screen Y grows
        ''' downward. DrawArc and the click handler's Atan2 test both use this convention, and the
        ''' animation loop keeps the value within 0–360.
        ''' </summary>
        Public Property ShieldAngle As Single = 0
        ''' <summary>
        ''' Arc length in degrees. The rest of the circle is the gap where clicks reach the hull.
        ''' </summary>
        Public Property ShieldArcSize As Single = 110
        ''' <summary>
        ''' Degrees added per tick while the shield is active: 2.5 × 120 ticks gives 300 degrees per
        ''' active phase.
        ''' </summary>
        Public Property ShieldRotationSpeed As Single = 2.5
        ''' <summary>
        ''' Each click inside the arc subtracts 1. At 0, HasShield is cleared for the rest of the
        ''' saucer's life.
        ''' </summary>
        Public Property ShieldHP As Integer = 0
        Public Property MaxShieldHP As Integer = 0
        ''' <summary>
        ''' Toggled by ShieldTimer. While False the whole hull is exposed, and the shield neither
        ''' blocks nor turns.
        ''' </summary>
        Public Property ShieldActive As Boolean = True
        Public Property ShieldTimer As Integer = 0
        ''' <summary>
        ''' The shield is active for 120 ticks (4.8 s), then down for ShieldGapDuration's 60 ticks
        ''' (2.4 s), and the cycle repeats.
        ''' </summary>
        Public Property ShieldActiveDuration As Integer = 120
        Public Property ShieldGapDuration As Integer = 60
        ''' <summary>
        ''' Set only for VolatileBlue saucers, which may set off a second blast when destroyed.
        ''' </summary>
        Public Property IsVolatile As Boolean = False
        ''' <summary>
        ''' Base chance of that second blast; the click handler adds 0.05 for each step of
        ''' hitStreak.
        ''' </summary>
        Public Property VolatileChainChance As Double = 0.45
    End Class

    ''' <summary>
    ''' Adds no members. FireBossRadialBurst spawns instances with IsAlienCraft False, so they move
    ''' like decoys and clicking one counts as a miss.
    ''' </summary>
    Public Class BossProjectile
        Inherits MovingObject
    End Class

    ''' <summary>
    ''' Short-lived visual only. MiniTimerTick lowers Life each tick and removes the effect at 0,
    ''' and no gameplay reads it.
    ''' </summary>
    Public Class HitEffect
        Public Property Position As PointF
        Public Property Radius As Single = 5
        Public Property MaxRadius As Single = 60
        ''' <summary>
        ''' Ticks left. PlayArea_Paint computes progress as 1 − Life/18 whatever the starting value,
        ''' so an effect that starts at 12 begins a third faded: progress 0.333, alpha 170.
        ''' </summary>
        Public Property Life As Integer = 18
        ''' <summary>
        ''' 0 is a growing filled flash, 1 a growing ring, and 2 a fixed-size spark that drifts by
        ''' Velocity.
        ''' </summary>
        Public Property Type As Integer
        ''' <summary>
        ''' Pixels per tick, applied only to type 2 effects.
        ''' </summary>
        Public Property Velocity As PointF
    End Class

    Public Enum SpecialPower
        None
        SlowTime
        BonusPoints
        FreezeUFOs
    End Enum

    ''' <summary>
    ''' Declaration order matters. SpawnRandomObject casts rnd.Next(0, 3) to this type, so the first
    ''' three values must stay SmallFast, MediumNormal and LargeSlow.
    ''' </summary>
    Public Enum UFOType
        SmallFast
        MediumNormal
        LargeSlow
        VolatileBlue
        Boss
    End Enum

    ''' <summary>
    ''' HandleBossBehavior casts rnd.Next(3) + 1 to this type, so None must stay at 0 with the three
    ''' attacks right after it.
    ''' </summary>
    Public Enum BossAttackType
        None
        RadialBurst
        ChargeDash
        GravityPulse
    End Enum

    ''' <summary>
    ''' Panel that paints into an off-screen buffer, so the 25 repaints a second driven by the 40 ms
    ''' timer don't flicker.
    ''' </summary>
    Public Class DoubleBufferedPanel
        Inherits Panel

        Public Sub New()
            Me.DoubleBuffered = True
            Me.SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint, True)
            Me.UpdateStyles()
        End Sub

    End Class

    ''' <summary>
    ''' Falling background star. MiniTimerTick moves it down by Speed each tick and puts it back at
    ''' the top, at a new X, once it passes the bottom.
    ''' </summary>
    Public Class Star
        Public Property X As Single
        Public Property Y As Single
        Public Property Speed As Single
        Public Property Size As Integer
    End Class

    ''' <summary>
    ''' Fixed rectangle that moving objects bounce off; it is drawn but never hit-tested by clicks.
    ''' </summary>
    Public Class Obstacle
        Public Property Rect As RectangleF
    End Class

    ' -------------------  VARS/CONTROLS -------------------
    Private playArea As DoubleBufferedPanel
    ''' <summary>
    ''' Holds the play panel and the level-up overlay. RestartMiniGame disposes everything in it and
    ''' rebuilds.
    ''' </summary>
    Private pnlContent As Panel
    Private rnd As New Random()
    ''' <summary>
    ''' 1 s tick that counts the level clock down.
    ''' </summary>
    Private tmrLevel As Timer
    ''' <summary>
    ''' 40 ms tick for movement, animation, effects and repaint. Every tick count in this class is
    ''' in these units.
    ''' </summary>
    Private tmrMini As Timer
    Private lblPoints As Label
    Private lblScore As Label
    Private lblTime As Label
    Private lblLives As Label
    Private btnMute As Button
    Private btnStop As Button
    Private btnPause As Button
    Private chkAutoSave As CheckBox
    Private hitEffects As New List(Of HitEffect)
    Private movingObjects As New List(Of MovingObject)
    ''' <summary>
    ''' Set while paused, after Stop and during the level-up screen; clicks are ignored while it is
    ''' True.
    ''' </summary>
    Private isPaused As Boolean
    Private currentLevel As Integer
    ''' <summary>
    ''' Seconds left in the current level, reset to gameTime on each level-up.
    ''' </summary>
    Private currentTime As Integer
    Private miniHits As Integer
    Private miniMisses As Integer
    Private totalPoints As Integer
    Private gameTime As Integer
    ''' <summary>
    ''' Base score for destroying a saucer, scaled by permanentPointMultiplier.
    ''' </summary>
    Private pointsUFO As Integer
    ''' <summary>
    ''' Recomputed on each kill from the level and streak, and paid only for saucers with Radius
    ''' under 22.
    ''' </summary>
    Private bonusPoints As Integer
    ''' <summary>
    ''' Recomputed on each kill, and paid when the kill comes within 500 ms of the previous one.
    ''' </summary>
    Private fastPoints As Integer
    Private baseSpeed As Single
    ''' <summary>
    ''' Starting values copied into dSpawnCount and dDecoyChance at game start.
    ''' </summary>
    Private bSpawnCount As Integer
    Private bDecoyChance As Double
    Private remainingLives As Integer
    ''' <summary>
    ''' Chance that a new saucer is a special orb. AdjustDifficulty moves it only within 0.06–0.25.
    ''' </summary>
    Private spawnChance As Double
    ''' <summary>
    ''' Live difficulty: saucer speed scale, base object count per level and decoy share.
    ''' AdjustDifficulty and LoseLife change them, and only later spawns read them.
    ''' </summary>
    Private dUfoSpeed As Single
    Private dSpawnCount As Integer
    Private dDecoyChance As Double
    ''' <summary>
    ''' Time of the last destroyed saucer. MinValue makes the first gap enormous, so the first kill
    ''' can't earn the quick-succession bonus.
    ''' </summary>
    Private hitTime As DateTime
    ''' <summary>
    ''' Shared because the Shared LoadTopScores reads it. InitializeMiniGame sets it before any
    ''' score is saved or loaded.
    ''' </summary>
    Public Shared scoresFile As String
    Private slowActive As Boolean
    ''' <summary>
    ''' Each power-up has a flag and a countdown in ticks. MiniTimerTick restores velocities when
    ''' the countdown reaches 0.
    ''' </summary>
    Private freezeActive As Boolean
    Private slowTimer As Integer
    Private freezeTimer As Integer
    ''' <summary>
    ''' Consecutive destroyed saucers. Any miss resets it, while shield blocks, non-lethal hits and
    ''' power-ups leave it unchanged.
    ''' </summary>
    Private hitStreak As Integer
    ''' <summary>
    ''' The nth kill in a row earns streakBonus × (n − 1) extra points.
    ''' </summary>
    Private streakBonus As Integer
    Private stars As New List(Of Star)
    Private cloudOffset As Single = 0
    Private planetAngle As Single = 0
    ''' <summary>
    ''' Starts muted, and InitializeMiniGame sets it back to False on every restart.
    ''' </summary>
    Private soundEnabled As Boolean = False
    Private obstacles As New List(Of Obstacle)
    ''' <summary>
    ''' Reward keys already shown this game, so each message appears once per game; cleared on
    ''' restart.
    ''' </summary>
    Private unlockedRewards As New HashSet(Of String)
    Private rewardLabel As Label
    Private saveFile As String
    ''' <summary>
    ''' Text of the last save; SaveGame skips writing when nothing has changed.
    ''' </summary>
    Private savedData As String
    ''' <summary>
    ''' A level is a boss level when level Mod 5 = 0.
    ''' </summary>
    Private Const BossLevelInterval As Integer = 5
    ''' <summary>
    ''' Boss HP is 15 + (level \ 5) × 5: 20 at level 5 and 25 at level 10.
    ''' </summary>
    Private Const BossBaseHP As Integer = 15
    Private Const BossBonusPoints As Integer = 1500
    ''' <summary>
    ''' MiniTimerTick walks movingObjects with For Each, so objects created during that walk can't
    ''' be added to the list mid-loop. Boss projectiles and minions wait here and join at the end of
    ''' a tick.
    ''' </summary>
    Private pendingSpawns As New List(Of MovingObject)
    Private Const BossHpBarWidth As Integer = 500
    Private Const BossHpBarHeight As Integer = 18
    Private Const BossMinionInterval As Integer = 160
    ''' <summary>
    ''' Minions per wave, for both timed waves and waves triggered by boss damage.
    ''' </summary>
    Private Const BossMinionCount As Integer = 3
    ''' <summary>
    ''' Chance that each minion spawns as a non-alien object.
    ''' </summary>
    Private Const BossDecoyChance As Double = 0.4
    Private bossKills As Integer = 0
    ''' <summary>
    ''' Grows by 0.1 per boss kill. It scales the base, quick-succession, small-target and
    ''' chain-kill points.
    ''' </summary>
    Private permanentPointMultiplier As Single = 1.0
    ''' <summary>
    ''' Blast reach in pixels from each explosion centre, and also the ring size of its effect.
    ''' </summary>
    Private Const ChainExplosionRadius As Single = 120
    Private Const ChainExplosionDamage As Integer = 1
    Private levelUpOverlay As Panel
    Private levelUpLabel As Label
    ''' <summary>
    ''' Armed by ShowLevelUpScreen; OnKeyDown resumes only while it is True.
    ''' </summary>
    Private waitingForSpace As Boolean = False

    ' ------------------- FORM CONSTRUCTOR -------------------
    Public Sub New()
        Text = "Interstellar Click Patrol - The galaxy depends on your reflexes"
        ClientSize = New Size(900, 700)
        StartPosition = FormStartPosition.CenterScreen
        FormBorderStyle = FormBorderStyle.FixedSingle
        MaximizeBox = False
        Icon = My.Resources.button
        ' KeyPreview lets OnKeyDown see Space even while a menu button has focus.
        KeyPreview = True
        ' InitializeMiniGame needs pnlContent from InitializeUI, and LoadGame needs the labels and
        ' the saveFile path set by InitializeMiniGame, so this order must hold.
        InitializeUI()
        InitializeMiniGame()
        LoadGame()
    End Sub

    ' ------------------- SOUND HELPER -------------------

    Private Sub PlayGameSound(soundResource As System.IO.UnmanagedMemoryStream)
        ' Plays in the background so the tick isn't blocked. Any playback exception is swallowed,
        ' so a sound failure never stops the game.
        If soundEnabled Then
            Try
                My.Computer.Audio.Play(soundResource, AudioPlayMode.Background)
            Catch
            End Try
        End If
    End Sub

    Private Sub PlayHitSound()
        PlayGameSound(My.Resources.hit)
    End Sub

    Private Sub PlayMissSound()
        PlayGameSound(My.Resources.miss)
    End Sub

    Private Sub PlayLevelUpSound()
        PlayGameSound(My.Resources.levelup)
    End Sub

    ''' <summary>
    ''' Builds the parts that last for the whole window; everything that belongs to one game goes
    ''' inside pnlContent.
    ''' </summary>
    Private Sub InitializeUI()
        Me.SuspendLayout()
        Dim lblTitleScreen As New Label() With {
            .Text = "Interstellar Click Patrol - Click the UFOs!",
            .Font = New Font("Segoe UI", 20, FontStyle.Bold),
            .AutoSize = False,
            .TextAlign = ContentAlignment.MiddleCenter,
            .Dock = DockStyle.Top,
            .Height = 60
        }
        Me.Controls.Add(lblTitleScreen)

        pnlContent = New Panel() With {
            .Dock = DockStyle.Fill,
            .Padding = New Padding(20)
        }
        Me.Controls.Add(pnlContent)
        ' Docking runs from the back of the z-order, so the Fill panel goes in front and takes
        ' only the space the title leaves.
        pnlContent.BringToFront()
        Me.ResumeLayout()
    End Sub

    ''' <summary>
    ''' Resets every game variable, builds the play panel, labels and menu inside pnlContent, spawns
    ''' level 1 and starts both timers. Runs from the constructor, and again from RestartMiniGame
    ''' after the old controls are disposed.
    ''' </summary>
    Private Sub InitializeMiniGame()
        movingObjects.Clear()
        hitEffects.Clear()
        unlockedRewards.Clear()
        pointsUFO = 100
        bonusPoints = 50
        fastPoints = 150
        ' VBMath.Rnd returns a value in [0, 1), so baseSpeed falls in [2, 10). The rnd.Next(5, 15)
        ' below gives 5 to 14 because its upper bound is exclusive.
        baseSpeed = VBMath.Rnd() * 8 + 2
        bSpawnCount = rnd.Next(5, 15)
        bDecoyChance = 0.5
        gameTime = 30
        remainingLives = 5
        spawnChance = 0.1
        streakBonus = 50
        miniHits = 0
        miniMisses = 0
        currentTime = gameTime
        currentLevel = 1
        totalPoints = 0
        dUfoSpeed = baseSpeed
        dSpawnCount = bSpawnCount
        dDecoyChance = bDecoyChance
        hitTime = DateTime.MinValue
        isPaused = False
        slowActive = False
        freezeActive = False
        slowTimer = 0
        freezeTimer = 0
        hitStreak = 0
        cloudOffset = 0
        planetAngle = 0
        savedData = ""
        bossKills = 0
        permanentPointMultiplier = 1.0
        waitingForSpace = False
        soundEnabled = False
        Me.SuspendLayout()
        Dim pnlPlayPanel As New Panel() With {.Dock = DockStyle.Fill}
        pnlContent.Controls.Add(pnlPlayPanel)
        playArea = New DoubleBufferedPanel() With {
            .Dock = DockStyle.Fill,
            .BackColor = Color.Black
        }
        AddHandler playArea.Paint, AddressOf PlayArea_Paint
        AddHandler playArea.MouseClick, AddressOf PlayArea_MouseClick
        pnlPlayPanel.Controls.Add(playArea)
        stars.Clear()

        ' 120 stars that fall at 0.5–3 px per tick, each 1 or 2 px wide.
        For i = 1 To 120
            stars.Add(New Star With {
            .X = rnd.Next(0, playArea.Width),
            .Y = rnd.Next(0, playArea.Height),
            .Speed = 0.5 + (rnd.NextDouble() * 2.5),
            .Size = rnd.Next(1, 3)
        })
        Next

        obstacles.Clear()
        ' Fixed rectangles in play-area coordinates, the same in every game.
        obstacles.Add(New Obstacle() With {.Rect = New RectangleF(200, 150, 120, 40)})
        obstacles.Add(New Obstacle() With {.Rect = New RectangleF(500, 300, 160, 45)})
        obstacles.Add(New Obstacle() With {.Rect = New RectangleF(300, 430, 180, 35)})
        lblScore = New Label() With {
            .Text = "Hits: 0   Misses: 0",
            .Dock = DockStyle.Bottom,
            .Height = 30,
            .TextAlign = ContentAlignment.MiddleCenter,
            .ForeColor = Color.Yellow,
            .BackColor = Color.FromArgb(150, 0, 0, 0),
            .Font = New Font("Segoe UI", 12, FontStyle.Bold)
        }
        pnlPlayPanel.Controls.Add(lblScore)
        lblTime = New Label() With {
            .Text = $"Time: {currentTime}s  Level: {currentLevel}",
            .Dock = DockStyle.Bottom,
            .Height = 25,
            .TextAlign = ContentAlignment.MiddleCenter
        }
        pnlPlayPanel.Controls.Add(lblTime)
        lblPoints = New Label() With {
            .Text = "Points: 0",
            .Dock = DockStyle.Bottom,
            .Height = 30,
            .TextAlign = ContentAlignment.MiddleCenter,
            .ForeColor = Color.Gold,
            .BackColor = Color.FromArgb(180, 0, 0, 0),
            .Font = New Font("Segoe UI", 12, FontStyle.Bold)
        }
        pnlPlayPanel.Controls.Add(lblPoints)
        lblPoints.BringToFront()
        lblLives = New Label() With {
            .Text = $"Lives: {remainingLives}",
            .Dock = DockStyle.Bottom,
            .Height = 25,
            .TextAlign = ContentAlignment.MiddleCenter,
            .ForeColor = Color.RosyBrown,
            .BackColor = Color.FromArgb(200, 0, 0, 0),
            .Font = New Font("Segoe UI", 12, FontStyle.Bold)
        }
        pnlPlayPanel.Controls.Add(lblLives)
        lblLives.BringToFront()
        rewardLabel = New Label() With {
            .AutoSize = False,
            .Height = 40,
            .Dock = DockStyle.Top,
            .ForeColor = Color.Gold,
            .Font = New Font("Segoe UI", 14, FontStyle.Bold),
            .TextAlign = ContentAlignment.MiddleCenter,
            .Visible = False,
            .BackColor = Color.FromArgb(180, 0, 0, 0)
        }
        pnlPlayPanel.Controls.Add(rewardLabel)
        rewardLabel.BringToFront()
        ' The buttons sit in a row, each Left computed from the previous button plus a 20 px gap.
        Dim pnlMenu As New Panel() With {.Height = 50, .Dock = DockStyle.Bottom}
        pnlPlayPanel.Controls.Add(pnlMenu)
        btnPause = New Button() With {.Text = "Pause", .Width = 100, .Height = 30, .Left = 20, .Top = 15}
        pnlMenu.Controls.Add(btnPause)
        AddHandler btnPause.Click, AddressOf PauseMiniGame
        btnStop = New Button() With {.Text = "Stop Game", .Width = 100, .Height = 30, .Left = btnPause.Left + btnPause.Width + 20, .Top = 15}
        pnlMenu.Controls.Add(btnStop)
        AddHandler btnStop.Click, AddressOf StopMiniGame
        Dim btnRestart As New Button() With {.Text = "Restart", .Width = 100, .Height = 30, .Left = btnStop.Left + btnStop.Width + 20, .Top = 15}
        pnlMenu.Controls.Add(btnRestart)
        AddHandler btnRestart.Click, AddressOf RestartMiniGame
        Dim btnQuit As New Button() With {.Text = "Quit", .Width = 100, .Height = 30, .Left = btnRestart.Left + btnRestart.Width + 20, .Top = 15}
        pnlMenu.Controls.Add(btnQuit)
        AddHandler btnQuit.Click, AddressOf QuitMiniGame
        Dim btnHighScores As New Button() With {.Text = "View High Scores", .Width = 100, .Height = 30, .Left = btnQuit.Left + btnQuit.Width + 20, .Top = 15}
        pnlMenu.Controls.Add(btnHighScores)
        AddHandler btnHighScores.Click, AddressOf ViewHighScores
        btnMute = New Button() With {.Text = "Sound On", .Width = 100, .Height = 30, .Left = btnHighScores.Left + btnHighScores.Width + 20, .Top = 15}
        pnlMenu.Controls.Add(btnMute)
        AddHandler btnMute.Click, AddressOf MuteSound
        chkAutoSave = New CheckBox With {
            .Text = "Auto Save Game",
            .Left = btnMute.Left + btnMute.Width + 20,
            .Top = 17,
            .Width = 150
        }
        pnlMenu.Controls.Add(chkAutoSave)

        ' currentLevel was just set to 1, so the help box appears on every start and every
        ' restart.
        If currentLevel = 1 Then
            ' Shows the form first, so the modal box appears over the game window.
            Show()
            MessageBox.Show(
            "Welcome to Interstellar Click Patrol!" & vbCrLf & vbCrLf &
            "• Click GREEN UFOs to score points." & vbCrLf &
            "• Avoid clicking GREY decoys—they count as misses." & vbCrLf &
            "• Special BLUE orbs give power-ups!" & vbCrLf &
            "• You have 5 lives. Missing too many objects costs lives." & vbCrLf & vbCrLf &
            "Click OK to begin Level 1.",
            "How to Play",
            MessageBoxButtons.OK,
            MessageBoxIcon.Information
        )
        End If

        ' Level objects exist before the timers start, so the first tick already has something to
        ' move.
        SpawnObjectsForLevel(currentLevel)
        tmrMini = New Timer With {.Interval = 40}
        AddHandler tmrMini.Tick, AddressOf MiniTimerTick
        tmrMini.Start()
        tmrLevel = New Timer With {.Interval = 1000}
        AddHandler tmrLevel.Tick, AddressOf LevelTimerTick
        tmrLevel.Start()
        Dim dataFolder = System.IO.Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "UFO_Spotter")

        If Not System.IO.Directory.Exists(dataFolder) Then
            System.IO.Directory.CreateDirectory(dataFolder)
        End If

        ' The score list and the single resume save both live beside the executable.
        scoresFile = Application.StartupPath & "\scores.txt"
        saveFile = Application.StartupPath & "\savegame.txt"

        ' Holds the timestamped copies written by SaveGame.
        If Not System.IO.Directory.Exists(Application.StartupPath & "\savedgames") Then
            System.IO.Directory.CreateDirectory(Application.StartupPath & "\savedgames")
        End If

        Me.ResumeLayout()
        CreateLevelUpOverlay()
    End Sub

    ''' <summary>
    ''' Replaces every object, including leftover minions and projectiles, with a fresh set sized
    ''' from dSpawnCount and the level. Called at game start and after each level-up screen.
    ''' </summary>
    Private Sub SpawnObjectsForLevel(level As Integer)
        movingObjects.Clear()
        ' Example at level 5 with dSpawnCount 10 and dDecoyChance 0.5: desired 12, decoy chance
        ' 0.38, minUFOs 5 and maxUFOsByDecoy round(7.44) = 7. That gives 7 saucers, cut to 6 on
        ' this boss level, then 6 decoys and the boss, 13 objects in all.
        Dim desiredObjects = dSpawnCount + CInt(Math.Floor(level * 0.5))
        Dim decoyFactorPerLevel = 0.03
        ' The decoy share falls 0.03 per level but never below 0.15.
        Dim currentDecoyChance = Math.Max(0.15, dDecoyChance - (((level - 1) * decoyFactorPerLevel)))
        Dim ufoRatio = 0.4
        ' ufoRatio is the minimum share of saucers. At least one saucer is always requested before
        ' the boss-level reduction.
        Dim minUFOs = Math.Max(1, CInt(Math.Ceiling(desiredObjects * ufoRatio)))
        ' Math.Round uses banker's rounding by default, so 7.5 becomes 8 but 6.5 becomes 6.
        Dim maxUFOsByDecoy = CInt(Math.Round(desiredObjects * (1 - currentDecoyChance)))
        ' ufoCount never exceeds desiredObjects, so decoyCount below is never negative.
        Dim ufoCount = Math.Min(desiredObjects, Math.Max(minUFOs, maxUFOsByDecoy))
        Dim isBossLevel = (level Mod BossLevelInterval = 0)
        ' decoyCount is computed after this cut, so the removed saucer slot becomes an extra decoy
        ' and the boss comes on top of desiredObjects.
        If isBossLevel Then ufoCount = Math.Max(0, ufoCount - 1)
        For i = 1 To ufoCount
            SpawnRandomObject(True, level)
        Next
        Dim decoyCount = desiredObjects - ufoCount
        For i = 1 To decoyCount
            SpawnRandomObject(False, level)
        Next
        If isBossLevel Then
            SpawnBossUFO(level)
        End If
    End Sub

    ''' <summary>
    ''' Builds one object and appends it straight to movingObjects, so callers must not be inside a
    ''' For Each over that list. The click handler and the chain blast call it from index loops.
    ''' </summary>
    Private Sub SpawnRandomObject(Optional isUFO As Boolean = False, Optional level As Integer = 1)
        ' The spawn point keeps 18–35 px from each edge.
        Dim margin = rnd.Next(18, 36)
        ' Saucer speed grows 30% per level: the factor is 1.0 at level 1 and 1.9 at level 4.
        ' Decoys don't use it.
        Dim levelFactor As Single = 1.0F + ((level - 1) * 0.3F)
        Dim obj As New MovingObject With {
            .Position = New PointF(rnd.Next(margin, playArea.Width - margin), rnd.Next(margin, playArea.Height - margin)),
            .IsAlienCraft = isUFO,
            .SpawnTime = DateTime.Now
        }

        If isUFO Then
            Dim r = rnd.NextDouble()
            Dim randomType As UFOType
            ' 15% of saucers are VolatileBlue; the other 85% split evenly over the first three
            ' types, about 28% each.
            If r < 0.15 Then
                randomType = UFOType.VolatileBlue
            Else
                randomType = CType(rnd.Next(0, 3), UFOType)
            End If

            obj.Type = randomType

            Select Case randomType
                Case UFOType.SmallFast
                    obj.Radius = 18
                    obj.HitPoints = 1
                    obj.MaxHitPoints = 1
                    obj.SpeedMultiplier = 2.2F
                Case UFOType.MediumNormal
                    obj.Radius = 26
                    obj.HitPoints = 2
                    obj.MaxHitPoints = 2
                    obj.SpeedMultiplier = 1.2F
                Case UFOType.LargeSlow
                    obj.Radius = 38
                    obj.HitPoints = 4
                    obj.MaxHitPoints = 4
                    obj.SpeedMultiplier = 0.55F
                Case UFOType.VolatileBlue
                    obj.Radius = 22
                    obj.HitPoints = 1
                    obj.MaxHitPoints = 1
                    obj.SpeedMultiplier = 1.6F
                    obj.IsVolatile = True
            End Select

            ' Each velocity component is uniform in ±speed/2. Example: dUfoSpeed 5 at level 3
            ' (factor 1.6) for a SmallFast (2.2) gives speed 17.6, so components are within ±8.8
            ' px per tick, and the MaxSpeed cap of 12 trims the length on the first tick.
            Dim speed As Single = dUfoSpeed * levelFactor * obj.SpeedMultiplier
            obj.Velocity = New PointF(CSng((rnd.NextDouble() - 0.5) * speed), CSng((rnd.NextDouble() - 0.5) * speed))

            ' A quarter of saucers get a shield with 2–4 HP and a 90–139 degree arc, starting in
            ' its active phase.
            If rnd.NextDouble() < 0.25 Then
                obj.HasShield = True
                obj.ShieldAngle = rnd.Next(0, 360)
                obj.ShieldArcSize = rnd.Next(90, 140)
                obj.MaxShieldHP = rnd.Next(2, 5)
                obj.ShieldHP = obj.MaxShieldHP
                obj.ShieldActive = True
                obj.ShieldTimer = obj.ShieldActiveDuration
            End If

            ' A special can also carry a shield and a type, but a click on it always takes the
            ' power-up path and ignores both.
            If rnd.NextDouble() < spawnChance Then
                obj.IsSpecial = True
                Select Case rnd.Next(3)
                    Case 0
                        obj.SpecialType = SpecialPower.SlowTime
                    Case 1
                        obj.SpecialType = SpecialPower.BonusPoints
                    Case 2
                        obj.SpecialType = SpecialPower.FreezeUFOs
                End Select
            End If
        Else
            ' Decoys get 1 HP, radius 22–37 and velocity within ±dUfoSpeed/2, with no level factor
            ' and no shield or special.
            obj.Radius = rnd.Next(22, 38)
            obj.HitPoints = 1
            obj.Velocity = New PointF(CSng((rnd.NextDouble() - 0.5) * dUfoSpeed), CSng((rnd.NextDouble() - 0.5) * dUfoSpeed))
        End If
        movingObjects.Add(obj)
    End Sub

    ''' <summary>
    ''' Draws in this order: fixed dots, obstacles, objects in list order, hit effects, the boss
    ''' bar, falling stars, the planet and clouds. The last three therefore sit over the objects.
    ''' Each pen and brush is disposed right after use.
    ''' </summary>
    Private Sub PlayArea_Paint(sender As Object, e As PaintEventArgs)
        Dim g = e.Graphics
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

        ' 61 dots at fixed multiples of 37 and 53, wrapped by the panel size. They form a static
        ' pattern separate from the falling stars.
        For i = 0 To 60
            Dim sx = (i * 37) Mod playArea.Width
            Dim sy = (i * 53) Mod playArea.Height
            g.FillEllipse(Brushes.White, sx, sy, 1, 1)
        Next

        Dim obstacleBrush As New SolidBrush(Color.FromArgb(70, Color.Silver))
        Dim obstaclePen As New Pen(Color.Gray, 2)

        For Each obs In obstacles
            e.Graphics.FillRectangle(obstacleBrush, obs.Rect)
            e.Graphics.DrawRectangle(obstaclePen, Rectangle.Round(obs.Rect))
        Next
        obstacleBrush.Dispose()
        obstaclePen.Dispose()

        For Each obj In movingObjects

            Dim posX = obj.Position.X
            Dim posY = obj.Position.Y
            Dim r = obj.Radius

            ' Special orbs skip the bob offset and the shadow.
            If obj.IsSpecial Then
                Using specialBrush As New SolidBrush(Color.DeepSkyBlue)
                    g.FillEllipse(specialBrush, posX - r, posY - r, r * 2, r * 2)
                End Using
                Using halo As New Pen(Color.Cyan, 3)
                    g.DrawEllipse(halo, posX - r, posY - r, r * 2, r * 2)
                End Using
            Else
                If obj.IsAlienCraft Then
                    If obj.Type = UFOType.Boss Then
                        Using bossBrush As New SolidBrush(Color.DarkRed)
                            g.FillEllipse(bossBrush, posX - r, posY - r + obj.BounceOffset, r * 2, r * 2)
                        End Using
                        Using hp As New Pen(Color.Red, 4)
                            g.DrawEllipse(hp, posX - r, posY - r + obj.BounceOffset, r * 2, r * 2)
                        End Using
                        ' The glow ring ignores BounceOffset, so the boss body bobs inside a fixed
                        ' ring.
                        Using glow As New Pen(Color.OrangeRed, 6)
                            g.DrawEllipse(glow, posX - r - 4, posY - r - 4, (r * 2) + 8, (r * 2) + 8)
                        End Using
                    ElseIf obj.Type = UFOType.VolatileBlue Then
                        Using volatileBrush As New SolidBrush(Color.DeepSkyBlue)
                            g.FillEllipse(volatileBrush, posX - r, posY - r + obj.BounceOffset, r * 2, r * 2)
                        End Using
                        Using rim As New Pen(Color.Cyan, 3)
                            g.DrawEllipse(rim, posX - r, posY - r + obj.BounceOffset, r * 2, r * 2)
                        End Using

                        ' The halo shows on 4 of every 20 ticks.
                        If (obj.BlinkPhase Mod 6) = 0 Then
                            Using halo As New Pen(Color.White, 2)
                                g.DrawEllipse(halo, posX - r - 4, posY - r - 4 + obj.BounceOffset, (r + 4) * 2, (r + 4) * 2)
                            End Using
                        End If
                    Else
                        g.FillEllipse(Brushes.Green, posX - r, posY - r + obj.BounceOffset, r * 2, r * 2)
                        g.DrawEllipse(Pens.LightGreen, posX - r, posY - r + obj.BounceOffset, r * 2, r * 2)
                        Dim domeRadius As Single = r * 0.6F
                        ' The dome sits 6 px above centre, and the matrix rotates it about the
                        ' bobbing centre, so it circles the hull. ResetTransform must run before
                        ' the lights are drawn, or everything after would be drawn rotated.
                        Using rot As New Drawing2D.Matrix()
                            rot.RotateAt(obj.RotationAngle, New PointF(posX, posY + obj.BounceOffset))
                            g.Transform = rot
                            Using domeBrush As New SolidBrush(Color.FromArgb(180, Color.Lime))
                                g.FillEllipse(domeBrush, posX - domeRadius, posY - domeRadius - 6 + obj.BounceOffset, domeRadius * 2, domeRadius * 2)
                            End Using
                            g.ResetTransform()
                        End Using
                        Dim lightsCount = 6

                        For i As Integer = 0 To lightsCount - 1

                            Dim angleDegrees = i * (360.0 / lightsCount)
                            Dim angleRadians = angleDegrees * Math.PI / 180
                            Dim lx As Single = posX + Math.Cos(angleRadians) * (r + 4)
                            Dim ly As Single = posY + Math.Sin(angleRadians) * (r + 4) + obj.BounceOffset
                            ' Integer division: phases 0–9 give 255 and phases 10–19 give 80, so
                            ' the lights blink every 10 ticks (0.4 s).
                            Dim brightness As Integer = If((obj.BlinkPhase \ 10) Mod 2 = 0, 255, 80)

                            Using lightBrush As New SolidBrush(Color.FromArgb(brightness, Color.Yellow))
                                g.FillEllipse(lightBrush, lx - 4, ly - 4, 8, 8)
                            End Using
                        Next
                        ' The ring turns orange at half HP or below: a LargeSlow is orange at 2/4
                        ' and lime at 3/4. It is drawn without the bob offset.
                        If obj.MaxHitPoints > 1 Then
                            Dim pct = obj.HitPoints / obj.MaxHitPoints
                            Dim hpColor = If(pct > 0.5, Color.LimeGreen, Color.Orange)

                            Using hp As New Pen(hpColor, 2)
                                g.DrawEllipse(hp, posX - r, posY - r, r * 2, r * 2)
                            End Using
                        End If
                        ' The outer arc marks the shield. The inner arc starts at the top (−90)
                        ' and sweeps 360 × ShieldHP/MaxShieldHP, for example 180 degrees at 2 of 4
                        ' HP.
                        If obj.HasShield AndAlso obj.ShieldActive Then
                            Using shieldPen As New Pen(Color.Cyan, 4)
                                shieldPen.StartCap = Drawing2D.LineCap.Round
                                shieldPen.EndCap = Drawing2D.LineCap.Round
                                Dim outerRect = New RectangleF(posX - r - 6, posY - r - 6 + obj.BounceOffset, (r + 6) * 2, (r + 6) * 2)
                                g.DrawArc(shieldPen, outerRect, obj.ShieldAngle, obj.ShieldArcSize)
                            End Using
                            Dim shieldRatio As Single = obj.ShieldHP / Math.Max(1, obj.MaxShieldHP)

                            Using healthPen As New Pen(Color.FromArgb(180, Color.Aqua), 2)
                                g.DrawArc(healthPen, posX - r - 10, posY - r - 10 + obj.BounceOffset, (r + 10) * 2, (r + 10) * 2, -90, 360 * shieldRatio)
                            End Using
                        End If

                        ' A dim full ring marks the down phase, when the whole hull is exposed.
                        If obj.HasShield AndAlso Not obj.ShieldActive Then
                            Using gapPen As New Pen(Color.FromArgb(120, Color.LightGreen), 3)
                                g.DrawEllipse(gapPen, posX - r - 8, posY - r - 8 + obj.BounceOffset, (r + 8) * 2, (r + 8) * 2)
                            End Using
                        End If

                        ' Draws the arc again and highlights the open gap. Example: start 300 and
                        ' size 110 give gapStart 50 and a 250 degree gap.
                        If obj.HasShield AndAlso obj.ShieldActive Then
                            Using shieldPen As New Pen(Color.Cyan, 4)
                                shieldPen.StartCap = Drawing2D.LineCap.Round
                                shieldPen.EndCap = Drawing2D.LineCap.Round
                                Dim arcRect As New RectangleF(posX - r - 6, posY - r - 6 + obj.BounceOffset, (r + 6) * 2, (r + 6) * 2)
                                g.DrawArc(shieldPen, arcRect, obj.ShieldAngle, obj.ShieldArcSize)
                                Dim gapStart As Single = (obj.ShieldAngle + obj.ShieldArcSize) Mod 360
                                Dim gapAngle As Single = 360 - obj.ShieldArcSize

                                Using gapPen As New Pen(Color.FromArgb(140, Color.Lime), 6)
                                    gapPen.StartCap = Drawing2D.LineCap.Round
                                    gapPen.EndCap = Drawing2D.LineCap.Round
                                    g.DrawArc(gapPen, posX - r - 10, posY - r - 10 + obj.BounceOffset, (r + 10) * 2, (r + 10) * 2, gapStart, gapAngle)
                                End Using
                            End Using
                        End If
                    End If
                Else
                    ' Decoys and other non-alien objects are drawn grey with a short white line
                    ' below.
                    g.FillEllipse(Brushes.DarkGray, posX - r, posY - r + obj.BounceOffset, r * 2, r * 2)
                    g.FillEllipse(Brushes.Gray, posX - r + 1, posY - r + 1 + obj.BounceOffset, (r * 2) - 2, (r * 2) - 2)
                    g.DrawLine(Pens.White, posX, posY + r + obj.BounceOffset, posX, posY + r + 12 + obj.BounceOffset)
                End If
                ' Every non-special object gets this shadow, and it ignores the bob offset.
                Using shadowBrush As New SolidBrush(Color.FromArgb(80, Color.Black))
                    g.FillEllipse(shadowBrush, posX - r, posY + r + 6, r * 1.3F, r * 0.3F)
                End Using
            End If
        Next

        For Each eff In hitEffects
            ' Progress runs from 0 to 1 as Life falls from 18, and alpha falls to match, clamped
            ' at 0.
            Dim progress = 1.0F - (eff.Life / 18.0F)
            Dim alpha As Integer = Math.Max(0, 255 - CInt(progress * 255))

            Select Case eff.Type
                Case 0
                    Using fade As New SolidBrush(Color.FromArgb(alpha, Color.White))
                        ' Grows from Radius to Radius + MaxRadius over the effect's life.
                        Dim fadeSize = eff.Radius + (progress * eff.MaxRadius)
                        g.FillEllipse(fade, eff.Position.X - fadeSize, eff.Position.Y - fadeSize, fadeSize * 2, fadeSize * 2)
                    End Using
                Case 1
                    Dim normalSize = eff.Radius + (progress * eff.MaxRadius)
                    Using ringPen As New Pen(Color.FromArgb(alpha, Color.OrangeRed), 4)
                        g.DrawEllipse(ringPen, eff.Position.X - normalSize, eff.Position.Y - normalSize, normalSize * 2, normalSize * 2)
                    End Using
                Case 2
                    Dim sparkSize = eff.Radius
                    Using sparkle As New SolidBrush(Color.FromArgb(alpha, Color.Yellow))
                        g.FillEllipse(sparkle, eff.Position.X - sparkSize, eff.Position.Y - sparkSize, sparkSize * 2, sparkSize * 2)
                    End Using
            End Select
        Next

        ' The bar shows only the first boss in the list.
        Dim bossMO As MovingObject =
        movingObjects.FirstOrDefault(Function(m) m.Type = UFOType.Boss)

        If bossMO IsNot Nothing Then
            ' The fill width is 500 × the HP ratio, so 12 of 20 HP gives 300 px. Math.Max guards
            ' against a zero MaxHitPoints.
            Dim bossHPPercent As Single = bossMO.HitPoints / Math.Max(1, bossMO.MaxHitPoints)
            Dim barX As Integer = (playArea.Width - BossHpBarWidth) \ 2
            Dim barY As Integer = 60

            Using bg As New SolidBrush(Color.FromArgb(180, Color.Black))
                g.FillRectangle(bg, barX - 4, barY - 4, BossHpBarWidth + 8, BossHpBarHeight + 8)
            End Using

            Using fill As New SolidBrush(Color.FromArgb(220, Color.Red))
                g.FillRectangle(fill, barX, barY, CInt(BossHpBarWidth * bossHPPercent), BossHpBarHeight)
            End Using

            Using border As New Pen(Color.OrangeRed, 2)
                g.DrawRectangle(border, barX, barY, BossHpBarWidth, BossHpBarHeight)
            End Using

            Using f As New Font("Segoe UI", 10, FontStyle.Bold)
                Dim txt = $"BOSS HP {bossMO.HitPoints}/{bossMO.MaxHitPoints}"
                Dim txtSize = g.MeasureString(txt, f)
                ' The text is centred over the bar and starts BossHpBarHeight above its top.
                g.DrawString(txt, f, Brushes.White,
                         barX + (BossHpBarWidth - txtSize.Width) / 2,
                         barY - BossHpBarHeight)
            End Using
        End If

        For Each s In stars

            Using starBrush As New SolidBrush(Color.FromArgb(230, Color.White))
                e.Graphics.FillEllipse(starBrush, s.X, s.Y, s.Size, s.Size)
            End Using
        Next

        ' The disc is 2 × planetSize wide, so starting at planetX = Width − 110 it reaches 30 px
        ' past the right edge and is clipped there.
        Dim planetSize = 70
        Dim planetX = playArea.Width - planetSize - 40
        Dim planetY = 80

        Using planetBase As New SolidBrush(Color.FromArgb(60, 120, 255))
            e.Graphics.FillEllipse(planetBase, planetX, planetY, planetSize * 2, planetSize * 2)
        End Using

        Dim angleRad As Double = planetAngle * Math.PI / 180
        ' The offset swings ±15 px as planetAngle grows 0.3 degrees per tick, completing a cycle
        ' in 1200 ticks (48 s).
        Dim shadowOffset As Integer = CInt(Math.Sin(angleRad) * 15)
        Using shadowPlanet As New SolidBrush(Color.FromArgb(80, 40, 20))
            e.Graphics.FillEllipse(shadowPlanet,
                               planetX + shadowOffset,
                               planetY + shadowOffset,
                               planetSize * 2, planetSize * 2)
        End Using

        For i = 0 To 5
            ' Six clouds 200 px apart drift left 0.4 px per tick. cloudOffset wraps at the panel
            ' width, so the row jumps back at that point.
            Dim cloudX = (i * 200) - cloudOffset
            Dim cloudY As Single = playArea.Height * 0.7F + (Math.Sin((i + planetAngle) * 0.15) * 12)

            Using cloud As New SolidBrush(Color.FromArgb(40, Color.White))
                e.Graphics.FillEllipse(cloud, cloudX, cloudY, 220, 55)
            End Using
        Next

    End Sub

    ''' <summary>
    ''' One 40 ms step: background drift, per-object movement, power-up expiry, effect aging,
    ''' animation and shield cycling, merging of queued spawns, then repaint and label refresh. Boss
    ''' code may only queue new objects here, because this loop enumerates movingObjects.
    ''' </summary>
    Private Sub MiniTimerTick(sender As Object, e As EventArgs)

        For Each starItem In stars
            starItem.Y += starItem.Speed
            If starItem.Y > playArea.Height Then
                starItem.Y = -5
                starItem.X = rnd.Next(0, playArea.Width)
                starItem.Speed = 0.5 + (rnd.NextDouble() * 2.5)
            End If
        Next

        cloudOffset += 0.4
        If cloudOffset > playArea.Width Then cloudOffset = 0

        planetAngle += 0.3
        If planetAngle > 360 Then planetAngle = 0

        For Each obj In movingObjects
            ' Frozen objects keep their position and skip collisions, but they still animate in
            ' the later loop.
            If obj.IsFrozen Then Continue For
            ' Boss AI changes the velocity before the shared integration below, and a wave of
            ' minions goes to pendingSpawns every 160 ticks.
            If obj.Type = UFOType.Boss Then
                HandleBossBehavior(obj)
                ApplyBossMovementPattern(obj)
                obj.BossMinionTimer -= 1
                If obj.BossMinionTimer <= 0 Then
                    SpawnBossMinions(obj)
                    obj.BossMinionTimer = BossMinionInterval
                End If
            ElseIf obj.IsAlienCraft Then
                ' Saucers get a fresh random push each tick, 0.4 wide, so
                ' each component is within ±0.2. Decoys keep Accel at its initial (0, 0).
                obj.Accel = New PointF(CSng((rnd.NextDouble() - 0.5) * 0.4), CSng((rnd.NextDouble() - 0.5) * 0.4))
            End If
            ' Acceleration comes first, then friction: velocity 5 with acceleration 0.1 gives 5.1
            ' × 0.98 = 4.998.
            obj.Velocity = New PointF(obj.Velocity.X + obj.Accel.X,
                              obj.Velocity.Y + obj.Accel.Y)
            obj.Velocity = New PointF(obj.Velocity.X * obj.Friction,
                              obj.Velocity.Y * obj.Friction)
            ' The cap scales the length, not each component: (12, 9) has length 15, scale 0.8 and
            ' becomes (9.6, 7.2).
            Dim speed As Double = Math.Sqrt((obj.Velocity.X ^ 2) + (obj.Velocity.Y ^ 2))

            If speed > obj.MaxSpeed Then
                Dim scale As Double = obj.MaxSpeed / speed
                obj.Velocity = New PointF(obj.Velocity.X * scale,
                                  obj.Velocity.Y * scale)
            End If
            obj.Position = New PointF(obj.Position.X + obj.Velocity.X,
                              obj.Position.Y + obj.Velocity.Y)
            ' Clamps the object to Radius inside the edge and reflects that component. X and Y are
            ' handled separately, so a corner flips both.
            If obj.Position.X < obj.Radius Then
                obj.Position = New PointF(obj.Radius, obj.Position.Y)
                obj.Velocity = New PointF(-obj.Velocity.X, obj.Velocity.Y)
            ElseIf obj.Position.X > playArea.Width - obj.Radius Then
                obj.Position = New PointF(playArea.Width - obj.Radius, obj.Position.Y)
                obj.Velocity = New PointF(-obj.Velocity.X, obj.Velocity.Y)
            End If
            If obj.Position.Y < obj.Radius Then
                obj.Position = New PointF(obj.Position.X, obj.Radius)
                obj.Velocity = New PointF(obj.Velocity.X, -obj.Velocity.Y)
            ElseIf obj.Position.Y > playArea.Height - obj.Radius Then
                obj.Position = New PointF(obj.Position.X, playArea.Height - obj.Radius)
                obj.Velocity = New PointF(obj.Velocity.X, -obj.Velocity.Y)
            End If

            ' Box test against the circle's bounding square. An overlap pushes the object out
            ' along the axis of least penetration plus 0.01 px, forces that velocity component
            ' away from the box, then damps both components by 5%. Example: with overlapLeft 3 and
            ' the others larger, the object moves 3.01 px left and its X velocity turns negative.
            For Each obs In obstacles
                Dim r = obj.Radius
                Dim rect = obs.Rect

                If obj.Position.X + r > rect.Left AndAlso obj.Position.X - r < rect.Right AndAlso
                        obj.Position.Y + r > rect.Top AndAlso obj.Position.Y - r < rect.Bottom Then
                    Dim overlapLeft As Single = obj.Position.X + r - rect.Left
                    Dim overlapRight As Single = rect.Right - (obj.Position.X - r)
                    Dim overlapTop As Single = obj.Position.Y + r - rect.Top
                    Dim overlapBottom As Single = rect.Bottom - (obj.Position.Y - r)
                    Dim minOverlap As Single = Math.Min(Math.Min(overlapLeft, overlapRight),
                                                    Math.Min(overlapTop, overlapBottom))

                    ' Equal overlaps resolve in the order left, right, top, bottom.
                    If minOverlap = overlapLeft Then
                        obj.Position = New PointF(obj.Position.X - overlapLeft - 0.01F, obj.Position.Y)
                        obj.Velocity = New PointF(-Math.Abs(obj.Velocity.X), obj.Velocity.Y)
                    ElseIf minOverlap = overlapRight Then
                        obj.Position = New PointF(obj.Position.X + overlapRight + 0.01F, obj.Position.Y)
                        obj.Velocity = New PointF(Math.Abs(obj.Velocity.X), obj.Velocity.Y)
                    ElseIf minOverlap = overlapTop Then
                        obj.Position = New PointF(obj.Position.X, obj.Position.Y - overlapTop - 0.01F)
                        obj.Velocity = New PointF(obj.Velocity.X, -Math.Abs(obj.Velocity.Y))
                    Else
                        obj.Position = New PointF(obj.Position.X, obj.Position.Y + overlapBottom + 0.01F)
                        obj.Velocity = New PointF(obj.Velocity.X, Math.Abs(obj.Velocity.Y))
                    End If
                    obj.Velocity = New PointF(obj.Velocity.X * 0.95F, obj.Velocity.Y * 0.95F)
                End If
            Next

            ' A charge lasts BossAttackTimer ticks, 40 after ChargeDash; at its end the boss keeps
            ' 30% of its velocity.
            If obj.Type = UFOType.Boss AndAlso obj.IsCharging Then
                obj.BossAttackTimer -= 1
                If obj.BossAttackTimer <= 0 Then
                    obj.IsCharging = False
                    obj.Velocity = New PointF(obj.Velocity.X * 0.3F, obj.Velocity.Y * 0.3F)
                End If
            End If
        Next

        ' Restores the velocities saved when the slow began, replacing whatever the objects were
        ' doing at that moment. Objects spawned since then have no snapshot and keep their own.
        If slowActive Then
            slowTimer -= 1
            If slowTimer <= 0 Then
                slowActive = False

                For Each obj In movingObjects
                    ' A (0, 0) snapshot counts as empty, so an object that was motionless when the
                    ' slow began also keeps its current velocity.
                    If obj.StoredSlowVelocity.IsEmpty Then Continue For
                    obj.Velocity = obj.StoredSlowVelocity
                Next
            End If
        End If

        ' Only objects still flagged IsFrozen are restored; objects spawned during the freeze were
        ' never frozen.
        If freezeActive Then
            freezeTimer -= 1
            If freezeTimer <= 0 Then
                freezeActive = False

                For Each obj In movingObjects
                    If Not obj.IsFrozen Then Continue For
                    obj.IsFrozen = False
                    obj.Velocity = obj.StoredFreezeVelocity
                Next
            End If
        End If

        ' Walks backward so RemoveAt doesn't skip the next effect.
        For i = hitEffects.Count - 1 To 0 Step -1
            Dim eff = hitEffects(i)
            eff.Life -= 1
            If eff.Type = 2 Then
                eff.Position = New PointF(eff.Position.X + eff.Velocity.X,
                                  eff.Position.Y + eff.Velocity.Y)
            End If
            If eff.Life <= 0 Then hitEffects.RemoveAt(i)
        Next

        ' Runs for every object, frozen or not, so bobbing, blinking and shield timing go on
        ' during a freeze.
        For Each obj In movingObjects

            obj.RotationAngle += 5
            If obj.RotationAngle >= 360 Then obj.RotationAngle = 0
            obj.BlinkPhase = (obj.BlinkPhase + 1) Mod 20
            obj.BounceOffset += obj.BounceDirection * 0.6F
            If obj.BounceOffset > 4 Then
                obj.BounceDirection = -1
            ElseIf obj.BounceOffset < -4 Then
                obj.BounceDirection = 1
            End If

            ' Alternates 120 active ticks and 60 gap ticks; the arc turns only while it is active.
            If obj.HasShield Then
                obj.ShieldTimer -= 1
                If obj.ShieldTimer <= 0 Then
                    obj.ShieldActive = Not obj.ShieldActive
                    obj.ShieldTimer = If(obj.ShieldActive, obj.ShieldActiveDuration, obj.ShieldGapDuration)
                End If
                If obj.ShieldActive Then
                    obj.ShieldAngle += obj.ShieldRotationSpeed
                    If obj.ShieldAngle >= 360 Then obj.ShieldAngle -= 360
                End If
            End If
        Next

        ' Queued objects join at the end of the tick, so they first move on the next tick.
        If pendingSpawns.Count > 0 Then
            movingObjects.AddRange(pendingSpawns)
            pendingSpawns.Clear()
        End If

        ' Invalidate queues a repaint of the play area with the new state.
        playArea.Invalidate()
        lblScore.Text = $"Hits: {miniHits}   Misses: {miniMisses}"
        lblPoints.Text = $"Points: {totalPoints}"
    End Sub

    ''' <summary>
    ''' Runs once a second. When the clock reaches 0, it resets to gameTime, advances the level,
    ''' grants the level rewards at 3, 5 and 10, and opens the level-up screen, which stops both
    ''' timers; the new level's objects spawn only after Space.
    ''' </summary>
    Private Sub LevelTimerTick(sender As Object, e As EventArgs)
        currentTime -= 1
        If currentTime <= 0 Then
            currentTime = gameTime
            currentLevel += 1
            PlayLevelUpSound()

            Select Case currentLevel
                Case 3
                    UnlockReward("lvl3", "Level 3 Rookie!")
                Case 5
                    UnlockReward("lvl5", "Level 5 Master!")
                Case 10
                    UnlockReward("lvl10", "Level 10 Legend!")
            End Select
            ShowLevelUpScreen()
        End If
        lblTime.Text = $"Time: {currentTime}s  Level: {currentLevel}"
    End Sub

    Private Sub PlayArea_MouseClick(sender As Object, e As MouseEventArgs)
        ' Clicks while paused count as neither a hit nor a miss.
        If isPaused Then Exit Sub
        Dim clickPoint As New PointF(e.X, e.Y)
        Dim hitAnything As Boolean = False

        ' The list is walked backwards because later objects are painted on top, so the topmost
        ' one under the cursor is tested first. A destroyed saucer is removed by reference: the
        ' chain explosion before it may already have shifted its index.
        For i As Integer = movingObjects.Count - 1 To 0 Step -1
            Dim obj = movingObjects(i)
            Dim dx = clickPoint.X - obj.Position.X
            Dim dy = clickPoint.Y - obj.Position.Y
            Dim dist = Math.Sqrt(dx * dx + dy * dy)

            ' Tests the circle around Position and ignores the bob offset. Every branch below ends
            ' the loop, so one click affects at most one object.
            If dist <= obj.Radius Then
                hitAnything = True

                ' Power-ups add no hit and leave hitStreak alone, and the orb is replaced by a
                ' decoy, not a saucer.
                If obj.IsSpecial Then
                    Select Case obj.SpecialType
                        Case SpecialPower.SlowTime
                            ' Slows every object to 30% for 125 ticks (5 s), saving each velocity
                            ' for the expiry step.
                            slowActive = True
                            slowTimer = 125

                            For Each o In movingObjects
                                o.StoredSlowVelocity = o.Velocity
                                o.Velocity = New PointF(o.Velocity.X * 0.3F, o.Velocity.Y * 0.3F)
                            Next

                        Case SpecialPower.BonusPoints
                            totalPoints += 300

                        Case SpecialPower.FreezeUFOs
                            ' Stops every object, the boss included, for 100 ticks (4 s); frozen
                            ' objects skip movement and boss AI.
                            freezeActive = True
                            freezeTimer = 100

                            For Each f In movingObjects
                                f.StoredFreezeVelocity = f.Velocity
                                f.Velocity = New PointF(0, 0)
                                f.Accel = New PointF(0, 0)
                                f.IsFrozen = True
                            Next
                    End Select
                    ' Removing by index works here because nothing has changed the list yet in
                    ' this pass.
                    movingObjects.RemoveAt(i)
                    SpawnRandomObject(isUFO:=False, level:=currentLevel)
                    Exit For
                End If

                If obj.IsAlienCraft Then
                    ' A shield blocks only while it has HP left and is in its active phase.
                    If obj.HasShield AndAlso obj.ShieldHP > 0 AndAlso obj.ShieldActive Then
                        ' With screen Y pointing down, Atan2 gives degrees clockwise from +X,
                        ' matching DrawArc; negative results are moved into 0–360.
                        Dim angleFromCenter As Double = Math.Atan2(dy, dx) * 180 / Math.PI
                        If angleFromCenter < 0 Then angleFromCenter += 360
                        Dim shieldStart As Single = obj.ShieldAngle
                        Dim shieldEnd As Single = (obj.ShieldAngle + obj.ShieldArcSize) Mod 360
                        Dim inShieldArc As Boolean

                        ' When the arc crosses 0 degrees, shieldEnd is smaller than shieldStart.
                        ' Start 300 and size 110 give end 50, so a click at 20 degrees is inside
                        ' the arc.
                        If shieldStart < shieldEnd Then
                            inShieldArc = (angleFromCenter >= shieldStart AndAlso angleFromCenter <= shieldEnd)
                        Else
                            inShieldArc = (angleFromCenter >= shieldStart OrElse angleFromCenter <= shieldEnd)
                        End If

                        ' A blocked click costs a shield point but counts as neither a hit nor a
                        ' miss, loses no life and keeps the streak.
                        If inShieldArc Then
                            obj.ShieldHP -= 1
                            PlayMissSound()

                            hitEffects.Add(New HitEffect With {
                                .Position = obj.Position,
                                .Radius = obj.Radius + 6,
                                .MaxRadius = obj.Radius + 30,
                                .Life = 12,
                                .Type = 1
                            })

                            If obj.ShieldHP <= 0 Then
                                obj.HasShield = False
                                hitEffects.Add(New HitEffect With {
                                    .Position = obj.Position,
                                    .Radius = obj.Radius,
                                    .MaxRadius = obj.Radius + 45,
                                    .Life = 18,
                                    .Type = 0
                                })
                            End If
                            Exit For
                        End If
                    End If

                    ' Any click that gets past the shield counts as a hit, even when the saucer
                    ' survives it.
                    miniHits += 1
                    PlayHitSound()

                    ' These test exact counts, and the reward keys stop any repeat.
                    If miniHits = 25 Then UnlockReward("hits25", "Sharpshooter: 25 Hits!")
                    If miniHits = 50 Then UnlockReward("hits50", "Elite Hunter: 50 Hits!")
                    If miniHits = 100 Then UnlockReward("hits100", "UFO Slayer: 100 Hits!")
                    ' The point thresholds are checked before this click's points are added.
                    If totalPoints >= 5000 Then UnlockReward("points5k", "5,000 Points! Bonus Achieved!")
                    If totalPoints >= 10000 Then UnlockReward("points10k", "10,000 Points! Master Scorer!")
                    obj.HitPoints -= 1
                    ' Any boss hit that leaves its HP at a multiple of 5 queues a wave of minions,
                    ' so a 20 HP boss calls them at 15, 10, 5 and 0.
                    If obj.Type = UFOType.Boss AndAlso obj.HitPoints Mod 5 = 0 Then
                        SpawnBossMinions(obj)
                    End If

                    If obj.HitPoints <= 0 Then
                        ' The blast skips this saucer because its HitPoints is already at or below
                        ' 0.
                        TriggerChainExplosion(obj.Position)

                        If obj.IsVolatile Then
                            Dim explosionChance As Double = obj.VolatileChainChance
                            ' The chance is 0.45 plus 0.05 per streak step. A streak of 4 gives
                            ' 0.65, and a streak of 11 or more makes the second blast certain.
                            explosionChance += (hitStreak * 0.05)

                            If rnd.NextDouble() < explosionChance Then
                                ' The second call starts with a new exploded set, so saucers
                                ' within range that survived the first blast are struck once more.
                                TriggerChainExplosion(obj.Position)
                            Else
                                hitEffects.Add(New HitEffect With {
                                    .Position = obj.Position,
                                    .Radius = 14,
                                    .MaxRadius = 45,
                                    .Life = 14,
                                    .Type = 1
                                })
                            End If
                        End If

                        ' A boss kill gives bonus points, one life, 10% on the multiplier and a
                        ' reward keyed by kill count, so each kill is shown. A normal saucer
                        ' replaces the boss, and the loop ends before the regular scoring below.
                        If obj.Type = UFOType.Boss Then
                            totalPoints += BossBonusPoints
                            remainingLives += 1
                            lblLives.Text = $"Lives: {remainingLives}"
                            bossKills += 1
                            permanentPointMultiplier += 0.1
                            UnlockReward($"boss{bossKills}",
                            "BOSS DESTROYED!" & vbCrLf &
                            $"+{BossBonusPoints} pts  |  +1 Life  |  +10% Score Bonus")
                            movingObjects.Remove(obj)
                            SpawnRandomObject(True, currentLevel)
                            Exit For
                        End If
                    End If

                    ' A saucer that survives gets a small flash and 30% more speed, with no points
                    ' and no change to hitStreak.
                    If obj.HitPoints > 0 Then
                        hitEffects.Add(New HitEffect With {
                            .Position = obj.Position,
                            .Radius = 6,
                            .MaxRadius = 25,
                            .Life = 10,
                            .Type = 0
                        })

                        obj.Velocity = New PointF(obj.Velocity.X * 1.3F,
                                                obj.Velocity.Y * 1.3F)
                        Exit For
                    End If

                    ' Scoring example at multiplier 1.0, level 2, with a streak of 2 before this
                    ' kill. A SmallFast destroyed 600 ms after its spawn and 400 ms after the
                    ' previous kill earns 100 base + 200 spawn + 75 type + 100 streak (50 × 2) +
                    ' 152 quick (100 + 16 + 36) + 71 small (50 + 6 + 15) = 698.
                    totalPoints += CInt(pointsUFO * permanentPointMultiplier)
                    Dim clickTime As DateTime = DateTime.Now
                    Dim delay = (clickTime - obj.SpawnTime).TotalMilliseconds

                    ' Only the base, quick and small bonuses are scaled by the multiplier; this
                    ' bonus, the type bonus and the streak bonus are not.
                    If delay <= 800 Then totalPoints += 200

                    Select Case obj.Type
                        Case UFOType.SmallFast
                            totalPoints += 75
                        Case UFOType.MediumNormal
                            totalPoints += 25
                        Case UFOType.LargeSlow
                            totalPoints += 150
                    End Select

                    ' A VolatileBlue has radius 22, so the strict test below denies it the
                    ' small-target bonus.
                    If obj.Type = UFOType.VolatileBlue Then totalPoints += 200
                    hitStreak += 1

                    If hitStreak > 1 Then
                        Dim streakPoints As Integer = streakBonus * (hitStreak - 1)
                        totalPoints += streakPoints
                    End If

                    ' Uses the streak that already counts this kill.
                    fastPoints = 100 + (currentLevel * 8) + (hitStreak * 12)

                    ' The gap is measured from the previous kill, not from the previous click.
                    If (clickTime - hitTime).TotalMilliseconds <= 500 Then
                        totalPoints += CInt(fastPoints * permanentPointMultiplier)
                    End If

                    hitTime = clickTime
                    bonusPoints = 50 + (currentLevel * 3) + (hitStreak * 5)
                    ' Among spawned saucers only SmallFast (radius 18) qualifies, and SmallFast
                    ' boss minions do too.
                    If obj.Radius < 22 Then
                        totalPoints += CInt(bonusPoints * permanentPointMultiplier)
                    End If

                    ' A flash, a ring and eight sparks flying out in random directions at 2–5 px
                    ' per tick.
                    hitEffects.Add(New HitEffect With {
                        .Position = obj.Position,
                        .Radius = 8,
                        .MaxRadius = 40,
                        .Life = 12,
                        .Type = 0
                    })

                    hitEffects.Add(New HitEffect With {
                        .Position = obj.Position,
                        .Radius = 15,
                        .MaxRadius = 70,
                        .Life = 18,
                        .Type = 1
                    })

                    For p = 1 To 8
                        Dim angle = rnd.NextDouble() * Math.PI * 2
                        Dim speed = 2 + (rnd.NextDouble() * 3)
                        hitEffects.Add(New HitEffect With {
                            .Position = obj.Position,
                            .Radius = 4,
                            .MaxRadius = 4,
                            .Velocity = New PointF(Math.Cos(angle) * speed, Math.Sin(angle) * speed),
                            .Life = 15,
                            .Type = 2
                        })
                    Next

                    ' A fresh saucer replaces each destroyed one, so the saucer count stays level.
                    movingObjects.Remove(obj)
                    SpawnRandomObject(True, currentLevel)

                Else
                    ' A non-alien object, whether decoy, boss projectile or decoy minion, stays in
                    ' play; the click costs a miss, the streak and a life.
                    miniMisses += 1
                    PlayMissSound()
                    hitStreak = 0
                    LoseLife()
                End If

                Exit For
            End If
        Next

        ' Runs after every click that isn't ignored for pause, including blocked shield clicks and
        ' power-ups.
        AdjustDifficulty()

        ' An empty click costs the same as clicking a decoy.
        If Not hitAnything Then
            miniMisses += 1
            PlayMissSound()
            hitStreak = 0
            LoseLife()
        End If
    End Sub

    ''' <summary>
    ''' Ends the game but keeps the window: timers stop, clicks are blocked, and Stop and Pause stay
    ''' disabled until Restart. LoseLife also calls this when lives run out, and the autosave runs
    ''' before the score is appended.
    ''' </summary>
    Private Sub StopMiniGame(sender As Object, e As EventArgs)
        btnStop.Enabled = False
        btnPause.Enabled = False
        tmrMini.Stop()
        tmrLevel.Stop()
        isPaused = True
        If chkAutoSave.Checked Then SaveGame()
        SaveScore(totalPoints)
        MessageBox.Show(
        "Game ended." & vbCrLf &
        $"Hits: {miniHits}   Misses: {miniMisses}" & vbCrLf &
        $"Lives Remaining: {remainingLives}" & vbCrLf &
        $"Reached Level: {currentLevel}" & vbCrLf &
        $"Total Points: {totalPoints}",
        "Interstellar Click Patrol Results",
        MessageBoxButtons.OK,
        MessageBoxIcon.Information
    )
        ' Reads the file just appended to, so the new score is ranked.
        Dim topScores = LoadTopScores(10)
        Dim scoreForm As New HighScoresForm(topScores)
        scoreForm.ShowDialog()
    End Sub

    Private Sub ViewHighScores(sender As Object, e As EventArgs)
        Dim topScores = LoadTopScores(10)
        Dim scoreForm As New HighScoresForm(topScores)
        scoreForm.ShowDialog()
    End Sub

    ''' <summary>
    ''' Toggle. Stopping both timers already halts everything, and the velocity snapshot puts each
    ''' object back as it was on resume.
    ''' </summary>
    Private Sub PauseMiniGame(sender As Object, e As EventArgs)

        If Not isPaused Then
            tmrMini.Stop()
            tmrLevel.Stop()

            For Each obj In movingObjects
                obj.StoredVelocity = obj.Velocity
                obj.Velocity = New PointF(0, 0)
            Next

            btnPause.Text = "Resume"
            isPaused = True
        Else
            tmrMini.Start()
            tmrLevel.Start()

            For Each obj In movingObjects
                obj.Velocity = obj.StoredVelocity
            Next

            btnPause.Text = "Pause"
            isPaused = False
        End If
    End Sub

    ''' <summary>
    ''' Each line is "timestamp | N points". The date format contains no '|', so LoadTopScores finds
    ''' the points after the first separator.
    ''' </summary>
    Private Sub SaveScore(points As Integer)
        Dim folder = System.IO.Path.GetDirectoryName(scoresFile)

        If Not System.IO.Directory.Exists(folder) Then
            System.IO.Directory.CreateDirectory(folder)
        End If
        System.IO.File.AppendAllText(scoresFile, $"{Date.Now:yyyy-MM-dd HH:mm:ss} | {points} points{Environment.NewLine}")
    End Sub

    ''' <summary>
    ''' Ranks the raw lines by the number after the first '|' and returns the top maxCount lines as
    ''' written. Lines without a '|' or with unparsable points rank as 0, and OrderByDescending is
    ''' stable, so ties keep their file order.
    ''' </summary>
    Public Shared Function LoadTopScores(Optional maxCount As Integer = 10) As List(Of String)
        If Not System.IO.File.Exists(scoresFile) Then
            Return New List(Of String)()
        End If
        Dim allScores As String() = System.IO.File.ReadAllLines(scoresFile)

        Return allScores.OrderByDescending(Function(line)
                                                      Dim parts = line.Split("|"c)
                                                      If parts.Length < 2 Then Return 0
                                                      Dim pointsPart = parts(1).Replace("points", "").Trim()
                                                      Dim pointsVal As Integer
                                                      Integer.TryParse(pointsPart, pointsVal)
                                                      Return pointsVal
                                                  End Function).Take(maxCount).ToList()
    End Function

    ''' <summary>
    ''' At 0 lives the game stops. On dropping to exactly 1 life, the decoy chance falls by 0.1 and
    ''' saucer speed by 0.6, once.
    ''' </summary>
    Private Sub LoseLife()
        remainingLives -= 1
        lblLives.Text = $"Lives: {remainingLives}"

        If remainingLives <= 0 Then
            StopMiniGame(Nothing, Nothing)
        ElseIf remainingLives = 1 Then
            dDecoyChance -= 0.1
            dUfoSpeed -= 0.6F
        End If
    End Sub

    ''' <summary>
    ''' Adapts to accuracy once there are at least 5 clicks: above 75% hits makes the game harder,
    ''' below 50% makes it easier, and anything in between changes nothing. It runs on every click,
    ''' so the steps add up. Example: 8 hits and 2 misses (0.8) raise speed by 0.4 up to 12, spawn
    ''' count by 1 up to 40 and decoy chance by 0.03 up to 0.75, and lower the special chance by
    ''' 0.01 down to 0.06.
    ''' </summary>
    Private Sub AdjustDifficulty()
        Dim totalClicks = miniHits + miniMisses
        If totalClicks < 5 Then Exit Sub
        Dim hitPercentage = miniHits / Math.Max(1, totalClicks)

        If hitPercentage > 0.75 Then
            dUfoSpeed = Math.Min(12, dUfoSpeed + 0.4F)
            dSpawnCount = Math.Min(40, dSpawnCount + 1)
            dDecoyChance = Math.Min(0.75, dDecoyChance + 0.03)
            spawnChance = Math.Max(0.06, spawnChance - 0.01)
        ElseIf hitPercentage < 0.5 Then
            dUfoSpeed = Math.Max(2, dUfoSpeed - 0.3F)
            dSpawnCount = Math.Max(5, dSpawnCount - 1)
            dDecoyChance = Math.Max(0.25, dDecoyChance - 0.02)
            spawnChance = Math.Min(0.25, spawnChance + 0.02)
        End If
    End Sub

    ''' <summary>
    ''' Shows each key once per game, for 3 s. A one-shot timer hides the label and disposes itself.
    ''' A second reward within 3 s replaces the text, and the earlier timer still hides the label
    ''' when it fires.
    ''' </summary>
    Private Sub UnlockReward(ByVal key As String, ByVal message As String)
        If unlockedRewards.Contains(key) Then Exit Sub
        unlockedRewards.Add(key)
        rewardLabel.Text = message
        rewardLabel.Visible = True
        Dim hideTimer = New Timer() With {.Interval = 3000}

        AddHandler hideTimer.Tick,
        Sub()
            rewardLabel.Visible = False
            hideTimer.Stop()
            hideTimer.Dispose()
        End Sub
        hideTimer.Start()
    End Sub

    ''' <summary>
    ''' Writes eight '|'-separated fields, in the order LoadGame reads them, to the resume file and
    ''' to a timestamped copy in savedgames. Skipped when nothing has changed since the last save.
    ''' </summary>
    Private Sub SaveGame()
        Dim data As String =
        currentLevel & "|" &
        totalPoints & "|" &
        remainingLives & "|" &
        currentTime & "|" &
        miniHits & "|" &
        miniMisses & "|" &
        bossKills & "|" &
        permanentPointMultiplier

        If data = savedData Then Exit Sub
        System.IO.File.WriteAllText(saveFile, data)
        ' The copy's name has unpadded day-month-year-hour-minute-second and no extension, so two
        ' different saves in the same second share a name and the second overwrites the first.
        System.IO.File.WriteAllText(Application.StartupPath & "\savedgames\" & "savegame-" & Now.Day.ToString & "-" & Now.Month.ToString & "-" & Now.Year.ToString & "-" &
                                 Now.Hour.ToString & "-" & Now.Minute.ToString & "-" & Now.Second.ToString(), data)
        savedData = data
    End Sub

    ''' <summary>
    ''' Runs once from the constructor, after the labels and saveFile exist. It restores counters
    ''' and labels only: the objects on screen stay those spawned for level 1, and the loaded level
    ''' applies from the next SpawnObjectsForLevel.
    ''' </summary>
    Private Sub LoadGame()

        If Not System.IO.File.Exists(saveFile) Then Exit Sub
        Dim data = System.IO.File.ReadAllText(saveFile).Split("|"c)

        ' Fewer than eight fields leaves the fresh game as it is. CInt and CSng throw on
        ' non-numeric text, and nothing here catches that.
        If data.Length < 8 Then Exit Sub
        currentLevel = CInt(data(0))
        totalPoints = CInt(data(1))
        remainingLives = CInt(data(2))
        currentTime = CInt(data(3))
        miniHits = CInt(data(4))
        miniMisses = CInt(data(5))
        bossKills = CInt(data(6))
        permanentPointMultiplier = CSng(data(7))
        lblLives.Text = $"Lives: {remainingLives}"
        lblPoints.Text = $"Points: {totalPoints}"
        lblScore.Text = $"Hits: {miniHits}   Misses: {miniMisses}"
        lblTime.Text = $"Time: {currentTime}s  Level: {currentLevel}"
        ' The file is deleted after loading, so a save resumes once; a later autosave writes it
        ' again.
        System.IO.File.Delete(saveFile)
    End Sub

    ''' <summary>
    ''' Autosaves first. It then removes the old timers' handlers and disposes the timers, so they
    ''' can't tick into the new game, and rebuilds everything through InitializeMiniGame, which also
    ''' clears isPaused, the rewards and sound.
    ''' </summary>
    Private Sub RestartMiniGame(sender As Object, e As EventArgs)
        If chkAutoSave.Checked Then SaveGame()
        btnStop.Enabled = True
        btnPause.Enabled = True
        tmrMini.Stop()
        tmrLevel.Stop()
        RemoveHandler tmrMini.Tick, AddressOf MiniTimerTick
        tmrMini.Dispose()
        RemoveHandler tmrLevel.Tick, AddressOf LevelTimerTick
        tmrLevel.Dispose()
        ' Disposes the old play panel and level-up overlay, which also takes them out of
        ' pnlContent; InitializeMiniGame and CreateLevelUpOverlay add fresh ones.
        While pnlContent.Controls.Count > 0
            pnlContent.Controls(0).Dispose()
        End While
        InitializeMiniGame()
    End Sub

    Private Sub QuitMiniGame(sender As Object, e As EventArgs)
        Dim dr = MessageBox.Show("Quit the game?", "Quit",
                                       MessageBoxButtons.YesNo,
                                       MessageBoxIcon.Question)

        ' The timers stop before Close. Close raises FormClosing, where the autosave runs.
        If dr = DialogResult.Yes Then
            tmrMini.Stop()
            tmrLevel.Stop()
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' The button text names the action its next click performs.
    ''' </summary>
    Private Sub MuteSound(sender As Object, e As EventArgs)

        If soundEnabled Then
            soundEnabled = False
            btnMute.Text = "Sound On"
        Else
            soundEnabled = True
            btnMute.Text = "Sound Off"
        End If
    End Sub

    ''' <summary>
    ''' Stops the timers before the base method raises FormClosing, so no tick runs while the
    ''' autosave handler writes. The null-conditional calls skip a timer that was never created.
    ''' </summary>
    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        tmrMini?.Stop()
        tmrLevel?.Stop()
        MyBase.OnFormClosing(e)
    End Sub

    ''' <summary>
    ''' The boss sits at least 80 px from each edge, with a 60 px radius. It gets no level speed
    ''' factor: each velocity component is within ±0.175 × dUfoSpeed, and ApplyBossMovementPattern
    ''' drives it from then on.
    ''' </summary>
    Private Sub SpawnBossUFO(level As Integer)
        Dim boss As New MovingObject With {
        .Position = New PointF(rnd.Next(80, playArea.Width - 80), rnd.Next(80, playArea.Height - 80)),
        .IsAlienCraft = True,
        .Type = UFOType.Boss,
        .Radius = 60,
        .HitPoints = BossBaseHP + (level \ BossLevelInterval) * 5,
        .MaxHitPoints = BossBaseHP + (level \ BossLevelInterval) * 5,
        .SpeedMultiplier = 0.35F,
        .SpawnTime = DateTime.Now
    }

        Dim speed As Single = dUfoSpeed * boss.SpeedMultiplier
        boss.Velocity = New PointF(CSng((rnd.NextDouble() - 0.5) * speed), CSng((rnd.NextDouble() - 0.5) * speed))

        movingObjects.Add(boss)
    End Sub

    ''' <summary>
    ''' While the cooldown runs, the boss only counts down. Then it picks one of three attacks with
    ''' equal chance and sets a new cooldown of 120, 180 or 200 ticks (4.8, 7.2 or 8 s).
    ''' </summary>
    Private Sub HandleBossBehavior(ByVal boss As MovingObject)
        If boss.BossCooldown > 0 Then
            boss.BossCooldown -= 1
            Exit Sub
        End If
        Dim choice = rnd.Next(3)
        boss.BossAttack = CType(choice + 1, BossAttackType)

        Select Case boss.BossAttack
            Case BossAttackType.RadialBurst
                FireBossRadialBurst(boss)
                boss.BossCooldown = 120
            Case BossAttackType.ChargeDash
                boss.IsCharging = True
                boss.BossAttackTimer = 40
                ' Components are within ±9 px per tick. The MaxSpeed cap of 12 still applies and
                ' the orbit push keeps adding, until the charge timer cuts the velocity to 30%.
                boss.Velocity = New PointF(CSng((rnd.NextDouble() - 0.5) * 18),
                                       CSng((rnd.NextDouble() - 0.5) * 18))
                boss.BossCooldown = 180
            Case BossAttackType.GravityPulse
                ApplyGravityPulse(boss)
                boss.BossCooldown = 200
        End Select
    End Sub

    ''' <summary>
    ''' Twelve projectiles 30 degrees apart at 6 px per tick, queued in pendingSpawns because this
    ''' runs inside MiniTimerTick's For Each. PointF is a structure, so each projectile starts at
    ''' its own copy of the boss position. Clicks never remove them; the list is cleared for a new
    ''' level or a new game.
    ''' </summary>
    Private Sub FireBossRadialBurst(boss As MovingObject)
        Dim count = 12

        For i = 0 To count - 1
            Dim angle = (2 * Math.PI / count) * i
            Dim proj As New BossProjectile With {
        .Position = boss.Position,
        .Radius = 8,
        .Velocity = New PointF(Math.Cos(angle) * 6, Math.Sin(angle) * 6),
        .IsAlienCraft = False
    }
            pendingSpawns.Add(proj)
        Next
    End Sub

    ''' <summary>
    ''' Pulls every other object within 250 px toward the boss by adding 3.5 px per tick to its
    ''' velocity along the unit direction. The 1 px floor avoids dividing by a near-zero distance.
    ''' </summary>
    Private Sub ApplyGravityPulse(boss As MovingObject)

        For Each obj In movingObjects
            If obj Is boss Then Continue For
            Dim dx = boss.Position.X - obj.Position.X
            Dim dy = boss.Position.Y - obj.Position.Y
            Dim dist = Math.Sqrt(dx * dx + dy * dy)
            If dist >= 250 OrElse dist <= 1 Then Continue For
            Dim pullStrength As Single = 3.5

            obj.Velocity = New PointF(
            obj.Velocity.X + CSng(dx / dist * pullStrength),
            obj.Velocity.Y + CSng(dy / dist * pullStrength))
        Next
    End Sub

    ''' <summary>
    ''' Adds a 0.6 push in the direction of RotationAngle, which turns 5.8 degrees per tick overall,
    ''' so the boss loops about every 62 ticks. It also pulls toward the panel centre by 0.0005 per
    ''' pixel, which is 0.1 px per tick at 200 px off. MaxSpeed bounds the result.
    ''' </summary>
    Private Sub ApplyBossMovementPattern(boss As MovingObject)
        Dim centerX As Single = playArea.Width / 2
        Dim centerY As Single = playArea.Height / 2

        boss.RotationAngle += 0.8F
        If boss.RotationAngle >= 360 Then boss.RotationAngle = 0
        Dim radians As Double = boss.RotationAngle * Math.PI / 180
        Dim orbitPush As Single = 0.6F
        boss.Velocity = New PointF(
        boss.Velocity.X + Math.Cos(radians) * orbitPush,
        boss.Velocity.Y + Math.Sin(radians) * orbitPush)
        Dim distX = centerX - boss.Position.X
        Dim distY = centerY - boss.Position.Y
        boss.Velocity = New PointF(
        boss.Velocity.X + distX * 0.0005F,
        boss.Velocity.Y + distY * 0.0005F)
    End Sub

    ''' <summary>
    ''' Queues BossMinionCount minions in pendingSpawns. It is called from the tick for timed waves
    ''' and from the click handler on damage.
    ''' </summary>
    Private Sub SpawnBossMinions(boss As MovingObject)

        For i As Integer = 1 To BossMinionCount
            ' About 60% of minions have isUFO True and become 1-HP SmallFast alien craft
            ' moving at up to 1.6 × dUfoSpeed. The rest are non-alien and cost a life when
            ' clicked. Offsets run from −80 to 79 px around the boss, so a minion can start
            ' outside the play area; the wall step pulls it back in on its first move.
            Dim isUFO As Boolean = (rnd.NextDouble() > BossDecoyChance)

            Dim minion As New MovingObject With {
            .Position = New PointF(
                boss.Position.X + rnd.Next(-80, 80),
                boss.Position.Y + rnd.Next(-80, 80)
            ),
            .IsAlienCraft = isUFO,
            .SpawnTime = DateTime.Now
        }

            If isUFO Then
                minion.Type = UFOType.SmallFast
                minion.Radius = 18
                minion.HitPoints = 1
                minion.MaxHitPoints = 1
                minion.SpeedMultiplier = 2.2F
                ' SpeedMultiplier is recorded, but the velocity uses this 1.6 factor and no level
                ' factor.
                Dim v = dUfoSpeed * 1.6F
                minion.Velocity = New PointF(CSng((rnd.NextDouble() - 0.5) * v), CSng((rnd.NextDouble() - 0.5) * v))
            Else
                ' Decoy minions are 22–31 px in radius.
                minion.Radius = rnd.Next(22, 32)
                minion.HitPoints = 1
                minion.Velocity = New PointF(CSng((rnd.NextDouble() - 0.5) * dUfoSpeed), CSng((rnd.NextDouble() - 0.5) * dUfoSpeed))
            End If

            pendingSpawns.Add(minion)
        Next
    End Sub

    ''' <summary>
    ''' Every close, including Quit and the title-bar button, autosaves when the box is checked.
    ''' </summary>
    Private Sub Form1_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        If chkAutoSave.Checked Then
            SaveGame()
        End If
    End Sub

    ''' <summary>
    ''' Breadth-first blast: each centre damages alien craft within ChainExplosionRadius, and each
    ''' one destroyed becomes the next centre. Example: A dies, and B, 100 px away with 1 HP, dies
    ''' and is queued; C, 110 px from B but 200 px from A, then falls in B's wave.
    ''' </summary>
    Private Sub TriggerChainExplosion(origin As PointF, Optional ignoreBoss As Boolean = True)
        Dim waveQueue As New Queue(Of PointF)()
        ' Each object takes at most one hit per call, however many waves reach it.
        Dim explodedObjects As New HashSet(Of MovingObject)()
        waveQueue.Enqueue(origin)

        While waveQueue.Count > 0
            Dim p = waveQueue.Dequeue()

            hitEffects.Add(New HitEffect With {
            .Position = p,
            .Radius = 20,
            .MaxRadius = ChainExplosionRadius,
            .Life = 18,
            .Type = 1
        })

            ' Same backward walk as the click handler: removing index i and appending a
            ' replacement never shifts an object this pass still has to test. Replacements land
            ' past the starting index, so this wave skips them, though a later wave can still
            ' reach them.
            ' A saucer already at zero hit points, such as the one whose destruction set off the
            ' blast, is not struck again.
            For i As Integer = movingObjects.Count - 1 To 0 Step -1
                Dim other = movingObjects(i)
                If explodedObjects.Contains(other) OrElse other.HitPoints <= 0 Then
                    Continue For
                End If

                If Not other.IsAlienCraft Then
                    Continue For
                End If

                ' The default is True and both calls here use it, so blasts never damage the boss.
                If ignoreBoss AndAlso other.Type = UFOType.Boss Then
                    Continue For
                End If

                Dim dx As Single = other.Position.X - p.X
                Dim dy As Single = other.Position.Y - p.Y
                Dim dist = Math.Sqrt(dx * dx + dy * dy)

                If dist <= ChainExplosionRadius Then
                    explodedObjects.Add(other)
                    other.HitPoints -= ChainExplosionDamage

                    hitEffects.Add(New HitEffect With {
                    .Position = other.Position,
                    .Radius = 6,
                    .MaxRadius = 30,
                    .Life = 10,
                    .Type = 0
                })

                    ' Chain kills add a hit and points, but no streak, sound or kill bonuses.
                    If other.HitPoints <= 0 Then
                        waveQueue.Enqueue(other.Position)
                        movingObjects.RemoveAt(i)
                        SpawnRandomObject(True, currentLevel)

                        miniHits += 1
                        ' 100 × 0.75 × multiplier gives 75 points at 1.0 and 90 at 1.2.
                        totalPoints += CInt(pointsUFO * 0.75F * permanentPointMultiplier)
                    End If
                End If
            Next
        End While
    End Sub

    ''' <summary>
    ''' Built once per game and hidden until ShowLevelUpScreen. It is added last to pnlContent and
    ''' brought to the front, so it covers the play panel when shown.
    ''' </summary>
    Private Sub CreateLevelUpOverlay()
        levelUpOverlay = New Panel With {
        .Dock = DockStyle.Fill,
        .BackColor = Color.FromArgb(200, 0, 0, 0),
        .Visible = False
    }

        levelUpLabel = New Label With {
        .Dock = DockStyle.Fill,
        .TextAlign = ContentAlignment.MiddleCenter,
        .ForeColor = Color.Gold,
        .Font = New Font("Segoe UI", 28, FontStyle.Bold),
        .Text = ""
    }

        levelUpOverlay.Controls.Add(levelUpLabel)
        pnlContent.Controls.Add(levelUpOverlay)
        levelUpOverlay.BringToFront()
    End Sub

    ''' <summary>
    ''' Halts play between levels: both timers stop, clicks are blocked and Space is armed.
    ''' LevelTimerTick has already reset the clock.
    ''' </summary>
    Private Sub ShowLevelUpScreen()
        tmrMini.Stop()
        tmrLevel.Stop()
        isPaused = True
        waitingForSpace = True

        levelUpLabel.Text =
        $"LEVEL {currentLevel} REACHED!" & vbCrLf & vbCrLf &
        "Press SPACE to continue"

        levelUpOverlay.Visible = True
    End Sub

    ''' <summary>
    ''' Hides the overlay, spawns the new level's objects in place of all current ones, then
    ''' restarts both timers.
    ''' </summary>
    Private Sub ResumeAfterLevelUp()

        levelUpOverlay.Visible = False
        waitingForSpace = False
        isPaused = False
        SpawnObjectsForLevel(currentLevel)

        tmrMini.Start()
        tmrLevel.Start()
    End Sub

    ''' <summary>
    ''' KeyPreview routes keys here first. Space only matters while the level-up screen is waiting,
    ''' and Handled keeps the focused control from also acting on that key.
    ''' </summary>
    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        MyBase.OnKeyDown(e)

        If waitingForSpace AndAlso e.KeyCode = Keys.Space Then
            ResumeAfterLevelUp()
            e.Handled = True
        End If
    End Sub
End Class
