Public Class XMLGUI2Tests
    ' XMLGUI2 reads plugins from the folder under Application.StartupPath, which under
    ' dotnet test is the test host's folder, so the tests write their plugins there.
    Private Shared ReadOnly PluginFolder As String = Application.StartupPath & "\plugins"

    ' Does the host's part: a map holding one tag of the class, and the control made for it.
    Private Shared Function MakeGUI(ByVal tagClass As String) As XMLLib.XMLGUI2
        Dim map As New HaloMap.Map
        map.indexItem.Add(New HaloMap.IndexItem With {.tagClass = tagClass})
        Return New XMLLib.XMLGUI2(map, 0)
    End Function

    Private Shared Function MakeGUI(ByVal tagClass As String, ByVal plugin As String) As XMLLib.XMLGUI2
        IO.Directory.CreateDirectory(PluginFolder)
        IO.File.WriteAllText(PluginFolder & "\" & tagClass & ".xml", plugin)
        Return MakeGUI(tagClass)
    End Function

    Private Shared Function MakeWeapGUI() As XMLLib.XMLGUI2
        Return MakeGUI("weap", IO.File.ReadAllText(AppDomain.CurrentDomain.BaseDirectory & "/weap.xml"))
    End Function

    ' A value's label shows its display name; its input is named by it without spaces.
    Private Shared Sub AssertInput(ByVal group As Control, ByVal displayName As String, ByVal dataType As Object, ByVal offset As Integer)
        Assert.Contains(group.Controls.OfType(Of Label)(), Function(l) l.Text = displayName)
        Dim input As Object = group.Controls(displayName.Replace(" ", ""))
        Assert.Equal(dataType, input.DataType)
        Assert.Equal(offset, input.Offset)
    End Sub

    ' Under Mono a ToolTip hooks the MouseEnter event of each control that it gives a tip.
    Private Shared Function ToolTipOf(ByVal c As Control) As String
        Dim events As ComponentModel.EventHandlerList = GetType(ComponentModel.Component).GetProperty("Events", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(c)
        Dim key = GetType(Control).GetField("MouseEnterEvent", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing)
        Return CType(events(key).GetInvocationList().Single().Target, ToolTip).GetToolTip(c)
    End Function

    <Fact>
    Public Sub TagWithPluginShowsMainAndTheStructOfItsReflexive()
        Dim gui = MakeWeapGUI()

        Assert.True(gui.TagHandled)
        Dim main = Assert.IsType(Of GroupBox)(Assert.Single(gui.Controls))
        Assert.Equal("Main", main.Text)
        AssertInput(main, "Zoom Level", XMLLib.XMLPluginTextBox.PluginDataType.tFloat, &H4)
        Assert.Equal("Magnification of the scope", ToolTipOf(main.Controls("ZoomLevel")))
        AssertInput(main, "Rounds Per Clip", XMLLib.XMLPluginTextBox.PluginDataType.tShort, &H8)
        AssertInput(main, "Magazines", XMLLib.XMLPluginComboBox.PluginDataType.reflexive, &HC)
        AssertInput(main, "Projectile", XMLLib.XMLPluginTextBox.PluginDataType.tDword, &H18)
        Dim magazines = main.Controls.OfType(Of GroupBox)().Single()
        Assert.Equal("Magazines", magazines.Text)
        AssertInput(magazines, "Magazine Label", XMLLib.XMLPluginTextBox.PluginDataType.tString32, &H0)
        AssertInput(magazines, "Magazine Items", XMLLib.XMLPluginComboBox.PluginDataType.reflexive, &H20)
        Dim magazineItems = magazines.Controls.OfType(Of GroupBox)().Single()
        AssertInput(magazineItems, "Equipment", XMLLib.XMLPluginTextBox.PluginDataType.tWord, &H2)
        ' A display name that Main also has is shown in this struct too.
        AssertInput(magazineItems, "Rounds Per Clip", XMLLib.XMLPluginTextBox.PluginDataType.tShort, &H0)
        ' The row after the reflexive shows below its struct's group, and inside Main.
        Dim projectile = main.Controls("Projectile")
        Assert.InRange(projectile.Top, magazines.Bottom, main.Height - projectile.Height)
    End Sub

    <Fact>
    Public Sub UnloadEmptiesTheControlAndLoadPluginBuildsItAgain()
        Dim gui = MakeWeapGUI()
        Dim mainRows = gui.Controls("Main").Controls.Count

        gui.Unload()
        Assert.Empty(gui.Controls)
        Assert.True(gui.LoadPlugin())
        Assert.Equal(mainRows, gui.Controls("Main").Controls.Count)
    End Sub

    <Fact>
    Public Sub OnlyMainAndTheStructsOfItsReflexivesAreBuilt()
        Dim gui = MakeGUI("rule", "<plugin>" &
            "<struct><name>Other</name><size>4</size><value><type>float</type><offset>0</offset><name>Lost</name></value></struct>" &
            "<struct><name>Main</name><size>20</size><value><type>bitmask32</type><offset>0</offset><name>Flags</name></value>" &
            "<value><type>reflexive</type><offset>4</offset><name>Missing</name></value>" &
            "<value><type>reflexive</type><offset>8</offset><name>Inner</name></value></struct>" &
            "<struct><name>Inner</name><size>12</size><value><type>reflexive</type><offset>0</offset><name>Missing</name></value></struct></plugin>")

        ' A bitmask32 builds nothing, and a reflexive that names no struct builds only its row, in
        ' each struct that has it.
        Dim main = Assert.IsType(Of GroupBox)(Assert.Single(gui.Controls))
        Assert.Equal(5, main.Controls.Count)
        AssertInput(main, "Missing", XMLLib.XMLPluginComboBox.PluginDataType.reflexive, &H4)
        AssertInput(main.Controls.OfType(Of GroupBox)().Single(), "Missing", XMLLib.XMLPluginComboBox.PluginDataType.reflexive, &H0)
    End Sub

    <Fact>
    Public Sub APluginThatCannotBeReadThrows()
        Assert.Throws(Of Xml.XmlException)(Function() MakeGUI("bad1", "<plugin><struct>"))
        Assert.Throws(Of InvalidCastException)(Function() MakeGUI("bad2", "<plugin><struct><name>Main</name><size>big</size></struct></plugin>"))
    End Sub

    <Fact>
    Public Sub TagWithoutPluginHoldsNothing()
        Dim gui = MakeGUI("nopl")

        Assert.False(gui.TagHandled)
        Assert.Equal("nopl", gui.TagType)
        Assert.Empty(gui.Controls)
    End Sub
End Class
