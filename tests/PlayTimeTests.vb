Imports OpenCvSharp
Imports OpenCvSharp.Extensions

''' <summary>
''' The play position read off the player stand-in's clock, which starts at 01:23:45 (#t=5025).
''' </summary>
Public Class PlayTimeTests
    Implements IDisposable

    Public Sub New()
        TestProgram.Start()
        TestProgram.UseArecX6()
        TestProgram.Expect(Function() TestProgram.Form.TextBoxVideoSec.Text = "") ' an earlier test's player is gone
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        TestProgram.CloseIE()
        TestProgram.Run(Sub()
                            ' Dispose puts back what the tests change: the capture mode, the ten
                            ' grayscale digit templates from image\0.bmp to image\9.bmp, the digit
                            ' folder and the finished font search.
                            full_capture = 0
                            For i As Integer = 0 To 9
                                nMat(i) = Cv2.ImRead("image\" & i & ".bmp", ImreadModes.Grayscale)
                            Next
                            number_bmp_folder = "image"
                            font_searched = 1
                        End Sub)
        ' The font folders that some tests create are removed so each test starts without them.
        For Each d As String In {"font_player", "font_other"}
            If Directory.Exists(Path.Combine(TestProgram.Folder, "image", d)) Then Directory.Delete(Path.Combine(TestProgram.Folder, "image", d), True)
        Next
    End Sub

    Private Shared Function Glyph(ByVal text As String) As Mat
        ' DrawClock's bitmap becomes a four-channel Mat and then a single gray channel, the form
        ' the templates are loaded in. "#" gives a template that the tests use to stop a digit
        ' from matching.
        Dim m As Mat = BitmapConverter.ToMat(InternetExplorer.DrawClock(text))
        Cv2.CvtColor(m, m, ColorConversionCodes.BGR2GRAY)
        Return m
    End Function

    Private Shared Function VideoSec() As String
        Return TestProgram.Run(Function() TestProgram.Form.TextBoxVideoSec.Text)
    End Function

    Private Shared Sub AssertPosition(ByVal opened As Date)
        ' The reading may lie from 5025 up to 5025 plus the whole seconds since opening, plus 1.
        ' Opening 3 s ago allows 5025 to 5029.
        Assert.InRange(CInt(VideoSec()), 5025, 5025 + CInt((Now - opened).TotalSeconds) + 1)
    End Sub

    <Fact>
    Public Sub Position_is_read_in_both_capture_modes()
        Dim opened As Date = Now
        TestProgram.OpenIE(TestProgram.ArecX6 & "play1.html")
        ' time_y is kept only by a reading of this window, not by one bridged from an earlier player.
        TestProgram.Expect(Function() time_y >= 0 AndAlso TestProgram.Form.TextBoxVideoSec.Text <> "")
        AssertPosition(opened)
        ' Only the prefix is checked, so any position from 5000 to 5099 passes.
        Assert.Contains("""nowsec"":50", TestProgram.Fetch("WI_GET_PLAYERSTATUS.json"))
        TestProgram.Run(Sub()
                            full_capture = 1
                            full_x = -1
                            full_y = -1
                            ' Setting full_x and full_y to -1 makes the full-capture reading find
                            ' them again.
                            time_y = -1 ' as when full_capture = 1 is set in the ini
                        End Sub)
        TestProgram.Expect(Function() full_x >= 0 AndAlso full_y >= 0)
        ' timer1temp must change after this point, so the position checked below comes from a
        ' later reading in this mode.
        Dim strip As Integer = CInt(TestProgram.Run(Function() timer1temp))
        TestProgram.Expect(Function() timer1temp <> strip)
        AssertPosition(opened)
    End Sub

    <Fact>
    Public Sub Partial_reading_is_shown_and_the_position_is_bridged_for_five_seconds()
        TestProgram.OpenIE(TestProgram.ArecX6 & "play1.html")
        TestProgram.Expect(Function() TestProgram.Form.TextBoxVideoSec.Text <> "")
        Dim broken As Date = Now
        TestProgram.Run(Sub()
                            ' Templates 3 to 9 are replaced and 0 to 2 are kept, so "01:23:45"
                            ' reads as "01:2" followed by unmatched digits shown with x.
                            For i As Integer = 3 To 9
                                nMat(i) = Glyph("#")
                            Next
                        End Sub)
        TestProgram.Expect(Function() TestProgram.Form.LabelReadNumbers.Visible AndAlso TestProgram.Form.LabelReadNumbers.Text.Contains("x"))
        Dim bridged As String = VideoSec()
        ' The bridged position lasts five seconds from the failure, so it is checked only while
        ' fewer than 4 s have passed.
        If (Now - broken).TotalSeconds < 4 Then Assert.NotEqual("", bridged)
        TestProgram.Expect(Function() TestProgram.Form.TextBoxVideoSec.Text = "", 10)
        ' The field may clear only after the five seconds have passed.
        Assert.True((Now - broken).TotalSeconds > 5)
        Assert.StartsWith("01:2", TestProgram.Run(Function() TestProgram.Form.LabelReadNumbers.Text))
        ' Once the bridge is over, no play time is kept.
        Assert.Equal(-1, video_playunixtime)
    End Sub

    ''' <summary>
    ''' With a folder image\font_other whose zero does not match and a player being read, the digits
    ''' stop matching and the font search is due on the next reading.
    ''' </summary>
    Private Shared Sub StartFontSearch(ByVal folder As String)
        Directory.CreateDirectory(Path.Combine(TestProgram.Folder, "image", "font_other"))
        ' font_other gets a zero drawn as "#", so that folder cannot match.
        Glyph("#").SaveImage(Path.Combine(TestProgram.Folder, "image", "font_other", "0.bmp"))
        TestProgram.OpenIE(TestProgram.ArecX6 & "play1.html")
        TestProgram.Expect(Function() TestProgram.Form.TextBoxVideoSec.Text <> "")
        TestProgram.Run(Sub()
                            For i As Integer = 0 To 9
                                ' All ten templates are "#", so no digit matches and the reading
                                ' fails, which is what makes the search run.
                                nMat(i) = Glyph("#")
                            Next
                            number_bmp_folder = folder
                            font_searched = 0
                            font_search_counter = 14
                        End Sub)
    End Sub

    <Fact>
    Public Sub Font_search_takes_the_subfolder_whose_zero_matches()
        Dim image As String = Path.Combine(TestProgram.Folder, "image")
        Directory.CreateDirectory(Path.Combine(image, "font_player"))
        ' font_player gets copies of the image digits, so its zero matches the clock.
        For i As Integer = 0 To 9
            File.Copy(Path.Combine(image, i & ".bmp"), Path.Combine(image, "font_player", i & ".bmp"))
        Next
        StartFontSearch("image")
        TestProgram.Expect(Function() number_bmp_folder.EndsWith("font_player"))
        TestProgram.Expect(Function() TestProgram.Form.TextBoxVideoSec.Text <> "")
        ' font_other's failure is logged on the way to font_player.
        Assert.Contains("font_other内のフォントは合致しませんでした", log1)
    End Sub

    <Fact>
    Public Sub Font_search_falls_back_to_image_when_no_subfolder_matches()
        StartFontSearch("image\font_other")
        ' The test waits until the counter has moved at least twice past the 14 it started at.
        TestProgram.Expect(Function() font_search_counter > 15)
        font_searched = 1 ' before the 45th call, which would end the program
        ' No subfolder matched, so the digit folder is back to image.
        Assert.Equal("image", number_bmp_folder)
    End Sub

    <Fact>
    Public Sub Digit_folder_that_fails_to_load_falls_back_to_image()
        TestProgram.Close()
        ' A digit folder that does not exist is saved before Start, so loading it fails at start.
        File.WriteAllText(Path.Combine(TestProgram.Folder, "form_status.txt"), "number_bmp_folder = image\missing" & vbCrLf)
        TestProgram.Start()
        Assert.Contains("【エラー】image\missing\0.bmpの読み込みに失敗しました", log1)
        Assert.Contains("imageフォルダから数値画像セットを読み込みました", log1)
        ' After the failure, the templates come from image, and the folder setting says so.
        Assert.Equal("image", number_bmp_folder)
        TestProgram.Close()
    End Sub
End Class
