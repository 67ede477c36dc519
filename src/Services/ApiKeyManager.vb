Imports System.Security.Cryptography
Imports System.Text

Namespace Services
    ''' <summary>
    ''' Keeps the OpenAI key in AppPaths.ApiKeyFile, protected for the current Windows user, so it
    ''' never leaves this PC.
    ''' </summary>
    Public Class ApiKeyManager
        Public Function Load() As String
            Try
                If Not File.Exists(AppPaths.ApiKeyFile) Then Return String.Empty
                Dim plain = ProtectedData.Unprotect(File.ReadAllBytes(AppPaths.ApiKeyFile), Nothing, DataProtectionScope.CurrentUser)
                Return Encoding.UTF8.GetString(plain).Trim()
            Catch
                ' A file that cannot be unprotected (another user, damaged) counts as no key.
                Return String.Empty
            End Try
        End Function

        Public Sub Save(apiKey As String)
            apiKey = If(apiKey, String.Empty).Trim()
            If apiKey.Length = 0 Then Throw New ArgumentException("API Key를 입력하세요.")
            AppPaths.EnsureAll()
            File.WriteAllBytes(AppPaths.ApiKeyFile, ProtectedData.Protect(Encoding.UTF8.GetBytes(apiKey), Nothing, DataProtectionScope.CurrentUser))
        End Sub

        Public Sub Delete()
            If File.Exists(AppPaths.ApiKeyFile) Then File.Delete(AppPaths.ApiKeyFile)
        End Sub
    End Class
End Namespace
