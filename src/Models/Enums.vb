' Enumerations of the choices the models offer: translation style, background restore mode, text
' alignment, watermark placement and the stages of an image job.
Namespace Models
    Public Enum TranslationStyle
        Literal
        Natural
        ShoppingDescription
        Marketing
        Custom
    End Enum

    Public Enum BackgroundRestoreMode
        Auto
        SolidColor
        TransparentOverlay
        KeepOriginal
    End Enum

    Public Enum HorizontalTextAlignment
        Left
        Center
        Right
    End Enum

    ''' <summary>
    ''' The nine values form a 3×3 grid listed row by row, top row first and left to right within
    ''' each row.
    ''' </summary>
    Public Enum WatermarkPosition
        TopLeft
        TopCenter
        TopRight
        MiddleLeft
        Center
        MiddleRight
        BottomLeft
        BottomCenter
        BottomRight
    End Enum

    ''' <summary>
    ''' Waiting has the value 0, so an uninitialized status field reads as Waiting.
    ''' </summary>
    Public Enum ImageJobStatus
        Waiting
        Analyzing
        Translating
        Rendering
        Completed
        Failed
        ReviewRequired
        Cancelled
    End Enum
End Namespace
