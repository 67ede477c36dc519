' Keeps named work presets as indented JSON files in the preset folder, one file per preset. Save,
' Load and Delete turn a name into a file path through SafeName, so the same name always reaches
' the same file. GetNames instead reads the Name stored inside each file.
Imports System.IO
Imports System.Text
Imports Newtonsoft.Json
Imports ShoppingImageAiPro.Models

Namespace Services
Public Class PresetManager
    Public Sub Save(name As String, settings As AppSettings)
        If String.IsNullOrWhiteSpace(name) Then
            Throw New ArgumentException("프리셋 이름이 비어 있습니다.", NameOf(name))
        End If

        AppPaths.EnsureAll()

        ' The trimmed name is stored in the JSON, so GetNames returns it rather than the sanitized
        ' file name.
        Dim preset As New WorkPreset With {
            .Name = name.Trim(),
            .Settings = settings
        }

        Dim presetPath = Path.Combine(AppPaths.PresetFolder, SafeName(name) & ".json")
        Dim json = JsonConvert.SerializeObject(preset, Newtonsoft.Json.Formatting.Indented)

        ' Overwrites any file with the same sanitized name, so "a/b" and "a_b" share one file.
        File.WriteAllText(presetPath, json, New UTF8Encoding(False))
    End Sub

    Public Function Load(name As String) As WorkPreset
        Dim presetPath = Path.Combine(AppPaths.PresetFolder, SafeName(name) & ".json")

        If Not File.Exists(presetPath) Then
            Throw New FileNotFoundException("프리셋을 찾을 수 없습니다.", presetPath)
        End If

        Dim preset = JsonConvert.DeserializeObject(Of WorkPreset)(File.ReadAllText(presetPath, Encoding.UTF8))

        If preset Is Nothing Then
            Throw New InvalidDataException("프리셋을 읽을 수 없습니다.")
        End If

        ' A file without settings loads with default settings instead of Nothing.
        If preset.Settings Is Nothing Then
            preset.Settings = New AppSettings()
        End If

        Return preset
    End Function

    Public Sub Delete(name As String)
        If String.IsNullOrWhiteSpace(name) Then
            Return
        End If

        Dim presetPath = Path.Combine(AppPaths.PresetFolder, SafeName(name) & ".json")

        ' Deleting a preset that has no file does nothing.
        If File.Exists(presetPath) Then
            File.Delete(presetPath)
        End If
    End Sub

    Public Function GetNames() As List(Of String)
        AppPaths.EnsureAll()

        Dim names As New List(Of String)()

        For Each filePath In Directory.GetFiles(AppPaths.PresetFolder, "*.json")
            ' A bad file is skipped so it cannot stop the rest from listing.
            Try
                Dim preset = JsonConvert.DeserializeObject(Of WorkPreset)(
                    File.ReadAllText(filePath, Encoding.UTF8))

                If preset IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(preset.Name) Then
                    names.Add(preset.Name)
                End If
            Catch
            End Try
        Next

        Return names _
            .OrderBy(Function(s) s, StringComparer.CurrentCultureIgnoreCase) _
            .ToList()
    End Function

    ''' <summary>
    ''' Trims the name, then replaces each invalid file-name character with "_", so " Shoes/Red "
    ''' becomes "Shoes_Red".
    ''' </summary>
    Private Shared Function SafeName(name As String) As String
        Dim result = name.Trim()

        For Each c In Path.GetInvalidFileNameChars()
            result = result.Replace(c, "_"c)
        Next

        Return result
    End Function
End Class
End Namespace
