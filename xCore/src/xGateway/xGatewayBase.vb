Namespace xCore.xGateway
    Public Class xGatewayBase

        Public xKey As String
        Public xVersion As String
        Public xSoftwareName As String
        Public xSoftwareVersion As String
        Public xComputerName As String
        Public xUserName As String
        Public xCommand As String
        Public xDeviceSerialNumber As String
        Public xCardNum As String
        Public xExp As String
        Public xCVV As String
        Public xStreet As String
        Public xZip As String
        Public xAuthCode As String
        Public xCardPresent As String
        Public xMagstripe As String
        Public xEncryptedSwipe As String
        Public xDUKPT As String
        Public xName As String
        Public xToken As String
        Public xInvoice As String
        Public xTerminalNum As String
        Public xPONum As String
        Public xComments As String
        Public xDescription As String
        Public xIP As String
        Public xEmail As String
        Public xFax As String
        Public xPOSEntryMode As String
        Public xTerminalEntryCapability As String
        Public xRouting As String
        Public xAccount As String
        Public xHash As String
        Public xSecurityPIN As String
        Public xCustomerID As String
    End Class
End Namespace
