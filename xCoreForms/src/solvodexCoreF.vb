Option Compare Text

Imports System.Threading
Imports Microsoft.VisualBasic.FileIO
Imports System.Collections.Specialized
Imports System.Text

Imports System.Linq.Expressions

Imports xCore.xGateway
Imports xCore.xGateway.Transaction
Imports System.Runtime.CompilerServices

Public Module solvodexCoreF

    Public IsAmericanDateSystem As Boolean = Date.TryParse("11/24/81", Nothing)

    Private MyHost As xGateway.eHost = 10

    Private MyLatestStableVersion As String = ""
    Private MyLatestDotNetVersion As String = ""

    Private MyLastDailyT1 As String = ""
    Private ReadOnly MyDailyIDLock As New Object

    Public Function NzAmericanDate(Value As Object) As String
        Dim InputDate As String = Nz(Value, "").Trim

        If InputDate = "" Then Return ""
        If IsAmericanDateSystem Then Return InputDate

        Dim Separator As String
        If InStrCount(InputDate, "/") = 2 Then
            Separator = "/"
        ElseIf InStrCount(InputDate, "-") = 2 Then
            Separator = "-"
        Else
            Throw New Exception("Unsupported Value: " & InputDate)
        End If

        Dim Parts As String() = Split(InputDate, Separator)
        Return Parts(1) & "/" & Parts(0) & "/" & Parts(2)
    End Function

    Public Function CSVToDataTable(FullFilePath As String, RemoveFirstLine As Boolean, AppendExtraFieldsToLast As Boolean) As DataTable

        Dim FullCSVData As String = System.IO.File.ReadAllText(FullFilePath)
        If FullCSVData.StartsWith(vbCrLf, StringComparison.Ordinal) Then FullCSVData = FullCSVData.Substring(2)

        FullCSVData = NormalizeCrLf(FullCSVData)

        Dim Data As String
        If RemoveFirstLine Then
            Data = FullCSVData.Substring(FullCSVData.IndexOf(vbCrLf) + 2)
        Else
            Data = FullCSVData
        End If

        '* Remove (') marks.
        Data = Data.Replace("'", "")

        '* Convert data to the TextFieldParser object.
        Dim parser As New TextFieldParser(New System.IO.MemoryStream(Encoding.UTF8.GetBytes(Data)))
        '* Set the type of the data, required for the TextFieldParser object.
        parser.TextFieldType = FieldType.Delimited

        '* Define the delimiters used in the CSV data.
        Dim delimiters(0) As String
        delimiters(0) = Trim(", ")
        parser.Delimiters() = delimiters

        '* Specify that a delimiter should not parsed if it is inside a field that is enclosed in quotation marks.
        parser.HasFieldsEnclosedInQuotes = True

        '* Creat the DataTable to accept the CSV data.
        Dim DT As New DataTable("DT1")

        Try
            '* Convert the CSV data to a DataTable.
            Dim row As Integer = 0

            While Not parser.EndOfData

                row += 1

                If row = 1 Then
                    '* Generate the DataTable columns from the first line of data.
                    For Each field As String In parser.ReadFields

                        '* New column.
                        DT.Columns.Add(field, Type.GetType("System.String"))

                    Next

                Else
                    '* Add a new DataRow to the DataTable from the CSV data.
                    Dim RowArr As String() = parser.ReadFields

                    If AppendExtraFieldsToLast Then
                        '* Rows with extra fields - append them to the last column.
                        If RowArr.Length > DT.Columns.Count Then
                            For FirstCol As Integer = RowArr.Length - 1 To DT.Columns.Count Step -1
                                RowArr(FirstCol - 1) = RowArr(FirstCol - 1) & ", " & RowArr(FirstCol)
                                RowArr(FirstCol) = ""
                            Next
                            '* Rebuild the array without extra fields.
                            Dim NewRowArr(DT.Columns.Count - 1) As String
                            For I As Int32 = 0 To DT.Columns.Count - 1
                                NewRowArr(I) = RowArr(I)
                            Next
                            DT.Rows.Add(NewRowArr)
                        Else
                            DT.Rows.Add(RowArr)
                        End If

                    Else
                        DT.Rows.Add(RowArr)
                    End If

                End If

            End While

        Catch ex As Exception
            Throw
        End Try

        parser.Close()

        Return DT

    End Function

    Public Function ImageToBase64(FileName As String, ImageFormat As System.Drawing.Imaging.ImageFormat) As String
        Try
            Logger.Log("Enter")

            FileExists_ThrowException(FileName, "File not found: {0}")

            Using Img = System.Drawing.Image.FromFile(FileName, True)
                Return ImageToBase64(Img, ImageFormat)
            End Using

        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "")
        Finally
            Logger.Log("Exit")
        End Try
    End Function

    Public Function ImageToBase64(Image As System.Drawing.Image, ImageFormat As System.Drawing.Imaging.ImageFormat) As String
        Try
            Logger.Log("Enter")
            Using ms As New System.IO.MemoryStream()
                Using Img = Image
                    Img.Save(ms, ImageFormat)
                End Using
                Return Convert.ToBase64String(ms.ToArray())
            End Using
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "")
        Finally
            Logger.Log("Exit")
        End Try
    End Function

    Public Function ImageToBase64(Image As Byte(), ImageFormat As System.Drawing.Imaging.ImageFormat) As String
        Try
            Logger.Log("Enter")
            Using Stream As New System.IO.MemoryStream(Image)
                Return ImageToBase64(System.Drawing.Image.FromStream(Stream), ImageFormat)
            End Using
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "")
        Finally
            Logger.Log("Exit")
        End Try
    End Function

    Public Function ImageToBase64(Image As System.IO.Stream, ImageFormat As System.Drawing.Imaging.ImageFormat) As String
        Try
            Logger.Log("Enter")
            Return ImageToBase64(Drawing.Image.FromStream(Image), ImageFormat)
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "")
        Finally
            Logger.Log("Exit")
        End Try
    End Function

    Public Function Base64ToImage(Base64 As String) As System.Drawing.Image
        Try
            Logger.Log("Enter")
            Return System.Drawing.Image.FromStream(New System.IO.MemoryStream(Convert.FromBase64String(Base64.Replace(" ", "+"))))
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "")
        Finally
            Logger.Log("Exit")
        End Try
    End Function

    Public Function ScreenWorkingArea() As System.Drawing.Rectangle
        Return System.Windows.Forms.Screen.PrimaryScreen.WorkingArea
    End Function

    Public Function PointsToBitmap(Points As String) As Drawing.Bitmap
        Try
            Using pen As New Drawing.Pen(Drawing.Color.Black, 2)
            Dim BitmapWidth As Int32 = 100
            Dim BitmapHeight As Int32 = 100

            Dim ArrClickPts As String() = Points.Split(New Char() {"^"})

            For Each Pt In ArrClickPts
                If Pt <> "~" Then
                    Dim ArrCoord As String() = Pt.Split(New Char() {","})
                    If NzInt(ArrCoord(0), 0) > BitmapWidth Then
                        BitmapWidth = NzInt(ArrCoord(0), 0)
                    End If
                    If NzInt(ArrCoord(1), 0) > BitmapHeight AndAlso NzInt(ArrCoord(1), 0) < 65535 Then
                        BitmapHeight = NzInt(ArrCoord(1), 0)
                    End If
                End If
            Next

            Dim Bm As New Drawing.Bitmap(BitmapWidth + 1, BitmapHeight + 1)
            Using Gr As Drawing.Graphics = Drawing.Graphics.FromImage(Bm)
            Gr.Clear(System.Drawing.Color.White)

            Dim LinePoints As New List(Of System.Drawing.Point)()
            For Each Pt In Points.Split(New Char() {"^"})
                Dim ArrCoord As String() = Pt.Split(New Char() {","})
                If Pt = "0,65535" OrElse Pt = "~" Then '* Blank Coordinates - End Of Line
                    If LinePoints.Count <> 0 Then
                        If LinePoints.Count = 1 Then
                            LinePoints.Add(New System.Drawing.Point(LinePoints(0).X + 1, LinePoints(0).Y + 1))
                        End If
                        Gr.DrawLines(pen, LinePoints.ToArray)
                        LinePoints.Clear()
                    End If
                Else

                    LinePoints.Add(New System.Drawing.Point(NzInt(ArrCoord(0), 0), NzInt(ArrCoord(1), 0)))

                End If
            Next Pt
            End Using

            Return Bm
            End Using

        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "")
        End Try
    End Function

    Public Sub ProgramUpdate()
        Try
            Logger.Log("Enter")

            '* Update program.
            Dim UpdateUrl As String = Url(eHost.DL, "dl/")
            Dim Updater As String = "updater.exe"

            Dim PN As String _
                = ApplicationProductName.
                    Replace(" ", "").
                    ToLower.
                    Replace("_test", "")

            Dim UpdaterDir As String = System.IO.Path.Combine(ApplicationDirectoryPath, "Updater")
            If Not System.IO.Directory.Exists(UpdaterDir) Then System.IO.Directory.CreateDirectory(UpdaterDir)

            xWeb.DownloadFile(UpdateUrl & Updater, System.IO.Path.Combine(UpdaterDir, Updater), 120000, "", False)
            Process.Start(System.IO.Path.Combine(UpdaterDir, Updater), PN)

            Environment.Exit(0)

        Catch ex As Exception
            Logger.LogException_MsgBox(ex, "")
        Finally
            Logger.Log("Exit")
        End Try
    End Sub

    Public Function UpdateAvailable(ProgramName As String) As Boolean
        Try

            If MyLatestDotNetVersion.IsNullOrWhiteSpace Then MyLatestDotNetVersion = GetLatestDotNetVersion()

            Dim OnlineVersion = New ProgramVersion(GetApplicationLatestStableVersion(ProgramName) & "_x86_" & MyLatestDotNetVersion)
            Dim InstalledVersion = New ProgramVersion(ApplicationVersion() & "_x86_" & MyLatestDotNetVersion)

            Return OnlineVersion > InstalledVersion

        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function GetApplicationLatestStableVersion(ProgramName As String) As String
        Try
            If MyLatestStableVersion <> "" Then Return MyLatestStableVersion

            Return GetVersions(ProgramName.ToLower) _
            .OrderByDescending(Of String)(Function(V) V.VersionNumber, VersionComparer.Comparer) _
            .FirstOrDefault.VersionNumber

        Catch ex As Exception
            Return ""
        End Try
    End Function

    Private Function GetVersions(ProgramName As String) As IEnumerable(Of ProgramVersion)
        Dim ProgramVersions As New HashSet(Of ProgramVersion)
        Try
            Logger.Log("Enter")

            Logger.Log("Software name: " & ProgramName)

            If MyLatestDotNetVersion.IsNullOrWhiteSpace Then MyLatestDotNetVersion = GetLatestDotNetVersion()

            Dim Data = New NameValueCollection
            Using WC As New xWeb.xWebClient(12000)
                Dim SD As String() = WC.UploadString(Url(MyHost, $"versions/{ProgramName}"), "POST", "").Split(",")
                For Each SV In SD
                    Dim PV = New ProgramVersion(SV)
                    If PV.FriendlyReleaseType.Equals("Stable", StringComparison.OrdinalIgnoreCase) _
                    AndAlso PV.OsVersion.Equals("x86", StringComparison.OrdinalIgnoreCase) _
                    AndAlso PV.DotNetVersion.Equals(MyLatestDotNetVersion, StringComparison.OrdinalIgnoreCase) _
                    Then
                        ProgramVersions.Add(PV)
                    End If
                Next
            End Using

            Return ProgramVersions

        Catch ex As Exception
            Logger.LogException_LogOnly(ex, "")
            Return New List(Of ProgramVersion)
        Finally
            Logger.Log("Exit")
        End Try
    End Function

    Public Sub SaveSignature(Response As Transaction.Response, DestinationFolder As String)
        Try
            Logger.Log("Enter")

            If Response.xSignature <> "" Then

                If DestinationFolder <> "" Then

                    If Not System.IO.Directory.Exists(DestinationFolder) Then System.IO.Directory.CreateDirectory(DestinationFolder)

                    Response.xSignature_Save(System.IO.Path.Combine(DestinationFolder, Response.xRefNum & ".jpg"))

                End If

            End If

        Catch ex As Exception
            Logger.LogException_LogOnly(ex, "")
        Finally
            Logger.Log("Exit")
        End Try
    End Sub

    Public Function solvodexDropDownBoxEx(Prompt As String, ComboBoxValues As String(), ShowCheckBox As Boolean, Optional SelectText As String = "Select", Optional CheckBoxText As String = "", Optional Title As String = "", Optional DefaultSelectedValue As String = "", Optional FormHeight As Int32 = 150, Optional LabelHeight As Int32 = 15, Optional TopMost As Boolean = False, Optional ShowMaximizeBox As Boolean = True, Optional ShowInTaskbar As Boolean = False, Optional FormWidth As Int32 = 310) As String

        If IsWebsite Then Throw New Exception("Drop Down Box Prompt: " & Prompt)

        Dim MyFormDropDownBox As New frmDropDownBox(TopMost, ShowMaximizeBox, ShowInTaskbar)
        MyFormDropDownBox.ShowDialog(Prompt, ComboBoxValues, ShowCheckBox, SelectText, CheckBoxText, Title, DefaultSelectedValue, FormHeight, LabelHeight, FormWidth)
        Return MyFormDropDownBox.ReturnValue

    End Function
    Public Function solvodexDropDownBoxEx(Prompt As String, ComboBoxKeyValuePairs As solvodexDictionary, ShowCheckBox As Boolean, Optional SelectText As String = "Select", Optional CheckBoxText As String = "", Optional Title As String = "", Optional DefaultSelectedValue As String = "", Optional FormHeight As Int32 = 150, Optional LabelHeight As Int32 = 15, Optional TopMost As Boolean = False, Optional FormWidth As Int32 = 310) As String

        Dim Value As String = ""

        CType(ComboBoxKeyValuePairs, Dictionary(Of String, String)).TryGetValue(solvodexDropDownBoxEx(Prompt, ComboBoxKeyValuePairs.Keys.ToArray, ShowCheckBox, SelectText, CheckBoxText, Title, DefaultSelectedValue, FormHeight, LabelHeight, TopMost, True, False, FormWidth), Value)

        Return Nz(Value, "")

    End Function

    Public Function solvodexDropDownBoxEx_DefaultValue(Prompt As String, URLEncodedData As String, ShowCheckBox As Boolean, Optional SelectText As String = "Select", Optional CheckBoxText As String = "", Optional Title As String = "", Optional DefaultSelectedValue As String = "", Optional FormHeight As Int32 = 150, Optional LabelHeight As Int32 = 15, Optional TopMost As Boolean = False, Optional ShowInactive_Test As Boolean = False, Optional ErrorMessage_NoData As String = "Missing Data: {0}") As String

        '* Parameter.
        If URLEncodedData = "" Then
            Throw New Exception(F(ErrorMessage_NoData, Prompt.Replace(":", "").Trim))
        ElseIf Not (URLEncodedData.Contains("=")) Then
            URLEncodedData = "Primary=" & URLEncodedData
        End If

        '* Data source.
        Dim solvodexDictionary_Devices As New solvodexDictionary(URLEncodedData)
        Dim DropDownCount As Int32 = solvodexDictionary_Devices.Count
        If DropDownCount = 1 Then
            Return solvodexDictionary_Devices.FirstOrDefault.Value
        Else
            Return solvodexDropDownBoxEx(Prompt, solvodexDictionary_Devices, ShowCheckBox, SelectText, CheckBoxText, Title, DefaultSelectedValue, FormHeight, LabelHeight, TopMost)
        End If

    End Function

    Public Function solvodexInputBoxNumeric(Prompt As String, Optional Title As String = "", Optional DefaultResponse As String = "", Optional ShowInvalidNumberMsgBox As Boolean = True) As Int32

        '* Input validation.
        Dim InputData As String = solvodexInputBox(Prompt, Title, DefaultResponse, False)
        If InputData = "" Then Return 0
        If Not IsNumeric_0to9(InputData) Then
            If ShowInvalidNumberMsgBox Then Logger.MsgBox("Invalid Number.")
            Return Nothing
        End If

        Try
            Return CInt(InputData)
        Catch ex As Exception
            If ShowInvalidNumberMsgBox Then Logger.MsgBox("Invalid Number.")
            Return Nothing
        End Try
    End Function
    Public Function solvodexInputBoxDecimal(Prompt As String, Optional Title As String = "", Optional DefaultResponse As String = "", Optional MinAmount As Decimal = Nothing, Optional MaxAmount As Decimal = Nothing) As Decimal
        Try
            Logger.Log("Enter")

            Dim ErrorMsg As String = ""

            Do
                Try
                    Dim Ans As String _
                        = solvodexFormInputBox(ToJoin(New String() {ErrorMsg, Prompt}, vbCrLf), Title, DefaultResponse, 360, True, False)

                    If Ans = "" Then Return Nothing

                    Dim NewValue As Decimal
                    If Not Decimal.TryParse(Ans, NewValue) Then Throw New Exception("Invalid Decimal")

                    '* Return only if the range is not
                    '   specified.
                    If MinAmount = Nothing AndAlso MaxAmount = Nothing Then Return NewValue

                    If NewValue < MinAmount Then
                        Throw New Exception(F("Invalid Amount (Minimum: {0})", MinAmount))
                    End If


                    If MaxAmount <> Nothing AndAlso NewValue > MaxAmount Then
                        Throw New Exception(F("Invalid Amount (Maximum: {0})", MaxAmount))
                    End If

                    Return NewValue

                Catch ex As Exception
                    Logger.LogException_LogOnly(ex, "")
                    ErrorMsg = ex.Message
                End Try
            Loop

        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "")
        Finally
            Logger.Log("Exit")
        End Try
    End Function
    Public Function solvodexInputBox(Prompt As String, Optional Title As String = "", Optional DefaultResponse As String = "", Optional InputRequired_ThrowException As Boolean = False) As String
        Try
            Logger.Log("Enter")

            If IsWebsite Then Throw New Exception("Input Box Prompt: " & Prompt)

            Dim ReturnValue As String = solvodexFormInputBox(Prompt, Nz(Title, ApplicationTitle), DefaultResponse, 360, False, False)
            If InputRequired_ThrowException AndAlso ReturnValue = "" Then Throw New Exception_Info("Input Required")
            Return ReturnValue

        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "")
        Finally
            Logger.Log("Exit")
        End Try
    End Function

    Public Function GetDailyUniqueID() As String

        '* Time portion.
        Dim T1 As String
        SyncLock MyDailyIDLock
            T1 = (NowLambda().Subtract(TodayLambda()).TotalSeconds * 10).ToString("000000")
            Do While T1 = MyLastDailyT1
                Thread.Sleep(10)
                T1 = (NowLambda().Subtract(TodayLambda()).TotalSeconds * 10).ToString("000000")
            Loop
            MyLastDailyT1 = T1
        End SyncLock
        Dim T2 As String = xRight(Thread.CurrentThread.ManagedThreadId.ToString, 1)

        Return T1 & T2

    End Function

    Public Function GetDailyUniqueID(Service As String, Length As Int32, URL As String) As String
        Try
            Logger.Log("Enter")
            Dim Counter As Int32
            For Counter = 1 To 2
                Dim Result As String = GetServiceUniqueID(F("{0}_{1}", Service, NowLambda.ToString("yyyyMMdd")), URL)
                Logger.Log("Result: " & Result)
                Dim ID As Int64
                If Not Int64.TryParse(xRight(Result, Length), ID) Then Throw New Exception("Unable to obtain ID (1)")
                Logger.Log("ID: " & ID)
                If ID <> 0 Then
                    Return ID.ToString.PadLeft(Length, "0")
                End If
            Next
            Throw New Exception("Unable to obtain ID (2)")
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "")
        Finally
            Logger.Log("Exit")
        End Try
    End Function
    Public Function GetServiceUniqueID(Service As String, Length As Int32, URL As String) As String
        Try
            Logger.Log("Enter")
            Dim Counter As Int32
            For Counter = 1 To 2
                Dim Result As String = GetServiceUniqueID(Service, URL)
                Logger.Log("Result: " & Result)
                Dim ID As Int64
                If Not Int64.TryParse(xRight(Result, Length), ID) Then Throw New Exception("Unable to obtain ID (1)")
                Logger.Log("ID: " & ID)
                If ID <> 0 Then Return ID.ToString.PadLeft(Length, "0")
            Next
            Throw New Exception("Unable to obtain ID (2)")
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "")
        Finally
            Logger.Log("Exit")
        End Try
    End Function
    Private Function GetServiceUniqueID(Service As String, URL As String) As String
        Try
            Logger.Log("Enter")
            Return xWeb.UploadString(URL, New solvodexDictionary("Service", Service).ToJSON, "text/plain", 60000, False, "", False)
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "")
        Finally
            Logger.Log("Exit")
        End Try
    End Function

    Public Function GetLocalCredential(Prompt As String, Root As String, DataFile As String, SaltFile As String, Phrase As String) As String
        Try
            Logger.Log("Enter")

            If Not System.IO.Directory.Exists(Root) Then System.IO.Directory.CreateDirectory(Root)

            Dim DataFPN As String = System.IO.Path.Combine(Root, DataFile)
            Dim SaltFPN As String = System.IO.Path.Combine(Root, SaltFile)

            '*  Salt.
            If Not FileExists(SaltFPN) Then System.IO.File.WriteAllText(SaltFPN, RandomString(20, True))
            Dim Salt As String = System.IO.File.ReadAllText(SaltFPN)

            '* Build a phrase that includes the salt, the computer name and the user name.
            If Not Phrase.Contains("{0}") Then Phrase &= "{0}"
            If Not Phrase.Contains("{1}") Then Phrase &= "{1}"
            If Not Phrase.Contains("{2}") Then Phrase &= "{2}"

            Dim Passphrase As String = F(Phrase, Salt, ComputerName, Username)

            If Not FileExists(DataFPN) Then
                Dim TempFPN As String = System.IO.Path.Combine(System.IO.Path.GetTempPath, "temp.log")

                Dim EncryptMe As String = ""
                If FileExists(TempFPN) Then

                    EncryptMe = System.IO.File.ReadAllText(TempFPN)

                    System.IO.File.WriteAllText(TempFPN, RandomString(500, True))
                    System.IO.File.WriteAllText(TempFPN, RandomString(500, True))
                    System.IO.File.WriteAllText(TempFPN, RandomString(500, True))
                    DeleteFile(TempFPN)

                Else
                    Throw New Exception("Local Credential Required")
                End If

                If EncryptMe = "" Then Throw New Exception("Invalid Input")

                System.IO.File.WriteAllText(DataFPN, modEncryption.Encrypt_AES256(EncryptMe, Passphrase))

            End If

            Return modEncryption.Decrypt_AES256(System.IO.File.ReadAllText(DataFPN), Passphrase)

        Catch ex As Exception
            Logger.Log(Prompt)
            Throw Logger.LogException_LogOnly(ex, "")
        Finally
            Logger.Log("Exit")
        End Try
    End Function

    Public Function GetSummaryTableHtml_GrayTheme(DT As DataTable, Optional TableHeaderText As String = "Summary", Optional MoneyFields As String() = Nothing, Optional ColumnList As String() = Nothing, Optional ShowColumnList As Boolean = False, Optional TableWidth As String = "") As String
        Return GetSummaryTableHtml_GrayTheme(DT.DefaultView, TableHeaderText, MoneyFields, ColumnList, ShowColumnList, TableWidth)
    End Function
    Public Function GetSummaryTableHtml_GrayTheme(DV As DataView, Optional TableHeaderText As String = "Summary", Optional MoneyFields As String() = Nothing, Optional ColumnList As String() = Nothing, Optional ShowColumnList As Boolean = False, Optional TableWidth As String = "") As String
        Return solvodexCoreF.DataViewToHTML(DV, ColumnList, ShowColumnList, MoneyFields, TableWidth, "", "", TableHeaderText, "solid 3px Silver", "left", "Gray", "Silver", "", "", True, "", "5", False)
    End Function

    Public Function GetTableHtml_GrayTheme(DT As DataTable, Optional MoneyFields As String() = Nothing) As String
        Return GetTableHtml_GrayTheme(DT.DefaultView, MoneyFields)
    End Function
    Public Function GetTableHtml_GrayTheme(DV As DataView, Optional MoneyFields As String() = Nothing) As String
        Return solvodexCoreF.DataViewToHTML(DV, Nothing, False, MoneyFields, "", "", "", "", "solid 3px Silver", "left", "Gray", "Silver", "", "", True, "", "5", False)
    End Function

    Public Function DataTableToHTML(DT As DataTable, Optional ColumnList As String() = Nothing,
                                    Optional ShowColumnList As Boolean = False,
                                    Optional MoneyFields As String() = Nothing,
                                    Optional TableWidth As String = "", Optional FontFamily As String = "", Optional FontColor As String = "", Optional TableHeaderText As String = "",
                                    Optional BorderStyle As String = "",
                                    Optional AlignTable As String = "Left",
                                    Optional TableHeaderColor As String = "",
                                    Optional FirstRowColor As String = "",
                                    Optional AdditionalTableStyles As String = "",
                                    Optional AdditionalTableFormatting As String = "",
                                    Optional IncludeColumnNames As Boolean = True,
                                    Optional FontSize As String = "",
                                    Optional CellPadding As String = "5",
                                    Optional FirstColumnBold As Boolean = False,
                                    Optional FirstColumnNoWrap As Boolean = True) As String
        Return DataViewToHTML(DT.DefaultView, ColumnList, ShowColumnList, MoneyFields, TableWidth, FontFamily, FontColor, TableHeaderText, BorderStyle, AlignTable, TableHeaderColor, FirstRowColor, AdditionalTableStyles, AdditionalTableFormatting, IncludeColumnNames, FontSize, CellPadding, FirstColumnBold, FirstColumnNoWrap)
    End Function

    '* Create a table from a data view.
    Public Function DataViewToHTML(DV As DataView, Optional ColumnList As String() = Nothing,
                                    Optional ShowColumnList As Boolean = False,
                                    Optional MoneyFields As String() = Nothing,
                                    Optional TableWidth As String = "", Optional FontFamily As String = "", Optional FontColor As String = "", Optional TableHeaderText As String = "",
                                    Optional BorderStyle As String = "",
                                    Optional AlignTable As String = "Left",
                                    Optional TableHeaderColor As String = "",
                                    Optional FirstRowColor As String = "",
                                    Optional AdditionalTableStyles As String = "",
                                    Optional AdditionalTableFormatting As String = "",
                                    Optional IncludeColumnNames As Boolean = True,
                                    Optional FontSize As String = "",
                                    Optional CellPadding As String = "5",
                                    Optional FirstColumnBold As Boolean = False,
                                    Optional FirstColumnNoWrap As Boolean = True) As String

        Dim sb As New System.Text.StringBuilder

        sb.AppendFormat(F("<div align={0}{1}{0}>", Chr(34), AlignTable))

        sb.AppendFormat(F("<table {1} cellpadding={0}{8}{0} cellspacing={0}0{0} " &
                          "style={0}border: {4}; font-size: {7}; {2} {3} {5}{0} {6}>",
                          Chr(34),
                          If(TableWidth <> "", F("width={0}{1}{0}", Chr(34), TableWidth), ""),
                          If(FontFamily <> "", F("font-family: {0};", FontFamily), ""),
                          If(FontColor <> "", F("color: {0};", FontColor), ""),
                          If(BorderStyle <> "", BorderStyle, "solid 1px Silver"),
                          AdditionalTableStyles, AdditionalTableFormatting,
                          If(FontSize <> "", FontSize, "x-small"),
                          CellPadding))

        Dim CellStyle As String = F("style={0}white-space:nowrap;{0}", Chr(34))

        If TableHeaderText <> "" Then
            sb.Append(F("<tr align={0}left{0} valign={0}top{0} {1}>" &
            "<th colspan={0}{2}{0}>{3}</th></tr>",
            Chr(34),
            If(TableHeaderColor <> "", F("style={0}background-color:{1}{0}", Chr(34), TableHeaderColor), ""),
            DV.Table.Columns.Count,
            TableHeaderText))
        End If

        If IncludeColumnNames Then
            sb.Append(F("<tr align={0}left{0} valign={0}top{0} " &
            "{1}" &
            ">",
            Chr(34),
            If(FirstRowColor <> "", F("style={0}background-color:{1}{0}", Chr(34), FirstRowColor), "")
            ))

            '* Header.
            For Each C As DataColumn In DV.Table.Columns
                If ColumnList Is Nothing OrElse ColumnList.Contains(C.ColumnName) = ShowColumnList Then
                    sb.Append(F("<td {0}><b>{1}</b></td>",
                    If(FirstColumnNoWrap AndAlso C Is DV.Table.Columns(0), CellStyle, ""),
                    C.ColumnName))
                End If
            Next
            sb.Append("</tr>")
        End If


        For Each R As DataRowView In DV
            sb.Append(F("<tr align={0}left{0} valign={0}top{0}>", Chr(34)))
            For Each C As DataColumn In DV.Table.Columns
                If ColumnList Is Nothing OrElse ColumnList.Contains(C.ColumnName) = ShowColumnList Then
                    Dim FormattedField As String
                    If MoneyFields IsNot Nothing AndAlso
                    MoneyFields.Contains(C.ColumnName) AndAlso
                    Nz(R(C.ColumnName), "") <> "" Then
                        FormattedField = FormatCurrency(Nz(R(C.ColumnName), ""))
                    Else
                        FormattedField = Nz(R(C.ColumnName), "")
                    End If
                    If FirstColumnBold AndAlso C Is DV.Table.Columns(0) Then FormattedField = F("<b>{0}</b>", FormattedField)
                    sb.Append(F("<td {0}>{1}</td>",
                    If(FirstColumnNoWrap AndAlso C Is DV.Table.Columns(0), CellStyle, ""),
                    FormattedField))
                End If
            Next
            sb.Append("</tr>")
        Next

        sb.Append("</table>")
        sb.Append("</div>")

        Return sb.ToString

    End Function

    Public Class SettingsBase
        Implements IymwDictionary    'Note: Implementing this for the 'get' values.

        Public Property AdditionalParameters As New solvodexDictionary Implements IymwDictionary.AdditionalParameters

        Public Property ListType As solvodexDictionary.EnumListTypes = solvodexDictionary.EnumListTypes.Unknown Implements IymwDictionary.ListType
        Public Property AvailableSettings As New HashSet(Of String)

        Public xKey As String = ""
        Public PrinterName As String = ""
        Public PrinterName2 As String = ""
        Public PrinterName_Reporting As String = ""
        Public DeviceName As String = ""
        Public DeviceComPort As String = ""
        Public DeviceBaud As String = ""
        Public DeviceParity As String = ""
        Public DeviceDataBits As String = ""
        Public DeviceIP As String = ""
        Public DevicePort As String = ""
        Public DevicePassword As String = ""

        Public Signature_Message2 As String = ""
        Public Signature_Message3 As String = ""
        Public Signature_Message4 As String = ""
        Public Signature_Message5 As String = ""

        Public EnableDeviceSwipe As Boolean
        Public Custom01Alias As String = ""
        Public Custom02Alias As String = ""

        Public ReceiptFormat As String = ""

        Public ShowMenuOther As Boolean = False
        Public ShowMenuOther_Save As Boolean = False
        Public ShowMenuOther_AuthOnly As Boolean = False
        Public ShowMenuOther_PostAuth As Boolean = False
        Public ShowMenuOther_BatchUpload As Boolean = False
        Public ShowMenuOther_BatchUpload_Check As Boolean = False
        Public ShowMenuOther_BatchUpload_CC As Boolean = False
        Public ShowMenuOther_BatchUpload_SFTP As Boolean = False
        Public ShowMenuOther_PC_BatchUpload As Boolean = False

        Public ShowMenuSettings As Boolean = True
        Public ShowMenuSettings_CustomerReceipt As Boolean = True
        Public ShowMenuSettings_MerchantReceipt As Boolean = True
        Public ShowMenuSettings_CustomerReceipt_ChangePrinter As Boolean = True
        Public ShowMenuSettings_MerchantReceipt_ChangePrinter As Boolean = True
        Public ShowMenuSettings_CustomerReceipt_TurnOnOff As Boolean = True
        Public ShowMenuSettings_MerchantReceipt_TurnOnOff As Boolean = True
        Public BatchUpload_CC_Internal As Boolean = False

        Public ShowMenuSupport As Boolean = True
        Public ShowMenuSupport_Void As Boolean = False
        Public ShowMenuGift As Boolean = False
        Public ShowMenuSearch As Boolean = True

        Public PromptForDebit As Boolean = False
        Public GiftRewardExp As Boolean = False

        Public RequireSignature As Boolean = False
        Public EnableDeviceSignature_MinAmount As Decimal = Nothing
        Public RequireSignatureKeyed As Boolean = True
        Public RequireAVS As Boolean = True
        Public RequireCVV As Boolean = True
        Public RequireAVS_Zip As Boolean = False

        Public Debug As Boolean = False

        Public MID As String = ""
        Public FSA As Boolean = False
        Public SslLibrary As String = ""
        Public Merchant_DBA As String = ""
        Public Merchant_Phone As String = ""
        Public AllowDuplicate As Boolean = False

        Public ExitFormIfApproved As Boolean = False
        Public ExitFormIfNotApproved As Boolean = False
        Public ExitFormOnDeviceError As Boolean = False

        Public EnableKeyedEntry As Boolean = True
        Public EnableStoredAccount As Boolean = False
        Public EnableSilentMode As Boolean = False
        Public EnableMultipleKeys As Boolean = False
        Public EnableWelcomeScreen As Boolean = True
        Public EnableServiceFee As Boolean = False
        Public StoredAccount_Message As String = "Use {0} (ALT + &S)"
        Public RequireLastFourVerification As Boolean = False

        Public Receipt_Merchant_Disabled As Boolean = False
        Public Receipt_Customer_Disabled As Boolean = False
        Public Receipt_AuthOnly_Disabled As Boolean = False

        Public Logger_Path As String = ""

        Public PC_BatchUpload As String = ""

        Public FormHeight As Int32 = 0
        Public FormWidth As Int32 = 0
        Public FormTimeout As Int32 = 0
        Public HideAdditionalInfo As Boolean = False

        Public ShowMenu As Boolean = True
        Public ShowMenuDebit As Boolean = False
        Public ShowMenuAllowDuplicate As Boolean = True

        Public ShowMenuInstallments As Boolean = False
        Public ShowKeyPad As Boolean = False

        Public ShowCenterScreen As Boolean = False

        Public RecognizeEBT As Boolean

        Public RequireSignatureDebit As Boolean = False
        Public RequireSignatureGift As Boolean = True

        Public RequireReportingPIN As Boolean = False

        Public CorpName As String = ""
        Public CorpNumber As String = ""

        Public ShowGiftMenu As Boolean = False

        Public SourceKey As String = ""

        Public Sub Load(FileName As String)
            Try
                Logger.Log("Enter")

                '* Read settings.
                Dim DV As New DataView(CSVToDataTable(FileName, False, True))

                '* No data found, throw exeption.
                If DV.Count = 0 Then Throw New Exception("Settings: No data found")

                Dim MyDictionary As New solvodexDictionary(DV, "Key", "Value")

                MyDictionary.ToClass(Of SettingsBase)(Me)

                '* Load Logger.
                If Logger_Path <> "" Then Logger = New solvodexLogger(System.IO.Path.Combine({Logger_Path, "${shortdate}.log"}), Nothing, Nothing, Nothing)

                xKey = Nz(SourceKey, xKey)

                Merchant_DBA = Nz(Merchant_DBA, CorpName)
                Merchant_Phone = Nz(Merchant_Phone, CorpNumber)

                ShowMenuGift = ShowMenuGift Or ShowGiftMenu

            Catch ex As Exception
                Throw Logger.LogException_LogOnly(ex, "")
            Finally
                Logger.Log("Exit")
            End Try
        End Sub

        Public Sub Save(FilePath As String, Optional RemoveDefaultValues As Boolean = True)
            Try
                Logger.Log("Enter")
                System.IO.File.WriteAllLines(FilePath, New String() {"Key,Value"})
                System.IO.File.AppendAllLines(FilePath, ToList(RemoveDefaultValues))
            Catch ex As Exception
                Throw Logger.LogException_LogOnly(ex, "")
            Finally
                Logger.Log("Exit")
            End Try
        End Sub

        Public Sub Update(Filepath As String, Optional RemoveDefaultValues As Boolean = True)
            Try
                Logger.Log("Enter")

                Dim SettingLines As String() = System.IO.File.ReadAllLines(Filepath)
                For I As Int32 = 1 To SettingLines.Length - 1
                    AvailableSettings.Add(SettingLines(I).Split(",")(0))
                Next

                Save(Filepath, RemoveDefaultValues)
            Catch ex As Exception
                Throw Logger.LogException_LogOnly(ex, "")
            Finally
                Logger.Log("Exit")
            End Try
        End Sub

        Public Function ToList(Optional RemoveDefaultValues As Boolean = False, Optional Delimiter As String = ",") As List(Of String)
            Try
                Logger.Log("Enter")

                Dim ReturnList = New List(Of String)

                Dim MyDictionary As solvodexDictionary _
                         = If(RemoveDefaultValues,
                              FilterDefaultValues,
                              solvodexExtensions.ToDictionary(Me))

                ReturnList.AddRange(MyDictionary.Select(Function(x) x.Key & Delimiter & x.Value))

                ReturnList.AddRange(AdditionalParameters.Select(Function(x) x.Key & Delimiter & x.Value))

                Return ReturnList


            Catch ex As Exception
                Throw Logger.LogException_LogOnly(ex, "")
            Finally
                Logger.Log("Exit")
            End Try
        End Function

        Public Function FilterDefaultValues() As solvodexDictionary
            Try
                Logger.Log("Enter")

                Dim ReturnValue = New solvodexDictionary

                '* Load default values into object.
                Dim MyObjDefault = Activator.CreateInstance(Me.GetType())

                For Each Field As System.Reflection.FieldInfo In Me.GetType().GetFields()
                    If AvailableSettings.Contains(Field.Name) OrElse Nz(Field.GetValue(Me), "") <> Nz(Field.GetValue(MyObjDefault), "") Then
                        ReturnValue.Add(Field.Name, Nz(Field.GetValue(Me), ""))
                    End If
                Next

                Return ReturnValue

            Catch ex As Exception
                Throw Logger.LogException_LogOnly(ex, "")
            Finally
                Logger.Log("Exit")
            End Try
        End Function

        Public Function ToClass(Destination As SettingsBase) As SettingsBase
            solvodexExtensions.ToClass(Me, Destination, False)
            AdditionalParameters.ToClass(Destination)
            Return Destination
        End Function

        Public Sub GetGatewayURL()

        End Sub

    End Class
    Public Class SettingsBaseV2
        Implements IymwDictionary    'Note: Implementing this for the 'get' values.

        Public Property AdditionalParameters As New solvodexDictionary Implements IymwDictionary.AdditionalParameters

        Public Property ListType As solvodexDictionary.EnumListTypes = solvodexDictionary.EnumListTypes.Unknown Implements IymwDictionary.ListType

    End Class

End Module
