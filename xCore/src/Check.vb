' Check-payment field validators nested in solvodexValidate. Each one takes raw text and returns
' an error message, or an empty string when the value passes. Under Option Compare Text, string
' comparisons here ignore case.
Option Compare Text

Namespace xCore
    Partial Public Class solvodexValidate
        Public Class Check
            Public Shared Function Micr(data As String) As String
                If data.Trim = "" Or data.Contains("?") Or data.Contains("@") Then
                    Return "Invalid MICR"
                End If

                Return ""
            End Function

            Public Shared Function Routing(data As String) As String
                data = data.Trim
                If Not IsNumeric_0to9(data) Then
                    Return "Invalid Value"
                End If

                If Len(data) <> 9 Then
                    Return F("Invalid Length ({0})", Len(data))
                End If

                ' The weights repeat 3, 7, 1 across the nine digits, and the total must be a
                ' nonzero multiple of ten. For 123456780 the total is 3+14+3+12+35+6+21+56+0 =
                ' 150, so it passes. All zeros total 0 and fail.
                Dim _total As Integer = 0
                For i As Integer = 0 To data.Length - 1
                    Dim _digit As Integer = NzInt(data(i), 0)

                    Select Case i
                        Case 0, 3, 6
                            _total += (_digit * 3)
                        Case 1, 4, 7
                            _total += (_digit * 7)
                        Case 2, 5, 8
                            _total += (_digit * 1)
                    End Select
                Next

                If _total = 0 Or (_total Mod 10) <> 0 Then
                    Return "Invalid"
                End If

                Return ""
            End Function

            Public Shared Function Account(data As String) As String
                If Not IsNumeric_0to9(data) Then
                    Return "Invalid Value"
                End If

                ' This runs before the length test. A 15 to 19 digit value that passes LuhnCheck
                ' and gets a nonzero CreditCards.CreditCardType is reported as a card number, not
                ' as a bad length. Unlike Routing, the input is not trimmed.
                If data.Length >= 15 AndAlso data.Length <= 19 AndAlso CreditCard.LuhnCheck(data) AndAlso CreditCards.CreditCardType(data) <> 0 Then
                    Return "Invalid Account Number (CC)"
                End If

                If Len(data) < 4 OrElse Len(data) > 17 Then
                    Return F("Invalid Length ({0})", Len(data))
                End If

                Return ""

            End Function

            Public Shared Function CheckNum(data As String) As String
                ' Empty passes as no check number. Otherwise the value must be all digits and not
                ' zero, so 000 fails.
                If data <> "" And (Not IsNumeric_0to9(data) OrElse NzDec(data, 0D) = 0D) Then
                    Return "Invalid Value"
                End If

                Return ""
            End Function
        End Class
    End Class
End Namespace
