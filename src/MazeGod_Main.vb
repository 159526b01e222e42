Option Strict Off
Option Explicit On
Imports System.IO
Imports Microsoft.DirectX
Imports Microsoft.DirectX.DirectDraw
Imports Microsoft.DirectX.DirectInput
''' <summary>
''' Runs a full-screen DirectDraw maze game and its tile editor from one form. The constructor sets
''' up the display, the DirectInput keyboard and a random 50 by 50 map, then loops until the form
''' closes; each pass reads the keyboard, loads the current screen's sprite sheets once on entry,
''' and draws one frame of the menu, character select or editor. Play happens inside the editor
''' screen, and myState switches between editing, playing and the save and load prompts.
''' ReadImmediateData turns keys into menu moves, hero steps and F-key commands, asking CanMove,
''' which applies the game rules and records each tile's state in Level2FrameTickStart.
''' DisplayFrameEditor animates those states from shared tick clocks, draws the scrolling wrapped
''' view, beams, blades and HUD, and applies damage, while mouse and key events edit tiles, lay
''' transporter pairs and save or load maps.
''' </summary>
Public Class MazeGod_Main
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The constructor runs the whole game loop and returns only after the form is gone, so Main
    ''' has nothing left to do but exit.
    ''' </summary>
    <STAThread()> Shared Sub Main()
        Dim MGodMain As New MazeGod_Main
        Application.Exit()
    End Sub

    ''' <summary>
    ''' Set when TestCooperativeLevel fails in any of the three frame routines. The next frame that
    ''' passes the test clears it and calls RestoreSurfaces before drawing, so surfaces lost while
    ''' the window was out of focus are rebuilt once rather than on every frame.
    ''' </summary>
    Private needRestore As Boolean = False
    ''' <summary>
    ''' Editing, PlayingLevel, SavingMap and LoadingMap all live inside the InEditor screen. CanMove
    ''' returns True at once while Editing, DisplayFrameEditor picks editor-only frames from it, and
    ''' KeyPress only collects file-name text in the two prompt states.
    ''' </summary>
    Private myState As MazeGodState
    ''' <summary>
    ''' Chooses which sheet LoadImages puts into ssCharacter. It is set by the character select hit
    ''' boxes or the editor's top strip, and takes effect only the next time LoadImages runs.
    ''' </summary>
    Private myCharacter As MazeGodCharacter
    ''' <summary>
    ''' Chooses the tile sheet for ssBackGround. It is written to saved maps as a number, read back
    ''' on load, and set from a cell index by the editor's top strip.
    ''' </summary>
    Private myBackground As MazeGodBackground
    Private tickLast As Integer = 0
    ''' <summary>
    ''' front is the primary surface with one attached back buffer. Every frame routine clears back,
    ''' draws into it, then calls front.Flip. All sprite sheets are bound to draw, so they share its
    ''' lost and restore cycle.
    ''' </summary>
    Private draw As Microsoft.DirectX.DirectDraw.Device = Nothing
    Private front As Surface = Nothing
    Private back As Surface = Nothing
    ''' <summary>
    ''' Used when setting the display mode in InitDirectDraw. The drawing code places things with
    ''' literal pixel positions for an 800 by 600 screen, so changing these two values alone would
    ''' not move the layout.
    ''' </summary>
    Private widthScreen As Integer = 800
    Private heightScreen As Integer = 600
    ''' <summary>
    ''' The DirectInput keyboard. It is created in StartDirectInput, re-acquired on activation and
    ''' at each read, and released by FreeDirectInput once the main loop ends.
    ''' </summary>
    Private diDevice As Microsoft.DirectX.DirectInput.Device = Nothing
    Private clip As Clipper = Nothing
    ''' <summary>
    ''' Exclusive upper bound for every randomNumber.Next call in this class, so each draw falls in
    ''' 0 to 32766.
    ''' </summary>
    Private maxRand As Integer = 32767
    ''' <summary>
    ''' InitDirectDraw fills randomTable with 100 draws and sets randomIndex back to 0.
    ''' </summary>
    Private randomIndex As Integer = 0
    Private Const numRandom As Integer = 100
    ''' <summary>
    ''' Seeded from the tick count at construction, so each run gets a different random starting map
    ''' and different transporter colours.
    ''' </summary>
    Private randomNumber As New Random(Environment.TickCount)
    Private randomTable(numRandom - 1) As Integer
    Private Const numFrames As Integer = 192
    Private frame(numFrames - 1) As Rectangle
    ''' <summary>
    ''' Sprite sheets, one per kind of picture. Each screen's loader fills in only the sheets it
    ''' draws, and RestoreSurfaces reloads any sheet that already has a surface.
    ''' </summary>
    Private ssCharacter As New SpriteStorage
    Private ssBackGround As New SpriteStorage
    Private ssEdMenu As New SpriteStorage
    Private ssMainMenu As New SpriteStorage
    Private ssEdCharPics As New SpriteStorage
    Private ssCharSelect As New SpriteStorage
    Private ssNumbers As New SpriteStorage
    ''' <summary>
    ''' The single hero record. Besides position, HP and inventory it holds the shared animation
    ''' clocks (EyeTick, BladeTick, TrapTick, ElecTick, TransporterTick) that every tile of that
    ''' kind reads, so all eyes, blades, traps and electricity animate in step.
    ''' </summary>
    Private myHero As MazeGod_Hero
    ''' <summary>
    ''' Keyboard snapshot taken by ReadImmediateData. Indexing it with a Key gives whether that key
    ''' was down when the snapshot was taken.
    ''' </summary>
    Private state As KeyboardState = Nothing
    ''' <summary>
    ''' Shared by all three frame routines: fpsCount counts frames since fpsStartTick and strFPS
    ''' holds the last computed rate as text, so switching screens does not restart the average.
    ''' </summary>
    Private fpsCount, fpsStartTick As Single
    Private strFPS As String
    ''' <summary>
    ''' Pixel offset of the scroll step in progress, or -1 when the hero is idle or a step has just
    ''' ended. DisplayFrameEditor writes it each frame.
    ''' </summary>
    Private sinLastOffset As Single
    ''' <summary>
    ''' Map is allocated from these at start. A loaded file overwrites them with its own width and
    ''' height, and every wrap and every whole-map loop in the class uses these values to index Map.
    ''' </summary>
    Private MapSizeX As Integer = 50
    Private Mapsizey As Integer = 50
    Private Map(,) As MazeGodTile
    ''' <summary>
    ''' Holds the full path typed at the save or load prompt. It keeps its value after a save or
    ''' load, so the next prompt starts from the last name used.
    ''' </summary>
    Private strSaveText As String = Application.StartupPath.ToString & "\"
    Private strMouse As String = ""
    ''' <summary>
    ''' The status line and the tick it was set. DisplayFrameEditor shows the text for 3000 ms after
    ''' strCurrentMessageStartTime, measured against the frame's tick.
    ''' </summary>
    Private strCurrentMessage As String
    Private strCurrentMessageStartTime As Single
    ''' <summary>
    ''' bMenuOn shows both editor palettes; F2 hides them and F1 shows them again. bDrawFirst sends
    ''' clicks to layer 1 (Level1Frame); bDrawSecond only decides which of the two layer buttons is
    ''' drawn highlighted.
    ''' </summary>
    Private bMenuOn As Boolean = True
    Private bDrawFirst As Boolean = False
    Private bDrawSecond As Boolean = True
    ''' <summary>
    ''' -2 means the shared shadow cycle has not started; the first shadow tile drawn stamps the
    ''' current tick. bMoveThroughShadow is the value CanMove returns for every shadow tile.
    ''' </summary>
    Private ShadowTick As Single = -2
    Private bMoveThroughShadow As Boolean = False
    ''' <summary>
    ''' The tile type a left click places. It is chosen from the two palettes and also picks which
    ''' palette row is drawn highlighted.
    ''' </summary>
    Private WhatToDraw As MazeGodTileType = MazeGodTileType.SolidWall
    ''' <summary>
    ''' Selects which screen the main loop loads and draws: the menu, character select, or the
    ''' editor, which also hosts play.
    ''' </summary>
    Private GodState As MazeGodOverallState
    ''' <summary>
    ''' iMenuOption is the highlighted menu row, 1 to 5. sMenuStick is the tick of the last arrow
    ''' move, for the 150 ms repeat delay; sMenuRotate is the base tick of the pointer animation.
    ''' </summary>
    Private iMenuOption As Integer = 1
    Private sMenuStick As Single = Environment.TickCount
    Private sMenuRotate As Single = Environment.TickCount
    Private iJewelCount As Integer = 0
    Private bExitFlash As Boolean = False
    ''' <summary>
    ''' arrayTrans holds transporter pairs in slots 0 to iTransCount - 1. bTransFirstLaid is True
    ''' while the newest pair has only its first pad, and then tool changes, right-click erasing and
    ''' saving are all refused.
    ''' </summary>
    Private iTransCount As Integer = 0
    Private arrayTrans() As Trans
    Private bTransFirstLaid = False


    ''' <summary>
    ''' Builds the whole session and runs the game loop in place: setup happens first, then the loop
    ''' runs until the form is closed, and only then does the constructor return.
    ''' </summary>
    Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()
        ' DirectDraw comes first: it takes the window full-screen and creates the draw device that
        ' each sprite sheet is bound to when a screen loads its images.
        InitDirectDraw()
        ' The session starts in editing mode with the first character and first tile sheet; these
        ' only choose the file names LoadImages will use later.
        myState = MazeGodState.Editing
        myCharacter = MazeGodCharacter.Knight
        myBackground = MazeGodBackground.Level1
        ' The keyboard is acquired before the loop so the first ReadImmediateData call can read a
        ' snapshot.
        StartDirectInput()

        myHero = New MazeGod_Hero(100, 100, MazeGodDirection.South, MazeGodCharacterState.Normal, 15, 15)

        ' The FPS text reads as unavailable until the first full second of frames has been counted
        ' by a frame routine.
        fpsStartTick = Environment.TickCount
        fpsCount = 0.0
        strFPS = "FPS: Unavailable"

        ' Allocates Map and fills it with floor and random walls, so the editor opens on a random
        ' 50 by 50 maze rather than an empty one.
        LoadLevel(0)
        ' The game opens on the main menu; the loop below sees this state on its first pass and
        ' loads the menu picture.
        GodState = MazeGodOverallState.InMenu

        Dim EditorAlreadyLoaded As Boolean = False
        Dim MenuAlreadyLoaded As Boolean = False
        Dim CharSelectAlreadyLoaded As Boolean = False


        ' Each screen loads its images once on entry and clears the other screens' flags, so
        ' returning to a screen reloads its sheets. Without the DoEvents call below, key and mouse
        ' events would never fire.
        Me.Show()
        ' Me.Created turns False once the form is closed, by Escape from the menu or the Exit
        ' option, which ends the loop and lets the constructor return.
        Do While Me.Created
            ' Input is read before drawing, so a key press that changes GodState takes effect in
            ' this same pass when the loop picks which screen to load and draw.
            ReadImmediateData()
            If GodState = MazeGodOverallState.InEditor Then
                If EditorAlreadyLoaded = False Then
                    Me.Cursor = Cursors.Cross
                    ' Entering the editor reloads all editor sheets, which also picks up a
                    ' character chosen on the select screen since the last visit.
                    LoadImages()
                    System.Windows.Forms.Cursor.Show()
                    EditorAlreadyLoaded = True
                    MenuAlreadyLoaded = False
                    CharSelectAlreadyLoaded = False
                End If
                DisplayFrameEditor()
            ElseIf GodState = MazeGodOverallState.InMenu Then
                If MenuAlreadyLoaded = False Then
                    ' The menu is driven by the keyboard only, so the cursor is hidden; the editor
                    ' and character select show it again because they use the mouse.
                    System.Windows.Forms.Cursor.Hide()
                    LoadImagesMenu()
                    MenuAlreadyLoaded = True
                    ' Resetting the pointer clock on entry starts its animation at the first
                    ' frame. Without it the elapsed time could be large, and since the base moves
                    ' forward only 1000 ms per frame it would take several frames to catch up.
                    sMenuRotate = Environment.TickCount
                    EditorAlreadyLoaded = False
                    CharSelectAlreadyLoaded = False
                End If
                DisplayFrameMenu()
            ElseIf GodState = MazeGodOverallState.InCharacterSelection Then
                If CharSelectAlreadyLoaded = False Then
                    Me.Cursor = Cursors.Arrow
                    LoadImagesCharSelect()
                    EditorAlreadyLoaded = False
                    MenuAlreadyLoaded = False
                    CharSelectAlreadyLoaded = True
                    System.Windows.Forms.Cursor.Show()
                End If
                DisplayFrameCharSelect()

            End If
            Application.DoEvents()
        Loop
        ' Releases the keyboard once the window is gone and the loop has ended.
        FreeDirectInput()

    End Sub

    Private Sub MazeGod_Main_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp
        ' Escape first cancels a save or load prompt, then leaves the editor or character select
        ' for the menu, and from the menu closes the game.
        If Keys.Escape = e.KeyCode And myState = MazeGodState.SavingMap Then
            myState = MazeGodState.Editing
        ElseIf Keys.Escape = e.KeyCode And myState = MazeGodState.LoadingMap Then
            myState = MazeGodState.Editing
        ElseIf Keys.Escape = e.KeyCode And GodState = MazeGodOverallState.InEditor Then
            GodState = MazeGodOverallState.InMenu
        ElseIf Keys.Escape = e.KeyCode And GodState = MazeGodOverallState.InCharacterSelection Then
            GodState = MazeGodOverallState.InMenu
        ElseIf Keys.Escape = e.KeyCode Then
            ' Closing the form makes Me.Created False, so the constructor's loop ends on its next
            ' check.
            Me.Close()
            Exit Sub
        End If
    End Sub


    ''' <summary>
    ''' Sets up full-screen drawing and the random table. It must run before any sprite sheet is
    ''' loaded, because the sheets are bound to draw.
    ''' </summary>
    Private Sub InitDirectDraw()
        Dim SD As New SurfaceDescription
        Dim ddsCaps As New SurfaceCaps

        draw = New Microsoft.DirectX.DirectDraw.Device()


        ' Full-screen exclusive 800 by 600 at 16 bits, with a primary flip chain of one back
        ' buffer that every frame draws into.
        draw.SetCooperativeLevel(Me, Microsoft.DirectX.DirectDraw.CooperativeLevelFlags.FullscreenExclusive)
        ' Requests 800 by 600 at 16 bits per pixel; a refresh rate of 0 leaves the rate to the
        ' driver.
        draw.SetDisplayMode(widthScreen, heightScreen, 16, 0, False)
        SD.SurfaceCaps.PrimarySurface = True
        SD.SurfaceCaps.Flip = True
        ' Complex with BackBufferCount 1 makes DirectDraw create the back buffer together with the
        ' primary surface, and GetAttachedSurface then fetches it.
        SD.SurfaceCaps.Complex = True
        SD.BackBufferCount = 1
        front = New Surface(SD, draw)
        ' Both buffers start filled with colour 0, so the first flip shows a blank screen.
        front.ColorFill(0)
        ddsCaps.BackBuffer = True
        back = front.GetAttachedSurface(ddsCaps)
        back.ColorFill(0)
        ' DrawText draws in ForeColor, so the FPS and status lines come out white.
        back.ForeColor = Color.White
        SD.Clear()
        Dim i As Integer
        randomIndex = 0
        ' Fills all 100 entries with values from 0 to 32766.
        For i = 0 To numRandom - 1
            randomTable(i) = randomNumber.Next(0, maxRand)
        Next i
    End Sub

    ''' <summary>
    ''' Configures and loads the five editor sheets. Every property is set before any Load call, so
    ''' each sheet loads with its final file name and cell layout.
    ''' </summary>
    Private Sub LoadImages()
        ' A 16 by 16 grid of 50-pixel cells gives 256 frames. Tile type values and the literal
        ' frame numbers in DisplayFrameEditor are indices into this grid, since they are passed
        ' straight to Frame.
        ssCharacter.NumXCells = 16
        ssCharacter.NumYCells = 16
        ssCharacter.SetDrawObject = draw
        ssCharacter.SpriteDiameter = 50
        ' The six characters map onto the level sheet files 1 to 5 and 8, so Knight reads
        ' mgodl1.bmp, the same file as Level1. A value matching no case leaves FileName unassigned
        ' here.
        Select Case myCharacter
            Case MazeGodCharacter.Knight
                ssCharacter.FileName = Application.StartupPath.ToString & "\mgodl1.bmp"
            Case MazeGodCharacter.YellowGirl
                ssCharacter.FileName = Application.StartupPath.ToString & "\mgodl2.bmp"
            Case MazeGodCharacter.BluesBrother
                ssCharacter.FileName = Application.StartupPath.ToString & "\mgodl3.bmp"
            Case MazeGodCharacter.GreenGirl
                ssCharacter.FileName = Application.StartupPath.ToString & "\mgodl4.bmp"
            Case MazeGodCharacter.Frog
                ssCharacter.FileName = Application.StartupPath.ToString & "\mgodl5.bmp"
            Case MazeGodCharacter.Seldador
                ssCharacter.FileName = Application.StartupPath.ToString & "\mgodl8.bmp"
        End Select

        ssBackGround.NumXCells = 16
        ssBackGround.NumYCells = 16
        ssBackGround.SetDrawObject = draw
        ssBackGround.SpriteDiameter = 50
        Select Case myBackground
            Case MazeGodBackground.Level1
                ssBackGround.FileName = Application.StartupPath.ToString & "\mgodl1.bmp"
            Case MazeGodBackground.level2
                ssBackGround.FileName = Application.StartupPath.ToString & "\mgodl2.bmp"
            Case MazeGodBackground.level3
                ssBackGround.FileName = Application.StartupPath.ToString & "\mgodl3.bmp"
            Case MazeGodBackground.level4
                ssBackGround.FileName = Application.StartupPath.ToString & "\mgodl4.bmp"
            Case MazeGodBackground.level5
                ssBackGround.FileName = Application.StartupPath.ToString & "\mgodl5.bmp"
            Case MazeGodBackground.level6
                ssBackGround.FileName = Application.StartupPath.ToString & "\mgodl6.bmp"
            Case MazeGodBackground.level7
                ssBackGround.FileName = Application.StartupPath.ToString & "\mgodl7.bmp"
            Case MazeGodBackground.level8
                ssBackGround.FileName = Application.StartupPath.ToString & "\mgodl8.bmp"
        End Select

        ' -1 is set for sheets whose cells are not square, alongside explicit width and height.
        ' Editor menu buttons are 100 by 20 cells, 8 across and 30 down.
        ssEdMenu.NumXCells = 8
        ssEdMenu.NumYCells = 30
        ssEdMenu.SetDrawObject = draw
        ssEdMenu.SpriteDiameter = -1
        ssEdMenu.SpriteHeight = 20
        ssEdMenu.SpriteWidth = 100
        ssEdMenu.FileName = Application.StartupPath.ToString & "\editormenu.bmp"

        ' Six by three cells of 20 pixels. The top strip draws cells 0 to 13; the first six are
        ' characters and the rest backgrounds, matching the click mapping in MouseDown.
        ssEdCharPics.NumXCells = 6
        ssEdCharPics.NumYCells = 3
        ssEdCharPics.SetDrawObject = draw
        ssEdCharPics.SpriteDiameter = 20
        ssEdCharPics.FileName = Application.StartupPath.ToString & "\EditorCharSelect.bmp"

        ' One cell covering the whole digit strip; GetRectForDigit picks 37-pixel digits out of it
        ' by rectangle.
        ssNumbers.NumXCells = 1
        ssNumbers.NumYCells = 1
        ssNumbers.SetDrawObject = draw
        ssNumbers.SpriteDiameter = -1
        ssNumbers.SpriteHeight = 800
        ssNumbers.SpriteWidth = 600
        ssNumbers.FileName = Application.StartupPath.ToString & "\stuff.bmp"

        ' Loading happens only after every sheet is configured, so a failure in one Load leaves
        ' the earlier sheets usable.
        ssEdCharPics.Load()
        ssCharacter.Load()
        ssBackGround.Load()
        ssEdMenu.Load()
        ssNumbers.Load()
    End Sub

    ''' <summary>
    ''' Loads the single menu picture. The same surface also holds the 25-pixel pointer frames at y
    ''' = 500 that DisplayFrameMenu draws.
    ''' </summary>
    Private Sub LoadImagesMenu()
        ssMainMenu.NumXCells = 1
        ssMainMenu.NumYCells = 1
        ssMainMenu.SetDrawObject = draw
        ssMainMenu.SpriteDiameter = -1
        ssMainMenu.SpriteHeight = 800
        ssMainMenu.SpriteHeight = 600
        ssMainMenu.FileName = Application.StartupPath.ToString & "\menu.bmp"
        ssMainMenu.Load()
    End Sub

    ''' <summary>
    ''' Loads the full-screen character select picture that DisplayFrameCharSelect copies whole each
    ''' frame.
    ''' </summary>
    Private Sub LoadImagesCharSelect()
        ssCharSelect.NumXCells = 1
        ssCharSelect.NumYCells = 1
        ssCharSelect.SetDrawObject = draw
        ssCharSelect.SpriteDiameter = -1
        ssCharSelect.SpriteHeight = 800
        ssCharSelect.SpriteHeight = 600
        ssCharSelect.FileName = Application.StartupPath.ToString & "\maincharselect.bmp"
        ssCharSelect.Load()
    End Sub

    Private Sub ProcessNextFrame()
        ' Process objects for new frame.
        DisplayFrameEditor()
    End Sub

    ''' <summary>
    ''' Draws the main menu: the menu picture, the animated pointer beside the selected row, and the
    ''' FPS text, then flips.
    ''' </summary>
    Private Sub DisplayFrameMenu()
        ' One tick reading per frame keeps the FPS count and the pointer timing consistent within
        ' the frame.
        Dim tickCurrent As Integer = Environment.TickCount
        ' Without a primary surface nothing can be drawn, so the frame is skipped.
        If front Is Nothing Then Exit Sub

        ' Test the cooperative mode. You can remove this for just a little
        ' more performance. The error received below is DDERR_EXCLUSIVEMODEALREADYSET.
        If Not draw.TestCooperativeLevel() Then
            needRestore = True
            Exit Sub
        End If

        ' Restore surfaces if needed
        If needRestore = True Then
            needRestore = False
            RestoreSurfaces()
        End If

        ' Compute FPS from data sampled over last second
        fpsCount += 1
        ' FPS over the last second or so. Example: 61 frames in 1016 ms gives 61 / 1.016, about
        ' 60.
        If (tickCurrent - fpsStartTick > 1000) Then
            ' More than one second has elapsed...
            strFPS = "FPS: " + (fpsCount / ((tickCurrent - fpsStartTick) / 1000)).ToString
            fpsStartTick = tickCurrent
            fpsCount = 0.0
        End If

        ' Display current frame...

        ' Erase the background and send the backbuffer to the front
        back.ColorFill(0)  ' Clear the backbuffer

        ' Top-left of the 322 by 247 menu picture. (800 - 322) / 2 = 239 and (600 - 247) / 2
        ' rounds down to 176, so the picture is centred.
        Dim menuStartX As Integer = 239
        Dim menuStartY As Integer = 176

        ' The menu pointer has four 250 ms frames. Past 1000 ms the base moves forward a full
        ' cycle, so the animation loops.
        Dim iFrameToDraw As Integer = Environment.TickCount - sMenuRotate
        Dim ReturnFrame As Rectangle
        If iFrameToDraw < 250 Then
            ReturnFrame = New Rectangle(0, 500, 25, 25)
        ElseIf iFrameToDraw < 500 Then
            ReturnFrame = New Rectangle(25, 500, 25, 25)
        ElseIf iFrameToDraw < 750 Then
            ReturnFrame = New Rectangle(50, 500, 25, 25)
        ElseIf iFrameToDraw < 1000 Then
            ReturnFrame = New Rectangle(75, 500, 25, 25)
        ElseIf iFrameToDraw > 999 Then
            ReturnFrame = New Rectangle(75, 500, 25, 25)
            ' A very late frame, for example 2300 ms, moves the base by only 1000, so the pointer
            ' stays on its last frame for a frame or two until the elapsed time drops below 1000
            ' again.
            sMenuRotate += 1000
        End If



        ' Copied without a colour key, so the whole picture, black included, overwrites the
        ' cleared buffer; the pointer drawn next uses the source colour key.
        back.DrawFast(menuStartX, menuStartY, ssMainMenu.surfaceAnimation, New Rectangle(0, 0, 322, 247), DrawFastFlags.DoNotWait)

        ' Each option row is 30 pixels below the previous one, starting 70 below the menu's top.
        Select Case iMenuOption
            Case 1
                ' Row 1 puts the pointer at y = 246 and row 5 at y = 366, always 50 pixels right
                ' of the picture's left edge.
                back.DrawFast(menuStartX + 50, menuStartY + 70, ssMainMenu.surfaceAnimation, ReturnFrame, DrawFastFlags.DoNotWait Or DrawFastFlags.SourceColorKey)
            Case 2
                back.DrawFast(menuStartX + 50, menuStartY + 100, ssMainMenu.surfaceAnimation, ReturnFrame, DrawFastFlags.DoNotWait Or DrawFastFlags.SourceColorKey)
            Case 3
                back.DrawFast(menuStartX + 50, menuStartY + 130, ssMainMenu.surfaceAnimation, ReturnFrame, DrawFastFlags.DoNotWait Or DrawFastFlags.SourceColorKey)
            Case 4
                back.DrawFast(menuStartX + 50, menuStartY + 160, ssMainMenu.surfaceAnimation, ReturnFrame, DrawFastFlags.DoNotWait Or DrawFastFlags.SourceColorKey)
            Case 5
                back.DrawFast(menuStartX + 50, menuStartY + 190, ssMainMenu.surfaceAnimation, ReturnFrame, DrawFastFlags.DoNotWait Or DrawFastFlags.SourceColorKey)
        End Select

        ' Draw the status info
        back.DrawText(0, 0, strFPS, 0)

        ' And show the surface flip to the main surface
        front.Flip(back, FlipFlags.Wait)
    End Sub

    ''' <summary>
    ''' Draws the character select picture over the whole screen with the FPS text, then flips.
    ''' Clicks are handled in MouseDown.
    ''' </summary>
    Private Sub DisplayFrameCharSelect()
        Dim tickCurrent As Integer = Environment.TickCount
        ' Test the cooperative mode. You can remove this for just a little
        ' more performance. The error received below is DDERR_EXCLUSIVEMODEALREADYSET.
        If front Is Nothing Then Exit Sub
        If Not draw.TestCooperativeLevel() Then
            needRestore = True
            Exit Sub
        End If

        ' Restore surfaces if needed
        If needRestore = True Then
            needRestore = False
            RestoreSurfaces()
        End If

        ' Compute FPS from data sampled over last second
        fpsCount += 1
        If (tickCurrent - fpsStartTick > 1000) Then
            ' More than one second has elapsed...
            strFPS = "FPS: " + (fpsCount / ((tickCurrent - fpsStartTick) / 1000)).ToString
            fpsStartTick = tickCurrent
            fpsCount = 0.0
        End If

        back.ColorFill(0)  ' Clear the backbuffer

        ' The whole 800 by 600 picture replaces the screen, so MouseDown's hit boxes use the same
        ' coordinates as the picture.
        back.DrawFast(0, 0, ssCharSelect.surfaceAnimation, New Rectangle(0, 0, 800, 600), DrawFastFlags.DoNotWait)

        ' Draw the status info
        back.DrawText(0, 0, strFPS, 0)

        ' And show the surface flip to the main surface
        front.Flip(back, FlipFlags.Wait)
    End Sub

    ''' <summary>
    ''' Draws one frame of the editor or play view. It runs the teleport, hazard clocks and step
    ''' timing, draws the 11 by 11 wrapped view with both layers, beams, blade edges and link lines,
    ''' then applies damage and draws the hero, hearts, inventory, palettes and status text.
    ''' </summary>
    Private Sub DisplayFrameEditor()
        Dim tickCurrent As Integer = Environment.TickCount
        ' Test the cooperative mode. You can remove this for just a little
        ' more performance. The error received below is DDERR_EXCLUSIVEMODEALREADYSET.
        If front Is Nothing Then Exit Sub
        If Not draw.TestCooperativeLevel() Then
            needRestore = True
            Exit Sub
        End If

        ' Restore surfaces if needed
        If needRestore = True Then
            needRestore = False
            RestoreSurfaces()
        End If

        ' Compute FPS from data sampled over last second
        fpsCount += 1
        If (tickCurrent - fpsStartTick > 1000) Then
            ' More than one second has elapsed...
            strFPS = "FPS: " + (fpsCount / ((tickCurrent - fpsStartTick) / 1000)).ToString
            fpsStartTick = tickCurrent
            fpsCount = 0.0
        End If

        ' Display current frame...

        ' Erase the background and send the backbuffer to the front
        back.ColorFill(0)  ' Clear the backbuffer


        ' A pending teleport fires once its tick has passed. The hero jumps to the other end of
        ' the first live pair that has an endpoint on the current tile.
        If tickCurrent > myHero.TransportMove And myHero.TransportMove > 0 Then
            ' Clearing TransportMove before the search makes the jump happen once, even when no
            ' live pair has an endpoint on the hero's tile.
            myHero.TransportMove = 0
            Dim iTrans As Integer
            For iTrans = 0 To iTransCount - 1
                ' Dead pairs keep their old coordinates, so they must be skipped or a removed pad
                ' would still send the hero away.
                If arrayTrans(iTrans).Dead Then Continue For
                If arrayTrans(iTrans).Location1.X = myHero.MapX And arrayTrans(iTrans).Location1.Y = myHero.MapY Then
                    myHero.MapX = arrayTrans(iTrans).Location2.X
                    myHero.MapY = arrayTrans(iTrans).Location2.Y
                    Exit For
                ElseIf arrayTrans(iTrans).Location2.X = myHero.MapX And arrayTrans(iTrans).Location2.Y = myHero.MapY Then
                    myHero.MapX = arrayTrans(iTrans).Location1.X
                    myHero.MapY = arrayTrans(iTrans).Location1.Y
                    Exit For
                End If
            Next
        End If

        ' columnCount and rowCount count screen tiles from the view's top-left, while xCol and
        ' yCol walk map coordinates that may run past the map edges before being wrapped into i
        ' and j.
        Dim columnCount As Integer = 0
        Dim rowCount As Integer
        Dim i As Integer
        Dim j As Integer
        Dim xCol As Integer
        Dim yCol As Integer
        Dim drawX As Integer
        Dim drawY As Integer
        Dim k As Integer
        Dim l As Integer
        Dim minRow As Integer
        Dim maxRow As Integer
        Dim minCol As Integer
        Dim maxCol As Integer
        Dim bClipped As Boolean
        Dim iWesternStart As Integer
        Dim iEasternStart As Integer
        Dim iUse As Integer

        Dim rectOrig As Rectangle
        Dim bDrawBeam As Boolean


        Dim speedFactor As Integer = 1
        ' The hourglass doubles every animation and hazard interval below, which halves the speed
        ' of beams, blades, traps and the shadow cycle.
        If myHero.HaveHourglass Then speedFactor = 2


        ' Besides illusions, this 75 ms four-frame clock drives transporters, doors, Invisible
        ' reveals and obstacle cutting. One cycle is 300 ms, or 600 with the hourglass.
        Dim iTickFramesEyeBeams(4) As Integer
        iTickFramesEyeBeams(0) = 75 * speedFactor
        iTickFramesEyeBeams(1) = 150 * speedFactor
        iTickFramesEyeBeams(2) = 225 * speedFactor
        iTickFramesEyeBeams(3) = 300 * speedFactor

        ' Electricity steps every 40 ms, so one cycle is 200 ms, or 400 with the hourglass.
        Dim iTickFramesElectricBeams(5) As Integer
        iTickFramesElectricBeams(0) = 40 * speedFactor
        iTickFramesElectricBeams(1) = 80 * speedFactor
        iTickFramesElectricBeams(2) = 120 * speedFactor
        iTickFramesElectricBeams(3) = 160 * speedFactor
        iTickFramesElectricBeams(4) = 200 * speedFactor

        ' Traps rest until 2000 ms and then step every 40 ms. The span from 2200 to 2500 is also
        ' the window in which the electric ribbons are live.
        Dim iTickFramesTraps(6) As Integer
        iTickFramesTraps(0) = 2000 * speedFactor
        iTickFramesTraps(1) = 2040 * speedFactor
        iTickFramesTraps(2) = 2080 * speedFactor
        iTickFramesTraps(3) = 2120 * speedFactor
        iTickFramesTraps(4) = 2160 * speedFactor
        iTickFramesTraps(5) = 2200 * speedFactor
        iTickFramesTraps(6) = 2500 * speedFactor

        ' Blade windows: 2075 to 2150 north edge, 2150 to 2225 south edge, 2225 to 2300 north edge
        ' again. Only the south window does damage, further down.
        Dim iBladeFrameTicks(6) As Integer
        iBladeFrameTicks(0) = 2000 * speedFactor
        iBladeFrameTicks(1) = 2075 * speedFactor
        iBladeFrameTicks(2) = 2150 * speedFactor
        iBladeFrameTicks(3) = 2225 * speedFactor
        iBladeFrameTicks(4) = 2300 * speedFactor
        iBladeFrameTicks(5) = 2375 * speedFactor

        Dim bNorthBeamThere As Boolean = False
        Dim bSouthBeamThere As Boolean = False
        Dim bElecBeamThere As Boolean = False

        ' Diamonds rest for 1000 ms, then sparkle through three frames until 1250, after which all
        ' uncollected diamonds restart together.
        Dim iFrameTickDiamonds(4) As Integer
        iFrameTickDiamonds(0) = 1000 * speedFactor
        iFrameTickDiamonds(1) = 1075 * speedFactor
        iFrameTickDiamonds(2) = 1150 * speedFactor
        iFrameTickDiamonds(3) = 1250 * speedFactor

        ' An eye cycle is eight 125 ms frames. The beam windows below come from these: up during 0
        ' to 125, right 250 to 375, down 500 to 625 and left 750 to 875.
        Dim iFrameTickEyes(8) As Integer
        iFrameTickEyes(0) = 125 * speedFactor
        iFrameTickEyes(1) = 250 * speedFactor
        iFrameTickEyes(2) = 375 * speedFactor
        iFrameTickEyes(3) = 500 * speedFactor
        iFrameTickEyes(4) = 625 * speedFactor
        iFrameTickEyes(5) = 750 * speedFactor
        iFrameTickEyes(6) = 875 * speedFactor
        iFrameTickEyes(7) = 1000 * speedFactor

        Dim iFrameTickShadowLocations(11) As Integer
        iFrameTickShadowLocations(0) = 75 * speedFactor
        iFrameTickShadowLocations(1) = 150 * speedFactor
        iFrameTickShadowLocations(2) = 225 * speedFactor
        iFrameTickShadowLocations(3) = 300 * speedFactor
        iFrameTickShadowLocations(4) = 375 * speedFactor
        iFrameTickShadowLocations(5) = 1375 * speedFactor
        iFrameTickShadowLocations(6) = 1450 * speedFactor
        iFrameTickShadowLocations(7) = 1525 * speedFactor
        iFrameTickShadowLocations(8) = 1600 * speedFactor
        iFrameTickShadowLocations(9) = 1675 * speedFactor
        iFrameTickShadowLocations(10) = 2600 * speedFactor


        ' Two 30 by 30 heart cells from the character sheet: spriteToUse for slots below HP and
        ' spriteToUseRed for the rest.
        Dim spriteToUse As Rectangle = New Rectangle(300, 450, 30, 30)
        Dim spriteToUseRed As Rectangle = New Rectangle(330, 450, 30, 30)
        Dim bEyeToLeft As Boolean = False
        Dim bEyeToRight As Boolean = False
        Dim bEyeToUp As Boolean = False
        Dim bEyeToDown As Boolean = False
        ' Counts beam tiles drawn on the hero's own tile this frame. Any count above 0 costs one
        ' HP later in the frame, however many beams cross there.
        Dim iNumberOfEyes As Integer = 0

        ' -1 asks for "start now": the first frame after the request replaces it with the current
        ' tick.
        If myHero.MovingStartTick = -1 Then myHero.MovingStartTick = tickCurrent
        If myHero.BootStart = -1 Then myHero.BootStart = tickCurrent
        If myHero.HourglassStart = -1 Then myHero.HourglassStart = tickCurrent

        'get eye beam info --- are we in an eye beams path?
        j = tickCurrent - myHero.EyeTick
        ' j is a scratch elapsed time here; it is reassigned as a map row inside the tile loop.
        If j < iFrameTickEyes(0) Then bEyeToUp = True
        If j < iFrameTickEyes(2) And j > iFrameTickEyes(1) - 1 Then bEyeToRight = True
        If j < iFrameTickEyes(4) And j > iFrameTickEyes(3) - 1 Then bEyeToDown = True
        If j < iFrameTickEyes(6) And j > iFrameTickEyes(5) - 1 Then bEyeToLeft = True

        'get blade info - is a sweeping blade out
        j = tickCurrent - myHero.BladeTick
        ' The blade windows do not overlap, so at most one of the north and south flags is set in
        ' a frame.
        If (j > iBladeFrameTicks(1) - 1) And (j < iBladeFrameTicks(2)) Then
            bNorthBeamThere = True
        ElseIf (j > iBladeFrameTicks(2) - 1) And (j < iBladeFrameTicks(3)) Then
            bSouthBeamThere = True
        ElseIf (j > iBladeFrameTicks(3) - 1) And (j < iBladeFrameTicks(4)) Then
            bNorthBeamThere = True
        End If


        'get electric bar info --- are electric ribbons activated
        j = tickCurrent - myHero.TrapTick
        If (j > iTickFramesTraps(5) - 1) And (j < iTickFramesTraps(6)) Then
            bElecBeamThere = True
        End If

        ' Boots expire 5000 ms after pickup, but only between steps, so the step duration never
        ' changes during a move. The same check runs again after a step ends.
        If myHero.BootStart > 0 Then
            j = tickCurrent - myHero.BootStart
            If j > 5000 And Not (myHero.Moving) Then
                myHero.BootStart = 0
                myHero.HaveBoots = False
            End If
        End If
        ' The hourglass expires 5000 ms after pickup with no check on movement, since it only
        ' changes animation timing through speedFactor, not the length of a step.
        If myHero.HourglassStart > 0 Then
            j = tickCurrent - myHero.HourglassStart
            If j > 5000 Then
                myHero.HourglassStart = 0
                myHero.HaveHourglass = False
            End If
        End If

        ' Step duration in ms: 100 while editing or in a pipe, 200 with boots, 400 otherwise.
        If myState = MazeGodState.Editing Then
            myHero.MySpeed = 100
        ElseIf myHero.InPipe Then
            myHero.MySpeed = 100
        ElseIf myHero.HaveBoots Then
            myHero.MySpeed = 200
        Else
            myHero.MySpeed = 400
        End If
        ' Elapsed time of the step in progress, compared with MySpeed to decide whether it has
        ' ended.
        j = tickCurrent - myHero.MovingStartTick
        ' Ending the step here and re-reading the keyboard at once lets a held arrow key chain
        ' straight into the next step without a still frame.
        If myHero.Moving And (j > myHero.MySpeed) Then
            myHero.Moving = False
            If myHero.BootStart > 0 Then
                j = tickCurrent - myHero.BootStart
                If j > 5000 And Not (myHero.Moving) Then
                    myHero.BootStart = 0
                    myHero.HaveBoots = False
                End If
            End If
            ' -1 marks "not scrolling". It is also set when the hero is idle.
            sinLastOffset = -1
            ReadImmediateData()
        End If

        ' A third check catches the case where the read above did not start a new step, so boots
        ' can expire the moment the hero comes to rest.
        If myHero.BootStart > 0 Then
            j = tickCurrent - myHero.BootStart
            If j > 5000 And Not (myHero.Moving) Then
                myHero.BootStart = 0
                myHero.HaveBoots = False
            End If
        End If
        ' ReadImmediateData may have just started a step with MovingStartTick = -1. Stamping it
        ' here makes this frame's scroll offset start at the beginning of its range.
        If myHero.MovingStartTick = -1 Then myHero.MovingStartTick = tickCurrent

        Dim extraX As Integer = 0
        Dim extraY As Integer = 0

        If myHero.Moving Then
            If myHero.Direction = MazeGodDirection.East Then
                ' Moving east, MapX has already advanced, so tiles are drawn from the old column
                ' (i = xCol - 1) and slid left. The offset runs from 0 to -50 over one step.
                ' Example: speed 400, 100 ms in: -100 / 400 * 50 = -12.5, which the Integer
                ' conversion rounds to -12.
                extraX = (myHero.MovingStartTick - tickCurrent) / myHero.MySpeed * 50
                sinLastOffset = extraX
            ElseIf myHero.Direction = MazeGodDirection.West Then
                ' Moving west, the offset runs from -50 up to 0. An extra column is added on the
                ' left (minCol - 1) so no gap shows as the view slides right.
                extraX = -50 - (myHero.MovingStartTick - tickCurrent) / myHero.MySpeed * 50
                sinLastOffset = -extraX
            ElseIf myHero.Direction = MazeGodDirection.North Then
                ' North mirrors west on the vertical axis: -50 rising to 0, with one extra row
                ' added above.
                extraY = -50 - (myHero.MovingStartTick - tickCurrent) / myHero.MySpeed * 50
                sinLastOffset = -extraY
            ElseIf myHero.Direction = MazeGodDirection.South Then
                ' South mirrors east on the vertical axis: 0 falling to -50 while the old row is
                ' drawn.
                extraY = (myHero.MovingStartTick - tickCurrent) / myHero.MySpeed * 50
                sinLastOffset = extraY
            End If
        Else
            sinLastOffset = -1
        End If

        ' The view is 11 by 11 tiles centred on the hero. It is widened by one tile in the travel
        ' direction so the tile scrolling in is already drawn.
        minCol = myHero.MapX - 5
        maxCol = myHero.MapX + 5
        minRow = myHero.MapY - 5
        maxRow = myHero.MapY + 5
        If myHero.Moving = True Then
            If myHero.Direction = MazeGodDirection.East Then
                maxCol += 1
            ElseIf myHero.Direction = MazeGodDirection.West Then
                minCol -= 1
            ElseIf myHero.Direction = MazeGodDirection.North Then
                minRow -= 1
            ElseIf myHero.Direction = MazeGodDirection.South Then
                maxRow += 1
            End If
        End If

        ' Tiles are drawn column by column, top to bottom. Screen positions come from the loop
        ' counters, not the map indices, so wrapping changes which tile is shown but not where it
        ' is drawn.
        For xCol = minCol To maxCol
            rowCount = 0

            For yCol = minRow To maxRow
                i = xCol
                j = yCol
                ' Shifting i or j by one in the travel direction, together with the widened range
                ' and the pixel offset, keeps the picture continuous: at the start of a step the
                ' screen matches the old position, and at the end it matches the new one.
                If myHero.Moving = True Then
                    If myHero.Direction = MazeGodDirection.East Then
                        i = xCol - 1
                    ElseIf myHero.Direction = MazeGodDirection.West Then
                        i = xCol + 1
                    ElseIf myHero.Direction = MazeGodDirection.North Then
                        j = yCol + 1
                    ElseIf myHero.Direction = MazeGodDirection.South Then
                        j = yCol - 1
                    End If
                End If

                ' The map wraps like a torus. Only one wrap is applied, so this holds only while
                ' the view reach (6 tiles) is smaller than the map size.
                If i < 0 Then i = MapSizeX + i
                If i > MapSizeX - 1 Then i = i - MapSizeX
                If j < 0 Then j = Mapsizey + j
                If j > Mapsizey - 1 Then j = j - Mapsizey

                ' While scrolling, the outermost column or row on the travel axis sticks out of
                ' the play window. bClipped routes those tiles through GetClippedRect.
                bClipped = False
                If myHero.Moving Then
                    If myHero.Direction = MazeGodDirection.East Or myHero.Direction = MazeGodDirection.West Then
                        If xCol = minCol Or xCol = maxCol Then bClipped = True
                    ElseIf myHero.Direction = MazeGodDirection.North Or myHero.Direction = MazeGodDirection.South Then
                        If yCol = minRow Or yCol = maxRow Then bClipped = True
                    End If
                End If

                ' i,j => indices for map array

                Dim StartX As Integer = 125 + extraX + (50 * columnCount)
                Dim StartY As Integer = 25 + extraY + (50 * rowCount)

                drawX = StartX
                drawY = StartY

                ' Layer 1 is the floor, drawn without a colour key; the layer-2 item, beams and
                ' blade edges that follow use the colour key so the floor shows through.
                If Map(i, j).Level1Frame <> MazeGodTileType.Empty Then
                    If bClipped Then
                        rectOrig = GetClippedRect(drawX, drawY, ssBackGround.Frame(Map(i, j).Level1Frame))
                        If Not rectOrig.IsEmpty Then back.DrawFast(drawX, drawY, ssBackGround.surfaceAnimation, rectOrig, DrawFastFlags.DoNotWait)
                        drawX = StartX
                        drawY = StartY
                    Else
                        back.DrawFast(drawX, drawY, ssBackGround.surfaceAnimation, ssBackGround.Frame(Map(i, j).Level1Frame), DrawFastFlags.DoNotWait)
                    End If
                End If


                ' Level2FrameTickStart encodes each tile's state. 0 means idle or untouched. -1
                ' means triggered, and the next drawn frame stamps the current tick. Any positive
                ' value is the tick its animation started. -2 means finished: the item was taken
                ' or the obstacle cleared. CanMove, AmISolidBlock and the F1 reset all rely on
                ' these four values.
                k = -1
                ' k ends as the layer-2 frame to draw, or -1 for nothing. Each case picks k from
                ' the tile type, the tile's own state, the shared clocks and whether the editor is
                ' active.
                Select Case Map(i, j).Level2Frame
                    Case MazeGodTileType.Illusion
                        ' Illusions stay hidden until bumped or revealed by a candle. In play they
                        ' show frame 0; in the editor they show their own frame. They then play
                        ' frames 16 to 19, end at -2, are no longer drawn, and CanMove lets the
                        ' hero through.
                        If Map(i, j).Level2FrameTickStart = 0 Then
                            If myState = MazeGodState.Editing Then
                                k = Map(i, j).Level2Frame
                            Else
                                k = 0
                            End If
                        End If
                        ' Stamping here means a reveal's timing starts on the first frame the tile
                        ' is drawn, not when it was triggered. Tiles off screen keep -1 until they
                        ' scroll into view, so a candle's reveal plays out only where the hero
                        ' later looks.
                        If Map(i, j).Level2FrameTickStart = -1 Then Map(i, j).Level2FrameTickStart = (tickCurrent)

                        If Map(i, j).Level2FrameTickStart = -2 Then k = -1

                        If Map(i, j).Level2FrameTickStart > 0 Then
                            l = tickCurrent - Map(i, j).Level2FrameTickStart
                            If l < iTickFramesEyeBeams(0) Then
                                k = 16
                            ElseIf l < iTickFramesEyeBeams(1) Then
                                k = 17
                            ElseIf l < iTickFramesEyeBeams(2) Then
                                k = 18
                            ElseIf l < iTickFramesEyeBeams(3) Then
                                k = 19
                            Else
                                k = 19
                                Map(i, j).Level2FrameTickStart = -2
                            End If
                        End If

                    ' Start tiles are shown only while editing; in play they draw nothing, leaving
                    ' the floor visible.
                    Case MazeGodTileType.StartLocation
                        If myState = MazeGodState.Editing Then
                            k = MazeGodTileType.StartLocation
                        End If
                    Case MazeGodTileType.Axe
                        ' Pickups show only while untouched. CanMove sets -2 when the hero takes
                        ' one, which hides it until F1 resets every tile state.
                        If Map(i, j).Level2FrameTickStart = 0 Then
                            k = MazeGodTileType.Axe
                        End If
                    Case MazeGodTileType.Hourglass
                        If Map(i, j).Level2FrameTickStart = 0 Then
                            k = MazeGodTileType.Hourglass
                        End If
                    Case MazeGodTileType.MazeExit
                        ' With no jewels left, the exit alternates between two frames. The flag
                        ' flips once per exit tile drawn, not once per frame.
                        If iJewelCount = 0 Then
                            If bExitFlash Then
                                k = 112
                            Else
                                k = MazeGodTileType.MazeExit
                            End If
                            bExitFlash = Not bExitFlash
                        Else
                            k = MazeGodTileType.MazeExit
                        End If
                    Case MazeGodTileType.Transporter1, MazeGodTileType.Transporter2, MazeGodTileType.Transporter3
                        ' Every transporter pad shares one cycle on the hero's TransporterTick.
                        ' Adding the cycle length, rather than resetting to now, keeps the phase
                        ' steady.
                        If myHero.TransporterTick = 0 Then
                            myHero.TransporterTick = tickCurrent
                        End If

                        ' Transporter1 to Transporter3 have different base frames; each animates
                        ' through its base frame and the three after it.
                        iUse = Map(i, j).Level2Frame
                        l = tickCurrent - myHero.TransporterTick
                        If l < iTickFramesEyeBeams(0) Then
                            k = iUse
                        ElseIf l < iTickFramesEyeBeams(1) Then
                            k = iUse + 1
                        ElseIf l < iTickFramesEyeBeams(2) Then
                            k = iUse + 2
                        ElseIf l < iTickFramesEyeBeams(3) Then
                            k = iUse + 3
                        Else
                            k = iUse
                            ' If several transporter tiles are drawn in a frame past the end of
                            ' the cycle, only the first adds 300 (600 with the hourglass); the
                            ' rest then see a fresh cycle and show their base frame.
                            myHero.TransporterTick += iTickFramesEyeBeams(3)
                        End If
                    Case MazeGodTileType.Candle
                        If Map(i, j).Level2FrameTickStart = 0 Then
                            k = MazeGodTileType.Candle
                        End If
                    Case MazeGodTileType.VerticalPipe, MazeGodTileType.HorizontalPipe
                        ' Pipes draw their own frame with no animation; entering one and the
                        ' direction lock are handled in CanMove.
                        k = Map(i, j).Level2Frame
                    Case MazeGodTileType.Trap
                        ' A trap tile rests for 2000 ms, then steps through six frames at offsets
                        ' -15 to -10 from its own frame before restarting. Each restart sets
                        ' TrapTick to now.
                        If myHero.TrapTick = 0 Then
                            myHero.TrapTick = tickCurrent
                        End If
                        If myHero.TrapTick > 0 Then
                            l = tickCurrent - myHero.TrapTick
                            ' Example with frame F and no hourglass: F until 2000 ms, then F - 15,
                            ' F - 14 and onward every 40 ms, F - 10 from 2200 to 2500, then F
                            ' again as TrapTick resets.
                            iUse = Map(i, j).Level2Frame

                            If l < iTickFramesTraps(0) Then
                                k = iUse
                            ElseIf l < iTickFramesTraps(1) Then
                                k = iUse - 15
                            ElseIf l < iTickFramesTraps(2) Then
                                k = iUse - 14
                            ElseIf l < iTickFramesTraps(3) Then
                                k = iUse - 13
                            ElseIf l < iTickFramesTraps(4) Then
                                k = iUse - 12
                            ElseIf l < iTickFramesTraps(5) Then
                                k = iUse - 11
                            ElseIf l < iTickFramesTraps(6) Then
                                k = iUse - 10
                            Else
                                k = iUse
                                ' Resetting TrapTick to now, rather than adding the cycle length,
                                ' means any trap tile drawn later in the same frame sees an
                                ' elapsed time near 0 and shows its own frame.
                                myHero.TrapTick = tickCurrent
                            End If
                        End If
                    Case MazeGodTileType.Blade
                        ' The blade cycle uses frame offsets +18, +14 and +5 during the windows
                        ' that also drive the north and south blade flags.
                        If myHero.BladeTick = 0 Then myHero.BladeTick = tickCurrent

                        If myHero.BladeTick > 0 Then
                            l = tickCurrent - myHero.BladeTick
                            iUse = Map(i, j).Level2Frame

                            ' Example without the hourglass: own frame until 2000 ms, +18 until
                            ' 2075, +14 until 2300, +5 until 2375, then the own frame again as
                            ' BladeTick resets to now.
                            If l < iBladeFrameTicks(0) Then
                                k = iUse
                            ElseIf l < iBladeFrameTicks(1) Then
                                k = iUse + 18
                            ElseIf l < iBladeFrameTicks(2) Then
                                k = iUse + 14
                            ElseIf l < iBladeFrameTicks(3) Then
                                k = iUse + 14
                            ElseIf l < iBladeFrameTicks(4) Then
                                k = iUse + 14
                            ElseIf l < iBladeFrameTicks(5) Then
                                k = iUse + 5
                            Else
                                k = iUse
                                myHero.BladeTick = tickCurrent
                            End If
                        End If
                    Case MazeGodTileType.HalfPotion, MazeGodTileType.Potion
                        ' Half and full potions follow the same pickup rule: shown at 0 and hidden
                        ' once CanMove marks them -2.
                        If Map(i, j).Level2FrameTickStart = 0 Then
                            k = Map(i, j).Level2Frame
                        End If

                    ' Switch tiles show their own frame while the power is on and frame 153 or 154
                    ' while it is off, so both switches change look together when ElecOn changes.
                    Case MazeGodTileType.ElecOff
                        If myHero.ElecOn Then
                            k = MazeGodTileType.ElecOff
                        Else
                            k = 153
                        End If
                    Case MazeGodTileType.ElecOn
                        If myHero.ElecOn Then
                            k = MazeGodTileType.ElecOn
                        Else
                            k = 154
                        End If
                    Case MazeGodTileType.Electricity
                        ' Electricity animates only while switched on. The editor always animates
                        ' it so designers can see it.
                        If myHero.ElecOn = True Or myState = MazeGodState.Editing Then
                            If myHero.ElecTick = 0 Then
                                myHero.ElecTick = tickCurrent
                            End If
                            If myHero.ElecTick > 0 Then
                                l = tickCurrent - myHero.ElecTick
                                iUse = Map(i, j).Level2Frame

                                ' Sequence: base frame for 0 to 40 ms, then +1, +2, +16 and +17 in
                                ' 40 ms steps, and back to the base as ElecTick resets to now at
                                ' 200 ms.
                                If l < iTickFramesElectricBeams(0) Then
                                    k = iUse
                                ElseIf l < iTickFramesElectricBeams(1) Then
                                    k = iUse + 1
                                ElseIf l < iTickFramesElectricBeams(2) Then
                                    k = iUse + 2
                                ElseIf l < iTickFramesElectricBeams(3) Then
                                    k = iUse + 16
                                ElseIf l < iTickFramesElectricBeams(4) Then
                                    k = iUse + 17
                                Else
                                    k = iUse
                                    myHero.ElecTick = tickCurrent
                                End If
                            End If
                        End If

                    Case MazeGodTileType.Cape
                        If Map(i, j).Level2FrameTickStart = 0 Then
                            k = MazeGodTileType.Cape
                        End If
                    Case MazeGodTileType.Boots
                        If Map(i, j).Level2FrameTickStart = 0 Then
                            k = MazeGodTileType.Boots
                        End If
                    Case MazeGodTileType.Eye
                        ' Before the first eye is drawn EyeTick is 0, so the beam tests near the
                        ' top of this method see a huge elapsed time and no beams show until the
                        ' next frame.
                        If myHero.EyeTick = 0 Then
                            myHero.EyeTick = tickCurrent
                        End If
                        l = tickCurrent - myHero.EyeTick
                        iUse = Map(i, j).Level2Frame
                        If l < iFrameTickEyes(0) Then
                            k = iUse
                        ElseIf l < iFrameTickEyes(1) Then
                            k = iUse + 1
                        ElseIf l < iFrameTickEyes(2) Then
                            k = iUse + 2
                        ElseIf l < iFrameTickEyes(3) Then
                            k = iUse + 3
                        ElseIf l < iFrameTickEyes(4) Then
                            k = iUse + 4
                        ElseIf l < iFrameTickEyes(5) Then
                            k = iUse + 5
                        ElseIf l < iFrameTickEyes(6) Then
                            k = iUse + 6
                        ElseIf l < iFrameTickEyes(7) Then
                            k = iUse + 7
                        Else
                            k = iUse
                            ' Adding the cycle length, rather than taking the current tick, keeps
                            ' EyeTick aligned with the beam windows computed above.
                            myHero.EyeTick += iFrameTickEyes(7)
                        End If
                    Case MazeGodTileType.Diamond
                        ' The first idle diamond seen stamps every idle diamond with the same
                        ' tick, so all jewels sparkle in sync.
                        If Map(i, j).Level2FrameTickStart = 0 Then
                            For m As Integer = 0 To MapSizeX - 1
                                For n As Integer = 0 To Mapsizey - 1
                                    If (Map(m, n).Level2Frame = MazeGodTileType.Diamond) And (Map(m, n).Level2FrameTickStart = 0) Then
                                        Map(m, n).Level2FrameTickStart = tickCurrent
                                    End If
                                Next n
                            Next m
                        End If
                        If Map(i, j).Level2FrameTickStart > 0 Then
                            l = tickCurrent - Map(i, j).Level2FrameTickStart
                            iUse = Map(i, j).Level2Frame
                            ' Example: frame 143 from 1000 to 1075 ms, 159 until 1150 and 175
                            ' until 1250, then the diamond's own frame as all uncollected diamonds
                            ' restart together.
                            If l < iFrameTickDiamonds(0) Then
                                k = iUse
                            ElseIf l < iFrameTickDiamonds(1) Then
                                k = 143
                            ElseIf l < iFrameTickDiamonds(2) Then
                                k = 159
                            ElseIf l < iFrameTickDiamonds(3) Then
                                k = 175
                            Else
                                k = iUse

                                ' At the end of a sparkle, every diamond not yet collected (-2)
                                ' restarts together.
                                For m As Integer = 0 To MapSizeX - 1
                                    For n As Integer = 0 To Mapsizey - 1
                                        If (Map(m, n).Level2Frame = MazeGodTileType.Diamond) And (Map(m, n).Level2FrameTickStart <> -2) Then
                                            Map(m, n).Level2FrameTickStart = tickCurrent
                                        End If
                                    Next
                                Next
                            End If
                        End If
                    Case MazeGodTileType.Door1, MazeGodTileType.Door2, MazeGodTileType.Door3, MazeGodTileType.Door4, MazeGodTileType.Door5
                        If Map(i, j).Level2FrameTickStart = 0 Then
                            k = Map(i, j).Level2Frame
                        End If
                        ' The opening starts on the first frame the door is drawn after CanMove
                        ' marks it, so the four frames run from that tick.
                        If Map(i, j).Level2FrameTickStart = -1 Then
                            Map(i, j).Level2FrameTickStart = tickCurrent
                        End If

                        ' Doors open only after CanMove sets -1, which needs the matching key.
                        ' Four frames play, then -2 makes the door passable and undrawn.
                        If Map(i, j).Level2FrameTickStart > 0 Then
                            l = tickCurrent - Map(i, j).Level2FrameTickStart
                            iUse = Map(i, j).Level2Frame

                            If l < iTickFramesEyeBeams(0) Then
                                k = iUse
                            ElseIf l < iTickFramesEyeBeams(1) Then
                                k = iUse + 1
                            ElseIf l < iTickFramesEyeBeams(2) Then
                                k = iUse + 2
                            ElseIf l < iTickFramesEyeBeams(3) Then
                                k = iUse + 3
                            Else
                                ' Once -2, the door draws nothing, CanMove returns True for it and
                                ' AmISolidBlock treats it as open.
                                k = -1
                                Map(i, j).Level2FrameTickStart = -2
                            End If

                        End If
                    Case MazeGodTileType.Key1, MazeGodTileType.Key2, MazeGodTileType.Key3, MazeGodTileType.Key4, MazeGodTileType.Key5
                        If Map(i, j).Level2FrameTickStart = 0 Then
                            k = Map(i, j).Level2Frame
                        End If
                    Case MazeGodTileType.Chainsaw
                        If Map(i, j).Level2FrameTickStart = 0 Then
                            k = MazeGodTileType.Chainsaw
                        End If
                    Case MazeGodTileType.Pick
                        If Map(i, j).Level2FrameTickStart = 0 Then
                            k = MazeGodTileType.Pick
                        End If
                    Case MazeGodTileType.Scythe
                        If Map(i, j).Level2FrameTickStart = 0 Then
                            k = MazeGodTileType.Scythe
                        End If
                    Case MazeGodTileType.Clay, MazeGodTileType.Tree, MazeGodTileType.Vines
                        ' Clay, trees and vines follow the door pattern: shown at 0, stamped from
                        ' -1 on the first frame drawn, animated while positive, then cleared at
                        ' -2.
                        If Map(i, j).Level2FrameTickStart = 0 Then
                            k = Map(i, j).Level2Frame
                        End If
                        If Map(i, j).Level2FrameTickStart = -1 Then
                            Map(i, j).Level2FrameTickStart = tickCurrent
                        End If
                        If Map(i, j).Level2FrameTickStart > 0 Then
                            l = tickCurrent - Map(i, j).Level2FrameTickStart
                            iUse = Map(i, j).Level2Frame
                            ' Cutting with the chainsaw uses its own three frames per obstacle
                            ' type. Other tools use offsets +1, +2, +16 and +17. Either way the
                            ' obstacle ends at -2 and becomes passable.
                            If myHero.HaveChainSaw Then
                                If l < iTickFramesEyeBeams(0) Then
                                    If Map(i, j).Level2Frame = MazeGodTileType.Clay Then
                                        k = 188
                                    ElseIf Map(i, j).Level2Frame = MazeGodTileType.Tree Then
                                        k = 156
                                    ElseIf Map(i, j).Level2Frame = MazeGodTileType.Vines Then
                                        k = 172
                                    End If
                                ElseIf l < iTickFramesEyeBeams(1) Then
                                    If Map(i, j).Level2Frame = MazeGodTileType.Clay Then
                                        k = 189
                                    ElseIf Map(i, j).Level2Frame = MazeGodTileType.Tree Then
                                        k = 157
                                    ElseIf Map(i, j).Level2Frame = MazeGodTileType.Vines Then
                                        k = 173
                                    End If
                                ElseIf l < iTickFramesEyeBeams(2) Then
                                    If Map(i, j).Level2Frame = MazeGodTileType.Clay Then
                                        k = 190
                                    ElseIf Map(i, j).Level2Frame = MazeGodTileType.Tree Then
                                        k = 158
                                    ElseIf Map(i, j).Level2Frame = MazeGodTileType.Vines Then
                                        k = 174
                                    End If
                                Else
                                    k = -1
                                    Map(i, j).Level2FrameTickStart = -2
                                End If
                            Else
                                If l < iTickFramesEyeBeams(0) Then
                                    k = iUse + 1
                                ElseIf l < iTickFramesEyeBeams(1) Then
                                    k = iUse + 2
                                ElseIf l < iTickFramesEyeBeams(2) Then
                                    k = iUse + 16
                                ElseIf l < iTickFramesEyeBeams(3) Then
                                    k = iUse + 17
                                Else
                                    k = -1
                                    Map(i, j).Level2FrameTickStart = -2
                                End If
                            End If
                        End If

                    Case MazeGodTileType.Shadow
                        Dim imageToDisplay As Integer

                        ' All shadows share ShadowTick. Each cycle closes from 0 to 375 ms, is
                        ' open from 375 to 1375, closes again by 1675 and stays solid until 2600.
                        ' With the hourglass every boundary doubles.
                        If ShadowTick = -2 Then
                            ShadowTick = tickCurrent
                        End If
                        l = tickCurrent - ShadowTick

                        ' bMoveThroughShadow is recomputed whenever a shadow tile is drawn.
                        ' CanMove reads it, so passability follows the shared cycle.
                        bMoveThroughShadow = False
                        If l < iFrameTickShadowLocations(0) Then
                            imageToDisplay = 152
                        ElseIf l < iFrameTickShadowLocations(1) Then
                            imageToDisplay = 184
                        ElseIf l < iFrameTickShadowLocations(2) Then
                            imageToDisplay = 185
                        ElseIf l < iFrameTickShadowLocations(3) Then
                            imageToDisplay = 186
                        ElseIf l < iFrameTickShadowLocations(4) Then
                            imageToDisplay = 187
                        ElseIf l < iFrameTickShadowLocations(5) Then
                            imageToDisplay = -1
                            bMoveThroughShadow = True
                        ElseIf l < iFrameTickShadowLocations(6) Then
                            imageToDisplay = 187
                        ElseIf l < iFrameTickShadowLocations(7) Then
                            imageToDisplay = 186
                        ElseIf l < iFrameTickShadowLocations(8) Then
                            imageToDisplay = 185
                        ElseIf l < iFrameTickShadowLocations(9) Then
                            imageToDisplay = 184
                        ElseIf l < iFrameTickShadowLocations(10) Then
                            imageToDisplay = 152
                        Else
                            imageToDisplay = 152
                            ' Only the first shadow tile to pass 2600 ms resets ShadowTick; later
                            ' shadow tiles in the same frame see an elapsed time near 0 and show
                            ' the first closing frame.
                            ShadowTick = tickCurrent
                        End If

                        ' In play, a closed shadow is drawn as frame 0. In the editor, an open one
                        ' still shows frame 152 so it remains visible.
                        If imageToDisplay = 152 And myState = MazeGodState.PlayingLevel Then imageToDisplay = 0
                        If imageToDisplay = -1 And myState = MazeGodState.Editing Then imageToDisplay = 152
                        k = imageToDisplay

                    Case MazeGodTileType.Invisible
                        If Map(i, j).Level2FrameTickStart = 0 Then
                            ' Hidden in play until revealed, while the editor shows the tile's own
                            ' frame so it can be seen and placed.
                            If myState = MazeGodState.Editing Then
                                k = Map(i, j).Level2Frame
                            Else
                                k = -1
                            End If

                        End If
                        If Map(i, j).Level2FrameTickStart = -1 Then
                            Map(i, j).Level2FrameTickStart = tickCurrent
                        End If

                        ' Unlike illusions, a revealed Invisible tile stays drawn as frame 24. It
                        ' stays solid in CanMove and AmISolidBlock.
                        If Map(i, j).Level2FrameTickStart = -2 Then
                            k = 24
                        End If

                        If Map(i, j).Level2FrameTickStart > 0 Then
                            l = tickCurrent - Map(i, j).Level2FrameTickStart
                            If l < iTickFramesEyeBeams(0) Then
                                k = 21
                            ElseIf l < iTickFramesEyeBeams(1) Then
                                k = 22
                            ElseIf l < iTickFramesEyeBeams(2) Then
                                k = 23
                            ElseIf l < iTickFramesEyeBeams(3) Then
                                k = 24
                            Else
                                k = 24
                                Map(i, j).Level2FrameTickStart = -2

                            End If
                        End If
                    Case MazeGodTileType.Empty
                        k = -1
                    Case Else
                        ' Any other type, such as a solid wall, draws its own frame with no
                        ' animation.
                        k = Map(i, j).Level2Frame
                End Select


                ' The colour key lets the layer-1 floor show around the layer-2 item.
                If k <> -1 Then
                    If bClipped Then
                        rectOrig = GetClippedRect(drawX, drawY, ssBackGround.Frame(k))
                        If Not rectOrig.IsEmpty Then
                            back.DrawFast(drawX, drawY, ssBackGround.surfaceAnimation, rectOrig, DrawFastFlags.DoNotWait Or DrawFastFlags.SourceColorKey)
                        End If
                        drawX = StartX
                        drawY = StartY

                    Else
                        back.DrawFast(drawX, drawY, ssBackGround.surfaceAnimation, ssBackGround.Frame(k), DrawFastFlags.DoNotWait Or DrawFastFlags.SourceColorKey)

                    End If
                End If

                ' EYEEast flags come from the F2 precompute. A beam tile is drawn only if an eye
                ' lies within 5 tiles to the west and that eye is west of the hero. A hit counts
                ' only on the hero's own tile.
                If bEyeToRight And myHero.MapY = j Then
                    'see if between hero and bk
                    If Map(i, j).EYEEast = True Then
                        iWesternStart = i
                        l = j
                        bDrawBeam = False
                        ' Scans up to 5 tiles west, wrapping through MapConstrain, and stops at
                        ' the first eye. Example: hero at column 10 and this tile at 12; the scan
                        ' reaches 11, 10 and finds an eye at 9, and 9 < 10, so a beam is drawn
                        ' here.
                        For iWesternStart = i - 1 To i - 5 Step -1
                            k = iWesternStart
                            MapConstrain(k, l)
                            If Map(k, l).Level2Frame = MazeGodTileType.Eye Then
                                If iWesternStart < myHero.MapX Then
                                    bDrawBeam = True
                                End If
                                Exit For
                            End If

                        Next iWesternStart
                        If bDrawBeam Then
                            If i = myHero.MapX And j = myHero.MapY Then
                                iNumberOfEyes += 1
                            End If
                            drawX = StartX
                            drawY = StartY

                            ' BPink flips every frame, so beams alternate between two frames and
                            ' appear to flicker.
                            If myHero.BPink = False Then
                                k = 116
                            Else
                                k = 118
                            End If
                            If bClipped Then
                                rectOrig = GetClippedRect(drawX, drawY, ssBackGround.Frame(k))
                                If Not rectOrig.IsEmpty Then back.DrawFast(drawX, drawY, ssBackGround.surfaceAnimation, rectOrig, DrawFastFlags.DoNotWait Or DrawFastFlags.SourceColorKey)

                                drawX = StartX
                                drawY = StartY

                            Else
                                back.DrawFast(drawX, drawY, ssBackGround.surfaceAnimation, ssBackGround.Frame(k), DrawFastFlags.DoNotWait Or DrawFastFlags.SourceColorKey)

                            End If
                        End If
                    End If
                End If

                ' Mirrors the east case: scans up to 5 tiles east for the eye and draws the beam
                ' only if that eye lies east of the hero's column.
                If bEyeToLeft And myHero.MapY = j Then
                    'see if between hero and bk
                    If Map(i, j).EYEWest = True Then
                        iEasternStart = i
                        l = j
                        bDrawBeam = False
                        For iEasternStart = i + 1 To i + 5
                            k = iEasternStart
                            MapConstrain(k, l)
                            If Map(k, l).Level2Frame = MazeGodTileType.Eye Then
                                If iEasternStart > myHero.MapX Then
                                    bDrawBeam = True
                                End If
                                Exit For
                            End If

                        Next iEasternStart
                        If bDrawBeam Then
                            If i = myHero.MapX And j = myHero.MapY Then
                                iNumberOfEyes += 1
                            End If
                            drawX = StartX
                            drawY = StartY

                            If myHero.BPink = False Then
                                k = 116
                            Else
                                k = 118
                            End If
                            If bClipped Then
                                rectOrig = GetClippedRect(drawX, drawY, ssBackGround.Frame(k))
                                If Not rectOrig.IsEmpty Then back.DrawFast(drawX, drawY, ssBackGround.surfaceAnimation, rectOrig, DrawFastFlags.DoNotWait Or DrawFastFlags.SourceColorKey)

                                drawX = StartX
                                drawY = StartY

                            Else
                                back.DrawFast(drawX, drawY, ssBackGround.surfaceAnimation, ssBackGround.Frame(k), DrawFastFlags.DoNotWait Or DrawFastFlags.SourceColorKey)

                            End If
                        End If
                    End If
                End If

                ' Upward beams need the hero's column. The scan runs south for the eye, which must
                ' lie below the hero for the beam to be drawn.
                If bEyeToUp And myHero.MapX = i Then
                    'see if between hero and bk
                    If Map(i, j).EYENorth = True Then
                        iEasternStart = j
                        l = i
                        bDrawBeam = False
                        For iEasternStart = j + 1 To j + 5
                            k = iEasternStart
                            MapConstrain(l, k)
                            If Map(l, k).Level2Frame = MazeGodTileType.Eye Then
                                If iEasternStart > myHero.MapY Then
                                    bDrawBeam = True
                                End If
                                Exit For
                            End If

                        Next iEasternStart
                        If bDrawBeam Then
                            If i = myHero.MapX And j = myHero.MapY Then
                                iNumberOfEyes += 1
                            End If
                            drawX = StartX
                            drawY = StartY

                            ' Vertical beams use frames 101 and 133, horizontal ones 116 and 118,
                            ' chosen each frame by BPink.
                            If myHero.BPink = False Then
                                k = 101
                            Else
                                k = 133
                            End If
                            If bClipped Then
                                rectOrig = GetClippedRect(drawX, drawY, ssBackGround.Frame(k))
                                If Not rectOrig.IsEmpty Then back.DrawFast(drawX, drawY, ssBackGround.surfaceAnimation, rectOrig, DrawFastFlags.DoNotWait Or DrawFastFlags.SourceColorKey)

                                drawX = StartX
                                drawY = StartY

                            Else
                                back.DrawFast(drawX, drawY, ssBackGround.surfaceAnimation, ssBackGround.Frame(k), DrawFastFlags.DoNotWait Or DrawFastFlags.SourceColorKey)

                            End If
                        End If
                    End If
                End If
                ' Downward beams scan north for the eye, which must lie above the hero.
                If bEyeToDown And myHero.MapX = i Then
                    'see if between hero and bk
                    If Map(i, j).EYESouth = True Then
                        iEasternStart = j
                        l = i
                        bDrawBeam = False
                        For iEasternStart = j - 1 To j - 5 Step -1
                            k = iEasternStart
                            MapConstrain(l, k)
                            If Map(l, k).Level2Frame = MazeGodTileType.Eye Then
                                If iEasternStart < myHero.MapY Then
                                    bDrawBeam = True
                                End If
                                Exit For
                            End If

                        Next iEasternStart

                        If bDrawBeam Then
                            If i = myHero.MapX And j = myHero.MapY Then
                                iNumberOfEyes += 1
                            End If
                            drawX = StartX
                            drawY = StartY

                            If myHero.BPink = False Then
                                k = 101
                            Else
                                k = 133
                            End If
                            If bClipped Then
                                rectOrig = GetClippedRect(drawX, drawY, ssBackGround.Frame(k))
                                If Not rectOrig.IsEmpty Then back.DrawFast(drawX, drawY, ssBackGround.surfaceAnimation, rectOrig, DrawFastFlags.DoNotWait Or DrawFastFlags.SourceColorKey)

                                drawX = StartX
                                drawY = StartY

                            Else
                                back.DrawFast(drawX, drawY, ssBackGround.surfaceAnimation, ssBackGround.Frame(k), DrawFastFlags.DoNotWait Or DrawFastFlags.SourceColorKey)

                            End If
                        End If
                    End If

                End If

                ' Trap ribbons show during the 2200 to 2500 ms trap window on every tile the F2
                ' precompute marked, not only in the hero's row or column.
                If bElecBeamThere Then
                    If Map(i, j).NSBeam Then
                        drawX = StartX
                        drawY = StartY

                        ' Trap ribbons reuse the eye beam frames, with the BPink test reversed.
                        If myHero.BPink Then
                            k = 101
                        Else
                            k = 133
                        End If
                        If bClipped Then
                            rectOrig = GetClippedRect(drawX, drawY, ssBackGround.Frame(k))
                            If Not rectOrig.IsEmpty Then
                                back.DrawFast(drawX, drawY, ssBackGround.surfaceAnimation, rectOrig, DrawFastFlags.DoNotWait Or DrawFastFlags.SourceColorKey)
                            End If
                            drawX = StartX
                            drawY = StartY

                        Else
                            back.DrawFast(drawX, drawY, ssBackGround.surfaceAnimation, ssBackGround.Frame(k), DrawFastFlags.DoNotWait Or DrawFastFlags.SourceColorKey)

                        End If

                    End If
                    If Map(i, j).EWBeam Then
                        drawX = StartX
                        drawY = StartY

                        If myHero.BPink Then
                            k = 116
                        Else
                            k = 118
                        End If
                        If bClipped Then
                            rectOrig = GetClippedRect(drawX, drawY, ssBackGround.Frame(k))
                            If Not rectOrig.IsEmpty Then back.DrawFast(drawX, drawY, ssBackGround.surfaceAnimation, rectOrig, DrawFastFlags.DoNotWait Or DrawFastFlags.SourceColorKey)
                            drawX = StartX
                            drawY = StartY

                        Else
                            back.DrawFast(drawX, drawY, ssBackGround.surfaceAnimation, ssBackGround.Frame(k), DrawFastFlags.DoNotWait Or DrawFastFlags.SourceColorKey)

                        End If
                    End If
                End If

                ' Blade edges are drawn on tiles next to a blade. The frame depends on whether the
                ' north or south window is active.
                If bNorthBeamThere Or bSouthBeamThere Then
                    ' Each blade side flag draws its own edge frame, so a tile between two blades
                    ' shows two edges. drawX and drawY still equal StartX and StartY here because
                    ' every earlier clipped draw reset them.
                    k = -1
                    If Map(i, j).TrapNorth Then
                        If bNorthBeamThere Then
                            k = 129
                        Else
                            k = 130
                        End If
                        If bClipped Then
                            rectOrig = GetClippedRect(drawX, drawY, ssBackGround.Frame(k))
                            If Not rectOrig.IsEmpty Then
                                back.DrawFast(drawX, drawY, ssBackGround.surfaceAnimation, rectOrig, DrawFastFlags.DoNotWait Or DrawFastFlags.SourceColorKey)
                            End If
                            drawX = StartX
                            drawY = StartY

                        Else
                            back.DrawFast(drawX, drawY, ssBackGround.surfaceAnimation, ssBackGround.Frame(k), DrawFastFlags.DoNotWait Or DrawFastFlags.SourceColorKey)

                        End If

                    End If
                    If Map(i, j).TrapEast Then
                        If bNorthBeamThere Then
                            k = 97
                        Else
                            k = 113
                        End If
                        If bClipped Then
                            rectOrig = GetClippedRect(drawX, drawY, ssBackGround.Frame(k))
                            If Not rectOrig.IsEmpty Then back.DrawFast(drawX, drawY, ssBackGround.surfaceAnimation, rectOrig, DrawFastFlags.DoNotWait Or DrawFastFlags.SourceColorKey)
                            drawX = StartX
                            drawY = StartY

                        Else
                            back.DrawFast(drawX, drawY, ssBackGround.surfaceAnimation, ssBackGround.Frame(k), DrawFastFlags.DoNotWait Or DrawFastFlags.SourceColorKey)

                        End If
                    End If
                    If Map(i, j).TrapSouth Then
                        If bNorthBeamThere Then
                            k = 99
                        Else
                            k = 98
                        End If
                        If bClipped Then
                            rectOrig = GetClippedRect(drawX, drawY, ssBackGround.Frame(k))
                            If Not rectOrig.IsEmpty Then
                                back.DrawFast(drawX, drawY, ssBackGround.surfaceAnimation, rectOrig, DrawFastFlags.DoNotWait Or DrawFastFlags.SourceColorKey)
                            End If
                            drawX = StartX
                            drawY = StartY

                        Else
                            back.DrawFast(drawX, drawY, ssBackGround.surfaceAnimation, ssBackGround.Frame(k), DrawFastFlags.DoNotWait Or DrawFastFlags.SourceColorKey)

                        End If
                    End If
                    If Map(i, j).TrapWest Then
                        If bNorthBeamThere Then
                            k = 131
                        Else
                            k = 115
                        End If
                        If bClipped Then
                            rectOrig = GetClippedRect(drawX, drawY, ssBackGround.Frame(k))
                            If Not rectOrig.IsEmpty Then back.DrawFast(drawX, drawY, ssBackGround.surfaceAnimation, rectOrig, DrawFastFlags.DoNotWait Or DrawFastFlags.SourceColorKey)
                            drawX = StartX
                            drawY = StartY

                        Else
                            back.DrawFast(drawX, drawY, ssBackGround.surfaceAnimation, ssBackGround.Frame(k), DrawFastFlags.DoNotWait Or DrawFastFlags.SourceColorKey)

                        End If
                    End If
                End If
                rowCount += 1
            Next yCol
            columnCount += 1
        Next xCol

        If myState = MazeGodState.Editing Then
            Dim x As Integer
            For x = 0 To iTransCount - 1
                If arrayTrans(x).Dead = False Then
                    ' Location2.X = -1 is the pending marker from AddTransporterLink, so this pair
                    ' has only its first pad.
                    If arrayTrans(x).Location2.X = -1 Then

                        xCol = arrayTrans(x).Location1.X
                        yCol = arrayTrans(x).Location1.Y

                        ' Before drawing a link line, each pad coordinate is moved to the same
                        ' half of the torus as the hero. A pad on the far side then lands near the
                        ' view instead of across the map.
                        If myHero.MapY < Mapsizey / 2 And yCol > Mapsizey / 2 Then yCol -= Mapsizey
                        If myHero.MapY > Mapsizey / 2 And yCol < Mapsizey / 2 Then yCol += Mapsizey

                        If myHero.MapX < MapSizeX / 2 And xCol > MapSizeX / 2 Then xCol -= MapSizeX
                        If myHero.MapX > MapSizeX / 2 And xCol < MapSizeX / 2 Then xCol += MapSizeX

                        ' 150 + ... * 50 is the centre of the pad's tile: the 125 left edge plus
                        ' half a tile.
                        Dim StartX As Integer = 150 + ((xCol - (myHero.MapX - 5)) * 50)
                        Dim StartY As Integer = 50 + ((yCol - (myHero.MapY - 5)) * 50)
                        Dim pt1 As Point = New Point(StartX, StartY)

                        ' While a pair is half laid, the line runs from the first pad to the mouse
                        ' cursor.
                        Dim pt2 As Point = MousePosition()
                        ' Each pair draws in its own colour, picked when its first pad was laid or
                        ' read from the file.
                        back.ForeColor = arrayTrans(x).Color
                        back.DrawWidth = 4
                        back.DrawLine(pt1.X, pt1.Y, pt2.X, pt2.Y)
                    Else
                        xCol = arrayTrans(x).Location1.X
                        Dim x2 As Integer = arrayTrans(x).Location2.X
                        yCol = arrayTrans(x).Location1.Y
                        Dim y2 As Integer = arrayTrans(x).Location2.Y

                        If myHero.MapY < Mapsizey / 2 And yCol > Mapsizey / 2 Then yCol -= Mapsizey
                        If myHero.MapY > Mapsizey / 2 And yCol < Mapsizey / 2 Then yCol += Mapsizey
                        If myHero.MapY < Mapsizey / 2 And y2 > Mapsizey / 2 Then y2 -= Mapsizey
                        If myHero.MapY > Mapsizey / 2 And y2 < Mapsizey / 2 Then y2 += Mapsizey

                        If myHero.MapX < MapSizeX / 2 And xCol > MapSizeX / 2 Then xCol -= MapSizeX
                        If myHero.MapX > MapSizeX / 2 And xCol < MapSizeX / 2 Then xCol += MapSizeX
                        If myHero.MapX < MapSizeX / 2 And x2 > MapSizeX / 2 Then x2 -= MapSizeX
                        If myHero.MapX > MapSizeX / 2 And x2 < MapSizeX / 2 Then x2 += MapSizeX

                        Dim toFirst As Integer = xCol - x2
                        Dim toSecond As Integer = x2 - xCol
                        ' Either branch gives x2 - xCol, so pt2 lands on the centre of the second
                        ' pad's adjusted tile.
                        Dim DeltaX As Integer = (IIf(toFirst < toSecond, -toFirst, toSecond))

                        toFirst = yCol - y2
                        toSecond = y2 - yCol
                        Dim DeltaY As Integer = (IIf(toFirst < toSecond, -toFirst, toSecond))

                        Dim StartX As Integer = 150 + ((xCol - (myHero.MapX - 5)) * 50)
                        Dim StartY As Integer = 50 + ((yCol - (myHero.MapY - 5)) * 50)
                        Dim pt1 As Point = New Point(StartX, StartY)

                        ' Example: hero at 10,10 and pads at 8,10 and 12,10. pt1.X is 150 + (8 -
                        ' 5) * 50 = 300 and pt2.X is 150 + (12 - 5) * 50 = 500, both at y = 300.
                        StartX = 150 + ((xCol + DeltaX - (myHero.MapX - 5)) * 50)
                        StartY = 50 + ((yCol + DeltaY - (myHero.MapY - 5)) * 50)
                        Dim pt2 As Point = New Point(StartX, StartY)

                        back.ForeColor = arrayTrans(x).Color
                        back.DrawWidth = 4
                        back.DrawLine(pt1.X, pt1.Y, pt2.X, pt2.Y)
                    End If


                End If
                ' DrawText uses ForeColor, so it is reset to white after each link line.
                back.ForeColor = Color.White
            Next x

        End If

        ' The hero is always drawn at the screen centre tile; the map scrolls around it.
        myHero.PosX = 375
        myHero.PosY = 275
        ' Frame rectangles from ssCharacter can be used on the background surface because both
        ' sheets use a 16 by 16 grid of 50-pixel cells.
        back.DrawFast(0, 0, ssBackGround.surfaceAnimation, ssCharacter.Frame(149), DrawFastFlags.DoNotWait Or DrawFastFlags.SourceColorKey)


        ' The counter shows the jewels still to collect, as three digits.
        DrawNumbers(iJewelCount, 50, back)
        ' Inventory icons stack down the left edge in 50-pixel steps, each item in a fixed slot
        ' whether or not the items above it are held.
        If myHero.HaveAxe Then back.DrawFast(0, 10, ssBackGround.surfaceAnimation, ssCharacter.Frame(MazeGodTileType.Axe), DrawFastFlags.DoNotWait Or DrawFastFlags.SourceColorKey)
        If myHero.HavePick Then back.DrawFast(0, 60, ssBackGround.surfaceAnimation, ssCharacter.Frame(MazeGodTileType.Pick), DrawFastFlags.DoNotWait Or DrawFastFlags.SourceColorKey)
        If myHero.HaveScythe Then back.DrawFast(0, 110, ssBackGround.surfaceAnimation, ssCharacter.Frame(MazeGodTileType.Scythe), DrawFastFlags.DoNotWait Or DrawFastFlags.SourceColorKey)
        If myHero.HaveChainSaw Then back.DrawFast(0, 160, ssBackGround.surfaceAnimation, ssCharacter.Frame(MazeGodTileType.Chainsaw), DrawFastFlags.DoNotWait Or DrawFastFlags.SourceColorKey)
        If myHero.HaveKey1 Then back.DrawFast(0, 210, ssBackGround.surfaceAnimation, ssCharacter.Frame(MazeGodTileType.Key1), DrawFastFlags.DoNotWait Or DrawFastFlags.SourceColorKey)
        If myHero.HaveKey2 Then back.DrawFast(0, 260, ssBackGround.surfaceAnimation, ssCharacter.Frame(MazeGodTileType.Key2), DrawFastFlags.DoNotWait Or DrawFastFlags.SourceColorKey)
        If myHero.HaveKey3 Then back.DrawFast(0, 310, ssBackGround.surfaceAnimation, ssCharacter.Frame(MazeGodTileType.Key3), DrawFastFlags.DoNotWait Or DrawFastFlags.SourceColorKey)
        If myHero.HaveKey4 Then back.DrawFast(0, 360, ssBackGround.surfaceAnimation, ssCharacter.Frame(MazeGodTileType.Key4), DrawFastFlags.DoNotWait Or DrawFastFlags.SourceColorKey)
        If myHero.HaveKey5 Then back.DrawFast(0, 410, ssBackGround.surfaceAnimation, ssCharacter.Frame(MazeGodTileType.Key5), DrawFastFlags.DoNotWait Or DrawFastFlags.SourceColorKey)

        ' InjuredTick 0 means unhurt. 1 means hit this frame, and is replaced with the tick when
        ' drawn. While it is non-zero, further damage checks and CanMove are blocked for 500 ms.
        If iNumberOfEyes > 0 And myHero.InjuredTick = 0 And myState <> MazeGodState.Editing Then
            myHero.HP -= 1
            myHero.InjuredTick = 1
        End If

        ' Blade damage applies only in the south window; the two north windows are drawn but never
        ' hurt.
        If bSouthBeamThere And myHero.InjuredTick = 0 And myState <> MazeGodState.Editing Then

            ' Each blade side flag on the hero's tile costs one HP within the same check, so a
            ' tile next to two blades loses two.
            If Map(myHero.MapX, myHero.MapY).TrapEast Then
                myHero.InjuredTick = 1
                myHero.HP -= 1
            End If
            If Map(myHero.MapX, myHero.MapY).TrapWest Then
                myHero.InjuredTick = 1
                myHero.HP -= 1
            End If
            If Map(myHero.MapX, myHero.MapY).TrapNorth Then
                myHero.InjuredTick = 1
                myHero.HP -= 1
            End If
            If Map(myHero.MapX, myHero.MapY).TrapSouth Then
                myHero.InjuredTick = 1
                myHero.HP -= 1
            End If
        End If


        ' The hero's tile is checked for both ribbon directions in one pass, so a tile crossed by
        ' both costs two HP.
        If bElecBeamThere And myHero.InjuredTick = 0 And myState <> MazeGodState.Editing Then
            If Map(myHero.MapX, myHero.MapY).NSBeam Then
                myHero.InjuredTick = 1
                myHero.HP -= 1
            End If
            If Map(myHero.MapX, myHero.MapY).EWBeam Then
                myHero.InjuredTick = 1
                myHero.HP -= 1
            End If
        End If

        ' Inside a pipe the hero is not drawn.
        If myHero.HP > 0 Then
            If myHero.InPipe = False Then
                If myHero.InjuredTick > 0 Then
                    ' Hit this frame: the tick is stamped here, and for 500 ms frame 135 is drawn
                    ' instead of the normal walking frame.
                    If myHero.InjuredTick = 1 Then myHero.InjuredTick = tickCurrent
                    l = tickCurrent - myHero.InjuredTick
                    If l > 500 Then
                        myHero.InjuredTick = 0
                        ' Past 500 ms InjuredTick returns to 0, which lets damage checks and
                        ' CanMove act again.
                        back.DrawFast(myHero.PosX, myHero.PosY, ssCharacter.surfaceAnimation, ssCharacter.Frame(myHero.CurrentFrame(tickCurrent)), DrawFastFlags.DoNotWait Or DrawFastFlags.SourceColorKey)
                    Else
                        back.DrawFast(myHero.PosX, myHero.PosY, ssCharacter.surfaceAnimation, ssCharacter.Frame(135), DrawFastFlags.DoNotWait Or DrawFastFlags.SourceColorKey)
                    End If
                Else
                    back.DrawFast(myHero.PosX, myHero.PosY, ssCharacter.surfaceAnimation, ssCharacter.Frame(myHero.CurrentFrame(tickCurrent)), DrawFastFlags.DoNotWait Or DrawFastFlags.SourceColorKey)
                End If
            End If
        Else
            Dim thisFrame As Integer
            ' Death plays frames 25 to 30 at 75 ms each, measured from InjuredTick, and stays on
            ' frame 30.
            If myHero.DeadTick = 0 Then myHero.DeadTick = tickCurrent
            If myHero.InjuredTick = 1 Then myHero.InjuredTick = tickCurrent
            l = tickCurrent - myHero.InjuredTick
            If l < 75 Then
                thisFrame = 25
            ElseIf l < 150 Then
                thisFrame = 26
            ElseIf l < 225 Then
                thisFrame = 27
            ElseIf l < 300 Then
                thisFrame = 28
            ElseIf l < 375 Then
                thisFrame = 29
            Else
                thisFrame = 30
            End If

            back.DrawFast(myHero.PosX, myHero.PosY, ssCharacter.surfaceAnimation, ssCharacter.Frame(thisFrame), DrawFastFlags.DoNotWait Or DrawFastFlags.SourceColorKey)
        End If

        Dim hpPosition As Integer
        ' Hearts run right to left from x = 800. With MaxHP 3, heart 2 sits at 770 and heart 0 at
        ' 710. A heart is filled while HP is greater than its index, red otherwise.
        For i = myHero.MaxHP - 1 To 0 Step -1
            hpPosition = (i - myHero.MaxHP) * 30
            If myHero.HP > i Then
                back.DrawFast(800 + hpPosition, 0, ssCharacter.surfaceAnimation, spriteToUse, DrawFastFlags.DoNotWait Or DrawFastFlags.SourceColorKey)
            Else
                back.DrawFast(800 + hpPosition, 0, ssCharacter.surfaceAnimation, spriteToUseRed, DrawFastFlags.DoNotWait Or DrawFastFlags.SourceColorKey)
            End If
        Next

        ' The prompt text shows the full path typed so far, at 0,0 over the top-left corner.
        If myState = MazeGodState.SavingMap Then
            Dim strPass As String = "Save Map to File: " + strSaveText
            back.DrawText(0, 0, strPass, 0)

        ElseIf myState = MazeGodState.LoadingMap Then
            Dim strPass As String = "Load Map from File: " + strSaveText
            back.DrawText(0, 0, strPass, 0)
        End If
        myHero.BPink = Not myHero.BPink

        If bMenuOn Then
            'Menu Section
            i = IIf(bDrawFirst, 0, 1)

            back.DrawFast(700, 0, ssEdMenu.surfaceAnimation, ssEdMenu.Frame(i), DrawFastFlags.DoNotWait)
            i = IIf(bDrawSecond, 8, 9)
            back.DrawFast(700, 20, ssEdMenu.surfaceAnimation, ssEdMenu.Frame(i), DrawFastFlags.DoNotWait)

            i = IIf(WhatToDraw = MazeGodTileType.SolidWall, 16, 17)
            ' Right palette rows start at y = 100 and step 20, matching the Y ranges tested in
            ' MouseDown.
            back.DrawFast(700, 100, ssEdMenu.surfaceAnimation, ssEdMenu.Frame(i), DrawFastFlags.DoNotWait)

            i = IIf(WhatToDraw = MazeGodTileType.Illusion, 24, 25)
            back.DrawFast(700, 120, ssEdMenu.surfaceAnimation, ssEdMenu.Frame(i), DrawFastFlags.DoNotWait)

            i = IIf(WhatToDraw = MazeGodTileType.Invisible, 32, 33)
            back.DrawFast(700, 140, ssEdMenu.surfaceAnimation, ssEdMenu.Frame(i), DrawFastFlags.DoNotWait)

            i = IIf(WhatToDraw = MazeGodTileType.Shadow, 40, 41)
            back.DrawFast(700, 160, ssEdMenu.surfaceAnimation, ssEdMenu.Frame(i), DrawFastFlags.DoNotWait)

            i = IIf(WhatToDraw = MazeGodTileType.StartLocation, 48, 49)
            back.DrawFast(700, 180, ssEdMenu.surfaceAnimation, ssEdMenu.Frame(i), DrawFastFlags.DoNotWait)

            i = IIf(WhatToDraw = MazeGodTileType.Axe, 56, 57)
            back.DrawFast(700, 200, ssEdMenu.surfaceAnimation, ssEdMenu.Frame(i), DrawFastFlags.DoNotWait)

            i = IIf(WhatToDraw = MazeGodTileType.Tree, 64, 65)
            back.DrawFast(700, 220, ssEdMenu.surfaceAnimation, ssEdMenu.Frame(i), DrawFastFlags.DoNotWait)

            i = IIf(WhatToDraw = MazeGodTileType.Pick, 72, 73)
            back.DrawFast(700, 240, ssEdMenu.surfaceAnimation, ssEdMenu.Frame(i), DrawFastFlags.DoNotWait)

            i = IIf(WhatToDraw = MazeGodTileType.Clay, 80, 81)
            back.DrawFast(700, 260, ssEdMenu.surfaceAnimation, ssEdMenu.Frame(i), DrawFastFlags.DoNotWait)

            i = IIf(WhatToDraw = MazeGodTileType.Scythe, 88, 89)
            back.DrawFast(700, 280, ssEdMenu.surfaceAnimation, ssEdMenu.Frame(i), DrawFastFlags.DoNotWait)

            i = IIf(WhatToDraw = MazeGodTileType.Vines, 96, 97)
            back.DrawFast(700, 300, ssEdMenu.surfaceAnimation, ssEdMenu.Frame(i), DrawFastFlags.DoNotWait)

            i = IIf(WhatToDraw = MazeGodTileType.Chainsaw, 104, 105)
            back.DrawFast(700, 320, ssEdMenu.surfaceAnimation, ssEdMenu.Frame(i), DrawFastFlags.DoNotWait)

            i = IIf(WhatToDraw = MazeGodTileType.Key1, 112, 113)
            back.DrawFast(700, 340, ssEdMenu.surfaceAnimation, ssEdMenu.Frame(i), DrawFastFlags.DoNotWait)

            i = IIf(WhatToDraw = MazeGodTileType.Key2, 120, 121)
            back.DrawFast(700, 360, ssEdMenu.surfaceAnimation, ssEdMenu.Frame(i), DrawFastFlags.DoNotWait)

            i = IIf(WhatToDraw = MazeGodTileType.Key3, 128, 129)
            back.DrawFast(700, 380, ssEdMenu.surfaceAnimation, ssEdMenu.Frame(i), DrawFastFlags.DoNotWait)

            i = IIf(WhatToDraw = MazeGodTileType.Key4, 136, 137)
            back.DrawFast(700, 400, ssEdMenu.surfaceAnimation, ssEdMenu.Frame(i), DrawFastFlags.DoNotWait)

            i = IIf(WhatToDraw = MazeGodTileType.Key5, 144, 145)
            back.DrawFast(700, 420, ssEdMenu.surfaceAnimation, ssEdMenu.Frame(i), DrawFastFlags.DoNotWait)

            i = IIf(WhatToDraw = MazeGodTileType.Door1, 152, 153)
            back.DrawFast(700, 440, ssEdMenu.surfaceAnimation, ssEdMenu.Frame(i), DrawFastFlags.DoNotWait)

            i = IIf(WhatToDraw = MazeGodTileType.Door2, 160, 161)
            back.DrawFast(700, 460, ssEdMenu.surfaceAnimation, ssEdMenu.Frame(i), DrawFastFlags.DoNotWait)

            i = IIf(WhatToDraw = MazeGodTileType.Door3, 168, 169)
            back.DrawFast(700, 480, ssEdMenu.surfaceAnimation, ssEdMenu.Frame(i), DrawFastFlags.DoNotWait)

            i = IIf(WhatToDraw = MazeGodTileType.Door4, 176, 177)
            back.DrawFast(700, 500, ssEdMenu.surfaceAnimation, ssEdMenu.Frame(i), DrawFastFlags.DoNotWait)

            i = IIf(WhatToDraw = MazeGodTileType.Door5, 184, 185)
            back.DrawFast(700, 520, ssEdMenu.surfaceAnimation, ssEdMenu.Frame(i), DrawFastFlags.DoNotWait)

            i = IIf(WhatToDraw = MazeGodTileType.Diamond, 192, 193)
            back.DrawFast(700, 540, ssEdMenu.surfaceAnimation, ssEdMenu.Frame(i), DrawFastFlags.DoNotWait)

            i = IIf(WhatToDraw = MazeGodTileType.Candle, 200, 201)
            back.DrawFast(700, 560, ssEdMenu.surfaceAnimation, ssEdMenu.Frame(i), DrawFastFlags.DoNotWait)

            i = IIf(WhatToDraw = MazeGodTileType.Boots, 208, 209)
            back.DrawFast(700, 580, ssEdMenu.surfaceAnimation, ssEdMenu.Frame(i), DrawFastFlags.DoNotWait)

            i = IIf(WhatToDraw = MazeGodTileType.Cape, 216, 217)
            ' The left palette fills from the bottom up, Cape at y = 580 to Transporter3 at 280,
            ' again matching MouseDown.
            back.DrawFast(0, 580, ssEdMenu.surfaceAnimation, ssEdMenu.Frame(i), DrawFastFlags.DoNotWait)

            i = IIf(WhatToDraw = MazeGodTileType.Hourglass, 224, 225)
            back.DrawFast(0, 560, ssEdMenu.surfaceAnimation, ssEdMenu.Frame(i), DrawFastFlags.DoNotWait)

            i = IIf(WhatToDraw = MazeGodTileType.HalfPotion, 2, 3)
            back.DrawFast(0, 540, ssEdMenu.surfaceAnimation, ssEdMenu.Frame(i), DrawFastFlags.DoNotWait)

            i = IIf(WhatToDraw = MazeGodTileType.Potion, 232, 233)
            back.DrawFast(0, 520, ssEdMenu.surfaceAnimation, ssEdMenu.Frame(i), DrawFastFlags.DoNotWait)

            i = IIf(WhatToDraw = MazeGodTileType.VerticalPipe, 10, 11)
            back.DrawFast(0, 500, ssEdMenu.surfaceAnimation, ssEdMenu.Frame(i), DrawFastFlags.DoNotWait)

            i = IIf(WhatToDraw = MazeGodTileType.HorizontalPipe, 18, 19)
            back.DrawFast(0, 480, ssEdMenu.surfaceAnimation, ssEdMenu.Frame(i), DrawFastFlags.DoNotWait)

            i = IIf(WhatToDraw = MazeGodTileType.Electricity, 26, 27)
            back.DrawFast(0, 460, ssEdMenu.surfaceAnimation, ssEdMenu.Frame(i), DrawFastFlags.DoNotWait)

            i = IIf(WhatToDraw = MazeGodTileType.ElecOn, 34, 35)
            back.DrawFast(0, 440, ssEdMenu.surfaceAnimation, ssEdMenu.Frame(i), DrawFastFlags.DoNotWait)

            i = IIf(WhatToDraw = MazeGodTileType.ElecOff, 42, 43)
            back.DrawFast(0, 420, ssEdMenu.surfaceAnimation, ssEdMenu.Frame(i), DrawFastFlags.DoNotWait)

            i = IIf(WhatToDraw = MazeGodTileType.Trap, 50, 51)
            back.DrawFast(0, 400, ssEdMenu.surfaceAnimation, ssEdMenu.Frame(i), DrawFastFlags.DoNotWait)

            i = IIf(WhatToDraw = MazeGodTileType.Blade, 58, 59)
            back.DrawFast(0, 380, ssEdMenu.surfaceAnimation, ssEdMenu.Frame(i), DrawFastFlags.DoNotWait)

            i = IIf(WhatToDraw = MazeGodTileType.Eye, 66, 67)
            back.DrawFast(0, 360, ssEdMenu.surfaceAnimation, ssEdMenu.Frame(i), DrawFastFlags.DoNotWait)

            i = IIf(WhatToDraw = MazeGodTileType.MazeExit, 74, 75)
            back.DrawFast(0, 340, ssEdMenu.surfaceAnimation, ssEdMenu.Frame(i), DrawFastFlags.DoNotWait)

            i = IIf(WhatToDraw = MazeGodTileType.Transporter1, 82, 83)
            back.DrawFast(0, 320, ssEdMenu.surfaceAnimation, ssEdMenu.Frame(i), DrawFastFlags.DoNotWait)

            i = IIf(WhatToDraw = MazeGodTileType.Transporter2, 90, 91)
            back.DrawFast(0, 300, ssEdMenu.surfaceAnimation, ssEdMenu.Frame(i), DrawFastFlags.DoNotWait)

            i = IIf(WhatToDraw = MazeGodTileType.Transporter3, 98, 99)
            back.DrawFast(0, 280, ssEdMenu.surfaceAnimation, ssEdMenu.Frame(i), DrawFastFlags.DoNotWait)

            ' The character and background strip is hidden while a file name is being typed, so
            ' the prompt text stays readable.
            If (myState <> MazeGodState.SavingMap) And (myState <> MazeGodState.LoadingMap) And GodState = MazeGodOverallState.InEditor Then

                ' Fourteen 20-pixel cells run from x = 400 to 680, cells 0 to 13 of the sheet.
                i = 0
                Do
                    back.DrawFast(400 + i * 20, 0, ssEdCharPics.surfaceAnimation, ssEdCharPics.Frame(i), DrawFastFlags.DoNotWait)
                    i += 1
                Loop While i <= 13
            End If
        End If

        ' Age of the last status message in ms.
        Dim iTickNow As Long = tickCurrent - strCurrentMessageStartTime

        ' The first-pad prompt overrides everything else. Other messages show for 3000 ms, then
        ' the FPS counter returns, except while saving, loading or playing.
        If bTransFirstLaid Then
            back.DrawText(0, 0, "Lay 2nd Transporter Pad...", 0)

        ElseIf iTickNow < 3000 Then
            back.DrawText(0, 0, strCurrentMessage, 0)
        Else
            If (myState <> MazeGodState.SavingMap) And (myState <> MazeGodState.LoadingMap) And (myState <> MazeGodState.PlayingLevel) Then
                back.DrawText(0, 0, strFPS, 0)
            End If
        End If

        front.Flip(back, FlipFlags.Wait)
    End Sub


    ''' <summary>
    ''' Clips one 50-pixel tile to the play window, which spans 125..675 across and 25..575 down. x
    ''' and y are ByRef: when the tile starts left of or above the window, they are moved to the
    ''' window edge. That is why every caller resets drawX and drawY to StartX and StartY after a
    ''' clipped draw.
    ''' </summary>
    Public Function GetClippedRect(ByRef x As Integer, ByRef y As Integer, ByRef origRec As Rectangle) As Rectangle
        Dim rowLeft, rowRight, rowTop, rowBottom As Integer
        rowLeft = origRec.Left
        rowRight = origRec.Right
        rowTop = origRec.Top
        rowBottom = origRec.Bottom

        ' Example: y = 10 moves the source top down by 15 and the draw point to y = 25, so only
        ' the lower 35 rows are copied.
        If y < 25 Then rowTop += (25 - y) : y = 25
        If x < 125 Then rowLeft += (125 - x) : x = 125
        ' The right and bottom checks assume a 50-pixel tile whatever the source size. For x =
        ' 660, 35 columns are cut from the right, leaving 15.
        If x + 50 > 675 Then
            rowRight -= (x + 50 - 675)
        End If

        ' Example: y = 560 gives 560 + 50 - 575 = 35 rows cut from the bottom.
        If y + 50 > 575 Then
            rowBottom -= (y + 50 - 575)
        End If

        ' An empty Rectangle means nothing is visible. Callers test IsEmpty and skip the draw.
        If rowBottom - rowTop > 0 And rowRight - rowLeft > 0 Then
            Return (New Rectangle(rowLeft, rowTop, rowRight - rowLeft, rowBottom - rowTop))
        Else
            Return Rectangle.Empty
        End If
    End Function

    Public Sub RestoreSurfaces()

        ' Restores every surface, then reloads every sheet loaded so far.
        draw.RestoreAllSurfaces()

        For Each ss As SpriteStorage In New SpriteStorage() {ssCharacter, ssBackGround, ssEdMenu, ssEdCharPics, ssNumbers, ssMainMenu, ssCharSelect}
            ' Sheets never loaded have no surface and are skipped, so restoring while only the
            ' menu has been shown leaves the editor sheets alone.
            If ss.surfaceAnimation IsNot Nothing Then ss.Reload()
        Next

    End Sub

    ''' <summary>
    ''' Creates the DirectInput keyboard with foreground, non-exclusive access bound to this window.
    ''' </summary>
    Private Sub StartDirectInput()
        ' Any earlier device is released first, so a repeat call replaces it instead of leaving
        ' two acquired keyboards.
        FreeDirectInput()

        ' Foreground, non-exclusive keyboard access. It is lost whenever the window deactivates,
        ' hence the re-acquire in Activated and at the start of every read.
        Dim coopFlags As Microsoft.DirectX.DirectInput.CooperativeLevelFlags = Microsoft.DirectX.DirectInput.CooperativeLevelFlags.NonExclusive
        coopFlags = coopFlags Or Microsoft.DirectX.DirectInput.CooperativeLevelFlags.Foreground
        diDevice = New Microsoft.DirectX.DirectInput.Device(SystemGuid.Keyboard)
        Try
            diDevice.SetCooperativeLevel(Me, coopFlags)
        Catch ex As InputException
            ' When the level cannot be set, a message box explains why, and the code still goes on
            ' to acquire the device.
            MessageBox.Show("SetCooperativeLevel() returned " & _
             "ErrorCode.Unsupported." & ControlChars.Lf & _
             "For security reasons, background keyboard" & _
             ControlChars.Lf & _
             "access is not allowed.", "Keyboard")
        End Try
        diDevice.Acquire()
    End Sub
    ''' <summary>
    ''' Unacquires before disposing and clears the field, so a second call does nothing.
    ''' </summary>
    Private Sub FreeDirectInput()
        If Not (diDevice Is Nothing) Then
            diDevice.Unacquire()
            diDevice.Dispose()
            diDevice = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Regaining focus re-acquires the keyboard. Failures are ignored because ReadImmediateData
    ''' tries again every frame.
    ''' </summary>
    Private Sub MazeGod_Main_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        If Not (diDevice Is Nothing) Then
            Try
                diDevice.Acquire()
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Wraps a coordinate pair onto the torus by one map width or height. Example on a 50-wide map:
    ''' x = -2 becomes 48 and x = 53 becomes 3. It handles values up to one map size out of range.
    ''' </summary>
    Private Sub MapConstrain(ByRef x As Integer, ByRef y As Integer)
        If x < 0 Then x = MapSizeX + x
        If x > MapSizeX - 1 Then x = x - MapSizeX
        If y < 0 Then y = Mapsizey + y
        If y > Mapsizey - 1 Then y = y - Mapsizey
    End Sub


    ''' <summary>
    ''' Called every frame and again when a step ends. If the keyboard cannot be acquired or read,
    ''' it returns silently and the frame has no input.
    ''' </summary>
    Public Sub ReadImmediateData()
        Try
            diDevice.Acquire()
        Catch ex As InputException
            Exit Sub
        End Try
        Try
            ' A failed read exits before any state is used, so the frame goes by with no input.
            state = diDevice.GetCurrentKeyboardState
        Catch
            Exit Sub
        End Try

        If GodState = MazeGodOverallState.InMenu Then
            ' Time since the last menu move, compared with the 150 ms repeat delay.
            Dim delta
            delta = Environment.TickCount - sMenuStick

            ' 150 ms between menu moves stops a held arrow from racing through the options.
            If (state(Key.UpArrow) And (iMenuOption > 1)) And (delta > 150) Then
                iMenuOption -= 1
                sMenuStick = Environment.TickCount
            End If

            If (state(Key.DownArrow) And (iMenuOption < 5)) And (delta > 150) Then
                iMenuOption += 1
                sMenuStick = Environment.TickCount
            End If

            ' Enter on row 1 opens character select, on row 2 the editor and on row 5 closes the
            ' game.
            If (state(Key.Return) = True) And (iMenuOption = 1) Then
                GodState = MazeGodOverallState.InCharacterSelection
            End If

            If (state(Key.Return) = True) And (iMenuOption = 2) Then
                GodState = MazeGodOverallState.InEditor
            End If

            If (state(Key.Return) = True) And (iMenuOption = 5) Then
                Me.Close()
                Exit Sub
            End If

        ElseIf GodState = MazeGodOverallState.InEditor Then
            Dim i, j As Integer

            ' And binds tighter than Or. The test reads as "arrow held and idle, or pipe
            ' auto-direction set and idle", so pipes keep the hero moving with no key held.
            If state(Key.RightArrow) And myHero.Moving = False Or (myHero.AutoEast And myHero.Moving = False) Then
                ' CanMove gets the direction as four flags, here east only, so its pipe rules can
                ' check it. It may also pick up an item or start an obstacle's animation on the
                ' target tile.
                If CanMove(myHero.MapX + 1, myHero.MapY, False, False, True, False) Then
                    myHero.Moving = True
                    ' CanMove has just set InPipe if the target is a pipe, so the direction is
                    ' latched as soon as the hero enters.
                    If myHero.InPipe Then myHero.AutoEast = True
                    ' -1 asks the next drawn frame to stamp the step start. MapX advances at once,
                    ' and the drawing offsets slide the view from the old tile to the new one.
                    myHero.MovingStartTick = -1
                    myHero.MapX += 1
                    myHero.Direction = MazeGodDirection.East
                End If
            End If

            ' Directions are tested in the order east, west, north, south. Once one step starts
            ' Moving is True and the later tests fail, so only the first held direction moves the
            ' hero.
            If state(Key.LeftArrow) And myHero.Moving = False Or (myHero.AutoWest And myHero.Moving = False) Then
                If CanMove(myHero.MapX - 1, myHero.MapY, False, False, False, True) Then
                    If myHero.InPipe Then myHero.AutoWest = True
                    myHero.Moving = True
                    myHero.MovingStartTick = -1
                    myHero.MapX -= 1
                    myHero.Direction = MazeGodDirection.West
                End If
            End If

            If state(Key.UpArrow) And myHero.Moving = False Or (myHero.AutoNorth And myHero.Moving = False) Then
                If CanMove(myHero.MapX, myHero.MapY - 1, True, False, False, False) Then
                    If myHero.InPipe Then myHero.AutoNorth = True
                    myHero.Moving = True
                    myHero.MovingStartTick = -1
                    myHero.MapY -= 1
                    myHero.Direction = MazeGodDirection.North
                End If
            End If


            If state(Key.DownArrow) And myHero.Moving = False Or (myHero.AutoSouth And myHero.Moving = False) Then
                If CanMove(myHero.MapX, myHero.MapY + 1, False, True, False, False) Then
                    If myHero.InPipe Then myHero.AutoSouth = True
                    myHero.Moving = True
                    myHero.MovingStartTick = -1
                    myHero.MapY += 1
                    myHero.Direction = MazeGodDirection.South
                End If
            End If

            ' Wraps the hero across map edges after a step, matching the wrap CanMove applied when
            ' checking the target.
            If myHero.MapX > MapSizeX - 1 Then myHero.MapX = 0
            If myHero.MapX < 0 Then myHero.MapX = MapSizeX - 1
            If myHero.MapY > Mapsizey - 1 Then myHero.MapY = 0
            If myHero.MapY < 0 Then myHero.MapY = Mapsizey - 1
            ' The pixel position wraps within the screen, though DisplayFrameEditor sets it to
            ' 375,275 on every frame.
            If myHero.PosY > 550 Then myHero.PosY = 0
            If myHero.PosY < 0 Then myHero.PosY = 550
            If myHero.PosX > 750 Then myHero.PosX = 0
            If myHero.PosX < 0 Then myHero.PosX = 750


            ' F8 and F9 open the file prompt; KeyPress then collects the name until Enter or
            ' Escape.
            If state(Key.F8) Then
                myState = MazeGodState.SavingMap
            End If

            If state(Key.F9) = True Then
                myState = MazeGodState.LoadingMap
            End If

            ' Setting j and i past their bounds ends both loops, so the first StartLocation found
            ' wins.
            If state(Key.F4) Then
                For i = 0 To MapSizeX - 1
                    For j = 0 To Mapsizey - 1
                        If Map(i, j).Level2Frame = MazeGodTileType.StartLocation Then
                            myHero.MapX = i
                            myHero.MapY = j
                            j = Mapsizey
                            i = MapSizeX
                        End If
                    Next
                Next
            End If

            ' F5 sets layer 2 to Empty on every tile; layer 1 is untouched.
            If state(Key.F5) Then
                For i = 0 To MapSizeX - 1
                    For j = 0 To Mapsizey - 1
                        Map(i, j).Level2Frame = MazeGodTileType.Empty
                    Next
                Next
            End If

            ' F1 returns to editing and sets every tile state back to 0, so taken items, opened
            ' doors and cleared obstacles reappear.
            If state(Key.F1) Then
                myState = MazeGodState.Editing
                For i = 0 To MapSizeX - 1
                    For j = 0 To Mapsizey - 1
                        Map(i, j).Level2FrameTickStart = 0
                    Next
                Next i
                bMenuOn = True
                myHero.HP = 3
            End If


            ' F2 starts play: the inventory is cleared, HP is reset to 3 and every hazard flag is
            ' rebuilt from the current map.
            If state(Key.F2) Then
                myHero.HaveAxe = False
                myHero.HavePick = False
                myHero.HaveScythe = False
                myHero.HaveChainSaw = False
                myHero.HaveKey1 = False
                myHero.HaveKey2 = False
                myHero.HaveKey3 = False
                myHero.HaveKey4 = False
                myHero.HaveKey5 = False
                myHero.HaveCape = False
                ' Electricity starts switched off at the start of each play.
                myHero.ElecOn = False
                myHero.MaxHP = 3
                myHero.HP = myHero.MaxHP

                ' Turning bMenuOn off hides both palettes and the top strip during play.
                myState = MazeGodState.PlayingLevel
                bMenuOn = False
                iJewelCount = 0

                Dim row As Integer
                Dim col As Integer
                Dim x As Integer
                Dim y As Integer

                ' Two passes: this one clears every hazard flag and sets blade flags; the next
                ' casts eye and trap beams. Beams mark tiles other than their source, so all flags
                ' must be cleared before any beam is cast.
                For col = 0 To MapSizeX - 1
                    For row = 0 To Mapsizey - 1


                        Map(col, row).TrapEast = False
                        Map(col, row).TrapNorth = False
                        Map(col, row).TrapWest = False
                        Map(col, row).TrapSouth = False
                        Map(col, row).NSBeam = False
                        Map(col, row).EWBeam = False
                        Map(col, row).EYEEast = False
                        Map(col, row).EYENorth = False
                        Map(col, row).EYESouth = False
                        Map(col, row).EYEWest = False

                        ' The jewel count is taken only here, of the diamonds not yet taken.
                        ' Collecting a diamond decrements it, and 0 makes the exit flash.
                        If (Map(col, row).Level2Frame = MazeGodTileType.Diamond) And Map(col, row).Level2FrameTickStart <> -2 Then iJewelCount += 1

                        ' Only open tiles get blade side flags, one for each adjacent blade. The
                        ' neighbour lookups wrap across map edges.
                        If AmISolidBlock(Map(col, row).Level2Frame, col, row) = False Then
                            x = col
                            y = row - 1
                            MapConstrain(x, y)

                            If Map(x, y).Level2Frame = MazeGodTileType.Blade Then
                                Map(col, row).TrapNorth = True
                            End If

                            x = col
                            y = row + 1
                            MapConstrain(x, y)

                            If Map(x, y).Level2Frame = MazeGodTileType.Blade Then
                                Map(col, row).TrapSouth = True
                            End If

                            x = col - 1
                            y = row
                            MapConstrain(x, y)

                            If Map(x, y).Level2Frame = MazeGodTileType.Blade Then
                                Map(col, row).TrapWest = True
                            End If

                            x = col + 1
                            y = row
                            MapConstrain(x, y)
                            If Map(x, y).Level2Frame = MazeGodTileType.Blade Then
                                Map(col, row).TrapEast = True
                            End If

                        End If
                    Next row
                Next col

                ' Eyes and traps each cast up to 5 tiles in four directions, wrapping, and stop at
                ' the first solid block. Eyes set the per-direction EYE flags. Traps set NSBeam
                ' vertically and EWBeam horizontally.
                For col = 0 To MapSizeX - 1
                    For row = 0 To Mapsizey - 1
                        If Map(col, row).Level2Frame = MazeGodTileType.Eye Then
                            x = col
                            y = row
                            ' Example: an eye at column 10 marks columns 11 to 15 with EYEEast
                            ' unless a solid block ends the run; with a wall at 13, only 11 and 12
                            ' are marked.
                            For x = col + 1 To col + 5
                                i = x

                                MapConstrain(i, y)
                                If AmISolidBlock(Map(i, y).Level2Frame, i, y) Then Exit For
                                Map(i, y).EYEEast = True
                            Next x

                            x = col
                            y = row
                            For x = col - 1 To col - 5 Step -1
                                i = x

                                MapConstrain(i, y)
                                If AmISolidBlock(Map(i, y).Level2Frame, i, y) Then Exit For
                                Map(i, y).EYEWest = True
                            Next x
                            x = col
                            y = row
                            For y = row - 1 To row - 5 Step -1
                                j = y

                                MapConstrain(x, j)
                                If AmISolidBlock(Map(x, j).Level2Frame, x, j) Then Exit For
                                Map(x, j).EYENorth = True
                            Next y
                            x = col
                            y = row
                            For y = row + 1 To row + 5
                                j = y

                                MapConstrain(x, j)
                                If AmISolidBlock(Map(x, j).Level2Frame, x, j) Then Exit For
                                Map(x, j).EYESouth = True
                            Next y
                        End If

                        If Map(col, row).Level2Frame = MazeGodTileType.Trap Then
                            x = col
                            y = row
                            For x = col + 1 To col + 5
                                i = x

                                MapConstrain(i, y)
                                If AmISolidBlock(Map(i, y).Level2Frame, i, y) Then Exit For
                                Map(i, y).EWBeam = True
                            Next x

                            x = col
                            y = row
                            For x = col - 1 To col - 5 Step -1
                                i = x

                                MapConstrain(i, y)
                                If AmISolidBlock(Map(i, y).Level2Frame, i, y) Then Exit For
                                Map(i, y).EWBeam = True
                            Next x
                            x = col
                            y = row
                            For y = row - 1 To row - 5 Step -1
                                j = y

                                MapConstrain(x, j)
                                If AmISolidBlock(Map(x, j).Level2Frame, x, j) Then Exit For
                                Map(x, j).NSBeam = True
                            Next y
                            x = col
                            y = row
                            For y = row + 1 To row + 5
                                j = y

                                MapConstrain(x, j)
                                If AmISolidBlock(Map(x, j).Level2Frame, x, j) Then Exit For
                                Map(x, j).NSBeam = True
                            Next y


                        End If
                    Next row
                Next col
            End If
        End If


    End Sub

    ''' <summary>
    ''' Decides what stops beams and blade flags. Cleared obstacles (-2) count as open.
    ''' </summary>
    Private Function AmISolidBlock(ByVal type As MazeGodTileType, ByVal x As Integer, ByVal y As Integer) As Boolean
        Select Case type
            ' Walls, blades, traps and Invisible tiles always block here, even after an Invisible
            ' tile has been revealed.
            Case MazeGodTileType.SolidWall, MazeGodTileType.Blade, MazeGodTileType.Trap, MazeGodTileType.SolidWall, MazeGodTileType.Invisible
                Return True
            ' Clay, vines, trees, doors and pipes block until their state reaches -2.
            Case MazeGodTileType.Clay, MazeGodTileType.Vines, MazeGodTileType.Tree, MazeGodTileType.Door1, MazeGodTileType.Door2, MazeGodTileType.Door3, MazeGodTileType.Door4, MazeGodTileType.Door5, MazeGodTileType.VerticalPipe, MazeGodTileType.HorizontalPipe
                If Map(x, y).Level2FrameTickStart = -2 Then
                    Return False
                End If
                Return True
            ' Every other type, items included, lets beams pass.
            Case Else
                Return False
        End Select
    End Function


    ''' <summary>
    ''' Returns whether the hero may step onto the tile. It has side effects: items are taken (-2
    ''' plus an inventory flag), and obstacles the hero can open are marked -1 while returning
    ''' False. The hero then waits for the animation, and a later attempt passes once the tile
    ''' reaches -2.
    ''' </summary>
    Public Function CanMove(ByVal newMapX As Integer, ByVal newMapY As Integer, ByVal north As Boolean, ByVal south As Boolean, ByVal east As Boolean, ByVal west As Boolean)
        ' In the editor the hero moves freely and nothing is triggered.
        If myState = MazeGodState.Editing Then Return True
        ' A non-zero TransportingTicks refuses every step.
        If (myHero.TransportingTicks <> 0) Then Return False
        ' While hurt, including the value 1 set earlier this frame, the hero cannot move.
        If (myHero.InjuredTick > 0) Then Return False

        Dim i, j As Integer
        ' The target is wrapped the same way ReadImmediateData wraps the hero after the step, so
        ' CanMove inspects the tile the hero will land on. Example: MapX 49 moving east checks
        ' column 0.
        If newMapX > MapSizeX - 1 Then newMapX = 0
        If newMapX < 0 Then newMapX = MapSizeX - 1
        If newMapY > Mapsizey - 1 Then newMapY = 0
        If newMapY < 0 Then newMapY = Mapsizey - 1

        ' Inside a pipe, only the direction already being auto-travelled is allowed.
        If myHero.InPipe Then
            If north = True And myHero.AutoNorth = False Then Return False
            If south = True And myHero.AutoSouth = False Then Return False
            If east = True And myHero.AutoEast = False Then Return False
            If west = True And myHero.AutoWest = False Then Return False
        End If

        ' Entering a pipe tile sets InPipe. Stepping onto any other tile clears InPipe and every
        ' auto-direction.
        If Map(newMapX, newMapY).Level2Frame = MazeGodTileType.VerticalPipe Or Map(newMapX, newMapY).Level2Frame = MazeGodTileType.HorizontalPipe Then
            myHero.InPipe = True
            ' Pipes return before the tile switch below, so from outside a pipe can be entered in
            ' any direction; the direction lock applies only once InPipe is already set.
            Return True
        End If
        myHero.AutoEast = False
        myHero.AutoWest = False
        myHero.AutoNorth = False
        myHero.AutoSouth = False
        myHero.InPipe = False

        Select Case Map(newMapX, newMapY).Level2Frame
            ' Empty, floor and start tiles are open in play.
            Case MazeGodTileType.Empty
                Return True
            Case MazeGodTileType.Floor
                Return True
            Case MazeGodTileType.SolidWall
                Return False
            Case MazeGodTileType.Eye
                Return False
            Case MazeGodTileType.Illusion
                If Map(newMapX, newMapY).Level2FrameTickStart = -2 Then
                    Return True
                Else
                    ' Bumping an untouched illusion starts its reveal. It blocks until the reveal
                    ' reaches -2.
                    If Map(newMapX, newMapY).Level2FrameTickStart = 0 Then Map(newMapX, newMapY).Level2FrameTickStart = -1
                    Return False
                End If
            Case MazeGodTileType.Invisible
                ' In play an Invisible tile is never passable; bumping one only starts its reveal.
                If Map(newMapX, newMapY).Level2FrameTickStart = 0 Then Map(newMapX, newMapY).Level2FrameTickStart = -1
                Return False
            Case MazeGodTileType.Shadow
                ' Shadows pass only during the open phase, as last computed when a shadow tile was
                ' drawn.
                Return bMoveThroughShadow
            Case MazeGodTileType.StartLocation
                Return True
            Case MazeGodTileType.Chainsaw
                ' Tools and keys are taken without checking their state first; entering the tile
                ' again after pickup repeats the same assignments.
                Map(newMapX, newMapY).Level2FrameTickStart = -2
                myHero.HaveChainSaw = True
                Return True
            Case MazeGodTileType.Axe
                Map(newMapX, newMapY).Level2FrameTickStart = -2
                myHero.HaveAxe = True
                Return True
            Case MazeGodTileType.Diamond
                ' A diamond already taken returns early, so the jewel count is decremented once
                ' per diamond.
                If Map(newMapX, newMapY).Level2FrameTickStart = -2 Then Return True
                Map(newMapX, newMapY).Level2FrameTickStart = -2
                iJewelCount -= 1
                Return True
            Case MazeGodTileType.HalfPotion
                Map(newMapX, newMapY).Level2FrameTickStart = -2
                Return True
            Case MazeGodTileType.Potion
                Map(newMapX, newMapY).Level2FrameTickStart = -2
                Return True
            Case MazeGodTileType.Boots
                If Map(newMapX, newMapY).Level2FrameTickStart = -2 Then Return True
                Map(newMapX, newMapY).Level2FrameTickStart = -2
                myHero.HaveBoots = True
                ' -1 lets DisplayFrameEditor stamp the pickup tick on the next frame, which starts
                ' the 5000 ms boot timer.
                myHero.BootStart = -1
                Return True
            Case MazeGodTileType.Hourglass
                If Map(newMapX, newMapY).Level2FrameTickStart = -2 Then Return True
                Map(newMapX, newMapY).Level2FrameTickStart = -2
                myHero.HaveHourglass = True
                ' The hourglass timer starts the same way, from -1 stamped on the next frame.
                myHero.HourglassStart = -1
                Return True
            Case MazeGodTileType.Cape
                If Map(newMapX, newMapY).Level2FrameTickStart = -2 Then Return True
                Map(newMapX, newMapY).Level2FrameTickStart = -2
                ' The cape adds three hearts and refills HP to the new maximum.
                myHero.MaxHP += 3
                myHero.HP = myHero.MaxHP
                myHero.HaveCape = True
                Return True
            Case MazeGodTileType.ElecOff
                ' Stepping on a switch sets the power for every electricity tile at once, since
                ' ElecOn is a single hero flag.
                myHero.ElecOn = False
                Return True
            Case MazeGodTileType.ElecOn
                myHero.ElecOn = True
                Return True
            Case MazeGodTileType.MazeExit
                ' The exit is passable whatever the jewel count.
                Return True
            ' -1 marks a teleport as requested for a transporter pad.
            Case MazeGodTileType.Transporter1
                myHero.TransportingTicks = -1
                Return True
            Case MazeGodTileType.Transporter2
                myHero.TransportingTicks = -1
                Return True
            Case MazeGodTileType.Transporter3
                myHero.TransportingTicks = -1
                Return True
            Case MazeGodTileType.Candle
                Map(newMapX, newMapY).Level2FrameTickStart = -2
                ' A candle reveals every still-hidden Illusion and Invisible tile on the map.
                For j = 0 To MapSizeX - 1
                    For i = 0 To Mapsizey - 1
                        If (Map(j, i).Level2Frame = MazeGodTileType.Illusion) And (Map(j, i).Level2FrameTickStart = 0) Then
                            Map(j, i).Level2FrameTickStart = -1
                        End If
                        If (Map(j, i).Level2Frame = MazeGodTileType.Invisible) And (Map(j, i).Level2FrameTickStart = 0) Then
                            Map(j, i).Level2FrameTickStart = -1
                        End If
                    Next i
                Next j
                Return True
            Case MazeGodTileType.Pick
                Map(newMapX, newMapY).Level2FrameTickStart = -2

                myHero.HavePick = True
                Return True
            Case MazeGodTileType.Scythe
                Map(newMapX, newMapY).Level2FrameTickStart = -2
                myHero.HaveScythe = True
                Return True
            Case MazeGodTileType.Key1
                Map(newMapX, newMapY).Level2FrameTickStart = -2
                myHero.HaveKey1 = True
                Return True
            Case MazeGodTileType.Key2
                Map(newMapX, newMapY).Level2FrameTickStart = -2
                myHero.HaveKey2 = True
                Return True
            Case MazeGodTileType.Key3
                Map(newMapX, newMapY).Level2FrameTickStart = -2
                myHero.HaveKey3 = True
                Return True
            Case MazeGodTileType.Key4
                Map(newMapX, newMapY).Level2FrameTickStart = -2
                myHero.HaveKey4 = True
                Return True
            Case MazeGodTileType.Key5
                Map(newMapX, newMapY).Level2FrameTickStart = -2
                myHero.HaveKey5 = True
                Return True
            Case MazeGodTileType.Door1, MazeGodTileType.Door2, MazeGodTileType.Door3, MazeGodTileType.Door4, MazeGodTileType.Door5
                Dim start As Boolean
                If Map(newMapX, newMapY).Level2FrameTickStart = -2 Then
                    Return True
                End If
                ' start holds whether the hero has the key whose number matches this door.
                If Map(newMapX, newMapY).Level2Frame = MazeGodTileType.Door1 Then
                    start = myHero.HaveKey1
                End If
                If Map(newMapX, newMapY).Level2Frame = MazeGodTileType.Door2 Then
                    start = myHero.HaveKey2
                End If
                If Map(newMapX, newMapY).Level2Frame = MazeGodTileType.Door3 Then
                    start = myHero.HaveKey3
                End If
                If Map(newMapX, newMapY).Level2Frame = MazeGodTileType.Door4 Then
                    start = myHero.HaveKey4
                End If
                If Map(newMapX, newMapY).Level2Frame = MazeGodTileType.Door5 Then
                    start = myHero.HaveKey5
                End If
                ' With the matching key, an untouched door is marked -1 and this step is refused.
                ' DisplayFrameEditor then plays the opening, and a later step finds -2 and passes.
                If start And Map(newMapX, newMapY).Level2FrameTickStart = 0 Then
                    Map(newMapX, newMapY).Level2FrameTickStart = -1
                    Return False
                End If
            Case MazeGodTileType.Tree
                If Map(newMapX, newMapY).Level2FrameTickStart = -2 Then
                    Return True
                End If

                ' The axe and the chainsaw both mark the tree -1. Which cutting frames are shown
                ' depends on HaveChainSaw at drawing time, not on which test matched here.
                If myHero.HaveAxe And Map(newMapX, newMapY).Level2FrameTickStart = 0 Then
                    Map(newMapX, newMapY).Level2FrameTickStart = -1
                    Return False
                End If
                If myHero.HaveChainSaw And Map(newMapX, newMapY).Level2FrameTickStart = 0 Then
                    Map(newMapX, newMapY).Level2FrameTickStart = -1
                    Return False
                End If
            Case MazeGodTileType.Clay
                If Map(newMapX, newMapY).Level2FrameTickStart = -2 Then
                    Return True
                End If
                ' Clay is cut by the pick or the chainsaw.
                If myHero.HavePick And Map(newMapX, newMapY).Level2FrameTickStart = 0 Then
                    Map(newMapX, newMapY).Level2FrameTickStart = -1
                    Return False
                End If
                If myHero.HaveChainSaw And Map(newMapX, newMapY).Level2FrameTickStart = 0 Then
                    Map(newMapX, newMapY).Level2FrameTickStart = -1
                    Return False
                End If
            Case MazeGodTileType.Vines
                If Map(newMapX, newMapY).Level2FrameTickStart = -2 Then
                    Return True
                End If
                ' Vines are cut by the scythe or the chainsaw.
                If myHero.HaveScythe And Map(newMapX, newMapY).Level2FrameTickStart = 0 Then
                    Map(newMapX, newMapY).Level2FrameTickStart = -1
                    Return False
                End If
                If myHero.HaveChainSaw And Map(newMapX, newMapY).Level2FrameTickStart = 0 Then
                    Map(newMapX, newMapY).Level2FrameTickStart = -1
                    Return False
                End If
            Case MazeGodTileType.Electricity
                If myHero.ElecOn Then
                    ' Touching live electricity costs one HP and blocks the step. In the editor it
                    ' only blocks.
                    If myState <> MazeGodState.Editing Then
                        myHero.InjuredTick = 1
                        myHero.HP -= 1
                    End If
                    Return False
                Else
                    Return True
                End If
            Case Else
                ' Any type not listed above blocks.
                Return False

        End Select

    End Function

    Private Sub LoadLevel(ByVal levelID As Integer)
        Dim row, col As Integer

        If levelID = 0 Then
            ' ReDim upper bounds are inclusive, so Map gets indices 0..MapSizeX and 0..Mapsizey.
            ' The loops below fill only 0..size-1.
            ReDim Map(MapSizeX, Mapsizey)
        End If
        ' Every tile gets a floor on layer 1 and a zero state, so no item or animation state
        ' carries over. The variable named row indexes the first (X) dimension and col the second.
        For row = 0 To MapSizeX - 1
            For col = 0 To Mapsizey - 1
                Map(row, col).Level1Frame = MazeGodTileType.Floor
                Map(row, col).Level1FrameTickStart = 0
                Map(row, col).Level2FrameTickStart = 0
                ' Next(0, 32767) Mod 3 = 1 turns roughly one tile in three into a wall.
                If randomNumber.Next(0, maxRand) Mod 3 = 1 Then
                    Map(row, col).Level2Frame = MazeGodTileType.SolidWall
                Else
                    Map(row, col).Level2Frame = MazeGodTileType.Empty
                End If
            Next col
        Next row

    End Sub


    Private Sub MazeGod_Main_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    ''' <summary>
    ''' Typed characters build the file name only while a save or load prompt is open. strSaveText
    ''' starts as the startup folder, so bare names land there.
    ''' </summary>
    Private Sub MazeGod_Main_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress
        ' myState = X = True compares the Boolean result with True, so the block runs in either
        ' prompt state.
        If (myState = MazeGodState.LoadingMap = True) Or (myState = MazeGodState.SavingMap = True) Then
            Dim asciiChar As Integer = Asc(e.KeyChar)
            ' Backspace (8) trims one character. Escape (27) is not typed into the name because
            ' KeyUp handles it.
            If asciiChar = 8 And 0 < Len(strSaveText) Then
                strSaveText = Mid(strSaveText, 1, Len(strSaveText) - 1)
            ElseIf asciiChar = 13 Then

                ' A half-laid transporter pair cannot be saved. Enter then drops back to editing
                ' with a message.
                If bTransFirstLaid Then
                    myState = MazeGodState.Editing
                    strCurrentMessageStartTime = Environment.TickCount
                    strCurrentMessage = "Lay Transporter before saving..."
                    Exit Sub
                End If


                ' ".kjw" is appended only when the name is longer than 4 characters and lacks it.
                If (Len(strSaveText) > 4) AndAlso (InStr(strSaveText, ".kjw") < 1) Then strSaveText = strSaveText + ".kjw"
                If myState = MazeGodState.SavingMap = True Then
                    Dim sw As StreamWriter
                    ' File layout, one value per line: width, height, then for each x and each y
                    ' the layer-1 and layer-2 tile, then the background. After that comes the
                    ' count of live transporter pairs and, per pair, R, G, B, X1, Y1, X2, Y2. Load
                    ' must read in exactly this order.
                    sw = File.CreateText(strSaveText)
                    sw.WriteLine(MapSizeX)
                    sw.WriteLine(Mapsizey)
                    Dim i, j As Integer
                    For i = 0 To MapSizeX - 1
                        For j = 0 To Mapsizey - 1
                            sw.WriteLine(Map(i, j).Level1Frame)
                            sw.WriteLine(Map(i, j).Level2Frame)
                        Next
                    Next
                    ' The background is written as its enum number.
                    sw.WriteLine(myBackground)
                    Dim k As Integer = 0
                    ' Dead pairs stay in arrayTrans, so they are counted first and skipped when
                    ' writing.
                    For i = 0 To iTransCount - 1
                        If Not arrayTrans(i).Dead Then k += 1
                    Next
                    sw.WriteLine(k)
                    For i = 0 To iTransCount - 1
                        If Not arrayTrans(i).Dead Then
                            ' Only R, G and B are stored; loading rebuilds the colour with
                            ' FromArgb(r, g, b), which gives alpha 255.
                            sw.WriteLine(arrayTrans(i).Color.R)
                            sw.WriteLine(arrayTrans(i).Color.G)
                            sw.WriteLine(arrayTrans(i).Color.B)
                            sw.WriteLine(arrayTrans(i).Location1.X)
                            sw.WriteLine(arrayTrans(i).Location1.Y)
                            sw.WriteLine(arrayTrans(i).Location2.X)
                            sw.WriteLine(arrayTrans(i).Location2.Y)
                        End If
                    Next i

                    sw.Close()


                    strCurrentMessageStartTime = Environment.TickCount
                    strCurrentMessage = "File Saved."

                ElseIf myState = MazeGodState.LoadingMap = True Then
                    Dim sr As StreamReader
                    Dim FileNotFound As Boolean = False
                    ' Existence is checked first and opening errors are caught too; both give the
                    ' same not-found message.
                    Dim f As FileInfo = New FileInfo(strSaveText)
                    If (f.Exists = True) Then
                        Try
                            sr = File.OpenText(strSaveText)
                        Catch
                            FileNotFound = True
                        End Try
                    Else
                        FileNotFound = True
                    End If
                    If FileNotFound = True Then
                        strCurrentMessageStartTime = Environment.TickCount
                        strCurrentMessage = "File Not Found."
                    Else
                        ' Map is not resized on load, so the file's width and height must fit the
                        ' array already allocated.
                        MapSizeX = sr.ReadLine
                        Mapsizey = sr.ReadLine

                        Dim i, j As Integer

                        For i = 0 To MapSizeX - 1
                            For j = 0 To Mapsizey - 1
                                ' Each tile reads two lines, layer 1 then layer 2, in the x-then-y
                                ' order the save wrote them.
                                Map(i, j).Level1Frame = sr.ReadLine
                                Map(i, j).Level2Frame = sr.ReadLine
                                ' If several start tiles exist, the last one read decides where
                                ' the hero starts.
                                If Map(i, j).Level2Frame = MazeGodTileType.StartLocation Then
                                    myHero.MapX = i
                                    myHero.MapY = j
                                End If
                            Next
                        Next

                        ' The background comes back as a number and is assigned to the enum field.
                        myBackground = sr.ReadLine
                        iTransCount = CInt(sr.ReadLine)
                        ' ReDim leaves one spare slot beyond the pairs read, matching
                        ' AddTransporterLink.
                        ReDim arrayTrans(iTransCount)

                        ' Only live pairs were written, so each pair read here starts as a fresh
                        ' Trans with its colour and both pad locations.
                        For i = 0 To iTransCount - 1
                            arrayTrans(i) = New Trans
                            Dim s1, s2, s3 As Integer
                            s1 = CInt(sr.ReadLine)
                            s2 = CInt(sr.ReadLine)
                            s3 = CInt(sr.ReadLine)
                            arrayTrans(i).Color = System.Drawing.Color.FromArgb(s1, s2, s3)
                            s1 = CInt(sr.ReadLine)
                            s2 = CInt(sr.ReadLine)
                            arrayTrans(i).Location1 = New System.Drawing.Point(s1, s2)
                            s1 = CInt(sr.ReadLine)
                            s2 = CInt(sr.ReadLine)
                            arrayTrans(i).Location2 = New System.Drawing.Point(s1, s2)
                        Next

                        ' Images are reloaded because the file may select a different background.
                        LoadImages()
                        sr.Close()
                        strCurrentMessageStartTime = Environment.TickCount
                        strCurrentMessage = "File Loaded."
                    End If
                End If
                ' Enter returns to editing in every case, whether the save or load succeeded or
                ' the file was not found.
                myState = MazeGodState.Editing
            ElseIf (asciiChar <> 27) And (asciiChar <> 8) Then
                ' Any other character, including control characters other than Backspace and
                ' Escape, is appended to the path.
                strSaveText = strSaveText + e.KeyChar
            End If
        End If
    End Sub

    Private Sub MazeGod_Main_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseUp

    End Sub
    Private Sub MazeGod_Main_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown
        Dim i As Double
        Dim j, k As Integer

        ' Character select uses fixed hit boxes on the 800 by 600 picture. A click on any portrait
        ' returns to the menu.
        If GodState = MazeGodOverallState.InCharacterSelection Then
            Dim iCol As Integer = e.X
            Dim iRow As Integer = e.Y
            ' Top-row portraits span y from 5 to 210, with x ranges 4 to 160, 160 to 345 and 350
            ' to 520. Every bound is exclusive, so a click at x = 160 on that row picks nothing.
            If iCol > 4 And iCol < 160 And iRow > 5 And iRow < 210 Then
                myCharacter = MazeGodCharacter.Knight
                GodState = MazeGodOverallState.InMenu
            End If
            If iCol > 160 And iCol < 345 And iRow > 5 And iRow < 210 Then
                myCharacter = MazeGodCharacter.YellowGirl
                GodState = MazeGodOverallState.InMenu
            End If
            If iCol > 350 And iCol < 520 And iRow > 5 And iRow < 210 Then
                myCharacter = MazeGodCharacter.BluesBrother
                GodState = MazeGodOverallState.InMenu
            End If
            If iCol > 4 And iCol < 240 And iRow > 240 And iRow < 410 Then
                myCharacter = MazeGodCharacter.GreenGirl
                GodState = MazeGodOverallState.InMenu
            End If
            If iCol > 161 And iCol < 345 And iRow > 240 And iRow < 410 Then
                myCharacter = MazeGodCharacter.Frog
                GodState = MazeGodOverallState.InMenu
            End If
            If iCol > 350 And iCol < 520 And iRow > 240 And iRow < 410 Then
                myCharacter = MazeGodCharacter.Seldador
                GodState = MazeGodOverallState.InMenu
            End If

            ' Returning here keeps a character-select click from reaching the editor handling
            ' below.
            Exit Sub
        End If

        If GodState = MazeGodOverallState.InEditor Then
            If e.Button = MouseButtons.Right Then
                ' strMouse records the last click as x:y text.
                strMouse = e.X & ":" & e.Y

                i = e.X
                ' Converts a click to a map cell relative to the hero's tile at 375,275. Example:
                ' x = 430 gives 1.1 - 0.5 = 0.6, which rounds to 1, so the column is MapX + 1.
                j = myHero.MapX + CInt(((i - 375) / 50) - 0.5)
                i = e.Y
                ' Rows use 275, the top of the hero's tile. Example: y = 300 gives 0.5 - 0.5 = 0,
                ' the hero's own row.
                k = myHero.MapY + CInt(((i - 275) / 50) - 0.5)

                If j < 0 Then j = MapSizeX + j
                If j > MapSizeX - 1 Then j = j - MapSizeX
                If k < 0 Then k = Mapsizey + k
                If k > Mapsizey - 1 Then k = k - Mapsizey


                ' While a first pad waits for its partner, a right click changes nothing on the
                ' map.
                If bTransFirstLaid Then Exit Sub
                ' Erasing a transporter pad on layer 2 also erases its partner and marks the pair
                ' dead.
                If (Not (bDrawFirst) And ((Map(j, k).Level2Frame = MazeGodTileType.Transporter1) Or (Map(j, k).Level2Frame = MazeGodTileType.Transporter2) Or (Map(j, k).Level2Frame = MazeGodTileType.Transporter3))) Then
                    RemoveTransporterLink(j, k)
                End If

                ' A right click erases only the selected layer.
                If (bDrawFirst) Then
                    Map(j, k).Level1Frame = MazeGodTileType.Empty
                Else
                    Map(j, k).Level2Frame = MazeGodTileType.Empty

                End If

            End If


            If e.Button = MouseButtons.Left Then
                strMouse = e.X & ":" & e.Y
                ' Left clicks place tiles only inside the 125..675 by 25..575 play window.
                If (e.X > 125) And (e.X < 676) And (e.Y > 24) And (e.Y < 576) Then
                    i = e.X
                    j = myHero.MapX + CInt(((i - 375) / 50) - 0.5)
                    i = e.Y
                    k = myHero.MapY + CInt(((i - 275) / 50) - 0.5)

                    If j < 0 Then j = MapSizeX + j
                    If j > MapSizeX - 1 Then j = j - MapSizeX
                    If k < 0 Then k = Mapsizey + k
                    If k > Mapsizey - 1 Then k = k - Mapsizey

                    ' Placing anything on a layer-2 transporter first removes its pair, partner
                    ' pad included.
                    If (Not (bDrawFirst) And ((Map(j, k).Level2Frame = MazeGodTileType.Transporter1) Or (Map(j, k).Level2Frame = MazeGodTileType.Transporter2) Or (Map(j, k).Level2Frame = MazeGodTileType.Transporter3))) Then
                        RemoveTransporterLink(j, k)
                    End If

                    If (bDrawFirst) Then
                        ' Transporters are never placed on layer 1.
                        If Not (WhatToDraw = MazeGodTileType.Transporter1) And Not (WhatToDraw = MazeGodTileType.Transporter2) And Not (WhatToDraw = MazeGodTileType.Transporter3) Then
                            Map(j, k).Level1Frame = WhatToDraw
                        End If
                    Else
                        If ((WhatToDraw = MazeGodTileType.Transporter1) Or (WhatToDraw = MazeGodTileType.Transporter2) Or (WhatToDraw = MazeGodTileType.Transporter3)) Then
                            ' A pad is placed only when AddTransporterLink accepts it. It refuses
                            ' a second pad on the first pad's tile.
                            If AddTransporterLink(j, k) = True Then
                                Map(j, k).Level2Frame = WhatToDraw
                            End If
                        Else
                            Map(j, k).Level2Frame = WhatToDraw
                        End If

                    End If
                End If
            End If

            ' Right palette: 20-pixel rows from x = 700. The top two rows choose the layer. Tool
            ' changes are blocked while a first pad waits for its partner, so a pair always uses
            ' one tool.
            If (e.X > 699 And Not (bTransFirstLaid)) Then
                ' Rows 0 to 19 choose layer 1 and 20 to 39 layer 2. Both flags are set together,
                ' so the highlighted button matches the active layer.
                If e.Y > -1 And e.Y < 20 Then
                    bDrawFirst = True
                    bDrawSecond = False
                End If
                If e.Y > 19 And e.Y < 40 Then
                    bDrawFirst = False
                    bDrawSecond = True
                End If

                If e.Y > 99 And e.Y < 120 Then WhatToDraw = MazeGodTileType.SolidWall
                If e.Y > 119 And e.Y < 140 Then WhatToDraw = MazeGodTileType.Illusion
                If e.Y > 139 And e.Y < 160 Then WhatToDraw = MazeGodTileType.Invisible
                If e.Y > 159 And e.Y < 180 Then WhatToDraw = MazeGodTileType.Shadow
                If e.Y > 179 And e.Y < 200 Then WhatToDraw = MazeGodTileType.StartLocation
                If e.Y > 199 And e.Y < 220 Then WhatToDraw = MazeGodTileType.Axe
                If e.Y > 219 And e.Y < 240 Then WhatToDraw = MazeGodTileType.Tree
                If e.Y > 239 And e.Y < 260 Then WhatToDraw = MazeGodTileType.Pick
                If e.Y > 259 And e.Y < 280 Then WhatToDraw = MazeGodTileType.Clay
                If e.Y > 279 And e.Y < 300 Then WhatToDraw = MazeGodTileType.Scythe
                If e.Y > 299 And e.Y < 320 Then WhatToDraw = MazeGodTileType.Vines
                If e.Y > 319 And e.Y < 340 Then WhatToDraw = MazeGodTileType.Chainsaw
                If e.Y > 339 And e.Y < 360 Then WhatToDraw = MazeGodTileType.Key1
                If e.Y > 359 And e.Y < 380 Then WhatToDraw = MazeGodTileType.Key2
                If e.Y > 379 And e.Y < 400 Then WhatToDraw = MazeGodTileType.Key3
                If e.Y > 399 And e.Y < 420 Then WhatToDraw = MazeGodTileType.Key4
                If e.Y > 419 And e.Y < 440 Then WhatToDraw = MazeGodTileType.Key5
                If e.Y > 439 And e.Y < 460 Then WhatToDraw = MazeGodTileType.Door1
                If e.Y > 459 And e.Y < 480 Then WhatToDraw = MazeGodTileType.Door2
                If e.Y > 479 And e.Y < 500 Then WhatToDraw = MazeGodTileType.Door3
                If e.Y > 499 And e.Y < 520 Then WhatToDraw = MazeGodTileType.Door4
                If e.Y > 519 And e.Y < 540 Then WhatToDraw = MazeGodTileType.Door5
                If e.Y > 539 And e.Y < 560 Then WhatToDraw = MazeGodTileType.Diamond
                If e.Y > 559 And e.Y < 580 Then WhatToDraw = MazeGodTileType.Candle
                If e.Y > 579 And e.Y < 600 Then WhatToDraw = MazeGodTileType.Boots
            End If

            ' The top strip is handled even while a pad is pending, and any click on it reloads
            ' every editor sheet.
            If e.Y < 20 And e.X < 700 And e.X > 400 Then
                Dim iCharChoice As Integer
                ' The top strip from x = 400 has 20-pixel cells. Cells 0 to 5 pick a character;
                ' later cells pick a background (index minus 6). Example: x = 530 gives 6.5 - 0.5
                ' = 6, which is background 0. The cell index is assigned directly as the enum
                ' value.
                iCharChoice = CInt(((e.X - 400) / 20) - 0.5)
                If iCharChoice < 6 Then
                    myCharacter = iCharChoice
                Else
                    myBackground = iCharChoice - 6
                End If

                ' LoadImages reloads all five editor sheets, not only the one whose file changed.
                LoadImages()
            End If

            ' The left palette at x < 100 holds the remaining tools, also in 20-pixel rows.
            If (e.X < 100 And Not (bTransFirstLaid)) Then
                If e.Y > 579 And e.Y < 600 Then WhatToDraw = MazeGodTileType.Cape
                If e.Y > 559 And e.Y < 580 Then WhatToDraw = MazeGodTileType.Hourglass
                If e.Y > 539 And e.Y < 560 Then WhatToDraw = MazeGodTileType.HalfPotion
                If e.Y > 519 And e.Y < 540 Then WhatToDraw = MazeGodTileType.Potion
                If e.Y > 499 And e.Y < 520 Then WhatToDraw = MazeGodTileType.VerticalPipe
                If e.Y > 479 And e.Y < 500 Then WhatToDraw = MazeGodTileType.HorizontalPipe
                If e.Y > 459 And e.Y < 480 Then WhatToDraw = MazeGodTileType.Electricity
                If e.Y > 439 And e.Y < 460 Then WhatToDraw = MazeGodTileType.ElecOn
                If e.Y > 419 And e.Y < 440 Then WhatToDraw = MazeGodTileType.ElecOff
                If e.Y > 399 And e.Y < 420 Then WhatToDraw = MazeGodTileType.Trap
                If e.Y > 379 And e.Y < 400 Then WhatToDraw = MazeGodTileType.Blade
                If e.Y > 359 And e.Y < 380 Then WhatToDraw = MazeGodTileType.Eye
                If e.Y > 339 And e.Y < 360 Then WhatToDraw = MazeGodTileType.MazeExit
                If e.Y > 319 And e.Y < 340 Then WhatToDraw = MazeGodTileType.Transporter1
                If e.Y > 299 And e.Y < 320 Then WhatToDraw = MazeGodTileType.Transporter2
                If e.Y > 279 And e.Y < 300 Then WhatToDraw = MazeGodTileType.Transporter3
            End If


        End If

    End Sub

    ''' <summary>
    ''' Pads are laid in two clicks. The first opens a new pair with Location2 set to (-1, -1) as a
    ''' "pending" marker. The second click completes it.
    ''' </summary>
    Private Function AddTransporterLink(ByVal x As Integer, ByVal y As Integer) As Boolean
        If bTransFirstLaid Then
            ' A second click on the first pad's own tile is refused, so a pair never links a tile
            ' to itself.
            If arrayTrans(iTransCount - 1).Location1.X = x And arrayTrans(iTransCount - 1).Location1.Y = y Then
                Return False
            End If

            ' Completing the pair clears the pending flag, which lets tool changes, right-click
            ' erasing and saving work again.
            bTransFirstLaid = False
            arrayTrans(iTransCount - 1).Location2 = New System.Drawing.Point(x, y)
        Else
            bTransFirstLaid = True
            ' Example: with 2 pairs, iTransCount becomes 3 and the new pair goes into slot 2.
            iTransCount += 1
            ' ReDim Preserve to iTransCount keeps one spare slot at the end of the array.
            ReDim Preserve arrayTrans(iTransCount)
            arrayTrans(iTransCount - 1) = New Trans
            arrayTrans(iTransCount - 1).Location1 = New System.Drawing.Point(x, y)
            arrayTrans(iTransCount - 1).Location2 = New System.Drawing.Point(-1, -1)
            ' Each channel is reduced with Mod 250, giving 0..249. Alpha is 0.
            arrayTrans(iTransCount - 1).Color = System.Drawing.Color.FromArgb(0, randomNumber.Next(0, maxRand) Mod 250, randomNumber.Next(0, maxRand) Mod 250, randomNumber.Next(0, maxRand) Mod 250)
        End If
        Return True
    End Function
    ''' <summary>
    ''' Pairs are only marked Dead, never removed, so every loop over iTransCount must check Dead.
    ''' </summary>
    Private Sub RemoveTransporterLink(ByVal x As Integer, ByVal y As Integer)

        Dim i As Integer
        For i = 0 To iTransCount - 1
            If arrayTrans(i).Dead Then Continue For
            ' The clicked tile may be either pad. The partner's tile is set to Empty on layer 2
            ' and the pair is marked dead; the caller then overwrites the clicked tile itself.
            If arrayTrans(i).Location1.X = x And arrayTrans(i).Location1.Y = y Then
                ' A pending pair has no second pad to erase, so the search stops there.
                If (arrayTrans(i).Location2.X = -1) Then
                    Exit For
                End If
                Map(arrayTrans(i).Location2.X, arrayTrans(i).Location2.Y).Level2Frame = MazeGodTileType.Empty
                arrayTrans(i).Dead = True
            End If
            If arrayTrans(i).Location2.X = x And arrayTrans(i).Location2.Y = y Then
                Map(arrayTrans(i).Location1.X, arrayTrans(i).Location1.Y).Level2Frame = MazeGodTileType.Empty
                arrayTrans(i).Dead = True
            End If

        Next i

    End Sub

    ''' <summary>
    ''' Splits the value into hundreds, tens and ones, drawn 28 pixels apart from 37-pixel cells.
    ''' Example: 123 draws 1, 2, 3. Values above 999 give hundreds above 9, which falls to the Case
    ''' Else rectangle.
    ''' </summary>
    Private Sub DrawNumbers(ByVal number As Integer, ByVal startPositionX As Integer, ByRef back As Surface)
        Dim ones, hundreds, tens As Integer
        Dim remaining As Integer = number
        hundreds = 0
        tens = 0
        ones = 0
        remaining = remaining - hundreds * 100
        ' Repeated subtraction: 123 leaves 23 with hundreds 1, then 3 with tens 2. A negative
        ' count skips both loops and its ones value falls to Case Else.
        Do While remaining > 99
            remaining -= 100
            hundreds += 1
        Loop
        Do While remaining > 9
            remaining -= 10
            tens += 1
        Loop
        ones = remaining
        Dim digitRect As Rectangle = GetRectForDigit(hundreds)
        ' Leading zeros are drawn, so 7 shows as 0, 0, 7.
        back.DrawFast(startPositionX, 0, ssNumbers.surfaceAnimation, digitRect, DrawFastFlags.DoNotWait Or DrawFastFlags.SourceColorKey)
        digitRect = GetRectForDigit(tens)
        back.DrawFast(startPositionX + 28, 0, ssNumbers.surfaceAnimation, digitRect, DrawFastFlags.DoNotWait Or DrawFastFlags.SourceColorKey)
        digitRect = GetRectForDigit(ones)
        back.DrawFast(startPositionX + 56, 0, ssNumbers.surfaceAnimation, digitRect, DrawFastFlags.DoNotWait Or DrawFastFlags.SourceColorKey)
    End Sub

    ''' <summary>
    ''' Digit cells are 37 pixels wide in the order 1 to 9, then 0 at x = 333.
    ''' </summary>
    Private Function GetRectForDigit(ByVal number As Integer) As Rectangle
        Select Case number
            Case 1
                Return New Rectangle(0, 0, 37, 37)
            Case 2
                Return New Rectangle(37, 0, 37, 37)
            Case 3
                Return New Rectangle(74, 0, 37, 37)
            Case 4
                Return New Rectangle(111, 0, 37, 37)
            Case 5
                Return New Rectangle(148, 0, 37, 37)
            Case 6
                Return New Rectangle(185, 0, 37, 37)
            Case 7
                Return New Rectangle(222, 0, 37, 37)
            Case 8
                Return New Rectangle(259, 0, 37, 37)
            Case 9
                Return New Rectangle(296, 0, 37, 37)
            Case 0
                Return New Rectangle(333, 0, 37, 37)
            Case Else
                ' Any value outside 0 to 9 gets the rectangle at 50,50.
                Return New Rectangle(50, 50, 37, 37)
        End Select
    End Function
End Class
