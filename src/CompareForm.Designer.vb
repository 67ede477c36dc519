Imports ShoppingImageAiPro.Controls

Partial Class CompareForm
    Inherits System.Windows.Forms.Form

    Private ReadOnly _leftPreview As New ImagePreviewControl()
    Private ReadOnly _rightPreview As New ImagePreviewControl()
End Class
