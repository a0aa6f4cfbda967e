' Builds a Windows Forms editor for one map tag from an XML plugin file named after the tag's
' class in the "plugins" folder under the application's startup path. The constructor reads the
' tag class, and when a matching plugin exists, LoadPlugin finds the struct named "Main" and hands
' it to ProcessStruct. ProcessStruct turns each value of that struct into a label plus a text box
' or combo box, and for reflexive values recurses into the struct of the same name, nesting its
' group box. The processedItems collection is shared by every call and keeps any row or struct
' from being built twice; Unload clears it along with the controls. The three small classes carry
' the offset, data type or bit that each generated control stands for.
Partial Public Class XMLGUI2

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    Private _tagType As String
    ''' <summary>
    ''' Holds keys of the form "&lt;struct&gt;/&lt;name&gt;_reflexive", "&lt;struct&gt;/&lt;name&gt;_text"
    ''' and "&lt;name&gt;_struct". It lives for the whole control and across recursion, so each item
    ''' is built at most once.
    ''' </summary>
    Private processedItems As New Collection
    Private gy As Integer = 0

    Public Sub New(ByRef map As HaloMap.Map, ByVal indexID As Integer)
        MyBase.New()
        InitializeComponent()
        ' The tag class chosen here decides which plugin file TagHandled and LoadPlugin look for.
        _tagType = map.indexItem(indexID).tagClass


        ' With no plugin file the control is left empty and LoadPlugin is never called.
        If Not TagHandled Then
            Exit Sub
        End If

        LoadPlugin()

    End Sub

    ''' <summary>
    ''' Clearing processedItems matters as much as removing the controls: otherwise a later build
    ''' would find every key already present and add no rows.
    ''' </summary>
    Public Sub Unload()
        Me.Controls.Clear()
        processedItems.Clear()
    End Sub

    ''' <summary>
    ''' True only when "&lt;startup path&gt;\plugins\&lt;tag class&gt;.xml" exists; LoadPlugin opens
    ''' that same path.
    ''' </summary>
    Public ReadOnly Property TagHandled()
        Get
            If IO.File.Exists(System.Windows.Forms.Application.StartupPath & "\plugins\" & _tagType & ".xml") Then Return True
            Return False
        End Get
    End Property

    Public ReadOnly Property TagType() As String
        Get
            Return _tagType
        End Get
    End Property

    ''' <summary>
    ''' XmlDocument.Load throws if the file is missing or malformed, so callers should check
    ''' TagHandled first; on success the result is always True.
    ''' </summary>
    Public Function LoadPlugin() As Boolean
        Dim PluginDoc As New Xml.XmlDocument
        PluginDoc.Load(System.Windows.Forms.Application.StartupPath & "\plugins\" & Me.TagType & ".xml")
        Dim node As Xml.XmlNode

        'find our main struct
        For Each node In PluginDoc.SelectNodes("/plugin/*")
            ' Only direct children of the plugin element are searched, and a struct is recognised
            ' as the main one when its first child holds exactly "Main".
            If node.Name = "struct" AndAlso node.ChildNodes.Item(0).InnerXml = "Main" Then
                'found the main struct in the plugin
                Me.Controls.Add(ProcessStruct(node, node.ChildNodes.Item(0).InnerXml))
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Expects xmlN's first child to hold the struct name and its second its size; each value child
    ''' is read by position as type, hex offset, display name and an optional tooltip. Rows are 20
    ''' pixels tall and start at 20, with labels at x=8 and controls at x=125.
    ''' </summary>
    Private Function ProcessStruct(ByVal xmlN As System.Xml.XmlNode, ByVal strName As String) As System.Windows.Forms.GroupBox
        Dim strNodeName, strStructNodeName As String
        Dim tXMLNode, tStructNode As System.Xml.XmlNode
        Dim NameOffset As Integer = 20
        Dim X As Integer = 8
        Dim nGroup As New System.Windows.Forms.GroupBox

        nGroup.Name = xmlN.ChildNodes.Item(0).InnerText
        nGroup.Text = xmlN.ChildNodes.Item(0).InnerText
        nGroup.Width = 280
        nGroup.Height = 300
        ' CInt throws if the second child's text is not numeric.
        Dim sizeVal As Integer = CInt(xmlN.ChildNodes.Item(1).InnerText)
        Dim boolFound As Boolean
        Dim y As Integer = 0

        Console.WriteLine(GetPathFromNode(xmlN) & "/value    :    " & xmlN.ChildNodes.Item(0).InnerXml)
        ' GetPathFromNode gives an absolute path such as "/plugin/struct/value", which selects the
        ' values of every struct in the document, not just this one; the check below keeps only
        ' those whose struct name equals strName.
        For Each tXMLNode In xmlN.SelectNodes(GetPathFromNode(xmlN) & "/value")
            If tXMLNode.ParentNode.ChildNodes.Item(0).InnerXml = strName Then
                Select Case tXMLNode.ChildNodes.Item(0).InnerText
                    Case "reflexive"
                        boolFound = False
                        'Check if this node has been done before
                        For Each strNodeName In processedItems
                            ' Keys drop spaces from the display name, so "Sub Items" and
                            ' "SubItems" in the same struct count as one row.
                            If strNodeName = strName & "/" & tXMLNode.ChildNodes.Item(2).InnerText.Replace(" ", "") & "_reflexive" Then boolFound = True
                        Next
                        If Not boolFound Then
                            'no node for this. add one
                            Dim xComboBox As New XMLLib.XMLPluginComboBox
                            Dim xText As New Label

                            xComboBox.DataType = XMLPluginComboBox.PluginDataType.reflexive
                            ' The offset is written in hex in the plugin; strHexToDec converts it
                            ' and CInt makes it an Integer.
                            xComboBox.Offset = CInt(HMTLib.HMTUtility.strHexToDec(tXMLNode.ChildNodes.Item(1).InnerText))
                            xComboBox.Name = tXMLNode.ChildNodes.Item(2).InnerText.Replace(" ", "")
                            AddHandler xComboBox.SelectedIndexChanged, AddressOf UpdateReflexiveBlock

                            xComboBox.Location = New System.Drawing.Point(125, NameOffset)
                            nGroup.Controls.Add(xComboBox)

                            xText.Text = tXMLNode.ChildNodes.Item(2).InnerText
                            xText.Location = New System.Drawing.Point(8, NameOffset)
                            xText.Size = New System.Drawing.Size(120, 20)
                            nGroup.Controls.Add(xText)
                            ' The key is added before recursing so that the same reflexive is not
                            ' shown twice in this struct.
                            processedItems.Add(strName & "/" & xComboBox.Name & "_reflexive")

                            NameOffset += 20

                            ' The nested struct is found by the value's display name with its
                            ' spaces kept, while the combo box name has them removed.
                            For Each tStructNode In xmlN.OwnerDocument.SelectNodes("plugin/*")
                                If tStructNode.Name = "struct" AndAlso tStructNode.ChildNodes.Item(0).InnerText = tXMLNode.ChildNodes.Item(2).InnerText Then
                                    'found the right structure, now we make sure we haven't already made this group

                                    'Check if this node has been done before
                                    boolFound = False
                                    For Each strStructNodeName In processedItems
                                        ' A struct whose "_struct" key is already present is not
                                        ' nested again, even under a different parent.
                                        If strStructNodeName = tStructNode.ChildNodes.Item(0).InnerText & "_struct" Then boolFound = True
                                    Next
                                    If Not boolFound Then
                                        Dim GroupBox As System.Windows.Forms.GroupBox = ProcessStruct(tStructNode, tStructNode.ChildNodes.Item(0).InnerXml)
                                        ' The nested group sits below the rows added so far and
                                        ' pushes later rows down by its full height.
                                        GroupBox.Location = New System.Drawing.Point(X, NameOffset)
                                        nGroup.Controls.Add(GroupBox)
                                        NameOffset += GroupBox.Height
                                    End If

                                End If
                            Next
                        End If
                    ' Values of type bitmask32, like any type not listed here, add no row.
                    Case "bitmask32"
                    Case "float", "id16", "id32", "string32", "short"
                        'check if the node has been done before
                        boolFound = False
                        For Each strNodeName In processedItems
                            ' Keys hold the struct's name, so a field name already shown in
                            ' another struct is still shown in this one.
                            If strNodeName = strName & "/" & tXMLNode.ChildNodes.Item(2).InnerText.Replace(" ", "") & "_text" Then boolFound = True
                        Next

                        If Not boolFound Then
                            'We haven't done this variable yet
                            Dim nTextBox As New XMLLib.XMLPluginTextBox
                            Dim xLabel As New Label
                            ' Plugin type names map onto the text box enum: id32 becomes tDword
                            ' and id16 becomes tWord.
                            Select Case tXMLNode.ChildNodes.Item(0).InnerText
                                Case "float"
                                    nTextBox.DataType = XMLPluginTextBox.PluginDataType.tFloat
                                Case "id16"
                                    nTextBox.DataType = XMLPluginTextBox.PluginDataType.tWord
                                Case "id32"
                                    nTextBox.DataType = XMLPluginTextBox.PluginDataType.tDword
                                Case "string32"
                                    nTextBox.DataType = XMLPluginTextBox.PluginDataType.tString32
                                Case "short"
                                    nTextBox.DataType = XMLPluginTextBox.PluginDataType.tShort
                            End Select
                            nTextBox.Offset = CInt(HMTLib.HMTUtility.strHexToDec(tXMLNode.ChildNodes.Item(1).InnerText))
                            nTextBox.Name = tXMLNode.ChildNodes.Item(2).InnerText.Replace(" ", "")

                            ' A fourth child, when present, becomes the text box tooltip; the
                            ' tooltip is owned by the designer's components container.
                            If tXMLNode.ChildNodes.Count > 3 Then
                                'tooltip time
                                Dim ToolTip As New System.Windows.Forms.ToolTip(components)
                                ToolTip.SetToolTip(nTextBox, tXMLNode.ChildNodes.Item(3).InnerText)
                            End If

                            'Add our new node
                            nTextBox.Size = New System.Drawing.Size(100, 8)
                            nTextBox.Location = New System.Drawing.Point(125, NameOffset)
                            nGroup.Controls.Add(nTextBox)

                            'Add our label
                            xLabel.Text = tXMLNode.ChildNodes.Item(2).InnerText
                            xLabel.Location = New System.Drawing.Point(8, NameOffset)
                            xLabel.Size = New System.Drawing.Size(120, 20)
                            nGroup.Controls.Add(xLabel)

                            'add to list of processed items
                            processedItems.Add(strName & "/" & nTextBox.Name & "_text")
                            NameOffset += 20
                        End If
                End Select
            End If
        Next

        ' The group is as tall as its rows, with room for its bottom edge.
        nGroup.Size = New System.Drawing.Size(nGroup.Width, NameOffset + 8)
        ' The struct key is recorded only once all its rows and nested groups are built.
        processedItems.Add(xmlN.ChildNodes.Item(0).InnerXml & "_struct")
        Return nGroup
    End Function

    Private Sub UpdateReflexiveBlock(ByVal sender As Object, ByVal e As EventArgs)

    End Sub

    ''' <summary>
    ''' Joins the names of the node and its ancestors, root first, for example "/plugin/struct" for
    ''' a struct element. The path has no positions, so it matches every same-named sibling.
    ''' </summary>
    Private Function GetPathFromNode(ByVal baseNode As System.Xml.XmlNode) As String
        Dim xNode As System.Xml.XmlNode
        Dim strPath As String = ""
        Dim nodeList As System.Xml.XmlNodeList = baseNode.SelectNodes("ancestor-or-self::*")

        For Each xNode In nodeList
            strPath = strPath & "/" & xNode.Name
        Next

        Return strPath
    End Function
End Class

Public Class XMLPluginTextBox
    Inherits System.Windows.Forms.TextBox

    ''' <summary>
    ''' Numbering starts at 1, so tDword=1, tWord=2, tString32=3, tFloat=4 and tShort=5.
    ''' </summary>
    Public Enum PluginDataType As Byte
        tDword = 1
        tWord
        tString32
        tFloat
        tShort
    End Enum

    ''' <summary>
    ''' Public fields back the Offset and DataType properties, so either can be set directly.
    ''' </summary>
    Public _offset As Integer
    Public _dataType As PluginDataType

    Public Sub New()

    End Sub

    Public Property Offset As Integer
        Get
            Return _offset
        End Get
        Set(ByVal Value As Integer)
            _offset = Value
        End Set
    End Property

    Public Property DataType As PluginDataType
        Get
            Return _dataType
        End Get
        Set(ByVal value As PluginDataType)
            _dataType = value
        End Set
    End Property

End Class

Public Class XMLPluginComboBox
    Inherits System.Windows.Forms.ComboBox

    Public Enum PluginDataType As Byte
        ''' <summary>
        ''' Numbering starts at 0; ProcessStruct only ever assigns reflexive.
        ''' </summary>
        reflexive = 0
        dword
        word
        string32
    End Enum

    Public _offset As Integer
    Public _dataType As PluginDataType

    Public Sub New()

    End Sub

    Public Property Offset As Integer
        Get
            Return _offset
        End Get
        Set(ByVal Value As Integer)
            _offset = Value
        End Set
    End Property

    Public Property DataType As PluginDataType
        Get
            Return _dataType
        End Get
        Set(ByVal value As PluginDataType)
            _dataType = value
        End Set
    End Property

End Class

''' <summary>
''' Unlike the other two classes this one inherits no control; it only pairs an offset with a bit
''' number.
''' </summary>
Public Class XMLPluginCheckBox

    Public _offset As Integer
    Public _bit As Integer

    Public Sub New()

    End Sub

    Public Property Offset As Integer
        Get
            Return _offset
        End Get
        Set(ByVal Value As Integer)
            _offset = Value
        End Set
    End Property

    Public Property Bit As Integer
        Get
            Return _bit
        End Get
        Set(ByVal Value As Integer)
            _bit = Value
        End Set
    End Property

End Class
