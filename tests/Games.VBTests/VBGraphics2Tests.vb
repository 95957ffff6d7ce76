' Tests of the VBGraphics2 window and its scene graph. Pages are painted onto a bitmap and their
' pixel colors are sampled per section. Form1's tab and mouse handlers are driven through
' reflection on a form that is never shown. Further tests check how node transforms compose and
' are restored, that DBPanel releases its lock when a paint throws, and that an Animator stops for
' good once halted. Section rectangles and helpers are shared by all tests.
Imports System.Drawing.Drawing2D
Imports System.Reflection
Imports System.Threading
Imports VBGraphics2
Imports VBGraphics2.Scenegraph
Imports VBGraphics2.Visuals

' WinForms and GDI+ under Mono take no part in parallel tests.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' No test shows a Form1 in the test host: its Load starts a paint thread that would draw beside the
' tests, and its Closed handler kills the process.
Public Class VBGraphics2Tests

    ''' <summary>
    ''' Paints the page on a wheat bitmap the size of the panel, as DBPanel.PaintIt does.
    ''' </summary>
    Private Shared Function Render(ByVal page As SGNode) As Bitmap
        ' The four section rectangles below fit inside this size: the right ones end at 360 + 350
        ' = 710 and the bottom ones at 230 + 220 = 450.
        Dim bmp As New Bitmap(717, 454)
        Dim g As Graphics = Graphics.FromImage(bmp)
        ' A wheat background makes untouched pixels recognisable, as the all-wheat check of the
        ' Lines page relies on.
        g.FillRectangle(New SolidBrush(Color.Wheat), 0, 0, 717, 454)
        ' A new RenderContext each time keeps transforms from carrying over between renders.
        page.paint(g, New RenderContext)
        Return bmp
    End Function

    ''' <summary>
    ''' The colors of the pixels strictly inside a section of the page's two-by-two grid, or
    ''' inside the single frame of the Text and Images pages.
    ''' </summary>
    Private Shared Function ColorsIn(ByVal bmp As Bitmap, ByVal area As Rectangle) As List(Of Color)
        Dim colors As New List(Of Color)
        ' Skipping the edge pixels leaves out the frame. For TopLeft, DrawRectangle paints x = 5
        ' and x = 355, while this loop covers x = 6 to 353.
        For x As Integer = area.Left + 1 To area.Right - 2
            For y As Integer = area.Top + 1 To area.Bottom - 2
                colors.Add(bmp.GetPixel(x, y))
            Next
        Next
        Return colors
    End Function

    ''' <summary>
    ''' Two 350 by 220 sections side by side with a 5 pixel gap; the right ones start at 5 + 350 + 5
    ''' = 360.
    ''' </summary>
    Private Shared ReadOnly TopLeft As New Rectangle(5, 5, 350, 220)
    Private Shared ReadOnly TopRight As New Rectangle(360, 5, 350, 220)
    Private Shared ReadOnly BottomLeft As New Rectangle(5, 230, 350, 220)
    Private Shared ReadOnly BottomRight As New Rectangle(360, 230, 350, 220)

    Private Shared Sub AssertHas(ByVal colors As List(Of Color), ByVal ParamArray wanted() As Color)
        For Each c As Color In wanted
            ' Colors are compared as ARGB because Color equality also compares whether a color is
            ' named, and GetPixel returns unnamed colors.
            Assert.Contains(c.ToArgb(), colors.Select(Function(p) p.ToArgb()))
        Next
    End Sub

    Private Shared Function VisualOf(ByVal page As SGNode, ByVal section As Integer, ByVal child As Integer) As SGVisual
        ' section picks the page's child node and child the visual under it, so (0, 0) is the
        ' first visual of the first section.
        Return CType(page.children(section), SGNode).children(child).visual
    End Function

    ''' <summary>
    ''' Raises a control's event as Windows Forms does, through its protected On method.
    ''' </summary>
    Private Shared Sub Raise(ByVal control As Control, ByVal onEvent As String, ByVal args As EventArgs)
        ' The On methods are protected, hence NonPublic and Instance; invoking one reaches the
        ' form's handlers without a message loop.
        control.GetType().GetMethod(onEvent, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(control, {args})
    End Sub

    Private Shared Sub Drag(ByVal form As Form1, ByVal onEvent As String, ByVal button As MouseButtons, ByVal x As Integer, ByVal y As Integer)
        Raise(form.Panel1, onEvent, New MouseEventArgs(button, 1, x, y, 0))
    End Sub

    Private Shared Sub ClickTab(ByVal form As Form1, ByVal index As Integer)
        ' The change event is raised directly so Form1's handler runs for the new index on a form
        ' that was never shown.
        form.TabControl1.SelectedIndex = index
        Raise(form.TabControl1, "OnSelectedIndexChanged", EventArgs.Empty)
    End Sub

    <Fact>
    Public Sub WindowOpensWithFourTabsOnTheArcsPage()
        ' The window is checked in a separate mono process; xdotool waits up to 20 seconds for a
        ' window titled exactly Form1 and exits 0 once it finds one.
        Using program As Process = Process.Start(New ProcessStartInfo("mono", GetType(Form1).Assembly.Location) With {.UseShellExecute = False})
            Dim search As Process = Process.Start(New ProcessStartInfo("timeout", "20 xdotool search --sync --name ^Form1$") With {.UseShellExecute = False, .RedirectStandardOutput = True})
            search.WaitForExit()
            Dim opened As Boolean = search.ExitCode = 0
            ' The process is killed whether or not the window appeared, before the assert can end
            ' the test.
            program.Kill()
            Assert.True(opened, "no Form1 window")
        End Using
        Dim form As New Form1
        Assert.Equal({"Arcs", "Text", "Lines", "Images"}, form.TabControl1.TabPages.Cast(Of TabPage).Select(Function(t) t.Text))
        Assert.Equal(DockStyle.Top, form.TabControl1.Dock)
        Assert.Equal(DockStyle.Fill, form.Panel1.Dock)
        Assert.IsType(Of SGVAnimatedBezier)(VisualOf(form.Panel1.root, 0, 0))
    End Sub

    <Fact>
    Public Sub ArcsPageDrawsItsFourSectionsWithMovingCurves()
        ' Tab 0, the Arcs page, is the page a new Form1 starts on.
        Dim page As SGNode = New Form1().Panel1.root
        Dim first As SGVAnimatedBezier = VisualOf(page, 0, 0)
        Dim second As SGVAnimatedBezier = VisualOf(page, 0, 1)
        ' Before any step both curves lie on one line, the crimson one over the blue one.
        first.stepIt()
        Dim bmp As Bitmap = Render(page)
        AssertHas(ColorsIn(bmp, TopLeft), Color.DarkBlue)
        AssertHas(ColorsIn(bmp, TopRight), Color.Red, Color.Blue, Color.Yellow)
        AssertHas(ColorsIn(bmp, BottomLeft), Color.Red, Color.Blue, Color.Maroon, Color.Crimson)
        AssertHas(ColorsIn(bmp, BottomRight), Color.Maroon, Color.Green, Color.Purple, Color.Chartreuse)
        ' (5, 5) is the top left corner of the TopLeft frame.
        Assert.Equal(Color.Black.ToArgb(), bmp.GetPixel(5, 5).ToArgb())
        ' The large green ellipse is translucent, so none of it is pure green.
        Assert.NotEqual(Color.Green.ToArgb(), bmp.GetPixel(5 + 195, 230 + 120).ToArgb())

        ' The second curve steps more slowly and is drawn with a brush of alpha 100.
        Assert.True(second.animator.sleepTime > first.animator.sleepTime)
        Assert.Equal(100, CType(second.brush, SolidBrush).Color.A)
        second.stepIt()
        ' bmp was rendered before the second curve's step, so a fresh render must differ inside
        ' TopLeft.
        Assert.NotEqual(ColorsIn(bmp, TopLeft), ColorsIn(Render(page), TopLeft))
    End Sub

    <Fact>
    Public Sub TabsSwitchToTheTextLinesAndImagesPages()
        Dim form As New Form1
        ClickTab(form, 1)
        Dim bmp As Bitmap = Render(form.Panel1.root)
        Assert.IsType(Of SGVDemoText)(VisualOf(form.Panel1.root, 0, 0))
        ' The Text page has a single 707 by 444 frame.
        AssertHas(ColorsIn(bmp, New Rectangle(5, 5, 707, 444)), Color.Black)

        ClickTab(form, 2)
        bmp = Render(form.Panel1.root)
        AssertHas(ColorsIn(bmp, TopLeft), Color.Black)
        AssertHas(ColorsIn(bmp, TopRight), Color.Black)
        AssertHas(ColorsIn(bmp, BottomLeft), Color.Black)
        ' The Lines page leaves its bottom right section empty.
        Assert.All(ColorsIn(bmp, BottomRight), Sub(c) Assert.Equal(Color.Wheat.ToArgb(), c.ToArgb()))

        ' The blank placeholder is drawn at its size, twice its size and rotated.
        ClickTab(form, 3)
        Dim white As Integer = ColorsIn(Render(form.Panel1.root), New Rectangle(5, 5, 707, 444)).Where(Function(c) c.ToArgb() = Color.White.ToArgb()).Count()
        ' The bounds assume the image covers 120 by 90: drawn once at its size (1 area), once at
        ' twice its size (4 areas) and once rotated (1 area), about 6 areas, with room for rotated
        ' edges.
        Assert.InRange(white, 120 * 90 * 5.5, 120 * 90 * 6.5)

        ClickTab(form, 0)
        Assert.IsType(Of SGVAnimatedBezier)(VisualOf(form.Panel1.root, 0, 0))
    End Sub

    <Fact>
    Public Sub LeftDragPansAndRightDragZoomsByTheXRatio()
        Dim form As New Form1
        Drag(form, "OnMouseDown", MouseButtons.Left, 100, 50)
        Drag(form, "OnMouseMove", MouseButtons.Left, 130, 40)
        ' Elements are m11, m12, m21, m22, dx and dy; dragging from (100, 50) to (130, 40) pans by
        ' (30, −10).
        Assert.Equal({1.0F, 0, 0, 1.0F, 30.0F, -10.0F}, form.Panel1.root.transform.Elements)

        Drag(form, "OnMouseDown", MouseButtons.Right, 200, 0)
        Drag(form, "OnMouseMove", MouseButtons.Right, 300, 0)
        ' The zoom is the ratio of the x positions, 300 / 200 = 1.5, and the pan offset is kept.
        Assert.Equal({1.5F, 0, 0, 1.5F, 30.0F, -10.0F}, form.Panel1.root.transform.Elements)
        Drag(form, "OnMouseMove", MouseButtons.Right, 0, 0)
        ' A move to x = 0 would give a ratio of 0, and the transform stays as it was.
        Assert.Equal({1.5F, 0, 0, 1.5F, 30.0F, -10.0F}, form.Panel1.root.transform.Elements)
        ' A press at the panel's left edge gives no ratio.
        Drag(form, "OnMouseDown", MouseButtons.Right, 0, 0)
        Drag(form, "OnMouseMove", MouseButtons.Right, 300, 0)
        Assert.Equal({1.5F, 0, 0, 1.5F, 30.0F, -10.0F}, form.Panel1.root.transform.Elements)
    End Sub

    ''' <summary>
    ''' Records the transform that it is painted with.
    ''' </summary>
    Private Class Probe
        Inherits SGVisual
        Public seen As Single()
        Public Overrides Sub paint(ByRef g As Graphics, ByRef rc As RenderContext)
            ' Elements copies the matrix values at paint time, so later changes to rc don't alter
            ' what was recorded.
            seen = rc.transform.Elements
        End Sub
    End Class

    <Fact>
    Public Sub NestedTransformsComposeAndAreRestored()
        Dim section As New SGNode
        section.transform.Translate(5, 5)
        Dim inner As New Probe
        Dim innerNode As New SGNode(inner)
        innerNode.transform.Translate(10, 10)
        section.addChild(innerNode)
        Dim sibling As New Probe
        section.addChild(New SGNode(sibling))
        Dim rc As New RenderContext
        section.paint(Graphics.FromImage(New Bitmap(1, 1)), rc)
        ' The inner node adds its 10 to the section's 5, and the sibling still sees 5, so the
        ' inner node's offset was undone before the sibling painted.
        Assert.Equal({1.0F, 0, 0, 1.0F, 15.0F, 15.0F}, inner.seen)
        Assert.Equal({1.0F, 0, 0, 1.0F, 5.0F, 5.0F}, sibling.seen)
        Assert.True(rc.transform.IsIdentity)
        Assert.Equal({1.0F, 0, 0, 1.0F, 15.0F, 15.0F}, innerNode.computeGlobalCoordinateFrame().Elements)
        ' Scaling the section scales the inner node's offset with it.
        section.transform.Scale(2, 2)
        section.paint(Graphics.FromImage(New Bitmap(1, 1)), rc)
        ' The scale is prepended, so the inner offset 10 becomes 20 and adds to the section's 5,
        ' giving 25.
        Assert.Equal({2.0F, 0, 0, 2.0F, 25.0F, 25.0F}, inner.seen)
        Assert.Equal({2.0F, 0, 0, 2.0F, 25.0F, 25.0F}, innerNode.computeGlobalCoordinateFrame().Elements)
    End Sub

    <Fact>
    Public Sub PanelPaintsAfterAResizeAndFreesItsLockWhenAFrameFails()
        Dim panel As New DBPanel With {.Size = New Size(60, 40), .root = New SGNode}
        panel.PaintIt()
        panel.root = Nothing
        ' paintControl with no root throws, and Monitor.IsEntered shows the lock on the panel was
        ' released on the way out.
        Assert.Throws(Of NullReferenceException)(AddressOf panel.paintControl)
        Assert.False(Monitor.IsEntered(panel))
    End Sub

    ''' <summary>
    ''' Counts its steps.
    ''' </summary>
    Private Class Counter
        Inherits SGBasic
        Public steps As Integer
        Public Overrides Sub stepIt()
            ' Interlocked, because the animator's thread increments while the test thread reads.
            Interlocked.Increment(steps)
        End Sub
    End Class

    <Fact>
    Public Sub AnimatorStepsUntilStoppedAndDoesNotRestart()
        Dim item As New Counter
        item.animator = New Animator(item)
        item.animator.sleepTime = 10
        item.startAnimation()
        Thread.Sleep(300)
        item.haltAnimation()
        ' The wait lets a step already under way finish before the count is taken.
        Thread.Sleep(100)
        Dim stopped As Integer = item.steps
        Assert.True(stopped > 3)
        item.startAnimation()
        Thread.Sleep(100)
        ' A second startAnimation after a halt adds no steps.
        Assert.Equal(stopped, item.steps)
    End Sub

End Class
