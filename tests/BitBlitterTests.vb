Imports System.Drawing
Imports bitblt
Imports Xunit

''' <summary>
''' BitBlitter as a caller uses it, on Mono through the gdi32/msimg32 stand-in in stubs/. One class,
''' so that xunit runs these one at a time.
''' </summary>
Public Class BitBlitterTests
    ''' <summary>
    ''' Key is magenta packed by ColorTranslator.ToWin32 as a COLORREF (0x00BBGGRR), the colour that
    ''' the transparent pastes below leave out.
    ''' </summary>
    Private Shared ReadOnly Key As Integer = ColorTranslator.ToWin32(Color.Magenta)

    ''' <summary>A 3x2 image: red, magenta, blue over green, white, black.</summary>
    Private Shared Function Picture() As Bitmap
        Dim Img As New Bitmap(3, 2)
        Dim Colors = {Color.Red, Color.Magenta, Color.Blue, Color.Lime, Color.White, Color.Black}
        For i = 0 To 5
            ' Pixel i goes to column i Mod 3 and row i \ 3, so i = 4 lands at (1, 1) as white and
            ' i = 5 at (2, 1) as black.
            Img.SetPixel(i Mod 3, i \ 3, Colors(i))
        Next
        Return Img
    End Function

    ''' <summary>A BitBlitter filled from Picture with CopyFromImage.</summary>
    Private Shared Function Loaded(g As Graphics) As BitBlitter
        Loaded = New BitBlitter
        Using Img = Picture()
            ' The image is disposed as soon as Loaded returns, yet the tests still paste from the
            ' blitter, so CopyFromImage must leave its pixels in the blitter's own surface; the
            ' caller owns and disposes the returned blitter.
            Loaded.CopyFromImage(Img, New Rectangle(0, 0, 3, 2), g)
        End Using
    End Function

    Private Shared Function Canvas(Background As Color) As Bitmap
        Dim Target As New Bitmap(10, 10)
        Using g = Graphics.FromImage(Target)
            g.Clear(Background)
        End Using
        Return Target
    End Function

    Private Shared Sub AssertColor(Expected As Color, Actual As Color)
        ' Colours are compared by ToArgb because Color equality also weighs whether a colour is
        ' named, and GetPixel returns unnamed colours.
        Assert.Equal(Expected.ToArgb(), Actual.ToArgb())
    End Sub

    <Fact>
    Public Sub NewSurfaceGivesABufferOfTheSizeAsked()
        Using Target = Canvas(Color.White), g = Graphics.FromImage(Target), B As New BitBlitter
            Assert.True(B.NewSurface(5, 4, g))
            Assert.Equal(New Size(5, 4), B.Size)
            ' GetPixel answers -1 outside the surface: (4, 3) is the last pixel of a 5x4 buffer
            ' and (5, 3) is one column past it.
            Assert.NotEqual(-1, BitBlitter.GetPixel(B.GetHdc.ToInt32, 4, 3))
            Assert.Equal(-1, BitBlitter.GetPixel(B.GetHdc.ToInt32, 5, 3))
        End Using
    End Sub

    <Fact>
    Public Sub CopyFromImageThenPasteDrawsTheImage()
        Using Target = Canvas(Color.White), g = Graphics.FromImage(Target), B = Loaded(g)
            ' With the picture's top left at (2, 1), image pixel (1, 0) lands at (3, 1) and (2, 1)
            ' at (4, 2); (5, 1) lies past the 3-pixel width and stays white.
            Assert.True(B.Paste(g, 2, 1))
            AssertColor(Color.Red, Target.GetPixel(2, 1))
            AssertColor(Color.Magenta, Target.GetPixel(3, 1))
            AssertColor(Color.Black, Target.GetPixel(4, 2))
            AssertColor(Color.White, Target.GetPixel(5, 1))
        End Using
    End Sub

    <Fact>
    Public Sub TransparentPasteLeavesTheKeyColoursPixels()
        Using Target = Canvas(Color.Yellow), g = Graphics.FromImage(Target), B = Loaded(g)
            ' Only magenta at (1, 0) is skipped, so the yellow background shows there while red
            ' and blue are drawn.
            Assert.True(B.Paste(g, 0, 0, True, Key))
            AssertColor(Color.Red, Target.GetPixel(0, 0))
            AssertColor(Color.Yellow, Target.GetPixel(1, 0))
            AssertColor(Color.Blue, Target.GetPixel(2, 0))
        End Using
    End Sub

    <Fact>
    Public Sub StretchedPasteFillsTheTargetSize()
        Using Target = Canvas(Color.Yellow), g = Graphics.FromImage(Target), B = Loaded(g)
            Dim Hdc = g.GetHdc
            ' The 3x2 source is drawn into 6x4 at (1, 1), so each pixel becomes a 2x2 block: red
            ' fills (1..2, 1..2), keyed magenta leaves (3..4, 1..2) yellow, blue reaches (6, 2),
            ' black reaches (6, 4), and (7, 4) and (6, 5) are just outside.
            Assert.True(B.Paste(Hdc, 1, 1, 3, 2, 6, 4, True, Key))
            ' The Graphics can't be used again until its handle is released.
            g.ReleaseHdc(Hdc)
            AssertColor(Color.Red, Target.GetPixel(2, 2))
            AssertColor(Color.Yellow, Target.GetPixel(3, 1))
            AssertColor(Color.Blue, Target.GetPixel(6, 2))
            AssertColor(Color.Black, Target.GetPixel(6, 4))
            AssertColor(Color.Yellow, Target.GetPixel(7, 4))
            AssertColor(Color.Yellow, Target.GetPixel(6, 5))
        End Using
    End Sub

    <Fact>
    Public Sub CopyTakesThePixelsOfItsSource()
        Using Img = Picture(), g = Graphics.FromImage(Img), B As New BitBlitter
            ' Source and target are the same picture's Graphics, so the buffer must end up holding
            ' the picture: blue at (2, 0) and lime at (0, 1), compared as COLORREF numbers.
            Assert.True(B.Copy(g, New Size(3, 2), g))
            Assert.Equal(ColorTranslator.ToWin32(Color.Blue), BitBlitter.GetPixel(B.GetHdc.ToInt32, 2, 0))
            Assert.Equal(ColorTranslator.ToWin32(Color.Lime), BitBlitter.GetPixel(B.GetHdc.ToInt32, 0, 1))
        End Using
    End Sub

    <Fact>
    Public Sub MyBitBltFromAGraphicsAnswersWhetherItDrew()
        Using Img = Picture(), Target = Canvas(Color.White), g = Graphics.FromImage(Target), Src = Graphics.FromImage(Img), B As New BitBlitter
            B.NewSurface(3, 2, g)
            Assert.True(BitBlitter.MyBitBlt(Src, B.GetHdc.ToInt32, 3, 2))
            Assert.Equal(ColorTranslator.ToWin32(Color.Black), BitBlitter.GetPixel(B.GetHdc.ToInt32, 2, 1))
            ' A zero handle gives False rather than an exception.
            Assert.False(BitBlitter.MyBitBlt(Src, 0, 3, 2))
        End Using
    End Sub

    <Fact>
    Public Sub PasteBeforeAnyFillOrAfterDisposeDrawsNothing()
        Using Img = Picture(), Target = Canvas(Color.White), g = Graphics.FromImage(Target), B As New BitBlitter
            ' An empty blitter and a disposed one both draw nothing and answer False; the canvas
            ' stays white, and a disposed blitter can still be filled again.
            Assert.False(B.Paste(g, 0, 0))
            B.CopyFromImage(Img, New Rectangle(0, 0, 3, 2), g)
            B.Dispose()
            Assert.False(B.Paste(g, 0, 0))
            AssertColor(Color.White, Target.GetPixel(0, 0))
            Assert.True(B.NewSurface(3, 2, g))
        End Using
    End Sub
End Class
