' Shared helper module that the rest of the program calls for conversion, formatting, masking,
' framing, hashing, randomness, clock and timeout work. The Nz family turns untyped values
' (Nothing, DBNull, empty strings, database date types) into strings, numbers, dates or booleans.
' The numeric converters all pass through Nz and then NzValidateNumber, which returns a trimmed
' string that VB converts to each function's declared return type. The public fields
' (ApplicationTitle, IsWebsite, MyApplicationInfo, DataEnvironment) are module-wide state shared
' by every caller, and the Application* functions read MyApplicationInfo. Option Compare Text
' makes every =, <>, Select Case and default InStr string comparison in this module
' case-insensitive.
Option Compare Text

Imports System.Net
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions
Imports xCore.solvodexExtensions
Imports Microsoft.VisualBasic.FileIO
Imports System.Threading
Imports System.Xml
Imports Newtonsoft.Json.Linq
Imports xCore.solvodexValidate

Namespace xCore
Public Module solvodexCore
    Public ApplicationTitle As String = ""
    Public IsWebsite As Boolean = False
    ''' <summary>
    ''' ApplicationVersion, ApplicationDirectoryPath and ApplicationProductName read this instance,
    ''' so it must be filled before AppInfo or those functions are used.
    ''' </summary>
    Public MyApplicationInfo As New xApplicationInfo
    Public Const FormatDate24hr As String = "yyyy-MM-dd HH:mm:ss"
    Public Const FormatDate24hr_FileSafe As String = "yyyy-MM-dd_HH-mm-ss"
    Public Const FormatDate24hr_MS As String = "yyyy-MM-dd HH:mm:ss.fff"
    Public Const FormatDate24hr_MS_FileSafe As String = "yyyy-MM-dd_HH-mm-ss.fff"
    Public Const FormatDate24hr_μS As String = "yyyy-MM-dd HH:mm:ss.ffffff"
    Public Const FormatDate24hr_μS_FileSafe As String = "yyyy-MM-dd_HH-mm-ss.ffffff"
    Public Const FormatDateOnly_FileSafe As String = "yyyy-MM-dd"
    Public Const FormatTimeOnly As String = "HH:mm:ss"
    Public Const FormatDateTimeNice_US As String = "MM/dd/yyyy h:mm tt"
    Public Const FormatDateTimeUserFriendly_US As String = "M/d/yyyy h:mm tt"
    Public Const FormatDateUserFriendly As String = "M/d/yyyy"
    Public Const CurrencyCode_USD As String = "840"
    Public Const BR As String = "<br />"
    Public Const NIS As String = "₪"
    Public Const USD As String = "$"
    Public Const CAD As String = "$"
    Public Const GBP As String = "£"
    Public Const EUR As String = "€"
    Public Const Shekel As String = "₪"
    Public Const Dollars As String = "$"
    ''' <summary>
    ''' 60 * 60 * 24 = 86400 seconds.
    ''' </summary>
    Public Const Seconds_Day As Integer = (60 * 60) * 24
    ''' <summary>
    ''' 86400 * 7 = 604800 seconds.
    ''' </summary>
    Public Const Seconds_Week As Integer = (60 * 60) * 24 * 7
    ''' <summary>
    ''' Despite the name, this is the two-character CR+LF pair, and the rest of the module relies on
    ''' that.
    ''' </summary>
    Public Const CR As String = vbCrLf
    Public Const IsDevEnvironment As Boolean = False
    Public DataEnvironment As EnumDataEnvironment

    Public Const Framework_v40 As String = "v4.0"
    Public Const Framework_v45 As String = "v4.5"
    Public Const Framework_v46 As String = "v4.6"
    Public Const Framework_v48 As String = "v4.8"
    Public Const NetStandard_v20 As String = "NETSTANDARD2_0"

    Public Enum EnumDataEnvironment
        Unknown
        DEV
        STG
        PRD
        TST
        CAB
        QA
    End Enum

    ''' <summary>
    ''' Conditional formatstring F=Format S=String
    ''' </summary>
    <DebuggerStepThrough>
    <System.Runtime.CompilerServices.Extension()>
    Public Function F(format As String, ParamArray args() As Object) As String
        ' The {CR} and {TAB} tokens are swapped out before String.Format runs, so they never reach
        ' the formatter as unknown placeholders; for example F("a{CR}{0}", 5) gives "a", a line
        ' break, then "5".
        Dim s As String = format
        s = Replace(s, "{CR}", CR)
        s = Replace(s, "{TAB}", ControlChars.Tab)

        ' With no arguments the text is returned without String.Format, so literal braces in an
        ' argument-free template do not throw a FormatException.
        If args.Count = 0 Then
            Return s
        Else
            Return String.Format(s, args)
        End If
    End Function

    ''' <summary>
    ''' Because of the Conditional attribute, calls to this and to PrintF are removed from any
    ''' caller compiled without the DEBUG symbol, and their arguments are not evaluated.
    ''' </summary>
    <Diagnostics.Conditional("DEBUG")> Public Sub WriteF(format As String, ParamArray args() As Object)
    End Sub
    <Diagnostics.Conditional("DEBUG")> Public Sub PrintF(format As String, ParamArray args() As Object)
    End Sub

    Function InStrCount(Text As String, Item As String) As Integer
        Dim ItemCount As Integer = 0
        Dim n As Integer = 0
        Do
            ' The search restarts one character after the previous hit, so overlapping matches
            ' count: "aaa" searched for "aa" gives 2. CompareMethod.Text makes the count
            ' case-insensitive.
            n = InStr(n + 1, Text, Item, CompareMethod.Text)
            If n = 0 Then Exit Do
            ItemCount = ItemCount + 1
        Loop
        Return ItemCount
    End Function

    Public Function ContainsStrings(Text As String, ParamArray Strings As String()) As Boolean
        'https://stackoverflow.com/questions/7859350/string-contains-any-of-a-group-of-strings
        For Each s In Strings
            ' String.Contains is an ordinal, case-sensitive test, so unlike most comparisons in
            ' this module it ignores Option Compare Text.
            If Text.Contains(s) Then Return True
        Next
        Return False
    End Function

    <DebuggerStepThrough>
    Public Function IIfNotNull(Prefix As String, Value As Object, Optional Suffix As String = "") As String
        ' Nothing, DBNull and empty strings all come back from Nz as "", and those produce "" with
        ' no prefix or suffix; for example IIfNotNull("", "x", ": ") gives "x: ".
        Dim sFix As String = Nz(Value, "")
        If sFix <> "" Then
            sFix = Prefix & sFix & Suffix
        End If
        Return sFix
    End Function

    <DebuggerStepThrough>
    Public Function IIfNotZero(Prefix As String, Value As Object, Optional Suffix As String = "") As String
        Dim sFix As String = Nz(Value, "")
        ' Only the exact text "0" is suppressed; values such as "0.00" still get the prefix and
        ' suffix.
        If sFix <> "0" Then
            sFix = Prefix & sFix & Suffix
        Else
            sFix = ""
        End If
        Return sFix
    End Function

    ''' <summary>
    ''' Nz alias for string type
    ''' </summary>
    Public Function Nz(Value As DataRowView, Field As String, Optional NullValue As String = "") As String
        ' The field is read through the DataRowView indexer by column name, and the result goes
        ' through the general Nz below.
        Return Nz(Value(Field), NullValue)
    End Function

    <DebuggerStepThrough>
    Public Function Nz(Value As Object, Optional NullValue As String = "") As String
        If Value Is Nothing Then Return NullValue
        ' Dispatch is on the runtime type name. Empty strings and DBNull map to NullValue, strings
        ' made only of whitespace pass through unchanged, and every other type is converted with
        ' ToString.
        Select Case Value.GetType.ToString
            Case "System.String"
                If Value.ToString.Length = 0 Then
                    Return NullValue
                Else
                    Return Value
                End If
            Case "System.DBNull"
                Return NullValue
            Case Else
                Return Value.ToString
        End Select
    End Function

    <DebuggerStepThrough>
    Public Function NzDate(Value As Object, Optional NullValue As Date = Nothing) As Date
        If Value Is Nothing Then Return NullValue
        ' The MySqlDateTime type is matched by name, so this module needs no reference to its
        ' library. Its value is turned into a string first so the zero-date checks below can test
        ' it as text.
        If Value.GetType.Name = "MySqlDateTime" Then
            Value = Nz(Value)
        End If
        If Nz(Value) = "" Then Return NullValue
        ' Zero dates stored as text would fail CDate or give meaningless values, so these literal
        ' forms map to NullValue before any conversion is attempted.
        If Nz(Value).In("0000-00-00 00:00:00", "0000-00-00", "0/0/0000 12:00:00 AM", "0/0/0000") Then Return NullValue
        ' CDate throws for text that cannot be parsed as a date. Date.MinValue is treated the same
        ' as empty.
        If CDate(Value) = Date.MinValue Then Return NullValue
        Return Value
    End Function

    Public Function Epoch(value As DateTime) As Long
        ' The subtraction ignores DateTime.Kind, so the result counts seconds from the Unix epoch
        ' in whatever clock the value is expressed in. The Double TotalSeconds converts implicitly
        ' to Long with VB's round-half-to-even, so 1.5 seconds becomes 2.
        Return (value - (New DateTime(1970, 1, 1, 0, 0, 0))).TotalSeconds
    End Function
    Public Function EpochToDate(value As Long) As DateTime
        Return (New DateTime(1970, 1, 1, 0, 0, 0)).AddSeconds(value)
    End Function

    <DebuggerStepThrough>
    Public Function NzInt(Value As Object, Optional NullValue As Integer = 0) As Integer
        ' The validated string is converted implicitly to Integer, so "12.5" becomes 12 under
        ' banker's rounding, and out-of-range text raises an OverflowException. With Nothing or
        ' DBNull, NullValue's text ("0" by default) is converted instead.
        Return NzValidateNumber(Value, NullValue.ToString)
    End Function

    <DebuggerStepThrough>
    Public Function NzShort(Value As Object, Optional NullValue As Short = 0) As Short
        Return NzValidateNumber(Value, NullValue.ToString)
    End Function

    <DebuggerStepThrough>
    Public Function NzLng(Value As Object, Optional NullValue As Long = 0) As Long
        Return NzValidateNumber(Value, NullValue.ToString)
    End Function

    <DebuggerStepThrough>
    Public Function NzDec(Value As Object, Optional NullValue As Decimal = 0) As Decimal
        Return NzValidateNumber(Value, NullValue.ToString)
    End Function

    <DebuggerStepThrough>
    Public Function NzDec_Round(Value As Object, Decimals As Integer, Optional NullValue As Decimal = 0, Optional MidpointRounding As MidpointRounding = MidpointRounding.ToEven) As Decimal
        ' With the default ToEven, NzDec_Round("2.345", 2) gives 2.34. Passing
        ' MidpointRounding.AwayFromZero gives 2.35.
        Return Math.Round(CDec(NzValidateNumber(Value, NullValue.ToString)), Decimals, MidpointRounding)
    End Function

    <DebuggerStepThrough>
    Public Function NzDec_RoundUp(Value As Object, Decimals As Integer, Optional NullValue As Decimal = 0) As Decimal
        'Does not support negatives
        Dim Num As Decimal = NzValidateNumber(Value, NullValue.ToString)
        ' The scale factor is built as "1" followed by Decimals zeros, so Decimals = 2 gives 100
        ' and Decimals = 0 gives 1. For example, 1.231 becomes 123.1, is raised to 124, and is
        ' divided back to 1.24. Decimals above 9 pushes the factor past Integer range, and CInt
        ' throws.
        Num *= CInt("1" & New String("0"c, Decimals))
        Num = Math.Ceiling(Num) / CInt("1" & New String("0"c, Decimals))
        Return Num
    End Function

    <DebuggerStepThrough>
    Public Function NzDec_RoundDown(Value As Object, Decimals As Integer, Optional NullValue As Decimal = 0) As Decimal
        'Does not support negatives
        Dim Num As Decimal = NzValidateNumber(Value, NullValue.ToString)
        ' Same scaling as NzDec_RoundUp, but floored: 1.239 becomes 123.9, then 123, then 1.23.
        Num *= CInt("1" & New String("0"c, Decimals))
        Num = Math.Floor(Num) / CInt("1" & New String("0"c, Decimals))
        Return Num
    End Function

    <DebuggerStepThrough>
    Private Function NzValidateNumber(Value As Object, Optional NullValue As String = "") As String
        ' Null and empty input become NullValue's text before trimming. The result is a string,
        ' and the caller's return type performs the actual numeric conversion.
        Dim NumStr As String = Nz(Value, NullValue.ToString).Trim
        ' Text containing a comma must match one of two layouts, or it throws. The first is
        ' comma-grouped digits with exactly two decimals, such as "1,234.56". The second is an
        ' optional $, groups of three, up to two decimals and optional enclosing parentheses, such
        ' as "$1,234" or "(1,234.5)". A leading minus is stripped only for this check, and "12,34"
        ' fails both.
        If NumStr.Contains(",") Then
            Dim sCheck As String = NumStr
            If sCheck.StartsWith("-") Then sCheck = Mid(sCheck, 2)
            If (Not Regex.IsMatch(sCheck, "^[0-9]+([,]\d{3})*\.\d{2}$")) And
               (Not Regex.IsMatch(sCheck, "^(\$?\d{1,3}((,?\d{3})*)?(\.\d\d?)?|\(\$?\d{1,3}((,?\d{3})*)?(\.\d\d?)?\))$")) Then
                Throw New Exception("Invalid Value")
            End If
        End If
        ' Text starting with a letter is rejected here with a message naming the original value.
        ' Other non-numeric text is left for the caller's implicit conversion to reject.
        If Regex.IsMatch(NumStr, "^[A-Za-z]") Then
            Throw New Exception(F("{0} is not a valid integer", Value))
        End If
        Return NumStr
    End Function

    ''' <summary>
    ''' NotSet is the first member, so an uninitialised EnumBoolean field reads as NotSet and NzBool
    ''' maps it to False.
    ''' </summary>
    Public Enum EnumBoolean
        NotSet
        [True]
        [False]
    End Enum

    Public Enum EnumYesNo
        Yes
        No
    End Enum

    <DebuggerStepThrough>
    Public Function NzBool(Value As Object, Optional Yes_True As Boolean = False) As Boolean
        ' Nothing yields False even when Yes_True is set. DBNull goes through Nz to "" and also
        ' yields False.
        If Value Is Nothing Then Return False
        If Value.GetType.ToString = "System.Boolean" Then
            Return Value
        Else
            ' Only "1" and "true" (any case) are always True. "yes" depends on Yes_True, and every
            ' other text, including "y" or "on", is False.
            Select Case Nz(Value).ToLower
                Case "1", "true" : Return True
                Case "yes" : Return Yes_True
                Case Else : Return False
            End Select
        End If
    End Function
    Public Function NzBool(Value As EnumBoolean) As Boolean
        If Value = EnumBoolean.NotSet Then Return False
        ' The member name "True" or "False" is fed back through the Object overload, which reads
        ' "true" as True and everything else as False.
        Return NzBool(Value.ToString, False)
    End Function

    Public Function IsEnum(InputType As Type) As Boolean
        ' AndAlso binds tighter than OrElse. The test is therefore: the direct base type is
        ' System.Enum, or the type's full name starts with "solvodex." and contains "+enum". The
        ' '+' is how Type.ToString separates a nested type from the type that contains it.
        Return InputType.BaseType Is GetType(System.Enum) OrElse InputType.ToString.ToLower.StartsWith("solvodex.") AndAlso InputType.ToString.ToLower.Contains("+enum")
    End Function

    <DebuggerStepThrough>
    Public Function IsNumeric_0to9(ByVal Number As String) As Boolean
        ' Nothing also compares equal to "" in VB, so a null argument returns False instead of
        ' failing in Len.
        If Number = "" Then
            Return False
        End If
        Dim TempNum As String
        For n = 1 To Len(Number)
            TempNum = Mid(Number, n, 1)
            ' Only ASCII digits pass, so signs, decimal points, spaces and currency symbols all
            ' fail. For example, "-1" and "1.0" return False, while IsNumeric would accept them.
            Select Case TempNum
                Case "0", "1", "2", "3", "4", "5", "6", "7", "8", "9"
                Case Else
                    Return False
            End Select
        Next n
        Return True
    End Function

    Public Function ContainsNumeric_0to9(ByVal Number As String) As Boolean
        If Number = "" Then
            Return False
        End If
        Dim TempNum As String
        ' Returns on the first ASCII digit found. Empty or null input returns False.
        For n = 1 To Len(Number)
            TempNum = Mid(Number, n, 1)
            Select Case TempNum
                Case "0", "1", "2", "3", "4", "5", "6", "7", "8", "9"
                    Return True
            End Select
        Next n
        Return False
    End Function

    Public Function IsAlphaNumeric(Text As String) As Boolean
        ' The + quantifier means an empty string returns False. The underscore counts as allowed.
        Return Regex.Match(Text, "^[a-zA-Z0-9_]+$", RegexOptions.Singleline).Success
    End Function

    Public Function IsAlphaNumericSpecialChar(Text As String) As Boolean
        'Returns true only if text does not contain bad characters
        'True if: \x21-\x2F = !"#$%&'()*+,-./
        '         \x3A-\x3F = :;<=>?
        '         \x5B-\x60 = [\]^_`
        '         \x7B-\xA0 = {|}~
        Return Regex.Match(Text, "^[\x21-\xA0 ]*$", RegexOptions.Singleline).Success
    End Function

    Public Function GetFirstLine(Text As String) As String
        ' Takes everything before the first CR or LF, so text that begins with a line break gives
        ' "".
        Return Regex.Match(Text, "^[^\r\n]*").Value
    End Function

    Public Function NormalizeCrLf(Text As String) As String
        'Normalizes all lines to CRLF
        Return Text.Replace(CR, vbLf).Replace(vbCr, vbLf).Replace(vbLf & vbLf, vbLf).Replace(vbLf, CR)
    End Function

    ''' <summary>
    ''' Input Amount is in pennies
    ''' </summary>
    Public Function FormatAmount(Amount As String) As String
        ' Example: "1234" gives "12.34" and "5" gives "0.05". ToString uses the current culture,
        ' so the decimal separator can differ by machine.
        Return (NzDec(Amount) / 100).ToString("0.00")
    End Function

    Public Function ProperCase(ByVal Text As String) As String
        Dim re1 As New Regex("(?<Number>\d)St", RegexOptions.Compiled Or RegexOptions.IgnoreCase)
        Dim ReplaceText1 As String = "${Number}st"
        Dim re2 As New Regex("(?<Number>\d)Nd", RegexOptions.Compiled Or RegexOptions.IgnoreCase)
        Dim ReplaceText2 As String = "${Number}nd"
        Dim re3 As New Regex("(?<Number>\d)Rd", RegexOptions.Compiled Or RegexOptions.IgnoreCase)
        Dim ReplaceText3 As String = "${Number}rd"
        Dim re4 As New Regex("(?<Number>\d)Th", RegexOptions.Compiled Or RegexOptions.IgnoreCase)
        Dim ReplaceText4 As String = "${Number}th"
        ' ToTitleCase capitalises the letter after a digit ("1st" becomes "1St") and leaves
        ' all-capital words unchanged. The four regexes then lower-case ordinal suffixes that
        ' follow a digit, in any case, so "21ST AVE" ends as "21st AVE". The regexes require a
        ' digit first, so a separate "St" word stays capitalised.
        Text = Threading.Thread.CurrentThread.CurrentCulture.TextInfo.ToTitleCase(Text)
        Text = re1.Replace(Text, ReplaceText1)
        Text = re2.Replace(Text, ReplaceText2)
        Text = re3.Replace(Text, ReplaceText3)
        Text = re4.Replace(Text, ReplaceText4)
        Return Text

    End Function

    'Web Projects need to include NuGet. PM>Install-Package System.Xml.ReaderWriter
    Public Function XMLToReadableString(XML As String, Optional ParseDtd As Boolean = False) As String
        Dim sb As New Text.StringBuilder
        ' These settings parse a DTD but set no resolver, so external DTDs and entities are not
        ' fetched. They apply only when ParseDtd is True. Otherwise the default reader settings
        ' are used, and a document with a DOCTYPE throws.
        Dim settings = New XmlReaderSettings With {.DtdProcessing = DtdProcessing.Parse, .XmlResolver = Nothing}

        Using reader = XmlReader.Create(New IO.StringReader(XML), If(ParseDtd, settings, Nothing))
            Using writer = XmlWriter.Create(sb, New XmlWriterSettings With {.Indent = True})
                ' Each node read is re-emitted through an indenting writer. Only the node types
                ' listed here are written, and any other node type is skipped. End elements are
                ' always written in full form.
                While reader.Read
                    Select Case reader.NodeType
                        Case XmlNodeType.Element
                            writer.WriteStartElement(reader.Name)
                        Case XmlNodeType.Text
                            writer.WriteString(reader.Value)
                        Case XmlNodeType.XmlDeclaration, XmlNodeType.ProcessingInstruction
                            writer.WriteProcessingInstruction(reader.Name, reader.Value)
                        Case XmlNodeType.Comment
                            writer.WriteComment(reader.Value)
                        Case XmlNodeType.EndElement
                            writer.WriteFullEndElement()
                    End Select
                End While
            End Using
        End Using

        Return sb.ToString
    End Function

    Public Function TryXMLToReadableString(XML As String) As String
        Try
            ' Any parse or write failure is logged, and the input comes back unchanged, so callers
            ' always get displayable text.
            Return XMLToReadableString(XML)
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, "")
            Return XML
        End Try
    End Function

    Public Function JoinDelimiter(Delimiter As String, ParamArray Values() As String) As String
        Dim l As New List(Of String)
        For Each s In Values
            ' Nothing also equals "" in VB, so null and empty entries are both dropped before the
            ' list reaches ToJoin.
            If s = "" Then Continue For
            l.Add(s)
        Next
        Return l.ToArray.ToJoin(Delimiter)
    End Function
    Public Function JoinDelimiter(Delimiter As String, ParamArray Values() As Integer) As String
        Dim l As New List(Of String)
        For Each i In Values
            ' Integers are not filtered, so zeros are kept.
            l.Add(Nz(i))
        Next
        Return l.ToArray.ToJoin(Delimiter)
    End Function

    ''' <summary>
    ''' Lookup table from six-character key strings to the Integer that GetEbtLength returns. Keys
    ''' are compared with the dictionary's default case-sensitive comparer, so a key must be passed
    ''' exactly, with no extra digits or spaces.
    ''' </summary>
    Private ReadOnly Bin_EBT As New Dictionary(Of String, Integer) From {
        {"987654", 16}, {"507695", 16}, {"507680", 16}, {"610093", 16}, {"507706", 16},
        {"507719", 16}, {"507696", 16}, {"507699", 16}, {"507681", 16}, {"600890", 18},
        {"507707", 16}, {"507713", 16}, {"508139", 16}, {"508148", 16}, {"507698", 16},
        {"627485", 19}, {"507692", 16}, {"601453", 16}, {"507704", 16}, {"601413", 16},
        {"507709", 16}, {"504476", 16}, {"600875", 18}, {"600528", 16}, {"507703", 19},
        {"507711", 16}, {"610423", 16}, {"507683", 16}, {"507718", 16}, {"507714", 16},
        {"508161", 16}, {"508132", 16}, {"507716", 16}, {"610434", 16}, {"586616", 16},
        {"507715", 16}, {"507701", 16}, {"600486", 19}, {"507700", 16}, {"508147", 16},
        {"507693", 16}, {"600760", 19}, {"507682", 16}, {"610470", 16}, {"507702", 16},
        {"610098", 19}, {"601036", 16}, {"622044", 16}, {"507721", 16}, {"507705", 16},
        {"507710", 16}, {"507708", 16}, {"507720", 16}, {"800003", 16}, {"610348", 16},
        {"610350", 16}, {"610392", 16}, {"610296", 16}, {"505349", 16}}
    Public Function IsEbtBin(Bin As String) As Boolean
        ' Only an exact key match counts; a full card number will not match unless it is cut to
        ' its first six characters first.
        If Bin_EBT.ContainsKey(Bin) Then Return True
        If IsWorldPayEbtTestBin(Bin) Then Return True
        Return False
    End Function
    Public Function GetEbtLength(Bin As String) As Integer
        ' Unknown keys throw instead of returning a default, so call IsEbtBin first when the key
        ' may be absent.
        If Bin_EBT.ContainsKey(Bin) Then Return Bin_EBT(Bin)
        If IsWorldPayEbtTestBin(Bin) Then Return 16
        Throw New Exception("Invalid Bin (L)")
    End Function
    Public Function ListEBTBins() As List(Of String)
        ' ToList returns a separate list, so changes to it do not affect the table.
        Return Bin_EBT.Keys.ToList
    End Function

    Private Function IsWorldPayEbtTestBin(Bin As String) As Boolean
        'https://cert.payeezy.com/developer/test-cards-response-codes#paymentcard
        Return False
    End Function

    Public Function GetCurrentStackFrame(ex As Exception) As StackFrame
        'Drill down to low-level frame
        Dim st As New StackTrace(ex, True)
        For i As Integer = 0 To st.FrameCount - 0
            Dim sf As StackFrame = st.GetFrame(i)
            If sf IsNot Nothing Then
                If sf.GetFileName IsNot Nothing Then
                    Return sf
                End If
            End If
        Next
        ' When no frame carries a file name, the throw site is returned without file details.
        If st.FrameCount > 0 Then
            'May have found the line that generated the error
            Return st.GetFrame(0)
        Else
            Return Nothing
        End If
    End Function

    Public Function GetExceptionInfo(ex As Exception) As String
        Try
            Dim sb As String = ""
            Dim sf As StackFrame = GetCurrentStackFrame(ex)
            If sf IsNot Nothing Then sb = sf.GetFileName & " Line " & Nz(sf.GetFileLineNumber)
            ' IIfNotNull adds the ": " separator only when a location exists. Each " at" in the
            ' exception text gets an HTML break before it, so the stack trace shows one frame per
            ' line in a web page.
            Return IIfNotNull("", sb, ": ") & Replace(ex.ToString, " at", "<br/> at")
        Catch exc As Exception
            ' If gathering the frame fails, the original exception text is still returned,
            ' followed by the secondary error, both formatted with the same HTML breaks.
            Return Replace(ex.ToString, " at", "<br/> at") & " Unable to provide additional exception info: " & Replace(exc.ToString, " at", "<br/> at")
        End Try
    End Function

    Public ReadOnly Property MethodName(Optional CallerMemberName As String = Nothing) As String
        Get
            ' Frame 0 is this getter itself, so frame 1 is the method that read the property.
            Return New StackTrace().GetFrame(1).GetMethod.Name
        End Get
    End Property
    Public ReadOnly Property MethodName_Caller As String
        Get
            ' Frame 2 skips both the getter and its caller, giving the caller's caller.
            Return New StackTrace().GetFrame(2).GetMethod.Name
        End Get
    End Property

    Public Function AppInfo() As String
        ' Builds one labelled line per item, each ended by the CR+LF that F expands from {CR}.
        Return F("Application: {0}{CR}", ApplicationProductName) & F("Version: {0}{CR}", ApplicationVersion) & F("Path: {0}{CR}", ApplicationDirectoryPath) & F("ComputerName: {0}{CR}", ComputerName) & F("UserName: {0}{CR}", Username)
    End Function

    Public Function RemoveHTMLEncoding(Text As String) As String
        Return WebUtility.HtmlDecode(Text)
    End Function

    Public Function HTMLEncode(Text As String) As String
        ' Encoding runs first so that the break markup added afterwards is not itself escaped.
        ' Spaces become &nbsp; so runs of spaces survive HTML whitespace collapsing.
        Return NormalizeCrLf(WebUtility.HtmlEncode(Text)).Replace(CR, "</br>").Replace(" ", "&nbsp;")
    End Function

    Public Sub Base64ToFile(Base64 As String, FileName As String, Optional Overwrite As Boolean = True)
        Try
            Logger.Log("Enter")
            Dim bytes() As Byte = Convert.FromBase64String(Base64)
            ' With Overwrite False, FileMode.CreateNew throws an IOException if the file already
            ' exists. Any failure is logged, and the exception returned by the logger is thrown.
            Using newFile As IO.FileStream = New IO.FileStream(FileName, If(Overwrite, IO.FileMode.Create, IO.FileMode.CreateNew))
                newFile.Write(bytes, 0, bytes.Length)
                newFile.Close()
            End Using
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "")
        Finally
            Logger.Log("Exit")
        End Try
    End Sub

    Public Function Base64ToImage(Base64 As String) As System.Drawing.Image
        Try
            Logger.Log("Enter")
            ' Spaces are turned back into '+' because URL form decoding turns '+' into a space,
            ' which would break the Base64. The MemoryStream is left open because Image.FromStream
            ' needs its stream for the lifetime of the image.
            Return System.Drawing.Image.FromStream(New System.IO.MemoryStream(Convert.FromBase64String(Base64.Replace(" ", "+"))))
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "")
        Finally
            Logger.Log("Exit")
        End Try
    End Function

    Public Function STX_ETX_LRC(Data() As Byte) As Byte()
        ' An empty array has an upper bound of -1 and is returned as is, without framing.
        Dim iUpper = Data.GetUpperBound(0)
        If iUpper = -1 Then Return Data
        ' The frame is STX, the data, ETX, then one check byte, so it is three bytes longer than
        ' the data.
        Dim newData(iUpper + 3) As Byte
        newData(0) = &H2 'STX
        'Add data
        For i = 0 To iUpper
            newData(i + 1) = Data(i)
        Next
        newData(iUpper + 2) = &H3 'ETX
        ' The LRC slot is still 0 at this point, and the default offsets XOR indices 1 through the
        ' ETX, leaving out STX and the slot itself. Example: data {&H31} becomes 02 31 03 00, then
        ' 31 XOR 03 = 32, giving 02 31 03 32.
        newData(iUpper + 3) = LRC(newData)
        Return newData
    End Function
    Public Function STX_ETB_LRC(Data() As Byte) As Byte()
        Dim iUpper = Data.GetUpperBound(0)
        If iUpper = -1 Then Return Data
        Dim newData(iUpper + 3) As Byte
        newData(0) = &H2 'STX
        'Add data
        For i = 0 To iUpper
            newData(i + 1) = Data(i)
        Next
        ' This frame ends in ETB (&H17), so IsSTX_ETX_LRC and RemoveSTX_ETX_LRC reject it because
        ' they look for ETX.
        newData(iUpper + 2) = &H17 'ETB
        newData(iUpper + 3) = LRC(newData)
        Return newData
    End Function
    Public Function IsSTX_ETX_LRC(Data() As Byte) As Boolean
        ' The shortest valid frame is STX, one data byte, ETX and the check byte.
        If Data.Length < 4 Then Return False
        If Data(0) <> &H2 Then Return False 'STX
        If Data(Data.Length - 2) <> &H3 Then Return False 'ETX
        ' Recomputed over the received frame, the default offsets cover data plus ETX, matching
        ' how STX_ETX_LRC produced the byte.
        If Data(Data.Length - 1) <> LRC(Data) Then Return False 'LRC
        Return True
    End Function
    Public Function RemoveSTX_ETX_LRC(Data() As Byte) As Byte()
        If Not IsSTX_ETX_LRC(Data) Then
            Throw New Exception("Invalid Data Framing")
        End If
        Dim iUpper = Data.GetUpperBound(0)
        ' The new array holds Length - 3 bytes, and the copy starts after STX, so only the data is
        ' kept.
        Dim newData(iUpper - 3) As Byte
        For i = 0 To iUpper - 3
            newData(i) = Data(i + 1)
        Next
        Return newData
    End Function
    Public Function LRC(Data() As Byte, Optional LeftOffset As Integer = 1, Optional RightOffset As Integer = 1) As Byte
        Dim bRetVal As Byte = 0
        ' The offsets count bytes skipped at each end. With the defaults on a frame, the range
        ' runs from the first data byte through the ETX and leaves out the final byte.
        For n = LeftOffset To Data.GetUpperBound(0) - RightOffset 'Do not include STX, ETX or LRC
            bRetVal = bRetVal Xor Data(n)
        Next
        Return bRetVal
    End Function

    Public Function MD5(ByVal Text As String) As String
        ' ASCII encoding replaces each non-ASCII character with '?', so texts that differ only in
        ' those characters hash the same.
        Return MD5(System.Text.Encoding.ASCII.GetBytes(Text))
    End Function

    Public Function MD5(ByVal Data As Byte()) As String
        Dim hashBytes As Byte() = System.Security.Cryptography.MD5.Create().ComputeHash(Data)
        'Convert to hex
        Dim sb As New Text.StringBuilder(hashBytes.Length)
        For n = 0 To hashBytes.Length - 1
            ' X2 gives two upper-case hex digits per byte, so the MD5 result is always 32
            ' characters.
            sb.Append(hashBytes(n).ToString("X2"))
        Next
        Return sb.ToString
    End Function

    Public Function SHA1(FileName As String) As String
        'FIPS 180-4
        'http://csrc.nist.gov/groups/ST/toolkit/secure_hashing.html
        Using FileStream As IO.FileStream = IO.File.OpenRead(FileName)
            FileStream.Position = 0
            ' Converted to hex by the ToHex extension and stripped by RemoveHexWhitespace, then
            ' lower-cased on return.
            Dim retVal = System.Security.Cryptography.SHA1.Create.ComputeHash(FileStream).ToHex.RemoveHexWhitespace
            FileStream.Close()
            Return retVal.ToLower
        End Using
    End Function

    Public Function SHA256(FileName As String) As String
        Using FileStream As IO.FileStream = IO.File.OpenRead(FileName)
            FileStream.Position = 0
            Dim retVal = System.Security.Cryptography.SHA256.Create.ComputeHash(FileStream).ToHex.RemoveHexWhitespace
            FileStream.Close()
            Return retVal.ToLower
        End Using
    End Function
    Public Function SHA256(Data As Byte()) As String
        ' There is no ToLower here, so the letter case follows ToHex, unlike the file overload.
        Return System.Security.Cryptography.SHA256.Create.ComputeHash(Data).ToHex.RemoveHexWhitespace
    End Function

    ''' <summary>
    ''' This only catches basic cases
    ''' https://regex101.com/
    ''' </summary>
    <DebuggerStepThrough>
    Public Function MaskSensitiveData(Text As String, Optional BasicOnly As Boolean = False) As String
        If Text Is Nothing Then Return ""
        'Mask CC
        Dim CCs As MatchCollection = Regex.Matches(Text, "([0-9]|[0-9] ){13,19}")
        For Each CCMatch As Match In CCs
            Dim CC As String = CCMatch.Value.Replace(" ", "")
            If Not IsNumeric_0to9(CC) Then Continue For
            ' Spaces are removed first, and only digit runs that pass
            ' solvodexValidate.CreditCard.LuhnCheck are masked.
            If Not solvodexValidate.CreditCard.LuhnCheck(CC) Then Continue For
            'Avoid confusing Luhn-checked data other than CC
            'Check for XXXX numeric 16 strings that come after possible CC
            Dim FollowingCC As MatchCollection = Regex.Matches(Text, CCMatch.Value & ".{1,50}[0-9 ]{16,99}")
            For Each FollowingNum As Match In FollowingCC
                Dim FollowingData As MatchCollection = Regex.Matches(FollowingNum.Value.Replace(CC, ""), "[0-9]{16,99}")
                For Each MoreNumeric As Match In FollowingData
                    Text = Text.Replace(MoreNumeric.Value, New String("x"c, MoreNumeric.Value.Length))
                Next
            Next
            'Mask First 6 Last 4
            Text = Text.Replace(CCMatch.Value, Left(CC, 6) & Regex.Replace(Mid(CC, 7, CC.Length - 6 - 4), "[0-9]", "x") & Right(CC, 4))
        Next

        If Not BasicOnly Then
            Dim CVVs As New List(Of String)(New String() {"cvv \= N'", "cv=", "cvv=", "cvv"":""", "cv"":""", """xData"":"""})
            For Each s In CVVs
                ' The lookbehind requires the label immediately before 3 or 4 digits, and (?i)
                ' lets the label match in any case.
                Dim Pattern As String = "(?i)(?<=" & s & ")\d{3,4}"
                ' Only the first match per label is found. That digit string is then used as a
                ' pattern over the whole text, so every occurrence of the same digits is turned
                ' into x.
                Text = Regex.Replace(Text, Regex.Match(Text, Pattern).Value, (Regex.Replace(Regex.Match(Text, Pattern).Value, "\d", "x")))
            Next s
        End If
        Return Text
    End Function

    Public Function MaskedCCorAccountNumber(CCorAccount As String, ShowFirstDigit As Boolean, Optional ShowBin As Boolean = False, Optional ShowLastSix As Boolean = False) As String
        If CCorAccount = "" Then Return ""
        Dim start As Integer = 0
        ' By default no leading characters are shown. ShowFirstDigit shows one, and ShowBin raises
        ' that to six, but only for inputs of 13 or more characters.
        If ShowFirstDigit Then start = 1
        If ShowBin Then
            If CCorAccount.Length < 13 Then ShowBin = False
        End If
        If ShowBin Then start = 6
        Dim ending As Integer = 4
        If ShowLastSix Then
            ending = 6
        End If
        ' The visible leading and trailing counts go to xMask.MaskString; trailing is 4, or 6 with
        ' ShowLastSix.
        Return xMask.MaskString(CCorAccount, start, ending)
    End Function

    <Obsolete>
    Public Function MaskedCCorAccountNumber_Old(CCorAccount As String, ShowFirstDigit As Boolean, Optional ShowBin As Boolean = False, Optional ShowLastSix As Boolean = False) As String
        Dim NumberParts As MaskedGiftCard
        If CCorAccount = "" Then Return ""
        'Test length, BIN format is actually AMEX 15, Most banks use 16, EBT uses 19 (16 digits + 3), Also Russian Banks use 15
        If CCorAccount.Length < 13 Then ShowBin = False
        If ShowFirstDigit Then NumberParts.StartLength = 1
        If ShowBin Then
            NumberParts.StartLength = 6
        End If
        If NzInt(NumberParts.StartLength) = 0 Then NumberParts.StartLength = 0
        If ShowLastSix Then
            NumberParts.EndLength = 6
        End If
        If NzInt(NumberParts.EndLength) = 0 Then NumberParts.EndLength = 4
        NumberParts.MaskStart = NumberParts.StartLength + 1
        NumberParts.MaskEnd = NumberParts.StartLength + NumberParts.EndLength
        If NumberParts.StartLength = 0 Then NumberParts.MaskEnd += 1

        ' Example with the BIN shown on 16 characters: start 6, end 4, MaskStart 7 and MaskEnd 10,
        ' so the first six are kept, six characters become x, and the last four are kept.
        If CCorAccount.Length > NumberParts.MaskEnd - 1 Then
            Return Mid(CCorAccount, 1, NumberParts.StartLength) & Regex.Replace(Mid(CCorAccount, NumberParts.MaskStart, CCorAccount.Length - NumberParts.MaskEnd), "\w", "x") & Right(CCorAccount, NumberParts.EndLength)
        End If
        If CCorAccount.Length > 4 Then
            Return Regex.Replace(Mid(CCorAccount, NumberParts.MaskStart, CCorAccount.Length - NumberParts.MaskEnd), "\w", "x") & Right(CCorAccount, NumberParts.EndLength)
        End If
        Return Right(CCorAccount, NumberParts.EndLength)
    End Function

    ''' <summary>
    ''' Working positions for MaskedCCorAccountNumber_Old; all fields start at 0 in a new instance.
    ''' </summary>
    Public Structure MaskedGiftCard
        Dim StartLength As Integer
        Dim MaskStart As Integer
        Dim MaskEnd As Integer
        Dim EndLength As Integer
    End Structure

    ''' <summary>
    ''' https://docs.microsoft.com/en-us/dotnet/standard/frameworks
    ''' The version of the .NET Framework used by the directory application.
    ''' </summary>
    Public Function Framework() As String
        Return Framework_v40
    End Function

    Public Function Configuration() As String
        'Debug. Release
        Return "Release"
    End Function

    Public Function IsMono() As Boolean
        Return False
    End Function

    Public Function ApplicationVersion() As String
        Return MyApplicationInfo.Version.ToString
    End Function
    Public Function ApplicationDirectoryPath() As String
        Return MyApplicationInfo.DirectoryPath
    End Function

    <DebuggerStepThrough>
    Public Function ApplicationProductName() As String
        Return MyApplicationInfo.ProductName
    End Function

    Public Function ProgramDataPath(Folder As String, Optional Filename As String = "") As String
        ' This is the machine-wide application data folder, shared by all users, unlike
        ' UserDataPath, which uses the current user's folder.
        Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), Folder, Filename)
    End Function

    Public Function UserDataPath(Folder As String, Optional Filename As String = "", Optional AddClientName As Boolean = False) As String
        Dim ClientName As String = ""
        ' The CLIENTNAME value is prepended with a dot only when requested and a file name is
        ' given. For example, "PC7" with "log.txt" gives "PC7.log.txt". An unset variable adds
        ' nothing.
        If AddClientName AndAlso Filename <> "" Then ClientName = IIfNotNull("", solvodexCore.ClientName, ".")
        Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), Folder, ClientName & Filename)
    End Function

    Public Function ClientName() As String
        Try
            ' An unset variable returns Nothing rather than throwing, and callers such as
            ' UserDataPath pass it through IIfNotNull, which treats it as empty.
            Return Environment.GetEnvironmentVariable("CLIENTNAME")
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, "")
            Return ""
        End Try
    End Function

    Public Function ComputerName() As String
        ' When AWS_LAMBDA_FUNCTION_NAME is set, its value is appended after a colon; otherwise
        ' only the machine name is returned.
        Return Environment.MachineName & IIfNotNull(":", LambdaFunctionName, "")
    End Function

    Public Function Username() As String
        '1. Use System.Security.WindowsIdentity.GetCurrent().Name.
        '2. On Mono (Linux or MacOS) use Environment.UserDomainName + "\" + Environment.UserName instead.
        Select Case Environment.OSVersion.Platform
            Case PlatformID.MacOSX, PlatformID.Unix
                Return {Environment.UserDomainName, Environment.UserName}.ToJoin("\")
            Case Else
                Return System.Security.Principal.WindowsIdentity.GetCurrent().Name()
        End Select
    End Function

    Public Function Username_WithoutDomain() As String
        Dim sUsername As String = Username()
        ' InStr returns 0 when there is no backslash, so Mid starts at 1 and the whole name is
        ' kept. "DOM\ann" gives "ann".
        Return Mid(sUsername, InStr(sUsername, "\") + 1)
    End Function

    Public Function LambdaFunctionName() As String
        Return Environment.GetEnvironmentVariable("AWS_LAMBDA_FUNCTION_NAME")
    End Function

    Public ReadOnly Property IsLambdaInstance As Boolean
        <DebuggerStepThrough>
        Get
            Try
                ' The Static initializer runs once, so the environment is read on the first call
                ' only, and later changes to the process environment are not seen.
                Static bVal As Boolean = Environment.GetEnvironmentVariables.Contains("AWS_LAMBDA_FUNCTION_MEMORY_SIZE")
                Return bVal
            Catch ex As Exception
                Throw Logger.LogException_LogOnly(ex, "")
            End Try
        End Get
    End Property

    Public ReadOnly Property IsGithubActions As Boolean
        <DebuggerStepThrough>
        Get
            Try
                ' Option Compare Text makes this comparison case-insensitive, so "TRUE" also
                ' counts. Like IsLambdaInstance, the result is cached after the first read.
                Static bVal As Boolean = Environment.GetEnvironmentVariable("GITHUB_ACTIONS") = "true"
                Return bVal
            Catch ex As Exception
                Throw Logger.LogException_LogOnly(ex, "")
            End Try
        End Get
    End Property

    Private Function SecureRandomNext(MaxValue As Integer) As Integer
        Dim bytes(3) As Byte
        ' Rejection sampling: values at or above the largest multiple of MaxValue are redrawn so
        ' that every remainder is equally likely. For MaxValue 10, UInteger.MaxValue Mod 10 is 5,
        ' the limit is 4294967290, and only the six values above it are retried. MaxValue must be
        ' positive, or the Mod divides by zero.
        Dim limit As UInteger = UInteger.MaxValue - (UInteger.MaxValue Mod CUInt(MaxValue))
        Dim value As UInteger
        Using rng As New RNGCryptoServiceProvider
            Do
                rng.GetBytes(bytes)
                value = BitConverter.ToUInt32(bytes, 0)
            Loop While value >= limit
        End Using
        Return CInt(value Mod CUInt(MaxValue))
    End Function

    Public Function RandomNumber(Length As Integer) As String
        Dim NumChrs As String = "0123456789"
        Thread.Sleep(20)
        Dim strbld As New Text.StringBuilder
        For x As Integer = 1 To Length
            ' Each digit is drawn independently from the cryptographic generator, so leading zeros
            ' are possible and the result is text rather than a number.
            Dim i As Integer = SecureRandomNext(NumChrs.Length)
            strbld.Append(NumChrs.Substring(i, 1))
        Next
        Return strbld.ToString
    End Function

    Public Function RandomString(Length As Integer, Optional SpecialCharacters As Boolean = True) As String
        Dim AlphaNumericChrs As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789"
        ' The alphabet is 62 letters and digits, with the punctuation appended when
        ' SpecialCharacters is True.
        If SpecialCharacters Then AlphaNumericChrs += ";[]!@#$%&*()-_/*?<>\~"
        Thread.Sleep(20)
        Dim strbld As New Text.StringBuilder
        For x As Integer = 1 To Length
            Dim i As Integer = SecureRandomNext(AlphaNumericChrs.Length)
            strbld.Append(AlphaNumericChrs.Substring(i, 1))
        Next
        Return strbld.ToString
    End Function

    <DebuggerStepThrough>
    Public Function NowLambda() As Date
        ' When either cloud-runner environment variable is present, Eastern time is returned
        ' instead of the local clock; otherwise Date.Now is used.
        If IsLambdaInstance OrElse IsGithubActions Then
            'Windows Server 2016:IANA TimeZone
            'Windows 8.1:TimeZone
            Return NowEastern()
        End If
        Return Date.Now
    End Function

    <DebuggerStepThrough>
    Public Function TodayLambda() As Date
        Return NowLambda.Date
    End Function

    Public Function NowEastern() As Date
        Try
            ' Windows knows the zone by its Windows ID, while Unix and macOS use the IANA ID. When
            ' the first lookup raises TimeZoneNotFoundException, the second is tried. The
            ' converted value has Kind Unspecified.
            Return TimeZoneInfo.ConvertTimeFromUtc(Date.UtcNow, TimeZoneInfo.FindSystemTimeZoneById("Eastern Standard Time"))
        Catch ex As TimeZoneNotFoundException 'Unix / OSX
            Return TimeZoneInfo.ConvertTimeFromUtc(Date.UtcNow, TimeZoneInfo.FindSystemTimeZoneById("America/New_York"))
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "")
        End Try
    End Function

    Public Function UtcToEastern(UtcDate As Date) As Date
        Try
            ' ConvertTimeFromUtc throws an ArgumentException for a date whose Kind is Local. That
            ' error is logged and rethrown through the general handler.
            Return TimeZoneInfo.ConvertTimeFromUtc(UtcDate, TimeZoneInfo.FindSystemTimeZoneById("Eastern Standard Time"))
        Catch ex As TimeZoneNotFoundException 'Unix / OSX
            Return TimeZoneInfo.ConvertTimeFromUtc(UtcDate, TimeZoneInfo.FindSystemTimeZoneById("America/New_York"))
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "")
        End Try
    End Function

    Public Sub xThrowIfCancellationRequested(Token As Threading.CancellationToken)
        'This is just adding the throw
        If Token.IsCancellationRequested Then
            ' An Exception_Info is thrown rather than OperationCanceledException, so handlers
            ' written only for the standard cancellation type will not catch it.
            Throw New Exception_Info("Cancellation Requested")
        End If
    End Sub

    Public Sub InvokeTimeout(A As Action(Of Threading.CancellationToken), Timeout As Integer)
        Dim c As New Threading.CancellationTokenSource()
        Dim c2 = c.Token
        ' The same token goes to the action and to the Task, so the action can poll it and a task
        ' cancelled before starting never runs.
        Dim TimeoutTask = New Threading.Tasks.Task(Sub() A(c2), c2)
        InvokeTimeout(TimeoutTask, Timeout, c)
    End Sub

    Public Sub InvokeTimeout(Of T)(A As Action(Of T, Threading.CancellationToken), Param As T, Timeout As Integer)
        'Same method as above, but now taking an argument.
        Dim c As New Threading.CancellationTokenSource()
        Dim c2 = c.Token
        Dim TimeoutTask = New Threading.Tasks.Task(Sub() A(Param, c2), c2)
        InvokeTimeout(TimeoutTask, Timeout, c)
    End Sub
    Public Sub InvokeTimeout(Of T1, T2)(A As Action(Of T1, T2, Threading.CancellationToken), Param1 As T1, Param2 As T2, Timeout As Integer)
        'Same method as above, but now taking an argument.
        Dim c As New Threading.CancellationTokenSource()
        Dim c2 = c.Token
        Dim TimeoutTask = New Threading.Tasks.Task(Sub() A(Param1, Param2, c2), c2)
        InvokeTimeout(TimeoutTask, Timeout, c)
    End Sub
    Public Sub InvokeTimeout(Of T1, T2, T3)(A As Action(Of T1, T2, T3, Threading.CancellationToken), Param1 As T1, Param2 As T2, Param3 As T3, Timeout As Integer)
        'Same method as above, but now taking an argument.
        Dim c As New Threading.CancellationTokenSource()
        Dim c2 = c.Token
        Dim TimeoutTask = New Threading.Tasks.Task(Sub() A(Param1, Param2, Param3, c2), c2)
        InvokeTimeout(TimeoutTask, Timeout, c)
    End Sub

    Public Sub InvokeTimeout(T As Tasks.Task, Timeout As Integer, CTS As Threading.CancellationTokenSource)
        'Blocking call
        Try
            Logger.Log("Enter")
            T.Start()
            ' Blocks for up to Timeout milliseconds, where -1 waits indefinitely. If the task
            ' faults within that time, Wait rethrows the fault wrapped in an AggregateException,
            ' which is logged and rethrown.
            T.Wait(Timeout)

            If Not T.IsCompleted Then
                ' Cancel only signals the token. The action keeps running in the background unless
                ' it checks the token, for example through xThrowIfCancellationRequested.
                CTS.Cancel()  'Preempt the task
                Throw New Exception_Info(F("Operation timed out (I{0})", Timeout))
            End If
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "")
        Finally
            Logger.Log("Exit")
        End Try
    End Sub

    Public Function GenerateShortUrl(URL As String, LongURL As String) As String
        Try
            Logger.Log("Enter")
            Dim pd As New solvodexDictionary
            pd.Add("TargetUrl", LongURL)
            ' The request path is appended directly to URL, so URL must end with a separator. The
            ' target goes in the query string built by solvodexDictionary.ToString.
            Dim JSON As String = xWeb.DownloadString(URL & "ShortUrl/CreateLink?" & pd.ToString, "", 60000, "", "", "", False)
            Logger.Log(JSON)
            Dim j As JObject = JObject.Parse(JSON)
            ' Any Result other than "A" throws with the Error text. A missing token makes
            ' SelectToken return Nothing, and the ToString call then fails.
            If j.SelectToken("Result").ToString <> "A" Then
                Throw New Exception(j.SelectToken("Error").ToString)
            End If
            ' The short link is URL followed by "s/" and the Link value from the response.
            Return URL & "s/" & j.SelectToken("Link").ToString
        Catch ex As Exception
            Throw Logger.LogException(ex, "")
        Finally
            Logger.Log("Exit")
        End Try
    End Function

    Public Function CountCharacter(ByVal value As String, ByVal ch As Char) As Integer
        Return value.Count(Function(c As Char) c = ch)
    End Function

    Public Function GetEnvironmentVariable_Required(VariableName As String) As String
        Try
            Dim Value As String = Environment.GetEnvironmentVariable(VariableName)
            ' Only whether the variable is set is logged, never its value. Empty and unset both
            ' compare equal to "" and are treated as missing.
            Logger.Log($"{VariableName}: {If(Value = "", "", "(set)")}")
            If Value = "" Then Throw New Exception($"Required: {VariableName}")
            Return Value
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "")
        End Try
    End Function
End Module
End Namespace
