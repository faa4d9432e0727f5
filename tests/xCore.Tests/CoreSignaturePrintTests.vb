Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports Xunit

' VeriFone three-byte-ASCII signature to image; printing a dictionary to a CUPS printer that cups-pdf provides.
Public Class CoreSignaturePrintTests

    ' A stroke: absolute (10,20), relative (+5,-3); pen up; a stroke: absolute (50,60), relative (+5,-3).
    Private Const Signature As String = "`!""4" & " _M" & "p" & "`&'4" & " _M"

    <Fact>
    Public Sub ThreeByteAscii_CropsDrawsSavesAndResizes()
        Dim Data = System.Text.Encoding.ASCII.GetBytes(Signature)
        xThreeByteAscii.Load(Data, Data.Length)
        Using Bmp = xThreeByteAscii.Draw
            Assert.Equal(New Size(48, 48), Bmp.Size)
            Assert.Equal({True, True, False}, {Bmp.GetPixel(0, 40), Bmp.GetPixel(40, 0), Bmp.GetPixel(20, 20)}.Select(Function(c) c.GetBrightness < 0.5))
        End Using
        Dim FileName = Path.GetTempFileName
        xThreeByteAscii.Draw(FileName, ImageFormat.Png)
        Using Saved = Image.FromFile(FileName)
            Assert.Equal(ImageFormat.Png.Guid, Saved.RawFormat.Guid)
        End Using
        File.Delete(FileName)

        xThreeByteAscii.Resize(0, 24)
        Using Bmp = xThreeByteAscii.Draw
            Assert.Equal(New Size(32, 32), Bmp.Size)
        End Using

        xThreeByteAscii.Load(Data, Data.Length, False)
        Using Bmp = xThreeByteAscii.Draw
            Assert.Equal(New Size(64, 64), Bmp.Size)
        End Using
    End Sub

    <Fact>
    Public Sub Print_SendsTheLinesAndImagesToACupsPdfQueue()
        Dim Output = ""
        Dim Cupsd As Process = Nothing
        If Run("lpstat", "-r", Output) <> 0 OrElse Output.Contains("not running") Then
            Cupsd = Process.Start(New ProcessStartInfo("/usr/sbin/cupsd", "-f") With {.UseShellExecute = False})
            Assert.True(WaitFor(Function() Run("lpstat", "-r", Output) = 0 AndAlso Not Output.Contains("not running")), "cupsd (Debian package cups) did not start")
        End If
        Dim Queue = "xCoreTest" & Guid.NewGuid.ToString("N").Substring(0, 6)
        Dim PdfFolder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "PDF")
        Directory.CreateDirectory(PdfFolder)
        Dim Before = Directory.GetFiles(PdfFolder)
        Try
            Assert.True(Run("lpadmin", "-p " & Queue & " -E -v cups-pdf:/ -P /usr/share/ppd/cups-pdf/CUPS-PDF_opt.ppd", Output) = 0, Output)
            Dim Png As New MemoryStream
            Using Bmp As New Bitmap(8, 8)
                Bmp.Save(Png, ImageFormat.Png)
            End Using

            Dim Receipt As New solvodexDictionaryPrint(Queue)
            Receipt.AddLine("RECEIPT", , True)
            Receipt.AddLine("12.50", "Total: ")
            Receipt.Add("_image_sig", Convert.ToBase64String(Png.ToArray))
            Receipt.Print()

            Dim Pdf As String = Nothing
            Assert.True(WaitFor(Function()
                Pdf = Directory.GetFiles(PdfFolder, "*.pdf").Except(Before).FirstOrDefault
                Return Pdf IsNot Nothing AndAlso New FileInfo(Pdf).Length > 0
            End Function, 60000), "no PDF from cups-pdf in " & PdfFolder)
            Threading.Thread.Sleep(500)
            Assert.StartsWith("%PDF", File.ReadAllText(Pdf))
            File.Delete(Pdf)
        Finally
            Run("lpadmin", "-x " & Queue)
            If Cupsd IsNot Nothing Then
                Cupsd.Kill()
                Cupsd.WaitForExit()
            End If
        End Try
    End Sub

End Class
