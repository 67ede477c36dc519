' Makes sure OCR language data files exist locally, downloading any that are missing or too small
' into the tessdata folder. EnsureLanguagesAsync cleans the requested codes and handles them one
' at a time, while EnsureLanguageAsync serializes work per language through a shared,
' case-insensitive table of semaphores, so concurrent callers in this process do not fetch the
' same file at once. Each download goes to a uniquely named temporary file and is size-checked
' before replacing the target.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net.Http
Imports System.Threading

Namespace Services
    Public Class OcrDataManager
        Private Const BaseUrl As String = "https://raw.githubusercontent.com/tesseract-ocr/tessdata_fast/main/"
        Private Shared ReadOnly Http As New HttpClient() With {.Timeout = TimeSpan.FromMinutes(3)}
        Private Shared ReadOnly LanguageLocks As New ConcurrentDictionary(Of String, SemaphoreSlim)(StringComparer.OrdinalIgnoreCase)

        Private Shared Function IsValidLanguageFile(path As String) As Boolean
            ' Files of 100000 bytes or less count as missing or truncated and are downloaded
            ' again.
            Return File.Exists(path) AndAlso New FileInfo(path).Length > 100000
        End Function

        Public Async Function EnsureLanguagesAsync(languageCodes As IEnumerable(Of String), cancellationToken As CancellationToken) As Task
            If languageCodes Is Nothing Then Throw New ArgumentNullException(NameOf(languageCodes))
            AppPaths.EnsureAll()
            ' Blank codes are skipped and case-only duplicates are requested once, so eng, ENG and
            ' an empty entry yield one download.
            For Each languageCode As String In languageCodes.Where(Function(value As String) Not String.IsNullOrWhiteSpace(value)).Distinct(StringComparer.OrdinalIgnoreCase)
                cancellationToken.ThrowIfCancellationRequested()
                Await EnsureLanguageAsync(languageCode.Trim(), cancellationToken).ConfigureAwait(False)
            Next
        End Function

        Private Async Function EnsureLanguageAsync(languageCode As String, cancellationToken As CancellationToken) As Task
            Dim languageLock As SemaphoreSlim = LanguageLocks.GetOrAdd(languageCode, Function(key As String) New SemaphoreSlim(1, 1))
            ' Waiting happens before the Try, so cancellation while waiting does not release a
            ' semaphore this call never acquired.
            Await languageLock.WaitAsync(cancellationToken).ConfigureAwait(False)
            Try
                Dim fileName As String = languageCode & ".traineddata"
                Dim targetPath As String = Path.Combine(AppPaths.TessDataFolder, fileName)
                If IsValidLanguageFile(targetPath) Then Return

                ' The GUID-based name keeps a partial download from appearing at targetPath.
                Dim temporaryPath As String = targetPath & "." & Guid.NewGuid().ToString("N") & ".download"
                Try
                    ' ResponseHeadersRead streams the body to disk instead of buffering it in
                    ' memory first.
                    Using response As HttpResponseMessage = Await Http.GetAsync(BaseUrl & Uri.EscapeDataString(fileName), HttpCompletionOption.ResponseHeadersRead, cancellationToken).ConfigureAwait(False)
                        response.EnsureSuccessStatusCode()
                        Using source As Stream = Await response.Content.ReadAsStreamAsync().ConfigureAwait(False)
                            Using destination As New FileStream(temporaryPath, FileMode.Create, FileAccess.Write, FileShare.None, 81920, True)
                                Await source.CopyToAsync(destination, 81920, cancellationToken).ConfigureAwait(False)
                            End Using
                        End Using
                    End Using

                    If Not IsValidLanguageFile(temporaryPath) Then
                        Throw New InvalidDataException("OCR 언어 데이터 다운로드 결과가 올바르지 않습니다: " & fileName)
                    End If
                    ' An existing target is removed first because File.Move does not overwrite.
                    If File.Exists(targetPath) Then File.Delete(targetPath)
                    File.Move(temporaryPath, targetPath)
                Finally
                    ' Removes the temporary file after a failed check, HTTP error or cancellation;
                    ' cleanup errors are ignored so they do not hide the original exception.
                    Try
                        If File.Exists(temporaryPath) Then
                            File.Delete(temporaryPath)
                        End If
                    Catch
                    End Try
                End Try
            Finally
                languageLock.Release()
            End Try
        End Function
    End Class
End Namespace
