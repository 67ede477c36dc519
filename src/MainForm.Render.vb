Imports ShoppingImageAiPro.Models
Imports ShoppingImageAiPro.Services

Partial Public Class MainForm
    ''' <summary>
    ''' Set only while RunItemsAsync runs and Nothing otherwise; StopWork cancels through it.
    ''' </summary>
    Private _cts As CancellationTokenSource

    Private Shared Sub SetStatus(item As ImageWorkItem, status As ImageJobStatus, message As String)
        ' Shared, so worker lambdas call it too. ItemPropertyChanged moves each resulting row
        ' update onto the UI thread.
        item.Status = status
        item.StatusMessage = message
    End Sub

    Private Shared Function HasTranslation(item As ImageWorkItem) As Boolean
        ' False for a missing translation or an empty region list; saving then processes the image
        ' without rendering text.
        Return item.Translation IsNot Nothing AndAlso item.Translation.Regions IsNot Nothing AndAlso item.Translation.Regions.Count > 0
    End Function

    ''' <summary>
    ''' In the 번역본 view the preview shows the current item rendered with its regions as they are now.
    ''' </summary>
    Private Sub RefreshTranslatedView()
        ' Does nothing outside the translated view. The source is reloaded from disk each time, so
        ' every edit renders from the original pixels.
        If _currentItem Is Nothing OrElse Not _preview.IsTranslatedView Then Return
        Try
            Using source = ImageUtility.LoadBitmapUnlocked(_currentItem.FilePath)
                _preview.SetTranslatedImage(ImageRenderer.RenderTranslation(source, _currentItem.Translation, _settings))
            End Using
        Catch ex As Exception
            ' Drawing errors go only to the status label, since this runs after every small edit.
            _lblStatus.Text = AppLogger.Sanitize("번역본을 그릴 수 없습니다: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Shows a failure's message; an argument error shows its first line, without the parameter
    ''' name that the framework adds.
    ''' </summary>
    Private Sub ShowWarning(title As String, ex As Exception)
        ' For example, a message "Name is empty" followed by a parameter line splits on the line
        ' feed into "Name is empty" plus a carriage return, which TrimEnd removes.
        Dim message = If(TypeOf ex Is ArgumentException, ex.Message.Split(ControlChars.Lf)(0).TrimEnd(), ex.Message)
        MessageBox.Show(Me, AppLogger.Sanitize(message), title, MessageBoxButtons.OK, MessageBoxIcon.Warning)
    End Sub

    Private Function RequireCurrentItem() As Boolean
        If _currentItem IsNot Nothing Then Return True
        MessageBox.Show(Me, "목록에서 이미지를 선택하세요.", ProductInfo.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Return False
    End Function

    ''' <summary>
    ''' An empty output folder is asked for once and kept in the settings; False when cancelled.
    ''' </summary>
    Private Function EnsureOutputFolder() As Boolean
        If String.IsNullOrWhiteSpace(_settings.OutputFolder) Then
            Using dialog As New FolderBrowserDialog() With {.Description = "결과 이미지를 저장할 폴더를 선택하세요."}
                If dialog.ShowDialog(Me) <> DialogResult.OK Then Return False
                ' The text box and the setting are updated together, so the form shows the chosen
                ' folder.
                _txtOutputFolder.Text = dialog.SelectedPath
                _settings.OutputFolder = dialog.SelectedPath
            End Using
        End If
        ' Runs on every call and does nothing for an existing folder. Nothing is caught here, so a
        ' folder that cannot be created raises to the caller.
        Directory.CreateDirectory(_settings.OutputFolder)
        Return True
    End Function

    Private Async Sub SaveCurrentTranslatedImage(sender As Object, e As EventArgs)
        If Not RequireCurrentItem() OrElse Not EnsureOutputFolder() Then Return
        Dim item = _currentItem
        Dim settings = _settings
        ' Only this item counts as running, so its own earlier output is not reserved, while the
        ' outputs of all other listed items are.
        Dim reserved = ReservedOutputPaths({item})
        Try
            ' Text is rendered only when the item has at least one region, and either way the item
            ' is marked Completed. This save does not go through RunItemsAsync, so SetBusy is not
            ' applied.
            Dim outputPath = Await Task.Run(Function() ImageRenderer.ProcessAndSave(item, settings, HasTranslation(item), reserved))
            SetStatus(item, ImageJobStatus.Completed, "완료")
            MessageBox.Show(Me, "저장했습니다: " & outputPath, "현재 번역본 저장", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            _logger.Error("현재 번역본 저장 실패: " & ex.ToString())
            ShowWarning("현재 번역본 저장", ex)
        End Try
    End Sub

    Private Sub OpenCompare(sender As Object, e As EventArgs)
        If Not RequireCurrentItem() Then Return
        Try
            ' All three are disposed in reverse order when the dialog closes, so the rendered
            ' bitmap outlives the form that shows it.
            Using source = ImageUtility.LoadBitmapUnlocked(_currentItem.FilePath),
                  rendered = ImageRenderer.RenderTranslation(source, _currentItem.Translation, _settings),
                  form As New CompareForm(_currentItem.FilePath, rendered)
                form.ShowDialog(Me)
            End Using
        Catch ex As Exception
            ShowWarning("좌우 비교", ex)
        End Try
    End Sub

    Private Sub PreviewSelectedRegionChanged(region As TranslationRegion)
        ' With no region, both text boxes are cleared and the style controls keep their last
        ' values.
        _txtOriginal.Text = If(region Is Nothing, String.Empty, region.OriginalText)
        _txtTranslated.Text = If(region Is Nothing, String.Empty, region.TranslatedText)
        If region Is Nothing Then Return
        ' A font missing from the list gives index -1, which leaves the box with no selection.
        _cmbFont.SelectedIndex = _cmbFont.Items.IndexOf(region.FontName)
        SetNumber(_nudFontSize, CDec(region.FontSize))
        ' These casts, and those in ApplyRegionEdits, require the alignment and restore-mode boxes
        ' to list items in the enums' value order.
        _cmbAlign.SelectedIndex = CInt(region.Alignment)
        _cmbRestoreMode.SelectedIndex = CInt(region.RestoreMode)
        _chkBold.Checked = region.IsBold
        _chkPreserve.Checked = region.PreserveOriginal
        _chkExclude.Checked = region.Excluded
    End Sub

    Private Sub ApplyRegionEdits(sender As Object, e As EventArgs)
        Dim region = _preview.SelectedRegion
        If region Is Nothing Then
            MessageBox.Show(Me, "미리보기에서 영역을 선택하세요.", "선택 영역 적용", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' Only the translated text is written back; the original text box is not read.
        region.TranslatedText = _txtTranslated.Text
        ' An unselected box leaves the region's font, alignment or restore mode as it was.
        If _cmbFont.SelectedItem IsNot Nothing Then region.FontName = CStr(_cmbFont.SelectedItem)
        region.FontSize = CSng(_nudFontSize.Value)
        If _cmbAlign.SelectedIndex >= 0 Then region.Alignment = CType(_cmbAlign.SelectedIndex, HorizontalTextAlignment)
        If _cmbRestoreMode.SelectedIndex >= 0 Then region.RestoreMode = CType(_cmbRestoreMode.SelectedIndex, BackgroundRestoreMode)
        region.IsBold = _chkBold.Checked
        region.PreserveOriginal = _chkPreserve.Checked
        region.Excluded = _chkExclude.Checked
        ' Redraws the region overlay, then the rendered view.
        _preview.Invalidate()
        RefreshTranslatedView()
    End Sub

    Private Sub PickTextColor(sender As Object, e As EventArgs)
        Dim region = _preview.SelectedRegion
        If region Is Nothing Then Return
        Using dialog As New ColorDialog() With {.Color = Color.FromArgb(region.TextArgb)}
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            region.TextArgb = dialog.Color.ToArgb()
            ' AutoTextColor is cleared only when a color is chosen; Cancel leaves the region
            ' unchanged and skips the refresh.
            region.AutoTextColor = False
        End Using
        RefreshTranslatedView()
    End Sub

    Private Sub PreviewRegionChanged(region As TranslationRegion)
        ' The region argument is not needed; the whole view is rendered again.
        RefreshTranslatedView()
    End Sub

    ''' <summary>
    ''' The preview adds the region to the list it was given, which is the translation's own list; an
    ''' image without a translation starts one around that list.
    ''' </summary>
    Private Sub PreviewRegionAdded(region As TranslationRegion)
        If _currentItem Is Nothing Then Return
        ' Defaults are applied before the region reaches the editor boxes and the rendering.
        TranslationPipeline.ApplyRegionDefaults(region, _settings)
        If _currentItem.Translation Is Nothing Then
            _currentItem.Translation = New ImageTranslationResult() With {
                .SourceLanguage = _settings.SourceLanguage,
                .TargetLanguage = _settings.TargetLanguage,
                .Regions = DirectCast(_preview.Regions, List(Of TranslationRegion))
            }
        End If
        PreviewSelectedRegionChanged(region)
        RefreshTranslatedView()
    End Sub

    Private Sub PreviewRegionDeleted(region As TranslationRegion)
        ' Deletion in the preview already changed the shared region list, so only the rendering is
        ' refreshed.
        RefreshTranslatedView()
    End Sub

    Private Sub BackgroundModeChanged(sender As Object, e As EventArgs)
        ' Index 2 is the custom color picked with the button. The button's state is updated even
        ' while settings are being applied.
        _btnBackgroundColor.Enabled = _cmbBackground.SelectedIndex = 2
        ' While _applyingSettings is set, the stored CanvasArgb is left alone, so a loaded color
        ' survives the box being set.
        If _applyingSettings Then Return
        ' Index 2 leaves CanvasArgb unchanged; PickBackgroundColor sets it.
        Select Case _cmbBackground.SelectedIndex
            Case 0 : _settings.CanvasArgb = Color.White.ToArgb()
            Case 1 : _settings.CanvasArgb = Color.Black.ToArgb()
            Case 3 : _settings.CanvasArgb = Color.Transparent.ToArgb()
        End Select
    End Sub

    Private Sub PickBackgroundColor(sender As Object, e As EventArgs)
        Using dialog As New ColorDialog() With {.Color = Color.FromArgb(_settings.CanvasArgb)}
            If dialog.ShowDialog(Me) = DialogResult.OK Then _settings.CanvasArgb = dialog.Color.ToArgb()
        End Using
    End Sub

    Private Sub SetBusy(busy As Boolean)
        ' These start or change work on items, so they are disabled during a run, and _btnStop is
        ' enabled in their place.
        For Each button In {_btnBatch, _btnGeneral, _btnRetryFailed, _btnAnalyze, _btnReanalyze, _btnSaveCurrent, _btnTranslateRegion}
            button.Enabled = Not busy
        Next
        ' The left panel's buttons sit in its first row; the list must not change under a batch.
        For Each actions In _listImages.Parent.Controls.OfType(Of FlowLayoutPanel)()
            actions.Enabled = Not busy
        Next
        _btnStop.Enabled = busy
    End Sub

    Private Sub ShowProgress(progress As BatchProgressInfo)
        ' Clamped to 0–100 because a ProgressBar with its default range throws for values outside
        ' it.
        _progress.Value = Math.Max(0, Math.Min(100, progress.Percent))
        _lblSummary.Text = String.Format("전체 {0} | 완료 {1} | 실패 {2} | 검토필요 {3}", progress.Total, progress.Completed, progress.Failed, progress.ReviewRequired)
    End Sub

    ''' <summary>
    ''' Runs work for each item in turn. A failure marks that item Failed and the batch goes on;
    ''' after 중지 the items not yet done become Cancelled.
    ''' </summary>
    Private Async Function RunItemsAsync(items As List(Of ImageWorkItem), work As Func(Of ImageWorkItem, BatchSummary, CancellationToken, Task)) As Task(Of BatchSummary)
        ' Summary and progress are counted separately. The summary goes to ShowSummary at the end;
        ' the progress goes to the bar and label after each item.
        Dim summary As New BatchSummary() With {.Total = items.Count}
        Dim progress As New BatchProgressInfo() With {.Total = items.Count}
        ' The token is held in a local so it can still be read after Finally disposes the source
        ' and clears _cts.
        _cts = New CancellationTokenSource()
        Dim token = _cts.Token
        SetBusy(True)
        ShowProgress(progress)
        Try
            For Each item In items
                ' After a cancel, each remaining item is marked Cancelled without running.
                ' Stopping during item 3 of 5 leaves items 4 and 5 Cancelled.
                If token.IsCancellationRequested Then
                    SetStatus(item, ImageJobStatus.Cancelled, "취소")
                    summary.Cancelled += 1
                    Continue For
                End If
                progress.Item = item
                progress.CurrentFile = Path.GetFileName(item.FilePath)
                _lblStatus.Text = progress.CurrentFile & " 처리 중..."
                Try
                    ' The work may add to the summary's AI and general counters; statuses are
                    ' counted below.
                    Await work(item, summary, token)
                Catch ex As OperationCanceledException When token.IsCancellationRequested
                    SetStatus(item, ImageJobStatus.Cancelled, "취소")
                    summary.Cancelled += 1
                    Continue For
                Catch ex As Exception
                    _logger.Error(item.FilePath & " 처리 실패: " & ex.ToString())
                    SetStatus(item, ImageJobStatus.Failed, "실패: " & AppLogger.Sanitize(ex.Message))
                End Try
                ' Counted from the status the work left. Anything other than Completed or
                ' ReviewRequired counts as a failure. Stopping during item 3 of 5, where that
                ' item's work throws a cancel exception, gives Success 2 and Cancelled 3.
                Select Case item.Status
                    Case ImageJobStatus.Completed
                        summary.Success += 1
                        progress.Completed += 1
                    Case ImageJobStatus.ReviewRequired
                        summary.ReviewRequired += 1
                        progress.ReviewRequired += 1
                    Case Else
                        summary.Failed += 1
                        progress.Failed += 1
                End Select
                ShowProgress(progress)
            Next
        Finally
            _cts.Dispose()
            _cts = Nothing
            ' SetBusy is skipped when the form closed during the run.
            If Not IsDisposed Then SetBusy(False)
        End Try
        ' Reports whether 중지 was pressed, even if every item finished.
        _lblStatus.Text = If(token.IsCancellationRequested, "작업 중지", "작업 완료")
        Return summary
    End Function

    Private Sub ShowSummary(title As String, summary As BatchSummary)
        Dim text = String.Format("전체 {0}건: 완료 {1}, 검토필요 {2}, 실패 {3}, 취소 {4}", summary.Total, summary.Success, summary.ReviewRequired, summary.Failed, summary.Cancelled)
        ' The AI line appears only when AI work was counted, so a purely general run shows one
        ' line.
        If summary.AiTranslated > 0 OrElse summary.AiRequests > 0 Then
            text &= Environment.NewLine & String.Format("AI 번역 {0}건, 일반 가공 {1}건, AI 요청 {2}회, 입력 토큰 {3:N0}, 출력 토큰 {4:N0}", summary.AiTranslated, summary.GeneralProcessed, summary.AiRequests, summary.InputTokens, summary.OutputTokens)
        End If
        ' A warning icon marks a run with at least one failure.
        MessageBox.Show(Me, text, title, MessageBoxButtons.OK, If(summary.Failed > 0, MessageBoxIcon.Warning, MessageBoxIcon.Information))
    End Sub

    Private Async Sub RunGeneralBatchAsync(sender As Object, e As EventArgs)
        ' No AI preparation is needed, because this run renders no translations.
        If _items.Count = 0 OrElse Not EnsureOutputFolder() Then Return
        Dim settings = _settings
        ' Every item counts as running, so only source files are reserved.
        Dim usedPaths = ReservedOutputPaths(_items)
        Dim summary = Await RunItemsAsync(_items.ToList(), Function(item, batch, token) ProcessGeneralAsync(item, settings, usedPaths, batch, token))
        ShowSummary("일반 일괄가공", summary)
    End Sub

    ''' <summary>
    ''' Paths no output of a run over the given items may take: every listed item's source file and
    ''' the last outputs of the listed items outside the run (one saved alone, failed ones retried).
    ''' </summary>
    Private Function ReservedOutputPaths(running As ICollection(Of ImageWorkItem)) As HashSet(Of String)
        ' Paths are compared in full form, ignoring case. For example, with items A, B and C,
        ' retrying B alone while A and C have outputs, the reserved set holds the three source
        ' files plus the outputs of A and C.
        Dim reserved As New HashSet(Of String)(_items.Select(Function(i) Path.GetFullPath(i.FilePath)), StringComparer.OrdinalIgnoreCase)
        ' VB compares Nothing as equal to String.Empty here, so items without an output are
        ' skipped either way.
        For Each other In _items.Where(Function(i) Not running.Contains(i) AndAlso i.OutputPath <> String.Empty)
            reserved.Add(Path.GetFullPath(other.OutputPath))
        Next
        Return reserved
    End Function

    Private Shared Async Function ProcessGeneralAsync(item As ImageWorkItem, settings As AppSettings, usedPaths As ISet(Of String), batch As BatchSummary, token As CancellationToken) As Task
        SetStatus(item, ImageJobStatus.Rendering, "가공 중")
        ' False means no translation is rendered. The token only keeps Task.Run from starting the
        ' work.
        Await Task.Run(Function() ImageRenderer.ProcessAndSave(item, settings, False, usedPaths), token)
        ' Counted only after the save returns. If the save throws, RunItemsAsync marks the item
        ' Failed instead.
        batch.GeneralProcessed += 1
        SetStatus(item, ImageJobStatus.Completed, "완료")
    End Function

    Private Sub StopWork(sender As Object, e As EventArgs)
        ' Only requests a stop; work already started finishes unless it observes the token.
        If _cts IsNot Nothing Then _cts.Cancel()
        _lblStatus.Text = "중지하는 중..."
    End Sub

    Private Sub OpenOutputFolder(sender As Object, e As EventArgs)
        If String.IsNullOrWhiteSpace(_settings.OutputFolder) OrElse Not Directory.Exists(_settings.OutputFolder) Then
            MessageBox.Show(Me, "결과 폴더가 설정되지 않았거나 존재하지 않습니다.", "결과폴더 열기", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Try
            ' A failure to open the folder is shown as a warning.
            Process.Start(_settings.OutputFolder)
        Catch ex As Exception
            ShowWarning("결과폴더 열기", ex)
        End Try
    End Sub
End Class
