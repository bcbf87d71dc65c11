' Loads image files into Emgu CV matrices, warps them in perspective and converts between Mat,
' Emgu Image and System.Drawing Bitmap. The public warp takes four source points and four
' destination points and builds a 3x3 homography from them. It resamples the image onto a canvas
' the size of the original, then returns a Bitmap after releasing the native matrices. The private
' warp routines apply a fixed mapping and keep the result local. Bitmap2Image round-trips a file
' through a BGR byte image.
Imports Emgu.CV
Imports Emgu.CV.CvEnum
Imports Emgu.CV.Structure

Module Mdl_EmguCV

    ''' <summary>
    ''' EmguCV透视变换
    ''' </summary>
    ''' <param name="ImgPath"></param>
    ''' <param name="srcPoint"></param>
    ''' <param name="destPoint"></param>
    ''' <returns></returns>
    Public Function Transform_WarpPerspective(ImgPath As String, srcPoint() As PointF, destPoint() As PointF) As Image

        ' Unchanged keeps the file's alpha channel and bit depth.
        Dim src = New Mat(ImgPath, ImreadModes.Unchanged)

        ' Exactly four pairs are needed, and srcPoint(i) maps to destPoint(i), so both arrays must
        ' list the corners in the same order.
        Dim markMatrix = CvInvoke.GetPerspectiveTransform(srcPoint, destPoint)

        Dim dst = New Mat
        ' The output keeps the source size. Content mapped outside it is clipped, and uncovered
        ' areas get the default border value of zero.
        CvInvoke.WarpPerspective(src, dst, markMatrix, src.Size)

        ' The conversion runs before the Mats are disposed, because their native memory is
        ' released right after.
        Dim bt = BitmapExtension.ToBitmap(dst)
        src.Dispose()
        markMatrix.Dispose()
        dst.Dispose()
        Return bt
    End Function


    ''' <summary>
    ''' 透视变换
    ''' </summary>
    ''' <param name="ImgPath"></param>
    Private Sub Transform_WarpPerspective(ImgPath As String)
        Dim src = New Mat(ImgPath, ImreadModes.Color)

        Dim srcPoint = {New PointF(0, 0), New PointF(src.Width, 0), New PointF(0, CType(src.Height, Single)), New PointF(CType(src.Width, Single), CType(src.Height, Single))}

        ' With a 900x600 image, the top corners go to (300,0) and (600,0) while the bottom corners
        ' stay put. The top edge shrinks to the middle third.
        Dim destPoint = {New PointF(CType(src.Width / 3, Single), CType(0, Single)), New PointF(CType(2 * src.Width / 3, Single), CType(0, Single)), New PointF(CType(0, Single), CType(src.Height, Single)), New PointF(CType(src.Width, Single), CType(src.Height, Single))}

        Dim markMatrix = CvInvoke.GetPerspectiveTransform(srcPoint, destPoint)

        Dim dst = New Mat
        CvInvoke.WarpPerspective(src, dst, markMatrix, src.Size)
    End Sub


    ''' <summary>
    ''' 获取透视变换参数
    ''' </summary>
    ''' <param name="ImgPath"></param>
    Private Sub Transform_GetPerspectiveTransform(ImgPath As String)
        Dim src = New Mat(ImgPath, ImreadModes.Color)

        Dim srcPoint = {New PointF(0, 0), New PointF(src.Width, 0), New PointF(0, CType(src.Height, Single)), New PointF(CType(src.Width, Single), CType(src.Height, Single))}

        Dim destPoint = {New PointF(CType(src.Width / 3, Single), CType(0, Single)), New PointF(CType(2 * src.Width / 3, Single), CType(0, Single)), New PointF(CType(0, Single), CType(src.Height, Single)), New PointF(CType(src.Width, Single), CType(src.Height, Single))}

        Dim markMatrix = CvInvoke.GetPerspectiveTransform(srcPoint, destPoint)

        Dim dst = New Mat
        CvInvoke.WarpPerspective(src, dst, markMatrix, src.Size)
    End Sub

#Region "Bitmap 与 Mat 的相互转换"

    ''' <summary>
    ''' 将图片文件以Mat方式读入后，转化为Bitmap对象
    ''' </summary>
    ''' <param name="ImgPath"></param>
    ''' <returns></returns>
    Private Function Mat2Bitmap(ImgPath As String) As Bitmap
        ' Color loads three-channel BGR and drops any alpha.
        Dim srcMat = New Mat(ImgPath, ImreadModes.Color)   '加载图片文件到Mat对象
        Dim bt = BitmapExtension.ToBitmap(srcMat)
        Return bt
    End Function

    ''' <summary>
    ''' 将Mat对象转化为Bitmap对象
    ''' </summary>
    ''' <param name="m">Mat对象</param>
    ''' <returns></returns>
    Private Function Mat2Bitmap(m As Mat) As Bitmap
        Dim bt = BitmapExtension.ToBitmap(m)
        Return bt
    End Function

    ''' <summary>
    ''' 将图片文件读入转化为Mat对象
    ''' </summary>
    ''' <param name="ImgPath"></param>
    ''' <returns></returns>
    Private Function Bitmap2Mat(ImgPath As String) As Mat
        Dim bt = New Bitmap(ImgPath)  '加载图片文件到Bitmap对象
        Dim result = BitmapExtension.ToMat(bt)

        Return result
    End Function


    Private Function Bitmap2Mat(bmp As Bitmap) As Mat
        Dim result = BitmapExtension.ToMat(bmp)

        Return result
    End Function

#End Region

#Region "Bitmap 与 Image 的相互转换"
    Public Function Bitmap2Image(ImgPath As String) As Image
        Dim bmp = New Bitmap(ImgPath)
        ' The Bgr/Byte image forces three 8-bit channels, so the returned bitmap has no alpha.
        Dim img = BitmapExtension.ToImage(Of Bgr, Byte)(bmp)

        Dim result = BitmapExtension.ToBitmap(img)
        img.Dispose()
        bmp.Dispose()
        Return result
    End Function

#End Region

End Module
