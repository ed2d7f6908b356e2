' Captures screen images as Bitmaps in three ways: rendering a window found by its exact title
' through PrintWindow, copying the whole primary screen or a given rectangle, and copying the
' screen area at a window's rectangle. The Win32 declarations above them supply window lookup,
' rectangles and device contexts. F_get_window_bmp2 measures the display scale into the shared
' dpi_multiby on its first successful call, and F_get_window_bmp reads whatever value dpi_multiby
' holds at that moment. Each capture returns Nothing instead of throwing when lookup or drawing
' fails.
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Web
Imports System.Drawing

Module M_ライブラリ_ウィンドウ関連
    Public Declare Function SetProcessDPIAware Lib "user32.dll" () As Boolean
    <DllImport("User32.dll")>
    Private Function PrintWindow(ByVal hwnd As IntPtr, ByVal hDC As IntPtr, ByVal nFlags As Integer) As Boolean
    End Function

    <DllImport("gdi32.dll")>
    Public Function GetDeviceCaps(ByVal hDC As IntPtr, ByVal nIndex As Integer) As Integer
    End Function
    Public Declare Function GetDesktopWindow Lib "user32" () As IntPtr
    Public Declare Function GetDC Lib "user32" (ByVal hwnd As IntPtr) As IntPtr
    Public Declare Function GetWindowDC Lib "user32" (ByVal hwnd As IntPtr) As IntPtr
    Public Declare Function ReleaseDC Lib "user32" (ByVal hwnd As IntPtr, ByVal hdc As IntPtr) As Integer

    Private Declare Function CreateCompatibleBitmap Lib "gdi32" (ByVal hdc As IntPtr, ByVal nWidth As Integer, ByVal nHeight As Integer) As IntPtr

    Public Declare Function FindWindowEx Lib "user32" Alias "FindWindowExA" _
        (ByVal hWnd1 As Integer, ByVal hWnd2 As Integer, ByVal lpsz1 As String, ByVal lpsz2 As String) As Integer
    Public Declare Function FindWindow Lib "user32" Alias "FindWindowA" _
        (<MarshalAs(UnmanagedType.LPStr)> ByVal lpClassName As String, <MarshalAs(UnmanagedType.LPStr)> ByVal lpWindowName As String) As Integer
    Public Declare Function MoveWindow Lib "user32" (ByVal hwnd As IntPtr, ByVal x As Integer, ByVal y As Integer, _
                ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal bRepaint As Integer) As Integer
    Public Declare Function GetWindow Lib "user32.dll" (ByVal hWnd As Integer, ByVal uCmd As Integer) As Integer
    Public Declare Function CloseWindow Lib "user32" (ByVal hwnd As IntPtr) As Integer
    Public Declare Function GetForegroundWindow Lib "user32" () As Integer

#Region "Win32API"
    <DllImport("user32.dll")>
    Public Function SetForegroundWindow(ByVal hWnd As IntPtr) As Boolean
    End Function
    <DllImport("user32.dll")>
    Public Function ShowWindowAsync(ByVal hWnd As IntPtr, ByVal nCmdShow As Integer) As Boolean
    End Function
    <DllImport("user32.dll")>
    Public Function IsIconic(ByVal hWnd As IntPtr) As Boolean
    End Function
    ''' <summary>
    ''' Show command passed to ShowWindowAsync to bring a minimized window, as reported by IsIconic,
    ''' back to its normal size and position.
    ''' </summary>
    Public SW_RESTORE As Integer = 9

#End Region

    ''' <summary>
    ''' Finds a top-level window by exact title and renders it with PrintWindow, which draws the
    ''' window's own contents even when other windows cover it. For example, a window rectangle from
    ''' 0 to 799 across at scale 1.5 gives Int(800 * 1.5) = 1200 pixels of width. Returns Nothing if
    ''' no window matches, GetWindowRect fails or any step throws.
    ''' </summary>
    Public Function F_get_window_bmp2(ByVal s As String) As Bitmap
        Dim r As New RECT
        Dim hwnd As IntPtr
        Dim hdc1 As IntPtr
        Dim g As Graphics
        Try

            hwnd = FindWindow(Nothing, s)
            If GetWindowRect(hwnd, r) = 1 Then
                ' dpi_multiby is measured only once per run, from GetDeviceCaps index 90 over 96 on
                ' the screen's DC, before it sizes the bitmap. For example, 144 gives 1.5.
                If dpi_multiby_chk = 0 Then
                    hdc1 = GetDC(IntPtr.Zero)
                    dpi_multiby = GetDeviceCaps(hdc1, 90) / 96
                    ReleaseDC(IntPtr.Zero, hdc1)
                    If dpi_multiby <> 1 Then
                        log1write("dpi倍率を" & dpi_multiby & "倍に設定しました")
                    End If
                    dpi_multiby_chk = 1
                End If
                Dim width As Integer = Int((r.Right - r.Left + 1) * dpi_multiby)
                Dim hight As Integer = Int((r.Bottom - r.Top + 1) * dpi_multiby)
                Dim bmp As New Bitmap(width, hight)
                g = Graphics.FromImage(bmp)
                'Graphicsオブジェクトに描画する

                hdc1 = g.GetHdc()
                ' Flag 0 asks for the whole window, frame included. The HDC must be released
                ' before the Graphics is disposed or the bitmap is used elsewhere.
                Call PrintWindow(hwnd, hdc1, 0)
                g.ReleaseHdc(hdc1)
                g.Dispose()
                ' In debug mode the returned bitmap object is also shown in PictureBox2, so the
                ' caller and the preview share one instance.
                If debug_mode = 1 Then
                    Form1.PictureBox2.Image = bmp
                    Form1.PictureBox2.Refresh()
                End If

                Return bmp
            End If
        Catch ex As Exception
        End Try

        Return Nothing
    End Function
    ''' <summary>
    ''' With ww and wh both negative, which are the defaults, it takes the whole primary screen
    ''' scaled by full_capture_multiby; for example, 1920 wide times 1.5 gives 2880. Otherwise it
    ''' copies a ww by wh rectangle whose top-left corner is (wx, wy). If only one of ww and wh is
    ''' negative, or either is zero, the Bitmap constructor throws and Nothing is returned.
    ''' </summary>
    Public Function F_get_window_bmp3(Optional ByVal wx As Integer = 0, Optional ByVal wy As Integer = 0, Optional ByVal ww As Integer = -1, Optional ByVal wh As Integer = -1) As Bitmap
        Dim g As Graphics = Nothing
        Dim bmp As Bitmap = Nothing
        Try

            If ww < 0 And wh < 0 Then
                Dim width As Integer = Int(System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width * full_capture_multiby)
                Dim hight As Integer = Int(System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height * full_capture_multiby)
                bmp = New Bitmap(width, hight)

                g = Graphics.FromImage(bmp)

                g.CopyFromScreen(New Point(0, 0), New Point(0, 0), bmp.Size)

                g.Dispose()
                Return bmp


            End If
            bmp = New Bitmap(ww, wh)
            g = Graphics.FromImage(bmp)
            g.CopyFromScreen(New Point(wx, wy), New Point(0, 0), bmp.Size)
            g.Dispose()
            Return bmp

        Catch ex As Exception
            ' A failed screen copy releases what it took.
            If g IsNot Nothing Then g.Dispose()
            If bmp IsNot Nothing Then bmp.Dispose()
        End Try

        Return Nothing
    End Function
    ''' <summary>
    ''' Matches the Win32 RECT layout field for field, so GetWindowRect can fill it by reference
    ''' with screen coordinates.
    ''' </summary>
    Public Structure RECT
        Dim Left As Integer
        Dim Top As Integer
        Dim Right As Integer
        Dim Bottom As Integer
    End Structure

    <DllImport("user32", CharSet:=CharSet.Auto)>
    Public Function GetWindowText(ByVal hWnd As IntPtr, ByVal lpString As StringBuilder, ByVal nMaxCount As Integer) As Integer
    End Function


    <DllImport("user32")>
    Public Function IsWindowVisible(ByVal hWnd As IntPtr) As Integer
    End Function
    ''' <summary>
    ''' Returns nonzero on success, and the callers here compare the result with exactly 1.
    ''' </summary>
    Declare Function GetWindowRect Lib "user32" Alias "GetWindowRect" (ByVal hwnd As Integer, ByRef lpRect As RECT) As Integer

    ''' <summary>
    ''' Because mode is fixed at 1, a wh below 0 or above 100, including the default -1, skips the
    ''' window lookup. It then copies an area 1.5 times the primary screen starting at (wx, wy),
    ''' since r is still all zeros at that point. Only a wh from 0 to 100 reaches the window path,
    ''' which copies from the window's top-left corner plus the offset.
    ''' </summary>
    Public Function F_get_window_bmp(ByVal s As String, Optional ByVal wx As Integer = 0, Optional ByVal wy As Integer = 0, Optional ByVal ww As Integer = -1, Optional ByVal wh As Integer = -1) As Bitmap
        Dim r As New RECT
        Dim g As Graphics = Nothing
        Dim bmp As Bitmap = Nothing
        Dim mode As Integer = 1

        Try
            If mode = 1 And (wh < 0 Or wh > 100) Then
                Dim height As Integer = Screen.PrimaryScreen.Bounds.Height
                Dim width As Integer = Screen.PrimaryScreen.Bounds.Width
                height = Int(height * 1.5)
                width = Int(width * 1.5)
                bmp = New Bitmap(width, height)
                g = Graphics.FromImage(bmp)
                g.CopyFromScreen(New Point(r.Left + wx, r.Top + wy), New Point(0, 0), bmp.Size)

                g.Dispose()

                Return bmp

            End If
            Dim hwnd As IntPtr
            Dim width1, height1 As Integer
            hwnd = FindWindow(Nothing, s)
            If GetWindowRect(hwnd, r) = 1 Then
                ' The default size is the window rectangle scaled by dpi_multiby as it currently
                ' stands. ww and wh replace it only when both are positive, so a wh of 0 keeps the
                ' window size.
                width1 = Int((r.Right - r.Left + 1) * dpi_multiby)
                height1 = Int((r.Bottom - r.Top + 1) * dpi_multiby)
                If (ww > 0 And wh > 0) Then
                    width1 = ww
                    height1 = wh
                End If
                bmp = New Bitmap(width1, height1)
                g = Graphics.FromImage(bmp)
                ' The source point is in screen coordinates, so unlike PrintWindow this copies
                ' whatever is on top at the window's position.
                g.CopyFromScreen(New Point(r.Left + wx, r.Top + wy), New Point(0, 0), bmp.Size)

                g.Dispose()

                Return bmp
            End If
        Catch ex As Exception
            If g IsNot Nothing Then g.Dispose()
            If bmp IsNot Nothing Then bmp.Dispose()
        End Try

        Return Nothing
    End Function

End Module
