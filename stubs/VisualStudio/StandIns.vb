' Stand-in for the objects of the Visual Studio macro host (Visual Studio can't be had here): the
' IVsaSite that _Startup reads, the DTE with its toolbox window, and the environment's event
' sources. Each object answers as its EnvDTE interface through StandInProxy; only the members that
' the macros call are here, and any other member throws NotImplementedException.
Imports System.Reflection
Imports System.Runtime.Remoting.Messaging
Imports System.Runtime.Remoting.Proxies
Imports EnvDTE
Imports Microsoft.Vsa

''' <summary>
''' Makes a plain object answer as an interface: a call of an interface member runs the target's
''' public method of the same name (for a property, its Get). A result whose class doesn't have the
''' member's interface type is wrapped in turn.
''' </summary>
Public Class StandInProxy
    Inherits RealProxy

    Private ReadOnly target As Object

    Private Sub New(ByVal type As Type, ByVal target As Object)
        MyBase.New(type)
        Me.target = target
    End Sub

    Public Shared Function Wrap(ByVal type As Type, ByVal target As Object) As Object
        Return New StandInProxy(type, target).GetTransparentProxy()
    End Function

    Public Overrides Function Invoke(ByVal msg As IMessage) As IMessage
        Dim calling As IMethodCallMessage = CType(msg, IMethodCallMessage)
        Dim method As MethodInfo = target.GetType().GetMethod(calling.MethodName)
        If method Is Nothing Then
            Return New ReturnMessage(New NotImplementedException(calling.MethodBase.DeclaringType.Name & "." & calling.MethodName), calling)
        End If
        Try
            Dim result As Object = method.Invoke(target, calling.Args)
            Dim wanted As Type = CType(calling.MethodBase, MethodInfo).ReturnType
            If result IsNot Nothing AndAlso wanted.IsInterface AndAlso Not wanted.IsInstanceOfType(result) Then result = Wrap(wanted, result)
            Return New ReturnMessage(result, Nothing, 0, calling.LogicalCallContext, calling)
        Catch ex As TargetInvocationException
            Return New ReturnMessage(ex.InnerException, calling)
        End Try
    End Function

End Class

''' <summary>
''' The site that the host gives _Startup: one event source object per name, raising nothing, and
''' the DTE.
''' </summary>
Public Class StandInSite
    Implements IVsaSite

    Public ReadOnly DTE As New StandInDTE
    Public ReadOnly EventSources As New Dictionary(Of String, Object)

    ''' <summary>
    ''' SolutionItemsEvents and MiscFilesEvents are ProjectItemsEvents; every other source is the
    ''' EnvDTE type of its own name.
    ''' </summary>
    Public Function GetEventSourceInstance(ByVal itemName As String, ByVal eventSourceName As String) As Object Implements IVsaSite.GetEventSourceInstance
        Dim typeName As String = If(eventSourceName = "SolutionItemsEvents" OrElse eventSourceName = "MiscFilesEvents", "ProjectItemsEvents", eventSourceName)
        EventSources(eventSourceName) = StandInProxy.Wrap(GetType(_DTE).Assembly.GetType("EnvDTE." & typeName, True), New Object)
        Return EventSources(eventSourceName)
    End Function

    Public Function GetGlobalInstance(ByVal name As String) As Object Implements IVsaSite.GetGlobalInstance
        If name <> "DTE" Then Throw New NotImplementedException(name)
        Return StandInProxy.Wrap(GetType(_DTE), DTE)
    End Function

End Class

Public Class StandInDTE

    Public ReadOnly ToolBox As New StandInToolBox
    Public QuitCalled As Boolean

    Public ReadOnly Property Windows() As StandInDTE
        Get
            Return Me
        End Get
    End Property

    ''' <summary>
    ''' Windows.Item: only the toolbox window is there.
    ''' </summary>
    Public Function Item(ByVal index As Object) As StandInToolBoxWindow
        If CStr(index) <> "{B1E99781-AB81-11D0-B683-00AA00A3EE26}" Then Throw New ArgumentException("No window " & CStr(index))
        Return New StandInToolBoxWindow(ToolBox)
    End Function

    Public Sub Quit()
        QuitCalled = True
    End Sub

End Class

Public Class StandInToolBoxWindow

    Private ReadOnly toolBox As StandInToolBox

    Public Sub New(ByVal toolBox As StandInToolBox)
        Me.toolBox = toolBox
    End Sub

    Public ReadOnly Property [Object]() As Object
        Get
            Return StandInProxy.Wrap(GetType(ToolBox), toolBox)
        End Get
    End Property

End Class

''' <summary>
''' The toolbox, which is also its own ToolBoxTabs collection.
''' </summary>
Public Class StandInToolBox

    Public ReadOnly Tabs As New List(Of StandInToolBoxTab)

    Public ReadOnly Property ToolBoxTabs() As StandInToolBox
        Get
            Return Me
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator
        Return Tabs.Select(Function(t) StandInProxy.Wrap(GetType(ToolBoxTab), t)).ToList().GetEnumerator()
    End Function

    Public Function Add(ByVal Name As String) As StandInToolBoxTab
        Dim tab As New StandInToolBoxTab(Me, Name)
        Tabs.Add(tab)
        Return tab
    End Function

End Class

''' <summary>
''' A tab, which is also its own ToolBoxItems collection; each item is kept as its name and text.
''' </summary>
Public Class StandInToolBoxTab

    Private ReadOnly toolBox As StandInToolBox
    Public ReadOnly Items As New List(Of KeyValuePair(Of String, String))

    Public Sub New(ByVal toolBox As StandInToolBox, ByVal name As String)
        Me.toolBox = toolBox
        Me.Name = name
    End Sub

    Public ReadOnly Property Name() As String

    Public ReadOnly Property ToolBoxItems() As StandInToolBoxTab
        Get
            Return Me
        End Get
    End Property

    Public Sub Delete()
        toolBox.Tabs.Remove(Me)
    End Sub

    ''' <summary>
    ''' ToolBoxItems.Add: keeps the item's name and text. The macros don't use the item that Add
    ''' returns, so none is made.
    ''' </summary>
    Public Function Add(ByVal Name As String, ByVal Data As Object, ByVal Format As vsToolBoxItemFormat) As ToolBoxItem
        Items.Add(New KeyValuePair(Of String, String)(Name, CStr(Data)))
        Return Nothing
    End Function

End Class
