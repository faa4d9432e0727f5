Public Module xIO_F

    ''' <summary>
    ''' The newest .NET Framework build this machine runs, as named on the CDN ("net48", "net45" or "net40").
    ''' </summary>
    Public Function GetLatestDotNetVersion() As String
        Using NDPKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full\")
            Dim Release As Int32 = If(NDPKey Is Nothing, 0, NzInt(NDPKey.GetValue("Release"), 0))
            If Release >= 528040 Then Return "net48"
            If Release >= 378389 Then Return "net45"
            Return "net40"
        End Using
    End Function

End Module
