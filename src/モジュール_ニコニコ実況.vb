''' <summary>
''' Loads a tab-separated channel table from ch_sid.txt into jk_list, which sid2jk uses to turn a
''' service ID into a "jk" channel name. F_get_nicoj_comment runs an external ruby command through
''' the command interpreter to fetch comment XML for a time range, and caches the last result and
''' its parameters in the temp_ fields. F_get_ArecX6_nicoComment drives the sequence for the player:
''' fetch, then Nico2JSON, then F_make_bunpuBar. It checks IEplayer_URL between steps so results are
''' dropped if the player changed. ch_sid_load must run before sid2jk can find anything.
''' </summary>
Module モジュール_ニコニコ実況
    ''' <summary>
    ''' One row of ch_sid.txt: columns 0 to 4 in order, with sid parsed as hex or decimal and
    ''' jigyousha stored in full-width form.
    ''' </summary>
    Structure sidstructure
        Dim jkid As Integer
        Dim nid As Integer
        Dim sid As Integer
        Dim chiiki As String
        Dim jigyousha As String

        ''' <summary>
        ''' Matches only on jigyousha, by comparing it with obj converted to a string; an empty or
        ''' Nothing argument gives False, because VB string comparison treats Nothing as "".
        ''' </summary>
        Public Overrides Function Equals(obj As Object) As Boolean
            Dim st As String = obj
            If st = "" Then Return False '組み合わせ調査せず
            If jigyousha = st Then
                Return True '一致　一致があっても他にある可能性がある
            End If
            Return False '不一致
        End Function
    End Structure

    ''' <summary>
    ''' Filled by ch_sid_load with the index equal to the file's line index, so skipped lines leave
    ''' default entries (jkid 0, sid 0).
    ''' </summary>
    Public jk_list() As sidstructure

    ''' <summary>
    ''' Returns "jk" plus jkid for the first entry whose sid matches, e.g. jkid 1 gives "jk1". It
    ''' returns "" when there is no match or jkid is not positive. A Nothing jk_list makes
    ''' Array.FindIndex throw, which is caught and also gives "".
    ''' </summary>
    Public Function sid2jk(sid As Integer, chspace As Integer) As String
        Dim jk As String = ""
        Try
            Dim ii As Integer = Array.FindIndex(jk_list, Function(c) c.sid = sid)
            If ii >= 0 Then
                Dim jki As Integer = jk_list(ii).jkid
                ' Stops a default gap entry from producing "jk0" when sid 0 is looked up.
                If jki > 0 Then
                    jk = "jk" & jki.ToString
                End If
            End If
        Catch ex As Exception
        End Try
        Return jk
    End Function

    Public Sub ch_sid_load()
        Dim i As Integer
        ' With no file, jk_list is left as it was.
        If file_exist("ch_sid.txt") = 0 Then
            log1write("【警告】ch_sid.txtが見つかりません。")
            Exit Sub
        End If
        Try
            Dim iline() As String = file2line("ch_sid.txt", "shift_jis")
            If iline Is Nothing = False Then
                For i = 0 To iline.Length - 1
                    ' Text after ';' and then after '#' is dropped before splitting, so
                    ' commented-out trailing columns do not count toward the five required.
                    If iline(i).IndexOf(";") >= 0 Then iline(i) = iline(i).Substring(0, iline(i).IndexOf(";"))
                    If iline(i).IndexOf("#") >= 0 Then iline(i) = iline(i).Substring(0, iline(i).IndexOf("#"))
                    Dim fld() As String = iline(i).Split(vbTab)
                    If fld Is Nothing = False Then
                        If fld.Length >= 5 Then
                            ' The array is grown to the current line index, so gaps from short
                            ' lines stay as zeroed entries; columns past the fifth are ignored.
                            ReDim Preserve jk_list(i)
                            jk_list(i).jkid = Val(trim8(fld(0)))
                            jk_list(i).nid = Val(trim8(fld(1)))
                            jk_list(i).sid = h16_10(trim8(fld(2)))
                            jk_list(i).chiiki = trim8(fld(3))
                            ' Converted to full-width so Equals compares full-width forms.
                            jk_list(i).jigyousha = StrConv(trim8(fld(4)), VbStrConv.Wide)
                        End If
                    End If
                Next
                ' Logged even when no line had five columns.
                log1write("ch_sid.txtからニコニコ実況変換用データを読み込みました")
            End If
        Catch ex As Exception
            ' Rows stored before the failure remain in jk_list.
            log1write("【警告】ch_sid.txtの読み込みに失敗しました。")
        End Try
    End Sub

    ''' <summary>
    ''' A string starting with lowercase "0x" is parsed as hex, e.g. "0x400" gives 1024, and an
    ''' invalid hex string gives -1. Anything else goes through Val, so "1024" gives 1024 and
    ''' "0X400" gives 0.
    ''' </summary>
    Public Function h16_10(s As String) As Integer
        Dim n As Integer = 0
        s = trim8(s)
        If s.IndexOf("0x") = 0 Then
            Try
                If s.Length > 0 Then n = Convert.ToInt32(s, 16) Else n = -1
            Catch ex As Exception
                n = -1
            End Try
        Else
            n = Val(trim8(s))
        End If
        Return n
    End Function

    ''' <summary>
    ''' Parameters, result and in-progress state of the last call, shared by every caller of
    ''' F_get_nicoj_comment.
    ''' </summary>
    Dim temp_jk_channel As String = ""
    Dim temp_startt As Date = "1970/01/01 09:00"   '常に日本時間とする
    Dim temp_endt As Date = "1970/01/01 09:00"
    Dim temp_opt As String = ""
    Dim temp_margin_prev As Integer = 0
    Dim temp_margin_after As Integer = 0
    Dim temp_comments As String = ""
    ''' <summary>
    ''' Set to 1 while the external command runs; temp_working_utime records its start for the
    ''' 900-second window.
    ''' </summary>
    Dim temp_working As Integer = 0
    Dim temp_working_utime As Integer = 0

    ''' <summary>
    ''' A repeat call with identical parameters returns the cached XML if it holds at least one
    ''' "&lt;chat". If a same-parameter run began under 900 seconds ago and is still flagged, it
    ''' returns "working". Otherwise it runs the command and returns its output from "&lt;?xml"
    ''' onward, or "" if launching failed.
    ''' </summary>
    Public Function F_get_nicoj_comment(jk_channel As String, startt As Date, endt As Date, opt As String, margin_prev As Integer, margin_after As Integer) As String
        Dim u_now As Integer = time2unix(Now)
        If jk_channel = temp_jk_channel And startt = temp_startt And endt = temp_endt And opt = temp_opt And margin_prev = temp_margin_prev And margin_after = temp_margin_after Then
            If count_str(temp_comments, "<chat") > 0 Then
                log1write("前回と同条件なのでキャッシュからコメントを返します")
                Return temp_comments
            End If
            ' Example: a run started at unix 1000 blocks until 1899 and is retried from 1900. The
            ' window also lets a run that left temp_working at 1 be retried.
            If temp_working = 1 And (u_now - temp_working_utime) < 900 Then  '考慮
                log1write("現在同条件の作業が進行中です。少々お待ちください")
                Return "working" '考慮
            End If
        End If
        ' Parameters are stored before the run so an overlapping identical call sees the working
        ' flag.
        temp_jk_channel = jk_channel
        temp_startt = startt
        temp_endt = endt
        temp_opt = opt
        temp_margin_prev = margin_prev
        temp_margin_after = margin_after
        temp_working = 1
        temp_working_utime = u_now
        temp_comments = "" '前回の結果を今回の条件のキャッシュとして返さない

        Dim outp As String = ""
        Dim p As New System.Diagnostics.ProcessStartInfo
        ' Fourteen digits, year to second, with no separators.
        Dim s_time As String = startt.ToString("yyyyMMddHHmmss")
        Dim e_time As String = endt.ToString("yyyyMMddHHmmss")

        ' Runs through the command interpreter with /c so ruby_cmd is parsed as a command line and
        ' the shell exits afterwards.
        p.FileName = System.Environment.GetEnvironmentVariable("ComSpec")
        p.RedirectStandardInput = False
        ' Only standard output is captured; standard error does not become part of the result.
        p.RedirectStandardOutput = True
        p.UseShellExecute = False
        p.CreateNoWindow = True

        Dim rpath As String = Reflection.Assembly.GetExecutingAssembly().Location
        Dim ldx As Integer
        If rpath.Length > 0 Then
            ' rpath keeps the trailing separator so relative names can be appended directly.
            ldx = rpath.LastIndexOf(System.IO.Path.DirectorySeparatorChar)
            ' With no separator in the path, rpath becomes empty and relative names stay relative.
            If ldx >= 0 Then
                rpath = rpath.Substring(0, ldx + 1)
            Else
                rpath = ""
            End If
        End If

        Dim working_dir As String = ""
        ' When r_cmd3 is set, the working folder comes from r_cmd2 resolved against rpath; if it
        ' cannot be made current, rpath is used instead.
        If r_cmd3.Length > 0 Then   'iniに書かれた場合 rubyコマンドをパースする
            working_dir = F_cut_lastyen(F_create_working_dir(r_cmd2, rpath))
            Try
                System.IO.Directory.SetCurrentDirectory(working_dir)
                p.WorkingDirectory = working_dir
            Catch ex As Exception
                System.IO.Directory.SetCurrentDirectory(rpath)  'カレントフォルダを設定
                p.WorkingDirectory = rpath    '作業フォルダを設定
            End Try
            ' Quotes each of r_cmd1 and r_cmd3 that contains a space, e.g. "a b\ruby.exe" and
            ' "jk.rb" give "\"a b\ruby.exe\" jk.rb".
            If (r_cmd1.IndexOf(" ") >= 0 And r_cmd3.IndexOf(" ") >= 0) Then
                ruby_cmd = Chr(34) & r_cmd1 & Chr(34) & " " & Chr(34) & r_cmd3 & Chr(34)
            ElseIf r_cmd1.IndexOf(" ") >= 0 Then
                ruby_cmd = Chr(34) & r_cmd1 & Chr(34) & " " & r_cmd3
            ElseIf r_cmd3.IndexOf(" ") >= 0 Then
                ruby_cmd = r_cmd1 & " " & Chr(34) & r_cmd3 & Chr(34)
            Else
                ruby_cmd = r_cmd1 & " " & r_cmd3
            End If
        Else
            If ruby_cmd.Length > 0 Then
                System.IO.Directory.SetCurrentDirectory(rpath)  'カレントフォルダを設定
                p.WorkingDirectory = F_cut_lastyen(rpath)    '作業フォルダを設定
            Else
                log1write("iniに記載されたrubyコマンドを確認してください")
                MsgBox("iniに記載されたrubyコマンドを確認してください[A]")
            End If
        End If
        ' Non-empty r_current and r_working override the folders chosen above.
        If r_current.Length > 0 Then System.IO.Directory.SetCurrentDirectory(r_current)
        If r_working.Length > 0 Then p.WorkingDirectory = r_working

        ' Argument order is command, channel, start, end, option; -s and -e are added only for
        ' non-zero margins.
        p.Arguments = "/c " & ruby_cmd & " " & F_strip_shell_chars(jk_channel) & " " & s_time & " " & e_time & " " & F_strip_shell_chars(opt)
        If margin_prev <> 0 Then p.Arguments &= " -s " & margin_prev
        If margin_after <> 0 Then p.Arguments &= " -e " & margin_after
        p.StandardOutputEncoding = System.Text.Encoding.UTF8
        Try
            log1write("　作業フォルダ　　=" & p.WorkingDirectory)
            log1write("　カレントフォルダ=" & System.IO.Directory.GetCurrentDirectory)
            log1write("　実行コマンド　　=" & p.Arguments)
        Catch ex As Exception
        End Try

        Try
            Dim proc As System.Diagnostics.Process
            proc = System.Diagnostics.Process.Start(p)
            ' Output is read to the end before waiting, so a child that fills the pipe buffer
            ' cannot block on a wait that never returns.
            outp = proc.StandardOutput.ReadToEnd()
            proc.WaitForExit()
            proc.Dispose()
        Catch ex As Exception
            log1write("iniに記載されたrubyコマンドを確認してください[B]")
            MsgBox("iniに記載されたrubyコマンドを確認してください[B]")
        End Try
        ' Drops any text the script prints before the XML declaration; output without a
        ' declaration is kept whole.
        If outp.IndexOf("<?xml") >= 0 Then outp = outp.Substring(outp.IndexOf("<?xml"))
        ' Output without "<chat" is still stored, but the cache check above will not reuse it, so
        ' the next identical call runs again.
        temp_comments = outp
        temp_working = 0

        Return outp
    End Function

    'コマンドラインで特別な意味を持つ文字を取り除く
    Private Function F_strip_shell_chars(s As String) As String
        If s Is Nothing Then Return ""
        ' Removes characters the command interpreter treats as operators or line breaks, e.g.
        ' "jk1&x" becomes "jk1x".
        For Each ch As String In New String() {"&", "|", "<", ">", "^", vbCr, vbLf}
            s = s.Replace(ch, "")
        Next
        Return s
    End Function

    ''' <summary>
    ''' A value containing ":\" or "\\" is used as is. Any other value is appended to ppath, which
    ''' already ends in a separator, e.g. "ruby" with "D:\app\" gives "D:\app\ruby".
    ''' </summary>
    Public Function F_create_working_dir(r_cmd2 As String, ppath As String) As String
        Dim wd As String = ""
        If r_cmd2.IndexOf(":\") >= 0 Or r_cmd2.IndexOf("\\") >= 0 Then     '絶対パス
            wd = r_cmd2
        Else        'パス省略時はC:\ruby\rubyw.exeであっても、この実行フォルダ基準に作業フォルダが決定される
            wd = ppath & r_cmd2
        End If
        Return wd
    End Function

    Public Sub F_get_ArecX6_nicoComment()
        ' Snapshot of the URL so results can be discarded if the player switches during the
        ' blocking fetch.
        Dim IEp As String = IEplayer_URL
        ' Status values here: 1 fetching, 0 nothing, 12 fetched, 2 conversion failed, 22
        ' converted.
        If IEplayer_jknum.Length > 0 And IEplayer_stime > CDate("1980/01/01") And IEplayer_duration > 0 Then
            IEplayer_nicoStatus = 1     'コメントデータ取得中
            log1write("ニコニコ実況コメントを取得しています")
            ' Example: a 1800-second duration requests comments up to 1860 seconds after the
            ' start.
            Dim en As Date = DateAdd(DateInterval.Second, IEplayer_duration + 60, IEplayer_stime)  '60秒 の余裕
            Dim k As String = F_get_nicoj_comment(IEplayer_jknum, IEplayer_stime, en, "", 0, 0)  '60秒のマージン有り
            If IEplayer_URL = IEp Then  'プレーヤーURLが変更されていないことを確認
                IEplayer_nicoComment = k
                IEplayer_nicoCount = count_str(IEplayer_nicoComment, "<chat")
                ' Status stays 1 so a later call can try again once the other run finishes.
                If k = "working" Then
                    IEplayer_nicoStatus = 1
                    Exit Sub
                End If
                If IEplayer_nicoCount = 0 Then
                    log1write("ニコニコ実況コメントがありませんでした")
                    IEplayer_nicoComment = ""
                    IEplayer_nicoStatus = 0
                    Exit Sub
                End If
                log1write("ニコニコ実況コメントの取得が完了しました。" & IEplayer_nicoCount.ToString & "件")
                IEplayer_nicoStatus = 12    '実況コメント取得完了
                log1write("ニコニコ実況コメントをJSONに変換しています")
                Dim j As String = Nico2JSON(IEplayer_nicoComment)
                If IEplayer_URL = IEp Then  'プレーヤーURLが変更されていないことを確認
                    IEPlayer_nicoJSON = j
                    ' A result under 15 characters counts as failed and is replaced by a fixed
                    ' placeholder JSON.
                    If IEPlayer_nicoJSON.Length < 15 Then
                        log1write("ニコニコ実況コメントのJSONへの変換に失敗しました")
                        IEPlayer_nicoJSON = "{""2145884400"":[""JSON変換失敗""]}"
                        IEplayer_nicoStatus = 2
                        comment_bunpu_count = 0
                        Exit Sub
                    End If
                    log1write("ニコニコ実況コメントのJSONへの変換が完了しました")
                    IEplayer_nicoStatus = 22    'JSON変換完了
                    '実況コメントの分布バーを作成
                    F_make_bunpuBar()
                Else
                    'プレーヤーURLが変更されたので、処理を終了
                    log1write("プレーヤーURLが変更されたようです。コメント取得を中断しました")
                End If
            Else
                'プレーヤーURLが変更されたので、処理を終了
                log1write("プレーヤーURLが変更されたようです。コメント取得を中断しました")
            End If
        Else
            log1write("ニコニコ実況コメントに必要なパラメーターが不足しています")
            IEplayer_nicoStatus = 0
        End If
    End Sub

    ''' <summary>
    ''' Splits the XML on CRLF and converts each line's date attribute into seconds after the player
    ''' start. Lines with the same date are grouped into one array, e.g.
    ''' {"100":["a","b"],"101":["c"]}. It also adds to the per-minute counts in comment_bunpu
    ''' without resetting them.
    ''' </summary>
    Public Function Nico2JSON(ByRef html As String) As String
        Dim json As String = ""     '分布解析用に基本フォーマット変換直後のjsonも返す
        Dim i As Integer = 0

        '開始秒を取得
        Dim stime As Integer = time2unix(IEplayer_stime)
        Dim unt As String = ""
        ' Input of 20 characters or fewer yields "".
        If html.Length > 20 Then
            Dim line() As String = Split(html, vbCrLf)
            ' One slot per line; accepted comments fill slots in order and the rest stay Nothing.
            Dim j As String() = New String(line.Length - 1) {}  '時刻=で揃った
            Dim j_idx As Integer = 0
            Dim temp As String = ""
            For i = 0 To line.Length - 1
                Dim t As String = Instr_pickup(line(i), "date=""", """", 0, Integer.MaxValue)
                ' A line with no date gives Val("") = 0, so u equals minus the start time and is
                ' negative, and the line is skipped.
                Dim u As Integer = Val(t) - stime
                Dim c As String = Instr_pickup(line(i), """>", "</chat>", 0, Integer.MaxValue)
                'twylite形式分布バー
                Dim v As Integer
                ' Example: u = 125 gives minute 2. Minutes 600 and up are counted in
                ' comment_bunpu_count but not stored in the array.
                If IEplayer_duration > 0 And u >= 0 Then
                    v = Int(u / 60)
                    If v < 600 Then comment_bunpu(v) += 1
                    comment_bunpu_count += 1
                End If

                If u >= 0 And c.Length > 0 Then
                    ' When the date changes, the previous group is closed with "]," and a new key
                    ' is opened; the first group has nothing to close.
                    If t <> unt Then    '時刻がずれた時
                        j(j_idx) += temp
                        unt = t
                        j(j_idx) &= """" & u.ToString & """:["
                        temp = "],"
                    End If
                    ' Backslashes are escaped first so the backslashes added for quotes and
                    ' slashes are not doubled.
                    c = c.Replace("\", "\\").Replace("""", "\""").Replace("/", "\/").Replace(vbTab, " ")
                    j(j_idx) &= """" & c & """"
                    j_idx += 1
                End If
                nico_status_str = "JSON変換中 " & (i + 1).ToString & "/" & line.Length.ToString
            Next
            json &= String.Join(",", j)
            ' The n - j_idx unused trailing slots join as one comma each, so cutting that many
            ' characters removes exactly those commas.
            If j_idx < line.Length And j_idx > 0 Then json = json.Substring(0, json.Length - (line.Length - j_idx))
            ' The join puts a comma before each "]," group closer, producing ",]", which this
            ' removes.
            json = json.Replace(",]", "]")
            ' Adds the bracket that closes the last group.
            json = "{" & json & "]}"
            nico_status_str = "JSON変換完了"
        End If
        If json.Length < 10 Then json = ""
        Return json
    End Function

End Module
