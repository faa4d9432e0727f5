Imports Xunit

' Version comparison; reflection helpers, xNow, version and machine info.
Public Class CoreVersionTests

    Public Class Target
        Public Qty As Integer
        Public Since As Date
        Public Property Paid As Boolean
        Public Property Rate As Double
    End Class

    <Theory>
    <InlineData("1.2.10", "1.2.9", 1)>
    <InlineData("1.2", "1.2", 0)>
    <InlineData("1.2.1", "1.2", 1)>
    <InlineData("1.2", "1.2.1", -1)>
    Public Sub VersionComparer_ComparesPartByPart(X As String, Y As String, Sign As Integer)
        Assert.Equal(Sign, Math.Sign(VersionComparer.Comparer.Compare(X, Y)))
    End Sub

    <Fact>
    Public Sub VersionComparer_RefusesText()
        Assert.Throws(Of InvalidCastException)(Function() VersionComparer.Comparer.Compare("1.a", "1.2"))
        Assert.True(New Version(2, 26).IsCompatible("2.26.1"))
        Assert.False(New Version(2, 26).IsCompatible("2.25.9"))
        Assert.ThrowsAny(Of ArgumentException)(Function() New Version(2, 26).IsCompatible("x"))
    End Sub

    <Fact>
    Public Sub Reflection_SetsAndGetsByNameWithConversion()
        Dim T As New Target
        xReflection.SetValue(T, "Qty", "5")
        xReflection.SetValue(T, "Since", "2021-06-08")
        xReflection.SetValue(T, "Paid", "1")
        xReflection.SetValue(T, "Rate", "1.5")
        xReflection.SetValue(T, "Nothing", "x")
        Assert.Equal({"5", "True", "1.5"}, {xReflection.GetValue(T, "Qty"), xReflection.GetValue(T, "Paid"), xReflection.GetValue(T, "Rate")}.Select(Function(v) v.ToString))
        Assert.Equal(#6/8/2021#, T.Since)
        Assert.Null(xReflection.GetValue(T, "Nothing"))
        Assert.Equal(Date.MinValue, xReflection.ConvertValue(GetType(Date), "0000-00-00"))
    End Sub

    <Fact>
    Public Sub Now_AndTheMachineInfo()
        Assert.InRange(xNow.xNow.Now, Date.Now.AddSeconds(-5), Date.Now.AddSeconds(5))
        Assert.Equal(Date.Today, xNow.xNow.Today)
        Assert.Equal(Environment.UserName, Username_WithoutDomain)
        Assert.Equal(Environment.MachineName, ComputerName)
        Dim Info = AppInfo()
        Assert.Contains("Version: " & ApplicationVersion() & vbCrLf, Info)
        Assert.Contains("ComputerName: " & Environment.MachineName & vbCrLf & "UserName: " & Username() & vbCrLf, Info)
        Assert.Matches("^\d+\.\d+\.\d+\.\d+$", ApplicationVersion)
    End Sub

End Class
