Option Compare Text

Imports System.Text.RegularExpressions

Namespace xCore.solvodexParse

''' <summary>
''' Magnetic stripe data: track 1 (%B PAN ^ NAME ^ YYMM SVC ... ?) and track 2 (; PAN = YYMM SVC ... ?).
''' </summary>
Public Module Magstripe

    Private Const Track1Pattern As String = "%?B(\d{12,19})\^([^\^]{0,26})\^(\d{4}|\^)(\d{3}|\^)?[^?;]*\??"
    Private Const Track2Pattern As String = ";?(\d{12,19})=(\d{4}|=)(\d{3}|=)?[^?]*\??"

    Public Function ParseMagstripe(Magstripe As String, Track1Only As Boolean, Track2Only As Boolean, RemoveSentinels As Boolean) As String
        Dim RTN As String = Magstripe.Replace(vbCr, "").Replace(vbLf, "").Trim
        If Track1Only Then RTN = GetTrack1(RTN)
        If Track2Only Then RTN = GetTrack2(RTN)
        If RemoveSentinels Then RTN = RTN.Replace("%", "").Replace(";", "").Replace("?", "")
        Return RTN
    End Function

    Public Function GetTrack1(Magstripe As String) As String
        Return Regex.Match(Magstripe, Track1Pattern).Value
    End Function

    Public Function GetTrack2(Magstripe As String) As String
        Return Regex.Match(Magstripe, Track2Pattern).Value
    End Function

    Public Function ValidTrack1(Track As String) As Boolean
        Return Regex.IsMatch(Track.Trim, "^" & Track1Pattern & "$")
    End Function

    Public Function ValidTrack2(Track As String) As Boolean
        Return Regex.IsMatch(Track.Trim, "^" & Track2Pattern & "$")
    End Function

    Public Function IsMagstripe(Data As String) As Boolean
        Return GetTrack1(Data) <> "" OrElse GetTrack2(Data) <> ""
    End Function

    Private Function TrackGroup(Magstripe As String, Track1Group As Integer, Track2Group As Integer) As String
        Dim Track As Match = Regex.Match(Magstripe, Track1Pattern)
        If Track.Success Then Return Track.Groups(Track1Group).Value.Trim("^"c)
        Track = Regex.Match(Magstripe, Track2Pattern)
        If Track.Success Then Return Track.Groups(Track2Group).Value.Trim("="c)
        Return ""
    End Function

    Public Function ParseCardNumber(Magstripe As String) As String
        Return TrackGroup(Magstripe, 1, 1)
    End Function

    ''' <summary>The expiration as MMYY (the track holds YYMM).</summary>
    Public Function ParseExpiration(Magstripe As String) As String
        Dim YYMM As String = TrackGroup(Magstripe, 3, 2)
        If YYMM.Length <> 4 Then Return ""
        Return YYMM.Substring(2, 2) & YYMM.Substring(0, 2)
    End Function

    Public Function ParseServiceCode(Magstripe As String) As String
        Return TrackGroup(Magstripe, 4, 3)
    End Function

    ''' <summary>A card number that is letters and digits rather than digits only is a token.</summary>
    Public Function IsToken(CardNumber As String) As Boolean
        Return Regex.IsMatch(CardNumber.Trim, "^(?=.*[a-z])[a-z0-9]+$", RegexOptions.IgnoreCase)
    End Function

    ''' <summary>A TLV tag (as ParseTags keys it: optional prefix, hex tag, optional _N) whose first byte has bit 6 set holds nested tags.</summary>
    Public Function ContainsConstructedData(Tag As String) As Boolean
        Dim TagMatch As Match = Regex.Match(Tag, "^(?:xTag)?([0-9A-F]{2})[0-9A-F]*(?:_\d+)?$", RegexOptions.IgnoreCase)
        Return TagMatch.Success AndAlso (Convert.ToByte(TagMatch.Groups(1).Value, 16) And &H20) = &H20
    End Function

End Module

End Namespace
