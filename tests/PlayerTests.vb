Imports System.Text

''' <summary>
''' Internet Explorer with the ArecX6 top page and its player windows.
''' </summary>
Public Class PlayerTests
    Implements IDisposable

    ''' <summary>
    ''' TestProgram.Start returns at once when Form1 is already visible with Nico2AreX_started = 1,
    ''' so these tests share one running form; otherwise it closes and reopens it and waits for the
    ''' HTTP server.
    ''' </summary>
    Public Sub New()
        TestProgram.Start()
    End Sub

    ''' <summary>
    ''' The wait lasts up to 20 seconds until no window is tracked, and its result is ignored, so a
    ''' timeout here does not fail the test.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        TestProgram.CloseIE()
        TestProgram.WaitFor(Function() IEappl Is Nothing AndAlso IEplayer_nicoStatus = -1)
    End Sub

    <Fact>
    Public Sub ArecX6_url_sets_the_ips_and_opens_the_top_page()
        ' Emptying the box first makes the next assignment a real text change, so the URL's
        ' handler runs even if the box already held that URL.
        TestProgram.Run(Sub() TestProgram.Form.TextBoxStartURL.Text = "")
        TestProgram.Run(Sub() TestProgram.Form.TextBoxStartURL.Text = TestProgram.ArecX6 & "index.html")
        Dim host As String = New Uri(TestProgram.ArecX6).Authority
        Assert.Equal(host, TestProgram.Run(Function() TestProgram.Form.TextBoxArecX6IP.Text))
        Assert.Equal(host, TestProgram.Run(Function() TestProgram.Form.TextBoxPlayerIP.Text))
        Assert.Equal(host, Player_IP)
        TestProgram.Expect(Function() TestProgram.Form.ButtonIEopen.Enabled)
        TestProgram.Run(Sub() TestProgram.Form.ButtonIEopen.PerformClick())
        ' Both conditions are polled together because the status text and the button state change
        ' after the click has returned.
        TestProgram.Expect(Function() TestProgram.Form.TextBoxTopAlive.Text = "起動中" AndAlso Not TestProgram.Form.ButtonIEopen.Enabled)
        Assert.Equal("ArecX6 録画一覧", TestProgram.Run(Function() IEappl.LocationName))
        TestProgram.CloseIE()
        TestProgram.Expect(Function() TestProgram.Form.TextBoxTopAlive.Text = "起動待ち")
        ' Closing the window must both reset the status box and write this line to log1.
        Assert.Contains("ArecX6トップページが閉じられました", log1)
    End Sub

    <Fact>
    Public Sub Player_window_shows_its_program_and_closing_it_returns_to_waiting()
        ' Setting the start URL also sets Player_IP to the address that serves play1.html.
        TestProgram.UseArecX6()
        TestProgram.OpenIE(TestProgram.ArecX6 & "play1.html")
        TestProgram.Expect(Function() TestProgram.Form.TextBoxIEplayer_jknum.Text = "jk1")
        Assert.Equal("jk1", sid2jk(&H400, 0)) ' the same channel by its service id in ch_sid.txt
        ' All boxes are read in one call on the UI thread, so a timer tick cannot change them
        ' between checks.
        TestProgram.Run(Sub()
                            Dim f As Form1 = TestProgram.Form
                            Assert.Equal("ArecX6 再生 NHKスペシャル - Internet Explorer", f.TextBoxIEplayer_title.Text)
                            Assert.Equal("ＮＨＫ総合", f.TextBoxIEplayer_jigyousha.Text)
                            ' The expected text goes through CDate and ToString, so it follows the
                            ' machine's date format just as the box does.
                            Assert.Equal(CDate("2016/05/01 21:00:00").ToString(), f.TextBoxIEplayer_stime.Text)
                            Assert.Equal("7200", f.TextBoxIEplayer_duration.Text)
                        End Sub)
        TestProgram.CloseIE()
        ' After the window closes, the status label, the title box and the shared jknum and
        ' duration fields all return to their empty values.
        TestProgram.Expect(Function() TestProgram.Form.LabelNicoStatus.Text = "視聴待機中" AndAlso TestProgram.Form.TextBoxIEplayer_title.Text = "")
        Assert.Equal("", IEplayer_jknum)
        Assert.Equal(0, IEplayer_duration)
    End Sub

    <Fact>
    Public Sub Broadcaster_missing_from_ch_sid_shows_the_warning()
        ' The page goes into the html folder that the program's own server serves, with a
        ' broadcaster name that ch_sid.txt does not hold.
        Dim page As String = Path.Combine(TestProgram.Folder, "html", "unknown.htm")
        File.WriteAllText(page, "<html><head><title>未登録局</title></head><body><span id=""jigyousha"">架空放送</span>" &
                          "<span id=""stime"">2016/05/03 10:00:00</span><span id=""duration"">600</span></body></html>", Encoding.UTF8)
        Allow_modify_PlayerIP = 1
        ' Player_IP becomes a comma-separated list whose second entry is the program's own server,
        ' so unknown.htm is handled as a player page.
        Player_IP = "192.0.2.1:80, 127.0.0.1:" & S_wwwport
        Try
            TestProgram.OpenIE(TestProgram.Url & "unknown.htm")
            TestProgram.Expect(Function() TestProgram.Form.LabelJKwarning.Visible)
            Assert.Equal("架空放送", IEplayer_jigyousha)
            Assert.Equal("", IEplayer_jknum)
        Finally
            Allow_modify_PlayerIP = 0
            jk_warning = 0
            TestProgram.Run(Sub() TestProgram.Form.LabelJKwarning.Visible = False)
            File.Delete(page)
        End Try
    End Sub

    <Fact>
    Public Sub Closing_the_top_page_after_a_minimized_start_ends_the_program()
        ' Closing first matters because Close deletes form_status.txt and the file written next is
        ' read only when the form starts.
        TestProgram.Close()
        File.WriteAllText(Path.Combine(TestProgram.Folder, "form_status.txt"),
                          "CheckBoxStartURL = true" & vbCrLf & "TextBoxStartURL = " & TestProgram.ArecX6 & "index.html" & vbCrLf)
        Try
            TestProgram.Start()
            ' With the start URL checked, the top page opens by itself; the test waits until
            ' min_start reaches 2 and IEappl is set.
            TestProgram.Expect(Function() min_start = 2 AndAlso IEappl IsNot Nothing)
            TestProgram.CloseIE()
            TestProgram.Expect(Function() log1.Contains("ArecX6トップページが閉じられたのでNico2AreXを終了します"))
            TestProgram.Expect(Function() Not TestProgram.Form.Visible)
        Finally
            Nico2AreX_started = 0
            min_start = 0
            File.Delete(Path.Combine(TestProgram.Folder, "form_status.txt"))
        End Try
    End Sub
End Class
