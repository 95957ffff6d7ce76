Imports System
Imports System.Windows.Forms
Imports EnvDTE

''' <summary>
''' Event sources filled by _Startup.Startup and cleared by Shutdown. ContextStatic gives each field
''' a separate value per context, and WithEvents lets handlers elsewhere bind to them with Handles
''' clauses.
''' </summary>
Public Module EnvironmentEvents
    <ContextStatic()> _
    Public WithEvents SelectionEvents As SelectionEvents

    <ContextStatic()> _
    Public WithEvents DTEEvents As DTEEvents

    <ContextStatic()> _
    Public WithEvents OutputWindowEvents As OutputWindowEvents

    <ContextStatic()> _
    Public WithEvents SolutionEvents As SolutionEvents

    <ContextStatic()> _
    Public WithEvents DocumentEvents As DocumentEvents

    <ContextStatic()> _
    Public WithEvents WindowEvents As WindowEvents

    <ContextStatic()> _
    Public WithEvents FindEvents As FindEvents

    <ContextStatic()> _
    Public WithEvents BuildEvents As BuildEvents

    <ContextStatic()> _
    Public WithEvents DebuggerEvents As DebuggerEvents

    <ContextStatic()> _
    Public WithEvents SolutionItemsEvents As ProjectItemsEvents

    <ContextStatic()> _
    Public WithEvents TaskListEvents As TaskListEvents

    <ContextStatic()> _
    Public WithEvents MiscFilesEvents As ProjectItemsEvents


End Module
