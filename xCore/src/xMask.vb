' Masks card numbers, track data, DUKPT blocks, CVVs, credentials, EMV TLV strings and XML text by
' replacing characters with 'x', '#' or a summary. MaskData is the hub. It trims each entry of a
' key/value dictionary and picks a masker by the lowercased key. It also recurses into nested
' payloads (EMV TLV, extdata XML, request/response bodies), overwriting entries in the dictionary
' it was given and returning that same instance. The MaskXML overloads instead stream an XML
' document and choose a mask per element name. Option Compare Text makes the = and <> string tests
' here case-insensitive.
Option Compare Text

Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Xml
Imports xCore.solvodexParse
Imports xCore.solvodexValidate

Namespace xCore
Public Module xMask
    ''' <summary>
    ''' Feeds the third MaskXML overload, which reads both members but uses only the one matching
    ''' the EnumMaskingType passed with it.
    ''' </summary>
    Public Interface IXMLMask
        ReadOnly Property SensitiveFields As Dictionary(Of String, MaskType)
        ReadOnly Property DynamicFields As String()
    End Interface

    ''' <summary>
    ''' Chosen per element name in MaskXML. None leaves text as it is, and Dynamic is set only from
    ''' the dynamic-field list, never from the sensitive map.
    ''' </summary>
    Public Enum MaskType
        None
        CreditCard
        TrackData
        Numeric
        EMV_TLV
        Dynamic
    End Enum

    Public Enum EnumMaskingType
        Dynamic
        Sensitive
    End Enum

    ''' <summary>
    ''' Without AllowLastFour, every ASCII digit becomes 'x' and other characters stay. With it,
    ''' values under 5 characters come back unchanged, and otherwise the last four are kept, e.g.
    ''' "4111111111111111" gives "xxxxxxxxxxxx1111".
    ''' </summary>
    Public Function MaskNumeric(Text As String, Optional AllowLastFour As Boolean = False) As String
        If Not AllowLastFour Then Return Regex.Replace(Text, "[0-9]", "x")
        If Text.Length < 5 Then Return Text

        Return Regex.Replace(Left(Text, Text.Length - 4), "[0-9]", "x") & Right(Text, 4)
    End Function

    ''' <summary>
    ''' Keeps the first six and last four characters and masks digits between them. Up to 6
    ''' characters are returned as they are, and 7 to 10 keep only the first six. For 16 digits
    ''' "4111111111111111", Mid(7, 6) is masked, giving "411111xxxxxx1111".
    ''' </summary>
    Public Function MaskCreditCard(CardNumber As String) As String
        If CardNumber = "" Then Return ""
        If CardNumber.Length <= 6 Then Return CardNumber
        If CardNumber.Length <= 10 Then Return Left(CardNumber, 6) & Regex.Replace(Mid(CardNumber, 7), "[0-9]", "x")
        Return Left(CardNumber, 6) & Regex.Replace(Mid(CardNumber, 7, CardNumber.Length - 6 - 4), "[0-9]", "x") & Right(CardNumber, 4)
    End Function

    ''' <summary>
    ''' Card number and expiration-plus-service-code are swapped for placeholder runs of the same
    ''' length. All other digits are then masked, and the placeholders are put back, with the card
    ''' number masked only when MaskCardNumber is set and it has at least 13 characters. When none
    ''' of the three parse, everything goes to MaskSensitiveData instead.
    ''' </summary>
    Public Function MaskTrackData(TrackData As String, MaskCardNumber As Boolean) As String
        If TrackData = "" Then Return ""

        Dim Expiration As String = ParseExpiration(TrackData)
        ' Swaps the two-character halves, e.g. "2512" becomes "1225", so that Expiration &
        ' ServiceCode is searched for in that order in the track.
        If Expiration <> "" AndAlso Expiration.Length = 4 Then Expiration = (Expiration.Substring(2, 2) & Expiration.Substring(0, 2))
        Dim CardNumber As String = ParseCardNumber(TrackData)
        Dim ServiceCode As String = ParseServiceCode(TrackData)

        'This means that the track data either is not track data, or is in an unknown format, so just replace numeric values with x 
        'This is because we do not know where the sensitive data might exist in the string and it is too risky to attempt to parse track data.
        If Expiration & ServiceCode = "" AndAlso CardNumber = "" Then
            TrackData = MaskSensitiveData(TrackData, False)
        Else
            'first replace the card number so that MaskNumeric obeysmask last four rules.
            If CardNumber <> "" Then TrackData = TrackData.Replace(CardNumber, New String("~", CardNumber.Length))
            ' Both placeholder swaps are guarded because String.Replace throws on an empty search
            ' string.
            If Expiration & ServiceCode <> "" Then TrackData = TrackData.Replace(Expiration & ServiceCode, New String("`", Expiration.Length + ServiceCode.Length)) 'use a char which would never appear in track data

            ' Masks every digit still outside the placeholder runs, such as discretionary data.
            TrackData = MaskNumeric(TrackData)

            If MaskCardNumber Then
                ' Card numbers shorter than 13 characters are restored in full even when masking
                ' was requested.
                If CardNumber.Length >= 13 Then
                    CardNumber = MaskCreditCard(CardNumber)
                End If
            End If

            ' Restoring works because MaskCreditCard only turns digits into 'x', so the masked
            ' number is exactly as long as the '~' run it replaces.
            If CardNumber <> "" Then TrackData = TrackData.Replace(New String("~", CardNumber.Length), CardNumber)
            If Expiration & ServiceCode <> "" Then TrackData = TrackData.Replace(New String("`", Expiration.Length + ServiceCode.Length), Expiration & ServiceCode)
        End If

        Return TrackData
    End Function

    ''' <summary>
    ''' Validates the value first and, if valid, masks the digits of the first 16 characters while
    ''' keeping the rest. Any exception returns the input unchanged.
    ''' </summary>
    Public Function MaskDUPKT(DUKPT As String) As String
        Try
            Logger.Log("Enter")
            If DUKPT = "" Then Return "" 'Return empty string
            If Not CreditCard.DUKPT(DUKPT, True) Then Return DUKPT 'return original value instead because DUKPT format is invalid, so we don't want to reveal sensitive data to logs

            ' For a 36-character value, characters 1 to 16 are digit-masked and characters 17 to
            ' 36 are kept as they are.
            Dim ksn As String = Mid(DUKPT, 17)
            Return MaskNumeric(Mid(DUKPT, 1, 16)) & ksn
        Catch ex As Exception
            Logger.LogException(ex, "")
            Return DUKPT 'Return original string
        Finally
            ' Runs on the early returns too, so every "Enter" gets a matching "Exit".
            Logger.Log("Exit")
        End Try
    End Function

    ''' <summary>
    ''' Tags are parsed with an "xTag" key prefix, so that after lowercasing they hit MaskData's
    ''' cases; tag 5A becomes "xtag5a" and is treated as a card number. The masked entries are then
    ''' rejoined as tag, HexLength8 of the value, and value.
    ''' </summary>
    Public Function MaskTLVString(TLVString As String, Optional SensitiveDataOnly As Boolean = False, Optional ResponseData As Boolean = False) As String
        'parse tlv
        Dim Dict As solvodexDictionary = MaskData(xCore.solvodexParse.EMV.ParseTags(TLVString.HexToBytes_MaskedValue(), 0, "xTag"), SensitiveDataOnly, ResponseData)

        'reconsistute tlv

        Dim result As String = ""
        For Each kvp As KeyValuePair(Of String, String) In Dict
            ' Strips the prefix added during parsing so the tag is written back bare.
            result &= kvp.Key.Replace("xTag", "") & kvp.Value.HexLength8() & kvp.Value
        Next

        Return result
    End Function

    ''' <summary>
    ''' Masks word characters (letters, digits, underscore) except the last CharachtersToShow_Right.
    ''' "secret12" with 2 gives "xxxxxx12", and text no longer than that count is returned whole.
    ''' </summary>
    Public Function MaskString(Text As String, Optional CharachtersToShow_Right As Integer = 0) As String
        If Text = "" Then Return ""
        If Text.Length > CharachtersToShow_Right Then Return Regex.Replace(Mid(Text, 1, Text.Length - CharachtersToShow_Right), "\w", "x") & Right(Text, CharachtersToShow_Right)
        Return Right(Text, CharachtersToShow_Right)
    End Function

    ''' <summary>
    ''' Returns the text unchanged when the visible parts cover it. Otherwise only the middle span
    ''' goes through MaskString with nothing shown on the right.
    ''' </summary>
    Public Function MaskString(Text As String, LeftAllowChars As Integer, RightAllowChars As Integer) As String
        If Text = "" Then Return Text
        If LeftAllowChars = 0 AndAlso RightAllowChars = 0 Then Return MaskString(Text, 0)
        If LeftAllowChars + RightAllowChars >= Text.Length Then Return Text

        Dim s_Left As String = Text.xLeft(LeftAllowChars)
        ' The middle span starts one past the left part and is as long as what neither end keeps.
        ' For "ABCDEFGH" with 2 and 2 it starts at 3 with length 4.
        Dim s_Middle As String = MaskString(Text.xMid(LeftAllowChars + 1, Text.Length - LeftAllowChars - RightAllowChars))
        Dim s_Right As String = Text.xRight(RightAllowChars)

        Return s_Left + s_Middle + s_Right
    End Function

    ''' <summary>
    ''' Builds one fragment per entry in enumeration order with no enclosing element, so the
    ''' &lt;XML&gt; wrapper added in the extdata case is not restored.
    ''' </summary>
    Private Function DictToXML(Dict As solvodexDictionary) As String
        Dim Xml As String = ""

        For Each kvp As KeyValuePair(Of String, String) In Dict
            Xml += F("<{0}>{1}</{0}>", kvp.Key, kvp.Value)
        Next

        Return Xml
    End Function

    ''' <summary>
    ''' Keeps only the length, e.g. "abc" becomes "###".
    ''' </summary>
    Friend Function MaskDynamic(ByVal value As String) As String
        If value = "" Then Return ""
        Return New String("#", value.Length)
    End Function

    ''' <summary>
    ''' On failure, MaskedData is left as passed in, but Data may already be partly overwritten,
    ''' because MaskData edits it in place.
    ''' </summary>
    Public Function TryMaskData(Data As solvodexDictionary, ByRef MaskedData As solvodexDictionary, Optional SensitiveDataOnly As Boolean = False, Optional ResponseData As Boolean = False) As Boolean
        Try
            MaskedData = MaskData(Data, SensitiveDataOnly, ResponseData)
            Return True
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Keys not listed in any case stay unmasked, apart from trimming. SensitiveDataOnly skips
    ''' credential, plain card-number and image summarising, and ResponseData alone enables
    ''' error/name masking.
    ''' </summary>
    Public Function MaskData(Data As solvodexDictionary, Optional SensitiveDataOnly As Boolean = False, Optional ResponseData As Boolean = False) As solvodexDictionary
        ' Loops over a copy of the keys so that entries can be reassigned during the loop.
        For Each key As String In Data.Keys.ToList()
            ' The null-conditional call keeps a null value null instead of throwing.
            Data(key) = Data(key)?.Trim()

            If Data(key).IsNullOrEmpty() Then Continue For

            Select Case key.ToLower
                Case "xcheckimagefront", "xcheckimagerear", "umcheckimagefront", "umcheckimagerear"
                    ' The "Length" check stops a value summarised on an earlier pass from being
                    ' summarised again.
                    If Not SensitiveDataOnly AndAlso Not Data(key).Contains("Length") Then Data(key) = F("Length={0}", Data(key).Length)
                Case "xkey", "umkey", "x_merchant", "x_login", "x_tran_key", "password", "un", "key", "s.uid_uid", "xsecondarykeys"
                    If SensitiveDataOnly Then Continue For

                    ' A value longer than 15 characters that contains a digit has all digits
                    ' masked. Otherwise the first six characters stay and word characters after
                    ' them are masked, e.g. "abcdefghij" gives "abcdefxxxx", and up to six
                    ' characters are masked in full.
                    If Regex.IsMatch(Nz(Data(key), ""), "[0-9]") AndAlso Nz(Data(key), "").Length > 15 Then
                        Data(key) = MaskNumeric(Nz(Data(key), ""))
                    Else
                        Dim LeftAllowChars As Integer = 6

                        If Nz(Data(key), "").Length > LeftAllowChars Then
                            Data(key) = Nz(Data(key), "").xLeft(LeftAllowChars) & MaskString(Nz(Data(key), "").xRight(Nz(Data(key), "").Length - LeftAllowChars))
                        Else
                            Data(key) = MaskString(Nz(Data(key), ""))
                        End If
                    End If
                Case "xcardnum", "umcard", "account", "ccnum", "cardnum", "cardnumber", "x_card_num", "x_cc_number", "panes[payment][details][cc_number]", "cc", "ummagstripe", "xmagstripe", "trackdata", "umfullmagstripe", "xfullmagstripe", "track", "x_track1", "x_track2", "track2", "xaccount", "accountnumber", "magdata", "xtag5a", "xtag57"
                    ' Track data keeps its card number readable in SensitiveDataOnly mode. If
                    ' masking the track throws, the value falls back to MaskSensitiveData.
                    If IsMagstripe(Data(key)) Then
                        Try
                            Data(key) = MaskTrackData(Nz(Data(key), ""), Not SensitiveDataOnly)
                        Catch ex As Exception
                            Logger.LogException_LogOnly(ex, "")
                            Data(key) = MaskSensitiveData(Data(key), False)
                        End Try
                    Else
                        If Not SensitiveDataOnly Then
                            ' Values of 15 or more characters keep the first six and last four,
                            ' and shorter ones keep only the last four, e.g. "12345678901234"
                            ' gives "xxxxxxxxxx1234".
                            If Data(key).Length >= 15 Then
                                Data(key) = MaskCreditCard(Nz(Data(key), ""))
                            Else
                                Data(key) = MaskNumeric(Nz(Data(key), ""), True)
                            End If
                        End If
                    End If
                Case "xtagdfef4d"
                    ' Masked positions come back from MaskTrackData as 'x' and are turned into '0'
                    ' before re-encoding.
                    Data(key) = MaskTrackData(Nz(Data(key), "").HexToAscii, Not SensitiveDataOnly).Replace("x"c, "0"c).ToHex.RemoveHexWhitespace 'convert the hex tag value to text temporarily for the mask functions.
                Case "ksn"
                    'do not mask
                Case "dukpt", "umdukpt", "xdukpt", "xtag9fa005", "xtag99"
                    Data(key) = MaskDUPKT(Nz(Data(key), ""))
                Case "pin", "xcvv", "umcvv2", "cv", "cvv2", "x_card_code", "x_security_code", "panes[payment][details][cc_cvv]", "xtag9f20", "cvnum"
                    Data(key) = MaskNumeric(Nz(Data(key), ""))
                Case "xemvdata", "emvdata", "xtage1", "xtagffee01", "xtagff8105", "xtagff8106"
                    Try
                        ' The TLV entries come back through MaskData under "xtag…" keys, and any
                        ' failure falls back to masking every digit.
                        Data(key) = MaskTLVString(Nz(Data(key), ""), SensitiveDataOnly, ResponseData)
                    Catch ex As Exception
                        Logger.LogException_LogOnly(ex, "")
                        Data(key) = MaskNumeric(Nz(Data(key), ""))
                    End Try
                Case "extdata"
                    Try
                        Dim InEncoded As Boolean = False
                        ' "%3C" and "%3E" are URL-encoded '<' and '>'. The value is decoded for
                        ' parsing and encoded again afterwards so it keeps its original form.
                        If Nz(Data(key), "").Contains("%3C") OrElse Nz(Data(key), "").Contains("%3E") Then
                            Data(key) = HttpUtility.UrlDecode(Nz(Data(key), ""))
                            InEncoded = True
                        End If

                        ' The wrapper makes a multi-element fragment parse as one document.
                        ' ResponseData isn't passed on, so nested error and name fields stay
                        ' unmasked.
                        Data(key) = DictToXML(MaskData(F("<XML>{0}</XML>", Nz(Data(key), "")).XMLToDictionary(), SensitiveDataOnly))

                        If InEncoded Then Data(key) = HttpUtility.UrlEncode(Nz(Data(key), ""))

                    Catch ex As Exception
                        Logger.LogException_LogOnly(ex, "")
                        Data(key) = MaskNumeric(Nz(Data(key), ""))
                    End Try
                Case "request_incoming", "request_engine", "response_engine", "response_outgoing", "details", "requestincomingtemp"
                    Try
                        ' The nested call also omits ResponseData, so it defaults to False inside
                        ' these bodies.
                        Data(key) = MaskData(Data(key).ToDictionary(), SensitiveDataOnly).ToString()
                    Catch ex As Exception
                        Logger.LogException_LogOnly(ex, "")
                        Data(key) = MaskSensitiveData(Data(key), False)
                    End Try
                Case "xerror", "xname", "umerror", "umname", "x_error_message", "errormsg", "error"
                    Try
                        Logger.Log("Enter")
                        ' Continue For leaves the Try block, but the Finally still logs "Exit".
                        If Not ResponseData Then Continue For
                        Data(key) = MaskSensitiveData(Data(key), False)
                    Catch ex As Exception
                        ' Unlike the other cases, a failure here is rethrown and ends the whole
                        ' MaskData call.
                        Throw Logger.LogException(ex, "")
                    Finally
                        Logger.Log("Exit")
                    End Try
            End Select
        Next

        ' The returned dictionary is the same instance that was passed in.
        Return Data
    End Function

    Public Function MaskXML(SensitiveFields As Dictionary(Of String, MaskType), XML As String) As String
        Return MaskXML(SensitiveFields, Nothing, XML, EnumMaskingType.Sensitive)
    End Function

    Public Function MaskXML(DynamicFields() As String, XML As String) As String
        Return MaskXML(Nothing, DynamicFields, XML, EnumMaskingType.Dynamic)
    End Function

    ''' <summary>
    ''' The other public overloads call the private one with one lookup left as Nothing and the
    ''' matching masking type, so only the lookup that mode reads is needed.
    ''' </summary>
    Public Function MaskXML(IXML As IXMLMask, XML As String, MaskingType As EnumMaskingType) As String
        Return MaskXML(IXML.SensitiveFields, IXML.DynamicFields, XML, MaskingType)
    End Function

    ''' <summary>
    ''' Streams the document node by node into an indented copy, masking text according to the
    ''' element that opened before it.
    ''' </summary>
    Private Function MaskXML(SensitiveFields As Dictionary(Of String, MaskType), DynamicFields() As String, XML As String, MaskingType As EnumMaskingType) As String
        Dim SB As New StringBuilder()

        Using Reader As XmlReader = XmlReader.Create(New StringReader(XML))
            Dim XmlSettings As New XmlWriterSettings()
            XmlSettings.Indent = True

            Using Writer As XmlWriter = XmlWriter.Create(SB, XmlSettings)

                ' Set when a listed element opens and used by the next text node, even when that
                ' text sits inside an unlisted child element.
                Dim CurMaskType As MaskType = MaskType.None

                While (Reader.Read())
                    Select Case (Reader.NodeType)
                        Case XmlNodeType.Element
                            ' Only the name is written, so attributes of the source element don't
                            ' appear in the output.
                            Writer.WriteStartElement(Reader.Name)

                            Select Case MaskingType
                                Case EnumMaskingType.Dynamic
                                    ' The array lookup compares exactly, so listed names must
                                    ' match Reader.Name as written, including any prefix.
                                    If DynamicFields.Contains(Reader.Name) Then CurMaskType = MaskType.Dynamic
                                Case EnumMaskingType.Sensitive
                                    If SensitiveFields.ContainsKey(Reader.Name) Then CurMaskType = SensitiveFields(Reader.Name)
                                Case Else
                                    CurMaskType = MaskType.None
                            End Select
                            ' An empty element has no EndElement node, so it is closed at once.
                            If Reader.IsEmptyElement Then Writer.WriteEndElement()
                        Case XmlNodeType.Text
                            Dim newValue As String = Reader.Value

                            Select Case CurMaskType
                                Case MaskType.CreditCard
                                    newValue = MaskCreditCard(newValue)
                                Case MaskType.EMV_TLV
                                    newValue = MaskTLVString(newValue)
                                Case MaskType.Numeric
                                    newValue = MaskNumeric(newValue)
                                Case MaskType.TrackData
                                    ' A value starting with "B" is masked as "%B…" and the "%B" is
                                    ' turned back into "B", so the output keeps the input's
                                    ' leading characters.
                                    Dim startsWithB As Boolean = False

                                    If newValue.StartsWith("B") Then
                                        newValue = "%" & newValue
                                        startsWithB = True
                                    End If

                                    newValue = MaskTrackData(newValue, True)

                                    If Not startsWithB Then Exit Select
                                    newValue = newValue.Replace("%B", "B")
                                Case MaskType.Dynamic
                                    newValue = MaskDynamic(newValue)
                                Case MaskType.None
                                Case Else
                                    newValue = "[SENSITIVE DATA REMOVED]"
                            End Select

                            ' Resetting means the mask applies to only one text node.
                            CurMaskType = MaskType.None

                            Writer.WriteString(newValue)
                        ' Node types not listed here, such as CDATA and whitespace, are not
                        ' copied; the writer's indentation supplies the layout.
                        Case XmlNodeType.ProcessingInstruction, XmlNodeType.XmlDeclaration
                            Writer.WriteProcessingInstruction(Reader.Name, Reader.Value)
                        Case XmlNodeType.Comment
                            Writer.WriteComment(Reader.Value)
                        Case XmlNodeType.EndElement
                            Writer.WriteFullEndElement()
                    End Select
                End While
            End Using
        End Using

        Return SB.ToString()
    End Function
End Module
End Namespace
