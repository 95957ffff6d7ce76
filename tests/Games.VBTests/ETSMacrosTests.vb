' Tests of the macro project as the host runs it. Each test builds a new StandInSite, and the
' constructor starts the macros on it through Host.Start; Dispose shuts them down. RunMacro runs
' one macro in a chosen working folder while a timer closes its message boxes. It then diffs the
' event-log folder to return only the entries that macro wrote. FolderWith builds those working
' folders with or without a snippet file, so a test can check the toolbox tabs, the log entries,
' the box count and whether Quit was reached.
Imports System.IO
Imports System.Reflection
Imports ETSMacros
Imports Microsoft.VisualBasic.CompilerServices
Imports VisualStudio

' The macros run as the stand-in host runs them. SetupSnippets opens C:\Demos\IxroTor\Scripts\CymeRia.xml,
' which Mono finds under the working folder when MONO_IOMAP=all is set, as the README's test command does.
Public Class ETSMacrosTests
    Implements IDisposable

    ''' <summary>
    ''' Shared, so every test in the run logs under one folder; the working folders from FolderWith
    ''' are made inside it as well.
    ''' </summary>
    Private Shared ReadOnly EventLogFolder As String = Path.Combine(Path.GetTempPath(), "Games.VBTests." & Guid.NewGuid().ToString())
    Private ReadOnly site As New StandInSite
    Private ReadOnly macros As _Startup

    Public Sub New()
        ' Set before Host.Start, so that entries the macros write land as files under this
        ' folder's Application subfolder, where RunMacro reads them.
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & EventLogFolder)
        macros = Host.Start(site)
    End Sub

    ''' <summary>
    ''' Tests that already called Shutdown themselves reach it a second time here.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        macros.Shutdown()
    End Sub

    ''' <summary>
    ''' Runs the macro in the folder, closes each message box that it shows, and returns the
    ''' event-log entries that it writes; shown counts the message boxes.
    ''' </summary>
    Private Shared Function RunMacro(ByVal folder As String, ByVal macro As String, ByRef shown As Integer) As String()
        Dim log As String = Path.Combine(EventLogFolder, "Application")
        ' The snapshot lets the Except below return only files this macro added; the folder
        ' doesn't exist until the first entry is written.
        Dim before() As String = If(Directory.Exists(log), Directory.GetFiles(log), New String() {})
        ' Add returns False for a form already handled, so each box is counted once and Close is
        ' queued once, although the timer fires every 500 ms.
        Dim closed As New HashSet(Of Form)
        ' The working folder decides which CymeRia.xml the macro finds.
        Environment.CurrentDirectory = folder
        Using closer As New System.Threading.Timer(
            Sub()
                ' OpenForms is copied with ToArray before any Close can change it, and BeginInvoke
                ' needs a created handle, hence the IsHandleCreated check.
                For Each f As Form In Application.OpenForms.Cast(Of Form)().ToArray()
                    If f.Text = "ETS Macros" AndAlso f.IsHandleCreated AndAlso closed.Add(f) Then f.BeginInvoke(New MethodInvoker(AddressOf f.Close))
                Next
            End Sub, Nothing, 500, 500)
            ' Host.RunMacro joins the macro thread, so the timer is disposed only after the macro
            ' has ended.
            Host.RunMacro(macro)
        End Using
        shown = closed.Count
        If Not Directory.Exists(log) Then Return New String() {}
        Return Directory.GetFiles(log).Except(before).Select(Function(f) File.ReadAllText(f)).ToArray()
    End Function

    ''' <summary>
    ''' A new folder holding C:/Demos/IxroTor/Scripts/CymeRia.xml with the given text, or none.
    ''' </summary>
    Private Shared Function FolderWith(ByVal snippets As String) As String
        ' Path.Combine keeps "C:/Demos/..." under folder because that path isn't rooted on Unix,
        ' where "C:" is a plain folder name.
        Dim folder As String = Path.Combine(EventLogFolder, Guid.NewGuid().ToString())
        Directory.CreateDirectory(Path.Combine(folder, "C:/Demos/IxroTor/Scripts"))
        If snippets IsNot Nothing Then File.WriteAllText(Path.Combine(folder, "C:/Demos/IxroTor/Scripts/CymeRia.xml"), snippets)
        Return folder
    End Function

    <Fact>
    Public Sub StartupTakesEverySourceAndShutdownClearsThem()
        ' Properties are matched to stored sources by name, so each of the 12 property names must
        ' equal the event-source name the site was asked for.
        Dim sources() As PropertyInfo = GetType(EnvironmentEvents).GetProperties(BindingFlags.Public Or BindingFlags.Static)
        Assert.Equal(12, sources.Length)
        For Each source As PropertyInfo In sources
            Assert.Same(site.EventSources(source.Name), source.GetValue(Nothing))
        Next
        Assert.NotNull(_ApplicationObjects.DTE)
        Assert.Same(macros, HostServices.VBHost)
        Assert.Equal("ETS Macros", HostServices.VBHost.GetWindowTitle())
        Assert.Null(HostServices.VBHost.GetParentWindow())

        macros.Shutdown()
        For Each source As PropertyInfo In sources
            Assert.Null(source.GetValue(Nothing))
        Next
        Assert.Null(_ApplicationObjects.DTE)
    End Sub

    <Fact>
    Public Sub SetupSnippetsReplacesTheCymeRiaTabAndQuits()
        ' A CymeRia tab that already exists must be deleted and replaced by a new object, which
        ' NotSame checks.
        Dim old As StandInToolBoxTab = site.DTE.ToolBox.Add("CymeRia")
        Dim shown As Integer
        Assert.Empty(RunMacro(AppDomain.CurrentDomain.BaseDirectory, "SetupSnippets", shown))
        Dim tab As StandInToolBoxTab = Assert.Single(site.DTE.ToolBox.Tabs)
        Assert.NotSame(old, tab)
        Assert.Equal("CymeRia", tab.Name)
        Assert.Equal({"Try Catch", "Property"}, tab.Items.Select(Function(i) i.Key))
        Assert.StartsWith("Try" & vbLf & vbLf & "Catch ex As Exception", tab.Items(0).Value)
        Assert.EndsWith("End Try", tab.Items(0).Value)
        ' A successful run shows exactly one message box and still reaches Quit.
        Assert.Equal(1, shown)
        Assert.True(site.DTE.QuitCalled)
    End Sub

    <Fact>
    Public Sub SetupSnippetsWithoutTheFileReportsAnError()
        Dim shown As Integer
        Dim entries() As String = RunMacro(FolderWith(Nothing), "SetupSnippets", shown)
        Assert.Contains(entries, Function(e) e.Contains("EntryType: 1") AndAlso e.Contains("Source: ETS Macros") AndAlso e.Contains("CymeRia.xml could not be loaded"))
        ' More than one box shows that the failure path raises further message boxes beyond the
        ' single one of a successful run.
        Assert.True(shown > 1)
        Assert.True(site.DTE.QuitCalled)
    End Sub

    <Fact>
    Public Sub SnippetWithoutANameIsReported()
        Dim shown As Integer
        ' A Snippet without a Name attribute gives one log entry, and the tab is still created but
        ' left empty.
        Dim entry As String = Assert.Single(RunMacro(FolderWith("<Snippets><Snippet><![CDATA[Dim x As Integer]]></Snippet></Snippets>"), "SetupSnippets", shown))
        Assert.Contains("Error adding items to CymeRia tab", entry)
        Assert.Empty(Assert.Single(site.DTE.ToolBox.Tabs).Items)
    End Sub

    <Fact>
    Public Sub SnippetFileWithAnXmlDeclarationIsInstalled()
        Dim shown As Integer
        Assert.Empty(RunMacro(FolderWith("<?xml version=""1.0""?><Snippets><Snippet Name=""If""><![CDATA[If x Then]]></Snippet></Snippets>"), "SetupSnippets", shown))
        Assert.Equal({"If"}, Assert.Single(site.DTE.ToolBox.Tabs).Items.Select(Function(i) i.Key))
    End Sub

    <Fact>
    Public Sub StopDebuggingEndsTheMacroAndTheHostGoesOn()
        Dim shown As Integer
        ' The macro ends its own thread without writing to the log, while the project stays loaded
        ' until Shutdown clears DTE.
        Assert.Empty(RunMacro(AppDomain.CurrentDomain.BaseDirectory, "StopDebugging", shown))
        Assert.NotNull(_ApplicationObjects.DTE)
        macros.Shutdown()
        Assert.Null(_ApplicationObjects.DTE)
    End Sub

End Class
