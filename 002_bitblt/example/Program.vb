Imports System.Drawing
Imports bitblt

''' <summary>
''' Pastes an image onto a white canvas with BitBlitter: opaque, with a transparent colour, stretched
''' to twice its size with that colour, and a part of the canvas copied back below.
''' Usage: example IMAGE RRGGBB OUTPUT.png
''' </summary>
Module Program
    Function Main(args As String()) As Integer
        If args.Length <> 3 Then
            Console.WriteLine("Usage: example IMAGE RRGGBB OUTPUT.png")
            Return 1
        End If
        Dim Img = Image.FromFile(args(0))
        Dim Key = ColorTranslator.ToWin32(Color.FromArgb(Convert.ToInt32(args(1), 16)))
        Dim W = Img.Width, H = Img.Height
        Dim Canvas As New Bitmap(4 * W + 20, 3 * H + 10)
        Using g = Graphics.FromImage(Canvas)
            g.Clear(Color.White)
            Dim Blitter As New BitBlitter
            Blitter.CopyFromImage(Img, New Rectangle(0, 0, W, H), g)
            Console.WriteLine("Paste opaque: " & Blitter.Paste(g, 0, 0))
            Console.WriteLine("Paste transparent: " & Blitter.Paste(g, W + 10, 0, True, Key))
            Dim Hdc = g.GetHdc
            Console.WriteLine("Paste stretched: " & Blitter.Paste(Hdc, 2 * W + 20, 0, W, H, 2 * W, 2 * H, True, Key))
            g.ReleaseHdc(Hdc)
            Dim Copied As New BitBlitter
            Console.WriteLine("Copy: " & Copied.Copy(g, New Size(2 * W + 10, H), g))
            Console.WriteLine("Paste copy: " & Copied.Paste(g, 0, 2 * H + 10))
            Copied.Dispose()
            Blitter.Dispose()
        End Using
        Canvas.Save(args(2), Imaging.ImageFormat.Png)
        Console.WriteLine("Wrote " & args(2))
        Return 0
    End Function
End Module
