Namespace xCore.xGateway.Transaction
    Public Class Request
        Inherits xGatewayBase
        Implements xCore.IymwDictionary

        Public Property AdditionalParameters As solvodexDictionary = New solvodexDictionary Implements IymwDictionary_Core.AdditionalParameters
        Public Property ListType As solvodexDictionary.EnumListTypes = solvodexDictionary.EnumListTypes.Fields Implements IymwDictionary.ListType

        Public xCommandType As EnumCommandType

        Public xHealthcareAmount As Decimal
        Public xTransitAmount As Decimal
        Public xCopayAmount As Decimal
        Public xRxAmount As Decimal
        Public xVisionAmount As Decimal
        Public xClinicalAmount As Decimal
        Public xDentalAmount As Decimal
    End Class
End Namespace
