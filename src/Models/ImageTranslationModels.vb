' Models the data for translating text found in images. Each TranslationRegion holds one text
' area's rectangle, its original and translated text, and its rendering options.
' ImageTranslationResult groups a list of regions with language, model and token-usage details.
' ImageWorkItem ties a source file to its optional result and reports Status and StatusMessage
' changes through INotifyPropertyChanged, so bound views can refresh.
Imports System.ComponentModel
Imports System.Drawing
Imports Newtonsoft.Json

Namespace Models
Public Class TranslationRegion
    Public Property Id As Integer
    Public Property OriginalText As String = String.Empty
    Public Property TranslatedText As String = String.Empty
    Public Property Confidence As Double
    Public Property TextType As String = "text"
    Public Property PreserveOriginal As Boolean
    Public Property Warning As String = String.Empty

    Public Property X As Integer
    Public Property Y As Integer
    Public Property Width As Integer
    Public Property Height As Integer

    Public Property FontName As String = "맑은 고딕"
    Public Property FontSize As Single = 24.0F
    Public Property IsBold As Boolean
    Public Property UseSourceTextLayout As Boolean
    Public Property SourceTextInsetX As Single
    Public Property SourceTextInsetRight As Single
    Public Property SourceTextInsetY As Single
    Public Property TextArgb As Integer = Color.Black.ToArgb()
    Public Property BackgroundArgb As Integer = Color.White.ToArgb()
    Public Property AutoTextColor As Boolean = True
    Public Property AutoBackgroundColor As Boolean = True
    Public Property Alignment As HorizontalTextAlignment = HorizontalTextAlignment.Center
    Public Property RestoreMode As BackgroundRestoreMode = BackgroundRestoreMode.Auto
    Public Property Excluded As Boolean
    Public Property ReviewRequired As Boolean

    ''' <summary>
    ''' Left out of JSON because it is derived from X, Y, Width and Height. A zero or negative size
    ''' is raised to 1, so Width 0 and Height -3 give a 1 by 1 rectangle at (X, Y).
    ''' </summary>
    <JsonIgnore>
    Public ReadOnly Property Bounds As Rectangle
        Get
            Return New Rectangle(X, Y, Math.Max(1, Width), Math.Max(1, Height))
        End Get
    End Property

    ''' <summary>
    ''' Stores the rectangle as given, without the minimum-size clamp that Bounds applies, so stored
    ''' Width and Height may still be zero or negative.
    ''' </summary>
    Public Sub SetBounds(rectangle As Rectangle)
        X = rectangle.X
        Y = rectangle.Y
        Width = rectangle.Width
        Height = rectangle.Height
    End Sub

    ''' <summary>
    ''' MemberwiseClone copies shallowly, but every property here is a value type, an enum or an
    ''' immutable string, so edits to the clone leave the original unchanged.
    ''' </summary>
    Public Function CloneRegion() As TranslationRegion
        Return CType(MemberwiseClone(), TranslationRegion)
    End Function
End Class

Public Class ImageTranslationResult
    Public Property SourceLanguage As String = "auto"
    Public Property TargetLanguage As String = "ko-KR"
    Public Property Regions As List(Of TranslationRegion) = New List(Of TranslationRegion)()
    Public Property InputTokens As Integer
    Public Property OutputTokens As Integer
    Public Property TotalTokens As Integer
    Public Property ApiRequestCount As Integer
    Public Property Model As String = String.Empty
    Public Property ImageHash As String = String.Empty
    Public Property SettingsKey As String = String.Empty
    Public Property CompletedAt As DateTime = DateTime.Now
End Class

Public Class ImageWorkItem
    Implements INotifyPropertyChanged

    Private _status As ImageJobStatus = ImageJobStatus.Waiting
    Private _statusMessage As String = "대기"

    Public Property FilePath As String = String.Empty
    Public Property SelectedForAi As Boolean = True
    Public Property ProductCode As String = String.Empty
    Public Property OutputPath As String = String.Empty
    Public Property Translation As ImageTranslationResult

    Public Property Status As ImageJobStatus
        Get
            Return _status
        End Get
        Set(value As ImageJobStatus)
            ' The event is raised only when the value actually differs, which avoids needless
            ' refreshes in bound views. Properties without a backing field here never notify.
            If _status <> value Then
                _status = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Status)))
            End If
        End Set
    End Property

    Public Property StatusMessage As String
        Get
            Return _statusMessage
        End Get
        Set(value As String)
            ' The ordinal comparison is case-sensitive, so a message that differs only in letter
            ' case still counts as a change and raises the event.
            If Not String.Equals(_statusMessage, value, StringComparison.Ordinal) Then
                _statusMessage = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(StatusMessage)))
            End If
        End Set
    End Property

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class
End Namespace
