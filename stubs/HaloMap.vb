' Stand-in for the host map editor's map library, which can't be had here: a map holds only
' its index of items, each with its tag class, filled by whoever makes the map.
Namespace HaloMap
    Public Class Map
        Public indexItem As New List(Of IndexItem)
    End Class

    Public Class IndexItem
        Public tagClass As String
    End Class
End Namespace
