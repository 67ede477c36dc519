' Starts the application by installing crash logging for UI-thread and domain-wide exceptions,
' preparing the application folders, and adding TLS 1.2 to the allowed protocols. It then shows
' the login dialog modally, and closing that dialog without a session ends the program before any
' other work. After a successful login, an update check may launch an update and end startup.
' Otherwise the main form runs with the session and a new API client.
Imports System.Net
Imports System.Threading
Imports ShoppingImageAiPro.Services

Module Program
    Private ReadOnly _crashLogger As New AppLogger()

    <STAThread>
    Public Sub Main()
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)
        ' CatchException sends UI-thread exceptions to ThreadException, where they are logged and
        ' shown while the message loop keeps running.
        Application.SetUnhandledExceptionMode(UnhandledExceptionMode.CatchException)
        AddHandler Application.ThreadException, AddressOf ApplicationThreadException
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf DomainUnhandledException

        AppPaths.EnsureAll()
        ' The Or keeps any protocols already enabled and adds TLS 1.2 to them.
        ServicePointManager.SecurityProtocol =
            ServicePointManager.SecurityProtocol Or SecurityProtocolType.Tls12

        Dim session As LoginSession = Nothing
        Dim client As EltatecApiClient
        Using loginForm As New LoginForm()
            If loginForm.ShowDialog() <> DialogResult.OK OrElse loginForm.AuthenticatedSession Is Nothing Then
                Return
            End If

            session = loginForm.AuthenticatedSession
        End Using

        ' This client is created after the login dialog has been disposed, so it is a separate
        ' instance from the one used for login.
        client = New EltatecApiClient()
        Dim updateService As New UpdateService(client)
        If updateService.CheckAndLaunchUpdate(session) Then
            Return
        End If

        Application.Run(New MainForm(session, client))
    End Sub

    Private Sub ApplicationThreadException(sender As Object, e As ThreadExceptionEventArgs)
        Try
            If e IsNot Nothing AndAlso e.Exception IsNot Nothing Then
                _crashLogger.Error("처리되지 않은 UI 오류: " & e.Exception.ToString())
            End If
        Catch
        End Try

        MessageBox.Show(
            "예기치 않은 오류가 발생했습니다." & Environment.NewLine &
            "프로그램을 다시 실행해 주세요. 문제가 계속되면 ELTATEC 고객지원에 문의해 주세요.",
            "쇼핑몰 AI 이미지 일괄가공 PRO",
            MessageBoxButtons.OK,
            MessageBoxIcon.Error)
    End Sub

    ''' <summary>
    ''' This handler only logs. Errors raised while logging are swallowed so the handler itself
    ''' never throws.
    ''' </summary>
    Private Sub DomainUnhandledException(sender As Object, e As UnhandledExceptionEventArgs)
        Try
            Dim ex = TryCast(e.ExceptionObject, Exception)
            If ex IsNot Nothing Then
                _crashLogger.Error("처리되지 않은 치명적 오류: " & ex.ToString())
            Else
                _crashLogger.Error("처리되지 않은 치명적 오류가 발생했습니다.")
            End If
        Catch
        End Try
    End Sub
End Module
