Imports System.Drawing.Drawing2D

Imports VBGraphics2.Scenegraph
Imports VBGraphics2.Visuals

Namespace TabPages

Public Class Arcs
    ''' <summary>
    ''' Builds a page of four 350 by 220 framed sections in a two-by-two grid: 5 plus 350 plus a 5
    ''' gap puts the second column at x 360, and 5 plus 220 plus 5 puts the second row at y 230.
    ''' </summary>
    Public Shared Function createPage() As SGNode
        Dim page As New SGNode
        page.addChild(createBezierSection)
        page.addChild(createEllipsesSection)
        page.addChild(createSplineSection)
        page.addChild(createArcsSection)
        createPage = page
    End Function

    Private Shared Function createBezierSection() As SGNode
        Dim section As SGNode = New SGNode(New SGVRectangle(0, 0, 350, 220))
        section.transform.Translate(5, 5)
        Dim temp As SGVAnimatedBezier = New SGVAnimatedBezier
        Dim result As SGNode = New SGNode(temp)
        ' Both Bezier nodes translate by (10,10) inside the section, so the two curves share the
        ' same origin, (15,15) on the page.
        result.transform.Translate(10, 10)
        section.addChild(result)
        temp = New SGVAnimatedBezier
        ' Alpha 100 of 255 makes the second curve translucent, so the first stays visible beneath
        ' it.
        temp.brush = New SolidBrush(Color.FromArgb(100, Color.Crimson))
        ' Sets a 600 millisecond sleep between steps for this curve only; the visual must already
        ' hold an animator, or this line fails on Nothing.
        temp.animator.sleepTime = 600
        result = New SGNode(temp)
        result.transform.Translate(10, 10)
        section.addChild(result)
        createBezierSection = section
    End Function

    Private Shared Function createSplineSection() As SGNode
        Dim section As SGNode = New SGNode(New SGVRectangle(0, 0, 350, 220))
        section.transform.Translate(360, 5)
        ' Spline points are in section coordinates, so this first spline's start (10,10) lands at
        ' (370,15) on the page.
        Dim temp As SGVSpline = New SGVSpline(New Point(10, 10), New Point(65, 55), New Point(100, 35), New Point(135, 135))
        temp.color = Color.Red
        section.addChild(New SGNode(temp))
        temp = New SGVSpline(New Point(22, 58), New Point(112, 7), New Point(150, 88), New Point(222, 87))
        temp.color = Color.Blue
        section.addChild(New SGNode(temp))
        ' Built with the parameterless constructor, with only its color set.
        temp = New SGVSpline
        temp.color = Color.Yellow
        section.addChild(New SGNode(temp))
        createSplineSection = section
    End Function

    Private Shared Function createEllipsesSection() As SGNode
        Dim section As SGNode = New SGNode(New SGVRectangle(0, 0, 350, 220))
        section.transform.Translate(5, 230)
        Dim temp As SGVEllipse
        temp = New SGVEllipse(10, 10, 30, 70)
        temp.color = Color.Red
        section.addChild(New SGNode(temp))
        temp = New SGVEllipse(50, 80, 40, 40)
        temp.color = Color.Blue
        section.addChild(New SGNode(temp))
        temp = New SGVEllipse(200, 160, 70, 30)
        temp.color = Color.Maroon
        temp.filled = True
        section.addChild(New SGNode(temp))
        temp = New SGVEllipse(180, 40, 40, 100)
        temp.color = Color.Blue
        section.addChild(New SGNode(temp))
        temp = New SGVEllipse(300, 60, 20, 30)
        temp.color = Color.Crimson
        temp.filled = True
        section.addChild(New SGNode(temp))
        ' Added last, so it paints over the five ellipses before it; alpha 200 lets them show
        ' through slightly.
        temp = New SGVEllipse(120, 60, 150, 120)
        temp.brush = New SolidBrush(Color.FromArgb(200, Color.Green))
        temp.filled = True
        section.addChild(New SGNode(temp))
        createEllipsesSection = section
    End Function

    Private Shared Function createArcsSection() As SGNode
        Dim section As SGNode = New SGNode(New SGVRectangle(0, 0, 350, 220))
        section.transform.Translate(360, 230)
        Dim temp As SGVArc
        temp = New SGVArc(45.0, 270.0, 5, 5, 80, 80)
        temp.color = Color.Maroon
        section.addChild(New SGNode(temp))
        temp = New SGVArc(45.0, 135.0, 5, 56, 145, 80)
        ' The first arc sets only a color, while the other three each get a Pen whose width, 3, 5
        ' and 4, differs.
        temp.pen = New Pen(Color.Green, 3.0)
        section.addChild(New SGNode(temp))
        temp = New SGVArc(80, 80.0, 205, 35, 80, 120)
        temp.pen = New Pen(Color.Purple, 5.0)
        section.addChild(New SGNode(temp))
        temp = New SGVArc(10, 225.0, 75, 95, 180, 80)
        temp.pen = New Pen(Color.Chartreuse, 4.0)
        section.addChild(New SGNode(temp))
        createArcsSection = section
    End Function
End Class

End Namespace
