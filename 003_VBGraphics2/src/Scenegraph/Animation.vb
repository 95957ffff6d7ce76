Imports System.Threading

Namespace Scenegraph

Public Class Animator

    Private Shared pool As New ArrayList
    Private item As SGBasic
    Private stepThread As Thread
    Private started As Boolean

    Private _sleepTime As Integer
    Property sleepTime() As Integer
        Get
            Return _sleepTime
        End Get

        Set(ByVal Value As Integer)
            _sleepTime = Value
        End Set
    End Property

    ''' <summary>
    ''' Cleared by stopThread; animationLoop checks it before each step and sleepThread checks it
    ''' before each sleep.
    ''' </summary>
    Private okToRun As Boolean

    ''' <summary>
    ''' Steps item on a background thread of its own, 100 ms apart unless sleepTime is set.
    ''' </summary>
    Public Sub New(ByVal item As SGBasic)
        Me.item = item
        stepThread = New Thread(AddressOf animationLoop)
        stepThread.IsBackground = True
        _sleepTime = 100
    End Sub

    Public Sub animationLoop()
        Do While okToRun
            item.stepIt()
            ' The step runs without the lock; only the sleep holds it.
            sleepThread()
        Loop
    End Sub

    Public Sub sleepThread()
        Monitor.Enter(Me)
        ' The lock on Me is held during the sleep, so stopThread waits until the current sleep
        ' ends.
        If okToRun Then Thread.Sleep(_sleepTime)
        Monitor.Exit(Me)
    End Sub

    Public Sub startThread()
        Monitor.Enter(Me)
        ' started is never cleared, so later calls do not start a stopped animator again.
        If Not started Then
            started = True
            okToRun = True
            stepThread.Start()
        End If
        Monitor.Exit(Me)
    End Sub

    Public Sub stopThread()
        Monitor.Enter(Me)
        If okToRun Then
            okToRun = False
        End If
        Monitor.Exit(Me)
    End Sub

End Class

Public Class SGBasic

    Public animator As Animator
    Public Sub New()
        animator = Nothing
    End Sub

    ''' <summary>
    ''' Empty by default; an override supplies one step, which animationLoop calls repeatedly.
    ''' </summary>
    Public Overridable Sub stepIt()

    End Sub

    Public Overridable Sub startAnimation()
        If Not animator Is Nothing Then animator.startThread()
    End Sub

    Public Overridable Sub haltAnimation()
        If Not animator Is Nothing Then animator.stopThread()
    End Sub

End Class

End Namespace
