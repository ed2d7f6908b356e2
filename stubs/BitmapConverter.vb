' Stand-in for OpenCvSharp.Extensions.BitmapConverter (OpenCvSharp4.Extensions is not served
' here): 32 and 24 bpp Bitmaps to CV_8UC4 / CV_8UC3 Mats, and Mats of 1, 3 or 4 channels back.
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports OpenCvSharp

Namespace Global.OpenCvSharp.Extensions
    Public Module BitmapConverter
        Public Function ToMat(ByVal bmp As Bitmap) As Mat
            ' Every format other than 24 bpp is locked as 32 bpp ARGB and becomes CV_8UC4.
            ' OpenCvSharp instead gives CV_8UC1 for 8 bpp indexed bitmaps and throws for formats
            ' it does not support.
            Dim fmt As PixelFormat = If(bmp.PixelFormat = PixelFormat.Format24bppRgb, PixelFormat.Format24bppRgb, PixelFormat.Format32bppArgb)
            Dim mat As New Mat(bmp.Height, bmp.Width, If(fmt = PixelFormat.Format24bppRgb, MatType.CV_8UC3, MatType.CV_8UC4))
            Dim bd As BitmapData = bmp.LockBits(New Rectangle(0, 0, bmp.Width, bmp.Height), ImageLockMode.ReadOnly, fmt)
            Try
                CopyRows(bd.Scan0, bd.Stride, mat.Data, CInt(mat.Step()), CInt(mat.Step()), bmp.Height)
            Finally
                bmp.UnlockBits(bd)
            End Try
            Return mat
        End Function

        Public Function ToBitmap(ByVal mat As Mat) As Bitmap
            Dim fmt As PixelFormat
            Select Case mat.Channels()
                Case 1
                    fmt = PixelFormat.Format8bppIndexed
                Case 3
                    fmt = PixelFormat.Format24bppRgb
                Case Else
                    fmt = PixelFormat.Format32bppArgb
            End Select
            Dim bmp As New Bitmap(mat.Width, mat.Height, fmt)
            If fmt = PixelFormat.Format8bppIndexed Then
                Dim pal As ColorPalette = bmp.Palette
                For i As Integer = 0 To 255
                    pal.Entries(i) = Color.FromArgb(i, i, i)
                Next
                bmp.Palette = pal
            End If
            Dim bd As BitmapData = bmp.LockBits(New Rectangle(0, 0, mat.Width, mat.Height), ImageLockMode.WriteOnly, fmt)
            Try
                CopyRows(mat.Data, CInt(mat.Step()), bd.Scan0, bd.Stride, mat.Width * mat.Channels(), mat.Height)
            Finally
                bmp.UnlockBits(bd)
            End Try
            Return bmp
        End Function

        Private Sub CopyRows(ByVal src As IntPtr, ByVal srcStep As Integer, ByVal dst As IntPtr, ByVal dstStep As Integer, ByVal rowBytes As Integer, ByVal rows As Integer)
            Dim buf(rowBytes - 1) As Byte
            For y As Integer = 0 To rows - 1
                Marshal.Copy(src + y * srcStep, buf, 0, rowBytes)
                Marshal.Copy(buf, 0, dst + y * dstStep, rowBytes)
            Next
        End Sub
    End Module
End Namespace
