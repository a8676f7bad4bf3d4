Module basFunctions

    Public Function ReplaceAnyCase(text As String, find As String, replacement As String) As String
        If text = "" Then Return ""
        ReplaceAnyCase = Replace(text, find, replacement, 1, -1, CompareMethod.Text)
    End Function

    Public Function Last_Char(s As String) As String
        Last_Char = Right(s, 1)
    End Function

    ' The n-th piece of text split by delimiter, counted from 1; "" when there is none.
    Public Function Get_Part(text As String, delimiter As String, n As Integer) As String
        Dim parts() As String = Split(text, delimiter)
        If n < 1 Or n > parts.Length Then Return ""
        Get_Part = parts(n - 1)
    End Function

    ' The name after the last "\" or "/" of a path.
    Public Function Filename_Only(path As String) As String
        Filename_Only = Mid(path, Math.Max(InStrRev(path, "\"), InStrRev(path, "/")) + 1)
    End Function

    ' The extension without its dot; "" when the name has none.
    Public Function GetFileExtension(name As String) As String
        GetFileExtension = Mid(IO.Path.GetExtension(name), 2)
    End Function

    ' Deletes the file if present. Errors are ignored: the caller checks whether it is gone.
    Public Sub KillAFile(path As String)
        On Error Resume Next
        If IO.File.Exists(path) Then IO.File.Delete(path)
    End Sub

    ' Writes the text to the file, at its end when Append is True, else in its place, as UTF-16
    ' when Unicode is True, else as UTF-8. On failure ErrInfo gets the reason.
    Public Function SaveTextToFile(strData As String, FullPath As String, Optional ByRef ErrInfo As String = "", Optional Append As Boolean = False, Optional Unicode As Boolean = False) As Boolean
        Try
            Using writer As New IO.StreamWriter(FullPath, Append, If(Unicode, Text.Encoding.Unicode, New Text.UTF8Encoding(False)))
                writer.Write(strData)
            End Using
            Return True
        Catch ex As Exception
            ErrInfo = ex.Message
            Return False
        End Try
    End Function

    ' The file's whole text; "" on failure, with the reason in ErrInfo.
    Public Function GetFileContents(FullPath As String, Optional ByRef ErrInfo As String = "") As String
        Try
            Return IO.File.ReadAllText(FullPath)
        Catch ex As Exception
            ErrInfo = ex.Message
            Return ""
        End Try
    End Function

    ' Per-user settings under the program's own key, kept between runs.
    Public Function RegLoad(key As String, defaultValue As String) As String
        RegLoad = GetSetting(APP_NAME, "Settings", key, defaultValue)
    End Function

    Public Sub RegSave(key As String, value As String)
        SaveSetting(APP_NAME, "Settings", key, value)
    End Sub

    ' Opens an address or folder with the desktop's opener: xdg-open on Unix.
    Public Sub OpenURL(target As String)
        If Environment.OSVersion.Platform = PlatformID.Unix Then
            Process.Start("xdg-open", """" & target & """")
        Else
            Process.Start(target)
        End If
    End Sub

End Module
