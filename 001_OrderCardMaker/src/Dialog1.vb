''' <summary>
''' バージョン情報: the title and version come from the assembly.
''' </summary>
Public Class Dialog1

    Private Sub Dialog1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        LabelTitle.Text = My.Application.Info.Title
        LabelVersion.Text = "バージョン " & My.Application.Info.Version.ToString()
    End Sub

End Class
