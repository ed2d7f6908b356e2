' Turns the per-minute comment counts in comment_bunpu into a one-pixel-high grayscale GIF with
' one pixel per minute of playback. The file is saved under html with a name built from
' IEplayer_jknum and the Unix start time. F_clear_comment_bunpu resets the counts, and
' delete_old_cbar removes saved bars by filename pattern.
Imports System.Drawing
Imports System.IO
Module M_分布バー
    Public Sub F_make_bunpuBar()
        ' Needs a start time above 100000 as Unix time, a positive duration and a non-empty
        ' IEplayer_jknum; otherwise only a log line is written.
        If time2unix(IEplayer_stime) > 100000 And IEplayer_duration > 0 And IEplayer_jknum.Length > 0 Then
            Dim i As Integer
            Dim j As Integer
            Dim len As Integer
            Dim wbmp As Bitmap
            Dim col As Color
            Try
                ' One pixel per started minute: a duration of 3600 seconds gives Int(3660 / 60) =
                ' 61 pixels.
                len = Int((IEplayer_duration + 60) / 60)
                wbmp = New Bitmap(len, 1)
                ' Index len is past the bitmap width. That pixel, like any that fails, is skipped
                ' by the inner Try. Minutes past the history (ten hours and more) have no count.
                For i = 0 To len
                    j = If(i < comment_bunpu.Length, comment_bunpu(i), 0)
                    If j > 0 Then
                        ' A nonzero count j maps to brightness 2j + 30, capped at 255 below. For
                        ' example, 5 comments give 40 and 120 give 255, while a minute with no
                        ' comments stays black.
                        j = Int(j * 2) + 30
                    End If
                    If j > 255 Then j = 255
                    Try
                        col = Color.FromArgb(j, j, j)
                        wbmp.SetPixel(i, 0, col)
                    Catch ex As Exception
                    End Try

                Next
                comment_gif_filename = "cbar_" & IEplayer_jknum & "_" & time2unix(IEplayer_stime) & ".gif"
                Try
                    Call F_set_ppath4program()
                    wbmp.Save("html\" & comment_gif_filename, System.Drawing.Imaging.ImageFormat.Gif)
                    wbmp.Dispose()
                    ' Polls up to 100 times at 50 ms, about five seconds in all, until the saved
                    ' file can be seen.
                    For i = 100 To 1 Step -1
                        If file_exist("html\" & comment_gif_filename) = 1 Then Exit For
                        System.Threading.Thread.Sleep(50)
                    Next

                Catch ex As Exception
                    wbmp.Dispose()
                    log1write("分布バーの作成に失敗しました。" & ex.Message)
                End Try

            Catch ex As Exception
                log1write("分布バー作成時にエラーが発生しました。" & ex.Message)
            End Try

        Else
            log1write("分布バー作成に必要な情報が取得されていません")
        End If

    End Sub
    Sub F_clear_comment_bunpu()
        Dim i As Integer
        ' Clears indices 0 through 600, so comment_bunpu must hold at least 601 entries.
        For i = 0 To 600
            comment_bunpu(i) = 0
        Next
    End Sub
    Sub delete_old_cbar()
        Call F_set_ppath4program()
        '指定されたディレクトリ以下のファイルを列挙する
        Dim di As System.IO.DirectoryInfo = New DirectoryInfo("html")
        For Each f As System.IO.FileInfo In _
            di.GetFiles("cbar_*.gif", System.IO.SearchOption.AllDirectories)

            Dim sp() As String
            sp = System.IO.Path.GetFileNameWithoutExtension(f.FullName).Split("_")

            ' Only names that split into exactly three parts with a numeric last part are deleted,
            ' so a file like cbar_X_1234.gif goes, including the bar just made. An IEplayer_jknum
            ' containing an underscore gives more parts, so its bars are kept.
            If sp.Length = 3 Then
                If IsNumeric(sp(2)) Then
                    log1write("分布バーを削除しました。" & f.FullName)
                    f.Delete()
                End If
            End If
        Next
    End Sub

End Module
