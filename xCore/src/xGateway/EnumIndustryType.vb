' Industry categories, with none first and so the default zero value.
Namespace xCore.xGateway
    Public Enum EnumIndustryType
        none
        retail
        moto
        ecommerce
        autorental
        lodging
        restaurant
        supermarket
    End Enum
End Namespace
