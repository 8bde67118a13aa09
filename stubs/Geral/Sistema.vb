' Stand-in for the maker's Geral library (class Sistema). LigaBD only creates and drops it.
Namespace Geral
    Public Class Sistema
    End Class
End Namespace
