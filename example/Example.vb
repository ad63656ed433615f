' Does the editor's part: opens the map, selects the tag, shows the plug-in and runs it.
' Example.exe <map file> [<tag type> <tag offset in hex>]
Module Example
    Sub Main(ByVal args() As String)
        entity.Maps.map(0) = New entity.OpenMap With {.filePath = args(0)}
        If args.Length >= 3 Then
            entity.Maps.map(0).SelectedMeta = New entity.TagMeta With {.type = args(1), .offset = Convert.ToInt32(args(2), 16)}
        End If
        Dim plugin As New XML_Plugin_Reader.ExampleLibrary.ExampleLibrary
        Dim form As New Form With {.Text = plugin.PluginName, .Size = New Size(820, 700)}
        form.Controls.Add(plugin)
        form.Show()
        plugin.Run(0, New ToolStripProgressBar)
        Application.Run(form)
    End Sub
End Module
