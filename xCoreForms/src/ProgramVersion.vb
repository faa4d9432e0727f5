''' <summary>
''' A published build of a program, named "version_os_dotnet[-release]" (e.g. "2.26.2106.0824_x86_net48-beta").
''' </summary>
Public Class ProgramVersion

    Public ReadOnly VersionNumber As String = ""
    Public ReadOnly OsVersion As String = ""
    Public ReadOnly DotNetVersion As String = ""
    Public ReadOnly ReleaseType As String = ""

    Public Sub New(Version As String)
        Dim Parts As String() = Nz(Version, "").Trim.Split("_"c)
        VersionNumber = Parts(0)
        If Parts.Length > 1 Then OsVersion = Parts(1)
        If Parts.Length > 2 Then
            Dim DotNet As String() = Parts(2).Split(New Char() {"-"c}, 2)
            DotNetVersion = DotNet(0)
            If DotNet.Length > 1 Then ReleaseType = DotNet(1)
        End If
    End Sub

    Public ReadOnly Property FriendlyReleaseType As String
        Get
            If ReleaseType = "" Then Return "Stable"
            Return StrConv(ReleaseType, VbStrConv.ProperCase)
        End Get
    End Property

    Public ReadOnly Property FriendlyOsVersion As String
        Get
            Select Case OsVersion.ToLower
                Case "x86" : Return "32-bit"
                Case "x64" : Return "64-bit"
                Case "anycpu" : Return "Any CPU"
                Case Else : Return OsVersion
            End Select
        End Get
    End Property

    Public ReadOnly Property FriendlyDotNetVersion As String
        Get
            '* "net48" -> ".NET 4.8", "net472" -> ".NET 4.7.2"
            If Not DotNetVersion.ToLower.StartsWith("net") OrElse DotNetVersion.Length < 4 Then Return DotNetVersion
            Return ".NET " & String.Join(".", DotNetVersion.Substring(3).Select(Function(C) C.ToString))
        End Get
    End Property

    Public Shared Operator >(Left As ProgramVersion, Right As ProgramVersion) As Boolean
        Return VersionComparer.Comparer.Compare(Left.VersionNumber, Right.VersionNumber) > 0
    End Operator

    Public Shared Operator <(Left As ProgramVersion, Right As ProgramVersion) As Boolean
        Return VersionComparer.Comparer.Compare(Left.VersionNumber, Right.VersionNumber) < 0
    End Operator

End Class
