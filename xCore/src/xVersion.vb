Namespace xCore
    Public Module xVersion
        Public Const MyAssemblyCopyrightYear As String = "2021"
        Public Const MyAssemblyVersionCore As String = "2.26.2106.0824"
        Public Const MyPaymentEngineAssemblyVersion As String = "2.26.2106.0824"

        Public Const MyReleaseChannel As String = "stable"
        Public Const AssemblyCompany As String = "Belvilix Development, Inc."
    End Module
End Namespace
