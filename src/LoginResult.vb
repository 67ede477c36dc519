''' <summary>
''' Holds the result of Login; Session is set only when Success is True.
''' </summary>
Public NotInheritable Class LoginResult
    Public Property Success As Boolean
    Public Property Message As String = String.Empty
    Public Property Session As LoginSession
End Class
