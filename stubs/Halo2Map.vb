' Stand-in for the map library's map class. LoadH2Map opens the map at MapLocation and works out
' mapMagic, the difference between a pointer in the map and its position in the file, from the
' map's header and index.
Namespace H2Map
    Public Class Halo2Map
        Public MapLocation As String
        Public mapMagic As Integer
        Public Sub LoadH2Map()
            Using br As New BinaryReader(File.OpenRead(MapLocation))
                br.BaseStream.Seek(&H10, SeekOrigin.Begin)
                Dim indexOffset As Integer = br.ReadInt32()
                Dim indexSize As Integer = br.ReadInt32()
                br.BaseStream.Seek(indexOffset, SeekOrigin.Begin)
                Dim primaryMagic As Integer = br.ReadInt32() - (indexOffset + 32)
                br.BaseStream.Seek(indexOffset + 8, SeekOrigin.Begin)
                Dim tagListPointer As Integer = br.ReadInt32()
                ' The first tag entry is class, id, meta pointer and meta size. Its meta starts
                ' right after the index.
                br.BaseStream.Seek(tagListPointer - primaryMagic + 8, SeekOrigin.Begin)
                mapMagic = br.ReadInt32() - (indexOffset + indexSize)
            End Using
        End Sub
    End Class
End Namespace
