''' <summary>
''' 発注先編集: edits Oroshi1 to Oroshi20 in the first row of Env\system.xml; every other column of
''' the file is written back as it was read.
''' </summary>
Public Class Form6

    Private ReadOnly OroshiBoxes(19) As TextBox
    Private _env As DataSet

    ''' <summary>
    ''' The boxes stand in two columns of ten; a missing column shows as blank.
    ''' </summary>
    Private Sub Form6_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        _env = Nothing
        If Not BarcordPrinter.TryLoadEnv(_env) Then _env = Nothing
        For c As Integer = 0 To 19
            If OroshiBoxes(c) Is Nothing Then
                OroshiBoxes(c) = New TextBox() With {.Name = "Oroshi" & (c + 1).ToString(), .Width = 180,
                    .Left = 20 + (c \ 10) * 200, .Top = 15 + (c Mod 10) * 27}
                Me.Controls.Add(OroshiBoxes(c))
            End If
            Dim colName As String = "Oroshi" & (c + 1).ToString()
            OroshiBoxes(c).Text = ""
            If _env IsNot Nothing AndAlso _env.Tables(0).Columns.Contains(colName) Then
                OroshiBoxes(c).Text = _env.Tables(0).Rows(0)(colName).ToString()
            End If
        Next
    End Sub

    Private Sub OK_Button_Click(sender As Object, e As EventArgs) Handles OK_Button.Click
        If _env IsNot Nothing Then
            Dim table As DataTable = _env.Tables(0)
            For c As Integer = 0 To 19
                Dim colName As String = "Oroshi" & (c + 1).ToString()
                If Not table.Columns.Contains(colName) Then table.Columns.Add(colName, GetType(String))
                table.Rows(0)(colName) = OroshiBoxes(c).Text
            Next
            BarcordPrinter.TrySaveEnv(_env)
            ' Activated reloads the list on Windows; Mono raises it only once, so the list is
            ' reloaded here as well.
            BarcordPrinter.OroshiLoad()
        End If
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

End Class
