''' <summary>
''' Holds no members; only declares the type in garsaLor.
''' </summary>
Public Class dsPORCEntry

End Class
