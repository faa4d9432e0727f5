Option Compare Text

Imports System.Collections.Concurrent
Imports System.Net.Mail
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography
Imports System.Xml.Serialization
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Serialization
Imports System.Web
Imports Newtonsoft.Json.Linq
Imports System.Net
Imports System.Drawing
Imports System.IO
Imports System.IO.Compression

Namespace xCore
Public Module solvodexExtensions

#Region " Integer "

    Public Function UserHostAddress_Forwarded(ForwardedFor As String, UserHostAddress As String) As String
        Try
            '' EX: HTTP_X_FORWARDED_FOR: client IP, proxy IP
            If ForwardedFor = "" Then Return UserHostAddress
            If IsLocalIP(UserHostAddress) Then Return ForwardedFor
            If UserHostAddress = "203.0.113.74" Then Return ForwardedFor
            Logger.Log(F("Unidentified Load Balancer. UserHostAddress: {0} - HTTP_X_FORWARDED_FOR: {1}", UserHostAddress, ForwardedFor))
            Return UserHostAddress
        Catch ex As Exception
            Logger.LogException(ex)
            Return UserHostAddress
        End Try
    End Function

    <Extension()>
    Public Function IsLocalIP(IP As String) As Boolean
        Try
            If IP = "" Then Return Nothing
            If IP.StartsWith("10.") Then Return True
            If IP.StartsWith("172.16.") Then Return True
            If IP.StartsWith("192.168.") Then Return True
            If IP.StartsWith("127.0.0.1") Then Return True
            If IP = "::1" Then Return True '' IPv6
            Return Nothing
        Catch ex As Exception
            Logger.LogException_LogOnly(ex)
            Return Nothing
        End Try
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function PadWithZeroesToLength(NumberToPad As Integer, DesiredLengthOfNumber As Integer) As String
        Return NumberToPad.ToString.PadLeft(DesiredLengthOfNumber, "0")
    End Function

    Public Function Million(value As Integer) As Long
        Return CLng(value) * 1000 * 1000
    End Function

    Public Function Billion(value As Long) As Long
        Return value * 1000 * 1000 * 1000
    End Function

#End Region

#Region " Boolean "

    <Extension()>
    Public Function ToInt(Value As Boolean) As Integer
        If Value = False Then Return 0
        Return 1
    End Function

    <Extension()>
    Public Function ToIntString(Value As Boolean) As String
        Return ToInt(Value).ToString
    End Function

    <Extension()>
    Public Function ToEnumBoolean(Value As Boolean) As EnumBoolean
        If Value = False Then Return EnumBoolean.False
        Return ToEnumItem(Of EnumBoolean)(Value.ToString)
    End Function

#End Region

#Region " Byte "

    <Extension()>
    Public Sub RemoveBits(ByRef ByteToModify As Byte, Bits As Byte)
        ByteToModify = ByteToModify Xor (ByteToModify And Bits)
    End Sub

    <Extension()>
    Public Sub AddBits(ByRef ByteToModify As Byte, Bits As Byte)
        ByteToModify = ByteToModify Or Bits
    End Sub

    <Extension()>
    Public Function ContainsBits(ByRef ByteToCheck As Byte, Bits As Byte) As Boolean
        Return (ByteToCheck And Bits) = Bits
    End Function

    <Extension()>
    Public Function HasBitSet(ByVal Input As Byte, ByVal Index As Integer, Optional ByVal AsLittleEndian As Boolean = False) As Boolean
        If Index < 1 OrElse Index > 8 Then Throw New ArgumentOutOfRangeException("Invalid: Index (" & Index & ")")
        If AsLittleEndian Then Return (Input And CInt(2 ^ (Index - 1))) > 0
        Return (Input And CInt(2 ^ (8 - Index))) > 0
    End Function

    <Extension()>
    Public Sub TurnBitOn(ByRef Input As Byte, ByVal Index As Integer, Optional ByVal AsLittleEndian As Boolean = False)
        If Index < 1 OrElse Index > 8 Then Throw New ArgumentOutOfRangeException("Invalid: Index (" & Index & ")")
        If AsLittleEndian Then
            Input = Input Or CInt(2 ^ (Index - 1))
        Else
            Input = Input Or CInt(2 ^ (8 - Index))
        End If
    End Sub

    <Extension()>
    Public Sub TurnBitOff(ByRef Input As Byte, ByVal Index As Integer, Optional ByVal AsLittleEndian As Boolean = False)
        If Index < 1 OrElse Index > 8 Then Throw New ArgumentOutOfRangeException("Invalid: Index (" & Index & ")")
        If AsLittleEndian Then
            Input = Input And CByte(255 - 2 ^ (Index - 1))
        Else
            Input = Input And CByte(255 - 2 ^ (8 - Index))
        End If
    End Sub

    <Extension()>
    Public Function Compress(Data As Byte()) As Byte()
        Try
            Logger.Log("Enter")
            Using MemStream As MemoryStream = New MemoryStream()
                Using GZip As GZipStream = New GZipStream(MemStream, CompressionMode.Compress)
                    Using CopyStream As MemoryStream = New MemoryStream(Data)
                        CopyStream.CopyTo(GZip)
                    End Using
                End Using
                Return MemStream.ToArray()
            End Using
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex)
        Finally
            Logger.Log("Exit")
        End Try
    End Function

    <Extension()>
    Public Function Decompress(Data As Byte()) As Byte()
        Try
            Logger.Log("Enter")
            Dim DecompressedArray As Byte() = New Byte(-1) {}
            Using StreamToUnzip As MemoryStream = New MemoryStream(Data)
                Using GZip As GZipStream = New GZipStream(StreamToUnzip, CompressionMode.Decompress)
                    Using UnzippedStream As MemoryStream = New MemoryStream()
                        GZip.CopyTo(UnzippedStream)
                        DecompressedArray = UnzippedStream.ToArray()
                    End Using
                End Using
            End Using
            Return DecompressedArray
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex)
        Finally
            Logger.Log("Exit")
        End Try
    End Function

#End Region

#Region " toString() "

    <Extension()>
    Public Function GetString(Data As IEnumerable(Of Byte), Optional Encoding As System.Text.Encoding = Nothing) As String
        If Encoding Is Nothing Then Encoding = System.Text.Encoding.UTF8
        Return Encoding.GetString(Data.ToArray)
    End Function

    <Extension()>
    Public Function ToHex(value As Byte) As String
        Return BitConverter.ToString(New Byte() {value})
    End Function

    <Extension()>
    Public Function ToHex(value As Byte()) As String
        Return BitConverter.ToString(value)
    End Function

    <Extension()>
    Public Function ToChrW(value As Byte()) As String
        Dim myResult As String = ""
        For Each byteValue As Byte In value
            If byteValue <> 0 Then myResult &= ChrW(byteValue)
        Next
        Return myResult
    End Function

    <Extension()>
    Public Function ToChrW_HexBlend(value As Byte(), Optional NullValue As String = ".", Optional MatchHexFormat As Boolean = False) As String
        Dim myResult As New solvodexList
        For Each ByteValue As Byte In value
            Select Case ByteValue
                Case 0 '' Null
                    myResult.Add(NullValue)
                Case 1 To 31, Is >= 127 '' Not Printable
                    If MatchHexFormat = False Then
                        myResult.Add("<" & ToHex(ByteValue) & ">")
                    Else
                        myResult.Add(ToHex(ByteValue))
                    End If
                Case Else '' Printable
                    If MatchHexFormat = False Then
                        myResult.Add(ChrW(ByteValue))
                    Else
                        myResult.Add(" " & ChrW(ByteValue))
                    End If
            End Select
        Next
        If MatchHexFormat = False Then Return myResult.ToJoin("")
        Return myResult.ToJoin(" ")
    End Function

    <Extension()>
    Public Function ToChrW_Datawire(value As Byte()) As String
        Dim myResult As New solvodexList
        For Each ByteValue As Byte In value
            If IsAlphaNumeric(ChrW(ByteValue)) Then
                myResult.Add(ChrW(ByteValue))
            Else
                myResult.Add("|" & ToHex(ByteValue))
            End If
        Next
        Return myResult.ToJoin("")
    End Function

    <Extension()>
    Public Function ToBase64String(value As Byte()) As String
        Return Convert.ToBase64String(value)
    End Function

    <Extension()>
    Public Function ToBlocks(Data As Byte(), BlockLength As Integer) As List(Of Byte())
        If Data Is Nothing Then Throw New ArgumentNullException("Invalid: Data can not be null")
        If BlockLength <= 0 Then Throw New ArgumentOutOfRangeException("Invalid: BlockLength must be greater than 0")

        Dim ByteBlocks As New List(Of Byte())
        Dim BlockQty As Integer = Math.Ceiling(Data.Length / BlockLength)
        For i As Integer = 0 To BlockQty - 1
            Dim CopyLength As Integer = BlockLength
            If (i = BlockQty - 1) AndAlso (Data.Length Mod BlockLength <> 0) Then
                CopyLength = Data.Length Mod BlockLength
            End If
            Dim CopyBuffer(CopyLength - 1) As Byte
            System.Array.Copy(Data, i * BlockLength, CopyBuffer, 0, CopyLength)
            ByteBlocks.Add(CopyBuffer)
        Next
        Return ByteBlocks
    End Function

    Private Function _RemoveHexWhitespace(Text As String) As String
        Return Nz(Text, "").Replace("-", "").Replace(" ", "").Replace("<", "").Replace(">", "")
    End Function

    <Extension()>
    Public Function Rot(Value As String, RotBy As Integer) As String
        Return New String(Value.Select(Function(c) Rot(c, RotBy)).ToArray)
    End Function

    <Extension()>
    Public Function Rot(Value As Char, RotBy As Integer) As Char
        If RotBy < 0 Then Throw New Exception("Invalid: RotBy (" & RotBy & "). Value cannot be negative")
        Dim myResult As Char = Value
        Dim ValueOrdinal As Integer = Convert.ToInt32(Value)
        If ValueOrdinal >= Convert.ToInt32("a"c) AndAlso ValueOrdinal <= Convert.ToInt32("z"c) Then
            ValueOrdinal -= 97
            myResult = Chr(Convert.ToInt32("a"c) + ((ValueOrdinal + RotBy) Mod 26))
        ElseIf ValueOrdinal >= Convert.ToInt32("A"c) AndAlso ValueOrdinal <= Convert.ToInt32("Z"c) Then
            ValueOrdinal -= 65
            myResult = Chr(Convert.ToInt32("A"c) + ((ValueOrdinal + RotBy) Mod 26))
        End If
        Return myResult
    End Function

    <Extension()>
    Public Function RemoveHexWhitespace(Text As String) As String
        Dim hexString As String = _RemoveHexWhitespace(Text)
        If hexString.Length Mod 2 <> 0 Then
            Throw New ArgumentException("Hexadecimal value length must be even.", "Text")
        End If
        Return hexString
    End Function

    <Extension()>
    Public Function FormatUnderscore(Text As String) As String
        Return ToJoin_(Text.ToArray.ToList)
    End Function

    <Extension()>
    Public Function TryRemoveHexWhitespace(ByRef Text As String) As Boolean
        Text = _RemoveHexWhitespace(Text)
        If Text.Length Mod 2 <> 0 Then Return False
        Return True
    End Function

    <Extension()>
    Public Function HexToBytes_MaskedValue(value As String) As Byte()
        Return HexToBytes(value.Replace("x", "0"))
    End Function

    <Extension()>
    Public Function TryHexToBytes(value As String, ByRef Result As Byte()) As Boolean
        If Not TryRemoveHexWhitespace(value) Then Return False
        If value = "" Then
            ReDim Result(-1)
        Else
            Dim NumberChars As Integer = value.Length \ 2
            ReDim Result(NumberChars - 1)
            For i As Integer = 0 To NumberChars - 1
                If Byte.TryParse(value.Substring(i * 2, 2), System.Globalization.NumberStyles.HexNumber, Nothing, Result(i)) = False Then Return False
            Next
        End If
        Return True
    End Function

    <Extension()>
    Public Function HexToBytes(value As String) As Byte()
        Dim Text As String = RemoveHexWhitespace(value)
        If Text = "" Then Return New Byte() {}
        Dim numChars As Integer = Text.Length \ 2
        Dim bytes(numChars - 1) As Byte
        For i As Integer = 0 To numChars - 1
            bytes(i) = Convert.ToByte(Text.Substring(i * 2, 2), 16)
        Next
        Return bytes
    End Function

    <Extension()>
    Public Function HexLength8(Text As String) As String
        Dim ByteQty As Byte
        If Not Byte.TryParse(RemoveHexWhitespace(Text).Length \ 2, ByteQty) Then Throw New Exception("Invalid Byte")
        Return ByteQty.ToString("X").PadLeft(2, "0")
    End Function

    <Extension()>
    Public Function HexLength16(Text As String) As String
        Dim UInt16Qty As UInt16
        If Not UInt16.TryParse(RemoveHexWhitespace(Text).Length \ 2, UInt16Qty) Then Throw New Exception("Invalid UInt16")
        Return UInt16Qty.ToString("X").PadLeft(4, "0")
    End Function

    <Extension()>
    Public Function Length16(Text As String) As String
        Dim UInt16Qty As UInt16
        If Not UInt16.TryParse(Text.Length.ToString, UInt16Qty) Then Throw New Exception("Invalid UInt16")
        Return UInt16Qty.ToString("X").PadLeft(4, "0")
    End Function

    <Extension()>
    Public Function PadLeftHex(Text As String) As String
        Return Text.PadLeft(Text.Length + (Text.Length Mod 2), "0")
    End Function

    <Extension()>
    Public Function GetBytes(Data As String, Optional Encoding As System.Text.Encoding = Nothing) As Byte()
        If Encoding Is Nothing Then Encoding = System.Text.Encoding.UTF8
        Return Encoding.GetBytes(Data)
    End Function

    <Extension()>
    Public Function ToHexNullPadRight(Text As String, TotalBytes As Integer) As String
        If Text Is Nothing Then Text = ""
        If Text.Length > TotalBytes Then Throw New Exception(F("'{0}' exceeds the max length. (Max Length: {1})", Text, TotalBytes))
        Return "<" & ToHex(Text) & " " & ToHex(New Byte(TotalBytes - Text.Length - 1) {}) & ">"
    End Function

    <Extension()>
    Public Function HexToAscii(Text As String) As String
        Return ToChrW(HexToBytes(Text))
    End Function

    <Extension()>
    Public Function IsHex(Value As String) As Boolean
        If Value Is Nothing Then Return False
        Value = _RemoveHexWhitespace(Value)
        If Value.Trim = "" Then Return False
        Return System.Text.RegularExpressions.Regex.IsMatch(Value, "\A\b[0-9a-fA-F]+\b\Z") AndAlso (Value.Length Mod 2 = 0)
    End Function

    <Extension()>
    Public Function ToHex(Text As String) As String
        Return ToHex(ToBytes_UTF8(Text))
    End Function

    <Extension()>
    Public Function ToBytes_UTF8(Text As String) As Byte()
        Return System.Text.Encoding.UTF8.GetBytes(Nz(Text, ""))
    End Function

    <Extension()>
    Public Function ToBase64String(Text As String) As String
        Return Convert.ToBase64String(ToBytes_UTF8(Text))
    End Function

    <Extension()>
    Public Function Base64ToBytes(Text As String) As Byte()
        Return Convert.FromBase64String(Text)
    End Function

    <Extension()>
    Public Function Base64ToString(Text As String, Optional Encoding As System.Text.Encoding = Nothing) As String
        If Encoding Is Nothing Then Encoding = System.Text.Encoding.UTF8
        Return Encoding.GetString(Convert.FromBase64String(Text))
    End Function

    <Extension()>
    Public Function TryBase64ToBytes(Value As String, ByRef Result As Byte()) As Boolean
        Try
            Result = Base64ToBytes(Value)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    <Extension()>
    Public Function TryBase64UrlDecode(Value As String, ByRef Result As Byte()) As Boolean
        Try
            Value = HttpUtility.UrlDecode(Value)
            Result = Base64ToBytes(Value)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    <Extension()>
    Public Function PadBase64(Text As String) As String
        While Text.Length Mod 4 <> 0
            Text &= "="
        End While
        Return Text
    End Function

    <Extension()>
    Public Function SplitTrimAll(value As String, Optional Delimiter As Char = ","c) As String()
        Return TrimAll(value.Split(New Char() {Delimiter}, StringSplitOptions.RemoveEmptyEntries))
    End Function

    <Extension()>
    Public Function TrimAll(value As String()) As String()
        Return Array.ConvertAll(value, AddressOf Trim)
    End Function

    <Extension()>
    Public Function ToArrayInt(value As String()) As Integer()
        Return Array.ConvertAll(value, Function(s) NzInt(s, 0))
    End Function

    <Extension, System.Diagnostics.DebuggerStepThrough()>
    Public Function ToJoin(value As String(), delimiter As String) As String
        If value Is Nothing Then Return ""
        Return Nz(String.Join(delimiter, value), "")
    End Function

    <Extension, System.Diagnostics.DebuggerStepThrough()>
    Public Function ToJoin(Of T)(value As List(Of T), delimiter As String) As String
        Return ToJoin(value.ConvertAll(Function(x) Nz(x, "")).ToArray, delimiter)
    End Function

    <Extension>
    Public Function ToJoinComma(value As String()) As String
        Return ToJoin(value, ",")
    End Function

    <Extension>
    Public Function ToJoinComma(Of T)(value As List(Of T)) As String
        Return ToJoin(Of T)(value, ",")
    End Function

    <Extension>
    Public Function ToJoin_(value As String()) As String
        Return ToJoin(value, "_")
    End Function

    <Extension>
    Public Function ToJoin_(Of T)(value As List(Of T)) As String
        Return ToJoin(Of T)(value, "_")
    End Function

    <Extension()>
    Public Function RemoveDuplicates(value As String, Delimeter As String) As String
        Return ToJoin(TrimAll(Split(value, Delimeter, , CompareMethod.Text)).Distinct.ToArray, Delimeter)
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function RemoveNonNumerics(Text As String, Optional AllowDecimal As Boolean = False) As String
        If Not AllowDecimal Then
            'Remove Non-Numeric
            Return System.Text.RegularExpressions.Regex.Replace(Text, "\D", "")
        Else
            'Remove Non-Numeric Allowing Decimal
            Return System.Text.RegularExpressions.Regex.Replace(Text, "[^\.0-9]", "")
        End If
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function RemoveNonPrintableChars(ByVal MyText As String) As String
        Dim MyCharsToRemove As String = String.Empty
        Dim MyPattern As String

        For i As Integer = 0 To 31
            MyCharsToRemove &= ChrW(i)
        Next
        MyCharsToRemove &= ChrW(&H81)

        MyPattern = "[" & MyCharsToRemove & "]"
        If System.Text.RegularExpressions.Regex.IsMatch(MyText, MyPattern) Then
            MyText = System.Text.RegularExpressions.Regex.Replace(MyText, MyPattern, "")
        End If
        Return MyText
    End Function

    <Extension()>
    Public Function RemoveNonAlphaNumerics(Text As String) As String
        Return New String(Text.Where(Function(a) Char.IsLetterOrDigit(a)).ToArray)
    End Function

    <Extension()>
    Public Function RemoveNonAlphaNumerics_AllowSpaces(Text As String) As String
        Return New String(Text.Where(Function(a) Char.IsLetterOrDigit(a) Or Char.IsWhiteSpace(a)).ToArray)
    End Function

    <Extension()>
    Public Function ConformFileName(Text As String, Optional NewValue As String = "", Optional ValueIfEmpty As String = "") As String
        Dim rgx As New System.Text.RegularExpressions.Regex("[^A-Za-z0-9_'!\-\(\)\.\*]") '' Not Allowed: " / \ [ ] : ; | = , + < >
        Dim ReturnValue As String = rgx.Replace(Text, NewValue)
        If ReturnValue.Length <= 0 Then Return ValueIfEmpty
        Return ReturnValue
    End Function

    <Extension()>
    Public Function RemoveNonAlphaNumerics_AllowSpacesPunctuation(ByVal Text As String) As String
        Return New String(Text.Where(Function(a) Char.IsLetterOrDigit(a) Or Char.IsPunctuation(a) Or Char.IsWhiteSpace(a)).ToArray)
    End Function


#Disable Warning IDE0006 ' Missing Documentation Comment
    <Extension()>
    Public Function RemoveNewLineChars(Text As String, Optional Delimiter As String = " ") As String
#Enable Warning IDE0006 ' Missing Documentation Comment
        Return Text.Replace(vbCrLf, Delimiter).Replace(vbCr, Delimiter).Replace(vbLf, Delimiter)
    End Function

#End Region

#Region " xString "

    <Extension()>
    Public Function xRight(value As String, Length As Integer) As String
        Return xMid(value, Math.Max(1, Len(value) - Length + 1))
    End Function

    <Extension()>
    Public Function xLeft(value As String, Length As Integer) As String
        Return xMid(value, 1, Length)
    End Function

    <Extension()>
    Public Function xLeftBytes(value As String, MaxBytes As Integer) As String
        Try
            Dim TrimmedValue As String = xLeft(value, MaxBytes)
            While GetBytes(TrimmedValue).Count > MaxBytes
                TrimmedValue = TrimmedValue.Substring(0, TrimmedValue.Length - 1)
            End While
            Return TrimmedValue
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex)
        End Try
    End Function

    <Extension()>
    Public Function xMid(value As String, Start As Integer) As String
        Return xMid(value, Start, Len(value))
    End Function

    <Extension()>
    Public Function xMid(value As String, Start As Integer, Length As Integer) As String
        Try
            Return Mid(value, Start, Math.Max(0, Length))
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex)
        End Try
    End Function

    <Extension(), System.Diagnostics.DebuggerStepThrough()>
    Public Function xReplace(value As String, oldValue As String, newValue As String) As String
        If value = "" Then Return ""
        Return value.Replace(oldValue, newValue)
    End Function

    <Extension()>
    Public Function xReplaceFirst(value As String, oldValue As String, newValue As String) As String
        If value = "" Then Return ""
        Dim Position As Integer = value.IndexOf(oldValue)
        If Position < 0 Then Return value
        Return value.Remove(Position, oldValue.Length).Insert(Position, newValue)
    End Function

    <Extension()>
    Public Function xMid(Str As String, StrFrom As String, StrTo As String) As String
        Try
            Dim IndexA As Integer = Str.IndexOf(StrFrom)
            If IndexA < 0 Then Return Str
            Dim ValueB As String = Str.Substring(IndexA)
            Dim IndexB As Integer = ValueB.IndexOf(StrTo)
            Return ValueB.Substring(StrFrom.Length - 1, IndexB + 1)
        Catch ex As Exception
            Throw Logger.LogException(ex)
        End Try
    End Function

#End Region

    <Extension()>
    Public Function ToCamelCase(Value As String) As String
        If Value.Length = 1 Then Return Value.ToUpper
        Return xMid(Value, 1, 1).ToUpper & xMid(Value, 2).ToLower
    End Function

    <Extension()>
    Public Function ToCamelCase(Words As solvodexList) As String
        Dim myResult As String = ""
        For Each Word As String In Words
            If Word.Length = 1 Then
                myResult &= Word.ToUpper
            Else
                myResult &= xMid(Word, 1, 1).ToUpper & xMid(Word, 2).ToLower
            End If
        Next
        Return myResult
    End Function

    <Extension()>
    Public Function ToHtml(Str As String, Optional WrapWithHtmlTags As Boolean = True) As String
        Try
            If Str Is Nothing Then Throw New Exception("String cannot be empty")
            Str = HttpUtility.UrlDecode(Str)
            Dim Result As String = Replace(WebUtility.HtmlEncode(Str), vbCrLf, "<br>")
            If WrapWithHtmlTags Then
                Result = "<html><body style='font-size:11.0pt;font-family:Calibri,sans-serif;'>" & Result & "</body></html>"
            End If
            Return Result
        Catch ex As Exception
            Logger.LogException(ex)
        End Try
        Return Str '' Return Original String on Error
    End Function

    <Extension()>
    Public Function xIsDate(value As String) As Boolean
        If value = "" Then Return False
        Dim result As DateTime
        Return DateTime.TryParse(value, result)
    End Function

    <Extension()>
    Public Function IsEmptyZeroFalse(value As String) As Boolean
        If IsNullOrWhiteSpace(value) Then Return True
        If value = "0" Then Return True
        If value = "False" Then Return True
        Return False
    End Function

    <Extension()>
    Public Function StartsWith(source As String, ParamArray list As String()) As Boolean
        For Each value In list
            If source.StartsWith(value) Then
                Return True
            End If
        Next
        Return False
    End Function

    <Extension()>
    Public Function EndsWith(source As String, ParamArray list As String()) As Boolean
        For Each value In list
            If source.EndsWith(value) Then
                Return True
            End If
        Next
        Return False
    End Function

    <Extension()>
    Public Function RemoveNonASCII(value As String) As String
        Return System.Text.RegularExpressions.Regex.Replace(value, "[^\u0000-\u007F]", "")
    End Function

    <Extension()>
    Public Function ContainsNonASCII(value As String) As Boolean
        Return System.Text.RegularExpressions.Regex.IsMatch(value, "[^\u0000-\u007F]")
    End Function

    <Extension()>
    Public Function ContainsNonNumeric(value As String) As Boolean
        Return System.Text.RegularExpressions.Regex.IsMatch(value, "\D")
    End Function

    <Extension()>
    Public Function IsNullOrEmpty(Value As String) As Boolean
        Return String.IsNullOrEmpty(Value)
    End Function

    <Extension()>
    Public Function IsNullOrWhiteSpace(Value As String) As Boolean
        Return String.IsNullOrWhiteSpace(Value)
    End Function

    <Extension()>
    Public Function ToHash_SHA256(Text As String) As String
        Dim Bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(Text)
        Dim SHA256 As New SHA256Managed()
        Dim Hash As Byte() = SHA256.ComputeHash(Bytes)
        Dim sb As New System.Text.StringBuilder()
        For Each value As Byte In Hash
            sb.AppendFormat("{0:x2}", value)
        Next
        Return sb.ToString
    End Function


    <Extension()>
    Public Function ToHash_SHA256(Text As String, Password As Byte()) As String
        Dim Bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(Text)
        Dim HMAC As New HMACSHA256(Password)
        Dim Hash As Byte() = HMAC.ComputeHash(Bytes)
        Dim sb As New System.Text.StringBuilder()
        For Each value As Byte In Hash
            sb.Append(value.ToString("x2"))
        Next
        Return sb.ToString
    End Function

    <Extension()>
    Public Function BetweenString(Text As String, Prefix As String, Suffix As String) As String
        If (Text.Contains(Prefix)) AndAlso (Text.Contains(Suffix)) Then
            Dim indexOfStart As Integer = Text.IndexOf(Prefix)
            If (indexOfStart = -1) Then Return ""
            Dim indexOfEnd As Integer = Text.IndexOf(Suffix, indexOfStart + Prefix.Length)
            If (indexOfEnd = -1) Then Return ""
            Return Text.Substring(indexOfStart + Prefix.Length, indexOfEnd - indexOfStart - Prefix.Length)
        End If
        Return ""
    End Function

    Private Function XMLEscapeChars() As solvodexDictionary
        Try
            Static myResult As solvodexDictionary = New solvodexDictionary From {
                {"&", "&amp;"},
                {">", "&gt;"},
                {"<", "&lt;"},
                {"'", "&apos;"},
                {Chr(34), "&quot;"}
            }
            Return myResult
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex)
        End Try
    End Function

    ''' <summary>
    ''' Decodes XML encoded characters. Example: &amp;
    ''' </summary>
    <Extension()>
    Public Function XmlEscapeDecode(value As String) As String
        Try
            Dim myResult As String = value
            XMLEscapeChars.Reverse.ToList().ForEach(Sub(x) myResult = myResult.Replace(x.Value, x.Key))
            Return myResult
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex)
        End Try
    End Function

    ''' <summary>
    ''' Encodes XML control characters. Example: &
    ''' </summary>
    <Extension()>
    Public Function XmlEscape(value As String) As String
        Try
            Dim myResult As String = value
            XMLEscapeChars.ToList().ForEach(Sub(x) myResult = myResult.Replace(x.Key, x.Value))
            Return myResult
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex)
        End Try
    End Function

    <Extension()>
    Public Function ToString_XSD(value As [Enum]) As String
        Dim myResult As String = value.ToString
        If myResult.ToLower.StartsWith("item") Then myResult = xMid(myResult, 5)
        Return myResult
    End Function

    ''' <summary>
    ''' Converts string to Enum Item
    ''' </summary>
    <Extension()>
    Public Function ToEnumItem(Of T)(Name As String) As T
        Try
            Return DirectCast([Enum].Parse(GetType(T), Name, True), T)
        Catch ex As Exception
            Throw Logger.LogException(ex)
        End Try
    End Function

    <Extension()>
    Public Function xEnumParse(Type As Type, Name As String) As Object
        Return GetType(solvodexExtensions).GetMethod("xEnumParse", {GetType(String)}).MakeGenericMethod(Type).Invoke(Nothing, {Name})
    End Function

    ''' <summary>
    ''' Converts string to Enum Item
    ''' </summary>
    <Extension()>
    Public Function xEnumParse(Of T As {Structure, IConvertible})(Name As String) As T
        Try
            Dim NewEnumItem As New T
            If TryToEnumItem(Name, NewEnumItem) Then Return NewEnumItem '' Return Enum Item
            Dim Attributes As Object() = GetType(T).GetCustomAttributes(GetType(xEnumValueIfNotFound), False)
            If Attributes.Count > 0 Then '' Return Enum Item or ValueIfNotFound (if specified in Enum definitions)
                Return DirectCast(Attributes.First, xEnumValueIfNotFound).Value
            Else '' If ValueIfNotFound is not specified then return error
                Return ToEnumItem(Of T)(Name)
            End If
        Catch ex As Exception
            Throw Logger.LogException(ex)
        End Try
    End Function

    Public Function TryToEnumItem(Of T As {Structure, IConvertible})(Name As String, ByRef EnumItem As T) As Boolean
        Try
            Return [Enum].TryParse(Name, True, EnumItem)
        Catch ex As Exception
            Throw Logger.LogException(ex)
        End Try
    End Function

    ''' <summary>
    ''' Get Description from Enum Item
    ''' </summary>
    <Extension()>
    Public Function Description(value As [Enum]) As String
        Dim attributes As DescriptionAttribute() = DirectCast(value.GetType().GetField(value.ToString()).GetCustomAttributes(GetType(DescriptionAttribute), False), DescriptionAttribute())
        If (attributes IsNot Nothing) AndAlso (attributes.Length > 0) Then
            Return attributes(0).Description
        End If
        Return value.ToString()
    End Function

    ''' <summary>
    ''' Converts Hex string to byte array. Do not include spaces
    ''' </summary>
    <Extension()>
    Public Function ToByteArray(hexData As IEnumerable(Of Char)) As Byte()
        Dim numKeys As Integer = hexData.Count

        If numKeys Mod 2 = 1 Then
            Throw New InvalidOperationException("Hex data cannot have an odd number of digits")
        End If

        Dim res((numKeys >> 1) - 1) As Byte
        Dim count As Integer = 0
        Dim hc As Integer = -1

        For Each hexChar As Char In hexData
            If hc < 0 Then
                hc = GetByteValue(Convert.ToByte(hexChar))
            Else
                res(count) = Convert.ToByte((hc << 4) + GetByteValue(Convert.ToByte(hexChar)))
                count += 1
                hc = -1
            End If
        Next

        Return res
    End Function

    Private Function GetByteValue(c As Byte) As Integer
        Dim res As Integer = If(c < &H3A,
                     CInt(c) - &H30,
                     If(c < &H61,
                        CInt(c) - (&H41 - 10),
                        CInt(c) - (&H61 - 10)))

        If res > 15 OrElse res < 0 Then
            Throw New ArgumentOutOfRangeException(String.Format("Character '{0}' is not a valid Hex value.", c))
        End If
        Return res
    End Function

    <Extension()>
    Public Function Count_Safe(This As DataView) As Integer
        If This Is Nothing Then Return 0
        Return This.Count
    End Function

    <Extension()>
    Public Function ToDictionary(source As DataView, KeyColumnName As String, ValueColumnName As String) As solvodexDictionary
        Dim myResult As New solvodexDictionary
        For Each dr As DataRowView In source
            myResult.Add(Nz(dr(KeyColumnName), ""), Nz(dr(ValueColumnName), ""))
        Next
        Return myResult
    End Function

    <Extension()>
    Public Function ToDictionary_IntDec(source As DataRow(), KeyColumnName As String, ValueColumnName As String) As Dictionary(Of Integer, Decimal)
        Dim myResult As New Dictionary(Of Integer, Decimal)
        For Each dr As DataRow In source
            myResult.Add(NzInt(dr(KeyColumnName), 0), NzDec(dr(ValueColumnName), 0))
        Next
        Return myResult
    End Function

    <Extension()>
    Public Function ToXML(This As DataTable, IncludeSchema As Boolean) As String
        If This.TableName = "" Then This.TableName = "Table"
        Dim stream As New IO.MemoryStream()
        This.WriteXml(stream, If(IncludeSchema, XmlWriteMode.WriteSchema, XmlWriteMode.IgnoreSchema))
        stream.Position = 0
        Return New IO.StreamReader(stream).ReadToEnd
    End Function

    <Extension()>
    Public Function FromXML(This As DataTable, XML As String) As DataTable
        Dim Settings As New System.Xml.XmlReaderSettings With {.DtdProcessing = System.Xml.DtdProcessing.Prohibit, .XmlResolver = Nothing}
        This.ReadXml(System.Xml.XmlReader.Create(New IO.StringReader(XML), Settings))
        Return This
    End Function

    <Extension()>
    Public Function ToCSV(This As DataTable, Optional IncludeColumnHeaders As Boolean = True) As String
        Try
            Logger.Log("Enter")
            Dim sb As New System.Text.StringBuilder()

            If IncludeColumnHeaders Then
                Dim headers As IEnumerable(Of String) = This.Columns.Cast(Of DataColumn)().Select(Function(column) column.ColumnName)
                sb.AppendLine(String.Join(",", headers))
            End If

            For Each row As DataRow In This.Rows
                Dim fields As IEnumerable(Of String) = row.ItemArray.Select(Function([field]) """" + [field].ToString().Replace("""", """""") + """")
                sb.AppendLine(String.Join(",", fields))
            Next

            Return sb.ToString
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex)
        Finally
            Logger.Log("Exit")
        End Try
    End Function

    <Extension()>
    Public Sub ToCSV(This As DataTable, FilePath As String, Optional IncludeColumnHeaders As Boolean = True)
        Try
            Logger.Log("Enter")
            IO.File.WriteAllText(FilePath, This.ToCSV(IncludeColumnHeaders))
        Catch ex As Exception
            Logger.LogException_LogOnly(ex)
            Throw
        Finally
            Logger.Log("Exit")
        End Try
    End Sub

    Public Sub ConvertType(DC As DataColumn, ConvertTo As Type)
        Try
            Logger.Log("Enter")
            Dim ColumnOrdinal As Integer = DC.Ordinal
            Dim DT As DataTable = DC.Table
            Dim ColName As String = DC.ColumnName
            DT.Columns.Add(ColName & "_New", ConvertTo)
            For Each DR As DataRowView In New DataView(DT)
                DR(ColName & "_New") = DR(ColName)
            Next
            DT.Columns.Remove(DC)
            DT.Columns(ColName & "_New").ColumnName = ColName
            DT.Columns(ColName).SetOrdinal(ColumnOrdinal)
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex)
        Finally
            Logger.Log("Exit")
        End Try
    End Sub

    <Extension()>
    Public Sub RemoveBlankColumns(This As DataTable)
        Dim BlankColumnsList As New List(Of DataColumn)
        For Each DC As DataColumn In This.Columns
            Dim ColumnIsEmpty As Boolean = False
            For Each DR As DataRow In This.Rows
                If Nz(DR(DC.ColumnName), "") <> "" Then
                    ColumnIsEmpty = True
                    Exit For
                End If
            Next
            If Not ColumnIsEmpty Then BlankColumnsList.Add(DC)
        Next
        BlankColumnsList.ForEach(Sub(c) This.Columns.Remove(c))
    End Sub

    <Extension()>
    Public Function ToTextTable(This As DataTable, AddCommasForNumericColumns As Boolean) As String
        '' Adds commas to numeric columns and pads text columns to column length
        Dim GetNumberFormatString As Func(Of Decimal, String) = Function(Num As Decimal) As String
                                                                    Dim FormatString As String = "#,##0"
                                                                    Dim myBytes As Byte() = System.BitConverter.GetBytes(Decimal.GetBits(Num)(3))
                                                                    Dim DecimalLength As Byte = myBytes(2)
                                                                    If DecimalLength > 0 Then
                                                                        FormatString &= "." & New String("#", DecimalLength)
                                                                    End If
                                                                    Return FormatString
                                                                End Function

        Dim myResult As String = "+"
        Dim ColumnLengths As New Dictionary(Of Integer, Integer)

        For Each Column As DataColumn In This.Columns
            Dim ColumnName As String = Column.ColumnName
            Dim ColIndex As Integer = This.Columns(ColumnName).Ordinal
            Dim MaxLength As Integer = Column.Caption.Length
            For Each Row As DataRow In This.Rows
                Dim ValueLen As Integer = Nz(Row(ColIndex), "").Length
                If AddCommasForNumericColumns AndAlso [In](Column.DataType, GetType(Integer), GetType(Decimal)) Then
                    Dim NewVal As Decimal = NzDec(Row(ColIndex), 0)
                    ValueLen = Format(NewVal, GetNumberFormatString(NewVal)).Length
                End If
                If ValueLen > MaxLength Then MaxLength = ValueLen
            Next
            ColumnLengths.Add(ColIndex, MaxLength)
            myResult &= (New String("-", MaxLength)) & "+"
        Next

        Dim sb As New System.Text.StringBuilder()

        '' Append Table Top
        sb.AppendLine(myResult)

        '' Append Table Headers
        For i As Integer = 0 To This.Columns.Count - 1
            sb.Append("|" & This.Columns(i).Caption.PadRight(ColumnLengths(i)) & If(i = This.Columns.Count - 1, "|", ""))
        Next : sb.AppendLine("")

        '' Append Horizontal Line
        sb.AppendLine(myResult)

        '' Append Table Body
        For r As Integer = 0 To This.Rows.Count - 1
            Dim Row As DataRow = This.Rows(r)
            For c As Integer = 0 To This.Columns.Count - 1
                Dim CellValue As Object = Row(c)
                Dim NewCellValue As String = ""
                If [In](This.Columns(c).DataType, GetType(Integer), GetType(Decimal)) Then '' Pad within Integer/Decimal Columns Right
                    If AddCommasForNumericColumns Then
                        CellValue = Format(CellValue, GetNumberFormatString(NzDec(CellValue, 0)))
                    End If
                    NewCellValue = Nz(CellValue, "").PadLeft(ColumnLengths(c))
                Else '' Pad within other Columns Left
                    NewCellValue = Nz(CellValue, "").PadRight(ColumnLengths(c))
                End If
                sb.Append("|" & NewCellValue & If(c = This.Columns.Count - 1, "|", ""))
            Next : sb.AppendLine()
        Next

        '' Append Table Bottom
        sb.AppendLine(myResult)

        Return sb.ToString
    End Function

    <Extension()>
    Public Function FromXML(ByVal This As solvodexDictionary, XML As String) As solvodexDictionary
        Try
            If XML <> "" Then
                Dim myResult As Dictionary(Of String, String) = XElement.Parse(XML).Elements.ToDictionary(
                    Function(el) Nz(el.Name, ""),
                    Function(el) Nz(el.Value, ""))
                For Each kvp As KeyValuePair(Of String, String) In myResult
                    This.Add(kvp.Key, kvp.Value)
                Next
            End If
            Return This
        Catch ex As Exception
            Throw Logger.LogException(ex)
        End Try
    End Function

    <Extension()>
    Public Function FromXML(ByVal This As solvodexDictionary, XML As String, Node As String) As solvodexDictionary
        Dim MyXml As XDocument = XDocument.Parse(XML)
        If MyXml.Root.Descendants(Node).Count Then
            Return This.FromXML(MyXml.Root.Descendants(Node)(0).ToString)
        Else
            Return This
        End If
    End Function

    <Extension()>
    Public Function XMLToDictionary(XML As String) As solvodexDictionary
        Dim MyDictionary As New solvodexDictionary
        Dim LoadedConfig As Dictionary(Of String, String) = XElement.Parse(XML).Elements.ToDictionary(
            Function(el) Nz(el.Name, ""),
            Function(el) Nz(el.Value, ""))
        MyDictionary.Clear()
        For Each kvp As KeyValuePair(Of String, String) In LoadedConfig
            MyDictionary.Add(kvp.Key, kvp.Value)
        Next
        Return MyDictionary
    End Function

    <Extension()>
    Public Function XMLToDictionary_AllDescendants(value As String, GetAttributeAsValue As Boolean) As solvodexDictionary
        Return ToDictionary_AllDescendants(XDocument.Parse(value), GetAttributeAsValue)
    End Function

    <Extension()>
    Public Function ToDictionary_AllDescendants(value As XDocument, GetAttributeAsValue As Boolean) As solvodexDictionary
        Dim MyDictionary As New solvodexDictionary
        For Each ThisElement As XElement In value.Descendants.Where(Function(p) p.HasElements = False)
            Dim ElementCounter As Integer = 0
            Dim ElementName As String = ThisElement.Name.LocalName
            While MyDictionary.ContainsKey(ElementName)
                ElementName = ThisElement.Name.LocalName & "_" & Math.Max(System.Threading.Interlocked.Increment(ElementCounter), ElementCounter - 1)
            End While
            If GetAttributeAsValue Then
                If ThisElement.HasAttributes Then
                    MyDictionary.Add(ElementName, ThisElement.FirstAttribute.Value)
                End If
            Else
                MyDictionary.Add(ElementName, ThisElement.Value)
            End If
        Next
        Return MyDictionary
    End Function

    <Extension()>
    Public Function ToURLEncoded(ByVal This As Object, ListType As solvodexDictionary.EnumListTypes) As String
        Return ToDictionary(This, ListType).ToString(True)
    End Function

    <Extension()>
    Public Function ToURLEncoded(ByVal This As IymwDictionary) As String
        Return ToDictionary(This).ToString(True)
    End Function

    <Extension()>
    Public Function ToDictionary(This As Object, ListType As solvodexDictionary.EnumListTypes) As solvodexDictionary
        Return New solvodexDictionary(This, ListType)
    End Function

    <Extension()>
    Public Function ToDictionary(ByVal This As IymwDictionary) As solvodexDictionary
        Return New solvodexDictionary(This, This.ListType)
    End Function

    <Extension()>
    Public Function ToDictionary(ByVal This As String) As solvodexDictionary '' Parse Query String
        Return New solvodexDictionary(This)
    End Function

    <Extension()>
    Public Function IsNonSerialized(ByVal Field As System.Reflection.MemberInfo) As Boolean
        Dim Attributes As xNonSerialized() = Field.GetCustomAttributes(GetType(xNonSerialized), True)
        If Attributes Is Nothing OrElse Attributes.Count = 0 Then Return False
        Return True
    End Function

    <Extension()>
    Public Function IsEnumAsString(ByVal Field As System.Reflection.MemberInfo) As Boolean
        Dim Attributes As xEnumAsString() = Field.GetCustomAttributes(GetType(xEnumAsString), True)
        If Attributes Is Nothing OrElse Attributes.Count = 0 Then Return False
        Return True
    End Function

    <Extension()>
    Public Function IsEnumAsInt(ByVal Field As System.Reflection.MemberInfo) As Boolean
        Dim Attributes As xEnumAsInt() = Field.GetCustomAttributes(GetType(xEnumAsInt), True)
        If Attributes Is Nothing OrElse Attributes.Count = 0 Then Return False
        Return True
    End Function

    <Extension()>
    Public Function ToDictionary(NVC As Collections.Specialized.NameValueCollection, Optional ErrorOnDuplicate As Boolean = False, Optional KeyToLower As Boolean = False) As solvodexDictionary
        If NVC.Count = 0 Then Return Nothing
        Dim myResult As New solvodexDictionary
        For Each Key As String In NVC.Keys
            If KeyToLower Then Key = Key?.ToLower
            If ErrorOnDuplicate AndAlso Not IsNullOrEmpty(Key) AndAlso myResult.ContainsKey(Key) Then Throw New Exception("Duplicate key - " & Key & " - exists.")
            If Not IsNullOrEmpty(Key) AndAlso Not myResult.ContainsKey(Key) Then myResult.Add(Key, NVC(Key))
        Next
        Return myResult
    End Function

    <Extension()> Public Function GetDictKeyOfVal(Str As String, Dict As solvodexDictionary) As String
        If Dict Is Nothing Then Return ""
        If Dict.ContainsKey(Str) Then Return Str
        If Dict.ContainsValue(Str) Then
            For Each KVP As KeyValuePair(Of String, String) In Dict
                If KVP.Value = Str Then Return KVP.Key
            Next
        End If
        Return ""
    End Function

    <Extension()> Public Function TryGetValue(Of T)(ByVal Data As Dictionary(Of T, String), Key As T) As String
        Dim myResult As String = ""
        Data.TryGetValue(Key, myResult)
        Return Nz(myResult, "")
    End Function

    <Extension()> Public Function TryGetValue(ByVal value As IymwDictionary, key As String) As String
        If value.AdditionalParameters IsNot Nothing Then
            Dim Result As String = value.AdditionalParameters.TryGetValue(key)
            If Result <> "" Then Return Result
        End If
        Select Case value.ListType
            Case solvodexDictionary.EnumListTypes.Fields
                Dim fld As System.Reflection.FieldInfo = value.GetType.GetField(key)
                If fld Is Nothing Then Return ""
                Return Nz(fld.GetValue(value), "")
            Case solvodexDictionary.EnumListTypes.Properties
                Dim pi As System.Reflection.PropertyInfo = value.GetType.GetProperty(key)
                If pi Is Nothing Then Return ""
                Return Nz(pi.GetValue(value, Nothing), "")
            Case Else
                Throw New Exception("Unsupported Type")
        End Select
    End Function

    <Extension()>
    Public Function ToClass(This As IymwDictionary, Destination As IymwDictionary, Optional Remove_EmptyZeroFalse_Values As Boolean = True) As Object
        Return ToDictionary(This).ToCopy(Remove_EmptyZeroFalse_Values).ToClass(Destination)
    End Function

    ''' <summary>
    ''' Converts to Dictionary to be used in JSON Serialization. Properties must be set at root level of class (If there are nested classes, those properties must be accessed within the <AdditionalParameters> PROPERTY)
    ''' </summary>
    <Extension()>
    Public Function ToDictionaryJSON(ByVal Data As IymwDictionary_Core) As solvodexDictionary
        Try
            Logger.Log("Enter")
            '' Validate that all fields have [DefaultValue] or [JsonIgnore] Attribute Set
            For Each Field As System.Reflection.FieldInfo In Data.GetType.GetFields
                If Not System.Attribute.IsDefined(Field, GetType(System.ComponentModel.DefaultValueAttribute)) Then
                    If Not System.Attribute.IsDefined(Field, GetType(Newtonsoft.Json.JsonIgnoreAttribute)) Then
                        Throw New Exception("Invalid Field: " & Nz(Field.Name, ""))
                    End If
                End If
            Next
            For Each Prop As System.Reflection.PropertyInfo In Data.GetType.GetProperties
                If Not System.Attribute.IsDefined(Prop, GetType(System.ComponentModel.DefaultValueAttribute)) Then
                    If Not System.Attribute.IsDefined(Prop, GetType(Newtonsoft.Json.JsonIgnoreAttribute)) Then
                        Throw New Exception("Invalid Property: " & Nz(Prop.Name, ""))
                    End If
                End If
            Next
            Dim result As solvodexDictionary = DeserializeAndFlatten(ToJSON(Data))
            For Each KVP As KeyValuePair(Of String, String) In Data.AdditionalParameters
                result.Add(KVP.Key, KVP.Value)
            Next
            Return result
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex)
        Finally
            Logger.Log("Exit")
        End Try
    End Function

    <Extension()>
    Public Function TrimAll(Data As solvodexDictionary) As solvodexDictionary
        '' Trims all keys and values
        Dim myResult As New solvodexDictionary
        If Data IsNot Nothing Then
            For Each KVP As KeyValuePair(Of String, String) In Data
                myResult.Add(KVP.Key?.Trim, KVP.Value?.Trim)
            Next
        End If
        Return myResult
    End Function

    <Extension()>
    Public Sub AddOrUpdateRange(Of K, V)(Data As Dictionary(Of K, V), AdditionalValues As IEnumerable(Of KeyValuePair(Of K, V)))
        Try
            Logger.Log("Enter")
            If Data Is Nothing Then Throw New Exception("Data cannot be null")
            If AdditionalValues IsNot Nothing Then
                For Each Param As KeyValuePair(Of K, V) In AdditionalValues
                    Data(Param.Key) = Param.Value '' Add or Replace item
                Next
            End If
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex)
        Finally
            Logger.Log("Exit")
        End Try
    End Sub

    <Extension()>
    Public Sub RemoveRange(Of K, V)(Data As IDictionary(Of K, V), DataToRemove As IDictionary(Of K, V), Optional MatchValue As Boolean = True)
        For Each Item As KeyValuePair(Of K, V) In DataToRemove
            If Data.ContainsKey(Item.Key) Then
                If MatchValue Then
                    If Not Data(Item.Key).Equals(Item.Value) Then Continue For
                End If
                Data.Remove(Item.Key)
            End If
        Next
    End Sub

    <Extension()>
    Public Function GetAllRecipients(Message As MailMessage) As List(Of String)
        Dim myResult As New List(Of String)
        Try
            Logger.Log("Enter")
            For Each Recipient As MailAddress In Message.To
                myResult.Add(Recipient.Address)
            Next
            For Each Recipient As MailAddress In Message.CC
                myResult.Add(Recipient.Address)
            Next
        Catch ex As Exception
            Logger.LogException_LogOnly(ex)
        Finally
            Logger.Log("Exit")
        End Try
        Return myResult
    End Function

    <Extension()>
    Public Function ContainsCaseInsensitive(source As List(Of String), Item As String) As Boolean
        If source.Any(Function(a) a.Equals(Item, StringComparison.OrdinalIgnoreCase)) Then Return True
        Return False
    End Function

    <Extension()>
    Public Sub AddIfNotNothing(Of T)(source As List(Of T), Item As T)
        If Item IsNot Nothing Then source.Add(Item)
    End Sub

    <Extension()>
    Public Function RemoveItem(Of T)(source As List(Of T), Item As T) As List(Of T)
        If Item IsNot Nothing Then source.Remove(Item)
        Return source
    End Function

    <Extension()>
    Public Function FormattedJson(value As String) As String

        Try
            Return JToken.Parse(value).ToString(Formatting.Indented)
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex)
        End Try

    End Function


    Public Function ToJSON_Formatted(value As Object) As String
        Return ToJSON(Of Object)(value, False, NullValueHandling.Ignore, DefaultValueHandling.Ignore, "", Newtonsoft.Json.Formatting.Indented, False)
    End Function


    Public Function ToJSON_Formatted(value As Object, DefaultValueHandling As DefaultValueHandling) As String
        Return ToJSON(Of Object)(value, False, NullValueHandling.Ignore, DefaultValueHandling, "", Newtonsoft.Json.Formatting.Indented, False)
    End Function

    <Extension()>
    Public Function ToJSON(value As Object) As String
        Return ToJSON(Of Object)(value, False, NullValueHandling.Ignore, DefaultValueHandling.Ignore, "", Newtonsoft.Json.Formatting.None, False)
    End Function

    <Extension()>
    Public Function ToJSON(value As Object, NullValueHandling As NullValueHandling, DefaultValueHandling As DefaultValueHandling, Optional IgnoreBlankProperties As Boolean = False) As String
        Return ToJSON(Of Object)(value, False, NullValueHandling, DefaultValueHandling, "", Newtonsoft.Json.Formatting.None, IgnoreBlankProperties)
    End Function

    Public Function ToJSON_Redshift(value As Object) As String
        Return ToJSON(Of Object)(value, True, NullValueHandling.Ignore, DefaultValueHandling.Ignore, "", Newtonsoft.Json.Formatting.None, False)
    End Function

    Public Function ToJSON_Redshift(Of T)(value As List(Of T)) As String
        Return ToJoin(value.ConvertAll(Function(a) ToJSON_Redshift(a)), vbCrLf)
    End Function

    Public Function ToJSON_LineBreak(Of T)(value As List(Of T)) As String
        Return JsonFix(ToJoin(value.ConvertAll(Function(a) ToJSON(a)), "," & vbCrLf))
    End Function

    <Extension()>
    Public Function ToJSONL(Of T)(value As List(Of T)) As String
        Return ToJoin(value.ConvertAll(Function(a) ToJSON(a)), vbCrLf)
    End Function

    Public Class ToJSONContractResolver
        Inherits DefaultContractResolver
        Private Options As ToJSONContractResolverOptions
        Sub New(setOptions As ToJSONContractResolverOptions)
            Options = If(setOptions Is Nothing, New ToJSONContractResolverOptions With {.EnableLowercase = False, .IgnoreBlankProperties = False}, setOptions)
        End Sub
        Protected Overrides Function ResolvePropertyName(propertyName As String) As String
            If Options.EnableLowercase Then
                Return propertyName.ToLower()
            Else
                Return MyBase.ResolvePropertyName(propertyName)
            End If
        End Function
        Protected Overrides Function CreateProperty(member As System.Reflection.MemberInfo, memberSerialization As Newtonsoft.Json.MemberSerialization) As JsonProperty
            Dim prop As JsonProperty = MyBase.CreateProperty(member, memberSerialization)
            If Options.IgnoreBlankProperties AndAlso prop.PropertyType = GetType(String) Then prop.ShouldSerialize = Function(instance) Not IsNullOrEmpty(prop.ValueProvider.GetValue(instance))
            Return prop
        End Function
    End Class
    Public Class ToJSONContractResolverOptions
        Public Property EnableLowercase As Boolean
        Public Property IgnoreBlankProperties As Boolean
    End Class

    Private Function ToJSON(Of T)(value As T, Redshift_Lowercase As Boolean, NullValueHandling As NullValueHandling, DefaultValueHandling As DefaultValueHandling, DateFormatString As String, Optional Format As Newtonsoft.Json.Formatting = Newtonsoft.Json.Formatting.None, Optional IgnoreBlankProperties As Boolean = False) As String
        Try
            Dim jsonSerializerSettings = New JsonSerializerSettings
            jsonSerializerSettings.NullValueHandling = NullValueHandling
            jsonSerializerSettings.DefaultValueHandling = DefaultValueHandling
            If DateFormatString <> "" Then jsonSerializerSettings.DateFormatString = DateFormatString
            If Redshift_Lowercase OrElse IgnoreBlankProperties Then jsonSerializerSettings.ContractResolver = New ToJSONContractResolver(New ToJSONContractResolverOptions With {.EnableLowercase = Redshift_Lowercase, .IgnoreBlankProperties = IgnoreBlankProperties})
            Return JsonConvert.SerializeObject(value, Format, jsonSerializerSettings)
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex)
        End Try
    End Function

    <Extension()>
    Public Function ToJSON(Of T)(value As T, DateFormatString As String) As String
        Return ToJSON(Of T)(value, False, NullValueHandling.Ignore, DefaultValueHandling.Ignore, DateFormatString, Newtonsoft.Json.Formatting.None, False)
    End Function

    Public Function ToJsonCustomSerializer(Of T)(value As T, serializer As JsonSerializerSettings) As String
        Try
            Return JsonConvert.SerializeObject(value, serializer)
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex)
        End Try
    End Function

    <Extension()>
    Public Function DeserializeJSON(Of T)(value As String) As T
        Try
            Return JsonConvert.DeserializeObject(Of T)(value)
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex)
        End Try
    End Function

    <Extension()>
    Public Function DeserializeJSON(Of T)(value As WebResponse) As T
        Using reader As New System.IO.StreamReader(value.GetResponseStream)
            Return DeserializeJSON(Of T)(reader.ReadToEnd)
        End Using
    End Function

    <Extension()>
    Public Sub PopulateJSON(Of T)(value As String, target As T)
        Try
            JsonConvert.PopulateObject(value, target)
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex)
        End Try
    End Sub

    <Extension()>
    Public Function JsonToXDocument(value As String, RootElement As String) As XDocument
        Return JsonConvert.DeserializeXNode(value, RootElement)
    End Function

    Public Function DeserializeJsonToDictionary(JSON As String, Optional Delimiter As String = "_") As solvodexDictionary
        Try
            Logger.Log("Enter")
            Return DeserializeJsonToDictionary_Prefix("", JSON, Delimiter)
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex)
        Finally
            Logger.Log("Exit")
        End Try
    End Function

    Private Function DeserializeJsonToDictionary_Prefix(Key_Prefix As String, JSON As String, Delimiter As String) As solvodexDictionary
        Try
            Dim myResult As New solvodexDictionary
            Dim MyDictionary As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(JSON)
            For Each kvp As KeyValuePair(Of String, Object) In MyDictionary
                If TypeOf kvp.Value Is JObject Then
                    DeserializeJsonToDictionary_Prefix(ToJoin(solvodexListExtensions.RemoveEmpty({Key_Prefix, kvp.Key.Trim}.ToList), Delimiter), ToJSON(CType(kvp.Value, JObject)), Delimiter).ToList.ForEach(Sub(x) myResult.Add(x.Key, x.Value))
                Else
                    myResult.Add(ToJoin(solvodexListExtensions.RemoveEmpty({Key_Prefix, kvp.Key.Trim}.ToList), Delimiter), Nz(kvp.Value, "").Trim)
                End If
            Next
            Return myResult
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex)
        End Try
    End Function

    <Extension()> Public Function DeserializeAndFlatten(Json As String, Optional Prefix As String = "") As solvodexDictionary
        Try
            Logger.Log("Enter")
            Dim myResult As solvodexDictionary = New solvodexDictionary()
            Dim token As JToken = JToken.Parse(Json)
            FillDictionaryFromJToken(myResult, token, Prefix)
            Return myResult
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex)
        Finally
            Logger.Log("Exit")
        End Try
    End Function

    Private Sub FillDictionaryFromJToken(Dict As Dictionary(Of String, String), Token As JToken, Prefix As String)
        Try
            If Token.Type = JTokenType.Object Then
                For Each prop As JProperty In Token.Children(Of JProperty)()
                    FillDictionaryFromJToken(Dict, prop.Value, prop.Name)
                Next
            Else
                Dict.Add(Prefix, If(Token.Type = JTokenType.Array, Token.ToString(Formatting.None), Nz(CType(Token, JValue).Value, "")))
            End If
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex)
        End Try
    End Sub

    <Extension()>
    Public Function JsonToDataView(value As String, Optional DateTimeColumns As String() = Nothing, Optional DecimalColumns As String() = Nothing) As DataView
        Return New DataView(JsonToDataTable(value, DateTimeColumns, DecimalColumns))
    End Function

    Public Function JsonFix(value As String, Optional ArrayElementsName As String = "", Optional RootElementName As String = "") As String
        Dim JSON As String = value.Replace("}{", "},{")
        If Not JSON.Trim.StartsWith("[") Then JSON = "[" & JSON & "]" '' Enclose JSON within square brackets
        If ArrayElementsName <> "" Then
            Dim JSON_Prefix As String = F("{{""{0}"":", ArrayElementsName)
            If JSON.ToLower.StartsWith(JSON_Prefix.ToLower) = False Then
                JSON = JSON_Prefix & JSON & "}" '' Create Root Name
            End If
            If RootElementName <> "" Then JSON = F("{{""{0}"":{1}}}", RootElementName, JSON)
        End If
        Return JSON
    End Function

    <Extension()>
    Public Function JsonToDataTable(value As String, Optional DateTimeColumns As String() = Nothing, Optional DecimalColumns As String() = Nothing) As DataTable
        If value Is Nothing OrElse value = "" Then Return Nothing
        Dim myResult As DataTable = DeserializeJSON(Of DataTable)(JsonFix(value))
        If DateTimeColumns IsNot Nothing Then
            For Each ColumnName As String In DateTimeColumns
                If myResult.Columns.Contains(ColumnName) Then
                    ConvertType(myResult.Columns(ColumnName), GetType(Date))
                End If
            Next
        End If
        If DecimalColumns IsNot Nothing Then
            For Each ColumnName As String In DecimalColumns
                If myResult.Columns.Contains(ColumnName) Then
                    ConvertType(myResult.Columns(ColumnName), GetType(Decimal))
                End If
            Next
        End If
        Return myResult
    End Function

    <Extension()>
    Public Function JsonToDataTable(Of T)(data As IList(Of T)) As DataTable
        Dim props As PropertyDescriptorCollection = TypeDescriptor.GetProperties(GetType(T))
        Dim dt As New DataTable()
        For i As Integer = 0 To props.Count - 1
            Dim prop As PropertyDescriptor = props(i)
            dt.Columns.Add(prop.Name, If(Nullable.GetUnderlyingType(prop.PropertyType), prop.PropertyType))
        Next
        Dim values As Object() = New Object(props.Count - 1) {}
        For Each item As T In data
            For i As Integer = 0 To values.Length - 1
                values(i) = props(i).GetValue(item)
            Next
            dt.Rows.Add(values)
        Next
        Return dt
    End Function


#Disable Warning IDE0006 ' Missing Documentation Comment
    <Extension()>
    Public Function ToXML(value As Object, Optional SpecifyNamespaces As Boolean = False, Optional OmitXmlDeclaration As Boolean = False) As String
#Enable Warning IDE0006 ' Missing Documentation Comment
        Try
            Logger.Log("Enter")
            Using StringWriter As New System.IO.StringWriter()
                Dim XmlWriterSettings As System.Xml.XmlWriterSettings = New System.Xml.XmlWriterSettings()
                XmlWriterSettings.OmitXmlDeclaration = OmitXmlDeclaration
                Using Writer = System.Xml.XmlWriter.Create(StringWriter, XmlWriterSettings)
                    Dim XmlSerializer As New XmlSerializer(value.GetType)
                    Dim XmlNameSpace As New XmlSerializerNamespaces()
                    If SpecifyNamespaces = True Then XmlNameSpace.Add("", "")
                    XmlSerializer.Serialize(Writer, value, XmlNameSpace)
                    Return StringWriter.ToString
                End Using
            End Using
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex)
        Finally
            Logger.Log("Exit")
        End Try
    End Function

    <Extension()>
    Public Function DeserializeXML(Of T)(value As String) As T
        Try
            Logger.Log("Enter")
            Using StringReader As New System.IO.StringReader(value)
                Using Reader As System.Xml.XmlReader = System.Xml.XmlReader.Create(StringReader, New System.Xml.XmlReaderSettings With {.DtdProcessing = System.Xml.DtdProcessing.Prohibit, .XmlResolver = Nothing})
                    Dim XmlSerializer As New XmlSerializer(GetType(T))
                    Return CType(XmlSerializer.Deserialize(Reader), T)
                End Using
            End Using
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex)
        Finally
            Logger.Log("Exit")
        End Try
    End Function

    Public Function DictionaryToXML(Data As solvodexDictionary) As String
        Dim myResult As String = ""
        For Each KVP As KeyValuePair(Of String, String) In Data
            myResult &= F("<{0}>{1}</{0}>", KVP.Key, XmlEscape(Nz(KVP.Value)))
        Next
        Return myResult
    End Function

    Public Function ToXML(Data As solvodexDictionary, RootName As String) As String
        Return New XElement(CType(RootName, XName), Data.Select(Function(kvp As KeyValuePair(Of String, String)) New XElement(CType(kvp.Key, XName), CType(kvp.Value, String)))).ToString
    End Function
    Public Function GetFirstNodeName(XML As String) As String
        Dim x = XDocument.Parse(XML)
        Return x.Descendants.FirstOrDefault.Name.LocalName
    End Function

    <Extension()>
    Public Function InnermostException(ex As Exception) As Exception
        Dim myResult As Exception = ex
        While myResult.InnerException IsNot Nothing
            myResult = myResult.InnerException
        End While
        Return myResult
    End Function

    <Extension()>
    Public Function NonAggregateInnerException(ex As Exception) As Exception
        Dim myResult As Exception = ex
        While myResult.InnerException IsNot Nothing AndAlso myResult.GetType Is GetType(AggregateException)
            myResult = myResult.InnerException
        End While
        Return myResult
    End Function

    <Extension()>
    Public Function HttpStatusCode(ex As System.Net.WebException) As Int32
        Dim response As HttpWebResponse = TryCast(ex.Response, HttpWebResponse)
        If response Is Nothing Then Return Nothing
        Return response.StatusCode
    End Function

    <Extension()>
    Public Function HttpStatusDescription(ex As System.Net.WebException) As String
        Dim response As HttpWebResponse = TryCast(ex.Response, HttpWebResponse)
        If response Is Nothing Then Return ""
        Return response?.StatusDescription
    End Function

    <Extension()>
    Public Function ResponseMessage(ex As System.Net.WebException) As String
        If ex.Response Is Nothing Then Return ""
        Return New System.IO.StreamReader(ex.Response.GetResponseStream)?.ReadToEnd
    End Function

    <Extension()>
    Public Function Wipe(ByRef value As String) As String
        '' Return XXX... of equal length as value
        value = "".PadLeft(value.Length, "x")
        Return value
    End Function

    <Extension()>
    Public Sub Wipe(ByRef source As solvodexDictionary)
        For Each Key As String In source.Keys.ToList
            source(Key) = Wipe(source(Key)) '' Return XXX... of equal length as value
        Next
        source.Clear() '' Remove all keys
    End Sub

    <Extension()>
    Public Sub Wipe(ByRef source As Collections.Specialized.NameValueCollection)
        For Each k As String In source.AllKeys
            source.Set(k, Wipe(ToJoinComma(source.GetValues(k))))
        Next
        source.Clear() '' Remove all keys
    End Sub

    ''' <summary>
    ''' Converts string into secure string
    ''' </summary>
    <Extension()>
    Public Function ToSecureString(ByRef value As String) As System.Security.SecureString
        Dim myResult As New System.Security.SecureString()
        For Each ch As Char In value.Trim 'Store the password string in SecureString
            myResult.AppendChar(ch)
        Next
        'Lock the string
        myResult.MakeReadOnly()
        Return myResult
    End Function

    <Extension()>
    Public Function ToUnsecureString(ByRef value As System.Security.SecureString) As String
        If value Is Nothing Then Return ""
        Dim Bstr As IntPtr = IntPtr.Zero
        Try 'Pointer pointing to string during conversion
            Bstr = Runtime.InteropServices.Marshal.SecureStringToGlobalAllocUnicode(value)
            Return Runtime.InteropServices.Marshal.PtrToStringUni(Bstr)
        Finally
            Runtime.InteropServices.Marshal.ZeroFreeGlobalAllocUnicode(Bstr)
        End Try
    End Function

    <Extension()>
    Public Function ThrowIfNothing(Of T)(value As T, message As String) As T
        If value Is Nothing Then
            Throw New MissingRequiredValueException(message)
        Else
            Return value
        End If
    End Function

    <Extension()>
    Public Function [In](Of T)(source As List(Of T), ParamArray list As T()) As Boolean
        If source Is Nothing Then Return False
        For Each item As T In source
            If list.Contains(item) Then Return True
        Next
        Return False
    End Function

    <Extension()>
    Public Function ContainsAll(Of T)(source As List(Of T), ParamArray list As T()) As Boolean
        If source Is Nothing Then Return False
        For Each item As T In list
            If source.Contains(item) = False Then Return False
        Next
        Return True
    End Function

    <Extension()>
    Public Function ContainsAny(Of T)(source As List(Of T), ParamArray list As T()) As Boolean
        If source Is Nothing Then Return False
        For Each item As T In source
            If list.Contains(item) Then Return True
        Next
        Return False
    End Function

    <Extension()>
    Public Function NotIn(Of T)(source As List(Of T), ParamArray list As T()) As Boolean
        Return Not [In](Of T)(source, list)
    End Function

    <Extension()>
    Public Function [In](Of T)(source As T, ParamArray list As T()) As Boolean
        If source Is Nothing Then Return False
        Return list.Contains(source)
    End Function

    <Extension()>
    Public Function NotIn(Of T)(source As T, ParamArray list As T()) As Boolean
        Return Not [In](Of T)(source, list)
    End Function

#Disable Warning IDE0006 ' Missing Documentation Comment
    <Extension(), System.Diagnostics.DebuggerStepThrough()>
    Public Function [In](source As String, ParamArray list As String()) As Boolean
#Enable Warning IDE0006 ' Missing Documentation Comment
        If source Is Nothing Then Return False
        Return list.Any(Function(s) s.Equals(source, StringComparison.OrdinalIgnoreCase))
    End Function

    <Extension(), System.Diagnostics.DebuggerStepThrough()>
    Public Function NotIn(source As String, ParamArray list As String()) As Boolean
        Return Not [In](source, list)
    End Function

    ''' <summary>
    ''' Breaks a list of items into blocks used for paging.
    ''' </summary>
    <Extension()>
    Public Function ToBlocks(Of T)(source As List(Of T), BlockLength As Integer) As List(Of T)()
        Return source.Select(Function(x, i) New With {Key .Index = i, Key .Value = x}).GroupBy(Function(x) x.Index \ BlockLength).Select(Function(x) x.Select(Function(v) v.Value).ToList()).ToArray()
    End Function

    <Extension()>
    Public Function IsInterface(Of T)(cls As Object) As Boolean
        Try
            Return GetType(T).IsAssignableFrom(cls.GetType)
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex)
        End Try
    End Function


    <Extension()>
    Public Function TryParse(Of T)(Arg As String, Optional DefaultValue As T = Nothing) As T
        Try
            Dim Converter As TypeConverter = TypeDescriptor.GetConverter(GetType(T))
            If Converter IsNot Nothing Then
                Return CType(Converter.ConvertFromString(Arg), T)
            End If
            Return DefaultValue
        Catch
            Return DefaultValue
        End Try
    End Function

    <Extension()>
    Public Function Between(source As Integer, StartNum As Integer, EndNum As Integer) As Boolean
        If (source >= StartNum) AndAlso (source <= EndNum) Then Return True
        Return False
    End Function

    <Extension()>
    Public Function Between(source As String, StartValue As String, EndValue As String) As Boolean
        If (source >= StartValue) AndAlso (source <= EndValue) Then Return True
        Return False
    End Function

    <Extension()>
    Public Function TransposeRowsAndColumns(Of T)(arr As T(,)) As T(,)
        ' Obtain number of columns and rows
        Dim Cols As Integer = arr.GetLength(0) - 1
        Dim Rows As Integer = arr.GetLength(1) - 1
        Dim retArr(Rows, Cols) As T
        If Cols = Rows Then
            ' Square so clone and swap
            retArr = CType(arr.Clone(), T(,))
            For i As Integer = 1 To Cols
                For extent As Integer = 0 To i - 1
                    Dim swap As T = retArr(i, extent)
                    retArr(i, extent) = retArr(extent, i)
                    retArr(extent, i) = swap
                Next
            Next
        Else
            ' Non square so brute force
            For i As Integer = 0 To Rows
                For extent As Integer = 0 To Cols
                    retArr(i, extent) = arr(extent, i)
                Next
            Next
        End If
        Return retArr
    End Function

    <Extension>
    Public Function GetIndex(Items As String(), Index As Integer) As String
        Try
            Dim ItemsUB As Integer = Items.GetUpperBound(0)
            If ItemsUB < Index Then Throw New Exception(String.Format("Index Not Found: {0}_UB{1}", Index, ItemsUB))
            Return Items(Index)
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex)
        End Try
    End Function

    <Extension>
    Public Function TryGetIndex(Items As String(), Index As Integer) As String
        Try
            If Items.GetUpperBound(0) < Index Then Return ""
            Return Items(Index)
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex)
        End Try
    End Function

    ' Converts the specified column index to a column name
    <Extension()>
    Public Function GetExcelColumnName(ByVal columnNumber As Integer) As String
        Dim columnName As String = String.Empty
        While columnNumber > 0
            Dim modulo As Integer = (columnNumber - 1) Mod 26
            columnName = Convert.ToChar(65 + modulo).ToString() &
            columnName
            columnNumber = CInt((columnNumber - modulo) / 26)
        End While
        Return columnName
    End Function

    <Extension()>
    Public Sub Verify(WorkerBee As System.ComponentModel.BackgroundWorker)
        Try
            If WorkerBee IsNot Nothing AndAlso WorkerBee.CancellationPending Then Throw New Exception_Info("Worker Cancelled")
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex)
        End Try
    End Sub

    <Extension()>
    Public Function ToHexHTML(c As Color) As String
        Return String.Format("#{0:X2}{1:X2}{2:X2}", c.R, c.G, c.B)
    End Function

    <Extension()>
    Public Function ToRGB(c As Color) As String
        Return String.Format("RGB({0}, {1}, {2})", c.R, c.G, c.B)
    End Function

    <Extension()>
    Public Function Minutes(val As Integer) As TimeSpan
        Return TimeSpan.FromMinutes(val)
    End Function

    <Extension()>
    Public Function Days(val As Integer) As TimeSpan
        Return TimeSpan.FromDays(val)
    End Function

    <Extension()>
    Public Function Before(val As TimeSpan, [date] As Date) As DateTime
        Return [date].Subtract(val)
    End Function

    <Extension()>
    Public Function IsEmpty(Input As Object) As Boolean
        Return IsEmpty(NzDate(Input, DateTime.MinValue))
    End Function

    <Extension()>
    Public Function IsEmpty(Input As DateTime) As Boolean
        Return [In](Input, DateTime.MinValue, DateTime.MaxValue)
    End Function

    <Extension()>
    Public Function ToISO8601(DateTime As DateTime, Optional WithSeparators As Boolean = True, Optional ShowTimezone As Boolean = True, Optional MillisecondPrecision As Integer = 0) As String
        '' MillisecondPrecision = Millisecond Length. 350 milliseconds = 0.350 Seconds. There are many lengths e.g. .200000, .23432234
        If MillisecondPrecision < 0 Then Throw New Exception("Invalid: MillisecondPrecision cannot be less than 0")
        If MillisecondPrecision > 7 Then Throw New Exception("Invalid: MillisecondPrecision cannot be greater than 7")
        Dim Format As String = String.Format("yyyy-MM-ddTHH:mm:ss{0}K", If(MillisecondPrecision > 0, "." & New String("f", MillisecondPrecision), ""))
        If Not WithSeparators Then Format = Format.Replace("-", "").Replace(":", "")
        If Not ShowTimezone Then Format = Format.Replace("K", "")
        Return DateTime.ToString(Format, System.Globalization.CultureInfo.InvariantCulture)
    End Function

    <Extension()>
    Public Function IsWithinRange(Input As DateTime, BeginDate As DateTime, EndDate As DateTime) As Boolean
        Try
            If Date.Compare(Input, BeginDate) > 0 AndAlso Date.Compare(Input, EndDate) < 0 Then Return True
            Return False
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex)
        End Try
    End Function

    <Extension()>
    Public Function FirstDayOfMonth(value As DateTime) As DateTime
        Return New Date(value.Year, value.Month, 1, value.Hour, value.Minute, value.Second)
    End Function

    <Extension()>
    Public Function ToCurrency(Amount As Decimal) As String
        Return String.Format("{0:C}", Amount)
    End Function

    <Extension()>
    Public Function TakeLast(Of T)(Source As IEnumerable(Of T), Count As Integer) As IEnumerable(Of T)
        Return Source.Reverse().Take(Count).Reverse()
    End Function

    <Extension()>
    Public Function Values(Of K, V)(List As IEnumerable(Of KeyValuePair(Of K, V))) As IEnumerable(Of V)
        Return (From KVP In List Select KVP.Value).ToList
    End Function

    <Extension()>
    Public Function Keys(Of K, V)(List As IEnumerable(Of KeyValuePair(Of K, V))) As IEnumerable(Of K)
        Return (From KVP In List Select KVP.Key).ToList
    End Function

#Disable Warning IDE0006 ' Missing Documentation Comment
    <Extension()>
    Public Function TryGetValue(Data As ConcurrentDictionary(Of String, String), Key As String) As String
#Enable Warning IDE0006 ' Missing Documentation Comment
        Dim myResult As String = ""
        Data.TryGetValue(Key, myResult)
        Return Nz(myResult, "")
    End Function

    <Extension()>
    Public Function ConvertToDataTable(Of T)(data As IList(Of T)) As DataTable
        Dim properties As PropertyDescriptorCollection = TypeDescriptor.GetProperties(GetType(T))
        Dim table As New DataTable()
        For Each prop As PropertyDescriptor In properties
            table.Columns.Add(prop.Name, If(Nullable.GetUnderlyingType(prop.PropertyType), prop.PropertyType))
        Next
        For Each item As T In data
            Dim row As DataRow = table.NewRow()
            For Each prop As PropertyDescriptor In properties
                row(prop.Name) = If(prop.GetValue(item), DBNull.Value)
            Next
            table.Rows.Add(row)
        Next
        Return table
    End Function

    ''' <summary>
    ''' Attempts the provided action the specifies the max number of attempts and the sleep between attempts.  Throws error if all attempts fail.
    ''' </summary>
    <Extension()>
    Public Sub ExecuteWithRetry(Attempts As Integer, Sleep_Milliseconds As Integer, A As Action)
        Try
            Logger.Log("Enter")
            Dim AttemptCounter = 0
            Do
                Try
                    AttemptCounter += 1
                    A.Invoke()
                    Exit Do
                Catch ex As Exception
                    Logger.LogException_LogOnly(ex)
                    If AttemptCounter >= Attempts Then Throw
                    Logger.Log("Retry: " & AttemptCounter)
                    Threading.Thread.Sleep(Sleep_Milliseconds)
                End Try
            Loop
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex)
        Finally
            Logger.Log("Exit")
        End Try
    End Sub

    <Extension()>
    Public Function ExecuteWithRetry(Of T)(A As Func(Of T), FContinue As Func(Of Exception, Boolean), Attempts As Integer, Sleep_Milliseconds As Integer) As T
        Try
            Logger.Log("Enter")
            For i As Integer = 1 To Attempts
                Try
                    Logger.Log($"Beginning Attempt {i}...")
                    Return A.Invoke()
                Catch ex As Exception
                    Logger.LogException_LogOnly(ex)
                    If FContinue(ex) = False OrElse i >= Attempts Then Throw
                    Threading.Thread.Sleep(Sleep_Milliseconds)
                End Try
            Next
            Throw New Exception("Error processing")
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex)
        Finally
            Logger.Log("Exit")
        End Try
    End Function

    <Extension()>
    Public Function ExecuteWithRetry_ReturnAttempts(A As Action, Attempts As Integer, Sleep_Milliseconds As Integer) As Integer
        Try
            Logger.Log("Enter")
            For i As Integer = 1 To Attempts
                Try
                    Logger.Log($"Beginning Attempt {i}...")
                    A.Invoke()
                    Return i
                Catch ex As Exception
                    Logger.LogException_LogOnly(ex)
                    If i >= Attempts Then Throw
                    Threading.Thread.Sleep(Sleep_Milliseconds)
                End Try
            Next
            Throw New Exception("Error processing")
        Catch ex As Exception
            Logger.LogException_LogOnly(ex)
            Throw
        Finally
            Logger.Log("Exit")
        End Try
    End Function

    <Extension()>
    Public Sub ExecuteWithRetryAndBackup(A As Action, Backup As Action, Attempts As Integer, Sleep_Milliseconds As Integer, ForceBackup As Boolean, AlertInfo As solvodexDictionary)
        Try
            Logger.Log("Enter")
            For i As Integer = 1 To Attempts
                Try
                    Logger.Log($"Beginning Attempt {i}...")
                    If ForceBackup Then
                        Backup.Invoke()
                    Else
                        A.Invoke()
                    End If
                    If i <> 1 Then Call xEmail.xEmail.SendEmail("ops@company.example", String.Format("SUCCEEDED: {0} Retry Attempt #{1}", MethodName_Caller, i), AlertInfo.ToHTML("<b>{0}: </b>{1}<br><br>"), "", "", "", "", "", True, "", "", "", "", "", 0, Nothing, "", MailPriority.Normal)
                    Exit Sub
                Catch ex As Exception
                    Logger.LogException_LogOnly(ex)
                    If (i >= Attempts) OrElse (ex.Message.ToLower.Contains("access denied")) Then
                        Try
                            Logger.Log("Beginning Backup Attempt...")
                            Backup.Invoke()
                            Call xEmail.xEmail.SendEmail("ops@company.example", String.Format("SUCCEEDED: {0} Backup Attempt #{1}", MethodName_Caller, i), AlertInfo.ToHTML("<b>{0}: </b>{1}<br><br>"), "", "", "", "", "", True, "", "", "", "", "", 0, Nothing, "", MailPriority.Normal)
                            Exit Sub
                        Catch exb As Exception
                            Logger.Log("All Attempts Failed...")
                            Throw
                        End Try
                    End If
                    Threading.Thread.Sleep(Sleep_Milliseconds)
                End Try
            Next
            Throw New Exception("Error processing")
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex)
        Finally
            Logger.Log("Exit")
        End Try
    End Sub

    <Extension()>
    Public Function IsCompatible(FeatureVersion As System.Version, Version As String) As Boolean
        Try
            Return solvodexExtensions.IsCompatible(FeatureVersion, New System.Version(Version))
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex)
        End Try
    End Function

    <Extension()>
    Public Function IsCompatible(FeatureVersion As System.Version, Version As System.Version) As Boolean
        Return (Version.CompareTo(FeatureVersion) >= 0)
    End Function

    <Extension()>
    Public Function IsNullable(MyType As Type) As Boolean
        Return (MyType.IsGenericType AndAlso MyType.GetGenericTypeDefinition Is GetType(Nullable(Of )))
    End Function

    <Extension()>
    Public Function AsStream(input As String) As IO.Stream
        Return New IO.MemoryStream(solvodexExtensions.GetBytes(input))
    End Function

    <Extension()>
    Public Function LoadStreamAsBytes(Input As IO.Stream) As Byte()
        If TypeOf Input Is IO.MemoryStream Then Return CType(Input, IO.MemoryStream).ToArray
        Using memStream As New IO.MemoryStream()
            Input.CopyTo(memStream)
            Return memStream.ToArray
        End Using
    End Function

    <Extension()>
    Public Function CopyStream(srcStream As IO.Stream) As IO.Stream
        If srcStream Is Nothing Then Return Nothing
        Try
            Dim ms As New IO.MemoryStream
            srcStream.Position = 0 '' Sets the current position within the current stream to the beginning of the stream.
            srcStream.CopyTo(ms) '' Reads the bytes from the current stream and writes them to another stream.
            ms.Position = 0 '' Sets the current position within the memory stream to the beginning of the stream so the caller sees the stream from beginning.
            Return ms
        Finally
            srcStream.Position = 0
        End Try
    End Function

End Module
End Namespace
