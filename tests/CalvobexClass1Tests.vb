''' <summary>
''' Tests check that CalvobexClass1, built from a Bitmap, reports its width and height, reads each
''' pixel's red, green and blue bytes by x and y, takes edits as a Color or as three bytes, and
''' writes the pixels back into a 24bpp bitmap. Each test builds a fresh picture from Picture, so no
''' state passes between tests. The last test covers the edge cases: a Nothing picture gives zero
''' size and zero channels, and reads or writes outside the grid return zero and change nothing.
''' </summary>
Public Class CalvobexClass1Tests

    ' 3 x 2 pixels, so each 24bpp row of 9 bytes is padded to a stride of 12.
    Private Shared Function Picture() As Bitmap
        Dim bmp As New Bitmap(3, 2)
        bmp.SetPixel(0, 0, Color.FromArgb(10, 20, 30))
        bmp.SetPixel(1, 0, Color.FromArgb(200, 100, 50))
        bmp.SetPixel(2, 0, Color.FromArgb(255, 0, 128))
        bmp.SetPixel(0, 1, Color.FromArgb(1, 2, 3))
        bmp.SetPixel(1, 1, Color.FromArgb(90, 180, 240))
        bmp.SetPixel(2, 1, Color.FromArgb(64, 32, 16))
        Return bmp
    End Function

    ''' <summary>
    ''' Reads red, green and blue in that order, so one Assert.Equal can compare a whole pixel
    ''' against a byte array.
    ''' </summary>
    Private Shared Function Channels(ByVal pic As CalvobexClass1, ByVal x As Integer, ByVal y As Integer) As Byte()
        Return New Byte() {pic.CalvobexGetRedXY(x, y), pic.CalvobexGetGeenXY(x, y), pic.CalvobexGetBlueXY(x, y)}
    End Function

    <Fact>
    Public Sub LoadGivesTheSize()
        Dim pic As New CalvobexClass1(Picture())
        Assert.Equal(3, pic.CalvobexWidth())
        Assert.Equal(2, pic.CalvobexHeight())
    End Sub

    <Fact>
    Public Sub ReadGivesEachChannelOfEachPixel()
        Dim pic As New CalvobexClass1(Picture())
        Assert.Equal(New Byte() {10, 20, 30}, Channels(pic, 0, 0))
        Assert.Equal(New Byte() {255, 0, 128}, Channels(pic, 2, 0))
        Assert.Equal(New Byte() {64, 32, 16}, Channels(pic, 2, 1))
    End Sub

    <Fact>
    Public Sub EditByColorAndByBytesChangesWhatIsRead()
        Dim pic As New CalvobexClass1(Picture())
        ' Pixel (1, 0) is edited through the Color overload and (0, 1) through the three-byte
        ' overload.
        pic.CalvobexSetPixelXY(1, 0, Color.FromArgb(7, 8, 9))
        pic.CalvobexSetPixelXY(0, 1, 250, 251, 252)
        Assert.Equal(New Byte() {7, 8, 9}, Channels(pic, 1, 0))
        Assert.Equal(New Byte() {250, 251, 252}, Channels(pic, 0, 1))
    End Sub

    <Fact>
    Public Sub WriteBackPutsTheGridsWithEditsIntoABitmap()
        Dim pic As New CalvobexClass1(Picture())
        pic.CalvobexSetPixelXY(1, 1, 5, 6, 7)
        ' Pixels (1, 0) and (2, 1) show that unedited values survive the write-back, and (1, 1)
        ' shows the edit.
        Dim outBmp As New Bitmap(3, 2, Imaging.PixelFormat.Format24bppRgb)
        pic.CalvobexBytetoBmp(outBmp)
        Assert.Equal(Color.FromArgb(200, 100, 50).ToArgb(), outBmp.GetPixel(1, 0).ToArgb())
        Assert.Equal(Color.FromArgb(64, 32, 16).ToArgb(), outBmp.GetPixel(2, 1).ToArgb())
        Assert.Equal(Color.FromArgb(5, 6, 7).ToArgb(), outBmp.GetPixel(1, 1).ToArgb())
    End Sub

    <Fact>
    Public Sub MissingPictureAndPointsPastTheGridReadZeroAndChangeNothing()
        Dim empty As New CalvobexClass1(Nothing)
        Assert.Equal(0, empty.CalvobexWidth())
        Assert.Equal(0, empty.CalvobexHeight())
        Assert.Equal(0, empty.CalvobexGetRedXY(0, 0) + empty.CalvobexGetGeenXY(0, 0) + empty.CalvobexGetBlueXY(0, 0))

        Dim pic As New CalvobexClass1(Picture())
        ' x = 3 and y = 2 are one past the last column and row, so every read falls outside the
        ' grid.
        Assert.Equal(0, pic.CalvobexGetRedXY(3, 0) + pic.CalvobexGetGeenXY(0, 2) + pic.CalvobexGetBlueXY(3, 2))
        pic.CalvobexSetPixelXY(3, 1, Color.White)
        pic.CalvobexSetPixelXY(2, 2, 255, 255, 255)
        Dim outBmp As New Bitmap(3, 2, Imaging.PixelFormat.Format24bppRgb)
        pic.CalvobexBytetoBmp(outBmp)
        ' The output is compared with a newly built Picture, not with pic, to show that the two
        ' out-of-range writes changed no pixel.
        Dim fresh As Bitmap = Picture()
        For y As Integer = 0 To 1
            For x As Integer = 0 To 2
                Assert.Equal(fresh.GetPixel(x, y).ToArgb(), outBmp.GetPixel(x, y).ToArgb())
            Next
        Next
    End Sub

End Class
