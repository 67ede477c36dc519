' Holds one thumbnail load outcome: a file path with either a bitmap or an error message.
Namespace Services

Public Class ThumbnailResult
    Implements IDisposable

    Public Property FilePath As String
    Public Property Image As Bitmap
    Public Property ErrorMessage As String

    Public Sub Dispose() Implements IDisposable.Dispose
        If Image IsNot Nothing Then Image.Dispose()
        ' A second Dispose call finds Nothing and does nothing.
        Image = Nothing
    End Sub
End Class

End Namespace
