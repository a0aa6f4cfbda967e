' Does the host map editor's part: one tag in a map, and XMLGUI2 made for it in a window.
Module Example
    Sub Main(ByVal args As String())
        Dim map As New HaloMap.Map
        map.indexItem.Add(New HaloMap.IndexItem With {.tagClass = If(args.Length > 0, args(0), "weap")})

        Dim gui As New XMLLib.XMLGUI2(map, 0)
        gui.Size = gui.PreferredSize
        Dim window As New Form
        window.Text = gui.TagType & If(gui.TagHandled, "", " (no plugin)")
        window.AutoSize = True
        window.Controls.Add(gui)
        Application.Run(window)
    End Sub
End Module
