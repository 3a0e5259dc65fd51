Imports OrderCardMaker

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives the program's own forms from a test: the forms come from My.Forms as the program makes
''' them, and a modal dialog or message box is answered by a timer while it is shown.
''' </summary>
Friend Module Ui

    ''' <summary>
    ''' The output folder is the working folder, as the start command makes it. The test runner's
    ''' domain names its base folder without the trailing separator that a program's has, and
    ''' Module1 appends "Env" to it, so the separator is put back.
    ''' </summary>
    Friend Sub Prepare(Optional freshEnv As Boolean = True)
        Dim setup = CType(GetType(AppDomain).GetProperty("SetupInformationNoCopy", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(AppDomain.CurrentDomain), AppDomainSetup)
        setup.ApplicationBase = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c) & "/"
        Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory
        If freshEnv AndAlso Directory.Exists("Env") Then Directory.Delete("Env", True)
    End Sub

    Friend Function MainForm() As BarcordPrinter
        Dim f As BarcordPrinter = Global.OrderCardMaker.My.MyProject.Forms.BarcordPrinter
        If Not f.Visible Then f.Show()
        Application.DoEvents()
        Return f
    End Function

    ''' <summary>Closes the main form so that the next MainForm() starts the program anew.</summary>
    Friend Sub CloseMain()
        Dim f As BarcordPrinter = Global.OrderCardMaker.My.MyProject.Forms.BarcordPrinter
        f.Close()
        Global.OrderCardMaker.My.MyProject.Forms.BarcordPrinter = Nothing
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Runs trigger; while it runs, each form that opens (a dialog or a message box) is handed to
    ''' the next of the answers, in order. Returns the titles and texts of the forms answered.
    ''' </summary>
    Friend Function WithAnswers(trigger As Action, ParamArray answers As Action(Of Form)()) As List(Of String)
        Dim seen As New List(Of String)
        Dim known As New HashSet(Of Form)(Application.OpenForms.Cast(Of Form)())
        Dim nextAnswer As Integer = 0
        Dim timer As New Timer() With {.Interval = 50}
        AddHandler timer.Tick,
            Sub()
                For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                    If f.Visible AndAlso Not known.Contains(f) Then
                        known.Add(f)
                        seen.Add(f.Text & ": " & String.Join(" ", AllText(f)))
                        If nextAnswer < answers.Length Then
                            ' Answered from the message loop, not from this tick, so that a window
                            ' the answer opens is answered in its turn.
                            Dim answer = answers(nextAnswer), form = f
                            f.BeginInvoke(Sub() answer(form))
                            nextAnswer += 1
                        Else
                            f.Close()
                        End If
                    End If
                Next
            End Sub
        timer.Start()
        Try
            trigger()
            Dim until As DateTime = DateTime.Now.AddSeconds(3)
            While (nextAnswer < answers.Length OrElse Application.OpenForms.Cast(Of Form)().Any(Function(x) x.Visible AndAlso Not known.Contains(x))) AndAlso DateTime.Now < until
                Application.DoEvents()
                Threading.Thread.Sleep(20)
            End While
        Finally
            timer.Stop()
            timer.Dispose()
        End Try
        Return seen
    End Function

    ''' <summary>Closes a form, as its close button does.</summary>
    Friend ReadOnly Dismiss As Action(Of Form) = Sub(f) f.Close()

    Friend Function AllText(c As Control) As IEnumerable(Of String)
        Dim texts As New List(Of String)
        For Each child As Control In c.Controls
            If child.Text <> "" Then texts.Add(child.Text)
            texts.AddRange(AllText(child))
        Next
        ' Mono's message box paints its text itself and keeps it in a field.
        Dim field = c.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        If field IsNot Nothing Then texts.Add(CStr(field.GetValue(c)))
        Return texts
    End Function

    Friend Function Invoke(target As Object, name As String, ParamArray args As Object()) As Object
        Return target.GetType().GetMethod(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Static).Invoke(target, args)
    End Function

    ''' <summary>Answers a file dialog with a path, or an input box with a text, and presses its button.</summary>
    Friend Function Fill(text As String, button As String) As Action(Of Form)
        Return Sub(f)
                   Dim boxes = Descendants(f).Where(Function(c) TypeOf c Is TextBox OrElse (TypeOf c Is ComboBox AndAlso CType(c, ComboBox).DropDownStyle <> ComboBoxStyle.DropDownList AndAlso c.Text.Contains("."))).ToList()
                   boxes.Last().Text = text
                   Click(f, button)
               End Sub
    End Function

    Friend Sub Click(f As Form, buttonText As String)
        CType(Descendants(f).First(Function(c) TypeOf c Is Button AndAlso c.Text = buttonText), Button).PerformClick()
    End Sub

    Friend Function Descendants(c As Control) As IEnumerable(Of Control)
        Dim all As New List(Of Control)
        For Each child As Control In c.Controls
            all.Add(child)
            all.AddRange(Descendants(child))
        Next
        Return all
    End Function

    Private _masterMade As Boolean

    ''' <summary>
    ''' Builds y.mdb from the sample MEDIS master through Form5 (MDB作成), as the user does, once a
    ''' run unless asked again; returns the title and text of each window it answered.
    ''' </summary>
    Friend Function MakeSampleMaster(Optional again As Boolean = False, Optional era As String = "R07") As List(Of String)
        If _masterMade AndAlso Not again Then Return Nothing
        Dim f5 = Global.OrderCardMaker.My.MyProject.Forms.Form5
        f5.Show()
        Dim seen = WithAnswers(Sub() f5.Button1.PerformClick(), Fill(Path.GetFullPath("MEDIS_sample.csv"), "Open"), Fill(era, "OK"), Dismiss, Dismiss)
        f5.Close()
        _masterMade = True
        Return seen
    End Function

    ''' <summary>Searches from the main form as the 検索 button does.</summary>
    Friend Function Search(f As BarcordPrinter, text As String) As String()
        f.SerchText.Text = text
        f.Serch.PerformClick()
        Application.DoEvents()
        Return f.lstRecord.Items.Cast(Of String)().ToArray()
    End Function

    ''' <summary>Searches and chooses one of the drugs found, as a click in the list does.</summary>
    Friend Sub Choose(f As BarcordPrinter, text As String, Optional index As Integer = 0)
        Search(f, text)
        f.lstRecord.SelectedIndex = index
        Application.DoEvents()
    End Sub

    ''' <summary>One value from y.mdb or another database, read with SQLite itself (y.mdb is a SQLite file here).</summary>
    Friend Function Scalar(sql As String, Optional database As String = "y.mdb") As Object
        Using cn As New Mono.Data.Sqlite.SqliteConnection("Data Source=" & database)
            cn.Open()
            Return New Mono.Data.Sqlite.SqliteCommand(sql, cn).ExecuteScalar()
        End Using
    End Function

    ''' <summary>The text that a ToolTip shows now (Mono keeps it in its tip window).</summary>
    Friend Function TipText(tip As ToolTip) As String
        Dim field = GetType(ToolTip).GetFields(Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).First(Function(x) x.FieldType.Name = "ToolTipWindow")
        Return CType(field.GetValue(tip), Control).Text
    End Function

    ''' <summary>One setting of Env/system.xml, or Nothing where the file has no such column.</summary>
    Friend Function EnvValue(column As String) As String
        Dim ds As New DataSet()
        Using sr As New StreamReader("Env/system.xml", Text.Encoding.GetEncoding("Shift_Jis"))
            ds.ReadXml(sr)
        End Using
        Return If(ds.Tables(0).Columns.Contains(column), ds.Tables(0).Rows(0)(column).ToString(), Nothing)
    End Function

    Friend Function Field(target As Object, name As String) As Object
        Return target.GetType().GetField(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(target)
    End Function

End Module
