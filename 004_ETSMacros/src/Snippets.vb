Imports EnvDTE
Imports System
Imports System.Xml


Public Module Snippets

    ''' <summary>
    ''' Installs the tab from a fixed XML path. If AddToolBoxTab returns, it shows a success message
    ''' and closes the environment.
    ''' </summary>
    Public Sub SetupSnippets()
        AddToolBoxTab("CymeRia", "C:\Demos\IxroTor\Scripts\CymeRia.xml")
        MsgBox("Snippets were successfully installed!", MsgBoxStyle.Information, "ETS Macros")
        DTE.Quit()
    End Sub

    Private Sub AddToolBoxTab(ByVal sToolBoxName As String, ByVal sToolBoxFile As String)
        ' Get a reference to the toolbox window:
        Const ToolBoxWindowGuid As String = "{B1E99781-AB81-11D0-B683-00AA00A3EE26}"
        ' The toolbox window is found by its GUID in DTE.Windows, and its Object is cast to the
        ' ToolBox automation model.
        Dim toolBoxWindow As Window = DTE.Windows.Item(ToolBoxWindowGuid)
        ' Get a reference to the ToolBox object model:
        Dim toolBox As ToolBox = CType(toolBoxWindow.Object, ToolBox)
        Dim toolBoxTab As ToolBoxTab

        Dim doc As New System.Xml.XmlDocument()
        Dim node As Xml.XmlNode

        Try
            doc.Load(sToolBoxFile)
        Catch ex As Exception
            ReportError("Source file " & sToolBoxFile & " could not be loaded because: " & ex.Message)
        End Try

        Dim snippet As String


        ' Only the first tab whose name matches is deleted; Exit For right after Delete stops
        ' enumerating the collection just changed.
        For Each toolBoxTab In toolBox.ToolBoxTabs
            If toolBoxTab.Name = sToolBoxName Then
                Try
                    toolBoxTab.Delete()
                    Exit For
                Catch ex As Exception
                    ReportError(sToolBoxName & " existed and couldn't be deleted because: " & ex.Message)
                End Try
            End If
        Next

        Try
            toolBoxTab = toolBox.ToolBoxTabs.Add("CymeRia")
        Catch ex As Exception
            ReportError(sToolBoxName & " could not be created because: " & ex.Message)
        End Try

        Try
            ' Each child of the document's root element becomes one text item, named by its Name
            ' attribute; a node without that attribute throws and lands in the Catch below.
            For Each node In doc.DocumentElement
                With toolBoxTab.ToolBoxItems
                    ' Cuts the first 9 and last 3 characters: a 20-character InnerXml keeps
                    ' characters 10 to 20 (11 characters), then drops the final 3, leaving 8.
                    ' Below 12 characters the second Mid gets a negative length and throws.
                    snippet = Mid(node.InnerXml, 10, Len(node.InnerXml))
                    snippet = Mid(snippet, 1, Len(snippet) - 3)
                    .Add(node.Attributes("Name").Value, snippet, vsToolBoxItemFormat.vsToolBoxItemFormatText)
                End With
            Next
        Catch ex As Exception
            ReportError("Error adding items to " & sToolBoxName & " tab because: " & ex.Message)
        End Try


    End Sub
    ''' <summary>
    ''' Writes the message as an Error entry under source ETS Macros, shows it in a critical message
    ''' box, then quits the environment.
    ''' </summary>
    Private Sub ReportError(ByVal sMessage As String)
        Dim evtLog As New EventLog()
        evtLog.Log = "Application"
        EventLog.WriteEntry("ETS Macros", sMessage, EventLogEntryType.Error)
        MsgBox(sMessage, MsgBoxStyle.Critical, "ETS Macros")
        DTE.Quit()

    End Sub

End Module
