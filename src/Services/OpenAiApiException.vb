' An exception that keeps a failed response's HTTP status, error code and error type beside its
' message for callers to inspect.
Imports System.Net

Namespace Services
    Public Class OpenAiApiException
        Inherits Exception

        Public Sub New(message As String, statusCode As HttpStatusCode, errorCode As String, errorType As String)
            MyBase.New(message)
            Me.StatusCode = statusCode
            ' Null arguments become empty strings, so these two properties are never null.
            Me.ErrorCode = If(errorCode, String.Empty)
            Me.ErrorType = If(errorType, String.Empty)
        End Sub

        Public ReadOnly Property StatusCode As HttpStatusCode
        Public ReadOnly Property ErrorCode As String
        Public ReadOnly Property ErrorType As String

    End Class

End Namespace
