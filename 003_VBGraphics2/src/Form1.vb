Imports System.Threading
Imports VBGraphics2.Scenegraph

Public Class Form1

    ''' <summary>
    ''' Mouse position at button press; every later drag or zoom is measured from this point.
    ''' </summary>
    Private pressWinY, pressWinX As Integer
    ''' <summary>
    ''' Copy of the root transform at press time. Each move restarts from this copy, so changes
    ''' never build up across move events.
    ''' </summary>
    Private startInteractionTransform As System.Drawing.Drawing2D.Matrix
    Dim count As Integer
    Dim linesRoot As SGNode
    Dim arcsRoot As SGNode
    Dim textRoot As SGNode
    Dim imagesRoot As SGNode

    ''' <summary>
    ''' Builds the four pages, shows the Arcs page of the first tab, and wires the panel's mouse,
    ''' the tab strip and the form's own events to their handlers.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        arcsRoot = TabPages.Arcs.createPage()
        textRoot = TabPages.Text.createPage()
        linesRoot = TabPages.Lines.createPage()
        imagesRoot = TabPages.Images.createPage()
        Panel1.root = arcsRoot
        AddHandler Panel1.MouseDown, AddressOf PanelOnMouseDown
        AddHandler Panel1.MouseMove, AddressOf PanelOnMouseMove
        AddHandler TabControl1.SelectedIndexChanged, AddressOf TabControlIndexChanged
        AddHandler Closed, AddressOf Form1_Closed
        AddHandler Paint, AddressOf Form1_Paint
    End Sub

    <STAThread()> Shared Sub Main()
        ' <STAThread()> has already made this thread STA; Mono throws when a started thread's
        ' apartment is set again, so it is set only where it differs.
        If Thread.CurrentThread.GetApartmentState() <> ApartmentState.STA Then
            Thread.CurrentThread.ApartmentState = ApartmentState.STA
        End If
        Application.Run(New Form1)
    End Sub

    Protected Sub PanelOnMouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
        startInteractionTransform = Panel1.root.transform.Clone()
        pressWinX = e.X
        pressWinY = e.Y
    End Sub

    Protected Sub PanelOnMouseMove(ByVal sender As Object, ByVal e As MouseEventArgs)
        If e.Button = MouseButtons.Right Then
            ' Horizontal zoom ratio from the press point. For example, a press at x = 200 and
            ' a move to x = 300 gives a factor of 1.5.
            Dim scaleFactor As Single = e.X / pressWinX
            ' A factor of zero would collapse the scene and a press at x = 0 gives no ratio, so
            ' both are ignored.
            If scaleFactor <> 0 And pressWinX <> 0 Then
                Panel1.root.transform = startInteractionTransform.Clone()
                Panel1.root.transform.Scale(scaleFactor, scaleFactor)
            End If
        End If
        If e.Button = MouseButtons.Left Then
            Panel1.root.transform = startInteractionTransform.Clone()
            ' Shifts the scene by the offset since the press. For example, a press at (100,
            ' 50) and a move to (130, 40) gives Translate(30, -10).
            Panel1.root.transform.Translate(e.X - pressWinX, (e.Y - pressWinY))
        End If
    End Sub

    Private Sub TabControlIndexChanged(ByVal sender As Object, ByVal e As EventArgs)

        ' The cases follow the tab order Arcs, Text, Lines, Images.
        Select Case TabControl1.SelectedIndex
            Case 0
                Panel1.Refresh()
                Panel1.root = arcsRoot
            Case 1
                Panel1.Refresh()
                Panel1.root = textRoot

            Case 2
                Panel1.Refresh()
                Panel1.root = linesRoot
            Case 3
                Panel1.Refresh()
                Panel1.root = imagesRoot
        End Select

    End Sub


    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        arcsRoot.startAnimation()
        Panel1.startThread()
    End Sub

    Private Sub Form1_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs)

    End Sub

    Private Sub Form1_Closed(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Ends the whole process, which also stops the endless loop in paintControl.
        Process.GetCurrentProcess().Kill()
    End Sub

End Class
