''' <summary>
''' Constant product identity values; the private constructor prevents instances, and ProgramId is
''' passed to the login call.
''' </summary>
Public NotInheritable Class ProductInfo
    Public Const ProgramId As Integer = 26
    Public Const ProductName As String = "쇼핑몰 AI 이미지 일괄가공 PRO"
    Public Const ProductNameEnglish As String = "ELTATEC AI IMAGE PRO"
    Public Const ProjectName As String = "shopping_image_ai_pro"

    Private Sub New()
    End Sub
End Class
