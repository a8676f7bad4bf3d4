<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Drives the program as a user does: each test runs on a UI thread of its own, so that
' My.Forms.Main is a fresh start of the program, and dialogs are answered from a WinForms Timer.
Friend Module UI

    ' What stubs/xdg-open recorded: the addresses the program asked the desktop to open. Each run
    ' has a new file, so an opener still running from the test before writes elsewhere.
    Friend OpenedLog As String
    ' The texts of the message boxes that came up, in order.
    Friend Messages As New List(Of String)

    ' Runs the body on a new UI thread; the word lists start empty unless keepLists is True.
    Friend Sub RunOnUiThread(body As Action, Optional keepLists As Boolean = False)
        Dim stubs = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs"))
        If Not Environment.GetEnvironmentVariable("PATH").StartsWith(stubs) Then
            Environment.SetEnvironmentVariable("PATH", stubs & ":" & Environment.GetEnvironmentVariable("PATH"))
        End If
        OpenedLog = Path.Combine(Path.GetTempPath(), "eds-opened-" & Guid.NewGuid().ToString("N") & ".txt")
        Environment.SetEnvironmentVariable("XDG_OPEN_LOG", OpenedLog)
        If Not keepLists Then
            File.Delete(Path.Combine(Application.StartupPath, "chkfile1.txt"))
            File.Delete(Path.Combine(Application.StartupPath, "chkfile2.txt"))
        End If
        Messages.Clear()
        Dim failure As Exception = Nothing
        Dim thread As New Threading.Thread(
            Sub()
                Try
                    body()
                Catch ex As Exception
                    failure = ex
                Finally
                    For Each f In Application.OpenForms.Cast(Of Form)().ToList()
                        f.Close()
                    Next
                End Try
            End Sub)
        thread.SetApartmentState(Threading.ApartmentState.STA)
        thread.Start()
        thread.Join()
        If failure IsNot Nothing Then Throw New Exception(failure.Message, failure)
    End Sub

    ' The program's main form, shown as the program shows it (Main_Load runs), with the base
    ' directory typed in when one is given.
    Friend Function StartMain(Optional baseDir As String = Nothing) As Main
        Dim f = Export_Directory_Structure.My.MyProject.Forms.Main
        f.Show()
        If baseDir IsNot Nothing Then f.tBASE.Text = baseDir
        Return f
    End Function

    ' Runs the action, answering the dialogs it opens with the steps, in order.
    Friend Sub Answer(action As Action, ParamArray steps() As Action(Of Form))
        Dim pending As New Queue(Of Action(Of Form))(steps)
        Dim failure As Exception = Nothing
        Dim last As Form = Nothing
        Dim timer As New Timer() With {.Interval = 100}
        AddHandler timer.Tick,
            Sub()
                Dim dialog = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Visible AndAlso Not TypeOf f Is Main)
                If dialog Is Nothing OrElse dialog Is last Then
                    last = dialog
                    Return
                End If
                last = dialog
                Dim field = dialog.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                If field IsNot Nothing Then Messages.Add(CStr(field.GetValue(dialog)))
                Dim answer = If(pending.Count = 0, Sub(d) Throw New Exception("Unexpected dialog: " & d.Text), pending.Dequeue())
                ' Answered after the tick, so that a dialog the answer opens gets ticks too.
                dialog.BeginInvoke(New Action(
                    Sub()
                        Try
                            answer(dialog)
                        Catch ex As Exception
                            failure = ex
                            dialog.DialogResult = DialogResult.Cancel
                        End Try
                    End Sub))
            End Sub
        timer.Start()
        Try
            action()
        Finally
            timer.Dispose()
        End Try
        If failure IsNot Nothing Then Throw New Exception(failure.Message, failure)
        Assert.True(pending.Count = 0, pending.Count & " dialog(s) never came up")
    End Sub

    ' Clicks the dialog's button that has this caption (message boxes, the folder dialog).
    Friend Function Click(caption As String) As Action(Of Form)
        Return Sub(dialog) ButtonOf(dialog, caption).PerformClick()
    End Function

    ' Types the text into an InputBox and presses OK.
    Friend Function Typed(text As String) As Action(Of Form)
        Return Sub(dialog)
                   dialog.Controls.OfType(Of TextBox)().Single().Text = text
                   ButtonOf(dialog, "OK").PerformClick()
               End Sub
    End Function

    ' Types the path as the file name in the save dialog and presses Save.
    Friend Function SaveAs(path As String) As Action(Of Form)
        Return Sub(dialog)
                   dialog.Controls.OfType(Of ComboBox)().Single(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = path
                   ButtonOf(dialog, "Save").PerformClick()
               End Sub
    End Function

    Private Function ButtonOf(dialog As Form, caption As String) As Button
        Return dialog.Controls.OfType(Of Button)().Single(Function(b) b.Text = caption)
    End Function

    ' The addresses recorded by stubs/xdg-open, waiting up to five seconds for the expected count.
    Friend Function Opened(expected As Integer) As String()
        Dim lines() As String = {}
        For tries = 1 To 50
            If File.Exists(OpenedLog) Then lines = File.ReadAllLines(OpenedLog)
            If lines.Length >= expected Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Return lines
    End Function

    ' A new empty folder under the temp folder.
    Friend Function NewFolder() As String
        Dim dir = Path.Combine(Path.GetTempPath(), "eds-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    Friend Function MakeFile(dir As String, name As String, size As Long) As String
        Dim p = Path.Combine(dir, name)
        Using s = File.Create(p)
            s.SetLength(size)
        End Using
        Return p
    End Function

End Module
