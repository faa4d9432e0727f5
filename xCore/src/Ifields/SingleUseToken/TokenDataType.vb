' Kinds of single-use token data, with Unknown first and so the default zero value.
Namespace xCore.Ifields.SingleUseToken
    Public Enum TokenDataType
        Unknown
        CreditCard
        Cvv
        CheckingAccount
    End Enum
End Namespace
