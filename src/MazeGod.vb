''' <summary>
''' Holds the data types of a tile maze game drawn with DirectDraw: a sprite sheet loader, the
''' hero's state and frame picker, the enums that index them, and the per-cell map record, plus a
''' small record of two points, a color and a Dead flag. SpriteStorage needs its cell counts, sprite
''' size, file name and drawing device set before Load cuts the sheet into row-major frame
''' rectangles and creates the surface. Reload then recreates only the surface.
''' MazeGod_Hero.CurrentFrame takes ticks in the same units as Environment.TickCount and returns a
''' frame number. It bounces through the range that Direction selects, and a fixed transport
''' sequence overrides it. The tile enum's values are themselves frame numbers in the tile sheet.
''' </summary>
Friend Class Trans
    Public Location1 As Point
    Public Location2 As Point
    Public Color As Color
    Public Dead As Boolean = False
End Class

Friend Class SpriteStorage
    Public FileName As String
    Public mySpriteDiameter As Integer
    ''' <summary>
    ''' Setting the diameter also overwrites SpriteWidth and SpriteHeight, so square sprites need
    ''' only this. Writing the public field mySpriteDiameter directly skips that update.
    ''' </summary>
    Public Property SpriteDiameter() As Integer
        Get
            Return mySpriteDiameter
        End Get
        Set(ByVal Value As Integer)
            mySpriteDiameter = Value
            SpriteWidth = mySpriteDiameter
            SpriteHeight = mySpriteDiameter
        End Set
    End Property
    Private iNumFrames As Integer = Nothing
    Private iNumXCells As Integer = Nothing
    Private iNumYCells As Integer = Nothing

    ''' <summary>
    ''' Each set recomputes the frame count from both counts, so the order of setting X and Y
    ''' doesn't matter. With 16 by 16, setting X first gives 16 * 0 = 0 frames, then setting Y gives
    ''' 256. The property is untyped and the value goes through CInt.
    ''' </summary>
    Public Property NumXCells()
        Get
            Return iNumXCells
        End Get
        Set(ByVal Value)
            iNumXCells = CInt(Value)
            iNumFrames = iNumXCells * iNumYCells
        End Set
    End Property

    Public Property NumYCells()
        Get
            Return iNumYCells
        End Get
        Set(ByVal Value)
            iNumYCells = CInt(Value)
            iNumFrames = iNumXCells * iNumYCells
        End Set
    End Property
    Public Frame() As Rectangle
    Public SpriteWidth As Integer
    Public SpriteHeight As Integer
    Private myDescription As Microsoft.DirectX.DirectDraw.SurfaceDescription
    Public surfaceAnimation As Microsoft.DirectX.DirectDraw.Surface
    Private myDraw As Microsoft.DirectX.DirectDraw.Device

    ''' <summary>
    ''' Only the setter does anything. It stores the device that Load and Reload pass to the Surface
    ''' constructor, so it must be set before either; the constructor leaves it Nothing.
    ''' </summary>
    Public Property SetDrawObject()
        Get

        End Get
        Set(ByVal Value)

            myDraw = CType(Value, Microsoft.DirectX.DirectDraw.Device)

        End Set
    End Property

    ''' <summary>
    ''' If either cell count is 0, the loop is skipped and no rectangles are built, but the surface
    ''' is still created from the file.
    ''' </summary>
    Public Sub Load()
        ReDim Frame(iNumFrames)
        For N As Integer = 0 To iNumFrames - 1
            ' Cells are numbered row by row. With 16 columns of 32 pixels, N = 17 gives column 17
            ' Mod 16 = 1 and row Fix(17 / 16) = 1, so the rectangle starts at (32, 32).
            Dim XY As Point = New Point((N Mod iNumXCells) * SpriteWidth, (Microsoft.VisualBasic.Fix(N / iNumXCells)) * SpriteHeight)
            Frame(N) = New Rectangle(XY.X, XY.Y, SpriteWidth, SpriteHeight)
        Next
        ' Resets the description so no earlier settings are passed along with the file.
        myDescription.Clear()
        surfaceAnimation = New Microsoft.DirectX.DirectDraw.Surface(FileName, myDescription, myDraw)
        surfaceAnimation.SetColorKey(Microsoft.DirectX.DirectDraw.ColorKeyFlags.SourceDraw, Nothing)
    End Sub

    ''' <summary>
    ''' Recreates only the surface from the same file, description and device, and keeps the Frame
    ''' rectangles. It disposes the existing surface first, so Load must have run.
    ''' </summary>
    Public Sub Reload()
        surfaceAnimation.Dispose()
        surfaceAnimation = Nothing
        surfaceAnimation = New Microsoft.DirectX.DirectDraw.Surface(FileName, myDescription, myDraw)
        surfaceAnimation.SetColorKey(Microsoft.DirectX.DirectDraw.ColorKeyFlags.SourceDraw, Nothing)
    End Sub
    Public Sub New()
        MyBase.New()
        myDescription = New Microsoft.DirectX.DirectDraw.SurfaceDescription
        myDraw = Nothing
    End Sub
End Class
Friend Class MazeGod_Hero
    Public PosX As Single
    Public PosY As Single
    Public CharacterState As MazeGodCharacterState
    Public MapX As Integer
    Public MapY As Integer

    Public Moving As Boolean = False
    Public MovingStartTick As Single = 0
    Public MySpeed As Integer = 250

    Public HaveAxe As Boolean = False
    Public HavePick As Boolean = False
    Public HaveScythe As Boolean = False
    Public HaveChainSaw As Boolean = False
    Public HaveKey1 As Boolean = False
    Public HaveKey2 As Boolean = False
    Public HaveKey3 As Boolean = False
    Public HaveKey4 As Boolean = False
    Public HaveKey5 As Boolean = False
    Public HaveBoots As Boolean = False
    Public HaveCape As Boolean = False
    Public HaveHourglass As Boolean = False
    Public BootStart As Single = 0
    Public HourglassStart As Single = 0

    Public InPipe As Boolean = False
    Public AutoEast As Boolean = False
    Public AutoNorth As Boolean = False
    Public AutoWest As Boolean = False
    Public AutoSouth As Boolean = False

    Public ElecOn As Boolean = True
    Public ElecTick As Single = 0
    Public InjuredTick As Single = 0

    ''' <summary>
    ''' HP is a Single while MaxHP is an Integer. CurrentFrame compares HP with MaxHP / 2, so with 3
    ''' the injured frames show once HP drops below 1.5.
    ''' </summary>
    Public HP As Single = 3
    Public MaxHP As Integer = 3
    Public DeadTick As Single = 0


    Public TrapTick As Single = 0
    Public BladeTick As Single = 0
    Public EyeTick As Single = 0
    Public TransporterTick As Single = 0

    Public BPink As Boolean = False
    ''' <summary>
    ''' A value of 0 means no transport and -1 asks CurrentFrame to start one. Any other value is
    ''' the tick the transport started, and TransportMove is then set to that tick plus 500.
    ''' </summary>
    Public TransportingTicks As Single = 0
    Public TransportMove As Single = 0

    Private myDirection As MazeGodDirection
    Private animStart As Single
    ''' <summary>
    ''' Indexed by CharacterState, this holds the ticks between animation steps. The constructor
    ''' sets only index 0, to 300.
    ''' </summary>
    Private animSpeed(1) As Single
    Private CurrentAnimation As Integer
    Private bForward As Boolean
    ''' <summary>
    ''' Element (direction, 0) is the first frame of that direction's walk cycle and (direction, 1)
    ''' is the last. The constructor fills directions 0 to 3.
    ''' </summary>
    Private iAnimBounds(4, 2) As Integer

    ''' <summary>
    ''' Only a real change restarts the cycle at the new direction's first frame, going forward, and
    ''' resets the timer. Setting the same direction leaves the animation running. The bounds lookup
    ''' reads the getter, which already returns the new value.
    ''' </summary>
    Public Property Direction() As MazeGodDirection
        Set(ByVal Value As MazeGodDirection)
            If myDirection <> Value Then
                myDirection = Value
                animStart = Environment.TickCount
                CurrentAnimation = iAnimBounds(Direction, 0)
                bForward = True
            End If
        End Set
        Get
            Return myDirection
        End Get
    End Property

    Public Function CurrentFrame(ByVal CurrTickCount As Single) As Integer
        Dim lElapsedTime As Integer = CInt(CurrTickCount - animStart)
        ' At most one step is taken per call, however much time has passed, and the timer restarts
        ' from this call's tick.
        If lElapsedTime > animSpeed(CharacterState) Then
            If bForward Then
                CurrentAnimation += 1
            Else
                CurrentAnimation -= 1
            End If
            animStart = CurrTickCount
            ' The cycle bounces at its ends. For bounds 2 to 4, starting forward at 2, it gives 3
            ' and 4. Then 5 is out of range, so it goes to 3 backward, then 2. Then 1 is out, so
            ' it goes to 3 forward. The constructor leaves CurrentAnimation at 0, outside every
            ' range, so the first step (0 to 1) also lands inside this way, at 3 for North.
            If CurrentAnimation < iAnimBounds(Direction, 0) Or CurrentAnimation > iAnimBounds(Direction, 1) Then
                If bForward Then
                    CurrentAnimation = iAnimBounds(Direction, 1) - 1
                    bForward = False
                Else
                    CurrentAnimation = iAnimBounds(Direction, 0) + 1
                    bForward = True
                End If
            End If
        End If
        ' The transport frames override the walk frames only while not Moving, and the walk cycle
        ' keeps advancing underneath. Nothing here is 0 for a Single.
        If Not TransportingTicks = Nothing And Not Moving Then
            If TransportingTicks = -1 Then
                TransportingTicks = CurrTickCount
                TransportMove = CurrTickCount + 500
            End If
            ' Over 1000 ticks the frames run 14, 15, 31, 47, 79, 79, 47, 31, 15, 14, peaking at
            ' the 500-tick mark that TransportMove records. After that TransportingTicks returns
            ' to 0, and the normal frames come back on the next call.
            lElapsedTime = CurrTickCount - TransportingTicks
            If lElapsedTime < 100 Then
                Return 14
            ElseIf lElapsedTime < 200 Then
                Return 15
            ElseIf lElapsedTime < 300 Then
                Return 31
            ElseIf lElapsedTime < 400 Then
                Return 47
            ElseIf lElapsedTime < 500 Then
                Return 79
            ElseIf lElapsedTime < 600 Then
                Return 79
            ElseIf lElapsedTime < 700 Then
                Return 47
            ElseIf lElapsedTime < 800 Then
                Return 31
            ElseIf lElapsedTime < 900 Then
                Return 15
            ElseIf lElapsedTime < 1000 Then
                Return 14
            Else
                TransportingTicks = 0
                Return 14
            End If
        Else
            ' Low health takes precedence over the cape. With MaxHP 3, HP 1 gives CurrentAnimation
            ' + 46 even with the cape, and HP 2 with the cape gives + 62.
            If HP < MaxHP / 2 Then
                Return CurrentAnimation + 46
            ElseIf HaveCape Then
                Return CurrentAnimation + 62
            Else
                Return CurrentAnimation
            End If
        End If
    End Function
    ''' <summary>
    ''' The direction is stored without going through the Direction setter, so animStart stays 0.
    ''' The first CurrentFrame call therefore steps once its tick exceeds 300.
    ''' </summary>
    Sub New(ByVal X As Integer, ByVal Y As Integer, ByVal Direction As MazeGodDirection, ByVal State As MazeGodCharacterState, ByVal StartMapX As Integer, ByVal StartMapY As Integer)
        MyBase.New()
        PosX = X
        PosY = Y
        MapX = StartMapX
        MapY = StartMapY
        myDirection = Direction
        CharacterState = State

        animSpeed(0) = 300
        bForward = True

        iAnimBounds(0, 0) = 2
        iAnimBounds(0, 1) = 4
        iAnimBounds(2, 0) = 5
        iAnimBounds(2, 1) = 7
        iAnimBounds(1, 0) = 8
        iAnimBounds(1, 1) = 10
        iAnimBounds(3, 0) = 11
        iAnimBounds(3, 1) = 13
    End Sub
End Class

''' <summary>
''' The screen the game loop shows.
''' </summary>
Friend Enum MazeGodOverallState
    InMenu
    InEditor
    InCharacterSelection
End Enum

''' <summary>
''' The editor's mode.
''' </summary>
Friend Enum MazeGodState
    Editing
    PlayingLevel
    SavingMap
    LoadingMap
End Enum

''' <summary>
''' The hero's sheet. The editor's top strip assigns its cell index 0 to 5 directly.
''' </summary>
Friend Enum MazeGodCharacter
    Knight = 0
    YellowGirl = 1
    BluesBrother = 2
    GreenGirl = 3
    Frog = 4
    Seldador = 5
End Enum

''' <summary>
''' The tile sheet. The top strip assigns its cell index less 6, and a saved map stores it as a
''' number.
''' </summary>
Friend Enum MazeGodBackground
    Level1 = 0
    level2 = 1
    level3 = 2
    level4 = 3
    level5 = 4
    level6 = 5
    level7 = 6
    level8 = 7
End Enum

''' <summary>
''' Indexes the hero's frame ranges, which exist for 0 to 3 only.
''' </summary>
Friend Enum MazeGodDirection
    North = 0
    South = 1
    East = 2
    West = 3
End Enum

''' <summary>
''' Indexes the hero's animation speeds.
''' </summary>
Friend Enum MazeGodCharacterState
    Normal = 0
End Enum

''' <summary>
''' Each value is the tile's frame in the 16 by 16 sheet; animations use offsets from it. Empty is
''' no frame and is never drawn.
''' </summary>
Friend Enum MazeGodTileType
    Empty = -1
    SolidWall = 0
    Floor = 1
    Illusion = 16
    Invisible = 20
    Key1 = 37
    Key2 = 42
    StartLocation = 47
    Axe = 60
    Cape = 76
    Key3 = 80
    Key4 = 85
    Scythe = 92
    MazeExit = 96
    Candle = 108
    Hourglass = 123
    Pick = 124
    Diamond = 127
    Blade = 132
    ElecOff = 138
    Boots = 139
    Chainsaw = 140
    Key5 = 144
    Shadow = 152
    ElecOn = 155
    Tree = 160
    Vines = 163
    Clay = 166
    Electricity = 192
    Door1 = 196
    Door2 = 200
    Door3 = 204
    Door4 = 212
    Door5 = 216
    Transporter1 = 220
    Eye = 231
    Trap = 240
    Transporter2 = 244
    Transporter3 = 248
    HalfPotion = 252
    Potion = 253
    VerticalPipe = 254
    HorizontalPipe = 255
End Enum

''' <summary>
''' One map cell: a tile on each layer, the tick state of each (0 idle, -1 triggered, -2 done, or
''' the tick its animation started) and the hazard flags that F2 builds from the map.
''' </summary>
Friend Structure MazeGodTile
    ''' <summary>
    ''' In a fresh structure both layer frames default to 0, which is SolidWall, not Empty.
    ''' </summary>
    Public Level1Frame As MazeGodTileType
    Public Level2Frame As MazeGodTileType
    Public Level1FrameTickStart As Integer
    Public Level2FrameTickStart As Integer
    Public TrapNorth As Boolean
    Public TrapEast As Boolean
    Public TrapSouth As Boolean
    Public TrapWest As Boolean
    Public NSBeam As Boolean
    Public EWBeam As Boolean
    Public EYENorth As Boolean
    Public EYEEast As Boolean
    Public EYESouth As Boolean
    Public EYEWest As Boolean
End Structure
