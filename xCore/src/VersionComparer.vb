' Orders dotted version strings numerically part by part, so "1.10" sorts after "1.9".
Namespace xCore
''' <summary> Compares dotted version strings part by part. </summary>
Public Class VersionComparer
    Implements IComparer(Of String)

    Public Shared Property Comparer As VersionComparer = New VersionComparer

    Public Function Compare(ByVal x As String, ByVal y As String) As Integer Implements IComparer(Of String).Compare

        Dim XParts() As String = x.Split("."c)
        Dim YParts() As String = y.Split("."c)

        For i As Integer = 0 To XParts.Length - 1
            If YParts.Length <= i Then Return 1
            ' Only the sign of this difference matters; a non-numeric part makes CInt throw.
            If CInt(XParts(i)) <> CInt(YParts(i)) Then Return CInt(XParts(i)) - CInt(YParts(i))
        Next

        ' With equal common parts the shorter string sorts first, e.g. "1.2" before "1.2.0".
        Return XParts.Length.CompareTo(YParts.Length)

    End Function

End Class
End Namespace
