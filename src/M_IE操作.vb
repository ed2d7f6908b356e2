Imports System.Threading
Module M_IE操作
    ''' <summary>
    ''' Opens url in a new Internet Explorer window held in IEappl. On failure IEappl stays Nothing.
    ''' </summary>
    Public Sub F_open_IE(ByVal url As String)
        Try
            ' IEappl is late bound, so its members are resolved at run time and a closed or
            ' missing window shows up as an exception rather than a compile error.
            IEappl = CreateObject("InternetExplorer.Application")
            IEappl.Visible = True
            IEappl.Navigate(url)
            log1write("IEで" & url & "を開きました")
        Catch ex As Exception
            ' F_get_IEplayer_status_entry tests IEappl for Nothing at its start, and
            ' F_active_IE_ArecX6 fails into its own catch.
            IEappl = Nothing
            log1write("【エラー】IEの起動に失敗しました。" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Brings the ArecX6 page to the front. After a minimized start, min_start 2 makes Timer1_Tick
    ''' end the program once that page is closed.
    ''' </summary>
    Public Sub F_active_IE_ArecX6()
        Try
            ' HWND arrives through late binding as a number, and CLng widens it for the Int64
            ' IntPtr constructor. With IEappl Nothing this line throws, so only the log line below
            ' runs.
            Dim hwnd As IntPtr = New IntPtr(CLng(IEappl.HWND))
            ' A minimized window is restored first, because bringing it to the foreground does not
            ' un-minimize it.
            If IsIconic(hwnd) Then ShowWindowAsync(hwnd, SW_RESTORE)
            SetForegroundWindow(hwnd)
            If min_start = 1 Then min_start = 2
        Catch ex As Exception
            log1write("【エラー】IEを前面に出せませんでした。" & ex.Message)
        End Try
    End Sub

    Private Function is_player_host(ByVal host As String) As Boolean
        If Allow_modify_PlayerIP = 1 Then
            For Each ip As String In Player_IP.Split(",")
                If trim8(ip) = host Then Return True
            Next
            Return False
        End If
        Return host = Player_IP
    End Function

    ''' <summary>
    ''' Checks the ArecX6 window and finds the player window, then reads the program's data from a
    ''' newly shown player page and starts fetching its comments.
    ''' </summary>
    Public Sub F_get_IEplayer_status_entry()
        If IEappl IsNot Nothing Then
            Try
                ' Reading HWND only probes the window: once the window is closed the read throws
                ' and the catch forgets IEappl.
                Dim h As Object = IEappl.HWND
                ' IEappl_old_status holds the result of the previous check, so "found" and
                ' "closed" are each logged once per change, not on every call.
                If IEappl_old_status = 0 Then log1write("ArecX6トップページを確認しました")
                IEappl_old_status = 1
            Catch ex As Exception
                IEappl = Nothing
            End Try
        End If
        If IEappl Is Nothing And IEappl_old_status = 1 Then
            log1write("ArecX6トップページが閉じられました")
            IEappl_old_status = 0
        End If

        ' IEplayer is cleared before each scan, so a player page that was closed falls into the
        ' reset branch below.
        IEplayer = Nothing
        Try
            ' The first window other than IEappl whose host passes is_player_host wins. The inner
            ' Try skips windows whose properties can't be read, and the outer Try covers a shell
            ' object that can't be created.
            For Each w As Object In CreateObject("Shell.Application").Windows
                Try
                    If Not (w Is IEappl) AndAlso is_player_host(instr_pickup_para(w.LocationURL, "://", "/", 0)) Then
                        IEplayer_URL = w.LocationURL
                        IEplayer_title = w.LocationName & title_add_str
                        IEplayer = w
                        Exit For
                    End If
                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
        End Try

        If IEplayer IsNot Nothing Then
            ' Only a new URL re-reads the page and starts a fetch. IEplayer_lastURL is emptied
            ' when no player is found, so reopening the same page counts as new.
            If IEplayer_URL <> IEplayer_lastURL Then
                Try
                    IEplayer_html = IEplayer.Document.body.innerHTML
                Catch ex As Exception
                    IEplayer_html = ""
                End Try
                IEplayer_jigyousha = instr_pickup_para(IEplayer_html, "id=""jigyousha"">", "</span>", 0)
                Try
                    ' CDate("") throws when the span is missing, and the fallback 1970/01/01 then
                    ' gives -32400 from time2unix.
                    IEplayer_stime = CDate(instr_pickup_para(IEplayer_html, "id=""stime"">", "</span>", 0))
                Catch ex As Exception
                    IEplayer_stime = "1970/01/01"
                End Try
                ' Val gives 0 for "" and reads only leading digits, so "1800秒" gives 1800.
                IEplayer_duration = Val(instr_pickup_para(IEplayer_html, "id=""duration"">", "</span>", 0))
                Dim ii As Integer = -1
                ' The name is converted to full-width characters before the lookup. With jk_list
                ' Nothing, ii stays -1 and the warning branch runs.
                If jk_list IsNot Nothing Then ii = Array.IndexOf(jk_list, StrConv(IEplayer_jigyousha, VbStrConv.Wide))
                If ii >= 0 Then
                    IEplayer_jknum = "jk" & jk_list(ii).jkid.ToString
                Else
                    IEplayer_jknum = ""
                    jk_warning = 1
                    log1write("【警告】" & IEplayer_jigyousha & "はch_sid.txtにありません")
                End If
                log1write("プレーヤーページを検出しました。" & IEplayer_title)
                IEplayer_nicoStatus = -1
                IEplayer_nicoComment = ""
                IEplayer_nicoCount = 0
                IEPlayer_nicoJSON = "{""2145884400"":[""コメント無し""]}"
                comment_gif_filename = "cbar_none.gif"
                F_clear_comment_bunpu()
                comment_bunpu_count = 0
                ' F_get_ArecX6_nicoComment works from IEplayer_URL, IEplayer_jknum, IEplayer_stime
                ' and IEplayer_duration, as CommentTests sets them before starting it, so they are
                ' assigned before Start. A background thread does not keep the process alive.
                Dim th As New Thread(AddressOf F_get_ArecX6_nicoComment)
                th.IsBackground = True
                th.Start()
                IEplayer_lastURL = IEplayer_URL
            End If
        Else
            IEplayer_URL = ""
            IEplayer_title = ""
            IEplayer_html = ""
            IEplayer_jigyousha = ""
            IEplayer_jknum = ""
            IEplayer_stime = "1970/01/01"
            IEplayer_duration = 0
            IEplayer_lastURL = ""
            IEplayer_nicoStatus = -1
        End If
    End Sub
End Module
