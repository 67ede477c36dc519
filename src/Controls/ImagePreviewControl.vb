' Shows a product image scaled to fit the control, zooms it with the mouse wheel, and draws
' translation regions over it. Regions can be selected, moved, resized from a corner handle,
' created by Shift-dragging and removed with Delete. Region bounds are stored in image pixels.
' ClientToImage and ImageToClient convert between image and screen coordinates through
' GetImageDisplayRectangle, which combines _fitScale, _zoom and the scroll position. A mouse press
' picks a drag mode, mouse moves apply it, and the release commits it and raises the matching
' event. The control disposes both bitmaps it holds, while the region list is the caller's own
' list object.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports ShoppingImageAiPro.Models

Namespace Controls
Public Class ImagePreviewControl
    Inherits ScrollableControl

    ''' <summary>
    ''' Source bitmap disposed by this control. When it is Nothing, the empty-state message is
    ''' painted and mouse presses start no drag.
    ''' </summary>
    Private _image As Bitmap
    ''' <summary>
    ''' Rendered translation with the source's pixel size. It is disposed when replaced and whenever
    ''' a new source image is set.
    ''' </summary>
    Private _translatedImage As Bitmap
    ''' <summary>
    ''' Selects the bitmap OnPaint draws. When it is true but no translation has been supplied yet,
    ''' the original is still shown.
    ''' </summary>
    Private _showTranslated As Boolean
    Private _regions As IList(Of TranslationRegion) = New List(Of TranslationRegion)()
    Private _selectedRegion As TranslationRegion
    ''' <summary>
    ''' User zoom multiplied onto _fitScale. The wheel keeps it between 0.2 and 6, and new images
    ''' and FitZoom reset it to 1, which means fit to window.
    ''' </summary>
    Private _zoom As Single = 1.0F
    ''' <summary>
    ''' Scale that fits the whole image inside the client area minus a 10-pixel margin on each side.
    ''' It is recomputed on every resize and zoom change.
    ''' </summary>
    Private _fitScale As Single = 1.0F

    ''' <summary>
    ''' Image point where a move or resize began. Each mouse move measures its offset from this
    ''' point against _originalBounds instead of adding up steps, so rounding cannot drift.
    ''' </summary>
    Private _dragStartImage As Point
    Private _originalBounds As Rectangle
    Private _dragMode As DragModeKind = DragModeKind.None
    ''' <summary>
    ''' Anchor point and current rubber-band rectangle of a Shift-drag, both in image pixels.
    ''' </summary>
    Private _newRegionStart As Point
    Private _newRegionRect As Rectangle

    Public Event SelectedRegionChanged(region As TranslationRegion)
    Public Event RegionChanged(region As TranslationRegion)
    Public Event RegionAdded(region As TranslationRegion)
    Public Event RegionDeleted(region As TranslationRegion)
    ''' <summary>
    ''' Raised by ShowOriginal and ShowTranslated; the owner renders the translation and hands it
    ''' over with SetTranslatedImage.
    ''' </summary>
    Public Event ViewChanged()

    Public Sub New()
        DoubleBuffered = True
        AutoScroll = True
        BackColor = Color.FromArgb(232, 238, 246)
        TabStop = True
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
    End Sub

    Public Property Regions As IList(Of TranslationRegion)
        Get
            Return _regions
        End Get
        Set(value As IList(Of TranslationRegion))
            ' Nothing is replaced by an empty list so painting, HitTest and id numbering always
            ' have a list to use. The selection is dropped because the old region may not be in
            ' the new list.
            _regions = If(value, New List(Of TranslationRegion)())
            _selectedRegion = Nothing
            Invalidate()
        End Set
    End Property

    Public ReadOnly Property SelectedRegion As TranslationRegion
        Get
            Return _selectedRegion
        End Get
    End Property

    Public ReadOnly Property Zoom As Single
        Get
            Return _zoom
        End Get
    End Property

    Public Sub SetImage(image As Bitmap)
        ' Clones the bitmap so the caller keeps its own. The clone is disposed when it is later
        ' replaced.
        SetOwnedImage(If(image Is Nothing, Nothing, DirectCast(image.Clone(), Bitmap)))
    End Sub

    ''' <summary>
    ''' Takes the bitmap without copying it. The previous source is disposed, the stale translation
    ''' is discarded, and zoom is reset so the new image is fitted to the window.
    ''' </summary>
    Public Sub SetOwnedImage(image As Bitmap)
        If _image IsNot Nothing Then _image.Dispose()
        _image = image
        SetTranslatedImage(Nothing)
        _zoom = 1.0F
        RecalculateScrollSize()
        Invalidate()
    End Sub

    Public Sub ClearImage()
        SetImage(Nothing)
        ' Assigning through the property also clears the selection and repaints.
        Regions = New List(Of TranslationRegion)()
    End Sub

    Public ReadOnly Property IsTranslatedView As Boolean
        Get
            Return _showTranslated
        End Get
    End Property

    ''' <summary>
    ''' Takes ownership of the rendered translation of the current image. It has the source's
    ''' size, so the regions and the zoom stay where they are.
    ''' </summary>
    Public Sub SetTranslatedImage(image As Bitmap)
        If _translatedImage IsNot Nothing Then _translatedImage.Dispose()
        _translatedImage = image
        Invalidate()
    End Sub

    Public Sub ShowOriginal()
        _showTranslated = False
        RaiseEvent ViewChanged()
        Invalidate()
    End Sub

    Public Sub ShowTranslated()
        _showTranslated = True
        RaiseEvent ViewChanged()
        Invalidate()
    End Sub

    Public Sub FitZoom()
        _zoom = 1.0F
        RecalculateScrollSize()
        Invalidate()
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing AndAlso _image IsNot Nothing Then
            _image.Dispose()
            _image = Nothing
        End If
        If disposing Then SetTranslatedImage(Nothing)
        MyBase.Dispose(disposing)
    End Sub

    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        ' A new client size changes the fit scale and therefore the scroll extent.
        RecalculateScrollSize()
    End Sub

    Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
        If _image Is Nothing Then
            MyBase.OnMouseWheel(e)
            Return
        End If

        ' Each notch up multiplies the zoom by 1.15 and each notch down by about 1/1.15, so one
        ' step in and one step out return close to the start. The base handler is not called, so
        ' the wheel zooms instead of scrolling.
        Dim factor = If(e.Delta > 0, 1.15F, 0.86956525F)
        ' Clamped to the range 0.2 to 6; for example, 5.5 × 1.15 = 6.325 becomes 6.
        _zoom = Math.Max(0.2F, Math.Min(6.0F, _zoom * factor))
        RecalculateScrollSize()
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        Focus()
        ' Focus is taken before the early return so the Delete key reaches this control after any
        ' click.
        If _image Is Nothing OrElse e.Button <> MouseButtons.Left Then Return

        Dim imagePoint = ClientToImage(e.Location)
        ' Shift starts a new region even when the press lands on an existing one, so hit testing
        ' is skipped.
        If (ModifierKeys And Keys.Shift) = Keys.Shift Then
            _dragMode = DragModeKind.Create
            _newRegionStart = imagePoint
            _newRegionRect = New Rectangle(imagePoint, Size.Empty)
            Return
        End If

        ' A press on empty space selects Nothing, which clears the selection and starts no drag.
        Dim hit = HitTest(e.Location)
        SetSelectedRegion(hit)
        If hit IsNot Nothing Then
            _dragStartImage = imagePoint
            _originalBounds = hit.Bounds
            ' The handle lies inside the region's bounds, so it can only be reached after the
            ' region itself was hit.
            If IsOnResizeHandle(e.Location, hit) Then
                _dragMode = DragModeKind.Resize
            Else
                _dragMode = DragModeKind.Move
            End If
        End If
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If _image Is Nothing Then Return

        Dim current = ClientToImage(e.Location)
        Select Case _dragMode
            Case DragModeKind.Move
                If _selectedRegion Is Nothing Then Return
                Dim dx = current.X - _dragStartImage.X
                Dim dy = current.Y - _dragStartImage.Y
                Dim rect = New Rectangle(_originalBounds.X + dx, _originalBounds.Y + dy, _originalBounds.Width, _originalBounds.Height)
                ' Clamping pulls the origin back inside the image and trims the size at the right
                ' and bottom edges. A region pushed past an edge therefore shrinks, and it regrows
                ' when dragged back because _originalBounds keeps the full size.
                rect = ClampToImage(rect)
                _selectedRegion.SetBounds(rect)
                Invalidate()
            Case DragModeKind.Resize
                If _selectedRegion Is Nothing Then Return
                ' The top-left corner stays fixed and each side is at least 8 pixels before
                ' clamping; for example, dragging 50 pixels left on a 40-wide region gives a width
                ' of 8.
                Dim width = Math.Max(8, _originalBounds.Width + current.X - _dragStartImage.X)
                Dim height = Math.Max(8, _originalBounds.Height + current.Y - _dragStartImage.Y)
                _selectedRegion.SetBounds(ClampToImage(New Rectangle(_originalBounds.X, _originalBounds.Y, width, height)))
                Invalidate()
            Case DragModeKind.Create
                ' Normalises the rectangle so dragging up or left works. A start of (100,80) and a
                ' current point of (60,120) give x 60, y 80, width 40 and height 40.
                Dim x = Math.Min(_newRegionStart.X, current.X)
                Dim y = Math.Min(_newRegionStart.Y, current.Y)
                Dim w = Math.Abs(current.X - _newRegionStart.X)
                Dim h = Math.Abs(current.Y - _newRegionStart.Y)
                _newRegionRect = ClampToImage(New Rectangle(x, y, w, h))
                Invalidate()
        End Select
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        If e.Button <> MouseButtons.Left Then Return

        ' A new rectangle under 10 pixels on either side is discarded, and nothing is added or
        ' raised.
        If _dragMode = DragModeKind.Create AndAlso _newRegionRect.Width >= 10 AndAlso _newRegionRect.Height >= 10 Then
            ' The new id is one above the largest id present rather than the count, so an id still
            ' in the list is not reused; ids 1, 2 and 5 give 6.
            Dim nextId = If(_regions.Count = 0, 1, _regions.Max(Function(r) r.Id) + 1)
            ' New regions start with empty text, full confidence and a review flag, so they paint
            ' gold once they are deselected.
            Dim region = New TranslationRegion With {
                .Id = nextId,
                .OriginalText = String.Empty,
                .TranslatedText = String.Empty,
                .X = _newRegionRect.X,
                .Y = _newRegionRect.Y,
                .Width = _newRegionRect.Width,
                .Height = _newRegionRect.Height,
                .Confidence = 1.0,
                .ReviewRequired = True
            }
            _regions.Add(region)
            SetSelectedRegion(region)
            RaiseEvent RegionAdded(region)
        ElseIf _dragMode = DragModeKind.Move OrElse _dragMode = DragModeKind.Resize Then
            ' RegionChanged is raised once on release, not on every move, and is raised even if
            ' the pointer never moved.
            If _selectedRegion IsNot Nothing Then RaiseEvent RegionChanged(_selectedRegion)
        End If

        _dragMode = DragModeKind.None
        _newRegionRect = Rectangle.Empty
        Invalidate()
    End Sub

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        MyBase.OnKeyDown(e)
        ' Delete is handled whether or not an image is loaded. The region is removed from the list
        ' the owner passed in.
        If e.KeyCode = Keys.Delete AndAlso _selectedRegion IsNot Nothing Then
            Dim deleted = _selectedRegion
            _regions.Remove(deleted)
            ' The selection is cleared before RegionDeleted is raised, so handlers already see
            ' SelectedRegion as Nothing.
            SetSelectedRegion(Nothing)
            RaiseEvent RegionDeleted(deleted)
            e.Handled = True
        End If
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        If _image Is Nothing Then
            DrawEmptyMessage(e.Graphics)
            Return
        End If

        e.Graphics.InterpolationMode = InterpolationMode.HighQualityBicubic
        e.Graphics.PixelOffsetMode = PixelOffsetMode.HighQuality
        Dim displayRect = GetImageDisplayRectangle()
        e.Graphics.DrawImage(If(_showTranslated AndAlso _translatedImage IsNot Nothing, _translatedImage, _image), displayRect)

        ' Regions are drawn in list order, so later ones appear on top; HitTest walks backwards so
        ' the topmost one wins a click.
        For Each region As TranslationRegion In _regions
            Dim rect = ImageToClient(region.Bounds)
            ' Orange-red marks the selection, gold marks regions needing review, and green marks
            ' all others.
            Dim regionColor = If(region Is _selectedRegion, Color.OrangeRed, If(region.ReviewRequired, Color.Gold, Color.LimeGreen))
            Using pen As New Pen(regionColor, If(region Is _selectedRegion, 2.0F, 1.0F))
                pen.DashStyle = If(region Is _selectedRegion, DashStyle.Solid, DashStyle.Dash)
                e.Graphics.DrawRectangle(pen, rect.X, rect.Y, rect.Width, rect.Height)
            End Using
            If region Is _selectedRegion Then
                Dim handle = GetResizeHandle(rect)
                Using brush As New SolidBrush(Color.OrangeRed)
                    e.Graphics.FillRectangle(brush, handle)
                End Using
            End If
        Next

        ' Live preview of the rectangle being created, shown only while a Shift-drag is in
        ' progress.
        If _dragMode = DragModeKind.Create AndAlso Not _newRegionRect.IsEmpty Then
            Dim rect = ImageToClient(_newRegionRect)
            Using pen As New Pen(Color.DeepSkyBlue, 2.0F)
                pen.DashStyle = DashStyle.Dash
                e.Graphics.DrawRectangle(pen, rect.X, rect.Y, rect.Width, rect.Height)
            End Using
        End If
    End Sub

    Private Sub DrawEmptyMessage(graphics As Graphics)
        ' The title sits about 80 pixels above the vertical middle but no closer than 30 pixels to
        ' the top. Layout widths are held at 1 or more so a very small control still gets a valid
        ' box.
        Dim titleY = Math.Max(30, ClientSize.Height \ 2 - 80)
        Using font As New Font("맑은 고딕", 16.0F, FontStyle.Bold), smallFont As New Font("맑은 고딕", 10.0F), brush As New SolidBrush(UiTheme.TextColor), muted As New SolidBrush(UiTheme.MutedTextColor)
            Using centered As New StringFormat With {.Alignment = StringAlignment.Center}
                graphics.DrawString("상품 이미지 작업을 시작하세요", font, brush, New RectangleF(12, titleY, Math.Max(1, ClientSize.Width - 24), 65), centered)
                graphics.DrawString("이미지나 폴더를 이곳에 끌어 놓으세요" & Environment.NewLine & Environment.NewLine & "01 이미지 추가   →   02 번역·편집   →   03 저장" & Environment.NewLine & Environment.NewLine & "일반 크기 조절·워터마크는 API 키 없이 사용할 수 있습니다.", smallFont, muted, New RectangleF(20, titleY + 70, Math.Max(1, ClientSize.Width - 40), 150), centered)
            End Using
        End Using
    End Sub

    Private Sub RecalculateScrollSize()
        ' A zero client size, as when the window is minimised, would make the fit scale zero; an
        ' empty minimum size removes the scrollbars.
        If _image Is Nothing OrElse ClientSize.Width <= 0 OrElse ClientSize.Height <= 0 Then
            AutoScrollMinSize = Size.Empty
            Return
        End If
        Dim availableWidth = Math.Max(1, ClientSize.Width - 20)
        Dim availableHeight = Math.Max(1, ClientSize.Height - 20)
        ' Example: an 800×600 client gives 780×580 of space; a 1600×900 image gives ratios 0.4875
        ' and 0.644, so the fit scale is 0.4875.
        _fitScale = CSng(Math.Min(availableWidth / CDbl(_image.Width), availableHeight / CDbl(_image.Height)))
        If _fitScale <= 0 Then _fitScale = 1.0F
        Dim total = _fitScale * _zoom
        ' Scaled image size plus the 20-pixel margin. At zoom 1 this is no larger than the client
        ' area, so the scrollbars appear only after zooming in.
        AutoScrollMinSize = New Size(Math.Max(1, CInt(Math.Ceiling(_image.Width * total)) + 20), Math.Max(1, CInt(Math.Ceiling(_image.Height * total)) + 20))
    End Sub

    Private Function GetImageDisplayRectangle() As RectangleF
        Dim totalScale = _fitScale * _zoom
        Dim width = _image.Width * totalScale
        Dim height = _image.Height * totalScale
        Dim offset = AutoScrollPosition
        ' The image is centred when it is smaller than the client area and otherwise placed 10
        ' pixels from the edge. AutoScrollPosition is zero or negative, so scrolling shifts the
        ' image up and left.
        Dim x = offset.X + Math.Max(10.0F, (ClientSize.Width - width) / 2.0F)
        Dim y = offset.Y + Math.Max(10.0F, (ClientSize.Height - height) / 2.0F)
        Return New RectangleF(x, y, width, height)
    End Function

    Private Function ImageToClient(rect As Rectangle) As RectangleF
        Dim baseRect = GetImageDisplayRectangle()
        Dim scale = _fitScale * _zoom
        Return New RectangleF(baseRect.X + rect.X * scale, baseRect.Y + rect.Y * scale, rect.Width * scale, rect.Height * scale)
    End Function

    Private Function ClientToImage(point As Point) As Point
        Dim displayRect = GetImageDisplayRectangle()
        ' The lower bound prevents division by zero.
        Dim scale = Math.Max(0.0001F, _fitScale * _zoom)
        Dim x = CInt((point.X - displayRect.X) / scale)
        Dim y = CInt((point.Y - displayRect.Y) / scale)
        ' CInt rounds to the nearest whole number, and the result is clamped to a valid pixel, so
        ' a press outside the image maps to the nearest edge pixel.
        Return New Point(Math.Max(0, Math.Min(_image.Width - 1, x)), Math.Max(0, Math.Min(_image.Height - 1, y)))
    End Function

    Private Function HitTest(clientPoint As Point) As TranslationRegion
        ' Searches from the last region to the first so the region drawn on top is found first.
        For index = _regions.Count - 1 To 0 Step -1
            Dim region = _regions(index)
            If ImageToClient(region.Bounds).Contains(clientPoint.X, clientPoint.Y) Then Return region
        Next
        Return Nothing
    End Function

    Private Function IsOnResizeHandle(clientPoint As Point, region As TranslationRegion) As Boolean
        Return GetResizeHandle(ImageToClient(region.Bounds)).Contains(clientPoint.X, clientPoint.Y)
    End Function

    Private Shared Function GetResizeHandle(rect As RectangleF) As RectangleF
        ' The handle is a fixed 10×10 client-pixel square inside the bottom-right corner, so its
        ' size does not change with zoom.
        Return New RectangleF(rect.Right - 10, rect.Bottom - 10, 10, 10)
    End Function

    Private Function ClampToImage(rect As Rectangle) As Rectangle
        Dim x = Math.Max(0, Math.Min(_image.Width - 1, rect.X))
        Dim y = Math.Max(0, Math.Min(_image.Height - 1, rect.Y))
        ' Width and height are at least 1 and never extend past the right or bottom edge of the
        ' image.
        Dim width = Math.Max(1, Math.Min(rect.Width, _image.Width - x))
        Dim height = Math.Max(1, Math.Min(rect.Height, _image.Height - y))
        Return New Rectangle(x, y, width, height)
    End Function

    Private Enum DragModeKind
        None
        Move
        Resize
        Create
    End Enum

    Private Sub SetSelectedRegion(region As TranslationRegion)
        ' Reselecting the current region raises no event and causes no repaint.
        If ReferenceEquals(_selectedRegion, region) Then Return
        _selectedRegion = region
        RaiseEvent SelectedRegionChanged(region)
        Invalidate()
    End Sub
End Class
End Namespace
