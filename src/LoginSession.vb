''' <summary>
''' Holds the account, program and token returned by a login; strings default to empty, while
''' ExpireDate may be Nothing.
''' </summary>
Public NotInheritable Class LoginSession
    Public Property LoginId As String = String.Empty
    Public Property UserName As String = String.Empty
    Public Property ProgramId As Integer
    Public Property ProgramName As String = String.Empty
    Public Property SessionToken As String = String.Empty
    Public Property ExpireDate As Date?
End Class
