' Reads the player's elapsed time (six digits, hh:mm:ss) from a screen capture by
' template-matching grayscale digit images. Get_playTime captures either the player window or a
' screen rectangle, then crops it to a strip 140*dpi pixels wide. It matches zeros first to find
' the digit row, then digits 1 to 9, and orders all hits by x to build the seconds value. When
' fewer than six digits are found, it estimates from the last good reading if that reading is
' under 5 seconds old. F_set_font chooses a template folder by matching its 0.bmp and loads nMat.
' Get_playTime calls it on its 16th and 46th pass while font_searched is 0.
Option Explicit On
Imports OpenCvSharp
Imports OpenCvSharp.Extensions
Module M_テンプレート検索
    ''' <summary>
    ''' Each slot records the x position of one matched digit and its value. n = -1 marks an empty
    ''' slot.
    ''' </summary>
    Public Structure hms_structure
        Implements IComparable
        Dim x As Integer 'x座標
        Dim n As Integer '数値
        'xが昇順に並ぶよう設定
        Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
            Return Me.x.CompareTo(CType(obj, hms_structure).x)
        End Function
    End Structure
    ''' <summary>
    ''' Status text for the caller. It holds a partial reading such as "01:2x:xx", "" when nothing
    ''' matched, or "ok" after a success if it previously held more than 3 characters.
    ''' </summary>
    Public LabelReadNumbers_str As String = ""
    ''' <summary>
    ''' Returns the elapsed seconds, or -1 when neither a reading nor a recent estimate exists.
    ''' </summary>
    Public Function Get_playTime(title As String) As Integer 'タイトルからプレーヤーを検索し再生時間を取得
        Dim playTime As Integer = -1
        Dim i, k As Integer
        Dim c_hms(15) As hms_structure 'h時m分s秒の数値情報本体
        For i = 0 To 15
            ' Empty slots get a huge x so that sorting by x always leaves them after every real
            ' hit. Slot k is therefore always the first empty one.
            c_hms(i).x = 9999999
            c_hms(i).n = -1
        Next
        Dim window_err_flg As Integer = 0 'プレーヤーウィンドウが取得できなかった場合は1
        Try
            If title.Length > 0 Then
                Dim full_capture_flg As Integer = 0
                Dim srcBmp As Bitmap = Nothing
                If full_capture = 0 Then
                    srcBmp = F_get_window_bmp2(title)
                Else
                    ' With a full-screen capture and no known position, the whole screen is
                    ' scanned and the position found is stored in full_x/full_y. Later calls grab
                    ' only a rectangle 140*dpi wide and one digit high at that point. This path
                    ' needs nMat(0) loaded; otherwise the exception is logged by the outer Catch.
                    If full_x < 0 Or full_y < 0 Then
                        full_capture_flg = 1
                        srcBmp = F_get_window_bmp3(0, 0, -1, -1) 'フルスクリーン取得
                    Else
                        srcBmp = F_get_window_bmp3(full_x, full_y, Int(140 * dpi_multiby), nMat(0).Height)
                    End If
                End If
                If Not (srcBmp Is Nothing) Then
                    Dim srcMat As Mat = Nothing
                    srcMat = BitmapConverter.ToMat(srcBmp)
                    ' The capture is released once converted, unless the debug view still shows it.
                    Dim capMat As Mat = srcMat
                    If debug_mode <> 1 Then srcBmp.Dispose()
                    If full_capture = 0 Then
                        ' Until the row is known, the full height of the left 140*dpi columns is
                        ' scanned. After that, only the row at time_y is scanned. For example, at
                        ' dpi 1.5 the strip is Int(210) = 210 pixels wide.
                        If time_leftx < 0 Or time_y < 0 Then
                            srcMat = srcMat(New OpenCvSharp.Rect(0, 0, Int(140 * dpi_multiby), srcMat.Height))
                        Else
                            srcMat = srcMat(New OpenCvSharp.Rect(0, time_y, Int(140 * dpi_multiby), nMat(0).Height))
                        End If

                    End If
                    ' The templates are grayscale too, so both inputs to MatchTemplate have the
                    ' same type.
                    Cv2.CvtColor(srcMat, srcMat, ColorConversionCodes.BGR2GRAY) '白黒画像に変換
                    If debug_mode = 1 Then
                        Form1.PictureBox1.Image = BitmapConverter.ToBitmap(srcMat)
                        Form1.PictureBox1.Refresh()
                    End If
                    If font_searched = 0 Then
                        ' The counter starts at 0, so detection runs on the 16th and 46th pass.
                        ' After the second try, font_searched is set to 1 even if no folder
                        ' matched. F_set_font then leaves "image" (5 characters) in
                        ' number_bmp_folder, which the length check treats as failure and exits.
                        If font_search_counter = 15 Then
                            log1write("【システム】フォント環境を調整しています")
                            F_set_font(srcMat)
                        ElseIf font_search_counter = 45 Then
                            log1write("【システム】フォント環境を調整しています(2回目)")
                            F_set_font(srcMat)
                            font_searched = 1
                            If number_bmp_folder.Length <= 5 Then
                                log1write("【重大エラー】フォント環境調整に失敗しました。imageフォルダ内にこのPC環境に合った数値画像セットフォルダが存在しない可能性があります")
                                MsgBox("数値画像セットが見つかりませんでした。" & vbCrLf & " 環境に合ったフォントセットフォルダをimageフォルダ内に設置してください")
                                Application.Exit()
                            End If
                        End If
                        font_search_counter += 1
                    End If
                    'テンプレートマッチ:左からx座標を取得
                    Dim templete_out() As XYstructure = Templete_match(srcMat, nMat(0))
                    If Not (templete_out Is Nothing) Then
                        Array.Sort(templete_out) 'x軸を昇順に並び替え
                        time_leftx = templete_out(0).x
                        If full_capture_flg = 1 Then
                            full_x = templete_out(0).x
                            full_y = templete_out(0).y
                        End If
                        ' At most six zeros are kept, in slots 0 to 5 in ascending x. Any further
                        ' hits are ignored.
                        For ib As Integer = 0 To templete_out.Length - 1
                            If ib < 6 Then
                                c_hms(ib).n = 0
                                c_hms(ib).x = templete_out(ib).x
                            End If
                        Next
                        'すべての数値が見つかっていない場合はもう少し調べる
                        If chk_c_hms(c_hms) < 6 Then
                            ' On first detection the image is cut to the row of the zeros, so the
                            ' searches for 1 to 9 scan only that strip. A full-screen capture keeps
                            ' the whole row, where the zeros were found.
                            If time_y < 0 Then 'まだtime_yがセットされていない場合(初検出の場合)
                                time_y = templete_out(0).y
                                srcMat = srcMat(New OpenCvSharp.Rect(0, time_y, If(full_capture_flg = 1, srcMat.Width, Int(140 * dpi_multiby)), nMat(0).Height))
                            End If
                            'すでに数字が見つかっている場合、以降の数字は調べなくてもよし
                            k = chk_c_hms(c_hms)
                            For ib As Integer = 1 To 9
                                templete_out = Templete_match(srcMat, nMat(ib))
                                If Not (templete_out Is Nothing) Then
                                    For ic As Integer = 0 To templete_out.Length - 1
                                        Try
                                            ' Each hit is stored and the array is re-sorted, so
                                            ' the filled slots stay in front in left-to-right
                                            ' order. Exit For leaves only this digit's loop, so
                                            ' later digits can still fill slots 6 to 15. Slot 16
                                            ' would be out of range.
                                            c_hms(k).x = templete_out(ic).x
                                            c_hms(k).n = ib
                                            k += 1
                                            Array.Sort(c_hms) 'x軸を昇順に並び替え
                                            ' The search stops once six digits lie within 150
                                            ' pixels. For example, hits at x 2 to 120 span 118 and
                                            ' stop it.
                                            If k >= 6 And (c_hms(5).x - c_hms(0).x) < 150 Then
                                                Exit For
                                            End If
                                        Catch ex As Exception
                                            log1write("【エラー】数値が多く見つかりすぎました。k=" + k.ToString)
                                            Exit For
                                        End Try

                                    Next
                                End If
                            Next
                        End If
                    Else
                        log1write("数値が認識できませんでした")
                    End If
                    ' srcMat may be a crop of the original capture, so capMat, the full image, is
                    ' disposed separately.
                    srcMat.Dispose()
                    capMat.Dispose()
                Else
                    log1write("プレーヤーウィンドウが取得できませんでした")
                    window_err_flg = 1
                End If
            Else
                window_err_flg = 1
                log1write("プレーヤーウィンドウ名が指定されていません")
            End If
        Catch ex As Exception
            log1write("【エラー】再生時間取得中にエラーが発生しました。" + ex.Message)
        End Try
        If chk_c_hms(c_hms) >= 6 Then
            ' The six leftmost slots are read as H H M M S S. For digits 0,1,2,3,4,5 the result is
            ' 5 + 4*10 + 3*60 + 2*600 + 1*3600 + 0 = 5025 seconds, which is 01:23:45.
            playTime = c_hms(5).n + c_hms(4).n * 10 + c_hms(3).n * 60 + c_hms(2).n * 600 + c_hms(1).n * 3600 + c_hms(0).n * 3600 * 10
            template_lastunixtime = time2unix(Now)
            template_lastsec = playTime
            If LabelReadNumbers_str.Length > 3 Then
                LabelReadNumbers_str = "ok"
            End If
            font_searched = 1
        Else
            If window_err_flg = 0 Then
                ' Shows the digits that were found, with each -1 (missing) shown as x.
                LabelReadNumbers_str = c_hms(0).n.ToString + c_hms(1).n.ToString + ":" + c_hms(2).n.ToString + c_hms(3).n.ToString + ":" + c_hms(4).n.ToString + c_hms(5).n.ToString
                LabelReadNumbers_str = LabelReadNumbers_str.Replace("-1", "x")
                If LabelReadNumbers_str = "xx:xx:xx" Then
                    LabelReadNumbers_str = ""
                End If
            End If
            ' The positions are cleared so that the next call searches the whole strip or the
            ' whole screen again.
            time_leftx = -1
            time_y = -1
            full_x = -1
            full_y = -1
            Dim err_cnt As Integer = 0
            ' If the last good reading is at most 5 seconds old and a URL is set, the elapsed
            ' wall-clock seconds are added to it. For example, reading 100 at Unix time T, asked
            ' again at T+3, gives 103. The check after that stops the estimate from going below
            ' the last reading if the clock steps back.
            If template_lastsec >= 0 And IEplayer_URL.Length > 0 Then
                Dim nu As Integer = time2unix(Now)
                If nu - template_lastunixtime <= 5 Then
                    playTime = template_lastsec + (nu - template_lastunixtime)
                    If playTime < template_lastsec Then
                        playTime = template_lastsec
                    End If
                    err_cnt = 1
                End If
            End If
            ' Without a recent reading, the stored value is dropped so later failures return -1
            ' instead of extrapolating.
            If err_cnt = 0 Then
                template_lastunixtime = 0
                template_lastsec = -1
            End If
        End If

        Return playTime
    End Function
    ''' <summary>
    ''' Counts the slots whose digit value is set (n &gt;= 0).
    ''' </summary>
    Private Function chk_c_hms(c_hms() As hms_structure) As Integer
        Dim ret_int As Integer = 0
        If Not (c_hms Is Nothing) Then
            For ia As Integer = 0 To c_hms.Length - 1
                If c_hms(ia).n >= 0 Then
                    ret_int += 1
                End If
            Next
        End If
        Return ret_int
    End Function
    ''' <summary>
    ''' Scores every placement of Tmp over src with normalised correlation, then zeroes every score
    ''' below 0.85. Rows are scanned top to bottom. Every positive pixel in the first row that has
    ''' any becomes one hit, with the x,y of the template's top-left corner. It returns Nothing when
    ''' nothing scores above the threshold.
    ''' </summary>
    Public Function Templete_match(ByVal src As Mat, ByVal Tmp As Mat)
        Dim result As New Mat
        Dim found() As XYstructure = Nothing
        'srcが入力画像 Tmpがテンプレート画像 resultが返されるマッチング結果
        Cv2.MatchTemplate(src, Tmp, result, TemplateMatchModes.CCoeffNormed)
        Cv2.Threshold(result, result, 0.85, 1.0, ThresholdTypes.Tozero)
        Dim matched As Integer = 0
        For iy As Integer = 0 To result.Rows - 1
            For ix As Integer = 0 To result.Cols - 1
                If result.At(Of Single)(iy, ix) > 0 Then
                    If Not (found Is Nothing) Then
                        ' The array grows by one element for each hit. Neighbouring pixels around
                        ' one match can each pass the threshold and become separate hits.
                        ReDim Preserve found(found.Length)
                    Else
                        ReDim Preserve found(0)
                    End If
                    found(found.Length - 1).x = ix
                    found(found.Length - 1).y = iy
                    matched = 1
                End If
            Next
            If matched = 1 Then
                Exit For
            End If
        Next
        result.Dispose()
        Return found
    End Function
    ''' <summary>
    ''' Searches every subfolder under "image" beside the executable, recursively, in the order
    ''' GetDirectories returns them. The first folder whose 0.bmp matches the current capture is
    ''' chosen. Its 0.bmp to 9.bmp are then loaded into nMat as grayscale, and the folder is
    ''' recorded in number_bmp_folder.
    ''' </summary>
    Private Sub F_set_font(ByVal srcMat As Mat) 'どのフォントセットがこのPCに適合するか確認し、実行パス下のimageフォルダ振り分け
        Dim Path As String = ""
        Dim Folders() As String
        Dim currentpath As String = System.Reflection.Assembly.GetExecutingAssembly().Location '動作フォルダセット
        currentpath = System.IO.Path.GetDirectoryName(currentpath)
        Folders = System.IO.Directory.GetDirectories(currentpath & "\image", "*", System.IO.SearchOption.AllDirectories)
        If Not (Folders Is Nothing) Then
            For i As Integer = 0 To Folders.Length - 1
                Dim f_bmp As Mat = Nothing 'imreadで生成されたMatオブジェクトは常に3チャンネル(BGR)
                Try 'テンプレート画像を読み込む
                    f_bmp = Cv2.ImRead(Folders(i) & "\0.bmp", ImreadModes.Color)
                    If Not (f_bmp Is Nothing) Then
                        Cv2.CvtColor(f_bmp, f_bmp, ColorConversionCodes.BGR2GRAY) 'f_bmpを白黒画像に変換
                        Dim x As XYstructure() = Templete_match(srcMat, f_bmp)
                        If Not (x Is Nothing) Then
                            Path = Folders(i)
                            log1write("フォント画像フォルダとして" + Folders(i) + "をセットしました")
                            ' This tells Get_playTime to stop running font detection.
                            font_searched = 1
                            Exit For
                        Else
                            log1write("【数値フォント】" + Folders(i) + "内のフォントは合致しませんでした")
                        End If
                    End If
                Catch ex As Exception
                    log1write("【エラー】" + Folders(i) + "\からの画像読み込み中にエラーが発生しました。" + ex.Message)
                End Try
            Next
        End If
        If Path.Length > 0 Then
            Dim err_cnt As Integer = 0
            For i As Integer = 0 To 9
                Try
                    nMat(i) = Cv2.ImRead(Path + "\" + i.ToString + ".bmp", ImreadModes.Color)
                    Cv2.CvtColor(nMat(i), nMat(i), ColorConversionCodes.BGR2GRAY) '白黒画像に変換
                Catch ex As Exception
                    log1write("【エラー】" + Path + "\" + i.ToString + ".bmpが読み込めませんでした")
                    ' A load failure only suppresses the success message. Any templates that did
                    ' load stay in nMat.
                    err_cnt = 1
                End Try
            Next
            If err_cnt = 0 Then
                log1write("フォント環境の調整に成功しました")
            End If
        End If
        If Path.Length = 0 Then
            ' The fallback "image" is 5 characters, which Get_playTime's length <= 5 check reads
            ' as "no folder found".
            Path = "image"
        Else
            ' The folder is stored relative to the executable's directory. For example, "<exe
            ' dir>\image\A" becomes "image\A".
            Path = Path.Replace(currentpath + "\", "")
        End If
        number_bmp_folder = Path
    End Sub
End Module
