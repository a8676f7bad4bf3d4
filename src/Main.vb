' Runs a Windows form that exports a listing of a chosen folder, and optionally its subfolders, to
' a CSV or text file. Two word lists are kept in list boxes, one of words a file name must contain
' and one of words that exclude it; each is saved to a text file beside the program after every
' change and reloaded at start. The export handler reads the form's choices and writes a header.
' It then walks the base folder and, when allowed, the folder list from getAllFolders, passing
' each file through size, hidden, required and ignored checks before BuildEntry formats its row.
' Shared fields carry the size unit, row counter and cancel flag between the handler and the
' row-building functions, and Say logs progress while pumping window messages so the cancel button
' can be clicked mid-export.
Imports System.IO

Public Class Main
    Public TOTAL_RESULTS As Integer = 0
    ''' <summary>
    ''' Text file beside the program that stores the R list as items each followed by the
    ''' "&lt;&lt;&lt;###&gt;&gt;&gt;" separator; the ignored-words file below uses the same layout
    ''' for R2.
    ''' </summary>
    Public requiredWordsFile As String = Application.StartupPath & "\chkfile1.txt"
    Public ignoredWordsFile As String = Application.StartupPath & "\chkfile2.txt"
    ''' <summary>
    ''' Row counter shared with BuildEntry, which raises it on every call; the export resets it to 0
    ''' after writing the title row so the first file is numbered 1.
    ''' </summary>
    Public ROW_NUMBER As Integer = 0
    ''' <summary>
    ''' Size unit read by GetSize and by BuildEntry's title row; the export overwrites it from the
    ''' size combo before any row is built, and "0" means sizes are left out.
    ''' </summary>
    Public SIZEMODE As String = "kb"
    ''' <summary>
    ''' Set by the cancel button and cleared when an export starts. The file loops and getAllFolders
    ''' check it, and the click can be handled during an export because Say and getAllFolders call
    ''' DoEvents.
    ''' </summary>
    Public IS_CANCELED As Boolean = False
    Private Sub Main_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        On Error Resume Next
        Call INIT_OBRILIN()

        DEPTH.Items.Add("Include Subdirectories")
        DEPTH.Items.Add("Base Directory Only")
        DEPTH.SelectedIndex = 0
        ' Trial builds start on base directory only; the export handler also enforces this if the
        ' user picks subdirectories.
        If IS_TRIAL_VERSION Then
            DEPTH.SelectedIndex = 1
        End If

        OPTIONS1.Items.Add("Include Both Folders and Files")
        OPTIONS1.Items.Add("Include Folders Only")
        OPTIONS1.Items.Add("Include Files Only")
        OPTIONS1.SelectedIndex = 0

        OUTPUTFORMAT.Items.Add(".csv (Excel)")
        OUTPUTFORMAT.Items.Add(".txt (Plain Text)")

        OUTPUTFORMAT.SelectedIndex = 0

        SHOWSIZE.Items.Add("Add File Sizes (Auto)")
        SHOWSIZE.Items.Add("Add File Sizes as Bytes")
        SHOWSIZE.Items.Add("Add File Sizes as KB")
        SHOWSIZE.Items.Add("Add File Sizes as MB")
        SHOWSIZE.Items.Add("Add File Sizes as GB")
        SHOWSIZE.Items.Add("Do Not Include File Sizes")
        SHOWSIZE.SelectedIndex = 0

        ' Each size limit combo starts with one entry: a minimum of 0 and a maximum of "All",
        ' which the export treats as no upper limit. Values typed in are read as kilobytes.
        SIZEMIN.Items.Add(0)
        SIZEMAX.Items.Add("All")
        SIZEMIN.SelectedIndex = 0
        SIZEMAX.SelectedIndex = 0

        Call Say("Ready to export.")

        ' The last base folder, stored by the export handler under "basedir", is restored here,
        ' with a default path when none was saved.
        tBASE.Text = RegLoad("basedir", "C:\my files\")
        LoadRequiredWords()
        LoadIgnoredWords()
    End Sub

    Private Sub lblURL_Click(sender As System.Object, e As System.EventArgs) Handles lblURL.Click
        Call OPEN_ORDERING_URL()
    End Sub

    Private Sub ORDERBUTTON_Click(sender As System.Object, e As System.EventArgs) Handles ORDERBUTTON.Click
        Call OPEN_ORDERING_URL()
    End Sub

    ''' <summary>
    ''' Adds a timestamped line to the top of the log list, so the newest message is first. Once the
    ''' list exceeds 1000 lines the item at index 1000, the oldest, is dropped, keeping the list at
    ''' 1000. DoEvents lets the form repaint and handle clicks, including cancel, while a long
    ''' export calls this.
    ''' </summary>
    Public Sub Say(s As String)
        On Error Resume Next
        Dim MAX_ROWS As Integer
        RESULTS.Items.Insert(0, TimeOfDay.ToLongTimeString & " - " & s)
        MAX_ROWS = 1000
        If RESULTS.Items.Count > MAX_ROWS Then
            RESULTS.Items.RemoveAt(MAX_ROWS)
        End If
        Application.DoEvents()
    End Sub

    Private Sub RESULTS_DoubleClick(sender As Object, e As System.EventArgs) Handles RESULTS.DoubleClick
        ' Double-clicking the log runs Button1's handler, which offers to remove the word selected
        ' in the required list R.
        Button1.PerformClick()

    End Sub

    Private Sub RESULTS_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles RESULTS.SelectedIndexChanged

    End Sub

    Private Sub chkRecursive_CheckedChanged(sender As System.Object, e As System.EventArgs)

    End Sub

    Private Sub chkRecursive_ClientSizeChanged(sender As System.Object, e As System.EventArgs)

    End Sub

    Private Sub HScrollBar1_Scroll(sender As System.Object, e As System.Windows.Forms.ScrollEventArgs)

    End Sub

    Private Sub Button1_Click_1(sender As System.Object, e As System.EventArgs)

    End Sub

    Private Sub Button2_Click(sender As System.Object, e As System.EventArgs) Handles Button2.Click
        On Error Resume Next
        Dim s As String
        ' A cancelled dialog leaves the base path as it was.
        If FolderBrowserDialog1.ShowDialog() = DialogResult.OK Then
            s = FolderBrowserDialog1.SelectedPath

            tBASE.Text = s
        End If

    End Sub

    Private Sub Button7_Click(sender As System.Object, e As System.EventArgs) Handles Button7.Click
        On Error Resume Next
        Dim s As String
        ' Blank or whitespace-only input is ignored; otherwise the word is added and the whole
        ' list is rewritten to disk at once.
        s = Trim(InputBox("Only add files and folders that contain:"))
        If s = "" Then Return
        R.Items.Add(s)
        Call SaveRequiredWords()
    End Sub

    Private Sub Button10_Click(sender As System.Object, e As System.EventArgs) Handles Button10.Click
        On Error Resume Next
        Dim s As String
        s = Trim(InputBox("Ignore files and folders that contain:"))
        If s = "" Then Return
        R2.Items.Add(s)
        Call SaveIgnoredWords()
    End Sub


    Private Sub Button1_Click(sender As System.Object, e As System.EventArgs) Handles Button1.Click
        Call DeleteSelectedRequiredWord()
    End Sub

    Private Sub Button9_Click(sender As System.Object, e As System.EventArgs) Handles Button9.Click
        Call DeleteSelectedIgnoredWord()
    End Sub

    ''' <summary>
    ''' Removes the selected required word after a Yes/No prompt and rewrites the file. If Get_Part
    ''' returns nothing for the current text the method returns without asking. The file is saved
    ''' whether or not the user confirmed, so on No it is rewritten with the same items.
    ''' </summary>
    Sub DeleteSelectedRequiredWord()
        On Error Resume Next
        Dim s As String
        s = Trim(Get_Part(R.Text, "<>", 1))
        If s = "" Then Return
        If MsgBox("Would you like to remove this item?" & vbCrLf & vbCrLf & s, vbYesNo + vbInformation, "Remove") = vbYes Then
            R.Items.RemoveAt(R.SelectedIndex)
        End If

        Call SaveRequiredWords()
    End Sub

    ''' <summary>
    ''' Same steps as DeleteSelectedRequiredWord, applied to the ignored list R2 and its file.
    ''' </summary>
    Sub DeleteSelectedIgnoredWord()
        On Error Resume Next
        Dim s As String
        s = Trim(Get_Part(R2.Text, "<>", 1))
        If s = "" Then Return
        If MsgBox("Would you like to remove this item?" & vbCrLf & vbCrLf & s, vbYesNo + vbInformation, "Remove") = vbYes Then
            R2.Items.RemoveAt(R2.SelectedIndex)
        End If

        Call SaveIgnoredWords()
    End Sub

    ''' <summary>
    ''' Puts the separator after every item, so "abc" and "def" are stored as
    ''' "abc&lt;&lt;&lt;###&gt;&gt;&gt;def&lt;&lt;&lt;###&gt;&gt;&gt;"; an empty list writes an
    ''' empty file, which LoadRequiredWords reads back as no items.
    ''' </summary>
    Sub SaveRequiredWords()
        On Error Resume Next
        Dim i As Integer, s As String
        s = ""
        If R.Items.Count <> 0 Then
            For i = 0 To R.Items.Count - 1
                s = s & R.Items(i).ToString + "<<<###>>>"
            Next i
        End If
        SaveTextToFile(s, requiredWordsFile, "", False, False)
    End Sub

    Sub LoadRequiredWords()
        On Error Resume Next
        Dim fi As String
        Dim filecontents As String
        Dim array1() As String
        Dim reccount As Integer
        Dim crrec As String
        fi = requiredWordsFile
        ' A missing file leaves R unchanged.
        If File.Exists(fi) = False Then Exit Sub
        filecontents = GetFileContents(fi, "")
        crrec = ""
        ' Splitting the example above gives "abc", "def" and a trailing empty string; the length
        ' check drops that empty piece and any empty ones between separators.
        array1 = Split(filecontents, "<<<###>>>")
        For reccount = 0 To UBound(array1)
            crrec = array1(reccount)
            If Len(crrec) > 0 Then
                R.Items.Add(crrec)
            End If
        Next
    End Sub

    Sub SaveIgnoredWords()
        On Error Resume Next
        Dim i As Integer, s As String
        s = ""
        If R2.Items.Count <> 0 Then
            For i = 0 To R2.Items.Count - 1
                s = s & R2.Items(i).ToString + "<<<###>>>"
            Next i
        End If
        SaveTextToFile(s, ignoredWordsFile, "", False, False)
    End Sub

    ''' <summary>
    ''' Mirror of LoadRequiredWords for R2 and the ignored-words file.
    ''' </summary>
    Sub LoadIgnoredWords()
        On Error Resume Next
        Dim fi As String
        Dim filecontents As String
        Dim array1() As String
        Dim reccount As Integer
        Dim crrec As String
        fi = ignoredWordsFile
        If File.Exists(fi) = False Then Exit Sub
        filecontents = GetFileContents(fi, "")
        crrec = ""
        array1 = Split(filecontents, "<<<###>>>")
        For reccount = 0 To UBound(array1)
            crrec = array1(reccount)
            If Len(crrec) > 0 Then
                R2.Items.Add(crrec)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Joins the required words into one string separated by "&lt;&amp;#", with no separator after
    ''' the last: "a" and "b" give "a&lt;&amp;#b", and an empty list gives "". The export lowercases
    ''' this and splits it back into a list.
    ''' </summary>
    Function REQUIRED_STRING() As String
        On Error Resume Next
        REQUIRED_STRING = ""
        If R.Items.Count < 1 Then Exit Function
        Dim i As Integer, s As String
        s = ""
        For i = 0 To R.Items.Count - 1
            s = s + R.Items(i).ToString
            If i < (R.Items.Count - 1) Then s = s + "<&#"
        Next
        REQUIRED_STRING = s
    End Function

    ''' <summary>
    ''' Same join for the ignored list R2.
    ''' </summary>
    Function IGNORED_STRING() As String
        On Error Resume Next
        IGNORED_STRING = ""
        If R2.Items.Count < 1 Then Exit Function
        Dim i As Integer, s As String
        s = ""
        For i = 0 To R2.Items.Count - 1
            s = s + R2.Items(i).ToString
            If i < (R2.Items.Count - 1) Then s = s + "<&#"
        Next
        IGNORED_STRING = s
    End Function

    ''' <summary>
    ''' The Delete key in either word list runs the same confirm-and-remove path as the buttons.
    ''' </summary>
    Private Sub R_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles R.KeyDown
        If e.KeyCode = Keys.Delete Then
            Call DeleteSelectedRequiredWord()
        End If
    End Sub

    Private Sub R2_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles R2.KeyDown
        If e.KeyCode = Keys.Delete Then
            Call DeleteSelectedIgnoredWord()
        End If
    End Sub

    Private Sub Button3_Click(sender As System.Object, e As System.EventArgs) Handles Button3.Click
        On Error Resume Next
        ' The flag is cleared first so a cancel from an earlier export does not stop this one at
        ' its first file.
        IS_CANCELED = False
        Dim BASEDIR As String, dd As DirectoryInfo, ff() As FileInfo, dra As FileInfo
        dra = Nothing
        Dim F As String
        BASEDIR = ""
        BASEDIR = tBASE.Text
        ' A trailing backslash is added and doubles after the first character are collapsed. Both
        ' "C:\data" and "C:\data\" end up as "C:\data\", and "\\server\share" keeps its leading "\\".
        BASEDIR = BASEDIR & "\"
        BASEDIR = Mid(BASEDIR, 1, 1) & ReplaceAnyCase(Mid(BASEDIR, 2), "\\", "\")
        If Directory.Exists(BASEDIR) = False Then
            MsgBox("Base Directory not found!" & vbCrLf & vbCrLf & BASEDIR, MsgBoxStyle.Critical, "Error")
            Exit Sub
        End If


        Dim INCLUDESUBS As Boolean = True
        ' Depth, file/folder choice, size unit and output type are all read by searching the combo
        ' text for key phrases, so the item captions must keep those phrases.
        If InStr(LCase(DEPTH.Text), " only") > 0 Then
            INCLUDESUBS = False
        End If
        If INCLUDESUBS = True Then
            ' In a trial build a recursive request shows an upgrade offer, then both the combo and
            ' INCLUDESUBS are forced to base-only, so the export still runs at one level.
            If IS_TRIAL_VERSION = True Then
                If MsgBox("Upgrade to enable recursive exporting (with all subdirectories).", MsgBoxStyle.Information + MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    Call OPEN_ORDERING_URL()
                End If
                DEPTH.SelectedIndex = 1 '(force base directory exports only with limited version)
                INCLUDESUBS = False
            End If
        End If

        Dim INCLUDE_FILES As Boolean = True
        Dim INCLUDE_FOLDERS As Boolean = True
        ' Both flags start True for "Include Both Folders and Files"; "folders only" clears files
        ' and "files only" clears folders.
        If InStr(LCase(OPTIONS1.Text), "folders only") > 0 Then
            INCLUDE_FILES = False
        End If
        If InStr(LCase(OPTIONS1.Text), "files only") > 0 Then
            INCLUDE_FOLDERS = False
        End If

        ' Checks run in order and a later match wins. "(Auto)" matches none and stays "auto", and
        ' "Do Not Include File Sizes" hits "not " and becomes "0".
        SIZEMODE = "auto"
        If InStr(LCase(SHOWSIZE.Text), " bytes") <> 0 Then SIZEMODE = "bytes"
        If InStr(LCase(SHOWSIZE.Text), " kb") <> 0 Then SIZEMODE = "kb"
        If InStr(LCase(SHOWSIZE.Text), " mb") <> 0 Then SIZEMODE = "mb"
        If InStr(LCase(SHOWSIZE.Text), " gb") <> 0 Then SIZEMODE = "gb"
        If InStr(LCase(SHOWSIZE.Text), "not ") <> 0 Then SIZEMODE = "0"

        Dim OUTPUTTYPE As String
        OUTPUTTYPE = "csv"
        ' The output type defaults to csv and follows whichever extension appears in the combo
        ' text; the save dialog filter is then set to match.
        If InStr(LCase(OUTPUTFORMAT.Text), ".csv") <> 0 Then OUTPUTTYPE = "csv"
        If InStr(LCase(OUTPUTFORMAT.Text), ".txt") <> 0 Then OUTPUTTYPE = "txt"
        If InStr(LCase(OUTPUTFORMAT.Text), ".xml") <> 0 Then OUTPUTTYPE = "xml"
        If InStr(LCase(OUTPUTFORMAT.Text), ".html") <> 0 Then OUTPUTTYPE = "html"

        Select Case OUTPUTTYPE
            Case "csv"
                SaveFileDialog1.Filter = "CSV Files|*.csv"
            Case "txt"
                SaveFileDialog1.Filter = "Text Files|*.txt"
            Case "xml"
                SaveFileDialog1.Filter = "XML Files|*.xml"
            Case "html"
                SaveFileDialog1.Filter = "HTML Files|*.html"
        End Select

        ' The mask is wrapped in asterisks when they are missing, so ".pdf" searches for "*.pdf*"
        ' and matches any name containing it.
        Dim masks As String = Trim(tMask.Text)
        If Last_Char(masks) <> "*" Then masks = masks & "*"
        If Mid(masks, 1, 1) <> "*" Then masks = "*" & masks

        If SaveFileDialog1.ShowDialog = DialogResult.OK Then

        Else
            Exit Sub
        End If

        F = SaveFileDialog1.FileName
        Dim entry As String = ""

        ' Any existing target file is deleted first because every later write appends. If it still
        ' exists afterwards, for example when another program holds it open, the export stops
        ' before writing.
        Call KillAFile(F)
        Application.DoEvents()
        If File.Exists(F) = True Then
            MsgBox("Unable to overwrite file:" & vbCrLf & vbCrLf & F & vbCrLf & vbCrLf & "It might still be open.", MsgBoxStyle.Critical)
            Exit Sub
        End If
        ' The first write, with append off, starts the file with the base folder line and a blank
        ' line; the title row follows only when file rows will be written. BuildEntry gets no file
        ' and an empty type there, so neither format block runs and only the title text is
        ' returned.
        Call SaveTextToFile(CsvField("Base Directory: " & BASEDIR, OUTPUTTYPE) & vbCrLf & vbCrLf, F, "", False, False)
        If INCLUDE_FILES = True Then
            Call SaveTextToFile(BuildEntry(Nothing, "", True), F, "", True, False)
        End If

        Call Say("Starting structure generation...")
        Call Say("Base Directory: " & BASEDIR)
        Button3.Enabled = False
        Button4.Enabled = True

        RegSave("basedir", tBASE.Text)

        Dim ALLOW As Boolean, ALLOW2 As Boolean
        Dim MATCH_RESULTS As Integer
        ' Reset after the title row, whose BuildEntry call also raised the counter, so file rows
        ' are numbered from 1.
        ROW_NUMBER = 0
        Dim M As String
        M = ""
        ALLOW = False
        ALLOW2 = False
        Dim result_string, ignored_string As String
        Dim r_list(), ignored_list() As String
        Dim chkp As Integer

        ' Both lists are lowercased to match against lowercased file names, making the word checks
        ' case-insensitive.
        result_string = LCase(REQUIRED_STRING)
        ignored_string = LCase(Me.IGNORED_STRING)
        If Len(result_string) > 1 Then ALLOW = True
        If Len(ignored_string) > 1 Then ALLOW2 = True
        r_list = Split(result_string, "<&#")
        ignored_list = Split(ignored_string, "<&#")
        '(2) check range of file size
        Dim MIN As Double, MAX As Double
        MIN = 0
        MAX = 1000000000000000000
        ' Limits are entered in kilobytes and compared in bytes: a minimum of 10 becomes 10,240. A
        ' blank or non-numeric maximum gives 0 through Val, which is then treated as no limit, as
        ' "All" is.
        MIN = Val(SIZEMIN.Text) * 1024
        If LCase(SIZEMAX.Text) = "all" Then
        Else
            MAX = Val(SIZEMAX.Text) * 1024
        End If
        If MAX = 0 Then MAX = 1000000000000000000

        '(1) match masks 
        '(2) convert to bytes

        dd = New DirectoryInfo(BASEDIR)
        ' GetFiles applies the mask to the base folder only; subfolders are listed separately
        ' below.
        ff = dd.GetFiles(masks)
        ' INCLUDE_FOLDERS stays True unless "Include Files Only" is chosen. While True, each
        ' folder gets its path and count lines.
        If INCLUDE_FOLDERS = True Then
            ' Blank lines around the folder heading appear only when file rows follow, separating
            ' each folder's block.
            If INCLUDE_FILES = True Then
                Call SaveTextToFile(vbCrLf, F, "", True, False)
            End If
            Call SaveTextToFile(CsvField(BASEDIR, OUTPUTTYPE) & vbCrLf, F, "", True, False)
            If chkFileCounts.Checked = True Then
                ' The count is of every file the mask matched, before the size, hidden and word
                ' filters run.
                Call SaveTextToFile(CsvField(FormatNumber(ff.Count, 0) & " total file(s)", OUTPUTTYPE) & vbCrLf, F, "", True, False)
            End If
            If INCLUDE_FILES = True Then
                Call SaveTextToFile(vbCrLf, F, "", True, False)
            End If
        End If
        ' INCLUDE_FILES is False only when "Include Folders Only" is chosen. In that case
        ' file rows are skipped and only folder lines are written.
        If INCLUDE_FILES = False Then GoTo SCAN_SUBS
        ' A file is written only if it is within the size limits, passes the hidden check,
        ' contains every required word and none of the ignored words. Example: with required
        ' "report" and ignored "draft", "Report_2.csv" is kept and "report_draft.csv" is skipped.
        For Each dra In ff
            '(1) check file size range
            If dra.Length > MAX Then GoTo nxt44
            If dra.Length < MIN Then GoTo nxt44
            '(2) check hidden file status
            If IsPrintableFile(dra) = False Then GoTo nxt44
            ' Cancel is checked once per file that passes the size and hidden checks; it jumps
            ' past the completion message and the folder opening.
            If IS_CANCELED = True Then
                Call Say("Directory export was canceled.")
                GoTo endz
            End If

            '(3) match masks
            If ALLOW = True Then
                For chkp = 0 To UBound(r_list)
                    M = Trim(r_list(chkp))
                    If M <> "" Then
                        MATCH_RESULTS = InStr(LCase(dra.Name), M)
                        If MATCH_RESULTS = 0 Then GoTo nxt44
                    End If
                Next
            End If
            If ALLOW2 = True Then
                For chkp = 0 To UBound(ignored_list)
                    M = Trim(ignored_list(chkp))
                    If M <> "" Then
                        MATCH_RESULTS = InStr(LCase(dra.Name), M)
                        If MATCH_RESULTS > 0 Then GoTo nxt44
                    End If
                Next
            End If
            entry = BuildEntry(dra, OUTPUTTYPE, False)
            Call SaveTextToFile(entry, F, "", True, False)
nxt44:
        Next

SCAN_SUBS:

        ' Without subdirectories the export ends after the base folder.
        If INCLUDESUBS = False Then GoTo complete

        Call Say("Please wait while directories are detected...")
        Call Say("This may take a while for large structures or for complete drives...")
        ' All folder paths below the base are collected before any is written, so the log shows
        ' nothing new until the walk finishes.
        Dim dirs() As String = getAllFolders(BASEDIR)
        Dim q As String = ""
        For jj As Integer = 0 To UBound(dirs)
            q = Trim(dirs(jj))
            ' Recycle-bin paths are skipped here as well as in getAllFolders.
            If InStr(LCase(q), "recycle.bin") > 0 Then GoTo nxt11
            Call Say("Building: " & q)
            If q <> "" Then
                q = q + "\"
                ' Each path gets the same trailing backslash and doubled-backslash clean-up as the
                ' base folder.
                q = Mid(q, 1, 1) & ReplaceAnyCase(Mid(q, 2), "\\", "\")
                dd = New DirectoryInfo(q)
                ' Emptied first, so a folder that cannot be read lists no files of the folder before.
                ff = {}
                ff = dd.GetFiles(masks)
                If INCLUDE_FOLDERS = True Then
                    If INCLUDE_FILES = True Then
                        Call SaveTextToFile(vbCrLf, F, "", True, False)
                    End If
                    Call SaveTextToFile(CsvField(q, OUTPUTTYPE) & vbCrLf, F, "", True, False)
                    If chkFileCounts.Checked = True Then
                        Call SaveTextToFile(CsvField(FormatNumber(ff.Count, 0) & " total file(s)", OUTPUTTYPE) & vbCrLf, F, "", True, False)
                    End If
                    If INCLUDE_FILES = True Then
                        Call SaveTextToFile(vbCrLf, F, "", True, False)
                    End If
                End If
                If INCLUDE_FILES = False Then GoTo nxt11
                ' Same filters as the base-folder loop, applied to each file in this subfolder.
                For Each dra In ff
                    '(1) check file size range
                    If dra.Length > MAX Then GoTo nxt22
                    If dra.Length < MIN Then GoTo nxt22
                    '(2) check hidden file status
                    If IsPrintableFile(dra) = False Then GoTo nxt22
                    If IS_CANCELED = True Then
                        Call Say("Directory export was canceled.")
                        GoTo endz
                    End If
                    '(3) match masks
                    If ALLOW = True Then
                        For chkp = 0 To UBound(r_list)
                            M = Trim(r_list(chkp))
                            If M <> "" Then
                                MATCH_RESULTS = InStr(LCase(dra.Name), M)
                                If MATCH_RESULTS = 0 Then GoTo nxt22
                            End If
                        Next
                    End If
                    If ALLOW2 = True Then
                        For chkp = 0 To UBound(ignored_list)
                            M = Trim(ignored_list(chkp))
                            If M <> "" Then
                                MATCH_RESULTS = InStr(LCase(dra.Name), M)
                                If MATCH_RESULTS > 0 Then GoTo nxt22
                            End If
                        Next
                    End If
                    entry = BuildEntry(dra, OUTPUTTYPE, False)
                    Call SaveTextToFile(entry, F, "", True, False)
nxt22:
                Next
            End If
nxt11:
        Next

complete:
        Call Say("Export complete!")

' Both completion and cancel land here, re-enabling the start button and disabling cancel.
endz:
        Button3.Enabled = True
        Button4.Enabled = False

        ' A canceled export skips opening the destination folder.
        If IS_CANCELED = True Then GoTo nothingmore

        '(1) open destination window after export
        If chkOpen.Checked = True Then
            Call OpenURL(ReplaceAnyCase(F, Filename_Only(F), ""))
        End If

nothingmore:

    End Sub

    ''' <summary>
    ''' Builds one output row ending in a line break. With titlesOnly it returns the column names
    ''' for the ticked boxes, in the order the data rows use. For "txt" the fields are joined with
    ''' ", " as they are; for "csv" the name, extension and path go through CsvField. Each call
    ''' raises ROW_NUMBER, and every field, the last included, is followed by ", ".
    ''' </summary>
    Function BuildEntry(dra As FileInfo, outputType As String, titlesOnly As Boolean) As String
        Dim result As String
        result = ""
        outputType = LCase(outputType)
        ROW_NUMBER = ROW_NUMBER + 1


        If titlesOnly = True Then
            If chkRow.Checked = True Then result = result & "Result, "
            result = result & "Filename, "
            If SIZEMODE <> "0" Then result = result & "File Size, "
            If chkExtension.Checked = True Then result = result & "Extension, "
            If chkFullPath.Checked = True Then result = result & "Full Path, "
            If chkModified.Checked = True Then result = result & "Last Modified, "
            If chkCreated.Checked = True Then result = result & "Created, "
        End If

        If outputType = "txt" Then
            ' Indent replaces the row with a single tab before the fields, so each file line
            ' starts one tab in.
            If chkIndent.Checked = True Then
                result = vbTab
            End If
            If chkRow.Checked = True Then result = result & ROW_NUMBER & ", "
            result = result & dra.Name & ", "
            ' GetSize supplies its own ", " separator, or nothing at all when sizes are turned
            ' off.
            result = result & GetSize(dra)
            If chkExtension.Checked = True Then result = result & GetFileExtension(dra.Name) & ", "
            If chkFullPath.Checked = True Then result = result & dra.FullName & ", "
            If chkModified.Checked = True Then result = result & dra.LastWriteTime & ", "
            If chkCreated.Checked = True Then result = result & dra.CreationTime & ", "
        End If


        If outputType = "csv" Then
            If chkRow.Checked = True Then result = result & ROW_NUMBER & ", "
            ' CsvField receives the row built so far and trims its trailing space when it quotes
            ' the name. Example: row "3, " and name a,b.txt give 3,"a,b.txt" and then ", ".
            result = CsvField(dra.Name, outputType, result) & ", "
            result = result & GetSize(dra)
            If chkExtension.Checked = True Then result = CsvField(GetFileExtension(dra.Name), outputType, result) & ", "
            If chkFullPath.Checked = True Then result = CsvField(dra.FullName, outputType, result) & ", "
            If chkModified.Checked = True Then result = result & dra.LastWriteTime & ", "
            If chkCreated.Checked = True Then result = result & dra.CreationTime & ", "
        End If

        result = result & vbCrLf
        BuildEntry = result
    End Function

    ' In a CSV export, a field holding a comma or a quote is put in quotes, with its quotes
    ' doubled, so that it stays one column. Added to a row, the quote follows the comma with no
    ' space between, as CSV readers need.
    Function CsvField(field As String, outputType As String, Optional row As String = "") As String
        ' In txt output, or for a field with no comma or quote, the row and field are simply
        ' joined; otherwise the value say "hi" becomes "say ""hi""".
        If outputType <> "csv" Or (InStr(field, ",") = 0 And InStr(field, """") = 0) Then Return row & field
        Return RTrim(row) & """" & Replace(field, """", """""") & """"
    End Function

    ''' <summary>
    ''' Returns every folder below the given one, depth first: each folder comes directly before all
    ''' of its own subfolders, so a base listing A (which holds A1) and then B gives A, A\A1, B.
    ''' Folders whose path contains "recycle.bin" are left out along with everything under them. The
    ''' array grows by one slot per path, and a set IS_CANCELED makes it return early with what it
    ''' has gathered.
    ''' </summary>
    Public Function getAllFolders(directory As String) As String()
        On Error Resume Next

        Dim dir As DirectoryInfo = New DirectoryInfo(directory)
        Dim directories As String() = New String(-1) {}

        Dim d As DirectoryInfo
        Dim dd As String
        For Each d In dir.GetDirectories
            If InStr(LCase(d.FullName), "recycle.bin") > 0 Then GoTo nxt44
            ' DoEvents keeps the form responsive during a long walk and lets a cancel click set
            ' IS_CANCELED.
            Application.DoEvents()
            Array.Resize(directories, directories.Length + 1)
            directories(directories.Length - 1) = d.FullName
            For Each dd In getAllFolders(d.FullName)  ' Retrieve all subfolders for the subfolder.
                Array.Resize(directories, directories.Length + 1)
                directories(directories.Length - 1) = dd
                If IS_CANCELED = True Then
                    Return directories
                End If
            Next dd
nxt44:
        Next d

        Return directories
    End Function


    ''' <summary>
    ''' Formats the file length in the unit set by SIZEMODE and adds the ", " field separator. "0"
    ''' returns nothing, matching the title row that leaves out "File Size"; any unknown mode falls
    ''' back to KB.
    ''' </summary>
    Function GetSize(dra As FileInfo) As String
        Dim L As Double
        Dim result As String
        L = dra.Length
        result = ""
        Select Case SIZEMODE
            Case "auto"
                ' The auto format uses no grouping separator, so it skips the comma stripping
                ' below.
                Return AutoFormatSize(L) & ", "
            Case "bytes"
                result = FormatNumber(L, 0) & " bytes"
            Case "kb"
                result = FormatNumber(L / 1024, 2) & " KB"
            Case "mb"
                result = FormatNumber(L / 1024 / 1024, 2) & " MB"
            Case "gb"
                result = FormatNumber(L / 1024 / 1024 / 1024, 2) & " GB"
            Case "0"
                Return ""
            Case Else
                result = FormatNumber(L / 1024, 2) & " KB"
        End Select


        ' Thousands separators are stripped so the size stays one CSV column: with comma grouping,
        ' 1,572,864 bytes in KB prints "1,536.00 KB" and becomes "1536.00 KB".
        result = ReplaceAnyCase(result, ",", "")

        Return result & ", "
    End Function

    Function AutoFormatSize(bytelength As Double) As String
        Dim orderIndex As Int32
        Const K As Integer = 1024
        Dim orders As String() = New String(3) {"B", "KB", "MB", "GB"}
        Dim result As String

        orderIndex = 0
        ' orderIndex rises only while the value is at least 1024 and a larger unit is left: the
        ' unit list stops at GB, so 1 TB is "1024 GB". Example: 1,572,864 bytes becomes 1536 KB,
        ' then 1.5 MB, printed as "1.5 MB" by the "0.##" format.
        Do While bytelength >= K AndAlso orderIndex < orders.Length - 1
            orderIndex += 1
            bytelength /= K
        Loop
        result = String.Format("{0:0.##} {1}", bytelength, orders(orderIndex))
        Return result
    End Function

    ''' <summary>
    ''' Hidden files are rejected unless the hidden box is ticked, in which case every file passes.
    ''' </summary>
    Function IsPrintableFile(dra As FileInfo) As Boolean
        Dim ax As FileAttributes
        ax = dra.Attributes
        If chkHidden.Checked = True Then GoTo noset
        If (ax And FileAttributes.Hidden) > 0 Then Return False
noset:
        Return True
    End Function

    Private Sub Button5_Click(sender As System.Object, e As System.EventArgs) Handles Button5.Click
        ' Resets the mask to match every name.
        tMask.Text = "*"
    End Sub

    ''' <summary>
    ''' Only sets the flag; the export stops at its next check of it.
    ''' </summary>
    Private Sub Button4_Click(sender As System.Object, e As System.EventArgs) Handles Button4.Click
        IS_CANCELED = True
    End Sub
End Class
