Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports System.Drawing

''' <summary>
''' The FastGraphics Core Class
''' </summary>
Public Class FastGraphics
    'Creates a new variable with the name "bmp1" with the type "Bitmap"
    Dim bmp1 As Bitmap

#Region "EinrichtungMethoden"
    ''' <summary>
    ''' The given bitmap is wrapped, not copied, and is locked from here until Unlock.
    ''' </summary>
    Public Shared Function FromBitmap(ByVal bmp As Bitmap) As FastGraphics

        Dim f As New FastGraphics

        f.Bitmap = bmp

        Return f
    End Function

    ''' <summary>
    ''' rect is in screen coordinates; its top left corner lands at pixel (0, 0) of the new bitmap.
    ''' </summary>
    Public Shared Function FromScreen(ByVal rect As Rectangle) As FastGraphics


        Dim result As New FastGraphics

        Dim bmp As New Bitmap(rect.Width, rect.Height)
        Using g As Graphics = Graphics.FromImage(bmp)
            g.CopyFromScreen(rect.Location, New Point(0, 0), rect.Size)
        End Using

        result.Bitmap = bmp

        Return result
    End Function

    Public Property Bitmap() As Bitmap
        Get
            Return bmp1
        End Get
        Set(ByVal value As Bitmap)
            ' Locking here makes the bitmap stay locked in 24bpp until Unlock; GDI+ hands back a
            ' 24bpp buffer and writes changes back to the bitmap on unlock. Every pixel method
            ' reads through p, so Bitmap must be set before any of them is called.
            bmpdata = value.LockBits(New Rectangle(0, 0, value.Width, value.Height), ImageLockMode.ReadWrite, PixelFormat.Format24bppRgb)
            p = bmpdata.Scan0
            ' The field changes only after LockBits succeeds, so a failed lock leaves the previous
            ' bitmap and pointer in place.
            bmp1 = value
        End Set
    End Property

#End Region

    Dim p As IntPtr
    ''' <summary>
    ''' Holds only the most recent lock, so Unlock can release only the bitmap that was assigned
    ''' last.
    ''' </summary>
    Dim bmpdata As BitmapData

#Region "Set-Pixel"
    Public Sub SetPixel(ByVal x As Integer, ByVal y As Integer, ByVal cl As Color)
        ' 24bpp uses three bytes per pixel, stored B, G, R, and each row starts Stride bytes after the
        ' last. For example, x = 2, y = 1 and Stride = 32 give 32 + 2 * 3 = 38.
        Dim i As Integer = y * bmpdata.Stride + x * 3
        Marshal.WriteByte(p, i, cl.B)
        Marshal.WriteByte(p, i + 1, cl.G)
        Marshal.WriteByte(p, i + 2, cl.R)
    End Sub
#End Region

#Region "Find-Pixel"
    Public Function GetPixel(ByVal x As Integer, ByVal y As Integer) As Color
        Return Color.FromArgb(255, Color.FromArgb(Marshal.ReadInt32(p, y * bmpdata.Stride + x * 3)))
    End Function

    Public Function FindPixel(ByVal cl As Color, Optional ByVal varianz As Byte = Byte.MinValue) As Point()
        Dim lst As New List(Of Point)

        Dim c As Color

        Dim i As Integer
        Dim x As Integer
        Dim y As Integer

        For y = 0 To bmp1.Height - 1
            For i = y * bmpdata.Stride To y * bmpdata.Stride + bmp1.Width * 3 - 1 Step 3

                c = Color.FromArgb(Marshal.ReadInt32(p, i))

                ' Each bound is clamped to 0..255 before CByte, because CByte throws an
                ' OverflowException outside that range.
                If c.R >= If((cl.R - CInt(varianz)) >= 0, CByte(cl.R - CInt(varianz)), 0) And c.R <= If((cl.R + CInt(varianz)) <= 255, CByte(cl.R + CInt(varianz)), 255) And c.G >= If((cl.G - CInt(varianz)) >= 0, CByte(cl.G - CInt(varianz)), 0) And c.G <= If((cl.G + CInt(varianz)) <= 255, CByte(cl.G + CInt(varianz)), 255) And c.B >= If((cl.B - CInt(varianz)) >= 0, CByte(cl.B - CInt(varianz)), 0) And c.B <= If((cl.B + CInt(varianz)) <= 255, CByte(cl.B + CInt(varianz)), 255) Then
                    x = (i - y * bmpdata.Stride) \ 3
                    lst.Add(New Point(x, y))
                End If

            Next
        Next

        Return lst.ToArray
    End Function

    ''' <summary>
    ''' Finds a Color in an Image
    ''' </summary>
    ''' <param name="r">The Red Value of the Color, you want to find</param>
    ''' <param name="g">The Green Value of the Color, you want to find</param>
    ''' <param name="b">The Blue Value of the Color, you want to find</param>
    ''' <param name="varianz">please only use in one of the six pixel-finding properties. 
    ''' This gives the range from the input Color, where the pixel will be filtered</param>
    Public Function FindPixel(ByVal r As Byte, ByVal g As Byte, ByVal b As Byte, Optional ByVal varianz As Byte = Byte.MinValue) As Point()
        Dim lst As New List(Of Point)

        Dim c As Color

        Dim i As Integer
        Dim x As Integer
        Dim y As Integer

        For y = 0 To bmp1.Height - 1
            For i = y * bmpdata.Stride To y * bmpdata.Stride + bmp1.Width * 3 - 1 Step 3

                c = Color.FromArgb(Marshal.ReadInt32(p, i))

                If c.R >= If((r - CInt(varianz)) >= 0, CByte(r - CInt(varianz)), 0) And c.R <= If((r + CInt(varianz)) <= 255, CByte(r + CInt(varianz)), 255) And c.G >= If((g - CInt(varianz)) >= 0, CByte(g - CInt(varianz)), 0) And c.G <= If((g + CInt(varianz)) <= 255, CByte(g + CInt(varianz)), 255) And c.B >= If((b - CInt(varianz)) >= 0, CByte(b - CInt(varianz)), 0) And c.B <= If((b + CInt(varianz)) <= 255, CByte(b + CInt(varianz)), 255) Then
                    x = (i - y * bmpdata.Stride) \ 3
                    lst.Add(New Point(x, y))
                End If

            Next
        Next

        Return lst.ToArray
    End Function

#End Region

#Region "Filters"
    ''' <summary>
    ''' Finds one Color in this image and changes it to another Color
    ''' </summary>
    ''' <param name="cl">The Color you want to change</param>
    ''' <param name="newcolor">The new Color</param>
    ''' <param name="varianz">please only use in one of the six pixel-finding properties. 
    ''' This gives the range from the input Color, where the pixel will be filtered</param>
    Public Sub FindAndSetPixel(ByVal cl As Color, ByVal newcolor As Color, Optional ByVal varianz As Byte = Byte.MinValue)
        Dim c As Color

        For y As Integer = 0 To bmp1.Height - 1
            For i As Integer = y * bmpdata.Stride To y * bmpdata.Stride + bmp1.Width * 3 - 1 Step 3
                c = Color.FromArgb(Marshal.ReadInt32(p, i))

                If c.R >= cl.R - CInt(varianz) And c.R <= cl.R + CInt(varianz) And _
                    c.G >= cl.G - CInt(varianz) And c.G <= cl.G + CInt(varianz) And _
                    c.B >= cl.B - CInt(varianz) And c.B <= cl.B + CInt(varianz) Then

                    SetPixel((i - y * bmpdata.Stride) \ 3, y, newcolor)
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Finds one Color in this image and changes it to another Color
    ''' </summary>
    ''' <param name="r">The Red Value of the Color, you want to change</param>
    ''' <param name="g">The Green Value of the Color, you want to change</param>
    ''' <param name="b">The Blue Value of the Color, you want to change</param>
    ''' <param name="newcolor">The new Color</param>
    ''' <param name="varianz">please only use in one of the six pixel-finding properties. 
    ''' This gives the range from the input Color, where the pixel will be filtered</param>
    Public Sub FindAndSetPixel(ByVal r As Byte, ByVal g As Byte, ByVal b As Byte, ByVal newcolor As Color, Optional ByVal varianz As Byte = Byte.MinValue)
        Dim c As Color

        For y As Integer = 0 To bmp1.Height - 1
            For i As Integer = y * bmpdata.Stride To y * bmpdata.Stride + bmp1.Width * 3 - 1 Step 3
                c = Color.FromArgb(Marshal.ReadInt32(p, i))

                If c.R >= r - CInt(varianz) And c.R <= r + CInt(varianz) And _
                        c.G >= g - CInt(varianz) And c.G <= g + CInt(varianz) And _
                        c.B >= b - CInt(varianz) And c.B <= b + CInt(varianz) Then

                    SetPixel((i - y * bmpdata.Stride) \ 3, y, newcolor)
                End If
            Next
        Next
    End Sub
#End Region

#Region "FindPixelPercent"
    Public Function FindPixelPercent(ByVal cl As Color, Optional ByVal varianzprozent As Integer = 0) As Point()
        ' Maps a percent onto the 0..255 channel range, rounded to an Integer. For example, 20
        ' gives 51 and 100 gives 255.
        Dim varianz As Integer = varianzprozent * 2.55

        Dim lst As New List(Of Point)

        Dim c As Color

        Dim i As Integer
        Dim x As Integer
        Dim y As Integer

        For y = 0 To bmp1.Height - 1
            For i = y * bmpdata.Stride To y * bmpdata.Stride + bmp1.Width * 3 - 1 Step 3

                c = Color.FromArgb(Marshal.ReadInt32(p, i))

                ' The bounds are Integer here, so no conversion can overflow. Clamping only keeps them
                ' in 0..255.
                If c.R >= If((cl.R - varianz) < 0, 0, cl.R - varianz) And c.R <= If((cl.R + varianz) > 255, 255, cl.R + varianz) And c.G >= If((cl.G - varianz) < 0, 0, cl.G - varianz) And c.G <= If((cl.G + varianz) > 255, 255, cl.G + varianz) And c.B >= If((cl.B - varianz) < 0, 0, cl.B - varianz) And c.B <= If((cl.B + varianz) > 255, 255, cl.B + varianz) Then
                    x = (i - y * bmpdata.Stride) \ 3
                    lst.Add(New Point(x, y))
                End If

            Next
        Next

        Return lst.ToArray
    End Function

    Public Function FindPixelPercent(ByVal r As Byte, ByVal g As Byte, ByVal b As Byte, Optional ByVal varianzprozent As Integer = 0) As Point()
        Dim varianz As Integer = varianzprozent * 2.55

        Dim lst As New List(Of Point)

        Dim c As Color

        Dim i As Integer
        Dim x As Integer
        Dim y As Integer

        For y = 0 To bmp1.Height - 1
            For i = y * bmpdata.Stride To y * bmpdata.Stride + bmp1.Width * 3 - 1 Step 3

                c = Color.FromArgb(Marshal.ReadInt32(p, i))

                If c.R >= If((r - varianz) < 0, 0, r - varianz) And c.R <= If((r + varianz) > 255, 255, r + varianz) And c.G >= If((g - varianz) < 0, 0, g - varianz) And c.G <= If((g + varianz) > 255, 255, g + varianz) And c.B >= If((b - varianz) < 0, 0, b - varianz) And c.B <= If((b + varianz) > 255, 255, b + varianz) Then
                    x = (i - y * bmpdata.Stride) \ 3
                    lst.Add(New Point(x, y))
                End If

            Next
        Next

        Return lst.ToArray
    End Function
#End Region

#Region "Varianzprozent"
    Public Sub FindAndSetPixelPercent(ByVal cl As Color, ByVal newcolor As Color, Optional ByVal varianzprozent As Integer = 0)
        Dim varianz As Integer = varianzprozent * 2.55
        Dim c As Color

        For y As Integer = 0 To bmp1.Height - 1
            For i As Integer = y * bmpdata.Stride To y * bmpdata.Stride + bmp1.Width * 3 - 1 Step 3
                c = Color.FromArgb(Marshal.ReadInt32(p, i))

                ' The bounds are not clamped. A negative lower bound or an upper bound above 255 only
                ' widens the match, since channel values are always 0..255.
                If c.R >= cl.R - varianz And c.R <= cl.R + varianz And _
                    c.G >= cl.G - varianz And c.G <= cl.G + varianz And _
                    c.B >= cl.B - varianz And c.B <= cl.B + varianz Then

                    SetPixel((i - y * bmpdata.Stride) \ 3, y, newcolor)
                End If
            Next
        Next
    End Sub

    Public Sub FindAndSetPixelPercent(ByVal r As Byte, ByVal g As Byte, ByVal b As Byte, ByVal newcolor As Color, Optional ByVal varianzprozent As Integer = 0)
        Dim varianz As Integer = varianzprozent * 2.55
        Dim c As Color

        For y As Integer = 0 To bmp1.Height - 1
            For i As Integer = y * bmpdata.Stride To y * bmpdata.Stride + bmp1.Width * 3 - 1 Step 3
                c = Color.FromArgb(Marshal.ReadInt32(p, i))

                ' Byte minus Integer is computed as Integer, so r - varianz can go negative without an
                ' exception.
                If c.R >= r - varianz And c.R <= r + varianz And _
                    c.G >= g - varianz And c.G <= g + varianz And _
                    c.B >= b - varianz And c.B <= b + varianz Then

                    SetPixel((i - y * bmpdata.Stride) \ 3, y, newcolor)
                End If
            Next
        Next
    End Sub
#End Region

    ''' <summary>
    ''' Unlocks the pixel data of the Image
    ''' (Use at the End)
    ''' </summary>
    Public Sub Unlock()
        ' After this call p no longer points to valid memory. Assign Bitmap again before using any
        ' pixel method.
        Me.bmp1.UnlockBits(bmpdata)
    End Sub


End Class
