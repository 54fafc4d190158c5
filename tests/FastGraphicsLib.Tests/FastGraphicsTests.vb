Imports System.Drawing
Imports System.Windows.Forms
Imports Xunit

''' <summary>
''' xUnit tests for FastGraphics that build small bitmaps with GDI+ SetPixel, run one FastGraphics
''' operation, call Unlock, then check the bitmap through GDI+ GetPixel; colours are compared by
''' ToArgb because Color equality also compares names and known-colour flags.
''' </summary>
Public Class FastGraphicsTests

    ''' <summary>
    ''' A bitmap of one colour, with the given pixels set to others.
    ''' </summary>
    Private Shared Function MakeBitmap(ByVal width As Integer, ByVal height As Integer, ByVal fill As Color, ByVal ParamArray pixels() As (X As Integer, Y As Integer, C As Color)) As Bitmap
        Dim bmp As New Bitmap(width, height)
        For y = 0 To height - 1
            For x = 0 To width - 1
                bmp.SetPixel(x, y, fill)
            Next
        Next
        ' Overrides are applied after the fill and in order, so a later entry for the same
        ' position wins.
        For Each px In pixels
            bmp.SetPixel(px.X, px.Y, px.C)
        Next
        Return bmp
    End Function

    ''' <summary>
    ''' Checks every pixel: the given ones hold their colour, all others hold rest.
    ''' </summary>
    Private Shared Sub AssertPixels(ByVal bmp As Bitmap, ByVal rest As Color, ByVal ParamArray pixels() As (X As Integer, Y As Integer, C As Color))
        For y = 0 To bmp.Height - 1
            For x = 0 To bmp.Width - 1
                Dim expected = rest
                For Each px In pixels
                    ' When a position is listed twice, the last matching entry sets the expected
                    ' colour.
                    If px.X = x AndAlso px.Y = y Then expected = px.C
                Next
                ' Putting x and y in both tuples makes a failure message show which pixel
                ' differed.
                Assert.Equal((x, y, expected.ToArgb), (x, y, bmp.GetPixel(x, y).ToArgb))
            Next
        Next
    End Sub

    <Fact>
    Public Sub FromBitmapWrapsAndUnlockWritesBack()
        Dim bmp = MakeBitmap(4, 2, Color.Blue, (3, 1, Color.Lime))
        Dim f = FastGraphics.FromBitmap(bmp)
        f.SetPixel(0, 0, Color.Red)
        f.Unlock()
        ' Assert.Same shows FromBitmap wraps the caller's bitmap rather than copying it, so bmp is
        ' expected to hold the write once Unlock has run.
        Assert.Same(bmp, f.Bitmap)
        AssertPixels(bmp, Color.Blue, (0, 0, Color.Red), (3, 1, Color.Lime))
    End Sub

    <Fact>
    Public Sub FromScreenCapturesTheRectangle()
        Using form As New Form With {.FormBorderStyle = FormBorderStyle.None, .StartPosition = FormStartPosition.Manual,
                                     .Bounds = New Rectangle(100, 80, 60, 40), .BackColor = Color.Red, .ShowInTaskbar = False}
            form.Show()
            ' Pumps messages for about one second (20 × 50 ms) so the form is shown and painted
            ' before the capture.
            For n = 1 To 20
                Application.DoEvents()
                Threading.Thread.Sleep(50)
            Next
            ' The form's top left corner (100, 80) lands at (10, 10) of the capture.
            Dim f = FastGraphics.FromScreen(New Rectangle(90, 70, 40, 30))
            f.Unlock()
            ' The capture covers screen x 90–129 and y 70–99; the form covers x 100–159 and y
            ' 80–119.
            Assert.Equal(New Size(40, 30), f.Bitmap.Size)
            ' (39, 29) is screen (129, 99), the capture's far corner, which still lies inside the
            ' form.
            For Each inside In {New Point(10, 10), New Point(39, 29)}
                Assert.Equal(Color.Red.ToArgb, f.Bitmap.GetPixel(inside.X, inside.Y).ToArgb)
            Next
            ' (9, 10) and (10, 9) are one pixel left of and above the form's corner; the test
            ' expects black there.
            For Each outside In {New Point(9, 10), New Point(10, 9), New Point(0, 0)}
                Assert.Equal(Color.Black.ToArgb, f.Bitmap.GetPixel(outside.X, outside.Y).ToArgb)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub SetPixelWritesOnlyThatPixelOfAPaddedRow()
        Dim bmp = MakeBitmap(10, 3, Color.Black)
        ' Only the Bitmap property is set, without FromBitmap, so SetPixel and Unlock must work
        ' from that alone.
        Dim f As New FastGraphics With {.Bitmap = bmp}
        f.SetPixel(2, 1, Color.Red)
        ' (9, 2) is the last pixel of the last row, the end of the pixel data.
        f.SetPixel(9, 2, Color.White)
        f.Unlock()
        AssertPixels(bmp, Color.Black, (2, 1, Color.Red), (9, 2, Color.White))
    End Sub

    <Fact>
    Public Sub GetPixelReadsOpaqueColoursOfPaddedRows()
        Dim bmp = MakeBitmap(7, 4, Color.Black, (3, 1, Color.Red), (6, 3, Color.FromArgb(10, 20, 30)))
        Dim f = FastGraphics.FromBitmap(bmp)
        Assert.Equal(Color.Red.ToArgb, f.GetPixel(3, 1).ToArgb)
        Assert.Equal(Color.FromArgb(10, 20, 30).ToArgb, f.GetPixel(6, 3).ToArgb)
        ' A neighbour on the same row as the set pixel must still read as the fill colour.
        Assert.Equal(Color.Black.ToArgb, f.GetPixel(4, 1).ToArgb)
        f.Unlock()
    End Sub

    <Fact>
    Public Sub FindPixelFindsNearColoursAtEdgesAndCorners()
        ' (0, 11, 0) is 11 from black on green, just outside tolerance 10, while (5, 0, 10) and
        ' (250, 255, 245) differ by at most 10 per channel, so tolerance is inclusive and applies
        ' to each channel.
        Dim bmp = MakeBitmap(13, 7, Color.Gray, (0, 0, Color.FromArgb(0, 11, 0)), (12, 0, Color.FromArgb(5, 0, 10)),
                             (6, 3, Color.White), (0, 6, Color.Black), (12, 6, Color.FromArgb(250, 255, 245)))
        Dim f = FastGraphics.FromBitmap(bmp)
        Dim nearBlack = {New Point(12, 0), New Point(0, 6)}
        Dim nearWhite = {New Point(6, 3), New Point(12, 6)}
        ' Arrays compare in order, so results must come row by row, top to bottom and then left to
        ' right.
        Assert.Equal(nearBlack, f.FindPixel(Color.Black, 10))
        Assert.Equal(nearBlack, f.FindPixel(0, 0, 0, 10))
        Assert.Equal(nearWhite, f.FindPixel(Color.White, 10))
        Assert.Equal(nearWhite, f.FindPixel(255, 255, 255, 10))
        f.Unlock()
    End Sub

    <Fact>
    Public Sub FindPixelPercentFindsWithinThePercent()
        Dim bmp = MakeBitmap(13, 7, Color.Black, (12, 0, Color.White), (0, 6, Color.FromArgb(200, 200, 200)), (12, 6, Color.FromArgb(255, 255, 180)))
        Dim f = FastGraphics.FromBitmap(bmp)
        Dim expected = {New Point(12, 0), New Point(0, 6)}
        ' 25% of 255 is 63.75: 200 differs from 255 by 55 and is found, while 180 differs by 75
        ' and is not.
        Assert.Equal(expected, f.FindPixelPercent(Color.White, 25))
        Assert.Equal(expected, f.FindPixelPercent(255, 255, 255, 25))
        ' At 100% every pixel of the 13 × 7 image matches, so all 91 are returned.
        Assert.Equal(13 * 7, f.FindPixelPercent(Color.Black, 100).Length)
        f.Unlock()
    End Sub

    <Fact>
    Public Sub FindAndSetPixelReplacesNearColours()
        ' Each pass builds a fresh bitmap so the Color overloads and the byte overloads are
        ' checked on the same input.
        For Each byColor In {True, False}
            Dim bmp = MakeBitmap(13, 7, Color.Black, (12, 0, Color.FromArgb(5, 0, 10)), (6, 3, Color.FromArgb(0, 11, 0)),
                                 (0, 6, Color.White), (12, 6, Color.FromArgb(250, 255, 245)))
            Dim f = FastGraphics.FromBitmap(bmp)
            If byColor Then
                f.FindAndSetPixel(Color.Black, Color.Red, 10)
                f.FindAndSetPixel(Color.White, Color.Blue, 10)
            Else
                f.FindAndSetPixel(0, 0, 0, Color.Red, 10)
                f.FindAndSetPixel(255, 255, 255, Color.Blue, 10)
            End If
            f.Unlock()
            ' Black and (5, 0, 10) become red, white and (250, 255, 245) become blue, and (0, 11,
            ' 0) stays outside both tolerances.
            AssertPixels(bmp, Color.Red, (6, 3, Color.FromArgb(0, 11, 0)), (0, 6, Color.Blue), (12, 6, Color.Blue))
        Next
    End Sub

    <Fact>
    Public Sub FindAndSetPixelPercentReplacesWithinThePercent()
        For Each byColor In {True, False}
            Dim bmp = MakeBitmap(11, 5, Color.White, (0, 0, Color.Red), (10, 4, Color.FromArgb(200, 200, 200)))
            Dim f = FastGraphics.FromBitmap(bmp)
            If byColor Then
                f.FindAndSetPixelPercent(Color.White, Color.Black, 25)
            Else
                f.FindAndSetPixelPercent(255, 255, 255, Color.Black, 25)
            End If
            f.Unlock()
            ' White and (200, 200, 200) fall within 25% of white and become black; red differs by
            ' 255 on green and blue and is left as it was.
            AssertPixels(bmp, Color.Black, (0, 0, Color.Red))
        Next
    End Sub

End Class
