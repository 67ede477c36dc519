' Provides a modal-style window where a signed-in user writes a categorized improvement request
' and sends it through a FeedbackService. BuildUi lays out the controls once in the constructor;
' pressing the send button runs SubmitAsync, which validates, locks the editors, awaits the
' service and reports the outcome in the status label. Two flags, _sending and _submitted, guard
' against double submission and against the user closing the window while a request is in flight.
Imports System.Threading.Tasks
Imports System.Drawing
Imports System.Windows.Forms
Imports ShoppingImageAiPro.Services

Public Class FeedbackForm
    Inherits Form

    Private ReadOnly _service As FeedbackService
    Private ReadOnly _screenName As String
    Private ReadOnly _category As New ComboBox()
    Private ReadOnly _subject As New TextBox()
    Private ReadOnly _contact As New TextBox()
    Private ReadOnly _message As New TextBox()
    Private ReadOnly _includeLog As New CheckBox()
    Private ReadOnly _status As New Label()
    Private ReadOnly _send As New Button()
    Private ReadOnly _close As New Button()
    ''' <summary>
    ''' True only while a request is awaiting the service; it blocks a second submission and cancels
    ''' user-initiated closing.
    ''' </summary>
    Private _sending As Boolean
    ''' <summary>
    ''' Set only after the service reports success; from then on the editors stay disabled, so the
    ''' same request cannot be sent twice.
    ''' </summary>
    Private _submitted As Boolean

    ''' <summary>
    ''' Throws on a null service; screenName is passed unchanged to the service, which writes it
    ''' into the diagnostic block when the log option is checked.
    ''' </summary>
    Public Sub New(service As FeedbackService, Optional screenName As String = "이미지 작업실")
        If service Is Nothing Then Throw New ArgumentNullException(NameOf(service))
        _service = service
        _screenName = screenName

        Text = "개선 요청 · AI IMAGE PRO"
        Font = New Font("맑은 고딕", 9)
        ' DPI scaling against a 96-dpi baseline makes the pixel sizes below grow on high-DPI
        ' displays.
        AutoScaleDimensions = New SizeF(96, 96)
        AutoScaleMode = AutoScaleMode.Dpi
        StartPosition = FormStartPosition.CenterParent
        Size = New Size(720, 690)
        MinimumSize = New Size(580, 570)
        BackColor = UiTheme.PageBackColor
        UiTheme.TryApplyWindowIcon(Me)
        BuildUi()
    End Sub

    Private Sub BuildUi()
        ' Rows from top: 76px intro, the field grid taking all remaining height, 64px status text
        ' and 42px buttons.
        Dim root As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 4, .Padding = New Padding(22)}
        root.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 76))
        root.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 64))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 42))

        Dim intro As New Label() With {
            .Text = "더 편한 이미지 작업을 위한 제안" & Environment.NewLine & "기능 개선이나 불편한 점을 알려주세요. 로그인한 계정으로 접수됩니다.",
            .Dock = DockStyle.Fill,
            .Font = New Font("맑은 고딕", 10),
            .ForeColor = UiTheme.TextColor
        }
        root.Controls.Add(intro, 0, 0)

        ' Captions get a fixed 106px column; rows 0 to 2 are 42px, the message row absorbs spare
        ' height, and the checkbox row is 56px.
        Dim fields As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 5, .Margin = Padding.Empty}
        fields.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 106))
        fields.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        For i As Integer = 0 To 2
            fields.RowStyles.Add(New RowStyle(SizeType.Absolute, 42))
        Next
        fields.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        fields.RowStyles.Add(New RowStyle(SizeType.Absolute, 56))

        _category.DropDownStyle = ComboBoxStyle.DropDownList
        _category.Items.AddRange(New Object() {"기능 개선", "사용 불편", "오류 제보", "외부연동", "기타"})
        ' DropDownList plus a preset index means SelectedItem is always one of the listed
        ' categories, never free text.
        _category.SelectedIndex = 0
        _subject.MaxLength = 200
        _contact.MaxLength = 200
        ' Matches the service's 10,000-character limit on the typed text; appended diagnostics can
        ' still push the total past it, and the service rejects that case.
        _message.MaxLength = 10000
        _message.Multiline = True
        _message.AcceptsReturn = True
        _message.ScrollBars = ScrollBars.Vertical
        _includeLog.Text = "최근 오류 로그 포함 (선택)"
        _includeLog.Checked = False
        _includeLog.AutoSize = True

        AddField(fields, 0, "분류", _category)
        AddField(fields, 1, "제목", _subject)
        AddField(fields, 2, "회신 연락처", _contact)
        AddField(fields, 3, "내용 *", _message)
        AddField(fields, 4, "진단 정보", _includeLog)
        root.Controls.Add(fields, 0, 1)

        ' The same label later shows progress, validation errors, server errors and the success
        ' receipt, changing only its color and text.
        _status.Text = "비밀번호와 API 키는 입력하지 마세요." & Environment.NewLine &
            "로그 선택 시 최근 오류 일부와 Windows·.NET 버전을 함께 보냅니다."
        _status.Dock = DockStyle.Fill
        _status.ForeColor = UiTheme.MutedTextColor
        _status.Margin = New Padding(0, 8, 0, 0)
        root.Controls.Add(_status, 0, 2)

        ' With right-to-left flow, the first control added (_close) sits at the far right and
        ' _send to its left.
        Dim buttons As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.RightToLeft, .WrapContents = False, .Margin = Padding.Empty}
        _close.Text = "닫기"
        _close.DialogResult = DialogResult.Cancel
        UiTheme.StyleSecondaryButton(_close, 86)
        _send.Text = "개선요청 접수"
        UiTheme.StylePrimaryButton(_send, 142)
        buttons.Controls.Add(_close)
        buttons.Controls.Add(_send)
        AddHandler _send.Click, AddressOf SendClicked
        AddHandler _close.Click, Sub() Close()
        CancelButton = _close
        root.Controls.Add(buttons, 0, 3)
        Controls.Add(root)
    End Sub

    ''' <summary>
    ''' Places the caption in column 0 and the input, docked to fill, in column 1 of the given row.
    ''' </summary>
    Private Shared Sub AddField(layout As TableLayoutPanel, row As Integer, caption As String, input As Control)
        layout.Controls.Add(New Label() With {.Text = caption, .AutoSize = True, .Margin = New Padding(0, 6, 8, 0), .ForeColor = UiTheme.TextColor}, 0, row)
        input.Dock = DockStyle.Fill
        input.Margin = New Padding(0, 0, 0, 12)
        layout.Controls.Add(input, 1, row)
    End Sub

    Private Sub SetEditorsEnabled(enabled As Boolean)
        ' _close is left out because SubmitAsync toggles it separately.
        For Each input As Control In New Control() {_category, _subject, _contact, _message, _includeLog, _send}
            input.Enabled = enabled
        Next
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' Only closing by the user is cancelled during a send; closing for other reasons, such as
        ' Windows shutdown, still proceeds.
        If _sending AndAlso e.CloseReason = CloseReason.UserClosing Then e.Cancel = True
        MyBase.OnFormClosing(e)
    End Sub

    Private Async Sub SendClicked(sender As Object, e As EventArgs)
        ' SubmitAsync catches its own exceptions, so nothing escapes this Async Sub handler.
        Await SubmitAsync()
    End Sub

    Private Async Function SubmitAsync() As Task
        ' Ignores clicks while a send is running or after a success.
        If _sending OrElse _submitted Then Return
        If String.IsNullOrWhiteSpace(_message.Text) Then
            _status.ForeColor = UiTheme.DangerColor
            _status.Text = "개선 요청 내용을 입력하세요."
            _message.Focus()
            Return
        End If
        _sending = True
        SetEditorsEnabled(False)
        _close.Enabled = False
        _status.ForeColor = UiTheme.MutedTextColor
        _status.Text = "개선 요청을 접수하고 있습니다…"
        Try
            ' This Await has no ConfigureAwait, so the code after it resumes on the UI thread and
            ' can touch controls directly.
            Dim result = Await _service.SendAsync(Convert.ToString(_category.SelectedItem), _subject.Text, _message.Text, _contact.Text, _includeLog.Checked, _screenName)
            _submitted = True
            _status.ForeColor = Color.FromArgb(21, 128, 61)
            ' Shows a receipt number only when the parsed response carries a feedbackId.
            Dim receiptId = If(result("feedbackId") Is Nothing, String.Empty, " · 접수번호 " & result("feedbackId").ToString())
            _status.Text = "개선 요청이 접수되었습니다." & receiptId & Environment.NewLine & "의견을 보내주셔서 감사합니다."
        Catch ex As Exception
            _status.ForeColor = UiTheme.DangerColor
            _status.Text = AppLogger.Sanitize(ex.Message)
        Finally
            _sending = False
            _close.Enabled = True
            ' The close button is always re-enabled, but the editors come back only after a
            ' failure, so the user can correct and retry.
            SetEditorsEnabled(Not _submitted)
        End Try
    End Function
End Class
