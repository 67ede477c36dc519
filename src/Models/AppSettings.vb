' Plain data holders for the application's settings, saved work presets, and batch progress and
' summary figures. AppSettings carries starting defaults for translation, model choice, image
' sizing, output, watermarking, file naming, term lists and window placement. WorkPreset pairs a
' name with its own AppSettings instance. BatchProgressInfo holds running counters and derives a
' percentage from them, while BatchSummary holds final counts and token totals. No member
' validates its values, and Percent is the only member that computes anything.
Namespace Models
    Public Class AppSettings
        Public Property OutputFolder As String = String.Empty
        Public Property SourceLanguage As String = "auto"
        Public Property TargetLanguage As String = "ko-KR"
        Public Property TranslationStyle As TranslationStyle = TranslationStyle.ShoppingDescription
        Public Property CustomPrompt As String = String.Empty

        Public Property ModelFast As String = "gpt-5.6-luna"
        Public Property ModelQuality As String = "gpt-5.6-terra"
        ''' <summary>
        ''' Defaults to the same name as ModelFast, so a fresh settings object starts on the fast
        ''' model; the two are separate strings and nothing here keeps them in sync.
        ''' </summary>
        Public Property SelectedModel As String = "gpt-5.6-luna"
        Public Property ImageDetail As String = "original"
        Public Property AiConcurrency As Integer = 1
        Public Property MaxRetryCount As Integer = 4

        Public Property DefaultFontName As String = "맑은 고딕"
        Public Property MinFontSize As Single = 9.0F
        Public Property DefaultRestoreMode As BackgroundRestoreMode = BackgroundRestoreMode.Auto

        Public Property ResizeEnabled As Boolean
        Public Property ResizeWidth As Integer = 1000
        Public Property ResizeHeight As Integer = 1000
        Public Property KeepAspectRatio As Boolean = True

        Public Property CanvasEnabled As Boolean
        Public Property CanvasWidth As Integer = 1000
        Public Property CanvasHeight As Integer = 1000
        ''' <summary>
        ''' Stored as a packed ARGB integer rather than a Color; Color.White.ToArgb sets all four
        ''' channels to 255, and Color.FromArgb can turn the stored integer back into a Color.
        ''' </summary>
        Public Property CanvasArgb As Integer = Color.White.ToArgb

        Public Property MarginEnabled As Boolean
        Public Property MarginValue As Integer = 0
        Public Property MarginIsPercent As Boolean

        Public Property JpegQuality As Long = 92
        Public Property OutputFormat As String = "JPG"

        Public Property WatermarkEnabled As Boolean
        Public Property WatermarkText As String = String.Empty
        Public Property WatermarkImagePath As String = String.Empty
        Public Property WatermarkOpacity As Integer = 60
        Public Property WatermarkMargin As Integer = 20
        Public Property WatermarkScalePercent As Integer = 20
        Public Property WatermarkPosition As WatermarkPosition = WatermarkPosition.BottomRight
        Public Property RepeatWatermark As Boolean

        Public Property FilePrefix As String = String.Empty
        Public Property FileSuffix As String = String.Empty
        Public Property UseProductCode As Boolean
        Public Property AppendLanguageCode As Boolean = True

        Public Property ProtectedTerms As New List(Of String)
        ''' <summary>
        ''' Keys compare ordinally and case-insensitively, so "Term" and "term" are the same entry;
        ''' Add with such a duplicate throws, while assigning through the indexer overwrites the
        ''' existing value.
        ''' </summary>
        Public Property FixedDictionary As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Public Property WindowX As Integer = -1
        Public Property WindowY As Integer = -1
        Public Property WindowWidth As Integer = 1500
        Public Property WindowHeight As Integer = 920
        Public Property LastPresetName As String = String.Empty
        Public Property AiNoticeAccepted As Boolean
    End Class

    Public Class WorkPreset
        Public Property Name As String = String.Empty
        ''' <summary>
        ''' Each preset starts with its own AppSettings holding every default above, so Settings is
        ''' not null unless something assigns Nothing to it.
        ''' </summary>
        Public Property Settings As New AppSettings()
    End Class

    Public Class BatchProgressInfo
        Public Property Item As ImageWorkItem
        Public Property Total As Integer
        Public Property Completed As Integer
        Public Property Failed As Integer
        Public Property ReviewRequired As Integer
        Public Property CurrentFile As String = String.Empty
        Public Property Message As String = String.Empty
        ''' <summary>
        ''' Counts finished items of every outcome and truncates toward zero; for example, Total 3
        ''' with one completed gives 100/3 = 33.3, which is returned as 33. A Total of zero or less
        ''' returns 0 rather than dividing by zero.
        ''' </summary>
        Public ReadOnly Property Percent As Integer
            Get
                If Total <= 0 Then Return 0
                Return CInt(Fix((Completed + Failed + ReviewRequired) * 100.0 / Total))
            End Get
        End Property
    End Class

    Public Class BatchSummary
        Public Property Total As Integer
        Public Property Success As Integer
        Public Property Failed As Integer
        Public Property ReviewRequired As Integer
        Public Property Cancelled As Integer
        Public Property AiTranslated As Integer
        Public Property GeneralProcessed As Integer
        Public Property AiRequests As Integer
        Public Property InputTokens As Long
        Public Property OutputTokens As Long
    End Class
End Namespace
