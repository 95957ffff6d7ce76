Imports VBGraphics2.Scenegraph
Imports VBGraphics2.Visuals

Namespace TabPages

Public Class Images

    Public Shared Function createPage() As SGNode
        Dim page As New SGNode
        page.addChild(createImagesSection)
        createPage = page
    End Function

    Private Shared Function createImagesSection() As SGNode
        Dim section As SGNode = New SGNode(New SGVRectangle(0, 0, 707, 444))
        section.transform.Translate(5, 5)
        ' The page is one section offset by (5,5) with a 707 by 444 frame, holding a single
        ' SGVDemoImages visual that draws in the section's coordinates.
        Dim temp As New SGVDemoImages
        section.addChild(New SGNode(temp))
        createImagesSection = section
    End Function

End Class

End Namespace
