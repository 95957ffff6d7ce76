Imports System.Drawing.Drawing2D
Imports VBGraphics2.Scenegraph

Namespace Visuals

''' <summary>
''' Base of the visuals that the pages use: paint draws through rc.transform the way SGVisual.paint
''' does, lets the visual draw in its own coordinates, and puts the Graphics transform back.
''' </summary>
Public MustInherit Class SGVShape
    Inherits SGVisual

    Public Overrides Sub paint(ByRef g As Graphics, ByRef rc As RenderContext)
        Dim saveTransform As Matrix = g.Transform
        g.Transform = rc.transform
        draw(g)
        g.Transform = saveTransform
    End Sub

    Protected MustOverride Sub draw(ByVal g As Graphics)

End Class

''' <summary>
''' A section's frame.
''' </summary>
Public Class SGVRectangle
    Inherits SGVShape

    Private bounds As Rectangle

    Public Sub New(ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer)
        bounds = New Rectangle(x, y, w, h)
    End Sub

    Protected Overrides Sub draw(ByVal g As Graphics)
        g.DrawRectangle(Pens.Black, bounds)
    End Sub

End Class

Public Class SGVLine
    Inherits SGVShape

    Public pen As Pen = Pens.Black
    Private p1, p2 As Point

    Public Sub New(ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer)
        p1 = New Point(x1, y1)
        p2 = New Point(x2, y2)
    End Sub

    Protected Overrides Sub draw(ByVal g As Graphics)
        g.DrawLine(pen, p1, p2)
    End Sub

End Class

Public Class SGVLinePath
    Inherits SGVShape

    Public pen As Pen = Pens.Black
    Private points() As Point

    Public Sub New(ByVal points() As Point)
        Me.points = points
    End Sub

    Protected Overrides Sub draw(ByVal g As Graphics)
        g.DrawLines(pen, points)
    End Sub

End Class

''' <summary>
''' A label whose top left corner is at (x, y).
''' </summary>
Public Class SGVString
    Inherits SGVShape

    Private text As String
    Private x, y As Single

    Public Sub New(ByVal text As String, ByVal x As Single, ByVal y As Single)
        Me.text = text
        Me.x = x
        Me.y = y
    End Sub

    Protected Overrides Sub draw(ByVal g As Graphics)
        g.DrawString(text, SystemFonts.DefaultFont, Brushes.Black, x, y)
    End Sub

End Class

''' <summary>
''' Outlined in its color; with filled set, filled with its brush where one is set and otherwise
''' with its color.
''' </summary>
Public Class SGVEllipse
    Inherits SGVShape

    Public color As Color = Color.Black
    Public brush As Brush
    Public filled As Boolean
    Private bounds As Rectangle

    Public Sub New(ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer)
        bounds = New Rectangle(x, y, w, h)
    End Sub

    Protected Overrides Sub draw(ByVal g As Graphics)
        If Not filled Then
            Using pen As New Pen(color)
                g.DrawEllipse(pen, bounds)
            End Using
        ElseIf brush Is Nothing Then
            Using fill As New SolidBrush(color)
                g.FillEllipse(fill, bounds)
            End Using
        Else
            g.FillEllipse(brush, bounds)
        End If
    End Sub

End Class

''' <summary>
''' Part of the ellipse in (x, y, w, h), from startAngle clockwise through sweepAngle degrees, drawn
''' with its pen where one is set and otherwise in its color.
''' </summary>
Public Class SGVArc
    Inherits SGVShape

    Public color As Color = Color.Black
    Public pen As Pen
    Private startAngle, sweepAngle As Single
    Private bounds As Rectangle

    Public Sub New(ByVal startAngle As Single, ByVal sweepAngle As Single, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer)
        Me.startAngle = startAngle
        Me.sweepAngle = sweepAngle
        bounds = New Rectangle(x, y, w, h)
    End Sub

    Protected Overrides Sub draw(ByVal g As Graphics)
        If pen Is Nothing Then
            Using colorPen As New Pen(color)
                g.DrawArc(colorPen, bounds, startAngle, sweepAngle)
            End Using
        Else
            g.DrawArc(pen, bounds, startAngle, sweepAngle)
        End If
    End Sub

End Class

''' <summary>
''' A cardinal spline through four points, drawn in its color.
''' </summary>
Public Class SGVSpline
    Inherits SGVShape

    Public color As Color = Color.Black
    Private points() As Point

    Public Sub New()
        Me.New(New Point(30, 150), New Point(120, 205), New Point(220, 120), New Point(330, 190))
    End Sub

    Public Sub New(ByVal p1 As Point, ByVal p2 As Point, ByVal p3 As Point, ByVal p4 As Point)
        points = New Point() {p1, p2, p3, p4}
    End Sub

    Protected Overrides Sub draw(ByVal g As Graphics)
        Using pen As New Pen(color)
            g.DrawCurve(pen, points)
        End Using
    End Sub

End Class

''' <summary>
''' A Bezier curve whose two control points swing up and down, one step at a time, on its own
''' Animator. It is drawn 6 units wide with its brush.
''' </summary>
Public Class SGVAnimatedBezier
    Inherits SGVShape

    Public brush As Brush = New SolidBrush(Color.DarkBlue)
    Private phase As Double

    Public Sub New()
        animator = New Animator(Me)
    End Sub

    Public Overrides Sub stepIt()
        phase += 0.3
    End Sub

    Protected Overrides Sub draw(ByVal g As Graphics)
        Dim swing As Single = CSng(90 * Math.Sin(phase))
        Using pen As New Pen(brush, 6)
            g.DrawBezier(pen, 0, 100, 110, 100 - swing, 220, 100 + swing, 330, 100)
        End Using
    End Sub

End Class

''' <summary>
''' The Text page: lines of text in several fonts, sizes and styles.
''' </summary>
Public Class SGVDemoText
    Inherits SGVShape

    Protected Overrides Sub draw(ByVal g As Graphics)
        Dim fonts() As Font = {New Font(FontFamily.GenericSansSerif, 10), New Font(FontFamily.GenericSerif, 16, FontStyle.Italic), _
            New Font(FontFamily.GenericMonospace, 14, FontStyle.Bold), New Font(FontFamily.GenericSansSerif, 24, FontStyle.Bold Or FontStyle.Underline), _
            New Font(FontFamily.GenericSerif, 28, FontStyle.Strikeout)}
        Dim y As Single = 10
        For Each f As Font In fonts
            g.DrawString(f.FontFamily.Name & ", " & f.SizeInPoints & " points, " & f.Style.ToString(), f, Brushes.Black, 10, y)
            y += f.GetHeight(g) + 10
            f.Dispose()
        Next
    End Sub

End Class

''' <summary>
''' The Images page: the program's image (a blank placeholder, embedded as placeholder.png) drawn at
''' its size, scaled to twice its size, and rotated by 30 degrees.
''' </summary>
Public Class SGVDemoImages
    Inherits SGVShape

    Private Shared image As Image = New Bitmap(GetType(SGVDemoImages).Assembly.GetManifestResourceStream("VBGraphics2.placeholder.png"))

    Protected Overrides Sub draw(ByVal g As Graphics)
        g.DrawImage(image, 20, 20, image.Width, image.Height)
        g.DrawImage(image, 180, 20, image.Width * 2, image.Height * 2)
        g.TranslateTransform(520, 200)
        g.RotateTransform(30)
        g.DrawImage(image, 0, 0, image.Width, image.Height)
    End Sub

End Class

End Namespace
