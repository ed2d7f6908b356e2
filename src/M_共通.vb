Imports System.IO
Imports System.Text
Module M_共通
    Public log1 As String = "" 'ログ(新しい行が先頭)
    Public log1_dummy As String = "" '最後に表示したログ
    Public log_size As Integer = 10000 'ログとして保持・表示する文字数
    Private log1_lock As New Object

    Public Sub log1write(ByVal s As String)
        ' HTTP server threads write here too, so the log is updated under a lock.
        SyncLock log1_lock
            ' Newest entries go first, each prefixed with a timestamp such as "2016/05/01 21:00:00
            ' ".
            log1 = Now.ToString("yyyy/MM/dd HH:mm:ss") & " " & s & vbCrLf & log1
        End SyncLock
    End Sub

    Public Function trim8(ByVal s As String) As String
        If s Is Nothing Then Return ""
        ' Besides ASCII space, tab, CR and LF, this also trims the full-width space. Nothing gives
        ' "", so results can be compared without a null check.
        Return s.Trim(New Char() {" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf, "　"c})
    End Function

    ''' <summary>
    ''' Unix seconds of a date taken as Japan time, so 1970/01/01 09:00 gives 0.
    ''' </summary>
    Public Function time2unix(ByVal d As Date) As Integer
        ' 2016/05/01 21:00 gives 1462104000, and 1970/01/01 00:00 gives -32400. The Long that
        ' DateDiff returns is narrowed to Integer.
        Return DateDiff(DateInterval.Second, CDate("1970/01/01 09:00"), d)
    End Function

    Public Sub F_set_ppath4program()
        ' Relative paths such as "image\0.bmp" then resolve against the program's folder, whatever
        ' folder it was started from.
        Directory.SetCurrentDirectory(Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location))
    End Sub

    Public Function file_exist(ByVal fn As String) As Integer
        ' The name is tried as given and again with backslashes turned into the platform
        ' separator, so "image\0.bmp" is also found where the separator is "/".
        If File.Exists(fn) Or File.Exists(fn.Replace("\", Path.DirectorySeparatorChar)) Then Return 1
        Return 0
    End Function

    Public Function file2line(ByVal fn As String, ByVal enc As String) As String()
        ' A missing file gives Nothing, not an exception, so callers must check the result before
        ' use. enc is an encoding name such as "shift_jis".
        If file_exist(fn) = 0 Then Return Nothing
        Return File.ReadAllLines(fn.Replace("\", Path.DirectorySeparatorChar), Encoding.GetEncoding(enc))
    End Function

    ''' <summary>
    ''' mode 1 replaces the file; any other mode appends to it.
    ''' </summary>
    Public Sub str2file(ByVal fn As String, ByVal s As String, ByVal enc As String, ByVal mode As Integer)
        Try
            ' The append flag is mode <> 1, and StreamWriter creates a missing file in either
            ' mode. Any failure is logged, not thrown.
            Using sw As New StreamWriter(fn, mode <> 1, Encoding.GetEncoding(enc))
                sw.Write(s)
            End Using
        Catch ex As Exception
            log1write("【エラー】" & fn & "の書き込みに失敗しました。" & ex.Message)
        End Try
    End Sub

    Public Function instr_pickup_para(ByVal s As String, ByVal f As String, ByVal t As String, ByVal st As Integer) As String
        Return Instr_pickup(s, f, t, st, Integer.MaxValue)
    End Function

    ''' <summary>
    ''' The text between the first f at or after st (and at or before limit) and the next t; "" when
    ''' either is missing.
    ''' </summary>
    Public Function Instr_pickup(ByVal s As String, ByVal f As String, ByVal t As String, ByVal st As Integer, ByVal limit As Integer) As String
        ' An empty s also returns "", since any st is then out of range.
        If s Is Nothing OrElse st < 0 OrElse st >= s.Length Then Return ""
        Dim i As Integer = s.IndexOf(f, st)
        ' limit bounds where f starts, not where the result ends.
        If i < 0 Or i > limit Then Return ""
        i += f.Length
        Dim j As Integer = s.IndexOf(t, i)
        If j < 0 Then Return ""
        ' With f "id=""stime"">" and t "</span>", the text "<span id=""stime"">2016/05/04</span>"
        ' gives "2016/05/04".
        Return s.Substring(i, j - i)
    End Function

    Public Function count_str(ByVal s As String, ByVal word As String) As Integer
        Dim n As Integer = 0
        ' Matches do not overlap: count_str("aaa", "aa") is 1.
        Dim i As Integer = s.IndexOf(word)
        While i >= 0
            n += 1
            i = s.IndexOf(word, i + word.Length)
        End While
        Return n
    End Function

    Public Function ReadAllTexts(ByVal fn As String) As String
        Return File.ReadAllText(fn, Encoding.GetEncoding(HTML_IN_CHARACTER_CODE))
    End Function

    Public Function ReadAllBytes(ByVal fn As String) As Byte()
        Return File.ReadAllBytes(fn)
    End Function

    Public Function GetExtensionFromURL(ByVal url As String) As String
        ' The query is cut off first; otherwise "a.gif?v=1.2" would give ".2" instead of ".gif".
        If url.IndexOf("?") >= 0 Then url = url.Substring(0, url.IndexOf("?"))
        Return Path.GetExtension(url)
    End Function

    Public Function F_cut_lastyen(ByVal s As String) As String
        ' Only one trailing backslash is removed: "C:\a\\" becomes "C:\a\".
        If s.EndsWith("\") Then Return s.Substring(0, s.Length - 1)
        Return s
    End Function
End Module
