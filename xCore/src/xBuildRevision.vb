' Constants giving the build revision suffix as text and the patch as an integer.
Namespace xCore
    Public Module xBuildRevision
        Public Const MyAssemblyVersionCore_BuildRevision As String = ".2106.0824"
        Public Const MyAssemblyVersionCore_Patch As Integer = 21060824
    End Module
End Namespace
