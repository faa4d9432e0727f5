Namespace xCore
    ''' <summary>EMV values: the cryptogram type of tag 9F27, and the CAPK and AID records a reader is loaded with.</summary>
    Public Class xEMV

        Public Enum EnumCryptogram
            AAC
            TC
            ARQC
        End Enum

        ''' <summary>Bits 8-7 of tag 9F27 (Cryptogram Information Data): 00 AAC, 01 TC, 10 ARQC.</summary>
        Public Shared Function GetCryptogram(tag9F27 As String) As EnumCryptogram
            Select Case Convert.ToByte(tag9F27, 16) And &HC0
                Case &H40
                    Return EnumCryptogram.TC
                Case &H80
                    Return EnumCryptogram.ARQC
                Case Else
                    Return EnumCryptogram.AAC
            End Select
        End Function

        ''' <summary>A certification authority public key (hex strings).</summary>
        Public Class clsCAPK
            Public Property RID As String = ""
            Public Property PKIndex As String = ""
            Public Property Checksum As String = ""
            Public Property Exponent As String = ""
            Public Property Modulus As String = ""
        End Class

        ''' <summary>An application identifier (hex) and the acquirer it is loaded for.</summary>
        Public Class clsAID
            Public Property AID As String = ""
            Public Property AcquirerID As String = ""
        End Class

    End Class
End Namespace
