' Stand-in for Internet Explorer's automation object (ProgId InternetExplorer.Application), which
' these machines lack: a window that fetches a page over HTTP and lists its links. A page with a
' <video> is a player: it shows the play position as hh:mm:ss at its left edge, counted from the
' #t= start of the video's src. After the window is closed every member throws, as a closed IE's does.
Imports System.Net
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions

<ProgId("InternetExplorer.Application")>
Public Class InternetExplorer
    Inherits Form

    Public Shared ReadOnly OpenWindows As New List(Of InternetExplorer)
    Private _url As String = ""
    Private _title As String = ""
    Private _html As String = ""
    Private _closed As Boolean = False
    Private ReadOnly _links As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .BackColor = Color.White}
    Private ReadOnly _clock As New PictureBox With {.Location = New Point(4, 8), .Size = New Size(100, 19)}
    Private ReadOnly _timer As New Timer With {.Interval = 200}
    Private _startSec As Integer
    Private _startTime As Date

    Public Sub New()
        BackColor = Color.White
        Size = New Size(480, 240)
        StartPosition = FormStartPosition.Manual
        ' Opens right of the program's window, below the other IE windows, so that none of them
        ' covers it.
        Dim x As Integer = 0, y As Integer = 0
        For Each f As Form In Application.OpenForms
            If f.Visible And TypeOf f Is InternetExplorer Then y = Math.Max(y, f.Bottom + 8)
            If f.Visible And Not TypeOf f Is InternetExplorer Then x = Math.Max(x, f.Right + 8)
        Next
        x = Math.Min(x, Screen.PrimaryScreen.Bounds.Width - Width)
        Location = New Point(x, y)
        Controls.Add(_links)
        AddHandler _timer.Tick, Sub() ShowClock()
        AddHandler FormClosed, Sub()
                                   _closed = True
                                   _timer.Stop()
                                   OpenWindows.Remove(Me)
                               End Sub
        OpenWindows.Add(Me)
    End Sub

    Private Sub Alive()
        If _closed Then Throw New COMException("The object invoked has disconnected from its clients.")
    End Sub

    Public Shadows Property Visible As Boolean
        Get
            Alive()
            Return MyBase.Visible
        End Get
        Set(value As Boolean)
            Alive()
            MyBase.Visible = value
        End Set
    End Property

    Public ReadOnly Property LocationURL As String
        Get
            Alive()
            Return _url
        End Get
    End Property

    Public ReadOnly Property LocationName As String
        Get
            Alive()
            Return _title
        End Get
    End Property

    Public ReadOnly Property HWND As Long
        Get
            Alive()
            Return Handle.ToInt64()
        End Get
    End Property

    Public ReadOnly Property Document As Object
        Get
            Alive()
            Dim m As Match = Regex.Match(_html, "<body[^>]*>(.*)</body>", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
            Return New HtmlDocument(If(m.Success, m.Groups(1).Value, _html))
        End Get
    End Property

    Public Sub Navigate(ByVal url As String)
        Alive()
        ' A page that can't be fetched shows an error text, as IE's own error page does.
        Dim fault As String = Nothing
        Try
            Using wc As New WebClient With {.Encoding = Encoding.UTF8}
                _html = wc.DownloadString(url)
            End Using
        Catch ex As Exception
            fault = ex.Message
            _html = "<title>このページは表示できません</title>"
        End Try
        _url = url
        _title = Regex.Match(_html, "<title>(.*?)</title>", RegexOptions.Singleline Or RegexOptions.IgnoreCase).Groups(1).Value
        Text = _title & " - Internet Explorer"
        _links.Controls.Clear()
        _timer.Stop()
        If fault IsNot Nothing Then _links.Controls.Add(New Label With {.Text = fault, .AutoSize = True})
        Dim video As Match = Regex.Match(_html, "<video[^>]*src=""([^""]*)""", RegexOptions.IgnoreCase)
        If video.Success Then
            _startSec = CInt(Val(Regex.Match(video.Groups(1).Value, "#t=(\d+)").Groups(1).Value))
            _startTime = Now
            _links.Controls.Add(_clock)
            ShowClock()
            _timer.Start()
        End If
        For Each a As Match In Regex.Matches(_html, "<a\s([^>]*)>(.*?)</a>", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
            Dim href As String = Regex.Match(a.Groups(1).Value, "href=""([^""]*)""").Groups(1).Value
            Dim target As New Uri(New Uri(url), href)
            Dim blank As Boolean = a.Groups(1).Value.Contains("target=""_blank""")
            Dim link As New LinkLabel With {.Text = a.Groups(2).Value, .AutoSize = True}
            AddHandler link.LinkClicked, Sub() Follow(target.ToString(), blank)
            _links.Controls.Add(link)
        Next
    End Sub

    Private Sub Follow(ByVal url As String, ByVal blank As Boolean)
        If blank Then
            Dim w As New InternetExplorer()
            w.Visible = True
            w.Navigate(url)
        Else
            Navigate(url)
        End If
    End Sub

    Private Sub ShowClock()
        Dim s As Integer = _startSec + CInt((Now - _startTime).TotalSeconds)
        Dim old As Image = _clock.Image
        _clock.Image = DrawClock(String.Format("{0:00}:{1:00}:{2:00}", s \ 3600, (s \ 60) Mod 60, s Mod 60))
        If old IsNot Nothing Then old.Dispose()
    End Sub

    ''' <summary>
    ''' The clock's text, one character every 10 px in DejaVu Sans Mono 16 px, black on white with
    ''' no antialiasing: libgdiplus's text ignores TextRenderingHint, so the grays are thresholded.
    ''' </summary>
    Public Shared Function DrawClock(ByVal text As String) As Bitmap
        Dim bmp As New Bitmap(text.Length * 10, 19)
        Using g As Graphics = Graphics.FromImage(bmp), f As New Font("DejaVu Sans Mono", 16, GraphicsUnit.Pixel)
            g.Clear(Color.White)
            For i As Integer = 0 To text.Length - 1
                g.DrawString(text(i), f, Brushes.Black, i * 10, 0)
            Next
        End Using
        For y As Integer = 0 To bmp.Height - 1
            For x As Integer = 0 To bmp.Width - 1
                bmp.SetPixel(x, y, If(bmp.GetPixel(x, y).G < 128, Color.Black, Color.White))
            Next
        Next
        Return bmp
    End Function

    Public Class HtmlDocument
        Public ReadOnly body As HtmlBody
        Public Sub New(ByVal inner As String)
            body = New HtmlBody With {.innerHTML = inner}
        End Sub
    End Class

    Public Class HtmlBody
        Public innerHTML As String
    End Class
End Class

' Stand-in for the Windows shell's automation object (ProgId Shell.Application): Windows lists the
' open InternetExplorer.Application windows.
<ProgId("Shell.Application")>
Public Class ShellApplication
    Public Function Windows() As Object()
        Return InternetExplorer.OpenWindows.ToArray()
    End Function
End Class
