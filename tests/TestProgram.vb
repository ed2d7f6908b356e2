Imports System.Net
Imports System.Text
Imports System.Threading

''' <summary>
''' The program as its start runs it: Form1's default instance on a UI thread of its own with a
''' message loop, so that its timer ticks and its HTTP server answers.
''' </summary>
Public Class TestProgram
    Public Const Url As String = "http://127.0.0.1:39997/"
    Private Shared ui As Thread
    Private Shared pump As Control

    ''' <summary>
    ''' Runs f on the UI thread. When the program has ended that thread's message loop (Application.Exit),
    ''' a new one is started.
    ''' </summary>
    Public Shared Function Run(Of T)(ByVal f As Func(Of T)) As T
        If Thread.CurrentThread Is ui Then Return f()
        Do
            If ui Is Nothing OrElse Not ui.IsAlive Then StartThread()
            Dim ar As IAsyncResult = pump.BeginInvoke(f)
            Do Until ar.IsCompleted OrElse Not ui.IsAlive
                Thread.Sleep(10)
            Loop
            If ar.IsCompleted Then Return pump.EndInvoke(ar)
        Loop
    End Function

    Public Shared Sub Run(ByVal a As Action)
        Run(Function()
                a()
                Return True
            End Function)
    End Sub

    Private Shared Sub StartThread()
        Dim ready As New ManualResetEvent(False)
        ui = New Thread(Sub()
                            pump = New Control()
                            pump.CreateControl()
                            ready.Set()
                            Application.Run()
                        End Sub)
        ui.SetApartmentState(ApartmentState.STA)
        ui.IsBackground = True
        ui.Start()
        ready.WaitOne()
    End Sub

    Public Shared Function WaitFor(ByVal cond As Func(Of Boolean), Optional ByVal seconds As Integer = 20) As Boolean
        Dim limit As Date = Now.AddSeconds(seconds)
        Do
            If Run(cond) Then Return True
            Thread.Sleep(100)
        Loop While Now < limit
        Return False
    End Function

    ''' <summary>Waits for cond; a failure shows the newest part of the program's log.</summary>
    Public Shared Sub Expect(ByVal cond As Func(Of Boolean), Optional ByVal seconds As Integer = 20)
        Assert.True(WaitFor(cond, seconds), Left(log1, 3000))
    End Sub

    ''' <summary>Form1's default instance, the one the program's modules draw into.</summary>
    Public Shared ReadOnly Property Form As Form1
        Get
            Return Run(Function() My.MyProject.Forms.Form1)
        End Get
    End Property

    ''' <summary>Shows Form1 unless it runs already, and waits for its HTTP server.</summary>
    Public Shared Sub Start()
        If Run(Function() My.MyProject.Forms.Form1.Visible) Then
            If Nico2AreX_started = 1 Then Return
            Close()
        End If
        log1 = ""
        Directory.SetCurrentDirectory(Folder) ' as the start command does
        Run(Sub() My.MyProject.Forms.Form1.Show())
        Expect(Function() log1.Contains("httpサーバーを起動しました"))
    End Sub

    ''' <summary>
    ''' Closes Form1 as its window's close button does; the form_status.txt that closing writes is
    ''' removed unless kept.
    ''' </summary>
    Public Shared Sub Close(Optional ByVal keepStatus As Boolean = False)
        Run(Sub() My.MyProject.Forms.Form1.Close())
        WaitFor(Function() Not My.MyProject.Forms.Form1.Visible)
        Nico2AreX_started = 0
        If Not keepStatus Then File.Delete(Path.Combine(Folder, "form_status.txt"))
    End Sub

    ''' <summary>The ArecX6 stand-in's address, served by the test command.</summary>
    Public Shared ReadOnly Property ArecX6 As String
        Get
            Return If(Environment.GetEnvironmentVariable("ARECX6_URL"), "http://127.0.0.1:8090/")
        End Get
    End Property

    ''' <summary>Types the ArecX6 stand-in's top page into ArecX6 URL, which sets the Player IP.</summary>
    Public Shared Sub UseArecX6()
        Run(Sub() Form.TextBoxStartURL.Text = "")
        Run(Sub() Form.TextBoxStartURL.Text = ArecX6 & "index.html")
    End Sub

    ''' <summary>Opens url in a new Internet Explorer window, as a click on a recording does.</summary>
    Public Shared Function OpenIE(ByVal url As String) As Object
        Return Run(Function()
                       Dim w As Object = CreateObject("InternetExplorer.Application")
                       w.Visible = True
                       w.Navigate(url)
                       Return w
                   End Function)
    End Function

    Public Shared Sub CloseIE()
        Run(Sub()
                For Each w As Form In InternetExplorer.OpenWindows.ToArray()
                    w.Close()
                Next
            End Sub)
    End Sub

    Public Shared Function Fetch(ByVal path As String) As String
        Using wc As New WebClient With {.Encoding = Encoding.UTF8}
            Return wc.DownloadString(Url & path).TrimStart(ChrW(&HFEFF))
        End Using
    End Function

    ''' <summary>The error page the HTTP server sends with 404 for a file it does not have.</summary>
    Public Shared Function FetchMissing(ByVal path As String) As String
        Dim ex As WebException = Assert.Throws(Of WebException)(Function() Fetch(path))
        Assert.Equal(HttpStatusCode.NotFound, CType(ex.Response, HttpWebResponse).StatusCode)
        Using sr As New IO.StreamReader(ex.Response.GetResponseStream(), Encoding.UTF8)
            Return sr.ReadToEnd()
        End Using
    End Function

    Public Shared ReadOnly Property Folder As String
        Get
            Return System.IO.Path.GetDirectoryName(GetType(Form1).Assembly.Location)
        End Get
    End Property
End Class
