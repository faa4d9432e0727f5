Namespace xCore.xGateway.Transaction
    Public Class Response
        Implements xCore.IymwDictionary

        Public Property AdditionalParameters As solvodexDictionary = New solvodexDictionary Implements IymwDictionary_Core.AdditionalParameters
        Public Property ListType As solvodexDictionary.EnumListTypes = solvodexDictionary.EnumListTypes.Fields Implements IymwDictionary.ListType

        Public xResult As String
        Public xStatus As String
        Public xError As String
        Public xRefNum As String
        Public xAuthCode As String
        Public xAuthAmount As String
        Public xAvsResultCode As String
        Public xCvvResultCode As String
        Public xEMVResponseData As String
        Public xBatch As String
        Public xSignature As String

        ''' <summary>Known keys fill the fields, the others go to AdditionalParameters.</summary>
        Public Sub New(ByVal Data As solvodexDictionary)
            Data.ToClass(Me)
        End Sub

        ''' <summary>Writes the signature (Base64 image) to a file.</summary>
        Public Sub xSignature_Save(ByVal FileName As String)
            Base64ToFile(xSignature, FileName)
        End Sub
    End Class
End Namespace
