Imports System.Threading
Imports VBGraphics2.Scenegraph

Public Class DBPanel

    ''' <summary>
    ''' Off-screen bitmap that each frame is drawn into. It is rebuilt whenever the panel is
    ''' resized.
    ''' </summary>
    Private backBuffer As Bitmap
    Private backBufferGraphics As Graphics
    Private framesPerSecond As Integer
    Private paintInterval As Integer
    Private paintThread As Thread
    Public rc As RenderContext

    Public Property root As SGNode

    ''' <summary>
    ''' Paints framesPerSecond frames a second, one every paintInterval milliseconds.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        framesPerSecond = 25
        paintInterval = 1000 \ framesPerSecond
        AddHandler SizeChanged, AddressOf DBPanel_SizeChanged
        AddHandler Paint, AddressOf DBPanel_Paint
    End Sub

    ''' <summary>
    ''' Starts the background thread that runs paintControl.
    ''' </summary>
    Public Sub startThread()
        paintThread = New Thread(AddressOf paintControl)
        paintThread.IsBackground = True
        paintThread.Start()
    End Sub

    Public Sub stopThread()
        paintThread.Abort()
        paintThread = Nothing
    End Sub

    ''' <summary>
    ''' Runs forever, painting one frame per pass, and sleeps what is left of paintInterval. For
    ''' example, with paintInterval at 40 and a frame taking 15 ms, it sleeps 25 ms.
    ''' </summary>
    Public Sub paintControl()
        Dim stTime, elapsed, interval As Long
        Do
            stTime = DateTime.Now.Ticks
            ' The lock on Me is shared with DBPanel_Paint and DBPanel_SizeChanged, so a frame, a
            ' Paint-event clear and a buffer swap never use backBufferGraphics at the same time.
            System.Threading.Monitor.Enter(Me)
            Try
                PaintIt()
            Finally
                System.Threading.Monitor.Exit(Me)
            End Try

            elapsed = (DateTime.Now.Ticks - stTime) / TimeSpan.TicksPerMillisecond
            interval = paintInterval - elapsed
            If interval > 1 Then
                Thread.Sleep(interval)
            End If
        Loop
    End Sub


    ''' <summary>
    ''' Draws the frame into backBuffer and then copies it to the screen in one DrawImage call.
    ''' This needs root set and the buffer already built by a size change.
    ''' </summary>
    Public Sub PaintIt()
        Dim g As Graphics = CreateGraphics()
        Dim wheat As New SolidBrush(Color.Wheat)
        backBufferGraphics.FillRectangle(wheat, 0, 0, Width, Height)
        root.paint(backBufferGraphics, New RenderContext)
        g.DrawImage(backBuffer, 0, 0)
        wheat.Dispose()
        g.Dispose()
    End Sub


    Private Sub DBPanel_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Sized to the current panel and made compatible with the screen's Graphics. The swap
        ' holds the lock on Me, so a frame never draws into a buffer being replaced; the old
        ' buffer is then disposed.
        Dim oldBuffer As Bitmap = backBuffer
        Dim oldBufferGraphics As Graphics = backBufferGraphics
        Dim screen As Graphics = CreateGraphics()
        System.Threading.Monitor.Enter(Me)
        Try
            backBuffer = New Bitmap(Width, Height, screen)
            backBufferGraphics = Graphics.FromImage(backBuffer)
        Finally
            System.Threading.Monitor.Exit(Me)
        End Try
        screen.Dispose()
        If Not oldBuffer Is Nothing Then
            oldBufferGraphics.Dispose()
            oldBuffer.Dispose()
        End If
    End Sub

    Private Sub DBPanel_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs)

        System.Threading.Monitor.Enter(Me)
        e.Graphics.Clear(BackColor)
        backBufferGraphics.Clear(BackColor)
        System.Threading.Monitor.Exit(Me)

    End Sub

End Class
