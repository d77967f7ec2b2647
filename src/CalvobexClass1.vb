' Holds one image as separate width-by-height byte grids, indexed (x, y): one grid of grey levels
' and one each for red, green and blue, plus a 256-bin histogram of the grey levels with their
' minimum and maximum. The public constructor copies the input into a 24bpp clone. SyvaVikInit
' then runs in a fixed order: it sizes the grey grid, fills it through mono and toMat, counts it
' in calcHist, and finally allocates and fills the colour grids through toRGB and toRGBMat.
' Callers read and edit pixels in the colour grids through the Get/Set methods, and
' CalvobexBytetoBmp writes those grids back into a bitmap of the same size. The grey grid and
' histogram are filled only at construction, so later colour edits do not change them.
Imports System.Drawing
Imports System.Windows.Forms

Public Class CalvobexClass1

    ''' <summary>
    ''' Leaves the object empty: sizes are 0, every grid is Nothing, and minY/maxY start at 255/0 so
    ''' that any first real sample replaces them.
    ''' </summary>
    Private Sub New()
        SyvaVikReset()
    End Sub

    ''' <summary>
    ''' Every grid is a separate array filled from the clone, so the clone can be disposed as soon
    ''' as SyvaVikInit returns and inBmp itself is never locked or changed.
    ''' </summary>
    Public Sub New(ByVal inBmp As Bitmap)
        Try
            Dim newRect As New Rectangle(0, 0, inBmp.Width, inBmp.Height)
            ' The clone is forced to 24bpp so each pixel is three bytes, which the i * 3 offsets
            ' in toMat, toRGBMat and CalvobexBytetoBmp rely on.
            Dim outBmp As Bitmap = inBmp.Clone(newRect, Imaging.PixelFormat.Format24bppRgb)
            SyvaVikInit(outBmp)
            outBmp.Dispose()

        Catch ex As Exception

        End Try
    End Sub


    Private bmpWidth As Integer = 0
    Private bmpHeight As Integer = 0
    Private histgram() As UInteger = Nothing

    Private yMatrix(,) As Byte = Nothing
    Private rMatrix(,) As Byte = Nothing
    Private gMatrix(,) As Byte = Nothing
    Private bMatrix(,) As Byte = Nothing

    Private maxY As Byte
    Private minY As Byte


    Private Sub SyvaVikReset()
        Try
            bmpWidth = 0
            bmpHeight = 0
            histgram = Nothing
            yMatrix = Nothing
            rMatrix = Nothing
            gMatrix = Nothing
            bMatrix = Nothing
            maxY = 0
            minY = 255

        Catch ex As Exception
            MessageBox.Show(ex.Message())
        End Try
    End Sub

    Private Sub SyvaVikInit(ByVal inBmp As System.Drawing.Bitmap)
        Try

            bmpWidth = inBmp.Width
            bmpHeight = inBmp.Height

            ' The grid is (Width, Height) with upper bounds inclusive, so a 4x3 image gives
            ' indexes x 0..3 and y 0..2.
            ReDim Me.yMatrix(inBmp.Width - 1, inBmp.Height - 1)
            Me.histgram = New UInteger(255) {}
            ' toMat and calcHist receive the arrays by value, but arrays are references, so their
            ' writes land in the fields themselves.
            toMat(inBmp, Me.yMatrix)
            calcHist(Me.yMatrix, Me.histgram)
            ' toRGB sizes the colour grids from the same bitmap as the grey grid, so all four
            ' grids share the same bounds.
            toRGB(inBmp)

        Catch ex As Exception
            MessageBox.Show(ex.Message())
        End Try
    End Sub

    ''' <summary>
    ''' Gets grey levels by drawing inBmp through the mono colour matrix and then reading one byte
    ''' per pixel from the locked copy.
    ''' </summary>
    Private Sub toMat(ByVal inBmp As System.Drawing.Bitmap, ByVal matrix(,) As Byte)
        Dim i As Integer
        Dim j As Integer

        Try
            Dim monoBmp As Bitmap = New Bitmap(inBmp.Width, inBmp.Height, Imaging.PixelFormat.Format24bppRgb)
            mono(inBmp, monoBmp)                      '白黒化

            '*****バイトイメージとしてビットマップにアクセスする
            Dim bmpData As System.Drawing.Imaging.BitmapData
            Dim head As IntPtr
            Dim size As Integer
            Dim rowStart As Integer

            Dim newRect As New Rectangle(0, 0, monoBmp.Width, monoBmp.Height)          'ロックする領域を指定する
            '指定された領域をロックし、イメージデータへのアドレスを取得する
            bmpData = monoBmp.LockBits(newRect, Imaging.ImageLockMode.ReadWrite, Imaging.PixelFormat.Format24bppRgb)
            head = bmpData.Scan0
            ' Stride is the row length in bytes, rounded up to a multiple of four; for example, a
            ' 5-pixel-wide row uses 15 bytes but has a stride of 16.
            size = bmpData.Stride * inBmp.Height               '走査線幅*縦ピクセル数

            '//使用例「ピクセルへのインデックス(1パケット分)
            '//        B:   0,  3,  6,
            '//        G:   1,  4,  7,
            '//        R:   2,  5,  8,
            Dim buffer(size - 1) As Byte       'バイト配列を１パケット分用意し、ピクセルデータをコピー
            System.Runtime.InteropServices.Marshal.Copy(head, buffer, 0, size)

            monoBmp.UnlockBits(bmpData)                               '同時アクセスを防ぐためロックを解除する

            For j = 0 To monoBmp.Height - 1
                ' Starting each row at j * Stride skips the padding bytes at the end of the
                ' previous row.
                rowStart = j * bmpData.Stride

                For i = 0 To monoBmp.Width - 1
                    ' Only the blue byte (offset 0) is read, since mono writes the same value into
                    ' all three channels of each pixel.
                    matrix(i, j) = buffer(rowStart + i * 3)

                Next
            Next
            monoBmp.Dispose()

        Catch ex As Exception
            MessageBox.Show(ex.Message())
        End Try
    End Sub

    ''' <summary>
    ''' Splits inBmp into three channel grids, which the caller must already have sized at least
    ''' Width by Height.
    ''' </summary>
    Private Sub toRGBMat(ByVal inBmp As System.Drawing.Bitmap, ByVal rMat(,) As Byte, ByVal gMat(,) As Byte, ByVal bMat(,) As Byte)
        Dim i As Integer
        Dim j As Integer

        Try

            ' In a locked 24bpp buffer each pixel is stored blue, green, red, so blue is at offset
            ' 0 and red at offset 2.
            Const indexB As Integer = 0  'B016、インデックス値は reference document を見ること
            Const indexG As Integer = 1  'G0116
            Const indexR As Integer = 2  'R0116

            '*****バイトイメージとしてビットマップにアクセスする
            Dim bmpData As System.Drawing.Imaging.BitmapData
            Dim head As IntPtr
            Dim size As Integer
            Dim rowStart As Integer

            Dim newRect As New Rectangle(0, 0, inBmp.Width, inBmp.Height)          'ロックする領域を指定する
            '指定された領域をロックし、イメージデータへのアドレスを取得する
            bmpData = inBmp.LockBits(newRect, Imaging.ImageLockMode.ReadWrite, Imaging.PixelFormat.Format24bppRgb)
            head = bmpData.Scan0
            size = bmpData.Stride * inBmp.Height               '走査線幅*縦ピクセル数

            '//使用例「ピクセルへのインデックス(1パケット分)
            '//        B:   0,  3,  6,
            '//        G:   1,  4,  7,
            '//        R:   2,  5,  8,
            Dim buffer(size - 1) As Byte       'バイト配列を１パケット分用意し、ピクセルデータをコピー
            System.Runtime.InteropServices.Marshal.Copy(head, buffer, 0, size)

            inBmp.UnlockBits(bmpData)                               '同時アクセスを防ぐためロックを解除する

            ' Row and column offsets work as in toMat; for pixel (2, 1) with a stride of 16, red
            ' is at 16 + 6 + 2 = 24.
            For j = 0 To inBmp.Height - 1
                rowStart = j * bmpData.Stride

                For i = 0 To inBmp.Width - 1
                    bMat(i, j) = buffer(rowStart + i * 3 + indexB)
                    gMat(i, j) = buffer(rowStart + i * 3 + indexG)
                    rMat(i, j) = buffer(rowStart + i * 3 + indexR)

                Next
            Next

        Catch ex As Exception
            MessageBox.Show(ex.Message())
        End Try
    End Sub

    Private Function toRGB(ByVal inBmp As System.Drawing.Bitmap) As Boolean
        Dim ret As Boolean = True

        Try


            ' ReDim makes new zeroed grids, so any grid references handed out earlier no longer
            ' point at the fields.
            ReDim Me.rMatrix(inBmp.Width - 1, inBmp.Height - 1)
            ReDim Me.gMatrix(inBmp.Width - 1, inBmp.Height - 1)
            ReDim Me.bMatrix(inBmp.Width - 1, inBmp.Height - 1)

            toRGBMat(inBmp, Me.rMatrix, Me.gMatrix, Me.bMatrix)

        Catch ex As Exception

        End Try
        Return ret

    End Function


    ''' <summary>
    ''' Clears the histogram and then counts each grid value in one pass, tracking the extremes as
    ''' it goes; for values 10, 10 and 200 it gives bin 10 = 2, bin 200 = 1, minY 10 and maxY 200.
    ''' </summary>
    Private Sub calcHist(ByVal yMatrix(,) As Byte, ByVal histgram() As UInteger)
        Dim i As Integer
        Dim x As Integer
        Dim y As Integer

        Try
            ' The extremes start inverted, so an empty grid leaves maxY 0 and minY 255.
            Me.maxY = 0
            Me.minY = 255

            For i = 0 To histgram.Length - 1
                histgram(i) = 0
            Next

            For y = 0 To yMatrix.GetLength(1) - 1
                For x = 0 To yMatrix.GetLength(0) - 1
                    histgram(yMatrix(x, y)) += 1
                    If (Me.maxY < yMatrix(x, y)) Then Me.maxY = yMatrix(x, y)
                    If (Me.minY > yMatrix(x, y)) Then Me.minY = yMatrix(x, y)
                Next
            Next

        Catch ex As Exception
            MessageBox.Show(ex.Message())
        End Try

    End Sub

    ''' <summary>
    ''' Copies the three colour grids into inBmp in place. The grids must cover inBmp's full Width
    ''' and Height; a larger grid is only partly copied.
    ''' </summary>
    Public Sub CalvobexBytetoBmp(ByVal inBmp As System.Drawing.Bitmap)
        Dim i As Integer
        Dim j As Integer

        Try

            Const indexB As Integer = 0  'B016、インデックス値は reference document を見ること
            Const indexG As Integer = 1  'G0116
            Const indexR As Integer = 2  'R0116

            '*****バイトイメージとしてビットマップにアクセスする
            Dim bmpData As System.Drawing.Imaging.BitmapData
            Dim head As IntPtr
            Dim size As Integer
            Dim rowStart As Integer

            Dim newRect As New Rectangle(0, 0, inBmp.Width, inBmp.Height)          'ロックする領域を指定する
            '指定された領域をロックし、イメージデータへのアドレスを取得する
            bmpData = inBmp.LockBits(newRect, Imaging.ImageLockMode.ReadWrite, Imaging.PixelFormat.Format24bppRgb)
            head = bmpData.Scan0
            size = bmpData.Stride * inBmp.Height               '走査線幅*縦ピクセル数

            '//使用例「ピクセルへのインデックス(1パケット分)
            '//        B:   0,  3,  6,
            '//        G:   1,  4,  7,
            '//        R:   2,  5,  8,
            Dim buffer(size - 1) As Byte       'バイト配列を１パケット分用意し、ピクセルデータをコピー
            Try
                For j = 0 To inBmp.Height - 1
                    rowStart = j * bmpData.Stride

                    For i = 0 To inBmp.Width - 1
                        buffer(rowStart + i * 3 + indexB) = Me.bMatrix(i, j)
                        buffer(rowStart + i * 3 + indexG) = Me.gMatrix(i, j)
                        buffer(rowStart + i * 3 + indexR) = Me.rMatrix(i, j)
                    Next
                Next

                ' Pixels reach inBmp only through this copy into the locked memory, done before
                ' the lock is released.
                System.Runtime.InteropServices.Marshal.Copy(buffer, 0, head, size)

            Finally
                ' Runs even when the grids are missing or smaller than inBmp, so inBmp is not left locked.
                inBmp.UnlockBits(bmpData)                               '同時アクセスを防ぐためロックを解除する
            End Try


        Catch ex As Exception
            MessageBox.Show(ex.Message())

        End Try
    End Sub


    ''' <summary>
    ''' Draws inBmp onto monoBmp through a colour matrix that sets every output channel to the same
    ''' weighted sum of the input red, green and blue, so each pixel becomes a shade of grey.
    ''' </summary>
    Private Sub mono(ByVal inBmp As Bitmap, ByVal monoBmp As Bitmap)
        Try
            ' Bitmapを白黒にする
            ' カラーマトリックスを作成する
            Dim mtx As New System.Drawing.Imaging.ColorMatrix(New Single()() { _
                 New Single() {0.298912F, 0.298912F, 0.298912F, 0, 0}, _
                 New Single() {0.586611F, 0.586611F, 0.586611F, 0, 0}, _
                 New Single() {0.114478F, 0.114478F, 0.114478F, 0, 0}, _
                 New Single() {0, 0, 0, 1, 0}, _
                 New Single() {0, 0, 0, 0, 1} _
            })

            ' monoBmp must be at least as large as inBmp, because the drawing targets (0, 0,
            ' Width, Height).
            Dim g As Graphics = Graphics.FromImage(monoBmp)
            Dim rc As New Rectangle(0, 0, inBmp.Width, inBmp.Height)

            ' ImageAttributesを作成する
            Dim ia As New System.Drawing.Imaging.ImageAttributes()
            ' ColorMatrixを設定する
            ia.SetColorMatrix(mtx)
            ' ImageAttributesを使用して描画する
            g.DrawImage(inBmp, rc, 0, 0, inBmp.Width, inBmp.Height, GraphicsUnit.Pixel, ia)
            ia.Dispose()
            g.Dispose()

        Catch ex As Exception
            MessageBox.Show(ex.Message())
        End Try
    End Sub
    ''' <summary>
    ''' For a Nothing input, retBmp stays Nothing; the exception from the inner mono is caught and
    ''' reported there, and Nothing is returned.
    ''' </summary>
    Private Function mono(ByVal inBmp As Bitmap) As Bitmap
        Dim retBmp As Bitmap = Nothing
        If inBmp IsNot Nothing Then
            retBmp = New Bitmap(inBmp.Width, inBmp.Height, Imaging.PixelFormat.Format24bppRgb)
        End If
        mono(inBmp, retBmp)
        Return retBmp
    End Function


    Private Sub getYMat(ByRef matrix(,) As Byte)
        ReDim matrix(Me.yMatrix.GetLength(0) - 1, Me.yMatrix.GetLength(1) - 1)
        matrix = Me.yMatrix
    End Sub
    ''' <summary>
    ''' Returns the live grey grid, not a copy.
    ''' </summary>
    Private Function getYMat() As Byte(,)
        Return Me.yMatrix
    End Function
    ''' <summary>
    ''' These are the live grids; writes through them are what CalvobexBytetoBmp later puts into a
    ''' bitmap.
    ''' </summary>
    Private Sub getRGBMat(ByRef rMat(,) As Byte, ByRef gMat(,) As Byte, ByRef bMat(,) As Byte)
        rMat = Me.rMatrix
        gMat = Me.gMatrix
        bMat = Me.bMatrix
    End Sub
    Private Function getRMat() As Byte(,)
        Return Me.rMatrix
    End Function
    Private Function getGMat() As Byte(,)
        Return Me.gMatrix
    End Function
    Private Function getBMat() As Byte(,)
        Return Me.bMatrix

    End Function

    ''' <summary>
    ''' Out-of-range coordinates raise an exception that is swallowed, so the result is then 0.
    ''' </summary>
    Private Function getY(ByVal x As Integer, ByVal y As Integer) As Byte
        Dim ret As Byte
        Try
            ret = Me.yMatrix(x, y)
        Catch ex As Exception

        End Try
        Return ret
    End Function
    ''' <summary>
    ''' Gives the histogram count for grey level Y, meaning the number of pixels with that level.
    ''' </summary>
    Private Function getY(ByVal Y As Byte) As UInteger
        Dim ret As UInteger
        Try
            ret = Me.histgram(Y)
        Catch ex As Exception

        End Try
        Return ret
    End Function
    Private Function getMaxY() As Byte
        Return Me.maxY
    End Function
    Private Function getMinY() As Byte
        Return Me.minY
    End Function
    ''' <summary>
    ''' Returns the tallest histogram bin; for bins of 5, 12 and 3 it gives 12, and it gives 0 when
    ''' no histogram exists.
    ''' </summary>
    Private Function getMaxYPixels() As UInteger
        Dim ret As UInteger
        Dim i As Integer
        Try
            ret = 0
            For i = 0 To 255
                If (ret < Me.histgram(i)) Then
                    ret = Me.histgram(i)
                End If
            Next
        Catch ex As Exception

        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Both sizes come from SyvaVikInit; they stay 0 if construction failed before that point.
    ''' </summary>
    Public Function CalvobexWidth() As Integer
        Return bmpWidth
    End Function
    Public Function CalvobexHeight() As Integer
        Return bmpHeight
    End Function

    ''' <summary>
    ''' Any coordinate outside the grid, or a missing grid, gives 0 instead of an error; the green
    ''' and blue getters below follow the same rule.
    ''' </summary>
    Public Function CalvobexGetRedXY(ByVal x As Integer, ByVal y As Integer) As Byte

        If (Me.rMatrix Is Nothing) OrElse (x < 0) OrElse (y < 0) OrElse (y >= Me.rMatrix.GetLength(1)) OrElse (x >= Me.rMatrix.GetLength(0)) Then
            Return 0
        Else
            Return Me.rMatrix(x, y)
        End If
    End Function

    Public Function CalvobexGetGeenXY(ByVal x As Integer, ByVal y As Integer) As Byte

        If (Me.gMatrix Is Nothing) OrElse (x < 0) OrElse (y < 0) OrElse (y >= Me.gMatrix.GetLength(1)) OrElse (x >= Me.gMatrix.GetLength(0)) Then
            Return 0
        Else
            Return Me.gMatrix(x, y)
        End If
    End Function

    Public Function CalvobexGetBlueXY(ByVal x As Integer, ByVal y As Integer) As Byte

        If (Me.bMatrix Is Nothing) OrElse (x < 0) OrElse (y < 0) OrElse (y >= Me.bMatrix.GetLength(1)) OrElse (x >= Me.bMatrix.GetLength(0)) Then
            Return 0
        Else
            Return Me.bMatrix(x, y)
        End If
    End Function

    ''' <summary>
    ''' Bounds are checked against the blue grid only, which is valid because toRGB always sizes the
    ''' three grids together.
    ''' </summary>
    Private Function CalvobexGetPixelXY(ByVal x As Integer, ByVal y As Integer) As Color

        If (Me.bMatrix Is Nothing) OrElse (x < 0) OrElse (y < 0) OrElse (y >= Me.bMatrix.GetLength(1)) OrElse (x >= Me.bMatrix.GetLength(0)) Then
            Return Color.Black
        Else
            Return Color.FromArgb(Me.rMatrix(x, y), Me.gMatrix(x, y), Me.bMatrix(x, y))
        End If

    End Function

    ''' <summary>
    ''' Writes outside the grid are ignored silently, and the change stays in memory until
    ''' CalvobexBytetoBmp copies it out.
    ''' </summary>
    Private Sub CalvobexSetRedXY(ByVal x As Integer, ByVal y As Integer, ByVal value As Byte)

        If (Me.rMatrix Is Nothing) OrElse (x < 0) OrElse (y < 0) OrElse (y >= Me.rMatrix.GetLength(1)) OrElse (x >= Me.rMatrix.GetLength(0)) Then
            Return
        Else
            Me.rMatrix(x, y) = value
        End If

    End Sub
    Private Sub CalvobexSetGeenXY(ByVal x As Integer, ByVal y As Integer, ByVal value As Byte)

        If (Me.gMatrix Is Nothing) OrElse (x < 0) OrElse (y < 0) OrElse (y >= Me.gMatrix.GetLength(1)) OrElse (x >= Me.gMatrix.GetLength(0)) Then
            Return
        Else
            Me.gMatrix(x, y) = value
        End If

    End Sub

    Private Sub CalvobexSetBlueXY(ByVal x As Integer, ByVal y As Integer, ByVal value As Byte)

        If (Me.bMatrix Is Nothing) OrElse (x < 0) OrElse (y < 0) OrElse (y >= Me.bMatrix.GetLength(1)) OrElse (x >= Me.bMatrix.GetLength(0)) Then
            Return
        Else
            Me.bMatrix(x, y) = value
        End If

    End Sub

    ''' <summary>
    ''' Alpha in c is dropped, since only the three colour grids are stored.
    ''' </summary>
    Public Sub CalvobexSetPixelXY(ByVal x As Integer, ByVal y As Integer, ByVal c As Color)

        If (Me.bMatrix Is Nothing) OrElse (x < 0) OrElse (y < 0) OrElse (y >= Me.bMatrix.GetLength(1)) OrElse (x >= Me.bMatrix.GetLength(0)) Then
            Return
        Else
            Me.rMatrix(x, y) = c.R
            Me.gMatrix(x, y) = c.G
            Me.bMatrix(x, y) = c.B
        End If

    End Sub
    ''' <summary>
    ''' Same as the Color overload but takes the channels directly; the grey grid and histogram are
    ''' not updated.
    ''' </summary>
    Public Sub CalvobexSetPixelXY(ByVal x As Integer, ByVal y As Integer, ByVal r As Byte, ByVal g As Byte, ByVal b As Byte)

        If (Me.bMatrix Is Nothing) OrElse (x < 0) OrElse (y < 0) OrElse (y >= Me.bMatrix.GetLength(1)) OrElse (x >= Me.bMatrix.GetLength(0)) Then
            Return
        Else
            Me.rMatrix(x, y) = r
            Me.gMatrix(x, y) = g
            Me.bMatrix(x, y) = b
        End If

    End Sub

End Class
