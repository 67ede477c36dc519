Imports ShoppingImageAiPro.Models
Imports ShoppingImageAiPro.Services

Partial Public Class MainForm
    ''' <summary>
    ''' Created by PrepareAi the first time its checks pass, then reused. Every caller here runs
    ''' PrepareAi first, so the pipeline is set before use.
    ''' </summary>
    Private _pipeline As TranslationPipeline

    ''' <summary>
    ''' The AI notice is shown once (OK is remembered); without a stored key the user is sent to
    ''' the File tab.
    ''' </summary>
    Private Function PrepareAi() As Boolean
        ' The acceptance is saved before the key check. A user who accepts but has no stored key
        ' is therefore not shown the notice again.
        If Not _settings.AiNoticeAccepted Then
            If MessageBox.Show(Me, "AI 번역을 실행하면 체크한 이미지와 인식된 문구가 분석을 위해 OpenAI API로 직접 전송됩니다." & Environment.NewLine &
                               "API 사용 요금은 입력한 OpenAI API Key의 계정에 청구됩니다. 계속하시겠습니까?",
                               "AI 번역 안내", MessageBoxButtons.OKCancel, MessageBoxIcon.Information) <> DialogResult.OK Then Return False
            _settings.AiNoticeAccepted = True
            SaveSettings()
        End If
        ' Only a non-blank stored key is required here; the key itself is not tested.
        If String.IsNullOrWhiteSpace(New ApiKeyManager().Load()) Then
            MessageBox.Show(Me, "저장된 OpenAI API Key가 없습니다. '파일/설정' 탭에서 API Key를 저장하세요.", "AI 번역", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return False
        End If
        If _pipeline Is Nothing Then _pipeline = New TranslationPipeline(_logger)
        Return True
    End Function

    ''' <summary>
    ''' This runs inside RunItemsAsync's loop. The request and token counters are added only when
    ''' AnalyzeAsync returns True. AiTranslated counts every item whose call ends without an
    ''' exception. An exception skips both, and RunItemsAsync then marks the item Failed.
    ''' </summary>
    Private Async Function TranslateItemAsync(item As ImageWorkItem, settings As AppSettings, reanalyze As Boolean, batch As BatchSummary, token As CancellationToken) As Task
        If Await _pipeline.AnalyzeAsync(item, settings, reanalyze, token) Then
            batch.AiRequests += item.Translation.ApiRequestCount
            batch.InputTokens += item.Translation.InputTokens
            batch.OutputTokens += item.Translation.OutputTokens
        End If
        batch.AiTranslated += 1
    End Function

    Private Async Sub AnalyzeCurrentAsync(reanalyze As Boolean)
        ' The checked rows are checked for before PrepareAi, so the notice and key message never
        ' appear when there is nothing to send.
        Dim items = _items.Where(Function(i) i.SelectedForAi).ToList()
        If items.Count = 0 Then
            MessageBox.Show(Me, "AI 분석할 이미지를 체크하세요.", "AI 분석", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        If Not PrepareAi() Then Return
        ' Holding _settings in a local keeps the whole run on the object current at its start,
        ' even if LoadPreset or LoadProject assign a new one meanwhile.
        Dim settings = _settings
        Dim summary = Await RunItemsAsync(items, Function(item, batch, token) TranslateItemAsync(item, settings, reanalyze, batch, token))
        ' Reloads the preview so the shown item's regions come from its updated translation.
        ShowItem(_currentItem)
        ShowSummary(If(reanalyze, "AI 다시 분석", "AI 분석"), summary)
    End Sub

    Private Async Sub TranslateSelectedRegionAsync(sender As Object, e As EventArgs)
        Dim region = _preview.SelectedRegion
        If _currentItem Is Nothing OrElse region Is Nothing Then
            MessageBox.Show(Me, "미리보기에서 번역할 영역을 선택하세요.", "영역 번역", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        If Not PrepareAi() Then Return
        ' Disabling the button stops a second request for the same region, and Finally enables it
        ' again after success or failure. The call gets CancellationToken.None, so 중지 does not
        ' reach it.
        _btnTranslateRegion.Enabled = False
        _lblStatus.Text = "선택 영역을 번역하고 있습니다..."
        Try
            Await _pipeline.TranslateRegionAsync(_currentItem.FilePath, region, _settings, CancellationToken.None)
            ' Feeds the region back into the editor boxes so they show its texts as they are after
            ' the pipeline call.
            PreviewSelectedRegionChanged(region)
            _preview.Invalidate()
            RefreshTranslatedView()
            _lblStatus.Text = "선택 영역 번역 완료"
        Catch ex As Exception
            ' The log gets the full exception text, while the label and the dialog get only the
            ' sanitized message.
            _logger.Error("영역 번역 실패: " & ex.ToString())
            _lblStatus.Text = AppLogger.Sanitize(ex.Message)
            ShowWarning("영역 번역", ex)
        Finally
            _btnTranslateRegion.Enabled = True
        End Try
    End Sub

    Private Async Sub RunBatchAsync(sender As Object, e As EventArgs)
        ' ToList takes a snapshot, so the run walks a fixed list even if _items changes.
        Await RunMixedBatchAsync(_items.ToList(), "AI/혼합 일괄처리")
    End Sub

    Private Async Sub RetryFailedAsync(sender As Object, e As EventArgs)
        ' Only Failed items are taken; Cancelled and ReviewRequired ones are left out.
        Dim failed = _items.Where(Function(i) i.Status = ImageJobStatus.Failed).ToList()
        If failed.Count = 0 Then
            MessageBox.Show(Me, "실패한 항목이 없습니다.", "실패항목 재시도", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Await RunMixedBatchAsync(failed, "실패항목 재시도")
    End Sub

    ''' <summary>
    ''' A checked item is translated (a matching translation is reused), rendered, processed and
    ''' saved; an unchecked one is only processed and saved.
    ''' </summary>
    Private Async Function RunMixedBatchAsync(items As List(Of ImageWorkItem), title As String) As Task
        If items.Count = 0 OrElse Not EnsureOutputFolder() Then Return
        ' The notice and the key are required only when at least one item is checked for AI, so a
        ' run of unchecked items needs no key.
        If items.Any(Function(i) i.SelectedForAi) AndAlso Not PrepareAi() Then Return
        Dim settings = _settings
        ' One reserved set is computed for the whole run and handed to every ProcessAndSave call
        ' in it.
        Dim usedPaths = ReservedOutputPaths(items)
        Dim summary = Await RunItemsAsync(items,
            Async Function(item, batch, token)
                If Not item.SelectedForAi Then
                    Await ProcessGeneralAsync(item, settings, usedPaths, batch, token)
                    Return
                End If
                Await TranslateItemAsync(item, settings, False, batch, token)
                ' The review flag is read before SetStatus overwrites Status with Rendering.
                ' Without it, a ReviewRequired result from the analysis would end as Completed.
                Dim review = item.Status = ImageJobStatus.ReviewRequired
                SetStatus(item, ImageJobStatus.Rendering, "렌더링")
                ' Rendering runs whatever AnalyzeAsync returned. The token only stops Task.Run
                ' from starting the work; once started, ProcessAndSave is not given it, so 중지
                ' waits for the current image.
                Await Task.Run(Function() ImageRenderer.ProcessAndSave(item, settings, True, usedPaths), token)
                SetStatus(item, If(review, ImageJobStatus.ReviewRequired, ImageJobStatus.Completed), If(review, "검토필요", "완료"))
            End Function)
        ShowItem(_currentItem)
        ShowSummary(title, summary)
    End Function

    Private Sub SaveApiKey(sender As Object, e As EventArgs)
        Try
            ' Call is needed because a VB statement cannot begin with New. Any exception from Save
            ' is shown as a warning instead of escaping the handler.
            Call New ApiKeyManager().Save(_txtApiKey.Text)
            MessageBox.Show(Me, "API Key를 이 PC에 저장했습니다.", "OpenAI API Key", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            ShowWarning("OpenAI API Key", ex)
        End Try
    End Sub

    Private Sub DeleteApiKey(sender As Object, e As EventArgs)
        Call New ApiKeyManager().Delete()
        _txtApiKey.Clear()
        MessageBox.Show(Me, "저장된 API Key를 삭제했습니다.", "OpenAI API Key", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    Private Async Sub TestApiKeyAsync(sender As Object, e As EventArgs)
        _lblStatus.Text = "OpenAI 연결을 확인하고 있습니다..."
        Try
            ' Tests the trimmed key from the text box, not the stored one, so a key can be tried
            ' before it is saved. The model comes from the current settings.
            Await New OpenAiTranslationService(New ApiKeyManager(), _logger).TestConnectionAsync(_settings.SelectedModel, _txtApiKey.Text.Trim(), CancellationToken.None)
            _lblStatus.Text = "OpenAI 연결 성공"
            MessageBox.Show(Me, "OpenAI API에 연결했습니다. (" & _settings.SelectedModel & ")", "연결 테스트", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            _lblStatus.Text = "OpenAI 연결 실패"
            ShowWarning("연결 테스트", ex)
        End Try
    End Sub
End Class
