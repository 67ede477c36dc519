' Log entry categories; [Error] is bracketed because Error is a keyword.
Namespace Models
    Public Enum LogCategory
        General
        AI
        Image
        [Error]
    End Enum
End Namespace
