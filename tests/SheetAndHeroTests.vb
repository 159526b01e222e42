''' <summary>
''' Checks sprite-sheet cutting and the hero's frame choice. Sheet builds a SpriteStorage for a
''' bitmap beside the test binaries, with a DirectDraw device set before Load. The hero tests call
''' CurrentFrame with chosen tick counts to pin the walk cycle, the teleport sequence and the
''' injured and cape frame offsets.
''' </summary>
Public Class SheetAndHeroTests
    Private Shared Function Sheet(ByVal file As String, ByVal across As Integer, ByVal down As Integer) As SpriteStorage
        Dim result As New SpriteStorage With {.NumXCells = across, .NumYCells = down, .FileName = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, file)}
        result.SetDrawObject = New Microsoft.DirectX.DirectDraw.Device()
        Return result
    End Function

    <Fact>
    Public Sub LoadCutsOneRectanglePerCellRowByRow()
        Dim tiles As SpriteStorage = Sheet("mgodl1.bmp", 16, 16)
        tiles.SpriteDiameter = 50
        tiles.Load()
        ' Frame index i maps to column i Mod 16 and row i \ 16 of the sheet, so 17 maps to (50,50)
        ' and 255 maps to (750,750).
        Assert.Equal(257, tiles.Frame.Length)
        Assert.Equal(New Rectangle(50, 50, 50, 50), tiles.Frame(17))
        Assert.Equal(New Rectangle(750, 750, 50, 50), tiles.Frame(255))

        Dim menu As SpriteStorage = Sheet("editormenu.bmp", 8, 30)
        ' A diameter of -1 makes Load use SpriteWidth and SpriteHeight, so frame 9 maps to column
        ' 1, row 1 and frame 239 maps to column 7, row 29.
        menu.SpriteDiameter = -1
        menu.SpriteHeight = 20
        menu.SpriteWidth = 100
        menu.Load()
        Assert.Equal(New Rectangle(100, 20, 100, 20), menu.Frame(9))
        Assert.Equal(New Rectangle(700, 580, 100, 20), menu.Frame(239))
    End Sub

    <Fact>
    Public Sub TheWalkPingPongsWithinTheDirectionsFrames()
        Dim hero As New MazeGod_Hero(100, 100, MazeGodDirection.North, MazeGodCharacterState.Normal, 15, 15)
        hero.Direction = MazeGodDirection.East
        Dim t As Integer = Environment.TickCount
        Dim frames As New List(Of Integer)
        For n As Integer = 1 To 6
            frames.Add(hero.CurrentFrame(t + 1000 * n))
        Next
        ' At one-second steps the East walk cycles 6, 7, 6, 5.
        Assert.Equal({6, 7, 6, 5, 6, 7}, frames)
        Assert.Equal(7, hero.CurrentFrame(t + 6100))
    End Sub

    <Fact>
    Public Sub ATeleportPlaysItsFramesOutAndBackOnlyWhileTheHeroStands()
        Dim hero As New MazeGod_Hero(100, 100, MazeGodDirection.North, MazeGodCharacterState.Normal, 15, 15)
        hero.TransportingTicks = -1
        hero.Moving = True
        ' While the hero moves, the teleport waits at -1. Once the hero stands, it sets
        ' TransportMove and plays through frames 79 and 47 back to 14, then ends at 0.
        hero.CurrentFrame(1000)
        Assert.Equal(-1.0F, hero.TransportingTicks)
        hero.Moving = False
        Assert.Equal(14, hero.CurrentFrame(1000))
        Assert.Equal(1500.0F, hero.TransportMove)
        Assert.Equal(79, hero.CurrentFrame(1450))
        Assert.Equal(47, hero.CurrentFrame(1650))
        Assert.Equal(14, hero.CurrentFrame(1950))
        Assert.Equal(14, hero.CurrentFrame(2000))
        Assert.Equal(0.0F, hero.TransportingTicks)
    End Sub

    <Fact>
    Public Sub InjuryOutranksTheCapeLook()
        Dim hero As New MazeGod_Hero(100, 100, MazeGodDirection.North, MazeGodCharacterState.Normal, 15, 15)
        hero.Direction = MazeGodDirection.East
        hero.HaveCape = True
        ' Injury's offset of 46 replaces the cape's offset of 62.
        Assert.Equal(5 + 62, hero.CurrentFrame(0))
        hero.HP = 1
        Assert.Equal(5 + 46, hero.CurrentFrame(0))
    End Sub
End Class
