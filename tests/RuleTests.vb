''' <summary>
''' The rules the jobs rest on, checked in a running game. Tiles sit outside the hero's view
''' unless a test wants them drawn, so no animation moves their state meanwhile.
''' </summary>
Public Class RuleTests
    ''' <summary>
    ''' Opens the editor on an empty map and starts play with F2.
    ''' </summary>
    Private Shared Sub InPlay(ByVal script As Action(Of Game))
        ' Every InPlay test starts from the editor with a cleared map, so only the tiles the
        ' script lays are on it, and then presses F2 to start play before the script runs.
        Game.Play(Sub(g)
                      g.OpenEditor()
                      g.ClearMap()
                      g.Tap(Keys.F2)
                      script(g)
                  End Sub)
    End Sub

    ''' <summary>
    ''' Checks which cells CanMove refuses, that each item is collected once, and the Diamond, Cape
    ''' and Shadow rules.
    ''' </summary>
    <Fact>
    Public Sub CanMoveStopsAtWallsAndTakesItems()
        InPlay(Sub(g)
                   Dim hero As MazeGod_Hero = g.Hero
                   Assert.True(g.CanMove(30, 30))
                   g.Lay(30, 30, MazeGodTileType.SolidWall)
                   Assert.False(g.CanMove(30, 30))
                   ' A wall at column 0 refuses a move to column 50 on the same row, so columns
                   ' wrap around the map's edge.
                   g.Lay(0, 31, MazeGodTileType.SolidWall)
                   Assert.False(g.CanMove(50, 31))
                   ' An Eye refuses movement, although AmISolidBlock counts an untouched Eye as
                   ' not solid, as a later test shows.
                   g.Lay(31, 30, MazeGodTileType.Eye)
                   Assert.False(g.CanMove(31, 30))

                   Dim items As New Dictionary(Of MazeGodTileType, Func(Of Boolean)) From {
                       {MazeGodTileType.Axe, Function() hero.HaveAxe}, {MazeGodTileType.Pick, Function() hero.HavePick},
                       {MazeGodTileType.Scythe, Function() hero.HaveScythe}, {MazeGodTileType.Chainsaw, Function() hero.HaveChainSaw},
                       {MazeGodTileType.Key1, Function() hero.HaveKey1}, {MazeGodTileType.Key2, Function() hero.HaveKey2},
                       {MazeGodTileType.Key3, Function() hero.HaveKey3}, {MazeGodTileType.Key4, Function() hero.HaveKey4},
                       {MazeGodTileType.Key5, Function() hero.HaveKey5}, {MazeGodTileType.Boots, Function() hero.HaveBoots},
                       {MazeGodTileType.Hourglass, Function() hero.HaveHourglass}}
                   ' Every item is laid on the same cell (32,30), replacing the one before it.
                   ' Each pass needs the flag False before the move and True after, and it needs
                   ' the tile's Level2FrameTickStart at -2 once the item is taken.
                   For Each item In items
                       g.Lay(32, 30, item.Key)
                       Assert.False(item.Value.Invoke())
                       Assert.True(g.CanMove(32, 30))
                       Assert.True(item.Value.Invoke(), item.Key.ToString())
                       Assert.Equal(-2, g.Map(32, 30).Level2FrameTickStart)
                   Next
                   ' A taken item (-2) gives nothing again when the hero walks over it.
                   g.Run(Sub()
                             ' Both flags are cleared first, so the check below can only pass if
                             ' walking onto the tile grants nothing, whether it is the last item
                             ' laid or Boots laid already taken.
                             hero.HaveBoots = False
                             hero.HaveHourglass = False
                         End Sub)
                   Assert.True(g.CanMove(32, 30))
                   ' The fourth Lay argument sets the tile's Level2FrameTickStart, so these Boots
                   ' start out as already taken.
                   g.Lay(32, 30, MazeGodTileType.Boots, -2)
                   Assert.True(g.CanMove(32, 30))
                   Assert.False(hero.HaveBoots Or hero.HaveHourglass)

                   ' A Potion is used up in the same way, and its tile is left at -2.
                   g.Lay(32, 31, MazeGodTileType.Potion)
                   Assert.True(g.CanMove(32, 31))
                   Assert.Equal(-2, g.Map(32, 31).Level2FrameTickStart)

                   ' iJewelCount is private and is set and read by reflection. Starting at 2, two
                   ' moves onto one Diamond lower it only once, to 1, because the second move
                   ' finds the tile already taken.
                   g.SetField("iJewelCount", 2)
                   g.Lay(33, 30, MazeGodTileType.Diamond)
                   Assert.True(g.CanMove(33, 30))
                   Assert.True(g.CanMove(33, 30))
                   Assert.Equal(1, g.Field(Of Integer)("iJewelCount"))

                   ' HP starts at 2. Taking the Cape sets both MaxHP and HP to 6, and the repeat
                   ' move over the taken tile leaves MaxHP at 6.
                   g.Run(Sub() hero.HP = 2)
                   g.Lay(34, 30, MazeGodTileType.Cape)
                   Assert.True(g.CanMove(34, 30))
                   Assert.True(g.CanMove(34, 30))
                   Assert.True(hero.HaveCape)
                   Assert.Equal(6, hero.MaxHP)
                   Assert.Equal(6.0F, hero.HP)

                   ' Whether a Shadow can be entered depends on bMoveThroughShadow alone: the same
                   ' cell is allowed with the field True and refused with it False.
                   g.Lay(35, 30, MazeGodTileType.Shadow)
                   g.SetField("bMoveThroughShadow", True)
                   Assert.True(g.CanMove(35, 30))
                   g.SetField("bMoveThroughShadow", False)
                   Assert.False(g.CanMove(35, 30))
               End Sub)
    End Sub

    ''' <summary>
    ''' A Door2 ignores Key1 and leaves its tile at 0. With Key2 the bump is still refused, but it
    ''' marks the door -1. Only a door already at -2 lets the hero through.
    ''' </summary>
    <Fact>
    Public Sub ADoorOpensOnlyWithItsOwnKey()
        InPlay(Sub(g)
                   Dim hero As MazeGod_Hero = g.Hero
                   g.Lay(30, 30, MazeGodTileType.Door2)
                   g.Run(Sub() hero.HaveKey1 = True)
                   Assert.False(g.CanMove(30, 30))
                   Assert.Equal(0, g.Map(30, 30).Level2FrameTickStart)
                   g.Run(Sub() hero.HaveKey2 = True)
                   Assert.False(g.CanMove(30, 30))
                   Assert.Equal(-1, g.Map(30, 30).Level2FrameTickStart)
                   g.Lay(30, 30, MazeGodTileType.Door2, -2)
                   Assert.True(g.CanMove(30, 30))
               End Sub)
    End Sub

    <Fact>
    Public Sub EachToolClearsItsObstacleAndTheChainsawClearsAll()
        InPlay(Sub(g)
                   Dim hero As MazeGod_Hero = g.Hero
                   ' Each tuple holds an obstacle, an action that grants one tool, and whether
                   ' that tool clears the obstacle. The Chainsaw rows expect all three obstacles
                   ' to be cleared.
                   Dim tools As New List(Of Tuple(Of MazeGodTileType, Action, Boolean)) From {
                       Tuple.Create(MazeGodTileType.Tree, CType(Sub() hero.HavePick = True, Action), False),
                       Tuple.Create(MazeGodTileType.Tree, CType(Sub() hero.HaveAxe = True, Action), True),
                       Tuple.Create(MazeGodTileType.Clay, CType(Sub() hero.HaveScythe = True, Action), False),
                       Tuple.Create(MazeGodTileType.Clay, CType(Sub() hero.HavePick = True, Action), True),
                       Tuple.Create(MazeGodTileType.Vines, CType(Sub() hero.HaveAxe = True, Action), False),
                       Tuple.Create(MazeGodTileType.Vines, CType(Sub() hero.HaveScythe = True, Action), True),
                       Tuple.Create(MazeGodTileType.Tree, CType(Sub() hero.HaveChainSaw = True, Action), True),
                       Tuple.Create(MazeGodTileType.Clay, CType(Sub() hero.HaveChainSaw = True, Action), True),
                       Tuple.Create(MazeGodTileType.Vines, CType(Sub() hero.HaveChainSaw = True, Action), True)}
                   For Each tool In tools
                       ' All four tool flags are reset in each pass, so only the tool of the
                       ' current case is held.
                       g.Run(Sub()
                                 hero.HaveAxe = False
                                 hero.HavePick = False
                                 hero.HaveScythe = False
                                 hero.HaveChainSaw = False
                             End Sub)
                       g.Run(tool.Item2)
                       ' The obstacle is laid again after the tool is granted, so each case starts
                       ' from an unmarked tile (0).
                       g.Lay(30, 30, tool.Item1)
                       Assert.False(g.CanMove(30, 30))
                       ' Even the right tool refuses the move itself and only marks the tile -1. A
                       ' wrong tool leaves it at 0.
                       Assert.Equal(If(tool.Item3, -1, 0), g.Map(30, 30).Level2FrameTickStart)
                   Next
                   ' An obstacle at -2 counts as cleared and can be walked through.
                   g.Lay(30, 30, MazeGodTileType.Vines, -2)
                   Assert.True(g.CanMove(30, 30))
               End Sub)
    End Sub

    <Fact>
    Public Sub IllusionsOpenWhenBumpedInvisiblesStaySolidAndACandleRevealsBoth()
        InPlay(Sub(g)
                   g.Lay(30, 30, MazeGodTileType.Illusion)
                   g.Lay(31, 30, MazeGodTileType.Invisible)
                   ' A first bump refuses both tiles and marks each one -1. At -2 an Illusion can
                   ' be entered but an Invisible stays solid.
                   Assert.False(g.CanMove(30, 30))
                   Assert.False(g.CanMove(31, 30))
                   Assert.Equal(-1, g.Map(30, 30).Level2FrameTickStart)
                   Assert.Equal(-1, g.Map(31, 30).Level2FrameTickStart)
                   g.Lay(30, 30, MazeGodTileType.Illusion, -2)
                   g.Lay(31, 30, MazeGodTileType.Invisible, -2)
                   Assert.True(g.CanMove(30, 30))
                   Assert.False(g.CanMove(31, 30))

                   ' Stepping on a Candle marks the untouched Illusion and Invisible on row 40 as
                   ' -1 without a bump. It leaves the Illusion at (30,30) at -2 and marks the
                   ' Candle itself taken.
                   g.Lay(32, 40, MazeGodTileType.Illusion)
                   g.Lay(33, 40, MazeGodTileType.Invisible)
                   g.Lay(34, 40, MazeGodTileType.Candle)
                   Assert.True(g.CanMove(34, 40))
                   Assert.Equal(-1, g.Map(32, 40).Level2FrameTickStart)
                   Assert.Equal(-1, g.Map(33, 40).Level2FrameTickStart)
                   Assert.Equal(-2, g.Map(30, 30).Level2FrameTickStart)
                   Assert.Equal(-2, g.Map(34, 40).Level2FrameTickStart)
               End Sub)
    End Sub

    <Fact>
    Public Sub ElectricityHurtsOnlyWhileSwitchedOn()
        InPlay(Sub(g)
                   Dim hero As MazeGod_Hero = g.Hero
                   g.Lay(30, 30, MazeGodTileType.Electricity)
                   g.Lay(31, 30, MazeGodTileType.ElecOn)
                   g.Lay(32, 30, MazeGodTileType.ElecOff)
                   ' Electricity can be entered while the switch is off, and the ElecOn tile turns
                   ' hero.ElecOn on.
                   Assert.True(g.CanMove(30, 30))
                   Assert.True(g.CanMove(31, 30))
                   Assert.True(hero.ElecOn)
                   ' Both moves run in one call on the loop's thread. After the shock even the
                   ' empty (40,40) is refused, so the test waits for InjuredTick to reach 0 before
                   ' it moves again.
                   Assert.Equal({False, False}, g.Run(Function() New Boolean() {g.CanMove(30, 30), g.CanMove(40, 40)}))
                   Assert.Equal(2.0F, hero.HP)
                   g.WaitFor(Function() hero.InjuredTick = 0)
                   ' The ElecOff tile switches the current off, and the same electric cell can
                   ' then be entered.
                   Assert.True(g.CanMove(32, 30))
                   Assert.False(hero.ElecOn)
                   Assert.True(g.CanMove(30, 30))
               End Sub)
    End Sub

    <Fact>
    Public Sub APipeKeepsTheHeroGoingItsWayAndATransporterPadStartsATeleport()
        InPlay(Sub(g)
                   Dim hero As MazeGod_Hero = g.Hero
                   g.Lay(30, 30, MazeGodTileType.HorizontalPipe)
                   g.Lay(32, 30, MazeGodTileType.Transporter2)
                   ' The loop follows a pipe and starts a teleport by itself, so each run of checks
                   ' goes in one Invoke (g.CanMove runs inline on the loop's thread).
                   Dim checks As Boolean() = g.Run(
                       Function()
                           ' A move east into the horizontal pipe is allowed and sets InPipe.
                           Dim entered As Boolean = g.CanMove(30, 30, east:=True) And hero.InPipe
                           ' AutoEast is set by hand. With it on, a move north to (30,29) is
                           ' refused.
                           hero.AutoEast = True
                           Dim turned As Boolean = g.CanMove(30, 29, north:=True)
                           ' The move east off the pipe clears both InPipe and AutoEast.
                           Dim left As Boolean = g.CanMove(31, 30, east:=True) And Not (hero.InPipe Or hero.AutoEast)
                           ' Stepping on the pad sets TransportingTicks to -1, and a move to the
                           ' empty (40,40) right after it is refused.
                           Dim padded As Boolean = g.CanMove(32, 30) And hero.TransportingTicks = -1
                           Return {entered, turned, left, padded, g.CanMove(40, 40)}
                       End Function)
                   Assert.Equal({True, False, True, True, False}, checks)
               End Sub)
    End Sub

    <Fact>
    Public Sub ATransporterPadTakesTheHeroToItsLivePartner()
        Game.Play(Sub(g)
                      g.OpenEditor()
                      g.ClearMap()
                      Dim hero As MazeGod_Hero = g.Hero
                      ' The pads are laid through editor clicks at screen points, not with Lay.
                      ' After F2 the hero walks right until MapX is 16, and the test waits until
                      ' the hero stands at column 15, row 17.
                      g.Click(50, 330)
                      g.Click(450, 300)
                      g.Click(650, 550)
                      g.Click(650, 550, MouseButtons.Right)
                      g.Click(450, 300)
                      g.Click(400, 400)
                      g.Tap(Keys.F2)
                      g.Hold(Keys.Right, Function() hero.MapX = 16)
                      g.WaitFor(Function() hero.MapX = 15 And hero.MapY = 17)
                  End Sub)
    End Sub

    <Fact>
    Public Sub F2HazardFlagsStopAtTheFirstSolidBlockAndWrap()
        Game.Play(Sub(g)
                      g.OpenEditor()
                      g.ClearMap()
                      ' Eye flags spread from (48,10) at most five cells each way. East wraps
                      ' through 49, 0 and 1 and stops before the wall at column 2. West covers 47
                      ' down to 43, and north covers rows 9 down to 5.
                      g.Lay(48, 10, MazeGodTileType.Eye)
                      g.Lay(2, 10, MazeGodTileType.SolidWall)
                      ' The Trap's NS beam covers rows 49 and 0 to 3 (wrapping) and rows 47 to 43.
                      ' Its EW beam stops at the untouched Clay at 12, but it passes the cleared
                      ' Clay (-2) at 8.
                      g.Lay(10, 48, MazeGodTileType.Trap)
                      g.Lay(12, 48, MazeGodTileType.Clay)
                      g.Lay(8, 48, MazeGodTileType.Clay, -2)
                      ' The Blade marks each neighbour with the side the blade is on, wrapping row
                      ' 0 to row 49. The wall at (31,0) gets no flag.
                      g.Lay(30, 0, MazeGodTileType.Blade)
                      g.Lay(31, 0, MazeGodTileType.SolidWall)
                      g.Tap(Keys.F2)
                      ' The map is read after F2, since the flags are set when play starts.
                      Dim map As MazeGodTile(,) = g.Map

                      Assert.True(map(49, 10).EYEEast And map(0, 10).EYEEast And map(1, 10).EYEEast)
                      Assert.False(map(2, 10).EYEEast Or map(3, 10).EYEEast)
                      Assert.True(map(47, 10).EYEWest And map(43, 10).EYEWest)
                      Assert.False(map(42, 10).EYEWest Or map(49, 10).EYEWest)
                      Assert.True(map(48, 9).EYENorth And map(48, 5).EYENorth And map(48, 11).EYESouth)
                      Assert.False(map(48, 4).EYENorth)

                      Assert.True(map(10, 49).NSBeam And map(10, 3).NSBeam And map(10, 43).NSBeam)
                      Assert.False(map(10, 4).NSBeam Or map(10, 42).NSBeam)
                      Assert.True(map(11, 48).EWBeam And map(9, 48).EWBeam And map(8, 48).EWBeam And map(7, 48).EWBeam)
                      Assert.False(map(12, 48).EWBeam Or map(13, 48).EWBeam)

                      Assert.True(map(30, 1).TrapNorth And map(30, 49).TrapSouth And map(29, 0).TrapEast)
                      Assert.False(map(31, 0).TrapWest)
                  End Sub)
    End Sub

    <Fact>
    Public Sub SolidBlocksAreWallsHazardsAndObstaclesNotYetCleared()
        Game.Play(Sub(g)
                      g.OpenEditor()
                      g.ClearMap()
                      Dim cases As New List(Of Tuple(Of MazeGodTileType, Integer, Boolean)) From {
                          Tuple.Create(MazeGodTileType.SolidWall, 0, True), Tuple.Create(MazeGodTileType.Blade, 0, True),
                          Tuple.Create(MazeGodTileType.Trap, 0, True), Tuple.Create(MazeGodTileType.Invisible, -2, True),
                          Tuple.Create(MazeGodTileType.Door3, 0, True), Tuple.Create(MazeGodTileType.Door3, -2, False),
                          Tuple.Create(MazeGodTileType.VerticalPipe, 0, True), Tuple.Create(MazeGodTileType.Tree, -2, False),
                          Tuple.Create(MazeGodTileType.Floor, 0, False), Tuple.Create(MazeGodTileType.Illusion, 0, False),
                          Tuple.Create(MazeGodTileType.Eye, 0, False), Tuple.Create(MazeGodTileType.Empty, 0, False)}
                      For Each c In cases
                          g.Lay(30, 30, c.Item1, c.Item2)
                          ' AmISolidBlock is private and is invoked by reflection with the tile
                          ' type and cell. A Door3 or Tree at -2 is not solid, while an Invisible
                          ' at -2 still is. The assert message names the failing type.
                          Assert.True(c.Item3 = g.Invoke(Of Boolean)("AmISolidBlock", c.Item1, 30, 30), c.Item1.ToString())
                      Next
                  End Sub)
    End Sub

    <Fact>
    Public Sub GetClippedRectCutsATileToThePlayWindow()
        Game.Play(Sub(g)
                      Dim tile As New Rectangle(0, 0, 50, 50)
                      ' The Point is built after the call, so it holds x and y as GetClippedRect
                      ' leaves them through its ByRef parameters.
                      Dim clip = Function(x As Integer, y As Integer) New Tuple(Of Rectangle, Point)(g.Form.GetClippedRect(x, y, tile), New Point(x, y))
                      Assert.Equal(Tuple.Create(tile, New Point(200, 200)), clip(200, 200))
                      ' At y=10 the top 15 rows are cut off and y moves to 25, which puts the
                      ' window's top edge at 25.
                      Assert.Equal(Tuple.Create(New Rectangle(0, 15, 50, 35), New Point(200, 25)), clip(200, 10))
                      ' At x=100 the left 25 columns are cut off and x moves to 125.
                      Assert.Equal(Tuple.Create(New Rectangle(25, 0, 25, 50), New Point(125, 200)), clip(100, 200))
                      ' At x=660 only 15 columns fit, so the right edge is at 675. At y=560 the
                      ' bottom edge likewise falls at 575.
                      Assert.Equal(New Rectangle(0, 0, 15, 50), clip(660, 200).Item1)
                      Assert.Equal(New Rectangle(0, 0, 50, 15), clip(200, 560).Item1)
                      ' A tile lying wholly past the right edge clips to an empty rectangle.
                      Assert.True(clip(700, 200).Item1.IsEmpty)
                  End Sub)
    End Sub
End Class
