''' <summary>
''' Holds the result of CheckSession; ExpireDate stays Nothing when it is absent or unparseable.
''' </summary>
Public NotInheritable Class SessionCheckResult
    Public Property Success As Boolean
    Public Property Message As String = String.Empty
    Public Property ExpireDate As Date?
End Class
