' Sends one feedback submission to a web endpoint on behalf of the current login session.
' SendAsync checks the session, trims and length-checks the inputs, optionally appends
' diagnostics, then posts a JSON body and turns the reply into a JObject through ParseResponse.
' Every failure reaches the caller as an exception with a user-facing message, and a timeout is
' reported as an uncertain outcome rather than a failure.
Imports System.Globalization
Imports System.Net.Http
Imports System.Text
Imports System.Threading.Tasks
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace Services
Public NotInheritable Class FeedbackService
    ''' <summary>
    ''' Shared by instances that are given no client; its 20-second timeout surfaces as a
    ''' TaskCanceledException, handled below.
    ''' </summary>
    Private Shared ReadOnly DefaultClient As New HttpClient() With {.Timeout = TimeSpan.FromSeconds(20)}
    Private ReadOnly _session As LoginSession
    Private ReadOnly _logger As AppLogger
    Private ReadOnly _client As HttpClient

    Public Sub New(session As LoginSession, logger As AppLogger, Optional client As HttpClient = Nothing)
        _session = session
        ' A missing logger is replaced so that the diagnostic step can always call
        ' GetRecentErrors.
        _logger = If(logger, New AppLogger())
        _client = If(client, DefaultClient)
    End Sub

    Public Async Function SendAsync(category As String, subject As String, message As String, contact As String,
                                    includeErrorLog As Boolean, screenName As String) As Task(Of JObject)
        ' The session must be for ProductInfo.ProgramId, the same value sent as programId, and
        ' must have a login ID and a token.
        If _session Is Nothing OrElse _session.ProgramId <> ProductInfo.ProgramId OrElse
            String.IsNullOrWhiteSpace(_session.LoginId) OrElse String.IsNullOrWhiteSpace(_session.SessionToken) Then
            Throw New InvalidOperationException("로그인 세션을 확인할 수 없습니다. 프로그램에 다시 로그인해주세요.")
        End If

        ' Null inputs become empty strings and are trimmed before any length check, so surrounding
        ' whitespace never counts toward a limit.
        category = If(category, String.Empty).Trim()
        subject = If(subject, String.Empty).Trim()
        message = If(message, String.Empty).Trim()
        contact = If(contact, String.Empty).Trim()
        If message.Length = 0 Then Throw New ArgumentException("개선 요청 내용을 입력하세요.")
        If message.Length > 10000 Then Throw New ArgumentException("개선 요청 내용은 10,000자 이하로 입력하세요.")
        If category.Length > 50 OrElse subject.Length > 200 OrElse contact.Length > 200 Then
            Throw New ArgumentException("분류는 50자, 제목과 회신 연락처는 200자 이하로 입력하세요.")
        End If
        If includeErrorLog Then
            Dim details = Environment.NewLine & Environment.NewLine & "[오류 진단 정보]" & Environment.NewLine &
                "화면: " & If(screenName, "이미지 작업실") & Environment.NewLine &
                "환경: " & Environment.OSVersion.VersionString & " / .NET " & Environment.Version.ToString() & Environment.NewLine &
                _logger.GetRecentErrors()
            ' The limit covers the combined text: a 9,800-character message with 300 characters of
            ' diagnostics gives 10,100, which is rejected instead of being truncated.
            If message.Length + details.Length > 10000 Then Throw New ArgumentException("오류 로그를 포함하면 10,000자를 초과합니다. 내용을 줄이거나 로그 포함을 해제해주세요.")
            message &= details
        End If

        Dim request = New JObject() From {
            {"type", "Submit"},
            {"id", _session.LoginId.Trim()},
            {"programId", ProductInfo.ProgramId},
            {"sessionToken", _session.SessionToken.Trim()},
            {"category", category},
            {"subject", subject},
            {"message", message},
            {"contact", contact},
            {"programVersion", GetType(FeedbackService).Assembly.GetName().Version.ToString()},
            {"clientTime", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)}
        }

        Try
            ' Feedback is appended by plain concatenation, so an override base address must end
            ' with a slash.
            Using httpRequest = New HttpRequestMessage(HttpMethod.Post, If(Environment.GetEnvironmentVariable("ELTATEC_API_URL"), "https://eltatec.store/api/") & "Feedback")
                httpRequest.Content = New StringContent(request.ToString(Formatting.None), Encoding.UTF8, "application/json")
                Using response = Await _client.SendAsync(httpRequest).ConfigureAwait(False)
                    ' The body is parsed even for error statuses so that a server-supplied message
                    ' can be shown; a body that cannot be parsed throws from ParseResponse and is
                    ' not caught by the clauses below.
                    Dim result = ParseResponse(Await response.Content.ReadAsStringAsync().ConfigureAwait(False))
                    ' A missing or non-boolean success field counts as failure.
                    If Not response.IsSuccessStatusCode OrElse Not result.Value(Of Boolean?)("success").GetValueOrDefault(False) Then
                        Dim text = result.Value(Of String)("message")
                        Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(text), "개선 요청을 접수하지 못했습니다.", AppLogger.Sanitize(text)))
                    End If
                    Return result
                End Using
            End Using
        Catch ex As TaskCanceledException
            Throw New InvalidOperationException("서버 응답 시간이 초과되었습니다. 접수 여부가 불확실하므로 잠시 후 확인해주세요.", ex)
        Catch ex As HttpRequestException
            Throw New InvalidOperationException("서버에 연결하지 못했습니다. 인터넷 연결을 확인해주세요.", ex)
        End Try
    End Function

    ''' <summary>
    ''' Accepts three reply shapes: a JSON object, a JSON object wrapped as a JSON string, or text
    ''' such as true｜done split on the full-width bar, which becomes success true with message done.
    ''' </summary>
    Private Shared Function ParseResponse(raw As String) As JObject
        Try
            Dim text = If(raw, String.Empty).Trim()
            If text.StartsWith("""", StringComparison.Ordinal) Then text = JsonConvert.DeserializeObject(Of String)(text)
            If text.StartsWith("{", StringComparison.Ordinal) Then Return JObject.Parse(text)
            Dim parts = text.Split("｜"c)
            If parts.Length > 0 AndAlso
               (parts(0).Trim().Equals("true", StringComparison.OrdinalIgnoreCase) OrElse
                parts(0).Trim().Equals("false", StringComparison.OrdinalIgnoreCase)) Then
                Return New JObject From {{"success", parts(0).Trim().Equals("true", StringComparison.OrdinalIgnoreCase)}, {"message", If(parts.Length > 1, parts(1), String.Empty)}}
            End If
        Catch ex As JsonException
        End Try
        Throw New InvalidOperationException("서버 응답을 확인할 수 없습니다. 접수 여부를 확인한 뒤 다시 시도해주세요.")
    End Function
End Class
End Namespace
