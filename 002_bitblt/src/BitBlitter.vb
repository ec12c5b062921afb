' Keeps one offscreen GDI memory device context with a bitmap selected into it. NewSurface creates
' it from a Graphics, Copy fills it from a source device context, and CopyFromImage fills it from
' an Image. Paste blits it onto a target with BitBlt, or with TransparentBlt when a transparent
' color is requested. Each creation method first frees any existing surface, records the size in
' LastSize, creates a compatible DC and selects a bitmap handle into it. Dispose undoes that
' selection and frees the GDI objects, and one lock guards creation, pasting and disposal.
Imports System.Drawing
Imports System.Runtime.InteropServices

''' <summary>
''' Creates an offscreen buffer to draws images fast.
''' </summary>
Public Class BitBlitter
    Implements IDisposable
    ' Constants
    Private Const LR_LOADFROMFILE As Integer = 16
    Private Const IMAGE_BITMAP As Integer = 0
    ' Fields
    Private MemHDC As IntPtr
    ''' <summary>
    ''' GDI bitmap handle made from MemBitmap by GetHbitmap; it is selected into MemHDC and deleted
    ''' in Dispose.
    ''' </summary>
    Private MemHBitmap As IntPtr
    Private MemBitmap As Bitmap
    ''' <summary>
    ''' Object that was selected into MemHDC before MemHBitmap; Dispose selects it back so the
    ''' bitmap is no longer in use when it is deleted.
    ''' </summary>
    Private OldHbitmap As IntPtr
    Private LastSize As System.Drawing.Size
    ''' <summary>
    ''' Starting as True makes Dispose and Paste do nothing until a creation method sets it False.
    ''' </summary>
    Private blDisposed As Boolean = True ' By default it's disposed

    ''' <summary>
    ''' Monitor locks are re-entrant, so creation methods can call Dispose while already holding
    ''' this lock.
    ''' </summary>
    Private objSyncLockObject As New Object

    <DllImport("GDI32.DLL", SetLastError:=True, EntryPoint:="BitBlt", CharSet:=CharSet.Auto)> _
    Private Shared Function BitBlt( _
            ByVal hdcDest As Integer, _
            ByVal nXDest As Integer, _
            ByVal nYDest As Integer, _
            ByVal nWidth As Integer, _
            ByVal nHeight As Integer, _
            ByVal hdcSrc As Integer, _
            ByVal nXSrc As Integer, _
            ByVal nYSrc As Integer, _
            ByVal dwRop As Integer _
        ) As Boolean
    End Function


    Declare Function TransparentBlt Lib "msimg32" _
               (ByVal hdcDest As Integer, _
                ByVal nXOriginDest As Integer, _
                ByVal nYOriginDest As Integer, _
                ByVal nWidthDest As Integer, _
                ByVal nHeightDest As Integer, _
                ByVal hdcSrc As Integer, _
                ByVal nXOriginSrc As Integer, _
                ByVal nYOriginSrc As Integer, _
                ByVal nWidthSrc As Integer, _
                ByVal nHeightSrc As Integer, _
                ByVal crTransparent As Integer) As Boolean

    Declare Function GetPixel Lib "gdi32" _
        (ByVal hdc As Integer, ByVal X As Integer, ByVal Y As Integer) As Integer

    Private Declare Function CreateCompatibleBitmap Lib "gdi32" (ByVal hDC As IntPtr, ByVal nWidth As Integer, ByVal nHeight As Integer) As IntPtr

    Private Declare Function CreateCompatibleDC Lib "gdi32" (ByVal Hdc As IntPtr) As IntPtr

    Private Declare Function SelectObject Lib "gdi32" (ByVal Hdc As IntPtr, ByVal hObject As IntPtr) As IntPtr

    Private Declare Function DeleteDC Lib "gdi32" (ByVal hdc As IntPtr) As Boolean

    Private Declare Function DeleteObject Lib "gdi32.dll" (ByVal hObject As IntPtr) As Boolean

    Public ReadOnly Property GetHdc As IntPtr
        Get
            ' Handle owned by this object; it is only valid while Initialized is True and is
            ' deleted by Dispose.
            Return MemHDC
        End Get
    End Property

    Public ReadOnly Property GetSize As System.Drawing.Size
        Get
            Return LastSize
        End Get
    End Property

    Public ReadOnly Property Initialized As Boolean
        Get
            Return Not blDisposed
        End Get
    End Property

    Public ReadOnly Property Size As System.Drawing.Size
        Get
            Return LastSize
        End Get
    End Property

    Public ReadOnly Property Width As Integer
        Get
            Return LastSize.Width
        End Get
    End Property

    Public ReadOnly Property Height As Integer
        Get
            Return LastSize.Height
        End Get
    End Property

    ''' <summary>
    ''' Wraps the dimensions in a Size and forwards to the Size overload.
    ''' </summary>
    Public Function NewSurface(Width As Integer, height As Integer, BasedOnGraphics As Graphics) As Boolean
        Return NewSurface(New Size(Width, height), BasedOnGraphics)
    End Function
    Public Function NewSurface(size As Size, BasedOnGraphics As Graphics) As Boolean
        Dim TargetHDC As IntPtr
        SyncLock objSyncLockObject

            ' Frees the previous surface first, so repeated calls replace it instead of leaking
            ' GDI objects.
            If blDisposed = False Then
                Me.Dispose()
            End If


            blDisposed = False
            LastSize = size

            ' Width and Height are the properties reading LastSize, so LastSize must be assigned
            ' on the line before this one.
            MemBitmap = New Bitmap(Width, Height, BasedOnGraphics)
            ' The target HDC is borrowed only long enough to create a compatible DC and is
            ' released straight after.
            TargetHDC = BasedOnGraphics.GetHdc
            MemHDC = CreateCompatibleDC(TargetHDC)

            BasedOnGraphics.ReleaseHdc(TargetHDC)


            MemHBitmap = MemBitmap.GetHbitmap
            OldHbitmap = SelectObject(MemHDC, MemHBitmap)

            ' SelectObject returns zero when selection fails, so a nonzero previous object means
            ' success.
            Return (OldHbitmap.ToInt32 <> 0)
        End SyncLock
    End Function

    ''' <summary>
    ''' Short dimensions widen to Integer when the Size is built; the work happens in the handle
    ''' overload.
    ''' </summary>
    Public Function Copy(SrcGraphics As Graphics, Width As Short, Height As Short, BasedOnGraphics As Graphics) As Boolean
        Return Copy(SrcGraphics, New Size(Width, Height), BasedOnGraphics)
    End Function

    Public Function Copy(SrcGraphics As Graphics, size As Size, BasedOnGraphics As Graphics) As Boolean

        ' The source HDC is held for the whole copy and released after it, even though the inner
        ' call takes its own lock.
        Dim SrcHDC = SrcGraphics.GetHdc
        Copy = Copy(SrcHDC, size, BasedOnGraphics)
        SrcGraphics.ReleaseHdc(SrcHDC)


    End Function

    Public Function Copy(SrcHdc As IntPtr, size As Size, BasedOnGraphics As Graphics) As Boolean

        SyncLock objSyncLockObject

            If blDisposed = False Then
                Me.Dispose()
            End If


            blDisposed = False
            LastSize = size

            ' This bitmap gets default pixel format rather than one based on a Graphics;
            ' BasedOnGraphics is not read in this overload.
            MemBitmap = New Bitmap(size.Width, size.Height)
            MemHDC = CreateCompatibleDC(SrcHdc)

            MemHBitmap = MemBitmap.GetHbitmap
            OldHbitmap = SelectObject(MemHDC, MemHBitmap)
            ' Copies size.Width by size.Height pixels from the source origin to the origin of the
            ' new memory DC, and the result becomes the return value.
            Copy = MyBitBlt(SrcHdc.ToInt32, MemHDC.ToInt32, size.Width, size.Height)
        End SyncLock
    End Function

    Public Sub CopyFromImage(ImageObj As Image, Area As Rectangle, BasedOnGraphics As Graphics)
        SyncLock objSyncLockObject
            Dim TargetHDC As IntPtr

            If blDisposed = False Then
                Me.Dispose()
            End If


            blDisposed = False
            ' Only the size of Area is used; the image is drawn at the memory DC origin.
            LastSize = Area.Size

            Dim FullBitmap = New Bitmap(Area.Width, Area.Height, BasedOnGraphics)

            Dim FullBitmapGr = Graphics.FromImage(FullBitmap)
            FullBitmapGr.DrawImage(ImageObj, New Rectangle(0, 0, Area.Width, Area.Height))
            FullBitmapGr.Dispose()

            MemBitmap = New Bitmap(Area.Width, Area.Height, BasedOnGraphics)
            TargetHDC = BasedOnGraphics.GetHdc
            MemHDC = CreateCompatibleDC(TargetHDC)

            MemHBitmap = MemBitmap.GetHbitmap
            OldHbitmap = SelectObject(MemHDC, MemHBitmap)

            ' A Graphics wrapped around the memory DC lets GDI+ draw the image directly into the
            ' selected bitmap.
            Dim MemGraphics = Graphics.FromHdc(MemHDC)
            MemGraphics.DrawImage(ImageObj, 0, 0)
            MemGraphics.Dispose()

            FullBitmap.Dispose()

            BasedOnGraphics.ReleaseHdc(TargetHDC)
        End SyncLock

    End Sub


    Public Function Paste(TargetGraphics As Graphics, X As Integer, Y As Integer, Optional Transparent As Boolean = False, Optional TransparentColor As Integer = 0) As Boolean

        ' Nothing converts to False for a Boolean, so pasting before a surface exists reports
        ' failure.
        If (blDisposed) Then Return Nothing

        Dim TargetHDC = TargetGraphics.GetHdc
        ' Passing zero target sizes makes the blit unstretched; for example a 64 by 32 surface
        ' pasted at X 10 and Y 20 covers 10..73 by 20..51.
        Paste = Paste(TargetHDC, X, Y, LastSize.Width, LastSize.Height, 0, 0, Transparent, TransparentColor)
        TargetGraphics.ReleaseHdc(TargetHDC)

    End Function

    Public Function Paste(TargetHDC As IntPtr, X As Integer, Y As Integer, Optional Transparent As Boolean = False, Optional TransparentColor As Integer = 0) As Boolean
        SyncLock objSyncLockObject

            If (blDisposed) Then Return Nothing

            Paste = MyBitBlt(MemHDC.ToInt32, TargetHDC.ToInt32, LastSize.Width, LastSize.Height, X, Y, 0, 0, 0, 0, Transparent, TransparentColor)
        End SyncLock
    End Function

    Public Function Paste(TargetHDC As IntPtr, X As Integer, Y As Integer, SourceWidth As Integer, SourceHeight As Integer, Optional TargetWidth As Integer = 0, Optional TargetHeight As Integer = 0, Optional Transparent As Boolean = False, Optional TransparentColor As Integer = 0) As Boolean

        ' Zero means no stretch: the target takes the source dimensions.
        If TargetWidth = 0 Then TargetWidth = SourceWidth
        If TargetHeight = 0 Then TargetHeight = SourceHeight

        SyncLock objSyncLockObject

            If (blDisposed) Then Return Nothing

            ' Source position is fixed at 0,0, so this always reads from the top-left of the
            ' memory surface.
            Paste = MyBitBlt(MemHDC.ToInt32, TargetHDC.ToInt32, SourceWidth, SourceHeight, X, Y, 0, 0, TargetWidth, TargetHeight, Transparent, TransparentColor)
        End SyncLock
    End Function


    Public Sub Dispose() Implements IDisposable.Dispose
        SyncLock objSyncLockObject
            If (blDisposed) Then Exit Sub
            ' The flag is set before freeing, so any nested or later call exits at the check
            ' above.
            Me.blDisposed = True
            MemBitmap.Dispose()
            ' The original object is restored before the bitmap is deleted, and the DC is deleted
            ' last.
            SelectObject(MemHDC, OldHbitmap)
            DeleteObject(MemHBitmap)
            DeleteDC(MemHDC)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Always blits to position 0,0 on the target; TargetWidth and TargetHeight only matter for the
    ''' transparent path, where TransparentBlt stretches.
    ''' </summary>
    Public Shared Function MyBitBlt(SourceGraphics As Graphics, TargetHDC As Integer, width As Integer, Height As Integer, Optional TargetWidth As Integer = 0, Optional TargetHeight As Integer = 0, Optional Transparent As Boolean = False, Optional TransparentColor As Integer = 0) As Boolean
        If (TargetWidth = 0) Then TargetWidth = width
        If (TargetHeight = 0) Then TargetHeight = Height

        Dim SourceHDC = SourceGraphics.GetHdc

        If Transparent Then
            MyBitBlt = TransparentBlt(TargetHDC, 0, 0, TargetWidth, TargetHeight, SourceHDC.ToInt32, 0, 0, width, Height, TransparentColor)
        Else
            ' BitBlt copies width by Height pixels unscaled; SourceCopy overwrites target pixels
            ' with source pixels.
            MyBitBlt = BitBlt(TargetHDC, 0, 0, width, Height, SourceHDC.ToInt32, 0, 0, CopyPixelOperation.SourceCopy)
        End If

        SourceGraphics.ReleaseHdc(SourceHDC)
    End Function

    ''' <summary>
    ''' Every handle here is an Integer; callers pass IntPtr values through ToInt32.
    ''' </summary>
    Public Shared Function MyBitBlt(SourceHDC As Integer, TargetHDC As Integer, width As Integer, Height As Integer, Optional TargetPosX As Integer = 0, Optional TargetPosY As Integer = 0, Optional SourcePosX As Integer = 0, Optional SourcePosY As Integer = 0, Optional TargetWidth As Integer = 0, Optional TargetHeight As Integer = 0, Optional Transparent As Boolean = False, Optional TransparentColor As Integer = 0) As Boolean
        If (TargetWidth = 0) Then TargetWidth = width
        If (TargetHeight = 0) Then TargetHeight = Height

        If Transparent Then
            ' TransparentBlt skips source pixels matching TransparentColor and scales the width by
            ' Height source to TargetWidth by TargetHeight; for example 50 by 50 with a target of
            ' 100 by 100 doubles it.
            Return TransparentBlt(TargetHDC, TargetPosX, TargetPosY, TargetWidth, TargetHeight, SourceHDC, SourcePosX, SourcePosY, width, Height, TransparentColor)
        Else
            Return BitBlt(TargetHDC, TargetPosX, TargetPosY, width, Height, SourceHDC, SourcePosX, SourcePosY, CopyPixelOperation.SourceCopy)
        End If
    End Function

End Class
