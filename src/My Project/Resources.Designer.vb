Namespace My.Resources

    ''' <summary>
    ''' Strongly typed access to the resources in Resources.resx: the window icon and the game's
    ''' sounds.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("AliensGame.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property button() As Global.System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("button"), Global.System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property hit() As Global.System.IO.UnmanagedMemoryStream
            Get
                Return ResourceManager.GetStream("hit")
            End Get
        End Property

        Friend ReadOnly Property levelup() As Global.System.IO.UnmanagedMemoryStream
            Get
                Return ResourceManager.GetStream("levelup")
            End Get
        End Property

        Friend ReadOnly Property miss() As Global.System.IO.UnmanagedMemoryStream
            Get
                Return ResourceManager.GetStream("miss")
            End Get
        End Property
    End Module
End Namespace
