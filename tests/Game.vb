Imports System.IO
Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Builds the game's Form1 as Program.Main does and drives it as a player would: its own
''' handlers called as their events call them, its private fields read through reflection, and
''' its modal boxes answered by a timer that ticks inside their loops. The game's own timers are
''' stopped, so that each test makes its ticks itself.
''' </summary>
Friend Class Game
    Implements IDisposable

    Public Shared ReadOnly Folder As String = Application.StartupPath
    Public Shared ReadOnly OK As Action(Of Form) = Sub(box) box.DialogResult = DialogResult.OK
    Public Shared ReadOnly Yes As Action(Of Form) = Sub(box) box.DialogResult = DialogResult.Yes
    Public Shared ReadOnly No As Action(Of Form) = Sub(box) box.DialogResult = DialogResult.No
    Public ReadOnly Form As Form1

    ''' <summary>
    ''' Starts a game, answering its help box. Unless told to keep them, the files an earlier
    ''' test left beside the runner (scores, save game, savedgames) are removed first. What
    ''' the game spawns from then on appears in the play area's bottom-right corner, away from
    ''' the objects a test places.
    ''' </summary>
    Public Sub New(Optional keepFiles As Boolean = False)
        If Not keepFiles Then
            File.Delete(FilePath("scores.txt"))
            File.Delete(FilePath("savegame.txt"))
            If Directory.Exists(FilePath("savedgames")) Then Directory.Delete(FilePath("savedgames"), True)
        End If
        Dim built As Form1 = Nothing
        Assert.Equal({"How to Play"}, Answering(Sub() built = New Form1(), OK))
        Form = built
        StopClocks()
        SetField("rnd", New CornerRandom())
    End Sub

    Public Sub New(running As Form1)
        Form = running
    End Sub

    Public Shared Function FilePath(name As String) As String
        Return Path.Combine(Folder, name)
    End Function

    ''' <summary>
    ''' Runs the action while a timer answers, in order, the modal boxes that it opens; each
    ''' answer is posted to the box's own loop. A box beyond them, or one that its answer does
    ''' not fit, is closed, so that a wrong box fails the test rather than hanging it. Fails
    ''' unless every answer was used; returns the boxes' captions, in order.
    ''' </summary>
    Public Shared Function Answering(action As Action, ParamArray replies As Action(Of Form)()) As List(Of String)
        Dim boxes As New List(Of String)
        Dim pending As New Queue(Of Action(Of Form))(replies)
        Dim answered As New HashSet(Of Form)
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick,
            Sub()
                Dim box = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Modal AndAlso Not answered.Contains(f))
                If box Is Nothing Then Return
                answered.Add(box)
                boxes.Add(box.Text)
                Dim reply = If(pending.Count > 0, pending.Dequeue(), Sub(unexpected As Form) unexpected.Close())
                box.BeginInvoke(Sub()
                                    Try
                                        reply(box)
                                    Catch
                                        box.Close()
                                    End Try
                                End Sub)
            End Sub
        timer.Start()
        Try
            action()
        Finally
            timer.Dispose()
        End Try
        Assert.Empty(pending)
        Return boxes
    End Function

    Public Function Field(Of T)(name As String) As T
        Return CType(GetType(Form1).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Form), T)
    End Function

    Public Sub SetField(name As String, value As Object)
        GetType(Form1).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(Form, value)
    End Sub

    Public Sub Invoke(name As String, ParamArray args As Object())
        GetType(Form1).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Form, args)
    End Sub

    Public ReadOnly Property Objects As List(Of Form1.MovingObject)
        Get
            Return Field(Of List(Of Form1.MovingObject))("movingObjects")
        End Get
    End Property

    Public ReadOnly Property PlayArea As Control
        Get
            Return Field(Of Control)("playArea")
        End Get
    End Property

    ''' <summary>The game's 40 ms and level timers, as they are now.</summary>
    Public ReadOnly Property Clocks As Timer()
        Get
            Return {Field(Of Timer)("tmrMini"), Field(Of Timer)("tmrLevel")}
        End Get
    End Property

    Public Sub StopClocks()
        Array.ForEach(Clocks, Sub(clock) clock.Stop())
    End Sub

    ''' <summary>The 40 ms tick, as its timer raises it.</summary>
    Public Sub Tick(Optional count As Integer = 1)
        For i = 1 To count
            Invoke("MiniTimerTick", Form, EventArgs.Empty)
        Next
    End Sub

    Public Sub LevelTick()
        Invoke("LevelTimerTick", Form, EventArgs.Empty)
    End Sub

    Public Sub ClickAt(x As Single, y As Single)
        Invoke("PlayArea_MouseClick", PlayArea, New MouseEventArgs(MouseButtons.Left, 1, CInt(x), CInt(y), 0))
    End Sub

    Public Sub Shoot(target As Form1.MovingObject)
        ClickAt(target.Position.X, target.Position.Y)
    End Sub

    Public Sub PressSpace()
        Invoke("OnKeyDown", New KeyEventArgs(Keys.Space))
    End Sub

    ''' <summary>Clicks the button with this text, in the game or in a box.</summary>
    Public Shared Sub Press(owner As Control, text As String)
        FindButton(owner, text).PerformClick()
    End Sub

    Public Sub Press(text As String)
        Press(Form, text)
    End Sub

    Private Shared Function FindButton(owner As Control, text As String) As Button
        For Each child As Control In owner.Controls
            If TypeOf child Is Button AndAlso child.Text = text Then Return CType(child, Button)
            Dim inner = FindButton(child, text)
            If inner IsNot Nothing Then Return inner
        Next
        Return Nothing
    End Function

    ''' <summary>An answer to a High Scores box: keeps the lines it lists, then closes it.</summary>
    Public Shared Function ListInto(lines As List(Of String)) As Action(Of Form)
        Return Sub(box)
                   Dim list = CType(box.GetType().GetField("lst", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box), ListBox)
                   lines.AddRange(list.Items.Cast(Of String)())
                   box.Close()
               End Sub
    End Function

    ''' <summary>Levels the clock down to the next level and presses Space on its screen.</summary>
    Public Sub ReachLevel(level As Integer)
        SetField("currentLevel", level - 1)
        SetField("currentTime", 1)
        LevelTick()
        PressSpace()
        StopClocks()
    End Sub

    ''' <summary>Adds a saucer that spawned a minute ago, so it earns no quick-shot bonus.</summary>
    Public Function Saucer(x As Single, y As Single, Optional type As Form1.UFOType = Form1.UFOType.MediumNormal,
                           Optional hitPoints As Integer = 1, Optional radius As Integer = 26) As Form1.MovingObject
        Dim obj As New Form1.MovingObject With {
            .Position = New PointF(x, y), .IsAlienCraft = True, .Type = type, .Radius = radius,
            .HitPoints = hitPoints, .MaxHitPoints = hitPoints, .IsVolatile = type = Form1.UFOType.VolatileBlue,
            .Velocity = New PointF(2, 1), .SpawnTime = DateTime.Now.AddMinutes(-1)
        }
        Objects.Add(obj)
        Return obj
    End Function

    Public Function Decoy(x As Single, y As Single) As Form1.MovingObject
        Dim obj As New Form1.MovingObject With {.Position = New PointF(x, y), .Radius = 26, .Velocity = New PointF(-1, 2)}
        Objects.Add(obj)
        Return obj
    End Function

    ''' <summary>Draws every whole number at the top of its range.</summary>
    Private Class CornerRandom
        Inherits Random
        Public Overrides Function [Next](minValue As Integer, maxValue As Integer) As Integer
            Return maxValue - 1
        End Function
    End Class

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Form.IsDisposed Then
            StopClocks()
            Form.Dispose()
        End If
    End Sub
End Class
