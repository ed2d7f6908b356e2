Imports System.Text
Imports System.Threading

''' <summary>
''' Jikkyo comments fetched through ComSpec and the ruby script, their JSON and distribution bar.
''' </summary>
Public Class CommentTests
    Implements IDisposable

    ''' <summary>
    ''' The original ComSpec is saved so that Dispose can restore it after UseSlowComSpec or a test
    ''' replaces it.
    ''' </summary>
    Private ReadOnly comspec As String = Environment.GetEnvironmentVariable("ComSpec")

    Public Sub New()
        TestProgram.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("ComSpec", comspec)
        TestProgram.CloseIE()
        ' Dispose undoes the Timer1 stop made by Result_is_dropped_when_the_player_moved_on and
        ' the list mode set by Program_without_comments_shows_none.
        TestProgram.Run(Sub() TestProgram.Form.Timer1.Enabled = True)
        Allow_modify_PlayerIP = 0
    End Sub

    ''' <summary>A ComSpec that takes 2 s before it runs the command line.</summary>
    Private Sub UseSlowComSpec()
        Dim slow As String = Path.Combine(Path.GetTempPath(), "slowcmd")
        ' The script sleeps 2 s and then execs the saved ComSpec with the same arguments, so a
        ' fetch stays in progress long enough to be observed. chmod is needed because WriteAllText
        ' does not set the execute bit.
        File.WriteAllText(slow, "#!/bin/sh" & vbLf & "sleep 2" & vbLf & "exec """ & comspec & """ ""$@""" & vbLf)
        Process.Start("chmod", "+x " & slow).WaitForExit()
        Environment.SetEnvironmentVariable("ComSpec", slow)
    End Sub

    <Fact>
    Public Sub Player_page_gets_comments_json_and_bar()
        ' The shipped ini holds no ruby lines: the built-in command runs in the program's folder.
        Assert.DoesNotContain("ruby", File.ReadAllText(Path.Combine(TestProgram.Folder, "Nico2AreX.ini")))
        TestProgram.UseArecX6()
        TestProgram.OpenIE(TestProgram.ArecX6 & "play1.html")
        ' The wait covers both conditions, so the label has caught up with the final count and not
        ' only the status.
        TestProgram.Expect(Function() IEplayer_nicoStatus = 22 AndAlso TestProgram.Form.LabelNicoStatus.Text = "コメント " & IEplayer_nicoCount)
        ' The expected count is the number of jk1.txt lines whose first tab field lies from
        ' 1462104000 (time2unix of 2016/05/01 21:00) to 7260 s later, both ends included.
        Dim expected As Integer = File.ReadAllLines(Path.Combine(TestProgram.Folder, "jk", "jk1.txt")).Count(
            Function(l) CInt(l.Split(ControlChars.Tab)(0)) >= 1462104000 AndAlso CInt(l.Split(ControlChars.Tab)(0)) <= 1462104000 + 7260)
        Assert.Equal(expected, IEplayer_nicoCount)
        Dim xml As String = TestProgram.Fetch("WI_GET_NICOCOMMENT.htm")
        Assert.StartsWith("<?xml", xml)
        Assert.Equal(expected, count_str(xml, "<chat"))
        Dim json As String = TestProgram.Fetch("WI_GET_NICOJSON.json")
        Dim first As String = Instr_pickup(xml, "date=""", """", 0, Integer.MaxValue)
        ' JSON keys are seconds from the program start: a first chat dated 1462104003 would make
        ' the key "3".
        Assert.StartsWith("{""" & (CInt(first) - 1462104000) & """:[""", json)
        Dim status As String = TestProgram.Fetch("WI_GET_PLAYERSTATUS.json")
        Assert.Contains("""nicostatus"":22,", status)
        Assert.Contains("""cbar"":""cbar_jk1_1462104000.gif""", status)
        Using bar As New Drawing.Bitmap(Path.Combine(TestProgram.Folder, "html", "cbar_jk1_1462104000.gif"))
            Assert.Equal(121, bar.Width)
        End Using
    End Sub

    <Fact>
    Public Sub Program_without_comments_shows_none()
        Dim page As String = Path.Combine(TestProgram.Folder, "html", "ntv.htm")
        ' The page has a video and 日本テレビ as its broadcaster; the test expects jk4 for it and no
        ' comments.
        File.WriteAllText(page, "<html><head><title>日本テレビ録画</title></head><body><span id=""jigyousha"">日本テレビ</span>" &
                          "<span id=""stime"">2016/05/04 19:00:00</span><span id=""duration"">1800</span>" &
                          "<video src=""rec/ntv.mp4#t=60""></video></body></html>", Encoding.UTF8)
        Allow_modify_PlayerIP = 1
        ' In list mode, the local web server's host and port pass is_player_host, so this page
        ' counts as a player.
        Player_IP = "127.0.0.1:" & S_wwwport
        Try
            TestProgram.OpenIE(TestProgram.Url & "ntv.htm")
            TestProgram.Expect(Function() IEplayer_jknum = "jk4" AndAlso TestProgram.Form.LabelNicoStatus.Text = "コメント無し")
            Assert.Equal(0, IEplayer_nicoStatus)
            Assert.Equal("", IEplayer_nicoComment)
        Finally
            ' The page is deleted in Finally, so a failed wait does not leave it in the html
            ' folder.
            File.Delete(page)
        End Try
    End Sub

    <Fact>
    Public Sub Same_request_is_answered_from_the_cache_and_working_while_it_runs()
        UseSlowComSpec()
        Dim st As Date = CDate("2016/05/02 20:00:00")
        Dim en As Date = st.AddSeconds(600)
        Dim first As String = Nothing
        Dim runner As New Thread(Sub() first = F_get_nicoj_comment("jk5", st, en, "", 0, 0))
        runner.Start()
        ' One second in, the first call is still inside the slow ComSpec, so the same request must
        ' answer "working" instead of starting a second fetch.
        Thread.Sleep(1000)
        Assert.Equal("working", F_get_nicoj_comment("jk5", st, en, "", 0, 0))
        runner.Join()
        Assert.True(count_str(first, "<chat") > 0)
        ' With no runnable ComSpec, the third identical call can only succeed from the cache.
        Environment.SetEnvironmentVariable("ComSpec", "/nonexistent/cmd")
        Assert.Equal(first, F_get_nicoj_comment("jk5", st, en, "", 0, 0))
        Assert.Contains("前回と同条件なのでキャッシュからコメントを返します", log1)
    End Sub

    <Fact>
    Public Sub Result_is_dropped_when_the_player_moved_on()
        UseSlowComSpec()
        TestProgram.Run(Sub() TestProgram.Form.Timer1.Enabled = False) ' its ticks reset the player fields
        ' The fetch thread works from these fields; Timer1 is off, so they stay as set.
        IEplayer_URL = "http://127.0.0.1/a"
        IEplayer_jknum = "jk1"
        IEplayer_stime = CDate("2016/05/01 21:10:00")
        IEplayer_duration = 600
        IEplayer_nicoComment = ""
        Dim fetch As New Thread(AddressOf F_get_ArecX6_nicoComment)
        fetch.Start()
        Thread.Sleep(500)
        ' 1 is the status while the fetch is running.
        Assert.Equal(1, IEplayer_nicoStatus)
        ' Changing the URL mid-fetch must make the thread drop its result and log why.
        IEplayer_URL = "http://127.0.0.1/b"
        fetch.Join()
        Assert.Equal("", IEplayer_nicoComment)
        Assert.Contains("プレーヤーURLが変更されたようです。コメント取得を中断しました", log1)
        ' The URL is cleared so the next test does not start with it as the player's URL.
        IEplayer_URL = ""
    End Sub
End Class
