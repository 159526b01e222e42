Imports System.Reflection
Imports System.Runtime.ExceptionServices
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Plays the real game. Its constructor runs the game loop until the form closes, so a script
''' thread plays it through the window's own key and mouse events, run inside the loop's DoEvents
''' by Invoke, and closes the form when done.
''' </summary>
Friend Class Game
    Private Const Hidden As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
    Public ReadOnly Form As MazeGod_Main

    ''' <summary>
    ''' The game reads its pictures from beside the running exe, here the test host.
    ''' </summary>
    Shared Sub New()
        For Each picture As String In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*.bmp")
            File.Copy(picture, Path.Combine(Application.StartupPath, Path.GetFileName(picture)), True)
        Next
    End Sub

    Private Sub New(ByVal form As MazeGod_Main)
        Me.Form = form
    End Sub

    Public Shared Sub Play(ByVal script As Action(Of Game))
        Dim failure As Exception = Nothing
        Dim player As Thread = Nothing
        Dim starter As New System.Windows.Forms.Timer With {.Interval = 1}
        AddHandler starter.Tick,
            Sub()
                starter.Stop()
                Dim g As New Game(Application.OpenForms.OfType(Of MazeGod_Main)().Single(Function(f) Not f.IsDisposed))
                player = New Thread(Sub() failure = g.Perform(script))
                player.IsBackground = True
                player.Start()
            End Sub
        starter.Start()
        Dim unused As New MazeGod_Main()
        starter.Dispose()
        Assert.True(player IsNot Nothing, "The game loop never ran.")
        Assert.True(player.Join(TimeSpan.FromSeconds(10)), "The script outlived the game.")
        If failure IsNot Nothing Then ExceptionDispatchInfo.Capture(failure).Throw()
    End Sub

    ''' <summary>
    ''' Runs the script, then closes the game if the script left it open.
    ''' </summary>
    Private Function Perform(ByVal script As Action(Of Game)) As Exception
        Try
            script(Me)
            Return Nothing
        Catch ex As Exception
            Return ex
        Finally
            Try
                If Not Closed Then Run(AddressOf Form.Close)
            Catch ex As Exception When Closed
            End Try
        End Try
    End Function

    Public ReadOnly Property Closed() As Boolean
        Get
            Return Form.IsDisposed
        End Get
    End Property

    Public Sub Run(ByVal action As Action)
        Form.Invoke(action)
    End Sub

    Public Function Run(Of T)(ByVal query As Func(Of T)) As T
        Return CType(Form.Invoke(query), T)
    End Function

    ''' <summary>
    ''' Reads one of the form's own fields. Reads stay on this thread: a stream of Invokes would
    ''' keep the loop inside DoEvents.
    ''' </summary>
    Public Function Field(Of T)(ByVal name As String) As T
        Return CType(GetType(MazeGod_Main).GetField(name, Hidden).GetValue(Form), T)
    End Function

    Public Sub SetField(ByVal name As String, ByVal value As Object)
        Run(Sub() GetType(MazeGod_Main).GetField(name, Hidden).SetValue(Form, value))
    End Sub

    Public Function Invoke(Of T)(ByVal name As String, ByVal ParamArray args() As Object) As T
        Return Run(Function() CType(GetType(MazeGod_Main).GetMethod(name, Hidden Or BindingFlags.Public).Invoke(Form, args), T))
    End Function

    Public ReadOnly Property Hero() As MazeGod_Hero
        Get
            Return Field(Of MazeGod_Hero)("myHero")
        End Get
    End Property

    Public ReadOnly Property Map() As MazeGodTile(,)
        Get
            Return Field(Of MazeGodTile(,))("Map")
        End Get
    End Property

    Public ReadOnly Property Message() As String
        Get
            Return Field(Of String)("strCurrentMessage")
        End Get
    End Property

    ''' <summary>
    ''' Every tile Empty on both layers and idle, so a test lays out only what it needs.
    ''' </summary>
    Public Sub ClearMap()
        Run(Sub()
                Dim tiles As MazeGodTile(,) = Map
                For x As Integer = 0 To tiles.GetUpperBound(0)
                    For y As Integer = 0 To tiles.GetUpperBound(1)
                        tiles(x, y) = New MazeGodTile With {.Level1Frame = MazeGodTileType.Empty, .Level2Frame = MazeGodTileType.Empty}
                    Next
                Next
            End Sub)
    End Sub

    ''' <summary>
    ''' Puts a tile on layer 2 with its tick state.
    ''' </summary>
    Public Sub Lay(ByVal x As Integer, ByVal y As Integer, ByVal type As MazeGodTileType, Optional ByVal tickStart As Integer = 0)
        Run(Sub()
                Map(x, y).Level2Frame = type
                Map(x, y).Level2FrameTickStart = tickStart
            End Sub)
    End Sub

    Public Function CanMove(ByVal x As Integer, ByVal y As Integer, Optional ByVal north As Boolean = False, Optional ByVal east As Boolean = False) As Boolean
        Return Run(Function() CBool(Form.CanMove(x, y, north, False, east, False)))
    End Function

    Private Sub Raise(ByVal handler As String, ByVal args As EventArgs)
        Run(Sub() GetType(Control).GetMethod(handler, Hidden).Invoke(Form, New Object() {args}))
    End Sub

    ''' <summary>
    ''' Waits until the loop has drawn two more frames, so it has read the keyboard since.
    ''' </summary>
    Public Sub NextFrame()
        For n As Integer = 1 To 2
            Dim seen As Single = Field(Of Single)("fpsCount")
            WaitFor(Function() Field(Of Single)("fpsCount") <> seen)
        Next
    End Sub

    Public Sub WaitFor(ByVal condition As Func(Of Boolean))
        Dim deadline As Date = Date.Now.AddSeconds(10)
        Do Until Closed OrElse condition()
            If Date.Now > deadline Then Throw New TimeoutException("The game never reached the expected state.")
            Thread.Sleep(10)
        Loop
    End Sub

    ''' <summary>
    ''' Holds a key until the game shows the expected state, then lets it go.
    ''' </summary>
    Public Sub Hold(ByVal key As Keys, ByVal until As Func(Of Boolean))
        Raise("OnKeyDown", New KeyEventArgs(key))
        WaitFor(until)
        If Not Closed Then Raise("OnKeyUp", New KeyEventArgs(key))
    End Sub

    ''' <summary>
    ''' Holds a key for two frames.
    ''' </summary>
    Public Sub Tap(ByVal key As Keys)
        Hold(key, Function()
                      NextFrame()
                      Return True
                  End Function)
    End Sub

    Public Sub Type(ByVal text As String)
        For Each c As Char In text
            Raise("OnKeyPress", New KeyPressEventArgs(c))
        Next
    End Sub

    Public Sub Click(ByVal x As Integer, ByVal y As Integer, Optional ByVal button As MouseButtons = MouseButtons.Left)
        Raise("OnMouseDown", New MouseEventArgs(button, 1, x, y, 0))
    End Sub

    ''' <summary>
    ''' Down and Enter on the menu, as a player opens the editor.
    ''' </summary>
    Public Sub OpenEditor()
        Hold(Keys.Down, Function() Field(Of Integer)("iMenuOption") = 2)
        Hold(Keys.Return, Function() Field(Of MazeGodOverallState)("GodState") = MazeGodOverallState.InEditor)
        NextFrame()
    End Sub
End Class
