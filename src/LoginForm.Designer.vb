Partial Class LoginForm
    Private ReadOnly _txtId As New TextBox()
    Private ReadOnly _txtPassword As New TextBox()
    Private ReadOnly _btnLogin As New Button()
    Private ReadOnly _lblStatus As New Label()
End Class
