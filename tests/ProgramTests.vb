Imports System.Text

''' <summary>
''' Start-up, the settings files, the HTTP server and the comment JSON.
''' </summary>
Public Class ProgramTests
    ''' <summary>
    ''' No Dispose follows, so the form stays open for the next test, and Start reuses it.
    ''' </summary>
    Public Sub New()
        TestProgram.Start()
    End Sub

    <Fact>
    Public Sub Form1_starts_with_the_digit_set_the_ini_and_the_http_server()
        Assert.Contains("imageフォルダから数値画像セットを読み込みました", log1)
        Assert.Contains("設定ファイルとして Nico2AreX.ini を読み込みました", log1)
        ' 39997 is the port in TestProgram.Url, which every HTTP test relies on.
        Assert.Equal(39997, S_wwwport)
        ' Each of the ten digit images must be loaded as a single-channel matrix 19 pixels high.
        For i As Integer = 0 To 9
            Assert.Equal(1, nMat(i).Channels())
            Assert.Equal(19, nMat(i).Height)
        Next
        ' This check polls the form's log box rather than log1, for up to 20 seconds.
        TestProgram.Expect(Function() TestProgram.Form.TextBoxLog.Text.Contains("httpサーバーを起動しました"))
    End Sub

    <Fact>
    Public Sub Read_form_status_restores_boxes_url_and_player_ip()
        Dim fn As String = Path.Combine(TestProgram.Folder, "form_status.txt")
        ' The lines mix spaces around "=" and none, the URL holds "=" and "&" in its query, and
        ' one key is unknown; the expected results show that only the first "=" splits a line and
        ' that the unknown key is skipped without error.
        File.WriteAllText(fn, "CheckBoxStartURL = true" & vbCrLf & "CheckBoxProxy=false" & vbCrLf &
                          "TextBoxStartURL = http://127.0.0.1:8090/index.html?a=1&b=2" & vbCrLf &
                          "TextBoxPlayerIP=10.0.0.9:80" & vbCrLf & "unknown = 1" & vbCrLf, Encoding.GetEncoding("shift_jis"))
        Try
            TestProgram.Run(Sub() TestProgram.Form.read_form_status())
            TestProgram.Run(Sub()
                                Dim f As Form1 = TestProgram.Form
                                Assert.True(f.CheckBoxStartURL.Checked)
                                Assert.False(f.CheckBoxProxy.Checked)
                                Assert.Equal("http://127.0.0.1:8090/index.html?a=1&b=2", f.TextBoxStartURL.Text)
                                Assert.Equal("10.0.0.9:80", f.TextBoxPlayerIP.Text)
                                Assert.Equal("10.0.0.9:80", Player_IP)
                                ' Unchecking the box and clearing the URL keeps a later Start from
                                ' opening that page by itself.
                                f.CheckBoxStartURL.Checked = False
                                f.TextBoxStartURL.Text = ""
                            End Sub)
        Finally
            File.Delete(fn)
        End Try
    End Sub

    <Fact>
    Public Sub Read_ini_takes_values_and_splits_the_ruby_script_path()
        Dim fn As String = Path.Combine(TestProgram.Folder, "Nico2AreX.ini")
        ' The original bytes are kept so the file is restored exactly, encoding included.
        Dim keep As Byte() = File.ReadAllBytes(fn)
        ' Each line tests one parse: text after ";" is dropped, parenthesised pairs are flattened,
        ' a script path with a space is split, a relative current folder is tried, and a value
        ' that is not a number is given.
        File.WriteAllText(fn, "wwwport = 40001 ; comment" & vbCrLf & "MIME_TYPE = (.htm,text/html),(.css,text/css)" & vbCrLf &
                          "ruby_cmd = C:\ruby\bin\ruby.exe" & vbCrLf & "ruby_rb = C:\jk\get comments.rb" & vbCrLf &
                          "ruby_current = relative\dir" & vbCrLf & "full_capture_multiby = x" & vbCrLf, Encoding.GetEncoding("shift_jis"))
        Try
            TestProgram.Run(Sub() TestProgram.Form.read_ini())
            Assert.Equal(40001, S_wwwport)
            Assert.Equal({".htm", "text/html", ".css", "text/css"}, S_MIME_TYPE)
            ' "C:\jk\get comments.rb" splits at its last backslash: the folder "C:\jk\" goes to
            ' r_cmd2 and "get comments.rb" to r_cmd3.
            Assert.Equal("C:\jk\", r_cmd2)
            Assert.Equal("get comments.rb", r_cmd3)
            Assert.Equal("", ruby_cmd)
            Assert.Equal("", r_current)
            ' The value "x" is not a number, and the test expects 1.0 here.
            Assert.Equal(1.0, full_capture_multiby)
        Finally
            File.WriteAllBytes(fn, keep)
            S_wwwport = 39997
            S_MIME_TYPE = Nothing
            r_cmd1 = ""
            r_cmd2 = ""
            r_cmd3 = ""
            ruby_cmd = "ruby JKCommentGetter.rb"
        End Try
    End Sub

    <Fact>
    Public Sub Mime_type_settings_set_the_content_type_of_served_files()
        Dim fn As String = Path.Combine(TestProgram.Folder, "Nico2AreX.ini")
        Dim keep As Byte() = File.ReadAllBytes(fn)
        Dim root As String = Path.Combine(TestProgram.Folder, "html")
        File.WriteAllText(Path.Combine(root, "f.xyz"), "x")
        ' This form has no leading dot and uses ":" inside the parentheses; MIME_TYPE_DEFAULT
        ' covers any extension not listed.
        File.WriteAllText(fn, "MIME_TYPE = (xyz:application/x-test)" & vbCrLf & "MIME_TYPE_DEFAULT = application/x-default" & vbCrLf)
        Try
            ' The MIME table is read at start, so the form is restarted to pick up the new file.
            TestProgram.Close()
            TestProgram.Start()
            Using wc As New Net.WebClient
                wc.DownloadString(TestProgram.Url & "f.xyz")
                Assert.Equal("application/x-test", wc.ResponseHeaders("Content-Type"))
                ' ".gif" is not listed in the new file, so the default type must be sent.
                wc.DownloadString(TestProgram.Url & "cbar_none.gif")
                Assert.Equal("application/x-default", wc.ResponseHeaders("Content-Type"))
            End Using
        Finally
            File.WriteAllBytes(fn, keep)
            File.Delete(Path.Combine(root, "f.xyz"))
            S_MIME_TYPE = Nothing
            S_MIME_TYPE_DEFAULT = ""
            ' Closing again makes the next test's Start read the restored ini and clear the MIME
            ' settings.
            TestProgram.Close()
        End Try
    End Sub

    <Fact>
    Public Sub Http_server_answers_files_and_error_pages()
        Dim root As String = Path.Combine(TestProgram.Folder, "html")
        File.WriteAllText(Path.Combine(root, "page.htm"), "<p>hello page</p>")
        Try
            ' Fetch decodes the answer as UTF-8 and strips a leading byte-order mark.
            Assert.Contains("hello page", TestProgram.Fetch("page.htm"))
            Using wc As New Net.WebClient
                ' The bytes are compared, so a binary file must reach the client unchanged.
                Assert.Equal(File.ReadAllBytes(Path.Combine(root, "cbar_none.gif")), wc.DownloadData(TestProgram.Url & "cbar_none.gif"))
            End Using
            Assert.Contains("<title>bad request</title>", TestProgram.FetchMissing("missing.htm"))
            ' "%5C" is an escaped backslash, so this path points at the ini file one folder above
            ' the html root; the answer must be the not-found page, and "wwwroot" must not appear
            ' in it.
            Dim outside As String = TestProgram.FetchMissing("..%5CNico2AreX.ini")
            Assert.DoesNotContain("wwwroot", outside)
            Assert.Contains("ページが見つかりません", outside)
            ' Once ERROR.html exists, it becomes the error page: %ERRORTITLE% and %ERRORMESSAGE%
            ' are filled in with the title and message that the built-in page showed before.
            File.WriteAllText(Path.Combine(root, "ERROR.html"), "<h1>%ERRORTITLE%</h1>%ERRORMESSAGE%")
            Assert.Contains("<h1>bad request</h1>ページが見つかりません", TestProgram.FetchMissing("missing.gif"))
        Finally
            File.Delete(Path.Combine(root, "page.htm"))
            File.Delete(Path.Combine(root, "ERROR.html"))
        End Try
    End Sub

    <Fact>
    Public Sub Http_server_answers_each_WI_call()
        ' The %20 in the query is decoded, so the log receives "written by test", and the call
        ' answers "OK".
        Assert.Equal("OK", TestProgram.Fetch("WI_WRITE_LOG.htm?temp=written%20by%20test").Trim())
        Assert.Contains("written by test", TestProgram.Fetch("WI_SHOW_LOG.htm"))
        IEplayer_nicoComment = "<chat date=""1"">c</chat>"
        Assert.Contains("<chat date=""1"">c</chat>", TestProgram.Fetch("WI_GET_NICOCOMMENT.htm"))
        IEplayer_nicoComment = ""
        Assert.Equal(IEPlayer_nicoJSON, TestProgram.Fetch("WI_GET_NICOJSON.json").Trim())
        TestProgram.Run(Sub() TestProgram.Form.Timer1.Enabled = False) ' its ticks reset the player fields
        ' The value "jk5" is sent as the number 5 in the status.
        IEplayer_jknum = "jk5"
        IEplayer_stime = CDate("2016/05/01 21:00:00")
        IEplayer_duration = 1800
        video_playunixtime = -1
        Try
            Dim json As String = TestProgram.Fetch("WI_GET_PLAYERSTATUS.json").Trim()
            ' 1462104000 is the written clock time read as UTC minus nine hours;
            ' video_playunixtime = -1 appears as nowsec -1, and nicostatus is left unchecked
            ' because it changes.
            Assert.StartsWith("{""jknum"":5,""stime"":1462104000,""duration"":1800,""nowsec"":-1,""nicostatus"":", json)
            Assert.EndsWith(",""cbar"":""" & comment_gif_filename & """}", json)
            ' The .htm form gives the same values in the same order, separated by commas.
            Assert.StartsWith("5,1462104000,1800,-1,", TestProgram.Fetch("WI_GET_PLAYERSTATUS.htm"))
        Finally
            ' The player fields are reset before the timer is turned back on.
            IEplayer_jknum = ""
            IEplayer_stime = "1970/01/01"
            IEplayer_duration = 0
            TestProgram.Run(Sub() TestProgram.Form.Timer1.Enabled = True)
        End Try
    End Sub

    <Fact>
    Public Sub Nico2JSON_groups_comments_by_second_from_the_start()
        TestProgram.Run(Sub() TestProgram.Form.Timer1.Enabled = False) ' its ticks reset the player fields
        IEplayer_stime = CDate("2016/05/01 21:00:00")
        IEplayer_duration = 1800
        ' The distribution is cleared first, so the counts checked below come from this call
        ' alone.
        F_clear_comment_bunpu()
        comment_bunpu_count = 0
        Try
            ' With the start at 1462104000, the dates give offsets of 5, 5 and 69 seconds, and
            ' -1000 for the last comment, which comes before the start.
            Dim xml As String = "<?xml version=""1.0"" encoding=""UTF-8""?><packet>" & vbCrLf &
                "<chat thread=""1"" no=""1"" date=""1462104005"" mail=""184"">a</chat>" & vbCrLf &
                "<chat thread=""1"" no=""2"" date=""1462104005"">b ""q"" /</chat>" & vbCrLf &
                "<chat thread=""1"" no=""3"" date=""1462104069"">c</chat>" & vbCrLf &
                "<chat thread=""1"" no=""4"" date=""1462103000"">before</chat>" & vbCrLf & "</packet>" & vbCrLf
            ' The two comments at 5 s are grouped under "5"; the quotes and the slash are escaped
            ' as \" and \/, and the comment before the start is dropped.
            Assert.Equal("{""5"":[""a"",""b \""q\"" \/""],""69"":[""c""]}", Nico2JSON(xml))
            ' Both comments at 5 s fall in bucket 0 and the one at 69 s in bucket 1, so the count
            ' is 3, not 4.
            Assert.Equal({2, 1}, {comment_bunpu(0), comment_bunpu(1)})
            Assert.Equal(3, comment_bunpu_count)
            ' Input with no dated chat elements gives an empty string, not "{}".
            Assert.Equal("", Nico2JSON("<chat/>"))
        Finally
            IEplayer_stime = "1970/01/01"
            IEplayer_duration = 0
            F_clear_comment_bunpu()
            comment_bunpu_count = 0
            TestProgram.Run(Sub() TestProgram.Form.Timer1.Enabled = True)
        End Try
    End Sub
End Class
