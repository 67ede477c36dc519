' Stand-in server: replaces the OpenAI Responses API and ELTATEC's servers, which cannot be
' reached from these machines, on 127.0.0.1. It answers what the program sends:
'   POST /v1/responses          the connection probe ("OK") and region translation; no model is at
'                               hand, so a translation is the text with the fixed dictionary
'                               applied, marked with the target language ("[ko-KR] ...").
'   POST {api}/Login, /Session  ELTATEC's sign-in is the licence check: always refused.
'   POST {api}/version          the update check: refused, so no update is launched.
'   POST {api}/Feedback         kept as one JSON line a request in a file.
' Usage: mono StandIn.exe PORT [FEEDBACK_FILE]
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Module Program
    Private Const Refusal As String = "false｜msg(테스트용 대체 서버입니다. ELTATEC 로그인은 승인되지 않습니다.)"
    Private _feedbackFile As String
    Private ReadOnly FeedbackLock As New Object()

    Sub Main(args As String())
        Dim port = If(args.Length > 0, Integer.Parse(args(0)), 18080)
        _feedbackFile = If(args.Length > 1, args(1), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "feedback.jsonl"))
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Console.WriteLine("stand-in listening on http://127.0.0.1:" & port & "/")
        Do
            Dim context = listener.GetContext()
            Threading.ThreadPool.QueueUserWorkItem(Sub() Handle(context))
        Loop
    End Sub

    Private Sub Handle(context As HttpListenerContext)
        Try
            Dim body As String
            Using reader As New StreamReader(context.Request.InputStream, Encoding.UTF8)
                body = reader.ReadToEnd()
            End Using
            Dim endpoint = context.Request.Url.AbsolutePath.TrimEnd("/"c).Split("/"c).Last().ToLowerInvariant()
            Select Case endpoint
                Case "responses"
                    Dim status As Integer = 200
                    Dim answer = Responses(context.Request.Headers("Authorization"), body, status)
                    Reply(context, status, answer.ToString(Formatting.None), "application/json")
                Case "login", "session", "version"
                    Reply(context, 200, Refusal, "text/plain")
                Case "feedback"
                    Reply(context, 200, Feedback(body).ToString(Formatting.None), "application/json")
                Case Else
                    Reply(context, 404, "not found", "text/plain")
            End Select
        Catch ex As Exception
            Console.Error.WriteLine(ex)
            Try
                Reply(context, 500, ErrorBody(ex.Message, "server_error", "server_error").ToString(Formatting.None), "application/json")
            Catch
            End Try
        End Try
    End Sub

    Private Sub Reply(context As HttpListenerContext, status As Integer, text As String, contentType As String)
        Dim bytes = Encoding.UTF8.GetBytes(text)
        context.Response.StatusCode = status
        context.Response.ContentType = contentType & "; charset=utf-8"
        context.Response.ContentLength64 = bytes.Length
        context.Response.OutputStream.Write(bytes, 0, bytes.Length)
        context.Response.Close()
    End Sub

    Private Function ErrorBody(message As String, type As String, code As String) As JObject
        Return New JObject(New JProperty("error", New JObject(New JProperty("message", message), New JProperty("type", type), New JProperty("code", code))))
    End Function

    Private Function Responses(authorization As String, body As String, ByRef status As Integer) As JObject
        Dim key = If(authorization, String.Empty)
        ' Any header that begins with "Bearer sk-" passes here. The OpenAI API instead checks the
        ' key against an account and rejects an unknown one with this same invalid_api_key error.
        If Not key.StartsWith("Bearer sk-", StringComparison.Ordinal) Then
            status = 401
            Return ErrorBody("Incorrect API key provided.", "invalid_request_error", "invalid_api_key")
        End If
        Dim request = JObject.Parse(body)
        Dim model = request.Value(Of String)("model")
        ' Only a missing or blank model is refused here, and any other name is echoed back. The
        ' OpenAI API rejects a model name it does not offer.
        If String.IsNullOrWhiteSpace(model) Then
            status = 400
            Return ErrorBody("Missing required parameter: 'model'.", "invalid_request_error", "missing_required_parameter")
        End If

        Dim outputText As String
        If request("input").Type = JTokenType.String Then
            outputText = "OK"
        Else
            Dim promptText = request("input").SelectTokens("$..content[?(@.type == 'input_text')].text").First().ToString()
            outputText = Translate(JObject.Parse(promptText)).ToString(Formatting.None)
        End If
        ' The usage counts are a quarter of the character lengths, with a floor of 1. They are not
        ' the tokenizer counts that the OpenAI API reports.
        Dim inputTokens = Math.Max(1, body.Length \ 4), outputTokens = Math.Max(1, outputText.Length \ 4)
        Return New JObject(
            New JProperty("id", "resp_" & Guid.NewGuid().ToString("N")),
            New JProperty("object", "response"),
            New JProperty("status", "completed"),
            New JProperty("model", model),
            New JProperty("output", New JArray(New JObject(
                New JProperty("type", "message"),
                New JProperty("role", "assistant"),
                New JProperty("content", New JArray(New JObject(New JProperty("type", "output_text"), New JProperty("text", outputText))))))),
            New JProperty("usage", New JObject(
                New JProperty("input_tokens", inputTokens),
                New JProperty("output_tokens", outputTokens),
                New JProperty("total_tokens", inputTokens + outputTokens))))
    End Function

    ''' <summary>
    ''' One region for each OCR region: the fixed dictionary applied (ignoring case) except inside
    ''' protected terms, then marked with the target language.
    ''' </summary>
    Private Function Translate(payload As JObject) As JObject
        Dim target = payload.Value(Of String)("targetLanguage")
        Dim protectedTerms = payload("protectedTerms").Values(Of String)().Where(Function(t) Not String.IsNullOrWhiteSpace(t)).ToList()
        Dim dictionary = CType(payload("fixedDictionary"), JObject).Properties().ToList()
        Dim regions As New JArray()
        For Each ocrRegion In payload("ocrRegions")
            Dim text = ocrRegion.Value(Of String)("text")
            Dim kept As New List(Of String)()
            For Each term In protectedTerms
                text = Regex.Replace(text, Regex.Escape(term), Function(m)
                                                                    kept.Add(m.Value)
                                                                    Return ChrW(&HE000 + kept.Count - 1)
                                                                End Function, RegexOptions.IgnoreCase)
            Next
            For Each entry In dictionary
                text = Regex.Replace(text, Regex.Escape(entry.Name), entry.Value.ToString().Replace("$", "$$"), RegexOptions.IgnoreCase)
            Next
            For index = 0 To kept.Count - 1
                text = text.Replace(ChrW(&HE000 + index).ToString(), kept(index))
            Next
            regions.Add(New JObject(
                New JProperty("id", ocrRegion.Value(Of Integer)("id")),
                New JProperty("originalText", ocrRegion.Value(Of String)("text")),
                New JProperty("translatedText", "[" & target & "] " & text),
                New JProperty("confidence", 0.9),
                New JProperty("textType", "text"),
                New JProperty("preserveOriginal", False),
                New JProperty("warning", "")))
        Next
        Return New JObject(New JProperty("sourceLanguage", payload.Value(Of String)("sourceLanguage")), New JProperty("targetLanguage", target), New JProperty("regions", regions))
    End Function

    Private Function Feedback(body As String) As JObject
        Dim request As JObject
        Try
            request = JObject.Parse(body)
        Catch
            Return Refused("요청 형식이 올바르지 않습니다.")
        End Try
        Dim message = If(request.Value(Of String)("message"), String.Empty)
        If request.Value(Of String)("type") <> "Submit" OrElse String.IsNullOrWhiteSpace(request.Value(Of String)("id")) OrElse
           String.IsNullOrWhiteSpace(request.Value(Of String)("sessionToken")) Then Return Refused("로그인 세션을 확인할 수 없습니다.")
        If message.Length < 1 OrElse message.Length > 10000 Then Return Refused("개선 요청 내용은 1자 이상 10,000자 이하여야 합니다.")
        SyncLock FeedbackLock
            Dim number = If(File.Exists(_feedbackFile), File.ReadAllLines(_feedbackFile).Length, 0) + 1
            File.AppendAllText(_feedbackFile, request.ToString(Formatting.None) & vbLf, New UTF8Encoding(False))
            Return New JObject(New JProperty("success", True), New JProperty("feedbackId", number))
        End SyncLock
    End Function

    Private Function Refused(message As String) As JObject
        Return New JObject(New JProperty("success", False), New JProperty("message", message))
    End Function
End Module
