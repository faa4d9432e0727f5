' Builds gateway endpoint addresses from a host selector and a route. It also turns exceptions
' into result dictionaries, recovers the outcome of a transaction whose request failed to connect,
' copies line items into numbered request parameters, converts AVS result codes, and packs a
' platform number into batch numbers. Every Url* helper goes through Url, which picks a base
' address for each eHost and may switch to an alternate address when TLS 1.2 cannot be configured
' on a v4.0 framework. Option Compare Text makes the string = and Select Case comparisons here
' case-insensitive, so "DAILY" or "yyy" match their lower- or upper-case cases.
Option Compare Text

#Region " Imports "

Imports System.Web
Imports System.IO
Imports System.Threading.Thread
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.NetworkInformation
Imports System.Security
Imports System.Data.SqlClient
Imports System.Net.Sockets

#End Region

Namespace xCore.xGateway
	Public Module modGateway


            ''' <summary>
            ''' Each base address ends in a slash, so Url appends a route directly. The OB constants
            ''' are the alternates that Url returns on a v4.0 framework when TryConfigureTls12
            ''' reports failure.
            ''' </summary>
            Private Const xGatewayURL_X1 As String = "https://x1.belvilix.com/"

            Private Const xGatewayURL_X2 As String = "https://x2.belvilix.com/"

            Private Const xGatewayURL_B1 As String = "https://b1.belvilix.com/"

            Private Const xGatewayURL_X1_GB As String = "https://x1.gatewaybackup.com/"

            Private Const xGatewayURL_B1_GB As String = "https://b1.gatewaybackup.com/"

            Private Const xGatewayURL_X1_CB As String = "https://x1.belvilixbackup.com/"

            Private Const xGatewayURL_B1_CB As String = "https://b1.belvilixbackup.com/"

            Private Const xGatewayURL_W8 As String = "https://w8.belvilix.com/"

            Private Const xGatewayURL_LB1 As String = "https://lb1.belvilix.com/"

            Private Const xGatewayURL_STG1 As String = "https://stg1.belvilix.com/"

            Private Const xGatewayURL_E2 As String = "https://e2.belvilix.com/"

            Private Const xGatewayURL_W2 As String = "https://w2.belvilix.com/"

            Private Const xGatewayURL_W2S As String = "https://w2s.belvilix.com/"

            Private Const xGatewayURL_API As String = "https://api.belvilix.com/"

            Private Const xGatewayURL_DEV_API As String = "https://devapi.belvilix.com/"

            Private Const xGatewayURL_TST_API As String = "https://tstapi.belvilix.com/"

            Private Const xGatewayURL_CDN As String = "https://cdn.belvilix.com/"

            Private Const xGatewayURL_DEV_CDN As String = "https://devcdn.belvilix.com/"

            Private Const xGatewayURL_TST_CDN As String = "https://tstcdn.belvilix.com/"

            Private Const xGatewayURL_OB_CDN As String = "http://ob-cdn.belvilix.com/"

            Private Const xGatewayURL_OB1_59443 As String = "https://ob1.belvilix.com:59443/"

            Private Const xGatewayURL_OB2_59443 As String = "https://ob2.belvilix.com:59443/"

            Private Const xGatewayURL_STG1_59433 As String = "https://stg1.belvilix.com:59433/"

        Private Const xGatewayURL_X1_60443 As String = "https://x1.belvilix.com:60443/"

        Private Const xGatewayURL_X1_61443 As String = "https://x1.belvilix.com:61443/"

        Private Const xGatewayURL_X1_62443 As String = "https://x1.belvilix.com:62443/"

        Private Const xGatewayURL_STG1_60443 As String = "https://stg1.belvilix.com:60443/"

        Private Const xGatewayURL_STG1_61443 As String = "https://stg1.belvilix.com:61443/"

        ''' <summary>
        ''' These status words appear in response dictionaries; ExceptionResponse uses the Declined
        ''' and Error ones.
        ''' </summary>
        Public Const xStatus_Approved As String = "Approved"
		Public Const xStatus_Declined As String = "Declined"
		Public Const xStatus_Error As String = "Error"
		Public Const xStatus_Success As String = "Success"
        Public Const xStatus_InProgress As String = "InProgress"

        Public Const EncryptedNeo2 As String = "|EncryptedNEO2"

        ''' <summary>
        ''' Builds an xResult/xStatus/xError dictionary from an exception, so callers can report a
        ''' failure in the same shape as a gateway reply. A Nothing argument makes ex.GetType()
        ''' throw; that exception is logged and rethrown.
        ''' </summary>
        Public Function ExceptionResponse(ByVal ex As Exception) As solvodexDictionary
			Try
				Logger.Log("Enter")

				Dim oResponse As New solvodexDictionary()

				' This is an exact type match, so a class derived from Exception_Declined falls
				' into the Error branch with result "E".
				If ex.GetType() Is GetType(Exception_Declined) Then
					oResponse.Add("xResult", "D")
					oResponse.Add("xStatus", xStatus_Declined)
				Else
					oResponse.Add("xResult", "E")
					oResponse.Add("xStatus", xStatus_Error)
				End If

				oResponse.Add("xError", ex.Message)
				Return oResponse
			Catch exc As Exception
				Throw Logger.LogException_LogOnly(exc, "")
			Finally
				Logger.Log("Exit")
			End Try
		End Function

		''' <summary>
		''' Throwing this type, rather than a plain Exception, is what makes ExceptionResponse
		''' report "D"/Declined instead of "E"/Error.
		''' </summary>
		Public Class Exception_Declined
			Inherits Exception
			Public Sub New(ByVal message As String)
				MyBase.New(message)
			End Sub
		End Class

		Public Function UrlPax(ByVal webServer As eHost, ByVal urlType As String) As String
			Return Url(webServer, F("ws/transact.asmx/{0}", urlType))
		End Function

		Public Function UrlSps(ByVal webServer As eHost, ByVal urlType As String) As String
			Return Url(webServer, F("sps.apl/{0}", urlType))
		End Function

		Public Function UrlConverge(ByVal webServer As eHost, ByVal urlType As String) As String
			Return Url(webServer, F("virtualmerchant/{0}", urlType))
		End Function

		Public Function UrlGate(ByVal webServer As eHost) As String
			Return Url(webServer, "gate")
		End Function

		Public Function UrlRl(ByVal webServer As eHost) As String
			Return Url(webServer, "rl")
		End Function

		Public Function URL_Authorize(ByVal WebServer As eHost) As String
			Return Url(WebServer, "authorize")
		End Function
		Public Function UrlGateway(ByVal webServer As eHost) As String
			Return Url(webServer, "gateway")
		End Function

		''' <summary>
		''' Ignores both the host and DataEnvironment: every path returns the OB1 port-59443 address
		''' followed by "gateway".
		''' </summary>
		Public Function UrlGatewayTls1() As String
				Select Case DataEnvironment
					Case Else
                    Return xGatewayURL_OB1_59443 + "gateway"
            End Select
		End Function



		Public Function UrlSettle(ByVal webServer As eHost) As String
			Return Url(webServer, "settle")
		End Function

		Public Function UrlGatewayAdmin(ByVal webServer As eHost) As String
			Return Url(webServer, "gatewaya")
		End Function

		Public Function UrlAdminTest(ByVal webServer As eHost) As String
			Return Url(webServer, "admintest")
		End Function

		Public Function UrlEngineAdmin(ByVal webServer As eHost) As String
			Return Url(webServer, "enginea")
		End Function

		Public Function UrlReport(ByVal webServer As eHost) As String
			Return Url(webServer, "report")
		End Function

		Public Function UrlStatus(ByVal webServer As eHost) As String
			Return Url(webServer, "status")
		End Function

		Public Function UrlData(ByVal webServer As eHost) As String
			Return Url(webServer, "data")
		End Function

		Public Function UrlVersion(ByVal webServer As eHost) As String
			Return Url(webServer, "version")
		End Function

		''' <summary>
		''' Only "daily" and "hourlynew" are special; any other interval, including an empty string,
		''' gets the hourly summary route.
		''' </summary>
		Public Function UrlEmailResponsesSummary(ByVal webServer As eHost, ByVal interval As String) As String
			If interval = "daily" Then
				Return Url(webServer, "email/responsesummary/daily")
			ElseIf interval = "hourlynew" Then
				Return Url(webServer, "logdata/enginesummary/60")
			Else
				Return Url(webServer, "email/responsesummary/hourly")
			End If
		End Function

		''' <summary>
		''' Joins a base address to path, with no separator added because every base ends in a
		''' slash. For most public hosts, when Framework() is "v4.0" and TryConfigureTls12 returns
		''' False, an OB alternate base is returned instead.
		''' </summary>
		Public Function Url(ByVal webServer As eHost, ByVal path As String) As String
				Select Case webServer
				Case eHost.X1
					' AndAlso short-circuits, so TryConfigureTls12 is attempted only on a v4.0
					' framework; on other frameworks the primary address is used directly.
					If Framework() = "v4.0" AndAlso Not TryConfigureTls12() Then
                            Return xGatewayURL_OB1_59443 & path
                        Else
                            Return xGatewayURL_X2 & path
                    End If
            Case eHost.X2
                If Framework() = "v4.0" AndAlso Not TryConfigureTls12() Then
                    Return xGatewayURL_OB1_59443 & path
                Else
                    Return xGatewayURL_X2 & path
                End If
            Case eHost.X1_L
                    Return xGatewayURL_X1_61443 & path
                Case eHost.X1_L_STANDBY
                    Return xGatewayURL_X1_62443 & path
                Case eHost.STG1_L
                    Return xGatewayURL_STG1_61443 & path
                Case eHost.B1
					If Framework() = "v4.0" AndAlso Not TryConfigureTls12() Then
						Return xGatewayURL_OB2_59443 & path
					Else
							Return xGatewayURL_B1 & path
					End If
				Case eHost.W5, eHost.W8
					If Framework() = "v4.0" AndAlso Not TryConfigureTls12() Then
						Return xGatewayURL_OB2_59443 & path
					Else
						Return xGatewayURL_W8 & path
					End If

				' On v4.0 the TLS setup is attempted only for its side effect; its result is
				' ignored, and both branches return the same STG1 address.
				Case eHost.STG1
					If Framework() = "v4.0" Then
						TryConfigureTls12()
							Return xGatewayURL_STG1 & path
                        Else
                            Return xGatewayURL_STG1 & path
                        End If
                Case eHost.STG_A
                    If Framework() = "v4.0" Then
                    TryConfigureTls12()
                    Return xGatewayURL_STG1_60443 & path
                Else
                    Return xGatewayURL_STG1_60443 & path
                End If

                Case eHost.E2
					If Framework() = "v4.0" AndAlso Not TryConfigureTls12() Then
						Return xGatewayURL_OB2_59443 & path
					Else
						Return xGatewayURL_E2 & path
					End If

				Case eHost.W2
					If Framework() = "v4.0" AndAlso Not TryConfigureTls12() Then
						Return xGatewayURL_OB1_59443 & path
					Else
						Return xGatewayURL_W2 & path
					End If

				Case eHost.W2S
					If Framework() = "v4.0" AndAlso Not TryConfigureTls12() Then
						Return xGatewayURL_OB1_59443 & path
					Else
						Return xGatewayURL_W2S & path
					End If


					Case eHost.API
					Return xGatewayURL_API & path
				Case eHost.DEV_API
					Return xGatewayURL_DEV_API & path
				Case eHost.TST_API
					Return xGatewayURL_TST_API & path
				Case eHost.CDN, eHost.DL
					If Framework() = "v4.0" AndAlso Not TryConfigureTls12() Then
						Return xGatewayURL_OB_CDN & path
					Else
						Return xGatewayURL_CDN & path
					End If
				Case eHost.DEV_CDN
					Return xGatewayURL_DEV_CDN & path
				Case eHost.TST_CDN
					Return xGatewayURL_TST_CDN & path
                Case eHost.LB1
                    Return xGatewayURL_LB1 & path
                ' With no host, the path is returned unchanged, so a caller can pass a full
                ' address through Url.
                Case eHost.None
                    Return path

                Case eHost.X1_STANDBY
                    Return xGatewayURL_X1_60443 & path

                Case eHost.X1_GB
                    Return xGatewayURL_X1_GB & path

                Case eHost.B1_GB
                    Return xGatewayURL_B1_GB & path

                Case eHost.X1_CB
                    Return xGatewayURL_X1_CB & path

                Case eHost.B1_CB
                    Return xGatewayURL_B1_CB & path


                ' Any eHost value not listed, including a numeric value with no named member, ends
                ' here.
                Case Else
					Throw New Exception("Host type not supported")
			End Select
		End Function

		''' <summary>
		''' Parses a host name into eHost, ignoring case, and defaults to X1 when parsing fails.
		''' Enum.TryParse also accepts numeric strings, so "999" yields eHost value 999, which Url
		''' then rejects with "Host type not supported".
		''' </summary>
		Public Function Host_eHost(ByVal Host As String) As eHost
			Dim eValue As New eHost
			If [Enum].TryParse(Host, True, eValue) = False Then eValue = eHost.X1
			Return eValue
		End Function

		''' <summary>
		''' Guesses whether a string is a Unix time in seconds by comparing its shape with the
		''' current one. It does not check that the value is numeric or that it is close to now.
		''' </summary>
		Public Function IsUNIXTimestamp(ByVal Value As String) As Boolean
			If Value = "" Then Return False

			' Current whole seconds since 1970-01-01 UTC as a string. A candidate counts as a
			' timestamp only if it has the same number of digits and the same first four
			' characters, so values far enough in the past or future to differ in those digits are
			' rejected.
			Dim Compare As String = Nz(NzInt((DateTime.UtcNow - New DateTime(1970, 1, 1, 0, 0, 0, 0)).TotalSeconds, 0), "")

			'29 May 2018 09:09:06
			'UNIX timestamp TotalSeconds           would be '1527611346 (10 digits)

			'4 digits should be enough to detect a Unix timestamp in this code.
			If Value.Length = Compare.Length AndAlso Value.xLeft(4) = Compare.xLeft(4) Then
				Return True
			Else
				Return False
			End If
		End Function

		''' <summary>
		''' Same heuristic as IsUNIXTimestamp, but for DateTime tick counts: equal length and equal
		''' first five characters compared with NowLambda().Ticks.
		''' </summary>
		Public Function IsTick(ByVal Value As String) As Boolean
			If Value = "" Then Return False

			Dim Compare As String = NowLambda().Ticks.ToString

			If Value.Length = Compare.Length AndAlso Value.xLeft(5) = Compare.xLeft(5) Then
				Return True
			Else
				Return False
			End If
		End Function

		'Recovery Logic Version 1
		''' <summary>Tries up to 7 times with increasing delay</summary>
		''' <remarks></remarks>
        Public Function RequestFailedToConnect_Recovery(ByVal Request As Transaction.Request,
                                                           ByVal Response As Transaction.Response,
                                                           ByVal TransactionDate As Date,
                                                           ByVal Host As eHost,
                                                           ByVal UpdateStatus As Action(Of String)) As Transaction.Response
            ' Finds out what happened to a transaction whose request failed to connect by
            ' repeatedly querying the transactions report for its invoice. It returns a response
            ' rebuilt from the newest non-void matching row, or throws after seven unsuccessful
            ' attempts.
            Try
                Logger.Log("Enter")

                ' The invoice is the only key used to find the transaction in the report, so
                ' recovery cannot run without it.
                If Request.xInvoice = "" Then Throw New Exception("Requires Invoice")

                ' Balance and validate commands are rejected outright rather than looked up.
                Select Case Request.xCommandType
                    Case EnumCommandType.CC_Balance, EnumCommandType.OOS_Validate
                        Throw New Exception("Command excluded: " + Request.xCommand)
                End Select

                Dim oReportRequest As New Report.Request(New RequestSettings(Request.xKey, "4.5.4", Request.xSoftwareName, Request.xSoftwareVersion))
                oReportRequest.xCommandType = EnumCommandType.Report_Transactions
                oReportRequest.xInvoice = Request.xInvoice
                oReportRequest.xFields = "xInvoice,xCardType,xEntryMethod,xExp,xErrorCode,xRefNum,xCommand,xName,xMaskedCardNumber,xToken,xAmount,xEnteredDate,xResponseResult,xResponseAuthCode,xResponseError,xResponseAVSCode,xResponseCVVCode,xResponseBatch,xResponseEMVData"
                ' The search window runs from 3 minutes before TransactionDate to 3 hours 17
                ' minutes after it, so small differences between local and gateway clocks still
                ' find the row.
                oReportRequest.xBeginDate_Set(TransactionDate.AddMinutes(-3))
                oReportRequest.xEndDate_Set(TransactionDate.AddMinutes(17).AddHours(3))

                Dim oReportResponse As Report.Response = Nothing

                ' Each failure inside an attempt is logged and the loop moves on. A row whose
                ' result is "0" or anything outside A/S/D/E also falls through to the next
                ' attempt.
                For intTry As Integer = 1 To 7

                    Try

                        UpdateStatus?.Invoke(F("Validating Transaction ({0})", intTry) & vbCrLf & vbCrLf & vbCrLf & vbCrLf)
                        ' Three waits of 2000 × attempt ms precede each query: 6 s on attempt 1,
                        ' 42 s on attempt 7, and 168 s of waiting over all seven. The status
                        ' callback shows one more dot after each wait.
                        Sleep(2000 * intTry)
                        UpdateStatus?.Invoke(F("Validating Transaction ({0}).", intTry) & vbCrLf & vbCrLf & vbCrLf & vbCrLf)
                        Sleep(2000 * intTry)
                        UpdateStatus?.Invoke(F("Validating Transaction ({0})..", intTry) & vbCrLf & vbCrLf & vbCrLf & vbCrLf)
                        Sleep(2000 * intTry)
                        UpdateStatus?.Invoke(F("Validating Transaction ({0})...", intTry) & vbCrLf & vbCrLf & vbCrLf & vbCrLf)

                        ' 20000 is passed as the second argument to Process for each report query.
                        oReportResponse = oReportRequest.Process(Host, 20000)
                        ' A report that is not approved, has empty data or has no rows is treated
                        ' as not found yet, and the attempt is retried.
                        If oReportResponse.Approved() = False Then Throw New Exception(oReportResponse.FormattedResponse())
                        If oReportResponse.xReportData = "" Then Throw New Exception("ReportData: ''")

                        Dim dv As DataView = oReportResponse.xReportData.JsonToDataView(Nothing, Nothing)
                        If dv.Count = 0 Then Throw New Exception("Rows: 0")

                        ' Voided rows are filtered out, so a voided earlier attempt with the same
                        ' invoice is not mistaken for the outcome.
                        dv.RowFilter = N.xVoid + " = 0"
                        If dv.Count = 0 Then Throw New Exception("Rows (V): 0")
                        ' When several non-void rows match, sorting by entered date descending
                        ' makes dv(0) the most recent one.
                        If dv.Count > 1 Then dv.Sort = N.xEnteredDate + " DESC"

                        ' The response starts from every column of the chosen row, then the
                        ' report's xResponse* columns are copied into the regular response fields.
                        Dim oResponse As New Transaction.Response(New solvodexDictionary(dv(0)))
                        oResponse.xStatus = oResponse.TryGetValue(N.xResponseResult)
                        ' The result code is the first character of the status, for example
                        ' "Approved" gives "A" and "Declined" gives "D".
                        oResponse.xResult = oResponse.xStatus.xLeft(1)
                        oResponse.xError = oResponse.TryGetValue(N.xResponseError)
                        oResponse.xAuthCode = oResponse.TryGetValue(N.xResponseAuthCode)
                        oResponse.xAuthAmount = oResponse.TryGetValue(N.xAmount)
                        oResponse.xAvsResultCode = oResponse.TryGetValue(N.xResponseAVSCode)
                        oResponse.xCvvResultCode = oResponse.TryGetValue(N.xResponseCVVCode)
                        oResponse.xEMVResponseData = oResponse.TryGetValue(N.xResponseEMVData)
                        oResponse.xBatch = oResponse.TryGetValue(N.xResponseBatch)

                        Select Case oResponse.xResult
                            Case "A", "S", "D", "E"
                                Logger.Log("Recovery Successful")
                                Return oResponse
                            ' A "0" result is matched but does nothing, so the loop retries.
                            Case "0"
                            End Select

                    Catch ex As Exception
                        Logger.LogException_LogOnly(ex, "")
                    End Try
                Next
                ' Reached only when none of the seven attempts produced a row with an A, S, D or E
                ' result.
                Throw New Exception("Recovery Attempts Failed")
            Catch ex As Exception
                Throw Logger.LogException_LogOnly(ex, "")
            Finally
                Logger.Log("Exit")
            End Try
        End Function

        ''' <summary>
        ''' Flattens each row of DV into request parameters whose names carry the 1-based row number
        ''' after the first character of the column name. For example, column xName on the first row
        ''' is added under the key x1Name.
        ''' </summary>
        Friend Sub LineItems_Add(ByVal Request As Transaction.Request, ByVal DV As DataView)
			Try
				Logger.Log("Enter")

				' Clears numbered keys from a previous call first, so a shorter list of line items
				' does not leave stale rows behind.
				LineItems_Remove(Request)

				Dim dc As DataColumn
				For intRow As Integer = 0 To DV.Count - 1
					Dim dr As DataRowView = DV(intRow)
					For Each dc In DV.Table.Columns
						' Null cells are stored as empty strings through Nz.
						Request.AdditionalParameters.Add(dc.ColumnName.xLeft(1) & (intRow + 1) & dc.ColumnName.xMid(2), Nz(DV(intRow)(dc.ColumnName), ""))
					Next
				Next
			Catch ex As Exception
				Throw Logger.LogException_LogOnly(ex, "")
			Finally
				Logger.Log("Exit")
			End Try
		End Sub

		''' <summary>
		''' Removes every additional parameter whose key starts with "x" followed by a digit, which
		''' matches the shape of the keys that LineItems_Add creates.
		''' </summary>
		Friend Sub LineItems_Remove(ByVal Request As Transaction.Request)
			Try
				Logger.Log("Enter")

				' With no parameters there is nothing to scan.
				If Request.AdditionalParameters.Count = 0 Then Exit Sub

				' Walks the keys from last to first so that removing one does not shift the
				' positions of keys not yet checked.
				For intKey As Integer = Request.AdditionalParameters.Keys.Count - 1 To 0 Step -1
					If Request.AdditionalParameters.Keys(intKey).StartsWith("x") AndAlso IsNumeric_0to9(Request.AdditionalParameters.Keys(intKey).xMid(2, 1)) Then
						Request.AdditionalParameters.RemoveIfExists(Request.AdditionalParameters.Keys(intKey))
					End If
				Next
			Catch ex As Exception
				Throw Logger.LogException_LogOnly(ex, "")
			Finally
				Logger.Log("Exit")
			End Try
		End Sub

		'Belvilix AVS Result Codes:
		'Y = Address and 5 digit zip match.
		'Z = 5 digit zip matches, but address does not.
		'A = Street address matches, but five digit zip does not.
		'N = No match on address or zip.
		'X = Exact match, address and nine digit zip.
		'W = Whole nine digit zip matches, but street address does not.
		'R = Retry.
		'S = Service not supported.
		'G = Address information not verified.
		'B = Address and five digit zip match, international issuer.
		'D = Exact match, address and postal code, international issuer.
		'P = Postal code match, international issuer.

		'NTS.ADVANCEDAVS.COM Result Codes:
		'YYY = street address and zip code match.
		'NYZ = five digit zip code matches only.
		'YNA = street address only matches.
		'NNN = neither street address nor zip code match.
		'YYX = street address and 9-digit zip code both match.
		'NYW = 9-digit and 5-digit zip code match; street address not verified.
		'XXR = address verification unavailable; retry later.
		'XXS = AVS not supported.
		'XXG = address information not verified.
		'YYG = street address matched, zip code not verified.
		'GGG = AVS not performed.
		'YGG = street address matches, zip not verified.

		Public Function AVS_3to1(ByVal AVSResultCode As String) As String
			' Maps the three-letter result codes, plus a few extra single letters and "NN", to the
			' one-letter set above. Any code not listed is returned unchanged, so a code that is
			' already one letter, such as "Y", passes through.
			Select Case AVSResultCode
				Case "YYY", "YYA", "YYD"
					Return "Y"  'Y = Address and 5 digit zip match.
				Case "NYZ"
					Return "Z"  'Z = 5 digit zip matches, but address does not.
				Case "YNA", "YNY"
					Return "A"  'A = Street address matches, but five digit zip does not.
				Case "NNN", "NN"
					Return "N"  'N = No match on address or zip.
				Case "YYX"
					Return "X"  'X = Exact match, address and nine digit zip.
				Case "NYW"
					Return "W"  'W = Whole nine digit zip matches, but street address does not.
				Case "XXR", "U", "E"
					Return "R"  'R = Retry.
				Case "XXS"
					Return "S"  'S = Service not supported.
				Case "XXG", "C", "I"
					Return "G"  'G = Address information not verified.
				Case "YYG", "M"
					Return "B"  'B = Address and five digit zip match, international issuer.
				Case "GGG"
					Return "D"  'D = Exact match, address and postal code, international issuer.
				Case "YGG"
					Return "P"  'P = Postal code match, international issuer.
				' The conversion is not one-to-one, so a round trip can change a code: "YYA"
				' becomes "Y", and AVS_1to3 then turns that into "YYY".
				Case Else
					Return AVSResultCode
			End Select
		End Function

		''' <summary>
		''' Reverses AVS_3to1 for the twelve one-letter codes, always picking the first three-letter
		''' form. For example, "R" becomes "XXR" even if the original code was "U" or "E".
		''' </summary>
		Public Function AVS_1to3(ByVal AVSResultCode As String) As String
			Select Case AVSResultCode
				Case "Y"
					Return "YYY"  'Y = Address and 5 digit zip match.
				Case "Z"
					Return "NYZ"  'Z = 5 digit zip matches, but address does not.
				Case "A"
					Return "YNA"  'A = Street address matches, but five digit zip does not.
				Case "N"
					Return "NNN"  'N = No match on address or zip.
				Case "X"
					Return "YYX"  'X = Exact match, address and nine digit zip.
				Case "W"
					Return "NYW"  'W = Whole nine digit zip matches, but street address does not.
				Case "R"
					Return "XXR"  'R = Retry.
				Case "S"
					Return "XXS"  'S = Service not supported.
				Case "G"
					Return "XXG"  'G = Address information not verified.
				Case "B"
					Return "YYG"  'B = Address and five digit zip match, international issuer.
				Case "D"
					Return "GGG"  'D = Exact match, address and postal code, international issuer.
				Case "P"
					Return "YGG"  'P = Postal code match, international issuer.
				' Anything else, including a code that already has three letters, is returned as
				' it was given.
				Case Else
					Return AVSResultCode
			End Select
		End Function

		''' <summary>
		''' Packs a platform number above the last five digits of a batch number. For example,
		''' platform 3 with batch "42" gives 3 × 100000 + 42 = 300042. GetBatchNumberFromCalculated
		''' and GetPlatformFromCalculatedBatch undo this.
		''' </summary>
		Public Function CalculatedBatchNumber(ByVal Platform As Integer, ByVal BatchNumber As String) As String
			If Platform = -1 Then
				Return BatchNumber
			End If

			' "0" and empty batches stay as they are, so an absent batch does not turn into a bare
			' platform value such as 300000.
			If BatchNumber = "0" Or BatchNumber = "" Then
				Return BatchNumber
			ElseIf Len(BatchNumber) >= 5 Then
				Return BatchNumber
			Else
				' A non-numeric batch becomes 0 through NzInt, so platform 3 with batch "abc"
				' gives 300000.
				Return (Nz(Platform * 100000 + NzInt(BatchNumber, 0), ""))
			End If
		End Function

		''' <summary>
		''' Recovers the original batch from a calculated one: 300042 Mod 100000 = 42.
		''' </summary>
		Public Function GetBatchNumberFromCalculated(ByVal BatchNumber As String) As String
			Dim intBatchNumber As Integer
			' Strings that do not parse as Integer, including empty ones, are returned as they
			' were given.
			If Integer.TryParse(BatchNumber, intBatchNumber) = False Then Return BatchNumber

			Return Nz(intBatchNumber Mod 100000, "")
		End Function

		''' <summary>
		''' Recovers the platform as every character before the last five: "300042" gives "3".
		''' </summary>
		Public Function GetPlatformFromCalculatedBatch(ByVal BatchNumber As String) As String
			' Five or fewer characters mean no platform prefix is present, so platform "0" is
			' reported.
			If Len(BatchNumber) <= 5 Then
				Return "0"
			End If


			Return BatchNumber.Substring(0, Len(BatchNumber) - 5)
		End Function

    End Module
End Namespace
