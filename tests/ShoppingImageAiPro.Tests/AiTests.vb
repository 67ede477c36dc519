''' <summary>
''' OCR with Debian's data and translation through the stand-in server.
''' </summary>
Public Class AiTests
    Public Sub New()
        Call New ApiKeyManager().Save("sk-test-ai")
    End Sub

    <Fact>
    Public Async Function AnalysisTranslatesEachLineAndKeepsAMatchingTranslation() As Task
        ' Two text lines are drawn 110 px apart vertically, at y 40 and y 150, in a 700x260 image.
        Dim item As New ImageWorkItem With {.FilePath = MakeTextImage(Path.Combine(NewFolder(), "two.png"), 700, 260, ("FAST CHARGER", 40, 40), ("12V 2000mAh", 40, 150))}
        Dim settings As New AppSettings With {.SourceLanguage = "en"}
        settings.FixedDictionary("charger") = "충전기"
        Dim pipeline As New TranslationPipeline(New AppLogger())
        Assert.True(Await pipeline.AnalyzeAsync(item, settings, False, CancellationToken.None))
        Dim regions = item.Translation.Regions
        Assert.Equal(2, regions.Count)
        Assert.All(regions, Sub(r) Assert.StartsWith("[ko-KR] ", r.TranslatedText))
        Assert.Contains("충전기", regions(0).TranslatedText)
        ' "12V 2000mAh" contains no dictionary word, so it comes back unchanged after the prefix.
        Assert.Equal("[ko-KR] 12V 2000mAh", regions(1).TranslatedText)
        ' Regions must come back top to bottom with image-based Y values. The second line was
        ' drawn 110 px lower, so its Y exceeds the first by more than 80.
        Assert.True(regions(1).Y > regions(0).Y + 80)
        Assert.Equal(ImageJobStatus.Completed, item.Status)
        Assert.True(item.Translation.InputTokens > 0)

        ' Running again with unchanged settings returns False because the existing translation
        ' still matches. Changing the target language makes the next run translate again.
        Assert.False(Await pipeline.AnalyzeAsync(item, settings, False, CancellationToken.None))
        settings.TargetLanguage = "en"
        Assert.True(Await pipeline.AnalyzeAsync(item, settings, False, CancellationToken.None))
        Assert.StartsWith("[en] ", item.Translation.Regions(0).TranslatedText)
    End Function

    <Fact>
    Public Async Function TallImageIsReadInSectionsAtTheRightPlace() As Task
        ' The True argument asks for sectioned reading of this 3000 px image. BOTTOM drawn at y
        ' 2700 must land between 2680 and 2720 in whole-image coordinates, and the count of 2
        ' means no line is read twice.
        Dim item As New ImageWorkItem With {.FilePath = MakeTextImage(Path.Combine(NewFolder(), "tall.png"), 600, 3000, ("TOP LINE", 40, 100), ("BOTTOM LINE", 40, 2700))}
        Assert.True(Await New TranslationPipeline(New AppLogger()).AnalyzeAsync(item, New AppSettings With {.SourceLanguage = "en"}, True, CancellationToken.None))
        Dim bottom = item.Translation.Regions.Single(Function(r) r.OriginalText.Contains("BOTTOM"))
        Assert.InRange(bottom.Y, 2680, 2720)
        Assert.Equal(2, item.Translation.Regions.Count)
    End Function

    <Fact>
    Public Async Function OneDrawnRegionIsReadThenTranslated() As Task
        Dim filePath = MakeTextImage(Path.Combine(NewFolder(), "one.png"), 600, 200, ("SALE", 60, 60))
        ' The box (40, 40, 200x90) encloses SALE drawn at (60, 60). ReviewRequired starts True so
        ' the test can show that a successful translation clears it.
        Dim region As New TranslationRegion With {.Id = 1, .X = 40, .Y = 40, .Width = 200, .Height = 90, .ReviewRequired = True}
        Dim result = Await New TranslationPipeline(New AppLogger()).TranslateRegionAsync(filePath, region, New AppSettings With {.SourceLanguage = "en"}, CancellationToken.None)
        Assert.Equal("SALE", region.OriginalText)
        Assert.Equal("[ko-KR] SALE", region.TranslatedText)
        Assert.False(region.ReviewRequired)
        ' A single drawn region costs exactly one API request.
        Assert.Equal(1, result.ApiRequestCount)
    End Function

    <Fact>
    Public Async Function ConnectionTestNeedsAnSkKey() As Task
        Dim service As New OpenAiTranslationService(New ApiKeyManager(), New AppLogger())
        Await service.TestConnectionAsync("gpt-5.6-luna", "sk-valid", CancellationToken.None)
        Dim ex = Await Assert.ThrowsAsync(Of OpenAiApiException)(Function() service.TestConnectionAsync("gpt-5.6-luna", "wrong-key", CancellationToken.None))
        Assert.Equal("invalid_api_key", ex.ErrorCode)
        Assert.Contains("API Key", ex.Message)
    End Function

    <Fact>
    Public Sub ValidatorFlagsALostValueAndAMissingDictionaryEntry()
        Dim settings As New AppSettings()
        settings.FixedDictionary("charger") = "충전기"
        Dim result As New ImageTranslationResult()
        ' The translation drops "2000mAh" and lacks 충전기 for "charger", so one warning must name
        ' both.
        result.Regions.Add(New TranslationRegion With {.OriginalText = "12V 2000mAh charger", .TranslatedText = "12V 어댑터"})
        Call New TranslationValidator().Validate(result, settings)
        Assert.True(result.Regions(0).ReviewRequired)
        Assert.Contains("2000mAh", result.Regions(0).Warning)
        Assert.Contains("충전기", result.Regions(0).Warning)

        settings.ProtectedTerms.Add("ELTA")
        ' Validate runs again over both regions. A Nothing translation must be flagged as empty
        ' even though the source contains a protected term.
        result.Regions.Add(New TranslationRegion With {.OriginalText = "ELTA charger", .TranslatedText = Nothing})
        Call New TranslationValidator().Validate(result, settings)
        Assert.True(result.Regions(1).ReviewRequired)
        Assert.Contains("번역문이 비어 있습니다.", result.Regions(1).Warning)
    End Sub
End Class
