Imports System.Drawing.Text
Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Helpers shared by the tests: sessions, generated images and access to MainForm's parts.
''' </summary>
Public Module TestSupport
    Public Function NewSession() As LoginSession
        Return New LoginSession With {.LoginId = "tester", .UserName = "테스터", .ProgramId = 26, .ProgramName = "shopping_image_ai_pro", .SessionToken = "token-1", .ExpireDate = New Date(2027, 12, 31)}
    End Function

    Public Function NewFolder() As String
        ' The N format gives 32 hex digits without hyphens, so each call gets its own new folder
        ' under the temp path.
        Dim folder = Path.Combine(Path.GetTempPath(), "sip_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>
    ''' A white image with each line of black text drawn at its top-left point.
    ''' </summary>
    Public Function MakeTextImage(filePath As String, width As Integer, height As Integer, ParamArray lines As (Text As String, X As Integer, Y As Integer)()) As String
        ' GraphicsUnit.Pixel makes the font size 40 pixels whatever the display DPI.
        Using bitmap As New Bitmap(width, height), g = Graphics.FromImage(bitmap), font As New Font(FontFamily.GenericSansSerif, 40, FontStyle.Bold, GraphicsUnit.Pixel)
            g.Clear(Color.White)
            ' Anti-aliasing adds grey pixels at glyph edges, so pixel counts depend on the dark
            ' threshold used.
            g.TextRenderingHint = TextRenderingHint.AntiAlias
            For Each line In lines
                g.DrawString(line.Text, font, Brushes.Black, line.X, line.Y)
            Next
            bitmap.Save(filePath, Imaging.ImageFormat.Png)
        End Using
        Return filePath
    End Function

    Public Function GetField(target As Object, name As String) As Object
        ' Only non-public instance fields are searched, so a wrong name makes GetField return
        ' Nothing and GetValue throw.
        Return target.GetType().GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(target)
    End Function

    Public Function Invoke(target As Object, name As String, ParamArray args As Object()) As Object
        ' An overloaded name throws AmbiguousMatchException, and errors from the method arrive
        ' wrapped in TargetInvocationException.
        Return target.GetType().GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(target, args)
    End Function

    ''' <summary>
    ''' Runs the message loop until the condition holds, so awaited UI work can finish.
    ''' </summary>
    Public Sub PumpUntil(condition As Func(Of Boolean), Optional seconds As Integer = 20)
        Dim until = Date.Now.AddSeconds(seconds)
        While Not condition() AndAlso Date.Now < until
            ' DoEvents drains the message queue so that work posted to the UI thread runs while
            ' this thread waits.
            Application.DoEvents()
            Thread.Sleep(20)
        End While
        ' The condition is tested once more, so reaching the deadline fails the test with "timed
        ' out".
        Assert.True(condition(), "timed out")
    End Sub

    Public Function CountPixels(bitmap As Bitmap, area As Rectangle, test As Func(Of Color, Boolean)) As Integer
        Dim count = 0
        ' Right and Bottom are exclusive, so a 10-by-10 area at 0,0 visits pixels 0 to 9 on each
        ' axis.
        For y = area.Top To area.Bottom - 1
            For x = area.Left To area.Right - 1
                If test(bitmap.GetPixel(x, y)) Then count += 1
            Next
        Next
        Return count
    End Function

    Public Function IsDark(c As Color) As Boolean
        ' CInt makes the sum an Integer, since a Byte sum could overflow past 255; white sums to
        ' 765, while grey 60,60,60 sums to 180 and counts as dark.
        Return CInt(c.R) + c.G + c.B < 200
    End Function
End Module
