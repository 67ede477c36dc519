Imports ShoppingImageAiPro.Models
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions

Namespace Services
    ''' <summary>
    ''' Writes one dated log file a day under AppPaths.LogFolder. Every call is locked so several
    ''' threads can log at once, and no failure ever reaches the caller.
    ''' </summary>
    Public Class AppLogger
        Private Shared ReadOnly FileLock As New Object()
        ''' <summary>
        ''' Keys (sk-...), Bearer tokens and password/token/key values are masked before any text
        ''' is written, shown or sent.
        ''' </summary>
        Private Shared ReadOnly SecretPatterns As Regex() = {
            New Regex("sk-[A-Za-z0-9_\-]{4,}", RegexOptions.Compiled),
            New Regex("(?i)(bearer\s+)[A-Za-z0-9._\-+/=]+", RegexOptions.Compiled),
            New Regex("(?i)(""?(?:password|passwd|pw|token|sessiontoken|api[_-]?key|secret)""?\s*[:=]\s*""?)[^""\s,&;}]+", RegexOptions.Compiled)
        }
        Private Const RecentErrorLimit As Integer = 4000

        Public Sub Ai(message As String)
            Write(LogCategory.AI, message)
        End Sub

        Public Sub [Error](message As String)
            Write(LogCategory.Error, message)
        End Sub

        Public Shared Function Sanitize(text As String) As String
            If String.IsNullOrEmpty(text) Then Return String.Empty
            Dim result = SecretPatterns(0).Replace(text, "sk-***")
            result = SecretPatterns(1).Replace(result, "$1***")
            Return SecretPatterns(2).Replace(result, "$1***")
        End Function

        ''' <summary>
        ''' The last Error lines of today's and yesterday's logs, newest last, cut to stay well
        ''' inside FeedbackService's 10,000-character limit.
        ''' </summary>
        Public Function GetRecentErrors() As String
            Try
                Dim lines As New List(Of String)()
                SyncLock FileLock
                    For Each day In {Date.Today.AddDays(-1), Date.Today}
                        Dim path = LogPath(day)
                        If File.Exists(path) Then
                            lines.AddRange(File.ReadAllLines(path, Encoding.UTF8).Where(Function(l) l.Contains("[" & LogCategory.Error.ToString() & "]")))
                        End If
                    Next
                End SyncLock
                Dim builder As New StringBuilder()
                For index = lines.Count - 1 To 0 Step -1
                    Dim line = Sanitize(lines(index))
                    If builder.Length + line.Length + 2 > RecentErrorLimit Then Exit For
                    builder.Insert(0, line & Environment.NewLine)
                Next
                Return If(builder.Length = 0, "최근 오류 없음", builder.ToString().TrimEnd())
            Catch
                Return "최근 오류 로그를 읽지 못했습니다."
            End Try
        End Function

        Private Shared Function LogPath(day As Date) As String
            Return Path.Combine(AppPaths.LogFolder, "log_" & day.ToString("yyyyMMdd", CultureInfo.InvariantCulture) & ".txt")
        End Function

        Private Shared Sub Write(category As LogCategory, message As String)
            Try
                Dim line = String.Format(CultureInfo.InvariantCulture, "{0:yyyy-MM-dd HH:mm:ss} [{1}] {2}", Date.Now, category, Sanitize(message))
                SyncLock FileLock
                    Directory.CreateDirectory(AppPaths.LogFolder)
                    File.AppendAllText(LogPath(Date.Today), line & Environment.NewLine, Encoding.UTF8)
                End SyncLock
            Catch
            End Try
        End Sub
    End Class
End Namespace
