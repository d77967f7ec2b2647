' Loads a picture, prints its size and first pixel, and saves its negative as PNG.
' Usage: Example.exe in.png out.png
Module Example

    Sub Main(ByVal args() As String)
        Dim pic As New CalvobexClass1(New Bitmap(args(0)))
        Dim w As Integer = pic.CalvobexWidth()
        Dim h As Integer = pic.CalvobexHeight()
        Console.WriteLine("size: " & w & " x " & h)
        Console.WriteLine("pixel (0, 0): red " & pic.CalvobexGetRedXY(0, 0) & ", green " & pic.CalvobexGetGeenXY(0, 0) & ", blue " & pic.CalvobexGetBlueXY(0, 0))

        For y As Integer = 0 To h - 1
            For x As Integer = 0 To w - 1
                pic.CalvobexSetPixelXY(x, y, 255 - pic.CalvobexGetRedXY(x, y), 255 - pic.CalvobexGetGeenXY(x, y), 255 - pic.CalvobexGetBlueXY(x, y))
            Next
        Next

        Dim outBmp As New Bitmap(w, h, Imaging.PixelFormat.Format24bppRgb)
        pic.CalvobexBytetoBmp(outBmp)
        outBmp.Save(args(1), Imaging.ImageFormat.Png)
    End Sub

End Module
