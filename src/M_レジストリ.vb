' Reads and writes per-user Internet Settings and desktop registry values, plus string values
' under HKEY_LOCAL_MACHINE. Failures come back as return codes or log lines instead of exceptions.
Imports Microsoft.Win32
Module M_レジストリ
    ''' <summary>
    ''' Returns ProxyEnable, 0 when the value is absent and -1 if reading throws.
    ''' </summary>
    Public Function read_reg_proxy() As Integer
        Dim proxyen As Integer
        Try
            proxyen = Registry.GetValue("HKEY_CURRENT_USER\SOFTWARE\Microsoft\Windows\CurrentVersion\Internet Settings", "ProxyEnable", 0)
            Return proxyen
        Catch ex As Exception
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Sets ProxyEnable to a, and only when a is 1 also points ProxyServer at a local port; turning
    ''' the proxy off leaves ProxyServer unchanged. Returns 1 on success and 0 after logging a
    ''' failure.
    ''' </summary>
    Public Function write_reg_proxy(ByVal a As Integer) As Integer
        Try
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\SOFTWARE\Microsoft\Windows\CurrentVersion\Internet Settings", "ProxyEnable", a)
            If (a = 1) Then
                My.Computer.Registry.SetValue("HKEY_CURRENT_USER\SOFTWARE\Microsoft\Windows\CurrentVersion\Internet Settings", "ProxyServer", "127.0.0.1:8118")
            End If
            Return 1
        Catch ex As Exception
            log1write(ex.Message)
            Return 0
        End Try
    End Function
    Public Function read_reg_proxy_FontSmoothing() As Integer
        Try
            Return Registry.GetValue("HKEY_CURRENT_USER\Control Panel\Desktop", "FontSmoothing", 0)
        Catch ex As Exception
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' ローカルのレジストリから情報を読み込む
    ''' </summary>
    ''' <param name="KeyName">キー名</param>
    ''' <param name="Name">名前</param>
    ''' <returns>値</returns>
    Public Function Read_reg_LocalMachine(ByVal KeyName As String, ByVal Name As String) As String
        Dim Ret As String = ""

        Try

            '[ローカルレジストリより値を取得]

            Dim regkey As RegistryKey = Registry.LocalMachine.OpenSubKey(KeyName)
            ' A missing key makes OpenSubKey return Nothing, so this line throws and the [A] entry
            ' is logged. A missing value name yields Nothing rather than an empty string.
            Ret = CType(regkey.GetValue(Name), String)
            regkey.Close()

        Catch ex As NullReferenceException
            log1write("【エラー】レジストリ参照に失敗しました[A]" + ex.Message)
        Catch ex As Exception
            log1write("【エラー】レジストリ参照に失敗しました[B]" + ex.Message)
        End Try

        Read_reg_LocalMachine = Ret

    End Function


End Module
