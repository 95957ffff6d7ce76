Imports VBGraphics2.Scenegraph
Imports VBGraphics2.Visuals

Namespace TabPages

Public Class Text

    Public Shared Function createPage() As SGNode
        Dim page As New SGNode
        page.addChild(createTextSection)
        createPage = page
    End Function

    Private Shared Function createTextSection() As SGNode
        Dim section As SGNode = New SGNode(New SGVRectangle(0, 0, 707, 444))
        section.transform.Translate(5, 5)
        ' The page is a single section offset by (5,5) with a 707 by 444 frame, holding one
        ' SGVDemoText visual drawn in the section's coordinates.
        Dim temp As New SGVDemoText
        section.addChild(New SGNode(temp))
        createTextSection = section
    End Function

End Class

End Namespace
