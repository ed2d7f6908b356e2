Imports System.Net
Imports System.Threading
Imports System.IO
Imports System.Text
Imports System.Web


Public Class WebRemocon
    ''' <summary>
    ''' Set True just before the listener is started and back to False when starting fails or
    ''' requestStop runs, so it tracks whether Web_Start last succeeded rather than whether requests
    ''' are being served at this instant.
    ''' </summary>
    Public _isWebStart As Boolean = False   '稼働しているかどうか
    ''' <summary>
    ''' Created in Web_Start and aborted in requestStop; it stays Nothing if Web_Start never ran or
    ''' exited on the port-zero check.
    ''' </summary>
    Dim _listener As HttpListener = Nothing
    Dim _wwwroot As String = ""
    Dim _wwwport As Integer = 0
    ''' <summary>
    ''' Fallback content type used when get_mimetype finds no match; when empty, the built-in
    ''' extension switch in OnRequested decides instead.
    ''' </summary>
    Public _MIME_TYPE_DEFAULT As String = ""

    '-----------------------------------------
    ' クラス初期化
    '-----------------------------------------
    Public Sub New(ByVal wwwroot As String, wwwport As Integer)
        _wwwroot = wwwroot
        _wwwport = wwwport
    End Sub

    ''' <summary>
    ''' Each entry has the form "ext:mimetype" with the extension written without its dot, for
    ''' example "mp4:video/mp4"; when Nothing, the table lookup is skipped entirely.
    ''' </summary>
    Public _MIME_TYPE() As String

    ''' <summary>
    ''' Resolves both the document root and the requested file to absolute paths and accepts the
    ''' file only if its path lies under the root, which rejects requests whose "..\" segments climb
    ''' out of it.
    ''' </summary>
    Private Function is_under_wwwroot(ByVal fname As String) As Boolean
        Try
            ' Appending "\" and then making sure a separator ends the path keeps "C:\www" from
            ' matching "C:\wwwx\a.html": the prefix compared is "C:\www\", which "C:\wwwx\" does
            ' not start with.
            Dim basedir As String = System.IO.Path.GetFullPath(_wwwroot + "\")
            If Not basedir.EndsWith(System.IO.Path.DirectorySeparatorChar) Then
                basedir += System.IO.Path.DirectorySeparatorChar
            End If
            Dim fullpath As String = System.IO.Path.GetFullPath(fname)
            Return fullpath.StartsWith(basedir, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            ' GetFullPath throws on malformed paths, such as ones with illegal characters, and
            ' such a request is then treated as outside the root.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Takes everything after the last dot as the extension and returns the mapped type from
    ''' _MIME_TYPE, or "" when there is no dot, the name ends with a dot, or no entry matches.
    ''' </summary>
    Private Function get_mimetype(url As String) As String
        Dim mimetype As String = ""
        Dim i As Integer = url.LastIndexOf(".")
        If i >= 0 Then
            Dim ext As String = url.Substring(i)
            ' ext.Length > 1 rejects a trailing dot: for "/a." the extension would be "." alone
            ' and nothing is looked up.
            If url.Length - i = ext.Length And ext.Length > 1 Then
                ext = ext.Substring(1)
                If _MIME_TYPE Is Nothing = False Then
                    For i = 0 To _MIME_TYPE.Length() - 1
                        ' An entry with no colon or with more than one, such as "x:a:b", splits
                        ' into something other than two parts and is skipped; the extension
                        ' comparison is case-sensitive, so "PNG" does not match "png".
                        Dim spl() As String = _MIME_TYPE(i).Split(":"c)
                        If spl Is Nothing = False AndAlso spl.Length() = 2 Then
                            If ext = spl(0) Then
                                mimetype = spl(1)
                                Exit For
                            End If
                        End If
                    Next
                End If
            End If
        End If
        Return mimetype
    End Function
    ''' <summary>
    ''' Prefers an ERROR.html template in the document root, filling its %ERRORTITLE% and
    ''' %ERRORMESSAGE% placeholders and blanking %ERRORRELOAD%; otherwise it builds a minimal page
    ''' whose meta charset follows HTML_OUT_CHARACTER_CODE.
    ''' </summary>
    Function ERROR_PAGE(ByVal title As String, ByVal body As String, Optional ByVal a As Integer = 0) As String
        Dim resbody As String = ""
        'ドキュメントルート+ERROR.htmlがあるか
        If file_exist(_wwwroot + "\ERROR.html") = 1 Then
            resbody = ReadAllTexts(_wwwroot + "\ERROR.html")
            resbody = resbody.Replace("%ERRORTITLE%", title)
            resbody = resbody.Replace("%ERRORMESSAGE%", body)
            resbody = resbody.Replace("%ERRORRELOAD%", "")
        Else
            resbody += "<!doctype html>" + vbCrLf
            resbody += "<html>" + vbCrLf
            resbody += "<head>" + vbCrLf
            resbody += "<title>" + title + "</title>" + vbCrLf
            resbody += "<meta http-equiv=""Content-Type"" content=""text/html; charset=" + HTML_OUT_CHARACTER_CODE + """ />" + vbCrLf
            resbody += "</head>" + vbCrLf
            resbody += "<body>" + vbCrLf
            resbody += body + vbCrLf
            resbody += "<br><br>" + vbCrLf
            resbody += "</body>" + vbCrLf
            resbody += "</html>" + vbCrLf
        End If
        Return resbody
    End Function

    Public Sub requestStop()
        ' The flag is cleared before Abort, so it reads False even if Abort throws; when _listener
        ' is still Nothing the resulting exception is only logged.
        _isWebStart = False
        Try
            _listener.Abort()
        Catch ex As Exception
            log1write(ex.Message)
        End Try
    End Sub
    Public Sub Web_Start()
        ' A port of zero means none was configured, so no listener is created and _listener stays
        ' Nothing.
        If _wwwport = 0 Then
            log1write("【エラー】httpサーバーの起動に失敗しました。" + vbCrLf + "httpポートを指定してこのアプリを再起動してください")
            MsgBox("【エラー】httpサーバーの起動に失敗しました。" + vbCrLf + "httpポートを指定してこのアプリを再起動してください")
            Exit Sub
        End If
        Try
            _isWebStart = True
            ' The "+" prefix listens on every host name for the port; on Windows this usually
            ' needs administrator rights or a URL reservation, which is why the failure message
            ' below points to running web.bat as administrator.
            Dim url As String = "http://+:" & _wwwport & "/"
            ' HttpListenerオブジェクトを作成する
            _listener = New HttpListener()
            ' リッスンするプレフィックスを追加する
            _listener.Prefixes.Add(url)
            'httpサーバーを起動する
            _listener.Start()
            ' The listener is passed as the async state so that OnRequested can recover it from
            ' the IAsyncResult without reading the field.
            _listener.BeginGetContext(AddressOf OnRequested, _listener)
        Catch ex As Exception
            _isWebStart = False
            log1write("【エラー】HTTPサーバの開始に失敗しました。" +
             "web.batを管理者権限で実行してから再起動してください" + vbCrLf + ex.Message)
            MsgBox("【エラー】HTTPサーバの開始に失敗しました。" + vbCrLf +
                   "web.batを管理者権限で実行してから再起動してください" + vbCrLf + ex.Message)
        End Try
    End Sub

    '----------------------------------------------------------------------
    '   クライアントの要求を非同期で受け付ける
    '----------------------------------------------------------------------
    Sub OnRequested(ByVal result As IAsyncResult)
        ' Each call handles exactly one request and queues the next BeginGetContext first, so the
        ' server keeps accepting connections while this one is being served.
        Try
            ' コールバックでHttpListenerオブジェクトを取得する
            Dim listener As HttpListener = CType(result.AsyncState, HttpListener)
            'クライアントの要求を非同期で受け付ける
            listener.BeginGetContext(AddressOf OnRequested, listener)
            '停止中か調べる
            If listener.IsListening = False Then
                ' After Abort the callback still fires once; returning here ends the accept chain,
                ' although the BeginGetContext above may already have thrown into the outer Catch.
                log1write("listening finished.")
                Return
            End If
            ' 接続を受け付ける
            Dim resbody As String = ""
            Dim context As HttpListenerContext = listener.EndGetContext(result)
            Dim extension As String = GetExtensionFromURL(context.Request.RawUrl)
            Dim request As System.Net.HttpListenerRequest = Nothing
            Dim response As System.Net.HttpListenerResponse = Nothing

            Try
                request = context.Request
                response = context.Response
                ' The wildcard CORS header lets pages from any origin read every response,
                ' including the WI_ status endpoints.
                response.AppendHeader("Access-Control-Allow-Origin", "*")
                'コンテントタイプの設定
                Dim mimetype As String = get_mimetype(request.Url.LocalPath)
                Dim ext As String = System.IO.Path.GetExtension(request.Url.LocalPath).ToLower()
                ' The content type is chosen in order: a _MIME_TYPE match, then
                ' _MIME_TYPE_DEFAULT, then this switch, whose Case Else guarantees a non-empty
                ' result, for example "/app.js" with no table entry becomes "text/javascript".
                If mimetype.Length <= 0 AndAlso _MIME_TYPE_DEFAULT.Length > 0 Then
                    mimetype = _MIME_TYPE_DEFAULT
                End If

                If mimetype.Length = 0 Then
                    Select Case ext
                        Case "", ".html", ".htm"
                            mimetype = "text/html"
                        Case ".js"
                            mimetype = "text/javascript"
                        Case ".css"
                            mimetype = "text/css"
                        Case ".m3u8", ".m3u"
                            mimetype = "application/x-mpegURL"
                        Case ".json"
                            mimetype = "application/json"
                        Case ".png"
                            mimetype = "image/png"
                        Case ".jpg"
                            mimetype = "image/jpg"
                        Case ".gif"
                            mimetype = "image/gif"
                        Case ".ico"
                            mimetype = "image/x-icon"
                        Case ".vtt"
                            mimetype = "text/vtt"
                        Case Else
                            mimetype = "text/plain"
                    End Select
                End If


                If mimetype.Length > 0 Then
                    response.ContentType = mimetype
                End If

                'リクエストされたファイル名を生成
                Dim fname As String = _wwwroot + request.Url.LocalPath.Replace("/", "\")
                ' A path ending in a backslash is a directory request, so "/" becomes
                ' "<root>\index.html" and "/sub/" becomes "<root>\sub\index.html".
                Dim i As Integer = fname.LastIndexOf("\")
                If i >= 0 And i + 1 = fname.Length Then
                    fname += "index.html"
                End If
                Dim tempst As String = ""
                If response.ContentType Is Nothing = False AndAlso response.ContentType.Length > 0 Then
                    tempst = "(" + response.ContentType + ")"
                End If
                If admin = 1 Then
                    log1write(request.Url.LocalPath + "へのリクエストがありました。" + tempst)
                End If
                Dim localpath As String = request.Url.LocalPath
                Dim theext As String = System.IO.Path.GetExtension(fname).ToLower()
                ' IndexOf(".htm") matches both ".htm" and ".html"; only these and ".json" go
                ' through the text path, where WI_ endpoints and charset handling apply, while
                ' every other extension is sent as raw bytes.
                If theext.IndexOf(".htm") >= 0 Or theext = ".json" Then
                    ' Concatenating "" turns a missing temp query parameter (Nothing) into an
                    ' empty string.
                    Dim temps As String = System.Web.HttpUtility.ParseQueryString(context.Request.Url.Query)("temp") & ""
                    Dim word As String = ""
                    Dim textoutput As String = ""
                    Dim fhome As Integer = 0
                    ' Any path containing "/WI_" is treated as an endpoint call; the name is "WI_"
                    ' plus the part instr_pickup_para returns after "/WI_" up to ".", so
                    ' "/WI_SHOW_LOG.html" yields "WI_SHOW_LOG".
                    If localpath.IndexOf("/WI_") >= 0 Then
                        word = "WI_" + instr_pickup_para(localpath, "/WI_", ".", 0)
                        Select Case word
                            Case "WI_SHOW_LOG"     'ログ情報表示
                                textoutput = WI_SHOW_LOG()
                                fhome = 1
                            Case "WI_WRITE_LOG"     'ログ書き込み
                                ' With a blank temp value, fhome stays 0 and the request falls
                                ' through to an ordinary file lookup, which normally ends in a
                                ' 404.
                                If Trim(temps).Length > 0 Then
                                    log1write(temps)
                                    textoutput = "OK"
                                    fhome = 1
                                End If
                            Case "WI_GET_NICOCOMMENT"   'ニコニコのコメント
                                textoutput = WI_GET_NICOCOMMENT()
                                fhome = 1
                            Case "WI_GET_NICOJSON"   'ニコニコのコメントのJSON
                                textoutput = WI_GET_NICOJSON()
                                fhome = 1
                            Case "WI_GET_PLAYERSTATUS"
                                textoutput = WI_GET_PLAYERSTATUS(theext)
                                fhome = 1
                            Case Else
                        End Select
                    End If

                    'ファイルデータ構築
                    Dim filedata As String = ""
                    ' fhome = 1 marks an endpoint as handled even when it returns "", so an empty
                    ' log still answers 200 with an empty body instead of searching the disk.
                    If textoutput.Length > 0 Or fhome = 1 Then
                        filedata = textoutput
                    Else
                        Dim fexist As String = ""
                        If is_under_wwwroot(fname) AndAlso System.IO.File.Exists(fname) Then
                            fexist = ReadAllTexts(fname)
                        End If
                        ' An existing but empty file is indistinguishable from a missing one here
                        ' and is answered with 404.
                        If fexist.Length > 0 Then
                            filedata = fexist
                        Else
                            response.StatusCode = 404
                            filedata = ERROR_PAGE("bad request", "ページが見つかりません")
                            log1write(fname + "が見つかりませんでした")
                        End If
                    End If

                    Try
                        response.AppendHeader("X-Content-Type-Options", "nosniff")
                    Catch ex As Exception
                        log1write("【エラー】レスポンスヘッダーの追加に失敗しました。" + ex.Message)
                    End Try

                    'htmlを書き込み
                    If html_publish_method = 1 Then
                        Try
                            ' In this mode the text is encoded with the configured charset, and
                            ' WriteLine appends a newline after the body.
                            Dim tempsw As StreamWriter = New System.IO.StreamWriter(response.OutputStream, System.Text.Encoding.GetEncoding(HTML_OUT_CHARACTER_CODE))
                            tempsw.WriteLine(filedata)
                            tempsw.Flush()
                            tempsw.Close()
                        Catch ex As Exception
                            log1write("【エラー】HTML出力に失敗しました(StreamWriter)" + localpath + " " + ex.Message)
                        End Try
                    Else
                        Dim wrtbin() As Byte = Nothing
                        Select Case HTML_OUT_CHARACTER_CODE.ToLower()
                            ' The body is always sent as UTF-8 in this mode, so a Shift_JIS
                            ' setting has its "charset=Shift_JIS" meta rewritten to UTF-8 to match
                            ' the bytes; the Replace is case-sensitive and misses other spellings.
                            Case "shift_jis", "sjis"  'Shift_JISを返すフリをする
                                filedata = filedata.Replace("charset=Shift_JIS", "charset=UTF-8")
                        End Select
                        wrtbin = Encoding.UTF8.GetBytes(filedata)
                        Try
                            response.OutputStream.Write(wrtbin, 0, wrtbin.Length)
                        Catch ex As Exception
                            log1write("【エラー】HTML出力に失敗しました。" + localpath + " " + ex.Message)
                            ' A single retry after 50 ms is attempted; a second failure is logged
                            ' and the response is still closed below.
                            Thread.Sleep(50)
                            Try
                                response.OutputStream.Write(wrtbin, 0, wrtbin.Length)
                                log1write("【リトライ】HTML再出力に成功しました")
                            Catch ex2 As Exception
                                log1write("【エラー】HTML再出力に失敗しました。" + ex2.Message)
                            End Try
                        End Try
                    End If
                Else
                    'ファイルが存在するか確認
                    If is_under_wwwroot(fname) AndAlso System.IO.File.Exists(fname) Then
                        'ファイル読み込み
                        'ファイルが存在する
                        Dim wrtbin() As Byte
                        ' The whole file is read into memory before writing, so large files are
                        ' held in full for the length of the transfer.
                        wrtbin = ReadAllBytes(fname)
                        '書き込んで転送
                        Try
                            response.OutputStream.Write(wrtbin, 0, wrtbin.Length)
                        Catch ex As Exception
                            log1write("【エラー】" + fname + "のバイトデータ送信に失敗しました。" + ex.Message)
                            Thread.Sleep(50)
                            Try
                                response.OutputStream.Write(wrtbin, 0, wrtbin.Length)
                                log1write("【リトライ】" + fname + "のバイトデータ再送信に成功しました")
                            Catch ex2 As Exception
                                log1write("【エラー】" + fname + "のバイトデータ再送信に失敗しました。" + ex2.Message)
                            End Try
                        End Try
                    Else
                        'ファイルが存在しない
                        response.StatusCode = 404
                        Dim wrtbin() As Byte
                        ' The 404 page is encoded as UTF-8 regardless of html_publish_method.
                        wrtbin = Encoding.UTF8.GetBytes(ERROR_PAGE("bad request", "ページが見つかりません"))
                        Try
                            response.OutputStream.Write(wrtbin, 0, wrtbin.Length)
                        Catch ex As Exception
                            log1write("【エラー】HTML出力に失敗しました[2]。" + ex.Message)
                        End Try
                        log1write(fname + "が見つかりませんでした")
                    End If
                End If
                Try
                    ' The response is closed here and again in Finally so that it is released even
                    ' when an HttpListenerException skips these lines; any repeated close error is
                    ' caught.
                    response.Close()
                Catch ex As Exception

                End Try
                Try
                    context.Response.Close()
                Catch ex As Exception

                End Try
            Catch ex As System.Net.HttpListenerException
                log1write(ex.Message)
                log1write(ex.StackTrace)
            Finally
                Try
                    If response Is Nothing = False Then
                        response.Close()
                    End If
                    If context Is Nothing = False Then
                        context.Response.Close()
                    End If
                Catch ex As Exception
                    log1write(ex.ToString())
                End Try
            End Try
        Catch ex As Exception
            log1write(ex.ToString())
        End Try
    End Sub

    Function WI_SHOW_LOG() As String
        Return log1
    End Function
    Function WI_GET_NICOCOMMENT() As String
        Return IEplayer_nicoComment
    End Function
    Function WI_GET_NICOJSON() As String
        Return IEPlayer_nicoJSON
    End Function
    Function WI_GET_PLAYERSTATUS(ByVal pext As String) As String
        Dim resdata As String = ""

        ' "jk" is stripped and Val parses the leading digits, so "jk101" gives 101 and a value
        ' with no leading digits gives 0.
        Dim startjk As Integer = CInt(Val(IEplayer_jknum.Replace("jk", "")))

        ' pext is the extension of the requested file, so "/WI_GET_PLAYERSTATUS.json" gets a JSON
        ' object while ".html" gets the same seven fields, in the same order, as one
        ' comma-separated line.
        If pext = ".json" Then
            resdata += "{"
            resdata += """jknum"":" + startjk.ToString() + ","
            resdata += """stime"":" + time2unix(IEplayer_stime).ToString() + ","
            resdata += """duration"":" + IEplayer_duration.ToString() + ","
            resdata += """nowsec"":" + video_playunixtime.ToString() + ","
            resdata += """nicostatus"":" + IEplayer_nicoStatus.ToString() + ","
            ' String fields are inserted between quotes without escaping, so a quote or comma in
            ' nico_status_str or comment_gif_filename changes how the output parses.
            resdata += """nicostatusstr"":""" + nico_status_str + ""","
            resdata += """cbar"":""" + comment_gif_filename + """"
            resdata += "}"

        Else
            resdata += startjk.ToString() + ","
            resdata += time2unix(IEplayer_stime).ToString() + ","
            resdata += IEplayer_duration.ToString() + ","
            resdata += video_playunixtime.ToString() + ","
            resdata += IEplayer_nicoStatus.ToString() + ","
            resdata += nico_status_str + ","
            resdata += comment_gif_filename

        End If
        Return resdata
    End Function

End Class
