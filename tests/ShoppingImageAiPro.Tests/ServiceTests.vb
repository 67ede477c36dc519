Imports ClosedXML.Excel

''' <summary>
''' Logging, the key store, Excel product codes, projects and presets.
''' </summary>
Public Class ServiceTests
    <Fact>
    Public Sub SanitizeMasksKeysTokensAndPasswords()
        ' The input mixes an sk- key, a Bearer token, a password=value pair and a JSON
        ' sessionToken field, so every one of these secret forms must be masked.
        Dim text = AppLogger.Sanitize("key sk-proj-abcdef123456 auth Bearer eyJabc.def password=hunter2 {""sessionToken"":""tok-9""}")
        Assert.DoesNotContain("abcdef123456", text)
        Assert.DoesNotContain("eyJabc", text)
        Assert.DoesNotContain("hunter2", text)
        Assert.DoesNotContain("tok-9", text)
        ' The key keeps its sk- prefix and the rest becomes ***, so a masked key is still
        ' recognisable in the log.
        Assert.StartsWith("key sk-***", text)
    End Sub

    <Fact>
    Public Sub RecentErrorsHoldOnlyErrorLinesSanitizedAndShort()
        Dim logger As New AppLogger()
        ' The Guid makes this non-error line unique, and the check below looks only for its fixed
        ' prefix.
        logger.Ai("일반 AI 로그 " & Guid.NewGuid().ToString())
        For index = 1 To 300
            ' Each of the 300 error lines carries a key plus 40 filler characters, so together
            ' they far exceed the 5000-character bound checked below.
            logger.Error("오류 " & index & " sk-secret123456 " & New String("x"c, 40))
        Next
        Dim recent = logger.GetRecentErrors()
        Assert.DoesNotContain("일반 AI 로그", recent)
        Assert.DoesNotContain("secret123456", recent)
        ' The last error logged must survive, so the bound is kept by dropping earlier lines
        ' rather than the newest.
        Assert.Contains("오류 300 ", recent)
        Assert.True(recent.Length < 5000)
    End Sub

    <Fact>
    Public Sub ApiKeyIsStoredProtectedAndDeleted()
        Dim manager As New ApiKeyManager()
        ' The key is saved with surrounding spaces and must load back trimmed.
        manager.Save(" sk-test-store ")
        Assert.Equal("sk-test-store", manager.Load())
        ' The real key file's bytes must not contain the plain key text.
        Assert.DoesNotContain("sk-test-store", Text.Encoding.UTF8.GetString(File.ReadAllBytes(AppPaths.ApiKeyFile)))
        manager.Delete()
        ' After Delete, Load returns an empty string instead of throwing.
        Assert.Equal(String.Empty, manager.Load())
    End Sub

    <Fact>
    Public Sub ExcelMapsFileNamesToProductCodesAndNamesMissingColumns()
        Dim folder = NewFolder()
        Dim good = Path.Combine(folder, "codes.xlsx"), bad = Path.Combine(folder, "bad.xlsx")
        Using book As New XLWorkbook()
            Dim sheet = book.AddWorksheet("codes")
            ' The headers are 파일명 (file name) and 상품코드 (product code), and the upper-case B.PNG
            ' row is there to test matching.
            sheet.Cell(1, 1).Value = "파일명" : sheet.Cell(1, 2).Value = "상품코드"
            sheet.Cell(2, 1).Value = "a.png" : sheet.Cell(2, 2).Value = "P-001"
            sheet.Cell(3, 1).Value = "B.PNG" : sheet.Cell(3, 2).Value = "P-002"
            book.SaveAs(good)
            ' Renaming the code header to 가격 (price) and saving again yields a second file with no
            ' product-code column.
            sheet.Cell(1, 2).Value = "가격"
            book.SaveAs(bad)
        End Using
        Dim map = New ExcelMappingService().LoadMappings(good)
        ' Looking up lower-case b.png finds the row written as B.PNG, so file names match
        ' regardless of case.
        Assert.Equal("P-002", map("b.png"))
        Dim ex = Assert.Throws(Of InvalidDataException)(Function() New ExcelMappingService().LoadMappings(bad))
        Assert.Contains("상품코드", ex.Message)
    End Sub

    <Fact>
    Public Sub ProjectKeepsItemsTranslationsAndSettingsAndRefusesABrokenFile()
        Dim folder = NewFolder(), projectPath = Path.Combine(folder, "p.json")
        ' ProductCode, SelectedForAi, Status and the region text set here are each checked again
        ' after reload.
        Dim item As New ImageWorkItem With {.FilePath = "/photos/a.png", .ProductCode = "P-9", .SelectedForAi = False, .Status = ImageJobStatus.Failed, .StatusMessage = "실패"}
        item.Translation = New ImageTranslationResult()
        item.Translation.Regions.Add(New TranslationRegion With {.Id = 3, .TranslatedText = "번역", .X = 5})
        Dim service As New ProjectFileService()
        service.Save(projectPath, New AppSettings With {.JpegQuality = 61}, {item})
        Dim loaded = service.Load(projectPath)
        Assert.Equal(61, loaded.Settings.JpegQuality)
        Dim back = loaded.Items.Single()
        Assert.Equal("P-9", back.ProductCode)
        Assert.False(back.SelectedForAi)
        Assert.Equal(ImageJobStatus.Failed, back.Status)
        Assert.Equal("번역", back.Translation.Regions.Single().TranslatedText)
        ' Overwriting the file with truncated JSON must make Load throw instead of returning an
        ' empty project.
        File.WriteAllText(projectPath, "{ broken")
        Assert.ThrowsAny(Of Exception)(Function() service.Load(projectPath))
    End Sub

    <Fact>
    Public Sub PresetsAreSavedLoadedAndDeletedAndNeedAName()
        Dim manager As New PresetManager()
        manager.Save("행사용", New AppSettings With {.JpegQuality = 55, .WatermarkText = "SALE"})
        Assert.Contains("행사용", manager.GetNames())
        Assert.Equal(55, manager.Load("행사용").Settings.JpegQuality)
        manager.Delete("행사용")
        Assert.DoesNotContain("행사용", manager.GetNames())
        ' A whitespace-only name is refused with ArgumentException.
        Assert.Throws(Of ArgumentException)(Sub() manager.Save(" ", New AppSettings()))
    End Sub
End Class
