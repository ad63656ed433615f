' Stand-in for the map library's BitMask: a 32-bit flag field worked on one bit (0 to 31) at a
' time.
Namespace H2Map
    Public Class BitMask
        Private mask As Integer
        Public Sub New(ByVal value As Integer)
            mask = value
        End Sub
        Public Function BitOn(ByVal bit As Integer) As Boolean
            Return (mask And (1 << bit)) <> 0
        End Function
        Public Sub ToggleBit(ByVal bit As Integer)
            mask = mask Xor (1 << bit)
        End Sub
        Public Function ToInt() As Integer
            Return mask
        End Function
    End Class
End Namespace
