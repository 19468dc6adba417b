''' <summary>
''' Module-level shared drawing state: Single coordinates and offsets, color arrays, click flag,
''' bitmap and graphics surface.
''' </summary>
Module Module1
    ' グラフィック基本要素
    Public xgr1, ygr1, xgr2, ygr2, sx, sy, xoff, yoff As Single
    ''' <summary>
    ''' Declared bound 101 gives indices 0 through 101.
    ''' </summary>
    Public colorpen(101)
    Public colormap(101)

    Public cntno
    Public dxy As Single
    Public clickmouse As Boolean

    Public bmp As System.Drawing.Bitmap
    Public g As System.Drawing.Graphics
End Module
