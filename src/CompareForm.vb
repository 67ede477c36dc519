Imports ShoppingImageAiPro.Controls
Imports ShoppingImageAiPro.Services

Public Class CompareForm

    ''' <summary>
    ''' Arguments are validated before any control is created, so a bad call throws without leaving
    ''' a half-built form. The source image is loaded from disk, while the translated image is
    ''' passed in already decoded.
    ''' </summary>
    Public Sub New(sourcePath As String, translatedImage As Bitmap)
        If String.IsNullOrWhiteSpace(sourcePath) Then
            Throw New ArgumentException("원본 이미지 경로가 없습니다.", NameOf(sourcePath))
        End If

        If translatedImage Is Nothing Then
            Throw New ArgumentNullException(NameOf(translatedImage))
        End If

        Text = "ELTATEC - 원본 / 번역본 좌우 비교"
        StartPosition = FormStartPosition.CenterParent
        MinimumSize = New Size(900, 620)
        Size = New Size(1400, 880)
        Font = New Font("맑은 고딕", 9.0F)
        ' Dpi auto-scaling makes the fixed pixel sizes below grow with the monitor's DPI setting.
        AutoScaleMode = AutoScaleMode.Dpi
        UiTheme.TryApplyWindowIcon(Me)
        BackColor = UiTheme.PageBackColor

        ' The root grid uses two 50% columns and one 100% row, so the two previews always split
        ' the client area evenly as the window resizes.
        Dim layoutRoot As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1,
            .Margin = Padding.Empty,
            .Padding = New Padding(8),
            .BackColor = Color.FromArgb(240, 242, 245)
        }
        layoutRoot.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0F))
        layoutRoot.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0F))
        layoutRoot.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        ' The facing 4-pixel margins of the two hosts add up to an 8-pixel gutter, which matches
        ' the root grid's 8-pixel outer padding.
        Dim leftHost As Control = BuildPreviewHost("원본", _leftPreview)
        Dim rightHost As Control = BuildPreviewHost("번역본", _rightPreview)
        leftHost.Margin = New Padding(0, 0, 4, 0)
        rightHost.Margin = New Padding(4, 0, 0, 0)

        layoutRoot.Controls.Add(leftHost, 0, 0)
        layoutRoot.Controls.Add(rightHost, 1, 0)

        Controls.Add(layoutRoot)

        ' The bitmap loaded from disk is disposed as soon as this Using block ends, right after
        ' SetImage. translatedImage is never disposed here, so its lifetime stays with the caller.
        Using sourceBitmap As Bitmap = ImageUtility.LoadBitmapUnlocked(sourcePath)
            _leftPreview.SetImage(sourceBitmap)
        End Using

        _rightPreview.SetImage(translatedImage)
    End Sub

    ''' <summary>
    ''' Builds a one-column grid whose first row auto-sizes to the header and whose second row takes
    ''' all remaining height. The preview's Dock and Margin are overwritten so it fills that second
    ''' cell.
    ''' </summary>
    Private Shared Function BuildPreviewHost(title As String, preview As ImagePreviewControl) As Control
        Dim host As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2,
            .Margin = Padding.Empty,
            .Padding = Padding.Empty,
            .BackColor = Color.White
        }
        host.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        host.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        host.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        ' MinimumSize keeps the header at least 36 pixels tall inside the auto-sized row.
        Dim headerLabel As New Label() With {
            .Text = title,
            .Dock = DockStyle.Fill,
            .Height = 36,
            .MinimumSize = New Size(0, 36),
            .TextAlign = ContentAlignment.MiddleCenter,
            .Font = New Font("맑은 고딕", 10.0F, FontStyle.Bold),
            .BackColor = Color.White,
            .Margin = Padding.Empty
        }

        preview.Dock = DockStyle.Fill
        preview.Margin = Padding.Empty

        host.Controls.Add(headerLabel, 0, 0)
        host.Controls.Add(preview, 0, 1)

        Return host
    End Function
End Class
