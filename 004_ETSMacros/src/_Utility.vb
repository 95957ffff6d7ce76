Imports EnvDTE
Imports System
Imports System.Threading

Public Module _Utility
    ''' <summary>
    ''' Ends the running macro by aborting the current thread.
    ''' </summary>
    Public Sub StopDebugging()
        System.Threading.Thread.CurrentThread.Abort()

    End Sub

End Module
