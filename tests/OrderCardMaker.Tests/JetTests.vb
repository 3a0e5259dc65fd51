Imports OrderCardMaker

Public Class JetTests

    <Fact>
    Public Sub Probe()
        Prepare()
        If File.Exists("y.mdb") Then File.Delete("y.mdb")
        Dim f5 = Global.OrderCardMaker.My.MyProject.Forms.Form5
        f5.Show()
        Dim seen = WithAnswers(Sub() f5.Button1.PerformClick(),
            Fill(Path.GetFullPath("MEDIS_sample.csv"), "Open"), Sub(f)
                File.WriteAllText("/tmp/tree.txt", String.Join("|", Descendants(f).Select(Function(c) c.GetType().Name & ":" & c.Text)))
                Fill("R07", "OK")(f)
            End Sub, Dismiss, Dismiss)
        File.AppendAllText("/tmp/tree.txt", vbLf & String.Join(vbLf, seen))
    End Sub

End Class
