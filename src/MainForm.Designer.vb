Imports Newtonsoft.Json
Imports ShoppingImageAiPro.Controls
Imports ShoppingImageAiPro.Models
Imports ShoppingImageAiPro.Services

Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

    Private ReadOnly _session As LoginSession
    Private ReadOnly _client As EltatecApiClient
    Private ReadOnly _logger As New AppLogger()
    Private ReadOnly _items As New List(Of ImageWorkItem)()
    Private _settings As AppSettings
    ''' <summary>
    ''' True while the settings are copied into the controls, so their change events do not copy
    ''' half-applied values back.
    ''' </summary>
    Private _applyingSettings As Boolean

    Private ReadOnly _chkWatermark As New CheckBox() With {.Text = "워터마크 사용", .AutoSize = True}
    Private ReadOnly _txtWatermarkText As New TextBox()
    Private ReadOnly _txtWatermarkImage As New TextBox()
    Private ReadOnly _nudWatermarkOpacity As New NumericUpDown() With {.Minimum = 0, .Maximum = 100}
    Private ReadOnly _nudWatermarkMargin As New NumericUpDown() With {.Minimum = 0, .Maximum = 2000}
    Private ReadOnly _nudWatermarkScale As New NumericUpDown() With {.Minimum = 1, .Maximum = 100}
    Private ReadOnly _cmbWatermarkPosition As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly _chkRepeatWatermark As New CheckBox() With {.Text = "반복(타일)", .AutoSize = True}
    Private ReadOnly _txtOutputFolder As New TextBox()
    Private ReadOnly _txtPrefix As New TextBox()
    Private ReadOnly _txtSuffix As New TextBox()
    Private ReadOnly _chkUseProductCode As New CheckBox() With {.Text = "상품코드를 파일명으로 사용", .AutoSize = True}
    Private ReadOnly _chkAppendLanguage As New CheckBox() With {.Text = "번역 이미지에 언어코드 추가", .AutoSize = True}
    Private ReadOnly _cmbModel As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly _txtCustomPrompt As New TextBox() With {.Multiline = True, .Height = 54, .ScrollBars = ScrollBars.Vertical}
    Private ReadOnly _txtProtectedTerms As New TextBox() With {.Multiline = True, .Height = 54, .ScrollBars = ScrollBars.Vertical}
    Private ReadOnly _txtFixedDictionary As New TextBox() With {.Multiline = True, .Height = 54, .ScrollBars = ScrollBars.Vertical}
    Private ReadOnly _cmbPreset As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDown}
    Private ReadOnly _txtApiKey As New TextBox() With {.UseSystemPasswordChar = True}

    Public Sub New(session As LoginSession, client As EltatecApiClient)
        _session = session
        _client = client
        _lblPreview = New Label()
        _listImages = New ListView()
        _imageList = New ImageList()
        _preview = New ImagePreviewControl()
        _progress = New ProgressBar()
        _lblSummary = New Label()
        _lblStatus = New Label()
        _btnBatch = New Button() : _btnGeneral = New Button() : _btnStop = New Button() : _btnOpenOutput = New Button()
        _btnAnalyze = New Button() : _btnReanalyze = New Button() : _btnRetryFailed = New Button() : _btnSaveCurrent = New Button()
        _cmbSourceLang = New ComboBox() : _cmbTargetLang = New ComboBox() : _cmbStyle = New ComboBox()
        _lblModel = New Label()
        _txtOriginal = New TextBox() : _txtTranslated = New TextBox()
        _cmbFont = New ComboBox()
        _nudFontSize = New NumericUpDown()
        _cmbAlign = New ComboBox()
        _chkPreserve = New CheckBox() : _chkExclude = New CheckBox() : _chkBold = New CheckBox()
        _cmbRestoreMode = New ComboBox()
        _btnTextColor = New Button() : _btnTranslateRegion = New Button()
        _chkResize = New CheckBox()
        _nudResizeW = New NumericUpDown() : _nudResizeH = New NumericUpDown()
        _chkKeepRatio = New CheckBox() : _chkMargin = New CheckBox()
        _nudMargin = New NumericUpDown()
        _cmbMarginUnit = New ComboBox()
        _chkCanvas = New CheckBox()
        _nudCanvasW = New NumericUpDown() : _nudCanvasH = New NumericUpDown()
        _cmbBackground = New ComboBox()
        _btnBackgroundColor = New Button()
        _cmbFormat = New ComboBox()
        _nudQuality = New NumericUpDown()

        _settings = LoadSettings()
        Text = ProductInfo.ProductName & " - " & session.UserName & " (사용기한 " &
            If(session.ExpireDate.HasValue, session.ExpireDate.Value.ToString("yyyy-MM-dd"), "-") & ")"
        Font = New Font("맑은 고딕", 9.0F)
        AutoScaleMode = AutoScaleMode.Dpi
        BackColor = UiTheme.PageBackColor
        MinimumSize = New Size(1100, 700)
        UiTheme.TryApplyWindowIcon(Me)
        Size = New Size(Math.Max(1100, _settings.WindowWidth), Math.Max(700, _settings.WindowHeight))
        ' -1 means the window has no stored place yet and opens centred.
        If _settings.WindowX < 0 OrElse _settings.WindowY < 0 Then
            StartPosition = FormStartPosition.CenterScreen
        Else
            StartPosition = FormStartPosition.Manual
            Location = New Point(_settings.WindowX, _settings.WindowY)
        End If

        Dim root As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 3, .RowCount = 2, .Padding = New Padding(6)}
        root.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 360))
        root.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        root.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 400))
        root.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 70))
        root.Controls.Add(BuildLeftPanel(), 0, 0)
        root.Controls.Add(BuildPreviewPanel(), 1, 0)
        root.Controls.Add(BuildRightTabs(), 2, 0)
        Dim bottom As New Panel() With {.Dock = DockStyle.Fill, .Padding = New Padding(4, 8, 4, 0)}
        root.Controls.Add(bottom, 0, 1)
        root.SetColumnSpan(bottom, 3)
        BuildBottom(bottom)
        Controls.Add(root)

        AddHandler _preview.ViewChanged, AddressOf RefreshTranslatedView
        ApplySettingsToControls()
        RefreshPresetNames()
        _txtApiKey.Text = New ApiKeyManager().Load()
    End Sub

    Private Shared Function LoadSettings() As AppSettings
        Try
            If File.Exists(AppPaths.SettingsFile) Then
                Dim loaded = JsonConvert.DeserializeObject(Of AppSettings)(File.ReadAllText(AppPaths.SettingsFile, System.Text.Encoding.UTF8))
                If loaded IsNot Nothing Then Return loaded
            End If
        Catch
        End Try
        Return New AppSettings()
    End Function

    Private Sub SaveSettings()
        Try
            AppPaths.EnsureAll()
            File.WriteAllText(AppPaths.SettingsFile, JsonConvert.SerializeObject(_settings, Formatting.Indented), New System.Text.UTF8Encoding(False))
        Catch ex As Exception
            _logger.Error("설정 저장 실패: " & ex.Message)
        End Try
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        If _cts IsNot Nothing Then _cts.Cancel()
        If WindowState = FormWindowState.Normal Then
            _settings.WindowX = Left
            _settings.WindowY = Top
            _settings.WindowWidth = Width
            _settings.WindowHeight = Height
        End If
        SaveSettings()
        MyBase.OnFormClosing(e)
    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        _client.CloseSession(_session)
        MyBase.OnFormClosed(e)
    End Sub

    Private Shared Function CreateFormLayout(rows As Integer) As TableLayoutPanel
        Dim layout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = rows,
            .AutoScroll = True,
            .Padding = New Padding(8),
            .BackColor = Color.White
        }
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 96))
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        For index = 1 To rows
            layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        Next
        Return layout
    End Function

    Private Shared Sub AddFormRow(layout As TableLayoutPanel, row As Integer, caption As String, control As Control)
        layout.Controls.Add(New Label() With {.Text = caption, .AutoSize = True, .Margin = New Padding(0, 7, 6, 0), .ForeColor = UiTheme.TextColor}, 0, row)
        control.Anchor = AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Top
        control.Margin = New Padding(0, 3, 0, 3)
        layout.Controls.Add(control, 1, row)
    End Sub

    Private Shared Sub ConfigureDimension(numericUpDown As NumericUpDown)
        numericUpDown.Minimum = 1
        numericUpDown.Maximum = 20000
        numericUpDown.DecimalPlaces = 0
    End Sub

    ''' <summary>
    ''' Every input in the layout, also inside its panels, copies the controls into the settings
    ''' when it changes.
    ''' </summary>
    Private Sub AddSettingsChangeHandlers(layout As Control)
        For Each control As Control In layout.Controls
            If TypeOf control Is CheckBox Then
                AddHandler DirectCast(control, CheckBox).CheckedChanged, AddressOf SettingChanged
            ElseIf TypeOf control Is NumericUpDown Then
                AddHandler DirectCast(control, NumericUpDown).ValueChanged, AddressOf SettingChanged
            ElseIf TypeOf control Is ComboBox Then
                AddHandler DirectCast(control, ComboBox).SelectedIndexChanged, AddressOf SettingChanged
            ElseIf TypeOf control Is TextBox Then
                AddHandler control.TextChanged, AddressOf SettingChanged
            Else
                AddSettingsChangeHandlers(control)
            End If
        Next
    End Sub

    Private Shared Function ComboCode(combo As ComboBox, fallback As String) As String
        If combo.SelectedItem Is Nothing Then Return fallback
        Return CStr(combo.SelectedItem).Split("|"c).Last()
    End Function

    Private Shared Sub SelectComboCode(combo As ComboBox, code As String)
        combo.SelectedIndex = Math.Max(0, combo.Items.Cast(Of String)().ToList().FindIndex(Function(i) String.Equals(i.Split("|"c).Last(), code, StringComparison.OrdinalIgnoreCase)))
    End Sub

    Private Shared Sub SetNumber(control As NumericUpDown, value As Decimal)
        control.Value = Math.Max(control.Minimum, Math.Min(control.Maximum, value))
    End Sub

    Private Sub SettingChanged(sender As Object, e As EventArgs)
        If _applyingSettings Then Return
        _settings.SourceLanguage = ComboCode(_cmbSourceLang, _settings.SourceLanguage)
        _settings.TargetLanguage = ComboCode(_cmbTargetLang, _settings.TargetLanguage)
        If _cmbStyle.SelectedIndex >= 0 Then _settings.TranslationStyle = CType(_cmbStyle.SelectedIndex, TranslationStyle)
        _settings.SelectedModel = If(_cmbModel.SelectedIndex = 1, _settings.ModelQuality, _settings.ModelFast)
        _lblModel.Text = _settings.SelectedModel
        _settings.CustomPrompt = _txtCustomPrompt.Text
        _settings.ProtectedTerms = _txtProtectedTerms.Lines.Select(Function(l) l.Trim()).Where(Function(l) l.Length > 0).ToList()
        Dim dictionary As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each line In _txtFixedDictionary.Lines
            Dim separator = line.IndexOf("="c)
            If separator > 0 AndAlso line.Substring(0, separator).Trim().Length > 0 Then dictionary(line.Substring(0, separator).Trim()) = line.Substring(separator + 1).Trim()
        Next
        _settings.FixedDictionary = dictionary

        _settings.ResizeEnabled = _chkResize.Checked
        _settings.ResizeWidth = CInt(_nudResizeW.Value)
        _settings.ResizeHeight = CInt(_nudResizeH.Value)
        _settings.KeepAspectRatio = _chkKeepRatio.Checked
        _settings.MarginEnabled = _chkMargin.Checked
        _settings.MarginValue = CInt(_nudMargin.Value)
        _settings.MarginIsPercent = _cmbMarginUnit.SelectedIndex = 1
        _settings.CanvasEnabled = _chkCanvas.Checked
        _settings.CanvasWidth = CInt(_nudCanvasW.Value)
        _settings.CanvasHeight = CInt(_nudCanvasH.Value)
        _settings.OutputFormat = If(_cmbFormat.SelectedItem Is Nothing, _settings.OutputFormat, CStr(_cmbFormat.SelectedItem))
        _settings.JpegQuality = CLng(_nudQuality.Value)

        _settings.WatermarkEnabled = _chkWatermark.Checked
        _settings.WatermarkText = _txtWatermarkText.Text
        _settings.WatermarkImagePath = _txtWatermarkImage.Text.Trim()
        _settings.WatermarkOpacity = CInt(_nudWatermarkOpacity.Value)
        _settings.WatermarkMargin = CInt(_nudWatermarkMargin.Value)
        _settings.WatermarkScalePercent = CInt(_nudWatermarkScale.Value)
        If _cmbWatermarkPosition.SelectedIndex >= 0 Then _settings.WatermarkPosition = CType(_cmbWatermarkPosition.SelectedIndex, WatermarkPosition)
        _settings.RepeatWatermark = _chkRepeatWatermark.Checked

        _settings.OutputFolder = _txtOutputFolder.Text.Trim()
        _settings.FilePrefix = _txtPrefix.Text
        _settings.FileSuffix = _txtSuffix.Text
        _settings.UseProductCode = _chkUseProductCode.Checked
        _settings.AppendLanguageCode = _chkAppendLanguage.Checked
    End Sub

    ''' <summary>
    ''' The way back: used at start and whenever a project or preset replaces the settings.
    ''' </summary>
    Private Sub ApplySettingsToControls()
        _applyingSettings = True
        Try
            SelectComboCode(_cmbSourceLang, _settings.SourceLanguage)
            SelectComboCode(_cmbTargetLang, _settings.TargetLanguage)
            _cmbStyle.SelectedIndex = Math.Max(0, Math.Min(_cmbStyle.Items.Count - 1, CInt(_settings.TranslationStyle)))
            _cmbModel.SelectedIndex = If(String.Equals(_settings.SelectedModel, _settings.ModelQuality, StringComparison.Ordinal), 1, 0)
            _lblModel.Text = _settings.SelectedModel
            _txtCustomPrompt.Text = _settings.CustomPrompt
            _txtProtectedTerms.Text = String.Join(Environment.NewLine, If(_settings.ProtectedTerms, New List(Of String)()))
            _txtFixedDictionary.Text = String.Join(Environment.NewLine, If(_settings.FixedDictionary, New Dictionary(Of String, String)()).Select(Function(p) p.Key & "=" & p.Value))

            _chkResize.Checked = _settings.ResizeEnabled
            SetNumber(_nudResizeW, _settings.ResizeWidth)
            SetNumber(_nudResizeH, _settings.ResizeHeight)
            _chkKeepRatio.Checked = _settings.KeepAspectRatio
            _chkMargin.Checked = _settings.MarginEnabled
            SetNumber(_nudMargin, _settings.MarginValue)
            _cmbMarginUnit.SelectedIndex = If(_settings.MarginIsPercent, 1, 0)
            _chkCanvas.Checked = _settings.CanvasEnabled
            SetNumber(_nudCanvasW, _settings.CanvasWidth)
            SetNumber(_nudCanvasH, _settings.CanvasHeight)
            Dim background = Color.FromArgb(_settings.CanvasArgb)
            _cmbBackground.SelectedIndex = If(background.A = 0, 3, If(_settings.CanvasArgb = Color.White.ToArgb(), 0, If(_settings.CanvasArgb = Color.Black.ToArgb(), 1, 2)))
            _btnBackgroundColor.Enabled = _cmbBackground.SelectedIndex = 2
            _cmbFormat.SelectedIndex = If(String.Equals(_settings.OutputFormat, "PNG", StringComparison.OrdinalIgnoreCase), 1, 0)
            SetNumber(_nudQuality, _settings.JpegQuality)

            _chkWatermark.Checked = _settings.WatermarkEnabled
            _txtWatermarkText.Text = _settings.WatermarkText
            _txtWatermarkImage.Text = _settings.WatermarkImagePath
            SetNumber(_nudWatermarkOpacity, _settings.WatermarkOpacity)
            SetNumber(_nudWatermarkMargin, _settings.WatermarkMargin)
            SetNumber(_nudWatermarkScale, _settings.WatermarkScalePercent)
            _cmbWatermarkPosition.SelectedIndex = CInt(_settings.WatermarkPosition)
            _chkRepeatWatermark.Checked = _settings.RepeatWatermark

            _txtOutputFolder.Text = _settings.OutputFolder
            _txtPrefix.Text = _settings.FilePrefix
            _txtSuffix.Text = _settings.FileSuffix
            _chkUseProductCode.Checked = _settings.UseProductCode
            _chkAppendLanguage.Checked = _settings.AppendLanguageCode
        Finally
            _applyingSettings = False
        End Try
    End Sub

    Private Function BuildWatermarkTab() As TabPage
        Dim page As New TabPage("워터마크")
        Dim layout = CreateFormLayout(9)
        _cmbWatermarkPosition.Items.AddRange({"좌측 상단", "상단 가운데", "우측 상단", "좌측 가운데", "가운데", "우측 가운데", "좌측 하단", "하단 가운데", "우측 하단"})
        layout.Controls.Add(_chkWatermark, 1, 0)
        AddFormRow(layout, 1, "문구", _txtWatermarkText)
        AddFormRow(layout, 2, "이미지", BrowseRow(_txtWatermarkImage, AddressOf BrowseWatermarkImage))
        AddFormRow(layout, 3, "불투명도(%)", _nudWatermarkOpacity)
        AddFormRow(layout, 4, "여백(px)", _nudWatermarkMargin)
        AddFormRow(layout, 5, "크기(폭 %)", _nudWatermarkScale)
        AddFormRow(layout, 6, "위치", _cmbWatermarkPosition)
        layout.Controls.Add(_chkRepeatWatermark, 1, 7)
        AddSettingsChangeHandlers(layout)
        page.Controls.Add(layout)
        Return page
    End Function

    ''' <summary>
    ''' A text box with a 찾기 button beside it.
    ''' </summary>
    Private Shared Function BrowseRow(textBox As TextBox, browse As EventHandler) As Control
        Dim row As New TableLayoutPanel() With {.ColumnCount = 2, .RowCount = 1, .AutoSize = True, .Margin = Padding.Empty}
        row.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        row.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        textBox.Dock = DockStyle.Fill
        Dim button As New Button() With {.Text = "찾기"}
        UiTheme.StyleSecondaryButton(button, 56)
        AddHandler button.Click, browse
        row.Controls.Add(textBox, 0, 0)
        row.Controls.Add(button, 1, 0)
        Return row
    End Function

    Private Sub BrowseWatermarkImage(sender As Object, e As EventArgs)
        Using dialog As New OpenFileDialog() With {.Filter = "이미지|*.png;*.jpg;*.jpeg;*.bmp;*.gif"}
            If dialog.ShowDialog(Me) = DialogResult.OK Then _txtWatermarkImage.Text = dialog.FileName
        End Using
    End Sub

    Private Sub BrowseOutputFolder(sender As Object, e As EventArgs)
        Using dialog As New FolderBrowserDialog() With {.SelectedPath = _settings.OutputFolder}
            If dialog.ShowDialog(Me) = DialogResult.OK Then _txtOutputFolder.Text = dialog.SelectedPath
        End Using
    End Sub

    Private Function BuildFileTab() As TabPage
        Dim page As New TabPage("파일/설정")
        Dim layout = CreateFormLayout(14)
        AddFormRow(layout, 0, "결과 폴더", BrowseRow(_txtOutputFolder, AddressOf BrowseOutputFolder))
        AddFormRow(layout, 1, "접두어", _txtPrefix)
        AddFormRow(layout, 2, "접미어", _txtSuffix)
        layout.Controls.Add(_chkUseProductCode, 1, 3)
        layout.Controls.Add(_chkAppendLanguage, 1, 4)
        _cmbModel.Items.AddRange({"빠름", "고품질"})
        AddFormRow(layout, 5, "GPT 모델", _cmbModel)
        AddFormRow(layout, 6, "사용자 지정 지시", _txtCustomPrompt)
        AddFormRow(layout, 7, "번역 금지어", _txtProtectedTerms)
        AddFormRow(layout, 8, "고정번역(원문=번역)", _txtFixedDictionary)
        AddSettingsChangeHandlers(layout)

        ' The rows below hold no settings, so they are added after the change handlers.
        AddFormRow(layout, 9, "OpenAI API Key", _txtApiKey)
        layout.Controls.Add(ButtonRow(("저장", AddressOf SaveApiKey), ("삭제", AddressOf DeleteApiKey), ("연결 테스트", AddressOf TestApiKeyAsync)), 1, 10)
        AddFormRow(layout, 11, "프리셋", _cmbPreset)
        layout.Controls.Add(ButtonRow(("프리셋 저장", AddressOf SavePreset), ("불러오기", AddressOf LoadPreset), ("삭제", AddressOf DeletePreset)), 1, 12)
        layout.Controls.Add(ButtonRow(("개선 요청", AddressOf OpenFeedback)), 1, 13)
        page.Controls.Add(layout)
        Return page
    End Function

    Private Shared Function ButtonRow(ParamArray buttons As (Caption As String, Click As EventHandler)()) As Control
        Dim row As New FlowLayoutPanel() With {.AutoSize = True, .Dock = DockStyle.Fill, .Margin = Padding.Empty}
        For Each item In buttons
            Dim button As New Button() With {.Text = item.Caption}
            UiTheme.StyleSecondaryButton(button, 0)
            AddHandler button.Click, item.Click
            row.Controls.Add(button)
        Next
        Return row
    End Function

    Private Sub OpenFeedback(sender As Object, e As EventArgs)
        Using form As New FeedbackForm(New FeedbackService(_session, _logger))
            form.ShowDialog(Me)
        End Using
    End Sub
End Class
