' Builds the main window's controls in code: a bottom status and batch-action strip, a left image
' list with its toolbar, a centre preview with view buttons, and a right tab set of AI, text and
' image settings. The controls are ReadOnly fields configured here, while helper buttons that
' nothing else needs stay local to their builder. Each builder lays out a TableLayoutPanel or
' FlowLayoutPanel, adds the controls in row order and then attaches Click, selection, drag-drop
' and preview-region events to handler members of this partial class. Drag-drop onto the list and
' onto the preview goes to the same two handlers.
Imports ShoppingImageAiPro.Controls
Imports ShoppingImageAiPro.Services

Partial Public Class MainForm

    ''' <summary>
    ''' These fields are ReadOnly, so each one is assigned once while the form is constructed; the
    ''' Build methods only set properties, place controls and add handlers, and they assume every
    ''' field already holds an instance when they run.
    ''' </summary>
    Private ReadOnly _lblPreview As Label
    Private ReadOnly _listImages As ListView
    Private ReadOnly _imageList As ImageList
    Private ReadOnly _preview As ImagePreviewControl
    Private ReadOnly _progress As ProgressBar
    Private ReadOnly _lblSummary As Label
    Private ReadOnly _lblStatus As Label
    ''' <summary>
    ''' These buttons are fields, unlike the local buttons inside the builders, so members other
    ''' than the one that builds them can reach their state, such as Stop's Enabled flag.
    ''' </summary>
    Private ReadOnly _btnBatch, _btnGeneral, _btnStop, _btnOpenOutput As Button
    Private ReadOnly _btnAnalyze, _btnReanalyze, _btnRetryFailed, _btnSaveCurrent As Button
    ''' <summary>
    ''' The two language combos hold items in the form "display|code"; see BuildAiTab for how only
    ''' the display part is shown.
    ''' </summary>
    Private ReadOnly _cmbSourceLang, _cmbTargetLang, _cmbStyle As ComboBox
    Private ReadOnly _lblModel As Label
    Private ReadOnly _txtOriginal, _txtTranslated As TextBox
    Private ReadOnly _cmbFont As ComboBox
    Private ReadOnly _nudFontSize As NumericUpDown
    Private ReadOnly _cmbAlign As ComboBox
    Private ReadOnly _chkPreserve, _chkExclude, _chkBold As CheckBox
    Private ReadOnly _cmbRestoreMode As ComboBox
    Private ReadOnly _btnTextColor, _btnTranslateRegion As Button
    Private ReadOnly _chkResize As CheckBox
    Private ReadOnly _nudResizeW, _nudResizeH As NumericUpDown
    Private ReadOnly _chkKeepRatio, _chkMargin As CheckBox
    Private ReadOnly _nudMargin As NumericUpDown
    Private ReadOnly _cmbMarginUnit As ComboBox
    Private ReadOnly _chkCanvas As CheckBox
    Private ReadOnly _nudCanvasW, _nudCanvasH As NumericUpDown
    Private ReadOnly _cmbBackground As ComboBox
    Private ReadOnly _btnBackgroundColor As Button
    Private ReadOnly _cmbFormat As ComboBox
    Private ReadOnly _nudQuality As NumericUpDown

    ''' <summary>
    ''' Fills the given panel with a two-column grid: a stack on the left with the summary label,
    ''' the status label and the progress bar, and a single row of batch buttons on the right.
    ''' </summary>
    Private Sub BuildBottom(panel As Panel)
        Dim layout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1,
            .Margin = Padding.Empty,
            .Padding = Padding.Empty
        }
        ' Column 0 takes whatever width is left and column 1 fits the button strip, so the buttons
        ' keep their full width and the status labels are the ones that narrow.
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        panel.Controls.Add(layout)

        Dim statusLayout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 3,
            .Margin = Padding.Empty,
            .Padding = Padding.Empty
        }
        statusLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        ' Two fixed 20px rows hold the labels and the third row takes the remaining height; the
        ' progress bar is docked Top at 18px, so it stays thin instead of stretching down that
        ' row.
        statusLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 20))
        statusLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 20))
        statusLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        ' The starting summary shows zero for total, done, failed and needs-review, and the status
        ' text starts as idle.
        _lblSummary.Text = "전체 0 | 완료 0 | 실패 0 | 검토필요 0"
        _lblSummary.AutoSize = False
        _lblSummary.Dock = DockStyle.Fill
        _lblSummary.TextAlign = ContentAlignment.MiddleLeft
        ' With AutoSize off, Dock Fill and AutoEllipsis, a long summary is cut off with an
        ' ellipsis rather than widening the grid column.
        _lblSummary.AutoEllipsis = True
        _lblSummary.Margin = Padding.Empty
        _lblStatus.Text = "대기"
        _lblStatus.AutoSize = False
        _lblStatus.Dock = DockStyle.Fill
        _lblStatus.TextAlign = ContentAlignment.MiddleLeft
        _lblStatus.AutoEllipsis = True
        _lblStatus.Margin = Padding.Empty
        _progress.Dock = DockStyle.Top
        _progress.Height = 18
        ' The 12px right margin leaves a gap between the progress bar and the button strip.
        _progress.Margin = New Padding(0, 0, 12, 0)
        statusLayout.Controls.Add(_lblSummary, 0, 0)
        statusLayout.Controls.Add(_lblStatus, 0, 1)
        statusLayout.Controls.Add(_progress, 0, 2)
        layout.Controls.Add(statusLayout, 0, 0)

        ' WrapContents False with GrowAndShrink keeps the buttons on one row, and that row is
        ' exactly as wide as the buttons plus their margins; for example 122+108+118+72+108 =
        ' 528px of buttons plus five 4px left margins gives 548px, and that is the width column 1
        ' auto-sizes to.
        Dim actions As New FlowLayoutPanel() With {
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Right,
            .Margin = New Padding(8, 2, 0, 0),
            .Padding = Padding.Empty
        }
        _btnBatch.Text = "AI/혼합 일괄처리"
        _btnGeneral.Text = "일반 일괄가공"
        _btnRetryFailed.Text = "실패항목 재시도"
        _btnStop.Text = "중지"
        _btnOpenOutput.Text = "결과폴더 열기"
        ' Stop is the only bottom button built in the disabled state.
        _btnStop.Enabled = False
        ' Each width is passed both here and to the UiTheme style call just below; keep the two
        ' numbers equal when resizing a button.
        ConfigureBottomButton(_btnBatch, 122)
        ConfigureBottomButton(_btnGeneral, 108)
        ConfigureBottomButton(_btnRetryFailed, 118)
        ConfigureBottomButton(_btnStop, 72)
        ConfigureBottomButton(_btnOpenOutput, 108)
        UiTheme.StylePrimaryButton(_btnBatch, 122)
        UiTheme.StyleSecondaryButton(_btnGeneral, 108)
        UiTheme.StyleWarningButton(_btnRetryFailed, 118)
        UiTheme.StyleDangerButton(_btnStop, 72)
        UiTheme.StyleSecondaryButton(_btnOpenOutput, 108)
        actions.Controls.AddRange({_btnBatch, _btnGeneral, _btnRetryFailed, _btnStop, _btnOpenOutput})
        layout.Controls.Add(actions, 1, 0)

        AddHandler _btnBatch.Click, AddressOf RunBatchAsync
        AddHandler _btnGeneral.Click, AddressOf RunGeneralBatchAsync
        AddHandler _btnRetryFailed.Click, AddressOf RetryFailedAsync
        AddHandler _btnStop.Click, AddressOf StopWork
        AddHandler _btnOpenOutput.Click, AddressOf OpenOutputFolder
    End Sub

    ''' <summary>
    ''' Turns AutoSize off so that the given Width holds, sets a fixed 32px height and adds a 4px
    ''' left margin that spaces the buttons inside the flow panel; it is Shared because it touches
    ''' only its argument.
    ''' </summary>
    Private Shared Sub ConfigureBottomButton(button As Button, width As Integer)
        button.AutoSize = False
        button.Width = width
        button.Height = 32
        button.Margin = New Padding(4, 0, 0, 0)
    End Sub

    ''' <summary>
    ''' Returns a three-row grid: an auto-height wrapping toolbar, the image list filling the
    ''' middle, and an auto-height hint label at the bottom.
    ''' </summary>
    Private Function BuildLeftPanel() As Control
        Dim layout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 3,
            .Margin = Padding.Empty,
            .Padding = New Padding(6),
            .BackColor = Color.White
        }
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))

        Dim actions As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = True,
            .Margin = New Padding(0, 0, 0, 6),
            .Padding = Padding.Empty
        }
        ' The 160px right margin gives the step heading a wide slot in the wrapping flow, so
        ' depending on the panel width the buttons after it move along or drop to the next row.
        Dim lblStep As New Label() With {
            .Text = "01  이미지 준비",
            .AutoSize = True,
            .Font = New Font(Me.Font, FontStyle.Bold),
            .ForeColor = UiTheme.PrimaryColor,
            .Margin = New Padding(4, 4, 160, 10)
        }
        actions.Controls.Add(lblStep)
        Dim btnAdd As New Button() With {.Text = "이미지 추가"}
        Dim btnFolder As New Button() With {.Text = "폴더 추가"}
        Dim btnRemove As New Button() With {.Text = "체크 삭제"}
        Dim btnExcel As New Button() With {.Text = "Excel 상품코드"}
        Dim btnSave As New Button() With {.Text = "프로젝트 저장"}
        Dim btnLoad As New Button() With {.Text = "프로젝트 열기"}
        UiTheme.StylePrimaryButton(btnAdd, 0)
        UiTheme.StyleSecondaryButton(btnFolder, 0)
        UiTheme.StyleDangerButton(btnRemove, 0)
        UiTheme.StyleSecondaryButton(btnExcel, 0)
        UiTheme.StyleSecondaryButton(btnSave, 0)
        UiTheme.StyleSecondaryButton(btnLoad, 0)
        actions.Controls.AddRange({btnAdd, btnFolder, btnRemove, btnExcel, btnSave, btnLoad})
        Dim btnAiAll As New Button() With {.Text = "모두 AI"}
        Dim btnNormalAll As New Button() With {.Text = "모두 일반"}
        UiTheme.StyleSecondaryButton(btnAiAll, 0)
        UiTheme.StyleSecondaryButton(btnNormalAll, 0)
        actions.Controls.AddRange({btnAiAll, btnNormalAll})
        ' The lambdas drop the sender and event arguments and pass True to set every item to AI
        ' mode or False to set every item to normal processing.
        AddHandler btnAiAll.Click, Sub() SetAllProcessingMode(True)
        AddHandler btnNormalAll.Click, Sub() SetAllProcessingMode(False)

        ' Thumbnails are 48x48 with 32-bit colour; because the list uses SmallImageList in Details
        ' view, each row is tall enough for them.
        _imageList.ImageSize = New Size(48, 48)
        _imageList.ColorDepth = ColorDepth.Depth32Bit
        _listImages.Dock = DockStyle.Fill
        _listImages.View = View.Details
        ' Item checkboxes carry the per-image mode; the hint label states that checked means AI
        ' translation and unchecked means ordinary processing, and changes reach
        ' ImageCheckedChanged.
        _listImages.CheckBoxes = True
        _listImages.FullRowSelect = True
        _listImages.HideSelection = False
        _listImages.HeaderStyle = ColumnHeaderStyle.Nonclickable
        _listImages.ShowItemToolTips = True
        ' With MultiSelect off, SelectedIndexChanged concerns at most one selected item at a time.
        _listImages.MultiSelect = False
        _listImages.SmallImageList = _imageList
        ' Clearing first means a second call to this builder does not duplicate the image, status
        ' and product-code columns.
        _listImages.Columns.Clear()
        _listImages.Columns.Add("이미지", 160)
        _listImages.Columns.Add("상태", 82)
        _listImages.Columns.Add("상품코드", 78)
        _listImages.Margin = Padding.Empty
        UiTheme.StyleListView(_listImages)
        Dim lblDrop As New Label() With {
            .AutoSize = True,
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0, 5, 0, 0),
            .Text = "체크: AI 번역  ·  해제: 일반 가공" & Environment.NewLine & "파일이나 폴더를 여기에 끌어 놓으세요.",
            .ForeColor = Color.DimGray
        }

        layout.Controls.Add(actions, 0, 0)
        layout.Controls.Add(_listImages, 0, 1)
        layout.Controls.Add(lblDrop, 0, 2)

        AddHandler btnAdd.Click, AddressOf AddFiles
        AddHandler btnFolder.Click, AddressOf AddFolder
        AddHandler btnRemove.Click, AddressOf RemoveSelected
        AddHandler btnExcel.Click, AddressOf ImportExcel
        AddHandler btnSave.Click, AddressOf SaveProject
        AddHandler btnLoad.Click, AddressOf LoadProject
        AddHandler _listImages.SelectedIndexChanged, AddressOf ImageSelectionChanged
        AddHandler _listImages.ItemChecked, AddressOf ImageCheckedChanged
        AddHandler _listImages.Resize, AddressOf ResizeImageListColumns
        ' AllowDrop must be True or DragEnter and DragDrop never fire; the preview panel routes
        ' the same two events to these handlers.
        _listImages.AllowDrop = True
        AddHandler _listImages.DragEnter, AddressOf ImageDragEnter
        AddHandler _listImages.DragDrop, AddressOf ImageDragDrop
        Return layout
    End Function

    ''' <summary>
    ''' Returns a three-row grid: a wrapping toolbar of view buttons, the section caption, and the
    ''' preview control filling the rest.
    ''' </summary>
    Private Function BuildPreviewPanel() As Control
        Dim layout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 3,
            .Margin = Padding.Empty,
            .Padding = New Padding(4),
            .BackColor = Color.FromArgb(240, 242, 245)
        }
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        Dim viewActions As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = True,
            .Margin = New Padding(0, 0, 0, 6),
            .Padding = New Padding(2, 0, 2, 0),
            .BackColor = Color.White
        }
        Dim btnOriginal As New Button() With {.Text = "원본"}
        Dim btnTranslated As New Button() With {.Text = "번역본"}
        ' The save button is a field, unlike the other local view buttons, so its state can be
        ' reached outside this builder.
        _btnSaveCurrent.Text = "현재 번역본 저장"
        Dim btnFit As New Button() With {.Text = "Zoom 맞춤"}
        Dim btnCompare As New Button() With {.Text = "좌우 비교"}
        UiTheme.StyleSecondaryButton(btnOriginal, 0)
        UiTheme.StyleSecondaryButton(btnTranslated, 0)
        UiTheme.StylePrimaryButton(_btnSaveCurrent, 0)
        UiTheme.StyleSecondaryButton(btnFit, 0)
        UiTheme.StyleSecondaryButton(btnCompare, 0)
        viewActions.Controls.AddRange({btnOriginal, btnTranslated, _btnSaveCurrent, btnFit, btnCompare})

        _preview.Dock = DockStyle.Fill
        _preview.Margin = Padding.Empty
        layout.Controls.Add(viewActions, 0, 0)
        _lblPreview.AutoSize = True
        _lblPreview.Dock = DockStyle.Fill
        _lblPreview.Text = "02  미리보기 · 번역 영역 편집"
        _lblPreview.ForeColor = UiTheme.MutedTextColor
        _lblPreview.Margin = New Padding(8, 5, 8, 10)
        layout.Controls.Add(_lblPreview, 0, 1)
        layout.Controls.Add(_preview, 0, 2)

        _preview.AllowDrop = True
        AddHandler _preview.DragEnter, AddressOf ImageDragEnter
        AddHandler _preview.DragDrop, AddressOf ImageDragDrop
        ' These lambdas call the preview control's own methods directly; they ignore the sender
        ' and event arguments.
        AddHandler btnOriginal.Click, Sub() _preview.ShowOriginal()
        AddHandler btnTranslated.Click, Sub() _preview.ShowTranslated()
        AddHandler _btnSaveCurrent.Click, AddressOf SaveCurrentTranslatedImage
        AddHandler btnFit.Click, Sub() _preview.FitZoom()
        AddHandler btnCompare.Click, AddressOf OpenCompare
        ' The preview raises separate events for a changed selection, an edited region, an added
        ' region and a deleted region, and each is sent to its own form handler.
        AddHandler _preview.SelectedRegionChanged, AddressOf PreviewSelectedRegionChanged
        AddHandler _preview.RegionChanged, AddressOf PreviewRegionChanged
        AddHandler _preview.RegionAdded, AddressOf PreviewRegionAdded
        AddHandler _preview.RegionDeleted, AddressOf PreviewRegionDeleted
        Return layout
    End Function

    ''' <summary>
    ''' Builds the right-hand tab set in a fixed order (AI, text, image, watermark, file); each
    ''' builder returns a finished TabPage, and Multiline lets the tab headers wrap when the panel
    ''' is narrow.
    ''' </summary>
    Private Function BuildRightTabs() As Control
        Dim tabs As New TabControl() With {.Dock = DockStyle.Fill, .Multiline = True}
        UiTheme.StyleTabControl(tabs)
        tabs.Padding = New Point(6, 5)
        tabs.TabPages.Add(BuildAiTab())
        tabs.TabPages.Add(BuildTextTab())
        tabs.TabPages.Add(BuildImageTab())
        tabs.TabPages.Add(BuildWatermarkTab())
        tabs.TabPages.Add(BuildFileTab())
        Return tabs
    End Function

    Private Function BuildAiTab() As TabPage
        Dim page As New TabPage("AI 번역")
        ' Rows 0 to 5 of this form layout are used below.
        Dim layout = CreateFormLayout(8)

        _cmbSourceLang.DropDownStyle = ComboBoxStyle.DropDownList
        ' The source list includes an auto-detect entry that the target list lacks; each item
        ' keeps its code after the bar, so "영어|en" shows as "영어" while SelectedItem still holds
        ' the whole string, from which "en" can be split off.
        _cmbSourceLang.Items.AddRange({"자동감지|auto", "한국어|ko-KR", "영어|en", "중국어 간체|zh-CN", "중국어 번체|zh-TW", "일본어|ja-JP"})
        _cmbTargetLang.DropDownStyle = ComboBoxStyle.DropDownList
        _cmbTargetLang.Items.AddRange({"한국어|ko-KR", "영어|en", "일본어|ja-JP", "중국어 간체|zh-CN", "중국어 번체|zh-TW"})
        For Each combo In {_cmbSourceLang, _cmbTargetLang}
            combo.FormattingEnabled = True
            ' Format fires only when FormattingEnabled is True; splitting on '|' and taking index
            ' 0 is safe even for an item with no bar, because Split then returns the whole string.
            AddHandler combo.Format, Sub(sender, e) e.Value = CStr(e.ListItem).Split("|"c)(0)
        Next
        _cmbStyle.DropDownStyle = ComboBoxStyle.DropDownList
        _cmbStyle.Items.AddRange({"정확한 직역", "자연스러운 번역", "쇼핑몰 상품설명형", "광고/마케팅형", "사용자 지정"})
        AddFormRow(layout, 0, "원본언어", _cmbSourceLang)
        AddFormRow(layout, 1, "목적언어", _cmbTargetLang)
        AddFormRow(layout, 2, "번역스타일", _cmbStyle)
        _lblModel.AutoSize = True
        _lblModel.ForeColor = Color.DimGray
        AddFormRow(layout, 3, "GPT 모델", _lblModel)

        _btnAnalyze.Text = "체크 이미지 AI 분석"
        _btnReanalyze.Text = "AI 다시 분석"
        UiTheme.StylePrimaryButton(_btnAnalyze, 0)
        UiTheme.StyleSecondaryButton(_btnReanalyze, 0)
        Dim analysisActions As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .AutoSize = True}
        analysisActions.Controls.AddRange({_btnAnalyze, _btnReanalyze})
        ' The action row and the note below it go straight into column 1 at rows 4 and 5, without
        ' the caption that AddFormRow adds.
        layout.Controls.Add(analysisActions, 1, 4)
        Dim privacy As New Label() With {
            .AutoSize = True,
            .MaximumSize = New Size(320, 0),
            .Text = "AI 번역 실행 시 체크한 이미지가 분석을 위해 OpenAI API로 직접 전송됩니다. API Key는 ELTATEC 서버로 전송하지 않습니다.",
            .ForeColor = Color.DimGray
        }
        layout.Controls.Add(privacy, 1, 5)
        ' Both buttons call the same analysis method: False for the first analysis of checked
        ' images and True to analyse again.
        AddHandler _btnAnalyze.Click, Sub(sender, e) AnalyzeCurrentAsync(False)
        AddHandler _btnReanalyze.Click, Sub(sender, e) AnalyzeCurrentAsync(True)
        ' Changes to source language, target language and style all go to the one SettingChanged
        ' handler.
        AddHandler _cmbSourceLang.SelectedIndexChanged, AddressOf SettingChanged
        AddHandler _cmbTargetLang.SelectedIndexChanged, AddressOf SettingChanged
        AddHandler _cmbStyle.SelectedIndexChanged, AddressOf SettingChanged
        page.Controls.Add(layout)
        Return page
    End Function

    ''' <summary>
    ''' Builds the text-editing tab for the selected region; rows 0 to 8 of the form layout are
    ''' used.
    ''' </summary>
    Private Function BuildTextTab() As TabPage
        Dim page As New TabPage("텍스트 편집")
        Dim layout = CreateFormLayout(13)
        _txtOriginal.Multiline = True
        ' The original text is shown read-only, and only the translated text can be edited.
        _txtOriginal.ReadOnly = True
        _txtOriginal.Height = 72
        _txtTranslated.Multiline = True
        _txtTranslated.Height = 92
        _cmbFont.DropDownStyle = ComboBoxStyle.DropDownList
        ' Lists installed font families sorted by name; if enumeration throws, the combo falls
        ' back to a single Korean font name so it is never left empty.
        Try
            Using fonts As New System.Drawing.Text.InstalledFontCollection()
                For Each family In fonts.Families.OrderBy(Function(f) f.Name)
                    _cmbFont.Items.Add(family.Name)
                Next
            End Using
        Catch ex As Exception
            _cmbFont.Items.Add("맑은 고딕")
        End Try
        ' Sizes are whole pixels from 6 to 200; setting Value outside this range from code throws
        ' ArgumentOutOfRangeException.
        _nudFontSize.Minimum = 6
        _nudFontSize.Maximum = 200
        _nudFontSize.DecimalPlaces = 0
        _cmbAlign.DropDownStyle = ComboBoxStyle.DropDownList
        _cmbAlign.Items.AddRange({"좌측", "가운데", "우측"})
        _cmbRestoreMode.DropDownStyle = ComboBoxStyle.DropDownList
        ' The options for removing original text are auto restore, solid-colour restore,
        ' transparent overlay and keep original.
        _cmbRestoreMode.Items.AddRange({"자동복원", "단색복원", "투명 오버레이", "원문 유지"})
        _chkPreserve.Text = "원문 유지"
        _chkExclude.Text = "번역 제외"
        _chkBold.Text = "굵게"
        _btnTextColor.Text = "글자색"
        _btnTranslateRegion.Text = "이 영역만 AI 번역"
        UiTheme.StyleSecondaryButton(_btnTextColor, 0)
        UiTheme.StylePrimaryButton(_btnTranslateRegion, 0)
        AddFormRow(layout, 0, "원문", _txtOriginal)
        AddFormRow(layout, 1, "번역문", _txtTranslated)
        AddFormRow(layout, 2, "글꼴", _cmbFont)
        AddFormRow(layout, 3, "크기(px)", _nudFontSize)
        AddFormRow(layout, 4, "정렬", _cmbAlign)
        AddFormRow(layout, 5, "원문 제거", _cmbRestoreMode)
        AddFormRow(layout, 6, "색상", _btnTextColor)
        ' The flag checkboxes and the action buttons go straight into column 1 at rows 7 and 8,
        ' without captions.
        Dim textFlags As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .AutoSize = True}
        textFlags.Controls.AddRange({_chkBold, _chkPreserve, _chkExclude})
        layout.Controls.Add(textFlags, 1, 7)
        Dim textActions As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .AutoSize = True}
        Dim btnApplyText As New Button() With {.Text = "선택 영역 적용"}
        UiTheme.StyleSecondaryButton(btnApplyText, 0)
        textActions.Controls.Add(btnApplyText)
        textActions.Controls.Add(_btnTranslateRegion)
        layout.Controls.Add(textActions, 1, 8)
        ' One button applies the edited fields to the selected region and the other sends only
        ' that region for AI translation.
        AddHandler btnApplyText.Click, AddressOf ApplyRegionEdits
        AddHandler _btnTranslateRegion.Click, AddressOf TranslateSelectedRegionAsync
        AddHandler _btnTextColor.Click, AddressOf PickTextColor
        page.Controls.Add(layout)
        Return page
    End Function

    ''' <summary>
    ''' Builds the resize, margin, canvas, background and output-format settings in rows 0 to 13;
    ''' the checkboxes and the colour button sit in column 1 without captions.
    ''' </summary>
    Private Function BuildImageTab() As TabPage
        Dim page As New TabPage("이미지 가공")
        Dim layout = CreateFormLayout(16)
        _chkResize.Text = "리사이즈 사용"
        _chkKeepRatio.Text = "비율 유지"
        _chkMargin.Text = "여백 사용"
        _chkCanvas.Text = "Canvas 사용"
        ' The four size boxes (resize and canvas width and height) share one range setup through
        ' ConfigureDimension.
        ConfigureDimension(_nudResizeW)
        ConfigureDimension(_nudResizeH)
        ConfigureDimension(_nudCanvasW)
        ConfigureDimension(_nudCanvasH)
        ' The same 0 to 5000 range applies whichever unit is chosen, so 5000 is accepted as a
        ' percentage as well.
        _nudMargin.Minimum = 0
        _nudMargin.Maximum = 5000
        _cmbMarginUnit.DropDownStyle = ComboBoxStyle.DropDownList
        _cmbMarginUnit.Items.AddRange({"px", "%"})
        _cmbBackground.DropDownStyle = ComboBoxStyle.DropDownList
        _cmbBackground.Items.AddRange({"흰색", "검정", "사용자 지정", "투명"})
        _btnBackgroundColor.Text = "사용자 지정 색상"
        UiTheme.StyleSecondaryButton(_btnBackgroundColor, 0)
        _cmbFormat.DropDownStyle = ComboBoxStyle.DropDownList
        _cmbFormat.Items.AddRange({"JPG", "PNG"})
        ' Quality runs from 1 to 100; its row is labelled for JPG, while the format list also
        ' offers PNG.
        _nudQuality.Minimum = 1
        _nudQuality.Maximum = 100

        layout.Controls.Add(_chkResize, 1, 0)
        AddFormRow(layout, 1, "Resize 폭", _nudResizeW)
        AddFormRow(layout, 2, "Resize 높이", _nudResizeH)
        layout.Controls.Add(_chkKeepRatio, 1, 3)
        layout.Controls.Add(_chkMargin, 1, 4)
        AddFormRow(layout, 5, "여백", _nudMargin)
        AddFormRow(layout, 6, "여백 단위", _cmbMarginUnit)
        layout.Controls.Add(_chkCanvas, 1, 7)
        AddFormRow(layout, 8, "Canvas 폭", _nudCanvasW)
        AddFormRow(layout, 9, "Canvas 높이", _nudCanvasH)
        AddFormRow(layout, 10, "배경", _cmbBackground)
        layout.Controls.Add(_btnBackgroundColor, 1, 11)
        AddFormRow(layout, 12, "출력 형식", _cmbFormat)
        AddFormRow(layout, 13, "JPG 품질", _nudQuality)
        AddHandler _cmbBackground.SelectedIndexChanged, AddressOf BackgroundModeChanged
        AddHandler _btnBackgroundColor.Click, AddressOf PickBackgroundColor
        ' This receives the finished layout; calling it before the rows were added would hand it a
        ' layout without these controls.
        AddSettingsChangeHandlers(layout)
        page.Controls.Add(layout)
        Return page
    End Function

End Class
