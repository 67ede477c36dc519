Imports System.Drawing.Imaging
Imports System.Security.Cryptography
Imports System.Text
Imports ShoppingImageAiPro.Models

Namespace Services
    ''' <summary>
    ''' One item's AI analysis: sections, OCR, translation, validation. It runs off the UI thread
    ''' and only touches the item through its properties.
    ''' </summary>
    Public Class TranslationPipeline
        ''' <summary>
        ''' Sections of at most 2000 px with a 200 px overlap, so a line cut by one section's edge
        ''' is whole in the next.
        ''' </summary>
        Private Const SectionHeight As Integer = 2000
        Private Const SectionOverlap As Integer = 200
        Private ReadOnly _ocr As OcrService
        Private ReadOnly _translator As OpenAiTranslationService
        Private ReadOnly _validator As New TranslationValidator()
        Private ReadOnly _sectioner As New LongImageSectioner()

        Public Sub New(logger As AppLogger)
            _ocr = New OcrService(logger)
            _translator = New OpenAiTranslationService(New ApiKeyManager(), logger)
        End Sub

        ''' <summary>
        ''' Returns False when the item's translation already matches its image and the settings and
        ''' reanalyze is off; it is then kept as it is.
        ''' </summary>
        Public Async Function AnalyzeAsync(item As ImageWorkItem, settings As AppSettings, reanalyze As Boolean, cancellationToken As CancellationToken) As Task(Of Boolean)
            Dim filePath = item.FilePath
            Dim imageHash = Await Task.Run(Function() ComputeHash(File.ReadAllBytes(filePath)), cancellationToken).ConfigureAwait(False)
            Dim settingsKey = ComputeSettingsKey(settings)
            If Not reanalyze AndAlso item.Translation IsNot Nothing AndAlso item.Translation.ImageHash = imageHash AndAlso item.Translation.SettingsKey = settingsKey Then
                SetFinalStatus(item)
                Return False
            End If

            item.Status = ImageJobStatus.Analyzing
            item.StatusMessage = "분석 중"
            Dim result As New ImageTranslationResult() With {.SourceLanguage = settings.SourceLanguage, .TargetLanguage = settings.TargetLanguage, .Model = settings.SelectedModel}
            Using bitmap = Await Task.Run(Function() ImageUtility.LoadBitmapUnlocked(filePath), cancellationToken).ConfigureAwait(False)
                Dim sections = _sectioner.Split(bitmap, SectionHeight, SectionOverlap)
                Try
                    For Each section In sections
                        Dim regions = Await _ocr.DetectAsync(section.Image, settings.SourceLanguage, cancellationToken).ConfigureAwait(False)
                        For Each region In regions
                            ApplyRegionDefaults(region, settings)
                        Next
                        item.Status = ImageJobStatus.Translating
                        item.StatusMessage = "번역 중"
                        Dim translated = Await _translator.TranslateAsync(section.Image, regions, settings, cancellationToken).ConfigureAwait(False)
                        result.InputTokens += translated.InputTokens
                        result.OutputTokens += translated.OutputTokens
                        result.TotalTokens += translated.TotalTokens
                        result.ApiRequestCount += translated.ApiRequestCount
                        For Each region In translated.Regions
                            region.Y += section.OffsetY
                            If Not result.Regions.Any(Function(kept) IsSameRegion(kept, region)) Then result.Regions.Add(region)
                        Next
                    Next
                Finally
                    For Each section In sections
                        section.Dispose()
                    Next
                End Try
            End Using

            For index = 0 To result.Regions.Count - 1
                result.Regions(index).Id = index + 1
            Next
            _validator.Validate(result, settings)
            result.ImageHash = imageHash
            result.SettingsKey = settingsKey
            item.Translation = result
            SetFinalStatus(item)
            Return True
        End Function

        ''' <summary>
        ''' A new region, found by OCR or drawn by hand, takes the default font and restore mode and
        ''' a font size from its height.
        ''' </summary>
        Public Shared Sub ApplyRegionDefaults(region As TranslationRegion, settings As AppSettings)
            region.FontName = settings.DefaultFontName
            region.RestoreMode = settings.DefaultRestoreMode
            region.FontSize = Math.Max(settings.MinFontSize, CSng(Math.Round(region.Height * 0.7)))
        End Sub

        Private Shared Sub SetFinalStatus(item As ImageWorkItem)
            Dim review = item.Translation.Regions.Any(Function(r) r.ReviewRequired)
            item.Status = If(review, ImageJobStatus.ReviewRequired, ImageJobStatus.Completed)
            item.StatusMessage = If(review, "검토필요", "완료")
        End Sub

        ''' <summary>
        ''' A region in two overlapping sections: the two boxes share at least half of the smaller one.
        ''' </summary>
        Private Shared Function IsSameRegion(a As TranslationRegion, b As TranslationRegion) As Boolean
            Dim overlap = Rectangle.Intersect(a.Bounds, b.Bounds)
            If overlap.IsEmpty Then Return False
            Dim smaller = Math.Min(a.Bounds.Width * a.Bounds.Height, b.Bounds.Width * b.Bounds.Height)
            Return overlap.Width * overlap.Height * 2 >= smaller
        End Function

        ''' <summary>
        ''' Translates one region of the image; a region with no source text (drawn by hand) is read
        ''' by OCR from its box first. Returns the request's result for its token counts.
        ''' </summary>
        Public Async Function TranslateRegionAsync(filePath As String, region As TranslationRegion, settings As AppSettings, cancellationToken As CancellationToken) As Task(Of ImageTranslationResult)
            Using bitmap = Await Task.Run(Function() ImageUtility.LoadBitmapUnlocked(filePath), cancellationToken).ConfigureAwait(False)
                If String.IsNullOrWhiteSpace(region.OriginalText) Then
                    Dim box = Rectangle.Intersect(region.Bounds, New Rectangle(0, 0, bitmap.Width, bitmap.Height))
                    Using crop = bitmap.Clone(box, PixelFormat.Format32bppArgb)
                        Dim found = Await _ocr.DetectAsync(crop, settings.SourceLanguage, cancellationToken).ConfigureAwait(False)
                        region.OriginalText = String.Join(" ", found.Select(Function(r) r.OriginalText))
                    End Using
                End If
                region.ReviewRequired = False
                region.Warning = String.Empty
                Dim result = Await _translator.TranslateAsync(bitmap, {region}, settings, cancellationToken).ConfigureAwait(False)
                Dim translated = result.Regions(0)
                region.TranslatedText = translated.TranslatedText
                region.PreserveOriginal = translated.PreserveOriginal
                region.TextType = translated.TextType
                region.Warning = translated.Warning
                region.Confidence = translated.Confidence
                region.ReviewRequired = translated.ReviewRequired
                _validator.Validate(New ImageTranslationResult() With {.Regions = New List(Of TranslationRegion) From {region}}, settings)
                Return result
            End Using
        End Function

        Public Shared Function ComputeHash(bytes As Byte()) As String
            Using sha = SHA256.Create()
                Return BitConverter.ToString(sha.ComputeHash(bytes)).Replace("-", String.Empty)
            End Using
        End Function

        ''' <summary>
        ''' Covers only the settings that change a translation, so image processing settings can
        ''' change without a new AI request.
        ''' </summary>
        Public Shared Function ComputeSettingsKey(settings As AppSettings) As String
            Dim parts = {
                settings.SourceLanguage, settings.TargetLanguage, settings.TranslationStyle.ToString(), settings.CustomPrompt, settings.SelectedModel,
                String.Join(vbLf, If(settings.ProtectedTerms, New List(Of String)())),
                String.Join(vbLf, If(settings.FixedDictionary, New Dictionary(Of String, String)()).OrderBy(Function(p) p.Key, StringComparer.OrdinalIgnoreCase).Select(Function(p) p.Key & "=" & p.Value))
            }
            Return ComputeHash(Encoding.UTF8.GetBytes(String.Join(ControlChars.NullChar, parts)))
        End Function
    End Class
End Namespace
