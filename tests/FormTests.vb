Imports Microsoft.Win32
Imports System.Text

''' <summary>
''' The proxy switch and what closing the form leaves behind.
''' </summary>
Public Class FormTests
    Implements IDisposable

    ''' <summary>
    ''' This is the per-user Internet Settings key; ProxyEnable and ProxyServer are read from it
    ''' below.
    ''' </summary>
    Private Const Settings As String = "HKEY_CURRENT_USER\SOFTWARE\Microsoft\Windows\CurrentVersion\Internet Settings"

    Public Sub New()
        TestProgram.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        TestProgram.Close()
        ' A close can leave the proxy on, as one test shows, so it is switched off for the next
        ' test. closing_vbs is cleared so no later close runs the script.
        write_reg_proxy(0)
        closing_vbs = ""
    End Sub

    Private Shared Function ProxyEnable() As Integer
        ' A missing value and a missing key both come back as 0 here: one through the default, the
        ' other as Nothing converted to Integer.
        Return Registry.GetValue(Settings, "ProxyEnable", 0)
    End Function

    Private Shared Sub WriteStatus(ByVal text As String)
        TestProgram.Close()
        ' The file is written after Close so the status the form saves while closing cannot
        ' overwrite it, and the next Start reads it. It is in Shift_JIS.
        File.WriteAllText(Path.Combine(TestProgram.Folder, "form_status.txt"), text, Encoding.GetEncoding("shift_jis"))
    End Sub

    <Fact>
    Public Sub Proxy_buttons_switch_the_registry_and_the_label()
        ' The test starts from proxy off, so the ON click is a real change.
        write_reg_proxy(0)
        TestProgram.Run(Sub()
                            Dim f As Form1 = TestProgram.Form
                            ' Enabled is forced on because PerformClick does nothing on a disabled
                            ' button.
                            f.ButtonProxyON.Enabled = True
                            f.ButtonProxyON.PerformClick()
                            Assert.Equal(1, ProxyEnable())
                            Assert.Equal("127.0.0.1:8118", Registry.GetValue(Settings, "ProxyServer", ""))
                            Assert.Equal("Proxy有効", f.LabelProxy.Text)
                            ' Each button is disabled once its state is in effect, and the
                            ' assertions after the OFF click check the other button the same way.
                            Assert.False(f.ButtonProxyON.Enabled)
                            f.ButtonProxyOFF.PerformClick()
                            Assert.Equal(0, ProxyEnable())
                            Assert.Equal("Proxy無し", f.LabelProxy.Text)
                            Assert.False(f.ButtonProxyOFF.Enabled)
                        End Sub)
    End Sub

    <Fact>
    Public Sub Proxy_goes_on_at_start_and_stays_on_at_close_while_another_copy_runs()
        write_reg_proxy(0)
        ' With CheckBoxProxy saved as true, the next Start turns the proxy on before any click.
        WriteStatus("CheckBoxProxy = true" & vbCrLf)
        TestProgram.Start()
        Assert.Equal(1, ProxyEnable())
        Dim copy As String = Path.Combine(Path.GetTempPath(), "Nico2AreX_copy")
        File.Copy("/bin/sleep", copy, True)
        Process.Start("chmod", "+x " & copy).WaitForExit()
        ' A 30 s sleep running as Nico2AreX_copy is the other copy that the close must notice.
        Dim other As Process = Process.Start(copy, "30")
        Try
            TestProgram.Close(keepStatus:=True)
            Assert.Contains("他のNico2AreXが起動しているのでプロキシ使用停止は見送りました", log1)
            Assert.Equal(1, ProxyEnable())
        Finally
            other.Kill()
            ' The test waits for the exit so the next close no longer finds another copy and turns
            ' the proxy off.
            other.WaitForExit()
        End Try
        TestProgram.Start()
        TestProgram.Close()
        Assert.Equal(0, ProxyEnable())
    End Sub

    <Fact>
    Public Sub Closing_keeps_the_form_status_and_log_and_deletes_the_bars()
        Dim html As String = Path.Combine(TestProgram.Folder, "html")
        ' Of the two jk9 bars, only the one ending in a number is expected to be deleted at close.
        File.WriteAllBytes(Path.Combine(html, "cbar_jk9_1462104000.gif"), {0})
        File.WriteAllBytes(Path.Combine(html, "cbar_jk9_old.gif"), {0})
        TestProgram.Run(Sub()
                            Dim f As Form1 = TestProgram.Form
                            f.CheckBoxProxy.Checked = True
                            f.TextBoxStartURL.Text = TestProgram.ArecX6 & "index.html"
                            f.TextBoxPlayerIP.Text = "127.0.0.1:8091"
                        End Sub)
        ' keepStatus keeps the form_status.txt this close writes, so the next Start reads the
        ' values set above.
        TestProgram.Close(keepStatus:=True)
        Assert.False(File.Exists(Path.Combine(html, "cbar_jk9_1462104000.gif")))
        Assert.True(File.Exists(Path.Combine(html, "cbar_jk9_old.gif")))
        File.Delete(Path.Combine(html, "cbar_jk9_old.gif"))
        ' The log written at close is in Shift_JIS.
        Assert.Contains("分布バーを削除しました。", File.ReadAllText(Path.Combine(TestProgram.Folder, "Nico2AreX.log"), Encoding.GetEncoding("shift_jis")))
        TestProgram.Start()
        TestProgram.Run(Sub()
                            Dim f As Form1 = TestProgram.Form
                            Assert.True(f.CheckBoxProxy.Checked)
                            ' CheckBoxStartURL was never set, so it must come back unchecked.
                            Assert.False(f.CheckBoxStartURL.Checked)
                            Assert.Equal(TestProgram.ArecX6 & "index.html", f.TextBoxStartURL.Text)
                            Assert.Equal("127.0.0.1:8091", f.TextBoxPlayerIP.Text)
                            ' The box is unchecked so a later close saves the proxy as off.
                            f.CheckBoxProxy.Checked = False
                        End Sub)
    End Sub

    <Fact>
    Public Sub Closing_runs_the_closing_script_with_WScript()
        Dim dir As String = Path.Combine(Path.GetTempPath(), "nico2arex_vbs")
        Directory.CreateDirectory(dir)
        File.Delete(Path.Combine(dir, "WScript.log"))
        ' A folder and file name containing a space check that the path reaches WScript as one
        ' argument.
        closing_vbs = Path.Combine(dir, "close ie.vbs")
        TestProgram.Close()
        Directory.SetCurrentDirectory(TestProgram.Folder)
        TestProgram.Expect(Function() File.Exists(Path.Combine(dir, "WScript.log")), 10)
        ' The log holds WScript's working folder and its argument, separated by a tab. This shows
        ' the script runs in its own folder and receives its full path whole.
        Assert.Equal(dir & vbTab & Path.Combine(dir, "close ie.vbs"), File.ReadAllText(Path.Combine(dir, "WScript.log")).TrimEnd())
    End Sub
End Class
