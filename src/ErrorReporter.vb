Imports System.Net.Http
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.Json
Imports System.Text.RegularExpressions

Public Module ErrorReporter

	' Viser en dialog til brugeren med fejlen. Denne dialog giver brugeren mulighed for at tilføje en besked, så vi kan hjælpe
	' Sender derefter en besked til en webservice med fejlen samt brugerens besked (hvis der er angivet en)
	Public Async Function ReportExceptionAsync(ex As Exception) As Task

		Dim UserComment As String = Nothing

		' Vis dialog til brugeren
		Using dlg As New ErrorReportForm(ex)
			' Cancelling the dialog ends here, so nothing is sent and no message box is shown.
			If dlg.ShowDialog() = DialogResult.OK Then
				UserComment = dlg.UserComment
			Else
				Return ' brugeren annullerede
			End If
		End Using

		' The first open form, if any, becomes the owner of every message box below.
		Dim owner As IWin32Window = If(Application.OpenForms.Count > 0, Application.OpenForms(0), Nothing)

		Try
			' Send fejl til webservice
			Dim response As String = Await ErrorReporter.SendExceptionToWebservice(ex, UserComment)

			' Any 2xx body containing "success" counts as delivered. Any other 2xx body is shown
			' to the user as a warning.
			If response.Contains("success") Then
				MessageBox.Show(owner, "Thank you very much for your error message, it has been forwarded to the developer." & vbCrLf + vbCrLf & "If you have added contact information, we may reached out to you if needed.", "Error Report", MessageBoxButtons.OK, MessageBoxIcon.Information)
			Else
				MessageBox.Show(owner, response, "Error Report", MessageBoxButtons.OK, MessageBoxIcon.Warning)
			End If

		Catch reportEx As Exception
			MessageBox.Show(owner, "Could not send error report: " & reportEx.Message,
							"Error Report", MessageBoxButtons.OK, MessageBoxIcon.Error)
		End Try


	End Function


	''' <summary>
	''' One client is shared by every call. Any request that runs past 30 seconds fails with an
	''' exception instead of hanging.
	''' </summary>
	Private ReadOnly _httpClient As New HttpClient() With {
		.Timeout = TimeSpan.FromSeconds(30)
	}

	''' <summary>
	''' Sender Errorpayload til webservice
	''' </summary>
	Public Async Function SendErrorAsync(payload As ErrorPayload) As Task(Of String)

		Dim apiUrl As String
		Dim apiKey As String
		Dim response As HttpResponseMessage

		' Hent API adresse og nøgle
		apiUrl = SecretStore.GetApiUrl()
		apiKey = SecretStore.GetApiKey()

		' Serialiser payload til JSON
		Dim jsonPayload As String = JsonSerializer.Serialize(payload)

		' Opdater headers
		_httpClient.DefaultRequestHeaders.Clear()
		_httpClient.DefaultRequestHeaders.Add("X-API-KEY", apiKey)
		_httpClient.DefaultRequestHeaders.UserAgent.ParseAdd("WisperWSClient/1.0")

		' Send POST request
		Using content As New StringContent(jsonPayload, Encoding.UTF8, "application/json")
			' ConfigureAwait(False) is allowed here because nothing after it touches the UI. The
			' caller's own await brings it back to the UI thread.
			response = Await _httpClient.PostAsync(apiUrl, content).ConfigureAwait(False)

			' The body is read before the status check so error replies can show the service's
			' text, e.g. "API Error: 401 - <body>".
			Dim responseContent As String = Await response.Content.ReadAsStringAsync().ConfigureAwait(False)

			If Not response.IsSuccessStatusCode Then
				Throw New Exception($"API Error: {CInt(response.StatusCode)} - {responseContent}")
			End If

			Return responseContent
		End Using

	End Function

	''' <summary>
	''' Henter linjenumre fra fejlteksten (stack trace).
	''' </summary>
	Private Function HentLinjeNumre(fejltekst As String) As List(Of Integer)

		Dim linjeNummere As New List(Of Integer)()

		' Null, empty or whitespace text gives an empty list without running the regex.
		If String.IsNullOrWhiteSpace(fejltekst) Then Return linjeNummere

		' ":line 49" forventes i stack-traces
		Dim matches As MatchCollection = Regex.Matches(fejltekst, ":line\s+(\d+)", RegexOptions.IgnoreCase)

		For Each m As Match In matches
			Dim t As Integer
			' TryParse skips digit runs too large for Integer instead of throwing.
			If m.Success AndAlso Integer.TryParse(m.Groups(1).Value, t) Then
				linjeNummere.Add(t)
			End If
		Next

		Return linjeNummere
	End Function

	''' <summary>
	''' Sender fejlen og brugerens kommentar til webservice
	''' </summary>
	Public Async Function SendExceptionToWebservice(
            ex As Exception,
            userComment As String
        ) As Task(Of String)

		' 1) Udtræk linjenumre og konstruér payload
		Dim lineNumbers = HentLinjeNumre(ex.ToString())
		Dim payload As New ErrorPayload With {
			.app = Application.ProductName,
			.environment = "Production",
			.message = ex.Message + vbCrLf + vbCrLf + "========================================",
			.file = "",
			.line = 0,
			.trace = ex.ToString()
		}
		' Service now requires timestamp in specific format
		Dim utcTime As DateTime = DateTime.UtcNow
		payload.timestamp = utcTime.ToString("yyyy-MM-ddTHH:mm:ssZ", System.Globalization.CultureInfo.InvariantCulture)

		Dim OSArch = RuntimeInformation.OSArchitecture.ToString()
		Dim AppArch = RuntimeInformation.ProcessArchitecture.ToString()
		Dim FrameDesc = RuntimeInformation.FrameworkDescription
		Dim IsWin64 = Environment.Is64BitOperatingSystem.ToString()
		Dim IsProc64 = Environment.Is64BitProcess.ToString()
		Dim ProcCount = Environment.ProcessorCount.ToString()
		Dim ProcId = Process.GetCurrentProcess().Id.ToString()
		Dim culture = System.Globalization.CultureInfo.CurrentCulture.Name
		Dim UICulture = System.Globalization.CultureInfo.CurrentUICulture.Name
		Dim zone = TimeZoneInfo.Local.DisplayName
		Dim ApplVers = My.Application.Info.Version.ToString()
		Dim OSver = Environment.OSVersion.ToString() + vbCrLf + vbCrLf + "========================================"
		Dim Kommentar = ":" + vbCrLf + userComment.ToString()


		' 2) Send JSON-payload via webservice
		payload.extra = New With {
			.OSArch = OSArch,
			.ProcessArch = AppArch,
			.Framework = FrameDesc,
			.Bit64OS = IsWin64,
			.Bit64Process = IsProc64,
			.ProcessorCount = ProcCount,
			.ProcessId = ProcId,
			.Culture = culture,
			.UICulture = UICulture,
			.TimeZone = zone,
			.AppVersion = ApplVers,
			.osVersion = OSver,
			.Usercomment = Kommentar
		}

		Return Await SendErrorAsync(payload)

	End Function

	Public Async Function TestErrorReportingAsync() As Task(Of String)

		' Opret en test payload
		Dim testPayload As New ErrorPayload With {
			.app = "TestApp",
			.environment = "Production",
			.message = "Test fejl fra VB.NET",
			.file = "Form1.vb",
			.line = 123,
			.trace = "Test stack trace"
		}

		' Service now requires timestamp in specific format
		Dim utcTime As DateTime = DateTime.UtcNow
		testPayload.timestamp = utcTime.ToString("yyyy-MM-ddTHH:mm:ssZ", System.Globalization.CultureInfo.InvariantCulture)

		' Service now requires extra data
		testPayload.extra = "Testdata"

		' Send fejlen via web requesten
		Return Await SendErrorAsync(testPayload)

	End Function

	Public Async Function PingAsync() As Task(Of String)
		Dim response As HttpResponseMessage

		' TrimEnd stops a doubled slash when the base URL ends in "/": "base/" and "base" both
		' give "base/ping".
		Dim apiUrl As String = SecretStore.GetApiUrl().TrimEnd("/"c) & "/ping"

		' After this clear, the ping request carries no X-API-KEY header.
		_httpClient.DefaultRequestHeaders.Clear()
		_httpClient.DefaultRequestHeaders.UserAgent.ParseAdd("WisperWSClient/1.0")

		response = Await _httpClient.GetAsync(apiUrl).ConfigureAwait(False)
		Dim responseContent As String = Await response.Content.ReadAsStringAsync().ConfigureAwait(False)

		If Not response.IsSuccessStatusCode Then
			Throw New Exception($"Ping error: {CInt(response.StatusCode)} - {responseContent}")
		End If

		Return responseContent

	End Function

End Module
