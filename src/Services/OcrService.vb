' Detects text regions in a bitmap with local Tesseract OCR and returns them as numbered
' TranslationRegion records. DetectAsync maps the caller's language code to Tesseract language
' names, has OcrDataManager prepare those languages, writes the image to a temporary PNG and runs
' DetectInternal on a worker thread. DetectInternal reads the page twice with one engine, once
' with automatic layout and once as sparse text. ReadWords turns each pass into cleaned,
' pixel-tightened word boxes, and BuildRegions groups them into lines by vertical center and then
' into phrases by horizontal gap. Japanese-only input gets a further single-line re-read, and the
' final list is sorted into reading order and renumbered from 1.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports System.Threading.Tasks
Imports ShoppingImageAiPro.Models
Imports Tesseract
Imports ImageFormat = System.Drawing.Imaging.ImageFormat

Namespace Services
    ''' <summary>
    ''' 로컬 Tesseract OCR로 원문 문구와 영역을 감지한다.
    ''' 번역은 별도 서비스에서 처리하므로 OCR 모델에서는 하지 않는다.
    ''' </summary>
    Public Class OcrService
        ''' <summary>
        ''' Supplies the Tesseract language data that DetectAsync waits for before any engine is
        ''' created over AppPaths.TessDataFolder.
        ''' </summary>
        Private ReadOnly _dataManager As OcrDataManager
        Private ReadOnly _logger As AppLogger

        Public Sub New(logger As AppLogger)
            _dataManager = New OcrDataManager()
            _logger = logger
        End Sub

        ''' <summary>
        ''' Throws ArgumentNullException for a null image. The temporary PNG and the cloned bitmap
        ''' are released in Finally whether detection returns, throws or is cancelled, and a failed
        ''' delete of the PNG is ignored.
        ''' </summary>
        Public Async Function DetectAsync(image As Bitmap,
                                           sourceLanguage As String,
                                           cancellationToken As CancellationToken) As Task(Of List(Of TranslationRegion))
            If image Is Nothing Then
                Throw New ArgumentNullException(NameOf(image))
            End If
            ' The resolved list drives data preparation, the engine's "+"-joined language string
            ' and the Japanese-mode decision in DetectInternal.
            Dim languages = ResolveTesseractLanguages(sourceLanguage)
            Await _dataManager.EnsureLanguagesAsync(languages, cancellationToken).ConfigureAwait(False)

            ' Tesseract 파일 입력을 사용해 한글/CJK 컴포넌트의 초기화 실패를 피한다.
            Dim tempPath = Path.Combine(AppPaths.Root, "ocr_" & Guid.NewGuid().ToString("N") & ".png")
            ' Tesseract loads the PNG by path. The clone is a separate bitmap that ReadWords reads
            ' pixel by pixel on the worker thread to tighten boxes.
            image.Save(tempPath, ImageFormat.Png)
            Dim referenceBitmap = CType(image.Clone(), Bitmap)

            Try
                ' Passing the token to Task.Run cancels the task if it has not started yet. Once
                ' it is running, cancellation comes from the ThrowIfCancellationRequested checks
                ' inside DetectInternal's helpers.
                Return Await Task.Run(Function() DetectInternal(tempPath, referenceBitmap, languages, cancellationToken), cancellationToken).ConfigureAwait(False)
            Finally
                referenceBitmap.Dispose()
                Try
                    File.Delete(tempPath)
                Catch
                End Try
            End Try
        End Function

        Private Function DetectInternal(imagePath As String,
                                       referenceBitmap As Bitmap,
                                       languages As List(Of String),
                                       cancellationToken As CancellationToken) As List(Of TranslationRegion)
            Dim languageText = String.Join("+", languages)
            Dim result As List(Of TranslationRegion)
            ' True only when the list is exactly {"jpn"}, which happens for "ja" and "ja-jp". The
            ' fallback list also contains jpn, but it has five entries. In this mode both passes
            ' read whole text lines instead of words.
            Dim japaneseMode = languages.Count = 1 AndAlso languages(0) = "jpn"
            Dim wordLevel = If(japaneseMode, PageIteratorLevel.TextLine, PageIteratorLevel.Word)

            ' One engine serves both passes and the Japanese refinement, so the language data is
            ' loaded once per detection.
            Using engine As New TesseractEngine(AppPaths.TessDataFolder, languageText, EngineMode.LstmOnly)
                Using pixImage = Pix.LoadFromFile(imagePath)
                    ' 1) 본문 전체 레이아웃을 복원한다. 꾸며진 문구에서는 블록 단위가 더 정확하다.
                    result = BuildRegions(ReadWords(engine, pixImage, referenceBitmap, PageSegMode.Auto, cancellationToken, wordLevel), referenceBitmap.Size)

                    ' 2) 본문 블록이 "서로 다른 여러 문구"를 합치는 경우를 막기 위해
                    '    개별 문구(SparseText) 감지 결과를 추가한다.
                    Dim singleLineResult = BuildRegions(ReadWords(engine, pixImage, referenceBitmap, PageSegMode.SparseText, cancellationToken, wordLevel), referenceBitmap.Size)
                    ' A sparse region is kept only if no region already in the list covers at
                    ' least half of its area. This includes sparse regions added earlier in this
                    ' same loop, so duplicates within the sparse pass are also dropped.
                    For Each lineRegion In singleLineResult
                        If Not result.Any(Function(existing) CoversRegion(existing, lineRegion)) Then
                            result.Add(lineRegion)
                        End If
                    Next

                    ' 3) 일본어 모드에서는 가로로 긴 문구를 별도의 PSM.SingleLine 패스로 다시 읽어
                    '    더 정확한 문구와 글자 경계를 얻는다.
                    If japaneseMode Then
                        RefineJapaneseLines(engine, referenceBitmap, result, cancellationToken)
                    End If
                End Using
            End Using

            ' BuildRegions numbers each pass from 1, so ids collide across passes. Renumbering
            ' after the Y-then-X sort gives ids 1..Count in reading order.
            result = result.OrderBy(Function(region) region.Y).ThenBy(Function(region) region.X).ToList()
            For index = 0 To result.Count - 1
                result(index).Id = index + 1
            Next

            _logger.Ai(String.Format(CultureInfo.InvariantCulture, "OCR 번역 영역 {0}개 감지 (본문 + 개별 문구)", result.Count))
            Return result
        End Function

        ''' <summary>
        ''' Retries only regions at least twice as wide as tall and no taller than 180 px. A region
        ''' is overwritten in place only when the crop reads as exactly one line with confidence of
        ''' at least 0.65. BuildRegions must also yield one phrase, and the shifted box must not
        ''' intersect any other region. In every other case the original region stays. The list's
        ''' size never changes, so the For Each over it stays valid.
        ''' </summary>
        Private Shared Sub RefineJapaneseLines(engine As TesseractEngine,
                                               sourceBitmap As Bitmap,
                                               regions As List(Of TranslationRegion),
                                               cancellationToken As CancellationToken)
            For Each region In regions
                cancellationToken.ThrowIfCancellationRequested()
                If region.Width < region.Height * 2 OrElse region.Height > 180 Then
                    Continue For
                End If

                Dim clip = region.Bounds
                ' Inflate grows each side, so the margins apply twice. At height 40 the clip
                ' widens by 20 px per side and by 6 px top and bottom. At height 12 the margins
                ' are 6 and 2.
                clip.Inflate(Math.Min(20, region.Height \ 2), Math.Min(6, region.Height \ 6))
                clip = ClampRectangle(clip, sourceBitmap.Size)

                ' The crop is saved to PNG in memory because Pix is loaded from encoded bytes, not
                ' from a Bitmap.
                Using cropped = sourceBitmap.Clone(clip, PixelFormat.Format32bppArgb)
                    Using ms As New MemoryStream()
                        cropped.Save(ms, ImageFormat.Png)
                        Using pixImage = Pix.LoadFromMemory(ms.ToArray())
                            ' The cropped bitmap is the tightening reference, so the returned
                            ' boxes are in crop coordinates.
                            Dim words = ReadWords(engine, pixImage, cropped, PageSegMode.SingleLine, cancellationToken, PageIteratorLevel.TextLine)
                            If words.Count <> 1 OrElse words(0).Confidence < 0.65 Then
                                Continue For
                            End If

                            Dim refined = BuildRegions(words, cropped.Size)
                            If refined.Count <> 1 Then
                                Continue For
                            End If

                            Dim candidate = refined(0)
                            ' Shifts the refined box from crop coordinates back to image
                            ' coordinates before the overlap test and the copy.
                            candidate.X += clip.X
                            candidate.Y += clip.Y
                            If regions.Any(Function(other) Not ReferenceEquals(other, region) AndAlso Not Rectangle.Intersect(other.Bounds, candidate.Bounds).IsEmpty) Then
                                Continue For
                            End If

                            region.OriginalText = candidate.OriginalText
                            region.Confidence = candidate.Confidence
                            region.X = candidate.X
                            region.Y = candidate.Y
                            region.Width = candidate.Width
                            region.Height = candidate.Height
                        End Using
                    End Using
                End Using
            Next
        End Sub

        ''' <summary>
        ''' Measures only against the candidate's area: overlap ÷ candidate area ≥ 0.5. A 100×20
        ''' candidate with a 60×20 intersection gives 1200/2000 = 0.6 and counts as covered. A small
        ''' existing box inside a large candidate does not cover it. Max(1.0) avoids dividing by
        ''' zero.
        ''' </summary>
        Private Shared Function CoversRegion(existing As TranslationRegion, candidate As TranslationRegion) As Boolean
            Dim intersection = Rectangle.Intersect(existing.Bounds, candidate.Bounds)
            If intersection.IsEmpty Then Return False

            Dim overlap As Double = CDbl(intersection.Width) * CDbl(intersection.Height)
            Dim candidateArea As Double = Math.Max(1.0, CDbl(candidate.Width) * CDbl(candidate.Height))
            Return overlap / candidateArea >= 0.5
        End Function

        ''' <summary>
        ''' Walks Tesseract's result at the given level. It skips blank text, elements without a
        ''' box, text with no letter or digit, and boxes that tighten to under 2 px in either
        ''' dimension. Confidence is rescaled from 0–100 to 0–1 and clamped. Cancellation is checked
        ''' before recognition and at every element.
        ''' </summary>
        Private Shared Function ReadWords(engine As TesseractEngine,
                                          pixImage As Pix,
                                          referenceBitmap As Bitmap,
                                          mode As PageSegMode,
                                          cancellationToken As CancellationToken,
                                          Optional level As PageIteratorLevel = PageIteratorLevel.Word) As List(Of OcrWord)
            Dim words As New List(Of OcrWord)
            cancellationToken.ThrowIfCancellationRequested()
            Using page = engine.Process(pixImage, mode)
                Using iterator = page.GetIterator()
                    iterator.Begin()
                    ' A post-tested loop, so the element positioned by Begin is read before the
                    ' first call to Next.
                    Do
                        cancellationToken.ThrowIfCancellationRequested()
                        Dim text = iterator.GetText(level)
                        Dim box As Rect
                        If Not String.IsNullOrWhiteSpace(text) AndAlso iterator.TryGetBoundingBox(level, box) Then
                            Dim cleaned = NormalizeText(text)
                            If ContainsLetterOrDigit(cleaned) Then
                                ' Width and height are forced to at least 1 so the rectangle is
                                ' never empty before tightening.
                                Dim lineBounds As New Rectangle(box.X1, box.Y1, Math.Max(1, box.Width), Math.Max(1, box.Height))
                                Dim tightened = TightenBounds(referenceBitmap, lineBounds)
                                If tightened.Width >= 2 AndAlso tightened.Height >= 2 Then
                                    words.Add(New OcrWord() With {
                                        .Text = cleaned,
                                        .Bounds = tightened,
                                        .Confidence = Math.Max(0.0, Math.Min(1.0, iterator.GetConfidence(level) / 100.0))
                                    })
                                End If
                            End If
                        End If
                    Loop While iterator.Next(level)
                End Using
            End Using
            Return words
        End Function

        Private NotInheritable Class OcrWord
            Public Property Text As String = String.Empty
            Public Property Bounds As Rectangle
            Public Property Confidence As Double
        End Class

        ''' <summary>
        ''' Each property is recomputed from Words on every access, so during grouping a line's
        ''' center and height reflect only the words added so far.
        ''' </summary>
        Private NotInheritable Class OcrLine
            Public ReadOnly Words As New List(Of OcrWord)

            Public ReadOnly Property Bounds As Rectangle
                Get
                    If Words.Count = 0 Then Return Rectangle.Empty
                    Dim result = Words(0).Bounds
                    For index = 1 To Words.Count - 1
                        result = Rectangle.Union(result, Words(index).Bounds)
                    Next
                    Return result
                End Get
            End Property

            ''' <summary>
            ''' Mean of word center Y values, which BuildRegions compares against a new word's
            ''' center.
            ''' </summary>
            Public ReadOnly Property AverageCenterY As Double
                Get
                    If Words.Count = 0 Then Return 0
                    Return Words.Average(Function(word) word.Bounds.Top + word.Bounds.Height / 2.0)
                End Get
            End Property

            Public ReadOnly Property AverageHeight As Double
                Get
                    ' Floored at 1 so the line tolerance in BuildRegions never collapses toward
                    ' zero.
                    If Words.Count = 0 Then Return 1
                    Return Math.Max(1.0, Words.Average(Function(word) CDbl(word.Bounds.Height)))
                End Get
            End Property
        End Class

        ''' <summary>
        ''' Words are taken in order of center Y, then left edge. Each word joins the existing line
        ''' with the smallest center difference within a tolerance of max(3, 0.48 × larger of line
        ''' average height and word height). Otherwise it starts a new line. Example: line center 50
        ''' with average height 20 and a word of center 58 and height 18 give a tolerance of 9.6, so
        ''' delta 8 joins. A word at center 61 has delta 11 and starts a new line.
        ''' </summary>
        Private Shared Function BuildRegions(words As List(Of OcrWord), imageSize As Size) As List(Of TranslationRegion)
            Dim result As New List(Of TranslationRegion)
            If words Is Nothing OrElse words.Count = 0 Then Return result

            Dim lines As New List(Of OcrLine)
            For Each word In words.OrderBy(Function(item) item.Bounds.Top + item.Bounds.Height / 2.0).ThenBy(Function(item) item.Bounds.Left).ToList()
                Dim line As OcrLine = Nothing
                Dim closest As Double = Double.MaxValue
                For Each candidate In lines
                    Dim wordCenterY As Double = word.Bounds.Top + word.Bounds.Height / 2.0
                    Dim delta As Double = Math.Abs(candidate.AverageCenterY - wordCenterY)
                    Dim tolerance As Double = Math.Max(3.0, Math.Max(candidate.AverageHeight, CDbl(word.Bounds.Height)) * 0.48)
                    If delta <= tolerance AndAlso delta < closest Then
                        closest = delta
                        line = candidate
                    End If
                Next

                If line Is Nothing Then
                    line = New OcrLine()
                    lines.Add(line)
                End If
                line.Words.Add(word)
            Next

            ' Second stage: lines go top to bottom, and within each line words go left to right.
            ' They are cut into phrases wherever the horizontal gap is too wide.
            lines = lines.OrderBy(Function(item) item.Bounds.Top).ThenBy(Function(item) item.Bounds.Left).ToList()
            ' Ids are unique only within this call. DetectInternal replaces them after merging.
            Dim phraseId As Integer = 1
            For Each currentLine In lines
                Dim sorted = currentLine.Words.OrderBy(Function(item) item.Bounds.Left).ToList()
                Dim phrase As New List(Of OcrWord)
                For Each word In sorted
                    If phrase.Count = 0 Then
                        phrase.Add(word)
                        Continue For
                    End If

                    Dim previous = phrase(phrase.Count - 1)
                    Dim gap As Integer = word.Bounds.Left - previous.Bounds.Right
                    Dim tokenHeight As Integer = Math.Max(previous.Bounds.Height, word.Bounds.Height)
                    ' The threshold is 1.8 × the taller neighbour, held between 16 and 72 px.
                    ' Height 20 gives 36, height 5 gives 16 and height 50 gives 72. Overlapping
                    ' boxes make the gap negative, so they never split.
                    Dim splitThreshold As Integer = Math.Max(16, Math.Min(72, CInt(tokenHeight * 1.8)))
                    If gap > splitThreshold Then
                        ' 가까운 단어끼리만 하나의 문구로 묶어 서로 다른 문구가 합쳐지지 않게 한다.
                        AddPhraseRegion(result, phrase, imageSize, phraseId)
                        phraseId += 1
                        phrase = New List(Of OcrWord)
                    End If
                    phrase.Add(word)
                Next

                If phrase.Count > 0 Then
                    AddPhraseRegion(result, phrase, imageSize, phraseId)
                    phraseId += 1
                End If
            Next

            Return result
        End Function

        ''' <summary>
        ''' Merges the phrase's word boxes, pads and clamps the result to the image, and joins the
        ''' words into one text. Confidence is the plain mean of the word confidences.
        ''' </summary>
        Private Shared Sub AddPhraseRegion(result As List(Of TranslationRegion), phrase As List(Of OcrWord), imageSize As Size, id As Integer)
            If phrase Is Nothing OrElse phrase.Count = 0 Then Return
            Dim bounds = phrase(0).Bounds
            For index = 1 To phrase.Count - 1
                bounds = Rectangle.Union(bounds, phrase(index).Bounds)
            Next

            ' 글자가 약간 벗어나는 정도만 허용하도록 패딩을 작게 제한한다.
            Dim paddingX As Integer = Math.Max(2, Math.Min(8, CInt(Math.Ceiling(bounds.Height * 0.18))))
            ' Height 30 pads 6 px horizontally and 3 px vertically. Height 60 reaches the caps of
            ' 8 and 5.
            Dim paddingY As Integer = Math.Max(1, Math.Min(5, CInt(Math.Ceiling(bounds.Height * 0.1))))
            bounds.Inflate(paddingX, paddingY)
            bounds = ClampRectangle(bounds, imageSize)

            Dim tokens As New List(Of String)
            For index = 0 To phrase.Count - 1
                Dim current = phrase(index)
                If index = 0 Then
                    tokens.Add(current.Text)
                    Continue For
                End If

                Dim previous = phrase(index - 1)
                Dim gap As Integer = Math.Max(0, current.Bounds.Left - previous.Bounds.Right)
                Dim height As Integer = Math.Max(previous.Bounds.Height, current.Bounds.Height)
                ' A space is inserted only when the gap is at least max(2, CInt(0.12 × height)).
                ' At height 30 the bar is CInt(3.6) = 4, so a 3 px gap joins the two texts with no
                ' space.
                Dim separator = If(gap >= Math.Max(2, CInt(height * 0.12)), " ", String.Empty)
                tokens.Add(separator & current.Text)
            Next

            result.Add(New TranslationRegion() With {
                .Id = id,
                .OriginalText = String.Concat(tokens).Trim(),
                .Confidence = phrase.Average(Function(word) word.Confidence),
                .X = bounds.X,
                .Y = bounds.Y,
                .Width = bounds.Width,
                .Height = bounds.Height
            })
        End Sub

        ''' <summary>
        ''' Shrinks an OCR box to the pixels that differ from the sampled background by at least 50.
        ''' It then pads slightly, but never beyond the clamped input. If the box is under 3 px in
        ''' either dimension, or no pixel passes the threshold, the clamped box is returned
        ''' unchanged.
        ''' </summary>
        Private Shared Function TightenBounds(sourceBitmap As Bitmap, area As Rectangle) As Rectangle
            If sourceBitmap Is Nothing Then Return area

            Dim clamped = ClampRectangle(area, sourceBitmap.Size)
            If clamped.Width < 3 OrElse clamped.Height < 3 Then Return clamped

            Dim background = SampleBackground(sourceBitmap, clamped)
            Dim threshold As Integer = 50
            ' Left and top start past the far edges and right and bottom before the near edges, so
            ' the first matching pixel sets all four. If right stays below left, nothing matched.
            Dim left As Integer = clamped.Right
            Dim top As Integer = clamped.Bottom
            Dim right As Integer = clamped.Left - 1
            Dim bottom As Integer = clamped.Top - 1

            For y = clamped.Top To clamped.Bottom - 1
                For x = clamped.Left To clamped.Right - 1
                    If ColorDistance(sourceBitmap.GetPixel(x, y), background) >= threshold Then
                        If x < left Then left = x
                        If y < top Then top = y
                        If x > right Then right = x
                        If y > bottom Then bottom = y
                    End If
                Next
            Next

            If right < left OrElse bottom < top Then Return clamped

            Dim paddingX As Integer = Math.Max(1, Math.Min(4, CInt(Math.Ceiling(clamped.Width * 0.025))))
            ' A 200×40 box gives paddingX ceil(5) = 5, capped to 4, and paddingY ceil(4) = 4,
            ' capped to 3.
            Dim paddingY As Integer = Math.Max(1, Math.Min(3, CInt(Math.Ceiling(clamped.Height * 0.1))))
            Dim finalLeft As Integer = Math.Max(clamped.Left, left - paddingX)
            Dim finalTop As Integer = Math.Max(clamped.Top, top - paddingY)
            Dim finalRight As Integer = Math.Min(clamped.Right - 1, right + paddingX)
            Dim finalBottom As Integer = Math.Min(clamped.Bottom - 1, bottom + paddingY)

            Return ClampRectangle(New Rectangle(finalLeft, finalTop, Math.Max(1, finalRight - finalLeft + 1), Math.Max(1, finalBottom - finalTop + 1)), sourceBitmap.Size)
        End Function

        ''' <summary>
        ''' Samples the area's border: the top and bottom rows every width\12 pixels and the left
        ''' and right columns every height\12 pixels. It returns the median sample ranked by R+G+B.
        ''' At width 120 the step is 10, which gives 12 columns and 24 row samples. With no samples
        ''' the result is white.
        ''' </summary>
        Friend Shared Function SampleBackground(sourceBitmap As Bitmap, area As Rectangle) As Color
            Dim samples As New List(Of Color)
            Dim stepX As Integer = Math.Max(1, area.Width \ 12)
            Dim stepY As Integer = Math.Max(1, area.Height \ 12)

            For x = area.Left To area.Right - 1 Step stepX
                samples.Add(sourceBitmap.GetPixel(x, area.Top))
                samples.Add(sourceBitmap.GetPixel(x, area.Bottom - 1))
            Next
            For y = area.Top To area.Bottom - 1 Step stepY
                samples.Add(sourceBitmap.GetPixel(area.Left, y))
                samples.Add(sourceBitmap.GetPixel(area.Right - 1, y))
            Next

            If samples.Count = 0 Then Return Color.White
            Return samples.OrderBy(Function(c) CInt(c.R) + CInt(c.G) + CInt(c.B)).ElementAt(samples.Count \ 2)
        End Function

        ''' <summary>
        ''' Sum of absolute RGB differences, from 0 to 765, with alpha ignored. White against
        ''' (230,230,230) scores 75, which passes TightenBounds' threshold of 50.
        ''' </summary>
        Friend Shared Function ColorDistance(a As Color, b As Color) As Integer
            Return Math.Abs(CInt(a.R) - CInt(b.R)) + Math.Abs(CInt(a.G) - CInt(b.G)) + Math.Abs(CInt(a.B) - CInt(b.B))
        End Function

        ''' <summary>
        ''' Intersects the rectangle with the image bounds while keeping width and height at least
        ''' 1.
        ''' </summary>
        Private Shared Function ClampRectangle(area As Rectangle, limit As Size) As Rectangle
            Dim left As Integer = Math.Max(0, area.X)
            Dim top As Integer = Math.Max(0, area.Y)
            Dim right As Integer = Math.Min(limit.Width, area.Right)
            Dim bottom As Integer = Math.Min(limit.Height, area.Bottom)
            Return New Rectangle(left, top, Math.Max(1, right - left), Math.Max(1, bottom - top))
        End Function

        ''' <summary>
        ''' Rejects tokens made only of punctuation, symbols or whitespace, which ReadWords would
        ''' otherwise turn into regions.
        ''' </summary>
        Private Shared Function ContainsLetterOrDigit(value As String) As Boolean
            If String.IsNullOrWhiteSpace(value) Then Return False
            For Each ch In value
                If Char.IsLetterOrDigit(ch) Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' Line-level text can contain line breaks. Replacing CR and LF with spaces keeps each
        ''' region's text on one line.
        ''' </summary>
        Private Shared Function NormalizeText(value As String) As String
            If value Is Nothing Then Return String.Empty
            Return value.Replace(ControlChars.Cr, " "c).Replace(ControlChars.Lf, " "c).Trim()
        End Function

        ''' <summary>
        ''' Matching ignores case and surrounding spaces, and Nothing is treated as empty. Any
        ''' unlisted code, including empty, falls back to the five-language list, which can never
        ''' enable Japanese mode. The returned names are what EnsureLanguagesAsync prepares and what
        ''' the engine receives joined with "+".
        ''' </summary>
        Private Shared Function ResolveTesseractLanguages(sourceLanguage As String) As List(Of String)
            Select Case If(sourceLanguage, String.Empty).Trim().ToLowerInvariant()
                Case "ko", "ko-kr" : Return New List(Of String) From {"kor", "eng"}
                Case "en", "en-us", "en-gb" : Return New List(Of String) From {"eng"}
                Case "zh-cn", "zh-hans", "zh" : Return New List(Of String) From {"chi_sim", "eng"}
                Case "zh-tw", "zh-hant" : Return New List(Of String) From {"chi_tra", "eng"}
                Case "ja", "ja-jp" : Return New List(Of String) From {"jpn"}
                Case Else : Return New List(Of String) From {"eng", "chi_sim", "chi_tra", "jpn", "kor"}
            End Select
        End Function
    End Class
End Namespace
