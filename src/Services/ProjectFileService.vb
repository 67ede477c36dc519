' Saves and loads a project as indented JSON holding settings and work items. Save wraps them in
' an ImageProjectFile stamped with the current time. Load deserializes it and fills in missing
' parts, so callers get non-null Settings, Items and Regions lists.
Imports Newtonsoft.Json
Imports System.IO
Imports ShoppingImageAiPro.Models

Namespace Services

''' <summary>
''' Initializers supply defaults when a JSON field is absent, but an explicit JSON null still
''' overwrites them, which Load repairs.
''' </summary>
Public Class ImageProjectFile
    Public Property Version As Integer = 1
    Public Property SavedAt As Date = Date.Now
    Public Property Settings As New AppSettings()
    Public Property Items As New List(Of ImageWorkItem)()
End Class

Public Class ProjectFileService

    Public Sub Save(filePath As String, settings As AppSettings, items As IEnumerable(Of ImageWorkItem))
        Dim project As New ImageProjectFile With {
            .Version = 1,
            .SavedAt = Date.Now,
            .Settings = settings,
            .Items = items.ToList()
        }
        Dim json = JsonConvert.SerializeObject(project, Formatting.Indented)
        ' Written as UTF-8 without a byte-order mark.
        File.WriteAllText(filePath, json, New System.Text.UTF8Encoding(False))
    End Sub

    Public Function Load(filePath As String) As ImageProjectFile
        Dim json = File.ReadAllText(filePath, System.Text.Encoding.UTF8)
        Dim project = JsonConvert.DeserializeObject(Of ImageProjectFile)(json)

        ' A JSON literal null deserializes to Nothing.
        If project Is Nothing Then
            Throw New InvalidDataException("프로젝트 파일을 읽을 수 없습니다.")
        End If

        If project.Settings Is Nothing Then
            project.Settings = New AppSettings()
        End If

        If project.Items Is Nothing Then
            project.Items = New List(Of ImageWorkItem)()
        End If

        ' Drops null entries and items with a blank FilePath.
        project.Items = project.Items.Where(Function(item) item IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(item.FilePath)).ToList()

        For Each item In project.Items
            ' Translation itself may stay Nothing; only an existing translation's missing Regions
            ' list is replaced.
            If item.Translation IsNot Nothing AndAlso item.Translation.Regions Is Nothing Then
                item.Translation.Regions = New List(Of TranslationRegion)()
            End If
        Next

        Return project
    End Function

End Class

End Namespace
