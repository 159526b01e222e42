''' <summary>
''' One test a job, played through the real form as a player plays it.
''' </summary>
Public Class JobTests
    ''' <summary>
    ''' Builds a map file's path beside the running exe, the same folder the shared constructor of
    ''' Game copies the pictures into. The save and load tests expect the game's files there, and
    ''' they delete them only when Play returns without rethrowing a failure.
    ''' </summary>
    Private Shared Function Saved(ByVal name As String) As String
        Return Path.Combine(Application.StartupPath, name)
    End Function

    <Fact>
    Public Sub TheGameOpensOnTheMainMenu()
        ' NextFrame comes first, so the loop has drawn twice and the Load handler added by
        ' SetDisplayMode has placed the form at 0,0 with the asserted 800 by 600 size.
        Game.Play(Sub(g)
                      g.NextFrame()
                      Assert.Equal(MazeGodOverallState.InMenu, g.Field(Of MazeGodOverallState)("GodState"))
                      Assert.Equal(New Rectangle(0, 0, 800, 600), g.Run(Function() g.Form.Bounds))
                      Assert.True(g.Run(Function() g.Form.Visible))

                      ' Lost surfaces: the menu's sheet is read again, and the editor's, not yet
                      ' loaded, are left alone.
                      Dim menu As SpriteStorage = g.Field(Of SpriteStorage)("ssMainMenu")
                      ' The sheet object itself is kept, so reference identity can show a reload:
                      ' Assert.NotSame passes only if surfaceAnimation now holds a different
                      ' object.
                      Dim sheet As Object = menu.surfaceAnimation
                      ' SetField goes through Invoke, so the flag is written on the loop's own
                      ' thread, between frames.
                      g.SetField("needRestore", True)
                      g.NextFrame()
                      Assert.NotSame(sheet, menu.surfaceAnimation)
                  End Sub)
    End Sub

    <Fact>
    Public Sub MenuArrowsStayWithinTheFiveOptionsAndEnterOnOneOpensCharacterSelection()
        Game.Play(Sub(g)
                      Dim menuOption As Func(Of Integer) = Function() g.Field(Of Integer)("iMenuOption")
                      ' Hold releases Down as soon as the option reaches n, so each pass moves the
                      ' cursor exactly one step, from option 1 down to 5.
                      For n As Integer = 2 To 5
                          g.Hold(Keys.Down, Function() menuOption() = n)
                      Next
                      ' Down stays held until Environment.TickCount is more than 400 past
                      ' sMenuStick. The option must still be 5 afterwards, so the cursor does not
                      ' run past the last option.
                      g.Hold(Keys.Down, Function() g.Field(Of Single)("sMenuStick") + 400 < Environment.TickCount)
                      Assert.Equal(5, menuOption())
                      ' The same walk upwards, one step per Hold, from 5 back to 1.
                      For n As Integer = 4 To 1 Step -1
                          g.Hold(Keys.Up, Function() menuOption() = n)
                      Next
                      g.Hold(Keys.Up, Function() g.Field(Of Single)("sMenuStick") + 400 < Environment.TickCount)
                      Assert.Equal(1, menuOption())
                      ' The Hold is itself the check: WaitFor throws TimeoutException if GodState
                      ' never turns to InCharacterSelection within 10 seconds.
                      g.Hold(Keys.Return, Function() g.Field(Of MazeGodOverallState)("GodState") = MazeGodOverallState.InCharacterSelection)
                  End Sub)
    End Sub

    <Fact>
    Public Sub EnterOnQuitClosesTheGame()
        Game.Play(Sub(g)
                      For n As Integer = 2 To 5
                          g.Hold(Keys.Down, Function() g.Field(Of Integer)("iMenuOption") = n)
                      Next
                      ' WaitFor also stops once the form is disposed, and Hold then skips KeyUp on
                      ' the closed form. Perform's Finally sees Closed and does not close it
                      ' again.
                      g.Hold(Keys.Return, Function() g.Closed)
                  End Sub)
    End Sub

    <Fact>
    Public Sub EscOnTheMenuClosesTheGame()
        Game.Play(Sub(g)
                      ' Tap keeps Escape down for two frames, so the loop reads it; the form may
                      ' still be closing when KeyUp is skipped.
                      g.Tap(Keys.Escape)
                      g.WaitFor(Function() g.Closed)
                  End Sub)
    End Sub

    <Fact>
    Public Sub AClickOnAPortraitPicksThatCharacterAndEscReturnsToTheMenu()
        Game.Play(Sub(g)
                      Dim screen As Func(Of MazeGodOverallState) = Function() g.Field(Of MazeGodOverallState)("GodState")
                      g.Hold(Keys.Return, Function() screen() = MazeGodOverallState.InCharacterSelection)
                      g.Tap(Keys.Escape)
                      Assert.Equal(MazeGodOverallState.InMenu, screen())
                      g.Hold(Keys.Return, Function() screen() = MazeGodOverallState.InCharacterSelection)
                      ' Click raises only OnMouseDown and runs it synchronously through Invoke.
                      ' The asserts after it need no frame wait, unlike keys, which the loop reads
                      ' from the held set on its own frames.
                      g.Click(250, 100)
                      Assert.Equal(MazeGodCharacter.YellowGirl, g.Field(Of MazeGodCharacter)("myCharacter"))
                      Assert.Equal(MazeGodOverallState.InMenu, screen())
                  End Sub)
    End Sub

    <Fact>
    Public Sub EditorArrowsMoveTheHeroAndWrapAtTheEdges()
        Game.Play(Sub(g)
                      g.OpenEditor()
                      Dim hero As MazeGod_Hero = g.Hero
                      ' The step is checked on a reference to the hero, read with reflection on
                      ' the test thread.
                      g.Hold(Keys.Right, Function() hero.MapX = 16)
                      ' Column 49 is the last of the 50 columns the save test writes. Holding
                      ' Right from there is expected to wrap the hero to column 0.
                      g.Run(Sub() hero.MapX = 49)
                      g.Hold(Keys.Right, Function() hero.MapX = 0)
                      g.Run(Sub() hero.MapY = 0)
                      ' The Up press starts only once Moving is false, so the step begins from row
                      ' 0 and is expected to wrap to row 49.
                      g.WaitFor(Function() Not hero.Moving)
                      g.Hold(Keys.Up, Function() hero.MapY = 49)
                      Assert.Equal(0, hero.MapX)
                      Assert.Equal(MazeGodDirection.North, hero.Direction)
                  End Sub)
    End Sub

    <Fact>
    Public Sub PalettesChooseLayerAndToolAndClicksPlaceAndErase()
        Game.Play(Sub(g)
                      g.OpenEditor()
                      g.ClearMap()
                      Dim map As MazeGodTile(,) = g.Map
                      ' ClearMap left every tile Empty, so anything found later comes from these
                      ' clicks. The palette click at 710,210 is expected to pick Axe.
                      g.Click(710, 210)
                      Assert.Equal(MazeGodTileType.Axe, g.Field(Of MazeGodTileType)("WhatToDraw"))
                      ' By the asserts, 450,300 lands on tile 16,15 and 400,350 on 15,16; the
                      ' click at 50,370 between them chose Eye.
                      g.Click(450, 300)
                      g.Click(50, 370)
                      g.Click(400, 350)
                      Assert.Equal(MazeGodTileType.Axe, map(16, 15).Level2Frame)
                      Assert.Equal(MazeGodTileType.Eye, map(15, 16).Level2Frame)

                      ' After these two palette clicks a left click lays SolidWall on layer 1. A
                      ' right click then empties only layer 1 and leaves the axe on layer 2.
                      g.Click(710, 10)
                      g.Click(710, 110)
                      g.Click(450, 300)
                      Assert.Equal(MazeGodTileType.SolidWall, map(16, 15).Level1Frame)
                      g.Click(450, 300, MouseButtons.Right)
                      Assert.Equal(MazeGodTileType.Empty, map(16, 15).Level1Frame)
                      Assert.Equal(MazeGodTileType.Axe, map(16, 15).Level2Frame)

                      ' 710,30 is expected to switch back to layer 2, so the next right click
                      ' removes the axe.
                      g.Click(710, 30)
                      g.Click(450, 300, MouseButtons.Right)
                      Assert.Equal(MazeGodTileType.Empty, map(16, 15).Level2Frame)
                  End Sub)
    End Sub

    <Fact>
    Public Sub TransporterPadsAreLaidInPairsAndErasedTogether()
        Game.Play(Sub(g)
                      g.OpenEditor()
                      g.ClearMap()
                      Dim map As MazeGodTile(,) = g.Map
                      g.Click(50, 330)
                      ' The first pad is laid and bTransFirstLaid stays true until a second pad
                      ' completes the pair.
                      g.Click(450, 300)
                      Assert.True(g.Field(Of Boolean)("bTransFirstLaid"))
                      g.Click(710, 110)
                      Assert.Equal(MazeGodTileType.Transporter1, g.Field(Of MazeGodTileType)("WhatToDraw"))
                      ' A second click on the same tile is expected to leave the pair open; the
                      ' neighbouring tile 17,15 then completes it and clears the flag.
                      g.Click(450, 300)
                      Assert.True(g.Field(Of Boolean)("bTransFirstLaid"))
                      g.Click(500, 300)
                      Assert.False(g.Field(Of Boolean)("bTransFirstLaid"))
                      Dim pair As Trans = g.Field(Of Trans())("arrayTrans")(0)
                      Assert.Equal(New Point(16, 15), pair.Location1)
                      Assert.Equal(New Point(17, 15), pair.Location2)
                      Assert.Equal(MazeGodTileType.Transporter1, map(17, 15).Level2Frame)

                      ' A right click on either pad is expected to erase both pads and mark the
                      ' pair Dead.
                      g.Click(500, 300, MouseButtons.Right)
                      Assert.True(pair.Dead)
                      Assert.Equal(MazeGodTileType.Empty, map(16, 15).Level2Frame)
                      Assert.Equal(MazeGodTileType.Empty, map(17, 15).Level2Frame)

                      ' A dead pair's old pad tiles are left alone when a later pair is erased.
                      g.Lay(17, 15, MazeGodTileType.Axe)
                      g.Click(450, 300)
                      g.Click(400, 400)
                      g.Click(450, 300, MouseButtons.Right)
                      Assert.Equal(MazeGodTileType.Empty, map(15, 17).Level2Frame)
                      Assert.Equal(MazeGodTileType.Axe, map(17, 15).Level2Frame)
                  End Sub)
    End Sub

    <Fact>
    Public Sub TheTopStripPicksTheCharacterAndTheBackground()
        Game.Play(Sub(g)
                      g.OpenEditor()
                      ' The top strip's 450,10 and 610,10 are expected to pick the character and
                      ' the background, and the matching sheets are reloaded from mgodl3 and
                      ' mgodl5.
                      g.Click(450, 10)
                      g.Click(610, 10)
                      Assert.Equal(MazeGodCharacter.BluesBrother, g.Field(Of MazeGodCharacter)("myCharacter"))
                      Assert.Equal(MazeGodBackground.level5, g.Field(Of MazeGodBackground)("myBackground"))
                      Assert.EndsWith("mgodl3.bmp", g.Field(Of SpriteStorage)("ssCharacter").FileName)
                      Assert.EndsWith("mgodl5.bmp", g.Field(Of SpriteStorage)("ssBackGround").FileName)
                  End Sub)
    End Sub

    <Fact>
    Public Sub F8SavesTheMapUnderTheTypedName()
        Dim file As String = Saved("jobsave.kjw")
        Game.Play(Sub(g)
                      g.OpenEditor()
                      g.Click(570, 10)
                      g.Click(50, 310)
                      ' The first pair, 16,15 and 16,16, is erased by the right click; the second,
                      ' 16,15 and 17,17, is arrayTrans(1).
                      g.Click(450, 300)
                      g.Click(450, 350)
                      g.Click(450, 350, MouseButtons.Right)
                      g.Click(450, 300)
                      g.Click(500, 400)
                      g.Tap(Keys.F8)
                      Assert.Equal(MazeGodState.SavingMap, g.Field(Of MazeGodState)("myState"))
                      ' OnKeyPress receives each character. ChrW(8) is a backspace removing the x,
                      ' so the name becomes jobsave, and vbCr submits it.
                      g.Type("jobsavx" & ChrW(8) & "e" & vbCr)
                      Assert.Equal("File Saved.", g.Message)
                      Assert.Equal(MazeGodState.Editing, g.Field(Of MazeGodState)("myState"))

                      Dim expected As New List(Of String) From {"50", "50"}
                      Dim map As MazeGodTile(,) = g.Map
                      For x As Integer = 0 To 49
                          For y As Integer = 0 To 49
                              expected.Add(CInt(map(x, y).Level1Frame).ToString())
                              expected.Add(CInt(map(x, y).Level2Frame).ToString())
                          Next
                      Next
                      expected.Add("2")
                      Dim pair As Trans = g.Field(Of Trans())("arrayTrans")(1)
                      expected.AddRange({"1", pair.Color.R.ToString(), pair.Color.G.ToString(), pair.Color.B.ToString(), "16", "15", "17", "17"})
                      Assert.Equal(expected, IO.File.ReadAllLines(file))
                  End Sub)
        IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub F8RefusesAHalfLaidTransporterAndEscCancelsThePrompt()
        Dim file As String = Saved("jobhalf.kjw")
        Game.Play(Sub(g)
                      g.OpenEditor()
                      ' Only one pad is laid, so the save is expected to be refused and the file
                      ' never created.
                      g.Click(50, 290)
                      g.Click(450, 300)
                      g.Tap(Keys.F8)
                      g.Type("jobhalf" & vbCr)
                      Assert.Equal("Lay Transporter before saving...", g.Message)
                      Assert.Equal(MazeGodState.Editing, g.Field(Of MazeGodState)("myState"))
                      g.Tap(Keys.F8)
                      ' Escape here is expected to cancel only the prompt, leaving the editor
                      ' open.
                      g.Tap(Keys.Escape)
                      Assert.Equal(MazeGodState.Editing, g.Field(Of MazeGodState)("myState"))
                      Assert.Equal(MazeGodOverallState.InEditor, g.Field(Of MazeGodOverallState)("GodState"))
                  End Sub)
        Assert.False(IO.File.Exists(file))
    End Sub

    <Fact>
    Public Sub F9LoadsASavedMapBackWhole()
        Dim file As String = Saved("jobload.kjw")
        Game.Play(Sub(g)
                      g.OpenEditor()
                      ' The start tile is laid directly, so after loading the hero's position
                      ' shows where the file placed it.
                      g.Lay(3, 4, MazeGodTileType.StartLocation)
                      g.Click(530, 10)
                      g.Click(50, 330)
                      g.Click(450, 300)
                      g.Click(500, 300)
                      Dim pair As Trans = g.Field(Of Trans())("arrayTrans")(0)
                      ' ClearMap puts new tiles into the array, so the clone keeps the saved
                      ' layout either way.
                      Dim before As MazeGodTile(,) = CType(g.Map.Clone(), MazeGodTile(,))
                      g.Tap(Keys.F8)
                      g.Type("jobload" & vbCr)

                      g.ClearMap()
                      ' A different top-strip click before loading means the Level1 background
                      ' asserted later must come from the file.
                      g.Click(550, 10)
                      ' The count is zeroed so that the 1 asserted later can only come from the
                      ' file.
                      g.SetField("iTransCount", 0)
                      g.Tap(Keys.F9)
                      ' Only Enter is typed, so the prompt is expected to still hold the last
                      ' saved name. The later test backspaces "jobload.kjw".Length characters,
                      ' which relies on that.
                      g.Type(vbCr)
                      Assert.Equal("File Loaded.", g.Message)
                      Dim map As MazeGodTile(,) = g.Map
                      For x As Integer = 0 To 49
                          For y As Integer = 0 To 49
                              Assert.Equal(before(x, y).Level1Frame, map(x, y).Level1Frame)
                              Assert.Equal(before(x, y).Level2Frame, map(x, y).Level2Frame)
                          Next
                      Next
                      Assert.Equal(MazeGodBackground.Level1, g.Field(Of MazeGodBackground)("myBackground"))
                      Assert.EndsWith("mgodl1.bmp", g.Field(Of SpriteStorage)("ssBackGround").FileName)
                      Assert.Equal(1, g.Field(Of Integer)("iTransCount"))
                      Dim loaded As Trans = g.Field(Of Trans())("arrayTrans")(0)
                      Assert.Equal(pair.Location1, loaded.Location1)
                      Assert.Equal(pair.Location2, loaded.Location2)
                      ' Color.FromArgb with three channels gives full alpha, so only red, green
                      ' and blue are compared.
                      Assert.Equal(Color.FromArgb(pair.Color.R, pair.Color.G, pair.Color.B), loaded.Color)
                      Assert.Equal(New Point(3, 4), New Point(g.Hero.MapX, g.Hero.MapY))

                      g.Tap(Keys.F9)
                      g.Type(New String(ChrW(8), "jobload.kjw".Length) & "jobnone" & vbCr)
                      Assert.Equal("File Not Found.", g.Message)
                  End Sub)
        IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub F4GoesToTheStartTileAndF5ClearsLayerTwo()
        Game.Play(Sub(g)
                      g.OpenEditor()
                      g.ClearMap()
                      g.Lay(7, 8, MazeGodTileType.StartLocation)
                      ' Floor on layer 1 is there to show that F5 clears layer 2 alone.
                      g.Run(Sub() g.Map(9, 9).Level1Frame = MazeGodTileType.Floor)
                      g.Tap(Keys.F4)
                      Assert.Equal(New Point(7, 8), New Point(g.Hero.MapX, g.Hero.MapY))
                      g.Tap(Keys.F5)
                      Assert.Equal(MazeGodTileType.Empty, g.Map(7, 8).Level2Frame)
                      Assert.Equal(MazeGodTileType.Floor, g.Map(9, 9).Level1Frame)
                  End Sub)
    End Sub

    <Fact>
    Public Sub F2StartsPlayWithAFreshHeroAndHazardFlagsAndMovesObeyCanMove()
        Game.Play(Sub(g)
                      g.OpenEditor()
                      g.ClearMap()
                      Dim hero As MazeGod_Hero = g.Hero
                      ' From the asserts, the hero stands at 15,15, so the wall blocks the step
                      ' east while the way west stays open.
                      g.Lay(16, 15, MazeGodTileType.SolidWall)
                      g.Lay(30, 30, MazeGodTileType.Eye)
                      g.Lay(40, 40, MazeGodTileType.Diamond)
                      g.Run(Sub()
                                ' Flags and HP are set so that F2 has something to reset.
                                hero.HaveAxe = True
                                hero.HaveKey1 = True
                                hero.HP = 1
                            End Sub)
                      g.Tap(Keys.F2)
                      Assert.Equal(MazeGodState.PlayingLevel, g.Field(Of MazeGodState)("myState"))
                      Assert.False(hero.HaveAxe Or hero.HaveKey1)
                      Assert.Equal(3.0F, hero.HP)
                      Assert.Equal(1, g.Field(Of Integer)("iJewelCount"))
                      ' The eye at 30,30 is expected to flag the tile east of it.
                      Assert.True(g.Map(31, 30).EYEEast)

                      g.Tap(Keys.Right)
                      Assert.Equal(15, hero.MapX)
                      g.Hold(Keys.Left, Function() hero.MapX = 14)

                      Assert.True(g.CanMove(40, 40))
                      ' A second F2 is expected to leave iJewelCount at 0.
                      g.Tap(Keys.F2)
                      Assert.Equal(0, g.Field(Of Integer)("iJewelCount"))
                  End Sub)
    End Sub

    <Fact>
    Public Sub F1ReturnsToEditingWithItemsAndDoorsBack()
        Game.Play(Sub(g)
                      g.OpenEditor()
                      g.ClearMap()
                      Dim hero As MazeGod_Hero = g.Hero
                      g.Lay(14, 15, MazeGodTileType.Key1)
                      g.Lay(13, 15, MazeGodTileType.Door1)
                      g.Tap(Keys.F2)
                      ' Reaching column 13 means the hero picked up the key at 14,15 and passed
                      ' the door. The door's tick start of -2 is then expected to be reset to 0 by
                      ' F1, along with the item's.
                      g.Hold(Keys.Left, Function() hero.MapX = 13)
                      Assert.True(hero.HaveKey1)
                      Assert.Equal(-2, g.Map(13, 15).Level2FrameTickStart)
                      g.Run(Sub() hero.HP = 1)
                      g.Tap(Keys.F1)
                      Assert.Equal(MazeGodState.Editing, g.Field(Of MazeGodState)("myState"))
                      Assert.Equal(0, g.Map(14, 15).Level2FrameTickStart)
                      Assert.Equal(0, g.Map(13, 15).Level2FrameTickStart)
                      Assert.Equal(3.0F, hero.HP)
                  End Sub)
    End Sub

    <Fact>
    Public Sub EscFromTheEditorReturnsToTheMenu()
        Game.Play(Sub(g)
                      g.OpenEditor()
                      ' Unlike Escape on the menu, Escape here is expected to return to the menu
                      ' with the form still open.
                      g.Tap(Keys.Escape)
                      Assert.Equal(MazeGodOverallState.InMenu, g.Field(Of MazeGodOverallState)("GodState"))
                      Assert.False(g.Closed)
                  End Sub)
    End Sub
End Class
