Imports System.Drawing.Drawing2D

Imports VBGraphics2.Scenegraph
Imports VBGraphics2.Visuals

Namespace TabPages

Public Class Lines
    ''' <summary>
    ''' Uses the same two-by-two grid as the Arcs page: sections translated to (5,5), (360,5),
    ''' (5,230) and (360,230).
    ''' </summary>
    Public Shared Function createPage() As SGNode
        Dim page As New SGNode
        page.addChild(createDashSection)
        page.addChild(createCapSection)
        page.addChild(createJoinSection)
        page.addChild(createEmptySection)
        createPage = page
    End Function

    Private Shared Function createDashSection() As SGNode
        Dim section As SGNode = New SGNode(New SGVRectangle(0, 0, 350, 220))
        section.transform.Translate(5, 5)
        Dim temp As SGVLine
        Dim linePen As Pen

        ' Five 2-unit black lines, one per DashStyle, run from x 5 to 345 inside the 350-wide
        ' section and sit 10 units apart, from y 10 to y 50.
        temp = New SGVLine(5, 10, 345, 10)
        ' A new Pen is built for each line, so no two lines share a Pen object.
        linePen = New Pen(Color.Black, 2)
        linePen.DashStyle = DashStyle.Dash
        temp.pen = linePen
        section.addChild(New SGNode(temp))
        temp = New SGVLine(5, 20, 345, 20)
        linePen = New Pen(Color.Black, 2)
        linePen.DashStyle = DashStyle.DashDot
        temp.pen = linePen
        section.addChild(New SGNode(temp))
        temp = New SGVLine(5, 30, 345, 30)
        linePen = New Pen(Color.Black, 2)
        linePen.DashStyle = DashStyle.DashDotDot
        temp.pen = linePen
        section.addChild(New SGNode(temp))
        temp = New SGVLine(5, 40, 345, 40)
        linePen = New Pen(Color.Black, 2)
        linePen.DashStyle = DashStyle.Dot
        temp.pen = linePen
        section.addChild(New SGNode(temp))
        temp = New SGVLine(5, 50, 345, 50)
        linePen = New Pen(Color.Black, 2)
        linePen.DashStyle = DashStyle.Solid
        temp.pen = linePen
        section.addChild(New SGNode(temp))
        createDashSection = section
    End Function

    ''' <summary>
    ''' A 20-unit pen makes each cap shape visible; lines repeat every 30 units from y 20 to 140,
    ''' all spanning x 80 to 300.
    ''' </summary>
    Private Shared Function createCapSection() As SGNode
        Dim section As SGNode = New SGNode(New SGVRectangle(0, 0, 350, 220))
        section.transform.Translate(360, 5)
        Dim temp As SGVLine
        Dim linePen As Pen

        temp = New SGVLine(80, 20, 300, 20)
        linePen = New Pen(Color.Black, 20)
        linePen.StartCap = LineCap.Triangle
        linePen.EndCap = LineCap.Triangle
        temp.pen = linePen
        section.addChild(New SGNode(temp))
        ' Each label sits at x 5, left of the line start at 80, and 10 units above its line's y,
        ' here 10 against 20.
        section.addChild(New SGNode(New SGVString("Triangle", 5, 10)))

        temp = New SGVLine(80, 50, 300, 50)
        linePen = New Pen(Color.Black, 20)
        linePen.StartCap = LineCap.Round
        linePen.EndCap = LineCap.Round
        temp.pen = linePen
        section.addChild(New SGNode(temp))
        section.addChild(New SGNode(New SGVString("Round", 5, 40)))

        temp = New SGVLine(80, 80, 300, 80)
        linePen = New Pen(Color.Black, 20)
        ' Flat caps stop exactly at x 80 and 300; Round and Square extend half the pen width, 10
        ' units, past each end.
        linePen.StartCap = LineCap.Flat
        linePen.EndCap = LineCap.Flat
        temp.pen = linePen
        section.addChild(New SGNode(temp))
        section.addChild(New SGNode(New SGVString("Flat", 5, 70)))

        temp = New SGVLine(80, 110, 300, 110)
        linePen = New Pen(Color.Black, 20)
        linePen.StartCap = LineCap.Square
        linePen.EndCap = LineCap.Square
        temp.pen = linePen
        section.addChild(New SGNode(temp))
        section.addChild(New SGNode(New SGVString("Square", 5, 100)))

        temp = New SGVLine(80, 140, 300, 140)
        linePen = New Pen(Color.Black, 20)
        linePen.StartCap = LineCap.ArrowAnchor
        linePen.EndCap = LineCap.ArrowAnchor
        temp.pen = linePen
        section.addChild(New SGNode(temp))
        section.addChild(New SGNode(New SGVString("Arrow", 5, 130)))
        createCapSection = section
    End Function

    ''' <summary>
    ''' Three two-segment paths each bend through a right angle, so the pen's LineJoin shapes the
    ''' corner, where the 20-unit width makes the difference show.
    ''' </summary>
    Private Shared Function createJoinSection() As SGNode
        Dim section As SGNode = New SGNode(New SGVRectangle(0, 0, 350, 220))
        section.transform.Translate(5, 230)
        Dim temp As SGVLinePath
        Dim linePen As Pen

        Dim rgPoints() As Point

        ' ReDim without Preserve allocates a fresh three-element array, so the points handed to
        ' the previous SGVLinePath are left untouched.
        ReDim rgPoints(2)
        rgPoints(0) = New Point(25, 100)
        ' This path's corner is at (25,25), where the bevel join cuts off the outer point.
        rgPoints(1) = New Point(25, 25)
        rgPoints(2) = New Point(100, 25)
        linePen = New Pen(Color.Black, 20)
        linePen.LineJoin = LineJoin.Bevel
        temp = New SGVLinePath(rgPoints)
        temp.pen = linePen
        section.addChild(New SGNode(temp))

        ReDim rgPoints(2)
        rgPoints(0) = New Point(250, 25)
        rgPoints(1) = New Point(325, 25)
        ' Here the corner is (325,25), with the miter join extending the outer edges to a sharp
        ' point.
        rgPoints(2) = New Point(325, 100)
        linePen = New Pen(Color.Black, 20)
        linePen.LineJoin = LineJoin.Miter
        temp = New SGVLinePath(rgPoints)
        temp.pen = linePen
        section.addChild(New SGNode(temp))

        ReDim rgPoints(2)
        rgPoints(0) = New Point(25, 120)
        rgPoints(1) = New Point(25, 195)
        ' The corner is (25,195), and the round join gives it a rounded outer edge.
        rgPoints(2) = New Point(100, 195)
        linePen = New Pen(Color.Black, 20)
        linePen.LineJoin = LineJoin.Round
        temp = New SGVLinePath(rgPoints)
        temp.pen = linePen
        section.addChild(New SGNode(temp))

        createJoinSection = section
    End Function

    Private Shared Function createEmptySection() As SGNode
        Dim section As SGNode = New SGNode(New SGVRectangle(0, 0, 350, 220))
        section.transform.Translate(360, 230)

        createEmptySection = section
    End Function

End Class

End Namespace
