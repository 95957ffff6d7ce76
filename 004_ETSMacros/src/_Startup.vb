Imports Microsoft.Vsa
Imports System
Imports System.ComponentModel
Imports System.Windows.Forms
Imports EnvDTE
Imports Microsoft.VisualBasic.CompilerServices

''' <summary>
''' Host object for the macro project. It holds the IVsaSite that Startup reads its event sources
''' and the DTE from. Once PushVBHostIntoLibrary registers it as HostServices.VBHost, Visual Basic
''' library calls such as MsgBox can ask it for a parent window and a title.
''' </summary>
Public Class _Startup
    Implements IVbHost
    Implements IWin32Window

    ''' <summary>
    ''' Returns Nothing until SetHandle has stored a nonzero handle, so callers get no owner window
    ''' instead of one wrapping IntPtr.Zero; otherwise this object itself is the owner, and its
    ''' Handle is m_Handle.
    ''' </summary>
    Public Function GetParentWindow() As System.Windows.Forms.IWin32Window Implements Microsoft.VisualBasic.CompilerServices.IVbHost.GetParentWindow
        If m_Handle.Equals(IntPtr.Zero) Then
            Return Nothing
        Else
            Return Me
        End If

    End Function

    ''' <summary>
    ''' Returns whatever SetTitle last stored, or Nothing if SetTitle has not been called.
    ''' </summary>
    Public Function GetWindowTitle() As String Implements Microsoft.VisualBasic.CompilerServices.IVbHost.GetWindowTitle
        GetWindowTitle = m_strTitle
    End Function

    Public ReadOnly Property Handle() As IntPtr Implements System.Windows.Forms.IWin32Window.Handle
        Get
            Return m_Handle
        End Get
    End Property

    ''' <summary>
    ''' Set by SetSite; Startup dereferences it for every lookup, so SetSite must come first.
    ''' </summary>
    Public m_pSite As IVsaSite
    Public m_strTitle As String
    Public m_Handle As IntPtr
    Public m_VBHost As HostServices

    Public Sub SetSite(ByVal o As Microsoft.Vsa.IVsaSite)
        m_pSite = o
    End Sub

    Public Sub SetTitle(ByVal str As String)
        m_strTitle = str
    End Sub

    ''' <summary>
    ''' Widens the Integer into an IntPtr; passing 0 makes GetParentWindow return Nothing.
    ''' </summary>
    Public Sub SetHandle(ByVal int As Integer)
        m_Handle = New System.IntPtr(int)
    End Sub

    ''' <summary>
    ''' Registers this instance as the library-wide VBHost, so from this call on, GetParentWindow
    ''' and GetWindowTitle supply the owner and caption of runtime dialogs.
    ''' </summary>
    Public Sub PushVBHostIntoLibrary()
        m_VBHost = New HostServices
        HostServices.VBHost = Me

    End Sub
#Region " START and STOP Class Implementation "

    Public Sub StartupHelper()
        'Place initialization code here
    End Sub

    Public Sub ShutdownHelper()
        'Place cleanup code here
    End Sub

    ''' <summary>
    ''' Each event source is fetched by item name from the EnvironmentEvents global object. A field
    ''' is assigned only when the site returns an object, so a source that is not found leaves that
    ''' field as it was.
    ''' </summary>
    Public Sub Startup()
        StartupHelper()

        Dim obj As Object
        ' Assigning to a WithEvents field attaches every Handles clause written for it; the local
        ' obj is cleared and reused for each lookup.
        obj = m_pSite.GetEventSourceInstance("EnvironmentEvents", "DebuggerEvents")
        If obj IsNot Nothing Then
            EnvironmentEvents.DebuggerEvents = CType(obj, DebuggerEvents)
            obj = Nothing
        End If

        obj = m_pSite.GetEventSourceInstance("EnvironmentEvents", "MiscFilesEvents")
        If obj IsNot Nothing Then
            EnvironmentEvents.MiscFilesEvents = CType(obj, ProjectItemsEvents)
            obj = Nothing
        End If

        obj = m_pSite.GetEventSourceInstance("EnvironmentEvents", "SolutionItemsEvents")
        If obj IsNot Nothing Then
            EnvironmentEvents.SolutionItemsEvents = CType(obj, ProjectItemsEvents)
            obj = Nothing
        End If

        obj = m_pSite.GetEventSourceInstance("EnvironmentEvents", "SolutionEvents")
        If obj IsNot Nothing Then
            EnvironmentEvents.SolutionEvents = CType(obj, SolutionEvents)
            obj = Nothing
        End If

        obj = m_pSite.GetEventSourceInstance("EnvironmentEvents", "BuildEvents")
        If obj IsNot Nothing Then
            EnvironmentEvents.BuildEvents = CType(obj, BuildEvents)
            obj = Nothing
        End If

        obj = m_pSite.GetEventSourceInstance("EnvironmentEvents", "SelectionEvents")
        If obj IsNot Nothing Then
            EnvironmentEvents.SelectionEvents = CType(obj, SelectionEvents)
            obj = Nothing
        End If

        obj = m_pSite.GetEventSourceInstance("EnvironmentEvents", "OutputWindowEvents")
        If obj IsNot Nothing Then
            EnvironmentEvents.OutputWindowEvents = CType(obj, OutputWindowEvents)
            obj = Nothing
        End If

        obj = m_pSite.GetEventSourceInstance("EnvironmentEvents", "FindEvents")
        If obj IsNot Nothing Then
            EnvironmentEvents.FindEvents = CType(obj, FindEvents)
            obj = Nothing
        End If

        obj = m_pSite.GetEventSourceInstance("EnvironmentEvents", "TaskListEvents")
        If obj IsNot Nothing Then
            EnvironmentEvents.TaskListEvents = CType(obj, TaskListEvents)
            obj = Nothing
        End If

        obj = m_pSite.GetEventSourceInstance("EnvironmentEvents", "WindowEvents")
        If obj IsNot Nothing Then
            EnvironmentEvents.WindowEvents = CType(obj, WindowEvents)
            obj = Nothing
        End If

        obj = m_pSite.GetEventSourceInstance("EnvironmentEvents", "DocumentEvents")
        If obj IsNot Nothing Then
            EnvironmentEvents.DocumentEvents = CType(obj, DocumentEvents)
            obj = Nothing
        End If

        obj = m_pSite.GetEventSourceInstance("EnvironmentEvents", "DTEEvents")
        If obj IsNot Nothing Then
            EnvironmentEvents.DTEEvents = CType(obj, DTEEvents)
            obj = Nothing
        End If

        ' Casts the site's DTE global to _DTE and stores it, so macro code such as Snippets can
        ' use DTE unqualified; a non-_DTE object would throw InvalidCastException here.
        _ApplicationObjects.DTE = CType(m_pSite.GetGlobalInstance("DTE"), _DTE)

    End Sub

    ''' <summary>
    ''' Releases the site's COM wrapper, then runs ShutdownHelper and clears every event field and
    ''' the DTE; setting a WithEvents field to Nothing detaches its handlers.
    ''' </summary>
    Public Sub Shutdown()
        If Not m_pSite Is Nothing Then
            ' ReleaseComObject applies only to runtime callable wrappers, so a managed site object
            ' is skipped.
            If System.Runtime.InteropServices.Marshal.IsComObject(m_pSite) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_pSite)
            End If
        End If
        ShutdownHelper()
        EnvironmentEvents.DebuggerEvents = Nothing
        EnvironmentEvents.MiscFilesEvents = Nothing
        EnvironmentEvents.SolutionItemsEvents = Nothing
        EnvironmentEvents.SolutionEvents = Nothing
        EnvironmentEvents.BuildEvents = Nothing
        EnvironmentEvents.SelectionEvents = Nothing
        EnvironmentEvents.OutputWindowEvents = Nothing
        EnvironmentEvents.FindEvents = Nothing
        EnvironmentEvents.TaskListEvents = Nothing
        EnvironmentEvents.WindowEvents = Nothing
        EnvironmentEvents.DocumentEvents = Nothing
        EnvironmentEvents.DTEEvents = Nothing
        _ApplicationObjects.DTE = Nothing

    End Sub

#End Region

End Class
