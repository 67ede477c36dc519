Imports Newtonsoft.Json.Linq

''' <summary>
''' Sign-in, session, update check and feedback against the stand-in server.
''' </summary>
Public Class AccountTests
    <Fact>
    Public Sub SignInWarnsOnEmptyFieldsAndShowsTheServersRefusal()
        Dim client As New EltatecApiClient()
        ' An id made only of a space gets the empty-fields message, so the client treats
        ' whitespace-only input as empty.
        Assert.Equal("아이디와 비밀번호를 입력하세요.", client.Login(" ", "pw", ProductInfo.ProgramId).Message)
        Dim refused = client.Login("user", "pw", ProductInfo.ProgramId)
        Assert.False(refused.Success)
        Assert.Null(refused.Session)
        Assert.Contains("승인되지 않습니다", refused.Message)
    End Sub

    <Fact>
    Public Sub SessionCheckAndUpdateCheckAreRefused()
        Dim client As New EltatecApiClient()
        Dim check = client.CheckSession(NewSession())
        Assert.False(check.Success)
        Assert.Contains("승인되지 않습니다", check.Message)
        ' The update check receives the same refusal, so CheckAndLaunchUpdate must return False
        ' and start nothing.
        Assert.False(New UpdateService(client).CheckAndLaunchUpdate(NewSession()))
    End Sub

    <Fact>
    Public Async Function FeedbackIsNumberedAndKeptAndAnEmptyMessageIsRefused() As Task
        Dim service As New FeedbackService(NewSession(), New AppLogger())
        Dim first = Await service.SendAsync("기능 개선", "제목", "첫 번째 의견", "", False, Nothing)
        Dim second = Await service.SendAsync("기타", "", "두 번째 의견", "", True, Nothing)
        Assert.Equal(first.Value(Of Integer)("feedbackId") + 1, second.Value(Of Integer)("feedbackId"))
        Dim kept = File.ReadAllLines(Environment.GetEnvironmentVariable("FEEDBACK_FILE")).Select(Function(l) JObject.Parse(l)).ToList()
        Assert.Contains(kept, Function(j) j.Value(Of String)("message") = "첫 번째 의견")
        ' Only the second call passes True, and its kept message must carry the appended "[오류 진단
        ' 정보]" section.
        Assert.Contains(kept, Function(j) j.Value(Of String)("message").StartsWith("두 번째 의견") AndAlso j.Value(Of String)("message").Contains("[오류 진단 정보]"))
        ' A message of only spaces must raise ArgumentException rather than come back as a server
        ' refusal.
        Await Assert.ThrowsAsync(Of ArgumentException)(Function() service.SendAsync("기타", "", "   ", "", False, Nothing))
    End Function
End Class
