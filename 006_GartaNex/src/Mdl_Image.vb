Module Mdl_Image

    Public Function CropImage1(ByVal Img As Image, ByVal sx As Integer, ByVal sy As Integer, ByVal swidth As Integer, ByVal sheight As Integer) As Image
        If Img Is Nothing Then
            Throw New ArgumentNullException("Img", "源图像不能为空")
        End If
        ' The origin must be non-negative and the size must be at least 1x1.
        If sx < 0 OrElse sy < 0 OrElse swidth <= 0 OrElse sheight <= 0 Then
            Throw New ArgumentOutOfRangeException("裁剪区域参数无效")
        End If
        ' The right and bottom edges are exclusive; on a 100-wide image sx=60 allows swidth up to
        ' 40, and 41 throws.
        If sx + swidth > Img.Width OrElse sy + sheight > Img.Height Then
            Throw New ArgumentOutOfRangeException("裁剪区域超出源图像边界")
        End If

        Dim resultImg As Image
        Dim cropArea As New Rectangle(sx, sy, swidth, sheight)
        Dim src As Bitmap

        ' 尝试将源图像转换为 Bitmap 以便使用 Clone 方法
        If TypeOf Img Is Bitmap Then
            ' A Bitmap argument is used as-is, with no copy.
            src = CType(Img, Bitmap)
        Else
            src = New Bitmap(Img)
        End If

        Try
            ' Clone keeps the source pixel format; after any failure the fallback redraws into
            ' 32bpp ARGB, so the result's format depends on which path ran.
            resultImg = src.Clone(cropArea, src.PixelFormat)
        Catch ex As Exception
            ' 如果使用 Clone 方法失败，使用绘制的方式
            Dim resultBitmap As New Bitmap(swidth, sheight, Drawing.Imaging.PixelFormat.Format32bppArgb)
            Using g As Graphics = Graphics.FromImage(resultBitmap)
                ' Copies only cropArea from src, placed at the top-left of the new bitmap.
                g.DrawImage(src, 0, 0, cropArea, GraphicsUnit.Pixel)
                resultImg = resultBitmap
            End Using
        End Try

        If src IsNot Img Then
            src.Dispose()
        End If

        Return resultImg
    End Function

    ''' <summary>
    ''' 图片透视变换
    ''' </summary>
    ''' <param name="G"></param>
    ''' <param name="inputImage"></param>
    Public Sub MatrixTransform(G As Graphics, inputImage As Image, destinationPoints() As PointF)
        Dim inputImagePath As String = "input.png"
        Dim outputImagePath As String = "output.png"
        ' These modes, and the transform set below, stay on the caller's Graphics after return;
        ' nothing here restores them.
        G.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
        G.SmoothingMode = Drawing2D.SmoothingMode.HighQuality

        ' Define the source points
        Dim sourcePoints() = New PointF() {
            New PointF(0, 0),
            New PointF(inputImage.Width, 0),
            New PointF(0, inputImage.Height),
            New PointF(inputImage.Width, inputImage.Height)
        }

        ' Create a Matrix object
        Using matrix As New Drawing2D.Matrix()
            ' Set the matrix to the identity matrix
            matrix.Reset()

            ' Transform the source points using the matrix
            matrix.TransformPoints(sourcePoints)
            ' The matrix is still the identity here, so the caller's array comes back with the
            ' same values.
            matrix.TransformPoints(destinationPoints)

            ' Invert the matrix
            matrix.Invert()

            ' Set the Graphics object's transform to the matrix
            G.Transform = matrix
            ' The image's upper-left, upper-right and lower-left corners go to the first three
            ' destination points; DrawImage takes no fourth point.
            G.DrawImage(inputImage, New PointF() {destinationPoints(0), destinationPoints(1), destinationPoints(2)})
        End Using
    End Sub

    ''' <summary>
    ''' 图片透视变换
    ''' </summary>
    Public Sub MatrixTransform1()
        ' Load the input image
        Dim inputImagePath As String = "input.png"
        Dim outputImagePath As String = "output.png"

        ' Relative paths resolve against the process working directory, not AppPath; the file
        ' stays locked until inputImage is disposed.
        Using inputImage As Image = Image.FromFile(inputImagePath)
            ' Create a Bitmap object with the same dimensions as the input image
            Using bmp As Bitmap = New Bitmap(inputImage.Width, inputImage.Height)

                ' Create a Graphics object from the Bitmap object
                Using gr As Graphics = Graphics.FromImage(bmp)
                    ' Set the Graphics object's interpolation mode to high quality bicubic
                    gr.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic

                    ' Set the Graphics object's smoothing mode to high quality
                    gr.SmoothingMode = Drawing2D.SmoothingMode.HighQuality

                    ' Define the source points
                    Dim sourcePoints() = New PointF() {
                        New PointF(0, 0),
                        New PointF(inputImage.Width, 0),
                        New PointF(0, inputImage.Height),
                        New PointF(inputImage.Width, inputImage.Height)
                    }

                    ' Define the destination points
                    Dim destinationPoints() = New PointF() {
                        New PointF(50, 50),
                        New PointF(inputImage.Width - 50, 100),
                        New PointF(100, inputImage.Height - 50),
                        New PointF(inputImage.Width - 100, inputImage.Height - 100)
                    }

                    ' Create a Matrix object
                    Using matrix As New Drawing2D.Matrix()
                        ' Set the matrix to the identity matrix
                        matrix.Reset()

                        ' Transform the source points using the matrix
                        matrix.TransformPoints(sourcePoints)
                        matrix.TransformPoints(destinationPoints)

                        ' Invert the matrix
                        matrix.Invert()

                        ' Set the Graphics object's transform to the matrix
                        gr.Transform = matrix

                        ' Draw the input image to the Graphics object
                        gr.DrawImage(inputImage, New PointF() {destinationPoints(0), destinationPoints(1), destinationPoints(2)})
                    End Using
                End Using

                ' Save the transformed image
                bmp.Save(outputImagePath, System.Drawing.Imaging.ImageFormat.Png)
            End Using
        End Using
    End Sub

End Module
