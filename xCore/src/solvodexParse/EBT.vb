' Parses card data for payment processing. EMV holds a byte-level TLV reader: ParseTags walks chip
' response bytes into a dictionary of hex tag to hex value, and FlattenNestedTags re-parses
' constructed values recursively into one flat level. CreditCards classifies a card number by its
' leading digits, splits DUKPT strings into their first 16 characters and a KSN, and carries
' entered or swiped card details in CreditCardInfo, whose MagStripe setter normalizes input before
' the validity and token checks read it. Option Compare Text makes every string = and <>
' comparison here case-insensitive.
Option Compare Text

Imports Newtonsoft.Json
Imports System.Runtime.InteropServices

Namespace xCore.solvodexParse

Public Module EMV

''' <summary>
''' Returns the characters from the start/length specified byte array
''' </summary>
Function GetCharW(ByVal data() As Byte, ByVal startPosition As Integer, ByVal length As Integer) As String
    ' Each byte becomes the character with the same code via ChrW, so the result stays within
    ' U+0000 to U+00FF; bytes startPosition through startPosition+length-1 are read, and a length
    ' of 0 returns an empty string.
    Dim sReturn As String = ""
    For i As Integer = startPosition To length + startPosition - 1
        sReturn = sReturn & ChrW(data(i))
    Next
    Return sReturn
End Function

''' <summary>
''' Goes through each key/value pair.  Assumes the key is in the ConstructTlvTags array if dictionary is a TLV dictionary.
''' Flattens the nested tags found, returning a new dictionary with only "single level" key/value pairs
''' </summary>
''' <param name="tlvData"></param>
Public Function FlattenNestedTags(ByVal tlvData As solvodexDictionary) As solvodexDictionary
    Try
        Logger.Log("Enter")
        Dim newDictionary As New solvodexDictionary()

        For Each kvp As KeyValuePair(Of String, String) In tlvData
            ' Constructed values are hex text of further TLV bytes, parsed with an empty prefix so
            ' nested keys are the bare tag hex, then flattened recursively before merging.
            If ContainsConstructedData(kvp.Key) Then
                Dim tlv As solvodexDictionary = ParseTags(solvodexExtensions.HexToBytes(kvp.Value), 0, "")
                Dim flatTlv As solvodexDictionary = FlattenNestedTags(tlv)
                For Each kvpFlat As KeyValuePair(Of String, String) In flatTlv
                    ' Indexer assignment lets a later key overwrite an earlier one, so a tag found
                    ' in several nested templates keeps only its last value.
                    newDictionary(kvpFlat.Key) = kvpFlat.Value
                Next
            Else
                newDictionary(kvp.Key) = kvp.Value
            End If
        Next

        Return newDictionary
    Catch ex As Exception
        ' Logs and rethrows whatever LogException_LogOnly returns; the Finally still writes the
        ' Exit entry on both paths.
        Throw Logger.LogException_LogOnly(ex)
    Finally
        Logger.Log("Exit")
    End Try
End Function

''' <summary>
''' ParseTags - This is where we parse out tags/length/data from the response
''' </summary>
''' <param name="data">Bytes to parse</param>
''' <param name="startPosition">Zero position to search for the TLV dictionary</param>
Public Function ParseTags(ByVal data() As Byte, ByVal startPosition As Integer, Optional tagPrefix As String = "xTag") As solvodexDictionary
    Try
        Dim newTlvResult As New solvodexDictionary
        ' Each pass of the loop consumes exactly one entry, advancing i past its tag, length and
        ' value in turn.
        Dim i As Integer = startPosition

        While i < data.Length
            'get parent tag:
            Dim parentTag As String = data(i).ToHex
            ' A lone trailing byte cannot start a full entry, so it is stored under EndByte and
            ' parsing stops.
            If i = data.Length - 1 Then ' there should always be a data(i)=0 at the end!
                newTlvResult.Add("EndByte", data(i).ToHex)
                Exit While
            End If

            ' Tag bytes follow the BER-TLV scheme: all five low bits set (for example 0x9F) mean a
            ' second tag byte follows, and a set high bit on that second byte adds a third; at
            ' most three tag bytes are read.
            If (data(i) And 31) = 31 Then  'low five bits of the first byte set to 1's: the tag continues
                i += 1
                parentTag &= data(i).ToHex

                If data(i) > 127 Then 'high bit is set, read next byte of tag
                    i += 1
                    parentTag &= data(i).ToHex
                End If
            End If

            'this byte denotes the length of the bytes to follow
            i += 1
            'get value length
            Dim _length As Integer = 0 'the length of bytes to follow
            ' Long form for lengths over 127: the low seven bits count the length bytes that
            ' follow, whose hex is concatenated and read base 16, e.g. 0x81 0xC8 gives "C8" and a
            ' length of 200.
            If (data(i) And 128) = 128 Then
                'the first byte denotes the length of lenth
                Dim lengthOfLength As Integer = data(i) Xor 128
                Dim newLength As String = ""
                For j As Integer = 0 To lengthOfLength - 1
                    'find the value of bytes denoting length (right side)
                    i += 1
                    newLength &= data(i).ToHex
                Next
                ' A length that will not parse as Int32 (five length bytes overflow it) becomes
                ' the (B) message; that Exception then reaches the outer general Catch, which logs
                ' the raw bytes and rethrows it.
                Try
                    _length = Convert.ToInt32(newLength, 16)
                Catch ex As Exception
                    Logger.LogException_LogOnly(ex)
                    Throw New Exception("Invalid chip read; try again (B).")
                End Try
            Else
                ' Short form: the byte itself is the length, 0 to 127.
                _length = data(i)
            End If

            'get value
            Dim value As String = ""
            ' The value is kept as the concatenated hex of its bytes; a length running past the
            ' end of data makes data(i) throw IndexOutOfRangeException, handled below.
            For k As Integer = 0 To _length - 1
                i += 1
                value &= data(i).ToHex
            Next

            Dim intIt As String = ""
            ' The counter is folded into the key until the key is free, so a repeated tag is added
            ' under a distinct key instead of colliding with the earlier one.
            While newTlvResult.ContainsKey(tagPrefix & parentTag & IIfNotNull("_", intIt))
                intIt = Nz((NzInt(intIt) + 1))
            End While
            newTlvResult.Add((tagPrefix & parentTag & IIfNotNull("_", intIt)), value)
            ' Steps past the last value byte, or past the length byte when the length is 0, onto
            ' the next tag.
            i += 1
        End While

        Return newTlvResult
    Catch ex As System.IndexOutOfRangeException
        Logger.LogException_LogOnly(ex)
        Try
            Logger.Log(data.ToChrW_HexBlend)
            Logger.Log(data.ToHex)
        Catch exLogging As Exception
            Logger.LogException_LogOnly(exLogging)
        End Try

        Throw New Exception("Invalid chip read; try again.", ex)
    Catch ex As Exception
        ' Other failures, including the (B) exception, get the same logging and are rethrown
        ' unchanged.
        Logger.LogException_LogOnly(ex)
        Try
            Logger.Log(data.ToChrW_HexBlend)
            Logger.Log(data.ToHex)
        Catch exLogging As Exception
            Logger.LogException_LogOnly(exLogging)
        End Try
        Throw
    End Try
End Function

End Module

End Namespace

Namespace xCore
Module CreditCards

Function CreditCardType(ByVal cardNumber As String) As EnumCardTypes
    ' The EBT check runs first, so a number the EBT validator accepts (empty message) is EBT
    ' whatever its leading digit; otherwise the first digit picks the network, and any other first
    ' digit, or an empty number, gives Unknown.
    Try
        ' check if the card is ebt
        If solvodexValidate.CreditCard.CreditCard(cardNumber, "ebt") = "" Then
            Return xCore.EnumCardTypes.EBT
        End If

        ' assume BIT_0, the first bit(left to right), is always set
        Dim firstCharacter As String = Left(cardNumber, 1)
        If firstCharacter = "2" Then
            ' 20, 21, 22, 23 Invalid
            ' 24, 25,	Bankcards  http://bwc.networkgroup.se/bin_isocard_eng.htm
            ' 26,		Prepaid VISA GIFT
            ' 27		VERIFY
            Return xCore.EnumCardTypes.MasterCard
        ElseIf firstCharacter = "3" Then
            ' 30, 	prepaid american express gift
            ' 31, 32, 33 Invalid
            ' 34, 37	American Express
            ' 35		Japan Credit Bureau (JCB)
            ' 36, 38,	Diners Club
            ' 39 		Invalid

            Dim firstFour As Integer
            ' TryParse leaves firstFour at 0 when the first four characters are not numeric, which
            ' is taken as Amex.
            Integer.TryParse(Left(cardNumber, 4), firstFour)
            If firstFour = 0 Then
                Return xCore.EnumCardTypes.Amex
            End If

            Dim patternDiners As String = "^(300|301|302|303|304|305|309|36|38|39)"
            Dim patternJCB As String = "^(35(?:2[89]|[3-8][0-9]))"
            ' Prefixes 300-305, 309, 36, 38 and 39 are Diners; 3528-3589 is JCB only at 16 digits,
            ' so a 15-digit 3530 number falls through to Amex.
            If Text.RegularExpressions.Regex.IsMatch(cardNumber, patternDiners) Then
                Return xCore.EnumCardTypes.Diners
            ElseIf cardNumber.Length = 16 AndAlso Text.RegularExpressions.Regex.IsMatch(cardNumber, patternJCB) Then
                Return xCore.EnumCardTypes.JCB
            Else
                ' at this point us Amex ... 
                Return xCore.EnumCardTypes.Amex
            End If
        ElseIf firstCharacter = "4" Then
            Return xCore.EnumCardTypes.Visa
        ElseIf firstCharacter = "5" Then
            Return xCore.EnumCardTypes.MasterCard
        ElseIf firstCharacter = "6" Then
            ' 60, 64, 65, 	DISCOVER
            ' 62, 		UnionPay
            ' 63, 67, 	MasterCard American Express Company
            ' 66, 		Verve
            Dim firstSix As Integer
            Integer.TryParse(Left(cardNumber, 6), firstSix)

            ' A non-numeric prefix leaves 0 and yields Discover; only the exact prefix 679999 maps
            ' to MasterCard, every other 6 number is Discover.
            If firstSix = 0 Then
                Return xCore.EnumCardTypes.Discover
            ElseIf firstSix = 679999 Then
                Return xCore.EnumCardTypes.MasterCard
            Else
                Return xCore.EnumCardTypes.Discover
            End If
        End If

        Return xCore.EnumCardTypes.Unknown

    Catch ex As Exception
        Logger.LogException_LogOnly(ex)
        Throw
    End Try
End Function
Class DUKPT
    'Support for DUCPT encrypted cards
    Public strData As String = ""

    Function Pin() As String
        ' Mid is 1-based, so this is characters 1 to 16; KSN starts right after them.
        Return Mid(strData, 1, 16)
    End Function

    Function KSN() As String
        ' A four-character FFFF at positions 17-20 is dropped from the KSN; under Option Compare
        ' Text a lowercase ffff matches too.
        If Mid(strData, 17, 4) = "FFFF" Then
            Return Mid(strData, 21)
        Else
            Return Mid(strData, 17)
        End If
    End Function

End Class
Class CreditCardInfo
    Private _Magstripe As String = ""
    Public CardNumber As String = ""
    Public EncryptedData As String = ""
    Public Exp As String = ""
    Public Name As String = ""
    Public ServiceCode As String
    Public Token As String = ""
    Public Encrypted As Boolean = False
    Public GiftBINs As String = ""    ' comma delimited list of gift bins, example "608412,606522,606543"
    Public ContactlessTemp As Boolean = False

    Public Property MagStripe As String
        Get
            Return _Magstripe
        End Get
        Set(value As String)
            ' Non-empty input is normalized by ParseMagstripe before storing, so the getter and
            ' every check below see the parsed form; assignments to MagStripe inside this class
            ' are reparsed too.
            If value <> "" Then
                value = xCore.solvodexParse.ParseMagstripe(value, False, False, False)
            End If
            _Magstripe = value
        End Set
    End Property
    Public Property Exp_FourDigit As String
        ' four digit
        Get
            ' EBT expirations use the basic EBT rule; others go through the card validator with
            ' ThrowEx passed along.
            If IsEBT Then
                Return solvodexValidate.CreditCard.Exp_EBT_Basic(Exp)
            Else
                Return solvodexValidate.CreditCard.Exp(Exp, ThrowEx)
            End If
        End Get
        Set(value As String)
            value = solvodexValidate.CreditCard.Exp(value, ThrowEx)
            Exp = value
        End Set
    End Property
    Public ReadOnly Property Exp_yyMM As String
        Get
            Dim expFourDigit = Exp_FourDigit
            ' Swaps the halves of the four-digit form, e.g. "1225" becomes "2512".
            Return xRight(expFourDigit, 2) & xLeft(expFourDigit, 2)
        End Get
    End Property

    Public Function GetCardNumber_MagstripeEmpty() As String
        If MagStripe = "" Then
            ' Keeps only letters and digits, e.g. "4111-1111 1111 1111" gives "4111111111111111";
            ' a present magstripe yields an empty number so only one card source is returned.
            Return Text.RegularExpressions.Regex.Replace(CardNumber, "[^a-zA-Z0-9]", "").Trim
        Else
            Return ""
        End If
    End Function
    Public Function GetExp_MagstripeEmpty() As String
        ' Expiration is returned when there is no magstripe, or when ForceAddExp asks for it even
        ' with one.
        If MagStripe = "" Or ForceAddExp Then
            Return Exp_FourDigit
        Else
            Return ""
        End If
    End Function

    Function ValidToken_CardInfo() As Boolean
        ' A token is rejected alongside a keyed number plus expiration, or alongside a magstripe;
        ' every other mix, including all empty, passes.
        If Token <> "" And CardNumber <> "" And Exp <> "" Then
            Return False
        ElseIf Token <> "" And MagStripe <> "" Then
            Return False
        Else
            Return True
        End If
    End Function
    Function ValidCardNumber() As Boolean
        ' At least one of magstripe, keyed number or the Encrypted flag must be present.
        If MagStripe = "" And CardNumber = "" And Encrypted = False Then
            Return False
        End If
        Return True
    End Function
    Public Function GetTrack1() As String
        Return xCore.solvodexParse.GetTrack1(MagStripe.Trim)
    End Function
    Public Function GetTrack2() As String
        Return xCore.solvodexParse.GetTrack2(MagStripe.Trim)
    End Function
    Public Function ValidMagstripe() As Boolean
        ' returns true if valid; sets MagStripe = track1 or track2 if only that track is valid
        If MagStripe.Trim = "" Then Return True
        ' EBT swipes skip track checks; the BIN is the first six digits of the parsed card number,
        ' with six zeros given to Nz as its fallback.
        If IsEbtBin(Mid(Nz(xCore.solvodexParse.ParseCardNumber(MagStripe), New String("0"c, 6)), 1, 6)) Then Return True
        If Encrypted Then Return True

        If MagStripe.Contains(";") Then
            ' Only the first ; splits, so the part before it is tested as track 1 and the rest as
            ' track 2; when just one is valid, MagStripe is narrowed to it through the setter.
            Dim trackArr = Split(MagStripe, ";", 2)
            If trackArr.Count = 2 Then
                Dim Track1Valid = ""
                Dim Track2Valid = ""
                If xCore.solvodexParse.ValidTrack1(trackArr(0)) Then Track1Valid = trackArr(0)
                If xCore.solvodexParse.ValidTrack2(trackArr(1)) Then Track2Valid = trackArr(1)
                If Track1Valid <> "" And Track2Valid <> "" Then Return True
                If Track1Valid <> "" Then
                    MagStripe = Track1Valid
                    Return True
                End If
                If Track2Valid <> "" Then
                    MagStripe = Track2Valid
                    Return True
                End If
            End If
        End If
        ' Without a usable split, the whole string may still pass as a single track 1 or track 2.
        If xCore.solvodexParse.ValidTrack1(MagStripe) Then Return True
        If xCore.solvodexParse.ValidTrack2(MagStripe) Then Return True
        Return False
    End Function
    Function Bin(Optional ByVal length As Integer = 6) As String
        Return Left(CardNumber, length)
    End Function
    Function LastFour() As String
        Return Right(CardNumber, 4)
    End Function
    Function IsGiftBIN() As Boolean
        If Bin(6) = "690066" Then Return True
        If GiftBINs.Trim = "" Then Return False
        ' 690066 is always a gift BIN; otherwise spaces are removed and the first six digits must
        ' exactly match one comma-separated entry, e.g. "608412, 606522" matches a card starting
        ' 606522.
        Return GiftBINs.Replace(" ", "").Split(","c).Contains(Bin(6))
    End Function
    Public ThrowEx As Boolean = True
    Public Sub CardLooksLikeTokenSetToken()
        If xCore.solvodexParse.IsToken(CardNumber) Then Token = CardNumber
    End Sub
    Public Sub CardNumberTokenLuhnCheckSetToken(ByVal luhnCheckTokens As List(Of Integer))
        For Each i In luhnCheckTokens
            ' Luhn sum mod 10: every second digit from the right is doubled by the shift and
            ' values over 9 lose 9. "79927398713" sums to 70, giving 0, so a list holding 1 marks
            ' numbers whose result is 1 as tokens; an empty number also gives 0.
            If i = solvodexExtensions.RemoveNonNumerics(CardNumber, False).Select(Function(c As Char, index As Integer) (AscW(c) - 48) << ((solvodexExtensions.RemoveNonNumerics(CardNumber, False).Length - index - 1) And 1)).Select(Function(n) If(n > 9, n - 9, n)).Sum() Mod 10 Then
                Token = CardNumber
                Exit For
            End If
        Next
    End Sub
    Public ForceAddExp As Boolean = False
    Public IsEBT As Boolean = False
End Class
Class GiftCardInfo
    Inherits CreditCardInfo
    Public Pin As String = ""
    Public Track1 As String = ""
    Public Track2 As String = ""
End Class

Enum EnumEncodingScheme
    Base64
    Hex
End Enum
Enum EnumCardTypes
    ''' <summary>
    ''' Unknown comes first, so an unset EnumCardTypes value (0) reads as Unknown.
    ''' </summary>
    Unknown
    EBT
    GiftCard
    [Amex]
    [Visa]
    [MasterCard]
    [Discover]
    [Diners]
    [JCB]
End Enum
Enum EnumTaxAdjust
    DefaultSetting
    SendAlert
    AutoAdjustTax
    DoNotSendAlert
End Enum

End Module
End Namespace
