Imports System.Drawing.Drawing2D

Namespace Scenegraph

Public Class SGNode
    Inherits SGBasic

    Public parent As SGNode
    Public visual As SGVisual
    Public children As New ArrayList
    Public transform As New Matrix
    Public globalBounds As New Rectangle
    Public globalVisualBounds As New Rectangle

    ''' <summary>
    ''' The visual gets this node as its parent; with no visual the node only groups children.
    ''' </summary>
    Public Sub New(Optional ByRef visual As SGVisual = Nothing)
        MyBase.New()

        If Not visual Is Nothing Then
            Me.visual = visual
            visual.parent = Me
        End If
    End Sub

    Public Sub addChild(ByVal child As SGNode)
        child.parent = Me
        children.Add(child)
    End Sub

    Public Sub removeChild(ByVal child As SGNode)
        child.parent = Nothing
        children.Remove(child)
    End Sub

    Public Sub paint(ByRef g As Graphics, ByRef rc As RenderContext)
        Dim item As SGNode
        Dim saveTransform As Matrix = rc.transform.Clone
        ' Prepend applies this node's transform ahead of the inherited one, so a child's offsets
        ' are scaled and rotated with its parents, and nested translations add up: a section at
        ' (5,5) holding a node at (10,10) draws its visual at (15,15).
        rc.transform.Multiply(transform, MatrixOrder.Prepend)
        If Not visual Is Nothing Then visual.paint(g, rc)
        For Each item In children
            ' Children paint in insertion order, so later ones draw over earlier ones and over
            ' this node's visual.
            item.paint(g, rc)
        Next
        ' Restoring the saved copy keeps this node's transform from leaking into its siblings.
        rc.transform = saveTransform
    End Sub

    Public Function computeGlobalCoordinateFrame() As Matrix
        Dim temp As Matrix
        temp = transform.Clone
        ' Recurses to the root, applying the local transform ahead of each parent's global frame,
        ' the same composition paint builds.
        If Not parent Is Nothing Then temp.Multiply(parent.computeGlobalCoordinateFrame, MatrixOrder.Append)
        computeGlobalCoordinateFrame = temp
    End Function

    ''' <summary>
    ''' Starts this node's animator, then its visual's, then every descendant's, depth first;
    ''' haltAnimation walks the same order.
    ''' </summary>
    Public Overrides Sub startAnimation()
        Dim item As SGNode
        MyBase.startAnimation()
        If Not visual Is Nothing Then visual.startAnimation()
        For Each item In children
            item.startAnimation()
        Next
    End Sub

    Public Overrides Sub haltAnimation()
        Dim item As SGNode
        MyBase.haltAnimation()
        If Not visual Is Nothing Then visual.haltAnimation()
        For Each item In children
            item.haltAnimation()
        Next
    End Sub

End Class


Public Class SGVisual
    Inherits SGBasic

    Public parent As SGNode
    Public localBounds As Rectangle
    Public localBoundsDirty As Boolean = True
    Public transform As Matrix

    Public Overridable Sub paint(ByRef g As Graphics, ByRef rc As RenderContext)
        Dim saveTransform As Matrix = g.Transform
        ' The accumulated transform replaces the Graphics transform rather than combining with it,
        ' and the saved one is put back after drawing.
        g.Transform = rc.transform

        ' Actual paint code goes here.
        Dim pen As New Pen(Color.Green)
        g.DrawRectangle(pen, New Rectangle(100, 100, 50, 15))
        pen.Dispose()

        g.Transform = saveTransform
    End Sub

    Public Sub updateBounds(ByVal propagateDirection As Integer)
    End Sub

    Public Sub updateLocalBounds()
    End Sub

    Protected Sub computeLocalBounds()
    End Sub

    Public Function getLocalBounds() As Rectangle
        Return localBounds
    End Function

End Class


End Namespace
