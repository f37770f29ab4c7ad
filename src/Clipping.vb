' Builds a window-shaped Region from a bitmap, treating the color of the top-left pixel as
' background to cut away. Both methods store their results in the public fields reg and bm,
' replacing whatever an earlier call left there. The second method first assembles a wider bitmap
' from a left and a right image separated by a gap, then runs the same row scan.
Imports System.Drawing.Imaging 

Public Class Clipping
    ''' <summary>
    ''' Union of one-pixel-high rectangles, one per run of non-background pixels, shifted right by
    ''' bSize and down by cSize.
    ''' </summary>
    Public reg As Region
    Public bm As Bitmap
    
    Public Sub baseScanBitmap(ByVal bmp1 As String, ByVal cSize As Integer, ByVal bSize As Integer) 'bmp1 为运行目录的图片
        Dim x1, y1, x2 As Integer
        Dim PLColor, pcolor As Color
        bm = Image.FromFile(bmp1)

        ' Starts empty so that only the runs added by Union make up the shape.
        reg = New Region(New Rectangle(0, 0, 0, 0))
        PLColor = bm.GetPixel(0, 0)
        For y1 = cSize To (bm.Height - 1) + cSize 'cSize = Clip 顶部坐标 如果窗体边框为1像素 闭设这个值为1
            x2 = -1
            ' x1 runs one column past the image so that a run touching the right edge is still
            ' closed on the next line.
            For x1 = bSize To bm.Width + bSize
                If (x1 - bSize) = bm.Width Then
                    '最后一行像素
                    If x2 <> -1 Then
                        reg.Union(New Rectangle(x2, y1, x1 - x2, 1))
                    End If
                Else
                    pcolor = bm.GetPixel(x1 - bSize, y1 - cSize)
                    If Not pcolor.Equals(PLColor) Then
                        '当前像素不相同
                        If x2 = -1 Then
                            x2 = x1
                        End If
                    Else
                        '当前像素相同
                        If x2 <> -1 Then
                            ' A run ends at the first background pixel, so with bSize 2 and row
                            ' pixels key, A, A, key the run starting at x2=3 ends at x1=5, giving
                            ' width 2.
                            reg.Union(New Rectangle(x2, y1, x1 - x2, 1))
                            x2 = -1
                        End If
                    End If
                End If
            Next
        Next
    End Sub
    Public Sub iTunesScan(ByVal bmp1 As String, ByVal bmp3 As String, _
                ByVal MiddleWidth As Integer, ByVal cSize As Integer, ByVal bSize As Integer) 'bmp1 bmp3 为运行目录的图片 , MiddleWidth 修改模式 缩小的像素 窗口宽度 窗体增加的宽度
        Dim x1, y1, x2 As Integer
        Dim PLColor, pcolor As Color
        Dim Bmp As Bitmap = Bitmap.FromFile(bmp1)
        Dim BmpRight As Bitmap = Bitmap.FromFile(bmp3)
        ' Gap pixels are never written and keep the new bitmap's initial value.
        bm = New Bitmap(Bmp.Width + MiddleWidth + BmpRight.Width, Bmp.Height) 'MiddleWidth 窗口修改,减小的实际宽度

        reg = New Region(New Rectangle(0, 0, 0, 0))
        PLColor = Bmp.GetPixel(0, 0)

        For y1 = 0 To Bmp.Height - 1
            '复制左边图片 到bm
            For x1 = 0 To Bmp.Width - 1
                bm.SetPixel(x1, y1, Bmp.GetPixel(x1, y1))
            Next
        Next
        For y1 = 0 To BmpRight.Height - 1
            '复制右边图片 到bm
            For x1 = Bmp.Width + MiddleWidth To BmpRight.Width - 1 + Bmp.Width + MiddleWidth
                bm.SetPixel(x1, y1, BmpRight.GetPixel(x1 - Bmp.Width - MiddleWidth, y1))
            Next
        Next
        ' Forces this one pixel to the background color so the scan leaves it out of the region.
        bm.SetPixel(Bmp.Width + MiddleWidth + BmpRight.Width - 34, 15, PLColor)

        For y1 = cSize To (bm.Height - 1) + cSize
            x2 = -1
            For x1 = bSize To bm.Width + bSize
                If (x1 - bSize) = bm.Width Then
                    '最后一行像素
                    If x2 <> -1 Then
                        reg.Union(New Rectangle(x2, y1, x1 - x2, 1))
                    End If
                Else
                    pcolor = bm.GetPixel(x1 - bSize, y1 - cSize) 'bSize 边框宽度
                    If Not pcolor.Equals(PLColor) Then
                        '当前像素不相同
                        If x2 = -1 Then
                            x2 = x1
                        End If
                    Else
                        '当前像素相同
                        If x2 <> -1 Then
                            reg.Union(New Rectangle(x2, y1, x1 - x2, 1))
                            x2 = -1
                        End If
                    End If
                End If
            Next
        Next
        ' Only the source images are disposed, and bm stays in use for the caller.
        Bmp.Dispose() : BmpRight.Dispose()
    End Sub
End Class
