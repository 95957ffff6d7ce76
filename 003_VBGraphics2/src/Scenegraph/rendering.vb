Imports System.Drawing.Drawing2D

Namespace Scenegraph

Public Class RenderContext

    ''' <summary>
    ''' Combined transform carried down the node tree during painting; each node restores it
    ''' afterwards.
    ''' </summary>
    Public transform As New Matrix

End Class

Public Class Renderer

End Class

End Namespace
