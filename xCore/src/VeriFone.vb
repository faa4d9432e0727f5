' Decodes a signature byte stream into a list of pen points and renders it as a black-on-white
' bitmap. Load walks the bytes, turning each 'p' byte into a (-1,-1) marker point and each 4-byte
' absolute or 3-byte relative record into a coordinate while tracking the extent; it then flips y
' and stores points and bounds in the single shared SigPtData. Crop and Resize rewrite those
' points and bounds in place, and either Draw overload reads them, so Load must run first and
' every call works on the one signature last loaded.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Web


Namespace xCore
''' <summary> This class parses 3-byte-in-ascii (3BA) signature data. </summary>
''' <remarks></remarks>
Public NotInheritable Class xThreeByteAscii
    ''' <summary>
    ''' Holds the decoded signature; numPoints equals the length of points, markers included.
    ''' </summary>
    Private Class SigPtData
        Public Property numPoints As Integer
        Public Property points As Point()
        Public Property bounds As Rect
    End Class

    ''' <summary>
    ''' width and height are absolute differences, so they hold whichever order the edges are stored
    ''' in.
    ''' </summary>
    Private Class Rect
        Public Property left As Integer
        Public Property top As Integer
        Public Property right As Integer
        Public Property bottom As Integer

        Public Function width() As Integer
            Return Math.Abs(left - right)
        End Function

        Public Function height() As Integer
            Return Math.Abs(top - bottom)
        End Function
    End Class

    Private Shared _sigPtData As New SigPtData

    ''' <summary> Parse 3-byte-in-ascii signature data. </summary>
    ''' <param name="SigData3BA">The signature data to parse. </param>
    ''' <param name="SigLen">    The length of the signature data. </param>
    ''' <remarks></remarks>
    Public Shared Sub Load(ByVal SigData3BA() As Byte, ByVal SigLen As Integer)
        Load(SigData3BA, SigLen, True)
    End Sub

    ''' <summary> Parse 3-byte-in-ascii signature data. </summary>
    ''' <param name="SigData3BA">The signature data to parse. </param>
    ''' <param name="SigLen">    The length of the signature data. </param>
    ''' <param name="Crop">      if set to <c>true</c> [crop]. </param>
    ''' <remarks></remarks>
    Public Shared Sub Load(ByVal SigData3BA() As Byte, ByVal SigLen As Integer, ByVal Crop As Boolean)
        ' One slot per input byte; SigLen must be at least 1 because the leading marker goes into
        ' slot 0.
        Dim PtData() As Point = New Point(SigLen - 1) {}
        Dim left As Integer = Int32.MaxValue
        Dim right As Integer = Int32.MinValue
        Dim top As Integer = Int32.MaxValue
        Dim bottom As Integer = Int32.MinValue

        Dim x As Integer = 0
        Dim y As Integer = 0
        Dim i As Integer

        Dim PtCount As Integer = 0

        ' A marker first means drawing starts with the pen lifted, so no line runs from the
        ' initial origin.
        PtData(PtCount).X = -1
        PtData(PtCount).Y = -1
        PtCount += 1

        For i = 0 To SigLen - 1
            If SigData3BA(i) = Asc("p") Then
                PtData(PtCount).X = -1
                PtData(PtCount).Y = -1
                PtCount += 1

                ' Zeroing lets a delta record right after a pen-up start from the origin.
                x = 0
                y = 0
            ElseIf SigData3BA(i) >= Asc("`") AndAlso SigData3BA(i) <= Asc("p") - 1 Then
                ' Absolute record of four bytes: bits 2-3 and 0-1 of the first byte (less 96) give
                ' bits 9-10 of x and y, the second and third bytes (less 32) give bits 3-8, and
                ' the fourth (less 32) gives bits 0-2 of x from its bits 3-5 and of y from its
                ' bits 0-2. Example: bytes 96+5, 32+1, 32+2, 32+10 give x = 512+8+1 = 521 and y =
                ' 512+16+2 = 530.
                x = ((SigData3BA(i) - Asc("`")) And 12) << 7 Or (SigData3BA(i + 1) - Asc(" ")) << 3 Or (SigData3BA(i + 3) - Asc(" ") And 56) >> 3
                y = ((SigData3BA(i) - Asc("`")) And 3) << 9 Or (SigData3BA(i + 2) - Asc(" ")) << 3 Or (SigData3BA(i + 3) - Asc(" ")) And 7
                ' With the loop increment this consumes four bytes; the record must lie wholly
                ' within SigData3BA.
                i += 3

                PtData(PtCount).X = x
                PtData(PtCount).Y = y
                PtCount += 1

                If x < left Then left = x
                If x > right Then right = x
                If y < top Then top = y
                If y > bottom Then bottom = y
            Else
                ' Any other byte starts a three-byte delta record: a 9-bit dx from the first byte
                ' (bits 3-8) and bits 3-5 of the third, a 9-bit dy from the second byte and bits
                ' 0-2 of the third.
                Dim tmp_x As Short = CShort(SigData3BA(i) - Asc(" ") << 3 Or (SigData3BA(i + 2) - Asc(" ") And 56) >> 3)
                ' Shifting left 7 then arithmetic right 7 within a Short sign-extends bit 8, so
                ' the delta lies in -256..255; for example a raw 511 becomes -1.
                tmp_x = CShort((tmp_x << 7)) >> 7
                i += 1

                ' i has already advanced, so SigData3BA(i) here is the record's second byte and i
                ' + 1 its third.
                Dim tmp_y As Short = CShort(SigData3BA(i) - Asc(" ") << 3 Or SigData3BA(i + 1) - Asc(" ") And 7)
                tmp_y = CShort((tmp_y << 7) >> 7)
                ' Together with the loop increment, three bytes are consumed.
                i += 1

                ' Deltas accumulate on the previous point, whether that was absolute or relative.
                x += tmp_x
                y += tmp_y

                PtData(PtCount).X = x
                PtData(PtCount).Y = y
                PtCount += 1

                If x < left Then left = x
                If x > right Then right = x
                If y < top Then top = y
                If y > bottom Then bottom = y
            End If
        Next

        Dim i2 As Integer

        ReDim _sigPtData.points(0 To PtCount - 1)
        For i2 = 0 To PtCount - 1
            _sigPtData.points(i2).X = PtData(i2).X

            ' Markers keep -1 so Crop, Resize and Draw can still recognize them.
            If PtData(i2).Y = -1 Then
                _sigPtData.points(i2).Y = PtData(i2).Y
            Else
                ' Mirrors y within top..bottom, so the smallest y becomes the largest; e.g. top
                ' 10, bottom 50 and y 20 give 40.
                _sigPtData.points(i2).Y = top + (bottom - PtData(i2).Y)
            End If
        Next

        _sigPtData.bounds = New Rect
        _sigPtData.numPoints = PtCount
        _sigPtData.bounds.left = left
        _sigPtData.bounds.top = top
        ' right and bottom store max plus min rather than max; Crop subtracts twice the minimum to
        ' recover the extent. Without Crop, width() returns the largest x itself, so Draw's bitmap
        ' spans from the origin.
        _sigPtData.bounds.right = right + left
        _sigPtData.bounds.bottom = bottom + top

        If Crop Then Call xThreeByteAscii.Crop()
    End Sub

    ''' <summary> Normalize the bounds to a bounding box of (0, 0, width, height). </summary>
    ''' <remarks></remarks>
    Public Shared Sub Crop()
        ' The smaller stored edge is the shift. Example: x from 100 to 300 stores left 100 and
        ' right 400; Crop shifts points by 100 and sets right to 400 - (100 + 100) = 200.
        Dim left As Integer = Math.Min(_sigPtData.bounds.left, _sigPtData.bounds.right)
        Dim top As Integer = Math.Min(_sigPtData.bounds.top, _sigPtData.bounds.bottom)

        Dim i As Integer

        For i = 0 To _sigPtData.numPoints - 1
            If _sigPtData.points(i).X <> -1 AndAlso _sigPtData.points(i).Y <> -1 Then
                _sigPtData.points(i).X -= left
                _sigPtData.points(i).Y -= top
            End If
        Next

        _sigPtData.bounds.right -= _sigPtData.bounds.left + left
        _sigPtData.bounds.bottom -= _sigPtData.bounds.top + top

        _sigPtData.bounds.left = 0
        _sigPtData.bounds.top = 0
    End Sub

    ''' <summary> Draws the image. </summary>
    ''' <param name="FileName">Name of the file. </param>
    ''' <param name="ImageType">Type of the image. </param>
    ''' <remarks></remarks>
    Public Shared Sub Draw(ByVal FileName As String, ByVal ImageType As ImageFormat)
        ' Rounds each side up to a multiple of 16, e.g. width 200 gives 192 + 16 = 208; a side of
        ' 0 stays 0, which the Bitmap constructor rejects.
        Dim width As Integer = (_sigPtData.bounds.width \ 16) * 16
        Dim height As Integer = (_sigPtData.bounds.height \ 16) * 16

        width += If(_sigPtData.bounds.width Mod 16 > 0, 16, 0)
        height += If(_sigPtData.bounds.height Mod 16 > 0, 16, 0)

        Dim bm As Bitmap = New Bitmap(width, height)
        Dim g As Graphics = Graphics.FromImage(bm)
        Dim p As Pen = New Pen(Color.Black)

        g.Clear(Color.White)

        Dim noDraw As Boolean = False
        Dim lastPt As Point = New Point(0, 0)

        For i = 0 To _sigPtData.numPoints - 1
            ' A marker lifts the pen: the next real point only becomes the start of a new stroke.
            If _sigPtData.points(i).X = -1 AndAlso _sigPtData.points(i).Y = -1 Then
                noDraw = True
                Continue For
            End If

            If Not noDraw Then g.DrawLine(p, lastPt, _sigPtData.points(i))
            lastPt = _sigPtData.points(i)
            noDraw = False
        Next

        g.Save()

        ' The format comes from ImageType, not from the file name's extension.
        bm.Save(FileName, ImageType)

        p.Dispose()
        g.Dispose()
        bm.Dispose()
    End Sub

    ''' <summary> Draws the image. </summary>
    ''' <remarks></remarks>
    Public Shared Function Draw() As Bitmap
        ' Same sizing and stroke drawing as the file overload; the caller owns the returned bitmap
        ' and must dispose it.
        Dim width As Integer = (_sigPtData.bounds.width \ 16) * 16
        Dim height As Integer = (_sigPtData.bounds.height \ 16) * 16

        width += If(_sigPtData.bounds.width Mod 16 > 0, 16, 0)
        height += If(_sigPtData.bounds.height Mod 16 > 0, 16, 0)

        Dim bm As Bitmap = New Bitmap(width, height)
        Dim g As Graphics = Graphics.FromImage(bm)
        Dim p As Pen = New Pen(Color.Black)

        g.Clear(Color.White)

        Dim noDraw As Boolean = False
        Dim lastPt As Point = New Point(0, 0)

        For i = 0 To _sigPtData.numPoints - 1
            If _sigPtData.points(i).X = -1 AndAlso _sigPtData.points(i).Y = -1 Then
                noDraw = True
                Continue For
            End If

            If Not noDraw Then g.DrawLine(p, lastPt, _sigPtData.points(i))
            lastPt = _sigPtData.points(i)
            noDraw = False
        Next

        g.Save()

        p.Dispose()
        g.Dispose()

        Return bm
    End Function

    ''' <summary> Resize the image. </summary>
    ''' <param name="Height">The new height. </param>
    ''' <param name="Width">The new width. </param>
    ''' <remarks></remarks>
    Public Shared Sub Resize(ByVal Height As Integer, ByVal Width As Integer)
        Dim sizeXRatio As Double = 0.0
        Dim sizeYRatio As Double = 0.0
        Dim i As Integer

        ' Ratios are current size over target size; a target of 0 or less takes the other axis's
        ' ratio, keeping the aspect. If both targets are 0 or less the ratio stays 0 and the
        ' CUShort conversions below throw.
        If Width > 0 Then sizeXRatio = _sigPtData.bounds.width / Width
        If Height > 0 Then
            sizeYRatio = _sigPtData.bounds.height / Height
            If Width < 1 Then sizeXRatio = sizeYRatio
        Else
            sizeYRatio = sizeXRatio
        End If

        For i = 0 To _sigPtData.numPoints - 1
            If _sigPtData.points(i).X = -1 AndAlso _sigPtData.points(i).Y = -1 Then Continue For

            ' Rounds halves up, e.g. ratio 2 and x 151 give 75.5 and so 76; CUShort rejects
            ' negative results, so points should be nonnegative, as they are after Crop.
            If _sigPtData.points(i).X / sizeXRatio Mod 1 >= 0.5 Then
                _sigPtData.points(i).X = CUShort(Math.Floor(_sigPtData.points(i).X / sizeXRatio)) + 1
            Else
                _sigPtData.points(i).X = CUShort(_sigPtData.points(i).X / sizeXRatio)
            End If

            If _sigPtData.points(i).Y / sizeYRatio Mod 1 >= 0.5 Then
                _sigPtData.points(i).Y = CUShort(Math.Floor(_sigPtData.points(i).Y / sizeYRatio)) + 1
            Else
                _sigPtData.points(i).Y = CUShort(_sigPtData.points(i).Y / sizeYRatio)
            End If
        Next

        ' Bounds use CInt, which rounds halves to even, so they can differ by one from points
        ' rounded above.
        _sigPtData.bounds.left = CInt(_sigPtData.bounds.left / sizeXRatio)
        _sigPtData.bounds.top = CInt(_sigPtData.bounds.top / sizeYRatio)
        _sigPtData.bounds.right = CInt(_sigPtData.bounds.right / sizeXRatio)
        _sigPtData.bounds.bottom = CInt(_sigPtData.bounds.bottom / sizeYRatio)
    End Sub
End Class
End Namespace
