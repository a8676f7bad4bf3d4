''' <summary>
''' Drives the main window's smaller buttons as a user would and checks what each one changes: the
''' folder picker, the required and ignored word lists with their files, the mask reset and the
''' order button. Each test runs on its own UI thread from RunOnUiThread, and the dialogs a click
''' opens are answered in order by Answer.
''' </summary>
Public Class ControlsTests

    <Fact>
    Public Sub SelectPutsTheChosenFolderInTheBaseDirectoryBox()
        Dim dir = NewFolder()
        RunOnUiThread(
            Sub()
                Dim f = StartMain()
                f.FolderBrowserDialog1.SelectedPath = dir
                ' Button2 opens the folder dialog, and answering OK copies its SelectedPath into
                ' tBASE.
                Answer(AddressOf f.Button2.PerformClick, Click("OK"))
                Assert.Equal(dir, f.tBASE.Text)
            End Sub)
    End Sub

    <Fact>
    Public Sub WordListsAreEditedThroughTheButtonsAndSaved()
        RunOnUiThread(
            Sub()
                Dim f = StartMain()
                Answer(AddressOf f.Button7.PerformClick, Typed("budget"))
                Answer(AddressOf f.Button7.PerformClick, Typed("2026"))
                ' A word of spaces only is refused: the list asserted below holds just the two
                ' real words.
                Answer(AddressOf f.Button7.PerformClick, Typed("   "))
                Answer(AddressOf f.Button10.PerformClick, Typed("draft"))
                Assert.Equal({"budget", "2026"}, f.R.Items.Cast(Of String)())
                ' Each saved word is followed by the separator, the last one included, so an
                ' emptied list leaves an empty file.
                Assert.Equal("budget<<<###>>>2026<<<###>>>", File.ReadAllText(f.requiredWordsFile))
                Assert.Equal("draft<<<###>>>", File.ReadAllText(f.ignoredWordsFile))

                f.R.SelectedIndex = 0
                ' Button1 asks before removing. "No" keeps both items, and the prompt recorded in
                ' Messages ends with the selected word on its own line.
                Answer(AddressOf f.Button1.PerformClick, Click("No"))
                Assert.Equal(2, f.R.Items.Count)
                Answer(AddressOf f.Button1.PerformClick, Click("Yes"))
                Assert.Equal({"2026"}, f.R.Items.Cast(Of String)())
                Assert.Equal("2026<<<###>>>", File.ReadAllText(f.requiredWordsFile))
                Assert.EndsWith(vbCrLf & "budget", Messages(0))

                f.R2.SelectedIndex = 0
                Answer(AddressOf f.Button9.PerformClick, Click("Yes"))
                Assert.Equal(0, f.R2.Items.Count)
                Assert.Equal("", File.ReadAllText(f.ignoredWordsFile))
            End Sub)
    End Sub

    <Fact>
    Public Sub ResetPutsTheMaskBackToStar()
        RunOnUiThread(
            Sub()
                Dim f = StartMain()
                f.tMask.Text = "report"
                f.Button5.PerformClick()
                Assert.Equal("*", f.tMask.Text)
            End Sub)
    End Sub

    <Fact>
    Public Sub BuyItNowOpensTheOrderPage()
        RunOnUiThread(
            Sub()
                Dim f = StartMain()
                f.ORDERBUTTON.PerformClick()
                ' Opened waits for the stub opener to log one address.
                Assert.Equal({"http://www.northwindlabs.example/order/export-directory-structure-to-excel"}, Opened(1))
            End Sub)
    End Sub

End Class
