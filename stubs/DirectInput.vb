' Stand-in for Managed DirectX DirectInput (Microsoft.DirectX.DirectInput), which no registry
' serves and which needs Windows. The keyboard device listens to its window's KeyDown and KeyUp
' events and keeps which keys are held.
Namespace DirectInput

    Public Class SystemGuid
        Public Shared ReadOnly Keyboard As Guid = Guid.NewGuid()
    End Class

    <Flags()> Public Enum CooperativeLevelFlags
        NonExclusive = 1
        Foreground = 2
    End Enum

    ''' <summary>
    ''' The keys the game reads, matched to the window's Keys.
    ''' </summary>
    Public Enum Key
        UpArrow = Keys.Up
        DownArrow = Keys.Down
        LeftArrow = Keys.Left
        RightArrow = Keys.Right
        [Return] = Keys.Return
        F1 = Keys.F1
        F2 = Keys.F2
        F4 = Keys.F4
        F5 = Keys.F5
        F8 = Keys.F8
        F9 = Keys.F9
    End Enum

    Public Class InputException
        Inherits Exception
    End Class

    Public Class KeyboardState
        Private ReadOnly held As HashSet(Of Keys)

        Friend Sub New(ByVal held As HashSet(Of Keys))
            Me.held = held
        End Sub

        Default Public ReadOnly Property Item(ByVal key As Key) As Boolean
            Get
                Return held.Contains(CType(key, Keys))
            End Get
        End Property
    End Class

    Public Class Device
        Implements IDisposable

        Private ReadOnly held As New HashSet(Of Keys)
        Private window As Control

        Public Sub New(ByVal deviceGuid As Guid)
        End Sub

        ''' <summary>
        ''' Foreground access: keys held when the window loses focus count as released.
        ''' </summary>
        Public Sub SetCooperativeLevel(ByVal window As Control, ByVal flags As CooperativeLevelFlags)
            Me.window = window
            AddHandler window.KeyDown, AddressOf KeyDown
            AddHandler window.KeyUp, AddressOf KeyUp
            AddHandler window.LostFocus, AddressOf LostFocus
        End Sub

        Private Sub KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
            held.Add(e.KeyCode)
        End Sub

        Private Sub KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs)
            held.Remove(e.KeyCode)
        End Sub

        Private Sub LostFocus(ByVal sender As Object, ByVal e As EventArgs)
            held.Clear()
        End Sub

        Public Sub Acquire()
        End Sub

        Public Sub Unacquire()
        End Sub

        Public Function GetCurrentKeyboardState() As KeyboardState
            Return New KeyboardState(New HashSet(Of Keys)(held))
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If window Is Nothing Then Exit Sub
            RemoveHandler window.KeyDown, AddressOf KeyDown
            RemoveHandler window.KeyUp, AddressOf KeyUp
            RemoveHandler window.LostFocus, AddressOf LostFocus
        End Sub
    End Class

End Namespace
