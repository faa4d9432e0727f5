' Miscellaneous validators nested in solvodexValidate. Each returns an error message, or an empty
' string when the value passes.
Option Compare Text

Namespace xCore
    Partial Public Class solvodexValidate
        Public Class Misc
            Public Shared Function IP(data As String) As String
                ' This is the same rule as Check.Micr: blank text, or a ? or @ anywhere, fails.
                If data.Trim = "" Or data.Contains("?") Or data.Contains("@") Then
                    Return "Invalid IP"
                End If

                Return ""
            End Function

            Public Shared Function TerminalNumber(data As String) As String
                ' Up to two characters after trimming pass, and blank passes too.
                If data.Trim.Length > 2 Then
                    Return F("Invalid Terminal Number Length ({0})", data.Trim.Length)
                End If

                Return ""
            End Function

            ''' <summary>
            ''' Only an AAC result from xEMV.GetCryptogram on tag 9F27 produces the message. TC,
            ''' ARQC and any other result return empty.
            ''' </summary>
            Public Shared Function ContactlessCardSupported(tag9F27 As String) As String
                Select Case xEMV.GetCryptogram(tag9F27)
                    Case xEMV.EnumCryptogram.AAC
                        Return "Card not supported on contactless interface. Please insert/swipe card."
                    Case xEMV.EnumCryptogram.TC
                    Case xEMV.EnumCryptogram.ARQC
                End Select

                Return ""
            End Function
        End Class
    End Class
End Namespace
