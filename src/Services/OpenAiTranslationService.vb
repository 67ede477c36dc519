' Translates the OCR text regions of a product image through the OpenAI Responses API and merges
' the answers back onto the input regions. TranslateAsync encodes the image as a JPEG data URL and
' packs the regions and settings into one JSON prompt. It asks for a strict JSON-schema reply and
' sends the request through SendWithRetryAsync, which retries transient failures within a
' 240-second budget. Error replies become OpenAiApiException with a user-facing message chosen
' from the status and error code. The parsed reply is matched to the originals by region ID, and
' missing regions are flagged for review.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO
Imports System.Linq
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports System.Threading
Imports System.Threading.Tasks
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports ShoppingImageAiPro.Models

Namespace Services
    Public Class OpenAiTranslationService
        ''' <summary>
        ''' The base URL comes from OPENAI_BASE_URL when that variable is set, otherwise the public
        ''' API root. Trailing slashes are trimmed before "/responses" is appended, so a base given
        ''' with or without a final slash yields the same endpoint. It is read once per process, so
        ''' changing the variable later has no effect.
        ''' </summary>
        Private Shared ReadOnly Endpoint As String = If(Environment.GetEnvironmentVariable("OPENAI_BASE_URL"), "https://api.openai.com/v1").TrimEnd("/"c) & "/responses"

        Private ReadOnly _apiKeyManager As ApiKeyManager
        Private ReadOnly _logger As AppLogger
        ''' <summary>
        ''' One client is shared by every instance and every call. Its 4-minute timeout matches the
        ''' 240-second budget that SendWithRetryAsync enforces across all attempts. When this
        ''' timeout fires, the client raises a TaskCanceledException even though the caller's token
        ''' is not cancelled.
        ''' </summary>
        Private Shared ReadOnly Http As New HttpClient() With {.Timeout = TimeSpan.FromMinutes(4)}

        Public Sub New(apiKeyManager As ApiKeyManager, logger As AppLogger)
            _apiKeyManager = apiKeyManager
            _logger = logger
        End Sub

        ''' <summary>
        ''' The code, type and message fields are read from the "error" object of the reply body. If
        ''' the body is not JSON, the empty catch keeps the defaults, so an HTML or empty error page
        ''' still produces an exception carrying the status code.
        ''' </summary>
        Private Shared Function CreateApiException(statusCode As HttpStatusCode, responseText As String) As OpenAiApiException
            Dim code As String = String.Empty
            Dim errorType As String = String.Empty
            Dim apiMessage As String = "OpenAI API 오류가 발생했습니다."

            Try
                Dim json = JObject.Parse(responseText)
                code = If(json.SelectToken("error.code")?.ToString(), String.Empty)
                errorType = If(json.SelectToken("error.type")?.ToString(), String.Empty)

                Dim parsedMessage = json.SelectToken("error.message")?.ToString()
                If Not String.IsNullOrWhiteSpace(parsedMessage) Then
                    apiMessage = parsedMessage
                End If
            Catch
            End Try

            ' The friendly text becomes the exception message. The raw code stays on the exception
            ' because IsRetryable later decides on ErrorCode.
            Dim friendlyMessage = MapFriendlyMessage(statusCode, code, apiMessage)
            Return New OpenAiApiException(friendlyMessage, statusCode, code, errorType)
        End Function

        ''' <summary>
        ''' The checks run in a fixed order: 401, 429 split by quota code, 400, 408, any status of
        ''' 500 or above, then a generic fallback. Only the 400 and fallback messages include the
        ''' API's own text.
        ''' </summary>
        Private Shared Function MapFriendlyMessage(statusCode As HttpStatusCode, code As String, apiMessage As String) As String
            If statusCode = HttpStatusCode.Unauthorized Then
                Return "OpenAI API Key가 올바르지 않거나 사용할 권한이 없습니다."
            End If

            ' The four named codes mean credit or a spending or usage limit is exhausted. They are
            ' the same four that IsRetryable refuses to retry. Any other 429 is treated as an
            ' ordinary rate limit.
            If statusCode = CType(429, HttpStatusCode) Then
                Select Case code
                    Case "credit_balance_exhausted"
                        Return "OpenAI 선불 크레딧이 소진되었습니다."
                    Case "organization_spend_limit_exceeded"
                        Return "OpenAI 조직 지출 한도에 도달했습니다."
                    Case "project_spend_limit_exceeded"
                        Return "OpenAI 프로젝트 지출 한도에 도달했습니다."
                    Case "organization_usage_limit_exceeded"
                        Return "OpenAI 조직 사용 한도에 도달했습니다."
                    Case Else
                        Return "OpenAI API Rate Limit에 도달했습니다. 잠시 후 다시 시도합니다."
                End Select
            End If

            If statusCode = HttpStatusCode.BadRequest Then
                Return "OpenAI 요청 형식 또는 이미지 입력이 올바르지 않습니다: " & apiMessage
            End If

            If statusCode = HttpStatusCode.RequestTimeout Then
                Return "OpenAI API 요청 시간이 초과되었습니다."
            End If

            If CInt(statusCode) >= 500 Then
                Return "OpenAI 서버가 일시적으로 요청을 처리하지 못했습니다."
            End If

            Return "OpenAI API 오류: " & apiMessage
        End Function

        ''' <summary>
        ''' A 429 is retried unless its code is one of the four quota codes, because waiting does
        ''' not restore credit or raise a limit. Otherwise only 408, 409, 500, 502, 503 and 504 are
        ''' retried, so 501, 505 and every other 4xx fail at once.
        ''' </summary>
        Private Shared Function IsRetryable(statusCode As HttpStatusCode, errorCode As String) As Boolean
            If statusCode = CType(429, HttpStatusCode) Then
                Return errorCode <> "credit_balance_exhausted" AndAlso
                    errorCode <> "organization_spend_limit_exceeded" AndAlso
                    errorCode <> "project_spend_limit_exceeded" AndAlso
                    errorCode <> "organization_usage_limit_exceeded"
            End If

            Select Case CInt(statusCode)
                Case 408, 409, 500, 502, 503, 504
                    Return True
                Case Else
                    Return False
            End Select
        End Function

        ''' <summary>
        ''' A server Retry-After header takes priority. A relative delta is used as given and an
        ''' absolute date is turned into the remaining time. Both get 100–649 ms of jitter, since
        ''' Random.Next excludes its upper bound. A date already in the past falls through to
        ''' exponential backoff.
        ''' </summary>
        Private Shared Function GetRetryDelay(response As HttpResponseMessage, attempt As Integer, random As Random) As TimeSpan
            If response.Headers.RetryAfter IsNot Nothing Then
                If response.Headers.RetryAfter.Delta.HasValue Then
                    Return response.Headers.RetryAfter.Delta.Value + TimeSpan.FromMilliseconds(random.Next(100, 650))
                End If

                If response.Headers.RetryAfter.Date.HasValue Then
                    Dim delay = response.Headers.RetryAfter.Date.Value.UtcDateTime - DateTime.UtcNow
                    If delay > TimeSpan.Zero Then
                        Return delay + TimeSpan.FromMilliseconds(random.Next(100, 650))
                    End If
                End If
            End If

            ' Backoff is 2^attempt seconds plus 250–1249 ms of jitter, capped at 60 s. For
            ' example, attempt 0 waits 1.25–2.25 s, attempt 3 waits 8.25–9.25 s, and attempt 6
            ' would be over 64 s, so it is capped to 60 s.
            Dim milliseconds = Math.Min(60000.0, (Math.Pow(2, attempt) * 1000.0) + random.Next(250, 1250))
            Return TimeSpan.FromMilliseconds(milliseconds)
        End Function

        ''' <summary>
        ''' Returns 0 when the token is missing, null or not a plain integer, so absent usage data
        ''' never fails a translation. A decimal such as "12.5" also yields 0, because
        ''' NumberStyles.Integer rejects it.
        ''' </summary>
        Private Shared Function GetIntValue(json As JObject, path As String) As Integer
            Dim token = json.SelectToken(path)
            If token Is Nothing OrElse token.Type = JTokenType.Null Then Return 0

            Dim value As Integer
            If Integer.TryParse(token.ToString(), NumberStyles.Integer, CultureInfo.InvariantCulture, value) Then
                Return value
            End If

            Return 0
        End Function

        ''' <summary>
        ''' Walks the output array in order and skips items that are not of type "message". The
        ''' first output_text content found is returned, even if later items also carry text. A
        ''' refusal met before any output_text throws instead of returning. If no text is found, the
        ''' result is an empty string, which both callers treat as a failure.
        ''' </summary>
        Private Shared Function ExtractOutputText(responseJson As JObject) As String
            Dim outputItems = TryCast(responseJson("output"), JArray)
            If outputItems Is Nothing Then Return String.Empty

            For Each outputItemToken In outputItems.OfType(Of JObject)()
                If String.Equals(outputItemToken.Value(Of String)("type"), "message", StringComparison.Ordinal) Then
                    Dim contentItems = TryCast(outputItemToken("content"), JArray)
                    If contentItems Is Nothing Then Continue For

                    For Each contentToken In contentItems.OfType(Of JObject)()
                        Dim contentType = contentToken.Value(Of String)("type")
                        If String.Equals(contentType, "refusal", StringComparison.Ordinal) Then
                            Throw New InvalidOperationException("OpenAI가 요청 처리를 거부했습니다: " & contentToken.Value(Of String)("refusal"))
                        End If

                        If String.Equals(contentType, "output_text", StringComparison.Ordinal) Then
                            Return If(contentToken.Value(Of String)("text"), String.Empty)
                        End If
                    Next
                End If
            Next

            Return String.Empty
        End Function

        ''' <summary>
        ''' Trims and lower-cases the value, so " HIGH " becomes "high". Blank or unknown values
        ''' fall back to "original", meaning the API always receives one of the four accepted detail
        ''' levels.
        ''' </summary>
        Private Shared Function NormalizeDetail(value As String) As String
            If String.IsNullOrWhiteSpace(value) Then Return "original"

            Select Case value.Trim().ToLowerInvariant()
                Case "low", "high", "original", "auto"
                    Return value.Trim().ToLowerInvariant()
                Case Else
                    Return "original"
            End Select
        End Function

        ''' <summary>
        ''' Indexes the regions returned by the model by ID for the merge in TranslateAsync. Null
        ''' entries are skipped. For a duplicate ID the first occurrence wins and later ones are
        ''' silently dropped, and a null input gives an empty map, so every original region is then
        ''' marked as missing.
        ''' </summary>
        Private Shared Function BuildRegionMap(regions As IEnumerable(Of TranslationRegion)) As Dictionary(Of Integer, TranslationRegion)
            Dim result As New Dictionary(Of Integer, TranslationRegion)()
            If regions Is Nothing Then Return result

            For Each item In regions
                If item Is Nothing Then Continue For
                If Not result.ContainsKey(item.Id) Then result.Add(item.Id, item)
            Next

            Return result
        End Function

        ''' <summary>
        ''' Each enum value maps to a Korean style instruction that is sent in the prompt payload.
        ''' Any value not named here, including the default style, falls to the product-description
        ''' wording in Case Else.
        ''' </summary>
        Private Shared Function GetStyleInstruction(style As TranslationStyle) As String
            Select Case style
                Case TranslationStyle.Literal
                    Return "정확한 직역. 의미를 추가하거나 삭제하지 않는다."
                Case TranslationStyle.Natural
                    Return "자연스럽고 매끄러운 현지어 번역."
                Case TranslationStyle.Marketing
                    Return "상품 광고 문맥에 자연스럽게 맞추되 원문에 없는 과장이나 스펙은 만들지 않는다."
                Case TranslationStyle.Custom
                    Return "사용자 지정 지시를 우선하되 제품 정보 보존 규칙은 반드시 지킨다."
                Case Else
                    Return "온라인 쇼핑몰 상품 상세페이지에 자연스러운 상품설명형 번역."
            End Select
        End Function

        ''' <summary>
        ''' Sent as the request's "instructions". Several rules support the merge in TranslateAsync:
        ''' keep IDs unchanged, return one result per region, and never merge regions. The merge
        ''' still copes when the model breaks them.
        ''' </summary>
        Private Shared Function BuildSystemPrompt() As String
            Return String.Join(Environment.NewLine,
"You localize text found in e-commerce product images.",
"Use the supplied OCR region IDs. Never invent or change region IDs.",
"Use the image only for semantic context. Do not infer pixel coordinates.",
"Never alter numbers, capacities, model numbers, SKU, URLs, email, phone numbers, units, certification marks, or brand names unless an explicit fixed dictionary says so.",
"Do not invent claims or specifications that are not in the source.",
"Keep safety prohibitions and care instructions explicit. When targeting Korean, hand wash for drinkware means 손세척, not laundry or 손세탁.",
"Do not add temperature, cooling, waterproofing, certification, or performance claims to general lifestyle phrases.",
"Preserve protected terms exactly.",
"If a region is a logo, certification mark, barcode/QR, URL, model identifier, or uncertain brand, set preserveOriginal=true.",
"For a mixed descriptive label and identifier (for example Model: NW-500, 型号 NW-500, 型番 NW-500), translate the label, keep the identifier exact, and set preserveOriginal=false.",
"Return one region result for every supplied OCR region.",
"Never merge text from different region IDs and never move content conceptually between regions.",
"Preserve the supplied line/region segmentation. Use surrounding regions only as semantic context.",
"Keep each translation concise so it can fit inside the original OCR rectangle; prefer shorter natural wording over explanatory wording.",
"translatedText must be only the localized text for that region.",
"warning must be an empty string when there is no issue.")
        End Function

        ''' <summary>
        ''' Strict json_schema mode requires every property to be listed in "required" and
        ''' "additionalProperties" to be false at each object level. Adding a field therefore means
        ''' updating both the properties and the required array. The property names must also keep
        ''' matching ImageTranslationResult and TranslationRegion, because the reply is deserialized
        ''' straight into them.
        ''' </summary>
        Private Shared Function BuildSchema() As JObject
            Dim regionSchema As New JObject(
                New JProperty("id", New JObject(New JProperty("type", "integer"))),
                New JProperty("originalText", New JObject(New JProperty("type", "string"))),
                New JProperty("translatedText", New JObject(New JProperty("type", "string"))),
                New JProperty("confidence", New JObject(
                    New JProperty("type", "number"),
                    New JProperty("minimum", 0),
                    New JProperty("maximum", 1))),
                New JProperty("textType", New JObject(New JProperty("type", "string"))),
                New JProperty("preserveOriginal", New JObject(New JProperty("type", "boolean"))),
                New JProperty("warning", New JObject(New JProperty("type", "string"))))

            Dim schema As New JObject(
                New JProperty("type", "object"),
                New JProperty("properties", New JObject(
                    New JProperty("sourceLanguage", New JObject(New JProperty("type", "string"))),
                    New JProperty("targetLanguage", New JObject(New JProperty("type", "string"))),
                    New JProperty("regions", New JObject(
                        New JProperty("type", "array"),
                        New JProperty("items", New JObject(
                            New JProperty("type", "object"),
                            New JProperty("properties", regionSchema),
                            New JProperty("required", New JArray("id", "originalText", "translatedText", "confidence", "textType", "preserveOriginal", "warning")),
                            New JProperty("additionalProperties", False))))))),
                New JProperty("required", New JArray("sourceLanguage", "targetLanguage", "regions")),
                New JProperty("additionalProperties", False))

            Return New JObject(
                New JProperty("type", "json_schema"),
                New JProperty("name", "image_translation_result"),
                New JProperty("strict", True),
                New JProperty("schema", schema))
        End Function

        ''' <summary>
        ''' Loads the stored key and defers to the overload below. This lets a key be tested before
        ''' it is saved.
        ''' </summary>
        Public Async Function TestConnectionAsync(model As String, cancellationToken As CancellationToken) As Task
            Dim apiKey = _apiKeyManager.Load()
            If String.IsNullOrWhiteSpace(apiKey) Then Throw New InvalidOperationException("OpenAI API Key가 없습니다.")
            Await TestConnectionAsync(model, apiKey, cancellationToken).ConfigureAwait(False)
        End Function

        ''' <summary>
        ''' Sends a tiny request capped at 32 output tokens with store=false. It passes maxRetries
        ''' 1, so at most two attempts are made. Success only requires that some output text comes
        ''' back; its content is not checked.
        ''' </summary>
        Public Async Function TestConnectionAsync(model As String, apiKey As String, cancellationToken As CancellationToken) As Task
            If String.IsNullOrWhiteSpace(apiKey) Then Throw New InvalidOperationException("OpenAI API Key가 없습니다.")

            Dim body As New JObject(
                New JProperty("model", model),
                New JProperty("store", False),
                New JProperty("input", "Reply with exactly OK."),
                New JProperty("max_output_tokens", 32))

            ' Any API error surfaces here as the OpenAiApiException, TimeoutException or
            ' IOException raised by SendWithRetryAsync.
            Dim response = Await SendWithRetryAsync(body, apiKey, 1, cancellationToken).ConfigureAwait(False)
            If String.IsNullOrWhiteSpace(ExtractOutputText(response)) Then
                Throw New InvalidDataException("OpenAI 응답 본문에 텍스트가 없습니다.")
            End If
        End Function

        Public Async Function TranslateAsync(image As System.Drawing.Bitmap,
                                             regions As IReadOnlyList(Of TranslationRegion),
                                             settings As AppSettings,
                                             cancellationToken As CancellationToken) As Task(Of ImageTranslationResult)
            If image Is Nothing Then Throw New ArgumentNullException(NameOf(image))
            If regions Is Nothing Then Throw New ArgumentNullException(NameOf(regions))
            If settings Is Nothing Then Throw New ArgumentNullException(NameOf(settings))

            ' An empty region list returns at once with only the languages and model set. No key
            ' is loaded and no request is sent, so token counts stay zero.
            If regions.Count = 0 Then
                Return New ImageTranslationResult With {
                    .SourceLanguage = settings.SourceLanguage,
                    .TargetLanguage = settings.TargetLanguage,
                    .Model = settings.SelectedModel
                }
            End If

            Dim apiKey = _apiKeyManager.Load()
            If String.IsNullOrWhiteSpace(apiKey) Then Throw New InvalidOperationException("OpenAI API Key가 없습니다.")

            ' The image is re-encoded as JPEG at quality 92 and embedded inline as a base64 data
            ' URL, so the request size grows with the image.
            Dim jpegBytes = ImageUtility.ToJpegBytes(image, 92)
            Dim imageDataUrl = "data:image/jpeg;base64," & Convert.ToBase64String(jpegBytes)

            Dim regionArray As New JArray()
            ' Coordinates and OCR confidence are sent with each region as context, even though the
            ' prompt tells the model not to infer pixel positions. The ID is the key the merge
            ' relies on.
            For Each region In regions
                regionArray.Add(New JObject(
                    New JProperty("id", region.Id),
                    New JProperty("text", If(region.OriginalText, String.Empty)),
                    New JProperty("confidence", region.Confidence),
                    New JProperty("x", region.X),
                    New JProperty("y", region.Y),
                    New JProperty("width", region.Width),
                    New JProperty("height", region.Height)))
            Next

            ' Null settings collections become empty ones so the JSON always has protectedTerms as
            ' an array and fixedDictionary as an object.
            Dim protectedTerms As IEnumerable(Of String) = If(settings.ProtectedTerms, New List(Of String)())
            Dim fixedDictionary As IDictionary(Of String, String) = If(settings.FixedDictionary, New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase))

            ' Null languages default to "auto" for the source and "ko-KR" for the target. The
            ' whole payload is serialized into a single compact JSON string and sent as the text
            ' part next to the image.
            Dim promptPayload As New JObject(
                New JProperty("sourceLanguage", If(settings.SourceLanguage, "auto")),
                New JProperty("targetLanguage", If(settings.TargetLanguage, "ko-KR")),
                New JProperty("translationStyle", GetStyleInstruction(settings.TranslationStyle)),
                New JProperty("protectedTerms", JArray.FromObject(protectedTerms)),
                New JProperty("fixedDictionary", JObject.FromObject(fixedDictionary)),
                New JProperty("customInstruction", If(settings.CustomPrompt, String.Empty)),
                New JProperty("ocrRegions", regionArray))

            Dim content As New JArray(
                New JObject(
                    New JProperty("type", "input_text"),
                    New JProperty("text", promptPayload.ToString(Formatting.None))),
                New JObject(
                    New JProperty("type", "input_image"),
                    New JProperty("image_url", imageDataUrl),
                    New JProperty("detail", NormalizeDetail(settings.ImageDetail))))

            Dim input As New JArray(New JObject(
                New JProperty("role", "user"),
                New JProperty("content", content)))

            Dim body As New JObject(
                New JProperty("model", settings.SelectedModel),
                New JProperty("store", False),
                New JProperty("instructions", BuildSystemPrompt()),
                New JProperty("input", input),
                New JProperty("text", New JObject(New JProperty("format", BuildSchema()))))

            _logger.Ai(String.Format(CultureInfo.InvariantCulture, "OpenAI 번역 요청: model={0}, regions={1}", settings.SelectedModel, regions.Count))
            ' The retry budget comes from settings.MaxRetryCount. A value of 0 means one attempt
            ' only, and a value of N allows up to N+1 requests.
            Dim response = Await SendWithRetryAsync(body, apiKey, settings.MaxRetryCount, cancellationToken).ConfigureAwait(False)

            Dim outputText = ExtractOutputText(response)
            If String.IsNullOrWhiteSpace(outputText) Then
                Throw New InvalidDataException("OpenAI 응답에서 구조화 출력 텍스트를 찾지 못했습니다.")
            End If

            ' The output text is expected to match the strict schema. Malformed JSON makes
            ' DeserializeObject throw, and a literal null reply returns Nothing, which is rejected
            ' on the next line.
            Dim result = JsonConvert.DeserializeObject(Of ImageTranslationResult)(outputText)
            If result Is Nothing Then Throw New InvalidDataException("OpenAI 구조화 응답을 해석하지 못했습니다.")
            If result.Regions Is Nothing Then result.Regions = New List(Of TranslationRegion)()

            result.Model = settings.SelectedModel
            result.InputTokens = GetIntValue(response, "usage.input_tokens")
            result.OutputTokens = GetIntValue(response, "usage.output_tokens")
            result.TotalTokens = GetIntValue(response, "usage.total_tokens")
            ' Set to 1 regardless of how many retries SendWithRetryAsync needed. The token counts
            ' also come only from the final successful reply.
            result.ApiRequestCount = 1
            result.CompletedAt = DateTime.Now

            Dim aiRegionMap = BuildRegionMap(result.Regions)
            Dim merged As New List(Of TranslationRegion)()
            ' The output follows the original list's order and count. AI regions whose IDs were
            ' never sent are dropped. Geometry and other fields come from CloneRegion of the
            ' original, and only the translation fields are taken from the AI.
            For Each original In regions
                Dim clone = original.CloneRegion()
                Dim aiRegion As TranslationRegion = Nothing
                If aiRegionMap.TryGetValue(original.Id, aiRegion) Then
                    clone.TranslatedText = aiRegion.TranslatedText
                    clone.PreserveOriginal = aiRegion.PreserveOriginal
                    clone.TextType = aiRegion.TextType
                    clone.Warning = aiRegion.Warning
                    ' The lower of the two confidences is kept. For example, OCR 0.9 and AI 0.6
                    ' gives 0.6, so either side's doubt carries through.
                    clone.Confidence = Math.Min(original.Confidence, aiRegion.Confidence)
                Else
                    clone.TranslatedText = original.OriginalText
                    clone.PreserveOriginal = True
                    clone.Warning = "AI 응답에서 해당 영역이 누락되었습니다."
                    clone.ReviewRequired = True
                End If
                merged.Add(clone)
            Next

            result.Regions = merged
            Return result
        End Function

        ''' <summary>
        ''' Sends the body and returns the parsed success JSON, retrying transient failures until
        ''' maxRetries or a 240-second total budget is used up. The budget is measured from the
        ''' first attempt and includes waits. Cancelling the caller's token ends the loop at the
        ''' next check, during a send, or during a wait.
        ''' </summary>
        Private Async Function SendWithRetryAsync(body As JObject, apiKey As String, maxRetries As Integer, cancellationToken As CancellationToken) As Task(Of JObject)
            Dim attempt = 0
            Dim random As New Random()
            Dim timer = Stopwatch.StartNew()

            Do
                cancellationToken.ThrowIfCancellationRequested()
                ' A new request message is built on every pass because an HttpRequestMessage
                ' cannot be sent twice. The body is re-serialized each time.
                Using request As New HttpRequestMessage(HttpMethod.Post, Endpoint)
                    request.Headers.Authorization = New AuthenticationHeaderValue("Bearer", apiKey)
                    request.Headers.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
                    request.Content = New StringContent(body.ToString(Formatting.None), Encoding.UTF8, "application/json")

                    Dim delay As TimeSpan = TimeSpan.Zero
                    Dim retryMessage As String = String.Empty
                    Dim retryException As Exception = Nothing

                    Try
                        Using response = Await Http.SendAsync(request, HttpCompletionOption.ResponseContentRead, cancellationToken).ConfigureAwait(False)
                            Dim responseText = Await response.Content.ReadAsStringAsync().ConfigureAwait(False)

                            If response.IsSuccessStatusCode Then
                                ' A success body that is not valid JSON throws a
                                ' JsonReaderException here, and it is not retried.
                                Return JObject.Parse(responseText)
                            End If

                            Dim apiException = CreateApiException(response.StatusCode, responseText)
                            ' Non-retryable errors, and retryable ones once attempt reaches
                            ' maxRetries, are thrown as the mapped API exception.
                            If Not IsRetryable(response.StatusCode, apiException.ErrorCode) OrElse attempt >= maxRetries Then
                                Throw apiException
                            End If

                            delay = GetRetryDelay(response, attempt, random)
                            Dim nextElapsed = timer.Elapsed
                            ' If the server-requested wait would push total time past 240 s, the
                            ' API error is thrown now instead of sleeping.
                            If nextElapsed.TotalSeconds + delay.TotalSeconds > 240 Then
                                Throw apiException
                            End If

                            retryMessage = String.Format(CultureInfo.InvariantCulture, "OpenAI 일시 오류 재시도: HTTP {0}, {1:0.0}s 후 재시도 ({2}/{3})", CInt(response.StatusCode), delay.TotalSeconds, attempt + 1, maxRetries)
                        End Using
                    Catch ex As TaskCanceledException When Not cancellationToken.IsCancellationRequested
                        If attempt >= maxRetries Then
                            Throw New TimeoutException("OpenAI API 요청 시간이 초과되었습니다.", ex)
                        End If
                        ' Timeout and connection retries use 2^attempt seconds plus 150–899 ms,
                        ' capped at 30 s. For example, attempt 1 waits 2.15–2.9 s.
                        delay = TimeSpan.FromMilliseconds(Math.Min(30000, Math.Pow(2, attempt) * 1000 + random.Next(150, 900)))
                        retryException = New TimeoutException("OpenAI API 요청 재시도 제한시간을 초과했습니다.", ex)
                        retryMessage = String.Format(CultureInfo.InvariantCulture, "OpenAI 요청 시간초과 재시도: {0:0.0}s 후 재시도 ({1}/{2})", delay.TotalSeconds, attempt + 1, maxRetries)
                    Catch ex As HttpRequestException
                        If attempt >= maxRetries Then
                            Throw New IOException("OpenAI API에 연결할 수 없습니다.", ex)
                        End If
                        delay = TimeSpan.FromMilliseconds(Math.Min(30000, Math.Pow(2, attempt) * 1000 + random.Next(150, 900)))
                        retryException = New IOException("OpenAI API 연결 재시도 제한시간을 초과했습니다.", ex)
                        retryMessage = String.Format(CultureInfo.InvariantCulture, "OpenAI 연결 오류 재시도: {0:0.0}s 후 재시도 ({1}/{2})", delay.TotalSeconds, attempt + 1, maxRetries)
                    End Try

                    ' Every retry path sets a positive delay, so reaching here means another
                    ' attempt. The budget is checked again with the current elapsed time. Timeout
                    ' and connection cases throw their prepared exception, while HTTP cases throw
                    ' a generic TimeoutException.
                    If delay > TimeSpan.Zero Then
                        Dim currentElapsed = timer.Elapsed
                        If currentElapsed.TotalSeconds + delay.TotalSeconds > 240 Then
                            If retryException IsNot Nothing Then Throw retryException
                            Throw New TimeoutException("OpenAI API 재시도 제한시간을 초과했습니다.")
                        End If

                        If Not String.IsNullOrWhiteSpace(retryMessage) Then _logger.Ai(retryMessage)
                        ' The wait honours the caller's token, so cancelling during backoff throws
                        ' at once instead of starting another attempt.
                        Await Task.Delay(delay, cancellationToken).ConfigureAwait(False)
                    End If
                End Using

                ' The counter only advances after a failed attempt and its wait. It feeds both the
                ' backoff exponent and the maxRetries comparison above.
                attempt += 1
            Loop
        End Function
    End Class
End Namespace
