' Stand-in for the editor's plug-in base. The editor shows a plug-in as this UserControl and
' calls Run once a map tag is selected.
Namespace entity
    Public MustInherit Class EntityPlugin
        Inherits UserControl
        Public PluginName As String
        Public Author As String
        Public tagtype As String
        Public MustOverride Sub Run(ByVal mapnum As Integer, ByRef progress As ToolStripProgressBar)
    End Class
End Namespace
