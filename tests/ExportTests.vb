''' <summary>
''' Exports a folder listing through Button3 and checks the written file line by line: the heading
''' block, the column titles, the file rows, size formats, filters, the trial limit on recursion,
''' cancelling and a missing base directory. Export, LinesOf and Rows turn a click into lines and
''' rows. Tests that clear IS_TRIAL_VERSION set it back in Finally, because it is shared by every
''' later test and tests run one at a time.
''' </summary>
Public Class ExportTests

    ' Clicks Export Structure, answers the save dialog with a new file, and returns its lines.
    Private Shared Function Export(f As Main) As String()
        ' A new folder for each call, so repeated exports in one test never read an earlier file.
        Dim out = Path.Combine(NewFolder(), "list.csv")
        Answer(AddressOf f.Button3.PerformClick, SaveAs(out))
        Return LinesOf(out)
    End Function

    Private Shared Function LinesOf(file As String) As String()
        ' Splitting with None keeps blank lines, so heading lines keep fixed positions and a
        ' trailing CRLF gives a last empty item.
        Return IO.File.ReadAllText(file).Split({vbCrLf}, StringSplitOptions.None)
    End Function

    ' The file rows of an export: the lines after the folder heading's blank line.
    Private Shared Function Rows(lines() As String) As String()
        ' The heading block asserted in the first test has seven lines: base directory, blank,
        ' titles, blank, folder, file count, blank.
        Return lines.Skip(7).Where(Function(l) l <> "").ToArray()
    End Function

    <Fact>
    Public Sub ExportToCsvWritesHeadingTitlesAndOneRowPerFile()
        Dim dir = NewFolder()
        Dim small = MakeFile(dir, "a.txt", 10)
        ' 1572864 is 1.5 × 1048576, so Auto sizing shows "1.5 MB", while 10 bytes stays "10 B".
        Dim large = MakeFile(dir, "b.dat", 1572864)
        Dim outDir = NewFolder()
        Dim out = Path.Combine(outDir, "list.csv")
        File.WriteAllText(out, "an older export")
        RunOnUiThread(
            Sub()
                Dim f = StartMain(dir)
                Answer(AddressOf f.Button3.PerformClick, SaveAs(out), Click("OK"))
                Dim lines = LinesOf(out)
                ' Folder paths end with "\" even where the platform separator is "/".
                Assert.Equal({"Base Directory: " & dir & "\", "", "Result, Filename, File Size, Extension, Last Modified, Created, ",
                              "", dir & "\", "2 total file(s)", ""}, lines.Take(7))
                Dim expected = {"a.txt, 10 B, txt, " & File.GetLastWriteTime(small) & ", " & File.GetCreationTime(small) & ", ",
                                "b.dat, 1.5 MB, dat, " & File.GetLastWriteTime(large) & ", " & File.GetCreationTime(large) & ", "}
                Dim found = Rows(lines)
                ' Row numbers run 1, 2 in order, but the file order is not fixed, so rows are
                ' compared after dropping the "1, " prefix and sorting.
                Assert.Equal({"1", "2"}, found.Select(Function(r) r.Split(","c)(0)))
                Assert.Equal(expected, found.Select(Function(r) r.Substring(3)).OrderBy(Function(r) r))
                Assert.EndsWith(" - Export complete!", CStr(f.RESULTS.Items(0)))
                ' With chkOpen left on, the output's folder is opened once, with a "/" appended.
                Assert.Equal({outDir & "/"}, Opened(1))

                ' A comma in a folder or file name is quoted, so each row keeps the title's columns.
                Dim odd = Directory.CreateDirectory(Path.Combine(NewFolder(), "x,y")).FullName
                Dim name = MakeFile(odd, "c,d.txt", 10)
                f.tBASE.Text = odd
                f.chkFullPath.Checked = True
                lines = Export(f)
                ' The heading and the folder line are quoted whole, because each contains a comma.
                Assert.Equal({"""Base Directory: " & odd & "\""", """" & odd & "\"""}, {lines(0), lines(4)})
                ' A quoted field follows its comma with no space. With chkFullPath on, the full
                ' file path fills the column after the extension.
                Assert.StartsWith("1,""c,d.txt"", 10 B, txt,""" & name & """, ", Rows(lines)(0))
            End Sub)
    End Sub

    <Fact>
    Public Sub ExportToTextIndentsEachFileRowWithATab()
        Dim dir = NewFolder()
        MakeFile(dir, "a.txt", 10)
        MakeFile(dir, "b.txt", 20)
        RunOnUiThread(
            Sub()
                Dim f = StartMain(dir)
                ' Index 1 is plain text: the save filter changes and each file row gets a leading
                ' tab.
                f.OUTPUTFORMAT.SelectedIndex = 1
                Dim lines = Export(f)
                Assert.Equal("Text Files|*.txt", f.SaveFileDialog1.Filter)
                Assert.Equal("Result, Filename, File Size, Extension, Last Modified, Created, ", lines(2))
                ' The first four characters are the tab, the row number, a comma and a space.
                Assert.Equal({vbTab & "1, ", vbTab & "2, "}, Rows(lines).Select(Function(r) r.Substring(0, 4)))
            End Sub)
    End Sub

    <Fact>
    Public Sub OptionsChooseFolderLinesOrFileRows()
        Dim dir = NewFolder()
        MakeFile(dir, "a.txt", 10)
        RunOnUiThread(
            Sub()
                Dim f = StartMain(dir)
                ' Index 1 writes folder lines only, five lines with no titles. Index 2 writes
                ' titles and rows without folder lines, also five: base, blank, titles, one row,
                ' trailing blank.
                f.OPTIONS1.SelectedIndex = 1
                Assert.Equal({"Base Directory: " & dir & "\", "", dir & "\", "1 total file(s)", ""}, Export(f))
                f.OPTIONS1.SelectedIndex = 2
                Dim lines = Export(f)
                Assert.Equal(5, lines.Length)
                Assert.StartsWith("Result, Filename, ", lines(2))
                Assert.StartsWith("1, a.txt, 10 B, ", lines(3))
            End Sub)
    End Sub

    <Fact>
    Public Sub SizeModesFormatTheSizeColumn()
        Dim dir = NewFolder()
        MakeFile(dir, "a.bin", 1234567)
        ' 1099511627776 is 1024^4 bytes.
        MakeFile(dir, "b.bin", 1099511627776)
        RunOnUiThread(
            Sub()
                Dim f = StartMain(dir)
                ' With every other column off, each row is just name and size, so rows compare
                ' whole.
                f.chkRow.Checked = False
                f.chkExtension.Checked = False
                f.chkModified.Checked = False
                f.chkCreated.Checked = False
                ' One row per SHOWSIZE index 0–5: Auto, bytes, KB, MB, GB, none. For a.bin,
                ' 1234567/1024 = 1205.63 KB, /1048576 = 1.18 MB and /1073741824 = 0.00 GB. Auto
                ' stops at GB, so b.bin shows "1024 GB".
                Dim expected = {
                    {"a.bin, 1.18 MB, ", "b.bin, 1024 GB, "},
                    {"a.bin, 1234567 bytes, ", "b.bin, 1099511627776 bytes, "},
                    {"a.bin, 1205.63 KB, ", "b.bin, 1073741824.00 KB, "},
                    {"a.bin, 1.18 MB, ", "b.bin, 1048576.00 MB, "},
                    {"a.bin, 0.00 GB, ", "b.bin, 1024.00 GB, "},
                    {"a.bin, ", "b.bin, "}}
                For mode = 0 To 5
                    f.SHOWSIZE.SelectedIndex = mode
                    Dim lines = Export(f)
                    ' Mode 5 also drops the File Size title.
                    Assert.Equal(If(mode = 5, "Filename, ", "Filename, File Size, "), lines(2))
                    Assert.Equal({expected(mode, 0), expected(mode, 1)}, Rows(lines).OrderBy(Function(r) r))
                Next
            End Sub)
    End Sub

    <Fact>
    Public Sub MaskSizeRangeHiddenAndWordsFilterTheFiles()
        Dim dir = NewFolder()
        MakeFile(dir, "report-2026.txt", 2048)
        MakeFile(dir, "report-old.txt", 2048)
        MakeFile(dir, "notes.txt", 2048)
        MakeFile(dir, "report-big.txt", 10240)
        MakeFile(dir, ".report-hidden.txt", 2048)
        RunOnUiThread(
            Sub()
                Dim f = StartMain(dir)
                f.chkRow.Checked = False
                ' chkRow is off, so a row's first comma field is the file name.
                Dim names = Function() Rows(Export(f)).Select(Function(r) r.Split(","c)(0)).OrderBy(Function(n) n).ToArray()

                ' The mask keeps names containing "report", which drops notes.txt. The range fits
                ' kilobytes: 2048 bytes is 2, inside 1–5, while 10240 is 10, outside. With
                ' chkHidden off, the dot-named file is left out.
                f.tMask.Text = "report"
                f.SIZEMIN.Text = "1"
                f.SIZEMAX.Text = "5"
                f.chkHidden.Checked = False
                Assert.Equal({"report-2026.txt", "report-old.txt"}, names())
                f.chkHidden.Checked = True
                Assert.Equal({".report-hidden.txt", "report-2026.txt", "report-old.txt"}, names())

                f.tMask.Text = "*"
                f.SIZEMIN.Text = "0"
                f.SIZEMAX.Text = "All"
                ' Required and ignored words match regardless of case. "REPORT" drops notes.txt,
                ' "Old" and "HIDDEN" drop two more, and report-big returns because SIZEMAX is All
                ' again.
                f.R.Items.Add("REPORT")
                f.R2.Items.Add("Old")
                f.R2.Items.Add("HIDDEN")
                Assert.Equal({"report-2026.txt", "report-big.txt"}, names())
            End Sub)
    End Sub

    <Fact>
    Public Sub TrialRefusesRecursionAndOffersTheOrderPage()
        Dim dir = NewFolder()
        MakeFile(dir, "a.txt", 10)
        MakeFile(Directory.CreateDirectory(Path.Combine(dir, "sub")).FullName, "b.txt", 10)
        RunOnUiThread(
            Sub()
                Dim f = StartMain(dir)
                f.chkOpen.Checked = False
                ' Index 0 asks for subfolders. In the trial, the click first shows an upgrade
                ' prompt, which is answered Yes before the save dialog, as the order of steps
                ' requires.
                f.DEPTH.SelectedIndex = 0
                Dim out = Path.Combine(NewFolder(), "list.csv")
                Answer(AddressOf f.Button3.PerformClick, Click("Yes"), SaveAs(out))
                Assert.StartsWith("Upgrade to enable recursive exporting", Messages(0))
                ' The trial puts DEPTH back to the base folder and exports that alone, so nothing
                ' from "sub" appears.
                Assert.Equal("Base Directory Only", f.DEPTH.Text)
                Dim text = File.ReadAllText(out)
                Assert.Contains("a.txt", text)
                Assert.DoesNotContain("sub", text)
                Assert.Equal({"http://www.northwindlabs.example/order/export-directory-structure-to-excel"}, Opened(1))
            End Sub)
    End Sub

    ' A folder tree for the full-version branch: a/one.txt, a/b/two.txt, c/three.txt and a
    ' recycle bin that is left out.
    Private Shared Function Tree() As String
        Dim dir = NewFolder()
        MakeFile(Directory.CreateDirectory(Path.Combine(dir, "a")).FullName, "one.txt", 10)
        MakeFile(Directory.CreateDirectory(Path.Combine(dir, "a", "b")).FullName, "two.txt", 10)
        MakeFile(Directory.CreateDirectory(Path.Combine(dir, "c")).FullName, "three.txt", 10)
        ' A folder with this name is skipped with all its files.
        MakeFile(Directory.CreateDirectory(Path.Combine(dir, "$RECYCLE.BIN")).FullName, "gone.txt", 10)
        Return dir
    End Function

    <Fact>
    Public Sub FullVersionListsEverySubfolderParentsFirst()
        Dim dir = Tree()
        MakeFile(dir, "zero.txt", 10)
        ' A folder the program cannot read: under MONO_IOMAP the backslash in its name is taken
        ' as a separator. Its heading gets no rows of another folder.
        Process.Start("mkdir", "'" & dir & "/d\e'").WaitForExit()
        RunOnUiThread(
            Sub()
                ' With the flag cleared, DEPTH starts at Include Subdirectories, as asserted
                ' below.
                IS_TRIAL_VERSION = False
                Try
                    Dim f = StartMain(dir)
                    Assert.Equal("Include Subdirectories", f.DEPTH.Text)
                    Dim lines = Export(f).ToList()
                    Dim a = lines.IndexOf(Path.Combine(dir, "a") & "\")
                    Dim b = lines.IndexOf(Path.Combine(dir, "a", "b") & "\")
                    Assert.InRange(a, 8, b - 1)
                    Assert.Contains(Path.Combine(dir, "c") & "\", lines)
                    ' Row lines are found by ".txt, ". The name is the second comma field because
                    ' the row number comes first.
                    Assert.Equal({"one.txt", "three.txt", "two.txt", "zero.txt"}, lines.Where(Function(l) l.Contains(".txt, ")).Select(Function(l) l.Split(","c)(1).Trim()).OrderBy(Function(n) n))
                    Assert.DoesNotContain(lines, Function(l) l.Contains("gone.txt") Or l.Contains("RECYCLE"))
                Finally
                    IS_TRIAL_VERSION = True
                End Try
            End Sub)
    End Sub

    <Fact>
    Public Sub CancelStopsTheExportAtTheNextFile()
        Dim dir = Tree()
        RunOnUiThread(
            Sub()
                IS_TRIAL_VERSION = False
                Try
                    Dim f = StartMain(dir)
                    ' The click waits in the message queue until the export lets the window work.
                    AddHandler f.Button4.EnabledChanged,
                        Sub()
                            ' Button4 becomes enabled when the export starts. The queued click
                            ' runs only when the export lets the window process messages, and the
                            ' export stops before writing any file row.
                            If f.Button4.Enabled Then f.BeginInvoke(New Action(AddressOf f.Button4.PerformClick))
                        End Sub
                    Dim lines = Export(f)
                    Assert.True(f.IS_CANCELED)
                    Assert.EndsWith(" - Directory export was canceled.", CStr(f.RESULTS.Items(0)))
                    Assert.DoesNotContain(f.RESULTS.Items.Cast(Of String)(), Function(l) l.EndsWith("Export complete!"))
                    Assert.DoesNotContain(lines, Function(l) l.Contains(".txt"))
                    ' After the cancel, Export can be clicked again and Cancel is disabled.
                    Assert.True(f.Button3.Enabled)
                    Assert.False(f.Button4.Enabled)
                    ' Nothing is opened after a cancel, so Opened waits its full five seconds and
                    ' returns no lines.
                    Assert.Empty(Opened(1))
                Finally
                    IS_TRIAL_VERSION = True
                End Try
            End Sub)
    End Sub

    <Fact>
    Public Sub MissingBaseDirectoryIsReportedAndANetworkPathIsKept()
        RunOnUiThread(
            Sub()
                Dim f = StartMain(Path.Combine(NewFolder(), "missing"))
                Answer(AddressOf f.Button3.PerformClick, Click("OK"))
                Assert.StartsWith("Base Directory not found!", Messages(0))
                ' After the missing-folder message, the status goes back to ready and no export is
                ' written.
                Assert.EndsWith(" - Ready to export.", CStr(f.RESULTS.Items(0)))

                ' A network path keeps its leading \\ (here \\tmp\x stands for //tmp/x, which is /tmp/x).
                f.tBASE.Text = "\" & NewFolder().Replace("/", "\")
                Assert.Equal("Base Directory: " & f.tBASE.Text & "\", Export(f)(0))
            End Sub)
    End Sub

End Class
