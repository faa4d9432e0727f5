Namespace xCore.xGateway.Receipt
    Public Enum EnumLanguage
        English
        Spanish
        French
    End Enum
End Namespace
