' Stand-in for the Visual Studio macro host (Visual Studio can't be had here): a console program that
' loads the ETSMacros project the way the host does, runs each macro named on its command line
' (SetupSnippets or StopDebugging) in turn, shuts the project down and prints what they left.
Imports System.Threading
Imports ETSMacros

Public Module Host

    Public Sub Main(ByVal args() As String)
        Dim site As New StandInSite
        Dim macros As _Startup = Start(site)
        For Each name As String In args
            RunMacro(name)
        Next
        macros.Shutdown()
        For Each tab As StandInToolBoxTab In site.DTE.ToolBox.Tabs
            Console.WriteLine("Toolbox tab " & tab.Name)
            For Each snippet As KeyValuePair(Of String, String) In tab.Items
                Console.WriteLine("  " & snippet.Key & ":")
                Console.WriteLine(snippet.Value)
            Next
        Next
        Console.WriteLine("Quit called: " & site.DTE.QuitCalled)
    End Sub

    ''' <summary>
    ''' Hands the site to a new _Startup, gives MsgBox its title and no owner window, and starts it.
    ''' </summary>
    Public Function Start(ByVal site As StandInSite) As _Startup
        Dim macros As New _Startup
        macros.SetSite(site)
        macros.SetTitle("ETS Macros")
        macros.SetHandle(0)
        macros.PushVBHostIntoLibrary()
        macros.Startup()
        Return macros
    End Function

    ''' <summary>
    ''' Runs the macro on a thread of its own, as the host does, so that a macro that aborts its
    ''' thread ends only itself, and waits for it.
    ''' </summary>
    Public Sub RunMacro(ByVal name As String)
        Dim macro As Thread
        Select Case name
            Case "SetupSnippets"
                macro = New Thread(AddressOf Snippets.SetupSnippets)
            Case "StopDebugging"
                macro = New Thread(AddressOf _Utility.StopDebugging)
            Case Else
                Throw New ArgumentException("No macro " & name)
        End Select
        macro.Start()
        macro.Join()
        Console.WriteLine("Macro " & name & " ended")
    End Sub

End Module
