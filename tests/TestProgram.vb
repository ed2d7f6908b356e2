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

    Public Shared Function Run(Of T)(ByVal f As Func(Of T)) As T
        If ui Is Nothing OrElse Not ui.IsAlive Then StartThread()
        Return pump.Invoke(f)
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

    ''' <summary>Form1's default instance, the one the program's modules draw into.</summary>
    Public Shared ReadOnly Property Form As Form1
        Get
            Return Run(Function() My.MyProject.Forms.Form1)
        End Get
    End Property

    ''' <summary>Shows Form1 unless it runs already, and waits for its HTTP server.</summary>
    Public Shared Sub Start()
        If Run(Function() My.MyProject.Forms.Form1.Visible AndAlso Nico2AreX_started = 1) Then Return
        log1 = ""
        Run(Sub() My.MyProject.Forms.Form1.Show())
        Assert.True(WaitFor(Function() log1.Contains("httpサーバーを起動しました")), log1)
    End Sub

    ''' <summary>Closes Form1 as its window's close button does.</summary>
    Public Shared Sub Close()
        Run(Sub() My.MyProject.Forms.Form1.Close())
        WaitFor(Function() Not My.MyProject.Forms.Form1.Visible)
        Nico2AreX_started = 0
    End Sub

    Public Shared Function Fetch(ByVal path As String) As String
        Using wc As New WebClient With {.Encoding = Encoding.UTF8}
            Return wc.DownloadString(Url & path).TrimStart(ChrW(&HFEFF))
        End Using
    End Function

    Public Shared ReadOnly Property Folder As String
        Get
            Return System.IO.Path.GetDirectoryName(GetType(Form1).Assembly.Location)
        End Get
    End Property
End Class
