Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json

Public NotInheritable Class EltatecApiClient
    ''' <summary>
    ''' The base URL is read once, when the class is first used, and the environment variable takes
    ''' priority over the default. Endpoint names are appended by plain concatenation, so the base
    ''' must end with a slash.
    ''' </summary>
    Public Shared ReadOnly ApiBaseUrl As String = If(Environment.GetEnvironmentVariable("ELTATEC_API_URL"), "https://eltatec.example/api/")

    ''' <summary>
    ''' This default applies to Login, CheckSession and PostForm, while CloseSession uses a shorter
    ''' 5000 ms.
    ''' </summary>
    Private Const DefaultTimeoutMilliseconds As Integer = 15000

    ''' <summary>
    ''' Serialized as the JSON body for the Login and Session endpoints, with the lower-case
    ''' property names sent as written. The type field selects the action: "login", "Session" or
    ''' "Closed".
    ''' </summary>
    Private NotInheritable Class UserApiRequest
        Public Property type As String = String.Empty
        Public Property id As String = String.Empty
        Public Property pw As String = String.Empty
        Public Property programId As Integer
        Public Property sessionToken As String = String.Empty
    End Class

    ''' <summary>
    ''' Checks input locally, posts to the Login endpoint and maps the reply onto a LoginResult. It
    ''' never throws for network or parse errors: each failure is reported in Message, and Success
    ''' stays False.
    ''' </summary>
    Public Function Login(loginId As String, password As String, programId As Integer) As LoginResult
        Dim result As New LoginResult()

        ' The id is trimmed but the password is not, so spaces around the password are sent as
        ' typed.
        loginId = If(loginId, String.Empty).Trim()
        password = If(password, String.Empty)

        If loginId.Length = 0 OrElse password.Length = 0 Then
            result.Message = "아이디와 비밀번호를 입력하세요."
            Return result
        End If

        If programId <= 0 Then
            result.Message = "프로그램 ID가 올바르지 않습니다."
            Return result
        End If

        Try
            Dim request As New UserApiRequest With {
                .type = "login",
                .id = loginId,
                .pw = password,
                .programId = programId,
                .sessionToken = String.Empty
            }

            ' Reply fields are read in order: status, expiry, session token, program name and user
            ' name. For example, "true｜｜tok｜P｜U" gives no expiry, token "tok", program "P" and
            ' user "U".
            Dim parts = ParsePipeResponse(PostJson("Login", request, DefaultTimeoutMilliseconds))

            If parts.Length = 0 OrElse Not String.Equals(parts(0), "true", StringComparison.OrdinalIgnoreCase) Then
                result.Message = ExtractErrorMessage(parts, "로그인에 실패했습니다.")
                Return result
            End If

            Dim expireDate As Date? = Nothing

            ' An empty or unparseable expiry leaves ExpireDate as Nothing instead of failing the
            ' login. The invariant culture is tried before the current culture.
            If parts.Length >= 2 AndAlso parts(1).Length > 0 Then
                Dim parsedExpireDate As Date
                If Date.TryParse(parts(1), CultureInfo.InvariantCulture, DateTimeStyles.None, parsedExpireDate) OrElse Date.TryParse(parts(1), CultureInfo.CurrentCulture, DateTimeStyles.None, parsedExpireDate) Then
                    expireDate = parsedExpireDate
                End If
            End If

            Dim sessionToken = If(parts.Length >= 3, parts(2), String.Empty)

            ' A success status without a token still counts as a failure, because CheckSession
            ' refuses a session with no token.
            If sessionToken.Length = 0 Then
                result.Message = "로그인 응답에 세션 토큰이 없습니다."
                Return result
            End If

            Dim programName = If(parts.Length >= 4, parts(3), String.Empty)
            ' If the reply has no user name field, the trimmed login id is used.
            Dim userName = If(parts.Length >= 5, parts(4), loginId)

            result.Success = True
            result.Session = New LoginSession With {
                .LoginId = loginId,
                .UserName = userName,
                .ProgramId = programId,
                .ProgramName = programName,
                .SessionToken = sessionToken,
                .ExpireDate = expireDate
            }
        Catch ex As WebException
            ' WebException covers timeouts and HTTP error statuses. Any other exception becomes
            ' the generic message with its own text appended.
            result.Message = BuildWebErrorMessage(ex)
        Catch ex As Exception
            result.Message = "서버 통신 중 오류가 발생했습니다: " & ex.Message
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Follows the same request and reply pattern as Login but reads only the status and the
    ''' optional expiry. A session without a login id, a positive program id or a token is rejected
    ''' before any request is made.
    ''' </summary>
    Public Function CheckSession(session As LoginSession) As SessionCheckResult
        Dim result As New SessionCheckResult()

        If session Is Nothing OrElse String.IsNullOrWhiteSpace(session.LoginId) OrElse session.ProgramId <= 0 OrElse String.IsNullOrWhiteSpace(session.SessionToken) Then
            result.Message = "로그인 세션 정보가 올바르지 않습니다. 다시 로그인해주세요."
            Return result
        End If

        Try
            Dim request As New UserApiRequest With {
                .type = "Session",
                .id = session.LoginId,
                .pw = String.Empty,
                .programId = session.ProgramId,
                .sessionToken = session.SessionToken
            }

            Dim parts = ParsePipeResponse(PostJson("Session", request, DefaultTimeoutMilliseconds))

            If parts.Length = 0 OrElse Not String.Equals(parts(0), "true", StringComparison.OrdinalIgnoreCase) Then
                result.Message = ExtractErrorMessage(parts, "세션 확인에 실패했습니다.")
                Return result
            End If

            Dim expireDate As Date? = Nothing

            If parts.Length >= 2 AndAlso parts(1).Length > 0 Then
                Dim parsedExpireDate As Date
                If Date.TryParse(parts(1), CultureInfo.InvariantCulture, DateTimeStyles.None, parsedExpireDate) OrElse Date.TryParse(parts(1), CultureInfo.CurrentCulture, DateTimeStyles.None, parsedExpireDate) Then
                    expireDate = parsedExpireDate
                End If
            End If

            result.Success = True
            result.ExpireDate = expireDate
        Catch ex As WebException
            result.Message = BuildWebErrorMessage(ex)
        Catch ex As Exception
            result.Message = "세션 확인 중 오류가 발생했습니다: " & ex.Message
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Logs out on a best-effort basis. It skips the call only for a missing id or program id,
    ''' sends an empty token if there is none, ignores the reply and swallows every exception.
    ''' </summary>
    Public Sub CloseSession(session As LoginSession)
        If session Is Nothing OrElse String.IsNullOrWhiteSpace(session.LoginId) OrElse session.ProgramId <= 0 Then
            Return
        End If

        Try
            Dim request As New UserApiRequest With {
                .type = "Closed",
                .id = session.LoginId,
                .pw = String.Empty,
                .programId = session.ProgramId,
                .sessionToken = If(session.SessionToken, String.Empty)
            }

            PostJson("Session", request, 5000)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Unlike Login, this method catches nothing, so WebException and any other error reach the
    ''' caller. The reply is returned as raw text.
    ''' </summary>
    Public Function PostForm(endpoint As String, formValues As IDictionary(Of String, String), Optional timeoutMilliseconds As Integer = DefaultTimeoutMilliseconds) As String
        Dim pairs As New List(Of String)()
        For Each pair As KeyValuePair(Of String, String) In formValues
            ' Keys and values are percent-encoded, and a null value is sent as empty; for example,
            ' key "prog" with value "A B" becomes "prog=A%20B".
            pairs.Add(Uri.EscapeDataString(pair.Key) & "=" & Uri.EscapeDataString(If(pair.Value, String.Empty)))
        Next

        Dim body = String.Join("&", pairs.ToArray())
        Dim bodyBytes = Encoding.UTF8.GetBytes(body)
        Dim request = DirectCast(WebRequest.Create(ApiBaseUrl & endpoint), HttpWebRequest)
        request.Method = "POST"
        request.ContentType = "application/x-www-form-urlencoded; charset=utf-8"
        request.Accept = "text/plain, application/json, */*"
        request.Timeout = timeoutMilliseconds
        ' Timeout bounds getting the request stream and the response, and ReadWriteTimeout bounds
        ' the stream reads and writes.
        request.ReadWriteTimeout = timeoutMilliseconds
        request.KeepAlive = True
        ' ContentLength is the UTF-8 byte count, not the character count, because Korean text
        ' takes several bytes per character.
        request.ContentLength = bodyBytes.Length

        Using stream = request.GetRequestStream()
            stream.Write(bodyBytes, 0, bodyBytes.Length)
        End Using

        Using response = DirectCast(request.GetResponse(), HttpWebResponse)
            Using stream = response.GetResponseStream()
                If stream Is Nothing Then
                    Return String.Empty
                End If

                Using reader As New StreamReader(stream, Encoding.UTF8)
                    Return reader.ReadToEnd()
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Works like PostForm with a JSON body. Its errors propagate to Login and CheckSession, which
    ''' catch them.
    ''' </summary>
    Private Function PostJson(endpoint As String, bodyObject As Object, timeoutMilliseconds As Integer) As String
        Dim json = JsonConvert.SerializeObject(bodyObject, Formatting.None)
        Dim body = Encoding.UTF8.GetBytes(json)
        Dim request = DirectCast(WebRequest.Create(ApiBaseUrl & endpoint), HttpWebRequest)
        request.Method = "POST"
        request.ContentType = "application/json; charset=utf-8"
        request.Accept = "application/json, text/plain, */*"
        request.Timeout = timeoutMilliseconds
        request.ReadWriteTimeout = timeoutMilliseconds
        request.KeepAlive = True
        request.ContentLength = body.Length

        Using stream = request.GetRequestStream()
            stream.Write(body, 0, body.Length)
        End Using

        Using response = DirectCast(request.GetResponse(), HttpWebResponse)
            Using stream = response.GetResponseStream()
                If stream Is Nothing Then
                    Return String.Empty
                End If

                Using reader As New StreamReader(stream, Encoding.UTF8)
                    Return reader.ReadToEnd()
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Splits the reply on the full-width vertical bar '｜' (U+FF5C), not the ASCII '|', and trims
    ''' each field. An empty or whitespace reply gives an empty array, which callers treat as a
    ''' failure.
    ''' </summary>
    Private Shared Function ParsePipeResponse(responseText As String) As String()
        If String.IsNullOrWhiteSpace(responseText) Then
            Return Array.Empty(Of String)()
        End If

        Dim normalized As String = responseText.Trim()
        ' A reply wrapped in double quotes is unescaped as a JSON string literal. If that fails,
        ' only the outer quotes are stripped.
        If normalized.Length >= 2 AndAlso normalized(0) = """"c AndAlso normalized(normalized.Length - 1) = """"c Then
            Try
                Dim deserialized = JsonConvert.DeserializeObject(Of String)(normalized)
                If deserialized IsNot Nothing Then
                    normalized = deserialized
                End If
            Catch
                normalized = normalized.Substring(1, normalized.Length - 2)
            End Try
        End If

        Dim parts = normalized.Split(New Char() {"｜"c})

        For index As Integer = 0 To parts.Length - 1
            parts(index) = parts(index).Trim()
        Next

        Return parts
    End Function

    ''' <summary>
    ''' Uses the second field as the error text, unwrapping msg(...): "false｜msg(bad id)" yields
    ''' "bad id". With fewer than two fields or an empty second field, the fallback is returned.
    ''' </summary>
    Private Shared Function ExtractErrorMessage(parts As String(), fallback As String) As String
        If parts Is Nothing OrElse parts.Length < 2 Then
            Return fallback
        End If

        Dim body = If(parts(1), String.Empty).Trim()

        ' The exact text "msg()" passes the length check and yields an empty message, not the
        ' fallback.
        If body.StartsWith("msg(", StringComparison.Ordinal) AndAlso body.EndsWith(")", StringComparison.Ordinal) AndAlso body.Length >= 5 Then
            Return body.Substring(4, body.Length - 5)
        End If

        Return If(body.Length > 0, body, fallback)
    End Function

    ''' <summary>
    ''' A timeout is checked first. Next, if the server answered, its HTTP status code is reported.
    ''' Otherwise a generic connection message is returned.
    ''' </summary>
    Private Shared Function BuildWebErrorMessage(ex As WebException) As String
        If ex.Status = WebExceptionStatus.Timeout Then
            Return "서버 응답 시간이 초과되었습니다. 인터넷 연결을 확인해주세요."
        End If

        If ex.Response IsNot Nothing Then
            Try
                ' Disposing the error response releases its connection. If the cast or the status
                ' read fails, control falls through to the generic message.
                Using response = DirectCast(ex.Response, HttpWebResponse)
                    Return "서버 통신 오류가 발생했습니다. HTTP " & CInt(response.StatusCode).ToString(CultureInfo.InvariantCulture)
                End Using
            Catch
            End Try
        End If

        Return "ELTATEC 서버에 연결할 수 없습니다. 인터넷 연결을 확인해주세요."
    End Function
End Class
