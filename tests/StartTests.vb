''' <summary>
''' Checks the window's first state in the trial and that the base directory and both word lists
''' return at the next start. Each start runs on its own UI thread through RunOnUiThread, so the
''' second start is a fresh window.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub StartLaysOutTheTrialWindow()
        RunOnUiThread(
            Sub()
                Dim f = StartMain()
                Assert.Equal("Export Directory Structure to Excel [Demo]", f.Text)
                Assert.Equal("Export Directory Structure to Excel", f.lblTITLE.Text)
                Assert.True(f.ORDERBUTTON.Visible)
                Assert.Equal({"Include Subdirectories", "Base Directory Only"}, f.DEPTH.Items.Cast(Of String)())
                ' The trial selects Base Directory Only even though Include Subdirectories is
                ' listed first.
                Assert.Equal("Base Directory Only", f.DEPTH.Text)
                Assert.Equal(3, f.OPTIONS1.Items.Count)
                Assert.Equal({".csv (Excel)", ".txt (Plain Text)"}, f.OUTPUTFORMAT.Items.Cast(Of String)())
                Assert.Equal(6, f.SHOWSIZE.Items.Count)
                ' Auto sizing is the default, and SIZEMAX starts at All, meaning no upper limit.
                Assert.Equal("Add File Sizes (Auto)", f.SHOWSIZE.Text)
                Assert.Equal("All", f.SIZEMAX.Text)
                ' RESULTS shows the ready status as its first item right after start.
                Assert.EndsWith(" - Ready to export.", CStr(f.RESULTS.Items(0)))
            End Sub)
    End Sub

    <Fact>
    Public Sub BaseDirectoryAndWordListsComeBackAtTheNextStart()
        Dim dir = NewFolder()
        RunOnUiThread(
            Sub()
                Dim f = StartMain(dir)
                Answer(AddressOf f.Button7.PerformClick, Typed("budget"))
                Answer(AddressOf f.Button10.PerformClick, Typed("draft"))
                ' This run ends with one export, and the directory typed in before it is what the
                ' next start shows.
                Answer(AddressOf f.Button3.PerformClick, SaveAs(Path.Combine(dir, "out.csv")))
            End Sub)
        ' keepLists keeps the two word-list files, which RunOnUiThread deletes otherwise.
        RunOnUiThread(
            Sub()
                ' No base directory is given, so tBASE is filled only from what the earlier run
                ' stored.
                Dim f = StartMain()
                Assert.Equal(dir, f.tBASE.Text)
                Assert.Equal({"budget"}, f.R.Items.Cast(Of String)())
                Assert.Equal({"draft"}, f.R2.Items.Cast(Of String)())
            End Sub, keepLists:=True)
    End Sub

End Class
