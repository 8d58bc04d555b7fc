Imports System.Runtime.InteropServices
Imports VB = Microsoft.VisualBasic
Imports System.Drawing.Imaging

Namespace Rpg
''' <summary>
''' Loads four embedded bitmaps and selects each into its own memory device context; the public S
''' handles are the blit sources and stay usable until Dispose.
''' </summary>
Public Class GraphicsInfo
    Implements IDisposable
	''' <summary>
	''' PictureBox whose Image and BackColor are read by ErasePic; the constructor stores it and
	''' nothing else here uses it.
	''' </summary>
	Private pic As System.Windows.Forms.PictureBox 'Picture
	Private bmpMapchip, bmpPBase, bmpEnemy, bmpFAni As System.Drawing.Bitmap 'BitmapOnMemory
	''' <summary>
	''' GDI bitmap handles made from the matching bitmaps and owned by this object; Dispose frees
	''' each with DeleteObject.
	''' </summary>
	Private hMapchip, hPBase, hEnemy, hFAni As IntPtr 'Handle of bmpMapchip etc
	''' <summary>
	''' Memory DCs, one per bitmap, each holding its bitmap selected, so a blit from hEnemyS reads
	''' pixels of the enemy image.
	''' </summary>
	Public hMapchipS, hPBaseS, hEnemyS, hFAniS As IntPtr   'Device Context

    ''' <summary>
    ''' Sequential layout makes the four Integers match the Win32 RECT that
    ''' CreateEllipticRgnIndirect reads by reference.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
 Public Structure RECT
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure

    <DllImport("gdi32.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Public Shared Function BitBlt(ByVal hdcDest As IntPtr, ByVal nXDest As Integer, ByVal nYDest As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal hdcSrc As IntPtr, ByVal nXSrc As Integer, ByVal nYSrc As Integer, ByVal dwRop As Integer) As Boolean
    End Function
    ''' <summary>
    ''' Both StretchStretchBlt and StretchBitBlt draw through this call; the rop code is passed
    ''' through unchanged.
    ''' </summary>
    <DllImport("gdi32.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Public Shared Function StretchBlt(ByVal hdcDest As IntPtr, ByVal nXDest As Integer, ByVal nYDest As Integer, ByVal nWidthDest As Integer, ByVal nHeightDest As Integer, ByVal hdcSrc As IntPtr, ByVal nXSrc As Integer, ByVal nYSrc As Integer, ByVal nWidthSrc As Integer, ByVal nHeightSrc As Integer, ByVal dwRop As Integer) As Boolean
    End Function
    <DllImport("gdi32.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Private Shared Function CreateCompatibleDC(ByVal hdc As IntPtr) As IntPtr
    End Function
    <DllImport("gdi32.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Private Shared Function SelectObject(ByVal hdc As IntPtr, ByVal hgdiobj As IntPtr) As IntPtr
    End Function
    <DllImport("gdi32.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
   Private Shared Function DeleteObject(ByVal hObject As IntPtr) As Boolean
    End Function
    <DllImport("gdi32.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Private Shared Function DeleteDC(ByVal hdc As IntPtr) As Boolean
    End Function
    <DllImport("gdi32", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Private Shared Function CreateEllipticRgnIndirect(ByRef lpRect As RECT) As IntPtr
    End Function
    <DllImport("gdi32.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Private Shared Function CreateSolidBrush(ByVal crColor As Int32) As IntPtr
    End Function
    <DllImport("gdi32.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Private Shared Function CreatePen(ByVal fnPenStyle As Int32, ByVal nWidth As Int32, ByVal crColor As Int32) As IntPtr
    End Function
    <DllImport("gdi32.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Private Shared Function Rectangle(ByVal hdc As IntPtr, ByVal nLeftRect As Int32, ByVal nTopRect As Int32, ByVal nRightRect As Int32, ByVal nBottomRect As Int32) As Int32
    End Function
    <DllImport("gdi32", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Private Shared Function FillRgn(ByVal hdc As IntPtr, ByVal hRgn As IntPtr, ByVal hBrush As IntPtr) As Int32
    End Function

    ' コンストラクタ
    Public Sub New(ByVal ipic As PictureBox)
        pic = ipic

        'BitmapOnMemory
        Dim asm As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly
        ' A resource is named by the assembly name plus the file name; if the name does not match,
        ' the stream is Nothing and the Bitmap constructor throws.
        bmpMapchip = New System.Drawing.Bitmap(asm.GetManifestResourceStream(asm.GetName().Name + "." + FILE_MAPCHIP))
        bmpPBase = New System.Drawing.Bitmap(asm.GetManifestResourceStream(asm.GetName().Name + "." + FILE_PBASE))
        bmpEnemy = New System.Drawing.Bitmap(asm.GetManifestResourceStream(asm.GetName().Name + "." + FILE_ENEMY))
        bmpFAni = New System.Drawing.Bitmap(asm.GetManifestResourceStream(asm.GetName().Name + "." + FILE_FANI))

        'Handle of BitmapOnMemory
        hMapchip = bmpMapchip.GetHbitmap()
        hPBase = bmpPBase.GetHbitmap()
        hEnemy = bmpEnemy.GetHbitmap()
        hFAni = bmpFAni.GetHbitmap()

        'Device Context
        hMapchipS = CreateCompatibleDC(System.IntPtr.Zero)
        hPBaseS = CreateCompatibleDC(System.IntPtr.Zero)
        hEnemyS = CreateCompatibleDC(System.IntPtr.Zero)
        hFAniS = CreateCompatibleDC(System.IntPtr.Zero)
        ' A new memory DC holds only a 1x1 monochrome bitmap, so it is usable as a blit source
        ' only after this select.
        SelectObject(hMapchipS, hMapchip)
        SelectObject(hPBaseS, hPBase)
        SelectObject(hEnemyS, hEnemy)
        SelectObject(hFAniS, hFAni)
    End Sub

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        'Device Context
        DeleteDC(hMapchipS)
        DeleteDC(hPBaseS)
        DeleteDC(hEnemyS)
        DeleteDC(hFAniS)

        'Handle of BitmapOnMemory
        DeleteObject(hMapchip)
        DeleteObject(hPBase)
        DeleteObject(hEnemy)
        DeleteObject(hFAni)
    End Sub

    '非圧縮
    Public Sub StretchStretchBlt(ByVal hdcDest As IntPtr, ByVal hdcSrc As IntPtr, ByRef nDD As System.Drawing.Rectangle, ByRef nDS As System.Drawing.Rectangle, ByRef nSD As System.Drawing.Rectangle, ByRef nSS As System.Drawing.Rectangle, ByVal dwRop As Integer)
        ' nDS is a rectangle in logical space shown on screen as nDD; nSD is placed inside nDS and
        ' scaled by nDD/nDS, and nSS is the source pixel rectangle. With nDS=(0,0,320,240),
        ' nDD=(0,0,640,480) and nSD=(32,16,16,16), the destination is x=32*640/320=64,
        ' y=16*480/240=32, size 32x32. The "/" is Double division and CInt rounds halves to even,
        ' so 2.5 becomes 2. A zero nDS width or height gives an infinite or NaN quotient that CInt
        ' rejects with an exception.
        StretchBlt(hdcDest, CInt(((nSD.X - nDS.X) * nDD.Width / nDS.Width) + nDD.X), CInt(((nSD.Y - nDS.Y) * nDD.Height / nDS.Height) + nDD.Y), CInt(nSD.Width * nDD.Width / nDS.Width), CInt(nSD.Height * nDD.Height / nDS.Height), hdcSrc, nSS.X, nSS.Y, nSS.Width, nSS.Height, dwRop)
    End Sub

    '諸々版
    Public Sub StretchBitBlt(ByVal hdcDest As IntPtr, ByVal hdcSrc As IntPtr, ByRef nDD As System.Drawing.Rectangle, ByRef nDS As System.Drawing.Rectangle, ByRef nSD As System.Drawing.Rectangle, ByRef nSS As Point, ByVal dwRop As Integer)
        ' Same destination mapping as StretchStretchBlt, but the source rectangle starts at the
        ' point nSS and takes nSD's width and height. A 16x16 nSD at 2x scale copies 16x16 source
        ' pixels into 32x32.
        StretchBlt(hdcDest, CInt((((nSD.X - nDS.X) * nDD.Width) / nDS.Width) + nDD.X), CInt((((nSD.Y - nDS.Y) * nDD.Height) / nDS.Height) + nDD.Y), CInt(nSD.Width * nDD.Width / nDS.Width), CInt(nSD.Height * nDD.Height / nDS.Height), hdcSrc, nSS.X, nSS.Y, nSD.Width, nSD.Height, dwRop)
    End Sub

    'ログエリアの線を一旦消去
    Public Sub APILine(ByRef hdc As IntPtr, ByVal cl As Integer, ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer)
        Dim hBrush, hPen, hOldBrush, hOldPen As IntPtr

        hBrush = CreateSolidBrush(cl)
        hOldBrush = SelectObject(hdc, hBrush)

        ' Style 0 is a solid pen, one pixel wide, in the fill colour, so no outline of another
        ' colour shows.
        hPen = CreatePen(0, 1, cl)
        hOldPen = SelectObject(hdc, hPen)

        Rectangle(hdc, x1, y1, x2, y2)

        ' The old pen and brush go back into the DC before deletion, because GDI objects still
        ' selected into a DC should not be deleted.
        SelectObject(hdc, hOldPen)
        SelectObject(hdc, hOldBrush)
        DeleteObject(hPen)
        DeleteObject(hBrush)
    End Sub


    '(cf.バランスカーソル)
    '楕円関係(To be rewritten)
    '新規コメント：環による楕円領域指定はtransparent不明瞭の為廃止の方向で...
    Public Sub APIEllipse(ByVal hdc As IntPtr, ByVal color As Integer, ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer)
        Dim rct As RECT
        Dim hrgn As IntPtr
        Dim hbrs As IntPtr
        rct.Left = x1
        rct.Right = x2
        rct.Top = y1
        rct.Bottom = y2
        ' The RECT is the bounding box of the ellipse, and the region follows it.
        hrgn = CreateEllipticRgnIndirect(rct)
        hbrs = CreateSolidBrush(color)
        ' The region and brush are created here and deleted right after the fill; the ellipse has
        ' no outline.
        FillRgn(hdc, hrgn, hbrs)
        DeleteObject(hrgn)
        DeleteObject(hbrs)
    End Sub

    '.NET版
    Public Sub DotNetEllipse(ByVal img As Image, ByVal color As Integer, ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer)
		' The Graphics starts as Nothing so Finally can tell whether FromImage succeeded before it
		' disposes.
		Dim txg As Graphics = Nothing
		Try
			txg = Graphics.FromImage(img)
			' FromWin32 reads colour as a COLORREF, the same form APIEllipse passes to
			' CreateSolidBrush.
			Using br As New System.Drawing.SolidBrush(System.Drawing.ColorTranslator.FromWin32(color))
				' Width and height count both end points: x1=10 and x2=19 give width 10, covering
				' pixels 10 through 19.
				txg.FillEllipse(br, x1, y1, x2 - x1 + 1, y2 - y1 + 1)
			End Using
        Finally
            If txg IsNot Nothing Then txg.Dispose()
        End Try
    End Sub

    'Drawing.Erase(Purge)
    Public Sub ErasePic()
        Dim xg As Graphics = Nothing
        Dim xhdc As IntPtr = IntPtr.Zero
        Try
            ' This draws into the PictureBox's image, not onto the control surface; FromImage
            ' throws if Image is Nothing or has an indexed pixel format.
            xg = Graphics.FromImage(pic.Image)
            xhdc = xg.GetHdc()
            ' The cleared area is measured from the control's Width and Height, not from the
            ' image's size. ToWin32 turns BackColor into the COLORREF that APILine expects.
            APILine(xhdc, ColorTranslator.ToWin32(pic.BackColor), 0, 0, pic.Width, pic.Height)
        Finally
            ' The HDC is released before the Graphics is disposed.
            If xg IsNot Nothing Then xg.ReleaseHdc(xhdc)
            If xg IsNot Nothing Then xg.Dispose()
        End Try
    End Sub

End Class
End Namespace
