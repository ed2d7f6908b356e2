' Main window: at load it allows only one running copy, restores saved form settings and loads ten
' digit images 0–9 as grayscale OpenCV mats into nMat, falling back to the "image" folder and
' exiting if no folder yields all ten. When shown it may open the start URL minimized, reads
' Nico2AreX.ini and fills in defaults, then starts the HTTP server on its own thread and turns on
' Timer1. Each tick pulls player status through F_get_IEplayer_status_entry and copies the shared
' module-level values into text boxes, labels and the title bar. Closing stops the server, saves
' form_status.txt and the log, may turn the registry proxy off, and can launch a script.
Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.IO
Imports OpenCvSharp

Public Class Form1
    ''' <summary>
    ''' Kept in fields so FormClosing can stop the server that StartHttpServer started.
    ''' </summary>
    Private _webThread As Thread = Nothing
    Private _worker As WebRemocon = Nothing

    ''' <summary>
    ''' ByRef passes a pointer to the structure, which is what the Win32 call expects.
    ''' </summary>
    Private Declare Function FlashWindowEx Lib "User32" (ByRef FWInfo As FLASHWINFO) As Integer

    ''' <summary>
    ''' Field order and types follow the Win32 FLASHWINFO layout, because the structure is marshaled
    ''' as-is; reordering the fields breaks the call.
    ''' </summary>
    Private Structure FLASHWINFO
        Public cbSize As Integer
        Public hwnd As IntPtr
        Public dwFlags As Integer
        Public uCount As Integer
        Public dwTimeout As Integer
    End Structure

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Another process with the same name means a copy is already running, so this one closes
        ' before loading anything.
        If Process.GetProcessesByName(Process.GetCurrentProcess.ProcessName).Length > 1 Then
            Me.Close()
            Application.Exit()
            Exit Sub
        End If
        Dim i As Integer

        i = 0
        log1write(version_str) 'プログラムバージョン表示
        SetProcessDPIAware() 'DPI設定を無効化
        read_form_status() 'フォーム位置及びチェックボックス状態を読み込む

        If number_bmp_folder = "" Then
            number_bmp_folder = "image"
        End If
        ' j is a failure flag: set to 1 when any of the ten digit images cannot be read or
        ' converted.
        Dim j As Integer
        j = 0
        For i = 0 To 9
            Try
                ' Each image is read in color and then converted to grayscale in place, so every
                ' nMat entry ends up single-channel.
                nMat(i) = Cv2.ImRead(number_bmp_folder & "\" & i.ToString & ".bmp", ImreadModes.Color)
                Cv2.CvtColor(nMat(i), nMat(i), ColorConversionCodes.BGR2GRAY)
            Catch ex As Exception
                log1write("【エラー】" & number_bmp_folder & "\" & i.ToString & ".bmpの読み込みに失敗しました")
                j = 1
                Exit For
            End Try
        Next
        If j = 1 Then
            ' Already on the default folder means there is nowhere left to fall back to, so the
            ' program exits.
            If number_bmp_folder = "image" Then
                MsgBox("【エラー】数値画像セットが読み込めませんでした。" & vbNewLine & "imageフォルダに0～9.bmpを配置してください")
                Me.Close()
                Application.Exit()
                Exit Sub
            Else
                'フォルダ変更された可能性があるのでimageに戻してもう一度読み込み
                number_bmp_folder = "image"
                For i = 0 To 9
                    Try
                        ' Second pass over the default folder; any failure here ends the program
                        ' instead of being retried.
                        nMat(i) = Cv2.ImRead(number_bmp_folder & "\" & i.ToString & ".bmp", ImreadModes.Color)
                        Cv2.CvtColor(nMat(i), nMat(i), ColorConversionCodes.BGR2GRAY)
                    Catch ex As Exception
                        MsgBox("数値画像セットが読み込めませんでした。imageフォルダに0～9.bmpを配置してください")
                        Me.Close()
                        Application.Exit()
                        Exit Sub
                    End Try
                Next
            End If
        End If
        log1write(number_bmp_folder & "フォルダから数値画像セットを読み込みました")
        ' The proxy is switched on at startup only when the saved checkbox state asks for it; the
        ' label is refreshed either way.
        If CheckBoxProxy.Checked Then
            ProxyON()
        End If
        Write_LabelProxy()
    End Sub

    Private Sub Form1_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' Opening the start URL minimizes the form and sets min_start to 1, which later makes this
        ' handler stop flashing and activate the opened page.
        If CheckBoxStartURL.Checked And TextBoxStartURL.Text.Length > 0 Then
            Me.WindowState = FormWindowState.Minimized
            min_start = 1
            Call F_open_IE(Trim(TextBoxStartURL.Text))
        End If
        ch_sid_load()

        ' The ini must be read and defaults filled before StartHttpServer, because the server
        ' takes its root folder, port and MIME list from those values.
        Call read_ini()
        Call check_ini_parameter()
        If debug_mode = 1 Then
            Me.MaximumSize = New System.Drawing.Size(1200, 1000)
            Me.Width = 1200
            Me.Height = 1000
        End If
        StartHttpServer()
        log1write("httpサーバーを起動しました")
        ' From here on write_form_status will save; a close before this point leaves
        ' form_status.txt untouched.
        Nico2AreX_started = 1
        Timer1.Enabled = True

        If min_start > 0 Then
            Call flash_stop()
            Call F_active_IE_ArecX6()
        End If

    End Sub


    Private Sub Form1_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        ' If the server was never started, _worker is Nothing and the resulting exception is
        ' ignored here, so closing still goes on to save state.
        Try
            _worker.requestStop()
            _webThread.Abort()
        Catch ex As Exception
        End Try
        Call write_form_status() 'Formの位置と状態を保存するのはここで行う
        If CheckBoxProxy.Checked Then
            ' Passing 0 means the proxy is turned off only when no other copy of the program is
            ' running.
            ProxyOFF(0)

        End If
        delete_old_cbar() '分布バーキャッシュとなるファイルを削除
        Call str2file("Nico2AreX.log", log1, "shift_jis", 1)
    End Sub
    Private Sub flash_stop()
        Dim fi As New FLASHWINFO
        ' Windows requires cbSize to hold the structure's own byte size.
        fi.cbSize = Marshal.SizeOf(fi)
        fi.hwnd = Me.Handle
        ' A flags value of 0 is the Win32 stop value, which ends any taskbar flashing of this
        ' window.
        fi.dwFlags = 0
        '変数fiにフラッシュの停止パラメータを設定する
        fi.uCount = 0
        fi.dwTimeout = 0
        FlashWindowEx(fi)
    End Sub


    ''' <summary>
    ''' Restores checkbox states, the digit image folder, the player IP and the start URL from
    ''' form_status.txt; keys must match the names written by write_form_status.
    ''' </summary>
    Public Sub read_form_status()
        Dim sLineA() As String
        Dim sPair() As String
        Dim i As Integer, name As String
        sLineA = file2line("form_status.txt", "shift_jis")

        If sLineA IsNot Nothing Then
            For i = 0 To sLineA.Length - 1
                sPair = sLineA(i).Split("=")
                ' Split on "=" gives exactly two parts for the plain keys. A line of any of those
                ' keys with a further "=" in its value is skipped, but for the start URL below.
                If sPair.Length = 2 Then
                    name = trim8(sPair(0))
                    Select Case name
                        Case "CheckBoxStartURL"
                            If trim8(sPair(1)) = "true" Then
                                CheckBoxStartURL.Checked = True
                            Else
                                CheckBoxStartURL.Checked = False
                            End If

                        Case "CheckBoxProxy"
                            If trim8(sPair(1)) = "true" Then
                                CheckBoxProxy.Checked = True
                            Else
                                CheckBoxProxy.Checked = False
                            End If

                        Case "number_bmp_folder"
                            ' The folder value is trimmed with Trim rather than trim8, unlike the
                            ' other keys.
                            number_bmp_folder = Trim(sPair(1))

                        Case "TextBoxPlayerIP"
                            TextBoxPlayerIP.Text = trim8(sPair(1))

                        Case "TextBoxStartURL"
                            TextBoxStartURL.Text = trim8(sPair(1))
                    End Select
                ElseIf sPair.Length > 2 Then
                    name = trim8(sPair(0))
                    Select Case name
                        Case "TextBoxStartURL"
                            Dim str As String = sPair(1)
                            For j = 2 To sPair.Length - 1
                                str = str & "=" & sPair(j)
                            Next
                            TextBoxStartURL.Text = trim8(str)
                    End Select
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Writes the same keys read_form_status reads, one "key = value" per line; spaces around "="
    ''' are optional because the reader trims both sides.
    ''' </summary>
    Private Sub write_form_status()
        Call F_set_ppath4program()
        ' Saving is skipped until Form1_Shown has finished starting up, so an early close does not
        ' overwrite the saved settings.
        If Nico2AreX_started = 1 Then
            Dim str As String = ""
            If CheckBoxStartURL.Checked Then
                str = str & "CheckBoxStartURL = true" & vbNewLine
            Else
                str = str & "CheckBoxStartURL = false" & vbNewLine
            End If
            If CheckBoxProxy.Checked Then
                str = str & "CheckBoxProxy = true" & vbNewLine
            Else
                str = str & "CheckBoxProxy = false" & vbNewLine
            End If
            str = str & "TextBoxStartURL = " & Trim(TextBoxStartURL.Text) & vbNewLine
            str = str & "number_bmp_folder = " & Trim(number_bmp_folder) & vbNewLine
            str = str & "TextBoxPlayerIP=" & Trim(TextBoxPlayerIP.Text) & vbNewLine
            Call str2file("form_status.txt", str, "shift_jis", 1)
        End If
    End Sub
    ''' <summary>
    ''' Polls player status and copies the shared values into the form on every tick.
    ''' </summary>
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        ' timer1using guards against a tick starting while the previous one is still marked busy.
        If timer1using = 0 Then
            timer1using = 1
            Call F_get_IEplayer_status_entry() 'ここでIEプレーヤーページのステータス取得
            TextBoxIEplayer_title.Text = IEplayer_title
            TextBoxIEplayer_jigyousha.Text = IEplayer_jigyousha
            TextBoxIEplayer_jknum.Text = IEplayer_jknum
            ' Dates up to 1980/01/01 are treated as unset and shown as an empty box.
            If IEplayer_stime > CDate("1980/01/01") Then TextBoxIEplayer_stime.Text = IEplayer_stime Else TextBoxIEplayer_stime.Text = ""
            If IEplayer_duration > 0 Then TextBoxIEplayer_duration.Text = IEplayer_duration Else TextBoxIEplayer_duration.Text = ""
            If IEplayer_title.Length > 0 Then
                ' The play time is only derived from a non-empty title; -1 marks an unknown
                ' position.
                video_playunixtime = Get_playTime(IEplayer_title)
            Else
                video_playunixtime = -1
            End If
            If video_playunixtime >= 0 Then
                TextBoxVideoSec.Text = video_playunixtime
            Else
                TextBoxVideoSec.Text = ""
            End If
            If IEappl IsNot Nothing Then
                TextBoxTopAlive.Text = "起動中"
                ButtonIEopen.Enabled = False
            Else
                TextBoxTopAlive.Text = "起動待ち"
                ButtonIEopen.Enabled = True
            End If
            If jk_warning = 1 Then LabelJKwarning.Visible = True
            If IEPlayer_nicoJSON.Length > 50 Then
                Button1.Enabled = True
            Else
                Button1.Enabled = False
            End If
            ' The comment distribution bar is rebuilt once comments are ready (status 22) and
            ' counted, while the current file name still contains "cbar_none".
            If IEplayer_nicoStatus = 22 And comment_bunpu_count > 0 And comment_gif_filename.IndexOf("cbar_none") >= 0 Then F_make_bunpuBar()
            If debug_mode > 0 Then LabelCbar.Text = comment_gif_filename
            Dim tempstr As String
            tempstr = ""
            Select Case IEplayer_nicoStatus
                Case -1
                    tempstr = "視聴待機中"
                    nico_status_str = tempstr
                Case 1
                    tempstr = "取得中"
                    nico_status_str = tempstr
                ' Status 12 shows its text but leaves nico_status_str at its previous value.
                Case 12
                    tempstr = "変換中"
                Case 22
                    tempstr = "コメント " & IEplayer_nicoCount.ToString
                    nico_status_str = tempstr
                Case 0
                    tempstr = "コメント無し"
                    nico_status_str = tempstr
                Case 2
                    tempstr = "変換失敗"
                    nico_status_str = tempstr
            End Select
            ' A known status with no play position overrides whatever text the Select chose.
            If IEplayer_nicoStatus >= 0 And video_playunixtime < 0 Then
                tempstr = "×再生位置不明"
                nico_status_str = "×再生位置不明"
            End If
            ' While minimized the status goes into the window title so it shows on the taskbar;
            ' otherwise it goes to the label.
            If Me.WindowState = FormWindowState.Minimized Then
                Me.Text = tempstr & " - Nico2AreX"
            Else
                Me.Text = "Nico2AreX"
                LabelNicoStatus.Text = tempstr
            End If

            timer1temp = timer1temp + 1
            ' The proxy label is rechecked every 15th tick rather than on each one, since it reads
            ' the registry.
            If timer1temp >= 15 Then
                timer1temp = 0
                Call Write_LabelProxy()
            End If
            timer1using = 0
        Else
            ' Each overlapping tick lengthens the interval by 100 ms, e.g. 1000 becomes 1100, and
            ' logs the new value.
            Timer1.Interval += 100
            log1write("タイマー処理がオーバーフローしました。タイマー間隔を" & Timer1.Interval.ToString & "msに増やしました")
        End If
        ' Text longer than 3 characters is shown; the value "ok" hides the label and clears the
        ' string; other short values leave the label as it is.
        If LabelReadNumbers_str.Length > 3 Then
            LabelReadNumbers.Visible = True
            LabelReadNumbers.Text = LabelReadNumbers_str
        ElseIf LabelReadNumbers_str = "ok" Then
            LabelReadNumbers.Visible = False
            LabelReadNumbers_str = ""
        End If
        'TOPページが閉じられた場合に終了するための処理
        If min_start = 2 And IEappl Is Nothing Then
            log1write("ArecX6トップページが閉じられたのでNico2AreXを終了します")
            Me.Close()
            Application.Exit()
        End If

        ' log1_dummy holds the last text shown, so the log box is only rewritten and repainted
        ' when the log has changed.
        If log1 <> log1_dummy Then
            If log1.Length > log_size Then
                ' The log is cut to its first log_size characters before display.
                log1 = log1.Substring(0, log_size)
            End If
            TextBoxLog.Text = log1
            log1_dummy = log1
            TextBoxLog.Refresh()
        End If
    End Sub
    ''' <summary>
    ''' Reads Nico2AreX.ini into the shared settings, then splits the script path and drops relative
    ''' working paths.
    ''' </summary>
    Sub read_ini()
        Dim sLineA() As String = Nothing
        Dim sPair() As String
        Dim i As Integer, name As String
        Call F_set_ppath4program()
        sLineA = file2line("Nico2AreX.ini", "shift_jis")
        log1write("設定ファイルとして Nico2AreX.ini を読み込みました")
        If sLineA IsNot Nothing Then
            If sLineA.Length > 0 Then
                For i = 0 To sLineA.Length - 1
                    sLineA(i) = trim8(sLineA(i))
                    ' Everything from the first ";" is cut, then everything from the first "#", so
                    ' neither character can appear in a value.
                    If sLineA(i).IndexOf(";") >= 0 Then sLineA(i) = sLineA(i).Substring(0, sLineA(i).IndexOf(";"))
                    If sLineA(i).IndexOf("#") >= 0 Then sLineA(i) = sLineA(i).Substring(0, sLineA(i).IndexOf("#"))

                    ' For "a = b = c" the parts are trimmed to "a", "b", "c" and the extras
                    ' rejoined, giving name "a" and value "b=c".
                    sPair = sLineA(i).Split("=")

                    Try
                        If sPair IsNot Nothing Then
                            If sPair.Length > 1 Then
                                For cnt = 0 To sPair.Length - 1
                                    sPair(cnt) = trim8(sPair(cnt))
                                Next

                                If sPair.Length > 2 Then
                                    For cnt = 2 To sPair.Length - 1
                                        sPair(1) += "=" & sPair(cnt)
                                    Next
                                End If
                                name = sPair(0)
                                Select Case name
                                    Case "wwwroot"
                                        S_wwwroot = sPair(1)
                                    Case "wwwport"
                                        S_wwwport = Val(sPair(1))
                                        log1write("HTTPサーバーの待ち受けポート=" & S_wwwport)
                                    Case "MIME_TYPE_DEFAULT"
                                        S_MIME_TYPE_DEFAULT = trim8(sPair(1))
                                    Case "MIME_TYPE"
                                        ' Braces and parentheses are stripped and the rest split
                                        ' on commas into a flat list, e.g. "{(.html, text/html)}"
                                        ' gives ".html" and "text/html"; ReDim sizes S_MIME_TYPE
                                        ' to exactly that count.
                                        sPair(1) = sPair(1).Replace("{", "").Replace("}", "").Replace("(", "").Replace(")", "")
                                        Dim str_a() As String
                                        str_a = sPair(1).Split(",")
                                        If str_a IsNot Nothing Then
                                            If str_a.Length > 0 Then
                                                ReDim Preserve S_MIME_TYPE(str_a.Length - 1)
                                                For cnt = 0 To str_a.Length - 1
                                                    S_MIME_TYPE(cnt) = trim8(str_a(cnt))
                                                Next
                                            End If
                                        End If
                                    Case "nicoj_get_cmd" 'ニコ生→NicoJSON取得のコマンドが入っている
                                        ruby_cmd = sPair(1)
                                    Case "ruby_cmd" 'NicoJSON→tsv処理
                                        r_cmd1 = sPair(1)
                                    Case "ruby_rb"
                                        r_cmd2 = sPair(1)
                                    Case "ruby_current"
                                        r_current = sPair(1)
                                    Case "ruby_working"
                                        r_working = sPair(1)
                                    Case "Allow_modify_PlayerIP"
                                        Allow_modify_PlayerIP = Val(sPair(1))
                                        If Allow_modify_PlayerIP = 1 Then
                                            LabelPlayerIP.Visible = True
                                            TextBoxPlayerIP.Enabled = True
                                        End If

                                    Case "closing_vbs" 'フォームウィンドウ閉じる時に実行するファイル
                                        closing_vbs = sPair(1)
                                    Case "full_capture"
                                        full_capture = Val(sPair(1))
                                        If full_capture = 1 Then
                                            log1write("全画面キャプチャ仕様に変更しました")
                                        End If
                                    Case "full_capture_multiby"
                                        ' An unparsable value leaves the previous factor; a factor
                                        ' of 0 is replaced by 1.
                                        Try
                                            full_capture_multiby = Double.Parse(sPair(1))
                                        Catch ex As Exception
                                        End Try
                                        If full_capture_multiby = 0 Then full_capture_multiby = 1
                                        log1write("全画面取得時の倍率=" & full_capture_multiby)
                                    Case "dpi_multiby"
                                        Try
                                            dpi_multiby = Double.Parse(sPair(1))
                                        Catch ex As Exception
                                        End Try
                                        If dpi_multiby = 0 Then dpi_multiby = 1
                                        ' The check flag is set whenever the key is present, even
                                        ' if parsing failed and the factor stayed at its previous
                                        ' value.
                                        dpi_multiby_chk = 1
                                        log1write("強制的にDPI倍率を" & dpi_multiby & "倍に設定しました")
                                    ' Only the presence of the key matters; its value is ignored.
                                    Case "admin"
                                        admin = 1
                                        Button1.Visible = True
                                        Button2.Visible = True
                                    Case "debug_mode"
                                        debug_mode = Val(sPair(1))
                                End Select
                            End If
                        End If
                    Catch ex As Exception
                        ' A bad line is logged by its key and reading continues with the next
                        ' line.
                        log1write("パラメーター " & sPair(0) & " の読み込みに失敗しました。" & ex.Message)
                    End Try
                Next
            End If
        End If
        ' The script path is split at its last backslash: "C:\r\conv.rb" gives r_cmd2 "C:\r\" and
        ' r_cmd3 "conv.rb"; with no backslash the whole value goes to r_cmd3 and r_cmd2 is empty.
        If r_cmd1.Length > 0 And r_cmd2.Length > 0 Then
            i = r_cmd2.LastIndexOf("\") 'パスの後ろスラッシュの位置
            If i >= 0 Then
                Try
                    r_cmd3 = r_cmd2.Substring(i + 1)
                    r_cmd2 = r_cmd2.Substring(0, i + 1)

                Catch ex As Exception
                    r_cmd3 = ""
                End Try
            Else
                r_cmd3 = r_cmd2
                r_cmd2 = ""
            End If
            ' A script name takes precedence: the command read from nicoj_get_cmd is cleared.
            If r_cmd3.Length > 0 Then ruby_cmd = ""
        End If
        If r_current.Length > 0 Then
            ' Only paths with a drive (":\") or a network prefix ("\\") are kept, so "work" is
            ' cleared while "C:\work" stays.
            If (r_current.IndexOf(":\") < 0) And (r_current.IndexOf("\\") < 0) Then
                r_current = ""
            End If
        End If
        If r_working.Length > 0 Then
            If (r_working.IndexOf(":\") < 0) And (r_working.IndexOf("\\") < 0) Then
                r_working = ""
            End If
        End If

    End Sub
    ''' <summary>
    ''' Fills defaults that read_ini left unset: port 0 becomes 39997, and an empty root becomes an
    ''' "html" folder next to the executable, e.g. "C:\app\prog.exe" gives "C:\app\html".
    ''' </summary>
    Sub check_ini_parameter()
        If S_wwwport = 0 Then
            S_wwwport = 39997
            log1write("HTTPサーバーの待ち受けポート=" & S_wwwport)
        End If
        If S_wwwroot.Length = 0 Then
            Dim fn As String = System.Reflection.Assembly.GetExecutingAssembly().Location
            If fn.Length > 0 Then
                Dim pos As Integer = fn.LastIndexOf(System.IO.Path.DirectorySeparatorChar)
                If pos >= 0 Then
                    S_wwwroot = fn.Substring(0, pos + 1) & "html"
                Else
                    S_wwwroot = "\html"
                End If
            End If
        End If

    End Sub
    ''' <summary>
    ''' This handler also runs while read_form_status sets the checkbox in Form1_Load, before
    ''' Form1_Shown could set min_start to 1.
    ''' </summary>
    Private Sub CheckBoxStartURL_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBoxStartURL.CheckedChanged
        'フォーム起動時にファイルが存在しない場合にチェックが外れるイベント発生するので変数を0にしておく
        min_start = 0
    End Sub

    ''' <summary>
    ''' An empty start URL opens a fixed default page instead.
    ''' </summary>
    Private Sub ButtonIEopen_Click(sender As Object, e As EventArgs) Handles ButtonIEopen.Click
        If Trim(TextBoxStartURL.Text).Length > 0 Then
            F_open_IE(Trim(TextBoxStartURL.Text))
        Else
            F_open_IE("http://www.google.co.jp/")
        End If

    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Try
            ' Opens the server's player-status address on this machine in the default handler; a
            ' failure is only logged.
            System.Diagnostics.Process.Start("http://127.0.0.1:" & S_wwwport & "/WI_GET_PLAYERSTATUS.json")
        Catch ex As Exception
            log1write(ex.Message)
        End Try
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Try
            System.Diagnostics.Process.Start("http://127.0.0.1:" & S_wwwport & "/WI_GET_NICOJSON.json")
        Catch ex As Exception
            log1write(ex.Message)
        End Try
    End Sub


    Private Sub ButtonProxyON_Click(sender As Object, e As EventArgs) Handles ButtonProxyON.Click
        ProxyON()
        Write_LabelProxy()
    End Sub
    ''' <summary>
    ''' read_reg_proxy returns 0 for no proxy, a negative value when the registry could not be read,
    ''' and above 0 when a proxy is already set; only the 0 case writes.
    ''' </summary>
    Private Sub ProxyON()
        Dim r As Integer
        r = read_reg_proxy()
        If r = 0 Then
            If write_reg_proxy(1) = 1 Then
                log1write("Privoxyを使用するようインターネットオプションを変更しました")
            Else
                log1write("Privoxyを使用するためのインターネットオプション変更に失敗しました")
            End If
        ElseIf r < 0 Then
            log1write("レジストリが読み取れませんでした。")
        Else
            log1write("すでにプロキシが使用されるよう設定されていました。")
        End If
    End Sub
    Private Sub ButtonProxyOFF_Click(sender As Object, e As EventArgs) Handles ButtonProxyOFF.Click
        ProxyOFF(1)
        Write_LabelProxy()
    End Sub
    ''' <summary>
    ''' force = 1 (the button) turns the proxy off unconditionally; force = 0 (closing) does so only
    ''' when check_other_Nico2AreX finds no other copy.
    ''' </summary>
    Private Sub ProxyOFF(force As Integer)
        If read_reg_proxy() = 1 Then
            If force = 1 Or check_other_Nico2AreX() = 0 Then
                If write_reg_proxy(0) = 1 Then
                    log1write("プロキシを使用しないようレジストリを変更しました")
                Else
                    log1write("プロキシを使用しないようにするレジストリの変更に失敗しました")
                End If
            Else
                log1write("他のNico2AreXが起動しているのでプロキシ使用停止は見送りました")
            End If
        Else

            log1write("すでにプロキシを使用しない設定になっていました")
        End If
    End Sub
    ''' <summary>
    ''' Counts processes whose name contains "Nico2AreX" but differs from this executable's file
    ''' name and is not a ".vshost" host; processes whose name cannot be read are skipped.
    ''' </summary>
    Private Function check_other_Nico2AreX() As Integer
        Dim cnt_ As Integer
        cnt_ = 0 '他プロセス数カウント
        Dim selfpath As String = System.Reflection.Assembly.GetExecutingAssembly().Location
        Dim selfname As String = Path.GetFileNameWithoutExtension(selfpath)
        log1write("自プロセス名：" & selfname)
        If selfname.Length > 0 Then

            Dim ps() As Process = Process.GetProcesses
            For Each p As Process In ps
                Try
                    Dim pname As String = p.ProcessName
                    If (pname.IndexOf("Nico2AreX") >= 0) And (pname <> selfname) And (pname.IndexOf(".vshost") < 0) Then
                        log1write("他のNIco2AreXプロセスが見つかりました：" & pname)
                        cnt_ = cnt_ + 1
                    End If
                Catch ex As Exception
                End Try
            Next
        Else
            log1write("【エラー】自プロセス名の取得に失敗しました")
        End If
        Return (cnt_)
    End Function
    ''' <summary>
    ''' The label and the two buttons always reflect the registry, so only the opposite action is
    ''' enabled.
    ''' </summary>
    Private Sub Write_LabelProxy()
        If read_reg_proxy() = 1 Then
            LabelProxy.Text = "Proxy有効"
            ButtonProxyON.Enabled = False
            ButtonProxyOFF.Enabled = True
        Else
            LabelProxy.Text = "Proxy無し"
            ButtonProxyON.Enabled = True
            ButtonProxyOFF.Enabled = False
        End If
    End Sub

    Private Sub StartHttpServer()
        ' The MIME settings are handed to the worker before its thread starts, and Web_Start then
        ' runs on that separate thread.
        _worker = New WebRemocon(S_wwwroot, S_wwwport)
        _worker._MIME_TYPE = S_MIME_TYPE
        _worker._MIME_TYPE_DEFAULT = S_MIME_TYPE_DEFAULT
        _webThread = New Thread(AddressOf _worker.Web_Start)
        _webThread.Start()
    End Sub

    Private Sub TextBoxStartURL_TextChanged(sender As Object, e As EventArgs) Handles TextBoxStartURL.TextChanged
        '起動URLを編集した時にArecX6のIPアドレスを取得
        ArecX6_IP = instr_pickup_para(TextBoxStartURL.Text, "://", "/", 0) 'ArecX6のIPアドレス（※プレーヤー表示環境のIP）
        TextBoxArecX6IP.Text = ArecX6_IP
        'URL修正することで現在のプレーヤーIPも変更
        If Allow_modify_PlayerIP = 0 Or (Allow_modify_PlayerIP = 1 And Len(Trim(TextBoxPlayerIP.Text)) = 0) Then
            ' Setting the text box also fires TextBoxPlayerIP_TextChanged, which assigns Player_IP
            ' from the trimmed text.
            TextBoxPlayerIP.Text = ArecX6_IP
            Player_IP = ArecX6_IP
        End If
    End Sub
    Private Sub TextBoxPlayerIP_TextChanged(sender As Object, e As EventArgs) Handles TextBoxPlayerIP.TextChanged
        Player_IP = Trim(TextBoxPlayerIP.Text)
    End Sub


    ''' <summary>
    ''' Runs the configured script after the window has closed, without waiting for it to finish.
    ''' </summary>
    Private Sub Form1_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        If closing_vbs.Length > 0 Then

            Dim si As New ProcessStartInfo("WScript.exe")
            Dim dirname As String = System.IO.Path.GetDirectoryName(closing_vbs)
            ' A bare file name gives an empty folder, so the current directory is changed only
            ' when the path names one, e.g. "C:\x\end.vbs" gives "C:\x".
            If dirname.Length > 0 Then
                Directory.SetCurrentDirectory(dirname)
                si.WorkingDirectory = dirname
            End If
            ' The path is quoted so a path containing spaces reaches WScript as one argument.
            si.Arguments = """" & closing_vbs & """"
            Process.Start(si)
        End If
    End Sub
End Class
