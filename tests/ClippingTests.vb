''' <summary>
''' Tests the Clipping type without a display, by building bitmap files, passing their paths to its
''' scan methods, and checking both the resulting bm bitmap and the reg region built from it. Saved
''' writes a one-colour bitmap with chosen white points to a temporary BMP file.
''' AssertRegionFollowsPixels then checks, point by point, that reg holds exactly the pixels that
''' differ from the bitmap's top-left corner, moved by the two offsets the scan was given.
''' </summary>
Public Class ClippingTests
    Private Shared ReadOnly Background As Color = Color.FromArgb(255, 255, 255)

    ' Saves a bitmap of the given size, all background but the listed points, for the Clipping calls that read files.
    Private Shared Function Saved(ByVal width As Integer, ByVal height As Integer, ByVal fill As Color, ParamArray ByVal backgroundPoints() As Point) As String
        Dim bmp As New Bitmap(width, height)
        For y As Integer = 0 To height - 1
            For x As Integer = 0 To width - 1
                bmp.SetPixel(x, y, fill)
            Next
        Next
        ' The points are set after the fill so they override it; a point outside the bitmap makes
        ' SetPixel throw.
        For Each p As Point In backgroundPoints
            bmp.SetPixel(p.X, p.Y, Background)
        Next
        Dim path As String = IO.Path.GetTempFileName()
        bmp.Save(path, Imaging.ImageFormat.Bmp)
        Return path
    End Function

    ' Every pixel of bm that differs from its corner is in the region, shifted right by bSize and down by cSize; no other point is.
    Private Shared Sub AssertRegionFollowsPixels(ByVal clip As Clipping, ByVal cSize As Integer, ByVal bSize As Integer)
        Dim corner As Color = clip.bm.GetPixel(0, 0)
        ' Both loops start one pixel before and end one pixel after the bitmap, so the region must
        ' also stay empty on the ring just outside its edges.
        For y As Integer = -1 To clip.bm.Height
            For x As Integer = -1 To clip.bm.Width
                Dim inside As Boolean = x >= 0 And y >= 0 And x < clip.bm.Width And y < clip.bm.Height
                ' AndAlso keeps GetPixel from running on that outer ring, where it would throw.
                Dim expected As Boolean = inside AndAlso clip.bm.GetPixel(x, y).ToArgb() <> corner.ToArgb()
                Assert.True(expected = clip.reg.IsVisible(x + bSize, y + cSize), "pixel " & x & "," & y)
            Next
        Next
    End Sub

    <Fact>
    Public Sub BaseScanBitmap_LoadsTheImage_AndCutsItsBackgroundOutOfTheShiftedRegion()
        Dim clip As New Clipping
        clip.baseScanBitmap(Saved(5, 3, Color.Red, New Point(0, 0), New Point(2, 1), New Point(4, 1), New Point(4, 2)), 2, 1)

        Assert.Equal(New Size(5, 3), clip.bm.Size)
        Assert.Equal(Color.Red.ToArgb(), clip.bm.GetPixel(3, 1).ToArgb())
        Assert.Equal(Background.ToArgb(), clip.bm.GetPixel(4, 1).ToArgb())
        AssertRegionFollowsPixels(clip, 2, 1)
        ' Worked example: background pixel (2,1) lands at (3,3) and is left out, while red pixel
        ' (0,2) lands at (1,4) and is kept.
        Assert.False(clip.reg.IsVisible(2 + 1, 1 + 2))
        Assert.True(clip.reg.IsVisible(0 + 1, 2 + 2))
    End Sub

    <Fact>
    Public Sub ITunesScan_JoinsLeftGapAndRight_AndCutsTheHole34FromTheRightOnRow15()
        Dim clip As New Clipping
        Dim left As String = Saved(5, 16, Color.Red, New Point(0, 0), New Point(1, 3))
        Dim right As String = Saved(40, 10, Color.Blue, New Point(39, 9))
        clip.iTunesScan(left, right, 3, 19, 3)

        ' Width is 5 left + 3 gap + 40 right = 48, and the height comes from the left image, 16.
        Assert.Equal(New Size(48, 16), clip.bm.Size)
        Assert.Equal(Color.Red.ToArgb(), clip.bm.GetPixel(4, 0).ToArgb())
        ' Point (6,5) lies in gap columns 5 to 7, which stay transparent.
        Assert.Equal(0, clip.bm.GetPixel(6, 5).A)
        Assert.Equal(Color.Blue.ToArgb(), clip.bm.GetPixel(8, 0).ToArgb())
        Assert.Equal(Background.ToArgb(), clip.bm.GetPixel(8 + 39, 9).ToArgb())
        ' Point (20,12) is below the right image's 10 rows, so it is transparent too.
        Assert.Equal(0, clip.bm.GetPixel(20, 12).A)
        ' The hole: 48 - 34 = 14, on row 15, inside the gap below the right image.
        Assert.Equal(Background.ToArgb(), clip.bm.GetPixel(14, 15).ToArgb())
        Assert.False(clip.reg.IsVisible(14 + 3, 15 + 19))
        AssertRegionFollowsPixels(clip, 19, 3)
    End Sub

    <Fact>
    Public Sub ITunesScan_RightImageTallerThanTheLeft_Throws()
        Dim clip As New Clipping
        ' A 17-row right image is taller than the 16-row left one, and any exception type passes.
        Assert.ThrowsAny(Of Exception)(Sub() clip.iTunesScan(Saved(5, 16, Color.Red), Saved(40, 17, Color.Blue), 3, 0, 0))
    End Sub
End Class
