' Authorization kinds, with Unknown first and so the default zero value.
Namespace xCore.xGateway
    Public Enum EnumFinalAuthInd
        Unknown
        PreAuth
        Final
    End Enum
End Namespace
