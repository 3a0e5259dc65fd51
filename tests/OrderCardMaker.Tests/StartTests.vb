Imports OrderCardMaker

Public Class StartTests

    <Fact>
    Public Sub MainFormLoadsAndWritesSettingsWithSuppliers()
        ' Prepare removes any earlier Env folder, so the settings checked below can only come from
        ' this form's load.
        Prepare()
        Dim f = MainForm()
        Try
            Assert.True(File.Exists("Env/system.xml"))
            Dim ds As New DataSet()
            ' The file is read as Shift_Jis because the supplier names are Japanese.
            Using sr As New StreamReader("Env/system.xml", Text.Encoding.GetEncoding("Shift_Jis"))
                ds.ReadXml(sr)
            End Using
            Assert.Equal("アルフレッサ", ds.Tables(0).Rows(0)("Oroshi1"))
            Assert.True(ds.Tables(0).Columns.Contains("Oroshi20"))
            Assert.Equal({"アルフレッサ", "京葉東和"}, f.Oroshi.Items.Cast(Of String)().Take(2).ToArray())
        Finally
            ' CloseMain also clears the My.Forms instance, so the next test's MainForm() starts
            ' the program anew.
            CloseMain()
        End Try
    End Sub

    <Fact>
    Public Sub AutoUpdaterStartsWithForm1()
        Dim app As New Global.AutoUpdater.My.MyApplication()
        ' OnCreateMainForm and MainForm are not public, so both are reached by reflection.
        Invoke(app, "OnCreateMainForm")
        Assert.IsType(Of Global.AutoUpdater.Form1)(GetType(ApplicationServices.WindowsFormsApplicationBase).GetProperty("MainForm", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(app))
    End Sub

End Class
