' Card-data validators nested in solvodexValidate, along with a Luhn helper and a test-number
' generator. Most validators return an error message, or empty on success. Exp and Exp_EBT_Basic
' throw instead, and the Boolean helpers answer true or false. Exp_Expired and Exp_Valid call Exp
' and decide by the text of the exception it throws, so those messages must stay in step with
' them. LuhnCheck is also used by Check.Account.
Option Compare Text

Imports System.Text.RegularExpressions

Namespace xCore
    Partial Public Class solvodexValidate
        Public Class CreditCard
            Public Shared ThrowEx As Boolean = True

            ''' <summary>
            ''' Commands starting with ebt need the six-character prefix to pass IsEbtBin and the
            ''' length to equal GetEbtLength for it; ebtw labels errors eWIC. Other commands get the
            ''' Luhn test, then the 13 to 19 length test.
            ''' </summary>
            Public Shared Function CreditCard(cardNumber As String, command As String) As String
                cardNumber = cardNumber.Trim

                If command.ToLower.StartsWith("ebt") Then
                    Dim x As String = If(command.ToLower.StartsWith("ebtw"), "eWIC", "EBT")
                    Dim _check As String = cardNumber.xLeft(6)
                    If Not IsEbtBin(_check) Then
                        Return F("Invalid {0} Card", x) & If(_check <> "", " (" & _check & ")", "")
                    End If

                    If cardNumber.Length <> GetEbtLength(_check) Then
                        Return F("Invalid {0} Card Length ({1})", x, cardNumber.Length)
                    End If
                Else
                    ' A number containing six asterisks skips every non-EBT check.
                    If cardNumber.Contains("******") Then
                        Return ""
                    End If

                    ' Each digit is shifted left one bit, which doubles it, when its distance from
                    ' the end is odd, and doubled values above 9 lose 9. For 79927398713 the sum
                    ' is 70, so it passes. An empty number sums to 0 and fails on length instead.
                    Dim _total As Integer = cardNumber.Select( _
                        Function(c, i) (AscW(c) - AscW("0")) << ((cardNumber.Length - i - 1) And 1) _
                    ).Sum( _
                        Function(n) If(n > 9, n - 9, n) _
                    )

                    If _total Mod 10 <> 0 Then
                        Return "Invalid Card"
                    End If

                    If cardNumber.Length < 13 Or cardNumber.Length > 19 Then
                        Return F("Invalid Card Length ({0})", cardNumber.Length)
                    End If
                End If

                Return ""
            End Function

            ''' <summary>
            ''' Returns empty for Nothing, blank, or text containing five asterisks or five x's in
            ''' either case. Otherwise it returns a message naming the magstripe or card number.
            ''' </summary>
            Public Shared Function CreditCard_OOS(ByVal cardNumber As String, magstripe As Boolean) As String
                If cardNumber Is Nothing Then
                    Return ""
                End If

                cardNumber = cardNumber.Trim.ToLower
                If cardNumber = "" Then
                    Return ""
                End If

                If cardNumber.Contains("*****") Or cardNumber.Contains("xxxxx") Then
                    Return ""
                End If

                Return If(magstripe, "Magstripe", "Cardnumber") & " must be masked"
            End Function

            Public Shared Function Token(data As String) As String
                If data.Trim.Length > 50 Then
                    Return "Invalid Token Length"
                End If

                Return ""
            End Function

            ''' <summary>
            ''' Empty comes back as empty. Anything else must be exactly four digits or it throws,
            ''' and valid input is returned unchanged.
            ''' </summary>
            Public Shared Function Exp_EBT_Basic(expiration As String) As String
                If expiration = "" Then
                    Return ""
                End If

                If expiration.Length <> 4 OrElse Not IsNumeric_0to9(expiration) Then
                    Throw New Exception("Invalid Expiration Date (EBT)")
                End If

                Return expiration
            End Function

            Public Shared Function Exp_EBT(expiration As String) As String
                ' Only the first two and last two trimmed characters are used, and they are built
                ' into month/01/year text for Date.TryParse under the current culture.
                expiration = F("{0}/{1}/{2}", Left(expiration.Trim, 2), "01", Right(expiration.Trim, 2))

                Dim _temp As Date = Nothing
                If Not Date.TryParse(expiration, _temp) Then
                    Return "Invalid Expiration Date"
                End If

                Dim _dt As Date = NzDate(expiration, Nothing)

                ' The card is good through its whole expiry month and counts as expired once
                ' TodayLambda reaches the first day of the following month.
                If TodayLambda() >= _dt.AddMonths(1) Then
                    Return "Expired Card"
                End If

                Return ""
            End Function

            Public Shared Function Exp(expiration As String, Optional throwEx As Boolean = True) As String
                expiration = expiration.Trim

                If expiration = "" Then
                    Return ""
                End If

                ' The 3 to 6 length limit applies before separators are stripped. So 03/25 passes
                ' with five characters and becomes 0325.
                If expiration.Length < 3 Or expiration.Length > 6 Then
                    Throw New Exception(F("Invalid Expiration Length ({0})", expiration.Length))
                End If

                expiration = Regex.Replace(expiration, "[^0-9]", "")

                ' After stripping, three or five digits mean a one-digit month: 325 becomes 0325
                ' and 12345 becomes 012345. The month is the first two digits, the year is 20 plus
                ' the last two, and the result is returned as MMYY.
                If expiration.Length = 3 Then
                    expiration = expiration.PadLeft(4, "0"c)
                End If

                If expiration.Length = 5 Then
                    expiration = expiration.PadLeft(6, "0"c)
                End If

                Dim _mm As String = Left(expiration, 2)
                Dim _yy As String = F("20{0}", Right(expiration, 2))

                Dim _dt As Date
                If Not Date.TryParse(F("{0}/{1}/{2}", _mm, "01", _yy), _dt) Then
                    Throw New Exception("Invalid Expiration Date")
                End If

                If TodayLambda() >= _dt.AddMonths(1) And throwEx Then
                    Throw New Exception("Expired Card")
                End If

                Return F("{0}{1}", _mm, Right(_yy, 2))
            End Function

            ''' <summary>
            ''' True only when Exp throws the message Expired Card, compared without regard to case.
            ''' Success, or any other failure, gives False.
            ''' </summary>
            Public Shared Function Exp_Expired(expiration As String) As Boolean
                Try
                    Exp(expiration)
                    Return False
                Catch ex As Exception
                    If ex.Message.ToLower = "expired card" Then
                        Return True
                    End If
                    Return False
                End Try
            End Function

            ''' <summary>
            ''' False only when Exp throws Invalid Expiration Date. Success and every other
            ''' exception, including Expired Card and length errors, give True.
            ''' </summary>
            Public Shared Function Exp_Valid(expiration As String) As Boolean
                Try
                    Exp(expiration)
                    Return True
                Catch ex As Exception
                    If ex.Message.ToLower = "invalid expiration date" Then
                        Return False
                    End If
                    Return True
                End Try
            End Function

            ''' <summary>
            ''' Works right to left, doubling every second digit from the end and taking 9 off
            ''' results above 9. The number passes when the total is a multiple of ten, and an empty
            ''' string passes with total 0.
            ''' </summary>
            Public Shared Function LuhnCheck(cardNumber As String) As Boolean
                Dim sum As Integer = 0
                Dim digit As Integer

                Dim second As Boolean = False
                Dim array() As Char = cardNumber.ToCharArray()

                For i As Integer = array.Length - 1 To 0 Step -1
                    digit = CInt(Fix(Char.GetNumericValue(array(i))))

                    If second Then
                        digit = digit * 2
                        If digit > 9 Then
                            digit = digit - 9
                        End If
                    End If
                    sum += digit

                    second = Not second
                Next

                Return (sum Mod 10) = 0
            End Function

            ''' <summary>
            ''' Keeps the last four digits of the input. The first digit sets the total length: 15
            ''' after a leading 3, otherwise 16. When that digit's flag is set, it is swapped for a
            ''' fixed six-digit prefix. Input with four or fewer digits gets prefix 999999.
            ''' </summary>
            Public Shared Function GenerateToken_Luhn(ByVal maskedCardNumber As String, ByVal useValidAmexBin As Boolean, ByVal useValidVisaBin As Boolean, ByVal useValidMCBin As Boolean, ByVal useValidDiscoverBin As Boolean) As String
                Try
                    Logger.Log("Enter")
                    Dim temp As String = solvodexExtensions.RemoveNonNumerics(maskedCardNumber, False)

                    Dim bin As String = If(temp.Length > 4, Left(temp, 1), "9")
                    Dim last4 As String = Right(temp, 4)

                    Dim padding As Integer

                    Select Case bin
                        Case "3"
                            If useValidAmexBin Then
                                bin = "371559"
                            End If

                            padding = 15 - bin.Length - last4.Length
                        Case "4"
                            If useValidVisaBin Then
                                bin = "448275"
                            End If

                            padding = 16 - bin.Length - last4.Length
                        Case "5"
                            If useValidMCBin Then
                                bin = "546616"
                            End If

                            padding = 16 - bin.Length - last4.Length
                        Case "6"
                            If useValidDiscoverBin Then
                                bin = "601100"
                            End If

                            padding = 16 - bin.Length - last4.Length
                        Case "9"
                            bin = "999999"
                            padding = 16 - bin.Length - last4.Length
                        Case Else
                            padding = 16 - bin.Length - last4.Length
                    End Select

                    ' Thread sleep is used to generate a different random numbers, because the Random class by default uses the currently elapsed time in its generation.
                    Threading.Thread.Sleep(20)
                    ' padding counts the places between prefix and last four. Random.Next has an
                    ' exclusive upper bound and yields padding-1 digits, which leaves one place
                    ' for the check digit. A six-digit prefix on 16 gives padding 6 and a middle
                    ' of 10000 to 99998.
                    Dim midDigits As String = Nz(New Random().Next(NzInt("1" & StrDup(padding - 2, "0"c), 0), NzInt(StrDup(padding - 1, "9"c), 0)), "")

                    ' With a four-digit tail the trial digit sits in an undoubled position, so the
                    ' ten candidates cover every remainder and exactly one passes.
                    For i As Integer = 0 To 9
                        Dim token As String = bin & midDigits & i.ToString & last4

                        If LuhnCheck(token) Then
                            Return token
                        End If
                    Next

                    Throw New Exception("Unable to validate card")
                Catch ex As Exception
                    Throw Logger.LogException(ex, "")
                Finally
                    Logger.Log("Exit")
                End Try
            End Function

            ''' <summary>
            ''' Each number is start followed by i, zero-padded to 16 characters in total. Start
            ''' 4000 with count 2 gives 4000000000000000 and 4000000000000001.
            ''' </summary>
            Public Shared Sub GenerateCreditCards(start As Long, count As Long)
                For i As Long = 0 To count - 1
                    LuhnCheck(start.ToString + i.ToString.PadLeft(16 - start.ToString.Length, "0"c))
                Next
            End Sub

            ''' <summary>
            ''' NL and NA skip the checks. Otherwise a card that CreditCards.CreditCardType
            ''' classifies as Amex needs four characters, and every other type needs three.
            ''' </summary>
            Public Shared Function CVV(cv As String, cardNumber As String) As String
                cv = cv.Trim
                If cv.In({"NL", "NA"}) Then
                    Return ""
                End If

                If cv.Length = 0 Or cv.Length > 4 Then
                    Return F("Invalid CVV Length ({0})", cv.Length)
                End If

                Dim cardType As CreditCards.EnumCardTypes = CreditCards.CreditCardType(cardNumber)

                If cardType = CreditCards.EnumCardTypes.Amex Then
                    If cv.Length <> 4 Then
                        Return F("Invalid CVV Length ({0})", cv.Length)
                    End If
                Else
                    If cv.Length <> 3 Then
                        Return F("Invalid CVV Length ({0})", cv.Length)
                    End If
                End If

                Return ""
            End Function

            Public Shared Function DUKPT(data As String, Optional validateLength As Boolean = False) As Boolean
                ' Data containing a space, an equals sign, swipe or xevt, in any case, fails. With
                ' validateLength the length must also be 32 or 36.
                If data.Contains(" ") Or data.Contains("=") Or data.ToLower.Contains("swipe") Or data.ToLower.Contains("xevt") Then
                    Return False
                End If

                If validateLength AndAlso (Not data.Length = 32 And Not data.Length = 36) Then
                    Return False
                End If

                Return True
            End Function

            ''' <summary>
            ''' True for Nothing, blank, or any text containing an asterisk or an x in either case,
            ''' and False otherwise.
            ''' </summary>
            Public Shared Function DUKPT_OOS(data As String) As Boolean
                If data Is Nothing Then
                    Return True
                End If

                data = data.ToLower.Trim
                If data = "" Then
                    Return True
                End If

                If data.Contains("*") Or data.Contains("x") Then
                    Return True
                End If

                Return False
            End Function
        End Class
    End Class
End Namespace
