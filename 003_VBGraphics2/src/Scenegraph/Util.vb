Namespace Scenegraph

Public Class Util
    ''' <summary>
    ''' Being Shared, this one counter serves the whole program; it starts at zero.
    ''' </summary>
    Public Shared count As Integer = 0
End Class

End Namespace
