' Plain data holders for a game: moving objects with motion, display and health fields,
' short-lived hit effects, background stars and rectangular obstacles, plus two enums tagging
' object size and special power. The classes hold state only and have no update logic of their
' own. A Panel subclass turns on double buffering so frequent repaints draw off-screen first.
Imports System.Drawing

Public Enum UFOType
    SmallFast = 0
    MediumNormal = 1
    LargeSlow = 2
End Enum


Public Enum SpecialPower
    ''' <summary>
    ''' None is zero, the enum's default value, which matches the SpecialType default on
    ''' MovingObject.
    ''' </summary>
    None = 0
    SlowTime = 1
    BonusPoints = 2
    FreezeUFOs = 3
End Enum

Public Class MovingObject
    Public Property Position As PointF
    Public Property Velocity As PointF
    Public Property Radius As Integer
    Public Property IsAlienCraft As Boolean
    Public Property StoredVelocity As PointF
    Public Property IsSpecial As Boolean = False
    Public Property SpecialType As SpecialPower = SpecialPower.None
    Public Property RotationAngle As Single = 0.0F
    Public Property BlinkPhase As Integer = 0
    Public Property BounceOffset As Single = 0.0F
    Public Property BounceDirection As Integer = 1
    Public Property Type As UFOType = UFOType.MediumNormal
    ''' <summary>
    ''' Both default to 1, so an object left at defaults starts at full health.
    ''' </summary>
    Public Property HitPoints As Integer = 1
    Public Property MaxHitPoints As Integer = 1
    Public Property SpeedMultiplier As Single = 1.0F
    Public Property Accel As PointF = New PointF(0.0F, 0.0F)
    Public Property MaxSpeed As Single = 12.0F
    Public Property Friction As Single = 0.98F
    Public Property SpawnTime As DateTime

End Class

Public Class HitEffect
    Public Property Position As PointF
    Public Property Radius As Single = 5.0F
    Public Property MaxRadius As Single = 60.0F
    Public Property Life As Integer = 18
    Public Property Type As Integer
    Public Property Velocity As PointF
End Class

Public Class DoubleBufferedPanel
    Inherits Panel
    Public Sub New()
        MyBase.New()
        Me.DoubleBuffered = True
        ' AllPaintingInWmPaint skips the separate background erase and OptimizedDoubleBuffer
        ' paints into an off-screen buffer, which together reduce flicker; UpdateStyles applies
        ' the changed styles to the control.
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)
        Me.UpdateStyles()
    End Sub
End Class

Public Class Star
    ' coordinates and motion
    Public Property X As Single
    Public Property Y As Single
    Public Property Speed As Single
    ' drawing
    Public Property Size As Integer
End Class

Public Class Obstacle
    Public Property Rect As RectangleF
End Class
