' Draws a half-transparent grey ellipse as a shadow. The constructor paints the ellipse once onto
' an 80x80 bitmap with a white background. PaintShadow then scales that bitmap into a target
' rectangle, making the white corners transparent and halving the opacity. Dispose releases the
' bitmap.
Option Strict On
Option Explicit On 
Namespace Rpg
Public Class clsShadow
    Const SHADOW_WIDTH_MAX As Integer = 80
    Const SHADOW_HEIGHT_MAX As Integer = 80
    Const SHADOW_COLOR As Integer = &H808080           '影の色

    Private img As Image

    Public Sub New()
        img = New Bitmap(SHADOW_WIDTH_MAX, SHADOW_HEIGHT_MAX)

        Dim br As Brush
        Dim cc As Graphics

        Try
            cc = Graphics.FromImage(img)

            ' The white left outside the ellipse is keyed out later by PaintShadow, so only the
            ' ellipse shows.
            cc.Clear(Color.White)

            ' FromWin32 reads the value as blue-green-red bytes; all three bytes are equal here,
            ' so the result is a neutral grey.
            br = New SolidBrush(ColorTranslator.FromWin32(SHADOW_COLOR))
            cc.FillEllipse(br, New Rectangle(0, 0, SHADOW_WIDTH_MAX, SHADOW_HEIGHT_MAX))
        Finally
            If (Not (cc Is Nothing)) Then
                cc.Dispose()
            End If
            If (Not (br Is Nothing)) Then
                br.Dispose()
            End If
        End Try
    End Sub
    '透過画像を表現するImageAttributesオブジェクトを作成する
    Private Function MakeTransparentImageAttributes(ByVal tcolor As Color, ByVal trate As Single) As Imaging.ImageAttributes
        Dim cm As Imaging.ColorMatrix
        Dim ia As Imaging.ImageAttributes

        'tcolorの色を透過色に置き換える
        Dim d As Single()() = New Single(4)() {}
        d(0) = New Single() {1, 0, 0, 0, 0}
        d(1) = New Single() {0, 1, 0, 0, 0}
        d(2) = New Single() {0, 0, 1, 0, 0}
        ' Only the alpha row is scaled by trate; the identity rows keep the colour unchanged, so
        ' 0.5 draws at half opacity.
        d(3) = New Single() {0, 0, 0, trate, 0}
        d(4) = New Single() {0, 0, 0, 0, 1}
        cm = New Imaging.ColorMatrix(d)
        ia = New Imaging.ImageAttributes
        ' A range from tcolor to tcolor keys out only pixels exactly equal to that colour.
        ia.SetColorKey(tcolor, tcolor)
        ia.SetColorMatrix(cm)

        Return ia
    End Function

    Public Sub PaintShadow(ByRef g As Graphics, ByRef nDD As Rectangle, _
                            ByRef nDS As Rectangle, ByRef nSD As Rectangle)
        Dim ia As Imaging.ImageAttributes

        Try
            ia = MakeTransparentImageAttributes(Color.White, 0.5F)
            ' Maps nSD from nDS coordinates into nDD: with nDS.X 10, width 100, nDD.X 5, width 200
            ' and nSD.X 30, X becomes (30-10)*200/100+5 = 45 and widths double. A zero nDS width
            ' or height makes CInt fail.
            g.DrawImage(Me.img, New Rectangle( _
                CInt((nSD.X - nDS.X) * nDD.Width / nDS.Width + nDD.X), _
                CInt((nSD.Y - nDS.Y) * nDD.Height / nDS.Height + nDD.Y), _
                CInt(nSD.Width * nDD.Width / nDS.Width), _
                CInt(nSD.Height * nDD.Height / nDS.Height)), _
            0, 0, SHADOW_WIDTH_MAX, SHADOW_HEIGHT_MAX, GraphicsUnit.Pixel, ia)
        Finally
            If (Not (ia Is Nothing)) Then
                ia.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Releases the bitmap made in the constructor.
    ''' </summary>
    Public Sub Dispose()
        If (Not (Me.img Is Nothing)) Then
            Me.img.Dispose()
        End If
    End Sub

End Class
End Namespace
