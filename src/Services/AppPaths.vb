' Gathers the per-user storage locations under the local application data folder, each computed
' afresh from Root on every access. EnsureAll creates every folder up front; the two file paths
' are only returned, never created here.
Imports System.IO

Namespace Services

''' <summary> API 키·캐시·로그·모델 등을 저장하기 위한 사용자 PC 경로 모음 </summary>
Public NotInheritable Class AppPaths
    ''' <summary>
    ''' A private constructor keeps the class a holder of shared members only.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared ReadOnly Property Root As String
        Get
            ' Root is rebuilt on each call from the current user's local application data folder,
            ' so all other paths follow the signed-in Windows user.
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "ELTATEC", "AIImagePro")
        End Get
    End Property

    Public Shared ReadOnly Property SettingsFile As String
        Get
            Return Path.Combine(Root, "settings.json")
        End Get
    End Property

    Public Shared ReadOnly Property ApiKeyFile As String
        Get
            Return Path.Combine(Root, "openai.key")
        End Get
    End Property

    Public Shared ReadOnly Property CacheFolder As String
        Get
            Return Path.Combine(Root, "cache")
        End Get
    End Property

    Public Shared ReadOnly Property LogFolder As String
        Get
            Return Path.Combine(Root, "logs")
        End Get
    End Property

    Public Shared ReadOnly Property TessDataFolder As String
        Get
            Return Path.Combine(Root, "tessdata")
        End Get
    End Property

    Public Shared ReadOnly Property ReportFolder As String
        Get
            Return Path.Combine(Root, "reports")
        End Get
    End Property

    Public Shared ReadOnly Property PresetFolder As String
        Get
            Return Path.Combine(Root, "presets")
        End Get
    End Property

    ''' <summary>
    ''' CreateDirectory also builds missing parents and does nothing for folders that already exist,
    ''' so calling this repeatedly is harmless.
    ''' </summary>
    Public Shared Sub EnsureAll()
        Directory.CreateDirectory(Root)
        Directory.CreateDirectory(CacheFolder)
        Directory.CreateDirectory(LogFolder)
        Directory.CreateDirectory(TessDataFolder)
        Directory.CreateDirectory(ReportFolder)
        Directory.CreateDirectory(PresetFolder)
    End Sub
End Class
End Namespace
