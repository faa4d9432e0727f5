Imports System.Runtime.CompilerServices

Namespace xCore
    Public Class solvodexList
        Inherits List(Of String)
    End Class

    Public Module solvodexListExtensions
        <Extension()>
        Public Function RemoveEmpty(Value As List(Of String)) As List(Of String)
            Return Value.Where(Function(x) x <> "").ToList
        End Function
    End Module
End Namespace
