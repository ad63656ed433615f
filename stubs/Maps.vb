' Stand-in for the editor's open maps. map(n) is the map file of map n and the tag selected in
' it, SelectedMeta being Nothing while no tag is selected.
Namespace entity
    Public Class Maps
        Public Shared map(9) As OpenMap
    End Class
    Public Class OpenMap
        Public filePath As String
        Public SelectedMeta As TagMeta
    End Class
    Public Class TagMeta
        ''' <summary>The tag type's name, which names its layout file.</summary>
        Public type As String
        ''' <summary>The tag's position in the map file.</summary>
        Public offset As Integer
    End Class
End Namespace
