''' <summary>
''' The translated image, general processing and output names.
''' </summary>
Public Class RenderTests
    Private Shared Function SourceWithText() As Bitmap
        ' Each column's red value is 200 + x\8, rising from 200 at x 0 to 249 at x 399, with fixed
        ' green 220 and blue 240. Restoring therefore has to continue a gradient rather than fill
        ' one flat colour. HELLO is drawn in black over it.
        Dim bitmap As New Bitmap(400, 120)
        Using g = Graphics.FromImage(bitmap), font As New Font(FontFamily.GenericSansSerif, 40, FontStyle.Bold, GraphicsUnit.Pixel)
            For x = 0 To 399
                Using pen As New Pen(Color.FromArgb(200 + x \ 8, 220, 240))
                    g.DrawLine(pen, x, 0, x, 119)
                End Using
            Next
            g.DrawString("HELLO", font, Brushes.Black, 60, 30)
        End Using
        Return bitmap
    End Function

    ''' <summary>
    ''' The box spans x 50 to 350 and y 25 to 95, and encloses the drawn HELLO.
    ''' </summary>
    Private Shared ReadOnly Box As New Rectangle(50, 25, 300, 70)

    <Fact>
    Public Sub AutoRestoreRemovesTheTextAndTheTranslationIsDrawnInItsColour()
        Using source = SourceWithText()
            ' An empty translation with Auto restore tests background removal alone.
            Dim region As New TranslationRegion With {.TranslatedText = "", .RestoreMode = BackgroundRestoreMode.Auto}
            region.SetBounds(Box)
            Using cleared = ImageRenderer.RenderTranslation(source, New ImageTranslationResult With {.Regions = {region}.ToList()}, New AppSettings())
                Assert.Equal(0, CountPixels(cleared, Box, AddressOf IsDark))
                ' The shading goes on through the box: its left and right ends keep their colours.
                Assert.True(Math.Abs(CInt(cleared.GetPixel(55, 60).R) - source.GetPixel(55, 60).R) <= 3)
                Assert.True(Math.Abs(CInt(cleared.GetPixel(345, 60).R) - source.GetPixel(345, 60).R) <= 3)
            End Using
            region.TranslatedText = "안녕하세요"
            region.AutoTextColor = False
            region.TextArgb = Color.Red.ToArgb()
            Using rendered = ImageRenderer.RenderTranslation(source, New ImageTranslationResult With {.Regions = {region}.ToList()}, New AppSettings())
                ' The original black text must be gone. More than 50 strongly red pixels show that
                ' the manual text colour was used.
                Assert.Equal(0, CountPixels(rendered, Box, AddressOf IsDark))
                Assert.True(CountPixels(rendered, Box, Function(c) c.R > 200 AndAlso c.G < 60) > 50)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub SolidFillAlignmentShrinkingAndSkippedRegions()
        Using source = SourceWithText()
            ' The left-aligned "A" is drawn on a fixed blue fill.
            Dim solid As New TranslationRegion With {.TranslatedText = "A", .RestoreMode = BackgroundRestoreMode.SolidColor, .AutoBackgroundColor = False,
                .BackgroundArgb = Color.Blue.ToArgb(), .Alignment = HorizontalTextAlignment.Left, .FontSize = 30}
            solid.SetBounds(Box)
            Using rendered = ImageRenderer.RenderTranslation(source, New ImageTranslationResult With {.Regions = {solid}.ToList()}, New AppSettings())
                ' (340, 90) lies near the box's bottom-right corner, far from the text, so it must
                ' be pure fill colour.
                Assert.Equal(Color.Blue.ToArgb(), rendered.GetPixel(340, 90).ToArgb())
                ' The auto text colour is the source text's black; left alignment keeps it in the left part.
                Assert.True(CountPixels(rendered, New Rectangle(50, 25, 60, 70), AddressOf IsDark) > 20)
                ' The right 200 px of the box must have no dark pixels, so left alignment keeps
                ' the single letter at the box's left edge.
                Assert.Equal(0, CountPixels(rendered, New Rectangle(150, 25, 200, 70), AddressOf IsDark))
            End Using
            solid.Alignment = HorizontalTextAlignment.Center
            solid.TranslatedText = "아주 긴 번역 문구가 상자 안에 들어가도록 줄어듭니다"
            ' A font size of 120 and a long text would overflow the 300x70 box, so the text must
            ' shrink to fit.
            solid.FontSize = 120
            Using rendered = ImageRenderer.RenderTranslation(source, New ImageTranslationResult With {.Regions = {solid}.ToList()}, New AppSettings())
                Assert.True(CountPixels(rendered, Box, AddressOf IsDark) > 20)
                ' The whole-image count must equal the in-box count, so no shrunk text may spill
                ' outside the box.
                Assert.Equal(CountPixels(rendered, New Rectangle(0, 0, 400, 120), AddressOf IsDark), CountPixels(rendered, Box, AddressOf IsDark))
            End Using
            ' An Excluded region must leave the source untouched, so HELLO's dark pixels remain.
            solid.Excluded = True
            Using rendered = ImageRenderer.RenderTranslation(source, New ImageTranslationResult With {.Regions = {solid}.ToList()}, New AppSettings())
                Assert.True(CountPixels(rendered, Box, AddressOf IsDark) > 100)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ResizeMarginCanvasAndWatermarkInThatOrder()
        ' The 10% margin applies to each dimension on each side: 50 px across and 25 px down for
        ' the 500x250 image.
        Dim settings As New AppSettings With {
            .ResizeEnabled = True, .ResizeWidth = 500, .ResizeHeight = 500, .KeepAspectRatio = True,
            .MarginEnabled = True, .MarginValue = 10, .MarginIsPercent = True,
            .CanvasEnabled = True, .CanvasWidth = 600, .CanvasHeight = 600, .CanvasArgb = Color.Black.ToArgb(),
            .WatermarkEnabled = True, .WatermarkText = "SHOP", .WatermarkOpacity = 100, .WatermarkPosition = WatermarkPosition.BottomRight}
        Using source As New Bitmap(800, 400), g = Graphics.FromImage(source)
            g.Clear(Color.Green)
            Using processed = ImageRenderer.ApplyGeneralProcessing(source, settings)
                ' 800x400 -> 500x250 -> 600x300 with the margin -> centred on 600x600.
                Assert.Equal(New Size(600, 600), processed.Size)
                ' After centring, the image occupies rows 150 to 450, so (300, 160) falls in the
                ' top margin band and (40, 300) in the left band. Both must be black, not green.
                Assert.Equal(Color.Black.ToArgb(), processed.GetPixel(300, 160).ToArgb())
                Assert.Equal(Color.Black.ToArgb(), processed.GetPixel(40, 300).ToArgb())
                Assert.Equal(Color.Green.ToArgb(), processed.GetPixel(100, 300).ToArgb())
                ' Light watermark pixels must appear only in the bottom-right corner over the
                ' black canvas. This shows the watermark is drawn last, after the canvas.
                Assert.True(CountPixels(processed, New Rectangle(450, 400, 150, 200), Function(c) c.R > 200 AndAlso c.G > 200) > 50)
                Assert.Equal(0, CountPixels(processed, New Rectangle(0, 0, 150, 200), Function(c) c.R > 200 AndAlso c.G > 200))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ImageWatermarkIsTiledAtItsOpacity()
        Dim markPath = Path.Combine(NewFolder(), "mark.png")
        Using mark As New Bitmap(40, 20), g = Graphics.FromImage(mark)
            g.Clear(Color.Red)
            mark.Save(markPath, Imaging.ImageFormat.Png)
        End Using
        Dim settings As New AppSettings With {.WatermarkEnabled = True, .WatermarkImagePath = markPath, .WatermarkOpacity = 50,
            .WatermarkScalePercent = 10, .WatermarkMargin = 10, .RepeatWatermark = True}
        Using source As New Bitmap(400, 400), g = Graphics.FromImage(source)
            g.Clear(Color.White)
            Using processed = ImageRenderer.ApplyGeneralProcessing(source, settings)
                ' 10% of 400 px is a 40x20 mark, every 60 px across and 40 px down from (10, 10).
                For Each p In {New Point(20, 15), New Point(320, 335)}
                    Dim c = processed.GetPixel(p.X, p.Y)
                    Assert.InRange(CInt(c.G), 100, 160)
                    Assert.Equal(255, CInt(c.R))
                Next
                ' x 55 falls in the gap between the first mark (x 10 to 50) and the second (x 70
                ' to 110).
                Assert.Equal(Color.White.ToArgb(), processed.GetPixel(55, 15).ToArgb())
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub TransparentCanvasSurvivesAsPngOnly()
        Dim folder = NewFolder()
        Dim item As New ImageWorkItem With {.FilePath = MakeTextImage(Path.Combine(folder, "t.png"), 100, 50)}
        Dim settings As New AppSettings With {.OutputFolder = folder, .CanvasEnabled = True, .CanvasWidth = 200, .CanvasHeight = 200,
            .CanvasArgb = Color.Transparent.ToArgb(), .OutputFormat = "PNG"}
        ' ProcessAndSave returns the written path. (5, 5) lies outside the centred 100x50 image,
        ' so a PNG keeps the canvas fully transparent there.
        Dim written = ImageRenderer.ProcessAndSave(item, settings, False, New HashSet(Of String)())
        Using saved As New Bitmap(written)
            Assert.Equal(0, saved.GetPixel(5, 5).A)
        End Using
        ' JPG has no alpha channel, so the same corner comes back opaque.
        settings.OutputFormat = "JPG"
        Using saved As New Bitmap(ImageRenderer.ProcessAndSave(item, settings, False, New HashSet(Of String)()))
            Assert.Equal(255, saved.GetPixel(5, 5).A)
        End Using
    End Sub

    <Fact>
    Public Sub OutputNamesFollowTheFileTabAndNeverCollide()
        Dim folder = NewFolder()
        Dim settings As New AppSettings With {.OutputFolder = folder, .FilePrefix = "new_", .FileSuffix = "_v2", .UseProductCode = True, .AppendLanguageCode = True, .TargetLanguage = "ja-JP"}
        Dim used As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim coded As New ImageWorkItem With {.FilePath = "/photos/a.png", .ProductCode = "P-1"}
        Dim plain As New ImageWorkItem With {.FilePath = "/photos/b.png"}
        ' The third argument True adds the language code. The product code replaces the file's
        ' base name between the prefix and suffix.
        Assert.Equal(Path.Combine(folder, "new_P-1_v2_ja-JP.jpg"), ImageRenderer.BuildOutputPath(coded, settings, True, used))
        ' With no product code the base name "b" is used, and False leaves out the language code.
        Assert.Equal(Path.Combine(folder, "new_b_v2.jpg"), ImageRenderer.BuildOutputPath(plain, settings, False, used))
        ' The first path was recorded in the used set, so repeating the same item must append _2.
        Assert.Equal(Path.Combine(folder, "new_P-1_v2_ja-JP_2.jpg"), ImageRenderer.BuildOutputPath(coded, settings, True, used))
        Dim inPlace As New AppSettings With {.OutputFolder = folder}
        Dim source As New ImageWorkItem With {.FilePath = Path.Combine(folder, "c.jpg")}
        ' Even with an empty used set, the name c.jpg would overwrite the source in that same
        ' folder, so it must become c_2.jpg.
        Assert.Equal(Path.Combine(folder, "c_2.jpg"), ImageRenderer.BuildOutputPath(source, inPlace, False, New HashSet(Of String)()))
    End Sub
End Class
