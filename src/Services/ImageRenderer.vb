Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Drawing.Text
Imports ShoppingImageAiPro.Models

Namespace Services
    ''' <summary>
    ''' Draws a translation into its image and applies the Image and Watermark tabs' settings.
    ''' Every method returns a new bitmap and leaves its input as it was.
    ''' </summary>
    Public NotInheritable Class ImageRenderer
        ''' <summary>
        ''' The class holds only shared members, so the private constructor keeps it from being
        ''' created.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The source is first copied into a new 32-bit ARGB bitmap, and every later step draws
        ''' only on that copy. Regions marked Excluded or PreserveOriginal are left exactly as the
        ''' source shows them.
        ''' </summary>
        Public Shared Function RenderTranslation(source As Bitmap, translation As ImageTranslationResult, settings As AppSettings) As Bitmap
            Dim output As New Bitmap(source.Width, source.Height, PixelFormat.Format32bppArgb)
            Using g = Graphics.FromImage(output)
                g.DrawImage(source, New Rectangle(0, 0, source.Width, source.Height))
            End Using
            ' With no translation or no region list, the result is a plain copy of the source.
            If translation Is Nothing OrElse translation.Regions Is Nothing Then Return output

            For Each region In translation.Regions.Where(Function(r) Not r.Excluded AndAlso Not r.PreserveOriginal)
                ' The region is clipped to the image. A box lying wholly outside the image becomes
                ' empty and is skipped.
                Dim box = Rectangle.Intersect(region.Bounds, New Rectangle(0, 0, output.Width, output.Height))
                If box.Width < 1 OrElse box.Height < 1 Then Continue For
                ' Both colours are read before anything is removed, while the source text is still there.
                ' OCR's own background sample: the median, by brightness, of the box's border.
                Dim sampled = OcrService.SampleBackground(output, box)
                Dim background = If(region.AutoBackgroundColor, sampled, Color.FromArgb(region.BackgroundArgb))
                Dim textColor = If(region.AutoTextColor, FindTextColor(output, box, sampled, background), Color.FromArgb(region.TextArgb))
                ' Auto rebuilds the box from the pixels around it. SolidColor paints it with the
                ' background forced fully opaque. TransparentOverlay paints at alpha 190 of 255,
                ' so the old text still shows faintly. Any other mode paints nothing, and the text
                ' goes straight over the original.
                Select Case region.RestoreMode
                    Case BackgroundRestoreMode.Auto
                        FillFromSurroundings(output, box)
                    Case BackgroundRestoreMode.SolidColor
                        Using g = Graphics.FromImage(output), brush As New SolidBrush(Color.FromArgb(255, background))
                            g.FillRectangle(brush, box)
                        End Using
                    Case BackgroundRestoreMode.TransparentOverlay
                        Using g = Graphics.FromImage(output), brush As New SolidBrush(Color.FromArgb(190, background))
                            g.FillRectangle(brush, box)
                        End Using
                End Select
                ' Text is drawn last so it sits on top of whatever fill was chosen.
                DrawText(output, region, box, textColor, settings)
            Next
            Return output
        End Function

        ''' <summary>
        ''' Each pixel blends the pixels just outside the box: the left and right ones of its row and
        ''' the top and bottom ones of its column, each weighted by how near its edge is.
        ''' </summary>
        Private Shared Sub FillFromSurroundings(image As Bitmap, box As Rectangle)
            ' These are the columns and rows just outside the box; Right and Bottom are exclusive,
            ' so box.Right is the first pixel past it. When the box touches an image edge, the
            ' clamp picks the box's own outermost pixel instead.
            Dim left = Math.Max(0, box.Left - 1), right = Math.Min(image.Width - 1, box.Right)
            Dim top = Math.Max(0, box.Top - 1), bottom = Math.Min(image.Height - 1, box.Bottom)
            ' Edge pixels are cached before any SetPixel call. When a clamped edge lies inside the
            ' box, it would otherwise be read after being overwritten.
            Dim leftColumn(box.Height - 1), rightColumn(box.Height - 1), topRow(box.Width - 1), bottomRow(box.Width - 1) As Color
            For y = 0 To box.Height - 1
                leftColumn(y) = image.GetPixel(left, box.Top + y)
                rightColumn(y) = image.GetPixel(right, box.Top + y)
            Next
            For x = 0 To box.Width - 1
                topRow(x) = image.GetPixel(box.Left + x, top)
                bottomRow(x) = image.GetPixel(box.Left + x, bottom)
            Next
            For y = 0 To box.Height - 1
                For x = 0 To box.Width - 1
                    ' Each weight is 1 over the distance to that side. In a 4 px wide, 2 px high
                    ' box at x = 0, y = 0, the weights are left 1, right 1/4, top 1 and bottom
                    ' 1/2. The total is 2.75, so the left and top pixels dominate.
                    Dim wl = 1.0 / (x + 1), wr = 1.0 / (box.Width - x), wt = 1.0 / (y + 1), wb = 1.0 / (box.Height - y)
                    Dim colors = {leftColumn(y), rightColumn(y), topRow(x), bottomRow(x)}
                    Dim weights = {wl, wr, wt, wb}
                    Dim a = 0.0, r = 0.0, gr = 0.0, b = 0.0
                    For i = 0 To 3
                        a += colors(i).A * weights(i) : r += colors(i).R * weights(i)
                        gr += colors(i).G * weights(i) : b += colors(i).B * weights(i)
                    Next
                    Dim total = wl + wr + wt + wb
                    ' Each channel is a weighted mean of values from 0 to 255, so the result
                    ' always stays in range.
                    image.SetPixel(box.Left + x, box.Top + y, Color.FromArgb(CInt(a / total), CInt(r / total), CInt(gr / total), CInt(b / total)))
                Next
            Next
        End Sub

        ''' <summary>
        ''' The average of the pixels that differ clearly from the box's own background; with no
        ''' clear ink in the box, black or white, whichever stands out from the fill.
        ''' </summary>
        Private Shared Function FindTextColor(image As Bitmap, box As Rectangle, sampled As Color, fill As Color) As Color
            Dim ink As New List(Of Color)()
            ' Sampling is capped at about 80 columns by 40 rows. A 400 px wide box steps by 5 px;
            ' boxes under 80 px wide check every column.
            Dim stepX = Math.Max(1, box.Width \ 80), stepY = Math.Max(1, box.Height \ 40)
            For y = box.Top To box.Bottom - 1 Step stepY
                For x = box.Left To box.Right - 1 Step stepX
                    Dim c = image.GetPixel(x, y)
                    ' Ink is judged against the sampled border colour, not the chosen fill, so a
                    ' manual background does not hide the real text pixels.
                    If OcrService.ColorDistance(c, sampled) >= 120 Then ink.Add(c)
                Next
            Next
            If ink.Count = 0 Then
                ' This is the luma of the fill, weighted 0.299/0.587/0.114. A white fill gives
                ' 255, which is above 140, so the text is black. A navy (0,0,128) fill gives about
                ' 15, so the text is white.
                Return If(fill.R * 0.299 + fill.G * 0.587 + fill.B * 0.114 > 140, Color.Black, Color.White)
            End If
            ' Alpha is ignored here, so the text colour comes out opaque.
            Return Color.FromArgb(CInt(ink.Average(Function(c) c.R)), CInt(ink.Average(Function(c) c.G)), CInt(ink.Average(Function(c) c.B)))
        End Function

        ''' <summary>
        ''' Starts at FontSize and shrinks, wrapping allowed, until the text fits the box, but never
        ''' below MinFontSize.
        ''' </summary>
        Private Shared Sub DrawText(image As Bitmap, region As TranslationRegion, box As Rectangle, color As Color, settings As AppSettings)
            ' A blank translation draws nothing, but the box has already been filled by the
            ' restore step.
            If String.IsNullOrWhiteSpace(region.TranslatedText) Then Return
            ' The region's own font is tried first, then the settings default, then the system
            ' default font.
            Dim family = ResolveFontFamily(region.FontName, If(settings Is Nothing, Nothing, settings.DefaultFontName))
            Dim style = If(region.IsBold, FontStyle.Bold, FontStyle.Regular)
            ' The floor is at least 1 px, and 9 px when there are no settings. The starting size
            ' is raised to it if smaller.
            Dim minSize = Math.Max(1.0F, If(settings Is Nothing, 9.0F, settings.MinFontSize))
            Dim size = Math.Max(minSize, region.FontSize)
            Using g = Graphics.FromImage(image), format As New StringFormat()
                g.TextRenderingHint = TextRenderingHint.AntiAlias
                g.SmoothingMode = SmoothingMode.HighQuality
                ' The clip keeps text that still overflows at the minimum size from spilling
                ' outside its box.
                g.SetClip(box)
                format.Alignment = If(region.Alignment = HorizontalTextAlignment.Left, StringAlignment.Near, If(region.Alignment = HorizontalTextAlignment.Right, StringAlignment.Far, StringAlignment.Center))
                format.LineAlignment = StringAlignment.Center
                Dim font As Font = Nothing
                Do
                    ' Each attempt disposes the previous font, so only the final one survives the
                    ' loop.
                    If font IsNot Nothing Then font.Dispose()
                    font = New Font(family, size, style, GraphicsUnit.Pixel)
                    ' The box width is passed as the layout width, so text wraps to it. The 1 px
                    ' tolerance below absorbs the measured width slightly exceeding that limit.
                    Dim measured = g.MeasureString(region.TranslatedText, font, box.Width, format)
                    ' The loop shrinks by 1 px each round. It always ends, because size reaches
                    ' minSize. For example, from 30 px with a 9 px floor it tries at most 22
                    ' sizes.
                    If (measured.Height <= box.Height AndAlso measured.Width <= box.Width + 1) OrElse size <= minSize Then Exit Do
                    size = Math.Max(minSize, size - 1.0F)
                Loop
                Using brush As New SolidBrush(Color.FromArgb(255, color))
                    g.DrawString(region.TranslatedText, font, brush, New RectangleF(box.X, box.Y, box.Width, box.Height), format)
                End Using
                font.Dispose()
            End Using
        End Sub

        ''' <summary>
        ''' Names are tried in the order given and matched case-insensitively against installed
        ''' families; blank names are skipped. The match is rebuilt by name, so it does not depend
        ''' on the collection disposed at the end of the Using block.
        ''' </summary>
        Private Shared Function ResolveFontFamily(ParamArray names As String()) As FontFamily
            Using installed As New InstalledFontCollection()
                For Each name In names
                    If String.IsNullOrWhiteSpace(name) Then Continue For
                    Dim found = installed.Families.FirstOrDefault(Function(f) String.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase))
                    If found IsNot Nothing Then Return New FontFamily(found.Name)
                Next
            End Using
            Return SystemFonts.DefaultFont.FontFamily
        End Function

        ''' <summary>
        ''' Resize, margin, canvas, then watermark, each only when its setting is on.
        ''' </summary>
        Public Shared Function ApplyGeneralProcessing(source As Bitmap, settings As AppSettings) As Bitmap
            ' The first step copies the source, so each later Replace can dispose the current
            ' bitmap without ever disposing the caller's image.
            Dim current As Bitmap = Place(source, source.Width, source.Height, New Rectangle(0, 0, source.Width, source.Height), Color.Transparent)
            ' The canvas colour fills both the margin and the empty canvas area.
            Dim background = Color.FromArgb(settings.CanvasArgb)
            If settings.ResizeEnabled AndAlso settings.ResizeWidth > 0 AndAlso settings.ResizeHeight > 0 Then
                Dim w = settings.ResizeWidth, h = settings.ResizeHeight
                If settings.KeepAspectRatio Then
                    ' The image fits inside the target without distortion. For example, 1000×500
                    ' into 800×800 gives a scale of min(0.8, 1.6) = 0.8, so the result is 800×400.
                    ' Without KeepAspectRatio the image is stretched to exactly w×h.
                    Dim scale = Math.Min(w / CDbl(current.Width), h / CDbl(current.Height))
                    w = Math.Max(1, CInt(Math.Round(current.Width * scale)))
                    h = Math.Max(1, CInt(Math.Round(current.Height * scale)))
                End If
                current = Replace(current, Place(current, w, h, New Rectangle(0, 0, w, h), Color.Transparent))
            End If
            If settings.MarginEnabled AndAlso settings.MarginValue > 0 Then
                ' In percent mode each axis uses its own dimension. 5% of 800×400 gives mx = 40
                ' and my = 20, so the image becomes 880×440.
                Dim mx = If(settings.MarginIsPercent, CInt(Math.Round(current.Width * settings.MarginValue / 100.0)), settings.MarginValue)
                Dim my = If(settings.MarginIsPercent, CInt(Math.Round(current.Height * settings.MarginValue / 100.0)), settings.MarginValue)
                current = Replace(current, Place(current, current.Width + 2 * mx, current.Height + 2 * my, New Rectangle(mx, my, current.Width, current.Height), background))
            End If
            If settings.CanvasEnabled AndAlso settings.CanvasWidth > 0 AndAlso settings.CanvasHeight > 0 Then
                ' Scaled down to fit, never up, and centred.
                Dim scale = Math.Min(1.0, Math.Min(settings.CanvasWidth / CDbl(current.Width), settings.CanvasHeight / CDbl(current.Height)))
                Dim w = Math.Max(1, CInt(Math.Round(current.Width * scale))), h = Math.Max(1, CInt(Math.Round(current.Height * scale)))
                ' The centring offsets use integer division. An 880×440 image on a 1000×1000
                ' canvas keeps scale 1 and lands at (60, 280).
                Dim target As New Rectangle((settings.CanvasWidth - w) \ 2, (settings.CanvasHeight - h) \ 2, w, h)
                current = Replace(current, Place(current, settings.CanvasWidth, settings.CanvasHeight, target, background))
            End If
            ' The watermark is drawn in place on the final bitmap, after all resizing, so its size
            ' follows the output size.
            If settings.WatermarkEnabled Then DrawWatermark(current, settings)
            Return current
        End Function

        ''' <summary>
        ''' The old bitmap is disposed here, so the caller must only use the returned one
        ''' afterwards.
        ''' </summary>
        Private Shared Function Replace(old As Bitmap, replacement As Bitmap) As Bitmap
            old.Dispose()
            Return replacement
        End Function

        ''' <summary>
        ''' The source is scaled into target on a width×height bitmap cleared to background. A
        ''' transparent background leaves everything outside target transparent.
        ''' </summary>
        Private Shared Function Place(source As Bitmap, width As Integer, height As Integer, target As Rectangle, background As Color) As Bitmap
            Dim output As New Bitmap(width, height, PixelFormat.Format32bppArgb)
            Using g = Graphics.FromImage(output)
                g.Clear(background)
                g.InterpolationMode = InterpolationMode.HighQualityBicubic
                g.PixelOffsetMode = PixelOffsetMode.HighQuality
                g.CompositingMode = CompositingMode.SourceOver
                Using attributes As New ImageAttributes()
                    ' Tile flipping keeps the edges from fading into the background when scaling.
                    attributes.SetWrapMode(WrapMode.TileFlipXY)
                    g.DrawImage(source, target, 0, 0, source.Width, source.Height, GraphicsUnit.Pixel, attributes)
                End Using
            End Using
            Return output
        End Function

        Private Shared Sub DrawWatermark(image As Bitmap, settings As AppSettings)
            ' Opacity is clamped to 0–100 and mapped to 0–1.
            Dim opacity = Math.Max(0, Math.Min(100, settings.WatermarkOpacity)) / 100.0F
            ' The mark's width is a share of the image width, at least 1%. For example, 20% of an
            ' 800 px image is 160 px.
            Dim targetWidth = Math.Max(1, CInt(image.Width * Math.Max(1, settings.WatermarkScalePercent) / 100.0))
            Dim mark As Bitmap = Nothing
            If Not String.IsNullOrWhiteSpace(settings.WatermarkImagePath) AndAlso File.Exists(settings.WatermarkImagePath) Then
                Using loaded = ImageUtility.LoadBitmapUnlocked(settings.WatermarkImagePath)
                    ' Height follows the logo's aspect ratio. A 400×200 logo scaled to 160 px wide
                    ' becomes 160×80.
                    Dim h = Math.Max(1, CInt(loaded.Height * targetWidth / CDbl(loaded.Width)))
                    mark = Place(loaded, targetWidth, h, New Rectangle(0, 0, targetWidth, h), Color.Transparent)
                End Using
            End If
            If Not String.IsNullOrWhiteSpace(settings.WatermarkText) Then
                ' The text is rendered at the same width and stacked under the logo. StackBelow
                ' takes ownership of both bitmaps.
                mark = StackBelow(mark, RenderWatermarkText(settings.WatermarkText, targetWidth, settings))
            End If
            If mark Is Nothing Then Return

            ' Binding mark to watermark in the Using disposes it on every exit, including the
            ' early return after tiling.
            Using watermark = mark, g = Graphics.FromImage(image), attributes As New ImageAttributes()
                ' Matrix33 scales each pixel's alpha, so the whole mark is drawn at the chosen
                ' opacity.
                attributes.SetColorMatrix(New ColorMatrix() With {.Matrix33 = opacity})
                Dim m = Math.Max(0, settings.WatermarkMargin)
                If settings.RepeatWatermark Then
                    ' Tiles start m px in from the edge and step by the mark's size plus 2m. That
                    ' leaves a 2m gap between neighbouring tiles.
                    For y = m To image.Height - 1 Step mark.Height + m * 2
                        For x = m To image.Width - 1 Step mark.Width + m * 2
                            g.DrawImage(mark, New Rectangle(x, y, mark.Width, mark.Height), 0, 0, mark.Width, mark.Height, GraphicsUnit.Pixel, attributes)
                        Next
                    Next
                    Return
                End If
                ' The position value is read as a cell of a 3×3 grid, row by row. For example, 5
                ' gives column 2 and row 1, which places the mark at the right edge, vertically
                ' centred.
                Dim column = CInt(settings.WatermarkPosition) Mod 3, row = CInt(settings.WatermarkPosition) \ 3
                Dim px = If(column = 0, m, If(column = 1, (image.Width - mark.Width) \ 2, image.Width - mark.Width - m))
                Dim py = If(row = 0, m, If(row = 1, (image.Height - mark.Height) \ 2, image.Height - mark.Height - m))
                g.DrawImage(mark, New Rectangle(px, py, mark.Width, mark.Height), 0, 0, mark.Width, mark.Height, GraphicsUnit.Pixel, attributes)
            End Using
        End Sub

        ''' <summary>
        ''' White text with a dark outline, sized so that it is targetWidth wide.
        ''' </summary>
        Private Shared Function RenderWatermarkText(text As String, targetWidth As Integer, settings As AppSettings) As Bitmap
            Dim family = ResolveFontFamily(settings.DefaultFontName)
            Using path As New GraphicsPath()
                ' The path is built at a nominal 100 px size and then scaled, so the text's
                ' measured width becomes targetWidth.
                path.AddString(text, family, CInt(FontStyle.Bold), 100.0F, Point.Empty, StringFormat.GenericTypographic)
                Dim bounds = path.GetBounds()
                Dim scale = targetWidth / Math.Max(1.0F, bounds.Width)
                Using matrix As New Matrix()
                    matrix.Scale(scale, scale)
                    ' The translate is prepended, so it runs before the scale. A point maps to (p
                    ' − bounds.X)·scale + 2, which puts the text's left edge 2 px in, and its top
                    ' edge likewise.
                    matrix.Translate(-bounds.X + 2 / scale, -bounds.Y + 2 / scale)
                    path.Transform(matrix)
                End Using
                ' The extra 4 px gives that 2 px padding on each side.
                Dim output As New Bitmap(targetWidth + 4, Math.Max(1, CInt(bounds.Height * scale) + 4), PixelFormat.Format32bppArgb)
                Using g = Graphics.FromImage(output), outline As New Pen(Color.FromArgb(160, 0, 0, 0), Math.Max(1.0F, targetWidth / 150.0F))
                    g.SmoothingMode = SmoothingMode.AntiAlias
                    ' The outline is stroked first and the fill covers its inner half, leaving
                    ' only a dark rim outside the white glyphs.
                    g.DrawPath(outline, path)
                    g.FillPath(Brushes.White, path)
                End Using
                Return output
            End Using
        End Function

        ''' <summary>
        ''' With no image mark, the text bitmap is returned as it is. Otherwise both inputs are
        ''' centred horizontally, disposed, and replaced by the new bitmap.
        ''' </summary>
        Private Shared Function StackBelow(top As Bitmap, bottom As Bitmap) As Bitmap
            If top Is Nothing Then Return bottom
            Dim output As New Bitmap(Math.Max(top.Width, bottom.Width), top.Height + bottom.Height, PixelFormat.Format32bppArgb)
            Using g = Graphics.FromImage(output)
                g.DrawImageUnscaled(top, (output.Width - top.Width) \ 2, 0)
                g.DrawImageUnscaled(bottom, (output.Width - bottom.Width) \ 2, top.Height)
            End Using
            top.Dispose()
            bottom.Dispose()
            Return output
        End Function

        ''' <summary>
        ''' OutputFolder + prefix + (product code or file name) + suffix + language code + extension.
        ''' A name that is the source file or is in usedPaths (reserved by the caller or already used in
        ''' this run) gets _2, _3 ... added.
        ''' </summary>
        Public Shared Function BuildOutputPath(item As ImageWorkItem, settings As AppSettings, translated As Boolean, usedPaths As ISet(Of String)) As String
            ' For example, prefix "p_", file "shoe.jpg", suffix "_v" and a translated English
            ' output give "p_shoe_v_en" before the extension.
            Dim baseName = If(settings.UseProductCode AndAlso Not String.IsNullOrWhiteSpace(item.ProductCode), item.ProductCode.Trim(), Path.GetFileNameWithoutExtension(item.FilePath))
            Dim name = settings.FilePrefix & baseName & settings.FileSuffix
            If settings.AppendLanguageCode AndAlso translated Then name &= "_" & settings.TargetLanguage
            ' Invalid characters are replaced after assembly, which also covers characters such as
            ' "/" taken from a product code.
            For Each c In Path.GetInvalidFileNameChars()
                name = name.Replace(c, "_"c)
            Next
            ' Every format other than PNG gets a .jpg extension.
            Dim extension = If(String.Equals(settings.OutputFormat, "PNG", StringComparison.OrdinalIgnoreCase), ".png", ".jpg")
            ' Full paths are compared, so differently written forms of the same location still
            ' count as the same file.
            Dim candidate = Path.GetFullPath(Path.Combine(settings.OutputFolder, name & extension))
            Dim number = 2
            ' The first clash gives name_2, then name_3, and so on. The source file is compared
            ' case-insensitively; usedPaths uses its own comparer.
            While String.Equals(candidate, Path.GetFullPath(item.FilePath), StringComparison.OrdinalIgnoreCase) OrElse usedPaths.Contains(candidate)
                candidate = Path.GetFullPath(Path.Combine(settings.OutputFolder, name & "_" & number & extension))
                number += 1
            End While
            ' The chosen path is reserved in the set, so later calls in the same run pick another
            ' name.
            usedPaths.Add(candidate)
            Return candidate
        End Function

        ''' <summary>
        ''' Renders the item's translation when translated is True, applies the general processing
        ''' and saves the result; returns the path written.
        ''' </summary>
        Public Shared Function ProcessAndSave(item As ImageWorkItem, settings As AppSettings, translated As Boolean, usedPaths As ISet(Of String)) As String
            Using source = ImageUtility.LoadBitmapUnlocked(item.FilePath)
                ' Without translation, a clone is used, so each Using block disposes its own
                ' separate bitmap.
                Using rendered = If(translated, RenderTranslation(source, item.Translation, settings), CType(source.Clone(), Bitmap))
                    Using processed = ApplyGeneralProcessing(rendered, settings)
                        ' The name is reserved only after processing succeeds, so a failed render
                        ' uses up no output name.
                        Dim outputPath = BuildOutputPath(item, settings, translated, usedPaths)
                        ImageUtility.SaveBitmap(processed, outputPath, settings.OutputFormat, settings.JpegQuality)
                        ' OutputPath is set only after SaveBitmap returns without an exception.
                        item.OutputPath = outputPath
                        Return outputPath
                    End Using
                End Using
            End Using
        End Function
    End Class
End Namespace
