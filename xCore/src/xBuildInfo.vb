' Compile-time constants that record the source-control reference, commit hash and build timestamp
' of this build.
Namespace xCore
    Public Module xBuildInfo
        Public Const Build_Git_Ref As String = "rc/2021/05/05-2.26"
        Public Const Build_Git_SHA As String = "c4282670fcac1f7a3dda235dab2b806faf14db29"
        Public Const Build_Date As String = "2021-06-08 16:51:40"
    End Module
End Namespace
