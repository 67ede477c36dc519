''' <summary>
''' Shared colours and control styles, so every window of the program looks the same.
''' </summary>
Public NotInheritable Class UiTheme
    ''' <summary>
    ''' PageBackColor is also the background that StyleTabControl gives to tab controls, so pages
    ''' and tabs match.
    ''' </summary>
    Public Shared ReadOnly PageBackColor As Color = Color.FromArgb(244, 246, 249)
    Public Shared ReadOnly HeaderBackColor As Color = Color.FromArgb(22, 34, 56)
    Public Shared ReadOnly PrimaryColor As Color = Color.FromArgb(35, 101, 220)
    Public Shared ReadOnly TextColor As Color = Color.FromArgb(30, 41, 59)
    Public Shared ReadOnly MutedTextColor As Color = Color.FromArgb(100, 116, 139)
    Public Shared ReadOnly DangerColor As Color = Color.FromArgb(200, 40, 40)
    ''' <summary>
    ''' WarningColor is private, so other code can use it only through StyleWarningButton.
    ''' </summary>
    Private Shared ReadOnly WarningColor As Color = Color.FromArgb(217, 119, 6)

    ''' <summary>
    ''' The private constructor means the class is used only through its shared members and is never
    ''' instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Sub StylePrimaryButton(button As Button, width As Integer)
        StyleButton(button, width, PrimaryColor, Color.White)
    End Sub

    Public Shared Sub StyleSecondaryButton(button As Button, width As Integer)
        StyleButton(button, width, Color.White, TextColor)
        ' The border is set after StyleButton because StyleButton sets BorderSize to 0. Without
        ' this step, a white button on a white page would have no visible edge.
        button.FlatAppearance.BorderColor = Color.FromArgb(203, 213, 225)
        button.FlatAppearance.BorderSize = 1
    End Sub

    Public Shared Sub StyleWarningButton(button As Button, width As Integer)
        StyleButton(button, width, WarningColor, Color.White)
    End Sub

    Public Shared Sub StyleDangerButton(button As Button, width As Integer)
        StyleButton(button, width, DangerColor, Color.White)
    End Sub

    ''' <summary>
    ''' Width 0 leaves the button AutoSize, so its caption decides its width.
    ''' </summary>
    Private Shared Sub StyleButton(button As Button, width As Integer, backColor As Color, foreColor As Color)
        button.FlatStyle = FlatStyle.Flat
        button.FlatAppearance.BorderSize = 0
        button.BackColor = backColor
        button.ForeColor = foreColor
        ' With UseVisualStyleBackColor left True, WinForms draws the system's visual-style
        ' background instead of BackColor, so the colour passed in would not appear.
        button.UseVisualStyleBackColor = False
        button.Cursor = Cursors.Hand
        ' Every style gets the same fixed height of 30. Only the width differs between the two
        ' branches below.
        button.Height = 30
        ' Any width of zero or less takes the AutoSize branch, not only 0.
        If width > 0 Then
            button.AutoSize = False
            button.Width = width
        Else
            button.AutoSize = True
            ' GrowOnly lets the button widen to fit a longer caption but never shrink below its
            ' current size. The 6 px side padding keeps the caption away from the edges.
            button.AutoSizeMode = AutoSizeMode.GrowOnly
            button.Padding = New Padding(6, 0, 6, 0)
        End If
    End Sub

    Public Shared Sub StyleTabControl(tabs As TabControl)
        ' TabControl.Padding is a Point that sets the extra horizontal and vertical space around
        ' each tab's caption, here 10 and 5 pixels.
        tabs.Padding = New Point(10, 5)
        tabs.BackColor = PageBackColor
    End Sub

    Public Shared Sub StyleListView(list As ListView)
        list.BorderStyle = BorderStyle.FixedSingle
        list.BackColor = Color.White
        list.ForeColor = TextColor
        list.GridLines = False
    End Sub

    ''' <summary>
    ''' Uses the executable's own icon when it has one; any failure leaves the default icon.
    ''' </summary>
    Public Shared Sub TryApplyWindowIcon(form As Form)
        Try
            ' ExtractAssociatedIcon can throw, for example on a path it cannot read. The empty
            ' Catch swallows every exception, so the form keeps whatever icon it already had.
            Dim icon = System.Drawing.Icon.ExtractAssociatedIcon(Application.ExecutablePath)
            If icon IsNot Nothing Then form.Icon = icon
        Catch
        End Try
    End Sub
End Class
