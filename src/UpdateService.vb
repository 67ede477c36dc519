Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading

''' <summary>
''' Checks whether a newer build exists and, if so, downloads an updater executable and starts it.
''' Both server queries go through EltatecApiClient.PostForm.
''' </summary>
Public NotInheritable Class UpdateService
    Private ReadOnly _apiClient As EltatecApiClient

    Public Sub New(apiClient As EltatecApiClient)
        If apiClient Is Nothing Then
            Throw New ArgumentNullException(NameOf(apiClient))
        End If

        _apiClient = apiClient
    End Sub

    ''' <summary>
    ''' Returns True only after the updater process has started and the session has been closed.
    ''' Every other path returns False, errors included, and the current version keeps running.
    ''' </summary>
    Public Function CheckAndLaunchUpdate(session As LoginSession) As Boolean
        If session Is Nothing OrElse String.IsNullOrWhiteSpace(session.ProgramName) Then
            Return False
        End If

        Try
            ' The first query sends the program name and the running ProductVersion with sort
            ' "pr". The reply must contain "true｜" (full-width bar) to go on, and a reply
            ' containing msg(new) ends the check without updating.
            Dim versionResponse = NormalizeServerText(_apiClient.PostForm("version", New Dictionary(Of String, String) From {
                {"prog", session.ProgramName},
                {"id", Application.ProductVersion},
                {"sort", "pr"}
            }))

            If versionResponse.IndexOf("true｜", StringComparison.OrdinalIgnoreCase) < 0 Then
                Return False
            End If

            If versionResponse.IndexOf("msg(new)", StringComparison.OrdinalIgnoreCase) >= 0 Then
                Return False
            End If

            ' The second query asks for the updater's download address. ExtractMessageValue pulls
            ' out the text inside msg(...), and an empty result aborts the update quietly.
            Dim downloadUrl = ExtractMessageValue(NormalizeServerText(_apiClient.PostForm("version", New Dictionary(Of String, String) From {
                {"prog", "eltatec_updater"},
                {"sort", "down"}
            })))

            If String.IsNullOrWhiteSpace(downloadUrl) Then
                Return False
            End If

            ' The message box blocks until it is dismissed, so nothing is deleted or downloaded
            ' before the user clicks OK.
            MessageBox.Show(
                "새로운 버전이 있습니다. 업데이트를 시작합니다." & Environment.NewLine &
                "확인 버튼을 누르면 업데이트 후 프로그램이 다시 실행됩니다.",
                "ELTATEC 업데이트",
                MessageBoxButtons.OK,
                MessageBoxIcon.Information)

            Dim updaterPath = Path.Combine(Application.StartupPath, "eltatec_updater.exe")
            Dim markerPath = Path.Combine(Application.StartupPath, "upadte.dll")

            ' Any existing updater file is removed first. If that delete fails it is retried once
            ' after 500 ms, and a second failure escapes to the outer catch, which shows a warning
            ' and returns False.
            If File.Exists(updaterPath) Then
                Try
                    File.Delete(updaterPath)
                Catch
                    Thread.Sleep(500)

                    If File.Exists(updaterPath) Then
                        File.Delete(updaterPath)
                    End If
                End Try
            End If

            ' The marker file holding the program name is written before the download, so it
            ' exists even if the download then fails.
            File.WriteAllText(markerPath, session.ProgramName, Encoding.UTF8)

            Using client As New WebClient()
                client.DownloadFile(New Uri(downloadUrl), updaterPath)
            End Using

            ' The downloaded file is started directly, and only then is the session closed.
            ' CloseSession swallows its own errors, so it cannot turn a started update into a
            ' False result.
            Process.Start(updaterPath)
            _apiClient.CloseSession(session)
            Return True
        Catch ex As Exception
            MessageBox.Show(
                "업데이트 확인 중 오류가 발생했습니다. 현재 버전으로 계속 실행합니다." & Environment.NewLine & ex.Message,
                "ELTATEC 업데이트",
                MessageBoxButtons.OK,
                MessageBoxIcon.Warning)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Strips one pair of surrounding double quotes without any JSON unescaping, unlike
    ''' ParsePipeResponse. A null input becomes an empty string, so the IndexOf checks that follow
    ''' never see Nothing.
    ''' </summary>
    Private Shared Function NormalizeServerText(value As String) As String
        If value Is Nothing Then
            Return String.Empty
        End If

        Dim normalized = value.Trim()
        If normalized.Length >= 2 AndAlso normalized(0) = """"c AndAlso normalized(normalized.Length - 1) = """"c Then
            normalized = normalized.Substring(1, normalized.Length - 2)
        End If

        Return normalized
    End Function

    ''' <summary>
    ''' Returns the trimmed text between the first "msg(" (case-insensitive) and the next ')'. For
    ''' example, "true｜msg( abc )" gives "abc", and a missing token or closing parenthesis gives an
    ''' empty string. A value containing ')' is cut at its first one.
    ''' </summary>
    Private Shared Function ExtractMessageValue(responseText As String) As String
        Dim startToken As String = "msg("

        Dim startIndex = responseText.IndexOf(startToken, StringComparison.OrdinalIgnoreCase)
        If startIndex < 0 Then
            Return String.Empty
        End If

        startIndex += startToken.Length

        Dim endIndex = responseText.IndexOf(")", startIndex, StringComparison.Ordinal)
        If endIndex < 0 Then
            Return String.Empty
        End If

        Return responseText.Substring(startIndex, endIndex - startIndex).Trim()
    End Function
End Class
