' Stand-in for Managed DirectX DirectDraw (Microsoft.DirectX.DirectDraw), which no registry serves
' and which needs Windows. It does the drawing with GDI+ (System.Drawing) in the game's Windows
' Forms window: the primary surface is the window, every other surface a bitmap.
Namespace DirectDraw

    Public Enum CooperativeLevelFlags
        FullscreenExclusive = 1
    End Enum

    <Flags()> Public Enum DrawFastFlags
        DoNotWait = 1
        SourceColorKey = 2
    End Enum

    Public Enum FlipFlags
        Wait = 1
    End Enum

    Public Enum ColorKeyFlags
        SourceDraw = 1
    End Enum

    ''' <summary>
    ''' An empty colour key: the stand-in keys out black.
    ''' </summary>
    Public Class ColorKey
    End Class

    Public Class Clipper
    End Class

    Public Class SurfaceCaps
        Public PrimarySurface As Boolean
        Public Flip As Boolean
        Public Complex As Boolean
        Public BackBuffer As Boolean
    End Class

    Public Class SurfaceDescription
        Public SurfaceCaps As New SurfaceCaps
        Public BackBufferCount As Integer

        Public Sub Clear()
            SurfaceCaps = New SurfaceCaps
            BackBufferCount = 0
        End Sub
    End Class

    Public Class Device
        Friend Window As Control
        Friend Mode As Size

        Public Sub SetCooperativeLevel(ByVal window As Control, ByVal flags As CooperativeLevelFlags)
            Me.Window = window
        End Sub

        ''' <summary>
        ''' The window covers the screen from 0,0 at the mode's size, so window and screen
        ''' coordinates agree. Loading scales a form to the system font, so the size is set then.
        ''' </summary>
        Public Sub SetDisplayMode(ByVal width As Integer, ByVal height As Integer, ByVal bitsPerPixel As Integer, ByVal refreshRate As Integer, ByVal standardVgaMode As Boolean)
            Mode = New Size(width, height)
            Dim form As Form = CType(Window, Form)
            form.StartPosition = FormStartPosition.Manual
            AddHandler form.Load, Sub() form.Bounds = New Rectangle(Point.Empty, Mode)
        End Sub

        Public Function TestCooperativeLevel() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Bitmaps are never lost, so there is nothing to restore.
        ''' </summary>
        Public Sub RestoreAllSurfaces()
        End Sub
    End Class

    Public Class Surface
        Implements IDisposable

        Public ForeColor As Color = Color.White
        Public DrawWidth As Integer = 1
        Private window As Control
        Private backBuffer As Surface
        Private image As Bitmap
        Private keyed As Bitmap
        Private canvas As Graphics

        ''' <summary>
        ''' The primary surface: the window, with a back buffer of the display mode's size.
        ''' </summary>
        Public Sub New(ByVal description As SurfaceDescription, ByVal device As Device)
            window = device.Window
            backBuffer = New Surface(New Bitmap(device.Mode.Width, device.Mode.Height, PixelFormat.Format32bppPArgb))
        End Sub

        ''' <summary>
        ''' A surface holding a bitmap file, read through System.IO so that MONO_IOMAP maps the
        ''' game's backslash paths.
        ''' </summary>
        Public Sub New(ByVal fileName As String, ByVal description As SurfaceDescription, ByVal device As Device)
            Using stream As New MemoryStream(File.ReadAllBytes(fileName)), loaded As New Bitmap(stream)
                image = Copy(loaded, Nothing)
            End Using
        End Sub

        Private Sub New(ByVal image As Bitmap)
            Me.image = image
            canvas = Graphics.FromImage(image)
        End Sub

        ''' <summary>
        ''' Copies a bitmap to 32bppPArgb, which GDI+ draws fastest.
        ''' </summary>
        Private Shared Function Copy(ByVal source As Bitmap, ByVal attributes As ImageAttributes) As Bitmap
            Dim result As New Bitmap(source.Width, source.Height, PixelFormat.Format32bppPArgb)
            Using g As Graphics = Graphics.FromImage(result)
                g.DrawImage(source, New Rectangle(0, 0, source.Width, source.Height), 0, 0, source.Width, source.Height, GraphicsUnit.Pixel, attributes)
            End Using
            Return result
        End Function

        Public Function GetAttachedSurface(ByVal caps As SurfaceCaps) As Surface
            Return backBuffer
        End Function

        ''' <summary>
        ''' Keys the sheet once: a copy with the key colour transparent serves every keyed draw.
        ''' </summary>
        Public Sub SetColorKey(ByVal flags As ColorKeyFlags, ByVal key As ColorKey)
            Using attributes As New ImageAttributes
                attributes.SetColorKey(Color.Black, Color.Black)
                keyed = Copy(image, attributes)
            End Using
        End Sub

        Public Sub ColorFill(ByVal color As Integer)
            If canvas IsNot Nothing Then canvas.Clear(Drawing.Color.FromArgb(255, Drawing.Color.FromArgb(color)))
        End Sub

        Public Sub DrawFast(ByVal x As Integer, ByVal y As Integer, ByVal source As Surface, ByVal sourceRectangle As Rectangle, ByVal flags As DrawFastFlags)
            Dim sheet As Bitmap = source.image
            If (flags And DrawFastFlags.SourceColorKey) <> 0 AndAlso source.keyed IsNot Nothing Then sheet = source.keyed
            canvas.DrawImage(sheet, New Rectangle(x, y, sourceRectangle.Width, sourceRectangle.Height), sourceRectangle, GraphicsUnit.Pixel)
        End Sub

        ''' <summary>
        ''' Draws in ForeColor; like DirectDraw, it ignores the colour's alpha.
        ''' </summary>
        Public Sub DrawText(ByVal x As Integer, ByVal y As Integer, ByVal text As String, ByVal doNotWait As Boolean)
            Using brush As New SolidBrush(Color.FromArgb(255, ForeColor))
                canvas.DrawString(text, SystemFonts.DefaultFont, brush, x, y)
            End Using
        End Sub

        Public Sub DrawLine(ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer)
            Using pen As New Pen(Color.FromArgb(255, ForeColor), DrawWidth)
                canvas.DrawLine(pen, x1, y1, x2, y2)
            End Using
        End Sub

        ''' <summary>
        ''' Shows the back buffer in the window; a closed window shows nothing.
        ''' </summary>
        Public Sub Flip(ByVal surface As Surface, ByVal flags As FlipFlags)
            If window.IsDisposed OrElse Not window.Visible Then Exit Sub
            Using g As Graphics = window.CreateGraphics()
                g.DrawImageUnscaled(surface.image, 0, 0)
            End Using
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If canvas IsNot Nothing Then canvas.Dispose()
            If keyed IsNot Nothing Then keyed.Dispose()
            image.Dispose()
        End Sub
    End Class

End Namespace
