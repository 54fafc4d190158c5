Imports System.Drawing
Imports System.Drawing.Imaging
Imports FastGraphicsLib

''' <summary>
''' Finds the pixels of a colour in an image file or a screen rectangle and, given OUT, paints them
''' white and saves the image as PNG.
''' </summary>
Module Program
    Function Main(ByVal args() As String) As Integer
        If args.Length < 5 Then
            Console.WriteLine("usage: Example.exe SOURCE R G B TOLERANCE [OUT]   (SOURCE: an image file or screen:X,Y,W,H)")
            Return 1
        End If

        Dim f As FastGraphics
        If args(0).StartsWith("screen:") Then
            Dim n = Array.ConvertAll(args(0).Substring(7).Split(","c), AddressOf Integer.Parse)
            f = FastGraphics.FromScreen(New Rectangle(n(0), n(1), n(2), n(3)))
        Else
            f = FastGraphics.FromBitmap(New Bitmap(args(0)))
        End If

        Dim r = Byte.Parse(args(1)), g = Byte.Parse(args(2)), b = Byte.Parse(args(3)), tolerance = Byte.Parse(args(4))
        Dim found = f.FindPixel(r, g, b, tolerance)
        Console.WriteLine("{0} pixels match", found.Length)
        For Each pt In found.Take(5)
            Console.WriteLine("  {0}, {1}", pt.X, pt.Y)
        Next

        If args.Length > 5 Then f.FindAndSetPixel(r, g, b, Color.White, tolerance)
        f.Unlock()
        If args.Length > 5 Then f.Bitmap.Save(args(5), ImageFormat.Png)
        Return 0
    End Function
End Module
