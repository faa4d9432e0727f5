' Reports the running application's version, install directory and product name, read from a
' Visual Basic ApplicationBase created with each xApplicationInfo instance.
Namespace xCore
Public Class xApplicationInfo
    ' current Version, per Properties/AssemblyInfo.vb

    Dim MyApplication As New Microsoft.VisualBasic.ApplicationServices.ApplicationBase

    ReadOnly Property Version As Version
        Get
            Return MyApplication.Info.Version
        End Get
    End Property
    ReadOnly Property DirectoryPath As String
        Get
            Return MyApplication.Info.DirectoryPath
        End Get
    End Property
    ReadOnly Property ProductName As String
        Get
            Return MyApplication.Info.ProductName
        End Get
    End Property


End Class
End Namespace
