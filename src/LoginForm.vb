' Presents a fixed-size modal login dialog that takes an id and password, checks them against the
' server through the API client on a background thread, and hands back the resulting session. The
' constructor sets the window chrome and builds the layout once. The login button is also the
' Accept button, so pressing Enter and clicking follow the same path. LoginClicked wraps the
' server call in SetBusy, and on success it stores AuthenticatedSession and sets DialogResult to
' OK, which the caller reads after ShowDialog returns.
Imports System.Diagnostics
Imports System.Drawing
Imports System.Threading.Tasks
Imports System.Windows.Forms
Imports ShoppingImageAiPro.Services

Partial Public NotInheritable Class LoginForm
    Inherits Form

    ''' <summary>
    ''' A single client instance serves every login attempt made from this dialog, and the dialog
    ''' never passes it to the caller.
    ''' </summary>
    Private ReadOnly _apiClient As New EltatecApiClient()

    ''' <summary>
    ''' Stays Nothing until a login succeeds, so callers must check it together with DialogResult.
    ''' </summary>
    Public Property AuthenticatedSession As LoginSession

    Public Sub New()
        Text = "ELTATEC 로그인"
        StartPosition = FormStartPosition.CenterScreen
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = True
        ShowInTaskbar = True
        ClientSize = New Size(430, 390)
        BackColor = UiTheme.PageBackColor
        Font = New Font("맑은 고딕", 9.0F)
        AutoScaleMode = AutoScaleMode.Dpi
        UiTheme.TryApplyWindowIcon(Me)
        ' Pressing Enter in either text box fires this button's Click, so submitting from the
        ' keyboard also runs LoginClicked.
        AcceptButton = _btnLogin
        BuildUi()
    End Sub

    ''' <summary>
    ''' Focus is set here, not in the constructor, because a control cannot take focus before the
    ''' form is shown.
    ''' </summary>
    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        _txtId.Focus()
    End Sub

    Private Sub BuildUi()
        Dim root As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2,
            .Margin = Padding.Empty,
            .Padding = Padding.Empty,
            .BackColor = UiTheme.PageBackColor
        }
        root.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        ' The header row is fixed at 112 pixels, matching the header panel's Height, and the body
        ' takes the rest of the client height (390 - 112 = 278 before DPI scaling).
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 112.0F))
        root.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        Dim header As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .Height = 112,
            .ColumnCount = 1,
            .RowCount = 2,
            .Padding = New Padding(28, 18, 28, 14),
            .Margin = Padding.Empty,
            .BackColor = UiTheme.HeaderBackColor
        }
        header.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        header.RowStyles.Add(New RowStyle(SizeType.Absolute, 40.0F))
        header.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        Dim lblBrand As New Label() With {
            .Text = "ELTATEC",
            .ForeColor = Color.White,
            .Font = New Font("Segoe UI", 21.0F, FontStyle.Bold),
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Margin = Padding.Empty
        }
        Dim lblProduct As New Label() With {
            .Text = "쇼핑몰 AI 이미지 일괄가공 PRO",
            .ForeColor = Color.Gainsboro,
            .Font = New Font("맑은 고딕", 10.0F, FontStyle.Regular),
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Margin = Padding.Empty
        }
        header.Controls.Add(lblBrand, 0, 0)
        header.Controls.Add(lblProduct, 0, 1)

        Dim body As New Panel() With {
            .Dock = DockStyle.Fill,
            .Padding = New Padding(36, 28, 36, 20)
        }
        Dim formTable As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 8,
            .Padding = Padding.Empty,
            .Margin = Padding.Empty
        }
        formTable.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        ' The eight rows are: title (auto), id box 42, spacer 10, password box 42, spacer 16,
        ' login button 46, status label filling the remaining space, and join link (auto).
        ' Controls are placed by these row indices below, so inserting a row shifts every later
        ' index.
        formTable.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        formTable.RowStyles.Add(New RowStyle(SizeType.Absolute, 42.0F))
        formTable.RowStyles.Add(New RowStyle(SizeType.Absolute, 10.0F))
        formTable.RowStyles.Add(New RowStyle(SizeType.Absolute, 42.0F))
        formTable.RowStyles.Add(New RowStyle(SizeType.Absolute, 16.0F))
        formTable.RowStyles.Add(New RowStyle(SizeType.Absolute, 46.0F))
        formTable.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        formTable.RowStyles.Add(New RowStyle(SizeType.AutoSize))

        Dim lblTitle As New Label() With {
            .Text = "ELTATEC 계정으로 로그인",
            .AutoSize = True,
            .Font = New Font("맑은 고딕", 11.0F, FontStyle.Bold),
            .Margin = New Padding(0, 0, 0, 12)
        }
        formTable.Controls.Add(lblTitle, 0, 0)

        ConfigureTextBox(_txtId, "아이디")
        formTable.Controls.Add(_txtId, 0, 1)

        ConfigureTextBox(_txtPassword, "비밀번호")
        _txtPassword.UseSystemPasswordChar = True
        formTable.Controls.Add(_txtPassword, 0, 3)

        _btnLogin.Text = "로그인"
        _btnLogin.Dock = DockStyle.Fill
        ' AutoSize and Font are set after the theme helper, so these values override anything the
        ' helper assigns.
        UiTheme.StylePrimaryButton(_btnLogin, 0)
        _btnLogin.AutoSize = False
        _btnLogin.Font = New Font("맑은 고딕", 10.0F, FontStyle.Bold)
        AddHandler _btnLogin.Click, AddressOf LoginClicked
        formTable.Controls.Add(_btnLogin, 0, 5)

        _lblStatus.AutoSize = False
        _lblStatus.Dock = DockStyle.Fill
        _lblStatus.TextAlign = ContentAlignment.TopLeft
        _lblStatus.ForeColor = Color.DimGray
        _lblStatus.Padding = New Padding(0, 12, 0, 0)
        _lblStatus.Text = "로그인 후 이용권과 사용기간을 확인합니다."
        formTable.Controls.Add(_lblStatus, 0, 6)

        Dim lnkJoin As New LinkLabel() With {
            .Text = "회원가입",
            .AutoSize = True,
            .LinkColor = UiTheme.PrimaryColor,
            .Margin = Padding.Empty
        }
        AddHandler lnkJoin.LinkClicked, AddressOf JoinClicked
        formTable.Controls.Add(lnkJoin, 0, 7)

        body.Controls.Add(formTable)
        root.Controls.Add(header, 0, 0)
        root.Controls.Add(body, 0, 1)
        Controls.Add(root)
    End Sub

    Private Shared Sub ConfigureTextBox(textBox As TextBox, accessibleName As String)
        textBox.Dock = DockStyle.Fill
        textBox.Font = New Font("맑은 고딕", 11.0F)
        textBox.BorderStyle = BorderStyle.FixedSingle
        textBox.AccessibleName = accessibleName
    End Sub

    ''' <summary>
    ''' Disabling the button and both inputs prevents a second submit while a request is pending.
    ''' ForeColor is reset to gray only when entering the busy state, so a red failure colour set
    ''' after SetBusy(False, ...) survives later non-busy calls.
    ''' </summary>
    Private Sub SetBusy(isBusy As Boolean, statusText As String)
        _btnLogin.Enabled = Not isBusy
        _txtId.Enabled = Not isBusy
        _txtPassword.Enabled = Not isBusy
        UseWaitCursor = isBusy
        _lblStatus.Text = statusText
        If isBusy Then
            _lblStatus.ForeColor = Color.DimGray
        End If
    End Sub

    ''' <summary>
    ''' Passes the registration address to Process.Start. If the launch fails, a warning box reports
    ''' it and the exception does not propagate.
    ''' </summary>
    Private Sub JoinClicked(sender As Object, e As LinkLabelLinkClickedEventArgs)
        Try
            Process.Start("https://www.member-portal.example/Register.aspx")
        Catch ex As Exception
            MessageBox.Show(Me, "회원가입 페이지를 열 수 없습니다: " & ex.Message, "ELTATEC", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Async Sub LoginClicked(sender As Object, e As EventArgs)
        ' Only the id is trimmed. The password is sent exactly as typed, so leading or trailing
        ' spaces count as part of it.
        Dim id = _txtId.Text.Trim()
        Dim password = _txtPassword.Text
        If id.Length = 0 OrElse password.Length = 0 Then
            MessageBox.Show(Me, "아이디와 비밀번호를 입력하세요.", "로그인", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        SetBusy(True, "서버에서 로그인 및 이용기간을 확인하고 있습니다...")
        Try
            ' The login call runs on a thread-pool thread so the dialog keeps responding. The
            ' continuation after Await resumes on the UI thread, where the controls can be touched
            ' safely.
            Dim result = Await Task.Run(Function() _apiClient.Login(id, password, ProductInfo.ProgramId))
            ' The form may have been closed and disposed during the await, and then none of its
            ' controls may be used.
            If IsDisposed Then
                Return
            End If

            ' A missing session counts as failure even when the success flag is set, so the flag
            ' alone never closes the dialog.
            If Not result.Success OrElse result.Session Is Nothing Then
                ' The inputs are enabled first, since a disabled password box cannot take focus.
                SetBusy(False, result.Message)
                _txtPassword.SelectAll()
                _txtPassword.Focus()
                ' The message and red colour are applied after SetBusy, because its non-busy
                ' branch leaves ForeColor unchanged.
                _lblStatus.Text = result.Message
                _lblStatus.ForeColor = Color.Firebrick
                MessageBox.Show(Me, result.Message, "로그인 실패", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End If

            AuthenticatedSession = result.Session
            ' Setting DialogResult on a modal form ends ShowDialog with OK, which is what the
            ' caller checks.
            DialogResult = DialogResult.OK
            Close()
        Finally
            ' Runs on every exit path, including an exception from the login call, and re-enables
            ' the inputs. It passes the current label text so a failure message and its colour are
            ' kept.
            If Not IsDisposed Then
                SetBusy(False, _lblStatus.Text)
            End If
        End Try
    End Sub
End Class
