Option Explicit On
Option Strict On
Option Infer Off

Namespace xCore.xGateway
    Public Class RequestSettings
        Public xKey As String
        Public xVersion As String
        Public xSoftwareName As String
        Public xSoftwareVersion As String

        <DebuggerStepThrough()>
        Public Sub New(ByVal Key As String, ByVal API_Version As String, ByVal SoftwareName As String, ByVal SoftwareVersion As String)
            xKey = Key
            xVersion = API_Version
            xSoftwareName = SoftwareName
            xSoftwareVersion = SoftwareVersion
        End Sub
        <DebuggerStepThrough()>
        Public Sub New(ByVal Key As String, ByVal API_Version As String, ByVal ApplicationInfo As ApplicationServices.AssemblyInfo)
            Me.New(Key, API_Version, ApplicationInfo.ProductName, ApplicationInfo.Version.ToString())
        End Sub
        <DebuggerStepThrough()>
        Public Sub New(ByVal Key As String, ByVal API_Version As String)
            Me.New(Key, API_Version, solvodexCore.ApplicationProductName(), solvodexCore.ApplicationVersion())
        End Sub
        Public Sub New()
        End Sub
    End Class
    Public Class TempStore
        Implements xCore.IymwDictionary

        Public Property AdditionalParameters As solvodexDictionary = Nothing Implements IymwDictionary_Core.AdditionalParameters
        Public Property ListType As solvodexDictionary.EnumListTypes = solvodexDictionary.EnumListTypes.Fields Implements IymwDictionary.ListType

        Public xCardNum As String
        Public xExp As String
        Public xMagstripe As String
        Public xDUKPT As String
    End Class
End Namespace
